' Lays out a plain-text letter on A4 pages and shows it in a print preview or sends it to a
' printer, with English or French labels. Both public entry points wrap the text in a private Job
' that owns a PrintDocument, its fonts and the page state, and they dispose of it once the dialog
' closes. On each print run, BeginPrint resets that state. The first PrintPage call then splits
' the text into lines and pages against the real margin bounds, and each later call draws one
' stored page with its header, footer and page count. The style string for each line comes from
' WordExport.ChooseStyle and picks its font, spacing, indent and colour.
Imports System.Drawing.Printing
Imports System.Text.RegularExpressions

''' <summary>
''' Exposes only shared entry points; the private constructor prevents instances.
''' </summary>
Public NotInheritable Class LetterPrint
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The preview dialog drives BeginPrint and PrintPage itself, so the nested Using blocks keep
    ''' the job's fonts alive until ShowDialog returns.
    ''' </summary>
    Public Shared Sub ShowPreview(owner As IWin32Window, textValue As String, language As String)
        Using job As New Job(textValue, language)
            Using dialog As New PrintPreviewDialog With {.Document = job.Document, .UseAntiAlias = True,
                .WindowState = FormWindowState.Maximized, .Text = If(language = "en", "Letter print preview", "Aperçu avant impression du courrier")}
                dialog.ShowDialog(owner)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Pages print only when the user confirms. A chosen page range reaches BeforePrint and
    ''' PrintPage through Document.PrinterSettings, which the dialog edits.
    ''' </summary>
    Public Shared Sub Print(owner As IWin32Window, textValue As String, language As String)
        Using job As New Job(textValue, language)
            Using dialog As New PrintDialog With {.Document = job.Document, .UseEXDialog = True, .AllowSomePages = True,
                .AllowSelection = False}
                If dialog.ShowDialog(owner) = DialogResult.OK Then
                    job.Document.Print()
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Carries one document across print runs: the text, the normalised language, the laid-out
    ''' pages and the index of the next page to draw.
    ''' </summary>
    Private NotInheritable Class Job
        Implements IDisposable

        Public ReadOnly Document As PrintDocument
        Private ReadOnly textValue As String
        Private ReadOnly language As String
        ''' <summary>
        ''' Stays Nothing until the first PrintPage of a run, so layout is measured with that run's
        ''' Graphics and margins.
        ''' </summary>
        Private pages As List(Of List(Of PrintedLine))
        ''' <summary>
        ''' Zero-based index of the page the next PrintPage call draws; the footer shows it plus
        ''' one.
        ''' </summary>
        Private pageNumber As Integer = 0
        Private ReadOnly bodyFont As New Font("Segoe UI", 10.2!, FontStyle.Regular, GraphicsUnit.Point)
        Private ReadOnly labelFont As New Font("Segoe UI", 9.7!, FontStyle.Bold, GraphicsUnit.Point)
        Private ReadOnly sectionFont As New Font("Segoe UI", 11.1!, FontStyle.Bold, GraphicsUnit.Point)
        Private ReadOnly subjectFont As New Font("Segoe UI", 12.3!, FontStyle.Bold, GraphicsUnit.Point)
        Private ReadOnly metaFont As New Font("Segoe UI", 9.9!, FontStyle.Regular, GraphicsUnit.Point)
        Private ReadOnly footerFont As New Font("Segoe UI", 8.2!, FontStyle.Regular, GraphicsUnit.Point)
        Private ReadOnly mutedFont As New Font("Segoe UI", 9.6!, FontStyle.Italic, GraphicsUnit.Point)
        Private ReadOnly ink As Color = Color.FromArgb(21, 42, 72)
        Private ReadOnly cobalt As Color = Color.FromArgb(6, 112, 198)
        Private ReadOnly muted As Color = Color.FromArgb(96, 109, 124)

        Private Class PrintedLine
            Public Property Text As String
            Public Property Style As String
            Public Property Y As Single
        End Class

        Public Sub New(source As String, lang As String)
            textValue = If(source, "")
            ' Any value other than "en", including Nothing, falls back to French.
            language = If(lang = "en", "en", "fr")
            Document = New PrintDocument With {.DocumentName = If(language = "en", "Letter - Reflexe Maison Pro", "Courrier - Réflexe Maison Pro")}
            ' PaperSize and Margins are in hundredths of an inch, so this is 8.27 by 11.69 inches
            ' with 0.98-inch sides and bottom and a 1.18-inch top.
            Document.DefaultPageSettings.PaperSize = New PaperSize("A4", 827, 1169)
            Document.DefaultPageSettings.Margins = New Margins(98, 98, 118, 98)
            AddHandler Document.BeginPrint, AddressOf BeforePrint
            AddHandler Document.PrintPage, AddressOf PrintPage
        End Sub

        ''' <summary>
        ''' Resetting here makes a rerun of the same document start again at its first page (the
        ''' first of the range chosen in the print dialog, if any) with a fresh layout, instead of
        ''' indexing past the end of the old one.
        ''' </summary>
        Private Sub BeforePrint(sender As Object, e As PrintEventArgs)
            pages = Nothing
            ' A range of pages 2 to 3 sets pageNumber to 1; a FromPage of 0 is clamped to 0.
            pageNumber = If(Document.PrinterSettings.PrintRange = PrintRange.SomePages, Math.Max(Document.PrinterSettings.FromPage - 1, 0), 0)
        End Sub

        ''' <summary>
        ''' Unknown or empty style names fall back to the body font.
        ''' </summary>
        Private Function FontFor(style As String) As Font
            Select Case style
                Case "RMPSection" : Return sectionFont
                Case "RMPSubject" : Return subjectFont
                Case "RMPLabel" : Return labelFont
                Case "RMPDate", "RMPRecipient" : Return metaFont
                Case "RMPPlaceholder" : Return mutedFont
                Case Else : Return bodyFont
            End Select
        End Function

        ''' <summary>
        ''' Gap added above a paragraph, in the units of the margin bounds; it is dropped when the
        ''' paragraph opens a new page.
        ''' </summary>
        Private Function SpacingBefore(style As String) As Single
            Select Case style
                Case "RMPSubject" : Return 15
                Case "RMPSection" : Return 13
                Case "RMPSalutation", "RMPClosing" : Return 9
                Case "RMPLabel" : Return 5
                Case Else : Return 0
            End Select
        End Function

        Private Function SpacingAfter(style As String) As Single
            Select Case style
                Case "RMPSpacer", "RMPSection" : Return 5
                Case "RMPSubject" : Return 12
                Case "RMPLabel" : Return 2
                Case Else : Return 5
            End Select
        End Function

        ''' <summary>
        ''' Wraps greedily: words are appended while the measured line still fits, and the first
        ''' word that overflows starts a new line. Runs of whitespace collapse to single spaces, and
        ''' a blank paragraph yields one empty string, so callers always get at least one line.
        ''' </summary>
        Private Function Wrap(g As Graphics, paragraph As String, font As Font, maxWidth As Single) As List(Of String)
            Dim result As New List(Of String)
            Dim words = Regex.Split(paragraph.Trim(), "\s+")
            Dim current As String = ""
            For Each word In words
                If word.Length = 0 Then Continue For
                Dim candidate As String = If(current.Length = 0, word, $"{current} {word}")
                ' The length test keeps the first word on a line even when it is too wide on its
                ' own; the loop below then cuts it.
                If current.Length <> 0 AndAlso g.MeasureString(candidate, font).Width > maxWidth Then
                    result.Add(current)
                    current = word
                Else
                    current = candidate
                End If
                ' Rare long token: split it so narrow documents never overflow the page.
                While current.Length > 1 AndAlso g.MeasureString(current, font).Width > maxWidth
                    ' Searches back from one character short for the longest prefix that fits. It
                    ' stops at one character so each pass makes progress, and the remainder is
                    ' measured again by the outer loop.
                    Dim split = current.Length - 1
                    While split > 1 AndAlso g.MeasureString(current.Substring(0, split), font).Width > maxWidth
                        split -= 1
                    End While
                    result.Add(current.Substring(0, split))
                    current = current.Substring(split)
                End While
            Next
            If current.Length > 0 Then result.Add(current)
            If result.Count = 0 Then result.Add("")
            Return result
        End Function

        Private Function BuildPages(g As Graphics, bounds As Rectangle) As List(Of List(Of PrintedLine))
            ' Starting with one empty page lets Last() be used without checks.
            Dim result As New List(Of List(Of PrintedLine)) From {New List(Of PrintedLine)()}
            ' Text starts 24 units below the top margin and must end 16 above the bottom; 6 units
            ' of width are left spare.
            Dim y As Single = bounds.Top + 24.0F
            Dim maxY As Single = bounds.Bottom - 16.0F
            Dim maxWidth As Single = bounds.Width - 6.0F
            ' Normalising line endings makes CRLF, CR and LF split alike.
            For Each raw In textValue.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
                Dim text = raw.Trim()
                Dim style = WordExport.ChooseStyle(text)
                Dim font = FontFor(style), before = SpacingBefore(style), after = SpacingAfter(style)
                Dim indent As Single = If(style = "RMPBullet", 18, 0)
                ' A blank line adds a 7-unit gap but stores nothing. A gap that runs past maxY is
                ' caught by the next paragraph's page check.
                If text.Length = 0 Then
                    y += 7
                    Continue For
                End If
                Dim lines = Wrap(g, text, font, maxWidth - indent)
                ' A font 20 units high gives 20 × 1.27 + 1 = 26.4 units per line.
                Dim lineHeight = font.GetHeight(g) * 1.27F + 1
                ' Moves the whole paragraph to a new page when its leading gap plus first line
                ' would cross maxY. The Count test never leaves a page empty: an overlong line on
                ' an empty page is placed there anyway.
                If y + before + lineHeight > maxY AndAlso result.Last().Count > 0 Then
                    result.Add(New List(Of PrintedLine))
                    y = bounds.Top + 24.0F
                    before = 0
                End If
                y += before
                For Each line In lines
                    ' Later lines of a long paragraph can still break onto following pages one at
                    ' a time.
                    If y + lineHeight > maxY AndAlso result.Last().Count > 0 Then
                        result.Add(New List(Of PrintedLine))
                        y = bounds.Top + 24.0F
                    End If
                    result.Last().Add(New PrintedLine With {.Text = line, .Style = style, .Y = y})
                    y += lineHeight
                Next
                y += after
            Next
            Return result
        End Function

        Private Sub PrintPage(sender As Object, e As PrintPageEventArgs)
            Dim g = e.Graphics
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
            ' Layout uses this page's Graphics so that wrapping matches what is drawn.
            If pages Is Nothing Then pages = BuildPages(g, e.MarginBounds)
            ' A range that starts after the last page has nothing to print.
            If pageNumber >= pages.Count Then
                e.Cancel = True
                Return
            End If
            Dim bounds = e.MarginBounds
            Using cobaltBrush As New SolidBrush(cobalt), inkBrush As New SolidBrush(ink), mutedBrush As New SolidBrush(muted),
                  pen As New Pen(Color.FromArgb(181, 207, 231), 1)
                ' The header and footer sit outside the margin bounds, above the top margin and
                ' below the bottom one.
                g.DrawString(If(language = "en", "CORRESPONDENCE", "CORRESPONDANCE"), footerFont, cobaltBrush, bounds.Left, bounds.Top - 57.0F)
                g.DrawLine(pen, bounds.Left, bounds.Top - 32.0F, bounds.Right, bounds.Top - 32.0F)
                For Each line In pages(pageNumber)
                    Dim font = FontFor(line.Style)
                    ' Sections are drawn in cobalt, dates and placeholders in the muted colour,
                    ' and everything else in ink.
                    Dim brush As Brush = If(line.Style = "RMPSection", cobaltBrush, If(line.Style = "RMPDate" OrElse line.Style = "RMPPlaceholder", mutedBrush, inkBrush))
                    Dim x As Single = bounds.Left + If(line.Style = "RMPBullet", 18.0F, 0.0F)
                    If line.Style = "RMPDate" Then
                        Dim width = g.MeasureString(line.Text, font).Width
                        ' Dates are right-aligned to the margin; Max keeps an over-wide date from
                        ' starting left of it.
                        x = Math.Max(bounds.Left, bounds.Right - width)
                    End If
                    g.DrawString(line.Text, font, brush, x, line.Y)
                Next
                g.DrawLine(pen, bounds.Left, bounds.Bottom + 26.0F, bounds.Right, bounds.Bottom + 26.0F)
                g.DrawString(If(language = "en", "LETTER", "COURRIER"), footerFont, mutedBrush, bounds.Left, bounds.Bottom + 34.0F)
                Dim foot = If(language = "en", $"Page {pageNumber + 1} of {pages.Count}", $"Page {pageNumber + 1} sur {pages.Count}")
                ' The page count is right-aligned by subtracting its measured width.
                g.DrawString(foot, footerFont, mutedBrush, bounds.Right - g.MeasureString(foot, footerFont).Width, bounds.Bottom + 34.0F)
            End Using
            pageNumber += 1
            ' Stops at the end of the chosen range or the last page, whichever comes first; a
            ' range of 2 to 9 on a three-page letter ends after page 3.
            Dim lastPage = If(Document.PrinterSettings.PrintRange = PrintRange.SomePages, Math.Min(Document.PrinterSettings.ToPage, pages.Count), pages.Count)
            e.HasMorePages = pageNumber < lastPage
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Brushes and pens are disposed per page, so only the document and the seven fonts
            ' remain to release here.
            Document.Dispose()
            bodyFont.Dispose() : labelFont.Dispose() : sectionFont.Dispose() : subjectFont.Dispose()
            metaFont.Dispose() : footerFont.Dispose() : mutedFont.Dispose()
        End Sub
    End Class
End Class
