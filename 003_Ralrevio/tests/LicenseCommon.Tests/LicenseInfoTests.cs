/*
 * Tests LicenseInfo: how each verification result maps to status, image and tooltip, how
 * RenewVerification replaces that state, and that a list survives a JSON round trip without its
 * derived values. The constructor registers the static images and caption functions before each
 * test, because LicenseInfo reads them from shared static fields.
 */
using Newtonsoft.Json;
using Ralrevio.LicenseCommon.Helpers;
using Ralrevio.LicenseCommon.Messaging;
using Ralrevio.LicenseCommon.Results;
using Ralrevio.LicenseCommon.ServerMessaging;
using Ralrevio.Licenses.Utils.Models;
using System;
using System.Collections.Generic;
using System.Drawing;
using Xunit;
using R = Ralrevio.LicenseCommon.Results.LicenseEnums.eLicenseVerificationResult;

namespace LicenseCommon.Tests
{
    public class LicenseInfoTests
    {
        /// <summary>
        /// Three separate 1x1 bitmaps, so Assert.Same can tell which image a status picked.
        /// </summary>
        private static readonly Image Ok = new Bitmap(1, 1), Warning = new Bitmap(1, 1), Error = new Bitmap(1, 1);

        public LicenseInfoTests()
        {
            LicenseInfo.SetStatusImages(Ok, Warning, Error);
            // Caption reads Nazov from the license data and Description puts a prefix before the
            // number. Lic builds data so that license 7 gives "Firma 7".
            LicenseInfo.SetCaptionAndDescriptor(
                l => JsonHelper.GetJsonAttributeValue<string>(l?.Data, "Nazov"),
                l => "č. " + l?.LicenseNumber);
        }

        private static SignedLicense<string> Lic(string number) => new SignedLicense<string>
        {
            License = new License<string> { LicenseNumber = number, Data = "{\"Nazov\":\"Firma " + number + "\"}", LastChecked = new DateTime(2026, 1, 2) }
        };

        private static LicenseServiceResult<R> Result(R r, string text) =>
            new LicenseServiceResult<R>(r, new Message { MessageText = text, MessageType = MessagerEnums.eMessageType.Error });

        [Theory]
        [InlineData(R.Valid, LicenseInfo.eLicenseStatus.Valid, "ok")]
        [InlineData(R.ExpiredTemporarilyValid, LicenseInfo.eLicenseStatus.Warning, "warning")]
        [InlineData(R.ReactivationNeeded, LicenseInfo.eLicenseStatus.Warning, "warning")]
        [InlineData(R.ReactivationExpired, LicenseInfo.eLicenseStatus.NeedsAttention, "error")]
        [InlineData(R.InvalidSignature, LicenseInfo.eLicenseStatus.NeedsAttention, "error")]
        [InlineData(R.LicenseNotFound, LicenseInfo.eLicenseStatus.NeedsAttention, "error")]
        public void StatusAndImageFollowVerification(R result, LicenseInfo.eLicenseStatus status, string image)
        {
            // The tooltip text embeds the result name, so each case checks that its own message
            // reached Tooltip.
            var info = new LicenseInfo(Lic("7"), Result(result, "text " + result));

            Assert.Equal(status, info.Status);
            // Compares by reference: StatusImage must return the very object that was registered.
            Assert.Same(image == "ok" ? Ok : image == "warning" ? Warning : Error, info.StatusImage);
            Assert.Equal("text " + result, info.Tooltip);
            Assert.Equal("7", info.LicNumber);
            Assert.Equal("Firma 7", info.Caption);
            Assert.Equal("č. 7", info.Description);
        }

        [Fact]
        public void RenewVerificationReplacesStateAndStatusCanBeSet()
        {
            var info = new LicenseInfo(Lic("7"), Result(R.InvalidSignature, "zlý podpis"));
            // The one-argument constructor supplies an empty Message, so the tooltip becomes null.
            info.RenewVerification(new LicenseServiceResult<R>(R.Valid));
            Assert.Same(Ok, info.StatusImage);
            Assert.True(string.IsNullOrEmpty(info.Tooltip));

            // Status has a public setter, and StatusImage follows it regardless of Verification.
            info.Status = LicenseInfo.eLicenseStatus.NeedsAttention;
            Assert.Same(Error, info.StatusImage);
        }

        [Fact]
        public void ListRoundTripsAsJsonWithoutImagesOrTexts()
        {
            var sent = new List<LicenseInfo>
            {
                new LicenseInfo(Lic("1"), Result(R.ReactivationNeeded, "obnovte")),
                new LicenseInfo(Lic("2"), Result(R.InvalidSignature, "zlý podpis")),
            };
            // Set after construction, to show that a tooltip that differs from the message text
            // survives deserialization.
            sent[1].Tooltip = "Licencia je zablokovaná";

            string json = JsonConvert.SerializeObject(sent);
            // Deserialization runs the JsonConstructor, which recomputes Status and Tooltip, and
            // then applies the stored Status and Tooltip.
            var got = JsonConvert.DeserializeObject<List<LicenseInfo>>(json);

            // Properties marked JsonIgnore must not appear in the text.
            Assert.DoesNotContain("StatusImage", json);
            Assert.DoesNotContain("\"Description\"", json);
            Assert.Equal(new[] { "1", "2" }, new[] { got[0].LicNumber, got[1].LicNumber });
            Assert.Equal(R.ReactivationNeeded, got[0].Verification.ResponseData);
            // The image is not serialized; it comes from the restored status and the static
            // images.
            Assert.Same(Warning, got[0].StatusImage);
            Assert.Equal("obnovte", got[0].Tooltip);
            Assert.Equal("Licencia je zablokovaná", got[1].Tooltip);
            // The license's own fields round-trip as well, including LastChecked.
            Assert.Equal(new DateTime(2026, 1, 2), got[1].License.License.LastChecked);
            // Caption is rebuilt on each read from the restored license data.
            Assert.Equal("Firma 2", got[1].Caption);
        }
    }
}
