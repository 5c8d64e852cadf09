// Stand-in for the host's IFeatureProgress connection point of the geodatabase XML importer (its progress events).
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    /// <summary>The one connection point of the importer, and its enumeration: keeps the advised IFeatureProgress sinks.</summary>
    internal class FeatureProgressConnectionPoint : IConnectionPoint, IEnumConnectionPoints
    {
        internal readonly List<IFeatureProgress> Sinks = new List<IFeatureProgress>();
        private bool fetched;
        public void GetConnectionInterface(out Guid pIID) { pIID = typeof(IFeatureProgress).GUID; }
        public void Advise(object pUnkSink, out uint pdwCookie)
        {
            var sink = pUnkSink as IFeatureProgress;
            if (sink == null) throw new ArgumentException("The sink does not implement IFeatureProgress.");
            Sinks.Add(sink);
            pdwCookie = (uint)Sinks.Count;
        }
        public void Unadvise(uint dwCookie) { if (dwCookie > 0 && dwCookie <= Sinks.Count) Sinks[(int)dwCookie - 1] = null; }
        public void RemoteNext(uint cConnections, out IConnectionPoint ppCP, out uint pcFetched)
        {
            ppCP = fetched || cConnections == 0 ? null : this;
            pcFetched = ppCP == null ? 0u : 1u;
            fetched = true;
        }
        public void Skip(uint cConnections) { if (cConnections > 0) fetched = true; }
        public void Reset() { fetched = false; }
    }
}
