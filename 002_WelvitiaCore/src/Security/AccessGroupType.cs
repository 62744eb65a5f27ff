/*
 * Access and administrator group levels with fixed integer values.
 */
namespace Welvitia.Core.Security
{
    public enum AccessGroupType
    {
        User = 0,
        Administrator = 1,
        AdvancedAdministrator = 2
    }

    /// <summary>
    /// No member is zero, so default(AdministratorGroup) names no group.
    /// </summary>
    public enum AdministratorGroup
    {
        Advanced = 1,
        Standard = 2
    } 
}
