' Computes a watershed's perimeter as a parameter value and stores it in an ApField, converted to
' the unit named in that field's UNITS setting. Evaluate passes in the given polygon.
' GetGlobalParameter first takes the MFEATURE shape from the supporting data and projects it. Both
' then go through ComputePerimeter. It scales pPoly.Length by the coordinate unit's
' metres-per-unit and a metre-to-target factor. Every call reads its progress manager and message
' text from the supporting-data collection and writes the message text back under "MSG".
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices.ComTypes
Imports Microsoft.Office.Interop
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro
Imports libStreamstatsDB

<ComClass(PerimeterOp.ClassId, PerimeterOp.InterfaceId, PerimeterOp.EventsId)> _
<ProgId("ESRI.PRIREFEN.WSHPTools.PerimeterOp")> _
Public Class PerimeterOp
    Implements IWSHParamOp

#Region "COM GUIDs"
    Public Const ClassId As String = "d79a8db5-3873-4017-acbb-e4bc9f7a195a"
    Public Const InterfaceId As String = "19146e38-2e82-40ea-8aee-9455b76c1c4c"
    Public Const EventsId As String = "f305f232-59e3-4503-9b48-61d2b433a4c2"
#End Region

    ''' <summary>
    ''' Reassigned from the "PROGMGR" entry on each ComputePerimeter call, so it reflects the last
    ''' call made on this instance.
    ''' </summary>
    Private pApProgmgr As ApProgworkMgr   'Progress and message manager



    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Try
            Evaluate = APFunctions.emSucceed
            ' The raster, zonal raster and messages arguments are not used. The polygon is
            ' measured as passed, so the caller must supply it already projected.
            Return ComputePerimeter(pApField, pPolygon, dSupportingData)
        Catch ex As Exception
            Return APFunctions.emFailed
        End Try

    End Function

    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
        Try
            GetGlobalParameter = APFunctions.emSucceed
            Dim pPoly As IPolygon
            Dim pMfeaturePoly As IFeature
            pMfeaturePoly = dSupportingData.GetValue("MFEATURE")

            ' ShapeCopy returns a copy, so the projection below leaves the feature's own geometry
            ' unchanged.
            pPoly = pMfeaturePoly.ShapeCopy
            Dim pProjSR As ISpatialReference2
            pProjSR = dSupportingData.GetValue("LOCALPROJECTION")   'We use only X,Y projection information and reproject in the Region function
            Dim pPolyProj As IPolygon
            pPolyProj = pPoly
            If Not pProjSR Is Nothing Then   'The pPoly is in local projection, it must be projected in local projection before tagging
                ' Without a local projection, the shape is measured in the spatial reference it is
                ' stored in.
                pPolyProj = GeometryHelper.projectGeo(CType(pPoly, IGeometry2), pProjSR, "", "")
            End If
            Dim bGlobal As Boolean
            bGlobal = True
            Return ComputePerimeter(pApField, pPolyProj, dSupportingData, bGlobal)
        Catch ex As Exception
            Return APFunctions.emFailed
        End Try

    End Function


    Private Function ComputePerimeter(ByRef pApField As ApField, ByRef pPoly As IPolygon, ByRef dSupportingData As Object, Optional ByRef bglobal As Boolean = False) As Short
        '*****************************************************************************
        '---purpose
        '   compute the perimeter of the watershed
        '   use the outline of the ws
        'get unit first
        '---parameters
        '   pPoly: Watershed polygon, projected
        '*****************************************************************************
        Dim iAllDataIsGood As Short
        Dim strGP_Message, sRAstErrorMsg2 As String
        Try
            iAllDataIsGood = APFunctions.emSucceed
            ComputePerimeter = APFunctions.emSucceed
            iAllDataIsGood = APFunctions.emSucceed

            pApProgmgr = dSupportingData.GetValue("PROGMGR")   'Get progress message manager
            strGP_Message = dSupportingData.GetValueString("MSG")

            ' The unit comes from the field's additional parameters, split on ";" and "=" (for
            ' example UNITS=KM). An absent key yields "", which skips all conversion.
            Dim unit As String = pApField.GetAdditionalParams("", ";", "=", False).GetValueString("UNITS", "")



            ' Despite its name, "area" is the multiplier applied to the perimeter length. A value
            ' of 1 keeps coordinate units, and -1 marks an unusable coordinate unit.
            Dim area As Double = 1
            If Not (unit = "") Then
                'compute area based on the units
                area = -1
                Dim pSpatialRef As ISpatialReference
                pSpatialRef = pPoly.SpatialReference

                area = -1.0

                Dim pUnitConvertor As UnitConvertor
                ' A polygon with no spatial reference leaves the factor at -1, so it ends up in
                ' the failure branch below.
                If Not pSpatialRef Is Nothing Then

                    'compute the area
                    pUnitConvertor = New UnitConvertor
                    Dim bX As Boolean
                    bX = True

                    ' Select Case on True runs the first Case whose condition is True. This
                    ' dispatches on the kind of coordinate system.
                    Select Case bX
                        Case TypeOf pSpatialRef Is IProjectedCoordinateSystem Or TypeOf pSpatialRef Is IProjectedCoordinateSystem2 Or TypeOf pSpatialRef Is IProjectedCoordinateSystem3
                            Dim pProjectedSpatialRef As IProjectedCoordinateSystem
                            pProjectedSpatialRef = pSpatialRef
                            Dim coordinateUnit As ILinearUnit
                            coordinateUnit = pProjectedSpatialRef.CoordinateUnit
                            If Not coordinateUnit Is Nothing Then
                                ' For a projected system in feet, MetersPerUnit is 0.3048. A
                                ' 10,000-unit perimeter with UNITS=M therefore becomes 3,048.
                                area = coordinateUnit.MetersPerUnit
                            End If

                        ' Geographic coordinates are in angles, so their lengths cannot be scaled
                        ' to a linear unit here.
                        Case TypeOf pSpatialRef Is IGeographicCoordinateSystem Or TypeOf pSpatialRef Is IGeographicCoordinateSystem2
                            Dim pGeodeticSpatialRef As IGeographicCoordinateSystem
                            pGeodeticSpatialRef = pSpatialRef
                            Dim pAngularUnit As IAngularUnit
                            pAngularUnit = pGeodeticSpatialRef.CoordinateUnit
                            If Not pAngularUnit Is Nothing Then
                                ' An angular unit has no metres-per-unit factor, so the unit is
                                ' treated as not set.
                                area = -1
                            End If

                        Case TypeOf pSpatialRef Is IUnknownCoordinateSystem   'Unknown
                            area = -1
                    End Select

                End If
                ' This also catches a projected system whose CoordinateUnit is Nothing. Exit
                ' Function inside the Try still runs the Finally block, so the appended message
                ' reaches "MSG".
                If area = -1 Then  'Failed
                    If strGP_Message = "" Then
                        strGP_Message = "XY coordinate unit for the line layer is not set."
                    Else
                        strGP_Message = strGP_Message & vbCrLf & "XY coordinate unit for the line layer is not set."
                    End If
                    ComputePerimeter = APFunctions.emFailed
                    Exit Function
                End If
                ' Trim and UCase make the match case- and padding-insensitive, so " km" selects
                ' KM. Each branch multiplies the metres-per-unit factor by a metre-to-target
                ' factor from UnitConvertor.
                Select Case Trim(UCase(unit))

                    Case "KM"
                        area = area * pUnitConvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.KM)
                    Case "M"
                        area = area
                    Case "MI"
                        area = area * pUnitConvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.Mile)
                    Case "FT"
                        area = area * pUnitConvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.Foot)
                    ' An unknown unit appends a message, stores the unconverted length and exits
                    ' with emSucceed.
                    Case Else
                        area = 1.0
                        If strGP_Message = "" Then
                            strGP_Message = "Conversion to unit """ & unit & """ is not handled by the program.  No unit conversion was performed for the parameter " & pApField.TagName & "."
                        Else
                            strGP_Message = strGP_Message + vbCrLf + "Conversion to unit """ & unit & """ is not handled by the program.  No unit conversion was performed for the parameter " & pApField.TagName & "."
                        End If
                End Select
                pUnitConvertor = Nothing
            End If
            'ok now get area
            If Not pPoly.IsEmpty Then
                ' An empty polygon leaves pApField.Value untouched, yet the call still reports
                ' emSucceed.
                pApField.Value = pPoly.Length * area
            End If
            ComputePerimeter = APFunctions.emSucceed
        Catch ex As Exception
            ComputePerimeter = APFunctions.emFailed
            Dim strTmp As String
            ' Only the first message in the text names the global or local watershed. Appended
            ' messages leave it out.
            If bglobal Then
                strTmp = "global"
            Else
                strTmp = "local"
            End If
            If iAllDataIsGood = APFunctions.emSucceed Then
                If strGP_Message = "" Then
                    strGP_Message = "Error when computing parameter " & pApField.TagName & " for the " & strTmp & " watershed: " & ex.Message & "."
                Else
                    strGP_Message = strGP_Message & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & "."
                End If
            Else

                If strGP_Message = "" Then
                    strGP_Message = "Error when computing parameter " & pApField.TagName & " for the " & strTmp & " watershed: " & sRAstErrorMsg2 & "."
                Else
                    strGP_Message = strGP_Message & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & sRAstErrorMsg2 & "."
                End If
            End If
        Finally

            ' Runs on success, failure and early exit alike. Messages therefore accumulate across
            ' parameters in the same collection.
            dSupportingData.SetValue(strGP_Message, "MSG")

        End Try

    End Function

End Class
