' Computes a latitude parameter for a watershed field by finding a point along a line feature and
' projecting it to NAD 1983 geographic coordinates. Evaluate reads the POINT ratio and UNITS from
' the field's additional parameters, and the line feature, message log and transformation area
' from the supporting collection. It then writes the latitude into the field value as decimal
' degrees, or as degrees, minutes and seconds through ConvertDDToDegMinSec. Errors are appended to
' the MSG entry, which is stored back at the end, and Evaluate returns 0 on success or 1 on
' failure.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Runtime.InteropServices

<ComClass(LatLineOp.ClassId, LatLineOp.InterfaceId, LatLineOp.EventsId), _
ProgId("ESRI.PRIREFEN.WSHPTools.LatLineOp")> Public Class LatLineOp
    Implements IWSHParamOp

#Region "COM GUIDs"
    ''' <summary>
    ''' These fixed GUIDs give the COM class, interface and events identities for the ComClass
    ''' registration.
    ''' </summary>
    Public Const ClassId As String = "87bffe1c-ec69-4d82-9015-9211433cd143"
    Public Const InterfaceId As String = "d9df67f4-41c7-4b7b-9b57-f1bf0d8fa09b"
    Public Const EventsId As String = "20c84838-9da1-4a51-ada8-7f880e59397c"
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim iLine, iError, iGlobalError As Short
        Dim sTemp, sPoint, sUnit As String
        Dim dPoint As Double
        Dim pPointLatLong85, pPointPrjLong As ESRI.ArcGIS.Geometry.IPoint
        Dim pSR As ESRI.ArcGIS.Geometry.ISpatialReference2
        Dim pSRFact As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory2
        Dim pDCParam As dCollection
        Dim sGeoTransformationArea As String
        Dim iDeg, iMin, iSec As Short

        Try
            iLine = 0
            iError = 0
            iGlobalError = 0
            sTemp = CStr(dSupportingData.GetValueString("MSG", ""))
            sGeoTransformationArea = CStr(dSupportingData.GetValueString("GeoTransformationArea", ""))
            pDCParam = pApField.GetAdditionalParams("", ";", "=", False)

            'check whether a point can be obtained
            sPoint = CStr(pDCParam.GetValueString("POINT", "")) 'should be defined as a ratio of the total length from outlet
            ' A missing or non-numeric POINT is not an error; it defaults to 1.
            If IsNumeric(sPoint) Then
                dPoint = CDbl(sPoint)
                'Check
                If (dPoint < 0 _
                    Or dPoint > 1) Then

                    'Report an error
                    iGlobalError = 1
                    sTemp += Chr(13) & Chr(10) & _
                        "POINT is defined as ratio of total " & _
                        "line length from the outlet and should be defined " & _
                        "a value between 0 and 1."
                    ' The jump skips the computation but still saves the message log, and Evaluate
                    ' returns 1 in this case.
                    iError = 1
                    GoTo CleanupAndExit
                End If
            Else
                ' A ratio of 1 selects the curve's end point.
                dPoint = 1
            End If

            Dim pLFeature As ESRI.ArcGIS.Geodatabase.IFeature = DirectCast(dSupportingData.GetValue("LFEATURE"), ESRI.ArcGIS.Geodatabase.IFeature)
            Dim pCurve As ESRI.ArcGIS.Geometry.ICurve = pLFeature.ShapeCopy
            pPointPrjLong = New ESRI.ArcGIS.Geometry.PointClass
            ' With asRatio True, dPoint is a fraction of the curve's length measured from its
            ' start point, so 0.5 gives the midpoint; esriNoExtension keeps the result on the
            ' curve.
            pCurve.QueryPoint(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, dPoint, True, pPointPrjLong)
            pSRFact = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass
            ' The target is the geographic NAD 1983 system, so the projected point's Y is latitude
            ' in degrees.
            pSR = pSRFact.CreateGeographicCoordinateSystem(ESRI.ArcGIS.Geometry.esriSRGeoType.esriSRGeo_NAD1983)

            'Project the point to geographic
            pPointLatLong85 = GeometryHelper.projectGeo(pPointPrjLong, pSR, sGeoTransformationArea, "")

            ' The match ignores case and surrounding spaces; empty or unrecognised units fall
            ' through to decimal degrees.
            sUnit = Trim(UCase(pDCParam.GetValueString("UNITS", "")))
            If sUnit = "DD" Or sUnit = "DECIMAL DEGREES" Then
                pApField.Value = CStr(pPointLatLong85.Y)
            ElseIf sUnit = "DDMMSS" Then
                ' The Boolean result is ignored; if conversion fails, the parts come back as zero
                ' and the value becomes "0 0 0".
                ConvertDDToDegMinSec(pPointLatLong85.Y, iDeg, iMin, iSec)
                pApField.Value = CStr(iDeg) & " " & CStr(iMin) & " " & CStr(iSec)
            Else
                pApField.Value = CStr(pPointLatLong85.Y)
            End If

        Catch ex As Exception
            If iGlobalError = 0 Then
                ' The first error message mentions the local watershed; later ones are appended
                ' after a carriage return and line feed.
                If sTemp = "" Then
                    sTemp = "Error when computing parameter " & _
                        pApField.TagName & " for the local watershed: " & _
                        ex.Message & " line= " & CStr(iLine) & "."
                Else
                    sTemp += Chr(13) & Chr(10) & _
                        "Error when computing parameter " & _
                        pApField.TagName & ": " & ex.Message & " line= " & _
                        CStr(iLine) & "."
                End If
            End If
            iError = 1
        End Try

CleanupAndExit:

        dSupportingData.SetValue(sTemp, "MSG")
        Evaluate = iError
    End Function

    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
        ' Always 0: this operation has no global step and leaves its inputs untouched.
        GetGlobalParameter = 0
    End Function
#Region " Conversion Utility "
    ''' <summary>
    ''' Splits decimal degrees by truncation, not rounding. For example, 45.5042 gives 45 degrees;
    ''' 0.5042 × 60 = 30.252 gives 30 minutes; and (0.5042 − 0.5) × 3600 = 15.12 gives 15 seconds.
    ''' The caller's dDecDeg is replaced by its absolute value.
    ''' </summary>
    Private Function ConvertDDToDegMinSec( _
        ByRef dDecDeg As Double, _
        ByRef iDeg As Short, _
        ByRef iMin As Short, _
        ByRef iSec As Short) As Boolean

        Dim iSign As Short

        ConvertDDToDegMinSec = True

        Try
            iSign = CShort(Math.Sign(dDecDeg))
            dDecDeg = Math.Abs(dDecDeg)
            iDeg = CShort(Int(dDecDeg))
            iMin = CShort(Int((dDecDeg - iDeg) * 60))
            ' iMin / 60 is floating-point division, so the seconds come from the remainder left
            ' after whole minutes.
            iSec = CShort(Int(((dDecDeg - iDeg) - (iMin / 60)) * 3600))
            ' Only degrees carry the sign (below one degree, the first non-zero part does).
            If iDeg <> 0 Then
                iDeg *= iSign
            ElseIf iMin <> 0 Then
                ' For -0.25, degrees are 0, so the sign goes on the minutes, giving 0, -15, 0.
                iMin *= iSign
            Else
                iSec *= iSign
            End If
        Catch ex As Exception
            iDeg = 0 : iMin = 0 : iSec = 0
            ConvertDDToDegMinSec = False
        End Try
    End Function
#End Region
End Class
