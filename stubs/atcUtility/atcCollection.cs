// Replacement for atcUtility.atcCollection: a list (it is an ArrayList, as its callers cast it) whose items may
// also carry keys. Only the members its callers use.
using System.Collections;

namespace atcUtility
{
    public class atcCollection : ArrayList
    {
        private readonly ArrayList _keys = new ArrayList();

        public atcCollection() { }

        /// <summary>Adds aValue under aKey; a key already present throws.</summary>
        public int Add(object aKey, object aValue)
        {
            if (IndexFromKey(aKey) >= 0) throw new System.ArgumentException("Key already in collection: " + aKey);
            _keys.Add(aKey);
            return base.Add(aValue);
        }

        public override int Add(object aValue)
        {
            _keys.Add(null);
            return base.Add(aValue);
        }

        public override void Clear()
        {
            _keys.Clear();
            base.Clear();
        }

        public override void RemoveAt(int index)
        {
            _keys.RemoveAt(index);
            base.RemoveAt(index);
        }

        /// <summary>The position of the item under aKey (text keys compare without case), or -1.</summary>
        public int IndexFromKey(object aKey)
        {
            for (int i = 0; i < _keys.Count; i++)
            {
                object k = _keys[i];
                if (k == null || aKey == null) continue;
                if (k is string ks && aKey is string a ? string.Equals(ks, a, System.StringComparison.OrdinalIgnoreCase) : Equals(k, aKey)) return i;
            }
            return -1;
        }

        /// <summary>The item under aKey, or null.</summary>
        public object ItemByKey(object aKey)
        {
            int i = IndexFromKey(aKey);
            return i < 0 ? null : this[i];
        }

        /// <summary>The item under a text key, or null.</summary>
        public object this[string aKey] => ItemByKey(aKey);

        public object Keys(int index) => _keys[index];
    }
}
