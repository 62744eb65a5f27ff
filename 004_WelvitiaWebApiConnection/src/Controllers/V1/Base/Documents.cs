/*
 * Sends document operations to the V1 web API over HTTP. These cover notes, lines, logistics,
 * invoices, deliveries, rate queries, e-mailing and portfolio transfers. Each method appends its
 * endpoint path to the connection URL from the shared settings and serializes either a request
 * model or the caller's object to JSON. It hands that JSON, with the API key, to HttpServiceHelper
 * and returns what the helper gives back. Nothing is kept between calls except the settings, so
 * the methods need no particular call order. Only the note create and update paths run
 * FormatterHelper before serializing.
 */
using Welvitia.Core;
using Welvitia.Core.Models;
using Welvitia.Core.WebApi.Models.V1;
using Welvitia.WebApi.Connection.Controllers.V1.Interfaces;
using Welvitia.WebApi.Connection.Enums;
using Welvitia.WebApi.Connection.Helpers;
using Welvitia.WebApi.Connection.Models;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Welvitia.WebApi.Connection.Controllers.V1.Base
{
    /// <summary>
    /// Built around one ConnectionSettings instance that every method reads from.
    /// </summary>
    internal class Documents : IDocuments
    {
        /// <summary>
        /// ConnectionUrl and Apikey are read from this on every request rather than copied in the
        /// constructor, so each URL is built at call time.
        /// </summary>
        private readonly ConnectionSettings connectionSettings;

        public Documents(ConnectionSettings connectionSettings)
        {
            this.connectionSettings = connectionSettings;
        }


        /// <summary>
        /// Wraps the note id and its lines in a LineModel and returns the Note deserialized from
        /// the JSON reply.
        /// </summary>
        public async Task<Core.Models.Note> LinesInNoteAsync(long id, List<Core.Models.Line> lines)
        {
            return await HttpServiceHelper.PostAsync<Core.Models.Note>(connectionSettings.ConnectionUrl + "/LinesInNote", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new LineModel() { Id = id, Lines = lines }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        /// <summary>
        /// The int from the POST is awaited and then dropped, so the caller sees only completion or
        /// an exception raised from the helper.
        /// </summary>
        public async Task AddLogisticInLineAsync(long id, List<Core.Models.LineLogistic> logistic)
        {
            await HttpServiceHelper.PostAsync<int>(connectionSettings.ConnectionUrl + "/LogisticInLine", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new LineLogisticModel() { Id = id, LinesLogistic = logistic }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        /// <summary>
        /// Same endpoint and body as AddLogisticInLineAsync, but sent with PUT and without a
        /// response format argument.
        /// </summary>
        public async Task UpdateLogisticInLineAsync(long id, List<Core.Models.LineLogistic> logistic)
        {
            await HttpServiceHelper.PutAsync<int>(connectionSettings.ConnectionUrl + "/LogisticInLine", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new LineLogisticModel() { Id = id, LinesLogistic = logistic }));
        }

        /// <summary>
        /// The reason code and description travel together in one CloseNote body, and the untyped
        /// PUT overload returns nothing to the caller.
        /// </summary>
        public async Task CloseNoteAsync(long id, short reasonCode, string reasonDescription)
        {
            await HttpServiceHelper.PutAsync(connectionSettings.ConnectionUrl + "/CloseNote", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new CloseNote() { Id = id, ReasonCode = reasonCode, ReasonDescription = reasonDescription }));
        }

        public async Task<long> CreatePurchaseInvoiceAsync(PurchaseInvoice invoice)
        {
            return await HttpServiceHelper.PostAsync<long>(connectionSettings.ConnectionUrl + "/PurchaseInvoice", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(invoice), Core.WebApi.Enums.ResponseFormat.Json);
        }

        /// <summary>
        /// Notes and invoice are combined into one PurchaseInvoiceWithNotes body, so both reach the
        /// server in a single request.
        /// </summary>
        public async Task<long> CreatePurchaseInvoiceWithNotesAsync(List<Core.Models.Note> notes, PurchaseInvoice invoice)
        {
            return await HttpServiceHelper.PostAsync<long>(connectionSettings.ConnectionUrl + "/PurchaseInvoiceWithNotes", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new PurchaseInvoiceWithNotes() { Notes = notes, PurchaseInvoice = invoice }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task<long> CreateSalesInvoiceAsync(SalesInvoice invoice)
        {
            return await HttpServiceHelper.PostAsync<long>(connectionSettings.ConnectionUrl + "/SalesInvoice", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(invoice), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task<long> CreateSalesInvoiceWithNotesAsync(List<Core.Models.Note> notes, SalesInvoice invoice)
        {
            return await HttpServiceHelper.PostAsync<long>(connectionSettings.ConnectionUrl + "/SalesInvoiceWithNotes", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new SalesInvoiceWithNotes() { Notes = notes, SalesInvoice = invoice }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task<long> DeliverOrderAsync(Core.Models.Note note)
        {
            return await HttpServiceHelper.PostAsync<long>(connectionSettings.ConnectionUrl + "/DeliverOrder", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(note), Core.WebApi.Enums.ResponseFormat.Json);
        }

        /// <summary>
        /// Sends only the id and delivery date, whereas DeliverOrderAsync serializes the whole
        /// note.
        /// </summary>
        public async Task<long> DeliverNoteAsync(long id, DateTime deliveryDate)
        {
            return await HttpServiceHelper.PostAsync<long>(connectionSettings.ConnectionUrl + "/DeliverNote", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new DeliveryNoteModel() { Id = id, DeliveryDate = deliveryDate }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task<List<InfoProduct>?> GetRatesQueryAsync(RateQuery rateQuery)
        {
            return await HttpServiceHelper.PostAsync<List<InfoProduct>?>(connectionSettings.ConnectionUrl + "/GetRatesQuery", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(rateQuery), Core.WebApi.Enums.ResponseFormat.Json);
        }

        /// <summary>
        /// The whole list goes out as one JSON array in a single request, and the reply is one flat
        /// InfoProduct list that may be null.
        /// </summary>
        public async Task<List<InfoProduct>?> GetRatesQueriesAsync(List<RateQuery> rateQueries)
        {
            return await HttpServiceHelper.PostAsync<List<InfoProduct>?>(connectionSettings.ConnectionUrl + "/GetRatesQueries", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(rateQueries), Core.WebApi.Enums.ResponseFormat.Json);
        }

        /// <summary>
        /// The id goes in the query string, so id 42 gives ConnectionUrl +
        /// "/InvoiceSendByEmail?Id=42". The body is only the JSON form of an empty string.
        /// </summary>
        public async Task InvoiceSendByEmailAsync(long id)
        {
            await HttpServiceHelper.PostAsync($"{connectionSettings.ConnectionUrl}/InvoiceSendByEmail?Id={id}", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(string.Empty));
        }

        public async Task<Core.Models.Note?> GetNoteAsync(long id)
        {
            return await HttpServiceHelper.GetAsync<Core.Models.Note>($"{connectionSettings.ConnectionUrl}/Note?Id={id}", connectionSettings.Apikey, VersionController.V1);
        }

        /// <summary>
        /// note must not be null. note.Fields is read before any request, so a null note throws
        /// NullReferenceException locally.
        /// </summary>
        public async Task<long> CreateNoteAsync(Core.Models.Note note)
        {
            var url = connectionSettings.ConnectionUrl + "/Note";
            // Runs before serialization so that whatever the formatter does to the fields shows up
            // in the JSON sent. Reversing the two steps would send the fields unformatted.
            FormatterHelper.FormatterFields(note.Fields);
            return await HttpServiceHelper.PostAsync<long>(url, connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(note), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task<long> UpdateNoteAsync(Core.Models.Note note)
        {
            var url = connectionSettings.ConnectionUrl + "/Note";
            FormatterHelper.FormatterFields(note.Fields);
            return await HttpServiceHelper.PostAsync<long>(url, connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(note), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task DeleteNoteAsync(long id)
        {
            // Targets the same /Note path as the create and read calls, with the id in the query
            // string and a serialized empty string as the body.
            await HttpServiceHelper.DeleteAsync($"{connectionSettings.ConnectionUrl}/Note?Id={id}", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(string.Empty));
        }
        public async Task<int> TransferToPortfolioAsync(PortfolioTransfer data)
        {
            return await HttpServiceHelper.PostAsync<int>(connectionSettings.ConnectionUrl + "/TransferToPortfolio", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(data), Core.WebApi.Enums.ResponseFormat.Json);
        }
    }
}
