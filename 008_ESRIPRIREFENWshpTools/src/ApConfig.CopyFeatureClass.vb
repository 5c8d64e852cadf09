' Shared ApConfig helpers for geodatabase work: finding the line feature nearest a point, opening
' an SDE workspace from a property set or a delimited string, closing an edit session with
' retries, binding configured layers to map or database layers, and creating a feature class that
' copies another's schema in a target workspace. StopEditing alternates TryToStopEditing and
' ReconcileWithSelf until a stop succeeds or its shared attempt counter runs out. The string
' overload of OpenSDEWorkspace builds a property set and passes it to the property-set overload.
' CopyFeatureClass uses GetLayerBaseName to derive a dataset name from the source's feature
' dataset. Most methods log exceptions through Write2Log and return Nothing, a partial result, -1
' or False instead of rethrowing.
Imports System.Xml
Imports ESRI.PRIREFEN.ApFramework
Imports System.Windows.Forms

Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Returns the feature of fcLine nearest to pPoint among those that intersect a buffer of
    ''' nSearchDist around it, and passes that distance back through dAway. Each shape is read as an
    ''' ICurve. When nothing intersects, the result is Nothing and dAway keeps its sentinel value.
    ''' </summary>
    Public Shared Function GetClosestFeature(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal fcLine As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal nSearchDist As Double, _
                                             ByRef dAway As Double) As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pGeo As ESRI.ArcGIS.Geometry.IGeometry, pCurve As ESRI.ArcGIS.Geometry.ICurve
        Dim fCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature, pFeatureReturn As ESRI.ArcGIS.Geodatabase.IFeature = Nothing
        Dim pSpFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pClosestPoint As ESRI.ArcGIS.Geometry.IPoint, pTopo As ESRI.ArcGIS.Geometry.ITopologicalOperator
        Dim bRight As Boolean, distanceAlongCurve As Double, dTmp As Double
        Try
            ' Only features touching this buffer polygon are measured, so a feature outside the
            ' radius is never a candidate, however the rest are ranked.
            pTopo = pPoint : pGeo = pTopo.Buffer(nSearchDist)
            pSpFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            With pSpFilter
                .Geometry = pGeo : .GeometryField = fcLine.ShapeFieldName : .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            ' Sentinel that the first measured distance always beats. A caller can detect "no
            ' match" by dAway still being 999999999 and the result being Nothing.
            dAway = 999999999
            ' The cursor is non-recycling, so each NextFeature yields a separate object and the
            ' reference kept in pFeatureReturn stays valid after the cursor moves on.
            fCursor = fcLine.Search(pSpFilter, False) : pFeature = fCursor.NextFeature
            Do Until pFeature Is Nothing
                pCurve = pFeature.Shape
                pClosestPoint = New ESRI.ArcGIS.Geometry.Point
                ' esriNoExtension measures to the curve itself, not to its extended ends. asRatio
                ' is False, so dTmp is an absolute distance in map units and can be compared
                ' directly with dAway.
                pCurve.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, pPoint, False, pClosestPoint, distanceAlongCurve, dTmp, bRight)
                ' The comparison is strict, so when two features are equally close the one
                ' returned first by the cursor is kept.
                If dTmp < dAway Then
                    dAway = dTmp : pFeatureReturn = pFeature
                    ' A distance of zero cannot be beaten, so the scan stops early instead of
                    ' reading the remaining features.
                    If dAway = 0 Then Exit Do
                End If
                pFeature = fCursor.NextFeature
            Loop
        Catch ex As Exception : Write2Log("GetClosestFeature: " & ex.ToString)
        Finally
            ' Releasing the COM cursor in Finally frees it even when the search or a measurement
            ' throws.
            If fCursor IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(fCursor) : fCursor = Nothing
        End Try
        Return pFeatureReturn
    End Function

    ''' <summary>
    ''' Opens the workspace through SdeWorkspaceFactory with a window handle of 0. On any failure it
    ''' logs and returns Nothing.
    ''' </summary>
    Public Shared Function OpenSDEWorkspace(ByVal pPropertySet As ESRI.ArcGIS.esriSystem.IPropertySet) As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pSdeWSF As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory, pSdeWS As ESRI.ArcGIS.Geodatabase.IWorkspace
        Try
            pSdeWSF = New ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactory() : pSdeWS = pSdeWSF.Open(pPropertySet, 0)
        Catch ex As Exception
            Write2Log("OpenSDEWorkspace:" & ex.ToString) : pSdeWS = Nothing
        End Try
        Return pSdeWS
    End Function

    ''' <summary>
    ''' Parses strProperties into key/value pairs and opens the workspace from them. For example,
    ''' "A=1;B=2" becomes a property set with A=1 and B=2.
    ''' </summary>
    Public Shared Function OpenSDEWorkspace(ByVal strProperties As String, Optional ByVal Deliminator As String = ";", Optional ByVal KeyValueSep As String = "=") As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pHash As New Hashtable, pDic As DictionaryEntry
        Dim pPropertySet As ESRI.ArcGIS.esriSystem.IPropertySet
        Try
            ' Empty separators fall back to the defaults, so passing "" behaves the same as
            ' omitting the argument.
            If Deliminator = "" Then Deliminator = ";"
            If KeyValueSep = "" Then KeyValueSep = "="
            pHash = ApConfigBasic.String2Hashtable(strProperties, Deliminator, KeyValueSep)
            pPropertySet = New ESRI.ArcGIS.esriSystem.PropertySet : With pPropertySet
                For Each pDic In pHash : .SetProperty(pDic.Key, pDic.Value) : Next
            End With
            ' The inner overload catches its own open failures and returns Nothing, so this Catch
            ' only handles errors from parsing or from building the property set.
            Return OpenSDEWorkspace(pPropertySet)
        Catch ex As Exception : Write2Log("OpenSDEWorkspace: " & ex.ToString) : Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ends the edit session on pWSE, saving or discarding edits according to bSaveEdits. When a
    ''' stop fails, it reconciles the workspace's version with itself before trying again.
    ''' </summary>
    Public Shared Sub StopEditing(ByVal pWSE As ESRI.ArcGIS.Geodatabase.IWorkspaceEdit, ByVal bSaveEdits As Boolean)
        ' nStart records when the attempts began and is passed to the debug log entry written in
        ' Finally.
        Dim nStart As Long = Date.Now.Ticks, n As Integer = 0
        Try
            ' Every failed stop and every failed reconcile adds to the same counter n. After 52
            ' attempts in total the sub logs and leaves with the edit session possibly still open.
            ' Exit Sub still runs the Finally block, so the count is logged either way.
            Do Until TryToStopEditing(pWSE, bSaveEdits) 'onlline sde editing need to change version to default to edit
                n += 1 : If n > 51 Then Write2Log("StopEditing: edit session not stopped after n" & n) : Exit Sub
                ' The stop is retried only after a reconcile succeeds. A reconcile that keeps
                ' failing uses up the remaining attempts without another stop being tried.
                Do Until ReconcileWithSelf(pWSE)
                    n += 1 : If n > 51 Then Write2Log("StopEditing: edit session not stopped after n" & n) : Exit Sub
                Loop
            Loop
        Catch ex As Exception
            Write2Log("StopEditing: n" & n & " " & ex.ToString)
        Finally
            ' Only bit 2 of ProgDebugLevel enables this entry. For example, levels 2 and 3 log it,
            ' while level 1 does not.
            If (ProgDebugLevel And 2) = 2 Then Write2Log("nStopEditing=" & n, , nStart)
        End Try
    End Sub

    Public Shared Function ReconcileWithSelf(ByVal pVersion As ESRI.ArcGIS.Geodatabase.IVersion) As Boolean
        Dim bSuccess As Boolean = True
        Try
            ' The implicit cast throws if the version does not implement IVersionEdit3. That
            ' exception is caught below and turns into False.
            Dim pVersionEdit3 As ESRI.ArcGIS.Geodatabase.IVersionEdit3 = pVersion
            ' Reconciles the version against its own name with both flags False. It refreshes only
            ' when the call reports no conflicts. Any exception gives False, which makes
            ' StopEditing try again.
            bSuccess = Not pVersionEdit3.Reconcile3(pVersion.VersionName, False, False)
            If bSuccess Then pVersion.RefreshVersion()
        Catch ex As Exception : Write2Log("ReconcileWithSelf: " & ex.ToString) : bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns True only when both StopEditing and the optional refresh complete without an
    ''' exception. If the refresh throws, the result is False even though the stop itself has
    ''' already run.
    ''' </summary>
    Public Shared Function TryToStopEditing(ByVal pWSE As ESRI.ArcGIS.Geodatabase.IWorkspaceEdit, ByVal bSaveEdit As Boolean) As Boolean
        Dim bSuccess As Boolean = False
        Try
            pWSE.StopEditing(bSaveEdit)
            If TypeOf pWSE Is ESRI.ArcGIS.Geodatabase.IVersion Then
                Dim pVersion As ESRI.ArcGIS.Geodatabase.IVersion = pWSE : pVersion.RefreshVersion()
            End If
            bSuccess = True
        Catch ex As Exception : Write2Log("try2stopediting: " & ex.ToString) : bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Binds each configured ApLayer to a layer in pMap, trying dataset name, then layer name, then
    ''' alias, and keeping the first hit. Entries still unbound are then opened from the workspaces.
    ''' The return value counts only the map matches and is -1 on error.
    ''' </summary>
    Public Shared Function GetPLayers(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByRef cApLayers As ApLayers, ByVal pApProgMgr As ApProgworkMgr, _
                                      Optional ByVal pFWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = Nothing, Optional ByVal pRWorkspace As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace2 = Nothing) As Integer
        '1. open all layers in maps
        '2. open all layers from database
        Dim TC As Integer
        Dim pApLayer As ApLayer, pFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer, pLayer As ESRI.ArcGIS.Carto.ILayer, pRasFClass As ESRI.ArcGIS.Geodatabase.IRaster, pRasFL As ESRI.ArcGIS.Geodatabase.IRasterDataset, pRasLayer As ESRI.ArcGIS.Carto.RasterLayer
        Try
            '1.1 get open layers by dataset name
            For Each pApLayer In cApLayers.Values
                pLayer = pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, pApLayer.Name, "")
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.Name, False)
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.AliasName, False)
                If pLayer IsNot Nothing Then
                    pApLayer.pLayer = pLayer : TC += 1
                End If
            Next

            '2.1 open layers not found in maps from the database
            If pFWorkspace IsNot Nothing Then
                For Each pApLayer In cApLayers.Values
                    ' Entries already bound to a map layer, or already holding a table, are left
                    ' as they are.
                    If pApLayer.pLayer Is Nothing AndAlso pApLayer.pTable Is Nothing Then
                        If pApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                            pFClass = pApProgMgr.pUtils.OpenFeatureClass(pFWorkspace, pApLayer.Name)
                            If Not pFClass Is Nothing Then
                                ' The new layer takes the class alias as its name, so its display
                                ' name can differ from the configured pApLayer.Name.
                                pFLayer = New ESRI.ArcGIS.Carto.FeatureLayer : pFLayer.FeatureClass = pFClass : pFLayer.Name = pFClass.AliasName
                                pApLayer.pLayer = pFLayer
                            End If
                        ElseIf pApLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then
                            pRasFL = pApProgMgr.pUtils.OpenRasterDataset(pApLayer.Name, "", pRWorkspace)
                            If Not pRasFL Is Nothing Then
                                ' The raster layer is built from the dataset's default raster and
                                ' named after the configured entry rather than the dataset.
                                pRasFClass = pRasFL.CreateDefaultRaster() : pRasLayer = New ESRI.ArcGIS.Carto.RasterLayer : pRasLayer.CreateFromRaster(pRasFClass) : pLayer = pRasLayer : pLayer.Name = pApLayer.Name : pApLayer.pLayer = pLayer
                            End If
                        End If
                    End If
                Next
            End If
            ' Layers opened from the database are not added to TC, so callers cannot tell from the
            ' count whether the second pass bound anything.
            Return TC
        Catch ex As Exception : Write2Log("GetPLayers: " & ex.ToString) : Return -1
        End Try
    End Function

    ''' <summary>
    ''' Performs the same three-step map lookup as the first pass of GetPLayers but never opens
    ''' anything from a database. It returns the number of bound entries, or -1 on error.
    ''' </summary>
    Public Shared Function GetpLayersViaFramework(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByRef cApLayers As ApLayers, ByVal pApProgMgr As ApProgworkMgr) As Integer
        '1. open all layers in maps
        Dim TC As Integer
        Dim pApLayer As ApLayer, pLayer As ESRI.ArcGIS.Carto.ILayer
        Try
            '1.1 get open layers by dataset name
            For Each pApLayer In cApLayers.Values
                pLayer = pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, pApLayer.Name, "")
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.Name, False)
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.AliasName, False)
                If pLayer IsNot Nothing Then
                    pApLayer.pLayer = pLayer : TC += 1
                End If
            Next
            Return TC
        Catch ex As Exception : Write2Log("GetPLayersViaFramework: " & ex.ToString) : Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the class named strFCname in pWorkspace when it already exists, with bExist True.
    ''' Otherwise it creates an empty class using the source's fields, renamed and filtered, with
    ''' bExist False. dParams may supply TRNFIELDS, SPATIALREF (used only when pSpRefIn is Nothing),
    ''' TONAME, FDNAME and CONFIGKEYWORD.
    ''' </summary>
    Public Shared Function CopyFeatureClass(ByVal pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                            ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByRef bExist As Boolean, _
                                            ByVal dParams As ApFramework.dCollection, _
                                            ByVal cExcludedFields As ApFields, Optional ByVal pSpRefIn As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        '1. open feature dataset with name; if does not exist, then create feature dataset
        '2. open feature class with name, if does not exist, then create it with new fields
        Try
            ' The helpers come from the shared ApConfig.apProgMgr, which must already be set
            ' before this runs.
            Dim bExcluded As Boolean, pApProgMgr As ApUtilsGen = ApConfig.apProgMgr.pUtils, pCloneObj As ESRI.ArcGIS.esriSystem.IClone, pFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing, pFields As ESRI.ArcGIS.Geodatabase.IFields, pFd As ESRI.ArcGIS.Geodatabase.IFeatureDataset, pFdIn As ESRI.ArcGIS.Geodatabase.IFeatureDataset, pField As ESRI.ArcGIS.Geodatabase.IField, pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit, pFieldEdit2 As ESRI.ArcGIS.Geodatabase.IFieldEdit2, pFieldIn As ESRI.ArcGIS.Geodatabase.IFields, pFieldsClone As ESRI.ArcGIS.Geodatabase.IFieldsEdit, pFieldsClone2 As ESRI.ArcGIS.Geodatabase.IFields
            Dim pFieldsIn As ESRI.ArcGIS.Geodatabase.IFields, pFieldsInClone As ESRI.ArcGIS.Geodatabase.IFields, pFWs As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
            Dim pGeoDs As ESRI.ArcGIS.Geodatabase.IGeoDataset, i As Long
            Dim sConfigKeyword As String = "", strFDname As String = "", TrnFields As TrnFields = Nothing, pApField As ApField, pTrnField As TrnField, sFCname As String, strFCname As String = "", pExcludedFields As ESRI.ArcGIS.Geodatabase.Fields = Nothing
            If Not dParams Is Nothing Then
                TrnFields = dParams.GetValue("TRNFIELDS")
                If pSpRefIn Is Nothing Then pSpRefIn = dParams.GetValue("SPATIALREF")
                strFCname = dParams.GetValueString("TONAME", "")
                strFDname = dParams.GetValueString("FDNAME", "")
                sConfigKeyword = dParams.GetValueString("CONFIGKEYWORD", "")
            End If
            ' Without TONAME, the target class takes the source's alias name, not its dataset
            ' name.
            If strFCname = "" Then strFCname = pFeatureClass.AliasName
            pFWs = pWorkspace : pFClass = pApProgMgr.OpenFeatureClass(pWorkspace, strFCname)
            If pFClass Is Nothing Then 'create feature class
                bExist = False
                ' Renames and deletions work on a clone, so the source feature class's own fields
                ' are never altered.
                pFieldsIn = pFeatureClass.Fields : pCloneObj = pFieldsIn : pFieldsInClone = pCloneObj.Clone
                If Not TrnFields Is Nothing Then
                    For Each pTrnField In TrnFields
                        ' FindField returns -1 for a missing name, so unknown FromField entries
                        ' are skipped.
                        i = pFieldsInClone.FindField(pTrnField.FromField)
                        If i >= 0 Then 'found the field
                            pField = pFieldsInClone.Field(CInt(i))
                            ' Both name and alias become ToField. For example, FromField "A" with
                            ' ToField "B" turns field A into B, aliased B, while equal names are
                            ' left untouched.
                            If pTrnField.FromField <> pTrnField.ToField Then
                                pFieldEdit = pField : pFieldEdit2 = pField : pFieldEdit2.AliasName_2 = pTrnField.ToField : pFieldEdit2.Name_2 = pTrnField.ToField
                            End If
                        End If
                    Next
                End If

                '1. open feature dataset with name; if does not exist, then create feature dataset
                pFdIn = pFeatureClass.FeatureDataset
                If Not pFdIn Is Nothing Then
                    ' An explicit FDNAME wins. Otherwise the source dataset's qualified name is
                    ' reduced to its last part, e.g. "owner.Roads" gives "Roads".
                    If strFDname = "" Then strFDname = GetLayerBaseName(pFdIn.Name)
                End If

                pCloneObj = pFieldsInClone
                If Not cExcludedFields Is Nothing Then
                    If cExcludedFields.Count > 0 Then   'delete excluded fields
                        ' A second clone receives the deletions. Each ApField gets its found index
                        ' stored back, or -1 when absent.
                        pFieldsClone2 = pCloneObj.Clone : pFieldsClone = pFieldsClone2
                        For Each pApField In cExcludedFields.Values
                            pApField.index = pFieldsClone2.FindField(pApField.Name)
                            ' Exclusions are matched after the renames, so an excluded renamed
                            ' field must be listed under its ToField name.
                            If pApField.index >= 0 Then pField = pFieldsClone2.Field(pApField.index) : pFieldsClone.DeleteField(pField)
                        Next
                    End If
                End If
                ' Without exclusions, the renamed clone is still cloned once more, so
                ' pFieldsClone2 is always set before creation.
                If pFieldsClone2 Is Nothing Then pFieldsClone2 = pCloneObj.Clone : pFieldsClone = pFieldsClone2

                If Not strFDname = "" Then
                    ' The feature dataset is looked up by name in the target workspace. A new one
                    ' is created only when that lookup finds nothing.
                    pFd = pApProgMgr.GetDatasetByName(0, pApProgMgr.GetWorkspacePath(pWorkspace, Nothing, ""), "", strFDname, ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureDataset, pWorkspace)
                    If pFd Is Nothing Then ' create new feature dataset
                        bExist = False
                        ' The spatial reference falls back to the source feature dataset's. If
                        ' neither exists, Nothing is passed to the creation call.
                        If pSpRefIn Is Nothing Then 'no input spatial reference, use the one of the input feature dataset
                            If Not pFdIn Is Nothing Then pGeoDs = pFdIn : pSpRefIn = pGeoDs.SpatialReference
                        End If
                        pFd = pFWs.CreateFeatureDataset(strFDname, pSpRefIn)
                    End If
                    If Not pFd Is Nothing Then
                        bExist = False
                        ' The new class keeps the source's CLSID, EXTCLSID, feature type and shape
                        ' field name. Only the name, fields and configuration keyword come from
                        ' this call.
                        pFClass = pFd.CreateFeatureClass(strFCname, pFieldsClone2, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sConfigKeyword)
                    End If
                Else
                    bExist = False
                    ' With no dataset name from either FDNAME or the source, the class is created
                    ' at the workspace root.
                    pFClass = pFWs.CreateFeatureClass(strFCname, pFieldsClone2, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sConfigKeyword)
                End If
            Else
                bExist = True
            End If
            Return pFClass
        Catch ex As Exception : Write2Log("CopyFeatureClass: " & ex.ToString) : Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works like CopyFeatureClass but ignores FDNAME and the source's feature dataset, always
    ''' creating the class at the workspace root. On an exception it returns whatever pFClass held
    ''' at that moment rather than Nothing.
    ''' </summary>
    Public Shared Function CopyFeatureClassRoot(ByVal pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                            ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByRef bExist As Boolean, _
                                            ByVal dParams As ApFramework.dCollection, _
                                            ByVal cExcludedFields As ApFields, Optional ByVal pSpRefIn As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        '1. open feature dataset with name; if does not exist, then create feature dataset
        '2. open feature class with name, if does not exist, then create it with new fields
        Dim pFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Try
            Dim bExcluded As Boolean, pApProgMgr As ApUtilsGen = ApConfig.apProgMgr.pUtils, pCloneObj As ESRI.ArcGIS.esriSystem.IClone, pFields As ESRI.ArcGIS.Geodatabase.IFields, pFd As ESRI.ArcGIS.Geodatabase.IFeatureDataset, pFdIn As ESRI.ArcGIS.Geodatabase.IFeatureDataset, pField As ESRI.ArcGIS.Geodatabase.IField, pFieldEdit2 As ESRI.ArcGIS.Geodatabase.IFieldEdit2, pFieldIn As ESRI.ArcGIS.Geodatabase.IFields, pFieldsClone As ESRI.ArcGIS.Geodatabase.IFieldsEdit, pFieldsClone2 As ESRI.ArcGIS.Geodatabase.IFields
            Dim pFieldsIn As ESRI.ArcGIS.Geodatabase.IFields, pFieldsInClone As ESRI.ArcGIS.Geodatabase.IFields, pFWs As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
            Dim pGeoDs As ESRI.ArcGIS.Geodatabase.IGeoDataset, i As Long
            Dim sConfigKeyword As String = "", strFDname As String = "", TrnFields As TrnFields = Nothing, pApField As ApField, pTrnField As TrnField, strFCname As String = "", pExcludedFields As ESRI.ArcGIS.Geodatabase.Fields = Nothing
            If Not dParams Is Nothing Then
                TrnFields = dParams.GetValue("TRNFIELDS")
                If pSpRefIn Is Nothing Then pSpRefIn = dParams.GetValue("SPATIALREF")
                strFCname = dParams.GetValueString("TONAME", "")
                strFDname = dParams.GetValueString("FDNAME", "")
                sConfigKeyword = dParams.GetValueString("CONFIGKEYWORD", "")
            End If
            If strFCname = "" Then strFCname = pFeatureClass.AliasName
            ' An existing class with the target name is returned unchanged, and bExist reports it.
            ' No fields are compared against the source.
            pFWs = pWorkspace : pFClass = pApProgMgr.OpenFeatureClass(pWorkspace, strFCname)
            If pFClass Is Nothing Then 'create feature class
                bExist = False
                pFieldsIn = pFeatureClass.Fields : pCloneObj = pFieldsIn : pFieldsInClone = pCloneObj.Clone
                If Not TrnFields Is Nothing Then
                    For Each pTrnField In TrnFields
                        i = pFieldsInClone.FindField(pTrnField.FromField)
                        If i >= 0 Then 'found the field 
                            pField = pFieldsInClone.Field(CInt(i))
                            If pTrnField.FromField <> pTrnField.ToField Then
                                pFieldEdit2 = pField : pFieldEdit2.AliasName_2 = pTrnField.ToField : pFieldEdit2.Name_2 = pTrnField.ToField
                            End If
                        End If
                    Next
                End If

                pCloneObj = pFieldsInClone
                If Not cExcludedFields Is Nothing Then
                    If cExcludedFields.Count > 0 Then   'delete excluded fields
                        pFieldsClone2 = pCloneObj.Clone : pFieldsClone = pFieldsClone2
                        For Each pApField In cExcludedFields.Values
                            pApField.index = pFieldsClone2.FindField(pApField.Name)
                            If pApField.index >= 0 Then pField = pFieldsClone2.Field(pApField.index) : pFieldsClone.DeleteField(pField)
                        Next
                    End If
                End If
                ' Keeps pFieldsClone2 set when there are no exclusions, so the creation call below
                ' always receives a fields object.
                If pFieldsClone2 Is Nothing Then pFieldsClone2 = pCloneObj.Clone : pFieldsClone = pFieldsClone2

                bExist = False
                pFClass = pFWs.CreateFeatureClass(strFCname, pFieldsClone2, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sConfigKeyword)

            Else
                bExist = True
            End If
            Return pFClass
        Catch ex As Exception : Write2Log("CopyFeatureClassRoot: " & ex.ToString) : Return pFClass
        End Try
    End Function

    ''' <summary>
    ''' Returns the text after the last dot. For example, "db.owner.Parcels" gives "Parcels", a name
    ''' without a dot is returned unchanged, and a trailing dot gives "".
    ''' </summary>
    Public Shared Function GetLayerBaseName(ByVal sName As String) As String
        ' InStrRev is 1-based and returns 0 when there is no dot. With "a.b", nLoc is 2 and Right
        ' takes 3 - 2 = 1 character, "b".
        Dim nLoc As Double = InStrRev(sName, ".")
        If nLoc > 0 Then sName = Right(sName, Len(sName) - nLoc)
        Return sName
    End Function

    ''' <summary>
    ''' Splits the comma-separated exclude and skip lists into arrays and hands them to the array
    ''' overload. An empty string passes Nothing, and entries are not trimmed, so "A, B" yields "
    ''' B".
    ''' </summary>
    Public Overloads Shared Sub addNode2TreeView(ByRef oTreeView As System.Windows.Forms.TreeView, ByRef oElem As System.Xml.XmlNode, _
                                                 ByRef oTreeNode As System.Windows.Forms.TreeNode, ByVal sExclude As String, Optional ByVal DisplayField As String = "TagName", Optional ByVal sSkipNodeNames As String = "")
        Dim strarr() As String = Nothing, arrSkipNodeNames() As String = Nothing
        If sExclude <> "" Then strarr = sExclude.Split(CChar(","))
        If sSkipNodeNames <> "" Then arrSkipNodeNames = sSkipNodeNames.Split(CChar(","))

        addNode2TreeView(oTreeView, oElem, oTreeNode, strarr, DisplayField, arrSkipNodeNames)
    End Sub

End Class
