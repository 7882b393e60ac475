' Carries a list of per-user records with an error flag. AwaitingUserInfo holds one user's
' identity, contact details, dealer trading name, creation time and note, and AwaitingUsersResult
' gathers these records in a list beside the flag. Both are plain data holders whose properties
' only store and return values, with no checks.
Namespace Communication.Services
Public Class AwaitingUserInfo

    Public Property UserID As Integer
        Get
            Return fUserID
        End Get
        Set(ByVal value As Integer)
            fUserID = value
        End Set
    End Property

    Public Property ActivityID As Integer
        Get
            Return fActivityID
        End Get
        Set(ByVal value As Integer)
            fActivityID = value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return fUsername
        End Get
        Set(ByVal value As String)
            fUsername = value
        End Set
    End Property

    Public Property Fullname() As String
        Get
            Return fFullname
        End Get
        Set(ByVal value As String)
            fFullname = value
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return fDisplayName
        End Get
        Set(ByVal value As String)
            fDisplayName = value
        End Set
    End Property

    Public Property EmailAddress() As String
        Get
            Return fEmailAddress
        End Get
        Set(ByVal value As String)
            fEmailAddress = value
        End Set
    End Property

    Public Property Mobile() As String
        Get
            Return fMobile
        End Get
        Set(ByVal value As String)
            fMobile = value
        End Set
    End Property

    Public Property DealerTradingName() As String
        Get
            Return fDealer
        End Get
        Set(ByVal value As String)
            fDealer = value
        End Set
    End Property

    ''' <summary>
    ''' Reads as DateTime.MinValue until set.
    ''' </summary>
    Public Property CreatedOn() As DateTime
        Get
            Return fCreatedOn
        End Get
        Set(ByVal value As DateTime)
            fCreatedOn = value
        End Set
    End Property

    Public Property Note() As String
        Get
            Return fNote
        End Get
        Set(ByVal value As String)
            fNote = value
        End Set
    End Property

    ''' <summary>
    ''' Unset strings stay Nothing and unset numbers stay zero; no defaults are filled in.
    ''' </summary>
    Private fActivityID As Integer

    Private fUserID As Integer
    Private fNote As String
    Private fCreatedOn As DateTime
    Private fMobile As String
    Private fEmailAddress As String
    Private fDisplayName As String
    Private fFullname As String
    Private fDealer As String
    Private fUsername As String
End Class

Public Class AwaitingUsersResult

    ''' <summary>
    ''' Created on first read, so callers can add to Users without checking for Nothing, even after
    ''' it was set to Nothing.
    ''' </summary>
    Public Property Users As List(Of AwaitingUserInfo)
        Get
            If fUsers Is Nothing Then
                fUsers = New List(Of AwaitingUserInfo)
            End If
            Return fUsers
        End Get
        Set(ByVal value As List(Of AwaitingUserInfo))
            fUsers = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False and is kept apart from Users, so an empty list alone does not show whether
    ''' an error occurred.
    ''' </summary>
    Public Property ErrorOccurred As Boolean

    Private fUsers As List(Of AwaitingUserInfo)
End Class
End Namespace
