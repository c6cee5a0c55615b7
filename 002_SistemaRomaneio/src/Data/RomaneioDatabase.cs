/*
 * Wraps one SQLite database file for the shipment records (Romaneios) and their items, the
 * registries of producers, clients, drivers, vehicles and users, cash-flow entries, received
 * product and configurable reports. It resolves the file path, then builds and migrates the schema
 * in InitializeAsync, which must run on a fresh file before other calls and runs again after a
 * restore. Every public method opens its own short-lived connection from the stored connection
 * string. Writes that must succeed or fail together share one transaction: the particular online
 * save and the product receipt pass the connection and transaction to static helpers. Row readers
 * map columns to model objects by column name, not position.
 */
using Microsoft.Data.Sqlite;
using SistemaRomaneio.Models;

namespace SistemaRomaneio.Data;

public class RomaneioDatabase
{
    /// <summary>
    /// Holds "Data Source=" plus the resolved path. CreateConnection builds every connection from
    /// it, so changing it redirects every query, the backup source and the migrations together.
    /// </summary>
    private readonly string _connectionString;
    /// <summary>
    /// Kept only for SeedMasterUserAsync, which reads the MasterUser section each time
    /// InitializeAsync runs.
    /// </summary>
    private readonly IConfiguration _configuration;
    /// <summary>
    /// Absolute form of the resolved path. Restore overwrites this exact file, and the safety
    /// backups go to a "Backups" folder beside it.
    /// </summary>
    private readonly string _databasePath;

    public string DatabasePath => _databasePath;

    /// <summary>
    /// The "RomaneioDb" connection string is treated as a plain file path, because the constructor
    /// adds the "Data Source=" prefix itself. Resolution: a blank value gives &lt;content
    /// root&gt;/Data/romaneio.db, a fully qualified path is kept as given, and a relative path is
    /// joined to the content root. For example, "db/app.db" with content root /srv/app becomes
    /// /srv/app/db/app.db.
    /// </summary>
    public RomaneioDatabase(IConfiguration configuration, IWebHostEnvironment environment)
    {
        _configuration = configuration;
        var configured = configuration.GetConnectionString("RomaneioDb");
        var resolved = string.IsNullOrWhiteSpace(configured)
            ? Path.Combine(environment.ContentRootPath, "Data", "romaneio.db")
            : Path.IsPathFullyQualified(configured)
                ? configured
                : Path.Combine(environment.ContentRootPath, configured);

        // SQLite can create a missing database file but not a missing folder, so the parent folder
        // is created here before any connection opens.
        Directory.CreateDirectory(Path.GetDirectoryName(resolved)!);
        _databasePath = Path.GetFullPath(resolved);
        _connectionString = $"Data Source={resolved}";
    }

    /// <summary>
    /// Copies the live database into a new file named with the local time to the second, using
    /// SQLite's online backup through BackupDatabase. The copy is consistent even while the
    /// database is in use. Returns the full path of the new file, which RestoreBackupFileAsync
    /// hands back to its caller as the safety copy.
    /// </summary>
    public async Task<string> CreateBackupFileAsync(string backupDirectory)
    {
        Directory.CreateDirectory(backupDirectory);
        var backupPath = Path.Combine(
            backupDirectory,
            $"romaneio-backup-{DateTime.Now:yyyyMMdd-HHmmss}.db");

        // The scoped block disposes both connections before the pools are cleared below, so the
        // clear can release their file handles.
        await using (var source = CreateConnection())
        {
            await source.OpenAsync();

            // Pooling is turned off for the destination so its handle on the backup file closes
            // when it is disposed and the file can be moved or deleted straight away.
            await using var destination = new SqliteConnection($"Data Source={backupPath};Pooling=False");
            await destination.OpenAsync();
            source.BackupDatabase(destination);
        }

        // Clears pooled connections that still hold file handles after the copy.
        // RestoreBackupFileAsync depends on this before it overwrites the live file.
        SqliteConnection.ClearAllPools();
        return backupPath;
    }

    /// <summary>
    /// Restores an uploaded backup in a fixed order: reject empty input, check the extension, spool
    /// the stream to a temp file, validate that file, back up the current database, overwrite it,
    /// then rerun InitializeAsync. Validation comes before any backup or overwrite, so a bad upload
    /// leaves the live database untouched. Returns the safety backup path, or an empty string when
    /// there was no live file to back up.
    /// </summary>
    public async Task<string> RestoreBackupFileAsync(Stream backupStream, string originalFileName)
    {
        // An empty upload is rejected before anything is written to disk.
        if (backupStream.Length == 0)
        {
            throw new InvalidOperationException("Arquivo de backup vazio.");
        }

        // Only the file name is checked here, case-insensitively: "x.DB" and "x.Sqlite" pass, and
        // a name with no extension is rejected. The content is checked later by
        // ValidateBackupFileAsync.
        var extension = Path.GetExtension(originalFileName);
        if (!string.Equals(extension, ".db", StringComparison.OrdinalIgnoreCase) &&
            !string.Equals(extension, ".sqlite", StringComparison.OrdinalIgnoreCase))
        {
            throw new InvalidOperationException("Selecione um arquivo de backup .db ou .sqlite.");
        }

        // A GUID in the temp name ("N" format, 32 hex digits with no dashes) keeps two restores
        // running at once from writing the same file.
        var tempPath = Path.Combine(Path.GetTempPath(), $"SistemaRomaneioRestore_{Guid.NewGuid():N}.db");
        // The block closes the temp file before validation opens it as a database.
        await using (var tempFile = File.Create(tempPath))
        {
            await backupStream.CopyToAsync(tempFile);
        }

        try
        {
            await ValidateBackupFileAsync(tempPath);

            // The safety copy goes into a "Backups" folder beside the live file and reuses
            // CreateBackupFileAsync. It is skipped when there is no live file yet.
            var backupsDirectory = Path.Combine(Path.GetDirectoryName(_databasePath)!, "Backups");
            var safetyBackupPath = File.Exists(_databasePath)
                ? await CreateBackupFileAsync(backupsDirectory)
                : string.Empty;

            // Pools are cleared before the copy so no pooled connection keeps the old file open
            // during the overwrite. They are cleared again after it so later connections start
            // fresh on the replaced file.
            SqliteConnection.ClearAllPools();
            File.Copy(tempPath, _databasePath, overwrite: true);
            SqliteConnection.ClearAllPools();

            // An older backup may lack tables or columns added since it was made. InitializeAsync
            // adds them, reruns the backfill updates and seeds the master user if the restored
            // file has none.
            await InitializeAsync();
            return safetyBackupPath;
        }
        finally
        {
            // Runs whether validation or copying succeeded or threw, so the temp copy never
            // outlives the call.
            if (File.Exists(tempPath))
            {
                File.Delete(tempPath);
            }
        }
    }

    /// <summary>
    /// Builds the schema in a way that can run on every start. Each CREATE TABLE uses IF NOT
    /// EXISTS, each later column goes through an existence check, and each backfill UPDATE only
    /// touches rows still holding the default zero or blank. Order matters: a table must exist
    /// before its columns are ensured, and Usuarios must exist before SeedMasterUserAsync.
    /// EnsureColumnAsync opens a second connection while this one stays open.
    /// </summary>
    public async Task InitializeAsync()
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        // Vendedor and ValorPagoProdutor are in the CREATE for new files. The EnsureColumnAsync
        // calls below add them to files created before those columns existed.
        await ExecuteAsync(connection, """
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
                Contato TEXT NOT NULL,
                Telefone TEXT NOT NULL,
                Status TEXT NOT NULL,
                Observacoes TEXT NOT NULL,
                CreatedAt TEXT NOT NULL
            );
            """);

        // The ON DELETE CASCADE only takes effect on connections that switch foreign keys on.
        // SQLite leaves them off by default, and DeleteRomaneioAsync is the method here that turns
        // them on.
        await ExecuteAsync(connection, """
            CREATE TABLE IF NOT EXISTS RomaneioItens (
                Id INTEGER PRIMARY KEY AUTOINCREMENT,
                RomaneioId INTEGER NOT NULL,
                Lote TEXT NOT NULL,
                Produtor TEXT NOT NULL DEFAULT '',
                Classificacao TEXT NOT NULL,
                TipoEmbalagem TEXT NOT NULL,
                Quantidade REAL NOT NULL,
                PesoUnitarioKg REAL NOT NULL,
                ValorQuantidade REAL NOT NULL DEFAULT 0,
                Observacoes TEXT NOT NULL,
                FOREIGN KEY (RomaneioId) REFERENCES Romaneios(Id) ON DELETE CASCADE
            );
            """);

        // ValorFrete, ValorNotaFiscal, FundoRuralFlag and EstoqueBaixado appear only in these
        // ALTER calls, not in the CREATE above, so every database gets them through this path.
        // SQLite needs a non-null default to add a NOT NULL column to a table that may already
        // hold rows.
        await EnsureColumnAsync("Romaneios", "ValorPagoProdutor", "REAL NOT NULL DEFAULT 0");
        await EnsureColumnAsync("Romaneios", "Vendedor", "TEXT NOT NULL DEFAULT ''");
        await EnsureColumnAsync("Romaneios", "ValorFrete", "REAL NOT NULL DEFAULT 0");
        await EnsureColumnAsync("Romaneios", "ValorNotaFiscal", "REAL NOT NULL DEFAULT 0");
        await EnsureColumnAsync("Romaneios", "FundoRuralFlag", "TEXT NOT NULL DEFAULT 'Sem fundo rural'");
        await EnsureColumnAsync("Romaneios", "EstoqueBaixado", "INTEGER NOT NULL DEFAULT 0");
        // Handled by its own helper because, besides adding the column, it copies prices from the
        // legacy ValorKg column when that column exists.
        await EnsureValorQuantidadeColumnAsync(connection);
        // Adds the per-item producer column and fills blank values from the parent romaneio's
        // Produtor.
        await EnsureItemProdutorColumnAsync(connection);
        // Existing items get 'Batata'. AddItemAsync does not list Variedade, so items it inserts
        // take this default too.
        await EnsureColumnAsync("RomaneioItens", "Variedade", "TEXT NOT NULL DEFAULT 'Batata'");

        // The UNIQUE on Usuario compares with SQLite's default case-sensitive collation.
        // UsuarioExistsAsync compares lowercased values, so the application check is stricter than
        // the constraint.
        await ExecuteAsync(connection, """
            CREATE TABLE IF NOT EXISTS Usuarios (
                Id INTEGER PRIMARY KEY AUTOINCREMENT,
                Usuario TEXT NOT NULL UNIQUE,
                Nome TEXT NOT NULL,
                SenhaHash TEXT NOT NULL,
                Perfil TEXT NOT NULL,
                Ativo INTEGER NOT NULL DEFAULT 1,
                CriadoEm TEXT NOT NULL
            );
            """);

        // Seeding needs only Usuarios, so it runs as soon as that table exists.
        await SeedMasterUserAsync(connection);

        // Nome UNIQUE is the conflict target for the ON CONFLICT(Nome) upserts in
        // EnsureProdutorAsync and AddCreditoProdutorAsync. Credito holds the producer's running
        // balance, changed by producer receipts and fundo rural deductions.
        await ExecuteAsync(connection, """
            CREATE TABLE IF NOT EXISTS Produtores (
                Id INTEGER PRIMARY KEY AUTOINCREMENT,
                Nome TEXT NOT NULL UNIQUE,
                Documento TEXT NOT NULL,
                Telefone TEXT NOT NULL,
                Cidade TEXT NOT NULL,
                Credito REAL NOT NULL DEFAULT 0,
                Observacoes TEXT NOT NULL,
                Ativo INTEGER NOT NULL DEFAULT 1,
                CriadoEm TEXT NOT NULL
            );
            """);

        // FundoRuralPercentual is a percentage: 1.5 means 1.5 percent of the producer's share of
        // the invoice value, as computed in SaveFundoRuralParticularAsync.
        await EnsureColumnAsync("Produtores", "Credito", "REAL NOT NULL DEFAULT 0");
        await EnsureColumnAsync("Produtores", "FundoRuralPercentual", "REAL NOT NULL DEFAULT 0");

        // Nome UNIQUE is the conflict target for EnsureClienteParticularAsync.
        await ExecuteAsync(connection, """
            CREATE TABLE IF NOT EXISTS Clientes (
                Id INTEGER PRIMARY KEY AUTOINCREMENT,
                Nome TEXT NOT NULL UNIQUE,
                Documento TEXT NOT NULL,
                Telefone TEXT NOT NULL,
                Cidade TEXT NOT NULL,
                Observacoes TEXT NOT NULL,
                Ativo INTEGER NOT NULL DEFAULT 1,
                CriadoEm TEXT NOT NULL
            );
            """);

        // Every column except Nome and CriadoEm has an empty default, so the particular save can
        // register a driver from a name and an optional document.
        await ExecuteAsync(connection, """
            CREATE TABLE IF NOT EXISTS Motoristas (
                Id INTEGER PRIMARY KEY AUTOINCREMENT,
                Nome TEXT NOT NULL UNIQUE,
                Documento TEXT NOT NULL DEFAULT '',
                Cnh TEXT NOT NULL DEFAULT '',
                Categoria TEXT NOT NULL DEFAULT '',
                Telefone TEXT NOT NULL DEFAULT '',
                Cep TEXT NOT NULL DEFAULT '',
                Cidade TEXT NOT NULL DEFAULT '',
                Observacoes TEXT NOT NULL DEFAULT '',
                Ativo INTEGER NOT NULL DEFAULT 1,
                CriadoEm TEXT NOT NULL
            );
            """);

        // Placa UNIQUE is the conflict target for the vehicle upsert. Plates are stored trimmed
        // and uppercased by the insert paths in this class.
        await ExecuteAsync(connection, """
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
            );
            """);

        // Withdrawals that GetPrestacaoContaResumoAsync subtracts, matched on Tipo and Nome
        // against the amounts produced by romaneios.
        await ExecuteAsync(connection, """
            CREATE TABLE IF NOT EXISTS RetiradasPrestacao (
                Id INTEGER PRIMARY KEY AUTOINCREMENT,
                Data TEXT NOT NULL,
                Tipo TEXT NOT NULL,
                Nome TEXT NOT NULL,
                Valor REAL NOT NULL,
                Observacoes TEXT NOT NULL,
                CriadoEm TEXT NOT NULL
            );
            """);

        // Origem together with ReferenciaId identifies generated entries, so a regeneration can
        // delete and rewrite them. Hand-made entries carry 'Manual' and 0. Dates are yyyy-MM-dd
        // text, and an empty string means no date.
        await ExecuteAsync(connection, """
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
            );
            """);

        // Brings older FluxoCaixa tables up to the CREATE above. Each call adds a column only if
        // it is missing.
        await EnsureColumnAsync("FluxoCaixa", "Categoria", "TEXT NOT NULL DEFAULT ''");
        await EnsureColumnAsync("FluxoCaixa", "Descricao", "TEXT NOT NULL DEFAULT ''");
        await EnsureColumnAsync("FluxoCaixa", "Observacoes", "TEXT NOT NULL DEFAULT ''");
        await EnsureColumnAsync("FluxoCaixa", "Origem", "TEXT NOT NULL DEFAULT 'Manual'");
        await EnsureColumnAsync("FluxoCaixa", "ReferenciaId", "INTEGER NOT NULL DEFAULT 0");
        await EnsureColumnAsync("FluxoCaixa", "ReferenciaExibicao", "TEXT NOT NULL DEFAULT ''");
        await EnsureColumnAsync("FluxoCaixa", "Pessoa", "TEXT NOT NULL DEFAULT ''");
        await EnsureColumnAsync("FluxoCaixa", "DataVencimento", "TEXT NOT NULL DEFAULT ''");
        await EnsureColumnAsync("FluxoCaixa", "DataEfetiva", "TEXT NOT NULL DEFAULT ''");
        await EnsureColumnAsync("FluxoCaixa", "FormaPagamento", "TEXT NOT NULL DEFAULT ''");
        await EnsureColumnAsync("FluxoCaixa", "Status", "TEXT NOT NULL DEFAULT 'Pendente'");
        await EnsureColumnAsync("FluxoCaixa", "Carga", "TEXT NOT NULL DEFAULT ''");
        await EnsureColumnAsync("FluxoCaixa", "ValorBruto", "REAL NOT NULL DEFAULT 0");
        await EnsureColumnAsync("FluxoCaixa", "Descontos", "REAL NOT NULL DEFAULT 0");
        await EnsureColumnAsync("FluxoCaixa", "ValorLiquido", "REAL NOT NULL DEFAULT 0");
        // Rows written before ValorLiquido existed hold 0 there, so they take Valor. For example,
        // Valor 150 with ValorLiquido 0 becomes 150. Rows with Valor at or below 0 are left as
        // they are.
        await ExecuteAsync(connection, """
            UPDATE FluxoCaixa
            SET ValorLiquido = Valor
            WHERE ValorLiquido = 0 AND Valor > 0;
            """);

        // Each receipt keeps its amount in its own unit (Quantidade and TipoUnidade) and in
        // kilograms (QuantidadeKg). SaldoKg starts equal to QuantidadeKg.
        await ExecuteAsync(connection, """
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
            );
            """);

        // Adds receipt columns missing from older files. The backfills below rely on TipoUnidade
        // and PesoUnitarioKg being present.
        await EnsureColumnAsync("ProdutoRecebido", "TipoUnidade", "TEXT NOT NULL DEFAULT 'Sacas'");
        await EnsureColumnAsync("ProdutoRecebido", "PesoUnitarioKg", "REAL NOT NULL DEFAULT 50");
        await EnsureColumnAsync("ProdutoRecebido", "Motorista", "TEXT NOT NULL DEFAULT ''");
        await EnsureColumnAsync("ProdutoRecebido", "Veiculo", "TEXT NOT NULL DEFAULT ''");
        await EnsureColumnAsync("ProdutoRecebido", "ValorFreteRoca", "REAL NOT NULL DEFAULT 0");
        await EnsureColumnAsync("ProdutoRecebido", "ValorSacaProdutor", "REAL NOT NULL DEFAULT 0");
        await EnsureColumnAsync("ProdutoRecebido", "QuantidadeKg", "REAL NOT NULL DEFAULT 0");
        await EnsureColumnAsync("ProdutoRecebido", "SaldoKg", "REAL NOT NULL DEFAULT 0");
        await EnsureColumnAsync("ProdutoRecebido", "MediaSacasPorBag", "REAL NOT NULL DEFAULT 0");
        await EnsureColumnAsync("ProdutoRecebido", "BagsLavados", "REAL NOT NULL DEFAULT 0");
        await EnsureColumnAsync("ProdutoRecebido", "SacosProduzidos", "REAL NOT NULL DEFAULT 0");
        // Backfills kilograms for sacks and bags not yet converted (QuantidadeKg = 0). For
        // example, 20 sacks at 50 kg give 1000 kg. SaldoKg is set only while it is 0, so a stored
        // non-zero balance is kept.
        await ExecuteAsync(connection, """
            UPDATE ProdutoRecebido
            SET QuantidadeKg = Quantidade * PesoUnitarioKg,
                SaldoKg = CASE WHEN SaldoKg = 0 THEN Quantidade * PesoUnitarioKg ELSE SaldoKg END
            WHERE QuantidadeKg = 0 AND TipoUnidade IN ('Sacas', 'Bag');
            """);
        // Bulk entries are already in kilograms, so the quantity is copied as is.
        await ExecuteAsync(connection, """
            UPDATE ProdutoRecebido
            SET QuantidadeKg = Quantidade,
                SaldoKg = CASE WHEN SaldoKg = 0 THEN Quantidade ELSE SaldoKg END
            WHERE QuantidadeKg = 0 AND TipoUnidade = 'Granel kg';
            """);
        // Tonnes times 1000: 2.5 becomes 2500 kg. These three updates match CalculateQuantidadeKg
        // except that a unit other than the four named ones is not backfilled.
        await ExecuteAsync(connection, """
            UPDATE ProdutoRecebido
            SET QuantidadeKg = Quantidade * 1000,
                SaldoKg = CASE WHEN SaldoKg = 0 THEN Quantidade * 1000 ELSE SaldoKg END
            WHERE QuantidadeKg = 0 AND TipoUnidade = 'Toneladas';
            """);

        // One row per producer per romaneio, written by SaveFundoRuralParticularAsync and summed
        // per romaneio in GetParticularesResumoAsync. It has no foreign key, so deleting a
        // romaneio does not remove its rows.
        await ExecuteAsync(connection, """
            CREATE TABLE IF NOT EXISTS ParticularFundoRuralDescontos (
                Id INTEGER PRIMARY KEY AUTOINCREMENT,
                RomaneioId INTEGER NOT NULL,
                Produtor TEXT NOT NULL,
                Percentual REAL NOT NULL DEFAULT 0,
                Valor REAL NOT NULL DEFAULT 0,
                CriadoEm TEXT NOT NULL
            );
            """);
    }

    /// <summary>
    /// SELECT * works because ReadProdutor looks columns up by name. With onlyActive set, rows with
    /// Ativo = 0 are left out. Results are ordered by Nome.
    /// </summary>
    public async Task<List<Produtor>> GetProdutoresAsync(bool onlyActive = false)
    {
        var produtores = new List<Produtor>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = onlyActive
            ? "SELECT * FROM Produtores WHERE Ativo = 1 ORDER BY Nome;"
            : "SELECT * FROM Produtores ORDER BY Nome;";

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            produtores.Add(ReadProdutor(reader));
        }

        return produtores;
    }

    /// <summary>
    /// Returns a failure tuple, not an exception, when a producer with the same name exists,
    /// ignoring case and surrounding spaces. New rows start active.
    /// </summary>
    public async Task<(bool Success, string Message)> AddProdutorAsync(Produtor produtor)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        if (await NomeExistsAsync(connection, "Produtores", produtor.Nome))
        {
            return (false, "Ja existe um produtor com este nome.");
        }

        await using var command = connection.CreateCommand();
        command.CommandText = """
            INSERT INTO Produtores (Nome, Documento, Telefone, Cidade, Credito, FundoRuralPercentual, Observacoes, Ativo, CriadoEm)
            VALUES ($nome, $documento, $telefone, $cidade, $credito, $fundoRuralPercentual, $observacoes, 1, $criadoEm);
            """;
        // Supplies the fields shared with clients plus $criadoEm. Credito and the fundo rural
        // percentage are added separately because only producers have them.
        AddPessoaParameters(command, produtor.Nome, produtor.Documento, produtor.Telefone, produtor.Cidade, produtor.Observacoes);
        command.Parameters.AddWithValue("$credito", produtor.Credito);
        command.Parameters.AddWithValue("$fundoRuralPercentual", produtor.FundoRuralPercentual);
        await command.ExecuteNonQueryAsync();

        return (true, "Produtor cadastrado com sucesso.");
    }

    /// <summary>
    /// Deactivation keeps the row, so the name stays taken for NomeExistsAsync and for the UNIQUE
    /// constraint.
    /// </summary>
    public async Task SetProdutorAtivoAsync(int id, bool ativo)
    {
        await SetPessoaAtivoAsync("Produtores", id, ativo);
    }

    /// <summary>
    /// Same pattern as GetProdutoresAsync over Clientes.
    /// </summary>
    public async Task<List<Cliente>> GetClientesAsync(bool onlyActive = false)
    {
        var clientes = new List<Cliente>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = onlyActive
            ? "SELECT * FROM Clientes WHERE Ativo = 1 ORDER BY Nome;"
            : "SELECT * FROM Clientes ORDER BY Nome;";

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            clientes.Add(ReadCliente(reader));
        }

        return clientes;
    }

    /// <summary>
    /// Same flow as AddProdutorAsync without the credit fields: a case-insensitive name check
    /// first, then an active insert.
    /// </summary>
    public async Task<(bool Success, string Message)> AddClienteAsync(Cliente cliente)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        if (await NomeExistsAsync(connection, "Clientes", cliente.Nome))
        {
            return (false, "Ja existe um cliente com este nome.");
        }

        await using var command = connection.CreateCommand();
        command.CommandText = """
            INSERT INTO Clientes (Nome, Documento, Telefone, Cidade, Observacoes, Ativo, CriadoEm)
            VALUES ($nome, $documento, $telefone, $cidade, $observacoes, 1, $criadoEm);
            """;
        AddPessoaParameters(command, cliente.Nome, cliente.Documento, cliente.Telefone, cliente.Cidade, cliente.Observacoes);
        await command.ExecuteNonQueryAsync();

        return (true, "Cliente cadastrado com sucesso.");
    }

    public async Task SetClienteAtivoAsync(int id, bool ativo)
    {
        await SetPessoaAtivoAsync("Clientes", id, ativo);
    }

    /// <summary>
    /// Same pattern as GetProdutoresAsync over Motoristas.
    /// </summary>
    public async Task<List<Motorista>> GetMotoristasAsync(bool onlyActive = false)
    {
        var motoristas = new List<Motorista>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = onlyActive
            ? "SELECT * FROM Motoristas WHERE Ativo = 1 ORDER BY Nome;"
            : "SELECT * FROM Motoristas ORDER BY Nome;";

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            motoristas.Add(ReadMotorista(reader));
        }

        return motoristas;
    }

    /// <summary>
    /// Parameters are set inline because drivers have Cnh, Categoria and Cep, which
    /// AddPessoaParameters does not cover. Null optional fields become empty strings to satisfy the
    /// NOT NULL columns.
    /// </summary>
    public async Task<(bool Success, string Message)> AddMotoristaAsync(Motorista motorista)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        if (await NomeExistsAsync(connection, "Motoristas", motorista.Nome))
        {
            return (false, "Ja existe um motorista com este nome.");
        }

        await using var command = connection.CreateCommand();
        command.CommandText = """
            INSERT INTO Motoristas (Nome, Documento, Cnh, Categoria, Telefone, Cep, Cidade, Observacoes, Ativo, CriadoEm)
            VALUES ($nome, $documento, $cnh, $categoria, $telefone, $cep, $cidade, $observacoes, 1, $criadoEm);
            """;
        // Nome must not be null: it is trimmed without a null check, unlike the optional fields
        // below.
        command.Parameters.AddWithValue("$nome", motorista.Nome.Trim());
        command.Parameters.AddWithValue("$documento", motorista.Documento?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$cnh", motorista.Cnh?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$categoria", motorista.Categoria?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$telefone", motorista.Telefone?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$cep", motorista.Cep?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$cidade", motorista.Cidade?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$observacoes", motorista.Observacoes?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"));
        await command.ExecuteNonQueryAsync();

        return (true, "Motorista cadastrado com sucesso.");
    }

    public async Task SetMotoristaAtivoAsync(int id, bool ativo)
    {
        await SetPessoaAtivoAsync("Motoristas", id, ativo);
    }

    /// <summary>
    /// Vehicles are listed by plate because they have no Nome column.
    /// </summary>
    public async Task<List<Veiculo>> GetVeiculosAsync(bool onlyActive = false)
    {
        var veiculos = new List<Veiculo>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = onlyActive
            ? "SELECT * FROM Veiculos WHERE Ativo = 1 ORDER BY Placa;"
            : "SELECT * FROM Veiculos ORDER BY Placa;";

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            veiculos.Add(ReadVeiculo(reader));
        }

        return veiculos;
    }

    /// <summary>
    /// PlacaExistsAsync lowercases both sides, so "abc1d23" is found as a match for a stored
    /// "ABC1D23".
    /// </summary>
    public async Task<(bool Success, string Message)> AddVeiculoAsync(Veiculo veiculo)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        if (await PlacaExistsAsync(connection, veiculo.Placa))
        {
            return (false, "Ja existe um caminhao/veiculo com esta placa.");
        }

        await using var command = connection.CreateCommand();
        command.CommandText = """
            INSERT INTO Veiculos (Placa, Modelo, FreteiroNome, FreteiroDocumento, FreteiroTelefone, FreteiroCidade, FreteiroPix, FreteiroBanco, Observacoes, Ativo, CriadoEm)
            VALUES ($placa, $modelo, $freteiroNome, $freteiroDocumento, $freteiroTelefone, $freteiroCidade, $freteiroPix, $freteiroBanco, $observacoes, 1, $criadoEm);
            """;
        // Stored trimmed and uppercased, so " abc1234 " is saved as "ABC1234". This is the form
        // the particular save uses for its ON CONFLICT(Placa) upsert.
        command.Parameters.AddWithValue("$placa", veiculo.Placa.Trim().ToUpperInvariant());
        command.Parameters.AddWithValue("$modelo", veiculo.Modelo?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$freteiroNome", veiculo.FreteiroNome?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$freteiroDocumento", veiculo.FreteiroDocumento?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$freteiroTelefone", veiculo.FreteiroTelefone?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$freteiroCidade", veiculo.FreteiroCidade?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$freteiroPix", veiculo.FreteiroPix?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$freteiroBanco", veiculo.FreteiroBanco?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$observacoes", veiculo.Observacoes?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"));
        await command.ExecuteNonQueryAsync();

        return (true, "Caminhao/veiculo cadastrado com sucesso.");
    }

    /// <summary>
    /// Reuses the generic Ativo toggle. The helper only needs a table with Id and Ativo columns.
    /// </summary>
    public async Task SetVeiculoAtivoAsync(int id, bool ativo)
    {
        await SetPessoaAtivoAsync("Veiculos", id, ativo);
    }

    /// <summary>
    /// Names of active users for seller pick-lists. The literal login 'master' and blank names are
    /// excluded, and names are trimmed. DISTINCT is not applied, so two users with the same display
    /// name both appear.
    /// </summary>
    public async Task<List<string>> GetVendedoresAsync()
    {
        var vendedores = new List<string>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            SELECT TRIM(Nome) AS Nome
            FROM Usuarios
            WHERE Ativo = 1
                AND Usuario <> 'master'
                AND TRIM(Nome) <> ''
            ORDER BY Nome;
            """;

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            vendedores.Add(reader.GetString(reader.GetOrdinal("Nome")));
        }

        return vendedores;
    }

    /// <summary>
    /// Every user except the 'master' login, inactive ones included. SenhaHash is not selected, and
    /// ReadUsuario does not read it.
    /// </summary>
    public async Task<List<SistemaUsuario>> GetVendedoresUsuariosAsync()
    {
        var usuarios = new List<SistemaUsuario>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            SELECT Id, Usuario, Nome, Perfil, Ativo, CriadoEm
            FROM Usuarios
            WHERE Usuario <> 'master'
            ORDER BY Nome;
            """;

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            usuarios.Add(ReadUsuario(reader));
        }

        return usuarios;
    }

    /// <summary>
    /// Seller names as typed on romaneios, trimmed and then made distinct. " X" and "X" therefore
    /// merge, while "x" and "X" stay separate because DISTINCT compares case-sensitively.
    /// </summary>
    public async Task<List<string>> GetVendedoresRomaneiosAsync()
    {
        var vendedores = new List<string>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            SELECT DISTINCT TRIM(Vendedor) AS Nome
            FROM Romaneios
            WHERE TRIM(Vendedor) <> ''
            ORDER BY Nome;
            """;

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            vendedores.Add(reader.GetString(reader.GetOrdinal("Nome")));
        }

        return vendedores;
    }

    /// <summary>
    /// Data is yyyy-MM-dd text, so the descending text order is newest date first, with Id breaking
    /// ties among entries on the same day.
    /// </summary>
    public async Task<List<RetiradaPrestacao>> GetRetiradasPrestacaoAsync()
    {
        var retiradas = new List<RetiradaPrestacao>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            SELECT *
            FROM RetiradasPrestacao
            ORDER BY Data DESC, Id DESC;
            """;

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            retiradas.Add(ReadRetiradaPrestacao(reader));
        }

        return retiradas;
    }

    /// <summary>
    /// The date is stored as yyyy-MM-dd so ReadRetiradaPrestacao can read it back with
    /// DateOnly.Parse. Tipo and Nome are trimmed so they match the keys built in AddValorResumo.
    /// </summary>
    public async Task AddRetiradaPrestacaoAsync(RetiradaPrestacao retirada)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            INSERT INTO RetiradasPrestacao (Data, Tipo, Nome, Valor, Observacoes, CriadoEm)
            VALUES ($data, $tipo, $nome, $valor, $observacoes, $criadoEm);
            """;
        command.Parameters.AddWithValue("$data", retirada.Data.ToString("yyyy-MM-dd"));
        command.Parameters.AddWithValue("$tipo", retirada.Tipo?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$nome", retirada.Nome?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$valor", retirada.Valor);
        command.Parameters.AddWithValue("$observacoes", retirada.Observacoes?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"));
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// Deleting an Id that does not exist changes nothing and raises no error.
    /// </summary>
    public async Task DeleteRetiradaPrestacaoAsync(int id)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = "DELETE FROM RetiradasPrestacao WHERE Id = $id;";
        command.Parameters.AddWithValue("$id", id);
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// Aggregates in memory. All romaneios with their items are loaded, then all withdrawals. Each
    /// romaneio adds its producer and seller amounts as generated, and each withdrawal adds to
    /// retirado under its own Tipo. For example, romaneios paying producer A 1000 and 500, plus a
    /// withdrawal of Tipo "Produtor" for "a" of 300, give one entry: Produtor A with 1500 generated
    /// and 300 withdrawn.
    /// </summary>
    public async Task<List<PrestacaoContaResumo>> GetPrestacaoContaResumoAsync()
    {
        var romaneios = await GetRomaneiosAsync();
        var retiradas = await GetRetiradasPrestacaoAsync();
        // Keys are "Tipo|Nome" compared ignoring case, so spellings that differ only in case
        // merge. The first spelling seen becomes the display name.
        var resumo = new Dictionary<string, PrestacaoContaResumo>(StringComparer.OrdinalIgnoreCase);

        foreach (var romaneio in romaneios)
        {
            AddValorResumo(resumo, "Produtor", romaneio.Produtor, romaneio.ValorPagoProdutorTotal, 0);
            AddValorResumo(resumo, "Vendedor", romaneio.Vendedor, romaneio.ValorVendedor, 0);
        }

        foreach (var retirada in retiradas)
        {
            AddValorResumo(resumo, retirada.Tipo, retirada.Nome, 0, retirada.Valor);
        }

        // Sorted by Tipo, then by Nome, with the default string comparer.
        return resumo.Values
            .OrderBy(item => item.Tipo)
            .ThenBy(item => item.Nome)
            .ToList();
    }

    /// <summary>
    /// One statement of six UNION ALL branches, each returning one row, in the order written. Saldo
    /// atual counts entries of any status (except producer credit) and subtracts only paid exits.
    /// For example, an entry of 1000 still pending, a paid exit of 400 and a pending exit of 200
    /// give 600. Saldo vendedor is the same sum minus all producer credit balances. Rows with Tipo
    /// 'Credito' count in neither balance. COALESCE turns an empty table into 0.
    /// </summary>
    public async Task<List<FluxoCaixaDashboardItem>> GetFluxoCaixaDashboardAsync()
    {
        var itens = new List<FluxoCaixaDashboardItem>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            SELECT 'Saldo atual' AS Indicador,
                   COALESCE(SUM(CASE
                       WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor
                       WHEN Tipo = 'Saida' AND Status = 'Pago' THEN -Valor
                       ELSE 0
                   END), 0) AS Valor
            FROM FluxoCaixa
            UNION ALL
            SELECT 'Saldo vendedor',
                   COALESCE(SUM(CASE
                       WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' THEN Valor
                       WHEN Tipo = 'Saida' AND Status = 'Pago' THEN -Valor
                       ELSE 0
                   END), 0) - COALESCE((SELECT SUM(Credito) FROM Produtores), 0)
            FROM FluxoCaixa
            UNION ALL
            SELECT 'Recebimentos pendentes',
                   COALESCE(SUM(CASE WHEN Tipo = 'Entrada' AND Categoria <> 'Credito produtor' AND Status NOT IN ('Recebido', 'Pago') THEN Valor ELSE 0 END), 0)
            FROM FluxoCaixa
            UNION ALL
            SELECT 'Pagamentos pendentes',
                   COALESCE(SUM(CASE WHEN Tipo = 'Saida' AND Status <> 'Pago' THEN Valor ELSE 0 END), 0)
            FROM FluxoCaixa
            UNION ALL
            SELECT 'Credito produtor',
                   COALESCE((SELECT SUM(Credito) FROM Produtores), 0)
            UNION ALL
            SELECT 'Acertos pendentes',
                   COALESCE(SUM(CASE WHEN Status = 'Acerto' THEN ValorLiquido ELSE 0 END), 0)
            FROM FluxoCaixa;
            """;

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            // GetDecimal converts the SQLite integer or real result to decimal, so the C# side
            // computes in decimal.
            itens.Add(new FluxoCaixaDashboardItem
            {
                Indicador = reader.GetString(reader.GetOrdinal("Indicador")),
                Valor = GetDecimal(reader, "Valor")
            });
        }

        return itens;
    }

    /// <summary>
    /// Chooses a fixed query per tab. The filters are literal SQL with no user text in them.
    /// </summary>
    public async Task<List<FluxoCaixaLancamento>> GetFluxoCaixaLancamentosAsync(string? aba)
    {
        var lancamentos = new List<FluxoCaixaLancamento>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        // Tab names are matched case-sensitively. Null or an unknown name falls to the last arm,
        // which lists every entry by Data. In the other tabs, NULLIF turns a blank due date into
        // NULL so COALESCE sorts that row by Data instead.
        command.CommandText = aba switch
        {
            "Recebimentos" => """
                SELECT * FROM FluxoCaixa
                WHERE Tipo = 'Entrada' AND Categoria <> 'Credito produtor' AND Status <> 'Acerto'
                ORDER BY COALESCE(NULLIF(DataVencimento, ''), Data) DESC, Id DESC;
                """,
            "Pagamentos" => """
                SELECT * FROM FluxoCaixa
                WHERE Tipo = 'Saida'
                ORDER BY COALESCE(NULLIF(DataVencimento, ''), Data) DESC, Id DESC;
                """,
            "Creditos" => """
                SELECT * FROM FluxoCaixa
                WHERE Categoria = 'Credito produtor'
                ORDER BY COALESCE(NULLIF(DataVencimento, ''), Data) DESC, Id DESC;
                """,
            "Acertos" => """
                SELECT * FROM FluxoCaixa
                WHERE Status = 'Acerto'
                ORDER BY COALESCE(NULLIF(DataVencimento, ''), Data) DESC, Id DESC;
                """,
            _ => """
                SELECT * FROM FluxoCaixa
                ORDER BY Data DESC, Id DESC;
                """
        };

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            lancamentos.Add(ReadFluxoCaixaLancamento(reader));
        }

        return lancamentos;
    }

    /// <summary>
    /// Summarises the 80 most recent romaneios by Id. Freight is the per-unit ValorFrete times the
    /// total item quantity: for two items of 10 sacks at a freight of 2, Frete is 40. Fundo rural
    /// is summed per romaneio in the subquery first, so joining to several items cannot multiply
    /// it.
    /// </summary>
    public async Task<List<ParticularResumo>> GetParticularesResumoAsync()
    {
        var particulares = new List<ParticularResumo>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            SELECT r.Id,
                   r.Numero,
                   r.Data,
                   r.Comprador AS Cliente,
                   r.Vendedor,
                   r.Status,
                   COALESCE(SUM(i.Quantidade), 0) AS Sacos,
                   COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS Mercadorias,
                   COALESCE(r.ValorFrete, 0) * COALESCE(SUM(i.Quantidade), 0) AS Frete,
                   COALESCE(fr.FundoRural, 0) AS FundoRural
            FROM Romaneios r
            LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
            LEFT JOIN (
                SELECT RomaneioId, COALESCE(SUM(Valor), 0) AS FundoRural
                FROM ParticularFundoRuralDescontos
                GROUP BY RomaneioId
            ) fr ON fr.RomaneioId = r.Id
            GROUP BY r.Id
            ORDER BY r.Id DESC
            LIMIT 80;
            """;

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            // Read before the object is built because TotalGeral below combines all three.
            var mercadorias = GetDecimal(reader, "Mercadorias");
            var frete = GetDecimal(reader, "Frete");
            var fundoRural = GetDecimal(reader, "FundoRural");

            // TotalGeral is goods minus fundo rural, clamped at zero, plus freight. Goods 1000,
            // fundo rural 15 and freight 40 give 1025. Fundo rural of 1200 on goods of 1000 gives
            // 0 + 40.
            particulares.Add(new ParticularResumo
            {
                Id = reader.GetInt32(reader.GetOrdinal("Id")),
                Numero = reader.GetString(reader.GetOrdinal("Numero")),
                Data = GetDateOnly(reader, "Data") ?? DateOnly.FromDateTime(DateTime.Today),
                Cliente = reader.GetString(reader.GetOrdinal("Cliente")),
                Vendedor = reader.GetString(reader.GetOrdinal("Vendedor")),
                Status = reader.GetString(reader.GetOrdinal("Status")),
                Sacos = GetDecimal(reader, "Sacos"),
                Mercadorias = mercadorias,
                Frete = frete,
                FundoRural = fundoRural,
                TotalGeral = Math.Max(0, mercadorias - fundoRural) + frete
            });
        }

        return particulares;
    }

    /// <summary>
    /// Saves a closed romaneio in one transaction. Steps: number, romaneio row, client, driver and
    /// vehicle upserts, each producer and its item, fundo rural deductions (which also lower
    /// producer credit), then cash-flow entries, then commit. If any step throws, the transaction
    /// is disposed without a commit and nothing is kept. Returns the new romaneio Id.
    /// </summary>
    public async Task<int> SaveParticularOnlineAsync(ParticularOnline particular)
    {
        // Items failing the model's IsValid are dropped. An exception is thrown only when none
        // remain.
        var itensValidos = particular.Itens.Where(item => item.IsValid).ToList();
        if (itensValidos.Count == 0)
        {
            throw new InvalidOperationException("Informe pelo menos um item do particular.");
        }

        await using var connection = CreateConnection();
        await connection.OpenAsync();
        await using var transaction = await connection.BeginTransactionAsync();
        // BeginTransactionAsync returns the base DbTransaction type, while
        // SqliteCommand.Transaction needs a SqliteTransaction, so one cast is kept for every
        // command here.
        var tx = (SqliteTransaction)transaction;

        // Computed inside the transaction from MAX(Id) + 1 so the number reflects rows visible to
        // this transaction.
        var numero = await NextNumeroAsync(connection, tx);
        int romaneioId;

        await using (var command = connection.CreateCommand())
        {
            command.Transaction = tx;
            // The header has no producer and a fixed variety, and is stored as 'Fechado'.
            // Producers are per item here. The trailing SELECT last_insert_rowid() supplies the
            // new Id that ExecuteScalarAsync returns.
            command.CommandText = """
                INSERT INTO Romaneios (
                    Numero, Data, Produtor, Motorista, Placa, Origem, Destino,
                    Variedade, Safra, Transportadora, Comprador, Vendedor,
                    ValorPagoProdutor, PedidoNota, ValorFrete, ValorNotaFiscal,
                    FundoRuralFlag, Contato, Telefone, Status, Observacoes, CreatedAt
                )
                VALUES (
                    $numero, $data, '', $motorista, $placa, '', '', 'Batata', '',
                    $transportadora, $comprador, $vendedor, 0, $pedidoNota,
                    $valorFrete, $valorNotaFiscal, $fundoRuralFlag, '', '',
                    'Fechado', '', $createdAt
                );
                SELECT last_insert_rowid();
                """;
            command.Parameters.AddWithValue("$numero", numero);
            command.Parameters.AddWithValue("$data", particular.Data.ToString("yyyy-MM-dd"));
            command.Parameters.AddWithValue("$motorista", particular.Motorista?.Trim() ?? string.Empty);
            command.Parameters.AddWithValue("$placa", particular.Placa?.Trim().ToUpperInvariant() ?? string.Empty);
            command.Parameters.AddWithValue("$transportadora", particular.Transportadora?.Trim() ?? string.Empty);
            command.Parameters.AddWithValue("$comprador", particular.Cliente?.Trim() ?? string.Empty);
            command.Parameters.AddWithValue("$vendedor", particular.Vendedor?.Trim() ?? string.Empty);
            command.Parameters.AddWithValue("$pedidoNota", particular.PedidoNota?.Trim() ?? string.Empty);
            command.Parameters.AddWithValue("$valorFrete", particular.ValorFrete);
            command.Parameters.AddWithValue("$valorNotaFiscal", particular.ValorNotaFiscal);
            // A null flag is stored as "Sem fundo rural", the same text as the column default.
            command.Parameters.AddWithValue("$fundoRuralFlag", particular.FundoRuralFlag?.Trim() ?? "Sem fundo rural");
            command.Parameters.AddWithValue("$createdAt", DateTime.UtcNow.ToString("O"));
            romaneioId = Convert.ToInt32(await command.ExecuteScalarAsync());
        }

        // Registry upserts run in the same transaction, so a failure later in the save also rolls
        // back the new client, driver or vehicle.
        await EnsureClienteParticularAsync(connection, tx, particular.Cliente);
        await EnsureMotoristaVeiculoParticularAsync(connection, tx, particular);

        foreach (var item in itensValidos)
        {
            // Registers or reactivates the item's producer first, so GetFundoRuralPercentualAsync
            // finds a row for it later in the save.
            await EnsureProdutorAsync(connection, item.Produtor, tx);
            await using var command = connection.CreateCommand();
            command.Transaction = tx;
            command.CommandText = """
                INSERT INTO RomaneioItens (
                    RomaneioId, Lote, Produtor, Variedade, Classificacao,
                    TipoEmbalagem, Quantidade, PesoUnitarioKg, ValorQuantidade, Observacoes
                )
                VALUES (
                    $romaneioId, '', $produtor, $variedade, $classificacao,
                    $tipoEmbalagem, $quantidade, $pesoUnitarioKg, $valorQuantidade, ''
                );
                """;
            command.Parameters.AddWithValue("$romaneioId", romaneioId);
            command.Parameters.AddWithValue("$produtor", item.Produtor.Trim());
            command.Parameters.AddWithValue("$variedade", item.Variedade.Trim());
            command.Parameters.AddWithValue("$classificacao", item.Classificacao.Trim());
            // The item's TipoSacaria goes into the TipoEmbalagem column and ValorUnitario into
            // ValorQuantidade. The readers and reports use those column names.
            command.Parameters.AddWithValue("$tipoEmbalagem", item.TipoSacaria.Trim());
            command.Parameters.AddWithValue("$quantidade", item.Quantidade);
            command.Parameters.AddWithValue("$pesoUnitarioKg", item.PesoUnitarioKg);
            command.Parameters.AddWithValue("$valorQuantidade", item.ValorUnitario);
            await command.ExecuteNonQueryAsync();
        }

        // Runs after every item is inserted and before the cash-flow step, because the receivable
        // entry records this total as its Descontos. The total is also written onto the passed
        // object so the caller sees it.
        var totalFundoRural = await SaveFundoRuralParticularAsync(connection, tx, romaneioId, particular, itensValidos);
        particular.TotalFundoRural = totalFundoRural;
        await GerarFluxoCaixaParticularOnlineAsync(connection, tx, romaneioId, numero, particular, totalFundoRural);

        await transaction.CommitAsync();
        return romaneioId;
    }

    /// <summary>
    /// A blank name adds nothing. Otherwise it inserts a client with empty details, or, when the
    /// exact name exists, only reactivates it and leaves its details alone.
    /// </summary>
    private static async Task EnsureClienteParticularAsync(SqliteConnection connection, SqliteTransaction transaction, string? cliente)
    {
        var nome = cliente?.Trim() ?? string.Empty;
        if (string.IsNullOrWhiteSpace(nome))
        {
            return;
        }

        await using var command = connection.CreateCommand();
        command.Transaction = transaction;
        command.CommandText = """
            INSERT INTO Clientes (Nome, Documento, Telefone, Cidade, Observacoes, Ativo, CriadoEm)
            VALUES ($nome, '', '', '', '', 1, $criadoEm)
            ON CONFLICT(Nome) DO UPDATE SET Ativo = 1;
            """;
        command.Parameters.AddWithValue("$nome", nome);
        command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"));
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// Upserts the driver by exact name and the vehicle by uppercased plate. A stored document or
    /// carrier name is replaced only by a non-empty new value. For example, an existing plate with
    /// carrier Y and a particular with no driver keeps Y. The driver's name is used as the
    /// vehicle's carrier name, and both rows are set active.
    /// </summary>
    private static async Task EnsureMotoristaVeiculoParticularAsync(
        SqliteConnection connection,
        SqliteTransaction transaction,
        ParticularOnline particular)
    {
        var motorista = particular.Motorista?.Trim() ?? string.Empty;
        if (!string.IsNullOrWhiteSpace(motorista))
        {
            await using var command = connection.CreateCommand();
            command.Transaction = transaction;
            command.CommandText = """
                INSERT INTO Motoristas (Nome, Documento, Cnh, Categoria, Telefone, Cep, Cidade, Observacoes, Ativo, CriadoEm)
                VALUES ($nome, $documento, '', '', '', '', '', '', 1, $criadoEm)
                ON CONFLICT(Nome) DO UPDATE SET
                    Documento = CASE WHEN excluded.Documento <> '' THEN excluded.Documento ELSE Motoristas.Documento END,
                    Ativo = 1;
                """;
            command.Parameters.AddWithValue("$nome", motorista);
            command.Parameters.AddWithValue("$documento", particular.MotoristaCpf?.Trim() ?? string.Empty);
            command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"));
            await command.ExecuteNonQueryAsync();
        }

        var placa = particular.Placa?.Trim().ToUpperInvariant() ?? string.Empty;
        if (!string.IsNullOrWhiteSpace(placa))
        {
            await using var command = connection.CreateCommand();
            command.Transaction = transaction;
            command.CommandText = """
                INSERT INTO Veiculos (Placa, Modelo, FreteiroNome, FreteiroDocumento, FreteiroTelefone, FreteiroCidade, FreteiroPix, FreteiroBanco, Observacoes, Ativo, CriadoEm)
                VALUES ($placa, '', $freteiroNome, $freteiroDocumento, '', '', '', '', '', 1, $criadoEm)
                ON CONFLICT(Placa) DO UPDATE SET
                    FreteiroNome = CASE WHEN excluded.FreteiroNome <> '' THEN excluded.FreteiroNome ELSE Veiculos.FreteiroNome END,
                    FreteiroDocumento = CASE WHEN excluded.FreteiroDocumento <> '' THEN excluded.FreteiroDocumento ELSE Veiculos.FreteiroDocumento END,
                    Ativo = 1;
                """;
            command.Parameters.AddWithValue("$placa", placa);
            command.Parameters.AddWithValue("$freteiroNome", motorista);
            command.Parameters.AddWithValue("$freteiroDocumento", particular.MotoristaCpf?.Trim() ?? string.Empty);
            command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"));
            await command.ExecuteNonQueryAsync();
        }
    }

    /// <summary>
    /// Clears this romaneio's deduction rows first, then writes one per producer. It returns 0,
    /// with no rows, when fundo rural is off or the invoice value or item total is not positive.
    /// Each producer's deduction is the invoice value apportioned by their share of the item total,
    /// times their percentage. For example, invoice 10000, items totalling 8000, a producer share
    /// of 2000 and 1.5 percent give 2500 × 1.5 / 100 = 37.50.
    /// </summary>
    private static async Task<decimal> SaveFundoRuralParticularAsync(
        SqliteConnection connection,
        SqliteTransaction transaction,
        int romaneioId,
        ParticularOnline particular,
        List<ParticularOnlineItem> itens)
    {
        await using (var delete = connection.CreateCommand())
        {
            delete.Transaction = transaction;
            delete.CommandText = "DELETE FROM ParticularFundoRuralDescontos WHERE RomaneioId = $romaneioId;";
            delete.Parameters.AddWithValue("$romaneioId", romaneioId);
            await delete.ExecuteNonQueryAsync();
        }

        if (!particular.UsaFundoRural || particular.ValorNotaFiscal <= 0 || particular.TotalItens <= 0)
        {
            return 0;
        }

        var totalDescontos = 0m;
        // Groups by trimmed producer name, ignoring case. The group key keeps the spelling of the
        // first item in the group, and that spelling is stored and used for the credit update.
        foreach (var grupo in itens.GroupBy(item => item.Produtor.Trim(), StringComparer.OrdinalIgnoreCase))
        {
            var totalProdutor = grupo.Sum(item => item.Total);
            var percentual = await GetFundoRuralPercentualAsync(connection, transaction, grupo.Key);
            // Producers with no percentage set, or with a non-positive item total, get no
            // deduction row.
            if (percentual <= 0 || totalProdutor <= 0)
            {
                continue;
            }

            // Multiplying before dividing keeps the decimal result exact for shares such as 2000 /
            // 8000.
            var notaProporcional = particular.ValorNotaFiscal * totalProdutor / particular.TotalItens;
            var valor = notaProporcional * percentual / 100;
            if (valor <= 0)
            {
                continue;
            }

            await using (var insert = connection.CreateCommand())
            {
                insert.Transaction = transaction;
                insert.CommandText = """
                    INSERT INTO ParticularFundoRuralDescontos (RomaneioId, Produtor, Percentual, Valor, CriadoEm)
                    VALUES ($romaneioId, $produtor, $percentual, $valor, $criadoEm);
                    """;
                insert.Parameters.AddWithValue("$romaneioId", romaneioId);
                insert.Parameters.AddWithValue("$produtor", grupo.Key);
                insert.Parameters.AddWithValue("$percentual", percentual);
                insert.Parameters.AddWithValue("$valor", valor);
                insert.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"));
                await insert.ExecuteNonQueryAsync();
            }

            // The deduction is passed as a negative amount, which lowers the producer's Credito
            // balance inside the same transaction.
            await AddCreditoProdutorAsync(connection, transaction, grupo.Key, -valor);
            totalDescontos += valor;
        }

        return totalDescontos;
    }

    /// <summary>
    /// Looks up the producer ignoring case with LOWER on both sides. Returns 0 when no producer row
    /// matches or the value is null.
    /// </summary>
    private static async Task<decimal> GetFundoRuralPercentualAsync(
        SqliteConnection connection,
        SqliteTransaction transaction,
        string produtor)
    {
        await using var command = connection.CreateCommand();
        command.Transaction = transaction;
        command.CommandText = "SELECT COALESCE(FundoRuralPercentual, 0) FROM Produtores WHERE LOWER(Nome) = LOWER($produtor) LIMIT 1;";
        command.Parameters.AddWithValue("$produtor", produtor.Trim());
        var value = await command.ExecuteScalarAsync();
        return value == null || value is DBNull ? 0 : Convert.ToDecimal(value);
    }

    /// <summary>
    /// Deletes entries of four origins for this romaneio, then writes at most two: a receivable and
    /// a freight payable. Deleting first means a repeat call for the same romaneio replaces its
    /// entries instead of adding more.
    /// </summary>
    private static async Task GerarFluxoCaixaParticularOnlineAsync(
        SqliteConnection connection,
        SqliteTransaction transaction,
        int romaneioId,
        string numero,
        ParticularOnline particular,
        decimal totalFundoRural)
    {
        await DeleteFluxoCaixaOrigemAsync(connection, transaction, "ParticularProdutos", romaneioId);
        await DeleteFluxoCaixaOrigemAsync(connection, transaction, "ParticularFrete", romaneioId);
        await DeleteFluxoCaixaOrigemAsync(connection, transaction, "ParticularCreditoProdutor", romaneioId);
        await DeleteFluxoCaixaOrigemAsync(connection, transaction, "ParticularFreteProdutor", romaneioId);

        if (particular.TotalItens > 0)
        {
            // The receivable stores the net goods value, with the item total as gross and fundo
            // rural as the discount. Its 'Acerto' status puts it in the Acertos tab and the
            // pending-settlement total, keeps it out of the Recebimentos tab, and still counts it
            // in Saldo atual, which ignores the status of entries.
            await InsertFluxoCaixaAsync(connection, transaction, new FluxoCaixaLancamento
            {
                Data = particular.Data,
                Tipo = "Entrada",
                Categoria = "Conta a receber",
                Pessoa = string.IsNullOrWhiteSpace(particular.Vendedor) ? "Vendedor" : particular.Vendedor.Trim(),
                Descricao = $"{(string.IsNullOrWhiteSpace(particular.Cliente) ? "Cliente" : particular.Cliente.Trim())} - {(string.IsNullOrWhiteSpace(particular.Vendedor) ? "Vendedor" : particular.Vendedor.Trim())}",
                Valor = particular.TotalMercadoriasLiquido,
                DataVencimento = particular.Vencimento,
                FormaPagamento = particular.FormaPagamento,
                Status = "Acerto",
                Carga = romaneioId.ToString(),
                ValorBruto = particular.TotalItens,
                Descontos = totalFundoRural,
                ValorLiquido = particular.TotalMercadoriasLiquido,
                Origem = "ParticularProdutos",
                ReferenciaId = romaneioId,
                ReferenciaExibicao = $"{romaneioId}.1"
            });
        }

        // Freight payable falls due one day after the romaneio date. It is owed to the driver, or
        // to the word "motorista" when no driver is given.
        if (particular.TotalFrete > 0)
        {
            var nomeMotorista = string.IsNullOrWhiteSpace(particular.Motorista) ? "motorista" : particular.Motorista.Trim();
            await InsertFluxoCaixaAsync(connection, transaction, new FluxoCaixaLancamento
            {
                Data = particular.Data,
                Tipo = "Saida",
                Categoria = "Conta a pagar",
                Pessoa = nomeMotorista,
                Descricao = nomeMotorista,
                Valor = particular.TotalFrete,
                DataVencimento = particular.Data.AddDays(1),
                Status = "Pendente",
                Carga = romaneioId.ToString(),
                ValorBruto = particular.TotalFrete,
                ValorLiquido = particular.TotalFrete,
                Origem = "ParticularFrete",
                ReferenciaId = romaneioId,
                ReferenciaExibicao = $"{romaneioId}.1"
            });
        }
    }

    /// <summary>
    /// Removes generated entries of one origin for one reference. Manual entries carry origin
    /// 'Manual' and reference 0, so the origin names used by the generators do not match them.
    /// </summary>
    private static async Task DeleteFluxoCaixaOrigemAsync(SqliteConnection connection, SqliteTransaction transaction, string origem, int referenciaId)
    {
        await using var command = connection.CreateCommand();
        command.Transaction = transaction;
        command.CommandText = "DELETE FROM FluxoCaixa WHERE Origem = $origem AND ReferenciaId = $referenciaId;";
        command.Parameters.AddWithValue("$origem", origem);
        command.Parameters.AddWithValue("$referenciaId", referenciaId);
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// Inserts a hand-entered entry without a transaction. Origin and reference are fixed in the
    /// SQL, which keeps it out of the regeneration deletes.
    /// </summary>
    public async Task AddFluxoCaixaLancamentoAsync(FluxoCaixaLancamento lancamento)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            INSERT INTO FluxoCaixa (
                Data, Tipo, Categoria, Pessoa, Descricao, Valor, DataVencimento,
                DataEfetiva, FormaPagamento, Status, Carga, ValorBruto,
                Descontos, ValorLiquido, Observacoes, Origem, ReferenciaId,
                ReferenciaExibicao, CriadoEm
            )
            VALUES (
                $data, $tipo, $categoria, $pessoa, $descricao, $valor, $dataVencimento,
                $dataEfetiva, $formaPagamento, $status, $carga, $valorBruto,
                $descontos, $valorLiquido, $observacoes, 'Manual', 0, '', $criadoEm
            );
            """;
        AddFluxoCaixaParameters(command, lancamento);
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// Newest receipt date first, with Id breaking ties within a day.
    /// </summary>
    public async Task<List<ProdutoRecebido>> GetProdutosRecebidosAsync()
    {
        var recebimentos = new List<ProdutoRecebido>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            SELECT *
            FROM ProdutoRecebido
            ORDER BY DataRecebimento DESC, Id DESC;
            """;

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            recebimentos.Add(ReadProdutoRecebido(reader));
        }

        return recebimentos;
    }

    /// <summary>
    /// Records a receipt in one transaction: register the producer, compute kilograms, insert the
    /// row, then add up to two cash-flow entries and raise the producer's credit. QuantidadeKg and
    /// SaldoKg are set on the passed object as well. A negative prazoFreteDias is treated as 0, so
    /// the freight falls due today. A value of 15 makes it due in 15 days.
    /// </summary>
    public async Task AddProdutoRecebidoAsync(ProdutoRecebido recebimento, int prazoFreteDias)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();
        await using var transaction = await connection.BeginTransactionAsync();

        await EnsureProdutorAsync(connection, recebimento.Produtor, (SqliteTransaction)transaction);
        // 40 sacks at 50 kg give 2000, 1200 in bulk kg stays 1200, and 3 tonnes give 3000. See
        // CalculateQuantidadeKg.
        var quantidadeKg = CalculateQuantidadeKg(recebimento.TipoUnidade, recebimento.Quantidade, recebimento.PesoUnitarioKg);
        recebimento.QuantidadeKg = quantidadeKg;
        recebimento.SaldoKg = quantidadeKg;

        await using (var command = connection.CreateCommand())
        {
            command.Transaction = (SqliteTransaction)transaction;
            // BagsLavados and SacosProduzidos are not inserted, so they start at their default 0.
            command.CommandText = """
                INSERT INTO ProdutoRecebido (
                    DataRecebimento, Produtor, Lote, TipoUnidade, Quantidade, PesoUnitarioKg,
                    Motorista, Veiculo, ValorFreteRoca, ValorSacaProdutor, QuantidadeKg,
                    SaldoKg, MediaSacasPorBag, CriadoEm
                )
                VALUES (
                    $dataRecebimento, $produtor, $lote, $tipoUnidade, $quantidade, $pesoUnitarioKg,
                    $motorista, $veiculo, $valorFreteRoca, $valorSacaProdutor, $quantidadeKg,
                    $saldoKg, $mediaSacasPorBag, $criadoEm
                );
                """;
            command.Parameters.AddWithValue("$dataRecebimento", recebimento.DataRecebimento.ToString("yyyy-MM-dd"));
            command.Parameters.AddWithValue("$produtor", recebimento.Produtor.Trim());
            command.Parameters.AddWithValue("$lote", recebimento.Lote?.Trim() ?? string.Empty);
            command.Parameters.AddWithValue("$tipoUnidade", recebimento.TipoUnidade);
            command.Parameters.AddWithValue("$quantidade", recebimento.Quantidade);
            command.Parameters.AddWithValue("$pesoUnitarioKg", recebimento.PesoUnitarioKg);
            command.Parameters.AddWithValue("$motorista", recebimento.Motorista?.Trim() ?? string.Empty);
            command.Parameters.AddWithValue("$veiculo", recebimento.Veiculo?.Trim() ?? string.Empty);
            command.Parameters.AddWithValue("$valorFreteRoca", recebimento.ValorFreteRoca);
            command.Parameters.AddWithValue("$valorSacaProdutor", recebimento.ValorSacaProdutor);
            command.Parameters.AddWithValue("$quantidadeKg", recebimento.QuantidadeKg);
            command.Parameters.AddWithValue("$saldoKg", recebimento.SaldoKg);
            command.Parameters.AddWithValue("$mediaSacasPorBag", recebimento.MediaSacasPorBag);
            command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"));
            await command.ExecuteNonQueryAsync();
        }

        // Both entries are dated by the server's local date of entry, not by DataRecebimento.
        var dataSistema = DateOnly.FromDateTime(DateTime.Today);
        if (recebimento.ValorFreteRoca > 0)
        {
            // Payee for the freight from the field: the driver, else the vehicle, else the word
            // "Freteiro".
            var freteiro = string.IsNullOrWhiteSpace(recebimento.Motorista) ? recebimento.Veiculo : recebimento.Motorista;
            if (string.IsNullOrWhiteSpace(freteiro))
            {
                freteiro = "Freteiro";
            }

            await InsertFluxoCaixaAsync(connection, (SqliteTransaction)transaction, new FluxoCaixaLancamento
            {
                Data = dataSistema,
                Tipo = "Saida",
                Categoria = "Conta a pagar",
                Pessoa = freteiro,
                Descricao = $"{freteiro.Trim()} - {recebimento.Produtor.Trim()}",
                Valor = recebimento.ValorFreteRoca,
                DataVencimento = dataSistema.AddDays(Math.Max(0, prazoFreteDias)),
                Status = "Pendente",
                Carga = recebimento.Lote,
                ValorBruto = recebimento.ValorFreteRoca,
                ValorLiquido = recebimento.ValorFreteRoca,
                Origem = "RecebimentoFreteRoca"
            });
        }

        if (recebimento.ValorSacaProdutor > 0)
        {
            var motorista = string.IsNullOrWhiteSpace(recebimento.Motorista) ? recebimento.Veiculo : recebimento.Motorista;
            if (string.IsNullOrWhiteSpace(motorista))
            {
                motorista = "Motorista";
            }

            // Tipo 'Credito' survives NormalizeFluxoTipo unchanged. With the category 'Credito
            // produtor', the entry stays out of both balances on the dashboard and shows in the
            // Creditos tab and the producer account. It falls due in 30 days.
            await InsertFluxoCaixaAsync(connection, (SqliteTransaction)transaction, new FluxoCaixaLancamento
            {
                Data = dataSistema,
                Tipo = "Credito",
                Categoria = "Credito produtor",
                Pessoa = recebimento.Produtor,
                Descricao = $"{recebimento.Produtor.Trim()} - {motorista.Trim()}",
                Valor = recebimento.ValorSacaProdutor,
                DataVencimento = dataSistema.AddDays(30),
                Status = "Pendente",
                Carga = recebimento.Lote,
                ValorBruto = recebimento.ValorSacaProdutor,
                ValorLiquido = recebimento.ValorSacaProdutor,
                Origem = "RecebimentoCreditoProdutor"
            });

            // The stored balance is raised in the same transaction as the credit entry, so the two
            // commit or roll back together.
            await AddCreditoProdutorAsync(
                connection,
                (SqliteTransaction)transaction,
                recebimento.Produtor,
                recebimento.ValorSacaProdutor);
        }

        await transaction.CommitAsync();
    }

    /// <summary>
    /// Lists producer account movements. Producer-credit rows are credits. Rows with the withdrawal
    /// origin or one of the listed producer categories are debits. Movimento is signed: +Valor for
    /// credits, −Valor otherwise. SaldoAtualProdutor is the registry's current balance, repeated on
    /// every row of that producer, not a running total. The join matches Pessoa to Nome exactly,
    /// and a producer that is not found shows 0.
    /// </summary>
    public async Task<List<ContaCorrenteProdutorItem>> GetContaCorrenteProdutorAsync(string? produtor = null)
    {
        var itens = new List<ContaCorrenteProdutorItem>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            SELECT f.Id,
                   f.Data,
                   f.Pessoa AS Produtor,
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
                   COALESCE(NULLIF(f.ReferenciaExibicao, ''), CAST(f.ReferenciaId AS TEXT)) AS Referencia
            FROM FluxoCaixa f
            LEFT JOIN Produtores p ON p.Nome = f.Pessoa
            WHERE (f.Categoria = 'Credito produtor'
                OR f.Origem = 'SaqueCreditoProdutor'
                OR f.Categoria IN ('Prestacao produtor', 'Retirada produtor', 'Frete produtor', 'Classificacao produtor', 'Embalagens produtor', 'Adiantamento produtor', 'Beneficiamento produtor', 'Comissao produtor'))
              AND ($produtor = '' OR LOWER(f.Pessoa) LIKE '%' || LOWER($produtor) || '%')
            ORDER BY f.Pessoa, f.Data, f.Id;
            """;
        // A null or blank filter becomes '', which the SQL treats as "no filter". Otherwise it is
        // a case-insensitive substring match on Pessoa.
        command.Parameters.AddWithValue("$produtor", produtor?.Trim() ?? string.Empty);

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            itens.Add(new ContaCorrenteProdutorItem
            {
                Id = reader.GetInt32(reader.GetOrdinal("Id")),
                Data = GetDateOnly(reader, "Data") ?? DateOnly.FromDateTime(DateTime.Today),
                Produtor = reader.GetString(reader.GetOrdinal("Produtor")),
                Operacao = reader.GetString(reader.GetOrdinal("Operacao")),
                Categoria = reader.GetString(reader.GetOrdinal("Categoria")),
                Descricao = reader.GetString(reader.GetOrdinal("Descricao")),
                Credito = GetDecimal(reader, "Credito"),
                Debito = GetDecimal(reader, "Debito"),
                Movimento = GetDecimal(reader, "Movimento"),
                SaldoAtualProdutor = GetDecimal(reader, "SaldoAtualProdutor"),
                Status = reader.GetString(reader.GetOrdinal("Status")),
                Origem = reader.GetString(reader.GetOrdinal("Origem")),
                Referencia = reader.GetString(reader.GetOrdinal("Referencia"))
            });
        }

        return itens;
    }

    /// <summary>
    /// Source names that GetRelatorioPersonalizadoAsync accepts.
    /// </summary>
    public IReadOnlyList<string> GetRelatorioPersonalizadoFontes()
    {
        return GetRelatorioPersonalizadoDefinitions().Keys.ToList();
    }

    /// <summary>
    /// An unknown source name returns the "Particulares" columns, matching the fallback used when
    /// the report runs.
    /// </summary>
    public IReadOnlyList<RelatorioCampo> GetRelatorioPersonalizadoCampos(string fonte)
    {
        var definition = GetRelatorioPersonalizadoDefinition(fonte);
        return definition.Campos.Values
            .Select(c => new RelatorioCampo { Nome = c.Nome, Rotulo = c.Rotulo, Tipo = c.Tipo })
            .ToList();
    }

    /// <summary>
    /// Builds SQL only from expressions predefined for the source. Requested names serve as
    /// dictionary keys and are never put in the SQL, and the dates are bound as parameters. Names
    /// are matched ignoring case, unknown ones are dropped, and duplicates count once. For example,
    /// ["DATA", "data", "foo"] on "Fluxo caixa" yields the single column "data". Rows are
    /// dictionaries keyed by column name, in the order requested.
    /// </summary>
    public async Task<RelatorioPersonalizadoResultado> GetRelatorioPersonalizadoAsync(
        string fonte,
        IEnumerable<string>? campos,
        DateOnly? dataInicial,
        DateOnly? dataFinal)
    {
        var definition = GetRelatorioPersonalizadoDefinition(fonte);
        var selected = (campos ?? [])
            .Where(definition.Campos.ContainsKey)
            .Distinct(StringComparer.OrdinalIgnoreCase)
            .Select(c => definition.Campos[c])
            .ToList();

        if (selected.Count == 0)
        {
            // With no usable name requested, the first eight columns are used, or every column
            // when the source has fewer.
            selected = definition.Campos.Values.Take(Math.Min(8, definition.Campos.Count)).ToList();
        }

        var resultado = new RelatorioPersonalizadoResultado
        {
            Campos = selected.Select(c => new RelatorioCampo
            {
                Nome = c.Nome,
                Rotulo = c.Rotulo,
                Tipo = c.Tipo
            }).ToList()
        };

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        // Each expression gets its canonical key as a quoted alias, so the reader below can fetch
        // it by that name whatever the expression is.
        var selectSql = string.Join(", ", selected.Select(c => $"{c.Expression} AS \"{c.Nome}\""));
        // "1 = 1" lets each optional filter start with AND. The "Conta produtor" definition also
        // depends on this, since its extra SQL begins with AND.
        var where = " WHERE 1 = 1";

        // Dates are stored as yyyy-MM-dd text, so text comparison matches date order. Both bounds
        // are inclusive.
        if (dataInicial.HasValue)
        {
            where += $" AND {definition.DataExpression} >= $dataInicial";
            command.Parameters.AddWithValue("$dataInicial", dataInicial.Value.ToString("yyyy-MM-dd"));
        }

        if (dataFinal.HasValue)
        {
            where += $" AND {definition.DataExpression} <= $dataFinal";
            command.Parameters.AddWithValue("$dataFinal", dataFinal.Value.ToString("yyyy-MM-dd"));
        }

        // Parts follow the order SELECT, FROM, WHERE, then the definition's extra filter and ORDER
        // BY.
        command.CommandText = $"SELECT {selectSql} {definition.FromSql}{where} {definition.FilterAndOrderBySql};";

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            var linha = new Dictionary<string, object?>(StringComparer.OrdinalIgnoreCase);
            foreach (var campo in resultado.Campos)
            {
                // LEFT JOIN rows with no match, such as a romaneio with no items, return DBNull.
                // It becomes null in the row dictionary.
                var valor = reader.GetValue(reader.GetOrdinal(campo.Nome));
                linha[campo.Nome] = valor is DBNull ? null : valor;
            }

            resultado.Linhas.Add(linha);
        }

        return resultado;
    }

    /// <summary>
    /// One report source. FromSql holds the FROM and joins. DataExpression is the column the date
    /// filters compare against. Campos maps each key to its column. FilterAndOrderBySql is appended
    /// after the WHERE clause, so it must start with AND or ORDER BY.
    /// </summary>
    private sealed record RelatorioDefinition(
        string FromSql,
        string DataExpression,
        Dictionary<string, RelatorioColumn> Campos,
        string FilterAndOrderBySql);

    /// <summary>
    /// Nome is both the lookup key and the SQL alias. Rotulo is the label shown, Tipo is one of
    /// Texto, Data, Numero or Moeda, and Expression is the SQL placed in the SELECT.
    /// </summary>
    private sealed record RelatorioColumn(string Nome, string Rotulo, string Tipo, string Expression);

    /// <summary>
    /// Unknown names fall back to "Particulares", so the report never fails on a bad source name.
    /// </summary>
    private static RelatorioDefinition GetRelatorioPersonalizadoDefinition(string fonte)
    {
        var fontes = GetRelatorioPersonalizadoDefinitions();
        return fontes.TryGetValue(fonte, out var definition)
            ? definition
            : fontes["Particulares"];
    }

    /// <summary>
    /// Built anew on each call, with keys ignoring case. Four sources are defined.
    /// </summary>
    private static Dictionary<string, RelatorioDefinition> GetRelatorioPersonalizadoDefinitions()
    {
        var fontes = new Dictionary<string, RelatorioDefinition>(StringComparer.OrdinalIgnoreCase);

        // One row per romaneio item. A romaneio with no items gives one row with null item fields.
        // Fundo rural is joined on exact producer name within the romaneio, so each item row shows
        // its producer's deduction.
        fontes["Particulares"] = new RelatorioDefinition(
            """
            FROM Romaneios r
            LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
            LEFT JOIN ParticularFundoRuralDescontos fr ON fr.RomaneioId = r.Id AND fr.Produtor = i.Produtor
            """,
            "r.Data",
            Campos(
                Campo("numero", "Numero", "Texto", "r.Numero"),
                Campo("data", "Data", "Data", "r.Data"),
                Campo("cliente", "Cliente", "Texto", "r.Comprador"),
                Campo("vendedor", "Vendedor", "Texto", "r.Vendedor"),
                Campo("produtor", "Produtor", "Texto", "i.Produtor"),
                Campo("motorista", "Motorista", "Texto", "r.Motorista"),
                Campo("placa", "Placa", "Texto", "r.Placa"),
                Campo("pedido_nota", "Pedido/Nota", "Texto", "r.PedidoNota"),
                Campo("variedade", "Variedade", "Texto", "i.Variedade"),
                Campo("classificacao", "Classificacao", "Texto", "i.Classificacao"),
                Campo("tipo_sacaria", "Tipo sacaria", "Texto", "i.TipoEmbalagem"),
                Campo("quantidade", "Quantidade", "Numero", "COALESCE(i.Quantidade, 0)"),
                Campo("valor_unitario", "Valor unitario", "Moeda", "COALESCE(i.ValorQuantidade, 0)"),
                Campo("total_item", "Total item", "Moeda", "COALESCE(i.Quantidade, 0) * COALESCE(i.ValorQuantidade, 0)"),
                Campo("frete_unitario", "Frete unitario", "Moeda", "COALESCE(r.ValorFrete, 0)"),
                Campo("frete_total", "Frete total", "Moeda", "COALESCE(r.ValorFrete, 0) * COALESCE(i.Quantidade, 0)"),
                Campo("fundo_rural", "Fundo rural", "Moeda", "COALESCE(fr.Valor, 0)"),
                Campo("status", "Status", "Texto", "r.Status")),
            "ORDER BY r.Data DESC, r.Id DESC, i.Id ASC");

        // A plain view of FluxoCaixa. The referencia column falls back to the numeric reference
        // when the display text is blank.
        fontes["Fluxo caixa"] = new RelatorioDefinition(
            "FROM FluxoCaixa f",
            "f.Data",
            Campos(
                Campo("data", "Data", "Data", "f.Data"),
                Campo("tipo", "Tipo", "Texto", "f.Tipo"),
                Campo("categoria", "Categoria", "Texto", "f.Categoria"),
                Campo("pessoa", "Pessoa", "Texto", "f.Pessoa"),
                Campo("descricao", "Descricao", "Texto", "f.Descricao"),
                Campo("valor", "Valor", "Moeda", "f.Valor"),
                Campo("valor_bruto", "Valor bruto", "Moeda", "f.ValorBruto"),
                Campo("descontos", "Descontos", "Moeda", "f.Descontos"),
                Campo("valor_liquido", "Valor liquido", "Moeda", "f.ValorLiquido"),
                Campo("vencimento", "Vencimento", "Data", "f.DataVencimento"),
                Campo("data_efetiva", "Data efetiva", "Data", "f.DataEfetiva"),
                Campo("forma_pagamento", "Forma pagamento", "Texto", "f.FormaPagamento"),
                Campo("status", "Status", "Texto", "f.Status"),
                Campo("origem", "Origem", "Texto", "f.Origem"),
                Campo("referencia", "Referencia", "Texto", "COALESCE(NULLIF(f.ReferenciaExibicao, ''), CAST(f.ReferenciaId AS TEXT))"),
                Campo("observacoes", "Observacoes", "Texto", "f.Observacoes")),
            "ORDER BY f.Data DESC, f.Id DESC");

        // The date filter applies to DataRecebimento, since receipts have no Data column.
        fontes["Recebimento"] = new RelatorioDefinition(
            "FROM ProdutoRecebido pr",
            "pr.DataRecebimento",
            Campos(
                Campo("data", "Data", "Data", "pr.DataRecebimento"),
                Campo("produtor", "Produtor", "Texto", "pr.Produtor"),
                Campo("lote", "Lote", "Texto", "pr.Lote"),
                Campo("tipo_entrada", "Tipo entrada", "Texto", "pr.TipoUnidade"),
                Campo("quantidade", "Quantidade", "Numero", "pr.Quantidade"),
                Campo("peso_kg", "Peso kg", "Numero", "pr.PesoUnitarioKg"),
                Campo("quantidade_kg", "Quantidade kg", "Numero", "pr.QuantidadeKg"),
                Campo("saldo_kg", "Saldo kg", "Numero", "pr.SaldoKg"),
                Campo("motorista", "Motorista", "Texto", "pr.Motorista"),
                Campo("veiculo", "Veiculo", "Texto", "pr.Veiculo"),
                Campo("vl_frete_roca", "Vl frete roca", "Moeda", "pr.ValorFreteRoca"),
                Campo("vl_pg_produtor", "Vl pg produtor", "Moeda", "pr.ValorSacaProdutor"),
                Campo("media_sacas_bag", "Media sacas/bag", "Numero", "pr.MediaSacasPorBag"),
                Campo("bags_lavados", "Bags lavados", "Numero", "pr.BagsLavados"),
                Campo("sacos_produzidos", "Sacos produzidos", "Numero", "pr.SacosProduzidos")),
            "ORDER BY pr.DataRecebimento DESC, pr.Id DESC");

        // Same expressions and filter as GetContaCorrenteProdutorAsync, but it orders dates newest
        // first within each producer, where that method orders oldest first.
        fontes["Conta produtor"] = new RelatorioDefinition(
            """
            FROM FluxoCaixa f
            LEFT JOIN Produtores p ON p.Nome = f.Pessoa
            """,
            "f.Data",
            Campos(
                Campo("data", "Data", "Data", "f.Data"),
                Campo("produtor", "Produtor", "Texto", "f.Pessoa"),
                Campo("operacao", "Operacao", "Texto", "CASE WHEN f.Categoria = 'Credito produtor' THEN 'Credito' WHEN f.Origem = 'SaqueCreditoProdutor' THEN 'Saque' ELSE 'Debito' END"),
                Campo("categoria", "Categoria", "Texto", "f.Categoria"),
                Campo("descricao", "Descricao", "Texto", "f.Descricao"),
                Campo("credito", "Credito", "Moeda", "CASE WHEN f.Categoria = 'Credito produtor' THEN f.Valor ELSE 0 END"),
                Campo("debito", "Debito", "Moeda", "CASE WHEN f.Categoria <> 'Credito produtor' THEN f.Valor ELSE 0 END"),
                Campo("movimento", "Movimento", "Moeda", "CASE WHEN f.Categoria = 'Credito produtor' THEN f.Valor ELSE -f.Valor END"),
                Campo("saldo_atual", "Saldo atual produtor", "Moeda", "COALESCE(p.Credito, 0)"),
                Campo("status", "Status", "Texto", "f.Status"),
                Campo("origem", "Origem", "Texto", "f.Origem"),
                Campo("referencia", "Referencia", "Texto", "COALESCE(NULLIF(f.ReferenciaExibicao, ''), CAST(f.ReferenciaId AS TEXT))")),
            """
            AND (f.Categoria = 'Credito produtor'
                OR f.Origem = 'SaqueCreditoProdutor'
                OR f.Categoria IN ('Prestacao produtor', 'Retirada produtor', 'Frete produtor', 'Classificacao produtor', 'Embalagens produtor', 'Adiantamento produtor', 'Beneficiamento produtor', 'Comissao produtor'))
            ORDER BY f.Pessoa, f.Data DESC, f.Id DESC
            """);

        return fontes;
    }

    /// <summary>
    /// Keys each column by its own Nome, so the key and the SQL alias are the same.
    /// </summary>
    private static KeyValuePair<string, RelatorioColumn> Campo(string nome, string rotulo, string tipo, string expression)
    {
        return new KeyValuePair<string, RelatorioColumn>(nome, new RelatorioColumn(nome, rotulo, tipo, expression));
    }

    /// <summary>
    /// ToDictionary throws on a repeated key, with case ignored, so each source's column names must
    /// be distinct.
    /// </summary>
    private static Dictionary<string, RelatorioColumn> Campos(params KeyValuePair<string, RelatorioColumn>[] campos)
    {
        return campos.ToDictionary(c => c.Key, c => c.Value, StringComparer.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Finds the login ignoring case, without trimming the input. Returns null for an unknown
    /// login, an inactive user or a wrong password alike, so the caller cannot tell which check
    /// failed.
    /// </summary>
    public async Task<SistemaUsuario?> ValidateUsuarioAsync(string usuario, string senha)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            SELECT Id, Usuario, Nome, SenhaHash, Perfil, Ativo, CriadoEm
            FROM Usuarios
            WHERE LOWER(Usuario) = LOWER($usuario)
            LIMIT 1;
            """;
        command.Parameters.AddWithValue("$usuario", usuario);

        await using var reader = await command.ExecuteReaderAsync();
        if (!await reader.ReadAsync())
        {
            return null;
        }

        var ativo = reader.GetInt32(reader.GetOrdinal("Ativo")) == 1;
        var senhaHash = reader.GetString(reader.GetOrdinal("SenhaHash"));

        // The inactive check comes first, so a disabled account skips password verification.
        if (!ativo || !PasswordSecurity.Verify(senha, senhaHash))
        {
            return null;
        }

        return ReadUsuario(reader);
    }

    /// <summary>
    /// Every user, master included, ordered by login.
    /// </summary>
    public async Task<List<SistemaUsuario>> GetUsuariosAsync()
    {
        var usuarios = new List<SistemaUsuario>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            SELECT Id, Usuario, Nome, Perfil, Ativo, CriadoEm
            FROM Usuarios
            ORDER BY Usuario;
            """;

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            usuarios.Add(ReadUsuario(reader));
        }

        return usuarios;
    }

    /// <summary>
    /// Rejects a login that matches an existing one ignoring case and surrounding spaces. Stores
    /// only the PasswordSecurity hash of the password. A blank profile becomes "Vendedor".
    /// </summary>
    public async Task<(bool Success, string Message)> AddUsuarioAsync(SistemaUsuario usuario, string senha)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        if (await UsuarioExistsAsync(connection, usuario.Usuario))
        {
            return (false, "Ja existe um vendedor com este login.");
        }

        await using var command = connection.CreateCommand();
        command.CommandText = """
            INSERT INTO Usuarios (Usuario, Nome, SenhaHash, Perfil, Ativo, CriadoEm)
            VALUES ($usuario, $nome, $senhaHash, $perfil, $ativo, $criadoEm);
            """;
        command.Parameters.AddWithValue("$usuario", usuario.Usuario.Trim());
        command.Parameters.AddWithValue("$nome", usuario.Nome.Trim());
        command.Parameters.AddWithValue("$senhaHash", PasswordSecurity.Hash(senha));
        command.Parameters.AddWithValue("$perfil", string.IsNullOrWhiteSpace(usuario.Perfil) ? "Vendedor" : usuario.Perfil!);
        command.Parameters.AddWithValue("$ativo", usuario.Ativo ? 1 : 0);
        command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"));
        await command.ExecuteNonQueryAsync();

        return (true, "Vendedor cadastrado com sucesso.");
    }

    /// <summary>
    /// The WHERE clause makes any call aimed at the 'master' login change nothing, so that account
    /// cannot be deactivated here.
    /// </summary>
    public async Task SetUsuarioAtivoAsync(int id, bool ativo)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            UPDATE Usuarios
            SET Ativo = $ativo
            WHERE Id = $id AND Usuario <> 'master';
            """;
        command.Parameters.AddWithValue("$id", id);
        command.Parameters.AddWithValue("$ativo", ativo ? 1 : 0);
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// One query for the headers, then one GetItensAsync call, on its own connection, per romaneio.
    /// The cost grows with the number of romaneios.
    /// </summary>
    public async Task<List<Romaneio>> GetRomaneiosAsync()
    {
        var romaneios = new List<Romaneio>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            SELECT r.*
            FROM Romaneios r
            ORDER BY r.Data DESC, r.Id DESC;
            """;

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            romaneios.Add(ReadRomaneio(reader));
        }

        foreach (var romaneio in romaneios)
        {
            romaneio.Itens = await GetItensAsync(romaneio.Id);
        }

        return romaneios;
    }

    /// <summary>
    /// The scoped block closes the reader before items are loaded. An unknown Id returns null
    /// without querying items.
    /// </summary>
    public async Task<Romaneio?> GetRomaneioAsync(int id)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        Romaneio? romaneio = null;

        await using (var command = connection.CreateCommand())
        {
            command.CommandText = "SELECT * FROM Romaneios WHERE Id = $id;";
            command.Parameters.AddWithValue("$id", id);

            await using var reader = await command.ExecuteReaderAsync();
            if (await reader.ReadAsync())
            {
                romaneio = ReadRomaneio(reader);
            }
        }

        if (romaneio is null)
        {
            return null;
        }

        romaneio.Itens = await GetItensAsync(id);
        return romaneio;
    }

    /// <summary>
    /// Groups totals by the item-level producer. See GetQuantidadeResumoAsync.
    /// </summary>
    public async Task<List<QuantidadeResumo>> GetQuantidadePorProdutorAsync()
    {
        return await GetQuantidadeResumoAsync("Produtor");
    }

    /// <summary>
    /// Groups by buyer and item producer, with blank names reported as 'Nao informado'. A romaneio
    /// with no items still yields a row with zero totals, and the LEFT JOIN gives it a 'Nao
    /// informado' producer. Romaneios counts distinct romaneios for each buyer-producer pair.
    /// </summary>
    public async Task<List<QuantidadeResumo>> GetQuantidadePorCompradorAsync()
    {
        var resultados = new List<QuantidadeResumo>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            SELECT 
                CASE 
                    WHEN TRIM(r.Comprador) = '' THEN 'Nao informado'
                    ELSE r.Comprador
                END AS Nome,
                CASE 
                    WHEN TRIM(COALESCE(i.Produtor, '')) = '' THEN 'Nao informado'
                    ELSE i.Produtor
                END AS Detalhe,
                COUNT(DISTINCT r.Id) AS Romaneios,
                COALESCE(SUM(i.Quantidade), 0) AS QuantidadeTotal,
                COALESCE(SUM(i.Quantidade * i.PesoUnitarioKg), 0) AS PesoTotalKg,
                COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS ValorTotal
            FROM Romaneios r
            LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
            GROUP BY Nome, Detalhe
            ORDER BY Nome, QuantidadeTotal DESC, Detalhe;
            """;

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            resultados.Add(new QuantidadeResumo
            {
                Nome = reader.GetString(reader.GetOrdinal("Nome")),
                Detalhe = reader.GetString(reader.GetOrdinal("Detalhe")),
                Romaneios = reader.GetInt32(reader.GetOrdinal("Romaneios")),
                QuantidadeTotal = reader.GetDecimal(reader.GetOrdinal("QuantidadeTotal")),
                PesoTotalKg = reader.GetDecimal(reader.GetOrdinal("PesoTotalKg")),
                ValorTotal = reader.GetDecimal(reader.GetOrdinal("ValorTotal"))
            });
        }

        return resultados;
    }

    /// <summary>
    /// A blank Numero is replaced by the next generated one, and the value is written back onto the
    /// passed object. Columns not listed, such as ValorFrete and FundoRuralFlag, take their
    /// defaults. RETURNING Id hands the new key to ExecuteScalarAsync.
    /// </summary>
    public async Task<int> AddRomaneioAsync(Romaneio romaneio)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        if (string.IsNullOrWhiteSpace(romaneio.Numero))
        {
            romaneio.Numero = await NextNumeroAsync(connection);
        }

        await using var command = connection.CreateCommand();
        command.CommandText = """
            INSERT INTO Romaneios (
                Numero, Data, Produtor, Motorista, Placa, Origem, Destino, Variedade, Safra,
                Transportadora, Comprador, Vendedor, ValorPagoProdutor, PedidoNota, Contato, Telefone, Status, Observacoes, CreatedAt
            )
            VALUES (
                $numero, $data, $produtor, $motorista, $placa, $origem, $destino, $variedade, $safra,
                $transportadora, $comprador, $vendedor, $valorPagoProdutor, $pedidoNota, $contato, $telefone, $status, $observacoes, $createdAt
            )
            RETURNING Id;
            """;

        AddRomaneioParameters(command, romaneio);
        return Convert.ToInt32(await command.ExecuteScalarAsync());
    }

    /// <summary>
    /// Rewrites the listed columns from the object. CreatedAt and the later columns (freight,
    /// invoice, fundo rural, stock) are not touched. Numero is written as given, empty when null.
    /// An unknown Id changes no row.
    /// </summary>
    public async Task UpdateRomaneioAsync(Romaneio romaneio)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            UPDATE Romaneios
            SET Numero = $numero,
                Data = $data,
                Produtor = $produtor,
                Motorista = $motorista,
                Placa = $placa,
                Origem = $origem,
                Destino = $destino,
                Variedade = $variedade,
                Safra = $safra,
                Transportadora = $transportadora,
                Comprador = $comprador,
                Vendedor = $vendedor,
                ValorPagoProdutor = $valorPagoProdutor,
                PedidoNota = $pedidoNota,
                Contato = $contato,
                Telefone = $telefone,
                Status = $status,
                Observacoes = $observacoes
            WHERE Id = $id;
            """;

        command.Parameters.AddWithValue("$id", romaneio.Id);
        AddRomaneioParameters(command, romaneio);
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// A blank status is stored as 'Aberto', the same fallback AddRomaneioParameters uses.
    /// </summary>
    public async Task UpdateRomaneioStatusAsync(int id, string status)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = "UPDATE Romaneios SET Status = $status WHERE Id = $id;";
        command.Parameters.AddWithValue("$id", id);
        command.Parameters.AddWithValue("$status", string.IsNullOrWhiteSpace(status) ? "Aberto" : status.Trim());
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// Foreign keys are switched on for this connection so deleting the romaneio cascades to its
    /// RomaneioItens. Fundo rural rows and cash-flow entries have no foreign key to it and are left
    /// in place.
    /// </summary>
    public async Task DeleteRomaneioAsync(int id)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();
        await ExecuteAsync(connection, "PRAGMA foreign_keys = ON;");

        await using var command = connection.CreateCommand();
        command.CommandText = "DELETE FROM Romaneios WHERE Id = $id;";
        command.Parameters.AddWithValue("$id", id);
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// A legacy ValorKg column can still exist in migrated files. When it does, the same price is
    /// written to both ValorKg and ValorQuantidade so the two agree. Variedade is not listed, so it
    /// takes the default 'Batata'.
    /// </summary>
    public async Task AddItemAsync(RomaneioItem item)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        var hasValorKg = await ColumnExistsAsync(connection, "RomaneioItens", "ValorKg");
        await using var command = connection.CreateCommand();
        command.CommandText = hasValorKg
            ? """
                INSERT INTO RomaneioItens (
                    RomaneioId, Lote, Produtor, Classificacao, TipoEmbalagem, Quantidade, PesoUnitarioKg, ValorKg, ValorQuantidade, Observacoes
                )
                VALUES (
                    $romaneioId, $lote, $produtor, $classificacao, $tipoEmbalagem, $quantidade, $pesoUnitarioKg, $valorQuantidade, $valorQuantidade, $observacoes
                );
                """
            : """
                INSERT INTO RomaneioItens (
                    RomaneioId, Lote, Produtor, Classificacao, TipoEmbalagem, Quantidade, PesoUnitarioKg, ValorQuantidade, Observacoes
                )
                VALUES (
                    $romaneioId, $lote, $produtor, $classificacao, $tipoEmbalagem, $quantidade, $pesoUnitarioKg, $valorQuantidade, $observacoes
                );
                """;

        command.Parameters.AddWithValue("$romaneioId", item.RomaneioId);
        command.Parameters.AddWithValue("$lote", item.Lote ?? string.Empty);
        command.Parameters.AddWithValue("$produtor", item.Produtor ?? string.Empty);
        command.Parameters.AddWithValue("$classificacao", item.Classificacao ?? string.Empty);
        command.Parameters.AddWithValue("$tipoEmbalagem", item.TipoEmbalagem ?? string.Empty);
        command.Parameters.AddWithValue("$quantidade", item.Quantidade);
        command.Parameters.AddWithValue("$pesoUnitarioKg", item.PesoUnitarioKg);
        command.Parameters.AddWithValue("$valorQuantidade", item.ValorQuantidade);
        command.Parameters.AddWithValue("$observacoes", item.Observacoes ?? string.Empty);
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// Deletes one item by its own Id. The parent romaneio is not changed.
    /// </summary>
    public async Task DeleteItemAsync(int id)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = "DELETE FROM RomaneioItens WHERE Id = $id;";
        command.Parameters.AddWithValue("$id", id);
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// Opens its own connection and returns items in insertion (Id) order.
    /// </summary>
    private async Task<List<RomaneioItem>> GetItensAsync(int romaneioId)
    {
        var itens = new List<RomaneioItem>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = "SELECT * FROM RomaneioItens WHERE RomaneioId = $id ORDER BY Id;";
        command.Parameters.AddWithValue("$id", romaneioId);

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            itens.Add(ReadItem(reader));
        }

        return itens;
    }

    /// <summary>
    /// Returns a new unopened connection. Callers open it and dispose it.
    /// </summary>
    private SqliteConnection CreateConnection() => new(_connectionString);

    /// <summary>
    /// Opens the candidate read-only and without pooling, so the temp file can be deleted right
    /// after. It counts how many of the three core tables exist. Fewer than 3 throws, and the
    /// restore stops before anything is overwritten.
    /// </summary>
    private static async Task ValidateBackupFileAsync(string backupPath)
    {
        await using var connection = new SqliteConnection($"Data Source={backupPath};Mode=ReadOnly;Pooling=False");
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = """
            SELECT COUNT(1)
            FROM sqlite_master
            WHERE type = 'table'
              AND name IN ('Romaneios', 'RomaneioItens', 'Usuarios');
            """;

        var foundTables = Convert.ToInt32(await command.ExecuteScalarAsync());
        if (foundTables < 3)
        {
            throw new InvalidOperationException("O arquivo selecionado nao parece ser um backup valido do Sistema Romaneio.");
        }
    }

    private async Task SeedMasterUserAsync(SqliteConnection connection)
    {
        // The login defaults to "master", the name that SetUsuarioAtivoAsync and the seller lists
        // treat specially. A master that already exists is left alone, so a changed password in
        // settings is not applied to it.
        var usuario = _configuration["MasterUser:Usuario"] ?? "master";
        var senha = _configuration["MasterUser:Senha"];

        // Without a password in the settings (appsettings.json holds one) no master is made.
        if (string.IsNullOrEmpty(senha) || await UsuarioExistsAsync(connection, usuario))
        {
            return;
        }

        await using var command = connection.CreateCommand();
        command.CommandText = """
            INSERT INTO Usuarios (Usuario, Nome, SenhaHash, Perfil, Ativo, CriadoEm)
            VALUES ($usuario, $nome, $senhaHash, 'Master', 1, $criadoEm);
            """;
        command.Parameters.AddWithValue("$usuario", usuario);
        command.Parameters.AddWithValue("$nome", _configuration["MasterUser:Nome"] ?? "carlos pereira");
        command.Parameters.AddWithValue("$senhaHash", PasswordSecurity.Hash(senha));
        command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"));
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// Trims the input and compares lowercased values, so " Admin " finds a stored "admin".
    /// </summary>
    private static async Task<bool> UsuarioExistsAsync(SqliteConnection connection, string usuario)
    {
        await using var command = connection.CreateCommand();
        command.CommandText = "SELECT COUNT(1) FROM Usuarios WHERE LOWER(Usuario) = LOWER($usuario);";
        command.Parameters.AddWithValue("$usuario", usuario.Trim());
        return Convert.ToInt32(await command.ExecuteScalarAsync()) > 0;
    }

    /// <summary>
    /// tableName goes into the SQL text because SQLite cannot bind an identifier as a parameter.
    /// The name itself is bound.
    /// </summary>
    private static async Task<bool> NomeExistsAsync(SqliteConnection connection, string tableName, string nome)
    {
        await using var command = connection.CreateCommand();
        command.CommandText = $"SELECT COUNT(1) FROM {tableName} WHERE LOWER(Nome) = LOWER($nome);";
        command.Parameters.AddWithValue("$nome", nome.Trim());
        return Convert.ToInt32(await command.ExecuteScalarAsync()) > 0;
    }

    /// <summary>
    /// Same case-insensitive, trimmed check as NomeExistsAsync, but on Veiculos.Placa.
    /// </summary>
    private static async Task<bool> PlacaExistsAsync(SqliteConnection connection, string placa)
    {
        await using var command = connection.CreateCommand();
        command.CommandText = "SELECT COUNT(1) FROM Veiculos WHERE LOWER(Placa) = LOWER($placa);";
        command.Parameters.AddWithValue("$placa", placa.Trim());
        return Convert.ToInt32(await command.ExecuteScalarAsync()) > 0;
    }

    /// <summary>
    /// nome must not be null. Null optional fields become empty strings, and the creation time is
    /// UTC in round-trip "O" format, which DateTime.Parse reads back in the row readers.
    /// </summary>
    private static void AddPessoaParameters(
        SqliteCommand command,
        string nome,
        string? documento,
        string? telefone,
        string? cidade,
        string? observacoes)
    {
        command.Parameters.AddWithValue("$nome", nome.Trim());
        command.Parameters.AddWithValue("$documento", documento?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$telefone", telefone?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$cidade", cidade?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$observacoes", observacoes?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"));
    }

    /// <summary>
    /// Rows with a blank name are skipped. A blank tipo counts as "Produtor", so a withdrawal with
    /// no type is charged against the producer entry of the same name.
    /// </summary>
    private static void AddValorResumo(
        Dictionary<string, PrestacaoContaResumo> resumo,
        string? tipo,
        string? nome,
        decimal gerado,
        decimal retirado)
    {
        if (string.IsNullOrWhiteSpace(nome))
        {
            return;
        }

        var tipoNormalizado = string.IsNullOrWhiteSpace(tipo) ? "Produtor" : tipo.Trim();
        var nomeNormalizado = nome.Trim();
        var chave = $"{tipoNormalizado}|{nomeNormalizado}";

        if (!resumo.TryGetValue(chave, out var item))
        {
            item = new PrestacaoContaResumo
            {
                Tipo = tipoNormalizado,
                Nome = nomeNormalizado
            };
            resumo[chave] = item;
        }

        item.ValorGerado += gerado;
        item.ValorRetirado += retirado;
    }

    /// <summary>
    /// The generic active toggle used for producers, clients, drivers and vehicles. The table name
    /// goes into the SQL text, and an unknown Id changes nothing.
    /// </summary>
    private async Task SetPessoaAtivoAsync(string tableName, int id, bool ativo)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = $"UPDATE {tableName} SET Ativo = $ativo WHERE Id = $id;";
        command.Parameters.AddWithValue("$id", id);
        command.Parameters.AddWithValue("$ativo", ativo ? 1 : 0);
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// columnName is a column of RomaneioItens placed in the SQL text. Blank values group under
    /// 'Nao informado'. Weight is quantity times unit kg and value is quantity times price. Results
    /// are ordered by quantity, largest first.
    /// </summary>
    private async Task<List<QuantidadeResumo>> GetQuantidadeResumoAsync(string columnName)
    {
        var resultados = new List<QuantidadeResumo>();

        await using var connection = CreateConnection();
        await connection.OpenAsync();

        await using var command = connection.CreateCommand();
        command.CommandText = $"""
            SELECT 
                CASE 
                    WHEN TRIM(COALESCE(i.{columnName}, '')) = '' THEN 'Nao informado'
                    ELSE i.{columnName}
                END AS Nome,
                COUNT(DISTINCT r.Id) AS Romaneios,
                COALESCE(SUM(i.Quantidade), 0) AS QuantidadeTotal,
                COALESCE(SUM(i.Quantidade * i.PesoUnitarioKg), 0) AS PesoTotalKg,
                COALESCE(SUM(i.Quantidade * i.ValorQuantidade), 0) AS ValorTotal
            FROM Romaneios r
            LEFT JOIN RomaneioItens i ON i.RomaneioId = r.Id
            GROUP BY Nome
            ORDER BY QuantidadeTotal DESC, Nome;
            """;

        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            resultados.Add(new QuantidadeResumo
            {
                Nome = reader.GetString(reader.GetOrdinal("Nome")),
                Romaneios = reader.GetInt32(reader.GetOrdinal("Romaneios")),
                QuantidadeTotal = reader.GetDecimal(reader.GetOrdinal("QuantidadeTotal")),
                PesoTotalKg = reader.GetDecimal(reader.GetOrdinal("PesoTotalKg")),
                ValorTotal = reader.GetDecimal(reader.GetOrdinal("ValorTotal"))
            });
        }

        return resultados;
    }

    /// <summary>
    /// Adds ValorQuantidade to very old item tables. Where a legacy ValorKg exists, prices still at
    /// 0 take its value. Later runs change only rows that are still 0.
    /// </summary>
    private static async Task EnsureValorQuantidadeColumnAsync(SqliteConnection connection)
    {
        var hasValorQuantidade = await ColumnExistsAsync(connection, "RomaneioItens", "ValorQuantidade");
        var hasValorKg = await ColumnExistsAsync(connection, "RomaneioItens", "ValorKg");

        if (!hasValorQuantidade)
        {
            await ExecuteAsync(connection, "ALTER TABLE RomaneioItens ADD COLUMN ValorQuantidade REAL NOT NULL DEFAULT 0;");
        }

        if (hasValorKg)
        {
            await ExecuteAsync(connection, "UPDATE RomaneioItens SET ValorQuantidade = ValorKg WHERE ValorQuantidade = 0;");
        }
    }

    /// <summary>
    /// Item-level producers were added later. Blank ones are filled from the parent romaneio's
    /// Produtor on each start.
    /// </summary>
    private static async Task EnsureItemProdutorColumnAsync(SqliteConnection connection)
    {
        var hasProdutor = await ColumnExistsAsync(connection, "RomaneioItens", "Produtor");

        if (!hasProdutor)
        {
            await ExecuteAsync(connection, "ALTER TABLE RomaneioItens ADD COLUMN Produtor TEXT NOT NULL DEFAULT '';");
        }

        await ExecuteAsync(connection, """
            UPDATE RomaneioItens
            SET Produtor = (
                SELECT r.Produtor
                FROM Romaneios r
                WHERE r.Id = RomaneioItens.RomaneioId
            )
            WHERE TRIM(Produtor) = '';
            """);
    }

    private static async Task<bool> ColumnExistsAsync(SqliteConnection connection, string tableName, string columnName)
    {
        await using var command = connection.CreateCommand();
        command.CommandText = $"PRAGMA table_info({tableName});";
        await using var reader = await command.ExecuteReaderAsync();
        while (await reader.ReadAsync())
        {
            if (reader.GetString(reader.GetOrdinal("name")) == columnName)
            {
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Opens its own connection for each column check, so InitializeAsync opens and closes one
    /// connection per ensured column. A NOT NULL definition needs a default because the table may
    /// already hold rows.
    /// </summary>
    private async Task EnsureColumnAsync(string tableName, string columnName, string definition)
    {
        await using var connection = CreateConnection();
        await connection.OpenAsync();

        if (await ColumnExistsAsync(connection, tableName, columnName))
        {
            return;
        }

        await ExecuteAsync(connection, $"ALTER TABLE {tableName} ADD COLUMN {columnName} {definition};");
    }

    /// <summary>
    /// Runs fixed SQL with no parameters and no transaction. Used for the schema statements and
    /// backfills.
    /// </summary>
    private static async Task ExecuteAsync(SqliteConnection connection, string sql)
    {
        await using var command = connection.CreateCommand();
        command.CommandText = sql;
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// Builds "ROM-&lt;year&gt;-&lt;next Id&gt;", with the Id padded to four digits from the local
    /// clock's year. With a highest Id of 41 the suffix is 0042. An Id of 12345 prints all five
    /// digits. The optional transaction lets SaveParticularOnlineAsync read inside its own
    /// transaction.
    /// </summary>
    private static async Task<string> NextNumeroAsync(SqliteConnection connection, SqliteTransaction? transaction = null)
    {
        await using var command = connection.CreateCommand();
        command.Transaction = transaction;
        command.CommandText = "SELECT COALESCE(MAX(Id), 0) + 1 FROM Romaneios;";
        var nextId = Convert.ToInt32(await command.ExecuteScalarAsync());
        return $"ROM-{DateTime.Today:yyyy}-{nextId:0000}";
    }

    /// <summary>
    /// Shared by insert and update. Null text becomes empty, a null Status becomes "Aberto", and
    /// $createdAt is the current UTC time, which the UPDATE statement does not use.
    /// </summary>
    private static void AddRomaneioParameters(SqliteCommand command, Romaneio romaneio)
    {
        command.Parameters.AddWithValue("$numero", romaneio.Numero ?? string.Empty);
        command.Parameters.AddWithValue("$data", romaneio.Data.ToString("yyyy-MM-dd"));
        command.Parameters.AddWithValue("$produtor", romaneio.Produtor ?? string.Empty);
        command.Parameters.AddWithValue("$motorista", romaneio.Motorista ?? string.Empty);
        command.Parameters.AddWithValue("$placa", romaneio.Placa ?? string.Empty);
        command.Parameters.AddWithValue("$origem", romaneio.Origem ?? string.Empty);
        command.Parameters.AddWithValue("$destino", romaneio.Destino ?? string.Empty);
        command.Parameters.AddWithValue("$variedade", romaneio.Variedade ?? string.Empty);
        command.Parameters.AddWithValue("$safra", romaneio.Safra ?? string.Empty);
        command.Parameters.AddWithValue("$transportadora", romaneio.Transportadora ?? string.Empty);
        command.Parameters.AddWithValue("$comprador", romaneio.Comprador ?? string.Empty);
        command.Parameters.AddWithValue("$vendedor", romaneio.Vendedor ?? string.Empty);
        command.Parameters.AddWithValue("$valorPagoProdutor", romaneio.ValorPagoProdutor);
        command.Parameters.AddWithValue("$pedidoNota", romaneio.PedidoNota ?? string.Empty);
        command.Parameters.AddWithValue("$contato", romaneio.Contato ?? string.Empty);
        command.Parameters.AddWithValue("$telefone", romaneio.Telefone ?? string.Empty);
        command.Parameters.AddWithValue("$status", romaneio.Status ?? "Aberto");
        command.Parameters.AddWithValue("$observacoes", romaneio.Observacoes ?? string.Empty);
        command.Parameters.AddWithValue("$createdAt", DateTime.UtcNow.ToString("O"));
    }

    /// <summary>
    /// A non-positive ValorLiquido or ValorBruto falls back to Valor. Valor 200 with both at 0
    /// stores 200 for each. Null dates become '', which the readers turn back into null. The origin
    /// and reference parameters are not added here, so callers supply them.
    /// </summary>
    private static void AddFluxoCaixaParameters(SqliteCommand command, FluxoCaixaLancamento lancamento)
    {
        var valorLiquido = lancamento.ValorLiquido > 0 ? lancamento.ValorLiquido : lancamento.Valor;
        var valorBruto = lancamento.ValorBruto > 0 ? lancamento.ValorBruto : lancamento.Valor;

        command.Parameters.AddWithValue("$data", lancamento.Data.ToString("yyyy-MM-dd"));
        command.Parameters.AddWithValue("$tipo", NormalizeFluxoTipo(lancamento.Tipo));
        command.Parameters.AddWithValue("$categoria", lancamento.Categoria?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$pessoa", lancamento.Pessoa?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$descricao", lancamento.Descricao?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$valor", lancamento.Valor);
        command.Parameters.AddWithValue("$dataVencimento", lancamento.DataVencimento?.ToString("yyyy-MM-dd") ?? string.Empty);
        command.Parameters.AddWithValue("$dataEfetiva", lancamento.DataEfetiva?.ToString("yyyy-MM-dd") ?? string.Empty);
        command.Parameters.AddWithValue("$formaPagamento", lancamento.FormaPagamento?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$status", string.IsNullOrWhiteSpace(lancamento.Status) ? "Pendente" : lancamento.Status.Trim());
        command.Parameters.AddWithValue("$carga", lancamento.Carga?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$valorBruto", valorBruto);
        command.Parameters.AddWithValue("$descontos", lancamento.Descontos);
        command.Parameters.AddWithValue("$valorLiquido", valorLiquido);
        command.Parameters.AddWithValue("$observacoes", lancamento.Observacoes?.Trim() ?? string.Empty);
        command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"));
    }

    /// <summary>
    /// Inserts a generated entry inside the caller's transaction. A blank Origem is stored as
    /// 'Manual'.
    /// </summary>
    private static async Task InsertFluxoCaixaAsync(
        SqliteConnection connection,
        SqliteTransaction transaction,
        FluxoCaixaLancamento lancamento)
    {
        await using var command = connection.CreateCommand();
        command.Transaction = transaction;
        command.CommandText = """
            INSERT INTO FluxoCaixa (
                Data, Tipo, Categoria, Pessoa, Descricao, Valor, DataVencimento,
                DataEfetiva, FormaPagamento, Status, Carga, ValorBruto,
                Descontos, ValorLiquido, Observacoes, Origem, ReferenciaId,
                ReferenciaExibicao, CriadoEm
            )
            VALUES (
                $data, $tipo, $categoria, $pessoa, $descricao, $valor, $dataVencimento,
                $dataEfetiva, $formaPagamento, $status, $carga, $valorBruto,
                $descontos, $valorLiquido, $observacoes, $origem, $referenciaId,
                $referenciaExibicao, $criadoEm
            );
            """;
        AddFluxoCaixaParameters(command, lancamento);
        command.Parameters.AddWithValue("$origem", string.IsNullOrWhiteSpace(lancamento.Origem) ? "Manual" : lancamento.Origem.Trim());
        command.Parameters.AddWithValue("$referenciaId", lancamento.ReferenciaId);
        command.Parameters.AddWithValue("$referenciaExibicao", lancamento.ReferenciaExibicao?.Trim() ?? string.Empty);
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// Ensures the producer row exists. On an exact-name conflict it only reactivates the row, so
    /// balance and percentage stay as they are. The transaction is optional, so the helper also
    /// works outside one.
    /// </summary>
    private static async Task EnsureProdutorAsync(SqliteConnection connection, string produtor, SqliteTransaction? transaction = null)
    {
        var nome = produtor?.Trim() ?? string.Empty;
        if (string.IsNullOrWhiteSpace(nome))
        {
            return;
        }

        await using var command = connection.CreateCommand();
        command.Transaction = transaction;
        command.CommandText = """
            INSERT INTO Produtores (Nome, Documento, Telefone, Cidade, Credito, Observacoes, Ativo, CriadoEm)
            VALUES ($nome, '', '', '', 0, '', 1, $criadoEm)
            ON CONFLICT(Nome) DO UPDATE SET Ativo = 1;
            """;
        command.Parameters.AddWithValue("$nome", nome);
        command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"));
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// Adds valor to the producer's balance in one upsert. A new producer starts with valor as its
    /// balance, possibly negative. An existing balance of 100 with valor −37.50 becomes 62.50. A
    /// blank name or zero amount does nothing.
    /// </summary>
    private static async Task AddCreditoProdutorAsync(
        SqliteConnection connection,
        SqliteTransaction transaction,
        string? produtor,
        decimal valor)
    {
        var nome = produtor?.Trim() ?? string.Empty;
        if (string.IsNullOrWhiteSpace(nome) || valor == 0)
        {
            return;
        }

        await using var command = connection.CreateCommand();
        command.Transaction = transaction;
        command.CommandText = """
            INSERT INTO Produtores (Nome, Documento, Telefone, Cidade, Credito, Observacoes, Ativo, CriadoEm)
            VALUES ($nome, '', '', '', $credito, '', 1, $criadoEm)
            ON CONFLICT(Nome) DO UPDATE SET
                Credito = Credito + excluded.Credito,
                Ativo = 1;
            """;
        command.Parameters.AddWithValue("$nome", nome);
        command.Parameters.AddWithValue("$credito", valor);
        command.Parameters.AddWithValue("$criadoEm", DateTime.UtcNow.ToString("O"));
        await command.ExecuteNonQueryAsync();
    }

    /// <summary>
    /// Matched case-sensitively, following the same rules as the kilogram backfill in
    /// InitializeAsync. Any unit other than "Granel kg" or "Toneladas", such as Sacas, Bag or an
    /// unknown value, is multiplied by the unit weight.
    /// </summary>
    private static decimal CalculateQuantidadeKg(string tipoUnidade, decimal quantidade, decimal pesoUnitarioKg)
    {
        return tipoUnidade switch
        {
            "Granel kg" => quantidade,
            "Toneladas" => quantidade * 1000,
            _ => quantidade * pesoUnitarioKg
        };
    }

    /// <summary>
    /// Maps input case-insensitively to the exact values that the SQL filters compare with.
    /// "Recebimento" becomes Entrada, "Pagamento" becomes Saida, and "Credito" and "Saida" keep
    /// their form. Anything else, including null, becomes Entrada.
    /// </summary>
    private static string NormalizeFluxoTipo(string? tipo)
    {
        if (string.Equals(tipo, "Recebimento", StringComparison.OrdinalIgnoreCase))
        {
            return "Entrada";
        }

        if (string.Equals(tipo, "Pagamento", StringComparison.OrdinalIgnoreCase))
        {
            return "Saida";
        }

        if (string.Equals(tipo, "Credito", StringComparison.OrdinalIgnoreCase))
        {
            return "Credito";
        }

        return string.Equals(tipo, "Saida", StringComparison.OrdinalIgnoreCase)
            ? "Saida"
            : "Entrada";
    }

    /// <summary>
    /// Data must parse as a date, and CreatedAt as a date and time. A bad value throws instead of
    /// falling back. ValorFrete, ValorNotaFiscal, FundoRuralFlag and EstoqueBaixado are not mapped
    /// here.
    /// </summary>
    private static Romaneio ReadRomaneio(SqliteDataReader reader) => new()
    {
        Id = reader.GetInt32(reader.GetOrdinal("Id")),
        Numero = reader.GetString(reader.GetOrdinal("Numero")),
        Data = DateOnly.Parse(reader.GetString(reader.GetOrdinal("Data"))),
        Produtor = reader.GetString(reader.GetOrdinal("Produtor")),
        Motorista = reader.GetString(reader.GetOrdinal("Motorista")),
        Placa = reader.GetString(reader.GetOrdinal("Placa")),
        Origem = reader.GetString(reader.GetOrdinal("Origem")),
        Destino = reader.GetString(reader.GetOrdinal("Destino")),
        Variedade = reader.GetString(reader.GetOrdinal("Variedade")),
        Safra = reader.GetString(reader.GetOrdinal("Safra")),
        Transportadora = reader.GetString(reader.GetOrdinal("Transportadora")),
        Comprador = reader.GetString(reader.GetOrdinal("Comprador")),
        Vendedor = reader.GetString(reader.GetOrdinal("Vendedor")),
        ValorPagoProdutor = reader.GetDecimal(reader.GetOrdinal("ValorPagoProdutor")),
        PedidoNota = reader.GetString(reader.GetOrdinal("PedidoNota")),
        Contato = reader.GetString(reader.GetOrdinal("Contato")),
        Telefone = reader.GetString(reader.GetOrdinal("Telefone")),
        Status = reader.GetString(reader.GetOrdinal("Status")),
        Observacoes = reader.GetString(reader.GetOrdinal("Observacoes")),
        CreatedAt = DateTime.Parse(reader.GetString(reader.GetOrdinal("CreatedAt")))
    };

    /// <summary>
    /// Variedade is not read, so an item loaded here carries the model's own default for it.
    /// </summary>
    private static RomaneioItem ReadItem(SqliteDataReader reader) => new()
    {
        Id = reader.GetInt32(reader.GetOrdinal("Id")),
        RomaneioId = reader.GetInt32(reader.GetOrdinal("RomaneioId")),
        Lote = reader.GetString(reader.GetOrdinal("Lote")),
        Produtor = reader.GetString(reader.GetOrdinal("Produtor")),
        Classificacao = reader.GetString(reader.GetOrdinal("Classificacao")),
        TipoEmbalagem = reader.GetString(reader.GetOrdinal("TipoEmbalagem")),
        Quantidade = reader.GetDecimal(reader.GetOrdinal("Quantidade")),
        PesoUnitarioKg = reader.GetDecimal(reader.GetOrdinal("PesoUnitarioKg")),
        ValorQuantidade = reader.GetDecimal(reader.GetOrdinal("ValorQuantidade")),
        Observacoes = reader.GetString(reader.GetOrdinal("Observacoes"))
    };

    /// <summary>
    /// Reads no SenhaHash, so the SistemaUsuario objects built here never carry it, including the
    /// one ValidateUsuarioAsync returns.
    /// </summary>
    private static SistemaUsuario ReadUsuario(SqliteDataReader reader) => new()
    {
        Id = reader.GetInt32(reader.GetOrdinal("Id")),
        Usuario = reader.GetString(reader.GetOrdinal("Usuario")),
        Nome = reader.GetString(reader.GetOrdinal("Nome")),
        Perfil = reader.GetString(reader.GetOrdinal("Perfil")),
        Ativo = reader.GetInt32(reader.GetOrdinal("Ativo")) == 1,
        CriadoEm = DateTime.Parse(reader.GetString(reader.GetOrdinal("CriadoEm")))
    };

    /// <summary>
    /// FundoRuralPercentual uses the null-tolerant GetDecimal, so a null in that later-added column
    /// reads as 0.
    /// </summary>
    private static Produtor ReadProdutor(SqliteDataReader reader) => new()
    {
        Id = reader.GetInt32(reader.GetOrdinal("Id")),
        Nome = reader.GetString(reader.GetOrdinal("Nome")),
        Documento = reader.GetString(reader.GetOrdinal("Documento")),
        Telefone = reader.GetString(reader.GetOrdinal("Telefone")),
        Cidade = reader.GetString(reader.GetOrdinal("Cidade")),
        Credito = reader.GetDecimal(reader.GetOrdinal("Credito")),
        FundoRuralPercentual = GetDecimal(reader, "FundoRuralPercentual"),
        Observacoes = reader.GetString(reader.GetOrdinal("Observacoes")),
        Ativo = reader.GetInt32(reader.GetOrdinal("Ativo")) == 1,
        CriadoEm = DateTime.Parse(reader.GetString(reader.GetOrdinal("CriadoEm")))
    };

    private static Cliente ReadCliente(SqliteDataReader reader) => new()
    {
        Id = reader.GetInt32(reader.GetOrdinal("Id")),
        Nome = reader.GetString(reader.GetOrdinal("Nome")),
        Documento = reader.GetString(reader.GetOrdinal("Documento")),
        Telefone = reader.GetString(reader.GetOrdinal("Telefone")),
        Cidade = reader.GetString(reader.GetOrdinal("Cidade")),
        Observacoes = reader.GetString(reader.GetOrdinal("Observacoes")),
        Ativo = reader.GetInt32(reader.GetOrdinal("Ativo")) == 1,
        CriadoEm = DateTime.Parse(reader.GetString(reader.GetOrdinal("CriadoEm")))
    };

    private static Motorista ReadMotorista(SqliteDataReader reader) => new()
    {
        Id = reader.GetInt32(reader.GetOrdinal("Id")),
        Nome = reader.GetString(reader.GetOrdinal("Nome")),
        Documento = reader.GetString(reader.GetOrdinal("Documento")),
        Cnh = reader.GetString(reader.GetOrdinal("Cnh")),
        Categoria = reader.GetString(reader.GetOrdinal("Categoria")),
        Telefone = reader.GetString(reader.GetOrdinal("Telefone")),
        Cep = reader.GetString(reader.GetOrdinal("Cep")),
        Cidade = reader.GetString(reader.GetOrdinal("Cidade")),
        Observacoes = reader.GetString(reader.GetOrdinal("Observacoes")),
        Ativo = reader.GetInt32(reader.GetOrdinal("Ativo")) == 1,
        CriadoEm = DateTime.Parse(reader.GetString(reader.GetOrdinal("CriadoEm")))
    };

    private static Veiculo ReadVeiculo(SqliteDataReader reader) => new()
    {
        Id = reader.GetInt32(reader.GetOrdinal("Id")),
        Placa = reader.GetString(reader.GetOrdinal("Placa")),
        Modelo = reader.GetString(reader.GetOrdinal("Modelo")),
        FreteiroNome = reader.GetString(reader.GetOrdinal("FreteiroNome")),
        FreteiroDocumento = reader.GetString(reader.GetOrdinal("FreteiroDocumento")),
        FreteiroTelefone = reader.GetString(reader.GetOrdinal("FreteiroTelefone")),
        FreteiroCidade = reader.GetString(reader.GetOrdinal("FreteiroCidade")),
        FreteiroPix = reader.GetString(reader.GetOrdinal("FreteiroPix")),
        FreteiroBanco = reader.GetString(reader.GetOrdinal("FreteiroBanco")),
        Observacoes = reader.GetString(reader.GetOrdinal("Observacoes")),
        Ativo = reader.GetInt32(reader.GetOrdinal("Ativo")) == 1,
        CriadoEm = DateTime.Parse(reader.GetString(reader.GetOrdinal("CriadoEm")))
    };

    /// <summary>
    /// Dates go through the tolerant GetDateOnly. A blank DataVencimento or DataEfetiva becomes
    /// null, and a blank Data becomes today.
    /// </summary>
    private static FluxoCaixaLancamento ReadFluxoCaixaLancamento(SqliteDataReader reader) => new()
    {
        Id = reader.GetInt32(reader.GetOrdinal("Id")),
        Data = GetDateOnly(reader, "Data") ?? DateOnly.FromDateTime(DateTime.Today),
        Tipo = reader.GetString(reader.GetOrdinal("Tipo")),
        Categoria = reader.GetString(reader.GetOrdinal("Categoria")),
        Pessoa = reader.GetString(reader.GetOrdinal("Pessoa")),
        Descricao = reader.GetString(reader.GetOrdinal("Descricao")),
        Valor = GetDecimal(reader, "Valor"),
        DataVencimento = GetDateOnly(reader, "DataVencimento"),
        DataEfetiva = GetDateOnly(reader, "DataEfetiva"),
        FormaPagamento = reader.GetString(reader.GetOrdinal("FormaPagamento")),
        Status = reader.GetString(reader.GetOrdinal("Status")),
        Carga = reader.GetString(reader.GetOrdinal("Carga")),
        ValorBruto = GetDecimal(reader, "ValorBruto"),
        Descontos = GetDecimal(reader, "Descontos"),
        ValorLiquido = GetDecimal(reader, "ValorLiquido"),
        Observacoes = reader.GetString(reader.GetOrdinal("Observacoes")),
        Origem = reader.GetString(reader.GetOrdinal("Origem")),
        ReferenciaId = reader.GetInt32(reader.GetOrdinal("ReferenciaId")),
        ReferenciaExibicao = reader.GetString(reader.GetOrdinal("ReferenciaExibicao")),
        CriadoEm = DateTime.Parse(reader.GetString(reader.GetOrdinal("CriadoEm")))
    };

    /// <summary>
    /// Numbers go through GetDecimal, so nulls in columns added later read as 0.
    /// </summary>
    private static ProdutoRecebido ReadProdutoRecebido(SqliteDataReader reader) => new()
    {
        Id = reader.GetInt32(reader.GetOrdinal("Id")),
        DataRecebimento = GetDateOnly(reader, "DataRecebimento") ?? DateOnly.FromDateTime(DateTime.Today),
        Produtor = reader.GetString(reader.GetOrdinal("Produtor")),
        Lote = reader.GetString(reader.GetOrdinal("Lote")),
        TipoUnidade = reader.GetString(reader.GetOrdinal("TipoUnidade")),
        Quantidade = GetDecimal(reader, "Quantidade"),
        PesoUnitarioKg = GetDecimal(reader, "PesoUnitarioKg"),
        Motorista = reader.GetString(reader.GetOrdinal("Motorista")),
        Veiculo = reader.GetString(reader.GetOrdinal("Veiculo")),
        ValorFreteRoca = GetDecimal(reader, "ValorFreteRoca"),
        ValorSacaProdutor = GetDecimal(reader, "ValorSacaProdutor"),
        QuantidadeKg = GetDecimal(reader, "QuantidadeKg"),
        SaldoKg = GetDecimal(reader, "SaldoKg"),
        MediaSacasPorBag = GetDecimal(reader, "MediaSacasPorBag"),
        BagsLavados = GetDecimal(reader, "BagsLavados"),
        SacosProduzidos = GetDecimal(reader, "SacosProduzidos"),
        CriadoEm = DateTime.Parse(reader.GetString(reader.GetOrdinal("CriadoEm")))
    };

    /// <summary>
    /// Null, DBNull and blank text give null. The value is tried first as a date, then as a date
    /// and time, so a stored timestamp still yields its date part. Text that fits neither gives
    /// null.
    /// </summary>
    private static DateOnly? GetDateOnly(SqliteDataReader reader, string columnName)
    {
        var value = reader.GetValue(reader.GetOrdinal(columnName));
        if (value is null or DBNull)
        {
            return null;
        }

        var text = Convert.ToString(value);
        if (string.IsNullOrWhiteSpace(text))
        {
            return null;
        }

        return DateOnly.TryParse(text, out var date)
            ? date
            : DateTime.TryParse(text, out var dateTime)
                ? DateOnly.FromDateTime(dateTime)
                : null;
    }

    /// <summary>
    /// Null and DBNull give 0. Otherwise the SQLite integer or real value is converted to decimal.
    /// </summary>
    private static decimal GetDecimal(SqliteDataReader reader, string columnName)
    {
        var value = reader.GetValue(reader.GetOrdinal(columnName));
        if (value is null or DBNull)
        {
            return 0;
        }

        return Convert.ToDecimal(value);
    }

    /// <summary>
    /// Data was written as yyyy-MM-dd by AddRetiradaPrestacaoAsync and is parsed strictly here, so
    /// a bad stored value throws.
    /// </summary>
    private static RetiradaPrestacao ReadRetiradaPrestacao(SqliteDataReader reader) => new()
    {
        Id = reader.GetInt32(reader.GetOrdinal("Id")),
        Data = DateOnly.Parse(reader.GetString(reader.GetOrdinal("Data"))),
        Tipo = reader.GetString(reader.GetOrdinal("Tipo")),
        Nome = reader.GetString(reader.GetOrdinal("Nome")),
        Valor = reader.GetDecimal(reader.GetOrdinal("Valor")),
        Observacoes = reader.GetString(reader.GetOrdinal("Observacoes")),
        CriadoEm = DateTime.Parse(reader.GetString(reader.GetOrdinal("CriadoEm")))
    };
}
