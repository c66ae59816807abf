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
        Using command As SqlCommand = CreateCommand("InsertEvent"), connection As SqlConnection = command.Connection
            command.Parameters.AddWithValue("@EventID", details.EventID.ToString())
            command.Parameters.AddWithValue("@ApplicationName", details.ApplicationName)
            command.Parameters.AddWithValue("@EventCode", details.EventCode)
            command.Parameters.AddWithValue("@EventDetailCode", details.EventDetailCode)
            command.Parameters.AddWithValue("@EventMessage", details.EventMessage)
            command.Parameters.AddWithValue("@EventTime", details.EventTime)
            command.Parameters.AddWithValue("@EventType", CInt(details.EventType))
            command.Parameters.AddWithValue("@EventDetails", compressedXml)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Fills events with the summaries of the events logged from startDate to endDate (UTC).
    ''' </summary>
    Friend Shared Sub SelectEventsFromLog(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal events As DataTable, ByRef errorInformation As InformationMessage)
        Try
            Using command As SqlCommand = CreateCommand("SelectEvents"), connection As SqlConnection = command.Connection
                command.Parameters.AddWithValue("@StartDate", startDate)
                command.Parameters.AddWithValue("@EndDate", endDate)
                Using adapter As New SqlDataAdapter(command)
                    adapter.Fill(events)
                End Using
            End Using
        Catch ex As SqlException
            errorInformation = ErrorMessage("ViewerErrorsSQLClientErrors", ex)
        Catch ex As NullReferenceException
            errorInformation = ErrorMessage("ViewerErrorsSQLConnectionString", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a table whose first column holds the event's compressed details; it has no row when
    ''' the event is not found or the select fails.
    ''' </summary>
    Friend Shared Function SelectSingleEventDataFromLog(ByVal id As String, ByRef errorInformation As InformationMessage) As DataTable
        Dim eventData As New DataTable
        eventData.Locale = LogSettings.DefaultCulture
        Try
            Using command As SqlCommand = CreateCommand("SelectEvent"), connection As SqlConnection = command.Connection
                command.Parameters.AddWithValue("@EventID", id)
                Using adapter As New SqlDataAdapter(command)
                    adapter.Fill(eventData)
                End Using
            End Using
        Catch ex As SqlException
            errorInformation = ErrorMessage("ViewerErrorsSQLClientErrors", ex)
        Catch ex As NullReferenceException
            errorInformation = ErrorMessage("ViewerErrorsSQLConnectionString", ex)
        End Try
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
        Try
            Using command As SqlCommand = CreateCommand("DeleteEvent"), connection As SqlConnection = command.Connection
                command.Parameters.AddWithValue("@EventID", id)
                connection.Open()
                Return command.ExecuteNonQuery()
            End Using
        Catch ex As SqlException
            errorInformation = ErrorMessage("ViewerErrorsSQLClientErrors", ex)
        Catch ex As NullReferenceException
            errorInformation = ErrorMessage("ViewerErrorsSQLConnectionString", ex)
        End Try
        Return 0
    End Function

    Private Shared Function CreateCommand(ByVal procedure As String) As SqlCommand
        Dim connectionString As String = ConfigurationManager.ConnectionStrings(LogSettings.ConnectionStringName).ConnectionString
        Dim command As New SqlCommand(My.Resources.StoredPorceduresPrefix & procedure, New SqlConnection(connectionString))
        command.CommandType = CommandType.StoredProcedure
        Return command
    End Function

    Private Shared Function ErrorMessage(ByVal key As String, ByVal ex As Exception) As InformationMessage
        Return New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource(key).Replace("{0}", ex.Message), 0)
    End Function

End Class
