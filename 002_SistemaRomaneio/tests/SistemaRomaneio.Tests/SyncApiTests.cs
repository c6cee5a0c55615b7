/*
 * Tests the sync endpoints of the site, hosted in-process by RomaneioWebFactory, with a fresh
 * factory in each test so that settings and the temporary content root are never shared. Snapshots
 * are posted through PushAsync, the numeric id is taken from the answer text, and the stored row
 * is then read straight from the backing database to check its columns. One test sets
 * Sync:ApiToken and checks that only requests carrying that exact bearer token get through.
 * Another points ConnectionStrings:SyncMySql at a MariaDB server and checks that the row is stored
 * there.
 */
using System.Net;
using System.Net.Http.Headers;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using MySqlConnector;
using Xunit;

namespace SistemaRomaneio.Tests;

public class SyncApiTests
{
    /// <summary>
    /// The stored PayloadJson is compared with this exact text, so edits must keep it valid; the
    /// doubled backslashes in this raw literal are JSON escapes that decode to the single-backslash
    /// path expected in BancoLocal.
    /// </summary>
    private const string Payload = """{"versao":1,"maquina":"PC-CAIXA","usuario":"Ana","bancoLocal":"C:\\Romaneio\\romaneio.db","dados":{}}""";

    [Fact]
    public async Task Ping_AnswersAText()
    {
        using var factory = new RomaneioWebFactory();
        var response = await factory.CreateClient().GetAsync("/api/sync/ping");

        Assert.Equal(HttpStatusCode.OK, response.StatusCode);
        // Only a non-blank body is required; its wording is not checked.
        Assert.False(string.IsNullOrWhiteSpace(await response.Content.ReadAsStringAsync()));
    }

    [Fact]
    public async Task Push_StoresTheSnapshotWithItsMetadata()
    {
        using var factory = new RomaneioWebFactory();

        var id = await PushAsync(factory.CreateClient(), Payload);

        // The factory leaves SyncMySql empty, so the snapshot is expected in the SQLite file under
        // ContentRoot/Data, which is opened directly here.
        await using var connection = new SqliteConnection($"Data Source={Path.Combine(factory.ContentRoot, "Data", "sync-online.db")}");
        await connection.OpenAsync();
        await using var command = connection.CreateCommand();
        command.CommandText = "SELECT Maquina, Usuario, BancoLocal, PayloadJson FROM SyncSnapshots WHERE Id = $id;";
        command.Parameters.AddWithValue("$id", id);
        await using var reader = await command.ExecuteReaderAsync();
        Assert.True(await reader.ReadAsync());
        Assert.Equal("PC-CAIXA", reader.GetString(0));
        Assert.Equal("Ana", reader.GetString(1));
        Assert.Equal(@"C:\Romaneio\romaneio.db", reader.GetString(2));
        // The body must be stored exactly as it was sent.
        Assert.Equal(Payload, reader.GetString(3));
    }

    [Fact]
    public async Task WithATokenSet_ARequestWithoutThatBearerTokenIsRefused()
    {
        // The initializer writes into the dictionary built by the constructor, replacing the empty
        // token before the first request.
        using var factory = new RomaneioWebFactory { Settings = { ["Sync:ApiToken"] = "segredo" } };
        var client = factory.CreateClient();

        var noToken = await client.PostAsync("/api/sync/push", Json(Payload));
        // A request with no Authorization header must be refused, and the body must explain why.
        Assert.Equal(HttpStatusCode.Unauthorized, noToken.StatusCode);
        Assert.False(string.IsNullOrWhiteSpace(await noToken.Content.ReadAsStringAsync()));

        // Ping is guarded as well once a token is set, and a wrong token is refused.
        using var wrong = new HttpRequestMessage(HttpMethod.Get, "/api/sync/ping");
        wrong.Headers.Authorization = new AuthenticationHeaderValue("Bearer", "outro");
        Assert.Equal(HttpStatusCode.Unauthorized, (await client.SendAsync(wrong)).StatusCode);

        // The default header covers every later request, including the one in PushAsync, which
        // asserts 200.
        client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", "segredo");
        Assert.Equal(HttpStatusCode.OK, (await client.GetAsync("/api/sync/ping")).StatusCode);
        await PushAsync(client, Payload);
    }

    [Fact]
    public async Task Push_WithSyncMySqlSet_StoresTheSnapshotInMariaDb()
    {
        // This test needs a reachable server, either from SYNC_MYSQL_CONNECTION when it is
        // non-empty or from this local default.
        var connectionString = Environment.GetEnvironmentVariable("SYNC_MYSQL_CONNECTION") is { Length: > 0 } configured
            ? configured
            : "Server=localhost;Database=romaneio_sync;User ID=romaneio;Password=romaneio";
        // A unique machine name proves that the row found under the returned id came from this
        // run.
        var maquina = $"PC-{Guid.NewGuid():N}";
        var payload = Payload.Replace("PC-CAIXA", maquina);
        using var factory = new RomaneioWebFactory { Settings = { ["ConnectionStrings:SyncMySql"] = connectionString } };

        var id = await PushAsync(factory.CreateClient(), payload);

        await using var connection = new MySqlConnection(connectionString);
        await connection.OpenAsync();
        await using var command = connection.CreateCommand();
        command.CommandText = "SELECT Maquina, Usuario, BancoLocal, PayloadJson FROM SyncSnapshots WHERE Id = @id;";
        command.Parameters.AddWithValue("@id", id);
        await using var reader = await command.ExecuteReaderAsync();
        Assert.True(await reader.ReadAsync());
        Assert.Equal(maquina, reader.GetString(0));
        Assert.Equal("Ana", reader.GetString(1));
        Assert.Equal(@"C:\Romaneio\romaneio.db", reader.GetString(2));
        Assert.Equal(payload, reader.GetString(3));
    }

    /// <summary>
    /// Pushes the payload as the desktop does and returns the snapshot id that the answer names.
    /// </summary>
    private static async Task<int> PushAsync(HttpClient client, string payload)
    {
        var response = await client.PostAsync("/api/sync/push", Json(payload));
        var text = await response.Content.ReadAsStringAsync();
        Assert.Equal(HttpStatusCode.OK, response.StatusCode);
        // The first run of digits in the answer is taken as the id; for example, "Snapshot 42
        // gravado" gives 42.
        var idMatch = Regex.Match(text, @"\d+");
        // If this fails, the answer text is shown as the message.
        Assert.True(idMatch.Success, text);
        return int.Parse(idMatch.Value);
    }

    private static StringContent Json(string payload) => new(payload, Encoding.UTF8, "application/json");
}
