' Finds the nearest line feature to a point, opens enterprise geodatabase workspaces, and stops
' edit sessions, retrying through self-reconciliation. It also binds configured ApLayer entries to
' map layers and copies a feature class's schema into another workspace. StopEditing drives
' TryToStopEditing and ReconcileWithSelf in a loop that shares one failure counter. GetPLayers
' matches layers against the map first and only then opens the still-unmatched ones from the given
' workspaces. The two copy functions share their steps, which are reading dParams, checking for an
' existing target, cloning and renaming fields and dropping excluded fields, but differ in where
' the new class is created.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Environment
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ESRI.PRIREFEN.ApFramework
Imports VB = Microsoft.VisualBasic
Imports System.Collections
Imports System.Diagnostics.Process

Partial Public Class ApConfig
    Inherits ApConfigWork
#Region "ARCMAP-SPECIFIC COMMONLY_USED (static) FUNCTIONS"
#Region "Features & Layers Functions"
    ''' <summary>
    ''' Buffers the point by nSearchDist, searches fcLine for features touching that buffer, and
    ''' keeps the feature whose curve lies nearest the point. Each feature's shape is cast to
    ''' ICurve, so fcLine must hold line or polygon-boundary geometry. Errors are logged and
    ''' whatever was found so far is returned.
    ''' </summary>
    Public Shared Function GetClosestFeature(ByVal pPoint As IPoint, ByVal fcLine As IFeatureClass, ByVal nSearchDist As Double, ByRef dAway As Double) As IFeature
        Dim fcor As IFeatureCursor = Nothing
        GetClosestFeature = Nothing
        Dim feature As IFeature
        Dim dMin As Double
        Try
            Dim pTopo As ITopologicalOperator = pPoint
            Dim pGeom As IGeometry = pTopo.Buffer(nSearchDist)

            Dim pSpatialFilter As ISpatialFilter = New SpatialFilter
            With pSpatialFilter
                .Geometry = pGeom
                .GeometryField = fcLine.ShapeFieldName
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            ' Starting minimum, so the first measured distance always replaces it.
            dMin = 999999999

            fcor = fcLine.Search(pSpatialFilter, False)
            feature = fcor.NextFeature()
            While Not (feature Is Nothing)
                Dim curve As ICurve = feature.Shape
                Dim pPointNear As IPoint = New ESRI.ArcGIS.Geometry.Point()
                Dim dDistAlong As Double
                Dim bRt As Boolean
                ' QueryPointAndDistance writes the perpendicular distance from pPoint into dAway
                ' on every pass, so dAway changes even for features that are not kept.
                curve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pPointNear, dDistAlong, dAway, bRt)
                If dAway < dMin Then
                    dMin = dAway
                    GetClosestFeature = feature
                    ' A distance of exactly zero means the point lies on the curve, so no later
                    ' feature can be closer and the scan stops early.
                    If dMin = 0 Then
                        Exit While
                    End If
                End If
                feature = fcor.NextFeature()
            End While
            ' Restores dAway to the winning distance, because the last loop pass may have
            ' overwritten it with a farther feature's value.
            If Not GetClosestFeature Is Nothing Then dAway = dMin
        Catch ex As Exception
            Write2Log("GetClosestFeature: " & ex.ToString, True, -1, True, "")
        Finally
            ' Feature cursors hold COM resources, so the cursor is released here whether or not
            ' the search threw.
            If Not fcor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fcor)
                fcor = Nothing
            End If
        End Try
    End Function

#End Region
#Region "General Database Function"
    ''' <summary>
    ''' Opens an SDE workspace from a ready property set, passing 0 as the window handle. Any
    ''' failure is logged and returns Nothing instead of throwing.
    ''' </summary>
    Public Shared Function OpenSDEWorkspace(ByVal pPropertySet As IPropertySet) As IWorkspace
        Try
            Dim pFact As IWorkspaceFactory
            pFact = New SdeWorkspaceFactory
            OpenSDEWorkspace = pFact.Open(pPropertySet, 0)
        Catch ex As Exception
            Write2Log("OpenSDEWorkspace:" & ex.ToString, True, -1, True, "")
            OpenSDEWorkspace = Nothing
        End Try
        Return OpenSDEWorkspace
    End Function

    ''' <summary>
    ''' Parses a delimited key/value string into a property set and opens it through the
    ''' IPropertySet overload. For example, "USER=a;VERSION=b" with the default separators becomes
    ''' two properties, USER and VERSION.
    ''' </summary>
    Public Shared Function OpenSDEWorkspace(ByVal strProperties As String, _
                                      Optional ByVal Deliminator As String = ";", _
                                      Optional ByVal KeyValueSep As String = "=") As IWorkspace
        Dim connectionProps As Hashtable = New Hashtable()
        Try
            ' Empty separators fall back to the defaults, so passing "" behaves like omitting the
            ' argument.
            If Deliminator = "" Then Deliminator = ";"
            If KeyValueSep = "" Then KeyValueSep = "="
            connectionProps = String2Hashtable(strProperties, Deliminator, KeyValueSep)
            Dim pPropertySet As IPropertySet = New PropertySet
            With pPropertySet
                Dim oDictionaryEntry As DictionaryEntry
                For Each oDictionaryEntry In connectionProps
                    ' Keys are forced to strings, while values are passed as they came out of
                    ' String2Hashtable.
                    .SetProperty(CStr(oDictionaryEntry.Key), oDictionaryEntry.Value)
                Next
            End With

            OpenSDEWorkspace = OpenSDEWorkspace(pPropertySet)
        Catch ex As Exception
            Write2Log("OpenSDEWorkspace: " & ex.ToString, True, -1, True, "")
            OpenSDEWorkspace = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Repeatedly tries to stop the edit session, and after each failed attempt reconciles the
    ''' version with itself before trying again. Failed stops and failed reconciles both add to one
    ''' counter, so the whole process gives up after 52 failures combined, not 52 of each. For
    ''' example, 30 failed stops and 22 failed reconciles reach 52 and end it.
    ''' </summary>
    Public Shared Sub StopEditing(ByVal pWSE As IWorkspaceEdit, ByVal bSaveEdits As Boolean)
        Dim time_start As Long = DateTime.Now.Ticks
        Dim nStopEditing As Integer = 0
        Try

            While Not TryToStopEditing(pWSE, bSaveEdits)
                nStopEditing = nStopEditing + 1
                ' The outer limit only leaves the loop, while the inner one leaves the Sub. In
                ' both cases the Finally block still runs the debug log.
                If nStopEditing > 51 Then
                    Write2Log("StopEditing: edit session not stopped after n" & nStopEditing, True, -1, True, "")
                    Exit While
                End If
                ' The cast assumes the workspace is versioned; a non-versioned workspace throws
                ' here and is caught by the outer handler.
                Dim pVersion As IVersion = pWSE
                While Not ReconcileWithSelf(pVersion)
                    nStopEditing = nStopEditing + 1
                    If nStopEditing > 51 Then
                        Write2Log("StopEditing: edit session not stopped after n" & nStopEditing, True, -1, True, "")
                        Exit Sub
                    End If
                End While
            End While
        Catch ex As Exception
            Write2Log("StopEditing: n" & nStopEditing & " " & ex.ToString, True, -1, True, "")
        Finally
            ' Bit 2 of ProgDebugLevel turns on a timing entry that records how many retries were
            ' needed.
            If (ProgDebugLevel And 2) = 2 Then
                Write2Log("nStopEditing=" & nStopEditing, True, time_start, True, "")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reconciles the version against its own name, which brings in changes saved to that version
    ''' since editing began. Reconcile3 returns True when conflicts are found, so this function
    ''' returns True only for a conflict-free reconcile, and only then refreshes the version.
    ''' Exceptions are logged and count as failure.
    ''' </summary>
    Public Shared Function ReconcileWithSelf(ByVal pVersion As IVersion) As Boolean

        ReconcileWithSelf = False
        Try
            Dim pVersionEdit3 As IVersionEdit3
            pVersionEdit3 = pVersion
            ' The two False arguments mean it does not abort if there are conflicts and the child
            ' version does not win them.
            ReconcileWithSelf = Not pVersionEdit3.Reconcile3(pVersion.VersionName, False, False)
            If ReconcileWithSelf = True Then
                pVersion.RefreshVersion()
            End If
        Catch ex As Exception
            Write2Log("ReconcileWithSelf: " & ex.ToString, True, -1, True, "")
            ReconcileWithSelf = False
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when StopEditing, and the refresh for a versioned workspace, both complete
    ''' without throwing. StopEditing calls this in a loop and treats False as a cue to reconcile
    ''' and retry.
    ''' </summary>
    Public Shared Function TryToStopEditing(ByVal pWSE As IWorkspaceEdit, ByVal bSaveEdit As Boolean) As Boolean
        TryToStopEditing = False
        Try
            pWSE.StopEditing(bSaveEdit)
            ' Refreshing a versioned workspace after stopping lets other readers of the same
            ' version see its current state.
            If (TypeOf (pWSE) Is IVersion) Then
                Dim pVersion As IVersion
                pVersion = pWSE
                pVersion.RefreshVersion()
            End If
            TryToStopEditing = True
        Catch ex As Exception
            Write2Log("try2stopediting: " & ex.ToString, True, -1, True, "")
            TryToStopEditing = False
        End Try
    End Function

#End Region
#Region "pMap & pLayer functions"

    ''' <summary>
    ''' Binds each ApLayer to a map layer, trying the dataset name first, then the layer name, then
    ''' the alias. When pFWorkspace is given, it opens the entries that are still unbound from that
    ''' workspace instead. The count it returns includes only map matches, not layers opened from a
    ''' workspace. Any exception returns -1, even if some entries were already bound.
    ''' </summary>
    Public Shared Function GetPLayers(ByVal pMap As IMap, _
                                ByRef cApLayers As ApLayers, _
                                pApProgMgr As ApProgworkMgr, _
                                Optional pFWorkspace As IFeatureWorkspace = Nothing, _
                                Optional pRWorkspace As IRasterWorkspace2 = Nothing) As Integer
        Dim nproc As Integer
        Dim pApLayer As ApLayer
        Try
            Dim pLayer As ILayer
            For Each pApLayer In cApLayers.Values
                pLayer = pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, pApLayer.Name, "")
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.Name, False)
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.AliasName, False)
                If Not (pLayer Is Nothing) Then
                    pApLayer.pLayer = pLayer
                    nproc = nproc + 1
                End If
            Next

            If Not pFWorkspace Is Nothing Then

                For Each pApLayer In cApLayers.Values
                    ' Entries already bound to a map layer or to a table are skipped, so the
                    ' workspace only fills in gaps left by the map pass.
                    If pApLayer.pLayer Is Nothing AndAlso pApLayer.pTable Is Nothing Then

                        If pApLayer.LayerType = ApLayer.ApLayerType.Vector Then
                            Dim pFeatureClass As IFeatureClass
                            pFeatureClass = pApProgMgr.pUtils.OpenFeatureClass(pFWorkspace, pApLayer.Name)
                            If Not pFeatureClass Is Nothing Then
                                Dim pFeatureLayer As IFeatureLayer
                                pFeatureLayer = New FeatureLayer
                                pFeatureLayer.FeatureClass = pFeatureClass
                                ' Vector layers are named after the class alias, while raster
                                ' layers below are named after the configured ApLayer name.
                                pFeatureLayer.Name = pFeatureClass.AliasName
                                pApLayer.pLayer = pFeatureLayer
                            End If
                        ElseIf pApLayer.LayerType = ApLayer.ApLayerType.Raster Then
                            Dim pRasterDataset As IRasterDataset
                            ' The raster workspace is passed through as given, and may be Nothing
                            ' when the caller did not supply one.
                            pRasterDataset = pApProgMgr.pUtils.OpenRasterDataset(pApLayer.Name, "", pRWorkspace)
                            If Not pRasterDataset Is Nothing Then
                                Dim pRasterLayer As IRasterLayer
                                Dim pRaster As IRaster

                                pRasterLayer = New RasterLayer
                                ' The dataset's default raster is wrapped in a new RasterLayer, so
                                ' a raster layer is built only when the dataset opens.
                                pRaster = pRasterDataset.CreateDefaultRaster()
                                pRasterLayer.CreateFromRaster(pRaster)
                                pLayer = pRasterLayer
                                pLayer.Name = pApLayer.Name
                                pApLayer.pLayer = pLayer
                            End If
                        End If

                    End If

                Next

            End If

        Catch ex As Exception
            Write2Log("GetPLayers: " & ex.ToString, True, -1, True, "")
            nproc = -1
        End Try
        Return nproc
    End Function
    ''' <summary>
    ''' Performs only the map-matching pass of GetPLayers, using the same three-step lookup order.
    ''' It never opens data from a workspace, and it returns the number of bound entries, or -1
    ''' after a logged exception.
    ''' </summary>
    Public Shared Function GetpLayersViaFramework(ByVal pMap As IMap, _
                                    ByRef cApLayers As ApLayers, _
                                    ByVal pApProgMgr As ApProgworkMgr) As Integer


        Dim pLayer As ILayer
        Dim pApLayer As ApLayer
        Dim nproc As Integer
        Try

            For Each pApLayer In cApLayers.Values
                pLayer = pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, pApLayer.Name, "")
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.Name, False)
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.AliasName, False)
                If Not pLayer Is Nothing Then
                    pApLayer.pLayer = pLayer
                    nproc = nproc + 1
                End If
            Next
        Catch ex As Exception
            Write2Log("GetPLayersViaFramework: " & ex.ToString, True, -1, True, "")
            nproc = -1
        End Try
        Return nproc
    End Function

#End Region

    ''' <summary>
    ''' Returns the feature class named TONAME in pWorkspace if it already exists, without changing
    ''' its schema. Otherwise it creates one with the source schema, renamed fields and excluded
    ''' fields removed. Errors are logged, and a failed create returns Nothing.
    ''' </summary>
    Public Shared Function CopyFeatureClass(ByVal pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                            ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, _
                                            ByRef bExist As Boolean, _
                                            ByVal dParams As dCollection, _
                                            ByVal cExcludedFields As ApFields, _
                                            Optional ByVal pSpRefIn As ISpatialReference = Nothing) As IFeatureClass
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim ipFDs As IFeatureDataset = Nothing
        Dim ipFC As IFeatureClass
        Dim pFieldsEdit As IFieldsEdit
        Dim pClone As IClone
        Dim pGeoDataset As IGeoDataset
        Dim pParentFDs As IFeatureDataset
        Dim pField As ESRI.ArcGIS.Geodatabase.IField
        Dim pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit
        Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
        Dim pFieldsFC As IFields
        Dim pFieldsEd As IFields = Nothing
        Dim sFieldOutList As String = Nothing
        Dim index As Long
        Dim pTrnField As TrnField
        Dim cTrnFields As TrnFields = Nothing
        Dim sFDName As String
        Dim sConfigBase As String
        Dim sTONAME As String = "" 'new layer may have a re-named name 
        Dim apUtils As ApUtilsGen
        CopyFeatureClass = Nothing

        Try
            ' Uses the shared apProgMgr's utilities, so that manager must be set up before this is
            ' called.
            apUtils = apProgMgr.pUtils
            If Not dParams Is Nothing Then
                cTrnFields = dParams.GetValue("TRNFIELDS")
                ' An explicitly passed spatial reference takes precedence over the SPATIALREF
                ' entry in dParams.
                If pSpRefIn Is Nothing Then
                    pSpRefIn = dParams.GetValue("SPATIALREF")
                End If
                sTONAME = dParams.GetValueString("TONAME", "")
                sFDName = dParams.GetValueString("FDNAME", "")
                sConfigBase = dParams.GetValueString("CONFIGKEYWORD", "")
            End If
            ' Without TONAME, the target is named after the source alias, and that name is also
            ' what the existence check looks up.
            If sTONAME = "" Then sTONAME = pFeatureClass.AliasName
            pFeatureWorkspace = pWorkspace
            CopyFeatureClass = apUtils.OpenFeatureClass(pWorkspace, sTONAME)
            If CopyFeatureClass Is Nothing Then
                bExist = False

                pFields = pFeatureClass.Fields
                pClone = pFields
                ' Renames and deletions are made on a clone, so the source class's own field
                ' collection is never changed.
                pFieldsFC = pClone.Clone

                If Not (cTrnFields Is Nothing) Then
                    For Each pTrnField In cTrnFields
                        ' For example, an entry renaming A to B changes both the name and the
                        ' alias of field A in the clone to B.
                        index = pFieldsFC.FindField(pTrnField.FromField)
                        ' Names that are not found (-1) are skipped.
                        If index >= 0 Then
                            pField = pFieldsFC.Field(CInt(index))
                            If pTrnField.FromField <> pTrnField.ToField Then 'new slick way to change field names 10/17/07
                                pFieldEdit = pField
                                pFieldEdit.AliasName = pTrnField.ToField
                                pFieldEdit.Name = pTrnField.ToField
                            End If
                        End If
                    Next pTrnField
                End If

                pParentFDs = pFeatureClass.FeatureDataset
                If Not pParentFDs Is Nothing Then
                    ' A source that sits in a feature dataset steers the copy into a dataset of
                    ' the same base name, unless FDNAME overrides it.
                    If sFDName = "" Then sFDName = GetLayerBaseName(pParentFDs.Name)
                End If

                'CHECK IF THERE ARE EXCLUDED FIELDS TO REMOVE FROM FCFIELDS******
                pClone = pFieldsFC
                If Not cExcludedFields Is Nothing Then
                    If cExcludedFields.Count > 0 Then
                        ' Exclusions are looked up after the renames, so an excluded field has to
                        ' be named by its new name.
                        pFieldsEd = pClone.Clone
                        pFieldsEdit = pFieldsEd
                        For Each fld As ApField In cExcludedFields.Values
                            ' The found position is written back into the caller's ApField, which
                            ' leaves -1 there for names that are not present.
                            fld.index = pFieldsEd.FindField(fld.Name)
                            If fld.index >= 0 Then
                                pField = pFieldsEd.Field(fld.index)
                                pFieldsEdit.DeleteField(pField)
                            End If
                        Next
                    End If
                End If
                ' Without exclusions, the renamed clone is cloned once more, so the create call
                ' always receives its own field collection.
                If pFieldsEd Is Nothing Then
                    pFieldsEd = pClone.Clone
                End If
                If sFDName <> "" Then
                    ipFDs = apUtils.GetDatasetByName(0, apUtils.GetWorkspacePath(pWorkspace, Nothing, ""), "", _
                                                     sFDName, ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureDataset, _
                                                     pWorkspace)

                    'CHECK IF FeatureDATASET EXISTS?????********
                    If ipFDs Is Nothing Then
                        bExist = False
                        ' A new dataset falls back to the source dataset's spatial reference only
                        ' when no reference came from the argument or from dParams.
                        If pSpRefIn Is Nothing AndAlso Not pParentFDs Is Nothing Then
                            pGeoDataset = pParentFDs
                            pSpRefIn = pGeoDataset.SpatialReference
                        End If
                        ipFDs = pFeatureWorkspace.CreateFeatureDataset(sFDName, pSpRefIn)
                    End If
                    If ipFDs Is Nothing Then
                        ' If the dataset cannot be found or created, the function returns Nothing
                        ' with bExist False.
                        Exit Function
                    End If

                    bExist = False

                    ' The new class keeps the source's class and extension IDs, feature type and
                    ' shape field name, with the configuration keyword taken from dParams.
                    ipFC = ipFDs.CreateFeatureClass(sTONAME, pFieldsEd, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, _
                                                    pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sConfigBase)
                    CopyFeatureClass = ipFC
                Else
                    bExist = False

                    ipFC = pFeatureWorkspace.CreateFeatureClass(sTONAME, pFieldsEd, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, _
                                                                pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sConfigBase)
                    CopyFeatureClass = ipFC
                End If
            Else
                ' bExist True marks a reused class whose schema was left unchanged, so the caller
                ' can tell a reuse from a fresh create.
                bExist = True
            End If

        Catch ex As Exception
            ' A failure before a class was found or created leaves the result as Nothing.
            Write2Log("CopyFeatureClass: " & ex.ToString, True, -1, True, "")
        End Try
    End Function
    ''' <summary>
    ''' Follows the same steps as CopyFeatureClass for the existence check, renames and exclusions,
    ''' but always creates the new class directly in the workspace. No feature dataset is looked up
    ''' or created, even when FDNAME is set or the source sits inside one.
    ''' </summary>
    Public Shared Function CopyFeatureClassRoot(ByVal pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                            ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, _
                                            ByRef bExist As Boolean, _
                                            ByVal dParams As dCollection, _
                                            ByVal cExcludedFields As ApFields, _
                                            Optional ByVal pSpRefIn As ISpatialReference = Nothing) As IFeatureClass
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim ipFC As IFeatureClass
        Dim pFieldsEdit As IFieldsEdit
        Dim pClonefc As IClone
        Dim pField As ESRI.ArcGIS.Geodatabase.IField
        Dim pFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit2
        Dim pFields As IFields
        Dim pFieldsFC As IFields
        Dim pFieldsEd As IFields = Nothing
        Dim sFieldOutList As String = Nothing
        Dim index As Long
        Dim pTrnField As TrnField
        Dim cTrnFields As TrnFields = Nothing
        Dim sFDName As String
        Dim sConfigBase As String
        Dim sTONAME As String = "" 'new layer may have a re-named name 
        Dim apUtils As ApUtilsGen
        CopyFeatureClassRoot = Nothing

        Try
            apUtils = apProgMgr.pUtils
            If Not dParams Is Nothing Then
                cTrnFields = dParams.GetValue("TRNFIELDS")
                If pSpRefIn Is Nothing Then
                    pSpRefIn = dParams.GetValue("SPATIALREF")
                End If
                sTONAME = dParams.GetValueString("TONAME", "")
                sFDName = dParams.GetValueString("FDNAME", "")
                sConfigBase = dParams.GetValueString("CONFIGKEYWORD", "")
            End If
            If sTONAME = "" Then sTONAME = pFeatureClass.AliasName
            pFeatureWorkspace = pWorkspace
            CopyFeatureClassRoot = apUtils.OpenFeatureClass(pWorkspace, sTONAME)
            If CopyFeatureClassRoot Is Nothing Then
                bExist = False

                pFieldsFC = pFeatureClass.Fields
                pClonefc = pFieldsFC
                ' This is the clone that gets renamed, so the source class's fields are left as
                ' they were.
                pFields = pClonefc.Clone

                If Not (cTrnFields Is Nothing) Then
                    For Each pTrnField In cTrnFields
                        index = pFields.FindField(pTrnField.FromField)
                        ' Names that are not found are skipped.
                        If index >= 0 Then
                            pField = pFields.Field(CInt(index))
                            If pTrnField.FromField <> pTrnField.ToField Then 'new slick way to change field names 10/17/07
                                pFieldEdit = pField
                                pFieldEdit.AliasName = pTrnField.ToField
                                pFieldEdit.Name = pTrnField.ToField
                            End If
                        End If
                    Next pTrnField
                End If

                'CHECK IF THERE ARE EXCLUDED FIELDS TO REMOVE FROM FCFIELDS******
                pClonefc = pFields
                If Not cExcludedFields Is Nothing Then
                    If cExcludedFields.Count > 0 Then
                        pFieldsEd = pClonefc.Clone
                        pFieldsEdit = pFieldsEd
                        For Each fld As ApField In cExcludedFields.Values
                            ' As in CopyFeatureClass, the position found is stored back into the
                            ' caller's ApField, and the match is made against the renamed names.
                            fld.index = pFieldsEd.FindField(fld.Name)
                            If fld.index >= 0 Then
                                pField = pFieldsEd.Field(fld.index)
                                pFieldsEdit.DeleteField(pField)
                            End If
                        Next
                    End If
                End If
                If pFieldsEd Is Nothing Then
                    pFieldsEd = pClonefc.Clone
                End If

                bExist = False
                ' The new class is created at the workspace root using the source's class IDs,
                ' feature type and shape field name.
                ipFC = pFeatureWorkspace.CreateFeatureClass(sTONAME, pFieldsEd, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, _
                                                pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sConfigBase)

                CopyFeatureClassRoot = ipFC
            Else
                ' The class already existed, so it is returned as it stands, with bExist telling
                ' the caller that no new schema was made.
                bExist = True
            End If
        Catch ex As Exception
            Write2Log("CopyFeatureClassRoot: " & ex.ToString, True, -1, True, "")
        End Try
    End Function
#End Region
End Class
