Imports System.IO
Imports System.Net
Imports DevExpress.Xpo
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace Data.Objects
    ''' <summary>
    ''' An announcement to users, broadcast once by mail (LastBroadcastedOn) with its PDF attached.
    ''' Who gets it is given by Recipients, or by UserVisibility and Filter; both lists are stored as
    ''' text in the announcement's row ("Type:Id" items separated by ";").
    ''' </summary>
    <Persistent("tblAnnouncement")>
    Public Class Announcement
        Inherits BaseObject

        ''' <summary>
        ''' Shared by every announcement; it stops two exports running at once from both setting
        ''' PdfSharp's global font resolver.
        ''' </summary>
        Private Shared ReadOnly FontResolverLock As New Object

        ''' <summary>
        ''' Each pair of fields holds the stored text and the list parsed from it. Once a list
        ''' exists, it is what the Data property returns, so edits made to the list are what get
        ''' saved.
        ''' </summary>
        Private fRecipientsData As String
        Private fRecipients As List(Of AnnouncementRecipient)
        Private fFilterData As String
        Private fFilter As List(Of AnnouncementFilter)

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property Title As String
        Public Property Text As String
        Public Property AnnouncedBy As User
        Public Property IsImportant As Boolean
        ''' <summary>The mail body is the announcement as HTML (ExportToHtml) instead of the settings' text.</summary>
        Public Property SendAsHTML As Boolean
        Public Property UserVisibility As AnnouncementUserVisibilityEnum
        ''' <summary>When the announcement was broadcast; it is broadcast only once.</summary>
        Public Property LastBroadcastedOn As Date?

        ''' <summary>The stored form of Recipients.</summary>
        Public Property RecipientsData As String
            Get
                ' Builds the text from the cached list when there is one. For example, a "D"
                ' recipient with Id 12 and a "U" recipient with Id 3 give "D:12;U:3".
                If fRecipients IsNot Nothing Then Return String.Join(";", fRecipients.Select(Function(r) $"{r.Type}:{r.Id}"))
                Return fRecipientsData
            End Get
            Set(value As String)
                fRecipientsData = value
                ' Dropping the list makes Recipients parse the new text. Without this, the getter
                ' would keep returning text built from the old list.
                fRecipients = Nothing
            End Set
        End Property

        ''' <summary>The stored form of Filter.</summary>
        Public Property FilterData As String
            Get
                If fFilter IsNot Nothing Then Return String.Join(";", fFilter.Select(Function(f) $"{f.Type}:{f.ID}"))
                Return fFilterData
            End Get
            Set(value As String)
                fFilterData = value
                fFilter = Nothing
            End Set
        End Property

        Public ReadOnly Property Recipients As List(Of AnnouncementRecipient)
            Get
                If fRecipients Is Nothing Then
                    ' Parsed on first read and then kept. Callers get this same list, so anything
                    ' they add or remove changes RecipientsData. Empty or Nothing data gives an
                    ' empty list.
                    fRecipients = ParseItems(fRecipientsData).Select(Function(i) New AnnouncementRecipient With {.Type = i.Key, .Id = i.Value}).ToList
                End If
                Return fRecipients
            End Get
        End Property

        Public ReadOnly Property Filter As List(Of AnnouncementFilter)
            Get
                If fFilter Is Nothing Then
                    ' Same lazy parse as Recipients, so changes to the returned list flow into
                    ' FilterData.
                    fFilter = ParseItems(fFilterData).Select(Function(i) New AnnouncementFilter With {.Type = i.Key, .ID = i.Value}).ToList
                End If
                Return fFilter
            End Get
        End Property

        Private Shared Function ParseItems(data As String) As List(Of KeyValuePair(Of String, Integer))
            Dim items As New List(Of KeyValuePair(Of String, Integer))
            ' Nothing or empty text gives no items instead of one empty item.
            If String.IsNullOrEmpty(data) Then Return items
            For Each item In data.Split(";"c)
                Dim parts = item.Split(":"c)
                ' An item without exactly one colon is skipped, such as the empty piece after a
                ' trailing ";". So "D:12;bad;U:3;" gives two pairs. A non-numeric id makes CInt
                ' throw.
                If parts.Length = 2 Then items.Add(New KeyValuePair(Of String, Integer)(parts(0), CInt(parts(1))))
            Next
            Return items
        End Function

        ''' <summary>The announcement as a simple HTML page: the title as heading, then the text.</summary>
        Public Function ExportToHtml() As String
            ' Encoding first makes markup characters in the text show literally. Turning CRLF into
            ' LF before the replace makes each line break one <br/> instead of two.
            Dim body = WebUtility.HtmlEncode(If(Text, "")).Replace(vbCrLf, vbLf).Replace(vbLf, "<br/>")
            Return $"<html><body><h1>{WebUtility.HtmlEncode(If(Title, ""))}</h1><p>{body}</p></body></html>"
        End Function

        ''' <summary>Writes the announcement as a PDF (title, then the text) to stream and rewinds it.</summary>
        Public Sub ExportToPDF(stream As Stream)
            SyncLock FontResolverLock
                ' Set only when no resolver exists yet, so a resolver installed elsewhere is kept.
                If GlobalFontSettings.FontResolver Is Nothing Then
                    GlobalFontSettings.FontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
                End If
            End SyncLock

            ' Points left clear on every side of each page.
            Const Margin As Double = 50
            Dim document As New PdfDocument()
            document.Info.Title = If(Title, "")
            Dim titleFont As New XFont("Arial", 16, XFontStyleEx.Bold)
            Dim textFont As New XFont("Arial", 11, XFontStyleEx.Regular)

            Dim page As PdfPage = document.AddPage()
            Dim gfx As XGraphics = XGraphics.FromPdfPage(page)
            Dim y As Double = Margin
            ' The lambda changes page, gfx and y in the enclosing method. When the next line would
            ' pass the bottom margin, it closes the current page's graphics and starts a new page.
            ' For example, at y 780 on an 842-point page the limit is 792, so a 13-point line
            ' (ending at 793) goes to the next page.
            Dim writeLine = Sub(line As String, font As XFont)
                                If y + font.GetHeight() > page.Height.Point - Margin Then
                                    gfx.Dispose()
                                    page = document.AddPage()
                                    gfx = XGraphics.FromPdfPage(page)
                                    y = Margin
                                End If
                                ' The point is placed a line height below y, so the text fills the
                                ' slot between y and the new y.
                                gfx.DrawString(line, font, XBrushes.Black, New XPoint(Margin, y + font.GetHeight()))
                                y += font.GetHeight()
                            End Sub

            ' Lines are wrapped to the page width less both margins, measured with the graphics of
            ' the page current at that moment.
            For Each line In WrapLines(gfx, Title, titleFont, page.Width.Point - 2 * Margin)
                writeLine(line, titleFont)
            Next
            ' An empty line of text height separates the title from the text.
            writeLine("", textFont)
            For Each line In WrapLines(gfx, Text, textFont, page.Width.Point - 2 * Margin)
                writeLine(line, textFont)
            Next
            ' Graphics of earlier pages were closed in writeLine; only the last page's graphics
            ' remain open here.
            gfx.Dispose()

            document.Save(stream, False)
            ' Rewound so the caller can read the PDF from its start.
            stream.Position = 0
        End Sub

        ''' <summary>The text broken into lines no wider than width (a single word wider than width keeps its own line).</summary>
        Private Shared Function WrapLines(gfx As XGraphics, text As String, font As XFont, width As Double) As List(Of String)
            Dim lines As New List(Of String)
            ' Each source line is wrapped on its own, and an empty source line gives an empty
            ' output line, so blank lines are kept.
            For Each paragraph In If(text, "").Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
                Dim line = ""
                For Each word In paragraph.Split(" "c)
                    Dim candidate = If(line.Length = 0, word, line & " " & word)
                    ' With room for two words, "aa bb cc" yields "aa bb" and then "cc". The length
                    ' check always accepts a line's first word, even one wider than width.
                    If line.Length > 0 AndAlso gfx.MeasureString(candidate, font).Width > width Then
                        lines.Add(line)
                        line = word
                    Else
                        line = candidate
                    End If
                Next
                lines.Add(line)
            Next
            Return lines
        End Function
    End Class
End Namespace
