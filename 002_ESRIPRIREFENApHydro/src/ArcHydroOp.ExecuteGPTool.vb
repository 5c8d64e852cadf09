' Computes one watershed attribute, or a group of derived attributes, by running a geoprocessing
' tool named in the field's GPCOMMAND parameter and copying the tool's result values back onto the
' watershed features. ExecuteGPTool first wraps the input features in a temporary "_ML1" feature
' layer. It then turns each command token into a path, layer name or field name, runs the tool,
' and finds a key field in the result table. Values are written either by AddJoin plus
' CalculateField on the temporary layer (bUseGP) or row by row through ArcObjects cursors. The
' caller's dSupportingData supplies MSG, MAP, TOOLBOX and TempLocation and gets the updated MSG
' back; the GP settings AddOutputsToMap, OverwriteOutput and Extent are changed along the way and
' restored in Finally.
Partial Public Class ArcHydroOp

#Region "Execute GP tool"
    ''' <summary>
    ''' Compute topology-independent attributes with GP tools
    ''' </summary>
    ''' <param name="pApField"></param>
    ''' <param name="psubwshdFeatureLayer"></param>
    ''' <param name="dSupportingData"></param>
    ''' <param name="bglobal">indicates if global layers pe selected (true) or feature is selected (false)</param>
    ''' <param name="bHasSelection">indicates if a selected features is specified in the supporting data</param>
    ''' <param name="sExecutionTime"></param>
    ''' <param name="bUseGP">Use GP tool to update the topology-independent attributes. If = false, the attributes are updated using ArcObjects</param>
    ''' <param name="pRasterApLayer">Returns the raster layer provided as input to the GP tool</param>
    ''' <param name="gridIDFieldName">The field name of the raster that is used as ZoneField parameter in Zonal Geometry as Table GP tool</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ExecuteGPTool(ByVal pApField As ApFramework.ApField, _
                                         ByVal psubwshdFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer, _
                                         ByVal dSupportingData As ApFramework.dCollection, _
                                         Optional ByVal bglobal As Boolean = False, _
                                         Optional ByVal bHasSelection As Boolean = False, _
                                         Optional ByRef sExecutionTime As String = "", _
                                         Optional ByVal bUseGP As Boolean = False, _
                                         Optional ByVal pRasterApLayer As ApFramework.ApLayer = Nothing, _
                                         Optional ByVal gridIDFieldName As String = "GridID") As Integer

        Dim sMsg As String
        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Dim bMultipart As String
        Dim iError As Integer
        Dim sErrorDetails As String
        Dim pUtilsSup As ApFramework.ApUtilsSup
        Dim pFieldsInput As ApFramework.ApFields
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim sPath As String
        Dim pField As ESRI.ArcGIS.Geodatabase.IField

        Dim slayer As String
        Dim sToolbox As String
        Dim scalculateParamgptool As String()
        Dim sgpcommand, sconversion As String
        Dim pGPVariantArray As ESRI.ArcGIS.esriSystem.IVariantArray
        Dim pGPVariantArrayML As ESRI.ArcGIS.esriSystem.IVariantArray
        Dim iNoParams As Integer
        Dim dAdditionalParams As ApFramework.dCollection
        Dim iCount As Integer
        Dim sField As String

        Dim pout_ML_layer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pRLayer As ESRI.ArcGIS.Carto.IRasterLayer

        Dim sTableID As String
        Dim psGPResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
        Dim psGP As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
        Dim psUtilties As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        Dim pApLayer As ApFramework.ApLayer
        Dim spath1 As String

        Dim pTable_PT As ESRI.ArcGIS.Geodatabase.ITable
        Dim soutLayerName As String
        Dim pCatalogObject As ESRI.ArcGIS.Catalog.IGxObject
        Dim playerNew As ESRI.ArcGIS.Carto.ILayer
        Dim sFieldName As String
        Dim pPolyClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pdatasetPoly As ESRI.ArcGIS.Geodatabase.IDataset

        Dim sParamProcess As String
        Dim pGPResultTable As ESRI.ArcGIS.Geodatabase.ITable
        Dim pGPResultRow As ESRI.ArcGIS.Geodatabase.IRow
        Dim pOpCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pInputRow As ESRI.ArcGIS.Geodatabase.IRow
        Dim pInputRowAdditional As ESRI.ArcGIS.Geodatabase.IRow
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim sFCName As String
        Dim sTableName As String
        Dim iError_GP As Integer
        Dim iError_AT As Integer
        Dim sErrorDetails_GP As String
        Dim sErrorDetails_AT As String
        Dim iErrorDetails As Integer
        Dim pField_in As ESRI.ArcGIS.Geodatabase.IField
        Dim iFCIndex As Integer

        Dim lFCIndex As Long
        Dim iFieldCount As Integer
        Dim pFieldIndex As ESRI.ArcGIS.Geodatabase.IFieldEdit
        Dim sTempWorkspace As String
        Dim pApFieldsAdditional As ApFramework.ApFields
        Dim bResultHasMultipleValues As Boolean
        Dim sFieldNameRes As String
        Dim lresultValueIndex As Long
        Dim pApFieldAdditional As ApFramework.ApField
        Dim sFieldVal As String

        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        ' overwrite and addoutputtomap hold the geoprocessor's original settings; the Finally
        ' block writes them back whatever path the method takes.
        Dim overwrite As Boolean
        Dim addoutputtomap As Boolean
        Dim ppropset As ESRI.ArcGIS.esriSystem.IPropertySet
        Dim bsilent As Boolean
        Dim pGPTablePath As String
        Dim scurrentExt As String
        Dim pGeoInput As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pEnvelopeFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        ' scurrentCExt is filled only on the selection-extent path, and Finally restores the saved
        ' Extent only when it is non-empty, so an unchanged extent is left alone.
        Dim scurrentCExt As String
        Dim sGPTableName As String

        Dim iStartTime As Long
        Dim sFieldAlias As String
        Dim sScale As String

        Try
            ''''''''''''''''''''''''''''''''''''''''''''
            'get supporting data
            ''''''''''''''''''''''''''''''''''''''''''''
            iError = 0
            iError_GP = 0
            iError_AT = 0
            sErrorDetails = ""
            Dim pUtilsGen As New ApFramework.ApUtilsGen
            sMsg = dSupportingData.GetValueString("MSG", "")
            pMap = dSupportingData.GetValue("MAP")
            sToolbox = dSupportingData.GetValueString("TOOLBOX", "")

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'get params for executing the GP tool
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            pGPVariantArray = New ESRI.ArcGIS.esriSystem.VarArray

            ' The field's additional parameters are parsed as "KEY=value" pairs separated by ";";
            ' GPCOMMAND, CONVERSION and RESULTFIELD are read from this collection.
            dAdditionalParams = pApField.GetAdditionalParams("", ";", "=", False)
            'get gp to launch and create parameter list
            sgpcommand = dAdditionalParams.GetValueString("GPCOMMAND", "")
            sconversion = dAdditionalParams.GetValueString("CONVERSION", "")
            pUtilsSup = ApFramework.ApConfigWork.pApProgMgr.pUtilsSup
            ' Splits GPCOMMAND on spaces and returns the token count. Token 0 is the tool name and
            ' tokens 1 to iNoParams-1 are its parameters, e.g. "Tool_tb Subwatershed HydroID
            ' ResultTag" gives iNoParams = 4 and three parameters.
            iNoParams = pUtilsSup.StringParser(sgpcommand, " ", scalculateParamgptool)

            sParamProcess = scalculateParamgptool(0)

            'get templocation
            psGP = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            psUtilties = New ESRI.ArcGIS.Geoprocessing.GPUtilities()
            ' The original AddOutputsToMap and OverwriteOutput values are captured before any
            ' change so they can be restored in Finally.
            addoutputtomap = psGP.AddOutputsToMap
            overwrite = psGP.OverwriteOutput


            'set templocation to workspace where new layer is created
            sTempWorkspace = dSupportingData.GetValueString("TempLocation", "")
            If sTempWorkspace = "" Then
                ' With no TempLocation in the supporting data, the raster temp workspace is used
                ' instead for temporary tables and the AHTemp geodatabase.
                sTempWorkspace = RasterHelper.GetTempRasterWorkspace("")
            End If
            ' Guarantees a trailing backslash, e.g. "C:\temp" becomes "C:\temp\", so later paths
            ' can append a name directly, as in sTempWorkspace & sTableID.
            sTempWorkspace = IIf(Right(sTempWorkspace, 1) = "\", sTempWorkspace, sTempWorkspace & "\")
            sFCName = ""
            ' pDataset and slayer are set only here, and later steps such as soutLayerName use
            ' pDataset, so the feature layer is required in practice.
            If Not psubwshdFeatureLayer Is Nothing Then
                pFeatureClass = psubwshdFeatureLayer.FeatureClass
                pDataset = pFeatureClass
                sFCName = ""
                If Not pFeatureClass.FeatureDataset Is Nothing Then
                    sFCName = pFeatureClass.FeatureDataset.Name
                End If

                ' Builds the full catalog path workspace\featuredataset\class; sFCName is empty
                ' when the class is not inside a feature dataset.
                slayer = pDataset.Workspace.PathName & "\" & sFCName & "\" & pDataset.Name
            End If

            If bHasSelection Then
                ' Runs only for non-point inputs when the license info's default product equals
                ' 300; both conditions must hold before the envelope workaround is applied.
                If psubwshdFeatureLayer.FeatureClass.ShapeType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint AndAlso CType(New ESRI.ArcGIS.esriSystem.ESRILicenseInfo, ESRI.ArcGIS.esriSystem.IESRILicenseInfo).DefaultProduct = 300 Then
                    ' create temp FC from input FC and feature selection.. in order to compute the extent; to be used when running the GP tool 
                    ' this solves a bug in some ArcGIS versions when running these GP tools on selection and the envelope is passed as an extent to the GP tool
                    If addoutputtomap Then psGP.AddOutputsToMap = False
                    psGP.OverwriteOutput = True
                    ' Opens or creates AHTemp.gdb in the temp workspace to hold the envelope
                    ' polygons; OverwriteOutput was set to True just before so a leftover "_env"
                    ' class from an earlier run is replaced.
                    pWorkspace = pUtilsGen.Try2OpenOrCreateFileGDB(sTempWorkspace, "AHTemp.gdb", 0, bsilent, Nothing, True)

                    pGPVariantArrayML = New ESRI.ArcGIS.esriSystem.VarArray
                    pGPVariantArrayML.Add(psubwshdFeatureLayer) 'Input Features
                    pGPVariantArrayML.Add(pWorkspace.PathName & "\" & psubwshdFeatureLayer.Name & "_env")
                    pGPVariantArrayML.Add("SINGLEPART")
                    psGP.Execute("FeatureEnvelopeToPolygon_management", pGPVariantArrayML, Nothing)

                    pGeoInput = psUtilties.OpenFeatureClassFromString(pWorkspace.PathName & "\" & psubwshdFeatureLayer.Name & "_env")
                    ' Builds the GP extent string "xmin ymin xmax ymax" from the envelope class,
                    ' e.g. "100 200 300 400"; the current Extent is saved first so Finally can put
                    ' it back.
                    scurrentCExt = pGeoInput.Extent.XMin & " " & pGeoInput.Extent.YMin & " " & pGeoInput.Extent.XMax & " " & pGeoInput.Extent.YMax
                    scurrentExt = psGP.GetEnvironmentValue("Extent")
                    psGP.SetEnvironmentValue("Extent", scurrentCExt)
                End If
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'populate variant array with gp tool params, given the supporting data and the field information
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            pGPVariantArrayML = New ESRI.ArcGIS.esriSystem.VarArray
            ' With a selection, the layer object is passed so its selection set limits the
            ' features; otherwise the full catalog path is passed and every feature is used.
            If bHasSelection Then
                pGPVariantArrayML.Add(psubwshdFeatureLayer) 'Input Features
            Else
                pGPVariantArrayML.Add(slayer) 'Input Features
            End If

            '*** create temp layer

            soutLayerName = pDataset.Name & "_ML1"
            pGPVariantArrayML.Add(soutLayerName) 'Output Features
            ' The empty string is the where clause, so MakeFeatureLayer applies no extra filter.
            pGPVariantArrayML.Add("")

            ' Turns off adding outputs to the map so the temporary layer is not displayed; Finally
            ' restores the original value.
            If addoutputtomap Then psGP.AddOutputsToMap = False
            psGPResult = psGP.Execute("MakeFeatureLayer_management", pGPVariantArrayML, Nothing)

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'execute gp tool
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''


            sTableName = ""
            sFieldName = ""
            ApFramework.ApConfigWork.pApProgMgr.SetMsg("iCount=" & iNoParams & "....")
            ' Resolves each parameter token in order; the resolved value is appended to
            ' pGPVariantArray, so token order must match the tool's parameter order.
            For iCount = 1 To iNoParams - 1

                sField = scalculateParamgptool(iCount)
                ' A "|" inside a token stands for a space, which lets a single token carry a
                ' multi-word value, e.g. "A|B" becomes "A B".
                sField = sField.Replace("|", " ")
                ApFramework.ApConfigWork.pApProgMgr.SetMsg("gptoolparam " & iNoParams)
                ' Tokens naming the watershed, drainage area, point or line input are replaced by
                ' the raster's data path when a raster layer and zone field are given, otherwise
                ' by the temporary layer name.
                If Trim(UCase(sField)) = Trim(UCase("Subwatershed")) Or Trim(UCase(sField)) = Trim(UCase("GlobalWatershed")) _
                    Or Trim(UCase(sField)) = "DRAINAGEAREA" _
                    Or Trim(UCase(sField)) = "POINTLAYER" _
                    Or Trim(UCase(sField)) = "LINELAYER" Then

                    'Only simple raster GP functions accept a featureclass as input!!

                    If Not pRasterApLayer Is Nothing AndAlso gridIDFieldName <> "" Then
                        sField = pRasterApLayer.FullDataPathFC 'allows gptool to run on geometry only layer
                    Else
                        sField = soutLayerName ' allows gptool to run on geometry only layer
                    End If

                ElseIf UCase(sField) = Trim(UCase(pApField.TagName)) Then
                    sField = pApField.Name
                ElseIf UCase(sField) = "HYDROID" Then
                    If Not pRasterApLayer Is Nothing AndAlso gridIDFieldName <> "" Then
                        sField = "Value"
                    End If
                ElseIf Not pApField.ApLayers Is Nothing Then
                    'get layer in map or ap layer collection
                    For Each pApLayer In pApField.ApLayers.Values()
                        If Trim(UCase(sField)) = Trim(UCase(pApLayer.TagName)) Then
                            ' Input layers resolve to their data path. Feature classes use
                            ' workspace\featuredataset\alias, rasters use workspace\layer name,
                            ' and any other layer type uses workspace\ApLayer name. An input layer
                            ' with no pLayer leaves the token unchanged.
                            If pApLayer.ForInput Then
                                If Not pApLayer.pLayer Is Nothing Then
                                    spath1 = pApLayer.pWorkSpace.PathName
                                    If pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.EsriFeatureLayer Then
                                        pFLayer = pApLayer.pLayer
                                        sFCName = ""
                                        If Not pFLayer.FeatureClass.FeatureDataset Is Nothing Then
                                            sFCName = pFLayer.FeatureClass.FeatureDataset.Name
                                        End If
                                        If sFCName <> "" Then
                                            spath1 = spath1 & "\" & sFCName
                                        End If

                                        sField = spath1 & "\" & pFLayer.FeatureClass.AliasName
                                    ElseIf pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.EsriRasterLayer Then
                                        pRLayer = pApLayer.pLayer
                                        sField = spath1 & "\" & pRLayer.Name
                                    Else
                                        sField = spath1 & "\" & pApLayer.Name
                                    End If
                                End If
                            Else
                                ' Output layers get a unique table name in the temp workspace.
                                ' Leftover temp files with that name are removed first so the tool
                                ' can write it.
                                sFCName = "Layers"
                                spath1 = pApLayer.TargetLocation & "\" & pApLayer.TargetDataset

                                spath1 = sTempWorkspace
                                sTableID = ApFramework.ApConfigWork.pApProgMgr.pUtils.GetUniqueName(pApLayer.Name, spath1)

                                ApFramework.ApConfigWork.pApProgMgr.pUtils.Try2RemoveTempFiles(sTempWorkspace, sTableID)

                                sField = spath1 & sTableID

                                ' sTableName and sFieldName record the tool's output table. A
                                ' non-empty sFieldName later selects the result-reading path, and
                                ' if several output tokens appear the last one wins.
                                sTableName = sTableID
                                sFieldName = sField
                            End If


                            ' Only the first ApLayer whose TagName matches the token is used.
                            Exit For
                        End If
                    Next
                End If

                pGPVariantArray.Add(sField)

            Next

            ' Loads a custom toolbox only when TOOLBOX is supplied, so tools from that toolbox can
            ' be found by name.
            If sToolbox <> "" Then
                psGP.AddToolbox(sToolbox)
            End If

            Try
                ApFramework.ApConfigWork.apProgMgr.SetMsg("Executing " & sParamProcess)
                ' Date.Now.Ticks counts 100-nanosecond units, so GetDSMsg divides the elapsed
                ' ticks by 10,000,000 to report seconds in sExecutionTime.
                iStartTime = Date.Now.Ticks
                psGPResult = psGP.Execute(sParamProcess, pGPVariantArray, Nothing)
                sExecutionTime = sParamProcess & " : dt=" & ApFramework.ApConfigBasic.GetDSMsg(iStartTime, -1, 10000000, "0", "s")

            Catch eProcess As Exception
                ApFramework.ApConfigWork.apProgMgr.SetMsg("Error executing " & sParamProcess & " " & eProcess.ToString)
                iError = 1
                If Not psGP Is Nothing Then

                    ' Collects every error-level message from the geoprocessor, joined by new
                    ' lines, into sErrorDetails so the real tool failure appears in MSG.
                    If psGP.GetReturnMessages.Count > 0 Then
                        For iCount = 0 To psGP.GetReturnMessages.Count - 1
                            If psGP.GetReturnMessages.GetMessage(iCount).IsError = True Then
                                If sErrorDetails = "" Then
                                    sErrorDetails = psGP.GetReturnMessages.GetMessage(iCount).Description
                                Else
                                    sErrorDetails = sErrorDetails & vbNewLine & psGP.GetReturnMessages.GetMessage(iCount).Description
                                End If
                            End If

                        Next
                    End If
                End If
                ' Exit Function inside Try still runs Finally, which restores the GP settings
                ' and writes sErrorDetails into MSG. The temporary _ML1 layer is deleted there
                ' on this path.
                Exit Function
            End Try

            ''' get resulting table
            If sFieldName <> "" Then

                ' DecodeTableView turns the tool's first output into an ITable plus query filter;
                ' pQueryFilter is released in Finally.
                psUtilties.DecodeTableView(psGPResult.GetOutput(0), pGPResultTable, pQueryFilter)
                'add join between ML layer and result tbale and do eval params
                Dim iKeyIndex As Long
                Dim sKeyName As String
                ' Picks the first key field present, in the order DrainID, FeatureID, HydroID. For
                ' example, a table with FeatureID and HydroID uses FeatureID.
                sKeyName = "DrainID"
                iKeyIndex = pGPResultTable.FindField("DrainID")
                If iKeyIndex = -1 Then
                    sKeyName = "FeatureID"
                    iKeyIndex = pGPResultTable.FindField("FeatureID")
                End If
                If iKeyIndex = -1 Then
                    sKeyName = "HydroID"
                    iKeyIndex = pGPResultTable.FindField("HydroID")
                End If

                If iKeyIndex = -1 Then
                    iError = 1
                    sErrorDetails = "DrainID/FeatureID and HydroID fields not found in result table. At least one of these fields must be populated with the HydroID of the input watershed"
                    ' Finally still runs: iError = 1 makes it delete the temporary layer and add
                    ' sErrorDetails to MSG.
                    Exit Function
                End If

                ' Adds an attribute index on the key field to speed the join or per-row lookups;
                ' any failure here is ignored because the index is not required.
                Try
                    pGPVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pGPVariantArray.Add(sFieldName)
                    pGPVariantArray.Add(sKeyName)
                    pGPVariantArray.Add(sKeyName & "_Index")
                    pGPVariantArray.Add("NON_UNIQUE")
                    pGPVariantArray.Add("ASCENDING")
                    psGP.Execute("AddIndex_management", pGPVariantArray, Nothing)
                Catch eError As Exception
                End Try

                If bUseGP Then 'use gp tool


                    ' AddOutputsToMap is set back to True only if it was True originally, before
                    ' the join is applied to the temporary layer.
                    If addoutputtomap Then psGP.AddOutputsToMap = True

                    iStartTime = Date.Now.Ticks
                    pGPVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                    pGPVariantArray.Add(soutLayerName)
                    ' The layer side of the join uses HydroID, or the grid ID field when the tool
                    ' ran on raster zones; the result side uses the key found above.
                    If pRasterApLayer Is Nothing Or gridIDFieldName = "" Then
                        pGPVariantArray.Add("HydroID")
                    Else
                        pGPVariantArray.Add(gridIDFieldName)
                    End If
                    pGPVariantArray.Add(sFieldName)
                    pGPVariantArray.Add(sKeyName)
                    pGPVariantArray.Add("KEEP_ALL")
                    ' KEEP_ALL keeps every layer row even with no matching result row; the joined
                    ' fields of those rows are null, which calcParam later turns into 0.
                    psGPResult = psGP.Execute("AddJoin_Management", pGPVariantArray, Nothing)
                    sExecutionTime = sExecutionTime & vbCrLf & " addjoin dt=" & ApFramework.ApConfigBasic.GetDSMsg(iStartTime, -1, 10000000, "0", "s")
                End If



                '' get data in result table
                'for each feature, get data in result table

                If Not pApField.ApLayers Is Nothing AndAlso Not pApField.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                    pApFieldsAdditional = pApField.ApLayers.GetApLayerByTagName("DerivedParams").Fields()
                End If
                bResultHasMultipleValues = False
                If Not pApFieldsAdditional Is Nothing Then
                    If pApFieldsAdditional.Count > 0 Then
                        bResultHasMultipleValues = True
                    End If
                End If

                If Not bResultHasMultipleValues Then
                    lresultValueIndex = -1
                    If Not dAdditionalParams Is Nothing Then
                        ' Prefixing "" turns a missing value into an empty string so the
                        ' comparison below works.
                        sFieldNameRes = "" & dAdditionalParams.GetValueString("RESULTFIELD", "")
                    End If
                    ' The single result column is searched for by RESULTFIELD, then Name,
                    ' AliasName, TagName and Desc; the first name found in the result table is
                    ' used.
                    If sFieldNameRes <> "" Then
                        lresultValueIndex = pGPResultTable.FindField(sFieldNameRes)
                    End If
                    If lresultValueIndex < 0 Then
                        lresultValueIndex = pGPResultTable.FindField(pApField.Name)
                    End If

                    If lresultValueIndex < 0 Then
                        lresultValueIndex = pGPResultTable.FindField(pApField.AliasName)
                    End If
                    If lresultValueIndex < 0 Then
                        lresultValueIndex = pGPResultTable.FindField(pApField.TagName)
                    End If
                    If lresultValueIndex < 0 Then
                        lresultValueIndex = pGPResultTable.FindField(pApField.Desc)
                    End If
                End If

                sFieldVal = ""


                'initialize value in ap field
                If bResultHasMultipleValues Then
                    For Each pApFieldAdditional In pApFieldsAdditional.Values()
                        pApFieldAdditional.Value = 0
                    Next
                Else
                    If lresultValueIndex > -1 Then
                        pApField.Value = 0
                    Else
                        iError = 1
                        sErrorDetails = "Field storing the result value (RESULTFIELD= " & sFieldNameRes & " or " & pApField.Name & " ) not found in result table/feature class"
                        ' Finally still runs, deleting the temporary layer and adding the message
                        ' to MSG.
                        Exit Function
                    End If
                End If

                Dim lFieldCount As Long

                lFieldCount = pGPResultTable.Fields.FieldCount

                If bUseGP Then

                    ' For each derived field, the target is qualified with the dataset name, e.g.
                    ' "Subwatershed.Area", to address the base-table field of the joined layer.
                    If bResultHasMultipleValues Then
                        For Each pApFieldAdditional In pApFieldsAdditional.Values()
                            ' check that selected field exists in the result table
                            iFieldCount = pGPResultTable.Fields.FindField(pApFieldAdditional.Desc)
                            ' populate field name in result table according to the output_link (RESULTFIELD attribute)
                            pGPVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                            pGPVariantArray.Add(soutLayerName)
                            pGPVariantArray.Add(pDataset.Name & "." & pApFieldAdditional.Name)
                            ' When the field's Desc is a result column, calcParam copies the
                            ' joined value and maps None to 0; otherwise the constant "0" is
                            ' written and no code block is passed.
                            If iFieldCount > -1 Then
                                pGPVariantArray.Add("calcParam(!" & sTableName & ":" & pApFieldAdditional.Desc & "!)")
                            Else
                                pGPVariantArray.Add("0")
                            End If
                            pGPVariantArray.Add("PYTHON")
                            If iFieldCount > -1 Then
                                Dim sfunction As String
                                sfunction = "def calcParam(param): \n      \n    #equation\n    if str(param)=='None':\n     return 0\n    else:\n     return param\n"
                                pGPVariantArray.Add(sfunction)
                            End If

                            psGPResult = psGP.Execute("CalculateField_management", pGPVariantArray, Nothing)
                            ' iStartTime is still the value taken before the join, so each
                            ' reported time is cumulative from the join.
                            sExecutionTime = sExecutionTime & vbCrLf & " calculate field " & pApFieldAdditional.Desc & " dt=" & ApFramework.ApConfigBasic.GetDSMsg(iStartTime, -1, 10000000, "0", "s")

                        Next

                    Else
                        pGPVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                        pGPVariantArray.Add(soutLayerName)
                        pGPVariantArray.Add(pDataset.Name & "." & pApField.Name)
                        ' The source column is written as !table:field!, using the result table
                        ' name and the column found by the RESULTFIELD/Name/Alias/Tag/Desc search.
                        pGPVariantArray.Add("calcParam(!" & sTableName & ":" & pGPResultTable.Fields.Field(lresultValueIndex).Name & "!)")
                        pGPVariantArray.Add("PYTHON")
                        Dim sfunction As String
                        sfunction = "def calcParam(param): \n      \n    #equation\n    if str(param)=='None':\n     return 0\n    else:\n     return param\n"
                        pGPVariantArray.Add(sfunction)

                        psGPResult = psGP.Execute("CalculateField_management", pGPVariantArray, Nothing)

                    End If

                Else

                    ' Without GP, each input feature is updated directly, so the result lands in
                    ' the stored feature class instead of through the joined layer.
                    Dim pTable = DirectCast(pFeatureClass, ESRI.ArcGIS.Geodatabase.ITable)

                    ' Searching the layer honors its selection set; searching the table visits
                    ' every row. The False argument asks for a non-recycling cursor, which the
                    ' rows are written through.
                    If bHasSelection Then
                        pOpCursor = psubwshdFeatureLayer.Search(Nothing, False)
                    Else
                        pOpCursor = pTable.Search(Nothing, False)
                    End If


                    Dim iHydroIDIndex As Integer
                    ' The feature-side key is HydroID, or the grid ID field when the tool ran on
                    ' raster zones; it must match the result table's key.
                    If pRasterApLayer Is Nothing Or gridIDFieldName = "" Then
                        iHydroIDIndex = pFeatureClass.FindField("HydroID")
                    Else
                        iHydroIDIndex = pFeatureClass.FindField(gridIDFieldName)
                    End If
                    pInputRow = pOpCursor.NextRow
                    Dim pFieldChech As ESRI.ArcGIS.Geodatabase.IField
                    Do While Not pInputRow Is Nothing
                        'get values for the feature. then set value as zero and then calculate value from the result table

                        Dim vVal As Object
                        vVal = pInputRow.Value(iHydroIDIndex)

                        Dim pRowQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
                        pRowQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                        ' The key value is inserted unquoted, e.g. key 42 with DrainID gives
                        ' "DrainID=42"; only the first matching result row is used.
                        pRowQueryFilter.WhereClause = sKeyName & "=" & vVal
                        pCursor = pGPResultTable.Search(pRowQueryFilter, False)
                        pInputRowAdditional = pCursor.NextRow
                        ' With no result row for this feature, its target fields are set to 0. For
                        ' derived fields, 0 is written only where the field exists on the feature.
                        If pInputRowAdditional Is Nothing Then
                            If bResultHasMultipleValues Then
                                For Each pApFieldAdditional In pApFieldsAdditional.Values()
                                    pApFieldAdditional.Value = 0
                                    If pInputRow.Fields.FindField(pApFieldAdditional.Name) > -1 Then
                                        pInputRow.Value(pInputRow.Fields.FindField(pApFieldAdditional.Name)) = 0
                                    End If

                                Next
                            Else
                                If lresultValueIndex > -1 Then
                                    pInputRow.Value(pInputRow.Fields.FindField(pApField.Name)) = 0
                                End If
                            End If
                        Else
                            If bResultHasMultipleValues Then
                                For Each pApFieldAdditional In pApFieldsAdditional.Values()
                                    pApFieldAdditional.Value = 0
                                    Dim iField As Integer
                                    iField = pInputRowAdditional.Fields.FindField(pApFieldAdditional.Desc)
                                    If iField > -1 Then
                                        pFieldChech = pInputRowAdditional.Fields.Field(iField)

                                        ' Geometry, OID and key columns are not copied; a derived
                                        ' field mapped to one of them is left unchanged on the
                                        ' feature.
                                        If Not pFieldChech.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry _
                                            And Not pFieldChech.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID _
                                            And UCase(pFieldChech.Name) <> "HYDROID" _
                                            And UCase(pFieldChech.Name) <> "DRAINID" _
                                            And UCase(pFieldChech.Name) <> "FEATUREID" Then
                                            ' A null result becomes "0", otherwise the value is
                                            ' copied; the ApField's own Value is only zeroed here,
                                            ' and the result is stored on the row.
                                            If IsDBNull(pInputRowAdditional.Value(iField)) Then
                                                sFieldVal = "0"
                                            Else
                                                sFieldVal = pInputRowAdditional.Value(iField)
                                            End If
                                            pInputRow.Value(pInputRow.Fields.FindField(pApFieldAdditional.Name)) = sFieldVal
                                        End If
                                    Else
                                        pInputRow.Value(pInputRow.Fields.FindField(pApFieldAdditional.Name)) = 0
                                    End If

                                Next
                            Else
                                If lresultValueIndex > -1 Then
                                    'get value of field in result tbale and set it to input table
                                    pInputRow.Value(pInputRow.Fields.FindField(pApField.Name)) = pInputRowAdditional.Value(lresultValueIndex)
                                End If
                            End If
                        End If
                        ' The per-row cursor and filter are released at once so COM objects do not
                        ' pile up over many features.
                        If Not pCursor Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                            pCursor = Nothing
                        End If
                        If Not pRowQueryFilter Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pRowQueryFilter)
                            pRowQueryFilter = Nothing
                        End If

                        ' Store writes the changed values of this feature back to the feature
                        ' class.
                        pInputRow.Store()
                        pInputRow = pOpCursor.NextRow
                    Loop

                    If Not pOpCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pOpCursor)
                        pOpCursor = Nothing
                    End If

                End If

                ' Removes the join by the result table name so the temporary layer is plain again
                ' before conversion; any error is ignored.
                If bUseGP Then
                    Try
                        pGPVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                        pGPVariantArray.Add(soutLayerName)
                        pGPVariantArray.Add(sTableName)
                        psGPResult = psGP.Execute("RemoveJoin_management", pGPVariantArray, Nothing)

                    Catch eError As Exception

                    End Try
                End If
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'do post processing on the output_link parameter
            'example: if the post processing performs unit conversion, then the output_link value is converted done below
            'remember that output_link is a field containing a mathematical equation using the units of the params
            'if they are renamed or change of units tool_param_config table should be changed accordingly (output_link)

            'tool_param_config: add 2010-may-04

            Try
                ' Conversion applies only to single-value results. The TagName in the expression
                ' is replaced by the field Name, e.g. "!DA! * 2" with TagName DA and Name
                ' DrainArea becomes "!DrainArea! * 2"; any error is ignored.
                If sconversion <> "" Then
                    If Not bResultHasMultipleValues Then
                        pGPVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                        pGPVariantArray.Add(soutLayerName)
                        pGPVariantArray.Add(pApField.Name)
                        If pApField.TagName <> pApField.Name Then
                            sconversion = Replace(sconversion, pApField.TagName, pApField.Name)
                        End If
                        pGPVariantArray.Add(sconversion)
                        pGPVariantArray.Add("PYTHON")
                        psGPResult = psGP.Execute("CalculateField_management", pGPVariantArray, Nothing)
                    End If

                End If
            Catch eprocess As Exception

            End Try


            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'delete layer 
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            pGPVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
            ' Deletes the temporary "_ML1" layer on the normal path; error paths delete it in
            ' Finally.
            pGPVariantArray.Add(soutLayerName)
            psGPResult = psGP.Execute("Delete_management", pGPVariantArray, Nothing)

        Catch ex As Exception
            ' Builds the message for unexpected exceptions. When iError is already 1, the
            ' collected tool details are kept instead of the exception text.
            If bglobal Then
                sScale = "global"
            Else
                sScale = "local"
            End If
            If iError = 0 Then sErrorDetails = "GPToolOp: " & ex.ToString
            If sMsg = "" Then
                sMsg = "Error when computing parameter " & pApField.TagName & " for the " & sScale & " watershed:" & vbNewLine & sErrorDetails
            Else
                sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & " for the " & sScale & " watershed:" & vbNewLine & sErrorDetails
            End If
            ' iError_GP is set only here, so only exceptions caught by this block make the
            ' function return 1.
            iError_GP = 1

        Finally
            'relaese objects

            If Not pQueryFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If
            If Not pInputRowAdditional Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pInputRowAdditional)
                pInputRowAdditional = Nothing
            End If
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not pOpCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pOpCursor)
                pOpCursor = Nothing
            End If
            If Not pGPResultTable Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pGPResultTable)
                pGPResultTable = Nothing
            End If
            If Not psGP Is Nothing Then
                ' On error paths the temporary layer still exists, so it is deleted here; a
                ' failure to delete is ignored.
                If iError = 1 AndAlso soutLayerName <> "" Then
                    Try
                        pGPVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                        pGPVariantArray.Add(soutLayerName)
                        psGP.Execute("Delete_management", pGPVariantArray, Nothing)
                    Catch eDelete As Exception
                    End Try
                End If
                psGP.AddOutputsToMap = addoutputtomap
                psGP.OverwriteOutput = overwrite
                ' The saved Extent is restored only if the selection-extent step changed it.
                If scurrentCExt <> "" Then
                    psGP.SetEnvironmentValue("Extent", scurrentExt)
                End If
                psGP = Nothing
            End If

            ' Errors flagged with iError, whether from the tool, a missing key field or a missing
            ' result column, are reported here through MSG.
            If iError = 1 Then
                If bglobal Then
                    sScale = "global"
                Else
                    sScale = "local"
                End If
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the " & sScale & " watershed: " & sErrorDetails & "."
                Else
                    sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & " for the " & sScale & " watershed: " & sErrorDetails & "."
                End If
            End If
            ' MSG is written back to the supporting data so the caller can read every message
            ' gathered, including earlier ones.
            dSupportingData.SetValue(sMsg, "MSG")
        End Try
        ' The return value is iError_GP, which is 1 only after an exception reaches the outer
        ' Catch; errors flagged with iError are reported through MSG.
        ExecuteGPTool = iError_GP
    End Function
#End Region

    ''' <summary>
    ''' Groups five integer identifiers for one line feature: its feature ID, from and to nodes,
    ''' HydroID and NextDownID; the structure has no behavior of its own.
    ''' </summary>
    Public Structure ZeroLengthLine
        Public FeatureID As Integer
        Public FromNode As Integer
        Public ToNode As Integer
        Public HydroID As Integer
        Public NextDownID As Integer
    End Structure

End Class
