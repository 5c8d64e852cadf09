' Moves a point onto a nearby raster cell that holds a value by probing the grid around it. Each
' routine builds candidate points offset by whole multiples of cellSize from snapPoint. It asks
' the raster layer, through IIdentify, for the cell under each candidate and keeps those whose map
' tip is numeric. When more than one qualifies, the one with the smallest squared distance to
' curvePoint is written back through the ByRef snapPoint; CheckClosestCells only counts qualifying
' cells and moves nothing. Any runtime error jumps to the handler and returns False, possibly
' after snapPoint was already changed.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfigWSHP
    Inherits ApConfig
	''' <summary>
	''' Probes only the eight cells around snapPoint, never its own cell. True means no error
	''' occurred, not that a cell was found; with no qualifying neighbour, snapPoint is left where
	''' it was.
	''' </summary>
	Public Shared Function SnapToClosestCellWithinPoly(ByRef snapPoint As IPoint, ByVal curvePoint As IPoint, ByVal geoDEMCutLayer As IRasterLayer, ByVal cellSize As Double) As Boolean
		On Error GoTo ErrHandler

		Dim cellHitPoints As IPointCollection = New Multipoint
		Dim cellNonNoDataPoints As IPointCollection = New Multipoint

		Dim minSqrDist As Double

		Dim xLoc As Double
		Dim yLoc As Double
		Dim newGridPoint As IPoint

		xLoc = snapPoint.X
		yLoc = snapPoint.Y

		' With snapPoint (100, 200) and cellSize 10, the eight candidates are (100,210),
		' (100,190), (90,200), (90,190), (90,210), (110,200), (110,190), (110,210), in that order.
		newGridPoint = New Point
		newGridPoint.X = xLoc
		newGridPoint.Y = yLoc + cellSize
		cellHitPoints.AddPoint(newGridPoint)

		newGridPoint = New Point
		newGridPoint.X = xLoc
		newGridPoint.Y = yLoc - cellSize
		cellHitPoints.AddPoint(newGridPoint)

		newGridPoint = New Point
		newGridPoint.X = xLoc - cellSize
		newGridPoint.Y = yLoc
		cellHitPoints.AddPoint(newGridPoint)

		newGridPoint = New Point
		newGridPoint.X = xLoc - cellSize
		newGridPoint.Y = yLoc - cellSize
		cellHitPoints.AddPoint(newGridPoint)

		newGridPoint = New Point
		newGridPoint.X = xLoc - cellSize
		newGridPoint.Y = yLoc + cellSize
		cellHitPoints.AddPoint(newGridPoint)

		newGridPoint = New Point
		newGridPoint.X = xLoc + cellSize
		newGridPoint.Y = yLoc
		cellHitPoints.AddPoint(newGridPoint)

		newGridPoint = New Point
		newGridPoint.X = xLoc + cellSize
		newGridPoint.Y = yLoc - cellSize
		cellHitPoints.AddPoint(newGridPoint)

		newGridPoint = New Point
		newGridPoint.X = xLoc + cellSize
		newGridPoint.Y = yLoc + cellSize
		cellHitPoints.AddPoint(newGridPoint)

		Dim iii As Integer = 0
		Dim idnt As IIdentify = DirectCast(geoDEMCutLayer, IIdentify)
		While iii <> cellHitPoints.PointCount
			Dim curQueryPoint As IPoint = cellHitPoints.Point(iii)
			Dim idntArray As IArray = idnt.Identify(curQueryPoint)
			If Not idntArray Is Nothing Then
				' Only the first identify result is read; a map tip that is not numeric counts as
				' a cell without a value, and the point is skipped.
				If IsNumeric(DirectCast(idntArray.Element(0), IRasterIdentifyObj).MapTip) Then
					cellNonNoDataPoints.AddPoint(curQueryPoint)
					' Each hit overwrites snapPoint, so with exactly one hit it stays on that
					' cell, because the distance pass below runs only for two or more hits.
					snapPoint = curQueryPoint
				End If
			End If
			iii += 1
		End While

		Dim sqrDist As Double
		sqrDist = 0
		If cellNonNoDataPoints.PointCount > 1 Then
			iii = 0
			While iii <> cellNonNoDataPoints.PointCount
				Dim curQueryPoint1 As IPoint = cellNonNoDataPoints.Point(iii)
				' Squared distance is enough for ranking, so no square root is taken; the strict
				' comparison keeps the earliest candidate in list order on ties.
				sqrDist = (curvePoint.X - curQueryPoint1.X) * (curvePoint.X - curQueryPoint1.X) + (curvePoint.Y - curQueryPoint1.Y) * (curvePoint.Y - curQueryPoint1.Y)
				' The first candidate is the closest so far.
				If iii = 0 Then
					minSqrDist = sqrDist
					snapPoint = curQueryPoint1
				ElseIf sqrDist < minSqrDist Then
					minSqrDist = sqrDist
					snapPoint = curQueryPoint1
				End If
				iii += 1
			End While
		End If
		Return True
' Reached only through On Error; earlier assignments to snapPoint are not undone.
ErrHandler:
		Return False
	End Function

	''' <summary>
	''' Searches growing squares of cells, up to 9 cells out, and stops at the first round that
	''' finds any cell with a numeric map tip. The centre cell is included, so a start already on
	''' such a cell is kept unless a neighbour lies closer to curvePoint.
	''' </summary>
	Public Shared Function SnapToClosestCellWithinPoly1(ByRef snapPoint As IPoint, ByVal curvePoint As IPoint, ByVal geoDEMCutLayer As IRasterLayer, ByVal cellSize As Double) As Boolean
		On Error GoTo ErrHandler

		Dim i, j As Short
		Dim cellHitPoints As IPointCollection = New Multipoint
		Dim cellNonNoDataPoints As IPointCollection = New Multipoint

		Dim minSqrDist As Double

		Dim xLoc As Double
		Dim yLoc As Double
		Dim newGridPoint As IPoint

		xLoc = snapPoint.X
		yLoc = snapPoint.Y

		For k As Integer = 1 To 9
			' Only the hit list is reset each round; cellHitPoints keeps the points of earlier
			' rounds, so round 2 identifies 9 + 25 = 34 points.
			cellNonNoDataPoints = New Multipoint

			' Short counters are wide enough, since k never exceeds 9.
			For i = -k To k
				For j = -k To k

					newGridPoint = New Point
					newGridPoint.X = xLoc + i * cellSize
					newGridPoint.Y = yLoc + j * cellSize
					cellHitPoints.AddPoint(newGridPoint)
				Next
			Next


			Dim iii As Integer = 0
			Dim idnt As IIdentify = DirectCast(geoDEMCutLayer, IIdentify)
			While iii <> cellHitPoints.PointCount
				Dim curQueryPoint As IPoint = cellHitPoints.Point(iii)
				Dim idntArray As IArray = idnt.Identify(curQueryPoint)
				If Not idntArray Is Nothing Then
					If IsNumeric(DirectCast(idntArray.Element(0), IRasterIdentifyObj).MapTip) Then
						cellNonNoDataPoints.AddPoint(curQueryPoint)
						snapPoint = curQueryPoint
					End If
				End If
				iii += 1
			End While

			Dim sqrDist As Double
			sqrDist = 0
			If cellNonNoDataPoints.PointCount > 1 Then
				iii = 0
				While iii <> cellNonNoDataPoints.PointCount
					Dim curQueryPoint1 As IPoint = cellNonNoDataPoints.Point(iii)
					sqrDist = (curvePoint.X - curQueryPoint1.X) * (curvePoint.X - curQueryPoint1.X) + (curvePoint.Y - curQueryPoint1.Y) * (curvePoint.Y - curQueryPoint1.Y)
					If iii = 0 Then
						minSqrDist = sqrDist
						snapPoint = curQueryPoint1
					ElseIf sqrDist < minSqrDist Then
						minSqrDist = sqrDist
						snapPoint = curQueryPoint1
					End If
					iii += 1
				End While
			End If
			' If all nine rounds find nothing, snapPoint keeps its input position and True is
			' still returned.
			If cellNonNoDataPoints.PointCount > 0 Then
				Exit For
			End If
		Next

		Return True
ErrHandler:
		Return False
	End Function

	''' <summary>
	''' Reports on the 3 by 3 square around snapPoint, centre included. It returns False for exactly
	''' one qualifying cell or on error, and True for zero or for two or more; snapPoint is not
	''' changed.
	''' </summary>
	Public Shared Function CheckClosestCells(ByRef snapPoint As IPoint, ByVal curvePoint As IPoint, ByVal geoDEMCutLayer As IRasterLayer, ByVal cellSize As Double) As Boolean
		On Error GoTo ErrHandler

		Dim i, j As Short
		Dim cellHitPoints As IPointCollection = New Multipoint
		Dim cellNonNoDataPoints As IPointCollection = New Multipoint


		Dim xLoc As Double
		Dim yLoc As Double
		Dim newGridPoint As IPoint

		xLoc = snapPoint.X
		yLoc = snapPoint.Y

		' Fixed at one ring, so nine points are probed.
		Dim k As Integer = 1

		cellNonNoDataPoints = New Multipoint

		For i = -k To k
			For j = -k To k

				newGridPoint = New Point
				newGridPoint.X = xLoc + i * cellSize
				newGridPoint.Y = yLoc + j * cellSize
				cellHitPoints.AddPoint(newGridPoint)
			Next
		Next


		Dim iii As Integer = 0
		Dim idnt As IIdentify = DirectCast(geoDEMCutLayer, IIdentify)
		While iii <> cellHitPoints.PointCount
			Dim curQueryPoint As IPoint = cellHitPoints.Point(iii)
			Dim idntArray As IArray = idnt.Identify(curQueryPoint)
			If Not idntArray Is Nothing Then
				If IsNumeric(DirectCast(idntArray.Element(0), IRasterIdentifyObj).MapTip) Then
					cellNonNoDataPoints.AddPoint(curQueryPoint)
				End If
			End If
			iii += 1
		End While

		' Only a count of exactly one yields False here; an empty result falls through to True.
		If cellNonNoDataPoints.PointCount = 1 Then
			Return False
		End If

		Return True
ErrHandler:
		Return False
	End Function

	''' <summary>
	''' Same ring search as SnapToClosestCellWithinPoly1, but it skips the cell under snapPoint
	''' itself. Any hit therefore puts snapPoint on a point offset from the start by at least one
	''' cellSize.
	''' </summary>
	Public Shared Function SnapToClosestOtherCellWithinPoly1(ByRef snapPoint As IPoint, ByVal curvePoint As IPoint, ByVal geoDEMCutLayer As IRasterLayer, ByVal cellSize As Double) As Boolean
		On Error GoTo ErrHandler

		Dim i, j As Short
		Dim cellHitPoints As IPointCollection = New Multipoint
		Dim cellNonNoDataPoints As IPointCollection = New Multipoint

		Dim minSqrDist As Double

		Dim xLoc As Double
		Dim yLoc As Double
		Dim newGridPoint As IPoint

		xLoc = snapPoint.X
		yLoc = snapPoint.Y


		' Round k adds (2k+1)^2 - 1 points, for example 8 for k = 1 and 24 for k = 2.
		For k As Integer = 1 To 9

			cellNonNoDataPoints = New Multipoint

			For i = -k To k
				For j = -k To k

					' Keeps every cell of the square but the one under snapPoint itself.
					If i <> 0 Or j <> 0 Then
						newGridPoint = New Point
						newGridPoint.X = xLoc + i * cellSize
						newGridPoint.Y = yLoc + j * cellSize
						cellHitPoints.AddPoint(newGridPoint)
					End If
				Next
			Next


			Dim iii As Integer = 0
			Dim idnt As IIdentify = DirectCast(geoDEMCutLayer, IIdentify)
			While iii <> cellHitPoints.PointCount
				Dim curQueryPoint As IPoint = cellHitPoints.Point(iii)
				Dim idntArray As IArray = idnt.Identify(curQueryPoint)
				If Not idntArray Is Nothing Then
					If IsNumeric(DirectCast(idntArray.Element(0), IRasterIdentifyObj).MapTip) Then
						cellNonNoDataPoints.AddPoint(curQueryPoint)
						snapPoint = curQueryPoint
					End If
				End If
				iii += 1
			End While

			Dim sqrDist As Double
			sqrDist = 0
			If cellNonNoDataPoints.PointCount > 1 Then
				iii = 0
				While iii <> cellNonNoDataPoints.PointCount
					Dim curQueryPoint1 As IPoint = cellNonNoDataPoints.Point(iii)
					sqrDist = (curvePoint.X - curQueryPoint1.X) * (curvePoint.X - curQueryPoint1.X) + (curvePoint.Y - curQueryPoint1.Y) * (curvePoint.Y - curQueryPoint1.Y)
					If iii = 0 Then
						minSqrDist = sqrDist
						snapPoint = curQueryPoint1
					ElseIf sqrDist < minSqrDist Then
						minSqrDist = sqrDist
						snapPoint = curQueryPoint1
					End If
					iii += 1
				End While
			End If
			' Stopping at the first round with a hit keeps the chosen cell as near to the start as
			' the rings allow; with no hit in nine rounds, snapPoint is unchanged.
			If cellNonNoDataPoints.PointCount > 0 Then
				Exit For
			End If
		Next

		Return True
ErrHandler:
		Return False
	End Function

End Class
