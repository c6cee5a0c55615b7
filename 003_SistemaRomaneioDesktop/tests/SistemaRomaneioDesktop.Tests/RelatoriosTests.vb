' Reports of the Relatorios tab, the conta corrente report and the printable particular, each
' called the way MainForm calls it, over a repository on its own temp database.
Public Class RelatoriosTests

    ''' <summary>
    ''' The March 2024 period every report here gets; the reports print its start as 01/03/2024.
    ''' </summary>
    Private Shared ReadOnly Inicio As New Date(2024, 3, 1)
    Private Shared ReadOnly Fim As New Date(2024, 3, 31)

    ' One particular inside the period and one after it, same client and producer, told apart by
    ' lot and seller.
    Private Shared Function RepositorioComDoisPeriodos() As RomaneioRepository
        ' A remetente, producer and client are registered first, so each report has a header and
        ' names to print.
        Dim repo = TestRepository.Create()
        repo.SaveRemetente(New EmpresaInfo With {.Nome = "Remetente Teste"})
        repo.AddPessoa("Produtores", "Joao", "", "", "", "", 0D, 0D, "")
        repo.AddPessoa("Clientes", "Cliente X", "", "", "", "", 0D, 0D, "")
        AddParticular(repo, New Date(2024, 3, 10), "Vend Marco", "L-MAR")
        ' May falls outside the March period; its lot and seller must not appear in any report.
        AddParticular(repo, New Date(2024, 5, 10), "Vend Maio", "L-MAI")
        Return repo
    End Function

    ''' <summary>
    ''' Both particulars are Joao's, for Cliente X, 10 sacks of 50 kg at 100; only the date, seller
    ''' and lot differ.
    ''' </summary>
    Private Shared Sub AddParticular(repo As RomaneioRepository, data As Date, vendedor As String, lote As String)
        Dim id = repo.AddRomaneio(New RomaneioInfo With {.Data = data, .Comprador = "Cliente X", .Vendedor = vendedor, .Safra = "2024"})
        repo.AddParticularItem(New RomaneioItemInfo With {.RomaneioId = id, .Produtor = "Joao", .Lote = lote, .Quantidade = 10D, .PesoUnitarioKg = 50D, .ValorQuantidade = 100D})
    End Sub

    ''' <summary>
    ''' The Saldo produtor/vendedor report is checked by seller name, the other three by lot.
    ''' </summary>
    <Theory>
    <InlineData("Gerar personalizado", "L-MAR", "L-MAI")>
    <InlineData("Saldo produtor/vendedor", "Vend Marco", "Vend Maio")>
    <InlineData("Relatorio do cliente", "L-MAR", "L-MAI")>
    <InlineData("Relatorio do produtor", "L-MAR", "L-MAI")>
    Public Sub RelatorioDoPeriodoMostraSoOQueCaiNoPeriodo(botao As String, dentro As String, fora As String)
        Dim repo = RepositorioComDoisPeriodos()

        Dim texto As String
        Select Case botao
            Case "Gerar personalizado"
                ' The labels checked by default on the tab.
                Dim labels = {"Data", "Romaneio", "Cliente", "Vendedor", "Status", "Produtor", "Lote", "Variedade", "Classificacao", "Tipo sacaria", "Quantidade"}
                texto = repo.BuildCustomReport(labels.ToList(), "", Inicio, Fim)
            Case "Saldo produtor/vendedor"
                texto = repo.BuildSaldoProdutoresVendedorReport(Inicio, Fim)
            Case "Relatorio do cliente"
                texto = repo.BuildClientePeriodoReport("Cliente X", Inicio, Fim)
            Case Else
                texto = repo.BuildProdutorPeriodoReport("Joao", Inicio, Fim)
        End Select

        Assert.Contains("Remetente Teste", texto)
        Assert.Contains("01/03/2024", texto)
        Assert.Contains(dentro, texto)
        Assert.DoesNotContain(fora, texto)
    End Sub

    <Fact>
    Public Sub ContaCorrenteFiltraPorProdutorESafra()
        Dim repo = TestRepository.Create()
        ' Both romaneios are dated 2024 but belong to different safras, so the report's filter
        ' must go by safra and not by year.
        Dim safraVelha = repo.AddRomaneio(New RomaneioInfo With {.Data = New Date(2024, 3, 10), .Safra = "2023/24"})
        Dim safraNova = repo.AddRomaneio(New RomaneioInfo With {.Data = New Date(2024, 9, 10), .Safra = "2024/25"})
        ' Producer credits tied to a romaneio, as the particular credit rows are stored.
        Using connection As New Microsoft.Data.Sqlite.SqliteConnection($"Data Source={repo.DatabasePath}")
            connection.Open()
            ' All three rows share the date 2024-03-10, so only the romaneio in ReferenciaId tells
            ' the safras apart; Maria's row shares Joao's old romaneio and must drop out by
            ' producer.
            For Each credito In {Tuple.Create("Joao", "cred-velha", safraVelha), Tuple.Create("Joao", "cred-nova", safraNova), Tuple.Create("Maria", "cred-maria", safraVelha)}
                Using command = connection.CreateCommand()
                    command.CommandText = "
                        INSERT INTO FluxoCaixa (Data, Tipo, Categoria, Pessoa, Descricao, Valor, Observacoes, Origem, ReferenciaId, CriadoEm)
                        VALUES ('2024-03-10', 'Credito', 'Credito produtor', $pessoa, $descricao, 100, '', 'ParticularCreditoProdutor', $romaneioId, '');"
                    ' Microsoft.Data.Sqlite binds the $-named parameters, so names and ids go in
                    ' as values, not as SQL text.
                    command.Parameters.AddWithValue("$pessoa", credito.Item1)
                    command.Parameters.AddWithValue("$descricao", credito.Item2)
                    command.Parameters.AddWithValue("$romaneioId", credito.Item3)
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using

        ' The producer is asked for as "joao" while stored as "Joao", so the name match ignores
        ' case; the last two arguments are left Nothing.
        Dim texto = repo.BuildContaCorrenteProdutorReport("joao", "2023/24", Nothing, Nothing)

        Assert.Contains("cred-velha", texto)
        Assert.DoesNotContain("cred-nova", texto)
        Assert.DoesNotContain("cred-maria", texto)
    End Sub

    <Fact>
    Public Sub ParticularSalvoImprimeOsDoisItensEOsTotais()
        Dim repo = TestRepository.Create()
        repo.SaveRemetente(New EmpresaInfo With {.Nome = "Remetente Teste"})
        ' Joao carries a 2 % fundo rural; Maria is never registered as a producer.
        repo.AddPessoa("Produtores", "Joao", "", "", "", "", 0D, 2D, "")
        Dim id = repo.AddRomaneio(New RomaneioInfo With {.Data = New Date(2024, 3, 10)})
        repo.AddParticularItem(New RomaneioItemInfo With {.RomaneioId = id, .Produtor = "Joao", .Lote = "L1", .Classificacao = "Especial", .Quantidade = 10D, .PesoUnitarioKg = 50D, .ValorQuantidade = 100D})
        repo.AddParticularItem(New RomaneioItemInfo With {.RomaneioId = id, .Produtor = "Maria", .Lote = "L2", .Classificacao = "Comercial", .Quantidade = 5D, .PesoUnitarioKg = 50D, .ValorQuantidade = 90D})
        Dim info = repo.GetParticularInfo(id)
        info.Cliente = "Cliente X"
        info.ClienteCidade = "Curitiba"
        info.ClienteUf = "PR"
        info.ValorNotaFiscal = 1000D
        info.FundoRuralFlag = "Com fundo rural"
        info.ValorFrete = 2D
        repo.SaveParticularInfo(info, True, False)

        ' Read back after saving, so the report works on what the database kept and ClienteUf is
        ' checked after the round trip.
        Dim salvo = repo.GetParticularInfo(id)
        Dim texto = repo.BuildParticularReport(salvo, "Remetente Teste")

        Assert.Equal("PR", salvo.ClienteUf)
        Assert.Contains("Remetente Teste", texto)
        Assert.Contains("Cliente X", texto)
        ' Each item's Classificacao is printed after the word Batata.
        Assert.Contains("Batata Especial", texto)
        Assert.Contains("Batata Comercial", texto)
        Assert.Contains("Maria", texto)
        ' 15 sacks; goods 1450, rural fund 2% of Joao's share of the 1000 invoice (13,79), freight
        ' 2 per sack (30): 1450 - 13,79 + 30.
        Assert.Contains("15,00", texto)
        Assert.Contains("1.450,00", texto)
        ' Only Joao's share carries the fund: his goods are 10 × 100 = 1000 of the 1450, so his
        ' part of the invoice is 1000 × 1000/1450 = 689,66, and 2 % of that is 13,79; Maria's 5 ×
        ' 90 = 450 adds none.
        Assert.Contains("13,79", texto)
        Assert.Contains("1.466,21", texto)
    End Sub

    ' A receivable settled as Recebido counts as paid in the client's report, and its cents stay
    ' cents whatever the machine's culture.
    <Fact>
    Public Sub RelatorioDoClienteContaORecebidoComoPago()
        Dim repo = TestRepository.Create()
        ' Valor 5500,50, settled in full on the Inicio date inside the period, with status
        ' Recebido.
        repo.AddFluxoCaixa(Inicio, "Entrada", "Conta a receber", "Cliente X", "Venda 1", 5500.5D, Inicio, Inicio, "Recebido", "", 5500.5D, 0D, 5500.5D, "")

        Dim texto = repo.BuildClientePeriodoReport("Cliente X", Inicio, Fim)

        ' ValorLiquido, ValorPago and ValorPendente.
        Assert.Contains("R$ 5.500,50       R$ 5.500,50       R$ 0,00", texto)
    End Sub

End Class
