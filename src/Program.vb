''' <summary>
''' Starts the Windows Forms application on MainForm with visual styles, and shows any exception
''' escaping the message loop in a bilingual error dialog.
''' </summary>
Friend Module Program
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Try
            Application.Run(New MainForm())
        Catch ex As Exception
            MessageBox.Show("Réflexe Maison Pro / Reflexe Maison Pro" & Environment.NewLine &
                            ex.Message, "Erreur au démarrage / Startup error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Module
