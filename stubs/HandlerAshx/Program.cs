// Stand-in for the receiving server: the ASP.NET site whose Handler.ashx takes the service's
// uploads is not part of this repo. It maps POST /Handler.ashx, reads the multipart form and
// saves each posted file under its own file name in the folder named by the first argument.
// Start: dotnet run --project stubs/HandlerAshx -- <folder> --urls http://127.0.0.1:5080
var dir = Directory.CreateDirectory(args[0]).FullName;
var app = WebApplication.CreateBuilder(args[1..]).Build();

app.MapPost("/Handler.ashx", async (HttpRequest request) =>
{
    var form = await request.ReadFormAsync();
    foreach (var file in form.Files)
    {
        using var target = File.Create(Path.Combine(dir, Path.GetFileName(file.FileName)));
        await file.CopyToAsync(target);
    }
    return Results.Ok();
});

app.Run();
