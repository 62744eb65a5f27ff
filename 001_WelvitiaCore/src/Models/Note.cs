/*
 * Defines a document as a DataContract: header, totals, transport, two other-charge blocks,
 * analytical splits, payments, extra fields and lines. The Column attributes come from the
 * data-annotations schema namespace and give storage names only. DataContractSerializer ignores
 * them, so wire names stay the property names.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;
using Welvitia.Core.Base;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Documento (nota): cabecera, totales, transporte, otros conceptos y líneas. Column gives the
    /// Notas column of a property whose name differs from it, as NoteInternal does.
    /// </summary>
    [Serializable]
    [DataContract]
    public class Note : BindableCore
    {
        /// <summary>
        /// Nullable, so a document can travel without an Id, as can Number and Version.
        /// </summary>
        [DataMember] public long? Id { get; set; }
        [DataMember] public NoteType Type { get; set; }
        [DataMember] public NoteStatus Status { get; set; }
        [DataMember] public DateTime Date { get; set; }
        [DataMember] public string SerialCode { get; set; }
        [DataMember] public int? Number { get; set; }
        [DataMember] public int? Version { get; set; }
        [DataMember] public string PropertyCode { get; set; }
        /// <summary>
        /// A flag beside PropertyCode; nothing in this type links the two.
        /// </summary>
        [DataMember] public bool ProspectCustomer { get; set; }
        [DataMember] public string InvoiceToCode { get; set; }
        [DataMember] public string StoreCode { get; set; }
        [DataMember] public string StoreDestinationCode { get; set; }
        /// <summary>
        /// CodProyecto is only for readers of this attribute; the contract member is still
        /// ProjectCode.
        /// </summary>
        [DataMember, Column("CodProyecto")] public string ProjectCode { get; set; }
        [DataMember, Column("CodParteTrabajo")] public string WorkOrderCode { get; set; }
        [DataMember, Column("CodAgente1")] public string Agent1Code { get; set; }
        [DataMember, Column("CodAgente2")] public string Agent2Code { get; set; }
        [DataMember, Column("CodAgente3")] public string Agent3Code { get; set; }
        [DataMember] public string MethodPaymentCode { get; set; }
        [DataMember] public string TermPaymentCode { get; set; }
        [DataMember] public bool NotBillable { get; set; }
        [DataMember] public string CurrencyCode { get; set; }
        /// <summary>
        /// Non-nullable amounts and percentages are always serialized, with 0 when unset.
        /// </summary>
        [DataMember] public decimal CurrencyExchange { get; set; }
        /// <summary>
        /// A plain flag. No member here computes totals from it, so TotalBasesVAT, TotalVAT and
        /// TotalAmount hold whatever the sender sets.
        /// </summary>
        [DataMember] public bool PricesIncludedVAT { get; set; }
        [DataMember] public decimal PercentNormalDiscount { get; set; }
        [DataMember] public decimal PercentCashDiscount { get; set; }
        [DataMember] public decimal PercentSpecialDiscount { get; set; }
        [DataMember] public decimal TotalBasesVAT { get; set; }
        [DataMember] public decimal TotalVAT { get; set; }
        [DataMember] public decimal TotalSpecialVAT { get; set; }
        [DataMember] public decimal TotalAmount { get; set; }
        [DataMember] public decimal CurrencyTotalBasesVAT { get; set; }
        [DataMember] public decimal CurrencyTotalAmount { get; set; }
        /// <summary>
        /// CommittedDate is nullable. DeliveryDateExpected and DeliveryDateCollection are not, so
        /// they are always serialized, with DateTime.MinValue when unset.
        /// </summary>
        [DataMember, Column("FechaComprometida")] public DateTime? CommittedDate { get; set; }
        [DataMember, Column("FechaEntregaPrevista")] public DateTime DeliveryDateExpected { get; set; }
        [DataMember, Column("FechaEntregaAgencia")] public DateTime DeliveryDateCollection { get; set; }
        [DataMember, Column("ObservacionesEntrega")] public string DeliveryObservations { get; set; }
        [DataMember, Column("CodRuta")] public string RouteCode { get; set; }
        [DataMember, Column("CodIncoterms")] public string IncotermsCode { get; set; }
        [DataMember, Column("CodPuerto")] public string PortCode { get; set; }
        /// <summary>
        /// The property is named for transport, while its column is CodAgencia.
        /// </summary>
        [DataMember, Column("CodAgencia")] public string TransportCode { get; set; }
        [DataMember, Column("CodTipoTransporte")] public string TransportTypeCode { get; set; }
        [DataMember, Column("FormaEnvio")] public string TransportWay { get; set; }
        [DataMember, Column("Conductor")] public string TransportTruckDriver { get; set; }
        [DataMember, Column("NIFConductor")] public string TransportTruckDriverVATNumber { get; set; }
        [DataMember, Column("Matricula")] public string TransportTruckNumberPlate { get; set; }
        [DataMember, Column("MatriculaRemolque")] public string TransportTrailerNumberPlate { get; set; }
        [DataMember] public bool TransportPaid { get; set; }
        /// <summary>
        /// TransportAmount has a column name but TransportCodeVAT beside it does not.
        /// TransportPercentVAT is nullable while TransportAmount is not.
        /// </summary>
        [DataMember, Column("ImportePortes")] public decimal TransportAmount { get; set; }
        [DataMember] public string TransportCodeVAT { get; set; }
        [DataMember, Column("PorcIVAPortes")] public decimal? TransportPercentVAT { get; set; }
        /// <summary>
        /// Others1 and Others2 share one layout. Percent is nullable while Amount and PercentVAT
        /// are not, and only Amount and PercentVAT carry Column names.
        /// </summary>
        [DataMember] public string Others1Code { get; set; }
        [DataMember] public string Others1Name { get; set; }
        [DataMember] public decimal? Others1Percent { get; set; }
        [DataMember, Column("ImporteOtrosImp1")] public decimal Others1Amount { get; set; }
        [DataMember] public bool Others1Included { get; set; }
        [DataMember] public string Others1CodeVAT { get; set; }
        [DataMember, Column("PorcIVAOtrosImp1")] public decimal Others1PercentVAT { get; set; }
        [DataMember] public string Others2Code { get; set; }
        [DataMember] public string Others2Name { get; set; }
        [DataMember] public decimal? Others2Percent { get; set; }
        [DataMember, Column("ImporteOtrosImp2")] public decimal Others2Amount { get; set; }
        [DataMember] public bool Others2Included { get; set; }
        [DataMember] public string Others2CodeVAT { get; set; }
        [DataMember, Column("PorcIVAOtrosImp2")] public decimal Others2PercentVAT { get; set; }
        /// <summary>
        /// Weight and Volume carry Column names; WeightGross does not.
        /// </summary>
        [DataMember, Column("Peso")] public decimal Weight { get; set; }
        [DataMember] public decimal WeightGross { get; set; }
        [DataMember, Column("Volumen")] public decimal Volume { get; set; }
        /// <summary>
        /// DataContractSerializer runs no constructor, so these lists stay null when the message
        /// omits them.
        /// </summary>
        [DataMember] public List<Analytical> Analytical { get; set; }
        [DataMember] public List<NotePayment> Payments { get; set; }
        /// <summary>
        /// Each DataField pairs a field name with an object value and a key flag.
        /// </summary>
        [DataMember] public List<DataField> Fields { get; set; }
        /// <summary>
        /// Each Line carries its own Order, separate from its place in this list.
        /// </summary>
        [DataMember] public List<Line> Lines { get; set; }
    }

    /// <summary>
    /// Vencimiento (pago) de un documento.
    /// </summary>
    [Serializable]
    [DataContract]
    public class NotePayment
    {
    }
}
