Partial Class LoginForm
    Inherits Form

    Private ReadOnly _usuario As New TextBox()
    Private ReadOnly _senha As New TextBox()
End Class
