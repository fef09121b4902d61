using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using UpdateService;
using valvivex.it.LiveUpdates;
using valvivex.it.LiveUpdates.Model;
using Xunit;

namespace LiveUpdates.Tests
{
    /// <summary>
    /// Starts the update service stand-in on a free port, and an application domain whose config
    /// file points SERVICE_URL at it, as the program's own config would.
    /// </summary>
    public class UpdateServiceFixture : IDisposable
    {
        public UpdateServer Server { get; }
        public AppDomain Domain { get; }

        public UpdateServiceFixture()
        {
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            Server = new UpdateServer(UpdateServer.FreePort(), Path.Combine(bin, "updates.xml"));
            Server.Start();
            string config = Path.Combine(bin, "LiveUpdates.Tests.child.config");
            File.WriteAllText(config, "<configuration><appSettings><add key=\"SERVICE_URL\" value=\"" + Server.BaseUrl + "\" /></appSettings></configuration>");
            Domain = AppDomain.CreateDomain("updates", null, new AppDomainSetup { ApplicationBase = bin, ConfigurationFile = config });
            // Deleting files left by an earlier run makes the first "once" settings check download
            // again.
            foreach (string old in new[] { "ACN_settings.xml", "CDA_cda.config", "SISS_siss.config" })
                File.Delete(Path.Combine(bin, old));
        }

        public void Dispose()
        {
            AppDomain.Unload(Domain);
            Server.Dispose();
        }
    }

    public class UpdatesManagerTests : IClassFixture<UpdateServiceFixture>
    {
        readonly UpdateServiceFixture _fixture;

        public UpdatesManagerTests(UpdateServiceFixture fixture)
        {
            _fixture = fixture;
        }

        // Runs the call in the configured domain and returns what it left in "result".
        T Run<T>(CrossAppDomainDelegate call)
        {
            _fixture.Domain.DoCallBack(call);
            // The cast assumes the delegate stored a value of type T under "result".
            return (T)_fixture.Domain.GetData("result");
        }

        // Presses OK on each MessageForm that opens and keeps its message in "form".
        static void PressOk()
        {
            // A Windows Forms timer ticks on the message loop, so it fires while a modal message
            // form is waiting.
            var timer = new Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                foreach (var form in Application.OpenForms.OfType<MessageForm>().ToList())
                {
                    // Keeps the first label's text, which the tests compare with the expected
                    // message.
                    AppDomain.CurrentDomain.SetData("form", form.Controls.OfType<Label>().First().Text);
                    ((Button)form.AcceptButton).PerformClick();
                }
            };
            timer.Start();
        }

        [Fact]
        public void Check_ShowsTheMessageWhenAnUpdateIsDue()
        {
            Assert.True(Run<bool>(() =>
            {
                PressOk();
                // Version 2.0.0 is below the available 2.5.0, so Check shows the message and
                // returns true.
                AppDomain.CurrentDomain.SetData("result", new UpdatesManager().Check(new Check { ProductCode = "ACN", ProductVersion = "2.0.0" }));
            }));
            Assert.Equal("E' disponibile la versione 2.5.0", _fixture.Domain.GetData("form"));

            // At version 2.5.0 nothing is due: Check returns false, so no form opens and no timer
            // is needed.
            Assert.False(Run<bool>(() => AppDomain.CurrentDomain.SetData("result", new UpdatesManager().Check(new Check { ProductCode = "ACN", ProductVersion = "2.5.0" }))));
        }

        [Fact]
        public void CheckSettings_DownloadsOnceOrAlwaysAsTheServiceSays()
        {
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            CrossAppDomainDelegate once = () => AppDomain.CurrentDomain.SetData("result", new UpdatesManager().CheckSettings(new CheckSettings { ProductCode = "ACN", ProductVersion = "2.0.0" }));
            CrossAppDomainDelegate always = () => AppDomain.CurrentDomain.SetData("result", new UpdatesManager().CheckSettings(new CheckSettings { ProductCode = "CDA", ProductVersion = "1.0.0" }));

            string path = Run<string>(once);
            Assert.Equal(Path.Combine(bin, "ACN_settings.xml"), path);
            // The downloaded file must match the service's settings.xml byte for byte as text.
            Assert.Equal(File.ReadAllText(Path.Combine(bin, "files", "settings.xml")), File.ReadAllText(path));
            // An empty path on the second call means the once-only settings are not downloaded
            // again.
            Assert.Equal(string.Empty, Run<string>(once));

            Assert.Equal(Path.Combine(bin, "CDA_cda.config"), Run<string>(always));
            // Settings marked "always" are downloaded on every call, to the same path.
            Assert.Equal(Path.Combine(bin, "CDA_cda.config"), Run<string>(always));
        }

        [Fact]
        public void CheckSettings_WithAMessage_DownloadsWhenTheUserAccepts()
        {
            string path = Run<string>(() =>
            {
                PressOk();
                AppDomain.CurrentDomain.SetData("result", new UpdatesManager().CheckSettings(new CheckSettings { ProductCode = "SISS", ProductVersion = "1.0.0" }));
            });
            Assert.Equal("Sono disponibili nuove impostazioni", _fixture.Domain.GetData("form"));
            // After OK is pressed, the settings file is downloaded and holds the content of
            // files/siss.config.
            Assert.Equal(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "files", "siss.config")), File.ReadAllText(path));
        }

        [Fact]
        public void RegisterUser_IsAcceptedByTheService()
        {
            Assert.True(Run<bool>(() => AppDomain.CurrentDomain.SetData("result", new UpdatesManager().RegisterUser(new RegisterUser { ProductCode = "ACN", Surname = "Rossi", Mail = "m.rossi@example.org" }))));
            Assert.Contains("m.rossi@example.org", _fixture.Server.RegisteredUsers);
        }

        [Fact]
        public void SetProductLicenseVersion_IsSubmitted()
        {
            Assert.True(Run<bool>(() => AppDomain.CurrentDomain.SetData("result", new UpdatesManager().SetProductLicenseVersion(new SetProductLicenseVersion { ProductCode = "ACN", ProductVersion = "2.0.0", License = "L-1" }))));
        }

        [Fact]
        public void LicenceActivation_IsRefused()
        {
            Assert.Equal(ActivationLicenseStatus.Error, Run<ActivationLicenseStatus>(() => AppDomain.CurrentDomain.SetData("result", new UpdatesManager().ActivateLicense(new ActivationLicense { ProductCode = "ACN", License = "L-1" }).Status)));
            // After the refused activation, the licence's status is still ToActivate.
            Assert.Equal(CheckActivationLicenseStatus.ToActivate, Run<CheckActivationLicenseStatus>(() => AppDomain.CurrentDomain.SetData("result", new UpdatesManager().CheckActivateLicense(new CheckActivationLicense { ProductCode = "ACN", License = "L-1" }).Status)));
        }
    }
}
