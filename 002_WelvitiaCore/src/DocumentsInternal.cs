/*
 * Static helpers for document arithmetic and lookups, working on decimals, DataRow invoice rows
 * and model objects rather than on shared state. They normalise document type codes and retention
 * types, then sum retention bases from an invoice row's nine concept slots. They convert amounts
 * and exchange rates between the document amount and its currency amount, with the direction
 * picked by a ";"-separated parameter string. They spread a header discount over up to six amounts
 * and parse cascade discount expressions. Finally they copy Analytical rows in and out, validate
 * their dimensions and match LineLogistic entries. No method relies on another having been called
 * first.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using Welvitia.Core.Models;
namespace Welvitia.Core
{
    /// <summary>
    /// Holds no instance state and every member is static, so the helpers can be called
    /// independently and in any order.
    /// </summary>
    public class DocumentsInternal
    {
        /// <summary>
        /// Maps a document type code to the code used for warning checks: listed codes return
        /// unchanged, EXPC and EXPM both return "EXP", and any other value returns null. Matching
        /// is case-sensitive, and a null argument falls to the default branch and also returns
        /// null.
        /// </summary>
        public static string CheckWarningsDocuments(string documentType)
        {
            switch (documentType)
            {
                case "AE":
                case "AS":
                case "C":
                case "CM":
                case "CTF":
                case "FAB":
                case "FACTC":
                case "FACTP":
                case "O":
                case "P":
                case "Q":
                case "T":
                case "TIN":
                case "X":
                case "XM":
                    return documentType;
                case "EXPC":
                case "EXPM":
                    return "EXP";
                default:
                    return null;
            }
        }
        /// <summary>
        /// Accepts any object, converts it through Convert.ValueToInt32 and casts it when the
        /// number is a defined member of TaxRetentionCalculationType. Any undefined number falls
        /// back to StandardBasesOnly, so callers always get a usable mode.
        /// </summary>
        public static TaxRetentionCalculationType ToTaxRetentionCalculationType(object calculationType)
        {
            calculationType = Convert.ValueToInt32(calculationType);
            if (Enum.IsDefined(typeof(TaxRetentionCalculationType), calculationType))
                return (TaxRetentionCalculationType)calculationType;
            return TaxRetentionCalculationType.StandardBasesOnly;
        }
        /// <summary>
        /// Sums the retention base over the row's nine concept slots: the six numbered bases,
        /// ImportePortes and the two ImporteOtrosImp amounts, each paired with its PorcIVA percent
        /// and tax amount. Every listed column must exist in the row, or the DataRow indexer
        /// throws. Example with base 100 at 21% (tax 21) and base 50 at 0%: StandardBasesOnly gives
        /// 150, StandardBasesAndTaxes 171, AllBasesOnly 100 and AllBasesAndTaxes 121.
        /// </summary>
        public static decimal GetAmountBaseTaxRetentionFromDataRow(DataRow rowInvoice, TaxRetentionCalculationType calculationType, bool amountInCurrency = false)
        {
            // Defaults cover StandardBasesOnly and any other value not listed in the switch: every
            // base counts and taxes are left out. Setting includeAllBases to false makes
            // CalculeAmountBaseByConcept skip concepts whose percent is zero.
            var includeAllBases = true;
            var includeTax = false;
            decimal amount = default(decimal);
            switch (calculationType)
            {
                case TaxRetentionCalculationType.StandardBasesAndTaxes:
                    includeTax = true;
                    break;
                case TaxRetentionCalculationType.AllBasesOnly:
                    includeAllBases = false;
                    break;
                case TaxRetentionCalculationType.AllBasesAndTaxes:
                    includeAllBases = false;
                    includeTax = true;
                    break;
            }
            // The currency branch reads the Divisa amount and tax columns, but the percent columns
            // are shared with the other branch, since a rate does not change with the currency.
            if (amountInCurrency)
            {
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["BaseImponible1Divisa"]), Convert.ValueToDecimal(rowInvoice["PorcIVA1"]), Convert.ValueToDecimal(rowInvoice["ImporteIVA1Divisa"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["BaseImponible2Divisa"]), Convert.ValueToDecimal(rowInvoice["PorcIVA2"]), Convert.ValueToDecimal(rowInvoice["ImporteIVA2Divisa"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["BaseImponible3Divisa"]), Convert.ValueToDecimal(rowInvoice["PorcIVA3"]), Convert.ValueToDecimal(rowInvoice["ImporteIVA3Divisa"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["BaseImponible4Divisa"]), Convert.ValueToDecimal(rowInvoice["PorcIVA4"]), Convert.ValueToDecimal(rowInvoice["ImporteIVA4Divisa"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["BaseImponible5Divisa"]), Convert.ValueToDecimal(rowInvoice["PorcIVA5"]), Convert.ValueToDecimal(rowInvoice["ImporteIVA5Divisa"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["BaseImponible6Divisa"]), Convert.ValueToDecimal(rowInvoice["PorcIVA6"]), Convert.ValueToDecimal(rowInvoice["ImporteIVA6Divisa"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["ImportePortesDivisa"]), Convert.ValueToDecimal(rowInvoice["PorcIVAPortes"]), Convert.ValueToDecimal(rowInvoice["ImporteIVAPortesDivisa"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["ImporteOtrosImp1Divisa"]), Convert.ValueToDecimal(rowInvoice["PorcIVAOtrosImp1"]), Convert.ValueToDecimal(rowInvoice["ImporteIVAOtrosImp1Divisa"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["ImporteOtrosImp2Divisa"]), Convert.ValueToDecimal(rowInvoice["PorcIVAOtrosImp2"]), Convert.ValueToDecimal(rowInvoice["ImporteIVAOtrosImp2Divisa"]), includeAllBases, includeTax);
            }
            else
            {
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["BaseImponible1"]), Convert.ValueToDecimal(rowInvoice["PorcIVA1"]), Convert.ValueToDecimal(rowInvoice["ImporteIVA1"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["BaseImponible2"]), Convert.ValueToDecimal(rowInvoice["PorcIVA2"]), Convert.ValueToDecimal(rowInvoice["ImporteIVA2"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["BaseImponible3"]), Convert.ValueToDecimal(rowInvoice["PorcIVA3"]), Convert.ValueToDecimal(rowInvoice["ImporteIVA3"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["BaseImponible4"]), Convert.ValueToDecimal(rowInvoice["PorcIVA4"]), Convert.ValueToDecimal(rowInvoice["ImporteIVA4"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["BaseImponible5"]), Convert.ValueToDecimal(rowInvoice["PorcIVA5"]), Convert.ValueToDecimal(rowInvoice["ImporteIVA5"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["BaseImponible6"]), Convert.ValueToDecimal(rowInvoice["PorcIVA6"]), Convert.ValueToDecimal(rowInvoice["ImporteIVA6"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["ImportePortes"]), Convert.ValueToDecimal(rowInvoice["PorcIVAPortes"]), Convert.ValueToDecimal(rowInvoice["ImporteIVAPortes"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["ImporteOtrosImp1"]), Convert.ValueToDecimal(rowInvoice["PorcIVAOtrosImp1"]), Convert.ValueToDecimal(rowInvoice["ImporteIVAOtrosImp1"]), includeAllBases, includeTax);
                amount += CalculeAmountBaseByConcept(Convert.ValueToDecimal(rowInvoice["ImporteOtrosImp2"]), Convert.ValueToDecimal(rowInvoice["PorcIVAOtrosImp2"]), Convert.ValueToDecimal(rowInvoice["ImporteIVAOtrosImp2"]), includeAllBases, includeTax);
            }
            return amount;
        }
        /// <summary>
        /// Returns the concept's contribution to a retention base. The concept counts when
        /// includeAllBases is true or its percent is non-zero, and includeTax then adds its tax
        /// amount. Example: amount 50, percent 0, tax 0 with includeAllBases false gives 0, while
        /// amount 100, percent 21, tax 21 with includeTax gives 121.
        /// </summary>
        public static decimal CalculeAmountBaseByConcept(decimal amount, decimal taxPercent, decimal amountTax, bool includeAllBases, bool includeTax)
        {
            decimal amountByConcept = default(decimal);
            if (includeAllBases || taxPercent != 0)
            {
                amountByConcept += amount;
                if (includeTax)
                {
                    amountByConcept += amountTax;
                }
            }
            return amountByConcept;
        }
        /// <summary>
        /// Applies a percent to an amount and rounds, with midpoints away from zero. Example:
        /// 123.45 at 21% is 25.9245, which becomes 25.92 with two decimals.
        /// </summary>
        public static decimal CalculeAmountTax(decimal amount, decimal taxPercent, int decimalsNumber)
        {
            return Convert.ValueToRoundDecimal(amount * taxPercent / 100, decimalsNumber, MidpointRounding.AwayFromZero);
        }
        /// <summary>
        /// Converts a currency amount into the document amount, rounded to decimalsAmount with
        /// midpoints away from zero. It is the inverse of CalculateAmountCurrency, which swaps the
        /// multiply and divide.
        /// </summary>
        public static decimal CalculateAmount(decimal amountCurrency, decimal exchangeCurrency, int decimalsAmount, string parameterCurrency)
        {
            // A zero or negative rate is replaced by 1, which leaves the amount unchanged and
            // avoids a division by zero.
            if (exchangeCurrency <= 0) exchangeCurrency = 1;
            // When the parameter part is "E" (any case), the rate multiplies; otherwise it
            // divides. Example: 100 at 1.1 gives 110 for "E" and 90.909… rounded to 90.91
            // otherwise.
            switch (Parameters.ValuePart(parameterCurrency, 2, ';').ToUpper())
            {
                case "E":
                    return Convert.ValueToRoundDecimal(amountCurrency * exchangeCurrency, decimalsAmount, MidpointRounding.AwayFromZero);
                default:
                    return Convert.ValueToRoundDecimal(amountCurrency / exchangeCurrency, decimalsAmount, MidpointRounding.AwayFromZero);
            }
        }
        /// <summary>
        /// Converts a document amount into the currency amount, using the same parameter part as
        /// CalculateAmount but the opposite operation. A null amount is treated as 0, and a rate of
        /// zero or less is treated as 1.
        /// </summary>
        public static decimal CalculateAmountCurrency(decimal? amount, decimal exchangeCurrency, int decimalsCurrency, string parameterCurrency)
        {
            if (exchangeCurrency <= 0) exchangeCurrency = 1;
            switch (Parameters.ValuePart(parameterCurrency, 2, ';').ToUpper())
            {
                case "E":
                    return Convert.ValueToRoundDecimal(amount.GetValueOrDefault(0) / exchangeCurrency, decimalsCurrency, MidpointRounding.AwayFromZero);
                default:
                    return Convert.ValueToRoundDecimal(amount.GetValueOrDefault(0) * exchangeCurrency, decimalsCurrency, MidpointRounding.AwayFromZero);
            }
        }
        /// <summary>
        /// Recovers the rate from a pair of amounts, matching the direction used by
        /// CalculateAmount. With "E", 110 and 100 give 1.1; otherwise the result is 100 / 110.
        /// Math.Abs keeps the rate positive when both amounts are negative or their signs differ.
        /// </summary>
        public static decimal CalculateExchangeCurrency(decimal amount, decimal amountCurrency, string parameterCurrency)
        {
            // A zero divisor raises DivideByZeroException, so a zero amount on the dividing side
            // returns 0 instead of throwing.
            try
            {
                switch (Parameters.ValuePart(parameterCurrency, 2, ';').ToUpper())
                {
                    case "E":
                        return Math.Abs(amount / amountCurrency);
                    default:
                        return Math.Abs(amountCurrency / amount);
                }
            }
            catch
            {
                return 0;
            }
        }
        /// <summary>
        /// Takes discountPercent off each of six gross amounts in place and returns the total
        /// discount taken. Each slot's discount is rounded on its own before subtraction. Example:
        /// 10% of 33.33 is 3.333, rounded to 3.33, which leaves 30.00. The returned total is the
        /// sum of those rounded parts, so it can differ slightly from the percent applied to the
        /// sum of the amounts.
        /// </summary>
        public static decimal CalculateDiscountAmountFromGrossAmounts(decimal discountPercent, ref decimal grossAmount1, ref decimal grossAmount2, ref decimal grossAmount3, ref decimal grossAmount4, ref decimal grossAmount5, ref decimal grossAmount6, int decimalNumber = 2)
        {
            decimal amountDiscount = default(decimal);
            decimal amount = Convert.ValueToRoundDecimal(grossAmount1 * discountPercent / 100, decimalNumber, MidpointRounding.AwayFromZero);
            amountDiscount += amount;
            grossAmount1 -= amount;
            amount = Convert.ValueToRoundDecimal(grossAmount2 * discountPercent / 100, decimalNumber, MidpointRounding.AwayFromZero);
            amountDiscount += amount;
            grossAmount2 -= amount;
            amount = Convert.ValueToRoundDecimal(grossAmount3 * discountPercent / 100, decimalNumber, MidpointRounding.AwayFromZero);
            amountDiscount += amount;
            grossAmount3 -= amount;
            amount = Convert.ValueToRoundDecimal(grossAmount4 * discountPercent / 100, decimalNumber, MidpointRounding.AwayFromZero);
            amountDiscount += amount;
            grossAmount4 -= amount;
            amount = Convert.ValueToRoundDecimal(grossAmount5 * discountPercent / 100, decimalNumber, MidpointRounding.AwayFromZero);
            amountDiscount += amount;
            grossAmount5 -= amount;
            amount = Convert.ValueToRoundDecimal(grossAmount6 * discountPercent / 100, decimalNumber, MidpointRounding.AwayFromZero);
            amountDiscount += amount;
            grossAmount6 -= amount;
            return amountDiscount;
        }
        /// <summary>
        /// Works from amounts that already have the discount taken off. It adds each slot's
        /// discount back in place, computed as base × p / (100 − p), and returns the total added.
        /// Example: p = 20 and a base of 80 give 80 × 20 / 80 = 20, so the base becomes 100.
        /// </summary>
        public static decimal CalculateDiscountAmountFromBaseAmounts(decimal discountPercent, ref decimal baseAmount1, ref decimal baseAmount2, ref decimal baseAmount3, ref decimal baseAmount4, ref decimal baseAmount5, ref decimal baseAmount6, int decimalNumber = 2)
        {
            decimal amountDiscount = default(decimal);
            // A percent of 100 or more would make the divisor zero or negative, so the bases stay
            // unchanged and 0 is returned.
            if (discountPercent < 100)
            {
                decimal amount = Convert.ValueToRoundDecimal(baseAmount1 * discountPercent / (100 - discountPercent), decimalNumber, MidpointRounding.AwayFromZero);
                amountDiscount += amount;
                baseAmount1 += amount;
                amount = Convert.ValueToRoundDecimal(baseAmount2 * discountPercent / (100 - discountPercent), decimalNumber, MidpointRounding.AwayFromZero);
                amountDiscount += amount;
                baseAmount2 += amount;
                amount = Convert.ValueToRoundDecimal(baseAmount3 * discountPercent / (100 - discountPercent), decimalNumber, MidpointRounding.AwayFromZero);
                amountDiscount += amount;
                baseAmount3 += amount;
                amount = Convert.ValueToRoundDecimal(baseAmount4 * discountPercent / (100 - discountPercent), decimalNumber, MidpointRounding.AwayFromZero);
                amountDiscount += amount;
                baseAmount4 += amount;
                amount = Convert.ValueToRoundDecimal(baseAmount5 * discountPercent / (100 - discountPercent), decimalNumber, MidpointRounding.AwayFromZero);
                amountDiscount += amount;
                baseAmount5 += amount;
                amount = Convert.ValueToRoundDecimal(baseAmount6 * discountPercent / (100 - discountPercent), decimalNumber, MidpointRounding.AwayFromZero);
                amountDiscount += amount;
                baseAmount6 += amount;
            }
            return amountDiscount;
        }
        /// <summary>
        /// Turns a fixed discount amount into a percent of the summed gross amounts, then subtracts
        /// it from the slots in place. The result is the percent.
        /// </summary>
        public static decimal CalculateDiscountPercentFromGrossAmounts(decimal discountAmount, ref decimal grossAmount1, ref decimal grossAmount2, ref decimal grossAmount3, ref decimal grossAmount4, ref decimal grossAmount5, ref decimal grossAmount6, int decimalNumber = 2)
        {
            decimal discountPercent = default(decimal);
            decimal amountDiscount = discountAmount;
            // When every slot is zero there is nothing to divide by, so the percent stays 0 and no
            // slot changes.
            if (grossAmount1 != 0 || grossAmount2 != 0 || grossAmount3 != 0 || grossAmount4 != 0 || grossAmount5 != 0 || grossAmount6 != 0)
            {
                // The percent is always rounded to 2 decimals, whatever decimalNumber is. Only the
                // per-slot amounts use decimalNumber.
                discountPercent = Convert.ValueToRoundDecimal(amountDiscount * 100 / (grossAmount1 + grossAmount2 + grossAmount3 + grossAmount4 + grossAmount5 + grossAmount6), 2, MidpointRounding.AwayFromZero);
                // Each slot before the last non-zero slot loses its own rounded share, and the
                // last non-zero slot takes whatever discount is left. The total subtracted is
                // therefore exactly discountAmount. Example: a discount of 1 over 1, 1, 1 gives
                // 33.33%, so slot 1 loses 0.33, slot 2 loses 0.33 and slot 3 loses the remaining
                // 0.34.
                if (grossAmount2 == 0 && grossAmount3 == 0 && grossAmount4 == 0 && grossAmount5 == 0 && grossAmount6 == 0) grossAmount1 = grossAmount1 - amountDiscount;
                else
                {
                    decimal amountLine = Convert.ValueToRoundDecimal(grossAmount1 * discountPercent / 100, decimalNumber, MidpointRounding.AwayFromZero);
                    grossAmount1 = grossAmount1 - amountLine;
                    amountDiscount -= amountLine;
                    // Zero slots in the middle get a share of 0 and carry the remainder forward.
                    // Slots after the last non-zero one are never touched.
                    if (grossAmount3 == 0 && grossAmount4 == 0 && grossAmount5 == 0 && grossAmount6 == 0) grossAmount2 = grossAmount2 - amountDiscount;
                    else
                    {
                        amountLine = Convert.ValueToRoundDecimal(grossAmount2 * discountPercent / 100, decimalNumber, MidpointRounding.AwayFromZero);
                        grossAmount2 = grossAmount2 - amountLine;
                        amountDiscount -= amountLine;
                        if (grossAmount4 == 0 && grossAmount5 == 0 && grossAmount6 == 0) grossAmount3 = grossAmount3 - amountDiscount;
                        else
                        {
                            amountLine = Convert.ValueToRoundDecimal(grossAmount3 * discountPercent / 100, decimalNumber, MidpointRounding.AwayFromZero);
                            grossAmount3 = grossAmount3 - amountLine;
                            amountDiscount -= amountLine;
                            if (grossAmount5 == 0 && grossAmount6 == 0) grossAmount4 = grossAmount4 - amountDiscount;
                            else
                            {
                                amountLine = Convert.ValueToRoundDecimal(grossAmount4 * discountPercent / 100, decimalNumber, MidpointRounding.AwayFromZero);
                                grossAmount4 = grossAmount4 - amountLine;
                                amountDiscount -= amountLine;
                                if (grossAmount6 == 0) grossAmount5 = grossAmount5 - amountDiscount;
                                else
                                {
                                    amountLine = Convert.ValueToRoundDecimal(grossAmount5 * discountPercent / 100, decimalNumber, MidpointRounding.AwayFromZero);
                                    grossAmount5 = grossAmount5 - amountLine;
                                    amountDiscount -= amountLine;
                                    grossAmount6 = grossAmount6 - amountDiscount;
                                }
                            }
                        }
                    }
                }
            }
            return discountPercent;
        }
        /// <summary>
        /// Like CalculateDiscountPercentFromGrossAmounts, but the slots already have the discount
        /// taken off. The percent is taken over the sum plus the discount, and the discount is
        /// added back to the slots. Example: bases 45 and 45 with a discount of 10 give 10 × 100 /
        /// 100 = 10%. Slot 1 gets 45 × 10 / 90 = 5 and becomes 50, and slot 2 takes the remaining
        /// 5.
        /// </summary>
        public static decimal CalculateDiscountPercentFromBaseAmounts(decimal discountAmount, ref decimal baseAmount1, ref decimal baseAmount2, ref decimal baseAmount3, ref decimal baseAmount4, ref decimal baseAmount5, ref decimal baseAmount6, int decimalNumber = 2)
        {
            decimal discountPercent = default(decimal);
            decimal amountDiscount = discountAmount;
            if (baseAmount1 != 0 || baseAmount2 != 0 || baseAmount3 != 0 || baseAmount4 != 0 || baseAmount5 != 0 || baseAmount6 != 0)
                if (baseAmount1 + baseAmount2 + baseAmount3 + baseAmount4 + baseAmount5 + baseAmount6 + amountDiscount != 0)
                {
                    discountPercent = Convert.ValueToRoundDecimal(amountDiscount * 100 / (baseAmount1 + baseAmount2 + baseAmount3 + baseAmount4 + baseAmount5 + baseAmount6 + amountDiscount), 2, MidpointRounding.AwayFromZero);
                    // At 100% or more the percent is still returned, but the slots are left
                    // unchanged because the add-back formula would divide by 100 − p ≤ 0.
                    if (discountPercent < 100)
                    {
                        // The last non-zero slot absorbs the remainder, so the amount added across
                        // the slots equals discountAmount exactly.
                        if (baseAmount2 == 0 && baseAmount3 == 0 && baseAmount4 == 0 && baseAmount5 == 0 && baseAmount6 == 0) baseAmount1 = baseAmount1 + amountDiscount;
                        else
                        {
                            decimal amountLine = Convert.ValueToRoundDecimal(baseAmount1 * discountPercent / (100 - discountPercent), decimalNumber, MidpointRounding.AwayFromZero);
                            baseAmount1 = baseAmount1 + amountLine;
                            amountDiscount -= amountLine;
                            if (baseAmount3 == 0 && baseAmount4 == 0 && baseAmount5 == 0 && baseAmount6 == 0) baseAmount2 = baseAmount2 + amountDiscount;
                            else
                            {
                                amountLine = Convert.ValueToRoundDecimal(baseAmount2 * discountPercent / (100 - discountPercent), decimalNumber, MidpointRounding.AwayFromZero);
                                baseAmount2 = baseAmount2 + amountLine;
                                amountDiscount -= amountLine;
                                if (baseAmount4 == 0 && baseAmount5 == 0 && baseAmount6 == 0) baseAmount3 = baseAmount3 + amountDiscount;
                                else
                                {
                                    amountLine = Convert.ValueToRoundDecimal(baseAmount3 * discountPercent / (100 - discountPercent), decimalNumber, MidpointRounding.AwayFromZero);
                                    baseAmount3 = baseAmount3 + amountLine;
                                    amountDiscount -= amountLine;
                                    if (baseAmount5 == 0 && baseAmount6 == 0) baseAmount4 = baseAmount4 + amountDiscount;
                                    else
                                    {
                                        amountLine = Convert.ValueToRoundDecimal(baseAmount4 * discountPercent / (100 - discountPercent), decimalNumber, MidpointRounding.AwayFromZero);
                                        baseAmount4 = baseAmount4 + amountLine;
                                        amountDiscount -= amountLine;
                                        if (baseAmount6 == 0) baseAmount5 = baseAmount5 + amountDiscount;
                                        else
                                        {
                                            amountLine = Convert.ValueToRoundDecimal(baseAmount5 * discountPercent / (100 - discountPercent), decimalNumber, MidpointRounding.AwayFromZero);
                                            baseAmount5 = baseAmount5 + amountLine;
                                            amountDiscount -= amountLine;
                                            baseAmount6 = baseAmount6 + amountDiscount;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            return discountPercent;
        }
        /// <summary>
        /// Returns the net percent a cascade expression removes. Example: "10+5" on 1 gives 1 → 0.9
        /// → 0.855, so 85.5 per hundred and a result of 14.5. With amount 100 and "10+2€", 100 → 90
        /// → 88, so the result is 12. The result is rounded to 6 decimals.
        /// </summary>
        public static decimal CalculateCascadeDiscount(object cascadeExpression, decimal? amount)
        {
            var cascadePercent = 1;
            var base100Percent = 100;
            // A zero or null amount is replaced by 1, so percent-only expressions still give a
            // percent and the division below cannot hit zero. Fixed "#" amounts are then measured
            // against 1.
            if (Convert.ValueToDecimal(amount) == 0)
                amount = cascadePercent;
            var cascadeAmount = CalculateCascadeAmount(cascadeExpression, amount.Value, CascadeCalculationType.Discount);
            var multiplier = base100Percent;
            var cascadeValue = cascadeAmount / amount * base100Percent;
            var cascadeResult = multiplier - cascadeValue;
            return Convert.ValueToRoundDecimal(Convert.ValueToDecimal(cascadeResult), 6, MidpointRounding.AwayFromZero);
        }
        /// <summary>
        /// Same as CalculateCascadeDiscount, but the steps raise the amount and the result is the
        /// percent above 100. Example: "10+5" gives 1.1 then 1.155, so 115.5 − 100 = 15.5.
        /// </summary>
        public static decimal CalculateCascadeIncrement(object cascadeExpression, decimal? amount)
        {
            var cascadePercent = 1;
            var base100Percent = 100;
            if (Convert.ValueToDecimal(amount) == 0)
                amount = cascadePercent;
            var cascadeAmount = CalculateCascadeAmount(cascadeExpression, amount.Value, CascadeCalculationType.Increase);
            var multiplier = base100Percent;
            var cascadeValue = cascadeAmount / amount * base100Percent;
            var cascadeResult = cascadeValue - multiplier;
            return Convert.ValueToRoundDecimal(Convert.ValueToDecimal(cascadeResult), 6, MidpointRounding.AwayFromZero);
        }
        /// <summary>
        /// Each percent applies to the starting amount instead of the running result, so percents
        /// add up instead of compounding. Example: "10+5" gives 1 + 0.10 + 0.05 = 1.15, so the
        /// result is 15.
        /// </summary>
        public static decimal CalculateCascadeAccumulate(object cascadeExpression, decimal? amount)
        {
            var cascadePercent = 1;
            var base100Percent = 100;
            if (Convert.ValueToDecimal(amount) == 0)
                amount = cascadePercent;
            var cascadeAmount = CalculateCascadeAmount(cascadeExpression, amount.Value, CascadeCalculationType.Accumulate);
            var multiplier = base100Percent;
            var cascadeValue = cascadeAmount / amount * base100Percent;
            var cascadeResult = cascadeValue - multiplier;
            return Convert.ValueToRoundDecimal(Convert.ValueToDecimal(cascadeResult), 6, MidpointRounding.AwayFromZero);
        }
        /// <summary>
        /// Walks the tokens from GetCascadeValues while keeping a running result. "+" and "-" set
        /// the sign for the values that follow, and a value containing "#" is a fixed amount added
        /// with that sign. Any other value is a percent of the running result, or of the original
        /// amount when accumulating. An empty expression returns the amount unchanged, so the
        /// callers report 0.
        /// </summary>
        private static decimal CalculateCascadeAmount(object cascadeExpression, decimal amount, CascadeCalculationType cascadeType)
        {
            var expressionText = Convert.ValueToString(cascadeExpression);
            if (string.IsNullOrEmpty(expressionText))
                return amount;
            var expressionValues = GetCascadeValues(expressionText);
            var result = amount;
            // For Discount the base sign is −1, so "+" steps reduce the amount and "-" steps
            // increase it. A leading "-" in a discount expression therefore adds that percent.
            var sign = 1 * (cascadeType == CascadeCalculationType.Discount ? (-1) : 1);
            var signValue = sign;
            foreach (var expressionValue in expressionValues)
            {
                switch (expressionValue)
                {
                    case "+":
                        signValue = sign;
                        continue;
                    case "-":
                        signValue = -sign;
                        continue;
                    default:
                        // The currency symbols were turned into "#" by GetCascadeValues, so this
                        // branch handles fixed amounts such as "2€".
                        if (expressionValue.IndexOf("#") != -1)
                        {
                            result += signValue * Convert.ValueToDecimal(expressionValue.Replace("#", ""));
                            continue;
                        }
                        break;
                }
                if (cascadeType == CascadeCalculationType.Accumulate)
                {
                    result += amount * signValue * (Convert.ValueToDecimal(expressionValue) / 100);
                }
                else
                {
                    result += result * signValue * (Convert.ValueToDecimal(expressionValue) / 100);
                }
            }
            return result;
        }
        /// <summary>
        /// Splits an expression into values and the "+" or "-" operators between them, keeping each
        /// operator as its own token. Example: "10+5-2€" becomes "10", "+", "5", "-", "2#". An
        /// operator at the start gives no empty value before it, because blank pieces are dropped.
        /// </summary>
        private static List<string> GetCascadeValues(string expression)
        {
            var cascadeValues = new List<string>();
            var culture = CultureInfo.CurrentCulture;
            // Both "." and "," are rewritten to the current culture's currency decimal separator,
            // so "7.5" and "7,5" are read the same under either culture.
            if (culture.NumberFormat.CurrencyDecimalSeparator == ",")
                expression = expression.Replace(".", ",");
            if (culture.NumberFormat.CurrencyDecimalSeparator == ".")
                expression = expression.Replace(",", ".");
            expression = expression.Replace("€", "#");
            expression = expression.Replace("$", "#");
            var index = -1;
            do
            {
                // Each pass cuts the text just after the first operator. The loop ends when no
                // operator remains, after adding any non-blank remainder as the last value.
                index = expression.IndexOfAny(new char[] { '+', '-' });
                if (index != -1)
                {
                    var value = expression.Substring(0, index).Trim();
                    if (!string.IsNullOrWhiteSpace(value))
                        cascadeValues.Add(value);
                    value = expression.Substring(index, 1);
                    cascadeValues.Add(value);
                    expression = expression.Substring(index + 1);
                }
                else if (!string.IsNullOrWhiteSpace(expression))
                {
                    cascadeValues.Add(expression);
                }
            } while (index != -1);
            return cascadeValues;
        }
        /// <summary>
        /// Creates a new Analytical and fills it from the row through Data.SetValuesToModel.
        /// </summary>
        public static Analytical AnalyticalFromDataRow(DataRow row)
        {
            var analytical = new Analytical();
            Data.SetValuesToModel(row, analytical, null, null);
            return analytical;
        }
        /// <summary>
        /// Writes an Analytical back into a row. Id is written only when it has a value, and the
        /// optional link column is written with linkId, which may be null. The remaining properties
        /// are copied afterwards.
        /// </summary>
        public static void AnalyticalToDataRow(Analytical analytical, DataRow row, string linkField = null, long? linkId = null)
        {
            if (analytical.Id.HasValue)
                Data.SetValue(row, "Id", analytical.Id, true, CutTypeString.FromRightNotExceedFieldSize, true);
            if (linkField != null)
                Data.SetValue(row, linkField, linkId, true, CutTypeString.FromRightNotExceedFieldSize, false);
            // The Id property name is passed in the list given to SetValuesFromModel, next to the
            // conditional Id write above.
            Data.SetValuesFromModel(row, analytical, new List<string>() { nameof(analytical.Id) }, null);
        }
        /// <summary>
        /// Validates each entry in order. The first entry that fails throws, so later entries are
        /// not checked.
        /// </summary>
        public static void ValidateAnalytical(List<Analytical> analytical)
        {
            foreach (var item in analytical)
            {
                ValidateAnalytical(item);
            }
        }
        /// <summary>
        /// An entry passes when at least one of the eight dimension codes is not blank. When all
        /// eight are null, empty or whitespace, a HandledException with the resource message is
        /// thrown.
        /// </summary>
        public static void ValidateAnalytical(Analytical analytical)
        {
            if (string.IsNullOrWhiteSpace(analytical.Dimension1Code)
                && string.IsNullOrWhiteSpace(analytical.Dimension2Code)
                && string.IsNullOrWhiteSpace(analytical.Dimension3Code)
                && string.IsNullOrWhiteSpace(analytical.Dimension4Code)
                && string.IsNullOrWhiteSpace(analytical.Dimension5Code)
                && string.IsNullOrWhiteSpace(analytical.Dimension6Code)
                && string.IsNullOrWhiteSpace(analytical.Dimension7Code)
                && string.IsNullOrWhiteSpace(analytical.Dimension8Code))
            {
                throw new Exceptions.HandledException(Properties.Resources.Analytical_MessageAllLinesRequiredDimensions);
            }
        }
        /// <summary>
        /// Returns the first item matching the given logistic on all nine fields, or null when
        /// items is null or nothing matches.
        /// </summary>
        public static LineLogistic FindLogistic(LineLogistic logistic, List<LineLogistic> items)
        {
            if (items == null)
                return null;
            return items.FirstOrDefault(item =>
            {
                // String fields are compared after Convert.ValueToString with OrdinalIgnoreCase,
                // so codes, batch, serial number, reference and location match regardless of
                // letter case.
                if (!Convert.ValueToString(item.PhysicalUnitCode).Equals(Convert.ValueToString(logistic.PhysicalUnitCode), StringComparison.OrdinalIgnoreCase))
                    return false;
                if (!item.PhysicalUnitRatio.Equals(logistic.PhysicalUnitRatio))
                    return false;
                if (!Convert.ValueToString(item.Batch).Equals(Convert.ValueToString(logistic.Batch), StringComparison.OrdinalIgnoreCase))
                    return false;
                if (!Convert.ValueToString(item.SerialNumber).Equals(Convert.ValueToString(logistic.SerialNumber), StringComparison.OrdinalIgnoreCase))
                    return false;
                if (!Convert.ValueToString(item.Reference).Equals(Convert.ValueToString(logistic.Reference), StringComparison.OrdinalIgnoreCase))
                    return false;
                // The ratio and the three dates use Equals, so they must match exactly. Time parts
                // of the dates count.
                if (!item.DateExpiration.Equals(logistic.DateExpiration))
                    return false;
                if (!item.DateProduction.Equals(logistic.DateProduction))
                    return false;
                if (!item.DateEntry.Equals(logistic.DateEntry))
                    return false;
                if (!Convert.ValueToString(item.LocationStoreCode).Equals(Convert.ValueToString(logistic.LocationStoreCode), StringComparison.OrdinalIgnoreCase))
                    return false;
                return true;
            });
        }
        /// <summary>
        /// Selects how CalculateCascadeAmount applies steps. Discount flips the sign of every step,
        /// Increase compounds on the running result, and Accumulate applies each percent to the
        /// starting amount.
        /// </summary>
        private enum CascadeCalculationType { Accumulate, Increase, Discount }
    }
}
