' Keeps the application's lasting data in one SQLite database and an Attachments folder, both
' under a Data directory beside the executable. The constructor creates the folders, opens the one
' connection that every method reuses and creates any missing tables, so it must finish before any
' other call. Cases are the hub: facts, letter drafts and attachments are keyed by case id, and
' DeleteCase clears them before the case row. Attachment files sit on disk while their rows hold
' paths relative to DataFolder, which AttachmentPath resolves and BackupToZip archives with a
' snapshot of the database.
Imports System.IO
Imports System.IO.Compression
Imports Microsoft.Data.Sqlite

Public NotInheritable Class Store
    Implements IDisposable

    ''' <summary>
    ''' Opened in the constructor and held until Dispose; every command in the class is created from
    ''' this one connection.
    ''' </summary>
    Private ReadOnly cn As SqliteConnection
    ''' <summary>
    ''' Resolved to an absolute path when the object is built; the database file, the Attachments
    ''' folder and every relative_path stored in attachments live under it.
    ''' </summary>
    Public ReadOnly Property DataFolder As String = Path.Combine(Path.GetFullPath(AppContext.BaseDirectory), "Data")

    Public Sub New()
        Dim db As String = Path.Combine(DataFolder, "ReflexeMaisonPro.sqlite")
        ' Only UnauthorizedAccessException is rewrapped as an IOException naming the folder; any
        ' other failure while creating the folders propagates unchanged.
        Try
            Directory.CreateDirectory(DataFolder)
            Directory.CreateDirectory(Path.Combine(DataFolder, "Attachments"))
        Catch ex As UnauthorizedAccessException
            Throw New IOException("Le dossier de l'application n'est pas accessible en écriture : " & DataFolder & Environment.NewLine &
                                  "Placez le logiciel dans un dossier personnel accessible (pas Program Files).", ex)
        End Try
        ' With pooling off, disposing the connection releases the file, and ReadWriteCreate
        ' creates the database file when it does not exist yet.
        Dim csb As New SqliteConnectionStringBuilder With {
            .DataSource = db,
            .Pooling = False,
            .Mode = SqliteOpenMode.ReadWriteCreate
        }
        cn = New SqliteConnection(csb.ToString())
        ' An open failure is rewrapped as an IOException that names the full database path.
        Try
            cn.Open()
        Catch ex As SqliteException
            Throw New IOException("Impossible d'ouvrir ou de créer la base SQLite dans le dossier Data de l'application : " & db & Environment.NewLine &
                                  "Vérifiez les autorisations d'écriture du dossier et fermez les éventuelles copies du programme.", ex)
        End Try
        ' DELETE journal mode removes the rollback journal after each transaction, so between
        ' writes the data is the single .sqlite file. busy_timeout makes a locked database wait up
        ' to 5000 ms before a command fails.
        Execute("PRAGMA journal_mode=DELETE;")
        Execute("PRAGMA busy_timeout=5000;")
        ' Every statement uses IF NOT EXISTS, so opening an existing database keeps its tables and
        ' rows as they are. cases stores actions as JSON text and timestamps as text; case_facts
        ' keeps one JSON row per case; letter_drafts keeps at most one body per case, language and
        ' kind index through its composite key.
        Execute("CREATE TABLE IF NOT EXISTS cases (id INTEGER PRIMARY KEY AUTOINCREMENT, scenario_id TEXT NOT NULL, title TEXT NOT NULL, status TEXT NOT NULL, created_at TEXT NOT NULL, updated_at TEXT NOT NULL, notes TEXT NOT NULL DEFAULT '', due_on TEXT NOT NULL DEFAULT '', actions_json TEXT NOT NULL DEFAULT '[]');")
        Execute("CREATE TABLE IF NOT EXISTS contacts (id INTEGER PRIMARY KEY AUTOINCREMENT, name TEXT NOT NULL, role TEXT NOT NULL DEFAULT '', phone TEXT NOT NULL DEFAULT '', email TEXT NOT NULL DEFAULT '', notes TEXT NOT NULL DEFAULT '');")
        Execute("CREATE TABLE IF NOT EXISTS attachments (id INTEGER PRIMARY KEY AUTOINCREMENT, case_id INTEGER NOT NULL REFERENCES cases(id), original_name TEXT NOT NULL, relative_path TEXT NOT NULL, added_at TEXT NOT NULL);")
        Execute("CREATE TABLE IF NOT EXISTS prefs (key TEXT PRIMARY KEY, value TEXT NOT NULL);")
        Execute("CREATE TABLE IF NOT EXISTS case_facts (case_id INTEGER PRIMARY KEY, facts_json TEXT NOT NULL DEFAULT '{}');")
        Execute("CREATE TABLE IF NOT EXISTS letter_drafts (case_id INTEGER NOT NULL, language TEXT NOT NULL, kind_index INTEGER NOT NULL, body TEXT NOT NULL, updated_at TEXT NOT NULL, PRIMARY KEY(case_id, language, kind_index));")
        Execute("CREATE INDEX IF NOT EXISTS idx_attachments_case ON attachments(case_id);")
    End Sub

    ''' <summary>
    ''' Runs a statement without parameters and discards any result; it is called only by the
    ''' constructor's setup statements.
    ''' </summary>
    Private Sub Execute(sql As String)
        Using c = cn.CreateCommand()
            c.CommandText = sql
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns fallback when no row has the key (ExecuteScalar gives Nothing) or the stored value
    ''' is NULL. On an empty prefs table, Preference("x", "fr") returns "fr".
    ''' </summary>
    Public Function Preference(key As String, Optional fallback As String = "") As String
        Using c = cn.CreateCommand()
            c.CommandText = "SELECT value FROM prefs WHERE key=$key"
            c.Parameters.AddWithValue("$key", key)
            Dim r = c.ExecuteScalar()
            Return If(r Is Nothing OrElse r Is DBNull.Value, fallback, Convert.ToString(r))
        End Using
    End Function

    ''' <summary>
    ''' Upsert: ON CONFLICT overwrites the value of an existing key, so each key holds exactly one
    ''' value.
    ''' </summary>
    Public Sub SetPreference(key As String, value As String)
        Using c = cn.CreateCommand()
            c.CommandText = "INSERT INTO prefs(key,value) VALUES($key,$value) ON CONFLICT(key) DO UPDATE SET value=excluded.value"
            c.Parameters.AddWithValue("$key", key)
            c.Parameters.AddWithValue("$value", value)
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Lists every case, highest id first, which with AUTOINCREMENT means newest first. GetString
    ''' on each column relies on the NOT NULL constraints of the table.
    ''' </summary>
    Public Function Cases() As List(Of CaseRecord)
        Dim result As New List(Of CaseRecord)()
        Using c = cn.CreateCommand()
            c.CommandText = "SELECT id,scenario_id,title,status,created_at,updated_at,notes,due_on,actions_json FROM cases ORDER BY id DESC"
            Using r = c.ExecuteReader()
                While r.Read()
                    result.Add(New CaseRecord With {
                        .Id = r.GetInt64(0), .ScenarioId = r.GetString(1), .Title = r.GetString(2), .Status = r.GetString(3),
                        .CreatedAt = r.GetString(4), .UpdatedAt = r.GetString(5), .Notes = r.GetString(6), .DueOn = r.GetString(7),
                        .ActionsJson = r.GetString(8)
                    })
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' An Id of 0 marks a new case. The insert and last_insert_rowid run in one command, so
    ''' ExecuteScalar yields the new id, which is written back to item with CreatedAt. An update
    ''' never touches created_at. Both paths set item.UpdatedAt to the same stamp. An update whose
    ''' id matches no row changes nothing and raises no error.
    ''' </summary>
    Public Function SaveCase(item As CaseRecord) As Long
        ' Local time to the minute in a fixed-width year-first format, so comparing the text
        ' orders stamps in time.
        Dim stamp As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm")
        Using c = cn.CreateCommand()
            If item.Id = 0 Then
                c.CommandText = "INSERT INTO cases(scenario_id,title,status,created_at,updated_at,notes,due_on,actions_json) VALUES($scenario,$title,$status,$created,$updated,$notes,$due,$actions); SELECT last_insert_rowid();"
                c.Parameters.AddWithValue("$created", stamp)
            Else
                c.CommandText = "UPDATE cases SET scenario_id=$scenario,title=$title,status=$status,updated_at=$updated,notes=$notes,due_on=$due,actions_json=$actions WHERE id=$id;"
                c.Parameters.AddWithValue("$id", item.Id)
            End If
            c.Parameters.AddWithValue("$scenario", item.ScenarioId)
            c.Parameters.AddWithValue("$title", item.Title)
            c.Parameters.AddWithValue("$status", item.Status)
            ' The insert uses $updated as well, so a new case starts with created_at equal to
            ' updated_at.
            c.Parameters.AddWithValue("$updated", stamp)
            c.Parameters.AddWithValue("$notes", item.Notes)
            c.Parameters.AddWithValue("$due", item.DueOn)
            c.Parameters.AddWithValue("$actions", item.ActionsJson)
            If item.Id = 0 Then
                item.Id = Convert.ToInt64(c.ExecuteScalar())
                item.CreatedAt = stamp
            Else
                c.ExecuteNonQuery()
            End If
            item.UpdatedAt = stamp
        End Using
        Return item.Id
    End Function

    ''' <summary>
    ''' Never returns Nothing. A missing row, a NULL value, JSON that deserializes to null, or text
    ''' that fails to parse all yield a fresh CaseFacts. The bare Catch means any parse error is
    ''' hidden from the caller.
    ''' </summary>
    Public Function Facts(caseId As Long) As CaseFacts
        Using c = cn.CreateCommand()
            c.CommandText = "SELECT facts_json FROM case_facts WHERE case_id=$id"
            c.Parameters.AddWithValue("$id", caseId)
            Dim value = c.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then Return New CaseFacts()
            Try
                Return If(System.Text.Json.JsonSerializer.Deserialize(Of CaseFacts)(Convert.ToString(value)), New CaseFacts())
            Catch
                Return New CaseFacts()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Serializes the whole object and upserts it, replacing any earlier JSON for the case.
    ''' </summary>
    Public Sub SaveFacts(caseId As Long, facts As CaseFacts)
        Using c = cn.CreateCommand()
            c.CommandText = "INSERT INTO case_facts(case_id,facts_json) VALUES($id,$json) ON CONFLICT(case_id) DO UPDATE SET facts_json=excluded.facts_json"
            c.Parameters.AddWithValue("$id", caseId)
            c.Parameters.AddWithValue("$json", System.Text.Json.JsonSerializer.Serialize(facts))
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing when no draft exists. SaveLetterDraft stores Nothing as "", so callers can
    ''' tell a missing draft from a saved empty one.
    ''' </summary>
    Public Function LetterDraft(caseId As Long, language As String, kindIndex As Integer) As String
        Using c = cn.CreateCommand()
            c.CommandText = "SELECT body FROM letter_drafts WHERE case_id=$id AND language=$language AND kind_index=$kind"
            c.Parameters.AddWithValue("$id", caseId)
            c.Parameters.AddWithValue("$language", language)
            c.Parameters.AddWithValue("$kind", kindIndex)
            Dim value = c.ExecuteScalar()
            Return If(value Is Nothing OrElse value Is DBNull.Value, Nothing, Convert.ToString(value))
        End Using
    End Function

    ''' <summary>
    ''' Upsert on the composite key; updated_at is stamped to the second, unlike the minute stamps
    ''' used for cases.
    ''' </summary>
    Public Sub SaveLetterDraft(caseId As Long, language As String, kindIndex As Integer, body As String)
        Using c = cn.CreateCommand()
            c.CommandText = "INSERT INTO letter_drafts(case_id,language,kind_index,body,updated_at) VALUES($id,$language,$kind,$body,$updated) ON CONFLICT(case_id,language,kind_index) DO UPDATE SET body=excluded.body,updated_at=excluded.updated_at"
            c.Parameters.AddWithValue("$id", caseId)
            c.Parameters.AddWithValue("$language", language)
            c.Parameters.AddWithValue("$kind", kindIndex)
            c.Parameters.AddWithValue("$body", If(body, ""))
            c.Parameters.AddWithValue("$updated", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Removes at most one draft; deleting a draft that does not exist is not an error.
    ''' </summary>
    Public Sub DeleteLetterDraft(caseId As Long, language As String, kindIndex As Integer)
        Using c = cn.CreateCommand()
            c.CommandText = "DELETE FROM letter_drafts WHERE case_id=$id AND language=$language AND kind_index=$kind"
            c.Parameters.AddWithValue("$id", caseId)
            c.Parameters.AddWithValue("$language", language)
            c.Parameters.AddWithValue("$kind", kindIndex)
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Deletes children before the case row, which keeps the attachments reference to cases(id)
    ''' satisfied. Attachments go through RemoveAttachment so their files are deleted too. The steps
    ''' run as separate commands with no transaction, so an exception partway leaves the earlier
    ''' deletions in place.
    ''' </summary>
    Public Sub DeleteCase(id As Long)
        Using c = cn.CreateCommand()
            c.CommandText = "DELETE FROM letter_drafts WHERE case_id=$id"
            c.Parameters.AddWithValue("$id", id)
            c.ExecuteNonQuery()
        End Using
        Using c = cn.CreateCommand()
            c.CommandText = "DELETE FROM case_facts WHERE case_id=$id"
            c.Parameters.AddWithValue("$id", id)
            c.ExecuteNonQuery()
        End Using
        ' Attachments(id) builds the complete list before the loop, so the reader is closed before
        ' any row is deleted.
        For Each a In Attachments(id)
            RemoveAttachment(a)
        Next
        Using c = cn.CreateCommand()
            c.CommandText = "DELETE FROM cases WHERE id=$id"
            c.Parameters.AddWithValue("$id", id)
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Sorted by name with SQLite NOCASE, which folds only ASCII letters, so accented capitals
    ''' still sort by their raw code.
    ''' </summary>
    Public Function Contacts() As List(Of ContactRecord)
        Dim result As New List(Of ContactRecord)()
        Using c = cn.CreateCommand()
            c.CommandText = "SELECT id,name,role,phone,email,notes FROM contacts ORDER BY name COLLATE NOCASE"
            Using r = c.ExecuteReader()
                While r.Read()
                    result.Add(New ContactRecord With {.Id = r.GetInt64(0), .Name = r.GetString(1), .Role = r.GetString(2), .Phone = r.GetString(3), .Email = r.GetString(4), .Notes = r.GetString(5)})
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Id 0 inserts and any other id updates. Unlike SaveCase, the new id is not read back, so c.Id
    ''' stays 0 after an insert.
    ''' </summary>
    Public Sub SaveContact(c As ContactRecord)
        Using cmd = cn.CreateCommand()
            If c.Id = 0 Then
                cmd.CommandText = "INSERT INTO contacts(name,role,phone,email,notes) VALUES($name,$role,$phone,$email,$notes)"
            Else
                cmd.CommandText = "UPDATE contacts SET name=$name,role=$role,phone=$phone,email=$email,notes=$notes WHERE id=$id"
                cmd.Parameters.AddWithValue("$id", c.Id)
            End If
            cmd.Parameters.AddWithValue("$name", c.Name)
            cmd.Parameters.AddWithValue("$role", c.Role)
            cmd.Parameters.AddWithValue("$phone", c.Phone)
            cmd.Parameters.AddWithValue("$email", c.Email)
            cmd.Parameters.AddWithValue("$notes", c.Notes)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub DeleteContact(id As Long)
        Using c = cn.CreateCommand()
            c.CommandText = "DELETE FROM contacts WHERE id=$id"
            c.Parameters.AddWithValue("$id", id)
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns one case's attachments, highest id first.
    ''' </summary>
    Public Function Attachments(caseId As Long) As List(Of AttachmentRecord)
        Dim result As New List(Of AttachmentRecord)()
        Using c = cn.CreateCommand()
            c.CommandText = "SELECT id,case_id,original_name,relative_path,added_at FROM attachments WHERE case_id=$id ORDER BY id DESC"
            c.Parameters.AddWithValue("$id", caseId)
            Using r = c.ExecuteReader()
                While r.Read()
                    result.Add(New AttachmentRecord With {.Id = r.GetInt64(0), .CaseId = r.GetInt64(1), .OriginalName = r.GetString(2), .RelativePath = r.GetString(3), .AddedAt = r.GetString(4)})
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Copies the file into Attachments/&lt;caseId&gt;, prefixing its name with a 32-hex-digit GUID
    ''' and an underscore so identical names do not collide. For case 7 and C:\docs\devis.pdf, the
    ''' stored relative path is Attachments\7\&lt;guid&gt;_devis.pdf. File.Copy with overwrite False
    ''' throws if the target exists. The returned record keeps Id 0 because the inserted row id is
    ''' not read back.
    ''' </summary>
    Public Function AddAttachment(caseId As Long, original As String) As AttachmentRecord
        Dim folder As String = Path.Combine(DataFolder, "Attachments", caseId.ToString())
        Directory.CreateDirectory(folder)
        Dim leaf As String = Path.GetFileName(original)
        Dim final As String = Guid.NewGuid().ToString("N") & "_" & leaf
        Dim target As String = Path.Combine(folder, final)
        File.Copy(original, target, False)
        ' Only the path relative to DataFolder is stored, so AttachmentPath resolves it against
        ' wherever the Data folder currently is.
        Dim relative As String = Path.Combine("Attachments", caseId.ToString(), final)
        Dim item As New AttachmentRecord With {.CaseId = caseId, .OriginalName = leaf, .RelativePath = relative, .AddedAt = DateTime.Now.ToString("yyyy-MM-dd HH:mm")}
        Try
            Using c = cn.CreateCommand()
                c.CommandText = "INSERT INTO attachments(case_id,original_name,relative_path,added_at) VALUES($case,$name,$path,$at)"
                c.Parameters.AddWithValue("$case", caseId)
                c.Parameters.AddWithValue("$name", leaf)
                c.Parameters.AddWithValue("$path", relative)
                c.Parameters.AddWithValue("$at", item.AddedAt)
                c.ExecuteNonQuery()
            End Using
        Catch
            ' A failed insert deletes the copied file before rethrowing, so no file is left on
            ' disk without a row.
            File.Delete(target)
            Throw
        End Try
        Return item
    End Function

    Public Function AttachmentPath(a As AttachmentRecord) As String
        Return Path.Combine(DataFolder, a.RelativePath)
    End Function

    ''' <summary>
    ''' Deletes the row first, then the file only if it exists, so a file already gone is not an
    ''' error.
    ''' </summary>
    Public Sub RemoveAttachment(a As AttachmentRecord)
        Using c = cn.CreateCommand()
            c.CommandText = "DELETE FROM attachments WHERE id=$id"
            c.Parameters.AddWithValue("$id", a.Id)
            c.ExecuteNonQuery()
        End Using
        Dim fullPath As String = AttachmentPath(a)
        If File.Exists(fullPath) Then File.Delete(fullPath)
    End Sub

    ''' <summary>
    ''' SQLite's online backup copies the live database into a temporary file, so the archive gets a
    ''' consistent snapshot while cn stays open. The zip is built under a temporary name beside the
    ''' target and swapped in only when complete. Finally deletes both temporary files whether or
    ''' not an error occurred; after a successful swap the temporary zip no longer exists.
    ''' </summary>
    Public Sub BackupToZip(target As String)
        Dim backup As String = Path.Combine(Path.GetTempPath(), "RMP_" & Guid.NewGuid().ToString("N") & ".sqlite")
        Dim temporary As String = target & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            ' With pooling off, ending this Using closes the snapshot file before it is added to
            ' the zip.
            Using export As New SqliteConnection("Data Source=" & backup & ";Pooling=False")
                export.Open()
                cn.BackupDatabase(export)
            End Using
            Using zip = ZipFile.Open(temporary, ZipArchiveMode.Create)
                zip.CreateEntryFromFile(backup, "Data/ReflexeMaisonPro.sqlite", CompressionLevel.Optimal)
                Dim attachmentsRoot As String = Path.Combine(DataFolder, "Attachments")
                If Directory.Exists(attachmentsRoot) Then
                    For Each entryFile In Directory.GetFiles(attachmentsRoot, "*", SearchOption.AllDirectories)
                        ' Strips the root and its separator and rebuilds the name under
                        ' Data/Attachments with forward slashes, as zip entries use.
                        ' Data\Attachments\7\abc_devis.pdf becomes
                        ' Data/Attachments/7/abc_devis.pdf, matching the layout under DataFolder.
                        zip.CreateEntryFromFile(entryFile, Path.Combine("Data", "Attachments", entryFile.Substring(attachmentsRoot.Length + 1)).Replace("\", "/"), CompressionLevel.Optimal)
                    Next
                End If
            End Using
            ' File.Replace needs an existing destination, hence the branch; passing Nothing keeps
            ' no copy of the replaced file.
            If File.Exists(target) Then File.Replace(temporary, target, Nothing) Else File.Move(temporary, target)
        Finally
            If File.Exists(backup) Then File.Delete(backup)
            If File.Exists(temporary) Then File.Delete(temporary)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the single connection; no method of this object works after this.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        cn.Dispose()
    End Sub
End Class
