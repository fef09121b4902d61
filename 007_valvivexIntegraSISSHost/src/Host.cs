/*
 * Runs an invisible Windows Forms host whose only visible surface is the tray notify icon.
 * Construction builds the form and fills the shared IntegraContext from the endpoint. Loading the
 * form starts the service host and subscribes to MessageBroker messages, which are shown as
 * balloon tips. When the service host opens, the dispatcher, the scheduler and the "services
 * started" balloon are set up on the UI thread. Closing the form, from the tray menu or from
 * CloseHost, shuts the service host down in the FormClosing handler.
 */
using System;
using System.Windows.Forms;

using valvivex.Integra;
using valvivex.Integra.Bootstrapper;
using valvivex.Integra.Common;
using valvivex.Integra.Common.Scheduler;
using valvivex.Integra.Commons;
using valvivex.Integra.Controllers;
using valvivex.Integra.Messages.Markers;
using valvivex.Integra.Triggers;
using valvivex.Integra.WindowsForms;
using valvivex.IntegraSISS.Commons;

namespace valvivex.IntegraSISS.Host
{
    public class Host : BaseHost, IHostServices
    {
        private System.ComponentModel.IContainer components;
        public event EventHandler ClosedHost;
        public Host(string endpoint)
        {
            this.Endpoint = endpoint;
            // An endpoint ending in "MdR" marks this host as the MdR variant. That choice later
            // limits scheduled actions to a single running process and leaves TipoApplicazione
            // unset.
            this.MdrHost = this.Endpoint.EndsWith("MdR");

            this.InitializeComponent();

            // Runs after InitializeComponent, so the notify icon already exists when the tray icon
            // is loaded.
            this.InizializeContext(endpoint);
        }

        public override void InizializeContext(string endpoint)
        {
            this.Endpoint = endpoint;
            this.MdrHost = this.Endpoint.EndsWith("MdR");

            IntegraContext.Current.ProjectName = ProjectSettings.ProjectName;
            IntegraContext.Current.ProjectDisplayName = ProjectSettings.ProjectDisplayName;
            IntegraContext.Current.ProjectIdentifier = ProjectSettings.ProjectIdentifier;

            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Host));
            this.IconTryBar = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));

            // For other non-empty endpoints the last character becomes TipoApplicazione; for
            // example, "ServiceA" gives "A". An empty endpoint sets nothing.
            if (!this.MdrHost && this.Endpoint.Length > 0)
            {
                IntegraContext.Current.TipoApplicazione = this.Endpoint.Substring(this.Endpoint.Length - 1, 1);
            }
        }

        #region EVENT HANDLER
        public override void IntegraServiceHost_Opened(object sender, EventArgs e)
        {
            // Runs through Invoke because this event may arrive off the UI thread, while the
            // balloon and the form need the thread that owns the form's handle.
            Func del = new Func(() =>
            {
                Dispatcher.SetHostServices(this);
                Dispatcher.SendAction("App/PreloadTransform", null);
                // The scheduler gets CanExecuteScheduledAction as its predicate, so each scheduled
                // run first checks the process count.
                new SchedulerHost(this.CanExecuteScheduledAction);
                base.BalloonMessage(valvivex.Integra.Messages.NotifyMessage.Show("Servizi avviati"));
            });

            this.Invoke(del);
        }

        public override void notifyIcon_TrayLeftMouseDown(object sender, System.Windows.RoutedEventArgs e)
        {
        }
        #endregion

        #region PROTECTED METHODS

        protected virtual void OnClosedHost(EventArgs e)
        {
            this.ClosedHost?.Invoke(this, e);
        }
        #endregion
        public void CloseHost()
        {
            // Close raises FormClosing, which stops the service host. ClosedHost is raised only
            // after that, and only on this path; the tray menu closes without raising it.
            this.Close();
            this.OnClosedHost(EventArgs.Empty);
        }

        private bool CanExecuteScheduledAction()
        {
            bool action = true;

            var processName = Application.ProductName;

            // The process is looked up by Application.ProductName. An MdR host returns false as
            // soon as a second process with that name is running; a non-MdR host always returns
            // true.
            if (this.MdrHost && System.Diagnostics.Process.GetProcessesByName(processName).Length > 1)
            {
                action = false;
            }

            return action;
        }

        private void chiudiToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show("Disattivando il servizio non sarà possibile interagire col sistema ACN " +
                "si è sicuri di voler continuare?", "Servizi ACN", MessageBoxButtons.YesNo) == DialogResult.Yes)
            {
                this.Close();
            }
        }
        private void BaseHost_FormClosing(object sender, FormClosingEventArgs e)
        {
            this.CloseServiceHost();

        }
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        private System.Windows.Forms.ContextMenuStrip MenuServizio;
        private System.Windows.Forms.ToolStripMenuItem chiudiToolStripMenuItem;
        /// <summary>
        /// Opacity 0, no border, no taskbar entry and a zero-height client area keep the form
        /// unseen. The only user interaction is the "Chiudi" item on the notify icon's context
        /// menu.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Host));
            this.MenuServizio = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.chiudiToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.MenuServizio.SuspendLayout();
            this.SuspendLayout();
            //
            // MenuServizio
            //
            this.MenuServizio.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.chiudiToolStripMenuItem});
            this.MenuServizio.Name = "MenuServizio";
            this.MenuServizio.Size = new System.Drawing.Size(110, 26);
            //
            // chiudiToolStripMenuItem
            //
            this.chiudiToolStripMenuItem.Name = "chiudiToolStripMenuItem";
            this.chiudiToolStripMenuItem.Size = new System.Drawing.Size(109, 22);
            this.chiudiToolStripMenuItem.Text = "Chiudi";
            this.chiudiToolStripMenuItem.Click += new System.EventHandler(this.chiudiToolStripMenuItem_Click);
            this.notifyIcon.ContextMenuStrip = this.MenuServizio;
            //
            // BaseHost
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(198, 0);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "BaseHost";
            this.Opacity = 0D;
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Text = "Integrazione SISS";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.BaseHost_FormClosing);
            this.Load += new System.EventHandler(this.BaseHost_Load);
            this.MenuServizio.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        void IHostServices.BalloonMessage(valvivex.Integra.Messages.NotifyMessage message)
        {
            base.BalloonMessage(message);
        }

        private void BaseHost_Load(object sender, EventArgs e)
        {
            this.Hide();

            // Reading Handle forces creation of the window handle, which InvokeRequired and Invoke
            // in the subscriber below depend on.
            var testo = this.Handle;

            valvivex.Integra.Messages.NotifyMessage messaggio = valvivex.Integra.Messages.NotifyMessage.Show("Avvio dei servizi in corso...");

            this.BalloonMessage(messaggio);
            this.InizializedServiceHost();

            // Broker messages can arrive on any thread, so each one is marshalled to the UI thread
            // before it is shown. An exception from showing a message is logged and goes no
            // further.
            Action<valvivex.Integra.Messages.NotifyMessage> action = dato =>
            {
                try
                {
                    if (this.InvokeRequired)
                    {
                        this.Invoke(new Action<valvivex.Integra.Messages.NotifyMessage>((state) =>
                        {
                            this.BalloonMessage(state);
                        }), dato);
                    }
                    else
                    {
                        this.BalloonMessage(dato);
                    }
                }
                catch (Exception ex)
                {
                    IntegraLogger.Current.Error(ex.Message, ex);
                }
            };
            MessageBroker.Instance.RegisterSubscriber(action, this);
        }

        #region private methods
        /// <summary>
        /// A parameterless void delegate, used to hand the lambda in IntegraServiceHost_Opened to
        /// Invoke.
        /// </summary>
        private delegate void Func();
        #endregion
    }
}
