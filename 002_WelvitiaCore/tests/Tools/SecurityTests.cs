/*
 * xUnit tests for the access and security helpers. They cover permission flag strings for tables,
 * semicolon lists of access groups, password hashing and generation, and serialization of the
 * login and session models. Each test stands alone and shares no state. RoundTrip writes a model
 * through DataContractSerializer and reads it back, so the serialized shape of each model is
 * checked as well as the values it carries.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using Welvitia.Core.Access;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Models;
using Welvitia.Core.Security;
using Xunit;
using R = Welvitia.Core.Properties.Resources;

namespace Welvitia.Core.Tools.Tests
{
    public class SecurityTests
    {
        [Fact]
        public void TableSecuritySetsChecksAndNarrowsPermissions()
        {
            // One flag per TablePermissions value (7), by position.
            string permissions = TableSecurity.SetPermission(null, TablePermissions.Modify, true);
            // Starting from null gives seven '0' flags, and Modify sets the third one (index 2).
            Assert.Equal("0010000", permissions);
            Assert.True(TableSecurity.HasPermission(permissions, TablePermissions.Modify));
            Assert.False(TableSecurity.HasPermission(permissions, TablePermissions.Read));
            // A string too short to reach Modify's position reads as "not granted". Here "1" has
            // only index 0, so the call returns false and does not throw.
            Assert.False(TableSecurity.HasPermission("1", TablePermissions.Modify));
            // The result has seven flags even though the input had eight: the extra flag is
            // dropped and Read, at index 0, is cleared.
            Assert.Equal("0111111", TableSecurity.SetPermission("11111111", TablePermissions.Read, false));
            // A value outside the seven flag positions leaves the string exactly as given. It is
            // neither padded nor trimmed.
            Assert.Equal("110", TableSecurity.SetPermission("110", (TablePermissions)9, true));
            // A group keeps only what the table allows.
            Assert.Equal("1010000", TableSecurity.CheckPermissionInGroup("1010001", "1111110"));
        }

        [Fact]
        public void AccessControlMapsGroupsAndLists()
        {
            // Non-numeric entries ("x") and zero are skipped, and a repeated id (3) is kept once,
            // in the order first seen.
            Assert.Equal(new List<short> { 3, 7 }, AccessControl.AccessGroupToList("3;x;0;3;7"));
            // When no valid id remains, the result is null rather than an empty list.
            Assert.Null(AccessControl.AccessGroupToList("0;"));
            // Zero is dropped when joining, and every kept id is followed by its own ';'.
            Assert.Equal("3;7;", AccessControl.AccessGroupToString(new List<short> { 3, 0, 7 }));
            Assert.False(AccessControl.IsAccessGroup(5, "3;7;"));
            Assert.True(AccessControl.IsAccessGroup(7, "3;7;"));
            // Administrators pass any list; an empty list passes unless it is not allowed.
            Assert.True(AccessControl.IsAccessGroup(2, "3;"));
            Assert.True(AccessControl.IsAccessGroup(5, ""));
            Assert.False(AccessControl.IsAccessGroup(5, "", false));
            // GetAccessGroupType takes an object, so an int and a numeric string ("2") both map to
            // a group type.
            Assert.Equal(new[] { AccessGroupType.AdvancedAdministrator, AccessGroupType.Administrator, AccessGroupType.User },
                new object[] { 1, "2", 3 }.Select(AccessControl.GetAccessGroupType).ToArray());
            Assert.True(AccessControl.IsAdvancedAdministrator(1));
            Assert.False(AccessControl.IsAdvancedAdministrator(2));
        }

        [Fact]
        public void AccessToolsHashAndCreatePasswords()
        {
            // SHA-1 of the UTF-16LE bytes, in Base64.
            Assert.Equal("mt5DVBldiTF8CcYk2QOqAqRmLW1=", Access.Tools.HashPassword("secret"));
            string password = Access.Tools.CreateNewPassword(16);
            // The generated password has exactly the requested length and contains only letters
            // and digits.
            Assert.Equal(16, password.Length);
            Assert.True(password.All(char.IsLetterOrDigit));
            // Two calls give different passwords, so generation is not a fixed sequence per
            // length.
            Assert.NotEqual(password, Access.Tools.CreateNewPassword(16));
            // No terminal id in the registry: the session id cannot be built.
            Assert.Equal(R.Exception_TerminalIDNotValid, Assert.Throws<HandledException>(() => Access.Tools.GetGUID()).Message);
        }

        /// <summary>
        /// Serializes into memory and deserializes a new instance of the same type. Rewinding to
        /// position 0 is needed: without it, ReadObject would start at the end of the written data.
        /// </summary>
        private static T RoundTrip<T>(T value)
        {
            var serializer = new DataContractSerializer(typeof(T));
            using (var stream = new MemoryStream())
            {
                serializer.WriteObject(stream, value);
                stream.Position = 0;
                return (T)serializer.ReadObject(stream);
            }
        }

        [Fact]
        public void LoginAndSessionModelsCrossTheWire()
        {
            // A combined flags value and a nested list holding a DateTime must both survive the
            // round trip.
            var connection = RoundTrip(new LoginConnectionResponse
            {
                Token = "tk",
                CompanyModules = LicencyModules.Basic | LicencyModules.Finance,
                PlugIns = new List<LoginPlugIn> { new LoginPlugIn { Name = "P", Time = new DateTime(2024, 5, 1) } }
            });
            Assert.Equal(LicencyModules.Basic | LicencyModules.Finance, connection.CompanyModules);
            Assert.Equal(new DateTime(2024, 5, 1), connection.PlugIns.Single().Time);

            // Companies is filled with a collection initializer and no new, so LoginUserResponse
            // must already hold a non-null list once constructed.
            var user = RoundTrip(new LoginUserResponse { PasswordSecurity = PasswordSecurityType.High, Companies = { new LoginCompany { CompanyId = 2, GroupName = "G" } } });
            Assert.Equal(PasswordSecurityType.High, user.PasswordSecurity);
            Assert.Equal("G", user.Companies.Single().GroupName);

            var sessions = RoundTrip(new CurrentSessions
            {
                SessionsWelvitiaCount = 3,
                MachineAPICount = 4,
                Machine = new List<MachineSessions> { new MachineSessions { ModuleFinance = true, TerminalType = TerminalType.TPV, UserAccount = "ana" } }
            });
            // Both counters are compared in one array so a swap between them would also fail.
            Assert.Equal(new[] { 3, 4 }, new[] { sessions.SessionsWelvitiaCount, sessions.MachineAPICount });
            Assert.True(sessions.Machine[0].ModuleFinance);
            Assert.Equal(TerminalType.TPV, sessions.Machine[0].TerminalType);
        }
    }
}
