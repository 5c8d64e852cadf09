' Reads and writes ApLayer entries in the loaded configuration XML, one entry per map view or
' under TemplateView, and works out where each layer's data lives or should be written. GetApLayer
' finds an entry by tag name, creating it when a layer type is given, and builds an ApLayer object
' from it. For output layers left at the default location, it then resolves a concrete folder or
' geodatabase from the saved map document or the geoprocessing workspace. GetApLayerNode returns
' the per-map-view node, creating it from the TemplateView entry if needed. The update methods
' write Name, Alias, TargetLocation and TargetDataset through that node and, in one case, through
' the ApLayer object as well. The two GetXxxDataPathAndNameFromGPValue functions split a
' geoprocessing value into a location and a dataset name.
Option Strict Off
Option Explicit On
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApHydro
Imports System.Math
Imports Microsoft.VisualBasic
Partial Public Class ApConfigGP
    Inherits ApConfig
#Region "ApLayer Methods Defination"

    ''' <summary>
    ''' Returns the ApLayer for tagName, or Nothing if no entry is found and LayerType is Undefined,
    ''' or if any step throws. targetLocation is ByRef. When bUseDefaultTarget is True it is
    ''' overwritten from GetAHTargetLocation first. It is then used to decide whether a default
    ''' output location must be turned into a real path, and that path is returned to the caller
    ''' through it.
    ''' </summary>
    Public Shared Function GetApLayer(ByRef apProgMgr As ApProgworkMgr, _
                                          ByVal configNodeName As String, _
                                          ByVal mapElementName As String, _
                                          ByVal tagName As String, _
                                          ByRef targetLocation As String, _
                                          Optional ByVal bUseDefaultTarget As Boolean = True, _
                                          Optional ByVal LayerType As ApLayer.ApLayerType = ApLayer.ApLayerType.Undefined, _
                                          Optional ByVal ShapeType As esriGeometryType = esriGeometryType.esriGeometryPoint, _
                                          Optional ByVal HasZ As ApLayer.ApHas = ApLayer.ApHas.UnDefined, _
                                          Optional ByVal HasM As ApLayer.ApHas = ApLayer.ApHas.UnDefined, _
                                          Optional ByVal cApFields As ApFields = Nothing) As ApLayer
        Dim node As XmlNode = Nothing
        Dim nodeAplayer As XmlNode
        Try
            ' With no map element, only TemplateView is searched. With one, the map view's own
            ' entry wins and the template entry is read as a fallback without being copied.
            If mapElementName = "" Then
                node = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/" & "TemplateView" & "/ApLayers/ApLayer[@TagName='" & tagName & "']")
            Else
                node = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/" & ApConfigWork.K_MapViews & "/" & ApConfigWork.K_MapView & "[@TagName='" & mapElementName & "']/ApLayers/ApLayer[@TagName='" & tagName & "']")
                If node Is Nothing Then
                    'try in template
                    node = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/" & "TemplateView" & "/ApLayers/ApLayer[@TagName='" & tagName & "']")
                End If

            End If
            'create if not found
            If node Is Nothing _
                AndAlso LayerType <> ApLayer.ApLayerType.Undefined Then
                ' The new entry goes under the ApLayers section of the named map view, not under
                ' TemplateView, even when the lookup above fell through to the template. Its
                ' display name starts out equal to the tag name.
                Dim nodeAplayers = apProgMgr.XMLMgr.GetSectionNode(ApConfigWork.K_RootNodeName & "/" & configNodeName & "/" & ApConfigWork.K_MapViews & "/" & ApConfigWork.K_MapView & "[@TagName='" & mapElementName & "']/ApLayers", apProgMgr.XMLMgr.XMLDoc)
                nodeAplayer = nodeAplayers
                Dim newAplayer As ApLayer = New ApLayer
                newAplayer.TagName = tagName
                newAplayer.Name = tagName
                newAplayer.LayerType = LayerType
                ' Shape type, Z, M and the optional field set matter only for feature layers;
                ' other layer types keep the ApLayer defaults.
                If LayerType = ApLayer.ApLayerType.FeatureLayer Then
                    newAplayer.ShapeType = ShapeType
                    newAplayer.HasM = HasM
                    newAplayer.HasZ = HasZ
                    If Not cApFields Is Nothing Then
                        newAplayer.Fields = cApFields
                    End If
                End If
                ' ToXMLNode both adds the new element under the section node and returns it, so
                ' the rest of the method treats it like a node that was found.
                node = newAplayer.ToXMLNode(apProgMgr.XMLMgr.XMLDoc, nodeAplayer, 1)
            End If
            ' The object is built from the XML node keyed by its TagName attribute; a failed build
            ' ends the method with Nothing and leaves targetLocation as set so far.
            Dim fromApLayer As ApLayer = apProgMgr.GetApLayer(node, "TagName")
            If fromApLayer Is Nothing Then Return Nothing
            If bUseDefaultTarget Then
                targetLocation = ApConfigGP.GetAHTargetLocation(configNodeName, fromApLayer, mapElementName)
                Dim targetDS As String = fromApLayer.TargetDataset
            End If
            Dim gdb As String
            Dim bSuc As Boolean = False
            ' Only output layers whose location still contains the default-location marker are
            ' resolved. Input layers, and outputs that already have an explicit path, are returned
            ' unchanged.
            If Not fromApLayer.ForInput _
            AndAlso targetLocation.Contains(ApConfigWork.K_DefaultLocation) Then
                If Not ApProgMgrInMap Is Nothing Then
                    ' A saved map document is required so that its path can name the output
                    ' geodatabase; if it is unsaved, or the program is not running in a map, bSuc
                    ' stays False and the workspace fallback below applies.
                    bSuc = apProgMgr.pUtils.IsDocumentSaved(apProgMgr.pApp, "", "", True)
                    If bSuc Then
                        Select Case fromApLayer.LayerType
                            Case ApLayer.ApLayerType.FeatureLayer
                                gdb = apProgMgr.pUtils.GetMxdFullName(apProgMgr.pApp)
                                Dim ext As String
                                ' The workspace type configured for feature layers chooses a
                                ' personal geodatabase (.mdb) when it is MAPX7 and a file
                                ' geodatabase (.gdb) otherwise.
                                If apProgMgr.GetLocationType(configNodeName, ApLayer.ApLayerType.FeatureLayer) = WorkspaceType.MAPX7 Then
                                    ext = ".mdb"
                                Else
                                    ext = ".gdb"
                                End If
                                ' Replace starts at position 1 with count -1 and text comparison,
                                ' so every ".mxd" in any case is swapped. Example:
                                ' C:\Proj\Site.mxd with map element Basin1 gives
                                ' C:\Proj\Site.gdb\Basin1. With no map element, targetLocation
                                ' keeps its default-marker value.
                                gdb = Replace(gdb, ".mxd", ext, 1, -1, CompareMethod.Text)
                                If mapElementName <> "" Then
                                    targetLocation = gdb & "\" & mapElementName
                                End If
                            ' The extension choice reads the feature-layer location type here as
                            ' well. The result is the geodatabase itself, with no map-element
                            ' subfolder.
                            Case ApLayer.ApLayerType.FileGDBFeatureclass
                                gdb = apProgMgr.pUtils.GetMxdFullName(apProgMgr.pApp)
                                Dim ext As String
                                If apProgMgr.GetLocationType(configNodeName, ApLayer.ApLayerType.FeatureLayer) = WorkspaceType.MAPX7 Then
                                    ext = ".mdb"
                                Else
                                    ext = ".gdb"
                                End If
                                gdb = Replace(gdb, ".mxd", ext, 1, -1, CompareMethod.Text)

                                targetLocation = gdb
                            Case ApLayer.ApLayerType.RasterDataset

                                ' A raster goes into the map-named file geodatabase only when the
                                ' raster location type is a file geodatabase. Otherwise it goes
                                ' into the document's folder, minus any trailing backslash, with a
                                ' subfolder per map element, e.g. C:\Proj\Basin1.
                                If apProgMgr.GetLocationType(configNodeName, ApLayer.ApLayerType.RasterDataset) = RasterWorkspaceType.ESRI_FileGDBWorkspace Then

                                    gdb = apProgMgr.pUtils.GetMxdFullName(apProgMgr.pApp)
                                    Dim ext As String = ".gdb"
                                    targetLocation = Replace(gdb, ".mxd", ext, 1, -1, CompareMethod.Text)
                                Else
                                    targetLocation = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                                    If targetLocation.EndsWith("\") Then
                                        targetLocation = targetLocation.Substring(0, targetLocation.Length - 1)
                                    End If
                                    If mapElementName <> "" Then
                                        targetLocation = targetLocation & "\" & mapElementName
                                    End If
                                End If

                        End Select
                    End If
                End If
                'output for layer in map without working gdb
                If bSuc = False Then
                    ' Fallback when no saved map document is available: use the Workspace of
                    ' m_gpUtilities. For feature and file-geodatabase layers an empty workspace
                    ' leaves targetLocation as it was.
                    Select Case fromApLayer.LayerType
                        Case ApLayer.ApLayerType.FeatureLayer

                            If m_gpUtilities.Workspace <> "" Then
                                targetLocation = m_gpUtilities.Workspace
                                If mapElementName <> "" Then
                                    targetLocation = targetLocation & "\" & mapElementName
                                End If
                            End If
                        Case ApLayer.ApLayerType.FileGDBFeatureclass
                            If m_gpUtilities.Workspace <> "" Then
                                targetLocation = m_gpUtilities.Workspace
                            End If
                        Case ApLayer.ApLayerType.RasterDataset

                            ' For rasters, targetLocation is replaced even when the workspace is
                            ' empty, so an empty workspace yields an empty location.
                            targetLocation = m_gpUtilities.Workspace
                            If m_gpUtilities.Workspace <> "" Then
                                If targetLocation.EndsWith("\") Then
                                    targetLocation = targetLocation.Substring(0, targetLocation.Length - 1)
                                End If
                                If mapElementName <> "" Then
                                    ' The map-element subfolder is added only when the workspace
                                    ' opens as a file-system workspace. If it cannot be opened,
                                    ' the subfolder is added only when the path does not end in
                                    ' .gdb or .mdb. Example: C:\Work with Basin1 gives
                                    ' C:\Work\Basin1, and C:\Work\Out.gdb stays as is.
                                    Dim ws As IWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace(m_gpUtilities.Workspace, 0)
                                    If Not ws Is Nothing Then
                                        If ws.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                                            targetLocation = targetLocation & "\" & mapElementName
                                        End If
                                    ElseIf Not targetLocation.ToLower.EndsWith(".gdb") And Not targetLocation.ToLower.EndsWith(".mdb") Then
                                        targetLocation = targetLocation & "\" & mapElementName
                                    End If
                                End If

                            End If

                    End Select

                End If
            End If
            Return fromApLayer


        Catch ex As Exception
            Return Nothing
        Finally
            node = Nothing
        End Try
    End Function

    Public Shared Function GetApLayerNode(ByRef apProgMgr As ApProgworkMgr, _
                                          ByVal configNodeName As String, _
                                          ByVal mapElementName As String, _
                                          ByVal tagName As String) As XmlNode
        Try
            Dim Node As XmlNode
            If mapElementName = "" Then
                Node = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/" & "TemplateView" & "/ApLayers/ApLayer[@TagName='" & tagName & "']")
            Else
                Node = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/" & "MapViews" & "/" & "MapView" & "[@TagName='" & mapElementName & "']/ApLayers/ApLayer[@TagName='" & tagName & "']")
                If Node Is Nothing Then

                    ' Each missing level is created in order: MapViews under the config node, then
                    ' the MapView carrying the TagName attribute, then ApLayers. An existing
                    ' MapView is reused, so no duplicate view is added.
                    Dim NodeAplayers As XmlNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/" & "MapViews" & "/" & "MapView" & "[@TagName='" & mapElementName & "']/ApLayers")
                    Dim nodeAplayer As XmlNode
                    If NodeAplayers Is Nothing Then
                        Dim node1 As XmlNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/" & "MapViews")
                        If node1 Is Nothing Then
                            node1 = CreateAndInsertNode(apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName), "MapViews")
                            Dim node13 As XmlElement = CreateAndInsertNode(node1, "MapView")
                            node13.SetAttribute(ApConfigWork.K_TagName, mapElementName)
                        Else
                            Dim node14 As XmlNode = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/" & "MapViews" & "/" & "MapView" & "[@TagName='" & mapElementName & "']")
                            If node14 Is Nothing Then
                                Dim node15 As XmlElement = CreateAndInsertNode(node1, "MapView")
                                node15.SetAttribute(ApConfigWork.K_TagName, mapElementName)
                            End If
                        End If
                        ' This runs only after the MapView for mapElementName exists, so the
                        ' lookup passed to CreateAndInsertNode finds it.
                        NodeAplayers = CreateAndInsertNode(apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/" & "MapViews" & "/" & "MapView" & "[@TagName='" & mapElementName & "']"), "ApLayers")
                        nodeAplayer = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/" & "TemplateView" & "/ApLayers/ApLayer[@TagName='" & tagName & "']")
                        ' The template ApLayer with the same tag is given to InsertNodeUnder, and
                        ' its returned node is what the caller edits.
                        Node = apProgMgr.XMLMgr.InsertNodeUnder(NodeAplayers, nodeAplayer, True, Nothing, Nothing, True)
                    Else
                        nodeAplayer = apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & configNodeName & "/" & "TemplateView" & "/ApLayers/ApLayer[@TagName='" & tagName & "']")

                        Node = apProgMgr.XMLMgr.InsertNodeUnder(NodeAplayers, nodeAplayer, True, Nothing, Nothing, True)
                    End If
                End If

            End If


            Return Node

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Writes the location of the data behind a geoprocessing value into the map view's ApLayer
    ''' node. Name and Alias both get the dataset name. TargetLocation gets the workspace path.
    ''' TargetDataset gets the feature dataset name, or the map-element folder for rasters. It
    ''' returns Nothing for a null or empty value, or on an exception.
    ''' </summary>
    Public Shared Function UpdateApLayerNode(ByVal gpValue As IGPValue, ByRef apProgMgr As ApProgworkMgr, _
                                          ByVal configNodeName As String, _
                                          ByVal mapElementName As String, _
                                          ByVal tagName As String) As XmlNode
        Dim datapath As String = ""
        Dim gdbname As String
        Dim dsname As String
        Dim node As XmlNode
        Try

            Dim dataset As IDataset
            gdbname = ""
            Dim testUtil As New GPUtilities
            If gpValue Is Nothing Then Return Nothing
            If gpValue.IsEmpty Then Return Nothing
            If TypeOf gpValue Is IGPFeatureLayer _
                    Or TypeOf gpValue Is IDEFeatureClass Then

                Dim fc As IFeatureClass
                Dim qf As IQueryFilter
                ' DecodeFeatureLayer fills fc and qf through its output arguments. TargetDataset
                ' holds the feature dataset name only when the class is inside one, and is ""
                ' otherwise.
                testUtil.DecodeFeatureLayer(gpValue, fc, qf)
                If Not fc Is Nothing Then
                    dataset = fc
                    Dim fds As IFeatureDataset = fc.FeatureDataset
                    If fds Is Nothing Then

                        datapath = dataset.Workspace.PathName
                        gdbname = ""
                        dsname = dataset.Name
                    Else
                        datapath = dataset.Workspace.PathName
                        gdbname = CType(fds, IDataset).Name
                        dsname = dataset.Name
                    End If
                End If
            End If

            If TypeOf gpValue Is IGPRasterLayer _
                     Or TypeOf gpValue Is IDERasterDataset Then

                Dim rds As IDataset

                ' The raster is opened from the value itself first, then from its text as a
                ' location.
                rds = testUtil.OpenDataset(gpValue)
                If rds Is Nothing Then
                    rds = testUtil.OpenDatasetFromLocation(gpValue.GetAsText())
                End If
                If Not rds Is Nothing Then
                    datapath = rds.Workspace.PathName
                    If datapath.EndsWith("\") Then
                        datapath = Left(datapath, Len(datapath) - 1)
                    End If
                    ' A trailing map-element folder is split off into TargetDataset. Example:
                    ' C:\Proj\Site\Basin1\ is trimmed to C:\Proj\Site\Basin1, then split into
                    ' C:\Proj\Site\ and Basin1. With an empty mapElementName the test matches, but
                    ' nothing is removed and TargetDataset stays "".
                    If datapath.ToLower.EndsWith(mapElementName.ToLower) Then
                        datapath = Left(datapath, Len(datapath) - Len(mapElementName))
                        gdbname = mapElementName

                    End If
                    dsname = rds.Name
                End If

                ' Raster paths are stored with a trailing backslash; feature paths above are
                ' stored as PathName returns them.
                If datapath <> "" Then
                    If Not datapath.EndsWith("\") Then
                        datapath = datapath & "\"
                    End If
                End If

            End If


            ' GetApLayerNode may create the map-view entry, so these writes never edit the
            ' template entry directly.
            node = GetApLayerNode(apProgMgr, configNodeName, mapElementName, tagName)

            UpdateAttribute(node, ApConfigWork.K_Name, dsname)
            UpdateAttribute(node, ApConfigWork.K_Alias, dsname)
            UpdateAttribute(node, ApConfigWork.K_TargetLocation, datapath)
            UpdateAttribute(node, ApConfigWork.K_TargetDataset, gdbname)
        Catch ex As Exception
            Return Nothing

        End Try


        Return node

    End Function

    ''' <summary>
    ''' Sets the four location properties on the given object and saves it through its own Save2XML.
    ''' targetDataset defaults to "", so omitting it clears any earlier value. The same object is
    ''' returned, or Nothing if setting or saving throws.
    ''' </summary>
    Public Shared Function UpdateApLayer(ByRef apProgMgr As ApProgworkMgr, _
                                          ByRef apLayer As ApLayer, _
                                          ByVal name As String, _
                                          ByVal aliasVal As String, _
                                          ByVal targetLocation As String, _
                                          Optional ByVal targetDataset As String = "") As ApLayer
        Try

            apLayer.Name = name
            apLayer.AliasName = aliasVal
            apLayer.TargetLocation = targetLocation
            apLayer.TargetDataset = targetDataset
            apLayer.Save2XML(apProgMgr.XMLMgr)
            Return apLayer

        Catch ex As Exception
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Writes the four attributes straight onto the map view's XML node without building or saving
    ''' an ApLayer object.
    ''' </summary>
    Public Shared Function UpdateApLayerNode(ByRef apProgMgr As ApProgworkMgr, _
                                         ByVal configNodeName As String, _
                                         ByVal mapElementName As String, _
                                         ByVal tagName As String, _
                                         ByVal name As String, _
                                         ByVal aliasName As String, _
                                         ByVal datapath As String, _
                                         ByVal targetDataset As String) As XmlNode
        Try


            Dim node As XmlNode = ApConfigGP.GetApLayerNode(apProgMgr, configNodeName, mapElementName, tagName)
            UpdateAttribute(node, ApConfigWork.K_Name, name)
            UpdateAttribute(node, ApConfigWork.K_Alias, aliasName)
            UpdateAttribute(node, ApConfigWork.K_TargetLocation, datapath)
            UpdateAttribute(node, ApConfigWork.K_TargetDataset, targetDataset)
            Return node

        Catch ex As Exception
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Updates both the ApLayer object (and its own XML save) and the map view node located by the
    ''' layer's TagName. The result of UpdateApLayer is not checked, so the node is written even if
    ''' that step returned Nothing.
    ''' </summary>
    Public Shared Function UpdateApLayerAndNode(ByRef apProgMgr As ApProgworkMgr, _
                                         ByVal configNodeName As String, _
                                         ByVal mapElementName As String, _
                                         ByVal apLayer As ApLayer, _
                                         ByVal name As String, _
                                         ByVal aliasName As String, _
                                         ByVal targetLocation As String, _
                                         Optional ByVal targetDataset As String = "") As XmlNode
        Try


            UpdateApLayer(apProgMgr, apLayer, name, aliasName, targetLocation, targetDataset)
            Dim node As XmlNode = ApConfigGP.GetApLayerNode(apProgMgr, configNodeName, mapElementName, apLayer.TagName)
            UpdateAttribute(node, ApConfigWork.K_Name, name)
            UpdateAttribute(node, ApConfigWork.K_Alias, aliasName)
            UpdateAttribute(node, ApConfigWork.K_TargetLocation, targetLocation)
            UpdateAttribute(node, ApConfigWork.K_TargetDataset, targetDataset)
            Return node

        Catch ex As Exception
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Splits an output geodatabase value into datapath and name. Text containing a backslash is
    ''' parsed as a full path by a data element of the matching type. Bare text is taken as a
    ''' dataset name placed at targetLocation. Any other value type returns True and leaves both
    ''' outputs untouched.
    ''' </summary>
    Public Shared Function GetOutputDataPathAndNameFromGPValue(ByVal gpValue As IGPValue, ByRef datapath As String, ByRef name As String, ByVal targetLocation As String) As Boolean
        Dim gptool As IGPUtilities
        Try
            gptool = New GPUtilitiesClass

            ' Only an exact match with the default marker is cleared; GetApLayer instead tests
            ' with Contains.
            If targetLocation = ApConfigWork.K_DefaultLocation Then
                targetLocation = ""
            End If
            If TypeOf gpValue Is IGPFeatureLayer _
                Or TypeOf gpValue Is IDEFeatureClass Then
                ' Example: Streams with targetLocation C:\Work\Out.gdb gives datapath
                ' C:\Work\Out.gdb and name Streams. If the data element cannot be created, the
                ' code ends in the outer Catch and a False result.
                If gpValue.GetAsText.Contains("\") Then
                    Dim de As IDataElement
                    Try
                        de = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPFeatureLayerTypeClass, "")
                    Catch ex As Exception
                        de = Nothing
                    End Try

                    datapath = de.GetPath
                    name = de.Name
                Else
                    datapath = targetLocation
                    name = gpValue.GetAsText
                End If

            End If
            If TypeOf gpValue Is IGPRasterLayer _
                Or TypeOf gpValue Is IDERasterDataset Then

                If gpValue.GetAsText.Contains("\") Then
                    Dim de As IDataElement
                    Try
                        de = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPRasterLayerTypeClass, "")
                    Catch ex As Exception
                        de = Nothing
                    End Try
                    If de Is Nothing Then Return False
                    datapath = de.GetPath
                    name = de.Name
                Else
                    datapath = targetLocation
                    name = gpValue.GetAsText
                End If

            End If


            Return True

        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Returns the workspace path and dataset name of existing input data, opening the dataset
    ''' rather than parsing text. It returns True once the value has been examined, even if nothing
    ''' was found and both outputs kept their incoming values. On an exception the empty Catch falls
    ''' through without a Return, so the Boolean default False is returned.
    ''' </summary>
    Public Shared Function GetInputDataPathAndNameFromGPValue(ByVal gpValue As IGPValue, ByRef datapath As String, ByRef name As String) As Boolean
        Dim gptool As IGPUtilities
        Dim pds As IDataset
        Try
            gptool = New GPUtilitiesClass


            If TypeOf gpValue Is IGPFeatureLayer _
                Or TypeOf gpValue Is IDEFeatureClass Then

                Dim fc As IFeatureClass
                Dim qf As IQueryFilter
                gptool.DecodeFeatureLayer(gpValue, fc, qf)
                If Not fc Is Nothing Then
                    pds = fc
                    Dim fds As IFeatureDataset = fc.FeatureDataset
                    If fds Is Nothing Then

                        datapath = pds.Workspace.PathName
                        name = pds.Name
                    Else
                        ' Unlike UpdateApLayerNode, the feature dataset name is joined onto the
                        ' path here. Example: C:\Data\Hydro.gdb with dataset Net gives
                        ' C:\Data\Hydro.gdb\Net.
                        datapath = pds.Workspace.PathName & "\" & fds.Name
                        name = pds.Name
                    End If
                End If
            End If

            If TypeOf gpValue Is IGPRasterLayer _
                Or TypeOf gpValue Is IDERasterDataset Then
                ' The raster is opened the same way as in UpdateApLayerNode, first from the value
                ' and then from its text.
                pds = gptool.OpenDataset(gpValue)
                If pds Is Nothing Then
                    pds = gptool.OpenDatasetFromLocation(gpValue.GetAsText())
                End If
                If Not pds Is Nothing Then
                    datapath = pds.Workspace.PathName
                    name = pds.Name
                End If

            End If
            Return True

        Catch ex As Exception

        End Try


    End Function
#End Region


End Class
