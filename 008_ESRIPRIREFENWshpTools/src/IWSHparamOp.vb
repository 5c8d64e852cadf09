''' <summary>
''' Declares a contract for operations that take an ApField with raster, zonal raster, polygon and
''' dCollection inputs, and return a Short from two entry points.
''' </summary>
Public Interface IWSHParamOp
    ''' <summary>
    ''' Only pApField and pRaster are required; every argument is ByRef, so an implementation may
    ''' reassign the caller's variables.
    ''' </summary>
    Function Evaluate(ByRef pApField As ESRI.PRIREFEN.ApFramework.ApField, ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short
    ''' <summary>
    ''' Unlike Evaluate, the raster is optional here and no IGPMessages argument is offered.
    ''' </summary>
    Function GetGlobalParameter(ByRef pApField As ESRI.PRIREFEN.ApFramework.ApField, Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing) As Short
End Interface
