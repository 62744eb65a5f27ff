using System;
using System.Collections.Generic;

namespace Welvitia.Core.Security
{
    /// <summary>
    /// Processes and methods to control user access to tools.
    /// </summary>
    public class AccessControl
    {
        /// <summary>
        /// Checks if the user group has advanced administrator profile.
        /// </summary>
        /// <param name="groupID">Group ID.</param>
        /// <returns>Returns true if the user group has advanced administrator profile.</returns>
        public static bool IsAdvancedAdministrator(short groupID)
        {
            // Group 1 is the advanced administrator, the same mapping GetAccessGroupType uses.
            if (groupID == 1) return true;
            else return false;
        }

        /// <summary>
        /// Checks if the user group has advanced administrator or administrator profile.
        /// </summary>
        /// <param name="groupID">Group ID.</param>
        /// <returns>Returns true if the user group has advanced administrator or administrator profile.</returns>
        public static bool IsAnyAdministrator(short groupID)
        {
            // Groups 1 and 2 are the administrator groups, consistent with GetAccessGroupType.
            if (groupID == 1 || groupID == 2) return true;
            else return false;
        }

        /// <summary>
        /// Checks if the user group has advanced administrator or administrator profile.
        /// </summary>
        /// <param name="groupID">Group ID.</param>
        /// <returns>Returns true if the user group has advanced administrator or administrator profile.</returns>
        public static bool IsAnyAdministrator(object groupID)
        {
            return IsAnyAdministrator(Convert.ValueToInt16(groupID));
        }

        /// <summary>
        /// Obtains the type of the user group.
        /// </summary>
        /// <param name="groupID">Group ID.</param>
        /// <returns>Access group profile.</returns>
        public static AccessGroupType GetAccessGroupType(object groupID)
        {
            switch (Convert.ValueToInt16(groupID))
            {
                case 1:
                    return AccessGroupType.AdvancedAdministrator;
                case 2:
                    return AccessGroupType.Administrator;
                default:
                    return AccessGroupType.User;
            }
        }

        /// <summary>
        /// Passes a string consisting of a list of access group identifiers separated by semicolons to a list of access group identifiers.
        /// </summary>
        /// <param name="accessGroups">String consisting of a list of access group identifiers separated by semicolons.</param>
        /// <returns>List of access group identifiers.</returns>
        public static List<short> AccessGroupToList(string accessGroups)
        {
            // Returns null, not an empty list, for null input or when no entry is a positive id.
            // Invalid and zero entries are dropped through AddAccessGroup, and duplicates are
            // removed.
            List<short> list = null;

            if (accessGroups != null)
            {
                string[] strSplit = accessGroups.Split(";".ToCharArray());
                foreach (string idGroup in strSplit)
                {
                    list = AddAccessGroup(Convert.ValueToInt16(idGroup), list);
                }
            }

            return list;
        }

        /// <summary>
        /// Passes a list of access group identifiers to a string that consists of a list of access group identifiers separated by semicolons.
        /// </summary>
        /// <param name="accessGroups">List of access group identifiers.</param>
        /// <returns>String consisting of a list of access group identifiers separated by semicolons.</returns>
        public static string AccessGroupToString(List<short> accessGroups)
        {
            // Each id is followed by ";", trailing one included, for example "3;7;". Null is
            // returned when no id is positive.
            string strReturn = null;

            if (accessGroups != null)
            {
                foreach (short idGroup in accessGroups)
                {
                    if (idGroup > 0)
                    {
                        strReturn += string.Format("{0};", idGroup.ToString());
                    }
                }
            }

            return strReturn;
        }

        /// <summary>
        /// Checks if a group belongs to the list of access groups.
        /// </summary>
        /// <param name="groupID">Group ID, that is, one of the items that make up the list of access groups.</param>
        /// <param name="accessGroups">List of access groups.</param>
        /// <param name="allowIsEmpty">True if the list of access groups can be empty.</param>
        public static bool IsAccessGroup(short groupID, List<short> accessGroups, bool allowIsEmpty = true)
        {
            // An empty or null list means no restriction unless allowIsEmpty is false.
            // Administrators pass every non-empty list.
            if (accessGroups == null || accessGroups.Count == 0)
                return allowIsEmpty;
            else
            {
                if (IsAnyAdministrator(groupID))
                    return true;
                else
                    return accessGroups.Contains(groupID);
            }
        }

        /// <summary>
        /// Checks if a group belongs to the list of access groups.
        /// </summary>
        /// <param name="groupID">Group ID, that is, one of the items that make up the list of access groups.</param>
        /// <param name="accessGroups">List of access groups in string format.</param>
        /// <param name="allowIsEmpty">True if the list of access groups can be empty.</param>
        public static bool IsAccessGroup(short groupID, string accessGroups, bool allowIsEmpty = true)
        {
            return IsAccessGroup(groupID, AccessGroupToList(accessGroups), allowIsEmpty);
        }

        /// <summary>
        /// Add an access group to an existing access group list.
        /// </summary>
        /// <param name="groupID">ID of group to be added.</param>
        /// <param name="accessGroups">Existing list.</param>
        public static List<short> AddAccessGroup(short groupID, List<short> accessGroups)
        {
            // Ids of zero or below are ignored, and no list is created for them.
            if (groupID > 0)
            {
                if (accessGroups == null) accessGroups = new List<short>();
                if (!accessGroups.Contains(groupID)) accessGroups.Add(groupID);
            }

            return accessGroups;
        }
    }
}
