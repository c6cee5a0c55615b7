' Gates application start-up behind a per-user trial period and a machine-bound purchase password,
' with all state kept under one HKEY_CURRENT_USER registry key. EnsureLicensedOrTrial is the
' single entry point: it reads and writes the Licensed, TrialStart and LastRun values and falls
' through to PromptPurchasePassword only once the trial has run out. The machine code shown to the
' user and the expected password both come from truncated SHA-256 hex digests. Both pass through
' FormatSerial, so user input can be normalised into the same four-group shape before an exact
' string comparison.
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Friend NotInheritable Class LicenseManager
    Private Const RegistryPath As String = "Software\Valvibex\SistemaRomaneio"
    Private Const SerialSecret As String = "SERIAL_SECRET_PLACEHOLDER"
    Private Const TrialDays As Integer = 5

    Private Sub New()
    End Sub

    Public Shared Function EnsureLicensedOrTrial() As Boolean
        ' CreateSubKey opens the key or creates it on first run, and a Nothing result is treated
        ' as not licensed.
        Using key = Registry.CurrentUser.CreateSubKey(RegistryPath)
            If key Is Nothing Then
                Return False
            End If

            ' A stored "1" returns at once and skips both the clock check and the trial window.
            If Convert.ToString(key.GetValue("Licensed", "")) = "1" Then
                Return True
            End If

            Dim today As Date = Date.Today
            Dim trialStart As Date? = ReadDate(key.GetValue("TrialStart", Nothing))

            ' A missing or unparseable TrialStart is written as today, which starts the trial.
            If Not trialStart.HasValue Then
                trialStart = today
                key.SetValue("TrialStart", today.ToString("yyyy-MM-dd"), RegistryValueKind.String)
            End If

            Dim lastRun As Date? = ReadDate(key.GetValue("LastRun", Nothing))

            ' This refuses to run when the system date is earlier than the last recorded run.
            ' Because LastRun is updated only after this check passes, a rolled-back clock cannot
            ' overwrite the later date.
            If lastRun.HasValue AndAlso today < lastRun.Value Then
                MessageBox.Show("A data do computador esta menor que a ultima execucao registrada. Ajuste a data do Windows para continuar.", "Licenca Sistema Romaneio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            ' LastRun is written before the expiry check, so it advances even on runs that end at
            ' the purchase prompt.
            key.SetValue("LastRun", today.ToString("yyyy-MM-dd"), RegistryValueKind.String)

            ' With trialStart on day D, runs on days D through D+4 pass, and from D+5 the purchase
            ' prompt is shown.
            If today < trialStart.Value.AddDays(TrialDays) Then
                Return True
            End If

            Return PromptPurchasePassword(key)
        End Using
    End Function

    ''' <summary>
    ''' Cancelling or closing the dialog returns False with no message. Entering a wrong password
    ''' leaves the Using block and shows the invalid-password warning. A correct password stores
    ''' Licensed=1, so later calls return at the first check.
    ''' </summary>
    Private Shared Function PromptPurchasePassword(key As RegistryKey) As Boolean
        Dim machineCode As String = GetMachineCode()
        Dim expectedPassword As String = GeneratePurchasePassword(machineCode)

        Using dialogForm As New Form()
            dialogForm.Text = "Senha de compra"
            dialogForm.StartPosition = FormStartPosition.CenterScreen
            dialogForm.FormBorderStyle = FormBorderStyle.FixedDialog
            dialogForm.MinimizeBox = False
            dialogForm.MaximizeBox = False
            dialogForm.ClientSize = New Size(420, 190)

            Dim lblTitle As New Label With {
                .Text = "O teste de 5 dias terminou.",
                .Location = New Point(18, 16),
                .Size = New Size(380, 22),
                .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold)
            }

            Dim txtMachineCode As New TextBox With {
                .Text = machineCode,
                .Location = New Point(18, 70),
                .Width = 380,
                .ReadOnly = True
            }

            Dim lblMachine As New Label With {
                .Text = "Codigo da maquina",
                .Location = New Point(18, 50),
                .Size = New Size(160, 18)
            }

            Dim lblPassword As New Label With {
                .Text = "Senha de compra",
                .Location = New Point(18, 102),
                .Size = New Size(160, 18)
            }

            Dim txtPassword As New TextBox With {
                .Location = New Point(18, 122),
                .Width = 250
            }

            Dim btnUnlock As New Button With {
                .Text = "Liberar",
                .DialogResult = DialogResult.OK,
                .Location = New Point(228, 154),
                .Width = 82
            }

            Dim btnExit As New Button With {
                .Text = "Sair",
                .DialogResult = DialogResult.Cancel,
                .Location = New Point(318, 154),
                .Width = 80
            }

            Dim lblHelp As New Label With {
                .Text = "Envie o codigo da maquina para receber a senha.",
                .Location = New Point(18, 154),
                .Size = New Size(200, 28)
            }

            dialogForm.Controls.Add(lblTitle)
            dialogForm.Controls.Add(lblMachine)
            dialogForm.Controls.Add(txtMachineCode)
            dialogForm.Controls.Add(lblPassword)
            dialogForm.Controls.Add(txtPassword)
            dialogForm.Controls.Add(lblHelp)
            dialogForm.Controls.Add(btnUnlock)
            dialogForm.Controls.Add(btnExit)

            dialogForm.AcceptButton = btnUnlock
            dialogForm.CancelButton = btnExit

            If dialogForm.ShowDialog() <> DialogResult.OK Then
                Return False
            End If

            If NormalizeSerial(txtPassword.Text) = expectedPassword Then
                key.SetValue("Licensed", "1", RegistryValueKind.String)
                key.SetValue("LicensedAt", Date.Today.ToString("yyyy-MM-dd"), RegistryValueKind.String)
                MessageBox.Show("Sistema liberado com sucesso.", "Licenca Sistema Romaneio", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return True
            End If
        End Using

        MessageBox.Show("Senha de compra invalida.", "Licenca Sistema Romaneio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return False
    End Function

    ''' <summary>
    ''' Turns a registry value into a date with its time part dropped, and returns Nothing for a
    ''' missing value or text that Date.TryParse rejects.
    ''' </summary>
    Private Shared Function ReadDate(value As Object) As Date?
        If value Is Nothing Then
            Return Nothing
        End If

        Dim result As Date
        If Date.TryParse(Convert.ToString(value), result) Then
            Return result.Date
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Hashes the machine name, the user domain and the Windows MachineGuid, which becomes empty if
    ''' it cannot be read. The first 16 hex characters are then shown as SRM-XXXX-XXXX-XXXX-XXXX.
    ''' </summary>
    Private Shared Function GetMachineCode() As String
        Dim machineGuid As String = Convert.ToString(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Cryptography", "MachineGuid", ""))
        Dim raw As String = String.Join("|", Environment.MachineName, Environment.UserDomainName, machineGuid)
        Return FormatSerial(GetSha256Hex(raw).Substring(0, 16), "SRM")
    End Function

    Private Shared Function GeneratePurchasePassword(machineCode As String) As String
        ' The full formatted machine code, prefix and dashes included, is hashed with the secret,
        ' so the password depends on the exact displayed code.
        Return FormatSerial(GetSha256Hex($"{machineCode}|{SerialSecret}").Substring(0, 16), "ROM")
    End Function

    ''' <summary>
    ''' Accepts loosely typed input. For example, " rom-1a2b 3c4d5e6f-7a8b" becomes
    ''' "ROM1A2B3C4D5E6F7A8B", loses its leading ROM, and is re-formatted as
    ''' ROM-1A2B-3C4D-5E6F-7A8B, matching the uppercase hex produced by GetSha256Hex.
    ''' </summary>
    Private Shared Function NormalizeSerial(value As String) As String
        Dim normalized As String = If(value, "").Trim().ToUpperInvariant()
        normalized = New String(normalized.Where(Function(ch) Char.IsLetterOrDigit(ch)).ToArray())

        If normalized.StartsWith("ROM", StringComparison.OrdinalIgnoreCase) Then
            normalized = normalized.Substring(3)
        End If

        Return FormatSerial(normalized, "ROM")
    End Function

    Private Shared Function FormatSerial(value As String, prefix As String) As String
        Dim raw As String = If(value, "").ToUpperInvariant()
        ' Keeps at most 16 letters or digits and right-pads with '0', so "AB12" becomes
        ' "AB12000000000000" and the four Substring calls never run past the end.
        raw = New String(raw.Where(Function(ch) Char.IsLetterOrDigit(ch)).Take(16).ToArray()).PadRight(16, "0"c)
        Return $"{prefix}-{raw.Substring(0, 4)}-{raw.Substring(4, 4)}-{raw.Substring(8, 4)}-{raw.Substring(12, 4)}"
    End Function

    Private Shared Function GetSha256Hex(value As String) As String
        ' BitConverter gives dash-separated uppercase byte pairs, and stripping the dashes leaves
        ' 64 hex characters.
        Return BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(value))).Replace("-", "")
    End Function
End Class
