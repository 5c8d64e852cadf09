Imports ESRI.PRIREFEN.ApHydro

' Decimal degrees split into the degrees, minutes and seconds that the reports print beside a latitude or longitude.
Public Class DegreesMinutesSecondsTests

    <Fact>
    Public Sub ACoordinateBelowOneDegree_KeepsItsSign()
        Dim dd As Double = -0.5
        Dim d, m, s As Integer
        Assert.True(ApHydroConfig.ConvertDecimalDegreesToDegMinSec(dd, d, m, s))
        Assert.Equal({0, -30, 0}, {d, m, s})
    End Sub

    <Fact>
    Public Sub SecondsRoundingToSixty_CarryIntoTheMinutesAndDegrees()
        Dim dd As Double = 12.99999
        Dim d, m, s As Integer
        Assert.True(ApHydroConfig.ConvertDecimalDegreesToDegMinSec(dd, d, m, s))
        Assert.Equal({13, 0, 0}, {d, m, s})
    End Sub

End Class
