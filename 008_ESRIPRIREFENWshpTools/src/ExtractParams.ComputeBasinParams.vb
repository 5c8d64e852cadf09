' Computes watershed basin parameters for one watershed polygon and, when a separate master
' feature OID is given, aggregates global parameters into that master feature from related
' hydrologic-unit polygons. ComputeBasinParams first finds the watershed layer, the configured
' parameter fields, the data paths and the workspaces. It then expands the comma-separated list of
' requested parameters with their related parameters and binds the raster and vector layers each
' one needs. Local values come from one ExtParametersByFeatureG call on a shared ExtractParams
' instance, fed by a dictionary of context values that custom operators also read and write.
' Global values are then derived per parameter from the XML GlobalParameter node. Status and
' formatted values go back through htParams, and any edit session opened on a remote database is
' closed in Finally.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices

Partial Public Class ExtractParams
    'Compute Basin Params
    Public Shared Function ComputeBasinParams(ByVal pMap As IMap, ByVal lOID As Long, ByVal mOID As Long, ByVal LayerName As String, ByVal sParams As String, ByRef htParams As Hashtable, ByRef sHucIndex As String, Optional ByRef messages As IGPMessages = Nothing, Optional ByRef bMissingParameter As Boolean = False, Optional ByVal tmpdir As String = "", Optional ByRef sMessage As String = "", Optional ByRef workspacedir As String = "") As Boolean
        ' Start time in ticks. The Finally block passes it to the timing output when ApDebug bit 8
        ' or bit 1 is set; the 10000000 used there is the number of .NET ticks in one second.
        Dim dCompBasinParamsMsec As Long = Date.Now.Ticks
        ' Stays 0 on the path that completes and is written as RETURNCODE at the end; it is set to
        ' 3 only just before the exit for a missing ApFields node.
        Dim retcode As Integer = 0
        ' Stays False until every step has run. Early exits jump to InitExit30 past the final
        ' assignment, so the function returns its default False for them.
        Dim result As Boolean
        ' Becomes True only after the whole inner block completes. Finally passes it as the save
        ' flag when closing the edit session, so an exception or early exit closes the session
        ' with False.
        Dim bEdited As Boolean
        Dim ApDebug As Integer
        Dim aFields As ApFields
        Dim pWatershedApLayer As ApLayer
        Dim pWshLayer As IFeatureLayer
        Dim pVectorWorkspace As IWorkspace
        Dim pGlobalWorkspace As IWorkspace
        Dim pHUCPoly As IFeatureClass
        Dim pSpatialRel As ISpatialFilter
        Dim pFeatureCursor As IFeatureCursor
        Dim pLocalWorkspace As IFeatureWorkspace
        Dim pLocalDictionary As dCollection
        Dim pWorkspaceEdit As IWorkspaceEdit
        Dim pZonalRaster As IRaster
        Dim sCustOpName As String
        Dim pRelatedOIDList As dCollection
        Dim sRelatedOIDs As String
        Dim pRelFCursor As IFeatureCursor
        Dim sInputField As String
        Dim sInputField1 As String
        Dim sInputField2 As String
        Dim sOutputField As String
        Dim sWeightedField As String
        Dim sOperation As String
        Dim sFormat As String
        Dim pcLayer As ILayer
        Dim pRasWorkspace As IWorkspace
        Dim sParamArray() As String
        Dim sMissingMsg As String
        ' Records which kind of edit session was opened, so that Finally closes it the same way.
        Dim bStartMultiuserEditingCalled As Boolean
        Dim pTmpWks As IWorkspace
        Dim sTempWshGeo As String

        Dim pProgMgr As ApProgworkMgr
        Dim ParamFields As System.Xml.XmlNode
        Dim pFields As ApFields
        Dim tempApFields As ApFields
        Dim pFeatureClass As IFeatureClass
        Dim pFeature As IFeature
        Dim pMFeature As IFeature
        Dim pCUFeature As IFeature
        Dim bGlobalWatershedLayer As Boolean = False
        Dim pField As ApField
        Dim listSumGrids As ApLayers
        Dim pFieldLayers As ApLayers
        Dim pTargetLayer As ApLayer
        Dim TargetApLayer As ApLayer
        Dim sDataPath As String
        Dim DataPath As String
        Dim sGlobalDataPath As String
        Dim sRasterPath As String
        Dim sVectorPath As String
        Dim pPolygon As IPolygon
        Dim pGlobalLayers As ApLayers
        Dim pApLayer As ApLayer
        Dim pCentroid As IPoint
        Dim pSpatialReference As ISpatialReference2
        Dim ptRelFeature As IFeature
        Dim i As Integer = 0
        Dim sLocalGDB As String
        Dim pRasterWorkspace As IRasterWorkspace
        Dim IwshGeoWorkspace As IRasterWorkspace
        Dim dParam As WshParam
        Dim IwsOpkey As IWSHParamOp
        Dim StdOut As dCollection
        Dim pParamGridLayerLayer As IRasterLayer
        Dim pExtractParams As ExtractParams
        Dim sDatasetName As String
        Dim CustField1 As dCollection
        Dim pWorkspace As IWorkspace
        Dim pGResultWorkspace As IWorkspace
        Dim pWorkspaceEdit2 As IMultiuserWorkspaceEdit
        Dim pDataset As IDataset
        Dim pRasterGeoDs As IGeoDataset
        Dim pRasLayer As IRasterLayer
        Dim pRasterProps As IRasterProps
        Dim dCellSize As Double
        Dim strErr As String
        Dim lReturnOIDs As Long
        Dim pQueryFC As IQueryFilter
        Dim iOutIndex As Integer
        Dim lInIndex As Integer
        Dim pGlobalParamNode As System.Xml.XmlNode
        Dim pParamNode As System.Xml.XmlNode
        Dim pAttribute As System.Xml.XmlAttribute
        Dim pAttributes As System.Xml.XmlNamedNodeMap
        Dim lRetVal As Long
        Dim sValue As String
        ' Keyed by tag: every requested tag plus the related tags added during expansion. Later
        ' loops use it to decide which fields are required and which global parameters to compute.
        Dim sParamList As New dCollection
        ' Keyed by tag: every required parameter that has a Parameter node under GlobalParameter.
        ' Tags requested but absent here are cleared after the global aggregation.
        Dim sGlobalParamList As New dCollection
        Dim sParamCount As String
        Dim pRelField As ApField
        Dim pRelParamField As ApField
        Dim pAddedFields As ApFields
        Dim cApFields As ApFields
        Dim fldTemp As ApField
        Dim pAllFields As ApFields
        Dim bCustomTypeOpFound As Boolean
        Dim pHUCPolyLayer As ApLayer
        Dim bStandardParams As Boolean
        Dim pFLayer As IFeatureLayer
        Dim ParamsNotToDisp As Hashtable
        Dim sFieldTemp As String
        Dim pTargetLayers As ApLayers
        Dim obj1 As Object
        Dim fldNew As ApField
        Dim pSpatialReference2 As ISpatialReference2
        Dim pInComingspatialReference As ISpatialReference
        Dim gResWorkspace As String
        Dim pGeoDataset As IGeoDataset
        Dim pZonalApLayer As ApLayer
        Dim pZonalRD As IRasterDataset
        Dim dSearchToleranceNumCells As Double
        Dim dSearchDistance As Double
        Dim sMsgLocal As String
        Dim pRelParamLayer As ApLayer
        Dim pRelRelField As ApField
        Dim pRelRelParamField As ApField
        Dim pRD As IRasterDataset
        Dim pParamRaster As IRaster
        Dim oConvResult As Object
        Dim sWSHParamDelimiter As String
        Dim pNewFields As ApFields
        Dim bInputFieldMissing As Boolean
        Dim bInput1Missing As Boolean
        Dim bInput2Missing As Boolean
        Dim bWeightMissing As Boolean
        Dim sParamName As String
        Dim sKey As String
        Dim sGlobalMsg As String
        Dim sConversion As String

        Try
            result = False

            'ApDbug is used for timing messages
            Try
                ' Bitmask of debugging switches read from htParams: bit 8 writes paths and layer
                ' lists into htParams, and bit 1 writes layer and timing lines to the log. Any
                ' failure while reading it leaves all switches off.
                ApDebug = ApConfigBasic.HashtableGetInteger(htParams, "ApDebug", 0)
            Catch ex1 As Exception
                ApDebug = 0
            End Try

            ' Created here so that later RETURNCODE, RETURNMSG and value writes always have a
            ' table; the caller receives it through the ByRef argument.
            If htParams Is Nothing Then htParams = New Hashtable
            ' TARGETLAYERS may supply the GlobalWatershed layer used as a fallback below and the
            ' zonalraster layer used for the cell size; it may be Nothing.
            pTargetLayers = ApConfigBasic.HashtableGetValue(htParams, "TARGETLAYERS", Nothing, True)
            pProgMgr = ApConfigWork.apProgMgr
            If Not pMap Is Nothing Then ApConfigBasic.HashtableAddValue(htParams, "MapName", pMap.Name, False)

            ' The ApFields node under WshParams defines every parameter field. Without it nothing
            ' can be computed, so the call records ConfigNodeNotFound and exits.
            ParamFields = pProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", ApConfigWork.K_Fields & "[@TagName='ApFields']", "", "")
            If ParamFields Is Nothing Then
                retcode = 3
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydro.ApHydroConfig.EnumReturns.ConfigNodeNotFound, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "ApFields node not found for function WshParams and configuration node " & ApHydro.ApConfig.ConfigNodeName("") & ".", False)
                ApHydro.ApConfig.Write2Log("ComputeBasinParams: ApFields node not found.", True, -1, True, "", Nothing)
                GoTo InitExit30
            Else
                pFields = pProgMgr.GetApFields(ParamFields)
            End If

            Try
                'If the layer name provided, we will try to get this layer. If pMap is Nothing, we
                'need to try to get the layer from the target layers. Otherwise, we need to return
                'an error if the watershed layer is not found
                If Not pMap Is Nothing Then
                    ' The map is searched by layer name and then by dataset name. A layer that is
                    ' found but whose data source is not valid is treated as not found.
                    pWshLayer = pProgMgr.pUtils.GetpLayerByName(pMap, LayerName, False)
                    If pWshLayer Is Nothing Then pWshLayer = pProgMgr.pUtils.GetpLayerByDatasetName(pMap, LayerName, "")
                    bGlobalWatershedLayer = True
                    If pWshLayer Is Nothing Then 'Layer not found
                        bGlobalWatershedLayer = False
                    Else
                        If pWshLayer.Valid = False Then 'Layer found but file not found
                            bGlobalWatershedLayer = False
                        End If
                    End If
                End If
                'pMap might be Nothing, try to use the GlobalWatershed layer parameter
                If Not bGlobalWatershedLayer Then
                    bGlobalWatershedLayer = True
                    pTargetLayers = ApConfigBasic.HashtableGetValue(htParams, "TARGETLAYERS", Nothing, True)
                    If Not pTargetLayers Is Nothing Then
                        pWatershedApLayer = pTargetLayers.GetApLayerByTagName("GlobalWatershed")
                        If Not pWatershedApLayer Is Nothing Then pWshLayer = pWatershedApLayer.pLayer
                        If pWshLayer Is Nothing Then 'Layer not found
                            bGlobalWatershedLayer = False
                        Else
                            If pWshLayer.Valid = False Then
                                bGlobalWatershedLayer = False
                            End If
                        End If
                    Else
                        bGlobalWatershedLayer = False
                    End If
                End If
                ' Neither source gave a usable layer, so LayerNotFound is recorded and the call
                ' exits returning False.
                If Not bGlobalWatershedLayer Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydro.ApHydroConfig.EnumReturns.LayerNotFound, False)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "ComputeBasinParams: Watershed layer not found.", False)
                    ApHydro.ApConfig.Write2Log("ComputeBasinParams: Watershed layer not found.", False, -1, True, "", Nothing)
                    GoTo InitExit30
                End If
                pFeatureClass = pWshLayer.FeatureClass
                ' lOID selects the feature whose shape is analysed; mOID selects the feature that
                ' receives aggregated values. When they are equal, both variables point to one
                ' feature and the global aggregation further down is skipped.
                pFeature = pFeatureClass.GetFeature(lOID)
                If lOID <> mOID Then
                    pMFeature = pFeatureClass.GetFeature(mOID)
                Else
                    pMFeature = pFeature
                End If

                'Get a collection of parameters to be edited
                If pMFeature.Fields.FindField("Edited") > -1 Then
                    obj1 = pMFeature.Value(pMFeature.Fields.FindField("Edited"))
                    If IsNumeric(obj1) Then
                        If CDbl(obj1) = 1 Then
                            ParamFields = ApConfigWork.apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", ApConfigWork.K_Fields & "[@TagName='Edited']", "", "")
                            If Not ParamFields Is Nothing Then
                                tempApFields = ApConfigWork.apProgMgr.GetApFields(ParamFields)
                                If Not tempApFields Is Nothing Then
                                    aFields = New ApFields
                                    For Each fldTemp In pFields.Values
                                        If Not tempApFields.GetApFieldByTagName(fldTemp.TagName) Is Nothing Then
                                            fldNew = tempApFields.GetApFieldByTagName(fldTemp.TagName)
                                            aFields.Add(fldNew, fldNew.TagName)
                                        Else
                                            aFields.Add(fldTemp, fldTemp.TagName)
                                        End If
                                    Next fldTemp
                                End If
                            End If
                        End If
                    End If
                End If
                If aFields Is Nothing Then
                    aFields = pFields
                End If

                If Not pMap Is Nothing Then pSpatialReference2 = pMap.SpatialReference

                ' A HUC index passed by the caller wins; otherwise the watershed feature's HUCID
                ' attribute is used. If both are empty, the index is looked up below from the
                ' polygon's centroid.
                If sHucIndex = "" Then
                    sHucIndex = pProgMgr.pUtils.GetValue(pFeature, "HUCID")
                End If

                'Open Workspace
                sDataPath = pProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "GlobalPointDelineation", "DataPath", "", "")

                ' Adds a trailing backslash unless the path is empty or already ends with one; for
                ' example, "root" becomes "root\" and "root\" stays unchanged.
                DataPath = IIf(sDataPath = "" OrElse Right(sDataPath, 1) = "\", sDataPath, sDataPath & "\")

                ' A base data path that is set but does not exist ends the call. An exception
                ' raised while checking is swallowed and processing continues.
                If DataPath <> "" Then
                    Try
                        If IO.Directory.Exists(DataPath) = False Then
                            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "DataPath " & sDataPath & " is not valid.", True)
                            ApHydro.ApConfig.Write2Log("DataPath_ERR: DataPath is not valid.", True, -1, True, "", Nothing)
                            GoTo InitExit30
                        End If
                    Catch ex2 As Exception
                    End Try
                End If

                sGlobalDataPath = pProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "GlobalPointDelineation", "GlobalDataPath", "", "")

                ' The global workspace is opened only when configured. Its absence ends the call
                ' only when GLOBALLAYERS is not already supplied in htParams.
                If sGlobalDataPath <> "" Then pGlobalWorkspace = pProgMgr.pUtils.OpenFeatureWorkspace(sGlobalDataPath)
                sRasterPath = ApConfigBasic.HashtableGetString(htParams, "RASTERDATAPATH", "")
                ' Without a caller value, the configured raster path gets a trailing backslash and
                ' is cached in htParams for later calls. An empty configured value becomes a
                ' single backslash.
                If sRasterPath = "" Then
                    sRasterPath = pProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", "RASTERDATAPATH", "", "")
                    sRasterPath = IIf(Right(sRasterPath, 1) = "\", sRasterPath, sRasterPath & "\")
                    ApConfigBasic.HashtableAddValue(htParams, "RASTERDATAPATH", sRasterPath, False)
                End If
                sVectorPath = ApConfigBasic.HashtableGetString(htParams, "VECTORDATAPATH", "")
                ' Same caching for the vector path, without adding a backslash; its workspace is
                ' opened only when the path is non-empty.
                If sVectorPath = "" Then
                    sVectorPath = pProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", "VECTORDATAPATH", "", "")
                    ApConfigBasic.HashtableAddValue(htParams, "VECTORDATAPATH", sVectorPath, False)
                End If
                If sVectorPath <> "" Then pVectorWorkspace = pProgMgr.pUtils.OpenFeatureWorkspace(sVectorPath)

                ' A caller can supply the global layer definitions in GLOBALLAYERS. Otherwise they
                ' are read from the GlobalPointDelineation configuration, which needs the global
                ' workspace; that workspace object is then stored in htParams under
                ' GlobalDataPath.
                pGlobalLayers = ApConfigBasic.HashtableGetValue(htParams, "GLOBALLAYERS", Nothing, True)
                If pGlobalLayers Is Nothing Then
                    If pGlobalWorkspace Is Nothing Then
                        ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot load global workspace """ & sGlobalDataPath & """." & vbCrLf & "Check configuration for node " & ApHydro.ApConfig.ConfigNodeName("") & ", ApFunction GlobalPointDelineation and parameter GlobalDataPath.", True)
                        ApHydro.ApConfig.Write2Log("GlobalDataPath_ERR: Cannot load global Workspace from " & sGlobalDataPath & ".", True, -1, True, "", Nothing)
                        GoTo InitExit30
                    Else
                        ApConfigBasic.HashtableAddValue(htParams, "GlobalDataPath", pGlobalWorkspace, True)
                    End If
                    ParamFields = pProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName(""), "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='GlobalLayers']", "", "")
                    If Not ParamFields Is Nothing Then
                        pGlobalLayers = ApConfigWork.apProgMgr.GetApLayers(ParamFields, "TagName")
                    End If
                End If

                If pGlobalLayers Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot find node ApLayers(GlobalLayers) under function GlobalPointDelineation for configuration " & ApHydro.ApConfig.ConfigNodeName("") & ".", True)
                    ApHydro.ApConfig.Write2Log("Cannot find node ApLayers(GlobalLayers) under function GlobalPointDelineation for configuration " & ApHydro.ApConfig.ConfigNodeName("") & ".", True, -1, True, "", Nothing)
                    GoTo InitExit30
                End If
                ' The cataloging-unit polygons come from the HUCPoly layer when configured and
                ' from CUPolygon otherwise. The feature class is opened from the global workspace
                ' under the layer's trimmed name.
                pHUCPolyLayer = pGlobalLayers.GetApLayerByTagName("HUCPoly")
                If pHUCPolyLayer Is Nothing Then
                    pHUCPolyLayer = pGlobalLayers.GetApLayerByTagName("CUPolygon")
                End If
                pApLayer = pHUCPolyLayer 'use either HUCPoly or CUPolygon
                If Not (pHUCPolyLayer Is Nothing) Then
                    pHUCPoly = pProgMgr.pUtils.OpenFeatureClass(pGlobalWorkspace, Trim(pApLayer.Name))
                End If

                If pHUCPoly Is Nothing Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Cannot find the Cataloging Unit Polygon layer.", True)
                    ApHydro.ApConfig.Write2Log("Cannot find the Cataloging Unit Polygon layer.", True, -1, True, "", Nothing)
                    GoTo InitExit30
                End If
                ' A new FeatureLayer wraps the opened class so that pHUCPolyLayer.pLayer is usable
                ' by the later steps and by custom operators, which receive this layer as
                ' HUCPOLYLAYER.
                pFLayer = New FeatureLayer
                pFLayer.FeatureClass = pHUCPoly
                pHUCPolyLayer.pLayer = pFLayer
                pSpatialReference = CType(pHUCPoly, IGeoDataset).SpatialReference
                ' ShapeCopy gives a separate geometry, so projecting it below does not alter the
                ' stored feature's shape.
                pPolygon = pFeature.ShapeCopy
                pInComingspatialReference = pFeature.ShapeCopy.SpatialReference

                ' The polygon is projected into the HUC polygons' spatial reference so that the
                ' centroid search runs in the same coordinates as the HUC polygons.
                pPolygon = CType(ApHydro.GeometryHelper.projectGeo(pPolygon, pSpatialReference, "", ""), IPolygon) 'Set the Polygon's Projection to CU's Projection
                ' LOCALPROJECTION is added only when both spatial references exist and their names
                ' differ. Code reading the shared dictionary can use its presence to tell that the
                ' watershed was reprojected.
                If Not pInComingspatialReference Is Nothing And Not pSpatialReference Is Nothing Then
                    If pInComingspatialReference.Name <> pSpatialReference.Name Then
                        If pLocalDictionary Is Nothing Then
                            pLocalDictionary = New dCollection
                        End If
                        pLocalDictionary.Add(pSpatialReference, "LOCALPROJECTION")
                    End If
                End If

                ' The projected centroid is intersected with the HUC polygons, and the Name of the
                ' first polygon hit becomes the HUC index. No hit leaves the index empty, and then
                ' no per-HUC path is derived.
                If sHucIndex = "" Then
                    pCentroid = CType(pPolygon, IArea).Centroid
                    pSpatialRel = New SpatialFilter
                    pSpatialRel.GeometryField = pHUCPoly.ShapeFieldName
                    pSpatialRel.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    pSpatialRel.Geometry = pCentroid
                    pFeatureCursor = pHUCPoly.Search(pSpatialRel, False)
                    pCUFeature = pFeatureCursor.NextFeature

                    If Not (pCUFeature Is Nothing) Then
                        sHucIndex = If(pProgMgr.pUtils.GetValue(pCUFeature, "Name"), "")
                    End If
                End If

                ' Example: with DataPath "root\" and HUC index "12", DataPath becomes "root\12"
                ' and the local geodatabase checked below is "root\12\12.gdb".
                If sHucIndex <> "" Then
                    DataPath = DataPath & sHucIndex 'Append HUCID to DataPath, if exists
                End If
                sLocalGDB = ""
                ' A missing per-HUC folder does not end the call. The text is added to sMessage,
                ' on a new line if sMessage already has text, and also to RETURNMSG, and sLocalGDB
                ' stays empty so no local vector workspace is opened.
                If DataPath <> "" Then
                    Try
                        If IO.Directory.Exists(DataPath) = False Then
                            If sMessage = "" Then
                                sMessage = "DataPath huc index path " & DataPath & " is not valid."
                            Else
                                sMessage = sMessage & vbCrLf & "DataPath huc index path " & DataPath & " is not valid."
                            End If
                            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "DataPath " & sDataPath & " is not valid.", True)
                        Else
                            sLocalGDB = DataPath & "\" & sHucIndex & ".gdb"
                        End If
                    Catch ex3 As Exception
                    End Try
                End If

                'Open Workspace
                pRasterWorkspace = pProgMgr.pUtils.OpenRasterWorkspace(sRasterPath)
                ' The per-HUC raster workspace; DATASET rasters named in the field definitions are
                ' opened from its path.
                IwshGeoWorkspace = pProgMgr.pUtils.OpenRasterWorkspace(DataPath)
                ' A file geodatabase is tried first; if it does not open, a personal geodatabase
                ' with the same base name and an .mdb extension is tried.
                If sLocalGDB <> "" Then
                    pLocalWorkspace = pProgMgr.pUtils.OpenVectorWorkSpace(sLocalGDB, 0)
                    If pLocalWorkspace Is Nothing Then
                        sLocalGDB = DataPath & "\" & sHucIndex & ".mdb"
                        pLocalWorkspace = pProgMgr.pUtils.OpenAccessWorkSpace(sLocalGDB, 0)
                    End If
                End If

                ' Debug bit 8 logs the resolved paths and HUC index.
                If (ApDebug And 8) = 8 Then
                    sFieldTemp = "DataPath=" & sDataPath & vbCrLf & "DataPathLocalV=" & sLocalGDB & vbCrLf & "DataPathLocal=" & DataPath & vbCrLf & "DataPathGlobal=" & sGlobalDataPath & "HUCINDEX=" & sHucIndex & vbCrLf & "RasterPath=" & sRasterPath & vbCrLf & "VectorPath=" & sVectorPath
                    ApHydro.ApConfig.Write2Log(sFieldTemp, False, -1, True, "", Nothing)
                End If

                ' pApLayer still holds the HUC polygon layer chosen above, so its field indexes
                ' are refreshed against the opened class. The class is also stored in htParams
                ' under HUCPoly.
                pApLayer.Fields.UpdateFieldsIndex(pHUCPoly)
                ApConfigBasic.HashtableAddValue(htParams, "HUCPoly", pHUCPoly, False)
                ' listSumGrids gathers every layer the computation needs, keyed by tag. It starts
                ' with HUCEdge, HUCJunction and ExcludePoly when they are configured and grows
                ' with the layers of each required field; all of them are bound to data together
                ' further down.
                listSumGrids = New ApLayers
                pApLayer = pGlobalLayers.GetApLayerByTagName("HUCEdge")
                If Not pApLayer Is Nothing Then
                    listSumGrids.Add(pApLayer, pApLayer.TagName)
                End If
                pApLayer = pGlobalLayers.GetApLayerByTagName("HUCJunction")
                If Not pApLayer Is Nothing Then
                    listSumGrids.Add(pApLayer, pApLayer.TagName)
                End If
                pApLayer = pGlobalLayers.GetApLayerByTagName("ExcludePoly")
                If Not pApLayer Is Nothing Then
                    listSumGrids.Add(pApLayer, pApLayer.TagName)
                End If

                If (ApDebug And 8) = 8 Then
                    ApConfigBasic.HashtableAddValue(htParams, "DataPath", sDataPath, False)
                    ApConfigBasic.HashtableAddValue(htParams, "GlobalDataPath", sGlobalDataPath, False)
                    ApConfigBasic.HashtableAddValue(htParams, "HUCID", sHucIndex, False)
                End If

                pAddedFields = New ApFields
                cApFields = New ApFields
                ' Splits the comma-separated request into sParamArray and returns the count as a
                ' string. For example, "A, B" gives "2", and the trimmed entries "A" and "B" are
                ' used.
                sParamCount = ApConfigWork.apProgMgr.pUtilsSup.StringParser(sParams, ",", sParamArray)
                pAllFields = aFields
                If CDbl(sParamCount) > 0 Then
                    For i = 0 To CInt(CDbl(sParamCount) - 1)
                        sParamList.Add(Trim(sParamArray(i)), Trim(sParamArray(i)))
                        ' A tag missing from the field definitions sets bMissingParameter and is
                        ' appended to the warning text; the remaining tags are still processed.
                        fldTemp = pAllFields.GetApFieldByTagName(Trim(sParamArray(i)))
                        If fldTemp Is Nothing Then
                            bMissingParameter = True
                            If sMissingMsg = "" Then
                                sMissingMsg = "Parameter(s) not found under XML configuration node ApFunction(WshParams)/" & ApConfigWork.K_Fields & "[@TagName='ApFields']:"
                            End If
                            sMissingMsg = sMissingMsg & " " & Trim(sParamArray(i))
                        ElseIf Not fldTemp.ApLayers Is Nothing AndAlso Not fldTemp.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then
                            pApLayer = fldTemp.ApLayers.GetApLayerByTagName("RelatedParams")
                            If Not pApLayer Is Nothing Then
                                For Each pRelField In pApLayer.Fields.Values
                                    pRelParamField = pAllFields.GetApFieldByTagName(pRelField.TagName)
                                    If Not pRelParamField Is Nothing Then
                                        If Not pRelParamField.ApLayers Is Nothing Then
                                            pRelParamLayer = pRelParamField.ApLayers.GetApLayerByTagName("RelatedParams")
                                            If Not pRelParamLayer Is Nothing Then
                                                For Each pRelRelField In pRelParamLayer.Fields.Values
                                                    pRelRelParamField = pAllFields.GetApFieldByTagName(pRelRelField.TagName)
                                                    If Not pRelRelParamField Is Nothing Then
                                                        pRelRelParamField.Required = True
                                                        cApFields.Add(pRelRelParamField, pRelRelParamField.TagName)
                                                        sParamList.Add(pRelRelParamField.TagName, pRelRelParamField.TagName)
                                                        ' pAddedFields collects related fields that were not
                                                        ' requested. The test is a substring search in the
                                                        ' raw sParams text, so a tag contained in another
                                                        ' requested name counts as requested.
                                                        If InStr(1, sParams, pRelRelParamField.TagName) <= 0 Then
                                                            pAddedFields.Add(pRelRelParamField, pRelRelParamField.TagName)
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                        pRelParamField.Required = True
                                        cApFields.Add(pRelParamField, pRelParamField.TagName)
                                        sParamList.Add(pRelParamField.TagName, pRelParamField.TagName)
                                        If InStr(1, sParams, pRelParamField.TagName) <= 0 Then
                                            pAddedFields.Add(pRelParamField, pRelParamField.TagName)
                                        End If
                                    Else
                                        bMissingParameter = True
                                        If sMissingMsg = "" Then
                                            sMissingMsg = "Parameter(s) not found under XML configuration node ApFunction(WshParams)/" & ApConfigWork.K_Fields & "[@TagName='ApFields']:"
                                        End If
                                        sMissingMsg = sMissingMsg & " " & pRelField.TagName
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
                ' Missing-parameter warnings go to the geoprocessing messages only when a messages
                ' object was supplied.
                If Not messages Is Nothing AndAlso sMissingMsg <> "" Then
                    messages.AddWarning(sMissingMsg)
                End If

                ' Every configured field enters cApFields with Required reset to False. The next
                ' loop sets Required again from sParamList, so only requested and related tags end
                ' up required, whatever flags were set during expansion.
                For Each fldTemp In pAllFields.Values
                    fldTemp.Required = False
                    cApFields.Add(fldTemp, fldTemp.TagName)
                Next

                ' The layers of each required field are added to listSumGrids unless a layer with
                ' the same tag is already there, so an input shared by several parameters appears
                ' once.
                For Each pField In cApFields.Values
                    If "" & sParamList.GetValueString(pField.TagName, "") <> "" Then
                        pField.Required = True
                        pFieldLayers = pField.ApLayers
                        If Not pFieldLayers Is Nothing AndAlso pFieldLayers.Count > 0 Then
                            For Each pTargetLayer In pFieldLayers.Values
                                If listSumGrids.GetApLayerByTagName(pTargetLayer.TagName) Is Nothing Then
                                    listSumGrids.Add(pTargetLayer, pTargetLayer.TagName)
                                End If
                            Next
                        End If
                    End If
                Next

                'ApDebug is the bitwise comparison to the value of 8. It lists the layers used for the computation.
                If (ApDebug And 8) = 8 Then
                    sFieldTemp = ""
                    For Each pApLayer In listSumGrids.Values
                        If sFieldTemp = "" Then
                            sFieldTemp = "cLayerSum " & i & ". " & pApLayer.TagName & vbCrLf
                        Else
                            sFieldTemp = sFieldTemp & "cLayerSum " & i & ". " & pApLayer.TagName & vbCrLf
                        End If
                        i = i + 1
                    Next
                    ApConfigBasic.HashtableAddValue(htParams, "ApLayersSum:", sFieldTemp, False)
                End If

                pDataset = CType(pFeatureClass, IDataset)
                pGeoDataset = CType(pFeatureClass, IGeoDataset)
                ' Results go to the workspace named by TargetLocation in htParams when it opens;
                ' otherwise they go to the watershed feature class's own workspace.
                gResWorkspace = ApConfigBasic.HashtableGetString(htParams, ApConfigWork.K_TargetLocation, "")
                If gResWorkspace = "" Then
                    pGResultWorkspace = pDataset.Workspace
                Else
                    pGResultWorkspace = pProgMgr.pUtils.OpenVectorWorkSpace(gResWorkspace, 0)
                    If pGResultWorkspace Is Nothing Then
                        pGResultWorkspace = pDataset.Workspace
                    End If
                End If

                ' Every workspace is passed so that each entry of listSumGrids can be bound to its
                ' data. The return value is stored in i and not tested.
                i = ApHydro.ApHydroConfig.SetpLayer4ApLayers(listSumGrids, pMap, DataPath, sRasterPath, sLocalGDB, sVectorPath, IwshGeoWorkspace, pRasterWorkspace, pLocalWorkspace, pVectorWorkspace, pGlobalWorkspace, pGResultWorkspace, htParams, messages, pGeoDataset.SpatialReference, pTargetLayers)

                ' A field's ApLayer entries are separate objects from the listSumGrids entries
                ' with the same tag. Copying pLayer by tag gives each required field's layers the
                ' data bound in the previous step.
                For Each pField In cApFields.Values
                    If pField.Required = True Then
                        pFieldLayers = pField.ApLayers
                        If Not pFieldLayers Is Nothing AndAlso pFieldLayers.Count > 0 Then
                            For Each pTargetLayer In pFieldLayers.Values
                                TargetApLayer = listSumGrids.GetApLayerByTagName(pTargetLayer.TagName)
                                If Not TargetApLayer Is Nothing Then
                                    pTargetLayer.pLayer = TargetApLayer.pLayer
                                End If
                            Next pTargetLayer
                        End If
                    End If
                Next pField

                ' With debug bit 1 and WebDebug bit 1, each required field's layers are logged by
                ' name, along with whether they still have no data bound.
                If (ApDebug And 1) = 1 Then
                    i = 0
                    For Each pField In cApFields.Values
                        If pField.Required = True Then
                            pFieldLayers = pField.ApLayers
                            If Not pFieldLayers Is Nothing AndAlso pFieldLayers.Count > 0 Then
                                For Each pTargetLayer In pFieldLayers.Values
                                    If (ApConfigBasic.WebDebug And 1) = 1 Then
                                        ApHydro.ApConfig.Write2Log(i & ". " & pTargetLayer.Name & ", " & (pTargetLayer.pLayer Is Nothing), True, -1, True, "", Nothing)
                                        i = i + 1
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If

                ' One instance performs both the local extraction and the global aggregation. It
                ' is also placed in the dictionary as EXTRACTPARAMS, so custom operators reach the
                ' same object.
                pExtractParams = New ExtractParams 'Required for parameters computation
                pExtractParams.isArcGISServer = True

                CustField1 = New dCollection
                pFieldLayers = New ApLayers
                StdOut = New dCollection
                ' The dictionary may already exist because LOCALPROJECTION was added; otherwise it
                ' is created here. It is the shared context handed to ExtParametersByFeatureG and
                ' to custom operators.
                If pLocalDictionary Is Nothing Then
                    pLocalDictionary = New dCollection
                End If
                bStandardParams = False

                ' For those fields with a DISPLAYPARAM parameter that is 0 or false,
                ' add the field name and corresponding display param to the hashtable
                ParamsNotToDisp = ApConfigBasic.HashtableGetValue(htParams, "PARAMSNOTTODISPLAY", Nothing, True)
                If ParamsNotToDisp Is Nothing Then ParamsNotToDisp = New Hashtable

                For Each pField In cApFields.Values
                    If pField.Required Then
                        ' The field's additional parameters are read as a key/value collection;
                        ' DISPLAYPARAM, COMPMETHOD, DATASET, CUSTOPNAME and, later, FORMAT and
                        ' CONVERSION come from it.
                        CustField1 = pField.GetAdditionalParams("", ";", "=", False)
                        sFieldTemp = ""
                        If Not CustField1 Is Nothing Then
                            sFieldTemp = Trim(UCase(CustField1.GetValueString("DISPLAYPARAM", "")))
                            ' After trimming and uppercasing, a value of "0" or "FALSE" hides the
                            ' parameter; the tag and that value are recorded.
                            If sFieldTemp = "0" Or sFieldTemp = "FALSE" Then
                                ApConfigBasic.HashtableAddValue(ParamsNotToDisp, pField.TagName, sFieldTemp, False)
                            End If
                        End If

                        ' Fields that ExtractParams treats as default are skipped here; every
                        ' other required field gets a WshParam.
                        If Not pExtractParams.bIsDefaultField(pField.TagName, Nothing) Then
                            dParam = New WshParam
                            dParam.isArcGISServer = True
                            ' "MEAN" remains only when the field has no additional parameters; a
                            ' collection without a COMPMETHOD entry yields an empty method.
                            sFieldTemp = "MEAN"
                            sDatasetName = ""
                            If Not CustField1 Is Nothing Then
                                sFieldTemp = CStr(CustField1.GetValueString("COMPMETHOD", ""))
                            End If
                            'Get the Composition Method from the XML of the parameters being used.
                            dParam.init(pField.Name, sFieldTemp)
                            ' Methods other than CUSTTYPE need a raster. Sources are tried in
                            ' order: DATASET in the per-HUC raster workspace; a map layer whose
                            ' dataset name matches; DATASET under the base data path; and, failing
                            ' those, the field's first ApLayer if it is a valid raster layer. Each
                            ' success adds dParam to StdOut under its keys.
                            If Trim(UCase(sFieldTemp)) <> Trim(UCase("CUSTTYPE")) Then
                                bCustomTypeOpFound = False
                                ' Set whenever at least one required non-default field uses a
                                ' non-custom method; it is passed on as HASSTANDARDPARAMS.
                                bStandardParams = True
                                If Not CustField1 Is Nothing Then sDatasetName = CStr(CustField1.GetValueString("DATASET", ""))
                                If sDatasetName <> "" Then
                                    pRasWorkspace = IwshGeoWorkspace
                                    pRD = ApConfigWork.apProgMgr.pUtils.OpenRasterDataset(Trim(sDatasetName), pRasWorkspace.PathName, Nothing)
                                    If pRD Is Nothing Then
                                        ' When the dataset is not in the per-HUC workspace, an
                                        ' ApLayer is created under the dataset name so that a map
                                        ' layer with that dataset name can be looked up.
                                        pApLayer = pFieldLayers.Create(sDatasetName, True, ApLayer.ApLayerType.RasterLayer, ApLayer.ApLayerCreation.E_CanCreateOrAppend, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, True)
                                        If Not pMap Is Nothing Then
                                            pcLayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByDatasetName(pMap, Trim(pApLayer.Name), "")
                                            pApLayer.pLayer = pcLayer
                                        End If
                                        If Not pcLayer Is Nothing Then
                                            pParamGridLayerLayer = CType(pApLayer.pLayer, IRasterLayer)
                                            dParam.pRaster = pParamGridLayerLayer.Raster
                                            StdOut.Add(dParam, dParam.sKeys)
                                            bCustomTypeOpFound = True
                                        Else
                                            pRD = ApConfigWork.apProgMgr.pUtils.OpenRasterDataset(Trim(sDatasetName), sDataPath, Nothing)
                                            If Not pRD Is Nothing Then
                                                pParamRaster = pRD.CreateDefaultRaster
                                                dParam.pRaster = pParamRaster
                                                StdOut.Add(dParam, dParam.sKeys)
                                                bCustomTypeOpFound = True
                                            End If
                                        End If
                                    Else
                                        pParamRaster = pRD.CreateDefaultRaster
                                        dParam.pRaster = pParamRaster
                                        StdOut.Add(dParam, dParam.sKeys)
                                        bCustomTypeOpFound = True
                                    End If
                                End If
                                ' The For Each exits on its first pass, leaving pApLayer as the
                                ' field's first layer.
                                If Not bCustomTypeOpFound AndAlso Not pField.ApLayers Is Nothing Then
                                    For Each pApLayer In pField.ApLayers.Values
                                        Exit For
                                    Next
                                    If Not pApLayer Is Nothing Then
                                        If Not pApLayer.pLayer Is Nothing Then
                                            If pApLayer.pLayer.Valid Then
                                                If TypeOf pApLayer.pLayer Is IRasterLayer Then
                                                    pParamGridLayerLayer = CType(pApLayer.pLayer, IRasterLayer)
                                                    dParam.pRaster = pParamGridLayerLayer.Raster
                                                    StdOut.Add(dParam, dParam.sKeys)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' CUSTTYPE fields name a class in CUSTOPNAME that is created at
                                ' run time. An empty name or a failed creation sets Required to
                                ' False, so the field is then skipped by the output-field check,
                                ' the aggregation and the formatting, and bMissingParameter is
                                ' set.
                                sCustOpName = CStr(CustField1.GetValueString("CUSTOPNAME", ""))
                                If Trim(sCustOpName) = "" Then 'Remove from list if required and custom operation is not set
                                    pField.Required = False
                                    ApHydro.ApConfig.Write2Log("ComputParams: Custom operation CUSTOPNAME not defined in the XML for the parameter " & pField.TagName & ". This parameter will not be computed.", False, -1, True, "", Nothing)
                                    bMissingParameter = True
                                    If Not messages Is Nothing Then
                                        messages.AddWarning("Custom operation CUSTOPNAME not defined in the XML for the parameter " & pField.TagName & ". This parameter will not be computed.")
                                    End If
                                Else
                                    Try
                                        IwsOpkey = ApConfigBasic.TryToCreateObject(sCustOpName)
                                    Catch ex4 As Exception
                                        IwsOpkey = Nothing
                                    End Try
                                    Try
                                        ' A name containing WSHPTOOLS9, in any case, is
                                        ' uppercased and that part is replaced by
                                        ' ESRI.PRIREFEN.WshpTools. The retry's result replaces
                                        ' the first attempt's.
                                        If UCase(sCustOpName).Contains("WSHPTOOLS9") = True Then
                                            sCustOpName = Replace(UCase(sCustOpName), "WSHPTOOLS9", "ESRI.PRIREFEN.WshpTools")
                                            IwsOpkey = ApConfigBasic.TryToCreateObject(sCustOpName)
                                        End If
                                    Catch ex5 As Exception
                                        IwsOpkey = Nothing
                                    End Try
                                    If IwsOpkey Is Nothing Then 'Remove from list if required and custom operation is not found
                                        pField.Required = False
                                        ApHydro.ApConfig.Write2Log("ComputeParams: Custom operation " & sCustOpName & " used to compute parameter " & pField.TagName & " not found. This parameter will not be computed.", False, -1, True, "", Nothing)
                                        bMissingParameter = True
                                        If Not messages Is Nothing Then
                                            messages.AddWarning("Custom operation " & sCustOpName & " used to compute parameter " & pField.TagName & " not found. This parameter will not be computed.")
                                        End If
                                    Else
                                        ' The operator is attached to dParam and runs inside
                                        ' ExtParametersByFeatureG.
                                        dParam.pOperator = IwsOpkey
                                        ' Guarded by the MAP key so the context is seeded once.
                                        ' When pMap is Nothing that entry stays Nothing, and the
                                        ' block runs again for each custom field, writing the same
                                        ' values.
                                        If pLocalDictionary.GetValue("MAP") Is Nothing Then
                                            pLocalDictionary.SetValue(pMap, "MAP")
                                            pLocalDictionary.SetValue(ApConfigWork.apProgMgr, "PROGMGR")
                                            pLocalDictionary.SetValue(DataPath, "DataPath")
                                            pLocalDictionary.SetValue(sGlobalDataPath, "GlobalDataPath")
                                            pLocalDictionary.SetValue(pWshLayer, "WATERSHEDFLAYER")
                                            pLocalDictionary.SetValue(lOID, "OID")
                                            pLocalDictionary.SetValue(mOID, "MOID")
                                            pLocalDictionary.SetValue(pHUCPolyLayer, "HUCPOLYLAYER")
                                            pLocalDictionary.SetValue(cApFields, "CAPFIELDS")
                                            sWSHParamDelimiter = ""
                                            sWSHParamDelimiter = pProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "WshParams", "ParameterDelimiter", "", "")
                                            pLocalDictionary.SetValue(sWSHParamDelimiter, WSHPARAMDELIMITER)
                                        End If
                                        ' Custom fields go into StdOut whether or not a raster
                                        ' exists. HASOUTPUT is set to 1 in htParams when any of
                                        ' the field's layers is not marked for input only.
                                        StdOut.Add(dParam, dParam.sKeys)
                                        If Not pField.ApLayers Is Nothing Then
                                            For Each pApLayer In pField.ApLayers.Values
                                                If Not pApLayer.ForInput Then
                                                    ApConfigBasic.HashtableAddValue(htParams, "HASOUTPUT", 1, False)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                ' Because And binds tighter than Or, this reads as Required, or (sParams is
                ' exactly "URBNLCD01,IMPNLCD01" and the tag is one of those two). The same test is
                ' used in the global loop and when returning values.
                For Each pField In cApFields.Values
                    If pField.Required Or sParams = "URBNLCD01,IMPNLCD01" And (UCase(Trim(pField.TagName)) = "URBNLCD01" Or UCase(Trim(pField.TagName)) = "IMPNLCD01") Then
                        ' The output column is located by name and then by alias. If neither is
                        ' found, AllFieldsOk is given the field so the column can be added, and
                        ' the name lookup is repeated.
                        pField.index = pFeatureClass.Fields.FindField(pField.Name)
                        If pField.index < 0 Then
                            pField.index = pFeatureClass.Fields.FindFieldByAliasName(pField.AliasName)
                        End If
                        If pField.index < 0 Then
                            pNewFields = New ApFields
                            pNewFields.Add(pField, pField.TagName)
                            ApConfigWork.apProgMgr.pUtils.AllFieldsOk(ApConfigWork.apProgMgr.pApp, pWatershedApLayer, pNewFields, Nothing, "")
                            pField.index = pFeatureClass.Fields.FindField(pField.Name)
                            If pField.index < 0 Then
                                If Not messages Is Nothing Then
                                    messages.AddWarning("Field " & pField.Name & " not found in " & pWshLayer.Name & ".")
                                End If
                            Else
                                If Not messages Is Nothing Then
                                    messages.AddWarning("Field " & pField.Name & " created in " & pWshLayer.Name & ".")
                                End If
                                ' After a column is added, both features are fetched again so that
                                ' the row objects include the new column.
                                pFeature = pFeatureClass.GetFeature(lOID)
                                If lOID <> mOID Then
                                    pMFeature = pFeatureClass.GetFeature(mOID)
                                Else
                                    pMFeature = pFeature
                                End If
                            End If
                        End If
                    End If
                Next

                ApConfigBasic.HashtableAddValue(htParams, "PARAMSNOTTODISPLAY", ParamsNotToDisp, True)
                ' Without a caller value, the temp folder is TempLocation plus the session time
                ' stamp. For example, "tmp" and "s1" give "tmp\s1". A folder that cannot be
                ' created is dropped in favour of the temp raster workspace from
                ' GetTempRasterWorkspace.
                If tmpdir = "" Then
                    tmpdir = pProgMgr.GetProgramParam(ApHydro.ApConfig.ConfigNodeName(""), "TempLocation", "")
                    If tmpdir <> "" Then
                        tmpdir = IIf(Right(tmpdir, 1) = "\", tmpdir, tmpdir & "\")
                        tmpdir = tmpdir & ApConfigBasic.HashtableGetString(htParams, "SessionTimeStamp", "")
                    End If
                End If
                If tmpdir <> "" AndAlso Not IO.Directory.Exists(tmpdir) Then
                    Try
                        IO.Directory.CreateDirectory(tmpdir)
                    Catch ex6 As Exception
                        tmpdir = ""
                    End Try
                End If
                If tmpdir = "" Then
                    tmpdir = ApHydro.RasterHelper.GetTempRasterWorkspace("")
                End If
                pLocalDictionary.SetValue(bStandardParams, "HASSTANDARDPARAMS")
                pLocalDictionary.SetValue(tmpdir, "TempLocation")

                ' The zonalraster target layer is opened from the per-HUC path and then from the
                ' base path. Any error, including TARGETLAYERS being Nothing, is ignored and
                ' leaves the cell size at 0.
                dCellSize = 0
                Try
                    pZonalApLayer = pTargetLayers("zonalraster")
                    If Not pZonalApLayer Is Nothing Then
                        pZonalRD = ApConfigWork.apProgMgr.pUtils.OpenRasterDataset(pZonalApLayer.Name, DataPath, Nothing)
                        If pZonalRD Is Nothing Then
                            pZonalRD = ApConfigWork.apProgMgr.pUtils.OpenRasterDataset(pZonalApLayer.Name, sDataPath, Nothing)
                        End If
                        If Not pZonalRD Is Nothing Then
                            pRasterGeoDs = CType(pZonalRD.CreateDefaultRaster, IGeoDataset)
                            pRasterProps = CType(pRasterGeoDs, IRasterProps)
                            dCellSize = pRasterProps.MeanCellSize.X
                            pZonalRaster = CType(pRasterGeoDs, IRaster)
                        End If
                    End If
                Catch ex7 As Exception
                End Try

                'Use the raster with the smallest cell size as the zonal raster
                For Each pApLayer In listSumGrids.Values
                    ' A raster with a smaller cell size replaces the current zonal raster, and a
                    ' cell size of 0 means none was found yet. Example: a zonal raster of 30 and
                    ' layers of 10 and 20 leave the size-10 raster as zonal.
                    If pApLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then
                        pRasLayer = CType(pApLayer.pLayer, IRasterLayer)
                        If Not pRasLayer Is Nothing Then
                            pRasterGeoDs = CType(pRasLayer.Raster, IGeoDataset)
                            pRasterProps = CType(pRasterGeoDs, IRasterProps)
                            If dCellSize = 0 Then
                                dCellSize = pRasterProps.MeanCellSize.X
                                pZonalRaster = CType(pRasterGeoDs, IRaster)
                            ElseIf dCellSize > pRasterProps.MeanCellSize.X Then
                                dCellSize = pRasterProps.MeanCellSize.X
                                pZonalRaster = CType(pRasterGeoDs, IRaster)
                            End If
                        End If
                    End If
                Next

                Try
                    ' A missing or non-numeric setting makes CDbl throw and gives 0.5 cells.
                    ' Example: 0.5 × a cell size of 10 gives a search distance of 5 in raster
                    ' units; with no raster found, the distance is 0.
                    dSearchToleranceNumCells = CDbl(pProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName(""), "GlobalPointDelineation", "SearchToleranceNumCells", "", ""))
                Catch ex8 As Exception
                    dSearchToleranceNumCells = 0.5
                End Try
                dSearchDistance = dSearchToleranceNumCells * dCellSize
                pLocalDictionary.SetValue(dSearchDistance, "SEARCHDISTANCE")
                strErr = ""
                ' Operators receive the master feature for writing results and the local feature
                ' for reading the watershed.
                pLocalDictionary.SetValue(pMFeature, "MFEATURE")
                pLocalDictionary.SetValue(pFeature, "LOCALFEATURE")
                pLocalDictionary.SetValue(pExtractParams, "EXTRACTPARAMS")

                'Set up Editing for the batch of param computations
                pDataset = CType(pFeatureClass, IDataset)
                pWorkspace = pDataset.Workspace
                ' An edit session is opened only for a remote database workspace: non-versioned
                ' multiuser editing when supported, otherwise a standard session with one edit
                ' operation. Other workspace types get no session here.
                If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                    pWorkspaceEdit = CType(pWorkspace, IWorkspaceEdit)
                    pWorkspaceEdit2 = CType(pWorkspace, IMultiuserWorkspaceEdit)
                    bStartMultiuserEditingCalled = False
                    If pWorkspaceEdit2.SupportsMultiuserEditSessionMode(esriMultiuserEditSessionMode.esriMESMNonVersioned) Then
                        pWorkspaceEdit2.StartMultiuserEditing(esriMultiuserEditSessionMode.esriMESMNonVersioned)
                        bStartMultiuserEditingCalled = True
                    End If
                    If bStartMultiuserEditingCalled = False Then
                        pWorkspaceEdit.StartEditing(False)
                        pWorkspaceEdit.StartEditOperation()
                    End If
                End If
                ' MSG is reset so that only text written during this run is reported afterwards
                ' and extended for global parameters.
                pLocalDictionary.SetValue("", "MSG")

                ' Temp raster workspace for intermediate rasters; a failure leaves it Nothing.
                Try
                    If tmpdir <> "" Then
                        pTmpWks = pProgMgr.pUtils.OpenRasterWorkspace(tmpdir)
                    End If
                Catch ex9 As Exception
                    pTmpWks = Nothing
                End Try

                ' The per-watershed folder is workspacedir\WshGeo followed by the HYDROID value,
                ' used only when the caller gave workspacedir, HYDROID is numeric and the folder
                ' exists. For example, HYDROID 42 gives "...\WshGeo42".
                If workspacedir <> "" AndAlso pFeatureClass.FindField("HYDROID") > -1 Then
                    sFieldTemp = "" & pFeature.Value(pFeatureClass.FindField("HYDROID"))
                    If IsNumeric(sFieldTemp) Then
                        sTempWshGeo = workspacedir & "\WshGeo" & sFieldTemp
                        If Not IO.Directory.Exists(sTempWshGeo) Then
                            sTempWshGeo = ""
                        End If
                    End If
                End If

                ' Computes every local parameter queued in StdOut over pFeature with the chosen
                ' zonal raster. A failure is logged and warned, but the global step and the value
                ' formatting still run.
                result = pExtractParams.ExtParametersByFeatureG(pFeature, pZonalRaster, cApFields, strErr, StdOut, pLocalDictionary, messages, pTmpWks, sTempWshGeo)
                If Not result Then
                    ApHydro.ApConfig.Write2Log("Compute Local Params: strErr " & strErr, False, -1, True, "", Nothing)
                    If Not messages Is Nothing Then
                        messages.AddWarning("Compute Local Params: strErr " & strErr)
                    End If
                End If
                ' Messages that operators wrote to MSG during the local step are logged and passed
                ' on as a warning.
                sMsgLocal = CStr(pLocalDictionary.GetValueString("MSG", ""))
                If sMsgLocal <> "" Then
                    ApHydro.ApConfig.Write2Log("strlocalmsg= " & sMsgLocal, False, -1, True, "", Nothing)
                    If Not messages Is Nothing Then
                        messages.AddWarning(sMsgLocal)
                    End If
                End If

                'Collect the related hydrologic units for the global aggregation
                If mOID <> lOID Then
                    pRelatedOIDList = New dCollection
                    If pFeatureClass.FindField(WSHRELATEDOIDS) >= 0 Then
                        sRelatedOIDs = "" & pFeature.Value(pFeatureClass.FindField(WSHRELATEDOIDS))
                    End If
                    If sRelatedOIDs <> "" Then
                        Dim sOIDList As String = ""
                        For Each sOID As String In Split(sRelatedOIDs, ",")
                            If IsNumeric(Trim(sOID)) Then
                                If sOIDList <> "" Then sOIDList = sOIDList & ","
                                sOIDList = sOIDList & CLng(Trim(sOID))
                            End If
                        Next
                        pQueryFC = New QueryFilter
                        pQueryFC.WhereClause = pHUCPoly.OIDFieldName & " in (" & sOIDList & ")"
                        pRelFCursor = pHUCPoly.Search(pQueryFC, False)
                        ptRelFeature = pRelFCursor.NextFeature
                        lReturnOIDs = 1
                        Do While Not ptRelFeature Is Nothing
                            pRelatedOIDList.Add(ptRelFeature, CStr(lReturnOIDs))
                            lReturnOIDs = lReturnOIDs + 1
                            ptRelFeature = pRelFCursor.NextFeature
                        Loop
                        ' The cursor is released as soon as it is read; Finally checks it again.
                        If Not pRelFCursor Is Nothing Then
                            Marshal.ReleaseComObject(pRelFCursor)
                            pRelFCursor = Nothing
                        End If
                    End If
                End If
                ' Set even when the list is Nothing, so operators always find the RELATEDHUCSDCOL
                ' key.
                pLocalDictionary.SetValue(pRelatedOIDList, "RELATEDHUCSDCOL")

                'Compute the global parameters
                If lOID <> mOID AndAlso Not pMFeature Is Nothing Then
                    pGlobalParamNode = pProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName(""), "GlobalPointDelineation", "GlobalParameter", "", "")
                    For Each pField In cApFields.Values
                        lRetVal = -1
                        If pField.Required Or sParams = "URBNLCD01,IMPNLCD01" And (UCase(Trim(pField.TagName)) = "URBNLCD01" Or UCase(Trim(pField.TagName)) = "IMPNLCD01") Then
                            pParamNode = pProgMgr.XMLMgr.GetChildNodeByName(pGlobalParamNode, "Parameter[@TagName='" & pField.TagName & "']", True)
                            If Not pParamNode Is Nothing Then
                                bInputFieldMissing = False
                                bInput1Missing = False
                                bInput2Missing = False
                                bWeightMissing = False
                                sParamName = pProgMgr.XMLMgr.GetAttributeValue(pParamNode, "TagName", Nothing)
                                sGlobalParamList.Add(sParamName, sParamName)
                                ' A node may exist for a required field whose tag is not in
                                ' sParamList; such a field is recorded as having a node but is not
                                ' computed.
                                If sParamList.GetValueString(sParamName, "") <> "" Then
                                    pAttributes = pParamNode.Attributes
                                    If Not pAttributes Is Nothing Then
                                        For Each pAttribute In pAttributes
                                            Select Case pAttribute.Name
                                                Case "InputField"
                                                    sInputField = pAttribute.InnerXml
                                                    ' Input fields are checked on the HUC polygon class,
                                                    ' because the aggregation reads the related HUC
                                                    ' features.
                                                    If pHUCPoly.FindField(sInputField) = -1 Then
                                                        bInputFieldMissing = True
                                                    End If
                                                Case "InputField1"
                                                    sInputField1 = pAttribute.InnerXml
                                                    If pHUCPoly.FindField(sInputField1) = -1 Then
                                                        bInput1Missing = True
                                                    End If
                                                Case "InputField2"
                                                    sInputField2 = pAttribute.InnerXml
                                                    If pHUCPoly.FindField(sInputField2) = -1 Then
                                                        bInput2Missing = True
                                                    End If
                                                ' When OutputField is missing on the master feature,
                                                ' the field's Name, AliasName and TagName are tried
                                                ' in that order. If none matches, the miss is logged
                                                ' and sOutputField is left as the field's Name.
                                                Case "OutputField"
                                                    sOutputField = pAttribute.InnerXml
                                                    If pMFeature.Fields.FindField(sOutputField) = -1 Then
                                                        sOutputField = pField.Name
                                                        If pMFeature.Fields.FindField(pField.Name) > -1 Then
                                                            sOutputField = pField.Name
                                                        ElseIf pMFeature.Fields.FindField(pField.AliasName) > -1 Then
                                                            sOutputField = pField.AliasName
                                                        ElseIf pMFeature.Fields.FindField(pField.TagName) > -1 Then
                                                            sOutputField = pField.TagName
                                                        Else
                                                            ApHydro.ApConfig.Write2Log("OutputField " & sOutputField & " not found in layer " & pWshLayer.Name & ".", False, -1, True, "", Nothing)
                                                        End If
                                                    End If
                                                Case "WeightedField"
                                                    sWeightedField = pAttribute.InnerXml
                                                    If pHUCPoly.FindField(sWeightedField) = -1 Then
                                                        bWeightMissing = True
                                                    End If
                                                Case "Operation"
                                                    sOperation = pAttribute.InnerXml
                                                Case "CUSTOPNAME"
                                                    sCustOpName = pAttribute.InnerXml
                                            End Select
                                        Next
                                    End If
                                    ' A missing InputField is ignored for EQUAL, which reads the
                                    ' local feature's class, and for CUSTTYPE. Only the first
                                    ' missing field in this chain is reported, and lRetVal stays
                                    ' -1, so the output is set to null further down.
                                    If bInputFieldMissing And UCase(Trim(sOperation)) <> "EQUAL" And UCase(Trim(sOperation)) <> "CUSTTYPE" Then
                                        ApHydro.ApConfig.Write2Log("InputField " & sInputField & " not found in layer " & pHUCPolyLayer.Name & ".", False, -1, True, "", Nothing)
                                        bMissingParameter = True
                                        If Not messages Is Nothing Then
                                            messages.AddWarning("InputField " & sInputField & " not found in layer " & pHUCPolyLayer.Name & ".")
                                        End If
                                    ElseIf bInput1Missing Then
                                        ApHydro.ApConfig.Write2Log("InputField1 " & sInputField1 & " not found in layer " & pHUCPolyLayer.Name & ".", False, -1, True, "", Nothing)
                                        bMissingParameter = True
                                        If Not messages Is Nothing Then
                                            messages.AddWarning("InputField1 " & sInputField1 & " not found in layer " & pHUCPolyLayer.Name & ".")
                                        End If
                                    ElseIf bInput2Missing Then
                                        ApHydro.ApConfig.Write2Log("InputField2 " & sInputField2 & " not found in layer " & pHUCPolyLayer.Name & ".", False, -1, True, "", Nothing)
                                        bMissingParameter = True
                                        If Not messages Is Nothing Then
                                            messages.AddWarning("InputField2 " & sInputField2 & " not found in layer " & pHUCPolyLayer.Name & ".")
                                        End If
                                    ElseIf bWeightMissing Then
                                        ApHydro.ApConfig.Write2Log("WeightedField " & sWeightedField & " not found in layer " & pHUCPolyLayer.Name & ".", False, -1, True, "", Nothing)
                                        bMissingParameter = True
                                        If Not messages Is Nothing Then
                                            messages.AddWarning("WeightedField " & sWeightedField & " not found in layer " & pHUCPolyLayer.Name & ".")
                                        End If
                                    Else
                                        ApHydro.ApConfig.Write2Log("PAPFIELD " & pField.Name, False, -1, True, "", Nothing)
                                        ' RANGE works over the related HUC features using
                                        ' InputField1 and InputField2.
                                        If UCase(Trim(sOperation)) = "RANGE" Then
                                            lRetVal = pExtractParams.GetGlobalParameterRange(pRelatedOIDList, pMFeature, cApFields, sInputField1, sInputField2, sOutputField, False)
                                        ElseIf UCase(Trim(sOperation)) = "EQUAL" Then
                                            ' EQUAL copies the local feature's input value into
                                            ' the master's output field. A null is copied too, but
                                            ' pField.Value is left unchanged. Both columns must
                                            ' exist for the result to be 0.
                                            iOutIndex = pMFeature.Class.FindField(sOutputField)
                                            lInIndex = pFeature.Class.FindField(sInputField)
                                            lRetVal = -1
                                            If Not lInIndex = -1 And Not iOutIndex = -1 Then
                                                pMFeature.Value(iOutIndex) = pFeature.Value(lInIndex)
                                                If Not IsDBNull(pFeature.Value(lInIndex)) Then
                                                    pField.Value = CStr(pFeature.Value(lInIndex))
                                                End If
                                                lRetVal = 0
                                            End If
                                        ElseIf UCase(Trim(sOperation)) = "CUSTTYPE" Then
                                            ' CUSTTYPE creates the operator named by this node's
                                            ' CUSTOPNAME, with the same WSHPTOOLS9 retry as in the
                                            ' local step. Its GetGlobalParameter fills
                                            ' pField.Value from the shared dictionary.
                                            iOutIndex = pMFeature.Class.FindField(sOutputField)
                                            lRetVal = -1
                                            If iOutIndex <> -1 Then
                                                If Trim(sCustOpName) = "" Then
                                                    ApHydro.ApConfig.Write2Log("Custom operation CUSTOPNAME not defined in the XML for the parameter " & sOutputField & ". This parameter will not be computed.", False, -1, True, "", Nothing)
                                                    bMissingParameter = True
                                                    If Not messages Is Nothing Then
                                                        messages.AddWarning("Custom operation CUSTOPNAME not defined in the XML for the parameter " & sOutputField & ". This parameter will not be computed.")
                                                    End If
                                                Else
                                                    Try
                                                        IwsOpkey = ApConfigBasic.TryToCreateObject(sCustOpName)
                                                    Catch ex10 As Exception
                                                        IwsOpkey = Nothing
                                                    End Try
                                                    Try
                                                        If UCase(sCustOpName).Contains("WSHPTOOLS9") Then
                                                            sCustOpName = Replace(UCase(sCustOpName), "WSHPTOOLS9", "ESRI.PRIREFEN.WshpTools")
                                                            IwsOpkey = ApConfigBasic.TryToCreateObject(sCustOpName)
                                                        End If
                                                    Catch ex11 As Exception
                                                        IwsOpkey = Nothing
                                                    End Try
                                                    If IwsOpkey Is Nothing Then
                                                        ApHydro.ApConfig.Write2Log("Custom operation " & sCustOpName & " used to compute parameter " & sOutputField & " not found. This parameter will not be computed.", False, -1, True, "", Nothing)
                                                        bMissingParameter = True
                                                        If Not messages Is Nothing Then
                                                            messages.AddWarning("Custom operation " & sCustOpName & " used to compute parameter " & sOutputField & " not found. This parameter will not be computed.")
                                                        End If
                                                    ElseIf Not pField Is Nothing Then
                                                        lRetVal = IwsOpkey.GetGlobalParameter(pField, Nothing, Nothing, Nothing, pLocalDictionary)
                                                        If Trim(pField.Value) <> "" Then
                                                            ' CONVERSION is an expression in which the tag name
                                                            ' stands for the value. The whole expression is
                                                            ' uppercased and the tag is replaced by the value
                                                            ' with a dot as the decimal sign. Example:
                                                            ' "drnarea*2.59" with tag DRNAREA and value "1,5"
                                                            ' becomes "1.5*2.59", which evaluates to 3.885.
                                                            sConversion = CStr(pField.GetAdditionalParams("", ";", "=", False).GetValueString("CONVERSION", ""))
                                                            If Trim(sConversion) <> "" Then
                                                                Dim sParamValue As String = If(pField.Value, "")
                                                                sParamValue = Replace(sParamValue, ",", ".")
                                                                sConversion = Replace(UCase(sConversion), UCase(pField.TagName), sParamValue)
                                                                Try
                                                                    ' The expression is first evaluated by VBScript
                                                                    ' through the script control COM object. Any failure
                                                                    ' there falls back to pyeval.py in the application
                                                                    ' folder, which is given the lowercased expression.
                                                                    Dim oScript As Object = CreateObject("MSScriptControl.ScriptControl", "")
                                                                    oScript.Language = "VBScript"
                                                                    oConvResult = oScript.Eval(sConversion)
                                                                    oScript = Nothing
                                                                    pField.Value = CStr(oConvResult)
                                                                Catch ex12 As Exception
                                                                    ' -99999 is the failure marker. If it is still the
                                                                    ' result after the fallback, the value is cleared,
                                                                    ' lRetVal is set to -1 and a warning is issued.
                                                                    oConvResult = -99999
                                                                    If IO.File.Exists(ApConfig.AppPath() & "pyeval.py") Then
                                                                        Dim sScript As String = """" & ApConfig.AppPath() & "pyeval.py"""
                                                                        oConvResult = ApConfigWSHP.runPython("C:\Python27\ArcGIS10.5\Pythonw.exe", sScript & " " & LCase(sConversion))
                                                                    Else
                                                                        oConvResult = -99999
                                                                        If Not messages Is Nothing Then
                                                                            messages.AddWarning("Script " & ApConfig.AppPath() & "pyeval.py does not exist." & vbCrLf & "Expression " & sConversion & " could not be evaluated for parameter " & pField.Name & ".")
                                                                        End If
                                                                    End If
                                                                    pField.Value = CStr(oConvResult)
                                                                    If oConvResult = -99999 Then
                                                                        lRetVal = -1
                                                                        pField.Value = ""
                                                                        bMissingParameter = True
                                                                        If Not messages Is Nothing Then
                                                                            messages.AddWarning("Conversion failed for global parameter " & pField.TagName & ": " & sConversion & ".")
                                                                        End If
                                                                        ApHydro.ApConfig.Write2Log("Conversion failed for global parameter " & pField.TagName & ": " & sConversion & ".", False, -1, True, "", Nothing)
                                                                    End If
                                                                End Try
                                                            End If
                                                            ' The master feature is written only when the
                                                            ' operator produced a non-blank value; otherwise the
                                                            ' operator's return code alone decides the handling
                                                            ' below.
                                                            pMFeature.Value(iOutIndex) = pField.Value
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' Every other operation goes to GetGlobalParameter,
                                            ' which writes into the master's output field. The
                                            ' value is read back from that field only on a 0
                                            ' return with non-empty content.
                                            sGlobalMsg = ""
                                            lRetVal = pExtractParams.GetGlobalParameter(pRelatedOIDList, pFeature, pMFeature, sInputField, sOutputField, sWeightedField, sOperation, False, sGlobalMsg)
                                            If sGlobalMsg <> "" Then
                                                ApHydro.ApConfig.Write2Log("GetGlobalParameter=" & lRetVal & " Error: " & sGlobalMsg, False, -1, True, "", Nothing)
                                                If Not messages Is Nothing Then
                                                    messages.AddMessage("GetGlobalParameter=" & lRetVal & " Error: " & sGlobalMsg)
                                                End If
                                            End If
                                            iOutIndex = pMFeature.Class.FindField(sOutputField)
                                            If iOutIndex <> -1 AndAlso lRetVal = 0 AndAlso "" & pMFeature.Value(iOutIndex) <> "" Then
                                                pField.Value = CStr(pMFeature.Value(iOutIndex))
                                            End If
                                        End If
                                    End If
                                    ' On success the master feature is stored. Otherwise its
                                    ' output column is set to null and stored, and the field's
                                    ' value is cleared, so the returned value for it is an empty
                                    ' string.
                                    If lRetVal = 0 Then
                                        pMFeature.Store()
                                    Else
                                        iOutIndex = pMFeature.Class.FindField(sOutputField)
                                        If iOutIndex <> -1 Then
                                            pMFeature.Value(iOutIndex) = DBNull.Value
                                            pMFeature.Store()
                                        End If
                                        pField.Value = ""
                                        ApHydro.ApConfig.Write2Log("Computation of parameter " & sOutputField & " failed during the global aggregation. Check that the fields used for the aggregation exist and are populated.", False, -1, True, "", Nothing)
                                        If Not messages Is Nothing Then
                                            messages.AddMessage("Computation of parameter " & sOutputField & " failed during the global aggregation. Check that the fields used for the aggregation exist and are populated.")
                                        End If
                                    End If
                                End If
                            Else
                                ApHydro.ApConfig.Write2Log("Parameter " & pField.TagName & " is not defined in XML for aggregation.", False, -1, True, "", Nothing)
                                If Not messages Is Nothing Then
                                    messages.AddMessage("Parameter " & pField.TagName & " is not defined in XML for aggregation.")
                                End If
                            End If
                        End If
                    Next

                    'Parameters requested but not defined for aggregation cannot be computed for a global watershed
                    For Each sKey In sParamList.ReturnKeys()
                        If sGlobalParamList.GetValueString(sKey, "") = "" Then
                            pField = cApFields.GetApFieldByTagName(sKey)
                            If Not pField Is Nothing Then
                                ApHydro.ApConfig.Write2Log("list " & pField.Name & " " & pField.Value, False, -1, True, "", Nothing)
                                pField.Value = ""
                            End If
                            sGlobalMsg = CStr(pLocalDictionary.GetValueString("MSG", ""))
                            If sGlobalMsg = "" Then
                                sGlobalMsg = "Parameter " & sKey & " cannot be computed for a global watershed."
                            Else
                                sGlobalMsg = sGlobalMsg & vbCrLf & "Parameter " & sKey & " cannot be computed for a global watershed."
                            End If
                            pLocalDictionary.SetValue(sGlobalMsg, "MSG")
                        End If
                    Next
                End If

                ' The accumulated MSG text is logged once after both steps.
                If Not pLocalDictionary Is Nothing AndAlso Trim(CStr(pLocalDictionary.GetValueString("MSG", ""))) <> "" Then
                    ApHydro.ApConfig.Write2Log("Compute Basin Params Msg: " & pLocalDictionary.GetValueString("MSG", ""), False, -1, True, "", Nothing)
                End If

                'Return the formatted parameter values
                For Each pField In cApFields.Values
                    If pField.Required Or sParams = "URBNLCD01,IMPNLCD01" And (UCase(Trim(pField.TagName)) = "URBNLCD01" Or UCase(Trim(pField.TagName)) = "IMPNLCD01") Then
                        sValue = ""
                        If Not pField Is Nothing Then
                            CustField1 = pField.GetAdditionalParams("", ";", "=", False)
                            If Not CustField1 Is Nothing Then
                                sFormat = CStr(CustField1.GetValueString("FORMAT", ""))
                            End If
                        End If
                        If IsNumeric(pField.Value) Then
                            sValue = ApHydro.ApHydroConfig.FormatParamValue(CDbl(pField.Value), sFormat)
                        End If
                        ApConfigBasic.HashtableAddValue(htParams, pField.TagName, sValue, True)
                    End If
                Next

                ' Reached only when the inner block completes, so the code written here is 0.
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", retcode, False)
                ApConfigBasic.EnumGetName(GetType(ApHydro.ApHydroConfig.EnumReturns), ApHydro.ApHydroConfig.EnumReturns.Success)
            Catch ex13 As Exception
                ApHydro.ApConfig.Write2Log("BuildResultXML: " & ex13.ToString(), False, -1, True, "", Nothing)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", -1, False)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "ESRI.PRIREFEN.WshpTools.ExtractParams: " & ex13.Message, False)
                GoTo InitExit30
            End Try
            ApConfigBasic.HashtableAddValue(htParams, "pWshLayer=", pWshLayer Is Nothing, False)
            ' Only set once the whole inner block has run, so Finally closes the edit session with
            ' the save flag True.
            bEdited = True
            result = True
        Catch ex As Exception
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", -1, False)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "ESRI.PRIREFEN.WshpTools.ExtractParams: " & ex.Message, False)
            ApHydro.ApConfig.Write2Log("BuildResultXML: " & ex.ToString(), True, -1, True, "", Nothing)
        Finally
            ' The session is closed the same way it was opened. A standard session first has its
            ' edit operation stopped and is then passed to ApConfig.StopEditing with the save
            ' flag; a multiuser session gets StopEditing with bEdited.
            If Not pWorkspaceEdit Is Nothing AndAlso pWorkspaceEdit.IsBeingEdited() Then
                If Not bStartMultiuserEditingCalled Then
                    pWorkspaceEdit.StopEditOperation()
                    ApHydro.ApConfig.StopEditing(pWorkspaceEdit, bEdited)
                Else
                    pWorkspaceEdit.StopEditing(bEdited)
                End If
            End If
            ' Cursors, workspaces and the spatial filter are released as COM objects whichever
            ' path reached Finally.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pRelFCursor Is Nothing Then
                Marshal.ReleaseComObject(pRelFCursor)
                pRelFCursor = Nothing
            End If
            If Not pRasWorkspace Is Nothing Then
                Marshal.ReleaseComObject(pRasWorkspace)
                pRasWorkspace = Nothing
            End If
            If Not pVectorWorkspace Is Nothing Then
                Marshal.ReleaseComObject(pVectorWorkspace)
                pRasWorkspace = Nothing
            End If
            If Not pGlobalWorkspace Is Nothing Then
                Marshal.ReleaseComObject(pGlobalWorkspace)
                pRasWorkspace = Nothing
            End If
            If Not pSpatialRel Is Nothing Then
                Marshal.ReleaseComObject(pSpatialRel)
                pSpatialRel = Nothing
            End If
            ' Debug bit 8 stores the elapsed time in seconds under BuildResultXML; bit 1 logs it.
            If (ApDebug And 8) = 8 Then
                ApConfigBasic.HashtableAddValue(htParams, "BuildResultXML", ApConfigBasic.GetDSMsg(dCompBasinParamsMsec, -1, 10000000, "0.00", "s"), False)
            End If
            If (ApDebug And 1) = 1 Then
                ApHydro.ApConfig.Write2Log("BuildResultXML:", True, dCompBasinParamsMsec, True, "", Nothing)
            End If
            ' Forces a garbage collection after the COM releases above.
            GC.Collect()
        End Try
        ' Reached only when the outer Try ends without a jump: result is True after a full run and
        ' False after the outer catch.
        ComputeBasinParams = result
' Target of every early exit. Jumping here skips the assignment above, so those paths return the
' default False after Finally has run.
InitExit30:
    End Function
End Class
