' Tests of part 005's jobs (to be written).
Public Class ArcHydroToolsTests
End Class
