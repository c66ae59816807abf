Namespace Settings

    ''' <summary>
    ''' The SMTP server that e-mail is sent through, set once in the constructor.
    ''' </summary>
    Friend Class SmtpServer

        ''' <summary>
        ''' Nothing validates the values. A port outside 1 to 65535, or a Nothing or empty address,
        ''' is stored as given and shows up only where a client is built from it.
        ''' </summary>
        Friend Sub New(ByVal server As String, ByVal serverPort As Integer, ByVal user As String, ByVal pass As String, ByVal ssl As Boolean)
            _ServerAddress = server
            _Port = serverPort
            _UserName = user
            _Password = pass
            _UseSsl = ssl
        End Sub

        Private _ServerAddress As String
        Friend ReadOnly Property ServerAddress() As String
            Get
                Return _ServerAddress
            End Get
        End Property

        Private _Port As Integer
        Friend ReadOnly Property Port() As Integer
            Get
                Return _Port
            End Get
        End Property

        ''' <summary>
        ''' An empty or Nothing user name is kept as it is. This class does not decide whether
        ''' credentials are sent.
        ''' </summary>
        Private _UserName As String
        Friend ReadOnly Property UserName() As String
            Get
                Return _UserName
            End Get
        End Property

        Private _Password As String
        Friend ReadOnly Property Password() As String
            Get
                Return _Password
            End Get
        End Property

        Private _UseSsl As Boolean
        Friend ReadOnly Property UseSsl() As Boolean
            Get
                Return _UseSsl
            End Get
        End Property

    End Class

End Namespace
