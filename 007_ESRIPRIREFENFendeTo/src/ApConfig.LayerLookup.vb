' Static helpers for ArcGIS map and geodatabase work. They collect the layers of a map, expanding
' group layers recursively, and find a dataset or table in a workspace by a case-insensitive name.
' They also add a raster dataset as a layer, dissolve a feature layer into a new feature class,
' and pack layer-form settings into a keyed collection for the program manager. The last helper
' numbers the shared end points of line features as from/to nodes. The helpers keep no state
' between calls; they share only the program manager objects and the logging routine.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.DataSourcesFile, ESRI.ArcGIS.DataSourcesRaster, ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports System.Runtime.InteropServices


Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Asks the program manager to build the unique ID tables, using the table and field names
    ''' below, in the given workspace. It returns True on success. On an exception it returns False
    ''' and appends a new line and the exception message to sMsg; otherwise sMsg is left unchanged.
    ''' </summary>
    Public Shared Function CreateIDTable(ByVal pWorkspace As IWorkspace, ByRef sMsg As String) As Boolean
        Dim bOK As Boolean = False
        CreateIDTable = True
        Try
            apProgMgr.CreateUniqueIdTables(pWorkspace, "APUIDTABLE", "LAYERKEYTABLE", "LAYERKEY", "HYDROID", "LAYERNAME", "")
            CreateIDTable = True
        Catch eX As Exception
            sMsg &= vbCrLf & eX.Message
            CreateIDTable = False
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns the top-level layers of the map in map order, skipping layers whose Valid is False.
    ''' An exception ends the scan quietly and returns whatever was collected so far. Example: a map
    ''' holding group G (containing A) and then layer B gives [G, A, B], or [G] with
    ''' bGroupLayersOnly.
    ''' </summary>
    Public Shared Function getLayersInMap(pMap As ESRI.ArcGIS.Carto.IMap,
                                          Optional bGroupLayersOnly As Boolean = False,
                                          Optional bDatasetName As Boolean = False) As ArrayList
        Dim i As Integer = 0
        Dim n As Integer = 0

        Dim arReturn As ArrayList = New ArrayList
        Try
            Dim cnt2 = pMap.LayerCount
            If cnt2 > 0 Then
                For i = 0 To cnt2 - 1
                    Dim pLayer As ESRI.ArcGIS.Carto.ILayer = CType(pMap.Layer(i), ESRI.ArcGIS.Carto.ILayer)
                    If pLayer.Valid Then
                        ' A group or composite layer is added before its contents. With
                        ' bGroupLayersOnly its contents are not expanded and ordinary layers
                        ' are left out.
                        If TypeOf pLayer Is ESRI.ArcGIS.Carto.IGroupLayer OrElse
                           TypeOf pLayer Is ESRI.ArcGIS.Carto.ICompositeLayer Then
                            If bGroupLayersOnly = True Then
                                arReturn.Add(pLayer)
                            Else
                                arReturn.Add(pLayer)
                                ' The group's contents are flattened into the same list directly
                                ' after the group entry itself.
                                n += getLayersInGroupLayer(CType(pLayer, ESRI.ArcGIS.Carto.ICompositeLayer), arReturn)
                            End If
                        Else
                            If Not bGroupLayersOnly Then arReturn.Add(pLayer)
                        End If
                    End If
                Next
            End If
        Catch Ex As Exception

        End Try


        Return arReturn

    End Function
    ''' <summary>
    ''' Appends the valid non-group layers of a composite layer to arReturn, in order, and returns
    ''' how many it added. Nested group layers are not added themselves; only their contents are. If
    ''' the composite is not valid, nothing is added and 0 is returned. An exception stops the scan
    ''' and returns the count so far.
    ''' </summary>
    Public Shared Function getLayersInGroupLayer(ByVal pLayerIn As ESRI.ArcGIS.Carto.ICompositeLayer,
                                            arReturn As ArrayList) As Integer
        Dim n As Integer
        Try
            Dim pLayer As ESRI.ArcGIS.Carto.ILayer = CType(pLayerIn, ESRI.ArcGIS.Carto.ILayer)

            If pLayer.Valid Then
                Dim pGLayer As ESRI.ArcGIS.Carto.ICompositeLayer = pLayerIn
                Dim cnt As Integer = pGLayer.Count
                Dim i As Integer
                Dim pLayerI As ESRI.ArcGIS.Carto.ILayer
                For i = 0 To cnt - 1
                    pLayerI = CType(pGLayer.Layer(i), ESRI.ArcGIS.Carto.ILayer)
                    If pLayerI.Valid Then
                        ' Only IGroupLayer children are recursed into. Other composite children
                        ' are added as single entries without their contents.
                        If TypeOf pLayerI Is ESRI.ArcGIS.Carto.IGroupLayer Then
                            n += getLayersInGroupLayer(CType(pLayerI, ESRI.ArcGIS.Carto.ICompositeLayer), arReturn)
                        Else
                            arReturn.Add(pLayerI)
                            n += 1
                        End If
                    End If
                Next
            End If
        Catch Ex As Exception

        End Try

        Return n
    End Function

    ''' <summary>
    ''' Returns the named dataset as an ITable, or Nothing when no dataset matches or the match
    ''' cannot be cast. The cast failure is swallowed by the empty handler.
    ''' </summary>
    Public Shared Function OpenTableByName(ByVal pWorkspace As IWorkspace, ByVal sName As String) As ITable

        Dim pDataset As IDataset
        Dim pTable As ITable = Nothing
        Try
            pDataset = ApConfig.OpenDatasetByName(pWorkspace, sName, esriDatasetType.esriDTAny)
            pTable = CType(pDataset, ITable)
        Catch ex As Exception

        Finally
        End Try
        Return pTable
    End Function
    ''' <summary>
    ''' Walks the workspace's datasets of the given type and returns the first whose name matches,
    ''' or Nothing. The search name is trimmed and lowercased, and dataset names are lowercased, so
    ''' matching ignores case. Exceptions from the workspace are not caught here.
    ''' </summary>
    Public Shared Function OpenDatasetByName(ByVal pWorkspace As IWorkspace,
                                             ByVal sName As String,
                                             Optional ByVal DataType As esriDatasetType = esriDatasetType.esriDTAny) As IDataset
        Dim pDataset As IDataset = Nothing
        Dim pDataset1 As IDataset
        sName = sName.ToLower.Trim

        Dim pEnumDataset As IEnumDataset
        pEnumDataset = pWorkspace.Datasets(DataType)
        pDataset1 = pEnumDataset.Next
        Do Until pDataset1 Is Nothing
            Dim s As String = pDataset1.Name
            s = s.ToLower
            ' A qualified name also matches. Example: sName "Roads " becomes "roads", and dataset
            ' "GIS.ROADS" becomes "gis.roads", which ends with ".roads" and matches. "mainroads"
            ' does not match because the dot is required.
            If s = sName Or s.EndsWith("." & sName) Then
                pDataset = pDataset1
                Exit Do
            End If
            pDataset1 = pEnumDataset.Next
        Loop
        Return pDataset
    End Function

    ''' <summary>
    ''' Adds a rasterdataset to the active view
    ''' </summary>
    ''' <param name="app">A reference to the application object</param>
    ''' <param name="rasterDataset">The raster dataset to be added</param>
    ''' <param name="name">The desired layer name</param>
    ''' <param name="visible">The desired layer visibility</param>
    ''' <returns>An IRasterLayer to be added to ITOC</returns>
    Public Shared Function AddRasterDatasetToMap(ByVal app As IApplication,
                                                ByVal rasterDataset As IRasterDataset,
                                                ByVal name As String,
                                                ByVal visible As Boolean,
                                                ByVal expand As Boolean) As IRasterLayer
        Dim returnLayer As IRasterLayer = Nothing

        ' Name, visibility and legend expansion are all set before AddLayer, so the layer is added
        ' fully configured. Any failure, including one from ExpandLayer, returns Nothing.
        Try
            returnLayer = New RasterLayer()
            returnLayer.CreateFromDataset(rasterDataset)
            returnLayer.Visible = visible
            returnLayer.Name = name
            ExpandLayer(returnLayer, expand)
            pApUtilsGen.AddLayer(app, returnLayer)
        Catch ex As Exception
            returnLayer = Nothing
        End Try

        Return returnLayer
    End Function
    ''' <summary>
    ''' Sets only the first legend group's Visible flag. A layer that lacks ILegendInfo or has no
    ''' legend groups makes this throw, and the caller must handle it.
    ''' </summary>
    Public Shared Sub ExpandLayer(layer As ILayer, isExpand As Boolean)
        Dim legendInfo As ILegendInfo = layer
        Dim group As ILegendGroup = legendInfo.LegendGroup(0)
        group.Visible = isExpand
    End Sub
    ''' <summary>
    ''' Dissolves the layer's features on dissolveField into a new simple feature class named
    ''' sOutputName in pWS. The new class copies the input's shape field name and shape type. The
    ''' result is wrapped in a new FeatureLayer named after its alias. Any failure returns Nothing.
    ''' </summary>
    Public Shared Function DissolveFeatures(ByVal pLayer As IFeatureLayer,
                                            ByVal pWS As IWorkspace,
                                            ByVal dissolveField As String,
                                            ByVal SummaryFields As String,
                                            ByVal sOutputName As String) As IFeatureLayer
        Dim pTable As ITable, pFClass As IFeatureClass
        Dim pIFeatureClass As IFeatureClass
        Dim pResultFeatureLayer As IFeatureLayer = Nothing
        Try
            pTable = pLayer
            pFClass = pLayer.FeatureClass
            ' The layer object itself must also expose ITable, because Dissolve takes a table.
            If pTable Is Nothing Then Exit Function
            Dim pFCName As IFeatureClassName = New FeatureClassName
            With pFCName
                .FeatureType = esriFeatureType.esriFTSimple
                .ShapeFieldName = pFClass.ShapeFieldName
                .ShapeType = pFClass.ShapeType
            End With
            Dim pWSName As IWorkspaceName = New WorkspaceName
            ' The factory ProgID follows the workspace type. For a local database, a path ending
            ' in ".gdb" in any case, such as "Data.GDB", selects the file geodatabase factory, and
            ' any other path selects the Access factory.
            If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriLocalDatabaseWorkspace Then
                pWSName.WorkspaceFactoryProgID = If(LCase(pWS.PathName).EndsWith(".gdb"), "esriDataSourcesGDB.FileGDBWorkspaceFactory", "esriCore.AccessWorkspaceFactory")
            End If
            If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriFileSystemWorkspace Then
                pWSName.WorkspaceFactoryProgID = "esriCore.ShapefileWorkspaceFactory"
            End If
            If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                pWSName.WorkspaceFactoryProgID = "esriCore.SdeWorkspaceFactory"
            End If
            ' The output goes to the same path as the input workspace.
            pWSName.PathName = pWS.PathName

            Dim pDSName As IDatasetName
            pDSName = pFCName
            pDSName.Name = sOutputName
            pDSName.WorkspaceName = pWSName

            Dim pGeoProcessor As IBasicGeoprocessor = New BasicGeoprocessor

            ' False means the whole table is dissolved, not only the selection. The summary field
            ' string is passed through unchanged.
            Dim pITable As ITable = pGeoProcessor.Dissolve(pTable, False, dissolveField, SummaryFields, pDSName)

            pIFeatureClass = pITable
            ' A result that is not a feature class shows a message box and returns Nothing.
            If pIFeatureClass Is Nothing Then
                MsgBox("IFeatureClass QI Failed")
                Exit Function
            End If

            pResultFeatureLayer = New FeatureLayer
            pResultFeatureLayer.FeatureClass = pIFeatureClass
            pResultFeatureLayer.Name = pIFeatureClass.AliasName
        Catch ex As Exception

        End Try
        Return pResultFeatureLayer
    End Function
    ''' <summary>
    ''' Checks the layout settings against fixed ranges, stores each setting in a dCollection under
    ''' its resource-string key, and hands the collection to the other overload. It returns that
    ''' overload's code, or 5 with sMsg set if building the collection throws.
    ''' </summary>
    Public Overloads Shared Function FindApLayers(ByRef cApLayers As ApLayers,
                                 ByVal ConfigNodeName As String,
                                 ByRef sMsg As String,
                                 ByVal sTitle As String,
                                 ByVal sHelpFileName As String,
                                 ByVal sHelpTopic As String,
                                 Optional ByVal iVerify As Integer = 1,
                                 Optional ByVal iUseCustForm As Integer = False,
                                 Optional ByVal nCols As Integer = 1,
                                 Optional ByVal iGap As Integer = 5,
                                 Optional ByVal iMinInputWidth As Integer = 100,
                                 Optional ByVal iMinLabelWidth As Integer = 110,
                                 Optional ByVal dChar2Width As Double = 0.8,
                                 Optional ByVal iUseDescName As Integer = 1,
                                 Optional ByVal oApForm As ApForm = Nothing,
                                 Optional ByVal iVerifyWhenNull As Integer = 1) As Integer
        FindApLayers = 0
        Try
            Dim dParams As New dCollection
            ' A custom form is used only when iUseCustForm is positive and a form is supplied.
            ' Only then is iUseDescName passed; otherwise the use-names setting is fixed at 1.
            If iUseCustForm > 0 AndAlso oApForm IsNot Nothing Then
                dParams.Add(oApForm, K_UserForm)
                dParams.Add(iUseDescName, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.UseNames))
            Else
                dParams.Add(1, ApConfigWork.pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.UseNames))
            End If
            ' Out-of-range values fall back to fixed defaults. Examples: nCols 6 becomes 1, while
            ' 0 is kept. iGap 25 becomes 5. An iMinInputWidth of 0 becomes 120, not the
            ' parameter's default of 100.
            If nCols < 0 Or nCols > 4 Then
                nCols = 1
            End If
            If iGap < 0 Or iGap > 20 Then
                iGap = 5
            End If
            If iMinLabelWidth <= 0 Or iMinLabelWidth > 200 Then
                iMinLabelWidth = 110
            End If
            If iMinInputWidth <= 0 Or iMinInputWidth > 200 Then
                iMinInputWidth = 120
            End If
            If dChar2Width < 0 Or dChar2Width > 2 Then
                dChar2Width = 0.8
            End If
            ' A negative iVerify is raised to 0; there is no upper bound.
            If iVerify < 0 Then iVerify = 0
            ' The help topic is rewritten by ConstructHelpTopic before it is stored.
            sHelpTopic = ApConfigBasic.ConstructHelpTopic(sHelpTopic)
            dParams.Add(sTitle, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.UserFormCaption))
            dParams.Add(sHelpFileName, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.UserFormHelpCaption))
            dParams.Add(sHelpTopic, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.UserFormHelpTopicCaption))
            dParams.Add(iVerify, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.User2VerifyData))
            dParams.Add(pApProgMgr.pMap.Name, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.MapName))  'map name to config
            dParams.Add(ConfigNodeName, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.ConfigNodeName))
            dParams.Add(nCols, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.NumberOfFormCols))
            dParams.Add(iGap, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.Gap))
            dParams.Add(iMinLabelWidth, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.MinlabelWidth))
            dParams.Add(iMinInputWidth, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.MinInputWidth))
            dParams.Add(dChar2Width, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.char2widthScale))
            ' iVerifyWhenNull is stored without any range check.
            dParams.Add(iVerifyWhenNull, K_VerifyWhenNull)
            FindApLayers = FindApLayers(cApLayers, dParams, sMsg)
        Catch ex As Exception
            sMsg = "FindApLayers,-2898" & ex.Message
            FindApLayers = 5
        End Try
    End Function
    ''' <summary>
    ''' Fetches layers through the program manager. Element 0 of the result holds the layers and
    ''' element 1 an error. It returns 0 when layers come back, 1 for an error whose message is
    ''' "20000", 2 when there are neither layers nor an error, and 5 with sMsg set on any other
    ''' failure.
    ''' </summary>
    Public Overloads Shared Function FindApLayers(ByRef cApLayers As ApLayers,
                                                  ByVal dParams As dCollection,
                                                  ByRef sMsg As String) As Integer
        Dim p As ApError
        Dim dOut As dCollection
        Try
            dOut = pApProgMgr.GetApLayersByCollection(cApLayers, dParams)
            ' cApLayers is always overwritten, so on failure the caller's reference becomes
            ' Nothing.
            cApLayers = CType(dOut.GetValue(0), ApLayers)
            If cApLayers Is Nothing Then
                p = dOut.GetValue(1)
                If p IsNot Nothing Then
                    ' An error whose message is "20000" is reported as code 1. Any other error
                    ' is rethrown into the handler below, which fills sMsg and gives code 5.
                    If p.Message = CStr(20000) Then
                        FindApLayers = 1
                    Else
                        Throw p
                    End If
                Else
                    FindApLayers = 2
                End If
            End If
        Catch ex As Exception
            sMsg = ex.Message
            FindApLayers = 5
        End Try
    End Function

    ''' <summary>
    ''' Numbers the end points of each line feature and writes them to the from and to node fields
    ''' </summary>
    Public Shared Function SetFromToNode(pFC As IFeatureClass,
                                         Optional ByVal FromNodeFld As String = "FROM_NODE",
                                         Optional ByVal ToNodeFld As String = "TO_NODE",
                                         Optional ByRef sMsg As String = "") As Long
        Dim n As Integer = 0

        Dim t As Long = DateTime.Now.Ticks
        Dim d As Double
        Dim d0 As Date = DateTime.Now
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim pFCursor As IFeatureCursor = Nothing
        Dim cnt As Integer = 0
        Dim ptList As List(Of Point)
        Try
            ' nMax first sizes the point list. It is then overwritten with GetStats' result, which
            ' appears only as the "of" count in progress messages.
            Dim nMax As Integer = 10000
            ptList = New List(Of Point)(nMax)

            Dim ipLength As Integer = pFC.Fields.FindField("Shape_Length")
            Dim v As Double = 0
            Dim v0 As Double = 0
            Dim v1 As Double = 0
            Dim v2 As Double = 0
            ' A Shape_Length field at index 0 or one not found (index -1) skips GetStats. v0 then
            ' comes from GetMinLengthFC whenever it is not positive.
            If ipLength > 0 Then
                Dim pField As IField = pFC.Fields.Field(ipLength)
                nMax = GetStats(pFC, pField.Name,
                        v, v0, v1, v2)
            End If
            If v0 <= 0 Then
                v0 = GetMinLengthFC(pFC)
            End If
            ' The snap tolerance is squared so that it can be compared with squared distances
            ' without a square root. Example: v0 = 40 gives 2, then 4. End points 1.5 apart (d =
            ' 2.25) share a node; points 2.5 apart (d = 6.25) do not.
            v0 = v0 / 20
            v0 = v0 * v0
            Dim ipFromNode = pFC.Fields.FindField(FromNodeFld)
            Dim ipToNode = pFC.Fields.FindField(ToNodeFld)

            ' A non-recycling update cursor over every feature; each feature's node fields are
            ' written back through it.
            pFCursor = pFC.Update(Nothing, False)
            Dim pFeat As IFeature = pFCursor.NextFeature
            Do Until pFeat Is Nothing
                cnt += 1
                Try
                    ' ShapeCopy is cast to IPolyline. A feature that is not a polyline throws, is
                    ' logged, and is left without node values.
                    Dim pPline As IPolyline = CType(pFeat.ShapeCopy, IPolyline)
                    Dim pFromPoint = pPline.FromPoint
                    Dim pToPoint = pPline.ToPoint
                    Dim ipn_from As Integer = -1
                    Dim ipn_To As Integer = -1
                    Dim pt As Point
                    ' Both end points are looked up before either one is added. A closed line
                    ' whose ends are not yet nodes gets the from node for both ends.
                    If cnt > 1 Then
                        ' A linear search from the newest point to the oldest. The first point
                        ' within tolerance gives the node number, which is its index plus one. The
                        ' loop stops once both ends are found, so the cost grows with the number
                        ' of distinct nodes for every feature.
                        For i = ptList.Count - 1 To 0 Step -1
                            pt = ptList.Item(i)
                            If ipn_from < 0 Then
                                d = (pt.X - pFromPoint.X) * (pt.X - pFromPoint.X) + (pt.Y - pFromPoint.Y) * (pt.Y - pFromPoint.Y)
                                If d < v0 Then
                                    ipn_from = i + 1
                                End If
                            End If
                            If ipn_To < 0 Then
                                d = (pt.X - pToPoint.X) * (pt.X - pToPoint.X) + (pt.Y - pToPoint.Y) * (pt.Y - pToPoint.Y)
                                If d < v0 Then
                                    ipn_To = i + 1
                                End If
                            End If
                            If ipn_from > 0 AndAlso ipn_To > 0 Then Exit For
                        Next
                    End If
                    ' Unmatched end points are appended, so node numbers run 1, 2, 3 in order of
                    ' first appearance. The first feature always gets new nodes 1 and 2, unless it
                    ' is closed.
                    If ipn_from < 0 Then
                        ptList.Add(pFromPoint)
                        ipn_from = ptList.Count
                    End If
                    ' Example: a ring whose ends coincide within tolerance, with no existing node
                    ' at them, gets one new node N, written as both from and to node.
                    If ipn_To < 0 AndAlso (pToPoint.X - pFromPoint.X) * (pToPoint.X - pFromPoint.X) + (pToPoint.Y - pFromPoint.Y) * (pToPoint.Y - pFromPoint.Y) < v0 Then
                        ipn_To = ipn_from
                    End If
                    If ipn_To < 0 Then
                        ptList.Add(pToPoint)
                        ipn_To = ptList.Count
                    End If
                    pFeat.Value(ipFromNode) = ipn_from
                    pFeat.Value(ipToNode) = ipn_To
                    pFCursor.UpdateFeature(pFeat)
                Catch ex As Exception
                    ' An error on one feature is logged with its running count, and the loop moves
                    ' on to the next feature.
                    write2Log("SetFromToNode,-289 " & ex.ToString & ", " & cnt, False, t)
                End Try
                pFeat = pFCursor.NextFeature
                ' Every 100 features a progress message is posted and DoEvents runs, so the UI
                ' keeps repainting during long runs.
                If cnt Mod 100 = 0 Then
                    apProgMgr.SetMsg(d0.ToString & " Processing " & cnt & " of " & nMax)
                    Application.DoEvents()
                End If
            Loop
            j = ptList.Count
            apProgMgr.SetMsg("Start:" & d0.ToString & " Processing " & cnt & " nPoints=" & j & "End:" & DateTime.Now.ToString)

        Catch ex As Exception
            ' Errors outside the per-feature handler are logged only when the write2log debug bit
            ' is set.
            If (ProgDebugLevel And ApDebugOption.write2log) = ApDebugOption.write2log Then write2Log("SetFromToNode,_3049 " & ex.ToString, False, t)
        Finally
            ' The cursor is released in Finally, so its COM reference is freed even after a
            ' failure.
            If pFCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If (ProgDebugLevel And ApDebugOption.write2log) = ApDebugOption.write2log Then write2Log("Processing " & cnt & " recs. nPoints=" & j & ", ds=" & ApConfigBasic.GetDSMsg(t, -1, 10000000, "0.00", "s"))
            ' sMsg is replaced, not appended, with the feature count, the number of distinct
            ' nodes, the elapsed seconds and the start and end times.
            sMsg = " Processing " & cnt & " recs. " & vbCrLf & "nPoints=" & j & vbCrLf &
                   "ds=" & ApConfigBasic.GetDSMsg(t, -1, 10000000, "0.00", "s") & vbCrLf &
                  "Start:" & d0.ToString & " Processing " & cnt &
                  " nPoints=" & j & " End:" & DateTime.Now.ToString
        End Try
        Return n
    End Function

End Class
