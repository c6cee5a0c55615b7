/*
 * Home page model: on GET it fills Romaneios, which starts as an empty list, with what the
 * database service's GetRomaneiosAsync returns.
 */
using Microsoft.AspNetCore.Mvc.RazorPages;
using SistemaRomaneio.Data;
using SistemaRomaneio.Models;

namespace SistemaRomaneio.Pages;

public class IndexModel : PageModel
{
    private readonly RomaneioDatabase _database;

    public IndexModel(RomaneioDatabase database)
    {
        _database = database;
        Romaneios = new List<Romaneio>();
    }

    public List<Romaneio> Romaneios { get; set; }

    public async Task OnGetAsync()
    {
        Romaneios = await _database.GetRomaneiosAsync();
    }
}
