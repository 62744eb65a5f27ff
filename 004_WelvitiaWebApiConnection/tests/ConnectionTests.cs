/*
 * Tests of the WebApi connection client, grouped by area: configuration, management, documents,
 * manufacturing, services, and the client's own rules. Most tests first seed rows through
 * Management.CreateDataAsync using the Row and F helpers, then call the operation under test, and
 * assert only at the end so each step's result is kept. Every access to V1 builds a fresh
 * Connection from the fixture's address and API key, so no client state carries between calls.
 * Calls with no matching read operation are checked only to complete without an error.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Welvitia.Core;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Models;
using Welvitia.WebApi.Connection.Controllers.V1;
using Xunit;

using Data = Welvitia.Core.Models.Data;
using FileInfo = Welvitia.Core.Models.FileInfo;

namespace Welvitia.WebApi.Connection.Tests
{
    /// <summary>
    /// One test per job of the client, through <c>new Connection(address, apikey).V1/V2</c> against the
    /// WebApi stand-in, then the client's own rules (URL, dates, errors). The tests share one stand-in
    /// store, so each uses its own rows.
    /// </summary>
    public class ConnectionTests : IClassFixture<WebApiFixture>
    {
        /// <summary>
        /// xUnit creates the fixture once and hands the same instance to every test in the class.
        /// </summary>
        private readonly WebApiFixture fixture;

        public ConnectionTests(WebApiFixture fixture)
        {
            this.fixture = fixture;
        }

        /// <summary>
        /// A new Connection is built on each access, so a test cannot depend on an earlier client
        /// object.
        /// </summary>
        private IControllerV1 V1 => new Connection(fixture.Address, WebApiFixture.ApiKey).V1;

        /// <summary>
        /// The key flag defaults to false, so only fields passed with true are marked as keys.
        /// </summary>
        private static DataField F(string field, object value, bool isKey = false) => new DataField(field, value, isKey);

        private static Data Row(string table, params DataField[] fields) => new Data { Table = table, Fields = fields.ToList() };

        /// <summary>
        /// Creates a single row and reads "Id" from the first returned row. The cast expects the
        /// server to return the generated id as a long.
        /// </summary>
        private async Task<long> Insert(string table, params DataField[] fields) =>
            (long)(await V1.Management.CreateDataAsync(new List<Data> { Row(table, fields) }))[0]["Id"].Value;

        /// <summary>
        /// Copies from the stream's current position to its end into a byte array.
        /// </summary>
        private static byte[] Bytes(Stream stream)
        {
            var memory = new MemoryStream();
            stream.CopyTo(memory);
            return memory.ToArray();
        }

        /// <summary>
        /// A sales order dated 2024-03-01 with one line of quantity 2 for each code given.
        /// </summary>
        private static Note NewNote(string serialCode, params string[] codes) => new Note
        {
            Type = NoteType.SalesOrder,
            Date = new DateTime(2024, 3, 1),
            SerialCode = serialCode,
            Lines = codes.Select(code => new Line { Code = code, Quantity = 2 }).ToList()
        };

        /// <summary>
        /// Every logistic line gets the same location code, so only the serial numbers differ.
        /// </summary>
        private static List<LineLogistic> Logistic(params string[] serials) =>
            serials.Select(serial => new LineLogistic { SerialNumber = serial, LocationStoreCode = "A1" }).ToList();

        #region Configuration
        [Fact]
        public async Task EnvironmentParameters_EachApiVersionReadsItsOwn()
        {
            // The two rows share a table and are told apart by their ApiVersion key, 1 and 2.
            await V1.Management.CreateDataAsync(new List<Data>
            {
                Row("EnvironmentParameters", F("ApiVersion", 1L, true), F("Company", "Welvitia Uno")),
                Row("EnvironmentParameters", F("ApiVersion", 2L, true), F("Company", "Welvitia Dos"))
            });
            var connection = new Connection(fixture.Address, WebApiFixture.ApiKey);

            // The V1 and V2 controllers of one connection each read their own row.
            Assert.Equal("Welvitia Uno", (await connection.V1.Configuration.GetEnvironmentParametersAsync()).Company);
            Assert.Equal("Welvitia Dos", (await connection.V2.Configuration.GetEnvironmentParametersAsync()).Company);
        }

        [Fact]
        public async Task GetParameter_AddressIsTrimmedAndLosesItsTrailingSlash()
        {
            await V1.Management.CreateDataAsync(new List<Data> { Row("Parameters", F("Name", "Currency", true), F("Value", "EUR")) });

            // The surrounding spaces and trailing slash must be removed, or the request URL would
            // not reach the route.
            var connection = new Connection($"  {fixture.Address}/  ", WebApiFixture.ApiKey);

            Assert.Equal("EUR", await connection.V1.Configuration.GetParameterAsync("Currency"));
        }

        [Fact]
        public async Task UserApiKey_GivenForAccountAndKeptWhenPasswordIsRegenerated()
        {
            await Insert("Users", F("Account", "ana"), F("Password", "first"), F("GroupId", 3L));

            // The key is asked for with group 3, the same group the user row was given.
            var key = await V1.Configuration.GetUserAPIKeyAsync("ana", "first", 3);
            var password = await V1.Configuration.AccountPasswordRegenerateAsync("ana");

            // The regenerated password is returned to the caller and differs from the old one.
            Assert.NotEqual("first", password);
            // The new password is the stored one: it gives the same key.
            Assert.Equal(key, await V1.Configuration.GetUserAPIKeyAsync("ana", password, 3));
        }

        [Fact]
        public async Task Kpi_ValueFromItsQueryAndListed()
        {
            await V1.Management.CreateDataAsync(new List<Data> { Row("Sales", F("Amount", 5L)), Row("Sales", F("Amount", 7L)) });
            var id = await Insert("Kpis", F("Name", "Total ventas"), F("Query", "SELECT sum(Amount) FROM Sales"));

            // The KPI query sums 5 + 7 and the value comes back as the text "12".
            Assert.Equal("12", await V1.Configuration.GetKpiControlAsync((int)id));
            Assert.Contains((await V1.Configuration.GetKpiListAsync()).Rows.Cast<DataRow>(), row => (string)row["Name"] == "Total ventas");
        }

        [Fact]
        public async Task Webhook_CreatedListedAndStatusChanged()
        {
            var subscription = new EventSubscription { Name = "Clientes", Type = EventType.Update, Table = "Customers", Url = fixture.Address + "/hook" };

            // The subscription id comes back as a string and is parsed to long for the lookup.
            var id = long.Parse(await V1.Configuration.CreateWebhookSubscriptionAsync(subscription));

            var listed = (await V1.Configuration.GetWebhookSubscriptionAsync()).Single(item => item.Id == id);
            Assert.Equal(("Customers", EventType.Update), (listed.Table, listed.Type));
            // No client call reads the status back: the call is checked to be accepted.
            await V1.Configuration.ChangeStatusWebhookSubscriptionAsync(id, true);
        }
        #endregion Configuration

        #region Management
        [Fact]
        public async Task Data_CreateReadUpdateDelete()
        {
            // The Id key is sent as null, and the server fills it in the row it returns.
            var created = await V1.Management.CreateDataAsync(new List<Data> { Row("Articles", F("Id", null, true), F("Name", "Mesa"), F("Price", 10.5)) });
            var id = (long)created[0]["Id"].Value;

            var updated = await V1.Management.UpdateDataAsync(new List<Data> { Row("Articles", F("Id", id, true), F("Name", "Silla")) });
            var read = await V1.Management.GetDataAsync("Articles", "Id, Name, Price", $"Id = {id}");
            await V1.Management.DeleteDataAsync(new List<Data> { Row("Articles", F("Id", id, true)) });

            Assert.Equal("Silla", updated.Single()["Name"].Value);
            // Price keeps 10.5 because the update sent only Name.
            Assert.Equal(new object[] { id, "Silla", 10.5 }, read.Single().Fields.Select(field => field.Value));
            // After the delete, the same filter returns no rows.
            Assert.Empty(await V1.Management.GetDataAsync("Articles", "*", $"Id = {id}"));
        }

        [Fact]
        public async Task Query_AndDataTable_ReturnTheRowsAskedFor()
        {
            await V1.Management.CreateDataAsync(new List<Data> { Row("Stock", F("Code", "A"), F("Units", 4L)), Row("Stock", F("Code", "B"), F("Units", 9L)) });

            // Units > 5 selects only B (9 units), and Units < 5 selects only A (4 units).
            var query = await V1.Management.GetQueryAsync("SELECT Code, Units FROM Stock WHERE Units > 5");
            var table = await V1.Management.GetDataTableAsync("Stock", "Code", "Units < 5", "Code");

            // A numeric column comes back as a number.
            Assert.Equal(new object[] { "B", 9L }, query.Rows.Cast<DataRow>().Single().ItemArray);
            Assert.Equal("A", table.Rows.Cast<DataRow>().Single()["Code"]);
        }

        [Fact]
        public async Task Execute_RunsALibraryMethodOnTheServer()
        {
            Assert.Equal("http://host", await V1.Management.ExecuteAsync("Welvitia.Core.Strings", "SubstringEndsWith", "http://host/", "/"));
        }

        [Fact]
        public async Task TableFile_UploadedRegisteredAndDownloadedWithTheSameBytes()
        {
            // 300 values that wrap at 256, so each fits in a byte while the upload takes ints.
            var bytes = Enumerable.Range(0, 300).Select(i => i % 256).ToArray();

            await V1.Management.UploadFileAsync("table-key", bytes);
            // The file is registered under the same key it was uploaded with.
            var properties = await V1.Management.RegisterTableFileAsync("table-key", new TableFileProperties { FileName = "foto.bin" });

            using (var file = await V1.Management.DownloadTableFileAsync((int)properties.Id))
            {
                Assert.Equal(bytes.Select(b => (byte)b), Bytes(file));
            }
        }

        [Fact]
        public async Task FolderFile_RegisteredListedAndDownloaded()
        {
            var content = Encoding.UTF8.GetBytes("plantilla de ventas");
            var folder = FilesFolderType.Templates;

            // The bytes are widened to ints because the upload takes an int array.
            await V1.Management.UploadFileAsync("folder-key", content.Select(b => (int)b).ToArray());
            var registered = await V1.Management.RegisterFolderFileAsync("folder-key", folder, "Ventas", new FileInfo { Name = "ventas.txt" });

            // The registered length equals the uploaded byte count.
            Assert.Equal(content.Length, registered.Length);
            Assert.Equal("ventas.txt", (await V1.Management.GetFolderFilesAsync(folder, "Ventas")).Single().Name);
            Assert.Equal(content.Length, (await V1.Management.GetFolderFileInfoAsync(folder, "Ventas", "ventas.txt")).Length);
            using (var file = await V1.Management.DownloadFolderFileAsync(folder, "Ventas", "ventas.txt"))
            {
                Assert.Equal(content, Bytes(file));
            }
        }

        [Fact]
        public async Task RowLock_LockedByAProcessThenUnlocked()
        {
            // The method is called by its name as it stands, with row 7 of "CLI" and the process
            // name "facturacion".
            await V1.Management.LockRowAsyncAsync("CLI", 7, "facturacion");

            var locked = await V1.Management.GetStateRowAsync("CLI", 7);
            await V1.Management.UnlockRowAsync("CLI", 7);

            // While locked, the state reports both the lock and the process that holds it.
            Assert.Equal((true, "facturacion"), (locked.Locked, locked.Process));
            Assert.False((await V1.Management.GetStateRowAsync("CLI", 7)).Locked);
        }

        [Fact]
        public async Task Notification_AddedToAUser()
        {
            var userId = await Insert("Users", F("Account", "luis"), F("Password", "x"));

            // The user id is narrowed to short because AddNotificationAsync takes a short.
            var notification = await V1.Management.AddNotificationAsync((short)userId, new Notification { Message = "Pedido listo" });

            Assert.Equal("Pedido listo", notification.Message);
        }

        [Fact]
        public async Task Potential_BecomesCustomerWithTheGivenCode()
        {
            var id = await Insert("Potentials", F("Name", "Bodegas Sur"));

            await V1.Management.ConvertPotentialToCustomerAsync(id, "C0001");

            // After conversion the name appears under the new customer code, and the potential row
            // is gone.
            Assert.Equal("Bodegas Sur", (await V1.Management.GetDataAsync("Customers", "Name", "Code = 'C0001'")).Single()["Name"].Value);
            Assert.Empty(await V1.Management.GetDataAsync("Potentials", "*", $"Id = {id}"));
        }

        [Fact]
        public async Task Pdf_FormAndReportCarryTheirParameters()
        {
            using (var form = await V1.Management.GetPdfFormAsync(3, "albaran.pdf", new List<long> { 11, 12 }))
            using (var report = await V1.Management.GetPdfReportAsync(4, "ventas.pdf", new List<DataField> { F("Year", 2024L) }))
            {
                var formText = Encoding.ASCII.GetString(Bytes(form));
                var reportText = Encoding.ASCII.GetString(Bytes(report));

                // Each stream is a PDF, and its text shows the ids or parameters that were sent.
                Assert.StartsWith("%PDF", formText);
                Assert.Contains("(Ids 11, 12)", formText);
                Assert.Contains("(Year = 2024)", reportText);
            }
        }
        #endregion Management

        #region Documents
        [Fact]
        public async Task Note_CreatedReadUpdatedGivenLinesClosedAndDeleted()
        {
            var note = NewNote("A", "P1");
            note.Fields = new List<DataField> { F("Collected", new DateTime(2024, 7, 1, 9, 0, 0)) };
            var id = await V1.Documents.CreateNoteAsync(note);

            var read = await V1.Documents.GetNoteAsync(id);
            read.SerialCode = "B";
            // Updating returns the same id that was updated.
            Assert.Equal(id, await V1.Documents.UpdateNoteAsync(read));
            var withLines = await V1.Documents.LinesInNoteAsync(id, new List<Line> { new Line { Code = "P2", Quantity = 1 } });
            await V1.Documents.CloseNoteAsync(id, 1, "Anulado");
            await V1.Documents.DeleteNoteAsync(id);

            Assert.Equal((NoteType.SalesOrder, new DateTime(2024, 3, 1)), (read.Type, read.Date));
            // A date field is sent as SQL date text and stored as the date it holds.
            Assert.Equal("2024-07-01 09:00:00", read.Fields.Single().Value);
            Assert.Equal("B", withLines.SerialCode);
            Assert.Equal(new[] { "P1", "P2" }, withLines.Lines.Select(line => line.Code));
            // After the delete, reading the note throws a HandledException coded NotFound.
            Assert.Equal(HandledExceptionCodes.NotFound, (await Assert.ThrowsAsync<HandledException>(() => V1.Documents.GetNoteAsync(id))).Code);
        }

        [Fact]
        public async Task NoteLogistic_AddedThenReplaced()
        {
            // No client call reads logistic lines back: each call is checked to be accepted.
            await V1.Documents.AddLogisticInLineAsync(501, Logistic("S1", "S2"));
            // The second call sends a different serial, replacing the lines added before.
            await V1.Documents.UpdateLogisticInLineAsync(501, Logistic("S3"));
        }

        [Fact]
        public async Task Delivery_OfAStoredNoteAndOfAnOrder()
        {
            var orderId = await V1.Documents.CreateNoteAsync(NewNote("P", "P1"));

            // Delivering a stored order on a date gives a new note id whose lines come from the
            // order.
            var deliveryId = await V1.Documents.DeliverNoteAsync(orderId, new DateTime(2024, 4, 2));
            // An order that was never stored can also be delivered directly.
            var directId = await V1.Documents.DeliverOrderAsync(NewNote("Q", "P9"));

            Assert.Equal("P1", (await V1.Documents.GetNoteAsync(deliveryId)).Lines.Single().Code);
            Assert.Equal("P9", (await V1.Documents.GetNoteAsync(directId)).Lines.Single().Code);
        }

        [Fact]
        public async Task Invoice_CreatedWithItsNotesAndSentByEmail()
        {
            var noteId = await V1.Documents.CreateNoteAsync(NewNote("F", "P1"));

            // The note is referenced by its Id alone.
            var salesId = await V1.Documents.CreateSalesInvoiceWithNotesAsync(new List<Note> { new Note { Id = noteId } }, new SalesInvoice());
            var purchaseId = await V1.Documents.CreatePurchaseInvoiceAsync(new PurchaseInvoice());

            // No client call reads an invoice back; sending each one by email takes the id the call gave.
            await V1.Documents.InvoiceSendByEmailAsync(salesId);
            await V1.Documents.InvoiceSendByEmailAsync(purchaseId);
        }

        [Fact]
        public async Task Rates_OneQueryAndSeveral()
        {
            await V1.Management.CreateDataAsync(new List<Data> { Row("Rates", F("ProductCode", "R1"), F("Price", 2.5)), Row("Rates", F("ProductCode", "R2"), F("Price", 4.25)) });

            var one = await V1.Documents.GetRatesQueryAsync(new RateQuery { ProductCode = "R1" });
            var both = await V1.Documents.GetRatesQueriesAsync(new List<RateQuery> { new RateQuery { ProductCode = "R2" }, new RateQuery { ProductCode = "R1" } });

            Assert.Equal(2.5m, one.Single().Price);
            // Results come in the order of the queries, R2 then R1, and prices read back as
            // decimals.
            Assert.Equal(new[] { ("R2", 4.25m), ("R1", 2.5m) }, both.Select(product => (product.ProductCode, product.Price)));
        }

        [Fact]
        public async Task Portfolio_TransferGivesTheServersId()
        {
            // A nonzero id shows the server assigned one.
            Assert.NotEqual(0, await V1.Documents.TransferToPortfolioAsync(new PortfolioTransfer()));
        }
        #endregion Documents

        [Fact]
        public async Task ManufacturingLogistic_OfOrderAndOfComponent()
        {
            // No client call reads logistic lines back: each call is checked to be accepted.
            await V1.Manufacturing.AddLogisticInOrderAsync(900, Logistic("M1", "M2"));
            // Each update call replaces what the matching add call sent.
            await V1.Manufacturing.UpdateLogisticInOrderAsync(900, Logistic("M3"));
            await V1.Manufacturing.AddLogisticInComponentAsync(900, Logistic("C1"));
            await V1.Manufacturing.UpdateLogisticInComponentAsync(900, Logistic("C2"));
        }

        [Fact]
        public async Task WorkOrder_CreatedReadUpdatedAndDeleted()
        {
            var id = await V1.Services.CreateWorkOrderAsync(new WorkOrder { Description = "Revisión caldera", StartDate = new DateTime(2024, 5, 6) });

            var read = await V1.Services.GetWorkOrderAsync(id);
            read.Description = "Cambio de quemador";
            // Updating returns the id of the order that was updated.
            Assert.Equal(id, await V1.Services.UpdateWorkOrderAsync(read));
            var updated = await V1.Services.GetWorkOrderAsync(id);
            await V1.Services.DeleteWorkOrderAsync(id);

            Assert.Equal(new DateTime(2024, 5, 6), read.StartDate);
            Assert.Equal("Cambio de quemador", updated.Description);
            // After the delete, reading the order throws a HandledException coded NotFound.
            Assert.Equal(HandledExceptionCodes.NotFound, (await Assert.ThrowsAsync<HandledException>(() => V1.Services.GetWorkOrderAsync(id))).Code);
        }

        #region Client rules
        [Fact]
        public async Task DateFields_AreSentAsSqlDateText()
        {
            var sent = F("Sent", new DateTime(2024, 1, 31, 10, 30, 0));

            var created = await V1.Management.CreateDataAsync(new List<Data> { Row("Mails", F("Subject", "Aviso"), sent) });

            // The caller's field now holds the SQL date text, and the server stores the date it reads from it.
            Assert.Equal("'2024-01-31 10:30:00'", sent.Value);
            // The server returns the stored date as text without quotes.
            Assert.Equal("2024-01-31 10:30:00", created.Single()["Sent"].Value);
        }

        [Fact]
        public async Task Errors_ServerCodeGivesHandledException_OtherwiseException()
        {
            var unauthorized = await Assert.ThrowsAsync<HandledException>(() => new Connection(fixture.Address, "wrong-key").V1.Configuration.GetKpiListAsync());
            // 500 is no HandledExceptionCodes value: the server's message comes in a plain Exception.
            var serverError = await Assert.ThrowsAsync<Exception>(() => V1.Management.ExecuteAsync("Welvitia.Core.Strings", "SubstringEndsWith", null, null));
            // Without the server's error body, the HTTP status is the message.
            var noBody = await Assert.ThrowsAsync<Exception>(() => new Connection(fixture.Address + "/updatetpv", WebApiFixture.ApiKey).V1.Documents.GetNoteAsync(1));

            // A wrong API key yields the Unauthorized code and the server's message.
            Assert.Equal((HandledExceptionCodes?)HandledExceptionCodes.Unauthorized, unauthorized.Code);
            Assert.Equal("The API key is not valid.", unauthorized.Message);
            Assert.Contains("SubstringEndsWith", serverError.Message);
            // An address with an extra path segment reaches no route, so the message is the status
            // code, " : ", and the status name.
            Assert.Equal("404 : NotFound", noBody.Message);
        }
        #endregion Client rules
    }
}
