' A list of BasicEventInformation items that also carries an EarliestDate, which starts at the
' list's UTC creation time.
Imports System.Collections.Generic
Imports System.Web

Class EventList
    Inherits List(Of BasicEventInformation)
    Private _EarliestDate As DateTime = DateTime.UtcNow

    Friend Property EarliestDate() As DateTime
        Get
            Return Me._EarliestDate
        End Get
        Set(ByVal value As DateTime)
            Me._EarliestDate = value
        End Set
    End Property
End Class
