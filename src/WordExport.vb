' Builds a .docx letter by copying a bundled Word template entry by entry and replacing the
' paragraph that holds the [[RMP_CONTENT]] marker with one styled paragraph per line of plain
' text. Save handles the files and the archive. FillDocument rewrites the document XML, using
' CleanXmlText to drop characters XML cannot hold, ChooseStyle to pick a style id from each line's
' wording and MakeParagraph to build the markup. For English output, a few French words in the
' first header and footer parts are swapped.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq

Public NotInheritable Class WordExport
    ''' <summary>
    ''' Every element this class looks up or creates must use this namespace, or it will not match
    ''' the template's elements.
    ''' </summary>
    Private Shared ReadOnly wordNs As XNamespace = XNamespace.Get("http://schemas.openxmlformats.org/wordprocessingml/2006/main")

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Null text becomes empty; splitting "" gives one empty line, so the letter body is a single
    ''' RMPSpacer paragraph.
    ''' </summary>
    Public Shared Sub Save(filePath As String, plainText As String, Optional language As String = "fr")
        If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentException("Chemin non renseigné.")
        If plainText Is Nothing Then plainText = String.Empty

        Dim templatePath As String = Path.Combine(AppContext.BaseDirectory, "Templates", "Courrier_Professionnel.docx")
        If Not File.Exists(templatePath) Then
            Throw New FileNotFoundException("Le modèle Word professionnel est absent. Recompilez le projet en conservant le dossier Templates.", templatePath)
        End If

        ' Writing the temporary file beside the target keeps the final move or replace within one
        ' folder. When there is no parent folder, the system temp folder is used instead.
        Dim targetFolder As String = Path.GetDirectoryName(Path.GetFullPath(filePath))
        If Not String.IsNullOrWhiteSpace(targetFolder) Then Directory.CreateDirectory(targetFolder)
        Dim temporary As String = Path.Combine(If(String.IsNullOrWhiteSpace(targetFolder), Path.GetTempPath(), targetFolder), ".rmp-" & Guid.NewGuid().ToString("N") & ".docx")
        Try
            Using source = ZipFile.OpenRead(templatePath)
                ' CreateNew fails if a file with the generated name already exists.
                Using output = New FileStream(temporary, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                    ' leaveOpen keeps the FileStream open while the archive writes its central
                    ' directory when this Using ends.
                    Using archive = New ZipArchive(output, ZipArchiveMode.Create, leaveOpen:=True)
                        For Each entry In source.Entries
                            Using target = archive.CreateEntry(entry.FullName, CompressionLevel.Optimal).Open()
                                If entry.FullName.Equals("word/document.xml", StringComparison.OrdinalIgnoreCase) Then
                                    Using input = entry.Open()
                                        ' PreserveWhitespace keeps spacing inside the template's
                                        ' existing text, and the writer emits UTF-8 without a
                                        ' byte-order mark and without indentation, so no
                                        ' whitespace is added.
                                        Dim document = XDocument.Load(input, LoadOptions.PreserveWhitespace)
                                        FillDocument(document, plainText)
                                        Dim writerSettings As New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .Indent = False}
                                        Using xw = XmlWriter.Create(target, writerSettings)
                                            document.Save(xw)
                                        End Using
                                    End Using
                                ElseIf language = "en" AndAlso
                                                    (entry.FullName.Equals("word/header1.xml", StringComparison.OrdinalIgnoreCase) OrElse
                                                     entry.FullName.Equals("word/footer1.xml", StringComparison.OrdinalIgnoreCase)) Then
                                    ' Plain string replacement on the raw XML, so it also applies
                                    ' inside markup, and a word split across several text runs is
                                    ' not matched.
                                    Using reader = New StreamReader(entry.Open(), Encoding.UTF8)
                                        Dim text = reader.ReadToEnd().
                                            Replace("CORRESPONDANCE", "CORRESPONDENCE").
                                            Replace("COURRIER", "LETTER").
                                            Replace(" sur ", " of ")
                                        Using writer = New StreamWriter(target, New UTF8Encoding(False))
                                            writer.Write(text)
                                        End Using
                                    End Using
                                Else
                                    ' Every other entry is copied unchanged into a newly
                                    ' compressed entry of the same name.
                                    Using input = entry.Open()
                                        input.CopyTo(target)
                                    End Using
                                End If
                            End Using
                        Next
                    End Using
                End Using
            End Using
            ' Same swap as in the store backup. If anything above throws, Finally deletes the
            ' partial temporary file.
            If File.Exists(filePath) Then File.Replace(temporary, filePath, Nothing) Else File.Move(temporary, filePath)
        Finally
            If File.Exists(temporary) Then File.Delete(temporary)
        End Try
    End Sub

    ''' <summary>
    ''' Searches only the body's direct child paragraphs, and the marker must sit within a single
    ''' w:t element; otherwise it throws. The whole marker paragraph is replaced, so any other text
    ''' in it is dropped.
    ''' </summary>
    Private Shared Sub FillDocument(document As XDocument, plainText As String)
        Dim body As XElement = document.Descendants(wordNs + "body").FirstOrDefault()
        If body Is Nothing Then Throw New InvalidDataException("Modèle Word non valide : corps absent.")
        Dim placeholder As XElement = body.Elements(wordNs + "p").
            FirstOrDefault(Function(p) p.Descendants(wordNs + "t").Any(Function(t) t.Value.IndexOf("[[RMP_CONTENT]]", StringComparison.Ordinal) >= 0))
        If placeholder Is Nothing Then Throw New InvalidDataException("Modèle Word non valide : emplacement du courrier introuvable.")
        ' CRLF is replaced before lone CR; in the other order each CRLF would become two LFs and
        ' add an empty paragraph. "a\r\nb" becomes "a\nb" and yields two paragraphs.
        Dim normalized As String = plainText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Dim added As New List(Of XElement)()
        For Each rawLine As String In normalized.Split(ControlChars.Lf)
            ' Trimming drops indentation, and a line of only spaces becomes an empty spacer
            ' paragraph.
            Dim line As String = CleanXmlText(rawLine).Trim()
            added.Add(MakeParagraph(line, ChooseStyle(line)))
        Next
        ' Inserting before removing keeps the new paragraphs at the marker's position.
        placeholder.AddBeforeSelf(added)
        placeholder.Remove()
    End Sub

    ''' <summary>
    ''' The first matching rule wins, so order matters. "1. Faits :" is a section because that test
    ''' runs before the trailing-colon label test, and "- note :" is a bullet for the same reason.
    ''' </summary>
    Friend Shared Function ChooseStyle(line As String) As String
        If line.Length = 0 Then Return "RMPSpacer"
        If line.StartsWith("Date du courrier :", StringComparison.OrdinalIgnoreCase) OrElse line.StartsWith("Letter date:", StringComparison.OrdinalIgnoreCase) Then Return "RMPDate"
        If line.StartsWith("Destinataire :", StringComparison.OrdinalIgnoreCase) OrElse line.StartsWith("Recipient:", StringComparison.OrdinalIgnoreCase) OrElse
           line.StartsWith("Référence communiquée :", StringComparison.OrdinalIgnoreCase) OrElse line.StartsWith("Reference supplied:", StringComparison.OrdinalIgnoreCase) Then Return "RMPRecipient"
        If line.StartsWith("Objet :", StringComparison.OrdinalIgnoreCase) OrElse line.StartsWith("Subject:", StringComparison.OrdinalIgnoreCase) Then Return "RMPSubject"
        ' Needs a number without a leading zero, a period and whitespace: "2. Demande" matches,
        ' while "0. x" and "2.Demande" do not.
        If Regex.IsMatch(line, "^[1-9][0-9]*\.\s+") Then Return "RMPSection"
        If line.Equals("Madame, Monsieur,", StringComparison.OrdinalIgnoreCase) OrElse line.Equals("Dear Sir or Madam,", StringComparison.OrdinalIgnoreCase) Then Return "RMPSalutation"
        If line.StartsWith("- ", StringComparison.Ordinal) Then Return "RMPBullet"
        If line.IndexOf("[Non renseigné", StringComparison.OrdinalIgnoreCase) >= 0 OrElse line.IndexOf("[Not recorded", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           line.StartsWith("[Nom et coordonnées", StringComparison.OrdinalIgnoreCase) OrElse line.StartsWith("[Name and contact", StringComparison.OrdinalIgnoreCase) OrElse
           (line.StartsWith("[", StringComparison.Ordinal) AndAlso
            (line.IndexOf("compléter", StringComparison.OrdinalIgnoreCase) >= 0 OrElse line.IndexOf("to complete", StringComparison.OrdinalIgnoreCase) >= 0)) Then Return "RMPPlaceholder"
        If line.EndsWith(":", StringComparison.Ordinal) Then Return "RMPLabel"
        If line.StartsWith("Avec mes salutations", StringComparison.OrdinalIgnoreCase) OrElse line.StartsWith("Yours faithfully", StringComparison.OrdinalIgnoreCase) Then Return "RMPClosing"
        Return "RMPBody"
    End Function

    ''' <summary>
    ''' A paragraph with its style in pPr; an empty line gets no run. xml:space="preserve" keeps
    ''' runs of inner spaces that Word would otherwise collapse.
    ''' </summary>
    Private Shared Function MakeParagraph(line As String, styleId As String) As XElement
        Dim paragraph As New XElement(wordNs + "p",
            New XElement(wordNs + "pPr",
                New XElement(wordNs + "pStyle", New XAttribute(wordNs + "val", styleId))))
        If line.Length > 0 Then
            paragraph.Add(New XElement(wordNs + "r",
                New XElement(wordNs + "t", New XAttribute(XNamespace.Xml + "space", "preserve"), line)))
        End If
        Return paragraph
    End Function

    ''' <summary>
    ''' Keeps tab, LF, CR and every code of 32 or above. Other control characters are not allowed in
    ''' XML 1.0 and would make the XmlWriter throw on save.
    ''' </summary>
    Private Shared Function CleanXmlText(textValue As String) As String
        Dim builder As New StringBuilder(textValue.Length)
        For Each c As Char In textValue
            Dim code As Integer = AscW(c)
            If code = 9 OrElse code = 10 OrElse code = 13 OrElse code >= 32 Then builder.Append(c)
        Next
        Return builder.ToString()
    End Function
End Class
