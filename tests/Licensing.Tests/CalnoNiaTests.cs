/*
 * Calls the private getPathComponentActive through reflection, with one fiscal code and several
 * product GUIDs. The test sets the flag values under that code's registry key. The key is deleted
 * before and after, so values left over from an earlier run cannot change the outcome.
 */
using System;
using System.Reflection;
using Microsoft.Win32;
using Xunit;

namespace Licensing.Tests
{
    public class CalnoNiaTests
    {
        const string CF = "TSTCLN80A01H501Y";
        const string Key = @"SOFTWARE\VALVIVEX\JALNENOR\Integrazioni\Integra\" + CF;

        static bool Active(string guid)
        {
            // The method is private and instance-level, so it is found with NonPublic and Instance
            // flags and called on a new Licensing object.
            return (bool)typeof(calnoNia.Licensing).GetMethod("getPathComponentActive", BindingFlags.Instance | BindingFlags.NonPublic)
                .Invoke(new calnoNia.Licensing(), new object[] { CF, guid });
        }

        // LIC-5: the product GUID picks the flag under the CF's key; only "True" (any case) enables
        [Fact]
        public void RegistryFlag_DecidesPerProduct()
        {
            // Passing false means no exception is raised when the key does not exist yet.
            Registry.LocalMachine.DeleteSubKeyTree(Key, false);
            try
            {
                Registry.SetValue(@"HKEY_LOCAL_MACHINE\" + Key, "IntegraMESIR", "true");
                Registry.SetValue(@"HKEY_LOCAL_MACHINE\" + Key, "IntegraACN2009", "1");
                Registry.SetValue(@"HKEY_LOCAL_MACHINE\" + Key, "IntegraSISS", "True");
                Assert.True(Active("BC628615-4DCA-4B75-B467-1EFDAE1B8DBB"));
                Assert.False(Active("bc628615-4dca-4b75-b467-1efdae1b8dbb")); // GUID case matters
                Assert.False(Active("7d1591af-f5c4-4c04-9fae-eee92743aa6b")); // "1" is not True
                Assert.True(Active("D3B1C00D-6B9B-4443-A340-79093FA9AB6B"));
                Assert.False(Active("02CAFB55-74FE-4336-9382-1844C59545E3")); // IntegraCRS_SISS unset
            }
            finally
            {
                Registry.LocalMachine.DeleteSubKeyTree(Key, false);
            }
        }
    }
}
