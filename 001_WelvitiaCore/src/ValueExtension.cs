namespace Welvitia.Core
{
    /// <summary>
    /// Formas de extensión de los métodos de <see cref="Convert"/> y <see cref="Formats"/> sobre valores.
    /// </summary>
    public static class ValueExtension
    {
        /// <inheritdoc cref="Formats.CodeInMessage(object)"/>
        public static string CodeInMessage(this object value)
        {
            return Formats.CodeInMessage(value);
        }

        /// <inheritdoc cref="Formats.NameInMessage(object)"/>
        public static string NameInMessage(this object value)
        {
            return Formats.NameInMessage(value);
        }

        /// <inheritdoc cref="Convert.ValueIsNumeric(object)"/>
        public static bool ValueIsNumeric(this object value)
        {
            return Convert.ValueIsNumeric(value);
        }

        /// <inheritdoc cref="Convert.ValueToString(object)"/>
        public static string ValueToString(this object value)
        {
            return Convert.ValueToString(value);
        }

        /// <inheritdoc cref="Convert.ValueToInt16(object)"/>
        public static short ValueToInt16(this object value)
        {
            return Convert.ValueToInt16(value);
        }

        /// <inheritdoc cref="Convert.ValueToInt32(object)"/>
        public static int ValueToInt32(this object value)
        {
            return Convert.ValueToInt32(value);
        }

        /// <inheritdoc cref="Convert.ValueToInt64(object)"/>
        public static long ValueToInt64(this object value)
        {
            return Convert.ValueToInt64(value);
        }
    }
}
