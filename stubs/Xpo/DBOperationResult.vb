' Stand-in for DevExpress XPO (not served by any registry): OperationResult, the envelope the WCF
' service contracts of src return (ILicenseService, IVersionService, IServerSiteActions,
' ISerializableObjectLayerService), and the client helper that calls a channel through it.
' Written from the callers (ExpandClientBase.vb, SerializableObjectLayerServiceClient2.vb).
Imports System.ServiceModel

Namespace DevExpress.Xpo.DB

    ''' <summary>The result of a service call, or the error it ended with.</summary>
    <Serializable>
    Public Class OperationResult(Of T)
        Public Property Result As T
        ''' <summary>Nothing when the call succeeded.</summary>
        Public Property ErrorMessage As String

        Public Sub New()
        End Sub

        Public Sub New(ex As Exception)
            ErrorMessage = ex.Message
        End Sub

        Public ReadOnly Property HasError As Boolean
            Get
                Return ErrorMessage IsNot Nothing
            End Get
        End Property

        ''' <summary>Returns Result, or throws the error the service reported.</summary>
        Public Function HandleError() As T
            If HasError Then Throw New FaultException(ErrorMessage)
            Return Result
        End Function
    End Class

    Public Delegate Function OperationResultChannelPredicate(Of T)() As OperationResult(Of T)

    Public Class OperationResult

        ''' <summary>
        ''' Runs the predicate (a call on the channel) and returns its result. When the call fails with a
        ''' communication error or a timeout, the channel is aborted and set to Nothing (so the caller makes
        ''' a new one) and the exception goes on to the caller.
        ''' </summary>
        Public Shared Function ExecuteClient(Of R, TChannel)(predicate As OperationResultChannelPredicate(Of R), ByRef channel As TChannel) As OperationResult(Of R)
            Try
                Return predicate()
            Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException
                Dim co = TryCast(channel, ICommunicationObject)
                If co IsNot Nothing Then co.Abort()
                channel = Nothing
                Throw
            End Try
        End Function

    End Class

End Namespace
