/*
 * Razor page for cash-flow entries: GET and POST both normalize the requested tab, then load a
 * dashboard summary and that tab's entries from RomaneioDatabase. A valid POST saves the bound
 * entry and redirects to the tab matching its type, so refreshing does not resubmit. An invalid
 * POST reloads the lists and redisplays the form.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using SistemaRomaneio.Data;
using SistemaRomaneio.Models;

namespace SistemaRomaneio.Pages.FluxoCaixa;

public class IndexModel : PageModel
{
    private readonly RomaneioDatabase _database;
    /// <summary>
    /// Whitelist of tab names; NormalizeAba maps any other value to "Recebimentos".
    /// </summary>
    private static readonly string[] AbasPermitidas = new[]
    {
        "Recebimentos",
        "Pagamentos",
        "Creditos",
        "Acertos",
        "Todos"
    };

    public IndexModel(RomaneioDatabase database)
    {
        _database = database;
        Input = new FluxoCaixaLancamento();
        Aba = "Recebimentos";
        Dashboard = new List<FluxoCaixaDashboardItem>();
        Lancamentos = new List<FluxoCaixaLancamento>();
    }

    [BindProperty]
    public FluxoCaixaLancamento Input { get; set; }

    public string Aba { get; set; }
    public List<FluxoCaixaDashboardItem> Dashboard { get; set; }
    public List<FluxoCaixaLancamento> Lancamentos { get; set; }

    public async Task OnGetAsync(string? aba = null)
    {
        Aba = NormalizeAba(aba);
        await LoadAsync();
    }

    public async Task<IActionResult> OnPostAsync(string? aba = null)
    {
        Aba = NormalizeAba(aba);

        if (Input.Tipo == "Credito")
        {
            // Credito entries always store this category, replacing whatever the form sent.
            Input.Categoria = "Credito produtor";
        }

        if (!ModelState.IsValid)
        {
            // The lists are empty on a POST, so they are reloaded before re-rendering.
            await LoadAsync();
            return Page();
        }

        await _database.AddFluxoCaixaLancamentoAsync(Input);

        // For example, Tipo "Saida" redirects to aba=Pagamentos, and any unrecognized type lands
        // on Recebimentos.
        var destino = Input.Tipo switch
        {
            "Pagamento" or "Saida" => "Pagamentos",
            "Credito" => "Creditos",
            _ => "Recebimentos"
        };

        return RedirectToPage(new { aba = destino });
    }

    private async Task LoadAsync()
    {
        Dashboard = await _database.GetFluxoCaixaDashboardAsync();
        Lancamentos = await _database.GetFluxoCaixaLancamentosAsync(Aba);
    }

    private static string NormalizeAba(string? aba)
    {
        if (string.IsNullOrWhiteSpace(aba))
        {
            return "Recebimentos";
        }

        // The case-insensitive match returns the canonical spelling, e.g. "creditos" becomes
        // "Creditos".
        return AbasPermitidas.FirstOrDefault(item => item.Equals(aba, StringComparison.OrdinalIgnoreCase))
            ?? "Recebimentos";
    }
}
