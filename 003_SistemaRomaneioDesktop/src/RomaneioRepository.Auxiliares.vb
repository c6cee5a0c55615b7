' Helpers shared by RomaneioRepository: pt-BR formatting of report cells chosen by column name,
' SQL filter fragments, reading tables into DataTables or row dictionaries, schema checks,
' producer credit bookkeeping, seeding the master user, romaneio numbering and parameters, and
' backup checks. Report data goes QueryTable → FillTable, which stores every cell as text, and
' FormatReportTableValue later reparses that text, so column-name rules matter more than value
' types there. Producer credit in Produtores.Credito is changed step by step by AddCreditoProdutor
' and rebuilt from FluxoCaixa and ParticularFundoRuralDescontos by RecalcularCreditosProdutores.
' Methods given a transaction run every command inside it and leave commit or rollback to the
' caller.
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Data.Sqlite

Partial Public Class RomaneioRepository

    ''' <summary>
    ''' Per-sale totals for particular cash-flow entries: merchandise and the fundo rural deducted
    ''' from it.
    ''' </summary>
    Private Class TotaisParticularFluxo
        Public Property Numero As String = ""
        Public Property Cliente As String = ""
        Public Property Vendedor As String = ""
        Public Property TotalMercadorias As Decimal
        Public Property TotalFundoRural As Decimal

        Public ReadOnly Property TotalMercadoriasLiquido As Decimal
            Get
                ' Net merchandise never goes below zero: 100 with 150 of fundo rural gives 0, not
                ' -50.
                Return Math.Max(0D, TotalMercadorias - TotalFundoRural)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Formats one report cell in pt-BR. Rules are tried in order and the first that parses wins:
    ''' date column, money column, then numeric value or quantity column, else plain text. Because
    ''' FillTable stores text, a cell under "ValorTotal" holding "1234,5" (written under pt-BR)
    ''' becomes "R$ 1.234,50", and one under "PesoKg" becomes "1.234,50". A date-named column whose
    ''' text does not parse as a date falls through to the later rules.
    ''' </summary>
    Private Shared Function FormatReportTableValue(columnName As String, value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return ""
        End If

        Dim culture As CultureInfo = CultureInfo.GetCultureInfo("pt-BR")
        Dim dateValue As Date
        If IsDateColumn(columnName) AndAlso TryParseDateFlexible(value, dateValue) Then
            Return dateValue.ToString("dd/MM/yyyy", culture)
        End If

        Dim decimalValue As Decimal
        If IsMoneyColumn(columnName) AndAlso TryParseDecimalFlexible(value, decimalValue) Then
            Return decimalValue.ToString("C2", culture)
        End If

        ' Identifier columns are kept out of N2 so a value such as 12 under "ClienteId" prints as
        ' "12", not "12,00".
        If IsNumericValue(value) OrElse IsQuantityOrWeightColumn(columnName) Then
            If Not IsIdentifierColumn(columnName) AndAlso TryParseDecimalFlexible(value, decimalValue) Then
                Return decimalValue.ToString("N2", culture)
            End If
        End If

        Return Convert.ToString(value)
    End Function

    ''' <summary>
    ''' True only for .NET numeric types; numeric text such as "12" returns False, and so does
    ''' Boolean.
    ''' </summary>
    Private Shared Function IsNumericValue(value As Object) As Boolean
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return False
        End If

        Select Case Type.GetTypeCode(value.GetType())
            Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                    TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Matches by substring, so "DataEntrega" and "PrevistoPara" both count; Pago, CriadoEm and
    ''' CreatedAt need an exact, case-insensitive name.
    ''' </summary>
    Private Shared Function IsDateColumn(columnName As String) As Boolean
        Dim safeName As String = If(columnName, "")
        Return safeName.IndexOf("data", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("vencimento", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("recebimento", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("pagamento", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("previsto", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               String.Equals(safeName, "Pago", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(safeName, "CriadoEm", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(safeName, "CreatedAt", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Date objects pass through; text is tried against the fixed formats first, then loosely under
    ''' pt-BR, then under the invariant culture. Since pt-BR comes before invariant, ambiguous slash
    ''' text like dd/MM is read day first.
    ''' </summary>
    Private Shared Function TryParseDateFlexible(value As Object, ByRef parsed As Date) As Boolean
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return False
        End If

        If TypeOf value Is Date Then
            parsed = CType(value, Date)
            Return True
        End If

        Dim text As String = Convert.ToString(value)
        If String.IsNullOrWhiteSpace(text) Then
            Return False
        End If

        Dim formats As String() = {
            "yyyy-MM-dd",
            "yyyy-MM-ddTHH:mm:ss",
            "yyyy-MM-ddTHH:mm:ss.fffffffK",
            "dd/MM/yyyy",
            "d/M/yyyy",
            "dd/MM/yyyy HH:mm:ss"
        }

        ' Only the trimmed text goes to the exact parse; the loose parses get it untrimmed, and
        ' they allow surrounding white space themselves.
        If Date.TryParseExact(text.Trim(), formats, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
            Return True
        End If

        If Date.TryParse(text, CultureInfo.GetCultureInfo("pt-BR"), DateTimeStyles.None, parsed) Then
            Return True
        End If

        Return Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed)
    End Function

    ''' <summary>
    ''' Any name ending in "id" counts, whatever its case; "Ativo" is included so 0/1 flags are not
    ''' printed as 0,00 and 1,00.
    ''' </summary>
    Private Shared Function IsIdentifierColumn(columnName As String) As Boolean
        Dim safeName As String = If(columnName, "")
        Return String.Equals(safeName, "Id", StringComparison.OrdinalIgnoreCase) OrElse
               safeName.EndsWith("Id", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(safeName, "Ativo", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsQuantityOrWeightColumn(columnName As String) As Boolean
        Dim safeName As String = If(columnName, "")
        ' Substring tests: "kg" also matches names like "PesoKg", and accented and plain spellings
        ' are both listed because OrdinalIgnoreCase does not fold accents.
        Return safeName.IndexOf("quantidade", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("peso", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("kg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("tonelada", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("saca", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("saco", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("bag", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("media", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("média", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("restante", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("estimativa", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Numeric objects are converted directly; other values are parsed as text in two cultures.
    ''' Text that fits neither leaves the function with False.
    ''' </summary>
    Private Shared Function TryParseDecimalFlexible(value As Object, ByRef number As Decimal) As Boolean
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return False
        End If

        If IsNumericValue(value) Then
            number = Convert.ToDecimal(value)
            Return True
        End If

        Dim text As String = Convert.ToString(value)
        If String.IsNullOrWhiteSpace(text) Then
            Return False
        End If

        ' The machine's culture, which FillTable wrote the text in, is tried first, so under pt-BR
        ' "1.234,56" reads as 1234.56, and elsewhere "1234.5" does not become 12345.
        If Decimal.TryParse(text, NumberStyles.Number, CultureInfo.CurrentCulture, number) Then
            Return True
        End If

        Return Decimal.TryParse(text, NumberStyles.Number, CultureInfo.InvariantCulture, number)
    End Function

    ''' <summary>
    ''' Substring match as for dates, with plain and accented forms listed; only "Saldo" needs an
    ''' exact name.
    ''' </summary>
    Private Shared Function IsMoneyColumn(columnName As String) As Boolean
        Dim safeName As String = If(columnName, "")
        Return safeName.IndexOf("valor", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("preco", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("preço", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("credito", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               safeName.IndexOf("crédito", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               String.Equals(safeName, "Saldo", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Runs one SELECT on a fresh connection and returns every row. Since FillTable makes each
    ''' column text, callers get strings, not numbers or dates.
    ''' </summary>
    Private Function QueryTable(sql As String) As DataTable
        Dim table As New DataTable()
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = sql
                FillTable(command, table)
            End Using
        End Using
        Return table
    End Function

    ''' <summary>
    ''' Escapes text for use inside a quoted SQL literal: the caller writes the quotes, and each
    ''' single quote in the value is doubled. Nothing becomes empty text.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        ' Null gives "", and "d'agua" becomes "d''agua".
        Return (If(value, "")).Replace("'", "''")
    End Function

    ''' <summary>
    ''' A condition on a date column (or expression) for QueryTable, placed after WHERE or AND.
    ''' Dates are written as yyyy-MM-dd text, the form they are stored in, so the comparison is
    ''' textual. Either end may be missing; with neither the condition is always true. The column
    ''' text is repeated as given, which BuildReport relies on to rebind "r.Data".
    ''' </summary>
    Private Shared Function BuildDateFilter(column As String, dataInicial As Date?, dataFinal As Date?) As String
        ' Example: from the first to the last day of a month, the second bound is the first day of
        ' the next month, written in the same yyyy-MM-dd form.
        Dim condicoes As New List(Of String)()
        If dataInicial.HasValue Then
            condicoes.Add($"{column} >= '{dataInicial.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)}'")
        End If
        If dataFinal.HasValue Then
            ' Anything before the next day counts, so a stored time of day on the last date is
            ' still inside the period.
            condicoes.Add($"{column} < '{dataFinal.Value.Date.AddDays(1).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)}'")
        End If
        If condicoes.Count = 0 Then
            Return "1 = 1"
        End If
        Return "(" & String.Join(" AND ", condicoes) & ")"
    End Function

    ''' <summary>
    ''' Producer and safra filter for the conta corrente queries (FluxoCaixa f joined to Romaneios
    ''' r). Blank values are left out; the result is "" or starts with AND. Names match ignoring
    ''' case, as in the period reports.
    ''' </summary>
    Private Shared Function BuildContaProdutorFilter(produtor As String, safra As String) As String
        Dim condicoes As New List(Of String)()
        If Not String.IsNullOrWhiteSpace(produtor) Then
            condicoes.Add($"LOWER(f.Pessoa) = LOWER('{SqlText(produtor.Trim())}')")
        End If
        If Not String.IsNullOrWhiteSpace(safra) Then
            condicoes.Add($"LOWER(r.Safra) = LOWER('{SqlText(safra.Trim())}')")
        End If
        If condicoes.Count = 0 Then
            Return ""
        End If
        Return "AND " & String.Join(" AND ", condicoes)
    End Function

#Region "Dados locais / seed"

    ''' <summary>
    ''' Snapshot of every listed table, read in this order on one connection. Keys ignore case, and
    ''' each value is a list of row dictionaries from ReadTableRows.
    ''' </summary>
    Private Function BuildSyncTables() As Dictionary(Of String, Object)
        Dim tableNames As String() = {
            "Romaneios",
            "RomaneioItens",
            "ParticularFundoRuralDescontos",
            "ProdutoRecebido",
            "FluxoCaixa",
            "Produtores",
            "Clientes",
            "Usuarios",
            "Produtos",
            "Remetentes",
            "Motoristas",
            "Veiculos",
            "RetiradasPrestacao"
        }
        Dim tables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Using connection = OpenConnection()
            For Each tableName In tableNames
                tables(tableName) = ReadTableRows(connection, tableName)
            Next
        End Using

        Return tables
    End Function

    ''' <summary>
    ''' Each row is a case-insensitive column → value map. SQL NULL becomes Nothing rather than
    ''' DBNull, and an empty table gives an empty list.
    ''' </summary>
    Private Shared Function ReadTableRows(connection As SqliteConnection, tableName As String) As List(Of Dictionary(Of String, Object))
        Dim rows As New List(Of Dictionary(Of String, Object))()

        Using command = connection.CreateCommand()
            command.CommandText = $"SELECT * FROM {tableName};"
            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i = 0 To reader.FieldCount - 1
                        row(reader.GetName(i)) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
                    Next
                    rows.Add(row)
                End While
            End Using
        End Using

        Return rows
    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction, so the log row is kept or rolled back with the work it
    ''' describes. The time is UTC in round-trip "O" form, and null texts are stored as "".
    ''' </summary>
    Private Shared Sub InsertSyncLog(connection As SqliteConnection, transaction As SqliteTransaction, tipo As String, mensagem As String, detalhes As String)
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "
                INSERT INTO SyncLog (DataHora, Tipo, Mensagem, Detalhes)
                VALUES ($dataHora, $tipo, $mensagem, $detalhes);"
            command.Parameters.AddWithValue("$dataHora", DateTime.UtcNow.ToString("O"))
            command.Parameters.AddWithValue("$tipo", If(tipo, ""))
            command.Parameters.AddWithValue("$mensagem", If(mensagem, ""))
            command.Parameters.AddWithValue("$detalhes", If(detalhes, ""))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Columns are added without a type, so they are String columns and each value is stored as
    ''' text in the table's culture, the current one by default; NULL stays DBNull. Two result
    ''' columns with the same name make Columns.Add throw, so queries must alias duplicates.
    ''' </summary>
    Private Shared Sub FillTable(command As SqliteCommand, table As DataTable)
        Using reader = command.ExecuteReader()
            For i = 0 To reader.FieldCount - 1
                table.Columns.Add(reader.GetName(i))
            Next

            While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                table.Rows.Add(values)
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Runs a statement with no transaction or parameters; used for schema changes.
    ''' </summary>
    Private Shared Sub Execute(connection As SqliteConnection, sql As String)
        Using command = connection.CreateCommand()
            command.CommandText = sql
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function ColumnExists(connection As SqliteConnection, tableName As String, columnName As String) As Boolean
        Using command = connection.CreateCommand()
            command.CommandText = $"PRAGMA table_info({tableName});"
            Using reader = command.ExecuteReader()
                While reader.Read()
                    If reader.GetString(reader.GetOrdinal("name")) = columnName Then
                        Return True
                    End If
                End While
            End Using
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Adds the column only when it is absent, so repeated start-ups leave the schema unchanged;
    ''' definition is the SQL type and constraints text.
    ''' </summary>
    Private Shared Sub EnsureColumn(connection As SqliteConnection, tableName As String, columnName As String, definition As String)
        If Not ColumnExists(connection, tableName, columnName) Then
            Execute(connection, $"ALTER TABLE {tableName} ADD COLUMN {columnName} {definition};")
        End If
    End Sub

    ''' <summary>
    ''' Login names match ignoring case, so "Master" and "master" are the same user.
    ''' </summary>
    Private Shared Function UsuarioExists(connection As SqliteConnection, usuario As String) As Boolean
        Using command = connection.CreateCommand()
            command.CommandText = "SELECT COUNT(1) FROM Usuarios WHERE LOWER(Usuario) = LOWER($usuario);"
            command.Parameters.AddWithValue("$usuario", usuario)
            Return Convert.ToInt32(command.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Adds a signed amount to a producer's credit. A positive amount creates the producer if
    ''' needed (matched by Nome through ON CONFLICT) and reactivates it. A negative amount only
    ''' updates an existing row and stops at zero: credit 50 with -80 gives 0. A blank name or zero
    ''' amount does nothing.
    ''' </summary>
    Private Shared Sub AddCreditoProdutor(connection As SqliteConnection, transaction As SqliteTransaction, produtor As String, credito As Decimal)
        Dim nome As String = If(produtor, "").Trim()
        If String.IsNullOrWhiteSpace(nome) OrElse credito = 0 Then
            Return
        End If

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            If credito > 0 Then
                command.CommandText = "
                    INSERT INTO Produtores (Nome, Documento, Telefone, Cidade, Credito, Observacoes, Ativo, CriadoEm)
                    VALUES ($nome, '', '', '', $credito, '', 1, $criadoEm)
                    ON CONFLICT(Nome) DO UPDATE SET
                        Credito = Credito + excluded.Credito,
                        Ativo = 1;"
            Else
                command.CommandText = "
                    UPDATE Produtores
                    SET Credito = CASE WHEN Credito + $credito < 0 THEN 0 ELSE Credito + $credito END
                    WHERE Nome = $nome;"
            End If
            command.Parameters.AddWithValue("$nome", nome)
            command.Parameters.AddWithValue("$credito", credito)
            command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Own-transaction wrapper: if the recount fails, disposing the uncommitted transaction rolls
    ''' it back and the old credits remain.
    ''' </summary>
    Private Shared Sub RecalcularCreditosProdutores(connection As SqliteConnection)
        Using transaction = connection.BeginTransaction()
            RecalcularCreditosProdutores(connection, transaction)
            transaction.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds every credit from the ledger. All are first set to zero, so producers without
    ''' movements end at 0. For each trimmed name: "Credito produtor" rows (except origin
    ''' ParticularCreditoProdutor) add, the listed charge categories and SaqueCreditoProdutor
    ''' subtract, and fundo rural discounts subtract. Example: credit 1000, withdrawal 300, discount
    ''' 50 gives 650. Unlike AddCreditoProdutor, the result is not clamped at zero. Both steps must
    ''' share the transaction so no one reads the zeroed state.
    ''' </summary>
    Private Shared Sub RecalcularCreditosProdutores(connection As SqliteConnection, transaction As SqliteTransaction)
        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "UPDATE Produtores SET Credito = 0;"
            command.ExecuteNonQuery()
        End Using

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            ' The CASE takes the first WHEN that matches, so a "Credito produtor" row adds even
            ' when its origin is SaqueCreditoProdutor. The WHERE repeats the same conditions, so
            ' only ledger rows that count are grouped.
            command.CommandText = "
                INSERT INTO Produtores (Nome, Documento, Telefone, Cidade, Credito, Observacoes, Ativo, CriadoEm)
                SELECT Pessoa, '', '', '', Saldo, '', 1, $criadoEm
                FROM (
                    SELECT Pessoa, SUM(Movimento) AS Saldo
                    FROM (
                        SELECT TRIM(Pessoa) AS Pessoa,
                               COALESCE(SUM(
                                   CASE
                                       WHEN Categoria = 'Credito produtor' AND Origem <> 'ParticularCreditoProdutor' THEN Valor
                                       WHEN Origem = 'SaqueCreditoProdutor'
                                         OR Categoria IN ('Prestacao produtor', 'Retirada produtor', 'Frete produtor', 'Classificacao produtor', 'Embalagens produtor', 'Adiantamento produtor', 'Beneficiamento produtor', 'Comissao produtor')
                                       THEN -Valor
                                       ELSE 0
                                   END
                               ), 0) AS Movimento
                        FROM FluxoCaixa
                        WHERE TRIM(Pessoa) <> ''
                          AND (
                              (Categoria = 'Credito produtor' AND Origem <> 'ParticularCreditoProdutor')
                              OR Origem = 'SaqueCreditoProdutor'
                              OR Categoria IN ('Prestacao produtor', 'Retirada produtor', 'Frete produtor', 'Classificacao produtor', 'Embalagens produtor', 'Adiantamento produtor', 'Beneficiamento produtor', 'Comissao produtor')
                          )
                        GROUP BY TRIM(Pessoa)
                        UNION ALL
                        SELECT TRIM(Produtor) AS Pessoa, -COALESCE(SUM(Valor), 0) AS Movimento
                        FROM ParticularFundoRuralDescontos
                        WHERE TRIM(Produtor) <> ''
                        GROUP BY TRIM(Produtor)
                    )
                    GROUP BY Pessoa
                )
                WHERE Pessoa <> ''
                ON CONFLICT(Nome) DO UPDATE SET
                    Credito = excluded.Credito,
                    Ativo = 1;"
            ' Only used for producers created by this insert; existing rows keep their CriadoEm.
            command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Moves old ParticularFreteProdutor ledger entries into producer credit: each person's sum is
    ''' credited through AddCreditoProdutor, then the entries are deleted. Both happen in one
    ''' transaction, so credit is never applied twice. A second run finds no rows and returns early.
    ''' </summary>
    Private Shared Sub ReverterFreteProdutorParticularLegado(connection As SqliteConnection)
        Dim fretes As New List(Of Tuple(Of String, Decimal))()

        Using command = connection.CreateCommand()
            command.CommandText = "
                SELECT Pessoa, COALESCE(SUM(Valor), 0) AS Valor
                FROM FluxoCaixa
                WHERE Origem = 'ParticularFreteProdutor'
                GROUP BY Pessoa;"
            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' Names are grouped untrimmed here, but AddCreditoProdutor trims them, so
                    ' spellings that differ only by spaces go to the same producer.
                    fretes.Add(Tuple.Create(reader.GetString(reader.GetOrdinal("Pessoa")), Convert.ToDecimal(reader.GetDouble(reader.GetOrdinal("Valor")))))
                End While
            End Using
        End Using

        If fretes.Count = 0 Then
            Return
        End If

        Using transaction = connection.BeginTransaction()
            For Each frete In fretes
                AddCreditoProdutor(connection, transaction, frete.Item1, frete.Item2)
            Next

            Using command = connection.CreateCommand()
                command.Transaction = transaction
                command.CommandText = "DELETE FROM FluxoCaixa WHERE Origem = 'ParticularFreteProdutor';"
                command.ExecuteNonQuery()
            End Using

            transaction.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Makes sure the producer exists and is active without touching its credit; a blank name does
    ''' nothing.
    ''' </summary>
    Private Shared Sub EnsureProdutor(connection As SqliteConnection, produtor As String)
        Dim nome As String = If(produtor, "").Trim()
        If String.IsNullOrWhiteSpace(nome) Then
            Return
        End If

        Using command = connection.CreateCommand()
            command.CommandText = "
                INSERT INTO Produtores (Nome, Documento, Telefone, Cidade, Credito, Observacoes, Ativo, CriadoEm)
                VALUES ($nome, '', '', '', 0, '', 1, $criadoEm)
                ON CONFLICT(Nome) DO UPDATE SET Ativo = 1;"
            command.Parameters.AddWithValue("$nome", nome)
            command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Ensures a "master" login exists as an active Master profile. An existing one gets its name,
    ''' profile and active flag reset but keeps its password hash. A new one gets a hashed default
    ''' password from PasswordSecurity.Hash.
    ''' </summary>
    Private Shared Sub SeedMaster(connection As SqliteConnection)
        If UsuarioExists(connection, "master") Then
            Using command = connection.CreateCommand()
                command.CommandText = "
                    UPDATE Usuarios
                    SET Nome = 'carlos pereira',
                        Perfil = 'Master',
                        Ativo = 1
                    WHERE LOWER(Usuario) = 'master';"
                command.ExecuteNonQuery()
            End Using
        Else
            Using command = connection.CreateCommand()
                command.CommandText = "INSERT INTO Usuarios (Usuario, Nome, SenhaHash, Perfil, Ativo, CriadoEm) VALUES ('master', 'carlos pereira', $senhaHash, 'Master', 1, $criadoEm);"
                command.Parameters.AddWithValue("$senhaHash", PasswordSecurity.Hash("master"))
                command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"))
                command.ExecuteNonQuery()
            End Using
        End If
    End Sub

#End Region

#Region "Parametros / leitura"

    ''' <summary>
    ''' Next number is MAX(Id) + 1 with the current year: max Id 41 gives "ROM-yyyy-0042", an empty
    ''' table gives 0001, and the count is not reset per year. Past 9999 the format just adds
    ''' digits.
    ''' </summary>
    Private Shared Function NextNumero(connection As SqliteConnection) As String
        Using command = connection.CreateCommand()
            command.CommandText = "SELECT COALESCE(MAX(Id), 0) + 1 FROM Romaneios;"
            Dim nextId As Integer = Convert.ToInt32(command.ExecuteScalar())
            Return $"ROM-{Date.Today:yyyy}-{nextId:0000}"
        End Using
    End Function

    ''' <summary>
    ''' Fills the $ parameters the caller's romaneio INSERT or UPDATE uses; the names must match
    ''' that SQL. Data is stored as yyyy-MM-dd text, the form BuildDateFilter compares against.
    ''' </summary>
    Private Shared Sub AddRomaneioParameters(command As SqliteCommand, info As RomaneioInfo, numero As String)
        command.Parameters.AddWithValue("$numero", numero)
        command.Parameters.AddWithValue("$data", info.Data.ToString("yyyy-MM-dd"))
        command.Parameters.AddWithValue("$produtor", info.Produtor)
        command.Parameters.AddWithValue("$motorista", info.Motorista)
        command.Parameters.AddWithValue("$placa", info.Placa)
        command.Parameters.AddWithValue("$origem", info.Origem)
        command.Parameters.AddWithValue("$destino", info.Destino)
        command.Parameters.AddWithValue("$variedade", info.Variedade)
        command.Parameters.AddWithValue("$safra", info.Safra)
        command.Parameters.AddWithValue("$transportadora", info.Transportadora)
        command.Parameters.AddWithValue("$comprador", info.Comprador)
        command.Parameters.AddWithValue("$vendedor", info.Vendedor)
        command.Parameters.AddWithValue("$valorPagoProdutor", info.ValorPagoProdutor)
        command.Parameters.AddWithValue("$pedidoNota", info.PedidoNota)
        command.Parameters.AddWithValue("$contato", info.Contato)
        command.Parameters.AddWithValue("$telefone", info.Telefone)
        command.Parameters.AddWithValue("$status", info.Status)
        command.Parameters.AddWithValue("$observacoes", info.Observacoes)
        command.Parameters.AddWithValue("$createdAt", DateTime.UtcNow.ToString("O"))
    End Sub

    ''' <summary>
    ''' Maps the current reader row to a UsuarioInfo. The password hash is not read, and Ativo is
    ''' true only when the stored value is exactly 1.
    ''' </summary>
    Private Shared Function ReadUsuario(reader As SqliteDataReader) As UsuarioInfo
        Return New UsuarioInfo With {
            .Id = reader.GetInt32(reader.GetOrdinal("Id")),
            .Usuario = reader.GetString(reader.GetOrdinal("Usuario")),
            .Nome = reader.GetString(reader.GetOrdinal("Nome")),
            .Perfil = reader.GetString(reader.GetOrdinal("Perfil")),
            .Ativo = reader.GetInt32(reader.GetOrdinal("Ativo")) = 1
        }
    End Function

#End Region

#Region "Backup / restore"

    ''' <summary>
    ''' Checks that the file is a database with the three core tables before a restore. It is opened
    ''' read-only, and with pooling off the file is released when the Using ends.
    ''' </summary>
    Private Shared Sub ValidateBackup(path As String)
        Using connection As New SqliteConnection($"Data Source={path};Mode=ReadOnly;Pooling=False")
            connection.Open()
            Using command = connection.CreateCommand()
                command.CommandText = "SELECT COUNT(1) FROM sqlite_master WHERE type = 'table' AND name IN ('Romaneios', 'RomaneioItens', 'Usuarios');"
                ' sqlite_master table names are unique, so a count of 3 means all three exist;
                ' fewer throws with the message shown to the user.
                If Convert.ToInt32(command.ExecuteScalar()) < 3 Then
                    Throw New InvalidOperationException("O arquivo selecionado nao parece ser um backup valido.")
                End If
            End Using
        End Using
    End Sub

#End Region

End Class
