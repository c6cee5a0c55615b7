' Builds the text of the cash-flow, producer-account, romaneio and bag-washing reports by
' appending to a caller-owned StringBuilder. Most sections turn the optional date range into an
' SQL condition with BuildDateFilter, run SQLite queries through QueryTable and print each result
' with AppendTable as fixed-width columns. Many sections print a detail table, then a heading line
' and a totals query that reuses the same WHERE text, so the totals cover exactly the rows listed
' above them. Queries read FluxoCaixa, Romaneios with RomaneioItens, ParticularFundoRuralDescontos
' and ProdutoRecebido.
Imports System.Data
Imports Microsoft.Data.Sqlite

Partial Public Class RomaneioRepository

    ''' <summary>
    ''' One row per romaneio with goods, rural-fund discount and freight. Example: items of 10 sacks
    ''' at 50 and 5 at 60 give TotalMercadorias 800; a fund discount of 20 leaves 780; freight 2 per
    ''' sack over 15 sacks adds 30, so TotalGeral is 810. ValorNotaFiscal is shown but not part of
    ''' TotalGeral.
    ''' </summary>
    Private Sub AppendParticularesReport(sb As System.Text.StringBuilder, dataInicial As Date?, dataFinal As Date?)
        ' The same filter text goes into both queries, so the total block covers the same
        ' romaneios as the detail block.
        Dim dateFilter = BuildDateFilter("r.Data", dataInicial, dataFinal)

        ' The discounts are summed per romaneio in the fr subquery before the join, so each
        ' romaneio joins at most one fr row; item rows are not repeated, and fr.FundoRural is the
        ' same on every row of the r.Id group.
        AppendTable(sb, QueryTable($"
            SELECT r.Data,
                   r.Numero AS Romaneio,
                   r.Comprador AS Cliente,
                   r.Motorista,
                   r.Placa,
                   r.Transportadora,
                   r.PedidoNota,
                   COALESCE(SUM(i.Quantidade), 0) AS TotalSacos,
                   COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS TotalMercadorias,
                   COALESCE(fr.FundoRural, 0) AS FundoRural,
                   COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) - COALESCE(fr.FundoRural, 0) AS TotalMercadoriasLiquido,
                   r.ValorFrete AS FretePorSaco,
                   r.ValorFrete * COALESCE(SUM(i.Quantidade), 0) AS TotalFrete,
                   r.ValorNotaFiscal,
                   COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) - COALESCE(fr.FundoRural, 0) + (r.ValorFrete * COALESCE(SUM(i.Quantidade), 0)) AS TotalGeral
            FROM Romaneios r
            LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
            LEFT JOIN (
                SELECT RomaneioId, COALESCE(SUM(Valor), 0) AS FundoRural
                FROM ParticularFundoRuralDescontos
                GROUP BY RomaneioId
            ) fr ON fr.RomaneioId = r.Id
            WHERE {dateFilter}
            GROUP BY r.Id
            ORDER BY r.Data DESC, r.Numero DESC;"))

        sb.AppendLine()
        ' The totals query wraps the detail query as a subquery and sums its columns, so each
        ' total equals the sum of the listed rows; COUNT(1) counts romaneios, and an empty range
        ' gives 0 everywhere through COALESCE.
        sb.AppendLine("Total particulares")
        AppendTable(sb, QueryTable($"
            SELECT COUNT(1) AS Particulares,
                   COALESCE(SUM(TotalSacos), 0) AS TotalSacos,
                   COALESCE(SUM(TotalMercadorias), 0) AS TotalMercadorias,
                   COALESCE(SUM(FundoRural), 0) AS FundoRural,
                   COALESCE(SUM(TotalMercadoriasLiquido), 0) AS TotalMercadoriasLiquido,
                   COALESCE(SUM(FretePorSaco), 0) AS FretePorSaco,
                   COALESCE(SUM(TotalFrete), 0) AS TotalFrete,
                   COALESCE(SUM(ValorNotaFiscal), 0) AS ValorNotaFiscal,
                   COALESCE(SUM(TotalGeral), 0) AS TotalGeral
            FROM (
                SELECT r.Id,
                       COALESCE(SUM(i.Quantidade), 0) AS TotalSacos,
                       COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS TotalMercadorias,
                       COALESCE(fr.FundoRural, 0) AS FundoRural,
                       COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) - COALESCE(fr.FundoRural, 0) AS TotalMercadoriasLiquido,
                       r.ValorFrete AS FretePorSaco,
                       r.ValorFrete * COALESCE(SUM(i.Quantidade), 0) AS TotalFrete,
                       r.ValorNotaFiscal,
                       COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) - COALESCE(fr.FundoRural, 0) + (r.ValorFrete * COALESCE(SUM(i.Quantidade), 0)) AS TotalGeral
                FROM Romaneios r
                LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
                LEFT JOIN (
                    SELECT RomaneioId, COALESCE(SUM(Valor), 0) AS FundoRural
                    FROM ParticularFundoRuralDescontos
                    GROUP BY RomaneioId
                ) fr ON fr.RomaneioId = r.Id
                WHERE {dateFilter}
                GROUP BY r.Id
            ) base;"))
    End Sub

    ''' <summary>
    ''' Producer current-account report: balances from GetContaCorrenteProdutorResumoTable, then a
    ''' full statement, credits grouped by romaneio and debits grouped by category, all narrowed by
    ''' the producer/safra filter.
    ''' </summary>
    Private Sub AppendContaCorrenteProdutorReport(sb As System.Text.StringBuilder, produtor As String, safra As String, dataInicial As Date?, dataFinal As Date?)
        Dim dateFilter = BuildDateFilter("f.Data", dataInicial, dataFinal)
        ' This text is placed directly after the date condition with no AND of its own in the SQL,
        ' so it must be empty or begin with its own connective.
        Dim produtorFilter = BuildContaProdutorFilter(produtor, safra)

        sb.AppendLine("Saldos")
        ' The balance block receives only producer and safra, not the dates, so it is not narrowed
        ' to the chosen period.
        AppendTable(sb, GetContaCorrenteProdutorResumoTable(produtor, safra))

        sb.AppendLine()
        sb.AppendLine("Extrato completo")
        ' Operacao checks the credit category first, so a row that is both a credit and a
        ' withdrawal by Origem is shown as Credito. Movimento is signed: a credit of 1000 and a
        ' Retirada of 300 show +1000 and -300.
        AppendTable(sb, QueryTable($"
            SELECT f.Data, f.Pessoa AS Produtor, COALESCE(r.Numero, '') AS Romaneio, COALESCE(r.Safra, '') AS Safra,
                   CASE
                       WHEN f.Categoria = 'Credito produtor' THEN 'Credito'
                       WHEN f.Origem = 'SaqueCreditoProdutor' THEN 'Saque'
                       ELSE 'Debito'
                   END AS Operacao,
                   f.Categoria, f.Descricao,
                   CASE WHEN f.Categoria = 'Credito produtor' THEN f.Valor ELSE 0 END AS Credito,
                   CASE WHEN f.Categoria <> 'Credito produtor' THEN f.Valor ELSE 0 END AS Debito,
                   CASE WHEN f.Categoria = 'Credito produtor' THEN f.Valor ELSE -f.Valor END AS Movimento,
                   f.Status
            FROM FluxoCaixa f
            LEFT JOIN Romaneios r ON r.Id = f.ReferenciaId
            WHERE (f.Categoria = 'Credito produtor'
                OR f.Origem = 'SaqueCreditoProdutor'
                OR f.Categoria IN ('Prestacao produtor', 'Retirada produtor', 'Frete produtor', 'Classificacao produtor', 'Embalagens produtor', 'Adiantamento produtor', 'Beneficiamento produtor', 'Comissao produtor'))
              AND {dateFilter}
              {produtorFilter}
            ORDER BY f.Pessoa, f.Data, f.Id;"))

        sb.AppendLine()
        sb.AppendLine("Creditos por romaneio")
        ' LEFT JOIN keeps credits with no matching romaneio; they group under a NULL number and
        ' print as an empty Romaneio.
        AppendTable(sb, QueryTable($"
            SELECT COALESCE(r.Numero, '') AS Romaneio, COALESCE(r.Safra, '') AS Safra, f.Pessoa AS Produtor,
                   COALESCE(SUM(f.Valor), 0) AS Credito
            FROM FluxoCaixa f
            LEFT JOIN Romaneios r ON r.Id = f.ReferenciaId
            WHERE f.Categoria = 'Credito produtor'
              AND {dateFilter}
              {produtorFilter}
            GROUP BY r.Numero, r.Safra, f.Pessoa
            ORDER BY f.Pessoa, r.Safra, r.Numero;"))

        sb.AppendLine()
        sb.AppendLine("Debitos, retiradas e adiantamentos")
        ' The join to Romaneios is kept with the same aliases as the statement query, so the
        ' shared produtorFilter text applies the same way here.
        AppendTable(sb, QueryTable($"
            SELECT f.Pessoa AS Produtor, f.Categoria,
                   COALESCE(SUM(f.Valor), 0) AS Valor
            FROM FluxoCaixa f
            LEFT JOIN Romaneios r ON r.Id = f.ReferenciaId
            WHERE f.Categoria <> 'Credito produtor'
              AND (f.Origem = 'SaqueCreditoProdutor'
                   OR f.Categoria IN ('Prestacao produtor', 'Retirada produtor', 'Frete produtor', 'Classificacao produtor', 'Embalagens produtor', 'Adiantamento produtor', 'Beneficiamento produtor', 'Comissao produtor'))
              AND {dateFilter}
              {produtorFilter}
            GROUP BY f.Pessoa, f.Categoria
            ORDER BY f.Pessoa, f.Categoria;"))
    End Sub

    ''' <summary>
    ''' Receivables list: each entry is placed by its effective date once received, otherwise by due
    ''' date, falling back to Data.
    ''' </summary>
    Private Sub AppendFluxoRecebimentosReport(sb As System.Text.StringBuilder, dataInicial As Date?, dataFinal As Date?)
        ' TRIM(NULL) is NULL, so a received entry with a NULL or blank DataEfetiva falls to the
        ' ELSE branch and is dated by DataVencimento, or by Data when the due date is blank.
        Dim dateExpression = "CASE WHEN Status = 'Recebido' AND TRIM(DataEfetiva) <> '' THEN DataEfetiva ELSE COALESCE(NULLIF(DataVencimento, ''), Data) END"
        Dim dateFilter = BuildDateFilter(dateExpression, dataInicial, dataFinal)

        ' The same expression drives the filter and the sort, so rows appear in the order of the
        ' date that selected them.
        AppendTable(sb, QueryTable($"
            SELECT Id, Pessoa AS Cliente, Descricao, Valor, DataVencimento AS Vencimento,
                   DataEfetiva AS Recebimento, FormaPagamento, Status, Carga, Origem,
                   COALESCE(NULLIF(ReferenciaExibicao, ''), CAST(ReferenciaId AS TEXT)) AS ParticularId
            FROM FluxoCaixa
            WHERE Tipo = 'Entrada'
              AND {dateFilter}
            ORDER BY {dateExpression} ASC, Id DESC;"))

        sb.AppendLine()
        sb.AppendLine("Total recebimentos")
        ' TotalReceber is the sum of the other two except for rows whose Status is NULL, which
        ' match neither CASE branch.
        AppendTable(sb, QueryTable($"
            SELECT COALESCE(SUM(Valor), 0) AS TotalReceber,
                   COALESCE(SUM(CASE WHEN Status = 'Recebido' THEN Valor ELSE 0 END), 0) AS TotalRecebido,
                   COALESCE(SUM(CASE WHEN Status <> 'Recebido' THEN Valor ELSE 0 END), 0) AS TotalPendente
            FROM FluxoCaixa
            WHERE Tipo = 'Entrada'
              AND {dateFilter};"))
    End Sub

    ''' <summary>
    ''' Payables counterpart of the receivables report: Tipo 'Saida', status 'Pago', and the same
    ''' dating rule.
    ''' </summary>
    Private Sub AppendFluxoPagamentosReport(sb As System.Text.StringBuilder, dataInicial As Date?, dataFinal As Date?)
        Dim dateExpression = "CASE WHEN Status = 'Pago' AND TRIM(DataEfetiva) <> '' THEN DataEfetiva ELSE COALESCE(NULLIF(DataVencimento, ''), Data) END"
        Dim dateFilter = BuildDateFilter(dateExpression, dataInicial, dataFinal)

        ' 'Acerto financeiro' rows are left out here and listed by AppendFluxoAcertosReport.
        AppendTable(sb, QueryTable($"
            SELECT Id, Pessoa AS Fornecedor, Descricao, Valor, DataVencimento AS Vencimento,
                   DataEfetiva AS Pagamento, Status, Carga, Origem,
                   COALESCE(NULLIF(ReferenciaExibicao, ''), CAST(ReferenciaId AS TEXT)) AS ParticularId
            FROM FluxoCaixa
            WHERE Tipo = 'Saida'
              AND Categoria <> 'Acerto financeiro'
              AND {dateFilter}
            ORDER BY {dateExpression} ASC, Id DESC;"))

        sb.AppendLine()
        sb.AppendLine("Total pagamentos")
        AppendTable(sb, QueryTable($"
            SELECT COALESCE(SUM(Valor), 0) AS TotalPagar,
                   COALESCE(SUM(CASE WHEN Status = 'Pago' THEN Valor ELSE 0 END), 0) AS TotalPago,
                   COALESCE(SUM(CASE WHEN Status <> 'Pago' THEN Valor ELSE 0 END), 0) AS TotalPendente
            FROM FluxoCaixa
            WHERE Tipo = 'Saida'
              AND Categoria <> 'Acerto financeiro'
              AND {dateFilter};"))
    End Sub

    ''' <summary>
    ''' Settlement entries with gross, discount and net values; the filter uses DataVencimento
    ''' alone, while the sort falls back to Data when the due date is blank.
    ''' </summary>
    Private Sub AppendFluxoAcertosReport(sb As System.Text.StringBuilder, dataInicial As Date?, dataFinal As Date?)
        Dim dateFilter = BuildDateFilter("DataVencimento", dataInicial, dataFinal)

        AppendTable(sb, QueryTable($"
            SELECT Id, Pessoa AS CompradorCliente, Descricao, ValorBruto, Descontos,
                   ValorLiquido, DataVencimento AS Previsto, DataEfetiva AS Pago,
                   Status, Carga, Origem,
                   COALESCE(NULLIF(ReferenciaExibicao, ''), CAST(ReferenciaId AS TEXT)) AS ParticularId
            FROM FluxoCaixa
            WHERE Categoria = 'Acerto financeiro'
              AND {dateFilter}
            ORDER BY COALESCE(NULLIF(DataVencimento, ''), Data) ASC, Id DESC;"))

        sb.AppendLine()
        sb.AppendLine("Total acertos")
        ' Both 'Pago' and 'Recebido' count as finalized; every other non-NULL status is summed as
        ' pending.
        AppendTable(sb, QueryTable($"
            SELECT COALESCE(SUM(ValorBruto), 0) AS TotalBruto,
                   COALESCE(SUM(Descontos), 0) AS TotalDescontos,
                   COALESCE(SUM(ValorLiquido), 0) AS TotalLiquido,
                   COALESCE(SUM(CASE WHEN Status IN ('Pago', 'Recebido') THEN ValorLiquido ELSE 0 END), 0) AS TotalFinalizado,
                   COALESCE(SUM(CASE WHEN Status NOT IN ('Pago', 'Recebido') THEN ValorLiquido ELSE 0 END), 0) AS TotalPendente
            FROM FluxoCaixa
            WHERE Categoria = 'Acerto financeiro'
              AND {dateFilter};"))
    End Sub

    ''' <summary>
    ''' Per-day totals grouped by the Data column. Producer credits are shown apart and kept out of
    ''' Entradas and SaldoFinal. Example: 500 in, 200 out and 100 producer credit on one day give
    ''' SaldoFinal 300. Each row is that day's net, not a running balance.
    ''' </summary>
    Private Sub AppendFluxoDiarioReport(sb As System.Text.StringBuilder, dataInicial As Date?, dataFinal As Date?)
        Dim dateFilter = BuildDateFilter("Data", dataInicial, dataFinal)

        AppendTable(sb, QueryTable($"
            SELECT Data,
                   COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor ELSE 0 END), 0) AS Entradas,
                   COALESCE(SUM(CASE WHEN Tipo = 'Saida' THEN Valor ELSE 0 END), 0) AS Saidas,
                   COALESCE(SUM(CASE WHEN Categoria = 'Credito produtor' THEN Valor ELSE 0 END), 0) AS CreditoProdutor,
                   COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor WHEN Tipo = 'Saida' THEN -Valor ELSE 0 END), 0) AS SaldoFinal
            FROM FluxoCaixa
            WHERE {dateFilter}
            GROUP BY Data
            ORDER BY Data ASC;"))

        sb.AppendLine()
        sb.AppendLine("Total diario")
        AppendTable(sb, QueryTable($"
            SELECT COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor ELSE 0 END), 0) AS Entradas,
                   COALESCE(SUM(CASE WHEN Tipo = 'Saida' THEN Valor ELSE 0 END), 0) AS Saidas,
                   COALESCE(SUM(CASE WHEN Categoria = 'Credito produtor' THEN Valor ELSE 0 END), 0) AS CreditoProdutor,
                   COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor WHEN Tipo = 'Saida' THEN -Valor ELSE 0 END), 0) AS SaldoFinal
            FROM FluxoCaixa
            WHERE {dateFilter};"))
    End Sub

    ''' <summary>
    ''' Due-date alerts, listing finished entries and open ones that are overdue, due today or due
    ''' within seven days.
    ''' </summary>
    Private Sub AppendFluxoAlertasReport(sb As System.Text.StringBuilder, dataInicial As Date?, dataFinal As Date?)
        Dim dateFilter = BuildDateFilter("DataVencimento", dataInicial, dataFinal)

        ' DataVencimento is compared as text against date('now','localtime'), which returns
        ' YYYY-MM-DD, so the ordering only holds for due dates stored in that form. Finished
        ' status is tested first, so a paid entry past its due date shows as received.
        AppendTable(sb, QueryTable($"
            SELECT Id,
                   CASE
                       WHEN Status IN ('Recebido', 'Pago') THEN '✅ Recebido'
                       WHEN DataVencimento = date('now','localtime') THEN '🟡 Vence hoje'
                       WHEN DataVencimento < date('now','localtime') THEN '🔴 Vencido'
                       WHEN DataVencimento > date('now','localtime') AND DataVencimento <= date('now','localtime','+7 day') THEN '🟢 A vencer (até 7 dias)'
                       ELSE 'Sem alerta'
                   END AS Alerta,
                   Pessoa, Descricao, Valor, DataVencimento AS Vencimento, Status, Categoria
            FROM FluxoCaixa
            WHERE DataVencimento <> ''
              AND {dateFilter}
              AND (
                    Status IN ('Recebido', 'Pago')
                    OR DataVencimento <= date('now','localtime','+7 day')
                  )
            ORDER BY
                CASE
                    WHEN Status IN ('Recebido', 'Pago') THEN 4
                    WHEN DataVencimento < date('now','localtime') THEN 1
                    WHEN DataVencimento = date('now','localtime') THEN 2
                    ELSE 3
                END,
                DataVencimento ASC,
                Id DESC;"))
    End Sub

    ''' <summary>
    ''' Monthly receivables summary, using the same dating rule as AppendFluxoRecebimentosReport.
    ''' </summary>
    Private Sub AppendFluxoTotalReceberMesReport(sb As System.Text.StringBuilder, dataInicial As Date?, dataFinal As Date?)
        Dim dateExpression = "CASE WHEN Status = 'Recebido' AND TRIM(DataEfetiva) <> '' THEN DataEfetiva ELSE COALESCE(NULLIF(DataVencimento, ''), Data) END"
        Dim dateFilter = BuildDateFilter(dateExpression, dataInicial, dataFinal)

        ' Months are shown as MM/YYYY but grouped and sorted by YYYY-MM, because sorting the
        ' MM/YYYY text would put January of every year before February. An unparseable date gives
        ' a NULL month group.
        AppendTable(sb, QueryTable($"
            SELECT strftime('%m/%Y', {dateExpression}) AS Mes,
                   COALESCE(SUM(Valor), 0) AS TotalLancado,
                   COALESCE(SUM(CASE WHEN Status = 'Recebido' THEN Valor ELSE 0 END), 0) AS TotalRecebido,
                   COALESCE(SUM(CASE WHEN Status <> 'Recebido' THEN Valor ELSE 0 END), 0) AS TotalAReceber
            FROM FluxoCaixa
            WHERE Tipo = 'Entrada'
              AND {dateFilter}
            GROUP BY strftime('%Y-%m', {dateExpression}), strftime('%m/%Y', {dateExpression})
            ORDER BY strftime('%Y-%m', {dateExpression}) ASC;"))

        sb.AppendLine()
        sb.AppendLine("Total do periodo")
        AppendTable(sb, QueryTable($"
            SELECT COALESCE(SUM(Valor), 0) AS TotalLancado,
                   COALESCE(SUM(CASE WHEN Status = 'Recebido' THEN Valor ELSE 0 END), 0) AS TotalRecebido,
                   COALESCE(SUM(CASE WHEN Status <> 'Recebido' THEN Valor ELSE 0 END), 0) AS TotalAReceber
            FROM FluxoCaixa
            WHERE Tipo = 'Entrada'
              AND {dateFilter};"))
    End Sub

    ''' <summary>
    ''' Receivables per client, using the same dating rule; largest total first.
    ''' </summary>
    Private Sub AppendFluxoRecebimentosPorClienteReport(sb As System.Text.StringBuilder, dataInicial As Date?, dataFinal As Date?)
        Dim dateFilter = BuildDateFilter("CASE WHEN Status = 'Recebido' AND TRIM(DataEfetiva) <> '' THEN DataEfetiva ELSE COALESCE(NULLIF(DataVencimento, ''), Data) END", dataInicial, dataFinal)

        ' NULLIF turns an empty Pessoa into NULL, so blank and NULL names both group under 'Sem
        ' cliente'.
        AppendTable(sb, QueryTable($"
            SELECT COALESCE(NULLIF(Pessoa, ''), 'Sem cliente') AS Cliente,
                   COUNT(1) AS Lancamentos,
                   COALESCE(SUM(Valor), 0) AS TotalLancado,
                   COALESCE(SUM(CASE WHEN Status = 'Recebido' THEN Valor ELSE 0 END), 0) AS TotalRecebido,
                   COALESCE(SUM(CASE WHEN Status <> 'Recebido' THEN Valor ELSE 0 END), 0) AS TotalPendente
            FROM FluxoCaixa
            WHERE Tipo = 'Entrada'
              AND {dateFilter}
            GROUP BY COALESCE(NULLIF(Pessoa, ''), 'Sem cliente')
            ORDER BY TotalLancado DESC, Cliente ASC;"))
    End Sub

    ''' <summary>
    ''' Overdue receivables: entries with a due date before today that are not 'Recebido', further
    ''' limited to due dates inside the range.
    ''' </summary>
    Private Sub AppendFluxoInadimplenciaReport(sb As System.Text.StringBuilder, dataInicial As Date?, dataFinal As Date?)
        Dim dateFilter = BuildDateFilter("DataVencimento", dataInicial, dataFinal)

        ' DiasAtraso is the Julian-day difference cut to an integer; an entry due three days ago
        ' shows 3.
        AppendTable(sb, QueryTable($"
            SELECT Id,
                   COALESCE(NULLIF(Pessoa, ''), 'Sem cliente') AS Cliente,
                   Descricao,
                   Valor,
                   DataVencimento AS Vencimento,
                   CAST(julianday(date('now','localtime')) - julianday(DataVencimento) AS INTEGER) AS DiasAtraso,
                   Status,
                   Origem,
                   COALESCE(NULLIF(ReferenciaExibicao, ''), CAST(ReferenciaId AS TEXT)) AS ParticularId
            FROM FluxoCaixa
            WHERE Tipo = 'Entrada'
              AND DataVencimento <> ''
              AND DataVencimento < date('now','localtime')
              AND Status <> 'Recebido'
              AND {dateFilter}
            ORDER BY DataVencimento ASC, Id DESC;"))

        sb.AppendLine()
        sb.AppendLine("Resumo inadimplencia por cliente")
        ' Same WHERE as the detail list, so TitulosVencidos and ValorVencido per client add up to
        ' the rows above.
        AppendTable(sb, QueryTable($"
            SELECT COALESCE(NULLIF(Pessoa, ''), 'Sem cliente') AS Cliente,
                   COUNT(1) AS TitulosVencidos,
                   COALESCE(SUM(Valor), 0) AS ValorVencido
            FROM FluxoCaixa
            WHERE Tipo = 'Entrada'
              AND DataVencimento <> ''
              AND DataVencimento < date('now','localtime')
              AND Status <> 'Recebido'
              AND {dateFilter}
            GROUP BY COALESCE(NULLIF(Pessoa, ''), 'Sem cliente')
            ORDER BY ValorVencido DESC, Cliente ASC;"))
    End Sub

    ''' <summary>
    ''' Projected cash by due date over entries not yet received or paid; NOT IN with a NULL Status
    ''' is not true, so those rows are left out.
    ''' </summary>
    Private Sub AppendFluxoProjetadoReport(sb As System.Text.StringBuilder, dataInicial As Date?, dataFinal As Date?)
        Dim dateFilter = BuildDateFilter("DataVencimento", dataInicial, dataFinal)

        ' SaldoProjetado is each due date's own net of expected inflows minus outflows, with
        ' producer credits kept apart as in the daily report.
        AppendTable(sb, QueryTable($"
            SELECT DataVencimento AS Data,
                   COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor ELSE 0 END), 0) AS EntradasPrevistas,
                   COALESCE(SUM(CASE WHEN Tipo = 'Saida' THEN Valor ELSE 0 END), 0) AS SaidasPrevistas,
                   COALESCE(SUM(CASE WHEN Categoria = 'Credito produtor' THEN Valor ELSE 0 END), 0) AS CreditoProdutorPrevisto,
                   COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor WHEN Tipo = 'Saida' THEN -Valor ELSE 0 END), 0) AS SaldoProjetado
            FROM FluxoCaixa
            WHERE DataVencimento <> ''
              AND Status NOT IN ('Recebido', 'Pago')
              AND {dateFilter}
            GROUP BY DataVencimento
            ORDER BY DataVencimento ASC;"))

        sb.AppendLine()
        sb.AppendLine("Total projetado")
        AppendTable(sb, QueryTable($"
            SELECT COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor ELSE 0 END), 0) AS EntradasPrevistas,
                   COALESCE(SUM(CASE WHEN Tipo = 'Saida' THEN Valor ELSE 0 END), 0) AS SaidasPrevistas,
                   COALESCE(SUM(CASE WHEN Categoria = 'Credito produtor' THEN Valor ELSE 0 END), 0) AS CreditoProdutorPrevisto,
                   COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor WHEN Tipo = 'Saida' THEN -Valor ELSE 0 END), 0) AS SaldoProjetado
            FROM FluxoCaixa
            WHERE DataVencimento <> ''
              AND Status NOT IN ('Recebido', 'Pago')
              AND {dateFilter};"))
    End Sub

    ''' <summary>
    ''' Revenue from romaneio items grouped by one item column chosen by dimensao, filtered by the
    ''' romaneio date.
    ''' </summary>
    Private Sub AppendFluxoReceitaPorDimensaoReport(sb As System.Text.StringBuilder, dataInicial As Date?, dataFinal As Date?, dimensao As String)
        Dim dateFilter = BuildDateFilter("r.Data", dataInicial, dataFinal)
        Dim groupExpression As String
        Dim titulo As String

        ' Any value other than "Lavoura" or "Variedade", Nothing included, falls to the producer
        ' grouping. The column and title come only from these literals, so the text inserted into
        ' the SQL is fixed.
        Select Case dimensao
            Case "Lavoura"
                groupExpression = "i.Lote"
                titulo = "Lavoura"
            Case "Variedade"
                groupExpression = "i.Variedade"
                titulo = "Variedade"
            Case Else
                groupExpression = "i.Produtor"
                titulo = "Produtor"
        End Select

        ' 'Lavoura' groups by i.Lote. Blank values show as 'Sem lavoura', 'Sem variedade' or 'Sem
        ' produtor'. COUNT(DISTINCT r.Id) counts a romaneio in every group it has items in, so
        ' group counts can add up to more than the total. Example: 10 items of 30 kg at 50 give
        ' PesoKg 300 and Receita 500.
        AppendTable(sb, QueryTable($"
            SELECT COALESCE(NULLIF({groupExpression}, ''), 'Sem {titulo.ToLowerInvariant()}') AS {titulo},
                   COUNT(DISTINCT r.Id) AS Particulares,
                   COALESCE(SUM(i.Quantidade), 0) AS Quantidade,
                   COALESCE(SUM(i.Quantidade * i.PesoUnitarioKg), 0) AS PesoKg,
                   COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS Receita
            FROM RomaneioItens i
            INNER JOIN Romaneios r ON r.Id = i.RomaneioId
            WHERE {dateFilter}
            GROUP BY COALESCE(NULLIF({groupExpression}, ''), 'Sem {titulo.ToLowerInvariant()}')
            ORDER BY Receita DESC, {titulo} ASC;"))

        sb.AppendLine()
        sb.AppendLine("Total receita")
        ' INNER JOIN counts only romaneios that have items, unlike the LEFT JOIN reports above.
        AppendTable(sb, QueryTable($"
            SELECT COUNT(DISTINCT r.Id) AS Particulares,
                   COALESCE(SUM(i.Quantidade), 0) AS Quantidade,
                   COALESCE(SUM(i.Quantidade * i.PesoUnitarioKg), 0) AS PesoKg,
                   COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS Receita
            FROM RomaneioItens i
            INNER JOIN Romaneios r ON r.Id = i.RomaneioId
            WHERE {dateFilter};"))
    End Sub

    ''' <summary>
    ''' One text block per romaneio, newest Id first, each with its header lines, its item table and
    ''' an 80-dash separator.
    ''' </summary>
    Private Sub AppendRomaneioReport(sb As System.Text.StringBuilder, dataInicial As Date?, dataFinal As Date?)
        Dim dateFilter = BuildDateFilter("r.Data", dataInicial, dataFinal)
        ' LEFT JOIN keeps romaneios without items, which print zero totals and empty Produtores;
        ' GROUP_CONCAT(DISTINCT) lists each producer once, comma-separated.
        Dim table As DataTable = QueryTable($"
            SELECT r.Id, r.Numero, r.Data, GROUP_CONCAT(DISTINCT i.Produtor) AS Produtores,
                   r.Comprador AS Cliente, r.Vendedor, r.Status,
                   COALESCE(SUM(i.Quantidade), 0) AS Quantidade,
                   COALESCE(SUM(i.Quantidade * i.PesoUnitarioKg), 0) AS PesoTotalKg,
                   COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS ValorTotal
            FROM Romaneios r
            LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
            WHERE {dateFilter}
            GROUP BY r.Id
            ORDER BY r.Id DESC;")

        For Each row As DataRow In table.Rows
            sb.AppendLine($"Romaneio: {row("Numero")}  Data: {FormatReportTableValue("Data", row("Data"))}  Status: {row("Status")}")
            sb.AppendLine($"Cliente: {row("Cliente")}  Vendedor: {row("Vendedor")}  Produtores: {row("Produtores")}")
            sb.AppendLine($"Quantidade: {FormatReportTableValue("Quantidade", row("Quantidade"))}  Peso kg: {FormatReportTableValue("PesoTotalKg", row("PesoTotalKg"))}  Valor total: {FormatReportTableValue("ValorTotal", row("ValorTotal"))}")
            sb.AppendLine("Itens")
            ' The row Id from this query selects the romaneio whose items GetItensTable returns.
            AppendTable(sb, GetItensTable(Convert.ToInt32(row("Id"))))
            sb.AppendLine(New String("-"c, 80))
        Next
    End Sub

    ''' <summary>
    ''' Bag washing results per producer and lot, from the columns RegistrarCalculoMediaSacasPorBag
    ''' writes. The average is weighted like GetMediaSacasPorBagProdutoRecebido: 40 sacks from 10 bags
    ''' and 30 from 20 give 70 / 30. Bags still on hand are estimated at each row's latest average.
    ''' </summary>
    Private Sub AppendMediaPorSacoReport(sb As System.Text.StringBuilder, dataInicial As Date?, dataFinal As Date?)
        ' Rows are chosen by receipt date, and only rows with washed bags are counted, so unwashed
        ' receipts add nothing to BagsRestantes.
        Dim dateFilter = BuildDateFilter("DataRecebimento", dataInicial, dataFinal)

        AppendTable(sb, QueryTable($"
            SELECT Produtor, Lote,
                   COALESCE(SUM(BagsLavados), 0) AS BagsLavados,
                   COALESCE(SUM(SacosProduzidos), 0) AS SacosProduzidos,
                   COALESCE(SUM(SacosProduzidos) / NULLIF(SUM(BagsLavados), 0), 0) AS MediaSacasPorBag,
                   COALESCE(SUM(Quantidade), 0) AS BagsRestantes,
                   COALESCE(SUM(Quantidade * MediaSacasPorBag), 0) AS SacosEstimados
            FROM ProdutoRecebido
            WHERE BagsLavados > 0
              AND {dateFilter}
            GROUP BY Produtor, Lote
            ORDER BY Produtor, Lote;"))

        sb.AppendLine()
        sb.AppendLine("Total media por saco")
        AppendTable(sb, QueryTable($"
            SELECT COALESCE(SUM(BagsLavados), 0) AS BagsLavados,
                   COALESCE(SUM(SacosProduzidos), 0) AS SacosProduzidos,
                   COALESCE(SUM(SacosProduzidos) / NULLIF(SUM(BagsLavados), 0), 0) AS MediaSacasPorBag,
                   COALESCE(SUM(Quantidade), 0) AS BagsRestantes,
                   COALESCE(SUM(Quantidade * MediaSacasPorBag), 0) AS SacosEstimados
            FROM ProdutoRecebido
            WHERE BagsLavados > 0
              AND {dateFilter};"))
    End Sub

    ''' <summary>
    ''' Writes a header of column names padded to 18 characters, a dash rule at least 40 wide, then
    ''' one line per row; an empty table prints just the header and rule.
    ''' </summary>
    Private Shared Sub AppendTable(sb As System.Text.StringBuilder, table As DataTable)
        Dim column As DataColumn
        For Each column In table.Columns
            sb.Append(column.ColumnName.PadRight(18))
        Next
        sb.AppendLine()
        sb.AppendLine(New String("-"c, Math.Max(40, table.Columns.Count * 18)))

        Dim row As DataRow
        For Each row In table.Rows
            For Each column In table.Columns
                Dim value As String = FormatReportTableValue(column.ColumnName, row(column))
                ' Values are cut to 17 characters before padding to 18, so at least one space
                ' always separates columns; a 20-character value prints as its first 17. Column
                ' names are padded but never cut.
                If value.Length > 17 Then value = value.Substring(0, 17)
                sb.Append(value.PadRight(18))
            Next
            sb.AppendLine()
        Next
    End Sub

End Class
