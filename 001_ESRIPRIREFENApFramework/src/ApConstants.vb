Namespace ESRI.PRIREFEN.ApFramework
' ApConstants, which part 002 reads and no file defines: whether a failed geoprocessing step
' ends the run with its message, and the window handle used to open file geodatabases.
Public Class ApConstants
    Public Const constGP_LogToolMessages As Boolean = True
    Public Enum esriFileGDB
        ALL = 0
    End Enum
End Class
End Namespace
