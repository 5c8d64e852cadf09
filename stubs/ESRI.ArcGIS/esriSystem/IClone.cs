// Stand-in for the host's type ESRI.ArcGIS.esriSystem.IClone.
using System;

namespace ESRI.ArcGIS.esriSystem
{
    public interface IClone
    {
        IClone Clone();
        void Assign(IClone src);
        bool IsEqual(IClone other);
        bool IsIdentical(IClone other);
    }
}
