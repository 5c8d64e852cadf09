' Shared helpers for a WinForms project tree and for ArcMap documents. Tree helpers find nodes by
' text or tag, flatten the tree into a hashtable keyed by full path, and check whether a name is
' unique below a starting node. Other helpers read field indexes of configured tables through the
' XML template, move project folders on disk, and manage maps, layers and group layers.
' ProjectFeatureLayer reprojects features by chaining GetInFCur, CopyFields and Simplify before it
' inserts each one into a new feature class. Most methods catch their own exceptions, then either
' show a warning through ApConfigBasic.ShowMsg or stay silent, and fall back to the default value
' of their return type.
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.AHMapExporter

Partial Public Class ImpactUtilities



#Region "Essential Utility Methods.."
    '''<summary> Find a TreeNode by a passed value</summary>
    Public Shared Function FindNodeByVal(ByVal nodes As TreeNodeCollection, ByVal SearchValue As String) As TreeNode
        ' Depth-first, pre-order search on node Text: each node is tested before its children, and
        ' its children before its next sibling. For roots A (child B) and C, a search for "C"
        ' visits A, B, then C. The first match is returned.
        Try
            Dim FoundNode As TreeNode
            Dim IsFound As Boolean = False

            ' FoundNode is declared outside the loop so that the matching node is still held after
            ' Exit For.
            For Each FoundNode In nodes
                If FoundNode.Text = SearchValue Then
                    IsFound = True
                    Exit For
                Else
                    ' Reassigning nodes does not disturb the running For Each, because its
                    ' enumerator was taken from the original collection when the loop began. The
                    ' new value only feeds the recursive call below.
                    nodes = FoundNode.Nodes
                    Dim pChild As TreeNode = FindNodeByVal(nodes, SearchValue)
                    'if the node is found, the exit the for loop, otherwise continue
                    If Not pChild Is Nothing Then
                        ' A match deep in an earlier branch returns straight up through every
                        ' level of recursion, without checking the remaining siblings.
                        Return pChild
                    End If
                End If
            Next

            'modified in case of return type error (possibly foundnode is out of range in for-loop)
            'If this bug is triggered "Foundnode" is nothing here, add one more return foundnode at the end to prevent error
            If IsFound Then Return FoundNode


        Catch ex As Exception
            ' On error the warning is shown, and the function falls off its end returning Nothing,
            ' the same as an unsuccessful search.
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Function
    '''<summary>Look up the parent node using a FullPath property and retrieve the parent node handle.</summary>
    Public Shared Function FindParentNodeByTag(ByVal CurrentNode As TreeNode, ByVal SearchValue As String) As TreeNode
        ' Starts at CurrentNode itself, not its parent, so a node whose own Tag matches is
        ' returned. Reaching the root without a match ends the loop and returns Nothing.
        Try
            Dim tNode As TreeNode = CurrentNode

            'find the parent node
            Do While (Not tNode Is Nothing)
                ' Tag is an Object, so this comparison with the string is resolved at run time.
                If tNode.Tag = SearchValue Then
                    'Node is found, return the parent node
                    Return tNode
                End If

                'Loop to the next parent
                tNode = tNode.Parent
            Loop


        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Function
    ''' <summary>
    ''' Walks each root node through ParseNode, which recurses into every branch.
    ''' </summary>
    Public Shared Function Treeview2XML(ByVal pTreeview As TreeView) As Boolean
        Try
            Dim tnode As TreeNode
            For Each tnode In pTreeview.Nodes
                ParseNode(tnode)
            Next
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
            ' The integer 0 converts to False for the Boolean result.
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Recurses only into children that have descendants of their own; leaf children are passed
    ''' over. Errors are swallowed, so a failure part way through simply ends the walk of that
    ''' branch.
    ''' </summary>
    Public Shared Function ParseNode(ByVal tn As TreeNode)
        Try
            Dim tnode As TreeNode
            For Each tnode In tn.Nodes
                'Ndoe exists
                'Go to next if it's leaf node
                If tnode.GetNodeCount(True) > 0 Then
                    ParseNode(tnode)
                End If
            Next
        Catch ex As Exception

        End Try
    End Function
    '''<summary> Looks for a regular expression (search string) in a string using a .Net Framework </summary>
    '''<remarks>Property of Document Managment System</remarks>
    Public Shared Function SearchPatternExists(ByVal SourceString As String, ByVal SearchString As String) As Boolean
        ' SearchString is used as a regular expression, not as literal text, and the match is
        ' case-insensitive. An invalid pattern throws in the constructor on the next line and is
        ' caught, which shows a warning and returns False.
        Try
            Dim strExpr As New Regex(SearchString)
            ' Example: source "\\SRV1\data" with pattern "srv1" returns True, because the
            ' ignore-case option makes the letter case irrelevant.
            If Regex.IsMatch(SourceString, SearchString, System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Function
    'Get all projects data field index
    Public Shared Sub GetFieldIndexesInProjectsTable(ByRef xmlDoc As System.Xml.XmlDocument, ByRef pTable As ITable, ByRef iPath As Integer, ByRef iType As Integer, ByRef iName As Integer)
        ' Resolves column indexes in three steps: it finds the projects table's node in the XML
        ' template, maps each logical field key to the field name configured there, and looks that
        ' name up in the real table. Results come back through the ByRef integers.
        Try
            'Get the table template node
            Dim pTemplateNode As System.Xml.XmlNode = GetApLayerNodeInTemplate(xmlDoc, ApConfig.ConfigNodeName(""), ProjectsTable)

            'Today adays with multilingual user interface we prefer to get the actual field name from the table. 
            Dim vFieldName As String = GetFieldNameInTemplate(pTemplateNode, ProjectsPathField)
            ' FindField returns -1 when the name is not in the table, so callers must test for -1
            ' before using an index. An exception ends the routine silently, leaving any index not
            ' yet assigned at its incoming value.
            iPath = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, ProjectsTypeField)
            iType = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, ProjectsNameField)
            iName = pTable.FindField(vFieldName)

        Catch ex As Exception

        End Try
    End Sub
    Public Shared Sub GetFieldIndexesInMDSXMLTable(ByRef xmlDoc As System.Xml.XmlDocument, ByRef pTable As ITable, ByRef iNodeID As Integer, ByRef iChildID As Integer, ByRef iParentID As Integer)
        ' Same three-step lookup as for the projects table, but against the template node for the
        ' MDS XML table, yielding the node, child and parent ID column indexes.
        Try
            'Get the table template node
            Dim pTemplateNode As System.Xml.XmlNode = GetApLayerNodeInTemplate(xmlDoc, ApConfig.ConfigNodeName(""), MDSXMLTable)

            'Today adays with multilingual user interface we prefer to get the actual field name from the table. 
            Dim vFieldName As String = GetFieldNameInTemplate(pTemplateNode, MDSXMLNodeIDField)
            iNodeID = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, MDSXMLChildIDField)
            iChildID = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, MDSXMLParentIDField)
            iParentID = pTable.FindField(vFieldName)

        Catch ex As Exception

        End Try
    End Sub
    Public Shared Sub GetFieldIndexesInMDSTable(ByRef xmlDoc As System.Xml.XmlDocument, ByRef pTable As ITable, _
                                            ByRef iLayerPath As Integer, ByRef iDS As Integer, ByRef iRequired As Integer, ByRef iDataLevel As Integer, ByRef iPriority As Integer)
        ' Looks up the same template node as GetFieldIndexesInMDSTable1 and resolves the first
        ' five indexes identically. The two routines stay interchangeable only while that shared
        ' part is edited in both.
        Try
            'Get the table template node
            Dim pTemplateNode As System.Xml.XmlNode = GetApLayerNodeInTemplate(xmlDoc, ApConfig.ConfigNodeName(""), MDSTable)

            'Today adays with multilingual user interface we prefer to get the actual field name from the table. 
            Dim vFieldName As String = GetFieldNameInTemplate(pTemplateNode, MDSLayerPathField)
            iLayerPath = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, MDSDatasetField)
            iDS = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, MDSRequiredField)
            iRequired = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, MDSDataLevelField)
            iDataLevel = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, MDSPriorityField)
            iPriority = pTable.FindField(vFieldName)

        Catch ex As Exception

        End Try
    End Sub
    Public Shared Sub GetFieldIndexesInMDSTable1(ByRef xmlDoc As System.Xml.XmlDocument, ByRef pTable As ITable, _
                                   ByRef iLayerPath As Integer, ByRef iDS As Integer, ByRef iRequired As Integer, ByRef iDataLevel As Integer, ByRef iPriority As Integer, ByRef iLayerType As Integer, ByRef iDate As Integer, ByRef iLayerName As Integer)
        ' Superset of GetFieldIndexesInMDSTable: it also returns the layer type, date and layer
        ' name indexes. Each index is -1 when the table lacks that field.
        Try
            'Get the table template node
            Dim pTemplateNode As System.Xml.XmlNode = GetApLayerNodeInTemplate(xmlDoc, ApConfig.ConfigNodeName(""), MDSTable)

            'Today adays with multilingual user interface we prefer to get the actual field name from the table. 
            Dim vFieldName As String = GetFieldNameInTemplate(pTemplateNode, MDSLayerPathField)
            iLayerPath = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, MDSDatasetField)
            iDS = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, MDSRequiredField)
            iRequired = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, MDSDataLevelField)
            iDataLevel = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, MDSPriorityField)
            iPriority = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, MDSLayerTypeField)
            iLayerType = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, MDSDateField)
            iDate = pTable.FindField(vFieldName)

            vFieldName = GetFieldNameInTemplate(pTemplateNode, MDSLayerNameField)
            iLayerName = pTable.FindField(vFieldName)

        Catch ex As Exception

        End Try
    End Sub
    Public Shared Sub MoveProjectDirectory(ByVal ProjRoot As String, ByVal SourceNodePath As String, ByVal TargetNodepath As String, ByVal ProjDirHashtable As Hashtable)
        ' Both tree paths are translated into disk folders through ProjDirHashtable. A missing key
        ' yields an empty string, and building a DirectoryInfo from an empty string throws, which
        ' ends in the warning below.
        Try
            Dim sPSourceDir As String = ApConfigBasic.HashtableGetString(ProjDirHashtable, SourceNodePath, "")
            Dim sPTargetDir As String = ApConfigBasic.HashtableGetString(ProjDirHashtable, TargetNodepath, "")
            Dim oSourceDir As New IO.DirectoryInfo(sPSourceDir)
            Dim oTargetDir As New IO.DirectoryInfo(sPTargetDir)
            ' The folder name is taken before the move so the source keeps its own name inside the
            ' target.
            Dim sSourceName As String = oSourceDir.Name()

            ' Both folders are checked before anything moves, so a failed check leaves the disk
            ' untouched.
            If Not oSourceDir.Exists Then
                MsgBox("Directory does not exist at following location" & vbLf & sPSourceDir, , "WAM")
                Exit Sub
            End If

            If Not oTargetDir.Exists Then
                MsgBox("Directory does not exist at following location" & vbLf & sPTargetDir, , "WAM")
                Exit Sub
            End If

            ' Example: source "C:\P\Alpha" and target "C:\P\Beta" give "C:\P\Beta\Alpha". MoveTo
            ' throws if that destination already exists or lies on another volume, and the catch
            ' below reports it.
            oSourceDir.MoveTo(sPTargetDir & "\" & sSourceName)


        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub
    ''' <summary>get the nearest parent node whose key is MasterPlans or projects node & if "add parent path" is true then add parent path if node's parent chain does not have a master plan</summary>
    Public Shared Function GetParentNode(ByVal ProjectTreeNode As TreeNode, ByRef NodeDir As String) As TreeNode
        ' Climbs from the node's parent, never the node itself, until a node whose Text equals
        ' ProjectsNode, ignoring case. If the root is passed without a match, Parent becomes
        ' Nothing and reading its Text throws; that exception is swallowed and Nothing is
        ' returned.
        Try
            Dim pParentnode As TreeNode
            pParentnode = ProjectTreeNode.Parent


            If UCase(pParentnode.Text) = UCase(ImpactUtilities.ProjectsNode) Then
                Return pParentnode
            Else
                Return GetParentNode(pParentnode, NodeDir)
            End If


        Catch ex As Exception

        End Try

    End Function
    Public Shared Function RemoveMap(ByVal pMxDoc As IMxDocument, ByVal sMap As String) As Boolean
        ' Matches map names without regard to case and acts on the first match only. Its data
        ' frame is looked up while the map is still in the document, then the frame is removed
        ' from the page layout and the map from the map list.
        Try
            Dim pGraphCont As IGraphicsContainer
            Dim pFrame As IFrameElement
            Dim pMap As IMap, i As Integer
            pGraphCont = pMxDoc.PageLayout
            For i = 0 To pMxDoc.Maps.Count - 1
                pMap = pMxDoc.Maps.Item(i)
                If UCase(sMap) = UCase(pMap.Name) Then
                    pFrame = pGraphCont.FindFrame(pMap)
                    ' With no frame for the map, the function exits before removing anything and
                    ' returns False.
                    If pFrame Is Nothing Then Exit Function
                    pGraphCont.DeleteElement(pFrame)
                    pMxDoc.Maps.Remove(pMap)
                    Exit For
                End If
            Next
            ' Also reached when no map has the given name, so True means "no error" rather than "a
            ' map was removed".
            RemoveMap = True
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
            Return 0
        End Try
    End Function
    Public Shared Function IsNodeNameUnique(ByVal ProjTreeView As TreeView, ByVal SearchName As String, Optional ByVal StartingNodeName As String = Nothing) As Boolean
        ' With no starting node, the whole tree is searched. Otherwise only the descendants of the
        ' first node whose text is StartingNodeName are searched.
        Try
            Dim pNode As TreeNode = Nothing
            If Not String.IsNullOrEmpty(StartingNodeName) Then
                pNode = FindNodeByVal(ProjTreeView.Nodes, StartingNodeName)
            Else
                'no starting node, search the whole tree
                Return FindNodeByVal(ProjTreeView.Nodes, SearchName) Is Nothing
            End If
            ' If the starting node itself is not found, no Return is reached and the Boolean
            ' default False comes back.
            If Not pNode Is Nothing Then
                pNode = FindNodeByVal(pNode.Nodes, SearchName)
                'found a node with the same search name, return false indicating the name is found
                If Not pNode Is Nothing Then
                    Return False
                Else
                    'no duplicate node was found, return true indicating the name is unique
                    Return True
                End If
            End If
        Catch ex As Exception
            'error occured, consider the name unique to carry on but with caution
            Return True
        End Try
    End Function
    ''' <summary>Retrieve all nodes under a TreeView and populate a collection</summary>
    Public Shared Function GetTreeNodesCollection(ByVal pTreeview As TreeView) As Hashtable


        ' Example: root "Projects" with child "Alpha" gives the keys "Projects" and
        ' "Projects\Alpha" (with the default path separator), each mapped to its node text.
        Dim pHashtable As New Hashtable
        Try

            ' NavigateNode handles its own errors, so the table returned here may be only partly
            ' filled.
            Call NavigateNode(pTreeview.Nodes, pHashtable)

            Return pHashtable

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Pre-order walk that adds one entry per node, keyed by FullPath. Two sibling nodes with the
    ''' same text share a FullPath, so Hashtable.Add throws. The warning then ends only that level's
    ''' loop, and the caller's loop carries on with its next sibling.
    ''' </summary>
    Public Shared Function NavigateNode(ByVal nodes As TreeNodeCollection, ByRef pHashtable As Hashtable) As TreeNode
        Try
            Dim SubNode As TreeNode
            For Each SubNode In nodes
                pHashtable.Add(SubNode.FullPath, SubNode.Text)
                nodes = SubNode.Nodes
                Call NavigateNode(nodes, pHashtable)


            Next

        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Function
    Public Shared Function CopyTable(ByVal pSourceTable As ITable, ByVal pTargetTable As ITable)

        Dim pCursor As ICursor = Nothing
        ' Copies every source row into a new target row by matching field names without regard to
        ' case. Object ID and geometry fields are skipped, and target fields with no same-named
        ' source field are left unset.
        Try
            pCursor = pSourceTable.Search(Nothing, False)
            Dim pRow As IRow = pCursor.NextRow
            Do Until pRow Is Nothing
                Dim pNewRow As IRow = pTargetTable.CreateRow

                For i = 0 To pSourceTable.Fields.FieldCount - 1
                    Dim pNewField As IField = pRow.Fields.Field(i)
                    ' The target assigns its own object IDs, and geometry is not copied by this
                    ' routine.
                    If pNewField.Type = esriFieldType.esriFieldTypeOID Or pNewField.Type = esriFieldType.esriFieldTypeGeometry Then GoTo NEXT_FIELD

                    ' Finds the source field by name, which for a row of the same table is the
                    ' field at the same position, then resolves that name again in the target's
                    ' fields.
                    For j = 0 To pSourceTable.Fields.FieldCount - 1
                        Dim pOFields As IField = pSourceTable.Fields.Field(j)
                        If UCase(pNewField.Name) = UCase(pOFields.Name) Then
                            Dim iRowField As Integer
                            iRowField = pNewRow.Fields.FindField(pNewField.Name)
                            If iRowField > -1 Then pNewRow.Value(iRowField) = pRow.Value(j)
                            ' Store runs after each assigned field, so each row is written once
                            ' per copied field.
                            pNewRow.Store()
                            Exit For

                        End If
                    Next
NEXT_FIELD:
                Next i

                pRow = pCursor.NextRow
            Loop

        Catch ex As Exception

        Finally
            ' The cursor is released in Finally, so it is freed even after a swallowed error.
            If Not pCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function
    Public Shared Function GetCatalogPath(ByVal pLayer As ILayer) As String
        Dim pDEName As IName

        Dim sLayerName As String, gpUtilities As IGPUtilities
        ' Casting the layer to IDataset gives its name object. GPUtilities turns that into a data
        ' element whose CatalogPath is the full data path. Any failure, including a layer that is
        ' not a dataset, yields an empty string.
        Try
            gpUtilities = New GPUtilities
            pDEName = CType(pLayer, IDataset).FullName
            sLayerName = CStr(gpUtilities.MakeDataElementFromNameObject(pDEName).CatalogPath)
            gpUtilities = Nothing
        Catch ex As Exception
            sLayerName = ""
        End Try
        Return sLayerName
    End Function
    'Function to return Map layer
    Public Shared Function GetLayerFromMap(ByVal pMap As IMap, ByVal sLayer As String) As ILayer
        ' Searches top-level layers and the direct children of top-level group layers, ignoring
        ' case, and returns the first match. A group layer's own name is never matched, and layers
        ' nested more than one group deep are not reached. It returns Nothing when no layer
        ' matches.
        Try
            Dim pLayer As ILayer, pSubLayer As ILayer
            Dim i As Integer, j As Integer
            For i = 0 To pMap.LayerCount - 1

                pLayer = pMap.Layer(i)
                If TypeOf pLayer Is IGroupLayer Then
                    Dim pGroupLayer As IGroupLayer = pLayer
                    Dim pCompLayer As ICompositeLayer = pLayer
                    For j = 0 To pCompLayer.Count - 1
                        pSubLayer = pCompLayer.Layer(j)
                        If UCase(pSubLayer.Name) = UCase(sLayer) Then
                            Return pSubLayer
                        End If
                    Next j
                Else
                    If UCase(pLayer.Name) = UCase(sLayer) Then
                        Return pLayer
                    End If
                End If
            Next

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    'Function to add blank groupler to a Map
    Public Shared Sub AddGroupLayer(ByVal pMap As IMap, ByVal sGLayerName As String)
        ' Adds an empty group layer with the given name. No check is made for an existing layer of
        ' that name, and errors are ignored.
        Try
            Dim pGLayer As IGroupLayer
            pGLayer = New GroupLayer
            pGLayer.Name = sGLayerName
            pMap.AddLayer(pGLayer)
        Catch
        End Try
    End Sub
    'Sub to move layer to group layer in the map
    Public Shared Sub MoveLayer2Group(ByVal pMap As IMap, ByVal pLayer As ILayer, ByVal GroupName As String)
        ' Acts on the first top-level group layer whose name matches, ignoring case. If none
        ' matches, the layer stays where it is.
        Try
            Dim i As Integer
            Dim pMapLayer As ILayer
            For i = 0 To pMap.LayerCount - 1
                pMapLayer = pMap.Layer(i)
                If TypeOf pMapLayer Is IGroupLayer Then
                    If UCase(pMapLayer.Name) = UCase(GroupName) Then
                        ' The layer is taken out of the map before it is added to the group, so it
                        ' never appears twice. Exiting at once avoids looping over a layer count
                        ' that has just changed.
                        pMap.DeleteLayer(pLayer)
                        CType(pMapLayer, IGroupLayer).Add(pLayer)
                        Exit Sub
                    End If
                End If
            Next
        Catch
        End Try
    End Sub
    'Function to return Map layer
    Public Shared Function GetGroupLayerName(ByVal pMap As IMap, ByVal sLayer As String) As String
        ' Returns the name of the first top-level group layer that directly contains a layer named
        ' sLayer, ignoring case. A layer at the top level, or one not found at all, gives Nothing.
        Try
            Dim pLayer As ILayer, pSubLayer As ILayer
            Dim i As Integer, j As Integer
            For i = 0 To pMap.LayerCount - 1
                pLayer = pMap.Layer(i)
                If TypeOf pLayer Is IGroupLayer Then
                    Dim pGroupLayer As IGroupLayer = pLayer
                    Dim pCompLayer As ICompositeLayer = pLayer
                    For j = 0 To pCompLayer.Count - 1
                        pSubLayer = pCompLayer.Layer(j)
                        If UCase(pSubLayer.Name) = UCase(sLayer) Then
                            Return pLayer.Name
                        End If
                    Next j
                End If
            Next

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' True only if every character is a letter a to z in either case, underscore, hyphen or space.
    ''' An empty string also gives True. Example: "My_Plan" gives True, while "Plan2" gives False at
    ''' the "2".
    ''' </summary>
    Public Shared Function IsAlpha(ByVal sName As String) As Boolean
        Dim sAlpha As String
        sAlpha = "abcdefghijklmnopqrstuvwxyz_- "
        Dim sLetter As String
        IsAlpha = True

        Dim iLen As Integer
        iLen = Len(sName)
        If iLen > 0 Then
            Dim i As Integer
            For i = 1 To iLen
                sLetter = Mid$(sName, i, 1)
                ' With text comparison, InStr ignores case and returns 0 when the character does
                ' not occur in the allowed set.
                If InStr(1, sAlpha, sLetter, CompareMethod.Text) = 0 Then
                    Return False
                End If
                IsAlpha = True
            Next
        End If
    End Function
    Public Shared Function IsDirPathLocal(ByVal sPath As String) As Boolean
        ' A path that starts with an allowed character, such as a drive letter, counts as local.
        ' An empty path makes Substring throw, and the swallowed error gives False.
        Try
            Dim dir As New IO.DirectoryInfo(sPath)
            If IsAlpha(sPath.Substring(0, 1)) Then Return True
            Dim hostname As String = System.Net.Dns.GetHostName()
            ' The two backslashes in this pattern form a regular-expression escape for one literal
            ' backslash. With host MYPC, "\\MYPC\share" matches and "\\OTHER\share" does not.
            hostname = "\\" & hostname
            If SearchPatternExists(sPath, hostname) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
    End Function
    Public Shared Function ProjectFeatureLayer(ByVal pInputFLayer As IFeatureLayer, ByVal OutGDBName As String, ByVal OutWorkspacePath As String, ByVal OutDatasetName As String, ByVal OutFlayerName As String, ByVal pOutSpatRef As ISpatialReference) As Boolean
        ' The result starts as True, and any error turns it into False. The input cursor comes
        ' from GetInFCur, so only the selected features are copied when a selection exists. The
        ' output fields and feature class are built for the target spatial reference and the
        ' input's shape type.
        ProjectFeatureLayer = True
        Dim pFeatCur As IFeatureCursor = Nothing
        Dim pFeatInsertCur As IFeatureCursor = Nothing
        Try
            pFeatCur = GetInFCur(pInputFLayer)
            Dim pFlds As IFields = GetOutFlds(pInputFLayer.FeatureClass, pOutSpatRef)
            Dim pOutFC As IFeatureClass = GetOutFC(OutGDBName, OutWorkspacePath, OutDatasetName, OutFlayerName, pFlds, pInputFLayer.FeatureClass.ShapeType)
            Dim pFeatBuff As IFeatureBuffer
            ' An unbuffered insert cursor. Flush after the loop makes sure every inserted feature
            ' is written before the cursors are released.
            pFeatInsertCur = pOutFC.Insert(False)
            Dim pGeom As IGeometry
            Dim pFeat As IFeature
            pFeat = pFeatCur.NextFeature
            While Not pFeat Is Nothing
                pFeatBuff = pOutFC.CreateFeatureBuffer
                'Copy the input feature's attributes to the table
                CopyFields(pFeat, pFeatBuff)
                ' ShapeCopy keeps the input feature's own geometry untouched. The copy is
                ' simplified before Project, then given to the buffer.
                pGeom = pFeat.ShapeCopy
                Simplify(pGeom)
                pGeom.Project(pOutSpatRef)
                pFeatBuff.Shape = pGeom
                pFeatInsertCur.InsertFeature(pFeatBuff)
                pFeat = pFeatCur.NextFeature
            End While
            pFeatInsertCur.Flush()
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
            Return 0
        Finally
            ' Both cursors are released in Finally, whether the copy succeeded or not.
            If Not pFeatInsertCur Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(pFeatInsertCur)
            If Not pFeatCur Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
        End Try
    End Function
    Public Shared Sub Simplify(ByVal pGeom As IGeometry)
        ' Setting IsKnownSimple to False makes Simplify actually run instead of trusting a cached
        ' flag. Geometries that do not implement ITopologicalOperator2 are left unchanged.
        Try
            If TypeOf pGeom Is ITopologicalOperator2 Then
                Dim pTopoOp2 As ITopologicalOperator2 = pGeom
                pTopoOp2.IsKnownSimple = False
                pTopoOp2.Simplify()
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub
#End Region


#Region "Sub-subs.."

    'Copy field attributes from input feature to output feature buffer
    Public Shared Sub CopyFields(ByVal pInFeat As IFeature, ByVal pOutFBuff As IFeatureBuffer)
        ' Copies by field name. Only target fields that are editable receive a value, so read-only
        ' ones such as the object ID are skipped. Null input values are not written, so the buffer
        ' keeps its default, and geometry is left for the caller to set.
        Try
            Dim i As Long, iFieldLoc As Long
            For i = 0 To pInFeat.Fields.FieldCount - 1
                iFieldLoc = pOutFBuff.Fields.FindField(pInFeat.Fields.Field(i).Name)
                If iFieldLoc > -1 Then
                    If pOutFBuff.Fields.Field(iFieldLoc).Editable = True Then
                        If Not TypeOf pInFeat.Value(i) Is DBNull Then
                            If Not pInFeat.Fields.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then
                                'Copy attribute value from input to output
                                pOutFBuff.Value(iFieldLoc) = pInFeat.Value(i)
                            End If
                        End If
                    End If
                End If
            Next i
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub
    'Function to return the Input Feature layer cursor which has to be projected
    Public Shared Function GetInFCur(ByVal pFLayer As IFeatureLayer) As IFeatureCursor
        ' With no selection, the whole feature class is searched. Otherwise only the selected
        ' features are searched, through the selection set.
        Try
            Dim pFSel As IFeatureSelection
            pFSel = pFLayer
            If pFSel.SelectionSet.Count = 0 Then
                Return pFLayer.FeatureClass.Search(Nothing, False)
            Else
                ' The cursor comes back through the ByRef argument, which assigns the function's
                ' own return value directly.
                pFSel.SelectionSet.Search(Nothing, False, GetInFCur)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Function

#End Region


End Class
