/*
 * Converts a NoteInternal into a Note with its lines converted one by one, and clears the
 * identity, audit and link fields of a NoteInternal in place.
 */
using Welvitia.Core.Models;
using System.Collections.Generic;

namespace Welvitia.Core
{
    public static class NoteInternalExtension
    {
        public static Note ToNote(this NoteInternal value)
        {
            Note note = new Note();
            // Lines is in the excluded list and is rebuilt below with ToLine for each line. When
            // value.Lines is null, the Note keeps whatever Lines its constructor sets.
            Reflection.SetPropertiesValues(value, note, new string[] { "Lines" });
            if (value.Lines != null)
            {
                note.Lines = new List<Line>();
                foreach (LineInternal lineInternal in value.Lines)
                {
                    note.Lines.Add(lineInternal.ToLine());
                }
            }
            return note;
        }

        /// <summary>
        /// Changes the same instance and returns it, so the call can be chained; any field not
        /// listed here is left as it is.
        /// </summary>
        public static NoteInternal ResetModelNote(this NoteInternal value)
        {
            value.Id = null;
            value.NumInterno = null;
            value.IdExpedicion = null;
            value.CodMotivo = null;
            value.CreationUserId = null;
            value.CreationDate = null;
            value.ModificationUserId = null;
            value.ModificationDate = null;
            value.Impreso = false;
            value.ExistenArchivos = false;
            value.FechaAceptacion = null;
            value.FirmaAceptacion = null;
            value.MaintenanceDate = null;
            value.InvoiceID = null;
            value.IdOrdenFabricacion = null;
            value.PedidoConEntregas = false;
            return value;
        }
    }
}
