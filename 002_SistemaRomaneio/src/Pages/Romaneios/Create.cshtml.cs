/*
 * Razor page model that creates a new romaneio. GET fills the producer, client and seller lists
 * for the form. POST reloads those lists, checks the bound producer and seller names against them,
 * and either shows the form again with errors or saves the record and redirects to its Details
 * page.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using SistemaRomaneio.Models;
using SistemaRomaneio.Data;

namespace SistemaRomaneio.Pages.Romaneios
{
    public class CreateModel : PageModel
    {
        private readonly RomaneioDatabase _database;

        /// <summary>
        /// Every property gets a non-null default, so the view can render even before the lists are
        /// loaded.
        /// </summary>
        public CreateModel(RomaneioDatabase database)
        {
            _database = database;

            Romaneio = new Romaneio();
            Produtores = new List<Produtor>();
            Clientes = new List<Cliente>();
            Vendedores = new List<string>();
        }

        [BindProperty]
        public Romaneio Romaneio { get; set; }

        public List<Produtor> Produtores { get; set; }
        public List<Cliente> Clientes { get; set; }
        public List<string> Vendedores { get; set; }

        public async Task OnGetAsync()
        {
            await LoadCadastrosAsync();
        }

        public async Task<IActionResult> OnPostAsync()
        {
            // The lists are not posted back with the form, so they are reloaded here; both the
            // name checks and a redisplay of the page depend on them.
            await LoadCadastrosAsync();

            // Names match after trimming and without regard to case, so " joao " matches a stored
            // "Joao". A null producer trims to null, matches no entry, and adds the error.
            if (!Produtores.Any(item => item.Nome.Equals(Romaneio.Produtor?.Trim(), StringComparison.OrdinalIgnoreCase)))
                ModelState.AddModelError("Romaneio.Produtor", "Selecione um produtor cadastrado.");

            if (!Vendedores.Any(item => item.Equals(Romaneio.Vendedor?.Trim(), StringComparison.OrdinalIgnoreCase)))
                ModelState.AddModelError("Romaneio.Vendedor", "Selecione um vendedor cadastrado.");

            if (!ModelState.IsValid)
                return Page();

            // The id returned by the insert becomes the route value for the Details page.
            var id = await _database.AddRomaneioAsync(Romaneio);

            return RedirectToPage("/Romaneios/Details", new { id });
        }

        private async Task LoadCadastrosAsync()
        {
            Produtores = await _database.GetProdutoresAsync(onlyActive: false);
            Clientes = await _database.GetClientesAsync(onlyActive: false);
            Vendedores = await _database.GetVendedoresAsync();
        }
    }
}
