Imports Microsoft.Data.Sqlite

Partial Public Class RomaneioRepository
    ''' <summary>
    ''' ReadOnly and set only by the constructor shown here; the connection string and both path
    ''' properties are derived from it.
    ''' </summary>
    Private ReadOnly _dbPath As String
    ''' <summary>
    ''' Built once from _dbPath in the constructor and reused by every OpenConnection call, so each
    ''' connection points at the same file.
    ''' </summary>
    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' Picks the database location, makes sure its folder exists and builds the connection string.
    ''' It neither opens the database nor creates tables, which is left to Initialize.
    ''' </summary>
    Public Sub New()
        ' This is the folder of the running executable, so for a build started from bin\Debug it
        ' is that bin folder.
        Dim baseDirectory = AppContext.BaseDirectory
        ' The fixed installed location, which takes priority over the executable-relative one
        ' whenever the test below passes.
        Dim installedDataPath = IO.Path.Combine("C:\Sistema Romaneio", "Data", "romaneio.db")

        ' Instalador: script de banco para a pasta C:\Sistema Romaneio.
        ' Execucao manual dentro de bin\Debug ou bin\Release: mantem Data local ao executavel.
        If IO.File.Exists(installedDataPath) OrElse
           baseDirectory.StartsWith("C:\Sistema Romaneio", StringComparison.OrdinalIgnoreCase) Then
            ' Chosen when a database already exists there or when the executable lives under that
            ' folder. StartsWith is a plain text prefix test that ignores case, so any path
            ' beginning with C:\Sistema Romaneio counts. In the second case the file may not exist
            ' yet and is created on first open.
            _dbPath = installedDataPath
        Else
            ' Used otherwise, which gives a Data folder beside the executable, for example
            ' bin\Debug\Data\romaneio.db.
            _dbPath = IO.Path.Combine(baseDirectory, "Data", "romaneio.db")
        End If

        ' Opening a connection creates the database file but not its folder, so the folder has to
        ' exist beforehand.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(_dbPath))
        ' Only the Data Source keyword is given, so Microsoft.Data.Sqlite uses its default
        ' read-write-create mode and the file appears on the first Open.
        _connectionString = $"Data Source={_dbPath}"
    End Sub

    ''' <summary>
    ''' Returns the path resolved by the constructor without checking that the file exists.
    ''' </summary>
    Public ReadOnly Property DatabasePath As String
        Get
            Return _dbPath
        End Get
    End Property

    ''' <summary>
    ''' Recomputed from _dbPath on each read, which gives the same folder the constructor created.
    ''' </summary>
    Public ReadOnly Property DataDirectory As String
        Get
            Return IO.Path.GetDirectoryName(_dbPath)
        End Get
    End Property

    ''' <summary>
    ''' The connection is returned already open. The caller owns it and must dispose it.
    ''' </summary>
    Private Function OpenConnection() As SqliteConnection
        Dim connection = New SqliteConnection(_connectionString)
        ' On a fresh install this first Open creates an empty database file, and it has no tables
        ' until Initialize runs.
        connection.Open()
        Return connection
    End Function

    ''' <summary>
    ''' On one connection it runs table creation, then column upgrades, then data backfills, then
    ''' the seeding and recalculation calls, in that order. Later steps read columns that earlier
    ''' steps add, so the order must be kept.
    ''' </summary>
    Public Sub Initialize()
        Using connection = OpenConnection()
            Execute(connection, "PRAGMA foreign_keys = ON;")

            ' Romaneios.Id is what RomaneioItens.RomaneioId references and what FluxoCaixa rows of
            ' category Credito produtor store in ReferenciaId, as GetRomaneiosTable shows.
            Execute(connection, "
                CREATE TABLE IF NOT EXISTS Romaneios (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    Numero TEXT NOT NULL,
                    Data TEXT NOT NULL,
                    Produtor TEXT NOT NULL,
                    Motorista TEXT NOT NULL,
                    Placa TEXT NOT NULL,
                    Origem TEXT NOT NULL,
                    Destino TEXT NOT NULL,
                    Variedade TEXT NOT NULL,
                    Safra TEXT NOT NULL,
                    Transportadora TEXT NOT NULL,
                    Comprador TEXT NOT NULL,
                    Vendedor TEXT NOT NULL DEFAULT '',
                    ValorPagoProdutor REAL NOT NULL DEFAULT 0,
                    PedidoNota TEXT NOT NULL,
                    ValorFrete REAL NOT NULL DEFAULT 0,
                    ValorNotaFiscal REAL NOT NULL DEFAULT 0,
                    FundoRuralFlag TEXT NOT NULL DEFAULT 'Sem fundo rural',
                    BatataPostaFlag TEXT NOT NULL DEFAULT 'Batata nao posta',
                    Contato TEXT NOT NULL,
                    Telefone TEXT NOT NULL,
                    Status TEXT NOT NULL,
                    Observacoes TEXT NOT NULL,
                    EstoqueBaixado INTEGER NOT NULL DEFAULT 0,
                    CreatedAt TEXT NOT NULL
                );")

            ' Items have no ordering column, so GetItensTable sorts them by Id and insertion order
            ' becomes display order. Quantidade times PesoUnitarioKg gives the item weight, and
            ' Quantidade times ValorQuantidade gives its value.
            Execute(connection, "
                CREATE TABLE IF NOT EXISTS RomaneioItens (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    RomaneioId INTEGER NOT NULL,
                    Lote TEXT NOT NULL,
                    Produtor TEXT NOT NULL DEFAULT '',
                    Variedade TEXT NOT NULL DEFAULT 'Batata',
                    Classificacao TEXT NOT NULL,
                    TipoEmbalagem TEXT NOT NULL,
                    Quantidade REAL NOT NULL,
                    PesoUnitarioKg REAL NOT NULL,
                    ValorQuantidade REAL NOT NULL DEFAULT 0,
                    Observacoes TEXT NOT NULL,
                    FOREIGN KEY (RomaneioId) REFERENCES Romaneios(Id) ON DELETE CASCADE
                );")

            ' Usuario is UNIQUE under SQLite's default binary comparison, so it rejects only exact
            ' duplicates. Logins that differ only in case can both be stored, while
            ' ValidateUsuario matches case-insensitively and takes the first row returned.
            Execute(connection, "
                CREATE TABLE IF NOT EXISTS Usuarios (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    Usuario TEXT NOT NULL UNIQUE,
                    Nome TEXT NOT NULL,
                    Documento TEXT NOT NULL DEFAULT '',
                    SenhaHash TEXT NOT NULL,
                    Perfil TEXT NOT NULL,
                    Ativo INTEGER NOT NULL DEFAULT 1,
                    CriadoEm TEXT NOT NULL
                );")

            ' The other tables here refer to a producer by name text rather than by Id, for
            ' example RomaneioItens.Produtor and ProdutoRecebido.Produtor. Renaming a row here
            ' therefore changes nothing in those tables.
            Execute(connection, "
                CREATE TABLE IF NOT EXISTS Produtores (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    Nome TEXT NOT NULL UNIQUE,
                    Documento TEXT NOT NULL,
                    Telefone TEXT NOT NULL,
                    Cep TEXT NOT NULL DEFAULT '',
                    Cidade TEXT NOT NULL,
                    Credito REAL NOT NULL DEFAULT 0,
                    FundoRuralPercentual REAL NOT NULL DEFAULT 0,
                    Observacoes TEXT NOT NULL,
                    Ativo INTEGER NOT NULL DEFAULT 1,
                    CriadoEm TEXT NOT NULL
                );")

            ' Cidade holds city and UF together, which GetClienteParticularInfo splits apart. Only
            ' rows with Ativo = 1 are accepted by that lookup.
            Execute(connection, "
                CREATE TABLE IF NOT EXISTS Clientes (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    Nome TEXT NOT NULL UNIQUE,
                    Documento TEXT NOT NULL,
                    Telefone TEXT NOT NULL,
                    Cep TEXT NOT NULL DEFAULT '',
                    Cidade TEXT NOT NULL,
                    Observacoes TEXT NOT NULL,
                    Ativo INTEGER NOT NULL DEFAULT 1,
                    CriadoEm TEXT NOT NULL
                );")

            Execute(connection, "
                CREATE TABLE IF NOT EXISTS RetiradasPrestacao (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    Data TEXT NOT NULL,
                    Tipo TEXT NOT NULL,
                    Nome TEXT NOT NULL,
                    Valor REAL NOT NULL,
                    Observacoes TEXT NOT NULL,
                    CriadoEm TEXT NOT NULL
                );")

            ' ReferenciaId depends on the row. For category Credito produtor it holds a
            ' Romaneios.Id, and for origin SaqueCreditoProdutor it holds the Id of the FluxoCaixa
            ' credit row being drawn down. The default 0 matches no row, since AUTOINCREMENT ids
            ' start at 1.
            Execute(connection, "
                CREATE TABLE IF NOT EXISTS FluxoCaixa (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    Data TEXT NOT NULL,
                    Tipo TEXT NOT NULL,
                    Categoria TEXT NOT NULL,
                    Descricao TEXT NOT NULL,
                    Valor REAL NOT NULL,
                    Observacoes TEXT NOT NULL,
                    Origem TEXT NOT NULL DEFAULT 'Manual',
                    ReferenciaId INTEGER NOT NULL DEFAULT 0,
                    ReferenciaExibicao TEXT NOT NULL DEFAULT '',
                    Pessoa TEXT NOT NULL DEFAULT '',
                    DataVencimento TEXT NOT NULL DEFAULT '',
                    DataEfetiva TEXT NOT NULL DEFAULT '',
                    FormaPagamento TEXT NOT NULL DEFAULT '',
                    Status TEXT NOT NULL DEFAULT 'Pendente',
                    Carga TEXT NOT NULL DEFAULT '',
                    ValorBruto REAL NOT NULL DEFAULT 0,
                    Descontos REAL NOT NULL DEFAULT 0,
                    ValorLiquido REAL NOT NULL DEFAULT 0,
                    CriadoEm TEXT NOT NULL
                );")

            ' Unlike RomaneioItens, RomaneioId here has no FOREIGN KEY clause, so the schema
            ' neither checks the value nor removes these rows when a manifest is deleted.
            Execute(connection, "
                CREATE TABLE IF NOT EXISTS ParticularFundoRuralDescontos (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    RomaneioId INTEGER NOT NULL,
                    Produtor TEXT NOT NULL,
                    Percentual REAL NOT NULL DEFAULT 0,
                    Valor REAL NOT NULL DEFAULT 0,
                    CriadoEm TEXT NOT NULL
                );")

            ' Quantidade is counted in the unit named by TipoUnidade, while QuantidadeKg and
            ' SaldoKg are in kilograms. GetRomaneiosTable takes ValorSacaProdutor from the newest
            ' row for a given producer and lot.
            Execute(connection, "
                CREATE TABLE IF NOT EXISTS ProdutoRecebido (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    DataRecebimento TEXT NOT NULL,
                    Produtor TEXT NOT NULL,
                    Lote TEXT NOT NULL,
                    TipoUnidade TEXT NOT NULL DEFAULT 'Sacas',
                    Quantidade REAL NOT NULL,
                    PesoUnitarioKg REAL NOT NULL DEFAULT 50,
                    Motorista TEXT NOT NULL DEFAULT '',
                    Veiculo TEXT NOT NULL DEFAULT '',
                    ValorFreteRoca REAL NOT NULL DEFAULT 0,
                    ValorSacaProdutor REAL NOT NULL DEFAULT 0,
                    QuantidadeKg REAL NOT NULL DEFAULT 0,
                    SaldoKg REAL NOT NULL DEFAULT 0,
                    MediaSacasPorBag REAL NOT NULL DEFAULT 0,
                    BagsLavados REAL NOT NULL DEFAULT 0,
                    SacosProduzidos REAL NOT NULL DEFAULT 0,
                    CriadoEm TEXT NOT NULL
                );")

            Execute(connection, "
                CREATE TABLE IF NOT EXISTS Produtos (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    Nome TEXT NOT NULL UNIQUE,
                    QuantidadeEstoque REAL NOT NULL DEFAULT 0,
                    Observacoes TEXT NOT NULL DEFAULT '',
                    Ativo INTEGER NOT NULL DEFAULT 1,
                    CriadoEm TEXT NOT NULL
                );")

            ' The CHECK accepts only Id 1, so the table holds at most one company row; Initialize
            ' copies that row into Remetentes when it has a name.
            Execute(connection, "
                CREATE TABLE IF NOT EXISTS Empresa (
                    Id INTEGER PRIMARY KEY CHECK (Id = 1),
                    Nome TEXT NOT NULL DEFAULT '',
                    Documento TEXT NOT NULL DEFAULT '',
                    Telefone TEXT NOT NULL DEFAULT '',
                    Cidade TEXT NOT NULL DEFAULT '',
                    Endereco TEXT NOT NULL DEFAULT '',
                    LogoPath TEXT NOT NULL DEFAULT '',
                    AtualizadoEm TEXT NOT NULL DEFAULT ''
                );")

            ' Some rows come from the Empresa copy in Initialize, whose duplicate check ignores
            ' ASCII case, whereas the UNIQUE constraint on Nome compares exactly.
            Execute(connection, "
                CREATE TABLE IF NOT EXISTS Remetentes (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    Nome TEXT NOT NULL UNIQUE,
                    Documento TEXT NOT NULL DEFAULT '',
                    Cnh TEXT NOT NULL DEFAULT '',
                    Categoria TEXT NOT NULL DEFAULT '',
                    Telefone TEXT NOT NULL DEFAULT '',
                    Cep TEXT NOT NULL DEFAULT '',
                    Bairro TEXT NOT NULL DEFAULT '',
                    Cidade TEXT NOT NULL DEFAULT '',
                    Endereco TEXT NOT NULL DEFAULT '',
                    LogoPath TEXT NOT NULL DEFAULT '',
                    Ativo INTEGER NOT NULL DEFAULT 1,
                    CriadoEm TEXT NOT NULL
                );")

            ' Cnh and Categoria are missing from this statement, but the EnsureColumn list adds
            ' them, so both new and old databases end up with those columns.
            Execute(connection, "
                CREATE TABLE IF NOT EXISTS Motoristas (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    Nome TEXT NOT NULL UNIQUE,
                    Documento TEXT NOT NULL DEFAULT '',
                    Telefone TEXT NOT NULL DEFAULT '',
                    Cep TEXT NOT NULL DEFAULT '',
                    Cidade TEXT NOT NULL DEFAULT '',
                    Observacoes TEXT NOT NULL DEFAULT '',
                    Ativo INTEGER NOT NULL DEFAULT 1,
                    CriadoEm TEXT NOT NULL
                );")

            Execute(connection, "
                CREATE TABLE IF NOT EXISTS Veiculos (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    Placa TEXT NOT NULL UNIQUE,
                    Modelo TEXT NOT NULL DEFAULT '',
                    FreteiroNome TEXT NOT NULL DEFAULT '',
                    FreteiroDocumento TEXT NOT NULL DEFAULT '',
                    FreteiroTelefone TEXT NOT NULL DEFAULT '',
                    FreteiroCidade TEXT NOT NULL DEFAULT '',
                    FreteiroPix TEXT NOT NULL DEFAULT '',
                    FreteiroBanco TEXT NOT NULL DEFAULT '',
                    Observacoes TEXT NOT NULL DEFAULT '',
                    Ativo INTEGER NOT NULL DEFAULT 1,
                    CriadoEm TEXT NOT NULL
                );")

            ' Same single-row rule as Empresa, with the CHECK holding Id at 1.
            Execute(connection, "
                CREATE TABLE IF NOT EXISTS SyncConfig (
                    Id INTEGER PRIMARY KEY CHECK (Id = 1),
                    ApiUrl TEXT NOT NULL DEFAULT '',
                    ApiToken TEXT NOT NULL DEFAULT '',
                    UltimaSincronizacao TEXT NOT NULL DEFAULT '',
                    AtualizadoEm TEXT NOT NULL DEFAULT ''
                );")

            Execute(connection, "
                CREATE TABLE IF NOT EXISTS SyncLog (
                    Id INTEGER PRIMARY KEY AUTOINCREMENT,
                    DataHora TEXT NOT NULL,
                    Tipo TEXT NOT NULL,
                    Mensagem TEXT NOT NULL,
                    Detalhes TEXT NOT NULL DEFAULT ''
                );")

            ' CREATE TABLE IF NOT EXISTS never alters a table that already exists, so older
            ' databases get their newer columns here. A column added to a CREATE statement above
            ' also needs a line in this list. SQLite only accepts ADD COLUMN with NOT NULL when
            ' there is a non-null DEFAULT, which is why every entry has one.
            EnsureColumn(connection, "Romaneios", "Vendedor", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Romaneios", "ValorPagoProdutor", "REAL NOT NULL DEFAULT 0")
            EnsureColumn(connection, "Romaneios", "EstoqueBaixado", "INTEGER NOT NULL DEFAULT 0")
            EnsureColumn(connection, "Romaneios", "ValorFrete", "REAL NOT NULL DEFAULT 0")
            EnsureColumn(connection, "Romaneios", "ValorNotaFiscal", "REAL NOT NULL DEFAULT 0")
            EnsureColumn(connection, "Romaneios", "FundoRuralFlag", "TEXT NOT NULL DEFAULT 'Sem fundo rural'")
            EnsureColumn(connection, "Romaneios", "BatataPostaFlag", "TEXT NOT NULL DEFAULT 'Batata nao posta'")
            EnsureColumn(connection, "RomaneioItens", "Produtor", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "RomaneioItens", "Variedade", "TEXT NOT NULL DEFAULT 'Batata'")
            EnsureColumn(connection, "RomaneioItens", "ValorQuantidade", "REAL NOT NULL DEFAULT 0")
            EnsureColumn(connection, "Produtores", "Cep", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Produtores", "Credito", "REAL NOT NULL DEFAULT 0")
            EnsureColumn(connection, "Produtores", "FundoRuralPercentual", "REAL NOT NULL DEFAULT 0")
            EnsureColumn(connection, "Clientes", "Cep", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Usuarios", "Documento", "TEXT NOT NULL DEFAULT ''")
            ' Existing rows receive 'Sacas', which places them in the Sacas and Bag backfill below
            ' rather than the Granel kg or Toneladas ones.
            EnsureColumn(connection, "ProdutoRecebido", "TipoUnidade", "TEXT NOT NULL DEFAULT 'Sacas'")
            ' Existing rows receive 50 here before the Sacas and Bag backfill multiplies
            ' Quantidade by this column. A pre-existing row of 20 therefore ends with QuantidadeKg
            ' 1000.
            EnsureColumn(connection, "ProdutoRecebido", "PesoUnitarioKg", "REAL NOT NULL DEFAULT 50")
            EnsureColumn(connection, "ProdutoRecebido", "Motorista", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "ProdutoRecebido", "Veiculo", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "ProdutoRecebido", "ValorFreteRoca", "REAL NOT NULL DEFAULT 0")
            EnsureColumn(connection, "ProdutoRecebido", "ValorSacaProdutor", "REAL NOT NULL DEFAULT 0")
            ' Must exist before the backfills below, which select rows by QuantidadeKg = 0. The
            ' default 0 is what marks a row as not yet converted.
            EnsureColumn(connection, "ProdutoRecebido", "QuantidadeKg", "REAL NOT NULL DEFAULT 0")
            EnsureColumn(connection, "ProdutoRecebido", "SaldoKg", "REAL NOT NULL DEFAULT 0")
            EnsureColumn(connection, "ProdutoRecebido", "MediaSacasPorBag", "REAL NOT NULL DEFAULT 0")
            EnsureColumn(connection, "ProdutoRecebido", "BagsLavados", "REAL NOT NULL DEFAULT 0")
            EnsureColumn(connection, "ProdutoRecebido", "SacosProduzidos", "REAL NOT NULL DEFAULT 0")
            EnsureColumn(connection, "Produtos", "QuantidadeEstoque", "REAL NOT NULL DEFAULT 0")
            EnsureColumn(connection, "Produtos", "Observacoes", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Produtos", "Ativo", "INTEGER NOT NULL DEFAULT 1")
            EnsureColumn(connection, "Empresa", "Documento", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Empresa", "Telefone", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Empresa", "Cidade", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Empresa", "Endereco", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Empresa", "LogoPath", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Remetentes", "Documento", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Remetentes", "Telefone", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Remetentes", "Cep", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Remetentes", "Bairro", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Remetentes", "Cidade", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Remetentes", "Endereco", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Remetentes", "LogoPath", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Remetentes", "Ativo", "INTEGER NOT NULL DEFAULT 1")
            EnsureColumn(connection, "Motoristas", "Cep", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Motoristas", "Documento", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Motoristas", "Cnh", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Motoristas", "Categoria", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Motoristas", "Telefone", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Motoristas", "Cidade", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Motoristas", "Observacoes", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Motoristas", "Ativo", "INTEGER NOT NULL DEFAULT 1")
            EnsureColumn(connection, "Veiculos", "Modelo", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Veiculos", "FreteiroNome", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Veiculos", "FreteiroDocumento", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Veiculos", "FreteiroTelefone", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Veiculos", "FreteiroCidade", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Veiculos", "FreteiroPix", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Veiculos", "FreteiroBanco", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Veiculos", "Observacoes", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "Veiculos", "Ativo", "INTEGER NOT NULL DEFAULT 1")
            ' Older rows get an empty category, so they never match the Credito produtor filter in
            ' GetRomaneiosTable.
            EnsureColumn(connection, "FluxoCaixa", "Categoria", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "FluxoCaixa", "Descricao", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "FluxoCaixa", "Observacoes", "TEXT NOT NULL DEFAULT ''")
            ' Rows that predate this column are labelled Manual, so none of them count as
            ' SaqueCreditoProdutor withdrawals.
            EnsureColumn(connection, "FluxoCaixa", "Origem", "TEXT NOT NULL DEFAULT 'Manual'")
            EnsureColumn(connection, "FluxoCaixa", "ReferenciaId", "INTEGER NOT NULL DEFAULT 0")
            EnsureColumn(connection, "FluxoCaixa", "ReferenciaExibicao", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "FluxoCaixa", "Pessoa", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "FluxoCaixa", "DataVencimento", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "FluxoCaixa", "DataEfetiva", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "FluxoCaixa", "FormaPagamento", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "FluxoCaixa", "Status", "TEXT NOT NULL DEFAULT 'Pendente'")
            EnsureColumn(connection, "FluxoCaixa", "Carga", "TEXT NOT NULL DEFAULT ''")
            EnsureColumn(connection, "FluxoCaixa", "ValorBruto", "REAL NOT NULL DEFAULT 0")
            EnsureColumn(connection, "FluxoCaixa", "Descontos", "REAL NOT NULL DEFAULT 0")
            ' Added ahead of the UPDATE that copies Valor into this column, which relies on the
            ' column being present in older databases.
            EnsureColumn(connection, "FluxoCaixa", "ValorLiquido", "REAL NOT NULL DEFAULT 0")
            ' Fills ValorLiquido for rows from before that column existed. The WHERE clause makes
            ' the statement safe to re-run on every start, but it also resets any row whose net
            ' value is 0 while Valor is positive.
            Execute(connection, "UPDATE FluxoCaixa SET ValorLiquido = Valor WHERE ValorLiquido = 0 AND Valor > 0;")
            ' Backfills weight for rows that predate QuantidadeKg. Sacas and Bag multiply by the
            ' unit weight, so 20 sacas at 50 kg give 1000 kg. SaldoKg is only filled when it is
            ' still 0, so an existing balance is kept. Rows with any other TipoUnidade are left
            ' untouched.
            Execute(connection, "UPDATE ProdutoRecebido SET QuantidadeKg = Quantidade * PesoUnitarioKg, SaldoKg = CASE WHEN SaldoKg = 0 THEN Quantidade * PesoUnitarioKg ELSE SaldoKg END WHERE QuantidadeKg = 0 AND TipoUnidade IN ('Sacas', 'Bag');")
            ' Granel kg rows already count in kilograms, so Quantidade is copied as is.
            Execute(connection, "UPDATE ProdutoRecebido SET QuantidadeKg = Quantidade, SaldoKg = CASE WHEN SaldoKg = 0 THEN Quantidade ELSE SaldoKg END WHERE QuantidadeKg = 0 AND TipoUnidade = 'Granel kg';")
            ' Toneladas rows are converted at 1000 kg each, so 2.5 becomes 2500 kg.
            Execute(connection, "UPDATE ProdutoRecebido SET QuantidadeKg = Quantidade * 1000, SaldoKg = CASE WHEN SaldoKg = 0 THEN Quantidade * 1000 ELSE SaldoKg END WHERE QuantidadeKg = 0 AND TipoUnidade = 'Toneladas';")
            ' Copies the company record into Remetentes once, when it has a name. The
            ' case-insensitive name check stops later runs from inserting it again. CriadoEm falls
            ' back to the current time when AtualizadoEm is blank.
            Execute(connection, "
                INSERT INTO Remetentes (Nome, Documento, Telefone, Cep, Bairro, Cidade, Endereco, LogoPath, Ativo, CriadoEm)
                SELECT Nome, Documento, Telefone, '', '', Cidade, Endereco, LogoPath, 1, COALESCE(NULLIF(AtualizadoEm, ''), datetime('now'))
                FROM Empresa
                WHERE TRIM(Nome) <> ''
                  AND NOT EXISTS (SELECT 1 FROM Remetentes WHERE LOWER(Remetentes.Nome) = LOWER(Empresa.Nome));")

            ' These run after every table, column and backfill above, so they can rely on the full
            ' schema.
            SeedMaster(connection)
            ReverterFreteProdutorParticularLegado(connection)
            ' Runs last, after the legacy reversal on the same connection, so whatever that step
            ' changed is already in place when credits are recalculated.
            RecalcularCreditosProdutores(connection)
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing for an unknown user, an inactive user, or a wrong password alike, so the
    ''' caller cannot tell the three apart. The login is trimmed before matching, which means a null
    ''' usuario throws.
    ''' </summary>
    Public Function ValidateUsuario(usuario As String, senha As String) As UsuarioInfo
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                ' In SQLite, LOWER folds only ASCII letters, so logins that differ in accented
                ' capitals do not match each other.
                command.CommandText = "SELECT * FROM Usuarios WHERE LOWER(Usuario) = LOWER($usuario) LIMIT 1;"
                ' Only the login is trimmed; the password reaches Verify exactly as typed.
                command.Parameters.AddWithValue("$usuario", usuario.Trim())

                Using reader = command.ExecuteReader()
                    If Not reader.Read() Then Return Nothing
                    ' The account's active flag is checked before any password verification runs.
                    If reader.GetInt32(reader.GetOrdinal("Ativo")) <> 1 Then Return Nothing

                    ' SenhaHash is NOT NULL in the schema, so GetString does not meet a database
                    ' null here.
                    Dim hash = reader.GetString(reader.GetOrdinal("SenhaHash"))
                    ' The password never enters the SQL text; it is compared against the stored
                    ' hash inside PasswordSecurity.Verify.
                    If Not PasswordSecurity.Verify(senha, hash) Then Return Nothing

                    ' Reads from the row the reader is currently on, which is the one matched
                    ' above.
                    Return ReadUsuario(reader)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' TotalPagoProdutor first sums this manifest's Credito produtor rows in FluxoCaixa, each minus
    ''' the SaqueCreditoProdutor rows that reference it, so a 1000 credit with withdrawals of 200
    ''' and 100 counts 700. Only when no credit row exists does that SUM give NULL, and then the
    ''' fallback applies. It multiplies each item's Quantidade by the newest positive
    ''' ValorSacaProdutor for its Produtor and Lote (by DataRecebimento, then Id), or by the
    ''' manifest's ValorPagoProdutor if none is found. For example, 10 at 80 plus 5 at 70 gives
    ''' 1150. ValorVendedor is ValorTotal minus that amount, so a ValorTotal of 1500 gives 350. A
    ''' fully withdrawn credit yields 0, not the fallback.
    ''' </summary>
    Public Function GetRomaneiosTable() As DataTable
        ' The LEFT JOIN keeps manifests that have no items. Their sums become 0 through COALESCE,
        ' while Produtores comes back NULL because GROUP_CONCAT has no rows to join.
        Return QueryTable("
            SELECT r.Id, r.Numero, r.Data, GROUP_CONCAT(DISTINCT i.Produtor) AS Produtores, r.Comprador, r.Vendedor, r.Status,
                   COALESCE(SUM(i.Quantidade), 0) AS Quantidade,
                   COALESCE(SUM(i.Quantidade * i.PesoUnitarioKg), 0) AS PesoTotalKg,
                   COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS ValorTotal,
                   COALESCE((SELECT SUM(fc.Valor - COALESCE((SELECT SUM(s.Valor) FROM FluxoCaixa s WHERE s.Origem = 'SaqueCreditoProdutor' AND s.ReferenciaId = fc.Id), 0)) FROM FluxoCaixa fc WHERE fc.Categoria = 'Credito produtor' AND fc.ReferenciaId = r.Id), COALESCE(SUM(i.Quantidade * COALESCE((SELECT pr.ValorSacaProdutor FROM ProdutoRecebido pr WHERE pr.Produtor = i.Produtor AND pr.Lote = i.Lote AND pr.ValorSacaProdutor > 0 ORDER BY pr.DataRecebimento DESC, pr.Id DESC LIMIT 1), r.ValorPagoProdutor)), 0)) AS TotalPagoProdutor,
                   COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) - COALESCE((SELECT SUM(fc.Valor - COALESCE((SELECT SUM(s.Valor) FROM FluxoCaixa s WHERE s.Origem = 'SaqueCreditoProdutor' AND s.ReferenciaId = fc.Id), 0)) FROM FluxoCaixa fc WHERE fc.Categoria = 'Credito produtor' AND fc.ReferenciaId = r.Id), COALESCE(SUM(i.Quantidade * COALESCE((SELECT pr.ValorSacaProdutor FROM ProdutoRecebido pr WHERE pr.Produtor = i.Produtor AND pr.Lote = i.Lote AND pr.ValorSacaProdutor > 0 ORDER BY pr.DataRecebimento DESC, pr.Id DESC LIMIT 1), r.ValorPagoProdutor)), 0)) AS ValorVendedor
            FROM Romaneios r
            LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
            GROUP BY r.Id
            ORDER BY r.Id DESC;")
    End Function

    ''' <summary>
    ''' Returns one manifest's items with weight and value totals computed per row. TipoEmbalagem is
    ''' exposed under the column name TipoSacaria, so anything binding to the result must use that
    ''' name.
    ''' </summary>
    Public Function GetItensTable(romaneioId As Integer) As DataTable
        ' An unknown romaneioId yields an empty table with the columns still present. Rows come
        ' back in insertion order.
        Dim table As New DataTable()
        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "
                    SELECT Id, Lote, Produtor, Variedade, Classificacao, TipoEmbalagem AS TipoSacaria, Quantidade, PesoUnitarioKg,
                           ValorQuantidade, Quantidade * PesoUnitarioKg AS PesoTotalKg,
                           Quantidade * ValorQuantidade AS ValorTotal, Observacoes
                    FROM RomaneioItens
                    WHERE RomaneioId = $id
                    ORDER BY Id;"
                command.Parameters.AddWithValue("$id", romaneioId)
                FillTable(command, table)
            End Using
        End Using
        Return table
    End Function

    ''' <summary>
    ''' Returns every row of either table, active or inactive, with all columns.
    ''' </summary>
    Public Function GetPessoasTable(tableName As String) As DataTable
        ' Table names cannot be bound as parameters, so only these two literal names are allowed
        ' to reach the interpolated SQL below.
        If tableName <> "Produtores" AndAlso tableName <> "Clientes" Then
            ' Any other value, including Nothing, ends here, because Visual Basic compares Nothing
            ' as an empty string.
            Throw New ArgumentException("Tabela invalida.")
        End If

        ' ORDER BY Nome uses SQLite's binary collation. Names starting with a capital letter
        ' therefore sort before lowercase ones, and names with accented letters sort after plain
        ' ASCII ones.
        Return QueryTable($"SELECT * FROM {tableName} ORDER BY Nome;")
    End Function

    ''' <summary>
    ''' Resolves a typed client name to the stored name plus split city and UF. Only active clients
    ''' are considered, so an inactive client with that name is treated as unknown.
    ''' </summary>
    Public Function GetClienteParticularInfo(nome As String) As ParticularInfo
        ' If(nome, "") turns Nothing into an empty string before Trim, so a null name does not
        ' throw here, unlike the login in ValidateUsuario.
        Dim info As New ParticularInfo() With {
            .Cliente = If(nome, "").Trim()
        }
        ' A null or blank name returns at once with an empty Cliente and no query.
        If String.IsNullOrWhiteSpace(info.Cliente) Then Return info

        Using connection = OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText = "
                    SELECT Nome, Cidade
                    FROM Clientes
                    WHERE Ativo = 1 AND LOWER(Nome) = LOWER($nome)
                    LIMIT 1;"
                ' Matching uses the trimmed name and ignores case only for ASCII letters, as in
                ' ValidateUsuario.
                command.Parameters.AddWithValue("$nome", info.Cliente)
                Using reader = command.ExecuteReader()
                    If reader.Read() Then
                        ' The stored spelling replaces the caller's input. When nothing matches,
                        ' the trimmed input stays and the city and UF are left unset.
                        info.Cliente = reader.GetString(reader.GetOrdinal("Nome"))
                        ' Cidade holds both the city and the UF, and SplitCidadeUf separates them.
                        Dim cidadeUf = SplitCidadeUf(reader.GetString(reader.GetOrdinal("Cidade")))
                        info.ClienteCidade = cidadeUf.Item1
                        info.ClienteUf = cidadeUf.Item2
                    End If
                End Using
            End Using
        End Using

        Return info
    End Function

End Class
