' Gathers layers from an ArcMap map, opens geodatabase datasets by name, adds raster layers,
' dissolves feature layers into new feature classes, builds the parameter collection for finding
' application layers, and numbers line end points as from/to nodes. getLayersInMap walks the top
' level of the map and hands composite layers to the recursive getLayersInGroupLayer, and both
' fill one shared ArrayList. OpenTableByName goes through OpenDatasetByName, and
' AddRasterDatasetToMap goes through ExpandLayer. The long FindApLayers overload packs its
' arguments into a dCollection and delegates to the short one. SetFromToNode matches end points by
' squared distance against a list, SetFromToNodeDict matches them by formatted coordinate text in
' a dictionary, and both write node numbers in place through an update cursor.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.Display
Imports System.Text
Imports ESRI.ArcGIS.esriSystem.UID
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Partial Public Class ApConfig
    Inherits ESRI.PRIREFEN.ApFramework.ApConfigWork

    ''' -------------------------------------------------------------------------------------
    ''' <summary>
    ''' Get an array of all Layers in the pMap 
    ''' </summary>
    ''' <param name="pMap"></param>
    ''' <returns>arraylist of layers </returns>
    ''' --------------------------------------------------------------------------------------------
    Public Shared Function getLayersInMap(ByVal pMap As ESRI.ArcGIS.Carto.IMap, _
            Optional ByVal bGroupLayersOnly As Boolean = False, Optional ByVal bDatasetName As Boolean = False) As ArrayList
        ' Returns layers in map order, with each group or composite layer placed just before its
        ' members. With bGroupLayersOnly, only top-level group or composite layers are returned
        ' and none is recursed into. Layers whose Valid is False are skipped. An exception ends
        ' the walk, and the list collected so far is returned.
        Dim pLayer As ILayer
        Dim arReturn As New ArrayList
        Dim i As Integer
        Dim nCntLayers As Integer
        Try
            nCntLayers = pMap.LayerCount
            If nCntLayers > 0 Then
                For i = 0 To nCntLayers - 1
                    pLayer = pMap.Layer(i)
                    If pLayer.Valid Then
                        If TypeOf pLayer Is ESRI.ArcGIS.Carto.IGroupLayer Or TypeOf pLayer Is ESRI.ArcGIS.Carto.ICompositeLayer Then
                            ' keep groups in GroupsOnly mode
                            If bGroupLayersOnly Then
                                arReturn.Add(pLayer)
                            Else
                                arReturn.Add(pLayer)
                                ' The group goes in first and getLayersInGroupLayer then appends
                                ' its members to the same list, so members follow their group.
                                getLayersInGroupLayer(CType(pLayer, ESRI.ArcGIS.Carto.ICompositeLayer), arReturn)
                            End If
                        Else ' a dataLayer
                            ' Data layers are left out in GroupsOnly mode.
                            If Not bGroupLayersOnly Then arReturn.Add(pLayer)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' do not care about some erroneous layers, they are not valid any way 
        End Try
        Return arReturn

    End Function

    ''' <summary>
    ''' Appends the valid members of a composite layer to arReturn and returns how many it appended,
    ''' counting nested groups too. Only IGroupLayer members are recursed into, and a nested group
    ''' itself is not added, unlike in getLayersInMap. Any other member is added as one layer. An
    ''' invalid input adds nothing and returns 0, and an exception returns the count reached so far.
    ''' Example: members A, a subgroup holding C, then B add A, C, B and return 3.
    ''' </summary>
    Public Shared Function getLayersInGroupLayer(ByVal pLayerIn As ESRI.ArcGIS.Carto.ICompositeLayer, ByVal arReturn As ArrayList) As Integer
        Dim pGrLayer As ESRI.ArcGIS.Carto.ICompositeLayer
        Dim nLayers As Integer
        Dim j As Integer
        Dim pLayerDS As ESRI.ArcGIS.Carto.ILayer
        Dim p1DSLayers As Integer
        Try
            If CType(pLayerIn, ILayer).Valid Then
                pGrLayer = pLayerIn
                For j = 0 To pGrLayer.Count - 1
                    pLayerDS = pGrLayer.Layer(j)
                    If pLayerDS.Valid Then
                        If TypeOf pLayerDS Is ESRI.ArcGIS.Carto.IGroupLayer Then
                            p1DSLayers = p1DSLayers + getLayersInGroupLayer(CType(pLayerDS, ESRI.ArcGIS.Carto.ICompositeLayer), arReturn)
                        Else
                            arReturn.Add(pLayerDS)
                            p1DSLayers = p1DSLayers + 1
                        End If
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
        Return p1DSLayers
    End Function

    ''' <summary>
    ''' Open a Table by Name
    ''' </summary>
    ''' <param name="pWorkspace">Workspace</param>
    ''' <param name="sName">Name of the Table</param>
    ''' <returns>ITable</returns>
    ''' <remarks></remarks>
    Public Shared Function OpenTableByName(ByVal pWorkspace As IWorkspace, ByVal sName As String) As ITable

        ' Returns Nothing when no dataset of any type has the name, or when the found dataset
        ' cannot be cast to ITable, because the cast failure is caught.
        Dim pTable As ITable = Nothing
        Try
            pTable = CType(OpenDatasetByName(pWorkspace, sName, esriDatasetType.esriDTAny), ITable)
        Catch ex As Exception
        End Try
        Return pTable
    End Function

    ''' <summary>
    ''' Open Table/FeatureClass by name
    ''' </summary>
    ''' <param name="pWorkspace">Workspace</param>
    ''' <param name="sName">Name </param>
    ''' <returns>ITable</returns>
    ''' <remarks></remarks>
    Public Shared Function OpenDatasetByName(ByVal pWorkspace As IWorkspace, ByVal sName As String, _
               Optional ByVal DataType As esriDatasetType = esriDatasetType.esriDTAny) As ESRI.ArcGIS.Geodatabase.IDataset
        ' Names are compared lower-cased and trimmed, so " Roads " finds "ROADS". Only the
        ' datasets the workspace enumerates for DataType are searched, and the first match wins.
        ' If none matches, the loop ends on Nothing, which is returned.
        sName = sName.ToLower.Trim
        Dim pDatasets As IEnumDataset = pWorkspace.Datasets(DataType)
        Dim pDs As IDataset = pDatasets.Next
        While Not pDs Is Nothing AndAlso pDs.Name.ToLower.Trim <> sName
            pDs = pDatasets.Next
        End While
        Return pDs
    End Function


    ''' <summary>
    ''' Add a raster dataset to the map as a new raster layer
    ''' </summary>
    ''' <param name="app"></param>
    ''' <param name="rasterDataset"></param>
    ''' <param name="name"></param>
    ''' <param name="visible"></param>
    ''' <param name="expand"></param>
    ''' <returns>RasterLayer</returns>
    ''' <remarks></remarks>
    Public Shared Function AddRasterDatasetToMap(ByVal app As ESRI.ArcGIS.Framework.IApplication, _
            ByVal rasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset, _
            ByVal name As String, ByVal visible As Boolean, ByVal expand As Boolean) As ESRI.ArcGIS.Carto.IRasterLayer

        Dim ipRasterLayer As IRasterLayer = Nothing


        ' The layer is built from the dataset, shown or hidden, named and expanded or collapsed
        ' before it goes to pApUtilsGen.AddLayer. A failure at any step, including AddLayer,
        ' returns Nothing even if the layer was partly set up.
        Try
            ipRasterLayer = New RasterLayer()
            ipRasterLayer.CreateFromDataset(rasterDataset)

            ipRasterLayer.Visible = visible
            ipRasterLayer.Name = name

            ExpandLayer(ipRasterLayer, expand)
            pApUtilsGen.AddLayer(app, ipRasterLayer)
        Catch ex As Exception
            ipRasterLayer = Nothing
        End Try
        Return ipRasterLayer
    End Function

    ''' <summary>
    ''' Sets Visible on the layer's first legend group, which the table of contents shows as an
    ''' expanded (True) or collapsed (False) legend. The layer must implement ILegendInfo.
    ''' </summary>
    Public Shared Sub ExpandLayer(ByVal layer As ILayer, ByVal isExpand As Boolean)
        CType(layer, ILegendInfo).LegendGroup(0).Visible = isExpand
    End Sub


    ''' <summary>
    ''' Dissolve based on selected Field as Class value 
    ''' </summary>
    ''' <param name="pLayer">FeatureLayer</param>
    ''' <param name="pWS">ouput Workspace</param>
    ''' <param name="dissolveField">field to dissolve by</param>
    ''' <param name="SummaryFields">minimum list of Summary Fields  (";")</param>
    ''' <param name="sOutputName">ouput name </param>
    ''' <returns>new FeatureLayer of the dissolved features, or Nothing</returns>
    ''' <remarks></remarks>
    Public Shared Function DissolveFeatures(ByVal pLayer As IFeatureLayer, ByVal pWS As IWorkspace, ByVal dissolveField As String, _
            ByVal SummaryFields As String, ByVal sOutputName As String) As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pV As ESRI.ArcGIS.Geodatabase.ITable
        Dim pInFL As IFeatureClass
        Dim pOutputFL As ESRI.ArcGIS.Carto.IFeatureLayer = Nothing
        ' The feature layer itself is the input ITable, and the output is described by a
        ' FeatureClassName with the input's shape field name and shape type. Returns Nothing if
        ' the dissolve yields no class or if any step throws, because the catch neither logs nor
        ' rethrows.
        Try
            pV = CType(pLayer, ESRI.ArcGIS.Geodatabase.ITable)
            pInFL = pLayer.FeatureClass()
            ' setup output 
            If Not pV Is Nothing Then
                Dim pNewFCName As IFeatureClassName = New FeatureClassName
                pNewFCName.FeatureType = esriFeatureType.esriFTSimple
                pNewFCName.ShapeFieldName = pInFL.ShapeFieldName
                pNewFCName.ShapeType = pInFL.ShapeType
                Dim pWSName As IWorkspaceName = New WorkspaceName
                ' The output factory follows the input workspace type. A local database whose path
                ' ends in ".gdb" in any case, such as "Out.GDB", gets the file geodatabase
                ' factory, and any other local database gets the Access one. A file system
                ' workspace gets the shapefile factory and a remote database the SDE one. The
                ' output path is that of pWS.
                If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriLocalDatabaseWorkspace Then
                    pWSName.WorkspaceFactoryProgID = If(LCase(pWS.PathName).EndsWith(".gdb"), "esriDataSourcesGDB.FileGDBWorkspaceFactory", "esriCore.AccessWorkspaceFactory")
                End If
                If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriFileSystemWorkspace Then
                    pWSName.WorkspaceFactoryProgID = "esriCore.ShapefileWorkspaceFactory"
                End If
                If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                    pWSName.WorkspaceFactoryProgID = "esriCore.SdeWorkspaceFactory"
                End If
                pWSName.PathName = pWS.PathName
                Dim pDSName As IDatasetName = pNewFCName
                pDSName.Name = sOutputName
                pDSName.WorkspaceName = pWSName
                'execute the dissolve
                Dim pBasicGP As IBasicGeoprocessor = New BasicGeoprocessor
                ' False makes the dissolve use all rows instead of only the selected set. Rows are
                ' grouped by dissolveField, with SummaryFields naming the statistics to carry
                ' over.
                Dim pNewFC As IFeatureClass = pBasicGP.Dissolve(pV, False, dissolveField, SummaryFields, pDSName)

                If pNewFC Is Nothing Then
                    ApConfigBasic.write2Log("DissolveFeatures IFeatureClass QI Failed,-3834 ")
                    Return Nothing
                End If
                ' create a layer from this FC 
                pOutputFL = New FeatureLayer
                pOutputFL.FeatureClass = pNewFC
                pOutputFL.Name = pNewFC.AliasName
            End If
        Catch ex As Exception
        End Try
        Return pOutputFL
    End Function

    ''' <summary>
    ''' Normalizes the layout and verify options, stores each under a key read from the program's
    ''' resource strings, and passes the collection to the other overload, returning its code. If
    ''' building the collection throws, returns 5 and sets sMsg to the tagged exception message.
    ''' </summary>
    Public Shared Function FindApLayers(ByRef cApLayers As ApFramework.ApLayers, ByVal ConfigNodeName As String, _
            ByRef sMsg As String, _
            ByVal sTitle As String, ByVal sHelpFileName As String, ByVal sHelpTopic As String, _
            Optional ByVal iVerify As Integer = 1, _
            Optional ByVal iUseCustForm As Integer = 0, _
            Optional ByVal nCols As Integer = 1, Optional ByVal iGap As Integer = 5, _
            Optional ByVal iMinInputWidth As Integer = 100, _
            Optional ByVal iMinLabelWidth As Integer = 110, _
            Optional ByVal dChar2Width As Double = 0.8, _
            Optional ByVal iUseDescName As Integer = 1, _
            Optional ByVal oApForm As ApFramework.ApForm = Nothing, _
            Optional ByVal iVerifyWhenNull As Integer = 1) As Integer

        Dim iRes As Integer = 0
        Try
            Dim dParams As New ApFramework.dCollection

            ' The custom form and the caller's iUseDescName are stored only when iUseCustForm is
            ' positive and a form was given. Otherwise no form is stored and the description-name
            ' flag is 1.
            If iUseCustForm > 0 AndAlso Not oApForm Is Nothing Then
                dParams.Add(oApForm, K_UserForm)
                dParams.Add(iUseDescName, pApProgMgr.GetResString(ApKeyConstants.kUseDescName))
            Else : dParams.Add(1, pApProgMgr.GetResString(ApKeyConstants.kUseDescName))
            End If
            ' Out-of-range values fall back to fixed values: nCols 7 becomes 1, iGap 25 becomes 5,
            ' label width 0 becomes 110, and input width 250 becomes 120 rather than the parameter
            ' default of 100. dChar2Width 3 becomes 0.8, and a negative iVerify becomes 0.
            If nCols < 0 Or nCols > 4 Then nCols = 1
            If iGap < 0 Or iGap > 20 Then iGap = 5

            If iMinLabelWidth <= 0 Or iMinLabelWidth > 200 Then iMinLabelWidth = 110
            If iMinInputWidth <= 0 Or iMinInputWidth > 200 Then iMinInputWidth = 120
            If dChar2Width < 0 Or dChar2Width > 2 Then dChar2Width = 0.8

            If iVerify < 0 Then iVerify = 0

            sHelpTopic = ApConfigBasic.ConstructHelpTopic(sHelpTopic)

            dParams.Add(sTitle, pApProgMgr.GetResString(ApKeyConstants.kTitle))
            dParams.Add(sHelpFileName, pApProgMgr.GetResString(ApKeyConstants.kHelpFileName))
            dParams.Add(sHelpTopic, pApProgMgr.GetResString(ApKeyConstants.kHelpTopic))
            dParams.Add(iVerify, pApProgMgr.GetResString(ApKeyConstants.kVerify))
            ' The map name is read from pApProgMgr.pMap, so that map must be set before this call.
            dParams.Add(pApProgMgr.pMap.Name, pApProgMgr.GetResString(ApKeyConstants.KMapName))
            dParams.Add(ConfigNodeName, pApProgMgr.GetResString(ApKeyConstants.kCfgNodeName))
            dParams.Add(nCols, pApProgMgr.GetResString(ApKeyConstants.kFormCols))
            dParams.Add(iGap, pApProgMgr.GetResString(ApKeyConstants.kFormgap))
            dParams.Add(iMinLabelWidth, pApProgMgr.GetResString(ApKeyConstants.kFormMinLblWidth))
            dParams.Add(iMinInputWidth, pApProgMgr.GetResString(ApKeyConstants.kFormMinInputwidth))
            dParams.Add(dChar2Width, pApProgMgr.GetResString(ApKeyConstants.kFormChar2Width))
            dParams.Add(iVerifyWhenNull, K_VerifyWhenNull)

            iRes = FindApLayers(cApLayers, dParams, sMsg)
        Catch ex As Exception
            sMsg = "FindApLayers,-2898" & ex.Message
            iRes = 5
        End Try
        Return iRes
    End Function

    ''' <summary>
    ''' Asks pApProgMgr.GetApLayersByCollection for layers and reads the layers from index 0 of the
    ''' reply and an ApError from index 1. Returns 0 when layers came back, having stored them in
    ''' cApLayers. Returns 1 when none came back and the error message is "20000", and 2 when there
    ''' is neither layers nor error. Any other error is rethrown and caught, returning 5. cApLayers
    ''' is Nothing on codes 1 and 2.
    ''' </summary>
    Public Shared Function FindApLayers(ByRef cApLayers As ApFramework.ApLayers, ByVal dParams As ApFramework.dCollection, ByRef sMsg As String) As Integer
        Dim iRes As Integer
        Dim pAPLayers As ApFramework.dCollection
        Dim pApError As ApFramework.ApError

        Try
            pAPLayers = pApProgMgr.GetApLayersByCollection(cApLayers, dParams)

            cApLayers = pAPLayers.GetValue(0)
            If cApLayers Is Nothing Then
                pApError = pAPLayers.GetValue(1)
                If Not pApError Is Nothing Then
                    If pApError.Message = CStr(20000) Then
                        Return 1
                    Else
                        Throw pApError
                    End If
                Else
                    Return 2
                End If
            End If
            Return iRes
        Catch ex As Exception
            ' On an exception sMsg gets the message and the function returns 5, as the other
            ' overload does on its own failure.
            sMsg = ex.Message
            Return 5
        End Try
    End Function

    ''' <summary>
    ''' verify / set From Node To Node attributes for FC with lLength attribute
    ''' </summary>
    ''' <param name="pFC">FC to verify</param>
    ''' <returns>number of changes made</returns>
    ''' <remarks></remarks>
    Public Shared Function SetFromToNode(ByVal pFC As IFeatureClass, _
             Optional ByVal FromNodeFld As String = "FROM_NODE", _
             Optional ByVal ToNodeFld As String = "TO_NODE", _
             Optional ByRef sMsg As String = "") As Long
        ' Numbers the end points of each line feature so that points closer than a tolerance share
        ' a node, and writes 1-based node ids into the from and to fields. The tolerance is a
        ' twentieth of a minimum line length, kept squared so no square roots are needed. Returns
        ' the number of features visited, counted before each update is tried, so failed and
        ' logged features are included. Each lookup scans all nodes found so far.
        Dim dMin As Double = 0
        Dim dTime0 As Int64 = Date.Now.Ticks
        Dim nCntChanges As Integer = 0
        Dim pField As IField
        Dim iField As Integer
        Dim iFromN As Integer
        Dim iToN As Integer
        Dim dXMean As Double
        Dim dXSD As Double
        Dim dYSD As Double
        Dim nNodes As Integer
        Dim i As Integer
        Dim pFromNPoint As IPoint
        Dim pToNPoint As IPoint
        Dim pNPoint As IPoint
        Dim iNodeF As Integer
        Dim iNodeT As Integer
        ' Static locals are shared by every call of this Shared method. Finally releases and
        ' clears the cursor at the end of each run.
        Static pFCursor As IFeatureCursor = Nothing
        Static pUpFeature As IFeature
        Dim iSteps As Integer
        Dim startTime As Date = Date.Now
        Dim nBatchRecs As Integer = 10000

        Try
            ' One point per node, and the point at index i has node id i + 1.
            Dim l_NodePoints As New List(Of Global.ESRI.ArcGIS.Geometry.Point)(nBatchRecs)
            ' determine if Field exists 
            iField = pFC.Fields.FindField("Shape_Length")
            ' FindField gives -1 when the field is missing, and statistics are gathered only when
            ' Shape_Length sits above index 0. GetStats' return value becomes the total shown in
            ' progress messages. If dMin is still 0 or less afterwards, GetMinLengthFC supplies
            ' it.
            If iField > 0 Then
                pField = pFC.Fields.Field(iField)
                nBatchRecs = GetStats(pFC, pField.Name, dXMean, dMin, dXSD, dYSD)
            End If
            If dMin <= 0 Then
                dMin = GetMinLengthFC(pFC)
            End If
            ' Example: a shortest line of 10 units gives 10 / 20 = 0.5, squared to 0.25, so an end
            ' point within 0.5 units of a stored node joins that node.
            dMin = dMin / 20   ' 1/20 is OK 
            dMin = dMin * dMin
            '
            iFromN = pFC.Fields.FindField(FromNodeFld)
            iToN = pFC.Fields.FindField(ToNodeFld)
            ' process all features
            pFCursor = pFC.Update(Nothing, False)
            pUpFeature = pFCursor.NextFeature()
            While Not pUpFeature Is Nothing
                nCntChanges = nCntChanges + 1
                Try
                    ' ShapeCopy detaches the end points from the feature's live shape. A shape
                    ' that is not a polyline throws into the inner catch, which logs the error and
                    ' leaves that feature's fields unwritten.
                    Dim polyline As IPolyline = pUpFeature.ShapeCopy
                    pFromNPoint = polyline.FromPoint
                    pToNPoint = polyline.ToPoint
                    iNodeF = -1
                    iNodeT = -1
                    ' The first feature's endpoints are added without a search. A closed first
                    ' line gets one node number for both ends.
                    If nCntChanges > 1 Then ' the first entry guaranteed to be unique
                        nNodes = l_NodePoints.Count - 1
                        i = nNodes
                        ' Scans from the newest node back to the oldest and keeps the first hit
                        ' for each end, so among several nodes within tolerance the most recently
                        ' added wins.
                        While i >= 0
                            pNPoint = l_NodePoints.Item(i)
                            If iNodeF < 0 AndAlso ((pNPoint.X - pFromNPoint.X) * (pNPoint.X - pFromNPoint.X) + (pNPoint.Y - pFromNPoint.Y) * (pNPoint.Y - pFromNPoint.Y)) < dMin Then
                                iNodeF = i + 1
                            End If
                            If iNodeT < 0 AndAlso ((pNPoint.X - pToNPoint.X) * (pNPoint.X - pToNPoint.X) + (pNPoint.Y - pToNPoint.Y) * (pNPoint.Y - pToNPoint.Y)) < dMin Then
                                iNodeT = i + 1
                            End If
                            If iNodeF > 0 AndAlso iNodeT > 0 Then Exit While
                            i -= 1
                        End While
                    End If
                    ' A new from-node is added before the to-node is handled, and the search
                    ' is not repeated. An unmatched closed line takes the from-node for both
                    ' ends.
                    If iNodeF < 0 Then
                        l_NodePoints.Add(pFromNPoint)
                        iNodeF = l_NodePoints.Count
                    End If
                    ' Runs only when the to-point matched no earlier node. With dMin at 0.25, a
                    ' to-point 0.3 units from the from-point gives 0.09 and reuses the from-node.
                    If iNodeT < 0 AndAlso ((pToNPoint.X - pFromNPoint.X) * (pToNPoint.X - pFromNPoint.X) + (pToNPoint.Y - pFromNPoint.Y) * (pToNPoint.Y - pFromNPoint.Y)) < dMin Then
                        iNodeT = iNodeF
                    End If
                    If iNodeT < 0 Then
                        l_NodePoints.Add(pToNPoint)
                        iNodeT = l_NodePoints.Count
                    End If
                    pUpFeature.Value(iFromN) = iNodeF
                    pUpFeature.Value(iToN) = iNodeT
                    pFCursor.UpdateFeature(pUpFeature)
                Catch ex1 As Exception
                    ApConfigBasic.write2Log("SetFromToNode,-289 " & ex1.ToString & ", " & nCntChanges, False, dTime0)
                End Try
                pUpFeature = pFCursor.NextFeature()
                iSteps = iSteps + 1
                If iSteps Mod 100 = 0 Then
                    apProgMgr.SetMsg(startTime.ToString & " Processing " & iSteps & " of " & nBatchRecs)
                    System.Windows.Forms.Application.DoEvents()
                End If

            End While
            nNodes = l_NodePoints.Count
            apProgMgr.SetMsg("Start:" & startTime.ToString & " Processing " & iSteps & " nPoints=" & nNodes & "End:" & Date.Now.ToString)

        Catch ex As Exception
            ' And 1 tests the lowest bit of ProgDebugLevel, so the outer failure is logged only
            ' when that bit is set. The count reached is still returned.
            If ApConfigBasic.ProgDebugLevel And 1 Then ApConfigBasic.write2Log("SetFromToNode,_3049 " & ex.ToString, False, dTime0)
        Finally
            If Not pFCursor Is Nothing Then
                ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If ApConfigBasic.ProgDebugLevel And 1 Then ApConfigBasic.write2Log("Processing " & nCntChanges & " recs. nPoints=" & nNodes & ", ds=" & ApConfigBasic.GetDSMsg(dTime0, -1, 10000000, "0.00", "s"))
            sMsg = " Processing " & nCntChanges & " recs. " & vbCrLf & "nPoints=" & nNodes & vbCrLf & "ds=" & ApConfigBasic.GetDSMsg(dTime0, -1, 10000000, "0.00", "s") & vbCrLf & "Start:" & startTime.ToString & " Processing " & iSteps & " nPoints=" & nNodes & " End:" & Date.Now.ToString
        End Try
        Return nCntChanges
    End Function 'SetFromToNode

    ''' <summary>
    ''' Numbers nodes as SetFromToNode does, but two end points share a node only when their
    ''' coordinates format to the same text with sPrecisionFormat, which gives dictionary lookups
    ''' instead of a scan. Example: with "0.000000", X values 100.0000004 and 99.9999998 both give
    ''' "100.000000" and match, while 0.0000004 and 0.0000006 give "0.000000" and "0.000001" and do
    ''' not. The return value counts visited features.
    ''' </summary>
    Public Shared Function SetFromToNodeDict(ByVal pFC As IFeatureClass, _
             Optional ByVal FromNodeFld As String = "FROM_NODE", _
             Optional ByVal ToNodeFld As String = "TO_NODE", _
             Optional ByRef sMsg As String = "", _
             Optional ByVal sPrecisionFormat As String = "0.000000") As Long
        Dim dTime0 As Int64 = Date.Now.Ticks
        Dim nCntChanges As Integer = 0
        Dim nBatchRecs As Integer = 100
        Dim iFromN As Integer
        Dim iToN As Integer
        Dim nNodes As Integer
        Dim pFromNPoint As IPoint = Nothing
        Dim pToNPoint As IPoint = Nothing
        Dim iNodeF As Integer
        Dim iNodeT As Integer

        Static pFCursor As IFeatureCursor = Nothing
        Static pUpFeature As IFeature
        Static pPLine As IPolyline = Nothing
        Dim iSteps As Integer
        Dim startTime As Date = Date.Now
        Dim nFeat2Process As Integer = 10000
        Dim dTimeN0 As Long = Date.Now.Ticks
        Dim strbld1 As New StringBuilder

        Dim sFromNXY As String = ""
        Dim sToNXY As String = ""
        Dim pNodePointsDict As System.Collections.Generic.Dictionary(Of String, Integer) = Nothing
        Try
            pNodePointsDict = New System.Collections.Generic.Dictionary(Of String, Integer)(nBatchRecs)
            iFromN = pFC.Fields.FindField(FromNodeFld)
            iToN = pFC.Fields.FindField(ToNodeFld)
            ' process all features
            nFeat2Process = pFC.FeatureCount(Nothing)
            pFCursor = pFC.Update(Nothing, False)
            pUpFeature = pFCursor.NextFeature()
            While Not pUpFeature Is Nothing
                nCntChanges = nCntChanges + 1
                Try
                    Try
                        ' The polyline and its two points are released in the Finally after each
                        ' feature.
                        pPLine = pUpFeature.Shape
                        pFromNPoint = pPLine.FromPoint
                        pToNPoint = pPLine.ToPoint
                        sFromNXY = Format(pFromNPoint.X, sPrecisionFormat) & "," & Format(pFromNPoint.Y, sPrecisionFormat)
                        sToNXY = Format(pToNPoint.X, sPrecisionFormat) & "," & Format(pToNPoint.Y, sPrecisionFormat)
                        ' Each end is looked up, and a missing key is added with Count + 1, so ids
                        ' run 1, 2, 3 in order of first appearance. Example: lines A-B then B-C
                        ' give A=1 and B=2, then B is found as 2 and C=3.
                        If sToNXY <> sFromNXY Then
                            iNodeF = -1
                            iNodeT = -1
                            If nCntChanges > 1 Then ' the first entry guaranteed to be unique
                                If pNodePointsDict.ContainsKey(sFromNXY) Then
                                    iNodeF = pNodePointsDict(sFromNXY)
                                End If
                                If pNodePointsDict.ContainsKey(sToNXY) Then
                                    iNodeT = pNodePointsDict(sToNXY)
                                End If
                                If iNodeF < 0 Then
                                    iNodeF = pNodePointsDict.Count + 1
                                    pNodePointsDict.Add(sFromNXY, iNodeF)
                                End If
                                If iNodeT < 0 Then
                                    iNodeT = pNodePointsDict.Count + 1
                                    pNodePointsDict.Add(sToNXY, iNodeT)
                                End If
                            Else ' 1st point 
                                ' The dictionary is empty here, so adding both keys directly gives
                                ' the same ids the lookup path would.
                                iNodeF = pNodePointsDict.Count + 1
                                pNodePointsDict.Add(sFromNXY, iNodeF)
                                iNodeT = pNodePointsDict.Count + 1
                                pNodePointsDict.Add(sToNXY, iNodeT)
                            End If
                            pUpFeature.Value(iFromN) = iNodeF
                            pUpFeature.Value(iToN) = iNodeT
                            pFCursor.UpdateFeature(pUpFeature)
                        Else
                            ' Equal keys mean the line starts and ends on one node, so one id is
                            ' found or added and written to both fields.
                            iNodeF = -1
                            If pNodePointsDict.ContainsKey(sFromNXY) Then
                                iNodeF = pNodePointsDict(sFromNXY)
                            End If
                            If iNodeF < 0 Then
                                iNodeF = pNodePointsDict.Count + 1
                                pNodePointsDict.Add(sFromNXY, iNodeF)
                            End If
                            iNodeT = iNodeF
                            pUpFeature.Value(iFromN) = iNodeF
                            pUpFeature.Value(iToN) = iNodeT
                            pFCursor.UpdateFeature(pUpFeature)
                        End If
                    Catch ex1 As Exception
                        ' One failing feature is logged with its OID and both keys, and the loop
                        ' goes on.
                        ApConfigBasic.write2Log("SetFromToNodeDict,-289 " & pUpFeature.OID & "|" & sFromNXY & "|" & sToNXY & "; " & nCntChanges, False, dTime0)
                    End Try
                Finally
                    If Not pFromNPoint Is Nothing Then
                        ReleaseComObject(pFromNPoint)
                        pFromNPoint = Nothing
                    End If
                    If Not pToNPoint Is Nothing Then
                        ReleaseComObject(pToNPoint)
                        pToNPoint = Nothing
                    End If
                    If Not pPLine Is Nothing Then
                        ReleaseComObject(pPLine)
                        pPLine = Nothing
                    End If
                End Try
                ' Above 2893244 nodes, each feature appends the count and OID to a buffer. When
                ' the count is exactly 2893249, the buffer is shown in a Yes/No box, and No stops
                ' the loop with the remaining features unvisited.
                If (pNodePointsDict.Count > 2893244) Then
                    strbld1.Append(pNodePointsDict.Count & ": " & pUpFeature.OID)
                    If pNodePointsDict.Count = 2893249 Then
                        i = MsgBox(strbld1.ToString, vbYesNo)
                        If i = MsgBoxResult.No Then
                            Exit While
                        End If
                    End If
                End If
                pUpFeature = pFCursor.NextFeature()
                iSteps = iSteps + 1
                If iSteps Mod 100 = 0 Then
                    ' dTimeN0 is reset after each report, so the timing shown covers only the last
                    ' 100 features.
                    apProgMgr.SetMsg(startTime.ToString & " Processing " & iSteps & " of " & nFeat2Process & " NodesAdded=" & pNodePointsDict.Count & " " & ApConfigBasic.GetDSMsg(dTimeN0, -1, 10000000, "0.00", "s"))
                    System.Windows.Forms.Application.DoEvents()
                    dTimeN0 = Date.Now.Ticks
                End If

            End While
            nNodes = pNodePointsDict.Count
            apProgMgr.SetMsg("Start:" & startTime.ToString & " Processing " & iSteps & " nPoints=" & nNodes & "End:" & Date.Now.ToString)
        Catch ex As Exception
            If ApConfigBasic.ProgDebugLevel And 1 Then ApConfigBasic.write2Log("SetFromToNode,_3049 " & ex.ToString, False, dTime0)
        Finally
            If Not pFCursor Is Nothing Then
                ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If ApConfigBasic.ProgDebugLevel And 1 Then ApConfigBasic.write2Log("Processing " & nCntChanges & " recs. nPoints=" & nNodes & ", ds=" & ApConfigBasic.GetDSMsg(dTime0, -1, 10000000, "0.00", "s"))
            ' The dictionary is dropped in Finally, so every call numbers nodes from 1 again.
            If Not pNodePointsDict Is Nothing Then
                pNodePointsDict.Clear()
                pNodePointsDict = Nothing
            End If
            sMsg = " Processing " & nCntChanges & " recs. " & vbCrLf & "nPoints=" & nNodes & vbCrLf & "ds=" & ApConfigBasic.GetDSMsg(dTime0, -1, 10000000, "0.00", "s") & vbCrLf & "Start:" & startTime.ToString & " Processing " & iSteps & " nPoints=" & nNodes & " End:" & Date.Now.ToString
        End Try
        Return nCntChanges
    End Function 'SetFromToNodeDict

End Class
