/*
 * Classifies document lines and keeps per-line state in DataRow columns: the line type in
 * TipoLinea, and a string of flags in CamposModificados that marks which fields were edited. It
 * also works out, from a note type and the stock figures, which single stock warning a line should
 * raise, and maps that warning to a resource message. Stock direction queries are forwarded to
 * NoteExtension so that callers have one entry point. All members are static and keep no state
 * between calls.
 */
using System;
using System.Linq;
using Welvitia.Core.Models;
using System.Data;

namespace Welvitia.Core
{
    public class Lines
    {
        /// <summary>
        /// Parses a stored type reference into LineType. Any exception from the conversion yields
        /// Comment instead of propagating.
        /// </summary>
        public static LineType Type(object codeLineType)
        {
            try
            {
                return Convert.ReferenceToEnum<LineType>(codeLineType);
            }
            catch
            {
                return LineType.Comment;
            }
        }

        /// <summary>
        /// Reads the stored type, and for the four content types lets the filled code columns
        /// override it. The priority is CodArticulo, then CodPartida, then CodCapitulo, and if none
        /// is filled the stored type is kept. Example: a row stored as Chapter with both CodPartida
        /// and CodCapitulo set returns Heading. Other line types pass through unchanged.
        /// </summary>
        public static LineType Type(DataRow dataLine, bool updateLine = false)
        {
            var lineType = Type(Convert.ValueToString(dataLine["TipoLinea"]));

            switch ((LineType)lineType)
            {
                case LineType.Comment:
                case LineType.Product:
                case LineType.Heading:
                case LineType.Chapter:
                    if (!string.IsNullOrEmpty(Convert.ValueToString(dataLine["CodArticulo"])))
                        lineType = LineType.Product;
                    else if (!string.IsNullOrEmpty(Convert.ValueToString(dataLine["CodPartida"])))
                        lineType = LineType.Heading;
                    else if (!string.IsNullOrEmpty(Convert.ValueToString(dataLine["CodCapitulo"])))
                        lineType = LineType.Chapter;
                    break;
            }

            // With updateLine set, the corrected type is written back in its reference form, so
            // the row is changed in place.
            if (updateLine)
                dataLine["TipoLinea"] = ((Enum)lineType).ToReference();

            return lineType;
        }

        /// <summary>
        /// True only when the number equals the value of some declared LineType member.
        /// </summary>
        public static bool TypeIsDefined(int lineType)
        {
            IOrderedEnumerable<int> LineTypes = Enum.GetValues(typeof(LineType)).Cast<int>().OrderBy(x => x);
            return LineTypes.Contains(lineType);
        }

        public static bool AllowQuantityNull(NoteType noteType, string documentStatus)
        {
            // A template document allows empty quantities whatever its note type. The status is
            // only parsed when it is non-empty.
            if (!string.IsNullOrEmpty(documentStatus) && Notes.Status(documentStatus) == NoteStatus.Template) return true;

            // Otherwise only the quotation, order, delivery note, inventory and transfer types
            // listed here allow an empty quantity.
            switch (noteType)
            {
                case NoteType.SalesQuotation:
                case NoteType.SalesOrder:
                case NoteType.SalesDeliveryNote:
                case NoteType.PurchaseQuotation:
                case NoteType.PurchaseOrder:
                case NoteType.PurchaseDeliveryNote:
                case NoteType.Inventory:
                case NoteType.InventoryClosed:
                case NoteType.TransferStorage:
                case NoteType.TransferStorageDelivery:
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Projects the stock figures the line would leave and returns the single most important
        /// warning, or None. It works in three phases: it picks the checks for the note type,
        /// adjusts the figures by the signed quantity, then tests the conditions in a fixed
        /// priority where the first match wins. When editing, modifiedQuantity is the line's
        /// previous quantity, which is backed out before the new one is added.
        /// </summary>
        public static StockWarningType CheckStockWarning(NoteType noteType, decimal quantity, decimal stock, decimal availableStock, decimal theoreticalStock, decimal safetyStock, decimal maximumStock, bool editing = false, decimal modifiedQuantity = 0)
        {
            bool checkStock = false,
                checkWithoutStock = false,
                checkAvailableStock = false,
                checkTheoreticalStock = false,
                checkSafetyStock = false,
                checkMaximumStock = false;

            StockWarningType retVal = StockWarningType.None;

            bool output = NoteExtension.IsOutput(noteType, quantity); // sentido genérico del albarán

            #region Comprueba que tipo de comprobaciones y actualizaciones se deben hacer en función del tipo de albarán
            // A note whose direction cannot lower the checked figures returns None at once:
            // non-output sales quotations, orders and transfers, output purchase quotations and
            // orders, and every closed inventory.
            switch (noteType)
            {
                case NoteType.SalesQuotation:
                    if (!output)
                        return StockWarningType.None;
                    checkAvailableStock = true;
                    checkTheoreticalStock = true;
                    break;
                case NoteType.SalesOrder:
                case NoteType.TransferStorage:
                    if (!output)
                        return StockWarningType.None;
                    checkAvailableStock = true;
                    checkTheoreticalStock = true;
                    checkWithoutStock = true;
                    checkSafetyStock = true;
                    break;
                case NoteType.PurchaseQuotation:
                case NoteType.PurchaseOrder:
                    if (output)
                        return StockWarningType.None;
                    checkTheoreticalStock = true;
                    checkSafetyStock = true;
                    checkMaximumStock = true;
                    break;
                case NoteType.InventoryClosed:
                    return StockWarningType.None;
                // Other note types are checked only when they change stock and the line is being
                // edited. WithoutStock is checked only when the edit moves more quantity in the
                // note's direction, and stock itself only when the quantity changed.
                default:
                    if (!NoteExtension.IsStockChange(noteType))
                        return StockWarningType.None;
                    if (!editing)
                        return StockWarningType.None;
                    if (output && quantity > modifiedQuantity)
                        checkWithoutStock = true;
                    else if (!output && quantity < modifiedQuantity)
                        checkWithoutStock = true;
                    checkStock = (quantity != modifiedQuantity);
                    checkSafetyStock = true;
                    checkMaximumStock = true;
                    break;
            }
            #endregion

            // Outside editing the previous quantity is ignored, so the full new quantity is
            // applied.
            if (!editing)
                modifiedQuantity = 0;

            // Outputs are made negative so that adding them lowers stock. The previous quantity is
            // flipped as well, so backing it out stays symmetric.
            if (output)
            {
                quantity *= -1;
                modifiedQuantity *= -1;
            }

            #region Realiza las actualizaciones en función del tipo de albarán
            // The WithoutStock test needs the projected stock, so it forces the stock projection.
            if (checkWithoutStock)
                checkStock = true;

            if (checkStock)
            {
                // For note types that do not change stock directly, the full quantity is added.
                // Stock-changing types adjust stock only when editing, by the difference between
                // the new and previous quantity.
                if (!NoteExtension.IsStockChange(noteType)) // albarán generico de entrada o salida
                {
                    stock += quantity;
                }
                else if (editing)
                {
                    stock -= modifiedQuantity;
                    stock += quantity;
                }
            }

            if (checkAvailableStock || checkTheoreticalStock)
            {
                // The same rule applies to available and theoretical stock, but keyed on whether
                // the note is an order.
                if (!NoteExtension.IsOrder(noteType)) // albarán genérico de entrada o salida
                {
                    availableStock += quantity;
                    theoreticalStock += quantity;
                }
                else if (editing)
                {
                    availableStock -= modifiedQuantity;
                    availableStock += quantity;
                    theoreticalStock -= modifiedQuantity;
                    theoreticalStock += quantity;
                }
            }

            // A safety or maximum level of zero or below counts as unset and disables that check.
            if (safetyStock <= 0)
                checkSafetyStock = false;

            if (maximumStock <= 0)
                checkMaximumStock = false;
            #endregion

            #region Muestra alertar en función del tipo de actualizaciones realizadas y de tipo de albarán

            // A theoretical shortage is reported here only when it is less deep than the available
            // shortage, or when availability is not checked. Otherwise the tests below run, so
            // WithoutStock or WithoutAvailableStock can match instead.
            if (checkTheoreticalStock && theoreticalStock < 0 && (theoreticalStock > availableStock || !checkAvailableStock))
            {
                retVal = StockWarningType.WithoutTheoreticalStock;
            }
            else if (checkWithoutStock && stock < 0)
            {
                // Example: in the default branch, editing an output line from 5 to 8 with stock 2
                // gives quantities -8 and -5. Stock becomes 2 + 5 - 8 = -1, so WithoutStock is
                // returned, since theoretical stock is not checked in that branch.
                retVal = StockWarningType.WithoutStock;
            }
            else if (checkAvailableStock && availableStock < 0)
            {
                retVal = StockWarningType.WithoutAvailableStock;
            }
            else if (checkSafetyStock && checkTheoreticalStock && theoreticalStock < safetyStock && (theoreticalStock > availableStock || !checkAvailableStock))
            {
                retVal = StockWarningType.BelowTheoreticalSafetyStock;
            }
            else if (checkSafetyStock && checkStock && stock < safetyStock)
            {
                retVal = StockWarningType.BelowSafetyStock;
            }
            else if (checkSafetyStock && checkAvailableStock && availableStock < safetyStock)
            {
                retVal = StockWarningType.BelowAvailableSafetyStock;
            }
            else if (checkMaximumStock && checkStock && stock > maximumStock)
            {
                retVal = StockWarningType.ExceedMaximumStock;
            }
            else if (checkMaximumStock && checkTheoreticalStock && theoreticalStock > maximumStock)
            {
                retVal = StockWarningType.ExceedTheoreticalMaximumStock;
            }

            #endregion

            return retVal;
        }

        /// <summary>
        /// None maps to null, so callers can show nothing. A value outside the listed members
        /// throws ArgumentOutOfRangeException.
        /// </summary>
        public static string StockWarningToMessage(StockWarningType stockWarning)
        {
            switch (stockWarning)
            {
                case StockWarningType.None:
                    return null;
                case StockWarningType.WithoutStock:
                    return Core.Properties.Resources.StockWarning_WithoutStock;
                case StockWarningType.WithoutAvailableStock:
                    return Core.Properties.Resources.StockWarning_WithoutAvailableStock;
                case StockWarningType.WithoutTheoreticalStock:
                    return Core.Properties.Resources.StockWarning_WithoutTheoreticalStock;
                case StockWarningType.BelowSafetyStock:
                    return Core.Properties.Resources.StockWarning_BelowSafetyStock;
                case StockWarningType.BelowAvailableSafetyStock:
                    return Core.Properties.Resources.StockWarning_BelowAvailableSafetyStock;
                case StockWarningType.BelowTheoreticalSafetyStock:
                    return Core.Properties.Resources.StockWarning_BelowTheoreticalSafetyStock;
                case StockWarningType.ExceedMaximumStock:
                    return Core.Properties.Resources.StockWarning_ExceedMaximumStock;
                case StockWarningType.ExceedTheoreticalMaximumStock:
                    return Core.Properties.Resources.StockWarning_ExceedTheoreticalMaximumStock;
                default:
                    throw new ArgumentOutOfRangeException(nameof(stockWarning));
            }
        }

        /// <summary>
        /// CamposModificados holds one '0' or '1' character per field, at the position given by the
        /// field's enum value counting from 1. Example: with "0101", the field whose value is 2
        /// reads "1" and returns true. An empty value, position 0 or a position past the end all
        /// read as unchanged.
        /// </summary>
        public static bool IsChangedField(DataRow dataLine, ChangeFieldLine fieldName)
        {
            if (string.IsNullOrWhiteSpace(Convert.ValueToString(dataLine["CamposModificados"]))) return false;
            int index = IndexChangedField(fieldName);
            if (index == 0)
            {
                return false;
            }
            else
            {
                if (index > Convert.ValueToString(dataLine["CamposModificados"]).Length) return false;
                return (Convert.ValueToString(dataLine["CamposModificados"]).Substring(index - 1, 1) == "1");
            }
        }

        /// <summary>
        /// Pads the flag string with '0' up to the field's position, then replaces that one
        /// character. Example: "01" with position 4 becomes "0100" and then "0101". Position 0
        /// leaves the row untouched.
        /// </summary>
        public static void SetChangedField(DataRow dataLine, ChangeFieldLine fieldName, bool changed = true)
        {
            int index = IndexChangedField(fieldName);
            if (index > 0)
            {
                string fields = Convert.ValueToString(dataLine["CamposModificados"]);
                if (index > fields.Length)
                    fields += new string('0', index - fields.Length);
                dataLine["CamposModificados"] = fields.Substring(0, index - 1) + (changed ? "1" : "0") + fields.Substring(index);
            }
        }

        /// <summary>
        /// Returns the enum's numeric value, which the two methods above use as the 1-based flag
        /// position. A result of 0 means the field has no position.
        /// </summary>
        public static int IndexChangedField(ChangeFieldLine fieldName)
        {
            int index = 0;
            try
            {
                index = (int)fieldName;
            }
            catch
            {
            }
            return index;
        }

        /// <summary>
        /// Produces the stored reference form that Type(object) parses back.
        /// </summary>
        public static string Type(LineType lineType)
        {
            return ((Enum)lineType).ToReference();
        }

        /// <summary>
        /// This method and the three below forward their arguments unchanged to NoteExtension.
        /// </summary>
        public static bool IsOutput(NoteType noteType, decimal quantity)
        {
            return NoteExtension.IsOutput(noteType, quantity);
        }

        public static bool IsInput(NoteType noteType, decimal quantity)
        {
            return NoteExtension.IsInput(noteType, quantity);
        }

        public static bool IsStockOutput(NoteType noteType, decimal quantity)
        {
            return NoteExtension.IsStockOutput(noteType, quantity);
        }

        public static bool IsStockInput(NoteType noteType, decimal quantity)
        {
            return NoteExtension.IsStockInput(noteType, quantity);
        }
    }
}
