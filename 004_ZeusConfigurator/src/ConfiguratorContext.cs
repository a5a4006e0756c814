/*
 * Runs the configurator as a tray-only application that controls one Windows service and hosts the
 * license and client windows. The constructor looks the service up by name. If it exists, the
 * constructor starts or continues it and builds the tray icon and menu; otherwise it reports the
 * error and sets ServerNotFound so the caller can skip the message loop. Menu handlers start and
 * stop the service through the shared ServiceController, then set the icon and the Start and Stop
 * items from the status read back afterwards. The two view models live as long as the context, are
 * handed to the forms they back, and are disposed in Exit after those forms close.
 */
using System;
using System.Linq;
using System.ServiceProcess;
using System.Windows.Forms;
using ZeusConfigurator.Helpers;
using ZeusConfigurator.Properties;
using ZeusConfigurator.ViewModels;
using ZeusConfigurator.Views;

namespace ZeusConfigurator
{
    class ConfiguratorContext : ApplicationContext
    {

        #region Constants
        /// <summary>
        /// The same name is used for the existence check and for the ServiceController, so it must
        /// be the service's short name, which is what CheckServiceExists compares.
        /// </summary>
        private const string SERVICE_NAME = "OlympLicServer";
        #endregion

        #region Private
        /// <summary>
        /// Created only when the service exists. Exit hides it before the application quits so the
        /// icon does not stay in the notification area.
        /// </summary>
        private NotifyIcon _trayIcon;

        private ServiceController _sc;
        /// <summary>
        /// Kept as fields so StartServer and StopServer can switch which of the two items is
        /// enabled.
        /// </summary>
        private MenuItem _startServer;
        private MenuItem _stopServer;

        private LicensesViewModel _licenses;
        /// <summary>
        /// Null while the window is closed. ShowLicenses uses this to keep at most one licenses
        /// window open, and the FormClosed handler resets it.
        /// </summary>
        private LicensesForm _licensesForm;
        private ClientsViewModel _clients;
        /// <summary>
        /// Null while the clients window is closed, with the same one-window rule as the licenses
        /// form.
        /// </summary>
        private ConnectedClients _clientsForm;
        #endregion

        #region Public
        /// <summary>
        /// Set only when the service is missing. In that case _sc, _trayIcon and both menu items
        /// stay null, so the context must not be run.
        /// </summary>
        public bool ServerNotFound { get; set; }
        #endregion

        #region Constructors
        public ConfiguratorContext()
        {
            // The view models are created before the service check, so the command-line setters in
            // Program reach them even when the service is missing.
            _licenses= new LicensesViewModel();
            _clients = new ClientsViewModel();

            if (this.CheckServiceExists(SERVICE_NAME))
            { 
                _sc = new ServiceController(SERVICE_NAME);
                // Opening the configurator starts the service if it is stopped, or continues it if
                // it is paused. The menu then begins in the "running" state, with Start disabled and
                // Stop enabled; if that fails, the error is shown and the menu begins "stopped".
                var running = true;
                // StartPending already counts as running, so no second start is requested while
                // the service is coming up.
                if ((_sc.Status != ServiceControllerStatus.Running) && (_sc.Status != ServiceControllerStatus.StartPending))
                {
                    try
                    {
                        if (_sc.Status == ServiceControllerStatus.Paused)
                            _sc.Continue();
                        else
                            _sc.Start();
                    }
                    catch (Exception exc)
                    {
                        running = false;
                        // The dialog shows the failure text, a blank line, then the details label
                        // followed by the exception message.
                        MessageBox.Show(string.Format("{0}\n\n{1} {2}", Resources.CannotStartServerError, Resources.ErrorDetails, exc.Message), Resources.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    }
                }

                _startServer = new MenuItem(Resources.MenuStartServer, this.OnStartServer)
                {
                    Enabled = !running
                };
                _stopServer = new MenuItem(Resources.MenuStopServer, this.OnStopServer)
                {
                    Enabled = running
                };

                // The icon reflects the starting state: key_on when running, key_off otherwise.
                // The "-" entries become separators in the context menu.
                _trayIcon = new NotifyIcon()
                {
                    Icon = running ? Resources.key_on : Resources.key_off,
                    ContextMenu = new ContextMenu(new[] { 
                        new MenuItem(Resources.MenuManageLicenses, this.OnShowLicenses),
                        new MenuItem(Resources.MenuViewClients, this.OnShowClients),
                        new MenuItem("-"),
                        _startServer,
                        _stopServer,
                        new MenuItem("-"),
                        new MenuItem(Resources.MenuStopConfigurator, this.OnExit)
                    }),
                    Text = Resources.ApplicationName,
                    Visible = true
                };
                // Left clicks open the licenses window. The context menu appears on right click
                // through NotifyIcon itself.
                this._trayIcon.MouseClick += TrayIconClick;
            }
            else
            {
                MessageBox.Show(Resources.ServiceNotFoundError, Resources.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
                ServerNotFound = true;
            }
        }
        #endregion

        #region API

        private void OnExit(object sender, EventArgs e)
        {
            Exit();
        }

        /// <summary>
        /// Each form is closed before its view model is disposed, so no open window is left working
        /// against a disposed model. Closing raises FormClosed, whose handler already disposes the
        /// form and clears the field before the explicit null that follows.
        /// </summary>
        private void Exit()
        {
            if (_licensesForm != null)
            {
                _licensesForm.Close();
                _licensesForm = null;
            }
            if (_licenses != null)
            {
                _licenses.Dispose();
                _licenses = null;
            }
            if (_clientsForm != null)
            {
                _clientsForm.Close();
                _clientsForm = null;
            }
            if (_clients != null)
            {
                _clients.Dispose();
                _clients = null;
            }
            if (_trayIcon != null)
            {
                _trayIcon.Visible = false;
            }
            Application.Exit();
        }

        /// <summary>
        /// The null check lets this be called after Exit has cleared the view model without a
        /// NullReferenceException.
        /// </summary>
        public void DeactivateAllLicenses()
        {
            if (_licenses != null)
            {
                _licenses.DeactivateAllLicenses();
            }
        }

        private void TrayIconClick(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
                ShowLicenses();
        }

        private void OnShowLicenses(object sender, EventArgs e)
        {
            ShowLicenses();
        }

        /// <summary>
        /// A second request only brings the open window forward, so only one form instance uses the
        /// licenses view model at a time.
        /// </summary>
        public void ShowLicenses()
        {
            if (_licensesForm != null)
            {
                _licensesForm.BringToFront();
                return;
            }
            _licensesForm = new LicensesForm(_licenses);
            _licensesForm.FormClosed += LicensesFormClosed;
            _licensesForm.Show();
        }

        /// <summary>
        /// Disposing the form and clearing the field here means the next ShowLicenses builds a
        /// fresh form instead of touching a closed one.
        /// </summary>
        private void LicensesFormClosed(object sender, EventArgs e)
        {
            _licensesForm.Dispose();
            _licensesForm = null;
        }

        /// <summary>
        /// Forwards to the clients view model. Program calls this for the /proxy switch and passes
        /// an empty string when no value follows.
        /// </summary>
        public void SetProxyManual(string proxy)
        {
            _clients.SetProxyManual(proxy);
           
        }

        /// <summary>
        /// Reads the default proxy through ProxyHelper and stores it through the clients view
        /// model. Program uses this for the /i switch.
        /// </summary>
        public void SetProxyInstall()
        {
            var proxy = ProxyHelper.GetDefaultProxy();
            _clients.SetProxyDefault(proxy);

        }

        public void SetTestServer(bool isTest)
        {
            _clients.SetServer(isTest);
        }

        public void SetDiscovery(bool isDiscoverable)
        {
            _clients.SetDiscovery(isDiscoverable);
        }

        private void OnShowClients(object sender, EventArgs e)
        {
            ShowClients();
        }
        /// <summary>
        /// Same one-window rule as ShowLicenses, applied to the connected-clients form.
        /// </summary>
        public void ShowClients()
        {
            if (_clientsForm != null)
            {
                _clientsForm.BringToFront();
                return;
            }
            _clientsForm = new ConnectedClients(_clients);
            _clientsForm.FormClosed += ClientsFormClosed;
            _clientsForm.Show();
        }

        private void ClientsFormClosed(object sender, EventArgs e)
        {
            _clientsForm.Dispose();
            _clientsForm = null;
        }

        /// <summary>
        /// Matches the short name with an exact, case-sensitive comparison against every installed
        /// service.
        /// </summary>
        private bool CheckServiceExists(string serviceName)
        {
            return ServiceController.GetServices().Count(s => s.ServiceName == serviceName) > 0;
        }

        private void OnStartServer(object sender, EventArgs e)
        {
            StartServer();
        }

        /// <summary>
        /// Refreshes first, so the decision uses the current state rather than the status cached at
        /// the last refresh. For example, a Paused service is continued and usually reads back as
        /// ContinuePending, which counts as success. A StopPending service only gets the
        /// ServerStopPending text, still reads back StopPending, and that text appears as the error
        /// detail.
        /// </summary>
        private void StartServer()
        {
            // Stays UnknownError when no case set a message and nothing threw, yet the read-back
            // does not count as started, for example when Start returned but the service reads
            // Stopped again.
            var errorMessage = Resources.UnknownError;
            try
            {
                _sc.Refresh();
                switch (_sc.Status)
                {
                    case ServiceControllerStatus.PausePending:
                        errorMessage = Resources.ServerPausePending;
                        break;
                    case ServiceControllerStatus.ContinuePending:
                        errorMessage = Resources.ServerContinuePending;
                        break;
                    case ServiceControllerStatus.StopPending:
                        errorMessage = Resources.ServerStopPending;
                        break;
                    // Stopped leads to Start and Paused to Continue. A pending state only sets a
                    // message, because Start would throw while a transition is in progress.
                    case ServiceControllerStatus.Stopped:
                        _sc.Start();
                        break;
                    case ServiceControllerStatus.Paused:
                        _sc.Continue();
                        break;
                }
            }
            catch (Exception exc)
            {
                errorMessage = exc.Message;
            }
            // The result is read again after the attempt. A StartPending or ContinuePending state
            // counts as success, because Start and Continue return without waiting for Running.
            _sc.Refresh();
            if ((_sc.Status == ServiceControllerStatus.Running) || (_sc.Status == ServiceControllerStatus.StartPending) || (_sc.Status == ServiceControllerStatus.ContinuePending))
            {
                // The icon and menu change only after a successful read-back. On failure they keep
                // their previous state.
                _trayIcon.Icon = Resources.key_on;
                _startServer.Enabled = false;
                _stopServer.Enabled = true;
            }
            else
            {
                MessageBox.Show(string.Format("{0}\n\n{1} {2}", Resources.CannotStartServerError, Resources.ErrorDetails, errorMessage), Resources.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }

        }

        private void OnStopServer(object sender, EventArgs e)
        {
            StopServer();
        }

        /// <summary>
        /// Mirrors StartServer: it refreshes, acts by state, then refreshes again and judges the
        /// result. For example, an already Stopped service needs no action, reads back Stopped, and
        /// still takes the success path, so the view models are notified again.
        /// </summary>
        private void StopServer()
        {
            var errorMessage = Resources.UnknownError;
            try
            {
                _sc.Refresh();
                switch (_sc.Status)
                {
                    case ServiceControllerStatus.ContinuePending:
                        errorMessage = Resources.ServerContinuePending;
                        break;
                    case ServiceControllerStatus.StartPending:
                        errorMessage = Resources.ServerStartPending;
                        break;
                    // Running and Paused are stopped. PausePending only sets a message, because
                    // Stop would throw while a transition is in progress.
                    case ServiceControllerStatus.Running:
                        _sc.Stop();
                        break;
                    case ServiceControllerStatus.Stopped:
                        break;
                    case ServiceControllerStatus.PausePending:
                        errorMessage = Resources.ServerPausePending;
                        break;
                    case ServiceControllerStatus.Paused:
                        _sc.Stop();
                        break;
                    default:
                        break;
                }
            }
            catch (Exception exc)
            {
                errorMessage = exc.Message;
            }
            _sc.Refresh();
            // Success here means Stopped or StopPending. The view models are told the server is
            // gone only in that case.
            if ((_sc.Status == ServiceControllerStatus.Stopped) || (_sc.Status == ServiceControllerStatus.StopPending))
            {
                _trayIcon.Icon = Resources.key_off;
                _startServer.Enabled = true;
                _stopServer.Enabled = false;
                this.StopServerComunication();
            }
            else
            {
                MessageBox.Show(
                    string.Format("{0}\n\n{1} {2}", Resources.CannotStopServerError, Resources.ErrorDetails, errorMessage),
                    Resources.ApplicationName, 
                    MessageBoxButtons.OK, 
                    MessageBoxIcon.Stop);
            }

        }

        /// <summary>
        /// Notifies the licenses view model, then the clients view model, that the server has
        /// stopped.
        /// </summary>
        private void StopServerComunication()
        {
            _licenses.ServerStoped();
            _clients.ServerStoped();
        }
        #endregion
    }
}
