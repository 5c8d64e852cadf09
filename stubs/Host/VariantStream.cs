// The start program's IVariantStream: the values an extension (IPersistVariant) saves with the document, read back in
// the same order. The document file itself is not written here, so the values live as long as the program.
using System.Collections.Generic;
using ESRI.ArcGIS.esriSystem;

namespace Host
{
    public class VariantStream : IVariantStream
    {
        private readonly List<object> values;
        private int next;

        public VariantStream() : this(new List<object>()) { }
        public VariantStream(List<object> values) { this.values = values; }

        public List<object> Values { get { return values; } }

        /// <summary>The next value written, Nothing after the last.</summary>
        public object Read() { return next < values.Count ? values[next++] : null; }
        public void Write(object Value) { values.Add(Value); }
    }
}
