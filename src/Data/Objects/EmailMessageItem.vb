Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>
    ''' A row of the mail queue: the message (EmailMessageData, JSON), whether a sender took it
    ''' (IsDequeued) and finished with it (IsProcessed), and the outcome (SMTP log, size, the server's
    ''' queue id, success or error). Its Guid key is made when the item is created, so it doubles as
    ''' the message id.
    ''' </summary>
    <Persistent("tblEmailMessageItem")>
    Public Class EmailMessageItem
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(False)>
        Public Shadows Property ID As Guid

        ''' <summary>The id of the object the message is about (EmailMessage.LinkId).</summary>
        Public Property LinkId As Guid
        Public Property EmailMessageData As String

        Public Property IsDequeued As Boolean
        Public Property IsProcessed As Boolean
        Public Property IsSuccess As Boolean
        Public Property IsError As Boolean
        Public Property ErrorMessage As String

        Public Property SmtpLog As String
        Public Property EmailSize As Long
        ''' <summary>The id the SMTP server queued the message under.</summary>
        Public Property SmtpServerId As String

        ''' <summary>Marks the item as finished, so the queue never picks it again.</summary>
        Public Sub SetProcessed()
            IsProcessed = True
        End Sub

        Protected Overrides Sub AfterConstruction()
            MyBase.AfterConstruction()
            ID = Guid.NewGuid()
        End Sub

        Public Shadows Class FieldsClass
            Inherits BaseObject.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property IsProcessed As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(IsProcessed)))
                End Get
            End Property
            Public ReadOnly Property IsDequeued As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(IsDequeued)))
                End Get
            End Property
        End Class
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
