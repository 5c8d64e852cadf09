// Stands in for Jayrock.Json.JsonArray of the outside JSON library Jayrock: a JSON array (a list of values).
using System.Collections;

namespace Jayrock.Json
{
    public class JsonArray : ArrayList
    {
        public int Length { get { return Count; } }
    }
}
