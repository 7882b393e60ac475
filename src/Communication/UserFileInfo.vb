Imports System.IO
Imports Expand.Core
Imports Expand.Data.Objects

Namespace Communication
Public Class UserFileInfo
	Implements IFileInfo

	Public Sub New(ByVal User As User, ByVal RemoteFileName As String)
		MyBase.New
		Me.fUsername = User.Username
		Me.fRemoteFileName = RemoteFileName
	End Sub
	Public Sub New(ByVal Username As String, ByVal RemoteFileName As String)
		Me.fUsername = Username
		Me.fRemoteFileName = RemoteFileName
	End Sub

	Public ReadOnly Property Username As String
		Get
			Return Me.fUsername
		End Get
	End Property
	Private fUsername As String

	Public Function GetRelativePath() As String Implements IFileInfo.GetRelativePath
		' Neither constructor replaces Nothing, so Path.Combine throws ArgumentNullException when
		' Username or RemoteFileName is Nothing.
		Return System.IO.Path.Combine("users", Me.Username, Me.RemoteFileName)
	End Function
	Public Function GetLocalRelativePath() As String Implements IFileInfo.GetLocalRelativePath
		Return Me.GetRelativePath()
	End Function
	Public Function GetTitle() As String Implements IFileInfo.GetTitle
		Return Me.Username & " file"
	End Function
	''' <summary>
	''' Upload sets this to the final name returned by the server, so later paths use the stored
	''' name.
	''' </summary>
	Public Property RemoteFileName As String Implements IFileInfo.RemoteFileName
		Get
			Return Me.fRemoteFileName
		End Get
		Set(ByVal value As String)
			Me.fRemoteFileName = value
		End Set
	End Property
	Private fRemoteFileName As String
End Class
End Namespace
