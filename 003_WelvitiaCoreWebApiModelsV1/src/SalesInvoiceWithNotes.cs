/*
 * Groups a SalesInvoice with a list of Note objects; neither is JsonRequired.
 */
using Welvitia.Core.Models;
using System.Collections.Generic;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class SalesInvoiceWithNotes
    {
        public List<Note> Notes { get; set; }
        public SalesInvoice SalesInvoice { get; set; }
    }
}
