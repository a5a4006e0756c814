using Newtonsoft.Json.Linq;

namespace Ralrevio.LicenseCommon.Helpers
{
    public static class JsonHelper
    {
        /// <summary>
        /// Vráti hodnotu atribútu JSON objektu (napr. Data licencie) ako T; default(T), keď JSON
        /// alebo atribút chýba.
        /// </summary>
        public static T GetJsonAttributeValue<T>(string json, string attributeName)
        {
            if (string.IsNullOrWhiteSpace(json))
                return default(T);

            JToken value = JObject.Parse(json)[attributeName];
            if (value == null || value.Type == JTokenType.Null)
                return default(T);

            return value.ToObject<T>();
        }
    }
}
