
/*
 * Holds the options for a numeric display format: the decimal count, thousands grouping, negative
 * style, the currency symbol and its position, and the text shown for zero. GetFormat passes the
 * object to a new FormatSettings and returns what GetFormatNumeric builds from it.
 */
namespace Welvitia.Core.Configuration
{
    public class FormatNumeric
    {
        private int _decimals = 0;
        private string _symbolCurrency = string.Empty;
        private string _stringZero = "0";

        #region Properties

        public bool ThousandsSeparator { get; set; }
        public FormatNegativeStyle StyleNegative { get; set; }
        public FormatSymbolPosition SymbolCurrencyPosition { get; set; }

        public int Decimals
        {
            get
            {
                return _decimals;
            }
            set
            {
                // Out-of-range values are clamped rather than rejected, so -3 stores 0 and 12
                // stores 9, and Decimals always reads between 0 and 9.
                if (value < 0)
                    _decimals = 0;
                else if (value > 9)
                    _decimals = 9;
                else
                    _decimals = value;
            }
        }

        public string SymbolCurrency
        {
            get
            {
                return _symbolCurrency;
            }
            set
            {
                // Input goes through FindContentNumeric and then ParameterWithoutQuotes.
                // StringZero uses the same two steps, and its default is "0".
                _symbolCurrency = FormatSettings.FindContentNumeric(value);
                _symbolCurrency = FormatSettings.ParameterWithoutQuotes(_symbolCurrency);
            }
        }

        public string StringZero
        {
            get
            {
                return _stringZero;
            }
            set
            {
                _stringZero = FormatSettings.FindContentNumeric(value);
                _stringZero = FormatSettings.ParameterWithoutQuotes(_stringZero);
            }
        }

        #endregion

        public FormatNumeric()
        {
            ThousandsSeparator = false;
            StyleNegative = FormatNegativeStyle.Before;
            SymbolCurrencyPosition = FormatSymbolPosition.BeforeInternal;
        }

        public string GetFormat()
        {
            FormatSettings settings = new FormatSettings();
            settings.Numeric = this;

            return settings.GetFormatNumeric();
        }

    }
}
