Imports ESRI.ArcGIS.Geometry

''' <summary>
''' The web-service tools' own settings class, which no file of the part holds: the member the tools
''' call. doProjection hands on to the framework's GeometryHelper.doProjection (002).
''' </summary>
Public Class ApConfigWS

    ''' <summary>
    ''' A copy of pGeom, taken to be in ipFromSpRef, projected into ipToSpRef.
    ''' </summary>
    Public Shared Function doProjection(ByVal pGeom As IGeometry, ByVal ipToSpRef As ISpatialReference, ByVal ipFromSpRef As ISpatialReference2) As IGeometry
        Return GeometryHelper.doProjection(pGeom, ipToSpRef, ipFromSpRef)
    End Function

End Class
