/*
 * Razor page, open only to the Master role, that lists the accounts returned by
 * GetVendedoresUsuariosAsync, creates new accounts and switches an account's active flag. A GET
 * only loads that list. The create handler checks the annotations on UsuarioInput and that both
 * passwords match, then passes the new account and its password to AddUsuarioAsync. The list is
 * not posted back, so each branch that shows the form again reloads it first. A successful change
 * puts a message in TempData and redirects, so the message appears on the next page.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using SistemaRomaneio.Data;
using SistemaRomaneio.Models;

namespace SistemaRomaneio.Pages.Usuarios
{
    [Authorize(Roles = "Master")]
    public class IndexModel : PageModel
    {
        private readonly RomaneioDatabase _database;

        public IndexModel(RomaneioDatabase database)
        {
            _database = database;
            // Starts with an empty list and a blank input, so the view never gets null before a
            // handler fills them.
            Vendedores = new List<SistemaUsuario>();
            Input = new UsuarioInput();
        }

        public List<SistemaUsuario> Vendedores { get; set; }

        /// <summary>
        /// Also bound on GET, so a return address in the query string can be carried into the
        /// create post.
        /// </summary>
        [BindProperty(SupportsGet = true)]
        public string? ReturnUrl { get; set; }

        [BindProperty]
        public UsuarioInput Input { get; set; }

        [TempData]
        public string? Mensagem { get; set; }

        public async Task OnGetAsync()
        {
            Vendedores = await _database.GetVendedoresUsuariosAsync();
        }

        public async Task<IActionResult> OnPostCreateAsync()
        {
            if (!ModelState.IsValid)
            {
                Vendedores = await _database.GetVendedoresUsuariosAsync();
                return Page();
            }

            // String != compares ordinally, so passwords that differ only in case do not match.
            if (Input.Senha != Input.ConfirmarSenha)
            {
                ModelState.AddModelError("Input.ConfirmarSenha", "A confirmacao da senha nao confere.");
                Vendedores = await _database.GetVendedoresUsuariosAsync();
                return Page();
            }

            var resultado = await _database.AddUsuarioAsync(new SistemaUsuario
            {
                Usuario = Input.Usuario,
                Nome = Input.Nome,
                Perfil = string.IsNullOrWhiteSpace(Input.Perfil) ? "Vendedor" : Input.Perfil,
                Ativo = true
            }, Input.Senha);

            // Success false means the account was refused. Message then explains why under the
            // login field.
            if (!resultado.Success)
            {
                ModelState.AddModelError("Input.Usuario", resultado.Message);
                Vendedores = await _database.GetVendedoresUsuariosAsync();
                return Page();
            }

            Mensagem = resultado.Message;

            // Only a local URL is followed. Otherwise the redirect goes to this page's GET, which
            // reloads the list.
            if (!string.IsNullOrWhiteSpace(ReturnUrl) && Url.IsLocalUrl(ReturnUrl))
            {
                return LocalRedirect(ReturnUrl);
            }

            return RedirectToPage();
        }

        public async Task<IActionResult> OnPostToggleAsync(int id, bool ativo)
        {
            // No ModelState check here. Both id and ativo come straight from the posted form.
            await _database.SetUsuarioAtivoAsync(id, ativo);
            Mensagem = ativo ? "Vendedor ativado." : "Vendedor desativado.";
            return RedirectToPage();
        }

        public class UsuarioInput
        {
            [Required(ErrorMessage = "Informe o login.")]
            [Display(Name = "Login")]
            public string Usuario { get; set; } = string.Empty;

            [Required(ErrorMessage = "Informe o nome do vendedor.")]
            [Display(Name = "Nome do vendedor")]
            public string Nome { get; set; } = string.Empty;

            [Required(ErrorMessage = "Informe a senha.")]
            [MinLength(6, ErrorMessage = "A senha deve ter pelo menos 6 caracteres.")]
            [DataType(DataType.Password)]
            public string Senha { get; set; } = string.Empty;

            [Required(ErrorMessage = "Confirme a senha.")]
            [Display(Name = "Confirmar senha")]
            [DataType(DataType.Password)]
            public string ConfirmarSenha { get; set; } = string.Empty;

            /// <summary>
            /// Has no validation attribute. A blank or whitespace value becomes "Vendedor" in the
            /// create handler.
            /// </summary>
            public string Perfil { get; set; } = "Vendedor";
        }
    }
}
