' The login window and the main window's cadastros, driven by their buttons.
<Collection("Janelas")>
Public Class JanelasTests

    <Fact>
    Public Sub LoginRecusaSenhaErradaEEntraComACerta()
        ' Builds one answer per password: the user box is the first TextBox with no PasswordChar
        ' and the password box the first one that has it, and Entrar is clicked after both are
        ' filled.
        Dim repo = TestRepository.Create()
        Dim preencher = Function(senha As String) New Action(Of Form)(
            Sub(login)
                Ui.Find(Of TextBox)(login, Function(t) t.PasswordChar = Nothing).Text = "master"
                Ui.Find(Of TextBox)(login, Function(t) t.PasswordChar <> Nothing).Text = senha
                Ui.Click(login, "Entrar")
            End Sub)

        Using login As New LoginForm(repo)
            Dim resultado As DialogResult
            ' Answers are used in order: the first Action types the wrong password, "OK" dismisses
            ' the refusal box, and the second Action types the right one, so the login dialog must
            ' stay open after a refusal.
            Dim vistas = Ui.Answering(Sub() resultado = login.ShowDialog(), preencher("errada"), "OK", preencher("master"))

            ' The login window is seen first with an empty message, because only a message box has
            ' the text MessageOf reads; the refusal box is the second entry.
            Assert.Equal({"Sistema Romaneio - Login: ", "Login: Usuario ou senha invalido."}, vistas)
            Assert.Equal(DialogResult.OK, resultado)
            Assert.Equal("master", login.UsuarioLogin)
        End Using
    End Sub

    ' Each kind of cadastro saved with its tab's button, then deleted with the other one (after a
    ' Yes), which leaves the row inactive.
    <Theory>
    <InlineData("Produtores", "Salvar", "Excluir cadastro", "Nome=Joao", "Nome", "Joao")>
    <InlineData("Clientes", "Salvar", "Excluir cadastro", "Nome=Cliente X", "Nome", "Cliente X")>
    <InlineData("Vendedores", "Salvar vendedor", "Excluir vendedor", "Usuario=ana;Nome=Ana;Senha=123", "Usuario", "ana")>
    <InlineData("Produtos", "Salvar", "Excluir cadastro", "Produto/sacaria=Saco 50 kg;Qtd. estoque=10", "Nome", "Saco 50 kg")>
    <InlineData("Motoristas", "Salvar", "Excluir cadastro", "Nome=Pedro;CNH=123", "Nome", "Pedro")>
    <InlineData("Veiculos", "Salvar", "Excluir cadastro", "Placa=abc1d23;Modelo=Truck", "Placa", "ABC1D23")>
    Public Sub CadastroSalvaEExclui(aba As String, salvar As String, excluir As String, campos As String, coluna As String, valor As String)
        Dim repo = TestRepository.Create()
        Using form = Ui.ShowMainForm(repo)
            Dim page = Ui.OpenTab(form, "Cadastros", aba)
            ' Each "Label=value" pair of campos fills the input beside that label, so a value
            ' cannot hold ';' or '='.
            For Each campo In campos.Split(";"c)
                Ui.Field(page, campo.Split("="c)(0)).Text = campo.Split("="c)(1)
            Next
            Ui.Click(page, salvar)
            Dim grid = Ui.Find(Of DataGridView)(page, Function(g) True)

            ' Expected 1L, not 1: the row holds the flag as a Long, and a boxed Integer would not
            ' compare equal. In the Veiculos case the plate typed as abc1d23 is found as ABC1D23,
            ' so the save upper-cases it.
            Dim salvo = Ui.SelectRow(grid, coluna, valor)
            Assert.Equal(1L, salvo("Ativo"))
            Assert.Equal("", Ui.Field(page, campos.Split("="c)(0)).Text)

            Dim vistas = Ui.Answering(Sub() Ui.Click(page, excluir), "Yes")

            ' Only the confirmation box appears; any message after the Yes would make a second
            ' entry.
            Assert.Single(vistas)
            ' The row is still listed after the delete, now with Ativo 0.
            Assert.Equal(0L, Ui.SelectRow(grid, coluna, valor)("Ativo"))
        End Using
    End Sub

    ' A receipt with freight but no driver or vehicle is refused before anything is stored; with
    ' a driver it is stored with the freight to pay him, and Excluir (after a Yes) removes it.
    <Fact>
    Public Sub RecebimentoSalvaComFreteEExclui()
        Dim repo = TestRepository.Create()
        Using form = Ui.ShowMainForm(repo)
            Dim page = Ui.OpenTab(form, "Recebimento")
            Ui.Field(page, "PRODUTOR").Text = "Joao"
            DirectCast(Ui.Field(page, "QUANTIDADE"), NumericUpDown).Value = 20D
            DirectCast(Ui.Field(page, "VL FRETE ROÇA"), NumericUpDown).Value = 150D

            ' Freight of 150 with no driver: the refusal asks for the freteiro, and the receipts
            ' table stays empty.
            Dim vistas = Ui.Answering(Sub() Ui.Click(page, "Salvar"), "OK")
            Assert.Contains("Informe o freteiro", Assert.Single(vistas))
            Assert.Equal(0, repo.GetProdutoRecebidoTable().Rows.Count)

            Ui.Field(page, "MOTORISTA").Text = "Pedro"
            Ui.Answering(Sub() Ui.Click(page, "Salvar"), "OK")
            Assert.Equal("Joao", repo.GetProdutoRecebidoTable().Rows.Cast(Of DataRow)().Single()("Produtor"))
            ' The freight becomes one cash-flow row for the driver at 150, the typed value as it
            ' stands and not multiplied by the 20 sacks.
            Assert.Equal("Pedro=150", repo.GetFluxoCaixaTable().Rows.Cast(Of DataRow)().Select(Function(r) $"{r("Pessoa")}={r("Valor")}").Single())

            Ui.SelectRow(Ui.Find(Of DataGridView)(page, Function(g) True), "Produtor", "Joao")
            Ui.Answering(Sub() Ui.Click(page, "Excluir"), "Yes")
            Assert.Equal(0, repo.GetProdutoRecebidoTable().Rows.Count)
        End Using
    End Sub

    ' A client saved in Cadastros can be picked at once in Relatorios.
    <Fact>
    Public Sub RelatoriosListaOClienteRecemCadastrado()
        Dim repo = TestRepository.Create()
        Using form = Ui.ShowMainForm(repo)
            Dim clientes = Ui.OpenTab(form, "Cadastros", "Clientes")
            Ui.Field(clientes, "Nome").Text = "Cliente X"
            Ui.Click(clientes, "Salvar")

            ' Items are read as strings; the Relatorios combo must already hold the client saved
            ' moments before.
            Dim combo = DirectCast(Ui.Field(Ui.OpenTab(form, "Relatorios"), "Cliente"), ComboBox)

            Assert.Contains("Cliente X", combo.Items.Cast(Of String)())
        End Using
    End Sub

End Class
