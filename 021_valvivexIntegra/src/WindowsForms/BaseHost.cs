/*
 * Base form for the host applications. It owns a tray NotifyIcon, shows NotifyMessage balloons on
 * it, and opens and closes the gateway ServiceHost at Endpoint. Subclasses override the virtual
 * hooks for context setup, the host's Opened event and left clicks on the tray icon. Endpoint must
 * be set before InizializedServiceHost runs, because the host is built from it.
 */
using System;
using System.Drawing;
using System.ServiceModel;
using System.Windows.Forms;
using valvivex.Integra.Gateway;
using valvivex.Integra.Messages;

namespace valvivex.Integra.WindowsForms
{
    /// <summary>
    /// Form base degli host: icona nella tray con i balloon e ServiceHost del gateway all'Endpoint.
    /// </summary>
    public class BaseHost : Form
    {
        protected NotifyIcon notifyIcon;
        private ServiceHost _serviceHost;

        public BaseHost()
        {
            this.notifyIcon = new NotifyIcon();
            this.notifyIcon.MouseDown += (sender, e) =>
            {
                if (e.Button == MouseButtons.Left)
                {
                    // Only the left button reaches the hook. Its signature takes a WPF
                    // RoutedEventArgs, so it gets a new empty one.
                    this.notifyIcon_TrayLeftMouseDown(sender, new System.Windows.RoutedEventArgs());
                }
            };
        }

        public string Endpoint { get; set; }

        public bool MdrHost { get; set; }

        /// <summary>
        /// Icona mostrata nella tray.
        /// </summary>
        public Icon IconTryBar
        {
            get { return this.notifyIcon.Icon; }
            set
            {
                this.notifyIcon.Icon = value;
                // The tooltip copies the form's Text at the moment the icon is assigned; later
                // changes to Text do not reach it.
                this.notifyIcon.Text = this.Text;
                this.notifyIcon.Visible = true;
            }
        }

        public virtual void InizializeContext(string endpoint)
        {
        }

        public virtual void IntegraServiceHost_Opened(object sender, EventArgs e)
        {
        }

        public virtual void notifyIcon_TrayLeftMouseDown(object sender, System.Windows.RoutedEventArgs e)
        {
        }

        public void BalloonMessage(NotifyMessage message)
        {
            // The title comes from the process context and stays null until ProjectDisplayName is
            // set.
            this.notifyIcon.BalloonTipTitle = IntegraContext.Current.ProjectDisplayName;
            this.notifyIcon.BalloonTipText = message.Text;
            this.notifyIcon.BalloonTipIcon = ToolTipIcon.Info;
            this.notifyIcon.ShowBalloonTip(5000);
        }

        /// <summary>
        /// Apre il gateway all'Endpoint; Opened arriva a IntegraServiceHost_Opened.
        /// </summary>
        public void InizializedServiceHost()
        {
            _serviceHost = IntegraGatewayWCF.CreateServiceHost(this.Endpoint);
            // The handler is attached before Open, so the Opened event raised during Open is not
            // missed.
            _serviceHost.Opened += this.IntegraServiceHost_Opened;
            _serviceHost.Open();
        }

        public void CloseServiceHost()
        {
            // Nothing happens if the host was never created or is not in the Opened state, for
            // example when it is already closed or faulted.
            if (_serviceHost != null && _serviceHost.State == CommunicationState.Opened)
            {
                _serviceHost.Close();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Only the tray icon is disposed here, which also takes it off the tray. The
                // service host is closed only through CloseServiceHost.
                this.notifyIcon.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
