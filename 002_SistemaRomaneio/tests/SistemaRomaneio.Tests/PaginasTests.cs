/*
 * Integration tests that post each page's forms the way a browser fills them, with pt-BR numbers
 * such as "1,5" and dd/MM/yyyy dates. They check the redirect after a successful post, the
 * validation message beside the failing field, the flash message on the next GET, and what reached
 * the database. The tests share one factory and database, so each uses names of its own; the
 * cash-flow test builds a separate factory so its counts start from an empty store. Fields builds
 * ordered name and value lists, Item fills one row of the particular form, and Money evens out
 * currency spacing.
 */
using System.Net;
using System.Text.RegularExpressions;
using Microsoft.Extensions.DependencyInjection;
using SistemaRomaneio.Data;
using SistemaRomaneio.Models;
using Xunit;

namespace SistemaRomaneio.Tests;

/// <summary>
/// The site's pages, posted as their forms post them (pt-BR numbers and dates).
/// </summary>
public class PaginasTests : IClassFixture<RomaneioWebFactory>
{
    /// <summary>
    /// Today's date in the form the date inputs post, worked out once when the class is first used.
    /// </summary>
    private static readonly string Hoje = DateTime.Today.ToString("dd/MM/yyyy");
    private readonly RomaneioWebFactory _factory;

    public PaginasTests(RomaneioWebFactory factory)
    {
        _factory = factory;
    }

    private RomaneioDatabase Database => _factory.Services.GetRequiredService<RomaneioDatabase>();

    [Fact]
    public async Task Produtores_RegistersRefusesADuplicate_TogglesIt_AndReturnsToDetails()
    {
        var client = await MasterAsync();

        // "1,5" binds as 1.5 because every request runs in pt-BR.
        var criado = await WebTestHost.PostFormAsync(client, "/Produtores?handler=Create", Fields(
            "Input.Nome", "Produtor Pagina", "Input.Cidade", "Guarapuava", "Input.Credito", "0", "Input.FundoRuralPercentual", "1,5"));
        // A successful create redirects to the list, and the success message appears on the GET
        // that follows.
        Assert.Equal("/Produtores", criado.Headers.Location!.OriginalString);
        Assert.Contains("Produtor cadastrado com sucesso.", await client.GetStringAsync("/Produtores"));

        // The same name in lower case is refused, so the duplicate check ignores case; the message
        // sits in the span tied to Input.Nome.
        var duplicado = await WebTestHost.PostFormAsync(client, "/Produtores?handler=Create", Fields("Input.Nome", "produtor pagina"));
        Assert.Equal(HttpStatusCode.OK, duplicado.StatusCode);
        Assert.Matches("data-valmsg-for=\"Input.Nome\"[^>]*>Ja existe um produtor com este nome.<", await duplicado.Content.ReadAsStringAsync());

        var produtor = (await Database.GetProdutoresAsync()).Single(item => item.Nome == "Produtor Pagina");
        Assert.Equal(1.5m, produtor.FundoRuralPercentual);
        // Deactivating drops the producer from the active-only list, and the next toggle brings it
        // back.
        await WebTestHost.PostFormAsync(client, "/Produtores?handler=Toggle", Fields("id", produtor.Id.ToString(), "ativo", "false"));
        Assert.Contains("Produtor desativado.", await client.GetStringAsync("/Produtores"));
        Assert.DoesNotContain(await Database.GetProdutoresAsync(onlyActive: true), item => item.Id == produtor.Id);
        await WebTestHost.PostFormAsync(client, "/Produtores?handler=Toggle", Fields("id", produtor.Id.ToString(), "ativo", "true"));
        Assert.Contains(await Database.GetProdutoresAsync(onlyActive: true), item => item.Id == produtor.Id);

        // The "Cadastrar novo produtor" link of Details, and the ReturnUrl its form carries back.
        var id = await Database.AddRomaneioAsync(new Romaneio { Produtor = "Produtor Pagina" });
        var details = $"/Romaneios/Details/{id}";
        // The href is HTML-encoded in the page, so it is decoded before being requested.
        var link = Regex.Match(await client.GetStringAsync(details), "href=\"(/Produtores\\?returnUrl=[^\"]+)\"").Groups[1].Value;
        var pagina = await client.GetStringAsync(WebUtility.HtmlDecode(link));
        // The producer page carries the return address in a hidden ReturnUrl field, which is
        // posted back with the new producer.
        var returnUrl = Regex.Match(pagina, "name=\"ReturnUrl\" value=\"([^\"]*)\"").Groups[1].Value;
        var voltou = await WebTestHost.PostFormAsync(client, "/Produtores?handler=Create",
            Fields("ReturnUrl", returnUrl, "Input.Nome", "Produtor Retorno"), "/Produtores");
        // With a ReturnUrl, the create redirect goes back to the romaneio's details instead of the
        // producer list.
        Assert.Equal(details, voltou.Headers.Location!.OriginalString);
    }

    [Fact]
    public async Task Motoristas_RegistersADriver_AndDeactivatesIt()
    {
        var client = await MasterAsync();

        var criado = await WebTestHost.PostFormAsync(client, "/Motoristas?handler=Create",
            Fields("Input.Nome", "Motorista Pagina", "Input.Cnh", "123", "Input.Categoria", "E"));
        Assert.Equal("/Motoristas", criado.Headers.Location!.OriginalString);
        var lista = await client.GetStringAsync("/Motoristas");
        Assert.Contains("Motorista cadastrado com sucesso.", lista);
        Assert.Contains("<td>Motorista Pagina</td>", lista);

        var motorista = (await Database.GetMotoristasAsync()).Single(item => item.Nome == "Motorista Pagina");
        await WebTestHost.PostFormAsync(client, "/Motoristas?handler=Toggle",
            Fields("ReturnUrl", "", "id", motorista.Id.ToString(), "ativo", "false"));
        lista = await client.GetStringAsync("/Motoristas");
        Assert.Contains("Motorista desativado.", lista);
        // Once deactivated, the driver no longer appears as a table row.
        Assert.DoesNotContain("<td>Motorista Pagina</td>", lista);
    }

    [Fact]
    public async Task RomaneioCreate_RefusesUnregisteredNames_AndLandsOnDetails()
    {
        await Database.AddProdutorAsync(new Produtor { Nome = "Produtor Carga" });
        // The seller is a login account whose Nome is the name the romaneio form must match.
        await Database.AddUsuarioAsync(new SistemaUsuario { Usuario = "vend.carga", Nome = "Vendedor Carga" }, "senha-vendedor");
        var client = await MasterAsync();
        var campos = new Dictionary<string, string>
        {
            ["Romaneio.Numero"] = "",
            ["Romaneio.Data"] = Hoje,
            ["Romaneio.Produtor"] = "Produtor Fantasma",
            ["Romaneio.Comprador"] = "Comprador Carga",
            ["Romaneio.Vendedor"] = "Vendedor Fantasma",
            ["Romaneio.ValorPagoProdutor"] = "20,00",
            ["Romaneio.Status"] = "Aberto"
        };

        // Unknown producer and seller names keep the form on the page with 200 and a message under
        // each field.
        var recusado = await WebTestHost.PostFormAsync(client, "/Romaneios/Create", campos);
        Assert.Equal(HttpStatusCode.OK, recusado.StatusCode);
        var html = await recusado.Content.ReadAsStringAsync();
        Assert.Matches("data-valmsg-for=\"Romaneio.Produtor\"[^>]*>Selecione um produtor cadastrado.<", html);
        Assert.Matches("data-valmsg-for=\"Romaneio.Vendedor\"[^>]*>Selecione um vendedor cadastrado.<", html);

        campos["Romaneio.Produtor"] = "Produtor Carga";
        campos["Romaneio.Vendedor"] = "Vendedor Carga";
        var criado = await WebTestHost.PostFormAsync(client, "/Romaneios/Create", campos);
        Assert.Equal(HttpStatusCode.Redirect, criado.StatusCode);
        var details = await client.GetAsync(criado.Headers.Location);
        Assert.Equal(HttpStatusCode.OK, details.StatusCode);
        // Found by its buyer name, since other tests share this database.
        var romaneio = (await Database.GetRomaneiosAsync()).First(item => item.Comprador == "Comprador Carga");
        Assert.Equal($"/Romaneios/Details/{romaneio.Id}", criado.Headers.Location!.OriginalString);
        Assert.Equal(20m, romaneio.ValorPagoProdutor);
        Assert.Contains(romaneio.Numero, await details.Content.ReadAsStringAsync());
    }

    [Fact]
    public async Task Particular_SavesTwoItemsPastBlankRows_RefusesNoneComplete_AndBooksTheNetReceivable()
    {
        // A 1.5% producer, so the sale has a fundo rural discount to work out.
        await Database.AddProdutorAsync(new Produtor { Nome = "Produtor Fundo", FundoRuralPercentual = 1.5m });
        var client = await MasterAsync();
        var campos = Fields("Input.Data", Hoje, "Input.Cliente", "Cliente Particular", "Input.ValorFrete", "2,00",
            "Input.ValorNotaFiscal", "1000,00", "Input.FundoRuralFlag", "Com fundo rural", "Input.Vencimento", Hoje,
            "Input.FormaPagamento", "Boleto");
        // Six blank rows, as the empty form posts them; none is complete, so the sale is refused.
        for (var i = 0; i < 6; i++)
        {
            campos.AddRange(Fields($"Input.Itens[{i}].Produtor", "", $"Input.Itens[{i}].Variedade", "",
                $"Input.Itens[{i}].Classificacao", "", $"Input.Itens[{i}].TipoSacaria", "",
                $"Input.Itens[{i}].Quantidade", "0,00", $"Input.Itens[{i}].PesoUnitarioKg", "0,00", $"Input.Itens[{i}].ValorUnitario", "0,00"));
        }

        var recusado = await WebTestHost.PostFormAsync(client, "/Particular", campos);
        Assert.Equal(HttpStatusCode.OK, recusado.StatusCode);
        Assert.Contains("Informe pelo menos um item completo do particular.", await recusado.Content.ReadAsStringAsync());

        // A number box left empty in another row refuses the sale, with the message beside it.
        Item(campos, 0, "Produtor Fundo", "10", "60,00");
        // An empty Quantidade cannot bind to a decimal, so the form comes back with the binding
        // error beside that field.
        Item(campos, 1, "Produtor Outro", "", "30,00");
        var semQuantidade = await WebTestHost.PostFormAsync(client, "/Particular", campos);
        Assert.Equal(HttpStatusCode.OK, semQuantidade.StatusCode);
        Assert.Matches("data-valmsg-for=\"Input.Itens\\[1\\].Quantidade\"[^>]*>[^<]+<", await semQuantidade.Content.ReadAsStringAsync());

        // Rows 0 and 1 complete (600 of Produtor Fundo, 600 of another), rows 2-5 left blank.
        Item(campos, 1, "Produtor Outro", "20", "30,00");
        var salvo = await WebTestHost.PostFormAsync(client, "/Particular", campos);
        // A saved sale redirects back to /Particular, whose list then shows the client.
        Assert.Equal("/Particular", salvo.Headers.Location!.OriginalString);
        Assert.Contains("<td>Cliente Particular</td>", await client.GetStringAsync("/Particular"));

        // Fundo rural: 1,5% of the invoice share of Produtor Fundo (1000 x 600/1200) = 7,50.
        var acertos = Money(await client.GetStringAsync("/FluxoCaixa?aba=Acertos"));
        Assert.Contains(">R$ 1.200,00</td>", acertos);
        Assert.Contains(">R$ 7,50</td>", acertos);
        Assert.Contains(">R$ 1.192,50</td>", acertos);
    }

    [Fact]
    public async Task FluxoCaixa_ShowsEachIndicatorOnce_EachTab_AndFilesEachTypeOnItsTab()
    {
        // A factory of its own gives an empty database, so the three-entry count below holds
        // whatever the other tests saved.
        using var factory = new RomaneioWebFactory();
        var client = factory.CreateBrowser();
        await WebTestHost.LoginAsMasterAsync(client);
        string[] indicadores = ["Saldo atual", "Saldo vendedor", "Recebimentos pendentes", "Pagamentos pendentes", "Credito produtor", "Acertos pendentes"];

        var vazio = await client.GetStringAsync("/FluxoCaixa");
        // Each indicator header appears exactly once, even with no entries.
        Assert.All(indicadores, indicador => Assert.Single(Regex.Matches(vazio, $"<th>{indicador}</th>")));

        foreach (var (tipo, aba) in new[] { ("Recebimento", "Recebimentos"), ("Pagamento", "Pagamentos"), ("Credito", "Creditos") })
        {
            var lancado = await WebTestHost.PostFormAsync(client, "/FluxoCaixa?aba=Todos", Fields("Input.Tipo", tipo,
                "Input.Data", Hoje, "Input.Categoria", "Manual", "Input.Pessoa", "Pessoa", "Input.Descricao", $"Lancamento {tipo}",
                "Input.Valor", "100,50", "Input.DataVencimento", "", "Input.DataEfetiva", "", "Input.FormaPagamento", "Pix",
                "Input.Status", "Pendente", "Input.Carga", "", "Input.Observacoes", ""), "/FluxoCaixa");
            Assert.Equal($"/FluxoCaixa?aba={aba}", lancado.Headers.Location!.OriginalString);
            var html = Money(await client.GetStringAsync(lancado.Headers.Location.OriginalString));
            Assert.Contains($"<td>Lancamento {tipo}</td>", html);
            Assert.Contains(">R$ 100,50</td>", html);
        }

        var todos = await client.GetStringAsync("/FluxoCaixa?aba=Todos");
        Assert.All(indicadores, indicador => Assert.Single(Regex.Matches(todos, $"<th>{indicador}</th>")));
        Assert.Equal(3, Regex.Matches(todos, "<td>Lancamento ").Count);
        Assert.Equal(HttpStatusCode.OK, (await client.GetAsync("/FluxoCaixa?aba=Acertos")).StatusCode);
    }

    [Fact]
    public async Task PrestacaoContas_RecordsAndDeletesAWithdrawal_RefusingUnregisteredNames()
    {
        await Database.AddProdutorAsync(new Produtor { Nome = "Produtor Retirada" });
        var client = await MasterAsync();
        Assert.Equal(HttpStatusCode.OK, (await client.GetAsync("/PrestacaoContas")).StatusCode);

        // A producer withdrawal must name a registered producer, and a seller withdrawal a seller
        // already on some romaneio.
        foreach (var (tipo, erro) in new[] { ("Produtor", "Selecione um produtor cadastrado."), ("Vendedor", "Selecione um vendedor existente nos romaneios.") })
        {
            var recusado = await WebTestHost.PostFormAsync(client, "/PrestacaoContas?handler=Create",
                Fields("Input.Data", Hoje, "Input.Tipo", tipo, "Input.Nome", "Nome Fantasma", "Input.Valor", "50,00"));
            Assert.Equal(HttpStatusCode.OK, recusado.StatusCode);
            Assert.Matches($"data-valmsg-for=\"Input.Nome\"[^>]*>{erro}<", await recusado.Content.ReadAsStringAsync());
        }

        var salvo = await WebTestHost.PostFormAsync(client, "/PrestacaoContas?handler=Create", Fields("Input.Data", Hoje,
            "Input.Tipo", "Produtor", "Input.Nome", "Produtor Retirada", "Input.Valor", "50,00", "Input.Observacoes", "adiantamento"));
        Assert.Equal("/PrestacaoContas", salvo.Headers.Location!.OriginalString);
        var html = Money(await client.GetStringAsync("/PrestacaoContas"));
        Assert.Contains("Retirada cadastrada com sucesso.", html);
        // The withdrawal shows as a negative amount on the page.
        Assert.Contains(">-R$ 50,00</td>", html);

        var retirada = (await Database.GetRetiradasPrestacaoAsync()).Single(item => item.Nome == "Produtor Retirada");
        await WebTestHost.PostFormAsync(client, "/PrestacaoContas?handler=Delete", Fields("id", retirada.Id.ToString()));
        Assert.Contains("Retirada excluida.", await client.GetStringAsync("/PrestacaoContas"));
        // Holds only while no other test in this class records a withdrawal.
        Assert.Empty(await Database.GetRetiradasPrestacaoAsync());
    }

    [Fact]
    public async Task Usuarios_MasterCreatesAndTogglesASeller_RefusingAMismatchedPassword_AndASellerIsRefused()
    {
        var client = await MasterAsync();
        var campos = Fields("Input.Usuario", "vend.pagina", "Input.Nome", "Vendedor Pagina", "Input.Senha", "senha-123",
            "Input.ConfirmarSenha", "senha-124", "Input.Perfil", "Vendedor", "ReturnUrl", "");

        var recusado = await WebTestHost.PostFormAsync(client, "/Usuarios?handler=Create", campos);
        Assert.Equal(HttpStatusCode.OK, recusado.StatusCode);
        Assert.Matches("data-valmsg-for=\"Input.ConfirmarSenha\"[^>]*>A confirmacao da senha nao confere.<", await recusado.Content.ReadAsStringAsync());

        // Index 3 is the ConfirmarSenha pair in the order Fields kept, so this fixes only the
        // confirmation.
        campos[3] = new("Input.ConfirmarSenha", "senha-123");
        var criado = await WebTestHost.PostFormAsync(client, "/Usuarios?handler=Create", campos);
        Assert.Equal("/Usuarios", criado.Headers.Location!.OriginalString);
        Assert.Contains("Vendedor cadastrado com sucesso.", await client.GetStringAsync("/Usuarios"));

        var vendedor = (await Database.GetVendedoresUsuariosAsync()).Single(item => item.Usuario == "vend.pagina");
        await WebTestHost.PostFormAsync(client, "/Usuarios?handler=Toggle", Fields("id", vendedor.Id.ToString(), "ativo", "false"));
        Assert.Contains("Vendedor desativado.", await client.GetStringAsync("/Usuarios"));
        // An inactive seller is left out of the names GetVendedoresAsync returns.
        Assert.DoesNotContain("Vendedor Pagina", await Database.GetVendedoresAsync());
        await WebTestHost.PostFormAsync(client, "/Usuarios?handler=Toggle", Fields("id", vendedor.Id.ToString(), "ativo", "true"));
        Assert.Contains("Vendedor Pagina", await Database.GetVendedoresAsync());

        // A new client with no cookie, so it signs in as the seller alone.
        var seller = _factory.CreateBrowser();
        Assert.Equal(HttpStatusCode.Redirect, (await WebTestHost.LoginAsync(seller, "vend.pagina", "senha-123")).StatusCode);
        Assert.Equal(HttpStatusCode.OK, (await seller.GetAsync("/Produtores")).StatusCode);
        var negado = await seller.GetAsync("/Usuarios");
        // A signed-in user without the needed role is sent to the access-denied path, here /Login,
        // with the page kept in ReturnUrl.
        Assert.Equal(HttpStatusCode.Redirect, negado.StatusCode);
        Assert.Contains("/Login?ReturnUrl=%2FUsuarios", negado.Headers.Location!.OriginalString);
    }

    private async Task<HttpClient> MasterAsync()
    {
        var client = _factory.CreateBrowser();
        await WebTestHost.LoginAsMasterAsync(client);
        return client;
    }

    /// <summary>
    /// Takes names and values in turn; with an odd count the last chunk has one entry and par[1]
    /// throws. The list keeps order and duplicates, so posts can be built up and edited by index.
    /// </summary>
    private static List<KeyValuePair<string, string>> Fields(params string[] pares) =>
        pares.Chunk(2).Select(par => new KeyValuePair<string, string>(par[0], par[1])).ToList();

    /// <summary>
    /// Removing the row's fields first lets a row be filled again; the "]." in the prefix keeps row
    /// 1 from matching row 10.
    /// </summary>
    private static void Item(List<KeyValuePair<string, string>> campos, int linha, string produtor, string quantidade, string valor)
    {
        campos.RemoveAll(campo => campo.Key.StartsWith($"Input.Itens[{linha}]."));
        campos.AddRange(Fields($"Input.Itens[{linha}].Produtor", produtor, $"Input.Itens[{linha}].Variedade", "AGATA",
            $"Input.Itens[{linha}].Classificacao", "ESPECIAL", $"Input.Itens[{linha}].TipoSacaria", "SC-50",
            $"Input.Itens[{linha}].Quantidade", quantidade, $"Input.Itens[{linha}].PesoUnitarioKg", "50",
            $"Input.Itens[{linha}].ValorUnitario", valor));
    }

    /// <summary>
    /// pt-BR "C" puts a no-break space after R$.
    /// </summary>
    private static string Money(string html) => html.Replace('\u00a0', ' ');
}
