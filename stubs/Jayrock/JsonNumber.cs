// Stands in for Jayrock.Json.JsonNumber of the outside JSON library Jayrock: a JSON number kept as its text.
namespace Jayrock.Json
{
    public struct JsonNumber
    {
        private readonly string text;

        public JsonNumber(string text) { this.text = text; }

        /// <summary>The number as the JSON text gives it, whatever the locale.</summary>
        public override string ToString() { return text ?? "0"; }
    }
}
