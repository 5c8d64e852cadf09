// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.ISelectionSet2.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface ISelectionSet2 : ISelectionSet
    {
        void Update(IQueryFilter queryFilter, bool recycling, out ICursor cursor);
    }
}
