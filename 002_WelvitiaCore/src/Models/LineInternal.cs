/*
 * Extends the Line model with working data for editing a document line: flags, currency and VAT
 * amounts, cost and margin percentages, agent commissions, project and manufacturing ids,
 * traceability requirements and internal logistics. Read-only properties derive margins from
 * stored amounts and from TotalCostes, the sum of the four price components. The copy constructor
 * and ToLine convert between Line and LineInternal: a reflection helper copies members other than
 * Logistics, and logistics are converted item by item.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;

namespace Welvitia.Core.Models
{
    [Serializable]
    public class LineInternal : Line
    {
        /// <summary>
        /// Backing field for PercentMarginProfit, so the setter can adjust a value before it is
        /// stored.
        /// </summary>
        private decimal? percentMarginProfit;

        /// <summary>
        /// Set to true by both constructors, including when the line is built from an existing
        /// Line.
        /// </summary>
        [DataMember(Order = 1)]
        public bool Nueva { get; set; }

        /// <summary>
        /// Also set to true by both constructors; unlike most members here, it has no DataMember
        /// attribute.
        /// </summary>
        public bool ReDraw { get; set; }

        /// <summary>
        /// Both constructors force this to 1, so any value the reflection copy brings over from a
        /// Line is overwritten.
        /// </summary>
        [DataMember(Order = 2)]
        public decimal FactorCalculo { get; set; }

        [DataMember(Order = 4)]
        public decimal PriceCurrency { get; set; }

        [DataMember(Order = 5)]
        public decimal AmountVAT { get; set; }

        public decimal AmountVATCurrency { get; set; }

        [DataMember(Order = 6)]
        public decimal AmountSpecialVAT { get; set; }

        [DataMember(Order = 7)]
        public decimal AmountRetailPrice { get; set; }

        [DataMember(Order = 8)]
        public decimal? PercentAccessories { get; set; }

        [DataMember(Order = 9)]
        public decimal? PercentAdministration { get; set; }

        [DataMember(Order = 10)]
        public decimal? PercentMarginProfit
        {
            get
            {
                return percentMarginProfit;
            }
            set
            {
                // Values of 100 or more are stored as 99.99999: 100 and 150 both become 99.99999,
                // 99.5 passes unchanged, and null compares false and is stored as null.
                if(value >= 100)
                    value = Core.Convert.ValueToDecimal(99.99999); //no puede ser 100, lo trata como null
                
                // The value is stored through the base class's SetProperty, passed the property
                // name, rather than by direct assignment.
                SetProperty(ref percentMarginProfit, value, "PercentMarginProfit");
            }
        }

        [DataMember(Order = 11)]
        public decimal AmountDiscount { get; set; }

        [DataMember(Order = 12)]
        public string ModifiedFields { get; set; }

        [DataMember(Order = 13)]
        public decimal PercentSpecialVAT { get; set; }

        [DataMember(Order = 14)]
        public decimal? PercentCertified { get; set; }

        [DataMember(Order = 15)]
        public decimal ImporteCertificacion { get; set; }

        [DataMember(Order = 16)]
        public decimal? PercentTax { get; set; }

        [DataMember(Order = 17)]
        public decimal PriceTaxCurrency { get; set; }

        [DataMember(Order = 18)]
        public long? NumInterno { get; set; }

        [DataMember(Order = 19)]
        public long? NumInternoRelacionado { get; set; }

        public int? NumOrdenPadre { get; set; }

        [DataMember(Order = 22)]
        public string StoreDestinationCode { get; set; }

        [DataMember(Order = 23)]
        public decimal LabourCost { get; set; }

        [DataMember(Order = 24)]
        public decimal CosteTasaGeneral { get; set; }

        [DataMember(Order = 25)]
        public decimal PorcCosteIndirecto { get; set; }

        [DataMember(Order = 26)]
        public decimal PorcCosteEmpresa { get; set; }

        //Coste de referencia
        [DataMember(Order = 27)]
        public decimal CosteParametrizado { get; set; }

        [DataMember(Order = 28)]
        public decimal CosteEspecialLinea { get; set; }

        [DataMember(Order = 29)]
        public bool? CosteProduccion { get; set; }

        [DataMember(Order = 31)]
        public string CodAgente1 { get; set; }

        [DataMember(Order = 32)]
        public decimal? PorcAgente1 { get; set; }

        [DataMember(Order = 33)]
        public string CodAgente2 { get; set; }

        [DataMember(Order = 34)]
        public decimal? PorcAgente2 { get; set; }

        [DataMember(Order = 35)]
        public string CodAgente3 { get; set; }

        [DataMember(Order = 36)]
        public decimal? PorcAgente3 { get; set; }

        [DataMember(Order = 37)]
        public decimal? PorcComisionMaxima { get; set; }
        
        [DataMember(Order = 38)]
        public string CodMaquinaProyecto { get; set; }
        
        [DataMember(Order = 39)]
        public string NombreMaquinaProyecto { get; set; }

        [DataMember(Order = 40)]
        public long? IdOrdenFabricacion { get; set; }

        [DataMember(Order = 41)]
        public long? IdComponenteFabricacion { get; set; }

        [DataMember(Order = 42)]
        public string CodAccionProyecto { get; set; }

        [DataMember(Order = 43)]
        public decimal AmountLastCertification { get; set; }

        [DataMember(Order = 44)]
        public decimal PhysicalUnitRatio { get; set; }

        [DataMember(Order = 45)]
        public List<Analytical> Analytical { get; set; }

        [DataMember(Order = 46)]
        public bool? ControlLogisticoArt { get; set; }

        //Control de la ubicación del artículo en almacenes de espacio real
        [DataMember(Order = 47)]
        public bool? ControlUbicacion { get; set; }

        //Control de la ubicación del artículo en almacenes de espacio real
        [DataMember(Order = 48)]
        public bool? ControlUbicacionDestino { get; set; }

        [DataMember(Order = 49)]
        public string RequiereNumSerie { get; set; }

        [DataMember(Order = 50)]
        public string RequiereLote { get; set; }

        //Indica si es necesario informar la Fecha de Producción en algún otro albarán
        [DataMember(Order = 51)]
        public string RequiereFechaProduccion { get; set; }

        //Indica si es necesario informar la Fecha de Caducidad en algún otro albarán
        [DataMember(Order = 52)]
        public string RequiereFechaCaducidad { get; set; }

        //Indica si es necesario informar la Referencia en algún otro albarán
        [DataMember(Order = 53)]
        public string RequiereReferencia { get; set; }

        [DataMember(Order = 54)]
        public decimal PrecioUnitario { get; set; }

        /// <summary>
        /// Global margin as a percentage of margin plus reference cost: ImporteMargenGlobal 25 with
        /// CosteParametrizado 75 gives 25 * 100 / 100 = 25.
        /// </summary>
        [DataMember(Order = 55)]
        public decimal PorcMargenGlobal
        {
            get
            {
                // A zero denominator returns 100 instead of dividing; this includes the case where
                // both amounts are zero.
                if(ImporteMargenGlobal + CosteParametrizado == 0M)
                    return 100M;
                return ImporteMargenGlobal * 100M / (ImporteMargenGlobal + CosteParametrizado); 
            }
        }

        [DataMember(Order = 56)]
        public decimal ImporteMargenGlobal { get; set; }

        /// <summary>
        /// Estimated margin as a percentage of margin plus TotalCostes: 20 with costs of 80 gives
        /// 20. A zero denominator returns 0, unlike PorcMargenGlobal, which returns 100.
        /// </summary>
        [DataMember(Order = 57)]
        public decimal PorcMargenEstimado
        {
            get
            {
                if(ImporteMargenEstimado + TotalCostes == 0M)
                    return 0M;
                return ImporteMargenEstimado * 100M / (ImporteMargenEstimado + TotalCostes); 
            }
        }

        [DataMember(Order = 58)]
        public decimal ImporteMargenEstimado { get; set; }

        [DataMember(Order = 59)]
        public List<LineLogisticInternal> Logistics { get; set; }

        /// <summary>
        /// Recomputed on every read from the material, labour, accessories and administration
        /// prices, each passed through Convert.ValueToDecimal.
        /// </summary>
        public decimal TotalCostes
        {
            get
            {
                return Welvitia.Core.Convert.ValueToDecimal(this.PriceMaterial) +
                    Welvitia.Core.Convert.ValueToDecimal(this.PriceLabour) +
                    Welvitia.Core.Convert.ValueToDecimal(this.PriceAccessories) +
                    Welvitia.Core.Convert.ValueToDecimal(this.PriceAdministration);
            }
        }

        /// <summary>
        /// Markup of Price over costs as a percentage: Price 120 and TotalCostes 100 on a
        /// non-product line give (120 / 100 - 1) * 100 = 20.
        /// </summary>
        public decimal PorcIncrementoBeneficio
        {
            get
            {
                // Zero costs would divide by zero, and a zero Price returns 0 here rather than
                // -100.
                if(TotalCostes == 0M || Price == 0M) return 0M;

                decimal d = this.PhysicalUnitRatio;
                // Costs are scaled by PhysicalUnitRatio only on product lines with a nonzero
                // ratio: with ratio 2, Price 120 and costs 100 give (120 / 200 - 1) * 100 = -40.
                if(!LineExtension.IsProduct(this.Type) || 0M == d)
                    d = 1M;
                decimal result = (Welvitia.Core.Convert.ValueToDecimal(this.Price) / (TotalCostes * d) - 1M) * 100M;

                return result;
            }
        }

        /// <summary>
        /// Profit amount: Price minus costs, scaled as in PorcIncrementoBeneficio. Price 120, costs
        /// 100 and ratio 1 give 20; no zero guard is needed because nothing is divided.
        /// </summary>
        public decimal ImpBeneficio
        {
            get
            {
                decimal d = this.PhysicalUnitRatio;
                if(!LineExtension.IsProduct(this.Type) || 0M == d)
                    d = 1M;
                return Welvitia.Core.Convert.ValueToDecimal(this.Price) - TotalCostes * d;
            }
        }

        /// <summary>
        /// Defaults for a new line: printable, printed with articles, marked new and to be redrawn,
        /// calculation factor 1.
        /// </summary>
        public LineInternal()
        {
            ReDraw = true;
            Nueva = true;
            Printable = true;
            FactorCalculo = 1M;
            PrintingDetail = LinePrintingDetail.WithArticles;
        }

        public LineInternal(Line line)
        {
            // Copies the source line's instance members, public and non-public, into this object,
            // excluding Logistics, which must first be converted to the internal type.
            Reflection.SetPropertiesValues(line, this, new string[] { "Logistics" }, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic);
            if(line.Logistics != null)
            {
                this.Logistics = NotesIOInternal.ConvertToInternalLogistics(line.Logistics);
            }

            ReDraw = true;
            Nueva = true;
            // Printable and PrintingDetail are assigned from the source again after the reflection
            // copy, while Nueva, ReDraw and FactorCalculo are reset whatever the source held.
            Printable = line.Printable;
            FactorCalculo = 1M;
            PrintingDetail = line.PrintingDetail;
        }

        /// <summary>
        /// Reverse of the copy constructor: the reflection copy fills a new Line, then logistics
        /// are converted back item by item, keeping their order.
        /// </summary>
        public Line ToLine()
        {
            Line line = new Line();
            Reflection.SetPropertiesValues(this, line, new string[] { "Logistics" }, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic);

            // When this line has no logistics, the new Line keeps whatever Logistics value its own
            // constructor gives it.
            if(this.Logistics != null)
            {
                line.Logistics = new List<LineLogistic>();
                foreach(LineLogisticInternal logistic in this.Logistics)
                    line.Logistics.Add(logistic.ToLogistic());
            }

            return line;
        }
    }
}
