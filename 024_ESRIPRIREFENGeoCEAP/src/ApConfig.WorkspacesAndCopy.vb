' Static ArcObjects helpers that find the nearest line feature to a point, open SDE workspaces,
' end edit sessions with retries, bind configured ApLayer entries to layers, and create a new
' feature class that takes its schema from an existing one. StopEditing calls TryToStopEditing in
' a loop and, after each failure, calls ReconcileWithSelf until it succeeds or the shared attempt
' count runs out. The string overload of OpenSDEWorkspace builds a PropertySet and hands it to the
' PropertySet overload. GetPLayers repeats the map lookup of GetpLayersViaFramework, then opens
' still-missing datasets from the given workspaces. Most failures are logged through Write2Log and
' returned as Nothing, False or -1 rather than rethrown, and the copy routines create only the
' empty feature class.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro

Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Returns the feature from fcLine whose curve lies nearest to pPoint, searching only features
    ''' that intersect a buffer of nSearchDist around the point. dAway is an output: on a match it
    ''' holds the smallest distance found. If no feature intersects the buffer, Nothing is returned
    ''' and dAway keeps the caller's value. An exception is logged and whatever feature was best so
    ''' far is still returned.
    ''' </summary>
    Public Shared Function GetClosestFeature(ByVal pPoint As IPoint, ByVal fcLine As IFeatureClass, _
    ByVal nSearchDist As Double, ByRef dAway As Double) As IFeature

        Dim pFeatCur As IFeatureCursor = Nothing
        Dim pClosestFeat As IFeature = Nothing

        Try

            ' The buffer polygon limits the candidates, so a line farther than about nSearchDist
            ' from the point is never considered, however few lines there are.
            Dim pRiverNetEnv As IGeometry = CType(pPoint, ITopologicalOperator).Buffer(nSearchDist)
            Dim pSpatialFilter As ISpatialFilter = New SpatialFilterClass
            pSpatialFilter.Geometry = pRiverNetEnv
            pSpatialFilter.GeometryField = fcLine.ShapeFieldName
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            Dim dDistAlongCurveTo As Double
            Dim bIsRightSide As Boolean
            Dim pPointTo As IPoint

            ' The starting minimum is a large sentinel, so the first feature examined always
            ' replaces it. For example, distances of 12.5, 3.0 and 7.1 leave the second feature as
            ' closest with dMinAway = 3.0.
            Dim dMinAway As Double = 999999999.0
            pFeatCur = fcLine.Search(pSpatialFilter, False)
            Dim pFeat As IFeature = pFeatCur.NextFeature

            While Not pFeat Is Nothing
                Dim pCurve As ICurve = CType(pFeat.Shape, ICurve)
                pPointTo = New PointClass
                ' The asRatio argument is False, so dAway comes back in map units. The
                ' esriNoExtension option measures only to the real ends of the curve. This call
                ' overwrites dAway for every feature examined, not only the closest one.
                pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pPointTo, dDistAlongCurveTo, dAway, bIsRightSide)
                If dAway < dMinAway Then
                    dMinAway = dAway
                    pClosestFeat = pFeat
                    ' A distance of zero cannot be beaten, so the scan stops early and the rest of
                    ' the cursor is skipped.
                    If dMinAway = 0 Then Exit While
                End If
                pFeat = pFeatCur.NextFeature
            End While
            ' After the loop dAway holds the distance to the last feature examined, so it is reset
            ' to the minimum. In the example above it would be 7.1 before this line and 3.0 after
            ' it.
            If Not pClosestFeat Is Nothing Then dAway = dMinAway

        Catch ex As Exception
            Write2Log("GetClosestFeature: " & ex.ToString, True, -1, True, "", Nothing)

        Finally
            ' The cursor is released in Finally so its COM resources are freed on both the normal
            ' path and the error path.
            If Not pFeatCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If
        End Try

        Return pClosestFeat

    End Function

    ''' <summary>
    ''' Opens an SDE workspace from connection properties through SdeWorkspaceFactory, passing 0 as
    ''' the parent window handle. Any failure is logged and Nothing is returned.
    ''' </summary>
    Public Shared Function OpenSDEWorkspace(ByVal pPropertySet As IPropertySet) As IWorkspace
        Dim ipWorkspace As IWorkspace

        Try
            Dim featureWorkspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory = New ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactoryClass
            ipWorkspace = featureWorkspaceFactory.Open(pPropertySet, 0)
        Catch ex As Exception
            Write2Log("OpenSDEWorkspace:" & ex.ToString, True, -1, True, "", Nothing)
            Return Nothing
        End Try
        Return ipWorkspace

    End Function
    ''' <summary>
    ''' Parses a delimited connection string into key/value pairs, copies each pair into a
    ''' PropertySet, and opens the workspace through the PropertySet overload. For example,
    ''' "A=1;B=2" becomes properties A and B.
    ''' </summary>
    Public Shared Function OpenSDEWorkspace(ByVal strProperties As String, _
                                            Optional ByVal Deliminator As String = ";", _
                                            Optional ByVal KeyValueSep As String = "=") As IWorkspace
        Dim hs As New Hashtable
        Dim psProperty As PropertySet
        Dim enumKV As DictionaryEntry
        Dim ipWorkspace As IWorkspace

        Try
            ' Empty separators fall back to the defaults, so a caller passing "" still gets ";"
            ' and "=" behaviour.
            If Deliminator = "" Then Deliminator = ";"
            If KeyValueSep = "" Then KeyValueSep = "="

            Dim connStr As Hashtable = ApConfigBasic.String2Hashtable(strProperties, Deliminator, KeyValueSep)

            psProperty = New PropertySet
            With psProperty
                For Each enumKV In connStr
                    ' Each key is converted to a string for the property name, and each value is
                    ' passed through as the object the parser produced.
                    .SetProperty(CStr(enumKV.Key), enumKV.Value)
                Next
            End With

            ipWorkspace = OpenSDEWorkspace(psProperty)

        Catch ex As Exception
            Write2Log("OpenSDEWorkspace: " & ex.ToString, True, -1, True, "", Nothing)
            Return Nothing
        End Try

        Return ipWorkspace

    End Function
    ''' <summary>
    ''' Each failed stop is followed by self-reconcile attempts. Failed stops and failed reconciles
    ''' both count toward n. Once n passes 51 the routine logs and returns, and the edit
    ''' session stays open. For example, one failed stop followed by 51 failed reconciles brings n
    ''' to 52 and exits.
    ''' </summary>
    Public Shared Sub StopEditing(ByVal pWSE As IWorkspaceEdit, ByVal bSaveEdits As Boolean)
        ' The start tick count is passed to the debug log entry written in Finally.
        Dim lTime As Long = Date.Now.Ticks
        Dim n As Integer = 0

        Try
            While Not TryToStopEditing(pWSE, bSaveEdits)
                n += 1
                If n > 51 Then
                    Write2Log("StopEditing: edit session not stopped after n" & n, True, -1, True, "", Nothing)
                    Exit Sub
                End If
                Dim pVersion As IVersion
                ' The edit object is cast to IVersion, so this reconcile path needs a versioned
                ' workspace. On any other workspace the cast throws, and the Catch below logs the
                ' error and ends the routine.
                pVersion = CType(pWSE, IVersion)
                While ReconcileWithSelf(pVersion) = False
                    n += 1
                    If n > 51 Then
                        Write2Log("StopEditing: edit session not stopped after n" & n, True, -1, True, "", Nothing)
                        Exit Sub
                    End If
                End While
            End While


        Catch ex As Exception
            Write2Log("StopEditing: n" & n & " " & ex.ToString, True, -1, True, "", Nothing)

        Finally
            ' Only bit 2 of ProgDebugLevel turns on the attempt-count entry. For example, level 6
            ' logs it and level 4 does too, but levels 1 and 5 do not.
            If (ProgDebugLevel And 2) = 2 Then
                Write2Log("nStopEditing=" & n, True, lTime, True, "", Nothing)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Reconciles the version against its own name to pick up changes saved by others before a stop
    ''' is retried. A True result from Reconcile3 means conflicts were detected, so it is negated,
    ''' and True here means a clean reconcile. The version is refreshed only after success, and an
    ''' exception counts as failure.
    ''' </summary>
    Public Shared Function ReconcileWithSelf(ByVal pVersion As IVersion) As Boolean
        Dim bGood As Boolean = False

        Try
            bGood = Not CType(pVersion, IVersionEdit3).Reconcile3(pVersion.VersionName, False, False)
            If bGood Then
                pVersion.RefreshVersion()
            End If

        Catch ex As Exception
            Write2Log("ReconcileWithSelf: " & ex.ToString, True, -1, True, "", Nothing)
            bGood = False

        End Try

        Return bGood

    End Function

    ''' <summary>
    ''' Stops the edit session and reports success instead of letting the error escape, so
    ''' StopEditing can loop on the result. A versioned workspace is refreshed after a successful
    ''' stop.
    ''' </summary>
    Public Shared Function TryToStopEditing(ByVal pWSE As IWorkspaceEdit, ByVal bSaveEdit As Boolean) As Boolean

        Dim bGood As Boolean = False

        Try
            pWSE.StopEditing(bSaveEdit)
            ' The TypeOf test skips the refresh for non-versioned workspaces, where a cast to
            ' IVersion would fail.
            If TypeOf pWSE Is IVersion Then
                CType(pWSE, IVersion).RefreshVersion()
            End If
            bGood = True

        Catch ex As Exception
            Write2Log("try2stopediting: " & ex.ToString, True, -1, True, "", Nothing)
            bGood = False

        End Try

        Return bGood

    End Function
    ''' <summary>
    ''' Binds each configured ApLayer to a map layer, trying the dataset name first, then the layer
    ''' name, then the alias name. The return value counts only these map matches, or -1 after an
    ''' exception; entries bound before the exception stay bound. When pFWorkspace is given, entries
    ''' still unbound are opened from the workspaces, and those new layers are not added to the map
    ''' or counted.
    ''' </summary>
    Public Shared Function GetPLayers(ByVal pMap As IMap, ByRef cApLayers As ApFramework.ApLayers, ByVal pApProgMgr As ApFramework.ApProgworkMgr, _
    Optional ByVal pFWorkspace As IFeatureWorkspace = Nothing, _
    Optional ByVal pRWorkspace As IRasterWorkspace2 = Nothing) As Integer

        Dim aryLayerNames As ArrayList ' keeps track of layers that have already been retrieved so that they are not retrieved again
        Dim nLoaded As Integer
        Try
            For Each pApLayer As ApFramework.ApLayer In cApLayers.Values
                Dim pLayer As ILayer
                pLayer = pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, pApLayer.Name, "")

                If pLayer Is Nothing Then
                    pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.Name, False)
                End If
                If pLayer Is Nothing Then
                    pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.AliasName, False)
                End If

                If Not pLayer Is Nothing Then
                    pApLayer.pLayer = pLayer
                    nLoaded += 1
                End If
            Next

            If Not pFWorkspace Is Nothing Then ' look for table datasets not in pLayers collection

                For Each pApLayer As ApFramework.ApLayer In cApLayers.Values

                    ' Entries that already have a layer, or that were given a table, are skipped,
                    ' so nothing already resolved is replaced.
                    If Not pApLayer.pLayer Is Nothing OrElse Not pApLayer.pTable Is Nothing Then GoTo NextPApLayer

                    If pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.Featureclass Then 'datasetname is the featureclass name

                        Dim fc As IFeatureClass
                        fc = pApProgMgr.pUtils.OpenFeatureClass(pFWorkspace, pApLayer.Name)

                        If Not fc Is Nothing Then
                            Dim pFLayer As IFeatureLayer = New FeatureLayer
                            pFLayer.FeatureClass = fc
                            ' The new layer object is created in memory only and is named after
                            ' the class alias.
                            pFLayer.Name = fc.AliasName
                            pApLayer.pLayer = CType(pFLayer, ILayer)
                        End If
                    ElseIf pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.Raster Then
                        Dim pRaster As IRaster
                        ' Rasters are opened from pRWorkspace even though the branch is reached
                        ' only because pFWorkspace was given.
                        Dim pRDS As IRasterDataset = pApProgMgr.pUtils.OpenRasterDataset(pApLayer.Name, "", CType(pRWorkspace, IRasterWorkspace))
                        Dim pLayer As ILayer

                        If Not pRDS Is Nothing Then
                            Dim pRLayer As New RasterLayer
                            pRaster = pRDS.CreateDefaultRaster
                            ' CreateDefaultRaster gives a raster the layer can display. The layer
                            ' is then named with the configured name rather than the dataset's own
                            ' name.
                            CType(pRLayer, IRasterLayer).CreateFromRaster(pRaster)
                            pLayer = pRLayer
                            pLayer.Name = pApLayer.Name
                            pApLayer.pLayer = pLayer
                        End If
                    End If
' This is the jump target used to skip entries that are already resolved.
NextPApLayer:
                Next
            End If

        Catch ex As Exception
            Write2Log("GetPLayers: " & ex.ToString, True, -1, True, "", Nothing)
            nLoaded = -1

        End Try

        Return nLoaded

    End Function
    ''' <summary>
    ''' Does the same map lookup as the first pass of GetPLayers, with the same three-step name
    ''' order, count and -1 on error. It has no workspace fallback.
    ''' </summary>
    Public Shared Function GetpLayersViaFramework(ByVal pMap As IMap, ByRef cApLayers As ApFramework.ApLayers, ByVal pApProgMgr As ApFramework.ApProgworkMgr) As Integer
        Dim aryLayerNames As ArrayList ' keeps track of layers that have already been retrieved so that they are not retrieved again
        Dim nLoaded As Integer
        Try
            For Each pApLayer As ApFramework.ApLayer In cApLayers.Values
                Dim pLayer As ILayer
                pLayer = pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, pApLayer.Name, "")

                If pLayer Is Nothing Then
                    pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.Name, False)
                End If
                If pLayer Is Nothing Then
                    pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.AliasName, False)
                End If

                If Not pLayer Is Nothing Then
                    pApLayer.pLayer = pLayer
                    nLoaded += 1
                End If
            Next

        Catch ex As Exception
            Write2Log("GetPLayersViaFramework: " & ex.ToString, True, -1, True, "", Nothing)
            nLoaded = -1

        End Try

        Return nLoaded

    End Function

    ''' <summary>
    ''' Returns the target class at once, with bExist = True, if a class named sToName already opens
    ''' in pWorkspace; its schema is left untouched. Otherwise it clones the source fields, renames
    ''' and drops fields as configured, and creates an empty class. The class goes into a feature
    ''' dataset when one is named or the source has one, and at the workspace root otherwise.
    ''' dParams may supply TRNFIELDS, SPATIALREF, TONAME, FDNAME and CONFIGKEYWORD.
    ''' </summary>
    Public Shared Function CopyFeatureClass(ByVal pFeatureClass As IFeatureClass, ByVal pWorkspace As IWorkspace, ByRef bExist As Boolean, _
                ByVal dParams As PRIREFEN.ApFramework.dCollection, _
                ByVal cExcludedFields As PRIREFEN.ApFramework.ApFields, _
                Optional ByVal pSpRefIn As ISpatialReference = Nothing) As IFeatureClass
        Try
            Dim pFW As IFeatureWorkspace
            Dim pNewFC As IFeatureClass
            Dim pFds As IFeatureDataset = Nothing
            Dim pExtractedFDS As IFeatureDataset
            Dim strFDSName As String = ""
            Dim pTRNFields As PRIREFEN.ApFramework.TrnFields = Nothing
            Dim pField As PRIREFEN.ApFramework.TrnField

            Dim pClone As IClone
            Dim pFields As IFields
            Dim pFld As IField
            Dim pFldEdit As IFieldEdit = Nothing
            Dim nIndex As Long
            Dim sKeyword As String = ""
            Dim sToName As String = ""
            Dim sConfigKeyword As String = ""
            Dim pUtils As PRIREFEN.ApFramework.ApUtilsGen
            Dim pExtractedFields As IFields = Nothing
            Dim pEditFields As IFieldsEdit

            pUtils = ApConfigWork.apProgMgr.pUtils

            If Not dParams Is Nothing Then
                pTRNFields = CType(dParams.GetValue("TRNFIELDS"), PRIREFEN.ApFramework.TrnFields)
                ' An explicit pSpRefIn argument takes precedence over the SPATIALREF parameter.
                If pSpRefIn Is Nothing Then pSpRefIn = CType(dParams.GetValue("SPATIALREF"), ISpatialReference)

                sToName = CStr(dParams.GetValueString("TONAME", ""))
                strFDSName = CStr(dParams.GetValueString("FDNAME", ""))
                sConfigKeyword = CStr(dParams.GetValueString("CONFIGKEYWORD", ""))

            End If

            ' Without TONAME the target name is the source alias name. For example, a source
            ' aliased "Rivers" produces a target class "Rivers".
            If sToName = "" Then sToName = pFeatureClass.AliasName

            pFW = CType(pWorkspace, IFeatureWorkspace)
            pNewFC = pUtils.OpenFeatureClass(CType(pWorkspace, IFeatureWorkspace), sToName)

            If pNewFC Is Nothing Then
                bExist = False
                ' The fields are cloned so the renames below never change the source class's field
                ' collection.
                pClone = CType(pFeatureClass.Fields, IClone)
                pFields = CType(pClone.Clone, IFields)

                If Not pTRNFields Is Nothing Then
                    For Each pField In pTRNFields
                        nIndex = pFields.FindField(pField.FromField)
                        If nIndex >= 0 Then
                            pFld = pFields.Field(CInt(nIndex))
                            ' A rename changes both the name and the alias. Pairs whose FromField
                            ' equals ToField, or whose FromField is not found, are ignored.
                            If pField.FromField <> pField.ToField Then
                                pFldEdit = CType(pFld, IFieldEdit)
                                pFldEdit.AliasName = pField.ToField
                                pFldEdit.Name = pField.ToField
                            End If
                        End If
                    Next
                End If
                pFds = pFeatureClass.FeatureDataset
                ' FDNAME wins when it is given. Otherwise the source's own feature dataset name,
                ' reduced by GetLayerBaseName, is used, so the copy lands in a dataset with a
                ' matching name.
                If Not pFds Is Nothing AndAlso strFDSName = "" Then

                    strFDSName = GetLayerBaseName(pFds.Name)

                End If

                pClone = CType(pFields, IClone)
                ' Exclusions are applied to a second clone. Each ApField.index is overwritten with
                ' the found position, or a negative value when the field is absent.
                If Not cExcludedFields Is Nothing AndAlso (cExcludedFields.Count > 0) Then
                    pExtractedFields = CType(pClone.Clone, IFields)
                    pEditFields = CType(pExtractedFields, IFieldsEdit)

                    For Each pApFld As ApFramework.ApField In cExcludedFields.Values
                        pApFld.index = pExtractedFields.FindField(pApFld.Name)
                        If pApFld.index >= 0 Then
                            pFld = pExtractedFields.Field(pApFld.index)
                            pEditFields.DeleteField(pFld)
                        End If
                    Next
                End If
                ' With no exclusions, the renamed fields are cloned once more unchanged.
                If pExtractedFields Is Nothing Then pExtractedFields = CType(pClone.Clone, IFields)

                If Not strFDSName = "" Then
                    pExtractedFDS = CType(pUtils.GetDatasetByName(0, pUtils.GetWorkspacePath(pWorkspace, Nothing, ""), "", strFDSName, ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureDataset, pWorkspace), IFeatureDataset)
                    If pExtractedFDS Is Nothing Then
                        bExist = False
                        ' The spatial reference falls back to the source feature dataset's
                        ' reference only when no reference was supplied. It is used only when the
                        ' target dataset has to be created.
                        If pSpRefIn Is Nothing AndAlso Not pFds Is Nothing Then pSpRefIn = CType(pFds, IGeoDataset).SpatialReference
                        pExtractedFDS = pFW.CreateFeatureDataset(strFDSName, pSpRefIn)
                    End If

                    If Not pExtractedFDS Is Nothing Then
                        bExist = False
                        ' The class ID, extension class ID, feature type and shape field name come
                        ' from the source. If no dataset could be found or created, pNewFC stays
                        ' Nothing and is returned that way.
                        pNewFC = pExtractedFDS.CreateFeatureClass(sToName, pExtractedFields, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sConfigKeyword)
                    End If
                Else
                    bExist = False
                    pNewFC = pFW.CreateFeatureClass(sToName, pExtractedFields, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sConfigKeyword)
                End If
            Else
                bExist = True
            End If

            Return pNewFC

        Catch ex As Exception
            ' On failure Nothing is returned, and bExist may already have been set to False.
            Write2Log("CopyFeatureClass: " & ex.ToString, True, -1, True, "", Nothing)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Follows CopyFeatureClass but always creates the class at the workspace root. FDNAME is read
    ''' but ignored, and SPATIALREF, though read, is never passed on. The spatial reference
    ''' therefore comes from the cloned shape field. After an exception the method returns whatever
    ''' pNewFC held, which is Nothing unless the class was already opened or created.
    ''' </summary>
    Public Shared Function CopyFeatureClassRoot(ByVal pFeatureClass As IFeatureClass, ByVal pWorkspace As IWorkspace, ByRef bExist As Boolean, _
                ByVal dParams As PRIREFEN.ApFramework.dCollection, _
                ByVal cExcludedFields As PRIREFEN.ApFramework.ApFields, _
                Optional ByVal pSpRefIn As ISpatialReference = Nothing) As IFeatureClass
        Dim pNewFC As IFeatureClass = Nothing
        Try
            Dim pFW As IFeatureWorkspace
            Dim pFds As IFeatureDataset = Nothing
            Dim pExtractedFDS As IFeatureDataset
            Dim strFDSName As String = ""
            Dim pTRNFields As PRIREFEN.ApFramework.TrnFields = Nothing
            Dim pField As PRIREFEN.ApFramework.TrnField

            Dim pClone As IClone
            Dim pFields As IFields
            Dim pFld As IField
            Dim nIndex As Long
            Dim sKeyword As String = ""
            Dim sToName As String = ""
            Dim sConfigKeyword As String = ""
            Dim pUtils As PRIREFEN.ApFramework.ApUtilsGen
            Dim pExtractedFields As IFields = Nothing
            Dim pEditFields As IFieldsEdit

            pUtils = ApConfigWork.apProgMgr.pUtils

            If Not dParams Is Nothing Then
                pTRNFields = CType(dParams.GetValue("TRNFIELDS"), PRIREFEN.ApFramework.TrnFields)
                If pSpRefIn Is Nothing Then pSpRefIn = CType(dParams.GetValue("SPATIALREF"), ISpatialReference)

                sToName = CStr(dParams.GetValueString("TONAME", ""))
                strFDSName = CStr(dParams.GetValueString("FDNAME", ""))
                sConfigKeyword = CStr(dParams.GetValueString("CONFIGKEYWORD", ""))

            End If

            If sToName = "" Then sToName = pFeatureClass.AliasName

            pFW = CType(pWorkspace, IFeatureWorkspace)
            pNewFC = pUtils.OpenFeatureClass(CType(pWorkspace, IFeatureWorkspace), sToName)

            If pNewFC Is Nothing Then
                bExist = False
                pClone = CType(pFeatureClass.Fields, IClone)
                pFields = CType(pClone.Clone, IFields)

                If Not pTRNFields Is Nothing Then
                    For Each pField In pTRNFields
                        nIndex = pFields.FindField(pField.FromField)
                        If nIndex >= 0 Then
                            pFld = pFields.Field(CInt(nIndex))
                            If pField.FromField <> pField.ToField Then
                                ' The field edits here go through IFieldEdit2 rather than
                                ' IFieldEdit, but they still set the name and alias the same way.
                                Dim pFldEdit As IFieldEdit2 = CType(pFld, IFieldEdit2)
                                pFldEdit.AliasName = pField.ToField
                                pFldEdit.Name = pField.ToField
                            End If
                        End If
                    Next
                End If

                pClone = CType(pFields, IClone)
                If Not cExcludedFields Is Nothing AndAlso (cExcludedFields.Count > 0) Then
                    pExtractedFields = CType(pClone.Clone, IFields)
                    pEditFields = CType(pExtractedFields, IFieldsEdit)

                    For Each pApFld As ApFramework.ApField In cExcludedFields.Values
                        pApFld.index = pExtractedFields.FindField(pApFld.Name)
                        If pApFld.index >= 0 Then
                            pFld = pExtractedFields.Field(pApFld.index)
                            pEditFields.DeleteField(pFld)
                        End If
                    Next
                End If
                If pExtractedFields Is Nothing Then pExtractedFields = CType(pClone.Clone, IFields)

                bExist = False
                pNewFC = pFW.CreateFeatureClass(sToName, pExtractedFields, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sConfigKeyword)
            Else
                bExist = True
            End If

        Catch ex As Exception
            Write2Log("CopyFeatureClassRoot: " & ex.ToString, True, -1, True, "", Nothing)
        End Try

        Return pNewFC
    End Function
End Class
