/*
 * Wraps a stored signed license together with its last verification result. From that result it
 * derives a three-level status and a tooltip. Images and the caption and description functions are
 * static and shared by every instance; until their setters run, Caption, Description and
 * StatusImage give null. Newtonsoft.Json calls the constructor, which recomputes Status and
 * Tooltip, and then applies the Status and Tooltip values stored in the JSON, so the stored values
 * win.
 */
using Newtonsoft.Json;
using Ralrevio.LicenseCommon.Results;
using Ralrevio.Licenses.Utils.Models;
using System;
using System.Drawing;

namespace Ralrevio.LicenseCommon.ServerMessaging
{
    /// <summary>
    /// Uložená licencia so stavom jej overenia, ako ju zobrazuje zoznam licencií.
    /// </summary>
    public class LicenseInfo
    {
        public enum eLicenseStatus
        {
            Valid,
            Warning,
            NeedsAttention
        }

        /// <summary>
        /// These are static, so one set of images serves every instance. They stay null until
        /// SetStatusImages is called.
        /// </summary>
        private static Image _okImage;
        private static Image _warningImage;
        private static Image _errorImage;
        /// <summary>
        /// Caption and description are computed on each read from the current license, not stored.
        /// </summary>
        private static Func<License<string>, string> _captionFunc;
        private static Func<License<string>, string> _descriptionFunc;

        /// <summary>
        /// Obrázky stavu pre všetky licencie.
        /// </summary>
        public static void SetStatusImages(Image ok, Image warning, Image error)
        {
            _okImage = ok;
            _warningImage = warning;
            _errorImage = error;
        }

        /// <summary>
        /// Funkcie, ktoré z licencie urobia jej názov a popis, pre všetky licencie.
        /// </summary>
        public static void SetCaptionAndDescriptor(Func<License<string>, string> caption, Func<License<string>, string> description)
        {
            _captionFunc = caption;
            _descriptionFunc = description;
        }

        public SignedLicense<string> License { get; set; }

        /// <summary>
        /// Only the constructor and RenewVerification set it, always together with Status and
        /// Tooltip.
        /// </summary>
        public LicenseServiceResult<LicenseEnums.eLicenseVerificationResult> Verification { get; private set; }

        public eLicenseStatus Status { get; set; }

        public string Tooltip { get; set; }

        /// <summary>
        /// Marked JsonIgnore because it is derived from License. The other derived properties below
        /// are excluded from JSON the same way.
        /// </summary>
        [JsonIgnore]
        public string LicNumber => License?.License?.LicenseNumber;

        [JsonIgnore]
        public string Caption => _captionFunc?.Invoke(License?.License);

        [JsonIgnore]
        public string Description => _descriptionFunc?.Invoke(License?.License);

        [JsonIgnore]
        public Image StatusImage
        {
            get
            {
                // Any status other than Valid or Warning gets the error image, including a value
                // outside the enum.
                switch (Status)
                {
                    case eLicenseStatus.Valid: return _okImage;
                    case eLicenseStatus.Warning: return _warningImage;
                    default: return _errorImage;
                }
            }
        }

        [JsonConstructor]
        public LicenseInfo(SignedLicense<string> license, LicenseServiceResult<LicenseEnums.eLicenseVerificationResult> verification)
        {
            License = license;
            // Status and Tooltip are derived from the verification here. A null verification gives
            // NeedsAttention and a null tooltip.
            RenewVerification(verification);
        }

        /// <summary>
        /// Nahradí stav overenia licencie.
        /// </summary>
        public void RenewVerification(LicenseServiceResult<LicenseEnums.eLicenseVerificationResult> verification)
        {
            Verification = verification;
            Tooltip = verification?.ResponseMessage?.MessageText;
            // verification?.ResponseData is nullable, so a null verification falls to the default
            // case. For example, ReactivationNeeded reaches the Warning case.
            switch (verification?.ResponseData)
            {
                case LicenseEnums.eLicenseVerificationResult.Valid:
                    Status = eLicenseStatus.Valid;
                    break;
                case LicenseEnums.eLicenseVerificationResult.ExpiredTemporarilyValid:
                case LicenseEnums.eLicenseVerificationResult.ReactivationNeeded:
                    Status = eLicenseStatus.Warning;
                    break;
                default:
                    Status = eLicenseStatus.NeedsAttention;
                    break;
            }
        }
    }
}
