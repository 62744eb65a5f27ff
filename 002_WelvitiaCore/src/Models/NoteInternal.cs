using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;
using System.Reflection;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Internal sales document with decimal settings, six tax groups of gross amount, base, rate
    /// and quota, each in base and in foreign currency, plus equivalence surcharge, transport and
    /// other charges, series, numbers, dates, agents and audit data. Members marked NotMapped
    /// travel with the object but are never stored in a column.
    /// </summary>
    [Serializable]
    public class NoteInternal : Note
    {
        /// <summary>
        /// Número de decimales de la divisa del dato recibido en el mensaje.
        /// </summary>
        [DataMember]
        [NotMapped]
        public short DecimalsCurrencyForeign { get; set; }
        /// <summary>
        /// Nombre de parámetro en el que se encuentra el valor de divisa.
        /// </summary>
        [DataMember]
        [NotMapped]
        public string ParameterCurrency { get; set; }
        /// <summary>
        /// Número de decimales de la cantidad (unidades).
        /// </summary>
        [DataMember]
        [NotMapped]
        public short DecimalsQuantity { get; set; }
        /// <summary>
        /// Número de decimales de los precios.
        /// </summary>
        [DataMember]
        [NotMapped]
        public short DecimalsPrice { get; set; }
        /// <summary>
        /// Número de decimales de los importes.
        /// </summary>
        [DataMember]
        [NotMapped]
        public short DecimalsAmount { get; set; }
        /// <summary>
        /// Número de decimales de los costes.
        /// </summary>
        [DataMember]
        [NotMapped]
        public short DecimalsCost { get; set; }
        /// <summary>
        /// Indicador del nivel de detalle que se desea en las líneas de documento referente a los bultos, a nivel de cliente (null)/línea/documento.
        /// </summary>
        [DataMember]
        [NotMapped]
        public bool BultosXLinea { get; set; }
        /// <summary>
        /// Indicador del nivel de detalle que se desea en las líneas de documento referente al peso, a nivel de cliente (null)/línea/documento.
        /// </summary>
        [DataMember]
        [NotMapped]
        public bool PesoXLinea { get; set; }
        /// <summary>
        /// Indicador del nivel de detalle que se desea en las líneas de documento referente al volumen, a nivel de cliente (null)/línea/documento.
        /// </summary>
        [DataMember]
        [NotMapped]
        public bool VolumenXLinea { get; set; }
        /// <summary>
        /// Estado interno del documento, que puede ser modificado por el mostrador o la cartera de pedidos.
        /// </summary>
        [DataMember(Order = 1)]
        [Column("EstadoInterno")]
        public string StatusInternal { get; set; }
        /// <summary>
        /// Id de la factura resuelta tras un NoteRelationshipDocumentsInvoice
        /// </summary>
        [DataMember(Order = 2)]
        [Column("IdFactura")]
        public Int64? InvoiceID { get; set; }
        /// <summary>
        /// Importe total de los precios de los materiales utilizados en el documento.
        /// </summary>
        [DataMember(Order = 3)]
        [Column("TotalPrecioMateriales")]
        public Decimal PriceMaterials
        {
            get { return priceMaterials; }
            set
            {
                // Goes through SetProperty with the property name so a change is raised under
                // "PriceMaterials"; the string must match the property name or change listeners
                // miss the update.
                this.SetProperty<Decimal>(ref priceMaterials, value, "PriceMaterials");
            }
        }

        private Decimal priceMaterials;
        /// <summary>
        /// Importe total de los precios de la mano de obra utilizada en el documento.
        /// </summary>
        [DataMember(Order = 4)]
        [Column("TotalPrecioManoObra")]
        public Decimal PriceLabour
        {
            get { return priceLabour; }
            set
            {
                // The name passed must stay equal to the property name for change notification to
                // reach listeners.
                this.SetProperty<Decimal>(ref priceLabour, value, "PriceLabour");
            }
        }

        private Decimal priceLabour;
        /// <summary>
        /// Importe total de los precios por administración utilizada en el documento.
        /// </summary>
        [DataMember(Order = 5)]
        [Column("TotalPrecioAdministracion")]
        public Decimal PriceAdministration
        {
            get { return priceAdministration; }
            set
            {
                // Raises change notification under "PriceAdministration"; renaming the property
                // means renaming this string as well.
                this.SetProperty<Decimal>(ref priceAdministration, value, "PriceAdministration");
            }
        }

        private Decimal priceAdministration;
        /// <summary>
        /// Importe total de los precios por accesorios utilizados en el documento.
        /// </summary>
        [DataMember(Order = 6)]
        [Column("TotalPrecioAccesorios")]
        public Decimal PriceAccessories
        {
            get { return priceAccessories; }
            set
            {
                // The string argument must track the property name when it is renamed.
                this.SetProperty<Decimal>(ref priceAccessories, value, "PriceAccessories");
            }
        }

        private Decimal priceAccessories;
        /// <summary>
        /// Importe total de los precios utilizados en el documento.
        /// </summary>
        [DataMember(Order = 7)]
        [Column("TotalPrecios")]
        public Decimal PriceTotal
        {
            get { return priceTotal; }
            set
            {
                // Raises change notification under "PriceTotal". This setter stores only the value
                // given and does not add up the other price totals.
                this.SetProperty<Decimal>(ref priceTotal, value, "PriceTotal");
            }
        }

        private Decimal priceTotal;
        /// <summary>
        /// Porcentaje del beneficio del documento.
        /// </summary>
        [DataMember(Order = 8)]
        [Column("PorcBeneficio")]
        public Decimal PercentProfit
        {
            get { return percentProfit; }
            set
            {
                // A percentage stored as given; nothing here ties it to TotalProfit, so the two
                // must be kept in step by whoever sets them.
                this.SetProperty<Decimal>(ref percentProfit, value, "PercentProfit");
            }
        }

        private Decimal percentProfit;
        /// <summary>
        /// Importe total del beneficio utilizado en el documento.
        /// </summary>
        [DataMember(Order = 9)]
        [Column("ImporteBeneficio")]
        public Decimal TotalProfit
        {
            get { return totalProfit; }
            set
            {
                // Stored as given; it is not derived from PercentProfit here.
                this.SetProperty<Decimal>(ref totalProfit, value, "TotalProfit");
            }
        }

        private Decimal totalProfit;
        /// <summary>
        /// Importe bruto del primer grupo de base imponible. Corresponde a la suma de los productos de cantidades por precios utilizados con el mismo código de tipo de impuesto e IBA en las líneas de documento.
        /// </summary>
        [DataMember(Order = 11)]
        [Column("ImporteBruto1")]
        public Decimal AmountGross1 { get; set; }
        /// <summary>
        /// Importe bruto del segundo grupo de base imponible. Corresponde a la suma de los productos de cantidades por precios utilizados con el mismo código de tipo de impuesto e IBA en las líneas de documento.
        /// </summary>
        [DataMember(Order = 12)]
        [Column("ImporteBruto2")]
        public Decimal AmountGross2 { get; set; }
        /// <summary>
        /// Importe bruto del tercer grupo de base imponible. Corresponde a la suma de los productos de cantidades por precios utilizados con el mismo código de tipo de impuesto e IBA en las líneas de documento.
        /// </summary>
        [DataMember(Order = 13)]
        [Column("ImporteBruto3")]
        public Decimal AmountGross3 { get; set; }
        /// <summary>
        /// Importe bruto del cuarto grupo de base imponible. Corresponde a la suma de los productos de cantidades por precios utilizados con el mismo código de tipo de impuesto e IBA en las líneas de documento.
        /// </summary>
        [DataMember(Order = 14)]
        [Column("ImporteBruto4")]
        public Decimal AmountGross4 { get; set; }
        /// <summary>
        /// Importe bruto del quinto grupo de base imponible. Corresponde a la suma de los productos de cantidades por precios utilizados con el mismo código de tipo de impuesto e IBA en las líneas de documento.
        /// </summary>
        [DataMember(Order = 15)]
        [Column("ImporteBruto5")]
        public Decimal AmountGross5 { get; set; }
        /// <summary>
        /// Importe bruto del sexto grupo de base imponible. Corresponde a la suma de los productos de cantidades por precios utilizados con el mismo código de tipo de impuesto e IBA en las líneas de documento.
        /// </summary>
        [DataMember(Order = 16)]
        [Column("ImporteBruto6")]
        public Decimal AmountGross6 { get; set; }
        /// <summary>
        /// Importe bruto del primer grupo de base imponible en divisa. Corresponde a la suma de los productos de cantidades por precios utilizados con el mismo código de tipo de impuesto e IBA en las líneas de documento.
        /// </summary>
        [DataMember(Order = 17)]
        [Column("ImporteBruto1Divisa")]
        public Decimal CurrencyAmountGross1 { get; set; }
        /// <summary>
        /// Importe bruto del segundo grupo de base imponible en divisa. Corresponde a la suma de los productos de cantidades por precios utilizados con el mismo código de tipo de impuesto e IBA en las líneas de documento.
        /// </summary>
        [DataMember(Order = 18)]
        [Column("ImporteBruto2Divisa")]
        public Decimal CurrencyAmountGross2 { get; set; }
        /// <summary>
        /// Importe bruto del tercer grupo de base imponible en divisa. Corresponde a la suma de los productos de cantidades por precios utilizados con el mismo código de tipo de impuesto e IBA en las líneas de documento.
        /// </summary>
        [DataMember(Order = 19)]
        [Column("ImporteBruto3Divisa")]
        public Decimal CurrencyAmountGross3 { get; set; }
        /// <summary>
        /// Importe bruto del cuarto grupo de base imponible en divisa. Corresponde a la suma de los productos de cantidades por precios utilizados con el mismo código de tipo de impuesto e IBA en las líneas de documento.
        /// </summary>
        [DataMember(Order = 20)]
        [Column("ImporteBruto4Divisa")]
        public Decimal CurrencyAmountGross4 { get; set; }
        /// <summary>
        /// Importe bruto del quinto grupo de base imponible en divisa. Corresponde a la suma de los productos de cantidades por precios utilizados con el mismo código de tipo de impuesto e IBA en las líneas de documento.
        /// </summary>
        [DataMember(Order = 21)]
        [Column("ImporteBruto5Divisa")]
        public Decimal CurrencyAmountGross5 { get; set; }
        /// <summary>
        /// Importe bruto del sexto grupo de base imponible en divisa. Corresponde a la suma de los productos de cantidades por precios utilizados con el mismo código de tipo de impuesto e IBA en las líneas de documento.
        /// </summary>
        [DataMember(Order = 22)]
        [Column("ImporteBruto6Divisa")]
        public Decimal CurrencyAmountGross6 { get; set; }
        /// <summary>
        /// Importe del descuento habitual del cliente.
        /// </summary>
        [DataMember(Order = 23)]
        [Column("ImporteDtoHabitual")]
        public Decimal AmountNormalDiscount
        {
            get { return amountNormalDiscount; }
            set
            {
                // Discount amounts in base currency raise change notification; the gross amount
                // properties above are plain auto-properties and raise none.
                this.SetProperty<Decimal>(ref amountNormalDiscount, value, "AmountNormalDiscount");
            }
        }

        private Decimal amountNormalDiscount;
        /// <summary>
        /// Importe del descuento por pronto pago.
        /// </summary>
        [DataMember(Order = 24)]
        [Column("ImporteDtoPPago")]
        public Decimal AmountCashDiscount
        {
            get { return amountCashDiscount; }
            set
            {
                // The name passed must stay equal to the property name.
                this.SetProperty<Decimal>(ref amountCashDiscount, value, "AmountCashDiscount");
            }
        }

        private Decimal amountCashDiscount;
        /// <summary>
        /// Importe del descuento especial.
        /// </summary>
        [DataMember(Order = 25)]
        [Column("ImporteDtoEspecial")]
        public Decimal AmountSpecialDiscount
        {
            get { return amountSpecialDiscount; }
            set
            {
                // The name passed must stay equal to the property name.
                this.SetProperty<Decimal>(ref amountSpecialDiscount, value, "AmountSpecialDiscount");
            }
        }

        private Decimal amountSpecialDiscount;
        /// <summary>
        /// Base imponible en el primer tipo de impuesto.
        /// </summary>
        [DataMember(Order = 26)]
        [Column("BaseImponible1")]
        public Decimal AmountBaseVAT1
        {
            get { return amountBaseVAT1; }
            set
            {
                // Each of the six tax groups keeps its base, code, percent and quota in separate
                // numbered properties; group 1 here must line up with CodeVAT1, PercentVAT1 and
                // AmountVAT1.
                this.SetProperty<Decimal>(ref amountBaseVAT1, value, "AmountBaseVAT1");
            }
        }

        private Decimal amountBaseVAT1;
        /// <summary>
        /// Base imponible en el segundo tipo de impuesto.
        /// </summary>
        [DataMember(Order = 27)]
        [Column("BaseImponible2")]
        public Decimal AmountBaseVAT2
        {
            get { return amountBaseVAT2; }
            set
            {
                this.SetProperty<Decimal>(ref amountBaseVAT2, value, "AmountBaseVAT2");
            }
        }

        private Decimal amountBaseVAT2;
        /// <summary>
        /// Base imponible en el tercer tipo de impuesto.
        /// </summary>
        [DataMember(Order = 28)]
        [Column("BaseImponible3")]
        public Decimal AmountBaseVAT3
        {
            get { return amountBaseVAT3; }
            set
            {
                this.SetProperty<Decimal>(ref amountBaseVAT3, value, "AmountBaseVAT3");
            }
        }

        private Decimal amountBaseVAT3;
        /// <summary>
        /// Base imponible en el cuarto tipo de impuesto.
        /// </summary>
        [DataMember(Order = 29)]
        [Column("BaseImponible4")]
        public Decimal AmountBaseVAT4
        {
            get { return amountBaseVAT4; }
            set
            {
                this.SetProperty<Decimal>(ref amountBaseVAT4, value, "AmountBaseVAT4");
            }
        }

        private Decimal amountBaseVAT4;
        /// <summary>
        /// Base imponible en el quinto tipo de impuesto.
        /// </summary>
        [DataMember(Order = 30)]
        [Column("BaseImponible5")]
        public Decimal AmountBaseVAT5
        {
            get { return amountBaseVAT5; }
            set
            {
                this.SetProperty<Decimal>(ref amountBaseVAT5, value, "AmountBaseVAT5");
            }
        }

        private Decimal amountBaseVAT5;
        /// <summary>
        /// Base imponible en el sexto tipo de impuesto.
        /// </summary>
        [DataMember(Order = 31)]
        [Column("BaseImponible6")]
        public Decimal AmountBaseVAT6
        {
            get { return amountBaseVAT6; }
            set
            {
                this.SetProperty<Decimal>(ref amountBaseVAT6, value, "AmountBaseVAT6");
            }
        }

        private Decimal amountBaseVAT6;
        /// <summary>
        /// Importe del descuento habitual del cliente en divisa.
        /// </summary>
        [DataMember(Order = 32)]
        [Column("ImporteDtoHabitualDivisa")]
        public Decimal CurrencyAmountNormalDiscount
        {
            get { return currencyAmountNormalDiscount; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountNormalDiscount, value, "CurrencyAmountNormalDiscount");
            }
        }

        private Decimal currencyAmountNormalDiscount;
        /// <summary>
        /// Importe del descuento por pronto pago en divisa.
        /// </summary>
        [DataMember(Order = 33)]
        [Column("ImporteDtoPPagoDivisa")]
        public Decimal CurrencyAmountCashDiscount
        {
            get { return currencyAmountCashDiscount; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountCashDiscount, value, "CurrencyAmountCashDiscount");
            }
        }

        private Decimal currencyAmountCashDiscount;
        /// <summary>
        /// Importe del descuento especial en divisa.
        /// </summary>
        [DataMember(Order = 34)]
        [Column("ImporteDtoEspecialDivisa")]
        public Decimal CurrencyAmountSpecialDiscount
        {
            get { return currencyAmountSpecialDiscount; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountSpecialDiscount, value, "CurrencyAmountSpecialDiscount");
            }
        }

        private Decimal currencyAmountSpecialDiscount;
        /// <summary>
        /// Base imponible en el primer tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 35)]
        [Column("BaseImponible1Divisa")]
        public Decimal CurrencyAmountBaseVAT1
        {
            get { return currencyAmountBaseVAT1; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountBaseVAT1, value, "CurrencyAmountBaseVAT1");
            }
        }

        private Decimal currencyAmountBaseVAT1;
        /// <summary>
        /// Base imponible en el segundo tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 36)]
        [Column("BaseImponible2Divisa")]
        public Decimal CurrencyAmountBaseVAT2
        {
            get { return currencyAmountBaseVAT2; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountBaseVAT2, value, "CurrencyAmountBaseVAT2");
            }
        }

        private Decimal currencyAmountBaseVAT2;
        /// <summary>
        /// Base imponible en el tercer tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 37)]
        [Column("BaseImponible3Divisa")]
        public Decimal CurrencyAmountBaseVAT3
        {
            get { return currencyAmountBaseVAT3; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountBaseVAT3, value, "CurrencyAmountBaseVAT3");
            }
        }

        private Decimal currencyAmountBaseVAT3;
        /// <summary>
        /// Base imponible en el cuarto tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 38)]
        [Column("BaseImponible4Divisa")]
        public Decimal CurrencyAmountBaseVAT4
        {
            get { return currencyAmountBaseVAT4; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountBaseVAT4, value, "CurrencyAmountBaseVAT4");
            }
        }

        private Decimal currencyAmountBaseVAT4;
        /// <summary>
        /// Base imponible en el quinto tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 39)]
        [Column("BaseImponible5Divisa")]
        public Decimal CurrencyAmountBaseVAT5
        {
            get { return currencyAmountBaseVAT5; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountBaseVAT5, value, "CurrencyAmountBaseVAT5");
            }
        }

        private Decimal currencyAmountBaseVAT5;
        /// <summary>
        /// Base imponible en el sexto tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 40)]
        [Column("BaseImponible6Divisa")]
        public Decimal CurrencyAmountBaseVAT6
        {
            get { return currencyAmountBaseVAT6; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountBaseVAT6, value, "CurrencyAmountBaseVAT6");
            }
        }

        private Decimal currencyAmountBaseVAT6;
        /// <summary>
        /// Código del primer tipo de impuesto (no almacenado).
        /// </summary>
        [DataMember(Order = 41)]
        [Column("CodTipoImpuesto1")]
        public string CodeVAT1
        {
            get { return codeVAT1; }
            set
            {
                // The code is a string and may be null for an unused tax group.
                this.SetProperty<String>(ref codeVAT1, value, "CodeVAT1");
            }
        }

        private String codeVAT1;
        /// <summary>
        /// Porcentaje del primer tipo de impuesto (no almacenado).
        /// </summary>
        [DataMember(Order = 42)]
        [Column("PorcIVA1")]
        public Decimal PercentVAT1
        {
            get { return percentVAT1; }
            set
            {
                // With a base of 100.00 and a percent of 21, the group quota would be 21.00; this
                // class stores the quota in AmountVAT1 and does not compute it.
                this.SetProperty<Decimal>(ref percentVAT1, value, "PercentVAT1");
            }
        }

        private Decimal percentVAT1;
        /// <summary>
        /// Código del segundo tipo de impuesto (no almacenado).
        /// </summary>
        [DataMember(Order = 43)]
        [Column("CodTipoImpuesto2")]
        public string CodeVAT2
        {
            get { return codeVAT2; }
            set
            {
                this.SetProperty<String>(ref codeVAT2, value, "CodeVAT2");
            }
        }

        private String codeVAT2;
        /// <summary>
        /// Porcentaje del segundo tipo de impuesto (no almacenado).
        /// </summary>
        [DataMember(Order = 44)]
        [Column("PorcIVA2")]
        public Decimal PercentVAT2
        {
            get { return percentVAT2; }
            set
            {
                this.SetProperty<Decimal>(ref percentVAT2, value, "PercentVAT2");
            }
        }

        private Decimal percentVAT2;
        /// <summary>
        /// Código del tercer tipo de impuesto (no almacenado).
        /// </summary>
        [DataMember(Order = 45)]
        [Column("CodTipoImpuesto3")]
        public string CodeVAT3
        {
            get { return codeVAT3; }
            set
            {
                this.SetProperty<String>(ref codeVAT3, value, "CodeVAT3");
            }
        }

        private String codeVAT3;
        /// <summary>
        /// Porcentaje del tercer tipo de impuesto (no almacenado).
        /// </summary>
        [DataMember(Order = 46)]
        [Column("PorcIVA3")]
        public Decimal PercentVAT3
        {
            get { return percentVAT3; }
            set
            {
                this.SetProperty<Decimal>(ref percentVAT3, value, "PercentVAT3");
            }
        }

        private Decimal percentVAT3;
        /// <summary>
        /// Código del cuarto tipo de impuesto (no almacenado).
        /// </summary>
        [DataMember(Order = 47)]
        [Column("CodTipoImpuesto4")]
        public string CodeVAT4
        {
            get { return codeVAT4; }
            set
            {
                this.SetProperty<String>(ref codeVAT4, value, "CodeVAT4");
            }
        }

        private String codeVAT4;
        /// <summary>
        /// Porcentaje del cuarto tipo de impuesto (no almacenado).
        /// </summary>
        [DataMember(Order = 48)]
        [Column("PorcIVA4")]
        public Decimal PercentVAT4
        {
            get { return percentVAT4; }
            set
            {
                this.SetProperty<Decimal>(ref percentVAT4, value, "PercentVAT4");
            }
        }

        private Decimal percentVAT4;
        /// <summary>
        /// Código del quinto tipo de impuesto (no almacenado).
        /// </summary>
        [DataMember(Order = 49)]
        [Column("CodTipoImpuesto5")]
        public string CodeVAT5
        {
            get { return codeVAT5; }
            set
            {
                this.SetProperty<String>(ref codeVAT5, value, "CodeVAT5");
            }
        }

        private String codeVAT5;
        /// <summary>
        /// Porcentaje del quinto tipo de impuesto (no almacenado).
        /// </summary>
        [DataMember(Order = 50)]
        [Column("PorcIVA5")]
        public Decimal PercentVAT5
        {
            get { return percentVAT5; }
            set
            {
                this.SetProperty<Decimal>(ref percentVAT5, value, "PercentVAT5");
            }
        }

        private Decimal percentVAT5;
        /// <summary>
        /// Código del sexto tipo de impuesto (no almacenado).
        /// </summary>
        [DataMember(Order = 51)]
        [Column("CodTipoImpuesto6")]
        public string CodeVAT6
        {
            get { return codeVAT6; }
            set
            {
                this.SetProperty<String>(ref codeVAT6, value, "CodeVAT6");
            }
        }

        private String codeVAT6;
        /// <summary>
        /// Porcentaje del sexto tipo de impuesto (no almacenado).
        /// </summary>
        [DataMember(Order = 52)]
        [Column("PorcIVA6")]
        public Decimal PercentVAT6
        {
            get { return percentVAT6; }
            set
            {
                this.SetProperty<Decimal>(ref percentVAT6, value, "PercentVAT6");
            }
        }

        private Decimal percentVAT6;
        /// <summary>
        /// Cuota del primer tipo de impuesto.
        /// </summary>
        [DataMember(Order = 53)]
        [Column("ImporteIVA1")]
        public Decimal AmountVAT1
        {
            get { return amountVAT1; }
            set
            {
                this.SetProperty<Decimal>(ref amountVAT1, value, "AmountVAT1");
            }
        }

        private Decimal amountVAT1;
        /// <summary>
        /// Cuota del segundo tipo de impuesto.
        /// </summary>
        [DataMember(Order = 54)]
        [Column("ImporteIVA2")]
        public Decimal AmountVAT2
        {
            get { return amountVAT2; }
            set
            {
                this.SetProperty<Decimal>(ref amountVAT2, value, "AmountVAT2");
            }
        }

        private Decimal amountVAT2;
        /// <summary>
        /// Cuota del tercer tipo de impuesto.
        /// </summary>
        [DataMember(Order = 55)]
        [Column("ImporteIVA3")]
        public Decimal AmountVAT3
        {
            get { return amountVAT3; }
            set
            {
                this.SetProperty<Decimal>(ref amountVAT3, value, "AmountVAT3");
            }
        }

        private Decimal amountVAT3;
        /// <summary>
        /// Cuota del cuarto tipo de impuesto.
        /// </summary>
        [DataMember(Order = 56)]
        [Column("ImporteIVA4")]
        public Decimal AmountVAT4
        {
            get { return amountVAT4; }
            set
            {
                this.SetProperty<Decimal>(ref amountVAT4, value, "AmountVAT4");
            }
        }

        private Decimal amountVAT4;
        /// <summary>
        /// Cuota del quinto tipo de impuesto.
        /// </summary>
        [DataMember(Order = 57)]
        [Column("ImporteIVA5")]
        public Decimal AmountVAT5
        {
            get { return amountVAT5; }
            set
            {
                this.SetProperty<Decimal>(ref amountVAT5, value, "AmountVAT5");
            }
        }

        private Decimal amountVAT5;
        /// <summary>
        /// Cuota del sexto tipo de impuesto.
        /// </summary>
        [DataMember(Order = 58)]
        [Column("ImporteIVA6")]
        public Decimal AmountVAT6
        {
            get { return amountVAT6; }
            set
            {
                this.SetProperty<Decimal>(ref amountVAT6, value, "AmountVAT6");
            }
        }

        private Decimal amountVAT6;
        /// <summary>
        /// Cuota del primer tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 59)]
        [Column("ImporteIVA1Divisa")]
        public Decimal CurrencyAmountVAT1
        {
            get { return currencyAmountVAT1; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountVAT1, value, "CurrencyAmountVAT1");
            }
        }

        private Decimal currencyAmountVAT1;
        /// <summary>
        /// Cuota del segundo tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 60)]
        [Column("ImporteIVA2Divisa")]
        public Decimal CurrencyAmountVAT2
        {
            get { return currencyAmountVAT2; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountVAT2, value, "CurrencyAmountVAT2");
            }
        }

        private Decimal currencyAmountVAT2;
        /// <summary>
        /// Cuota del tercer tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 61)]
        [Column("ImporteIVA3Divisa")]
        public Decimal CurrencyAmountVAT3
        {
            get { return currencyAmountVAT3; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountVAT3, value, "CurrencyAmountVAT3");
            }
        }

        private Decimal currencyAmountVAT3;
        /// <summary>
        /// Cuota del cuarto tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 62)]
        [Column("ImporteIVA4Divisa")]
        public Decimal CurrencyAmountVAT4
        {
            get { return currencyAmountVAT4; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountVAT4, value, "CurrencyAmountVAT4");
            }
        }

        private Decimal currencyAmountVAT4;
        /// <summary>
        /// Cuota del quinto tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 63)]
        [Column("ImporteIVA5Divisa")]
        public Decimal CurrencyAmountVAT5
        {
            get { return currencyAmountVAT5; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountVAT5, value, "CurrencyAmountVAT5");
            }
        }

        private Decimal currencyAmountVAT5;
        /// <summary>
        /// Cuota del sexto tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 64)]
        [Column("ImporteIVA6Divisa")]
        public Decimal CurrencyAmountVAT6
        {
            get { return currencyAmountVAT6; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountVAT6, value, "CurrencyAmountVAT6");
            }
        }

        private Decimal currencyAmountVAT6;
        /// <summary>
        /// Indicador de recargo de equivalencia a nivel de cabecera.
        /// </summary>
        [DataMember(Order = 65)]
        [Column("RecargoEquivalencia")]
        public Nullable<Boolean> SpecialVAT
        {
            get { return specialVAT; }
            set
            {
                // Nullable flag, so null, true and false are three distinct states; code reading
                // it must handle null and not just test for true.
                this.SetProperty<Nullable<Boolean>>(ref specialVAT, value, "SpecialVAT");
            }
        }

        private Nullable<Boolean> specialVAT;
        /// <summary>
        /// Porcentaje en cuota de recargo de equivalencia del primer tipo de impuesto.
        /// </summary>
        [DataMember(Order = 66)]
        [Column("PorcRE1")]
        public Decimal PercentSpecialVAT1
        {
            get { return percentSpecialVAT1; }
            set
            {
                // Equivalence surcharge percent for tax group 1. It is a plain decimal that
                // defaults to 0, unlike the transport and other-charge surcharge percents, which
                // are nullable.
                this.SetProperty<Decimal>(ref percentSpecialVAT1, value, "PercentSpecialVAT1");
            }
        }

        private Decimal percentSpecialVAT1;
        /// <summary>
        /// Porcentaje en cuota de recargo de equivalencia del segundo tipo de impuesto.
        /// </summary>
        [DataMember(Order = 67)]
        [Column("PorcRE2")]
        public Decimal PercentSpecialVAT2
        {
            get { return percentSpecialVAT2; }
            set
            {
                this.SetProperty<Decimal>(ref percentSpecialVAT2, value, "PercentSpecialVAT2");
            }
        }

        private Decimal percentSpecialVAT2;
        /// <summary>
        /// Porcentaje en cuota de recargo de equivalencia del tercer tipo de impuesto.
        /// </summary>
        [DataMember(Order = 68)]
        [Column("PorcRE3")]
        public Decimal PercentSpecialVAT3
        {
            get { return percentSpecialVAT3; }
            set
            {
                this.SetProperty<Decimal>(ref percentSpecialVAT3, value, "PercentSpecialVAT3");
            }
        }

        private Decimal percentSpecialVAT3;
        /// <summary>
        /// Porcentaje en cuota de recargo de equivalencia del cuarto tipo de impuesto.
        /// </summary>
        [DataMember(Order = 69)]
        [Column("PorcRE4")]
        public Decimal PercentSpecialVAT4
        {
            get { return percentSpecialVAT4; }
            set
            {
                this.SetProperty<Decimal>(ref percentSpecialVAT4, value, "PercentSpecialVAT4");
            }
        }

        private Decimal percentSpecialVAT4;
        /// <summary>
        /// Porcentaje en cuota de recargo de equivalencia del quinto tipo de impuesto.
        /// </summary>
        [DataMember(Order = 70)]
        [Column("PorcRE5")]
        public Decimal PercentSpecialVAT5
        {
            get { return percentSpecialVAT5; }
            set
            {
                this.SetProperty<Decimal>(ref percentSpecialVAT5, value, "PercentSpecialVAT5");
            }
        }

        private Decimal percentSpecialVAT5;
        /// <summary>
        /// Porcentaje en cuota de recargo de equivalencia del sexto tipo de impuesto.
        /// </summary>
        [DataMember(Order = 71)]
        [Column("PorcRE6")]
        public Decimal PercentSpecialVAT6
        {
            get { return percentSpecialVAT6; }
            set
            {
                this.SetProperty<Decimal>(ref percentSpecialVAT6, value, "PercentSpecialVAT6");
            }
        }

        private Decimal percentSpecialVAT6;
        /// <summary>
        /// Cuota del recargo de equivalencia del primer tipo de impuesto.
        /// </summary>
        [DataMember(Order = 72)]
        [Column("ImporteRE1")]
        public Decimal AmountSpecialVAT1
        {
            get { return amountSpecialVAT1; }
            set
            {
                this.SetProperty<Decimal>(ref amountSpecialVAT1, value, "AmountSpecialVAT1");
            }
        }

        private Decimal amountSpecialVAT1;
        /// <summary>
        /// Cuota del recargo de equivalencia del segundo tipo de impuesto.
        /// </summary>
        [DataMember(Order = 73)]
        [Column("ImporteRE2")]
        public Decimal AmountSpecialVAT2
        {
            get { return amountSpecialVAT2; }
            set
            {
                this.SetProperty<Decimal>(ref amountSpecialVAT2, value, "AmountSpecialVAT2");
            }
        }

        private Decimal amountSpecialVAT2;
        /// <summary>
        /// Cuota del recargo de equivalencia del tercer tipo de impuesto.
        /// </summary>
        [DataMember(Order = 74)]
        [Column("ImporteRE3")]
        public Decimal AmountSpecialVAT3
        {
            get { return amountSpecialVAT3; }
            set
            {
                this.SetProperty<Decimal>(ref amountSpecialVAT3, value, "AmountSpecialVAT3");
            }
        }

        private Decimal amountSpecialVAT3;
        /// <summary>
        /// Cuota del recargo de equivalencia del cuarto tipo de impuesto.
        /// </summary>
        [DataMember(Order = 75)]
        [Column("ImporteRE4")]
        public Decimal AmountSpecialVAT4
        {
            get { return amountSpecialVAT4; }
            set
            {
                this.SetProperty<Decimal>(ref amountSpecialVAT4, value, "AmountSpecialVAT4");
            }
        }

        private Decimal amountSpecialVAT4;
        /// <summary>
        /// Cuota del recargo de equivalencia del quinto tipo de impuesto.
        /// </summary>
        [DataMember(Order = 76)]
        [Column("ImporteRE5")]
        public Decimal AmountSpecialVAT5
        {
            get { return amountSpecialVAT5; }
            set
            {
                this.SetProperty<Decimal>(ref amountSpecialVAT5, value, "AmountSpecialVAT5");
            }
        }

        private Decimal amountSpecialVAT5;
        /// <summary>
        /// Cuota del recargo de equivalencia del sexto tipo de impuesto.
        /// </summary>
        [DataMember(Order = 77)]
        [Column("ImporteRE6")]
        public Decimal AmountSpecialVAT6
        {
            get
            {
                // The getter uses this-qualified access unlike its neighbours; the behaviour is
                // the same.
                return this.amountSpecialVAT6;
            }
            set
            {
                this.SetProperty<Decimal>(ref amountSpecialVAT6, value, "AmountSpecialVAT6");
            }
        }

        private Decimal amountSpecialVAT6;
        /// <summary>
        /// Cuota del recargo de equivalencia del primer tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 78)]
        [Column("ImporteRE1Divisa")]
        public Decimal CurrencyAmountSpecialVAT1
        {
            get { return currencyAmountSpecialVAT1; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountSpecialVAT1, value, "CurrencyAmountSpecialVAT1");
            }
        }

        private Decimal currencyAmountSpecialVAT1;
        /// <summary>
        /// Cuota del recargo de equivalencia del segundo tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 79)]
        [Column("ImporteRE2Divisa")]
        public Decimal CurrencyAmountSpecialVAT2
        {
            get { return currencyAmountSpecialVAT2; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountSpecialVAT2, value, "CurrencyAmountSpecialVAT2");
            }
        }

        private Decimal currencyAmountSpecialVAT2;
        /// <summary>
        /// Cuota del recargo de equivalencia del tercer tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 80)]
        [Column("ImporteRE3Divisa")]
        public Decimal CurrencyAmountSpecialVAT3
        {
            get { return currencyAmountSpecialVAT3; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountSpecialVAT3, value, "CurrencyAmountSpecialVAT3");
            }
        }

        private Decimal currencyAmountSpecialVAT3;
        /// <summary>
        /// Cuota del recargo de equivalencia del cuarto tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 81)]
        [Column("ImporteRE4Divisa")]
        public Decimal CurrencyAmountSpecialVAT4
        {
            get { return currencyAmountSpecialVAT4; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountSpecialVAT4, value, "CurrencyAmountSpecialVAT4");
            }
        }

        private Decimal currencyAmountSpecialVAT4;
        /// <summary>
        /// Cuota del recargo de equivalencia del quinto tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 82)]
        [Column("ImporteRE5Divisa")]
        public Decimal CurrencyAmountSpecialVAT5
        {
            get { return currencyAmountSpecialVAT5; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountSpecialVAT5, value, "CurrencyAmountSpecialVAT5");
            }
        }

        private Decimal currencyAmountSpecialVAT5;
        /// <summary>
        /// Cuota del recargo de equivalencia del sexto tipo de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 83)]
        [Column("ImporteRE6Divisa")]
        public Decimal CurrencyAmountSpecialVAT6
        {
            get { return currencyAmountSpecialVAT6; }
            set
            {
                this.SetProperty<Decimal>(ref currencyAmountSpecialVAT6, value, "CurrencyAmountSpecialVAT6");
            }
        }

        private Decimal currencyAmountSpecialVAT6;
        /// <summary>
        /// Suma de las cuotas de los tipos de impuesto en divisa.
        /// </summary>
        [DataMember(Order = 84)]
        [Column("TotalImporteIVADivisa")]
        public Decimal CurrencyTotalVAT
        {
            get { return currencyTotalVAT; }
            set
            {
                // Stored as given, not summed from CurrencyAmountVAT1 to 6 here; whoever sets the
                // group quotas must update this total as well.
                this.SetProperty<Decimal>(ref currencyTotalVAT, value, "CurrencyTotalVAT");
            }
        }

        private Decimal currencyTotalVAT;
        /// <summary>
        /// Suma de las cuotas del recargo de equivalencia en divisa.
        /// </summary>
        [DataMember(Order = 85)]
        [Column("TotalImporteREDivisa")]
        public Decimal CurrencyTotalSpecialVAT
        {
            get { return currencyTotalSpecialVAT; }
            set
            {
                // Stored as given, not summed from the six currency surcharge quotas here.
                this.SetProperty<Decimal>(ref currencyTotalSpecialVAT, value, "CurrencyTotalSpecialVAT");
            }
        }

        private Decimal currencyTotalSpecialVAT;
        /// <summary>
        /// Cuota del impuesto aplicado a portes.
        /// </summary>
        [DataMember(Order = 86)]
        [Column("ImporteIVAPortes")]
        public Decimal TransportAmountVAT
        {
            get { return transportAmountVAT; }
            set
            {
                this.SetProperty<Decimal>(ref transportAmountVAT, value, "TransportAmountVAT");
            }
        }

        private Decimal transportAmountVAT;
        /// <summary>
        /// Cuota del impuesto aplicado a portes en divisa.
        /// </summary>
        [DataMember(Order = 87)]
        [Column("ImporteIVAPortesDivisa")]
        public Decimal CurrencyTransportAmountVAT
        {
            get { return currencyTransportAmountVAT; }
            set
            {
                this.SetProperty<Decimal>(ref currencyTransportAmountVAT, value, "CurrencyTransportAmountVAT");
            }
        }

        private Decimal currencyTransportAmountVAT;
        /// <summary>
        /// Porcentaje de recargo de equivalencia aplicado a portes.
        /// </summary>
        [DataMember(Order = 88)]
        [Column("PorcREPortes")]
        public Nullable<Decimal> TransportPercentSpecialVAT
        {
            get { return transportPercentSpecialVAT; }
            set
            {
                // Nullable, so null is kept apart from a surcharge percent of 0.
                this.SetProperty<Nullable<Decimal>>(ref transportPercentSpecialVAT, value, "TransportPercentSpecialVAT");
            }
        }

        private Nullable<Decimal> transportPercentSpecialVAT;
        /// <summary>
        /// Cuota del recargo de equivalencia aplicado a portes.
        /// </summary>
        [DataMember(Order = 89)]
        [Column("ImporteREPortes")]
        public Decimal TransportAmountSpecialVAT
        {
            get { return transportAmountSpecialVAT; }
            set
            {
                this.SetProperty<Decimal>(ref transportAmountSpecialVAT, value, "TransportAmountSpecialVAT");
            }
        }

        private Decimal transportAmountSpecialVAT;
        /// <summary>
        /// Cuota del recargo de equivalencia aplicado a portes en divisa.
        /// </summary>
        [DataMember(Order = 90)]
        [Column("ImporteREPortesDivisa")]
        public Decimal CurrencyTransportAmountSpecialVAT
        {
            get { return currencyTransportAmountSpecialVAT; }
            set
            {
                this.SetProperty<Decimal>(ref currencyTransportAmountSpecialVAT, value, "CurrencyTransportAmountSpecialVAT");
            }
        }

        private Decimal currencyTransportAmountSpecialVAT;
        /// <summary>
        /// Importe de portes en divisa.
        /// </summary>
        [DataMember(Order = 91)]
        [Column("ImportePortesDivisa")]
        public Decimal CurrencyTransportAmount
        {
            get { return currencyTransportAmount; }
            set
            {
                this.SetProperty<Decimal>(ref currencyTransportAmount, value, "CurrencyTransportAmount");
            }
        }

        private Decimal currencyTransportAmount;
        /// <summary>
        /// Importe del otro concepto 1 en divisa.
        /// </summary>
        [DataMember(Order = 92)]
        [Column("ImporteOtrosImp1Divisa")]
        public Decimal CurrencyOthers1Amount
        {
            get { return currencyOthers1Amount; }
            set
            {
                this.SetProperty<Decimal>(ref currencyOthers1Amount, value, "CurrencyOthers1Amount");
            }
        }

        private Decimal currencyOthers1Amount;
        /// <summary>
        /// Porcentaje de recargo de equivalencia aplicado a otros impuestos 1.
        /// </summary>
        [DataMember(Order = 93)]
        [Column("PorcREOtrosImp1")]
        public Nullable<Decimal> Others1PercentSpecialVAT
        {
            get { return others1PercentSpecialVAT; }
            set
            {
                // Nullable percent; null is kept apart from 0.
                this.SetProperty<Nullable<Decimal>>(ref others1PercentSpecialVAT, value, "Others1PercentSpecialVAT");
            }
        }

        private Nullable<Decimal> others1PercentSpecialVAT;
        /// <summary>
        /// Cuota del impuesto del otro concepto 1.
        /// </summary>
        [DataMember(Order = 94)]
        [Column("ImporteIVAOtrosImp1")]
        public Decimal Others1AmountVAT
        {
            get { return others1AmountVAT; }
            set
            {
                this.SetProperty<Decimal>(ref others1AmountVAT, value, "Others1AmountVAT");
            }
        }

        private Decimal others1AmountVAT;
        /// <summary>
        /// Cuota del impuesto del otro concepto 1 en divisa.
        /// </summary>
        [DataMember(Order = 95)]
        [Column("ImporteIVAOtrosImp1Divisa")]
        public Decimal CurrencyOthers1AmountVAT
        {
            get { return currencyOthers1AmountVAT; }
            set
            {
                this.SetProperty<Decimal>(ref currencyOthers1AmountVAT, value, "CurrencyOthers1AmountVAT");
            }
        }

        private Decimal currencyOthers1AmountVAT;
        /// <summary>
        /// Cuota del recargo de equivalencia del otro concepto 1.
        /// </summary>
        [DataMember(Order = 96)]
        [Column("ImporteREOtrosImp1")]
        public Decimal Others1AmountSpecialVAT
        {
            get { return others1AmountSpecialVAT; }
            set
            {
                this.SetProperty<Decimal>(ref others1AmountSpecialVAT, value, "Others1AmountSpecialVAT");
            }
        }

        private Decimal others1AmountSpecialVAT;
        /// <summary>
        /// Cuota del recargo de equivalencia del otro concepto 1 en divisa.
        /// </summary>
        [DataMember(Order = 97)]
        [Column("ImporteREOtrosImp1Divisa")]
        public Decimal CurrencyOthers1AmountSpecialVAT
        {
            get { return currencyOthers1AmountSpecialVAT; }
            set
            {
                this.SetProperty<Decimal>(ref currencyOthers1AmountSpecialVAT, value, "CurrencyOthers1AmountSpecialVAT");
            }
        }

        private Decimal currencyOthers1AmountSpecialVAT;
        /// <summary>
        /// Importe del otro concepto 2.
        /// </summary>
        [DataMember(Order = 98)]
        [Column("ImporteOtrosImp2Divisa")]
        public Decimal CurrencyOthers2Amount
        {
            get { return currencyOthers2Amount; }
            set
            {
                // This is the currency amount for other charge 2, mapped to the currency column,
                // even though its summary does not mention currency.
                this.SetProperty<Decimal>(ref currencyOthers2Amount, value, "CurrencyOthers2Amount");
            }
        }

        private Decimal currencyOthers2Amount;
        /// <summary>
        /// Porcentaje de recargo de equivalencia aplicado a otros impuestos 2.
        /// </summary>
        [DataMember(Order = 99)]
        [Column("PorcREOtrosImp2")]
        public Nullable<Decimal> Others2PercentSpecialVAT
        {
            get { return others2PercentSpecialVAT; }
            set
            {
                // Nullable percent; null is kept apart from 0.
                this.SetProperty<Nullable<Decimal>>(ref others2PercentSpecialVAT, value, "Others2PercentSpecialVAT");
            }
        }

        private Nullable<Decimal> others2PercentSpecialVAT;
        /// <summary>
        /// Cuota del impuesto del otro concepto 2.
        /// </summary>
        [DataMember(Order = 100)]
        [Column("ImporteIVAOtrosImp2")]
        public Decimal Others2AmountVAT
        {
            get { return others2AmountVAT; }
            set
            {
                this.SetProperty<Decimal>(ref others2AmountVAT, value, "Others2AmountVAT");
            }
        }

        private Decimal others2AmountVAT;
        /// <summary>
        /// Cuota del impuesto del otro concepto 2 en divisa.
        /// </summary>
        [DataMember(Order = 101)]
        [Column("ImporteIVAOtrosImp2Divisa")]
        public Decimal CurrencyOthers2AmountVAT
        {
            get { return currencyOthers2AmountVAT; }
            set
            {
                this.SetProperty<Decimal>(ref currencyOthers2AmountVAT, value, "CurrencyOthers2AmountVAT");
            }
        }

        private Decimal currencyOthers2AmountVAT;
        /// <summary>
        /// Cuota del recargo de equivalencia del otro concepto 2.
        /// </summary>
        [DataMember(Order = 102)]
        [Column("ImporteREOtrosImp2")]
        public Decimal Others2AmountSpecialVAT
        {
            get { return others2AmountSpecialVAT; }
            set
            {
                this.SetProperty<Decimal>(ref others2AmountSpecialVAT, value, "Others2AmountSpecialVAT");
            }
        }

        private Decimal others2AmountSpecialVAT;
        /// <summary>
        /// Cuota del recargo de equivalencia del otro concepto 2 en divisa.
        /// </summary>
        [DataMember(Order = 103)]
        [Column("ImporteREOtrosImp2Divisa")]
        public Decimal CurrencyOthers2AmountSpecialVAT
        {
            get { return currencyOthers2AmountSpecialVAT; }
            set
            {
                this.SetProperty<Decimal>(ref currencyOthers2AmountSpecialVAT, value, "CurrencyOthers2AmountSpecialVAT");
            }
        }

        private Decimal currencyOthers2AmountSpecialVAT;
        /// <summary>
        /// Relacionado con crmHistoricoVentasClientes
        /// </summary>
        [DataMember(Order = 104)]
        [Column("NumInterno")]
        public Int64? NumInterno { get; set; }
        /// <summary>
        /// Relacionado con CrmHistoricoVentasClientes
        /// </summary>
        [DataMember(Order = 105)]
        [Column("NumInternoRelacionado")]
        public Int64? NumInternoRelacionado { get; set; }
        /// <summary>
        /// Código del cliente potencial oportunidad
        /// </summary>
        [DataMember(Order = 106)]
        [NotMapped]
        public string CodClientePotencial { get; set; }
        /// <summary>
        /// Serie de los presupuestos.
        /// </summary>
        [DataMember(Order = 107)]
        [Column("CodSeriePresupuesto")]
        public string CodSeriePresupuesto { get; set; }
        /// <summary>
        /// Numeración de la serie de presupuestos.
        /// </summary>
        [DataMember(Order = 108)]
        [Column("NumPresupuesto")]
        public Nullable<Int32> NumPresupuesto { get; set; }
        /// <summary>
        /// Versión del presupuesto.
        /// </summary>
        [DataMember(Order = 109)]
        [Column("VersionPresupuesto")]
        public Nullable<Int32> VersionPresupuesto { get; set; }
        /// <summary>
        /// Serie de los pedidos.
        /// </summary>
        [DataMember(Order = 110)]
        [Column("CodSeriePedido")]
        public string CodSeriePedido { get; set; }
        /// <summary>
        /// Numeración de la serie de pedidos.
        /// </summary>
        [DataMember(Order = 111)]
        [Column("NumPedido")]
        public Nullable<Int32> NumPedido { get; set; }
        /// <summary>
        /// Indicador de pedido con entregas.
        /// </summary>
        [DataMember(Order = 112)]
        [Column("PedidoConEntregas")]
        public Boolean PedidoConEntregas { get; set; }
        /// <summary>
        /// Serie de los albaranes
        /// </summary>
        [DataMember(Order = 113)]
        [Column("CodSerieAlbaran")]
        public string CodSerieAlbaran { get; set; }
        /// <summary>
        /// Numeración de la serie de albaranes
        /// </summary>
        [DataMember(Order = 114)]
        [Column("NumAlbaran")]
        public Nullable<Int32> NumAlbaran { get; set; }
        /// <summary>
        /// Numeración de la serie de entregas.
        /// </summary>
        [DataMember(Order = 115)]
        [Column("NumEntrega")]
        public Nullable<Int32> NumEntrega { get; set; }
        /// <summary>
        /// Fecha del presupuesto.
        /// </summary>
        [DataMember(Order = 116)]
        [Column("FechaPresupuesto")]
        public DateTime FechaPresupuesto { get; set; }
        /// <summary>
        /// Fecha del pedido de venta.
        /// </summary>
        [DataMember(Order = 117)]
        [Column("FechaPedido")]
        public DateTime FechaPedido { get; set; }
        /// <summary>
        /// Fecha de entrega solicitada.
        /// </summary>
        [DataMember(Order = 118)]
        [Column("FechaEntrega")]
        public DateTime FechaEntrega { get; set; }
        /// <summary>
        /// Hora de la entrega facilitada por la agencia
        /// </summary>
        [DataMember(Order = 120)]
        [Column("HoraEntregaAgencia")]
        public Nullable<DateTime> HoraEntregaAgencia { get; set; }
        /// <summary>
        /// Número de bultos del pedido.
        /// </summary>
        [DataMember(Order = 121)]
        [Column("Bultos")]
        public int Bultos
        {
            get { return bultos; }
            set
            {
                // Raises change notification under "Bultos"; the string must match the property
                // name.
                this.SetProperty<Int32>(ref bultos, value, "Bultos");
            }
        }

        private int bultos;
        /// <summary>
        /// Fecha de la firma
        /// </summary>
        [DataMember(Order = 123)]
        [Column("FechaAceptacion")]
        public Nullable<DateTime> FechaAceptacion { get; set; }
        /// <summary>
        /// Firma de aceptación del documento de venta
        /// </summary>
        [DataMember(Order = 124)]
        [Column("FirmaAceptacion")]
        public string FirmaAceptacion { get; set; }
        /// <summary>
        /// Importe del riesgo permitido en el cliente.
        /// </summary>
        [DataMember(Order = 125)]
        [Column("ImporteRiesgoPermitido")]
        public Nullable<Decimal> ImporteRiesgoPermitido { get; set; }
        /// <summary>
        /// Código del motivo.
        /// </summary>
        [DataMember(Order = 126)]
        [Column("CodMotivo")]
        public Nullable<Int16> CodMotivo { get; set; }
        /// <summary>
        /// Descripción del motivo del cambio de estado.
        /// </summary>
        [DataMember(Order = 127)]
        [Column("DescripcionMotivo")]
        public string DescripcionMotivo { get; set; }
        /// <summary>
        /// Id de la orden de fabricación (enlace).
        /// </summary>
        [DataMember(Order = 128)]
        [Column("IdOrdenFabricacion")]
        public Nullable<Int64> IdOrdenFabricacion { get; set; }
        /// <summary>
        /// Tratamiento de impuesto (línea o cabecera)
        /// </summary>
        [DataMember(Order = 129)]
        [Column("CodTipoTratamientoImpuesto")]
        public Nullable<TaxTreatmentType> TaxTreatmentType
        {
            get { return taxTreatmentType; }
            set
            {
                // Nullable enum, so null is kept apart from every defined treatment value.
                this.SetProperty<Nullable<TaxTreatmentType>>(ref taxTreatmentType, value, "TaxTreatmentType");
            }
        }

        private Nullable<TaxTreatmentType> taxTreatmentType;
        /// <summary>
        /// Fecha de mantenimiento del servicio
        /// </summary>
        [DataMember(Order = 130)]
        [Column("FechaMantenimiento")]
        public Nullable<DateTime> MaintenanceDate { get; set; }
        /// <summary>
        /// Importe de la última certificación.
        /// </summary>
        [DataMember(Order = 131)]
        [Column("ImporteCertificacionAnt")]
        public Decimal AmountLastCertification { get; set; }
        /// <summary>
        /// Porcentaje del primer agente
        /// </summary>
        [DataMember(Order = 132)]
        [Column("PorcAgente1")]
        public Nullable<Decimal> PorcAgente1
        {
            get { return porcAgente1; }
            set
            {
                // Agent percentages are nullable; null is kept apart from a percentage of 0.
                this.SetProperty<Nullable<Decimal>>(ref porcAgente1, value, "PorcAgente1");
            }
        }

        private Nullable<Decimal> porcAgente1;
        /// <summary>
        /// Porcentaje del segundo agente
        /// </summary>
        [DataMember(Order = 133)]
        [Column("PorcAgente2")]
        public Nullable<Decimal> PorcAgente2
        {
            get { return porcAgente2; }
            set
            {
                // The name passed must match the property name.
                this.SetProperty<Nullable<Decimal>>(ref porcAgente2, value, "PorcAgente2");
            }
        }

        private Nullable<Decimal> porcAgente2;
        /// <summary>
        /// Porcentaje del tercer agente
        /// </summary>
        [DataMember(Order = 134)]
        [Column("porcAgente3")]
        public Nullable<Decimal> PorcAgente3
        {
            get { return porcAgente3; }
            set
            {
                // Mapped to column "porcAgente3", written with a lower-case first letter, unlike
                // PorcAgente1 and PorcAgente2; the mapping follows the exact name given.
                this.SetProperty<Nullable<Decimal>>(ref porcAgente3, value, "PorcAgente3");
            }
        }

        private Nullable<Decimal> porcAgente3;
        /// <summary>
        /// Indicador de pedido previamente impreso.
        /// </summary>
        [DataMember(Order = 135)]
        [Column("Impreso")]
        public Boolean Impreso { get; set; }
        /// <summary>
        /// Indicador de pedido con archivos anexados.
        /// </summary>
        [DataMember(Order = 136)]
        [Column("ExistenArchivos")]
        public Boolean ExistenArchivos { get; set; }
        /// <summary>
        /// Identificador del usuario que ha creado la orden de venta.
        /// </summary>
        [DataMember(Order = 137)]
        [Column("IdUsuarioCreacion")]
        public Nullable<Int16> CreationUserId { get; set; }
        /// <summary>
        /// Fecha y hora en que se ha creado el pedido.
        /// </summary>
        [DataMember(Order = 138)]
        [Column("FechaCreacion")]
        public Nullable<DateTime> CreationDate { get; set; }
        /// <summary>
        /// Identificador del usuario que realiza la última modificación del pedido.
        /// </summary>
        [DataMember(Order = 139)]
        [Column("IdUsuarioModificacion")]
        public Nullable<Int16> ModificationUserId { get; set; }
        /// <summary>
        /// Fecha y hora en que se realiza la última modificación del pedido.
        /// </summary>
        [DataMember(Order = 140)]
        [Column("FechaModificacion")]
        public Nullable<DateTime> ModificationDate { get; set; }
        /// <summary>
        /// En el caso de que un documento esté totalmente expedido, este campo almacenará el Id del etiquetado asociado (si es que existe).
        /// </summary>
        [DataMember(Order = 141)]
        [Column("IdExpedicion")]
        public Nullable<Int64> IdExpedicion { get; set; }
        /// <summary>
        /// Fecha en que la nota pasó a estar en su estado actual
        /// </summary>
        [DataMember(Order = 142)]
        [Column("FechaEstado")]
        public Nullable<DateTime> FechaEstado { get; set; }
        /// <summary>
        /// Alta temporal
        /// </summary>
        [DataMember(Order = 143)]
        [Column("FechaSituacion")]
        public Nullable<DateTime> FechaSituacion { get; set; }
        /// <summary>
        /// Lista de ID's de presupuestos que están unidos a este pedido
        /// </summary>
        [DataMember]
        [NotMapped]
        public List<Int64> Quotations { get; set; }
        /// <summary>
        /// Líneas del documento.
        /// </summary>
        [DataMember]
        [NotMapped]
        public List<LineInternal> Lines { get; set; }

        /// <summary>
        /// Parameterless constructor, kept for serialization and mapping, which create the object
        /// empty and fill the members afterwards. Quotations and Lines stay null until set.
        /// </summary>
        public NoteInternal()
        {
        }

        /// <summary>
        /// Builds an internal note from a plain note. The note argument must not be null, since its
        /// Lines property is read directly. Properties only on this class, such as the stored
        /// totals, keep their defaults unless the reflection copy finds a matching member on the
        /// source.
        /// </summary>
        public NoteInternal(Note note)
        {
            // Copies every instance property of the source note onto this object by reflection,
            // public and non-public alike, except "Lines". Lines is skipped because the source
            // holds plain lines while this class holds LineInternal items, so a direct copy cannot
            // work and each line is converted below instead.
            Reflection.SetPropertiesValues(note, this, new[] { "Lines" }, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);

            // A null Lines on the source leaves Lines null here rather than empty, so callers must
            // keep telling "no list" apart from "empty list". An empty source list gives an empty
            // list here.
            if (note.Lines != null)
            {
                // A new list is built so this object never shares the source's collection; adding
                // or removing lines here leaves the source note's list untouched.
                Lines = new List<LineInternal>();
                foreach (var item in note.Lines)
                {
                    // Each line is wrapped one by one in source order, so line positions match the
                    // source note. Two source lines give two LineInternal items in the same order.
                    Lines.Add(new LineInternal(item));
                }
            }
        }
    }
}
