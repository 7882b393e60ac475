Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>
    ''' A chat message of the SignalR hub, kept so that users who were offline get it when they
    ''' connect. SentTo holds the recipients' user names (comma-separated); Delivered is when it
    ''' reached them, Nothing while it waits (IsDelivered False).
    ''' </summary>
    <Persistent("tblChatMessage")>
    Public Class ChatMessage
        Inherits BaseObject

        Private fDelivered As Date?

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property SentTo As String
        Public Property Message As String

        Public Property Delivered As Date?
            Get
                Return fDelivered
            End Get
            Set(value As Date?)
                fDelivered = value
                IsDelivered = value.HasValue
            End Set
        End Property

        ''' <summary>Whether Delivered is set; stored so offline messages can be found by it.</summary>
        Public Property IsDelivered As Boolean
    End Class
End Namespace
