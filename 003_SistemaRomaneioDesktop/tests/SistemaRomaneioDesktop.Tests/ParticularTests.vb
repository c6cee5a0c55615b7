' The acerto window of a particular emitido, opened with its button.
<Collection("Janelas")>
Public Class ParticularTests

    ' Before any edit, the acerto window shows the report of the saved particular, producer's
    ' fundo rural included, and its item grid hides the Id, locks the totals and names its columns.
    <Fact>
    Public Sub AcertoMostraOFundoRuralDoProdutor()
        Dim repo = TestRepository.Create()
        ' Joao's fundo rural is 1.5: 10 sacks at 100 give goods of 1000, all of the 1000 invoice
        ' is his, so 1000 × 1,5 % = 15,00.
        repo.AddPessoa("Produtores", "Joao", "", "", "", "", 0D, 1.5D, "")
        Dim id = repo.AddRomaneio(New RomaneioInfo With {.Data = Date.Today, .Comprador = "Cliente X"})
        repo.AddParticularItem(New RomaneioItemInfo With {.RomaneioId = id, .Produtor = "Joao", .Quantidade = 10D, .PesoUnitarioKg = 50D, .ValorQuantidade = 100D})
        Dim info = repo.GetParticularInfo(id)
        info.ValorNotaFiscal = 1000D
        info.FundoRuralFlag = "Com fundo rural"
        repo.SaveParticularInfo(info, False, True)
        Dim mostrado = ""
        Dim colunas = ""
        ' Reads the acerto dialog's report text and item grid, then leaves with Cancelar so
        ' nothing is saved.
        Dim ler = New Action(Of Form)(
            Sub(dialog)
                mostrado = Ui.Find(Of RichTextBox)(dialog, Function(r) True).Text
                Dim itens = Ui.Find(Of DataGridView)(dialog, Function(g) True)
                ' Packs the Id column's visibility, the total column's lock and the value column's
                ' header into one string for a single assert.
                colunas = $"{itens.Columns("Id").Visible} {itens.Columns("ValorTotal").ReadOnly} {itens.Columns("ValorQuantidade").HeaderText}"
                Ui.Click(dialog, "Cancelar")
            End Sub)

        Using form = Ui.ShowMainForm(repo)
            Dim page = Ui.OpenTab(form, "Particulares emitidos")
            Ui.SelectRow(Ui.Find(Of DataGridView)(page, Function(g) True), "ParticularId", id.ToString())

            Ui.Answering(Sub() Ui.Click(page, "Fazer acerto"), ler)

            Assert.Contains("Fundo rural: R$ 15,00", mostrado)
            ' The dialog shows exactly the text BuildParticularReport builds for this particular.
            Assert.Equal(repo.BuildParticularReport(id, ""), mostrado)
            Assert.Equal("False True Valor unitario", colunas)
        End Using
    End Sub

    ' Finalizar acerto saves the edited items, enables Enviar fluxo and recalculates the fundo
    ' rural: invoice 5.000 split over Antonio 8.000 at 1,5 % and Bento 2.500 at 2 % gives
    ' 57,14 + 23,81.
    <Fact>
    Public Sub AcertoFinalizadoGravaOsItensERecalculaOFundoRural()
        Dim repo = TestRepository.Create()
        repo.AddPessoa("Produtores", "Antonio", "", "", "", "", 0D, 1.5D, "")
        repo.AddPessoa("Produtores", "Bento", "", "", "", "", 0D, 2D, "")
        Dim id = repo.AddRomaneio(New RomaneioInfo With {.Data = Date.Today, .Comprador = "Cliente X"})
        ' Antonio has 100 sacks at 80 = 8000; Bento starts at 60 × 50 = 3000 and the edit takes
        ' him to 50 × 50 = 2500, so the split is over 10500.
        repo.AddParticularItem(New RomaneioItemInfo With {.RomaneioId = id, .Produtor = "Antonio", .Quantidade = 100D, .PesoUnitarioKg = 50D, .ValorQuantidade = 80D})
        repo.AddParticularItem(New RomaneioItemInfo With {.RomaneioId = id, .Produtor = "Bento", .Quantidade = 60D, .PesoUnitarioKg = 50D, .ValorQuantidade = 50D})
        Dim info = repo.GetParticularInfo(id)
        info.ValorNotaFiscal = 5000D
        info.FundoRuralFlag = "Com fundo rural"
        repo.SaveParticularInfo(info, False, True)
        Dim menosBento = New Action(Of Form)(
            Sub(dialog)
                Dim itens = Ui.Find(Of DataGridView)(dialog, Function(g) True)
                ' Changes Bento's Quantidade from 60 to 50 in the grid before finishing, so the
                ' saved items differ from the stored ones.
                itens.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Produtor").Value) = "Bento").Cells("Quantidade").Value = 50D
                Ui.Click(dialog, "Finalizar acerto")
            End Sub)

        Using form = Ui.ShowMainForm(repo)
            Dim page = Ui.OpenTab(form, "Particulares emitidos")
            Dim grid = Ui.Find(Of DataGridView)(page, Function(g) True)
            Ui.SelectRow(grid, "ParticularId", id.ToString())

            ' Answers in order: the edit and Finalizar acerto on the dialog, then OK on the Acerto
            ' finalizado message.
            Dim vistas = Ui.Answering(Sub() Ui.Click(page, "Fazer acerto"), menosBento, "OK")

            Assert.Contains(vistas, Function(v) v.Contains("Acerto finalizado."))
            Dim emitido = Ui.SelectRow(grid, "ParticularId", id.ToString())
            Assert.Equal("Acerto feito", emitido("Status"))
            Assert.Equal("Enviar fluxo", grid.SelectedRows(0).Cells("EnviarFluxoCaixa").Value)
            ' Rows(1) is taken to be Bento's item, the second one added.
            Assert.Equal(50D, Convert.ToDecimal(repo.GetItensTable(id).Rows(1)("Quantidade")))
            ' Descontos is the sum of both funds: 5000 × 8000/10500 × 1,5 % = 57,14 and 5000 ×
            ' 2500/10500 × 2 % = 23,81, total 80,95.
            Assert.Equal(80.95D, Math.Round(Convert.ToDecimal(emitido("Descontos")), 2))
            Dim creditos = repo.GetPessoasTable("Produtores").Rows.Cast(Of DataRow)().OrderBy(Function(r) r("Nome")).Select(Function(r) Math.Round(Convert.ToDecimal(r("Credito")), 2))
            ' Ordered by name, Antonio then Bento; each fund is drawn from that producer's credit,
            ' so both credits go negative.
            Assert.Equal({-57.14D, -23.81D}, creditos)
        End Using
    End Sub

End Class
