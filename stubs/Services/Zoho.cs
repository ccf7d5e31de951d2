// Stand-in for the Zoho Desk ticket endpoint that det_zoho_dll's ZohoService posts to (POST /zoho/tickets).
// The body is the Ticket as JSON (members subject, email, description, priority, phone, ...). A ticket
// with no subject or e-mail is refused (422); otherwise it is recorded in the record folder as
// zoho-ticket-<id>.json and the answer is its id.
using System.Text.Json;

static class Zoho
{
    public static void Map(WebApplication app, string records)
    {
        app.MapPost("/zoho/tickets", async (HttpRequest request) =>
        {
            string json = await new StreamReader(request.Body).ReadToEndAsync();
            var ticket = JsonSerializer.Deserialize<Dictionary<string, JsonElement>>(json);
            string Campo(string n) => ticket.TryGetValue(n, out var v) && v.ValueKind == JsonValueKind.String ? v.GetString().Trim() : "";
            if (Campo("subject") == "" || Campo("email") == "")
                return Results.UnprocessableEntity("El ticket necesita subject y email");
            string id = DateTime.Now.ToString("yyyyMMddHHmmssfff") + Random.Shared.Next(1000, 9999);
            await File.WriteAllTextAsync(Path.Combine(records, "zoho-ticket-" + id + ".json"), json);
            return Results.Text(id);
        });
    }
}
