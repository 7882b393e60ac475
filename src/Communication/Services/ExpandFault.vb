Imports System.Runtime.Serialization
Imports System.ServiceModel


Namespace Communication.Services
    <DataContract()>
    Public Class ExpandFault


        Public Property Reason As FaultReason

        Public Sub New(Message As String)
            Me.Reason = New FaultReason(Message)
        End Sub

        ''' <summary>
        ''' Returns the reason text, or an empty string when Reason has been set to Nothing.
        ''' </summary>
        Public Overrides Function ToString() As String
            If Me.Reason IsNot Nothing Then
                Return Me.Reason.ToString
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Wraps the message in a new ExpandFault and returns it as a typed FaultException that a
        ''' service operation can throw.
        ''' </summary>
        Public Shared Function Create(Message As String) As FaultException(Of ExpandFault)
            Dim f = New ExpandFault(Message)
            Return New FaultException(Of ExpandFault)(f)
        End Function

    End Class
End Namespace
