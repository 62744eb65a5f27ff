/*
 * Evaluates arithmetic formulas whose operands may be names. ReplaceFormulaParts swaps each name
 * for a number taken from KeyValuePairs or, failing that, from a ValueRequested handler.
 * ComputeFormula then normalises the separators and passes the text to DataTable.Compute. The
 * separators are read once, from the thread culture, in the constructor.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;

namespace Welvitia.Core.Tools
{
    public class MathParser : IDisposable
    {
        Dictionary<string, decimal?> keyValuePairs;

        DataTable dt;

        public Dictionary<string, decimal?> KeyValuePairs
        {
            get { return keyValuePairs; }
            set { keyValuePairs = value; }
        }

        /// <summary>
        /// When true, a DivideByZeroException from Compute is rethrown; when false, ComputeFormula
        /// returns null instead.
        /// </summary>
        public bool DivideByZeroException { get; set; } = true;

        string decimalSeparator = ",";
        string groupSeparator = ".";



        public MathParser()
        {
            decimalSeparator = Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator;
            groupSeparator = Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator;
            dt = new DataTable();
        }

        public decimal? ComputeFormula(string formula)
        {
            string sentence = string.Empty;

            sentence = ReplaceFormulaParts(formula);

            decimal? result = null;

            try
            {
                // Group separators are removed before the decimal separator becomes ".", so the
                // order matters: under en-US, "1,234.5" becomes "1234.5", which Compute reads in
                // invariant form.
                result = Convert.ValueToDecimalNullable(dt.Compute(sentence.Replace(groupSeparator, string.Empty).Replace(decimalSeparator, "."), null));
            }
            catch (DivideByZeroException)
            {
                if (DivideByZeroException)
                    throw;

                result = null;
            }
            
            return result;
        }

        public string ReplaceFormulaParts(string formula, bool skipNullValues = false)
        {
            char[] delimiters = new char[] { '+', '-', '*', '/', '(', ')' };
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            var items = SplitAndKeep(formula, delimiters).ToList<string>();

            foreach (string item in items)
            {
                // Only text that is not an operator, parenthesis, blank or number counts as a
                // name; e.g. "a+(b*2)" splits into a, +, (, b, *, 2, ) and only a and b are looked
                // up.
                if (!delimiters.Contains<char>(item[0]) && !string.IsNullOrWhiteSpace(item) && !Convert.ValueIsNumeric(item))
                {
                    decimal? value = null;
                    if (KeyValuePairs != null)
                        value = KeyValuePairs.Where(c => c.Key == item.Trim()).FirstOrDefault().Value;
                    if (value == null)
                    {
                        RequestedFormulaValueArgs e = new RequestedFormulaValueArgs();
                        e.FormulaPart = item.Trim();
                        OnValueRequest(e);
                        value = e.Value;
                    }


                    if (value != null)
                    {
                        // A negative value after + or - is wrapped in parentheses, so a - b with b
                        // = -3 gives a -(-3) rather than two adjacent minus signs.
                        if (value < 0 && (sb.ToString().TrimEnd().EndsWith("-") || sb.ToString().TrimEnd().EndsWith("+")))
                        {
                            sb.Append("(" + value.Value.ToString(Formats.NumberPattern(2, true, false, false)) + ")");
                        }
                        else
                        {
                            sb.Append(value.Value.ToString(Formats.NumberPattern(2, true, false, false)));
                        }
                    }
                    else
                    {
                        // An unresolved name throws, with the trimmed name as the parameter name,
                        // unless skipNullValues keeps the name verbatim.
                        if (!skipNullValues)
                        {
                            throw new ArgumentNullException(item?.Trim());
                        }
                        else
                            sb.Append(item);
                    }

                }
                else
                    sb.Append(item);
            }
            return sb.ToString();
        }

        public event EventHandler<RequestedFormulaValueArgs> ValueRequested;


        #region Events

        public virtual void OnValueRequest(RequestedFormulaValueArgs e)
        {
            ValueRequested?.Invoke(this, e);
        }
        #endregion

        #region Utiles
        /// <summary>
        /// Yields each delimiter as its own one-character item and the untrimmed text between
        /// delimiters; empty runs are skipped, so every item is non-empty.
        /// </summary>
        IEnumerable<string> SplitAndKeep(string s, char[] delims)
        {
            int start = 0, index;

            while ((index = s.IndexOfAny(delims, start)) != -1)
            {
                if (index - start > 0)
                    yield return s.Substring(start, index - start);

                yield return s.Substring(index, 1);
                start = index + 1;
            }

            if (start < s.Length)
            {
                yield return s.Substring(start);
            }
        }

        


        #endregion

        /// <summary>
        /// Clearing keyValuePairs empties the same dictionary object assigned through
        /// KeyValuePairs, so the caller's reference ends up empty too.
        /// </summary>
        public void Dispose()
        {
            dt?.Clear();
            dt = null;
            keyValuePairs?.Clear();
            keyValuePairs = null;
        }
    }




}
