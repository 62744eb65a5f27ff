/*
 * Marker expression kinds, each tagged with a one-character symbol string.
 */
namespace Welvitia.Core.Tools
{
    public enum MarkerExpressionType
    {
        [ReferenceValue("@")]
        Enviroment,
        [ReferenceValue("&")]
        Language,
        [ReferenceValue("?")]
        Parameter,
        [ReferenceValue("#")]
        Data,
        [ReferenceValue("=")]
        Function
    }
}
