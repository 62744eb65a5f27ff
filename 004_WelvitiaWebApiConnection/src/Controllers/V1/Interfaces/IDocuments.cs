using Welvitia.Core.Models;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Welvitia.WebApi.Connection.Controllers.V1.Interfaces
{
    /// <summary>
    /// Documentos
    /// <para>Clase que gestiona las peticiones de información relacionadas con documentos comerciales.</para>
    /// </summary>
    public interface IDocuments
    {
        /// <summary>
        /// Añadir en documento lineas.
        /// </summary>
        /// <param name="id">It is the identifier of note.</param>
        /// <param name="lines">request del objeto 'Lines'</param>
        /// <returns>It returns whether three lines have been deleted or modified by an external process</returns>
        Task<Note> LinesInNoteAsync(long id, List<Line> lines);

        /// <summary>
        /// Add logistic to the line in note.
        /// </summary>
        /// <param name="id">It is the identifier of the note.</param>
        /// <param name="logistic">It is LineLogistic request.</param>
        Task AddLogisticInLineAsync(long id, List<LineLogistic> logistic);

        /// <summary>
        /// Update logistic to the line in note.
        /// </summary>
        /// <param name="id">It is the identifier of the note.</param>
        /// <param name="logistic">It is LineLogistic request.</param>
        Task UpdateLogisticInLineAsync(long id, List<LineLogistic> logistic);

        /// <summary>
        /// Close the Note.
        /// </summary>
        /// <param name="id">It is the identifier of the note.</param>
        /// <param name="reasonCode">It is the reason code</param>
        /// <param name="reasonDescription">It is the reason description</param>
        Task CloseNoteAsync(long id, short reasonCode, string reasonDescription);

        /// <summary>
        /// Create purchase invoice.
        /// </summary>
        /// <param name="invoice">It is the purchase invoice model.</param>
        /// <returns>if it success then the service returns the id generated new.</returns>
        Task<long> CreatePurchaseInvoiceAsync(PurchaseInvoice invoice);

        /// <summary>
        /// Create purchase invoice with notes.
        /// </summary>
        /// <param name="notes">It is the list of references to be invoiced.</param>
        /// <param name="invoice">It is the purchase invoice model.</param>
        /// <returns>if it success then the service returns the id generated new.</returns>
        Task<long> CreatePurchaseInvoiceWithNotesAsync(List<Note> notes, PurchaseInvoice invoice);

        /// <summary>
        /// Create sales invoice.
        /// </summary>
        /// <param name="invoice">It is the sales invoice model.</param>
        /// <returns>if it success then the service returns the id generated new.</returns>
        Task<long> CreateSalesInvoiceAsync(SalesInvoice invoice);

        /// <summary>
        /// Create sales invoice with notes.
        /// </summary>
        /// <param name="notes">It is the list of references to be invoiced.</param>
        /// <param name="invoice">It is the sales invoice model.</param>
        /// <returns>if it success then the service returns the id generated new.</returns>
        Task<long> CreateSalesInvoiceWithNotesAsync(List<Note> notes, SalesInvoice invoice);

        /// <summary>
        /// Deliver Order
        /// </summary>
        /// <param name="note">order note model</param>
        /// <returns>if it success then the service returns the Id generated new.</returns>
        Task<long> DeliverOrderAsync(Note note);

        /// <summary>
        /// Deliver Note.
        /// </summary>
        /// <param name="id">Identifier of note to deliver.</param>
        /// <param name="deliveryDate">The date when the note order is delivered.</param>
        /// <returns>if it success then the service returns the id generated new.</returns>
        Task<long> DeliverNoteAsync(long id, System.DateTime deliveryDate);

        /// <summary>
        /// Generar servicios rate query single.
        /// </summary>
        /// <param name="rateQuery">request del objeto 'Ratequery'</param>
        /// <returns>
        ///   <para>If it success it returns a List of InfoProduct.</para>       
        /// </returns>        
        Task<List<InfoProduct>> GetRatesQueryAsync(RateQuery rateQuery);

        /// <summary>
        /// Generar servicios rate query multiple.
        /// </summary>
        /// <param name="rateQueries">request list del objeto 'Ratequery'</param>
        /// <returns>
        ///   <para>If it success it returns a List of InfoProduct.</para>        
        /// </returns>        
        Task<List<InfoProduct>> GetRatesQueriesAsync(List<RateQuery> rateQueries);

        /// <summary>
        /// Invoice send by email. 
        /// Send the invoice generated in another process (invoice pattern process execution" to email address.
        /// </summary>
        /// <param name="id">It is ID of the invoice.</param>
        /// <returns>If it success the invoice are sent by email.</returns>   
        Task InvoiceSendByEmailAsync(long id);

        /// <summary>
        /// Get a note.
        /// </summary>
        /// <param name="id">Id of note</param>
        /// <returns>Note</returns>
        Task<Note> GetNoteAsync(long id);
        
        /// <summary>
        /// Create a note.
        /// </summary>
        /// <param name="note">Note</param>
        /// <returns>Generated note id</returns>
        Task<long> CreateNoteAsync(Note note);

        /// <summary>
        /// Update a note.
        /// </summary>
        /// <param name="note">Note</param>
        /// <returns>updated note id</returns>
        Task<long> UpdateNoteAsync(Note note);

        /// <summary>
        /// Delete note.
        /// </summary>
        /// <param name="id">Id of the note.</param>
        Task DeleteNoteAsync(long id);

        /// <summary>
        /// Transfer the note to the stock provided, according to the parameters of the note.
        /// </summary>
        /// <param name="data">PortfolioTransfer model</param>
        /// <returns>It returns the id of the generated note.</returns>
        Task<int> TransferToPortfolioAsync(PortfolioTransfer data);
    }
}
