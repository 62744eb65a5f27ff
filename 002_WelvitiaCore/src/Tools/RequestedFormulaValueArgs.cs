/*
 * Event arguments that pair a formula part with an optional decimal value.
 */
using System;

namespace Welvitia.Core.Tools
{
    public class RequestedFormulaValueArgs : EventArgs
    {
        public string FormulaPart { get; set; }

        public decimal? Value { get; set; }
    }
}
