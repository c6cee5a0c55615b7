' Writes to the SQLite database through Microsoft.Data.Sqlite. It upserts Motoristas, Veiculos and
' Usuarios, creates Romaneios and changes their status, adds, edits and deletes RomaneioItens,
' recalculates FluxoCaixa totals and records retiradas. Every method except the short
' AddFluxoCaixa overload opens its own connection with OpenConnection and disposes it before
' returning, so no state is kept between calls. Methods that move stock or producer credit
' alongside a row change run in one transaction and pass it to helpers such as
' BaixarEstoqueRomaneio, AddCreditoProdutor and DevolverEstoqueProduto, so all of those writes
' commit or roll back together. The Particular item methods only edit RomaneioItens and never
' touch stock or credit.
Imports Microsoft.Data.Sqlite

Partial Public Class RomaneioRepository
    ''' <summary>
    ''' Upserts a driver keyed on the trimmed Nome, so " Joao " and "Joao" land on the same row.
    ''' Null arguments become empty strings rather than database NULLs.
    ''' </summary>
    Public Sub AddMotorista(nome As String,
                            documento As String,
                            cnh As String,
                            categoria As String,
                            telefone As String,
                            cep As String,
                            cidade As String,
                            observacoes As String)
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                ' ON CONFLICT(Nome) only works if Nome has a unique index or constraint, because
                ' SQLite requires one for an upsert target. On conflict every field is
                ' overwritten, including with empty strings, and Ativo is set back to 1. CriadoEm
                ' is missing from the update list, so the first insert's timestamp survives later
                ' calls.
                command.CommandText = "
                    INSERT INTO Motoristas (Nome, Documento, Cnh, Categoria, Telefone, Cep, Cidade, Observacoes, Ativo, CriadoEm)
                    VALUES ($nome, $documento, $cnh, $categoria, $telefone, $cep, $cidade, $observacoes, 1, $criadoEm)
                    ON CONFLICT(Nome) DO UPDATE SET
                        Documento = excluded.Documento,
                        Cnh = excluded.Cnh,
                        Categoria = excluded.Categoria,
                        Telefone = excluded.Telefone,
                        Cep = excluded.Cep,
                        Cidade = excluded.Cidade,
                        Observacoes = excluded.Observacoes,
                        Ativo = 1;"
                command.Parameters.AddWithValue("$nome", If(nome, "").Trim())
                command.Parameters.AddWithValue("$documento", If(documento, "").Trim())
                command.Parameters.AddWithValue("$cnh", If(cnh, "").Trim())
                command.Parameters.AddWithValue("$categoria", If(categoria, "").Trim())
                command.Parameters.AddWithValue("$telefone", If(telefone, "").Trim())
                command.Parameters.AddWithValue("$cep", If(cep, "").Trim())
                command.Parameters.AddWithValue("$cidade", If(cidade, "").Trim())
                command.Parameters.AddWithValue("$observacoes", If(observacoes, "").Trim())
                ' The "O" round-trip format of a UTC time keeps the timestamps sortable as plain
                ' text.
                command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Upserts a vehicle keyed on the plate, with its freteiro data stored in the same row. A
    ''' repeated plate overwrites every freteiro field and reactivates the row.
    ''' </summary>
    Public Sub AddVeiculo(placa As String,
                          modelo As String,
                          freteiroNome As String,
                          freteiroDocumento As String,
                          freteiroTelefone As String,
                          freteiroCidade As String,
                          freteiroPix As String,
                          freteiroBanco As String,
                          observacoes As String)
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "
                    INSERT INTO Veiculos (Placa, Modelo, FreteiroNome, FreteiroDocumento, FreteiroTelefone, FreteiroCidade, FreteiroPix, FreteiroBanco, Observacoes, Ativo, CriadoEm)
                    VALUES ($placa, $modelo, $freteiroNome, $freteiroDocumento, $freteiroTelefone, $freteiroCidade, $freteiroPix, $freteiroBanco, $observacoes, 1, $criadoEm)
                    ON CONFLICT(Placa) DO UPDATE SET
                        Modelo = excluded.Modelo,
                        FreteiroNome = excluded.FreteiroNome,
                        FreteiroDocumento = excluded.FreteiroDocumento,
                        FreteiroTelefone = excluded.FreteiroTelefone,
                        FreteiroCidade = excluded.FreteiroCidade,
                        FreteiroPix = excluded.FreteiroPix,
                        FreteiroBanco = excluded.FreteiroBanco,
                        Observacoes = excluded.Observacoes,
                        Ativo = 1;"
                ' The plate is trimmed and upper-cased with the invariant culture before it
                ' reaches the conflict check. For example, " abc1d23" and "ABC1D23" resolve to the
                ' same Veiculos row instead of creating two.
                command.Parameters.AddWithValue("$placa", If(placa, "").Trim().ToUpperInvariant())
                command.Parameters.AddWithValue("$modelo", If(modelo, "").Trim())
                command.Parameters.AddWithValue("$freteiroNome", If(freteiroNome, "").Trim())
                command.Parameters.AddWithValue("$freteiroDocumento", If(freteiroDocumento, "").Trim())
                command.Parameters.AddWithValue("$freteiroTelefone", If(freteiroTelefone, "").Trim())
                command.Parameters.AddWithValue("$freteiroCidade", If(freteiroCidade, "").Trim())
                command.Parameters.AddWithValue("$freteiroPix", If(freteiroPix, "").Trim())
                command.Parameters.AddWithValue("$freteiroBanco", If(freteiroBanco, "").Trim())
                command.Parameters.AddWithValue("$observacoes", If(observacoes, "").Trim())
                command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Creates or overwrites a user keyed on Usuario, always with Perfil 'Vendedor'. An existing
    ''' row whose Perfil was anything else is reset to 'Vendedor' by the update branch.
    ''' </summary>
    Public Sub AddUsuario(usuario As String, nome As String, documento As String, senha As String)
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "
                    INSERT INTO Usuarios (Usuario, Nome, Documento, SenhaHash, Perfil, Ativo, CriadoEm)
                    VALUES ($usuario, $nome, $documento, $senhaHash, 'Vendedor', 1, $criadoEm)
                    ON CONFLICT(Usuario) DO UPDATE SET
                        Nome = excluded.Nome,
                        Documento = excluded.Documento,
                        SenhaHash = excluded.SenhaHash,
                        Perfil = 'Vendedor',
                        Ativo = 1;"
                ' Unlike documento, usuario and nome are not coalesced, so a Nothing value throws
                ' before any SQL runs.
                command.Parameters.AddWithValue("$usuario", usuario.Trim())
                command.Parameters.AddWithValue("$nome", nome.Trim())
                command.Parameters.AddWithValue("$documento", If(documento, "").Trim())
                ' Only the output of PasswordSecurity.Hash is stored, and each call replaces the
                ' stored hash for an existing user.
                command.Parameters.AddWithValue("$senhaHash", PasswordSecurity.Hash(senha))
                command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sets the password hash and reactivates the account whose name matches 'master' in any letter
    ''' case. If no such row exists, the UPDATE affects nothing and no error is raised.
    ''' </summary>
    Public Sub ChangeMasterPassword(newPassword As String)
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "
                    UPDATE Usuarios
                    SET SenhaHash = $senhaHash,
                        Ativo = 1
                    WHERE LOWER(Usuario) = 'master';"
                command.Parameters.AddWithValue("$senhaHash", PasswordSecurity.Hash(newPassword))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns True when at least one active user other than the one named exactly 'master' exists.
    ''' </summary>
    Public Function HasActiveVendedores() As Boolean
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                ' This comparison is case-sensitive, unlike the LOWER() match used in
                ' ChangeMasterPassword.
                command.CommandText = "SELECT COUNT(1) FROM Usuarios WHERE Usuario <> 'master' AND Ativo = 1;"
                Return Convert.ToInt32(command.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A romaneio counts as closed if its Status text is 'Fechado' or its stock has been deducted,
    ''' so either marker alone makes this return True.
    ''' </summary>
    Public Function HasRomaneioFechado() As Boolean
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "SELECT COUNT(1) FROM Romaneios WHERE Status = 'Fechado' OR EstoqueBaixado = 1;"
                Return Convert.ToInt32(command.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Inserts a new romaneio and returns its database Id, which is not the Numero.
    ''' </summary>
    Public Function AddRomaneio(info As RomaneioInfo) As Integer
        Using connection = OpenConnection()
            ' The numero is computed on this same connection just before the insert, separately
            ' from any value GetNextNumero returned earlier.
            Dim numero = NextNumero(connection)

            Using command = connection.CreateCommand()
                ' The INSERT and SELECT last_insert_rowid() share one command text. ExecuteScalar
                ' reads the first result row, which only the SELECT produces, so the new Id comes
                ' back in one round trip.
                command.CommandText = "
                    INSERT INTO Romaneios (Numero, Data, Produtor, Motorista, Placa, Origem, Destino, Variedade, Safra, Transportadora,
                        Comprador, Vendedor, ValorPagoProdutor, PedidoNota, Contato, Telefone, Status, Observacoes, CreatedAt)
                    VALUES ($numero, $data, $produtor, $motorista, $placa, $origem, $destino, $variedade, $safra, $transportadora,
                        $comprador, $vendedor, $valorPagoProdutor, $pedidoNota, $contato, $telefone, $status, $observacoes, $createdAt);
                    SELECT last_insert_rowid();"
                AddRomaneioParameters(command, info, numero)
                Return Convert.ToInt32(command.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Opens a connection only to compute the next numero, for example to show it before saving.
    ''' AddRomaneio computes the number again when it inserts.
    ''' </summary>
    Public Function GetNextNumero() As String
        Using connection = OpenConnection()
            Return NextNumero(connection)
        End Using
    End Function

    ''' <summary>
    ''' Changes a romaneio's status. Moving to 'Fechado' also deducts stock, but only once per
    ''' romaneio.
    ''' </summary>
    Public Sub UpdateStatus(romaneioId As Integer, status As String)
        Using connection = OpenConnection()
            Using transaction = connection.BeginTransaction()
                ' The 'Fechado' match ignores case. The EstoqueBaixado check makes a repeated
                ' close skip the deduction, so stock is never taken twice for the same romaneio.
                If String.Equals(status, "Fechado", StringComparison.OrdinalIgnoreCase) AndAlso
                   Not RomaneioEstoqueBaixado(connection, transaction, romaneioId) Then
                    BaixarEstoqueRomaneio(connection, transaction, romaneioId)

                    ' The status and EstoqueBaixado = 1 are written in the same transaction as the
                    ' stock deduction. A later EstornarRomaneio or DeleteRomaneio relies on that
                    ' flag to know that stock must be returned.
                    Using updateCommand = connection.CreateCommand()
                        updateCommand.Transaction = transaction
                        updateCommand.CommandText = "UPDATE Romaneios SET Status = $status, EstoqueBaixado = 1 WHERE Id = $id;"
                        updateCommand.Parameters.AddWithValue("$status", status)
                        updateCommand.Parameters.AddWithValue("$id", romaneioId)
                        updateCommand.ExecuteNonQuery()
                    End Using
                Else
                    ' Any other status, or 'Fechado' on an already deducted romaneio, only changes
                    ' the text. Moving away from 'Fechado' here does not return stock;
                    ' EstornarRomaneio does that.
                    Using command = connection.CreateCommand()
                        command.Transaction = transaction
                        command.CommandText = "UPDATE Romaneios SET Status = $status WHERE Id = $id;"
                        command.Parameters.AddWithValue("$status", status)
                        command.Parameters.AddWithValue("$id", romaneioId)
                        command.ExecuteNonQuery()
                    End Using
                End If

                ' Without this commit, disposing the transaction rolls back both the stock change
                ' and the status update.
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reverses a close: it returns the romaneio's stock, reopens it as 'Aberto' and clears
    ''' EstoqueBaixado, all in one transaction.
    ''' </summary>
    Public Sub EstornarRomaneio(romaneioId As Integer)
        Using connection = OpenConnection()
            Using transaction = connection.BeginTransaction()
                ' The throw happens before any write, and the uncommitted transaction is rolled
                ' back on dispose. Estornar on an open or already reversed romaneio therefore
                ' leaves the data unchanged.
                If Not RomaneioEstoqueBaixado(connection, transaction, romaneioId) Then
                    Throw New InvalidOperationException("Este romaneio nao esta fechado ou ja foi estornado.")
                End If

                ' Stock is returned before the flag is cleared, so both writes commit together. A
                ' second call then fails the check above instead of returning the stock twice.
                DevolverEstoqueRomaneio(connection, transaction, romaneioId)

                Using command = connection.CreateCommand()
                    command.Transaction = transaction
                    command.CommandText = "UPDATE Romaneios SET Status = 'Aberto', EstoqueBaixado = 0 WHERE Id = $id;"
                    command.Parameters.AddWithValue("$id", romaneioId)
                    command.ExecuteNonQuery()
                End Using

                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Inserts a regular item and, in the same transaction, credits the producer and deducts
    ''' packaging stock.
    ''' </summary>
    Public Sub AddItem(item As RomaneioItemInfo)
        Using connection = OpenConnection()
            Using transaction = connection.BeginTransaction()
                Using command = connection.CreateCommand()
                    command.Transaction = transaction
                    command.CommandText = "
                        INSERT INTO RomaneioItens (RomaneioId, Lote, Produtor, Variedade, Classificacao, TipoEmbalagem, Quantidade, PesoUnitarioKg, ValorQuantidade, Observacoes)
                        VALUES ($romaneioId, $lote, $produtor, $variedade, $classificacao, $tipoEmbalagem, $quantidade, $pesoUnitarioKg, $valorQuantidade, $observacoes);"
                    command.Parameters.AddWithValue("$romaneioId", item.RomaneioId)
                    command.Parameters.AddWithValue("$lote", item.Lote)
                    command.Parameters.AddWithValue("$produtor", item.Produtor)
                    ' Only Variedade is coalesced and trimmed. The other strings are passed as
                    ' given, so a Nothing value there reaches the parameter unchanged.
                    command.Parameters.AddWithValue("$variedade", If(item.Variedade, "").Trim())
                    command.Parameters.AddWithValue("$classificacao", item.Classificacao)
                    command.Parameters.AddWithValue("$tipoEmbalagem", item.TipoEmbalagem)
                    command.Parameters.AddWithValue("$quantidade", item.Quantidade)
                    command.Parameters.AddWithValue("$pesoUnitarioKg", item.PesoUnitarioKg)
                    command.Parameters.AddWithValue("$valorQuantidade", item.ValorQuantidade)
                    command.Parameters.AddWithValue("$observacoes", item.Observacoes)
                    command.ExecuteNonQuery()
                End Using

                ' The credit is the quantity times the per-sack value looked up for this producer
                ' and lot. For example, 10 sacks at 50 gives a credit of 500. The lookup runs
                ' inside the transaction, so it sees the row just inserted.
                Dim creditoProdutor = item.Quantidade * GetValorSacaProdutor(connection, transaction, item.Produtor, item.Lote)
                AddCreditoProdutor(connection, transaction, item.Produtor, creditoProdutor)
                ' Packaging stock for TipoEmbalagem goes down by the item's Quantidade. DeleteItem
                ' undoes this with DevolverEstoqueProduto for the same amount.
                BaixarEstoqueProduto(connection, transaction, item.TipoEmbalagem, item.Quantidade)

                ' The item row, the producer credit and the stock change become visible together,
                ' or none of them if any step throws.
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Inserts an item for a Particular romaneio without changing stock, producer credit or
    ''' FluxoCaixa.
    ''' </summary>
    Public Sub AddParticularItem(item As RomaneioItemInfo)
        ' Rejects a missing item or a non-positive RomaneioId before opening a connection. All
        ' text fields are then trimmed, with Nothing treated as empty.
        If item Is Nothing OrElse item.RomaneioId <= 0 Then
            Throw New ArgumentException("Romaneio invalido.")
        End If

        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "
                    INSERT INTO RomaneioItens (RomaneioId, Lote, Produtor, Variedade, Classificacao, TipoEmbalagem, Quantidade, PesoUnitarioKg, ValorQuantidade, Observacoes)
                    VALUES ($romaneioId, $lote, $produtor, $variedade, $classificacao, $tipoEmbalagem, $quantidade, $pesoUnitarioKg, $valorQuantidade, $observacoes);"
                command.Parameters.AddWithValue("$romaneioId", item.RomaneioId)
                command.Parameters.AddWithValue("$lote", If(item.Lote, "").Trim())
                command.Parameters.AddWithValue("$produtor", If(item.Produtor, "").Trim())
                command.Parameters.AddWithValue("$variedade", If(item.Variedade, "").Trim())
                command.Parameters.AddWithValue("$classificacao", If(item.Classificacao, "").Trim())
                command.Parameters.AddWithValue("$tipoEmbalagem", If(item.TipoEmbalagem, "").Trim())
                command.Parameters.AddWithValue("$quantidade", item.Quantidade)
                command.Parameters.AddWithValue("$pesoUnitarioKg", item.PesoUnitarioKg)
                command.Parameters.AddWithValue("$valorQuantidade", item.ValorQuantidade)
                command.Parameters.AddWithValue("$observacoes", If(item.Observacoes, "").Trim())
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Overwrites every column of an existing item, including RomaneioId, so it can also move the
    ''' item to another romaneio. Stock and credit are not adjusted.
    ''' </summary>
    Public Sub UpdateParticularItem(itemId As Integer, item As RomaneioItemInfo)
        If itemId <= 0 Then
            Throw New ArgumentException("Item invalido.")
        End If

        If item Is Nothing OrElse item.RomaneioId <= 0 Then
            Throw New ArgumentException("Romaneio invalido.")
        End If

        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                ' An Id that matches no row updates nothing and raises no error.
                command.CommandText = "
                    UPDATE RomaneioItens
                    SET RomaneioId = $romaneioId,
                        Lote = $lote,
                        Produtor = $produtor,
                        Variedade = $variedade,
                        Classificacao = $classificacao,
                        TipoEmbalagem = $tipoEmbalagem,
                        Quantidade = $quantidade,
                        PesoUnitarioKg = $pesoUnitarioKg,
                        ValorQuantidade = $valorQuantidade,
                        Observacoes = $observacoes
                    WHERE Id = $id;"
                command.Parameters.AddWithValue("$id", itemId)
                command.Parameters.AddWithValue("$romaneioId", item.RomaneioId)
                command.Parameters.AddWithValue("$lote", If(item.Lote, "").Trim())
                command.Parameters.AddWithValue("$produtor", If(item.Produtor, "").Trim())
                command.Parameters.AddWithValue("$variedade", If(item.Variedade, "").Trim())
                command.Parameters.AddWithValue("$classificacao", If(item.Classificacao, "").Trim())
                command.Parameters.AddWithValue("$tipoEmbalagem", If(item.TipoEmbalagem, "").Trim())
                command.Parameters.AddWithValue("$quantidade", item.Quantidade)
                command.Parameters.AddWithValue("$pesoUnitarioKg", item.PesoUnitarioKg)
                command.Parameters.AddWithValue("$valorQuantidade", item.ValorQuantidade)
                command.Parameters.AddWithValue("$observacoes", If(item.Observacoes, "").Trim())
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Replaces only the unit value of one item. FluxoCaixa totals are recomputed only by
    ''' RefreshFluxoParticularValores.
    ''' </summary>
    Public Sub UpdateParticularItemValor(itemId As Integer, valorQuantidade As Decimal)
        If itemId <= 0 Then
            Throw New ArgumentException("Item invalido.")
        End If

        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "
                    UPDATE RomaneioItens
                    SET ValorQuantidade = $valorQuantidade
                    WHERE Id = $id;"
                command.Parameters.AddWithValue("$id", itemId)
                command.Parameters.AddWithValue("$valorQuantidade", valorQuantidade)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Recomputes the 'ParticularProdutos' FluxoCaixa entry for one romaneio from its items and its
    ''' fundo rural discounts.
    ''' </summary>
    Public Sub RefreshFluxoParticularValores(romaneioId As Integer)
        If romaneioId <= 0 Then
            Throw New ArgumentException("Particular invalido.")
        End If

        Using connection = OpenConnection()
            Using transaction = connection.BeginTransaction()
                Dim totalItens As Decimal = 0D
                Dim totalDescontos As Decimal = 0D

                Using command = connection.CreateCommand()
                    command.Transaction = transaction
                    ' The LEFT JOIN with COALESCE returns one row even for a romaneio with no
                    ' items, giving a TotalItens of 0. A romaneio Id that does not exist returns
                    ' no row at all.
                    command.CommandText = "
                        SELECT COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS TotalItens,
                               COALESCE(SUM(i.Quantidade), 0) AS TotalSacos,
                               COALESCE(r.ValorFrete, 0) AS ValorFrete
                        FROM Romaneios r
                        LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
                        WHERE r.Id = $romaneioId
                        GROUP BY r.Id;"
                    command.Parameters.AddWithValue("$romaneioId", romaneioId)

                    Using reader = command.ExecuteReader()
                        If reader.Read() Then
                            ' SUM of the products comes back as a double and is converted to
                            ' Decimal. If no row was read, totalItens stays 0.
                            totalItens = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("TotalItens")))
                        End If
                    End Using
                End Using

                Using descontoCommand = connection.CreateCommand()
                    descontoCommand.Transaction = transaction
                    descontoCommand.CommandText = "SELECT COALESCE(SUM(Valor), 0) FROM ParticularFundoRuralDescontos WHERE RomaneioId = $romaneioId;"
                    descontoCommand.Parameters.AddWithValue("$romaneioId", romaneioId)
                    Dim descontoValue = descontoCommand.ExecuteScalar()

                    ' COALESCE already turns an empty sum into 0. This check also guards against a
                    ' null or DBNull result before the conversion.
                    If descontoValue IsNot Nothing AndAlso descontoValue IsNot DBNull.Value Then
                        totalDescontos = Convert.ToDecimal(descontoValue)
                    End If
                End Using

                ' The net value is clamped at zero. For example, items 100 x 80 = 8000 minus
                ' discounts of 120 gives 7880, while discounts of 9000 give 0 instead of -8000.
                Dim valorLiquido = Math.Max(0D, totalItens - totalDescontos)

                Using updateFluxoCommand = connection.CreateCommand()
                    updateFluxoCommand.Transaction = transaction
                    ' Valor and ValorLiquido both receive the clamped net value, and ValorBruto
                    ' receives the gross total. Only rows with Origem 'ParticularProdutos' for
                    ' this romaneio change; if none exists, nothing is inserted.
                    updateFluxoCommand.CommandText = "
                        UPDATE FluxoCaixa
                        SET Valor = $valor,
                            ValorBruto = $valorBruto,
                            Descontos = $descontos,
                            ValorLiquido = $valorLiquido
                        WHERE Origem = 'ParticularProdutos'
                          AND ReferenciaId = $romaneioId;"
                    updateFluxoCommand.Parameters.AddWithValue("$valor", valorLiquido)
                    updateFluxoCommand.Parameters.AddWithValue("$valorBruto", totalItens)
                    updateFluxoCommand.Parameters.AddWithValue("$descontos", totalDescontos)
                    updateFluxoCommand.Parameters.AddWithValue("$valorLiquido", valorLiquido)
                    updateFluxoCommand.Parameters.AddWithValue("$romaneioId", romaneioId)
                    updateFluxoCommand.ExecuteNonQuery()
                End Using

                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Removes an item row only, with no stock, credit or FluxoCaixa adjustment and no transaction.
    ''' An unknown Id deletes nothing.
    ''' </summary>
    Public Sub DeleteParticularItem(itemId As Integer)
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "DELETE FROM RomaneioItens WHERE Id = $id;"
                command.Parameters.AddWithValue("$id", itemId)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes a regular item and reverses what AddItem and the close did: producer credit,
    ''' packaging stock and, if the romaneio was deducted, the entry stock for that lot.
    ''' </summary>
    Public Sub DeleteItem(itemId As Integer)
        Using connection = OpenConnection()
            Using transaction = connection.BeginTransaction()
                ' These locals hold the item's values so they are still available after the row is
                ' deleted.
                Dim romaneioId = 0
                Dim produtor As String = ""
                Dim lote As String = ""
                Dim tipoEmbalagem As String = ""
                Dim creditoProdutor As Decimal = 0D
                Dim quantidade As Decimal = 0D
                Dim pesoUnitario As Decimal = 0D

                Using readCommand = connection.CreateCommand()
                    readCommand.Transaction = transaction
                    readCommand.CommandText = "SELECT RomaneioId, Produtor, Lote, TipoEmbalagem, Quantidade, PesoUnitarioKg, ValorQuantidade FROM RomaneioItens WHERE Id = $id;"
                    readCommand.Parameters.AddWithValue("$id", itemId)

                    Using reader = readCommand.ExecuteReader()
                        ' A missing item returns here before any write, and the transaction is
                        ' disposed uncommitted, so nothing changes.
                        If Not reader.Read() Then
                            Return
                        End If

                        romaneioId = reader.GetInt32(reader.GetOrdinal("RomaneioId"))
                        produtor = reader.GetString(reader.GetOrdinal("Produtor"))
                        lote = reader.GetString(reader.GetOrdinal("Lote"))
                        tipoEmbalagem = reader.GetString(reader.GetOrdinal("TipoEmbalagem"))
                        quantidade = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("Quantidade")))
                        pesoUnitario = Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("PesoUnitarioKg")))
                    End Using
                End Using

                ' The credit is recomputed from the current per-sack value for the producer and
                ' lot, not from a stored amount. If that value changed since AddItem, the reversal
                ' differs from the original credit.
                creditoProdutor = quantidade * GetValorSacaProdutor(connection, transaction, produtor, lote)

                ' Entry stock goes back only for a romaneio whose stock was deducted, by quantity
                ' times unit weight. For example, 20 sacks of 60 kg return 1200 kg.
                If RomaneioEstoqueBaixado(connection, transaction, romaneioId) Then
                    DevolverEstoqueEntrada(connection, transaction, produtor, lote, quantidade * pesoUnitario)
                End If

                Using deleteCommand = connection.CreateCommand()
                    deleteCommand.Transaction = transaction
                    deleteCommand.CommandText = "DELETE FROM RomaneioItens WHERE Id = $id;"
                    deleteCommand.Parameters.AddWithValue("$id", itemId)
                    deleteCommand.ExecuteNonQuery()
                End Using

                ' The negated credit takes back the producer's balance. Packaging stock is then
                ' returned by the same Quantidade that AddItem deducted.
                AddCreditoProdutor(connection, transaction, produtor, -creditoProdutor)
                DevolverEstoqueProduto(connection, transaction, tipoEmbalagem, quantidade)

                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes a romaneio, first returning its stock if it had been deducted.
    ''' </summary>
    Public Sub DeleteRomaneio(romaneioId As Integer)
        Using connection = OpenConnection()
            Execute(connection, "PRAGMA foreign_keys = ON;")

            Using transaction = connection.BeginTransaction()
                ' Stock is returned before the delete, while the romaneio and its items can still
                ' be read inside the transaction.
                If RomaneioEstoqueBaixado(connection, transaction, romaneioId) Then
                    DevolverEstoqueRomaneio(connection, transaction, romaneioId)
                End If

                Using command = connection.CreateCommand()
                    command.Transaction = transaction
                    command.CommandText = "DELETE FROM Romaneios WHERE Id = $id;"
                    command.Parameters.AddWithValue("$id", romaneioId)
                    command.ExecuteNonQuery()
                End Using

                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes an issued Particular romaneio together with its FluxoCaixa entries and fundo rural
    ''' discounts, all in one transaction.
    ''' </summary>
    Public Sub DeleteParticularEmitido(romaneioId As Integer)
        Using connection = OpenConnection()
            Execute(connection, "PRAGMA foreign_keys = ON;")

            Using transaction = connection.BeginTransaction()
                Dim exists As Boolean
                ' An unknown Id throws before any write, and the uncommitted transaction is rolled
                ' back on dispose.
                Using existsCommand = connection.CreateCommand()
                    existsCommand.Transaction = transaction
                    existsCommand.CommandText = "SELECT COUNT(*) FROM Romaneios WHERE Id = $id;"
                    existsCommand.Parameters.AddWithValue("$id", romaneioId)
                    exists = Convert.ToInt32(existsCommand.ExecuteScalar()) > 0
                End Using

                If Not exists Then
                    Throw New InvalidOperationException("Particular emitido nao encontrado.")
                End If

                If RomaneioEstoqueBaixado(connection, transaction, romaneioId) Then
                    DevolverEstoqueRomaneio(connection, transaction, romaneioId)
                End If

                ' Only FluxoCaixa rows with these four Particular Origem values and this
                ' ReferenciaId are removed. Entries from other origins that share the same
                ' ReferenciaId stay.
                Using deleteFluxoCommand = connection.CreateCommand()
                    deleteFluxoCommand.Transaction = transaction
                    deleteFluxoCommand.CommandText = "DELETE FROM FluxoCaixa WHERE ReferenciaId = $id AND Origem IN ('ParticularProdutos', 'ParticularFrete', 'ParticularCreditoProdutor', 'ParticularFreteProdutor');"
                    deleteFluxoCommand.Parameters.AddWithValue("$id", romaneioId)
                    deleteFluxoCommand.ExecuteNonQuery()
                End Using

                ' Discount rows are removed explicitly rather than relying on a foreign key
                ' cascade.
                Using descontosCommand = connection.CreateCommand()
                    descontosCommand.Transaction = transaction
                    descontosCommand.CommandText = "DELETE FROM ParticularFundoRuralDescontos WHERE RomaneioId = $id;"
                    descontosCommand.Parameters.AddWithValue("$id", romaneioId)
                    descontosCommand.ExecuteNonQuery()
                End Using

                Using deleteRomaneioCommand = connection.CreateCommand()
                    deleteRomaneioCommand.Transaction = transaction
                    deleteRomaneioCommand.CommandText = "DELETE FROM Romaneios WHERE Id = $id;"
                    deleteRomaneioCommand.Parameters.AddWithValue("$id", romaneioId)
                    deleteRomaneioCommand.ExecuteNonQuery()
                End Using

                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Records a withdrawal. Data keeps only the calendar date, while CriadoEm records the UTC
    ''' moment of insertion.
    ''' </summary>
    Public Sub AddRetirada(data As DateTime, tipo As String, nome As String, valor As Decimal, observacoes As String)
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "INSERT INTO RetiradasPrestacao (Data, Tipo, Nome, Valor, Observacoes, CriadoEm) VALUES ($data, $tipo, $nome, $valor, $observacoes, $criadoEm);"
                ' The "yyyy-MM-dd" text sorts and compares correctly as a string, and the time of
                ' day is dropped.
                command.Parameters.AddWithValue("$data", data.ToString("yyyy-MM-dd"))
                command.Parameters.AddWithValue("$tipo", tipo)
                command.Parameters.AddWithValue("$nome", nome)
                command.Parameters.AddWithValue("$valor", valor)
                command.Parameters.AddWithValue("$observacoes", observacoes)
                command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Shorthand that fills the longer AddFluxoCaixa overload with defaults.
    ''' </summary>
    Public Sub AddFluxoCaixa(data As DateTime, tipo As String, categoria As String, descricao As String, valor As Decimal, observacoes As String)
        ' Data is passed twice, the status text is 'Pendente', and valor is passed three times
        ' with 0D between them. The text slots are empty strings, one argument is Nothing and the
        ' last flag is False.
        AddFluxoCaixa(data, tipo, categoria, "", descricao, valor, data, Nothing, "Pendente", "", valor, 0D, valor, observacoes, "", False)
    End Sub

End Class
