using System;
using Welvitia.Core;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Properties;

namespace Welvitia.Core
{
    /// <summary>
    /// Métodos de extensión de de la clase Notes y su colección.
    /// </summary>
    public static class NoteExtension
    {
        /// <summary>
        /// Devuelve true cuando el tipo de documento es de venta, albarán o certificación.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsSale(this NoteType noteType)
        {
            if (noteType == NoteType.SalesQuotation ||
                noteType == NoteType.SalesOrder ||
                noteType == NoteType.SalesDeliveryNote ||
                noteType == NoteType.SalesCertification) return true;
            return false;
        }
        /// <summary>
        /// Devuelve true cuando el tipo de documento es de compra o albarán de compra.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsPurchase(this NoteType noteType)
        {
            if (noteType == NoteType.PurchaseQuotation ||
                noteType == NoteType.PurchaseOrder ||
                noteType == NoteType.PurchaseDeliveryNote) return true;
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de pedido.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsOrder(this NoteType noteType)
        {
            if (noteType == NoteType.SalesOrder ||
                noteType == NoteType.PurchaseOrder) return true;
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de transferencia.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsTransferStorage(this NoteType noteType)
        {
            if (noteType == NoteType.TransferStorage ||
                noteType == NoteType.TransferStorageDelivery) return true;
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de inventario.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsInventory(this NoteType noteType)
        {
            if (noteType == NoteType.Inventory ||
                noteType == NoteType.InventoryClosed) return true;
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de salida.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsOutput(this NoteType noteType)
        {
            // IsSale includes quotations and orders, so this is about direction only, not whether
            // stock moves; see IsStockOutput for that.
            if (noteType.IsSale() ||
                noteType.IsDispatches() ||
                noteType.IsTransferStorage() ||
                noteType == NoteType.NonStandardOutput ||
                noteType == NoteType.ManufacturingOutput ||
                noteType == NoteType.ManufacturingOutputAuto) return true;
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de salida y la cantidad indicada no es negativa. En los documentos que no tienen sentido de salida siempre devuelve false. En los documentos que tienen sentido de salida y no tienen sentido de entrada solo se tiene en cuenta el signo, devolviendo false cuando es negativo.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        /// <param name="quantity">Cantidad de signo a tener en cuenta.</param>
        public static bool IsOutput(this NoteType noteType, object quantity)
        {
            return IsOutput(noteType, Convert.ValueToDecimal(quantity));
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de salida y la cantidad indicada no es negativa. En los documentos que no tienen sentido de salida siempre devuelve false. En los documentos que tienen sentido de salida y no tienen sentido de entrada solo se tiene en cuenta el signo, devolviendo false cuando es negativo.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        /// <param name="quantity">Cantidad de signo a tener en cuenta.</param>
        public static bool IsOutput(this NoteType noteType, decimal quantity)
        {
            var result = IsOutput(noteType);
            // Zero counts as positive. A negative quantity flips the answer, so a negative sales
            // return reads as not an output.
            if (quantity >= 0) return result;
            // Types with no direction at all also flip here, so for them a negative quantity
            // returns true.
            return !result;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de entrada.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsInput(this NoteType noteType)
        {
            // Transfers appear in both IsInput and IsOutput, since they take stock from one store
            // and put it in another.
            if (noteType.IsPurchase() ||
                noteType.IsTransferStorage() ||
                noteType == NoteType.NonStandardInput ||
                noteType == NoteType.ManufacturingInput ||
                noteType == NoteType.ManufacturingInputAuto) return true;
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de entrada y la cantidad indicada no es negativa. En los documentos que no tienen sentido de entrada siempre devuelve false. En los documentos que tienen sentido de entrada y no tienen sentido de salida solo se tiene en cuenta el signo, devolviendo false cuando es negativo.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        /// <param name="quantity">Cantidad de signo a tener en cuenta.</param>
        public static bool IsInput(this NoteType noteType, object quantity)
        {
            return IsInput(noteType, Convert.ValueToDecimal(quantity));
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de entrada y la cantidad indicada no es negativa. En los documentos que no tienen sentido de entrada siempre devuelve false. En los documentos que tienen sentido de entrada y no tienen sentido de salida solo se tiene en cuenta el signo, devolviendo false cuando es negativo.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        /// <param name="quantity">Cantidad de signo a tener en cuenta.</param>
        public static bool IsInput(this NoteType noteType, decimal quantity)
        {
            var result = IsInput(noteType);
            // As in IsOutput, zero keeps the type's result and a negative quantity flips it.
            if (quantity >= 0) return result;
            return !result;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento afecta a la salida de mercancia.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsStockOutput(this NoteType noteType)
        {
            // Only delivery-type and closing documents move physical stock; quotations and orders
            // do not.
            switch (noteType)
            {
                case NoteType.SalesDeliveryNote:
                case NoteType.NonStandardOutput:
                case NoteType.TransferStorageDelivery:
                case NoteType.ManufacturingOutput:
                case NoteType.ManufacturingOutputAuto:
                // A closed inventory counts as an output here, but it is not listed in
                // IsStockInput.
                case NoteType.InventoryClosed:
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento indicado afecta a la salida de mercancia con la cantidad indicada. Siempre se comprueba el signo de la cantidad.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        /// <param name="quantity">Cantidad de signo a tener en cuenta.</param>
        public static bool IsStockOutput(this NoteType noteType, object quantity)
        {
            return IsStockOutput(noteType, Convert.ValueToDecimal(quantity));
        }
        /// <summary>
        /// Devuelve true si el tipo de documento indicado afecta a la salida de mercancia con la cantidad indicada. Siempre se comprueba el signo de la cantidad.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        /// <param name="quantity">Cantidad de signo a tener en cuenta.</param>
        public static bool IsStockOutput(this NoteType noteType, decimal quantity)
        {
            var result = IsStockOutput(noteType);
            // A negative quantity on a type that does not move stock returns true, so callers
            // should check IsStockChange first.
            if (quantity >= 0) return result;
            return !result;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento afecta a la entrada de mercancia.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsStockInput(this NoteType noteType)
        {
            switch (noteType)
            {
                case NoteType.PurchaseDeliveryNote:
                case NoteType.NonStandardInput:
                // TransferStorageDelivery is both an input and an output of stock, one store for
                // each.
                case NoteType.TransferStorageDelivery:
                case NoteType.ManufacturingInput:
                case NoteType.ManufacturingInputAuto:
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento indicado afecta a la entrada de mercancia con la cantidad indicada. Siempre se comprueba el signo de la cantidad.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        /// <param name="quantity">Cantidad de signo a tener en cuenta.</param>
        public static bool IsStockInput(this NoteType noteType, object quantity)
        {
            return IsStockInput(noteType, Convert.ValueToDecimal(quantity));
        }
        /// <summary>
        /// Devuelve true si el tipo de documento indicado afecta a la entrada de mercancia con la cantidad indicada. Siempre se comprueba el signo de la cantidad.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        /// <param name="quantity">Cantidad de signo a tener en cuenta.</param>
        public static bool IsStockInput(this NoteType noteType, decimal quantity)
        {
            var result = IsStockInput(noteType);
            if (quantity >= 0) return result;
            return !result;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento afecta a la salida o a la entrada de mercancia.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsStockChange(this NoteType noteType)
        {
            if (noteType.IsStockOutput()) return true;
            if (noteType.IsStockInput()) return true;
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento afecta a la cantidad reservada del articulo.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsReservesChange(this NoteType noteType)
        {
            // Only these two types touch reserved quantity, and TransferStorage also touches
            // in-transit quantity in IsOnWayChange.
            if (noteType == NoteType.SalesOrder ||
                noteType == NoteType.TransferStorage) return true;
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento afecta a la carga del articulo.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsOnWayChange(this NoteType noteType)
        {
            if (noteType == NoteType.PurchaseOrder ||
                noteType == NoteType.TransferStorage) return true;
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento indicado es de manifactura.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsManufacturing(this NoteType noteType)
        {
            switch (noteType)
            {
                case NoteType.ManufacturingOutput:
                case NoteType.ManufacturingOutputAuto:
                case NoteType.ManufacturingInput:
                case NoteType.ManufacturingInputAuto:
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Devuelve true si el estado indicado es aceptado.
        /// </summary>
        /// <param name="noteStatus">Estado a comprobar.</param>
        /// <exception cref="ModelException">Devuelve error si el estado no se ha definido.</exception>
        /// <remarks>Siempre devuelve true en el caso de que el estado sea de plantilla.</remarks>
        public static bool IsAccepted(this NoteStatus noteStatus)
        {
            // The enum is turned into its reference code first; an undefined status throws
            // ModelException from ToReference or Notes.
            return Notes.IsAccepted(EnumExtension.ToReference(noteStatus));
        }
        /// <summary>
        /// Devuelve true si el estado indicado es de cerrado.
        /// </summary>
        /// <param name="noteStatus">Estado a comprobar.</param>
        /// <exception cref="ModelException">Devuelve error si el estado no se ha definido.</exception>
        public static bool IsClosed(this NoteStatus noteStatus)
        {
            return Notes.IsClosed(EnumExtension.ToReference(noteStatus));
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de presupuesto o inventario.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsQuotation(this NoteType noteType)
        {
            switch (noteType)
            {
                case NoteType.SalesQuotation:
                case NoteType.PurchaseQuotation:
                case NoteType.Inventory:
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de Albarán valorado o no valorado.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsDispatches(this NoteType noteType)
        {
            switch (noteType)
            {
                case NoteType.SalesDispatches:
                case NoteType.TransferStorageDispatches:
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de albarán.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsDeliveryOrder(this NoteType noteType)
        {
            switch (noteType)
            {
                case NoteType.SalesDeliveryNote:
                case NoteType.PurchaseDeliveryNote:
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de facturable.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsBillable(this NoteType noteType)
        {
            if (noteType == NoteType.PurchaseDeliveryNote ||
                noteType == NoteType.SalesOrder ||
                noteType == NoteType.SalesDeliveryNote ||
                noteType == NoteType.SalesCertification) return true;
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de certificación.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsCertification(this NoteType noteType)
        {
            if (noteType == NoteType.SalesCertification) return true;
            return false;
        }
        /// <summary>
        /// Devuelve si el tipo de documento no debería llevar impuestos.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool NoteWithOutVAT(this NoteType noteType)
        {
            if (noteType.IsManufacturing() ||
                noteType.IsTransferStorage() ||
                noteType == NoteType.TransferStorageDispatches ||
                noteType == NoteType.NonStandardOutput ||
                noteType == NoteType.NonStandardInput ||
                noteType.IsInventory() ||
                noteType.IsDispatches()) return true;
            return false;
        }
        /// <summary>
        /// Devuelve true si el tipo de documento es de compra o venta.
        /// </summary>
        /// <param name="noteType">Tipo de documento a comprobar.</param>
        public static bool IsPurchaseOrSale(this NoteType noteType)
        {
            if (noteType.IsSale() ||
                noteType.IsPurchase()) return true;
            return false;
        }
        /// <summary>
        /// Indica si el estado es válido y se ha definido en los recursos.
        /// </summary>
        /// <param name="noteStatus">Estado a comprobar.</param>
        public static bool StatusIsValid(this NoteStatus noteStatus)
        {
            try
            {
                // Success means only that ToReference found a reference for the status; the value
                // is not used.
                var status = EnumExtension.ToReference(noteStatus);
                return true;
            }
            catch
            {
                // Any exception, of whatever type, is taken to mean the status is invalid.
                return false;
            }
        }
        /// <summary>
        /// Indica que el estado indicado sea una Plantilla o Borrador.
        /// </summary>
        /// <param name="noteStatus">Estado de la nota.</param>
        public static bool IsStatusTemplateOrDraft(this NoteStatus noteStatus)
        {
            if (noteStatus == NoteStatus.Template || noteStatus == NoteStatus.Draft) return true;
            return false;
        }
        /// <summary>
        /// Determina si el tipo de documento dispone del tratamiento de IVA relacionado.
        /// </summary>
        /// <param name="noteType">Tipo de documento.</param>
        public static bool WithTaxTreatment(this NoteType noteType)
        {
            // Tax treatment exists only when the type has a customer or a supplier.
            if (noteType.GetPropertyDocumentType() == null) return false;
            return true;
        }
        /// <summary>
        /// Devuelve el tipo de propiedad con relación al tipo de tercero según el tipo de documento (Cliente o Proveedor).
        /// </summary>
        /// <param name="noteType">Tipo de documento.</param>
        public static PropertyDocumentType? GetPropertyDocumentType(this NoteType noteType)
        {
            // A customer is checked first; no type is in both lists, so the order does not change
            // the result.
            if (noteType.HasCustomer()) return PropertyDocumentType.Customer;
            else if (noteType.HasSupplier()) return PropertyDocumentType.Supplier;
            return null;
        }
        /// <summary>
        /// Determina si el tipo de documento tiene cliente.
        /// </summary>
        /// <param name="noteType">Tipo de documento.</param>
        public static bool HasCustomer(this NoteType noteType)
        {
            switch (noteType)
            {
                case NoteType.SalesQuotation:
                case NoteType.SalesOrder:
                case NoteType.SalesDeliveryNote:
                case NoteType.SalesCertification:
                // NonStandardOutput has a customer even though it is not a sale in IsSale.
                case NoteType.NonStandardOutput:
                case NoteType.SalesDispatches:
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Determina si el tipo de documento tiene proveedor.
        /// </summary>
        /// <param name="noteType">Tipo de documento.</param>
        public static bool HasSupplier(this NoteType noteType)
        {
            switch (noteType)
            {
                case NoteType.PurchaseQuotation:
                case NoteType.PurchaseOrder:
                case NoteType.PurchaseDeliveryNote:
                // NonStandardInput likewise has a supplier without counting as a purchase in
                // IsPurchase.
                case NoteType.NonStandardInput:
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Devuelve el identificador asociado en la tabla InformesSubTipo.
        /// </summary>
        /// <param name="noteType">Tipo de documento.</param>
        public static int SubCategory(this NoteType noteType)
        {
            // These codes are row ids in InformesSubTipo, so they must match that table.
            var subCategory = 0;
            switch (noteType)
            {
                case NoteType.SalesQuotation:
                    subCategory = 10;
                    break;
                case NoteType.SalesOrder:
                    subCategory = 11;
                    break;
                case NoteType.SalesDeliveryNote:
                    subCategory = 12;
                    break;
                case NoteType.PurchaseQuotation:
                    subCategory = 14;
                    break;
                case NoteType.PurchaseOrder:
                    subCategory = 15;
                    break;
                case NoteType.PurchaseDeliveryNote:
                    subCategory = 16;
                    break;
                case NoteType.Inventory:
                    subCategory = 25;
                    break;
                // An open and a closed inventory share sub-category 25.
                case NoteType.InventoryClosed:
                    subCategory = 25;
                    break;
                case NoteType.TransferStorage:
                    subCategory = 21;
                    break;
                case NoteType.TransferStorageDelivery:
                    subCategory = 22;
                    break;
                case NoteType.NonStandardOutput:
                    subCategory = 23;
                    break;
                case NoteType.NonStandardInput:
                    subCategory = 24;
                    break;
                case NoteType.SalesCertification:
                    subCategory = 20;
                    break;
                default:
                    // Types with no report sub-category, such as manufacturing, certification-free
                    // dispatches and ManufacturingInputAuto, throw instead of returning 0.
                    throw new HandledException(string.Format(Resources.Note_CategoryNotFound, Formats.CodeInMessage(noteType)));
            }
            return subCategory;
        }
    }
    /// <summary>
    /// Métodos relacionados con los filtros de Notas.
    /// </summary>
    public class NotesFilters
    {

        /// <summary>
        /// Devuelve un filtro para aplicar a una funcion que excluye de los resultados las notas que son plantilla y borrador.
        /// </summary>
        /// <param name="aliasTable">Alias de la tabla Notas, por defecto = Notas.</param>
        public static string ExcludeTemplateAndDraft(string aliasTable = "Notas")
        {
            // The alias is put into the SQL unescaped, so it must be a table name or alias. A null
            // status is kept, and any status starting with "-" is taken as template or draft, e.g.
            // "Notas.Estado NOT LIKE '-%'".
            return string.Format("({0}.Estado IS NULL OR {0}.Estado NOT LIKE '-%')", aliasTable);
        }
    }
}
