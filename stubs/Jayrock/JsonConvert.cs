// Stands in for Jayrock.Json.Conversion.JsonConvert of the outside JSON library Jayrock: Import reads JSON text into
// JsonObject/JsonArray/string/JsonNumber/bool/Nothing; the reading is done by the served Newtonsoft.Json package.
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Jayrock.Json.Conversion
{
    public static class JsonConvert
    {
        public static object Import(string text)
        {
            using (var reader = new JsonTextReader(new StringReader(text)))
            {
                // Numbers keep their digits (decimal), dates stay text, as the JSON gives them.
                reader.FloatParseHandling = FloatParseHandling.Decimal;
                reader.DateParseHandling = DateParseHandling.None;
                var token = JToken.ReadFrom(reader);
                if (reader.Read()) throw new JsonException("Text after the end of the JSON value.");
                return Convert(token);
            }
        }

        private static object Convert(JToken token)
        {
            switch (token.Type)
            {
                case JTokenType.Object:
                    var o = new JsonObject();
                    foreach (var p in (JObject)token) o[p.Key] = Convert(p.Value);
                    return o;
                case JTokenType.Array:
                    var a = new JsonArray();
                    foreach (var v in (JArray)token) a.Add(Convert(v));
                    return a;
                case JTokenType.Integer:
                case JTokenType.Float:
                    return new JsonNumber(((System.IFormattable)((JValue)token).Value).ToString(null, System.Globalization.CultureInfo.InvariantCulture));
                case JTokenType.Null:
                case JTokenType.Undefined:
                    return null;
                default:
                    return ((JValue)token).Value;
            }
        }
    }
}
