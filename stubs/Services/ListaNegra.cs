// Stand-in for the SAT blacklist REST API that 005's ListaNegraSAT calls (base address /listanegra/).
// POST login checks the Basic credentials and gives a token in the Authorization header, right after
// an Access-Control-Expose-Headers header that names it; GET taxpayers/query?taxpayerRFC= answers,
// for a valid token, the RFC's record as JSON, or 404 when the RFC is not on record. Records:
//   listanegra-usuarios.txt  one "usuario|contraseña" a line
//   listanegra-rfcs.txt      one "RFC|estatus|nombre|fecha SAT|fecha DOF" a line; the estatus
//                            "no localizado" gives notFound=true with the SAT date as notFoundDate
using System.Collections.Concurrent;
using System.Text;
using System.Text.Json;

static class ListaNegra
{
    static readonly ConcurrentDictionary<string, bool> Tokens = new ConcurrentDictionary<string, bool>();

    public static void Map(WebApplication app, string records)
    {
        app.MapPost("/listanegra/login", (HttpRequest request, HttpResponse response) =>
        {
            string credenciales = "";
            string auth = request.Headers.Authorization.ToString().Trim();
            if (auth.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase))
            {
                try { credenciales = Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6).Trim())); }
                catch (FormatException) { }
            }
            var usuarios = Path.Combine(records, "listanegra-usuarios.txt");
            int i = credenciales.IndexOf(':');
            if (i < 0 || !File.Exists(usuarios) || !File.ReadAllLines(usuarios).Contains(credenciales.Substring(0, i) + "|" + credenciales.Substring(i + 1)))
                return Results.Unauthorized();
            string token = "Bearer " + Guid.NewGuid().ToString("N");
            Tokens[token] = true;
            response.Headers["Access-Control-Expose-Headers"] = "Authorization";
            response.Headers["Authorization"] = token;
            return Results.Ok();
        });

        app.MapGet("/listanegra/taxpayers/query", (HttpRequest request, string taxpayerRFC) =>
        {
            if (!Tokens.ContainsKey(request.Headers.Authorization.ToString().Trim()))
                return Results.Unauthorized();
            var archivo = Path.Combine(records, "listanegra-rfcs.txt");
            var c = (File.Exists(archivo) ? File.ReadAllLines(archivo) : new string[0]).Select(l => l.Split('|'))
                .FirstOrDefault(f => f[0].Trim().Equals((taxpayerRFC ?? "").Trim(), StringComparison.OrdinalIgnoreCase));
            if (c == null)
                return Results.NotFound();
            string Campo(int n) => n < c.Length ? c[n].Trim() : "";
            bool noLocalizado = Campo(1).Equals("no localizado", StringComparison.OrdinalIgnoreCase);
            var registro = new Dictionary<string, object>
            {
                ["id"] = Campo(0), ["notFound"] = noLocalizado ? "true" : "false",
                ["listRecords"] = noLocalizado ? new object[0] : new object[] { new Dictionary<string, string> {
                    ["dofPubDate"] = Campo(4), ["globalDoc"] = "", ["satPubDate"] = Campo(3), ["type"] = Campo(1) } },
                ["name"] = Campo(2), ["rfc"] = Campo(0), ["status"] = noLocalizado ? null : Campo(1),
                ["notFoundDate"] = noLocalizado ? Campo(3) : null
            };
            return Results.Text(JsonSerializer.Serialize(registro), "application/json; charset=utf-8");
        });
    }
}
