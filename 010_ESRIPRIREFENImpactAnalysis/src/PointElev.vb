''' <summary>
''' Holds one point with plan coordinates X and Y, an in-stream station S, an elevation Z in feet,
''' and an IsUserPoint flag that starts False. The Serializable attribute lets .NET serialization
''' copy or persist all five private fields together.
''' </summary>
<Serializable()> Public Class PointElev
    Private mX As Double
    Private mY As Double
    Private mS As Double ' //In stream station
    Private mZ As Double  ' // in feet
    Private bUserPoint As Boolean = False

    Property X() As Double
        Get
            Return mX
        End Get
        Set(ByVal Value As Double)
            mX = Value
        End Set
    End Property

    Property Y() As Double
        Get
            Return mY
        End Get
        Set(ByVal Value As Double)
            mY = Value
        End Set
    End Property

    Property Z() As Double
        Get
            Return mZ
        End Get
        Set(ByVal Value As Double)
            mZ = Value
        End Set
    End Property

    Property S() As Double
        Get
            Return mS
        End Get
        Set(ByVal Value As Double)
            mS = Value
        End Set
    End Property
    Property IsUserPoint() As Boolean
        Get
            Return bUserPoint
        End Get
        Set(ByVal value As Boolean)
            bUserPoint = value
        End Set
    End Property
End Class
