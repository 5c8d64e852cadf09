' Finds the latitude of a feature's shape and writes it into a watershed parameter field. Evaluate
' takes the feature from the supporting-data collection and projects a copy of its shape into a
' geographic coordinate system. It then stores the point's Y value in the field as text. The
' field's UNITS additional parameter picks decimal degrees or a space-separated
' degrees-minutes-seconds string, which ConvertDDToDegMinSec builds. Error text goes into the
' collection's MSG entry, which Evaluate writes back after the Try block before returning 0 for
' success or 1 for failure.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

<ComClass(LatPointOp.ClassId, LatPointOp.InterfaceId, LatPointOp.EventsId), ProgId("ESRI.PRIREFEN.WSHPTools.LatPointOp")> _
Public Class LatPointOp
    Implements IWSHParamOp

#Region "COM GUIDs"
    Public Const ClassId As String = "ba5462f5-7003-4859-9296-6084a3f4e93d"
    Public Const InterfaceId As String = "cc766cfb-3d0a-418d-9186-c0b7615d7ccc"
    Public Const EventsId As String = "f5c986ab-3ed2-4c77-8d99-167f8de27ef0"
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' dSupportingData is declared optional but is read with no check, so callers must pass it with
    ''' a PFEATURE entry.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim strMessage As String
        Dim errLine As Short
        Dim errType As Short
        Dim nError As Short
        Dim latPoint As IPoint
        Dim PrjCS As ISpatialReference2
        Dim additionalParams As dCollection
        Dim strUnits As String
        Dim iDeg, iMin, iSec As Short
        Dim bReturnCode As Boolean
        Try
            errLine = 0
            errType = 0
            nError = 0
            ' MSG may already hold text from earlier parameters, so a new error is added to it
            ' rather than replacing it.
            strMessage = CStr(dSupportingData.GetValueString("MSG", ""))
            'get the parameters necessary to compute

            Dim strDescriptionGeoTransformationArea As String = dSupportingData.GetValueString("GeoTransformationArea", "")
            Dim geom As IPoint
            ' ShapeCopy gives a separate geometry, so projecting it leaves the stored feature's
            ' shape as it was.
            geom = CType(dSupportingData.GetValue("PFEATURE"), IFeature).ShapeCopy
            'predefined projection associated with a measured or unprojected coordinate system, specify the factory code 4269 for the GCS NAD 1983 geographic coordinate system. 
            PrjCS = CType(New SpatialReferenceEnvironmentClass(), ISpatialReferenceFactory2).CreateGeographicCoordinateSystem(4269)
            latPoint = GeometryHelper.projectGeo(CType(geom, IGeometry2), PrjCS, strDescriptionGeoTransformationArea, "")

            'get additional params, like units
            additionalParams = pApField.GetAdditionalParams("", ";", "=", False)
            ' Trimming and uppercasing let values such as " dd " match; an empty or unknown value
            ' falls through to decimal degrees.
            strUnits = Trim(UCase(additionalParams.GetValueString("UNITS", "")))
            If strUnits = "DD" Or strUnits = "DECIMAL DEGREES" Then
                pApField.Value = CStr(latPoint.Y)
            ElseIf strUnits = "DDMMSS" Then
                ' The return code is not checked; if the conversion fails, all three parts are
                ' zero and the field becomes "0 0 0".
                bReturnCode = ConvertDDToDegMinSec(latPoint.Y, iDeg, iMin, iSec)
                pApField.Value = CStr(iDeg) & " " & CStr(iMin) & " " & CStr(iSec)
            Else
                pApField.Value = CStr(latPoint.Y)
            End If
        Catch ex As Exception
            If nError = 0 Then
                ' The first error stands alone, and each later error is joined to the existing
                ' text with a CRLF.
                If strMessage = "" Then
                    strMessage = ("Error when computing parameter " & pApField.TagName & _
                       " for the local watershed: " & ex.Message & _
                       " line= " & CStr(errLine) & ".")
                Else
                    strMessage = (strMessage & vbCrLf & "Error when computing parameter " & _
                       pApField.TagName & ": " & ex.Message & _
                       " line= " & CStr(errLine) & ".")
                End If
            End If
            ' A non-zero result marks failure, but the message is still saved at the SetValue
            ' below.
            errType = 1
        End Try
        dSupportingData.SetValue(strMessage, "MSG")
        Return errType
    End Function

    ''' <summary>
    ''' The body is empty, so the function returns 0, the default for Short.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
    End Function

    Private Function ConvertDDToDegMinSec(ByRef dDecDeg As Double, ByRef iDeg As Short, ByRef iMin As Short, ByRef iSec As Short) As Boolean
        ConvertDDToDegMinSec = True
        Try
            ' The sign is removed so Int truncates the magnitude, then restored on the degrees
            ' only (below one degree, on the first non-zero part). For example, 42.25 gives 42, 15, 0. Seconds are truncated, not rounded.
            Dim iSign As Short = System.Math.Sign(dDecDeg)
            dDecDeg = System.Math.Abs(dDecDeg)
            iDeg = Int(dDecDeg)
            iMin = Int((dDecDeg - iDeg) * 60)
            ' Dividing by 60 is floating-point, so the seconds come from what is left after whole
            ' degrees and minutes. For example, 42.2505 gives 15 minutes and 1.8 seconds, which
            ' truncates to 1.
            iSec = Int((dDecDeg - iDeg - iMin / 60) * 3600)
            ' For -0.5, the degrees are 0 and the minutes are 30, so the sign goes onto the
            ' minutes and the result is "0 -30 0".
            If iDeg <> 0 Then
                iDeg = iDeg * iSign
            ElseIf iMin <> 0 Then
                iMin = iMin * iSign
            Else
                iSec = iSec * iSign
            End If
        Catch ex As Exception
            ' On any exception, all parts are zeroed and False is returned.
            iDeg = 0 : iMin = 0 : iSec = 0
            ConvertDDToDegMinSec = False
        End Try
    End Function

End Class
