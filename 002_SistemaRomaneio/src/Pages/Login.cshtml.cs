/*
 * Signs a user in with an authentication cookie: the form's credentials are checked against the
 * database, a found user becomes name-identifier, name and role claims, and the browser is then
 * sent to a local return address or the home page. The logout handler clears the cookie and
 * returns to this page.
 */
using System.ComponentModel.DataAnnotations;
using System.Security.Claims;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Authentication.Cookies;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using SistemaRomaneio.Data;

namespace SistemaRomaneio.Pages;

public class LoginModel : PageModel
{
    private readonly RomaneioDatabase _database;

    public LoginModel(RomaneioDatabase database)
    {
        _database = database;
        Input = new LoginInput();
    }

    [BindProperty]
    public LoginInput Input { get; set; }

    [BindProperty(SupportsGet = true)]
    public string? ReturnUrl { get; set; }

    public void OnGet()
    {
    }

    public async Task<IActionResult> OnPostAsync()
    {
        // The [Required] rules on LoginInput stop a blank user or password here, before the
        // database is asked.
        if (!ModelState.IsValid)
        {
            return Page();
        }

        // Only the user name is trimmed; the password goes on exactly as typed. Null covers both
        // an unknown user and a wrong password, so both get one message.
        var usuario = await _database.ValidateUsuarioAsync(Input.Usuario.Trim(), Input.Senha);
        if (usuario is null)
        {
            ModelState.AddModelError(string.Empty, "Usuario ou senha invalidos.");
            return Page();
        }

        // Sellers are matched by Usuarios.Nome, so the name claim carries Nome; the role is Perfil.
        var claims = new List<Claim>
        {
            new(ClaimTypes.NameIdentifier, usuario.Usuario),
            new(ClaimTypes.Name, usuario.Nome),
            new(ClaimTypes.Role, usuario.Perfil ?? "Vendedor")
        };
        var identity = new ClaimsIdentity(claims, CookieAuthenticationDefaults.AuthenticationScheme);
        await HttpContext.SignInAsync(CookieAuthenticationDefaults.AuthenticationScheme, new ClaimsPrincipal(identity));

        // An absolute address to another host fails IsLocalUrl and lands on /Index instead.
        if (!string.IsNullOrWhiteSpace(ReturnUrl) && Url.IsLocalUrl(ReturnUrl))
        {
            return LocalRedirect(ReturnUrl);
        }

        return RedirectToPage("/Index");
    }

    /// <summary>
    /// Runs from a form post with handler=Logout on this page.
    /// </summary>
    public async Task<IActionResult> OnPostLogoutAsync()
    {
        await HttpContext.SignOutAsync(CookieAuthenticationDefaults.AuthenticationScheme);
        return RedirectToPage("/Login");
    }

    public class LoginInput
    {
        [Required(ErrorMessage = "Informe o usuario.")]
        [Display(Name = "Usuario")]
        public string Usuario { get; set; } = string.Empty;

        [Required(ErrorMessage = "Informe a senha.")]
        [DataType(DataType.Password)]
        public string Senha { get; set; } = string.Empty;
    }
}
