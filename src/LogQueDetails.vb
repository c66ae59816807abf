' Holds one event's summary fields and its XML detail document together, set once by the
' constructor and only read afterwards through two properties.
Imports System.Xml
Imports System.Web.Management
Imports System.Web

Friend Class LogQueDetails

  Friend Sub New(ByVal details As BasicEventInformation, ByVal xml As XmlDocument)
    _BasicDetails = details
    _XmlDetails = xml
  End Sub

#Region "Properties"

  Private _BasicDetails As BasicEventInformation
  Private _XmlDetails As XmlDocument

  Friend ReadOnly Property BasicDetails() As BasicEventInformation
    Get
      Return _BasicDetails
    End Get
  End Property
  Friend ReadOnly Property XmlDetails() As XmlDocument
    Get
      Return _XmlDetails
    End Get
  End Property

#End Region

End Class
