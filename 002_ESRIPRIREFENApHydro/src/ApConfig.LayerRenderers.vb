' Provides shared helpers for an ArcMap extension. They copy files between folders, apply
' symbology from .lyr template files to layers, open ArcInfo coverages, start and stop edit
' sessions through the shared ApConfigWork.Editor, derive unit conversion factors from a dataset's
' spatial reference, and drive map navigation. setApLayerRenders picks a .lyr path for each layer
' and hands it to setLayerRenderer, which loads the template through a GxLayer and copies its
' renderer and labels onto the target. openAICoverage opens its workspace through openAIWorkspace
' when none is passed in. startEditor opens an edit operation that stopEditor is expected to
' close. Most failures are caught and either logged or swallowed, then reported as False or
' Nothing instead of being thrown.
Imports System.IO
Imports System.Data.OleDb


Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.WatershedDelineationTools
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DisplayUI
Imports ESRI.PRIREFEN.ApFramework


Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Copies the files that match a pattern from one folder's top level into another folder,
    ''' creating the target folder first. Errors are logged, not thrown, so a caller cannot tell a
    ''' partial copy from a full one.
    ''' </summary>
    Public Shared Sub copyFiles(srcLocation As String, targetLocation As String, Optional ByVal pattern As String = "*.*", Optional ByVal bOverwrite As Boolean = False)
        Try
            Dim bNotExist As Boolean
            ' The target folder is created before the source is checked, so a missing source still
            ' leaves an empty target folder behind.
            ApConfigBasic.MakeSureDirExist(targetLocation, bNotExist)

            ' Adds a trailing backslash so that file names can be appended directly when building
            ' target paths.
            targetLocation = IIf(Right(targetLocation, 1) = "\", targetLocation, targetLocation & "\")
            ' MakeSureDirExist sets bNotExist when the folder already existed (its ByRef
            ' parameter is bExist): then the caller's bOverwrite is kept. A new folder holds
            ' nothing that could be overwritten, so bOverwrite is set.
            If bNotExist Then
                'nothing needs to be done
            Else
                ' Once this branch sets the flag, every matching file is copied with replace
                ' enabled and the existence check below is skipped.
                bOverwrite = True
            End If

            Dim sourceDirectory As DirectoryInfo = New DirectoryInfo(srcLocation)
            ' A missing source folder ends the call quietly, with no copy and no log entry.
            If Not sourceDirectory.Exists Then Exit Sub

            ' An empty pattern is treated as "*.*", so every file in the top folder is matched;
            ' subfolders are never visited.
            If pattern = "" Then pattern = "*.*"
            Dim fis() As FileInfo = sourceDirectory.GetFiles(pattern)
            Dim nCount As Integer = fis.Length

            Dim fi As FileInfo
            Dim bCopy As Boolean
            Dim i As Integer
            If nCount > 0 Then
                For i = 0 To nCount - 1
                    fi = fis(i)
                    ' Without overwrite, a file is copied only when its name is not already in the
                    ' target, so CopyTo with False is reached only for new names.
                    If bOverwrite Then
                        bCopy = True
                    ElseIf fileExist(targetLocation & fi.Name, 0) Then
                        bCopy = False
                    Else
                        bCopy = True
                    End If
                    If bCopy Then fi.CopyTo(targetLocation & fi.Name, bOverwrite)
                Next
            End If
        Catch ex As Exception
            ' An exception on any one file stops the loop, and files copied before it stay in
            ' place.
            Write2Log("Apconfig.copyFiles. " & ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Applies template symbology to every ApLayer that holds a live pLayer, choosing one .lyr file
    ''' per layer.
    ''' </summary>
    Public Shared Sub setApLayerRenders(apLayers As ApLayers, Optional ByVal layerFilesPath As String = "", Optional alternatePath As String = "")
        Try
            Dim defaultPath As String = ApConfig.AppPath & "lyrfiles\"
            If layerFilesPath = "" Then
                layerFilesPath = defaultPath
            ElseIf Not ApConfigBasic.DirExist(layerFilesPath, False) Then
                layerFilesPath = ApConfig.AppPath & "lyrfiles\"
                Dim bNotExist As Boolean
                ApConfigBasic.MakeSureDirExist(layerFilesPath, bNotExist)
            End If
            layerFilesPath = IIf(Right(layerFilesPath, 1) = "\", layerFilesPath, layerFilesPath & "\")

            Dim aplayer As ApLayer
            Dim lyrFile As String
            For Each aplayer In apLayers.Values
                If aplayer.pLayer IsNot Nothing Then
                    ' Six candidates are tried in order: AliasName, Name and TagName in the chosen
                    ' folder, then the same three in the default folder. The first file found
                    ' wins. For example, if "Rivers.lyr" is missing under the alias but present
                    ' under Name, the Name file is used. If none exists, the default-folder
                    ' TagName path is passed on anyway, and setLayerRenderer then tries
                    ' alternatePath.
                    lyrFile = layerFilesPath & aplayer.AliasName & ".lyr"
                    If Not fileExist(lyrFile, 0) Then
                        lyrFile = layerFilesPath & aplayer.Name & ".lyr"

                        If Not fileExist(lyrFile, 0) Then
                            lyrFile = layerFilesPath & aplayer.TagName & ".lyr"

                            If Not fileExist(lyrFile, 0) Then
                                lyrFile = defaultPath & aplayer.AliasName & ".lyr"

                                If Not fileExist(lyrFile, 0) Then
                                    lyrFile = defaultPath & aplayer.Name & ".lyr"

                                    If Not fileExist(lyrFile, 0) Then
                                        lyrFile = defaultPath & aplayer.TagName & ".lyr"
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' The result is ignored; setLayerRenderer logs its own failures. Anything else
                    ' thrown here is swallowed by the empty Catch and ends the loop.
                    ApConfig.setLayerRenderer(aplayer.pLayer, lyrFile, , alternatePath)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' set the renderer using template layer file
    ''' </summary>
    ''' <param name="pLayerIn">input layer to set the renderer</param>
    ''' <param name="fullFileName">the full path and file name for  idenpendently stored layerfile or the shortname of the compound file</param>
    ''' <param name="layerFile">layerfile from GxCatalog</param>
    ''' <remarks>Addition protection is needed for cases like .lyr file missing</remarks>
    Public Shared Function setLayerRenderer(pLayerIn As ILayer, fullFileName As String, Optional layerFile As ESRI.ArcGIS.Catalog.IGxLayer = Nothing, Optional ByVal alternatePath As String = "") As Boolean
        ' If no GxLayer is supplied, fullFileName is resolved to a file and a GxLayer is built
        ' from it. A supplied GxLayer is used as it is, and fullFileName and alternatePath are
        ' then ignored.
        Try
            Dim pPath As String = ""
            Dim pFile As String
            If layerFile Is Nothing Then
                Dim bExist As Boolean = fileExist(fullFileName, 0)
                If Not bExist Then
                    ' Fallback: looks for the same file name in alternatePath. If it is found
                    ' there, it is copied to the expected location so that later lookups succeed
                    ' directly. If that copy fails, the file in alternatePath is used in place.
                    If ApConfigBasic.DirExist(alternatePath, False) Then
                        alternatePath = IIf(Right(alternatePath, 1) = "\", alternatePath, alternatePath & "\")
                        Dim fname As String = ApConfigBasic.GetFileName(fullFileName, pPath, "", "")
                        bExist = fileExist(alternatePath & fname, 0)
                        If bExist Then

                            Try
                                Dim fi As FileInfo = New FileInfo(fullFileName)
                                pFile = fi.DirectoryName
                                ApConfigWork.MakeSureDirectoryPathExists(pFile)
                                File.Copy(alternatePath & fname, fullFileName)

                            Catch ex As Exception
                                fullFileName = alternatePath & fname
                            End Try
                        End If
                    End If
                End If

                ' The layer-file object is created through COM from this class ID and cast to
                ' GxLayer. Setting IGxFile.Path points it at the .lyr file. Whether the file was
                ' actually found is not checked here; failures that show up when the template
                ' Layer is used below are caught and return False.
                Dim layerFileClassGUID As New Guid("BDBBB40F-D0B2-11D1-AED9-080009EC734B")

                layerFile = CType(Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(layerFileClassGUID)), ESRI.ArcGIS.Catalog.GxLayer)
                Dim pGxFile As IGxFile = layerFile
                pGxFile.Path = fullFileName
            End If
            If Not layerFile Is Nothing Then
                Try
                    Dim pInFl, pOutFl As IGeoFeatureLayer
                    Dim pRaster As IRasterLayer
                    Dim pRasterInMosaicLayer As IMosaicLayer
                    Dim pImageServLayerIn As IImageServerLayer
                    Dim pRasterLayerIn As IRasterLayer
                    Dim pOutAnnoProperties As ESRI.ArcGIS.Carto.IAnnotateLayerPropertiesCollection
                    Dim pInAnnoProperties As ESRI.ArcGIS.Carto.IAnnotateLayerPropertiesCollection
                    Dim pInAnnoProp As ILabelEngineLayerProperties
                    Dim pOutAnnoProp As ILabelEngineLayerProperties
                    Dim pOutAnnoPropertiesOne As IAnnotateLayerProperties = Nothing
                    Dim pInAnnoPropertiesOne As IAnnotateLayerProperties = Nothing
                    ' Branches on the target layer type: feature layer, mosaic layer, or plain
                    ' raster layer. Any other layer type is left unchanged, and the function still
                    ' returns True.
                    If TypeOf pLayerIn Is ESRI.ArcGIS.Carto.FeatureLayer Then
                        pInFl = pLayerIn 'the layer whose renderer is to be set
                        pOutFl = layerFile.Layer 'the layer which serves as template
                        ' A feature layer that is not valid is left untouched, including its
                        ' labels.
                        If pInFl.Valid Then
                            'check out if the field of the renderer is in the layer
                            Dim pRenderer As ESRI.ArcGIS.Carto.IFeatureRenderer
                            pRenderer = pOutFl.Renderer
                            ' A unique-value template is applied only when the target feature
                            ' class contains the renderer's last value field. For example, a
                            ' template keyed on "CLASS" applied to a layer without a CLASS field
                            ' leaves the target's own renderer in place. Every other renderer type
                            ' is assigned without any check.
                            If TypeOf pRenderer Is ESRI.ArcGIS.Carto.UniqueValueRenderer Then
                                Dim pUVRenderer As IUniqueValueRenderer
                                pUVRenderer = pRenderer
                                Dim nFields As Integer = pUVRenderer.FieldCount
                                If nFields > 0 Then
                                    If pInFl.FeatureClass.FindField(pUVRenderer.Field(nFields - 1)) >= 0 Then
                                        pInFl.Renderer = pOutFl.Renderer
                                    End If
                                End If
                            Else
                                pInFl.Renderer = pOutFl.Renderer
                            End If

                            'set the annotation for showing
                            pInAnnoProperties = pOutFl.AnnotationProperties
                            ' The names are crossed: the "In" annotation variables read from the
                            ' template layer, and the "Out" variables belong to the target layer.
                            ' Only label class 0 is used on each side. The target's first class is
                            ' renamed "Default" and takes the template's where clause, label
                            ' expression and symbol. After that, the display field and label
                            ' visibility are copied.
                            pOutAnnoProperties = pInFl.AnnotationProperties
                            ' If the template has no label class at index 0, the property object
                            ' stays Nothing and the following statements throw. The Catch then
                            ' returns False, after the renderer has already been replaced.
                            pInAnnoProperties.QueryItem(0, pInAnnoPropertiesOne, Nothing, Nothing)
                            pOutAnnoProperties.QueryItem(0, pOutAnnoPropertiesOne, Nothing, Nothing)
                            pOutAnnoPropertiesOne.Class = "Default"
                            pOutAnnoPropertiesOne.WhereClause = pInAnnoPropertiesOne.WhereClause
                            ' This cast requires label-engine properties; any other kind throws
                            ' and ends in the Catch below.
                            pInAnnoProp = pInAnnoPropertiesOne
                            pOutAnnoProp = pOutAnnoPropertiesOne
                            pOutAnnoProp.Expression = pInAnnoProp.Expression
                            pOutAnnoProp.Symbol = pInAnnoProp.Symbol
                            pInFl.DisplayField = pOutFl.DisplayField
                            pInFl.DisplayAnnotation = pOutFl.DisplayAnnotation
                        End If
                    ElseIf TypeOf pLayerIn Is ESRI.ArcGIS.Carto.IMosaicLayer Then
                        'output target mosaic dataset
                        Dim pMosaicDSetOut As ESRI.ArcGIS.Carto.IMosaicLayer = pLayerIn
                        'source image server layer or source mosaic layer
                        Dim pImageServLayerOut As ESRI.ArcGIS.Carto.IImageServerLayer = pMosaicDSetOut.PreviewLayer
                        ' For a mosaic target, the renderer is set on its preview image-server
                        ' layer. It comes either from a mosaic template's preview layer or from a
                        ' raster template. Any other template type changes nothing.
                        If TypeOf layerFile.Layer Is IMosaicLayer Then
                            'incoming mosaic
                            pRasterInMosaicLayer = layerFile.Layer
                            pImageServLayerIn = pRasterInMosaicLayer.PreviewLayer
                            'set the preview layer renderer to be the renderer of the incoming mosaic
                            pImageServLayerOut.Renderer = pImageServLayerIn.Renderer
                        ElseIf TypeOf (layerFile.Layer) Is IRasterLayer Then
                            'incoming other raster formats
                            pRasterLayerIn = layerFile.Layer
                            pImageServLayerOut.Renderer = pRasterLayerIn.Renderer
                        End If
                    ElseIf TypeOf pLayerIn Is IRasterLayer Then
                        'single raster formats vs mosaic dataset
                        pRaster = pLayerIn
                        ' For a plain raster target, the renderer is taken from a mosaic
                        ' template's preview layer or directly from a raster template, matching
                        ' the mosaic branch above.
                        If TypeOf (layerFile.Layer) Is ESRI.ArcGIS.Carto.IMosaicLayer Then
                            pRasterInMosaicLayer = layerFile.Layer
                            pImageServLayerIn = pRasterInMosaicLayer.PreviewLayer
                            pRaster.Renderer = pImageServLayerIn.Renderer
                        ElseIf TypeOf (layerFile.Layer) Is ESRI.ArcGIS.Carto.IRasterLayer Then
                            pRasterLayerIn = layerFile.Layer
                            pRaster.Renderer = pRasterLayerIn.Renderer
                        End If
                    End If

                Catch ex As Exception
                    ' Failures while copying the renderer or labels are logged and reported as
                    ' False.
                    Write2Log("ApConfig.setLayerRenderer: " & ex.ToString, False, -1, True, "", Nothing)
                    Return False
                End Try
            End If
            ' True only means nothing threw. The renderer may still be unchanged, for example when
            ' the field was missing or the layer types did not match.
            Return True
        Catch ex As Exception
            Write2Log("ApConfig.setLayerRenderer: " & ex.ToString, False, -1, True, "", Nothing)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Opens a folder as an ArcInfo coverage workspace and returns it as IWorkspace. Any failure
    ''' yields Nothing instead of an exception.
    ''' </summary>
    Public Shared Function openAIWorkspace(ByVal sPath As String) As IWorkspace
        Dim pFWS As IFeatureWorkspace
        Try
            Dim pArcInfoWF As IWorkspaceFactory = New ArcInfoWorkspaceFactory
            pFWS = pArcInfoWF.OpenFromFile(sPath, 0)
        Catch ex As Exception
            pFWS = Nothing
        End Try
        Return pFWS
    End Function

    ''' <summary>
    ''' Finds a feature class inside the named coverage in two passes. The first pass matches
    ''' sCovFCName against each subset's AliasName, ignoring case. If nothing matches, the second
    ''' pass matches sType the same way. For example, empty sCovFCName with sType " Polygon "
    ''' searches for "polygon", and an empty sType searches for "point". Errors yield Nothing.
    ''' </summary>
    Public Shared Function openAICoverage(sCoverName As String, sPath As String, sType As String, sCovFCName As String, Optional pWorkspace As IFeatureWorkspace = Nothing) As IFeatureClass
        Dim pAICover As IFeatureClass
        openAICoverage = Nothing
        Try
            Dim pFDs As IFeatureDataset
            ' A workspace passed in takes precedence; sPath is opened only when no workspace was
            ' given and the path is not empty.
            If pWorkspace Is Nothing AndAlso sPath <> "" Then pWorkspace = openAIWorkspace(sPath)


            If Not pWorkspace Is Nothing Then
                pFDs = pWorkspace.OpenFeatureDataset(sCoverName)

                If Not pFDs Is Nothing Then
                    Dim pESD As IEnumDataset
                    pESD = pFDs.Subsets
                    If sCovFCName <> "" Then
                        sCovFCName = UCase(sCovFCName)
                        pAICover = pESD.Next
                        Do Until pAICover Is Nothing
                            If sCovFCName = UCase(pAICover.AliasName) Then
                                Return pAICover
                            End If
                            pAICover = pESD.Next
                        Loop
                    End If
                    ' Matches in the first pass return at once, so the function result is still
                    ' Nothing here and the second pass runs whenever the first found nothing.
                    If openAICoverage Is Nothing Then
                        If sType = "" Then sType = "point"
                        sType = LCase(Trim(sType))
                        ' Reset rewinds the enumerator, which the first pass may have already run
                        ' to its end.
                        pESD.Reset()
                        pAICover = pESD.Next
                        Do Until pAICover Is Nothing
                            If sType = LCase(pAICover.AliasName) Then
                                Return pAICover
                            End If
                            pAICover = pESD.Next
                        Loop
                    End If

                End If
            End If

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Reduces a geometry type to one of the words "arc", "polygon" or "point", the same words the
    ''' sType pass of openAICoverage compares against. Unlisted types return an empty string.
    ''' </summary>
    Public Shared Function getTypeName(geomType As esriGeometryType) As String
        getTypeName = ""
        Select Case geomType
            Case esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPath, esriGeometryType.esriGeometryLine, esriGeometryType.esriGeometryCircularArc, esriGeometryType.esriGeometryBezier3Curve, esriGeometryType.esriGeometryEllipticArc, esriGeometryType.esriGeometryRay
                getTypeName = "arc"
            Case esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryEnvelope, esriGeometryType.esriGeometryBag
                getTypeName = "polygon"
            Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint
                getTypeName = "point"
        End Select
    End Function

    ''' <summary>
    ''' Begins an edit session and an edit operation on the workspace through the shared Editor. It
    ''' does nothing if an edit session is already open, and still returns True in that case. It
    ''' returns False only when an exception was logged.
    ''' </summary>
    Public Shared Function startEditor(ByRef pWorkspace As IWorkspace, Optional ByVal pFC As IFeatureClass = Nothing) As Boolean
        startEditor = True
        Try
            ' This branch covers every workspace type other than file-system and local-database
            ' ones. For those types, pFC is registered as versioned before editing starts.
            If Not pWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace And Not pWorkspace.Type = esriWorkspaceType.esriLocalDatabaseWorkspace Then
                ' Check whether to register the supplied feature class pFC
                If ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then
                    If Not pFC Is Nothing Then
                        'Register as versioned if pFC is non-nothing
                        Dim pFDS As IFeatureDataset = pFC.FeatureDataset
                        ' Registration targets the feature dataset that owns the class when there
                        ' is one, and the standalone class otherwise.
                        If pFDS Is Nothing Then
                            ApConfigWork.apProgMgr.pUtils.Try2RegisterAsVersioned(pFC, True)
                        Else
                            ApConfigWork.apProgMgr.pUtils.Try2RegisterAsVersioned(pFDS, True)
                        End If
                    End If
                    ' StartOperation must be balanced by StopOperation, which stopEditor issues.
                    ' Callers are expected to call stopEditor after their edits.
                    ApConfigWork.Editor.StartEditing(pWorkspace)
                    ApConfigWork.Editor.StartOperation()
                End If
            Else
                If ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then
                    ApConfigWork.Editor.StartEditing(pWorkspace)
                    ApConfigWork.Editor.StartOperation()
                End If
            End If
        Catch ex As Exception
            Write2Log("startEditor: " & ex.ToString, True, -1, True, "", Nothing)
            startEditor = False
        End Try
    End Function

    ''' <summary>
    ''' Closes the open operation with sMsg as its label, then stops editing and saves the edits if
    ''' bSave is True. If no edit session is open, it does nothing and returns True. An exception
    ''' returns False without being logged.
    ''' </summary>
    Public Shared Function stopEditor(ByRef pWorkspace As IWorkspace, Optional bSave As Boolean = True, Optional sMsg As String = "") As Boolean
        stopEditor = True
        Try
            ' Workspaces of every type that startEditor starts are stopped here, including
            ' file-system and local database workspaces.
            If pWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace Or ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                If ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                    ApConfigWork.Editor.StopOperation(sMsg)
                    ApConfigWork.Editor.StopEditing(bSave)
                End If
            End If
        Catch ex As Exception
            stopEditor = False
        End Try
    End Function

    ''' <summary>
    ''' Looks up a command by UID in the application document's command bars and executes it.
    ''' Exceptions are not caught here and pass to the caller.
    ''' </summary>
    Public Sub zoom2Selected()
        Dim pDoc As ESRI.ArcGIS.Framework.IDocument = ApConfigWork.apProgMgr.pApp.Document
        Dim pUID As New UID
        pUID.Value = "{AB073B49-DE5E-11D1-AA80-00C04FA37860}"
        Dim pCommandBar As ESRI.ArcGIS.Framework.ICommandItem = pDoc.CommandBars.Find(pUID, False, False)
        'Zoom to selected features
        pCommandBar.Execute()

    End Sub

    ''' <summary>
    ''' Computes the factor from a dataset's XY map unit to eOutUnit, plus a Z factor. The XY factor
    ''' comes from MetersPerUnit for projected systems and from the angular ConversionFactor for
    ''' geographic systems, and is then multiplied by Meter2OtherUnit(eOutUnit). zFactor is the Z
    ''' unit's ConversionFactor divided by the absolute raw XY factor, rounded to 4 places. Example:
    ''' XY in feet (0.3048) and Z in meters (1) gives 1/0.3048 ≈ 3.2808.
    ''' </summary>
    Public Shared Function getDatasetLinearUnitConv(ByRef pDataset As IGeoDataset, ByRef eOutUnit As ApConfigBasic.OtherUnit, ByRef dMapUnit2OutUnit As Double, Optional ByRef zFactor As Double = 1, Optional ByRef sMsg As String = "", Optional ByRef sZUnitMsg As String = "") As Boolean
        Dim bOK As Boolean
        Dim pAngularUnit As IAngularUnit
        Dim pGCS As IGeographicCoordinateSystem
        Dim pLinearUnit As ILinearUnit
        Dim pPCS As IProjectedCoordinateSystem
        Dim pSR As ISpatialReference = Nothing
        Try
            zFactor = 1
            dMapUnit2OutUnit = 1
            bOK = True
            sMsg = ""
            sZUnitMsg = ""
            ' -1 is the marker for "no XY unit found". Every branch below that finds no unit
            ' leaves this value in place.
            dMapUnit2OutUnit = -1
            If pDataset IsNot Nothing Then
                pSR = pDataset.SpatialReference
                dMapUnit2OutUnit = -1
                If pSR IsNot Nothing Then
                    ' Select Case True runs the first branch whose test is True. An unknown
                    ' coordinate system, or any type not listed, keeps -1.
                    Select Case True
                        Case TypeOf pSR Is IProjectedCoordinateSystem Or TypeOf pSR Is IProjectedCoordinateSystem2 Or TypeOf pSR Is IProjectedCoordinateSystem3
                            pPCS = pSR
                            pLinearUnit = pPCS.CoordinateUnit
                            If pLinearUnit IsNot Nothing Then dMapUnit2OutUnit = pLinearUnit.MetersPerUnit
                        Case TypeOf pSR Is IGeographicCoordinateSystem Or TypeOf pSR Is IGeographicCoordinateSystem2
                            pGCS = pSR
                            pAngularUnit = pGCS.CoordinateUnit
                            If pAngularUnit IsNot Nothing Then dMapUnit2OutUnit = pAngularUnit.ConversionFactor
                        Case TypeOf pSR Is IUnknownCoordinateSystem
                            dMapUnit2OutUnit = -1
                    End Select
                    ' If no Z unit is set, zFactor is 1 and the message explains this. zFactor is
                    ' computed before the out-unit multiplication, so it relates Z to the raw XY
                    ' map unit. With the -1 marker, the absolute value makes the divisor 1.
                    pLinearUnit = pSR.ZCoordinateUnit
                    If pLinearUnit Is Nothing Then
                        zFactor = 1
                        sZUnitMsg = "Z-unit is not set: XY coordinate is used as Z-unit "
                    Else
                        zFactor = Math.Round(pLinearUnit.ConversionFactor / Math.Abs(dMapUnit2OutUnit), 4)
                    End If
                End If
            End If
                ' When no XY unit was found, the message is set, the factor is reset to 1 so
                ' callers still get a usable multiplier, and False is returned. The Finally block
                ' still runs.
                If dMapUnit2OutUnit = -1 Then
                    If sMsg = "" Then
                        sMsg = "XY coordinate unit is not set "
                    Else
                        sMsg = sMsg & vbCrLf & "XY coordinate unit is not set "
                    End If
                    dMapUnit2OutUnit = 1
                    bOK = False
                    Exit Function
                End If
            ' Chains map unit to meters with meters to the requested unit. For example, feet data
            ' with Meter2OtherUnit returning 1 for meters gives 0.3048.
            dMapUnit2OutUnit = dMapUnit2OutUnit * ApConfigBasic.Meter2OtherUnit(eOutUnit)
            Return bOK
        Catch ex As Exception
            bOK = False
            Return bOK
        Finally
            ' Finally runs on every exit path, including Exit Function and the Catch, and releases
            ' the spatial reference's COM wrapper.
            If pSR IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSR)
                pSR = Nothing
            End If
            pPCS = Nothing
            pGCS = Nothing
            pLinearUnit = Nothing
            pAngularUnit = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clears the selection of the focus map. If no application has been set, it does nothing.
    ''' </summary>
    Public Shared Sub clearSelection()
        If Not ApConfigWork.pApp Is Nothing Then
            Dim pMxDoc As IMxDocument
            Dim pMap As IMap
            pMxDoc = ApConfigWork.pApp.Document

            pMap = pMxDoc.FocusMap
            pMap.ClearSelection()
        End If
    End Sub

    ''' <summary>
    ''' Relies on the shared pMap and pDoc members, which must already hold the current map and
    ''' document. Refreshing the map redraws the view, and UpdateContents refreshes the table of
    ''' contents.
    ''' </summary>
    Public Shared Sub refreshMap(Optional bMapRefresh As Boolean = True, Optional bTOCRefresh As Boolean = True)
        If bMapRefresh Then
            Dim pAV As IActiveView
            pAV = pMap
            pAV.Refresh()
        End If

        If bTOCRefresh Then
            pDoc.UpdateContents()
        End If
    End Sub

    ''' <summary>
    ''' Sets the view extent to the layer's extent. A layer that cannot be cast to IGeoDataset
    ''' throws, and the error is logged. No Refresh is called here.
    ''' </summary>
    Public Sub zoom2Layer(ByVal flTarget As ILayer)
        Try
            If flTarget Is Nothing Then Exit Sub
            Dim pGeoDS As IGeoDataset
            Dim pEnvelope As IEnvelope
            Dim pAV As IActiveView
            pGeoDS = flTarget
            pEnvelope = pGeoDS.Extent
            pAV = pMap
            pAV.Extent = pEnvelope
        Catch ex As Exception
            Write2Log(Me.GetType.ToString & ": " & ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Executes a command found by UID in the command bars, like zoom2Selected, but any failure is
    ''' logged instead of passed to the caller.
    ''' </summary>
    Public Sub zoom2FullExtent()
        Dim pUID As New UID
        Try
            Dim pDoc As ESRI.ArcGIS.Framework.IDocument = ApConfigWork.apProgMgr.pApp.Document
            pUID.Value = "{0830FB35-7EE6-11D0-87EC-080009EC732A}"
            Dim pCommandBar As ESRI.ArcGIS.Framework.ICommandItem = pDoc.CommandBars.Find(pUID, False, False)
            'the next line of code will trigger the command
            pCommandBar.Execute()
        Catch ex As Exception
            Write2Log(Me.GetType.ToString & ", " & ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the application only when a non-Nothing value is passed in.
    ''' </summary>
    Public Shared Sub init(pApp As IApplication)
        If Not pApp Is Nothing Then ApConfigWork.pApp = pApp
    End Sub
    ''' <summary>
    ''' Keeps any application already stored and uses pAppIn only when none is set. If
    ''' configFileName is already loaded, nothing else happens. Otherwise the framework extension is
    ''' found by its UID value if it is not yet known, and initConfig loads the configuration and
    ''' sets up logging.
    ''' </summary>
    Public Shared Sub init(pAppIn As IApplication, configFileName As String, Optional ByVal bCreateLog As Boolean = True, Optional ByVal LogFileHd As String = "Ap", Optional ByVal LogFilePath As String = "")
        If pApp Is Nothing Then pApp = pAppIn
        Dim bLoaded As Boolean = XMLLoaded(configFileName)

        If bLoaded Then

        Else
            If pApProgMgr Is Nothing Then
                Dim pUID As New UID
                pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
                pApProgMgr = pApp.FindExtensionByCLSID(pUID)
            End If
            bLoaded = ApConfig.initConfig(configFileName, bCreateLog, LogFileHd, 0, LogFilePath)
        End If
    End Sub


    ''' <summary>
    ''' Forwards to the two-argument SimplifyGeometry overload with a fixed second argument of
    ''' 250.0.
    ''' </summary>
    Public Overloads Shared Function SimplifyGeometry(inGeom As IGeometry) As IGeometry
        Return SimplifyGeometry(inGeom, 250.0)
    End Function


End Class
