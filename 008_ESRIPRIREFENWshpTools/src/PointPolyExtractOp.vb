' Sets a field's value for a watershed from the polygon attribute found under the point feature
' linked to that watershed by DrainID. Evaluate reads the local feature, the watershed feature and
' the program manager from the supporting-data collection. It picks the point and polygon layers
' from the field's layers by geometry type and resolves the polygon attribute's index. It then
' finds the point by DrainID and runs an intersects search with that point's shape. Check and
' exception messages are appended to the collection's "MSG" entry, written back in Finally, and
' GetGlobalParameter only returns 0.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports System
Imports System.Data
Imports System.Xml
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' COM identity of the class: the Guid matches ClassId, the ProgId is the name COM clients create
''' it by, and ClassInterfaceType.None exposes it only through implemented interfaces such as
''' IWSHParamOp.
''' </summary>
<Guid("4ad39047-cd40-455d-961d-8f8c1cfc5eda"), _
ClassInterface(ClassInterfaceType.None), _
ProgId("ESRI.PRIREFEN.WSHPTools.PointPolyExtractOp")> _
Public Class PointPolyExtractOp
    Implements IWSHParamOp



#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.

    Public Const ClassId As String = "4ad39047-cd40-455d-961d-8f8c1cfc5eda"
    Public Const InterfaceId As String = "832ce96b-0ff0-410e-b04c-f04ced8603b2"
    Public Const EventsId As String = "32491549-9201-44ea-ac26-01318834010f"

#End Region


    ''' <summary>
    ''' Reassigned from the "PROGMGR" entry on every Evaluate call, so it keeps the manager from the
    ''' most recent call.
    ''' </summary>
    Dim pApProgmgr As ApProgworkMgr


    ''' <summary>
    ''' Returns 0 on success, and 1 when a check fails and jumps to 1000 or an exception is raised
    ''' in the Try. Check failures are reported through the "MSG" entry of dSupportingData.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate

        Dim pFeatureClass As IFeatureClass
        Dim iCount As Integer
        Dim sMSG As String
        Dim iError As Short
        Dim iResultError As Short
        Dim pFeatureCursor As IFeatureCursor
        Dim pQueryFilter As IQueryFilter
        Dim seq As Object
        Dim sValue As String
        Dim plFeature As IFeature
        Dim pPolyFeature As IFeature
        Dim sLayerTagName As String
        Dim pFeature As IFeature
        Dim pSpatialFilter As ISpatialFilter
        Dim pPolygonFeatureCursor As IFeatureCursor
        Dim pPolygonFeatureClass As IFeatureClass
        Dim pPolygonFeatureLayer As IFeatureLayer
        Dim iFieldIndex As Integer
        Dim sFieldName As String
        Dim pPolyApField As ApField
        Dim pPolyApLayer As ApLayer
        Dim pPolyApLayers As ApLayers
        Dim pResultPoint As IPoint
        Dim pfFeature As IFeature
        Dim sFormula As String
        Dim otempValue As Double
        Dim pfApField As ApField
        Dim featureLayer As IFeatureLayer


        Try
            sValue = ""
            ' iError marks how far the method got, and the Catch reports it as "line=". An
            ' exception raised after iError = 6 is reported as "line= 6".
            iError = 0
            pPolyApLayers = pApField.ApLayers

            iError = 1
            iCount = 0
            iResultError = 0
            ' Starting from the existing MSG text makes this call append to earlier messages
            ' rather than replace them.
            sMSG = CType(dSupportingData.GetValueString("MSG", ""), String)

            'Get the local feature
            pPolyFeature = dSupportingData.GetValue("LOCALFEATURE")
            ' LOCALFEATURE supplies the HYDROID for the first point lookup, and MFEATURE is the
            ' watershed used for the fallback lookup.
            plFeature = dSupportingData.GetValue("MFEATURE")

            iError = 2
            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            seq = pApProgmgr.pUtils

            iError = 3

            ' Accepts exactly two layers, or three when one is tagged RelatedParams. Three layers
            ' without RelatedParams, or four layers of any kind, fail here.
            If pApField.ApLayers.Count <> 2 Then

                If pApField.ApLayers.Count = 3 And Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then
                Else
                    iResultError = 1
                    sMSG = sMSG & vbNewLine & "2 input layers are needed to extract the polygon value under a point."
                    GoTo 1000
                End If

            End If

            Dim sTagname_poly As String = ""
            Dim sTagname_point As String = ""
            ' If two layers share a geometry type, the last one visited wins. Two polygon layers
            ' leave sTagname_point empty, and that is caught below.
            For Each pPolyApLayer In pApField.ApLayers.Values

                sLayerTagname = pPolyApLayer.TagName

                If Trim(UCase(sLayerTagname)) = Trim(UCase("RelatedParams")) Then
                    ' Jumping to label 500 just before Next skips to the next layer.
                    GoTo 500
                End If
                If pPolyApLayer.LayerType <> ApLayer.ApLayerType.FeatureLayer Then GoTo 500
                If pPolyApLayer.ShapeType = esriGeometryType.esriGeometryPolygon Then
                    sTagname_poly = sLayerTagname

                End If

                If pPolyApLayer.ShapeType = esriGeometryType.esriGeometryPoint Then
                    sTagname_point = sLayerTagname

                End If
500:
            Next
            If sTagname_poly = "" Or sTagname_point = "" Then
                iResultError = 1
                sMSG = sMSG & vbNewLine & "2 input layers are needed to extract the value of a polygon under a point."
                GoTo 1000

            End If

            pPolyApLayer = pPolyApLayers.GetApLayerByTagName(sTagname_point)

            If pPolyApLayer Is Nothing Then
                iResultError = 1
                sMSG = sMSG & vbNewLine & "Point extraction cannot be performed. Input Point Layer is not defined in the XML."
                GoTo 1000
            End If
            featureLayer = pPolyApLayer.pLayer
            If featureLayer Is Nothing Then
                iResultError = 1
                sMSG = sMSG & vbNewLine & "Point extraction cannot be performed. Input Point Layer " & pPolyApLayer.Name & " not found."
                GoTo 1000
            End If
            pFeatureClass = featureLayer.FeatureClass
            ' Refreshes the layer's field indexes against the point feature class before its
            ' fields are looked up.
            pPolyApLayer.Fields.UpdateFieldsIndex(pFeatureClass)

            pfApField = pPolyApLayer.Fields.GetApFieldByTagName("DRAINID")

            pPolyApLayer = pPolyApLayers.GetApLayerByTagName(sTagname_poly)
            If pPolyApLayer Is Nothing Then
                iResultError = 1
                sMSG = sMSG & vbNewLine & "Point extraction cannot be performed. Underlying polygon feature class is not defined in the XML."
                GoTo 1000
            End If

            pPolygonFeatureLayer = pPolyApLayer.pLayer
            iError = 5
            If pPolygonFeatureLayer Is Nothing Then
                iResultError = 1
                sMSG = sMSG & vbNewLine & "Point extraction cannot be performed. Underlying polygon feature class " & pPolyApLayer.Name & " is nothing."
                GoTo 1000
            End If
            pPolygonFeatureClass = pPolygonFeatureLayer.FeatureClass

            iFieldIndex = -1
            ' The polygon field index is resolved only when exactly one field is configured,
            ' matching the field name first and then its alias. Otherwise iFieldIndex stays -1,
            ' and the check before the spatial search fails.
            If pPolyApLayer.Fields.FieldCount = 1 Then
                For Each pPolyApField In pPolyApLayer.Fields.Values
                    sFieldName = pPolyApField.Name
                    iFieldIndex = pPolygonFeatureClass.FindField(sFieldName)
                    If iFieldIndex < 0 Then
                        iFieldIndex = pPolygonFeatureClass.FindField(pPolyApField.AliasName)
                    End If
                Next
            End If
            'end the preparations for the spatial selection processing

            Dim findex As Short = pPolyFeature.Class.FindField("HYDROID")
            Dim fValue = pPolyFeature.Value(findex)


            iError = 6

            'build the selection query

            pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
            ' The value is concatenated without quotes, so it compares as a number. A HYDROID of
            ' 1234 gives "DrainID = 1234".
            pQueryFilter.WhereClause = "DrainID = " & fValue & ""

            ' Only the first matching point is used, and the cursor is released right after that
            ' read.
            pFeatureCursor = pFeatureClass.Search(pQueryFilter, False)
            pFeature = pFeatureCursor.NextFeature

            If pFeatureCursor Is Nothing = False Then
                Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If


            ' Fallback lookup using the watershed feature. Its DRAINID is preferred, and HYDROID
            ' is used when the DRAINID field is absent or holds a blank value.
            If pFeature Is Nothing Then
                findex = plFeature.Class.FindField("DRAINID")
                If findex < 0 Then
                    findex = plFeature.Class.FindField("HYDROID")
                Else
                    fValue = plFeature.Value(findex)
                    ' Prefixing with "" turns a DBNull value into an empty string, so a null
                    ' DRAINID counts as blank.
                    If "" & fValue = "" Then
                        findex = plFeature.Class.FindField("HYDROID")
                    End If
                End If

                fValue = plFeature.Value(findex)
                If "" & fValue = "" Then
                    iResultError = 1
                    sMSG = sMSG & vbNewLine & "DrainID and HydroID fieldS are not populated for watershed with OID " & plFeature.OID & "."
                    GoTo 1000
                End If

                pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                pQueryFilter.WhereClause = "DrainID = " & fValue & ""

                pFeatureCursor = pFeatureClass.Search(pQueryFilter, False)
                pFeature = pFeatureCursor.NextFeature

                If pFeatureCursor Is Nothing = False Then
                    Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                End If

            End If

            ' The message names the value from the last lookup tried, which is the watershed's
            ' value if the fallback ran.
            If pFeature Is Nothing Then
                iResultError = 1
                sMSG = sMSG & vbNewLine & "No corresponding " & pFeatureClass.AliasName & " point feature found for watershed " & fValue & "."
                GoTo 1000
            End If


            iError = 7


            ' The EXPRESSION entry applied to numeric results is read from this collection.
            Dim dtemparam As dCollection = pApField.GetAdditionalParams("", ";", "=", False)
            iError = 70

            pResultPoint = New ESRI.ArcGIS.Geometry.Point
            ' ShapeCopy replaces the new Point, so the spatial filter uses a copy of the matched
            ' point's geometry.
            pResultPoint = pFeature.ShapeCopy

            pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            pSpatialFilter.Geometry = pResultPoint

            ' This check comes after the point lookup, so a missing polygon field is reported only
            ' once a point has been found. sFieldName is empty here when the layer did not have
            ' exactly one field.
            If iFieldIndex < 0 Then
                sMSG = sMSG & vbNewLine & "PointPolyExtractOp: " & sFieldName & " does not exist in " & pPolygonFeatureClass.AliasName
                iResultError = 1
                GoTo 1000
            End If
            pSpatialFilter.GeometryField = pPolygonFeatureClass.ShapeFieldName
            ' With intersects, a point on a boundary shared by several polygons takes the first
            ' polygon the cursor returns. If no polygon contains the point, sValue stays "" and
            ' the field is set to an empty string.
            pSpatialFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects

            pPolygonFeatureCursor = pPolygonFeatureClass.Search(pSpatialFilter, False)
            pfFeature = pPolygonFeatureCursor.NextFeature

            If Not pfFeature Is Nothing Then
                sValue = "" & pfFeature.Value(iFieldIndex)
            End If
            ' Resetting iCount to 0 makes the method return success unless a later exception or a
            ' recorded failure changes it.
            iCount = 0

            If pPolygonFeatureCursor Is Nothing = False Then
                Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pPolygonFeatureCursor)
                pPolygonFeatureCursor = Nothing
            End If

            ' A numeric result is shifted by EXPRESSION only when EXPRESSION is itself numeric.
            ' For example, "12.5" with EXPRESSION=2 stores "14.5", while a non-numeric EXPRESSION
            ' is ignored and "12.5" is stored.
            If IsNumeric(sValue) Then
                otempValue = CDbl(sValue)
                If dtemparam.GetValueString("EXPRESSION", "") <> "" Then
                    sFormula = dtemparam.GetValueString("EXPRESSION", "")
                    If IsNumeric(sFormula) Then
                        otempValue = otempValue + CDbl(sFormula)
                    End If
                End If
                pApField.Value = CStr(otempValue)
            Else
                pApField.Value = sValue
            End If

            iError = 13


            ' Leaving the Try with GoTo still runs Finally before execution reaches label 1000.
            GoTo 1000


        Catch ex As Exception

            ' An exception message is added only when no check failure was already recorded, so a
            ' known failure is not buried under a follow-on error.
            If iResultError = 0 Then
                If sMSG = "" Then
                    sMSG = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & iError & "."
                Else
                    sMSG = sMSG & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & iError & "."
                End If
            End If
            iCount = 1


        Finally

            ' Finally runs on every exit, including each GoTo 1000. It writes MSG back and
            ' releases whichever cursors and filters are still held.
            If pFeatureCursor Is Nothing = False Then
                Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            ' The caller reads the accumulated messages from this entry after the call.
            dSupportingData.SetValue(sMSG, "MSG")

            If pFeatureCursor Is Nothing = False Then
                Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If pPolygonFeatureCursor Is Nothing = False Then
                Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pPolygonFeatureCursor)
                pPolygonFeatureCursor = Nothing
            End If

            If pQueryFilter Is Nothing = False Then
                Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If
            If pSpatialFilter Is Nothing = False Then
                Call System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialFilter)
                pSpatialFilter = Nothing
            End If


        End Try

1000:
        ' A recorded check failure forces a return of 1. Otherwise the result is iCount, which is
        ' 0 after the normal path and 1 after an exception.
        If iResultError <> 0 Then iCount = 1
        Evaluate = iCount
    End Function


    ''' <summary>
    ''' Required by IWSHParamOp; this operation computes nothing globally.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter


        ' Always reports success and leaves pApField unchanged.
        Return 0

    End Function

End Class
