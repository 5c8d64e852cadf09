' Loads the layers listed in an XML configuration node into an ArcMap map, fetching any that are
' missing from a folder the user picks, and offers helpers for the XML configuration and for
' finding datasets in a workspace. loadLayers first matches each configured entry to a map layer
' by dataset name, then by alias. Whatever is still missing is opened as a raster, then as a
' feature class from the folder's vector workspace, from a personal geodatabase named after the
' folder, or as a coverage. The chosen HUC number is then saved back into the configuration,
' renderers are applied from layer files and the map is optionally refreshed. iniConstants fills
' the shared K_ key strings from the program manager's resources, while GetpDataset and
' GetpDatasetInFDS together search a workspace and its nested feature datasets by case-insensitive
' name or name suffix.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Xml
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports System.Windows
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro
Imports System.IO
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ApConfig
    Inherits ApConfigWork

#Region " Apprach Configuration and Layer Management "

    ''' <summary>
    ''' Returns True when every configured layer is already in the map, when pNode is Nothing, or
    ''' when a loading pass finishes. Returns False when the user cancels the folder dialog or the
    ''' HUC prompt, or when an exception occurs, which is logged. sMsg is set only after a loading
    ''' pass. An empty sConfigNodeNameIn falls back to ConfigNodeName.
    ''' </summary>
    Public Shared Function loadLayers(ByVal pMap As IMap,
                                            ByVal pNode As Xml.XmlNode,
                                            ByVal sConfigNodeNameIn As String,
                                            ByVal apFunctionName As String,
                                            ByVal sLocationNodeName As String,
                                            ByRef sMsg As String,
                                            Optional ByVal bRefreshMap As Boolean = True) As Boolean
        ' Starts True so that a Nothing pNode skips the whole loading branch; the function then
        ' reports success without touching the map.
        Dim bExisted As Boolean = True
        Dim iCount As Integer = 0
        Dim apLayers As ApLayers = Nothing
        ' Set to False first so that every early Exit Function, from a cancelled dialog or prompt,
        ' returns False.
        loadLayers = False
        If sConfigNodeNameIn = "" Then sConfigNodeNameIn = ConfigNodeName

        Try
            copyLayerFiles()

            Dim eStep As Long = 2
            If Not pNode Is Nothing Then
                apLayers = apProgMgr.GetApLayers(pNode)
                bExisted = True
                ' Each entry whose dataset name already names a map layer gets that layer
                ' attached. A single miss is enough to trigger the folder prompt and the load
                ' passes below.
                For Each apLayer As ApLayer In apLayers.Values
                    Dim pLayer As ILayer = apProgMgr.pUtils.GetpLayerByDatasetName(pMap, apLayer.Name)
                    If Not (pLayer Is Nothing) Then
                        apLayer.pLayer = pLayer
                    Else
                        bExisted = False
                    End If
                Next
            End If

            If Not bExisted Then
                Dim sPath As String = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                ' lastPath is shared across calls, so the dialog reopens at the previously chosen
                ' folder. Only the first time does it start at the map document's path.
                If lastPath = "" Then lastPath = sPath
                Dim pFolderDialog As New FolderBrowserDialog()
                pFolderDialog.Description = "Select the 8-digit HUC directory"
                pFolderDialog.SelectedPath = lastPath
                pFolderDialog.ShowNewFolderButton = False
                Dim iResult As Integer = pFolderDialog.ShowDialog()
                ' On cancel the return value stays False and no layers are loaded.
                If iResult = DialogResult.Cancel Then
                    pFolderDialog = Nothing
                    Exit Function
                End If
                Dim sFolderPath As String = pFolderDialog.SelectedPath
                lastPath = sFolderPath
                Dim pWsRaster As IRasterWorkspace = apProgMgr.pUtils.OpenRasterWorkspace(sFolderPath)
                Dim pWsFD As IWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace(sFolderPath, pApp.hWnd)
                ' Takes the last folder name as the HUC candidate. For example,
                ' "C:\data\01010001\" loses its trailing backslash, the last "\" is found, and
                ' "01010001" remains.
                sPath = IIf(Right(sFolderPath, 1) = "\", Left(sFolderPath, Len(sFolderPath) - 1), sFolderPath)
                i = InStrRev(sPath, "\")
                sPath = Right(sPath, Len(sPath) - i)
                Dim sHucNumber As String = sPath
                ' A non-numeric folder name triggers a prompt that repeats until a numeric value
                ' is entered. An empty entry, including a cancelled box, ends the function with
                ' False.
                If Not IsNumeric(sHucNumber) Then
                    Do
                        sHucNumber = InputBox("Please enter a base HUC number:", "Draft Lines Definition", sHucNumber)
                        If sHucNumber = "" Then
                            Exit Function
                        End If
                        If Not IsNumeric(sHucNumber) Then
                            ApConfigBasic.ShowMsg("Invalid base HUC number is entered.", MsgBoxStyle.OkOnly, "", False, -1)
                        Else
                            Exit Do
                        End If
                    Loop
                End If

                Dim pMouseCursor As IMouseCursor = New MouseCursor()
                pMouseCursor.SetCursor(2)
                ' The personal geodatabase is expected at folder\foldername.mdb, built from the
                ' folder name rather than from a number typed into the prompt. For example,
                ' "C:\data\01010001" opens "C:\data\01010001\01010001.mdb".
                Dim pWsAccess As IWorkspace = apProgMgr.pUtils.OpenAccessWorkSpace(Path.Combine(sFolderPath, sPath & ".mdb"), pApp.hWnd)
                Dim pWsAI As IWorkspace = openAIWorkspace(sFolderPath)

                ' Entries without a match by dataset name above are looked up here by their alias
                ' name. Matches found by dataset name carry into the loading passes.
                For Each apLayer As ApLayer In apLayers.Values
                    If apLayer.pLayer Is Nothing Then apLayer.pLayer = apProgMgr.pUtils.GetpLayerByName(pMap, apLayer.AliasName)
                Next

                Dim pRasterDataset As IRasterDataset
                Dim pRasterLayer As IRasterLayer
                ' The raster pass runs before the feature-class pass, so a name found as a raster
                ' in the folder is never opened as a feature class. Added raster layers are
                ' displayed under their dataset name.
                For Each apLayer As ApLayer In apLayers.Values
                    If apLayer.pLayer Is Nothing Then
                        pRasterDataset = apProgMgr.pUtils.OpenRasterDataset(apLayer.Name, "", pWsRaster)
                        If Not pRasterDataset Is Nothing Then
                            pRasterLayer = New RasterLayer()
                            pRasterLayer.CreateFromDataset(pRasterDataset)
                            pRasterLayer.Name = apLayer.Name
                            apLayer.pLayer = pRasterLayer
                            pMap.AddLayer(pRasterLayer)
                            iCount += 1
                        End If
                    End If
                Next

                ' Only unresolved entries with LayerType 0 are opened as feature classes; other
                ' unresolved entries stay without a layer. Entries resolved earlier, including
                ' rasters added just above, report "already exists".
                For Each apLayer As ApLayer In apLayers.Values
                    If apLayer.pLayer Is Nothing Then
                        apProgMgr.SetMsg("Loading " & apLayer.Name)
                        If apLayer.LayerType = 0 Then
                            ' Lookup order is the folder's vector workspace, then the personal
                            ' geodatabase, then a coverage opened with a type name derived from
                            ' ShapeType. The first source that returns a feature class wins.
                            Dim pFeatureClass As IFeatureClass = apProgMgr.pUtils.OpenFeatureClass(CType(pWsFD, IFeatureWorkspace), apLayer.Name)
                            If pFeatureClass Is Nothing Then
                                pFeatureClass = apProgMgr.pUtils.OpenFeatureClass(CType(pWsAccess, IFeatureWorkspace), apLayer.Name)
                                If pFeatureClass Is Nothing Then
                                    Dim sTypeName As String = getTypeName(apLayer.ShapeType)
                                    pFeatureClass = openAICoverage(apLayer.Name, sFolderPath, sTypeName, apLayer.Desc, CType(pWsAI, IFeatureWorkspace))
                                End If
                            End If
                            If Not pFeatureClass Is Nothing Then
                                Dim pFeatureLayer As IFeatureLayer = New FeatureLayer()
                                pFeatureLayer.FeatureClass = pFeatureClass
                                pMap.AddLayer(pFeatureLayer)
                                apLayer.pLayer = pFeatureLayer
                                ' The layer is displayed under its alias, or under TagName when
                                ' the alias is empty.
                                Dim sName = apLayer.AliasName
                                sName = IIf(sName = "", apLayer.TagName, sName)
                                pFeatureLayer.Name = sName
                                iCount += 1
                            End If
                        End If
                    Else
                        apProgMgr.SetMsg("Layer " & apLayer.Name & " already exists.")
                    End If
                Next

                ' Stores the HUC number as this function's location parameter. If that fails, a
                ' new node named sLocationNodeName holding the number is inserted under the
                ' function's node instead.
                loadLayers = apProgMgr.SetFunctionParam(sConfigNodeNameIn, apFunctionName, sLocationNodeName, sHucNumber, "")

                If loadLayers = False Then
                    pNode = apProgMgr.GetFunctionNode(sConfigNodeNameIn, apFunctionName)
                    Dim pDestinationNode As XmlNode
                    pDestinationNode = apProgMgr.XMLMgr.CreateNode(sLocationNodeName)
                    pDestinationNode.InnerText = sHucNumber
                    apProgMgr.XMLMgr.InsertNodeUnder(pNode, pDestinationNode)
                    apProgMgr.SetMsg("Save the data location ...")

                End If
                ' Both layer-file folders are passed: the lyrfiles folder beside the map document
                ' and the one under the application path.
                setApLayerRenders(apLayers, apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp) & "lyrfiles\", AppPath() + "lyrfiles\")
                If bRefreshMap Then
                    refreshMap()
                End If

                ' For example, three loaded layers give "3 layer(s) loaded from C:\data\01010001".
                sMsg = iCount & " layer(s) loaded" & IIf(sFolderPath = "", ".", " from " & sFolderPath)
            End If
            ' Reached on both paths, so the SetFunctionParam result above does not affect the
            ' value returned.
            loadLayers = True
        Catch ex As Exception
            ApConfigBasic.write2Log("loadLayers,-1215 " + ex.Message)
            loadLayers = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the names of the child nodes of the root configuration node, whose name comes from
    ''' the E_RootNodeName resource. The list is empty when apProgMgr is not set, when the node is
    ''' missing, or when any error occurs.
    ''' </summary>
    Public Shared Function GetApplicationNames() As ArrayList
        GetApplicationNames = New ArrayList
        Try
            If Not apProgMgr Is Nothing Then
                Dim sName As String = apProgMgr.GetResString(ApKeyConstants.E_RootNodeName)
                Dim appNode As XmlNode = apProgMgr.XMLMgr.GetNodeByName(sName)
                If Not appNode Is Nothing Then
                    Dim funcList As XmlNodeList = appNode.ChildNodes
                    If Not funcList Is Nothing Then
                        For Each nodeChild As XmlNode In funcList
                            GetApplicationNames.Add(nodeChild.Name)
                        Next
                    End If
                End If

            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' The assignment to XmlElement fails for nodes that are not elements; the exception is
    ''' swallowed, so the call then does nothing.
    ''' </summary>
    Public Shared Sub setAttribute(ByVal pNode As XmlNode, ByVal sName As String, ByVal sValue As String)
        Try
            Dim pXmlEle As XmlElement = pNode
            pXmlEle.SetAttribute(sName, sValue)
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region " Apprach Geodatabase Management Functions "


    ''' <summary>
    ''' With On Error Resume Next, a failing lookup leaves that K_ field unchanged and moves on to
    ''' the next. If apProgMgr is not yet set, every lookup fails this way.
    ''' </summary>
    Private Shared Sub iniConstants()
        On Error Resume Next
        K_Title = apProgMgr.GetResString(ApKeyConstants.E_Title)
        K_HelpTopic = apProgMgr.GetResString(ApKeyConstants.E_HelpTopic)
        K_MapName = apProgMgr.GetResString(ApKeyConstants.E_MapName)
        K_DefaultLocation = apProgMgr.GetResString(ApKeyConstants.E_DefaultLocation)
        K_Verify = apProgMgr.GetResString(ApKeyConstants.E_Verify)
        K_VectorLocation = apProgMgr.GetResString(ApKeyConstants.E_VectorLocation)
        K_RasterLocation = apProgMgr.GetResString(ApKeyConstants.E_RasterLocation)
        K_SchemaDatabaseLocation = apProgMgr.GetResString(ApKeyConstants.E_SchemaDatabaseLocation)
        K_DllPath = apProgMgr.GetResString(ApKeyConstants.E_DllPath)

        K_RootNodeName = apProgMgr.GetResString(ApKeyConstants.E_RootNodeName)
        K_TemplateView = apProgMgr.GetResString(ApKeyConstants.E_TemplateView)
        K_ProgParams = apProgMgr.GetResString(ApKeyConstants.E_ProgParams)
        K_MapViews = apProgMgr.GetResString(ApKeyConstants.E_MapViews)
        K_LayersNode = apProgMgr.GetResString(ApKeyConstants.E_LayersNode)
        K_LayerNode = apProgMgr.GetResString(ApKeyConstants.E_LayerNode)
        K_Fields = apProgMgr.GetResString(ApKeyConstants.E_Fields)
        K_Field = apProgMgr.GetResString(ApKeyConstants.E_Field)

        K_TargetLocation = apProgMgr.GetResString(ApKeyConstants.E_TargetLocation)
        K_TargetDataset = apProgMgr.GetResString(ApKeyConstants.E_TargetDataset)
        K_TagName = apProgMgr.GetResString(ApKeyConstants.E_TagName)
        K_Name = apProgMgr.GetResString(ApKeyConstants.E_Name)
        K_Alias = apProgMgr.GetResString(ApKeyConstants.E_Alias)
        K_Desc = apProgMgr.GetResString(ApKeyConstants.E_Desc)
        K_LayerType = apProgMgr.GetResString(ApKeyConstants.E_LayerType)
        K_FeatureType = apProgMgr.GetResString(ApKeyConstants.E_FeatureType)
        K_ShapeType = apProgMgr.GetResString(ApKeyConstants.E_ShapeType)
        K_CanCreate = apProgMgr.GetResString(ApKeyConstants.E_CanCreate)
        K_Type = apProgMgr.GetResString(ApKeyConstants.E_Type)
        K_FieldWidth = apProgMgr.GetResString(ApKeyConstants.E_FieldWidth)
        K_Decimals = apProgMgr.GetResString(ApKeyConstants.E_Decimals)
        K_AllowNull = apProgMgr.GetResString(ApKeyConstants.E_AllowNull)
        K_Null = apProgMgr.GetResString(ApKeyConstants.E_Null)
        K_DomainName = apProgMgr.GetResString(ApKeyConstants.E_DomainName)
        K_SubtypeName = apProgMgr.GetResString(ApKeyConstants.E_SubtypeName)

        K_ConfigNodeName = apProgMgr.GetResString(ApKeyConstants.E_ConfigNodeName)
        K_DefaultNodeName = apProgMgr.GetResString(ApKeyConstants.E_DefaultNodeName)

        K_ApFunctions = apProgMgr.GetResString(ApKeyConstants.E_ApFunctions)
        K_ApFunction = apProgMgr.GetResString(ApKeyConstants.E_ApFunction)
        K_HelpFileName = apProgMgr.GetResString(ApKeyConstants.E_HelpFileName)

        K_HasZ = apProgMgr.GetResString(ApKeyConstants.E_HasZ)
        K_HasM = apProgMgr.GetResString(ApKeyConstants.E_HasM)

        K_Value = apProgMgr.GetResString(ApKeyConstants.E_Value)

        ' dialog form name
        K_UserForm = apProgMgr.GetResString(ApKeyConstants.E_UserForm)
        K_UserFormdParams = apProgMgr.GetResString(ApKeyConstants.E_UserFormdParams)
        K_AdditionalParams = apProgMgr.GetResString(ApKeyConstants.E_ADDITONALPARAMS)
        K_Required = apProgMgr.GetResString(ApKeyConstants.E_Required)
        K_ForInput = apProgMgr.GetResString(ApKeyConstants.E_ForInput)

    End Sub
#End Region

    ''' <summary>
    ''' Returns the first dataset of type intDataType (any type by default) whose name matches
    ''' case-insensitively, either exactly or as a suffix. For example, "Streams" matches
    ''' "dbo.STREAMS" and also "MYSTREAMS". Errors are swallowed and give Nothing.
    ''' </summary>
    Public Shared Function GetpDataset(ByVal pWorkspace As IWorkspace, ByVal strDatasetName As String, Optional ByVal intDataType As esriDatasetType = esriDatasetType.esriDTAny) As IDataset
        Dim pCurDataset As IDataset
        GetpDataset = Nothing
        Try
            Dim pTmpDataset As IDataset
            Dim pEnumDs As IEnumDataset
            pEnumDs = pWorkspace.Datasets(intDataType)

            Dim sUpperName As String = UCase(strDatasetName)
            pCurDataset = pEnumDs.Next
            Do Until pCurDataset Is Nothing
                ' The exact test trims the dataset's name, but the suffix test compares the
                ' untrimmed name.
                If UCase(Trim(pCurDataset.Name)) = sUpperName Or UCase(strDatasetName) = UCase(Right(pCurDataset.Name, Len(strDatasetName))) Then
                    GetpDataset = pCurDataset
                    Exit Do
                End If
                pCurDataset = pEnumDs.Next
            Loop

            ' Runs only when no top-level dataset matched, and a feature dataset whose own name
            ' matched would already have been returned. Reset rewinds the enumerator so each
            ' feature dataset can be searched.
            If GetpDataset Is Nothing Then
                'try to find it in feature datasets
                pEnumDs.Reset()
                pCurDataset = pEnumDs.Next
                Do Until pCurDataset Is Nothing
                    If pCurDataset.Type = esriDatasetType.esriDTFeatureDataset Then
                        pTmpDataset = GetpDatasetInFDS(pCurDataset, sUpperName)
                        If Not pTmpDataset Is Nothing Then
                            GetpDataset = pTmpDataset
                            Exit Do
                        End If
                    End If
                    pCurDataset = pEnumDs.Next
                Loop
            End If

        Catch ex As Exception


        Finally

        End Try

    End Function
    ''' <summary>
    ''' Searches the subsets of a feature dataset with the same exact-or-suffix rule, descending
    ''' depth-first into nested feature datasets. The first match is returned, and on an exception
    ''' the error is logged and Nothing is returned.
    ''' </summary>
    Public Shared Function GetpDatasetInFDS(ByVal pFeatureDataset As IFeatureDataset, ByVal sName As String) As IDataset
        Dim pCurDataset As IDataset
        GetpDatasetInFDS = Nothing
        Try
            Dim pEnumDs As IEnumDataset
            pEnumDs = pFeatureDataset.Subsets


            pCurDataset = pEnumDs.Next
            Dim sUpperName As String = UCase(sName)
            Do Until pCurDataset Is Nothing
                If UCase(Trim(pCurDataset.Name)) = sUpperName Or UCase(sName) = UCase(Right(pCurDataset.Name, Len(sName))) Then
                    GetpDatasetInFDS = pCurDataset
                    Exit Do
                End If
                If pCurDataset.Type = esriDatasetType.esriDTFeatureDataset Then
                    ' A nested search that finds nothing returns Nothing, so scanning continues
                    ' with the next sibling.
                    GetpDatasetInFDS = GetpDatasetInFDS(pCurDataset, sName)
                    If Not GetpDatasetInFDS Is Nothing Then Exit Do
                End If
                pCurDataset = pEnumDs.Next
            Loop
        Catch ex As Exception
            Write2Log("GetpDatasetInFDS: " + ex.ToString)
            GetpDatasetInFDS = Nothing
        Finally

        End Try


    End Function


End Class
