Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' The SQL Server store. Each call runs one stored procedure of SpotAFault.sql, whose names begin
''' with StoredPorceduresPrefix, on the connection string that LogSettings.ConnectionStringName
''' names in the host's configuration.
''' </summary>
Friend NotInheritable Class DataManager

    Private Sub New()
    End Sub

    ''' <summary>
    ''' SqlException, and NullReferenceException for a connection string name the host does not
    ''' have, are left to the caller.
    ''' </summary>
    Friend Shared Sub InsertEventToLog(ByVal details As BasicEventInformation, ByVal compressedXml As Byte())
        Execute("InsertEvent", Nothing, "@EventID", details.EventID.ToString(), "@ApplicationName", details.ApplicationName, _
                "@EventCode", details.EventCode, "@EventDetailCode", details.EventDetailCode, "@EventMessage", details.EventMessage, _
                "@EventTime", details.EventTime, "@EventType", CInt(details.EventType), "@EventDetails", compressedXml)
    End Sub

    ''' <summary>
    ''' Fills events with the summaries of the events logged from startDate to endDate (UTC).
    ''' </summary>
    Friend Shared Sub SelectEventsFromLog(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal events As DataTable, ByRef errorInformation As InformationMessage)
        Run("SelectEvents", events, errorInformation, "@StartDate", startDate, "@EndDate", endDate)
    End Sub

    ''' <summary>
    ''' Returns a table whose first column holds the event's compressed details; it has no row when
    ''' the event is not found or the select fails.
    ''' </summary>
    Friend Shared Function SelectSingleEventDataFromLog(ByVal id As String, ByRef errorInformation As InformationMessage) As DataTable
        Dim eventData As New DataTable
        eventData.Locale = LogSettings.DefaultCulture
        Run("SelectEvent", eventData, errorInformation, "@EventID", id)
        Return eventData
    End Function

    ''' <summary>
    ''' Deletes the events one by one and stops at the first failure. Returns how many rows went.
    ''' </summary>
    Friend Shared Function ClearEventsFromLogByIDs(ByVal items As List(Of BasicEventInformation), ByRef errorInformation As InformationMessage) As Integer
        Dim deleted As Integer
        For Each item As BasicEventInformation In items
            Dim itemError As InformationMessage = Nothing
            deleted += ClearEventsFromLogByIDs(item.EventID.ToString(), itemError)
            If itemError IsNot Nothing Then
                errorInformation = itemError
                Exit For
            End If
        Next
        Return deleted
    End Function

    Friend Shared Function ClearEventsFromLogByIDs(ByVal id As String, ByRef errorInformation As InformationMessage) As Integer
        Return Run("DeleteEvent", Nothing, errorInformation, "@EventID", id)
    End Function

    ''' <summary>
    ''' Runs a procedure with its parameters given as name, value pairs, and fills table with its
    ''' result when a table is given. Returns the rows filled or affected.
    ''' </summary>
    Private Shared Function Execute(ByVal procedure As String, ByVal table As DataTable, ByVal ParamArray parameters() As Object) As Integer
        Dim connectionString As String = ConfigurationManager.ConnectionStrings(LogSettings.ConnectionStringName).ConnectionString
        Using connection As New SqlConnection(connectionString), command As New SqlCommand(My.Resources.StoredPorceduresPrefix & procedure, connection)
            command.CommandType = CommandType.StoredProcedure
            For i As Integer = 0 To parameters.Length - 1 Step 2
                command.Parameters.AddWithValue(CStr(parameters(i)), parameters(i + 1))
            Next
            If table IsNot Nothing Then
                Using adapter As New SqlDataAdapter(command)
                    Return adapter.Fill(table)
                End Using
            End If
            connection.Open()
            Return command.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Execute, reporting SqlClient errors and a missing connection string through errorInformation.
    ''' </summary>
    Private Shared Function Run(ByVal procedure As String, ByVal table As DataTable, ByRef errorInformation As InformationMessage, ByVal ParamArray parameters() As Object) As Integer
        Dim key As String
        Dim failure As Exception
        Try
            Return Execute(procedure, table, parameters)
        Catch ex As SqlException
            key = "ViewerErrorsSQLClientErrors"
            failure = ex
        Catch ex As NullReferenceException
            key = "ViewerErrorsSQLConnectionString"
            failure = ex
        End Try
        errorInformation = New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource(key).Replace("{0}", failure.Message), 0)
        Return 0
    End Function

End Class
