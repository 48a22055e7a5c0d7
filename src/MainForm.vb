''' <summary>
''' The main window: the scenario catalogue, the cases with their facts, files and letters, and the
''' address book, in French or English.
''' </summary>
Public Class MainForm
    Inherits Form

    Private ReadOnly store As Store
    Private ReadOnly categories As List(Of CategoryItem)
    Private ReadOnly scenarios As List(Of ScenarioItem)
    Private lang As String
    ' Every control whose text follows the language, with its French and English texts.
    Private ReadOnly texts As New Dictionary(Of Control, String())

    Private ReadOnly btnLanguage As Button
    Private ReadOnly tabs As New TabControl With {.Dock = DockStyle.Fill}
    Private ReadOnly lstCategories As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Private ReadOnly lstScenarios As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Private ReadOnly txtScenario As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    Private shownScenarios As New List(Of ScenarioItem)

    Public Sub New()
        ' A missing catalogue or an unwritable data folder throws here, before the window opens.
        store = New Store()
        categories = ScenarioLibrary.LoadCategories()
        scenarios = ScenarioLibrary.LoadScenarios()
        lang = If(store.Preference("language", "fr") = "en", "en", "fr")

        Size = New Size(1100, 720)
        StartPosition = FormStartPosition.CenterScreen
        Dim top As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .Padding = New Padding(4)}
        btnLanguage = Btn("English", "Français", AddressOf SwitchLanguage)
        top.Controls.Add(btnLanguage)

        Dim catalogue As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 2}
        catalogue.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 22))
        catalogue.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30))
        catalogue.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 48))
        catalogue.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        catalogue.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        catalogue.Controls.Add(Lbl("Catégories", "Categories"), 0, 0)
        catalogue.Controls.Add(Lbl("Scénarios", "Scenarios"), 1, 0)
        catalogue.Controls.Add(Lbl("Que faire", "What to do"), 2, 0)
        catalogue.Controls.Add(lstCategories, 0, 1)
        catalogue.Controls.Add(lstScenarios, 1, 1)
        catalogue.Controls.Add(txtScenario, 2, 1)
        AddHandler lstCategories.SelectedIndexChanged, Sub() ShowCategory()
        AddHandler lstScenarios.SelectedIndexChanged, Sub() ShowScenario()
        tabs.TabPages.Add(Page("Catalogue", "Catalogue", catalogue))

        Controls.Add(tabs)
        Controls.Add(top)
        AddHandler FormClosed, Sub() store.Dispose()
        ApplyLanguage()
    End Sub

    Private Function Tr(fr As String, en As String) As String
        Return If(lang = "en", en, fr)
    End Function

    Private Function Localized(Of T As Control)(c As T, fr As String, en As String) As T
        texts(c) = New String() {fr, en}
        Return c
    End Function

    Private Function Lbl(fr As String, en As String) As Label
        Return Localized(New Label With {.AutoSize = True, .Margin = New Padding(3, 6, 3, 3)}, fr, en)
    End Function

    Private Function Btn(fr As String, en As String, handler As Action) As Button
        Dim b = Localized(New Button With {.AutoSize = True}, fr, en)
        AddHandler b.Click, Sub() handler()
        Return b
    End Function

    Private Function Page(fr As String, en As String, content As Control) As TabPage
        Dim p = Localized(New TabPage With {.Padding = New Padding(6)}, fr, en)
        p.Controls.Add(content)
        Return p
    End Function

    Private Sub SwitchLanguage()
        lang = If(lang = "en", "fr", "en")
        store.SetPreference("language", lang)
        ApplyLanguage()
    End Sub

    ''' <summary>
    ''' Sets every text of the window in the current language and fills the lists again, keeping
    ''' what is selected.
    ''' </summary>
    Private Sub ApplyLanguage()
        Text = Tr("Réflexe Maison Pro", "Reflexe Maison Pro")
        For Each pair In texts
            pair.Key.Text = Tr(pair.Value(0), pair.Value(1))
        Next
        Dim category = lstCategories.SelectedIndex
        lstCategories.Items.Clear()
        For Each c In categories
            lstCategories.Items.Add(c.Title(lang))
        Next
        lstCategories.SelectedIndex = Math.Max(0, category)
    End Sub

    Private Sub ShowCategory()
        If lstCategories.SelectedIndex < 0 Then Return
        Dim chosen = SelectedScenario()
        shownScenarios = scenarios.Where(Function(s) s.Category = categories(lstCategories.SelectedIndex).Id).ToList()
        lstScenarios.Items.Clear()
        For Each s In shownScenarios
            lstScenarios.Items.Add(s.Title(lang))
        Next
        If shownScenarios.Count > 0 Then lstScenarios.SelectedIndex = Math.Max(0, shownScenarios.IndexOf(chosen)) Else ShowScenario()
    End Sub

    Private Function SelectedScenario() As ScenarioItem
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
        lines.AddRange(s.Steps(lang).Select(Function(x, i) $"{i + 1}. {x}"))
        lines.AddRange({"", Tr("Qui contacter :", "Whom to contact:"), Tr(s.ContactFr, s.ContactEn),
                        "", Tr("Preuves à conserver :", "Evidence to keep:"), Tr(s.EvidenceFr, s.EvidenceEn)})
        txtScenario.Text = String.Join(Environment.NewLine, lines)
    End Sub

    Private Function SeverityText(code As String) As String
        Select Case code
            Case "normal" : Return Tr("normale", "normal")
            Case "high" : Return Tr("élevée", "high")
            Case "critical" : Return Tr("critique", "critical")
            Case Else : Return code
        End Select
    End Function
End Class
