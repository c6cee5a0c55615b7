/*
 * Razor page model for one romaneio. GET shows the record. Named POST handlers change its status,
 * add an item, delete an item or delete the whole record. Each handler receives the record id from
 * the route, and on success it redirects back to this page rather than rendering. When validation
 * fails, the handler reloads the record and the producer list itself, because this page does not
 * bind them.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using SistemaRomaneio.Models;
using SistemaRomaneio.Data;

namespace SistemaRomaneio.Pages.Romaneios
{
    public class DetailsModel : PageModel
    {
        /// <summary>
        /// The only status values the update handler accepts. The Contains check uses default
        /// string equality, so a value must match one of these exactly, including case.
        /// </summary>
        public static readonly string[] StatusOptions =
        {
            "Aberto",
            "Carregado",
            "Entregue",
            "Conferido",
            "Fechado",
            "Cancelado"
        };

        private readonly RomaneioDatabase _database;

        public DetailsModel(RomaneioDatabase database)
        {
            _database = database;

            Romaneio = new Romaneio();
            Produtores = new List<Produtor>();
            NovoItem = new RomaneioItem();
            NovoStatus = string.Empty;
        }

        public Romaneio Romaneio { get; set; }
        public List<Produtor> Produtores { get; set; }

        [BindProperty]
        public RomaneioItem NovoItem { get; set; }

        [BindProperty]
        public string NovoStatus { get; set; }

        /// <summary>
        /// Returns 404 for an unknown id. Otherwise it prefills the new-item form with the record's
        /// id and producer, and preselects the current status.
        /// </summary>
        public async Task<IActionResult> OnGetAsync(int id)
        {
            var romaneio = await _database.GetRomaneioAsync(id);

            if (romaneio == null)
                return NotFound();

            Romaneio = romaneio;
            Produtores = await _database.GetProdutoresAsync(onlyActive: false);
            NovoItem.RomaneioId = id;
            NovoItem.Produtor = romaneio.Produtor;
            NovoStatus = romaneio.Status;

            return Page();
        }

        public async Task<IActionResult> OnPostUpdateStatusAsync(int id)
        {
            // On an invalid status the page is rebuilt for redisplay. A record that no longer
            // exists becomes an empty Romaneio here instead of a 404.
            if (!StatusOptions.Contains(NovoStatus))
            {
                ModelState.AddModelError("NovoStatus", "Selecione um status valido.");
                Romaneio = await _database.GetRomaneioAsync(id) ?? new Romaneio();
                Produtores = await _database.GetProdutoresAsync(onlyActive: false);
                NovoItem.RomaneioId = id;
                NovoItem.Produtor = Romaneio.Produtor;

                return Page();
            }

            await _database.UpdateRomaneioStatusAsync(id, NovoStatus);

            return RedirectToPage(new { id });
        }

        public async Task<IActionResult> OnPostAddItemAsync(int id)
        {
            Produtores = await _database.GetProdutoresAsync(onlyActive: false);
            NovoItem.RomaneioId = id;

            // A blank producer falls back to the record's own producer. If the record is missing,
            // the producer becomes an empty string, which then fails the check below.
            if (string.IsNullOrWhiteSpace(NovoItem.Produtor))
            {
                var romaneio = await _database.GetRomaneioAsync(id);
                NovoItem.Produtor = romaneio?.Produtor ?? string.Empty;
            }

            // Uses the same trimmed, case-insensitive name match as the create page.
            if (!Produtores.Any(item => item.Nome.Equals(NovoItem.Produtor?.Trim(), StringComparison.OrdinalIgnoreCase)))
                ModelState.AddModelError("NovoItem.Produtor", "Selecione um produtor cadastrado.");

            if (!ModelState.IsValid)
            {
                Romaneio = await _database.GetRomaneioAsync(id) ?? new Romaneio();
                return Page();
            }

            await _database.AddItemAsync(NovoItem);

            return RedirectToPage(new { id });
        }

        /// <summary>
        /// The item is deleted by itemId alone; the record id is used only for the redirect.
        /// </summary>
        public async Task<IActionResult> OnPostDeleteItemAsync(int id, int itemId)
        {
            await _database.DeleteItemAsync(itemId);

            return RedirectToPage(new { id });
        }

        public async Task<IActionResult> OnPostDeleteRomaneioAsync(int id)
        {
            await _database.DeleteRomaneioAsync(id);

            // The record is gone, so the redirect goes to the index page instead of back to this
            // one.
            return RedirectToPage("/Index");
        }
    }
}
