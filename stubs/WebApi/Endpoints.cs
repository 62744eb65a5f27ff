// Stand-in for the WebApi server: the endpoints that Welvitia.WebApi.Connection (V1, and V2 for
// EnvironmentParameters) and UpdateTPV call, each doing its work on the stand-in's own store.
using System.Data;
using System.Globalization;
using System.Reflection;
using System.Runtime.Loader;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace WebApiStandIn;

public record Settings(string ApiKey, string DataFolder, string DownloadsFolder, string AssembliesFolder)
{
    public string FilesFolder => Path.Combine(DataFolder, "files");
}

public static class Endpoints
{
    private static string Now => DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);

    private static long QueryId(HttpRequest request) =>
        long.TryParse(request.Query["Id"], NumberStyles.Integer, CultureInfo.InvariantCulture, out var id) ? id : throw new ApiError(400, "The query value Id must be a number.");

    /// <summary>The Id of a document sent by the client; null when it has none (null or 0).</summary>
    private static long? DocumentId(JsonObject document) =>
        long.TryParse(document.Text("Id"), NumberStyles.Integer, CultureInfo.InvariantCulture, out var id) && id != 0 ? id : null;

    private static IResult Transaction(Store store, Func<SqliteConnection, IResult> work)
    {
        using var connection = store.Open();
        using var transaction = connection.BeginTransaction();
        var result = work(connection);
        transaction.Commit();
        return result;
    }

    public static void Map(WebApplication app, Store store, Settings settings)
    {
        MapConfiguration(app, store);
        MapDocuments(app, store);
        MapData(app, store);
        MapManagement(app, store, settings);
        MapFiles(app, store, settings);
    }

    #region Configuration
    private static void MapConfiguration(WebApplication app, Store store)
    {
        // One row per API version: the X-ApiVersion header picks the row.
        app.MapGet("/EnvironmentParameters", (HttpContext context) =>
        {
            var version = (int)context.Items["ApiVersion"];
            using var connection = store.Open();
            var rows = Json.Rows(Store.Query(connection, "SELECT * FROM EnvironmentParameters WHERE ApiVersion = @p0", "EnvironmentParameters", version));
            if (rows.Count == 0) { throw new ApiError(404, $"There are no environment parameters for API version {version}."); }
            var parameters = rows[0].AsObject();
            parameters.Remove("ApiVersion");
            return Json.Ok(parameters);
        });

        app.MapPost("/GetParameter", async (HttpRequest request) =>
        {
            var name = (await Json.Body(request)).RequiredText("Parameter");
            using var connection = store.Open();
            var value = Store.Query(connection, "SELECT Value FROM Parameters WHERE Name = @p0", "Parameters", name);
            if (value.Rows.Count == 0) { throw new ApiError(404, $"The parameter {name} does not exist."); }
            return Json.Ok(value.Rows[0][0]?.ToString());
        });

        app.MapPost("/GetUserAPIKey", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            var account = body.RequiredText("Account");
            var groupId = body["GroupId"] is null ? 0 : body.Number("GroupId");
            using var connection = store.Open();
            var user = Store.Query(connection, "SELECT Id, Password, GroupId, ApiKey FROM Users WHERE Account = @p0", "Users", account);
            if (user.Rows.Count == 0 || user.Rows[0]["Password"]?.ToString() != body.Text("Password"))
            {
                throw new ApiError(401, "The account or the password is not valid.");
            }
            if (groupId != 0 && System.Convert.ToInt64(user.Rows[0]["GroupId"] is DBNull ? 0L : user.Rows[0]["GroupId"]) != groupId)
            {
                throw new ApiError(403, $"The account {account} does not belong to group {groupId}.");
            }
            var key = user.Rows[0]["ApiKey"] as string;
            if (string.IsNullOrEmpty(key))
            {
                key = System.Convert.ToHexString(RandomNumberGenerator.GetBytes(16)).ToLowerInvariant();
                Store.Execute(connection, "UPDATE Users SET ApiKey = @p0 WHERE Id = @p1", key, user.Rows[0]["Id"]);
            }
            return Json.Ok(key);
        });

        app.MapPut("/AccountPasswordRegenerate", (HttpRequest request) =>
        {
            var account = request.Query["account"].ToString();
            const string chars = "ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnopqrstuvwxyz23456789";
            var password = new string(Enumerable.Range(0, 12).Select(_ => chars[RandomNumberGenerator.GetInt32(chars.Length)]).ToArray());
            using var connection = store.Open();
            if (Store.Execute(connection, "UPDATE Users SET Password = @p0 WHERE Account = @p1", password, account) == 0)
            {
                throw new ApiError(404, $"The account {account} does not exist.");
            }
            return Json.Ok(password);
        });

        // A KPI is a row of Kpis whose Query gives its value.
        app.MapGet("/KpiControl", (HttpRequest request) =>
        {
            var id = QueryId(request);
            using var connection = store.Open();
            var query = Store.Scalar(connection, "SELECT Query FROM Kpis WHERE Id = @p0", id) as string
                ?? throw new ApiError(404, $"The KPI {id} does not exist.");
            return Json.Ok(System.Convert.ToString(Store.Scalar(connection, query), CultureInfo.InvariantCulture));
        });

        app.MapGet("/KpiList", (HttpRequest request) =>
        {
            using var connection = store.Open();
            return Json.Table(request, Store.Query(connection, "SELECT * FROM Kpis ORDER BY Id", "Kpis"));
        });

        app.MapGet("/WebhookSubscription", () =>
        {
            using var connection = store.Open();
            var subscriptions = new JsonArray();
            foreach (DataRow row in Store.Query(connection, "SELECT Id, LockedStatus FROM WebhookSubscriptions ORDER BY Id", "WebhookSubscriptions").Rows)
            {
                var subscription = Store.Document(connection, "WebhookSubscriptions", (long)row["Id"], "Subscription");
                subscription["LockedStatus"] = (long)row["LockedStatus"] != 0;
                subscriptions.Add(subscription);
            }
            return Json.Ok(subscriptions);
        });

        app.MapPost("/WebhookSubscription", async (HttpRequest request) =>
        {
            var subscription = await Json.Body(request);
            subscription.RequiredText("Url");
            subscription.Remove("Id");
            using var connection = store.Open();
            return Json.Ok(Store.AddDocument(connection, "WebhookSubscriptions", subscription).ToString(CultureInfo.InvariantCulture));
        });

        app.MapPut("/ChangeStatusWebhookSubscription", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            var id = body.Number("Id");
            var locked = body.Required("LockedStatus") is JsonValue v && v.TryGetValue(out bool b) ? b : throw new ApiError(400, "LockedStatus must be true or false.");
            using var connection = store.Open();
            if (Store.Execute(connection, "UPDATE WebhookSubscriptions SET LockedStatus = @p0 WHERE Id = @p1", locked, id) == 0)
            {
                throw new ApiError(404, $"The subscription {id} does not exist.");
            }
            return Json.Ok($"Subscription {id} {(locked ? "locked" : "unlocked")}.");
        });
    }
    #endregion Configuration

    #region Documents
    /// <summary>Logistic lines of a note line, an order or a component: POST adds them, PUT replaces them.</summary>
    private static void MapLogistic(WebApplication app, Store store, string path, string target)
    {
        IResult Save(JsonObject body, bool replace) => Transaction(store, connection =>
        {
            var id = body.Number("Id");
            var lines = body.Required("LinesLogistic") as JsonArray ?? throw new ApiError(400, "LinesLogistic must be a list.");
            if (replace) { Store.Execute(connection, "DELETE FROM Logistics WHERE Target = @p0 AND TargetId = @p1", target, id); }
            foreach (var line in lines)
            {
                Store.Execute(connection, "INSERT INTO Logistics (Target, TargetId, Document) VALUES (@p0, @p1, @p2)", target, id, line?.ToJsonString(Json.WriteOptions) ?? "null");
            }
            return Json.Ok(lines.Count);
        });
        app.MapPost(path, async (HttpRequest request) => Save(await Json.Body(request), false));
        app.MapPut(path, async (HttpRequest request) => Save(await Json.Body(request), true));
    }

    /// <summary>Stores an invoice and links its notes (stored ones by Id, new ones stored first).</summary>
    private static long AddInvoice(SqliteConnection connection, string kind, JsonObject invoice, JsonArray notes)
    {
        if (invoice is null) { throw new ApiError(400, $"The {kind.ToLowerInvariant()} invoice is required."); }
        invoice.Remove("Id");
        var invoiceId = Store.AddDocument(connection, "Invoices", invoice, ("Kind", kind));
        foreach (var note in (notes ?? []).Select(n => n as JsonObject ?? throw new ApiError(400, "Each note must be an object.")))
        {
            if (DocumentId(note) is long noteId)
            {
                Store.Document(connection, "Notes", noteId, "Note");
                Store.Execute(connection, "UPDATE Notes SET InvoiceId = @p0 WHERE Id = @p1", invoiceId, noteId);
            }
            else
            {
                Store.AddDocument(connection, "Notes", note.DeepClone().AsObject(), ("InvoiceId", invoiceId));
            }
        }
        return invoiceId;
    }

    /// <summary>A delivery note copied from a note; the source (when stored) records the delivery.</summary>
    private static long Deliver(SqliteConnection connection, JsonObject source, long? sourceId, string deliveryDate)
    {
        if (sourceId is long id) { Store.Document(connection, "Notes", id, "Note"); }
        var delivery = source.DeepClone().AsObject();
        delivery.Remove("Id");
        var deliveryId = Store.AddDocument(connection, "Notes", delivery, ("SourceId", sourceId));
        if (sourceId is not null)
        {
            Store.Execute(connection, "UPDATE Notes SET DeliveryDate = @p0, DeliveredBy = @p1 WHERE Id = @p2", deliveryDate, deliveryId, sourceId);
        }
        return deliveryId;
    }

    /// <summary>Rows of Rates whose columns equal the query's values (properties that are not columns are not compared).</summary>
    private static JsonArray Rates(SqliteConnection connection, JsonObject query)
    {
        if (!Store.TableExists(connection, "Rates")) { return []; }
        var columns = Store.Columns(connection, "Rates");
        var conditions = (query ?? []).Where(p => p.Value is JsonValue && columns.ContainsKey(p.Key)).ToList();
        var where = conditions.Count == 0 ? "" : " WHERE " + string.Join(" AND ", conditions.Select((p, i) => $"{Store.Quote(p.Key)} = @p{i}"));
        return Json.Rows(Store.Query(connection, "SELECT * FROM Rates" + where, "Rates", conditions.Select(p => (object)p.Value).ToArray()));
    }

    private static void MapDocuments(WebApplication app, Store store)
    {
        app.MapPost("/LinesInNote", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            var lines = body.Required("Lines") as JsonArray ?? throw new ApiError(400, "Lines must be a list.");
            return Transaction(store, connection =>
            {
                var id = body.Number("Id");
                var note = Store.Document(connection, "Notes", id, "Note");
                if (note["Lines"] is not JsonArray noteLines) { note["Lines"] = noteLines = []; }
                foreach (var line in lines) { noteLines.Add(line?.DeepClone()); }
                Store.SaveDocument(connection, "Notes", id, note);
                return Json.Ok(note);
            });
        });

        MapLogistic(app, store, "/LogisticInLine", "Line");
        MapLogistic(app, store, "/LogisticInOrder", "Order");
        MapLogistic(app, store, "/LogisticInComponent", "Component");

        app.MapPut("/CloseNote", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            return Transaction(store, connection =>
            {
                var id = body.Number("Id");
                Store.Document(connection, "Notes", id, "Note");
                Store.Execute(connection, "UPDATE Notes SET Closed = 1, ClosedDate = @p0, ReasonCode = @p1, ReasonDescription = @p2 WHERE Id = @p3",
                    Now, body.Number("ReasonCode"), body.Text("ReasonDescription"), id);
                return Results.Ok();
            });
        });

        app.MapPost("/PurchaseInvoice", async (HttpRequest request) => { var invoice = await Json.Body(request); return Transaction(store, c => Json.Ok(AddInvoice(c, "Purchase", invoice, null))); });
        app.MapPost("/SalesInvoice", async (HttpRequest request) => { var invoice = await Json.Body(request); return Transaction(store, c => Json.Ok(AddInvoice(c, "Sales", invoice, null))); });
        app.MapPost("/PurchaseInvoiceWithNotes", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            return Transaction(store, c => Json.Ok(AddInvoice(c, "Purchase", body["PurchaseInvoice"] as JsonObject, body["Notes"] as JsonArray)));
        });
        app.MapPost("/SalesInvoiceWithNotes", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            return Transaction(store, c => Json.Ok(AddInvoice(c, "Sales", body["SalesInvoice"] as JsonObject, body["Notes"] as JsonArray)));
        });

        // No mail server is reached: the sending is recorded on the invoice (Invoices.EmailSent).
        app.MapPost("/InvoiceSendByEmail", (HttpRequest request) =>
        {
            var id = QueryId(request);
            using var connection = store.Open();
            if (Store.Execute(connection, "UPDATE Invoices SET EmailSent = @p0 WHERE Id = @p1", Now, id) == 0) { throw new ApiError(404, $"The invoice {id} does not exist."); }
            return Results.Ok();
        });

        app.MapPost("/DeliverOrder", async (HttpRequest request) =>
        {
            var order = await Json.Body(request);
            return Transaction(store, c => Json.Ok(Deliver(c, order, DocumentId(order), Now)));
        });
        app.MapPost("/DeliverNote", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            return Transaction(store, c =>
            {
                var id = body.Number("Id");
                return Json.Ok(Deliver(c, Store.Document(c, "Notes", id, "Note"), id, body.Text("DeliveryDate") ?? Now));
            });
        });

        app.MapPost("/GetRatesQuery", async (HttpRequest request) =>
        {
            var query = await Json.Body(request);
            using var connection = store.Open();
            return Json.Ok(Rates(connection, query));
        });
        app.MapPost("/GetRatesQueries", async (HttpRequest request) =>
        {
            var queries = await Json.BodyArray(request);
            using var connection = store.Open();
            return Json.Ok(new JsonArray(queries.SelectMany(q => Rates(connection, q as JsonObject).Select(p => p.DeepClone())).ToArray()));
        });

        app.MapGet("/Note", (HttpRequest request) =>
        {
            using var connection = store.Open();
            return Json.Ok(Store.Document(connection, "Notes", QueryId(request), "Note"));
        });
        // A note without Id (or Id 0) is created; one with an Id replaces the stored note.
        app.MapPost("/Note", async (HttpRequest request) =>
        {
            var note = await Json.Body(request);
            // Its Fields are stored as /Data stores values.
            foreach (var field in (note["Fields"] as JsonArray ?? []).OfType<JsonObject>()) { field["Value"] = Json.Value(FieldValue(field["Value"])); }
            return Transaction(store, connection =>
            {
                if (DocumentId(note) is not long id) { return Json.Ok(Store.AddDocument(connection, "Notes", note)); }
                Store.SaveDocument(connection, "Notes", id, note);
                return Json.Ok(id);
            });
        });
        app.MapDelete("/Note", (HttpRequest request) => Transaction(store, connection =>
        {
            var id = QueryId(request);
            Store.Document(connection, "Notes", id, "Note");
            Store.Execute(connection, "DELETE FROM Notes WHERE Id = @p0", id);
            return Results.Ok();
        }));

        app.MapPost("/TransferToPortfolio", async (HttpRequest request) =>
        {
            var transfer = await Json.Body(request);
            transfer.Remove("Id");
            using var connection = store.Open();
            return Json.Ok(Store.AddDocument(connection, "PortfolioTransfers", transfer));
        });

        // Services: work orders, as documents.
        app.MapGet("/WorkOrder", (HttpRequest request) =>
        {
            using var connection = store.Open();
            return Json.Ok(Store.Document(connection, "WorkOrders", QueryId(request), "Work order"));
        });
        app.MapPost("/WorkOrder", async (HttpRequest request) =>
        {
            var workOrder = await Json.Body(request);
            using var connection = store.Open();
            if (DocumentId(workOrder) is not long id) { return Json.Ok(Store.AddDocument(connection, "WorkOrders", workOrder)); }
            Store.SaveDocument(connection, "WorkOrders", id, workOrder);
            return Json.Ok(id);
        });
        app.MapDelete("/WorkOrder", (HttpRequest request) =>
        {
            var id = QueryId(request);
            using var connection = store.Open();
            if (Store.Execute(connection, "DELETE FROM WorkOrders WHERE Id = @p0", id) == 0) { throw new ApiError(404, $"Work order {id} does not exist."); }
            return Results.Ok();
        });
    }
    #endregion Documents

    #region Generic data
    /// <summary>The client sends dates already formatted as SQL literals ('yyyy-MM-dd HH:mm:ss'): they are stored as the date text.</summary>
    private static object FieldValue(JsonNode value) =>
        Store.FromJson(value) is string s && Regex.IsMatch(s, @"^'\d{4}-\d{2}-\d{2}( \d{2}:\d{2}:\d{2})?'$") ? s.Trim('\'') : Store.FromJson(value);

    private static List<Field> Fields(JsonObject data) =>
        (data.Required("Fields") as JsonArray ?? throw new ApiError(400, "Fields must be a list."))
            .Select(f => f as JsonObject ?? throw new ApiError(400, "Each field must be an object."))
            .Select(f => new Field(f.RequiredText("Field"), FieldValue(f["Value"]), f["IsKey"] is JsonValue k && k.TryGetValue(out bool isKey) && isKey))
            .ToList();

    /// <summary>Rows as the client's List&lt;Data&gt;: {Table, Fields: [{Field, Value, IsKey}]}, keys from the table's primary key.</summary>
    private static IEnumerable<JsonNode> DataList(SqliteConnection connection, string table, DataTable rows)
    {
        var keys = Store.Columns(connection, table);
        foreach (DataRow row in rows.Rows)
        {
            var fields = new JsonArray();
            foreach (DataColumn column in rows.Columns)
            {
                fields.Add(new JsonObject
                {
                    ["Field"] = column.ColumnName,
                    ["Value"] = Json.Value(row[column]),
                    ["IsKey"] = keys.TryGetValue(column.ColumnName, out var isKey) && isKey
                });
            }
            yield return new JsonObject { ["Table"] = table, ["Fields"] = fields };
        }
    }

    /// <summary>SELECT {Fields} FROM {Table} WHERE {Condition} GROUP BY {Group} ORDER BY {Order} LIMIT {MaxRecords}.</summary>
    private static DataTable GetData(SqliteConnection connection, JsonObject body)
    {
        var table = body.RequiredText("Table");
        if (!Store.TableExists(connection, table)) { throw new ApiError(404, $"Table {table} does not exist."); }
        var sql = new StringBuilder($"SELECT {(string.IsNullOrWhiteSpace(body.Text("Fields")) ? "*" : body.Text("Fields"))} FROM {Store.Quote(table)}");
        if (!string.IsNullOrWhiteSpace(body.Text("Condition"))) { sql.Append(" WHERE ").Append(body.Text("Condition")); }
        if (!string.IsNullOrWhiteSpace(body.Text("Group"))) { sql.Append(" GROUP BY ").Append(body.Text("Group")); }
        if (!string.IsNullOrWhiteSpace(body.Text("Order"))) { sql.Append(" ORDER BY ").Append(body.Text("Order")); }
        if (body["MaxRecords"] is not null && body.Number("MaxRecords") > 0) { sql.Append(" LIMIT ").Append(body.Number("MaxRecords")); }
        return Store.Query(connection, sql.ToString(), table);
    }

    private static void MapData(WebApplication app, Store store)
    {
        app.MapPost("/GetData", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            using var connection = store.Open();
            return Json.Ok(new JsonArray(DataList(connection, body.RequiredText("Table"), GetData(connection, body)).ToArray()));
        });
        app.MapPost("/GetDataTable", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            using var connection = store.Open();
            return Json.Table(request, GetData(connection, body));
        });
        app.MapPost("/GetQuery", async (HttpRequest request) =>
        {
            var query = (await Json.Body(request)).RequiredText("Query");
            using var connection = store.Open();
            return Json.Table(request, Store.Query(connection, query, "Query"));
        });

        // Create (POST), update (PUT) and delete (DELETE) of generic rows, all in one transaction.
        async Task<IResult> Change(HttpRequest request, Func<SqliteConnection, string, List<Field>, DataTable> change)
        {
            var list = await Json.BodyArray(request);
            return Transaction(store, connection =>
            {
                var result = new JsonArray();
                foreach (var data in list.Select(d => d as JsonObject ?? throw new ApiError(400, "Each item must be a Data object.")))
                {
                    var table = data.RequiredText("Table");
                    var rows = change(connection, table, Fields(data));
                    if (rows is not null) { foreach (var item in DataList(connection, table, rows)) { result.Add(item); } }
                }
                return Json.Ok(result);
            });
        }
        app.MapPost("/Data", (HttpRequest request) => Change(request, Store.Insert));
        app.MapPut("/Data", (HttpRequest request) => Change(request, Store.Update));
        app.MapDelete("/Data", (HttpRequest request) => Change(request, (c, table, fields) => { Store.Delete(c, table, fields); return null; }));
    }
    #endregion Generic data

    #region Management
    private static void MapManagement(WebApplication app, Store store, Settings settings)
    {
        app.MapPost("/Notification", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            var userId = body.Number("UserId");
            var notification = body.Required("Notification") as JsonObject ?? throw new ApiError(400, "Notification must be an object.");
            notification.Remove("Id");
            using var connection = store.Open();
            if (Store.Scalar(connection, "SELECT Id FROM Users WHERE Id = @p0", userId) is null) { throw new ApiError(404, $"The user {userId} does not exist."); }
            var id = Store.AddDocument(connection, "Notifications", notification, ("UserId", userId), ("Created", Now));
            return Json.Ok(Store.Document(connection, "Notifications", id, "Notification"));
        });

        // The potential's row (table Potentials) becomes a row of Customers with the given code.
        app.MapPost("/ConvertPotentialToCustomer", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            var idPotential = body.Number("IdPotential");
            var code = body.RequiredText("CodeCustomer");
            return Transaction(store, connection =>
            {
                var potential = Store.TableExists(connection, "Potentials")
                    ? Store.Query(connection, "SELECT * FROM Potentials WHERE Id = @p0", "Potentials", idPotential) : null;
                if (potential is null || potential.Rows.Count == 0) { throw new ApiError(404, $"The potential {idPotential} does not exist."); }
                if (Store.TableExists(connection, "Customers") && Store.Columns(connection, "Customers").ContainsKey("Code")
                    && Store.Scalar(connection, "SELECT count(*) FROM Customers WHERE Code = @p0", code) is long n && n > 0)
                {
                    throw new ApiError(409, $"The customer {code} already exists.");
                }
                var fields = new List<Field> { new("Code", code, true) };
                fields.AddRange(potential.Columns.Cast<DataColumn>()
                    .Where(c => !c.ColumnName.Equals("Id", StringComparison.OrdinalIgnoreCase) && !c.ColumnName.Equals("Code", StringComparison.OrdinalIgnoreCase))
                    .Select(c => new Field(c.ColumnName, potential.Rows[0][c] is DBNull ? null : potential.Rows[0][c], false)));
                Store.Insert(connection, "Customers", fields);
                Store.Execute(connection, "DELETE FROM Potentials WHERE Id = @p0", idPotential);
                return Results.Ok();
            });
        });

        app.MapPost("/GetPdfForm", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            var ids = (body.Required("Id") as JsonArray ?? throw new ApiError(400, "Id must be a list.")).Select(i => i?.ToJsonString());
            var fileName = body.RequiredText("FileName");
            return Results.File(Json.Pdf([$"Form {body.Number("IdForm")}", $"File {fileName}", $"Ids {string.Join(", ", ids)}"]), "application/pdf", fileName);
        });
        app.MapPost("/GetPdfReport", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            var fileName = body.RequiredText("FileName");
            var lines = new List<string> { $"Report {body.Number("IdReport")}", $"File {fileName}" };
            foreach (var parameter in (body["Parameters"] as JsonArray ?? []).OfType<JsonObject>())
            {
                lines.Add($"{parameter.Text("Field")} = {parameter.Text("Value")}");
            }
            return Results.File(Json.Pdf(lines), "application/pdf", fileName);
        });

        app.MapPost("/Execute", async (HttpRequest request) => Execute(await Json.Body(request), settings.AssembliesFolder));

        // Row locks: one row of RowLocks per locked (Code, Id).
        app.MapPost("/GetStateRow", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            var code = body.RequiredText("Code");
            var id = body.Number("Id");
            using var connection = store.Open();
            var row = Store.Query(connection, "SELECT Process, LockDate FROM RowLocks WHERE Code = @p0 AND RowId = @p1", "RowLocks", code, id);
            return Json.Ok(new JsonObject
            {
                ["Id"] = id,
                ["Code"] = code,
                ["Locked"] = row.Rows.Count > 0,
                ["Process"] = row.Rows.Count > 0 ? row.Rows[0]["Process"].ToString() : null,
                ["LockDate"] = row.Rows.Count > 0 ? row.Rows[0]["LockDate"].ToString() : null
            });
        });
        app.MapPut("/LockRow", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            var code = body.RequiredText("Code");
            var id = body.Number("Id");
            var process = body.RequiredText("Process");
            return Transaction(store, connection =>
            {
                if (Store.Scalar(connection, "SELECT Process FROM RowLocks WHERE Code = @p0 AND RowId = @p1", code, id) is string owner && owner != process)
                {
                    throw new ApiError(409, $"The row {code} {id} is locked by {owner}.");
                }
                Store.Execute(connection, "INSERT OR REPLACE INTO RowLocks (Code, RowId, Process, LockDate) VALUES (@p0, @p1, @p2, @p3)", code, id, process, Now);
                return Results.Ok();
            });
        });
        app.MapPut("/UnlockRow", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            using var connection = store.Open();
            Store.Execute(connection, "DELETE FROM RowLocks WHERE Code = @p0 AND RowId = @p1", body.RequiredText("Code"), body.Number("Id"));
            return Results.Ok();
        });
    }

    /// <summary>
    /// Runs a public static method. AssemblyName is "Assembly.Type" (the type's full name, in the
    /// assembly named by its longest loadable prefix) or an assembly name with MethodName "Type.Method".
    /// Assemblies are looked for in the assemblies folder first, then by name.
    /// </summary>
    private static IResult Execute(JsonObject body, string folder)
    {
        var assemblyName = body.RequiredText("AssemblyName");
        var methodName = body.RequiredText("MethodName");
        var parameters = body["Params"] as JsonArray ?? [];

        var type = Type.GetType(assemblyName);
        var parts = assemblyName.Split('.');
        for (int n = parts.Length; n > 0 && type is null; n--)
        {
            var assembly = LoadAssembly(string.Join('.', parts.Take(n)), folder);
            type = assembly?.GetType(assemblyName);
            if (type is null && assembly is not null && n == parts.Length && methodName.Contains('.'))
            {
                type = assembly.GetType(methodName[..methodName.LastIndexOf('.')]);
                methodName = methodName[(methodName.LastIndexOf('.') + 1)..];
            }
        }
        if (type is null) { throw new ApiError(404, $"The library {assemblyName} cannot be loaded."); }

        foreach (var method in type.GetMethods(BindingFlags.Public | BindingFlags.Static).Where(m => m.Name == methodName && m.GetParameters().Length == parameters.Count))
        {
            object[] arguments;
            try
            {
                arguments = method.GetParameters().Select((p, i) => p.ParameterType == typeof(object)
                    ? Store.FromJson(parameters[i])
                    : parameters[i] is null ? null : parameters[i].Deserialize(p.ParameterType)).ToArray();
            }
            catch (Exception ex) when (ex is JsonException or NotSupportedException or InvalidOperationException)
            {
                continue;
            }
            object result;
            try
            {
                result = method.Invoke(null, arguments);
            }
            catch (TargetInvocationException ex)
            {
                throw new Exception($"{type.FullName}.{methodName}: {ex.InnerException?.Message}");
            }
            return Json.Ok(result is DataTable table ? Json.Rows(table) : Json.Value(result));
        }
        throw new ApiError(404, $"The library {assemblyName} has no method {methodName} with {parameters.Count} parameters of those types.");
    }

    private static Assembly LoadAssembly(string name, string folder)
    {
        var loaded = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => string.Equals(a.GetName().Name, name, StringComparison.OrdinalIgnoreCase));
        if (loaded is not null) { return loaded; }
        var file = Path.Combine(folder, name + ".dll");
        try
        {
            return File.Exists(file) ? AssemblyLoadContext.Default.LoadFromAssemblyPath(Path.GetFullPath(file)) : Assembly.Load(new AssemblyName(name));
        }
        catch (Exception ex) when (ex is FileNotFoundException or FileLoadException or BadImageFormatException or ArgumentException)
        {
            return null;
        }
    }
    #endregion Management

    #region Files
    private static void MapFiles(WebApplication app, Store store, Settings settings)
    {
        var cache = Path.Combine(settings.FilesFolder, "cache");
        var tableFiles = Path.Combine(settings.FilesFolder, "table");
        var folders = Path.GetFullPath(Path.Combine(settings.FilesFolder, "folders"));
        Directory.CreateDirectory(cache);
        Directory.CreateDirectory(tableFiles);

        string CacheFile(string key) => Path.Combine(cache, System.Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(key))));
        string UploadedFile(JsonObject body) =>
            File.Exists(CacheFile(body.RequiredText("KeyCache"))) ? CacheFile(body.RequiredText("KeyCache")) : throw new ApiError(404, $"Nothing was uploaded with the key {body.Text("KeyCache")}.");

        // <files>/folders/<FolderType>/<Subfolder>/<FileName>, never outside that folder.
        string FolderPath(JsonObject body, string fileName)
        {
            var path = Path.GetFullPath(Path.Combine(folders, body.RequiredText("FolderType"), (body.Text("Subfolder") ?? "").Replace('\\', '/').TrimStart('/'), fileName ?? ""));
            if (!path.StartsWith(folders + Path.DirectorySeparatorChar)) { throw new ApiError(400, "The path leaves the files folder."); }
            return path;
        }
        static JsonObject Info(FileInfo file) => new()
        {
            ["Name"] = file.Name,
            ["Extension"] = file.Extension,
            ["Length"] = file.Length,
            ["CreationTime"] = file.CreationTime,
            ["LastWriteTime"] = file.LastWriteTime
        };
        FileInfo ExistingFile(JsonObject body)
        {
            var file = new FileInfo(FolderPath(body, body.RequiredText("FileName")));
            return file.Exists ? file : throw new ApiError(404, $"The file {body.Text("FileName")} does not exist.");
        }

        // Uploads with the same key are appended (a file may come in blocks) until it is registered.
        app.MapPost("/UploadFile", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            var key = body.RequiredText("KeyCache");
            var bytes = (body.Required("Bytes") as JsonArray ?? throw new ApiError(400, "Bytes must be a list."))
                .Select(b => b is JsonValue v && v.TryGetValue(out int i) && i is >= 0 and <= 255 ? (byte)i : throw new ApiError(400, "Each byte must be a number from 0 to 255.")).ToArray();
            using (var stream = new FileStream(CacheFile(key), FileMode.Append)) { stream.Write(bytes); }
            return Json.Ok(key);
        });

        app.MapPost("/RegisterTableFile", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            var properties = body.Required("FileProperties") as JsonObject ?? throw new ApiError(400, "FileProperties must be an object.");
            var uploaded = UploadedFile(body);
            properties.Remove("Id");
            return Transaction(store, connection =>
            {
                var fields = properties.Where(p => p.Value is not JsonArray).Select(p => new Field(p.Key, Store.FromJson(p.Value), false)).ToList();
                var id = (long)Store.Insert(connection, "TableFiles", fields).Rows[0]["Id"];
                File.Move(uploaded, Path.Combine(tableFiles, id.ToString(CultureInfo.InvariantCulture)), true);
                properties["Id"] = id;
                return Json.Ok(properties);
            });
        });

        app.MapGet("/DownloadTableFile", (HttpRequest request) =>
        {
            var id = QueryId(request);
            var file = Path.Combine(tableFiles, id.ToString(CultureInfo.InvariantCulture));
            if (!File.Exists(file)) { throw new ApiError(404, $"The table file {id} does not exist."); }
            using var connection = store.Open();
            var row = Store.Query(connection, "SELECT * FROM TableFiles WHERE Id = @p0", "TableFiles", id);
            var name = row.Rows.Count == 0 ? null : new[] { "FileName", "Name" }.Where(row.Columns.Contains).Select(c => row.Rows[0][c] as string).FirstOrDefault(n => n is not null);
            return Results.File(File.ReadAllBytes(file), "application/octet-stream", name ?? $"{id}");
        });

        app.MapPost("/RegisterFolderFile", async (HttpRequest request) =>
        {
            var body = await Json.Body(request);
            var info = body.Required("FileInfo") as JsonObject ?? throw new ApiError(400, "FileInfo must be an object.");
            var name = info.Text("Name") ?? info.Text("FileName");
            if (string.IsNullOrWhiteSpace(name) || Path.GetFileName(name.Replace('\\', '/')) != name) { throw new ApiError(400, "FileInfo needs a plain file Name."); }
            var uploaded = UploadedFile(body);
            var target = FolderPath(body, name);
            var overwrite = body["Overwrite"] is JsonValue o && o.TryGetValue(out bool b) && b;
            if (File.Exists(target) && !overwrite) { throw new ApiError(409, $"The file {name} already exists."); }
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            File.Move(uploaded, target, true);
            return Json.Ok(Info(new FileInfo(target)));
        });

        app.MapPost("/GetFolderFiles", async (HttpRequest request) =>
        {
            var folder = new DirectoryInfo(FolderPath(await Json.Body(request), null));
            return Json.Ok(new JsonArray(folder.Exists ? folder.GetFiles().OrderBy(f => f.Name).Select(f => (JsonNode)Info(f)).ToArray() : []));
        });
        app.MapPost("/GetFolderFileInfo", async (HttpRequest request) => Json.Ok(Info(ExistingFile(await Json.Body(request)))));
        app.MapPost("/DownloadFolderFile", async (HttpRequest request) =>
        {
            var file = ExistingFile(await Json.Body(request));
            return Results.File(File.ReadAllBytes(file.FullName), "application/octet-stream", file.Name);
        });
    }
    #endregion Files
}
