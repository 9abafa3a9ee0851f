/*
 * Converts ArrayCurveAdvancedParameters to and from compact JSON, turning any failure into an
 * empty string or null rather than an exception.
 */
using Newtonsoft.Json;

namespace Commands.Commands.ArrayCurveAdvanced
{
    internal static class ArrayCurveAdvancedParametersJson
    {
        /// <summary>
        /// Null properties are omitted and defaults are written. JSON members that the type lacks
        /// are skipped rather than causing a failure.
        /// </summary>
        private static readonly JsonSerializerSettings Settings = new JsonSerializerSettings
        {
            Formatting = Formatting.None,
            NullValueHandling = NullValueHandling.Ignore,
            DefaultValueHandling = DefaultValueHandling.Include,
            MissingMemberHandling = MissingMemberHandling.Ignore,
        };

        public static string Serialize(ArrayCurveAdvancedParameters p)
        {
            if (p == null)
            {
                return string.Empty;
            }
            try
            {
                return JsonConvert.SerializeObject(p, Settings);
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Returns null for a null or empty string and for JSON that cannot be parsed, so callers
        /// must check the result.
        /// </summary>
        public static ArrayCurveAdvancedParameters Deserialize(string json)
        {
            if (string.IsNullOrEmpty(json))
            {
                return null;
            }
            try
            {
                return JsonConvert.DeserializeObject<ArrayCurveAdvancedParameters>(json, Settings);
            }
            catch
            {
                return null;
            }
        }
    }
}
