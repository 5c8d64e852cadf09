' Builds the list of watershed parameters to compute for one delineated watershed. For each
' configured field it puts either a raster (standard parameters) or a custom operator object, with
' that operator's input and output datasets, into a WshParam, and gathers these in dWshParams.
' Rasters and inputs are looked for in a fixed order of places: the watershed's own folder, the
' map, the program manager's layers, the global data folder, and optional raster or vector folders
' taken from htParams. A field that cannot be resolved does not stop the run; it is marked not
' required and explained in updatemsg. The first field with a custom operator also fills
' dSupportingData with the features, map, paths and delimiter shared by all parameters, and the
' run ends by storing the program manager and a standard-parameter flag there.
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geoanalyst
Imports libStreamstatsDB
Imports System.Windows.Forms
Imports System.Xml
Imports atcUtility

Partial Public Class ExtractParams

    ''' <summary>
    ''' Returns 0 when the loop over cApFields completes and 1 when an exception reaches the outer
    ''' handler. In both cases dWshParams, dSupportingData, updatemsg and the fields' Required flags
    ''' keep whatever was set before the stop. sPath is the global data folder and sPath &amp;
    ''' sCuName is the watershed's own folder. The two are joined with no separator, so any
    ''' separator must already end sPath. messages and inputAplayers may be Nothing, and every use
    ''' of them is guarded.
    ''' </summary>
    Public Shared Function ComputeLocalParameters(ByRef cApFields As ApFields, ByRef m_ConfigNodeName As String, ByRef pMap As IMap, ByRef pFeatureNew As IFeature, ByRef pFeatureNewLocal As IFeature, ByRef oApPourWshlayer As ApLayer, ByRef oApCUPolylayer As ApLayer, ByRef updatemsg As String, ByRef dSupportingData As dCollection, ByRef dWshParams As dCollection, sPath As String, sCuName As String, Optional ByRef messages As IGPMessages = Nothing, Optional ByRef htParams As Hashtable = Nothing, Optional inputAplayers As ApLayers = Nothing) As Integer
        ' Default result; both exit paths below also return explicitly, 0 after the loop and 1
        ' from the catch.
        ComputeLocalParameters = 0
        ' The caller's collection is always replaced, so parameters from an earlier call are never
        ' carried into this one.
        dWshParams = New dCollection
        Try
            Dim apu As New ApUtilsGen
            ' Set as soon as any field has a compute method other than CUSTTYPE, whether or not
            ' its raster is found later. It is published at the end under HASSTANDARDPARAMS.
            Dim hasStandardParams As Boolean = False
            ' Messages build up across all fields, each one starting with a line break, so the
            ' caller gets one report for the whole run.
            updatemsg = ""
            dWshParams = New dCollection
            ' Supporting data passed in by the caller is kept and added to, unlike dWshParams,
            ' which is always replaced.
            If dSupportingData Is Nothing Then dSupportingData = New dCollection
            ' Scratch collection used only to make an ApLayer for the map lookup of a DATASET
            ' entry; it is not returned.
            Dim oApLayers As New ApLayers
            ' Makes the supporting-data block run only once, on the first field that gets a
            ' working custom operator.
            Dim bFirst As Boolean = True

            Dim dWshFieldParams As dCollection
            Dim oApLayer As ApLayer
            Dim oRasterLayer As IRasterLayer
            Dim oLayer As ILayer
            Dim oRasterDataset As IRasterDataset
            Dim lRasterDsName As String
            Dim datasetname As String = ""
            Dim oRaster As IRaster
            Dim oWshParam As WshParam
            Dim bGotLayer As Boolean

            Dim sCustomOpName As String
            Dim oWshOperator As IWSHParamOp

            Dim sComputMethod As String
            Dim sDtargetDat As String
            Dim sDtargetLoc As String
            Dim sTemp() As String
            Dim sPourTemp() As String
            Dim sCuTemp() As String


            ' Optional extra search folders, one for rasters and one for vectors or tables. An
            ' empty value means that step of the search is skipped.
            Dim rasterADataPath As String = ApConfigBasic.HashtableGetString(htParams, "RASTERDATAPATH", "")
            Dim vectorADataPath As String = ApConfigBasic.HashtableGetString(htParams, "VECTORDATAPATH", "")



            ' Each field is handled on its own. It ends with a WshParam added to dWshParams, or
            ' with Required set to False and a line in updatemsg; the custom branch can do both.
            For Each oApField As ApField In cApFields.Values
                'look for the existing dataset in the table of contents, if found add it to the wshparams 
                'as is.
                bGotLayer = False
                ' Keeps the DATASET name so the failure message can still show it after
                ' datasetname is reused for the APLAYER lookup.
                lRasterDsName = ""
                ' A fresh WshParam for each field; it is stored in dWshParams only after a raster
                ' or an operator has been attached.
                oWshParam = New WshParam
                ' Without these extra settings there is no compute method, so the field falls to
                ' the Else branch at the bottom of the loop and is dropped.
                dWshFieldParams = oApField.GetAdditionalParams()
                If Not dWshFieldParams Is Nothing Then
                    sComputMethod = dWshFieldParams.GetValueString("COMPMETHOD")
                    ' The field name and compute method are set before any raster or operator is
                    ' attached; the param's sKeys value is later used as its key in dWshParams.
                    oWshParam.init(oApField.Name, sComputMethod)
                    With oWshParam
                        ' The test ignores case and surrounding spaces, so " custtype " also
                        ' selects the custom operator branch. Any other value, including an empty
                        ' one, is treated as a raster-based standard parameter.
                        If Trim(UCase(sComputMethod)) <> "CUSTTYPE" Then
                            hasStandardParams = True
                            'set the computation keyword to be DATASET - simplest case
                            'CREATE THE LAYER OR DATASET first look for a layer
                            datasetname = dWshFieldParams.GetValueString("DATASET")

                            ' First attempt: the DATASET name is opened as a raster dataset inside
                            ' the watershed folder sPath & sCuName.
                            If Not datasetname = "" Then
                                lRasterDsName = datasetname
                                oRasterDataset = apu.OpenRasterDataset(datasetname, sPath & sCuName)
                                ' Not found in the watershed folder. Next the map is searched for
                                ' a layer whose dataset has this name, and after that the global
                                ' folder sPath.
                                If oRasterDataset Is Nothing Then
                                    'make a new ApLayer
                                    oApLayer = oApLayers.Create(datasetname, True)
                                    If Not pMap Is Nothing Then
                                        ' With no map, oLayer is not looked up here, and the
                                        ' dataset search in sPath below decides the result.
                                        oLayer = apu.GetpLayerByDatasetName(pMap, oApLayer.Name)
                                    End If

                                    oApLayer.pLayer = oLayer
                                    If Not oLayer Is Nothing Then
                                        oRasterLayer = CType(oApLayer.pLayer, IRasterLayer)
                                        ' The map layer's current raster is used directly as the
                                        ' parameter's input.
                                        .pRaster = oRasterLayer.Raster
                                        dWshParams.Add(oWshParam, .sKeys)
                                        bGotLayer = True
                                    Else
                                        'try as a dataset
                                        oRasterDataset = apu.OpenRasterDataset(datasetname, sPath)
                                        If Not oRasterDataset Is Nothing Then
                                            ' CreateDefaultRaster gives a raster over the whole
                                            ' dataset, which then becomes the parameter's input.
                                            oRaster = oRasterDataset.CreateDefaultRaster
                                            .pRaster = oRaster
                                            dWshParams.Add(oWshParam, .sKeys)
                                            bGotLayer = True

                                        End If
                                    End If

                                Else
                                    oRaster = oRasterDataset.CreateDefaultRaster
                                    .pRaster = oRaster
                                    dWshParams.Add(oWshParam, .sKeys)
                                    bGotLayer = True
                                End If
                            End If
                            ' Second attempt: the APLAYER setting names a layer tag known to the
                            ' shared program manager.
                            If bGotLayer = False Then
                                If Not lRasterDsName = "" Then
                                    updatemsg = updatemsg & vbCrLf & "Raster dataset " & lRasterDsName & " not found. Checking corresponding ApLayer."
                                End If
                                'try for the AP layer
                                datasetname = dWshFieldParams.GetValueString("APLAYER")
                                If Not datasetname = "" Then
                                    ' The shared program manager is created here on first use, so
                                    ' later lookups in this call and elsewhere see the same
                                    ' instance.
                                    If ApConfigWork.apProgMgr Is Nothing Then
                                        ApConfigWork.apProgMgr = New ApProgworkMgr
                                    End If
                                    oApLayer = ApConfigWork.apProgMgr.GetApLayerByTagName(datasetname)
                                    If Not oApLayer Is Nothing Then
                                        ' The tagged layer is cast to a raster layer; if it holds
                                        ' no layer, the field goes on to the third attempt.
                                        oRasterLayer = CType(oApLayer.pLayer, IRasterLayer)
                                        If Not oRasterLayer Is Nothing Then
                                            .pRaster = oRasterLayer.Raster
                                            dWshParams.Add(oWshParam, .sKeys)
                                            bGotLayer = True
                                        End If
                                    End If
                                End If
                            End If
                            ' Third attempt. It runs only when the field lists exactly one
                            ' dependent ApLayer and that layer is a raster; fields with none or
                            ' several dependencies skip it.
                            If bGotLayer = False Then
                                'try for the aplayer from datalayersetid, Or dataset which has a datasource- in this case loooked for a raster dataset
                                Dim aplayersD As ApLayers = oApField.ApLayers
                                If Not aplayersD Is Nothing Then
                                    If aplayersD.Count = 1 Then
                                        For Each depApLayer In aplayersD.Values()
                                            If depApLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then
                                                Dim sDepTargetLoc As String = depApLayer.TargetLocation
                                                Dim sDepTargetDat As String = depApLayer.TargetDataset
                                                Dim nTemp As Integer
                                                ' When only a full path is configured, the last
                                                ' segment becomes the dataset name and the rest
                                                ' becomes the folder. For example, TargetLocation
                                                ' "C:\data\ws1\dem" gives dataset "dem" and folder
                                                ' "C:\data\ws1", because subtracting Len("dem") + 1
                                                ' also drops the backslash.
                                                If sDepTargetDat = "" And sDepTargetLoc <> "" AndAlso InStr(sDepTargetLoc, "\") > 0 Then
                                                    nTemp = ApHydroConfig.stringparser(sDepTargetLoc, "\", sTemp)
                                                    sDepTargetDat = sTemp(nTemp - 1)
                                                    sDepTargetLoc = Left(sDepTargetLoc, Len(sDepTargetLoc) - Len(sDepTargetDat) - 1)
                                                End If

                                                ' Search order for the raster: the layer's own
                                                ' folder, the watershed folder, the map by layer
                                                ' name, the global folder, then RASTERDATAPATH if it
                                                ' is set. Each later step runs only while pLayer is
                                                ' still Nothing.
                                                ApConfig.FindpLayer4ApLayerWithoutMap(depApLayer, Nothing, sDepTargetLoc)
                                                If depApLayer.pLayer Is Nothing Then
                                                    ApConfig.FindpLayer4ApLayerWithoutMap(depApLayer, Nothing, sPath & sCuName)
                                                End If
                                                If depApLayer.pLayer Is Nothing Then
                                                    If Not pMap Is Nothing Then
                                                        'Try Look at the map again now that the target location has been checked.
                                                        depApLayer.pLayer = apu.GetpLayerByName(pMap, depApLayer.Name)
                                                    End If
                                                End If
                                                If depApLayer.pLayer Is Nothing Then
                                                    ApConfig.FindpLayer4ApLayerWithoutMap(depApLayer, Nothing, sPath)
                                                End If
                                                If depApLayer.pLayer Is Nothing Then
                                                    If rasterADataPath <> "" Then
                                                        ApConfig.FindpLayer4ApLayerWithoutMap(depApLayer, Nothing, rasterADataPath)
                                                    End If
                                                End If
                                                ' Once a layer is found, its raster is attached and
                                                ' the param is stored under its keys.
                                                If Not depApLayer.pLayer Is Nothing Then
                                                    'successfully added the depencency layer in an required dataset level
                                                    oRasterLayer = CType(depApLayer.pLayer, IRasterLayer)
                                                    If Not oRasterLayer Is Nothing Then
                                                        .pRaster = oRasterLayer.Raster
                                                        dWshParams.Add(oWshParam, .sKeys)
                                                        bGotLayer = True
                                                    End If
                                                    bGotLayer = True
                                                End If
                                            End If

                                        Next
                                    End If
                                End If
                            End If
                            ' All three attempts failed. The name in the message is the APLAYER
                            ' value read above, which may be empty. Clearing Required keeps this
                            ' field out of the computation without stopping the other fields.
                            If bGotLayer = False Then
                                updatemsg = updatemsg & vbCrLf & "Raster not found for ApLayer " & datasetname & ". Parameter " & oApField.TagName & " cannot be computed."
                                oApField.Required = False
                            End If
                        Else
                            ' Custom branch: CUSTOPNAME holds the name of a class to create at run
                            ' time; it must implement IWSHParamOp.
                            sCustomOpName = dWshFieldParams.GetValueString("CUSTOPNAME")
                            ' A blank name means nothing can be created, so the field is dropped
                            ' with a message.
                            If Trim(sCustomOpName) = "" Then
                                'default method not defined
                                'skip
                                oApField.Required = False
                                updatemsg = updatemsg & vbCrLf & "Custom operation CUSTOPNAME not defined in the XML for the parameter " & oApField.TagName & ". This parameter will not be computed."
                            Else
                                Try
                                    ' A failed creation and an object that does not implement
                                    ' IWSHParamOp both leave oWshOperator as Nothing instead of
                                    ' raising an error.
                                    oWshOperator = TryCast(ApConfigBasic.TryToCreateObject(sCustomOpName), IWSHParamOp)
                                Catch ex As Exception
                                    oWshOperator = Nothing
                                End Try
                                Try
                                    ' Names containing WSHPTOOLS9 in any case are retried
                                    ' under the ESRI.PRIREFEN.WshpTools namespace. The result of
                                    ' this second attempt replaces the first one, even if the
                                    ' first attempt succeeded. UCase is applied before
                                    ' Replace, so the rest of the name becomes upper case:
                                    ' "WshpTools9.MyOp" becomes "ESRI.PRIREFEN.WshpTools.MYOP".
                                    If UCase(sCustomOpName).Contains("WSHPTOOLS9") Then
                                        sCustomOpName = Replace(UCase(sCustomOpName), "WSHPTOOLS9", "ESRI.PRIREFEN.WshpTools")
                                        oWshOperator = TryCast(ApConfigBasic.TryToCreateObject(sCustomOpName), IWSHParamOp)
                                    End If
                                Catch ex As Exception
                                    oWshOperator = Nothing
                                End Try
                                ' The message shows the class name after any WSHPTOOLS9 rewrite,
                                ' which is the last name tried.
                                If oWshOperator Is Nothing Then
                                    oApField.Required = False
                                    updatemsg = updatemsg & vbCrLf & "Custom operation " & sCustomOpName & " used to compute parameter " & oApField.TagName & " not found. This parameter will not be computed."
                                Else
                                    ' The operator is attached before the inputs are checked, so a
                                    ' param whose inputs are missing still carries it when it is
                                    ' added after this block.
                                    oWshParam.pOperator = oWshOperator
                                    Dim aplayersDepOp As ApLayers = oApField.ApLayers
                                    ' Becomes False if any input dataset cannot be found. It is
                                    ' checked only after every dependency has been visited, so
                                    ' each missing input gets its own line in updatemsg.
                                    Dim bHaveInputs As Boolean = True
                                    If Not aplayersDepOp Is Nothing Then
                                        ' Each dependency is resolved in place: the searches fill
                                        ' pLayer or pTable on the field's own ApLayer objects, so
                                        ' the field keeps the resolved data.
                                        For Each depApLayer In aplayersDepOp.Values()
                                            'look for a layer for each dependent dataset with a palyerid, if id layerarray
                                            ' for all others look for layer from dataset, if not found for datasets with datasources
                                            ' list as a parameter. If no layer found and ftables are listed as dataasets add to fcollection array
                                            ' and as a control parameter

                                            If Trim(UCase(depApLayer.TagName)) <> Trim(UCase("RelatedParams")) And Trim(UCase(depApLayer.TagName)) <> Trim(UCase("DerivedParams")) Then
                                                ' Entries tagged RelatedParams or DerivedParams are
                                                ' left untouched. Entries with ForInput True are
                                                ' searched for; every other entry is treated as an
                                                ' output, and only table outputs are prepared.
                                                If depApLayer.ForInput = True Then
                                                    Dim haveLayer As Boolean = False


                                                    ' Either watershed point tag is served from the
                                                    ' GlobalWatershedPoint layer of inputAplayers when
                                                    ' the caller passed one. The layer's name and alias
                                                    ' are copied along with it.
                                                    If (Trim(UCase(depApLayer.TagName)) = Trim(UCase("GlobalWatershedPoint")) Or Trim(UCase(depApLayer.TagName)) = Trim(UCase("WatershedPoint"))) AndAlso inputAplayers IsNot Nothing AndAlso inputAplayers.GetApLayerByTagName("GlobalWatershedPoint") IsNot Nothing Then
                                                        depApLayer.pLayer = inputAplayers.GetApLayerByTagName("GlobalWatershedPoint").pLayer
                                                        depApLayer.Name = inputAplayers.GetApLayerByTagName("GlobalWatershedPoint").Name
                                                        depApLayer.AliasName = inputAplayers.GetApLayerByTagName("GlobalWatershedPoint").AliasName
                                                        If depApLayer.pLayer IsNot Nothing Then
                                                            haveLayer = True
                                                        End If


                                                    End If

                                                    If haveLayer = False Then
                                                        ' Same path split as in the raster search. InStr is
                                                        ' used as a Boolean here, so any position above zero
                                                        ' counts as a backslash being found.
                                                        Dim sDepTargetLoc As String = depApLayer.TargetLocation
                                                        Dim sDepTargetDat As String = depApLayer.TargetDataset
                                                        If sDepTargetDat = "" And sDepTargetLoc <> "" Then
                                                            If InStr(sDepTargetLoc, "\") Then
                                                                Dim nTemp As Integer
                                                                nTemp = ApHydroConfig.stringparser(sDepTargetLoc, "\", sTemp)
                                                                sDepTargetDat = sTemp(nTemp - 1)
                                                                sDepTargetLoc = Left(sDepTargetLoc, Len(sDepTargetLoc) - Len(sDepTargetDat) - 1)
                                                            End If
                                                        End If
                                                        ' The first search is the dependency's own target
                                                        ' folder. For a table layer, a filled pTable counts
                                                        ' as found even when pLayer stays Nothing.
                                                        ApConfig.FindpLayer4ApLayerWithoutMap(depApLayer, Nothing, sDepTargetLoc)

                                                        If depApLayer.LayerType = ApLayer.ApLayerType.TableLayer And Not depApLayer.pTable Is Nothing Then
                                                            haveLayer = True
                                                        End If
                                                        If haveLayer = False Then
                                                            ' Still nothing found. Rasters are tried in the
                                                            ' watershed folder. Tables are tried in the
                                                            ' watershed file geodatabase and then in the
                                                            ' personal geodatabase beside it; for example, sPath
                                                            ' "C:\ss\" and sCuName "ws1" give
                                                            ' "C:\ss\ws1\ws1.gdb" and "C:\ss\ws1\ws1.mdb".
                                                            If depApLayer.pLayer Is Nothing Then
                                                                If depApLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then
                                                                    ApConfig.FindpLayer4ApLayerWithoutMap(depApLayer, Nothing, sPath & sCuName)
                                                                ElseIf depApLayer.LayerType = ApLayer.ApLayerType.TableLayer Or depApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                                                                    ' The file geodatabase is opened first only to see
                                                                    ' whether it exists, so the layer search runs only
                                                                    ' against a .gdb that opens.
                                                                    If apu.Try2OpenFileGDB(sPath & sCuName & "\" & sCuName & ".gdb", 0) IsNot Nothing Then
                                                                        ApConfig.FindpLayer4ApLayerWithoutMap(depApLayer, Nothing, sPath & sCuName & "\" & sCuName & ".gdb")
                                                                    End If
                                                                    If depApLayer.pLayer Is Nothing Then
                                                                        ApConfig.FindpLayer4ApLayerWithoutMap(depApLayer, Nothing, sPath & sCuName & "\" & sCuName & ".mdb")
                                                                    End If
                                                                End If
                                                            Else
                                                                haveLayer = True
                                                            End If
                                                        End If
                                                        If depApLayer.LayerType = ApLayer.ApLayerType.TableLayer And Not depApLayer.pTable Is Nothing Then
                                                            haveLayer = True
                                                        End If

                                                        ' Any layer found by the steps so far resolves the
                                                        ' input, whatever its type.
                                                        If haveLayer = False And Not depApLayer.pLayer Is Nothing Then haveLayer = True
                                                        'The dependent ApLayer already has a ApLayer.pLayer object.

                                                        If haveLayer = False Then
                                                            ' Look for NON-Raster Datasets i.e. Vectors or Tables in your dataset conductor Map Document

                                                            If depApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                                                                ' If the dependent Ap Layer is a Dataset look for the table in the map

                                                                If Not pMap Is Nothing Then
                                                                    ' Tables are looked up in the map by name across any
                                                                    ' dataset type. With no map this step does nothing.
                                                                    depApLayer.pTable = apu.GetpTable(pMap, depApLayer.Name, esriDatasetType.esriDTAny)
                                                                    If Not depApLayer.pTable Is Nothing Then haveLayer = True
                                                                End If
                                                            Else
                                                                ' The Dependent ApLayer is not a Dataset.  Look in the ws map for the layer
                                                                If depApLayer.pLayer Is Nothing Then
                                                                    If Not pMap Is Nothing Then
                                                                        ' Non-table dependencies are looked up among the
                                                                        ' map's layers by name.
                                                                        depApLayer.pLayer = apu.GetpLayerByName(pMap, depApLayer.Name)
                                                                        If Not depApLayer.pLayer Is Nothing Then haveLayer = True
                                                                    End If
                                                                End If
                                                            End If

                                                        End If '  have layer
                                                        ' Shared data comes next: rasters are searched in
                                                        ' the global folder and then RASTERDATAPATH;
                                                        ' everything else is searched in the CU polygon
                                                        ' layer's folder and then VECTORDATAPATH.
                                                        If haveLayer = False Then
                                                            If depApLayer.pLayer Is Nothing Then
                                                                If depApLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then
                                                                    ApConfig.FindpLayer4ApLayerWithoutMap(depApLayer, Nothing, sPath)
                                                                    If depApLayer.pLayer Is Nothing Then
                                                                        If rasterADataPath <> "" Then
                                                                            ApConfig.FindpLayer4ApLayerWithoutMap(depApLayer, Nothing, rasterADataPath)
                                                                        End If
                                                                    End If

                                                                Else
                                                                    If Not oApCUPolylayer Is Nothing Then
                                                                        ' The CU polygon layer's folder is worked out like
                                                                        ' the other target paths. With a dataset name set,
                                                                        ' the location is used unchanged; with both dataset
                                                                        ' and location empty, the layer's workspace path is
                                                                        ' used.
                                                                        Dim sDepDsName As String = oApCUPolylayer.TargetDataset
                                                                        Dim sDepLocPath As String = oApCUPolylayer.TargetLocation
                                                                        If sDepDsName = "" Then
                                                                            If sDepLocPath <> "" Then
                                                                                Dim nTemp As Integer
                                                                                nTemp = ApHydroConfig.stringparser(sDepLocPath, "\", sCuTemp)
                                                                                sDepDsName = sCuTemp(nTemp - 1)
                                                                                sDepLocPath = Left(sDepLocPath, Len(sDepLocPath) - Len(sDepDsName) - 1)
                                                                            Else
                                                                                sDepLocPath = oApCUPolylayer.pWorkSpace.PathName
                                                                            End If
                                                                        End If
                                                                        ApConfig.FindpLayer4ApLayerWithoutMap(depApLayer, Nothing, sDepLocPath)
                                                                    End If
                                                                    ' As in the earlier steps, a filled pTable resolves
                                                                    ' a table even without a pLayer.
                                                                    If depApLayer.LayerType = ApLayer.ApLayerType.TableLayer And Not depApLayer.pTable Is Nothing Then haveLayer = True
                                                                    If depApLayer.pLayer Is Nothing Then
                                                                        If vectorADataPath <> "" Then
                                                                            ApConfig.FindpLayer4ApLayerWithoutMap(depApLayer, Nothing, vectorADataPath)
                                                                        End If
                                                                    End If
                                                                End If
                                                                If haveLayer = False Then

                                                                    If Not depApLayer.pLayer Is Nothing Then haveLayer = True
                                                                End If
                                                            End If 'not depApLayer.Player Is Nothing
                                                        End If ' No Raster pLayer
                                                        'Look for the dependent parameter layer in the watershed datasets.
                                                        ' not found alert the user and do not compute the parameter.

                                                        If haveLayer = False Then
                                                            'Look in a GDB or MDB
                                                            If depApLayer.pLayer Is Nothing Then

                                                                ' Last search, for tables only: the folder of the
                                                                ' pour point watershed layer, or the application's
                                                                ' target location from htParams when that layer
                                                                ' gives no folder.
                                                                If depApLayer.LayerType = ApLayer.ApLayerType.TableLayer Or depApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                                                                    sDtargetDat = oApPourWshlayer.TargetDataset
                                                                    sDtargetLoc = oApPourWshlayer.TargetLocation
                                                                    'get the dataset and location from the pour point layer 
                                                                    If sDtargetDat = "" Then
                                                                        If sDtargetLoc <> "" Then
                                                                            If InStr(sDtargetLoc, "\") Then
                                                                                Dim nTemp As Integer
                                                                                nTemp = ApHydroConfig.stringparser(sDtargetLoc, "\", sPourTemp)
                                                                                sDtargetDat = sPourTemp(nTemp - 1)
                                                                                ' If trimming the folder fails, a warning is written
                                                                                ' and the untrimmed location is kept for the search.
                                                                                Try
                                                                                    If sDtargetDat <> "" Then
                                                                                        sDtargetLoc = Left(sDtargetLoc, Len(sDtargetLoc) - Len(sDtargetDat) - 1)
                                                                                    End If
                                                                                Catch ex As Exception
                                                                                    If Not messages Is Nothing Then
                                                                                        messages.AddWarning("Compute Local Parameters " & ex.ToString)
                                                                                    End If
                                                                                End Try

                                                                            End If
                                                                        End If
                                                                    End If
                                                                    ' Falls back to the application-wide target
                                                                    ' location; this is an empty string when htParams
                                                                    ' does not supply one.
                                                                    If sDtargetLoc = "" Then
                                                                        'not specified get from path for the application
                                                                        sDtargetLoc = ApConfigBasic.HashtableGetString(htParams, ApConfigWork.K_TargetLocation, "")
                                                                    End If

                                                                    If sDtargetLoc <> "" Then
                                                                        ' An in-memory geoprocessing workspace is not
                                                                        ' searched on disk. Only the watershed point
                                                                        ' substitution from inputAplayers can resolve the
                                                                        ' input there.
                                                                        If InStr(sDtargetLoc, "GPInMemoryWorkspace") > 0 Then
                                                                            If (Trim(UCase(depApLayer.TagName)) = Trim(UCase("GlobalWatershedPoint")) Or Trim(UCase(depApLayer.TagName)) = Trim(UCase("WatershedPoint"))) AndAlso inputAplayers IsNot Nothing AndAlso inputAplayers.GetApLayerByTagName("GlobalWatershedPoint") IsNot Nothing Then
                                                                                depApLayer.pLayer = inputAplayers.GetApLayerByTagName("GlobalWatershedPoint").pLayer
                                                                                If depApLayer.pLayer IsNot Nothing Then
                                                                                    haveLayer = True
                                                                                End If
                                                                            End If
                                                                        Else
                                                                            ' A disk folder is searched first. The watershed
                                                                            ' point substitution is used only when that search
                                                                            ' finds no layer.
                                                                            ApConfig.FindpLayer4ApLayerWithoutMap(depApLayer, Nothing, sDtargetLoc)
                                                                            If Not depApLayer.pLayer Is Nothing Then
                                                                                haveLayer = True
                                                                            ElseIf (Trim(UCase(depApLayer.TagName)) = Trim(UCase("GlobalWatershedPoint")) Or Trim(UCase(depApLayer.TagName)) = Trim(UCase("WatershedPoint"))) AndAlso inputAplayers IsNot Nothing AndAlso inputAplayers.GetApLayerByTagName("GlobalWatershedPoint") IsNot Nothing Then
                                                                                depApLayer.pLayer = inputAplayers.GetApLayerByTagName("GlobalWatershedPoint").pLayer
                                                                                If depApLayer.pLayer IsNot Nothing Then
                                                                                    haveLayer = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                    ' Final pTable check, so a table found by any of the
                                                                    ' searches above counts as resolved.
                                                                    If depApLayer.LayerType = ApLayer.ApLayerType.TableLayer And Not depApLayer.pTable Is Nothing Then haveLayer = True
                                                                End If
                                                            End If
                                                        End If

                                                        ' Any input still unresolved marks the whole field
                                                        ' as lacking inputs. The loop still goes on, so
                                                        ' every missing input is reported.
                                                        If haveLayer = False Then
                                                            If depApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                                                                ' Only will check for NON-Spatial Datasets, i.e. Tables...
                                                                'not allowing the Dataset to be a Vector File or Shapefiles, since we are looking for
                                                                ' Non-Spatial Datasets.
                                                                bHaveInputs = False
                                                                updatemsg = updatemsg & vbCrLf & "Input table" & depApLayer.Name & " not found for parameter " & oApField.TagName & ". "

                                                            ElseIf depApLayer.pLayer Is Nothing Then
                                                                bHaveInputs = False
                                                                updatemsg = updatemsg & vbCrLf & "Input " & depApLayer.Name & " not found for parameter " & oApField.TagName & "." & vbCrLf & "TargetLocation= " & sDtargetLoc & "."

                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    Try


                                                        ' Outputs: only table layers are prepared here, and
                                                        ' other output types are left as configured. Any
                                                        ' error in this block is reported as a warning and
                                                        ' does not affect bHaveInputs.
                                                        If depApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                                                            'may need fids, case is an output Table,
                                                            ' supporting data for table
                                                            depApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateOrAppend
                                                            ' The output goes to the application's target
                                                            ' location when htParams names one that opens as a
                                                            ' feature workspace.
                                                            Dim dac As IFeatureWorkspace = Nothing
                                                            If Not htParams Is Nothing Then
                                                                sDtargetLoc = ApConfigBasic.HashtableGetString(htParams, ApConfigWork.K_TargetLocation, "")
                                                                If sDtargetLoc <> "" Then
                                                                    dac = apu.OpenFeatureWorkspace(sDtargetLoc)
                                                                End If
                                                            End If
                                                            ' Otherwise the output goes beside the pour point
                                                            ' watershed layer, split into dataset and folder as
                                                            ' in the input searches.
                                                            If dac Is Nothing Then
                                                                sDtargetDat = oApPourWshlayer.TargetDataset
                                                                sDtargetLoc = oApPourWshlayer.TargetLocation
                                                                'get the dataset and location from the pour point layer 
                                                                Try
                                                                    If sDtargetDat = "" Then
                                                                        If sDtargetLoc <> "" Then
                                                                            If InStr(sDtargetLoc, "\") Then
                                                                                Dim nTemp As Integer
                                                                                nTemp = ApHydroConfig.stringparser(sDtargetLoc, "\", sPourTemp)
                                                                                sDtargetDat = sPourTemp(nTemp - 1)
                                                                                sDtargetLoc = Left(sDtargetLoc, Len(sDtargetLoc) - Len(sDtargetDat) - 1)
                                                                            End If
                                                                        End If
                                                                    End If
                                                                Catch ex As Exception
                                                                    If Not messages Is Nothing Then
                                                                        messages.AddMessage(ex.ToString)
                                                                    End If
                                                                End Try
                                                                ' The worked-out location is written back to the
                                                                ' ApLayer, so the output keeps it after this call.
                                                                depApLayer.TargetDataset = sDtargetDat
                                                                depApLayer.TargetLocation = sDtargetLoc
                                                            End If

                                                            ' For the GPTOOLOP operator the table is only marked
                                                            ' E_CreatedByBIF and nothing is created here. The
                                                            ' upper-case test also matches a rewritten name:
                                                            ' "WshpTools9.GPToolOp" becomes
                                                            ' "ESRI.PRIREFEN.WSHPTOOLS.GPTOOLOP".
                                                            If Trim(UCase(sCustomOpName)) = "ESRI.PRIREFEN.WSHPTOOLS.GPTOOLOP" Then
                                                                depApLayer.CanCreate = ApLayer.ApLayerCreation.E_CreatedByBIF
                                                            Else
                                                                ' The workspace is opened from sDtargetLoc, which
                                                                ' holds either the htParams location or the pour
                                                                ' point layer's folder. An in-memory location that
                                                                ' cannot be opened falls back to the workspace of
                                                                ' pFeatureNew's class.
                                                                dac = apu.OpenFeatureWorkspace(sDtargetLoc)
                                                                If dac Is Nothing Then
                                                                    If InStr(sDtargetLoc, "GPInMemoryWorkspace") > 0 Then
                                                                        'test to see if a GDB file is used instead.

                                                                        dac = CType(pFeatureNew.Class, IDataset).Workspace
                                                                    End If
                                                                End If

                                                                ' The output uses OID and SHAPE as field names and
                                                                ' the spatial reference of the local feature's
                                                                ' shape. If pFeatureNewLocal is Nothing, the
                                                                ' resulting exception is caught below and reported
                                                                ' as a warning.
                                                                apu.CreateFeatureLayerFromApLayer(depApLayer, dac, "OID", "SHAPE", pFeatureNewLocal.Shape.SpatialReference)

                                                                ' Creation is judged by whether pLayer was filled. A
                                                                ' failure is written both to updatemsg and as a
                                                                ' geoprocessing warning.
                                                                If depApLayer.pLayer Is Nothing Then
                                                                    updatemsg = updatemsg & vbCrLf & "Output " & depApLayer.Name & " could not be created for parameter " & oApField.TagName & ". "
                                                                    If Not messages Is Nothing Then
                                                                        messages.AddWarning("Output " & depApLayer.Name & " could not be created for parameter " & oApField.TagName & ". ")
                                                                    End If
                                                                Else
                                                                    ' The new layer is added to the map only when a map
                                                                    ' was passed and the map has no feature layer for
                                                                    ' that dataset name at that location, so repeated
                                                                    ' runs do not add duplicates.
                                                                    If pMap IsNot Nothing AndAlso CType(apu.GetpLayerByDatasetName(pMap, depApLayer.Name, sDtargetLoc), IFeatureLayer) Is Nothing Then
                                                                        apu.AddFeatureLayer(ApConfigWork.pApp, DirectCast(depApLayer.pLayer, IFeatureLayer).FeatureClass, depApLayer.Name)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Catch ex As Exception
                                                        'it no longer reals should not throw an error if it did .
                                                        If Not messages Is Nothing Then
                                                            ' Output problems are only reported. They never
                                                            ' clear Required or stop the parameter from being
                                                            ' added.
                                                            messages.AddWarning("For output error " & ex.ToString)
                                                        End If

                                                    End Try


                                                End If  ' for input test
                                            End If  'not related or derivedparammeter

                                        Next 'dependent layer

                                        ' One missing input stops the field: Required is cleared,
                                        ' and the param is still added just below. The warning
                                        ' carries the whole updatemsg so far, including lines from
                                        ' earlier fields.
                                        If bHaveInputs = False Then
                                            updatemsg = updatemsg & vbCrLf & "Required input dataset(s) not defined for parameter " & oApField.TagName & ". This parameter will not be computed."

                                            If Not messages Is Nothing Then messages.AddWarning(updatemsg)
                                            oApField.Required = False
                                        End If
                                    End If
                                    ' add the parameter to the collect  for processing in the main tool
                                    dWshParams.Add(oWshParam, .sKeys)

                                    ' Runs once per call, on the first field with a working custom
                                    ' operator. A run with only standard parameters leaves all of
                                    ' these keys unset.
                                    If bFirst = True Then
                                        'Al the parameters have the same spatial data for this hydroDEM delineation
                                        ' add suporting data to the collection
                                        ' it is important to get the fid of the local feature or this Hydro Network will not be updated for characteristics
                                        'This is curently trying to compute local characteristics for th entire watershed this may be done
                                        'by using a stream layer for ouput and selecting subbasins for each feature and getting the fid 
                                        'from the selcted features.
                                        dSupportingData.SetValue(pFeatureNewLocal, "LOCALFEATURE")
                                        ' The watershed-wide feature and the local feature are
                                        ' stored even when they are Nothing; only their OIDs below
                                        ' are guarded.
                                        dSupportingData.SetValue(pFeatureNew, "MFEATURE")
                                        dSupportingData.SetValue(pMap, "MAP")
                                        dSupportingData.SetValue(ApHydro.ApConfig.AppPath(), "APPPATH")
                                        dSupportingData.SetValue(oApPourWshlayer, "WATERSHEDLAYER")
                                        ' DATAPATH is the watershed folder and GLOBALDATAPATH is
                                        ' the shared folder, the same two places used in the
                                        ' searches above.
                                        dSupportingData.SetValue(sPath & sCuName, "DATAPATH")
                                        dSupportingData.SetValue(sPath, "GLOBALDATAPATH")
                                        ' OID and MOID are written only for features that exist,
                                        ' so these keys may be missing while LOCALFEATURE and
                                        ' MFEATURE are present.
                                        If Not pFeatureNewLocal Is Nothing Then
                                            dSupportingData.SetValue(pFeatureNewLocal.OID, "OID")

                                        End If
                                        If Not pFeatureNew Is Nothing Then
                                            dSupportingData.SetValue(pFeatureNew.OID, "MOID")
                                        End If
                                        dSupportingData.SetValue(cApFields, "CAPFIELDS")
                                        'need to get the worksheet back from the output function
                                        Dim oArcProxy As New ExtractParams
                                        ' The parameter delimiter is read from the WshParams
                                        ' settings of m_ConfigNodeName. sComputMethod is reused
                                        ' only as a holder, and the value passes through a new
                                        ' ExtractParams before being stored under
                                        ' WSHPARAMDELIMITER.
                                        sComputMethod = ApConfigWork.pApProgMgr.GetFunctionParam(m_ConfigNodeName, "WshParams", "ParameterDelimiter")
                                        oArcProxy.sWshParamDelimiter = sComputMethod
                                        dSupportingData.SetValue(oArcProxy.sWshParamDelimiter, WSHPARAMDELIMITER)
                                        bFirst = False


                                    End If

                                End If

                            End If
                        End If

                    End With
                Else
                    ' A field with no additional parameters has no compute method at all, so it is
                    ' dropped.
                    updatemsg = updatemsg & vbCrLf & "Additional Parameters not defined for parameter " & oApField.TagName & ". This parameter will not be computed."
                    oApField.Required = False
                End If
            Next
            ' These two keys are stored after the loop, so they are present after every run that
            ' completes, even when no field produced a parameter.
            dSupportingData.SetValue(ApConfigWork.pApProgMgr, "PROGMGR")
            dSupportingData.SetValue(hasStandardParams, "HASSTANDARDPARAMS")

            ' Reaching here means the loop completed. Individual fields may still have failed, and
            ' only updatemsg and the Required flags show which.
            Return 0
        Catch ex As Exception
            ' An unexpected error ends the whole run, and fields after the failing one are not
            ' visited.
            If Not messages Is Nothing Then
                messages.AddWarning("Compute Local Parameters " & ex.ToString)
            End If

            ' The caller can tell this from 0, but must still read updatemsg for problems with
            ' single fields.
            Return 1
        End Try


    End Function


End Class
