/*
 * Runs the configurator's view models against a licence service hosted in the test process.
 * ServiceFixture opens the host once for the class and closes it after the last test. Tests write
 * licence files into the service's assembly folder, call Refresh, activation or deactivation on a
 * view model and check what it reports. Tests that write files delete them in finally blocks.
 * Parallelization is off for the assembly, so tests run one at a time against the shared host and
 * folder.
 */
using Ralrevio.LicenseCommon.ServerMessaging;
using Ralrevio.Licenses.Utils;
using Ralrevio.Licenses.Utils.Models;
using Ralrevio.OlympLicService;
using System;
using System.IO;
using System.Linq;
using Xunit;
using ZeusConfigurator.ViewModels;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ZeusConfigurator.Tests
{
    /// <summary>The licence service, started here as mono-service starts it.</summary>
    public class ServiceFixture : IDisposable
    {
        /// <summary>
        /// xUnit creates one ServiceFixture for the whole class, so this host serves every test and
        /// Dispose closes it after the last one.
        /// </summary>
        private readonly OlympLicServer _server = new OlympLicServer();
        public ServiceFixture() { _server.OpenHost(); }
        public void Dispose() { _server.CloseHost(); }
    }

    public class ViewModelTests : IClassFixture<ServiceFixture>
    {
        // the service keeps its licence files beside its assembly
        static readonly string Folder = Path.GetDirectoryName(typeof(OlympLicServer).Assembly.Location);

        /// <summary>
        /// The rent value is written unquoted into the last field; the final test uses 0 and 1 to
        /// get two validity dates from one stored date.
        /// </summary>
        static string Data(int rent) =>
            "{\"Názov produktu\":\"Olymp Mzdy\",\"Zakázkové číslo licencie\":\"Z-77\",\"Počet výplat\":50,\"balík platnosti\":\"2024-12-31T00:00:00\",\"prenájom aplikácie\":" + rent + "}";

        static string StoreLicence(string number)
        {
            // The file is named after the number and wraps Data as an escaped JSON string, with
            // JsonConvert.ToString adding the quotes. Expires is null and LastChecked is the local
            // time now; the caller deletes the returned path.
            var file = Path.Combine(Folder, number + ".license");
            File.WriteAllText(file, "{\"License\":{\"LicenseNumber\":\"" + number + "\",\"Data\":" + Newtonsoft.Json.JsonConvert.ToString(Data(1)) +
                ",\"Expires\":null,\"LastChecked\":\"" + DateTime.Now.ToString("s") + "\"}}");
            return file;
        }

        [Fact]
        public void LicencesRefreshed_ListStoredLicenceWithItsState()
        {
            var file = StoreLicence("9001");
            try
            {
                // Gives LicenseInfo the two static functions that the last test checks, before the
                // view model lists any licence.
                LicenseInfo.SetCaptionAndDescriptor(LicensesViewModel.GetLicenseCaption, LicensesViewModel.GetLicenseDetails);
                using (var vm = new LicensesViewModel())
                {
                    vm.Refresh();
                    // Other licence files may sit in the folder, so only number 9001 must appear
                    // exactly once.
                    var info = Assert.Single(vm.Licenses, l => l.LicNumber == "9001");
                    Assert.Equal("Olymp Mzdy", info.Caption);
                    // the stand-in's signature check refuses every licence
                    Assert.Equal(LicenseInfo.eLicenseStatus.NeedsAttention, info.Status);
                    Assert.False(string.IsNullOrEmpty(info.Tooltip));
                }
            }
            finally { File.Delete(file); }
        }

        [Fact]
        public void ClientsRefreshed_NameTheConnectedClients()
        {
            using (var licences = new LicensesViewModel())
            using (var vm = new ClientsViewModel())
            {
                licences.Refresh();
                vm.Refresh();
                Assert.Contains($"{Environment.MachineName}\\{Environment.UserName}", vm.Clients);
                Assert.True(vm.Clients.Count >= 2);
            }
        }

        [Fact]
        public void Activation_ValidatesFieldsAndKnowsActivatedNumbers()
        {
            using (var vm = new LicenseActivationViewModel { InstallationName = "FIRMA" })
            {
                // An installation name alone is not enough: Validate returns false with the
                // ValueNotSet text until a licence number is set.
                Assert.Equal(Tuple.Create(false, Properties.Resources.ValueNotSet), vm.Validate());
                vm.LicenseNumber = "12-34";
                Assert.True(vm.Validate().Item1);
                vm.InstallationName = "";
                Assert.False(vm.Validate().Item1);

                vm.ActivatedLicenseNumbers = new[] { "12-34" };
                Assert.True(vm.IsActivated());
                // IsActivated compares exact text, so the same digits without the dash do not
                // match.
                vm.LicenseNumber = "1234";
                Assert.False(vm.IsActivated());
            }
        }

        [Fact]
        public void Activation_RefusedByLicenceServer_GivesItsMessageAndNoLicence()
        {
            using (var vm = new LicenseActivationViewModel { LicenseNumber = "55-66" })
            {
                // The server refuses 55-66. Besides its result code and message, no License is
                // kept and no file appears under the number with its dash removed.
                var result = vm.ActivateLicense();
                Assert.Equal(GetLicenseResult.CannotGetLicense, result.ResponseData.Result);
                Assert.False(string.IsNullOrEmpty(result.ResponseMessage.MessageText));
                Assert.Null(vm.License);
                Assert.False(File.Exists(Path.Combine(Folder, "5566.license")));
            }
        }

        [Fact]
        public void DeactivateAll_RefusedDeactivationsKeepTheLicences()
        {
            var file = StoreLicence("9002");
            try
            {
                using (var vm = new LicensesViewModel())
                {
                    vm.DeactivateAllLicenses();
                    vm.Refresh();
                    Assert.True(File.Exists(file));
                    Assert.Contains(vm.Licenses, l => l.LicNumber == "9002");
                }
            }
            finally { File.Delete(file); }
        }

        [Fact]
        public void CaptionAndDetails_ComeFromLicenceData()
        {
            var license = new License<string> { LicenseNumber = "1", Data = Data(0) };
            Assert.Equal("Olymp Mzdy", LicensesViewModel.GetLicenseCaption(license));
            Assert.Null(LicensesViewModel.GetLicenseCaption(null));

            var r = Properties.Resources.ResourceManager;
            // Builds one expected line: the bold resource caption, a colon and the value, e.g.
            // captionPocetVyplat with 50.
            Func<string, string, string> line = (caption, value) => $"<b>{r.GetString(caption)}:</b> {value}";
            // a bought licence (not rented) shows its validity a year past the stored date
            Assert.Equal(line("captionZakCislo", "Z-77") + "\n" + line("captionBalikPlatnost", "31.12.2025") + "\n" + line("captionPocetVyplat", "50"),
                LicensesViewModel.GetLicenseDetails(license));

            // With rent 1 the stored 2024-12-31 shows unchanged as 31.12.2024.
            license.Data = Data(1);
            Assert.Contains(line("captionBalikPlatnost", "31.12.2024") + "\n", LicensesViewModel.GetLicenseDetails(license));
        }
    }
}
