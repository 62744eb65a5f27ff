/*
 * Lookup content kinds and cancel request reasons; None is the default reason.
 */
namespace Welvitia.Core.Tools
{
    public enum LookupContent
    {
        Numbers,
        Characters
    }

    public enum CancelRequestType
    {
        None,
        EndOfData,
        FieldNotFound,
    }
}
