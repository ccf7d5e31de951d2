// Stand-in for Google reCAPTCHA's siteverify (POST /recaptcha/api/siteverify, secret and response in
// the query or the form). It answers {"success":true} only for the secret it was started with
// (environment variable CAPTCHA_SECRET, "secret-local" by default, as in 002's Web.config secretCaptcha)
// and a response that it issued and that was not verified before. POST /recaptcha/api/emitir issues
// one, as the widget would for a person who solved it.
using System.Collections.Concurrent;

static class Captcha
{
    static readonly ConcurrentDictionary<string, bool> Emitidas = new ConcurrentDictionary<string, bool>();

    public static void Map(WebApplication app, string records)
    {
        string secreto = Environment.GetEnvironmentVariable("CAPTCHA_SECRET") ?? "secret-local";
        app.MapPost("/recaptcha/api/emitir", () =>
        {
            string respuesta = Guid.NewGuid().ToString("N");
            Emitidas[respuesta] = true;
            return Results.Text(respuesta);
        });
        app.MapPost("/recaptcha/api/siteverify", async (HttpRequest request) =>
        {
            var form = request.HasFormContentType ? await request.ReadFormAsync() : null;
            string Valor(string n) => request.Query[n].FirstOrDefault() ?? form?[n].FirstOrDefault() ?? "";
            return Results.Json(new { success = Valor("secret") == secreto && Emitidas.TryRemove(Valor("response"), out _) });
        });
    }
}
