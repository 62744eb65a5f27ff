using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Welvitia.Core.Properties;

namespace Welvitia.Core.Tools
{
    /// <summary>
    /// Turns a semicolon-separated search expression into an SQL condition on one field: "a..b"
    /// terms become prefix ranges, terms with % become LIKE filters and the rest are matched
    /// exactly, all joined with OR.
    /// </summary>
    public class ConditionExpression
    {
        /// <summary>
        /// Only digits, dots, semicolons and % pass, so letters are rejected before any SQL is
        /// built for numeric lookups.
        /// </summary>
        private const string VALID_PATTERN_FOR_NUMBERS = "^[0-9.;%]+$";   //Se admiten %123%
        private List<char> invalidChars;

        public ConditionExpression(List<char> invalidChars)
        {
            InvalidChars = invalidChars;
        }

        /// <summary>
        /// Never returns null; an unset or null list is replaced by an empty one, which disables
        /// the invalid character check.
        /// </summary>
        public List<char> InvalidChars
        {
            get
            {
                if (invalidChars == null)
                    invalidChars = new List<char>();
                return invalidChars;
            }
            set
            {
                invalidChars = value;
            }
        }

        public string GetCondition (LookupContent lookupContent, bool implicitLike, string field, string expression)
        {
            // Validation runs on the raw expression before ranges are split out, so a range
            // holding % is rejected rather than half-processed.
            var involvedNumbers = GetInvolvedNumbers(expression);
            CheckExpression(expression, lookupContent, involvedNumbers, true);

            //Procesar los números que vienen separados por dos puntos (estos se tendrán que tratar de forma especial, ya que el resto de números se buscan sin más, con un Like)
            Dictionary<string, string> dictionaryOfexpressionsWith2Points = ProcessNumbersWith2Points(involvedNumbers);
            // Range terms are removed here so that each term ends up in exactly one branch of the
            // condition.
            involvedNumbers = involvedNumbers.Where(ni => !ni.Contains("..")).ToList();

            List<string> restOfFormattedNumbers = new List<string>();

            if (involvedNumbers.Any())
            {
                foreach (var number in involvedNumbers)
                {
                    // With implicitLike, "123" becomes "123%" and matches as a prefix; without it,
                    // a term with no % is compared with "=".
                    if (implicitLike)
                        restOfFormattedNumbers.Add(ProcessImplicitLike(number));
                    else
                        restOfFormattedNumbers.Add(number);
                }
            }
            StringBuilder condition = new StringBuilder();
            //Formar la SQL de los números que vienen separados por dos puntos
            ProcessConditionForNumbersWith2Points(field, dictionaryOfexpressionsWith2Points, condition);
            //Ahora la SQL del resto de números
            ProcessConditionForRestOfNumbers(field, restOfFormattedNumbers, condition);

            return condition.ToString();
        }
        /// <summary>
        /// Obtiene la sentencia ficticia de SQL para un contenido concreto.
        /// </summary>
        /// <param name="field">Campo Base de datos del símbolo que se ordena buscar</param>
        /// <param name="expression">Expresión que se ordena evaluar</param>
        public string GetConditionForAccountingAccounts(string field, string expression, int digitsForAccountingAccounts)
        {
            // Accounts are always validated as numbers, whatever the caller's lookup content.
            LookupContent lookupContent = LookupContent.Numbers;
            var involvedNumbers = GetInvolvedNumbers(expression);
            string condition;
            CheckExpression(expression, lookupContent, involvedNumbers, true);

            //Procesar los números que vienen separados por dos puntos (estos se tendrán que tratar de forma especial, ya que el resto de números se buscan sin más, con un Like)
            Dictionary<string, string> dictionaryOfexpressionsWith2Points = ProcessNumbersWith2Points(involvedNumbers);
            involvedNumbers = involvedNumbers.Where(ni => !ni.Contains("..")).ToList();

            var restOfFormattedAccounts = new List<string>();

            if (involvedNumbers.Any())
            {
                foreach (var account in involvedNumbers)
                {
                    condition = FinanceInternal.FormatAccountingAccount(account, digitsForAccountingAccounts, false);
                    // An account shorter than the configured digit count is searched as a prefix,
                    // e.g. "43" with 10 digits gives "43%"; a full-length one stays exact.
                    if (condition.Length != digitsForAccountingAccounts && !condition.Contains("%"))
                        condition += "%";
                    restOfFormattedAccounts.Add(condition);
                }
            }
            StringBuilder allConditions = new StringBuilder();
            ProcessConditionForNumbersWith2Points(field, dictionaryOfexpressionsWith2Points, allConditions);

            // Guarded because ProcessConditionForRestOfAccounts itself does not check for an empty
            // list.
            if (restOfFormattedAccounts.Any())
            {
                ProcessConditionForRestOfAccounts(field, restOfFormattedAccounts, allConditions, digitsForAccountingAccounts);
            }
            // The parentheses keep the internal ORs together when the caller ANDs this condition
            // with others.
            allConditions.Insert(0, "(");
            allConditions.Append(")");


            return allConditions.ToString();
        }

        /// <summary>
        /// Maps the left side of each "a..b" term to its right side. Two ranges with the same start
        /// make Add throw, and anything after a second ".." is dropped.
        /// </summary>
        public Dictionary<string, string> ProcessNumbersWith2Points(List<string> numbersInvolvedInFormula)
        {
            var dictionaryOfexpressionsWith2Points = new Dictionary<string, string>();
            //Procesar los números que vienen separados por dos puntos (estos se tendrán que tratar de forma especial, ya que el resto de números se buscan sin más, con un Like)
            var listWith2Points = numbersInvolvedInFormula.Where(a => a.Contains("..")).ToList();
            if (listWith2Points != null && listWith2Points.Any())
            {
                foreach (var numberWith2Points in listWith2Points)
                {
                    string[] datainSeparatedPoints = numberWith2Points.Split(new string[] { ".." }, StringSplitOptions.None);
                    // A term ending in ".." splits into the start and an empty string, so the
                    // upper bound is empty.
                    dictionaryOfexpressionsWith2Points.Add(datainSeparatedPoints[0], datainSeparatedPoints[1]);
                }
            }
            return dictionaryOfexpressionsWith2Points;
        }

        /// <summary>
        /// Returns an empty string when the expression is accepted; otherwise throws
        /// ArgumentException or returns the message, as throwException chooses.
        /// </summary>
        public string CheckExpression(string expression, LookupContent lookupContent, List<string> involvedNumbers, bool throwException)
        {
            //VALIDAR QUE LA EXPRESIÓN SEA NUMÉRICA
            var messageError = string.Empty;
            if (lookupContent == LookupContent.Numbers)
            {
                if (!Regex.IsMatch(expression, VALID_PATTERN_FOR_NUMBERS))
                {
                    messageError = Resources.ConditionExpression_NumericExpressionError;
                    if (throwException)
                        throw new ArgumentException(messageError);
                    return messageError;
                }
                else if (InvalidChars.Any() && ExpressionHasInvalidCharacters(expression))
                    return ProcessInvalidCharMessage(throwException, out messageError);
            }
            else if (lookupContent == LookupContent.Characters && InvalidChars.Any() && ExpressionHasInvalidCharacters(expression))
                return ProcessInvalidCharMessage(throwException, out messageError);

            //VALIDAR QUE NO SE ESTÉN USANDO 2 PUNTOS TARRAGONÍ CON PORCENTAJES DENTRO DEL NÚMERO. SOLAMENTE 1234..5678
            if (involvedNumbers.Any(inumber => inumber.Contains("..") && inumber.Contains("%")))
            {
                //Por temas del doble punto tarragona y la posición del caracter porcentaje
                messageError = Resources.ConditionExpression_2pointsAndPercentageSignNotAccepted;
                if (throwException)
                    throw new ArgumentException(messageError);
                return messageError;
            }
            else
                return messageError;
        }

        private string ProcessInvalidCharMessage(bool throwException, out string messageError)
        {
            messageError = string.Format(Resources.ConditionExpression_CharacterExpressionError, string.Join(",", InvalidChars));
            if (throwException)
                throw new ArgumentException(messageError);
            return messageError;
        }

        public List<string> GetInvolvedNumbers(string expression)
        {
            // Empty and blank terms from ";;" or a trailing ";" are dropped and duplicates
            // removed, so "1;1;" yields one term.
            var involvedNumbers = expression.Split(';').Where(s => !string.IsNullOrWhiteSpace(s)).Distinct().ToList();
            return involvedNumbers;
        }

        private bool ExpressionHasInvalidCharacters(string expression)
        {
            return !string.IsNullOrEmpty(expression) && expression.IndexOfAny(InvalidChars.ToArray()) >= 0;
        }

        private string ProcessImplicitLike(string number)
        {
            string returnValue = number;
            //Si no tiene un caracter %, se lo añadimos al final (Si lo tiene, nos quedamos con ese valor)
            if (!number.Contains("%"))
            {
                returnValue += "%";
            }

            return returnValue;
        }

        private void ProcessConditionForRestOfAccounts(string field, List<string> restOfFormattedAccounts, StringBuilder condition, int digitsForAccountingAccounts)
        {
            foreach (var account in restOfFormattedAccounts)
            {
                //Si tiene la misma longuitud que el campo no puede ser que tenga más %, por lo tanto lo igualamos
                if (account.Length == digitsForAccountingAccounts)
                {
                    AppendExactLookUpCondition(field, condition, account);
                }
                else   //Si tiene menos dígitos que el campo es porque tiene largo o % asi que tenemos que filtrar por %
                {
                    AppendFilterLookUp(field, condition, account);
                }
            }
        }

        private void AppendExactLookUpCondition(string field, StringBuilder condition, string formattedAccount)
        {
            // The first term gets no OR because the builder is still empty; range output always
            // ends in a space, so a following term does get its OR.
            string mixWithOr = string.IsNullOrWhiteSpace((condition.ToString())) ? string.Empty : "OR";
            condition.Append(" " + mixWithOr + " " + field + " = " + Data.ToSQLString(formattedAccount, true));
        }

        private void ProcessConditionForRestOfNumbers(string field, List<string> restOfFormatedNumbers, StringBuilder condition)
        {
            if (restOfFormatedNumbers.Any())
            {
                foreach (var number in restOfFormatedNumbers)
                {
                    if (!number.Contains("%"))
                    {
                        AppendExactLookUpCondition(field, condition, number);
                    }
                    else
                    {
                        AppendFilterLookUp(field, condition, number);
                    }
                }
            }
        }

        private void AppendFilterLookUp(string field, StringBuilder condition, string number)
        {
            string mixWithOr = string.IsNullOrWhiteSpace((condition.ToString())) ? string.Empty : "OR";
            condition.Append(" " + mixWithOr + " " + field + " like " + Data.ToSQLString(number, true));
        }

        private void ProcessConditionForNumbersWith2Points(string field, Dictionary<string, string> dictionaryOfexpressionsWith2Points, StringBuilder condition)
        {
            //Procesar los números que vienen separados por dos puntos
            if (dictionaryOfexpressionsWith2Points.Any())
            {
                // The counter leaves OR off only the last range, because the remaining terms add
                // their own OR.
                var count = 0;
                foreach (var dicInternalValue in dictionaryOfexpressionsWith2Points)
                {
                    count++;
                    string leftValue = dicInternalValue.Key;
                    string rightValue = dicInternalValue.Value;

                    //Hay que descontarle las ' que lleva el string
                    int lengthleft = leftValue.Replace("'", string.Empty).Length;
                    int lengthright = rightValue.Replace("'", string.Empty).Length;

                    string orString = (count != dictionaryOfexpressionsWith2Points.Count) ? "OR" : string.Empty;

                    int numericValue;
                    // A bound that parses as int goes in unquoted; anything else, such as one too
                    // long for int, is quoted with ToSQLString.
                    bool result = int.TryParse(leftValue, out numericValue);
                    string finalLeftValue = result ? leftValue : Data.ToSQLString(leftValue, true);

                    result = int.TryParse(rightValue, out numericValue);
                    string finalRightValue = result ? rightValue : Data.ToSQLString(rightValue, true);

                    condition.Append(string.Format("(SUBSTRING({0},1,{1}) >= {2} ",
                        field, lengthleft, finalLeftValue) +
                                        string.Format("AND SUBSTRING({0},1,{1}) <= {2}) {3}",
                                        field, lengthright, finalRightValue, orString));
                }
            }
        }
    }
}
