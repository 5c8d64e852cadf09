' Loads display settings from layer files onto map layers, opens coverage feature classes, wraps
' editor sessions, converts coordinate units and tidies geometries for the shared ApConfig class.
' setApLayerRenders picks a .lyr file for each layer and passes it to setLayerRenderer, which may
' first copy that file from an alternate folder. getTypeName yields the class names that
' openAICoverage's type fallback matches, and openAICoverage opens its workspace through
' openAIWorkspace when none is given. startEditor and stopEditor are meant to be called as a pair
' around edits. Several helpers read the shared pApp, pMap and pDoc, so init should run before
' them.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Reflection
Partial Public Class ApConfig

    Inherits ApConfigWork

    ''' <summary>
    '''  Set map display for each layer according to the layer file information
    ''' </summary>
    ''' <param name="layerFilesPath">the path under which layer files sit</param>
    Public Shared Sub setApLayerRenders(ByVal apLayers As ApLayers, Optional ByVal layerFilesPath As String = "", Optional ByVal alternatePath As String = "")
        Dim aLayer As ApLayer, sLyrFile As String
        Dim bMakeDir As Boolean, sAppPath As String
        Try
            ' The application's own lyrfiles folder is both the default folder and the second
            ' place searched for each layer.
            sAppPath = AppPath() & "lyrfiles\"
            If layerFilesPath = "" Then
                layerFilesPath = sAppPath
            ElseIf Not DirExist(layerFilesPath) Then
                layerFilesPath = AppPath() & "lyrfiles\"
                MakeSureDirExist(layerFilesPath, bMakeDir)
            End If
            ' Guarantees a trailing backslash so file names can be appended directly.
            layerFilesPath = IIf(Right(layerFilesPath, 1) = "\", layerFilesPath, layerFilesPath & "\")
            For Each aLayer In apLayers.Values
                If Not aLayer.pLayer Is Nothing Then
                    ' Search order is alias name, then Name, then TagName, first in layerFilesPath
                    ' and then in the application folder; the first existing file wins.
                    sLyrFile = layerFilesPath & aLayer.AliasName & ".lyr"
                    If Not fileExist(sLyrFile, 0) Then
                        sLyrFile = layerFilesPath & aLayer.Name & ".lyr"
                        If Not fileExist(sLyrFile, 0) Then
                            sLyrFile = layerFilesPath & aLayer.TagName & ".lyr"
                            If Not fileExist(sLyrFile, 0) Then
                                sLyrFile = sAppPath & aLayer.AliasName & ".lyr"
                                If Not fileExist(sLyrFile, 0) Then
                                    sLyrFile = sAppPath & aLayer.Name & ".lyr"
                                    If Not fileExist(sLyrFile, 0) Then
                                        ' If no candidate exists, the last path tried is still
                                        ' passed on, so setLayerRenderer can try alternatePath for
                                        ' that file name.
                                        sLyrFile = sAppPath & aLayer.TagName & ".lyr"
                                    End If
                                End If
                            End If
                        End If
                    End If
                    setLayerRenderer(aLayer.pLayer, sLyrFile, Nothing, alternatePath)
                End If
            Next
        Catch ex As Exception
        End Try

        Exit Sub
    End Sub

    ''' <summary>
    ''' Copies the renderer, and for feature layers the first label class, from a layer file onto
    ''' pLayerIn; returns False when something fails, and True for layer types it does not handle.
    ''' </summary>
    Public Shared Function setLayerRenderer(ByVal pLayerIn As ILayer, ByVal fullFileName As String, Optional ByVal layerFile As IGxLayer = Nothing, Optional ByVal alternatePath As String = "") As Boolean
        Dim pLayer As IGeoFeatureLayer, pInLayer As IGeoFeatureLayer, sLayerName As String
        Dim pInRasterLayer As IRasterLayer, pRasterLayer As IRasterLayer, strTmp As String = ""
        Dim pImageServerLayer As IImageServerLayer, pImageSerLayerIn As IImageServerLayer
        Try

            ' A caller-supplied IGxLayer skips the file lookup entirely.
            If layerFile Is Nothing Then
                If Not fileExist(fullFileName) Then
                    ' When the file is missing but alternatePath exists, a file with the same name
                    ' there is copied into the expected location so later runs find it locally.
                    If DirExist(alternatePath) Then
                        alternatePath = IIf(Right(alternatePath, 1) <> "\", alternatePath & "\", alternatePath)
                        sLayerName = GetFileName(fullFileName, strTmp, , )
                        If fileExist(alternatePath & sLayerName) Then
                            Try
                                Dim fi As New IO.FileInfo(fullFileName)
                                ApConfigWork.MakeSureDirectoryPathExists(fi.DirectoryName)
                                IO.File.Copy(alternatePath & sLayerName, fullFileName)
                            Catch ex As Exception
                                ' If the copy fails (for example, the target folder cannot be
                                ' written), the alternate file is read in place instead.
                                fullFileName = alternatePath & sLayerName
                            End Try

                        End If
                    End If
                End If
                ' The layer file is opened by setting the path of a new GxLayer; layerFile.Layer
                ' then reads it.
                Dim pNewLayerObject As Object = New GxLayerClass
                layerFile = pNewLayerObject
                CType(layerFile, IGxFile).Path = fullFileName
            End If

            If layerFile Is Nothing Then
                Return False
            Else
                Try
                    If TypeOf pLayerIn Is FeatureLayer Then
                        pInLayer = CType(pLayerIn, IGeoFeatureLayer)
                        pLayer = CType(layerFile.Layer, IGeoFeatureLayer)
                        ' Nothing is copied onto a feature layer whose data source is broken.
                        If pInLayer.Valid Then
                            Dim pFRender As IFeatureRenderer, pURender As IUniqueValueRenderer
                            Dim nFldCount As Integer, pIAnnoPropColl As IAnnotateLayerPropertiesCollection
                            pFRender = pLayer.Renderer
                            ' A unique-value renderer is applied only if the target feature class
                            ' has the renderer's last value field, e.g. a renderer on "LANDUSE" is
                            ' skipped for a class without that field; other renderer types are
                            ' copied unconditionally.
                            If TypeOf pFRender Is IUniqueValueRenderer Then
                                pURender = CType(pFRender, IUniqueValueRenderer)
                                nFldCount = pURender.FieldCount
                                If nFldCount > 0 Then
                                    If pInLayer.FeatureClass.FindField(pURender.Field(nFldCount - 1)) >= 0 Then
                                        pInLayer.Renderer = pLayer.Renderer
                                    End If
                                End If
                            Else
                                pInLayer.Renderer = pLayer.Renderer
                            End If
                            ' Only the first annotation class of each layer is used: the target's
                            ' first class is renamed "Default" and takes the source's where
                            ' clause, label expression and text symbol.
                            pIAnnoPropColl = pLayer.AnnotationProperties
                            Dim pOutAnnoPropColl As IAnnotateLayerPropertiesCollection = pInLayer.AnnotationProperties
                            Dim pIAnnoProps As IAnnotateLayerProperties = Nothing
                            Dim pOutAnnoProps As IAnnotateLayerProperties = Nothing
                            Dim pLabeEngineLayerProps As ILabelEngineLayerProperties

                            pIAnnoPropColl.QueryItem(0, pIAnnoProps, Nothing, Nothing)
                            pOutAnnoPropColl.QueryItem(0, pOutAnnoProps, Nothing, Nothing)
                            pOutAnnoProps.Class = "Default"
                            pOutAnnoProps.WhereClause = pIAnnoProps.WhereClause
                            pLabeEngineLayerProps = pIAnnoProps
                            With CType(pOutAnnoProps, ILabelEngineLayerProperties)
                                .Expression = pLabeEngineLayerProps.Expression
                                .Symbol = pLabeEngineLayerProps.Symbol
                            End With
                            pInLayer.DisplayField = pLayer.DisplayField
                            pInLayer.DisplayAnnotation = pLayer.DisplayAnnotation
                        End If
                    ElseIf TypeOf pLayerIn Is IMosaicLayer Then
                        ' For mosaic layers the renderer goes onto the preview image-service
                        ' layer, taken from either a mosaic or a plain raster layer file.
                        pImageSerLayerIn = CType(pLayerIn, IMosaicLayer).PreviewLayer
                        If TypeOf layerFile.Layer Is IMosaicLayer Then
                            pImageServerLayer = CType(layerFile.Layer, IMosaicLayer).PreviewLayer
                            pImageSerLayerIn.Renderer = pImageServerLayer.Renderer
                        ElseIf TypeOf layerFile.Layer Is IRasterLayer Then
                            pRasterLayer = CType(layerFile.Layer, IRasterLayer)
                            pImageSerLayerIn.Renderer = pRasterLayer.Renderer
                        End If
                    ElseIf TypeOf pLayerIn Is IRasterLayer Then
                        ' Raster targets accept a renderer from a mosaic layer file's preview
                        ' layer or from a raster layer file.
                        pInRasterLayer = CType(pLayerIn, IRasterLayer)
                        If TypeOf layerFile.Layer Is IMosaicLayer Then
                            pImageServerLayer = CType(layerFile.Layer, IMosaicLayer).PreviewLayer
                            pInRasterLayer.Renderer = pImageServerLayer.Renderer
                        ElseIf TypeOf layerFile.Layer Is IRasterLayer Then
                            pRasterLayer = CType(layerFile.Layer, IRasterLayer)
                            pInRasterLayer.Renderer = pRasterLayer.Renderer
                        End If
                    End If
                Catch ex As Exception
                    ' A failure while applying is logged and reported as False, separately from
                    ' failures while locating the file.
                    Write2Log("ApConfig.setLayerRenderer: " & ex.ToString)
                    Return False
                End Try
            End If
            Return True
        Catch ex As Exception
            Write2Log("ApConfig.setLayerRenderer: " & ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Opens an ArcInfo coverage workspace folder; any failure returns Nothing instead of throwing.
    ''' </summary>
    Public Shared Function openAIWorkspace(ByVal sPath As String) As IWorkspace
        Dim pWF As IWorkspaceFactory
        Dim pWorkspace As IFeatureWorkspace
        Try
            pWF = New ArcInfoWorkspaceFactory
            pWorkspace = pWF.OpenFromFile(sPath, 0)
        Catch ex As Exception
            pWorkspace = Nothing
        End Try
        Return CType(pWorkspace, IWorkspace)

    End Function

    ''' <summary>
    ''' Returns a feature class from a coverage, matched first by sCovFCName and otherwise by sType,
    ''' or Nothing if neither matches or any step fails.
    ''' </summary>
    Public Shared Function openAICoverage(ByVal sCoverName As String, ByVal sPath As String, _
                                            ByVal sType As String, ByVal sCovFCName As String, Optional ByVal pWorkspace As IFeatureWorkspace = Nothing) As IFeatureClass
        Dim pFeatureDataset As IFeatureDataset
        Dim pAIDSet As IEnumDataset
        Dim pFC As IFeatureClass
        Dim pFeatureClass As IFeatureClass = Nothing

        Try
            ' An explicit workspace takes precedence; sPath is used only when none is passed.
            If pWorkspace Is Nothing AndAlso sPath <> "" Then
                ' open the ArcInfo coverage workspace
                pWorkspace = openAIWorkspace(sPath)
            End If
            If Not pWorkspace Is Nothing Then
                pFeatureDataset = pWorkspace.OpenFeatureDataset(sCoverName)
                If Not pFeatureDataset Is Nothing Then
                    pAIDSet = pFeatureDataset.Subsets
                    ' Name matching is case-insensitive against each class's alias name.
                    If sCovFCName <> "" Then
                        sCovFCName = UCase(sCovFCName)
                        pFC = pAIDSet.Next
                        Do While Not pFC Is Nothing
                            If sCovFCName = UCase(pFC.AliasName) Then
                                pFeatureClass = pFC
                                Exit Do
                            Else
                                pFC = pAIDSet.Next
                            End If
                        Loop
                    End If
                    ' Fallback: sType defaults to "point" and is trimmed and lower-cased, so "
                    ' Polygon " matches an alias of "POLYGON".
                    If pFeatureClass Is Nothing Then
                        If sType = "" Then sType = "point"
                        sType = LCase(Trim(sType))
                        ' The enumerator was advanced by the name search, so it must be reset
                        ' before the second pass.
                        pAIDSet.Reset()
                        pFC = pAIDSet.Next
                        Do While Not pFC Is Nothing
                            If sType = LCase(pFC.AliasName) Then
                                pFeatureClass = pFC
                                Exit Do
                            Else
                                pFC = pAIDSet.Next
                            End If
                        Loop
                    End If
                End If
            End If

        Catch ex As Exception

        End Try
        Return pFeatureClass
    End Function

    ''' <summary>
    ''' Maps a geometry type to the coverage class names "arc", "polygon" or "point"; any other type
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function getTypeName(ByVal geomType As esriGeometryType) As String
        Dim sType As String = ""
        Select Case geomType
            Case esriGeometryType.esriGeometryLine, esriGeometryType.esriGeometryPath, esriGeometryType.esriGeometryCircularArc, _
             esriGeometryType.esriGeometryEllipticArc, esriGeometryType.esriGeometryBezier3Curve, esriGeometryType.esriGeometryPolyline, _
             esriGeometryType.esriGeometryRay
                sType = "arc"
            Case esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryBag, esriGeometryType.esriGeometryEnvelope
                sType = "polygon"
            Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint
                sType = "point"
        End Select
        Return sType
    End Function
    ''' <summary>
    ''' Starts an edit session and an edit operation on pWorkspace if none is active; returns False
    ''' only when an exception is raised.
    ''' </summary>
    Public Shared Function startEditor(ByRef pWorkspace As IWorkspace, _
                                       Optional ByVal pFC As IFeatureClass = Nothing) As Boolean
        Dim bRtn As Boolean = True
        Try
            ' Workspaces other than file-system and local-database ones first try to register the
            ' feature class's dataset, or the class itself when it is standalone, as versioned.
            If pWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace And pWorkspace.Type <> esriWorkspaceType.esriLocalDatabaseWorkspace Then
                ' When an edit session is already running, nothing is started, no new operation is
                ' opened, and True is still returned.
                If Editor.EditState = esriEditState.esriStateNotEditing Then
                    If Not pFC Is Nothing Then
                        Dim pFD As IFeatureDataset = pFC.FeatureDataset
                        If pFD Is Nothing Then
                            apProgMgr.pUtils.Try2RegisterAsVersioned(CType(pFC, IDataset), True)
                        Else
                            apProgMgr.pUtils.Try2RegisterAsVersioned(CType(pFD, IDataset), True)
                        End If
                    End If
                    Editor.StartEditing(pWorkspace)
                    Editor.StartOperation()
                End If
            Else
                If Editor.EditState = esriEditState.esriStateNotEditing Then
                    Editor.StartEditing(pWorkspace)
                    Editor.StartOperation()
                End If
            End If
        Catch ex As Exception
            Write2Log("startEditor: " & ex.ToString, True)
            bRtn = False
        End Try
        Return bRtn
    End Function

    ''' <summary>
    ''' Closes the current edit operation with sMsg as its label and ends the session, saving only
    ''' when bSave is True; errors return False without logging.
    ''' </summary>
    Public Shared Function stopEditor(ByRef pWorkspace As IWorkspace, ByVal bSave As Boolean, ByVal sMsg As String) As Boolean
        Dim bRtn As Boolean = True
        Try
            ' Workspaces of every type that startEditor starts are stopped here, including
            ' file-system workspaces.
            If pWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace Or Editor.EditState = esriEditState.esriStateEditing Then
                ' In effect edits are stopped whenever a session is active, whatever the workspace
                ' type.
                If Editor.EditState = esriEditState.esriStateEditing Then
                    Editor.StopOperation(sMsg)
                    Editor.StopEditing(bSave)
                End If
            End If
        Catch ex As Exception
            bRtn = False
        End Try
        Return bRtn
    End Function

    ''' <summary>
    ''' Runs the application command identified by this UID through the document's command bars.
    ''' </summary>
    Public Sub zoom2Selected()

        Dim pDoc As IDocument = apProgMgr.pApp.Document
        Dim pUid As New UID
        pUid.Value = "{AB073B49-DE5E-11D1-AA80-00C04FA37860}"
        pDoc.CommandBars.Find(pUid, False, False).Execute()


    End Sub

    ''' <summary>
    ''' Returns in dMapUnit2OutUnit the factor from the dataset's XY unit to eOutUnit, and in
    ''' zFactor the ratio of the Z unit to the XY unit; False means the XY unit is unknown.
    ''' </summary>
    Public Shared Function getDatasetLinearUnitConv(ByRef pDataset As IGeoDataset, ByRef eOutUnit As OtherUnit, ByRef dMapUnit2OutUnit As Double, Optional ByRef zFactor As Double = 1, Optional ByRef sMsg As String = "", Optional ByRef sZUnitMsg As String = "") As Boolean

        Dim pSpRef As ISpatialReference = Nothing
        Dim pLUnit As ILinearUnit, pAUnit As IAngularUnit
        Try
            zFactor = 1
            dMapUnit2OutUnit = 1
            Dim bFlag As Boolean = True
            sMsg = ""
            sZUnitMsg = ""
            ' -1 marks "unit not found" until a coordinate system supplies a factor.
            dMapUnit2OutUnit = -1
            If Not pDataset Is Nothing Then
                pSpRef = pDataset.SpatialReference
                dMapUnit2OutUnit = -1
                If Not pSpRef Is Nothing Then
                    Select Case True
                        ' A projected system gives meters per unit, e.g. 0.3048 for feet.
                        Case TypeOf pSpRef Is IProjectedCoordinateSystem Or TypeOf pSpRef Is IProjectedCoordinateSystem2 Or TypeOf pSpRef Is IProjectedCoordinateSystem3
                            pLUnit = CType(pSpRef, IProjectedCoordinateSystem).CoordinateUnit
                            If Not pLUnit Is Nothing Then dMapUnit2OutUnit = pLUnit.MetersPerUnit
                        Case TypeOf pSpRef Is IGeographicCoordinateSystem Or TypeOf pSpRef Is IGeographicCoordinateSystem2
                            pAUnit = CType(pSpRef, IGeographicCoordinateSystem).CoordinateUnit
                            ' A geographic system gives its angular unit's conversion factor, e.g.
                            ' about 0.0174533 for degrees.
                            If Not pAUnit Is Nothing Then dMapUnit2OutUnit = pAUnit.ConversionFactor
                        Case TypeOf pSpRef Is IUnknownCoordinateSystem
                            dMapUnit2OutUnit = -1
                    End Select
                    ' Example: a feet projection with a meter Z unit gives zFactor = Round(1 /
                    ' 0.3048, 4) = 3.2808; if the XY factor is still -1, the absolute value makes
                    ' the divisor 1.
                    pLUnit = pSpRef.ZCoordinateUnit
                    If pLUnit Is Nothing Then
                        zFactor = 1#
                        sZUnitMsg = "Z-unit is not set: XY coordinate is used as Z-unit "
                    Else
                        zFactor = Math.Round(pLUnit.ConversionFactor / Math.Abs(dMapUnit2OutUnit), 4)
                    End If


                End If
            End If

                ' With no XY unit the factor falls back to 1, a message is added, and the caller
                ' receives False.
                If dMapUnit2OutUnit = -1 Then
                    If sMsg = "" Then
                        sMsg = "XY coordinate unit is not set "
                    Else
                        sMsg = sMsg & vbNewLine & "XY coordinate unit is not set "
                    End If
                    dMapUnit2OutUnit = 1
                    bFlag = False
                    Return bFlag

                End If

            ' Example: a foot projection gives 0.3048 times the value Meter2OtherUnit returns for
            ' eOutUnit.
            dMapUnit2OutUnit = dMapUnit2OutUnit * Meter2OtherUnit(eOutUnit)
            Return bFlag
        Catch ex As Exception
            Return False

        Finally
            ' The spatial reference COM object is released on every exit path, including early
            ' returns and errors.
            If Not pSpRef Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpRef)
                pSpRef = Nothing
            End If
            pLUnit = Nothing
            pAUnit = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Clears the selection in the focus map; does nothing before an application is set.
    ''' </summary>
    Public Shared Sub clearSelection()
        If Not pApp Is Nothing Then
            CType(pApp.Document, IMxDocument).FocusMap.ClearSelection()
        End If
    End Sub

    ''' <summary>
    ''' Redraws the active map view and refreshes the table of contents; either step can be skipped
    ''' through its flag.
    ''' </summary>
    Public Shared Sub refreshMap(Optional ByVal bMapRefresh As Boolean = True, Optional ByVal bTOCRefresh As Boolean = True)
        If bMapRefresh Then
            CType(pMap, IActiveView).Refresh()
        End If
        If bTOCRefresh Then pDoc.UpdateContents()
    End Sub

    ''' <summary>
    ''' Sets the map view extent to the layer's extent; it does not call Refresh itself, and errors
    ''' are only logged.
    ''' </summary>
    Public Sub zoom2Layer(ByVal flTarget As ESRI.ArcGIS.Carto.ILayer)
        Try

            Dim pEnv As IEnvelope
            If Not flTarget Is Nothing Then
                pEnv = CType(flTarget, IGeoDataset).Extent
                CType(pMap, IActiveView).Extent = pEnv
            End If
        Catch ex As Exception
            Write2Log(Me.GetType.ToString & ": " & ex.ToString)
        End Try
        Exit Sub

    End Sub

    ''' <summary>
    ''' Runs the application command identified by this UID, logging rather than raising any
    ''' failure.
    ''' </summary>
    Public Sub zoom2FullExtent()


        Dim pUid As New UID
        Try

            Dim pDoc As IDocument = apProgMgr.pApp.Document
            pUid.Value = "{0830FB35-7EE6-11D0-87EC-080009EC732A}"
            pDoc.CommandBars.Find(pUid, False, False).Execute()

        Catch ex As Exception
            Write2Log(Me.GetType.ToString & ", " & ex.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Sets the shared application reference only when a non-null one is given.
    ''' </summary>
    Public Shared Sub init(ByVal pApp As IApplication)

        If Not pApp Is Nothing Then
            ApConfigWork.pApp = pApp
        End If

    End Sub
    ''' <summary>
    ''' Sets the application only if none is set yet, then loads the configuration file and log
    ''' settings once per file name.
    ''' </summary>
    Public Shared Sub init(ByVal pAppIn As IApplication, ByVal configFileName As String, Optional ByVal bCreateLog As Boolean = True, Optional ByVal LogFileHd As String = "Ap", Optional ByVal LogFilePath As String = "")

        If pApp Is Nothing Then
            pApp = pAppIn
        End If
        If Not XMLLoaded(configFileName) Then
            If pApProgMgr Is Nothing Then
                Dim tPluginId As New ESRI.ArcGIS.esriSystem.UID
                tPluginId.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
                ' The program-manager extension is looked up by its ProgID only when it has not
                ' been found already.
                pApProgMgr = CType(pApp.FindExtensionByCLSID(tPluginId), ApProgworkMgr)

            End If

            initConfig(configFileName, bCreateLog, LogFileHd, 0, LogFilePath)

        End If

    End Sub

    ''' <summary>
    ''' Uses the default resolution factor of 250.
    ''' </summary>
    Public Shared Function SimplifyGeometry(ByVal inGeom As IGeometry) As IGeometry
        Return SimplifyGeometry(inGeom, 250)

    End Function
    ''' <summary>
    ''' Simplifies inGeom in place and returns that same object, or Nothing on error; a non-zero
    ''' nFactor makes the first pass run on a coarser grid.
    ''' </summary>
    Public Shared Function SimplifyGeometry(ByVal inGeom As IGeometry, ByVal nFactor As Double) As IGeometry
        Dim pNewGeometry As IGeometry
        Dim spatialRef As ISpatialReference = Nothing
        Dim false_x As Double, false_y As Double, false_m As Double
        Try

            ' A negative factor means the default of 250; zero skips the coarse pass.
            If nFactor < 0 Then nFactor = 250

            If nFactor <> 0 Then
                spatialRef = inGeom.SpatialReference
                spatialRef.GetFalseOriginAndUnits(false_x, false_y, false_m)
                ' The XY resolution is divided by nFactor, e.g. 1000 units per map unit becomes 4,
                ' so the first Simplify snaps to a quarter-unit grid and merges near-coincident
                ' vertices.
                Dim metersPXLnew As Double = false_m / nFactor
                spatialRef.SetFalseOriginAndUnits(false_x, false_y, metersPXLnew)
            End If

            Dim topoOp As ITopologicalOperator2 = CType(inGeom, ITopologicalOperator2)
            Dim pIArea As IArea = CType(topoOp, IArea)

            ' IsKnownSimple is cleared before each pass so Simplify actually runs instead of
            ' trusting a cached flag.
            topoOp.IsKnownSimple = False
            topoOp.Simplify()
            If nFactor <> 0 Then
                ' The original units are restored before the later passes, so the result ends up
                ' at full resolution.
                spatialRef.SetFalseOriginAndUnits(false_x, false_y, false_m)
            End If
            topoOp.IsKnownSimple = False
            topoOp.Simplify()
            topoOp.IsKnownSimple = False
            topoOp.Simplify()
            pNewGeometry = CType(topoOp, IGeometry)
        Catch ex As Exception
            ' The catch also restores the original units if they were changed before the error.
            If spatialRef IsNot Nothing AndAlso false_m <> 0 Then spatialRef.SetFalseOriginAndUnits(false_x, false_y, false_m)
            pNewGeometry = Nothing
        End Try
        Return pNewGeometry

    End Function
    ''' <summary>
    ''' For a polygon with more than one ring, keeps only the rings whose rounded perimeter equals
    ''' the largest one; returns the polygon itself, changed in place.
    ''' </summary>
    Public Shared Function polygonCleanUp(ByVal pGeom As IGeometry) As IGeometry
        Dim pPolygon As IPolygon, pRing As IRing, j As Integer, pGeomCol As IGeometryCollection
        Dim dArea As Long
        Try
            pPolygon = pGeom
            pGeomCol = CType(pPolygon, IGeometryCollection)
            ' Despite its name, dArea holds the largest ring length rounded to a whole number.
            If pGeomCol.GeometryCount > 1 Then

                For j = 0 To pGeomCol.GeometryCount - 1
                    pRing = pGeomCol.Geometry(j)
                    pRing.Close()
                    If j = 0 Then
                        ' Example: rings 120.7, 45.2 and 120.3 give 121, 45 and 120 after CLng, so
                        ' only the first ring stays.
                        dArea = CLng(pRing.Length)
                    Else
                        If pRing.Length > dArea Then
                            dArea = CLng(pRing.Length)
                        End If
                    End If
                Next j

                ' Rings are removed from the end so the indices still to visit do not shift.
                For j = pGeomCol.GeometryCount - 1 To 0 Step -1
                    pRing = pGeomCol.Geometry(j)
                    If CLng(pRing.Length) <> dArea Then pGeomCol.RemoveGeometries(j, 1)
                Next j

            End If

        Catch ex As Exception
            Return pPolygon
        End Try
        Return CType(pPolygon, IGeometry)
    End Function
    ''' <summary>
    ''' Sets the layer's selection highlight color; errors are ignored.
    ''' </summary>
    Public Sub setSelectionColor(ByVal pFeatureLayer As IFeatureLayer, Optional ByVal pColor As IRgbColor = Nothing)


        Try
            ' A new RgbColor starts at black, so setting red and green to 255 gives yellow.
            If pColor Is Nothing Then
                pColor = New RgbColor
                pColor.Red = 255
                pColor.Green = 255
            End If
            CType(pFeatureLayer, IFeatureSelection).SelectionColor = pColor

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the given field, or the one named sFieldName, from pFC; returns False when no such
    ''' field exists or deletion fails.
    ''' </summary>
    Public Shared Function deleteField(ByVal pFC As IFeatureClass, ByVal sFieldName As String, Optional ByVal pField As IField = Nothing) As Boolean
        Dim pFields As IFields
        Dim pFieldsEdit As IFieldsEdit
        Dim ij As Integer
        Try
            pFields = pFC.Fields
            pFieldsEdit = CType(pFields, IFieldsEdit)
            If pField Is Nothing Then
                ij = pFields.FindField(sFieldName)
                If ij >= 0 Then
                    pField = pFields.Field(ij)
                End If
            End If
            If Not pField Is Nothing Then
                pFC.DeleteField(pField)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            deleteField = False
            ' The failure is logged only when the lowest bit of the debug level is set, tagged
            ' with this method's name.
            If ApConfigBasic.ProgDebugLevel And 1 Then
                Write2Log(New StackFrame().GetMethod().Name & ",-" & ex.Message, False)
            End If
        End Try
        Exit Function
    End Function


End Class
