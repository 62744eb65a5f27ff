/*
 * Checks and completes bank identifiers. ValidateBIC and ValidateIBAN return null when the input
 * passes and otherwise a resource message naming the problem, while CalculateIBAN returns the
 * input with its check digits recomputed. Both IBAN methods use SEPAConvertToNumeric, which turns
 * letters into two-digit numbers, and SEPAIsCountryCorrect for the country prefix.
 */
using System;
using Welvitia.Core.Exceptions;

using Welvitia.Core;
namespace Welvitia.Core.Configuration
{
    public class UtilsBanks
    {
        public static string ValidateBIC(string bic)
        {
            bic = Strings.ValidateLetterOrDigit(bic.Trim().ToUpper());
            // The input is trimmed, upper-cased and passed through ValidateLetterOrDigit before
            // the 8 to 11 length check, and the country is read from the fifth and sixth
            // characters of that result.
            if (bic.Length > 11 | bic.Length < 8)
                return Properties.Resources.ValidateBIC_InvalidLength;

            if (!SEPAIsCountryCorrect(bic.Substring(4, 2)))
                return Properties.Resources.ValidateBIC_InvalidCountry;

            return null;
        }

        public static string ValidateIBAN(string iban)
        {
            iban = Strings.ValidateLetterOrDigit(iban.Trim().ToUpper());
            if (iban.Length > 34 | iban.Length < 5)
                return Properties.Resources.ValidateIBAN_InvalidLength;

            string control = iban.Substring(2, 2);
            if (!Microsoft.VisualBasic.Information.IsNumeric(control))
                return Properties.Resources.ValidateIBAN_InvalidFormat;

            if (!SEPAIsCountryCorrect(iban.Substring(0, 2)))
                return Properties.Resources.ValidateIBAN_InvalidCountry;

            // Comprobamos
            byte division = 18;
            // The IBAN is rearranged as body, then country letters, then "00" in place of the
            // check digits. It is made numeric and space-padded to 90 so the loop can take
            // 18-character pieces, and the loop stops once only padding remains.
            string rawData = SEPAConvertToNumeric(iban.Substring(4) + iban.Substring(0, 2) + "00").PadRight(90, ' ');
            short? modulo = null;
            string value;

            while (rawData.Trim().Length != 0)
            {
                value = rawData.Substring(0, division).Trim();
                rawData = rawData.Substring(division);
                modulo = Convert.ValueToInt16(Decimal.Parse(Convert.ValueToString(modulo) + value) % 97);
            }
            // The check digits are 98 minus the remainder, so a remainder of 7 gives 91, which
            // must equal the two digits after the country code.
            modulo = Convert.ValueToInt16(98 - modulo);

            if (Convert.ValueToInt16(control) != modulo)
                return string.Format(Properties.Resources.ValidateIBAN_InvalidDigitControl, iban.Substring(0, 2) + modulo.Value.ToString("00"));

            return null;
        }

        public static string CalculateIBAN(string iban)
        {
            iban = Strings.ValidateLetterOrDigit(iban.Trim().ToUpper());
            if (iban.Length >= 5 & iban.Length <= 34)
            {
                string control = iban.Substring(2, 2);
                if (Microsoft.VisualBasic.Information.IsNumeric(control))
                {
                    if (SEPAIsCountryCorrect(iban.Substring(0, 2)))
                    {
                        string checker;

                        // Comprobamos
                        checker = SEPAConvertToNumeric(iban.Substring(4) + iban.Substring(0, 2) + "00");
                        // Mod 97 piece by piece over the whole numeric form: each step prepends the
                        // previous remainder to the next 18 digits, so the decimal never overflows.
                        short newControl = 0;
                        for (int start = 0; start < checker.Length; start += 18)
                            newControl = Convert.ValueToInt16(Convert.ValueToDecimal(newControl.ToString() + checker.Substring(start, Math.Min(18, checker.Length - start))) % 97);
                        newControl = Convert.ValueToInt16(98 - newControl);
                        iban = iban.Substring(0, 2) + newControl.ToString("00") + iban.Substring(4);
                    }
                }
            }

            return iban;
        }

        public static string SEPAConvertToNumeric(string iban)
        {
            // Replaces each letter A to Z (character code counter plus 55, from 65 to 90) with its
            // number 10 to 35, so "ES" becomes "1428".
            for (int counter = 10; !(counter > 35); counter++)
                iban = iban.Replace(System.Convert.ToChar(counter + 55).ToString(), counter.ToString());

            return iban;
        }

        public static bool SEPAIsCountryCorrect(string countryCode)
        {
            // Only a two-character code is checked, each character against codes 65 to 90 (A to
            // Z), and a code of any other length returns true.
            if (countryCode.Length == 2)
            {
                if (Convert.ToAscII(countryCode.Substring(0, 1)) < 65 || Convert.ToAscII(countryCode.Substring(0, 1)) > 90)
                    return false;

                if (Convert.ToAscII(countryCode.Substring(1, 1)) < 65 || Convert.ToAscII(countryCode.Substring(1, 1)) > 90)
                    return false;
            }

            return true;
        }
    }
}
