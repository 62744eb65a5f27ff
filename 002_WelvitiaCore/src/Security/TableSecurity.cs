using System;

namespace Welvitia.Core.Security
{
    /// <summary>
    /// Security class for database tables.
    /// </summary>
    public class TableSecurity
    {
        /// <summary>
        /// Checks if a permission is contained in the permissions string.
        /// </summary>
        /// <param name="permissions">Permissions string.</param>
        /// <param name="tablePermissions">Permission.</param>
        /// <returns>True if the permission is contained.</returns>
        public static bool HasPermission(string permissions, TablePermissions tablePermissions)
        {
            // The string is read as positional flags, the character at index (int)permission being
            // "1" when granted. A missing or short string denies.
            if (!string.IsNullOrEmpty(permissions) && (int)tablePermissions < permissions.Length)
                return permissions.Substring((int)tablePermissions, 1) == "1";
            else
                return false;
        }

        /// <summary>
        /// Allows or denies a permission in the permissions string.
        /// </summary>
        /// <param name="permissions">Permissions string.</param>
        /// <param name="tablePermissions">Permission.</param>
        /// <param name="allow">True to allow the permission and false to deny.</param>
        /// <returns>Permissions string.</returns>
        public static string SetPermission(string permissions, TablePermissions tablePermissions, bool allow)
        {
            // An undefined permission value leaves the string unchanged, without normalising it.
            if (Enum.IsDefined(typeof(TablePermissions), tablePermissions))
            {
                // The string is normalised to exactly one character per enum value, padded with
                // "0" or truncated, before the flag is written. For example, "1" with three values
                // becomes "100" before the position is changed. The positional scheme relies on
                // the enum values running 0 to n-1.
                int lengthIdeal = Enum.GetValues(typeof(TablePermissions)).Length;
                if (string.IsNullOrEmpty(permissions))
                {
                    permissions = Strings.Repeat(lengthIdeal, "0");
                }
                else if (lengthIdeal > permissions.Length)
                {
                    permissions = permissions + Strings.Repeat(lengthIdeal - permissions.Length, "0");
                }
                else if (permissions.Length > lengthIdeal)
                {
                    permissions = permissions.Substring(0, lengthIdeal);
                }
                string valPermission;
                if (allow) valPermission = "1"; else valPermission = "0";
                permissions = permissions.Substring(0, (int)tablePermissions) + valPermission + permissions.Substring((int)(tablePermissions + 1));
            }

            return permissions;
        }

        /// <summary>
        /// Checks table permissions check with permissions of a user group.
        /// </summary>
        /// <param name="permissionsTable">Table permissions.</param>
        /// <param name="permissionsGroup">Table permissions of user group.</param>
        /// <returns>Updated permissions of user group.</returns>
        public static string CheckPermissionInGroup(string permissionsTable, string permissionsGroup)
        {
            // The group can only lose permissions here: a flag granted to the group but absent
            // from the table is cleared, and nothing is ever granted.
            foreach (TablePermissions tablePermissions in Enum.GetValues(typeof(TablePermissions)))
            {
                if (!HasPermission(permissionsTable, tablePermissions) && HasPermission(permissionsGroup, tablePermissions))
                {
                    permissionsGroup = SetPermission(permissionsGroup, tablePermissions, false);
                }
            }

            return permissionsGroup;
        }
    }
}
