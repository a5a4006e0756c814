/*
 * Runs the licence service end to end. HostFixture opens the network host once for the test class,
 * and tests reach it through LicServerClient, while a static Svc is called in-process through
 * Session, which does the RSA introduction and AES-wraps each request like a client. Licence files
 * are written by hand next to the service assembly and removed by Dispose. Payroll registry keys
 * are removed in finally blocks. Parallelization is disabled because the tests share the host,
 * that folder, the registry and the service's settings.
 */
using Microsoft.Win32;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using OlympLicService.License;
using Ralrevio.LicenseCommon.Results;
using Ralrevio.LicenseCommon.ServerMessaging;
using Ralrevio.Licenses.Utils;
using Ralrevio.Licenses.Utils.Models;
using Ralrevio.OlympLicClient;
using Ralrevio.OlympLicService;
using Ralrevio.OlympLicService.PayrollChecking;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.ServiceModel;
using System.Text;
using System.Threading;
using Xunit;
using Msg = Ralrevio.LicenseCommon.ServerMessaging.LicServerMessage;
using R = OlympLicService.Properties;
using Svc = Ralrevio.OlympLicService.OlympLicService;
using T = Ralrevio.LicenseCommon.ServerMessaging.LicServerMessage.eMessageType;
using V = Ralrevio.LicenseCommon.Results.LicenseEnums.eLicenseVerificationResult;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace OlympLicService.Tests
{
	/// <summary>The service as mono-service starts it (OlympLicServer), shared by the tests.</summary>
	public class HostFixture : IDisposable
	{
		/// <summary>
		/// The one host for the whole class. ServiceAnswersPingAndClientSurvivesStop closes it
		/// mid-test and must reopen it, or every later client test finds no endpoint.
		/// </summary>
		internal readonly OlympLicServer Server = new OlympLicServer();
		/// <summary>
		/// The host is opened before the first test runs, so tests never open it themselves.
		/// </summary>
		public HostFixture() { Server.OpenHost(); }
		public void Dispose() { Server.CloseHost(); }
	}

	/// <summary>The client's side of the session protocol, for requests LicServerClient does not send.</summary>
	internal sealed class Session
	{
		private readonly Svc _svc;
		/// <summary>
		/// Id is what Introduction returned and is sent as the session identifier with every
		/// request. Key is Id decrypted with the private half of the RSA pair and serves as the AES
		/// key both ways.
		/// </summary>
		public readonly byte[] Id, Key;

		public Session(Svc svc, string name = "test")
		{
			_svc = svc;
			// A fresh 2048-bit pair per session, and only the public half goes out
			// (ToXmlString(false)). The pair is disposed once Key has been recovered.
			using (var rsa = new RSACryptoServiceProvider(2048))
			{
				Id = svc.Introduction(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(new { Name = name, PublicKey = rsa.ToXmlString(false) })));
				// OAEP padding (true) must match the service's encryption. This needs a non-null
				// Id, which is why the bad-introduction case calls Introduction directly instead.
				Key = rsa.Decrypt(Id, true);
			}
		}

		/// <summary>
		/// Sends text as one encrypted request and returns the service's base64 answer unchanged.
		/// The key and id overrides let a test pair a real session with a foreign key or an unknown
		/// id.
		/// </summary>
		public string Raw(string text, byte[] key = null, byte[] id = null)
		{
			using (var aes = Aes.Create())
			{
				aes.Key = key ?? Key;
				var data = Encoding.UTF8.GetBytes(text);
				// Aes.Create defaults to CBC with PKCS7 and a random IV, and the IV goes in front.
				// For example, 20 bytes of JSON pad to 32 bytes of ciphertext, the 16-byte IV
				// makes 48 bytes, and that encodes to 64 base64 characters.
				var c = aes.IV.Concat(aes.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)).ToArray();
				return _svc.ProcessMessage(id ?? Id, Convert.ToBase64String(c));
			}
		}

		public Msg Ask(T type, object payload = null)
		{
			// A string payload is sent as is, so settings go as "True"/"False" text. Other objects
			// are serialized to JSON, and null leaves Message null.
			var answer = Raw(JsonConvert.SerializeObject(new Msg { MessageType = type, Message = payload as string ?? (payload == null ? null : JsonConvert.SerializeObject(payload)) }));
			// An empty answer is how the service refuses a request, so null tells callers there
			// was no reply.
			if (string.IsNullOrEmpty(answer))
				return null;
			var data = Convert.FromBase64String(answer);
			using (var aes = Aes.Create())
			{
				aes.Key = Key;
				// Replies use the same layout, the first 16 bytes being the IV. They are always
				// decrypted with the session's own Key, not with a key passed to Raw.
				aes.IV = data.Take(16).ToArray();
				return JsonConvert.DeserializeObject<Msg>(Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16)));
			}
		}

		/// <summary>
		/// Unwraps the reply's Message as TR, so it needs a request the service answers.
		/// </summary>
		public TR Ask<TR>(T type, object payload) => JsonConvert.DeserializeObject<TR>(Ask(type, payload).Message);
	}

	public class ServiceTests : IClassFixture<HostFixture>, IDisposable
	{
		/// <summary>
		/// A second service instance that tests call directly, without the network host. Sessions
		/// on it stay open across tests.
		/// </summary>
		private static readonly Svc Service = new Svc();
		/// <summary>
		/// Licence files are read from this folder, so the hand-made test licences are written
		/// here.
		/// </summary>
		private static readonly string Folder = Path.GetDirectoryName(typeof(Svc).Assembly.Location);
		private readonly HostFixture _host;
		/// <summary>
		/// Holds every licence file the current test created. xUnit builds a new instance per test,
		/// so each list covers one test.
		/// </summary>
		private readonly List<string> _files = new List<string>();

		public ServiceTests(HostFixture host) { _host = host; }

		public void Dispose()
		{
			// File.Delete does not throw for a missing file, so a ".lictemp" that the service
			// already consumed is fine.
			foreach (var f in _files)
				File.Delete(f);
		}

		/// <summary>
		/// A "T" plus the first 10 hex digits of a new GUID, for example 11 characters in all. Each
		/// call gives a number that no other test's file or registry key uses.
		/// </summary>
		private static string Number() => "T" + Guid.NewGuid().ToString("N").Substring(0, 10);

		/// <summary>
		/// Points at this machine's host name, so it works only while the fixture's host is open.
		/// </summary>
		private static LicServerClient Client()
		{
			var c = new LicServerClient();
			c.SetLicenceServerAddress(Dns.GetHostName());
			return c;
		}

		/// <summary>A licence file made by hand beside OlympLicService.exe (".license" or ".lictemp").</summary>
		private SignedLicense<string> Lic(string number, DateTime balik, int vyplaty, int prenajom = 1, string ext = ".license")
		{
			// Attribute keys come from the service's own resources, so the service reads them
			// exactly as it stores them.
			var data = new JObject
			{
				[R.Resources.attributeZostava] = 1,
				[R.Resources.attributePocetVyplat] = vyplaty,
				[R.Resources.attributeBalikPlatnost] = balik,
				[R.Resources.attributePrenajom] = prenajom,
			};
			// Only License is set on the SignedLicense; no signature is added.
			var lic = new SignedLicense<string> { License = new License<string> { LicenseNumber = number, Data = data.ToString(), LastChecked = DateTime.Now } };
			// The file is named number plus extension, so calling again with ".license" overwrites
			// and ".lictemp" sits beside it.
			var path = Path.Combine(Folder, number + ext);
			File.WriteAllText(path, JsonConvert.SerializeObject(lic));
			_files.Add(path);
			return lic;
		}

		/// <summary>
		/// Reads the attributePocetVyplat value as an int from the licence's JSON Data.
		/// </summary>
		private static int Vyplaty(SignedLicense<string> lic) => (int)JObject.Parse(lic.License.Data)[R.Resources.attributePocetVyplat];

		// The started service answers Ping on its endpoint; when it stops, a client gets a reason, not an exception.
		[Fact]
		public void ServiceAnswersPingAndClientSurvivesStop()
		{
			// A raw channel without security to the same port and path the host opens. Ping
			// returning true shows that the endpoint itself is up.
			var factory = new ChannelFactory<Ralrevio.OlympLicClient.ILicService>(new NetTcpBinding(SecurityMode.None), $"net.tcp://{Dns.GetHostName()}:{OlympLicServer.Port}/{OlympLicServer.Path}");
			Assert.True(factory.CreateChannel().Ping());
			factory.Abort();

			using (var c = Client())
			{
				// This sets a baseline: a working call leaves LastError empty.
				c.GetAllConnectedClients();
				Assert.Equal("", c.LastError);
				// Closing the shared host here is undone in finally, so the host is back even if
				// an assertion fails.
				_host.Server.CloseHost();
				try
				{
					c.CloseClient(true);
					// With the host closed, the call gives an empty list and sets LastError
					// instead of throwing.
					Assert.Empty(c.GetAllConnectedClients());
					Assert.NotEmpty(c.LastError);
				}
				finally { _host.Server.OpenHost(); }
				// The same client object works again once the host reopens.
				c.GetAllConnectedClients();
				Assert.Equal("", c.LastError);
			}
		}

		// Each client gets a session under its name; Dispose says Goodbye and ends it.
		[Fact]
		public void ConnectedClientsAreNamedUntilGoodbye()
		{
			var name = $"{Environment.MachineName}\\{Environment.UserName}";
			using (var a = Client())
			{
				int before = a.GetAllConnectedClients().Count(n => n == name);
				// Client a is itself counted, and other sessions of the same user may exist, so
				// only a lower bound is checked.
				Assert.True(before >= 1);
				var b = Client();
				b.SetDiscovery(R.Settings.Default.IsDiscoverable);
				Assert.Equal(before + 1, a.GetAllConnectedClients().Count(n => n == name));
				// Dispose ends b's session, so the count falls back to before.
				b.Dispose();
				Assert.Equal(before, a.GetAllConnectedClients().Count(n => n == name));
			}
		}

		// A wrong key, an unknown client, a bad introduction and an ended session get no answer.
		[Fact]
		public void WrongKeysAndEndedSessionsGetNoAnswer()
		{
			var s = new Session(Service);
			var request = JsonConvert.SerializeObject(new Msg { MessageType = T.GetAllClients });
			// A correct request gets an answer, which shows that the empty results below come from
			// the altered key or id alone.
			Assert.NotEmpty(s.Raw(request));
			// The id is right but the AES key belongs to another session.
			Assert.Empty(s.Raw(request, key: new Session(Service).Key));
			// An id the service never issued.
			Assert.Empty(s.Raw(request, id: new byte[256]));
			// A fixed base64 text that Raw did not produce, sent under a valid id.
			Assert.Empty(Service.ProcessMessage(s.Id, "bm90IGEgbWVzc2FnZQ=="));
			// PublicKey is not a usable RSA key, so the introduction gets null instead of a
			// session.
			Assert.Null(Service.Introduction(Encoding.UTF8.GetBytes("{\"Name\":\"x\",\"PublicKey\":\"bad\"}")));
			s.Ask(T.Goodbye);
			// After Goodbye the same id and key get nothing.
			Assert.Empty(s.Raw(request));
		}

		// The licence server stand-in refuses the activation; nothing is stored.
		[Fact]
		public void ActivationIsRefusedWithTheServersMessage()
		{
			var n = Number();
			using (var c = Client())
			{
				var r = c.ActivateLicense(n, "PC");
				// An empty LastError means the call itself reached the service; the refusal comes
				// back as data.
				Assert.Equal("", c.LastError);
				Assert.Equal(GetLicenseResult.CannotGetLicense, r.ResponseData.Result);
				Assert.Equal(R.LicenseResultMessages.CannotGetLicense, r.ResponseMessage.MessageText);
			}
			// A refused activation leaves no licence file behind.
			Assert.False(File.Exists(Path.Combine(Folder, n + ".license")));
		}

		// Reactivation and deactivation refused; the stored licence stays.
		[Fact]
		public void RefusedReactivationAndDeactivationKeepTheLicence()
		{
			var n = Number();
			Lic(n, DateTime.Today.AddYears(1), 10);
			using (var c = Client())
			{
				Assert.Equal(GetLicenseResult.CannotGetLicense, c.ReactivateLicense(n).ResponseData.Result);
				var d = c.DeactivateLicense(n);
				Assert.Equal("", c.LastError);
				Assert.Equal(LicenseDeactivationResult.Unsuccessful, d.ResponseData.Result);
				// StartsWith, because the service may add text after the standard message.
				Assert.StartsWith(R.LicenseResultMessages.Unsuccessful, d.ResponseMessage.MessageText);
			}
			// The hand-made file survives both refusals.
			Assert.True(File.Exists(Path.Combine(Folder, n + ".license")));
		}

		// A stored licence is verified (the stand-in accepts no signature); an unknown number is not found.
		[Fact]
		public void VerifyStoredAndUnknownLicence()
		{
			var n = Number();
			Lic(n, DateTime.Today.AddYears(1), 10);
			using (var c = Client())
			{
				var r = c.VerifyLicense(n);
				// The file has no signature, and verification reports InvalidSignature instead of
				// failing.
				Assert.Equal(V.InvalidSignature, r.ResponseData);
				Assert.Equal(R.LicenseResultMessages.VerificationInvalidSignature, r.ResponseMessage.MessageText);
				r = c.VerifyLicense(Number());
				Assert.Equal(V.LicenseNotFound, r.ResponseData);
				Assert.Equal(R.LicenseResultMessages.VerificationLicenseNotFound, r.ResponseMessage.MessageText);
			}
		}

		// GetLic hands back the stored licence; an unknown number gives none with the reason.
		[Fact]
		public void GetLicReturnsStoredLicence()
		{
			var n = Number();
			Lic(n, DateTime.Today.AddYears(1), 42);
			var s = new Session(Service);
			// GetLic goes through Session because LicServerClient does not send it.
			var r = s.Ask<LicenseServiceResult<SignedLicense<string>>>(T.GetLic, new BasicLicenseInfo { LicenseNumber = n });
			Assert.Equal(n, r.ResponseData.License.LicenseNumber);
			Assert.Equal(42, Vyplaty(r.ResponseData));
			r = s.Ask<LicenseServiceResult<SignedLicense<string>>>(T.GetLic, new BasicLicenseInfo { LicenseNumber = Number() });
			// For an unknown number, ResponseData is null and only the message explains why.
			Assert.Null(r.ResponseData);
			Assert.Equal(R.LicenseResultMessages.VerificationLicenseNotFound, r.ResponseMessage.MessageText);
		}

		// Every stored licence is listed with its verification state.
		[Fact]
		public void AllLicencesListedWithState()
		{
			var n = Number();
			Lic(n, DateTime.Today.AddYears(1), 10);
			using (var c = Client())
			{
				// Single, because other licences may sit in the folder, but this number appears
				// exactly once.
				var info = c.GetAllLicenses().Single(l => l.LicNumber == n);
				Assert.Equal("", c.LastError);
				Assert.Equal(V.InvalidSignature, info.Verification.ResponseData);
				// An InvalidSignature result is shown as NeedsAttention, with the verification
				// message as tooltip.
				Assert.Equal(LicenseInfo.eLicenseStatus.NeedsAttention, info.Status);
				Assert.Equal(R.LicenseResultMessages.VerificationInvalidSignature, info.Tooltip);
			}
		}

		// A lower temp licence asks for confirmation while the stored one is paid; SetLowerLic stores it.
		[Fact]
		public void LowerLicenceConfirmedAndSet()
		{
			var n = Number();
			Lic(n, DateTime.Today.AddYears(1), 50);
			using (var c = Client())
			{
				// With no ".lictemp" file there is nothing lower to offer, so the answer is
				// Ziadne.
				Assert.Equal(eLowerLicenseResult.Ziadne, c.HasServerLowerLicense(n).Result);
				Lic(n, DateTime.Today.AddYears(1), 20, ext: ".lictemp");
				var lower = c.HasServerLowerLicense(n);
				// The temp licence has the same package date and 20 < 50, so the answer is Uzitie,
				// with both counts returned for the prompt.
				Assert.Equal(eLowerLicenseResult.Uzitie, lower.Result);
				Assert.Equal(50, lower.CurrentPayrollCount);
				Assert.Equal(20, lower.NewPayrollCount);
				c.UpdateWithLowerLicense(n);
				Assert.Equal("", c.LastError);
			}
			// Applying the lower licence consumes the temp file and rewrites ".license" with its
			// payroll count.
			Assert.False(File.Exists(Path.Combine(Folder, n + ".lictemp")));
			var stored = JsonConvert.DeserializeObject<SignedLicense<string>>(File.ReadAllText(Path.Combine(Folder, n + ".license")));
			Assert.Equal(20, Vyplaty(stored));
		}

		// Rules of IsLowerLic: an expired stored licence (13 months past the package date unless rented)
		// is replaced without asking; a temp licence both older and larger is dropped.
		[Fact]
		public void IsLowerLic_ExpiryAndTempLicenceRules()
		{
			var s = new Session(Service);
			Func<string, eLowerLicenseResult> ask = n => s.Ask<LowerLicenseInfo>(T.IsLowerLic, new BasicLicenseInfo { LicenseNumber = n }).Result;
			string rented = Number(), owned = Number(), older = Number(), none = Number();
			// All four licences share this date from six months ago, so only prenajom differs
			// between rented and owned.
			var balik = DateTime.Today.AddMonths(-6);
			Lic(rented, balik, 50, prenajom: 1);
			Lic(rented, balik, 20, ext: ".lictemp");
			// The stored licence is rented (prenajom 1) with 50 payrolls, and a temp licence has
			// 20. The answer is Zostava.
			Assert.Equal(eLowerLicenseResult.Zostava, ask(rented));
			Lic(owned, balik, 50, prenajom: 0);
			Lic(owned, balik, 20, ext: ".lictemp");
			// The same numbers with prenajom 0 give Uzitie instead.
			Assert.Equal(eLowerLicenseResult.Uzitie, ask(owned));
			Lic(older, DateTime.Today.AddYears(1), 50);
			Lic(older, DateTime.Today, 60, ext: ".lictemp");
			// The temp date is today and the stored one is a year ahead, and 60 > 50, so the temp
			// licence is both older and larger and the answer is Ziadne.
			Assert.Equal(eLowerLicenseResult.Ziadne, ask(older));
			Lic(none, DateTime.Today, 20, ext: ".lictemp");
			// With only a temp licence and no stored file, the answer is Zostava.
			Assert.Equal(eLowerLicenseResult.Zostava, ask(none));
		}

		// The service's version.
		[Fact]
		public void ForestVersion()
		{
			var r = new Session(Service).Ask<string>(T.GetForestVersion, null);
			// The reply is the service assembly's version as text, and no payload is needed.
			Assert.Equal(typeof(Svc).Assembly.GetName().Version.ToString(), r);
		}

		// Settings sent to the service are kept in its user.config and read back, through the
		// service's own OlympLicService.exe.config (a domain whose entry assembly is the service).
		[Fact]
		public void SettingsPersisted()
		{
			// The service's own config file is given to the new domain, so Settings.Default there
			// uses the service's settings and user.config, not the test runner's.
			var domain = AppDomain.CreateDomain("Settings", null, new AppDomainSetup { ApplicationBase = Folder, ConfigurationFile = Path.Combine(Folder, "OlympLicService.exe.config") });
			try
			{
				domain.ExecuteAssembly(Path.Combine(Folder, "OlympLicService.exe"));
				// Values cross between domains only through SetData and GetData, as object arrays
				// of strings and bools.
				domain.DoCallBack(SetAndReloadSettings);
				var sent = (object[])domain.GetData("sent");
				Assert.Equal(sent, (object[])domain.GetData("read"));
			}
			finally { AppDomain.Unload(domain); }
		}

		/// <summary>
		/// Runs inside the settings domain, which is why it is static and has no arguments. It
		/// sends new values, rereads them from disk, publishes both sets, then sends the old values
		/// back.
		/// </summary>
		private static void SetAndReloadSettings()
		{
			var s = R.Settings.Default;
			var before = new object[] { s.TestServer, s.IsDiscoverable, s.ProxyAuto, s.ProxyManual };
			// Both booleans are flipped from their current values, so a read-back that only
			// returned the defaults could not pass.
			var sent = new object[] { !s.TestServer, !s.IsDiscoverable, "http://proxy.test:3128", "http://manual.test:8080" };
			// A new service in this domain, so its requests change this domain's settings.
			var session = new Session(new Svc());
			void Set(object[] v)
			{
				// bool.ToString gives "True"/"False", which Ask passes on as plain text.
				session.Ask(T.SetTestServer, v[0].ToString());
				session.Ask(T.SetDiscovery, v[1].ToString());
				session.Ask(T.SetProxyDefault, v[2]);
				session.Ask(T.SetProxyManual, v[3]);
			}
			Set(sent);
			// Reload drops the in-memory values and rereads the persisted ones, so the "read"
			// array shows what was really saved.
			s.Reload();
			AppDomain.CurrentDomain.SetData("sent", sent);
			AppDomain.CurrentDomain.SetData("read", new object[] { s.TestServer, s.IsDiscoverable, s.ProxyAuto, s.ProxyManual });
			// Puts the original values back. This is reached only if nothing above threw.
			Set(before);
		}

		/// <summary>
		/// One payroll record; the company name equals its code and the computer is "PC".
		/// </summary>
		private static PayrollInfo P(string company, int month, int count) =>
			new PayrollInfo { CompanyCode = company, CompanyName = company, ComputerName = "PC", Month = month, PayrollCount = count, Timestamp = DateTime.Now };

		/// <summary>
		/// Asks for the payroll totals of one company and month under licence n.
		/// </summary>
		private static BasicPayrollInfo Sums(Session s, string n, string company, int month) =>
			s.Ask<BasicPayrollInfo>(T.GetPayrollInfo, new BasicPayrollInfo { LicenseNumber = n, CompanyCode = company, Month = month });

		// Payroll counts are summed per company and month; a blocked company is left out;
		// another company's saved count is not overwritten.
		[Fact]
		public void PayrollSumsPerCompanyWithBlockedLeftOut()
		{
			var n = Number();
			var s = new Session(Service);
			try
			{
				// This is the first report, sent from A.
				s.Ask(T.UpdatePayrolInfo, new PayrollInfos { LicenseNumber = n, CurrentCompanyCode = "A", PayrollInformation = { P("A", 5, 10), P("B", 5, 7), P("C", 5, 3), P("A", 6, 1) } });
				// A second report comes from C. It updates C to 4 but also claims 99 for A.
				s.Ask(T.UpdatePayrolInfo, new PayrollInfos { LicenseNumber = n, CurrentCompanyCode = "C", PayrollInformation = { P("A", 5, 99), P("C", 5, 4) } });
				var r = Sums(s, n, "A", 5);
				// A's count stays 10 because only the current company's own entry replaced the old
				// one.
				Assert.Equal(10, r.PayrollCountCurrent);
				// Others for month 5 are B 7 plus C 4, which makes 11. A's month-6 count of 1 is
				// not part of it.
				Assert.Equal(11, r.PayrollCountOther);

				s.Ask(T.SetBlockedCompany, new BasicPayrollInfo { LicenseNumber = n, CompanyCode = "B", IsBlocked = true });
				// With B blocked, the others are C alone, which is 4.
				Assert.Equal(4, Sums(s, n, "A", 5).PayrollCountOther);
				var all = s.Ask<PayrollInfos>(T.GetAllPayrolInfo, new BasicPayrollInfo { LicenseNumber = n, Month = 5 });
				// A blocked company is still listed for the month, only flagged.
				Assert.Equal(new[] { "A", "B", "C" }, all.PayrollInformation.Select(p => p.CompanyCode).OrderBy(c => c));
				Assert.True(all.PayrollInformation.Single(p => p.CompanyCode == "B").Blocked);
			}
			finally { DeleteRegistry(n); }
		}

		// SynchronizePayroll: counts lost from the registry come back from the payroll file.
		[Fact]
		public void SynchronizeRestoresRegistryFromFile()
		{
			var n = Number();
			var s = new Session(Service);
			try
			{
				s.Ask(T.UpdatePayrolInfo, new PayrollInfos { LicenseNumber = n, CurrentCompanyCode = "A", PayrollInformation = { P("A", 3, 8), P("B", 3, 2) } });
				DeleteRegistry(n);
				// With the registry key gone, the totals read 0 even though the file still has
				// them.
				Assert.Equal(0, Sums(s, n, "A", 3).PayrollCountCurrent);
				s.Ask(T.SynchronizePayroll, new BasicPayrollInfo { LicenseNumber = n });
				BasicPayrollInfo r = null;
				// Polls up to 50 times at 100 ms, about five seconds, until the restored count
				// shows; the sleep runs after each try.
				for (int i = 0; i < 50 && (r == null || r.PayrollCountCurrent == 0); i++, Thread.Sleep(100))
					r = Sums(s, n, "A", 3);
				Assert.Equal(8, r.PayrollCountCurrent);
				// Both A's 8 and B's 2 come back from the file.
				Assert.Equal(2, r.PayrollCountOther);
			}
			finally { DeleteRegistry(n); }
		}

		/// <summary>
		/// The key is named by the hash of the licence number under the local-machine hive. false
		/// means a missing key is not an error, so cleanup can run twice.
		/// </summary>
		private static void DeleteRegistry(string n) =>
			Registry.LocalMachine.DeleteSubKeyTree($@"Software\Ralrevio\License Server\{Security.CalculateHash(n)}", false);

		// Daily verification: a licence is reactivated at most once a day, never twice at once.
		[Fact]
		public void DailyVerification_OncePerDay()
		{
			var d = new DailyVerifications();
			// The first check of the day says to verify.
			Assert.True(d.CheckLicenceEveryDay("1", false));
			// A second check the same day says not to, whether or not the verification is still
			// running.
			Assert.False(d.CheckLicenceEveryDay("1", false));
			d.VerificationEnd("1");
			// Ending the verification does not allow another one the same day.
			Assert.False(d.CheckLicenceEveryDay("1", false));
			d.DeleteLicenceNumber("1");
			// Deleting the number resets its record, so it is due again.
			Assert.True(d.CheckLicenceEveryDay("1", false));
			d.CheckLicenceEveryDay("2", true);
			// After a call with true, a later call with false for "2" is refused the same day.
			Assert.False(d.CheckLicenceEveryDay("2", false));
		}
	}
}
