/*
 * Runs a single-instance WCF license service: clients exchange encrypted JSON messages that are
 * decrypted, dispatched by message type to license, payroll and settings handlers, and answered
 * with an encrypted JSON reply. Introduction returns the client id that SecurityManager produces,
 * and ProcessMessage takes a client id for decrypting the request and encrypting the reply. The
 * helpers that depend on the server URL and proxy (_licActivator, _licFile, _collectorManager,
 * _proxyProvider) are built by SpustiForesta. SpustiForesta runs in the constructor and again
 * whenever the test-server or proxy setting changes, while the other helpers are created once.
 * ProjectInstaller registers the process as an automatically started Windows service running as
 * LocalSystem.
 */
using Ralrevio.LicenseCommon.Helpers;
using Ralrevio.LicenseCommon.Results;
using Ralrevio.LicenseCommon.ServerMessaging;
using Ralrevio.Licenses;
using Ralrevio.Licenses.Utils;
using Ralrevio.OlympLicService.Helpers;
using Ralrevio.OlympLicService.License;
using Ralrevio.OlympLicService.PayrollChecking;
using Ralrevio.OlympLicService.PayrollCollector;
using Ralrevio.OlympLicService.Security;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using OlympLicService.License;
using System;
using System.ComponentModel;
using System.Configuration.Install;
using System.Linq;
using System.Reflection;
using System.ServiceModel;
using System.ServiceProcess;
using Properties = global::OlympLicService.Properties;

namespace Ralrevio.OlympLicService
{
	/// <summary>
	/// WCF creates one instance of this class for all clients, so every field below is shared by
	/// all clients and all calls.
	/// </summary>
	[ServiceBehavior(InstanceContextMode = InstanceContextMode.Single)]
	internal class OlympLicService : ILicService
	{
		/// <summary>
		/// Assigned only by SpustiForesta and replaced when a server or proxy setting changes;
		/// handlers read the field at call time and so use the newest instance.
		/// </summary>
		private LicenseActivator _licActivator;
		private LicenseFileManipulator _licFile;
		/// <summary>
		/// Created once in the constructor, unlike the activator and file helpers, so it keeps its
		/// state across server or proxy changes.
		/// </summary>
		private DailyVerifications _dailyVerifications;
		private PayrollInfoManager _payrollInfoManager;
		private SecurityManager _security;
		private CollectorManager _collectorManager;
		private ProxyProvider _proxyProvider;

		private OlympSynchro _synchronizer;

		public OlympLicService()
		{
			// Must run first, because it creates the activator, file and collector helpers that
			// the handlers depend on.
			SpustiForesta();
			_synchronizer = new OlympSynchro();
			_dailyVerifications = new DailyVerifications();
			_payrollInfoManager = new PayrollInfoManager();
			// Called right after construction, before any client request can reach the payroll
			// manager.
			_payrollInfoManager.LockAllFiles();
			_security = new SecurityManager();
		}

		/// <summary>
		/// Does nothing when the flag is unchanged; otherwise it saves the flag before calling
		/// SpustiForesta, which reads Settings.Default.TestServer to build the server URL.
		/// </summary>
		private void SetServer(bool testServer)
		{
			if (testServer != Properties.Settings.Default.TestServer)
			{
				Properties.Settings.Default.TestServer = testServer;
				Properties.Settings.Default.Save();

				SpustiForesta();
			}
		}

		/// <summary>
		/// Any exception from the handshake is swallowed, so a failed introduction returns null to
		/// the caller instead of a fault.
		/// </summary>
		public byte[] Introduction(byte[] message)
		{
			byte[] clientId = null;
			try
			{
				clientId = _security.ProcessIntroduction(message);
			}
			catch (Exception)
			{
			}

			return clientId;
		}

		/// <summary>
		/// Pipeline: decrypt with the client's id, deserialize to LicServerMessage, dispatch,
		/// serialize the reply with indentation, then encrypt. An empty message, a failed decrypt
		/// or parse, an unknown type or a null handler reply all yield an empty string.
		/// </summary>
		public string ProcessMessage(byte[] client, string message)
		{
			string clientReply = string.Empty;

			if (string.IsNullOrEmpty(message) == false)
			{
				LicServerMessage msg = null;
				try
				{
					string decryptedMessage = _security.Decrypt(client, message);
					if (string.IsNullOrEmpty(decryptedMessage) == false)
					{
						msg = JsonConvert.DeserializeObject<LicServerMessage>(decryptedMessage);
					}
				}
				catch (Exception)
				{
				}

				// Only decryption and parsing are inside the try, so an exception thrown by a
				// handler (for example bool.Parse on a bad value) leaves this method.
				if (msg != null)
				{
					LicServerMessage reply = ProcessClientRequest(client, msg);

					if (reply != null)
					{
						var response = JsonConvert.SerializeObject(reply, Formatting.Indented);
						clientReply = _security.Encrypt(client, response);
					}
				}
			}

			return clientReply;
		}

		/// <summary>
		/// Always true and needs no handshake or decryption, so a client can test reachability
		/// alone.
		/// </summary>
		public bool Ping()
		{
			return true;
		}

		/// <summary>
		/// Goodbye is the only case that uses the client id; any unlisted message type falls
		/// through to null, which ProcessMessage turns into an empty reply.
		/// </summary>
		private LicServerMessage ProcessClientRequest(byte[] clientId, LicServerMessage msg)
		{
			if (msg != null)
			{
				switch (msg.MessageType)
				{
					case LicServerMessage.eMessageType.ActivationRequest:
						return ProcessActivationRequest(msg);

					case LicServerMessage.eMessageType.ReactivationRequest:
						return ProcessReactivationRequest(msg);

					case LicServerMessage.eMessageType.DeactivationRequest:
						return ProcessDeactivationRequest(msg);

					case LicServerMessage.eMessageType.VerifyRequest:
						return ProcessVerifyRequest(msg);

					case LicServerMessage.eMessageType.GetLic:
						return ProcessGetLicenseRequest(msg);

					case LicServerMessage.eMessageType.GetAllLics:
						return ProcessGetAllLicensesRequest(msg);

					case LicServerMessage.eMessageType.IsLowerLic:
						return ProcessIsLowerLicense(msg);

					case LicServerMessage.eMessageType.SetLowerLic:
						return ProcessSetLowerLicense(msg);

					case LicServerMessage.eMessageType.GetForestVersion:
						return GetForestVersion(msg);

					case LicServerMessage.eMessageType.SetTestServer:
						return ProcessSetServer(msg);

					case LicServerMessage.eMessageType.UpdatePayrolInfo:
						return ProcessUpdatePayrollInformation(msg);

					case LicServerMessage.eMessageType.GetPayrollInfo:
						return ProcessGetPayrollInformation(msg);

					case LicServerMessage.eMessageType.GetAllPayrolInfo:
						return ProcessGetAllPayrollInformation(msg);

					case LicServerMessage.eMessageType.SynchronizePayroll:
						return ProcessSynchronizePayrollInfo(msg);

					case LicServerMessage.eMessageType.SetBlockedCompany:
						return ProcessSetBlockedCompany(msg);

					case LicServerMessage.eMessageType.GetAllClients:
						return ProcessGetAllConnectedClients(msg);

					case LicServerMessage.eMessageType.SetProxyDefault:
						return ProcessSetProxyDefault(msg);

					case LicServerMessage.eMessageType.SetProxyManual:
						return ProcessSetProxyManual(msg);

					case LicServerMessage.eMessageType.SetDiscovery:
						return ProcessSetDiscovery(msg);

					case LicServerMessage.eMessageType.Goodbye:
						return ProcessGoodbye(clientId);

					default:
						break;
				}
			}
			return null;
		}

		/// <summary>
		/// The reply object is serialized into the Message string, so the client receives JSON
		/// nested inside the outer message JSON. A string reply is serialized with quotes, for
		/// example "1.0" becomes "\"1.0\"". A null reply gives null.
		/// </summary>
		private LicServerMessage CreateServerResponse(LicServerMessage.eMessageType responseType, object reply)
		{
			if (reply != null)
			{
				var response = JsonConvert.SerializeObject(reply, Formatting.Indented);

				return new LicServerMessage()
				{
					MessageType = responseType,
					Message = response,
				};
			}
			return null;
		}

		private LicServerMessage ProcessGoodbye(byte[] clientId)
		{
			_security.ProcessGoodBye(clientId);

			// An empty, non-null message, so the client still gets an encrypted reply rather than
			// an empty string.
			return new LicServerMessage();
		}

		private LicServerMessage ProcessSetServer(LicServerMessage msg)
		{
			// bool.Parse accepts only "true" or "false" (case-insensitive); any other text throws.
			bool value = bool.Parse(msg.Message);
			SetServer(value);

			return new LicServerMessage();
		}

		private LicServerMessage ProcessSetDiscovery(LicServerMessage msg)
		{
			bool value = bool.Parse(msg.Message);
			// Only saved; no helpers are rebuilt, because nothing in SpustiForesta reads this
			// setting.
			if (Properties.Settings.Default.IsDiscoverable != value)
			{
				Properties.Settings.Default.IsDiscoverable = value;
				Properties.Settings.Default.Save();
			}
			return new LicServerMessage();
		}

		private LicServerMessage ProcessSetProxyDefault(LicServerMessage msg)
		{
			// A changed value is saved and SpustiForesta then creates a new ProxyProvider and new
			// helpers that take its proxy address.
			if (Properties.Settings.Default.ProxyAuto != msg.Message)
			{
				Properties.Settings.Default.ProxyAuto = msg.Message;
				Properties.Settings.Default.Save();

				SpustiForesta();
			}
			return new LicServerMessage();
		}

		private LicServerMessage ProcessSetProxyManual(LicServerMessage msg)
		{
			if (Properties.Settings.Default.ProxyManual != msg.Message)
			{
				Properties.Settings.Default.ProxyManual = msg.Message;
				Properties.Settings.Default.Save();

				SpustiForesta();
			}
			return new LicServerMessage();
		}

		/// <summary>
		/// On OK, a lower license goes to the temp file and the client gets the license already in
		/// the main file. Otherwise the new license replaces the main file. Either way, the license
		/// is passed to the synchronizer and registered for daily checks.
		/// </summary>
		private LicServerMessage ProcessActivationRequest(LicServerMessage msg)
		{
			var licInfo = JsonConvert.DeserializeObject<BasicLicenseInfo>(msg.Message);

			LicenseServiceResult<Ralrevio.Licenses.Utils.Models.GetLicenseResponseData> reply = _licActivator.Activate(licInfo.LicenseNumber, licInfo.InstallationName);
			// Must run before the OK test below, because it can change an OK result into
			// LicenseNotFound or LicenceHasExpired, and then nothing is saved.
			ChechkActivationLicenseResult(licInfo, reply);

			if (reply.ResponseData?.Result == GetLicenseResult.OK)
			{
				if (_licFile.IsLowerLicense(reply.ResponseData.SignedLicense))
				{
					_licFile.SaveTempLicenseToFile(reply.ResponseData.SignedLicense);
					var tmpLicense = _licFile.ReadLicenseFromFile(licInfo.LicenseNumber);
					// Null when no main license file exists; the new license waits in the temp
					// file until SetLowerLic promotes it.
					reply.ResponseData.SignedLicense = tmpLicense?.ResponseData;
				}
				else
				{
					_licFile.SaveLicenseToFile(reply.ResponseData.SignedLicense);
				}

				_synchronizer.AktivateLicense(reply.ResponseData.SignedLicense);
				_dailyVerifications.CheckLicenceEveryDay(reply.ResponseData.SignedLicense.License.LicenseNumber, true);
			}

			return CreateServerResponse(LicServerMessage.eMessageType.ActivationReply, reply);
		}

		/// <summary>
		/// Both rejected cases deactivate the installation on the server, so no activation is left
		/// open for a result reported to the client as failed.
		/// </summary>
		private void ChechkActivationLicenseResult(BasicLicenseInfo licInfo, LicenseServiceResult<Ralrevio.Licenses.Utils.Models.GetLicenseResponseData> reply)
		{
			if (reply.ResponseData?.Result == GetLicenseResult.LicenceAlreadyActivated)
			{
				_licActivator.Deactivate(licInfo.LicenseNumber);
				reply.ResponseData.Result = GetLicenseResult.LicenseNotFound;
			}
			else if (reply.ResponseData?.Result == GetLicenseResult.OK)
			{
				// A zostava attribute of 0 in the license data is treated as expired: the
				// installation is deactivated and the client gets an error message.
				int zostava = JsonHelper.GetJsonAttributeValue<int>(reply.ResponseData.SignedLicense.License?.Data, Properties.Resources.attributeZostava);
				if (zostava == 0)
				{
					_licActivator.Deactivate(licInfo.LicenseNumber);
					reply.ResponseData.Result = GetLicenseResult.LicenceHasExpired;
					reply.ResponseMessage.MessageText = Properties.LicenseResultMessages.StandardLic;
					reply.ResponseMessage.MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error;
				}
			}
		}

		/// <summary>
		/// Same follow-up as activation, but the saving and temp-file handling are done inside
		/// ReactivationRequest.
		/// </summary>
		private LicServerMessage ProcessReactivationRequest(LicServerMessage msg)
		{
			var licInfo = JsonConvert.DeserializeObject<BasicLicenseInfo>(msg.Message);

			var reply = ReactivationRequest(licInfo.LicenseNumber);
			if (reply.ResponseData?.Result == GetLicenseResult.OK)
			{
				_dailyVerifications.CheckLicenceEveryDay(reply.ResponseData.SignedLicense.License.LicenseNumber, true);
				_synchronizer.AktivateLicense(reply.ResponseData.SignedLicense);
			}

			return CreateServerResponse(LicServerMessage.eMessageType.ReactivationReply, reply);
		}

		/// <summary>
		/// Shared by three callers: the reactivation handler, the background task from
		/// StartReactivationTask, and the callback passed to LicenseFileManipulator in
		/// SpustiForesta.
		/// </summary>
		private LicenseServiceResult<Ralrevio.Licenses.Utils.Models.GetLicenseResponseData> ReactivationRequest(string licenseNumber)
		{
			var reply = _licActivator.Reactivate(licenseNumber);
			if (reply.ResponseData?.Result == GetLicenseResult.OK)
			{
				if (_licFile.IsLowerLicense(reply.ResponseData.SignedLicense))
				{
					_licFile.SaveTempLicenseToFile(reply.ResponseData.SignedLicense);
					var tmpLicense = _licFile.ReadLicenseFromFile(licenseNumber);
					reply.ResponseData.SignedLicense = tmpLicense?.ResponseData;
				}
				else
				{
					// The old main file is deleted before the new license is saved, so the stored
					// license is fully replaced.
					_licFile.DeleteLicense(licenseNumber);
					_licFile.SaveLicenseToFile(reply.ResponseData.SignedLicense);
				}
			}
			else if (reply.ResponseData?.Result == GetLicenseResult.InvalidLicenseNumber)
			{
				// An InvalidLicenseNumber result from the server removes the local main license
				// file.
				_licFile.DeleteLicense(licenseNumber);
			}

			return reply;
		}

		private LicServerMessage ProcessDeactivationRequest(LicServerMessage msg)
		{
			var licInfo = JsonConvert.DeserializeObject<BasicLicenseInfo>(msg.Message);

			// Read before deactivation and deletion, so the synchronizer still receives the
			// license data afterwards; ResponseData is null if no file existed.
			LicenseServiceResult<Ralrevio.Licenses.Utils.Models.SignedLicense<string>> savedLicense = _licFile.ReadLicenseFromFile(licInfo.LicenseNumber);

			LicenseServiceResult<Ralrevio.Licenses.Utils.Models.DeactivateInstallationResponseData> reply = _licActivator.Deactivate(licInfo.LicenseNumber);
			// InstallationNotFound also cleans up local state, so a license the server no longer
			// knows is still removed here.
			if (reply.ResponseData?.Result == LicenseDeactivationResult.OK ||
				reply.ResponseData?.Result == LicenseDeactivationResult.InstallationNotFound)
			{
				_synchronizer.DeaktivateLicense(savedLicense.ResponseData);

				_licFile.DeleteLicense(licInfo.LicenseNumber);
				_licFile.DeleteTempLicense(licInfo.LicenseNumber);
				_dailyVerifications.DeleteLicenceNumber(licInfo.LicenseNumber);
			}

			return CreateServerResponse(LicServerMessage.eMessageType.DeactivationReply, reply);
		}

		/// <summary>
		/// Checks the main license first. Only when its signature is invalid and it has not expired
		/// is the temp license verified, and that result replaces the first one.
		/// </summary>
		private LicServerMessage ProcessVerifyRequest(LicServerMessage msg)
		{
			var licInfo = JsonConvert.DeserializeObject<BasicLicenseInfo>(msg.Message);

			LicenseServiceResult<Ralrevio.Licenses.Utils.Models.SignedLicense<string>> savedLicense = _licFile.ReadLicenseFromFile(licInfo.LicenseNumber);

			LicenseServiceResult<LicenseEnums.eLicenseVerificationResult> reply;
			if (savedLicense.ResponseData != null)
			{
				reply = _licFile.VerifyLicense(savedLicense.ResponseData);

				if (reply.ResponseData == LicenseEnums.eLicenseVerificationResult.InvalidSignature)
				{
					if (_licFile.IsLicenseExpired(savedLicense.ResponseData) == false)
					{
						LicenseServiceResult<Ralrevio.Licenses.Utils.Models.SignedLicense<string>> savedTempLicense = _licFile.ReadTempLicenseFromFile(licInfo.LicenseNumber);

						if (savedTempLicense.ResponseData != null)
						{
							reply = _licFile.VerifyLicense(savedTempLicense.ResponseData);
						}
					}
				}
			}
			else
			{
				// No saved main license: the reply is built directly with LicenseNotFound and its
				// standard message, and no verification is attempted.
				reply = new LicenseServiceResult<LicenseEnums.eLicenseVerificationResult>(LicenseEnums.eLicenseVerificationResult.LicenseNotFound, _licFile.GetVerifyLicenseResultMessage(LicenseEnums.eLicenseVerificationResult.LicenseNotFound));
			}

			return CreateServerResponse(LicServerMessage.eMessageType.VerifyReply, reply);
		}

		/// <summary>
		/// Runs ReactivationRequest on the thread pool and discards its result. The continuation
		/// has no options, so VerificationEnd runs whether the task succeeds or throws.
		/// </summary>
		private void StartReactivationTask(string licenceNumber)
		{
			var task = new System.Threading.Tasks.Task(() => ReactivationRequest(licenceNumber));
			task.Start();

			task.ContinueWith(x => _dailyVerifications.VerificationEnd(licenceNumber));
		}

		private LicServerMessage ProcessGetLicenseRequest(LicServerMessage msg)
		{
			var licInfo = JsonConvert.DeserializeObject<BasicLicenseInfo>(msg.Message);

			// The reply holds the license read before any background reactivation starts, so a
			// refresh done by that task only shows on a later request.
			LicenseServiceResult<Ralrevio.Licenses.Utils.Models.SignedLicense<string>> reply = _licFile.ReadLicenseFromFile(licInfo.LicenseNumber);
			if (reply.ResponseData != null)
			{
				// Over, ci je pre tuto licenciu potrebne spravit daily update.
				bool start = _dailyVerifications.CheckLicenceEveryDay(licInfo.LicenseNumber, false);
				if (start)
					StartReactivationTask(licInfo.LicenseNumber);

				// Runs only when the license exists, so requests for unknown licenses never
				// trigger payroll collection.
				CollectPayrolInfos();
			}

			return CreateServerResponse(LicServerMessage.eMessageType.GetLicReply, reply);
		}

		private LicServerMessage ProcessGetAllLicensesRequest(LicServerMessage msg)
		{
			var reply = _licFile.ReadAllLicenses();

			return CreateServerResponse(LicServerMessage.eMessageType.GetAllLicsReply, reply);
		}

		private LicServerMessage ProcessUpdatePayrollInformation(LicServerMessage msg)
		{
			var infos = JsonConvert.DeserializeObject<PayrollInfos>(msg.Message);

			_payrollInfoManager.SavePayrollInformation(infos);

			// Returns an empty message as acknowledgement; the saved data is not echoed back.
			return new LicServerMessage();
		}

		private LicServerMessage ProcessGetPayrollInformation(LicServerMessage msg)
		{
			var request = JsonConvert.DeserializeObject<BasicPayrollInfo>(msg.Message);
			BasicPayrollInfo reply = _payrollInfoManager.GetPayrollInformation(request);

			return CreateServerResponse(LicServerMessage.eMessageType.GetPayrollInfoReply, reply);
		}

		private LicServerMessage ProcessGetAllPayrollInformation(LicServerMessage msg)
		{
			var request = JsonConvert.DeserializeObject<BasicPayrollInfo>(msg.Message);
			PayrollInfos reply = _payrollInfoManager.GetAllPayrollInformation(request);

			return CreateServerResponse(LicServerMessage.eMessageType.GetAllPayrollInfoReply, reply);
		}

		private LicServerMessage ProcessSynchronizePayrollInfo(LicServerMessage msg)
		{
			var request = JsonConvert.DeserializeObject<BasicPayrollInfo>(msg.Message);
			// Like the update handler, returns only an empty acknowledgement.
			_payrollInfoManager.Synchronize(request);

			return new LicServerMessage();
		}

		private LicServerMessage ProcessSetBlockedCompany(LicServerMessage msg)
		{
			var payrollInfo = JsonConvert.DeserializeObject<BasicPayrollInfo>(msg.Message);
			_payrollInfoManager.SetBlockedCompany(payrollInfo);

			return new LicServerMessage();
		}

		private LicServerMessage ProcessGetAllConnectedClients(LicServerMessage msg)
		{
			var reply = _security.GetAllConnectedClients();
			return CreateServerResponse(LicServerMessage.eMessageType.GetAllClientsReply, reply);
		}

		/// <summary>
		/// Compares the main license with the temp license. With no temp license the result is
		/// Ziadne. With no main license, or an expired one, it is Zostava. Otherwise it is Uzitie.
		/// Payroll counts are filled only when a temp license exists.
		/// </summary>
		private LicServerMessage ProcessIsLowerLicense(LicServerMessage msg)
		{
			var licInfo = JsonConvert.DeserializeObject<BasicLicenseInfo>(msg.Message);

			LicenseServiceResult<Ralrevio.Licenses.Utils.Models.SignedLicense<string>> currentLicense = _licFile.ReadLicenseFromFile(licInfo.LicenseNumber);
			LicenseServiceResult<Ralrevio.Licenses.Utils.Models.SignedLicense<string>> tmpLicense = _licFile.ReadTempLicenseFromFile(licInfo.LicenseNumber);

			var savedLicense = currentLicense.ResponseData;
			var newLicense = tmpLicense.ResponseData;

			LowerLicenseInfo reply = new LowerLicenseInfo();

			if (newLicense != null)
			{
				// savedLicense may be null here, so the value comes from the null-conditional path
				// rather than a direct access.
				reply.CurrentPayrollCount = JsonHelper.GetJsonAttributeValue<int>(savedLicense?.License?.Data, Properties.Resources.attributePocetVyplat);
				reply.NewPayrollCount = JsonHelper.GetJsonAttributeValue<int>(newLicense.License?.Data, Properties.Resources.attributePocetVyplat);

				if (savedLicense == null || _licFile.IsLicenseExpired(savedLicense))
				{
					reply.Result = eLowerLicenseResult.Zostava;
				}
				else
				{
					reply.Result = eLowerLicenseResult.Uzitie;
				}
			}
			else
			{
				reply.Result = eLowerLicenseResult.Ziadne;
			}

			return CreateServerResponse(LicServerMessage.eMessageType.IsLowerLicReply, reply);
		}

		/// <summary>
		/// Promotes the temp license: it is saved as the main license and only then deleted, so a
		/// save that throws leaves the temp file in place. With no temp license, nothing changes.
		/// </summary>
		private LicServerMessage ProcessSetLowerLicense(LicServerMessage msg)
		{
			var licInfo = JsonConvert.DeserializeObject<BasicLicenseInfo>(msg.Message);

			LicenseServiceResult<Ralrevio.Licenses.Utils.Models.SignedLicense<string>> newLicense = _licFile.ReadTempLicenseFromFile(licInfo.LicenseNumber);

			if (newLicense.ResponseData != null)
			{
				_licFile.SaveLicenseToFile(newLicense.ResponseData);
				_licFile.DeleteTempLicense(licInfo.LicenseNumber);
			}

			return new LicServerMessage();
		}

		private LicServerMessage GetForestVersion(LicServerMessage msg)
		{
			// The version of this service assembly, sent to the client as a string through
			// CreateServerResponse.
			Version version = Assembly.GetExecutingAssembly().GetName().Version;

			return CreateServerResponse(LicServerMessage.eMessageType.GetForestVersionReply, version.ToString());
		}

		/// <summary>
		/// Each step gates the next: the license list is prepared only if sending is due, and Send
		/// runs only if preparation succeeds.
		/// </summary>
		private void CollectPayrolInfos()
		{
			if (_collectorManager.CheckSendingPayrollInfo())
				if (_collectorManager.PrepareLicensesList(_licFile))
					_collectorManager.Send();
		}

		private void SpustiForesta()
		{
			// The URL is built from the saved TestServer flag, which is why callers save settings
			// before calling this method.
			var licenceServerUrl = new LicenseServerUrl(Properties.Settings.Default.TestServer);

			_proxyProvider = new ProxyProvider();

			_licActivator = new LicenseActivator(licenceServerUrl, _proxyProvider.ProxyAddress);
			// ReactivationRequest is passed as a callback, so the file helper can trigger the same
			// reactivation and file replacement used by the handlers.
			_licFile = new LicenseFileManipulator(licenceServerUrl, _proxyProvider.ProxyAddress, ReactivationRequest);
			_collectorManager = new CollectorManager(_proxyProvider);
		}
	}

	/// <summary>
	/// RunInstaller(true) lets installer tools find this class and register the service.
	/// </summary>
	[RunInstaller(true)]
	public class ProjectInstaller : Installer
	{
		private ServiceProcessInstaller _process;
		private ServiceInstaller _service;

		public ProjectInstaller()
		{
			_process = new ServiceProcessInstaller();
			// The service process runs under the LocalSystem account.
			_process.Account = ServiceAccount.LocalSystem;

			_service = new ServiceInstaller();
			_service.ServiceName = "OlympLicServer";
			_service.DisplayName = "Olymp License Server";
			_service.Description = "Licenčný server pre program Olymp";
			// Automatic start launches the service at system boot without user sign-in.
			_service.StartType = ServiceStartMode.Automatic;

			Installers.Add(_process);
			Installers.Add(_service);
		}
	}
}
