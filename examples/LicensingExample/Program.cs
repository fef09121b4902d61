// Acts as the host of the licence plug-ins 012 (quariRa) and 013 (calnoNia) and prints where
// each check decides or where Mono stops it. Starts the refusing UserManager stand-in at the
// UserManagerUrl setting. Run under xvfb-run (the activation dialog is a WinForms form).
using System;
using System.ComponentModel;
using System.Configuration;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using quariRa.Model;

static class Program
{
    const string Ns = "http://schemas.datacontract.org/2004/07/DrareFen.Integra.Model";
    const string MesirGuid = "BC628615-4DCA-4B75-B467-1EFDAE1B8DBB"; // 012: "CE", 013: IntegraMESIR
    /// <summary>
    /// The same fixed value is passed as the usercode slot, as the CF argument of the quariRa
    /// checks and of the private calnoNia method, as the last part of the registry key and as the
    /// dialog's CF field.
    /// </summary>
    const string CF = "TSTLCN80A01H501X";
    /// <summary>
    /// Lets the reflection calls below reach private and static members as well as public ones,
    /// such as getPathComponentActive, AttivaCliente and the ModelAttivazione field.
    /// </summary>
    const BindingFlags Any = BindingFlags.Instance | BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public;

    /// <summary>
    /// Windows Forms needs a single-threaded apartment, and the activation dialog and the timer
    /// that drives it run on this thread.
    /// </summary>
    [STAThread]
    static int Main()
    {
        string url = ConfigurationManager.AppSettings["UserManagerUrl"];
        using (var server = new UserManagerStub.UserManagerServer(url))
        {
            server.Start();
            Console.WriteLine("UserManager stand-in on " + url);

            // The slot XML is built once, and the same string goes to CheckLicense of both
            // plug-ins.
            string slots = Slots(MesirGuid, "chk123", CF, "1");
            Console.WriteLine("slot XML: " + slots);

            Console.WriteLine("\n== 012 quariRa ==");
            // Each call goes through Run, so a check that throws prints "stopped" and the next
            // check still runs.
            Run("CheckLicense(slot xml)", () => new quariRa.Licensing().CheckLicense(slots));
            Run("CheckAssetLicense(1, CF, CE guid)", () => new quariRa.Licensing().CheckAssetLicense(1, CF, MesirGuid));
            Run("CheckIntermedixLicense(1, CF)", () => new quariRa.Licensing().CheckIntermedixLicense(1, CF));
            Run("GetSerialNumber(1, CF, CE guid)", () => new quariRa.Licensing().GetSerialNumber(1, CF, MesirGuid));
            Run("GetCodMedCCBASIC(1, CF)", () => new quariRa.Licensing().GetCodMedCCBASIC(1, CF));
            AttivaCliente();

            Console.WriteLine("\n== 013 calnoNia ==");
            string key = @"SOFTWARE\VALVIVEX\JALNENOR\Integrazioni\Integra\" + CF;
            // Passing false means no exception is thrown when the key is absent, so the first
            // calnoNia state always starts with no key for the CF.
            Registry.LocalMachine.DeleteSubKeyTree(key, false);
            Calnonia("no key for the CF", slots);
            // Registry.SetValue creates the key if it is missing and stores the text "True" as a
            // string value, not as a boolean.
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\" + key, "IntegraMESIR", "True");
            Calnonia("IntegraMESIR=True", slots);
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\" + key, "IntegraMESIR", "False");
            Calnonia("IntegraMESIR=False", slots);
            // Removes the key again so that the next run also starts from the "no key" state.
            Registry.LocalMachine.DeleteSubKeyTree(key, false);
        }
        return 0;
    }

    /// <summary>
    /// Builds a SlotCollection from four name/value pairs and returns the XML that its ToXmlString
    /// gives.
    /// </summary>
    static string Slots(string guid, string check, string cf, string id)
    {
        var sc = new SlotCollection();
        sc.Add(new Slot("productguid", guid));
        sc.Add(new Slot("checkvalue", check));
        sc.Add(new Slot("usercode", cf));
        sc.Add(new Slot("accusercode", id));
        return sc.ToXmlString();
    }

    /// <summary>
    /// Prints either the returned value or the exception that stopped the call. Calls made through
    /// MethodInfo.Invoke arrive wrapped in TargetInvocationException, so the loop unwraps them. For
    /// example, a wrapped InvalidOperationException is printed as "stopped:
    /// InvalidOperationException: …".
    /// </summary>
    static void Run(string what, Func<object> f)
    {
        try { Console.WriteLine(what + " -> " + f()); }
        catch (Exception ex)
        {
            while (ex is TargetInvocationException && ex.InnerException != null) ex = ex.InnerException;
            Console.WriteLine(what + " -> stopped: " + ex.GetType().Name + ": " + ex.Message);
        }
    }

    static void Calnonia(string state, string slots)
    {
        // One instance serves both the registry read and CheckLicense for this registry state.
        var lic = new calnoNia.Licensing();
        // getPathComponentActive is private and is reached through reflection. Its bool result is
        // printed as "S" for true and "N" for false.
        Run("[" + state + "] registry flag read (attiva)", () => (bool)typeof(calnoNia.Licensing).GetMethod("getPathComponentActive", Any).Invoke(lic, new object[] { CF, MesirGuid }) ? "S" : "N");
        Run("[" + state + "] CheckLicense(slot xml)", () => lic.CheckLicense(slots));
    }

    // AttivaCliente is private: the host reaches it through CheckLicense when the Clienti row is
    // missing, which takes the Data1 database. The dialog is driven through its own controls.
    static void AttivaCliente()
    {
        var lic = new quariRa.Licensing();
        // The private model is captured before the dialog opens so that its ServiceResult and
        // result can be printed after AttivaCliente returns.
        var model = (AttivazioneModel)typeof(quariRa.Licensing).GetField("ModelAttivazione", Any).GetValue(lic);
        int step = 0;
        bool waiting = false;
        DateTime deadline = DateTime.Now.AddSeconds(60);
        // A Windows Forms timer ticks on this thread only while a message loop is pumping, so the
        // handler acts while the dialog opened by AttivaCliente is up.
        var timer = new Timer { Interval = 200 };
        timer.Tick += (s, e) =>
        {
            // After 60 seconds without the dialog being closed, the whole process ends with exit
            // code 1.
            if (DateTime.Now > deadline) { Console.WriteLine("timeout"); Environment.Exit(1); }
            Form view = null;
            // The open forms are copied first because closing a form during the loop changes
            // Application.OpenForms.
            foreach (Form f in new System.Collections.ArrayList(Application.OpenForms))
            {
                // A message box found by its type name is printed from its private msgbox_text
                // field and closed. Clearing waiting lets the next step run on a later tick.
                if (f.GetType().Name == "MessageBoxForm")
                {
                    Console.WriteLine("   MessageBox: " + f.GetType().GetField("msgbox_text", Any).GetValue(f));
                    f.Close();
                    waiting = false;
                    return;
                }
                if (f is quariRa.View.AttivazioneView) view = f;
            }
            // waiting stays true from one click until its message box is closed, so each step
            // waits for the reply to the one before.
            if (view == null || waiting) return;
            waiting = true;
            Button ok = (Button)view.Controls["btnOK"];
            // The case uses the step's current value, and the post-increment advances it to the
            // next step.
            switch (step++)
            {
                case 0:
                    Console.WriteLine(" dialog shown; OK with empty fields");
                    // BeginInvoke posts the click, so the tick handler returns before the click's
                    // handling runs.
                    view.BeginInvoke((Action)ok.PerformClick);
                    break;
                case 1:
                    view.Controls["txtCF"].Text = CF;
                    view.Controls["txtUserName"].Text = "medico";
                    view.Controls["txtPassword"].Text = "password";
                    Console.WriteLine(" OK with CF, user, password (doctor id unknown, Data3 not read)");
                    view.BeginInvoke((Action)ok.PerformClick);
                    break;
                case 2:
                    // the request OnClickOK starts once the CF matches Data3 (Jet: not on Mono)
                    Console.WriteLine(" the controller's request to the licence server, as after a matching CF");
                    object controller = view.GetType().GetField("controller", Any).GetValue(view);
                    var worker = (BackgroundWorker)controller.GetType().GetField("requestWorker", Any).GetValue(controller);
                    // Starts the controller's private worker directly with the user name and
                    // password that the request expects.
                    worker.RunWorkerAsync(new[] { "medico", "password" });
                    break;
                // Any step after 2 presses Annulla once and stops the timer, so the dialog is not
                // driven again.
                default:
                    waiting = false;
                    Console.WriteLine(" Annulla");
                    view.BeginInvoke((Action)((Button)view.Controls["btnAnnulla"]).PerformClick);
                    timer.Stop();
                    break;
            }
        };
        timer.Start();
        // AttivaCliente is private, so it is invoked by reflection. "dialog closed" is printed
        // only if it returns without throwing.
        Run("AttivaCliente()", () => { typeof(quariRa.Licensing).GetMethod("AttivaCliente", Any).Invoke(lic, null); return "dialog closed"; });
        Console.WriteLine(" ServiceResult=" + model.ServiceResult + " result=" + model.result + " (no licence saved)");
    }
}
