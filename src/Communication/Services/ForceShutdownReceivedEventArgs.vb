Namespace Communication.Services
    ''' <summary>
    ''' Event data for a forced shutdown: the admin user name and message are set once in the
    ''' constructor and exposed read-only.
    ''' </summary>
    Public Class ForceShutdownReceivedEventArgs
        Private _User As String
        Private _Message As String

        ''' <summary>
        ''' The admin user name is exposed through User.
        ''' </summary>
        Public Sub New(AdminUsername As String, Message As String)
            _User = AdminUsername
            _Message = Message
        End Sub

        Public ReadOnly Property User As String
            Get
                Return _User
            End Get
        End Property

        Public ReadOnly Property Message As String
            Get
                Return _Message
            End Get
        End Property
    End Class
End Namespace
