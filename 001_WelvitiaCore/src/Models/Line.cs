/*
 * Defines a document line and its logistic entries as DataContracts. A Line carries its position,
 * product codes, quantities, prices, costs and dates, plus a list of LineLogistic entries.
 * LineLogistic extends ProductLogistic, so each entry holds the serial, batch, reference and
 * production and expiry dates, plus its own entry date, quantity, location and physical unit.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Welvitia.Core.Base;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Línea de un documento.
    /// </summary>
    [Serializable]
    [DataContract]
    public class Line : BindableCore
    {
        /// <summary>
        /// Nullable members can travel empty. Non-nullable ones such as Order, Quantity and
        /// AmountLine are always serialized, with 0 when unset.
        /// </summary>
        [DataMember] public long? Id { get; set; }
        /// <summary>
        /// DataMember sets no Name, so the contract uses each property name, and renaming one
        /// changes what the other side reads.
        /// </summary>
        [DataMember] public int Order { get; set; }
        [DataMember] public int? Level { get; set; }
        [DataMember] public LineType Type { get; set; }
        [DataMember] public string Code { get; set; }
        [DataMember] public string TechnicalCode { get; set; }
        [DataMember] public string Name { get; set; }
        [DataMember] public string Description { get; set; }
        [DataMember] public string Reference { get; set; }
        [DataMember] public string PromotionalReferenceCode { get; set; }
        [DataMember] public string StoreCode { get; set; }
        [DataMember] public string PhysicalUnitCode { get; set; }
        [DataMember] public decimal Quantity { get; set; }
        /// <summary>
        /// The preparation and delivery quantities are nullable, unlike Quantity itself, so each
        /// can be missing on its own.
        /// </summary>
        [DataMember] public decimal? QuantityToPrepare { get; set; }
        [DataMember] public decimal? QuantityPrepared { get; set; }
        [DataMember] public decimal? QuantityDelivered { get; set; }
        [DataMember] public int Packages { get; set; }
        [DataMember] public decimal Weight { get; set; }
        [DataMember] public decimal WeightGross { get; set; }
        [DataMember] public decimal Volume { get; set; }
        [DataMember] public decimal? Price { get; set; }
        [DataMember] public decimal? PriceMaterial { get; set; }
        [DataMember] public decimal? PriceLabour { get; set; }
        [DataMember] public decimal? PriceAccessories { get; set; }
        [DataMember] public decimal? PriceAdministration { get; set; }
        [DataMember] public decimal? PriceTax { get; set; }
        [DataMember] public decimal? RetailPrice { get; set; }
        [DataMember] public string CascadeDiscount { get; set; }
        [DataMember] public decimal? PercentDiscount { get; set; }
        [DataMember] public string CodeVAT { get; set; }
        [DataMember] public decimal? PercentVAT { get; set; }
        [DataMember] public string CodeTax { get; set; }
        [DataMember] public decimal AmountLine { get; set; }
        [DataMember] public decimal AmountLineCurrency { get; set; }
        [DataMember] public decimal? LastCost { get; set; }
        [DataMember] public decimal? AverageCost { get; set; }
        [DataMember] public decimal? AverageCostOthers { get; set; }
        [DataMember] public decimal? TheoreticalCost { get; set; }
        /// <summary>
        /// Every delivery date here is nullable, whereas Note.DeliveryDateExpected is not.
        /// </summary>
        [DataMember] public DateTime? DeliveryDate { get; set; }
        [DataMember] public DateTime? DeliveryDateExpected { get; set; }
        [DataMember] public DateTime? CommittedDate { get; set; }
        [DataMember] public bool Printable { get; set; }
        [DataMember] public LinePrintingDetail PrintingDetail { get; set; }
        /// <summary>
        /// DataContractSerializer runs no constructor, so this list, like PrintingDetail, is null
        /// when the message omits it.
        /// </summary>
        [DataMember] public List<LineLogistic> Logistics { get; set; }
    }

    /// <summary>
    /// Datos logísticos de un artículo: lote, número de serie, referencia y fechas.
    /// </summary>
    [Serializable]
    [DataContract]
    public class ProductLogistic
    {
        /// <summary>
        /// With no Order set, DataContractSerializer writes these alphabetically, and writes these
        /// base members before the LineLogistic ones.
        /// </summary>
        [DataMember] public string SerialNumber { get; set; }
        [DataMember] public string Batch { get; set; }
        [DataMember] public string Reference { get; set; }
        [DataMember] public DateTime? DateProduction { get; set; }
        [DataMember] public DateTime? DateExpiration { get; set; }
    }

    /// <summary>
    /// Logística de una línea de documento.
    /// </summary>
    [Serializable]
    [DataContract]
    public class LineLogistic : ProductLogistic
    {
        [DataMember] public DateTime? DateEntry { get; set; }
        [DataMember] public decimal Quantity { get; set; }
        [DataMember] public string LocationStoreCode { get; set; }
        [DataMember] public string PhysicalUnitCode { get; set; }
        /// <summary>
        /// Nullable, unlike Quantity, so an entry may carry a unit code without a ratio.
        /// </summary>
        [DataMember] public decimal? PhysicalUnitRatio { get; set; }
    }
}
