' Written for the build: names parts 003 and 014 use that 001 did not hold (the programme mode and the return codes).
Namespace ESRI.PRIREFEN.ApFramework
    Partial Public Class ApProgworkMgr
        Public Enum enumProgMode
            Vector = 0
            Raster = 1
        End Enum
    End Class
    Partial Public Class ApConfigWork
        Public Const rcOK As Integer = 0
        Public Const rcFAILED As Integer = 2
        Public Const cButtonOK As Integer = 1
    End Class
End Namespace
