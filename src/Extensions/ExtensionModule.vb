Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports DevExpress.Data.Filtering

Namespace Extensions
    ''' <summary>
    ''' General extension methods: hashes, display and file-name text, criteria helpers, arrays and
    ''' dates.
    ''' </summary>
    Public Module ExtensionModule

#Region "Hashes and text"
        ''' <summary>
        ''' MD5 of the file's content as 32 lower-case hex digits.
        ''' </summary>
        <Extension>
        Public Function ToMD5Hash(File As FileInfo) As String
            Using fStream = File.Open(FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Return fStream.ToMD5Hash
            End Using
        End Function

        ''' <summary>
        ''' MD5 of the whole stream as 32 lower-case hex digits. A seekable stream is read from its
        ''' start and left at the position it had, so a stream that was just read to its end (as
        ''' after an upload) gives the hash of all its content.
        ''' </summary>
        <Extension>
        Public Function ToMD5Hash(Stream As Stream) As String
            Dim fPosition As Long = 0
            If Stream.CanSeek Then
                fPosition = Stream.Position
                Stream.Position = 0
            End If
            Dim fHash As Byte()
            Using fMD5 = MD5.Create()
                fHash = fMD5.ComputeHash(Stream)
            End Using
            If Stream.CanSeek Then Stream.Position = fPosition
            Return BitConverter.ToString(fHash).Replace("-", "").ToLowerInvariant
        End Function

        ''' <summary>
        ''' A byte count for display: "512B", "1.2KB", "3.45MB", "1.5GB", "2TB".
        ''' </summary>
        <Extension>
        Public Function ToFileSizeDisplay(Size As Long) As String
            Dim fUnits = {"B", "KB", "MB", "GB", "TB"}
            Dim fValue As Double = Size
            Dim fUnit As Integer = 0
            While Math.Abs(fValue) >= 1024 AndAlso fUnit < fUnits.Length - 1
                fValue /= 1024
                fUnit += 1
            End While
            If fUnit = 0 Then Return Size.ToString & fUnits(0)
            Return fValue.ToString("0.##") & fUnits(fUnit)
        End Function

        ''' <summary>
        ''' The name with every character that a file name may not hold on Windows or here replaced
        ''' by "_".
        ''' </summary>
        <Extension>
        Public Function ToSafeFileName(Name As String) As String
            If Name Is Nothing Then Return Nothing
            Dim fInvalid As New HashSet(Of Char)(Path.GetInvalidFileNameChars)
            For Each fChar In "<>:""/\|?*"
                fInvalid.Add(fChar)
            Next
            Dim fChars = Name.ToCharArray
            For index = 0 To fChars.Length - 1
                If fInvalid.Contains(fChars(index)) OrElse Char.IsControl(fChars(index)) Then fChars(index) = "_"c
            Next
            Return New String(fChars)
        End Function

        ''' <summary>
        ''' The bytes a base64 text stands for.
        ''' </summary>
        <Extension>
        Public Function ToBase64Bytes(Value As String) As Byte()
            Return Convert.FromBase64String(Value)
        End Function
#End Region

#Region "Criteria"
        <Extension>
        Public Function ToOperandValue(Value As Boolean) As OperandValue
            Return New OperandValue(Value)
        End Function

        <Extension>
        Public Function ToOperandValue(Value As Integer) As OperandValue
            Return New OperandValue(Value)
        End Function

        <Extension>
        Public Function ToOperandValue(Value As String) As OperandValue
            Return New OperandValue(Value)
        End Function

        ''' <summary>
        ''' Joins two criteria with And (or the given operator). A criteria that is Nothing adds
        ''' nothing, so a filter can be built up from Nothing: Nothing.AddWith(x) is x.
        ''' </summary>
        <Extension>
        Public Function AddWith(Criteria As CriteriaOperator, Other As CriteriaOperator, Optional OperatorType As GroupOperatorType = GroupOperatorType.And) As CriteriaOperator
            If Criteria Is Nothing Then Return Other
            If Other Is Nothing Then Return Criteria
            Return New GroupOperator(OperatorType, Criteria, Other)
        End Function
#End Region

#Region "Collections and dates"
        ''' <summary>
        ''' Each item passed through the selector, in order.
        ''' </summary>
        <Extension>
        Public Function ConvertTo(Of T, TOut)(Source As IEnumerable(Of T), Selector As Func(Of T, TOut)) As IEnumerable(Of TOut)
            Return Source.Select(Selector)
        End Function

        ''' <summary>
        ''' A new array holding the items of the first array followed by those of the second.
        ''' </summary>
        <Extension>
        Public Function Combine(Of T)(First As T(), Second As T()) As T()
            Return First.Concat(Second).ToArray
        End Function

        ''' <summary>
        ''' Offset of the local time zone from UTC at the given date. Callable as
        ''' Date.Now.GetUtcOffset or as GetUtcOffset(Date.Now).
        ''' </summary>
        <Extension>
        Public Function GetUtcOffset(Value As Date) As TimeSpan
            Return TimeZoneInfo.Local.GetUtcOffset(Value)
        End Function
#End Region

    End Module
End Namespace
