' Loads the layers listed in a configuration XML node into an ArcMap map, with shared helpers for
' reading the configuration and finding datasets in workspaces. loadLayers first matches each
' configured layer to a map layer by dataset name. If any are missing, it asks for a HUC data
' folder and opens raster, vector, Access and coverage workspaces from it. It then adds rasters
' before feature classes, saves the HUC in the configuration, applies renderers and refreshes the
' map. GetpDataset and GetpDatasetInFDS search a workspace, and then nested feature datasets, for
' a name. lastPath is shared across calls, so a later prompt opens at the last folder chosen.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.PRIREFEN.ApHydro
Imports System.Xml
Imports System.Windows.Forms


Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.IO

Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ADF

Imports ESRI.ArcGIS.Editor

Partial Public Class ApConfig : Inherits ApConfigWork

    ''' <summary>
    ''' Remembers the folder picked in the last browse dialog for the rest of the session. When it
    ''' is empty or unset, loadLayers seeds it from the map document path.
    ''' </summary>
    Protected Shared lastPath As String

    ''' <summary>
    ''' Returns True when no exception occurs, even if some layers could not be found or added.
    ''' Returns False on an exception, and also when the user cancels the folder dialog or the HUC
    ''' prompt, because Exit Function leaves the default False; sMsg is not set in those cases. sMsg
    ''' receives a summary only when the workspace branch runs.
    ''' </summary>
    Public Shared Function loadLayers(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal pNode As System.Xml.XmlNode, ByVal sConfigNodeNameIn As String, ByVal apFunctionName As String, ByVal sLocationNodeName As String, ByRef sMsg As String, Optional ByVal bRefreshMap As Boolean = True) As Boolean
        Dim pAppLayers As ApLayers = Nothing
        Dim pAppLayer As ApLayer
        Dim pLayer As ESRI.ArcGIS.Carto.ILayer
        Dim bAllFound As Boolean
        Dim pFolderBrowser As FolderBrowserDialog

        Dim pRasterWorkspace As IRasterWorkspace
        Dim pRasterDataset As IRasterDataset
        Dim pRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer

        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass

        Dim pVectorWS As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pAccessWS As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pAICoverageWS As ESRI.ArcGIS.Geodatabase.IWorkspace

        Dim sFlag As String = ""
        Dim sPath As String
        Dim sHUC As String
        Dim sName As String
        Dim iAdded As Integer = 0

        ' With a Nothing pNode this stays True, so the workspace branch is skipped and pAppLayers,
        ' still Nothing, is never enumerated.
        bAllFound = True


#If DEBUG Then
        Debug.WriteLine("  --- from ApConfig::loadLayers")
#End If
        ' An empty node name falls back to ConfigNodeName(), so later configuration writes always
        ' have a target section.
        If sConfigNodeNameIn = "" Then
            sConfigNodeNameIn = ConfigNodeName()
        End If


        Try
            '' 20131121 copy the layer files from AP mxd/lyrfiles to the user location
            '' since the layer renderer now uses private methods and cannot be easier updated by exported dlls from a mddllpath.
            copyLayerFiles("", "", "", False)

            '' Get the layers ..
            If Not pNode Is Nothing Then
                pAppLayers = apProgMgr.GetApLayers(pNode, "TagName")
                bAllFound = True
                ' A configured layer whose dataset is not already in the map clears bAllFound, and
                ' that is what triggers the folder prompt and workspace loading below.
                For Each pAppLayer In pAppLayers.Values
                    pLayer = apProgMgr.pUtils.GetpLayerByDatasetName(pMap, pAppLayer.Name, "")
                    If Not pLayer Is Nothing Then
                        pAppLayer.pLayer = pLayer
                    Else
                        bAllFound = False
                    End If
                Next
            End If


            '' Open alternative workspaces ..
            If bAllFound = False Then
                sPath = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                '' Allow the user to define location of workspaces if not defined ..
                If lastPath = "" Then lastPath = sPath

                pFolderBrowser = New System.Windows.Forms.FolderBrowserDialog
                pFolderBrowser.Description = "Select the 8-digit HUC directory"
                pFolderBrowser.SelectedPath = lastPath
                pFolderBrowser.ShowNewFolderButton = False
                ' Cancelling ends the call before any workspace is opened or any layer is added.
                If pFolderBrowser.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                    pFolderBrowser = Nothing
                    Exit Function
                End If
                sPath = pFolderBrowser.SelectedPath
                lastPath = sPath

                pRasterWorkspace = apProgMgr.pUtils.OpenRasterWorkspace(sPath)
                ' Raster and vector workspaces both open on the chosen folder itself, before the
                ' HUC is resolved.
                pVectorWS = apProgMgr.pUtils.OpenVectorWorkSpace(sPath, pApp.hWnd)

                '' Get the HUC number from the folder name ..
                sName = IIf(Microsoft.VisualBasic.Right(sPath, 1) = "\", Microsoft.VisualBasic.Left(sPath, Len(sPath) - 1), sPath)
                ' The folder name is taken after the last backslash once any trailing one is
                ' removed. For example, C:\data\02040205\ becomes C:\data\02040205 (16
                ' characters); the last backslash is at 8, so Right keeps 8 characters, giving
                ' 02040205.
                i = InStrRev(sName, "\")
                sName = Microsoft.VisualBasic.Right(sName, Len(sName) - i)
                sHUC = sName
                ' A non-numeric folder name triggers a prompt that repeats until a numeric value
                ' is entered. An empty reply, which includes cancelling the InputBox, ends the
                ' function.
                If Not IsNumeric(sHUC) Then
                    Do While True
                        sHUC = InputBox("Please enter a base HUC number:", "Draft Lines Definition", sHUC)
                        If sHUC = "" Then Exit Function
                        If IsNumeric(sHUC) Then Exit Do
                        ShowMsg("Invalid base HUC number is entered.", MsgBoxStyle.OkOnly, "", False, -1L)
                    Loop
                End If

                Dim myCur As New ESRI.ArcGIS.Framework.MouseCursor
                myCur.SetCursor(2)


                ' The Access database is named after the folder (sName), not the HUC the user
                ' typed. A folder called data opens data.mdb even if 02040205 was entered.
                pAccessWS = apProgMgr.pUtils.OpenAccessWorkSpace(System.IO.Path.Combine(sPath, sName & ".mdb"), pApp.hWnd)

                pAICoverageWS = openAIWorkspace(sPath)

                ' Layers not matched by dataset name above are looked up by alias name. Matches made
                ' by dataset name are kept.
                For Each pAppLayer In pAppLayers.Values
                    If pAppLayer.pLayer Is Nothing Then pAppLayer.pLayer = apProgMgr.pUtils.GetpLayerByName(pMap, pAppLayer.AliasName, False)
                Next

                '' Add rasters..
                ''
                For Each pAppLayer In pAppLayers.Values
                    If pAppLayer.pLayer Is Nothing Then
                        pRasterDataset = apProgMgr.pUtils.OpenRasterDataset(pAppLayer.Name, "", pRasterWorkspace)
                        If Not pRasterDataset Is Nothing Then
                            ' Each new raster layer takes the configured Name, and pLayer is set
                            ' before the layer is added, so the feature loop that follows skips
                            ' it.
                            pRasterLayer = New ESRI.ArcGIS.Carto.RasterLayer
                            pRasterLayer.CreateFromDataset(pRasterDataset)
                            pRasterLayer.Name = pAppLayer.Name
                            pAppLayer.pLayer = pRasterLayer
                            pMap.AddLayer(pRasterLayer)
                            iAdded = iAdded + 1


                        End If
                    End If
                Next

                '' Add from the vector workspaces
                ''
                For Each pAppLayer In pAppLayers.Values
                    ' Only layers still unresolved after the raster pass reach here. Layers
                    ' already filled (matched in the map or added as rasters) only produce an
                    ' "already exists" status message.
                    If pAppLayer.pLayer Is Nothing Then
                        apProgMgr.SetMsg("Loading " & pAppLayer.Name)

                        ' Feature classes are looked for in order: the folder's vector workspace,
                        ' then the HUC-named Access database, then the coverage workspace. Only
                        ' FeatureLayer entries get this lookup.
                        If pAppLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                            pFC = apProgMgr.pUtils.OpenFeatureClass(pVectorWS, pAppLayer.Name)
                            If pFC Is Nothing Then
                                pFC = apProgMgr.pUtils.OpenFeatureClass(pAccessWS, pAppLayer.Name)
                                If pFC Is Nothing Then
                                    ' Open the layers from original AICoverage files first in order to set HucLevel0 and mapId, such as HR or ATC
                                    ' Otherwise the geoprocessings may not be run properly if these values is not defined.
                                    Dim sAIOriginalGeometryFile As String = getTypeName(pAppLayer.ShapeType)
                                    pFC = openAICoverage(pAppLayer.Name, sPath, sAIOriginalGeometryFile, pAppLayer.Desc, pAICoverageWS)
                                End If
                            End If
                            If Not pFC Is Nothing Then
                                pFeatureLayer = New FeatureLayer
                                pFeatureLayer.FeatureClass = pFC
                                pMap.AddLayer(pFeatureLayer)
                                pAppLayer.pLayer = pFeatureLayer
                                sFlag = pAppLayer.AliasName
                                ' The display name is the alias, or the TagName when the alias is
                                ' empty.
                                sFlag = IIf(sFlag = "", pAppLayer.TagName, sFlag)
                                pFeatureLayer.Name = sFlag
                                iAdded = iAdded + 1
                            End If
                        End If
                    Else
                        apProgMgr.SetMsg("Layer " & pAppLayer.Name & " already exists.")
                    End If
                Next

                '' Save the data location ..
                bAllFound = apProgMgr.SetFunctionParam(sConfigNodeNameIn, apFunctionName, sLocationNodeName, sHUC, "")
                '' Save the data location ..
                If Not bAllFound Then
                    pNode = apProgMgr.GetFunctionNode(sConfigNodeNameIn, apFunctionName, "")
                    Dim pNewNode As System.Xml.XmlNode
                    pNewNode = apProgMgr.XMLMgr.CreateNode(sLocationNodeName, Nothing, System.Xml.XmlNodeType.Element, Nothing)
                    pNewNode.InnerText = sHUC
                    ' The new element is placed under the function's node found by
                    ' GetFunctionNode, so the HUC is kept for later sessions.
                    apProgMgr.XMLMgr.InsertNodeUnder(pNode, pNewNode, True, Nothing, Nothing, True)

                    apProgMgr.SetMsg("Save the data location ...")
                End If

                ' Renderers are applied from two lyrfiles folders: one under the map document path
                ' and one under the application path. Both folder names are appended directly to
                ' those paths.
                setApLayerRenders(pAppLayers, apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp) & "lyrfiles\", AppPath() & "lyrfiles\")

                If bRefreshMap Then
                    refreshMap(True, True)
                End If

                ' For example, three added layers from C:\data\02040205 give "3 layer(s) loaded
                ' from C:\data\02040205".
                sMsg = iAdded & " layer(s) loaded" & IIf(sPath = "", ".", " from " & sPath)
            End If

            ' Reached only without an exception, so any earlier False from SetFunctionParam is
            ' overwritten here.
            bAllFound = True
        Catch ex As Exception
            ' The exception is logged and the call reports failure; layers added before the error
            ' stay in the map.
            write2Log("loadLayers,-1215 " & ex.Message, False)
            bAllFound = False
        End Try
        Return bAllFound

    End Function

    ''' <summary>
    ''' Returns the element names of the direct children of the root configuration node, whose name
    ''' comes from a resource string. The list is empty when the program manager or the node is
    ''' missing, or when reading fails, because errors are swallowed.
    ''' </summary>
    Public Shared Function GetApplicationNames() As System.Collections.ArrayList


        Dim ltic As Long
        ltic = DateTime.Now.Ticks

        Dim pApplicationsNode As System.Xml.XmlNode
        Dim sConfigNodeNameIn As String
        Dim pChildNodes As System.Xml.XmlNodeList
        Dim pChildnode As System.Xml.XmlNode

        Dim pAL_ApplicationNames As New System.Collections.ArrayList
        Try

            If Not apProgMgr Is Nothing Then
                sConfigNodeNameIn = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopRootNodeName)
                pApplicationsNode = apProgMgr.XMLMgr.GetNodeByName(sConfigNodeNameIn, Nothing)
                If Not pApplicationsNode Is Nothing Then
                    pChildNodes = pApplicationsNode.ChildNodes
                    If Not pChildNodes Is Nothing Then
                        ' Every child node is added, with no filter on node type or duplicate
                        ' names.
                        For Each pChildnode In pChildNodes
                            pAL_ApplicationNames.Add(pChildnode.Name)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Return pAL_ApplicationNames
    End Function
    ''
    ''
    ''
    Public Shared Sub setAttribute(pNode As System.Xml.XmlNode, sName As String, sValue As String)

        Try
            Dim pXe As System.Xml.XmlElement
            pXe = pNode
            pXe.SetAttribute(sName, sValue)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Loads the K_ shared key names from resource strings through the program manager. These names
    ''' are what the rest of the configuration code uses to find XML nodes and attributes.
    ''' </summary>
    Private Shared Sub iniConstants()

        Dim ltic As Long
        ltic = DateTime.Now.Ticks

        ' A lookup that fails leaves that constant at its previous value and the sub goes on to
        ' the next one, so one missing resource does not stop the others.
        On Error Resume Next
        K_Title = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopTitle)
        K_HelpTopic = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopHelpTopic)

        K_MapName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopMapName)
        K_DefaultLocation = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopDefaultLocation)

        K_Verify = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopVerify)

        K_VectorLocation = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopWorkspaceVector)
        K_RasterLocation = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopWorkspaceRaster)
        K_SchemaDatabaseLocation = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopSchemaDatabase)

        K_DllPath = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopDllPath)


        K_RootNodeName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopRootNodeName)
        K_TemplateView = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopTemplateView)
        K_ProgParams = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopProgParams)

        K_MapViews = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopMapViews)


        K_LayersNode = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopLayersNode)
        K_LayerNode = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopLayerNode)

        K_Fields = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopFields)
        K_Field = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopField)

        K_TargetLocation = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopTargetLocation)

        K_TargetDataset = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopTargetDataset)
        K_TagName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopTagName)
        K_Name = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopName)
        K_Alias = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopAlias)

        K_Desc = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopDesc)
        K_LayerType = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopLayerType)
        K_FeatureType = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopFeatureType)
        K_ShapeType = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopShapeType)

        K_CanCreate = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopCanCreate)

        K_Type = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopType)
        K_FieldWidth = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopFieldWidth)

        K_Decimals = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopDecimals)
        K_AllowNull = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopAllownull)
        K_Null = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopNull)
        K_DomainName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopDomainName)

        K_SubtypeName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopSubtypeName)
        K_ConfigNodeName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopConfigNodeName)
        K_DefaultNodeName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopDefaultNodeName)

        K_ApFunctions = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopApFunctions)
        K_ApFunction = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopApFunction)
        K_HelpFileName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopHelpFileName)


        K_HasZ = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopHasZ)
        K_HasM = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopHasM)

        K_Value = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopValue)


        K_UserForm = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_PopUserForm)
        K_UserFormdParams = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_UserFormdParams)

        K_AdditionalParams = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_AdditionalParams)

        K_Required = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_Required)
        K_ForInput = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_ForInput)

    End Sub

    ''' <summary>
    ''' Returns the first dataset in the workspace whose name matches strDatasetName, ignoring case.
    ''' A match is either the full name or a name that ends with the requested text, so Streams
    ''' matches HR_Streams. Returns Nothing if none is found or an error occurs.
    ''' </summary>
    Public Shared Function GetpDataset(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal strDatasetName As String, Optional ByVal intDataType As ESRI.ArcGIS.Geodatabase.esriDatasetType = esriDatasetType.esriDTAny) As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pEnumDataset As IEnumDataset
        Dim pDataset As IDataset = Nothing
        Dim pTest As IDataset
        Dim sUcaseName, sDsName As String

        Try
            ' The intDataType filter also limits the second pass: feature datasets are searched
            ' only if this enumeration includes them, as it does with the default esriDTAny.
            pEnumDataset = pWorkspace.Datasets(intDataType)
            sUcaseName = UCase(strDatasetName)
            pTest = pEnumDataset.Next()
            Do Until pTest Is Nothing
                ' The exact comparison trims the dataset name, but the suffix comparison below
                ' uses the untrimmed name.
                sDsName = UCase(Trim(pTest.Name))
                '' search dataset for exact or subset name matching
                '' 
                If sDsName = sUcaseName Or UCase(strDatasetName) = UCase(Right(pTest.Name, Len(strDatasetName))) Then
                    pDataset = pTest
                    Exit Do
                End If
                pTest = pEnumDataset.Next
            Loop

            ''
            '' search dsnames in fds .. HR or FC coverages
            ''
            If pDataset Is Nothing Then
                ' The same enumeration is rewound so the second pass can visit feature datasets
                ' and search inside them, but only when no top-level match was found.
                pEnumDataset.Reset()
                pTest = pEnumDataset.Next()
                Do Until pTest Is Nothing
                    If pTest.Type = esriDatasetType.esriDTFeatureDataset Then
                        pDataset = GetpDatasetInFDS(pTest, sUcaseName)
                        If Not pDataset Is Nothing Then
                            Exit Do
                        End If
                    End If
                    pTest = pEnumDataset.Next()
                Loop
            End If

        Catch ex As Exception
        End Try
        Return pDataset
    End Function

    ''' <summary>
    ''' Searches a feature dataset's subsets depth-first for sName, using the same exact or
    ''' ending-with, case-insensitive rule as GetpDataset. It returns the first match, and the first
    ''' match found in a nested feature dataset ends the search.
    ''' </summary>
    Public Shared Function GetpDatasetInFDS(ByVal pFeatureDataset As IFeatureDataset, ByVal sName As String) As IDataset
        Dim pDataset As IDataset = Nothing
        Dim pSubDataset As IDataset
        Dim pSubEnumDataset As IEnumDataset
        Dim sSubsetName As String
        Dim ltic As Long
        ltic = DateTime.Now.Ticks

        Try

            pSubEnumDataset = pFeatureDataset.Subsets
            pSubDataset = pSubEnumDataset.Next()
            sSubsetName = UCase(sName)
            Do Until pSubDataset Is Nothing
                If UCase(Trim(pSubDataset.Name)) = sSubsetName Or UCase(sName) = UCase(Right(pSubDataset.Name, Len(sName))) Then
                    pDataset = pSubDataset
                    Exit Do
                Else
                    ' A nested feature dataset is searched only when its own name did not match.
                    ' If it did match, it is itself the result.
                    If pSubDataset.Type = esriDatasetType.esriDTFeatureDataset Then
                        pDataset = GetpDatasetInFDS(pSubDataset, sName)
                        If Not pDataset Is Nothing Then Exit Do
                    End If
                End If
                pSubDataset = pSubEnumDataset.Next
            Loop

        Catch ex As Exception
            ' Errors are logged and make the whole search return Nothing, even if a match was set
            ' earlier.
            Write2Log("GetpDatasetInFDS: " & ex.ToString, False, -1L, True, "", Nothing)
            pDataset = Nothing

        End Try
        Return pDataset

    End Function

End Class
