''' <summary>
''' The main window: the scenario catalogue, the cases with their facts, files and letters, and the
''' address book, in French or English.
''' </summary>
Public Class MainForm
    Inherits Form

    ' Case status codes as stored, and how each reads in French and English.
    Private Shared ReadOnly statusCodes As String() = {"new", "in_progress", "waiting", "closed"}
    ''' <summary>
    ''' The French and English names are kept in the same order as statusCodes, so
    ''' cboStatus.SelectedIndex turns into a stored code in CaseOnScreen and back again in ShowCase.
    ''' A new status needs an entry at the same position in all three arrays.
    ''' </summary>
    Private Shared ReadOnly statusFr As String() = {"Nouveau", "En cours", "En attente", "Clos"}
    Private Shared ReadOnly statusEn As String() = {"New", "In progress", "Waiting", "Closed"}
    ' Each CaseFacts property with its French and English label.
    Private Shared ReadOnly factFields As String()() = {
        New String() {"IncidentWhen", "Date et heure de l'incident", "Date and time of the incident"},
        New String() {"IncidentWhere", "Lieu", "Place"},
        New String() {"Description", "Description", "Description"},
        New String() {"Consequences", "Conséquences", "Consequences"},
        New String() {"ActionsTaken", "Actions entreprises", "Actions taken"},
        New String() {"ContactHistory", "Historique des échanges", "Contact history"},
        New String() {"RequestDetails", "Demande", "Request"},
        New String() {"SenderName", "Nom de l'expéditeur", "Sender's name"},
        New String() {"SenderContact", "Coordonnées de l'expéditeur", "Sender's contact details"},
        New String() {"RecipientName", "Destinataire", "Recipient"},
        New String() {"LetterReference", "Référence", "Reference"}}
    ''' <summary>
    ''' Only the facts named here get a multiline box, and BuildCases gives each of them a fixed
    ''' 64-pixel row. These names must match the first column of factFields.
    ''' </summary>
    Private Shared ReadOnly multilineFacts As String() = {"Description", "Consequences", "ActionsTaken", "ContactHistory", "RequestDetails"}

    ''' <summary>
    ''' Created in the constructor and disposed when the window closes. Every read and write of
    ''' cases, facts, drafts, files, contacts and preferences goes through it.
    ''' </summary>
    Private ReadOnly store As Store
    ''' <summary>
    ''' Loaded once at start and never changed, so lstCategories.SelectedIndex indexes this list
    ''' directly.
    ''' </summary>
    Private ReadOnly categories As List(Of CategoryItem)
    Private ReadOnly scenarios As List(Of ScenarioItem)
    ''' <summary>
    ''' Only ever "fr" or "en". It is set in the constructor and flipped by SwitchLanguage.
    ''' </summary>
    Private lang As String
    ' Every control whose text follows the language, with its French and English texts.
    Private ReadOnly texts As New Dictionary(Of Control, String())

    Private ReadOnly tabs As New TabControl With {.Dock = DockStyle.Fill}
    Private ReadOnly lstCategories As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Private ReadOnly lstScenarios As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Private ReadOnly txtScenario As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    ''' <summary>
    ''' Holds the chosen category's scenarios in the order of lstScenarios, so the list's
    ''' SelectedIndex indexes it. ShowCategory replaces it each time it refills the list.
    ''' </summary>
    Private shownScenarios As New List(Of ScenarioItem)

    Private ReadOnly casesPage As TabPage
    Private ReadOnly lstCases As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    ''' <summary>
    ''' Assigned in BuildCases. ShowCase disables it when no case is chosen, which keeps its buttons
    ''' from running without a selected case.
    ''' </summary>
    Private casePanel As TableLayoutPanel
    Private ReadOnly txtTitle As New TextBox
    Private ReadOnly cboStatus As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' The check box stands for "has a due date". When it is unticked, CaseOnScreen stores an empty
    ''' DueOn.
    ''' </summary>
    Private ReadOnly dtpDue As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd", .ShowCheckBox = True, .Width = 160}
    Private ReadOnly lblUpdated As New Label With {.AutoSize = True, .Margin = New Padding(12, 9, 3, 3)}
    Private ReadOnly txtNotes As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly lstSteps As New CheckedListBox With {.CheckOnClick = True, .IntegralHeight = False}
    ''' <summary>
    ''' Keyed by CaseFacts property name, so ShowCase and FactsOnScreen can move text between the
    ''' boxes and a CaseFacts through reflection.
    ''' </summary>
    Private ReadOnly factBoxes As New Dictionary(Of String, TextBox)
    Private ReadOnly lstFiles As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    ''' <summary>
    ''' Parallel to lstFiles, so SelectedFile can map a list index to its attachment.
    ''' </summary>
    Private shownFiles As New List(Of AttachmentRecord)
    Private ReadOnly cboLetterLanguage As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboKind As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtLetter As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .AcceptsReturn = True}

    Private ReadOnly lstContacts As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Private ReadOnly txtContactName As New TextBox
    Private ReadOnly txtContactRole As New TextBox
    Private ReadOnly txtContactPhone As New TextBox
    Private ReadOnly txtContactEmail As New TextBox
    Private ReadOnly txtContactNotes As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}
    ''' <summary>
    ''' Parallel to lstContacts, in the order the store returns.
    ''' </summary>
    Private shownContacts As New List(Of ContactRecord)
    ' The id of the contact in the fields, 0 for a new one.
    Private editedContactId As Long

    Public Sub New()
        ' A missing catalogue or an unwritable data folder throws here, before the window opens.
        store = New Store()
        categories = ScenarioLibrary.LoadCategories()
        scenarios = ScenarioLibrary.LoadScenarios()
        ' Any stored value other than "en", including a missing one, falls back to French.
        lang = If(store.Preference("language", "fr") = "en", "en", "fr")

        Size = New Size(1100, 720)
        StartPosition = FormStartPosition.CenterScreen
        ' The language button is labelled with the other language, so it names what a click
        ' switches to.
        Dim top = Buttons(Btn("English", "Français", AddressOf SwitchLanguage), Btn("Sauvegarder les données…", "Back up the data…", AddressOf Backup))
        top.Dock = DockStyle.Top
        tabs.TabPages.Add(Page("Catalogue", "Catalogue", BuildCatalogue()))
        casesPage = Page("Dossiers", "Cases", BuildCases())
        tabs.TabPages.Add(casesPage)
        tabs.TabPages.Add(Page("Contacts", "Contacts", BuildContacts()))
        Controls.Add(tabs)
        Controls.Add(top)
        ' The store is released only once the window has closed, after any last save made from it.
        AddHandler FormClosed, Sub() store.Dispose()
        ' The lists are filled once the window is laid out, so that each shows its first item.
        AddHandler Load, Sub()
                             ' ApplyLanguage fills the status and kind combo boxes first.
                             ' ShowLetter returns early while either has no selection, so without
                             ' this step the first case shown would get no letter.
                             ApplyLanguage()
                             ' Id 0 matches no case, so FindIndex gives -1 and LoadCases falls
                             ' back to the first case.
                             LoadCases(0)
                             ' With 0, LoadContacts picks the contact with the highest id.
                             LoadContacts(0)
                         End Sub
    End Sub

    Private Function Tr(fr As String, en As String) As String
        Return If(lang = "en", en, fr)
    End Function

    ''' <summary>
    ''' Registers the control so that ApplyLanguage resets its text on each switch. A second call
    ''' for the same control replaces its pair. The control comes back with its own type so it can
    ''' be used inline.
    ''' </summary>
    Private Function Localized(Of T As Control)(c As T, fr As String, en As String) As T
        texts(c) = New String() {fr, en}
        Return c
    End Function

    Private Function Lbl(fr As String, en As String) As Label
        Return Localized(New Label With {.AutoSize = True, .Margin = New Padding(3, 6, 3, 3)}, fr, en)
    End Function

    Private Function Btn(fr As String, en As String, handler As Action) As Button
        Dim b = Localized(New Button With {.AutoSize = True}, fr, en)
        ' The handler is wrapped in a lambda so that any Action, including one that captures
        ' arguments, can serve as a click handler.
        AddHandler b.Click, Sub() handler()
        Return b
    End Function

    Private Function Buttons(ParamArray items As Control()) As FlowLayoutPanel
        ' AutoSize lets the row take the height of its buttons, which the AutoSize rows of Stack
        ' and of the catalogue rely on.
        Dim row As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoSize = True}
        row.Controls.AddRange(items)
        Return row
    End Function

    ''' <summary>
    ''' A panel where the main control takes the room that the row below it leaves.
    ''' </summary>
    Private Function Stack(main As Control, below As Control) As TableLayoutPanel
        ' The first row takes 100 percent of the height left after the AutoSize second row, so a
        ' button row keeps its height while the main control stretches.
        Dim t As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        t.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        t.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        main.Dock = DockStyle.Fill
        t.Controls.Add(main, 0, 0)
        t.Controls.Add(below, 0, 1)
        Return t
    End Function

    ''' <summary>
    ''' A list on the left and what is chosen in it on the right.
    ''' </summary>
    Private Function ListAndDetail(list As Control, detail As Control) As TableLayoutPanel
        ' The list gets 28 percent of the width and the detail 72 percent. Both share the single
        ' row at index 0.
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 28))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 72))
        layout.Controls.Add(list, 0, 0)
        layout.Controls.Add(detail, 1, 0)
        Return layout
    End Function

    Private Function Page(fr As String, en As String, content As Control) As TabPage
        Dim p = Localized(New TabPage With {.Padding = New Padding(6)}, fr, en)
        p.Controls.Add(content)
        Return p
    End Function

    ''' <summary>
    ''' A two-column table of labelled fields, filled with AddRow.
    ''' </summary>
    Private Function Fields() As TableLayoutPanel
        ' The label column fits its widest label and the field column takes the rest. AutoScroll
        ' lets tall forms scroll instead of being cut off.
        Dim t As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True}
        t.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Return t
    End Function

    ''' <summary>
    ''' Adds a labelled field on a row of its own, of the given height, else of the field's own
    ''' height, or sharing the room left when it grows.
    ''' </summary>
    Private Sub AddRow(t As TableLayoutPanel, fr As String, en As String, field As Control, Optional height As Single = 0, Optional grows As Boolean = False)
        ' A DateTimePicker keeps its own width, 160 for dtpDue, instead of stretching across the
        ' cell.
        If TypeOf field IsNot DateTimePicker Then field.Dock = DockStyle.Fill
        ' grows wins over height. For example, Notes asks for 110 and gets an absolute 110-pixel
        ' row, Steps done has grows and shares the leftover height, and Title has neither and fits
        ' its box.
        t.RowStyles.Add(If(grows, New RowStyle(SizeType.Percent, 100), If(height > 0, New RowStyle(SizeType.Absolute, height), New RowStyle(SizeType.AutoSize))))
        ' RowCount is used as the index of the next free row. It starts at 0 from Fields, so rows
        ' must be added only through AddRow for label and field to land on the same new row.
        t.Controls.Add(Lbl(fr, en), 0, t.RowCount)
        t.Controls.Add(field, 1, t.RowCount)
        t.RowCount += 1
    End Sub

    Private Function Confirm(fr As String, en As String) As Boolean
        ' The dialog's caption is the window title, so it follows the current language.
        Return MessageBox.Show(Me, Tr(fr, en), Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
    End Function

    ''' <summary>
    ''' Runs an action whose failure (a file in use, a missing program) is shown as a message, and
    ''' the program goes on.
    ''' </summary>
    Private Sub Attempt(action As Action)
        Try
            ' Any exception from the action is caught and only its message is shown. Work the
            ' action did before the failure is not undone.
            action()
        Catch ex As Exception
            MessageBox.Show(Me, Tr("L'opération a échoué :", "The operation failed:") & Environment.NewLine & ex.Message,
                            Tr("Erreur", "Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub SwitchLanguage()
        lang = If(lang = "en", "fr", "en")
        ' The preference is saved before the texts change, so the next start opens in the chosen
        ' language.
        store.SetPreference("language", lang)
        ApplyLanguage()
    End Sub

    ''' <summary>
    ''' Sets every text of the window in the current language and fills the lists again, keeping
    ''' what is selected and what is being edited.
    ''' </summary>
    Private Sub ApplyLanguage()
        Text = Tr("Réflexe Maison Pro", "Reflexe Maison Pro")
        For Each pair In texts
            pair.Key.Text = Tr(pair.Value(0), pair.Value(1))
        Next
        ' Clearing the items loses the selection, so it is read first. Before the first fill it is
        ' -1, and Math.Max turns that into 0, the first category. Setting the index raises
        ' ShowCategory, which refills the scenarios in the new language.
        Dim category = lstCategories.SelectedIndex
        lstCategories.Items.Clear()
        For Each c In categories
            lstCategories.Items.Add(c.Title(lang))
        Next
        lstCategories.SelectedIndex = Math.Max(0, category)
        ' The status index is kept the same way. Its position carries the status code, so only the
        ' displayed names change.
        Dim status = cboStatus.SelectedIndex
        cboStatus.Items.Clear()
        cboStatus.Items.AddRange(If(lang = "en", statusEn, statusFr))
        cboStatus.SelectedIndex = Math.Max(0, status)
        ' The ticks are read before ShowSteps clears the list, so unsaved ticks survive while the
        ' step texts change language.
        ShowSteps(CheckedOnScreen())
        ShowUpdated()
        ' Setting the kind index raises ShowLetter, which shows the saved draft or a new letter
        ' for the chosen kind.
        Dim kind = cboKind.SelectedIndex
        cboKind.Items.Clear()
        cboKind.Items.AddRange(LetterBuilder.Kinds(lang))
        cboKind.SelectedIndex = Math.Max(0, kind)
        ' A switch of the window's language brings the letter to it too.
        cboLetterLanguage.SelectedIndex = If(lang = "en", 1, 0)
    End Sub

    ' ---- Catalogue ----

    Private Function BuildCatalogue() As Control
        ' Three columns with one row of headings, a stretching row for the lists and text, and a
        ' bottom row where only the open-case button sits, under the text.
        Dim catalogue As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 3}
        catalogue.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 22))
        catalogue.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30))
        catalogue.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 48))
        catalogue.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        catalogue.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        catalogue.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        catalogue.Controls.Add(Lbl("Catégories", "Categories"), 0, 0)
        catalogue.Controls.Add(Lbl("Scénarios", "Scenarios"), 1, 0)
        catalogue.Controls.Add(Lbl("Que faire", "What to do"), 2, 0)
        catalogue.Controls.Add(lstCategories, 0, 1)
        catalogue.Controls.Add(lstScenarios, 1, 1)
        catalogue.Controls.Add(txtScenario, 2, 1)
        catalogue.Controls.Add(Btn("Ouvrir un dossier pour ce scénario", "Open a case for this scenario", AddressOf OpenCase), 2, 2)
        ' A category change refills the scenarios, and a scenario change redraws the text on the
        ' right.
        AddHandler lstCategories.SelectedIndexChanged, Sub() ShowCategory()
        AddHandler lstScenarios.SelectedIndexChanged, Sub() ShowScenario()
        Return catalogue
    End Function

    Private Sub ShowCategory()
        If lstCategories.SelectedIndex < 0 Then Return
        ' The chosen scenario is read before the list is refilled. After a language switch,
        ' IndexOf finds it again and it stays chosen. In a different category IndexOf gives -1,
        ' and the first scenario is chosen.
        Dim chosen = SelectedScenario()
        shownScenarios = scenarios.Where(Function(s) s.Category = categories(lstCategories.SelectedIndex).Id).ToList()
        lstScenarios.Items.Clear()
        For Each s In shownScenarios
            lstScenarios.Items.Add(s.Title(lang))
        Next
        ' An empty category makes no new selection that would raise ShowScenario, so it is called
        ' here to clear the text.
        If shownScenarios.Count > 0 Then lstScenarios.SelectedIndex = Math.Max(0, shownScenarios.IndexOf(chosen)) Else ShowScenario()
    End Sub

    Private Function SelectedScenario() As ScenarioItem
        ' Relies on lstScenarios and shownScenarios sharing order and length.
        Return If(lstScenarios.SelectedIndex < 0, Nothing, shownScenarios(lstScenarios.SelectedIndex))
    End Function

    Private Sub ShowScenario()
        Dim s = SelectedScenario()
        If s Is Nothing Then
            txtScenario.Clear()
            Return
        End If
        Dim severity = Tr("Gravité : ", "Severity: ") & SeverityText(s.Severity)
        Dim lines As New List(Of String) From {s.Title(lang), severity, "", Tr("Étapes :", "Steps:")}
        ' Steps are numbered from 1, so the step at index 0 reads "1. " followed by its text.
        lines.AddRange(s.Steps(lang).Select(Function(x, i) $"{i + 1}. {x}"))
        ' The contact and evidence texts come as separate French and English properties, and Tr
        ' picks the one for the window's language.
        lines.AddRange({"", Tr("Qui contacter :", "Whom to contact:"), Tr(s.ContactFr, s.ContactEn),
                        "", Tr("Preuves à conserver :", "Evidence to keep:"), Tr(s.EvidenceFr, s.EvidenceEn)})
        txtScenario.Text = String.Join(Environment.NewLine, lines)
    End Sub

    Private Function SeverityText(code As String) As String
        ' Unknown severity codes are shown as stored, untranslated.
        Select Case code
            Case "normal" : Return Tr("normale", "normal")
            Case "high" : Return Tr("élevée", "high")
            Case "critical" : Return Tr("critique", "critical")
            Case Else : Return code
        End Select
    End Function

    ' ---- Cases ----

    Private Function BuildCases() As Control
        Dim follow = Fields()
        AddRow(follow, "Titre", "Title", txtTitle)
        AddRow(follow, "Statut", "Status", cboStatus)
        AddRow(follow, "Échéance", "Due date", dtpDue)
        AddRow(follow, "Notes", "Notes", txtNotes, 110)
        AddRow(follow, "Étapes réalisées", "Steps done", lstSteps, grows:=True)
        Dim facts = Fields()
        For Each f In factFields
            ' Each fact gets its own box, stored under the property name taken from factFields.
            Dim box As New TextBox With {.Multiline = multilineFacts.Contains(f(0)), .ScrollBars = ScrollBars.Vertical}
            factBoxes(f(0)) = box
            ' Multiline facts get a fixed 64-pixel row. The others pass 0, which gives an AutoSize
            ' row.
            AddRow(facts, f(1), f(2), box, If(box.Multiline, 64, 0))
        Next
        Dim files = Stack(lstFiles, Buttons(Btn("Ajouter…", "Add…", AddressOf AddFile), Btn("Ouvrir", "Open", AddressOf OpenFile),
                                            Btn("Retirer", "Remove", AddressOf RemoveFile)))
        Dim caseTabs As New TabControl With {.Dock = DockStyle.Fill}
        caseTabs.TabPages.Add(Page("Suivi", "Follow-up", follow))
        caseTabs.TabPages.Add(Page("Faits", "Facts", facts))
        caseTabs.TabPages.Add(Page("Fichiers", "Files", files))
        ' The letter language is fixed at index 0 for French and 1 for English, which
        ' LetterLanguage and ApplyLanguage rely on. It is not registered in texts, since each
        ' language is named in its own tongue.
        cboLetterLanguage.Items.AddRange({"Français", "English"})
        Dim letter = Fields()
        AddRow(letter, "Langue du courrier", "Letter language", cboLetterLanguage)
        AddRow(letter, "Type de courrier", "Letter kind", cboKind)
        AddRow(letter, "Courrier", "Letter", txtLetter, grows:=True)
        ' Every export and print button works from txtLetter as shown, hand edits included, not
        ' from the saved draft. Each one runs through Attempt, so a failure is shown as a message.
        caseTabs.TabPages.Add(Page("Courrier", "Letter", Stack(letter, Buttons(
            Btn("Enregistrer le brouillon", "Save draft", AddressOf SaveDraft),
            Btn("Réécrire depuis les faits", "Rewrite from the facts", AddressOf RewriteLetter),
            Btn("Exporter en Word…", "Export to Word…", Sub() ExportLetter("docx", "Document Word", "Word document", AddressOf WordExport.Save)),
            Btn("Exporter en PDF…", "Export to PDF…", Sub() ExportLetter("pdf", "Document PDF", "PDF document", AddressOf PdfLetterExport.Save)),
            Btn("Aperçu avant impression", "Print preview", Sub() Attempt(Sub() LetterPrint.ShowPreview(Me, txtLetter.Text, LetterLanguage()))),
            Btn("Imprimer…", "Print…", Sub() Attempt(Sub() LetterPrint.Print(Me, txtLetter.Text, LetterLanguage())))))))
        ' A change of letter language or kind looks up the draft for that pair, else writes the
        ' letter afresh.
        AddHandler cboLetterLanguage.SelectedIndexChanged, Sub() ShowLetter()
        AddHandler cboKind.SelectedIndexChanged, Sub() ShowLetter()
        ' The save and delete buttons and the last-updated label sit below all four case tabs, so
        ' Save stores the follow-up and facts together.
        casePanel = Stack(caseTabs, Buttons(Btn("Enregistrer", "Save", AddressOf SaveCase),
                                            Btn("Supprimer le dossier", "Delete the case", AddressOf DeleteCase), lblUpdated))
        AddHandler lstCases.SelectedIndexChanged, Sub() ShowCase()
        Return ListAndDetail(lstCases, casePanel)
    End Function

    Private Function SelectedCase() As CaseRecord
        ' TryCast gives Nothing when no case is chosen. The list holds CaseRecord objects
        ' themselves rather than display strings.
        Return TryCast(lstCases.SelectedItem, CaseRecord)
    End Function

    Private Function ScenarioOf(item As CaseRecord) As ScenarioItem
        ' Gives Nothing when the case's scenario id is not in the catalogue. Callers then list no
        ' steps, and the letter falls back to the case's title.
        Return scenarios.FirstOrDefault(Function(s) s.Id = item.ScenarioId)
    End Function

    Private Sub OpenCase()
        Dim s = SelectedScenario()
        If s Is Nothing Then Return
        ' The title starts as the scenario's title in the window's language and can be edited
        ' later on the Follow-up tab.
        Dim item As New CaseRecord With {.ScenarioId = s.Id, .Title = s.Title(lang), .Status = "new"}
        store.SaveCase(item)
        ' The list is read again and item.Id is chosen in it, then the Cases tab is brought
        ' forward.
        LoadCases(item.Id)
        tabs.SelectedTab = casesPage
    End Sub

    ''' <summary>
    ''' Reads the case list again, newest first, and chooses the case of the given id, else the
    ''' first one.
    ''' </summary>
    Private Sub LoadCases(selectId As Long)
        ' Cases hold their own records, so the list is rebuilt from the store on every load.
        lstCases.Items.Clear()
        Dim all = store.Cases()
        lstCases.Items.AddRange(all.ToArray())
        ' When the id is not found, FindIndex gives -1 and Math.Max makes it 0, the first case. An
        ' empty list makes no selection change, so ShowCase is called directly to blank and
        ' disable the panel.
        If all.Count > 0 Then lstCases.SelectedIndex = Math.Max(0, all.FindIndex(Function(c) c.Id = selectId)) Else ShowCase()
    End Sub

    Private Sub ShowCase()
        Dim item = SelectedCase()
        casePanel.Enabled = item IsNot Nothing
        ' A blank record fills every field with its empty values while the panel is disabled.
        If item Is Nothing Then item = New CaseRecord()
        txtTitle.Text = item.Title
        ' A status code not in statusCodes gives -1 from IndexOf, which shows as the first status.
        cboStatus.SelectedIndex = Math.Max(0, Array.IndexOf(statusCodes, item.Status))
        Dim due As DateTime
        ' Only exactly "yyyy-MM-dd" counts as a due date. Anything else, empty included, unticks
        ' the picker and leaves its old value in place.
        Dim hasDue = DateTime.TryParseExact(item.DueOn, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, due)
        If hasDue Then dtpDue.Value = due
        dtpDue.Checked = hasDue
        txtNotes.Text = item.Notes
        ShowSteps(item.CheckedSteps())
        ShowUpdated()
        Dim facts = store.Facts(item.Id)
        For Each pair In factBoxes
            ' Each key must name a readable property of CaseFacts, or GetProperty gives Nothing
            ' and this line throws.
            pair.Value.Text = CStr(GetType(CaseFacts).GetProperty(pair.Key).GetValue(facts))
        Next
        ShowFiles()
        ' The letter comes last because a letter written afresh is built from the fields just
        ' filled above.
        ShowLetter()
    End Sub

    ''' <summary>
    ''' Lists the steps of the chosen case's scenario in the window's language, ticking those given.
    ''' </summary>
    Private Sub ShowSteps(ticked As List(Of Integer))
        ' The list is rebuilt in the window's language. Ticks are passed in as indices because the
        ' step texts change with the language.
        lstSteps.Items.Clear()
        Dim item = SelectedCase()
        Dim s = If(item Is Nothing, Nothing, ScenarioOf(item))
        If s Is Nothing Then Return
        For Each stepText In s.Steps(lang)
            ' Items.Count is the index the step is about to take. For example, the third step is
            ' ticked when the list holds 2.
            lstSteps.Items.Add(stepText, ticked.Contains(lstSteps.Items.Count))
        Next
    End Sub

    Private Function CheckedOnScreen() As List(Of Integer)
        ' CheckedIndices hold the positions of ticked steps in ascending order, and these are what
        ' ActionsJson stores.
        Return lstSteps.CheckedIndices.Cast(Of Integer)().ToList()
    End Function

    Private Sub ShowUpdated()
        Dim item = SelectedCase()
        ' The dates are shown as the record holds them, without reformatting.
        lblUpdated.Text = If(item Is Nothing, "", Tr($"Créé le {item.CreatedAt}, modifié le {item.UpdatedAt}", $"Created {item.CreatedAt}, updated {item.UpdatedAt}"))
    End Sub

    ''' <summary>
    ''' The chosen case as the screen shows it, unsaved edits included.
    ''' </summary>
    Private Function CaseOnScreen() As CaseRecord
        ' Needs a chosen case and a chosen status. The id and the stored times come from the
        ' record, and everything else comes from the controls.
        Dim item = SelectedCase()
        Return New CaseRecord With {
            .Id = item.Id, .ScenarioId = item.ScenarioId, .CreatedAt = item.CreatedAt, .UpdatedAt = item.UpdatedAt,
            .Title = txtTitle.Text, .Status = statusCodes(cboStatus.SelectedIndex), .Notes = txtNotes.Text,
            .DueOn = If(dtpDue.Checked, dtpDue.Value.ToString("yyyy-MM-dd"), ""),
            .ActionsJson = System.Text.Json.JsonSerializer.Serialize(CheckedOnScreen())}
    End Function

    Private Function FactsOnScreen() As CaseFacts
        ' Builds a fresh CaseFacts holding only what the boxes show. A property without a box
        ' keeps its default.
        Dim facts As New CaseFacts()
        For Each pair In factBoxes
            GetType(CaseFacts).GetProperty(pair.Key).SetValue(facts, pair.Value.Text)
        Next
        Return facts
    End Function

    Private Sub SaveCase()
        Dim item = CaseOnScreen()
        ' The case is saved before its facts, which are stored under item.Id.
        store.SaveCase(item)
        store.SaveFacts(item.Id, FactsOnScreen())
        ' Reloading refreshes the list order and the shown created and updated times, and keeps
        ' this case chosen.
        LoadCases(item.Id)
    End Sub

    Private Sub DeleteCase()
        If Not Confirm("Supprimer ce dossier, ses faits, ses courriers et ses fichiers ?", "Delete this case with its facts, letters and files?") Then Return
        ' The panel is disabled when no case is chosen, so a case exists here. Reloading with 0
        ' then chooses the first case left.
        store.DeleteCase(SelectedCase().Id)
        LoadCases(0)
    End Sub

    Private Sub ShowFiles()
        Dim item = SelectedCase()
        ' Without a chosen case the list is emptied, so SelectedFile cannot point at another
        ' case's file.
        shownFiles = If(item Is Nothing, New List(Of AttachmentRecord), store.Attachments(item.Id))
        lstFiles.Items.Clear()
        For Each a In shownFiles
            ' Each line shows the file's original name and the time it was added.
            lstFiles.Items.Add($"{a.OriginalName}    {a.AddedAt}")
        Next
    End Sub

    Private Function SelectedFile() As AttachmentRecord
        Return If(lstFiles.SelectedIndex < 0, Nothing, shownFiles(lstFiles.SelectedIndex))
    End Function

    Private Sub AddFile()
        Using dialog As New OpenFileDialog With {.Title = Tr("Joindre un fichier", "Attach a file")}
            ' A cancel returns from the Sub, so the list is refreshed only after a chosen file.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' A copy failure is reported through Attempt, and ShowFiles then still runs to show
            ' what the store holds.
            Attempt(Sub() store.AddAttachment(SelectedCase().Id, dialog.FileName))
        End Using
        ShowFiles()
    End Sub

    Private Sub OpenFile()
        Dim a = SelectedFile()
        If a Is Nothing Then Return
        Dim path = store.AttachmentPath(a)
        ' Mono's shell execute fails on a document that is not executable, so on Linux the file
        ' goes to xdg-open, which opens it with the desktop's default program.
        Attempt(Sub() If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start("xdg-open", $"""{path}""") Else Process.Start(path))
    End Sub

    Private Sub RemoveFile()
        Dim a = SelectedFile()
        ' OrElse asks for confirmation only when a file is chosen.
        If a Is Nothing OrElse Not Confirm("Retirer ce fichier du dossier ?", "Remove this file from the case?") Then Return
        store.RemoveAttachment(a)
        ShowFiles()
    End Sub

    ' ---- Letter ----

    Private Function LetterLanguage() As String
        ' Index 1 gives English. Anything else gives French, including -1 before the combo box is
        ' filled.
        Return If(cboLetterLanguage.SelectedIndex = 1, "en", "fr")
    End Function

    ''' <summary>
    ''' Shows the saved draft of the chosen case, language and kind, else the letter written afresh
    ''' from the case and facts on screen.
    ''' </summary>
    Private Sub ShowLetter()
        Dim item = SelectedCase()
        ' CaseOnScreen indexes statusCodes by the status index and the letter needs a kind index,
        ' so the box is emptied until both are set.
        If item Is Nothing OrElse cboKind.SelectedIndex < 0 OrElse cboStatus.SelectedIndex < 0 Then
            txtLetter.Clear()
            Return
        End If
        ' The two-argument If takes the draft unless it is Nothing. The new letter uses the
        ' on-screen case and facts, so unsaved edits appear in it.
        txtLetter.Text = If(store.LetterDraft(item.Id, LetterLanguage(), cboKind.SelectedIndex),
                            LetterBuilder.Build(CaseOnScreen(), ScenarioOf(item), FactsOnScreen(), LetterLanguage(), cboKind.SelectedIndex))
    End Sub

    Private Sub SaveDraft()
        ' One draft is kept per case, language and kind index. A French and an English draft of
        ' the same kind are separate.
        store.SaveLetterDraft(SelectedCase().Id, LetterLanguage(), cboKind.SelectedIndex, txtLetter.Text)
    End Sub

    Private Sub RewriteLetter()
        ' Once the draft is gone, ShowLetter finds none and writes the letter again from the
        ' current facts.
        store.DeleteLetterDraft(SelectedCase().Id, LetterLanguage(), cboKind.SelectedIndex)
        ShowLetter()
    End Sub

    Private Sub ExportLetter(extension As String, kindFr As String, kindEn As String, save As Action(Of String, String, String))
        Using dialog As New SaveFileDialog With {.DefaultExt = extension, .Filter = $"{Tr(kindFr, kindEn)} (*.{extension})|*.{extension}",
                                                 .FileName = $"{Tr("Courrier", "Letter")}_{SelectedCase().Id}.{extension}"}
            ' The save delegate receives the chosen path, the letter as shown, and its language.
            If dialog.ShowDialog(Me) = DialogResult.OK Then Attempt(Sub() save(dialog.FileName, txtLetter.Text, LetterLanguage()))
        End Using
    End Sub

    ' ---- Contacts ----

    Private Function BuildContacts() As Control
        Dim details = Fields()
        AddRow(details, "Nom", "Name", txtContactName)
        AddRow(details, "Rôle", "Role", txtContactRole)
        AddRow(details, "Téléphone", "Phone", txtContactPhone)
        AddRow(details, "Courriel", "Email", txtContactEmail)
        AddRow(details, "Notes", "Notes", txtContactNotes, grows:=True)
        ' A click in the list loads that contact into the fields.
        AddHandler lstContacts.SelectedIndexChanged, Sub() ShowContact()
        Return ListAndDetail(lstContacts, Stack(details, Buttons(Btn("Nouveau", "New", AddressOf NewContact),
                                                                 Btn("Enregistrer", "Save", AddressOf SaveContact),
                                                                 Btn("Supprimer", "Delete", AddressOf DeleteContact))))
    End Function

    ''' <summary>
    ''' Reads the address book again, in name order, and chooses the contact of the given id, or
    ''' with 0 the one added last.
    ''' </summary>
    Private Sub LoadContacts(selectId As Long)
        ' The list is read again so that saves and deletes show at once.
        shownContacts = store.Contacts()
        ' Without an id, the highest id is chosen, which is the contact added last.
        If selectId = 0 AndAlso shownContacts.Count > 0 Then selectId = shownContacts.Max(Function(c) c.Id)
        lstContacts.Items.Clear()
        For Each c In shownContacts
            lstContacts.Items.Add(If(c.Role = "", c.Name, $"{c.Name} ({c.Role})"))
        Next
        ' An id not found gives -1 and clears the selection, so the fields show a new, empty
        ' contact.
        lstContacts.SelectedIndex = shownContacts.FindIndex(Function(c) c.Id = selectId)
        ' Called directly because setting the same index as before raises no SelectedIndexChanged.
        ShowContact()
    End Sub

    ''' <summary>
    ''' Shows the chosen contact, or empty fields for a new one.
    ''' </summary>
    Private Sub ShowContact()
        Dim c = If(lstContacts.SelectedIndex < 0, New ContactRecord(), shownContacts(lstContacts.SelectedIndex))
        ' Remembered so that SaveContact updates this contact, and DeleteContact removes it, even
        ' after the list is read again.
        editedContactId = c.Id
        txtContactName.Text = c.Name
        txtContactRole.Text = c.Role
        txtContactPhone.Text = c.Phone
        txtContactEmail.Text = c.Email
        txtContactNotes.Text = c.Notes
    End Sub

    Private Sub NewContact()
        ' With no selection, ShowContact shows an empty contact, and the next save adds a new one.
        lstContacts.ClearSelected()
        ShowContact()
    End Sub

    Private Sub SaveContact()
        ' The id decides whether an existing contact is updated or, with 0, a new one is added.
        store.SaveContact(New ContactRecord With {.Id = editedContactId, .Name = txtContactName.Text, .Role = txtContactRole.Text,
                                                  .Phone = txtContactPhone.Text, .Email = txtContactEmail.Text, .Notes = txtContactNotes.Text})
        ' After a new contact is added, the id is still 0 here, so LoadContacts chooses the
        ' highest id.
        LoadContacts(editedContactId)
    End Sub

    Private Sub DeleteContact()
        ' A contact that has not been saved yet has nothing to delete, so no question is asked.
        If editedContactId = 0 OrElse Not Confirm("Supprimer ce contact ?", "Delete this contact?") Then Return
        store.DeleteContact(editedContactId)
        LoadContacts(0)
    End Sub

    ' ---- Backup ----

    Private Sub Backup()
        Using dialog As New SaveFileDialog With {.DefaultExt = "zip", .Filter = Tr("Archive ZIP", "ZIP archive") & " (*.zip)|*.zip",
                                                 .FileName = $"ReflexeMaisonPro_{DateTime.Now:yyyy-MM-dd}.zip"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Attempt(Sub()
                        store.BackupToZip(dialog.FileName)
                        ' The message is shown only when BackupToZip returns without an exception.
                        ' A failure goes to Attempt's error message instead.
                        MessageBox.Show(Me, Tr("Sauvegarde enregistrée :", "Backup saved:") & Environment.NewLine & dialog.FileName, Text)
                    End Sub)
        End Using
    End Sub
End Class
