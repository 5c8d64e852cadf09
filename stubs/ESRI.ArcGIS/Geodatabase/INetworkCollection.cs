// Stand-in for the host's type ESRI.ArcGIS.Geodatabase.INetworkCollection.
using System;

namespace ESRI.ArcGIS.Geodatabase
{
    public interface INetworkCollection
    {
        int GeometricNetworkCount { get; }
        /// <summary>
        /// ArcObjects gives C# only get_GeometricNetwork; this plain form exists only here.
        /// </summary>
        IGeometricNetwork GeometricNetwork(int index);
        IGeometricNetwork get_GeometricNetwork(int index);
        IGeometricNetwork GeometricNetworkByName(string name);
        IGeometricNetwork get_GeometricNetworkByName(string name);
    }
}
