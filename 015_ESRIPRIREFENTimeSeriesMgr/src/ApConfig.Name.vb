' Written for the build: the name this part's files import the shared ApConfig class by; the class is ApConfig.vb's,
' which this part compiles in its root namespace (empty here).
Namespace ESRI.PRIREFEN.ApFramework
Public Class ApConfig
    Inherits Global.ApConfig
End Class
End Namespace
