' Loads the layers listed in an XML configuration node into an ArcMap map and stores the chosen
' base HUC back into the configuration. First, each configured layer is matched to a map layer by
' dataset name. If any entry is still unmatched, the user is asked for a folder, and its last path
' segment is used as the base HUC and as the name of a personal geodatabase inside it. Entries
' still unmatched after an alias search are then tried as rasters, then as feature classes in
' several workspaces, and each one found is added to the map. The rest of the class reads the
' configuration XML, loads shared resource strings and searches a workspace for a dataset by name,
' including inside nested feature datasets.
Option Strict Off
Imports System.Xml
Imports System.Collections.Generic
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt
Imports System.Windows.Forms

Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Returns False on an exception or when the user cancels the folder or HUC prompt, and True
    ''' otherwise, including when pNode is Nothing or every layer is already in the map.
    ''' </summary>
    Public Shared Function loadLayers(ByVal pMap As IMap, _
            ByVal pNode As System.Xml.XmlNode, _
            ByVal sConfigNodeNameIn As String, _
            ByVal apFunctionName As String, _
            ByVal sLocationNodeName As String, _
            ByRef sMsg As String, Optional ByVal bRefreshMap As Boolean = True) As Boolean
        Dim pApLayers As ApLayers = Nothing
        Dim pLayer As ApLayer
        Dim psClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFlayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim player2 As ILayer
        Dim vRet As Boolean = False
        Dim cursor2 As IMouseCursor
        Dim pRasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pRasterLayer As IRasterLayer
        Dim pRasterWorkspace As IRasterWorkspace = Nothing
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Dim pWorkspaceAI As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Dim pWorkspaceToWrite As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Dim sBaseHUC As String = ""
        Dim sPath As String = ""
        Dim sTypeName As String = ""
        Dim lShapeType As Long

        Dim iLayerCount As Integer = 0
        Dim bShpInCurrentWs As Boolean = True
        ' An empty node name falls back to ConfigNodeName(""), and that result is what
        ' SetFunctionParam and GetFunctionNode receive later.
        If sConfigNodeNameIn = "" Then
            sConfigNodeNameIn = ConfigNodeName("")
        End If
        Try
            copyLayerFiles("", "", "", False)

            lShapeType = 2
            If Not pNode Is Nothing Then
                pApLayers = apProgMgr.GetApLayers(pNode, "TagName")
                'Check if the list is in the mxd
                bShpInCurrentWs = True
                For Each pLayer In pApLayers.Values
                    player2 = apProgMgr.pUtils.GetpLayerByDatasetName(pMap, pLayer.Name, "")
                    If Not player2 Is Nothing Then
                        pLayer.pLayer = player2
                    Else
                        bShpInCurrentWs = False
                    End If
                Next
            End If

            If Not bShpInCurrentWs Then
                sPath = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp) 'get the folder where mxd is stored
                ' lastPath is shared across calls, so the dialog opens at the last chosen folder,
                ' and at the mxd folder the first time.
                If lastPath = "" Then
                    lastPath = sPath
                End If
                Dim baseHucFolderDlg As FolderBrowserDialog = New FolderBrowserDialog
                baseHucFolderDlg.Description = "Select the 8-digit HUC directory"
                baseHucFolderDlg.SelectedPath = lastPath
                baseHucFolderDlg.ShowNewFolderButton = False
                Dim intResult As Integer = baseHucFolderDlg.ShowDialog
                ' Cancelling jumps past vRet = True, so the call returns False with no layers
                ' added and no configuration written.
                If intResult = DialogResult.Cancel Then
                    baseHucFolderDlg = Nothing
                    GoTo cleaningup
                End If
                Dim sFolder As String = baseHucFolderDlg.SelectedPath
                lastPath = sFolder
                ' The raster and vector workspaces are opened on the same chosen folder.
                pRasterWorkspace = apProgMgr.pUtils.OpenRasterWorkspace(sFolder)
                pWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace(sFolder, pApp.hWnd)

                ' A trailing backslash is removed and the last segment kept, so
                ' "C:\data\12345678\" becomes "C:\data\12345678", and then "12345678".
                sPath = IIf(Right(sFolder, 1) = "\", Left(sFolder, Len(sFolder) - 1), sFolder)
                i = InStrRev(sPath, "\")
                sPath = Right(sPath, Len(sPath) - i)

                sBaseHUC = sPath
                ' If the folder name is not numeric the user is prompted until a numeric value is
                ' typed, while an empty answer (InputBox also returns "" on Cancel) ends the call
                ' with False.
                If Not IsNumeric(sBaseHUC) Then
                    Do
                        sBaseHUC = InputBox("Please enter a base HUC number:", "Draft Lines Definition", sBaseHUC)
                        If sBaseHUC = "" Then
                            GoTo cleaningup
                        ElseIf Not IsNumeric(sBaseHUC) Then
                            ShowMsg("Invalid base HUC number is entered.", MsgBoxStyle.OkOnly, "", False, -1)
                        Else
                            Exit Do
                        End If
                    Loop
                End If

                cursor2 = New MouseCursor
                cursor2.SetCursor(2)

                ' The geodatabase name comes from sPath, the folder segment, and not from
                ' sBaseHUC, so a HUC typed at the prompt does not change which .mdb is opened.
                pWorkspaceToWrite = apProgMgr.pUtils.OpenAccessWorkSpace(System.IO.Path.Combine(sFolder, sPath & ".mdb"), pApp.hWnd)
                pWorkspaceAI = openAIWorkspace(sFolder) 'openAI

                ' Entries not matched by dataset name above are looked up here by alias. Matches by
                ' dataset name are kept and count as already loaded.
                For Each pLayer In pApLayers.Values
                    'set the layers that are already in the map

                    If pLayer.pLayer Is Nothing Then pLayer.pLayer = apProgMgr.pUtils.GetpLayerByName(pMap, pLayer.AliasName, False)

                Next
                ' Rasters are tried before feature classes, so an entry found as a raster already
                ' has pLayer.pLayer set and takes the "already exists" branch in the next loop.
                For Each pLayer In pApLayers.Values
                    'open the layer from the workspace
                    If pLayer.pLayer Is Nothing Then
                        pRasterDataset = apProgMgr.pUtils.OpenRasterDataset(pLayer.Name, "", pRasterWorkspace)
                        If Not pRasterDataset Is Nothing Then
                            'geodatabase or ai
                            pRasterLayer = New RasterLayer
                            pRasterLayer.CreateFromDataset(pRasterDataset)
                            ' A raster layer is shown under its dataset name, while feature layers
                            ' below are shown under their alias or tag.
                            pRasterLayer.Name = pLayer.Name
                            pLayer.pLayer = pRasterLayer
                            pMap.AddLayer(pRasterLayer)
                            iLayerCount += 1
                        End If

                    End If
                Next

                For Each pLayer In pApLayers.Values

                    If pLayer.pLayer Is Nothing Then
                        'geodatabase or ai
                        apProgMgr.SetMsg("Loading " & pLayer.Name)
                        ' Only entries of type CanBeFeatureLayer are tried here, so other
                        ' unmatched entries stay unloaded without a message.
                        If pLayer.LayerType = ApLayer.ApLayerType.CanBeFeatureLayer Then
                            ' The lookup goes to the folder's vector workspace first, then the
                            ' folder's .mdb, and then a coverage opened through the AI workspace
                            ' with a type name derived from the shape type.
                            psClass = apProgMgr.pUtils.OpenFeatureClass(pWorkspace, pLayer.Name)
                            If psClass Is Nothing Then
                                psClass = apProgMgr.pUtils.OpenFeatureClass(pWorkspaceToWrite, pLayer.Name)
                                If psClass Is Nothing Then
                                    sTypeName = getTypeName(pLayer.ShapeType)
                                    psClass = openAICoverage(pLayer.Name, sFolder, sTypeName, pLayer.Desc, pWorkspaceAI)
                                End If
                            End If

                            If Not psClass Is Nothing Then
                                'success
                                pFlayer = New FeatureLayer
                                pFlayer.FeatureClass = psClass
                                pMap.AddLayer(pFlayer)
                                pLayer.pLayer = pFlayer
                                sPath = pLayer.AliasName
                                ' An empty alias falls back to the tag name for the display name.
                                sPath = IIf(sPath = "", pLayer.TagName, sPath)
                                pFlayer.Name = sPath
                                iLayerCount += 1

                            End If
                        End If
                    Else
                        apProgMgr.SetMsg("Layer " & pLayer.Name & " already exists.")
                    End If
                Next

                'set the function parameter
                vRet = apProgMgr.SetFunctionParam(sConfigNodeNameIn, _
                        apFunctionName, sLocationNodeName, sBaseHUC, "")

                ' When SetFunctionParam fails, a new element named sLocationNodeName holding the
                ' base HUC is inserted under the function node instead.
                If Not vRet Then
                    'if not successful save it here
                    pNode = apProgMgr.GetFunctionNode(sConfigNodeNameIn, apFunctionName, "")
                    Dim pnode3 As System.Xml.XmlNode = apProgMgr.XMLMgr.CreateNode(sLocationNodeName, Nothing, Xml.XmlNodeType.Element, Nothing)
                    pnode3.InnerText = sBaseHUC
                    Call apProgMgr.XMLMgr.InsertNodeUnder(pNode, pnode3, True, Nothing, Nothing, True)

                    apProgMgr.SetMsg("Save the data location ...")
                End If

                setApLayerRenders(pApLayers, apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp) & "lyrfiles\", AppPath() & "lyrfiles\")

                If bRefreshMap Then
                    Call refreshMap(True, True)
                End If
                ' For example, three layers found in C:\data\12345678 give "3 layer(s) loaded from
                ' C:\data\12345678".
                sMsg = iLayerCount & " layer(s) loaded" & IIf(sFolder = "", ".", " from " & sFolder)
            End If

            ' This overwrites the SetFunctionParam result, so a failed save of the HUC still
            ' returns True.
            vRet = True
        Catch ex As Exception
            ' Layers added to the map before the exception stay in the map.
            write2Log("loadLayers,-1215 " & ex.Message, False)
            vRet = False
        End Try
' Both prompt cancellations and the exception path end here, and they all skip setting vRet to
' True.
cleaningup:
        Return vRet
    End Function

    ''' <summary>
    ''' Collects the Name of every child node under the root configuration node, and because
    ''' ChildNodes also holds comments and text, those appear as "#comment" or "#text".
    ''' </summary>
    Public Shared Function GetApplicationNames() As System.Collections.ArrayList
        Dim aryNames As System.Collections.ArrayList
        'Set element fields in arraylist for comoboxes
        Dim pnode As System.Xml.XmlNode
        Dim pnodelist As System.Xml.XmlNodeList

        Dim apChildnode As System.Xml.XmlNode
        aryNames = New System.Collections.ArrayList
        Try
            ' The result is an empty list when apProgMgr is Nothing, when the root node is missing
            ' or when an exception occurs.
            If Not apProgMgr Is Nothing Then
                apChildnode = apProgMgr.XMLMgr.GetNodeByName(apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_RootNodeName), Nothing)
                If Not apChildnode Is Nothing Then
                    pnodelist = apChildnode.ChildNodes
                    If Not pnodelist Is Nothing Then
                        For Each pnode In pnodelist
                            aryNames.Add(pnode.Name)
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
        End Try
        Return aryNames

    End Function
    ''' <summary>
    ''' A node that is not an XmlElement fails the conversion and the exception is swallowed, so
    ''' nothing is set and the caller is not told.
    ''' </summary>
    Shared Sub setAttribute(ByVal pNode As System.Xml.XmlNode, ByVal sName As String, ByVal sValue As String)
        Try
            Dim xmlE As XmlElement
            xmlE = pNode
            xmlE.SetAttribute(sName, sValue)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Fills the shared K_ keys from resource strings, and with On Error Resume Next a failed
    ''' lookup leaves that key unchanged and carries on with the next one.
    ''' </summary>
    Private Shared Sub iniConstants()

        ' The start ticks are handed to Write2Log so the elapsed time can be logged when bit 1 of
        ' ProgDebugLevel is set.
        Dim l As Long = Now.Ticks
        On Error Resume Next
        K_Title = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_Title)
        K_HelpTopic = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_HelpTopic)
        K_MapName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_MapName)
        K_DefaultLocation = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_DefaultLocation)
        K_Verify = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_Verify)
        K_VectorLocation = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_VectorLocation)
        K_RasterLocation = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_RasterLocation)
        K_SchemaDatabaseLocation = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_SchemaDatabaseLocation)
        K_DllPath = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_DllPath)
        K_RootNodeName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_RootNodeName)
        K_TemplateView = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_TemplateView)
        K_ProgParams = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_ProgParams)
        K_MapViews = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_MapViews)
        K_LayersNode = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_LayersNode)
        K_LayerNode = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_LayerNode)
        K_Fields = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_Fields)
        K_Field = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_Field)
        K_TargetLocation = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_TargetLocation)
        K_TargetDataset = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_TargetDataset)
        K_TagName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_TagName)
        K_Name = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_Name)
        K_Alias = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_Alias)
        K_Desc = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_Desc)
        K_LayerType = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_LayerType)
        K_FeatureType = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_FeatureType)
        K_ShapeType = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_ShapeType)
        K_CanCreate = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_CanCreate)
        K_Type = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_Type)
        K_FieldWidth = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_FieldWidth)
        K_Decimals = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_Decimals)
        K_AllowNull = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_AllowNull)
        K_Null = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_Null)
        K_DomainName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_DomainName)
        K_SubtypeName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_SubtypeName)
        K_ConfigNodeName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_ConfigNodeName)
        K_DefaultNodeName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_DefaultNodeName)
        K_ApFunctions = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_ApFunctions)
        K_ApFunction = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_ApFunction)
        K_HelpFileName = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_HelpFileName)
        K_HasZ = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_HasZ)
        K_HasM = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_HasM)

        K_Value = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_Value)

        K_UserForm = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_UserForm)
        K_UserFormdParams = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_UserFormdParams)
        K_AdditionalParams = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_AdditionalParams)
        K_Required = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_Required)
        K_ForInput = apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_ForInput)

        If (ProgDebugLevel And 1) = 1 Then
            Write2Log("iniConstangs: ", False, l, True, "")
        End If
    End Sub


    ''' <summary>
    ''' Return dataset by name in a geodatabase
    ''' </summary>
    ''' <param name="pWorkspace">Input workspace</param>
    ''' <param name="strDatasetName">Name of the dataset in the workspace</param>
    ''' <param name="intDataType">Data type ----  esriDatasetType</param>
    ''' <returns>Dataset in the input workspace</returns>
    Public Shared Function GetpDataset(ByVal pWorkspace As IWorkspace, ByVal strDatasetName As String,
                                       Optional ByVal intDataType As esriDatasetType = esriDatasetType.esriDTAny) As IDataset
        ' Holds the first match found and stays Nothing when nothing matches or an exception is
        ' swallowed.
        Dim pDataset As IDataset = Nothing
        Dim pTabDataset As IDataset

        Try
            ' Look for dataset existing in geodatabase root
            Dim pEnumDataset As IEnumDataset
            pEnumDataset = pWorkspace.Datasets(intDataType)
            ' Comparisons ignore case, and the stored name is trimmed only for the exact-match
            ' test.
            Dim strTempName As String = UCase(strDatasetName)

            pTabDataset = pEnumDataset.Next
            Do Until pTabDataset Is Nothing
                'for shapefile only
                If UCase(Trim(pTabDataset.Name)) = strTempName Or _
                    UCase(strDatasetName) = UCase(Right(pTabDataset.Name, Len(strDatasetName))) Then
                    pDataset = pTabDataset
                    Exit Do
                End If
                pTabDataset = pEnumDataset.Next
            Loop

            ' The second pass restarts the same enumeration and searches inside each feature
            ' dataset, which only works when intDataType lists feature datasets at the root, as
            ' the default esriDTAny does.
            If pDataset Is Nothing Then
                pEnumDataset.Reset()
                pTabDataset = pEnumDataset.Next
                Do Until pTabDataset Is Nothing
                    If pTabDataset.Type = esriDatasetType.esriDTFeatureDataset Then
                        ' The IDataset is passed where an IFeatureDataset is declared, which
                        ' Option Strict Off allows as a runtime conversion.
                        Dim pTabDatset2 As IDataset = GetpDatasetInFDS(pTabDataset, strTempName)
                        If Not pTabDatset2 Is Nothing Then
                            pDataset = pTabDatset2
                            Exit Do
                        End If
                    End If
                    pTabDataset = pEnumDataset.Next
                Loop
            End If

        Catch ex As Exception
        Finally
        End Try

        Return pDataset
    End Function
    ''' <summary>
    ''' Searches the subsets of a feature dataset depth-first with the same exact-or-suffix rule as
    ''' GetpDataset, and the first match at any depth is returned.
    ''' </summary>
    Public Shared Function GetpDatasetInFDS(ByVal pFeatureDataset As IFeatureDataset, ByVal sName As String) As IDataset
        Dim pDataset As IDataset = Nothing
        Dim pDatasetInFDS As IDataset
        Dim pEnumDatasetInFD As ESRI.ArcGIS.Geodatabase.IEnumDataset
        Dim sKey As String
        Try
            pEnumDatasetInFD = pFeatureDataset.Subsets
            pDatasetInFDS = pEnumDatasetInFD.Next
            sKey = UCase(sName)
            Do Until pDatasetInFDS Is Nothing

                If UCase(Trim(pDatasetInFDS.Name)) = sKey Or _
                    UCase(sName) = UCase(Right(pDatasetInFDS.Name, Len(sName))) Then
                    pDataset = pDatasetInFDS
                    Exit Do
                Else
                    If pDatasetInFDS.Type = esriDatasetType.esriDTFeatureDataset Then
                        ' The recursion result replaces pDataset, and a Nothing result lets the
                        ' loop go on with the next sibling.
                        pDataset = GetpDatasetInFDS(pDatasetInFDS, sName)
                        If Not pDataset Is Nothing Then Exit Do
                    End If
                End If

                pDatasetInFDS = pEnumDatasetInFD.Next
            Loop

        Catch ex As Exception
            ' Any exception is logged and the search returns Nothing, even if a match was found
            ' before it.
            Write2Log("GetpDatasetInFDS: " & ex.ToString, False, -1, True, "")
            pDataset = Nothing
        Finally
        End Try

        Return pDataset
    End Function
End Class
