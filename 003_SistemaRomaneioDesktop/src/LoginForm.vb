' Shows a maximized login window with a centered card holding a logo, a title, user and password
' fields and an Entrar button, and checks the credentials through the repository. On success it
' exposes the user's name, profile and login through public properties, remembers the login in a
' per-user file, sets DialogResult to OK and closes. The caller is expected to show it as a dialog
' and read those properties only after an OK result. The user field is prefilled from the
' remembered file, falling back to "master".
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms

Public Class LoginForm

    Private ReadOnly _db As RomaneioRepository

    ''' <summary>
    ''' The parameterless constructor creates its own repository, while the other constructor lets
    ''' the caller supply one.
    ''' </summary>
    Public Sub New()
        Me.New(New RomaneioRepository())
    End Sub

    Public Sub New(db As RomaneioRepository)
        _db = db

        Text = "Sistema Romaneio - Login"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.Sizable
        MaximizeBox = True
        MinimizeBox = False
        WindowState = FormWindowState.Maximized
        ' The window starts maximized, so this size only applies when it is restored. The card
        ' fills it with a 22 by 18 margin.
        ClientSize = New Size(430, 380)
        BackColor = Color.FromArgb(31, 78, 45)
        BackgroundImage = LoadImageAsset("login-bg.png")
        BackgroundImageLayout = ImageLayout.Stretch

        Dim card As New Panel() With {
            .Location = New Point(22, 18),
            .Size = New Size(386, 344),
            .BackColor = Color.FromArgb(245, 247, 242)
        }
        Controls.Add(card)
        ' Re-centering on every Resize keeps the fixed-size card in the middle as the window is
        ' maximized, restored or dragged.
        AddHandler Resize, Sub() CenterLoginCard(card)
        CenterLoginCard(card)

        Dim logo As New PictureBox() With {
            .Image = LoadImageAsset("logo.png"),
            .Location = New Point(143, 14),
            .Size = New Size(100, 70),
            .SizeMode = PictureBoxSizeMode.Zoom
        }
        card.Controls.Add(logo)

        Dim titulo As New Label() With {
            .Text = "Sistema Romaneio",
            .Font = New Font("Segoe UI", 18, FontStyle.Bold),
            .ForeColor = Color.FromArgb(31, 78, 45),
            .AutoSize = True,
            .Location = New Point(55, 88)
        }
        card.Controls.Add(titulo)
        card.Controls.Add(New Label() With {.Text = "Usuario", .Location = New Point(72, 132), .AutoSize = True})
        _usuario.Location = New Point(72, 156)
        _usuario.Width = 240
        _usuario.Text = LoadLastUsuario()
        card.Controls.Add(_usuario)
        card.Controls.Add(New Label() With {.Text = "Senha", .Location = New Point(72, 198), .AutoSize = True})
        _senha.Location = New Point(72, 222)
        _senha.Width = 240
        _senha.PasswordChar = "*"c
        card.Controls.Add(_senha)

        Dim entrar As New Button() With {
            .Text = "Entrar",
            .Location = New Point(72, 275),
            .Width = 240,
            .Height = 38,
            .BackColor = Color.FromArgb(47, 107, 63),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler entrar.Click, AddressOf EntrarClick
        card.Controls.Add(entrar)
        AcceptButton = entrar
    End Sub

    Private Sub CenterLoginCard(card As Control)
        If card Is Nothing Then Return
        ' With the 430 by 380 client area and the 386 by 344 card, this gives (430-386)\2 = 22 and
        ' (380-344)\2 = 18. Math.Max keeps the card at 0 when the window is smaller than the card.
        card.Location = New Point(
            Math.Max(0, (ClientSize.Width - card.Width) \ 2),
            Math.Max(0, (ClientSize.Height - card.Height) \ 2))
    End Sub

    Private Sub EntrarClick(sender As Object, e As EventArgs)
        Dim user As UsuarioInfo
        Try
            user = _db.ValidateUsuario(_usuario.Text, _senha.Text)
            ' The repository signals wrong credentials by returning Nothing. Exceptions instead
            ' mean validation itself failed, and they are reported separately as an error.
            If user Is Nothing Then
                MessageBox.Show("Usuario ou senha invalido.", "Login", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        Catch ex As Exception
            MessageBox.Show($"Erro ao validar login: {ex.Message}", "Login", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        UsuarioNome = user.Nome
        UsuarioPerfil = user.Perfil
        ' The login is trimmed before it is exposed and saved, so the remembered name has no
        ' surrounding spaces.
        UsuarioLogin = _usuario.Text.Trim()
        SaveLastUsuario(UsuarioLogin)
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Shared Function LoadLastUsuario() As String
        Try
            Dim filePath = LastUsuarioPath()
            If File.Exists(filePath) Then
                Dim usuario = File.ReadAllText(filePath).Trim()
                If Not String.IsNullOrWhiteSpace(usuario) Then Return usuario
            End If
        Catch
        End Try
        ' The fallback "master" covers a missing or blank file and any read error, since the Catch
        ' swallows them.
        Return "master"
    End Function

    Private Shared Sub SaveLastUsuario(usuario As String)
        Try
            ' A save failure is ignored on purpose, so a successful login is never blocked by the
            ' remember-me file.
            If String.IsNullOrWhiteSpace(usuario) Then Return
            Dim filePath = LastUsuarioPath()
            Directory.CreateDirectory(Path.GetDirectoryName(filePath))
            File.WriteAllText(filePath, usuario.Trim())
        Catch
        End Try
    End Sub

    Private Shared Function LastUsuarioPath() As String
        ' ApplicationData resolves to the current Windows user's roaming profile, so each user
        ' remembers their own last login.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SistemaRomaneioDesktop", "ultimo-usuario.txt")
    End Function

    Private Shared Function LoadImageAsset(fileName As String) As Image
        Dim filePath = System.IO.Path.Combine(AppContext.BaseDirectory, "img", fileName)
        If Not IO.File.Exists(filePath) Then Return Nothing
        ' The image is decoded from an in-memory copy and then cloned into a new Bitmap. This
        ' means neither the file nor a disposed stream stays tied to the returned image. A missing
        ' file returns Nothing, leaving no image.
        Using stream As New IO.MemoryStream(IO.File.ReadAllBytes(filePath))
            Using source As Image = Image.FromStream(stream)
                Return New Bitmap(source)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' These values stay empty until a successful login. Hiding them from designer serialization
    ''' keeps the designer from writing them into form code.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property UsuarioNome As String = ""

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property UsuarioPerfil As String = ""

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property UsuarioLogin As String = ""
End Class
