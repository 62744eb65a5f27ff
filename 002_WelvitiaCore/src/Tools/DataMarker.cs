/*
 * Holds a marker parsed from text such as Model.Field as a model name and a field name; without a
 * dot only the field name is set.
 */
namespace Welvitia.Core.Tools
{
    public class DataMarker
    {
        public DataMarker()
        {
        }

        public DataMarker(string marker)
        {
            // Null or empty input leaves both properties null.
            if (!string.IsNullOrEmpty(marker))
            {
                if (marker.Contains("."))
                {
                    // Only the first two parts are used, so "A.B.C" gives model "A" and field "B".
                    string[] pair = marker.Split('.');
                    ModelName = pair[0];
                    FieldName = pair[1];
                }
                else
                {
                    FieldName = marker;
                }
            }
        }

        public string ModelName { get; set; }

        public string FieldName { get; set; }
    }
}
