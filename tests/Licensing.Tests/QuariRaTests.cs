using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using quariRa;
using quariRa.Common;
using quariRa.Model;
using quariRa.UserManager;
using UserManagerStub;
using Xunit;

namespace Licensing.Tests
{
    public class QuariRaTests
    {
        const BindingFlags Priv = BindingFlags.Instance | BindingFlags.NonPublic;

        static AttivazioneModel Model(quariRa.Licensing lic)
        {
            // ReadParameters fills this private model, and the tests read the result from it.
            return (AttivazioneModel)typeof(quariRa.Licensing).GetField("ModelAttivazione", Priv).GetValue(lic);
        }

        static object Call(quariRa.Licensing lic, string method, params object[] args)
        {
            try { return typeof(quariRa.Licensing).GetMethod(method, Priv).Invoke(lic, args); }
            catch (TargetInvocationException ex) { throw ex.InnerException; }
        }

        static string Slots(string guid, string check, string cf, string id)
        {
            var sc = new SlotCollection();
            sc.Add(new Slot("productguid", guid));
            sc.Add(new Slot("checkvalue", check));
            sc.Add(new Slot("usercode", cf));
            sc.Add(new Slot("accusercode", id));
            // The slot XML has the shape ReadParameters parses: product GUID, check value, user
            // code and the doctor's id as text.
            return sc.ToXmlString();
        }

        // LIC-1
        [Fact]
        public void ReadParameters_TakesTheSlotsOfTheHostRequest()
        {
            var lic = new quariRa.Licensing();
            Assert.True((bool)Call(lic, "ReadParameters", Slots("BC628615-4DCA-4B75-B467-1EFDAE1B8DBB", "chk", "RSSMRA80A01H501U", "42")));
            AttivazioneModel m = Model(lic);
            Assert.Equal("BC628615-4DCA-4B75-B467-1EFDAE1B8DBB", m.productGuid);
            Assert.Equal("chk", m.checkvalue);
            Assert.Equal("RSSMRA80A01H501U", m.cliente.CodiceFiscale);
            // The slot text "42" comes back as the integer 42.
            Assert.Equal(42, m.cliente.InternalId);

            // a doctor id that is not a number leaves the client unknown
            var other = new quariRa.Licensing();
            Assert.False((bool)Call(other, "ReadParameters", Slots("BC628615-4DCA-4B75-B467-1EFDAE1B8DBB", "chk", "RSSMRA80A01H501U", "x")));
            Assert.Null(Model(other).cliente.InternalId);
        }

        // LIC-2: with the archive out of reach the collaborator and client checks license nothing,
        // while Intermedix never blocks
        [Fact]
        public void Branches_GrantNothingWhenTheArchiveCannotBeRead()
        {
            foreach (string branch in new[] { "CheckLicenseCollaboratore", "CheckLicenseCliente" })
            {
                var lic = new quariRa.Licensing();
                Model(lic).productGuid = "BC628615-4DCA-4B75-B467-1EFDAE1B8DBB";
                Model(lic).cliente.InternalId = 1;
                // Both branches throw when the archive is out of reach, and the model's result
                // stays false.
                Assert.ThrowsAny<Exception>(() => Call(lic, branch));
                Assert.False(Model(lic).result);
            }
            Assert.ThrowsAny<Exception>(() => new quariRa.Licensing().CheckAssetLicense(1, "RSSMRA80A01H501U", "BC628615-4DCA-4B75-B467-1EFDAE1B8DBB"));
            Assert.True(new quariRa.Licensing().CheckIntermedixLicense(1, "RSSMRA80A01H501U"));
        }

        // Asset.IsExpired: no dates never expire; otherwise the earlier of expiry and revocation
        // decides, a date of today still valid
        [Theory]
        [InlineData(null, null, false)]
        [InlineData(null, -1, true)]
        [InlineData(0, null, false)]
        [InlineData(-1, 5, true)]
        public void Asset_IsExpired(int? expiringDays, int? revocationDays, bool expired)
        {
            var asset = new quariRa.Model.Asset();
            if (expiringDays.HasValue) asset.ExpiringAssetDate = DateTime.Now.Date.AddDays(expiringDays.Value).AddHours(12);
            // With expiry one day back and revocation five days ahead, the earlier date is
            // yesterday, so the asset counts as expired.
            if (revocationDays.HasValue) asset.RevocationDate = DateTime.Now.Date.AddDays(revocationDays.Value).AddHours(12);
            Assert.Equal(expired, asset.IsExpired());
        }
    }

    // the stand-in on a free port, and a host domain whose config file points the
    // UserManagerUrl setting at it
    public class StandInFixture : IDisposable
    {
        public UserManagerServer Server;
        public AppDomain Host;
        string config = Path.GetTempFileName();

        public StandInFixture()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            string url = "http://127.0.0.1:" + port + "/hdaws/UserManager.asmx";
            Server = new UserManagerServer(url);
            Server.Start();

            File.WriteAllText(config, "<configuration><appSettings><add key=\"UserManagerUrl\" value=\"" + url + "\" /></appSettings></configuration>");
            // Code run in this domain reads its appSettings from the temporary file, so it finds
            // UserManagerUrl there.
            Host = AppDomain.CreateDomain("host", null, new AppDomainSetup { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = config });
        }

        public void Dispose()
        {
            // The domain is unloaded before the server is disposed and the config file deleted.
            AppDomain.Unload(Host);
            Server.Dispose();
            File.Delete(config);
        }
    }

    /// <summary>
    /// Deriving from MarshalByRefObject makes CreateInstanceAndUnwrap return a proxy, so Send runs
    /// inside the host domain and uses its config.
    /// </summary>
    public class ActivationRequest : MarshalByRefObject
    {
        // what the controller's request brings back: null, or authenticated and whether assets came
        public bool[] Send(string user, string pw)
        {
            AssetCollection answer = Helper.GetAssetsByAuthenticate(user, pw);
            // A bool array crosses the domain boundary by value. Null means no answer came back.
            return answer == null ? null : new[] { answer.Cliente.IsAuthenticated, answer.Assets != null };
        }
    }

    public class ActivationTests : IClassFixture<StandInFixture>
    {
        readonly StandInFixture fx;
        public ActivationTests(StandInFixture fx) { this.fx = fx; }

        // LIC-3: the activation request reaches the licence server set for this machine and comes
        // back refused: not authenticated, no assets
        [Fact]
        public void Activation_IsRefusedByTheLicenceServer()
        {
            var request = (ActivationRequest)fx.Host.CreateInstanceAndUnwrap(typeof(ActivationRequest).Assembly.FullName, typeof(ActivationRequest).FullName);
            // Both values are false: the request was answered, but the client was not
            // authenticated and came with no assets.
            Assert.Equal(new[] { false, false }, request.Send("medico", "password"));
        }
    }
}
