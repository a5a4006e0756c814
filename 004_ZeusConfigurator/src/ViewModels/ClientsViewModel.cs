/*
 * Holds a license server client aimed at the local host name and mirrors its list of connected
 * clients in a bindable list. The Set methods pass settings straight to that client, and Refresh
 * reloads the list. After the client call, ProcessClientError reads the client's LastError to
 * decide whether to show a server error instead of updating.
 */
using Ralrevio.OlympLicClient;
using System;
using System.ComponentModel;
using System.Net;

namespace ZeusConfigurator.ViewModels {
    class ClientsViewModel : IDisposable, INotifyPropertyChanged {
        private LicServerClient _client;

        public event PropertyChangedEventHandler PropertyChanged;

        public BindingList<string> Clients { get; }

        public ClientsViewModel() {
            _client = new LicServerClient();
            _client.SetLicenceServerAddress(Dns.GetHostName());
            Clients = new BindingList<string>();
        }

        ~ClientsViewModel() {
            Dispose();
        }

        public void Dispose() {
            if (Clients != null)
                Clients.Clear();
            if (_client != null) {
                _client.Dispose();
                _client = null;
            }
        }

        public void SetServer(bool isTest) {
            _client.SetServer(isTest);
        }

        public void SetProxyManual(string proxy) {
            _client.SetProxyManual(proxy);
        }

        public void SetProxyDefault(string proxy) {
            _client.SetProxyDefault(proxy);
        }

        public void SetDiscovery(bool isDiscoverable) {
            _client.SetDiscovery(isDiscoverable);
        }

        public void Refresh() {
            var clients = _client.GetAllConnectedClients();

            // LastError reflects the call just made, so on failure the error is shown and the
            // previous list is left untouched.
            if (ProcessClientError()) {
                Clients.Clear();
                foreach (var client in clients)
                    Clients.Add(client);
            }
        }

        public void ServerStoped() {
            _client.CloseClient(true);
        }

        /// <summary>
        /// Returns true when the client reported no error; otherwise shows the ServerError resource
        /// text followed by LastError and returns false.
        /// </summary>
        private bool ProcessClientError() {
            if (!string.IsNullOrEmpty(_client.LastError)) {
                Messager.ShowMessage(new Ralrevio.LicenseCommon.Messaging.Message() { MessageText = $"{Properties.Resources.ServerError}\n\n{_client.LastError}", MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error });
                return false;
            }

            return true;
        }
    }
}
