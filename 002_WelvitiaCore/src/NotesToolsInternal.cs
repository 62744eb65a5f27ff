/*
 * Computes the amounts of a note built from nested lines and its header totals, with helpers for
 * levels, change flags, cascade discounts and imported lines. Calculate assigns levels, then
 * CalculateNote walks the tree from the level-0 lines. It recurses into grouping lines, runs
 * CalculateLine and AccumulateLine on products to fill six header VAT slots, and rolls child
 * figures into their parents. CalculateTotals then sorts the slots and applies header discounts,
 * VAT, transport and other charges; CalculateTotalsCurrency repeats this in the foreign currency.
 * Each line's ModifiedFields string of '0'/'1' flags decides which of price, retail price, tax and
 * margin is taken as entered and which is derived.
 */
using Welvitia.Core.Models;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Data;

namespace Welvitia.Core {

	/// <summary>
	/// Holds only static methods and no fields, so every method works on the NoteInternal,
	/// LineInternal or DataTable it is handed, and callers must pass the same note through the
	/// steps in the order Calculate uses.
	/// </summary>
	public class NotesToolsInternal {

		#region Calcular

		/// <summary>
		/// With calculateAll false the header totals are neither cleared nor rebuilt, and product
		/// lines skip CalculateLine and AccumulateLine, so only the tree roll-up, rounding and
		/// derived unit prices of the lines are refreshed from the values already stored on them.
		/// </summary>
		public static void Calculate(NoteInternal note, bool calculateAll = true) {

			// Foreign-currency decimals are normalised before anything else because CalculateNote
			// and CalculateLine round every currency price and amount with this value.
			note.DecimalsCurrencyForeign = Notes.CheckCurrencyDecimals(note.DecimalsCurrencyForeign);

			// The reset must come before the walk: AccumulateLine adds each product line into the
			// header slots with +=, so without it a second Calculate call would add the same lines
			// onto the totals of the previous pass.
			if (calculateAll) RestartTotals(note);
			// A note with null or empty Lines never reaches CalculateTotals, so its header keeps
			// whatever RestartTotals left (zeros on a full calculation, old values otherwise).
			if (note.Lines?.Count > 0) {
				// Se recalculan los niveles
				CheckLevelLines(note);

                // Se recalculan los totales
                CalculateNote(note, note.Lines.Where(line => line.Level == 0).ToList(), null, calculateAll);

				// Inventory notes still get their lines and parent roll-ups recalculated, but
				// everything the pass accumulated into the header is wiped again by a second
				// RestartTotals and no header totals are computed for them.
				if (note.Type.IsInventory()) {
					RestartTotals(note);
				} else {
					// Se hace el cálculo total de la cabecera del documento
					if (calculateAll) CalculateTotals(note);
				}
			}
		}

		/// <summary>
		///     Calcula las cifras totales de una nota 
        ///     Primera llamada de recursividad, en esta función se recorren las lineas de la nota y se utiliza la función CalculateLine
        ///     para hacer todos los cálculos.
		/// </summary>
		/// <param name="note"></param>
        /// <param name="childLines">Lista de lineas a calcular</param>
        /// <param name="totalLine">Linea padre que recibe los totales (null en el primer nivel)</param>
		private static void CalculateNote(NoteInternal note, List<LineInternal> childLines, LineInternal totalLine = null, bool calculateAll = true) {
            // Each child is handled by type: comment lines are cleared; any other non-product line
            // is cleared, then filled by recursing into its direct descendants and turned into
            // per-unit values; product lines are calculated. After that every line, of any type,
            // is added into totalLine when there is one, so figures climb one level per return of
            // the recursion.
            foreach (LineInternal line in childLines) {

                // These locals carry what this line hands to its parent: for a grouping line its
                // summed prices before they are divided by quantity, for a product line price ×
                // quantity × FactorCalculo. They stay zero for comment lines and for grouping
                // lines with zero quantity.
                decimal oldPriceMaterial = default(decimal);
                decimal oldPriceLabour = default(decimal);
                decimal oldPriceAccessories = default(decimal);
                decimal oldPriceAdministration = default(decimal);
                decimal oldPrice = default(decimal);
                
				// Every non-product line loses its prices, amounts, VAT, discounts, weights and
				// packages first. For a grouping line this zeroing is what lets the recursive call
				// below rebuild its totals from scratch with +=; without it each pass would add
				// onto the previous one.
				if (!line.Type.IsProduct()) {
					line.ReDraw = true;
					line.StoreCode = null;
                    line.PriceMaterial = default(decimal);
					line.PriceLabour = default(decimal);
					line.PriceAccessories = default(decimal);
					line.PriceAdministration = default(decimal);
					line.Price = default(decimal);
					line.PriceTax = default(decimal);
					line.RetailPrice = default(decimal);
					line.PrecioUnitario = decimal.Zero;
					line.AmountDiscount = decimal.Zero;
					line.AmountLine = decimal.Zero;
					line.CodeVAT = null;
					line.AmountVAT = decimal.Zero;
					line.AmountSpecialVAT = decimal.Zero;
					line.AmountRetailPrice = decimal.Zero;
					line.PercentCertified = default(decimal);
					line.ImporteCertificacion = decimal.Zero;
					line.PriceTaxCurrency = decimal.Zero;
					line.PriceCurrency = decimal.Zero;
					line.AmountLineCurrency = decimal.Zero;
					line.CosteParametrizado = decimal.Zero;
					line.PercentDiscount = null;
					line.CascadeDiscount = null;
					line.DeliveryDateExpected = null;
					line.Weight = decimal.Zero;
					line.WeightGross = decimal.Zero;
					line.Volume = decimal.Zero;
					line.Packages = 0;
					// Comment lines also lose their code and quantity, so they add only zeros to
					// their parent.
					if (line.Type.IsComment()) {
						line.Code = null;
						line.Quantity = decimal.Zero;
					} else {
						// Calcula los subtotales y los añade a la cabecera o a la linea anterior
                        CalculateNote(note, GetDirectDescendantsLine(note.Lines, note.Lines.IndexOf(line)), line, calculateAll);

                        // Se corrige el precio para que por este se pueda recalcular el total de la partida y coincidaa
                        if (line.Quantity != decimal.Zero) {
							// The summed values are kept before division so the parent still
							// receives the whole subtree, while the line itself is left showing
							// per-unit values. Example: children totalling 300 under a line with
							// quantity 3 leave Price 100 on that line and pass 300 upward.
							oldPriceMaterial = Convert.ValueToDecimal(line.PriceMaterial);
							oldPriceLabour = Convert.ValueToDecimal(line.PriceLabour);
							oldPriceAccessories = Convert.ValueToDecimal(line.PriceAccessories);
							oldPriceAdministration = Convert.ValueToDecimal(line.PriceAdministration);
							oldPrice = Convert.ValueToDecimal(line.Price);

							// The per-unit values are rounded to the note's precisions: prices to
							// DecimalsPrice, tax to DecimalsAmount, currency prices to
							// DecimalsCurrencyForeign, and weight, gross weight and volume to 2
							// places.
							line.PriceMaterial = Convert.ValueToRoundDecimal(line.PriceMaterial / line.Quantity, note.DecimalsPrice);
							line.PriceLabour = Convert.ValueToRoundDecimal(line.PriceLabour / line.Quantity, note.DecimalsPrice);
							line.PriceAccessories = Convert.ValueToRoundDecimal(line.PriceAccessories / line.Quantity, note.DecimalsPrice);
							line.PriceAdministration = Convert.ValueToRoundDecimal(line.PriceAdministration / line.Quantity, note.DecimalsPrice);
							line.Price = Convert.ValueToRoundDecimal(line.Price / line.Quantity, note.DecimalsPrice);

							line.PriceTax = Convert.ValueToRoundDecimal(line.PriceTax / line.Quantity, note.DecimalsAmount);
							// AmountDiscount is divided here without rounding; it is rounded to
							// DecimalsPrice together with the other amounts a few lines below.
							line.AmountDiscount = line.AmountDiscount / line.Quantity;
							line.PriceTaxCurrency = Convert.ValueToRoundDecimal(line.PriceTaxCurrency / line.Quantity, note.DecimalsCurrencyForeign);
							line.PriceCurrency = Convert.ValueToRoundDecimal(line.PriceCurrency / line.Quantity, note.DecimalsCurrencyForeign);
							line.Weight = Convert.ValueToRoundDecimal(line.Weight / line.Quantity, 2);
							line.WeightGross = Convert.ValueToRoundDecimal(line.WeightGross / line.Quantity, 2);
							line.Volume = Convert.ValueToRoundDecimal(line.Volume / line.Quantity, 2);
							line.Packages = Convert.ValueToInt32(line.Packages / line.Quantity);
							// For certifications the children left the full amount in
							// ImporteCertificacion and the certified amount in PercentCertified;
							// dividing one by the other gives the percentage. Example: 250
							// certified of 1000 gives 25%, and with quantity 4 QuantityDelivered
							// becomes 1. Any other note type, or a zero full amount, leaves the
							// percentage at zero.
							if (note.Type == NoteType.PresupuestoCliente && line.ImporteCertificacion != decimal.Zero) {
								line.PercentCertified = Convert.ValueToRoundDecimal((line.PercentCertified * 100) / line.ImporteCertificacion, 2);
								line.QuantityDelivered = Convert.ValueToRoundDecimal((line.Quantity * line.PercentCertified) / 100, 2);
							} else line.PercentCertified = default(decimal);
						}

						// These roundings run for every grouping line, with or without quantity.
						// AmountLine, VAT and retail amounts are never divided, so they stay
						// subtree totals, while PrecioUnitario was already built per unit by the
						// children.
						line.PrecioUnitario = Convert.ValueToRoundDecimal(line.PrecioUnitario, note.DecimalsPrice);
						line.AmountLine = Convert.ValueToRoundDecimal(line.AmountLine, note.DecimalsAmount);
						line.AmountVAT = Convert.ValueToRoundDecimal(line.AmountVAT, note.DecimalsAmount);
						line.AmountSpecialVAT = Convert.ValueToRoundDecimal(line.AmountSpecialVAT, note.DecimalsAmount);
						line.AmountDiscount = Convert.ValueToRoundDecimal(line.AmountDiscount, note.DecimalsPrice);
						line.AmountRetailPrice = Convert.ValueToRoundDecimal(line.AmountRetailPrice, note.DecimalsAmount);
						line.AmountLineCurrency = Convert.ValueToRoundDecimal(line.AmountLineCurrency, note.DecimalsCurrencyForeign);
					}
				} else {
					// On a full calculation CalculateLine derives prices and amounts from the
					// change flags and AccumulateLine posts the result to a header VAT slot;
					// otherwise the stored amounts of the line are reused as they are.
					if (calculateAll) {
						// Se recalculan todos los totales necesarios hasta el final
						CalculateLine(note, line);
						AccumulateLine(note, line);
                    }
					// PrecioUnitario is recomputed for every product line, even without a full
					// calculation: price less the percentage discount plus the per-unit tax.
					// Example: Price 50, 10% discount and PriceTax 2 give 47.
					line.PrecioUnitario = Convert.ValueToDecimal(line.Price) * (1 - Convert.ValueToDecimal(line.PercentDiscount) / 100);
					line.PrecioUnitario += Convert.ValueToDecimal(line.PriceTax);
					// With the same figures AmountDiscount becomes 50 − 47 + 2 = 5, the discount
					// per unit, which the parent later multiplies by quantity and FactorCalculo.
					line.AmountDiscount = Convert.ValueToDecimal(line.Price) - line.PrecioUnitario + Convert.ValueToDecimal(line.PriceTax);
					// The line's amount including VAT, used for display and added again into the
					// parent's AmountRetailPrice.
					line.AmountRetailPrice = Convert.ValueToRoundDecimal(line.AmountLine + line.AmountVAT);
					
					// Guardo el dato de materiales, cosste y administración para calcular estos
					// datos en la cabecera
					oldPriceMaterial = Convert.ValueToDecimal(line.PriceMaterial) * line.Quantity * line.FactorCalculo;
					oldPriceLabour = Convert.ValueToDecimal(line.PriceLabour) * line.Quantity * line.FactorCalculo;
					oldPriceAccessories = Convert.ValueToDecimal(line.PriceAccessories) * line.Quantity * line.FactorCalculo;
					oldPriceAdministration = Convert.ValueToDecimal(line.PriceAdministration) * line.Quantity * line.FactorCalculo;
					// Example: Price 20, Quantity 3 and FactorCalculo 1 give oldPrice 60, which is
					// what the parent line adds to its own Price.
					oldPrice = Convert.ValueToDecimal(line.Price) * line.Quantity * line.FactorCalculo;

                    // Calcula los subtotales y los añade a la cabecera
					if (note.Type == NoteType.EscandalloCliente & calculateAll) {
						// Only EscandalloCliente notes collect material, labour, accessories and
						// administration on the header, and only on a full calculation;
						// RestartTotals zeroes these header fields for that type first.
						note.PriceMaterials += oldPriceMaterial;
						note.PriceLabour += oldPriceLabour;
						note.PriceAccessories += oldPriceAccessories;
						note.PriceAdministration += oldPriceAdministration;
					}
				}

				// Every line reaches this block, including comments and grouping lines, so a
				// grouping line adds its already rolled-up subtree to its own parent; at level 0
				// totalLine is null and nothing is rolled up.
				if (totalLine != null) {
					// Acumula los totales generadas por la propia linea
					totalLine.Price += Convert.ValueToRoundDecimal(oldPrice, note.DecimalsPrice);
					totalLine.PriceTax += Convert.ValueToRoundDecimal(line.PriceTax * line.Quantity * line.FactorCalculo, note.DecimalsAmount);
					totalLine.AmountDiscount += line.AmountDiscount * line.Quantity * line.FactorCalculo;
					// AmountLine and the VAT amounts are already line totals, so they are added
					// without scaling.
					totalLine.AmountLine += line.AmountLine;
					// Adds the child amount spread over the parent's quantity. A parent with
					// quantity zero receives nothing here.
					if (totalLine.Quantity != decimal.Zero) totalLine.PrecioUnitario += line.AmountLine / totalLine.Quantity;
					totalLine.AmountVAT += line.AmountVAT;
					totalLine.AmountSpecialVAT += line.AmountSpecialVAT;
					totalLine.AmountRetailPrice += (line.AmountLine + line.AmountVAT);
					// The currency prices are per unit and are scaled by Quantity alone before
					// being rounded to the currency decimals.
					totalLine.PriceTaxCurrency += Convert.ValueToRoundDecimal(line.PriceTaxCurrency * line.Quantity, note.DecimalsCurrencyForeign);
					totalLine.PriceCurrency += Convert.ValueToRoundDecimal(line.PriceCurrency * line.Quantity, note.DecimalsCurrencyForeign);
					totalLine.AmountLineCurrency += line.AmountLineCurrency;
					// Like PrecioUnitario above, CosteParametrizado is spread over the parent's
					// quantity and skipped when that quantity is zero.
					if (totalLine.Quantity != decimal.Zero) totalLine.CosteParametrizado += line.CosteParametrizado / totalLine.Quantity;
					if (note.Type == NoteType.PresupuestoCliente && line.AmountLine != decimal.Zero) {
						// Only for certifications with a non-zero amount: the parent collects the
						// full amount (price × quantity) in ImporteCertificacion and the certified
						// amount (price × delivered) in PercentCertified. The parent's pass later
						// turns these into a percentage.
						totalLine.ImporteCertificacion += Convert.ValueToRoundDecimal((line.Price) * line.Quantity, note.DecimalsAmount);
						totalLine.PercentCertified += Convert.ValueToRoundDecimal(line.Price * line.QuantityDelivered, note.DecimalsAmount);
					}
					// For cost-breakdown notes the children's cost parts arrive as totals; the
					// parent divides them by its own quantity once the recursion returns to its
					// own turn in the loop above.
					if (note.Type == NoteType.EscandalloCliente) {
						totalLine.PriceMaterial += oldPriceMaterial;
						totalLine.PriceLabour += oldPriceLabour;
						totalLine.PriceAccessories += oldPriceAccessories;
						totalLine.PriceAdministration += oldPriceAdministration;
					}
				}
			}
		}

		/// <summary>
		/// Calcula todos los impuestos y totales de la cabecera del documento 
		/// </summary>
		/// <param name="note"></param>
		public static void CalculateTotals(NoteInternal note) {
			// Order matters: slots are sorted first so each code, rate, gross and VAT stay
			// together, then the discounts cascade over the bases, then VAT is either kept as the
			// remainder of the VAT-inclusive total or recomputed from the rate, then transport and
			// the two other charges are added, and finally the currency figures are derived.
			try {
				// Ordena los porcentajes de IVA en la cabecera y acumula los importes.
				OrderPercentVAT(note);

				// Redondea los importes de la cabecera a sus decimales correspondientes
				note.AmountGross1 = Convert.ValueToRoundDecimal(note.AmountGross1);
				note.AmountGross2 = Convert.ValueToRoundDecimal(note.AmountGross2);
				note.AmountGross3 = Convert.ValueToRoundDecimal(note.AmountGross3);
				note.AmountGross4 = Convert.ValueToRoundDecimal(note.AmountGross4);
				note.AmountGross5 = Convert.ValueToRoundDecimal(note.AmountGross5);
				note.AmountGross6 = Convert.ValueToRoundDecimal(note.AmountGross6);
				// Gross plus VAT is captured per slot before any discount or treatment reset, so a
				// VAT-inclusive note without discounts can later keep this total and take VAT as
				// the difference to its base.
				decimal amountWithVAT1 = note.AmountGross1 + note.AmountVAT1;
				decimal amountWithVAT2 = note.AmountGross2 + note.AmountVAT2;
				decimal amountWithVAT3 = note.AmountGross3 + note.AmountVAT3;
				decimal amountWithVAT4 = note.AmountGross4 + note.AmountVAT4;
				decimal amountWithVAT5 = note.AmountGross5 + note.AmountVAT5;
				decimal amountWithVAT6 = note.AmountGross6 + note.AmountVAT6;

				// Calcula los descuentos
				decimal tempAmountGross1 = note.AmountGross1;
				decimal tempAmountGross2 = note.AmountGross2;
				decimal tempAmountGross3 = note.AmountGross3;
				decimal tempAmountGross4 = note.AmountGross4;
				decimal tempAmountGross5 = note.AmountGross5;
				decimal tempAmountGross6 = note.AmountGross6;
				// The three header discounts cascade: each CalculateDiscount call lowers the
				// temporary bases in place, so the cash discount is taken on what the normal
				// discount left and the special discount on what both left. Example: base 1000
				// with 10% and then 5% gives discounts 100 and 45 and a base of 855.
				note.AmountNormalDiscount = CalculateDiscount(Convert.ValueToDecimal(note.PercentNormalDiscount), ref tempAmountGross1, ref tempAmountGross2, ref tempAmountGross3, ref tempAmountGross4, ref tempAmountGross5, ref tempAmountGross6);
				note.AmountCashDiscount = CalculateDiscount(Convert.ValueToDecimal(note.PercentCashDiscount), ref tempAmountGross1, ref tempAmountGross2, ref tempAmountGross3, ref tempAmountGross4, ref tempAmountGross5, ref tempAmountGross6);
				note.AmountSpecialDiscount = CalculateDiscount(note.PercentSpecialDiscount, ref tempAmountGross1, ref tempAmountGross2, ref tempAmountGross3, ref tempAmountGross4, ref tempAmountGross5, ref tempAmountGross6);
				// The discounted temporaries become the VAT bases, while AmountGross keeps the
				// undiscounted figure.
				note.AmountBaseVAT1 = tempAmountGross1;
				note.AmountBaseVAT2 = tempAmountGross2;
				note.AmountBaseVAT3 = tempAmountGross3;
				note.AmountBaseVAT4 = tempAmountGross4;
				note.AmountBaseVAT5 = tempAmountGross5;
				note.AmountBaseVAT6 = tempAmountGross6;
				
				// CheckTaxTreatment runs after the bases are set but before VAT is computed, so
				// the rates and amounts it clears for export, intra-community or non-sale notes
				// already read as zero below, and the treatment it may force decides which branch
				// follows.
				CheckTaxTreatment(note);
				// The VAT-inclusive branch is taken only when prices include VAT and none of the
				// three discounts produced an amount; for Normal treatment each slot's VAT is set
				// to the captured gross-plus-VAT less its base. Special VAT needs no work here
				// because CheckTaxTreatment zeroes it whenever PricesIncludedVAT is set.
				if (Convert.ValueToBoolean(note.PricesIncludedVAT) && note.AmountNormalDiscount == decimal.Zero && note.AmountCashDiscount == decimal.Zero && note.AmountSpecialDiscount == decimal.Zero) {
					if (note.TaxTreatmentType == TaxTreatmentType.Normal) {
						note.AmountVAT1 = amountWithVAT1 - note.AmountBaseVAT1;
						note.AmountVAT2 = amountWithVAT2 - note.AmountBaseVAT2;
						note.AmountVAT3 = amountWithVAT3 - note.AmountBaseVAT3;
						note.AmountVAT4 = amountWithVAT4 - note.AmountBaseVAT4;
						note.AmountVAT5 = amountWithVAT5 - note.AmountBaseVAT5;
						note.AmountVAT6 = amountWithVAT6 - note.AmountBaseVAT6;
					}
				} else {
					// Otherwise each slot's VAT is base × rate / 100, rounded; example: base 855
					// at 21% gives 179.55. Special VAT is added only when the note's SpecialVAT
					// flag is set, and any treatment other than Normal zeroes both.
					if (note.TaxTreatmentType == TaxTreatmentType.Normal) {
						note.AmountVAT1 = Convert.ValueToRoundDecimal((note.AmountBaseVAT1 * note.PercentVAT1) / 100);
						note.AmountVAT2 = Convert.ValueToRoundDecimal((note.AmountBaseVAT2 * note.PercentVAT2) / 100);
						note.AmountVAT3 = Convert.ValueToRoundDecimal((note.AmountBaseVAT3 * note.PercentVAT3) / 100);
						note.AmountVAT4 = Convert.ValueToRoundDecimal((note.AmountBaseVAT4 * note.PercentVAT4) / 100);
						note.AmountVAT5 = Convert.ValueToRoundDecimal((note.AmountBaseVAT5 * note.PercentVAT5) / 100);
						note.AmountVAT6 = Convert.ValueToRoundDecimal((note.AmountBaseVAT6 * note.PercentVAT6) / 100);
						if (Convert.ValueToBoolean(note.SpecialVAT)) {
							note.AmountSpecialVAT1 = Convert.ValueToRoundDecimal((note.AmountBaseVAT1 * note.PercentSpecialVAT1) / 100);
							note.AmountSpecialVAT2 = Convert.ValueToRoundDecimal((note.AmountBaseVAT2 * note.PercentSpecialVAT2) / 100);
							note.AmountSpecialVAT3 = Convert.ValueToRoundDecimal((note.AmountBaseVAT3 * note.PercentSpecialVAT3) / 100);
							note.AmountSpecialVAT4 = Convert.ValueToRoundDecimal((note.AmountBaseVAT4 * note.PercentSpecialVAT4) / 100);
							note.AmountSpecialVAT5 = Convert.ValueToRoundDecimal((note.AmountBaseVAT5 * note.PercentSpecialVAT5) / 100);
							note.AmountSpecialVAT6 = Convert.ValueToRoundDecimal((note.AmountBaseVAT6 * note.PercentSpecialVAT6) / 100);
						}
					} else {
						note.AmountVAT1 = decimal.Zero;
						note.AmountVAT2 = decimal.Zero;
						note.AmountVAT3 = decimal.Zero;
						note.AmountVAT4 = decimal.Zero;
						note.AmountVAT5 = decimal.Zero;
						note.AmountVAT6 = decimal.Zero;
						note.AmountSpecialVAT1 = decimal.Zero;
						note.AmountSpecialVAT2 = decimal.Zero;
						note.AmountSpecialVAT3 = decimal.Zero;
						note.AmountSpecialVAT4 = decimal.Zero;
						note.AmountSpecialVAT5 = decimal.Zero;
						note.AmountSpecialVAT6 = decimal.Zero;
					}
				}
				// Sums of the six slots, before transport and the other charges are added below.
				decimal totalBasesVAT = note.AmountBaseVAT1 + note.AmountBaseVAT2 + note.AmountBaseVAT3 + note.AmountBaseVAT4 + note.AmountBaseVAT5 + note.AmountBaseVAT6;
				decimal totalVAT = note.AmountVAT1 + note.AmountVAT2 + note.AmountVAT3 + note.AmountVAT4 + note.AmountVAT5 + note.AmountVAT6;
				decimal totalSpecialVAT = note.AmountSpecialVAT1 + note.AmountSpecialVAT2 + note.AmountSpecialVAT3 + note.AmountSpecialVAT4 + note.AmountSpecialVAT5 + note.AmountSpecialVAT6;

				// Transport VAT is reset on each call and recomputed only for Normal treatment, a
				// non-zero transport amount and transport not marked as TransportPaid.
				note.TransportAmountVAT = decimal.Zero;
				note.TransportAmountSpecialVAT = decimal.Zero;
				if (note.TaxTreatmentType == TaxTreatmentType.Normal && note.TransportAmount != decimal.Zero && !note.TransportPaid) {
					note.TransportAmountVAT = Convert.ValueToRoundDecimal(note.TransportAmount * (note.TransportPercentVAT / 100));
					if (Convert.ValueToBoolean(note.SpecialVAT))
						note.TransportAmountSpecialVAT = Convert.ValueToRoundDecimal(note.TransportAmount * (note.TransportPercentSpecialVAT / 100));
				}
				// Other charge 1 is either a fixed amount, only rounded, when its percentage is
				// null or zero, or a percentage of the slot bases computed just above, before
				// transport is added. Example: bases 855 at 2% give 17.10.
				if (note.Others1Percent == null || note.Others1Percent == decimal.Zero) note.Others1Amount = Convert.ValueToRoundDecimal(note.Others1Amount); else note.Others1Amount = Convert.ValueToRoundDecimal(totalBasesVAT * (note.Others1Percent / 100));
				note.Others1AmountVAT = decimal.Zero;
				note.Others1AmountSpecialVAT = decimal.Zero;
				// Its VAT is charged only under Normal treatment, for a non-zero amount, and when
				// the charge is included in the note (Others1Included).
				if (note.TaxTreatmentType == TaxTreatmentType.Normal && note.Others1Amount != decimal.Zero && note.Others1Included) {
					note.Others1AmountVAT = Convert.ValueToRoundDecimal(note.Others1Amount * (note.Others1PercentVAT / 100));
					if (Convert.ValueToBoolean(note.SpecialVAT)) note.Others1AmountSpecialVAT = Convert.ValueToRoundDecimal(note.Others1Amount * (note.Others1PercentSpecialVAT / 100));
				}
				// Charge 2 follows the same rules and is also a percentage of the slot bases
				// alone, never of charge 1 or transport.
				if (note.Others2Percent == null || note.Others2Percent == decimal.Zero) note.Others2Amount = Convert.ValueToRoundDecimal(note.Others2Amount); else note.Others2Amount = Convert.ValueToRoundDecimal(totalBasesVAT * (note.Others2Percent / 100));
				note.Others2AmountVAT = decimal.Zero;
				note.Others2AmountSpecialVAT = decimal.Zero;
				if (note.TaxTreatmentType == TaxTreatmentType.Normal && note.Others2Amount != decimal.Zero && note.Others2Included) {
					note.Others2AmountVAT = Convert.ValueToRoundDecimal(note.Others2Amount * (note.Others2PercentVAT / 100));
					if (Convert.ValueToBoolean(note.SpecialVAT)) note.Others2AmountSpecialVAT = Convert.ValueToRoundDecimal(note.Others2Amount * (note.Others2PercentSpecialVAT / 100));
				}

				// Transport and each included charge enter the totals under the same conditions as
				// their VAT, except for the treatment check, so on export or intra-community notes
				// their base is added while their VAT stays zero.
				if (!note.TransportPaid && note.TransportAmount != decimal.Zero) {
					totalBasesVAT += note.TransportAmount;
					totalVAT += note.TransportAmountVAT;
					totalSpecialVAT += note.TransportAmountSpecialVAT;
				}
				if (note.Others1Included && note.Others1Amount != decimal.Zero) {
					totalBasesVAT += note.Others1Amount;
					totalVAT += note.Others1AmountVAT;
					totalSpecialVAT += note.Others1AmountSpecialVAT;
				}
				if (note.Others2Included && note.Others2Amount != decimal.Zero) {
					totalBasesVAT += note.Others2Amount;
					totalVAT += note.Others2AmountVAT;
					totalSpecialVAT += note.Others2AmountSpecialVAT;
				}

				// TotalAmount is the sum of the three rounded totals, so it always matches the
				// figures shown next to it.
				note.TotalBasesVAT = Convert.ValueToRoundDecimal(totalBasesVAT);
				note.TotalVAT = Convert.ValueToRoundDecimal(totalVAT);
				note.TotalSpecialVAT = Convert.ValueToRoundDecimal(totalSpecialVAT);
				note.TotalAmount = Convert.ValueToRoundDecimal(note.TotalBasesVAT + note.TotalVAT + note.TotalSpecialVAT);

				// For cost-breakdown notes the cost parts summed from the product lines are
				// compared with the final bases, which include transport and included charges.
				// Example: cost 800 on bases 1000 gives TotalProfit 200 and PercentProfit 20;
				// PercentProfit is left as it was when either figure is zero.
				if (note.Type == NoteType.EscandalloCliente) {
					note.PriceMaterials = Convert.ValueToRoundDecimal(note.PriceMaterials);
					note.PriceLabour = Convert.ValueToRoundDecimal(note.PriceLabour);
					note.PriceAccessories = Convert.ValueToRoundDecimal(note.PriceAccessories);
					note.PriceAdministration = Convert.ValueToRoundDecimal(note.PriceAdministration);
					note.PriceTotal = Convert.ValueToRoundDecimal(note.PriceMaterials + note.PriceLabour + note.PriceAdministration + note.PriceAccessories, note.DecimalsPrice);
					note.TotalProfit = Convert.ValueToRoundDecimal(totalBasesVAT - note.PriceTotal);
					if (note.PriceTotal != decimal.Zero && totalBasesVAT != decimal.Zero) note.PercentProfit = Convert.ValueToRoundDecimal(100 - note.PriceTotal * 100 / totalBasesVAT);
				}

				// Calculamos el total en moneda extranjera si existe
				CalculateTotalsCurrency(note);
			} catch (Exception ex) {
				throw ex;
			}
		}

		/// <summary>
		/// Calcula todos los impuestos y totales de la cabecera del documento en moneda extrajera
		/// </summary>
		/// <param name="note"></param>
		public static void CalculateTotalsCurrency(NoteInternal note) {
			// Without a currency code nothing is computed and the currency header fields keep
			// their values, which RestartTotals zeroes on a full calculation.
			if (String.IsNullOrWhiteSpace(note.CurrencyCode)) return;
			try {
				// Guarda los importes que tenemos redondeados (en moneda extranjera) antes de aplicar descuentos
				// para a la finalizar ver si se incrementa su valor y asignarlo al impuesto.
				decimal amountWithVAT1 = note.CurrencyAmountGross1 + note.CurrencyAmountVAT1;
				decimal amountWithVAT2 = note.CurrencyAmountGross2 + note.CurrencyAmountVAT2;
				decimal amountWithVAT3 = note.CurrencyAmountGross3 + note.CurrencyAmountVAT3;
				decimal amountWithVAT4 = note.CurrencyAmountGross4 + note.CurrencyAmountVAT4;
				decimal amountWithVAT5 = note.CurrencyAmountGross5 + note.CurrencyAmountVAT5;
				decimal amountWithVAT6 = note.CurrencyAmountGross6 + note.CurrencyAmountVAT6;
				// Redondea los importes de la cabecera a sus decimales correspondientes
				note.CurrencyAmountGross1 = Convert.ValueToRoundDecimal(note.CurrencyAmountGross1);
				note.CurrencyAmountGross2 = Convert.ValueToRoundDecimal(note.CurrencyAmountGross2);
				note.CurrencyAmountGross3 = Convert.ValueToRoundDecimal(note.CurrencyAmountGross3);
				note.CurrencyAmountGross4 = Convert.ValueToRoundDecimal(note.CurrencyAmountGross4);
				note.CurrencyAmountGross5 = Convert.ValueToRoundDecimal(note.CurrencyAmountGross5);
				note.CurrencyAmountGross6 = Convert.ValueToRoundDecimal(note.CurrencyAmountGross6);
				// Calcula los descuentos
				decimal tempAmountGross1 = note.CurrencyAmountGross1;
				decimal tempAmountGross2 = note.CurrencyAmountGross2;
				decimal tempAmountGross3 = note.CurrencyAmountGross3;
				decimal tempAmountGross4 = note.CurrencyAmountGross4;
				decimal tempAmountGross5 = note.CurrencyAmountGross5;
				decimal tempAmountGross6 = note.CurrencyAmountGross6;
				// The currency discounts use the same three percentages in the same cascade order
				// as the local totals, applied to the currency bases.
				note.CurrencyAmountNormalDiscount = CalculateDiscount(Convert.ValueToDecimal(note.PercentNormalDiscount), ref tempAmountGross1, ref tempAmountGross2, ref tempAmountGross3, ref tempAmountGross4, ref tempAmountGross5, ref tempAmountGross6);
				note.CurrencyAmountCashDiscount = CalculateDiscount(Convert.ValueToDecimal(note.PercentCashDiscount), ref tempAmountGross1, ref tempAmountGross2, ref tempAmountGross3, ref tempAmountGross4, ref tempAmountGross5, ref tempAmountGross6);
				note.CurrencyAmountSpecialDiscount = CalculateDiscount(note.PercentSpecialDiscount, ref tempAmountGross1, ref tempAmountGross2, ref tempAmountGross3, ref tempAmountGross4, ref tempAmountGross5, ref tempAmountGross6);
				note.CurrencyAmountBaseVAT1 = tempAmountGross1;
				note.CurrencyAmountBaseVAT2 = tempAmountGross2;
				note.CurrencyAmountBaseVAT3 = tempAmountGross3;
				note.CurrencyAmountBaseVAT4 = tempAmountGross4;
				note.CurrencyAmountBaseVAT5 = tempAmountGross5;
				note.CurrencyAmountBaseVAT6 = tempAmountGross6;
				if (Convert.ValueToBoolean(note.PricesIncludedVAT) && note.CurrencyAmountNormalDiscount == decimal.Zero && note.CurrencyAmountCashDiscount == decimal.Zero && note.CurrencyAmountSpecialDiscount == decimal.Zero) {
					// Para las tasas con IVA incluido se mantiene la base imponible y el IVA se ajusta
					// a la diferencia con el importe total. Se repite el proceso en cada IVA.
					if (note.TaxTreatmentType == TaxTreatmentType.Normal) {
						note.CurrencyAmountVAT1 = amountWithVAT1 - note.CurrencyAmountBaseVAT1;
						note.CurrencyAmountVAT2 = amountWithVAT2 - note.CurrencyAmountBaseVAT2;
						note.CurrencyAmountVAT3 = amountWithVAT3 - note.CurrencyAmountBaseVAT3;
						note.CurrencyAmountVAT4 = amountWithVAT4 - note.CurrencyAmountBaseVAT4;
						note.CurrencyAmountVAT5 = amountWithVAT5 - note.CurrencyAmountBaseVAT5;
						note.CurrencyAmountVAT6 = amountWithVAT6 - note.CurrencyAmountBaseVAT6;
					}
				} else {
					// En los importes sin IVA incluido o si se calculan descuentos, se vuelve a calcular IVA
					if (note.TaxTreatmentType == TaxTreatmentType.Normal) {
						// The rates come from the same header slots as the local VAT;
						// OrderPercentVAT moved the currency gross and VAT together with them, so
						// currency slot n lines up with local slot n.
						note.CurrencyAmountVAT1 = Convert.ValueToRoundDecimal(note.CurrencyAmountBaseVAT1 * note.PercentVAT1 / 100);
						note.CurrencyAmountVAT2 = Convert.ValueToRoundDecimal(note.CurrencyAmountBaseVAT2 * note.PercentVAT2 / 100);
						note.CurrencyAmountVAT3 = Convert.ValueToRoundDecimal(note.CurrencyAmountBaseVAT3 * note.PercentVAT3 / 100);
						note.CurrencyAmountVAT4 = Convert.ValueToRoundDecimal(note.CurrencyAmountBaseVAT4 * note.PercentVAT4 / 100);
						note.CurrencyAmountVAT5 = Convert.ValueToRoundDecimal(note.CurrencyAmountBaseVAT5 * note.PercentVAT5 / 100);
						note.CurrencyAmountVAT6 = Convert.ValueToRoundDecimal(note.CurrencyAmountBaseVAT6 * note.PercentVAT6 / 100);
						if (Convert.ValueToBoolean(note.SpecialVAT)) {
							note.CurrencyAmountSpecialVAT1 = Convert.ValueToRoundDecimal(note.CurrencyAmountBaseVAT1 * note.PercentSpecialVAT1 / 100);
							note.CurrencyAmountSpecialVAT2 = Convert.ValueToRoundDecimal(note.CurrencyAmountBaseVAT2 * note.PercentSpecialVAT2 / 100);
							note.CurrencyAmountSpecialVAT3 = Convert.ValueToRoundDecimal(note.CurrencyAmountBaseVAT3 * note.PercentSpecialVAT3 / 100);
							note.CurrencyAmountSpecialVAT4 = Convert.ValueToRoundDecimal(note.CurrencyAmountBaseVAT4 * note.PercentSpecialVAT4 / 100);
							note.CurrencyAmountSpecialVAT5 = Convert.ValueToRoundDecimal(note.CurrencyAmountBaseVAT5 * note.PercentSpecialVAT5 / 100);
							note.CurrencyAmountSpecialVAT6 = Convert.ValueToRoundDecimal(note.CurrencyAmountBaseVAT6 * note.PercentSpecialVAT6 / 100);
						}
                    } else {
						note.CurrencyAmountVAT1 = decimal.Zero;
						note.CurrencyAmountVAT2 = decimal.Zero;
						note.CurrencyAmountVAT3 = decimal.Zero;
						note.CurrencyAmountVAT4 = decimal.Zero;
						note.CurrencyAmountVAT5 = decimal.Zero;
						note.CurrencyAmountVAT6 = decimal.Zero;
						note.CurrencyAmountSpecialVAT1 = decimal.Zero;
						note.CurrencyAmountSpecialVAT2 = decimal.Zero;
						note.CurrencyAmountSpecialVAT3 = decimal.Zero;
						note.CurrencyAmountSpecialVAT4 = decimal.Zero;
						note.CurrencyAmountSpecialVAT5 = decimal.Zero;
						note.CurrencyAmountSpecialVAT6 = decimal.Zero;
					}
				}
				// From here charges differ from the local pass: fixed transport and other amounts
				// are converted from the local figures with CalculateAmountCurrency at 2 decimals,
				// while percentage charges are taken from the currency bases summed here.
				decimal totalBasesVAT = note.CurrencyAmountBaseVAT1 + note.CurrencyAmountBaseVAT2 + note.CurrencyAmountBaseVAT3 + note.CurrencyAmountBaseVAT4 + note.CurrencyAmountBaseVAT5 + note.CurrencyAmountBaseVAT6;
				decimal totalVAT = note.CurrencyAmountVAT1 + note.CurrencyAmountVAT2 + note.CurrencyAmountVAT3 + note.CurrencyAmountVAT4 + note.CurrencyAmountVAT5 + note.CurrencyAmountVAT6;
				decimal totalSpecialVAT = note.CurrencyAmountSpecialVAT1 + note.CurrencyAmountSpecialVAT2 + note.CurrencyAmountSpecialVAT3 + note.CurrencyAmountSpecialVAT4 + note.CurrencyAmountSpecialVAT5 + note.CurrencyAmountSpecialVAT6;
				// Calcula el importe del transporte
				note.CurrencyTransportAmount = CalculateAmountCurrency(note.TransportAmount, note.CurrencyExchange, 2, note.ParameterCurrency);
				// Calcular el IVA del transporte
				note.CurrencyTransportAmountVAT = decimal.Zero;
				note.CurrencyTransportAmountSpecialVAT = decimal.Zero;
				// The VAT conditions match the local pass but test the converted currency amount
				// for zero.
				if (note.TaxTreatmentType == TaxTreatmentType.Normal && note.CurrencyTransportAmount != decimal.Zero && !note.TransportPaid) {
					note.CurrencyTransportAmountVAT = Convert.ValueToRoundDecimal(note.CurrencyTransportAmount * (note.TransportPercentVAT / 100));
					if (Convert.ValueToBoolean(note.SpecialVAT)) note.CurrencyTransportAmountSpecialVAT = Convert.ValueToRoundDecimal(note.CurrencyTransportAmount * (note.TransportPercentSpecialVAT / 100));
				}
				// Calcula el importe de otros gastos 1
				if (note.Others1Percent == null || note.Others1Percent == decimal.Zero)
					note.CurrencyOthers1Amount = CalculateAmountCurrency(note.Others1Amount, note.CurrencyExchange, 2, note.ParameterCurrency);
				else note.CurrencyOthers1Amount = Convert.ValueToRoundDecimal(totalBasesVAT * (note.Others1Percent / 100));
				// Calcula el IVA de otros gastos 1
				note.CurrencyOthers1AmountVAT = decimal.Zero;
				note.CurrencyOthers1AmountSpecialVAT = decimal.Zero;
				if (note.TaxTreatmentType == TaxTreatmentType.Normal && note.CurrencyOthers1Amount != decimal.Zero && note.Others1Included) {
					note.CurrencyOthers1AmountVAT = Convert.ValueToRoundDecimal(note.CurrencyOthers1Amount * (note.Others1PercentVAT / 100));
					if (Convert.ValueToBoolean(note.SpecialVAT))
						note.CurrencyOthers1AmountSpecialVAT = Convert.ValueToRoundDecimal(note.CurrencyOthers1Amount * (note.Others1PercentSpecialVAT / 100));
				}
				// Calcula el importe de otros gastos 2
				if (note.Others2Percent == null || note.Others2Percent == decimal.Zero)
					note.CurrencyOthers2Amount = CalculateAmountCurrency(note.Others2Amount, note.CurrencyExchange, 2, note.ParameterCurrency);
				else note.CurrencyOthers2Amount = Convert.ValueToRoundDecimal(totalBasesVAT * (note.Others2Percent / 100));
				// Calcular el IVA de otros gastos 2
				note.CurrencyOthers2AmountVAT = decimal.Zero;
				note.CurrencyOthers2AmountSpecialVAT = decimal.Zero;
				if (note.TaxTreatmentType == TaxTreatmentType.Normal && note.CurrencyOthers2Amount != decimal.Zero && note.Others2Included) {
					note.CurrencyOthers2AmountVAT = Convert.ValueToRoundDecimal(note.CurrencyOthers2Amount * (note.Others2PercentVAT / 100));
					if (Convert.ValueToBoolean(note.SpecialVAT))
						note.CurrencyOthers2AmountSpecialVAT = Convert.ValueToRoundDecimal(note.CurrencyOthers2Amount * (note.Others2PercentSpecialVAT / 100));
				}

				if (!note.TransportPaid && note.CurrencyTransportAmount != decimal.Zero) {
					totalBasesVAT += note.CurrencyTransportAmount;
					totalVAT += note.CurrencyTransportAmountVAT;
					totalSpecialVAT += note.CurrencyTransportAmountSpecialVAT;
				}
				if (note.Others1Included && note.CurrencyOthers1Amount != decimal.Zero) {
					totalBasesVAT += note.CurrencyOthers1Amount;
					totalVAT += note.CurrencyOthers1AmountVAT;
					totalSpecialVAT += note.CurrencyOthers1AmountSpecialVAT;
				}
				if (note.Others2Included && note.CurrencyOthers2Amount != decimal.Zero) {
					totalBasesVAT += note.CurrencyOthers2Amount;
					totalVAT += note.CurrencyOthers2AmountVAT;
					totalSpecialVAT += note.CurrencyOthers2AmountSpecialVAT;
				}

				// Rounded like the local totals, so CurrencyTotalAmount is the sum of the three
				// rounded currency totals.
				note.CurrencyTotalBasesVAT = Convert.ValueToRoundDecimal(totalBasesVAT);
				note.CurrencyTotalVAT = Convert.ValueToRoundDecimal(totalVAT);
				note.CurrencyTotalSpecialVAT = Convert.ValueToRoundDecimal(totalSpecialVAT);
				note.CurrencyTotalAmount = Convert.ValueToRoundDecimal(note.CurrencyTotalBasesVAT + note.CurrencyTotalVAT + note.CurrencyTotalSpecialVAT);
			} catch (Exception ex) {
				throw ex;
			}
		}

		/// <summary>
		/// Resetea todos los totales de la cabecera del documento
		/// </summary>
		/// <param name="note"></param>
		private static void RestartTotals(NoteInternal note) {
			// Every header accumulator that AccumulateLine and CalculateTotals fill is zeroed, VAT
			// codes and rates included, so the slots are reassigned from the lines on the next
			// pass. TransportAmount and the Others amounts are entered values and are kept; only
			// their VAT and currency conversions are cleared.
			note.AmountGross1 = decimal.Zero;
			note.AmountGross2 = decimal.Zero;
			note.AmountGross3 = decimal.Zero;
			note.AmountGross4 = decimal.Zero;
			note.AmountGross5 = decimal.Zero;
			note.AmountGross6 = decimal.Zero;
			note.CurrencyAmountGross1 = decimal.Zero;
			note.CurrencyAmountGross2 = decimal.Zero;
			note.CurrencyAmountGross3 = decimal.Zero;
			note.CurrencyAmountGross4 = decimal.Zero;
			note.CurrencyAmountGross5 = decimal.Zero;
			note.CurrencyAmountGross6 = decimal.Zero;
			note.AmountNormalDiscount = decimal.Zero;
			note.AmountCashDiscount = decimal.Zero;
			note.AmountSpecialDiscount = decimal.Zero;
			note.AmountBaseVAT1 = decimal.Zero;
			note.AmountBaseVAT2 = decimal.Zero;
			note.AmountBaseVAT3 = decimal.Zero;
			note.AmountBaseVAT4 = decimal.Zero;
			note.AmountBaseVAT5 = decimal.Zero;
			note.AmountBaseVAT6 = decimal.Zero;
			note.CurrencyAmountBaseVAT1 = decimal.Zero;
			note.CurrencyAmountBaseVAT2 = decimal.Zero;
			note.CurrencyAmountBaseVAT3 = decimal.Zero;
			note.CurrencyAmountBaseVAT4 = decimal.Zero;
			note.CurrencyAmountBaseVAT5 = decimal.Zero;
			note.CurrencyAmountBaseVAT6 = decimal.Zero;
			note.CodeVAT1 = null;
			note.CodeVAT2 = null;
			note.CodeVAT3 = null;
			note.CodeVAT4 = null;
			note.CodeVAT5 = null;
			note.CodeVAT6 = null;
			note.PercentVAT1 = decimal.Zero;
			note.PercentVAT2 = decimal.Zero;
			note.PercentVAT3 = decimal.Zero;
			note.PercentVAT4 = decimal.Zero;
			note.PercentVAT5 = decimal.Zero;
			note.PercentVAT6 = decimal.Zero;
			note.AmountVAT1 = decimal.Zero;
			note.AmountVAT2 = decimal.Zero;
			note.AmountVAT3 = decimal.Zero;
			note.AmountVAT4 = decimal.Zero;
			note.AmountVAT5 = decimal.Zero;
			note.AmountVAT6 = decimal.Zero;
			note.CurrencyAmountVAT1 = decimal.Zero;
			note.CurrencyAmountVAT2 = decimal.Zero;
			note.CurrencyAmountVAT3 = decimal.Zero;
			note.CurrencyAmountVAT4 = decimal.Zero;
			note.CurrencyAmountVAT5 = decimal.Zero;
			note.CurrencyAmountVAT6 = decimal.Zero;
			note.PercentSpecialVAT1 = decimal.Zero;
			note.PercentSpecialVAT2 = decimal.Zero;
			note.PercentSpecialVAT3 = decimal.Zero;
			note.PercentSpecialVAT4 = decimal.Zero;
			note.PercentSpecialVAT5 = decimal.Zero;
			note.PercentSpecialVAT6 = decimal.Zero;
			note.AmountSpecialVAT1 = decimal.Zero;
			note.AmountSpecialVAT2 = decimal.Zero;
			note.AmountSpecialVAT3 = decimal.Zero;
			note.AmountSpecialVAT4 = decimal.Zero;
			note.AmountSpecialVAT5 = decimal.Zero;
			note.AmountSpecialVAT6 = decimal.Zero;
			note.CurrencyAmountSpecialVAT1 = decimal.Zero;
			note.CurrencyAmountSpecialVAT2 = decimal.Zero;
			note.CurrencyAmountSpecialVAT3 = decimal.Zero;
			note.CurrencyAmountSpecialVAT4 = decimal.Zero;
			note.CurrencyAmountSpecialVAT5 = decimal.Zero;
			note.CurrencyAmountSpecialVAT6 = decimal.Zero;
			note.CurrencyTransportAmount = decimal.Zero;
			note.TransportAmountVAT = decimal.Zero;
			note.TransportAmountSpecialVAT = decimal.Zero;
			note.CurrencyOthers1Amount = decimal.Zero;
			note.Others1AmountVAT = decimal.Zero;
			note.Others1AmountSpecialVAT = decimal.Zero;
			note.CurrencyOthers2Amount = decimal.Zero;
			note.Others2AmountVAT = decimal.Zero;
			note.Others2AmountSpecialVAT = decimal.Zero;
			note.TotalBasesVAT = decimal.Zero;
			note.CurrencyTotalBasesVAT = decimal.Zero;
			note.TotalVAT = decimal.Zero;
			note.TotalSpecialVAT = decimal.Zero;
			note.TotalAmount = decimal.Zero;
			note.CurrencyTotalAmount = decimal.Zero;
			// Cost-breakdown totals exist only for EscandalloCliente, so the other types keep
			// these fields untouched.
			if (note.Type == NoteType.EscandalloCliente) {
				note.PriceMaterials = decimal.Zero;
				note.PriceLabour = decimal.Zero;
				note.PriceAdministration = decimal.Zero;
				note.PriceAccessories = decimal.Zero;
				note.PriceTotal = decimal.Zero;
				note.PercentProfit = decimal.Zero;
				note.TotalProfit = decimal.Zero;
			}
			// Any treatment other than Normal, Export or IntraCommunityOperations, or none at all,
			// becomes Normal, which is the value every later check compares against.
			if (!note.TaxTreatmentType.HasValue || (note.TaxTreatmentType.Value != TaxTreatmentType.Normal && note.TaxTreatmentType.Value != TaxTreatmentType.Export && note.TaxTreatmentType.Value != TaxTreatmentType.IntraCommunityOperations)) note.TaxTreatmentType = TaxTreatmentType.Normal;
			// Packages, weight and volume are cleared only when the note takes them from its
			// lines, matching the flags under which AccumulateLine adds line values into them;
			// otherwise the header values are entered data and are kept.
			if (note.BultosXLinea) note.Bultos = 0;
			if (note.PesoXLinea) {
				note.Weight = decimal.Zero;
				note.WeightGross = decimal.Zero;
			}
			if (note.VolumenXLinea) note.Volume = decimal.Zero;
		}

		#endregion

		#region Niveles

		/// <summary>
		/// Assigns Level to each line in list order, tracking the level expected for the next line.
		/// A CabeceraCapitulo always sits at 0 and opens level 1, a CabeceraCapituloslash opens one
		/// level below its own, and any other line keeps its stored level capped at the expected
		/// one, with the next line expected at that same level.
		/// </summary>
		public static void CheckLevelLines(NoteInternal note) {
			if (note.Lines?.Count > 0) {
				int nextLevel = 0;
				int level = 0;
				// Starting from CabeceraCapitulo means the first line is never treated as
				// following a product or comment.
				LineType lastLineType = LineType.CabeceraCapitulo;
				foreach (LineInternal line in note.Lines) {
					switch (line.Type) {
						case LineType.CabeceraCapitulo:
							// cabecera
							line.Level = 0;
							nextLevel = 1;
							level = nextLevel;
							break;
						// A sub-chapter with no stored level that follows a product or comment
						// climbs one level above that line. Example: CabeceraCapitulo, Linea,
						// sub-chapter without level, Linea give levels 0, 1, 0 and 1.
						case LineType.CabeceraCapituloslash:
							// subcapitulo
							if (!line.Level.HasValue && (lastLineType.IsProduct() || lastLineType.IsComment())) nextLevel = level - 1;
							line.Level = SetLevel(line.Level, nextLevel);
							level = Convert.ValueToInt32(line.Level);
							nextLevel = level + 1;
							break;
						default:
							// Only lines in this branch are flagged for redraw when their level
							// changes.
							int? lastLevel = line.Level;
							line.Level = SetLevel(line.Level, nextLevel);
							// The stored value is compared with the capped one, so a line moved up
							// because it was deeper than allowed is redrawn.
							if (lastLevel != line.Level) line.ReDraw = true;
							nextLevel = Convert.ValueToInt32(line.Level);
							level = nextLevel;
							break;
					}
					lastLineType = line.Type;
				}
			}
		}

		/// <summary>
		/// Returns nextLevel when no level is stored or the stored one is deeper, otherwise the
		/// stored level; nextLevel below 0 is raised to 0 and a negative stored level gives 0.
		/// Example: stored 3 with nextLevel 1 gives 1, stored 1 with nextLevel 2 gives 1.
		/// </summary>
		private static int SetLevel(int? level, int nextLevel) {
			int tempLevel = 0;
			if (nextLevel < 0) nextLevel = 0;
			if (!level.HasValue) tempLevel = nextLevel;
			else if (level < 0) level = 0;
			else if (level > nextLevel) tempLevel = nextLevel;
			else tempLevel = Convert.ValueToInt32(level);
			return tempLevel;
		}

		/// <summary>
		/// Gives each line the 1-based list position of its parent; root lines at level 0 end with
		/// null. Debug output only traces the walk.
		/// </summary>
		public static void SetNumOrdenPadre(List<LineInternal> lines) {
			if (lines?.Count > 0) {
				foreach (LineInternal line in lines.Where(line => line.Level == 0).ToList()) {
					Debug.WriteLine(string.Format("{0}", lines.IndexOf(line) + 1));
					RecursivoNumOrdenPadre(lines, line, lines.IndexOf(line) + 1);
					// The root is cleared after its subtree is processed, since it has no parent
					// of its own.
					line.NumOrdenPadre = null;
				}
			}
		}

		/// <summary>
		/// ordenPadre is the 1-based position of parentLine, written into each of its direct
		/// children.
		/// </summary>
		private static void RecursivoNumOrdenPadre(List<LineInternal> lines, LineInternal parentLine, int ordenPadre = 0) {
			foreach (LineInternal line in GetDirectDescendantsLine(lines, lines.IndexOf(parentLine))) {
				Debug.WriteLine(string.Format("{0} {1} {2}", ordenPadre, Strings.Repeat(Convert.ValueToInt32(line.Level), "·"), (lines.IndexOf(line) + 1)));
				line.NumOrdenPadre = ordenPadre;
				// Only chapter and heading lines pass their position down, so lines nested under
				// any other type are not visited and keep their previous NumOrdenPadre.
				if (line.Type.IsChapter() || line.Type.IsHeading()) RecursivoNumOrdenPadre(lines, line, lines.IndexOf(line) + 1);
			}
		}

		/// <summary>
		/// Scans forward from index and collects lines exactly one level deeper, stopping at the
		/// first later line at the same or a shallower level. Example: levels 0, 1, 2, 1, 0 from
		/// index 0 give the lines at positions 1 and 3. index must point into the list, as
		/// ElementAt throws otherwise.
		/// </summary>
		public static List<LineInternal> GetDirectDescendantsLine(List<LineInternal> lines, int index) {
			List<LineInternal> descendants = new List<LineInternal>();
			if (lines?.Count > 0) {
				int lastLevel = Convert.ValueToInt16(lines.ElementAt(index).Level);
				foreach (LineInternal line in lines) {
					// A line with a null Level matches neither test, so it is skipped without
					// ending the scan.
					if (lines.IndexOf(line) > index && line.Level == lastLevel + 1) {
						descendants.Add(line);
					}
					if (lines.IndexOf(line) > index && line.Level <= lastLevel) {
						break;
					}
				}
			}
			return descendants;
		}

		/// <summary>
		/// Same stopping rule as GetDirectDescendantsLine but keeps every deeper line; levels 0, 1,
		/// 2, 1, 0 from index 0 give positions 1, 2 and 3.
		/// </summary>
		public static List<LineInternal> GetAllDescendantsLine(List<LineInternal> lines, int index) {
			List<LineInternal> descendants = new List<LineInternal>();
			if (lines?.Count > 0) {
				int lastLevel = Convert.ValueToInt16(lines.ElementAt(index).Level);
				foreach (LineInternal line in lines) {
					if (lines.IndexOf(line) > index && line.Level >= lastLevel + 1) {
						descendants.Add(line);
					}
					if (lines.IndexOf(line) > index && line.Level <= lastLevel) {
						break;
					}
				}
			}
			return descendants;
		}
		#endregion

		#region CalcularNota

		/// <summary>
		/// Calcula todos los importes de descuentos 
		/// </summary>
		/// <returns></returns>
		private static decimal CalculateDiscount(decimal percentDiscount, ref decimal baseVAT1, ref decimal baseVAT2, ref decimal baseVAT3, ref decimal baseVAT4, ref decimal baseVAT5, ref decimal baseVAT6, int decimals = 2) {
			// Calcula el descuento sobre el importe que hay
			var result = default(decimal);
			// Each slot's discount is rounded to decimals, 2 by default, before it is subtracted,
			// so the returned sum matches exactly what the six bases lost. Example: 10% of 33.33
			// gives 3.33, leaving 30.00. A zero percentage leaves the bases untouched and returns
			// 0.
			if (percentDiscount != decimal.Zero) {
				decimal vat1 = Convert.ValueToRoundDecimal(baseVAT1 * (percentDiscount / 100), decimals);
				decimal vat2 = Convert.ValueToRoundDecimal(baseVAT2 * (percentDiscount / 100), decimals);
				decimal vat3 = Convert.ValueToRoundDecimal(baseVAT3 * (percentDiscount / 100), decimals);
				decimal vat4 = Convert.ValueToRoundDecimal(baseVAT4 * (percentDiscount / 100), decimals);
				decimal vat5 = Convert.ValueToRoundDecimal(baseVAT5 * (percentDiscount / 100), decimals);
				decimal vat6 = Convert.ValueToRoundDecimal(baseVAT6 * (percentDiscount / 100), decimals);
				baseVAT1 = baseVAT1 - vat1;
				baseVAT2 = baseVAT2 - vat2;
				baseVAT3 = baseVAT3 - vat3;
				baseVAT4 = baseVAT4 - vat4;
				baseVAT5 = baseVAT5 - vat5;
				baseVAT6 = baseVAT6 - vat6;
				result = vat1 + vat2 + vat3 + vat4 + vat5 + vat6;
			}
			return result;
		}

        /// <summary>
        /// Compruba el tratamiento fiscal de la nota y establece el campo TaxTreatmentType correcto
        /// </summary>
        private static void CheckTaxTreatment(NoteInternal note) {
            // The three flags choose what is cleared: resetIVA the rates, resetReg the VAT
            // amounts, resetSpecialVAT the special VAT amounts. Sale and purchase notes with
            // Normal keep all; Export clears amounts and special VAT but keeps rates;
            // IntraCommunityOperations clears all three; an unknown treatment becomes Normal; any
            // other note type is forced to IntraCommunityOperations.
            bool resetIVA = false;
			bool resetReg = false;
			bool resetSpecialVAT = false;

			// Se comprueba el tratamiento fiscal que se esta usando
			if (note.Type.IsSale() || note.Type.IsPurchase()) {
				switch (note.TaxTreatmentType) {
					case TaxTreatmentType.Normal:
						break;
					case TaxTreatmentType.Export:
						resetReg = true;
						resetSpecialVAT = true;
						break;
					case TaxTreatmentType.IntraCommunityOperations:
						resetIVA = true;
						resetReg = true;
						resetSpecialVAT = true;
						break;
					default:
						note.TaxTreatmentType = TaxTreatmentType.Normal;
						break;
				}
			} else {
				note.TaxTreatmentType = TaxTreatmentType.IntraCommunityOperations;
				resetIVA = true;
				resetReg = true;
				resetSpecialVAT = true;
			}
			// Special VAT amounts are cleared whenever prices include VAT or the SpecialVAT flag
			// is off, whatever the treatment.
			if (Convert.ValueToBoolean(note.PricesIncludedVAT) || !Convert.ValueToBoolean(note.SpecialVAT))
				resetSpecialVAT = true;

			// Slot rates and the Others rates become zero, while the transport rates become null.
			if (resetIVA) {
				note.PercentVAT1 = decimal.Zero;
				note.PercentVAT2 = decimal.Zero;
				note.PercentVAT3 = decimal.Zero;
				note.PercentVAT4 = decimal.Zero;
				note.PercentVAT5 = decimal.Zero;
				note.PercentVAT6 = decimal.Zero;
				note.TransportPercentVAT = null;
				note.Others1PercentVAT = decimal.Zero;
				note.Others2PercentVAT = decimal.Zero;
				note.PercentSpecialVAT1 = decimal.Zero;
				note.PercentSpecialVAT2 = decimal.Zero;
				note.PercentSpecialVAT3 = decimal.Zero;
				note.PercentSpecialVAT4 = decimal.Zero;
				note.PercentSpecialVAT5 = decimal.Zero;
				note.PercentSpecialVAT6 = decimal.Zero;
				note.TransportPercentSpecialVAT = null;
				note.Others1PercentSpecialVAT = default(decimal);
				note.Others2PercentSpecialVAT = default(decimal);
			}
			// Kept amounts are rounded to the default precision instead; the currency ones only
			// when the note has a currency code.
			if (resetReg) {
				note.AmountVAT1 = decimal.Zero;
				note.AmountVAT2 = decimal.Zero;
				note.AmountVAT3 = decimal.Zero;
				note.AmountVAT4 = decimal.Zero;
				note.AmountVAT5 = decimal.Zero;
				note.AmountVAT6 = decimal.Zero;
				note.TransportAmountVAT = decimal.Zero;
				note.Others1AmountVAT = decimal.Zero;
				note.Others2AmountVAT = decimal.Zero;
				note.CurrencyAmountVAT1 = decimal.Zero;
				note.CurrencyAmountVAT2 = decimal.Zero;
				note.CurrencyAmountVAT3 = decimal.Zero;
				note.CurrencyAmountVAT4 = decimal.Zero;
				note.CurrencyAmountVAT5 = decimal.Zero;
				note.CurrencyAmountVAT6 = decimal.Zero;
				note.CurrencyTransportAmountVAT = decimal.Zero;
				note.CurrencyOthers1AmountVAT = decimal.Zero;
				note.CurrencyOthers2AmountVAT = decimal.Zero;
			} else {
				note.AmountVAT1 = Convert.ValueToRoundDecimal(note.AmountVAT1);
				note.AmountVAT2 = Convert.ValueToRoundDecimal(note.AmountVAT2);
				note.AmountVAT3 = Convert.ValueToRoundDecimal(note.AmountVAT3);
				note.AmountVAT4 = Convert.ValueToRoundDecimal(note.AmountVAT4);
				note.AmountVAT5 = Convert.ValueToRoundDecimal(note.AmountVAT5);
				note.AmountVAT6 = Convert.ValueToRoundDecimal(note.AmountVAT6);
				note.TransportAmountVAT = Convert.ValueToRoundDecimal(note.TransportAmountVAT);
				note.Others1AmountVAT = Convert.ValueToRoundDecimal(note.Others1AmountVAT);
				note.Others2AmountVAT = Convert.ValueToRoundDecimal(note.Others2AmountVAT);
				if (!String.IsNullOrWhiteSpace(note.CurrencyCode)) {
					note.CurrencyAmountVAT1 = Convert.ValueToRoundDecimal(note.CurrencyAmountVAT1);
					note.CurrencyAmountVAT2 = Convert.ValueToRoundDecimal(note.CurrencyAmountVAT2);
					note.CurrencyAmountVAT3 = Convert.ValueToRoundDecimal(note.CurrencyAmountVAT3);
					note.CurrencyAmountVAT4 = Convert.ValueToRoundDecimal(note.CurrencyAmountVAT4);
					note.CurrencyAmountVAT5 = Convert.ValueToRoundDecimal(note.CurrencyAmountVAT5);
					note.CurrencyAmountVAT6 = Convert.ValueToRoundDecimal(note.CurrencyAmountVAT6);
					note.CurrencyTransportAmountVAT = Convert.ValueToRoundDecimal(note.CurrencyTransportAmountVAT);
					note.CurrencyOthers1AmountVAT = Convert.ValueToRoundDecimal(note.CurrencyOthers1AmountVAT);
					note.CurrencyOthers2AmountVAT = Convert.ValueToRoundDecimal(note.CurrencyOthers2AmountVAT);
				}
			}
			// The same keep-or-clear rule for special VAT, including transport, the other charges
			// and the currency side.
			if (resetSpecialVAT) {
				note.AmountSpecialVAT1 = decimal.Zero;
				note.AmountSpecialVAT2 = decimal.Zero;
				note.AmountSpecialVAT3 = decimal.Zero;
				note.AmountSpecialVAT4 = decimal.Zero;
				note.AmountSpecialVAT5 = decimal.Zero;
				note.AmountSpecialVAT6 = decimal.Zero;
				note.TransportAmountSpecialVAT = decimal.Zero;
				note.Others1AmountSpecialVAT = decimal.Zero;
				note.Others2AmountSpecialVAT = decimal.Zero;
				note.CurrencyAmountSpecialVAT1 = decimal.Zero;
				note.CurrencyAmountSpecialVAT2 = decimal.Zero;
				note.CurrencyAmountSpecialVAT3 = decimal.Zero;
				note.CurrencyAmountSpecialVAT4 = decimal.Zero;
				note.CurrencyAmountSpecialVAT5 = decimal.Zero;
				note.CurrencyAmountSpecialVAT6 = decimal.Zero;
				note.CurrencyTransportAmountSpecialVAT = decimal.Zero;
				note.CurrencyOthers1AmountSpecialVAT = decimal.Zero;
				note.CurrencyOthers2AmountSpecialVAT = decimal.Zero;
			} else {
				note.AmountSpecialVAT1 = Convert.ValueToRoundDecimal(note.AmountSpecialVAT1);
				note.AmountSpecialVAT2 = Convert.ValueToRoundDecimal(note.AmountSpecialVAT2);
				note.AmountSpecialVAT3 = Convert.ValueToRoundDecimal(note.AmountSpecialVAT3);
				note.AmountSpecialVAT4 = Convert.ValueToRoundDecimal(note.AmountSpecialVAT4);
				note.AmountSpecialVAT5 = Convert.ValueToRoundDecimal(note.AmountSpecialVAT5);
				note.AmountSpecialVAT6 = Convert.ValueToRoundDecimal(note.AmountSpecialVAT6);
				note.TransportAmountSpecialVAT = Convert.ValueToRoundDecimal(note.TransportAmountSpecialVAT);
				note.Others1AmountSpecialVAT = Convert.ValueToRoundDecimal(note.Others1AmountSpecialVAT);
				note.Others2AmountSpecialVAT = Convert.ValueToRoundDecimal(note.Others2AmountSpecialVAT);
				if (!String.IsNullOrWhiteSpace(note.CurrencyCode)) {
					note.CurrencyAmountSpecialVAT1 = Convert.ValueToRoundDecimal(note.CurrencyAmountSpecialVAT1);
					note.CurrencyAmountSpecialVAT2 = Convert.ValueToRoundDecimal(note.CurrencyAmountSpecialVAT2);
					note.CurrencyAmountSpecialVAT3 = Convert.ValueToRoundDecimal(note.CurrencyAmountSpecialVAT3);
					note.CurrencyAmountSpecialVAT4 = Convert.ValueToRoundDecimal(note.CurrencyAmountSpecialVAT4);
					note.CurrencyAmountSpecialVAT5 = Convert.ValueToRoundDecimal(note.CurrencyAmountSpecialVAT5);
					note.CurrencyAmountSpecialVAT6 = Convert.ValueToRoundDecimal(note.CurrencyAmountSpecialVAT6);
					note.CurrencyTransportAmountSpecialVAT = Convert.ValueToRoundDecimal(note.CurrencyTransportAmountSpecialVAT);
					note.CurrencyOthers1AmountSpecialVAT = Convert.ValueToRoundDecimal(note.CurrencyOthers1AmountSpecialVAT);
					note.CurrencyOthers2AmountSpecialVAT = Convert.ValueToRoundDecimal(note.CurrencyOthers2AmountSpecialVAT);
				}
			}
		}

		/// <summary>
		/// Ordena todos los impuestos de la cabecera de menor a mayor tasa
		/// </summary>
		/// <param name="note"></param>
		private static void OrderPercentVAT(NoteInternal note) {
			// Si el CodeVAT no existe, lo reseteamos todos
			if (String.IsNullOrWhiteSpace(note.CodeVAT1)) {
				// Slots with a blank code are normalised to a null code and zero rates before
				// sorting, so the comparisons below read them as rate 0; their amounts are not
				// touched.
				note.CodeVAT1 = null;
				note.PercentVAT1 = decimal.Zero;
				note.PercentSpecialVAT1 = decimal.Zero;
			}
			if (String.IsNullOrWhiteSpace(note.CodeVAT2)) {
				note.CodeVAT2 = null;
				note.PercentVAT2 = decimal.Zero;
				note.PercentSpecialVAT2 = decimal.Zero;
			}
			if (String.IsNullOrWhiteSpace(note.CodeVAT3)) {
				note.CodeVAT3 = null;
				note.PercentVAT3 = decimal.Zero;
				note.PercentSpecialVAT3 = decimal.Zero;
			}
			if (String.IsNullOrWhiteSpace(note.CodeVAT4)) {
				note.CodeVAT4 = null;
				note.PercentVAT4 = decimal.Zero;
				note.PercentSpecialVAT4 = decimal.Zero;
			}
			if (String.IsNullOrWhiteSpace(note.CodeVAT5)) {
				note.CodeVAT5 = null;
				note.PercentVAT5 = decimal.Zero;
				note.PercentSpecialVAT5 = decimal.Zero;
			}
			if (String.IsNullOrWhiteSpace(note.CodeVAT6)) {
				note.CodeVAT6 = null;
				note.PercentVAT6 = decimal.Zero;
				note.PercentSpecialVAT6 = decimal.Zero;
			}
			// Bubble sort of the six slots by PercentVAT, ascending, repeating passes until one
			// makes no swap. A pair is compared only when the higher slot has a code. Each swap
			// moves code, both rates, VAT, special VAT, gross and currency gross and VAT together,
			// so rates 21, 10 and 4 end as 4, 10 and 21.
			bool sorted;
			do {
				sorted = true;
				if (!String.IsNullOrWhiteSpace(note.CodeVAT2) && note.PercentVAT1 > note.PercentVAT2) {
					string code = note.CodeVAT2;
					decimal percentVAT = note.PercentVAT2;
					decimal percentSpecialVAT = note.PercentSpecialVAT2;
					decimal amountVAT = note.AmountVAT2;
					decimal specialAmount = note.AmountSpecialVAT2;
					decimal amountGross = note.AmountGross2;
					decimal currencyAmountGross = note.CurrencyAmountGross2;
					decimal currencyAmountVAT = note.CurrencyAmountVAT2;
					note.CodeVAT2 = note.CodeVAT1;
					note.PercentVAT2 = note.PercentVAT1;
					note.PercentSpecialVAT2 = note.PercentSpecialVAT1;
					note.AmountVAT2 = note.AmountVAT1;
					note.AmountSpecialVAT2 = note.AmountSpecialVAT1;
					note.AmountGross2 = note.AmountGross1;
					note.CurrencyAmountGross2 = note.CurrencyAmountGross1;
					note.CurrencyAmountVAT2 = note.CurrencyAmountVAT1;
					note.CodeVAT1 = code;
					note.PercentVAT1 = percentVAT;
					note.PercentSpecialVAT1 = percentSpecialVAT;
					note.AmountVAT1 = amountVAT;
					note.AmountSpecialVAT1 = specialAmount;
					note.AmountGross1 = amountGross;
					note.CurrencyAmountGross1 = currencyAmountGross;
					note.CurrencyAmountVAT1 = currencyAmountVAT;
					sorted = false;
				}
				if (!String.IsNullOrWhiteSpace(note.CodeVAT3) && note.PercentVAT2 > note.PercentVAT3) {
					string code = note.CodeVAT2;
					decimal percentVAT = note.PercentVAT2;
					decimal percentSpecialVAT = note.PercentSpecialVAT2;
					decimal amountVAT = note.AmountVAT2;
					decimal specialAmount = note.AmountSpecialVAT2;
					decimal amountGross = note.AmountGross2;
					decimal currencyAmountGross = note.CurrencyAmountGross2;
					decimal currencyAmountVAT = note.CurrencyAmountVAT2;
					note.CodeVAT2 = note.CodeVAT3;
					note.PercentVAT2 = note.PercentVAT3;
					note.PercentSpecialVAT2 = note.PercentSpecialVAT3;
					note.AmountVAT2 = note.AmountVAT3;
					note.AmountSpecialVAT2 = note.AmountSpecialVAT3;
					note.AmountGross2 = note.AmountGross3;
					note.CurrencyAmountGross2 = note.CurrencyAmountGross3;
					note.CurrencyAmountVAT2 = note.CurrencyAmountVAT3;
					note.CodeVAT3 = code;
					note.PercentVAT3 = percentVAT;
					note.PercentSpecialVAT3 = percentSpecialVAT;
					note.AmountVAT3 = amountVAT;
					note.AmountSpecialVAT3 = specialAmount;
					note.AmountGross3 = amountGross;
					note.CurrencyAmountGross3 = currencyAmountGross;
					note.CurrencyAmountVAT3 = currencyAmountVAT;
					sorted = false;
				}
				if (!String.IsNullOrWhiteSpace(note.CodeVAT4) && note.PercentVAT3 > note.PercentVAT4) {
					string code = note.CodeVAT3;
					decimal percentVAT = note.PercentVAT3;
					decimal percentSpecialVAT = note.PercentSpecialVAT3;
					decimal amountVAT = note.AmountVAT3;
					decimal specialAmount = note.AmountSpecialVAT3;
					decimal amountGross = note.AmountGross3;
					decimal currencyAmountGross = note.CurrencyAmountGross3;
					decimal currencyAmountVAT = note.CurrencyAmountVAT3;
					note.CodeVAT3 = note.CodeVAT4;
					note.PercentVAT3 = note.PercentVAT4;
					note.PercentSpecialVAT3 = note.PercentSpecialVAT4;
					note.AmountVAT3 = note.AmountVAT4;
					note.AmountSpecialVAT3 = note.AmountSpecialVAT4;
					note.AmountGross3 = note.AmountGross4;
					note.CurrencyAmountGross3 = note.CurrencyAmountGross4;
					note.CurrencyAmountVAT3 = note.CurrencyAmountVAT4;
					note.CodeVAT4 = code;
					note.PercentVAT4 = percentVAT;
					note.PercentSpecialVAT4 = percentSpecialVAT;
					note.AmountVAT4 = amountVAT;
					note.AmountSpecialVAT4 = specialAmount;
					note.AmountGross4 = amountGross;
					note.CurrencyAmountGross4 = currencyAmountGross;
					note.CurrencyAmountVAT4 = currencyAmountVAT;
					sorted = false;
				}
				if (!String.IsNullOrWhiteSpace(note.CodeVAT5) && note.PercentVAT4 > note.PercentVAT5) {
					string code = note.CodeVAT4;
					decimal percentVAT = note.PercentVAT4;
					decimal percentSpecialVAT = note.PercentSpecialVAT4;
					decimal amountVAT = note.AmountVAT4;
					decimal specialAmount = note.AmountSpecialVAT4;
					decimal amountGross = note.AmountGross4;
					decimal currencyAmountGross = note.CurrencyAmountGross4;
					decimal currencyAmountVAT = note.CurrencyAmountVAT4;
					note.CodeVAT4 = note.CodeVAT5;
					note.PercentVAT4 = note.PercentVAT5;
					note.PercentSpecialVAT4 = note.PercentSpecialVAT5;
					note.AmountVAT4 = note.AmountVAT5;
					note.AmountSpecialVAT4 = note.AmountSpecialVAT5;
					note.AmountGross4 = note.AmountGross5;
					note.CurrencyAmountGross4 = note.CurrencyAmountGross5;
					note.CurrencyAmountVAT4 = note.CurrencyAmountVAT5;
					note.CodeVAT5 = code;
					note.PercentVAT5 = percentVAT;
					note.PercentSpecialVAT5 = percentSpecialVAT;
					note.AmountVAT5 = amountVAT;
					note.AmountSpecialVAT5 = specialAmount;
					note.AmountGross5 = amountGross;
					note.CurrencyAmountGross5 = currencyAmountGross;
					note.CurrencyAmountVAT5 = currencyAmountVAT;
					sorted = false;
				}
				if (!String.IsNullOrWhiteSpace(note.CodeVAT6) && note.PercentVAT5 > note.PercentVAT6) {
					string code = note.CodeVAT5;
					decimal percentVAT = note.PercentVAT5;
					decimal percentSpecialVAT = note.PercentSpecialVAT5;
					decimal amountVAT = note.AmountVAT5;
					decimal specialAmount = note.AmountSpecialVAT5;
					decimal amountGross = note.AmountGross5;
					decimal currencyAmountGross = note.CurrencyAmountGross5;
					decimal currencyAmountVAT = note.CurrencyAmountVAT5;
					note.CodeVAT5 = note.CodeVAT6;
					note.PercentVAT5 = note.PercentVAT6;
					note.PercentSpecialVAT5 = note.PercentSpecialVAT6;
					note.AmountVAT5 = note.AmountVAT6;
					note.AmountSpecialVAT5 = note.AmountSpecialVAT6;
					note.AmountGross5 = note.AmountGross6;
					note.CurrencyAmountGross5 = note.CurrencyAmountGross6;
					note.CurrencyAmountVAT5 = note.CurrencyAmountVAT6;
					note.CodeVAT6 = code;
					note.PercentVAT6 = percentVAT;
					note.PercentSpecialVAT6 = percentSpecialVAT;
					note.AmountVAT6 = amountVAT;
					note.AmountSpecialVAT6 = specialAmount;
					note.AmountGross6 = amountGross;
					note.CurrencyAmountGross6 = currencyAmountGross;
					note.CurrencyAmountVAT6 = currencyAmountVAT;
					sorted = false;
				}
			} while (!sorted);
		}

		/// <summary>
		/// Acumula todos los totales generados por la propia linea
		/// </summary>
		/// <param name="line"></param>
		private static void AccumulateLine(NoteInternal note, LineInternal line) {
			try {
				// nVAT is the slot (1 to 6) the line's amounts go to; it stays 0 only when all six
				// slots hold other combinations, which the switch turns into a handled exception.
				// Intra-community notes and lines without a VAT code go to slot 1 without claiming
				// its code.
				int nVAT = 0;
				// Only purchase/sale notes, or certifications with a last certification amount,
				// spread lines over VAT slots; the rest go to slot 1. A line matches a slot only
				// when code (case-insensitive), rate and special rate all agree. Otherwise it
				// takes the first empty slot; a seventh distinct rate throws.
				if ((note.Type.IsPurchaseOrSale() || (note.Type == NoteType.PresupuestoCliente && line.AmountLastCertification != decimal.Zero)) && line.CodeVAT != null) {
					// setea el IVA numero 1 y si el IVA de las siguientes líneas es el mismo acumula,
					// si es diferente pasa a el IVA numero 2
					if (note.TaxTreatmentType != TaxTreatmentType.IntraCommunityOperations) {
						// The first line fills slot 1 with its code and rates. Example: lines at
						// 21%, 10% and 21% fill slots 1 and 2, and the third line adds into slot
						// 1.
						if (String.IsNullOrWhiteSpace(note.CodeVAT1)) {
							note.CodeVAT1 = line.CodeVAT;
							note.PercentVAT1 = Convert.ValueToDecimal(line.PercentVAT);
							note.PercentSpecialVAT1 = line.PercentSpecialVAT;
							nVAT = 1;
						} else if (note.CodeVAT1.Equals(line.CodeVAT, StringComparison.OrdinalIgnoreCase) && Convert.ValueToDecimal(note.PercentVAT1) == Convert.ValueToDecimal(line.PercentVAT) && Convert.ValueToDecimal(note.PercentSpecialVAT1) == Convert.ValueToDecimal(line.PercentSpecialVAT))
							nVAT = 1;
						if (nVAT == 0) {
							if (String.IsNullOrWhiteSpace(note.CodeVAT2)) {
								note.CodeVAT2 = line.CodeVAT;
								note.PercentVAT2 = Convert.ValueToDecimal(line.PercentVAT);
								note.PercentSpecialVAT2 = line.PercentSpecialVAT;
								nVAT = 2;
							} else if (note.CodeVAT2.Equals(line.CodeVAT, StringComparison.OrdinalIgnoreCase) && Convert.ValueToDecimal(note.PercentVAT2) == Convert.ValueToDecimal(line.PercentVAT) && Convert.ValueToDecimal(note.PercentSpecialVAT2) == Convert.ValueToDecimal(line.PercentSpecialVAT))
								nVAT = 2;
						}
						if (nVAT == 0) {
							if (String.IsNullOrWhiteSpace(note.CodeVAT3)) {
								note.CodeVAT3 = line.CodeVAT;
								note.PercentVAT3 = Convert.ValueToDecimal(line.PercentVAT);
								note.PercentSpecialVAT3 = line.PercentSpecialVAT;
								nVAT = 3;
							} else if (note.CodeVAT3.Equals(line.CodeVAT, StringComparison.OrdinalIgnoreCase) && Convert.ValueToDecimal(note.PercentVAT3) == Convert.ValueToDecimal(line.PercentVAT) && Convert.ValueToDecimal(note.PercentSpecialVAT3) == Convert.ValueToDecimal(line.PercentSpecialVAT))
								nVAT = 3;
						}
						if (nVAT == 0) {
							if (String.IsNullOrWhiteSpace(note.CodeVAT4)) {
								note.CodeVAT4 = line.CodeVAT;
								note.PercentVAT4 = Convert.ValueToDecimal(line.PercentVAT);
								note.PercentSpecialVAT4 = line.PercentSpecialVAT;
								nVAT = 4;
							} else if (note.CodeVAT4.Equals(line.CodeVAT, StringComparison.OrdinalIgnoreCase) && Convert.ValueToDecimal(note.PercentVAT4) == Convert.ValueToDecimal(line.PercentVAT) && Convert.ValueToDecimal(note.PercentSpecialVAT4) == Convert.ValueToDecimal(line.PercentSpecialVAT))
								nVAT = 4;
						}
						if (nVAT == 0) {
							if (String.IsNullOrWhiteSpace(note.CodeVAT5)) {
								note.CodeVAT5 = line.CodeVAT;
								note.PercentVAT5 = Convert.ValueToDecimal(line.PercentVAT);
								note.PercentSpecialVAT5 = line.PercentSpecialVAT;
								nVAT = 5;
							} else if (note.CodeVAT5.Equals(line.CodeVAT, StringComparison.OrdinalIgnoreCase) && Convert.ValueToDecimal(note.PercentVAT5) == Convert.ValueToDecimal(line.PercentVAT) && Convert.ValueToDecimal(note.PercentSpecialVAT5) == Convert.ValueToDecimal(line.PercentSpecialVAT))
								nVAT = 5;
						}
						if (nVAT == 0) {
							if (String.IsNullOrWhiteSpace(note.CodeVAT6)) {
								note.CodeVAT6 = line.CodeVAT;
								note.PercentVAT6 = Convert.ValueToDecimal(line.PercentVAT);
								note.PercentSpecialVAT6 = line.PercentSpecialVAT;
								nVAT = 6;
							} else if (note.CodeVAT6.Equals(line.CodeVAT, StringComparison.OrdinalIgnoreCase) && Convert.ValueToDecimal(note.PercentVAT6) == Convert.ValueToDecimal(line.PercentVAT) && Convert.ValueToDecimal(note.PercentSpecialVAT6) == Convert.ValueToDecimal(line.PercentSpecialVAT))
								nVAT = 6;
						}
					} else nVAT = 1;
				} else nVAT = 1;
				// Acumulamos los impuestos para pasarlos a la cabecera del documento
				switch (nVAT) {
					// Only net amount and VAT, local and currency, are accumulated per slot;
					// header special VAT is computed later from the bases and rates.
					case 1:
						note.AmountGross1 += line.AmountLine;
						note.CurrencyAmountGross1 += line.AmountLineCurrency;
						note.AmountVAT1 += line.AmountVAT;
						note.CurrencyAmountVAT1 += line.AmountVATCurrency;
						break;
					case 2:
						note.AmountGross2 += line.AmountLine;
						note.CurrencyAmountGross2 += line.AmountLineCurrency;
						note.AmountVAT2 += line.AmountVAT;
						note.CurrencyAmountVAT2 += line.AmountVATCurrency;
						break;
					case 3:
						note.AmountGross3 += line.AmountLine;
						note.CurrencyAmountGross3 += line.AmountLineCurrency;
						note.AmountVAT3 += line.AmountVAT;
						note.CurrencyAmountVAT3 += line.AmountVATCurrency;
						break;
					case 4:
						note.AmountGross4 += line.AmountLine;
						note.CurrencyAmountGross4 += line.AmountLineCurrency;
						note.AmountVAT4 += line.AmountVAT;
						note.CurrencyAmountVAT4 += line.AmountVATCurrency;
						break;
					case 5:
						note.AmountGross5 += line.AmountLine;
						note.CurrencyAmountGross5 += line.AmountLineCurrency;
						note.AmountVAT5 += line.AmountVAT;
						note.CurrencyAmountVAT5 += line.AmountVATCurrency;
						break;
					case 6:
						note.AmountGross6 += line.AmountLine;
						note.CurrencyAmountGross6 += line.AmountLineCurrency;
						note.AmountVAT6 += line.AmountVAT;
						note.CurrencyAmountVAT6 += line.AmountVATCurrency;
						break;
					default:
						throw new Exceptions.HandledException(Properties.Resources.Note_MoreVATAllowed);
				}
				// Packages, weight and volume add only positive line values and only under the
				// note's per-line flags that RestartTotals also checks.
				if (note.BultosXLinea && line.Packages > 0) note.Bultos += line.Packages;
				if (note.PesoXLinea && line.Weight > decimal.Zero) note.Weight += line.Weight;
				if (note.PesoXLinea && line.WeightGross > decimal.Zero) note.WeightGross += line.WeightGross;
				if (note.VolumenXLinea && line.Volume > decimal.Zero) note.Volume += line.Volume;
			} catch (Exception ex) {
				throw ex;
			}
		}

		/// <summary>
		/// Función que al terminar de hacer todos los cálculos de la variable muLinea, vuelca todos los datos en la colección colLineas. De esta forma todo quedaría finalizado y validado
		/// </summary>
		private static void CalculateLine(NoteInternal note, LineInternal line) {
			// Steps run in this order because each reads what the earlier ones set: flags
			// reviewed, direction chosen, cost breakdown built, currency price converted, values
			// rounded, transfer cost applied, tax set, Price and RetailPrice derived from each
			// other, margin, cascade discount, unit price and tax percentage, amounts and VAT,
			// certification share, currency values.
			int d1 = 1;
			int d100 = 100;
			int roundDecimals = 2;

			// Non-product lines are returned unchanged.
			if (!line.Type.IsProduct()) return;
			try {
				// ReviewChangedField runs first because it clears conflicting flags that every
				// IsChangedField test below relies on.
				ReviewChangedField(note, line);
				bool priceIncludedVAT = CalculatePriceIncludedVAT(note, line);
				// For EscandalloCliente costQuotation is the full unit cost and the call may
				// already set Price from the margin; other note types get 0.
				decimal costQuotation = CalculateCostQuotation(note, line);

				// Si se ha modificado el precio en moneda extranjera, o si el precio esta en blanco y el de moneda extranjera esta relleno,
				// calculo el precio a partir de moneda extranjera
				if (IsChangedField(line, ChangeFieldLine.PrecioMoneda) || (line.Price == null && line.PriceCurrency != decimal.Zero))
					line.Price = CalculateAmount(line.PriceCurrency, note.CurrencyExchange, note.DecimalsPrice, note.ParameterCurrency);
				// Quantity, tax and prices are rounded to the note's precisions before use, while
				// RetailPrice is always kept at 2 decimals (roundDecimals).
				line.Quantity = Convert.ValueToRoundDecimal(line.Quantity, note.DecimalsQuantity);
				line.PriceTax = Convert.ValueToRoundDecimal(line.PriceTax, note.DecimalsAmount);
				if (line.Price != null)
					line.Price = Convert.ValueToRoundDecimal(line.Price, note.DecimalsPrice);
				if (line.RetailPrice != null)
					line.RetailPrice = Convert.ValueToRoundDecimal(line.RetailPrice, roundDecimals);

				// En transferencias de almacén el precio pasa a ser el coste 
				// y no se permite tocar el precio IVA incluido ni la moneda extranjera
				if (note.Type.IsTransferStorage()) {
					// Transfers value the line at cost, CosteParametrizado × PhysicalUnitRatio,
					// and drop the Precio and PVP flags so neither is treated as entered later.
					line.Price = Convert.ValueToRoundDecimal(line.CosteParametrizado * line.PhysicalUnitRatio, note.DecimalsPrice);
					line.RetailPrice = default(decimal);
					SetChangedFieldInternal(line, ChangeFieldLine.Precio, false);
					SetChangedFieldInternal(line, ChangeFieldLine.PVP, false);
				}

				// CalculatePriceTax may replace PriceTax, which both price directions below use.
				CalculatePriceTax(note, line);
				// VAT-inclusive lines derive Price from RetailPrice at no fewer than 3 decimals
				// (DecimalsIncludedVAT). Normal treatment removes VAT and then PriceTax:
				// RetailPrice 121 at 21% with no tax gives 100. Export and intra-community only
				// subtract PriceTax.
				if (priceIncludedVAT) {
					short decimalsIncludedVAT = DecimalsIncludedVAT(note.DecimalsPrice);
					// With no retail price entered (zero and PVP not flagged) Price is kept and
					// only rounded.
					if (line.RetailPrice != decimal.Zero || IsChangedField(line, ChangeFieldLine.PVP)) {
						if (note.TaxTreatmentType == TaxTreatmentType.Export || note.TaxTreatmentType == TaxTreatmentType.IntraCommunityOperations)
							line.Price = line.RetailPrice - line.PriceTax;
						else line.Price = Convert.ValueToRoundDecimal(line.RetailPrice / (d1 + line.PercentVAT / d100) - line.PriceTax, decimalsIncludedVAT);
					}
					line.Price = Convert.ValueToRoundDecimal(line.Price, decimalsIncludedVAT);
				} else {
					// With SpecialVAT on and no Price yet, Price is first taken from RetailPrice;
					// CalculatePriceIncludedVAT switches PricesIncludedVAT off on such notes, so
					// they always come through this branch.
					if (line.Price == null && Convert.ValueToBoolean(note.SpecialVAT))
						line.Price = Convert.ValueToDecimal(line.RetailPrice / (d1 + line.PercentVAT / d100) - line.PriceTax);
					// The other direction: RetailPrice is (Price + PriceTax) × (1 + VAT/100) at 2
					// decimals, or Price + PriceTax for export and intra-community. Example: Price
					// 100, no tax, 21% gives 121.
					if (line.Price != decimal.Zero || IsChangedField(line, ChangeFieldLine.Precio)) {
						if (note.TaxTreatmentType == TaxTreatmentType.Export || note.TaxTreatmentType == TaxTreatmentType.IntraCommunityOperations)
							line.RetailPrice = Convert.ValueToRoundDecimal(line.Price + line.PriceTax, roundDecimals);
						else line.RetailPrice = Convert.ValueToRoundDecimal((line.Price + line.PriceTax) * (d1 + line.PercentVAT / d100), roundDecimals);
					}
					line.RetailPrice = Convert.ValueToRoundDecimal(line.RetailPrice, roundDecimals);
				}
				// Unless the user entered the margin, it is recomputed on price: Price 125 with
				// cost 100 gives 20%; a zero price gives no margin.
				if (note.Type == NoteType.EscandalloCliente && !IsChangedField(line, ChangeFieldLine.PorcentajeMargenBeneficio)) {
					if (line.Price == decimal.Zero) {
						line.PercentMarginProfit = null;
					} else {
						line.PercentMarginProfit = Convert.ValueToRoundDecimal((line.Price - costQuotation) * d100 / line.Price, 2);
					}
				}

				// Si existe cascasde discount lo pasa a porc discount
				if (!String.IsNullOrWhiteSpace(line.CascadeDiscount)) {
					// A cascade string overrides PercentDiscount, measured against RetailPrice for
					// VAT-inclusive lines and against Price otherwise.
					if (priceIncludedVAT) line.PercentDiscount = CalculateCascadeDiscount(line.CascadeDiscount, line.RetailPrice);
					else line.PercentDiscount = CalculateCascadeDiscount(line.CascadeDiscount, line.Price);
				}
				
                // PrecioUnitario starts as the discounted price without tax so the tax share can
                // be measured against it before PriceTax is added.
                line.PrecioUnitario = Convert.ValueToDecimal(line.Price) * (1 - Convert.ValueToDecimal(line.PercentDiscount) / 100);
				// Unless the user entered PercentTax, it is PriceTax as a share of the discounted
				// price: 2 on 45 gives about 4.44%; a zero price gives null.
				if (!IsChangedField(line, ChangeFieldLine.PorcentajeIva)) {
					if (line.PrecioUnitario != decimal.Zero) line.PercentTax = (line.PriceTax * d100) / line.PrecioUnitario; else line.PercentTax = null;
				}
				line.PrecioUnitario += Convert.ValueToDecimal(line.PriceTax);

				// Calculamos los importes
				line.AmountSpecialVAT = decimal.Zero;
				// Export and intra-community lines are priced net: AmountLine is unit price ×
				// quantity × FactorCalculo and VAT is zero.
				if (note.TaxTreatmentType == TaxTreatmentType.Export || note.TaxTreatmentType == TaxTreatmentType.IntraCommunityOperations) {
					line.AmountLine = Convert.ValueToRoundDecimal(line.PrecioUnitario * line.Quantity * line.FactorCalculo, note.DecimalsAmount);
					line.AmountVAT = decimal.Zero;
				} else {
					// VAT-inclusive: fullAmount is the discounted retail price at 2 decimals. At
					// 0% VAT it becomes the unit price; otherwise VAT is removed and VAT is the
					// remainder of the inclusive total, so both add up to it. Example: 12.10 at
					// 21%, quantity 3 gives unit 10.000, AmountLine 30.00 and VAT 6.30.
					if (priceIncludedVAT) {
						decimal fullAmount = Convert.ValueToRoundDecimal(line.RetailPrice * (decimal.One - Convert.ValueToDecimal(line.PercentDiscount) / 100), roundDecimals);
						if (line.PercentVAT == decimal.Zero) {
							line.AmountVAT = decimal.Zero;
							line.PrecioUnitario = fullAmount;
							line.AmountLine = Convert.ValueToRoundDecimal(line.PrecioUnitario * line.Quantity * line.FactorCalculo, note.DecimalsAmount);
						} else {
							short decimalsIncludedVAT = DecimalsIncludedVAT(note.DecimalsPrice);
							line.PrecioUnitario = Convert.ValueToRoundDecimal(fullAmount / (d1 + line.PercentVAT / d100), decimalsIncludedVAT);
							// Para los apuntes sin iva hay que comprobar que el precio - descuento * cantidad no de decimales que nosotros no guardamos
							line.AmountLine = Convert.ValueToRoundDecimal(line.PrecioUnitario * line.Quantity * line.FactorCalculo, note.DecimalsAmount);
							line.AmountVAT = Convert.ValueToRoundDecimal(fullAmount * line.Quantity * line.FactorCalculo - line.AmountLine, note.DecimalsAmount);
						}
					} else {
						// Net prices: VAT is a share of the rounded AmountLine; unit 45 and
						// quantity 2 give 90.00 and, at 21%, 18.90. Only this branch computes
						// special VAT, which otherwise stays at the zero set above.
						line.AmountLine = Convert.ValueToRoundDecimal(line.PrecioUnitario * line.Quantity * line.FactorCalculo, note.DecimalsAmount);
						line.AmountVAT = Convert.ValueToRoundDecimal(line.AmountLine * line.PercentVAT / d100, note.DecimalsAmount);
						line.AmountVATCurrency = CalculateAmountCurrency(line.AmountVAT, note.CurrencyExchange, roundDecimals, note.ParameterCurrency);
						if (Convert.ValueToBoolean(note.SpecialVAT)) line.AmountSpecialVAT = Convert.ValueToRoundDecimal(line.AmountLine * line.PercentSpecialVAT / 100, note.DecimalsAmount);
					}
				}
				// Quantity 0
				if (line.Quantity == decimal.Zero) line.PrecioUnitario = decimal.Zero;
				if (note.Type == NoteType.PresupuestoCliente) {
					// Certifications only count the certified share. Example: 1000 at 25% gives an
					// amount of 250.
					line.AmountLine = Convert.ValueToRoundDecimal(line.AmountLine * (line.PercentCertified / d100), note.DecimalsAmount);
					line.AmountVAT = Convert.ValueToRoundDecimal(line.AmountVAT * (line.PercentCertified / d100), note.DecimalsAmount);
					// QuantityDelivered is derived from the percentage when a percentage exists
					// but no delivered quantity does, or when the certified units flag is set.
					// Example: quantity 8 at 25% gives 2.
					if (line.PercentCertified != decimal.Zero && line.QuantityDelivered == decimal.Zero || IsChangedField(line, ChangeFieldLine.UnidadesCertificadas)) line.QuantityDelivered = Convert.ValueToRoundDecimal(line.Quantity * (line.PercentCertified / d100), note.DecimalsQuantity);
				}

				// Currency prices are converted from the local ones unless the user entered them
				// in currency; without a currency code all three currency fields are zeroed.
				if (!String.IsNullOrWhiteSpace(note.CurrencyCode)) {
					if (!IsChangedField(line, ChangeFieldLine.PrecioMoneda))
						line.PriceCurrency = CalculateAmountCurrency(line.Price, note.CurrencyExchange, note.DecimalsCurrencyForeign, note.ParameterCurrency);
					if (!IsChangedField(line, ChangeFieldLine.PrecioIVAMoneda))
						line.PriceTaxCurrency = CalculateAmountCurrency(line.PriceTax, note.CurrencyExchange, note.DecimalsCurrencyForeign, note.ParameterCurrency);
					// VAT-inclusive lines convert the local AmountLine; the others rebuild it from
					// the currency prices with the same discount, factor and, for certifications,
					// percentage as the local amount.
					if (priceIncludedVAT) line.AmountLineCurrency = CalculateAmountCurrency(line.AmountLine, note.CurrencyExchange, note.DecimalsCurrencyForeign, note.ParameterCurrency);
					else {
						decimal basePriceCurrency = line.PriceCurrency * (decimal.One - Convert.ValueToDecimal(line.PercentDiscount) / 100);
						basePriceCurrency += line.PriceTaxCurrency;
						if (note.Type == NoteType.PresupuestoCliente)
							line.AmountLineCurrency = Convert.ValueToRoundDecimal(basePriceCurrency * line.Quantity * line.FactorCalculo * (line.PercentCertified / d100), note.DecimalsCurrencyForeign);
						else line.AmountLineCurrency = Convert.ValueToRoundDecimal(basePriceCurrency * line.Quantity * line.FactorCalculo, note.DecimalsCurrencyForeign);
					}
				} else {
					line.PriceCurrency = decimal.Zero;
					line.PriceTaxCurrency = decimal.Zero;
					line.AmountLineCurrency = decimal.Zero;
				}
			} catch (Exception ex) {
				throw ex;
			}
		}

		/// <summary>
		/// Calcula el precio con impuesto incluido de la línea
		/// </summary>
		private static void CalculatePriceTax(NoteInternal note, LineInternal line) {
			// A currency tax flag makes PriceTax the conversion of PriceTaxCurrency and clears the
			// percentage flag; otherwise a percentage flag makes PriceTax Price × PercentTax /
			// 100, so 4% of 50 gives 2. With neither flag PriceTax is kept.
			int d100 = 100;
			if (IsChangedField(line, ChangeFieldLine.PrecioIVAMoneda)) {
				line.PriceTax = CalculateAmount(line.PriceTaxCurrency, note.CurrencyExchange, note.DecimalsAmount, note.ParameterCurrency);
				SetChangedField(line, ChangeFieldLine.PorcentajeIva, false);
			} else if (IsChangedField(line, ChangeFieldLine.PorcentajeIva)) {
				line.PriceTax = Convert.ValueToRoundDecimal(line.Price * (line.PercentTax / d100), note.DecimalsAmount);
			}
		}

		/// <summary>
		/// Para los cálculos internos de precios utilizar decimales superiores
		/// </summary>
		/// <param name="DecimalsAmount"></param>
		/// <returns></returns>
		public static short DecimalsIncludedVAT(short DecimalsAmount) {
			// Never fewer than 3 decimals: 2 gives 3 and 4 stays 4.
			if (DecimalsAmount < 3) DecimalsAmount = 3;
			return DecimalsAmount;
		}

		/// <summary>
		/// Indica si el campo informad de una linea esta marcado como modificado por el usuario
		/// </summary>
		/// <param name="line">Linea de la nota</param>
		/// <param name="fieldName">Campo a comprobar</param>
		/// <returns>Si es o no valido para redondear, si el campo ha sido modificado.</returns>
		public static bool IsChangedField(LineInternal line, ChangeFieldLine fieldName) {
			// Reads the flag from the line's ModifiedFields string.
			return IsChangedField(line.ModifiedFields, fieldName);
		}

		/// <summary>
		/// Accepts any object so raw DataRow values can be tested, as DataSetToLines does. An empty
		/// string gives false, and a string shorter than 50 is padded with '0' so unset positions
		/// read as not changed.
		/// </summary>
		public static bool IsChangedField(object changedFields, ChangeFieldLine fieldName) {
			string strFields = Convert.ValueToString(changedFields);
			if (strFields.Length == 0) return false;
			int fieldPos = Lines.IndexChangedField(fieldName);
			// Position 0 means the field has no slot in the flag string.
			if (fieldPos == 0) return false;
			if (String.IsNullOrWhiteSpace(strFields) || strFields.Trim().Length < 50)
				strFields = Convert.ValueToString(strFields).Trim().PadRight(50, System.Convert.ToChar("0"));
			return strFields.Substring(fieldPos - 1, 1) == "1";
		}

		/// <summary>
		/// Limpia los datos de campos modificados de la línea
		/// </summary>
		/// <param name="line">Linea a limpiar</param>
		public static void CleanChangedField(LineInternal line) {
			// Fifty '0' characters, the width IsChangedField pads shorter strings to.
			line.ModifiedFields = new string('0', 50);
		}

		/// <summary>
		/// Setea como modificado o no modificado los campos de la línea
		/// </summary>
		/// <param name="line">Linea a limpiar</param>
		/// <param name="fieldName">Campo a marcar como modificado</param>
		/// <param name="changed">TRUE si se marca como modificado FALSE si se desmarca</param>
		public static void SetChangedField(LineInternal line, ChangeFieldLine fieldName, bool changed = true) {
			// Marking a field as changed also clears the flag of the paired field it takes over
			// from: setting Precio clears PVP, PrecioMoneda and the margin, so the next
			// CalculateLine derives those from Price. Unmarking (changed false) touches only the
			// given flag.
			SetChangedFieldInternal(line, fieldName, changed);
			if (changed) {
				switch (fieldName) {
					case ChangeFieldLine.PorcentajeMargenBeneficio:
						SetChangedFieldInternal(line, ChangeFieldLine.Precio, false);
						break;
					case ChangeFieldLine.Precio:
						SetChangedFieldInternal(line, ChangeFieldLine.PVP, false);
						SetChangedFieldInternal(line, ChangeFieldLine.PrecioMoneda, false);
						SetChangedFieldInternal(line, ChangeFieldLine.PorcentajeMargenBeneficio, false);
						break;
					case ChangeFieldLine.PrecioMoneda:
						SetChangedFieldInternal(line, ChangeFieldLine.Precio, false);
						break;
					case ChangeFieldLine.PVP:
						SetChangedFieldInternal(line, ChangeFieldLine.Precio, false);
						break;
					case ChangeFieldLine.PrecioIVA:
						SetChangedFieldInternal(line, ChangeFieldLine.PorcentajeIva, false);
						break;
					case ChangeFieldLine.PrecioIVAMoneda:
						SetChangedFieldInternal(line, ChangeFieldLine.PrecioIVA, false);
						break;
					case ChangeFieldLine.PorcentajeIva:
						SetChangedFieldInternal(line, ChangeFieldLine.PrecioIVA, false);
						break;
					case ChangeFieldLine.ImporteAccesorios:
						SetChangedFieldInternal(line, ChangeFieldLine.PorcentajeAccesorios, false);
						break;
					case ChangeFieldLine.PorcentajeAccesorios:
						SetChangedFieldInternal(line, ChangeFieldLine.ImporteAccesorios, false);
						break;
					case ChangeFieldLine.ImporteAdministracion:
						SetChangedFieldInternal(line, ChangeFieldLine.PorcentajeAdministracion, false);
						break;
					case ChangeFieldLine.PorcentajeAdministracion:
						SetChangedFieldInternal(line, ChangeFieldLine.ImporteAdministracion, false);
						break;
				}
			}
		}

		/// <summary>
		/// Pads the string with '0' up to the field's 1-based position and replaces that single
		/// character; an empty string and position 3 give "001". Positions of 0 or less are
		/// ignored.
		/// </summary>
		private static void SetChangedFieldInternal(LineInternal line, ChangeFieldLine fieldName, bool changed = true) {
			int fieldPos = Lines.IndexChangedField(fieldName);
			if (fieldPos > 0) {
				string strFields = Convert.ValueToString(line.ModifiedFields);
				if (fieldPos > strFields.Length)
					strFields += new string('0', fieldPos - strFields.Length);
				line.ModifiedFields = strFields.Substring(0, fieldPos - 1) + (changed ? "1" : "0") + strFields.Substring(fieldPos);
			}
		}

		/// <summary>
		/// Verifica el estado de las líneas y si hay algún campo ya relleno por el usuario por algún motivo, lo borra.
		/// </summary>
		private static void ReviewChangedField(NoteInternal note, LineInternal line) {
			// Without a currency the currency tax flag is dropped and a currency price flag
			// becomes a local price flag, which also clears PrecioMoneda, PVP and margin; with a
			// currency the PVP flag is dropped.
			if (String.IsNullOrWhiteSpace(note.CurrencyCode)) {
				// Tasas
				SetChangedField(line, ChangeFieldLine.PrecioIVAMoneda, false);
				if (IsChangedField(line, ChangeFieldLine.PrecioMoneda)) SetChangedField(line, ChangeFieldLine.Precio);
				else SetChangedField(line, ChangeFieldLine.PrecioMoneda, false);
			} else { // Moneda Extrajera
				SetChangedField(line, ChangeFieldLine.PVP, false);
			}
			
			// Impuestos
			if (IsChangedField(line, ChangeFieldLine.PrecioIVA) || IsChangedField(line, ChangeFieldLine.PrecioIVAMoneda)) SetChangedField(line, ChangeFieldLine.PorcentajeIva, false);
			// On VAT-inclusive notes an entered PVP wins over an entered price; on net notes the
			// price wins over PVP. In both cases the margin flag is dropped when one of them was
			// entered.
			if (Convert.ValueToBoolean(note.PricesIncludedVAT)) { // PVP Activado
				if (IsChangedField(line, ChangeFieldLine.PVP)) {
					SetChangedField(line, ChangeFieldLine.Precio, false);
					SetChangedField(line, ChangeFieldLine.PorcentajeMargenBeneficio, false);
				} else if (IsChangedField(line, ChangeFieldLine.Precio) || IsChangedField(line, ChangeFieldLine.PrecioMoneda)) SetChangedField(line, ChangeFieldLine.PorcentajeMargenBeneficio, false);
			} else { // PVP Desactivado
				if (IsChangedField(line, ChangeFieldLine.Precio) || IsChangedField(line, ChangeFieldLine.PrecioMoneda)) {
					SetChangedField(line, ChangeFieldLine.PVP, false);
					SetChangedField(line, ChangeFieldLine.PorcentajeMargenBeneficio, false);
				} else if (IsChangedField(line, ChangeFieldLine.PVP)) SetChangedField(line, ChangeFieldLine.PorcentajeMargenBeneficio, false);
			}
			// The flags are then aligned with the direction CalculateLine will use: VAT-inclusive
			// lines drop Precio and PorcentajeIva, the others drop PVP. The call may also switch
			// PricesIncludedVAT off on the note.
			if (CalculatePriceIncludedVAT(note, line)) {
				SetChangedField(line, ChangeFieldLine.Precio, false);
				SetChangedField(line, ChangeFieldLine.PorcentajeIva, false);
			} else {
				SetChangedField(line, ChangeFieldLine.PVP, false);
			}
            
            // In cost breakdowns an entered amount wins over the matching percentage for
            // accessories and administration.
            if (note.Type == NoteType.EscandalloCliente) {
				// Cálculos internos
				if (IsChangedField(line, ChangeFieldLine.ImporteAccesorios))
					SetChangedField(line, ChangeFieldLine.PorcentajeAccesorios, false); // Si modifican el campo de importe, borramos el porcentaje
				if (IsChangedField(line, ChangeFieldLine.ImporteAdministracion))
					SetChangedField(line, ChangeFieldLine.PorcentajeAdministracion, false); // Si modifican el campo de importe, borramos el porcentaje
			}
		}

		/// <summary>
		/// Calcula si el precio ingresado será con o sin IVA
		/// </summary>
		/// <returns>Retorna verdadero si el precio es con impuesto incluido</returns>
		private static bool CalculatePriceIncludedVAT(NoteInternal note, LineInternal line) {
			// A note with a currency code always gives false. On VAT-inclusive notes the line is
			// VAT-inclusive unless Price, or for EscandalloCliente the margin, was entered; on net
			// notes only an entered PVP makes it so. SpecialVAT switches the note's
			// PricesIncludedVAT off as a side effect.
			bool priceIncludedVAT = false;
			if (String.IsNullOrWhiteSpace(note.CurrencyCode)) {
				if (Convert.ValueToBoolean(note.SpecialVAT)) {
					note.PricesIncludedVAT = false;
				}
				if (Convert.ValueToBoolean(note.PricesIncludedVAT)) {// PVP Activado
					priceIncludedVAT = true; // PVP ON
					if (IsChangedField(line, ChangeFieldLine.Precio)) priceIncludedVAT = false; // Precio
					else if (note.Type == NoteType.EscandalloCliente && IsChangedField(line, ChangeFieldLine.PorcentajeMargenBeneficio)) priceIncludedVAT = false;
				} else { // PVP Desactivado
					if (IsChangedField(line, ChangeFieldLine.PVP))
					priceIncludedVAT = true;
				}
				// No retail price means nothing to work back from, so the line falls back to net
				// pricing.
				if (priceIncludedVAT && line.RetailPrice == null) priceIncludedVAT = false;
			}
			return priceIncludedVAT;
		}

		/// <summary>
		/// Calcula el porcentaje de accesorios y el porcentaje de administración que genera el escandallo del cliente.
		/// </summary>
		private static decimal CalculateCostQuotation(NoteInternal note, LineInternal line) {
			// Builds the unit cost of a cost-breakdown line: accessories as a share of material,
			// administration as a share of material, labour and accessories. For each, an entered
			// amount or missing percentage recomputes the percentage; otherwise the percentage
			// recomputes the amount at DecimalsPrice.
			int d100 = 100;
			if (note.Type == NoteType.EscandalloCliente) {
				decimal base0 = Convert.ValueToDecimal(line.PriceMaterial);
				if (IsChangedField(line, ChangeFieldLine.ImporteAccesorios) || line.PercentAccessories == null) {
					if (base0 != decimal.Zero) line.PercentAccessories = (line.PriceAccessories * d100) / base0;
					else line.PercentAccessories = null;
				} else {
					if (line.PercentAccessories is null && base0 != decimal.Zero) line.PercentAccessories = (line.PriceAccessories * d100) / base0;
					else if (line.PercentAccessories != null) line.PriceAccessories = Convert.ValueToRoundDecimal(base0 * (Convert.ValueToDecimal(line.PercentAccessories) / d100), note.DecimalsPrice);
					else line.PriceAccessories = default(decimal);
				}
				// Example: material 60, labour 30 and accessories at 10% (6) give a base of 96 for
				// administration; at 4% that adds 3.84, for a cost of 99.84.
				base0 = Convert.ValueToDecimal(line.PriceMaterial) + Convert.ValueToDecimal(line.PriceLabour) + Convert.ValueToDecimal(line.PriceAccessories);
				if (IsChangedField(line, ChangeFieldLine.ImporteAdministracion) || line.PercentAdministration == null) {
					if (base0 != decimal.Zero) line.PercentAdministration = (line.PriceAdministration * d100) / base0;
					else line.PercentAdministration = null;
				} else {
					if (line.PercentAdministration is null && base0 != decimal.Zero) line.PercentAdministration = (line.PriceAdministration * d100) / base0;
					else if (line.PercentAdministration != null) line.PriceAdministration = Convert.ValueToRoundDecimal(base0 * (Convert.ValueToDecimal(line.PercentAdministration) / d100), note.DecimalsPrice);
					else line.PriceAdministration = default(decimal);
				}
				base0 += Convert.ValueToDecimal(line.PriceAdministration);
				// A non-zero PhysicalUnitRatio scales the cost to the line's unit.
				if (line.PhysicalUnitRatio != decimal.Zero) base0 = base0 * line.PhysicalUnitRatio;
				// Price is set from cost and margin only when the margin was entered or no price
				// exists: cost 99.84 at a 20% margin gives 124.80.
				if (IsChangedField(line, ChangeFieldLine.PorcentajeMargenBeneficio) || line.Price == null) line.Price = Convert.ValueToRoundDecimal(base0 / ((new decimal(100) - Convert.ValueToDecimal(line.PercentMarginProfit)) / 100), note.DecimalsPrice);
				return base0;
			} else return decimal.Zero;
		}

		/// <summary>
		/// Obtiene el importe parametrizado para mostrar por pantalla.
		/// </summary>
		public static decimal CalculateAmount(decimal amountCurrency, decimal exchangeCurrency, int decimalsAmount, string parameterCurrency) {
			// CalculateLine uses this delegate to turn foreign-currency prices into local ones.
			return DocumentsInternal.CalculateAmount(amountCurrency, exchangeCurrency, decimalsAmount, parameterCurrency);
		}

		/// <summary>
		/// Obtiene el importe en moneda extranjera parametrizado para mostrar por pantalla.
		/// </summary>
		public static decimal CalculateAmountCurrency(decimal? amount, decimal exchangeCurrency, int decimalsCurrency, string parameterCurrency) {
			// The reverse delegate, used for local values turned into foreign currency.
			return DocumentsInternal.CalculateAmountCurrency(amount, exchangeCurrency, decimalsCurrency, parameterCurrency);
		}

		/// <summary>
		/// Obtiene el cambio en moneda extranjera
		/// </summary>
		public static decimal CalculateExchangeCurrency(decimal amount, decimal amountCurrency, string parameterCurrency) {
			// Delegates to DocumentsInternal.CalculateExchangeCurrency.
			return DocumentsInternal.CalculateExchangeCurrency(amount, amountCurrency, parameterCurrency);
		}

		/// <summary>
		/// Applies a chain such as "10+5" to a price and returns the equivalent single percentage
		/// at 6 decimals. Plain terms are percentages; terms with € or $ are fixed amounts.
		/// Example: "10+5" on 100 gives 90, then 85.5, so 14.5%. An empty chain gives 0.
		/// </summary>
		public static decimal CalculateCascadeDiscount(object cascadeDiscount, decimal? price) {
			int d1 = 1;
			int d100 = 100;

			// Values and operators are stored alternately, values at even indexes and operators at
			// odd ones, so "10+5-2" fills slots 0 to 4.
			string[] cascadeArray = new string[31];
			string tempCascadeDiscount = string.Empty;
			string cascadeDiscountArithmeticDecimals = Convert.ValueToString(cascadeDiscount);
			
			if (string.IsNullOrEmpty(cascadeDiscountArithmeticDecimals)) return decimal.Zero;
			// A zero or missing price becomes 1 so the final division still yields a percentage.
			if (Convert.ValueToDecimal(price) == decimal.Zero) price = d1;

			// Cambiar de decimales . a , si es necesario
			CultureInfo cultura = System.Globalization.CultureInfo.CurrentCulture;
			// Both separators are rewritten to the current culture's currency decimal separator,
			// so "10.5" and "10,5" end up written the same way.
			if (cultura.NumberFormat.CurrencyDecimalSeparator == ",")
				tempCascadeDiscount = cascadeDiscountArithmeticDecimals.Replace(".", ",");
			if (cultura.NumberFormat.CurrencyDecimalSeparator == ".")
				tempCascadeDiscount = cascadeDiscountArithmeticDecimals.Replace(",", ".");
			// Si es un importe, cambiar $ o € por #
			tempCascadeDiscount = tempCascadeDiscount.Replace("€", "#");
			// Currency symbols become '#', the marker the evaluation below uses to tell a fixed
			// amount from a percentage.
			tempCascadeDiscount = tempCascadeDiscount.Replace("$", "#");
			int slot = 0;
			// Each pass splits at the earliest '+' or '-' and stores the value before it and the
			// operator; an empty value such as the start of "-5" becomes "0". The loop ends when
			// no operator is left and the rest becomes the last value.
			while (true) {
				// Buscar el siguiente operador
				var searchNext = CalculateCascadeDiscountFindNext(tempCascadeDiscount, "+,-");
				if (searchNext == string.Empty) {
					cascadeArray[slot] = tempCascadeDiscount;
					break;
				}
				// Guarda el descuento
				cascadeArray[slot] = tempCascadeDiscount.Substring(0, tempCascadeDiscount.IndexOf(searchNext));
				if (string.IsNullOrEmpty(cascadeArray[slot])) cascadeArray[slot] = "0";
				slot += 1;
				// Guarda el operador
				tempCascadeDiscount = tempCascadeDiscount.Substring(tempCascadeDiscount.IndexOf(searchNext) + 1);
				cascadeArray[slot] = searchNext;
				slot += 1;
			}

			// The first term is always taken off the price.
			decimal result = Convert.ValueToDecimal(price);
			if (cascadeArray[0].IndexOf("#") == -1) result -= (result * (Convert.ValueToDecimal(cascadeArray[0]) / d100));
			else result -= Convert.ValueToDecimal(cascadeArray[0].Replace("#", ""));
			int valueSlot = 2;
			// Each later term follows its operator: '+' takes off another discount, '-' adds the
			// term back as a surcharge. Example: "10-5" on 100 gives 90, then 94.5, so 5.5%.
			while (true) {
				if (valueSlot > slot) break;
				if (cascadeArray[valueSlot - 1] == "-") {
					if (cascadeArray[valueSlot].IndexOf("#") == -1) result += result * (Convert.ValueToDecimal(cascadeArray[valueSlot]) / d100);
					else result += Convert.ValueToDecimal(cascadeArray[valueSlot].Replace("#", ""));
				} else {
					if (cascadeArray[valueSlot].IndexOf("#") == -1) result -= result * (Convert.ValueToDecimal(cascadeArray[valueSlot]) / d100);
					else result -= Convert.ValueToDecimal(cascadeArray[valueSlot].Replace("#", ""));
				}
				valueSlot += 2;
			}

			// The combined effect expressed as a percentage of the starting price.
			decimal? percent2 = d100 - result * d100 / price;
			return Convert.ValueToRoundDecimal(Convert.ValueToDecimal(percent2), 6);
		}

		/// <summary>
		/// Returns whichever comma-separated token occurs first in the string, or an empty string
		/// when none occurs; 999 marks "not found yet".
		/// </summary>
		private static string CalculateCascadeDiscountFindNext(string cascadeString, string searchString) {
			string[] searchStringTemp = searchString.Split(System.Convert.ToChar(","));
			int tempPos = 999;
			int firstToken = 999;
			for (int i = 0; i <= searchStringTemp.Length - 1; i++) {
				if (cascadeString.IndexOf(searchStringTemp[i]) != -1 && cascadeString.IndexOf(searchStringTemp[i]) < tempPos) {
					tempPos = cascadeString.IndexOf(searchStringTemp[i]);
					firstToken = i;
				}
			}
			if (firstToken == 999) return "";
			return searchStringTemp[firstToken];
		}

		/// <summary>
		/// Builds "a + b + c" from the three header discounts so the cascade evaluator gives their
		/// combined percentage, then applies it to the line price less its per-unit discount.
		/// Example: 10% and 5% on a net price of 100 give 85.50. The result is per unit, not
		/// multiplied by quantity.
		/// </summary>
		public static decimal CalculateNetAmountLine(NoteInternal nota, LineInternal linea) {
			string cadena = string.Format("{0} + {1} + {2}", Convert.ValueToDecimal(nota.PercentNormalDiscount), Convert.ValueToDecimal(nota.PercentCashDiscount), Convert.ValueToDecimal(nota.PercentSpecialDiscount));
			decimal price = Convert.ValueToDecimal(linea.Price) - linea.AmountDiscount;
			decimal descuentoCabecera = CalculateCascadeDiscount(cadena, price);
			return Convert.ValueToRoundDecimal(price - (price * (descuentoCabecera / 100)), nota.DecimalsAmount);
		}

		/// <summary>
		/// Copia un DataTable a una colección de líneas sin perder contenido
		/// </summary>
		public static List<LineInternal> DataSetToLines(DataTable dataTable, NoteType noteType) {
			// Turns each row into one LineInternal; every column is optional. When a
			// CamposModificados column exists each change flag is copied from it, otherwise a
			// value read from the table counts as entered, in some cases only when it is not null.
			List<LineInternal> lines = new List<LineInternal>();
			if (Data.ExistRows(dataTable)) {
				foreach (DataRow dr in dataTable.Rows) {
					LineInternal line = new LineInternal();
					// Without a TipoLinea column every row becomes a plain Linea.
					if (dataTable.Columns.Contains("TipoLinea")) line.Type = Lines.Type(dr["TipoLinea"]); else line.Type = LineType.Linea;
                    if (dataTable.Columns.Contains("Codigo")) line.Code = Convert.ValueToString(dr["Codigo"]);
                    // The type-specific code columns are read only when Codigo gave no code.
                    if (line.Type.IsProduct() && line.Code == null && dataTable.Columns.Contains("CodArticulo")) line.Code = Convert.ValueToString(dr["CodArticulo"]);
                    if (line.Type.IsChapter() && line.Code == null && dataTable.Columns.Contains("CodCapitulo")) line.Code = Convert.ValueToString(dr["CodCapitulo"]);
                    if (line.Type.IsHeading() && line.Code == null && dataTable.Columns.Contains("CodPartida")) line.Code = Convert.ValueToString(dr["CodPartida"]);
                    if (dataTable.Columns.Contains("Nombre")) line.Name = Formats.String(Convert.ValueToStringNullable(dr["Nombre"]), 60, false, true, true, ' ', false);
                    if (dataTable.Columns.Contains("Descripcion")) line.Description = Convert.ValueToStringNullable(dr["Descripcion"]);
                    // Without a Cantidad column, inventory lines start at 0 and all others at 1.
                    if (dataTable.Columns.Contains("Cantidad")) line.Quantity = Convert.ValueToDecimal(dr["Cantidad"]); else {
						if (noteType.IsInventory()) line.Quantity = decimal.Zero; else line.Quantity = decimal.One;
					}
					if (dataTable.Columns.Contains("NumInternoRelacionado")) line.NumInternoRelacionado = Convert.ValueToInt64Nullable(dr["NumInternoRelacionado"]);
					if (dataTable.Columns.Contains("Nivel")) line.Level = Convert.ValueToInt32Nullable(dr["Nivel"]);
					if (line.Type.IsProduct()) {
						if (dataTable.Columns.Contains("CodUdFisica")) line.PhysicalUnitCode = Convert.ValueToStringNullable(dr["CodUdFisica"]);
						// Transfers skip the VAT, price and cost columns, since CalculateLine
						// values their lines at cost.
						if (!noteType.IsTransferStorage()) {
							if (dataTable.Columns.Contains("CodTipoImpuesto")) {
								line.CodeVAT = Convert.ValueToString(dr["CodTipoImpuesto"]);
								line.PercentVAT = null;
								// Shows the flag pattern repeated below: copy the stored flag when
								// CamposModificados exists, otherwise mark the field as entered.
								if (dataTable.Columns.Contains("CamposModificados")) {
									SetChangedField(line, ChangeFieldLine.Impuesto, IsChangedField(dr["CamposModificados"], ChangeFieldLine.Impuesto));
								} else {
									SetChangedField(line, ChangeFieldLine.Impuesto, true);
								}
							}
							if (dataTable.Columns.Contains("Precio")) {
								line.Price = Convert.ValueToDecimalNullable(dr["Precio"]);
								if (dataTable.Columns.Contains("CamposModificados")) {
									SetChangedField(line, ChangeFieldLine.Precio, IsChangedField(dr["CamposModificados"], ChangeFieldLine.Precio));
								} else {
									if (line.Price != null) {
                                        SetChangedField(line, ChangeFieldLine.Precio, true);
                                    }
								}
							}
							if (dataTable.Columns.Contains("PrecioTasa")) {
								line.PriceTax = Convert.ValueToDecimal(dr["PrecioTasa"]);
								if (dataTable.Columns.Contains("CamposModificados")) {
									SetChangedField(line, ChangeFieldLine.PrecioIVA, IsChangedField(dr["CamposModificados"], ChangeFieldLine.PrecioIVA));
								} else {
									SetChangedField(line, ChangeFieldLine.PrecioIVA, true);
                                }
							}
							if (dataTable.Columns.Contains("CosteUltimo")) {
								line.LastCost = Convert.ValueToDecimal(dr["CosteUltimo"]);
								if (dataTable.Columns.Contains("CamposModificados")) {
									SetChangedField(line, ChangeFieldLine.UltimoCoste, IsChangedField(dr["CamposModificados"], ChangeFieldLine.UltimoCoste));
								} else {
									SetChangedField(line, ChangeFieldLine.UltimoCoste, true);
                                }
							}
							if (dataTable.Columns.Contains("CosteMedio")) {
								line.AverageCost = Convert.ValueToDecimal(dr["CosteMedio"]);
								if (dataTable.Columns.Contains("CamposModificados")) {
									SetChangedField(line, ChangeFieldLine.CosteMedioProveedor, IsChangedField(dr["CamposModificados"], ChangeFieldLine.CosteMedioProveedor));
								} else {
									SetChangedField(line, ChangeFieldLine.CosteMedioProveedor, true);
                                }
							}
							if (dataTable.Columns.Contains("CosteMedioOtros")) {
								line.AverageCostOthers = Convert.ValueToDecimal(dr["CosteMedioOtros"]);
								if (dataTable.Columns.Contains("CamposModificados")) {
									SetChangedField(line, ChangeFieldLine.CosteMedioOtros, IsChangedField(dr["CamposModificados"], ChangeFieldLine.CosteMedioOtros));
								} else {
									SetChangedField(line, ChangeFieldLine.CosteMedioOtros, true);
                                }
							}
                        }
						if (dataTable.Columns.Contains("CodAlmacen")) {
							line.StoreCode = Convert.ValueToStringNullable(dr["CodAlmacen"]);
							if (dataTable.Columns.Contains("CamposModificados")) {
								SetChangedField(line, ChangeFieldLine.Almacen, IsChangedField(dr["CamposModificados"], ChangeFieldLine.Almacen));
							} else if (line.StoreCode != null) {
								SetChangedField(line, ChangeFieldLine.Almacen, true);
							}
						}
						if (dataTable.Columns.Contains("FechaEntrega")) {
							if (noteType.IsDeliveryOrder()) {
								line.DeliveryDate = Convert.ValueToDateNullable(dr["FechaEntrega"]);
								if (dataTable.Columns.Contains("CamposModificados")) {
									SetChangedField(line, ChangeFieldLine.FechaEntregaPedido, IsChangedField(dr["CamposModificados"], ChangeFieldLine.FechaEntregaPedido));
                                } else if (line.DeliveryDate != null) {
                                    SetChangedField(line, ChangeFieldLine.FechaEntregaPedido, true);
                                }
							} else {
								line.DeliveryDateExpected = Convert.ValueToDateNullable(dr["FechaEntrega"]);
								if (dataTable.Columns.Contains("CamposModificados")) {
									SetChangedField(line, ChangeFieldLine.FechaEntrega, IsChangedField(dr["CamposModificados"], ChangeFieldLine.FechaEntrega));
								} else if (line.DeliveryDateExpected != null) {
									SetChangedField(line, ChangeFieldLine.FechaEntrega, true);
                                }
							}
						}
						if (dataTable.Columns.Contains("Referencia")) line.Reference = Convert.ValueToStringNullable(dr["Referencia"]);
						if (dataTable.Columns.Contains("PorcCertificado")) line.PercentCertified = Convert.ValueToDecimalNullable(dr["PorcCertificado"]);
						if (dataTable.Columns.Contains("CantidadServida")) line.QuantityDelivered = Convert.ValueToDecimal(dr["CantidadServida"]);
						if (dataTable.Columns.Contains("FactorCalculo")) line.FactorCalculo = Convert.ValueToDecimal(dr["FactorCalculo"]);
						// Retail price and discounts are read only for purchase and sale notes.
						if (noteType.IsPurchaseOrSale()) {
							if (dataTable.Columns.Contains("PVP")) {
								line.RetailPrice = Convert.ValueToDecimalNullable(dr["PVP"]);
								if (dataTable.Columns.Contains("CamposModificados")) {
									SetChangedField(line, ChangeFieldLine.PVP, IsChangedField(dr["CamposModificados"], ChangeFieldLine.PVP));
								} else if (line.RetailPrice != null) {
									SetChangedField(line, ChangeFieldLine.PVP, true);
								}
							}
							// PorcDescuento takes precedence: the cascade column below is read
							// only when no percentage came from here.
							if (line.PercentDiscount == null && dataTable.Columns.Contains("PorcDescuento")) {
								line.PercentDiscount = Convert.ValueToDecimalNullable(dr["PorcDescuento"]);
								if (dataTable.Columns.Contains("CamposModificados")) {
									SetChangedField(line, ChangeFieldLine.PorcentajeDescuento, IsChangedField(dr["CamposModificados"], ChangeFieldLine.PorcentajeDescuento));
								} else if (line.PercentDiscount != null) {
									SetChangedField(line, ChangeFieldLine.PorcentajeDescuento, true);
                                }
							}
							// The cascade string is turned into a percentage against the row's
							// Price, which must therefore be read before this step.
							if (line.PercentDiscount == null && dataTable.Columns.Contains("DescuentoCascada")) {
								line.CascadeDiscount = Convert.ValueToStringNullable(dr["DescuentoCascada"]);
								line.PercentDiscount = CalculateCascadeDiscount(line.CascadeDiscount, line.Price);
								if (dataTable.Columns.Contains("CamposModificados")) {
									SetChangedField(line, ChangeFieldLine.PorcentajeDescuento, IsChangedField(dr["CamposModificados"], ChangeFieldLine.PorcentajeDescuento));
								} else if (line.PercentDiscount != null) {
									SetChangedField(line, ChangeFieldLine.PorcentajeDescuento, true);
                                }
							}
						}
						// Añadimos la logistica para las transferencias de Storage
						bool hasLogisticColumns = dataTable.Columns.Cast<DataColumn>().Where(x => x.ColumnName.StartsWith("Logistica_", StringComparison.CurrentCultureIgnoreCase)).Any();
						if (hasLogisticColumns || noteType == NoteType.TraspasoLogisticaStorage) {
							line.Logistics = new List<LineLogisticInternal>();
							LineLogisticInternal tempLogistic = new LineLogisticInternal();
							bool addLogistic = false;
							tempLogistic.Quantity = line.Quantity;
							tempLogistic.PhysicalUnitCode = line.PhysicalUnitCode;
							// In logistics transfers the physical unit moves from the line to the
							// entry, and without logistics columns the entry is marked automatic.
							if (noteType == NoteType.TraspasoLogisticaStorage && line.PhysicalUnitCode != null) {
								addLogistic = true;
								line.PhysicalUnitCode = null;
                                if (!hasLogisticColumns) tempLogistic.Automatico = true; // En el traspaso de logística automático siempre se genera la logística
							}
							if (dataTable.Columns.Contains("Logistica_NumSerie") && !Convert.StringIsEmpty(dr["Logistica_NumSerie"])) {
								((ProductLogistic)tempLogistic).SerialNumber = Convert.ValueToStringNullable(dr["Logistica_NumSerie"]);
								addLogistic = true;
							}
							if (dataTable.Columns.Contains("Logistica_Lote") && !Convert.StringIsEmpty(dr["Logistica_Lote"])) {
								((ProductLogistic)tempLogistic).Batch = Convert.ValueToStringNullable(dr["Logistica_Lote"]);
								addLogistic = true;
							}
							if (dataTable.Columns.Contains("Logistica_FechaProduccion") && !Convert.StringIsEmpty(dr["Logistica_FechaProduccion"])) {
								((ProductLogistic)tempLogistic).DateProduction = Convert.ValueToDateNullable(dr["Logistica_FechaProduccion"]);
								addLogistic = true;
							}
							if (dataTable.Columns.Contains("Logistica_FechaEntrada") && !Convert.StringIsEmpty(dr["Logistica_FechaEntrada"])) {
								tempLogistic.DateEntry = Convert.ValueToDateNullable(dr["Logistica_FechaEntrada"]);
								addLogistic = true;
							}
							if (dataTable.Columns.Contains("Logistica_FechaCaducidad") && !Convert.StringIsEmpty(dr["Logistica_FechaCaducidad"])) {
								((ProductLogistic)tempLogistic).DateExpiration = Convert.ValueToDateNullable(dr["Logistica_FechaCaducidad"]);
								addLogistic = true;
							}
							if (dataTable.Columns.Contains("Logistica_CodUbicacion") && !Convert.StringIsEmpty(dr["Logistica_CodUbicacion"])) {
								tempLogistic.LocationStoreCode = Convert.ValueToStringNullable(dr["Logistica_CodUbicacion"]);
								addLogistic = true;
							}
							if (noteType.IsTransferStorage()) {
								if (dataTable.Columns.Contains("Logistica_CodUbicacionDestino") && !Convert.StringIsEmpty(dr["Logistica_CodUbicacionDestino"])) {
									tempLogistic.LocationStoreDestinationCode = Convert.ValueToStringNullable(dr["Logistica_CodUbicacionDestino"]);
									addLogistic = true;
								}
							}
							if (dataTable.Columns.Contains("Logistica_Referencia") && !Convert.StringIsEmpty(dr["Logistica_Referencia"])) {
								((ProductLogistic)tempLogistic).Reference = Convert.ValueToStringNullable(dr["Logistica_Referencia"]);
								addLogistic = true;
							}
							// The entry is added only when some logistics value was found or a
							// unit was moved; otherwise Logistics stays an empty list.
							if (addLogistic) line.Logistics.Add(tempLogistic);
						}
					}
					lines.Add(line);
				}
			}
			return lines;
		}

		/// <summary>
		/// Al importar lineas de otros documentos nos aseguramos que no nos quedarían valores no válidos según el tipo de documento
		/// </summary>
		public static LineInternal CheckPasteLines(LineInternal line, NoteType noteType) {
            // Clears what does not apply to the target note type: non-purchase-or-sale notes lose
            // retail price, discounts and tax, transfers lose price and amount, and non-transfers
            // lose destination store and location, also on each logistics entry. The same instance
            // is returned.
            line.IdOrdenFabricacion = null;
            if (!noteType.IsPurchaseOrSale()) {
                line.RetailPrice = null;
                line.PercentDiscount = null;
                line.CascadeDiscount = null;
                line.CodeTax = null;
                line.PercentTax = null;
                line.PriceTax = null;
                line.PriceTaxCurrency = decimal.Zero;
            }
            if (noteType.IsTransferStorage()) {
				line.Price = decimal.Zero;
				line.AmountLine = decimal.Zero;
			}
			if (!noteType.IsTransferStorage()) {
				line.StoreDestinationCode = null;
				line.ControlUbicacionDestino = null;
			}
			if (line.Logistics != null) {
				foreach (LineLogisticInternal linLog in line.Logistics) {
					if (!noteType.IsTransferStorage()) {
						linLog.LocationStoreDestinationCode = null;
					}
				}
			}
			return line;
		}

		/// <summary>
		/// A null or empty list is ignored; otherwise each line takes defaults from the note before
		/// being appended.
		/// </summary>
		public static void AddLines(NoteInternal note, List<LineInternal> importLines) {
			if (importLines != null && importLines.Count > 0) {
				foreach (LineInternal line in importLines) {
					line.ReDraw = true;
					// Order is read before Add, so the imported lines get consecutive 1-based
					// orders after the existing ones.
					line.Order = note.Lines.Count + 1;
					line.Printable = true;
					line.PrintingDetail = LinePrintingDetail.Completo;
					line.CommittedDate = Convert.ValueToDateNullable(note.CommittedDate);
					if (line.StoreCode == null) line.StoreCode = note.StoreCode;
					if (note.Type.IsTransferStorage()) line.StoreDestinationCode = note.StoreDestinationCode;
					if (note.Agent1Code != null) {
						line.CodAgente1 = note.Agent1Code;
						line.PorcAgente1 = note.PorcAgente1;
					}
					if (note.Agent2Code != null) {
						line.CodAgente2 = note.Agent2Code;
						line.PorcAgente2 = note.PorcAgente2;
					}
					if (note.Agent3Code != null) {
						line.CodAgente3 = note.Agent3Code;
						line.PorcAgente3 = note.PorcAgente3;
					}
					line.Analytical = note.Analytical;
					note.Lines.Add(line);
				}
			}
		}

		/// <summary>
		/// Rebuilds Lines, merging each product line into the first earlier kept line that matches
		/// it; non-products and unmatched lines are kept in order and flagged for redraw. Example:
		/// product A with quantity 2 and again with 3 at the same price give one line with 5.
		/// </summary>
		public static NoteInternal GroupLines(NoteInternal note) {
			List<LineInternal> oldLines = note.Lines.ToList();
			note.Lines.Clear();
			foreach (LineInternal oldLine in oldLines) {
				List<LineInternal> linesQuery = new List<LineInternal>();
				if (oldLine.Type.IsProduct()) {
					// Inventory notes match on code alone (case-insensitive), other notes also on
					// name.
					if (note.Type.IsInventory()) {
						linesQuery = note.Lines.Where(x => x.Code?.ToLower() == oldLine.Code?.ToLower() && x.Type.IsProduct()).ToList();
					} else {
						linesQuery = note.Lines.Where(x => x.Code?.ToLower() == oldLine.Code?.ToLower() && x.Type.IsProduct() && x.Name?.ToLower() == oldLine.Name?.ToLower()).ToList();
					}
					// Each value set on the incoming line narrows the candidates; inventory notes
					// only narrow by physical unit.
					if (oldLine.PhysicalUnitCode != null && linesQuery.Count > 0) linesQuery = linesQuery.Where(x => x.PhysicalUnitCode == oldLine.PhysicalUnitCode).ToList();
					if (!note.Type.IsInventory() && linesQuery.Count > 0) {
						if (oldLine.StoreCode != null && linesQuery.Count > 0) linesQuery = linesQuery.Where(x => x.StoreCode == oldLine.StoreCode).ToList();
						if (oldLine.Price != null && linesQuery.Count > 0) linesQuery = linesQuery.Where(x => x.Price == oldLine.Price).ToList();
						if (oldLine.RetailPrice != null && linesQuery.Count > 0) linesQuery = linesQuery.Where(x => x.RetailPrice == oldLine.RetailPrice).ToList();
						if (oldLine.PercentDiscount != null && linesQuery.Count > 0) linesQuery = linesQuery.Where(x => x.PercentDiscount == oldLine.PercentDiscount).ToList();
						if (oldLine.CascadeDiscount != null && linesQuery.Count > 0) linesQuery = linesQuery.Where(x => x.CascadeDiscount == oldLine.CascadeDiscount).ToList();
						// With logistics, only the first candidate whose quantity has the same
						// sign is kept, so positive and negative quantities stay on separate
						// lines.
						if (oldLine.Logistics?.Count > 0 && linesQuery.Count > 0) {
							List<LineInternal> candidates = new List<LineInternal>(linesQuery);
							linesQuery.Clear();
							foreach (LineInternal line in candidates) {
								if (Math.Sign(oldLine.Quantity) == Math.Sign(line.Quantity)) {
									linesQuery.Add(line);
									break;
								}
							}
                        }
					}
					// Merged lines add quantities; with logistics the entries are appended and the
					// line is flagged Nueva with PhysicalUnitRatio zeroed.
					if (linesQuery.Count > 0) {
						LineInternal tempLine = linesQuery[0];
						if (tempLine.Logistics == null) tempLine.Logistics = new List<LineLogisticInternal>();
						if (oldLine.Logistics != null && oldLine.Logistics.Count > 0) {
							tempLine.Logistics.AddRange(oldLine.Logistics);
							tempLine.Quantity += oldLine.Quantity;
							// Componente nueva, abre las logísticas iniciales
							tempLine.Nueva = true;
							tempLine.PhysicalUnitRatio = decimal.Zero;
						} else {
							tempLine.Quantity += oldLine.Quantity;
						}
					}
				}
				// Also reached by every non-product line, since linesQuery stays empty for them.
				if (linesQuery.Count == 0) {
					oldLine.ReDraw = true;
					note.Lines.Add(oldLine);
				}
			}
			return note;
		}

		/// <summary>
		/// Creates a line with the note's defaults but does not add it to Lines; its Order assumes
		/// it will be appended at the end.
		/// </summary>
		public static LineInternal AddNewLine(NoteInternal note) {
			var line = new LineInternal {
				ReDraw = true,
				Order = note.Lines.Count + 1,
				Type = LineType.Linea,
				PrintingDetail = LinePrintingDetail.Completo,
				StoreCode = note.StoreCode,
				CommittedDate = Convert.ValueToDateNullable(note.CommittedDate)
			};
			if (!note.Type.IsInventory()) line.Quantity = decimal.One;
			if (note.Type.IsTransferStorage()) line.StoreDestinationCode = note.StoreDestinationCode;
			if (note.Agent1Code != null) {
				line.CodAgente1 = note.Agent1Code;
				line.PorcAgente1 = note.PorcAgente1;
			}
			if (note.Agent2Code != null) {
				line.CodAgente2 = note.Agent2Code;
				line.PorcAgente2 = note.PorcAgente2;
			}
			if (note.Agent3Code != null) {
				line.CodAgente3 = note.Agent3Code;
				line.PorcAgente3 = note.PorcAgente3;
			}
			line.Analytical = note.Analytical;
			return line;
		}

		/// <summary>
		/// Al cambiar de tipo lineas o de proveedor o de cliente, algunos campos no aplican o no se vuelven a calcular
		/// </summary>
		public static NoteInternal Evaluar_CamposNota(NoteInternal note) {
			// Clears header fields that do not apply to the note type. Customer and supplier
			// orders lose quote and order references, payment, transport, agents, currency,
			// discounts, other charges and transport amount; OrdenFabricacion and PropuestaPedido
			// lose project and agents; TraspasoLogisticaStorage loses customs and agents. Other
			// types are returned unchanged.
			bool lImportesLineas = false;
			bool lAgentes = false;
			bool lDivisa = false;
			bool lProyecto = false;
			bool lImportes = false;
			bool lEstados = false;
			bool lDePago = false;
			bool lTransporte = false;
			bool lAduanas = false;
			switch (note.Type) {
				case NoteType.PedidoCliente:
				case NoteType.PedidoProveedor:
					lImportesLineas = true;
					lDePago = true;
					lImportes = true;
					lTransporte = true;
					lAgentes = true;
					lDivisa = true;
					break;
				case NoteType.OrdenFabricacion:
				case NoteType.PropuestaPedido:
					lProyecto = true;
					lAgentes = true;
					break;
				case NoteType.TraspasoLogisticaStorage:
					lAduanas = true;
					lAgentes = true;
					break;
			}
			// Cleared dates are set to DateTime.MinValue rather than null.
			if (lImportesLineas) {
				// Campos de diseño
				note.CodSeriePresupuesto = null;
				note.NumPresupuesto = null;
				note.VersionPresupuesto = null;
				note.FechaPresupuesto = DateTime.MinValue;
			}
			if (lDePago) {
				// Campos de estado
				note.CodSeriePedido = null;
				note.NumPedido = null;
				note.PedidoConEntregas = false;
				note.FechaPedido = DateTime.MinValue;
			}
			if (lEstados) {
				// Campos de estado
				note.CodSerieAlbaran = null;
				note.NumAlbaran = null;
				note.NumEntrega = null;
				note.PedidoConEntregas = false;
				note.FechaEntrega = DateTime.MinValue;
			}
			if (lImportes) {
				// Campos de pago
				note.MethodPaymentCode = null;
				note.TermPaymentCode = null;
				note.NotBillable = false;
				note.InvoiceToCode = null;
			}
			if (lProyecto) {
				// Campos de proyecto
				note.ProjectCode = null;
				note.WorkOrderCode = null;
			}
			if (lTransporte) {
				// Campos de transporte
				note.Bultos = 0;
				note.Weight = decimal.Zero;
				note.Volume = decimal.Zero;
				note.DeliveryDateCollection = DateTime.MinValue;
				note.DeliveryDateExpected = DateTime.MinValue;
				note.TransportWay = null;
				note.RouteCode = null;
				note.TransportCode = null;
				note.TransportTruckDriver = null;
				note.TransportTruckDriverVATNumber = null;
				note.TransportTruckNumberPlate = null;
				note.TransportTrailerNumberPlate = null;
			}
			if (lAduanas) {
				// Campos de aduanas
				note.IncotermsCode = null;
				note.TransportTypeCode = null;
				note.PortCode = null;
				note.DeliveryObservations = null;
			}
			if (lAgentes) {
				note.Agent1Code = null;
				note.PorcAgente1 = decimal.Zero;
				note.Agent2Code = null;
				note.PorcAgente2 = decimal.Zero;
				note.Agent3Code = null;
				note.PorcAgente3 = decimal.Zero;
			}
			// Clearing the currency code also makes CalculateTotalsCurrency skip the note.
			if (lDivisa) {
				note.CurrencyCode = null;
				note.CurrencyExchange = decimal.Zero;
			}
			if (lImportes) {
				note.PercentCashDiscount = decimal.Zero;
				note.PercentNormalDiscount = decimal.Zero;
				note.PercentSpecialDiscount = decimal.Zero;
			}
			// Both other charges are fully reset, with the percentage left at zero, which
			// CalculateTotals reads as a fixed amount.
			if (lImportes || lEstados) {
				note.Others1Code = null;
				note.Others1Name = null;
				note.Others1Amount = decimal.Zero;
				note.Others1CodeVAT = null;
				note.Others1Percent = null;
				note.Others1PercentSpecialVAT = null;
				note.Others1Included = false;
				note.Others1Percent = decimal.Zero;
				note.Others2Code = null;
				note.Others2Name = null;
				note.Others2Amount = decimal.Zero;
				note.Others2CodeVAT = null;
				note.Others2Percent = null;
				note.Others2PercentSpecialVAT = null;
				note.Others2Included = false;
				note.Others2Percent = decimal.Zero;
			}
			// Transport amount and rates are cleared, so no transport base or VAT enters the
			// totals.
			if (lImportes || lTransporte) {
				note.TransportAmount = decimal.Zero;
				note.TransportCodeVAT = null;
				note.TransportPercentVAT = null;
				note.TransportPercentSpecialVAT = null;
			}
			return note;
		}

		#endregion
	}
}
