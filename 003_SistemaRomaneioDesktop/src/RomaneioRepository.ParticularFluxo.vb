' Manages the ledger and settlement side of "particular" shipments in a SQLite database, on a
' connection from OpenConnection. EnviarParticularParaFluxoCaixa loads the shipment with
' GetParticularInfo, rebuilds its FluxoCaixa rows through GerarFluxoCaixaParticular and marks it
' as sent. FinalizarAcertoParticular later settles the ParticularProdutos row, and
' FinalizarAcertoParticularEmitido moves the shipment to "Acerto feito" and recomputes the
' rural-fund deductions. The private helpers all receive the caller's connection and transaction,
' so their deletes, inserts and updates commit or roll back together. Dates are stored as
' "yyyy-MM-dd" text, with "" for no date, and the queries here test for that empty text.
Imports Microsoft.Data.Sqlite

Partial Public Class RomaneioRepository
    ''' <summary>
    ''' Settles the receivable rows for one shipment. Only rows with Origem 'ParticularProdutos' and
    ''' this ReferenciaId change. If none match, the update touches nothing and no error is raised.
    ''' </summary>
    Public Sub FinalizarAcertoParticular(romaneioId As Integer, dataAcerto As Date)
        If romaneioId <= 0 Then Throw New ArgumentException("Particular invalido.")
        Using connection = OpenConnection()
            Using transaction = connection.BeginTransaction()
                Using command = connection.CreateCommand()
                    command.Transaction = transaction
                    ' A blank due date takes the settlement date, so a settled row always has one.
                    ' A non-positive ValorLiquido falls back to Valor, the same fallback that
                    ' InsertFluxoCaixa applies on insert. For example, Valor 1200 with
                    ' ValorLiquido 0 ends as 1200 once received.
                    command.CommandText = "
                        UPDATE FluxoCaixa
                        SET DataEfetiva = $dataAcerto,
                            DataVencimento = CASE WHEN TRIM(DataVencimento) = '' THEN $dataAcerto ELSE DataVencimento END,
                            Status = 'Recebido',
                            ValorLiquido = CASE WHEN ValorLiquido <= 0 THEN Valor ELSE ValorLiquido END
                        WHERE ReferenciaId = $romaneioId
                          AND Origem = 'ParticularProdutos';"
                    ' The "yyyy-MM-dd" text matches the format InsertFluxoCaixa writes, so later
                    ' TRIM and ORDER BY checks on these columns see a consistent shape.
                    command.Parameters.AddWithValue("$dataAcerto", dataAcerto.ToString("yyyy-MM-dd"))
                    command.Parameters.AddWithValue("$romaneioId", romaneioId)
                    command.ExecuteNonQuery()
                End Using

                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Unlike EnviarParticularParaFluxoCaixa, this method does not check the loaded info for
    ''' Nothing before handing it to RecalcularFundoRuralParticular. It also does not touch
    ''' FluxoCaixa rows.
    ''' </summary>
    Public Sub FinalizarAcertoParticularEmitido(romaneioId As Integer)
        If romaneioId <= 0 Then Throw New ArgumentException("Particular invalido.")
        ' The info is read before this method opens its own connection, so it reflects the
        ' shipment as stored before the status update below.
        Dim info = GetParticularInfo(romaneioId)
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                ' The shipment status changes here, and the rural-fund deductions and credits
                ' follow the settled items. The ledger entry is settled separately by
                ' FinalizarAcertoParticular.
                command.CommandText = "UPDATE Romaneios SET Status = 'Acerto feito' WHERE Id = $id;"
                command.Parameters.AddWithValue("$id", romaneioId)
                command.ExecuteNonQuery()
            End Using
            ' The status update above ran without a transaction and is already committed when this
            ' transaction starts. Only the two recalculations share this commit.
            Using transaction = connection.BeginTransaction()
                ' This deletes and rebuilds the ParticularFundoRuralDescontos rows for this
                ' shipment. It must run before RecalcularCreditosProdutores inside the same
                ' transaction, so that the credit recalculation sees the new deductions.
                RecalcularFundoRuralParticular(connection, transaction, info)
                RecalcularCreditosProdutores(connection, transaction)
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sends a shipment to the cash ledger with a chosen payment date and method. The ledger
    ''' rebuild, the status change and the producer-credit recalculation all share one transaction.
    ''' If any step throws, the transaction is disposed without Commit and none of them persist.
    ''' </summary>
    Public Sub EnviarParticularParaFluxoCaixa(romaneioId As Integer, dataPagamento As Date, formaPagamento As String)
        If romaneioId <= 0 Then Throw New ArgumentException("Particular invalido.")
        Dim info = GetParticularInfo(romaneioId)
        If info Is Nothing OrElse info.RomaneioId <= 0 Then Throw New ArgumentException("Particular nao encontrado.")
        ' Setting DataVencimentoFluxo makes GerarFluxoCaixaParticular use this date instead of
        ' looking up an earlier due date. The time of day is dropped, so 10/03 14:30 is stored as
        ' that day only.
        info.DataVencimentoFluxo = dataPagamento.Date
        ' A Nothing payment method becomes "", and surrounding spaces are removed before it
        ' reaches the FormaPagamento column.
        info.FormaPagamentoFluxo = (If(formaPagamento, "")).Trim()
        Using connection = OpenConnection()
            Using transaction = connection.BeginTransaction()
                ' This runs before the status update, so the shipment is marked as sent only once
                ' its ledger rows have been regenerated in the same transaction.
                GerarFluxoCaixaParticular(connection, transaction, info)
                Using command = connection.CreateCommand()
                    command.Transaction = transaction
                    command.CommandText = "UPDATE Romaneios SET Status = 'Enviado fluxo caixa' WHERE Id = $id;"
                    command.Parameters.AddWithValue("$id", romaneioId)
                    command.ExecuteNonQuery()
                End Using
                RecalcularCreditosProdutores(connection, transaction)
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Upserts the client, driver and vehicle named on the shipment into their registries. Each
    ''' block runs only when its key (client name, driver name, or plate) is non-blank after
    ''' trimming. ON CONFLICT needs a unique constraint on Clientes.Nome, Motoristas.Nome and
    ''' Veiculos.Placa respectively.
    ''' </summary>
    Private Shared Sub EnsureCadastrosParticular(connection As SqliteConnection, transaction As SqliteTransaction, info As ParticularInfo)
        Dim cliente = (If(info.Cliente, "")).Trim()
        If Not String.IsNullOrWhiteSpace(cliente) Then
            Using command = connection.CreateCommand()
                command.Transaction = transaction
                ' On a name conflict, the stored city is replaced only when the incoming city is
                ' non-empty, so a shipment without a city never blanks an existing one. Ativo is
                ' forced back to 1, and CriadoEm keeps its original value because it is not in the
                ' update set.
                command.CommandText = "
                    INSERT INTO Clientes (Nome, Documento, Telefone, Cep, Cidade, Observacoes, Ativo, CriadoEm)
                    VALUES ($nome, '', '', '', $cidade, '', 1, $criadoEm)
                    ON CONFLICT(Nome) DO UPDATE SET
                        Cidade = CASE WHEN excluded.Cidade <> '' THEN excluded.Cidade ELSE Clientes.Cidade END,
                        Ativo = 1;"
                command.Parameters.AddWithValue("$nome", cliente)
                command.Parameters.AddWithValue("$cidade", JoinCidadeUf(info.ClienteCidade, info.ClienteUf))
                command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
                command.ExecuteNonQuery()
            End Using
        End If

        Dim motorista = (If(info.Motorista, "")).Trim()
        If Not String.IsNullOrWhiteSpace(motorista) Then
            Using command = connection.CreateCommand()
                command.Transaction = transaction
                ' Document and city follow the same rule as for clients: an empty incoming value
                ' keeps what is stored. The driver's CPF fills the Documento column.
                command.CommandText = "
                    INSERT INTO Motoristas (Nome, Documento, Cnh, Categoria, Telefone, Cep, Cidade, Observacoes, Ativo, CriadoEm)
                    VALUES ($nome, $documento, '', '', '', '', $cidade, '', 1, $criadoEm)
                    ON CONFLICT(Nome) DO UPDATE SET
                        Documento = CASE WHEN excluded.Documento <> '' THEN excluded.Documento ELSE Motoristas.Documento END,
                        Cidade = CASE WHEN excluded.Cidade <> '' THEN excluded.Cidade ELSE Motoristas.Cidade END,
                        Ativo = 1;"
                command.Parameters.AddWithValue("$nome", motorista)
                command.Parameters.AddWithValue("$documento", (If(info.MotoristaCpf, "")).Trim())
                command.Parameters.AddWithValue("$cidade", JoinCidadeUf(info.MotoristaCidade, info.MotoristaUf))
                command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
                command.ExecuteNonQuery()
            End Using
        End If

        ' The plate is upper-cased before the upsert, so "abc1d23" and "ABC1D23" land on the same
        ' Veiculos row.
        Dim placa = (If(info.Placa, "")).Trim().ToUpperInvariant()
        If Not String.IsNullOrWhiteSpace(placa) Then
            Using command = connection.CreateCommand()
                command.Transaction = transaction
                ' The vehicle's freteiro fields are filled from the shipment's driver: the name,
                ' the CPF and the joined city/UF. Each is overwritten on conflict only when the
                ' new value is non-empty.
                command.CommandText = "
                    INSERT INTO Veiculos (Placa, Modelo, FreteiroNome, FreteiroDocumento, FreteiroTelefone, FreteiroCidade, FreteiroPix, FreteiroBanco, Observacoes, Ativo, CriadoEm)
                    VALUES ($placa, '', $freteiroNome, $freteiroDocumento, '', $freteiroCidade, '', '', '', 1, $criadoEm)
                    ON CONFLICT(Placa) DO UPDATE SET
                        FreteiroNome = CASE WHEN excluded.FreteiroNome <> '' THEN excluded.FreteiroNome ELSE Veiculos.FreteiroNome END,
                        FreteiroDocumento = CASE WHEN excluded.FreteiroDocumento <> '' THEN excluded.FreteiroDocumento ELSE Veiculos.FreteiroDocumento END,
                        FreteiroCidade = CASE WHEN excluded.FreteiroCidade <> '' THEN excluded.FreteiroCidade ELSE Veiculos.FreteiroCidade END,
                        Ativo = 1;"
                command.Parameters.AddWithValue("$placa", placa)
                command.Parameters.AddWithValue("$freteiroNome", motorista)
                command.Parameters.AddWithValue("$freteiroDocumento", (If(info.MotoristaCpf, "")).Trim())
                command.Parameters.AddWithValue("$freteiroCidade", JoinCidadeUf(info.MotoristaCidade, info.MotoristaUf))
                command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
                command.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Builds the "city - UF" text that SplitCidadeUf reverses. ("Campinas", " sp ") gives
    ''' "Campinas - SP", ("", "sp") gives "SP", ("Campinas", Nothing) gives "Campinas", and two
    ''' blanks give "".
    ''' </summary>
    Private Shared Function JoinCidadeUf(cidade As String, uf As String) As String
        Dim cidadeTexto = (If(cidade, "")).Trim()
        Dim ufTexto = (If(uf, "")).Trim().ToUpperInvariant()
        If String.IsNullOrWhiteSpace(cidadeTexto) Then Return ufTexto
        If String.IsNullOrWhiteSpace(ufTexto) Then Return cidadeTexto
        Return $"{cidadeTexto} - {ufTexto}"
    End Function

    ''' <summary>
    ''' Inverse of JoinCidadeUf. The UF is the two letters after the last "-"; a lone two-letter
    ''' text is a UF alone. Examples: "Campinas - SP" gives ("Campinas", "SP"), "SP" gives ("",
    ''' "SP"), and "Embu-Guacu" has no UF, so it is all city.
    ''' </summary>
    Private Shared Function SplitCidadeUf(cidadeUf As String) As Tuple(Of String, String)
        Dim texto = (If(cidadeUf, "")).Trim()
        ' Because the last dash is used, a hyphenated city keeps its inner dash. "Embu-Guacu - SP"
        ' splits at the dash before "SP", giving ("Embu-Guacu", "SP").
        Dim separador = texto.LastIndexOf("-"c)
        Dim uf = If(separador >= 0, texto.Substring(separador + 1).Trim(), texto)
        ' Both conditions must hold for a UF. "Rota - 12" fails the letter test and "Bahia - BAH"
        ' fails the length test, so both come back whole as city text with an empty UF.
        If uf.Length = 2 AndAlso uf.All(Function(ch) Char.IsLetter(ch)) Then
            Return Tuple.Create(If(separador >= 0, texto.Substring(0, separador).Trim(), ""), uf.ToUpperInvariant())
        End If
        Return Tuple.Create(texto, "")
    End Function

    ''' <summary>
    ''' Rebuilds the rural-fund deductions of one shipment. Deleting first makes the method
    ''' repeatable: running it twice leaves the same rows, not duplicates. When the shipment does
    ''' not use the fund, or its invoice value is zero or less, it ends with no deductions at all.
    ''' </summary>
    Private Shared Sub RecalcularFundoRuralParticular(connection As SqliteConnection, transaction As SqliteTransaction, info As ParticularInfo)
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "DELETE FROM ParticularFundoRuralDescontos WHERE RomaneioId = $romaneioId;"
            command.Parameters.AddWithValue("$romaneioId", info.RomaneioId)
            command.ExecuteNonQuery()
        End Using
        If Not info.UsaFundoRural OrElse info.ValorNotaFiscal <= 0 Then Return

        Dim descontos As New List(Of Tuple(Of String, Decimal, Decimal))()
        Dim totalMercadorias As Decimal
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            ' Each producer's goods total is the sum of quantity times unit value. The percentage
            ' comes from Produtores, matched by name without regard to case. A producer with no
            ' match gets 0 through COALESCE and is skipped later. Items with a blank producer are
            ' left out of both the totals and the deductions.
            command.CommandText = "
                SELECT i.Produtor,
                       COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS TotalMercadorias,
                       COALESCE(p.FundoRuralPercentual, 0) AS Percentual
                FROM RomaneioItens i
                LEFT JOIN Produtores p ON LOWER(p.Nome) = LOWER(i.Produtor)
                WHERE i.RomaneioId = $romaneioId
                  AND TRIM(i.Produtor) <> ''
                GROUP BY i.Produtor, p.FundoRuralPercentual;"
            command.Parameters.AddWithValue("$romaneioId", info.RomaneioId)
            Using reader = command.ExecuteReader()
                ' Each tuple holds the producer, that producer's goods total and the percentage.
                ' totalMercadorias sums the totals of every producer, including those with 0%, so
                ' it is the proportion base for the whole shipment.
                Dim itens As New List(Of Tuple(Of String, Decimal, Decimal))()
                totalMercadorias = 0D
                While reader.Read()
                    Dim produtor = reader.GetString(reader.GetOrdinal("Produtor"))
                    ' SQLite returns the SUM as a REAL, so it is read as Double and converted to
                    ' Decimal before any money arithmetic.
                    Dim total = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("TotalMercadorias")))
                    Dim percentual = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("Percentual")))
                    itens.Add(Tuple.Create(produtor, total, percentual))
                    totalMercadorias += total
                End While

                For Each item In itens
                    Dim percentual = item.Item3
                    If percentual <= 0 Then Continue For
                    Dim baseProdutor = info.ValorNotaFiscal
                    ' The invoice value is split in proportion to each producer's share of the
                    ' goods. With an invoice of 8000 and goods of 3000 (A) and 1000 (B), A's base
                    ' is 8000 × 3000 / 4000 = 6000 and B's is 2000. When all goods total zero,
                    ' each producer's base is the whole invoice value.
                    If totalMercadorias > 0 Then baseProdutor = (info.ValorNotaFiscal * item.Item2) / totalMercadorias
                    ' Continuing the example, A at 1.5% gives 6000 × 1.5 / 100 = 90.00, and B at
                    ' 2.3% gives 46.00. A result of 0.005 rounds up to 0.01 because rounding is
                    ' away from zero. Results that round to zero are not stored.
                    Dim valor = Math.Round((baseProdutor * percentual) / 100D, 2, MidpointRounding.AwayFromZero)
                    If valor > 0 Then
                        descontos.Add(Tuple.Create(item.Item1, percentual, valor))
                    End If
                Next
            End Using
        End Using

        ' The inserts are buffered in descontos and run only after the reader and its command are
        ' disposed, so no write is issued while the read is open.
        For Each item In descontos
            InsertFundoRuralDesconto(connection, transaction, info.RomaneioId, item.Item1, item.Item2, item.Item3)
        Next
    End Sub

    ''' <summary>
    ''' Writes one deduction row. It joins the caller's transaction, so
    ''' RecalcularFundoRuralParticular's delete and these inserts commit together.
    ''' </summary>
    Private Shared Sub InsertFundoRuralDesconto(connection As SqliteConnection, transaction As SqliteTransaction, romaneioId As Integer, produtor As String, percentual As Decimal, valor As Decimal)
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "
                INSERT INTO ParticularFundoRuralDescontos (RomaneioId, Produtor, Percentual, Valor, CriadoEm)
                VALUES ($romaneioId, $produtor, $percentual, $valor, $criadoEm);"
            command.Parameters.AddWithValue("$romaneioId", romaneioId)
            command.Parameters.AddWithValue("$produtor", produtor)
            command.Parameters.AddWithValue("$percentual", percentual)
            command.Parameters.AddWithValue("$valor", valor)
            command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Regenerates the shipment's ledger: it clears the four particular origins and writes back at
    ''' most one receivable row.
    ''' </summary>
    Private Shared Sub GerarFluxoCaixaParticular(connection As SqliteConnection, transaction As SqliteTransaction, info As ParticularInfo)
        ' The If operator evaluates the lookup only when no due date was supplied. The lookup has
        ' to run before the deletes below, because it reads the previous ParticularProdutos and
        ' ParticularFrete rows that they remove. Without that order, the date would always fall
        ' back to info.Data.
        Dim dataVencimento = If(info.DataVencimentoFluxo, GetVencimentoFluxoParticular(connection, transaction, info.RomaneioId, info.Data))
        ' After these deletes, only ParticularProdutos is re-created in this method. Frete,
        ' CreditoProdutor and FreteProdutor rows for this shipment stay removed unless another
        ' caller inserts them.
        DeleteFluxoCaixaOrigem(connection, transaction, "ParticularProdutos", info.RomaneioId)
        DeleteFluxoCaixaOrigem(connection, transaction, "ParticularFrete", info.RomaneioId)
        DeleteFluxoCaixaOrigem(connection, transaction, "ParticularCreditoProdutor", info.RomaneioId)
        DeleteFluxoCaixaOrigem(connection, transaction, "ParticularFreteProdutor", info.RomaneioId)

        ' With no items, the shipment ends with no ledger rows at all. Otherwise the receivable
        ' records TotalItens as gross, TotalFundoRural as deductions and TotalMercadoriasLiquido
        ' as both value and net. A blank client shows as "Cliente", giving for example "ID 42 - 17
        ' - Cliente".
        If info.TotalItens > 0 Then
            Dim observacoes As String = ""
            Dim cliente = If(String.IsNullOrWhiteSpace(info.Cliente), "Cliente", info.Cliente)
            Dim descricao = $"ID {info.RomaneioId} - {info.Numero} - {cliente}"
            InsertFluxoCaixa(connection, transaction, info.Data, "Entrada", "Conta a receber", cliente,
                descricao, info.TotalMercadoriasLiquido, dataVencimento, Nothing, "Pendente",
                info.RomaneioId.ToString(), info.TotalItens, info.TotalFundoRural,
                info.TotalMercadoriasLiquido, observacoes, "ParticularProdutos", info.RomaneioId,
                info.FormaPagamentoFluxo)
        End If
    End Sub

    ''' <summary>
    ''' Creates one pending "Credito produtor" ledger row per producer, using the same quantity ×
    ''' unit-value sum as the fund query. Totals of zero or less are skipped. It does not delete
    ''' earlier rows of its origin itself; DeleteFluxoCaixaOrigem in GerarFluxoCaixaParticular is
    ''' what clears the ParticularCreditoProdutor rows.
    ''' </summary>
    Private Shared Sub GerarCreditosProdutorParticular(connection As SqliteConnection, transaction As SqliteTransaction, info As ParticularInfo)
        Dim creditos As New List(Of Tuple(Of String, Decimal))()
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "
                SELECT i.Produtor,
                       COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS ValorCredito
                FROM RomaneioItens i
                WHERE i.RomaneioId = $romaneioId
                  AND TRIM(i.Produtor) <> ''
                GROUP BY i.Produtor;"
            command.Parameters.AddWithValue("$romaneioId", info.RomaneioId)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim produtor = reader.GetString(reader.GetOrdinal("Produtor"))
                    Dim valorCredito = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("ValorCredito")))
                    If valorCredito > 0 Then creditos.Add(Tuple.Create(produtor, valorCredito))
                End While
            End Using
        End Using

        For Each item In creditos
            ' The credit's date and due date are both the shipment date. The value is used as
            ' value, gross and net, with zero deductions and no payment method.
            InsertFluxoCaixa(connection, transaction, info.Data, "Credito", "Credito produtor", item.Item1,
                $"Particular ID {info.RomaneioId} - {info.Numero} - credito produtor {item.Item1}", item.Item2, info.Data, Nothing, "Pendente",
                info.RomaneioId.ToString(), item.Item2, 0D, item.Item2, "", "ParticularCreditoProdutor",
                info.RomaneioId, "")
        Next
    End Sub

    ''' <summary>
    ''' Returns the due date of the newest (highest Id) product or freight row of the shipment that
    ''' has a non-blank due date. If there is no such row, or its text does not parse as a date, the
    ''' fallback is returned. Date.TryParse uses the current culture, and the stored "yyyy-MM-dd"
    ''' text is the expected input.
    ''' </summary>
    Private Shared Function GetVencimentoFluxoParticular(connection As SqliteConnection, transaction As SqliteTransaction, romaneioId As Integer, fallback As Date) As Date
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "
                SELECT DataVencimento
                FROM FluxoCaixa
                WHERE ReferenciaId = $romaneioId
                  AND Origem IN ('ParticularProdutos', 'ParticularFrete')
                  AND TRIM(DataVencimento) <> ''
                ORDER BY Id DESC
                LIMIT 1;"
            command.Parameters.AddWithValue("$romaneioId", romaneioId)
            Dim resultado = command.ExecuteScalar()
            Dim data As Date
            If resultado IsNot Nothing AndAlso resultado IsNot DBNull.Value AndAlso Date.TryParse(Convert.ToString(resultado), data) Then
                Return data
            End If
        End Using

        Return fallback
    End Function

    ''' <summary>
    ''' Removes every ledger row with this origin and reference. With no matching rows this does
    ''' nothing.
    ''' </summary>
    Private Shared Sub DeleteFluxoCaixaOrigem(connection As SqliteConnection, transaction As SqliteTransaction, origem As String, referenciaId As Integer)
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "DELETE FROM FluxoCaixa WHERE Origem = $origem AND ReferenciaId = $referenciaId;"
            command.Parameters.AddWithValue("$origem", origem)
            command.Parameters.AddWithValue("$referenciaId", referenciaId)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Builds "client - seller" text with placeholders for blanks. (Nothing, Nothing) gives
    ''' "Cliente - Vendedor", and ("  Loja Central ", "") gives "Loja Central - Vendedor".
    ''' </summary>
    Private Shared Function BuildDescricaoClienteVendedor(cliente As String, vendedor As String) As String
        Dim clienteNome = (If(cliente, "")).Trim()
        Dim vendedorNome = (If(vendedor, "")).Trim()
        If String.IsNullOrWhiteSpace(clienteNome) Then clienteNome = "Cliente"
        If String.IsNullOrWhiteSpace(vendedorNome) Then vendedorNome = "Vendedor"
        Return $"{clienteNome} - {vendedorNome}"
    End Function

    Private Shared Sub UpsertFluxoCaixaOrigem(connection As SqliteConnection, transaction As SqliteTransaction, data As Date, tipo As String,
        categoria As String, pessoa As String, descricao As String, valor As Decimal, dataVencimento As Date?, dataEfetiva As Date?,
        status As String, carga As String, valorBruto As Decimal, descontos As Decimal, valorLiquido As Decimal, observacoes As String,
        origem As String, referenciaId As Integer, Optional formaPagamento As String = "")

        ' Keeps at most one ledger row per origin and reference. When none exists, a fresh row is
        ' inserted. Otherwise the newest row is kept, any older duplicates are deleted, and the
        ' kept row is rewritten in place, so its Id, Origem, ReferenciaId and CriadoEm stay the
        ' same.
        Dim id = GetFluxoCaixaOrigemId(connection, transaction, origem, referenciaId)
        If id <= 0 Then
            InsertFluxoCaixa(connection, transaction, data, tipo, categoria, pessoa, descricao, valor, dataVencimento,
                dataEfetiva, status, carga, valorBruto, descontos, valorLiquido, observacoes, origem, referenciaId, formaPagamento)
            Return
        End If

        ' The duplicates must be removed before the update, so that after this method exactly one
        ' row carries the origin and reference.
        DeleteFluxoCaixaOrigemDuplicados(connection, transaction, origem, referenciaId, id)
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "
                UPDATE FluxoCaixa
                SET Data = $data,
                    Tipo = $tipo,
                    Categoria = $categoria,
                    Pessoa = $pessoa,
                    Descricao = $descricao,
                    Valor = $valor,
                    DataVencimento = $dataVencimento,
                    DataEfetiva = $dataEfetiva,
                    FormaPagamento = $formaPagamento,
                    Status = $status,
                    Carga = $carga,
                    ValorBruto = $valorBruto,
                    Descontos = $descontos,
                    ValorLiquido = $valorLiquido,
                    Observacoes = $observacoes,
                    ReferenciaExibicao = $referenciaExibicao
                WHERE Id = $id;"
            command.Parameters.AddWithValue("$data", data.ToString("yyyy-MM-dd"))
            command.Parameters.AddWithValue("$tipo", tipo)
            command.Parameters.AddWithValue("$categoria", categoria)
            command.Parameters.AddWithValue("$pessoa", (If(pessoa, "")).Trim())
            command.Parameters.AddWithValue("$descricao", descricao)
            command.Parameters.AddWithValue("$valor", valor)
            ' The normalizations here match InsertFluxoCaixa: a missing date becomes "", a blank
            ' status becomes "Pendente", and a net value of zero or less takes Valor. For example,
            ' valor 500 with valorLiquido 0 stores 500.
            command.Parameters.AddWithValue("$dataVencimento", If(dataVencimento.HasValue, dataVencimento.Value.ToString("yyyy-MM-dd"), ""))
            command.Parameters.AddWithValue("$dataEfetiva", If(dataEfetiva.HasValue, dataEfetiva.Value.ToString("yyyy-MM-dd"), ""))
            command.Parameters.AddWithValue("$formaPagamento", (If(formaPagamento, "")).Trim())
            command.Parameters.AddWithValue("$status", If(String.IsNullOrWhiteSpace(status), "Pendente", status.Trim()))
            command.Parameters.AddWithValue("$carga", (If(carga, "")).Trim())
            command.Parameters.AddWithValue("$valorBruto", valorBruto)
            command.Parameters.AddWithValue("$descontos", descontos)
            command.Parameters.AddWithValue("$valorLiquido", If(valorLiquido > 0, valorLiquido, valor))
            command.Parameters.AddWithValue("$observacoes", observacoes)
            ' Only this update path writes ReferenciaExibicao, as the reference followed by ".1";
            ' reference 42 becomes "42.1". InsertFluxoCaixa leaves that column out of its column
            ' list.
            command.Parameters.AddWithValue("$referenciaExibicao", $"{referenciaId}.1")
            command.Parameters.AddWithValue("$id", id)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the highest Id for the origin and reference, or 0 when no row exists. Callers treat
    ''' any value of 0 or less as absent.
    ''' </summary>
    Private Shared Function GetFluxoCaixaOrigemId(connection As SqliteConnection, transaction As SqliteTransaction,
        origem As String, referenciaId As Integer) As Integer
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "
                SELECT Id
                FROM FluxoCaixa
                WHERE Origem = $origem
                  AND ReferenciaId = $referenciaId
                ORDER BY Id DESC
                LIMIT 1;"
            command.Parameters.AddWithValue("$origem", origem)
            command.Parameters.AddWithValue("$referenciaId", referenciaId)
            Dim resultado = command.ExecuteScalar()
            If resultado Is Nothing OrElse resultado Is DBNull.Value Then Return 0
            Return Convert.ToInt32(resultado)
        End Using
    End Function

    ''' <summary>
    ''' Deletes every row of the origin and reference except manterId. When manterId is the only
    ''' row, nothing is deleted.
    ''' </summary>
    Private Shared Sub DeleteFluxoCaixaOrigemDuplicados(connection As SqliteConnection, transaction As SqliteTransaction,
        origem As String, referenciaId As Integer, manterId As Integer)
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "
                DELETE FROM FluxoCaixa
                WHERE Origem = $origem
                  AND ReferenciaId = $referenciaId
                  AND Id <> $manterId;"
            command.Parameters.AddWithValue("$origem", origem)
            command.Parameters.AddWithValue("$referenciaId", referenciaId)
            command.Parameters.AddWithValue("$manterId", manterId)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The single insert used for every ledger row in this file. Dates are written as "yyyy-MM-dd"
    ''' text or "" when absent, which is what the TRIM(DataVencimento) checks elsewhere rely on.
    ''' Pessoa, Carga and FormaPagamento are trimmed, with Nothing turned into "".
    ''' </summary>
    Private Shared Sub InsertFluxoCaixa(connection As SqliteConnection, transaction As SqliteTransaction, data As Date, tipo As String,
        categoria As String, pessoa As String, descricao As String, valor As Decimal, dataVencimento As Date?, dataEfetiva As Date?, status As String,
        carga As String, valorBruto As Decimal, descontos As Decimal, valorLiquido As Decimal, observacoes As String,
        origem As String, referenciaId As Integer, Optional formaPagamento As String = "")

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "
                INSERT INTO FluxoCaixa (Data, Tipo, Categoria, Pessoa, Descricao, Valor, DataVencimento, DataEfetiva, FormaPagamento, Status, Carga, ValorBruto, Descontos, ValorLiquido, Observacoes, Origem, ReferenciaId, CriadoEm)
                VALUES ($data, $tipo, $categoria, $pessoa, $descricao, $valor, $dataVencimento, $dataEfetiva, $formaPagamento, $status, $carga, $valorBruto, $descontos, $valorLiquido, $observacoes, $origem, $referenciaId, $criadoEm);"
            command.Parameters.AddWithValue("$data", data.ToString("yyyy-MM-dd"))
            command.Parameters.AddWithValue("$tipo", tipo)
            command.Parameters.AddWithValue("$categoria", categoria)
            command.Parameters.AddWithValue("$pessoa", (If(pessoa, "")).Trim())
            command.Parameters.AddWithValue("$descricao", descricao)
            command.Parameters.AddWithValue("$valor", valor)
            command.Parameters.AddWithValue("$dataVencimento", If(dataVencimento.HasValue, dataVencimento.Value.ToString("yyyy-MM-dd"), ""))
            command.Parameters.AddWithValue("$dataEfetiva", If(dataEfetiva.HasValue, dataEfetiva.Value.ToString("yyyy-MM-dd"), ""))
            command.Parameters.AddWithValue("$formaPagamento", (If(formaPagamento, "")).Trim())
            command.Parameters.AddWithValue("$status", If(String.IsNullOrWhiteSpace(status), "Pendente", status.Trim()))
            command.Parameters.AddWithValue("$carga", (If(carga, "")).Trim())
            command.Parameters.AddWithValue("$valorBruto", valorBruto)
            command.Parameters.AddWithValue("$descontos", descontos)
            command.Parameters.AddWithValue("$valorLiquido", If(valorLiquido > 0, valorLiquido, valor))
            command.Parameters.AddWithValue("$observacoes", observacoes)
            command.Parameters.AddWithValue("$origem", origem)
            command.Parameters.AddWithValue("$referenciaId", referenciaId)
            ' CriadoEm is the UTC time in round-trip "O" format. The upsert's update path never
            ' rewrites it, so it keeps the time the row was first inserted.
            command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
            command.ExecuteNonQuery()
        End Using
    End Sub

End Class
