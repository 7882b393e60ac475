' Builds a custom WCF binding. The constructor prepares reliable session, transaction flow,
' user-name-over-certificate security, binary encoding and HTTP transport elements. Callers can
' reach the session and security elements to tune them further.
Imports System.ServiceModel.Channels

Namespace Communication
Public Class ExpandBinding
    Inherits CustomBinding
    Private _ReliableSession As ReliableSessionBindingElement
    Private _TransactionFlow As TransactionFlowBindingElement
    Private _Security As SymmetricSecurityBindingElement
    Private _MessageEncoder As BinaryMessageEncodingBindingElement
    Private _Transport As HttpTransportBindingElement

    Public Sub New()
        MyBase.New()
        Me._TransactionFlow = New TransactionFlowBindingElement
        ' The True argument asks for in-order delivery. Flow control lets the receiver slow the
        ' sender when its buffer fills.
        Me._ReliableSession = New ReliableSessionBindingElement(True)
        Me._ReliableSession.FlowControlEnabled = True
        Me._Security = SecurityBindingElement.CreateUserNameForCertificateBindingElement()
        ' Client and service each accept message timestamps up to two days away from their own
        ' clock, so machines whose clocks drift far apart still pass the freshness checks.
        Me._Security.LocalClientSettings.MaxClockSkew = TimeSpan.FromDays(2)
        Me._Security.LocalServiceSettings.MaxClockSkew = TimeSpan.FromDays(2)
        Me._MessageEncoder = New BinaryMessageEncodingBindingElement

        Me._Transport = New HttpTransportBindingElement

    End Sub


    Public ReadOnly Property ReliableSession() As ReliableSessionBindingElement
        Get
            Return _ReliableSession
        End Get
    End Property

    Public ReadOnly Property Security() As SymmetricSecurityBindingElement
        Get
            Return Me._Security
        End Get
    End Property

End Class
End Namespace
