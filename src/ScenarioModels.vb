' Holds plain data classes for a bilingual French/English scenario catalogue, its categories, and
' case records with facts, contacts and attachments. ScenarioLibrary reads the catalogue from JSON
' files and checks the lists before returning them. The scenario and category classes pick their
' text by a language code. CaseRecord keeps a JSON integer array in ActionsJson, which
' CheckedSteps parses back into a list.
Imports System.Collections.Generic
Imports System.Text.Json

Public Class ScenarioItem
    Public Property Id As String = ""
    Public Property Category As Integer
    Public Property TitleFr As String = ""
    Public Property TitleEn As String = ""
    Public Property Severity As String = "normal"
    Public Property StepsFr As New List(Of String)
    Public Property StepsEn As New List(Of String)
    Public Property ContactFr As String = ""
    Public Property ContactEn As String = ""
    Public Property EvidenceFr As String = ""
    Public Property EvidenceEn As String = ""

    ''' <summary>
    ''' Only the exact, case-sensitive code "en" selects English, so "EN", an empty string or
    ''' Nothing all return the French title.
    ''' </summary>
    Public Function Title(lang As String) As String
        Return If(lang = "en", TitleEn, TitleFr)
    End Function

    ''' <summary>
    ''' Returns the stored list itself, so any change the caller makes to it alters this scenario;
    ''' the language rule is the same as in Title.
    ''' </summary>
    Public Function Steps(lang As String) As List(Of String)
        Return If(lang = "en", StepsEn, StepsFr)
    End Function
End Class

Public Class CategoryItem
    Public Property Id As Integer
    Public Property TitleFr As String = ""
    Public Property TitleEn As String = ""

    Public Function Title(lang As String) As String
        Return If(lang = "en", TitleEn, TitleFr)
    End Function
End Class

Public Class CaseRecord
    Public Property Id As Long
    Public Property ScenarioId As String = ""
    Public Property Title As String = ""
    Public Property Status As String = "new"
    Public Property CreatedAt As String = ""
    Public Property UpdatedAt As String = ""
    Public Property Notes As String = ""
    Public Property DueOn As String = ""
    ''' <summary>
    ''' The default "[]" parses to an empty list in CheckedSteps.
    ''' </summary>
    Public Property ActionsJson As String = "[]"

    ''' <summary>
    ''' For example, Id 12 with Title "Fuite" gives "#12 · Fuite".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"#{Id} · {Title}"
    End Function

    ''' <summary>
    ''' Malformed JSON raises an exception, which is caught and gives an empty list, and a JSON null
    ''' also gives an empty list; "[0,2]" gives 0 and 2.
    ''' </summary>
    Public Function CheckedSteps() As List(Of Integer)
        Try
            Return If(JsonSerializer.Deserialize(Of List(Of Integer))(ActionsJson), New List(Of Integer))
        Catch
            Return New List(Of Integer)
        End Try
    End Function
End Class

Public Class CaseFacts
    Public Property IncidentWhen As String = ""
    Public Property IncidentWhere As String = ""
    Public Property Description As String = ""
    Public Property Consequences As String = ""
    Public Property ActionsTaken As String = ""
    Public Property ContactHistory As String = ""
    Public Property RequestDetails As String = ""
    Public Property SenderName As String = ""
    Public Property SenderContact As String = ""
    Public Property RecipientName As String = ""
    Public Property LetterReference As String = ""
End Class

Public Class ContactRecord
    Public Property Id As Long
    Public Property Name As String = ""
    Public Property Role As String = ""
    Public Property Phone As String = ""
    Public Property Email As String = ""
    Public Property Notes As String = ""
End Class

Public Class AttachmentRecord
    Public Property Id As Long
    Public Property CaseId As Long
    Public Property OriginalName As String = ""
    Public Property RelativePath As String = ""
    Public Property AddedAt As String = ""
End Class

Public NotInheritable Class ScenarioLibrary
    Public Shared Function LoadScenarios() As List(Of ScenarioItem)
        ' The path is built from AppContext.BaseDirectory rather than the working directory, and a
        ' missing file lets the IO exception propagate.
        Dim path = IO.Path.Combine(AppContext.BaseDirectory, "Catalogue", "scenarios.json")
        Dim list = JsonSerializer.Deserialize(Of List(Of ScenarioItem))(IO.File.ReadAllText(path))
        If list Is Nothing OrElse list.Count = 0 Then Throw New IO.InvalidDataException("Le catalogue de scénarios est vide.")
        ' Compares the count of distinct ids with the list count; ids a, b, a give 2 against 3, so
        ' the load fails.
        If list.Select(Function(x) x.Id).Distinct().Count() <> list.Count Then Throw New IO.InvalidDataException("Le catalogue contient des identifiants en double.")
        Return list
    End Function

    Public Shared Function LoadCategories() As List(Of CategoryItem)
        Dim path = IO.Path.Combine(AppContext.BaseDirectory, "Catalogue", "categories.json")
        ' Category ids are not checked for duplicates here.
        Dim list = JsonSerializer.Deserialize(Of List(Of CategoryItem))(IO.File.ReadAllText(path))
        If list Is Nothing OrElse list.Count = 0 Then Throw New IO.InvalidDataException("Le catalogue de catégories est vide.")
        Return list
    End Function
End Class
