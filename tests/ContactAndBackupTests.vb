Imports System.IO.Compression
Imports Microsoft.Data.Sqlite

Public Class ContactAndBackupTests
    <Fact>
    Public Sub ContactIsSavedChangedAndDeletedInNameOrder()
        ' The shared store may hold other contacts, so a unique prefix picks out only this test's
        ' rows.
        Dim prefix = "t" & Guid.NewGuid().ToString("N")
        Using store As New Store()
            ' The names are saved in the order b, A, c, so the expected A, b, c shows that
            ' Contacts sorts by name rather than returning insertion order.
            For Each name In {" b", " A", " c"}
                store.SaveContact(New ContactRecord With {.Name = prefix & name, .Role = "Plombier"})
            Next
            ' A lambda, so each call queries the store again and sees the latest changes.
            Dim mine = Function() store.Contacts().Where(Function(c) c.Name.StartsWith(prefix)).ToList()
            Assert.Equal({prefix & " A", prefix & " b", prefix & " c"}, mine().Select(Function(c) c.Name))

            ' Index 1 of the sorted list is " b".
            Dim changed = mine()(1)
            changed.Phone = "06 11 22 33 44"
            store.SaveContact(changed)
            ' Index 0 is " A", so " b" becomes the first contact left.
            store.DeleteContact(mine()(0).Id)
            Dim left = mine()
            Assert.Equal({prefix & " b", prefix & " c"}, left.Select(Function(c) c.Name))
            ' Saving a loaded contact updates it by Id: the count stays at two, the new Phone is
            ' kept and Role is unchanged.
            Assert.Equal("06 11 22 33 44", left(0).Phone)
            Assert.Equal("Plombier", left(0).Role)
        End Using
    End Sub

    <Fact>
    Public Sub BackupHoldsTheDatabaseWithTheCaseAndEveryAttachedFile()
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim target = Path.Combine(folder, "sauvegarde.zip")
        Using store As New Store()
            Dim item As New CaseRecord With {.ScenarioId = "burglary", .Title = "Cambriolage " & Guid.NewGuid().ToString("N")}
            store.SaveCase(item)
            Dim first = Path.GetTempFileName()
            store.AddAttachment(item.Id, first)
            ' The target folder is created before the backup, so the test does not depend on
            ' BackupToZip creating it.
            Directory.CreateDirectory(folder)
            store.BackupToZip(target)
            ' A second backup over the first holds the file attached in between.
            store.AddAttachment(item.Id, Path.GetTempFileName())
            ' Overwriting the existing zip must succeed, and the new archive must include the
            ' attachment added after the first backup.
            store.BackupToZip(target)

            Dim unpacked = Path.Combine(folder, "unpacked")
            ZipFile.ExtractToDirectory(target, unpacked)
            For Each a In store.Attachments(item.Id)
                ' The archive keeps files under a Data folder. Backslashes in RelativePath are
                ' turned into forward slashes to build the extracted path.
                Assert.True(File.Exists(Path.Combine(unpacked, "Data", a.RelativePath.Replace("\", "/"))), a.RelativePath)
            Next
            Assert.Equal(2, store.Attachments(item.Id).Count)
            ' Pooling=False makes the connection let go of the extracted database file once
            ' disposed.
            Using cn As New SqliteConnection("Data Source=" & Path.Combine(unpacked, "Data", "ReflexeMaisonPro.sqlite") & ";Pooling=False")
                cn.Open()
                Using c = cn.CreateCommand()
                    c.CommandText = "SELECT title FROM cases WHERE id=$id"
                    c.Parameters.AddWithValue("$id", item.Id)
                    Assert.Equal(item.Title, c.ExecuteScalar())
                End Using
            End Using
            ' The folder holds only the zip besides the extracted directory, so the backup leaves
            ' no temporary files next to the target.
            Assert.Equal({target}, Directory.GetFiles(folder))
        End Using
    End Sub
End Class
