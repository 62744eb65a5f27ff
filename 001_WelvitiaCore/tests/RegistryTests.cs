/*
 * Checks the registry helpers against the current-user hive: saving and reading a value under the
 * program's own key, and creating, testing, writing and reading arbitrary subkeys. Each test uses
 * a fresh random name and removes what it made in a finally block, so runs do not see each other's
 * values.
 */
using System;
using Microsoft.Win32;
using Xunit;

namespace Welvitia.Core.Tests
{
    // Mono keeps the registry in files (CurrentUser under ~/.mono/registry).
    public class RegistryTests
    {
        [Fact]
        public void WelvitiaSettingsAreSavedAndReadBack()
        {
            // A fresh name per run means the first read cannot find a value left by an earlier
            // run.
            var name = "Test_" + Guid.NewGuid().ToString("N");
            try
            {
                // A missing value returns the default given.
                Assert.Equal("none", WindowsRegister.ReadWelvitiaValue(Registry.CurrentUser, name, "none"));
                WindowsRegister.SaveWelvitiaValue(Registry.CurrentUser, name, "C:\\Welvitia");
                Assert.Equal("C:\\Welvitia", WindowsRegister.ReadWelvitiaValue(Registry.CurrentUser, name, "none"));
                Assert.EndsWith("\\Welvitia", WindowsRegister.RegistryKeyWelvitia());
            }
            finally
            {
                // Opening for write yields null if the key was never created, and passing false
                // lets a missing value pass without throwing.
                using (var key = Registry.CurrentUser.OpenSubKey(WindowsRegister.RegistryKeyWelvitia(), true)) key?.DeleteValue(name, false);
            }
        }

        [Fact]
        public void GenericKeysAndMissingKeys()
        {
            var subkey = "Software\\WelvitiaTests\\" + Guid.NewGuid().ToString("N");
            try
            {
                Assert.False(WindowsRegister.ExistsSubKey(Registry.CurrentUser, subkey));
                WindowsRegister.CreateSubKey(Registry.CurrentUser, subkey);
                Assert.True(WindowsRegister.ExistsSubKey(Registry.CurrentUser, subkey));
                WindowsRegister.Save(Registry.CurrentUser, subkey, "Port", 1433);
                // The integer comes back as an integer.
                Assert.Equal(1433, WindowsRegister.Read(Registry.CurrentUser, subkey, "Port"));
                Assert.Equal("d", WindowsRegister.Read(Registry.CurrentUser, subkey, "Missing", "d"));
                // A key that does not exist cannot be read; saving to it creates it.
                Assert.ThrowsAny<Exception>(() => WindowsRegister.Read(Registry.CurrentUser, subkey + "\\No", "Port"));
                WindowsRegister.Save(Registry.CurrentUser, subkey + "\\No", "Port", 1);
                Assert.Equal(1, WindowsRegister.Read(Registry.CurrentUser, subkey + "\\No", "Port"));
            }
            finally
            {
                // The whole shared test parent is removed, not only this run's subkey, and false
                // keeps a missing tree from throwing.
                Registry.CurrentUser.DeleteSubKeyTree("Software\\WelvitiaTests", false);
            }
        }
    }
}
