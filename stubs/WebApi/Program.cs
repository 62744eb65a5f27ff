// Stand-in for the WebApi server (for UpdateTPV and Welvitia.WebApi.Connection).
// Settings (command line --Name value, or environment WEBAPI_Name):
//   Port (5080; the server listens on http://127.0.0.1:<Port> unless --urls is given),
//   ApiKey (the accepted X-ApiKey; user keys from GetUserAPIKey are accepted too),
//   DataFolder (the SQLite database webapi.db and the files folder),
//   DownloadsFolder (served under /updatetpv/), AssembliesFolder (for Execute; <DataFolder>/assemblies).
using Microsoft.Data.Sqlite;
using WebApiStandIn;

var builder = WebApplication.CreateBuilder(args);
builder.Configuration.AddEnvironmentVariables("WEBAPI_").AddCommandLine(args);
builder.Logging.SetMinimumLevel(LogLevel.Warning);
var configuration = builder.Configuration;
if (string.IsNullOrEmpty(configuration["urls"])) { builder.WebHost.UseUrls($"http://127.0.0.1:{configuration["Port"] ?? "5080"}"); }

var dataFolder = Path.GetFullPath(configuration["DataFolder"] ?? "data");
var settings = new Settings(
    configuration["ApiKey"] ?? throw new InvalidOperationException("The setting ApiKey is required."),
    dataFolder,
    Path.GetFullPath(configuration["DownloadsFolder"] ?? Path.Combine(dataFolder, "downloads")),
    Path.GetFullPath(configuration["AssembliesFolder"] ?? Path.Combine(dataFolder, "assemblies")));
var store = new Store(settings.DataFolder);

var app = builder.Build();

// Errors come back as the server's JSON body; every call but the downloads needs a valid key and version.
app.Use(async (context, next) =>
{
    try
    {
        if (!context.Request.Path.StartsWithSegments("/updatetpv"))
        {
            var version = context.Request.Headers["X-ApiVersion"].ToString();
            context.Items["ApiVersion"] = version switch
            {
                "" or "1" => 1,
                "2" => 2,
                _ => throw new ApiError(400, $"The API version {version} is not supported.")
            };
            var key = context.Request.Headers["X-ApiKey"].ToString();
            if (string.IsNullOrEmpty(key) || (key != settings.ApiKey && !IsUserKey(key)))
            {
                throw new ApiError(401, "The API key is not valid.");
            }
        }
        await next(context);
    }
    catch (Exception ex) when (!context.Response.HasStarted)
    {
        var (status, message) = ex switch
        {
            ApiError api => (api.StatusCode, api.Message),
            SqliteException sql => (400, sql.Message),
            BadHttpRequestException bad => (400, bad.Message),
            _ => (500, ex.Message)
        };
        await Json.Error(context, status, message).ExecuteAsync(context);
    }
});

// Update downloads: GET /updatetpv/<file> from the downloads folder (also as a proxy's absolute-form request).
app.MapGet("/updatetpv/{**file}", (string file) =>
{
    var path = Path.GetFullPath(Path.Combine(settings.DownloadsFolder, file ?? ""));
    if (!path.StartsWith(settings.DownloadsFolder + Path.DirectorySeparatorChar) || !File.Exists(path))
    {
        return Results.NotFound();
    }
    return Results.File(path, "application/octet-stream", Path.GetFileName(path));
});

Endpoints.Map(app, store, settings);
app.MapFallback((HttpContext context) => Json.Error(context, 404, $"The endpoint {context.Request.Method} {context.Request.Path} does not exist."));

app.Run();

bool IsUserKey(string key)
{
    using var connection = store.Open();
    return Store.Scalar(connection, "SELECT Id FROM Users WHERE ApiKey = @p0", key) is not null;
}
