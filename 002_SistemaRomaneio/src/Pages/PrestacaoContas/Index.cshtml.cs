/*
 * Backs a page that lists settlement summaries and withdrawals and lets the user add or delete
 * withdrawals. GET fills four lists from the database. The create handler reloads those lists
 * first, checks the entered name against active producers or known sellers, and then saves. The
 * delete handler removes a withdrawal by id without loading anything. Both handlers put a message
 * in TempData and redirect, so the next GET shows that message.
 */
using Microsoft.AspNetCore.Mvc.RazorPages;
using Microsoft.AspNetCore.Mvc;
using SistemaRomaneio.Data;
using SistemaRomaneio.Models;

namespace SistemaRomaneio.Pages.PrestacaoContas;

public class IndexModel : PageModel
{
    private readonly RomaneioDatabase _database;

    public IndexModel(RomaneioDatabase database)
    {
        _database = database;
        Resumos = new List<PrestacaoContaResumo>();
        Retiradas = new List<RetiradaPrestacao>();
        Produtores = new List<Produtor>();
        Vendedores = new List<string>();
        Input = new RetiradaPrestacao();
    }

    public List<PrestacaoContaResumo> Resumos { get; set; }

    public List<RetiradaPrestacao> Retiradas { get; set; }

    public List<Produtor> Produtores { get; set; }

    public List<string> Vendedores { get; set; }

    [BindProperty]
    public RetiradaPrestacao Input { get; set; }

    [TempData]
    public string? Mensagem { get; set; }

    /// <summary>
    /// These totals are summed over Resumos, so they stay zero until LoadAsync fills it, and an
    /// empty list gives 0.
    /// </summary>
    public decimal TotalGerado => Resumos.Sum(item => item.ValorGerado);

    public decimal TotalRetirado => Resumos.Sum(item => item.ValorRetirado);

    public decimal SaldoTotal => Resumos.Sum(item => item.Saldo);

    public async Task OnGetAsync()
    {
        await LoadAsync();
    }

    public async Task<IActionResult> OnPostCreateAsync()
    {
        // Loading comes before validation so the name can be checked and so the lists are filled
        // again when Page() is returned with errors.
        await LoadAsync();

        // The name is trimmed and compared case-insensitively, so " ana " matches "Ana". Types
        // other than these two skip the name check.
        if (Input.Tipo == "Produtor" && !Produtores.Any(item =>
                item.Nome.Equals(Input.Nome?.Trim(), StringComparison.OrdinalIgnoreCase)))
        {
            ModelState.AddModelError("Input.Nome", "Selecione um produtor cadastrado.");
        }

        if (Input.Tipo == "Vendedor" && !Vendedores.Any(item =>
                item.Equals(Input.Nome?.Trim(), StringComparison.OrdinalIgnoreCase)))
        {
            ModelState.AddModelError("Input.Nome", "Selecione um vendedor existente nos romaneios.");
        }

        if (!ModelState.IsValid)
        {
            return Page();
        }

        await _database.AddRetiradaPrestacaoAsync(Input);
        Mensagem = "Retirada cadastrada com sucesso.";
        // Redirecting after the post keeps a browser refresh from repeating the insert, and
        // Mensagem survives the redirect through TempData.
        return RedirectToPage();
    }

    public async Task<IActionResult> OnPostDeleteAsync(int id)
    {
        await _database.DeleteRetiradaPrestacaoAsync(id);
        Mensagem = "Retirada excluida.";
        return RedirectToPage();
    }

    private async Task LoadAsync()
    {
        Resumos = await _database.GetPrestacaoContaResumoAsync();
        Retiradas = await _database.GetRetiradasPrestacaoAsync();
        // Only active producers load here, so an inactive producer's name fails the create check.
        Produtores = await _database.GetProdutoresAsync(onlyActive: true);
        Vendedores = await _database.GetVendedoresAsync();
    }
}
