' Shared helpers that connect geoprocessing tools to the map document. They normalize decimal
' separators, find map layers, open or create target workspaces and feature datasets, resolve
' output paths for configured layers, look up datasets by name, copy feature classes and extend
' polyline features in place. Most routines catch their own exceptions and report failure as
' False, Nothing, an empty string or a ByRef message instead of throwing. The symbology routines
' read a .lyr file named after the layer's TagName from the lyrfiles folder under AppPath().
' DoExtend opens a GPUtilities edit session before its update cursor and closes it in Finally.
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Collections
Imports System.Xml.XPath
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Partial Public Class ApConfigGP
    Inherits ApConfig

    ''' <summary>
    ''' Parse and handle .net controls regional settings
    ''' </summary>
    ''' <param name="NumbertoParse">String containing a number, possibly with a decimal delimiter also</param>
    ''' <returns>The same number with the correct decimal delimiter</returns>
    ''' <remarks></remarks>
    Public Shared Function ParseNumberWithRegionalSettingsDelimiter(ByVal NumbertoParse As String) As String
        Try
            ' The separator comes from the current thread culture, so the same input can give
            ' different output on machines with different regional settings.
            Dim decSeparator As String = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator
            ' A string that already contains the culture's separator is left alone, so "1,234.5"
            ' under a "." culture is returned unchanged.
            If InStr(NumbertoParse, decSeparator) = 0 Then   ' separator does not exist in the string
                If decSeparator = "." Then
                    ' need to replace "," with the decimal separtor (.)
                    If InStr(NumbertoParse, ",") > 0 Then
                        ' Example: under a "." culture, "3,5" becomes "3.5"; every comma is
                        ' replaced, so "1,234,5" becomes "1.234.5".
                        NumbertoParse = Replace(NumbertoParse, ",", decSeparator)
                    End If
                Else
                    ' need to replace "." with the decimal separtor (,)
                    If decSeparator = "," Then
                        ' Example: under a "," culture, "3.5" becomes "3,5". Cultures whose
                        ' separator is neither "." nor "," get the input back untouched.
                        If InStr(NumbertoParse, ".") > 0 Then
                            NumbertoParse = Replace(NumbertoParse, ".", decSeparator)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure returns the input as it was received, or as far as it was rewritten
            ' before the error.
            Return NumbertoParse
        End Try
        Return NumbertoParse
    End Function


    ''' <summary>
    ''' Gets a layer from the opened map document.
    ''' </summary>
    ''' <param name="layerName">Name of the layer to get.</param>
    ''' <param name="exMessage">Exception message.</param>
    ''' <returns>ESRI.ArcGIS.Carto.ILayer If succeeded, null otherwise.</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function GetLayerFromMap(ByVal layerName As String, ByRef exMessage As String) As ESRI.ArcGIS.Carto.ILayer
        ' Starting from Nothing means a map with no layer of that name returns Nothing, and
        ' exMessage is left untouched.
        GetLayerFromMap = Nothing
        Try
            ' GPUtilities enumerates the layers of the map the geoprocessing framework is bound
            ' to, so this only finds layers in the open map.
            Dim enumLayers As IEnumLayer = CType(New GPUtilitiesClass(), IGPUtilities2).GetMapLayers()
            enumLayers.Reset()
            Dim layer As ILayer = enumLayers.Next()
            While (Not layer Is Nothing)
                ' vbTextCompare makes the match case-insensitive, and the first matching layer in
                ' enumeration order wins when names repeat.
                If (StrComp(layer.Name, layerName, vbTextCompare) = 0) Then
                    Return layer
                End If
                layer = enumLayers.Next()
            End While
        Catch ex As Exception
            ' The full exception text, including the stack trace, is handed back through
            ' exMessage.
            exMessage = ex.ToString()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens or creates the output workspace according to the extension of dbName, optionally opens
    ''' or creates a feature dataset inside it, and creates the unique ID tables there. Returns
    ''' Nothing if any step throws.
    ''' </summary>
    Public Shared Function CreateTargetVectorWorkspace(ByRef apProgMgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr, ByVal dbName As String, ByVal vectorLocation As String, ByVal featureDatasetName As String, ByRef spRef As ISpatialReference) As IWorkspace
        Dim iWStoCreate As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim outDataset As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Dim pWspFeature As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim bnewFileGdb As Boolean
        Try

            ' Create the output feature class.
            If dbName.ToLower.EndsWith(".mdb") Then
                ' A name ending in .mdb, compared case-insensitively, goes to the personal
                ' geodatabase helper, which receives vectorLocation as the folder.
                iWStoCreate = apProgMgr.pUtils.CreateMDBWorkSpace(dbName, bnewFileGdb, vectorLocation)
            ElseIf dbName.ToLower.EndsWith(".gdb") Then

                ' A name ending in .gdb is opened, or created if missing, as a file geodatabase.
                ' The application window handle is passed so the helper can show UI.
                iWStoCreate = apProgMgr.pUtils.Try2OpenOrCreateFileGDB(vectorLocation, dbName, apProgMgr.pApp.hWnd, bnewFileGdb)
            Else
                ' Any other name is treated as a subfolder of vectorLocation and opened as a
                ' vector workspace, for example a shapefile folder.
                iWStoCreate = apProgMgr.pUtils.OpenVectorWorkSpace(vectorLocation & "\" & dbName, 0)
            End If

            If Not iWStoCreate Is Nothing Then
                ' vectorLocation is passed ByVal, so the path rebuilt here and below is visible
                ' only within this method.
                vectorLocation = iWStoCreate.PathName
                If Not featureDatasetName = "" Then
                    pWspFeature = iWStoCreate
                    ' Failure to open the feature dataset is expected when it does not exist yet.
                    ' The exception is swallowed so the create branch below can run.
                    Try
                        outDataset = pWspFeature.OpenFeatureDataset(featureDatasetName)
                    Catch ex As Exception

                    End Try
                    If outDataset Is Nothing Then
                        ' The new feature dataset takes the caller's spatial reference, so feature
                        ' classes created later in it inherit spRef.
                        outDataset = apProgMgr.pUtils.CreateDataset(featureDatasetName, iWStoCreate, spRef)
                    End If
                    vectorLocation = iWStoCreate.PathName & "\" & featureDatasetName
                End If
                ' Unique ID tables are created whenever a workspace was obtained, even if no
                ' feature dataset was requested. Their table names come from resource strings and
                ' their key columns are LAYERKEY, HYDROID and LAYERNAME. An exception here makes
                ' the whole method return Nothing.
                apProgMgr.CreateUniqueIdTables(iWStoCreate, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.conLayerDesc), apProgMgr.GetResString(ApConfigWork.ApKeyConstants.conFeatureName), "LAYERKEY", "HYDROID", "LAYERNAME")
            End If

            Return iWStoCreate
        Catch ex As Exception

        ' Any exception, including one from the workspace helpers or from CreateUniqueIdTables,
        ' discards the workspace and returns Nothing.
        Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' sets the renderer of the input layer from file with layer name.lyt
    ''' </summary>
    ''' <param name="apProgMgr">Programming working manager</param>
    ''' <param name="apLayer">Input AP Layer containing the tag name and the layer name</param>
    ''' <returns>true if succeeded, false otherwise.</returns>
    ''' <remarks></remarks>
    Public Shared Function SetRenderer(ByRef apProgMgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr, ByRef apLayer As ESRI.PRIREFEN.ApFramework.ApLayer) As Boolean
        ' True is returned when there is nothing to do, as here and when the layer or .lyr file is
        ' missing. False means only that an unexpected exception occurred.
        If ApProgMgrInMap Is Nothing Then
            Return True
        End If
        Try
            Dim sLayerFileCollection As String
            Dim pTheGeoFLayer As IGeoFeatureLayer
            Dim smpGeoFLayer As IGeoFeatureLayer
            Dim pThegRasLayer As IRasterLayer
            Dim smpgRasLayer As IRasterLayer
            ' The template file path is AppPath() followed by lyrfiles\<TagName>.lyr. The map
            ' layer is looked up by Name, so TagName and Name play different roles.
            sLayerFileCollection = AppPath() & "lyrfiles\" & apLayer.TagName & ".lyr"
            Dim pTheLayer As ILayer = m_gpUtilities.FindMapLayer(apLayer.Name)
            If pTheLayer Is Nothing Then
                Return True
            End If
            Select Case apLayer.LayerType
                Case ApLayer.ApLayerType.eExistingFeatureLayer
                    ' add symbology dialog will change to layer renderer as well
                    Try
                        ' Opening the template can throw if the file is absent or not a feature
                        ' layer. Both cases end as Nothing, and the method then returns True
                        ' without changes.
                        smpGeoFLayer = m_gpUtilities.OpenFeatureLayerFromString(sLayerFileCollection)
                    Catch ex As Exception
                        smpGeoFLayer = Nothing
                    End Try
                    pTheGeoFLayer = pTheLayer
                    If smpGeoFLayer Is Nothing Then
                        Return True
                    End If
                    ' Only the renderer is copied from the template. Other layer properties of the
                    ' map layer keep their current values.
                    pTheGeoFLayer.Renderer = smpGeoFLayer.Renderer
                    apProgMgr.pMxDoc.UpdateContents()

                Case ApLayer.ApLayerType.eExistingRasterLayer
                    Try
                        ' The raster branch opens the same .lyr path as a raster layer instead.
                        smpgRasLayer = m_gpUtilities.OpenRasterLayerFromString(sLayerFileCollection)
                    Catch ex As Exception
                        smpGeoFLayer = Nothing
                    End Try
                    pThegRasLayer = pTheLayer
                    If Not smpgRasLayer Is Nothing Then
                        pThegRasLayer.Renderer = smpgRasLayer.Renderer
                        ' AdaptRaster recalculates the copied renderer against the target layer's
                        ' own raster, so statistics-based classes match this raster and not the
                        ' template's.
                        CType(pThegRasLayer.Renderer, IRasterRenderer2).AdaptRaster(pThegRasLayer.Raster)
                        apProgMgr.pMxDoc.UpdateContents()
                    End If
            End Select
            ' Layer types other than existing feature or raster layers fall through the Select and
            ' return True untouched.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls geoprocessing tool to applay symbology to "w" map layer from "w".lyr file in "lyrfiles" folder.
    ''' </summary>
    ''' <param name="apProgMgr">Programming working manager</param>
    ''' <param name="apLayer">Input AP Layer containing the tag name.</param>
    ''' <returns>True for success, False otherwise.</returns>
    ''' <remarks></remarks>
    Public Shared Function ApplySymbology(ByRef apProgMgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr, ByRef apLayer As ESRI.PRIREFEN.ApFramework.ApLayer) As Boolean

        Try
            ' This uses the same lyrfiles\<TagName>.lyr convention as SetRenderer. A missing file
            ' returns False here, whereas SetRenderer returns True in that case.
            Dim sLayerFileCollection As String = AppPath() & "lyrfiles\" & apLayer.TagName & ".lyr"
            If Not System.IO.File.Exists(sLayerFileCollection) Then
                Return False
            End If
            Dim pGP As ESRI.ArcGIS.Geoprocessing.GeoProcessorClass = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
            Dim varArgs As IVariantArray = New VarArray
            varArgs.Add(apLayer.Name)
            varArgs.Add(sLayerFileCollection)
            ' The ApplySymbologyFromLayer tool receives the map layer name and the .lyr path. A
            ' tool failure throws and becomes False.
            CType(pGP, IGeoProcessor).Execute("ApplySymbologyFromLayer", varArgs, Nothing)
            apProgMgr.pMxDoc.UpdateContents()
            ' UpdateContents refreshes the table of contents, and Refresh redraws the view so the
            ' new symbology is shown at once.
            apProgMgr.pMxDoc.ActiveView.Refresh()
            Return True

        Catch ex As Exception
            Return False
        End Try
        Return ApplySymbology
    End Function

    ''' <summary>
    ''' Builds the AP layer full path
    ''' </summary>
    ''' <param name="ApLayer">AP Layer object</param>
    ''' <returns>string containing the layer path</returns>
    ''' <remarks></remarks>
    Public Shared Function GetApLayerFullPath(ByVal ApLayer As ApLayer, ByRef datapath As String) As String
        Dim sFeatureName As String
        Dim retval As String

        Try
            ' retval is set to "" first, so an exception anywhere below returns an empty string.
            ' datapath then holds whatever was built before the error.
            retval = ""
            datapath = ApLayer.TargetLocation
            ' Removing one trailing backslash keeps the joins below from producing a doubled
            ' separator.
            If datapath.EndsWith("\") Then datapath = datapath.Substring(0, datapath.Length - 1)

            sFeatureName = ApLayer.TargetDataset
            ' Example: TargetLocation "C:\data\", TargetDataset "Hydro" and Name "Streams" give
            ' datapath "C:\data\Hydro" and a result of "C:\data\Hydro\Streams".
            If Not sFeatureName = "" Then datapath = datapath & "\" & sFeatureName
            If datapath.EndsWith("\") Then datapath = datapath.Substring(0, datapath.Length - 1)


            Dim inFilename As String
            inFilename = ApLayer.Name
            ' An empty TargetDataset skips the middle part, so the result becomes
            ' "C:\data\Streams".
            retval = datapath & "\" & inFilename

        Catch ex As Exception

        End Try
        Return retval
    End Function
    ''' <summary>
    ''' gets the dataset from workspace using Data Studio  methods. calls base.GetDatasetByName
    ''' </summary>
    ''' <param name="hParentHwnd"></param>
    ''' <param name="WorkSpaceName"></param>
    ''' <param name="DatasetsName"></param>
    ''' <param name="DatasetName"></param>
    ''' <param name="DatasetType"></param>
    ''' <param name="pWorkspace"></param>
    ''' <param name="exmessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function GetDatasetByName(ByVal hParentHwnd As Integer, ByVal WorkSpaceName As String, _
    ByVal DatasetsName As String, ByVal DatasetName As String, Optional ByVal DatasetType As esriDatasetType = esriDatasetType.esriDTAny, Optional ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing, Optional ByRef exmessage As String = "") As ESRI.ArcGIS.Geodatabase.IGeoDataset

        Dim pSubsetDatasets As ESRI.ArcGIS.Geodatabase.IEnumDataset = Nothing
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim adataset As IDataset
        Dim thedataset As IDataset
        Dim DatasetPath As String
        Dim pFeaturews As IFeatureWorkspace
        Dim pRasterWS As IRasterWorkspace
        ' A new local ApUtilsGen is created for each call to open workspaces, and callerWorkspace
        ' records the caller's workspace so Finally does not release it.
        Dim m_pUtils As New ApFramework.ApUtilsGen
        Dim callerWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = pWorkspace

        Dim baseDatasetName As String
        ' Two names are prepared for matching: the upper-cased name for an exact comparison and
        ' the GetLayerBaseName form for a looser one.
        baseDatasetName = UCase(DatasetName)
        Dim layerBaseName As String
        layerBaseName = ApConfig.GetLayerBaseName(DatasetName)

        Try
            ' With no workspace supplied, WorkSpaceName is opened as a vector workspace. That
            ' workspace is then owned by this call and may be released in Finally.
            If pWorkspace Is Nothing Then pWorkspace = m_pUtils.OpenVectorWorkSpace(WorkSpaceName, hParentHwnd)

            ' Directory workspaces, such as shapefile or raster folders, are handled by path.
            ' DatasetsName, when given, is a subfolder of WorkSpaceName.
            If pWorkspace.IsDirectory Then
                If Not DatasetsName = "" Then
                        DatasetPath = ApFramework.ApConfigBasic.GetPathNameWithBackSlash(WorkSpaceName)
                        DatasetPath = DatasetPath & DatasetsName
                    Else
                        DatasetPath = pWorkspace.PathName
                    End If
                    ' Dir returns "" when the folder does not exist. pDataset then stays Nothing
                    ' and Nothing is returned.
                    If Not Dir(DatasetPath, FileAttribute.Directory) = "" Then

                        If DatasetType = esriDatasetType.esriDTRasterDataset Then
                            ' For rasters, the folder is opened as a raster workspace and the
                            ' raster is opened by name. Otherwise the folder is reopened as a
                            ' feature workspace and the feature class is opened.
                            pRasterWS = New RasterWorkspaceFactoryClass().OpenFromFile(DatasetPath, 0)
                            pDataset = (pRasterWS.OpenRasterDataset(DatasetName))
                        Else
                            pWorkspace = m_pUtils.OpenVectorWorkSpace(DatasetPath, hParentHwnd)
                            pFeaturews = pWorkspace
                            pDataset = pFeaturews.OpenFeatureClass(DatasetName)
                        End If
                    End If
                ElseIf DatasetsName = "*" Then
                    ' A DatasetsName of "*" searches the whole database through
                    ' GetpTableInWorkspace. Only a requested type of feature class is handled; any
                    ' other type returns Nothing.
                    pFeaturews = pWorkspace
                    If DatasetType = esriDatasetType.esriDTFeatureClass Then
                        thedataset = (m_pUtils.GetpTableInWorkspace(pFeaturews, DatasetName))
                        pDataset = thedataset
                    End If
                Else
                    If Not DatasetsName = "" Then
                        ' In a geodatabase, DatasetsName names a feature dataset. Asking for
                        ' esriDTFeatureDataset returns that dataset itself and skips the
                        ' enumeration.
                        adataset = GetpDataset(pWorkspace, DatasetsName, esriDatasetType.esriDTFeatureDataset)
                        If DatasetType = esriDatasetType.esriDTFeatureDataset Then
                            pDataset = adataset
                        ElseIf Not adataset Is Nothing Then
                            ' When the feature dataset exists, only its members are searched.
                            pSubsetDatasets = adataset.Subsets
                        Else
                            ' When the named feature dataset is not found, the search falls back
                            ' to the top-level datasets of the requested type.
                            pSubsetDatasets = pWorkspace.Datasets(DatasetType)
                        End If
                    Else
                        pSubsetDatasets = pWorkspace.Datasets(DatasetType)
                    End If
                    If Not pSubsetDatasets Is Nothing Then
                        ' Each dataset is matched first by exact name, ignoring case and
                        ' surrounding spaces, and then by layer base name. The type must also
                        ' equal DatasetType unless esriDTAny was asked for. The first hit in
                        ' enumeration order is returned.
                        pDataset = pSubsetDatasets.Next

                        Do While Not pDataset Is Nothing
                            ' This compares the upper-cased DatasetName against the trimmed,
                            ' upper-cased dataset name.
                            If baseDatasetName = Trim(UCase(pDataset.Name)) Then
                                If DatasetType = esriDatasetType.esriDTAny Then
                                    Return pDataset
                                Else
                                    If pDataset.Type = DatasetType Then
                                        Return pDataset
                                    End If
                                End If

                            End If
                            Dim thisLayerBaseName As String
                            thisLayerBaseName = ApConfig.GetLayerBaseName(pDataset.Name)

                            ' The base-name test lets a request match a dataset whose stored name
                            ' differs in a way GetLayerBaseName removes.
                            If UCase(layerBaseName) = UCase(thisLayerBaseName) Then
                                If DatasetType = esriDatasetType.esriDTAny Then
                                    Return pDataset
                                Else
                                    If pDataset.Type = DatasetType Then
                                        Return pDataset
                                    End If

                                End If
                            End If
                            pDataset = pSubsetDatasets.Next

                        Loop
                    End If
                End If
            ' Without a match, pDataset is Nothing after the enumeration ends. In the directory
            ' branch it holds whatever OpenFeatureClass or OpenRasterDataset returned.
            Return pDataset
        Catch ex As Exception
            ' Errors are written to the log with the -3024 tag, and the caller gets Nothing.
            write2Log("GetDatasetByName,-3024 " & ex.Message)
            Return Nothing
        Finally
            ' Finally runs after each Return, and pDataset still holds the returned object. Each
            ' helper COM object is released only if it is not that result and not the caller's
            ' workspace.
            If Not adataset Is Nothing AndAlso Not adataset Is pDataset Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(adataset)
                adataset = Nothing
            End If
            If Not thedataset Is Nothing AndAlso Not thedataset Is pDataset Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(thedataset)
                thedataset = Nothing
            End If
            If Not pFeaturews Is Nothing AndAlso Not pFeaturews Is callerWorkspace Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeaturews)
                pFeaturews = Nothing
            End If
            ' The raster workspace is always released once the raster dataset has been opened from
            ' it.
            If Not pRasterWS Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterWS)
                pRasterWS = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the Alluvial fan target AP Layer target location with target dataset
    ''' </summary>
    ''' <param name="sConfigNodeName">Configurion node</param>
    ''' <param name="pApLayer">AP Layer object</param>
    ''' <param name="mapElementName">layer name</param>
    ''' <returns>layer path</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAHTargetLocation(ByVal sConfigNodeName As String, ByRef pApLayer As ApFramework.ApLayer, ByVal mapElementName As String) As String
        Dim FullPath As String
        Dim targetLoc As String, target As String
        ' An empty target location, or one equal to the default-save-location resource string,
        ' means the path must be derived from configuration according to the layer type.
        If pApLayer.TargetLocation = "" OrElse pApLayer.TargetLocation = ApConfigWork.pApProgMgr.GetResString(ApFramework.ApConfigWork.ApKeyConstants.conDefault_Save_Location) Then

            If pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.eExistingFeatureLayer Then
                ' Existing feature layers take their folder from the vector location for this
                ' config node, and TargetDataset becomes the map element name.
                FullPath = ApConfigWork.apProgMgr.GetVectorLocation(sConfigNodeName, mapElementName)
                If FullPath.EndsWith("\") Then FullPath = Left(FullPath, Len(FullPath) - 1)

                pApLayer.TargetLocation = FullPath
                pApLayer.TargetDataset = mapElementName
            End If
            If pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.eExistingRasterLayer Then
                FullPath = ApConfigWork.apProgMgr.GetRasterLocation(sConfigNodeName, mapElementName)

                ' One trailing backslash is removed before comparing, so the EndsWith checks below
                ' work on a path without a final separator.
                If FullPath.EndsWith("\") Then FullPath = Left(FullPath, Len(FullPath) - 1)
                pApLayer.TargetLocation = FullPath
                If mapElementName <> "" Then
                    ' Example: a raster location of "C:\r\dem" with element "dem" already ends in
                    ' \dem and is not extended. A path ending in .gdb is never extended.
                    If Not FullPath.ToLower.EndsWith("\" + mapElementName.ToLower) AndAlso Not FullPath.ToLower.EndsWith(".gdb") Then
                        'add dataset only if it was not entered with target location
                        FullPath = FullPath & "\" & mapElementName
                        pApLayer.TargetDataset = mapElementName
                    End If
                End If
            End If
            If pApLayer.LayerType = ApLayer.ApLayerType.eSWMMLinkXLine Then
                ' SWMM link layers only get a vector location. Their TargetDataset keeps whatever
                ' value it already had.
                FullPath = ApConfigWork.apProgMgr.GetVectorLocation(sConfigNodeName, mapElementName)
                If FullPath.EndsWith("\") Then FullPath = Left(FullPath, Len(FullPath) - 1)
                pApLayer.TargetLocation = FullPath
            End If

        Else 'get from target location and target dataset from the config
            ' In this branch targetLoc is only a local copy, and pApLayer is not modified.
            targetLoc = pApLayer.TargetLocation
            target = pApLayer.TargetDataset
            If targetLoc.EndsWith("\") Then targetLoc = Left(targetLoc, Len(targetLoc) - 1)

            If Not target = "" Then
                If targetLoc.ToLower.EndsWith("\" + target.ToLower) = False Then
                    targetLoc = targetLoc & "\" & target
                End If
            End If
        End If
        If pApLayer.TargetDataset <> "" Then
            ' The result joins TargetLocation and TargetDataset with exactly one backslash. For
            ' example, "C:\out" and "Fan" give "C:\out\Fan".
            Return IIf(pApLayer.TargetLocation.EndsWith("\"), pApLayer.TargetLocation & pApLayer.TargetDataset, pApLayer.TargetLocation & "\" & pApLayer.TargetDataset)
        Else
            ' With no TargetDataset, the location alone is returned.
            Return pApLayer.TargetLocation
        End If
    End Function
    ''' <summary>
    '''checks that the unit is supported
    '''unsupported units are NauticalMiles, Decimaldegrees, Points,Unknown
    ''' </summary>
    ''' <param name="sUnit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function UnitSupported(ByVal sUnit As String) As Boolean
        ' Units are supported by default, and only a match against the list below turns the result
        ' False.
        UnitSupported = True
        Dim uList As IList(Of String) = New List(Of String)
        uList.Add("NauticalMiles")
        uList.Add("DecimalDegrees")
        uList.Add("Points")
        uList.Add("Unknown")

        For Each s In uList

            ' Contains is a case-sensitive substring test, so any unit string that includes one of
            ' these names, such as "UnknownUnits", is rejected too.
            If sUnit.Contains(s) Then
                Return False
            End If
        Next


    End Function

    ''' <summary>
    ''' Copies a feature class with the CopyFeatures_management tool. Returns True when the tool
    ''' completes and False when it throws.
    ''' </summary>
    Public Shared Function CopyFCGP(ByVal srcFC As Object, ByVal trgFC As String, ByVal trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel) As Boolean
        ' Create a new Geoprocessor
        'copy src table to trg table.  use ESRI default copy tool
        Dim pGp As ESRI.ArcGIS.Geoprocessing.GeoProcessor = Nothing
        Dim pasFeats As Boolean
        Dim pOverWrite As Boolean
        Dim args As IVariantArray
        Try
            pGp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            ' The geoprocessor's current AddOutputsToMap and OverwriteOutput values are saved so
            ' Finally can restore them.
            pasFeats = pGp.AddOutputsToMap
            pOverWrite = pGp.OverwriteOutput

            ' The copy is kept out of the map, and an existing feature class at trgFC is replaced
            ' rather than making the tool fail.
            pGp.AddOutputsToMap = False
            pGp.OverwriteOutput = True
            args = New VarArray()
            ' set inputs
            args.Add(srcFC)
            'set outputs
            args.Add(trgFC)
            ' Execute the tool
            pGp.Execute("CopyFeatures_management", args, trackCancel)
            Return True
        Catch ex As Exception
            Return False
        Finally
            'restore the Geoprocessor to original state
            If Not pGp Is Nothing Then
                pGp.AddOutputsToMap = pasFeats
                pGp.OverwriteOutput = pOverWrite
                pGp = Nothing
            End If
            args = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Extends the input line shapes.
    ''' Optionally incorporate the point inside the line.
    ''' </summary>
    ''' <param name="pFC">Feature class containing the lines.</param>
    ''' <param name="sExtType">Extend Type ( Start, End or All).</param>
    ''' <param name="dExt">Length to be extended.</param>
    ''' <param name="bAsRatio">If extend length type is ratio ( true ) length otherwise.</param>
    ''' <param name="pTrackCancel">Optional cancelling object.</param>
    ''' <param name="messages">GP messages object, optional.</param>
    ''' <param name="sMsg">Message containing error description.</param>
    ''' <returns>True if succeeded, False otherwise. Message contains error description</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function DoExtend(ByVal pFC As IFeatureClass, ByVal sExtType As String, ByVal dExt As Double, ByVal bAsRatio As Boolean, Optional ByVal pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = Nothing, Optional ByVal messages As IGPMessages = Nothing, Optional ByRef sMsg As String = "") As Boolean
        Dim CurrentFeatureCursor As IFeatureCursor = Nothing
        Dim pFeature As IFeature = Nothing
        Dim pGeoProcessorUtilities As IGPUtilities2 = Nothing
        Dim l1 As Long = DateTime.Now.Ticks()
        Try
            pGeoProcessorUtilities = New GPUtilitiesClass()

#Region "extend the input line shapes"

            Dim startPoint As IPoint
            Dim endPoint As IPoint

            ' The start extension uses a negative distance along the curve with esriExtendAtFrom,
            ' which puts the point before the first vertex.
            Dim dExtLength As Double = dExt * -1
            Dim shapeLenth As Double
            ' SetupEditSession must come before the update cursor so the feature updates run
            ' inside the edit session that Finally closes.
            DoExtend = True
            '1.1 start editing
            pGeoProcessorUtilities.SetupEditSession(pFC)

            '2. create a new feature cursor locating for features in the same feature dataset
            CurrentFeatureCursor = pFC.Update(Nothing, False)

            '3. create "empty geometry" which will be filled up by the projected geometry of the features, and the inserted geometry object
            pFeature = CurrentFeatureCursor.NextFeature()
            ' The loop works on a copy of each shape, adds the extension points to it and writes
            ' it back through the same update cursor.
            While Not pFeature Is Nothing

                '4. load start and project the polyline
                Dim pPolyline As IPolyline = pFeature.ShapeCopy
                Dim pPntColl As IPointCollection2
                Dim pPntCollExt As IPointCollection
                shapeLenth = pPolyline.Length

                ' pPntColl is the same polyline viewed as a point collection, so points inserted
                ' through it change pPolyline directly.
                pPntColl = pPolyline

#Region "extend the start point if necessary"

                If sExtType = K_START OrElse sExtType = K_ALL Then
                    startPoint = New PointClass
                    ' Example: with length 100 and dExt 5, the start point lies 5 units before the
                    ' start. With bAsRatio and dExt 0.1, it lies at -0.1 of the length.
                    pPolyline.QueryPoint(esriSegmentExtension.esriExtendAtFrom, dExtLength, bAsRatio, startPoint)

                End If
#End Region
#Region "extend the end point if necessary"
                If sExtType = K_END OrElse sExtType = K_ALL Then


                    endPoint = New PointClass

                    ' Example: with length 100 and dExt 5, the end point is queried at 105. As a
                    ' ratio with dExt 0.1, it is queried at 1.1, which is 10 percent past the end.
                    shapeLenth = If(bAsRatio, 1.0, shapeLenth) + dExt
                    pPolyline.QueryPoint(esriSegmentExtension.esriExtendAtTo, shapeLenth, bAsRatio, endPoint)

                End If
#End Region

                If Not startPoint Is Nothing Then
                    pPntCollExt = New MultipointClass
                    pPntCollExt.AddPoint(startPoint)
                    ' The start point is inserted at index 0 so it becomes the new first vertex.
                    pPntColl.InsertPointCollection(0, pPntCollExt)
                End If
                If Not endPoint Is Nothing Then
                    Dim temppoint As ESRI.ArcGIS.Geometry.IPoint
                    temppoint = pPntColl.Point(pPntColl.PointCount - 1)
                    ' Adding after the last index appends the end point as the new last vertex.
                    pPntColl.AddPoint(endPoint, , pPntColl.PointCount - 1)
                End If

                '8. write to feature class
                pFeature.Shape = pPolyline
                CurrentFeatureCursor.UpdateFeature(pFeature)
                ' Both points are cleared so that a feature processed only at one end does not
                ' reuse the previous feature's point.
                startPoint = Nothing
                endPoint = Nothing
                pFeature = CurrentFeatureCursor.NextFeature()
            End While
            DoExtend = True


#End Region

        Catch ex As Exception
            ' Any failure stops the loop, sets the result to False and appends the error text to
            ' both messages and sMsg.
            If Not messages Is Nothing Then
                messages.AddMessage("DoExtend: " & ex.Message)
            End If

            sMsg &= ex.Message
            DoExtend = False
        Finally
            If Not pGeoProcessorUtilities Is Nothing Then
                ' The edit session is closed whether or not the loop finished.
                pGeoProcessorUtilities.CleanupEditSession(False)
            End If

            If Not CurrentFeatureCursor Is Nothing Then
                ' The cursor and the last feature are released explicitly so the COM locks on the
                ' feature class do not wait for garbage collection.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(CurrentFeatureCursor)
                CurrentFeatureCursor = Nothing
            End If
            If Not pFeature Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If

            ' When bit 1 of the debug level is set, the timing text is appended to sMsg. Any
            ' error text appended in the Catch block is kept.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ' l1 holds the start ticks taken on entry, so the time covers the whole call,
                ' including the edit session setup.
                Dim sTime As String = "DoExtend completed. dt=" & GetDSMsg(l1, , , "0.00", "s")
                sMsg &= sTime
                If Not messages Is Nothing Then
                    messages.AddMessage(sTime)
                Else
                    ' Without a GP messages object, the timing goes to the program manager's
                    ' message output instead.
                    ApConfigWork.pApProgMgr.pUtils.SetMsg(sTime)
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Opens the feature class at path sFCPath
    ''' </summary>
    ''' <param name="pGPUtiles">Interface with the GP utilities to open the feature class</param>
    ''' <param name="sFCPath">String of the input path</param>
    ''' <param name="messages">GP Messages used to add warning message in case of error</param>
    ''' <returns>IFeatureClass if succeeded, null otherwise IFeatureClass.</returns>
    ''' <remarks></remarks>
    Public Shared Function OpenFeatureClass(ByRef pGPUtiles As IGPUtilities2, ByVal sFCPath As String, Optional ByVal messages As IGPMessages = Nothing) As IFeatureClass
        Try
            ' Open the line feature class if exist        
            Return pGPUtiles.OpenFeatureClassFromString(sFCPath)
        Catch ex As Exception
            ' On failure, the missing-dataset note and the full exception text are added when
            ' messages is given, and the function returns Nothing in either case.
            If Not messages Is Nothing Then
                messages.AddMessage("input dataset: " + sFCPath + " does not exist.")
                messages.AddMessage(ex.ToString())
                OpenFeatureClass = Nothing
            End If
        End Try
    End Function

End Class
