''' <summary>
''' Checks how Store keeps a case and the data tied to it: the case row, its facts, letter drafts
''' and attached files. Every test opens a Store, creates a case through NewCase and works only with
''' that case's Id. The last test checks that DeleteCase also removes the case's facts, drafts and
''' attachments.
''' </summary>
Public Class CaseTests
    ''' <summary>
    ''' Saves a minimal new case so that SaveCase fills in its Id, which each test then uses to
    ''' reach facts, drafts and files.
    ''' </summary>
    Private Shared Function NewCase(store As Store) As CaseRecord
        Dim item As New CaseRecord With {.ScenarioId = "water-leak", .Title = "Dégât des eaux", .Status = "new"}
        store.SaveCase(item)
        Return item
    End Function

    <Fact>
    Public Sub CaseIsSavedUpdatedAndReadBackWithItsTickedSteps()
        Using store As New Store()
            Dim item = NewCase(store)
            ' A first SaveCase on a new record writes the generated Id back onto the same object.
            Assert.NotEqual(0L, item.Id)
            item.Status = "in_progress"
            item.Notes = "Fuite sous l'évier"
            item.DueOn = "2026-12-31"
            item.ActionsJson = Text.Json.JsonSerializer.Serialize(New List(Of Integer) From {0, 2})
            store.SaveCase(item)

            Dim back = store.Cases().Single(Function(c) c.Id = item.Id)
            Assert.Equal("in_progress", back.Status)
            Assert.Equal("Fuite sous l'évier", back.Notes)
            Assert.Equal("2026-12-31", back.DueOn)
            ' The second SaveCase must update the row in place, keeping the original CreatedAt.
            Assert.Equal(item.CreatedAt, back.CreatedAt)
            ' ActionsJson holds the ticked step indexes as a JSON array, so the serialised list
            ' [0, 2] comes back from CheckedSteps as steps 0 and 2.
            Assert.Equal({0, 2}, back.CheckedSteps())
            ' The store is shared with other tests, so this requires Cases to list the case just
            ' saved ahead of any older rows.
            Assert.Equal(item.Id, store.Cases().First().Id)
            ' CheckedSteps returns an empty result for unparsable JSON instead of throwing.
            back.ActionsJson = "not json"
            Assert.Empty(back.CheckedSteps())
        End Using
    End Sub

    <Fact>
    Public Sub FactsAreSavedAndReadBack()
        Using store As New Store()
            Dim item = NewCase(store)
            ' Facts for a case with nothing saved yet returns an object with an empty Description,
            ' not Nothing.
            Assert.Equal("", store.Facts(item.Id).Description)
            store.SaveFacts(item.Id, New CaseFacts With {.Description = "Plafond taché", .RecipientName = "Assureur"})
            ' A second SaveFacts for the same case replaces the first rather than adding a row.
            store.SaveFacts(item.Id, New CaseFacts With {.Description = "Plafond effondré", .RecipientName = "Assureur"})
            Dim back = store.Facts(item.Id)
            Assert.Equal("Plafond effondré", back.Description)
            Assert.Equal("Assureur", back.RecipientName)
        End Using
    End Sub

    <Fact>
    Public Sub AttachedFileIsFoundThenRemovedFromListAndDisk()
        Using store As New Store()
            Dim item = NewCase(store)
            ' The GUID in the name keeps repeated runs from colliding in the temp folder.
            Dim source = Path.Combine(Path.GetTempPath(), "facture-" & Guid.NewGuid().ToString("N") & ".txt")
            File.WriteAllText(source, "facture")
            store.AddAttachment(item.Id, source)
            Dim listed = store.Attachments(item.Id).Single()
            Assert.Equal(Path.GetFileName(source), listed.OriginalName)
            Dim stored = store.AttachmentPath(listed)
            Assert.Equal("facture", File.ReadAllText(stored))

            store.RemoveAttachment(listed)
            Assert.Empty(store.Attachments(item.Id))
            Assert.False(File.Exists(stored))
            ' The stored file is a separate copy, so removing it from the case leaves the original
            ' source file in place.
            Assert.True(File.Exists(source))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteCaseTakesItsFactsDraftsAndFiles()
        Using store As New Store()
            Dim item = NewCase(store)
            store.SaveFacts(item.Id, New CaseFacts With {.Description = "Fuite"})
            store.SaveLetterDraft(item.Id, "fr", 0, "Brouillon")
            ' GetTempFileName creates an empty file, which is enough to attach.
            Dim source = Path.GetTempFileName()
            store.AddAttachment(item.Id, source)
            Dim stored = store.AttachmentPath(store.Attachments(item.Id).Single())

            store.DeleteCase(item.Id)
            Assert.DoesNotContain(store.Cases(), Function(c) c.Id = item.Id)
            Assert.Equal("", store.Facts(item.Id).Description)
            ' LetterDraft returns Nothing once the case's draft is gone.
            Assert.Null(store.LetterDraft(item.Id, "fr", 0))
            Assert.Empty(store.Attachments(item.Id))
            Assert.False(File.Exists(stored))
        End Using
    End Sub
End Class
