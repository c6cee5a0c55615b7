' Builds the report tables, stock figures and master-data writes for a SQLite store of romaneios,
' cash flow (FluxoCaixa) and received product (ProdutoRecebido). Several methods pass one fixed
' SQL text to QueryTable and return its DataTable, while the scalar helpers open their own
' connection per call and read a single aggregate with ExecuteScalar. Cash-flow figures repeat one
' rule throughout: entries of category 'Credito produtor' never count as income, and only outflows
' with Status 'Pago' reduce a balance. RegistrarCalculoMediaSacasPorBag is the one multi-step
' write: it spreads washed bags over a producer's lots oldest first inside a transaction and
' commits only when every bag is placed. The remaining methods list active names and upsert
' people, products and senders keyed by Nome.
Imports Microsoft.Data.Sqlite

Partial Public Class RomaneioRepository
    ''' <summary>
    ''' Lists every romaneio with a non-blank Numero as a particular to be settled, with its item
    ''' totals, its fundo rural discount and the matching cash-flow entry whose Origem is
    ''' 'ParticularProdutos'.
    ''' </summary>
    Public Function GetParticularesEmitidosAcertoTable() As DataTable
        ' The fundo rural rows are grouped per RomaneioId before the join, so each romaneio meets
        ' one discount total. For example, items of 10 sacos at 100 and 5 at 120 give ValorBruto
        ' 1600, and a discount of 24 gives ValorLiquido 1576. Previsto falls back to the romaneio
        ' date when the cash entry has no due date. The status 'Enviado fluxo caixa' is shown as
        ' 'Fluxo enviado'; otherwise the romaneio status is used, then the cash-flow status, then
        ' 'Acerto'.
        Return QueryTable("
            SELECT r.Id AS Id,
                   r.Id AS ParticularId,
                   r.Numero AS Particular,
                   r.Data,
                   r.Comprador AS Cliente,
                   r.Vendedor,
                   r.Motorista,
                   r.Placa,
                   r.Numero AS Carga,
                   COALESCE(SUM(i.Quantidade), 0) AS Sacos,
                   COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS ValorBruto,
                   COALESCE(fr.FundoRural, 0) AS Descontos,
                   COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) - COALESCE(fr.FundoRural, 0) AS ValorLiquido,
                   COALESCE(NULLIF(fp.DataVencimento, ''), r.Data) AS Previsto,
                   COALESCE(fp.DataEfetiva, '') AS Pago,
                   COALESCE(fp.FormaPagamento, '') AS FormaPagamento,
                   CASE
                       WHEN r.Status = 'Enviado fluxo caixa' THEN 'Fluxo enviado'
                       ELSE COALESCE(NULLIF(r.Status, ''), NULLIF(fp.Status, ''), 'Acerto')
                   END AS Status,
                   'Particular' AS Origem,
                   r.Id AS ReferenciaId
            FROM Romaneios r
            LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
            LEFT JOIN (
                SELECT RomaneioId, COALESCE(SUM(Valor), 0) AS FundoRural
                FROM ParticularFundoRuralDescontos
                GROUP BY RomaneioId
            ) fr ON fr.RomaneioId = r.Id
            LEFT JOIN FluxoCaixa fp ON fp.Origem = 'ParticularProdutos' AND fp.ReferenciaId = r.Id
            WHERE TRIM(r.Numero) <> ''
            GROUP BY r.Id
            ORDER BY r.Data DESC, r.Id DESC;")
    End Function

    ''' <summary>
    ''' Gives one row per cash-flow date. Saidas counts every outflow, paid or not, while SaldoFinal
    ''' subtracts only paid ones. A day with an entrada of 500, a pending saida of 200 and a paid
    ''' saida of 100 shows Entradas 500, Saidas 300 and SaldoFinal 400. The balance covers that day
    ''' only and is not carried over from earlier days.
    ''' </summary>
    Public Function GetFluxoDiarioTable() As DataTable
        Return QueryTable("
            SELECT Data,
                   COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor ELSE 0 END), 0) AS Entradas,
                   COALESCE(SUM(CASE WHEN Tipo = 'Saida' THEN Valor ELSE 0 END), 0) AS Saidas,
                   COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor WHEN Tipo = 'Saida' AND Status = 'Pago' THEN -Valor ELSE 0 END), 0) AS SaldoFinal
            FROM FluxoCaixa
            GROUP BY Data
            ORDER BY Data DESC;")
    End Function

    ''' <summary>
    ''' Returns indicator/value pairs, one row per UNION ALL branch, in a fixed order. 'Saldo atual'
    ''' is non-credit entradas minus paid saidas, and 'Saldo vendedor' also subtracts the summed
    ''' Produtores.Credito. With entradas 1000, paid saidas 300 and producer credit 200, the two
    ''' rows are 700 and 500.
    ''' </summary>
    Public Function GetFluxoDashboardTable() As DataTable
        ' Due dates are compared as text against date('now','localtime'), which orders correctly
        ' only for 'YYYY-MM-DD' values. 'Contas vencidas' excludes blank DataVencimento
        ' explicitly, because '' sorts before every date string. It also ignores Tipo, so overdue
        ' entradas and saidas add together. The month rows use DataEfetiva and fall back to Data
        ' when it is blank.
        Return QueryTable("
            SELECT 'Saldo atual' AS Indicador,
                   COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor ELSE 0 END), 0) -
                   COALESCE(SUM(CASE WHEN Tipo = 'Saida' AND Status = 'Pago' THEN Valor ELSE 0 END), 0) AS Valor
            FROM FluxoCaixa
            UNION ALL
            SELECT 'Saldo vendedor',
                   (COALESCE((SELECT SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor ELSE 0 END) FROM FluxoCaixa), 0) -
                    COALESCE((SELECT SUM(CASE WHEN Tipo = 'Saida' AND Status = 'Pago' THEN Valor ELSE 0 END) FROM FluxoCaixa), 0) -
                    COALESCE((SELECT SUM(Credito) FROM Produtores), 0))
            UNION ALL
            SELECT 'Entradas', COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor ELSE 0 END), 0) FROM FluxoCaixa
            UNION ALL
            SELECT 'Saidas pagas', COALESCE(SUM(CASE WHEN Tipo = 'Saida' AND Status = 'Pago' THEN Valor ELSE 0 END), 0) FROM FluxoCaixa
            UNION ALL
            SELECT 'Saidas pendentes', COALESCE(SUM(CASE WHEN Tipo = 'Saida' AND Status <> 'Pago' THEN Valor ELSE 0 END), 0) FROM FluxoCaixa
            UNION ALL
            SELECT 'Credito produtor', COALESCE(SUM(Credito), 0) FROM Produtores
            UNION ALL
            SELECT 'Receber hoje', COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' AND DataVencimento = date('now','localtime') AND Status <> 'Recebido' THEN Valor ELSE 0 END), 0) FROM FluxoCaixa
            UNION ALL
            SELECT 'Pagar hoje', COALESCE(SUM(CASE WHEN Tipo = 'Saida' AND DataVencimento = date('now','localtime') AND Status <> 'Pago' THEN Valor ELSE 0 END), 0) FROM FluxoCaixa
            UNION ALL
            SELECT 'Recebido no mes', COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' AND Status = 'Recebido' AND strftime('%Y-%m', COALESCE(NULLIF(DataEfetiva, ''), Data)) = strftime('%Y-%m', date('now','localtime')) THEN Valor ELSE 0 END), 0) FROM FluxoCaixa
            UNION ALL
            SELECT 'Pago no mes', COALESCE(SUM(CASE WHEN Tipo = 'Saida' AND Status = 'Pago' AND strftime('%Y-%m', COALESCE(NULLIF(DataEfetiva, ''), Data)) = strftime('%Y-%m', date('now','localtime')) THEN Valor ELSE 0 END), 0) FROM FluxoCaixa
            UNION ALL
            SELECT 'Contas vencidas', COALESCE(SUM(CASE WHEN DataVencimento <> '' AND DataVencimento < date('now','localtime') AND Status NOT IN ('Recebido', 'Pago') THEN Valor ELSE 0 END), 0) FROM FluxoCaixa
            UNION ALL
            SELECT 'Acertos pendentes', COALESCE(SUM(CASE WHEN Status = 'Acerto' THEN ValorLiquido ELSE 0 END), 0) FROM FluxoCaixa;")
    End Function

    ''' <summary>
    ''' Keeps only rows with a due date that are already settled or fall due within the next seven
    ''' days, overdue ones included. Each row gets an emoji label. Rows are sorted overdue first,
    ''' then due today, then upcoming, then settled. Within each group they run by due date, with
    ''' the newest Id first on ties.
    ''' </summary>
    Public Function GetFluxoAlertasTable() As DataTable
        Return QueryTable("
            SELECT Id,
                   CASE
                       WHEN Status IN ('Recebido', 'Pago') THEN '✅ Recebido'
                       WHEN DataVencimento = date('now','localtime') THEN '🟡 Vence hoje'
                       WHEN DataVencimento < date('now','localtime') THEN '🔴 Vencido'
                       WHEN DataVencimento > date('now','localtime') AND DataVencimento <= date('now','localtime','+7 day') THEN '🟢 A vencer (até 7 dias)'
                       ELSE 'Sem alerta'
                   END AS Alerta,
                   Pessoa, Descricao, Valor, DataVencimento AS Vencimento, Status, Categoria,
                   Data, Tipo, Carga, DataEfetiva, FormaPagamento, ValorBruto, Descontos, Observacoes
            FROM FluxoCaixa
            WHERE DataVencimento <> ''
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
                Id DESC;")
    End Function

    ''' <summary>
    ''' Passes Nothing for both bounds to the ranged overload.
    ''' </summary>
    Public Function GetFluxoCaixaResumoTable() As DataTable
        Return GetFluxoCaixaResumoTable(Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Sums the cash flow for the rows whose Data passes the range filter built from the two
    ''' optional bounds.
    ''' </summary>
    Public Function GetFluxoCaixaResumoTable(dataInicial As Date?, dataFinal As Date?) As DataTable
        ' The fragment is concatenated directly after WHERE, so it must be a complete SQL
        ' condition on its own.
        Dim whereFluxo = BuildDateFilter("Data", dataInicial, dataFinal)

        ' ValorSaidas counts all outflows, while Saldo subtracts only paid ones.
        ' ValorCreditoProdutor ignores Tipo. SaldoVendedor subtracts the total Produtores.Credito,
        ' which the date range does not restrict. For example, entradas 800, paid saidas 200,
        ' pending saidas 50 and producer credit 100 give ValorSaidas 250, Saldo 600 and
        ' SaldoVendedor 500.
        Return QueryTable("
            SELECT COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor ELSE 0 END), 0) AS ValorEntradas,
                   COALESCE(SUM(CASE WHEN Tipo = 'Saida' THEN Valor ELSE 0 END), 0) AS ValorSaidas,
                   COALESCE(SUM(CASE WHEN Tipo = 'Saida' AND Status = 'Pago' THEN Valor ELSE 0 END), 0) AS ValorSaidasPagas,
                   COALESCE(SUM(CASE WHEN Tipo = 'Saida' AND Status <> 'Pago' THEN Valor ELSE 0 END), 0) AS ValorSaidasPendentes,
                   COALESCE(SUM(CASE WHEN Categoria = 'Credito produtor' THEN Valor ELSE 0 END), 0) AS ValorCreditoProdutor,
                   COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor WHEN Tipo = 'Saida' AND Status = 'Pago' THEN -Valor ELSE 0 END), 0) AS Saldo,
                   COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor WHEN Tipo = 'Saida' AND Status = 'Pago' THEN -Valor ELSE 0 END), 0) -
                   COALESCE((SELECT SUM(Credito) FROM Produtores), 0) AS SaldoVendedor
            FROM FluxoCaixa
            WHERE " & whereFluxo & ";")
    End Function

    ''' <summary>
    ''' Builds picker rows as 'Numero - Data - Comprador - Status', newest Id first, for every
    ''' romaneio including those with blank Numero. A blank buyer is shown as '(sem cliente)'.
    ''' Because SQLite's || yields NULL when any operand is NULL, a NULL column makes the whole
    ''' Descricao NULL.
    ''' </summary>
    Public Function GetParticularesParaAcertoTable() As DataTable
        Return QueryTable("
            SELECT r.Id,
                   r.Numero || ' - ' || r.Data || ' - ' ||
                   CASE WHEN TRIM(r.Comprador) = '' THEN '(sem cliente)' ELSE r.Comprador END ||
                   ' - ' || r.Status AS Descricao
            FROM Romaneios r
            ORDER BY r.Id DESC;")
    End Function

    ''' <summary>
    ''' Returns received product with its remaining stock expressed in the lot's own unit.
    ''' </summary>
    Public Function GetProdutoRecebidoTable() As DataTable
        ' Disponivel divides SaldoKg by the unit: kilograms for 'Granel kg', /1000 for
        ' 'Toneladas', otherwise the per-unit weight, and 0 when that weight is not positive. A
        ' Bag lot of 1000 kg per unit with SaldoKg 2500 shows 2.5. SaidaKg is what has left the
        ' lot, and Sacas25Saidas is that amount in 25 kg sacks. EstimativaSacosRestantes
        ' multiplies the remaining bag count by the recorded average, so 4 bags at 20 gives 80.
        Return QueryTable("
            SELECT Id, DataRecebimento, Produtor, Lote, TipoUnidade, Quantidade AS BagsRestantes, PesoUnitarioKg,
                   Motorista, Veiculo, ValorFreteRoca, ValorSacaProdutor,
                   QuantidadeKg, SaldoKg,
                   CASE
                       WHEN TipoUnidade = 'Granel kg' THEN SaldoKg
                       WHEN TipoUnidade = 'Toneladas' THEN SaldoKg / 1000.0
                       WHEN PesoUnitarioKg > 0 THEN SaldoKg / PesoUnitarioKg
                       ELSE 0
                   END AS Disponivel,
                   QuantidadeKg - SaldoKg AS SaidaKg,
                   (QuantidadeKg - SaldoKg) / 25.0 AS Sacas25Saidas,
                   BagsLavados, SacosProduzidos, MediaSacasPorBag,
                   Quantidade * MediaSacasPorBag AS EstimativaSacosRestantes,
                   CriadoEm
            FROM ProdutoRecebido
            ORDER BY DataRecebimento DESC, Id DESC;")
    End Function

    ''' <summary>
    ''' Totals SaldoKg over every received lot; COALESCE turns an empty table into 0.
    ''' </summary>
    Public Function GetEstoqueDisponivelKg() As Decimal
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "SELECT COALESCE(SUM(SaldoKg), 0) FROM ProdutoRecebido;"
                ' Convert.ToDecimal accepts whichever numeric type SQLite hands back for the
                ' aggregate, integer or real.
                Return Convert.ToDecimal(command.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Same total restricted to one producer and lot, matched with plain = rather than the LOWER
    ''' comparison used by the bag methods below.
    ''' </summary>
    Public Function GetEstoqueDisponivelKg(produtor As String, lote As String) As Decimal
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "
                    SELECT COALESCE(SUM(SaldoKg), 0)
                    FROM ProdutoRecebido
                    WHERE Produtor = $produtor
                      AND Lote = $lote;"
                ' Nothing becomes an empty string and surrounding spaces are removed, so only
                ' stored values without padding can match.
                command.Parameters.AddWithValue("$produtor", (If(produtor, "")).Trim())
                command.Parameters.AddWithValue("$lote", (If(lote, "")).Trim())
                Return Convert.ToDecimal(command.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Averages 50 kg sacks that have left per bag, across all Bag lots. This is the total of
    ''' (QuantidadeKg - SaldoKg)/50 divided by the total Quantidade. For example, 3000 kg gone over
    ''' 10 bags gives 60 sacks / 10 = 6. The divisor is the current bag count, which
    ''' RegistrarCalculoMediaSacasPorBag lowers as bags are washed. NULLIF keeps a zero bag count
    ''' from dividing and yields 0.
    ''' </summary>
    Public Function GetMediaSacas50SaidasPorBag() As Decimal
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "
                    SELECT COALESCE(SUM((QuantidadeKg - SaldoKg) / 50.0) / NULLIF(SUM(Quantidade), 0), 0)
                    FROM ProdutoRecebido
                    WHERE TipoUnidade = 'Bag';"
                Return Convert.ToDecimal(command.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Averages sacks produced per washed bag as a ratio of totals, so lots weigh in by bag count
    ''' rather than by their stored MediaSacasPorBag. For example, 100 sacks over 5 washed bags
    ''' gives 20.
    ''' </summary>
    Public Function GetMediaSacasPorBagProdutoRecebido(Optional produtor As String = "", Optional lote As String = "") As Decimal
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                ' The fixed first condition keeps the WHERE clause non-empty when neither optional
                ' filter is given.
                Dim filters As New List(Of String) From {"BagsLavados > 0"}
                ' A blank argument adds no filter at all, so it means 'any producer' rather than
                ' 'empty producer'. The parameter is added only together with its condition.
                If Not String.IsNullOrWhiteSpace(produtor) Then
                    filters.Add("LOWER(Produtor) = LOWER($produtor)")
                    command.Parameters.AddWithValue("$produtor", produtor.Trim())
                End If
                If Not String.IsNullOrWhiteSpace(lote) Then
                    filters.Add("LOWER(Lote) = LOWER($lote)")
                    command.Parameters.AddWithValue("$lote", lote.Trim())
                End If

                ' Only fixed condition text is joined into the SQL; the filter values travel as
                ' parameters.
                command.CommandText = "
                    SELECT COALESCE(SUM(SacosProduzidos) / NULLIF(SUM(BagsLavados), 0), 0)
                    FROM ProdutoRecebido
                    WHERE " & String.Join(" AND ", filters) & ";"
                Return Convert.ToDecimal(command.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Counts remaining bags for Bag lots, with the same optional case-insensitive producer and lot
    ''' filters as the average above.
    ''' </summary>
    Public Function GetBagsRestantesProdutoRecebido(Optional produtor As String = "", Optional lote As String = "") As Decimal
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                Dim filters As New List(Of String) From {"TipoUnidade = 'Bag'"}
                If Not String.IsNullOrWhiteSpace(produtor) Then
                    filters.Add("LOWER(Produtor) = LOWER($produtor)")
                    command.Parameters.AddWithValue("$produtor", produtor.Trim())
                End If
                If Not String.IsNullOrWhiteSpace(lote) Then
                    filters.Add("LOWER(Lote) = LOWER($lote)")
                    command.Parameters.AddWithValue("$lote", lote.Trim())
                End If

                command.CommandText = "
                    SELECT COALESCE(SUM(Quantidade), 0)
                    FROM ProdutoRecebido
                    WHERE " & String.Join(" AND ", filters) & ";"
                Return Convert.ToDecimal(command.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Records a washing run: the washed bags are taken from the producer's Bag lots oldest first,
    ''' and each lot is credited with its share of the sacks produced at one common average.
    ''' </summary>
    Public Sub RegistrarCalculoMediaSacasPorBag(produtor As String, lote As String, bagsLavados As Decimal, sacosProduzidos As Decimal)
        Dim produtorNormalizado = (If(produtor, "")).Trim()
        Dim loteNormalizado = (If(lote, "")).Trim()
        ' Nothing and whitespace are both rejected before any database work starts.
        If String.IsNullOrWhiteSpace(produtorNormalizado) OrElse String.IsNullOrWhiteSpace(loteNormalizado) Then
            Throw New InvalidOperationException("Informe produtor e lote para gravar a media no produto recebido.")
        End If
        ' Both counts must be positive; this also keeps the division below away from zero.
        If bagsLavados <= 0 OrElse sacosProduzidos <= 0 Then
            Throw New InvalidOperationException("Informe bags lavados e sacos produzidos.")
        End If

        Using connection = OpenConnection()
            ' Every update runs inside this transaction. An exception before Commit leaves it
            ' uncommitted, and disposing it then discards the lot changes already made.
            Using transaction = connection.BeginTransaction()
                Dim bagsRestantesParaLavar = bagsLavados
                ' One average is applied to every lot touched. For example, 30 sacks from 12 bags
                ' gives 2.5 sacks per bag.
                Dim mediaAplicada = sacosProduzidos / bagsLavados
                Using selectCommand = connection.CreateCommand()
                    ' Microsoft.Data.Sqlite requires each command on a connection with an open
                    ' transaction to be assigned to that transaction.
                    selectCommand.Transaction = transaction
                    ' Lots are read oldest DataRecebimento first with Id as tie-break, which sets
                    ' the order in which bags are consumed. Lots with no bags left are skipped.
                    selectCommand.CommandText = "
                        SELECT Id, Quantidade, PesoUnitarioKg, SaldoKg, QuantidadeKg
                        FROM ProdutoRecebido
                        WHERE LOWER(Produtor) = LOWER($produtor)
                          AND LOWER(Lote) = LOWER($lote)
                          AND TipoUnidade = 'Bag'
                          AND Quantidade > 0
                        ORDER BY DataRecebimento, Id;"
                    selectCommand.Parameters.AddWithValue("$produtor", produtorNormalizado)
                    selectCommand.Parameters.AddWithValue("$lote", loteNormalizado)
                    ' Item1 is Id, Item2 the bag count, Item3 the kg per bag, Item4 SaldoKg and
                    ' Item5 QuantidadeKg.
                    Dim lotes As New List(Of Tuple(Of Integer, Decimal, Decimal, Decimal, Decimal))()
                    ' The reader is fully drained and closed before any update runs on the same
                    ' connection.
                    Using reader = selectCommand.ExecuteReader()
                        While reader.Read()
                            lotes.Add(Tuple.Create(
                                reader.GetInt32(reader.GetOrdinal("Id")),
                                Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("Quantidade"))),
                                Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("PesoUnitarioKg"))),
                                Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("SaldoKg"))),
                                Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("QuantidadeKg")))))
                        End While
                    End Using

                    ' Nothing was updated yet, so this throw leaves the data unchanged.
                    If lotes.Count = 0 Then
                        Throw New InvalidOperationException("Nao existe produto recebido em Bag para este produtor e lote.")
                    End If

                    ' For example, washing 6 bags at 2.5 over lots of 4 and 10 bags at 500 kg
                    ' each: the first lot gives up 4 bags, 2000 kg and 10 sacks. The second gives
                    ' up 2 bags, 1000 kg and 5 sacks, and nothing remains.
                    For Each loteRecebido In lotes
                        ' Once the request is covered, later lots are left untouched.
                        If bagsRestantesParaLavar <= 0 Then Exit For
                        Dim baixaBags = Math.Min(loteRecebido.Item2, bagsRestantesParaLavar)
                        Dim baixaKg = baixaBags * loteRecebido.Item3
                        Dim sacosLote = baixaBags * mediaAplicada

                        Using updateCommand = connection.CreateCommand()
                            updateCommand.Transaction = transaction
                            ' The kg columns are clamped at zero. The bag count cannot go below
                            ' zero because baixaBags never exceeds the count read in this same
                            ' transaction. SacosProduzidos accumulates across runs, but
                            ' MediaSacasPorBag is overwritten with this run's average.
                            updateCommand.CommandText = "
                                UPDATE ProdutoRecebido
                                SET Quantidade = Quantidade - $baixaBags,
                                    QuantidadeKg = CASE WHEN QuantidadeKg - $baixaKg < 0 THEN 0 ELSE QuantidadeKg - $baixaKg END,
                                    SaldoKg = CASE WHEN SaldoKg - $baixaKg < 0 THEN 0 ELSE SaldoKg - $baixaKg END,
                                    BagsLavados = BagsLavados + $baixaBags,
                                    SacosProduzidos = SacosProduzidos + $sacosProduzidos,
                                    MediaSacasPorBag = $media
                                WHERE Id = $id;"
                            updateCommand.Parameters.AddWithValue("$baixaBags", baixaBags)
                            updateCommand.Parameters.AddWithValue("$baixaKg", baixaKg)
                            updateCommand.Parameters.AddWithValue("$sacosProduzidos", sacosLote)
                            updateCommand.Parameters.AddWithValue("$media", mediaAplicada)
                            updateCommand.Parameters.AddWithValue("$id", loteRecebido.Item1)
                            updateCommand.ExecuteNonQuery()
                        End Using

                        bagsRestantesParaLavar -= baixaBags
                    Next
                End Using

                ' Running out of lots before all bags are placed aborts the run, and the earlier
                ' updates are discarded with the uncommitted transaction.
                If bagsRestantesParaLavar > 0 Then
                    Throw New InvalidOperationException($"Saldo insuficiente de bags para este produtor e lote. Faltam {bagsRestantesParaLavar:N2} bags.")
                End If

                ' Commit is reached only when every washed bag was assigned to a lot.
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the active display values of a lookup table. Three tables have their own query;
    ''' every other name falls back to a generic Nome query.
    ''' </summary>
    Public Function GetNames(tableName As String) As List(Of String)
        Dim values As New List(Of String)()

        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                ' Users exclude the 'master' login, and vehicles return their Placa instead of a
                ' name.
                If tableName = "Usuarios" Then
                    command.CommandText = "SELECT Nome FROM Usuarios WHERE Ativo = 1 AND Usuario <> 'master' ORDER BY Nome;"
                ElseIf tableName = "Veiculos" Then
                    command.CommandText = "SELECT Placa FROM Veiculos WHERE Ativo = 1 ORDER BY Placa;"
                ElseIf tableName = "Remetentes" Then
                    command.CommandText = "SELECT Nome FROM Remetentes WHERE Ativo = 1 ORDER BY Nome;"
                Else
                    ' A table name cannot be a SQL parameter, so it is interpolated only after
                    ' every character is checked to be a letter, digit or underscore. Anything
                    ' else, or an empty name, raises ArgumentException.
                    If String.IsNullOrEmpty(tableName) OrElse Not tableName.All(Function(ch) Char.IsLetterOrDigit(ch) OrElse ch = "_"c) Then
                        Throw New ArgumentException("Tabela invalida.")
                    End If
                    command.CommandText = $"SELECT Nome FROM {tableName} WHERE Ativo = 1 ORDER BY Nome;"
                End If
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        values.Add(reader.GetString(0))
                    End While
                End Using
            End Using
        End Using

        Return values
    End Function

    ''' <summary>
    ''' Lists each distinct non-blank safra from the romaneios, in descending text order.
    ''' </summary>
    Public Function GetSafras() As List(Of String)
        Dim values As New List(Of String)()
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "SELECT DISTINCT Safra FROM Romaneios WHERE TRIM(Safra) <> '' ORDER BY Safra DESC;"
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        values.Add(reader.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return values
    End Function

    ''' <summary>
    ''' Upserts a person by Nome into Produtores or Clientes only; any other table name is rejected.
    ''' ON CONFLICT(Nome) needs a unique constraint on Nome in both tables. On conflict the contact
    ''' fields are replaced, and the row is made active again.
    ''' </summary>
    Public Sub AddPessoa(tableName As String, nome As String, documento As String, telefone As String, cep As String, cidade As String, credito As Decimal, fundoRuralPercentual As Decimal, observacoes As String)
        If tableName <> "Produtores" AndAlso tableName <> "Clientes" Then
            Throw New ArgumentException("Tabela invalida.")
        End If
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                If tableName = "Produtores" Then
                    command.CommandText = "
                        INSERT INTO Produtores (Nome, Documento, Telefone, Cep, Cidade, Credito, FundoRuralPercentual, Observacoes, Ativo, CriadoEm)
                        VALUES ($nome, $documento, $telefone, $cep, $cidade, $credito, $fundoRuralPercentual, $observacoes, 1, $criadoEm)
                        ON CONFLICT(Nome) DO UPDATE SET
                            Documento = excluded.Documento,
                            Telefone = excluded.Telefone,
                            Cep = excluded.Cep,
                            Cidade = excluded.Cidade,
                            Credito = Produtores.Credito + excluded.Credito,
                            FundoRuralPercentual = excluded.FundoRuralPercentual,
                            Observacoes = excluded.Observacoes,
                            Ativo = 1;"
                    command.Parameters.AddWithValue("$credito", credito)
                    command.Parameters.AddWithValue("$fundoRuralPercentual", fundoRuralPercentual)
                Else
                    command.CommandText = "
                        INSERT INTO Clientes (Nome, Documento, Telefone, Cep, Cidade, Observacoes, Ativo, CriadoEm)
                        VALUES ($nome, $documento, $telefone, $cep, $cidade, $observacoes, 1, $criadoEm)
                        ON CONFLICT(Nome) DO UPDATE SET
                            Documento = excluded.Documento,
                            Telefone = excluded.Telefone,
                            Cep = excluded.Cep,
                            Cidade = excluded.Cidade,
                            Observacoes = excluded.Observacoes,
                            Ativo = 1;"
                End If
                ' nome is trimmed without a Nothing fallback, so it must be supplied; the other
                ' text fields turn Nothing into empty.
                command.Parameters.AddWithValue("$nome", nome.Trim())
                command.Parameters.AddWithValue("$documento", (If(documento, "")).Trim())
                command.Parameters.AddWithValue("$telefone", (If(telefone, "")).Trim())
                command.Parameters.AddWithValue("$cep", (If(cep, "")).Trim())
                command.Parameters.AddWithValue("$cidade", (If(cidade, "")).Trim())
                command.Parameters.AddWithValue("$observacoes", (If(observacoes, "")).Trim())
                ' CriadoEm is a round-trip UTC timestamp. It is written only on insert, since the
                ' update branch never sets it.
                command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
                command.ExecuteNonQuery()
            End Using
        End Using
        ' The typed credit is kept as a "Credito produtor" entry: the credit rebuild counts it and
        ' a withdrawal can draw on it.
        If tableName = "Produtores" AndAlso credito > 0D Then AddCreditoProdutorManual(nome.Trim(), credito)
    End Sub

    ''' <summary>
    ''' Upserts a product by Nome. A repeated name adds the given quantity to the stored stock, so a
    ''' negative value lowers it, while Observacoes is replaced.
    ''' </summary>
    Public Sub AddProduto(nome As String, quantidadeEstoque As Decimal, observacoes As String)
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "
                    INSERT INTO Produtos (Nome, QuantidadeEstoque, Observacoes, Ativo, CriadoEm)
                    VALUES ($nome, $quantidadeEstoque, $observacoes, 1, $criadoEm)
                    ON CONFLICT(Nome) DO UPDATE SET
                        QuantidadeEstoque = Produtos.QuantidadeEstoque + excluded.QuantidadeEstoque,
                        Observacoes = excluded.Observacoes,
                        Ativo = 1;"
                command.Parameters.AddWithValue("$nome", (If(nome, "")).Trim())
                command.Parameters.AddWithValue("$quantidadeEstoque", quantidadeEstoque)
                command.Parameters.AddWithValue("$observacoes", (If(observacoes, "")).Trim())
                command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Company data is saved as a sender row through the same upsert.
    ''' </summary>
    Public Sub SaveEmpresa(info As EmpresaInfo)
        SaveRemetente(info)
    End Sub

    ''' <summary>
    ''' Upserts a sender by Nome, replacing every descriptive field and reactivating it. CriadoEm
    ''' keeps its first value because the update branch does not set it.
    ''' </summary>
    Public Sub SaveRemetente(info As EmpresaInfo)
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "
                    INSERT INTO Remetentes (Nome, Documento, Telefone, Cep, Bairro, Cidade, Endereco, LogoPath, Ativo, CriadoEm)
                    VALUES ($nome, $documento, $telefone, $cep, $bairro, $cidade, $endereco, $logoPath, 1, $criadoEm)
                    ON CONFLICT(Nome) DO UPDATE SET
                        Nome = excluded.Nome,
                        Documento = excluded.Documento,
                        Telefone = excluded.Telefone,
                        Cep = excluded.Cep,
                        Bairro = excluded.Bairro,
                        Cidade = excluded.Cidade,
                        Endereco = excluded.Endereco,
                        LogoPath = excluded.LogoPath,
                        Ativo = 1;"
                command.Parameters.AddWithValue("$nome", (If(info.Nome, "")).Trim())
                command.Parameters.AddWithValue("$documento", (If(info.Documento, "")).Trim())
                command.Parameters.AddWithValue("$telefone", (If(info.Telefone, "")).Trim())
                command.Parameters.AddWithValue("$cep", (If(info.Cep, "")).Trim())
                command.Parameters.AddWithValue("$bairro", (If(info.Bairro, "")).Trim())
                command.Parameters.AddWithValue("$cidade", (If(info.Cidade, "")).Trim())
                command.Parameters.AddWithValue("$endereco", (If(info.Endereco, "")).Trim())
                command.Parameters.AddWithValue("$logoPath", (If(info.LogoPath, "")).Trim())
                command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
