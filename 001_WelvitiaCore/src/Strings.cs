using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Welvitia.Core
{
    /// <summary>
    /// Métodos para manejar cadenas de texto. Un texto null se trata como vacío.
    /// </summary>
    public static class Strings
    {
        public static bool Equals(string a, string b, StringComparison comparison)
        {
            return string.Equals(a, b, comparison);
        }

        /// <summary>
        /// Como String.Substring, pero sin excepción cuando el texto es más corto.
        /// </summary>
        public static string Substring(string value, int start, int length)
        {
            value = Convert.ValueToString(value);
            if (start >= value.Length) return string.Empty;

            return value.Substring(start, Math.Min(length, value.Length - start));
        }

        /// <summary>
        /// Quita el inicio indicado si el texto empieza por él (sin distinguir mayúsculas): "System.Int32" sin "system." da "Int32".
        /// </summary>
        public static string SubstringStartsWith(string value, string start)
        {
            value = Convert.ValueToString(value);

            return value.StartsWith(start, StringComparison.OrdinalIgnoreCase) ? value.Substring(start.Length) : value;
        }

        /// <summary>
        /// Quita el final indicado si el texto acaba en él (sin distinguir mayúsculas): "http://host/" sin "/" da "http://host".
        /// </summary>
        public static string SubstringEndsWith(this string value, string end)
        {
            value = Convert.ValueToString(value);

            return value.EndsWith(end, StringComparison.OrdinalIgnoreCase) ? value.Substring(0, value.Length - end.Length) : value;
        }

        /// <summary>
        /// Quita el inicio y el final que envuelven al texto, p. ej. los paréntesis de "(SELECT ...)".
        /// </summary>
        /// <param name="repeat">Quita también los siguientes pares que lo envuelvan: "((a))" da "a".</param>
        public static string SubstringWith(string value, string start, string end, bool repeat)
        {
            value = Convert.ValueToString(value);
            while (value.Length >= start.Length + end.Length
                && value.StartsWith(start, StringComparison.OrdinalIgnoreCase)
                && value.EndsWith(end, StringComparison.OrdinalIgnoreCase))
            {
                value = value.Substring(start.Length, value.Length - start.Length - end.Length);
                if (!repeat) break;
            }

            return value;
        }

        /// <summary>
        /// Texto entre la primera aparición del inicio y la última del final: "'abc'" entre "'" y "'" da "abc".
        /// </summary>
        public static string SubstringBetween(string value, string start, string end)
        {
            value = Convert.ValueToString(value);
            int from = value.IndexOf(start, StringComparison.Ordinal);
            if (from < 0) return string.Empty;
            from += start.Length;
            int to = value.LastIndexOf(end, StringComparison.Ordinal);
            if (to < from) return string.Empty;

            return value.Substring(from, to - from);
        }

        public static string Repeat(int count, string value)
        {
            return string.Concat(Enumerable.Repeat(value, Math.Max(count, 0)));
        }

        public static string[] Split(string value, string separator)
        {
            return Convert.ValueToString(value).Split(new[] { separator }, StringSplitOptions.None);
        }

        public static string[] SplitTrim(string value, string separator)
        {
            return Split(value, separator).Select(item => item.Trim()).ToArray();
        }

        /// <summary>
        /// Divide el texto por el separador salvo dentro del calificador: "a,'b,c'" da "a" y "'b,c'".
        /// </summary>
        /// <param name="removeQualifier">Quita los calificadores de las partes ("b,c").</param>
        public static string[] SplitText(string value, string separator, string qualifier, bool removeQualifier)
        {
            value = Convert.ValueToString(value);
            List<string> parts = new List<string>();
            StringBuilder part = new StringBuilder();
            bool qualified = false;
            int i = 0;
            while (i < value.Length)
            {
                if (!string.IsNullOrEmpty(qualifier) && string.CompareOrdinal(value, i, qualifier, 0, qualifier.Length) == 0)
                {
                    qualified = !qualified;
                    if (!removeQualifier) part.Append(qualifier);
                    i += qualifier.Length;
                }
                else if (!qualified && !string.IsNullOrEmpty(separator) && string.CompareOrdinal(value, i, separator, 0, separator.Length) == 0)
                {
                    parts.Add(part.ToString());
                    part.Clear();
                    i += separator.Length;
                }
                else
                {
                    part.Append(value[i]);
                    i++;
                }
            }
            parts.Add(part.ToString());

            return parts.ToArray();
        }

        public static List<string> ToListOfString(string value, string separator)
        {
            if (string.IsNullOrEmpty(value)) return new List<string>();

            return Split(value, separator).ToList();
        }

        public static string FromListOfString(List<string> values, string separator)
        {
            return values == null ? string.Empty : string.Join(separator, values);
        }

        /// <summary>
        /// Separa un texto "clave;texto" en sus dos partes, sin espacios alrededor.
        /// </summary>
        /// <param name="textFromKey">Sin separador, el texto es la clave (si no, queda vacío).</param>
        public static void GetValuesFromKeyText(string keyText, out string key, out string text, string separator, bool textFromKey)
        {
            keyText = Convert.ValueToString(keyText);
            int index = keyText.IndexOf(separator, StringComparison.Ordinal);
            key = (index < 0 ? keyText : keyText.Substring(0, index)).Trim();
            if (index < 0)
                text = textFromKey ? key : string.Empty;
            else
                text = keyText.Substring(index + separator.Length).Trim();
        }

        /// <summary>
        /// El texto de un "clave;texto", o la clave si no tiene texto.
        /// </summary>
        public static string GetTextFromKeyText(string keyText, string separator)
        {
            GetValuesFromKeyText(keyText, out string key, out string text, separator, true);

            return text;
        }

        /// <summary>
        /// Deja sólo las letras y los dígitos: "ES91 2100-0418" da "ES9121000418".
        /// </summary>
        public static string ValidateLetterOrDigit(string value)
        {
            return new string(Convert.ValueToString(value).Where(char.IsLetterOrDigit).ToArray());
        }

        /// <summary>
        /// Descodifica las entidades HTML (&amp;lt; &amp;amp; &amp;#225; ...).
        /// </summary>
        public static string DecodeFromHtml(string html)
        {
            return System.Net.WebUtility.HtmlDecode(html);
        }
    }
}
