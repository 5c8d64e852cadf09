' Computes a line slope for a watershed: the framework calls Evaluate for the local watershed or
' GetGlobalParameter for the global one, and both pass a feature to ComputeSlope. ComputeSlope
' finds the line whose DrainID equals that feature's HYDROID in the single input feature layer. It
' projects the line when a local projection is supplied and reads Z at two fractional positions
' measured from the outlet. It stores the elevation drop divided by the distance between those
' positions in the field's Value. Messages collect in the MSG entry of the supporting data, and a
' return of 0 means success while 1 means failure.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Runtime.InteropServices

<ComClass("ba22460e-e206-434a-bd9d-ae6fac89abd3", "d4727826-d927-4f95-96d2-91bc19af5c62", "fd272194-fad6-47e2-a8bf-51ae0e93c4e8")>
<ProgId("ESRI.PRIREFEN.WSHPTools.Slope3DLineOp")>
Public Class Slope3DLineOp
    Implements IWSHParamOp

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "ba22460e-e206-434a-bd9d-ae6fac89abd3"
    Public Const InterfaceId As String = "d4727826-d927-4f95-96d2-91bc19af5c62"
    Public Const EventsId As String = "fd272194-fad6-47e2-a8bf-51ae0e93c4e8"
#End Region
    ''' <summary>
    ''' Progress manager taken from the PROGMGR entry of the supporting data each time ComputeSlope
    ''' gets past the layer check; every call on this instance shares it.
    ''' </summary>
    Private pApProgmgr As ApProgworkMgr

    ''' <summary>
    ''' Local-watershed entry: takes the feature from LOCALFEATURE and computes with bglobal False,
    ''' so a feature other than MFEATURE that has no matching line yields -9999 instead of an error.
    ''' Any exception here, such as a missing supporting collection, returns 1 without adding a
    ''' message.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApFramework.ApField,
                             ByRef pRaster As IRaster,
                             Optional ByRef pZonalRaster As IRaster = Nothing,
                             Optional ByRef pPolygon As IPolygon = Nothing,
                             Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim bglobal As Boolean
        Dim pfeat As IFeature
        Try
            Evaluate = 0
            bglobal = False
            pfeat = dSupportingData.GetValue("LOCALFEATURE")
            Evaluate = ComputeSlope(pApField, pfeat, dSupportingData, bglobal)
        Catch ex As Exception

            Evaluate = 1
        End Try

    End Function

    ''' <summary>
    ''' Global-watershed entry: uses the MFEATURE entry with bglobal True, so a missing matching
    ''' line is always reported as an error.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApFramework.ApField,
                                       Optional ByRef pRaster As IRaster = Nothing,
                                       Optional ByRef pZonalRaster As IRaster = Nothing,
                                       Optional ByRef pPolygon As IPolygon = Nothing,
                                       Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter

        Dim bglobal As Boolean
        Dim pfeat As IFeature
        Try
            GetGlobalParameter = 0
            bglobal = True

            pfeat = dSupportingData.GetValue("MFEATURE")
            GetGlobalParameter = ComputeSlope(pApField, pfeat, dSupportingData, bglobal)
        Catch ex As Exception

            GetGlobalParameter = 1
        End Try


    End Function

    ''' <summary>
    ''' Returning 0 does not guarantee a value was written: non-numeric Z values or a non-positive
    ''' length leave pApField.Value unchanged. dSupportingData is late-bound and must offer
    ''' GetValue, GetValueString and SetValue.
    ''' </summary>
    Private Function ComputeSlope(ByRef pApField As ApFramework.ApField,
                                ByRef pMFeature As IFeature,
                                ByRef dSupportingData As Object,
                                Optional ByRef bglobal As Boolean = False) As Short
        Dim nError As Short
        Dim pApLayers As ApFramework.ApLayers
        Dim outputmsg As String = ""
        Dim dataUnits As String = ""
        Dim pause As String = ""
        Dim psfeatueclass As IFeatureClass
        Dim pCursor As IFeatureCursor
        Dim pSFeat As IFeature
        Dim GetValue1 As Object

        Dim pQFilter As IQueryFilter
        Dim pMFeat As IFeature
        Dim pProjGeom As ESRI.ArcGIS.Geometry.IGeometry2
        Dim GeoTransformationAreaStr As String
        Dim funit As String

        Dim z1correct As Double
        Dim z2correct As Double
        Dim dslope As Double
        Dim pline3DTOP As ICurve
        Try
            pApLayers = pApField.ApLayers

            ComputeSlope = 0
            nError = 0

            outputmsg = dSupportingData.GetValueString("MSG")
            Dim LocalProjection As ISpatialReference2
            LocalProjection = dSupportingData.Getvalue("LOCALPROJECTION")
            GeoTransformationAreaStr = dSupportingData.GetValueString("GeoTransformationArea")
            Dim dsupportal As dCollection
            ' Extra field parameters, read with the ';' and '=' delimiters passed here;
            ' DOWNSTREAMPOINT, UPSTREAMPOINT and UNITS come from this collection.
            dsupportal = pApField.GetAdditionalParams("", ";", "=", False)
            Dim downstreamAlong As Double
            Dim upinletlAlong As Double
            Dim sstring As String
            sstring = dsupportal.GetValueString("DOWNSTREAMPOINT", "")
            ' A value that fails plain parsing is retried after regional delimiter handling; an
            ' empty or still unparseable DOWNSTREAMPOINT falls back to 0, the outlet.
            If Not Double.TryParse(sstring, downstreamAlong) Then
                sstring = ApConfigWSHP.ParseNumberWithRegionalSettingsDelimiter(sstring)
                If Not Double.TryParse(sstring, downstreamAlong) Then
                    downstreamAlong = 0
                End If
            End If
            ' Ratios outside 0..1 stop the computation with a message; Exit Try still runs the
            ' Finally block that stores MSG.
            If downstreamAlong < 0 Or downstreamAlong > 1 Then
                nError = 1
                outputmsg = outputmsg & vbCrLf &
                "DOWNSTREAMPOINT is defined as ratio of total line length from the outlet and should be defined a value between 0 and 1."
                Exit Try
            End If

            sstring = dsupportal.GetValueString("UPSTREAMPOINT", "")
            ' An unparseable UPSTREAMPOINT falls back to 1, so with neither key present the whole
            ' line is used.
            If Not Double.TryParse(sstring, upinletlAlong) Then
                sstring = ApConfigWSHP.ParseNumberWithRegionalSettingsDelimiter(sstring)
                If Not Double.TryParse(sstring, upinletlAlong) Then
                    upinletlAlong = 1
                End If
            End If
            If upinletlAlong < 0 Or upinletlAlong > 1 Then
                nError = 1
                outputmsg = outputmsg & vbCrLf &
                "UPSTREAMPOINT is defined as ratio of total line length from the outlet and should be defined a value between 0 and 1."
                Exit Try
            End If
            If pApLayers Is Nothing Then
                nError = 1
                outputmsg = outputmsg & vbCrLf &
                            "Length cannot be computed. Inputs Line Layer not defined in the XML."
                Exit Try
            End If

            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            Dim pUtils As Object = pApProgmgr.pUtils

            ' Accepts exactly one layer, or two layers when one of them is tagged RelatedParams.
            If pApField.ApLayers.Count <> 1 AndAlso Not (pApField.ApLayers.Count = 2 And Not (pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing)) Then
                nError = 1
                outputmsg = outputmsg & vbCrLf &
                            "1 input layer is needed to extract the elevation value at 2 points along the 3D line."
                Exit Try
            End If

            Dim pLoopLayer As ApFramework.ApLayer
            Dim plname As String = "", ExtractLayer As String = ""
            ' Picks the feature layer whose tag is not RelatedParams, compared case-insensitively
            ' and ignoring surrounding spaces; if several qualify, the last one enumerated wins.
            For Each pLoopLayer In pApField.ApLayers.Values
                plname = pLoopLayer.TagName
                If Trim(UCase(plname)) <> Trim(UCase("RelatedParams")) Then
                    If pLoopLayer.LayerType = ApFramework.ApLayer.ApLayerType.FeatureLayer Then
                        ExtractLayer = plname
                    End If
                End If

            Next
            If ExtractLayer = "" Then
                nError = 1
                outputmsg = outputmsg & vbCrLf &
                            "1 input layer is needed to extract the elevation value at 2 points along the 3D line."
                Exit Try
            End If
            Dim player As ApFramework.ApLayer = pApLayers.GetApLayerByTagName(ExtractLayer)
            If player Is Nothing Then
                nError = 1
                outputmsg = outputmsg & vbCrLf &
                            pApField.Name & " cannot be computed. Input LineLayer" & ExtractLayer & " is not defined in the XML."
                Exit Try
            End If


            Dim pFeatLayer As IFeatureLayer = player.pLayer
            psfeatueclass = pFeatLayer.FeatureClass

            player.Fields.UpdateFieldsIndex(psfeatueclass)


            Dim fieldindex As Integer
            fieldindex = pMFeature.Class.FindField("HYDROID")

            GetValue1 = pMFeature.Value(fieldindex)

            pQFilter = New QueryFilter
            ' The HYDROID value is concatenated without quotes, so the filter only matches a
            ' numeric DrainID, e.g. HYDROID 42 gives "DrainID = 42". Only the first matching
            ' feature is used.
            pQFilter.WhereClause = "DrainID" & " = " & GetValue1 & ""
            pCursor = psfeatueclass.Search(pQFilter, False)
            pSFeat = pCursor.NextFeature
            If pSFeat Is Nothing Then
                ' For a local call, a feature that is not MFEATURE and has no line gets -9999 and
                ' the method still returns 0; a missing line for MFEATURE itself is an error.
                If Not bglobal Then
                    pMFeat = dSupportingData.GetValue("MFEATURE")
                    If pMFeature.OID <> pMFeat.OID Then
                        pApField.Value = -9999
                        Exit Try
                    Else
                        nError = 1
                        outputmsg = outputmsg & vbCrLf &
                            pApField.Name & " cannot be computed. There is no feature in " & psfeatueclass.AliasName & " with DrainID= " & GetValue1 & "."
                        Exit Try
                    End If

                Else
                    nError = 1
                    outputmsg = outputmsg & vbCrLf &
                            pApField.Name & " cannot be computed. There is no feature in " & psfeatueclass.AliasName & " with DrainID= " & GetValue1 & "."
                    Exit Try
                End If
            End If
            Dim plength As Double = 0
            pline3DTOP = pSFeat.ShapeCopy

            Dim apox1corr As ICurve = pline3DTOP
            Dim sZ1 As String, sZ2 As String
            ' Reprojection happens only when the line has a spatial reference and LOCALPROJECTION
            ' was supplied; otherwise the line is measured in its own coordinates.
            If Not apox1corr.SpatialReference Is Nothing Then
                If Not LocalProjection Is Nothing Then
                    pProjGeom = pline3DTOP

                    apox1corr = ApHydro.GeometryHelper.projectGeo(pProjGeom, LocalProjection, GeoTransformationAreaStr, "")

                End If


            End If
            sZ1 = ""
            sZ2 = ""

            If Not apox1corr Is Nothing Then
                If Not apox1corr.IsEmpty Then

                    Dim pPointDS, pPointUS As IPoint
                    pPointUS = New Point
                    ' Positions are fractions of the curve length (asRatio True), and the ratios
                    ' count from the outlet at the curve's end, hence 1 minus the ratio; e.g.
                    ' UPSTREAMPOINT 0.8 queries 0.2 of the way from the start.
                    apox1corr.QueryPoint(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, 1 - upinletlAlong, True, pPointUS)
                    sZ1 = pPointUS.Z
                    pPointDS = New Point
                    apox1corr.QueryPoint(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, 1 - downstreamAlong, True, pPointDS)
                    sZ2 = pPointDS.Z
                End If
            End If

            ' Z values pass through strings; if either cannot be read as a number, the field is
            ' left untouched and the method still returns 0.
            If IsNumeric(sZ1) And IsNumeric(sZ2) Then
                z1correct = CDbl(sZ1)
                z2correct = CDbl(sZ2)
                dslope = z1correct - z2correct
                ' Worked case: length 1000, UPSTREAMPOINT 1, DOWNSTREAMPOINT 0, Z 120 upstream and
                ' 100 downstream give a drop of 20 over 1000, a slope of 0.02 before the unit
                ' factor.
                plength = (apox1corr.Length) * (upinletlAlong - downstreamAlong)

            Else
                Exit Try
            End If

            Dim extract As New ExtractParams
            Dim datavalue As Double = 1
            funit = dsupportal.GetValueString("UNITS", "")
            Dim pDstasetps As IDataset = pFeatLayer
            If funit <> "" Then
                ' datavalue and dataUnits are passed to GetUnitConv; without a UNITS key the
                ' factor stays 1, and a non-empty dataUnits is appended to MSG in the Finally
                ' block.
                extract.GetUnitConv(funit, datavalue, dataUnits)
            End If

            ' When UPSTREAMPOINT does not exceed DOWNSTREAMPOINT the length is zero or negative,
            ' so no value is written.
            If plength > 0 Then
                dslope = dslope / plength * datavalue

                pApField.Value = dslope

            End If

            ComputeSlope = 0

        Catch ex As Exception
            Dim st As String
            ComputeSlope = 1
            If bglobal Then
                st = "global"
            Else
                st = "local"
            End If
            ' Exceptions append a message naming the field tag; the local or global wording
            ' appears only when MSG was still empty.
            If nError = 0 Then
                If outputmsg = "" Then
                    outputmsg = "Error when computing parameter " & pApField.TagName & " for the " & st & " watershed: " & ex.Message & "."
                Else
                    outputmsg = outputmsg & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & "."
                End If
            Else
                If outputmsg = "" Then
                    outputmsg = "Error when computing parameter " & pApField.TagName & " for the " & st & " watershed: " & pause & "."
                Else
                    outputmsg = outputmsg & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & pause & "."
                End If
            End If


        Finally

            If dataUnits <> "" Then
                outputmsg = outputmsg & vbCrLf & dataUnits
            End If
            ' MSG is written back on every path, including early exits and exceptions.
            dSupportingData.SetValue(outputmsg, "MSG")

        End Try

        ' Validation failures set nError, which forces a return of 1 even though the Try body left
        ' ComputeSlope at 0.
        If nError <> 0 Then ComputeSlope = 1

        ' The search cursor is a COM object and is released explicitly; it is Nothing when the
        ' method stopped before the search.
        If Not pCursor Is Nothing Then
            Marshal.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
    End Function

End Class
