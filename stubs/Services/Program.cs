// Stand-in for the outside services that the project calls over HTTP, on 127.0.0.1 only.
// Each service is one file of this folder with a static Map(app, records) method; the record
// folder holds the plain-text records that a service answers from (tests and people write them).
// Usage: dotnet Services.dll <port> <record folder>
var port = args.Length > 0 ? args[0] : "18080";
var records = Path.GetFullPath(args.Length > 1 ? args[1] : "records");
Directory.CreateDirectory(records);
var builder = WebApplication.CreateBuilder();
builder.Logging.ClearProviders();
var app = builder.Build();
app.MapGet("/", () => "stubs/Services");
Pac.Map(app, records);
Licencia.Map(app, records);
Sat.Map(app, records);
ListaNegra.Map(app, records);
Zoho.Map(app, records);
Captcha.Map(app, records);
app.Run($"http://127.0.0.1:{port}");
