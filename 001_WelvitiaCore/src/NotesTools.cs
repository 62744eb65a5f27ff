/*
 * Translates NoteType values into the strings the rest of the program keys on, and parses some of
 * those strings back into NoteType. Those strings are series parameter names, resource nouns, icon
 * file names, lowercase subprocess names, uppercase process codes and column names. All members
 * are static lookups with no fields, so calls share no state and need no order. Text enters
 * through CodeToType for enum member names, through SubProcessToType for exact subprocess names,
 * or through ProcessToType, which also accepts process-code prefixes and feeds GetProcess(string).
 * Unknown types mostly raise HandledException from NoteType_NotFound; a missing action yields
 * null, and SerialParameter and the field-name methods fall back to defaults.
 */
using System;
using R = Welvitia.Core.Properties.Resources;

namespace Welvitia.Core
{
    /// <summary>
    /// Clase con herramientas relacionadas con el tratamiento de los tipos de notas.
    /// </summary>
    public class NotesTools
    {
        #region Serial
        /// <summary>
        /// Obtiene el parámetro del sistema correspondiente a las series para un tipo de documento dado.
        /// </summary>
        /// <param name="noteType">El tipo de documento.</param>
        /// <returns>El parámetro de serie en la BD.</returns>
        public static string SerialParameter(NoteType noteType)
        {
            // Every branch below, default included, overwrites this value, so the empty initial
            // string is never returned.
            string serialParameter = string.Empty;

            // Types without a case here fall to the default and get SERIE_PREDETERMINADA; these
            // include InventoryClosed, TransferStorageDispatches and the four manufacturing types.
            // So unlike Name, this lookup never throws for an unlisted type.
            switch (noteType)
            {
                case NoteType.SalesQuotation:
                    serialParameter = "SERIE_CLI_PTO"; break;
                case NoteType.SalesOrder:
                    serialParameter = "SERIE_CLI_PED"; break;
                case NoteType.SalesDispatches:
                    serialParameter = "SERIE_EXPEDICION"; break;
                case NoteType.SalesDeliveryNote:
                    serialParameter = "SERIE_CLI_ALB"; break;
                case NoteType.PurchaseQuotation:
                    serialParameter = "SERIE_PRO_PTO"; break;
                case NoteType.PurchaseOrder:
                    serialParameter = "SERIE_PRO_PED"; break;
                case NoteType.PurchaseDeliveryNote:
                    serialParameter = "SERIE_PRO_ALB"; break;
                case NoteType.Inventory:
                    serialParameter = "SERIE_INVENTARIO"; break;
                case NoteType.SalesCertification:
                    serialParameter = "SERIE_CERTIFICACION"; break;
                case NoteType.NonStandardOutput:
                    serialParameter = "SERIE_SALIDA_NOESTANDAR"; break;
                case NoteType.NonStandardInput:
                    serialParameter = "SERIE_ENTRADA_NOESTANDAR"; break;
                // TransferStorage and its delivery counterpart fall through to one shared case, so
                // both types resolve to the same series parameter name.
                case NoteType.TransferStorage:
                case NoteType.TransferStorageDelivery:
                    serialParameter = "SERIE_TRASPASO_ALMACEN"; break;
                default:
                    serialParameter = "SERIE_PREDETERMINADA"; break;
            }

            return serialParameter;
        }
        #endregion

        #region Metodos Naming
        /// <summary>
        /// Obtiene el nombre de un tipo de documento.
        /// </summary>
        /// <param name="codeType">El código del tipo de documento.</param>
        /// <param name="nameInPlural">Indica si debe estar en plural.</param>
        /// <returns>El nombre del documento.</returns>
        public static string Name(object codeType, bool nameInPlural = false)
        {
            // Conversion of the raw code is left to Notes.Type. Its result then goes through the
            // NoteType overload, so a type that overload lacks ends in the HandledException thrown
            // there.
            return Name(Notes.Type(codeType), nameInPlural);
        }

        /// <summary>
        /// Obtiene el nombre de un tipo de documento.
        /// </summary>
        /// <param name="noteType">El tipo de documento.</param>
        /// <param name="nameInPlural">Indica si debe estar en plural.</param>
        /// <returns>El nombre del documento.</returns>
        public static string Name(NoteType noteType, bool nameInPlural = false)
        {
            // Both the singular and the plural are filled in every case and the choice is made
            // only at the end. A new case must set both, or the form it leaves out comes back as
            // an empty string.
            string noteName = string.Empty;
            string noteNamePlural = string.Empty;

            switch (noteType)
            {
                case NoteType.SalesQuotation:
                    noteName = R.Note_SalesQuotation_SingularNoun;
                    noteNamePlural = R.Note_SalesQuotation_PluralNoun;
                    break;

                case NoteType.SalesOrder:
                    noteName = R.Note_SalesOrder_SingularNoun;
                    noteNamePlural = R.Note_SalesOrder_PluralNoun;
                    break;

                // SalesDispatches and TransferStorageDispatches share the dispatch nouns, so
                // displayed text cannot tell the two apart. The same pairing recurs in
                // SubProcessFromType, GetProcess and the date, number and serial field methods.
                case NoteType.SalesDispatches:
                case NoteType.TransferStorageDispatches:
                    noteName = R.Note_Dispatches_SingularNoun;
                    noteNamePlural = R.Note_Dispatches_PluralNoun;
                    break;

                case NoteType.SalesDeliveryNote:
                    noteName = R.Note_SalesDeliveryNote_SingularNoun;
                    noteNamePlural = R.Note_SalesDeliveryNote_PluralNoun;
                    break;

                case NoteType.PurchaseQuotation:
                    noteName = R.Note_PurchaseQuotation_SingularNoun;
                    noteNamePlural = R.Note_PurchaseQuotation_PluralNoun;
                    break;

                case NoteType.PurchaseOrder:
                    noteName = R.Note_PurchaseOrder_SingularNoun;
                    noteNamePlural = R.Note_PurchaseOrder_PluralNoun;
                    break;

                case NoteType.PurchaseDeliveryNote:
                    noteName = R.Note_PurchaseDeliveryNote_SingularNoun;
                    noteNamePlural = R.Note_PurchaseDeliveryNote_PluralNoun;
                    break;

                case NoteType.Inventory:
                    noteName = R.Note_Inventory_SingularNoun;
                    noteNamePlural = R.Note_Inventory_PluralNoun;
                    break;

                // InventoryClosed has nouns of its own here, yet SubProcessFromType and GetProcess
                // treat it exactly as Inventory. The date, number and serial field methods do not
                // list it at all, so it gets their default FechaEntrega, NumAlbaran and
                // CodSerieAlbaran columns.
                case NoteType.InventoryClosed:
                    noteName = R.Note_InventoryClosed_SingularNoun;
                    noteNamePlural = R.Note_InventoryClosed_PluralNoun;
                    break;

                case NoteType.TransferStorage:
                    noteName = R.Note_TransferStorage_SingularNoun;
                    noteNamePlural = R.Note_TransferStorage_PluralNoun;
                    break;

                case NoteType.TransferStorageDelivery:
                    noteName = R.Note_TransferStorageDelivery_SingularNoun;
                    noteNamePlural = R.Note_TransferStorageDelivery_PluralNoun;
                    break;

                case NoteType.NonStandardOutput:
                    noteName = R.Note_NonStandardOutput_SingularNoun;
                    noteNamePlural = R.Note_NonStandardOutput_PluralNoun;
                    break;

                case NoteType.NonStandardInput:
                    noteName = R.Note_NonStandardInput_SingularNoun;
                    noteNamePlural = R.Note_NonStandardInput_PluralNoun;
                    break;

                case NoteType.SalesCertification:
                    noteName = R.Note_SalesCertification_SingularNoun;
                    noteNamePlural = R.Note_SalesCertification_PluralNoun;
                    break;

                // The four manufacturing types have names here, but SubProcessFromType and
                // GetProcess throw for them and SerialParameter gives them the default parameter.
                // A caller handling these types can therefore use Name but not the subprocess or
                // process lookups.
                case NoteType.ManufacturingOutput:
                    noteName = R.Note_ManufacturingOutput_SingularNoun;
                    noteNamePlural = R.Note_ManufacturingOutput_PluralNoun;
                    break;

                case NoteType.ManufacturingInput:
                    noteName = R.Note_ManufacturingInput_SingularNoun;
                    noteNamePlural = R.Note_ManufacturingInput_PluralNoun;
                    break;

                case NoteType.ManufacturingOutputAuto:
                    noteName = R.Note_ManufacturingOutputAuto_SingularNoun;
                    noteNamePlural = R.Note_ManufacturingOutputAuto_PluralNoun;
                    break;

                case NoteType.ManufacturingInputAuto:
                    noteName = R.Note_ManufacturingInputAuto_SingularNoun;
                    noteNamePlural = R.Note_ManufacturingInputAuto_PluralNoun;
                    break;

                default:
                    // The message is built with CodeInMessage on the value itself rather than with
                    // Name(...).NameInMessage() as SubProcessFromType and GetProcess do. Calling
                    // Name from this branch would re-enter the same default branch and recurse
                    // without end.
                    throw new Exceptions.HandledException(string.Format(R.NoteType_NotFound, noteType.CodeInMessage()));
            }

            // Example: Name(NoteType.SalesOrder, true) takes the SalesOrder case and returns
            // R.Note_SalesOrder_PluralNoun; with false it returns R.Note_SalesOrder_SingularNoun.
            return nameInPlural ? noteNamePlural : noteName;
        }

        /// <summary>
        /// Obtiene la imagen que se debe utilizar para realizar referencia a un documento.
        /// </summary>
        /// <param name="noteType">El tipo de documento.</param>
        /// <returns>El nombre de la imagen.</returns>
        public static string Image(NoteType noteType)
        {
            // The certification test runs first so that document type gets its own image whatever
            // IsSale reports for it. Sales are then tested before purchases, and only types that
            // none of those tests catch reach the inventory check.
            if (NoteType.SalesCertification == noteType) return "document_certification.png";
            else if (noteType.IsSale()) return "document_sales.png";
            else if (noteType.IsPurchase()) return "document_purchase.png";
            else if (NoteType.Inventory == noteType || NoteType.InventoryClosed == noteType) return "inventory.png";
            // Any type that none of the tests above matches gets this base image; unlike Name,
            // this method has no failing path of its own.
            return "document_base.png";
        }
        #endregion

        #region Metodos Conversion
        /// <summary>
        /// Obtiene el tipo de documento desde la definición del tipo.
        /// </summary>
        /// <param name="noteType">La definición del tipo.</param>
        /// <returns>El tipo de documento.</returns>
        public static NoteType CodeToType(string noteType)
        {
            // Wrapping the parse lets this method report every bad input as the same
            // HandledException that the other lookups in this class use.
            try
            {
                // Only enum member names are accepted, with case ignored: "salesorder" and
                // "SALESORDER" both give NoteType.SalesOrder, while a subprocess name such as
                // "ventas_pedidos" fails. Enum.Parse also accepts a numeric string and returns
                // that value even when no member defines it.
                return (NoteType)Enum.Parse(typeof(NoteType), noteType, true);
            }
            catch
            {
                // The bare catch turns any failure from Enum.Parse into HandledException carrying
                // the raw text, whether the input was null, empty or an unknown name. The original
                // exception is not passed on.
                throw new Exceptions.HandledException(string.Format(R.NoteType_NotFound, noteType));
            }
        }

        /// <summary>
        /// Obtiene el tipo desde el proceso.
        /// </summary>
        /// <param name="process">El proceso.</param>
        /// <returns>El tipo de documento.</returns>
        public static NoteType ProcessToType(string process)
        {
            // Lower-casing lets the uppercase codes from the GetProcess tables match the lowercase
            // literals below. A null argument fails here with NullReferenceException before any
            // HandledException can be raised.
            process = process.ToLower();
            // The exact names are tried first and are the same thirteen subprocess names that
            // SubProcessToType accepts, so any subprocess name also resolves here.
            switch (process)
            {
                case "entrada_atipica": return NoteType.NonStandardInput;
                case "inventario": return NoteType.Inventory;
                case "salida_atipica": return NoteType.NonStandardOutput;
                case "traspaso_almacen": return NoteType.TransferStorage;
                case "entrega_traspaso_almacen": return NoteType.TransferStorageDelivery;
                case "compras_albaranes": return NoteType.PurchaseDeliveryNote;
                case "compras_pedidos": return NoteType.PurchaseOrder;
                case "compras_oferta": return NoteType.PurchaseQuotation;
                case "ventas_albaranes": return NoteType.SalesDeliveryNote;
                // Besides being a subprocess name, "alm_expediciones" is the lowercase form of the
                // dispatch table's Show code ALM_EXPEDICIONES. That Show code therefore resolves
                // to SalesDispatches, unlike the other Show codes.
                case "alm_expediciones": return NoteType.SalesDispatches;
                case "certificacion": return NoteType.SalesCertification;
                case "ventas_pedidos": return NoteType.SalesOrder;
                case "ventas_oferta": return NoteType.SalesQuotation;
                // Worked example: "NOTAS_CTE_PED_EDITAR" becomes "notas_cte_ped_editar", matches
                // no exact name and hits the "notas_cte_ped_" prefix, giving SalesOrder. Each
                // prefix maps to one type, so "NOTAS_INV_CERRAR" gives Inventory rather than
                // InventoryClosed. Codes produced for TransferStorageDispatches come back as
                // SalesDispatches.
                default:
                    // The order of these tests matters. "notas_alm_exp_" and "notas_alm_alb_" must
                    // come before the shorter "notas_alm_", or dispatch and transfer-delivery codes
                    // such as "notas_alm_exp_crear" would resolve to TransferStorage. Show and
                    // Reports codes such as "COMPRAS_PRESUPUESTOS" or "INF_ALMACENES" match no name
                    // or prefix and throw.
                    if (process.StartsWith("notas_alm_exp_")) return NoteType.SalesDispatches;
                    else if (process.StartsWith("notas_alm_alb_")) return NoteType.TransferStorageDelivery;
                    else if (process.StartsWith("notas_alm_")) return NoteType.TransferStorage;
                    else if (process.StartsWith("notas_cer_")) return NoteType.SalesCertification;
                    else if (process.StartsWith("notas_cte_alb_")) return NoteType.SalesDeliveryNote;
                    else if (process.StartsWith("notas_cte_ped_")) return NoteType.SalesOrder;
                    else if (process.StartsWith("notas_cte_pto_")) return NoteType.SalesQuotation;
                    else if (process.StartsWith("notas_ent_")) return NoteType.NonStandardInput;
                    else if (process.StartsWith("notas_inv_")) return NoteType.Inventory;
                    else if (process.StartsWith("notas_prv_alb_")) return NoteType.PurchaseDeliveryNote;
                    else if (process.StartsWith("notas_prv_ped_")) return NoteType.PurchaseOrder;
                    else if (process.StartsWith("notas_prv_pto_")) return NoteType.PurchaseQuotation;
                    else if (process.StartsWith("notas_sal_")) return NoteType.NonStandardOutput;
                    else throw new Exceptions.HandledException(string.Format(R.NoteType_NotFound, process.CodeInMessage()));
            }
        }

        /// <summary>
        /// Obtiene el tipo de documento desde su subproceso.
        /// </summary>
        /// <param name="subprocess">El subproceso.</param>
        /// <returns>El tipo de documento.</returns>
        public static NoteType SubProcessToType(string subprocess)
        {
            // Accepts the same thirteen names as the exact-match block of ProcessToType,
            // lower-cased first, but has no prefix fallback. A process code such as
            // "NOTAS_CTE_PED_EDITAR" therefore throws here, and a null argument throws
            // NullReferenceException from ToLower.
            switch (subprocess.ToLower())
            {
                case "certificacion": return NoteType.SalesCertification;
                case "compras_albaranes": return NoteType.PurchaseDeliveryNote;
                case "compras_oferta": return NoteType.PurchaseQuotation;
                case "compras_pedidos": return NoteType.PurchaseOrder;
                case "entrada_atipica": return NoteType.NonStandardInput;
                case "inventario": return NoteType.Inventory;
                case "salida_atipica": return NoteType.NonStandardOutput;
                case "traspaso_almacen": return NoteType.TransferStorage;
                case "ventas_albaranes": return NoteType.SalesDeliveryNote;
                case "alm_expediciones": return NoteType.SalesDispatches;
                case "ventas_oferta": return NoteType.SalesQuotation;
                case "ventas_pedidos": return NoteType.SalesOrder;
                case "entrega_traspaso_almacen": return NoteType.TransferStorageDelivery;
                // The message marks the text with CodeInMessage, as ProcessToType does, because
                // the input is a code and not a resolved type.
                default: throw new Exceptions.HandledException(string.Format(R.NoteType_NotFound, subprocess.CodeInMessage()));
            }
        }

        /// <summary>
        /// Obtiene el nombre del tipo de documento de acuerdo con su proceso.
        /// </summary>
        /// <param name="codeType">El tipo del documento.</param>
        /// <returns>El nombre del tipo de documento.</returns>
        public static string SubProcessFromType(string codeType)
        {
            try
            {
                // Parses the text as an enum member name through CodeToType, then maps it through
                // the NoteType overload. Example: "SalesOrder" becomes NoteType.SalesOrder and
                // then "ventas_pedidos".
                return SubProcessFromType(CodeToType(codeType));
            }
            catch
            {
                // Any failure in either step returns the input unchanged. That covers an unknown
                // name, a subprocess name such as "ventas_pedidos", and "ManufacturingInput",
                // which parses but has no subprocess. Callers cannot tell failure from success by
                // the result alone.
                return codeType;
            }
        }

        /// <summary>
        /// Obtiene el nombre del tipo de documento de acuerdo con su proceso.
        /// </summary>
        /// <param name="noteType">El tipo del documento.</param>
        /// <returns>El nombre del tipo de documento.</returns>
        public static string SubProcessFromType(NoteType noteType)
        {
            // Not a one-to-one inverse of SubProcessToType. SalesDispatches and
            // TransferStorageDispatches both give "alm_expediciones", which SubProcessToType turns
            // back into SalesDispatches. Inventory and InventoryClosed both give "inventario",
            // which comes back as Inventory.
            switch (noteType)
            {
                case NoteType.SalesCertification: return "certificacion";
                case NoteType.PurchaseDeliveryNote: return "compras_albaranes";
                case NoteType.PurchaseQuotation: return "compras_oferta";
                case NoteType.PurchaseOrder: return "compras_pedidos";
                case NoteType.SalesDeliveryNote: return "ventas_albaranes";
                case NoteType.SalesDispatches:
                case NoteType.TransferStorageDispatches: return "alm_expediciones";
                case NoteType.SalesQuotation: return "ventas_oferta";
                case NoteType.SalesOrder: return "ventas_pedidos";
                case NoteType.NonStandardInput: return "entrada_atipica";
                case NoteType.Inventory:
                case NoteType.InventoryClosed: return "inventario";
                case NoteType.NonStandardOutput: return "salida_atipica";
                case NoteType.TransferStorage: return "traspaso_almacen";
                case NoteType.TransferStorageDelivery: return "entrega_traspaso_almacen";
                // Types with no subprocess, such as the four manufacturing types, land here, and
                // the message uses their display name from Name. For a type that Name does not
                // know either, Name's own HandledException is thrown before this one is built.
                default: throw new Exceptions.HandledException(string.Format(R.NoteType_NotFound, Name(noteType).NameInMessage()));
            }
        }
        #endregion

        #region Métodos GetProcess
        /// <summary>
        /// Obtiene el proceso a partir del tipo y la acción especificados.
        /// </summary>
        /// <param name="noteType">El tipo de documento.</param>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        public static string GetProcess(string noteType, NoteProcess process)
        {
            // The text goes through ProcessToType, not CodeToType, so it may be a subprocess name
            // or a process code but not an enum member name; "SalesOrder" matches nothing and
            // throws. Example: ("ventas_pedidos", Modify) resolves to SalesOrder and returns
            // "NOTAS_CTE_PED_EDITAR".
            return GetProcess(ProcessToType(noteType), process);
        }

        /// <summary>
        /// Obtiene el proceso a partir del tipo y la acción especificados.
        /// </summary>
        /// <param name="noteType">El tipo de documento.</param>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        public static string GetProcess(NoteType noteType, NoteProcess process)
        {
            // Each type delegates to a private table; InventoryClosed reuses the Inventory table
            // and TransferStorageDispatches the dispatch table, so each gets its partner's codes.
            // A known type lacking the requested action gets null from its table rather than an
            // exception, so callers must check the result.
            switch (noteType)
            {
                case NoteType.PurchaseQuotation: return GetProcessPurchaseQuotation(process);
                case NoteType.PurchaseOrder: return GetProcessPurchaseOrder(process);
                case NoteType.PurchaseDeliveryNote: return GetProcessPurchaseDeliveryNote(process);
                case NoteType.SalesQuotation: return GetProcessSalesQuotation(process);
                case NoteType.SalesOrder: return GetProcessSalesOrder(process);
                case NoteType.SalesDeliveryNote: return GetProcessSalesDeliveryNote(process);
                case NoteType.SalesDispatches:
                case NoteType.TransferStorageDispatches: return GetProcessDispatchesNote(process);
                case NoteType.SalesCertification: return GetProcessSalesCertification(process);
                case NoteType.TransferStorage: return GetProcessTransferStorage(process);
                case NoteType.TransferStorageDelivery: return GetProcessTransferStorageDelivery(process);
                case NoteType.Inventory:
                case NoteType.InventoryClosed: return GetProcessInventory(process);
                case NoteType.NonStandardOutput: return GetProcessNonStandardOutput(process);
                case NoteType.NonStandardInput: return GetProcessNonStandardInput(process);
                // Reached by types without a table, such as the manufacturing types. The message
                // is built from Name, which throws first for a type it does not know.
                default: throw new Exceptions.HandledException(string.Format(R.NoteType_NotFound, Name(noteType).NameInMessage()));
            }
        }

        /// <summary>
        /// Obtiene el proceso. Compras - Presupuestos.
        /// </summary>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        private static string GetProcessPurchaseQuotation(NoteProcess process)
        {
            // Every code except Show and Reports begins with NOTAS_PRV_PTO_, the prefix
            // ProcessToType maps back to PurchaseQuotation. A new action coded with another prefix
            // would not resolve back to this type.
            switch (process)
            {
                case NoteProcess.Show: return "COMPRAS_PRESUPUESTOS";
                case NoteProcess.Add: return "NOTAS_PRV_PTO_CREAR";
                case NoteProcess.Modify: return "NOTAS_PRV_PTO_EDITAR";
                case NoteProcess.Duplicate: return "NOTAS_PRV_PTO_DUPLICAR";
                case NoteProcess.Delete: return "NOTAS_PRV_PTO_ELIMINAR";
                case NoteProcess.ReportDocuments: return "NOTAS_PRV_PTO_IMPRIMIR";
                case NoteProcess.ReportListing: return "NOTAS_PRV_PTO_LISTAR";
                case NoteProcess.Reports: return "INF_COMPRAS_PRESUPUESTOS";
                case NoteProcess.Accepted: return "NOTAS_PRV_PTO_ACEPTAR";
                case NoteProcess.Pending: return "NOTAS_PRV_PTO_PENDIENTE";
                // Rejected maps to a RECHAZAR code here, while both order tables map the same
                // action to a RETENER code.
                case NoteProcess.Rejected: return "NOTAS_PRV_PTO_RECHAZAR";
                case NoteProcess.Completed: return "NOTAS_PRV_PTO_FINALIZAR";
                case NoteProcess.NewVersion: return "NOTAS_PRV_PTO_NUEVAVERSION";
                case NoteProcess.ConvertToOrder: return "NOTAS_PRV_PTO_PEDIDO";
                case NoteProcess.ConvertToDeliveryNote: return "NOTAS_PRV_PTO_ENTREGAR";
                case NoteProcess.ChangeClassification: return "NOTAS_PRV_PTO_CAMBIARCLASIFICA";
                case NoteProcess.ChangeSituation: return "NOTAS_PRV_PTO_CAMBIARSITUACION";
                case NoteProcess.OpenFiles: return "NOTAS_PRV_PTO_ARCHIVOABRIR";
                case NoteProcess.DeleteFiles: return "NOTAS_PRV_PTO_ARCHIVOELIMINAR";
                case NoteProcess.ImportFiles: return "NOTAS_PRV_PTO_ARCHIVOIMPORTAR";
            }
            // Actions this table lacks fall out of the switch and return null; examples are Close,
            // CreateInvoice and ConvertToCertification.
            return null;
        }

        /// <summary>
        /// Obtiene el proceso. Compras - Pedidos.
        /// </summary>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        private static string GetProcessPurchaseOrder(NoteProcess process)
        {
            // Order codes share the NOTAS_PRV_PED_ prefix. Unlike the quotation table, this one
            // has Close, UnClose, the billable states and CreateInvoice. It lacks Completed,
            // NewVersion and ConvertToOrder, which return null.
            switch (process)
            {
                case NoteProcess.Show: return "COMPRAS_PEDIDOS";
                case NoteProcess.Add: return "NOTAS_PRV_PED_CREAR";
                case NoteProcess.Modify: return "NOTAS_PRV_PED_EDITAR";
                case NoteProcess.Duplicate: return "NOTAS_PRV_PED_DUPLICAR";
                case NoteProcess.Delete: return "NOTAS_PRV_PED_ELIMINAR";
                case NoteProcess.ReportDocuments: return "NOTAS_PRV_PED_IMPRIMIR";
                case NoteProcess.ReportListing: return "NOTAS_PRV_PED_LISTAR";
                case NoteProcess.Reports: return "INF_COMPRAS_PEDIDOS";
                case NoteProcess.Close: return "NOTAS_PRV_PED_CERRAR";
                case NoteProcess.UnClose: return "NOTAS_PRV_PED_REABRIR";
                case NoteProcess.ConvertToDeliveryNote: return "NOTAS_PRV_PED_ENTREGAR";
                case NoteProcess.CreateInvoice: return "NOTAS_PRV_PED_FACTURAR";
                case NoteProcess.Accepted: return "NOTAS_PRV_PED_ACEPTAR";
                case NoteProcess.Pending: return "NOTAS_PRV_PED_PENDIENTE";
                case NoteProcess.Rejected: return "NOTAS_PRV_PED_RETENER";
                case NoteProcess.StatusBillable: return "NOTAS_PRV_PED_FACTURABLE";
                case NoteProcess.StatusNotBillable: return "NOTAS_PRV_PED_NOFACTURABLE";
                case NoteProcess.ChangeClassification: return "NOTAS_PRV_PED_CAMBIARCLASIFICA";
                case NoteProcess.ChangeSituation: return "NOTAS_PRV_PED_CAMBIARSITUACION";
                case NoteProcess.OpenFiles: return "NOTAS_PRV_PED_ARCHIVOABRIR";
                case NoteProcess.DeleteFiles: return "NOTAS_PRV_PED_ARCHIVOELIMINAR";
                case NoteProcess.ImportFiles: return "NOTAS_PRV_PED_ARCHIVOIMPORTAR";
            }
            return null;
        }

        /// <summary>
        /// Obtiene el proceso. Compras - Albaranes.
        /// </summary>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        private static string GetProcessPurchaseDeliveryNote(NoteProcess process)
        {
            // Delivery-note codes share NOTAS_PRV_ALB_. There are no Accepted, Pending, Rejected,
            // Close or conversion actions, so those return null, and billing is limited to the
            // billable states and CreateInvoice.
            switch (process)
            {
                case NoteProcess.Show: return "COMPRAS_ALBARANES";
                case NoteProcess.Add: return "NOTAS_PRV_ALB_CREAR";
                case NoteProcess.Modify: return "NOTAS_PRV_ALB_EDITAR";
                case NoteProcess.Duplicate: return "NOTAS_PRV_ALB_DUPLICAR";
                case NoteProcess.Delete: return "NOTAS_PRV_ALB_ELIMINAR";
                case NoteProcess.ReportDocuments: return "NOTAS_PRV_ALB_IMPRIMIR";
                case NoteProcess.ReportListing: return "NOTAS_PRV_ALB_LISTAR";
                case NoteProcess.Reports: return "INF_COMPRAS_ALBARANES";
                case NoteProcess.StatusBillable: return "NOTAS_PRV_ALB_FACTURABLE";
                case NoteProcess.StatusNotBillable: return "NOTAS_PRV_ALB_NOFACTURABLE";
                case NoteProcess.CreateInvoice: return "NOTAS_PRV_ALB_FACTURAR";
                case NoteProcess.ChangeClassification: return "NOTAS_PRV_ALB_CAMBIARCLASIFICA";
                case NoteProcess.ChangeSituation: return "NOTAS_PRV_ALB_CAMBIARSITUACION";
                case NoteProcess.OpenFiles: return "NOTAS_PRV_ALB_ARCHIVOABRIR";
                case NoteProcess.DeleteFiles: return "NOTAS_PRV_ALB_ARCHIVOELIMINAR";
                case NoteProcess.ImportFiles: return "NOTAS_PRV_ALB_ARCHIVOIMPORTAR";
            }
            return null;
        }

        /// <summary>
        /// Obtiene el proceso. Ventas - Presupuestos.
        /// </summary>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        private static string GetProcessSalesQuotation(NoteProcess process)
        {
            // Mirrors the purchase quotation table action for action under NOTAS_CTE_PTO_. It also
            // adds ConvertToCertification, which exists in no other table.
            switch (process)
            {
                case NoteProcess.Show: return "VENTAS_PRESUPUESTOS";
                case NoteProcess.Add: return "NOTAS_CTE_PTO_CREAR";
                case NoteProcess.Modify: return "NOTAS_CTE_PTO_EDITAR";
                case NoteProcess.Duplicate: return "NOTAS_CTE_PTO_DUPLICAR";
                case NoteProcess.Delete: return "NOTAS_CTE_PTO_ELIMINAR";
                case NoteProcess.ReportDocuments: return "NOTAS_CTE_PTO_IMPRIMIR";
                case NoteProcess.ReportListing: return "NOTAS_CTE_PTO_LISTAR";
                case NoteProcess.Reports: return "INF_VENTAS_PRESUPUESTOS";
                case NoteProcess.Accepted: return "NOTAS_CTE_PTO_ACEPTAR";
                case NoteProcess.Pending: return "NOTAS_CTE_PTO_PENDIENTE";
                case NoteProcess.Rejected: return "NOTAS_CTE_PTO_RECHAZAR";
                case NoteProcess.Completed: return "NOTAS_CTE_PTO_FINALIZAR";
                case NoteProcess.NewVersion: return "NOTAS_CTE_PTO_NUEVAVERSION";
                case NoteProcess.ConvertToOrder: return "NOTAS_CTE_PTO_PEDIDO";
                case NoteProcess.ConvertToDeliveryNote: return "NOTAS_CTE_PTO_ENTREGAR";
                case NoteProcess.ChangeClassification: return "NOTAS_CTE_PTO_CAMBIARCLASIFICA";
                case NoteProcess.ChangeSituation: return "NOTAS_CTE_PTO_CAMBIARSITUACION";
                case NoteProcess.ConvertToCertification: return "NOTAS_CTE_PTO_CERTIFICAR";
                case NoteProcess.OpenFiles: return "NOTAS_CTE_PTO_ARCHIVOABRIR";
                case NoteProcess.DeleteFiles: return "NOTAS_CTE_PTO_ARCHIVOELIMINAR";
                case NoteProcess.ImportFiles: return "NOTAS_CTE_PTO_ARCHIVOIMPORTAR";
            }
            return null;
        }

        /// <summary>
        /// Obtiene el proceso. Ventas - Pedidos.
        /// </summary>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        private static string GetProcessSalesOrder(NoteProcess process)
        {
            // The largest table, under NOTAS_CTE_PED_. It has every purchase order action plus the
            // preparation states, CheckAvailability, ProposeLogistics, CreateDirectInvoice and
            // LogisticsDistribution.
            switch (process)
            {
                case NoteProcess.Show: return "VENTAS_PEDIDOS";
                case NoteProcess.Add: return "NOTAS_CTE_PED_CREAR";
                case NoteProcess.Modify: return "NOTAS_CTE_PED_EDITAR";
                case NoteProcess.Duplicate: return "NOTAS_CTE_PED_DUPLICAR";
                case NoteProcess.Delete: return "NOTAS_CTE_PED_ELIMINAR";
                case NoteProcess.ReportDocuments: return "NOTAS_CTE_PED_IMPRIMIR";
                case NoteProcess.ReportListing: return "NOTAS_CTE_PED_LISTAR";
                case NoteProcess.Reports: return "INF_VENTAS_PEDIDOS";
                case NoteProcess.Close: return "NOTAS_CTE_PED_CERRAR";
                case NoteProcess.UnClose: return "NOTAS_CTE_PED_REABRIR";
                case NoteProcess.StatusInPreparation: return "NOTAS_CTE_PED_ENPREPARACION";
                // StatusPrepared maps to the ENPREPARACIONNO code, as in the transfer-storage
                // table, while the dispatch table uses a PREPARADO code for the same action.
                case NoteProcess.StatusPrepared: return "NOTAS_CTE_PED_ENPREPARACIONNO";
                case NoteProcess.CheckAvailability: return "NOTAS_CTE_PED_VIABILIDAD";
                case NoteProcess.ProposeLogistics: return "NOTAS_CTE_PED_PROPONLOGISTICA";
                case NoteProcess.ConvertToDeliveryNote: return "NOTAS_CTE_PED_ENTREGAR";
                case NoteProcess.Accepted: return "NOTAS_CTE_PED_ACEPTAR";
                case NoteProcess.Pending: return "NOTAS_CTE_PED_PENDIENTE";
                case NoteProcess.Rejected: return "NOTAS_CTE_PED_RETENER";
                case NoteProcess.StatusBillable: return "NOTAS_CTE_PED_FACTURABLE";
                case NoteProcess.StatusNotBillable: return "NOTAS_CTE_PED_NOFACTURABLE";
                case NoteProcess.ChangeClassification: return "NOTAS_CTE_PED_CAMBIARCLASIFICA";
                case NoteProcess.ChangeSituation: return "NOTAS_CTE_PED_CAMBIARSITUACION";
                case NoteProcess.CreateInvoice: return "NOTAS_CTE_PED_FACTURAR";
                case NoteProcess.CreateDirectInvoice: return "NOTAS_CTE_PED_FACTURADIRECTA";
                case NoteProcess.OpenFiles: return "NOTAS_CTE_PED_ARCHIVOABRIR";
                case NoteProcess.DeleteFiles: return "NOTAS_CTE_PED_ARCHIVOELIMINAR";
                case NoteProcess.ImportFiles: return "NOTAS_CTE_PED_ARCHIVOIMPORTAR";
                case NoteProcess.LogisticsDistribution: return "NOTAS_CTE_PED_DISTLOGISTICA";
            }
            return null;
        }

        /// <summary>
        /// Obtiene el proceso. Ventas - Expedición.
        /// </summary>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        private static string GetProcessDispatchesNote(NoteProcess process)
        {
            // Serves both SalesDispatches and TransferStorageDispatches, so their codes are
            // identical and ProcessToType sends all of them back to SalesDispatches. There is no
            // Duplicate and no Reports entry, so those return null.
            switch (process)
            {
                case NoteProcess.Show: return "ALM_EXPEDICIONES";
                case NoteProcess.Add: return "NOTAS_ALM_EXP_CREAR";
                case NoteProcess.Modify: return "NOTAS_ALM_EXP_EDITAR";
                case NoteProcess.Delete: return "NOTAS_ALM_EXP_ELIMINAR";
                case NoteProcess.ReportDocuments: return "NOTAS_ALM_EXP_IMPRIMIR";
                case NoteProcess.ReportListing: return "NOTAS_ALM_EXP_LISTAR";
                case NoteProcess.StatusInPreparation: return "NOTAS_ALM_EXP_ENPREPARACION";
                case NoteProcess.StatusPrepared: return "NOTAS_ALM_EXP_PREPARADO";
                case NoteProcess.Pending: return "NOTAS_ALM_EXP_PENDIENTE";
                case NoteProcess.ConvertToDeliveryNote: return "NOTAS_ALM_EXP_ENTREGAR";
                case NoteProcess.ProposeLogistics: return "NOTAS_ALM_EXP_PROPONLOGISTICA";
                case NoteProcess.UnClose: return "NOTAS_ALM_EXP_REABRIR";
                case NoteProcess.OpenFiles: return "NOTAS_ALM_EXP_ARCHIVOABRIR";
                case NoteProcess.DeleteFiles: return "NOTAS_ALM_EXP_ARCHIVOELIMINAR";
                case NoteProcess.ImportFiles: return "NOTAS_ALM_EXP_ARCHIVOIMPORTAR";
                case NoteProcess.LogisticsDistribution: return "NOTAS_ALM_EXP_DISTLOGISTICA";
            }
            return null;
        }

        /// <summary>
        /// Obtiene el proceso. Ventas - Albaranes.
        /// </summary>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        private static string GetProcessSalesDeliveryNote(NoteProcess process)
        {
            // Codes use NOTAS_CTE_ALB_. StatusToInvoice and StatusToNotInvoice appear only in this
            // table, and there are no Close, Accepted, Pending or Rejected actions.
            switch (process)
            {
                case NoteProcess.Show: return "VENTAS_ALBARANES";
                case NoteProcess.Add: return "NOTAS_CTE_ALB_CREAR";
                case NoteProcess.Modify: return "NOTAS_CTE_ALB_EDITAR";
                case NoteProcess.Duplicate: return "NOTAS_CTE_ALB_DUPLICAR";
                case NoteProcess.Delete: return "NOTAS_CTE_ALB_ELIMINAR";
                case NoteProcess.ReportDocuments: return "NOTAS_CTE_ALB_IMPRIMIR";
                case NoteProcess.ReportListing: return "NOTAS_CTE_ALB_LISTAR";
                case NoteProcess.Reports: return "INF_VENTAS_ALBARANES";
                case NoteProcess.StatusBillable: return "NOTAS_CTE_ALB_FACTURABLE";
                case NoteProcess.StatusNotBillable: return "NOTAS_CTE_ALB_NOFACTURABLE";
                case NoteProcess.StatusToInvoice: return "NOTAS_CTE_ALB_PREPARADOFACT";
                case NoteProcess.StatusToNotInvoice: return "NOTAS_CTE_ALB_PREPARADOFACTNO";
                case NoteProcess.CreateInvoice: return "NOTAS_CTE_ALB_FACTURAR";
                case NoteProcess.CreateDirectInvoice: return "NOTAS_CTE_ALB_FACTURADIRECTA";
                case NoteProcess.ChangeClassification: return "NOTAS_CTE_ALB_CAMBIARCLASIFICA";
                case NoteProcess.ChangeSituation: return "NOTAS_CTE_ALB_CAMBIARSITUACION";
                case NoteProcess.OpenFiles: return "NOTAS_CTE_ALB_ARCHIVOABRIR";
                case NoteProcess.DeleteFiles: return "NOTAS_CTE_ALB_ARCHIVOELIMINAR";
                case NoteProcess.ImportFiles: return "NOTAS_CTE_ALB_ARCHIVOIMPORTAR";
            }
            return null;
        }

        /// <summary>
        /// Obtiene el proceso. Ventas - Certificaciones.
        /// </summary>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        private static string GetProcessSalesCertification(NoteProcess process)
        {
            // Certification codes use NOTAS_CER_ with no second segment, matching the notas_cer_
            // prefix in ProcessToType. There is no Add, Duplicate or Reports entry, so those
            // return null, and CreateNextCertification appears only here.
            switch (process)
            {
                case NoteProcess.Show: return "VENTAS_CERTIFICACIONES";
                case NoteProcess.Modify: return "NOTAS_CER_EDITAR";
                case NoteProcess.Delete: return "NOTAS_CER_ELIMINAR";
                case NoteProcess.ReportDocuments: return "NOTAS_CER_IMPRIMIR";
                case NoteProcess.ReportListing: return "NOTAS_CER_LISTAR";
                case NoteProcess.CreateInvoice: return "NOTAS_CER_FACTURAR";
                case NoteProcess.ChangeClassification: return "NOTAS_CER_CAMBIARCLASIFICA";
                case NoteProcess.CreateNextCertification: return "NOTAS_CER_SIGUIENTECERTIFIC";
                case NoteProcess.OpenFiles: return "NOTAS_CER_ARCHIVOABRIR";
                case NoteProcess.DeleteFiles: return "NOTAS_CER_ARCHIVOELIMINAR";
                case NoteProcess.ImportFiles: return "NOTAS_CER_ARCHIVOIMPORTAR";
            }
            return null;
        }

        /// <summary>
        /// Obtiene el proceso. Transf. de Almacen - Pedidos.
        /// </summary>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        private static string GetProcessTransferStorage(NoteProcess process)
        {
            // Transfer codes use NOTAS_ALM_PED_, which has no prefix of its own in ProcessToType
            // and resolves only through the general "notas_alm_" test. Reports returns
            // INF_ALMACENES, shared with the delivered-transfer, inventory and both non-standard
            // tables, so that code cannot be mapped back to one type.
            switch (process)
            {
                case NoteProcess.Show: return "ALM_TRASPASOS";
                case NoteProcess.Add: return "NOTAS_ALM_PED_CREAR";
                case NoteProcess.Modify: return "NOTAS_ALM_PED_EDITAR";
                case NoteProcess.Duplicate: return "NOTAS_ALM_PED_DUPLICAR";
                case NoteProcess.Delete: return "NOTAS_ALM_PED_ELIMINAR";
                case NoteProcess.ReportDocuments: return "NOTAS_ALM_PED_IMPRIMIR";
                case NoteProcess.ReportListing: return "NOTAS_ALM_PED_LISTAR";
                case NoteProcess.Close: return "NOTAS_ALM_PED_CERRAR";
                case NoteProcess.UnClose: return "NOTAS_ALM_PED_REABRIR";
                case NoteProcess.Pending: return "NOTAS_ALM_PED_PENDIENTE";
                case NoteProcess.StatusInPreparation: return "NOTAS_ALM_PED_ENPREPARACION";
                case NoteProcess.StatusPrepared: return "NOTAS_ALM_PED_ENPREPARACIONNO";
                case NoteProcess.ConvertToDeliveryNote: return "NOTAS_ALM_PED_ENTREGAR";
                case NoteProcess.ProposeLogistics: return "NOTAS_ALM_PED_PROPONLOGISTICA";
                case NoteProcess.OpenFiles: return "NOTAS_ALM_PED_ARCHIVOABRIR";
                case NoteProcess.DeleteFiles: return "NOTAS_ALM_PED_ARCHIVOELIMINAR";
                case NoteProcess.ImportFiles: return "NOTAS_ALM_PED_ARCHIVOIMPORTAR";
                case NoteProcess.Reports: return "INF_ALMACENES";
                case NoteProcess.LogisticsDistribution: return "NOTAS_ALM_PED_DISTLOGISTICA";
            }
            return null;
        }

        /// <summary>
        /// Obtiene el proceso. Transf. de Almacen - Entregados.
        /// </summary>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        private static string GetProcessTransferStorageDelivery(NoteProcess process)
        {
            // Delivered-transfer codes use NOTAS_ALM_ALB_, which ProcessToType checks before the
            // general notas_alm_ prefix. This table has no state, close or logistics actions.
            switch (process)
            {
                case NoteProcess.Show: return "ALM_TRASPASOS_ENTREGADOS";
                case NoteProcess.Add: return "NOTAS_ALM_ALB_CREAR";
                case NoteProcess.Modify: return "NOTAS_ALM_ALB_EDITAR";
                case NoteProcess.Duplicate: return "NOTAS_ALM_ALB_DUPLICAR";
                case NoteProcess.Delete: return "NOTAS_ALM_ALB_ELIMINAR";
                case NoteProcess.ReportDocuments: return "NOTAS_ALM_ALB_IMPRIMIR";
                case NoteProcess.ReportListing: return "NOTAS_ALM_ALB_LISTAR";
                case NoteProcess.OpenFiles: return "NOTAS_ALM_ALB_ARCHIVOABRIR";
                case NoteProcess.DeleteFiles: return "NOTAS_ALM_ALB_ARCHIVOELIMINAR";
                case NoteProcess.ImportFiles: return "NOTAS_ALM_ALB_ARCHIVOIMPORTAR";
                case NoteProcess.Reports: return "INF_ALMACENES";
            }
            return null;
        }

        /// <summary>
        /// Obtiene el proceso. Inventarios.
        /// </summary>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        private static string GetProcessInventory(NoteProcess process)
        {
            // Used for both Inventory and InventoryClosed. UnClose maps to a DESHACERCIERRE code,
            // where the two order tables, the transfer table and the dispatch table use REABRIR.
            switch (process)
            {
                case NoteProcess.Show: return "ALM_INVENTARIOS";
                case NoteProcess.Add: return "NOTAS_INV_CREAR";
                case NoteProcess.Modify: return "NOTAS_INV_EDITAR";
                case NoteProcess.Duplicate: return "NOTAS_INV_DUPLICAR";
                case NoteProcess.Delete: return "NOTAS_INV_ELIMINAR";
                case NoteProcess.ReportDocuments: return "NOTAS_INV_IMPRIMIR";
                case NoteProcess.ReportListing: return "NOTAS_INV_LISTAR";
                case NoteProcess.Close: return "NOTAS_INV_CERRAR";
                case NoteProcess.UnClose: return "NOTAS_INV_DESHACERCIERRE";
                case NoteProcess.OpenFiles: return "NOTAS_INV_ARCHIVOABRIR";
                case NoteProcess.DeleteFiles: return "NOTAS_INV_ARCHIVOELIMINAR";
                case NoteProcess.ImportFiles: return "NOTAS_INV_ARCHIVOIMPORTAR";
                case NoteProcess.Reports: return "INF_ALMACENES";
            }
            return null;
        }

        /// <summary>
        /// Obtiene el proceso. Salidas Atípicas.
        /// </summary>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        private static string GetProcessNonStandardOutput(NoteProcess process)
        {
            // Codes use NOTAS_SAL_, resolved by the notas_sal_ prefix in ProcessToType. Only the
            // basic document, file and report actions are mapped.
            switch (process)
            {
                case NoteProcess.Show: return "ALM_SALIDAS_ATIPICAS";
                case NoteProcess.Add: return "NOTAS_SAL_CREAR";
                case NoteProcess.Modify: return "NOTAS_SAL_EDITAR";
                case NoteProcess.Duplicate: return "NOTAS_SAL_DUPLICAR";
                case NoteProcess.Delete: return "NOTAS_SAL_ELIMINAR";
                case NoteProcess.ReportDocuments: return "NOTAS_SAL_IMPRIMIR";
                case NoteProcess.ReportListing: return "NOTAS_SAL_LISTAR";
                case NoteProcess.OpenFiles: return "NOTAS_SAL_ARCHIVOABRIR";
                case NoteProcess.DeleteFiles: return "NOTAS_SAL_ARCHIVOELIMINAR";
                case NoteProcess.ImportFiles: return "NOTAS_SAL_ARCHIVOIMPORTAR";
                case NoteProcess.Reports: return "INF_ALMACENES";
            }
            return null;
        }

        /// <summary>
        /// Obtiene el proceso. Entradas Atípicas.
        /// </summary>
        /// <param name="process">La acción.</param>
        /// <returns>El proceso.</returns>
        private static string GetProcessNonStandardInput(NoteProcess process)
        {
            // The input counterpart of the table above, with NOTAS_ENT_ codes and the same set of
            // actions, so both tables return null for the same actions.
            switch (process)
            {
                case NoteProcess.Show: return "ALM_ENTRADAS_ATIPICAS";
                case NoteProcess.Add: return "NOTAS_ENT_CREAR";
                case NoteProcess.Modify: return "NOTAS_ENT_EDITAR";
                case NoteProcess.Duplicate: return "NOTAS_ENT_DUPLICAR";
                case NoteProcess.Delete: return "NOTAS_ENT_ELIMINAR";
                case NoteProcess.ReportDocuments: return "NOTAS_ENT_IMPRIMIR";
                case NoteProcess.ReportListing: return "NOTAS_ENT_LISTAR";
                case NoteProcess.OpenFiles: return "NOTAS_ENT_ARCHIVOABRIR";
                case NoteProcess.DeleteFiles: return "NOTAS_ENT_ARCHIVOELIMINAR";
                case NoteProcess.ImportFiles: return "NOTAS_ENT_ARCHIVOIMPORTAR";
                case NoteProcess.Reports: return "INF_ALMACENES";
            }
            return null;
        }
        #endregion

        #region Nombres de Campo
        /// <summary>
        /// Obtiene el nombre del campo que almacena el proveedor.
        /// </summary>
        /// <param name="noteType">Tipo de documento.</param>
        /// <returns>El nombre del campo.</returns>
        public static string PropertyField(NoteType noteType)
        {
            // Starts from the supplier column and switches to CodCliente only for the six listed
            // types. Every other type keeps CodProveedor, including NonStandardInput, Inventory,
            // TransferStorage and TransferStorageDispatches.
            string field = "CodProveedor";
            switch (noteType)
            {
                case NoteType.SalesQuotation:
                case NoteType.SalesOrder:
                case NoteType.SalesDeliveryNote:
                case NoteType.NonStandardOutput:
                case NoteType.SalesCertification:
                case NoteType.SalesDispatches:
                    field = "CodCliente";
                    break;
            }
            return field;
        }

        /// <summary>
        /// Obtiene el nombre del campo que almacena la fecha.
        /// </summary>
        /// <param name="noteType">Tipo de documento.</param>
        /// <returns>El nombre del campo.</returns>
        public static string DateField(NoteType noteType)
        {
            // The date, number and serial field methods use the same three groups. Quotations,
            // Inventory and both dispatch types take the Presupuesto columns, and the two orders
            // and TransferStorage take the Pedido columns. Everything else keeps the default,
            // InventoryClosed and SalesCertification included, so the three methods are kept in
            // step.
            string field = "FechaEntrega";
            switch (noteType)
            {
                case NoteType.SalesQuotation:
                case NoteType.PurchaseQuotation:
                case NoteType.Inventory:
                case NoteType.SalesDispatches:
                case NoteType.TransferStorageDispatches:
                    field = "FechaPresupuesto";
                    break;
                case NoteType.SalesOrder:
                case NoteType.PurchaseOrder:
                case NoteType.TransferStorage:
                    field = "FechaPedido";
                    break;
            }
            return field;
        }

        /// <summary>
        /// Obtiene el nombre del campo que almacena el número.
        /// </summary>
        /// <param name="noteType">Tipo de documento.</param>
        /// <returns>El nombre del campo.</returns>
        public static string NumberField(NoteType noteType)
        {
            // Example: NumberField(SalesDispatches) gives NumPresupuesto, matching DateField's
            // FechaPresupuesto and SerialField's CodSeriePresupuesto for the same type.
            // SalesDeliveryNote falls to the default NumAlbaran.
            string field = "NumAlbaran";
            switch (noteType)
            {
                case NoteType.SalesQuotation:
                case NoteType.PurchaseQuotation:
                case NoteType.Inventory:
                case NoteType.SalesDispatches:
                case NoteType.TransferStorageDispatches:
                    field = "NumPresupuesto";
                    break;
                case NoteType.SalesOrder:
                case NoteType.PurchaseOrder:
                case NoteType.TransferStorage:
                    field = "NumPedido";
                    break;
            }
            return field;
        }

        /// <summary>
        /// Obtiene el nombre del campo que almacena la serie.
        /// </summary>
        /// <param name="noteType">Tipo de documento.</param>
        /// <returns>El nombre del campo.</returns>
        public static string SerialField(NoteType noteType)
        {
            // Example: SerialField(TransferStorage) gives CodSeriePedido. This is a column name,
            // distinct from SerialParameter, which returns SERIE_TRASPASO_ALMACEN for the same
            // type.
            string field = "CodSerieAlbaran";
            switch (noteType)
            {
                case NoteType.SalesQuotation:
                case NoteType.PurchaseQuotation:
                case NoteType.Inventory:
                case NoteType.SalesDispatches:
                case NoteType.TransferStorageDispatches:
                    field = "CodSeriePresupuesto";
                    break;
                case NoteType.SalesOrder:
                case NoteType.PurchaseOrder:
                case NoteType.TransferStorage:
                    field = "CodSeriePedido";
                    break;
            }
            return field;
        }

        /// <summary>
        /// Obtiene el nombre del campo que almacena la versión.
        /// </summary>
        /// <param name="noteType">Tipo de documento.</param>
        /// <returns>El nombre del campo.</returns>
        public static string VersionField(NoteType noteType)
        {
            // Only the two quotation types have a version column, the same two whose process
            // tables map NewVersion. Any other type gets an empty string, which callers must treat
            // as no field.
            if (noteType == NoteType.PurchaseQuotation || noteType == NoteType.SalesQuotation)
                return "VersionPresupuesto";
            return string.Empty;
        }

        /// <summary>
        /// Obtiene el nombre del campo que almacena la cantidad del documento asociado.
        /// </summary>
        /// <param name="noteType">Tipo de documento.</param>
        /// <returns>El nombre del campo.</returns>
        public static string DeliveryNumberField(NoteType noteType)
        {
            // Only SalesCertification has this column; every other type gets an empty string, so
            // callers must check for it before using the name.
            if (noteType == NoteType.SalesCertification)
                return "NumEntrega";
            return string.Empty;
        }
        #endregion
    }
}
