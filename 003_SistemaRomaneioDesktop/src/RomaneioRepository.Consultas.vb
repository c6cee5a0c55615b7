' Read-side queries and a few small writes over the SQLite database: each public method opens its
' own connection through OpenConnection, runs one statement, and returns either a DataTable from
' QueryTable or a filled info object. The financial views all read FluxoCaixa, where a producer
' withdrawal (Origem 'SaqueCreditoProdutor') points through ReferenciaId at the credit row it
' draws from, so a credit's open balance is its Valor minus the sum of those withdrawals. Sync
' settings live in the single SyncConfig row with Id 1, which both SaveSyncConfig and
' RegisterSyncSuccess upsert while leaving the other's columns alone. Date-filtered overloads
' splice SQL fragments from BuildDateFilter into the query text, and their parameterless twins
' pass Nothing for both dates.
Imports System.Text.Json
Imports Microsoft.Data.Sqlite

Partial Public Class RomaneioRepository

    ''' <summary>
    ''' Always returns an object whose Motorista is at least the trimmed input, so callers get the
    ''' typed name back even when no active driver matches. On a match, the stored spelling replaces
    ''' it, for example " joao " becomes "Joao".
    ''' </summary>
    Public Function GetMotoristaParticularInfo(nome As String) As ParticularInfo
        Dim info = New ParticularInfo() With {.Motorista = If(nome, "").Trim()}
        ' A null or blank name returns at once with Motorista set to "" and no database access.
        If String.IsNullOrWhiteSpace(info.Motorista) Then Return info

        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                ' SQLite's built-in LOWER folds only ASCII letters, so accented names must match
                ' in case exactly.
                command.CommandText = "
                    SELECT Nome, Documento, Cidade
                    FROM Motoristas
                    WHERE Ativo = 1 AND LOWER(Nome) = LOWER($nome)
                    LIMIT 1;"
                command.Parameters.AddWithValue("$nome", info.Motorista)
                Using reader = command.ExecuteReader()
                    If reader.Read() Then
                        ' GetString does not accept NULL, so these reads rely on Nome, Documento
                        ' and Cidade holding text for active drivers.
                        info.Motorista = reader.GetString(reader.GetOrdinal("Nome"))
                        info.MotoristaCpf = reader.GetString(reader.GetOrdinal("Documento"))
                        ' Cidade holds city and state in one column; the first tuple item becomes
                        ' the city and the second the state.
                        Dim cidadeUf = SplitCidadeUf(reader.GetString(reader.GetOrdinal("Cidade")))
                        info.MotoristaCidade = cidadeUf.Item1
                        info.MotoristaUf = cidadeUf.Item2
                    End If
                End Using
            End Using
        End Using

        Return info
    End Function

    Public Function GetVendedoresTable() As DataTable
        ' The 'master' login is left out, so every other user is listed, ordered by Nome.
        Return QueryTable("SELECT Id, Usuario, Nome, Documento, Perfil, Ativo, CriadoEm FROM Usuarios WHERE Usuario <> 'master' ORDER BY Nome;")
    End Function

    Public Function GetProdutosTable() As DataTable
        Return QueryTable("
            SELECT Id, Nome, QuantidadeEstoque, Observacoes, Ativo, CriadoEm
            FROM Produtos
            ORDER BY Nome;")
    End Function

    Public Function GetMotoristasTable() As DataTable
        Return QueryTable("
            SELECT Id, Nome, Documento, Cnh, Categoria, Telefone, Cep, Cidade, Observacoes, Ativo, CriadoEm
            FROM Motoristas
            ORDER BY Nome;")
    End Function

    Public Function GetVeiculosTable() As DataTable
        ' The aliases become the DataTable column names, so code binding columns by name must use
        ' Freteiro, DocumentoFreteiro and the other aliases, not the stored names.
        Return QueryTable("
            SELECT Id, Placa, Modelo, FreteiroNome AS Freteiro, FreteiroDocumento AS DocumentoFreteiro,
                   FreteiroTelefone AS TelefoneFreteiro, FreteiroCidade AS CidadeFreteiro,
                   FreteiroPix AS PixFreteiro, FreteiroBanco AS BancoFreteiro,
                   Observacoes, Ativo, CriadoEm
            FROM Veiculos
            ORDER BY Placa;")
    End Function

    ''' <summary>
    ''' Returns "" for a blank plate, for a plate with no row, and for a stored name that is NULL or
    ''' whitespace. ExecuteScalar gives Nothing when no row matches, and Convert.ToString turns that
    ''' into "". Only the argument is trimmed; the stored Placa must match exactly.
    ''' </summary>
    Public Function GetFreteiroNomeByPlaca(placa As String) As String
        If String.IsNullOrWhiteSpace(placa) Then Return ""

        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                ' TRIM removes surrounding spaces, NULLIF turns the empty result into NULL, and
                ' COALESCE turns NULL into '', so a NULL name also yields ''.
                command.CommandText = "SELECT COALESCE(NULLIF(TRIM(FreteiroNome), ''), '') FROM Veiculos WHERE Placa = $placa LIMIT 1;"
                command.Parameters.AddWithValue("$placa", placa.Trim())
                Return Convert.ToString(command.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' When the Id 1 row does not exist yet, a new SyncConfigInfo with default property values is
    ''' returned instead of Nothing.
    ''' </summary>
    Public Function GetSyncConfig() As SyncConfigInfo
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "SELECT ApiUrl, ApiToken, UltimaSincronizacao FROM SyncConfig WHERE Id = 1 LIMIT 1;"
                Using reader = command.ExecuteReader()
                    If reader.Read() Then
                        Return New SyncConfigInfo() With {
                            .ApiUrl = reader.GetString(reader.GetOrdinal("ApiUrl")),
                            .ApiToken = reader.GetString(reader.GetOrdinal("ApiToken")),
                            .UltimaSincronizacao = reader.GetString(reader.GetOrdinal("UltimaSincronizacao"))
                        }
                    End If
                End Using
            End Using
        End Using

        Return New SyncConfigInfo()
    End Function

    ''' <summary>
    ''' Upserts row 1. The COALESCE subselect only matters on the insert path, where there is no row
    ''' and UltimaSincronizacao starts as ''. On conflict the UPDATE touches only URL, token and
    ''' AtualizadoEm, so the last-sync timestamp set by RegisterSyncSuccess survives.
    ''' </summary>
    Public Sub SaveSyncConfig(apiUrl As String, apiToken As String)
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "
                    INSERT INTO SyncConfig (Id, ApiUrl, ApiToken, UltimaSincronizacao, AtualizadoEm)
                    VALUES (1, $apiUrl, $apiToken, COALESCE((SELECT UltimaSincronizacao FROM SyncConfig WHERE Id = 1), ''), $atualizadoEm)
                    ON CONFLICT(Id) DO UPDATE SET
                        ApiUrl = excluded.ApiUrl,
                        ApiToken = excluded.ApiToken,
                        AtualizadoEm = excluded.AtualizadoEm;"
                command.Parameters.AddWithValue("$apiUrl", (If(apiUrl, "")).Trim())
                command.Parameters.AddWithValue("$apiToken", (If(apiToken, "")).Trim())
                ' The "O" round-trip format writes UTC time as ISO 8601 text ending in Z, which
                ' sorts correctly as a string.
                command.Parameters.AddWithValue("$atualizadoEm", DateTime.UtcNow.ToString("O"))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Only the 100 highest Ids are returned, newest first.
    ''' </summary>
    Public Function GetSyncLogTable() As DataTable
        Return QueryTable("
            SELECT Id, DataHora, Tipo, Mensagem, Detalhes
            FROM SyncLog
            ORDER BY Id DESC
            LIMIT 100;")
    End Function

    ''' <summary>
    ''' One row per table with its row count, in the order of the UNION ALL branches; the first
    ''' column is display text, not a table name.
    ''' </summary>
    Public Function GetSyncResumoTable() As DataTable
        Return QueryTable("
            SELECT 'Romaneios' AS Tabela, COUNT(1) AS Registros FROM Romaneios
            UNION ALL SELECT 'Itens romaneio', COUNT(1) FROM RomaneioItens
            UNION ALL SELECT 'Particulares/Fundo rural', COUNT(1) FROM ParticularFundoRuralDescontos
            UNION ALL SELECT 'Recebimentos', COUNT(1) FROM ProdutoRecebido
            UNION ALL SELECT 'Fluxo caixa', COUNT(1) FROM FluxoCaixa
            UNION ALL SELECT 'Produtores', COUNT(1) FROM Produtores
            UNION ALL SELECT 'Clientes', COUNT(1) FROM Clientes
            UNION ALL SELECT 'Vendedores', COUNT(1) FROM Usuarios
            UNION ALL SELECT 'Motoristas', COUNT(1) FROM Motoristas
            UNION ALL SELECT 'Veiculos', COUNT(1) FROM Veiculos
            UNION ALL SELECT 'Remetentes', COUNT(1) FROM Remetentes;")
    End Function

    ''' <summary>
    ''' The snapshot is a dictionary of header fields plus the table data from BuildSyncTables under
    ''' "dados". A Nothing machine name falls back to Environment.MachineName, and a Nothing user
    ''' becomes "". The constant versao 1 lets a receiver identify the payload layout.
    ''' </summary>
    Public Function BuildSyncSnapshotJson(machineName As String, usuarioNome As String) As String
        Dim snapshot = New Dictionary(Of String, Object) From {
            {"versao", 1},
            {"geradoEm", DateTime.UtcNow.ToString("O")},
            {"maquina", If(machineName, Environment.MachineName)},
            {"usuario", If(usuarioNome, "")},
            {"bancoLocal", _dbPath},
            {"dados", BuildSyncTables()}
        }

        ' WriteIndented False produces compact JSON on a single line.
        Return JsonSerializer.Serialize(snapshot, New JsonSerializerOptions() With {.WriteIndented = False})
    End Function

    ''' <summary>
    ''' The log entry and the timestamp update share one transaction, so both are stored or neither
    ''' is. If row 1 is missing, it is created with empty URL and token; if it exists, only the two
    ''' timestamps change.
    ''' </summary>
    Public Sub RegisterSyncSuccess(mensagem As String, detalhes As String)
        Using connection = OpenConnection()
            Using transaction = connection.BeginTransaction()
                InsertSyncLog(connection, transaction, "Sucesso", mensagem, detalhes)
                Using command = connection.CreateCommand()
                    command.Transaction = transaction
                    command.CommandText = "
                        INSERT INTO SyncConfig (Id, ApiUrl, ApiToken, UltimaSincronizacao, AtualizadoEm)
                        VALUES (1, '', '', $ultima, $ultima)
                        ON CONFLICT(Id) DO UPDATE SET
                            UltimaSincronizacao = excluded.UltimaSincronizacao,
                            AtualizadoEm = excluded.AtualizadoEm;"
                    ' One UTC value serves as both UltimaSincronizacao and AtualizadoEm.
                    command.Parameters.AddWithValue("$ultima", DateTime.UtcNow.ToString("O"))
                    command.ExecuteNonQuery()
                End Using
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Only a log entry is written; UltimaSincronizacao stays at the last successful sync.
    ''' </summary>
    Public Sub RegisterSyncError(mensagem As String, detalhes As String)
        Using connection = OpenConnection()
            Using transaction = connection.BeginTransaction()
                InsertSyncLog(connection, transaction, "Erro", mensagem, detalhes)
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Overload for callers that already hold an open connection and transaction, so the lookup
    ''' sees their uncommitted changes. It returns "" in the same cases as the public version.
    ''' </summary>
    Private Shared Function GetFreteiroNomeByPlaca(connection As SqliteConnection, transaction As SqliteTransaction, placa As String) As String
        If String.IsNullOrWhiteSpace(placa) Then Return ""
        Using command = connection.CreateCommand()
            ' Microsoft.Data.Sqlite rejects a command on a connection with an active transaction
            ' unless the command is enlisted in it.
            command.Transaction = transaction
            command.CommandText = "SELECT COALESCE(NULLIF(TRIM(FreteiroNome), ''), '') FROM Veiculos WHERE Placa = $placa LIMIT 1;"
            command.Parameters.AddWithValue("$placa", placa.Trim())
            Return Convert.ToString(command.ExecuteScalar())
        End Using
    End Function

    Public Function GetRemetentesTable() As DataTable
        Return QueryTable("
            SELECT Id, Nome, Documento, Telefone, Cep, Bairro, Cidade, Endereco, LogoPath, Ativo, CriadoEm
            FROM Remetentes
            ORDER BY Nome;")
    End Function

    ''' <summary>
    ''' True when at least one remetente is marked active.
    ''' </summary>
    Public Function HasActiveRemetente() As Boolean
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "SELECT COUNT(1) FROM Remetentes WHERE Ativo = 1;"
                Return Convert.ToInt32(command.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Resolution order: the alphabetically first active remetente, then the Empresa row with Id 1,
    ''' then a default object holding only a fixed display name. Only the remetente path fills Id,
    ''' Cep and Bairro.
    ''' </summary>
    Public Function GetEmpresa() As EmpresaInfo
        Dim remetente = GetRemetente("")
        If Not String.IsNullOrWhiteSpace(remetente.Nome) Then Return remetente

        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "SELECT Nome, Documento, Telefone, Cidade, Endereco, LogoPath FROM Empresa WHERE Id = 1;"
                Using reader = command.ExecuteReader()
                    If reader.Read() Then
                        Return New EmpresaInfo() With {
                            .Nome = reader.GetString(reader.GetOrdinal("Nome")),
                            .Documento = reader.GetString(reader.GetOrdinal("Documento")),
                            .Telefone = reader.GetString(reader.GetOrdinal("Telefone")),
                            .Cidade = reader.GetString(reader.GetOrdinal("Cidade")),
                            .Endereco = reader.GetString(reader.GetOrdinal("Endereco")),
                            .LogoPath = reader.GetString(reader.GetOrdinal("LogoPath"))
                        }
                    End If
                End Using
            End Using
        End Using

        Return New EmpresaInfo() With {.Nome = "Sistema Romaneio Batata"}
    End Function

    ''' <summary>
    ''' A blank name selects the first active remetente by Nome. Otherwise it matches the trimmed
    ''' name among active rows, ignoring case. With no match, an empty EmpresaInfo is returned, and
    ''' GetEmpresa reads its blank or missing Nome as "not found".
    ''' </summary>
    Public Function GetRemetente(nome As String) As EmpresaInfo
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                If String.IsNullOrWhiteSpace(nome) Then
                    command.CommandText = "SELECT Id, Nome, Documento, Telefone, Cep, Bairro, Cidade, Endereco, LogoPath FROM Remetentes WHERE Ativo = 1 ORDER BY Nome LIMIT 1;"
                Else
                    command.CommandText = "SELECT Id, Nome, Documento, Telefone, Cep, Bairro, Cidade, Endereco, LogoPath FROM Remetentes WHERE Ativo = 1 AND LOWER(Nome) = LOWER($nome) LIMIT 1;"
                    command.Parameters.AddWithValue("$nome", nome.Trim())
                End If

                Using reader = command.ExecuteReader()
                    If reader.Read() Then
                        Return New EmpresaInfo() With {
                            .Id = reader.GetInt32(reader.GetOrdinal("Id")),
                            .Nome = reader.GetString(reader.GetOrdinal("Nome")),
                            .Documento = reader.GetString(reader.GetOrdinal("Documento")),
                            .Telefone = reader.GetString(reader.GetOrdinal("Telefone")),
                            .Cep = reader.GetString(reader.GetOrdinal("Cep")),
                            .Bairro = reader.GetString(reader.GetOrdinal("Bairro")),
                            .Cidade = reader.GetString(reader.GetOrdinal("Cidade")),
                            .Endereco = reader.GetString(reader.GetOrdinal("Endereco")),
                            .LogoPath = reader.GetString(reader.GetOrdinal("LogoPath"))
                        }
                    End If
                End Using
            End Using
        End Using

        Return New EmpresaInfo()
    End Function

    Public Function GetPrestacaoTable() As DataTable
        ' Unfiltered overload: passes Nothing for both dates.
        Return GetPrestacaoTable(Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Three row sources are joined into one list: producer debits and withdrawals from FluxoCaixa,
    ''' one computed vendor amount per romaneio, and manual RetiradasPrestacao rows. BuildDateFilter
    ''' runs once per branch because each branch names its date column differently. Its result is
    ''' spliced into the text after AND or WHERE, so it must be a complete boolean SQL expression.
    ''' </summary>
    Public Function GetPrestacaoTable(dataInicial As Date?, dataFinal As Date?) As DataTable
        Dim whereDateFluxo = BuildDateFilter("f.Data", dataInicial, dataFinal)
        Dim whereDateRomaneios = BuildDateFilter("r.Data", dataInicial, dataFinal)
        Dim whereDateRetiradas = BuildDateFilter("Data", dataInicial, dataFinal)
        ' Vendor value per romaneio = item sales total minus producer cost. Producer cost is the
        ' sum over credits linked to the romaneio of credit minus its withdrawals. If there is no
        ' such credit, SUM is NULL and the COALESCE falls back to quantity times the latest
        ' positive ValorSacaProdutor for the item's producer and lote, or else
        ' r.ValorPagoProdutor. Example: 100 sacas at 50 make 5000; with no credit and a saca price
        ' of 30 the cost is 3000, giving 2000. HAVING drops romaneios whose value is zero or
        ' negative. The final ORDER BY sorts the whole union.
        Return QueryTable("
            SELECT f.Id, f.Data, 'Produtor' AS Tipo, f.Pessoa AS Nome, f.Valor, f.Descricao AS Observacoes, f.CriadoEm
            FROM FluxoCaixa f
            WHERE (f.Origem = 'SaqueCreditoProdutor'
                OR f.Categoria IN ('Prestacao produtor', 'Retirada produtor', 'Frete produtor', 'Classificacao produtor', 'Embalagens produtor', 'Adiantamento produtor', 'Beneficiamento produtor', 'Comissao produtor'))
              AND " & whereDateFluxo & "
            UNION ALL
            SELECT r.Id, r.Data, 'Vendedor' AS Tipo, r.Vendedor AS Nome,
                   COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) -
                   COALESCE((SELECT SUM(fc.Valor - COALESCE((SELECT SUM(s.Valor) FROM FluxoCaixa s WHERE s.Origem = 'SaqueCreditoProdutor' AND s.ReferenciaId = fc.Id), 0)) FROM FluxoCaixa fc WHERE fc.Categoria = 'Credito produtor' AND fc.ReferenciaId = r.Id), COALESCE(SUM(i.Quantidade * COALESCE((SELECT pr.ValorSacaProdutor FROM ProdutoRecebido pr WHERE pr.Produtor = i.Produtor AND pr.Lote = i.Lote AND pr.ValorSacaProdutor > 0 ORDER BY pr.DataRecebimento DESC, pr.Id DESC LIMIT 1), r.ValorPagoProdutor)), 0)) AS Valor,
                   'Valor gerado para vendedor no romaneio/particular ' || r.Numero AS Observacoes,
                   r.CreatedAt AS CriadoEm
            FROM Romaneios r
            LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
            WHERE " & whereDateRomaneios & "
              AND TRIM(r.Vendedor) <> ''
            GROUP BY r.Id
            HAVING Valor > 0
            UNION ALL
            SELECT Id, Data, Tipo, Nome, Valor, Observacoes, CriadoEm
            FROM RetiradasPrestacao
            WHERE " & whereDateRetiradas & "
            ORDER BY Data DESC, Id DESC;")
    End Function

    Public Function GetPrestacaoResumoTable() As DataTable
        ' Unfiltered overload: passes Nothing for both dates.
        Return GetPrestacaoResumoTable(Nothing, Nothing)
    End Function

    ''' <summary>
    ''' The Gerados CTE yields (Tipo, Nome, generated, withdrawn) rows. For producers, credits count
    ''' as generated and all their other matching categories count as withdrawn. For vendors, it
    ''' uses the same per-romaneio formula as GetPrestacaoTable but without HAVING, so negative
    ''' romaneio values reduce the total. RetiradasPrestacao rows count as withdrawn. The outer
    ''' query groups by Tipo and Nome, sets Saldo to generated minus withdrawn, and drops blank
    ''' names.
    ''' </summary>
    Public Function GetPrestacaoResumoTable(dataInicial As Date?, dataFinal As Date?) As DataTable
        Dim whereDateFluxo = BuildDateFilter("f.Data", dataInicial, dataFinal)
        Dim whereDateRomaneios = BuildDateFilter("r.Data", dataInicial, dataFinal)
        Dim whereDateRetiradas = BuildDateFilter("Data", dataInicial, dataFinal)
        ' For vendors only, SaldoAtualVendedor ignores the date range: it takes the vendor's
        ' values across all romaneios, subtracts all their RetiradasPrestacao rows with Tipo
        ' 'Vendedor', then subtracts the Credito of every producer combined. Example: 5000 − 1000
        ' − 1500 = 2500. For producers it is 0.
        Return QueryTable("
            WITH Gerados AS (
                SELECT 'Produtor' AS Tipo,
                       f.Pessoa AS Nome,
                       COALESCE(SUM(CASE WHEN f.Categoria = 'Credito produtor' THEN f.Valor ELSE 0 END), 0) AS ValorGerado,
                       COALESCE(SUM(CASE WHEN f.Categoria <> 'Credito produtor' THEN f.Valor ELSE 0 END), 0) AS ValorRetirado
                FROM FluxoCaixa f
                WHERE (f.Categoria = 'Credito produtor'
                    OR f.Origem = 'SaqueCreditoProdutor'
                    OR f.Categoria IN ('Prestacao produtor', 'Retirada produtor', 'Frete produtor', 'Classificacao produtor', 'Embalagens produtor', 'Adiantamento produtor', 'Beneficiamento produtor', 'Comissao produtor'))
                  AND " & whereDateFluxo & "
                GROUP BY f.Pessoa
                UNION ALL
                SELECT 'Vendedor' AS Tipo,
                       r.Vendedor AS Nome,
                       COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) -
                       COALESCE((SELECT SUM(fc.Valor - COALESCE((SELECT SUM(s.Valor) FROM FluxoCaixa s WHERE s.Origem = 'SaqueCreditoProdutor' AND s.ReferenciaId = fc.Id), 0)) FROM FluxoCaixa fc WHERE fc.Categoria = 'Credito produtor' AND fc.ReferenciaId = r.Id), COALESCE(SUM(i.Quantidade * COALESCE((SELECT pr.ValorSacaProdutor FROM ProdutoRecebido pr WHERE pr.Produtor = i.Produtor AND pr.Lote = i.Lote AND pr.ValorSacaProdutor > 0 ORDER BY pr.DataRecebimento DESC, pr.Id DESC LIMIT 1), r.ValorPagoProdutor)), 0)) AS ValorGerado,
                       0 AS ValorRetirado
                FROM Romaneios r
                LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
                WHERE " & whereDateRomaneios & "
                  AND TRIM(r.Vendedor) <> ''
                GROUP BY r.Id
                UNION ALL
                SELECT Tipo, Nome, 0, Valor FROM RetiradasPrestacao WHERE " & whereDateRetiradas & "
            )
            SELECT g.Tipo, g.Nome, SUM(g.ValorGerado) AS ValorGerado, SUM(g.ValorRetirado) AS ValorRetirado,
                   SUM(g.ValorGerado) - SUM(g.ValorRetirado) AS Saldo,
                   CASE WHEN g.Tipo = 'Vendedor' THEN
                       COALESCE((
                           SELECT SUM(base.ValorVendedor)
                           FROM (
                               SELECT r2.Vendedor AS Nome,
                                      COALESCE(SUM(i2.Quantidade * i2.ValorQuantidade), 0) -
                                      COALESCE((SELECT SUM(fc.Valor - COALESCE((SELECT SUM(s.Valor) FROM FluxoCaixa s WHERE s.Origem = 'SaqueCreditoProdutor' AND s.ReferenciaId = fc.Id), 0)) FROM FluxoCaixa fc WHERE fc.Categoria = 'Credito produtor' AND fc.ReferenciaId = r2.Id), COALESCE(SUM(i2.Quantidade * COALESCE((SELECT pr.ValorSacaProdutor FROM ProdutoRecebido pr WHERE pr.Produtor = i2.Produtor AND pr.Lote = i2.Lote AND pr.ValorSacaProdutor > 0 ORDER BY pr.DataRecebimento DESC, pr.Id DESC LIMIT 1), r2.ValorPagoProdutor)), 0)) AS ValorVendedor
                               FROM Romaneios r2
                               LEFT JOIN RomaneioItens i2 ON i2.RomaneioId = r2.Id
                               WHERE TRIM(r2.Vendedor) <> ''
                               GROUP BY r2.Id
                           ) base
                           WHERE base.Nome = g.Nome
                       ), 0) -
                       COALESCE((SELECT SUM(rp.Valor) FROM RetiradasPrestacao rp WHERE rp.Tipo = 'Vendedor' AND rp.Nome = g.Nome), 0) -
                       COALESCE((SELECT SUM(Credito) FROM Produtores), 0)
                   ELSE 0 END AS SaldoAtualVendedor
            FROM Gerados g
            WHERE TRIM(g.Nome) <> ''
            GROUP BY g.Tipo, g.Nome
            ORDER BY g.Tipo, g.Nome;")
    End Function

    Public Function GetFluxoCaixaTable() As DataTable
        ' Unfiltered overload: passes Nothing for both dates.
        Return GetFluxoCaixaTable(Nothing, Nothing)
    End Function

    ''' <summary>
    ''' ValorEntrada and ValorSaida split Valor by Tipo. Saldo counts every entry but only exits
    ''' with Status 'Pago'. For 'Credito produtor' rows, the joined withdrawal total gives the
    ''' amounts: a 1000 credit with withdrawals of 300 and 200 shows 500 paid and 500 remaining.
    ''' Referencia shows ReferenciaExibicao when non-empty, else the Id as text. ValorBruto,
    ''' Descontos and ValorLiquido are unqualified, which works because subquery s exposes only
    ''' ReferenciaId and ValorRetirado.
    ''' </summary>
    Public Function GetFluxoCaixaTable(dataInicial As Date?, dataFinal As Date?) As DataTable
        Dim whereDate = BuildDateFilter("f.Data", dataInicial, dataFinal)
        Return QueryTable("
            SELECT f.Id, f.Data, f.Tipo, f.Categoria, f.Pessoa, f.Descricao, f.Valor, f.DataVencimento, f.DataEfetiva, f.FormaPagamento, f.Status, f.Carga,
                   ValorBruto, Descontos, ValorLiquido,
                   CASE WHEN f.Tipo = 'Entrada' THEN f.Valor ELSE 0 END AS ValorEntrada,
                   CASE WHEN f.Tipo = 'Saida' THEN f.Valor ELSE 0 END AS ValorSaida,
                   CASE WHEN f.Tipo = 'Entrada' THEN f.Valor WHEN f.Tipo = 'Saida' AND f.Status = 'Pago' THEN -f.Valor ELSE 0 END AS Saldo,
                   CASE WHEN f.Categoria = 'Credito produtor' THEN COALESCE(s.ValorRetirado, 0) ELSE 0 END AS ValorRetiradoPago,
                   CASE WHEN f.Categoria = 'Credito produtor' THEN f.Valor - COALESCE(s.ValorRetirado, 0) ELSE 0 END AS SaldoCredito,
                   f.Observacoes, f.Origem, COALESCE(NULLIF(f.ReferenciaExibicao, ''), CAST(f.ReferenciaId AS TEXT)) AS Referencia, f.ReferenciaId, f.CriadoEm
            FROM FluxoCaixa f
            LEFT JOIN (
                SELECT ReferenciaId, COALESCE(SUM(Valor), 0) AS ValorRetirado
                FROM FluxoCaixa
                WHERE Origem = 'SaqueCreditoProdutor'
                GROUP BY ReferenciaId
            ) s ON s.ReferenciaId = f.Id
            WHERE " & whereDate & "
            ORDER BY f.Data DESC, f.Id DESC;")
    End Function

    ''' <summary>
    ''' Incoming entries other than producer credits; rows with a NULL Categoria are excluded too,
    ''' since &lt;&gt; is never true against NULL. Sorting uses the due date, or Data when the due
    ''' date is empty or NULL, oldest first, with ties ordered by newest Id.
    ''' </summary>
    Public Function GetRecebimentosTable() As DataTable
        Return QueryTable("
            SELECT Id, Pessoa AS Vendedor, Descricao, Valor, DataVencimento AS Vencimento, DataEfetiva AS Recebimento, FormaPagamento, Status, Origem, COALESCE(NULLIF(ReferenciaExibicao, ''), CAST(ReferenciaId AS TEXT)) AS Referencia, ReferenciaId,
                   Data, Categoria, Carga, ValorBruto, Descontos, Observacoes
            FROM FluxoCaixa
            WHERE Tipo = 'Entrada'
              AND Categoria <> 'Credito produtor'
            ORDER BY COALESCE(NULLIF(DataVencimento, ''), Data) ASC, Id DESC;")
    End Function

    ''' <summary>
    ''' StatusCredito is derived in order: a balance of zero or less is 'Pago', any withdrawal at
    ''' all is 'Parcial', otherwise the stored Status is used. A 1000 credit with 1000 withdrawn is
    ''' 'Pago', with 400 withdrawn 'Parcial', and with nothing withdrawn keeps its Status.
    ''' </summary>
    Public Function GetCreditosProdutorTable() As DataTable
        Return QueryTable("
            SELECT c.Id, c.Data, c.Pessoa AS Produtor, c.Descricao, c.Valor,
                   COALESCE(s.ValorRetirado, 0) AS ValorRetiradoPago,
                   c.Valor - COALESCE(s.ValorRetirado, 0) AS SaldoCredito,
                   CASE WHEN c.Valor - COALESCE(s.ValorRetirado, 0) <= 0 THEN 'Pago'
                        WHEN COALESCE(s.ValorRetirado, 0) > 0 THEN 'Parcial'
                        ELSE c.Status
                   END AS StatusCredito,
                   c.DataVencimento AS Vencimento, c.Status, c.Carga, c.Origem, COALESCE(NULLIF(c.ReferenciaExibicao, ''), CAST(c.ReferenciaId AS TEXT)) AS Referencia, c.ReferenciaId,
                   c.Categoria, c.DataEfetiva, c.ValorBruto, c.Descontos, c.Observacoes
            FROM FluxoCaixa c
            LEFT JOIN (
                SELECT ReferenciaId, COALESCE(SUM(Valor), 0) AS ValorRetirado
                FROM FluxoCaixa
                WHERE Origem = 'SaqueCreditoProdutor'
                GROUP BY ReferenciaId
            ) s ON s.ReferenciaId = c.Id
            WHERE c.Categoria = 'Credito produtor'
            ORDER BY COALESCE(NULLIF(c.DataVencimento, ''), c.Data) ASC, c.Id DESC;")
    End Function

    Public Function GetContaCorrenteProdutorTable() As DataTable
        ' Passes empty producer and safra values to the filtered overload.
        Return GetContaCorrenteProdutorTable("", "")
    End Function

    ''' <summary>
    ''' A ledger of producer movements. The filter fragment follows the closed category group, so it
    ''' must be empty or begin with a connector such as AND. Operacao tests credit first, then
    ''' withdrawal, else debit. Movimento is signed: plus for credits, minus for everything else.
    ''' Romaneio and Safra come from the romaneio whose Id equals ReferenciaId, or '' when none
    ''' matches. SaldoAtualProdutor is the stored Produtores.Credito, matched by exact name.
    ''' </summary>
    Public Function GetContaCorrenteProdutorTable(produtor As String, safra As String) As DataTable
        Dim filtros = BuildContaProdutorFilter(produtor, safra)
        Return QueryTable("
            SELECT f.Id,
                   f.Data,
                   f.Pessoa AS Produtor,
                   COALESCE(r.Numero, '') AS Romaneio,
                   COALESCE(r.Safra, '') AS Safra,
                   CASE
                       WHEN f.Categoria = 'Credito produtor' THEN 'Credito'
                       WHEN f.Origem = 'SaqueCreditoProdutor' THEN 'Saque'
                       ELSE 'Debito'
                   END AS Operacao,
                   f.Categoria,
                   f.Descricao,
                   CASE WHEN f.Categoria = 'Credito produtor' THEN f.Valor ELSE 0 END AS Credito,
                   CASE WHEN f.Categoria <> 'Credito produtor' THEN f.Valor ELSE 0 END AS Debito,
                   CASE WHEN f.Categoria = 'Credito produtor' THEN f.Valor ELSE -f.Valor END AS Movimento,
                   COALESCE(p.Credito, 0) AS SaldoAtualProdutor,
                   f.Status,
                   f.Origem,
                   COALESCE(NULLIF(f.ReferenciaExibicao, ''), CAST(f.ReferenciaId AS TEXT)) AS Referencia,
                   f.ReferenciaId,
                   f.Tipo, f.Valor, f.DataVencimento AS Vencimento, f.DataEfetiva, f.Carga, f.ValorBruto, f.Descontos, f.Observacoes
            FROM FluxoCaixa f
            LEFT JOIN Produtores p ON p.Nome = f.Pessoa
            LEFT JOIN Romaneios r ON r.Id = f.ReferenciaId
            WHERE (f.Categoria = 'Credito produtor'
               OR f.Origem = 'SaqueCreditoProdutor'
               OR f.Categoria IN ('Prestacao produtor', 'Retirada produtor', 'Frete produtor', 'Classificacao produtor', 'Embalagens produtor', 'Adiantamento produtor', 'Beneficiamento produtor', 'Comissao produtor'))
              " & filtros & "
            ORDER BY f.Pessoa, f.Data, f.Id;")
    End Function

    ''' <summary>
    ''' Per-producer totals with the same filters as the ledger. SaldoMovimentos is credits minus
    ''' all other rows, so 2000 in credits and 500 in debits give 1500. SaldoAtual is the stored
    ''' balance and can differ from it. MAX only lifts the single joined Produtores value into the
    ''' aggregate.
    ''' </summary>
    Public Function GetContaCorrenteProdutorResumoTable(Optional produtor As String = "", Optional safra As String = "") As DataTable
        Dim filtros = BuildContaProdutorFilter(produtor, safra)
        Return QueryTable("
            SELECT f.Pessoa AS Produtor,
                   COALESCE(SUM(CASE WHEN f.Categoria = 'Credito produtor' THEN f.Valor ELSE 0 END), 0) AS Creditos,
                   COALESCE(SUM(CASE WHEN f.Categoria <> 'Credito produtor' THEN f.Valor ELSE 0 END), 0) AS DebitosRetiradas,
                   COALESCE(SUM(CASE WHEN f.Categoria = 'Credito produtor' THEN f.Valor ELSE -f.Valor END), 0) AS SaldoMovimentos,
                   COALESCE(MAX(p.Credito), 0) AS SaldoAtual
            FROM FluxoCaixa f
            LEFT JOIN Produtores p ON p.Nome = f.Pessoa
            LEFT JOIN Romaneios r ON r.Id = f.ReferenciaId
            WHERE (f.Categoria = 'Credito produtor'
                OR f.Origem = 'SaqueCreditoProdutor'
                OR f.Categoria IN ('Prestacao produtor', 'Retirada produtor', 'Frete produtor', 'Classificacao produtor', 'Embalagens produtor', 'Adiantamento produtor', 'Beneficiamento produtor', 'Comissao produtor'))
              " & filtros & "
            GROUP BY f.Pessoa
            ORDER BY f.Pessoa;")
    End Function

    ''' <summary>
    ''' Outgoing entries except financial settlements, which GetAcertosFinanceirosTable lists;
    ''' sorted by due date, oldest first, like receivables.
    ''' </summary>
    Public Function GetPagamentosTable() As DataTable
        Return QueryTable("
            SELECT Id, Pessoa AS Fornecedor, Descricao, Valor, DataVencimento AS Vencimento, DataEfetiva AS Pagamento, Status, Observacoes, Origem, COALESCE(NULLIF(ReferenciaExibicao, ''), CAST(ReferenciaId AS TEXT)) AS Referencia, ReferenciaId,
                   Data, Categoria, Carga, ValorBruto, Descontos
            FROM FluxoCaixa
            WHERE Tipo = 'Saida' AND Categoria <> 'Acerto financeiro'
            ORDER BY COALESCE(NULLIF(DataVencimento, ''), Data) ASC, Id DESC;")
    End Function

    ''' <summary>
    ''' Financial settlements excluding those with Origem 'ParticularProdutos'. A NULL Origem is
    ''' excluded as well, since &lt;&gt; is never true against NULL. Sorted newest due date first,
    ''' the reverse of receivables and payables.
    ''' </summary>
    Public Function GetAcertosFinanceirosTable() As DataTable
        Return QueryTable("
            SELECT Id,
                   Data,
                   Pessoa,
                   Descricao,
                   ValorBruto,
                   Descontos,
                   ValorLiquido,
                   DataVencimento AS Previsto,
                   DataEfetiva AS Pago,
                   FormaPagamento,
                   Status,
                   Origem,
                   ReferenciaId
            FROM FluxoCaixa
            WHERE Categoria = 'Acerto financeiro'
              AND Origem <> 'ParticularProdutos'
            ORDER BY COALESCE(NULLIF(DataVencimento, ''), Data) DESC, Id DESC;")
    End Function

End Class
