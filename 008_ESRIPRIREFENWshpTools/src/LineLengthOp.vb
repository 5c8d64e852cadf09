' Computes the total length of the input line features that lie within the local feature's shape
' and stores it, optionally converted to a requested unit, as the field's value. Evaluate reads
' the local feature and the program manager from the supporting-data collection and picks the one
' input layer not tagged RelatedParams. It projects the local shape into the line layer's spatial
' reference when needed, then sums the lengths of the matching lines. Messages build on the
' existing "MSG" entry, which the Finally block always writes back. The return code is 0, or 1
' after the unit check fails or an exception is caught.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports atcUtility

''' <summary>
''' The fixed ClassId, InterfaceId and EventsId GUIDs and the ProgId register this class for COM, so
''' changing any of them breaks clients already bound to the registered identity.
''' </summary>
<ComClass(LineLengthOp.ClassId, LineLengthOp.InterfaceId, LineLengthOp.EventsId)>
<System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.WSHPTools.LineLengthOp")>
Public Class LineLengthOp
    Implements IWSHParamOp

    ''' <summary>
    ''' Filled from the supporting data's "PROGMGR" entry on each Evaluate call.
    ''' </summary>
    Private pApProgmgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr

    Public Const ClassId As String = "f0160357-98ee-4734-9e14-377e45667b08"
    Public Const InterfaceId As String = "d5d86815-ad5c-4091-a480-ba52d98f1dfe"
    Public Const EventsId As String = "bd79d362-7bd4-4049-bbc0-4683b227fb1f"

    ''' <summary>
    ''' ComClass types need a public parameterless constructor for COM to create them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Function Evaluate(ByRef pApField As ESRI.PRIREFEN.ApFramework.ApField, ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate

        Dim msg As String
        Dim lineNo As Short
        Dim errorCode As Short
        ' Set to 1 once a message has been written, so the Catch block does not add a second,
        ' generic one.
        Dim errorMsg As Short
        Dim strOut As String
        Dim ugetlineinp As UnitConvertor

        Dim pApLayers As ApLayers
        Dim pApLine As ApLayer

        Dim lineLength As Double
        Dim uSelFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim SearchCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor

        Try
            ' lineNo records the current stage and is quoted in the exception message.
            lineNo = 0
            pApLayers = pApField.ApLayers

            lineNo = 1

            errorCode = 0
            errorMsg = 0
            ' Starting from the existing message means earlier messages are kept and new ones are
            ' appended after a line break.
            msg = dSupportingData.GetValueString("MSG", "")

            ' The shape of this feature is the area whose line length is measured.
            Dim pLocalFeature As ESRI.ArcGIS.Geodatabase.IFeature = dSupportingData.GetValue("LOCALFEATURE")

            If pApLayers Is Nothing Then
                errorMsg = 1
                msg = msg & vbNewLine & "Length cannot be computed. Inputs Line Layer not defined in the XML."
                GoTo endline
            End If

            lineNo = 2

            Dim pApTaskUtil As ApTaskUtilities
            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            pApTaskUtil = pApProgmgr.pUtils

            lineNo = 3
            ' Accepts exactly one layer, or two layers when one of them is tagged RelatedParams;
            ' any other layout is rejected.
            If pApField.ApLayers.Count = 1 Then
            ElseIf pApField.ApLayers.Count = 2 And Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then

            Else
                errorMsg = 1
                msg = msg & vbNewLine & "One and only one input LineLayer needs to be defined in the XML."
                GoTo endline
            End If

            Dim slineLayerName As String
            ' The tag comparison ignores case and surrounding spaces, and the last layer that is
            ' not RelatedParams wins.
            For Each lyr As ApLayer In pApField.ApLayers.Values
                If Trim(UCase(lyr.TagName)) <> Trim(UCase("RelatedParams")) Then
                    slineLayerName = lyr.TagName
                End If
            Next

            pApLine = pApLayers.GetApLayerByTagName(slineLayerName)
            If pApLine Is Nothing Then
                errorMsg = 1
                msg = msg & vbNewLine & "Line length cannot be computed. Input LineLayer is not defined in the XML."
                GoTo endline
            End If

            Dim pInLineFl As ESRI.ArcGIS.Carto.IFeatureLayer
            pInLineFl = pApLine.pLayer
            If pInLineFl Is Nothing Then
                errorMsg = 1
                msg = msg & vbNewLine & "Line length cannot be computed. Input LineLayer " & pApLine.Name & " not found."
                GoTo endline
            End If

            Dim pInLineFc As ESRI.ArcGIS.Geodatabase.IFeatureClass
            pInLineFc = pInLineFl.FeatureClass
            pApLine.Fields.UpdateFieldsIndex(pInLineFc)

            lineNo = 4

            Dim sParamList As String = ""
            Dim sSeperator As String = ";"
            Dim sValSeparator As String = "="
            Dim bOverwriteDefValue As Boolean = False

            ' The returned collection is read only for its "UNITS" entry below.
            Dim xmlparams As dCollection = pApField.GetAdditionalParams(sParamList, sSeperator, sValSeparator, bOverwriteDefValue)
            lineNo = 5

            'Get input spatial references
            Dim pInLineSR As ESRI.ArcGIS.Geometry.ISpatialReference
            pInLineSR = CType(pInLineFc, IGeoDataset).SpatialReference

            'check the line and get the length
            Dim vPol As IGeometry
            vPol = pLocalFeature.ShapeCopy
            Dim vPolGeo As IGeometry = vPol
            Dim vPolSR As ISpatialReference = vPol.SpatialReference
            ' Projection happens only when both references exist and their names differ;
            ' references are compared by name alone.
            If Not pInLineSR Is Nothing AndAlso Not vPolSR Is Nothing AndAlso pInLineSR.Name <> vPolSR.Name Then
                vPolGeo = GeometryHelper.projectGeo(vPol, pInLineSR, "", "")
            End If

            Dim pSpatialF As ISpatialFilter

            Dim vLine As ICurve
            lineLength = 0

            ' Lines that cross this boundary are only partly inside the shape, so their OIDs are
            ' gathered first to mark them for clipping.
            Dim vLineBoundary As IPolyline = CType(vPolGeo, ITopologicalOperator).Boundary
            Dim sfbd As ISpatialFilter = New SpatialFilterClass
            sfbd.Geometry = vLineBoundary
            sfbd.GeometryField = pInLineFc.ShapeFieldName
            sfbd.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            Dim pDictALLLinesOid As New dCollection
            ' A non-recycling cursor returns a separate feature object from each NextFeature call.
            SearchCursor = pInLineFc.Search(sfbd, False)

            Dim plnFea As ESRI.ArcGIS.Geodatabase.IFeature = SearchCursor.NextFeature
            While Not plnFea Is Nothing
                ' The OID is both key and value, so a non-empty lookup below means the line
                ' touches the boundary.
                pDictALLLinesOid.Add(plnFea.OID, plnFea.OID)
                plnFea = SearchCursor.NextFeature
            End While

            'Select lines
            pSpatialF = New SpatialFilterClass
            lineNo = 6
            pSpatialF.Geometry = vPolGeo
            pSpatialF.GeometryField = pInLineFc.ShapeFieldName
            pSpatialF.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects

            lineNo = 7

            uSelFeatureCursor = pInLineFc.Search(pSpatialF, False)
            plnFea = uSelFeatureCursor.NextFeature

            lineNo = 8
            While Not plnFea Is Nothing
                ' A boundary-touching line is clipped to the shape and only its inside part is
                ' counted. Any other line that intersects the shape lies wholly inside and counts
                ' in full. For example, a 10-unit line with 4 units inside adds 4, and a 3-unit
                ' line inside adds 3.
                If Trim(pDictALLLinesOid.GetValueString(plnFea.OID, "")) <> "" Then
                    ' Asking for a 1-dimensional intersection returns the line pieces inside the
                    ' shape, not the crossing points.
                    vLine = CType(plnFea.ShapeCopy, ITopologicalOperator).Intersect(vPolGeo, esriGeometryDimension.esriGeometry1Dimension)
                    lineLength = lineLength + vLine.Length
                Else
                    vLine = plnFea.ShapeCopy
                    lineLength = lineLength + vLine.Length
                End If

                plnFea = uSelFeatureCursor.NextFeature
            End While
            ' Released here and set to Nothing, so the check in Finally skips it.
            If Not uSelFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(uSelFeatureCursor)
                uSelFeatureCursor = Nothing
            End If

            lineNo = 9
            Dim xTmp As New ExtractParams
            ' With no UNITS parameter the factor stays 1, and the length is stored in the layer's
            ' own coordinate units.
            Dim rVal As Double = 1
            Dim unitTypeS As String = CType(xmlparams.GetValueString("UNITS", ""), String)
            Dim gDataset As IGeoDataset = pInLineFl

            'Get input spatial references
            Dim pSpatialref As ESRI.ArcGIS.Geometry.ISpatialReference
            If Not unitTypeS = "" Then
                'get the conversion factor of the input line layer
                rVal = -1
                pSpatialref = gDataset.SpatialReference
                rVal = -1
                If Not pSpatialref Is Nothing Then
                    ugetlineinp = New UnitConvertor
                    Dim bCheckProj1 As Boolean = True
                    ' bCheckProj1 is always True, so each ElseIf branch below simply tests whether
                    ' its type check holds.
                    Dim bHavingProj1 As Boolean = (TypeOf pSpatialref Is IProjectedCoordinateSystem) Or (TypeOf pSpatialref Is IProjectedCoordinateSystem2) Or (TypeOf pSpatialref Is IProjectedCoordinateSystem3)

                    If bCheckProj1 = bHavingProj1 Then
                        Dim pCoordUnito As ILinearUnit
                        ' MetersPerUnit turns map units into metres, for example 1 for a
                        ' metre-based projection.
                        pCoordUnito = CType(pSpatialref, IProjectedCoordinateSystem).CoordinateUnit
                        If Not pCoordUnito Is Nothing Then
                            rVal = pCoordUnito.MetersPerUnit
                        End If
                    ElseIf bCheckProj1 = ((TypeOf pSpatialref Is IGeographicCoordinateSystem) Or (TypeOf pSpatialref Is IGeographicCoordinateSystem2)) Then
                        Dim pCoordUnito As IAngularUnit
                        pCoordUnito = CType(pSpatialref, IGeographicCoordinateSystem).CoordinateUnit
                        If Not pCoordUnito Is Nothing Then
                            ' An angular unit has no metres-per-unit factor, so the unit is
                            ' treated as not set.
                            rVal = -1
                        End If
                    ElseIf bCheckProj1 = (TypeOf pSpatialref Is IUnknownCoordinateSystem) Then
                        rVal = -1
                    End If
                End If
                ' A missing, geographic or unknown coordinate system leaves -1. This is reported
                ' as an error, and the field value is not set.
                If rVal = -1 Then

                    If msg = "" Then
                        msg = "XY coordinate unit for the line layer is not set."
                    Else
                        msg = msg & vbNewLine & "XY coordinate unit for the line layer is not set."
                    End If
                    errorCode = 1

                    GoTo endline
                End If
                ' The stored value is length × MetersPerUnit × the factor that Meter2OtherUnit
                ' returns. For example, 2,500 map units at 1 metre per unit with a factor of 0.001
                ' gives 2.5.
                Select Case Trim(UCase(unitTypeS))
                    Case "KM"
                        rVal = rVal * ugetlineinp.Meter2OtherUnit(UnitConvertor.OtherUnit.KM)
                    Case "M"
                        ' Leaving the factor at MetersPerUnit gives the length in metres.
                        rVal = rVal
                    Case "MI"
                        rVal = rVal * ugetlineinp.Meter2OtherUnit(UnitConvertor.OtherUnit.Mile)
                    Case "FT"
                        rVal = rVal * ugetlineinp.Meter2OtherUnit(UnitConvertor.OtherUnit.Foot)
                    Case Else
                        ' An unrecognised unit is only a warning: the value is stored in map units
                        ' and the return code stays 0.
                        rVal = 1
                        If msg = "" Then
                            msg = "Conversion to unit """ & unitTypeS & """ is not handled by the program.  No unit conversion was performed for the parameter " & pApField.TagName & "."
                        Else
                            msg = msg & vbNewLine & "Conversion to unit """ & unitTypeS & """ is not handled by the program.  No unit conversion was performed for the parameter " & pApField.TagName & "."
                        End If
                End Select
                ugetlineinp = Nothing
            End If

            'Return the value of the parameter-----------------------------
            pApField.Value = CType(lineLength * rVal, String)

' Early exits jump here, skipping the value assignment, so the field keeps its previous value.
endline:

        Catch ex As Exception
            ' Stage messages already written (errorMsg = 1) suppress the generic exception text,
            ' but the error code is still set.
            If errorMsg = 0 Then
                If msg = "" Then
                    msg = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & CType(lineNo, String) & "."
                Else
                    msg = msg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & CType(lineNo, String) & "."
                End If
            End If
            errorCode = 1
        Finally

            ' Finally releases both COM cursors on every exit path, including early jumps and
            ' exceptions.
            If Not SearchCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(SearchCursor)
                SearchCursor = Nothing
            End If

            If Not uSelFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(uSelFeatureCursor)
                uSelFeatureCursor = Nothing
            End If
            '----------------------------------------------------------------------------
            If strOut <> "" Then
                msg = msg & vbNewLine & strOut
            End If
            ' The accumulated messages replace the "MSG" entry, so later operations see them.
            dSupportingData.SetValue(msg, "MSG")

        End Try
        ' 0 means success; 1 means the unit check failed or an exception was caught.
        Return (errorCode)

    End Function

    ''' <summary>
    ''' The body is empty, so the call returns the Short default of 0.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ESRI.PRIREFEN.ApFramework.ApField, Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter

    End Function
End Class
