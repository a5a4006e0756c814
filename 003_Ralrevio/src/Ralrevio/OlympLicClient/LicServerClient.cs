/*
 * Client side of the license service over NetTcp. The first call of any request method connects
 * lazily and introduces the client with an RSA public key. The service answers with an AES key
 * encrypted under that public key, and those encrypted bytes then identify the client in every
 * ProcessMessage call. Each envelope is AES-encrypted with a random IV placed before the
 * ciphertext and sent as Base64, the layout SecurityManager reads on the service side. Failures
 * never propagate: Send records the error text in LastError and returns a fallback chosen by each
 * method.
 */
using Ralrevio.LicenseCommon.Results;
using Ralrevio.LicenseCommon.ServerMessaging;
using Ralrevio.Licenses.Utils.Models;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.ServiceModel;
using System.Text;

namespace Ralrevio.OlympLicClient
{
	/// <summary>
	/// Kópia kontraktu licenčného servera OlympLicService.
	/// </summary>
	[ServiceContract(Namespace = "http://Ralrevio.OlympLicService", Name = "ILicService")]
	public interface ILicService
	{
		/// <summary>
		/// Introduction takes the UTF-8 JSON introduction and returns the encrypted session key.
		/// ProcessMessage takes that key as the client identity plus an encrypted envelope. Ping is
		/// not called by this class.
		/// </summary>
		[OperationContract]
		byte[] Introduction(byte[] message);

		[OperationContract]
		string ProcessMessage(byte[] client, string message);

		[OperationContract]
		bool Ping();
	}

	/// <summary>
	/// Klient licenčného servera: prvé volanie otvorí reláciu (Introduction), správy sú šifrované
	/// kľúčom relácie. Chyba volania sa nevyhodí, jej dôvod je v LastError.
	/// </summary>
	public class LicServerClient : IDisposable
	{
		/// <summary>
		/// Must equal OlympLicServer.Port, where the service listens.
		/// </summary>
		private const int PORT = 8731;

		/// <summary>
		/// Used until SetLicenceServerAddress is called.
		/// </summary>
		private string _host = "localhost";
		private ChannelFactory<ILicService> _factory;
		private ILicService _channel;
		/// <summary>
		/// Created once and kept across sessions; CloseClient does not dispose it, so later
		/// sessions reuse the same key pair.
		/// </summary>
		private RSACryptoServiceProvider _rsa;
		private byte[] _clientId;
		/// <summary>
		/// The session AES key decrypted from _clientId. It is cleared together with _clientId.
		/// </summary>
		private byte[] _key;

		/// <summary>
		/// Prázdna po úspešnom volaní, inak dôvod chyby.
		/// </summary>
		public string LastError { get; private set; } = string.Empty;

		public void SetLicenceServerAddress(string host)
		{
			// Ends any session with the old host first, so the next call connects to the new one.
			CloseClient(false);
			_host = host;
		}

		/// <summary>
		/// The reply content is deserialized as object and discarded, so a failure shows only in
		/// LastError.
		/// </summary>
		public void SetServer(bool isTest) => Send<object>(LicServerMessage.eMessageType.SetTestServer, isTest.ToString(), null);

		public void SetProxyManual(string proxy) => Send<object>(LicServerMessage.eMessageType.SetProxyManual, proxy, null);

		public void SetProxyDefault(string proxy) => Send<object>(LicServerMessage.eMessageType.SetProxyDefault, proxy, null);

		public void SetDiscovery(bool isDiscoverable) => Send<object>(LicServerMessage.eMessageType.SetDiscovery, isDiscoverable.ToString(), null);

		/// <summary>
		/// Returns an empty list instead of null when the call fails or the reply carries no
		/// content.
		/// </summary>
		public List<string> GetAllConnectedClients() => Send(LicServerMessage.eMessageType.GetAllClients, null, new List<string>());

		/// <summary>
		/// The fallback is null for the result-returning calls, so callers must check for null and
		/// then read LastError.
		/// </summary>
		public LicenseServiceResult<GetLicenseResponseData> ActivateLicense(string licenseNumber, string installationName) =>
			Send<LicenseServiceResult<GetLicenseResponseData>>(LicServerMessage.eMessageType.ActivationRequest, Json(new BasicLicenseInfo { LicenseNumber = licenseNumber, InstallationName = installationName }), null);

		public LicenseServiceResult<LicenseEnums.eLicenseVerificationResult> VerifyLicense(string licenseNumber) =>
			Send<LicenseServiceResult<LicenseEnums.eLicenseVerificationResult>>(LicServerMessage.eMessageType.VerifyRequest, Number(licenseNumber), null);

		public LicenseServiceResult<GetLicenseResponseData> ReactivateLicense(string licenseNumber) =>
			Send<LicenseServiceResult<GetLicenseResponseData>>(LicServerMessage.eMessageType.ReactivationRequest, Number(licenseNumber), null);

		/// <summary>
		/// On failure this reports Ziadne, so a failed query looks the same as a negative answer.
		/// </summary>
		public LowerLicenseInfo HasServerLowerLicense(string licenseNumber) =>
			Send(LicServerMessage.eMessageType.IsLowerLic, Number(licenseNumber), new LowerLicenseInfo { Result = eLowerLicenseResult.Ziadne });

		public void UpdateWithLowerLicense(string licenseNumber) => Send<object>(LicServerMessage.eMessageType.SetLowerLic, Number(licenseNumber), null);

		public LicenseServiceResult<DeactivateInstallationResponseData> DeactivateLicense(string licenseNumber) =>
			Send<LicenseServiceResult<DeactivateInstallationResponseData>>(LicServerMessage.eMessageType.DeactivationRequest, Number(licenseNumber), null);

		public List<LicenseInfo> GetAllLicenses() => Send(LicServerMessage.eMessageType.GetAllLics, null, new List<LicenseInfo>());

		/// <summary>
		/// Zatvorí spojenie; ak server beží (serverStopped = false), najprv ukončí reláciu (Goodbye).
		/// </summary>
		public void CloseClient(bool serverStopped)
		{
			// Errors while saying goodbye are swallowed so that the local cleanup below always
			// runs.
			try
			{
				// Po Goodbye server reláciu nepozná, odpoveď sa preto nečíta.
				if (!serverStopped && _clientId != null)
					_channel.ProcessMessage(_clientId, Encrypt(Json(new LicServerMessage { MessageType = LicServerMessage.eMessageType.Goodbye })));
			}
			catch { }

			// Clearing the id forces a fresh Introduction on the next Send.
			_clientId = null;
			_key = null;
			// Abort is used instead of Close, so a faulted channel neither throws nor blocks here.
			// The RSA key is kept for reuse.
			try { ((ICommunicationObject)_channel)?.Abort(); _factory?.Abort(); } catch { }
			_channel = null;
			_factory = null;
		}

		public void Dispose()
		{
			// Says goodbye to the service if a session is open, then releases the RSA key, which
			// the next session would create again.
			CloseClient(false);
			_rsa?.Dispose();
			_rsa = null;
		}

		private static string Json(object o) => JsonConvert.SerializeObject(o);

		/// <summary>
		/// Serializes a BasicLicenseInfo that carries only the number; InstallationName is sent as
		/// null.
		/// </summary>
		private static string Number(string licenseNumber) => Json(new BasicLicenseInfo { LicenseNumber = licenseNumber });

		/// <summary>
		/// Pošle požiadavku a vráti dáta odpovede; pri chybe nastaví LastError a vráti fallback.
		/// </summary>
		private T Send<T>(LicServerMessage.eMessageType type, string message, T fallback)
		{
			// Cleared first so that LastError always describes the latest call.
			LastError = string.Empty;
			try
			{
				Connect();
				// The envelope is serialized and encrypted as one string, and the inner message
				// travels as JSON text inside it.
				var request = Encrypt(Json(new LicServerMessage { MessageType = type, Message = message }));
				var answer = _channel.ProcessMessage(_clientId, request);
				if (string.IsNullOrEmpty(answer))
				{
					// Server reláciu nepozná alebo správu nespracoval: nová relácia pri ďalšom volaní.
					_clientId = null;
					throw new InvalidOperationException("Licenčný server na požiadavku neodpovedal.");
				}

				// Decrypt throws on a wrong key or a damaged reply; the catch turns that into
				// LastError and the fallback.
				var reply = JsonConvert.DeserializeObject<LicServerMessage>(Decrypt(answer));
				// The inner JSON text is deserialized into T, such as a LicenseServiceResult for
				// VerifyRequest.
				return reply?.Message == null ? fallback : JsonConvert.DeserializeObject<T>(reply.Message);
			}
			catch (Exception ex)
			{
				LastError = ex.Message;
				// A faulted WCF channel cannot be reused, so it is dropped without a goodbye
				// (true), and the next call builds a new channel and session.
				if (_channel != null && ((ICommunicationObject)_channel).State == CommunicationState.Faulted)
					CloseClient(true);
				return fallback;
			}
		}

		private void Connect()
		{
			if (_channel == null)
			{
				// The binding adds no security of its own; the content is encrypted by Encrypt.
				// Size quotas are raised to their maximum so that large replies, such as the list
				// of all licenses, are not rejected.
				var binding = new NetTcpBinding(SecurityMode.None) { MaxReceivedMessageSize = int.MaxValue };
				binding.ReaderQuotas.MaxStringContentLength = int.MaxValue;
				binding.ReaderQuotas.MaxArrayLength = int.MaxValue;
				// Must match the address OlympLicServer opens: the host, port 8731 and the path
				// OlympLicService.
				_factory = new ChannelFactory<ILicService>(binding, new EndpointAddress($"net.tcp://{_host}:{PORT}/OlympLicService"));
				_channel = _factory.CreateChannel();
			}

			// A new session is needed on first use, after CloseClient, or after an empty reply has
			// cleared _clientId.
			if (_clientId == null)
			{
				if (_rsa == null)
					_rsa = new RSACryptoServiceProvider(2048);
				// The service lists clients by Name. PublicKey holds only the public part of the
				// key (false), as XML.
				var intro = Json(new { Name = $"{Environment.MachineName}\\{Environment.UserName}", PublicKey = _rsa.ToXmlString(false) });
				var clientId = _channel.Introduction(Encoding.UTF8.GetBytes(intro));
				if (clientId == null)
					throw new InvalidOperationException("Licenčný server odmietol predstavenie klienta.");
				// OAEP (true) must match the service's rsa.Encrypt(key, true). _key is set before
				// _clientId, so if Decrypt throws, no session is marked open.
				_key = _rsa.Decrypt(clientId, true);
				_clientId = clientId;
			}
		}

		/// <summary>
		/// The output is Base64 of a fresh 16-byte IV followed by the ciphertext, so the same text
		/// encrypts differently each time. Aes.Create defaults to CBC with PKCS7, as
		/// SecurityManager.CreateAes sets.
		/// </summary>
		private string Encrypt(string text)
		{
			using (var aes = Aes.Create())
			{
				aes.Key = _key;
				aes.GenerateIV();
				var data = Encoding.UTF8.GetBytes(text);
				var cipher = aes.CreateEncryptor().TransformFinalBlock(data, 0, data.Length);
				return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray());
			}
		}

		private string Decrypt(string text)
		{
			// Reverses Encrypt: the first 16 bytes are the IV and the rest is ciphertext. A wrong
			// key or bad padding throws, and Send catches it.
			var data = Convert.FromBase64String(text);
			using (var aes = Aes.Create())
			{
				aes.Key = _key;
				aes.IV = data.Take(16).ToArray();
				return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16));
			}
		}
	}
}
