''' <summary>
''' Maps the eight D8 flow-direction codes, powers of two running clockwise from E=1 to NE=128, to
''' x/y offsets one cell away and to their two neighbouring directions. The constructor sets
''' Cellsize, whose setter rebuilds the offset table, so D8Points is filled from construction
''' onward. GetAdjDir is shared and needs neither an instance nor a cell size.
''' </summary>
Public Class Dir8Op
    Private dCellsize As Double
    Enum D8Values
        E = 1
        SE = 2
        S = 4
        SW = 8
        W = 16
        NW = 32
        N = 64
        NE = 128
    End Enum
    Structure D8Point
        Dim x As Double
        Dim y As Double
    End Structure
    ''' <summary>
    ''' Keyed by D8 code, each value is the offset in map units to that neighbour, with x growing
    ''' east and y growing north; setting Cellsize replaces the whole dictionary.
    ''' </summary>
    Private dD8Points As Dictionary(Of Integer, D8Point)

    Public Sub New(ByVal cellSize As Double)
        Me.Cellsize = cellSize
    End Sub
    ''' <summary>
    ''' The text is stored as a Double, so it must convert to a number; with a cell size of 10, SE
    ''' maps to (10, -10) and NW to (-10, 10).
    ''' </summary>
    Public Property Cellsize As String
        Get
            Return dCellsize
        End Get
        Set(value As String)
            dCellsize = value
            dD8Points = New Dictionary(Of Integer, D8Point)
            Dim p8 As New D8Point
            p8.x = dCellsize
            p8.y = 0
            dD8Points.Add(D8Values.E, p8)
            p8 = New D8Point
            p8.x = dCellsize
            p8.y = -1 * dCellsize
            dD8Points.Add(D8Values.SE, p8)
            p8 = New D8Point
            p8.x = 0
            p8.y = -1 * dCellsize
            dD8Points.Add(D8Values.S, p8)
            p8 = New D8Point
            p8.x = -1 * dCellsize
            p8.y = -1 * dCellsize
            dD8Points.Add(D8Values.SW, p8)

            p8 = New D8Point
            p8.x = -1 * dCellsize
            p8.y = 0
            dD8Points.Add(D8Values.W, p8)
            p8 = New D8Point
            p8.x = -1 * dCellsize
            p8.y = dCellsize
            dD8Points.Add(D8Values.NW, p8)
            p8 = New D8Point
            p8.x = 0
            p8.y = dCellsize
            dD8Points.Add(D8Values.N, p8)
            p8 = New D8Point
            p8.x = dCellsize
            p8.y = dCellsize
            dD8Points.Add(D8Values.NE, p8)
        End Set
    End Property
    Public ReadOnly Property D8Points As Dictionary(Of Integer, D8Point)
        Get
            Return dD8Points
        End Get
    End Property
    ''' <summary>
    ''' Left is the counterclockwise neighbour and right the clockwise one, as seen facing inDir:
    ''' for S (4), left is SE (2) and right is SW (8).
    ''' </summary>
    Public Shared Function GetAdjDir(ByVal inDir As Integer, ByRef outDirLeft As Integer, ByRef outDirRight As Integer) As Boolean
        GetAdjDir = True
        Try
            ' A code outside the eight, such as 0 or 3, matches no case, leaves both outputs
            ' unchanged and still returns True.
            Select Case inDir
                Case D8Values.E
                    outDirLeft = D8Values.NE
                    outDirRight = D8Values.SE
                Case D8Values.SE
                    outDirLeft = D8Values.E
                    outDirRight = D8Values.S
                Case D8Values.S
                    outDirLeft = D8Values.SE
                    outDirRight = D8Values.SW
                Case D8Values.SW
                    outDirLeft = D8Values.S
                    outDirRight = D8Values.W
                Case D8Values.W
                    outDirLeft = D8Values.SW
                    outDirRight = D8Values.NW
                Case D8Values.NW
                    outDirLeft = D8Values.W
                    outDirRight = D8Values.N
                Case D8Values.N
                    outDirLeft = D8Values.NW
                    outDirRight = D8Values.NE
                Case D8Values.NE
                    outDirLeft = D8Values.N
                    outDirRight = D8Values.E
            End Select
        Catch ex As Exception
            Return False
        End Try
      

    End Function

End Class
