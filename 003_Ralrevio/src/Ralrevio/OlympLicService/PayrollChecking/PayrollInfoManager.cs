/*
 * Keeps payroll counts per license, month and company code in two stores, registry values under a
 * fixed root key and one .oly file per license in the folder of the executing assembly. Saving and
 * blocking write both stores in parallel tasks and wait for both, while the public count queries
 * read only the registry. Synchronize merges the file into the registry and then the registry back
 * into the file on a background task that nobody waits for. Each store is guarded by a bool flag:
 * a task spins until the flag is false, sets it, works, and clears it. Synchronize holds both
 * flags at once.
 */
using Ralrevio.LicenseCommon.ServerMessaging;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;

namespace Ralrevio.OlympLicService.PayrollChecking
{
	internal class PayrollInfoManager : IDisposable
	{
		/// <summary>
		/// Root path given to RegistryManager; the per-license and per-month subkeys below it are
		/// named by Security.CalculateHash results.
		/// </summary>
		private const string REGISTRY_ROOT = @"Software\Ralrevio\License Server";

		private RegistryManager _regManager;
		/// <summary>
		/// True while a task uses the registry; every registry task spins in a while loop until it
		/// turns false, then sets it itself.
		/// </summary>
		private bool _registryWorking;
		private SecureFileManager _fileManager;
		/// <summary>
		/// Same role as _registryWorking for the file store.
		/// </summary>
		private bool _fileWorking;

		public PayrollInfoManager()
		{
			_regManager = new RegistryManager(REGISTRY_ROOT);
			_registryWorking = false;
			// File names built later, such as "<hash>.oly", are passed to this manager, which is
			// rooted at the folder holding the executing assembly.
			_fileManager = new SecureFileManager(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
			_fileWorking = false;
		}

		/// <summary>
		/// Both managers are null afterwards, so the instance is not usable after Dispose.
		/// </summary>
		public void Dispose()
		{
			_regManager.Dispose();
			_regManager = null;

			_fileManager.Dispose();
			_fileManager = null;
		}

		public void SavePayrollInformation(PayrollInfos payrolls)
		{
			// Each task receives its own new PayrollInfos built from the argument, and WaitAll
			// returns only after both stores have been handled.
			Task taskRegistry = Task.Factory.StartNew(() => SavePayrollToRegistry(new PayrollInfos(payrolls)));
			Task taskFile = Task.Factory.StartNew(() => SavePayrollToFile(new PayrollInfos(payrolls)));

			Task.WaitAll(new Task[] { taskRegistry, taskFile });
		}

		private void SavePayrollToRegistry(PayrollInfos payrolls)
		{
			while (_registryWorking) ;
			_registryWorking = true;

			// Because every exception is swallowed here, the flag reset after the try always runs,
			// and a failure in one store does not stop the other.
			try
			{
				SavePayrollInformationToRegistry(payrolls);
			}
			catch { }

			_registryWorking = false;
		}

		private void SavePayrollToFile(PayrollInfos payrolls)
		{
			while (_fileWorking) ;
			_fileWorking = true;

			try
			{
				SavePayrollInformationToFile(payrolls);
			}
			catch { }

			_fileWorking = false;
		}

		/// <summary>
		/// Registry layout: key hash(license)\hash(month), one value per company code, whose data
		/// is the JSON of the PayrollInfo passed through ProtectData with the company code.
		/// OverWrite is true only for the current company, so values of other companies are written
		/// with OverWrite false.
		/// </summary>
		private void SavePayrollInformationToRegistry(PayrollInfos payrolls)
		{
			// Convert payroll information to dictionary used by registry manager
			Dictionary<int, List<PayrollInfo>> newValues = payrolls.PayrollInformation
				.GroupBy(p => p.Month)
				.ToDictionary(g => g.Key, g => g.ToList());

			foreach (var month in newValues.Keys)
			{
				var keyName = $"{Security.CalculateHash(payrolls.LicenseNumber)}\\{Security.CalculateHash(month.ToString())}";
				var values = newValues[month].Select(p => new RegistryManager.RegistryValue<byte[]>
				{
					ValueName = p.CompanyCode,
					Value = Security.ProtectData(JsonConvert.SerializeObject(p), p.CompanyCode),
					OverWrite = (p.CompanyCode == payrolls.CurrentCompanyCode)
				});

				_regManager.UpdateValues(keyName, values);
			}
		}

		/// <summary>
		/// The file holds every month of one license as month -&gt; company code -&gt; PayrollInfo.
		/// A new entry replaces a stored one only if it belongs to the current company. Example:
		/// stored month 3 {A, B}, current company A, new month 3 {A, C}: A is replaced, C is added,
		/// B is kept.
		/// </summary>
		private void SavePayrollInformationToFile(PayrollInfos payrolls)
		{
			var filePath = $"{Security.CalculateHash(payrolls.LicenseNumber)}.oly";
			var allPayrolls = GetAllPayrollInformationFromFile(filePath);

			Dictionary<int, List<PayrollInfo>> newValues = payrolls.PayrollInformation
				.GroupBy(p => p.Month)
				.ToDictionary(g => g.Key, g => g.ToList());

			foreach (var month in newValues.Keys)
			{
				if (!allPayrolls.ContainsKey(month)) allPayrolls.Add(month, new Dictionary<string, PayrollInfo>());
				foreach (var payroll in newValues[month])
				{
					if (!allPayrolls[month].ContainsKey(payroll.CompanyCode) || (payroll.CompanyCode == payrolls.CurrentCompanyCode))
					{
						allPayrolls[month][payroll.CompanyCode] = payroll;
					}
				}
			}

			// The whole map is serialized and written again on each save, protected with the file
			// path as the second argument.
			var fileData = Security.ProtectData(JsonConvert.SerializeObject(allPayrolls), filePath);
			_fileManager.WriteAllBytes(filePath, fileData);
		}

		/// <summary>
		/// Reads only the registry; the task is waited on at once, so the call blocks until the
		/// result is ready.
		/// </summary>
		public BasicPayrollInfo GetPayrollInformation(BasicPayrollInfo filter)
		{
			Task<BasicPayrollInfo> taskRegistry = Task<BasicPayrollInfo>.Factory.StartNew(
				() => GetPayrollFromRegistry(new BasicPayrollInfo()
				{
					CompanyCode = filter.CompanyCode,
					LicenseNumber = filter.LicenseNumber,
					Month = filter.Month
				}));

			Task.WaitAll(new Task[] { taskRegistry });

			return taskRegistry.Result;
		}

		/// <summary>
		/// If reading throws, the empty BasicPayrollInfo created first is returned.
		/// </summary>
		private BasicPayrollInfo GetPayrollFromRegistry(BasicPayrollInfo filter)
		{
			BasicPayrollInfo info = new BasicPayrollInfo();
			while (_registryWorking) ;
			_registryWorking = true;

			try
			{
				info = GetPayrollInformationFromRegistry(filter);
			}
			catch { }

			_registryWorking = false;

			return info;
		}

		public PayrollInfos GetAllPayrollInformation(BasicPayrollInfo filter)
		{
			Task<PayrollInfos> taskRegistry = Task<PayrollInfos>.Factory.StartNew(
				() => GetAllPayrollFromRegistry(new BasicPayrollInfo()
				{
					CompanyCode = filter.CompanyCode,
					LicenseNumber = filter.LicenseNumber,
					Month = filter.Month
				}));

			Task.WaitAll(new Task[] { taskRegistry });

			return taskRegistry.Result;
		}

		private PayrollInfos GetAllPayrollFromRegistry(BasicPayrollInfo filter)
		{
			var info = new PayrollInfos();
			while (_registryWorking) ;
			_registryWorking = true;

			try
			{
				info = GetAllPayrollInformationFromRegistry(filter);
			}
			catch { }

			_registryWorking = false;

			return info;
		}

		private BasicPayrollInfo GetPayrollFromFile(BasicPayrollInfo filter)
		{
			BasicPayrollInfo info = new BasicPayrollInfo();
			while (_fileWorking) ;
			_fileWorking = true;

			try
			{
				info = GetPayrollInformationFromFile(filter);
			}
			catch { }

			_fileWorking = false;

			return info;
		}

		/// <summary>
		/// Example: month values A=10, B=5, C=7 blocked, filter company A gives PayrollCountCurrent
		/// 10 and PayrollCountOther 5. Values is a lazy query, so each Sum reads and unprotects the
		/// registry values again.
		/// </summary>
		public BasicPayrollInfo GetPayrollInformationFromRegistry(BasicPayrollInfo filter)
		{
			var keyName = $"{Security.CalculateHash(filter.LicenseNumber)}\\{Security.CalculateHash(filter.Month.ToString())}";
			var values = _regManager.ReadAllValues<byte[]>(keyName)
				.Where(x => x.Value != null)
				.Select(x => JsonConvert.DeserializeObject<PayrollInfo>(Security.UnprotectData(x.Value, x.ValueName)));

			return new BasicPayrollInfo()
			{
				LicenseNumber = filter.LicenseNumber,
				Month = filter.Month,
				PayrollCountCurrent = values.Where(p => ((p.CompanyCode == filter.CompanyCode) && (!p.Blocked))).Sum(p => p.PayrollCount),
				PayrollCountOther = values.Where(p => ((p.CompanyCode != filter.CompanyCode) && (!p.Blocked))).Sum(p => p.PayrollCount)
			};
		}

		/// <summary>
		/// Returns every company entry of the month, blocked ones included; Month and
		/// CurrentCompanyCode of the result are left unset.
		/// </summary>
		public PayrollInfos GetAllPayrollInformationFromRegistry(BasicPayrollInfo filter)
		{
			var keyName = $"{Security.CalculateHash(filter.LicenseNumber)}\\{Security.CalculateHash(filter.Month.ToString())}";
			var values = _regManager.ReadAllValues<byte[]>(keyName)
				.Where(x => x.Value != null)
				.Select(x => JsonConvert.DeserializeObject<PayrollInfo>(Security.UnprotectData(x.Value, x.ValueName)));

			return new PayrollInfos()
			{
				LicenseNumber = filter.LicenseNumber,
				PayrollInformation = new List<PayrollInfo>(values)
			};
		}

		/// <summary>
		/// File counterpart of the registry count; a month missing from the file gives 0 for both
		/// counts.
		/// </summary>
		public BasicPayrollInfo GetPayrollInformationFromFile(BasicPayrollInfo filter)
		{
			var filePath = $"{Security.CalculateHash(filter.LicenseNumber)}.oly";
			var allPayrolls = GetAllPayrollInformationFromFile(filePath);

			var monthResult = allPayrolls.ContainsKey(filter.Month) ? allPayrolls[filter.Month] : null;


			return new BasicPayrollInfo()
			{
				LicenseNumber = filter.LicenseNumber,
				Month = filter.Month,
				PayrollCountCurrent = (monthResult == null) ? 0 : monthResult.Where(x => ((x.Key == filter.CompanyCode) && (!x.Value.Blocked))).Sum(x => x.Value.PayrollCount),
				PayrollCountOther = (monthResult == null) ? 0 : monthResult.Where(x => ((x.Key != filter.CompanyCode) && (!x.Value.Blocked))).Sum(x => x.Value.PayrollCount)
			};
		}

		/// <summary>
		/// Reads every month subkey under the license key. Since subkey names are hashes, the month
		/// is taken from the first decoded entry. Null or empty values are skipped, a month with no
		/// decodable entry is dropped, and two subkeys decoding to the same Month make Add throw.
		/// </summary>
		private Dictionary<int, List<PayrollInfo>> GetAllPayrollInformationFromRegistry(string keyName)
		{
			var allValues = _regManager.ReadAllValuesFromRegistry<byte[]>(keyName);
			var result = new Dictionary<int, List<PayrollInfo>>();

			foreach (var month in allValues)
			{
				var monthResult = new List<PayrollInfo>();

				foreach (var value in month.Value)
				{
					var data = value.Value;
					if ((data != null) && (data.Length != 0))
					{
						PayrollInfo info = JsonConvert.DeserializeObject<PayrollInfo>(Security.UnprotectData(data, value.ValueName));
						monthResult.Add(info);
					}
				}

				if (monthResult.Count > 0)
				{
					result.Add(monthResult[0].Month, monthResult);
				}
			}

			return result;
		}

		/// <summary>
		/// A missing or empty file yields an empty map rather than null.
		/// </summary>
		private Dictionary<int, Dictionary<string, PayrollInfo>> GetAllPayrollInformationFromFile(string filePath)
		{
			var fileData = _fileManager.ReadAllBytes(filePath);
			if ((fileData != null) && (fileData.Length != 0))
			{
				return JsonConvert.DeserializeObject<Dictionary<int, Dictionary<string, PayrollInfo>>>(Security.UnprotectData(fileData, filePath));
			}

			return new Dictionary<int, Dictionary<string, PayrollInfo>>();
		}

		/// <summary>
		/// Fire-and-forget: the caller returns before synchronization runs or finishes.
		/// </summary>
		public void Synchronize(BasicPayrollInfo filter)
		{
			Task.Factory.StartNew(() => SynchronizeTask(filter));
		}

		private void SynchronizeTask(BasicPayrollInfo filter)
		{
			while (_registryWorking || _fileWorking) ;
			_registryWorking = true;
			_fileWorking = true;

			try
			{
				SynchronizeInner(filter);
			}
			catch { }

			_fileWorking = false;
			_registryWorking = false;
		}

		/// <summary>
		/// First, every file entry is written to the registry with OverWrite false. Then the
		/// registry is read back, and only company codes missing from the file are added, so
		/// existing file entries win. After this, both stores hold the union.
		/// </summary>
		private void SynchronizeInner(BasicPayrollInfo filter)
		{
			var filePath = $"{Security.CalculateHash(filter.LicenseNumber)}.oly";
			Dictionary<int, Dictionary<string, PayrollInfo>> filePayrolls = GetAllPayrollInformationFromFile(filePath);

			foreach (var item in filePayrolls)
			{
				var keyName = $"{Security.CalculateHash(filter.LicenseNumber)}\\{Security.CalculateHash(item.Key.ToString())}";
				var values = item.Value.Values.Select(p => new RegistryManager.RegistryValue<byte[]>
				{
					ValueName = p.CompanyCode,
					Value = Security.ProtectData(JsonConvert.SerializeObject(p), p.CompanyCode),
					OverWrite = false
				});

				_regManager.UpdateValues(keyName, values);
			}

			var registryKeyName = Security.CalculateHash(filter.LicenseNumber);
			Dictionary<int, List<PayrollInfo>> registryPayrolls = GetAllPayrollInformationFromRegistry(registryKeyName);

			foreach (var month in registryPayrolls.Keys)
			{
				if (!filePayrolls.ContainsKey(month)) filePayrolls.Add(month, new Dictionary<string, PayrollInfo>());
				foreach (var payroll in registryPayrolls[month])
				{
					if (!filePayrolls[month].ContainsKey(payroll.CompanyCode))
					{
						filePayrolls[month][payroll.CompanyCode] = payroll;
					}
				}
			}

			var fileData = Security.ProtectData(JsonConvert.SerializeObject(filePayrolls), filePath);
			_fileManager.WriteAllBytes(filePath, fileData);
		}

		/// <summary>
		/// Month is not copied, because blocking scans all months of the license in both stores.
		/// </summary>
		public void SetBlockedCompany(BasicPayrollInfo company)
		{
			Task taskRegistry = Task.Factory.StartNew(() => SetBlockedInRegistry(new BasicPayrollInfo()
			{
				CompanyCode = company.CompanyCode,
				LicenseNumber = company.LicenseNumber,
				IsBlocked = company.IsBlocked
			}));

			Task taskFile = Task.Factory.StartNew(() => SetBlockedInFile(new BasicPayrollInfo()
			{
				CompanyCode = company.CompanyCode,
				LicenseNumber = company.LicenseNumber,
				IsBlocked = company.IsBlocked
			}));

			Task.WaitAll(new Task[] { taskRegistry, taskFile });
		}

		private void SetBlockedInRegistry(BasicPayrollInfo company)
		{
			while (_registryWorking) ;
			_registryWorking = true;

			try
			{
				SetBlockedCompanyInRegistry(company);
			}
			catch { }

			_registryWorking = false;
		}

		private void SetBlockedInFile(BasicPayrollInfo company)
		{
			while (_fileWorking) ;
			_fileWorking = true;

			try
			{
				SetBlockedCompanyInFile(company);
			}
			catch { }

			_fileWorking = false;
		}

		/// <summary>
		/// Only the matching company's entries are rebuilt, with the new Blocked value and a fresh
		/// Timestamp, and written with OverWrite true.
		/// </summary>
		private void SetBlockedCompanyInRegistry(BasicPayrollInfo company)
		{
			Dictionary<int, List<PayrollInfo>> allPayrolls = GetAllPayrollInformationFromRegistry(Security.CalculateHash(company.LicenseNumber));
			foreach (var month in allPayrolls.Keys)
			{
				var keyName = $"{Security.CalculateHash(company.LicenseNumber)}\\{Security.CalculateHash(month.ToString())}";
				var values = allPayrolls[month].Where(p => p.CompanyCode == company.CompanyCode)
					.Select(p => new PayrollInfo
					{
						CompanyCode = p.CompanyCode,
						CompanyName = p.CompanyName,
						ComputerName = p.ComputerName,
						Month = month,
						PayrollCount = p.PayrollCount,
						Timestamp = DateTime.Now,
						Blocked = company.IsBlocked
					})
					.Select(p => new RegistryManager.RegistryValue<byte[]>
						{
							ValueName = p.CompanyCode,
							Value = Security.ProtectData(JsonConvert.SerializeObject(p), p.CompanyCode),
							OverWrite = true
						});

				// Count() skips months where the company has no entry. It enumerates the query
				// once, and UpdateValues enumerates it again.
				if (values.Count() > 0)
				{
					_regManager.UpdateValues(keyName, values);
				}
			}
		}

		/// <summary>
		/// Every entry of every month is rebuilt with Timestamp set to now, while only the matching
		/// company gets the new Blocked value. Month is taken from the dictionary key.
		/// </summary>
		private void SetBlockedCompanyInFile(BasicPayrollInfo company)
		{
			var filePath = $"{Security.CalculateHash(company.LicenseNumber)}.oly";
			Dictionary<int, Dictionary<string, PayrollInfo>> allPayrolls = GetAllPayrollInformationFromFile(filePath);
			// ToList copies the keys, because the loop replaces allPayrolls[month] while
			// iterating.
			foreach (var month in allPayrolls.Keys.ToList())
			{
				var values = allPayrolls[month].Values
					.Select(p => new PayrollInfo
					{
						CompanyCode = p.CompanyCode,
						CompanyName = p.CompanyName,
						ComputerName = p.ComputerName,
						Month = month,
						PayrollCount = p.PayrollCount,
						Timestamp = DateTime.Now,
						Blocked = (p.CompanyCode == company.CompanyCode) ? company.IsBlocked : p.Blocked
					})
					.ToDictionary(p => p.CompanyCode, p => p);

				allPayrolls[month] = values;
			}

			var fileData = Security.ProtectData(JsonConvert.SerializeObject(allPayrolls), filePath);
			_fileManager.WriteAllBytes(filePath, fileData);
		}

		/// <summary>
		/// Forwards to the file manager; no flag is taken here.
		/// </summary>
		public void LockAllFiles()
		{
			_fileManager.LockAllFiles();
		}
	}
}
