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

    ' A credit typed on the producer's cadastro stays through a later cash-flow change, as a
    ' credit the Credito sub-tab lists for withdrawal.
    <Fact>
    Public Sub CreditoDoCadastroFicaAposOutroLancamento()
        Dim repo = TestRepository.Create()
        repo.AddPessoa("Produtores", "Joao", "", "", "", "", 1000D, 0D, "")
        repo.AddFluxoCaixa(Date.Today, "Entrada", "Conta a receber", "Cliente X", "Venda 1", 500D, Date.Today, Nothing, "Pendente", "", 500D, 0D, 500D, "")

        Assert.Equal(1000D, Convert.ToDecimal(repo.GetPessoasTable("Produtores").Rows(0)("Credito")))
        Assert.Equal("Joao=1000", repo.GetCreditosProdutorTable().Rows.Cast(Of DataRow)().Select(Function(r) $"{r("Produtor")}={r("SaldoCredito")}").Single())
    End Sub

    ' A row settled from its sub-tab keeps the date, category, load and notes it was stored with.
    <Theory>
    <InlineData("Recebimentos", "Entrada", "Conta a receber", "Recebido")>
    <InlineData("Pagamentos", "Saida", "Adiantamento produtor", "Pago")>
    Public Sub QuitarPelaSubAbaMantemOQueNaoMudou(aba As String, tipo As String, categoria As String, quitacao As String)
        Dim repo = TestRepository.Create()
        repo.AddPessoa("Produtores", "Joao", "", "", "", "", 0D, 0D, "")
        Dim data = Date.Today.AddDays(-5)
        repo.AddFluxoCaixa(data, tipo, categoria, "Joao", "Lancamento", 300D, Date.Today, Nothing, "Pendente", "C-01", 300D, 0D, 300D, "Obs 1")

        Using form = Ui.ShowMainForm(repo)
            Dim fluxo = Ui.OpenTab(form, "Fluxo caixa")
            Dim grid = Ui.Find(Of DataGridView)(Ui.OpenTab(fluxo, aba), Function(g) True)
            grid.Focus()
            Ui.SelectRow(grid, "Descricao", "Lancamento")
            Ui.Find(Of CheckBox)(fluxo, Function(c) c.Text = quitacao).Checked = True
            Ui.Click(fluxo, "Salvar lancamento")

            Dim salvo = Lancamentos(repo).Rows(0)
            Assert.Equal({data.ToString("yyyy-MM-dd"), tipo, categoria, "C-01", "Obs 1", quitacao},
                         {"Data", "Tipo", "Categoria", "Carga", "Observacoes", "Status"}.Select(Function(c) salvo(c).ToString()))
            ' An advance still draws on the producer's credit.
            Assert.Equal(If(tipo = "Saida", -300D, 0D), Convert.ToDecimal(repo.GetPessoasTable("Produtores").Rows(0)("Credito")))
        End Using
    End Sub

    ' Excluir lancamento deletes the entry picked last, whatever other grid holds a selection.
    <Fact>
    Public Sub ExcluiOLancamentoEscolhidoPorUltimo()
        Dim repo = TestRepository.Create()
        repo.AddFluxoCaixa(Date.Today, "Entrada", "Conta a receber", "Cliente X", "Venda A", 100D, Date.Today, Nothing, "Pendente", "", 100D, 0D, 100D, "")
        repo.AddFluxoCaixa(Date.Today, "Saida", "Conta a pagar", "Fornecedor Y", "Compra B", 200D, Date.Today, Nothing, "Pendente", "", 200D, 0D, 200D, "")

        Using form = Ui.ShowMainForm(repo)
            Dim fluxo = Ui.OpenTab(form, "Fluxo caixa")
            For Each escolha In {Tuple.Create("Todos", "Venda A"), Tuple.Create("Pagamentos", "Compra B")}
                Dim grid = Ui.Find(Of DataGridView)(Ui.OpenTab(fluxo, escolha.Item1), Function(g) True)
                grid.Focus()
                Ui.SelectRow(grid, "Descricao", escolha.Item2)
            Next
            Ui.Answering(Sub() Ui.Click(fluxo, "Excluir lancamento"), "Yes")

            Assert.Equal("Venda A", Lancamentos(repo).Rows.Cast(Of DataRow)().Single()("Descricao"))
        End Using
    End Sub

End Class
