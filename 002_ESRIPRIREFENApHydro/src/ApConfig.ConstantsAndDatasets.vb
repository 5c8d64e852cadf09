' Shared helpers for the configuration class: loading resource-string constants, finding datasets
' in a geodatabase workspace by name, finding the line feature nearest a point, opening SDE
' workspaces, closing versioned edit sessions with retries, and binding configured layer entries
' to map or workspace layers. The dataset lookups work together: GetpDataset scans the top level
' of a workspace, then hands each feature dataset to GetpDatasetInFDS, which recurses into nested
' feature datasets. StopEditing loops over TryToStopEditing and ReconcileWithSelf until the
' session closes or its retry budget runs out. GetPLayers repeats the map search of
' GetpLayersViaFramework and then, given a workspace, opens data for entries still without a
' layer.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Partial Public Class ApConfig : Inherits ApConfigWork
    ''' <summary>
    ''' Fills the shared K_ fields from the program manager's string resources by numeric id, so
    ''' names such as node tags and field attributes come from resources rather than literals.
    ''' </summary>
    Private Shared Sub iniConstants()
        Dim t1 = DateTime.Now.Ticks
        ' With Resume Next, a failing lookup leaves that field unchanged and execution moves on to
        ' the next assignment, so one bad id does not stop the rest from loading.
        On Error Resume Next
        K_Title = ApConfigWork.apProgMgr.GetResString(101)
        K_HelpTopic = ApConfigWork.apProgMgr.GetResString(102)
        K_MapName = ApConfigWork.apProgMgr.GetResString(103)
        K_DefaultLocation = ApConfigWork.apProgMgr.GetResString(104)
        K_Verify = ApConfigWork.apProgMgr.GetResString(105)
        K_VectorLocation = ApConfigWork.apProgMgr.GetResString(106)
        K_RasterLocation = ApConfigWork.apProgMgr.GetResString(107)
        K_SchemaDatabaseLocation = ApConfigWork.apProgMgr.GetResString(136)
        K_DllPath = ApConfigWork.apProgMgr.GetResString(137)
        
        K_RootNodeName = ApConfigWork.apProgMgr.GetResString(108)
        K_TemplateView = ApConfigWork.apProgMgr.GetResString(109)
        K_ProgParams = ApConfigWork.apProgMgr.GetResString(110)
        K_MapViews = ApConfigWork.apProgMgr.GetResString(111)
        K_LayersNode = ApConfigWork.apProgMgr.GetResString(112)
        K_LayerNode = ApConfigWork.apProgMgr.GetResString(113)
        K_Fields = ApConfigWork.apProgMgr.GetResString(114)
        K_Field = ApConfigWork.apProgMgr.GetResString(115)

        K_TargetLocation = ApConfigWork.apProgMgr.GetResString(116)
        K_TargetDataset = ApConfigWork.apProgMgr.GetResString(117)

        K_TagName = ApConfigWork.apProgMgr.GetResString(118)
        K_Name = ApConfigWork.apProgMgr.GetResString(119)
        K_Alias = ApConfigWork.apProgMgr.GetResString(120)
        K_Desc = ApConfigWork.apProgMgr.GetResString(121)
        K_LayerType = ApConfigWork.apProgMgr.GetResString(122)
        K_FeatureType = ApConfigWork.apProgMgr.GetResString(123)
        K_ShapeType = ApConfigWork.apProgMgr.GetResString(124)
        K_CanCreate = ApConfigWork.apProgMgr.GetResString(125)
        K_Type = ApConfigWork.apProgMgr.GetResString(126)
        K_FieldWidth = ApConfigWork.apProgMgr.GetResString(127)
        K_Decimals = ApConfigWork.apProgMgr.GetResString(128)
        K_AllowNull = ApConfigWork.apProgMgr.GetResString(129)
        K_Null = ApConfigWork.apProgMgr.GetResString(130)
        K_DomainName = ApConfigWork.apProgMgr.GetResString(138)
        K_SubtypeName = ApConfigWork.apProgMgr.GetResString(139)

        K_ConfigNodeName = ApConfigWork.apProgMgr.GetResString(131)
        K_DefaultNodeName = ApConfigWork.apProgMgr.GetResString(132)

        K_ApFunctions = ApConfigWork.apProgMgr.GetResString(133)
        K_ApFunction = ApConfigWork.apProgMgr.GetResString(134)
        K_HelpFileName = ApConfigWork.apProgMgr.GetResString(135)

        K_HasZ = ApConfigWork.apProgMgr.GetResString(140)
        K_HasM = ApConfigWork.apProgMgr.GetResString(141)

        K_Value = ApConfigWork.apProgMgr.GetResString(144)

        K_UserForm = ApConfigWork.apProgMgr.GetResString(145)
        K_UserFormdParams = ApConfigWork.apProgMgr.GetResString(146)
        K_AdditionalParams = ApConfigWork.apProgMgr.GetResString(149)
        K_Required = ApConfigWork.apProgMgr.GetResString(150)
        K_ForInput = ApConfigWork.apProgMgr.GetResString(151)
    End Sub
    ''' <summary>
    ''' Returns the first dataset whose trimmed name equals strDatasetName ignoring case, or whose
    ''' name ends with it; for example, a qualified name like OWNER.RIVERS matches the request
    ''' "Rivers". Only when the top level has no match does it search inside feature datasets.
    ''' Exceptions are swallowed and whatever was found so far, usually Nothing, is returned.
    ''' </summary>
    Public Shared Function GetpDataset(ByVal pWorkspace As IWorkspace, _
                                        ByVal strDatasetName As String, _
                                        Optional ByVal intDataType As esriDatasetType = esriDatasetType.esriDTAny) As IDataset
        Dim pDataset As IDataset
        GetpDataset = Nothing
        Try
            Dim pEnumDataset As ESRI.ArcGIS.Geodatabase.IEnumDataset
            pEnumDataset = pWorkspace.Datasets(intDataType)
            Dim strName As String
            strName = UCase(strDatasetName)
            pDataset = pEnumDataset.Next
            Do Until pDataset Is Nothing
                ' The suffix test lets an unqualified name match a fully qualified geodatabase
                ' name; the first dataset that passes either test wins, so enumeration order
                ' decides between several candidates.
                If UCase(Trim(pDataset.Name)) = strName Or _
                    UCase(strDatasetName) = UCase(Right(pDataset.Name, Len(strDatasetName))) Then
                    GetpDataset = pDataset
                    Exit Do
                End If
                pDataset = pEnumDataset.Next
            Loop
            If GetpDataset Is Nothing Then
                ' Reset rewinds the same enumerator so the second pass can look into feature
                ' datasets without asking the workspace again.
                pEnumDataset.Reset()
                pDataset = pEnumDataset.Next
                Dim pDS2 As IDataset
                Do Until pDataset Is Nothing
                    If pDataset.Type = esriDatasetType.esriDTFeatureDataset Then
                        ' pDataset is passed where an IFeatureDataset is expected; the Type check
                        ' just above ensures only feature datasets reach this call.
                        pDS2 = GetpDatasetInFDS(pDataset, strName)
                        If Not pDS2 Is Nothing Then
                            GetpDataset = pDS2
                            Exit Do
                        End If
                    End If
                    pDataset = pEnumDataset.Next
                Loop
            End If
        Catch ex As Exception
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Depth-first search of a feature dataset's subsets using the same exact-or-suffix rule as
    ''' GetpDataset; any nested feature dataset is searched fully before the loop moves to the next
    ''' sibling. Errors are logged and give Nothing.
    ''' </summary>
    Public Shared Function GetpDatasetInFDS(ByVal pFeatureDataset As ESRI.ArcGIS.Geodatabase.IFeatureDataset, ByVal sName As String) As IDataset
        Dim t1 = DateTime.Now.Ticks
        Dim aDataset As ESRI.ArcGIS.Geodatabase.IDataset
        GetpDatasetInFDS = Nothing
        Try
            Dim pEnumDs As IEnumDataset
            pEnumDs = pFeatureDataset.Subsets
            aDataset = pEnumDs.Next
            Dim strName As String
            strName = UCase(sName)
            While Not (aDataset Is Nothing)
                If UCase(Trim(aDataset.Name)) = strName Or _
                    UCase(sName) = UCase(Right(aDataset.Name, Len(sName))) Then
                    GetpDatasetInFDS = aDataset
                    Exit Function
                Else
                    If aDataset.Type = esriDatasetType.esriDTFeatureDataset Then
                        ' A match found deeper ends the whole search at once; a Nothing result
                        ' lets the loop continue with the next subset.
                        GetpDatasetInFDS = GetpDatasetInFDS(aDataset, sName)
                        If Not GetpDatasetInFDS Is Nothing Then Exit Function
                    End If
                End If
                aDataset = pEnumDs.Next
            End While
        Catch ex As Exception
            Write2Log("GetpDatasetInFDS: " & ex.ToString, False)
            GetpDatasetInFDS = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Buffers the point by nSearchDist, fetches the features that intersect the buffer, and keeps
    ''' the one whose curve lies nearest the point. For example, candidates at distances 3.2 and 1.5
    ''' give the second feature, with dAway set to 1.5. fcLine must hold curve geometry, because
    ''' each shape is assigned to ICurve.
    ''' </summary>
    Public Shared Function GetClosestFeature(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, _
                                            ByVal fcLine As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                            ByVal nSearchDist As Double, ByRef dAway As Double) As ESRI.ArcGIS.Geodatabase.IFeature

        Dim t1 = DateTime.Now.Ticks
        Dim pFeatCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim aFeat As ESRI.ArcGIS.Geodatabase.IFeature
        GetClosestFeature = Nothing
        Try
            Dim pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator
            pTopoOp = pPoint
            Dim pPolygon As IGeometry = pTopoOp.Buffer(nSearchDist)
            Dim pSpaFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
            pSpaFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            With pSpaFilter
                .Geometry = pPolygon
                .GeometryField = fcLine.ShapeFieldName
                .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            Dim pCurve As ICurve
            Dim pGridPoint As IPoint
            Dim nFrac As Double
            Dim bRightSide As Boolean
            ' Starting value for the running minimum; a distance must be smaller than this for a
            ' feature to be chosen.
            Dim nMinAway As Double = 999999999
            ' Recycling is False, so each fetched feature is its own object and the stored best
            ' match stays valid after the cursor moves on.
            pFeatCursor = fcLine.Search(pSpaFilter, False)
            aFeat = pFeatCursor.NextFeature
            While Not aFeat Is Nothing
                pCurve = aFeat.Shape
                pGridPoint = New ESRI.ArcGIS.Geometry.Point
                ' esriNoExtension measures to the curve itself, not to an extension of its end
                ' segments; dAway receives the distance from the point to the curve.
                pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pGridPoint, nFrac, dAway, bRightSide)
                If dAway < nMinAway Then
                    nMinAway = dAway
                    GetClosestFeature = aFeat
                    ' A distance of zero cannot be beaten, so the scan stops early.
                    If nMinAway = 0 Then
                        Exit While
                    End If
                End If
                aFeat = pFeatCursor.NextFeature
            End While
            ' dAway is overwritten on each candidate, so the minimum is copied back here. If no
            ' feature was found, dAway keeps its last value from the loop, or the caller's value
            ' when the query returned nothing.
            If Not GetClosestFeature Is Nothing Then dAway = nMinAway
        Catch ex As Exception
            Write2Log("GetClosestFeature: " & ex.ToString, True)
        Finally
            ' The cursor is a COM object and is released explicitly whether the search succeeded
            ' or threw.
            If Not pFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Open a SDE workspace specified by the given properties
    ''' </summary>
    ''' <param name="pPropertySet"> Connection properties for the SDE workspace</param>
    Public Shared Function OpenSDEWorkspace(ByVal pPropertySet As ESRI.ArcGIS.esriSystem.IPropertySet) As IWorkspace
        Dim t1 = DateTime.Now.Ticks
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pWorkspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory

        Try
            ' The second argument of Open is a window handle; 0 means no parent window. A failed
            ' connection is logged and Nothing is returned.
            pWorkspaceFactory = New ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactory
            pWorkspace = pWorkspaceFactory.Open(pPropertySet, 0)
        Catch ex As Exception
            Write2Log("OpenSDEWorkspace:" & ex.ToString, True)
            pWorkspace = Nothing
        End Try
        Return pWorkspace
    End Function
    ''' <summary>
    ''' Parses a delimited string such as SERVER=host;INSTANCE=port;VERSION=name into key/value
    ''' pairs, copies them into a PropertySet, and delegates to the PropertySet overload.
    ''' </summary>
    Public Shared Function OpenSDEWorkspace(ByVal strProperties As String, _
                                            Optional ByVal Deliminator As String = ";", _
                                            Optional ByVal KeyValueSep As String = "=") As IWorkspace
        Dim t1 = DateTime.Now.Ticks
        Dim htBackBone As New Hashtable
        Dim pPropertySet As ESRI.ArcGIS.esriSystem.IPropertySet
        Try
            ' Empty separator arguments fall back to the defaults, so passing "" behaves the same
            ' as omitting them.
            If Deliminator = "" Then Deliminator = ";"
            If KeyValueSep = "" Then KeyValueSep = "="
            htBackBone = ApConfigBasic.String2Hashtable(strProperties, Deliminator, KeyValueSep)
            pPropertySet = New ESRI.ArcGIS.esriSystem.PropertySet
            With pPropertySet
                Dim de As DictionaryEntry
                For Each de In htBackBone
                    ' Keys and values are copied as String2Hashtable returns them; the order of
                    ' properties follows the Hashtable and does not matter to the PropertySet.
                    .SetProperty(de.Key, de.Value)
                Next
            End With
            OpenSDEWorkspace = OpenSDEWorkspace(pPropertySet)
        Catch ex As Exception
            Write2Log("OpenSDEWorkspace: " & ex.ToString, True)
            OpenSDEWorkspace = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Try to stop editing; after each failed attempt reconcile the version with itself.
    ''' Gives up after 51 retries in total.
    ''' </summary>
    Public Shared Sub StopEditing(ByVal pWSE As ESRI.ArcGIS.Geodatabase.IWorkspaceEdit, ByVal bSaveEdits As Boolean)
        Dim t1 = DateTime.Now.Ticks
        ' n counts failures across both loops. For example, stop fails (n=1), reconcile succeeds,
        ' stop fails (n=2), reconcile fails (n=3) and then succeeds, and the next stop succeeds,
        ' so the method ends with n=3.
        Dim n As Integer = 0
        Try
            ' A single counter n covers both failed stop attempts and failed reconciles, and the
            ' method logs and returns once n passes 51.
            While Not TryToStopEditing(pWSE, bSaveEdits)
                n = n + 1
                If n > 51 Then Write2Log("StopEditing: edit session not stopped after n" & n, True) : Exit Sub
                ' pWSE must also implement IVersion; if it does not, the cast throws and the Catch
                ' logs it with the current count.
                Dim pVersion As ESRI.ArcGIS.Geodatabase.IVersion = pWSE
                While Not ReconcileWithSelf(pVersion)
                    n = n + 1
                    If n > 51 Then Write2Log("StopEditing: edit session not stopped after n" & n, True) : Exit Sub
                End While
            End While
            Exit Sub
        Catch ex As Exception
            Write2Log("StopEditing: n" & n & " " & ex.ToString, True)
        Finally
            ' Finally also runs after the Exit Sub statements, so with bit 2 of ProgDebugLevel set
            ' the retry count is logged on every exit path.
            If (ProgDebugLevel And 2) = 2 Then Write2Log("nStopEditing=" & n, True, t1)
        End Try
    End Sub
    ''' <summary>
    ''' Reconciles a version against its own name without aborting on conflicts and without
    ''' favouring the child. Reconcile3 returns True when it finds conflicts, so this function
    ''' returns True only for a conflict-free reconcile, and only then refreshes the version.
    ''' </summary>
    Public Shared Function ReconcileWithSelf(ByVal pVersion As ESRI.ArcGIS.Geodatabase.IVersion) As Boolean
        ReconcileWithSelf = False
        Try
            Dim pVersionEdit3 As ESRI.ArcGIS.Geodatabase.IVersionEdit3 = pVersion
            'reconcile with self
            ReconcileWithSelf = Not pVersionEdit3.Reconcile3(pVersion.VersionName, False, False)
            If ReconcileWithSelf Then pVersion.RefreshVersion()

        Catch ex As Exception
            Write2Log("ReconcileWithSelf: " & ex.ToString, True)
            ReconcileWithSelf = False
        End Try


    End Function

    ''' <summary>
    ''' Returns True only if StopEditing and, for a versioned workspace, the refresh both complete
    ''' without throwing; any exception is logged and reported as False so StopEditing can retry.
    ''' </summary>
    Public Shared Function TryToStopEditing(ByVal pWSE As ESRI.ArcGIS.Geodatabase.IWorkspaceEdit, ByVal bSaveEdit As Boolean) As Boolean
        TryToStopEditing = False
        Try
            pWSE.StopEditing(bSaveEdit)
            If TypeOf pWSE Is IVersion Then
                Dim pVers As ESRI.ArcGIS.Geodatabase.IVersion = pWSE
                pVers.RefreshVersion()
            End If
            TryToStopEditing = True
            'success  
        Catch ex As Exception
            Write2Log("try2stopediting: " & ex.ToString, True)
            TryToStopEditing = False
        End Try

    End Function
    ''' <summary>
    ''' Binds each configured layer entry to a map layer by dataset name, then layer name, then
    ''' alias, and returns how many matched in the map. With pFWorkspace supplied, entries still
    ''' lacking both a layer and a table get a new feature or raster layer opened from the
    ''' workspace; these layers are not counted in the result and are not added to the map here. An
    ''' exception returns -1, and bindings made before it stay in place.
    ''' </summary>
    Public Shared Function GetPLayers(ByVal pMap As IMap, _
                                         ByRef cApLayers As ApFramework.ApLayers, _
                                         ByVal pApProgMgr As ApFramework.ApProgworkMgr, _
                                         Optional ByVal pFWorkspace As IFeatureWorkspace = Nothing, _
                                         Optional ByVal pRWorkspace As IRasterWorkspace2 = Nothing) As Integer
        Dim t1 = DateTime.Now.Ticks
        Dim n As Integer
        Try
            Dim aAps As ApLayer
            Dim pLayer As ILayer
            For Each aAps In cApLayers.Values
                ' The three lookups run in order of specificity; the first that returns a layer is
                ' used.
                pLayer = pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, aAps.Name, "")
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, aAps.Name, False)
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, aAps.AliasName, False)
                If Not pLayer Is Nothing Then
                    aAps.pLayer = pLayer
                    n += 1
                End If
            Next
            Dim pFC As IFeatureClass
            Dim pFL As IFeatureLayer
            Dim pRasterDS As IRasterDataset
            Dim pRasterLayer As IRasterLayer
            Dim pRaster As IRaster
            If Not pFWorkspace Is Nothing Then
                For Each aAps In cApLayers.Values
                    If aAps.pLayer Is Nothing Then
                        ' Entries that already have a table are skipped, so only entries with
                        ' neither layer nor table are opened from data.
                        If aAps.pTable Is Nothing Then
                            If aAps.LayerType = ApLayer.ApLayerType.VectorLayer Then
                                pFC = pApProgMgr.pUtils.OpenFeatureClass(pFWorkspace, aAps.Name)
                                If Not pFC Is Nothing Then
                                    pFL = New FeatureLayer
                                    pFL.FeatureClass = pFC
                                    pFL.Name = pFC.AliasName
                                    aAps.pLayer = pFL
                                End If
                            ElseIf aAps.LayerType = ApLayer.ApLayerType.RasterLayer Then
                                ' The raster is opened with pRWorkspace even though the outer test
                                ' checks only pFWorkspace, so pRWorkspace may still be Nothing
                                ' here.
                                pRasterDS = pApProgMgr.pUtils.OpenRasterDataset(aAps.Name, "", pRWorkspace)
                                If Not pRasterDS Is Nothing Then
                                    pRasterLayer = New RasterLayer
                                    ' CreateDefaultRaster turns the dataset into a raster the
                                    ' layer can be built from; the layer then takes the configured
                                    ' name, not the dataset's name.
                                    pRaster = pRasterDS.CreateDefaultRaster
                                    pRasterLayer.CreateFromRaster(pRaster)
                                    pLayer = pRasterLayer
                                    pLayer.Name = aAps.Name
                                    aAps.pLayer = pLayer
                                End If
                            End If

                        End If
                    End If

                Next
            End If
            Return n
        Catch ex As Exception
            Write2Log("GetPLayers: " & ex.ToString, True)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Map-only variant of GetPLayers: it uses the same three-step lookup, opens nothing from a
    ''' workspace, and returns the number of entries bound, or -1 after an exception.
    ''' </summary>
    Public Shared Function GetpLayersViaFramework(ByVal pMap As IMap, _
                                         ByRef cApLayers As ApFramework.ApLayers, _
                                         ByVal pApProgMgr As ApFramework.ApProgworkMgr) As Integer
        Dim t1 = DateTime.Now.Ticks
        Try
            Dim n As Integer
            Dim aAps As ApLayer
            Dim pLayer As ILayer
            For Each aAps In cApLayers.Values
                pLayer = pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, aAps.Name, "")
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, aAps.Name, False)
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, aAps.AliasName, False)
                If Not pLayer Is Nothing Then
                    aAps.pLayer = pLayer
                    n += 1
                End If
            Next
            Return n
        Catch ex As Exception
            Write2Log("GetPLayersViaFramework: " & ex.ToString, True)
            Return -1
        End Try
    End Function

End Class
