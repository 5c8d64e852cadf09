' Gathers information from map layers for the hydro tools: layer lists and names, the combined
' extent of chosen features, small parts trimmed from multipart polygons, regression flow and year
' values from a watershed feature, and a 3D profile of a drainage line. Most shared methods use
' the htParams hashtable as both input and output. They read layer-to-ID and
' layer-to-feature-class tables from it and write results back under keys such as SelectedExtent,
' RegressionFlows and RegressionYears, plus RETURNCODE and RETURNMSG when something fails.
' GetExtentOfSelectedFeatures relies on both GetBoundingRect overloads: the ID-based one opens a
' cursor, and the cursor-based one folds its features into one envelope.
Imports System.IO
Imports System.Xml
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SpatialAnalyst
Imports SDF2XML
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ArcHydroOp
#Region "variables"
#End Region

#Region "User-accessible functions"
    ''' <summary>
    ''' Passes False to ApConfig.getLayersInMap and returns its list unchanged; any exception is
    ''' swallowed and the caller gets Nothing.
    ''' </summary>
    Public Function GetLayers(ByVal pMap As IMap) As ArrayList
        Try
            Return ApConfig.getLayersInMap(pMap, False)

        Catch ex As Exception
            GetLayers = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a comma-joined list of layer names, with no space after each comma, so layers A and B
    ''' give "A,B". Exceptions are appended to the same string instead of being thrown.
    ''' </summary>
    Public Function GetLayerNames(ByVal pMap As IMap) As String
        Dim tmpArrayList As ArrayList
        Dim LayerName As String
        Dim pLayer As Object
        Dim iCount As Integer = 0


        Try
            tmpArrayList = ApConfig.getLayersInMap(pMap, False)
            ' A layer that cannot be read as ILayer adds ", n. message", where n is the number of
            ' names joined so far. iCount is not advanced for it, and the loop carries on with the
            ' next layer.
            For Each pLayer In tmpArrayList
                Try
                    LayerName = DirectCast(pLayer, ILayer).Name
                    If iCount = 0 Then
                        GetLayerNames = LayerName
                    Else
                        GetLayerNames = GetLayerNames & "," & LayerName
                    End If
                    iCount = iCount + 1
                Catch exError As Exception
                    GetLayerNames = GetLayerNames & ", " & CStr(iCount) & ". " & exError.Message
                End Try
            Next



        Catch ex As Exception
            GetLayerNames = GetLayerNames & " " & ex.Message & ", " & ex.StackTrace
        End Try
    End Function

    ''' <summary>
    ''' Callers read the combined envelope of the listed features from htParams("SelectedExtent"),
    ''' not from the Boolean result. For each layer name, htParams must map that name to an Integer
    ''' array of object IDs and must hold "htLayerName2FC", a table from the same layer name to its
    ''' feature class.
    ''' </summary>
    Public Shared Function GetExtentOfSelectedFeatures(ByVal pMap As IMap, ByVal Layers() As String, ByVal htParams As Hashtable, Optional ByVal pFeatureWorkspace As IFeatureWorkspace = Nothing) As Boolean

        Dim lTicks = DateTime.Now.Ticks

        GetExtentOfSelectedFeatures = Nothing

        Try


            Dim intIDs() As Integer
            Dim pFeatureLayer As IFeatureLayer
            Dim pEnvelope As IEnvelope
            Dim pTotalEnvelope As IEnvelope
            Dim pFeatureClass As IFeatureClass
            Dim sLayerName As String
            Dim pGeoDataset As IGeoDataset
            Dim htLayerName2FC As Hashtable

            ' Layers that have no ID array, no feature class or a null shape type are skipped.
            ' Each envelope that remains is unioned into the first envelope found.
            For Each sLayerName In Layers
                intIDs = ApConfigBasic.HashtableGetValue(htParams, sLayerName, Nothing)

                If intIDs IsNot Nothing Then
                    htLayerName2FC = ApConfigBasic.HashtableGetValue(htParams, "htLayerName2FC", Nothing)
                    If htLayerName2FC IsNot Nothing Then
                        pFeatureClass = ApConfigBasic.HashtableGetValue(htLayerName2FC, sLayerName, Nothing)
                    End If

                    If pFeatureClass IsNot Nothing Then
                        pGeoDataset = pFeatureClass
                        If pFeatureClass.ShapeType <> esriGeometryType.esriGeometryNull Then
                            pEnvelope = GetBoundingRect(pFeatureClass, intIDs)
                            If pTotalEnvelope Is Nothing Then
                                pTotalEnvelope = pEnvelope
                            Else
                                pTotalEnvelope.Union(pEnvelope)
                            End If
                        End If
                    End If
                End If
            Next

            ' The union is tagged with the spatial reference of the last feature class that was
            ' processed, then projected into the map's spatial reference. If either reference is
            ' missing, the envelope keeps its own coordinates.
            If (Not pMap Is Nothing AndAlso Not pMap.SpatialReference Is Nothing AndAlso Not pTotalEnvelope Is Nothing AndAlso Not pGeoDataset.SpatialReference Is Nothing) Then
                pTotalEnvelope.SpatialReference = pGeoDataset.SpatialReference
                pTotalEnvelope.Project(pMap.SpatialReference)
            End If

            ' Written even when no feature matched, in which case SelectedExtent is stored as
            ' Nothing.
            ApConfigBasic.HashtableAddValue(htParams, "SelectedExtent", pTotalEnvelope)

        Catch ex As Exception
            ApConfig.Write2Log("GetExtentOfSelectedFeatures: " & ex.ToString())
        End Try


    End Function

    ''' <summary>
    ''' Fetches the given object IDs as a cursor and hands it to the cursor overload for the min/max
    ''' work. Recycling is False, so each feature returned is a separate object. Exceptions are
    ''' swallowed and give Nothing.
    ''' </summary>
    Public Shared Function GetBoundingRect(ByVal pFC As IFeatureClass, ByVal intIDs() As Integer) As IEnvelope
        Dim pFeatureCursor As IFeatureCursor = Nothing
        GetBoundingRect = Nothing

        Dim lTicks = DateTime.Now.Ticks

        Try
            If intIDs IsNot Nothing And intIDs.Length > 0 Then
                pFeatureCursor = pFC.GetFeatures(intIDs, False)
            End If
            GetBoundingRect = GetBoundingRect(pFeatureCursor)

        Catch ex As Exception

        Finally
            ' Releases the COM cursor here so that the geodatabase resources are freed on both the
            ' success path and the error path.
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try



    End Function
    ''' <summary>
    ''' Folds every feature in the cursor into one envelope. The first feature's shape decides the
    ''' method: points use their X and Y, and any other geometry uses its Envelope. Features with no
    ''' shape are skipped, and the cnt flag makes the first usable shape seed all four bounds. The
    ''' result carries no spatial reference.
    ''' </summary>
    Public Shared Function GetBoundingRect(ByRef featurecursor As IFeatureCursor) As IEnvelope
        Dim dblMinX As Double = Double.MaxValue
        Dim dblMinY As Double = Double.MaxValue
        Dim dblMaxX As Double = Double.MinValue
        Dim dblMaxY As Double = Double.MinValue

        Dim x As Double = 0.0, y As Double = 0.0, pGeometry As IGeometry
        GetBoundingRect = Nothing

        Dim pEnv As IEnvelope, pEnvelope As IEnvelope
        Dim lTicks = DateTime.Now.Ticks


        Try
            pEnv = New EnvelopeClass
            pEnvelope = New EnvelopeClass


            ' If the cursor is empty, reading Shape from Nothing throws; the catch logs it, and
            ' the fresh empty envelope created above is returned.
            Dim pFeature As IFeature = featurecursor.NextFeature
            pGeometry = pFeature.Shape
            Dim cnt As Integer = 0
            'only if the feature is a point
            If TypeOf pGeometry Is IPoint Then
                ' For points (1,5), (4,2) and (3,7), the loop ends with XMin 1, XMax 4, YMin 2 and
                ' YMax 7. A single point gives a zero-size envelope.
                While Not pFeature Is Nothing
                    pGeometry = pFeature.Shape
                    Dim pPoint As IPoint = pGeometry
                    If Not pGeometry Is Nothing Then
                        If cnt = 0 Then
                            dblMinX = pPoint.X
                            dblMaxX = pPoint.X
                            dblMinY = pPoint.Y
                            dblMaxY = pPoint.Y
                            cnt = cnt + 1
                        Else
                            x = pPoint.X
                            y = pPoint.Y
                            If x < dblMinX Then
                                dblMinX = x
                            End If
                            If x > dblMaxX Then
                                dblMaxX = x
                            End If

                            If y < dblMinY Then
                                dblMinY = y
                            End If

                            If y > dblMaxY Then
                                dblMaxY = y
                            End If
                        End If
                    End If
                    pFeature = featurecursor.NextFeature
                End While
                pEnv = New EnvelopeClass()
                pEnv.XMin = dblMinX
                pEnv.XMax = dblMaxX
                pEnv.YMin = dblMinY
                pEnv.YMax = dblMaxY
                Return pEnv
            End If


            ' Each feature's envelope extends the running bounds. For example, [0,2]x[0,1] and
            ' [1,3]x[-1,0.5] give X 0..3 and Y -1..1.
            While Not pFeature Is Nothing
                pGeometry = pFeature.Shape
                If Not pGeometry Is Nothing Then
                    pEnv = pGeometry.Envelope
                    If cnt = 0 Then
                        dblMinX = pEnv.XMin
                        dblMaxX = pEnv.XMax
                        dblMinY = pEnv.YMin
                        dblMaxY = pEnv.YMax
                        cnt = cnt + 1
                    Else
                        Dim xmax As Double
                        Dim ymax As Double
                        x = pEnv.XMin
                        y = pEnv.YMin
                        xmax = pEnv.XMax
                        ymax = pEnv.YMax
                        If x < dblMinX Then
                            dblMinX = x
                        End If
                        If y < dblMinY Then
                            dblMinY = y
                        End If
                        If xmax > dblMaxX Then
                            dblMaxX = xmax
                        End If

                        If ymax > dblMaxY Then
                            dblMaxY = ymax
                        End If

                    End If

                End If
                pFeature = featurecursor.NextFeature
            End While

            pEnv = New EnvelopeClass()
            pEnv.XMin = dblMinX
            pEnv.XMax = dblMaxX
            pEnv.YMin = dblMinY
            pEnv.YMax = dblMaxY

        Catch ex As Exception
            ApConfig.Write2Log("GetBoundingRect:" & ex.ToString())
        End Try

        Return pEnv

    End Function


    ''' <summary>
    ''' pPoly and pGeoCollection are two interface views of the same object passed in as pGeom.
    ''' Removing parts therefore changes the caller's geometry in place, and the method returns that
    ''' same object. With the default threshold of 0, no part can have an absolute area below it, so
    ''' nothing is removed.
    ''' </summary>
    Public Shared Function polygonCleanUpWithThreshold(ByVal pGeom As IGeometry, Optional ByVal dthresholdArea As Double = 0) As IGeometry
        'this function determines is any one small polygon within the overall polygon and removes it from the geometry - 
        'the smaller-polygons are determined using the thresholdarea value
        Dim pPoly As IPolygon
        Dim pGeoCollection As IGeometryCollection
        Dim i As Integer
        Dim removedcount As Long = 0

        Try
            removedcount = 0
            pPoly = pGeom
            pGeoCollection = pPoly

            ' A polygon with a single part is returned untouched, because dropping that part would
            ' leave nothing.
            If Not pGeoCollection.GeometryCount > 1 Then Return pPoly
            'check all the polygons within geometry- if it is less then specified min area- remove it from the geometry
            For i = (pGeoCollection.GeometryCount - 1) To 0 Step -1
                Dim pArea As IArea

                pArea = pGeoCollection.Geometry(i)
                If pArea.Area < dthresholdArea Then
                    removedcount = removedcount + 1
                End If
            Next i
            'if all the polygons in geometry would be removed - then do not perform cleanup
            If removedcount >= pGeoCollection.GeometryCount Then
                Return pPoly
            End If

            'perform cleanup
            For i = (pGeoCollection.GeometryCount - 1) To 0 Step -1
                Dim pArea As IArea

                pArea = pGeoCollection.Geometry(i)
                If Math.Abs(pArea.Area) < dthresholdArea Then
                    pGeoCollection.RemoveGeometries(i, 1)
                End If
            Next i
        Catch ex As Exception
            'If any errors occur Return the original polygon
            pPoly = pGeom
            ApConfig.Write2Log("Error in cleanup: " & ex.Message)
        End Try
        Return pPoly
    End Function

    ''' <summary>
    ''' Reads the flow fields listed in the configuration from watershed feature mOID. Each flow
    ''' value is stored under the field's name, and the value of the matching field named
    ''' &lt;name&gt;_YR is stored under the same name. The two tables go into htParams as
    ''' RegressionFlows and RegressionYears, and the same htParams is returned.
    ''' </summary>
    Public Shared Function GetRegressionFlowsandYears(ByVal pMap As IMap, ByVal mOID As Long, ByVal LayerName As String, ByVal htParams As Hashtable) As Hashtable
        Dim pRegFlw As IFeature
        Dim pGW As IFeatureClass
        Dim ipGWLayer As IFeatureLayer
        Dim lflow As Integer
        Dim lyr As Integer
        Dim bCheck As Boolean
        Dim pFld As ApField
        Dim pfields As ApFields
        Dim pXnode As XmlNode
        Dim strFlows As String
        Dim strYrs As String
        Dim fname As String
        Dim yrs As String
        Dim flows As New Hashtable
        Dim years As New Hashtable

        Try
            ' First looks the watershed layer up in the map, by LayerName as a layer name and then
            ' as a dataset name. When pMap is Nothing, bCheck stays False, which sends the lookup
            ' to the fallback below.
            If (pMap IsNot Nothing) Then
                ipGWLayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByName(pMap, LayerName)

                If ipGWLayer Is Nothing Then
                    ipGWLayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByDatasetName(pMap, LayerName)
                End If

                bCheck = True
                If ipGWLayer Is Nothing Then
                    bCheck = False
                ElseIf Not ipGWLayer.Valid Then
                    bCheck = False
                End If

            End If
            ' Falls back to the layer tagged "GlobalWatershed" in the ApLayers stored under
            ' htParams("TARGETLAYERS"). A missing or invalid layer here sets RETURNCODE to
            ' LayerNotFound.
            If Not bCheck Then
                bCheck = True
                'Try to get the watershed layer from htParams
                Dim pTargetLayers As ApLayers = ApConfigBasic.HashtableGetValue(htParams, "TARGETLAYERS", Nothing)

                If (pTargetLayers IsNot Nothing) Then

                    Dim pApLayerWatershed As ApLayer = pTargetLayers.GetApLayerByTagName("GlobalWatershed")

                    If (pApLayerWatershed IsNot Nothing) Then
                        ipGWLayer = pApLayerWatershed.pLayer
                    End If

                    If ipGWLayer Is Nothing Then
                        bCheck = False
                    ElseIf Not ipGWLayer.Valid Then
                        bCheck = False
                    End If
                Else
                    bCheck = False
                End If
            End If

            If Not bCheck Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "GetRegressionFlowsandYears: Watershed layer not found.")
                ApConfig.Write2Log("GetRegressionFlowsandYears: Watershed layer not found.")
                ' Exit Try skips the remaining steps but still returns htParams, so callers must
                ' check RETURNCODE.
                Exit Try
            End If

            pGW = ipGWLayer.FeatureClass
            pRegFlw = pGW.GetFeature(mOID)

            ' The list of flow fields comes from the Fields node tagged "Flows" under WshParams.
            ' If that node is missing, ConfigNodeNotFound is returned and no RegressionFlows entry
            ' is written.
            pXnode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "WshParams", ApConfigWork.K_Fields & "[@TagName='Flows']")

            If (pXnode Is Nothing) Then
                ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.ConfigNodeNotFound)
                ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", ApConfigBasic.EnumGetName(GetType(ApHydroConfig.EnumReturns), CStr(ApHydroConfig.EnumReturns.ConfigNodeNotFound) & ",WshParams"))
                ApConfig.Write2Log("GetRegressionFlowsandYears: ApFields(Flows) node not found.", True)
                Exit Try
            End If

            pfields = ApConfigWork.apProgMgr.GetApFields(pXnode)

            If (Not pfields Is Nothing) Then

                For Each pFld In pfields.Values

                    lflow = -1
                    lyr = -1
                    fname = ""

                    fname = pFld.Name

                    ' FindField returns -1 for a missing field. That field is skipped for flows or
                    ' years on its own, so a flow can be present without a year, or a year without
                    ' a flow.
                    lflow = pGW.FindField(fname)
                    lyr = pGW.FindField(fname & "_YR")

                    ' Null and empty values are left out, so each key in flows and years holds a
                    ' non-empty string taken from the feature.
                    If (lflow > -1 AndAlso Not IsDBNull(pRegFlw.Value(lflow))) Then
                        strFlows = CStr(pRegFlw.Value(lflow))
                        If strFlows <> "" Then
                            Call ApConfigBasic.HashtableAddValue(flows, fname, strFlows)
                        End If
                    End If

                    If (lyr > -1 AndAlso Not IsDBNull(pRegFlw.Value(lyr))) Then
                        strYrs = CStr(pRegFlw.Value(lyr))
                        If strYrs <> "" Then
                            Call ApConfigBasic.HashtableAddValue(years, fname, strYrs)
                        End If
                    End If

                Next
            End If


            ApConfigBasic.HashtableAddValue(htParams, "RegressionFlows", flows)
            ApConfigBasic.HashtableAddValue(htParams, "RegressionYears", years)

        Catch ex As Exception
            ' Any COM or cast failure, for example an mOID that does not exist, is reported as a
            ' Warning, not as an error code.
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.Warning)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "GetRegressionFlowsandYears: " & ex.Message)
            ApConfig.Write2Log("GetRegressionFlows " & ex.Message)

        End Try

        Return htParams
    End Function
#End Region

#Region "From ApPreprocess"
    ''' <summary>
    ''' Finds the 3D longest-flow-path feature whose DrainID equals lDRAINID and returns what
    ''' doZProfile builds from it. Bit 8 of htParams("ApDebug") adds a timing entry to htParams, and
    ''' bit 1 writes a timing log line.
    ''' </summary>
    Public Overloads Function Create3DLineProfile(ByVal pMap As IMap, ByVal lDRAINID As Long, ByVal htParams As Hashtable) As Hashtable

        Dim lTicks = DateTime.Now.Ticks
        Dim strLongestFlowPath3D As String = "LongestFlowPath3D"
        Dim strToolName As String = "LongestFlowPath3D"
        Dim bCheck As Boolean
        Dim iDebugLevel As Integer
        Dim pFeatureCursor As IFeatureCursor = Nothing

        Try
            Try
                iDebugLevel = ApConfigBasic.HashtableGetInteger(htParams, "ApDebug", 0)
            Catch ex As Exception
                iDebugLevel = 0
            End Try

            Create3DLineProfile = New Hashtable

            Dim pFeature As IFeature


            Dim ipProfileLayer As IFeatureLayer

            Dim apNode As Xml.XmlNode
            Dim pApLayers As ApLayers
            Dim pApLayer As ApLayer


            With ApConfigWork.apProgMgr
                'Get the configuration file node
                apNode = ApConfigWork.apProgMgr.GetFunctionParamNode(.ConfigNodeName, "WshParams", ApConfigWork.K_LayersNode & "[@TagName='ProfileLayers']")

                If apNode IsNot Nothing Then
                    'Use the node to create a datalayer object that handles this workspace
                    pApLayers = ApConfigWork.apProgMgr.GetApLayers(apNode, "TagName")

                    If (Not pApLayers Is Nothing) Then

                        ' Only the name of the last layer enumerated from the ProfileLayers node
                        ' is kept; without that node, the default name "LongestFlowPath3D" is
                        ' used.
                        For Each pApLayer In pApLayers.Values

                            strLongestFlowPath3D = pApLayer.Name

                        Next
                    End If
                End If
            End With

            ' The layer is tried four ways in turn: by the configured name and then the tool name
            ' as layer names, then both again as dataset names.
            ipProfileLayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByName(pMap, strLongestFlowPath3D, False)

            If ipProfileLayer Is Nothing Then
                ipProfileLayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByName(pMap, strToolName, False)
            End If
            If ipProfileLayer Is Nothing Then
                ipProfileLayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByDatasetName(pMap, strLongestFlowPath3D)
            End If
            If ipProfileLayer Is Nothing Then
                ipProfileLayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByDatasetName(pMap, strToolName)
            End If


            bCheck = True

            If ipProfileLayer Is Nothing Then
                bCheck = False
            ElseIf Not ipProfileLayer.Valid Then
                bCheck = False
            End If

            If bCheck Then

                Dim pFC1 As IFeatureClass
                Dim pQuery1 As IQueryFilter
                Dim p3DLineFeature As IFeature

                pFC1 = ipProfileLayer.FeatureClass
                pQuery1 = New QueryFilter
                ' The DrainID value is joined straight into the where clause as a number. Only the
                ' first matching feature is used.
                pQuery1.WhereClause = "DrainID=" & CStr(lDRAINID)
                pFeatureCursor = pFC1.Search(pQuery1, False)

                If (Not (pFeatureCursor Is Nothing)) Then
                    p3DLineFeature = pFeatureCursor.NextFeature

                    If (Not p3DLineFeature Is Nothing) Then
                        ' ShapeCopy hands doZProfile its own copy, so the profile work cannot
                        ' change the stored geometry. The hashtable that doZProfile returns
                        ' replaces the one created above.
                        Create3DLineProfile = doZProfile(p3DLineFeature.ShapeCopy, pMap, False, htParams)

                    Else

                        ApConfig.Write2Log("p3dlinefeature is nothing " & CStr(p3DLineFeature Is Nothing))

                        ' A missing feature is reported as a Warning telling the user to compute
                        ' the 3D line characteristics first. Exit Try goes straight to the Finally
                        ' block.
                        Call ApConfigBasic.HashtableAddValue(Create3DLineProfile, "RETURNCODE", ApHydroConfig.EnumReturns.Warning)
                        Call ApConfigBasic.HashtableAddValue(Create3DLineProfile, "RETURNMSG", "You need to compute first the characteristics associated to the 3D Line feature class " & strLongestFlowPath3D & ".")
                        Exit Try
                    End If

                End If

                ' The cursor is set to Nothing once released, so the Finally block does not
                ' release it a second time.
                If (Not pFeatureCursor Is Nothing) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                End If


            Else
                Call ApConfigBasic.HashtableAddValue(Create3DLineProfile, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound)
                Call ApConfigBasic.HashtableAddValue(Create3DLineProfile, "RETURNMSG", "Profile layer not found.")
                ApConfig.Write2Log("Create3DLineProfile: Profile layer not found.")
            End If

        Catch ex As Exception

            ' Exceptions are recorded in htParams under an "ERR: ..." key, not in the returned
            ' hashtable, which then holds no RETURNCODE.
            If (htParams Is Nothing) Then
                htParams = New Hashtable
            End If

            If (Not htParams Is Nothing) Then
                Call HashtableAddValue(htParams, "ERR: ApHydroServer.ApHydroFunctions.Create3DLineProfile", ex.Message)
            End If

        Finally
            ' The timing entry is added on every path, including errors. The logging call gets
            ' lTicks so that the elapsed time can be measured from the start of the method.
            If (iDebugLevel And 8) = 8 Then
                HashtableAddValue(htParams, "ds_Create3DLineProfile", ApConfigBasic.GetDSMsg(lTicks, -1, 10000000))
            End If

            If (iDebugLevel And 1) = 1 Then
                ApConfig.Write2Log("Create3DLineProfile: ", False, lTicks)
            End If

            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try

    End Function

#End Region

End Class
