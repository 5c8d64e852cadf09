' ApConfigBasic as this part calls it: 028's ESRI.PRIREFEN.ApFramework.ApConfigBasic (inherited,
' so its shared members and nested types are the same) with the keys of the result collection
' that ApProgworkMgr.GetApLayersByCollection returns (the layers under "0", an ApError under "1").
Public Class ApConfigBasic
    Inherits ESRI.PRIREFEN.ApFramework.ApConfigBasic

    Public Enum ApResultID
        ap_layers = 0
        ap_error = 1
    End Enum
End Class
