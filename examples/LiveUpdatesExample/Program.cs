// Example of 008 LiveUpdates against the local update service (stubs/UpdateService).
// Usage: LiveUpdatesExample.exe [productCode] [productVersion]
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using valvivex.it.LiveUpdates;
using valvivex.it.LiveUpdates.Model;

static class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        // The first argument defaults to "ACN" and the second to "2.0.0".
        string code = args.Length > 0 ? args[0] : "ACN";
        string version = args.Length > 1 ? args[1] : "2.0.0";
        var manager = new UpdatesManager();
        Console.WriteLine("Service: " + manager.SERVICE_URL);

        // Nobody sits at the screen: press the default button of each message form that opens.
        var timer = new Timer { Interval = 300 };
        // Every open MessageForm is answered by clicking its AcceptButton. The list is copied
        // first because a click can close the form during the loop.
        timer.Tick += (s, e) =>
        {
            foreach (var form in Application.OpenForms.OfType<MessageForm>().ToList())
            {
                // Expects each MessageForm to hold at least one Label and prints the text of the
                // first one.
                Console.WriteLine("  form: " + form.Controls.OfType<Label>().First().Text);
                ((Button)form.AcceptButton).PerformClick();
            }
        };
        // Ticks come only while a Windows Forms message loop runs on this thread, so forms are
        // answered only during calls that show them.
        timer.Start();

        Console.WriteLine("Check {0} {1}: {2}", code, version, manager.Check(new Check { ProductCode = code, ProductVersion = version }));
        // The same product is checked again with version "99.0" so the two answers can be
        // compared.
        Console.WriteLine("Check {0} 99.0: {1}", code, manager.Check(new Check { ProductCode = code, ProductVersion = "99.0" }));

        // Start as on a clean install: no settings file downloaded yet.
        foreach (string old in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, code + "_*"))
            File.Delete(old);

        var settings = new CheckSettings { ProductCode = code, ProductVersion = version };
        // CheckSettings returns a file path, or an empty string when no path is given.
        string path = manager.CheckSettings(settings);
        Console.WriteLine("CheckSettings: " + path);
        if (path != string.Empty)
            Console.WriteLine("  " + File.ReadAllLines(path)[1]);
        // Repeats the call with the same settings now that a file exists. The quotes make an empty
        // result show as ''.
        Console.WriteLine("CheckSettings again: '" + manager.CheckSettings(settings) + "'");

        Console.WriteLine("RegisterUser: " + manager.RegisterUser(new RegisterUser { ProductCode = code, Surname = "Rossi", Name = "Mario", Mail = "mario.rossi@example.org" }));
        Console.WriteLine("SetProductLicenseVersion: " + manager.SetProductLicenseVersion(new SetProductLicenseVersion { ProductCode = code, ProductVersion = version, License = "L-0001" }));

        var activation = manager.ActivateLicense(new ActivationLicense { ProductCode = code, License = "L-0001", DeviceId = Environment.MachineName });
        Console.WriteLine("ActivateLicense: {0} {1}", activation.Status, activation.Message);
        var checkActivation = manager.CheckActivateLicense(new CheckActivationLicense { ProductCode = code, License = "L-0001", DeviceId = Environment.MachineName });
        Console.WriteLine("CheckActivateLicense: {0} {1}", checkActivation.Status, checkActivation.Message);
        // Stopped only after the last call, so forms opened by any of the calls above are
        // answered.
        timer.Stop();
    }
}
