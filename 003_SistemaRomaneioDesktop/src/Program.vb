' Starts the desktop app: sets up WinForms rendering and the SQLite provider, installs global
' error handlers, initializes the database, checks the license, then shows the login dialog and
' runs MainForm only when the login returns OK. Each stage is appended to a trace log in the temp
' folder, so a failed start shows how far it got. Exceptions go to ShowStartupError, which logs
' the details and shows a message.
Imports System.IO

Friend Module Program
    <STAThread>
    Friend Sub Main(args() As String)
        Try
            StartupTrace("Inicio")
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            StartupTrace("Antes SQLite")
            ' The provider must be set before any SQLite call; freezing it stops later code from
            ' replacing it.
            SQLitePCL.raw.SetProvider(New SQLitePCL.SQLite3Provider_e_sqlite3())
            SQLitePCL.raw.FreezeProvider(True)
            StartupTrace("SQLite pronto")
            AddHandler Application.ThreadException, Sub(sender, e) ShowStartupError(e.Exception)
            AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(sender, e) ShowStartupError(TryCast(e.ExceptionObject, Exception))

            Dim repo As New RomaneioRepository()
            StartupTrace("Antes banco")
            repo.Initialize()
            StartupTrace("Banco pronto")

            StartupTrace("Antes licenca")
            ' Ends the program quietly when neither a license nor a trial is available.
            If Not LicenseManager.EnsureLicensedOrTrial() Then Exit Sub
            StartupTrace("Licenca pronta")

            Using login As New LoginForm(repo)
                StartupTrace("Antes login")
                If login.ShowDialog() = DialogResult.OK Then
                    Try
                        ' First master access means the login is "master", that account still
                        ' validates with password "master", and no active vendedores exist; the
                        ' password is then changed and the flag is passed to MainForm.
                        Dim isFirstMasterAccess = String.Equals(login.UsuarioLogin, "master", StringComparison.OrdinalIgnoreCase) AndAlso repo.ValidateUsuario("master", "master") IsNot Nothing AndAlso Not repo.HasActiveVendedores()
                        If isFirstMasterAccess Then
                            repo.ChangeMasterPassword("<MASTER_PASSWORD>")
                        End If

                        Application.Run(New MainForm(repo, login.UsuarioNome, login.UsuarioPerfil, isFirstMasterAccess))
                    Catch ex As Exception
                        ShowStartupError(ex)
                    End Try
                End If
            End Using
        Catch ex As Exception
            ShowStartupError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Timestamped append to a temp-folder log; any write failure is swallowed, so tracing never
    ''' stops startup.
    ''' </summary>
    Private Sub StartupTrace(stage As String)
        Try
            File.AppendAllText(
                Path.Combine(Path.GetTempPath(), "SistemaRomaneio-inicio.log"),
                $"{DateTime.Now:dd/MM/yyyy HH:mm:ss.fff} {stage}{Environment.NewLine}")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites the log in the user's application data folder, keeping only the latest error,
    ''' then shows the message; each step is guarded so a failure in one does not block the other.
    ''' </summary>
    Private Sub ShowStartupError(ex As Exception)
        Dim detalhes = If(ex Is Nothing, "Erro desconhecido.", ex.ToString())
        Try
            Dim dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SistemaRomaneioDesktop")
            Directory.CreateDirectory(dir)
            File.WriteAllText(Path.Combine(dir, "erro-abertura.log"), $"{DateTime.Now:dd/MM/yyyy HH:mm:ss}{Environment.NewLine}{detalhes}")
        Catch
        End Try

        Try
            MessageBox.Show($"Erro ao abrir o sistema:{Environment.NewLine}{If(ex Is Nothing, "Erro desconhecido.", ex.Message)}", "Sistema Romaneio", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch
        End Try
    End Sub

End Module
