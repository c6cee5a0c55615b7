' Keeps received-product stock balances in step with shipment items, copies and restores the
' database file, and builds plain-text reports. Stock comes out of ProdutoRecebido rows oldest
' first in BaixarEstoqueEntrada and goes back newest first in DevolverEstoqueEntrada. Both methods
' run inside a transaction the caller supplies, so the caller's commit or rollback decides whether
' their updates last. RestoreBackup saves the current file through CreateBackup, overwrites it
' with the chosen copy and reinitializes. The report builders share the same header lines and date
' filters, and each section appends either a table or a "not found" line to one StringBuilder.
Imports Microsoft.Data.Sqlite

Partial Public Class RomaneioRepository

    ''' <summary>
    ''' Returns to received stock the weight of all items of one romaneio, using the caller's
    ''' transaction for every read and write. The weight is summed per producer and lot, so each
    ''' pair is handed to DevolverEstoqueEntrada once. For example, items (A, L1, 10 × 20 kg) and
    ''' (A, L1, 5 × 20 kg) become a single 300 kg return for A/L1.
    ''' </summary>
    Private Shared Sub DevolverEstoqueRomaneio(connection As SqliteConnection, transaction As SqliteTransaction, romaneioId As Integer)
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText =
                "
                SELECT Produtor, Lote, SUM(Quantidade * PesoUnitarioKg) AS TotalKg
                FROM RomaneioItens
                WHERE RomaneioId = $id
                GROUP BY Produtor, Lote;"
            command.Parameters.AddWithValue("$id", romaneioId)

            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim produtor = reader.GetString(reader.GetOrdinal("Produtor"))
                    Dim lote = reader.GetString(reader.GetOrdinal("Lote"))
                    ' SQLite returns the product sum as a floating-point value, and it is
                    ' converted to Decimal because the stock methods work in Decimal.
                    Dim totalKg = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("TotalKg")))
                    DevolverEstoqueEntrada(connection, transaction, produtor, lote, totalKg)
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Removes totalKg from the received entries of one producer and lot, oldest first by
    ''' DataRecebimento and then Id, and empties each entry before moving to the next. A zero or
    ''' negative amount changes nothing. For example, with balances of 100 and 50 kg, a request of
    ''' 120 kg sets the first entry to 0 and the second to 30.
    ''' </summary>
    Private Shared Sub BaixarEstoqueEntrada(connection As SqliteConnection, transaction As SqliteTransaction, produtor As String, lote As String, totalKg As Decimal)
        If totalKg <= 0 Then
            Return
        End If

        Dim faltando = totalKg
        ' The Ids and balances are collected into this list, and the reader is closed, before any
        ' UPDATE is issued on the same connection and transaction.
        Dim entradas = New List(Of Tuple(Of Integer, Decimal))()

        Using selectSaldo = connection.CreateCommand()
            selectSaldo.Transaction = transaction
            selectSaldo.CommandText =
                "
                SELECT Id, SaldoKg
                FROM ProdutoRecebido
                WHERE Produtor = $produtor AND Lote = $lote AND SaldoKg > 0
                ORDER BY DataRecebimento, Id;"
            selectSaldo.Parameters.AddWithValue("$produtor", produtor)
            selectSaldo.Parameters.AddWithValue("$lote", lote)

            Using reader = selectSaldo.ExecuteReader()
                While reader.Read()
                    entradas.Add(Tuple.Create(reader.GetInt32(reader.GetOrdinal("Id")), Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("SaldoKg")))))
                End While
            End Using
        End Using

        For Each entrada In entradas
            ' Once the request is covered, the loop stops and later entries keep their balances.
            If faltando <= 0 Then
                Exit For
            End If

            ' The amount taken is the smaller of what is still needed and this entry's balance, so
            ' no entry drops below zero. For example, with 120 kg still needed and a 100 kg
            ' balance, 100 kg is taken.
            Dim baixa = Math.Min(faltando, entrada.Item2)
            Using updateCommand = connection.CreateCommand()
                updateCommand.Transaction = transaction
                updateCommand.CommandText = "UPDATE ProdutoRecebido SET SaldoKg = SaldoKg - $baixa WHERE Id = $id;"
                updateCommand.Parameters.AddWithValue("$baixa", baixa)
                updateCommand.Parameters.AddWithValue("$id", entrada.Item1)
                updateCommand.ExecuteNonQuery()
            End Using

            faltando -= baixa
        Next

        ' A remainder is left here only when all positive balances for the pair add up to less
        ' than the request. The exception comes after the entries found have already been drained
        ' within the transaction.
        If faltando > 0 Then
            Throw New InvalidOperationException($"Saldo insuficiente no produto recebido para produtor '{produtor}', lote '{lote}'. Faltam {faltando:N2} kg.")
        End If
    End Sub

    ''' <summary>
    ''' Adds totalKg back to the SaldoKg of one producer and lot, newest entry first, and fills each
    ''' entry only up to its own QuantidadeKg. For example, suppose the newest entry has capacity 50
    ''' (200 − 150), an older one has capacity 80, and 100 kg is returned. The newest entry then
    ''' reaches 200 kg and the older one gains 50 kg.
    ''' </summary>
    Private Shared Sub DevolverEstoqueEntrada(connection As SqliteConnection, transaction As SqliteTransaction, produtor As String, lote As String, totalKg As Decimal)
        If totalKg <= 0 Then
            Return
        End If

        Dim aDevolver = totalKg
        Dim entradas = New List(Of Tuple(Of Integer, Decimal))()

        Using selectEntradas = connection.CreateCommand()
            selectEntradas.Transaction = transaction
            ' Only entries with room are selected, and CapacidadeKg is the weight already taken
            ' from each entry, which is the most it can take back.
            selectEntradas.CommandText =
                "
                SELECT Id, QuantidadeKg - SaldoKg AS CapacidadeKg
                FROM ProdutoRecebido
                WHERE Produtor = $produtor AND Lote = $lote AND SaldoKg < QuantidadeKg
                ORDER BY DataRecebimento DESC, Id DESC;"
            selectEntradas.Parameters.AddWithValue("$produtor", produtor)
            selectEntradas.Parameters.AddWithValue("$lote", lote)

            Using reader = selectEntradas.ExecuteReader()
                While reader.Read()
                    entradas.Add(Tuple.Create(reader.GetInt32(reader.GetOrdinal("Id")), Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("CapacidadeKg")))))
                End While
            End Using
        End Using

        For Each entrada In entradas
            If aDevolver <= 0 Then
                Exit For
            End If

            Dim devolucao = Math.Min(aDevolver, entrada.Item2)
            ' Entries with no positive capacity are skipped without issuing an UPDATE.
            If devolucao <= 0 Then
                Continue For
            End If

            Using updateCommand = connection.CreateCommand()
                updateCommand.Transaction = transaction
                updateCommand.CommandText = "UPDATE ProdutoRecebido SET SaldoKg = SaldoKg + $devolucao WHERE Id = $id;"
                updateCommand.Parameters.AddWithValue("$devolucao", devolucao)
                updateCommand.Parameters.AddWithValue("$id", entrada.Item1)
                updateCommand.ExecuteNonQuery()
            End Using

            aDevolver -= devolucao
        Next

        ' A remainder means the selected entries together lacked room for the whole amount. The
        ' message reports the leftover kilograms with two decimals.
        If aDevolver > 0 Then
            Throw New InvalidOperationException($"Nao foi possivel devolver todo o estoque para produtor '{produtor}', lote '{lote}'. Sobraram {aDevolver:N2} kg sem entrada correspondente.")
        End If
    End Sub

    ''' <summary>
    ''' Copies the live database into the file at targetPath using SQLite's online backup through a
    ''' second connection, and creates the target folder first. The destination connection has
    ''' pooling off, and all pools are cleared afterwards, so the new file is not kept open by a
    ''' pooled handle. The same path is returned.
    ''' </summary>
    Public Function CreateBackup(targetPath As String) As String
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(targetPath))
        Using connection = OpenConnection()
            Using destination = New SqliteConnection($"Data Source={targetPath};Pooling=False")
                destination.Open()
                connection.BackupDatabase(destination)
            End Using
        End Using
        SqliteConnection.ClearAllPools()

        Return targetPath
    End Function

    ''' <summary>
    ''' Replaces the database file with sourcePath after ValidateBackup accepts it. It returns the
    ''' path meant for the pre-restore copy. That copy is written only when a database file already
    ''' exists, so with no existing file the returned path points to nothing.
    ''' </summary>
    Public Function RestoreBackup(sourcePath As String) As String
        ValidateBackup(sourcePath)

        Dim backupDirectory = IO.Path.Combine(IO.Path.GetDirectoryName(_dbPath), "Backups")
        IO.Directory.CreateDirectory(backupDirectory)
        ' The pre-restore copy goes in a Backups folder next to the database, named with a local
        ' timestamp in yyyyMMdd-HHmmss form.
        Dim preRestorePath = IO.Path.Combine(backupDirectory, $"romaneio-antes-restauracao-{DateTime.Now:yyyyMMdd-HHmmss}.db")

        If IO.File.Exists(_dbPath) Then
            CreateBackup(preRestorePath)
        End If

        ' Pools are cleared before the copy so that no pooled connection holds the old file open
        ' while it is overwritten.
        SqliteConnection.ClearAllPools()

        IO.File.Copy(sourcePath, _dbPath, True)
        ' Pools are cleared again so that later connections open the restored file fresh, and then
        ' Initialize runs against the restored file.
        SqliteConnection.ClearAllPools()
        Initialize()

        Return preRestorePath
    End Function

    ''' <summary>
    ''' Forwards to the overload with an empty sender name.
    ''' </summary>
    Public Function BuildReport(tipo As String) As String
        Return BuildReport(tipo, "")
    End Function

    ''' <summary>
    ''' Forwards to the four-argument overload with both date bounds set to Nothing.
    ''' </summary>
    Public Function BuildReport(tipo As String, remetenteNome As String) As String
        Return BuildReport(tipo, remetenteNome, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Builds a client statement for a date range. The client name is required, and the start date
    ''' may not be after the end date. Only the date parts are compared, so a single-day range is
    ''' accepted. Records match the trimmed client name case-insensitively through LOWER on both
    ''' sides. The sections are the client's registration details, a period summary of romaneios and
    ''' cash entries, the romaneio items, and the cash entries.
    ''' </summary>
    Public Function BuildClientePeriodoReport(cliente As String, dataInicial As DateTime, dataFinal As DateTime) As String
        If String.IsNullOrWhiteSpace(cliente) Then
            Throw New ArgumentException("Informe o cliente.", NameOf(cliente))
        End If
        If dataInicial.Date > dataFinal.Date Then
            Throw New ArgumentException("A data inicial nao pode ser posterior a data final.")
        End If

        ' The trimmed name goes through SqlText before it is placed inside the quoted literals of
        ' every query below.
        Dim clienteSql = SqlText(cliente.Trim())
        ' Each table gets its own filter on its own date column, built from the same day-level
        ' bounds.
        Dim romaneioFilter = BuildDateFilter("r.Data", dataInicial.Date, dataFinal.Date)
        Dim fluxoFilter = BuildDateFilter("fc.Data", dataInicial.Date, dataFinal.Date)
        Dim sb = New Text.StringBuilder()
        AppendEmpresaHeader(sb, "")
        sb.AppendLine("Relatorio: Registros por cliente")
        sb.AppendLine($"Cliente: {cliente.Trim()}")
        sb.AppendLine(BuildPeriodoText(dataInicial.Date, dataFinal.Date))
        sb.AppendLine($"Gerado em: {DateTime.Now:dd/MM/yyyy HH:mm}")
        sb.AppendLine(New String("-"c, 80))

        sb.AppendLine("DADOS CADASTRAIS")
        ' With LIMIT 1, only the first matching client is shown when several share a name.
        Dim cadastro = QueryTable($"
            SELECT Nome, Documento, Telefone, Cep, Cidade, Observacoes
            FROM Clientes
            WHERE LOWER(Nome) = LOWER('{clienteSql}')
            LIMIT 1;")
        If cadastro.Rows.Count = 0 Then
            sb.AppendLine("Cadastro do cliente nao encontrado.")
        Else
            AppendTable(sb, cadastro)
        End If
        sb.AppendLine()

        sb.AppendLine("RESUMO DO PERIODO")
        ' The LEFT JOIN lets romaneios with no items still count. COUNT(DISTINCT r.Id) counts a
        ' romaneio once however many items it has, so a romaneio with three items adds 1. COALESCE
        ' turns empty sums into 0.
        AppendTable(sb, QueryTable($"
            SELECT COUNT(DISTINCT r.Id) AS Romaneios,
                   COALESCE(SUM(i.Quantidade), 0) AS Quantidade,
                   COALESCE(SUM(i.Quantidade * i.PesoUnitarioKg), 0) AS PesoTotalKg,
                   COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS ValorRomaneios
            FROM Romaneios r
            LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
            WHERE LOWER(r.Comprador) = LOWER('{clienteSql}') AND {romaneioFilter};"))
        ' The net value is ValorLiquido when it is nonzero, otherwise Valor. An entry with a NULL
        ' Status adds to ValorLiquido but to neither ValorPago nor ValorPendente, because
        ' LOWER(NULL) compared with 'pago' and 'recebido' is NULL and falls to ELSE 0.
        AppendTable(sb, QueryTable($"
            SELECT COUNT(*) AS Lancamentos,
                   COALESCE(SUM(fc.ValorBruto), 0) AS ValorBruto,
                   COALESCE(SUM(fc.Descontos), 0) AS Descontos,
                   COALESCE(SUM(CASE WHEN fc.ValorLiquido <> 0 THEN fc.ValorLiquido ELSE fc.Valor END), 0) AS ValorLiquido,
                   COALESCE(SUM(CASE WHEN LOWER(fc.Status) IN ('pago', 'recebido') THEN CASE WHEN fc.ValorLiquido <> 0 THEN fc.ValorLiquido ELSE fc.Valor END ELSE 0 END), 0) AS ValorPago,
                   COALESCE(SUM(CASE WHEN LOWER(fc.Status) NOT IN ('pago', 'recebido') THEN CASE WHEN fc.ValorLiquido <> 0 THEN fc.ValorLiquido ELSE fc.Valor END ELSE 0 END), 0) AS ValorPendente
            FROM FluxoCaixa fc
            WHERE LOWER(fc.Pessoa) = LOWER('{clienteSql}') AND {fluxoFilter};"))
        sb.AppendLine()

        sb.AppendLine("ROMANEIOS E ITENS")
        ' Because of the LEFT JOIN, a romaneio without items still appears as one row with empty
        ' item columns. Rows are newest first, with items in the order they were inserted.
        Dim romaneios = QueryTable($"
            SELECT r.Data, r.Numero AS Romaneio, r.Status, r.Vendedor,
                   i.Produtor, i.Lote, i.Variedade, i.Classificacao,
                   i.TipoEmbalagem AS Embalagem, i.Quantidade,
                   i.Quantidade * i.PesoUnitarioKg AS PesoKg,
                   i.ValorQuantidade AS ValorUnitario,
                   i.Quantidade * i.ValorQuantidade AS ValorTotal,
                   r.PedidoNota, r.Destino, r.Observacoes
            FROM Romaneios r
            LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
            WHERE LOWER(r.Comprador) = LOWER('{clienteSql}') AND {romaneioFilter}
            ORDER BY r.Data DESC, r.Id DESC, i.Id;")
        If romaneios.Rows.Count = 0 Then
            sb.AppendLine("Nenhum romaneio encontrado para o cliente no periodo.")
        Else
            AppendTable(sb, romaneios)
        End If
        sb.AppendLine()

        sb.AppendLine("MOVIMENTACOES FINANCEIRAS")
        ' Each row shows its net value by the same rule as the summary: ValorLiquido when it is
        ' nonzero, otherwise Valor.
        Dim fluxo = QueryTable($"
            SELECT fc.Data, fc.Tipo, fc.Categoria, fc.Descricao,
                   fc.ValorBruto, fc.Descontos,
                   CASE WHEN fc.ValorLiquido <> 0 THEN fc.ValorLiquido ELSE fc.Valor END AS ValorLiquido,
                   fc.DataVencimento AS Vencimento, fc.DataEfetiva,
                   fc.FormaPagamento, fc.Status, fc.Origem,
                   fc.ReferenciaExibicao AS Referencia, fc.Observacoes
            FROM FluxoCaixa fc
            WHERE LOWER(fc.Pessoa) = LOWER('{clienteSql}') AND {fluxoFilter}
            ORDER BY fc.Data DESC, fc.Id DESC;")
        If fluxo.Rows.Count = 0 Then
            sb.AppendLine("Nenhuma movimentacao financeira encontrada para o cliente no periodo.")
        Else
            AppendTable(sb, fluxo)
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds a producer statement for a date range, with the same validation and name matching as
    ''' the client report. This report matches romaneio items by their Produtor rather than whole
    ''' romaneios, and it adds the product entries received in the period.
    ''' </summary>
    Public Function BuildProdutorPeriodoReport(produtor As String, dataInicial As DateTime, dataFinal As DateTime) As String
        If String.IsNullOrWhiteSpace(produtor) Then
            Throw New ArgumentException("Informe o produtor.", NameOf(produtor))
        End If
        If dataInicial.Date > dataFinal.Date Then
            Throw New ArgumentException("A data inicial nao pode ser posterior a data final.")
        End If

        Dim produtorSql = SqlText(produtor.Trim())
        Dim romaneioFilter = BuildDateFilter("r.Data", dataInicial.Date, dataFinal.Date)
        ' Three filters are built because receipts, romaneios and cash entries are each dated by a
        ' different column.
        Dim recebidoFilter = BuildDateFilter("pr.DataRecebimento", dataInicial.Date, dataFinal.Date)
        Dim fluxoFilter = BuildDateFilter("fc.Data", dataInicial.Date, dataFinal.Date)
        Dim sb = New Text.StringBuilder()
        AppendEmpresaHeader(sb, "")
        sb.AppendLine("Relatorio: Registros por produtor")
        sb.AppendLine($"Produtor: {produtor.Trim()}")
        sb.AppendLine(BuildPeriodoText(dataInicial.Date, dataFinal.Date))
        sb.AppendLine($"Gerado em: {DateTime.Now:dd/MM/yyyy HH:mm}")
        sb.AppendLine(New String("-"c, 80))

        sb.AppendLine("DADOS CADASTRAIS")
        Dim cadastro = QueryTable($"
            SELECT Nome, Documento, Telefone, Cep, Cidade, Credito,
                   FundoRuralPercentual AS FundoRural, Observacoes
            FROM Produtores
            WHERE LOWER(Nome) = LOWER('{produtorSql}')
            LIMIT 1;")
        If cadastro.Rows.Count = 0 Then
            sb.AppendLine("Cadastro do produtor nao encontrado.")
        Else
            AppendTable(sb, cadastro)
        End If
        sb.AppendLine()

        sb.AppendLine("RESUMO DO PERIODO")
        ' SaldoKg here is the current remaining balance of the entries received in the period, not
        ' the balance as of the end date.
        AppendTable(sb, QueryTable($"
            SELECT COUNT(*) AS Entradas,
                   COALESCE(SUM(pr.Quantidade), 0) AS QuantidadeRecebida,
                   COALESCE(SUM(pr.QuantidadeKg), 0) AS PesoRecebidoKg,
                   COALESCE(SUM(pr.SaldoKg), 0) AS SaldoKg
            FROM ProdutoRecebido pr
            WHERE LOWER(pr.Produtor) = LOWER('{produtorSql}') AND {recebidoFilter};"))
        ' The INNER JOIN from items counts only romaneios that contain an item from this producer.
        ' Quantities and values cover only that producer's items, not the whole romaneio.
        AppendTable(sb, QueryTable($"
            SELECT COUNT(DISTINCT r.Id) AS Romaneios,
                   COALESCE(SUM(i.Quantidade), 0) AS QuantidadeSaida,
                   COALESCE(SUM(i.Quantidade * i.PesoUnitarioKg), 0) AS PesoSaidaKg,
                   COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS ValorVendas
            FROM RomaneioItens i
            INNER JOIN Romaneios r ON r.Id = i.RomaneioId
            WHERE LOWER(i.Produtor) = LOWER('{produtorSql}') AND {romaneioFilter};"))
        ' Cash entries match on Pessoa, with the same net value and paid or pending split as in
        ' the client report.
        AppendTable(sb, QueryTable($"
            SELECT COUNT(*) AS Lancamentos,
                   COALESCE(SUM(fc.ValorBruto), 0) AS ValorBruto,
                   COALESCE(SUM(fc.Descontos), 0) AS Descontos,
                   COALESCE(SUM(CASE WHEN fc.ValorLiquido <> 0 THEN fc.ValorLiquido ELSE fc.Valor END), 0) AS ValorLiquido,
                   COALESCE(SUM(CASE WHEN LOWER(fc.Status) IN ('pago', 'recebido') THEN CASE WHEN fc.ValorLiquido <> 0 THEN fc.ValorLiquido ELSE fc.Valor END ELSE 0 END), 0) AS ValorPago,
                   COALESCE(SUM(CASE WHEN LOWER(fc.Status) NOT IN ('pago', 'recebido') THEN CASE WHEN fc.ValorLiquido <> 0 THEN fc.ValorLiquido ELSE fc.Valor END ELSE 0 END), 0) AS ValorPendente
            FROM FluxoCaixa fc
            WHERE LOWER(fc.Pessoa) = LOWER('{produtorSql}') AND {fluxoFilter};"))
        sb.AppendLine()

        sb.AppendLine("PRODUTOS RECEBIDOS")
        Dim recebidos = QueryTable($"
            SELECT pr.DataRecebimento AS Data, pr.Lote, pr.TipoUnidade AS Unidade,
                   pr.Quantidade, pr.PesoUnitarioKg, pr.QuantidadeKg, pr.SaldoKg,
                   pr.Motorista, pr.Veiculo, pr.ValorFreteRoca,
                   pr.ValorSacaProdutor, pr.MediaSacasPorBag,
                   pr.BagsLavados, pr.SacosProduzidos
            FROM ProdutoRecebido pr
            WHERE LOWER(pr.Produtor) = LOWER('{produtorSql}') AND {recebidoFilter}
            ORDER BY pr.DataRecebimento DESC, pr.Id DESC;")
        If recebidos.Rows.Count = 0 Then
            sb.AppendLine("Nenhuma entrada de produto encontrada para o produtor no periodo.")
        Else
            AppendTable(sb, recebidos)
        End If
        sb.AppendLine()

        sb.AppendLine("ROMANEIOS E SAIDAS")
        ' There is one row per item from this producer, and the observations come from the item
        ' rather than from the romaneio.
        Dim romaneios = QueryTable($"
            SELECT r.Data, r.Numero AS Romaneio, r.Comprador AS Cliente,
                   r.Status, r.Vendedor, i.Lote, i.Variedade, i.Classificacao,
                   i.TipoEmbalagem AS Embalagem, i.Quantidade,
                   i.Quantidade * i.PesoUnitarioKg AS PesoKg,
                   i.ValorQuantidade AS ValorUnitario,
                   i.Quantidade * i.ValorQuantidade AS ValorTotal,
                   r.PedidoNota, r.Destino, i.Observacoes
            FROM RomaneioItens i
            INNER JOIN Romaneios r ON r.Id = i.RomaneioId
            WHERE LOWER(i.Produtor) = LOWER('{produtorSql}') AND {romaneioFilter}
            ORDER BY r.Data DESC, r.Id DESC, i.Id;")
        If romaneios.Rows.Count = 0 Then
            sb.AppendLine("Nenhum romaneio encontrado para o produtor no periodo.")
        Else
            AppendTable(sb, romaneios)
        End If
        sb.AppendLine()

        sb.AppendLine("MOVIMENTACOES FINANCEIRAS")
        ' Net value uses the same rule as the summary: ValorLiquido when it is nonzero, otherwise
        ' Valor.
        Dim fluxo = QueryTable($"
            SELECT fc.Data, fc.Tipo, fc.Categoria, fc.Descricao,
                   fc.ValorBruto, fc.Descontos,
                   CASE WHEN fc.ValorLiquido <> 0 THEN fc.ValorLiquido ELSE fc.Valor END AS ValorLiquido,
                   fc.DataVencimento AS Vencimento, fc.DataEfetiva,
                   fc.FormaPagamento, fc.Status, fc.Origem,
                   fc.ReferenciaExibicao AS Referencia, fc.Observacoes
            FROM FluxoCaixa fc
            WHERE LOWER(fc.Pessoa) = LOWER('{produtorSql}') AND {fluxoFilter}
            ORDER BY fc.Data DESC, fc.Id DESC;")
        If fluxo.Rows.Count = 0 Then
            sb.AppendLine("Nenhuma movimentacao financeira encontrada para o produtor no periodo.")
        Else
            AppendTable(sb, fluxo)
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds the producer account report with no input checks. A blank producer or safra only
    ''' leaves out that header line, and the nullable dates are passed on unchanged. The body comes
    ''' from AppendContaCorrenteProdutorReport with the same arguments.
    ''' </summary>
    Public Function BuildContaCorrenteProdutorReport(produtor As String, safra As String, dataInicial As DateTime?, dataFinal As DateTime?) As String
        Dim sb = New Text.StringBuilder()
        AppendEmpresaHeader(sb, "")
        sb.AppendLine("Relatorio: Conta corrente produtor")
        If Not String.IsNullOrWhiteSpace(produtor) Then
            sb.AppendLine($"Produtor: {produtor}")
        End If
        If Not String.IsNullOrWhiteSpace(safra) Then
            sb.AppendLine($"Safra: {safra}")
        End If
        sb.AppendLine(BuildPeriodoText(dataInicial, dataFinal))
        sb.AppendLine($"Gerado em: {DateTime.Now:dd/MM/yyyy HH:mm}")
        sb.AppendLine(New String("-"c, 80))

        AppendContaCorrenteProdutorReport(sb, produtor, safra, dataInicial, dataFinal)

        Return sb.ToString()
    End Function

End Class
