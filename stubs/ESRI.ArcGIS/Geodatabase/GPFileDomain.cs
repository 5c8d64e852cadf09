// Stand-in for the host's ESRI.ArcGIS.Geodatabase.GPFileDomain: a file suffix domain.
namespace ESRI.ArcGIS.Geodatabase
{
    public class GPFileDomain : IGPFileDomain
    {
        public readonly System.Collections.Generic.List<string> Suffixes = new System.Collections.Generic.List<string>();
        public void AddType(string fileSuffix) { Suffixes.Add(fileSuffix); }
        /// <summary>A file whose suffix is one of the domain's (any file when none is given).</summary>
        public IGPMessage ValidateValue(IGPValue value)
        {
            string ext = System.IO.Path.GetExtension(value == null ? "" : value.GetAsText()).TrimStart('.');
            if (Suffixes.Count == 0 || Suffixes.Exists(s => string.Equals(s.TrimStart('.'), ext, System.StringComparison.OrdinalIgnoreCase))) return new GPMessage();
            return new GPMessage(esriGPMessageType.esriGPMessageTypeError, 1, "File type is not one of: " + string.Join(", ", Suffixes));
        }
    }
}
