' Describes a file attached to a tool record by the tool's ID and file name, building identical
' remote and local relative paths under tools/<ID>/<name>.
Imports System.IO
Imports Expand.Core
Imports Expand.Data.Objects

Namespace Communication
Public Class ToolFileInfo
	Implements IFileInfo

#Region "Constructors, Properties & Fields"
	Public Sub New(ByVal toolinfo As QuoteToolInfo)
		Me.fToolId = toolinfo.ID
		Me.fRemoteFileName = toolinfo.FileName
	End Sub
	Public Sub New(ByVal Tool As QuoteTool)
		Me.fToolId = Tool.ID
		Me.fRemoteFileName = Tool.FileName
	End Sub
	Public Sub New(ByVal ToolId As Integer, ByVal RemoteFileName As String)
		Me.fToolId = ToolId
		' Nothing becomes an empty string, which Path.Combine skips, so ToolId 42 gives tools\42
		' on Windows instead of an ArgumentNullException.
		Me.fRemoteFileName = If(String.IsNullOrEmpty(RemoteFileName), "", RemoteFileName)
	End Sub
	Public ReadOnly Property ToolId As Integer
		Get
			Return Me.fToolId
		End Get
	End Property
	Private fToolId As Integer

	Public Function GetRelativePath() As String Implements IFileInfo.GetRelativePath
		' ToolId is converted to text implicitly; ToolId 42 with drill.dxf gives
		' tools\42\drill.dxf on Windows.
		Return System.IO.Path.Combine("tools", Me.ToolId, Me.RemoteFileName)
	End Function
	Public Function GetLocalRelativePath() As String Implements IFileInfo.GetLocalRelativePath
		Return Me.GetRelativePath()
	End Function
	Public Function GetTitle() As String Implements IFileInfo.GetTitle
		Return "Tool # " & CStr(Me.ToolId)
	End Function
	Public Property RemoteFileName As String Implements IFileInfo.RemoteFileName
		Get
			Return Me.fRemoteFileName
		End Get
		Set(ByVal value As String)
			Me.fRemoteFileName = value
		End Set
	End Property
	Private fRemoteFileName As String
#End Region
End Class
End Namespace
