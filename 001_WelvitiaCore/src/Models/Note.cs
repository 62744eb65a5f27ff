using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Welvitia.Core.Base;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Documento (nota): cabecera, totales, transporte, otros conceptos y líneas.
    /// </summary>
    [Serializable]
    [DataContract]
    public class Note : BindableCore
    {
        [DataMember] public long? Id { get; set; }
        [DataMember] public NoteType Type { get; set; }
        [DataMember] public NoteStatus Status { get; set; }
        [DataMember] public DateTime Date { get; set; }
        [DataMember] public string SerialCode { get; set; }
        [DataMember] public int? Number { get; set; }
        [DataMember] public int? Version { get; set; }
        [DataMember] public string PropertyCode { get; set; }
        [DataMember] public bool ProspectCustomer { get; set; }
        [DataMember] public string InvoiceToCode { get; set; }
        [DataMember] public string StoreCode { get; set; }
        [DataMember] public string StoreDestinationCode { get; set; }
        [DataMember] public string ProjectCode { get; set; }
        [DataMember] public string WorkOrderCode { get; set; }
        [DataMember] public string Agent1Code { get; set; }
        [DataMember] public string Agent2Code { get; set; }
        [DataMember] public string Agent3Code { get; set; }
        [DataMember] public string MethodPaymentCode { get; set; }
        [DataMember] public string TermPaymentCode { get; set; }
        [DataMember] public bool NotBillable { get; set; }
        [DataMember] public string CurrencyCode { get; set; }
        [DataMember] public decimal CurrencyExchange { get; set; }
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
        [DataMember] public DateTime? CommittedDate { get; set; }
        [DataMember] public DateTime DeliveryDateExpected { get; set; }
        [DataMember] public DateTime DeliveryDateCollection { get; set; }
        [DataMember] public string DeliveryObservations { get; set; }
        [DataMember] public string RouteCode { get; set; }
        [DataMember] public string IncotermsCode { get; set; }
        [DataMember] public string PortCode { get; set; }
        [DataMember] public string TransportCode { get; set; }
        [DataMember] public string TransportTypeCode { get; set; }
        [DataMember] public string TransportWay { get; set; }
        [DataMember] public string TransportTruckDriver { get; set; }
        [DataMember] public string TransportTruckDriverVATNumber { get; set; }
        [DataMember] public string TransportTruckNumberPlate { get; set; }
        [DataMember] public string TransportTrailerNumberPlate { get; set; }
        [DataMember] public bool TransportPaid { get; set; }
        [DataMember] public decimal TransportAmount { get; set; }
        [DataMember] public string TransportCodeVAT { get; set; }
        [DataMember] public decimal? TransportPercentVAT { get; set; }
        [DataMember] public string Others1Code { get; set; }
        [DataMember] public string Others1Name { get; set; }
        [DataMember] public decimal? Others1Percent { get; set; }
        [DataMember] public decimal Others1Amount { get; set; }
        [DataMember] public bool Others1Included { get; set; }
        [DataMember] public string Others1CodeVAT { get; set; }
        [DataMember] public decimal Others1PercentVAT { get; set; }
        [DataMember] public string Others2Code { get; set; }
        [DataMember] public string Others2Name { get; set; }
        [DataMember] public decimal? Others2Percent { get; set; }
        [DataMember] public decimal Others2Amount { get; set; }
        [DataMember] public bool Others2Included { get; set; }
        [DataMember] public string Others2CodeVAT { get; set; }
        [DataMember] public decimal Others2PercentVAT { get; set; }
        [DataMember] public decimal Weight { get; set; }
        [DataMember] public decimal WeightGross { get; set; }
        [DataMember] public decimal Volume { get; set; }
        [DataMember] public List<Analytical> Analytical { get; set; }
        [DataMember] public List<NotePayment> Payments { get; set; }
        [DataMember] public List<DataField> Fields { get; set; }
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
