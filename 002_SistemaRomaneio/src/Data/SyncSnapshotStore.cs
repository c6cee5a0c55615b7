/*
 * Keeps every received sync payload as a new row in a SyncSnapshots table. The table lives in
 * MySQL when a "SyncMySql" connection string is configured, and otherwise in a SQLite file under
 * the content root's Data folder. The connection string is read once and never changes, so
 * InitializeAsync and SaveSnapshotAsync always use the same backend. InitializeAsync creates the
 * table, and saving needs that table to exist. Saving stores the full payload with three metadata
 * strings taken from it and a UTC receive time, then returns the new row id.
 */
using System.Text;
using System.Text.Json;
using Microsoft.Data.Sqlite;
using MySqlConnector;

namespace SistemaRomaneio.Data;

public sealed class SyncSnapshotStore
{
        private readonly string _dbPath;
        private readonly string _mySqlConnectionString;

        public SyncSnapshotStore(IWebHostEnvironment environment, IConfiguration configuration)
        {
                var dataDirectory = Path.Combine(environment.ContentRootPath, "Data");
                // The folder must exist before SQLite can create the database file in it. Nothing
                // happens if it already exists.
                Directory.CreateDirectory(dataDirectory);
                _dbPath = Path.Combine(dataDirectory, "sync-online.db");
                // A missing connection string becomes empty, which makes UseMySql false and
                // selects SQLite.
                _mySqlConnectionString = configuration.GetConnectionString("SyncMySql") ?? "";
        }

        public async Task InitializeAsync()
        {
                if (UseMySql)
                {
                        await InitializeMySqlAsync();
                        return;
                }

                // Each call opens and disposes its own connection, so no connection is shared
                // between calls.
                await using var connection = new SqliteConnection($"Data Source={_dbPath}");
                await connection.OpenAsync();

                await using var command = connection.CreateCommand();
                // IF NOT EXISTS makes repeated startup calls harmless, but an existing table with
                // other columns is left as it is.
                command.CommandText = """
CREATE TABLE IF NOT EXISTS SyncSnapshots (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    RecebidoEm TEXT NOT NULL,
    Maquina TEXT NOT NULL DEFAULT '',
    Usuario TEXT NOT NULL DEFAULT '',
    BancoLocal TEXT NOT NULL DEFAULT '',
    PayloadJson TEXT NOT NULL
);
""";
                await command.ExecuteNonQueryAsync();
        }

        public async Task<int> SaveSnapshotAsync(string payloadJson)
        {
                if (UseMySql)
                {
                        return await SaveSnapshotMySqlAsync(payloadJson);
                }

                // Metadata is read before any connection opens. Malformed JSON is still stored,
                // with empty metadata columns.
                var metadata = SyncPayloadMetadata.FromJson(payloadJson);

                await using var connection = new SqliteConnection($"Data Source={_dbPath}");
                await connection.OpenAsync();

                await using var command = connection.CreateCommand();
                // The insert and the id query run as one batch on one connection, so
                // last_insert_rowid returns this insert's row.
                command.CommandText = """
INSERT INTO SyncSnapshots (RecebidoEm, Maquina, Usuario, BancoLocal, PayloadJson)
VALUES ($recebidoEm, $maquina, $usuario, $bancoLocal, $payloadJson);
SELECT last_insert_rowid();
""";
                // The "O" format of a UTC time gives ISO 8601 text ending in Z, which sorts
                // chronologically as a string.
                command.Parameters.AddWithValue("$recebidoEm", DateTime.UtcNow.ToString("O"));
                command.Parameters.AddWithValue("$maquina", metadata.Maquina);
                command.Parameters.AddWithValue("$usuario", metadata.Usuario);
                command.Parameters.AddWithValue("$bancoLocal", metadata.BancoLocal);
                command.Parameters.AddWithValue("$payloadJson", payloadJson);

                // The INSERT returns no rows, so the scalar is the id from the SELECT. An id above
                // int.MaxValue would make Convert throw.
                return Convert.ToInt32(await command.ExecuteScalarAsync());
        }

        /// <summary>
        /// A connection string of only whitespace counts as not configured.
        /// </summary>
        private bool UseMySql => !string.IsNullOrWhiteSpace(_mySqlConnectionString);

        private async Task InitializeMySqlAsync()
        {
                await using var connection = new MySqlConnection(_mySqlConnectionString);
                await connection.OpenAsync();

                await using var command = connection.CreateCommand();
                // LONGTEXT holds payloads larger than TEXT's 64 KB limit, and utf8mb4 stores any
                // Unicode character.
                command.CommandText = """
CREATE TABLE IF NOT EXISTS SyncSnapshots (
    Id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    RecebidoEm VARCHAR(40) NOT NULL,
    Maquina VARCHAR(120) NOT NULL DEFAULT '',
    Usuario VARCHAR(120) NOT NULL DEFAULT '',
    BancoLocal VARCHAR(500) NOT NULL DEFAULT '',
    PayloadJson LONGTEXT NOT NULL
) CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci;
""";
                await command.ExecuteNonQueryAsync();
        }

        private async Task<int> SaveSnapshotMySqlAsync(string payloadJson)
        {
                var metadata = SyncPayloadMetadata.FromJson(payloadJson);

                await using var connection = new MySqlConnection(_mySqlConnectionString);
                await connection.OpenAsync();

                await using var command = connection.CreateCommand();
                // LAST_INSERT_ID is scoped to the connection, so other clients inserting at the
                // same time do not affect the result.
                command.CommandText = """
INSERT INTO SyncSnapshots (RecebidoEm, Maquina, Usuario, BancoLocal, PayloadJson)
VALUES (@recebidoEm, @maquina, @usuario, @bancoLocal, @payloadJson);
SELECT LAST_INSERT_ID();
""";
                command.Parameters.AddWithValue("@recebidoEm", DateTime.UtcNow.ToString("O"));
                command.Parameters.AddWithValue("@maquina", metadata.Maquina);
                command.Parameters.AddWithValue("@usuario", metadata.Usuario);
                command.Parameters.AddWithValue("@bancoLocal", metadata.BancoLocal);
                command.Parameters.AddWithValue("@payloadJson", payloadJson);

                return Convert.ToInt32(await command.ExecuteScalarAsync());
        }

        private sealed record SyncPayloadMetadata(string Maquina, string Usuario, string BancoLocal)
        {
                public static SyncPayloadMetadata FromJson(string json)
                {
                        try
                        {
                                // Invalid JSON throws here. A root that is not an object, such as
                                // "[1,2]", throws in TryGetProperty. Both cases end in the catch
                                // below.
                                using var document = JsonDocument.Parse(json);
                                var root = document.RootElement;
                                return new SyncPayloadMetadata(
                                        ReadString(root, "maquina"),
                                        ReadString(root, "usuario"),
                                        ReadString(root, "bancoLocal"));
                        }
                        catch
                        {
                                // Every failure gives three empty strings, so a bad payload never
                                // stops the save.
                                return new SyncPayloadMetadata("", "", "");
                        }
                }

                private static string ReadString(JsonElement root, string name)
                {
                        // Names match case-sensitively. A missing property or a non-string value,
                        // such as a number or null, gives an empty string.
                        return root.TryGetProperty(name, out var value) && value.ValueKind == JsonValueKind.String
                                ? value.GetString() ?? ""
                                : "";
                }
        }
}
