/*
 * Bit-flag formats valued 1, 2, 4 and 8; for example, Json | Csv is 5.
 */
using System;

namespace Welvitia.Core.WebApi.Enums
{
    [Flags]
    public enum ResponseFormat
    {
        Json = 1,
        Xml = Json * 2,
        Csv = Xml * 2,
        TextPlain = Csv * 2
    }
}
