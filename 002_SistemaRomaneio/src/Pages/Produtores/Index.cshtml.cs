/*
 * Lists producers and handles two form posts: one creates a producer and one switches a producer
 * between active and inactive. A GET request and a failed create both reload the list with
 * GetProdutoresAsync(false) before rendering. A successful post stores its message in TempData and
 * redirects, so the message lasts through the next request.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using SistemaRomaneio.Data;
using SistemaRomaneio.Models;

namespace SistemaRomaneio.Pages.Produtores;

public class IndexModel : PageModel
{
    private readonly RomaneioDatabase _database;

    public IndexModel(RomaneioDatabase database)
    {
        _database = database;
        // Start empty so the page can render before any handler fills them.
        Produtores = new List<Produtor>();
        Input = new Produtor();
    }

    public List<Produtor> Produtores { get; set; }

    [BindProperty(SupportsGet = true)]
    public string? ReturnUrl { get; set; }

    [BindProperty]
    public Produtor Input { get; set; }

    [TempData]
    public string? Mensagem { get; set; }

    public async Task OnGetAsync()
    {
        Produtores = await _database.GetProdutoresAsync(false);
    }

    public async Task<IActionResult> OnPostCreateAsync()
    {
        if (!ModelState.IsValid)
        {
            Produtores = await _database.GetProdutoresAsync(false);
            return Page();
        }

        var (sucesso, mensagem) = await _database.AddProdutorAsync(Input);
        if (!sucesso)
        {
            // The error is tied to the name field, and the list is reloaded because it is not kept
            // between requests.
            ModelState.AddModelError("Input.Nome", mensagem);
            Produtores = await _database.GetProdutoresAsync(false);
            return Page();
        }

        Mensagem = mensagem;
        // ReturnUrl is followed only when it is a local URL; otherwise the handler redirects back
        // to this page.
        if (!string.IsNullOrWhiteSpace(ReturnUrl) && Url.IsLocalUrl(ReturnUrl))
        {
            return LocalRedirect(ReturnUrl);
        }

        return RedirectToPage();
    }

    public async Task<IActionResult> OnPostToggleAsync(int id, bool ativo)
    {
        await _database.SetProdutorAtivoAsync(id, ativo);
        Mensagem = ativo ? "Produtor ativado." : "Produtor desativado.";
        return RedirectToPage();
    }
}
