' Builds a zipped download of the features picked by key values on a map's layers. doDownload
' resolves the configured download layers and creates a dated folder below TargetPath. It copies
' each key layer's matching rows into a shapefile or personal geodatabase workspace. It then
' copies rows of associated layers, found either by the same key values or by intersecting the key
' features' merged geometry, and clips associated rasters to that geometry. The folder is zipped
' by an external program, ReturnURL is pointed at the archive, and status and debug entries are
' written into htParams, which is also returned.
Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ArcHydroOp

#Region "ArcHydro Implementations"


#Region "Download"
    ''' <summary>
    ''' KeyLayers lists the layers to download, each with a key field, key values placed inside an
    ''' SQL IN list, excluded fields and associated layers. htParams supplies ApDebug, XMLCONFIG,
    ''' OUTTYPE and WithRecordsOnly. It receives RETURNCODE (0 or -1), RETURNMSG and debug entries,
    ''' and the same table is returned. TargetPath is only read, while ReturnURL is rewritten to the
    ''' archive's address.
    ''' </summary>
    Public Function doDownload(ByVal pMap As IMap, ByVal KeyLayers As ApWebLayers, ByRef TargetPath As String, ByRef ReturnURL As String, ByVal htParams As Hashtable) As Hashtable
        Const procName As String = "ArcHydroOp.doDownload"
        Dim pApLayers As ApLayers, pSpatialRef As ISpatialReference, DebugLevel As Integer
        ' Ticks are 100-nanosecond units. The start time feeds the elapsed-time log and the
        ' duration entry in Finally, where 10000000 ticks make one second.
        Dim startTime As Long = System.DateTime.Now.Ticks
        Dim bTopoChecked As Boolean, pFeCursor As IFeatureCursor = Nothing

        Dim pNewEnvelope As IEnvelope
        Dim pGeometry As IGeometry
        Dim pPolyline As IPolyline
        Dim pMultiPoint As IMultipoint
        Dim pPoints As IPointCollection

        Dim apdFields As ApFields
        Dim pFeCur1 As IFeatureCursor
        Dim pQueryFilter As IQueryFilter
        Dim pSpatialFilter As ISpatialFilter
        Dim sDateTime, sStatus, sMsg, sWorkDir, sDownloadDir As String
        Dim pFeature As IFeature
        Dim pApWebLayer As ApWebLayer
        Dim pApLayer, pApLayer1 As ApLayer
        Dim pWkSpcEd As IWorkspaceEdit

        Dim pFeatureClass As IFeatureClass
        Dim pWorkSpace As IWorkspace
        Dim ptarget As IFeatureClass, pGeometryCollection As IGeometry, pGeo As IGeometry
        Dim sa() As String
        Dim pRWorkspace As IRasterWorkspace
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim otherFeatureLayers As Boolean = False
        Dim bKeyField As Boolean = False
        Dim pAWL As ApWebLayer
        Dim pApLayerTmp As ApLayer
        Dim pPt As IPoint
        Dim pFea As IFeature
        Dim pFl As IFeatureLayer
        Dim pfcTgtOth As IFeatureClass
        Dim pFc1 As IFeatureClass
        Dim nHasKeyFields As Boolean
        Dim iMethod As Integer = 0
        Dim pTbl As ITable
        Dim sParentName As String
        Dim sValue() As String

        Dim pDict As New Hashtable
        Dim XMLConfig, sFCNodeName As String
        Dim pgt As ESRI.ArcGIS.Geometry.esriGeometryType
        Try
            Try
                ' DebugLevel is a bit mask: bit 8 turns on detailed logging and debug entries in
                ' htParams, and bit 1 logs the elapsed time at the end. Any failure reading it
                ' falls back to 0, which means no debugging.
                DebugLevel = ApConfigBasic.HashtableGetInteger(htParams, "ApDebug", 0)
            Catch ex As Exception
                DebugLevel = 0
            End Try
            Dim pApProgSubMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            apdFields = New ApFields
            'added XMLCONFIG
            XMLConfig = ApConfigBasic.HashtableGetString(htParams, "XMLCONFIG", "")
            sFCNodeName = pApProgSubMgr.ConfigNodeName(XMLConfig)

            Try
                ' OUTTYPE picks the output format. 0, or a missing or unconvertible value, writes
                ' shapefiles into the dated folder. Any other number writes one personal
                ' geodatabase named after that folder.
                iMethod = htParams("OUTTYPE")
            Catch ex As Exception
                iMethod = 0
            End Try
            Dim bCheckKeyValueOnly As Integer
            Try
                ' A nonzero WithRecordsOnly skips creating an associated layer's output when its
                ' query finds no rows. By default an empty output class is still created.
                bCheckKeyValueOnly = htParams("WithRecordsOnly")
            Catch ex As Exception
                bCheckKeyValueOnly = 0
            End Try
            Dim iKeyLayerCount As Integer = KeyLayers.Count
            ' The target path gets a trailing backslash so folder names can be appended. For
            ' example, TargetPath C:\out gives work folder C:\out\Download\ and, for a time stamp
            ' text T, download folder C:\out\Download\dT\.
            Dim sTarget As String = IIf(TargetPath.EndsWith("\"), TargetPath, TargetPath & "\")
            sWorkDir = sTarget & "Download\"
            ApConfigWork.MakeSureDirectoryPathExists(sWorkDir)
            ' The "d" prefix plus the current time names the download folder, the geodatabase and
            ' the zip archive, so all three share one stamp.
            sDateTime = "d" & ApConfigBasic.GetDateTimeAsString(System.DateTime.Now, True, 0, 0, 0, 0, 0, 0, 0)
            sDownloadDir = sWorkDir & sDateTime & "\"
            ApConfigWork.MakeSureDirectoryPathExists(sDownloadDir)

            If (DebugLevel And 8) = 8 Then
                ApConfigBasic.HashtableAddValue(htParams, "LayerCount=", iKeyLayerCount, False)
                ApConfigBasic.HashtableAddValue(htParams, "AppPath=", ApConfig.AppPath, False)
            End If
            ' Layer definitions come from the DownloadLayers node under the DBDownload function of
            ' the configuration node chosen by XMLCONFIG.
            Dim pLayers As XmlNode = pApProgSubMgr.GetFunctionParamNode(sFCNodeName, "DBDownload", ApConfigWork.K_LayersNode & "[@TagName='DownloadLayers']", "", "")
            If Not pLayers Is Nothing Then
                pApLayers = ApConfigWork.apProgMgr.GetApLayers(pLayers, "TagName")
                If (DebugLevel And 8) = 8 Then
                    ApConfig.Write2Log("(pMap is Nothing)=" & (pMap Is Nothing), True, startTime, True, "", Nothing)
                    If Not pMap Is Nothing Then
                        ApConfig.Write2Log("(pMap.LayerCount)=" & pMap.LayerCount, True, startTime, True, "", Nothing)
                    End If
                End If
                ' The vector and raster source workspaces come from the same DBDownload
                ' configuration. A missing one is only logged when bit 8 is set, and GetPLayers
                ' then binds the configured layers to the map or to these workspaces.
                s = pApProgSubMgr.GetFunctionParam(sFCNodeName, "DBDownload", ApConfigWork.K_VectorLocation, "", "")
                pFeatureWorkspace = pApProgSubMgr.pUtils.OpenVectorWorkSpace(s, 0)
                If (DebugLevel And 8) = 8 AndAlso pFeatureWorkspace Is Nothing Then ApConfig.Write2Log("DoDownload: vector workspace " & s & " is nothing. Check " & ApConfigWork.K_VectorLocation & " in the XML.", False, -1, True, "", Nothing)
                s = pApProgSubMgr.GetFunctionParam(sFCNodeName, "DBDownload", ApConfigWork.K_RasterLocation, "", "")
                pRWorkspace = pApProgSubMgr.pUtils.OpenRasterWorkspace(s)
                If (DebugLevel And 8) = 8 AndAlso pRWorkspace Is Nothing Then ApConfig.Write2Log("DoDownload: raster workspace " & s & " is nothing. Check " & ApConfigWork.K_RasterLocation & " in the XML.", False, -1, True, "", Nothing)

                iKeyLayerCount = ApConfig.GetPLayers(pMap, pApLayers, pApProgSubMgr, pFeatureWorkspace, DirectCast(pRWorkspace, IRasterWorkspace2))
                For Each pApLayer In pApLayers.Values
                    ' Each resolved layer is also stored in htParams under its tag name, so the
                    ' caller receives the layer objects along with the status entries.
                    HashtableAddValue(htParams, pApLayer.TagName, pApLayer, False)

                    ' added the debug information
                    If (DebugLevel And 8) = 8 Then
                        ApConfig.Write2Log("(oApLayer.pLayer is Nothing)=" & (pApLayer.pLayer Is Nothing) & " " _
                                    & pApLayer.TagName & " , " _
                                    & pApLayer.Name & ", " _
                                    & pApLayer.AliasName, True, startTime, True, "", Nothing)
                    End If
                Next
            Else
                ' The missing node is reported to the caller through htParams.
                HashtableAddValue(htParams, "DownloadLayersNotDefined", "DownloadLayers XML Node is not defined", False)
            End If
            pSpatialRef = pMap.SpatialReference

            Dim pVMFldr As String
            Dim pTargetFC As IFeatureClass, outFeatureClass As IFeatureClass
            ' The map extent is doubled in width and height about its centre, because Expand with
            ' asRatio True scales by the factors. For example, a 100 by 50 extent becomes 200 by
            ' 100. That envelope then sets the XY domain of the spatial reference read from the
            ' map.
            pNewEnvelope = ApConfigWork.pApProgMgr.pUtils.GetMapExtent(pMap)
            pNewEnvelope.Expand(2, 2, True)

            ' The SpatialFilter is used here only through its where clause, as a plain query
            ' filter for the key features.
            pQueryFilter = New SpatialFilter
            pSpatialRef.SetDomain(pNewEnvelope.XMin, pNewEnvelope.XMax, pNewEnvelope.YMin, pNewEnvelope.YMax)
            ' One output workspace is created per request and shared by every key layer and
            ' associated layer written below.
            If iMethod = 0 Then
                pWorkSpace = ApHydroConfig.CreateShapeWorkspace(sDownloadDir)
            Else
                pWorkSpace = ApConfigWork.pApProgMgr.pUtils.CreateMDBWorkSpace(sDateTime & ".mdb", bTopoChecked, sDownloadDir)
                pWkSpcEd = pWorkSpace
            End If
            For Each pApWebLayer In KeyLayers.Values
                'process each layer in the weblayer
                pApLayer = pApLayers.GetApLayerByTagName(pApWebLayer.LayerName)
                If pApLayer Is Nothing Then _
                    pApLayer = pApLayers.GetApLayerByName(pApWebLayer.LayerName)
                If (DebugLevel And 8) = 8 Then ApConfig.Write2Log("Key layer: " & pApWebLayer.LayerName & " Is Nothing " & (pApLayer Is Nothing), False, -1, True, "", Nothing)
                If Not pApLayer Is Nothing Then
                    pFl = pApLayer.pLayer
                    If Not pFl Is Nothing Then
                        pFeatureClass = pFl.FeatureClass
                        ' Excluded field names become optional string ApField entries that are
                        ' handed to the copy routines. When there are none, Nothing is passed
                        ' instead of an empty list.
                        sa = pApWebLayer.GetExcludedFields
                        If Not sa Is Nothing AndAlso sa.Length > 0 Then
                            apdFields = New ApFields
                            Dim pApField1 As ApField
                            For Each s In sa
                                pApField1 = apdFields.Create(s, ApField.ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString)
                                apdFields.Add(pApField1, pApField1.TagName)
                            Next
                        Else
                            apdFields = Nothing
                        End If
                        If iMethod = 0 Then
                            ' The target class is created before any rows are read. In shapefile
                            ' mode pDict goes to this copy and later to CopyRow2Table, so both
                            ' calls share it. Geodatabase mode passes Nothing instead.
                            pfcTgtOth = ApHydroConfig.CopyFeatureClass2ShapeFile(pFeatureClass, pWorkSpace, bTopoChecked, pDict, Nothing, apdFields, "Shape")
                        Else
                            pfcTgtOth = ApConfig.CopyFeatureClassRoot(pFeatureClass, pWorkSpace, bTopoChecked, Nothing, apdFields, Nothing)
                            pDict = Nothing
                        End If
                        ' Key rows are selected by an SQL IN list. For example, KeyField HYDROID
                        ' with KeyValues 12,15 gives "HYDROID in (12,15)". The values are inserted
                        ' exactly as given, so text keys must arrive already quoted.
                        pQueryFilter.WhereClause = pApWebLayer.KeyField & " in (" & pApWebLayer.KeyValues & ")"
                        If (DebugLevel And 8) = 8 Then ApConfig.Write2Log("Where clause: " & pQueryFilter.WhereClause, False, -1, True, "", Nothing)

                        ' bKeyField decides whether the key features' geometry is merged. It
                        ' becomes True as soon as one associated layer has an empty key field or
                        ' is a raster, because such layers are later selected or clipped by shape
                        ' rather than by key.
                        bKeyField = False
                        'have to define here what are the solutions for layers that just have query 
                        'definitions in other feature layers or weblayers and that have to be found by finding
                        'which belong to the key polygon (e.g. FlowLocations in AWDB2 service, etc.)

                        If Not pApWebLayer.Layers Is Nothing AndAlso pApWebLayer.Layers.Count > 0 Then
                            For Each pAWL In pApWebLayer.Layers.Values
                                If (DebugLevel And 8) = 8 Then ApConfig.Write2Log("pApWeblayerR " & pAWL.LayerName, False, -1, True, "", Nothing)
                                If pAWL.KeyField = "" Then
                                    bKeyField = True
                                    Exit For
                                End If
                                If Not bKeyField Then
                                    pApLayerTmp = pApLayers.GetApLayerByTagName(pAWL.LayerName)
                                    If pApLayerTmp Is Nothing Then
                                        pApLayerTmp = pApLayers.GetApLayerByName(pAWL.LayerName)
                                    End If
                                    If Not pApLayerTmp Is Nothing Then
                                        If pApLayerTmp.LayerType = ApLayer.ApLayerType.ApRasterLayer Then
                                            bKeyField = True
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        ' These holders are reset for each key layer so geometry from an earlier
                        ' key layer is not carried into the next one. otherFeatureLayers turns
                        ' True only once a key feature is read, and associated layers are
                        ' processed only in that case.
                        otherFeatureLayers = False
                        pGeometryCollection = Nothing
                        pPolyline = Nothing
                        pMultiPoint = Nothing
                        pPoints = Nothing
                        pGeo = Nothing
                        Try
                            pgt = pFeatureClass.ShapeType
                            pSpatialRef = CType(pFeatureClass, IGeoDataset).SpatialReference
                            'now do a for each loop through the features with the where clause
                            pFeCursor = pFeatureClass.Search(pQueryFilter, False)
                            pFeature = pFeCursor.NextFeature
                            While Not pFeature Is Nothing
                                otherFeatureLayers = True
                                pGeometry = pFeature.Shape
                                Try
                                    ' Every key row is copied, whether or not geometry is merged.
                                    ' bTopoChecked only holds the copy result here and is set
                                    ' again before it is next tested.
                                    bTopoChecked = ApHydroConfig.CopyRow2Table(pfcTgtOth, pFeature, apdFields, pDict)
                                    If bKeyField Then
                                        Select Case pgt
                                            ' Polygons and polylines are merged with Union one at
                                            ' a time, and a failed union is ignored so the
                                            ' geometry merged so far is kept. Points are gathered
                                            ' into one multipoint. Other shape types add nothing,
                                            ' so pGeo stays Nothing for them.
                                            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                                                Try
                                                    If pGeometryCollection Is Nothing Then
                                                        pGeometryCollection = pGeometry
                                                    Else
                                                        pGeometryCollection = CType(pGeometryCollection, ITopologicalOperator).Union(pGeometry)
                                                    End If
                                                Catch ex As Exception
                                                End Try
                                            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                                                Try
                                                    If pPolyline Is Nothing Then
                                                        pPolyline = CType(pGeometry, IPolyline)
                                                    Else
                                                        pPolyline = CType(CType(pPolyline, ITopologicalOperator).Union(pGeometry), IPolyline)
                                                    End If
                                                Catch ex As Exception
                                                End Try
                                            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                                                If pMultiPoint Is Nothing Then
                                                    pMultiPoint = New MultiPoint
                                                    pPoints = CType(pMultiPoint, IPointCollection)
                                                End If
                                                pPt = CType(pGeometry, IPoint)
                                                pPoints.AddPoint(pPt)
                                            Case Else
                                        End Select
                                        'this gets the union of the merged polygons for the next step
                                    End If
                                Catch ex As Exception
                                    ' A failure on one key feature is logged, and the loop moves
                                    ' on to the next feature.
                                    ApConfig.Write2Log("doDownload,KeyFeature:" & ex.ToString, True, -1, True, "", Nothing)
                                End Try
                                pFeature = pFeCursor.NextFeature
                            End While
                            ' The cursor is set to Nothing after release so the outer Finally does
                            ' not release it a second time.
                            If Not pFeCursor Is Nothing Then
                                Marshal.ReleaseComObject(pFeCursor)
                                pFeCursor = Nothing
                            End If
                            If bKeyField Then
                                Select Case pgt
                                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                                        pGeo = pGeometryCollection
                                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                                        pGeo = pPolyline
                                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                                        pGeo = pMultiPoint
                                End Select
                            End If
                        Catch ex As Exception
                            ' A failure while reading the key layer is logged and the method
                            ' continues. otherFeatureLayers shows whether any feature was read
                            ' before the failure.
                            ApConfig.Write2Log("doDownload: " & ex.Message & ", " & ex.StackTrace, False, -1, True, "", Nothing)
                        End Try
                        If otherFeatureLayers AndAlso Not pApWebLayer.Layers Is Nothing AndAlso pApWebLayer.Layers.Count > 0 Then
                            For Each pAWL In pApWebLayer.Layers.Values
                                ' bKeyField is recomputed for each associated layer, so only a
                                ' layer with an empty key field uses the spatial search.
                                bKeyField = False
                                pApLayerTmp = pApLayers.GetApLayerByTagName(pAWL.LayerName)
                                If pApLayerTmp Is Nothing Then _
                                    pApLayerTmp = pApLayers.GetApLayerByName(pAWL.LayerName)
                                If Not pApLayerTmp Is Nothing Then
                                    If pAWL.KeyField = "" Then
                                        bKeyField = True
                                    End If
                                    If (DebugLevel And 8) = 8 Then ApConfig.Write2Log(pAWL.LayerName & ", oApLayerTmp Is Nothing=" & (pApLayerTmp Is Nothing), False, -1, True, "", Nothing)
                                    If Not pApLayerTmp.pLayer Is Nothing Then
                                        If pApLayerTmp.LayerType = ApLayer.ApLayerType.ApRasterLayer Then
                                            ' Rasters are clipped to the merged key geometry and
                                            ' written into the download folder under the layer's
                                            ' name.
                                            ApHydroConfig.ExtractRaster(CType(pApLayerTmp.pLayer, IRasterLayer).Raster, pGeo, sDownloadDir, pApLayerTmp.Name)
                                        Else
                                            pFl = pApLayerTmp.pLayer
                                            If Not pFl Is Nothing Then
                                                pFc1 = pFl.FeatureClass
                                                pSpatialRef = (CType(pFc1, IGeoDataset).SpatialReference)
                                                sa = pAWL.GetExcludedFields
                                                If Not sa Is Nothing AndAlso sa.Length > 0 Then
                                                    apdFields = New ApFields
                                                    Dim pApField1 As ApField
                                                    For Each s In sa
                                                        pApField1 = apdFields.Create(s, ApField.ApFieldMustExist.ApOptional, esriFieldType.esriFieldTypeString)
                                                        apdFields.Add(pApField1, pApField1.TagName)
                                                    Next
                                                Else
                                                    apdFields = Nothing
                                                End If


                                                'First Check the weblayer to see if the key field exists
                                                Try
                                                    ' A layer with a key field is queried on its own
                                                    ' field name but with the parent key layer's values.
                                                    ' For example, DRAINID with KeyValues 12,15 gives
                                                    ' "DRAINID in (12,15)". Without a key field, the
                                                    ' features that intersect the merged key geometry
                                                    ' are selected.
                                                    If Not bKeyField Then
                                                        pQueryFilter = New QueryFilter
                                                        pQueryFilter.WhereClause = pAWL.KeyField & " in (" & pApWebLayer.KeyValues & ")"
                                                        If (DebugLevel And 8) = 8 Then
                                                            ApConfig.Write2Log(pAWL.LayerName & " whereclause " & pQueryFilter.WhereClause, False, -1, True, "", Nothing)
                                                        End If
                                                        pFeCur1 = pFc1.Search(pQueryFilter, False)
                                                        pFea = pFeCur1.NextFeature
                                                    Else
                                                        pSpatialFilter = New SpatialFilter
                                                        pSpatialFilter.GeometryField = pFc1.ShapeFieldName
                                                        pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                                        pSpatialFilter.Geometry = pGeo
                                                        pFeCur1 = pFc1.Search(CType(pSpatialFilter, IQueryFilter), False)
                                                        pFea = pFeCur1.NextFeature
                                                    End If
                                                    ' bTopoChecked now means "create the output". It is
                                                    ' False only when WithRecordsOnly is set and the
                                                    ' first fetch returned nothing. That first feature
                                                    ' has already been fetched, so the copy loop starts
                                                    ' with it and no row is skipped.
                                                    bTopoChecked = True
                                                    If bCheckKeyValueOnly <> 0 And pFea Is Nothing Then
                                                        bTopoChecked = False
                                                    End If
                                                    'If the recordset is null, then do not create the new fc
                                                    If bTopoChecked Then
                                                        ' A new dictionary per associated layer gives each
                                                        ' shapefile target its own copy state. In
                                                        ' geodatabase mode the inserts run inside an edit
                                                        ' operation, which the Finally block below stops.
                                                        If iMethod = 0 Then
                                                            pDict = New Hashtable
                                                            ptarget = ApHydroConfig.CopyFeatureClass2ShapeFile(pFc1, pWorkSpace, bTopoChecked, pDict, Nothing, apdFields, Nothing)
                                                        Else
                                                            ptarget = ApConfig.CopyFeatureClassRoot(pFc1, pWorkSpace, bTopoChecked, Nothing, apdFields, Nothing)
                                                            pDict = Nothing
                                                            pWkSpcEd = pWorkSpace
                                                            pWkSpcEd.StartEditing(False)
                                                            pWkSpcEd.StartEditOperation()
                                                        End If
                                                        While Not (pFea Is Nothing)
                                                            bTopoChecked = ApHydroConfig.CopyRow2Table(ptarget, pFea, Nothing, pDict)
                                                            pFea = pFeCur1.NextFeature
                                                        End While
                                                    End If
                                                    If Not pFeCur1 Is Nothing Then
                                                        Marshal.ReleaseComObject(pFeCur1)
                                                        pFeCur1 = Nothing
                                                    End If
                                                Catch ex As Exception
                                                    ApConfig.Write2Log("doDownload,AssociatedLayer " & pAWL.LayerName & ": " & ex.ToString, True, -1, True, "", Nothing)
                                                    ' The error is rethrown after logging, so a failing
                                                    ' associated layer ends the whole download, and the
                                                    ' outer handler sets RETURNCODE to -1.
                                                    Throw
                                                Finally
                                                    If Not pFeCur1 Is Nothing Then
                                                        Marshal.ReleaseComObject(pFeCur1)
                                                        pFeCur1 = Nothing
                                                    End If
                                                    ' StopEditing(True) saves edits both on success and
                                                    ' when an exception passes through, so rows inserted
                                                    ' before a failure stay in the geodatabase.
                                                    If Not pWkSpcEd Is Nothing AndAlso pWkSpcEd.IsBeingEdited Then
                                                        pWkSpcEd.StopEditOperation()
                                                        pWkSpcEd.StopEditing(True)
                                                    End If
                                                End Try
                                            End If
                                        End If
                                    Else
                                        ' This is reached when the associated layer exists in the
                                        ' configuration but has no bound layer. It is logged,
                                        ' reported in htParams and skipped.
                                        ApConfig.Write2Log("ApWeblayer: " & pAWL.LayerName & " ApLayer or pLayer/pTable is nothing.", False, -1, True, "", Nothing)
                                        ApConfigBasic.HashtableAddValue(htParams, "AssociatedLayer:", "ApWeblayer: " & pAWL.LayerName & " ApLayer or pLayer/pTable is nothing.", False)
                                    End If
                                End If
                            Next
                        End If
                    Else
                        ' pApLayer is known to exist here; only its feature layer is missing.
                        ApConfig.Write2Log("DoDownload: Feature Layer is nothing for downloadable layer " & pApLayer.AliasName & ".", False, -1, True, "", Nothing)
                    End If
                End If
            Next
            ' The zip commands use relative names, so the current directory is set to the work
            ' folder first. This setting is process-wide and stays changed after the method
            ' returns.
            Directory.SetCurrentDirectory(sWorkDir)
            Try
                ' Shell waits, with no timeout, for the zip program to finish. If wzzip cannot be
                ' started, the exception switches to the zip command. Either command archives the
                ' dated folder recursively into a zip of the same name.
                Shell("wzzip.exe -rp " & sDateTime & ".zip  " & sDateTime, AppWinStyle.Hide, True, -1)
            Catch ex0 As Exception
                Shell("zip -r " & sDateTime & ".zip  " & sDateTime, AppWinStyle.Hide, True, -1)
            End Try
            ' The returned address gains a slash if needed, then Download/ and the archive name.
            ' For example, ReturnURL "out" becomes out/Download/dT.zip, which matches where the
            ' archive sits under TargetPath.
            ReturnURL = IIf(ReturnURL.EndsWith("/"), ReturnURL, ReturnURL & "/") & "Download/" & sDateTime & ".zip"
            ' Success is reported only after the archive step. Any exception above skips this
            ' line, and the Catch sets -1 together with the message and stack trace.
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", 0, False)
        Catch ex As Exception
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", -1, False)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ex.Message & ", " & ex.StackTrace, False)
            ApConfig.Write2Log("doDownload: " & ex.ToString, True, startTime, True, "", Nothing)
        Finally
            'Note: For downloading, the environmental variable 'TargetPath' should define the target directory
            If Not pFeCur1 Is Nothing Then
                Marshal.ReleaseComObject(pFeCur1)
                pFeCur1 = Nothing
            End If
            If Not pFeCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeCursor)
                pFeCursor = Nothing
            End If
            ' Bit 1 logs the class name with the elapsed time. Bit 8 adds a duration text to
            ' htParams, converting ticks to seconds with two decimals.
            If (DebugLevel And 1) = 1 Then ApConfig.Write2Log(_ClassName, True, startTime, True, "", Nothing)
            If (DebugLevel And 8) = 8 Then HashtableAddValue(htParams, "ArcHydroOp_ds:", ApConfigBasic.GetDSMsg(startTime, -1, 10000000, "0.00", "s"), False)
        End Try
        ' The caller gets back the same Hashtable that was passed in, now holding the status
        ' entries.
        Return htParams
    End Function

#End Region


#End Region

End Class
