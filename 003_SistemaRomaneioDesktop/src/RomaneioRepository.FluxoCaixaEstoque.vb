' Records cash-flow entries, producer credits and withdrawals against them, receivables for
' particular sales, received goods and stock changes in the SQLite database, and performs
' whitelisted deletes and deactivations. Public methods open their own connection and, where
' several statements must succeed together, a transaction; the private Shared helpers take the
' caller's connection and transaction so their reads and writes join that same unit.
' AddFluxoCaixa, UpdateFluxoCaixa, RegistrarSaqueCreditoProdutor and DeleteById on FluxoCaixa each
' call RecalcularCreditosProdutores before committing. A producer credit is a FluxoCaixa row of
' category 'Credito produtor', and each withdrawal points back to it through Origem
' 'SaqueCreditoProdutor' and ReferenciaId, which is how its remaining balance is computed. Dates
' are written as yyyy-MM-dd text and creation stamps as UTC round-trip text.
Imports Microsoft.Data.Sqlite

Partial Public Class RomaneioRepository
    ''' <summary>
    ''' Inserts a manual cash-flow entry (Origem 'Manual', ReferenciaId 0) and recalculates producer
    ''' credits in the same transaction. If anything throws before Commit, disposing the uncommitted
    ''' transaction rolls it back, so neither the row nor the recalculation is kept.
    ''' </summary>
    Public Sub AddFluxoCaixa(
        data As Date,
        tipo As String,
        categoria As String,
        pessoa As String,
        descricao As String,
        valor As Decimal,
        dataVencimento As Date?,
        dataEfetiva As Date?,
        status As String,
        carga As String,
        valorBruto As Decimal,
        descontos As Decimal,
        valorLiquido As Decimal,
        observacoes As String,
        Optional formaPagamento As String = "",
        Optional permitirValorZero As Boolean = False)

        ' Null becomes an empty string, which then fails the type check below, so a missing type
        ' is rejected rather than defaulted.
        Dim tipoNormalizado = (If(tipo, "")).Trim()
        If Not StringComparer.OrdinalIgnoreCase.Equals(tipoNormalizado, "Entrada") AndAlso
           Not StringComparer.OrdinalIgnoreCase.Equals(tipoNormalizado, "Saida") AndAlso
           Not StringComparer.OrdinalIgnoreCase.Equals(tipoNormalizado, "Credito") Then
            Throw New ArgumentException("Tipo do fluxo de caixa invalido.")
        End If

        ' A non-positive valor falls back to valorLiquido. For example, valor 0 with valorLiquido
        ' 150 stores 150 as Valor.
        Dim valorFinal = If(valor > 0D, valor, valorLiquido)
        ' Without permitirValorZero, the fallback value must still be positive. With the flag, a
        ' negative result such as valorLiquido -3 is clamped to 0, and all three breakdown amounts
        ' are then forced to 0 so the row stays consistent.
        If valorFinal <= 0D AndAlso Not permitirValorZero Then Throw New ArgumentException("Informe um valor maior que zero.")
        If permitirValorZero AndAlso valorFinal < 0D Then valorFinal = 0D
        If permitirValorZero AndAlso valorFinal = 0D Then
            valorBruto = 0D
            descontos = 0D
            valorLiquido = 0D
        End If

        Using connection = OpenConnection()
            Using transaction = connection.BeginTransaction()
                Using command = connection.CreateCommand()
                    command.Transaction = transaction
                    command.CommandText = "
                        INSERT INTO FluxoCaixa (Data, Tipo, Categoria, Pessoa, Descricao, Valor, DataVencimento, DataEfetiva, FormaPagamento, Status, Carga, ValorBruto, Descontos, ValorLiquido, Observacoes, Origem, ReferenciaId, CriadoEm)
                        VALUES ($data, $tipo, $categoria, $pessoa, $descricao, $valor, $dataVencimento, $dataEfetiva, $formaPagamento, $status, $carga, $valorBruto, $descontos, $valorLiquido, $observacoes, 'Manual', 0, $criadoEm);"
                    ' Nullable dates below are written as an empty string instead of NULL when
                    ' absent, so readers must treat "" as "no date".
                    command.Parameters.AddWithValue("$data", data.ToString("yyyy-MM-dd"))
                    ' Writes the type in its canonical spelling whatever the input case, e.g.
                    ' "CREDITO" becomes "Credito". Since the type was validated above, only Saida
                    ' variants reach the last branch.
                    command.Parameters.AddWithValue("$tipo", If(StringComparer.OrdinalIgnoreCase.Equals(tipoNormalizado, "Entrada"), "Entrada", If(StringComparer.OrdinalIgnoreCase.Equals(tipoNormalizado, "Credito"), "Credito", "Saida")))
                    command.Parameters.AddWithValue("$categoria", (If(categoria, "")).Trim())
                    command.Parameters.AddWithValue("$pessoa", (If(pessoa, "")).Trim())
                    command.Parameters.AddWithValue("$descricao", (If(descricao, "")).Trim())
                    command.Parameters.AddWithValue("$valor", valorFinal)
                    command.Parameters.AddWithValue("$dataVencimento", If(dataVencimento.HasValue, dataVencimento.Value.ToString("yyyy-MM-dd"), ""))
                    command.Parameters.AddWithValue("$dataEfetiva", If(dataEfetiva.HasValue, dataEfetiva.Value.ToString("yyyy-MM-dd"), ""))
                    command.Parameters.AddWithValue("$formaPagamento", (If(formaPagamento, "")).Trim())
                    ' A blank status defaults to "Pendente".
                    command.Parameters.AddWithValue("$status", If(String.IsNullOrWhiteSpace(status), "Pendente", status.Trim()))
                    command.Parameters.AddWithValue("$carga", (If(carga, "")).Trim())
                    command.Parameters.AddWithValue("$valorBruto", valorBruto)
                    command.Parameters.AddWithValue("$descontos", descontos)
                    ' A non-positive valorLiquido is replaced by the final value, so ValorLiquido
                    ' is never stored below Valor's fallback.
                    command.Parameters.AddWithValue("$valorLiquido", If(valorLiquido > 0D, valorLiquido, valorFinal))
                    command.Parameters.AddWithValue("$observacoes", (If(observacoes, "")).Trim())
                    command.Parameters.AddWithValue("$criadoEm", Date.UtcNow.ToString("O"))
                    command.ExecuteNonQuery()
                End Using
                ' Runs after the insert and inside the transaction, so the recalculation sees the
                ' new row and commits together with it.
                RecalcularCreditosProdutores(connection, transaction)
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Registers a producer credit as a pending "Credito" entry in category 'Credito produtor', due
    ''' today and with no effective date. These are the rows RegistrarSaqueCreditoProdutor later
    ''' selects by Id, category and person.
    ''' </summary>
    Public Sub AddCreditoProdutorManual(produtor As String, credito As Decimal)
        If String.IsNullOrWhiteSpace(produtor) Then Throw New ArgumentException("Informe o produtor para lancar o credito.")
        If credito <= 0D Then Throw New ArgumentException("Informe um valor de credito maior que zero.")

        AddFluxoCaixa(
            Date.Today,
            "Credito",
            "Credito produtor",
            produtor,
            "Credito para produtor",
            credito,
            Date.Today,
            Nothing,
            "Pendente",
            "",
            credito,
            0D,
            credito,
            "")
    End Sub

    ''' <summary>
    ''' Records an immediate producer withdrawal as a "Saida" entry already marked "Pago", with
    ''' today as both due and effective date. It does not reference any specific credit entry.
    ''' </summary>
    Public Sub DebitarCreditoProdutorManual(produtor As String, valor As Decimal)
        If String.IsNullOrWhiteSpace(produtor) Then Throw New ArgumentException("Informe o produtor para baixar o credito.")
        If valor <= 0D Then Throw New ArgumentException("Informe um valor de debito maior que zero.")

        AddFluxoCaixa(
            Date.Today,
            "Saida",
            "Retirada produtor",
            produtor,
            "Debito/retirada produtor",
            valor,
            Date.Today,
            Date.Today,
            "Pago",
            "",
            valor,
            0D,
            valor,
            "")
    End Sub

    ''' <summary>
    ''' Withdraws part or all of one specific credit entry. The amount is checked against both the
    ''' producer's overall Credito and that entry's remaining balance. The method then lowers the
    ''' producer balance, records the outflow linked to the credit, and marks the credit Pago or
    ''' Parcial, all in one transaction.
    ''' </summary>
    Public Sub RegistrarSaqueCreditoProdutor(data As Date, produtor As String, valor As Decimal, observacoes As String, creditoLancamentoId As Integer)
        If String.IsNullOrWhiteSpace(produtor) Then Throw New ArgumentException("Informe o produtor para sacar o credito.")
        If valor <= 0D Then Throw New ArgumentException("Informe um valor de saque maior que zero.")
        If creditoLancamentoId <= 0 Then Throw New ArgumentException("Selecione o credito que sera baixado.")

        Using connection = OpenConnection()
            Using transaction = connection.BeginTransaction()
                Dim creditoAtual As Decimal
                Using command = connection.CreateCommand()
                    command.Transaction = transaction
                    ' When no producer row matches, ExecuteScalar returns Nothing and
                    ' Convert.ToDecimal gives 0, so any positive withdrawal then fails as
                    ' insufficient.
                    command.CommandText = "SELECT COALESCE(Credito, 0) FROM Produtores WHERE Nome = $produtor LIMIT 1;"
                    command.Parameters.AddWithValue("$produtor", produtor.Trim())
                    creditoAtual = Convert.ToDecimal(command.ExecuteScalar())
                End Using

                If creditoAtual < valor Then
                    Throw New InvalidOperationException($"Credito insuficiente para o produtor {produtor}. Saldo atual: {creditoAtual:C2}.")
                End If

                Dim valorCredito As Decimal
                Dim pagoAnterior As Decimal
                Using command = connection.CreateCommand()
                    command.Transaction = transaction
                    ' The remaining balance of the chosen credit is its Valor minus every earlier
                    ' withdrawal pointing at it. The Pessoa and category filters stop a credit of
                    ' another producer from being drawn down through this one.
                    command.CommandText = "
                        SELECT COALESCE(c.Valor, 0),
                               COALESCE((SELECT SUM(s.Valor) FROM FluxoCaixa s WHERE s.Origem = 'SaqueCreditoProdutor' AND s.ReferenciaId = c.Id), 0)
                        FROM FluxoCaixa c
                        WHERE c.Id = $id
                          AND c.Categoria = 'Credito produtor'
                          AND c.Pessoa = $produtor
                        LIMIT 1;"
                    command.Parameters.AddWithValue("$id", creditoLancamentoId)
                    command.Parameters.AddWithValue("$produtor", produtor.Trim())
                    Using reader = command.ExecuteReader()
                        If Not reader.Read() Then Throw New InvalidOperationException("Credito selecionado nao encontrado para este produtor.")
                        valorCredito = Convert.ToDecimal(reader.GetValue(0))
                        pagoAnterior = Convert.ToDecimal(reader.GetValue(1))
                    End Using
                End Using

                ' Example: a credit of 500 with earlier withdrawals of 200 leaves 300. A request
                ' of 350 is rejected, while 300 or less goes through.
                Dim saldoCredito = valorCredito - pagoAnterior
                If saldoCredito <= 0D Then Throw New InvalidOperationException("Este credito ja foi totalmente pago.")
                If valor > saldoCredito Then Throw New InvalidOperationException($"O saque nao pode ser maior que o saldo deste credito. Saldo: {saldoCredito:C2}.")

                ' Receives the negated amount so the producer's stored credit goes down by the
                ' withdrawal.
                AddCreditoProdutor(connection, transaction, produtor, -valor)
                ' The 'SaqueCreditoProdutor' origin and the credit's Id passed here are exactly
                ' the pair the balance subquery above sums, so this row counts against the credit
                ' on the next withdrawal.
                InsertFluxoCaixa(connection, transaction,
                                 data,
                                 "Saida",
                                 "Prestacao produtor",
                                 produtor.Trim(),
                                 $"Saque credito produtor {produtor.Trim()}",
                                 valor,
                                 data,
                                 data,
                                 "Pago",
                                 "",
                                 valor,
                                 0D,
                                 valor,
                                 observacoes,
                                 "SaqueCreditoProdutor",
                                 creditoLancamentoId,
                                 "")

                ' Continuing the example, withdrawing 300 of 300 leaves 0, so the credit becomes
                ' "Pago" with DataEfetiva set to the withdrawal date. Withdrawing 100 leaves 200,
                ' so it becomes "Parcial" and the CASE keeps its existing DataEfetiva.
                Dim novoSaldo = saldoCredito - valor
                Using command = connection.CreateCommand()
                    command.Transaction = transaction
                    command.CommandText = "
                        UPDATE FluxoCaixa
                        SET Status = $status,
                            DataEfetiva = CASE WHEN $status = 'Pago' THEN $dataEfetiva ELSE DataEfetiva END" & vbCrLf &
                        "                        WHERE Id = $id;"
                    command.Parameters.AddWithValue("$status", If(novoSaldo <= 0D, "Pago", "Parcial"))
                    command.Parameters.AddWithValue("$dataEfetiva", data.ToString("yyyy-MM-dd"))
                    command.Parameters.AddWithValue("$id", creditoLancamentoId)
                    command.ExecuteNonQuery()
                End Using

                RecalcularCreditosProdutores(connection, transaction)
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Overwrites every editable column of an existing entry, using the same type, value and
    ''' default rules as AddFluxoCaixa, then recalculates producer credits. Origem, ReferenciaId and
    ''' CriadoEm are left untouched. An Id with no row updates nothing, raises no error, and the
    ''' recalculation still runs and commits.
    ''' </summary>
    Public Sub UpdateFluxoCaixa(
        id As Integer,
        data As Date,
        tipo As String,
        categoria As String,
        pessoa As String,
        descricao As String,
        valor As Decimal,
        dataVencimento As Date?,
        dataEfetiva As Date?,
        status As String,
        carga As String,
        valorBruto As Decimal,
        descontos As Decimal,
        valorLiquido As Decimal,
        observacoes As String,
        Optional formaPagamento As String = "",
        Optional permitirValorZero As Boolean = False)

        If id <= 0 Then Throw New ArgumentException("Lancamento do fluxo de caixa invalido.")

        Dim tipoNormalizado = (If(tipo, "")).Trim()
        If Not StringComparer.OrdinalIgnoreCase.Equals(tipoNormalizado, "Entrada") AndAlso
           Not StringComparer.OrdinalIgnoreCase.Equals(tipoNormalizado, "Saida") AndAlso
           Not StringComparer.OrdinalIgnoreCase.Equals(tipoNormalizado, "Credito") Then
            Throw New ArgumentException("Tipo do fluxo de caixa invalido.")
        End If

        ' Same value fallback and zero handling as in AddFluxoCaixa, so an edit keeps the rules
        ' under which the row was created.
        Dim valorFinal = If(valor > 0D, valor, valorLiquido)
        If valorFinal <= 0D AndAlso Not permitirValorZero Then Throw New ArgumentException("Informe um valor maior que zero.")
        If permitirValorZero AndAlso valorFinal < 0D Then valorFinal = 0D
        If permitirValorZero AndAlso valorFinal = 0D Then
            valorBruto = 0D
            descontos = 0D
            valorLiquido = 0D
        End If

        Using connection = OpenConnection()
            Using transaction = connection.BeginTransaction()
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
                            Observacoes = $observacoes
                        WHERE Id = $id;"
                    command.Parameters.AddWithValue("$id", id)
                    command.Parameters.AddWithValue("$data", data.ToString("yyyy-MM-dd"))
                    command.Parameters.AddWithValue("$tipo", If(StringComparer.OrdinalIgnoreCase.Equals(tipoNormalizado, "Entrada"), "Entrada", If(StringComparer.OrdinalIgnoreCase.Equals(tipoNormalizado, "Credito"), "Credito", "Saida")))
                    command.Parameters.AddWithValue("$categoria", (If(categoria, "")).Trim())
                    command.Parameters.AddWithValue("$pessoa", (If(pessoa, "")).Trim())
                    command.Parameters.AddWithValue("$descricao", (If(descricao, "")).Trim())
                    command.Parameters.AddWithValue("$valor", valorFinal)
                    command.Parameters.AddWithValue("$dataVencimento", If(dataVencimento.HasValue, dataVencimento.Value.ToString("yyyy-MM-dd"), ""))
                    command.Parameters.AddWithValue("$dataEfetiva", If(dataEfetiva.HasValue, dataEfetiva.Value.ToString("yyyy-MM-dd"), ""))
                    command.Parameters.AddWithValue("$formaPagamento", (If(formaPagamento, "")).Trim())
                    command.Parameters.AddWithValue("$status", If(String.IsNullOrWhiteSpace(status), "Pendente", status.Trim()))
                    command.Parameters.AddWithValue("$carga", (If(carga, "")).Trim())
                    command.Parameters.AddWithValue("$valorBruto", valorBruto)
                    command.Parameters.AddWithValue("$descontos", descontos)
                    command.Parameters.AddWithValue("$valorLiquido", If(valorLiquido > 0D, valorLiquido, valorFinal))
                    command.Parameters.AddWithValue("$observacoes", (If(observacoes, "")).Trim())
                    command.ExecuteNonQuery()
                End Using
                RecalcularCreditosProdutores(connection, transaction)
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Creates, refreshes or removes the receivable entry (Origem 'ParticularProdutos',
    ''' ReferenciaId = romaneio Id) for a particular sale. The stored amounts come from the totals
    ''' read from the database, not from the amount arguments, which only gate the call. Carga is
    ''' set to the romaneio Id as text.
    ''' </summary>
    Public Sub UpdateAcertoParticularFluxo(romaneioId As Integer,
                                           data As Date,
                                           pessoa As String,
                                           descricao As String,
                                           dataVencimento As Date?,
                                           dataEfetiva As Date?,
                                           status As String,
                                           carga As String,
                                           valorBruto As Decimal,
                                           descontos As Decimal,
                                           valorLiquido As Decimal,
                                           observacoes As String,
                                           Optional formaPagamento As String = "")
        If romaneioId <= 0 Then Throw New ArgumentException("Particular invalido para acerto.")
        ' Validation only: with valorLiquido 0, bruto 1000 and descontos 30, the check sees 970
        ' and passes. With bruto 100 and descontos 150, Math.Max gives 0 and the call is rejected.
        Dim valorParaReceberProdutos = If(valorLiquido > 0D, valorLiquido, Math.Max(0D, valorBruto - descontos))
        If valorParaReceberProdutos <= 0D Then Throw New ArgumentException("Informe um valor maior que zero.")

        Using connection = OpenConnection()
            Using transaction = connection.BeginTransaction()
                ' Read inside the transaction so the totals and the upsert or delete form one
                ' consistent step.
                Dim totais = GetTotaisParticularFluxo(connection, transaction, romaneioId)
                ' When the sale's net total is not positive, any existing receivable for it is
                ' deleted instead of being kept with a zero or negative amount.
                If totais.TotalMercadoriasLiquido > 0D Then
                    Dim statusNormalizado = If(String.IsNullOrWhiteSpace(status), "Pendente", status.Trim())
                    Dim observacoesNormalizadas = If(String.IsNullOrWhiteSpace(observacoes), "", observacoes.Trim())
                    ' A blank seller on the romaneio is replaced by the literal "Vendedor", both
                    ' as the entry's person and in its description.
                    Dim vendedorFluxo = If(String.IsNullOrWhiteSpace(totais.Vendedor), "Vendedor", totais.Vendedor)
                    UpsertFluxoCaixaOrigem(connection, transaction,
                                           data,
                                           "Entrada",
                                           "Conta a receber",
                                           vendedorFluxo,
                                           BuildDescricaoClienteVendedor(totais.Cliente, vendedorFluxo),
                                           totais.TotalMercadoriasLiquido,
                                           dataVencimento,
                                           dataEfetiva,
                                           statusNormalizado,
                                           romaneioId.ToString(),
                                           totais.TotalMercadorias,
                                           totais.TotalFundoRural,
                                           totais.TotalMercadoriasLiquido,
                                           observacoesNormalizadas,
                                           "ParticularProdutos",
                                           romaneioId,
                                           formaPagamento)
                Else
                    DeleteFluxoCaixaOrigem(connection, transaction, "ParticularProdutos", romaneioId)
                End If
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Removes the particular-sale receivable for one romaneio in its own transaction.
    ''' UpdateAcertoParticularFluxo can create it again later.
    ''' </summary>
    Public Sub RetirarFluxoParticularParaAcerto(romaneioId As Integer)
        If romaneioId <= 0 Then Throw New ArgumentException("Particular invalido para acerto.")

        Using connection = OpenConnection()
            Using transaction = connection.BeginTransaction()
                DeleteFluxoCaixaOrigem(connection, transaction, "ParticularProdutos", romaneioId)
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads the romaneio's number, buyer, seller, goods total (sum of Quantidade ×
    ''' ValorQuantidade) and fundo rural total. If no romaneio has that Id, no row is returned and
    ''' the defaults of a new TotaisParticularFluxo come back.
    ''' </summary>
    Private Shared Function GetTotaisParticularFluxo(connection As SqliteConnection, transaction As SqliteTransaction, romaneioId As Integer) As TotaisParticularFluxo
        Dim totais As New TotaisParticularFluxo()
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            ' Fundo rural discounts are summed in their own subquery before the join. Joining the
            ' discount table directly would repeat each discount once per item: with 3 items and
            ' discounts of 10 and 5, the total would be 45 instead of 15.
            command.CommandText = "
                SELECT r.Numero,
                       r.Comprador,
                       r.Vendedor,
                       COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS TotalMercadorias,
                       COALESCE(fr.FundoRural, 0) AS TotalFundoRural
                FROM Romaneios r
                LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
                LEFT JOIN (
                    SELECT RomaneioId, COALESCE(SUM(Valor), 0) AS FundoRural
                    FROM ParticularFundoRuralDescontos
                    GROUP BY RomaneioId
                ) fr ON fr.RomaneioId = r.Id
                WHERE r.Id = $romaneioId
                GROUP BY r.Id;"
            command.Parameters.AddWithValue("$romaneioId", romaneioId)
            Using reader = command.ExecuteReader()
                If reader.Read() Then
                    totais.Numero = reader.GetString(reader.GetOrdinal("Numero"))
                    totais.Cliente = reader.GetString(reader.GetOrdinal("Comprador"))
                    totais.Vendedor = reader.GetString(reader.GetOrdinal("Vendedor"))
                    ' SQLite returns these sums as REAL, so they are read as Double and converted
                    ' to Decimal.
                    totais.TotalMercadorias = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("TotalMercadorias")))
                    totais.TotalFundoRural = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("TotalFundoRural")))
                End If
            End Using
        End Using
        Return totais
    End Function

    ' Recebimentos, cadastros basicos e exclusoes comuns entre as telas.
    Public Sub AddProdutoRecebido(
        dataRecebimento As Date,
        produtor As String,
        lote As String,
        tipoUnidade As String,
        quantidade As Decimal,
        pesoUnitarioKg As Decimal,
        motorista As String,
        veiculo As String,
        valorFreteRoca As Decimal,
        valorSacaProdutor As Decimal,
        Optional mediaSacasPorBagInformada As Decimal = 0D)

        Using connection = OpenConnection()
            EnsureProdutor(connection, produtor)

            Dim quantidadeKg = CalculateQuantidadeKg(tipoUnidade, quantidade, pesoUnitarioKg)
            ' Any non-positive informed average is stored as 0.
            Dim mediaSacasPorBag = If(mediaSacasPorBagInformada > 0D, mediaSacasPorBagInformada, 0D)
            Using command = connection.CreateCommand()
                command.CommandText = "
                    INSERT INTO ProdutoRecebido (DataRecebimento, Produtor, Lote, TipoUnidade, Quantidade, PesoUnitarioKg, Motorista, Veiculo, ValorFreteRoca, ValorSacaProdutor, QuantidadeKg, SaldoKg, MediaSacasPorBag, CriadoEm)
                    VALUES ($dataRecebimento, $produtor, $lote, $tipoUnidade, $quantidade, $pesoUnitarioKg, $motorista, $veiculo, $valorFreteRoca, $valorSacaProdutor, $quantidadeKg, $saldoKg, $mediaSacasPorBag, $criadoEm);"
                command.Parameters.AddWithValue("$dataRecebimento", dataRecebimento.ToString("yyyy-MM-dd"))
                command.Parameters.AddWithValue("$produtor", produtor.Trim())
                command.Parameters.AddWithValue("$lote", (If(lote, "")).Trim())
                command.Parameters.AddWithValue("$tipoUnidade", tipoUnidade)
                command.Parameters.AddWithValue("$quantidade", quantidade)
                command.Parameters.AddWithValue("$pesoUnitarioKg", pesoUnitarioKg)
                command.Parameters.AddWithValue("$motorista", (If(motorista, "")).Trim())
                command.Parameters.AddWithValue("$veiculo", (If(veiculo, "")).Trim())
                command.Parameters.AddWithValue("$valorFreteRoca", valorFreteRoca)
                command.Parameters.AddWithValue("$valorSacaProdutor", valorSacaProdutor)
                command.Parameters.AddWithValue("$quantidadeKg", quantidadeKg)
                ' A new receipt starts with its whole weight still available.
                command.Parameters.AddWithValue("$saldoKg", quantidadeKg)
                command.Parameters.AddWithValue("$mediaSacasPorBag", mediaSacasPorBag)
                command.Parameters.AddWithValue("$criadoEm", Date.UtcNow.ToString("O"))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Converts the received quantity to kg by exact, case-sensitive match on the unit name. For
    ''' example, 10 "Toneladas" gives 10000 kg, "Granel kg" is taken as already in kg, and any other
    ''' unit multiplies by the unit weight (20 units of 60 kg gives 1200 kg).
    ''' </summary>
    Private Shared Function CalculateQuantidadeKg(tipoUnidade As String, quantidade As Decimal, pesoUnitarioKg As Decimal) As Decimal
        Select Case tipoUnidade
            Case "Granel kg"
                Return quantidade
            Case "Toneladas"
                Return quantidade * 1000D
            Case Else
                Return quantidade * pesoUnitarioKg
        End Select
    End Function

    ''' <summary>
    ''' Hard-deletes one row by Id from a whitelisted table. The whitelist is what limits the table
    ''' name, since it is interpolated into the SQL. Deleting from FluxoCaixa also recalculates
    ''' producer credits in the same transaction.
    ''' </summary>
    Public Sub DeleteById(tableName As String, id As Integer)
        Dim allowedTables = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "Romaneios",
            "RomaneioItens",
            "RetiradasPrestacao",
            "ProdutoRecebido",
            "FluxoCaixa"
        }

        If Not allowedTables.Contains(tableName) Then
            Throw New ArgumentException("Tabela invalida.")
        End If

        Using connection = OpenConnection()
            ' Foreign-key enforcement is a per-connection SQLite setting and has no effect once a
            ' transaction is open, so it is set before BeginTransaction for this delete.
            Execute(connection, "PRAGMA foreign_keys = ON;")
            Using transaction = connection.BeginTransaction()
                Using command = connection.CreateCommand()
                    command.Transaction = transaction
                    command.CommandText = $"DELETE FROM {tableName} WHERE Id = $id;"
                    command.Parameters.AddWithValue("$id", id)
                    command.ExecuteNonQuery()
                End Using
                If StringComparer.OrdinalIgnoreCase.Equals(tableName, "FluxoCaixa") Then RecalcularCreditosProdutores(connection, transaction)
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deactivates a record by setting Ativo to 0, and the row stays in the table. The table name
    ''' is interpolated, so the allowedTables list below limits it.
    ''' </summary>
    Public Sub DeleteCadastro(tableName As String, id As Integer)
        Dim allowedTables = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "Produtores",
            "Clientes",
            "Usuarios",
            "Produtos",
            "Motoristas",
            "Veiculos",
            "Remetentes"
        }

        If Not allowedTables.Contains(tableName) Then
            Throw New ArgumentException("Cadastro invalido.")
        End If

        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                If tableName = "Usuarios" Then
                    ' The row whose Usuario is 'master' is excluded, so that account cannot be
                    ' deactivated here. An unmatched Id simply affects no rows.
                    command.CommandText = "UPDATE Usuarios SET Ativo = 0 WHERE Id = $id AND Usuario <> 'master';"
                Else
                    command.CommandText = $"UPDATE {tableName} SET Ativo = 0 WHERE Id = $id;"
                End If
                command.Parameters.AddWithValue("$id", id)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Decreases stock and requires the product to exist with enough balance.
    ''' </summary>
    Private Shared Sub BaixarEstoqueProduto(connection As SqliteConnection, transaction As SqliteTransaction, nomeProduto As String, quantidade As Decimal)
        AlterarEstoqueProduto(connection, transaction, nomeProduto, -quantidade, True)
    End Sub

    ''' <summary>
    ''' Returns the saca price from the most recent receipt (by date, then Id) of this producer and
    ''' lot that has a positive price. It returns 0 when there is none, e.g. when only zero-priced
    ''' receipts exist.
    ''' </summary>
    Private Shared Function GetValorSacaProdutor(connection As SqliteConnection, transaction As SqliteTransaction, produtor As String, lote As String) As Decimal
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "
                SELECT COALESCE(ValorSacaProdutor, 0)
                FROM ProdutoRecebido
                WHERE Produtor = $produtor AND Lote = $lote AND ValorSacaProdutor > 0
                ORDER BY DataRecebimento DESC, Id DESC
                LIMIT 1;"
            command.Parameters.AddWithValue("$produtor", (If(produtor, "")).Trim())
            command.Parameters.AddWithValue("$lote", (If(lote, "")).Trim())
            Dim value = command.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then Return 0D
            Return Convert.ToDecimal(value)
        End Using
    End Function

    ''' <summary>
    ''' Adds stock back. Unlike the decrease, an unknown product is skipped silently.
    ''' </summary>
    Private Shared Sub DevolverEstoqueProduto(connection As SqliteConnection, transaction As SqliteTransaction, nomeProduto As String, quantidade As Decimal)
        AlterarEstoqueProduto(connection, transaction, nomeProduto, quantidade, False)
    End Sub

    ''' <summary>
    ''' Applies a signed stock adjustment to the active product matched by case-insensitive name. A
    ''' blank name or a zero adjustment does nothing. With exigirSaldo, a missing product or a
    ''' result below zero throws before any write.
    ''' </summary>
    Private Shared Sub AlterarEstoqueProduto(connection As SqliteConnection, transaction As SqliteTransaction, nomeProduto As String, ajuste As Decimal, exigirSaldo As Boolean)
        Dim produto = (If(nomeProduto, "")).Trim()
        If String.IsNullOrWhiteSpace(produto) OrElse ajuste = 0D Then Return

        Dim estoqueAtual As Decimal?
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "SELECT QuantidadeEstoque FROM Produtos WHERE LOWER(Nome) = LOWER($nome) AND Ativo = 1 LIMIT 1;"
            command.Parameters.AddWithValue("$nome", produto)
            Dim value = command.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then
                If exigirSaldo Then Throw New InvalidOperationException($"Produto/sacaria '{produto}' nao cadastrado.")
                Return
            End If
            estoqueAtual = Convert.ToDecimal(value)
        End Using

        ' Example: stock 10 with adjustment -12 would give -2 and is rejected, while -10 brings
        ' stock to exactly 0 and is allowed.
        If exigirSaldo AndAlso estoqueAtual.Value + ajuste < 0D Then
            Throw New InvalidOperationException($"Saldo insuficiente para a sacaria '{produto}'. Disponivel: {estoqueAtual.Value:N2} sacos.")
        End If

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            ' Increments relative to the stored value inside the caller's transaction, so the
            ' check above and this write see the same data.
            command.CommandText = "UPDATE Produtos SET QuantidadeEstoque = QuantidadeEstoque + $ajuste WHERE LOWER(Nome) = LOWER($nome) AND Ativo = 1;"
            command.Parameters.AddWithValue("$ajuste", ajuste)
            command.Parameters.AddWithValue("$nome", produto)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' True only when the flag is 1. A missing romaneio makes ExecuteScalar return Nothing, which
    ''' converts to 0 and gives False.
    ''' </summary>
    Private Shared Function RomaneioEstoqueBaixado(connection As SqliteConnection, transaction As SqliteTransaction, romaneioId As Integer) As Boolean
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "SELECT EstoqueBaixado FROM Romaneios WHERE Id = $id;"
            command.Parameters.AddWithValue("$id", romaneioId)
            Return Convert.ToInt32(command.ExecuteScalar()) = 1
        End Using
    End Function

    ''' <summary>
    ''' Sums the romaneio's item weights per producer and lot, then passes each total to
    ''' BaixarEstoqueEntrada. For example, items of 10 × 60 kg and 5 × 50 kg from the same producer
    ''' and lot produce a single call with 850 kg.
    ''' </summary>
    Private Shared Sub BaixarEstoqueRomaneio(connection As SqliteConnection, transaction As SqliteTransaction, romaneioId As Integer)
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "
                SELECT Produtor, Lote, SUM(Quantidade * PesoUnitarioKg) AS TotalKg
                FROM RomaneioItens
                WHERE RomaneioId = $id
                GROUP BY Produtor, Lote;"
            command.Parameters.AddWithValue("$id", romaneioId)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim produtor = reader.GetString(reader.GetOrdinal("Produtor"))
                    Dim lote = reader.GetString(reader.GetOrdinal("Lote"))
                    ' The SUM is returned by SQLite as REAL, hence the Double read before
                    ' converting to Decimal.
                    Dim totalKg = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("TotalKg")))
                    BaixarEstoqueEntrada(connection, transaction, produtor, lote, totalKg)
                End While
            End Using
        End Using
    End Sub

End Class
