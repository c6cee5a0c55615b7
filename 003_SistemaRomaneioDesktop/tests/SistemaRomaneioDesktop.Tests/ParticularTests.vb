' The acerto window of a particular emitido, opened with its button.
<Collection("Janelas")>
Public Class ParticularTests

    ' Before any edit, the acerto window shows the report of the saved particular, producer's
    ' fundo rural included.
    <Fact>
    Public Sub AcertoMostraOFundoRuralDoProdutor()
        Dim repo = TestRepository.Create()
        repo.AddPessoa("Produtores", "Joao", "", "", "", "", 0D, 1.5D, "")
        Dim id = repo.AddRomaneio(New RomaneioInfo With {.Data = Date.Today, .Comprador = "Cliente X"})
        repo.AddParticularItem(New RomaneioItemInfo With {.RomaneioId = id, .Produtor = "Joao", .Quantidade = 10D, .PesoUnitarioKg = 50D, .ValorQuantidade = 100D})
        Dim info = repo.GetParticularInfo(id)
        info.ValorNotaFiscal = 1000D
        info.FundoRuralFlag = "Com fundo rural"
        repo.SaveParticularInfo(info, False, True)
        Dim mostrado = ""
        Dim ler = New Action(Of Form)(
            Sub(dialog)
                mostrado = Ui.Find(Of RichTextBox)(dialog, Function(r) True).Text
                Ui.Click(dialog, "Cancelar")
            End Sub)

        Using form = Ui.ShowMainForm(repo)
            Dim page = Ui.OpenTab(form, "Particulares emitidos")
            Ui.SelectRow(Ui.Find(Of DataGridView)(page, Function(g) True), "ParticularId", id.ToString())

            Ui.Answering(Sub() Ui.Click(page, "Fazer acerto"), ler)

            Assert.Contains("Fundo rural: R$ 15,00", mostrado)
            Assert.Equal(repo.BuildParticularReport(id, ""), mostrado)
        End Using
    End Sub

End Class
