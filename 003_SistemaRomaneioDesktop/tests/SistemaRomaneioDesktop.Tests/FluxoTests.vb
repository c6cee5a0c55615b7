' The Fluxo caixa tab: new entries, editing a row the user picks, and deleting it.
<Collection("Janelas")>
Public Class FluxoTests

    Private Shared Function Lancamentos(repo As RomaneioRepository) As DataTable
        Return repo.GetFluxoCaixaTable()
    End Function

    Private Shared Sub Preencher(page As TabPage, pessoa As String, descricao As String, valor As Decimal)
        Ui.Field(page, "Cliente/fornecedor/produtor").Text = pessoa
        Ui.Field(page, "Descricao").Text = descricao
        DirectCast(Ui.Field(page, "Valor (R$)"), NumericUpDown).Value = valor
    End Sub

    ' The grids select their first row by themselves when bound; that row must not turn the next
    ' save into an update of it.
    <Fact>
    Public Sub NovoLancamentoNaoSobrescreveOQueJaExiste()
        Dim repo = TestRepository.Create()
        repo.AddFluxoCaixa(Date.Today, "Entrada", "Conta a receber", "Cliente X", "Venda 1", 5000D, Date.Today, Nothing, "Pendente", "", 5000D, 0D, 5000D, "")

        Using form = Ui.ShowMainForm(repo)
            Dim page = Ui.OpenTab(form, "Fluxo caixa")
            Preencher(page, "Cliente Y", "Venda 2", 2000D)
            Ui.Click(page, "Salvar lancamento")

            Dim rows = Lancamentos(repo).Rows.Cast(Of DataRow)().Select(Function(r) $"{r("Pessoa")}={r("Valor")}").OrderBy(Function(s) s)
            Assert.Equal({"Cliente X=5000", "Cliente Y=2000"}, rows)
        End Using
    End Sub

    ' A row picked in Recebimentos loads its client (the grid names it Vendedor), an edit keeps
    ' it, and after the row is deleted the next save is a new entry.
    <Fact>
    Public Sub EditaEExcluiALinhaEscolhida()
        Dim repo = TestRepository.Create()
        repo.AddFluxoCaixa(Date.Today, "Entrada", "Conta a receber", "Cliente X", "Venda 1", 5000D, Date.Today, Nothing, "Pendente", "", 5000D, 0D, 5000D, "")

        Using form = Ui.ShowMainForm(repo)
            Dim fluxo = Ui.OpenTab(form, "Fluxo caixa")
            Dim grid = Ui.Find(Of DataGridView)(Ui.OpenTab(fluxo, "Recebimentos"), Function(g) True)
            grid.Focus()
            Ui.SelectRow(grid, "Vendedor", "Cliente X")
            Assert.Equal("Cliente X", Ui.Field(fluxo, "Cliente/fornecedor/produtor").Text)

            DirectCast(Ui.Field(fluxo, "Valor (R$)"), NumericUpDown).Value = 2500D
            Ui.Click(fluxo, "Salvar lancamento")
            Dim editado = Lancamentos(repo).Rows(0)
            Assert.Equal({"Cliente X", "2500"}, {editado("Pessoa").ToString(), editado("Valor").ToString()})

            grid.Focus()
            Ui.SelectRow(grid, "Vendedor", "Cliente X")
            Ui.Answering(Sub() Ui.Click(fluxo, "Excluir lancamento"), "Yes")
            Assert.Equal(0, Lancamentos(repo).Rows.Count)
            Preencher(fluxo, "Cliente Y", "Venda 2", 100D)
            Ui.Click(fluxo, "Salvar lancamento")
            Assert.Equal("Cliente Y", Lancamentos(repo).Rows(0)("Pessoa"))
        End Using
    End Sub

End Class
