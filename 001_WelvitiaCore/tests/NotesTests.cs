/*
 * Checks the note and line rules keyed by note type and status. These cover codes read back to
 * enum members, the statuses each type allows, stock direction, and permission codes and field
 * names per type. They also cover line type reclassification, changed-field flags and stock
 * warnings. Unknown codes are expected to raise HandledException, though some lookups return null
 * or a fallback instead.
 */
using System;
using System.Data;
using Welvitia.Core.Exceptions;
using Xunit;
using R = Welvitia.Core.Properties.Resources;

namespace Welvitia.Core.Tests
{
    public class NotesTests
    {
        [Fact]
        public void NoteRowCodesGiveTypeStatusAndTheirRules()
        {
            // Type codes are trimmed and matched ignoring case, so " x " reads as a sales order.
            var type = Notes.Type(" x ");
            Assert.Equal(NoteType.SalesOrder, type);
            Assert.Equal(NoteStatus.AcceptedInPreparation, Notes.Status("ae"));
            Assert.True(Notes.IsAccepted("AE"));
            Assert.Equal("SERIE_CLI_PED", NotesTools.SerialParameter(type));
            Assert.Equal(R.Note_SalesOrder_PluralNoun, NotesTools.Name("X", true));
            Assert.Equal("NOTAS_CTE_PED_EDITAR", NotesTools.GetProcess(type, NoteProcess.Modify));
            Assert.Equal("FechaPedido", NotesTools.DateField(type));
        }

        [Fact]
        public void EveryStoredCodeReadsBackToItsMember()
        {
            // The loop relies on the types from SalesQuotation to TransferStorageDispatches having
            // consecutive values. Each must survive member to code to member.
            for (var type = NoteType.SalesQuotation; type <= NoteType.TransferStorageDispatches; type++)
                Assert.Equal(type, Notes.Type(Notes.Type(type)));
            // Every status except NotBillable round-trips, and NotBillable is not a valid stored
            // status.
            foreach (NoteStatus status in Enum.GetValues(typeof(NoteStatus)))
                if (status != NoteStatus.NotBillable)
                    Assert.Equal(status, Notes.Status(Notes.Status(status)));
            Assert.False(NoteStatus.NotBillable.StatusIsValid());
            // A blank code means no status rather than an error.
            Assert.Equal(NoteStatus.None, Notes.Status("  "));
            Assert.False(Notes.TypeIsValid("ZZ"));
            var ex = Assert.Throws<HandledException>(() => Notes.Type("ZZ"));
            // The error message carries the rejected code in brackets.
            Assert.Contains("[ZZ]", ex.Message);
            Assert.Throws<HandledException>(() => Notes.Status("Q"));
        }

        [Fact]
        public void StatusRulesDependOnTheNoteType()
        {
            Assert.True(Notes.IsClosed("rc"));
            Assert.True(NoteStatus.AcceptedClosed.IsAccepted() && NoteStatus.AcceptedClosed.IsClosed());
            // The same requested status gives different results per type. Pending is refused on a
            // sales delivery note but becomes AllInventory on an inventory, and Closed is refused
            // on a certification.
            Assert.Equal(NoteStatus.None, Notes.GetStatusValid(NoteType.SalesDeliveryNote, NoteStatus.Pending));
            Assert.Equal(NoteStatus.AllInventory, Notes.GetStatusValid(NoteType.Inventory, NoteStatus.Pending));
            Assert.Equal(NoteStatus.Draft, Notes.GetStatusValid(NoteType.SalesOrder, NoteStatus.Draft));
            Assert.Equal(NoteStatus.None, Notes.GetStatusValid(NoteType.SalesCertification, NoteStatus.Closed));
            Assert.Equal(NoteStatus.Accepted, Notes.GetStatusValid(NoteType.ManufacturingOutput, NoteStatus.Accepted));
            // Rows with a NULL status are kept, and any status code starting with '-' is left out.
            Assert.Equal("(N.Estado IS NULL OR N.Estado NOT LIKE '-%')", NotesFilters.ExcludeTemplateAndDraft("N"));
        }

        [Fact]
        public void DirectionStockAndPartyRules()
        {
            // A negative quantity turns the direction, so a sales delivery note with -1 is not an
            // output.
            Assert.False(NoteType.SalesDeliveryNote.IsOutput(-1m));
            // A quantity passed as a string object is converted before the check.
            Assert.True(NoteType.PurchaseDeliveryNote.IsStockInput((object)"5"));
            Assert.False(Lines.IsStockInput(NoteType.PurchaseDeliveryNote, -5m));
            // A transfer delivery moves stock both in and out, while a closed inventory moves it
            // only out.
            Assert.True(NoteType.TransferStorageDelivery.IsStockInput() && NoteType.TransferStorageDelivery.IsStockOutput());
            Assert.True(NoteType.InventoryClosed.IsStockOutput() && !NoteType.InventoryClosed.IsStockInput());
            Assert.True(NoteType.PurchaseOrder.IsOnWayChange());
            Assert.True(NoteType.TransferStorage.NoteWithOutVAT());
            Assert.True(Notes.IsBillable("X") && !Notes.IsBillable("O"));
            Assert.True(NoteType.NonStandardOutput.HasCustomer());
            Assert.Equal(PropertyDocumentType.Supplier, NoteType.NonStandardInput.GetPropertyDocumentType());
            Assert.False(NoteType.Inventory.WithTaxTreatment());
            // The sub-category can be asked by code, but a manufacturing input has none and
            // throws.
            Assert.Equal(20, Notes.SubCategory("CTF"));
            Assert.Throws<HandledException>(() => NoteType.ManufacturingInput.SubCategory());
            // Currency decimals above the limit are cut to 7, and a value that is not a number
            // falls back to 2.
            Assert.Equal(7, Notes.CheckCurrencyDecimals((short)9));
            Assert.Equal(2, Notes.CheckCurrencyDecimals((object)"abc"));
            Assert.Equal(2, Notes.CheckTotalCurrencyDecimals((object)4));
            // Storage system codes are matched ignoring case.
            Assert.True(Documents.IsStorageSystem("mfefo"));
            Assert.False(Documents.IsStorageSystemByInputDate("AFEFO"));
        }

        [Fact]
        public void ToolsMapNamesProcessesAndFields()
        {
            // Manufacturing output has no series parameter of its own and uses the default one.
            Assert.Equal("SERIE_PREDETERMINADA", NotesTools.SerialParameter(NoteType.ManufacturingOutput));
            Assert.Equal(R.Note_Dispatches_SingularNoun, NotesTools.Name(NoteType.TransferStorageDispatches));
            Assert.Throws<HandledException>(() => NotesTools.Name(NoteType.EscandalloCliente));
            // Types without an image of their own fall back to the base image.
            Assert.Equal("document_certification.png", NotesTools.Image(NoteType.SalesCertification));
            Assert.Equal("document_base.png", NotesTools.Image(NoteType.TransferStorage));
            Assert.Equal(NoteType.SalesOrder, NotesTools.CodeToType("salesorder"));
            Assert.Throws<HandledException>(() => NotesTools.CodeToType("nope"));
            // Process codes map back to their type ignoring case, and a code outside the note
            // processes throws.
            Assert.Equal(NoteType.SalesDispatches, NotesTools.ProcessToType("NOTAS_ALM_EXP_CREAR"));
            Assert.Equal(NoteType.TransferStorage, NotesTools.ProcessToType("notas_alm_ped_crear"));
            Assert.Throws<HandledException>(() => NotesTools.ProcessToType("INF_ALMACENES"));
            // Each family's permission codes lead back to the family.
            foreach (var type in new[] { NoteType.SalesQuotation, NoteType.SalesOrder, NoteType.SalesDeliveryNote, NoteType.PurchaseQuotation, NoteType.PurchaseOrder, NoteType.PurchaseDeliveryNote, NoteType.TransferStorage, NoteType.Inventory, NoteType.NonStandardInput, NoteType.NonStandardOutput, NoteType.SalesCertification, NoteType.SalesDispatches })
            {
                Assert.Equal(type, NotesTools.ProcessToType(NotesTools.GetProcess(type, NoteProcess.Modify)));
                Assert.Equal(type, NotesTools.SubProcessToType(NotesTools.SubProcessFromType(type)));
            }
            // A certification has no add permission, which yields null rather than an error.
            Assert.Null(NotesTools.GetProcess(NoteType.SalesCertification, NoteProcess.Add));
            // A sub-process name can stand in for the type when asking for a permission.
            Assert.Equal("NOTAS_CTE_PED_CREAR", NotesTools.GetProcess("ventas_pedidos", NoteProcess.Add));
            Assert.Throws<HandledException>(() => NotesTools.GetProcess(NoteType.ManufacturingInput, NoteProcess.Show));
            // InventoryClosed shares the inventory sub-process, and a name matching no type is
            // returned unchanged.
            Assert.Equal("inventario", NotesTools.SubProcessFromType("InventoryClosed"));
            Assert.Equal("junk", NotesTools.SubProcessFromType("junk"));
            // Some types use another family's field: dispatches use the quotation number field and
            // certifications the delivery number.
            Assert.Equal("NumPresupuesto", NotesTools.NumberField(NoteType.SalesDispatches));
            Assert.Equal("VersionPresupuesto", NotesTools.VersionField(NoteType.PurchaseQuotation));
            Assert.Equal("NumEntrega", NotesTools.DeliveryNumberField(NoteType.SalesCertification));
            Assert.Equal("CodCliente", NotesTools.PropertyField(NoteType.NonStandardOutput));
        }

        [Fact]
        public void TransferDeliveryCodesReadBackAsTransferDeliveries()
        {
            // Every note permission of a transfer delivery must read back as a transfer delivery,
            // not as the plain transfer. Null codes and codes outside the note family are skipped.
            foreach (NoteProcess process in Enum.GetValues(typeof(NoteProcess)))
            {
                string code = NotesTools.GetProcess(NoteType.TransferStorageDelivery, process);
                if (code != null && code.StartsWith("NOTAS_"))
                    Assert.Equal(NoteType.TransferStorageDelivery, NotesTools.ProcessToType(code));
            }
            // Given an existing process code, GetProcess swaps only its action.
            Assert.Equal("NOTAS_ALM_ALB_ELIMINAR", NotesTools.GetProcess("NOTAS_ALM_ALB_EDITAR", NoteProcess.Delete));
        }

        [Fact]
        public void LineTypesAreReclassifiedByTheirCodes()
        {
            // Line codes are matched ignoring case, and an unknown code falls back to Comment.
            Assert.Equal(LineType.Heading, Lines.Type("p"));
            Assert.Equal(LineType.Comment, Lines.Type("junk"));
            Assert.Equal("C", Lines.Type(LineType.Chapter));
            // Only defined numeric values count as line types: 3 is one and 7 is not.
            Assert.True(Lines.TypeIsDefined(3));
            Assert.False(Lines.TypeIsDefined(7));

            var table = new DataTable();
            foreach (var column in new[] { "TipoLinea", "CodArticulo", "CodPartida", "CodCapitulo", "CamposModificados" }) table.Columns.Add(column);
            var row = table.Rows.Add("T", "A1", null, "C1", "01");
            // The codes on the row decide the type, so an article code makes it a product whatever
            // TipoLinea said. Passing true writes the corrected code "A" back.
            Assert.Equal(LineType.Product, Lines.Type(row, true));
            Assert.Equal("A", row["TipoLinea"]);
            // A row with a partida code and no article is a heading despite its "A". A row with
            // only a chapter code is a chapter even with an unknown type code.
            Assert.Equal(LineType.Heading, Lines.Type(table.Rows.Add("A", null, "P1", "C1")));
            Assert.Equal(LineType.Chapter, Lines.Type(table.Rows.Add("x", "", null, "C1")));

            // One '0'/'1' flag per field, at the position given by the field's value.
            Lines.SetChangedField(row, ChangeFieldLine.PrecioIVAMoneda);
            // Starting from "01", the string is padded and index 3 is set, giving "0101". The '1'
            // at index 1 belongs to PrecioMoneda, and clearing it gives "0001".
            Assert.Equal("0101", row["CamposModificados"]);
            Assert.True(Lines.IsChangedField(row, ChangeFieldLine.PrecioMoneda));
            Assert.False(Lines.IsChangedField(row, ChangeFieldLine.Almacen));
            Lines.SetChangedField(row, ChangeFieldLine.PrecioMoneda, false);
            Assert.Equal("0001", row["CamposModificados"]);

            // A non-standard output allows a missing quantity with "-W" but not with an empty
            // string, while a sales order allows it even with null.
            Assert.True(Lines.AllowQuantityNull(NoteType.NonStandardOutput, "-W"));
            Assert.False(Lines.AllowQuantityNull(NoteType.NonStandardOutput, ""));
            Assert.True(Lines.AllowQuantityNull(NoteType.SalesOrder, null));
        }

        [Fact]
        public void StockWarningsFollowTheNoteTypeChecks()
        {
            // Order: available stock already counts the order, so it is read as given.
            Assert.Equal(StockWarningType.WithoutAvailableStock, Lines.CheckStockWarning(NoteType.SalesOrder, 5, 10, -2, -2, 0, 0));
            // With available stock of 3, the order is covered.
            Assert.Equal(StockWarningType.None, Lines.CheckStockWarning(NoteType.SalesOrder, 5, 10, 3, 3, 0, 0));
            // Quotation: the line is taken from available (0 -> -5) and theoretical (3 -> -2) stock.
            Assert.Equal(StockWarningType.WithoutTheoreticalStock, Lines.CheckStockWarning(NoteType.SalesQuotation, 5, 10, 0, 3, 0, 0));
            // The purchase order lifts theoretical stock from 50 to 60, over the maximum of 40.
            Assert.Equal(StockWarningType.ExceedTheoreticalMaximumStock, Lines.CheckStockWarning(NoteType.PurchaseOrder, 10, 0, 0, 50, 5, 40));
            // A negative quantity raises no maximum warning, although 47 would still exceed 40.
            Assert.Equal(StockWarningType.None, Lines.CheckStockWarning(NoteType.PurchaseOrder, -3, 0, 0, 50, 5, 40));
            // Delivery notes are checked only while editing: 6 + 5 - 8 = 3, below the safety stock 4.
            Assert.Equal(StockWarningType.None, Lines.CheckStockWarning(NoteType.SalesDeliveryNote, 8, 6, 0, 0, 4, 0));
            Assert.Equal(StockWarningType.BelowSafetyStock, Lines.CheckStockWarning(NoteType.SalesDeliveryNote, 8, 6, 0, 0, 4, 0, true, 5));
            // 2 + 5 - 8 = -1 leaves no stock at all.
            Assert.Equal(StockWarningType.WithoutStock, Lines.CheckStockWarning(NoteType.SalesDeliveryNote, 8, 2, 0, 0, 4, 0, true, 5));
            // For an input the previous quantity comes off: 20 - 2 + 8 = 26, over the maximum of
            // 25.
            Assert.Equal(StockWarningType.ExceedMaximumStock, Lines.CheckStockWarning(NoteType.PurchaseDeliveryNote, 8, 20, 0, 0, 0, 25, true, 2));
            Assert.Null(Lines.StockWarningToMessage(StockWarningType.None));
            Assert.Equal(R.StockWarning_WithoutStock, Lines.StockWarningToMessage(StockWarningType.WithoutStock));
            Assert.Equal(R.StockWarning_ExceedMaximumStock, EnumExtension.Translate(StockWarningType.ExceedMaximumStock));
        }
    }
}
