' Computes a watershed parameter: the Y coordinate of a point feature that is matched to the
' current watershed by its drain identifier, optionally projected into the coordinate system of a
' .prj file. Both entry points of the IWSHParamOp implementation follow the same path: check the
' field's layers, pick the point feature layer, find the watershed's identifier, query the point
' class with "DrainID = <id>", copy the matched point, project it if a projection file resolves,
' and store its Y in the field's Value. Evaluate tries the HYDROID of LOCALFEATURE first and falls
' back to MFEATURE, while GetGlobalParameter uses MFEATURE only. Both append to the MSG entry of
' the supporting data, write it back at the end, and return 0 on success or 1 after a failed check
' or a caught exception.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

Imports ESRI.PRIREFEN.ApUtilWork
Imports ESRI.PRIREFEN.ApWSHTool

''' <summary>
''' COM-visible class with a fixed GUID and ProgId; ClassInterfaceType.None means COM clients reach
''' it only through the interfaces it implements, such as IWSHParamOp.
''' </summary>
<Guid("53f62e11-df11-41dc-9538-c96665a9fa59"),
 ClassInterface(ClassInterfaceType.None),
 ProgId("ESRI.PRIREFEN.WSHPTools.PointYOp")>
 Public Class PointYOp
    Implements IWSHParamOp

    ''' <summary>
    ''' ClassId repeats the Guid attribute value as a string constant.
    ''' </summary>
    Public Const ClassId As String = "53f62e11-df11-41dc-9538-c96665a9fa59"
    Public Const InterfaceId As String = "4540e2ca-f518-4867-96fb-403d692856ef"
    Public Const EventsId As String = "2a7f5926-b905-45d4-b29e-b12415d056f6"
    ''' <summary>
    ''' Set from the PROGMGR entry of the supporting data on every call to either method; only its
    ''' pUtils member is read.
    ''' </summary>
    Private pApProgmgr As ApProgworkMgr


    ''' <summary>
    ''' Local-watershed path. dSupportingData must hold PROGMGR and LOCALFEATURE, and MFEATURE when
    ''' the local lookup finds no point; MSG and APPPATH fall back to an empty string. pApField
    ''' supplies the layers and additional parameters and receives the Y value.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate

        Dim sMessage As String
        Dim nStep As Short
        Dim lRet As Short
        Dim nError As Short

        Dim pSpRef As ISpatialReference
        Dim sPrjFileName As String
        Dim pFeatureCursor As IFeatureCursor
        Dim pQueryFilter As IQueryFilter

        Try
            ' nStep marks how far the method got and is reported as "line=" in the exception
            ' message, so for example "line= 5" means the failure came after the point layer was
            ' resolved but before the query ran.
            nStep = 0
            Dim pApLayers As ApLayers
            pApLayers = pApField.ApLayers
            nStep = 1

            lRet = 0
            nError = 0
            sMessage = dSupportingData.GetValueString("MSG", "")
            pApProgmgr = DirectCast(dSupportingData.GetValue("PROGMGR"), ApProgworkMgr)
            Dim pUtilities As ApUtilities = pApProgmgr.pUtils
            nStep = 3

            ' Accepts exactly one layer, or two layers when one is tagged RelatedParams; for
            ' example {Points, RelatedParams} passes, while {Points, Streams} fails.
            If pApField.ApLayers.Count <> 1 AndAlso Not (pApField.ApLayers.Count = 2 And pApField.ApLayers.GetApLayerByTagName("RelatedParams") IsNot Nothing) Then
                nError = 1
                sMessage = sMessage & vbCrLf & "1 input layer is needed to extract the raster value at a point."
                GoTo JUMP
            End If


            Dim sInputPointName As String = ""
            Dim sLayerName As String
            ' Keeps the last feature layer whose tag is not RelatedParams, compared without regard
            ' to case or outer spaces; a lone non-feature layer leaves the name empty and fails
            ' the next check.
            For Each pLyr As ApLayer In pApField.ApLayers.Values

                sLayerName = pLyr.TagName
                If (Trim(UCase(sLayerName)) <> Trim(UCase("RelatedParams"))) Then
                    If (pLyr.LayerType = ApLayer.ApLayerType.FeatureLayer) Then
                        sInputPointName = sLayerName
                    End If
                End If
            Next

            If (sInputPointName = "") Then
                nError = 1
                sMessage = sMessage & vbCrLf & "1 input layer is needed for the point."
                GoTo JUMP
            End If


            Dim pApLayer As ApLayer = pApLayers.GetApLayerByTagName(sInputPointName)
            If pApLayer Is Nothing Then
                nError = 1
                sMessage = sMessage & vbCrLf & "Input Point Layer is not defined in the XML."
                GoTo JUMP
            End If


            ' The layer must wrap an IFeatureLayer, otherwise the cast throws into Catch;
            ' UpdateFieldsIndex refreshes the field indexes against this class before any field
            ' lookup.
            Dim pInputPointFeatureClass As IFeatureClass = CType(pApLayer.pLayer, IFeatureLayer).FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pInputPointFeatureClass)

            Dim pDrainIDField As ApField = pApLayer.Fields.GetApFieldByTagName("DRAINID")

            nStep = 5


            ' FindField returns -1 when LOCALFEATURE has no HYDROID field, and reading Value(-1)
            ' then throws into Catch with step 5.
            Dim pLocalFeature As IFeature = DirectCast(dSupportingData.GetValue("LOCALFEATURE"), IFeature)
            Dim nIndex As Short = pLocalFeature.Class.FindField("HYDROID")
            Dim HydroID As Object = pLocalFeature.Value(nIndex)

            nStep = 6

            pQueryFilter = New QueryFilterClass
            ' The identifier is concatenated without quotes, so the clause suits a numeric
            ' DrainID; a HydroID of 1042 gives "DrainID = 1042". Only the first matching feature
            ' is read.
            pQueryFilter.WhereClause = "DrainID = " & HydroID & ""
            pFeatureCursor = pInputPointFeatureClass.Search(pQueryFilter, False)
            Dim pFeature As IFeature = pFeatureCursor.NextFeature

            ' Fallback to MFEATURE: its DRAINID is used when that field exists and holds a value,
            ' otherwise its HYDROID; a missing HYDROID field gives index -1 and throws into Catch.
            If pFeature Is Nothing Then
                Dim pMFeature As IFeature = DirectCast(dSupportingData.GetValue("MFEATURE"), IFeature)
                nIndex = pMFeature.Class.FindField("DRAINID")
                If nIndex < 0 Then
                    nIndex = pMFeature.Class.FindField("HYDROID")
                Else
                    HydroID = pMFeature.Value(nIndex)
                    If "" & HydroID = "" Then
                        nIndex = pMFeature.Class.FindField("HYDROID")
                    End If
                End If
                HydroID = pMFeature.Value(nIndex)
                If "" & HydroID = "" Then
                    nError = 1
                    sMessage = sMessage & vbCrLf & "DrainID and HydroID fieldS are not populated for watershed with OID " & pMFeature.OID & "."
                    GoTo JUMP
                End If

                ' The first cursor and filter are released before they are replaced, because
                ' Finally can only release the objects the variables still hold.
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
                Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
                pQueryFilter = New QueryFilterClass
                pQueryFilter.WhereClause = "DrainID = " & HydroID & ""
                pFeatureCursor = pInputPointFeatureClass.Search(pQueryFilter, False)
                pFeature = pFeatureCursor.NextFeature
            End If

            ' Released as soon as the search is done; setting the variables to Nothing stops
            ' Finally from releasing the same objects again.
            If pFeatureCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            If pQueryFilter IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If



            If pFeature Is Nothing Then
                nError = 1
                ' This message is appended to any accumulated MSG text.
                sMessage = sMessage & vbCrLf & "No corresponding " & pInputPointFeatureClass.AliasName & " point feature found for watershed " & HydroID & "."
                GoTo JUMP
            End If

            ' ShapeCopy returns a separate geometry, so setting its spatial reference below leaves
            ' the stored feature alone; a non-point shape fails the cast and goes to Catch.
            Dim pNewPoint As IPoint = New PointClass
            pNewPoint = DirectCast(pFeature.ShapeCopy, IPoint)


            Dim pSpRefFactory As ISpatialReferenceFactory
            pSpRefFactory = New SpatialReferenceEnvironmentClass


            ' Reads PROJECTIONFILENAME from the field's additional parameters, parsed with ';' and
            ' '=' as separators.
            Dim pParams As dCollection = pApField.GetAdditionalParams("", ";", "=", False)
            If pParams IsNot Nothing Then
                sPrjFileName = pParams.GetValueString("PROJECTIONFILENAME", "")
            End If


            ' The name is tried first as given, then under APPPATH; for example "albers.prj" with
            ' APPPATH "C:\app" tries "C:\app\albers.prj". If neither file exists, pSpRef stays
            ' Nothing and the Y is returned in the point class's own coordinates without any
            ' error.
            If (sPrjFileName <> "") Then
                If DoesFileExist(sPrjFileName) Then
                    'projection is defined as an absolute path
                    pSpRef = pSpRefFactory.CreateESRISpatialReferenceFromPRJFile(sPrjFileName)
                Else
                    Dim sAppPath As String = dSupportingData.GetValueString("APPPATH", "")
                    If (DoesFileExist(sAppPath & "\" & sPrjFileName)) Then
                        'projection is defined relative to the cstore path
                        pSpRef = pSpRefFactory.CreateESRISpatialReferenceFromPRJFile(sAppPath & "\" & sPrjFileName)
                    End If
                End If
            End If

            Dim pGeoDataset As IGeoDataset = DirectCast(pInputPointFeatureClass, IGeoDataset)

            ' Gives the copied point the feature class's coordinate system so that projectGeo
            ' knows which system it projects from.
            pNewPoint.SpatialReference = pGeoDataset.SpatialReference

            Dim pOutputPoint As IPoint = pNewPoint

            If pSpRef IsNot Nothing Then
                pOutputPoint = GeometryHelper.projectGeo(DirectCast(pNewPoint, IGeometry2), pSpRef, "", "")
            End If

            ' Only Y is stored, in the units of whichever coordinate system the point ended in.
            pApField.Value = pOutputPoint.Y
            lRet = 0

        Catch ex As Exception
            ' Validation failures leave through GoTo, so an exception always finds nError at 0
            ' here; the message starts a new MSG text or is appended to an existing one.
            If nError = 0 Then
                If sMessage = "" Then
                    sMessage = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & nStep & "."
                Else
                    sMessage = sMessage & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & nStep & "."
                End If
            End If
            lRet = 1
        Finally
            ' Finally also runs when GoTo JUMP leaves the Try block, so the cursor and filter are
            ' released on every path.
            If pFeatureCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            If pQueryFilter IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If

        End Try
' Reached on success, after a failed check and after Catch; the accumulated text is written back
' under MSG so the caller can show it, and any check failure forces a return of 1.
JUMP:
        dSupportingData.SetValue(sMessage, "MSG")
        If nError <> 0 Then lRet = 1
        Evaluate = lRet

    End Function

    ''' <summary>
    ''' Global variant of Evaluate. It looks up the point through MFEATURE only. It returns 1 when
    ''' an exception is caught or a validation fails, and reports through MSG.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter

        Dim sMessage As String
        Dim nStep As Short
        Dim lRet As Short
        Dim nError As Short

        Dim pSpRef As ISpatialReference
        Dim pFeatureCursor As IFeatureCursor
        Dim pQueryFilter As IQueryFilter
        Dim sPrjFileName As String

        Dim pApLayers As ApLayers
        nStep = 0
        Try
            pApLayers = pApField.ApLayers
            nStep = 1

            lRet = 0
            nError = 0
            sMessage = dSupportingData.GetValueString("MSG", "")
            nStep = 2
            ' Step 2 separates a failure reading MSG from a failure reading PROGMGR in the
            ' reported step.
            pApProgmgr = DirectCast(dSupportingData.GetValue("PROGMGR"), ApProgworkMgr)
            Dim pUtilities As ApUtilities = pApProgmgr.pUtils
            nStep = 3

            ' Accepts exactly one layer, or two layers when one of them is tagged RelatedParams.
            If pApField.ApLayers.Count <> 1 AndAlso Not (pApField.ApLayers.Count = 2 And pApField.ApLayers.GetApLayerByTagName("RelatedParams") IsNot Nothing) Then
                nError = 1
                sMessage = sMessage & vbCrLf & "1 input layer is needed for the input point."
                GoTo JUMP
            End If

            Dim sInputPointName As String = ""
            Dim sLayerName As String
            For Each pLyr As ApLayer In pApField.ApLayers.Values

                sLayerName = pLyr.TagName
                If (Trim(UCase(sLayerName)) <> Trim(UCase("RelatedParams"))) Then
                    If (pLyr.LayerType = ApLayer.ApLayerType.FeatureLayer) Then
                        sInputPointName = sLayerName
                    End If
                End If
            Next

            If (sInputPointName = "") Then
                nError = 1
                sMessage = sMessage & vbCrLf & "1 input layer is needed for the input point."
                GoTo JUMP
            End If

            Dim pApLayer As ApLayer = pApLayers.GetApLayerByTagName(sInputPointName)
            If pApLayer Is Nothing Then
                nError = 1
                sMessage = sMessage & vbCrLf & "Point extraction cannot be performed. Input Point Layer is not defined in the XML."
                GoTo JUMP
            End If

            Dim pInputPointFeatureClass As IFeatureClass = CType(pApLayer.pLayer, IFeatureLayer).FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pInputPointFeatureClass)

            Dim pDrainIDField As ApField = pApLayer.Fields.GetApFieldByTagName("DRAINID")

            nStep = 5

            Dim pFeature As IFeature
            Dim pMFeature As IFeature = DirectCast(dSupportingData.GetValue("MFEATURE"), IFeature)

            Dim DrainIDIndex As Short


            ' Picks MFEATURE's identifier: DRAINID when the field exists and holds a value,
            ' otherwise HYDROID; for example DRAINID 0 with HYDROID 77 uses 0, since only an empty
            ' value triggers the switch.
            DrainIDIndex = pMFeature.Class.FindField("DRAINID")
            If (DrainIDIndex < 0) Then
                DrainIDIndex = pMFeature.Class.FindField("HYDROID")
            Else
                Dim HydroID As Object = pMFeature.Value(DrainIDIndex)
                If ("" & HydroID = "") Then
                    DrainIDIndex = pMFeature.Class.FindField("HYDROID")
                End If
            End If

            ' If the chosen field is missing, index -1 throws into Catch; an empty value ends with
            ' a message that names the watershed's OID.
            Dim HydroID2 As Object = pMFeature.Value(DrainIDIndex)
            If ("" & HydroID2 = "") Then
                nError = 1
                sMessage = sMessage & vbCrLf & "DrainID and HydroID fieldS are not populated for watershed with OID " & pMFeature.OID & "."
                GoTo JUMP
            End If
            nStep = 6

            pQueryFilter = New QueryFilterClass
            ' A single search with no fallback; the unquoted identifier again assumes a numeric
            ' DrainID.
            pQueryFilter.WhereClause = "DrainID = " & HydroID2 & ""
            pFeatureCursor = pInputPointFeatureClass.Search(pQueryFilter, False)
            pFeature = pFeatureCursor.NextFeature

            If pFeature Is Nothing Then
                nError = 1
                ' This message is appended to any accumulated MSG text.
                sMessage = sMessage & vbCrLf & "No corresponding watershed point found for watershed " & HydroID2 & "."
                GoTo JUMP
            End If

            nStep = 7
            Dim pParams As dCollection = pApField.GetAdditionalParams("", ";", "=", False)
            Dim pNewPoint As IPoint = New PointClass
            pNewPoint = DirectCast(pFeature.ShapeCopy, IPoint)


            Dim pSpRefFactory As ISpatialReferenceFactory
            pSpRefFactory = New SpatialReferenceEnvironmentClass


            pParams = pApField.GetAdditionalParams("", ";", "=", False)
            If pParams IsNot Nothing Then
                sPrjFileName = pParams.GetValueString("PROJECTIONFILENAME", "")
            End If

            ' Same path resolution as Evaluate; an unresolved file leaves the point in the feature
            ' class's coordinate system.
            If (sPrjFileName <> "") Then
                If DoesFileExist(sPrjFileName) Then
                    'projection is defined as an absolute path
                    pSpRef = pSpRefFactory.CreateESRISpatialReferenceFromPRJFile(sPrjFileName)
                Else
                    Dim sAppPath As String = dSupportingData.GetValueString("APPPATH", "")
                    If (DoesFileExist(sAppPath & "\" & sPrjFileName)) Then
                        'projection is defined relative to the cstore path
                        pSpRef = pSpRefFactory.CreateESRISpatialReferenceFromPRJFile(sAppPath & "\" & sPrjFileName)
                    End If
                End If
            End If

            Dim pGeoDataset As IGeoDataset = DirectCast(pInputPointFeatureClass, IGeoDataset)

            pNewPoint.SpatialReference = pGeoDataset.SpatialReference

            Dim pOutputPoint As IPoint = pNewPoint

            If pSpRef IsNot Nothing Then
                pOutputPoint = GeometryHelper.projectGeo(DirectCast(pNewPoint, IGeometry2), pSpRef, "", "")
            End If

            ' Stored value is the Y of the projected point, or of the unprojected copy when no
            ' projection file resolved.
            pApField.Value = pOutputPoint.Y

            ' Step 13 is only reached after the value is stored, so it never appears in an error
            ' message.
            nStep = 13
            lRet = 0

        Catch ex As Exception
            If nError = 0 Then
                If sMessage = "" Then
                    sMessage = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & nStep & "."
                Else
                    sMessage = sMessage & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & nStep & "."
                End If
            End If
            lRet = 1
        Finally
            ' Releases the single cursor and filter on every path, including the GoTo exits.
            If pFeatureCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If pQueryFilter IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If
        End Try
' Writes MSG back and converts any check failure into a return of 1, exactly as in Evaluate.
JUMP:
        dSupportingData.SetValue(sMessage, "MSG")
        If nError <> 0 Then lRet = 1
        GetGlobalParameter = lRet

    End Function
End Class
