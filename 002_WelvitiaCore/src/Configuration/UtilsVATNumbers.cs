using Welvitia.Core;
using Welvitia.Core.Exceptions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Welvitia.Core.Configuration
{
    /// <summary>
    /// EU VAT number format checks, plus checksum rules for Spanish NIF and CIF.
    /// </summary>
    public class UtilsVATNumbers
    {

        /// <summary>
        /// Obtiene el diccionario, clave, valor, con los paises 
        /// y le expresion regular correspondiente a los paises 
        /// europeos para el CIF
        /// </summary>
        /// <returns></returns>
        private static Dictionary<string, string> GetCountriesForVATNumberEuropean()
        {
            // Keys use ISO codes (GR for Greece), while the Greek pattern expects the EL prefix
            // used in VAT numbers.
            Dictionary<string, string> dicCountries = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            dicCountries.Add("AT", @"(^(AT)(U\d{8}$))|");                           // Österreich (Austria)
            dicCountries.Add("BE", @"(^(BE)(\d{10}$))|");                           // Belgien (Bélgica)
            dicCountries.Add("BG", @"(^(BG)(\d{9,10}$))|");                         // България (Bulgaria)
            // Inside a character class "|" is a literal, so [0-5|9] also accepts a pipe.
            dicCountries.Add("CY", @"(^(CY)([0-5|9]\d{7}[A-Z]$))|");                // Κύπρος (Chipre)
            // The trailing "?" makes the digits optional, so a bare "CZ" matches.
            dicCountries.Add("CZ", @"(^(CZ)(\d{8,10})?$)|");                        // Česká republika (República Checa)
            dicCountries.Add("DE", @"(^(DE)([1-9]\d{8}$))|");                       // Deutschland (Alemania)
            dicCountries.Add("DK", @"(^(DK)(\d{8}$))|");                            // Danmark (Dinamarca)
            dicCountries.Add("EE", @"(^(EE)(\d{9}$))|");                            // Eesti (Estonia)
            dicCountries.Add("GR", @"(^(EL)(\d{9}$))|");                            // Ελλάδα (Grecia)
            dicCountries.Add("ES", @"(^(ES)([0-9A-Z][0-9]{7}[0-9A-Z]$))|");         // España (España)
            dicCountries.Add("FI", @"(^(FI)(\d{8}$))|");                            // Suomi (Finlandia)
            dicCountries.Add("FR", @"(^(FR)([0-9A-Z]{2}[0-9]{9}$))|");              // France (Francia)
            dicCountries.Add("HR", @"(^(HR)(\d{11}$))|");                           // Hrvatska (Croacia)
            dicCountries.Add("HU", @"(^(HU)(\d{8}$))|");                            // Magyarország (Hungría)
            dicCountries.Add("IE", @"(^(IE)([0-9A-Z\*\+]{7}[A-Z]{1,2}$))|");        // Éire (Irlanda)
            dicCountries.Add("IT", @"(^(IT)(\d{11}$))|");                           // Italia (Italia)
            dicCountries.Add("LT", @"(^(LT)(\d{9}$|\d{12}$))|");                    // Lietuva (Lituania)
            dicCountries.Add("LU", @"(^(LU)(\d{8}$))|");                            // Luxemburg (Luxemburgo)
            dicCountries.Add("LV", @"(^(LV)(\d{11}$))|");                           // Latvija (Letonia)
            dicCountries.Add("MT", @"(^(MT)([1-9]\d{7}$))|");                       // Malta (Malta)
            dicCountries.Add("NL", @"(^(NL)(\d{9}B\d{2}$))|");                      // Nederland (Países Bajos)
            dicCountries.Add("PL", @"(^(PL)(\d{10}$))|");                           // Polska (Polonia)
            dicCountries.Add("PT", @"(^(PT)(\d{9}$))|");                            // Portugal (Portugal)
            dicCountries.Add("RO", @"(^(RO)([1-9]\d{1,9}$))|");                     // România (Rumania)
            dicCountries.Add("SE", @"(^(SE)(\d{12}$))|");                           // Sverige (Suecia)
            dicCountries.Add("SI", @"(^(SI)([1-9]\d{7}$))|");                       // Slovenija (Eslovenia)
            // This last pattern has no trailing "|", so the joined alternation does not end with
            // an empty branch that would match every input; keep it last if entries are added.
            dicCountries.Add("SK", @"(^(SK)([1-9]\d[(2-4)|(6-9)]\d{7}$))");          // Slovensko (Eslovaquia)
            return dicCountries;
        }

        /// <summary>
        /// Convierte el codigo de pais al usado en la gestion 
        /// de las facturas electronicas a traves del sistema 
        /// del SAT
        /// </summary>
        /// <param name="countryCode">Codigo de pais</param>
        /// <returns>CountryCodeFiscalAEAT</returns>
        private static string CountryCodeToFiscalCountryCode(string countryCode)
        {
            if (countryCode.Equals("GR", StringComparison.InvariantCultureIgnoreCase))
                countryCode = "EL";

            return countryCode;
        }

        /// <summary>
        /// Convierte el codigo de pais usado en la gestion 
        /// de las facturas electronicas a traves del sistema 
        /// del SAT al codigo de pais
        /// </summary>
        /// <param name="countryCode">Codigo de pais fiscal</param>
        /// <returns>Codigo de pais</returns>
        private static string CountryCodeFromFiscalCountryCode(string countryCode)
        {
            if (countryCode.Equals("EL", StringComparison.InvariantCultureIgnoreCase))
                countryCode = "GR";

            return countryCode;
        }

        /// <summary>
        /// Devuelve vrdadero o falso para comprobar si ese pais 
        /// es europeo para determinar el CIF correcto
        /// </summary>
        /// <param name="countryCode"></param>
        /// <returns></returns>
        private static bool IsCountryCodeForVATNumberEuropean(string countryCode)
        {
            // The dictionary is rebuilt on every call.
            var codListEuropean = GetCountriesForVATNumberEuropean();

            if (string.IsNullOrEmpty(countryCode))
                return false;

            return codListEuropean.ContainsKey(countryCode);
        }

        /// <summary>
        /// Obtiene el pais de los dos primeros 
        /// caracteres del cif que se le pasa
        /// </summary>
        /// <param name="vatNumber"></param>
        /// <returns></returns>
        public static string CountryCodeFromVATNumberEuropean(string vatNumber)
        {
            // EL maps to GR so Greek numbers are found in the dictionary; a null vatNumber throws.
            string countryCode = null;

            if (vatNumber.Length >= 2)
            {
                countryCode = vatNumber.Substring(0, 2);
                countryCode = CountryCodeFromFiscalCountryCode(countryCode);

                if (!IsCountryCodeForVATNumberEuropean(countryCode))
                {
                    countryCode = null;
                }
            }

            return countryCode;
        }

        /// <summary>
        /// Valida el pais y el Vat number europeo
        /// La validacion depende de si se proporciona el pais o no
        /// </summary>
        /// <param name="vatNumber"></param>
        public static void ValidateCountryAndVATNumberEuropean(string companyCountryCode, string countryCode, string vatNumber)
        {
            // When the two country codes match, vatNumber must come without a prefix and the
            // prefix is added here; otherwise vatNumber must already start with an EU code.
            string vatToValidate = vatNumber;

            //Pais indicado
            if (Strings.Equals(companyCountryCode, countryCode, StringComparison.OrdinalIgnoreCase))
            {
                if (!IsCountryCodeForVATNumberEuropean(countryCode))
                {
                    throw new HandledException(string.Format(Properties.Resources.ValidateVatNumber_InvalidCountryEuropean, Formats.NameInMessage(countryCode)));
                }

                if (vatNumber.StartsWith(companyCountryCode, StringComparison.OrdinalIgnoreCase))
                {
                    throw new HandledException(string.Format(Properties.Resources.ValidateVatNumber_InvalidBeginsWithCompanyCountryCode, Formats.NameInMessage(vatNumber), Formats.CodeInMessage(companyCountryCode)));
                }

                vatToValidate = CountryCodeToFiscalCountryCode(countryCode) + vatNumber;
            }
            //Sin pais
            else
            {
                string countryCodeFromVat = CountryCodeFromVATNumberEuropean(vatNumber);

                if (!IsCountryCodeForVATNumberEuropean(countryCodeFromVat))
                {
                    throw new HandledException(string.Format(Properties.Resources.ValidateVatNumber_InvalidNotBeginsWithEuropeanCountryCode, Formats.NameInMessage(vatNumber)));
                }
            }

            if (!ValidateVATNumberEuropean(vatToValidate))
            {
                throw new HandledException(string.Format(Properties.Resources.ValidateVatNumber_InvalidFormatVatNumberForCountry, Formats.NameInMessage(vatNumber), Formats.CodeInMessage(countryCode)));
            }

            // Spanish numbers must also pass the national checksum after the format check.
            if (vatToValidate.StartsWith("ES", StringComparison.OrdinalIgnoreCase))
            {
                string nif = Strings.SubstringStartsWith(vatToValidate, "ES");

                if (!ValidateVATNumberSpanish(nif))
                {
                    throw new HandledException(string.Format(Properties.Resources.ValidateVatNumber_InvalidFormatVatNumberForCountry, Formats.NameInMessage(vatNumber), Formats.CodeInMessage(countryCode)));
                }
            }
        }

        /// <summary>
        /// Valida un numero de NIF europeo, comprueba todos los paises europeos
        /// </summary>
        /// <param name="vatNumber">Númeo CIF</param>
        /// <returns>True(si es correcto), False (si es incorrecto)</returns>
        public static bool ValidateVATNumberEuropean(string vatNumber)
        {
            //Comprobamos que el cif que se le pasa corresponda con un pais europeo
            string countryCode = CountryCodeFromVATNumberEuropean(vatNumber);
            if (!IsCountryCodeForVATNumberEuropean(countryCode))
                return false;

            //De acuerdo con el codigo del pais cumplimos la expresion resultante
            StringBuilder regExpCountry = new StringBuilder();

            // All country patterns are joined into one alternation; each is anchored to its own
            // prefix, so only the matching country's branch can succeed.
            foreach (KeyValuePair<string, string> pair in GetCountriesForVATNumberEuropean())
            {
                regExpCountry.Append(pair.Value);
            }

            // Comprobamos la expresion regular del pais seleccionado
            Match countryMatch = Regex.Match(vatNumber, regExpCountry.ToString(), RegexOptions.IgnoreCase | RegexOptions.IgnorePatternWhitespace);
            return countryMatch.Success;
        }


        /// <summary>
        /// Valida el número de CIF Español 
        /// </summary>
        public static bool ValidateVATNumberSpanish(string vatNumber)
        {

            // Numbers starting with a digit or X, Y, Z, K, L, M and ending in a letter are treated
            // as personal NIFs; everything else goes to the company CIF check.
            if (IsVATNumberSpanishForPerson(vatNumber))
                return ValidateVATNumberSpanishForPerson(vatNumber);
            else
                return ValidateVATNumberSpanishForCompany(vatNumber);

        }

        /// <summary>
        /// Comprueba si el VAT Number español corresponde a una persona
        /// </summary>
        public static bool IsVATNumberSpanishForPerson(string vatNumber)
        {

            if (string.IsNullOrWhiteSpace(vatNumber))
                return false;


            string regula = @"^[XYZKLM\d].*[a-zA-Z]$";
            return Regex.IsMatch(vatNumber, regula);

        }

        /// <summary>
        /// Valida los VAT Number para personas
        /// </summary>
        public static bool ValidateVATNumberSpanishForPerson(string vatNumber)
        {
            try
            {

                //Preparamos el cif para comprobarlo despojándonos de los posibles guiones, barras y espacios en blanco que pueda llevar
                vatNumber = vatNumber.Replace(" ", "");
                vatNumber = vatNumber.Replace(".", "");
                vatNumber = vatNumber.Replace("-", "");

                if (!string.IsNullOrEmpty(vatNumber))
                {
                    //Extraemos el ultimo caracter del NIF
                    string NIF_digit = vatNumber.Substring(vatNumber.Length - 1, 1).ToUpper();

                    //Creamos una sub-cadena con los caracteres a excepcion del último
                    string NIF_number = vatNumber.Substring(0, vatNumber.Length - 1);

                    //Extraemos el primer caracter del número, el cuál debe corresponder a un número, K, L o M, que no se incluyen 
                    //en la fórmula de cálculo. 
                    //Pero en caso de ser uno de los caracteres especiales X, Y o Z si que debemos sustituirlos por 0, 1 o 2 primeramente.
                    string NIF_firstDigit = vatNumber.Substring(0, 1).ToUpper();

                    // X, Y and Z become 0, 1 and 2; K, L and M are dropped with no replacement.
                    if (!Microsoft.VisualBasic.Information.IsNumeric(NIF_firstDigit))
                    {
                        //Al analizar el primer caracter despojamos a la NIF_number de este y continuamos con las operaciones de cálculo.
                        NIF_number = NIF_number.Substring(1);
                        switch (NIF_firstDigit)
                        {
                            case "X":
                                NIF_number = "0" + NIF_number;
                                break;
                            case "Y":
                                NIF_number = "1" + NIF_number;
                                break;
                            case "Z":
                                NIF_number = "2" + NIF_number;
                                break;
                            case "K":
                            case "L":
                            case "M":
                                break;
                            default:
                                return false;
                        }
                    }

                    if (Microsoft.VisualBasic.Information.IsNumeric(NIF_number))
                    {
                        //Exportamos la letra que corresponde al número, mediante la fórmula
                        string verify = "TRWAGMYFPDXBNJZSQVHLCKE".Substring(Convert.ValueToInt32(NIF_number) % 23, 1);

                        return NIF_digit == verify;
                    }

                }

                //Si no rellenamos el cuadro NIF
                return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Valida los VAT Number para empresas
        /// </summary>
        public static bool ValidateVATNumberSpanishForCompany(string vatNumber)
        {
            try
            {
                //Preparamos el cif para comprobarlo despojándonos de los posibles guiones, barras y espacios en blanco que pueda llevar
                vatNumber = vatNumber.Replace(" ", "");
                vatNumber = vatNumber.Replace(".", "");
                vatNumber = vatNumber.Replace("-", "");
                if (string.IsNullOrEmpty(vatNumber)) return false;

                vatNumber = vatNumber.Trim().ToUpper();
                // A CIF is exactly one letter, seven digits and one control character.
                if (!(vatNumber.Length == 9)) return false;

                string controlCode = vatNumber.Substring(0, 1);

                //Comprobamos que la letra del control se corresponde con los carácteres permitidos
                string codesCorrect = "ABCDEFGHJNPQRSUVW";
                if (codesCorrect.IndexOf(controlCode) == -1)
                {
                    //Letras correctas: ABCDEFGHJNPQRSUVW
                    return false;
                }

                #region "Seccion 1: Calcular el componente doble de los componentes pares"
                int suma1 = 0;
                int suma2 = 0;

                //Recogemos los 7 números del CIF y los añadimos a un string sin su primer caracter, que es la C de control
                string codes = vatNumber.Substring(0, 8);
                string codeNumbers = codes.Substring(1, 7);

                //Después multiplicamos la posición de los componentes pares por 2 y lo añadimos a una suma.
                for (int i = 0; i <= codeNumbers.Length - 1; i = i + 2)
                {
                    //Empezamos por 0
                    if (i < 6)
                    {
                        suma2 = suma2 + System.Convert.ToInt32(codeNumbers[i + 1].ToString());
                    }
                    int calcSum = 2 * System.Convert.ToInt32(codeNumbers[i].ToString());
                    suma1 = suma1 + calcSum % 10 + calcSum / 10;
                }

                #endregion

                #region "Sección 2: Calcular el control"

                int codeSum = suma1 + suma2;
                // The inner modulo yields the complement to the next multiple of ten; the outer
                // modulo turns 10 into 0.
                codeSum = (10 - codeSum % 10) % 10;

                string controlEnd = "";

                switch (controlCode)
                {
                    case "N":
                    case "P":
                    case "Q":
                    case "R":
                    case "S":
                    case "W":
                        char[] yearChar = new char[] { 'J', 'A', 'B', 'C', 'D', 'E', 'F', 'G', 'H', 'I' };
                        controlEnd = yearChar[codeSum].ToString();
                        break;
                    default:
                        controlEnd = codeSum.ToString();
                        // C, D, F, G, J, U y V admiten como control un dígito o una letra
                        if ("CDFGJUV".IndexOf(controlCode) != -1 && char.IsLetter(vatNumber[8]))
                            controlEnd = "JABCDEFGHI"[codeSum].ToString();
                        break;
                }

                #endregion

                return controlEnd.Equals(vatNumber.Substring(8, 1));
            }
            catch
            {
                return false;
            }
        }

    }
}
