// Stand-in for the WebApi server: request reading and the response forms its clients read
// (JSON as Newtonsoft writes it, DataTable as XML with schema or as a JSON array of rows,
// the server's error body, and a minimal PDF).
using System.Data;
using System.Globalization;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace WebApiStandIn;

/// <summary>An error the server answers with its JSON body {StatusCode, Message, TraceId}.</summary>
public class ApiError(int statusCode, string message) : Exception(message)
{
    public int StatusCode { get; } = statusCode;
}

public static class Json
{
    public static readonly JsonNodeOptions NodeOptions = new() { PropertyNameCaseInsensitive = true };
    public static readonly JsonSerializerOptions WriteOptions = new() { Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping };

    /// <summary>The request body as a JSON object (property names case-insensitive); BadRequest when it is not one.</summary>
    public static async Task<JsonObject> Body(HttpRequest request)
    {
        using var reader = new StreamReader(request.Body, Encoding.UTF8);
        var text = await reader.ReadToEndAsync();
        try
        {
            return JsonNode.Parse(text, NodeOptions) as JsonObject ?? throw new ApiError(400, "The request body must be a JSON object.");
        }
        catch (JsonException ex)
        {
            throw new ApiError(400, $"The request body is not valid JSON: {ex.Message}");
        }
    }

    public static async Task<JsonArray> BodyArray(HttpRequest request)
    {
        using var reader = new StreamReader(request.Body, Encoding.UTF8);
        try
        {
            return JsonNode.Parse(await reader.ReadToEndAsync(), NodeOptions) as JsonArray ?? throw new ApiError(400, "The request body must be a JSON array.");
        }
        catch (JsonException ex)
        {
            throw new ApiError(400, $"The request body is not valid JSON: {ex.Message}");
        }
    }

    /// <summary>A required property; BadRequest when it is missing or null.</summary>
    public static JsonNode Required(this JsonObject body, string name) =>
        body?[name] ?? throw new ApiError(400, $"The field {name} is required.");

    public static string Text(this JsonObject body, string name) => body?[name] is JsonNode node ? Store.FromJson(node)?.ToString() : null;

    public static string RequiredText(this JsonObject body, string name) =>
        string.IsNullOrWhiteSpace(body.Text(name)) ? throw new ApiError(400, $"The field {name} is required.") : body.Text(name);

    public static long Number(this JsonObject body, string name)
    {
        var text = Store.FromJson(body.Required(name))?.ToString();
        return long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out var n) ? n : throw new ApiError(400, $"The field {name} must be a number.");
    }

    /// <summary>A JSON value: CLR values of the store become JSON numbers/strings/booleans.</summary>
    public static JsonNode Value(object value) => value switch
    {
        null or DBNull => null,
        byte[] bytes => JsonValue.Create(System.Convert.ToBase64String(bytes)),
        JsonNode node => node.DeepClone(),
        _ => JsonSerializer.SerializeToNode(value)
    };

    public static IResult Ok(JsonNode node) => Results.Content(node?.ToJsonString(WriteOptions) ?? "null", "application/json", Encoding.UTF8);

    public static IResult Ok(object value) => Ok(Value(value));

    public static IResult Error(HttpContext context, int statusCode, string message)
    {
        var body = new JsonObject
        {
            ["StatusCode"] = statusCode,
            ["Message"] = message,
            ["TraceId"] = System.Diagnostics.Activity.Current?.Id ?? context.TraceIdentifier
        };
        return Results.Content(body.ToJsonString(WriteOptions), "application/json", Encoding.UTF8, statusCode);
    }

    #region DataTable
    /// <summary>The rows of a table as JSON objects, the form Newtonsoft gives a DataTable.</summary>
    public static JsonArray Rows(DataTable table)
    {
        var rows = new JsonArray();
        foreach (DataRow row in table.Rows)
        {
            var item = new JsonObject();
            foreach (DataColumn column in table.Columns) { item[column.ColumnName] = Value(row[column]); }
            rows.Add(item);
        }
        return rows;
    }

    /// <summary>A DataTable answer: XML with schema (DataTable.WriteXml) when the client accepts XML, else the JSON rows.</summary>
    public static IResult Table(HttpRequest request, DataTable table)
    {
        if (request.Headers.Accept.ToString().Contains("xml", StringComparison.OrdinalIgnoreCase))
        {
            using var writer = new StringWriter(CultureInfo.InvariantCulture);
            table.WriteXml(writer, XmlWriteMode.WriteSchema);
            return Results.Content(writer.ToString(), "application/xml", Encoding.UTF8);
        }
        return Ok(Rows(table));
    }
    #endregion DataTable

    #region Pdf
    /// <summary>A minimal one-page PDF (Helvetica, WinAnsi) holding the given lines of text.</summary>
    public static byte[] Pdf(IEnumerable<string> lines)
    {
        static string Escape(string s) => (s ?? string.Empty).Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)").Replace("\r", " ").Replace("\n", " ");
        var content = new StringBuilder("BT /F1 11 Tf 14 TL 50 800 Td\n");
        foreach (var line in lines) { content.Append('(').Append(Escape(line)).Append(") Tj T*\n"); }
        content.Append("ET");
        var stream = Encoding.Latin1.GetBytes(content.ToString());

        var objects = new[]
        {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            $"<< /Length {stream.Length} >>\nstream\n{Encoding.Latin1.GetString(stream)}\nendstream"
        };
        var pdf = new StringBuilder("%PDF-1.4\n");
        var offsets = new List<int>();
        for (int i = 0; i < objects.Length; i++)
        {
            offsets.Add(Encoding.Latin1.GetByteCount(pdf.ToString()));
            pdf.Append($"{i + 1} 0 obj\n{objects[i]}\nendobj\n");
        }
        var xref = Encoding.Latin1.GetByteCount(pdf.ToString());
        pdf.Append($"xref\n0 {objects.Length + 1}\n0000000000 65535 f \n");
        foreach (var offset in offsets) { pdf.Append($"{offset:D10} 00000 n \n"); }
        pdf.Append($"trailer\n<< /Size {objects.Length + 1} /Root 1 0 R >>\nstartxref\n{xref}\n%%EOF\n");
        return Encoding.Latin1.GetBytes(pdf.ToString());
    }
    #endregion Pdf
}
