/*
 * Marks which API version a request is sent under.
 */
namespace Welvitia.WebApi.Connection.Enums
{
    internal enum VersionController
    {
        V1 = 1,
        V2 = 2
    }
}
