Imports DevExpress.Xpo
Imports Expand.Communication.Services
Imports Expand.Core.Configuration
Imports Expand.Core.Setting
Imports Expand.Core.ValueProvider
Imports Expand.Data
Imports Expand.Logging
Imports Expand.Pritetro

Namespace Communication
    Public Module CommunicationModule
#Region "Fields"

        Private fCurrentBmsClient As IBmsClient
#End Region

#Region "Properites"
        ''' <summary>
        ''' Setting a client points OnCreateSession and OnGetCurrentUserId at it. Setting Nothing
        ''' clears both hooks to Nothing.
        ''' </summary>
        Public Property CurrentBmsClient() As IBmsClient
            Get
                Return fCurrentBmsClient
            End Get
            Set(ByVal value As IBmsClient)
                fCurrentBmsClient = value
                If fCurrentBmsClient Is Nothing Then
                    OnCreateSession = Nothing
                    OnGetCurrentUserId = Nothing
                Else
                    OnCreateSession = AddressOf fCurrentBmsClient.CreateSession
                    ' The lambda reads the field on each call, while AddressOf above binds to the
                    ' instance held at assignment.
                    OnGetCurrentUserId = Function() fCurrentBmsClient.CurrentUserID
                End If
            End Set
        End Property

#End Region

    End Module
End Namespace
