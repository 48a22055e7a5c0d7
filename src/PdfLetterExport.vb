' Renders plain letter text as an A4 PDF with PDFsharp. Save splits the text into lines and asks
' WordExport.ChooseStyle for a style name for each line. It maps that name to a font, colour,
' spacing and indent, wraps the line with WrapLine, and starts a new page with a header whenever
' the bottom margin would be crossed. Footers are added to every page only after all text is
' placed, so the page total is final. The PDF is written to a temporary file beside the target and
' then moved onto the target path.
Imports System.IO
Imports System.Text.RegularExpressions
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Public NotInheritable Class PdfLetterExport
    Private Shared ReadOnly textColor As XColor = XColor.FromArgb(23, 42, 72)
    Private Shared ReadOnly blue As XColor = XColor.FromArgb(7, 113, 202)
    Private Shared ReadOnly grey As XColor = XColor.FromArgb(96, 107, 120)
    Private Shared ReadOnly ruleColor As XColor = XColor.FromArgb(210, 225, 239)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Where the platform has no "Segoe UI" (Linux, Mono), PDFsharp falls back to its own failsafe
    ''' fonts; Windows keeps its real font.
    ''' </summary>
    Shared Sub New()
        PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
    End Sub

    ''' <summary>
    ''' A language of "en", in any case, gives English labels and metadata; any other value gives
    ''' French. A blank path or a blank letter throws ArgumentException before anything is written.
    ''' </summary>
    Public Shared Sub Save(filePath As String, visibleLetter As String, Optional language As String = "fr")
        If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentException("Un chemin de sortie est obligatoire.", NameOf(filePath))
        If String.IsNullOrWhiteSpace(visibleLetter) Then Throw New ArgumentException("Le courrier est vide.", NameOf(visibleLetter))

        Dim outputDirectory As String = Path.GetDirectoryName(Path.GetFullPath(filePath))
        ' Path.GetDirectoryName returns Nothing for a root path, so the folder is only created
        ' when a name came back.
        If Not String.IsNullOrWhiteSpace(outputDirectory) Then Directory.CreateDirectory(outputDirectory)

        ' The temporary file sits in the output folder so File.Replace and File.Move stay on one
        ' volume; the GUID keeps concurrent exports from colliding.
        Dim temporaryPath As String = Path.Combine(outputDirectory, ".rmp-pdf-" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim english As Boolean = String.Equals(language, "en", StringComparison.OrdinalIgnoreCase)
        Dim bodyFont As New XFont("Segoe UI", 10, XFontStyleEx.Regular)
        Dim labelFont As New XFont("Segoe UI", 10, XFontStyleEx.Bold)
        Dim sectionFont As New XFont("Segoe UI", 11.4, XFontStyleEx.Bold)
        Dim subjectFont As New XFont("Segoe UI", 12.2, XFontStyleEx.Bold)
        Dim metaFont As New XFont("Segoe UI", 8.5, XFontStyleEx.Regular)
        Dim placeholderFont As New XFont("Segoe UI", 9.8, XFontStyleEx.Italic)

        Try
            Using document As New PdfDocument()
                document.Info.Title = If(english, "Letter - Réflexe Maison Pro", "Courrier - Réflexe Maison Pro")
                document.Info.Subject = If(english, "Letter written from verified case details", "Courrier issu des faits saisis dans le dossier")
                document.Info.Creator = "Réflexe Maison Pro"
                Dim page = document.AddPage()
                page.Size = PdfSharp.PageSize.A4
                Dim gfx = XGraphics.FromPdfPage(page)
                Dim pageWidth = page.Width.Point
                Dim pageHeight = page.Height.Point
                ' Margins are in points: 68 on each side, with the body running from 96 (below the
                ' header rule at 67) to 87 above the page edge, which leaves room for the footer
                ' rule at 63 from the bottom.
                Dim left = 68.0
                Dim right = pageWidth - 68.0
                Dim top = 96.0
                Dim bottom = pageHeight - 87.0
                Dim width = right - left
                DrawPageHeader(gfx, pageWidth, english, metaFont)

                ' CRLF and lone CR are turned into LF first so every line-break form splits the
                ' same way; empty entries are kept so that blank lines become 6 points of vertical
                ' space.
                For Each rawLine In visibleLetter.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(New Char() {ControlChars.Lf}, StringSplitOptions.None)
                    Dim line = rawLine.Trim()
                    If line.Length = 0 Then
                        top += 6
                        Continue For
                    End If

                    ' Style names not listed below, and the "RMPBody"-like default, keep the body
                    ' font, text colour and a 4-point gap after.
                    Dim style = WordExport.ChooseStyle(line)
                    Dim font As XFont = bodyFont
                    Dim gapBefore = 0.0
                    Dim gapAfter = 4.0
                    Dim firstIndent = 0.0
                    Dim lineColor As XColor = textColor

                    Select Case style
                        Case "RMPSubject"
                            font = subjectFont
                            gapBefore = 12.0
                            gapAfter = 10.0
                        Case "RMPSection"
                            font = sectionFont
                            gapBefore = 13.0
                            gapAfter = 8.0
                            lineColor = blue
                        Case "RMPLabel"
                            font = labelFont
                            gapBefore = 7.0
                            gapAfter = 2.0
                        Case "RMPDate", "RMPRecipient"
                            font = metaFont
                            lineColor = grey
                            gapAfter = 5.0
                        Case "RMPBullet"
                            firstIndent = 12.0
                            gapAfter = 3.0
                        Case "RMPSalutation", "RMPClosing"
                            gapBefore = 8.0
                            gapAfter = 6.0
                        Case "RMPPlaceholder"
                            font = placeholderFont
                            lineColor = grey
                    End Select

                    Dim wrapped = WrapLine(gfx, line, font, width - firstIndent)
                    ' Line height is 1.53 times the font size, e.g. 10 pt body text takes 15.3 pt
                    ' and an 11.4 pt section heading takes about 17.4 pt.
                    Dim lineHeight = font.Size * 1.53
                    ' Headings need room for two lines so they are not left alone at the foot of a
                    ' page. WrapLine always returns at least one entry, so this is 2 for headings
                    ' and 1 otherwise. Example: with an A4 bottom of about 755, a section at top
                    ' 730 needs 730 + 13 + 2 × 17.4 ≈ 778, which moves it to a new page.
                    Dim keepCount = If(style = "RMPSection" OrElse style = "RMPSubject", Math.Min(2, wrapped.Count + 1), 1)
                    If top + gapBefore + (lineHeight * keepCount) > bottom Then
                        ' The finished page's graphics are released before drawing on the new one.
                        ' The gap before is dropped so the line starts right at the top of the
                        ' fresh page.
                        gfx.Dispose()
                        Dim extraPage = document.AddPage()
                        extraPage.Size = PdfSharp.PageSize.A4
                        gfx = XGraphics.FromPdfPage(extraPage)
                        DrawPageHeader(gfx, pageWidth, english, metaFont)
                        top = 96.0
                        gapBefore = 0.0
                    End If

                    top += gapBefore

                    For Each wrappedLine In wrapped
                        ' A long wrapped paragraph can still overflow partway through, so each
                        ' wrapped line is checked on its own and continues on a new page.
                        If top + lineHeight > bottom Then
                            gfx.Dispose()
                            Dim extraPage = document.AddPage()
                            extraPage.Size = PdfSharp.PageSize.A4
                            gfx = XGraphics.FromPdfPage(extraPage)
                            DrawPageHeader(gfx, pageWidth, english, metaFont)
                            top = 96.0
                        End If

                        Dim x = left + firstIndent
                        ' Dates are right-aligned by measuring their width; Math.Max keeps them at
                        ' the left margin if they are wider than the column.
                        If style = "RMPDate" Then x = Math.Max(left, right - gfx.MeasureString(wrappedLine, font).Width)
                        gfx.DrawString(wrappedLine, font, New XSolidBrush(lineColor),
                                       New XRect(x, top, width - firstIndent, lineHeight), XStringFormats.TopLeft)
                        top += lineHeight
                    Next

                    top += gapAfter
                Next

                ' The last page's graphics must be released before the pages are reopened in
                ' Append mode for footers.
                gfx.Dispose()

                For i As Integer = 0 To document.Pages.Count - 1
                    ' Append mode draws over the existing page content instead of replacing it.
                    Using footerGraphics = XGraphics.FromPdfPage(document.Pages(i), XGraphicsPdfPageOptions.Append)
                        DrawPageFooter(footerGraphics, pageWidth, pageHeight, metaFont, i + 1, document.Pages.Count, english)
                    End Using
                Next

                document.Save(temporaryPath)
            End Using

            ' File.Replace is used when the target exists and File.Move otherwise, because Move
            ' fails on an existing file.
            If File.Exists(filePath) Then File.Replace(temporaryPath, filePath, Nothing) Else File.Move(temporaryPath, filePath)
        Finally
            ' After success the temporary file has already been moved away; this removes it only
            ' when saving or moving failed.
            If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the label at y 40 and a thin rule at y 67, both within the same 68-point side margins
    ''' as the body.
    ''' </summary>
    Private Shared Sub DrawPageHeader(gfx As XGraphics, pageWidth As Double, english As Boolean, font As XFont)
        Dim text = If(english, "CORRESPONDENCE", "CORRESPONDANCE")
        gfx.DrawString(text, font, New XSolidBrush(blue), New XRect(68, 40, pageWidth - 136, 18), XStringFormats.TopLeft)
        gfx.DrawLine(New XPen(ruleColor, 0.8), 68.0, 67.0, pageWidth - 68, 67.0)
    End Sub

    ''' <summary>
    ''' Places a rule 63 points above the page bottom, the label at the left and "Page n of total"
    ''' right-aligned, with 4 points of slack so the measured text is not clipped.
    ''' </summary>
    Private Shared Sub DrawPageFooter(gfx As XGraphics, pageWidth As Double, pageHeight As Double, font As XFont, number As Integer, total As Integer, english As Boolean)
        Dim left = 68.0
        Dim right = pageWidth - 68.0
        Dim y = pageHeight - 63.0
        gfx.DrawLine(New XPen(ruleColor, 0.8), left, y, right, y)
        gfx.DrawString(If(english, "LETTER", "COURRIER"), font, New XSolidBrush(grey), New XRect(left, y + 9, right - left, 19), XStringFormats.TopLeft)
        Dim pageText = If(english, "Page " & number.ToString() & " of " & total.ToString(), "Page " & number.ToString() & " sur " & total.ToString())
        Dim w = gfx.MeasureString(pageText, font).Width
        gfx.DrawString(pageText, font, New XSolidBrush(grey), New XRect(right - w - 4, y + 9, w + 4, 19), XStringFormats.TopLeft)
    End Sub

    ''' <summary>
    ''' Greedy word wrap: words are added to the current line while the measured width fits. A
    ''' single word wider than the available width is cut into chunks that each fit.
    ''' </summary>
    Private Shared Function WrapLine(gfx As XGraphics, source As String, font As XFont, available As Double) As List(Of String)
        Dim result As New List(Of String)()
        Dim current = ""
        For Each word In Regex.Split(source.Trim(), "\s+")
            If word.Length = 0 Then Continue For
            Dim candidate = If(current.Length = 0, word, current & " " & word)
            If gfx.MeasureString(candidate, font).Width <= available Then
                current = candidate
            Else
                If current.Length > 0 Then result.Add(current)
                current = word
                ' Each pass finds the longest prefix that fits. cut never goes below 1, so every
                ' chunk has at least one character and the loop always advances, even if one
                ' character alone is too wide.
                While current.Length > 1 AndAlso gfx.MeasureString(current, font).Width > available
                    Dim cut = current.Length - 1
                    While cut > 1 AndAlso gfx.MeasureString(current.Substring(0, cut), font).Width > available
                        cut -= 1
                    End While
                    result.Add(current.Substring(0, cut))
                    current = current.Substring(cut)
                End While
            End If
        Next

        If current.Length > 0 Then result.Add(current)
        ' Whitespace-only input yields no words, so an empty string is returned so that callers
        ' always get one line.
        If result.Count = 0 Then result.Add("")
        Return result
    End Function
End Class
