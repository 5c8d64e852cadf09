''' <summary>
''' Gives factors for converting meters to inches, feet, miles, millimeters, centimeters and
''' kilometers, and scales a miles-per-degree constant by latitude.
''' </summary>
<System.Runtime.InteropServices.ProgId("UnitConvertor_NET.UnitConvertor")> Public Class UnitConvertor
    Private Const FeetPerMeter As Single = 3.281
    Private Const DEGatEQUATOR As Double = 69.1855
    Enum OtherUnit
        Inch
        Foot
        Mile
        MM
        CM
        KM
    End Enum
    Private PI As Double
    Public Overloads Function Meter2OtherUnit(ByRef nOtherUnit As OtherUnit) As Double
        Select Case nOtherUnit
            Case OtherUnit.Inch
                ' The foot-based factors derive from 3.281: inch gives 39.372 and mile about
                ' 0.000621.
                Meter2OtherUnit = FeetPerMeter * 12
            Case OtherUnit.Foot
                Meter2OtherUnit = FeetPerMeter
            Case OtherUnit.Mile
                Meter2OtherUnit = FeetPerMeter / 5280
            Case OtherUnit.KM
                Meter2OtherUnit = 1 / 1000
            Case OtherUnit.MM
                Meter2OtherUnit = 1000
            Case OtherUnit.CM
                Meter2OtherUnit = 100
        End Select
    End Function
    Public Function MilesPerDegree(ByVal Lat As Double) As Double
        ' Latitude in degrees is converted to radians; at 60 degrees the cosine is 0.5, giving
        ' 34.59275.
        MilesPerDegree = DEGatEQUATOR * Math.Cos(Lat / 180 * Math.PI)
    End Function

    Private Sub Class_Initialize_Renamed()
        PI = 4 * Math.Atan(1)
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

End Class
