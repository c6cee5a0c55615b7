/*
 * Integration tests that drive the site through the factory's browser client: anonymous redirects,
 * master login, the home list, the money totals on a romaneio's details page, adding and deleting
 * an item with pt-BR numbers, and the status and delete handlers. Data is seeded straight into the
 * RomaneioDatabase singleton the host uses, and the results of each post are read back from it.
 * The class shares one factory, so each test works on the romaneio it created itself.
 */
using System.Net;
using Microsoft.Extensions.DependencyInjection;
using SistemaRomaneio.Data;
using SistemaRomaneio.Models;
using Xunit;

namespace SistemaRomaneio.Tests;

/// <summary>
/// The class fixture gives every test here the same host and database, so no test can expect an
/// empty store.
/// </summary>
public class LoginAndRomaneioTests : IClassFixture<RomaneioWebFactory>
{
    private readonly RomaneioWebFactory _factory;

    public LoginAndRomaneioTests(RomaneioWebFactory factory)
    {
        _factory = factory;
    }

    [Fact]
    public async Task Master_LogsIn_AndSeesTheHomePage()
    {
        var client = _factory.CreateBrowser();

        // With no cookie, every page under the authorized root folder answers with a redirect to
        // /Login.
        var anonymous = await client.GetAsync("/Index");
        Assert.Equal(HttpStatusCode.Redirect, anonymous.StatusCode);
        Assert.Equal("/Login", anonymous.Headers.Location!.AbsolutePath);

        await WebTestHost.LoginAsMasterAsync(client);
        var home = await client.GetAsync("/Index");

        Assert.Equal(HttpStatusCode.OK, home.StatusCode);
        var html = await home.Content.ReadAsStringAsync();
        Assert.Contains(WebTestHost.MasterNome, html);
        Assert.Contains("href=\"/Romaneios/Create\"", html);
    }

    [Fact]
    public async Task Login_WithWrongPassword_StaysOnTheLoginPage()
    {
        var client = _factory.CreateBrowser();

        // A failed login answers 200 with the form again and sets no cookie, which the later
        // /Index redirect confirms.
        var response = await WebTestHost.LoginAsync(client, WebTestHost.MasterUsuario, "senha-errada");

        Assert.Equal(HttpStatusCode.OK, response.StatusCode);
        Assert.Contains("Usuario ou senha invalidos.", await response.Content.ReadAsStringAsync());
        Assert.Equal(HttpStatusCode.Redirect, (await client.GetAsync("/Index")).StatusCode);

        // With no master password in the settings, no master is made with a password of its own.
        using var semSenha = new RomaneioWebFactory();
        semSenha.Settings.Remove("MasterUser:Senha");
        var semMaster = await WebTestHost.LoginAsync(semSenha.CreateBrowser(), WebTestHost.MasterUsuario, "CHANGE_ME_MASTER_PASSWORD");
        // OK rather than Redirect means the form came back, so this password did not sign anyone
        // in.
        Assert.Equal(HttpStatusCode.OK, semMaster.StatusCode);
    }

    [Fact]
    public async Task HomePage_ListsARomaneio_AndItsDetailsShowTheTotals()
    {
        // 10 sacks at 25.50 with a producer rate of 20 per sack give 255.00 in total, 200.00 to
        // the producer and 55.00 to the seller.
        var id = await AddRomaneioAsync(valorPagoProdutor: 20m, quantidade: 10m, valorQuantidade: 25.50m);
        var client = _factory.CreateBrowser();
        await WebTestHost.LoginAsMasterAsync(client);

        var home = await client.GetStringAsync("/Index");
        Assert.Contains($"href=\"/Romaneios/Details/{id}\"", home);

        var details = await client.GetAsync($"/Romaneios/Details/{id}");
        Assert.Equal(HttpStatusCode.OK, details.StatusCode);
        // pt-BR currency text puts a no-break space after R$, hence the Replace before each match.
        var html = await details.Content.ReadAsStringAsync();
        // Valor total 10 x 25,50; pago ao produtor 20 x 10; vendedor the difference (pt-BR money).
        Assert.Contains("R$ 255,00", html.Replace('\u00a0', ' '));
        Assert.Contains("R$ 200,00", html.Replace('\u00a0', ' '));
        Assert.Contains("R$ 55,00", html.Replace('\u00a0', ' '));
        // The helper sets no Numero, so the heading is compared with the number stored for the
        // romaneio.
        Assert.Contains($"<h1>{(await Database.GetRomaneioAsync(id))!.Numero}</h1>", html);
    }

    [Fact]
    public async Task Details_AddsAnItemWithACommaValue_AndDeletesIt()
    {
        // A quantity of zero makes the helper skip the item, leaving an empty romaneio.
        var id = await AddRomaneioAsync(valorPagoProdutor: 0m, quantidade: 0m, valorQuantidade: 0m);
        var client = _factory.CreateBrowser();
        await WebTestHost.LoginAsMasterAsync(client);

        // The add-item form posts no NovoStatus; "25,50" is the pt-BR way of writing 25.50. The
        // number input posts "12.75" with the __Invariant field the page renders beside it.
        var added = await WebTestHost.PostFormAsync(client, $"/Romaneios/Details/{id}?handler=AddItem", new Dictionary<string, string>
        {
            ["NovoItem.Lote"] = "L1",
            ["NovoItem.Produtor"] = "",
            ["NovoItem.Classificacao"] = "Especial",
            ["NovoItem.TipoEmbalagem"] = "Saco 50 kg",
            ["NovoItem.Quantidade"] = "12.75",
            ["__Invariant"] = "NovoItem.Quantidade",
            ["NovoItem.PesoUnitarioKg"] = "50",
            ["NovoItem.ValorQuantidade"] = "25,50",
            ["NovoItem.Observacoes"] = ""
        });

        // A redirect is how the handler signals the item was saved.
        Assert.Equal(HttpStatusCode.Redirect, added.StatusCode);
        var item = Assert.Single((await Database.GetRomaneioAsync(id))!.Itens);
        Assert.Equal(25.50m, item.ValorQuantidade);
        Assert.Equal(12.75m, item.Quantidade);
        // The row was posted with a blank producer and is expected back with the romaneio's
        // producer.
        Assert.Equal("Produtor Teste", item.Produtor);

        var deleted = await WebTestHost.PostFormAsync(client, $"/Romaneios/Details/{id}?handler=DeleteItem&itemId={item.Id}", [],
            $"/Romaneios/Details/{id}");
        Assert.Equal(HttpStatusCode.Redirect, deleted.StatusCode);
        Assert.Empty((await Database.GetRomaneioAsync(id))!.Itens);
    }

    [Fact]
    public async Task Details_ChangesTheStatus_RefusesAnUnknownOne_AndDeletesTheRomaneio()
    {
        var id = await AddRomaneioAsync(valorPagoProdutor: 0m, quantidade: 0m, valorQuantidade: 0m);
        var client = _factory.CreateBrowser();
        await WebTestHost.LoginAsMasterAsync(client);
        var url = $"/Romaneios/Details/{id}";

        var changed = await WebTestHost.PostFormAsync(client, url + "?handler=UpdateStatus",
            new Dictionary<string, string> { ["NovoStatus"] = "Entregue" });
        Assert.Equal(HttpStatusCode.Redirect, changed.StatusCode);
        Assert.Equal("Entregue", (await Database.GetRomaneioAsync(id))!.Status);

        // The lowercase spelling is refused, so status names are matched case by case, and the
        // page is shown again with 200.
        var refused = await WebTestHost.PostFormAsync(client, url + "?handler=UpdateStatus",
            new Dictionary<string, string> { ["NovoStatus"] = "entregue" }, url);
        Assert.Equal(HttpStatusCode.OK, refused.StatusCode);
        Assert.Contains("Selecione um status valido.", await refused.Content.ReadAsStringAsync());

        var deleted = await WebTestHost.PostFormAsync(client, url + "?handler=DeleteRomaneio", [], url);
        Assert.Equal(HttpStatusCode.Redirect, deleted.StatusCode);
        // After a romaneio is deleted, the handler sends the browser to the site root.
        Assert.Equal("/", deleted.Headers.Location!.OriginalString);
        Assert.Null(await Database.GetRomaneioAsync(id));
    }

    /// <summary>
    /// Resolved from the factory's services on each use; it is registered as a singleton, so this
    /// is the instance the pages write to.
    /// </summary>
    private RomaneioDatabase Database => _factory.Services.GetRequiredService<RomaneioDatabase>();

    /// <summary>
    /// Registers the producer, then a romaneio naming that producer, and adds one 50 kg item only
    /// when quantidade is positive; returns the new romaneio's id.
    /// </summary>
    private async Task<int> AddRomaneioAsync(decimal valorPagoProdutor, decimal quantidade, decimal valorQuantidade)
    {
        await Database.AddProdutorAsync(new Produtor { Nome = "Produtor Teste" });
        var id = await Database.AddRomaneioAsync(new Romaneio
        {
            Produtor = "Produtor Teste",
            Comprador = "Comprador Teste",
            ValorPagoProdutor = valorPagoProdutor
        });
        if (quantidade > 0)
        {
            await Database.AddItemAsync(new RomaneioItem
            {
                RomaneioId = id,
                Produtor = "Produtor Teste",
                Quantidade = quantidade,
                PesoUnitarioKg = 50m,
                ValorQuantidade = valorQuantidade
            });
        }

        return id;
    }
}
