// Stand-in for the update server that the Communicator asks for updates and fonts. HTTPS on
// 127.0.0.1 with the given certificate. Its release folder holds files named <released date>.zip
// or <released date>.exe (the newest name is the current release); its font folder holds the
// font files.
//   dotnet UpdateServer.dll --port 443 --cert cert.pem --key key.pem --releases DIR --fonts DIR --formId 5 --secret abc
using System.Net;
using System.Security.Cryptography.X509Certificates;

var builder = WebApplication.CreateBuilder(args);
var config = builder.Configuration;
string releases = config["releases"]!;
string fonts = config["fonts"]!;
var certificate = X509Certificate2.CreateFromPemFile(config["cert"]!, config["key"]);
builder.WebHost.ConfigureKestrel(kestrel => kestrel.Listen(IPAddress.Loopback, int.Parse(config["port"]!), listen => listen.UseHttps(certificate)));
var app = builder.Build();

string? NewestRelease() => Directory.GetFiles(releases).OrderBy(f => Path.GetFileName(f), StringComparer.Ordinal).LastOrDefault();
bool Allowed(IFormCollection form) => form["FORM_ID"] == config["formId"] && form["SECRET"] == config["secret"];

app.MapPost("/backend/getetlocalreleaseddate", (HttpContext context) =>
{
    var form = context.Request.Form;
    if (!Allowed(form))
    {
        return Results.Text("ACCESS DENIED");
    }
    string? release = NewestRelease();
    if (release == null)
    {
        return Results.Text("NO UPDATE");
    }
    context.Response.Headers["Released-Date"] = Path.GetFileNameWithoutExtension(release);
    return Results.Text("UPDATE AVAILABLE");
});

app.MapPost("/backend/getetlocalupdate", (HttpContext context) =>
{
    var form = context.Request.Form;
    string? release = Directory.GetFiles(releases, form["RELEASED_DATE"] + ".*").FirstOrDefault();
    if (!Allowed(form) || release == null)
    {
        return Results.NotFound();
    }
    string contentType = Path.GetExtension(release) switch { ".zip" => "application/zip", ".exe" => "application/exe", _ => "application/octet-stream" };
    return Results.Text(Convert.ToBase64String(File.ReadAllBytes(release)), contentType);
});

app.MapPost("/backend/getfont", (HttpContext context) =>
{
    string font = Path.Combine(fonts, Path.GetFileName(context.Request.Form["FILE_NAME"].ToString()));
    if (!File.Exists(font))
    {
        return Results.NotFound();
    }
    return Results.Text(Convert.ToBase64String(File.ReadAllBytes(font)), "application/ttf");
});

app.Run();
