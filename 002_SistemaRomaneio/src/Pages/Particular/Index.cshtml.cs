/*
 * Backs a page for entering a "particular" sale with item rows, next to a list of saved ones. GET
 * builds a blank form with today's date, a due date 30 days ahead, "Boleto" as payment and six
 * empty item rows, then loads active clients, producers and drivers plus the summary list. POST
 * takes the seller from the signed-in user, requires at least one valid item, and on error pads
 * the rows, reloads the lists and shows the page again. On success it saves and redirects back to
 * GET.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using SistemaRomaneio.Data;
using SistemaRomaneio.Models;

namespace SistemaRomaneio.Pages.Particular;

public class IndexModel : PageModel
{
    private readonly RomaneioDatabase _database;

    /// <summary>
    /// Non-null defaults let the page render even if a handler never calls LoadAsync.
    /// </summary>
    public IndexModel(RomaneioDatabase database)
    {
        _database = database;
        Input = NewParticular();
        Particulares = new List<ParticularResumo>();
        Clientes = new List<Cliente>();
        Produtores = new List<Produtor>();
        Motoristas = new List<Motorista>();
    }

    [BindProperty] public ParticularOnline Input { get; set; }
    public List<ParticularResumo> Particulares { get; set; }
    public List<Cliente> Clientes { get; set; }
    public List<Produtor> Produtores { get; set; }
    public List<Motorista> Motoristas { get; set; }

    public static readonly string[] Variedades = { "AGATA", "MARKIES", "ASTERIX", "YACON", "MONALISA", "PANDA", "CAMILA" };
    public static readonly string[] Classificacoes = { "ESPECIAL", "PRIMEIRA X", "PRIMEIRINHA", "SEGUNDA X", "SEGUNDINHA", "DIVERSA", "FLORAO" };
    public static readonly string[] TiposSacaria = { "SC-20", "SC-25", "SC-40", "SC-50", "KG", "GRANEL" };

    public async Task OnGetAsync()
    {
        Input = NewParticular();
        await LoadAsync();
    }

    public async Task<IActionResult> OnPostAsync()
    {
        // Overrides any posted seller value; an anonymous user gives an empty string.
        Input.Vendedor = User.Identity?.Name ?? string.Empty;
        Input.Itens ??= new List<ParticularOnlineItem>();

        if (!Input.Itens.Any(item => item.IsValid)) ModelState.AddModelError(string.Empty, "Informe pelo menos um item completo do particular.");
        if (!ModelState.IsValid)
        {
            // The lists are not posted back, so they must be reloaded before the page is shown
            // again.
            EnsureItemRows(Input);
            await LoadAsync();
            return Page();
        }

        await _database.SaveParticularOnlineAsync(Input);
        // Redirecting after the save keeps a browser refresh from posting the form again.
        return RedirectToPage();
    }

    private async Task LoadAsync()
    {
        Clientes = await _database.GetClientesAsync(onlyActive: true);
        Produtores = await _database.GetProdutoresAsync(onlyActive: true);
        Motoristas = await _database.GetMotoristasAsync(onlyActive: true);
        Particulares = await _database.GetParticularesResumoAsync();
    }

    private static ParticularOnline NewParticular()
    {
        var particular = new ParticularOnline
        {
            Data = DateOnly.FromDateTime(DateTime.Today),
            Vencimento = DateOnly.FromDateTime(DateTime.Today.AddDays(30)),
            FormaPagamento = "Boleto"
        };
        EnsureItemRows(particular);
        return particular;
    }

    /// <summary>
    /// Only adds rows up to six: two posted rows become six, while eight stay eight. Expects Itens
    /// to be non-null.
    /// </summary>
    private static void EnsureItemRows(ParticularOnline particular)
    {
        while (particular.Itens.Count < 6) particular.Itens.Add(new ParticularOnlineItem());
    }
}
