' Computes a longitude for one watershed parameter field. Evaluate takes the shape stored under
' "PFEATURE" in the supporting data and projects it to NAD 1983 geographic coordinates through
' GeometryHelper.projectGeo. It then writes the X coordinate into the field, either as decimal
' degrees or as space-separated degrees, minutes and seconds from ConvertDDToDegMinSec. Errors are
' not rethrown: they are appended to the "MSG" entry of the supporting-data collection.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geometry


<ComClass(LonPointOp.ClassId, LonPointOp.InterfaceId, LonPointOp.EventsId), _
 ProgId("ESRI.PRIREFEN.WSHPTools.LonPointOp")> _
Public Class LonPointOp
    Implements IWSHParamOp

#Region "COM GUIDs"
    Public Const ClassId As String = "5808c4b5-86d9-42bd-a201-aa7588df8a73"
    Public Const InterfaceId As String = "e23ad076-cf29-4d44-bb5e-dcd30ea2716f"
    Public Const EventsId As String = "021349c0-5de9-4235-bd82-3caf7724b170"
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Only pApField and dSupportingData are read. dSupportingData must hold an IFeature under
    ''' "PFEATURE", and its "GeoTransformationArea" string is handed to the projection.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim bFlag As Short
        Dim sMSG As String
        Dim iLineReplace As Short
        Dim iDebug As Short
        Dim iDeg As Short, iMin As Short, iSec As Short
        Try
            iLineReplace = 0
            iDebug = 0
            ''set error message
            sMSG = dSupportingData.GetValueString("MSG")

            'The value of the attribute will be computing based on  the value of the pField.ParamName()
            Dim sGeoTransformationArea As String
            sGeoTransformationArea = dSupportingData.GetValueString("GeoTransformationArea")
            Dim pPoint As IPoint
            Dim pSpatialReferenceFactory As ISpatialReferenceFactory2
            Dim pSR As ISpatialReference2

            ' ShapeCopy gives a separate geometry, so the projection below does not act on the
            ' feature's own shape.
            pPoint = DirectCast(dSupportingData.GetValue("PFEATURE"), IFeature).ShapeCopy
            pSpatialReferenceFactory = New SpatialReferenceEnvironmentClass()
            pSR = pSpatialReferenceFactory.CreateGeographicCoordinateSystem(esriSRGeoCSType.esriSRGeoCS_NAD1983)
            pPoint = GeometryHelper.projectGeo(pPoint, pSR, sGeoTransformationArea)

            Dim pAdditionParams As dCollection
            Dim sUnit As String
            pAdditionParams = pApField.GetAdditionalParams()
            ' The trim and upper-casing let "dd " or "Decimal Degrees" match. Any other value,
            ' including an absent key, falls to the last branch and gives decimal degrees.
            sUnit = Trim(UCase(pAdditionParams.GetValueString("UNITS")))
            'If the ShpParamDictionary conatains the key. it will return the corresponing value. otherwise, it will return a
            ' null string
            If sUnit = "DD" Or sUnit = "DECIMAL DEGREES" Then
                pApField.Value = CStr(pPoint.X)
            ElseIf sUnit = "DDMMSS" Then
                Dim bRC As Boolean
                ' If the conversion fails, the three parts come back as zero and the field reads
                ' "0 0 0".
                bRC = ConvertDDToDegMinSec(pPoint.X, iDeg, iMin, iSec)
                pApField.Value = CStr(iDeg) & " " & CStr(iMin) & " " & CStr(iSec)
            Else
                pApField.Value = CStr(pPoint.X)
            End If


        Catch ex As Exception
            ' iDebug stays 0, so a message is always built. The first error starts the text and
            ' later ones go on new lines. The line number always shows as 0.
            If iDebug = 0 Then
                If sMSG = "" Then
                    sMSG = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & CStr(iLineReplace) & "."
                Else
                    sMSG = sMSG & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & CStr(iLineReplace) & "."
                End If
            End If
        Finally
            ' This runs on both success and failure, so earlier messages in "MSG" are kept for
            ' whatever reads the collection next.
            dSupportingData.SetValue(sMSG, "MSG")
        End Try

    End Function

    ''' <summary>
    ''' The body is empty, so this returns 0 and ignores its arguments.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter

    End Function

    ''' <summary>
    ''' Returns False with all three parts zero if any step throws, for example on a Short overflow.
    ''' Note that dDecDeg is passed ByRef and is left holding its absolute value.
    ''' </summary>
    Private Function ConvertDDToDegMinSec(ByRef dDecDeg As Double, ByRef iDeg As Short, ByRef iMin As Short, ByRef iSec As Short) As Boolean
        Dim iSign As Short
        ConvertDDToDegMinSec = True
        Try
            ' Only the degrees keep the sign (below one degree, the first non-zero part); the parts are
            ' truncated, not rounded. For example, -117.25 gives -117, 15, 0.
            iSign = Math.Sign(dDecDeg)
            dDecDeg = Math.Abs(dDecDeg)
            iDeg = CShort(Int(dDecDeg))
            iMin = CShort(Int((dDecDeg - iDeg) * 60))
            ' For 117.2583, the fraction 0.2583 * 60 = 15.498 gives 15 minutes, and (0.2583 -
            ' 0.25) * 3600 = 29.88 truncates to 29 seconds.
            iSec = CShort(Int(((dDecDeg - iDeg) - iMin / 60) * 3600))
            If iDeg <> 0 Then
                iDeg = iDeg * iSign
            ElseIf iMin <> 0 Then
                iMin = iMin * iSign
            Else
                iSec = iSec * iSign
            End If
        Catch ex As Exception
            iDeg = 0
            iMin = 0
            iSec = 0
            ConvertDDToDegMinSec = False
        End Try
    End Function

End Class
