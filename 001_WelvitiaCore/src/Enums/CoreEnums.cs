using System;

namespace Welvitia.Core
{
    /// <summary>
    /// Categoría de un tipo de dato (Convert.ToCategoryData). The lower-case and the other extra
    /// names are aliases used by the expression and report wizard code.
    /// </summary>
    public enum CategoryData
    {
        Undefined = 0,
        String = 1,
        Integer = 2,
        Decimal = 3,
        DateTime = 4,
        Boolean = 5,
        TimeSpan = 6,
        DateTimeOffset = 7,

        #region Aliases

        Text = String,
        Number = Integer,
        Numeric = Decimal,
        Date = DateTime,
        whole = Integer,
        numeric = Decimal,
        datetime = DateTime,
        logical = Boolean

        #endregion
    }

    /// <summary>
    /// Forma de recortar un texto que excede el tamaño del campo.
    /// </summary>
    public enum CutTypeString
    {
        /// <summary>No se recorta.</summary>
        No = 0,
        /// <summary>Se recorta por la derecha al tamaño del campo.</summary>
        Yes = 1,
        /// <summary>Se toman los caracteres de la derecha sin exceder el tamaño del campo.</summary>
        FromRightNotExceedFieldSize = 2
    }

    /// <summary>
    /// Forma en la que se guarda el valor de un enumerado (EnumValueTypeAttribute).
    /// </summary>
    public enum EnumValueType
    {
        Value,
        String,
        ReferenceValue,
        ReferenceName
    }

    /// <summary>
    /// Módulos de la licencia; combinable as bit flags (ModulesWelvitia, CustomHeader.CompanyModules).
    /// </summary>
    [Flags]
    public enum LicencyModules
    {
        [LocalizedDescription("Modules_Basic", typeof(Welvitia.Core.Properties.Resources))]
        Basic = 1,
        [LocalizedDescription("Modules_Files", typeof(Welvitia.Core.Properties.Resources))]
        Files = 2,
        [LocalizedDescription("Modules_Developing", typeof(Welvitia.Core.Properties.Resources))]
        Developing = 4,
        [LocalizedDescription("Modules_Design", typeof(Welvitia.Core.Properties.Resources))]
        Design = 8,
        [LocalizedDescription("Modules_Stores", typeof(Welvitia.Core.Properties.Resources))]
        Stores = 16,
        [LocalizedDescription("Modules_Services", typeof(Welvitia.Core.Properties.Resources))]
        Services = 32,
        [LocalizedDescription("Modules_Manufacturing", typeof(Welvitia.Core.Properties.Resources))]
        Manufacturing = 64,
        [LocalizedDescription("Modules_TPV", typeof(Welvitia.Core.Properties.Resources))]
        TPV = 128,
        [LocalizedDescription("Modules_Finance", typeof(Welvitia.Core.Properties.Resources))]
        Finance = 256,
        [LocalizedDescription("Modules_CDP", typeof(Welvitia.Core.Properties.Resources))]
        CDP = 512,
        [LocalizedDescription("Modules_MRP", typeof(Welvitia.Core.Properties.Resources))]
        MRP = 1024
    }

    /// <summary>
    /// Estados de una orden de fabricación.
    /// </summary>
    public enum ManufacturingOrderStatus
    {
        Projected,
        ScheduledPrevious,
        ScheduledNext
    }

    /// <summary>
    /// Origen de un movimiento de cartera.
    /// </summary>
    public enum PortfolioMovementOrigin
    {
        Unknown = 0,
        AddCustomerInvoice,
        DeleteCustomerInvoice,
        MoveCustomerPortfolio,
        ModifyCustomerPayment,
        AddCustomerPayment,
        DeleteCustomerPayment,
        AddCustomerAdvancePayment,
        ReturnCustomerAdvancePayment,
        DeleteCustomerAdvancePayment,
        InvoiceCustomerAdvancePayment,
        ManageCustomerPayment,
        AddSupplierInvoice,
        DeleteSupplierInvoice,
        MoveSupplierPortfolio,
        ModifySupplierPayment,
        AddSupplierPayment,
        DeleteSupplierPayment,
        AddSupplierAdvancePayment,
        ReturnSupplierAdvancePayment,
        DeleteSupplierAdvancePayment,
        InvoiceSupplierAdvancePayment,
        ManageSupplierPayment
    }

    /// <summary>
    /// Acción realizada sobre un registro de una tabla (CoreEvents).
    /// </summary>
    public enum TableUpdateType
    {
        Insert,
        Update,
        Delete
    }

    /// <summary>
    /// Eventos de una tabla a los que se puede suscribir un webhook.
    /// </summary>
    public enum EventType
    {
        Insert,
        Update,
        Delete
    }

    /// <summary>
    /// Carpetas de archivos del servidor.
    /// </summary>
    public enum FilesFolderType
    {
        [LocalizedDescription("FilesFolder_Backups", typeof(Welvitia.Core.Properties.Resources))]
        Backups,
        [LocalizedDescription("FilesFolder_Plugins", typeof(Welvitia.Core.Properties.Resources))]
        Plugins,
        [LocalizedDescription("FilesFolder_PrintForm", typeof(Welvitia.Core.Properties.Resources))]
        PrintForm,
        [LocalizedDescription("FilesFolder_PrintReports", typeof(Welvitia.Core.Properties.Resources))]
        PrintReports,
        [LocalizedDescription("FilesFolder_Templates", typeof(Welvitia.Core.Properties.Resources))]
        Templates,
        [LocalizedDescription("FilesFolder_Templates_Listings", typeof(Welvitia.Core.Properties.Resources))]
        TemplatesListings,
        [LocalizedDescription("FilesFolder_Templates_Notifications", typeof(Welvitia.Core.Properties.Resources))]
        TemplatesNotifications,
        [LocalizedDescription("FilesFolder_UpdatesTPV", typeof(Welvitia.Core.Properties.Resources))]
        UpdatesTPV
    }
}
