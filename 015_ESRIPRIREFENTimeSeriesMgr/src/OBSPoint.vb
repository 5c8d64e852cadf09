' Holds a feature's object ID, model ID and HydroID as integers.
Namespace ESRI.PRIREFEN.TimeSeriesMgr
Public Class OBSPoint
    Public OID As Integer
    Public ModelID As Integer
    Public HydroID As Integer
End Class
End Namespace
