// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IEnumNameEdit.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IEnumNameEdit
    {
        void Add(IName Name);
        void Remove(IName Name);
    }
}
