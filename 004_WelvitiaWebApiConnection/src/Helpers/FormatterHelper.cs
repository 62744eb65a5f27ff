/*
 * Normalises outgoing values. Addresses are trimmed and passed through SubstringEndsWith with "/",
 * and DateTime values in DataField collections are rewritten in place as SQL date-time values.
 */
using Welvitia.Core;
using Welvitia.Core.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Welvitia.WebApi.Connection.Helpers
{
    internal static class FormatterHelper
    {
        public static string FormatConnectionUrl(string url)
        {
            url = url.Trim();
            url = url.SubstringEndsWith("/");

            return url;
        }
        public static void FormatterDataFields(IEnumerable<DataField> dataFields)
        {
            foreach (var dataField in dataFields)
            {
                if (dataField.Value != null)
                {
                    // Only DateTime values change: each is rendered as yyyy-MM-dd HH:mm:ss, which
                    // drops fractions of a second, and then converted by ToSQLDateTime. Nulls and
                    // other types stay as they are.
                    switch (dataField.Value.GetType())
                    {
                        case var type when type == typeof(DateTime):
                            var dateTime = (DateTime)dataField.Value;
                            dataField.Value = dateTime.ToString("yyyy-MM-dd HH:mm:ss").ToSQLDateTime();
                            break;
                        default:
                            break;
                    }
                }
            }
        }
        public static IEnumerable<T> FormatterFields<T>(IEnumerable<T> fields)
        {
            try
            {
                // Null input returns an empty sequence. A non-DataField sequence throws
                // NotSupportedException, and a DataField sequence is changed in place and returned
                // as the same instance.
                if (fields == null) { return Enumerable.Empty<T>(); }

                switch (fields)
                {
                    case IEnumerable<DataField> dataFields:
                        FormatterDataFields(dataFields);
                        break;
                    default:
                        throw new NotSupportedException("Type " + typeof(T).Name + " is not supported.");
                }
            }
            catch (Exception)
            {
                throw;
            }

            return fields;
        }
    }
}
