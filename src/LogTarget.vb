''' <summary>
''' Settings for one log destination. The class is public, but its members are Friend, so only this
''' assembly can create or change it.
''' </summary>
Public Class LogTarget

#Region "Members"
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
  ''' Parameter names differ from the properties they set: name sets Target, maxSize sets MaxItems,
  ''' sendAsync sets Async, details sets Attachment and expire sets MemoryExpire.
  ''' </summary>
  Friend Sub New(ByVal name As LogTargets, ByVal enabled As Boolean, ByVal maxSize As Integer, ByVal sendAsync As Boolean, ByVal connection As String, ByVal details As Boolean, ByVal expire As Integer)
    Me._Target = name
    Me._IsEnabled = enabled
    Me._MaxItems = maxSize
    Me._Async = sendAsync
    Me._ConnectionString = connection
    Me._Attachment = details
    Me._MemoryExpire = expire
  End Sub
#End Region

End Class
