using System.Net;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Mvc.Testing;
using Xunit;

namespace SistemaRomaneio.Tests;

/// <summary>
/// The site in-process, on its own temporary content root: the romaneio database
/// (ConnectionStrings:RomaneioDb) and the SQLite sync store live in {ContentRoot}/Data, so no test
/// touches the source tree's Data folder. The master user is MasterUsuario/MasterSenha of
/// WebTestHost.
/// </summary>
public class RomaneioWebFactory : WebApplicationFactory<Program>
{
    public RomaneioWebFactory()
    {
        ContentRoot = Path.Combine(Path.GetTempPath(), $"SistemaRomaneioTests_{Guid.NewGuid():N}");
        Directory.CreateDirectory(ContentRoot);
        DatabasePath = Path.Combine(ContentRoot, "Data", "romaneio.db");
        Settings = new Dictionary<string, string?>
        {
            ["ConnectionStrings:RomaneioDb"] = DatabasePath,
            ["ConnectionStrings:SyncMySql"] = "",
            ["Sync:ApiToken"] = "",
            ["MasterUser:Usuario"] = WebTestHost.MasterUsuario,
            ["MasterUser:Nome"] = WebTestHost.MasterNome,
            ["MasterUser:Senha"] = WebTestHost.MasterSenha
        };
    }

    /// <summary>
    /// The site's settings; change them before the first request, e.g.
    /// new RomaneioWebFactory { Settings = { ["Sync:ApiToken"] = "segredo" } }.
    /// </summary>
    public Dictionary<string, string?> Settings { get; }

    public string ContentRoot { get; }

    public string DatabasePath { get; }

    /// <summary>
    /// A client that keeps cookies and does not follow redirects, so tests see the 302s.
    /// </summary>
    public HttpClient CreateBrowser() =>
        CreateClient(new WebApplicationFactoryClientOptions { AllowAutoRedirect = false });

    protected override void ConfigureWebHost(IWebHostBuilder builder)
    {
        builder.UseContentRoot(ContentRoot);
        foreach (var setting in Settings)
        {
            builder.UseSetting(setting.Key, setting.Value);
        }
    }

    protected override void Dispose(bool disposing)
    {
        base.Dispose(disposing);
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools();
        try
        {
            Directory.Delete(ContentRoot, recursive: true);
        }
        catch (IOException)
        {
        }
    }
}

public static class WebTestHost
{
    public const string MasterUsuario = "master";
    public const string MasterNome = "Master Teste";
    public const string MasterSenha = "senha-master-teste";

    private static readonly Regex TokenPattern = new(
        "name=\"__RequestVerificationToken\"[^>]*value=\"([^\"]+)\"",
        RegexOptions.Compiled);

    /// <summary>
    /// The antiforgery token of the first form on the page at path (a GET with the client's
    /// cookies, which also sets the antiforgery cookie).
    /// </summary>
    public static async Task<string> GetAntiforgeryTokenAsync(HttpClient client, string path)
    {
        var response = await client.GetAsync(path);
        Assert.Equal(HttpStatusCode.OK, response.StatusCode);
        var html = await response.Content.ReadAsStringAsync();
        var match = TokenPattern.Match(html);
        Assert.True(match.Success, $"No antiforgery token on {path}.");
        return WebUtility.HtmlDecode(match.Groups[1].Value);
    }

    /// <summary>
    /// Posts the fields as a form to url (which may carry "?handler=..."), with the antiforgery
    /// token read from tokenPage (default: url without its query).
    /// </summary>
    public static async Task<HttpResponseMessage> PostFormAsync(
        HttpClient client,
        string url,
        IEnumerable<KeyValuePair<string, string>> fields,
        string? tokenPage = null)
    {
        var token = await GetAntiforgeryTokenAsync(client, tokenPage ?? url.Split('?')[0]);
        var form = new List<KeyValuePair<string, string>>(fields)
        {
            new("__RequestVerificationToken", token)
        };
        return await client.PostAsync(url, new FormUrlEncodedContent(form));
    }

    /// <summary>
    /// Logs the client in through /Login; returns the response (a redirect on success).
    /// </summary>
    public static Task<HttpResponseMessage> LoginAsync(HttpClient client, string usuario, string senha) =>
        PostFormAsync(client, "/Login", new Dictionary<string, string>
        {
            ["Input.Usuario"] = usuario,
            ["Input.Senha"] = senha
        });

    /// <summary>
    /// Logs the client in as the factory's master user and asserts it worked.
    /// </summary>
    public static async Task LoginAsMasterAsync(HttpClient client)
    {
        var response = await LoginAsync(client, MasterUsuario, MasterSenha);
        Assert.Equal(HttpStatusCode.Redirect, response.StatusCode);
    }
}
