' The collection type HMSSchematicTopo.FindLayers declares (and never fills): feature classes by name.
Public Class ApFeatureClasses
    Inherits System.Collections.Generic.Dictionary(Of String, ESRI.ArcGIS.Geodatabase.IFeatureClass)
End Class
