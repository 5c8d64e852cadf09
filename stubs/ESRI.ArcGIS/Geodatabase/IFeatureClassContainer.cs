// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.IFeatureClassContainer.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IFeatureClassContainer
    {
        int ClassCount { get; }
        /// <summary>
        /// ArcObjects gives C# only the get_ forms; the plain Class, ClassByName and ClassByID
        /// exist only in this stub.
        /// </summary>
        IFeatureClass Class(int index);
        IFeatureClass get_Class(int index);
        IFeatureClass ClassByName(string className);
        IFeatureClass get_ClassByName(string className);
        IFeatureClass ClassByID(int classID);
        IFeatureClass get_ClassByID(int classID);
        IEnumFeatureClass Classes { get; }
    }
}
