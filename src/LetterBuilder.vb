''' <summary>
''' Writes a case's letter from its scenario and facts, in French or English, for one letter kind.
''' Every line begins as WordExport.ChooseStyle expects, so that the Word and PDF exports and the
''' printed page style it the same way.
''' </summary>
Public NotInheritable Class LetterBuilder
    ' The letter kinds, by the kind_index under which Store keeps their drafts.
    Private Shared ReadOnly kindsFr As String() = {"Premier signalement", "Relance", "Mise en demeure"}
    Private Shared ReadOnly kindsEn As String() = {"First notice", "Reminder", "Formal notice"}
    Private Shared ReadOnly openingFr As String() = {
        "Je vous signale par la présente l'incident décrit ci-dessous, survenu à mon domicile.",
        "Sauf erreur de ma part, mon précédent courrier au sujet de l'incident décrit ci-dessous est resté sans réponse. Je me permets donc de vous relancer.",
        "Malgré mes précédentes démarches, l'incident décrit ci-dessous n'a pas été réglé. Par la présente, je vous mets en demeure d'y donner suite."}
    Private Shared ReadOnly openingEn As String() = {
        "I am writing to report the incident described below, which occurred at my home.",
        "Unless I am mistaken, my previous letter about the incident described below has not been answered, so I am writing to you again.",
        "Despite my previous requests, the incident described below has not been resolved. This letter is a formal notice to act on it."}
    Private Shared ReadOnly requestFr As String() = {
        "Je vous remercie de bien vouloir prendre ce dossier en charge et de m'indiquer la suite que vous entendez lui donner.",
        "Je vous remercie de me répondre dans les meilleurs délais.",
        "Je vous demande d'y remédier dans un délai de quinze jours à compter de la réception de ce courrier, faute de quoi je me réserve le droit d'engager toute action utile."}
    Private Shared ReadOnly requestEn As String() = {
        "Please take charge of this matter and let me know how you intend to proceed.",
        "Please reply at your earliest convenience.",
        "I ask you to remedy it within fifteen days of receiving this letter, failing which I reserve the right to take any appropriate action."}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The names of the letter kinds in the given language, in kind_index order.
    ''' </summary>
    Public Shared Function Kinds(language As String) As String()
        Return If(language = "en", kindsEn, kindsFr)
    End Function

    ''' <summary>
    ''' The letter as plain text, one line per paragraph. Only "en" gives English. An empty fact
    ''' reads "[Non renseigné]" / "[Not recorded]"; without a scenario, the subject takes the case's
    ''' title and no step is listed.
    ''' </summary>
    Public Shared Function Build(item As CaseRecord, scenario As ScenarioItem, facts As CaseFacts, language As String, kindIndex As Integer) As String
        Dim en = language = "en"
        Dim tr = Function(fr As String, english As String) If(en, english, fr)
        Dim fact = Function(value As String) If(String.IsNullOrWhiteSpace(value), tr("[Non renseigné]", "[Not recorded]"), value.Trim())
        Dim sender = If(String.IsNullOrWhiteSpace(facts.SenderName),
                        tr("[Nom et coordonnées de l'expéditeur à compléter]", "[Name and contact details of the sender to complete]"), facts.SenderName.Trim())
        Dim today = DateTime.Today.ToString("d MMMM yyyy", Globalization.CultureInfo.GetCultureInfo(tr("fr-FR", "en-GB")))
        Dim lines As New List(Of String) From {sender}
        If Not String.IsNullOrWhiteSpace(facts.SenderContact) Then lines.Add(facts.SenderContact.Trim())
        lines.AddRange({"",
            tr("Date du courrier : ", "Letter date: ") & today,
            tr("Destinataire : ", "Recipient: ") & fact(facts.RecipientName),
            tr("Référence communiquée : ", "Reference supplied: ") & fact(facts.LetterReference),
            "",
            tr("Objet : ", "Subject: ") & Kinds(language)(kindIndex) & " – " & If(scenario Is Nothing, item.Title, scenario.Title(language)),
            "",
            tr("Madame, Monsieur,", "Dear Sir or Madam,"),
            "",
            If(en, openingEn, openingFr)(kindIndex),
            "",
            tr("1. Les faits", "1. The facts"),
            tr("Date et heure :", "Date and time:"), fact(facts.IncidentWhen),
            tr("Lieu :", "Place:"), fact(facts.IncidentWhere),
            tr("Description :", "Description:"), fact(facts.Description),
            tr("Conséquences :", "Consequences:"), fact(facts.Consequences),
            "",
            tr("2. Les démarches effectuées", "2. What has been done"),
            tr("Étapes réalisées :", "Steps taken:")})
        Dim steps = If(scenario Is Nothing, New List(Of String), scenario.Steps(language))
        Dim ticked = item.CheckedSteps().Where(Function(i) i >= 0 AndAlso i < steps.Count).OrderBy(Function(i) i).Select(Function(i) "- " & steps(i)).ToArray()
        lines.AddRange(If(ticked.Length = 0, {fact("")}, ticked))
        lines.AddRange({
            tr("Actions entreprises :", "Actions taken:"), fact(facts.ActionsTaken),
            tr("Historique des échanges :", "Contact history:"), fact(facts.ContactHistory),
            "",
            tr("3. Ma demande", "3. My request"),
            If(String.IsNullOrWhiteSpace(facts.RequestDetails), If(en, requestEn, requestFr)(kindIndex), facts.RequestDetails.Trim()),
            "",
            tr("Avec mes salutations distinguées,", "Yours faithfully,"),
            sender})
        Return String.Join(Environment.NewLine, lines)
    End Function
End Class
