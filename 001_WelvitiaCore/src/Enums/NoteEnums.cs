using System;

namespace Welvitia.Core
{
    /// <summary>
    /// Tipos de documento (notas). ReferenceValue holds the code stored in Notas.CodTipoNota and
    /// parsed by Notes.Type; the members after the main list are older names kept as aliases of
    /// the main members and carry the same code, so ToReference works whichever name
    /// ToString picks for the value.
    /// </summary>
    public enum NoteType
    {
        [ReferenceValue("T")]
        SalesQuotation = 0,
        [ReferenceValue("X")]
        SalesOrder = 1,
        [ReferenceValue("C")]
        SalesDeliveryNote = 2,
        [ReferenceValue("O")]
        PurchaseQuotation = 3,
        [ReferenceValue("Q")]
        PurchaseOrder = 4,
        [ReferenceValue("P")]
        PurchaseDeliveryNote = 5,
        [ReferenceValue("TIN")]
        Inventory = 6,
        [ReferenceValue("CIN")]
        InventoryClosed = 7,
        [ReferenceValue("XM")]
        TransferStorage = 8,
        [ReferenceValue("CM")]
        TransferStorageDelivery = 9,
        [ReferenceValue("AS")]
        NonStandardOutput = 10,
        [ReferenceValue("AE")]
        NonStandardInput = 11,
        [ReferenceValue("CTF")]
        SalesCertification = 12,
        [ReferenceValue("FS")]
        ManufacturingOutput = 13,
        [ReferenceValue("FE")]
        ManufacturingInput = 14,
        [ReferenceValue("AFS")]
        ManufacturingOutputAuto = 15,
        [ReferenceValue("AFE")]
        ManufacturingInputAuto = 16,
        [ReferenceValue("EXPC")]
        SalesDispatches = 17,
        [ReferenceValue("EXPM")]
        TransferStorageDispatches = 18,

        // Types used only while a note is calculated or imported; they have no stored code.
        EscandalloCliente = 19,
        OrdenFabricacion = 20,
        PropuestaPedido = 21,
        TraspasoLogisticaStorage = 22,

        #region Aliases

        // Older names of the certification, the type that carries the certified percentages and
        // the delivery number (NumEntrega).
        [ReferenceValue("CTF")]
        PresupuestoCliente = SalesCertification,
        [ReferenceValue("T")]
        Sale = SalesQuotation,
        [ReferenceValue("X")]
        PedidoCliente = SalesOrder,
        [ReferenceValue("Q")]
        PedidoProveedor = PurchaseOrder,
        [ReferenceValue("CTF")]
        Delivery = SalesCertification,

        // Report form names (notas_cte_pto, notas_cte_ped, ...) of each type.
        [ReferenceValue("T")]
        CustomerPreliminaryQuotationNote = SalesQuotation,
        [ReferenceValue("X")]
        CustomerPreliminarySalesOrderNote = SalesOrder,
        [ReferenceValue("C")]
        CustomerDeliveryNote = SalesDeliveryNote,
        [ReferenceValue("CTF")]
        CustomerCertification = SalesCertification,
        [ReferenceValue("O")]
        SupplierPreliminaryPurchaseOrderNote = PurchaseQuotation,
        [ReferenceValue("Q")]
        SupplierPreliminaryInvoiceNote = PurchaseOrder,
        [ReferenceValue("P")]
        SupplierReceptionNote = PurchaseDeliveryNote,
        [ReferenceValue("AS")]
        OutputNote = NonStandardOutput,
        [ReferenceValue("AE")]
        InputNote = NonStandardInput,
        [ReferenceValue("TIN")]
        InventoryNote = Inventory,
        [ReferenceValue("CIN")]
        InventoryRegularizationNote = InventoryClosed,
        [ReferenceValue("XM")]
        ForwardingSalesOrderNote = TransferStorage,
        [ReferenceValue("CM")]
        ForwardingDeliveryNote = TransferStorageDelivery,
        [ReferenceValue("EXPC")]
        CustomerExportNote = SalesDispatches,
        [ReferenceValue("EXPM")]
        SupplierExportNote = TransferStorageDispatches,

        // Documents a work order generates (PartesTrabajo_*.CodTipoNota): time and material is
        // delivered with its price, time registration is recorded in an order without price and
        // warranty material leaves as a non-standard output without price.
        [ReferenceValue("C")]
        TimeAndMaterial = SalesDeliveryNote,
        [ReferenceValue("X")]
        TimeRegistration = SalesOrder,
        [ReferenceValue("AS")]
        Warranty = NonStandardOutput

        #endregion
    }

    /// <summary>
    /// Estados de los documentos. ReferenceValue holds the code stored in Notas.Estado and parsed
    /// by Notes.Status.
    /// </summary>
    public enum NoteStatus
    {
        [ReferenceValue("")]
        None = 0,
        [ReferenceValue("P")]
        Pending = 1,
        [ReferenceValue("A")]
        Accepted = 2,
        [ReferenceValue("R")]
        Rejected = 3,
        [ReferenceValue("T")]
        Completed = 4,
        [ReferenceValue("C")]
        Closed = 5,
        [ReferenceValue("PC")]
        PendingClosed = 6,
        [ReferenceValue("AC")]
        AcceptedClosed = 7,
        [ReferenceValue("RC")]
        RejectedClosed = 8,
        [ReferenceValue("AE")]
        AcceptedInPreparation = 9,
        [ReferenceValue("AD")]
        AcceptedReadyDeliver = 10,
        [ReferenceValue("PF")]
        ReadyToInvoice = 11,
        // Notes.Status has no code for it, so it has no reference either (StatusIsValid is false).
        NotBillable = 12,
        [ReferenceValue("IS")]
        StockInventory = 13,
        [ReferenceValue("IC")]
        CostInventory = 14,
        [ReferenceValue("IT")]
        AllInventory = 15,
        [ReferenceValue("-W")]
        Template = 16,
        [ReferenceValue("-Z")]
        Draft = 17
    }

    /// <summary>
    /// Procesos (permisos) sobre los documentos; NotesTools.GetProcess maps each to its process code.
    /// </summary>
    public enum NoteProcess
    {
        Show,
        Add,
        Modify,
        Duplicate,
        Delete,
        ReportDocuments,
        ReportListing,
        Reports,
        Accepted,
        Pending,
        Rejected,
        Completed,
        Close,
        UnClose,
        NewVersion,
        ConvertToOrder,
        ConvertToDeliveryNote,
        ConvertToCertification,
        CreateInvoice,
        CreateDirectInvoice,
        CreateNextCertification,
        StatusBillable,
        StatusNotBillable,
        StatusToInvoice,
        StatusToNotInvoice,
        StatusInPreparation,
        StatusPrepared,
        CheckAvailability,
        ProposeLogistics,
        LogisticsDistribution,
        ChangeClassification,
        ChangeSituation,
        OpenFiles,
        DeleteFiles,
        ImportFiles
    }

    /// <summary>
    /// Tercero propietario de un documento.
    /// </summary>
    public enum PropertyDocumentType
    {
        Customer,
        Supplier
    }
}
