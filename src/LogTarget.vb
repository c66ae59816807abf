''' <summary>
''' Settings for one log destination. The class is public, but its members are Friend, so only this
''' assembly can create or change it.
''' </summary>
Public Class LogTarget

#Region "Members"
  ''' <summary>
  ''' The constructor and the Friend setters below are the only writers of these backing fields, and
  ''' neither checks its input. A zero or negative MaxItems or MemoryExpire, or a Nothing
  ''' ConnectionString, is stored exactly as given.
  ''' </summary>
  Private _Target As LogTargets
  Private _IsEnabled As Boolean
  Private _MaxItems As Integer
  Private _Async As Boolean
  Private _ConnectionString As String
  Private _Attachment As Boolean
  Private _MemoryExpire As Integer
#End Region

#Region "Properties"
  Friend Property Target() As LogTargets
    Get
      Return _Target
    End Get
    Set(ByVal value As LogTargets)
      _Target = value
    End Set
  End Property
  Friend Property IsEnabled() As Boolean
    Get
      Return _IsEnabled
    End Get
    Set(ByVal value As Boolean)
      _IsEnabled = value
    End Set
  End Property
  ''' <summary>
  ''' No bound is applied here, so any limit this number implies must be enforced by whatever code
  ''' reads it.
  ''' </summary>
  Friend Property MaxItems() As Integer
    Get
      Return _MaxItems
    End Get
    Set(ByVal value As Integer)
      _MaxItems = value
    End Set
  End Property
  Friend Property Async() As Boolean
    Get
      Return _Async
    End Get
    Set(ByVal value As Boolean)
      _Async = value
    End Set
  End Property
  Friend Property ConnectionString() As String
    Get
      Return _ConnectionString
    End Get
    Set(ByVal value As String)
      _ConnectionString = value
    End Set
  End Property
  Friend Property Attachment() As Boolean
    Get
      Return _Attachment
    End Get
    Set(ByVal value As Boolean)
      _Attachment = value
    End Set
  End Property
  ''' <summary>
  ''' This class fixes neither a unit nor a range for this integer, so the getter returns whatever
  ''' the constructor or setter received.
  ''' </summary>
  Friend Property MemoryExpire() As Integer
    Get
      Return _MemoryExpire
    End Get
    Set(ByVal value As Integer)
      _MemoryExpire = value
    End Set
  End Property
#End Region

#Region "Constructor"
  ''' <summary>
  ''' The arguments map one to one, in order, onto the backing fields. There is no other
  ''' constructor, so callers must supply all seven settings at creation and can change them later
  ''' only through the Friend setters.
  ''' </summary>
  Friend Sub New(ByVal target As LogTargets, ByVal enabled As Boolean, ByVal maxItems As Integer, ByVal async As Boolean, ByVal connectionString As String, ByVal attachment As Boolean, ByVal memoryExpire As Integer)
    Me._Target = target
    Me._IsEnabled = enabled
    Me._MaxItems = maxItems
    Me._Async = async
    Me._ConnectionString = connectionString
    Me._Attachment = attachment
    Me._MemoryExpire = memoryExpire
  End Sub
#End Region

End Class
