using System.Text;
using SistemaRomaneio.Data;

namespace SistemaRomaneio.Services;

/// <summary>
/// The endpoints that the desktop's SyncClient calls. Each answers a plain text that the desktop
/// shows as it is, errors included ("Servidor respondeu 401: ...").
/// </summary>
public static class SyncApi
{
    /// <summary>
    /// A blank Sync:ApiToken accepts every request; otherwise the request must carry
    /// "Authorization: Bearer {token}".
    /// </summary>
    public static void MapSyncApi(this WebApplication app)
    {
        var token = app.Configuration["Sync:ApiToken"]?.Trim() ?? string.Empty;

        app.MapGet("/api/sync/ping", (HttpRequest request) =>
            IsAuthorized(request, token)
                ? Results.Text("API de sincronizacao on-line.", "text/plain", Encoding.UTF8)
                : Unauthorized());

        app.MapPost("/api/sync/push", async (HttpRequest request, SyncSnapshotStore store) =>
        {
            if (!IsAuthorized(request, token))
            {
                return Unauthorized();
            }

            // The body is handed on as sent; SyncSnapshotStore reads maquina, usuario and
            // bancoLocal from it.
            using var reader = new StreamReader(request.Body, Encoding.UTF8);
            var payloadJson = await reader.ReadToEndAsync();
            var id = await store.SaveSnapshotAsync(payloadJson);
            return Results.Text($"Sincronizacao recebida. Snapshot {id} salvo.", "text/plain", Encoding.UTF8);
        });
    }

    private static bool IsAuthorized(HttpRequest request, string token)
    {
        if (string.IsNullOrEmpty(token))
        {
            return true;
        }

        var header = request.Headers.Authorization.ToString();
        return header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase)
            && string.Equals(header["Bearer ".Length..].Trim(), token, StringComparison.Ordinal);
    }

    private static IResult Unauthorized() =>
        Results.Text("Token de sincronizacao invalido ou ausente.", "text/plain", Encoding.UTF8, StatusCodes.Status401Unauthorized);
}
