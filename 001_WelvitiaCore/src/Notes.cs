/*
 * Maps short text codes to NoteType and NoteStatus values and answers classification questions
 * about note types and statuses. The object overloads first parse the code with Type or Status,
 * which throw HandledException for unknown codes, and then call the matching NoteType or
 * NoteStatus overload, which hands the question to an extension method on the enum. TypeIsValid
 * and StatusIsValid turn that exception into a boolean. GetStatusValid coerces a status into one
 * allowed for a given note type, and the decimal checks clamp precision counts into fixed ranges.
 * No state is kept between calls.
 */
using System;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Properties;

namespace Welvitia.Core
{

	public class Notes
    {
        /// <summary>
        /// Parses through Type and catches every exception, so an unknown code, or any failure
        /// while converting the value, yields false instead of propagating.
        /// </summary>
        public static bool TypeIsValid(object codeType)
        {
            try
            {
                Type(codeType);
                return true;
            }
            catch
            {
                return false;
            }
        }

        public static NoteType Type(object codeType)
		{
			// The code is converted to text, trimmed and upper-cased before matching, so " xm "
			// matches "XM" and returns TransferStorage.
			switch (Convert.ValueToString(codeType).Trim().ToUpper())
			{
				case "T":
					return NoteType.SalesQuotation;
				case "X":
					return NoteType.SalesOrder;
				case "C":
					return NoteType.SalesDeliveryNote;
				case "O":
					return NoteType.PurchaseQuotation;
				case "Q":
					return NoteType.PurchaseOrder;
				case "P":
					return NoteType.PurchaseDeliveryNote;
				case "TIN":
					return NoteType.Inventory;
				case "CIN":
					return NoteType.InventoryClosed;
				case "XM":
					return NoteType.TransferStorage;
				case "CM":
					return NoteType.TransferStorageDelivery;
				case "AS":
					return NoteType.NonStandardOutput;
				case "AE":
					return NoteType.NonStandardInput;
				case "CTF":
					return NoteType.SalesCertification;
				case "FS":
					return NoteType.ManufacturingOutput;
				case "FE":
					return NoteType.ManufacturingInput;
				case "AFS":
					return NoteType.ManufacturingOutputAuto;
				case "AFE":
					return NoteType.ManufacturingInputAuto;
				case "EXPC":
					return NoteType.SalesDispatches;
				case "EXPM":
					return NoteType.TransferStorageDispatches;
			}
			// Any code not listed, including an empty string, ends here. Status instead maps an
			// empty code to NoteStatus.None.
			throw new HandledException(string.Format(Resources.NoteType_NotFound, Formats.CodeInMessage(codeType)));
		}

		#region IsType

		/// <summary>
		/// These object overloads do not return false for an unrecognised code. Type throws
		/// HandledException before the question is asked.
		/// </summary>
		public static bool IsSale(object codeType)
		{
			return IsSale(Type(codeType));
		}

		public static bool IsPurchase(object codeType)
		{
			return IsPurchase(Type(codeType));
		}

		public static bool IsOrder(object codeType)
		{
			return IsOrder(Type(codeType));
		}

		public static bool IsReservesChange(object codeType)
        {
            return IsReservesChange(Type(codeType));
        }

        /// <summary>
        /// Checks only the first letter of the upper-cased code and does not parse it through
        /// Status. "A", "AC", "AE" and "AD" all return true.
        /// </summary>
        public static bool IsAccepted(object codeStatus)
        {
            return Convert.ValueToString(codeStatus).ToUpper().StartsWith("A");
        }

        public static bool IsClosed(object codeStatus)
        {
            // Checks only the last letter of the upper-cased code, so "C", "AC", "PC" and "RC" all
            // return true.
            return Convert.ValueToString(codeStatus).ToUpper().EndsWith("C");
        }

        /// <summary>
        /// The value is converted to text here and converted again inside Type. The result matches
        /// the other object overloads.
        /// </summary>
        public static bool IsQuotation(object codeType)
        {
            return IsQuotation(Type(Convert.ValueToString(codeType)));
        }

        public static bool IsDispatches(object codeType)
        {
            return IsDispatches(Type(Convert.ValueToString(codeType)));
        }

        public static bool IsDeliveryOrder(object codeType)
        {
            return IsDeliveryOrder(Type(Convert.ValueToString(codeType)));
        }

		/// <summary>
		/// Throws for an unknown type code, like the other object overloads.
		/// </summary>
		public static bool IsBillable(object codeNoteType)
		{
			return IsBillable(Type(codeNoteType));
		}

        #endregion

        #region Status

        /// <summary>
        /// Catches the HandledException that Status throws for unknown codes. The empty code is
        /// valid because Status maps it to None.
        /// </summary>
        public static bool StatusIsValid(object codeStatus)
        {
            try
            {
                Status(codeStatus);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Keeps the given status when it is allowed for the note type and otherwise returns a
        /// default for that type. The default is Pending for quotations, orders, storage transfers
        /// and dispatches, None for delivery notes and non-standard moves, and AllInventory for
        /// inventories. Types that match no case, such as the manufacturing ones, get the status
        /// back unchanged. For example, SalesOrder with Completed falls to the default branch and
        /// returns Pending.
        /// </summary>
        public static NoteStatus GetStatusValid(NoteType noteType, NoteStatus noteStatus)
        {
			var result = noteStatus;
			switch (noteType)
			{
				case NoteType.SalesQuotation:
				case NoteType.PurchaseQuotation:
					switch (noteStatus)
					{
						case NoteStatus.Pending:
						case NoteStatus.Accepted:
						case NoteStatus.Rejected:
						case NoteStatus.Completed:
						case NoteStatus.Closed:
							result = noteStatus;
							break;
						default:
							result = NoteStatus.Pending;
							break;
					}
                    break;
				case NoteType.SalesOrder:
				case NoteType.PurchaseOrder:
					switch (noteStatus)
					{
						case NoteStatus.Pending:
						case NoteStatus.Accepted:
						case NoteStatus.Rejected:
						case NoteStatus.PendingClosed:
						case NoteStatus.AcceptedClosed:
						case NoteStatus.AcceptedInPreparation:
						case NoteStatus.AcceptedReadyDeliver:
						case NoteStatus.RejectedClosed:
						case NoteStatus.Draft:
						case NoteStatus.Template:
							result = noteStatus;
							break;
						default:
							result = NoteStatus.Pending;
							break;
					}
					break;
				// Delivery notes keep only invoicing or finishing states. Any other status,
				// including Pending, becomes None.
				case NoteType.SalesDeliveryNote:
				case NoteType.PurchaseDeliveryNote:
					switch (noteStatus)
					{
						case NoteStatus.ReadyToInvoice:
						case NoteStatus.NotBillable:
						case NoteStatus.Closed:
						case NoteStatus.Completed:
							result = noteStatus;
							break;
						default:
							result = NoteStatus.None;
							break;
					}
					break;
				// Certifications always resolve to None, whatever status is passed.
				case NoteType.SalesCertification:
					result = NoteStatus.None;
					break;
				// Both open and closed inventories accept only the three inventory scopes and
				// default to AllInventory.
				case NoteType.Inventory:
				case NoteType.InventoryClosed:
					switch (noteStatus)
					{
						case NoteStatus.StockInventory:
						case NoteStatus.CostInventory:
						case NoteStatus.AllInventory:
							result = noteStatus;
							break;
						default:
							result = NoteStatus.AllInventory;
							break;
					}
					break;
				case NoteType.NonStandardOutput:
				case NoteType.NonStandardInput:
					switch (noteStatus)
					{
						case NoteStatus.Completed:
						case NoteStatus.Closed:
							result = noteStatus;
							break;
						default:
							result = NoteStatus.None;
							break;
					}
					break;
				case NoteType.TransferStorage:
					switch (noteStatus)
					{
						case NoteStatus.Pending:
						case NoteStatus.Closed:
						case NoteStatus.AcceptedInPreparation:
						case NoteStatus.AcceptedReadyDeliver:
						case NoteStatus.Draft:
						case NoteStatus.Template:
							result = noteStatus;
							break;
						default:
							result = NoteStatus.Pending;
							break;
					}
					break;
				// Transfer deliveries always resolve to None, like certifications.
				case NoteType.TransferStorageDelivery:
					result = NoteStatus.None;
					break;
				case NoteType.SalesDispatches:
				case NoteType.TransferStorageDispatches:
					switch (noteStatus)
					{
						case NoteStatus.Pending:
						case NoteStatus.Closed:
						case NoteStatus.Completed:
						case NoteStatus.Draft:
							result = noteStatus;
							break;
						default:
							result = NoteStatus.Pending;
							break;
					}
					break;
			}
			return result;
        }

        /// <summary>
        /// Like Type, the code is trimmed and upper-cased first. A blank or whitespace-only code
        /// trims to "" and returns None rather than throwing.
        /// </summary>
        public static NoteStatus Status(object codeStatus)
        {
            switch (Convert.ValueToString(codeStatus).Trim().ToUpper())
            {
                case "-W":
                    return NoteStatus.Template;
                case "-Z":
                    return NoteStatus.Draft;
                case "A":
                    return NoteStatus.Accepted;
                case "C":
                    return NoteStatus.Closed;
                case "AC":
                    return NoteStatus.AcceptedClosed;
                case "AE":
                    return NoteStatus.AcceptedInPreparation;
				case "AD":
					return NoteStatus.AcceptedReadyDeliver;
				case "P":
                    return NoteStatus.Pending;
                case "PC":
                    return NoteStatus.PendingClosed;
                case "R":
                    return NoteStatus.Rejected;
                case "RC":
                    return NoteStatus.RejectedClosed;
                case "T":
                    return NoteStatus.Completed;
                case "PF":
                    return NoteStatus.ReadyToInvoice;
                case "IS":
                    return NoteStatus.StockInventory;
                case "IC":
                    return NoteStatus.CostInventory;
                case "IT":
                    return NoteStatus.AllInventory;
                case "":
                    return NoteStatus.None;
            }
            throw new HandledException(string.Format(Resources.NoteStatus_NotFound, Formats.CodeInMessage(codeStatus)));
        }

        /// <summary>
        /// Gets a value indicating whether the note state is template or draft.
        /// </summary>
        /// <param name="codeStatus">Code of the status.</param>
        /// <returns>True is template or draft, false otherwise</returns>
        public static bool IsStatusTemplateOrDraft(object codeStatus)
        {
            // Checks only for a leading dash, without trimming. Both "-W" (Template) and "-Z"
            // (Draft) satisfy it.
            return Convert.ValueToString(codeStatus).StartsWith("-");
        }
        #endregion

        /// <summary>
        /// Parses the code first, so an unknown type throws before any subcategory is computed.
        /// </summary>
        public static int SubCategory(object codeType)
        {
            return SubCategory(Type(codeType));
        }

		public static short CheckCurrencyDecimals(object decimals)
		{
			// A non-numeric value falls back to 2 before clamping. "abc" gives 2 and "9" gives 7.
			return CheckCurrencyDecimals(decimals.ValueIsNumeric() ? decimals.ValueToInt16() : (short)2);
		}

		public static short CheckCurrencyDecimals(short decimals)
		{
			// Clamps per-unit currency precision to the range 0 through 7. For example, -1 becomes
			// 0 and 9 becomes 7.
			if (decimals < 0) return 0;
			if (decimals > 7) return 7;
			return decimals;
		}

		public static short CheckTotalCurrencyDecimals(object decimals)
		{
			// Same fallback of 2 for non-numeric input, but the total overload below caps the
			// result at 2.
			return CheckTotalCurrencyDecimals(decimals.ValueIsNumeric() ? decimals.ValueToInt16() : (short)2);
		}

		public static short CheckTotalCurrencyDecimals(short decimals)
		{
			// Totals are held to 0 through 2 decimals, so 5 becomes 2 and -3 becomes 0.
			if (decimals < 0) return 0;
			if (decimals > 2) return 2;
			return decimals;
		}

		/// <summary>
		/// Works in the opposite direction from Type(object), turning the enum into its reference
		/// text through the ToReference extension.
		/// </summary>
		public static string Type(NoteType noteType)
		{
			return noteType.ToReference();
		}

        #region IsType

        /// <summary>
        /// The NoteType overloads below only forward to extension methods on NoteType. The
        /// classification rules live in those extensions, not in this class.
        /// </summary>
        public static bool IsSale(NoteType noteType)
		{
			return noteType.IsSale();
		}

		public static bool IsPurchase(NoteType noteType)
		{
			return noteType.IsPurchase();
		}

		public static bool IsOrder(NoteType noteType)
		{
			return noteType.IsOrder();
		}

		public static bool IsTransferStorage(NoteType noteType)
		{
			return noteType.IsTransferStorage();
		}

        public static bool IsInventory(NoteType noteType)
        {
            return noteType.IsInventory();
        }

        public static bool IsOutput(NoteType noteType)
        {
            return noteType.IsOutput();
        }

        public static bool IsInput(NoteType noteType)
        {
            return noteType.IsInput();
        }

        public static bool IsStockOutput(NoteType noteType)
        {
            return noteType.IsStockOutput();
        }
		
		public static bool IsStockInput(NoteType noteType)
		{
			return noteType.IsStockInput();
		}

		public static bool IsStockChange(NoteType noteType)
		{
			return noteType.IsStockChange();
		}

		public static bool IsReservesChange(NoteType noteType)
		{
			return noteType.IsReservesChange();
		}

		public static bool IsOnWayChange(NoteType noteType)
		{
			return noteType.IsOnWayChange();
		}

		public static bool IsManufacturing(NoteType noteType)
		{
			return noteType.IsManufacturing();
		}

		#endregion

		#region Status

		/// <summary>
		/// These take an already parsed status. Unlike IsAccepted(object) and IsClosed(object),
		/// they do not inspect code letters here.
		/// </summary>
		public static bool IsAccepted(NoteStatus noteStatus)
		{
			return noteStatus.IsAccepted();
		}

		public static bool IsClosed(NoteStatus noteStatus)
		{
			return noteStatus.IsClosed();
		}

		/// <summary>
		/// The object overloads of IsQuotation and IsDeliveryOrder reach these after parsing the
		/// code.
		/// </summary>
		public static bool IsQuotation(NoteType noteType)
		{
			return noteType.IsQuotation();
		}

		public static bool IsDeliveryOrder(NoteType noteType)
		{
			return noteType.IsDeliveryOrder();
		}

		public static bool IsBillable(NoteType noteType)
		{
			return noteType.IsBillable();
		}

		public static bool IsCertification(NoteType noteType)
		{
			return noteType.IsCertification();
		}

		public static bool NoteWithOutVAT(NoteType noteType)
		{
			return noteType.NoteWithOutVAT();
		}

		public static bool IsPurchaseOrSale(NoteType noteType)
		{
			return noteType.IsPurchaseOrSale();
		}


		#endregion

		#region Status

		/// <summary>
		/// Unlike StatusIsValid(object), which only checks that a code parses, this asks the
		/// NoteStatus extension whether the value itself is valid.
		/// </summary>
		public static bool StatusIsValid(NoteStatus noteStatus)
		{
			return noteStatus.StatusIsValid();
		}

		/// <summary>
		/// Produces the text code for a status through ToReference, the reverse of Status(object).
		/// </summary>
		public static string Status(NoteStatus noteStatus)
		{
			return noteStatus.ToReference();
		}

		/// <summary>
		/// Decided by the NoteStatus extension, not by the leading-dash test used on raw codes.
		/// </summary>
		public static bool IsStatusTemplateOrDraft(NoteStatus noteStatus)
		{
			return noteStatus.IsStatusTemplateOrDraft();
		}

		#endregion

        public static bool WithTaxTreatment(NoteType noteType)
        {
            return noteType.WithTaxTreatment();
        }

        /// <summary>
        /// The return type is nullable, so callers must handle a null from the extension when a
        /// note type yields no property document type.
        /// </summary>
        public static PropertyDocumentType? GetPropertyDocumentType(NoteType noteType)
        {
            return noteType.GetPropertyDocumentType();
        }

        public static bool HasCustomer(NoteType noteType)
        {
            return noteType.HasCustomer();
        }

        public static bool HasSupplier(NoteType noteType)
        {
            return noteType.HasSupplier();
        }

        /// <summary>
        /// The object overload of SubCategory arrives here after Type has parsed the code.
        /// </summary>
        public static int SubCategory(NoteType noteType)
        {
            return noteType.SubCategory();
        }

    }
}
