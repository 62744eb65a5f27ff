/*
 * Converts note data between the lists and DataSet tables used for storage and the NoteInternal,
 * LineInternal and LineLogisticInternal models. ConvertToNoteInternal reads the header from the
 * first row of "Notas" and then calls the private loaders for payments, lines, analytical entries
 * and quotations, each of which fills one property of the same note and returns it. Load_Lines
 * passes each row of "Lineas" to LineInternalFromDataRow, which reads the fields for the line's
 * type and, for product lines, gathers logistics and analytical rows by their IdLinea.
 * LineValuesByDefault fills a missing print-detail value on a line row.
 */
using Welvitia.Core.Models;
using System.Collections.Generic;

namespace Welvitia.Core
{
    public class NotesIOInternal
    {
        /// <summary>
        /// Builds a new internal item per source item, in the same order, by copying values with
        /// Reflection.SetPropertiesValues. A null list gives null rather than an empty list, and an
        /// empty list gives an empty list.
        /// </summary>
        public static List<LineLogisticInternal> ConvertToInternalLogistics(List<LineLogistic> logistics)
        {
            // Callers get null back for null input, so they must check for null before iterating
            // the result.
            if (logistics == null) return null;

            List<LineLogisticInternal> logisticsInternal = new List<LineLogisticInternal>();
            foreach (LineLogistic logistic in logistics)
            {
                LineLogisticInternal logisticInternal = new LineLogisticInternal();
                Reflection.SetPropertiesValues(logistic, logisticInternal);
                logisticsInternal.Add(logisticInternal);
            }

            return logisticsInternal;
        }

        /// <summary>
        /// Does the reverse of ConvertToInternalLogistics, calling ToLogistic on each internal item
        /// and keeping the order. As there, null input yields null and an empty list yields an
        /// empty list.
        /// </summary>
        public static List<LineLogistic> ConvertFromInternalLogistics(List<LineLogisticInternal> logisticsInternal)
        {
            if (logisticsInternal == null) return null;

            List<LineLogistic> logistics = new List<LineLogistic>();
            foreach (LineLogisticInternal logisticInternal in logisticsInternal)
            {
                logistics.Add(logisticInternal.ToLogistic());
            }

            return logistics;
        }

        /// <summary>
        /// With a null DataSet the result is a fresh NoteInternal with nothing loaded, not null.
        /// Otherwise the DataSet must contain "Notas", with at least one row, as well as
        /// "Notas_FormasPago", "Lineas" and "Notas_Analitica", because the loaders index those
        /// tables directly. "Presupuestos" is optional.
        /// </summary>
        public static NoteInternal ConvertToNoteInternal(System.Data.DataSet dsNota)
        {
            NoteInternal note = new NoteInternal();

            if (dsNota != null)
            {
                // Extended fields are taken from the whole "Notas" table, while every other header
                // value comes only from its first row.
                note.Fields = Configuration.Utils.GetExtendedFields(dsNota.Tables["Notas"]);

                // Only the first row is read. An empty "Notas" table makes Rows[0] throw
                // IndexOutOfRangeException.
                System.Data.DataRow row = dsNota.Tables["Notas"].Rows[0];
                // Generic column-to-property copy runs first, so the explicit assignments below
                // override whatever it put in Type, Status, Date, SerialCode, Number, Version,
                // PropertyCode and TaxTreatmentType.
                Data.SetValuesToModel(row, note);
                // Type must be set before the next lines, since the date, serial, number and
                // property column names are all picked by NotesTools from the note type.
                // Load_Lines also depends on it later.
                note.Type = Notes.Type(row["CodTipoNota"]);
                note.Status = Notes.Status(row["Estado"]);
                // The same property reads a different column for each note type, chosen by
                // NotesTools.DateField; the next two lines do the same for serial and number.
                note.Date = Convert.ValueToDate(row[NotesTools.DateField(note.Type)]);
                note.SerialCode = Convert.ValueToStringNullable(row[NotesTools.SerialField(note.Type)]);
                note.Number = Convert.ValueToInt32Nullable(row[NotesTools.NumberField(note.Type)]);
                // Version comes from a different column for each type: VersionPresupuesto for
                // quotations, NumEntrega for certifications. Other types leave it as
                // SetValuesToModel set it.
                if (note.Type.IsQuotation()) note.Version = Convert.ValueToInt32Nullable(row["VersionPresupuesto"]);
                // A type that is both a quotation and Delivery would end up with the NumEntrega
                // value, because this assignment runs second.
                if (note.Type == NoteType.Delivery) note.Version = Convert.ValueToInt32Nullable(row["NumEntrega"]);
                // ProspectCustomer starts false for every note and becomes true only for a Sale
                // note whose CodClientePotencial is not null.
                note.ProspectCustomer = false;
                note.PropertyCode = Convert.ValueToStringNullable(row[NotesTools.PropertyField(note.Type)]);
                // For example, a Sale note whose CodClientePotencial holds a code replaces the
                // PropertyCode read just above with that code and sets ProspectCustomer to true.
                // Any other note type keeps the type-specific property column.
                if (note.Type == NoteType.Sale && !row.IsNull("CodClientePotencial"))
                {
                    note.ProspectCustomer = true;
                    note.PropertyCode = Convert.ValueToString(row["CodClientePotencial"]);
                }
                // A null column maps to a null TaxTreatmentType; any other value is read as a
                // 16-bit integer and cast to the enum without a range check.
                if (row.IsNull("CodTipoTratamientoImpuesto")) note.TaxTreatmentType = null; else note.TaxTreatmentType = (TaxTreatmentType?)Convert.ValueToInt16(row["CodTipoTratamientoImpuesto"]);

                // The loaders must run after the header is read, since Load_Lines uses note.Type
                // to decide which per-line columns to read. Each loader returns the same note
                // instance it received.
                note = Load_Payments(dsNota, note);
                note = Load_Lines(dsNota, note);
                note = Load_AnalyticalNote(dsNota, note);
                note = Load_Quotations(dsNota, note);
            }

            return note;
        }

        /// <summary>
        /// One NotePayment per row of "Notas_FormasPago", filled by the generic column copy. An
        /// empty table gives an empty list, and the table must exist.
        /// </summary>
        private static NoteInternal Load_Payments(System.Data.DataSet dsNota, NoteInternal note)
        {
            List<NotePayment> payments = new List<NotePayment>();
            foreach (System.Data.DataRow row in dsNota.Tables["Notas_FormasPago"].Rows)
            {
                NotePayment payment = new NotePayment();
                Data.SetValuesToModel(row, payment);
                payments.Add(payment);
            }
            note.Payments = payments;

            return note;
        }

        /// <summary>
        /// One Analytical entry per row of "Notas_Analitica", built by
        /// DocumentsInternal.AnalyticalFromDataRow. The table must exist.
        /// </summary>
        private static NoteInternal Load_AnalyticalNote(System.Data.DataSet dsNota, NoteInternal note)
        {
            List<Analytical> analytical = new List<Analytical>();
            foreach (System.Data.DataRow row in dsNota.Tables["Notas_Analitica"].Rows)
            {
                analytical.Add(DocumentsInternal.AnalyticalFromDataRow(row));
            }
            note.Analytical = analytical;

            return note;
        }

        /// <summary>
        /// Unlike the other loaders, this one checks that its table exists. When "Presupuestos" is
        /// absent, note.Quotations is left untouched instead of being set to an empty list.
        /// </summary>
        private static NoteInternal Load_Quotations(System.Data.DataSet dsNota, NoteInternal note)
        {
            if (Data.ExistTable(dsNota, "Presupuestos"))
            {
                List<long> quotations = new List<long>();
                foreach (System.Data.DataRow row in dsNota.Tables["Presupuestos"].Rows)
                {
                    // Only the Id of each quotation row is kept, as a long.
                    quotations.Add(Convert.ValueToInt64(row["Id"]));
                }
                note.Quotations = quotations;
            }

            return note;
        }

        /// <summary>
        /// Lines keep the row order of "Lineas"; the whole DataSet is passed on so product lines
        /// can pick up their logistics and analytical rows.
        /// </summary>
        private static NoteInternal Load_Lines(System.Data.DataSet dsNota, NoteInternal note)
        {
            List<LineInternal> lines = new List<LineInternal>();
            foreach (System.Data.DataRow row in dsNota.Tables["Lineas"].Rows)
            {
                lines.Add(LineInternalFromDataRow(note.Type, row, dsNota));
            }
            note.Lines = lines;

            return note;
        }

        /// <summary>
        /// Also callable on its own for a single row. Without a DataSet a product line gets no
        /// Logistics or Analytical list assigned. Reads happen in three layers: type-specific
        /// codes, fields common to every line, then amounts for non-comment lines and the full
        /// product block for product lines.
        /// </summary>
        public static LineInternal LineInternalFromDataRow(NoteType noteType, System.Data.DataRow drLinea, System.Data.DataSet dsNota = null)
        {
            LineInternal line = new LineInternal();

            // A TipoLinea value that matches none of these four cases leaves line.Type and Code
            // unset, and the later IsComment and IsProduct checks then act on that unset Type.
            switch (Lines.Type(drLinea["TipoLinea"]))
            {
                case LineType.Product:
                    line.Type = LineType.Product;
                    line.Code = Convert.ValueToStringNullable(drLinea["CodArticulo"]);
                    line.PhysicalUnitCode = Convert.ValueToStringNullable(drLinea["CodUdFisica"]);
                    line.PhysicalUnitRatio = Convert.ValueToDecimal(drLinea["RelacionUdBasica"]);
                    line.ControlLogisticoArt = Convert.ValueToBooleanNullable(drLinea["ControlLogisticoArt"]);
                    line.ControlUbicacion = Convert.ValueToBooleanNullable(drLinea["ControlUbicacion"]);
                    line.ControlUbicacionDestino = Convert.ValueToBooleanNullable(drLinea["ControlUbicacionDestino"]);
                    line.RequiereNumSerie = Convert.ValueToStringNullable(drLinea["RequiereNumSerie"]);
                    line.RequiereLote = Convert.ValueToStringNullable(drLinea["RequiereLote"]);
                    line.RequiereFechaProduccion = Convert.ValueToStringNullable(drLinea["RequiereFechaProduccion"]);
                    line.RequiereFechaCaducidad = Convert.ValueToStringNullable(drLinea["RequiereFechaCaducidad"]);
                    line.RequiereReferencia = Convert.ValueToStringNullable(drLinea["RequiereReferencia"]);
                    // CodTecnico is optional in the "Lineas" table, so its presence is checked
                    // first; indexing a missing column on a DataRow would throw.
                    if (drLinea.Table.Columns.Contains("CodTecnico")) line.TechnicalCode = Convert.ValueToStringNullable(drLinea["CodTecnico"]);
                    break;
                case LineType.Chapter:
                    line.Type = LineType.Chapter;
                    line.Code = Convert.ValueToStringNullable(drLinea["CodCapitulo"]);
                    break;
                case LineType.PhaseTask:
                    line.Type = LineType.PhaseTask;
                    line.Code = Convert.ValueToStringNullable(drLinea["CodPartida"]);
                    break;
                case LineType.Comment:
                    line.Type = LineType.Comment;
                    break;
            }

            // Every line built from a row gets Nueva set to false.
            line.Nueva = false;
            line.Id = Convert.ValueToInt64Nullable(drLinea["Id"]);
            line.NumInterno = Convert.ValueToInt64Nullable(drLinea["NumInterno"]);
            line.NumInternoRelacionado = Convert.ValueToInt64Nullable(drLinea["NumInternoRelacionado"]);
            line.Order = Convert.ValueToInt32(drLinea["NumOrden"]);
            line.Level = Convert.ValueToInt16Nullable(drLinea["Nivel"]);
            line.Printable = Convert.ValueToBoolean(drLinea["Imprimir"]);
            // The stored 16-bit value is cast straight to LinePrintingDetail. Rows passed through
            // LineValuesByDefault carry Partial here instead of a null.
            line.PrintingDetail = (LinePrintingDetail)Convert.ValueToInt16(drLinea["DetalleImpresion"]);
            line.Name = Convert.ValueToStringNullable(drLinea["Nombre"]);
            line.Description = Convert.ValueToStringNullable(drLinea["Descripcion"]);
            line.Reference = Convert.ValueToStringNullable(drLinea["Referencia"]);


            // Comment lines stop after the common fields; quantities, stores, prices and amounts
            // are read for every other line type.
            if (!(line.Type.IsComment()))
            {
                line.Quantity = Convert.ValueToDecimal(drLinea["Cantidad"]);
                line.StoreCode = Convert.ValueToStringNullable(drLinea["CodAlmacen"]);
                line.StoreDestinationCode = Convert.ValueToStringNullable(drLinea["CodAlmacenDestino"]);
                line.DeliveryDateExpected = Convert.ValueToDateNullable(drLinea["FechaEntregaPrevista"]);
                // DeliveryDate is read only for note types where IsStockChange is true; for other
                // types it is left unset.
                if (noteType.IsStockChange()) line.DeliveryDate = Convert.ValueToDateNullable(drLinea["FechaEntrega"]);

                line.PriceMaterial = Convert.ValueToDecimalNullable(drLinea["PrecioMaterial"]);
                line.PriceLabour = Convert.ValueToDecimalNullable(drLinea["PrecioManoObra"]);
                line.PriceAccessories = Convert.ValueToDecimalNullable(drLinea["PrecioAccesorios"]);
                line.PercentAccessories = Convert.ValueToDecimalNullable(drLinea["PorcAccesorios"]);
                line.PriceAdministration = Convert.ValueToDecimalNullable(drLinea["PrecioAdministracion"]);
                line.PercentAdministration = Convert.ValueToDecimalNullable(drLinea["PorcAdministracion"]);

                line.AmountLine = Convert.ValueToDecimal(drLinea["ImporteLinea"]);
                line.AmountLineCurrency = Convert.ValueToDecimal(drLinea["ImporteLineaDivisa"]);
                // Certification and prepared or served quantities are read only for certifications.
                if (noteType == NoteType.Delivery)
                {
                    // For a product line in a Delivery note, the product block below reads
                    // CantidadServida and CantidadPreparada again and overwrites these two values.
                    // The prepared quantity is then kept as a nullable decimal.
                    line.QuantityPrepared = Convert.ValueToDecimal(drLinea["CantidadPreparada"]);
                    line.QuantityDelivered = Convert.ValueToDecimal(drLinea["CantidadServida"]);
                    line.PercentCertified = Convert.ValueToDecimalNullable(drLinea["PorcCertificado"]);
                    line.AmountLastCertification = Convert.ValueToDecimal(drLinea["ImporteCertificacionAnt"]);
                }

                // CamposModificados is read for every non-comment line, whatever the note type.
                line.ModifiedFields = Convert.ValueToStringNullable(drLinea["CamposModificados"]);
            }

            // Only product lines get prices, tax, costs, weights, agents, production links,
            // logistics and analytical entries.
            if (line.Type.IsProduct())
            {
                line.FactorCalculo = Convert.ValueToDecimal(drLinea["FactorCalculo"]);
                line.QuantityDelivered = Convert.ValueToDecimal(drLinea["CantidadServida"]);
                line.QuantityPrepared = Convert.ValueToDecimalNullable(drLinea["CantidadPreparada"]);
                line.QuantityToPrepare = Convert.ValueToDecimalNullable(drLinea["CantidadAPreparar"]);
                line.PercentMarginProfit = Convert.ValueToDecimalNullable(drLinea["PorcMargenBeneficio"]);
                line.Price = Convert.ValueToDecimalNullable(drLinea["Precio"]);
                line.PriceCurrency = Convert.ValueToDecimal(drLinea["PrecioDivisa"]);
                line.PercentDiscount = Convert.ValueToDecimalNullable(drLinea["PorcDescuento"]);
                line.CascadeDiscount = Convert.ValueToStringNullable(drLinea["DescuentoCascada"]);
                line.CodeVAT = Convert.ValueToStringNullable(drLinea["CodTipoImpuesto"]);
                line.PercentVAT = Convert.ValueToDecimal(drLinea["PorcIVA"]);
                line.AmountVAT = Convert.ValueToDecimal(drLinea["ImporteIVA"]);
                line.PercentSpecialVAT = Convert.ValueToDecimal(drLinea["PorcRE"]);
                line.AmountSpecialVAT = Convert.ValueToDecimal(drLinea["ImporteRE"]);
                line.RetailPrice = Convert.ValueToDecimalNullable(drLinea["PVP"]);
                line.CodeTax = Convert.ValueToStringNullable(drLinea["CodTipoTasa"]);
                line.PercentTax = Convert.ValueToDecimalNullable(drLinea["PorcTasa"]);
                line.PriceTax = Convert.ValueToDecimal(drLinea["PrecioTasa"]);
                line.PriceTaxCurrency = Convert.ValueToDecimal(drLinea["PrecioTasaDivisa"]);
                line.LastCost = Convert.ValueToDecimalNullable(drLinea["CosteUltimo"]);
                line.AverageCost = Convert.ValueToDecimalNullable(drLinea["CosteMedio"]);
                line.AverageCostOthers = Convert.ValueToDecimalNullable(drLinea["CosteMedioOtros"]);
                line.LabourCost = Convert.ValueToDecimal(drLinea["CosteManoObra"]);
                line.TheoreticalCost = Convert.ValueToDecimalNullable(drLinea["CosteTeorico"]);
                line.CosteTasaGeneral = Convert.ValueToDecimal(drLinea["CosteTasaGeneral"]);
                line.PorcCosteIndirecto = Convert.ValueToDecimal(drLinea["PorcCosteIndirecto"]);
                line.PorcCosteEmpresa = Convert.ValueToDecimal(drLinea["PorcCosteEmpresa"]);
                line.CosteParametrizado = Convert.ValueToDecimal(drLinea["CosteParametrizado"]);
                line.CosteEspecialLinea = Convert.ValueToDecimal(drLinea["CosteEspecialLinea"]);
                line.CosteProduccion = Convert.ValueToBooleanNullable(drLinea["CosteProduccion"]);
                line.CommittedDate = Convert.ValueToDateNullable(drLinea["FechaComprometida"]);
                line.WeightGross = Convert.ValueToDecimal(drLinea["PesoBruto"]);
                line.Weight = Convert.ValueToDecimal(drLinea["Peso"]);
                line.Volume = Convert.ValueToDecimal(drLinea["Volumen"]);
                line.Packages = Convert.ValueToInt32(drLinea["Bultos"]);
                line.CodAgente1 = Convert.ValueToStringNullable(drLinea["CodAgente1"]);
                line.PorcAgente1 = Convert.ValueToDecimalNullable(drLinea["PorcAgente1"]);
                line.CodAgente2 = Convert.ValueToStringNullable(drLinea["CodAgente2"]);
                line.PorcAgente2 = Convert.ValueToDecimalNullable(drLinea["PorcAgente2"]);
                line.CodAgente3 = Convert.ValueToStringNullable(drLinea["CodAgente3"]);
                line.PorcAgente3 = Convert.ValueToDecimalNullable(drLinea["PorcAgente3"]);
                line.PorcComisionMaxima = Convert.ValueToDecimalNullable(drLinea["PorcComisionMaxima"]);
                line.PromotionalReferenceCode = Convert.ValueToStringNullable(drLinea["CodRefPromocional"]);
                line.CodMaquinaProyecto = Convert.ValueToStringNullable(drLinea["CodMaquinaProyecto"]);
                line.CodAccionProyecto = Convert.ValueToStringNullable(drLinea["CodAccionProyecto"]);
                // NombreMaquinaProyecto, like CodTecnico, is optional in the table and is read
                // only when the column exists.
                if (drLinea.Table.Columns.Contains("NombreMaquinaProyecto")) line.NombreMaquinaProyecto = Convert.ValueToStringNullable(drLinea["NombreMaquinaProyecto"]);
                line.IdOrdenFabricacion = Convert.ValueToInt64Nullable(drLinea["IdOrdenFabricacion"]);
                line.IdComponenteFabricacion = Convert.ValueToInt64Nullable(drLinea["IdComponenteFabricacion"]);

                // The empty list is assigned only when the logistics table is present. With no
                // DataSet or no "Lineas_Logistica" table, line.Logistics keeps its initial value
                // instead of becoming empty.
                List<LineLogisticInternal> logistics = new List<LineLogisticInternal>();
                if (dsNota != null && Data.ExistTable(dsNota, "Lineas_Logistica"))
                {
                    // The DataView filters by the line's Id. For example, Id 42 gives the filter
                    // "IdLinea=42", which selects that line's logistics rows with no sort, in
                    // CurrentRows state so deleted rows are skipped.
                    foreach (System.Data.DataRowView drv in new System.Data.DataView(dsNota.Tables["Lineas_Logistica"], "IdLinea=" + Convert.ValueToStringNullable(drLinea["Id"], false), string.Empty, System.Data.DataViewRowState.CurrentRows))
                    {
                        logistics.Add(LineLogisticInternalFromDataRow(drv.Row));
                    }
                    line.Logistics = logistics;
                }

                List<Analytical> analytical = new List<Analytical>();
                if (dsNota != null && Data.ExistTable(dsNota, "Lineas_Analitica"))
                {
                    // Same Id filter as for logistics, applied to "Lineas_Analitica". A line with
                    // no matching rows gets an empty list, as long as the table exists.
                    foreach (System.Data.DataRowView drv in new System.Data.DataView(dsNota.Tables["Lineas_Analitica"], "IdLinea=" + Convert.ValueToString(drLinea["Id"]), string.Empty, System.Data.DataViewRowState.CurrentRows))
                    {
                        analytical.Add(DocumentsInternal.AnalyticalFromDataRow(drv.Row));
                    }
                    line.Analytical = analytical;
                }

            }

            return line;
        }

        /// <summary>
        /// Maps one row of "Lineas_Logistica" to a LineLogisticInternal. Serial number, batch,
        /// production and expiry dates, and reference are set through the ProductLogistic type.
        /// </summary>
        public static LineLogisticInternal LineLogisticInternalFromDataRow(System.Data.DataRow row)
        {
            LineLogisticInternal logistic = new LineLogisticInternal();

            logistic.Id = Convert.ValueToInt64Nullable(row["Id"]);
            logistic.Quantity = Convert.ValueToDecimal(row["Cantidad"]);
            logistic.QuantityPrepared = Convert.ValueToDecimalNullable(row["CantidadPreparada"]);
            logistic.QuantityDelivered = Convert.ValueToDecimalNullable(row["CantidadServida"]);
            logistic.PhysicalUnitCode = Convert.ValueToStringNullable(row["CodUdFisica"]);
            logistic.PhysicalUnitRatio = Convert.ValueToDecimalNullable(row["RelacionUdBasica"]);
            ((ProductLogistic)logistic).SerialNumber = Convert.ValueToStringNullable(row["NumSerie"]);
            ((ProductLogistic)logistic).Batch = Convert.ValueToStringNullable(row["Lote"]);
            // The three dates are assigned only when the column holds a value, so a null column
            // leaves the date as the new object had it.
            if (!row.IsNull("FechaProduccion")) ((ProductLogistic)logistic).DateProduction = Convert.ValueToDateNullable(row["FechaProduccion"]);
            if (!row.IsNull("FechaCaducidad")) ((ProductLogistic)logistic).DateExpiration = Convert.ValueToDateNullable(row["FechaCaducidad"]);
            if (!row.IsNull("FechaEntrada")) logistic.DateEntry = Convert.ValueToDateNullable(row["FechaEntrada"]);
            ((ProductLogistic)logistic).Reference = Convert.ValueToStringNullable(row["Referencia"]);
            logistic.LocationStoreCode = Convert.ValueToStringNullable(row["CodUbicacion"]);
            logistic.LocationStoreDestinationCode = Convert.ValueToStringNullable(row["CodUbicacionDestino"]);
            logistic.PackingList = Convert.ValueToStringNullable(row["PackingList"]);
            // Pallet and package numbers are read as 16-bit integers, so stored values outside the
            // short range cannot be represented here.
            logistic.PalletNumber = Convert.ValueToInt16Nullable(row["NumPale"]);
            logistic.PackageNumber = Convert.ValueToInt16Nullable(row["NumBulto"]);
            logistic.Automatico = Convert.ValueToBoolean(row["Automatico"]);
            logistic.IdOrdenFabricacion = Convert.ValueToInt64Nullable(row["IdOrdenFabricacion"]);
            logistic.IdComponenteFabricacion = Convert.ValueToInt64Nullable(row["IdComponenteFabricacion"]);
            logistic.IdUsuarioModificacion = Convert.ValueToInt16Nullable(row["IdUsuarioModificacion"]);
            logistic.DateModification = Convert.ValueToDateTimeNullable(row["FechaModificacion"]);

            return logistic;
        }

        /// <summary>
        /// Changes the row in place: DetalleImpresion is set to Partial only when the column exists
        /// and holds null. Rows that already have a value, and tables without the column, are left
        /// as they are.
        /// </summary>
        public static void LineValuesByDefault(System.Data.DataRow row)
        {
            if (row.Table.Columns.Contains("DetalleImpresion") && row.IsNull("DetalleImpresion")) Data.SetValue(row, "DetalleImpresion", LinePrintingDetail.Partial);
        }

    }
}
