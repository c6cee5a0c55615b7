using System.Globalization;
using Microsoft.AspNetCore.Authentication.Cookies;
using Microsoft.AspNetCore.Localization;
using SistemaRomaneio.Data;
using SistemaRomaneio.Services;

var builder = WebApplication.CreateBuilder(args);

builder.Services.AddSingleton<RomaneioDatabase>();
builder.Services.AddSingleton<SyncSnapshotStore>();

// The name claim carries Usuarios.Nome (sellers are matched by it) and the role claim Perfil.
builder.Services.AddAuthentication(CookieAuthenticationDefaults.AuthenticationScheme)
    .AddCookie(options =>
    {
        options.LoginPath = "/Login";
        options.AccessDeniedPath = "/Login";
    });

builder.Services.AddRazorPages(options =>
    {
        options.Conventions.AuthorizeFolder("/");
        options.Conventions.AllowAnonymousToPage("/Login");
    })
    // Required fields carry [Required]; a string that a form leaves blank or does not post is optional.
    .AddMvcOptions(options => options.SuppressImplicitRequiredAttributeForNonNullableReferenceTypes = true);

var app = builder.Build();

await app.Services.GetRequiredService<RomaneioDatabase>().InitializeAsync();
await app.Services.GetRequiredService<SyncSnapshotStore>().InitializeAsync();

// pt-BR for every request: "C" shows R$ and "25,50" binds as 25.50.
var culture = new CultureInfo("pt-BR");
app.UseRequestLocalization(new RequestLocalizationOptions
{
    DefaultRequestCulture = new RequestCulture(culture),
    SupportedCultures = [culture],
    SupportedUICultures = [culture]
});

app.UseStaticFiles();
app.UseRouting();
app.UseAuthentication();
app.UseAuthorization();

app.MapRazorPages();
app.MapSyncApi();

app.Run();

public partial class Program;
