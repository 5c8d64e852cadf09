' Computes the length of a drainage line feature for a watershed parameter and stores it,
' converted to a requested unit, in the parameter field. Both entry points check the field's layer
' list and pick the line layer that is not tagged RelatedParams. They then query that layer for
' the feature whose DrainID equals a catchment's HYDROID and measure it, reprojecting it first
' when the supplied local projection has a different name. Evaluate keys the query on the local
' feature and GetGlobalParameter on the master feature. Results go back through the shared
' dCollection, whose "MSG" entry gathers messages, and through a returned Short that is 1 when no
' length could be produced.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto

''' <summary>
''' Registers the class for COM with the three GUID constants below, and the ProgId lets COM clients
''' create it by name. Changing any GUID gives the class a new COM identity, so existing
''' registrations no longer find it.
''' </summary>
<ComClass(RelLineLengthOp.ClassId, RelLineLengthOp.InterfaceId, RelLineLengthOp.EventsId), ProgId("ESRI.PRIREFEN.WSHPTools.RelLineLengthOp")> _
Public Class RelLineLengthOp
    Implements IWSHParamOp
    ''' <summary>
    ''' Overwritten from the "PROGMGR" entry of dSupportingData at the start of each call and read
    ''' only within that call, so an instance holds whichever manager it was last given.
    ''' </summary>
    Private pApProgmgr As ApProgworkMgr
    ''' <summary>
    ''' Class, interface and events identifiers consumed by the ComClass attribute above; they must
    ''' stay unique and unchanged for registered clients to keep working.
    ''' </summary>
    Public Const ClassId As String = "df633c75-c902-4394-9755-54a9dc1874f0"
    Public Const InterfaceId As String = "50de4a81-f004-42c2-85f0-c248d2aa2793"
    Public Const EventsId As String = "bb22b862-ba47-466b-90b0-b65186dca028"

    ''' <summary>
    ''' Local-watershed entry point. Reads "MSG", "LOCALFEATURE", "MFEATURE", "PROGMGR" and
    ''' "LOCALPROJECTION" from dSupportingData and the "UNITS" additional parameter from the field.
    ''' On success pApField.Value receives the length. When no line matches and the local catchment
    ''' differs from the master one, it receives -9999 with status 0. Every exit path writes the
    ''' message text back to "MSG".
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApFramework.ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim pApLayer As ApLayer
        Dim pApLayers As ApLayers
        Dim bGPMsgStatus As Short
        Dim sMsg As String
        Dim sProgramMsg As String
        ' Step marker updated as the work advances. The catch block reports it in the error text,
        ' so a failure can be placed by step without a stack trace.
        Dim nLineNum As Short
        ' Configuration errors set this flag and jump to GoExit, where it is turned into status 1,
        ' as are a missing coordinate unit and an exception.
        Dim bErrorOccured As Short
        Dim pFeatCursor As IFeatureCursor
        Dim pUnitConvertor As UnitConvertor
        Try
            nLineNum = 0
            pApLayers = pApField.ApLayers
            nLineNum = 1
            bGPMsgStatus = 0
            bErrorOccured = 0
            ' Earlier messages are kept and new ones are appended after vbCrLf, so several
            ' operations can share one message log.
            sMsg = CStr(dSupportingData.GetValueString("MSG"))
            Dim sLineLayerTagName As String = Nothing
            Dim pLocalFeature As IFeature = DirectCast(dSupportingData.GetValue("LOCALFEATURE"), IFeature)
            Dim pMasterFeature As IFeature = DirectCast(dSupportingData.GetValue("MFEATURE"), IFeature)
            If pApLayers Is Nothing Then
                bErrorOccured = 1
                sMsg = sMsg & vbCrLf & "Length cannot be computed. Inputs Line Layer not defined in the XML."
                GoTo GoExit
            End If
            nLineNum = 2
            ' A missing "PROGMGR" entry leaves the field Nothing, and reading pUtils then throws,
            ' which is reported at step 2.
            pApProgmgr = DirectCast(dSupportingData.GetValue("PROGMGR"), ApProgworkMgr)
            Dim pUtils As ApUtilities
            pUtils = pApProgmgr.pUtils
            nLineNum = 3
            ' Accepts exactly one layer, or exactly two when one of them is tagged RelatedParams.
            ' For example, layers {Streams, RelatedParams} pass, while {Streams, Rivers} or any
            ' three layers stop with a configuration error.
            If pApField.ApLayers.Count <> 1 AndAlso Not (pApField.ApLayers.Count = 2 And Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing) Then
                bErrorOccured = 1
                sMsg = sMsg & vbCrLf & "One and only one input LineLayer needs to be defined in the XML."
                GoTo GoExit
            Else
                'get load layer first
                For Each pApLayer In pApField.ApLayers.Values
                    ' If more than one layer passes this test, the last one in the collection
                    ' wins.
                    If Trim(UCase(pApLayer.TagName)) <> Trim(UCase("RelatedParams")) Then
                        sLineLayerTagName = pApLayer.TagName
                    End If
                Next
            End If
            Dim pInputLineLayer As ApLayer
            ' If the only layer is tagged RelatedParams, the loop picks no name and
            ' sLineLayerTagName is passed to this lookup as Nothing.
            pInputLineLayer = pApLayers.GetApLayerByTagName(sLineLayerTagName)
            If pInputLineLayer Is Nothing Then
                bErrorOccured = 1
                sMsg = sMsg & vbCrLf & "Line length cannot be computed. Input LineLayer is not defined in the XML."
                GoTo GoExit
            Else
                ' The configured layer is cast to IFeatureLayer, so it must be a feature layer.
                ' Otherwise the cast throws and the catch block reports step 3.
                Dim pFClass As IFeatureClass = CType(pInputLineLayer.pLayer, IFeatureLayer).FeatureClass
                pInputLineLayer.Fields.UpdateFieldsIndex(pFClass)
                nLineNum = 4
                Dim pAdditionalParams As dCollection = pApField.GetAdditionalParams
                nLineNum = 5
                Dim nDrainIDFldIndx As Short
                ' The catchment's HYDROID is the key that links it to line features through their
                ' DrainID field. If HYDROID is absent, FindField returns -1 and reading that index
                ' raises an error reported at step 5.
                nDrainIDFldIndx = pLocalFeature.Class.FindField("HYDROID")
                Dim nDrainIDFldValue As Object
                nDrainIDFldValue = pLocalFeature.Value(nDrainIDFldIndx)
                Dim pLineFeature As IFeature
                Dim pFeatClass As IFeatureClass
                Dim pQFilter As IQueryFilter
                pQFilter = New QueryFilterClass
                ' The value is concatenated without quotes, so DrainID is compared as a number;
                ' HYDROID 1205 gives "DrainID = 1205". The trailing empty string adds nothing.
                pQFilter.WhereClause = "DrainID = " & nDrainIDFldValue & ""
                pFeatClass = pFClass
                ' Recycling is off, so the fetched feature is its own object and stays valid after
                ' the cursor moves on.
                pFeatCursor = pFeatClass.Search(pQFilter, False)
                pLineFeature = pFeatCursor.NextFeature
                If pLineFeature Is Nothing Then
                    ' On the -9999 path bErrorOccured is still 0, so the status stays 0 and no
                    ' message is added.
                    If pMasterFeature.OID <> pLocalFeature.OID Then
                        'we cannot expect to find a feature. Features in line layers divide at major ouflows.
                        'Thus, there is no point to try compute line length for this DrainID if equivalent to mouth catchment. 
                        'Observed with Plover-Pochuck watershed.
                        pApField.Value = -9999
                        GoTo GoExit
                    End If
                    ' When the local and master features are the same catchment, a missing line is
                    ' treated as a real error.
                    bErrorOccured = 1
                    sMsg = sMsg & vbCrLf & "Line length cannot be computed. There is no feature in " & pFClass.AliasName & " with DrainID= " _
                            & nDrainIDFldValue & "."
                    GoTo GoExit
                Else 'may be more than one line feature with the same ID, but carry on with first feature found
                    Dim depLineLength As Double = 0
                    Dim pLineCurve As ICurve
                    ' ShapeCopy returns a copy of the geometry, so reprojecting it leaves the
                    ' stored feature shape alone. The cast requires a line geometry.
                    pLineCurve = CType(pLineFeature.ShapeCopy, ICurve)
                    Dim pLprojectedCurve As ICurve
                    pLprojectedCurve = pLineCurve
                    ' A null or empty shape leaves the length at 0. For an empty curve the unit
                    ' step below still runs and stores 0 times the factor.
                    If Not pLineCurve Is Nothing Then
                        If Not pLineCurve.IsEmpty Then
                            Dim pLprojection As ISpatialReference2
                            pLprojection = dSupportingData.GetValue("LOCALPROJECTION")
                            ' Reprojection runs only when both references are known and their
                            ' names differ, because a matching name is taken as the same system.
                            ' The length is then in the units of whatever system the curve ends up
                            ' in.
                            If Not pLprojection Is Nothing AndAlso Not pLineCurve.SpatialReference Is Nothing AndAlso pLprojection.Name <> pLineCurve.SpatialReference.Name Then
                                pLprojectedCurve = CType(GeometryHelper.projectGeo(CType(pLineCurve, IGeometry2), pLprojection, "", exmessage:=""), ICurve)
                            End If
                            depLineLength = pLprojectedCurve.Length
                        End If
                    End If
                    nLineNum = 9
                    Dim pExtractParam As New ExtractParams
                    Dim sDesUnits As String
                    ' The factor starts at 1, so without a UNITS parameter the stored value is the
                    ' raw length in the curve's coordinate units.
                    Dim MultplyingFactor As Double = 1.0#
                    sDesUnits = pAdditionalParams.GetValueString("UNITS")
                    If sDesUnits <> "" Then
                        ' -1 is a sentinel for "no usable coordinate unit found". Any branch below
                        ' that fails to find a unit leaves it in place.
                        MultplyingFactor = -1.0#

                        Dim spatRefObj As ISpatialReference
                        spatRefObj = pLprojectedCurve.SpatialReference
                        MultplyingFactor = -1.0#

                        If Not spatRefObj Is Nothing Then
                            pUnitConvertor = New UnitConvertor

                            Dim lookForProjection As Boolean
                            Dim linearUnit As ILinearUnit
                            Dim angularUnit As IAngularUnit
                            lookForProjection = True
                            ' Select Case True idiom: the first Case whose TypeOf test is True
                            ' runs. A reference that matches none of the three groups keeps the -1
                            ' sentinel.
                            Select Case lookForProjection
                                Case TypeOf spatRefObj Is IProjectedCoordinateSystem, TypeOf spatRefObj Is IProjectedCoordinateSystem2, TypeOf spatRefObj Is IProjectedCoordinateSystem3
                                    linearUnit = (CType(spatRefObj, IProjectedCoordinateSystem)).CoordinateUnit
                                    If Not linearUnit Is Nothing Then
                                        ' For a projected system the factor turns coordinate units
                                        ' into meters. A foot-based projection with MetersPerUnit
                                        ' 0.3048 and a 5000-unit line gives 1524 meters before the
                                        ' target-unit step.
                                        MultplyingFactor = linearUnit.MetersPerUnit
                                    End If
                                Case TypeOf spatRefObj Is IGeographicCoordinateSystem, TypeOf spatRefObj Is IGeographicCoordinateSystem2
                                    angularUnit = (CType(spatRefObj, IGeographicCoordinateSystem)).CoordinateUnit
                                    If Not angularUnit Is Nothing Then
                                        ' A planar length in degrees has no fixed ground distance,
                                        ' so a geodesic length in meters replaces it. The factor
                                        ' is reset to 1 because the value is already in meters.
                                        ' This branch is reached only when the curve stayed in a
                                        ' geographic system.
                                        depLineLength = CType(pLprojectedCurve, IPolycurveGeodetic).LengthGeodetic(esriGeodeticType.esriGeodeticTypeGeodesic, CType(CType(New SpatialReferenceEnvironmentClass(), ISpatialReferenceFactory).CreateUnit(CInt(esriSRUnitType.esriSRUnit_Meter)), ILinearUnit))
                                        MultplyingFactor = 1.0#
                                    End If
                                Case TypeOf spatRefObj Is IUnknownCoordinateSystem
                                    MultplyingFactor = -1.0#
                            End Select
                        End If
                        ' Reached for a null reference, an unknown coordinate system, a missing
                        ' unit or an unmatched type. The status is set directly, and
                        ' pApField.Value keeps whatever it held before.
                        If MultplyingFactor = -1.0# Then
                            If sMsg = "" Then
                                sMsg = "XY coordinate unit for the line layer is not set."
                            Else
                                sMsg = sMsg & vbCrLf & "XY coordinate unit for the line layer is not set."
                            End If
                            bGPMsgStatus = 1
                            GoTo GoExit
                        End If

                        Dim sUnits As String
                        ' Trimming and upper-casing make the match tolerant, so " km" and "Km"
                        ' both select the KM case.
                        sUnits = Trim(UCase(sDesUnits))
                        Select Case sUnits
                            Case "KM"
                                ' Multiplying the to-meters factor by the converter's
                                ' meter-to-target factor yields one combined factor, which is
                                ' applied to the raw length once.
                                MultplyingFactor = MultplyingFactor * pUnitConvertor.Meter2OtherUnit(nOtherUnit:=UnitConvertor.OtherUnit.KM)
                            Case "M"
                                MultplyingFactor = MultplyingFactor * 1
                            Case "MI"
                                MultplyingFactor = MultplyingFactor * pUnitConvertor.Meter2OtherUnit(nOtherUnit:=UnitConvertor.OtherUnit.Mile)
                            Case "FT"
                                MultplyingFactor = MultplyingFactor * pUnitConvertor.Meter2OtherUnit(nOtherUnit:=UnitConvertor.OtherUnit.Foot)
                            ' An unsupported unit adds a message and stores the length without
                            ' unit conversion. The status stays 0.
                            Case Else
                                ' Resetting to 1 also discards the MetersPerUnit found above. The
                                ' result is therefore in coordinate units, or in meters when the
                                ' geodesic branch ran.
                                MultplyingFactor = 1.0#
                                If sMsg = "" Then
                                    sMsg = "Conversion to unit """ & sDesUnits & """ is not handled by the program." & _
                                        "  No unit conversion was performed for the parameter " & pApField.TagName & "."
                                Else
                                    sMsg = sMsg & vbCrLf & "Conversion to unit """ & sDesUnits & """ is not handled by the program." & _
                                        "  No unit conversion was performed for the parameter " & pApField.TagName & "."
                                End If
                        End Select
                        pUnitConvertor = Nothing
                    End If
                    ' Raw length times the combined factor. With UNITS "M" and the foot-based
                    ' example above, 5000 × 0.3048 × 1 = 1524.
                    pApField.Value = depLineLength * MultplyingFactor
                End If
            End If

GoExit:
            If bErrorOccured = 1 Then bGPMsgStatus = 1
        Catch ex As Exception
            ' The exception text is added only when no configuration message was recorded, so one
            ' failure does not leave two messages. The status becomes 1 either way.
            If bErrorOccured = 0 Then
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & CStr(nLineNum) & "."
                Else
                    sMsg = sMsg & vbCrLf & "Error when computing parameter " & pApField.TagName & _
                                                            ": " & ex.Message & " line= " & CStr(nLineNum) & "."
                End If
            End If
            bGPMsgStatus = 1
        Finally
            If sProgramMsg <> "" Then
                sMsg = sMsg & vbCrLf & sProgramMsg
            End If
            ' The cursor is a COM object that holds a database resource. Releasing it in Finally
            ' frees it on every exit path, exceptions included.
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            ' Writing in Finally means the caller sees the gathered messages whether the call
            ' succeeded, failed or threw.
            dSupportingData.SetValue(sMsg, "MSG")
        End Try
        Return bGPMsgStatus
    End Function

    ''' <summary>
    ''' Global-watershed entry point that works like Evaluate. The HYDROID key comes from the
    ''' "MFEATURE" entry, and "LOCALFEATURE" is not read. It returns status 1 when no length could
    ''' be produced, and errors are reported with the same step marker.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApFramework.ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
        Dim pApLayer As ApLayer
        Dim pApLayers As ApLayers
        Dim bGPMsgStatus As Short
        Dim sMsg As String
        Dim sProgramMsg As String
        Dim nLineNum As Short
        Dim bErrorOccured As Short
        Dim pFeatCursor As IFeatureCursor
        Dim pUnitConvertor As UnitConvertor
        Try
            nLineNum = 0
            pApLayers = pApField.ApLayers
            nLineNum = 1
            bGPMsgStatus = 0
            bErrorOccured = 0
            sMsg = CStr(dSupportingData.GetValueString("MSG"))
            Dim sLineLayerTagName As String = Nothing
            Dim pMasterFeature As IFeature = DirectCast(dSupportingData.GetValue("MFEATURE"), IFeature)
            If pApLayers Is Nothing Then
                bErrorOccured = 1
                sMsg = sMsg & vbCrLf & "Length cannot be computed. Inputs Line Layer not defined in the XML."
                GoTo GoExit
            End If
            nLineNum = 2
            pApProgmgr = DirectCast(dSupportingData.GetValue("PROGMGR"), ApProgworkMgr)
            Dim pUtils As ApUtilities
            pUtils = pApProgmgr.pUtils
            nLineNum = 3
            ' Same layer-count rule as Evaluate, so both entry points accept the same XML layer
            ' configuration.
            If pApField.ApLayers.Count <> 1 AndAlso Not (pApField.ApLayers.Count = 2 And Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing) Then
                bErrorOccured = 1
                sMsg = sMsg & vbCrLf & "One and only one input LineLayer needs to be defined in the XML."
                GoTo GoExit
            Else
                'get load layer first
                For Each pApLayer In pApField.ApLayers.Values
                    If Trim(UCase(pApLayer.TagName)) <> Trim(UCase("RelatedParams")) Then
                        sLineLayerTagName = pApLayer.TagName
                    End If
                Next
            End If
            Dim pInputLineLayer As ApLayer
            pInputLineLayer = pApLayers.GetApLayerByTagName(sLineLayerTagName)
            If pInputLineLayer Is Nothing Then
                bErrorOccured = 1
                sMsg = sMsg & vbCrLf & "Line length cannot be computed. Input LineLayer is not defined in the XML."
                GoTo GoExit
            Else
                Dim pFClass As IFeatureClass = CType(pInputLineLayer.pLayer, IFeatureLayer).FeatureClass
                pInputLineLayer.Fields.UpdateFieldsIndex(pFClass)
                nLineNum = 4
                Dim pAdditionalParams As dCollection = pApField.GetAdditionalParams
                nLineNum = 5
                Dim nDrainIDFldIndx As Short
                ' The master catchment's HYDROID selects the line here, while Evaluate keys the
                ' query on the local feature.
                nDrainIDFldIndx = pMasterFeature.Class.FindField("HYDROID")
                Dim nDrainIDFldValue As Object
                nDrainIDFldValue = pMasterFeature.Value(nDrainIDFldIndx)
                Dim pLineFeature As IFeature
                Dim pFeatClass As IFeatureClass
                Dim pQFilter As IQueryFilter
                nLineNum = 6
                pQFilter = New QueryFilterClass
                pQFilter.WhereClause = "DrainID = " & nDrainIDFldValue & ""
                pFeatClass = pFClass
                pFeatCursor = pFeatClass.Search(pQFilter, False)
                ' Only the first matching feature is measured, as in Evaluate.
                pLineFeature = pFeatCursor.NextFeature
                nLineNum = 7
                Dim depLineLength As Double = 0
                Dim pLineCurve As ICurve
                pLineCurve = CType(pLineFeature.ShapeCopy, ICurve)
                Dim pLprojectedCurve As ICurve
                pLprojectedCurve = pLineCurve
                If Not pLineCurve Is Nothing Then
                    If Not pLineCurve.IsEmpty Then
                        Dim pLprojection As ISpatialReference2
                        pLprojection = dSupportingData.GetValue("LOCALPROJECTION")
                        ' Same name comparison as Evaluate: the curve is reprojected only when
                        ' both references exist and their names differ.
                        If Not pLprojection Is Nothing AndAlso Not pLineCurve.SpatialReference Is Nothing AndAlso pLprojection.Name <> pLineCurve.SpatialReference.Name Then
                            pLprojectedCurve = CType(GeometryHelper.projectGeo(CType(pLineCurve, IGeometry2), pLprojection, "", exmessage:=""), ICurve)
                        End If
                        depLineLength = pLprojectedCurve.Length
                    End If
                End If
                ' The cursor is released as soon as the length is read. Setting it to Nothing
                ' stops the Finally block from releasing it a second time.
                If Not pFeatCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                    pFeatCursor = Nothing
                End If
                Dim pExtractParam As New ExtractParams
                Dim sDesUnits As String
                Dim MultplyingFactor As Double = 1.0#
                sDesUnits = pAdditionalParams.GetValueString("UNITS")
                ' Same unit handling as Evaluate. -1 marks a missing coordinate unit, and an
                ' unsupported unit stores the unconverted length with status 0.
                If sDesUnits <> "" Then
                    MultplyingFactor = -1.0#
                    Dim spatRefObj As ISpatialReference
                    spatRefObj = pLprojectedCurve.SpatialReference
                    MultplyingFactor = -1.0#
                    ' The rules for choosing the to-meters factor match Evaluate, including the -1
                    ' sentinel for a missing unit.
                    If Not spatRefObj Is Nothing Then
                        pUnitConvertor = New UnitConvertor
                        Dim lookForProjection As Boolean
                        Dim linearUnit As ILinearUnit
                        Dim angularUnit As IAngularUnit
                        lookForProjection = True
                        Select Case lookForProjection
                            Case TypeOf spatRefObj Is IProjectedCoordinateSystem, TypeOf spatRefObj Is IProjectedCoordinateSystem2, TypeOf spatRefObj Is IProjectedCoordinateSystem3
                                linearUnit = (CType(spatRefObj, IProjectedCoordinateSystem)).CoordinateUnit
                                If Not linearUnit Is Nothing Then
                                    MultplyingFactor = linearUnit.MetersPerUnit
                                End If
                            Case TypeOf spatRefObj Is IGeographicCoordinateSystem, TypeOf spatRefObj Is IGeographicCoordinateSystem2
                                angularUnit = (CType(spatRefObj, IGeographicCoordinateSystem)).CoordinateUnit
                                If Not angularUnit Is Nothing Then
                                    ' As in Evaluate, a geographic curve is measured geodesically
                                    ' in meters and the factor is reset to 1.
                                    depLineLength = CType(pLprojectedCurve, IPolycurveGeodetic).LengthGeodetic(esriGeodeticType.esriGeodeticTypeGeodesic, CType(CType(New SpatialReferenceEnvironmentClass(), ISpatialReferenceFactory).CreateUnit(CInt(esriSRUnitType.esriSRUnit_Meter)), ILinearUnit))
                                    MultplyingFactor = 1.0#
                                End If
                            Case TypeOf spatRefObj Is IUnknownCoordinateSystem
                                MultplyingFactor = -1.0#
                        End Select
                    End If
                    ' With no usable unit, the status becomes 1 and the field value stays as it
                    ' was.
                    If MultplyingFactor = -1.0# Then
                        If sMsg = "" Then
                            sMsg = "XY coordinate unit for the line layer is not set."
                        Else
                            sMsg = sMsg & vbCrLf & "XY coordinate unit for the line layer is not set."
                        End If
                        bGPMsgStatus = 1
                        GoTo GoExit
                    End If
                    Dim sUnits As String
                    sUnits = Trim(UCase(sDesUnits))
                    Select Case sUnits
                        Case "KM"
                            MultplyingFactor = MultplyingFactor * pUnitConvertor.Meter2OtherUnit(nOtherUnit:=UnitConvertor.OtherUnit.KM)
                        Case "M"
                            MultplyingFactor = MultplyingFactor * 1
                        Case "MI"
                            MultplyingFactor = MultplyingFactor * pUnitConvertor.Meter2OtherUnit(nOtherUnit:=UnitConvertor.OtherUnit.Mile)
                        Case "FT"
                            MultplyingFactor = MultplyingFactor * pUnitConvertor.Meter2OtherUnit(nOtherUnit:=UnitConvertor.OtherUnit.Foot)
                        Case Else
                            ' Falling back to 1 drops the to-meters factor, so the stored value is
                            ' in coordinate units, or meters after the geodesic branch.
                            MultplyingFactor = 1.0#
                            If sMsg = "" Then
                                sMsg = "Conversion to unit """ & sDesUnits & """ is not handled by the program." & _
                                    "  No unit conversion was performed for the parameter " & pApField.TagName & "."
                            Else
                                sMsg = sMsg & vbCrLf & "Conversion to unit """ & sDesUnits & """ is not handled by the program." & _
                                    "  No unit conversion was performed for the parameter " & pApField.TagName & "."
                            End If
                    End Select
                    pUnitConvertor = Nothing
                End If
                ' Stores the raw or geodesic length times the combined factor, exactly as Evaluate
                ' does.
                pApField.Value = depLineLength * MultplyingFactor
            End If
GoExit:
            If bErrorOccured = 1 Then bGPMsgStatus = 1
        Catch ex As Exception
            ' Only an unexpected exception adds text here. The message names the global watershed
            ' so it can be told apart from Evaluate's.
            If bErrorOccured = 0 Then
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the global watershed: " & ex.Message & " line= " & CStr(nLineNum) & "."
                Else
                    sMsg = sMsg & vbCrLf & "Error when computing parameter " & pApField.TagName & _
                                                            ": " & ex.Message & " line= " & CStr(nLineNum) & "."
                End If
            End If
            bGPMsgStatus = 1
        Finally
            If sProgramMsg <> "" Then
                sMsg = sMsg & vbCrLf & sProgramMsg
            End If
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            ' Message text is written back on every path so the caller's log stays complete.
            dSupportingData.SetValue(sMsg, "MSG")
        End Try
        Return bGPMsgStatus
    End Function

End Class
