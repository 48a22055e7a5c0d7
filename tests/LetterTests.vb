Imports System.Drawing.Printing
Imports System.IO.Compression

Public Class LetterTests
    ''' <summary>
    ''' Three steps per language. Ticked indexes in ActionsJson select from these lists, and the
    ''' titles feed the letter's subject line.
    ''' </summary>
    Private Shared ReadOnly scenario As New ScenarioItem With {
        .Id = "water-leak", .TitleFr = "Dégât des eaux", .TitleEn = "Water damage",
        .StepsFr = New List(Of String) From {"Couper l'eau", "Appeler le syndic", "Déclarer le sinistre"},
        .StepsEn = New List(Of String) From {"Turn off the water", "Call the building manager", "Report the claim"}}

    ''' <summary>
    ''' StringSplitOptions.None keeps empty lines, so blank lines in the letter count as positions.
    ''' </summary>
    Private Shared Function Lines(letter As String) As List(Of String)
        Return letter.Split({Environment.NewLine}, StringSplitOptions.None).ToList()
    End Function

    ''' <summary>
    ''' Returns the line right after the first exact match of label. If label is absent, IndexOf
    ''' gives -1, and the result is lines(0).
    ''' </summary>
    Private Shared Function After(lines As List(Of String), label As String) As String
        Return lines(lines.IndexOf(label) + 1)
    End Function

    <Fact>
    Public Sub FrenchFirstNoticeHoldsEveryFactInItsStyledPlace()
        ' Ticked as [2,0], yet the bullets come out as step 0 then step 2. So the letter lists
        ' ticked steps in step order, and untouched step 1 is left out.
        Dim item As New CaseRecord With {.Title = "Fuite", .ActionsJson = "[2,0]"}
        Dim facts As New CaseFacts With {
            .IncidentWhen = "10/12/2026 à 7 h", .IncidentWhere = "Salle de bains", .Description = "Fuite sous l'évier",
            .ActionsTaken = "Plombier appelé", .ContactHistory = "Appel à l'assureur le 11/12",
            .SenderName = "Jean Dupont", .SenderContact = "12 rue des Lilas", .RecipientName = "Assurance Habitat", .LetterReference = "POL-1"}
        Dim result = Lines(LetterBuilder.Build(item, scenario, facts, "fr", 0))

        ' The sender name, then the sender contact, then a blank line open the letter.
        Assert.Equal({"Jean Dupont", "12 rue des Lilas", ""}, result.Take(3))
        ' ChooseStyle picks a style from a line's text alone. This is how these tests check the
        ' styling of lines built by LetterBuilder.
        Assert.Equal("RMPDate", WordExport.ChooseStyle(result(3)))
        Assert.StartsWith("Date du courrier : ", result(3))
        Dim expected As New Dictionary(Of String, String) From {
            {"Destinataire : Assurance Habitat", "RMPRecipient"}, {"Référence communiquée : POL-1", "RMPRecipient"},
            {"Objet : Premier signalement – Dégât des eaux", "RMPSubject"}, {"Madame, Monsieur,", "RMPSalutation"},
            {"1. Les faits", "RMPSection"}, {"Lieu :", "RMPLabel"}, {"[Non renseigné]", "RMPPlaceholder"},
            {"- Couper l'eau", "RMPBullet"}, {"- Déclarer le sinistre", "RMPBullet"}, {"Avec mes salutations distinguées,", "RMPClosing"}}
        For Each pair In expected
            Assert.Contains(pair.Key, result)
            Assert.Equal(pair.Value, WordExport.ChooseStyle(pair.Key))
        Next
        Assert.Equal("10/12/2026 à 7 h", After(result, "Date et heure :"))
        Assert.Equal("Salle de bains", After(result, "Lieu :"))
        Assert.Equal("Fuite sous l'évier", After(result, "Description :"))
        ' No consequences were recorded, so the French placeholder fills that field.
        Assert.Equal("[Non renseigné]", After(result, "Conséquences :"))
        ' The ticked bullets come directly under the steps label, and the actions label with its
        ' text follows them.
        Assert.Equal({"- Couper l'eau", "- Déclarer le sinistre", "Actions entreprises :", "Plombier appelé"},
                     result.Skip(result.IndexOf("Étapes réalisées :") + 1).Take(4))
        Assert.Equal("Appel à l'assureur le 11/12", After(result, "Historique des échanges :"))
        Assert.StartsWith("Je vous remercie de bien vouloir", After(result, "3. Ma demande"))
        ' The letter closes on the sender name.
        Assert.Equal("Jean Dupont", result.Last())
    End Sub

    <Fact>
    Public Sub EnglishFormalNoticeUsesPlaceholdersAndTheGivenRequest()
        Dim item As New CaseRecord With {.Title = "Leak"}
        Dim facts As New CaseFacts With {.RequestDetails = "Repair the ceiling."}
        ' Letter kind 2 with no sender, recipient or ticked steps recorded, so placeholders show
        ' where those facts would go.
        Dim result = Lines(LetterBuilder.Build(item, scenario, facts, "en", 2))

        Dim sender = "[Name and contact details of the sender to complete]"
        ' A missing sender puts a single placeholder line at both the top and the signature.
        Assert.Equal(sender, result.First())
        Assert.Equal(sender, result.Last())
        Assert.Equal("RMPPlaceholder", WordExport.ChooseStyle(sender))
        Dim expected As New Dictionary(Of String, String) From {
            {"Recipient: [Not recorded]", "RMPRecipient"}, {"Subject: Formal notice – Water damage", "RMPSubject"},
            {"Dear Sir or Madam,", "RMPSalutation"}, {"2. What has been done", "RMPSection"}, {"Steps taken:", "RMPLabel"},
            {"Yours faithfully,", "RMPClosing"}}
        For Each pair In expected
            Assert.Contains(pair.Key, result)
            Assert.Equal(pair.Value, WordExport.ChooseStyle(pair.Key))
        Next
        Assert.Equal("RMPDate", WordExport.ChooseStyle(result.Single(Function(l) l.StartsWith("Letter date: "))))
        ' With no ActionsJson, the steps label is followed by the placeholder instead of bullets.
        Assert.Equal("[Not recorded]", After(result, "Steps taken:"))
        ' Recorded RequestDetails replace the default request text under the request heading.
        Assert.Equal("Repair the ceiling.", After(result, "3. My request"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedReadBackAndDeleted()
        Using store As New Store()
            Dim item As New CaseRecord With {.ScenarioId = "water-leak", .Title = "Fuite"}
            store.SaveCase(item)
            ' No draft exists yet for this case, language and kind.
            Assert.Null(store.LetterDraft(item.Id, "en", 1))
            store.SaveLetterDraft(item.Id, "en", 1, "Edited")
            ' Saving again for the same key replaces the text.
            store.SaveLetterDraft(item.Id, "en", 1, "Edited again")
            Assert.Equal("Edited again", store.LetterDraft(item.Id, "en", 1))
            ' Drafts are keyed by language as well as kind, so the French draft of kind 1 is
            ' separate.
            Assert.Null(store.LetterDraft(item.Id, "fr", 1))
            store.DeleteLetterDraft(item.Id, "en", 1)
            Assert.Null(store.LetterDraft(item.Id, "en", 1))
        End Using
    End Sub

    <Fact>
    Public Sub WordExportStylesEachLineAndTranslatesHeaderAndFooter()
        ' The GUID folder does not exist yet, so Save has to create it.
        Dim target = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "courrier.docx")
        ' The empty line between subject and section must become an RMPSpacer paragraph.
        Dim letter = "Objet : Relance" & vbCrLf & vbCrLf & "1. Les faits" & vbCrLf & "- Eau coupée"
        WordExport.Save(target, letter, "fr")
        Using zip = ZipFile.OpenRead(target)
            ' The [[RMP_CONTENT]] marker in the template must be fully replaced by the letter
            ' paragraphs.
            Dim document = New StreamReader(zip.GetEntry("word/document.xml").Open()).ReadToEnd()
            Assert.DoesNotContain("[[RMP_CONTENT]]", document)
            ' Each pattern requires the style name to appear within 99 characters before its text,
            ' tying each line to its paragraph style. "\." matches a literal dot.
            For Each part In {"RMPSubject"".{0,99}Objet : Relance", "RMPSpacer", "RMPSection"".{0,99}1\. Les faits", "RMPBullet"".{0,99}- Eau coupée"}
                Assert.Matches(part, document)
            Next
            Assert.Contains("CORRESPONDANCE", New StreamReader(zip.GetEntry("word/header1.xml").Open()).ReadToEnd())
        End Using

        ' Saving again to the same path overwrites the document with English header and footer
        ' text.
        WordExport.Save(target, letter, "en")
        Using zip = ZipFile.OpenRead(target)
            Assert.Contains("CORRESPONDENCE", New StreamReader(zip.GetEntry("word/header1.xml").Open()).ReadToEnd())
            Dim footer = New StreamReader(zip.GetEntry("word/footer1.xml").Open()).ReadToEnd()
            Assert.Contains("LETTER", footer)
            Assert.Contains(" of ", footer)
            ' The English footer page counter uses " of ", with no French " sur " left over.
            Assert.DoesNotContain(" sur ", footer)
        End Using
    End Sub

    <Fact>
    Public Sub PdfExportAddsPagesForALongLetterAndRefusesAnEmptyOne()
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim item As New CaseRecord With {.Title = "Fuite"}
        ' Called without a language argument, and into a folder not created beforehand.
        PdfLetterExport.Save(Path.Combine(folder, "court.pdf"), "Objet : Relance" & vbCrLf & "Madame, Monsieur,")
        Dim letter = LetterBuilder.Build(item, scenario, New CaseFacts(), "fr", 0)
        ' Three copies of a whole letter make it long enough to need at least three pages.
        Dim longLetter = String.Join(Environment.NewLine, Enumerable.Repeat(letter, 3))
        PdfLetterExport.Save(Path.Combine(folder, "long.pdf"), longLetter, "en")
        Dim pages = Function(name As String) PdfSharp.Pdf.IO.PdfReader.Open(Path.Combine(folder, name), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import).PageCount
        Assert.Equal(1, pages("court.pdf"))
        Assert.True(pages("long.pdf") >= 3)

        ' A whitespace-only letter throws ArgumentException before anything is written, so no file
        ' is left behind.
        Assert.Throws(Of ArgumentException)(Sub() PdfLetterExport.Save(Path.Combine(folder, "vide.pdf"), "  " & vbCrLf))
        Assert.False(File.Exists(Path.Combine(folder, "vide.pdf")))
    End Sub

    <Fact>
    Public Sub PrintKeepsToThePageRangeChosenInTheDialog()
        ' 120 numbered lines are enough to spill over several printed pages.
        Dim letter = String.Join(Environment.NewLine, Enumerable.Range(1, 120).Select(Function(n) $"Ligne {n}"))
        ' Job is a non-public type nested in LetterPrint, built by reflection from the letter text
        ' and language.
        Dim job = Activator.CreateInstance(GetType(LetterPrint).GetNestedType("Job", Reflection.BindingFlags.NonPublic), letter, "fr")
        Dim document As PrintDocument = job.Document
        ' Looks up Job's non-public instance methods by name, so the print event handlers can be
        ' called directly.
        Dim handler = Function(name As String) job.GetType().GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' Runs the document's events as PrintDocument.Print does, on a bitmap since no printer is installed here.
        Dim printedPages = Function()
                               Dim count = 0, page As PrintPageEventArgs
                               ' BeforePrint runs at the start of every pass, so the second count
                               ' starts over from the first page.
                               handler("BeforePrint").Invoke(job, {document, New PrintEventArgs()})
                               Do
                                   ' Each page gets a fresh bitmap-backed Graphics, with fixed
                                   ' margin and page rectangles.
                                   page = New PrintPageEventArgs(Drawing.Graphics.FromImage(New Drawing.Bitmap(827, 1169)),
                                       New Drawing.Rectangle(98, 118, 631, 953), New Drawing.Rectangle(0, 0, 827, 1169), Nothing)
                                   ' Pages are counted until the handler sets HasMorePages to
                                   ' False.
                                   handler("PrintPage").Invoke(job, {document, page})
                                   count += 1
                               Loop While page.HasMorePages
                               Return count
                           End Function
        Assert.True(printedPages() >= 3)
        ' Limits printing to page 2 only, as a user choosing a page range in the print dialog
        ' would.
        document.PrinterSettings.PrintRange = PrintRange.SomePages
        document.PrinterSettings.FromPage = 2
        document.PrinterSettings.ToPage = 2
        ' Only one page comes out for the range 2 to 2.
        Assert.Equal(1, printedPages())
        ' The private pageNumber ends at 2, so the page drawn was the second one and not the
        ' first.
        Assert.Equal(2, job.GetType().GetField("pageNumber", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(job))
        ' Job is disposable, and the test releases it once done.
        job.Dispose()
    End Sub
End Class
