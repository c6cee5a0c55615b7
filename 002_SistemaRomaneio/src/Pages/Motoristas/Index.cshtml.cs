/*
 * Lists active drivers, adds new ones and switches their active flag, all through
 * RomaneioDatabase. GET loads only active drivers. A failed create re-renders the page with the
 * database's message on the name field. A successful create stores that message in TempData, then
 * redirects to ReturnUrl if it is local, or else back to this page.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using SistemaRomaneio.Data;
using SistemaRomaneio.Models;

namespace SistemaRomaneio.Pages.Motoristas;

public class IndexModel : PageModel
{
    private readonly RomaneioDatabase _database;

    public IndexModel(RomaneioDatabase database)
    {
        _database = database;
        Motoristas = [];
        Input = new Motorista();
    }

    public List<Motorista> Motoristas { get; set; }

    [BindProperty(SupportsGet = true)]
    public string? ReturnUrl { get; set; }

    [BindProperty]
    public Motorista Input { get; set; }

    [TempData]
    public string? Mensagem { get; set; }

    public async Task OnGetAsync()
    {
        Motoristas = await _database.GetMotoristasAsync(onlyActive: true);
    }

    public async Task<IActionResult> OnPostCreateAsync()
    {
        if (!ModelState.IsValid)
        {
            // Motoristas is not posted back, so it must be reloaded before re-rendering or the
            // list would show empty.
            Motoristas = await _database.GetMotoristasAsync(onlyActive: true);
            return Page();
        }

        var (sucesso, detalhe) = await _database.AddMotoristaAsync(Input);
        if (!sucesso)
        {
            ModelState.AddModelError("Input.Nome", detalhe);
            Motoristas = await _database.GetMotoristasAsync(onlyActive: true);
            return Page();
        }

        Mensagem = detalhe;
        if (!string.IsNullOrWhiteSpace(ReturnUrl) && Url.IsLocalUrl(ReturnUrl))
        {
            return LocalRedirect(ReturnUrl);
        }

        return RedirectToPage();
    }

    public async Task<IActionResult> OnPostToggleAsync(int id, bool ativo)
    {
        await _database.SetMotoristaAtivoAsync(id, ativo);
        Mensagem = ativo ? "Motorista ativado." : "Motorista desativado.";
        // ReturnUrl is passed as a route value so it stays in the query string for a later create.
        return RedirectToPage(new { ReturnUrl });
    }
}
