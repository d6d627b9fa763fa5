// Stand-in for the data hub: an HTTP listener on localhost that takes
// POST .../projects/<projectID>/upload_logger_data.json?api_key=KEY as multipart/form-data with the
// parts "datafile" (a CSV file) and "data_template_id". It refuses a wrong key (401), keeps each
// file it takes under <Storage>/<projectID>/<data_template_id>/, and answers JSON computed from
// what it received: "success" only when the file was taken, "error" otherwise.
using System.Net;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;

/// <summary>
/// Reads Settings from a JSON file (the first argument, or settings.json beside the program) and
/// serves requests one at a time on one thread: Handle turns each request into a status and JSON
/// text, which Main writes back, setting 500 when anything throws. The body is read as Latin-1 so
/// that each byte is one character for Parts; the file part is then decoded as UTF-8. Stored names
/// get a four-digit running count, restarting from 0001 each run.
/// </summary>
public class Settings
{
    public int Port { get; set; }
    public string ApiKey { get; set; }
    public string Storage { get; set; }
}

public static class Program
{
    private static int uploads;

    public static void Main(string[] args)
    {
        string file = args.Length > 0 ? args[0] : Path.Combine(AppContext.BaseDirectory, "settings.json");
        var settings = JsonSerializer.Deserialize<Settings>(File.ReadAllText(file));
        var listener = new HttpListener();
        listener.Prefixes.Add($"http://localhost:{settings.Port}/");
        listener.Start();
        Console.WriteLine($"Hub stand-in listening on http://localhost:{settings.Port}/");
        while (true)
        {
            HttpListenerContext context = listener.GetContext();
            try
            {
                var (status, answer) = Handle(context.Request, settings);
                Console.WriteLine($"{context.Request.HttpMethod} {context.Request.Url.AbsolutePath} -> {status} {answer}");
                byte[] body = Encoding.UTF8.GetBytes(answer);
                context.Response.StatusCode = status;
                context.Response.ContentType = "application/json";
                context.Response.OutputStream.Write(body);
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                context.Response.StatusCode = 500;
            }
            context.Response.Close();
        }
    }

    private static string Json(object value) => JsonSerializer.Serialize(value);

    private static (int, string) Handle(HttpListenerRequest request, Settings settings)
    {
        Match path = Regex.Match(request.Url.AbsolutePath, @"/projects/([^/]+)/upload_logger_data\.json$");
        if (request.HttpMethod != "POST" || !path.Success)
            return (404, Json(new { error = "Not found." }));
        if (request.QueryString["api_key"] != settings.ApiKey)
            return (401, Json(new { error = "Invalid API key." }));
        Match boundary = Regex.Match(request.ContentType ?? "", "boundary=(.+)$");
        if (!boundary.Success)
            return (400, Json(new { error = "Expected multipart/form-data." }));

        var body = new MemoryStream();
        request.InputStream.CopyTo(body);
        var parts = Parts(Encoding.Latin1.GetString(body.ToArray()), boundary.Groups[1].Value.Trim('"'));
        string projectId = Uri.UnescapeDataString(path.Groups[1].Value);
        if (!parts.TryGetValue("datafile", out var datafile) || datafile.fileName == null)
            return (200, Json(new { error = "No datafile part.", project_id = projectId }));
        int.TryParse(parts.TryGetValue("data_template_id", out var template) ? template.content.Trim() : "", out int templateId);
        string csv = Encoding.UTF8.GetString(Encoding.Latin1.GetBytes(datafile.content));
        int rows = csv.Split('\n').Count(line => line.Trim().Length > 0);
        if (templateId <= 0)
            return (200, Json(new { error = "A data_template_id above zero is required.", project_id = projectId }));
        if (rows == 0)
            return (200, Json(new { error = $"File {datafile.fileName} has no rows.", project_id = projectId }));

        string folder = Path.Combine(settings.Storage, projectId, templateId.ToString());
        Directory.CreateDirectory(folder);
        string stored = Path.Combine(folder, $"{Interlocked.Increment(ref uploads):D4}-{Path.GetFileName(datafile.fileName)}");
        File.WriteAllText(stored, csv);
        return (200, Json(new { success = true, project_id = projectId, data_template_id = templateId, file = datafile.fileName, rows }));
    }

    /// <summary>The form's parts by name: the file name (for a file part) and the content, either line ending.</summary>
    private static Dictionary<string, (string fileName, string content)> Parts(string body, string boundary)
    {
        var parts = new Dictionary<string, (string, string)>();
        foreach (string part in body.Split("--" + boundary).Skip(1))
        {
            if (part.StartsWith("--")) break;
            Match m = Regex.Match(part, @"^\r?\n(.*?)\r?\n\r?\n(.*)$", RegexOptions.Singleline);
            if (!m.Success) continue;
            Match name = Regex.Match(m.Groups[1].Value, @"name=""([^""]*)""");
            Match fileName = Regex.Match(m.Groups[1].Value, @"filename=""([^""]*)""");
            string content = Regex.Replace(m.Groups[2].Value, @"\r?\n$", "");
            parts[name.Groups[1].Value] = (fileName.Success ? fileName.Groups[1].Value : null, content);
        }
        return parts;
    }
}
