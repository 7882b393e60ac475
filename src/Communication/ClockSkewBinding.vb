Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Security
Imports System.ServiceModel.Security.Tokens

Namespace Communication
    ''' <summary>
    ''' Copies a binding into a CustomBinding and sets MaxClockSkew on each security element it
    ''' holds. This includes the bootstrap element inside secure conversation parameters. Peers
    ''' whose clocks differ by up to the skew, four hours unless another value is given, then still
    ''' accept each other's timestamps.
    ''' </summary>
    Public Class ClockSkewBinding
        Inherits CustomBinding

        ''' <summary>
        ''' Four hours unless the second constructor supplies another value; the WCF default is five
        ''' minutes.
        ''' </summary>
        Private clockSkew As TimeSpan = TimeSpan.FromHours(4)

        Public Sub New(currentBinding As Binding)
            MyBase.New(currentBinding)
            ' Runs after the base constructor has filled Elements, which SetClockSkew walks.
            SetClockSkew()
        End Sub

        Public Sub New(currentBinding As Binding, newClockSkew As TimeSpan)
            MyBase.New(currentBinding)
            ' Assigned before SetClockSkew, which reads it.
            clockSkew = newClockSkew
            SetClockSkew()
        End Sub

        ''' <summary>
        ''' Both the local client settings and the local service settings are set, so the binding
        ''' behaves the same on either side.
        ''' </summary>
        Private Sub SetClockSkew()
            For Each security As SecurityBindingElement In Elements.FindAll(Of SecurityBindingElement)()
                security.LocalClientSettings.MaxClockSkew = Me.clockSkew
                security.LocalServiceSettings.MaxClockSkew = Me.clockSkew

                Dim secureConversationTokenParameters As SecureConversationSecurityTokenParameters = Nothing
                ' The bootstrap element has its own local settings, which the two assignments
                ' above do not reach. Without this step, the token-issuing exchange would keep its
                ' default skew.
                If Me.TryFindTokenParameters(security, secureConversationTokenParameters) Then
                    secureConversationTokenParameters.BootstrapSecurityBindingElement.LocalClientSettings.MaxClockSkew = Me.clockSkew
                    secureConversationTokenParameters.BootstrapSecurityBindingElement.LocalServiceSettings.MaxClockSkew = Me.clockSkew
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns True with the token parameters of type TParameters found in a security element.
        ''' Secure conversation parameters are returned when they are the type asked for; otherwise
        ''' the search goes into their bootstrap element. Elsewhere only a single endorsing, signed
        ''' or signed-encrypted token is considered, and any other element type throws
        ''' NotSupportedException.
        ''' </summary>
        Public Function TryFindTokenParameters(Of TParameters As SecurityTokenParameters)(security As SecurityBindingElement, ByRef parameters As TParameters) As Boolean
            parameters = Nothing

            ' Nothing gives False instead of an exception, which also ends the recursion when a
            ' bootstrap element is missing.
            If security Is Nothing Then
                Return False
            End If

            If TypeOf security Is AsymmetricSecurityBindingElement Then
                Dim asymmetric As AsymmetricSecurityBindingElement = TryCast(security, AsymmetricSecurityBindingElement)
                parameters = TryCast(asymmetric.InitiatorTokenParameters, TParameters)
            ElseIf TypeOf security Is SymmetricSecurityBindingElement Then
                Dim symmetric As SymmetricSecurityBindingElement = TryCast(security, SymmetricSecurityBindingElement)
                ' For the CreateLiteHttpBinding binding the protection token is secure
                ' conversation, so asking for SecureConversationSecurityTokenParameters returns
                ' True here.
                If TypeOf symmetric.ProtectionTokenParameters Is SecureConversationSecurityTokenParameters Then
                    If GetType(TParameters) Is GetType(SecureConversationSecurityTokenParameters) Then
                        parameters = TryCast(symmetric.ProtectionTokenParameters, TParameters)
                        Return parameters IsNot Nothing
                    Else
                        Return Me.TryFindTokenParameters(TryCast(symmetric.ProtectionTokenParameters, SecureConversationSecurityTokenParameters).BootstrapSecurityBindingElement, parameters)
                    End If
                End If

                ' This is an exact type comparison, so a subclass does not match here, unlike the
                ' TryCast paths below.
                If GetType(TParameters) Is symmetric.ProtectionTokenParameters.[GetType]() Then
                    parameters = TryCast(symmetric.ProtectionTokenParameters, TParameters)
                ElseIf (1 = symmetric.EndpointSupportingTokenParameters.Endorsing.Count) Then
                    parameters = TryCast(symmetric.EndpointSupportingTokenParameters.Endorsing(0), TParameters)
                ElseIf (1 = symmetric.EndpointSupportingTokenParameters.SignedEncrypted.Count) Then
                    parameters = TryCast(symmetric.EndpointSupportingTokenParameters.SignedEncrypted(0), TParameters)
                End If
            ElseIf TypeOf security Is TransportSecurityBindingElement Then
                Dim transport As TransportSecurityBindingElement = TryCast(security, TransportSecurityBindingElement)
                If (1 = transport.EndpointSupportingTokenParameters.Endorsing.Count) Then
                    If TypeOf transport.EndpointSupportingTokenParameters.Endorsing(0) Is SecureConversationSecurityTokenParameters Then
                        If GetType(TParameters) Is GetType(SecureConversationSecurityTokenParameters) Then
                            parameters = TryCast(transport.EndpointSupportingTokenParameters.Endorsing(0), TParameters)
                            Return parameters IsNot Nothing
                        Else
                            Return Me.TryFindTokenParameters(TryCast(transport.EndpointSupportingTokenParameters.Endorsing(0), SecureConversationSecurityTokenParameters).BootstrapSecurityBindingElement, parameters)
                        End If
                    Else
                        parameters = TryCast(transport.EndpointSupportingTokenParameters.Endorsing(0), TParameters)
                    End If
                ElseIf (1 = transport.EndpointSupportingTokenParameters.Signed.Count) Then
                    parameters = TryCast(transport.EndpointSupportingTokenParameters.Signed(0), TParameters)
                End If
            Else
                Throw New NotSupportedException(String.Format("Unhandled {0} type {1}.", GetType(SecurityBindingElement), security.[GetType]()))
            End If

            Return parameters IsNot Nothing
        End Function
    End Class
End Namespace
