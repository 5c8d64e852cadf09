// Stands in for Jayrock.Json.JsonObject of the outside JSON library Jayrock: a JSON object's members by name.
using System.Collections;
using System.Collections.Generic;

namespace Jayrock.Json
{
    public class JsonObject : IEnumerable
    {
        private readonly Dictionary<string, object> members = new Dictionary<string, object>();
        private readonly List<string> names = new List<string>();

        /// <summary>The member's value; Nothing where the object has no member of that name.</summary>
        public object this[string name]
        {
            get { object v; return members.TryGetValue(name, out v) ? v : null; }
            set { if (!members.ContainsKey(name)) names.Add(name); members[name] = value; }
        }

        public IEnumerator GetEnumerator()
        {
            foreach (var n in names) yield return new KeyValuePair<string, object>(n, members[n]);
        }
    }
}
