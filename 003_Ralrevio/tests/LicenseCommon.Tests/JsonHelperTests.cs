/*
 * Checks that GetJsonAttributeValue converts attributes to string, int and DateTime, and falls
 * back to default for a missing attribute, a JSON null, or empty input.
 */
using Ralrevio.LicenseCommon.Helpers;
using System;
using Xunit;

namespace LicenseCommon.Tests
{
    public class JsonHelperTests
    {
        private const string Data = "{\"ZakCislo\":\"A-17\",\"PocetVyplat\":25,\"BalikPlatnost\":\"2024-12-31T00:00:00\",\"Prazdny\":null}";

        [Fact]
        public void ReadsTypedAndDateAttributes()
        {
            Assert.Equal("A-17", JsonHelper.GetJsonAttributeValue<string>(Data, "ZakCislo"));
            Assert.Equal(25, JsonHelper.GetJsonAttributeValue<int>(Data, "PocetVyplat"));
            Assert.Equal(new DateTime(2024, 12, 31), JsonHelper.GetJsonAttributeValue<DateTime>(Data, "BalikPlatnost"));
        }

        [Fact]
        public void MissingJsonOrAttributeGivesDefault()
        {
            Assert.Equal(0, JsonHelper.GetJsonAttributeValue<int>(Data, "Zostava"));
            // An explicit null gives 0 rather than an exception, because the helper checks for
            // JTokenType.Null before ToObject.
            Assert.Equal(0, JsonHelper.GetJsonAttributeValue<int>(Data, "Prazdny"));
            // Null and empty JSON return before parsing is attempted.
            Assert.Equal(DateTime.MinValue, JsonHelper.GetJsonAttributeValue<DateTime>(null, "BalikPlatnost"));
            Assert.Null(JsonHelper.GetJsonAttributeValue<string>("", "ZakCislo"));
        }
    }
}
