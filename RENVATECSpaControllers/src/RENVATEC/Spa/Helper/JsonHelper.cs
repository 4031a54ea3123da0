using Newtonsoft.Json;

namespace RENVATEC.Spa.Helper
{
    /// <summary>
    /// Turns the JSON strings the web client sends into objects, and objects into JSON.
    /// </summary>
    public static class JsonHelper
    {
        /// <summary>
        /// Returns the object the JSON text describes, or the default of T for empty text.
        /// </summary>
        public static T ToObject<T>(string json)
        {
            return string.IsNullOrEmpty(json) ? default(T) : JsonConvert.DeserializeObject<T>(json);
        }

        public static string ToJson(object value)
        {
            return JsonConvert.SerializeObject(value);
        }
    }
}
