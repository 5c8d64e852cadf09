' Copies symbology from saved layer files onto live map layers, opens coverage feature classes,
' brackets edit sessions and wraps common map actions (zoom, refresh, selection, unit conversion,
' geometry clean-up, field deletion). setLayerRenderer resolves a layer file, using a fallback
' folder if needed, then copies renderer and labeling by layer kind. openAICoverage uses
' openAIWorkspace when no workspace is given, and getTypeName yields the class names it searches
' for. startEditor and stopEditor are meant to be paired: one opens a session plus an operation
' only when none is open, the other closes both only when one is open. Several methods rely on
' shared references (pApp, pMap, pDoc, Editor, apProgMgr) that must be set up, for example by
' init, before use.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.IO
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports System.Windows.Forms


Partial Public Class ApConfig
    Inherits ApConfigWork

#Region "Common Constants and Enums"

#End Region

#Region "Interface implementation"

#End Region

    ''' <summary>
    ''' Returns True whenever no exception occurs, including when the target is not a feature,
    ''' mosaic or raster layer, when a feature layer is not Valid, or when the unique value renderer
    ''' is skipped; False means an exception was caught and logged. Passing the same IGxLayer on
    ''' every call avoids reopening the file each time.
    ''' </summary>
    Public Shared Function setLayerRenderer(ByVal pLayerIn As ESRI.ArcGIS.Carto.ILayer, ByVal fullFileName As String, Optional ByVal layerFile As IGxLayer = Nothing, Optional ByVal alternatePath As String = "") As Boolean
        'Given a layer, and information needed to find the layer file (the fullFileName), resets the layer's renderer, annotation, and definition query to that of the saved layer file.
        'layerFile is provided so that this one layer file can be used over and over again for resetting symbology.

        Dim sPath As String = ""
        Dim sName As String
        Dim bResult As Boolean

        Dim pAnnoPropsCollection As IAnnotateLayerPropertiesCollection
        Dim pAnnoLayerPropsInt As IAnnotateLayerProperties
        Dim pAnnoLayerPropsOut As IAnnotateLayerProperties

        Dim pLabelEngineLayerPropertiesIn As ILabelEngineLayerProperties
        Dim pLabelEngineLayerPropertiesOut As ILabelEngineLayerProperties

        pAnnoLayerPropsInt = Nothing
        pAnnoLayerPropsOut = Nothing

        Try

            'If layerFile is nothing, then the fullFileNamePath is what should be used to load the layer file, if it exists.
            'Otherwise, the supplied layerFile itself is good enough.
            If layerFile Is Nothing Then

                'Check for the layer file. 
                bResult = ApConfigBasic.fileExist(fullFileName, 0)

                ' When the expected file is missing, the same file name is looked for in
                ' alternatePath; if found it is copied to the expected location so later calls
                ' find it there.
                If Not bResult Then
                    'Maybe the fullFileNamePath needs to be adjusted?
                    If ApConfigBasic.DirExist(alternatePath, False) Then 'Is it possible that an alternate path can contain the needed layer file?
                        ' Guarantees one trailing backslash before the name is appended, so
                        ' "D:\lyr" becomes "D:\lyr\" and "D:\lyr\" is left as is.
                        alternatePath = IIf(Right(alternatePath, 1) = "\", alternatePath, alternatePath & "\")
                        'Extract the filename from the folder name.
                        sName = ApConfigBasic.GetFileName(fullFileName, sPath, "", "")

                        'Now alter the fullFilename to include the alternate path.
                        bResult = ApConfigBasic.fileExist(alternatePath & sName, 0)
                        If bResult Then 'See if the needed file is in the alternate path.
                            'Copy the file to the proper folder (and make folder chain if necessary).
                            Try

                                ' Copying only happens after fileExist reported the target
                                ' missing; if creating the folder or copying fails, the file is
                                ' read straight from the alternate folder instead.
                                Dim fiInfo As System.IO.FileInfo = New System.IO.FileInfo(fullFileName)

                                Dim directory As String = fiInfo.DirectoryName

                                MakeSureDirectoryPathExists(directory)

                                File.Copy(alternatePath & sName, fullFileName)

                            Catch ex As Exception
                                ' From here on the layer file is read in place from the alternate
                                ' folder.
                                fullFileName = alternatePath & sName
                            End Try
                        End If

                    End If

                End If

                ' The path is set even if no file was found anywhere; the failure then shows up
                ' when layerFile.Layer is first read below, and the inner Catch turns it into a
                ' False result.
                layerFile = New ESRI.ArcGIS.Catalog.GxLayer

                Dim pGxFile As ESRI.ArcGIS.Catalog.IGxFile = layerFile
                pGxFile.Path = fullFileName

            End If


            ' Always true at this point, because a missing layerFile was just created above.
            If Not layerFile Is Nothing Then
                Try
                    'Should be safe enough to set the layer's renderer.
                    'NOTE: If a new layer type is involved, there may be concerns... this code was designed for feature layers.
                    If TypeOf pLayerIn Is ESRI.ArcGIS.Carto.FeatureLayer Then

                        Dim pFLOut As ESRI.ArcGIS.Carto.IGeoFeatureLayer = pLayerIn
                        ' If the layer file holds something other than a feature layer, this cast
                        ' throws and the method returns False.
                        Dim pFLIn As ESRI.ArcGIS.Carto.IGeoFeatureLayer = layerFile.Layer

                        ' An invalid target (broken data source) gets nothing copied, yet the
                        ' method still returns True.
                        If pFLOut.Valid Then

                            Dim pRenderer As ESRI.ArcGIS.Carto.IFeatureRenderer = pFLIn.Renderer
                            ' Only the last renderer field is checked against the target's fields.
                            ' For a renderer on "TYPE" and "CLASS", only "CLASS" is looked up; if
                            ' FindField returns -1 the target keeps its current renderer. A
                            ' renderer with zero fields is never assigned.
                            If TypeOf pRenderer Is UniqueValueRenderer Then
                                Dim uvRenderer As IUniqueValueRenderer = pRenderer
                                Dim dNumFields As Integer = uvRenderer.FieldCount
                                If dNumFields > 0 Then
                                    Dim sLastField As String = uvRenderer.Field(dNumFields - 1)
                                    Dim lFieldLocation As Integer = pFLOut.FeatureClass.FindField(sLastField)
                                    If lFieldLocation >= 0 Then 'The last field of a uv renderer can NOT be index -1 !
                                        pFLOut.Renderer = pFLIn.Renderer
                                    Else
                                        'DO NOT want to set the renderer in this case!!
                                    End If
                                End If

                            Else
                                pFLOut.Renderer = pFLIn.Renderer
                            End If


                            'Set Annotations:
                            'First, pop the annotations in the template into the annotations in the output
                            Dim pAnnoPropsCollectionInt As IAnnotateLayerPropertiesCollection
                            ' Only the first annotation class (index 0) of each layer is used;
                            ' QueryItem returns it through its ByRef argument and the other
                            ' outputs are ignored. If the template has no class,
                            ' pAnnoLayerPropsInt stays Nothing and the next line throws, ending in
                            ' False.
                            pAnnoPropsCollectionInt = pFLIn.AnnotationProperties
                            pAnnoPropsCollection = pFLOut.AnnotationProperties
                            pAnnoPropsCollectionInt.QueryItem(0, pAnnoLayerPropsInt, Nothing, Nothing)
                            pAnnoPropsCollection.QueryItem(0, pAnnoLayerPropsOut, Nothing, Nothing)

                            ' The output's first annotation class is always renamed "Default",
                            ' whatever the template class was called.
                            pAnnoLayerPropsOut.Class = "Default"
                            pAnnoLayerPropsOut.WhereClause = pAnnoLayerPropsInt.WhereClause      ' BEFORE adjusting the out expression

                            ' The same annotation class objects are read again through the label
                            ' engine interface to reach the expression and text symbol; a class
                            ' without that interface makes the cast throw.
                            pLabelEngineLayerPropertiesIn = pAnnoLayerPropsInt
                            pLabelEngineLayerPropertiesOut = pAnnoLayerPropsOut

                            pLabelEngineLayerPropertiesOut.Expression = pLabelEngineLayerPropertiesIn.Expression 'Change 1-31-06
                            pLabelEngineLayerPropertiesOut.Symbol = pLabelEngineLayerPropertiesIn.Symbol 'Stays.  Change 1-31-06

                            ' The label field and the labels on/off state follow the template as
                            ' well.
                            pFLOut.DisplayField = pFLIn.DisplayField
                            pFLOut.DisplayAnnotation = pFLIn.DisplayAnnotation

                        End If

                    ElseIf TypeOf pLayerIn Is IMosaicLayer Then
                        ' For a mosaic target the renderer goes onto its preview image server
                        ' layer. The source may be a mosaic preview or a plain raster layer; any
                        ' other layer file type is ignored without error.
                        Dim pMLIn As IMosaicLayer = pLayerIn
                        Dim pILOut As IImageServerLayer = pMLIn.PreviewLayer
                        If TypeOf layerFile.Layer Is IMosaicLayer Then
                            Dim pMLFile As IMosaicLayer = layerFile.Layer
                            Dim pILFile As IImageServerLayer = pMLFile.PreviewLayer
                            pILOut.Renderer = pILFile.Renderer
                        ElseIf TypeOf layerFile.Layer Is IRasterLayer Then
                            Dim pRLFile As IRasterLayer = layerFile.Layer
                            pILOut.Renderer = pRLFile.Renderer
                        End If

                    ElseIf TypeOf pLayerIn Is IRasterLayer Then
                        ' Same source handling as the mosaic case, but the renderer is set
                        ' directly on the raster layer.
                        Dim pRLOut As IRasterLayer = pLayerIn
                        If TypeOf layerFile.Layer Is IMosaicLayer Then
                            Dim pMLFile As IMosaicLayer = layerFile.Layer
                            Dim pILFile As IImageServerLayer = pMLFile.PreviewLayer
                            pRLOut.Renderer = pILFile.Renderer
                        ElseIf TypeOf layerFile.Layer Is IRasterLayer Then
                            Dim pRLFile As IRasterLayer = layerFile.Layer
                            pRLOut.Renderer = pRLFile.Renderer
                        End If
                    End If

                Catch ex As Exception
                    ' Catches failures while reading the layer file or copying properties.
                    Write2Log("ApConfig.setLayerRenderer: " & ex.ToString, False, -1, True, "")
                    Return False
                End Try

            End If

            Return True

        Catch ex As Exception
            ' Catches failures in the file checks, folder creation and GxLayer setup above.
            Write2Log("ApConfig.setLayerRenderer: " & ex.ToString, False, -1, True, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the folder as an ArcInfo coverage workspace. The result is cast to IFeatureWorkspace
    ''' but returned as IWorkspace; any failure gives Nothing without logging.
    ''' </summary>
    Public Shared Function openAIWorkspace(ByVal sPath As String) As ESRI.ArcGIS.Geodatabase.IWorkspace
        Try
            Dim pWSFact As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
            pWSFact = New ESRI.ArcGIS.DataSourcesFile.ArcInfoWorkspaceFactoryClass
            openAIWorkspace = CType(pWSFact.OpenFromFile(sPath, 0), IFeatureWorkspace)

        Catch ex As Exception
            openAIWorkspace = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds a feature class inside coverage sCoverName in two passes: first by an alias equal to
    ''' sCovFCName ignoring case, then, if that finds nothing, by an alias equal to sType (default
    ''' "point"). Returns Nothing when the workspace cannot be opened, the coverage is missing or
    ''' neither pass matches; an exception returns whatever was found so far.
    ''' </summary>
    Public Shared Function openAICoverage(ByVal sCoverName As String, _
                                    ByVal sPath As String, _
                                    ByVal sType As String, _
                                    ByVal sCovFCName As String, _
                                    Optional ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = Nothing) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFD As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Dim pEnumDS As ESRI.ArcGIS.Geodatabase.IEnumDataset
        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pReturnFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Try

            ' A supplied workspace takes precedence and sPath is then ignored; an empty sPath with
            ' no workspace returns Nothing.
            If pWorkspace Is Nothing Then

                If sPath <> "" Then
                    pWorkspace = openAIWorkspace(sPath)
                End If
            End If

            If Not pWorkspace Is Nothing Then

                pFD = pWorkspace.OpenFeatureDataset(sCoverName)

                If Not pFD Is Nothing Then

                    pEnumDS = pFD.Subsets
                    ' Both sides are upper-cased but sCovFCName is not trimmed, so surrounding
                    ' spaces prevent a match.
                    If sCovFCName <> "" Then
                        sCovFCName = UCase(sCovFCName)
                        pFC = pEnumDS.Next()
                        Do Until pFC Is Nothing
                            If sCovFCName = UCase(pFC.AliasName) Then
                                ' Found it!
                                pReturnFC = pFC
                                Exit Do
                            End If
                            pFC = pEnumDS.Next()

                        Loop

                    End If

                    ' Reset is needed because the first pass consumed part or all of the
                    ' enumerator. Example: sCovFCName "poly" matches nothing, sType " Arc "
                    ' becomes "arc" and matches a class whose alias is "ARC".
                    If pReturnFC Is Nothing Then ' the feature class is not yet found
                        If sType = "" Then
                            sType = "point"
                        End If
                        sType = LCase(Trim(sType))
                        pEnumDS.Reset()
                        pFC = pEnumDS.Next()
                        Do Until pFC Is Nothing
                            If sType = LCase(pFC.AliasName) Then
                                ' Found it!
                                pReturnFC = pFC
                                Exit Do
                            End If
                            pFC = pEnumDS.Next()
                        Loop
                    End If
                End If
            End If

            Return pReturnFC

        Catch ex As Exception
            Return pReturnFC
        End Try

    End Function

    ''' <summary>
    ''' Maps a geometry type to the class names "arc", "polygon" or "point" that openAICoverage
    ''' searches for. Curved segments and rays count as arcs, envelopes and geometry bags as
    ''' polygons; any other type, such as multipatch, yields "".
    ''' </summary>
    Public Shared Function getTypeName(ByVal geomType As ESRI.ArcGIS.Geometry.esriGeometryType) As String


        Dim sTypeName As String = ""
        Select Case geomType
            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPath, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryLine, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryCircularArc, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryBezier3Curve, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryEllipticArc, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryRay

                sTypeName = "arc"

            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryEnvelope, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryBag

                sTypeName = "polygon"

            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint

                sTypeName = "point"
        End Select

        Return sTypeName

    End Function

    ''' <summary>
    ''' Returns True also when a session was already open, in which case nothing new is started.
    ''' Workspace types other than file system and local database first get their feature class
    ''' registered as versioned, at dataset level when the class lives in a feature dataset.
    ''' StartOperation follows StartEditing so stopEditor always has an operation to stop.
    ''' </summary>
    Public Shared Function startEditor(ByRef pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, _
                                       Optional ByVal pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing) As Boolean
        startEditor = True
        Try
            If (pWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace) And _
                (pWorkspace.Type <> esriWorkspaceType.esriLocalDatabaseWorkspace) Then
                If Editor.EditState = esriEditState.esriStateNotEditing Then
                    If Not pFC Is Nothing Then
                        Dim pFD As IFeatureDataset = pFC.FeatureDataset
                        If pFD Is Nothing Then
                            apProgMgr.pUtils.Try2RegisterAsVersioned(pFC, True)
                        Else
                            apProgMgr.pUtils.Try2RegisterAsVersioned(pFD, True)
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
            Write2Log("startEditor: " & ex.ToString, True, -1, True, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both branches do the same thing: stop the open operation with sMsg as its name, then end the
    ''' session, saving edits only when bSave is True. The operation must be stopped before the
    ''' session ends. Returns True when no session was open; an exception returns False without
    ''' logging.
    ''' </summary>
    Public Shared Function stopEditor(ByRef pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal bSave As Boolean, ByVal sMsg As String) As Boolean
        stopEditor = True
        Try
            If pWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace Then
                ' Edit sessions are supported on this type of database
                If Editor.EditState = esriEditState.esriStateEditing Then
                    Editor.StopOperation(sMsg)
                    Editor.StopEditing(bSave)
                End If
            Else
                ' startEditor also opens a session and operation on this type of database
                If Editor.EditState = esriEditState.esriStateEditing Then
                    Editor.StopOperation(sMsg)
                    Editor.StopEditing(bSave)
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a built-in ArcMap command by finding it by its UID in the document's command bars.
    ''' There is no Try block here, so any failure reaches the caller, unlike zoom2FullExtent, which
    ''' logs it.
    ''' </summary>
    Public Sub zoom2Selected()

        Dim cmdItem As ICommandItem
        Dim doc As IDocument
        Dim cmdUid As UID

        doc = apProgMgr.pApp.Document
        cmdUid = New UID

        '  ZoomToSelectedCommand 
        cmdUid.Value = "{AB073B49-DE5E-11D1-AA80-00C04FA37860}"
        cmdItem = doc.CommandBars.Find(cmdUid, False, False)
        cmdItem.Execute()

    End Sub

    ''' <summary>
    ''' The XY factor is MetersPerUnit for a projected system, or the angular unit's
    ''' ConversionFactor for a geographic one, then multiplied by Meter2OtherUnit(eOutUnit).
    ''' Example: a projection in feet gives 0.3048, and the output is 0.3048 times that unit factor.
    ''' zFactor is the vertical unit's factor divided by the unmultiplied XY factor and rounded to 4
    ''' places: Z in feet over XY in meters gives 0.3048, and Z in meters over XY in feet gives
    ''' 3.2808.
    ''' </summary>
    Public Shared Function getDatasetLinearUnitConv(ByRef pDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset, _
                                                    ByRef eOutUnit As ApConfigBasic.OtherUnit, _
                                                    ByRef dMapUnit2OutUnit As Double, _
                                                    Optional ByRef zFactor As Double = 1.0, _
                                                    Optional ByRef sMsg As String = "", _
                                                    Optional ByRef sZUnitMsg As String = "") As Boolean
        Dim dCST As dCollection
        Dim lCount As Integer = 0
        Dim pSpatialRef As ISpatialReference
        Dim pPRJCoord As IProjectedCoordinateSystem
        Dim pGeoCoord As IGeographicCoordinateSystem
        Dim pVUnit As ILinearUnit
        Dim pLUnit As ILinearUnit
        Dim pAUnit As IAngularUnit
        Dim bResult As Boolean

        Try
            zFactor = 1.0
            dMapUnit2OutUnit = 1.0
            bResult = True
            sMsg = ""
            sZUnitMsg = ""
            ' -1 marks "no XY unit found" and overrides the 1.0 set just above; it stays -1 for a
            ' Nothing dataset or spatial reference, unknown systems and unmatched types.
            dMapUnit2OutUnit = -1
            If Not pDataset Is Nothing Then
                pSpatialRef = pDataset.SpatialReference
                dMapUnit2OutUnit = -1
                If Not pSpatialRef Is Nothing Then

                    ' Select Case True takes the first case whose test is true.
                    Select Case True
                        Case TypeOf pSpatialRef Is IProjectedCoordinateSystem Or TypeOf pSpatialRef Is IProjectedCoordinateSystem2 Or TypeOf pSpatialRef Is IProjectedCoordinateSystem3
                            pPRJCoord = pSpatialRef
                            pLUnit = pPRJCoord.CoordinateUnit
                            If Not pLUnit Is Nothing Then
                                dMapUnit2OutUnit = pLUnit.MetersPerUnit
                            End If
                        Case TypeOf pSpatialRef Is IGeographicCoordinateSystem Or TypeOf pSpatialRef Is IGeographicCoordinateSystem2
                            pGeoCoord = pSpatialRef
                            pAUnit = pGeoCoord.CoordinateUnit
                            If Not pAUnit Is Nothing Then
                                dMapUnit2OutUnit = pAUnit.ConversionFactor
                            End If

                        Case TypeOf pSpatialRef Is IUnknownCoordinateSystem
                            dMapUnit2OutUnit = -1
                    End Select

                    pVUnit = pSpatialRef.ZCoordinateUnit
                    If pVUnit Is Nothing Then
                        zFactor = 1.0
                        sZUnitMsg = "Z-unit is not set: XY coordinate is used as Z-unit "
                    Else
                        ' Math.Abs turns the -1 marker into 1, so with an unknown XY unit zFactor
                        ' is just the vertical unit's own factor.
                        zFactor = Math.Round(pVUnit.ConversionFactor / Math.Abs(dMapUnit2OutUnit), 4)  ' convert to XY coordinate system unit

                    End If

                End If
            End If

                ' On failure the factor is reset to a neutral 1.0 and False is returned, so
                ' callers that ignore the result still multiply by a harmless value.
                If dMapUnit2OutUnit = -1 Then ' The map unit is not properly set
                    If sMsg = "" Then
                        sMsg = "XY coordinate unit is not set "
                    Else
                        sMsg = sMsg & vbCrLf & "XY coordinate unit is not set "
                    End If
                    dMapUnit2OutUnit = 1.0
                    bResult = False
                    Return bResult ' Error condition
                End If

            ' Only reached with a real XY factor; the unit conversion is applied after zFactor was
            ' computed, so zFactor stays relative to map units.
            dMapUnit2OutUnit = dMapUnit2OutUnit * ApConfigBasic.Meter2OtherUnit(eOutUnit)
            Return bResult
        Catch ex As Exception
            bResult = False
            Return bResult
        Finally
            dCST = Nothing
            ' The Finally block runs for every return, including the early error return;
            ' pSpatialRef is Nothing when the dataset was Nothing.
            If Not pSpatialRef Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialRef)
                pSpatialRef = Nothing
            End If
            pPRJCoord = Nothing
            pGeoCoord = Nothing
            pVUnit = Nothing
            pAUnit = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Does nothing until init has stored the application; otherwise it clears the selection of
    ''' every layer in the focus map.
    ''' </summary>
    Public Shared Sub clearSelection()
        Dim pMxDoc As IMxDocument
        Dim pMap As IMap
        If Not pApp Is Nothing Then
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap
            pMap.ClearSelection()
        End If
    End Sub

    ''' <summary>
    ''' Uses the shared pMap and pDoc, which are not assigned in this file; the map redraw and the
    ''' table of contents update can each be turned off.
    ''' </summary>
    Public Shared Sub refreshMap(Optional ByVal bMapRefresh As Boolean = True, Optional ByVal bTOCRefresh As Boolean = True)
        If bMapRefresh Then
            Dim pActiveView As IActiveView
            pActiveView = pMap
            pActiveView.Refresh()
        End If

        If bTOCRefresh Then
            pDoc.UpdateContents()
        End If
    End Sub

    ''' <summary>
    ''' The layer must also implement IGeoDataset; other layers make the cast throw, which is
    ''' logged, and the view extent is left unchanged.
    ''' </summary>
    Public Sub zoom2Layer(ByVal flTarget As ILayer)
        Dim pGeoDS As IGeoDataset
        Dim pEnv As IEnvelope
        Dim pAV As IActiveView

        Try
            If Not flTarget Is Nothing Then

                pGeoDS = flTarget
                pEnv = pGeoDS.Extent
                pAV = pMap
                pAV.Extent = pEnv
            End If
        Catch ex As Exception
            Write2Log(Me.GetType.ToString & ": " & ex.ToString, False, -1, True, "")
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same command lookup as zoom2Selected, but with a different command UID, and logs
    ''' failures instead of throwing.
    ''' </summary>
    Public Sub zoom2FullExtent()

        Dim pUid As New UID
        Try
            Dim docPar As IDocument = apProgMgr.pApp.Document

            pUid.Value = "{0830FB35-7EE6-11D0-87EC-080009EC732A}"
            Dim pCmdItem As ICommandItem = docPar.CommandBars.Find(pUid, False, False)
            pCmdItem.Execute()

        Catch ex As Exception
            Write2Log(Me.GetType.ToString & ", " & ex.ToString, False, -1, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites any application already stored; Nothing is ignored.
    ''' </summary>
    Public Shared Sub init(ByVal pApp As ESRI.ArcGIS.Framework.IApplication)
        If pApp Is Nothing = False Then
            ApConfig.pApp = pApp
        End If

    End Sub

    ''' <summary>
    ''' Unlike the other overload, keeps an application that is already stored. The configuration is
    ''' loaded only when XMLLoaded reports it has not been, and the ApProgWorkMgr extension is
    ''' looked up through the stored application before initConfig sets up logging with the given
    ''' options.
    ''' </summary>
    Public Shared Sub init(ByVal pAppIn As IApplication, ByVal configFileName As String, Optional ByVal bCreateLog As Boolean = True, Optional ByVal LogFileHd As String = "Ap", Optional ByVal LogFilePath As String = "")
        Dim bInit As Boolean

        Dim pUid As UID


        If pApp Is Nothing Then
            ApConfig.pApp = pAppIn
        End If

        bInit = XMLLoaded(configFileName)

        If Not bInit Then 'init has not been done at all.  do the regular init steps.
            If pApProgMgr Is Nothing Then
                pUid = New UID
                pUid.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
                pApProgMgr = pApp.FindExtensionByCLSID(pUid)
            End If

            bInit = initConfig(configFileName, bCreateLog, LogFileHd, 0, LogFilePath)

        End If


    End Sub

    ''' <summary>
    ''' Uses the default coarsening factor of 250.
    ''' </summary>
    Public Shared Function SimplifyGeometry(ByVal inGeom As ESRI.ArcGIS.Geometry.IGeometry) As ESRI.ArcGIS.Geometry.IGeometry
        SimplifyGeometry = SimplifyGeometry(inGeom, 250)
    End Function

    ''' <summary>
    ''' Simplifies the geometry in place and returns it as the result, or Nothing on any exception.
    ''' With a nonzero factor, the XY resolution is first divided by it: for example 1000 units per
    ''' map unit with factor 250 becomes 4. The first Simplify then snaps vertices to this coarser
    ''' grid, so near-coincident points merge. The original resolution is restored before two more
    ''' Simplify passes. A negative factor is treated as 250, and zero skips the coarse pass.
    ''' </summary>
    Public Shared Function SimplifyGeometry(ByVal inGeom As ESRI.ArcGIS.Geometry.IGeometry, ByVal nFactor As Double) As ESRI.ArcGIS.Geometry.IGeometry
        Dim pArea As ESRI.ArcGIS.Geometry.IArea
        Dim pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim xO As Double, yO As Double, xy As Double, yxRatio As Double

        Try
            pSpatialRef = Nothing
            If nFactor < 0 Then
                nFactor = 250
            End If
            If Not nFactor = 0 Then ' to be safe, to get rid of rounding errors, need to drop coordinate
                pSpatialRef = inGeom.SpatialReference

                pSpatialRef.GetFalseOriginAndUnits(xO, yO, xy)
                yxRatio = xy / nFactor
                pSpatialRef.SetFalseOriginAndUnits(xO, yO, yxRatio)
            End If
            Dim pTopoOper As ITopologicalOperator2 = inGeom
            pArea = pTopoOper

            ' reason: some times resulting shapes inside sure parts are not simple!
            pTopoOper.IsKnownSimple = False
            pTopoOper.Simplify()

            If Not nFactor = 0 Then ' to be safe, to get rid of rounding errors, need to drop coordinate
                pSpatialRef.SetFalseOriginAndUnits(xO, yO, xy)
            End If

            pTopoOper.IsKnownSimple = False
            pTopoOper.Simplify()

            pTopoOper.IsKnownSimple = False
            pTopoOper.Simplify()
            Return pTopoOper
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' For a multi-ring polygon, keeps only the rings whose perimeter, rounded by CLng, equals that
    ''' of the longest ring; holes and smaller parts are dropped. Example: lengths 119.6, 35.2 and
    ''' 120.4 all round, and 119.6 and 120.4 both give 120, so those two stay and 35.2 is removed.
    ''' The input object is changed in place and returned; single-ring polygons pass through
    ''' unchanged.
    ''' </summary>
    Public Shared Function polygonCleanUp(ByVal pGeom As IGeometry) As IGeometry
        Dim pPoly As IPolygon
        Dim pGeoColl As IGeometryCollection
        Dim i As Integer
        Dim top As Long, A As Long
        Dim pTestRing As IRing
        Dim cRing As IRing


        Try

            pPoly = pGeom
            pGeoColl = pPoly
            If pGeoColl.GeometryCount > 1 Then


                For i = 0 To pGeoColl.GeometryCount - 1

                    pTestRing = pGeoColl.Geometry(i)
                    If i = 0 Then
                        cRing = pTestRing
                        top = CLng(cRing.Length)
                    Else
                        If pTestRing.Length > top Then
                            cRing = pTestRing
                            top = CLng(cRing.Length)
                        End If
                    End If

                Next

                ' The rings are removed from the last index to the first, so indices of rings not
                ' yet visited stay valid.
                For i = pGeoColl.GeometryCount - 1 To 0 Step -1
                    pTestRing = pGeoColl.Geometry(i)
                    A = CLng(pTestRing.Length)

                    If A <> top Then
                        pGeoColl.RemoveGeometries(i, 1)
                    End If
                Next

            End If

        Catch ex As Exception
            pPoly = pGeom
        End Try

        Return pPoly

    End Function

    ''' <summary>
    ''' Without a color, red and green are set to 255 on a new RgbColor, leaving blue at its
    ''' default. Any error, for example a layer without IFeatureSelection, is swallowed silently.
    ''' </summary>
    Public Sub setSelectionColor(ByVal pFeatureLayer As IFeatureLayer, Optional ByVal pColor As ESRI.ArcGIS.Display.IRgbColor = Nothing)
        Try

            If pColor Is Nothing Then
                pColor = New ESRI.ArcGIS.Display.RgbColor
                pColor.Red = 255
                pColor.Green = 255
            End If
            Dim pFS As IFeatureSelection = pFeatureLayer
            pFS.SelectionColor = pColor

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' A supplied pField takes precedence and sFieldName is then not looked up. Returns False when
    ''' the name is not found (FindField gives -1) or when deletion throws; the error is logged only
    ''' when bit 1 of ProgDebugLevel is set.
    ''' </summary>
    Public Shared Function deleteField(ByVal pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                       ByVal sFieldName As String, _
                                       Optional ByVal pField As ESRI.ArcGIS.Geodatabase.IField = Nothing) As Boolean

        Dim lIndex As Integer
        Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
        Dim pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
        Try
            pFields = pFC.Fields
            pFieldsEdit = pFields

            If pField Is Nothing Then
                lIndex = pFields.FindField(sFieldName)
                If lIndex >= 0 Then
                    pField = pFields.Field(lIndex)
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

            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then

                ' A StackFrame built without arguments describes the current method, so the log
                ' entry is prefixed with this method's name.
                Dim Frame As New System.Diagnostics.StackFrame()
                Dim MyMethodBase As System.Reflection.MethodBase = Frame.GetMethod

                ApConfigBasic.write2Log(MyMethodBase.Name & ",-" & ex.Message, False)

                Frame = Nothing
                MyMethodBase = Nothing
            End If
        End Try
    End Function

End Class
