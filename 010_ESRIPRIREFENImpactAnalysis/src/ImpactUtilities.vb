' Shared helpers and name constants for an ArcMap extension that tracks impact points, land use,
' traces, watersheds and their MDS, project, group and scenario nodes. The constants supply layer,
' field, table, menu-label, tree-view and XML-attribute names. The functions read attributes from
' XML configuration templates, build missing XML element chains, and add feature classes, rasters,
' TINs and standalone tables to a map. AddLayer2Map sorts a path by dataset type and hands it to
' the matching Add*2Map routine. Those routines ask ApConfigWork.apProgMgr.pUtils whether the
' layer is already present, and call ExpandLayer after adding one. Most routines catch every
' exception and return Nothing, an empty string or False, so callers must check what comes back.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.AHMapExporter
Imports ESRI.PRIREFEN.WshpTools

<System.CLSCompliant(False)> _
Partial Public Class ImpactUtilities
    '**********************************************************
    'This class contains all common utility fiunctions
    '**********************************************************

    Public Const MDSNew As String = "New"
    ''' <summary>
    ''' Some labels share the same text. GroupActivate, ScenarioActivate and MDSActivate are all
    ''' "Activate", MDSConfigure equals ProjectsConfigure, and GroupCopyScenario equals
    ''' ScenarioCopy, so matching a menu label by its text alone cannot tell these entries apart.
    ''' </summary>
    Public Const MDSCopy As String = "Copy"
    Public Const MDSPaste As String = "Paste"
    Public Const MDSDelete As String = "Delete"
    Public Const MDSActivate As String = "Activate"
    Public Const MDSRename As String = "Rename"
    Public Const MDSRefresh As String = "Refresh"
    Public Const MDSMove As String = "Move"
    Public Const MDSConfigure As String = "Configure"

    'projects metadata set behaviors
    Public Const ProjectsConfigure As String = "Configure"
    Public Const ProjectsNewProject As String = "New Project"

    'New project container behavior
    Public Const ProjectsNew As String = "New Project Group"
    Public Const ProjectsAdd As String = "Add Project Group"


    'project node behaviors
    Public Const GroupNew As String = "New Group"
    Public Const GroupPaste As String = "Paste Group"

    'project node behaviors
    Public Const ProjectDeleteProject As String = "Delete Project"
    Public Const ProjectRenameProject As String = "Rename Project"

    'group behaviors


    Public Const GroupActivate As String = "Activate"
    Public Const GroupDelete As String = "Delete Group"
    Public Const GroupRename As String = "Rename Group"
    Public Const GroupNewScenario As String = "New Scenario"
    Public Const GroupCopyScenario As String = "Copy Scenario"
    Public Const GroupPasteScenario As String = "Paste Scenario"
    Public Const GroupCopy As String = "Copy Group"

    'scenario behaviors
    Public Const ScenarioActivate As String = "Activate"
    Public Const ScenarioDelete As String = "Delete Scenario"
    Public Const ScenarioCopy As String = "Copy Scenario"
    Public Const ScenarioInformation As String = "Information"
    Public Const ScenarioConfigure As String = "Configure Scenario"
    Public Const ScenarioExtent As String = "Set Extent"
    Public Const ScenarioRename As String = "Rename Scenario"

    Public Shared Shadows ErrMsg As String


    Private m_pXMLDoc As XmlDocument

    'ImpactPoint
    Public Shared ImpactPointLayer As String = "ImpactPoint"
    ''' <summary>
    ''' These names are Shared fields, not constants, so any caller can reassign them at run time,
    ''' and every later reader sees the new value.
    ''' </summary>
    Public Shared ImpactPoint_HydroID As String = "HydroID"
    Public Shared ImpactPoint_DrainID As String = "DrainID"
    Public Shared ImpactPoint_Name As String = "Name"
    Public Shared ImpactPoint_Descript As String = "Descript"
    Public Shared ImpactPoint_LATITUDE As String = "LATITUDE"
    Public Shared ImpactPoint_LONGITUDE As String = "LONGITUDE"
    Public Shared ImpactPoint_HUC As String = "HUC"
    Public Shared ImpactPoint_HU_AREA As String = "HU_AREA"
    Public Shared ImpactPoint_HUC_EX As String = "HUC_EX"
    Public Shared ImpactPoint_Projects As String = "Projects"
    Public Shared ImpactPoint_Landuse As String = "Landuse"
    Public Shared ImpactPoint_HU_NAME As String = "HU_NAME"

    'Landuse layer, handles both shapefile and grid landuse
    Public Shared LandUseLayer As String = "LandUse"
    Public Shared LandUse_HydroID As String = "HydroID"
    Public Shared LandUse_ImpactID As String = "ImpactID"
    Public Shared LandUse_Landuse As String = "Landuse"
    Public Shared LandUse_LUArea As String = "LUArea"
    Public Shared LandUse_FeatureID As String = "FeatureID"
    Public Shared LandUse_GridCode As String = "GridCode"
    Public Shared LanduseLUTTable As String = "LanduseLUT"
    Public Shared LanduseLUT_LUCode As String = "LUCode"
    Public Shared LanduseLUT_LUDesc As String = "LUDesc"

    'Trace layer
    Public Shared TraceLayer As String = "Trace"
    Public Shared Trace_HydroID As String = "HydroID"
    Public Shared Trace_ImpactID As String = "ImpactID"
    Public Shared Trace_DrainID As String = "DrainID"

    'TracePath table
    Public Shared TracePathTable As String = "TracePath"
    Public Shared TracePath_FeatureID As String = "FeatureID"
    Public Shared TracePath_Sequence As String = "Sequence"
    Public Shared TracePath_ComID As String = "ComID"
    Public Shared TracePath_ReachCode As String = "ReachCode"
    Public Shared TracePath_Name As String = "Name"
    Public Shared TracePath_CumDist As String = "CumDist"
    Public Shared TracePath_Distance As String = "Distance"

    'watershed
    Public Shared WatershedLayer As String = "Watershed"
    Public Shared Watershed_HydroID As String = "HydroID"
    Public Shared Watershed_DrainID As String = "DrainID"
    Public Shared Watershed_Name As String = "Name"
    Public Shared Watershed_Descript As String = "Descript"
    Public Shared Watershed_GlobalWshd As String = "GlobalWshd"
    Public Shared Watershed_RELATEDOIDS As String = "RELATEDOIDS"
    Public Shared Watershed_DRNAREA As String = "DRNAREA"

    'huc8
    Public Shared HUC8Layer As String = "HUC8"
    ''' <summary>
    ''' The trailing notes on these HUC8 names are sample attribute values; the code never assigns
    ''' them to anything.
    ''' </summary>
    Public Shared HUC8_AREA As String = "AREA"                  '-1.00000000000000E+308
    Public Shared HUC8_PERIMETER As String = "PERIMETER"
    Public Shared HUC8_TX_BASINS_ As String = "TX_BASINS_"      '-1.00000000000000E+308
    Public Shared HUC8_TX_BASINS1 As String = "TX_BASINS1"      '<Null>
    Public Shared HUC8_HUC As String = "HUC"                    '02110105
    Public Shared HUC8_NAME As String = "NAME"                  'Edisto-Salkehatchie
    Public Shared HUC8_REGION As String = "REGION"              '02
    Public Shared HUC8_SUB_REGION As String = "SUB_REGION"      '<Null>
    Public Shared HUC8_ACCT_UNIT As String = "ACCT_UNIT"        '03040101
    Public Shared HUC8_CAT_UNIT As String = "CAT_UNIT"          '<Null>
    Public Shared HUC8_HydroID As String = "HydroID"            '-1.00000000000000E+308
    Public Shared HUC8_GridID As String = "GridID"              '-1.00000000000000E+308

    Public Shared LayerTypesDataset As String() = {"Basin", "Reach", "Landuse"}

    'Image Index for TOC
    Public Shared ImageMDSKey As Integer = 0
    ''' <summary>
    ''' Each value is a position in the tree's image list, not a sequential id. Projects uses 4 and
    ''' the project container uses 5, so reordering the image list means updating these numbers to
    ''' match.
    ''' </summary>
    Public Shared ImageProjectContainerKey As Integer = 5
    Public Shared ImageProjectsKey As Integer = 4
    Public Shared ImageProjectKey As Integer = 1
    Public Shared ImageGroupKey As Integer = 2    'Indicate unselected Group image index  
    Public Shared ImageScenarioKey As Integer = 3 'Indicate unselected scenario image index

    'key for listing items  in salertMng.ReadSetting
    Public Shared MapKey As String = "Map"
    Public Shared AppKey As String = "Application"
    Public Shared DocKey As String = "Document"
    Public Shared TreeViewKey As String = "TreeView"
    Public Shared TreeNodeKey As String = "TreeNode"
    Public Shared CopyTreeNodeKey As String = "CopyTreeNode"
    Public Shared CopyGroupKey As String = "CopyGroupNode"
    Public Shared CopyScenarioKey As String = "CopyScenarioNode"
    Public Shared XMLDOMNodeKey As String = "XMLDOMNODE"
    Public Shared XMLDocumentKey As String = "XMLDocument"
    Public Shared MDSXMLTableKey As String = "MDSXMLTable"
    Public Shared ProjectDatapathKey As String = "ProjectDatapath"
    'Key used in ProjectWorkspace object to link to new project directory in process of 
    'de-centralized project saving.
    Public Shared ProjDirKey As String = "ProjDirKey"

    'key for XMLNodes
    Public Shared XMLPathAttribKey As String = "path"               'key to path attribute in XMLNode
    ''' <summary>
    ''' CreateMDSNode and CreateNodeByXPath write the literal attribute name "label" instead of
    ''' using XMLLabelAttribKey, so changing this value does not change the nodes those two routines
    ''' create.
    ''' </summary>
    Public Shared XMLLabelAttribKey As String = "label"              'key to label attribute in XMLNode
    Public Shared TreeNodeCollectionKey As String = "TreeNodeCollection"

    'project MDS
    Public Shared AttMenuType As String = "MenuType"

    'Operator metadata
    Public Shared AttOperator As String = "OPERATOR"

    Public Shared AttMethod As String = "METHOD"

    'scenario metadata set
    Public Shared WAMSCN As String = "WAMSCN"
    Public Shared WAMPRJ As String = "WAMPRJ"
    Public Shared WAMPRS As String = "WAMPRS"
    Public Shared WAMGRP As String = "WAMGRP"
    Public Shared WAMMDS As String = "WAMMDS"
    Public Shared WAMPCN As String = "WAMPCN"

    Public Shared MDSLayerVisibleOption As Boolean = False
    Public Shared MDSSymbologyOption As Boolean = False

    '-- Autoemissions stuff
    Public Shared AEDataPathFunctionName As String = "DataPath"
    Public Shared AEDataPathAttribName As String = "Path"

    'Group Layer names
    Public Shared GroupLayerBasin As String = "Basins"
    Public Shared GroupLayerReach As String = "Reaches"
    Public Shared GroupLayerLanduse As String = "LandUses"

    'NodeName
    Public Shared MasterDatasetNode As String = "MasterDatasets"
    Public Shared ProjectsNode As String = "Projects"

    Public Shared ConfigGDBAtAppLocation As String = "WAMConfig"

    'MDS Table
    Public Shared MDSTable As String = "MasterDataset"
    Public Shared MDSDatasetField As String = "Dataset"
    Public Shared MDSLayerTypeField As String = "LayerType"
    Public Shared MDSLayerPathField As String = "LayerPath"
    Public Shared MDSLayerNameField As String = "LayerName"
    Public Shared MDSDateField As String = "MDSDate"
    Public Shared MDSPriorityField As String = "Priority"
    Public Shared MDSDataLevelField As String = "DataLevel"
    Public Shared MDSNodePathField As String = "NodePath"
    Public Shared MDSRequiredField As String = "Required"

    'MDSXML Table
    Public Shared MDSXMLTable As String = "MasterDatasetXML"
    Public Shared MDSXMLNodeIDField As String = "NodeID"
    Public Shared MDSXMLParentIDField As String = "ParentID"
    Public Shared MDSXMLChildIDField As String = "Dataset"


    'Projects 
    Public Shared ProjectsTable As String = "Projects"
    Public Shared ProjectsPathField As String = "Path"
    Public Shared ProjectsTypeField As String = "Type"
    Public Shared ProjectsNameField As String = "Name"
    Public Shared ProjectPathLocal As String = "Local"
    Public Shared ProjectPathNetwork As String = "Network"

    Public Shared ScenarioConfigTable As String = "MetaData"

    Public Shared XMLConfig As String = "ArcHydroTools.xml"
    Public Shared Title As String = "Impact Analysis Tools"

    ''' <summary>
    ''' Apart from m_pXMLDoc, every member is Shared, so the helpers can be called without an
    ''' instance.
    ''' </summary>
    Public Sub New()
        'Do nothing
    End Sub

    Public Shared Function GetProjectTableConfig(ByRef iPath As String, ByRef iType As String) As ITable
        Dim pWS As IWorkspace
        Dim pFeatWS As IFeatureWorkspace
        Dim pTable As ITable
        Dim pDS As IDataset
        Dim pEDS As IEnumDataset
        Try
            'get table from gdb in same path as mxd
            pFeatWS = GetGDBWithSameNameAsMxd()
            Return Nothing

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Matches attribute names without regard to case by upper-casing both sides. The loop does not
    ''' stop at a match, so if names differ only by case, the last matching attribute wins. With no
    ''' match, or a Nothing node (its exception is swallowed), the result is Nothing. Example: for
    ''' &lt;Layer TagName="Basin"/&gt; and sAttribute "tagname", the result is "Basin".
    ''' </summary>
    Private Shared Function GetNodeAttributeValue(ByVal pNode As XmlNode, ByVal sAttribute As String) As String
        Dim pAttrib As XmlAttribute
        Try
            For Each pAttrib In pNode.Attributes
                If UCase(pAttrib.Name) = UCase(sAttribute) Then
                    GetNodeAttributeValue = pAttrib.Value
                End If
            Next pAttrib

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Finds a layer entry in a configuration template by its tag. For example, sConfigNode "Cfg"
    ''' gives the path "Cfg/TemplateView/ApLayers". The first child whose ApConfigWork.K_TagName
    ''' attribute equals TagName, ignoring case, is returned. GetFieldNameInTemplate then reads
    ''' field names from that node.
    ''' </summary>
    Public Shared Function GetApLayerNodeInTemplate(ByVal xmlDoc As XmlDocument, ByVal sConfigNode As String, ByVal TagName As String) As XmlNode
        Try
            Dim sLayerTableNodes As String
            Dim pNodeList As XmlNodeList
            Dim pNode As XmlNode
            sLayerTableNodes = sConfigNode & "/TemplateView/ApLayers"
            ' The path is evaluated from the document element, so sConfigNode names a node below
            ' the root, not the root itself. If the path is missing, SelectSingleNode returns
            ' Nothing, the ChildNodes call throws, the error is swallowed, and the function
            ' returns Nothing.
            pNodeList = xmlDoc.DocumentElement.SelectSingleNode(sLayerTableNodes).ChildNodes()
            For Each pNode In pNodeList
                If UCase(GetNodeAttributeValue(pNode, ApConfigWork.K_TagName)) = UCase(TagName) Then
                    Return pNode
                End If
            Next pNode
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Looks in every child named "ApFields" (any case) for an entry whose K_TagName equals
    ''' ApFieldName, ignoring case, and returns that entry's K_Name attribute. The function returns
    ''' Nothing when no entry matches or ApLayerNode is Nothing.
    ''' </summary>
    Public Shared Function GetFieldNameInTemplate(ByVal ApLayerNode As XmlNode, ByVal ApFieldName As String) As String
        Dim pNode As XmlNode
        Dim pLayerNode As XmlNode
        Try
            For Each pNode In ApLayerNode.ChildNodes
                If UCase(pNode.Name) = UCase("ApFields") Then
                    For Each pLayerNode In pNode.ChildNodes
                        If UCase(GetNodeAttributeValue(pLayerNode, ApConfigWork.K_TagName)) = UCase(ApFieldName) Then
                            GetFieldNameInTemplate = GetNodeAttributeValue(pLayerNode, ApConfigWork.K_Name)
                            ' This leaves only the inner loop. If the layer node has more than one
                            ' ApFields child, a match in a later one overwrites an earlier result.
                            Exit For
                        End If
                    Next pLayerNode
                End If
            Next pNode
        Catch ex As Exception

        End Try
    End Function


    Public Shared Function GetRasterName(ByVal sGridName As String) As String
        'sGridname contains both the grid name and the parent directory name
        'ie: C:\Data\luse2001\grid\luse2001 is the valid full path to the grid 
        '    Grid has the same name as the parent directory. This IO.Directory can
        '    be opened as a raster layer and treated like a shape file
        '         this one has no file names
        '
        ' The actual name, not path or namespace name or extension name
        Try
            ' DirectoryInfo.Name returns the last path segment without touching the disk, so
            ' "D:\gis\lu\lu" yields "lu". An empty or malformed path makes the constructor throw,
            ' and the function returns "".
            Dim d As DirectoryInfo = New DirectoryInfo(sGridName)
            Return d.Name
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function GetRasterPath(ByVal sGridName As String) As String
        'The path that points to the raster
        Try
            Dim d As DirectoryInfo = New DirectoryInfo(sGridName)

            ' For "D:\gis\lu\lu" this returns "D:\gis\lu". A relative path resolves against the
            ' current directory. A root such as "C:\" has no Parent, so the null access is caught
            ' and "" is returned.
            Return d.Parent.FullName
        Catch ex As Exception
            Return ""
        End Try
    End Function

    '*****************************************************
    'Procedure Name :ActivateMap
    'purpose        : set map to be currently active
    '               : in arcmap
    '
    '
    '*****************************************************
    Public Shared Sub ActivateMap(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByVal sMap As String)
        ' Names are compared ignoring case. Maps before the match are collapsed, the match is
        ' expanded, and maps after it are left as they were because of Exit For. With no match,
        ' every map is collapsed and the active view does not change.
        Dim lCount As Integer

        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView

        Try
            ' The view is read once, before the loop, so the layout-or-data-view test reflects the
            ' view in place when the call started.
            pActiveView = pMxDoc.ActiveView
            For lCount = 0 To pMxDoc.Maps.Count - 1
                pMap = pMxDoc.Maps.Item(lCount)
                If UCase(sMap) = UCase(pMap.Name) Then
                    pMap.Expanded = True

                    ' In layout view, the map document keeps the page layout and only the focused
                    ' data frame changes. In data view, the matched map itself becomes the active
                    ' view.
                    If TypeOf pActiveView Is IPageLayout Then
                        pMxDoc.ActiveView.FocusMap = pMap
                    Else
                        pMxDoc.ActiveView = pMap
                    End If
                    Exit For
                Else
                    pMap.Expanded = False

                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    '*****************************************************
    'Procedure Name :AddFeatureClass2Map
    'purpose        : This procedure adds the passed shapefile to
    '                 the project. Checks users settings to see 
    '                 if minLayers will be displayed/visible
    'Commentary     :
    '
    '***************************************************
    Public Shared Sub AddFeatureClass2Map(ByRef pMap As ESRI.ArcGIS.Carto.IMap, ByRef pFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal IsVisible As Boolean, ByVal ExpandSymbology As Boolean, Optional ByVal GroupName As String = "")
        Dim pFLayer As IFeatureLayer
        Try

            'Add shapefile to layer
            If pFClass Is Nothing = False Then
                ' Looks up an existing layer by the class's AliasName through the shared
                ' utilities. The new layer is built only when none is found, so calling this twice
                ' for the same class adds one layer. A Nothing class adds nothing.
                pFLayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByDatasetName(pMap, pFClass.AliasName, "")
                If pFLayer Is Nothing Then
                    pFLayer = New FeatureLayer
                    pFLayer.FeatureClass = pFClass
                    ' The layer name is set to AliasName, the same name the duplicate lookup above
                    ' searches on, so later calls find this layer.
                    pFLayer.Name = pFClass.AliasName
                    pFLayer.Visible = IsVisible
                    pMap.AddLayer(pFLayer)
                    ExpandLayer(pFLayer, ExpandSymbology)
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    '*****************************************************
    'Procedure Name :AddRaster2Map
    'purpose        : This procedure adds the passed raster to
    '                 the project. Checks users settings to see 
    '                 if minLayers will be displayed/visible
    'Commentary     :
    '
    '***************************************************
    Public Shared Sub AddRaster2Map(ByRef pMap As ESRI.ArcGIS.Carto.IMap, ByVal sGridName As String, ByVal IsVisible As Boolean, ByVal ExpandSymbology As Boolean)
        Try
            Dim pRLayer As IRasterLayer

            pRLayer = New RasterLayer
            ' The layer is built from the path first because the duplicate check needs the name
            ' the raster data supplies. A path that cannot be opened throws here, the error is
            ' swallowed, and the map is unchanged.
            pRLayer.CreateFromFilePath(sGridName)

            If ApConfigWork.apProgMgr.pUtils.GetpLayerByName(pMap, pRLayer.Name, False) Is Nothing Then
                'only add this layer if it's not already in the map
                pRLayer.Visible = IsVisible
                pMap.AddLayer(pRLayer)
                ExpandLayer(pRLayer, ExpandSymbology)
            End If
            pRLayer = Nothing

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Opens the table from a path string through GPUtilities and returns it even when it is
    ''' already in the table of contents. It adds a new standalone table only if none with the same
    ''' dataset name exists. The check uses the name alone, so a same-named table from another
    ''' workspace is returned but not added. Failure returns Nothing.
    ''' </summary>
    Public Shared Function AddTable2Map(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal sTableName As String) As ITable
        Try
            Dim pTable As ITable
            Dim pTableCol As IStandaloneTableCollection
            Dim pGPUtil As IGPUtilities
            Dim pStandaloneTable As IStandaloneTable
            pGPUtil = New GPUtilities
            ' Assigning the map to an IStandaloneTableCollection variable uses the map's
            ' table-collection interface; no copy is made.
            pTableCol = pMap
            pTable = pGPUtil.OpenTableFromString(sTableName)

            If pTable Is Nothing = False Then
                AddTable2Map = pTable
                If IsTableInTOC(pMap, CType(pTable, IDataset).Name) = False Then
                    pStandaloneTable = New StandaloneTable
                    pStandaloneTable.Table = pTable
                    pTableCol.AddStandaloneTable(pStandaloneTable)
                End If
            End If

        Catch ex As Exception
            AddTable2Map = Nothing
        End Try
    End Function

    Public Shared Function GetTableFromArcCatalogPath(ByVal sTableArcCatalogPath As String) As ITable
        Try
            Dim pTable As ITable
            Dim pGPUtil As IGPUtilities
            pGPUtil = New GPUtilities
            ' GPUtilities accepts catalog-style path strings, such as a geodatabase path followed
            ' by the table name. An open failure that throws is caught, and the function returns
            ' Nothing.
            pTable = pGPUtil.OpenTableFromString(sTableArcCatalogPath)
            GetTableFromArcCatalogPath = pTable
        Catch ex As Exception
            GetTableFromArcCatalogPath = Nothing
        End Try
    End Function

    Public Shared Function IsTableInTOC(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal sTableName As String) As Boolean
        Try
            ' Leaving here returns the Boolean default, False, for a Nothing map or an empty name.
            If pMap Is Nothing Then Exit Function
            If sTableName = "" Then Exit Function

            Dim pTableCol As IStandaloneTableCollection
            Dim i As Integer
            pTableCol = pMap
            Dim pTable As ITable
            Dim pDS As IDataset

            IsTableInTOC = False

            For i = 0 To pTableCol.StandaloneTableCount - 1
                ' Each standalone table is read through IDataset for its Name, and names are
                ' compared ignoring case. The first match returns True at once.
                pDS = pTableCol.StandaloneTable(i)
                If UCase(pDS.Name) = UCase(sTableName) Then
                    IsTableInTOC = True
                    Exit Function
                End If

            Next
        Catch ex As Exception
            IsTableInTOC = False
        End Try
    End Function

    Public Shared Sub AddTin2Map(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal sTINFullName As String, ByVal IsVisible As Boolean, ByVal ExpandSymbology As Boolean)
        Try
            Dim pLayer As ESRI.ArcGIS.Carto.ILayer
            Dim pTinEdit As ESRI.ArcGIS.Geodatabase.ITinEdit
            Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
            Dim pTinAdv As ESRI.ArcGIS.Geodatabase.ITinAdvanced

            pTinAdv = New ESRI.ArcGIS.Geodatabase.Tin
            ' Init opens the TIN stored at the given disk path, and the same object then serves as
            ' the layer's dataset. A bad path throws, the error is swallowed, and nothing is
            ' added.
            pTinAdv.Init(sTINFullName)

            pTinEdit = pTinAdv

            pLayer = New ESRI.ArcGIS.Carto.TinLayer
            CType(pLayer, ESRI.ArcGIS.Carto.ITinLayer).Dataset = pTinEdit
            pDataset = pTinEdit
            pLayer.Name = pDataset.Name

            ' The duplicate check is by layer name and runs after the layer is built, so a TIN
            ' already on the map is opened and then discarded.
            If ApConfigWork.apProgMgr.pUtils.GetpLayerByName(pMap, pDataset.Name, False) Is Nothing Then
                pLayer.Visible = IsVisible
                pMap.AddLayer(pLayer)
                ExpandLayer(pLayer, ExpandSymbology)
            End If

            pDataset = Nothing
            pLayer = Nothing
            pTinEdit = Nothing
        Catch ex As Exception
        End Try

    End Sub

    Public Shared Function ExpandLayer(ByVal pLayer As ESRI.ArcGIS.Carto.ILayer, ByVal bExpand As Boolean)
        Try
            Dim pLegendInfo As ILegendInfo

            ' Setting each legend group's Visible flag controls whether the layer's symbol classes
            ' appear expanded or collapsed under it in the table of contents. A layer without
            ' legend information fails this cast, and the error is swallowed, leaving it
            ' unchanged.
            pLegendInfo = pLayer
            Dim lCount As Integer
            For lCount = 0 To pLegendInfo.LegendGroupCount - 1
                pLegendInfo.LegendGroup(lCount).Visible = bExpand
            Next lCount
        Catch ex As Exception
        End Try
    End Function

    '*****************************************************
    'Procedure Name :AddField2Table
    'purpose        : Add a field to a feature class
    'commentary     :
    '
    '    0 - esriFieldTypeSmallInteger
    '    1 - esriFieldTypeInteger
    '    2 - esriFieldTypeSingle
    '    3 - esriFieldTypeDouble
    '    4 - esriFieldTypeString
    '    5 - esriFieldTypeDate
    '    6 - esriFieldTypeOID
    '    7 - esriFieldTypeGeometry
    '    8 - esriFieldTypeBlob
    '    9 - esriFieldTypeRaster
    '    10 - esriFieldTypeGUID
    '***********************************************
    Public Shared Sub AddField2Table(ByRef pTable As ITable, ByVal sFieldName As String, ByVal esrifieldtype As ESRI.ArcGIS.Geodatabase.esriFieldType, ByVal lFieldLength As Integer)
        Try
            Dim pNewField As IField
            Dim pNewFieldEdit As IFieldEdit
            pNewField = New Field
            'Set the field properties.
            pNewFieldEdit = pNewField
            pNewFieldEdit.Name = sFieldName
            ' Length is applied only to the numeric and string types. For example,
            ' esriFieldTypeString with 50 gives a 50-character field, while for esriFieldTypeDate
            ' the lFieldLength value is ignored.
            If esrifieldtype = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble _
                Or esrifieldtype = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger _
                Or esrifieldtype = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle _
                Or esrifieldtype = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger _
                Or esrifieldtype = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then

                pNewFieldEdit.Length = lFieldLength

            End If

            pNewFieldEdit.Type = esrifieldtype

            'Add the new Field to the Fields collection of the Table
            pTable.AddField(pNewField)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Creates an element named NodeName with a fixed label and the given description, then appends
    ''' it under MDSELement. An invalid XML name, or a parent from a different document, makes the
    ''' .NET call throw, and then nothing is appended.
    ''' </summary>
    Public Shared Function CreateMDSNode(ByRef XMLDoc As XmlDocument, ByRef MDSELement As XmlElement, ByVal NodeName As String, ByVal Description As String)
        Try

            Dim pXElement As XmlElement
            pXElement = XMLDoc.CreateElement(NodeName)
            pXElement.SetAttribute("label", "Master Dataset_WAMMDS")
            pXElement.SetAttribute("description", Description)
            MDSELement.AppendChild(pXElement)
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Finds the workspace that sits beside the open map document and shares its base name, using
    ''' the shared utilities for the document name and folder. Without an application handle, the
    ''' user sees a message and the result is Nothing.
    ''' </summary>
    Public Shared Function GetGDBWithSameNameAsMxd() As IFeatureWorkspace
        Try
            Dim sMxdName As String
            Dim sMxdPath As String
            Dim pApp As IApplication

            pApp = ApConfigWork.apProgMgr.pApp
            If pApp Is Nothing Then
                MsgBox("Failed to get handle to application", MsgBoxStyle.OkOnly, "WAM")
                Exit Function
            End If

            'Get name of the map document
            sMxdName = ApConfigWork.apProgMgr.pUtils.GetMxdName(pApp)
            ' Removes the last four characters, so "Flood.mxd" becomes "Flood". A name shorter
            ' than four characters makes Remove throw, and the user sees a warning with Nothing
            ' returned.
            sMxdName = sMxdName.Remove(sMxdName.Length - 4, 4)
            sMxdPath = ApConfigWork.apProgMgr.pUtils.GetMxdPath(pApp)
            Return ApConfigWork.apProgMgr.pUtils.GetMDBWorkspace(sMxdName, False, sMxdPath)

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Function

    ''' <summary>
    ''' Ensures every element along a slash-separated path exists. If the whole path already
    ''' resolves, nothing changes and the result is True. Otherwise it tests growing prefixes and
    ''' creates each missing segment under the node found or made just before it.
    ''' </summary>
    Public Shared Function CreateNodeByXPath(ByRef xmlDoc As XmlDocument, ByVal XPath As String, ByRef XmlRootElement As XmlElement) As Boolean
        Try
            Dim nodePrior As XmlNode = XmlRootElement
            Dim pXElement As XmlElement
            Dim xNode As XmlNode

            xNode = xmlDoc.SelectSingleNode(XPath)
            If xNode Is Nothing Then
                ' Example: "Root/Data/Soils", where Root is the document element. "Root" resolves,
                ' then "Root/Data" is created if absent, then "Root/Data/Soils" under it. Each new
                ' element gets the label segment + "_WAMMDS".
                Dim strArr As String() = XPath.Split(New Char() {"/"c})
                Dim len As Integer = strArr.Length - 1
                XPath = ""
                For i As Integer = 0 To UBound(strArr)
                    If i = 0 Then
                        XPath = strArr(i)
                        ' Lookups start at the document node, so the first segment is found only
                        ' when it names the document element. Otherwise a new element is appended
                        ' under XmlRootElement.
                        xNode = xmlDoc.SelectSingleNode(XPath)
                        If xNode Is Nothing Then
                            ' A leading "/" produces an empty first segment, and CreateElement("")
                            ' throws. The function then returns False, and any nodes made before
                            ' the failure stay in the document.
                            pXElement = xmlDoc.CreateElement(XPath)
                            Dim sLabel As String = strArr(i) & "_WAMMDS"
                            pXElement.SetAttribute("label", sLabel)
                            pXElement.SetAttribute("description", "This is master dataset")
                            xNode = pXElement
                            nodePrior.AppendChild(xNode)
                        End If
                        nodePrior = xNode
                    Else
                        XPath = XPath + "/" + strArr(i)
                        xNode = xmlDoc.SelectSingleNode(XPath)
                        If xNode Is Nothing Then
                            pXElement = xmlDoc.CreateElement(strArr(i))
                            Dim sLabel As String = strArr(i) & "_WAMMDS"
                            pXElement.SetAttribute("label", sLabel)
                            pXElement.SetAttribute("description", "This is master dataset")
                            xNode = pXElement
                            nodePrior.AppendChild(xNode)
                        End If
                        nodePrior = xNode
                    End If
                Next i
            End If
            ' True means the path is in place, whether or not anything had to be created.
            CreateNodeByXPath = True

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' This is the public twin of GetNodeAttributeValue: names are matched ignoring case, the last
    ''' match wins, and the result is Nothing when nothing matches.
    ''' </summary>
    Public Shared Function GetXMLDOMNodeAttribute(ByVal pNode As XmlNode, ByVal sAttribute As String) As String
        Dim pAttrib As XmlAttribute
        Try
            For Each pAttrib In pNode.Attributes
                If UCase(pAttrib.Name) = UCase(sAttribute) Then
                    GetXMLDOMNodeAttribute = pAttrib.Value
                End If
            Next pAttrib

        Catch ex As Exception

        End Try
    End Function

    '-- Adds a layer of just about any sort to the given map.
    Public Shared Sub AddLayer2Map(ByVal pNewMap As IMap, ByVal LayerPath As String, ByVal IsVisible As Boolean, ByVal ExpandSymbology As Boolean, Optional ByVal GroupName As String = "")
        Try
            Dim pGPUtil As IGPUtilities
            Dim pDS As IDataset

            pGPUtil = New GPUtilities
            ' Opening the path as a generic dataset first gives its type, which decides the
            ' routine used below. If the path cannot be opened, the failure surfaces here or at
            ' the Type read, and it is shown as a warning.
            pDS = pGPUtil.OpenDatasetFromLocation(LayerPath)

            If pDS.Type = esriDatasetType.esriDTFeatureClass Then
                Dim pFC As IFeatureClass
                pFC = pGPUtil.OpenFeatureClassFromString(LayerPath)
                ' This checks by feature class name, and AddFeatureClass2Map checks again by
                ' dataset name. A layer is added only if both lookups find nothing.
                If ApConfigWork.apProgMgr.pUtils.GetpLayerByFeatureClassName(pNewMap, pFC.AliasName, False) Is Nothing = True Then
                    AddFeatureClass2Map(pNewMap, pFC, IsVisible, ExpandSymbology, GroupName)
                End If

            End If
            ' Rasters, TINs and tables are passed on as the original path string and reopened by
            ' their routines. Any other dataset type, such as a feature dataset, is ignored
            ' without a message.
            If pDS.Type = esriDatasetType.esriDTRasterDataset Then AddRaster2Map(pNewMap, LayerPath, IsVisible, ExpandSymbology)
            If pDS.Type = esriDatasetType.esriDTTin Then AddTin2Map(pNewMap, LayerPath, IsVisible, ExpandSymbology)
            If pDS.Type = esriDatasetType.esriDTTable Then AddTable2Map(pNewMap, LayerPath)
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

End Class
