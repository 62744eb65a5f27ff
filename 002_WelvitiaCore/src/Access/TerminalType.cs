/*
 * Terminal kinds, each tagged with a ReferenceValue digit string from "0" to "3".
 */
namespace Welvitia.Core.Access
{
    public enum TerminalType
    {
        [ReferenceValue("0")]
        Welvitia,
        [ReferenceValue("1")]
        CDP,
        [ReferenceValue("2")]
        API,
        [ReferenceValue("3")]
        TPV,
    }
}
