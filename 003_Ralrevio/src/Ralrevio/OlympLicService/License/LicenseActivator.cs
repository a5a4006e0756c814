/*
 * Activates, reactivates and deactivates licenses through a LicenseClient and turns every outcome
 * into a LicenseServiceResult. Each public operation calls the client inside a try block. A
 * returned response goes to a Process…ResponseData method, which passes an OK result through
 * without a message. Any other result gets a user-facing Message chosen by a switch over its
 * result code. An exception becomes a result with null data and a message picked by exception
 * type, so client failures reach callers as result objects rather than as thrown exceptions.
 */
using Ralrevio.LicenseCommon.Messaging;
using Ralrevio.LicenseCommon.Results;
using Ralrevio.Licenses.Client;
using Ralrevio.Licenses.Client.Exceptions;
using Ralrevio.Licenses.Utils;
using Ralrevio.Licenses.Utils.Helpers;
using Ralrevio.Licenses.Utils.Models;
using Ralrevio.Licenses.Utils.Services;
using OlympLicService.Properties;
using System;

namespace Ralrevio.OlympLicService.License
{
    /// <summary>
    /// Instaluje licencie do systému.
    /// </summary>
    internal class LicenseActivator
    {
        /// <summary>
        /// Created once in the constructor and shared by all three operations; it carries the
        /// resource ApplicationId and PassPhrase, the server URL, the proxy string, a DSA signatory
        /// and a hardware info service.
        /// </summary>
        private LicenseClient _client;

        /// <summary>
        /// Konštruktor.
        /// </summary>
        /// <param name="licServerUrl">Url licenčného servera.</param>
        /// <param name="proxy">Podporuje sa modená kofiguračná notácia pre nastavenia proxy serveru "użytkownik:!obfuscate!hasło@serwerproxy:numerportu".</param>
        public LicenseActivator(LicenseServerUrl licServerUrl, string proxy)
        {
            // A null URL wrapper is rejected before the client is built, because its Url property
            // is read on the next line; the proxy string is passed on unchanged, with no parsing
            // in this class.
            Check.NotNull(licServerUrl, nameof(licServerUrl));
            _client = new LicenseClient(BaseResources.ApplicationId, BaseResources.PassPhrase, licServerUrl.Url, proxy,
                new DsaSignatory(),
                new HardwareInfoService());
        }

        /// <summary>
        /// Aktivuje licenciu na danom počítači.
        /// </summary>
        /// <param name="licenseNumber">Číslo licencie.</param>
        /// <param name="installationName">Názov inštalácie.</param>
        /// <returns></returns>
        public LicenseServiceResult<GetLicenseResponseData> Activate(string licenseNumber, string installationName)
        {
            try
            {
                // Sends the license number together with the installation name; a non-OK server
                // answer comes back as data, not as an exception, and is turned into a message
                // below.
                var licenceData = _client.GetLicense(licenseNumber, installationName);
                return ProcessGetLicenseResponseData(licenceData);
            }
            catch (Exception ex)
            {
                // Catching Exception turns network, signature and any other client failure into a
                // result with null data.
                return ProcessLicenseExceptionResponse(ex);
            }
        }

        /// <summary>
        /// Obnovi aktiváciu.
        /// </summary>
        /// <param name="licenseNumber">Číslo licencie.</param>
        public LicenseServiceResult<GetLicenseResponseData> Reactivate(string licenseNumber)
        {
            try
            {
                // Same server call as Activate, but with a null installation name, so the request
                // carries only the license number.
                var licenceData = _client.GetLicense(licenseNumber, null);
                return ProcessGetLicenseResponseData(licenceData);
            }
            catch (Exception ex)
            {
                return ProcessLicenseExceptionResponse(ex);
            }
        }

        /// <summary>
        /// Deaktivuje danú licenciu na danom počítači.
        /// </summary>
        /// <param name="licenseNumber">Číslo licencie.</param>
        /// <returns></returns>
        public LicenseServiceResult<DeactivateInstallationResponseData> Deactivate(string licenseNumber)
        {
            try
            {
                // Deactivation has its own response mapper because its result enum,
                // LicenseDeactivationResult, differs from the one GetLicense returns.
                DeactivateInstallationResponseData deactivateData = _client.Deactivate(licenseNumber);
                return ProcessDeactivateResponseData(deactivateData);
            }
            catch (Exception ex)
            {
                // Shares the exception-to-message mapping with activation; only the result's data
                // type differs.
                return ProcessDeactivateExceptionResponse(ex);
            }
        }

        /// <summary>
        /// An OK response yields a result with data and no message. Any other response keeps the
        /// data, so callers can still read Result, and adds a message that describes it.
        /// </summary>
        private LicenseServiceResult<GetLicenseResponseData> ProcessGetLicenseResponseData(GetLicenseResponseData data)
        {
            if (data != null && data.Result == GetLicenseResult.OK)
            {
                return new LicenseServiceResult<GetLicenseResponseData>(data);
            }
            else
            {
                var message = GetLicenseResponseMessage(data);
                return new LicenseServiceResult<GetLicenseResponseData>(data, message);
            }
        }

        private LicenseServiceResult<DeactivateInstallationResponseData>
            ProcessDeactivateResponseData(DeactivateInstallationResponseData data)
        {
            // Same split as for GetLicense, tested against LicenseDeactivationResult.OK.
            if (data != null && data.Result == LicenseDeactivationResult.OK)
            {
                return new LicenseServiceResult<DeactivateInstallationResponseData>(data);
            }
            else
            {
                var message = GetDeactivateResponseMessage(data);
                return new LicenseServiceResult<DeactivateInstallationResponseData>(data, message);
            }
        }

        private LicenseServiceResult<GetLicenseResponseData>
            ProcessLicenseExceptionResponse(Exception ex)
        {
            // Exception results always carry null data, so callers must read the message rather
            // than the response.
            var message = GetExceptionResponseMessage(ex);
            return new LicenseServiceResult<GetLicenseResponseData>(null, message);
        }

        private LicenseServiceResult<DeactivateInstallationResponseData>
            ProcessDeactivateExceptionResponse(Exception ex)
        {
            var message = GetExceptionResponseMessage(ex);
            return new LicenseServiceResult<DeactivateInstallationResponseData>(null, message);
        }

        /// <summary>
        /// Maps each GetLicenseResult to a text and a severity. Unsuccessful joins two texts on
        /// separate lines with a newline. A value not listed falls to the default, which is an
        /// empty Message.
        /// </summary>
        private Message GetLicenseResponseMessage(GetLicenseResponseData result)
        {
            switch (result.Result)
            {
                case GetLicenseResult.Unsuccessful:
                    return new Message()
                    {
                        MessageText = $"{LicenseResultMessages.Unsuccessful}\n{LicenseResultMessages.Undefined}",
                        MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error
                    };
                case GetLicenseResult.OK:
                    return new Message()
                    {
                        MessageText = LicenseResultMessages.Ok,
                        MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Infomation
                    };
                // InstallationCountOverflow is the only case that also fills Tip and Link besides
                // the text.
                case GetLicenseResult.InstallationCountOverflow:
                    return new Message()
                    {
                        MessageText = LicenseResultMessages.InstallationCountOverflow,
                        MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error,
                        Tip = LicenseResultMessages.InstallationCountOverflowTip,
                        Link = LicenseResultMessages.InstallationCountOverflowLink
                    };
                // CannotGetLicense takes the TryAgainLater text as its tip.
                case GetLicenseResult.CannotGetLicense:
                    return new Message()
                    {
                        MessageText = LicenseResultMessages.CannotGetLicense,
                        Tip = LicenseResultMessages.TryAgainLater,
                        MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error,
                    };
                case GetLicenseResult.LicenseNotFound:
                    return new Message()
                    { MessageText = LicenseResultMessages.LicenseNotFound, MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error };
                case GetLicenseResult.LicenseBlocked:
                    return new Message()
                    { MessageText = LicenseResultMessages.LicenseBlocked, MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error };
                // InstallationLimitReached reuses the InstallationCountOverflow text but gets no
                // Tip or Link.
                case GetLicenseResult.InstallationLimitReached:
                    return new Message()
                    { MessageText = LicenseResultMessages.InstallationCountOverflow, MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error };
                case GetLicenseResult.InstallationBlocked:
                    return new Message()
                    { MessageText = LicenseResultMessages.InstallationBlocked, MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error };
                default:
                    return new Message();
            }
        }

        /// <summary>
        /// Maps deactivation results. The three non-OK cases put the Unsuccessful text first and
        /// the specific reason on a second line.
        /// </summary>
        private Message GetDeactivateResponseMessage(DeactivateInstallationResponseData result)
        {
            switch (result.Result)
            {
                case LicenseDeactivationResult.Unsuccessful:
                    return new Message()
                    {
                        MessageText = $"{LicenseResultMessages.Unsuccessful}\n{LicenseResultMessages.Undefined}",
                        MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error
                    };
                case LicenseDeactivationResult.OK:
                    return new Message()
                    {
                        MessageText = LicenseResultMessages.Ok,
                        MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error
                    };
                case LicenseDeactivationResult.InstallationNotFound:
                    return new Message()
                    {
                        MessageText = $"{LicenseResultMessages.Unsuccessful}\n{LicenseResultMessages.InstallationNotFound}",
                        MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error
                    };
                case LicenseDeactivationResult.AlreadyDeactivated:
                    return new Message()
                    {
                        MessageText = $"{LicenseResultMessages.Unsuccessful}\n{LicenseResultMessages.AlreadyDeactivated}",
                        MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error
                    };
                // As in the GetLicense mapping, unlisted values get an empty Message.
                default:
                    return new Message();
            }
        }

        /// <summary>
        /// Tests exception types in order. NoConnectionException and System.Net.WebException both
        /// produce the NoConnectionException text, InvalidSignatureException gets its own text, and
        /// anything else gets Undefined. Every branch has Error severity.
        /// </summary>
        private Message GetExceptionResponseMessage(Exception ex)
        {
            if (ex is NoConnectionException)
            {
                return new Message()
                { MessageText = LicenseResultMessages.NoConnectionException, MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error };
            }
            else if (ex is System.Net.WebException)
            {
                return new Message()
                { MessageText = LicenseResultMessages.NoConnectionException, MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error };
            }
            else if (ex is InvalidSignatureException)
            {
                return new Message()
                { MessageText = LicenseResultMessages.InvalidSignatureException, MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error };
            }
            else
            {
                return new Message()
                { MessageText = LicenseResultMessages.Undefined, MessageType = Ralrevio.LicenseCommon.Messaging.MessagerEnums.eMessageType.Error };
            }
        }
    }
}
