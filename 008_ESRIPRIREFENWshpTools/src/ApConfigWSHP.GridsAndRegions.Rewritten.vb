Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports System.Threading
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports atcUtility

Partial Public Class ApConfigWSHP
    Inherits ApConfig

    ''' <summary>
    ''' Find the longest geometry inside gemoetry collection and if it doesn't exist return null(Nothing in VB).
    ''' </summary>
    ''' <param name="pGeomCol">a geometry collection with size greater than 0.</param>
    Public Shared Function GetLongestGeometry(ByVal pGeomCol As IGeometryCollection) As IGeometry

        Dim iGeo As Short
        Dim iLongestGeoIndex As Double
        Dim pGeom As IGeometry
        Dim pLongestGeom As IGeometry = Nothing

        Try
            For iGeo = 0 To pGeomCol.GeometryCount - 1
                pGeom = pGeomCol.Geometry(iGeo)
                Dim pPolyline As IPointCollection = New Polyline
                pPolyline = pGeom
                Dim pCurve As ICurve
                pCurve = pPolyline

                If iGeo = 0 Then
                    pLongestGeom = pGeom
                    iLongestGeoIndex = pCurve.Length
                Else
                    If pCurve.Length > iLongestGeoIndex Then
                        iLongestGeoIndex = pCurve.Length
                        pLongestGeom = pGeom
                    End If
                End If
            Next

        Catch ex As Exception
            pLongestGeom = Nothing
        End Try

        Return pLongestGeom
    End Function


    ''' <summary>
    ''' Copy memory grid to a permanent disk on the location defined by workspacepath 
    ''' </summary>
    ''' <param name="workspacePath">the parent folder of the output raster. If it is empty string then the geoprocessing workspace (or scratch workspace) is used.</param>
    Public Shared Function MakePermanentGrid(ByVal raster As IRaster, ByVal workspacePath As String, ByVal saveName As String, ByVal overwrite As Boolean, ByRef exMessage As String) As IRasterDataset

        Dim pRasterBand As IRasterBand
        Dim pRasterBandCol As IRasterBandCollection
        Dim pRasterDs As IRasterDataset
        Dim pOutRaster As IRasterDataset
        Dim pWorkspace As IWorkspace = Nothing
        Dim pWorkspaceFact As IWorkspaceFactory2 = Nothing
        Dim pDataset As IDataset
        Dim pGP As IGeoProcessor

        Try
            If (workspacePath = "") Then
                ' if no workspacepath given, try use GeoProcessor env path
                pGP = New GeoProcessor
                workspacePath = pGP.GetEnvironmentValue(K_ENVNAME_WORKSPACE)
                If (workspacePath = "") Then
                    workspacePath = pGP.GetEnvironmentValue(K_ENVNAME_SCRATCHWORKSPACE)
                    ' Workspace is tried first, then the scratch workspace; with neither set, the
                    ' function stops before touching the raster.
                    If (workspacePath = "") Then
                        exMessage = "Raster can not be copied to empty workspace path!"
                        MakePermanentGrid = Nothing
                        Exit Function
                    End If
                End If
            End If
            pRasterBandCol = raster
            ' The copy source is the dataset behind the first band, so a multi-band in-memory
            ' raster is copied through the dataset of band 0.
            pRasterBand = pRasterBandCol.Item(0)
            pRasterDs = pRasterBand.RasterDataset
            If Not pRasterDs.CanCopy Then
                exMessage = "Cannot copy the raster dataset " & pRasterDs.CompleteName
                Return Nothing
            End If

            ' A missing raster comes back as Nothing here and leaves the copy path open; an
            ' existing one must be deleted first or the call ends.
            pOutRaster = OpenGridDataset(workspacePath, saveName, exMessage)
            If Not pOutRaster Is Nothing Then
                If overwrite Then
                    pDataset = pOutRaster
                    If pDataset.CanDelete Then
                        pDataset.Delete()
                    Else
                        exMessage = "Cannot delete the raster dataset " & saveName
                        Return Nothing
                    End If
                Else
                    exMessage = saveName & " exist in " & workspacePath
                    Return Nothing
                End If
            End If
            Dim pUtil As ApUtilsGen = New ApUtilsGen()
            pWorkspace = pUtil.OpenVectorWorkSpace(workspacePath, 0)
            If pWorkspace Is Nothing Then
                exMessage = String.Concat("Cannot create a raster workspace for the path ", workspacePath, ".")
                Return Nothing
            End If
            pGP = New GeoProcessor
            ' The caller's geoprocessor settings are saved so the copy neither adds a layer to the
            ' map nor leaves the overwrite flag changed.
            Dim bAddOutputsToMap As Boolean = pGP.AddOutputsToMap
            Dim bOverwriteOutput As Boolean = pGP.OverwriteOutput
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = overwrite
            Dim pArg As IVariantArray = New VarArray
            pArg.Add(pRasterDs)
            pArg.Add(workspacePath & "\" & saveName)
            Try
                pGP.Execute("CopyRaster_management", pArg, Nothing)
            Finally
                pGP.AddOutputsToMap = bAddOutputsToMap
                pGP.OverwriteOutput = bOverwriteOutput
            End Try
            ' The raster is reopened from disk so the caller gets the saved dataset rather than
            ' the in-memory source.
            pOutRaster = OpenGridDataset(workspacePath, saveName, exMessage)
            Return pOutRaster
        Catch ex As Exception
            exMessage = ex.ToString
            Return Nothing
        Finally
            If Not (pWorkspace Is Nothing) Then
                ' release objct from memory
                Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
            If Not (pWorkspaceFact Is Nothing) Then
                ' release objct from memory
                Marshal.ReleaseComObject(pWorkspaceFact)
                pWorkspaceFact = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Return the IRasterDataset interface by opening raster on workspacePath with dataset name.
    ''' </summary>
    ''' <param name="workspacePath">Raster workspace folder path.</param>
    ''' <param name="saveName">raster file name.</param>
    ''' <param name="exMessage">exception message.</param>
    Public Shared Function OpenGridDataset(ByVal workspacePath As String, ByVal saveName As String, ByRef exMessage As String) As IRasterDataset
        Dim pUtils As ApUtilsGen = New ApUtilsGen()
        Dim pRasterWork As IRasterWorkspace = Nothing
        Dim pRMBanc As IRasterWorkspace = Nothing
        Dim pWorkspace As IWorkspace = Nothing
        Dim pWorkspaceFact As IWorkspaceFactory2 = Nothing
        Try
            ' A trailing backslash is stripped so "C:\data\" and "C:\data" open the same
            ' workspace.
            If (workspacePath.EndsWith("\")) Then
                workspacePath = workspacePath.Substring(0, workspacePath.Length - 1)
            End If

            pWorkspace = pUtils.OpenVectorWorkSpace(workspacePath, 0)
            If pWorkspace Is Nothing Then
                OpenGridDataset = Nothing
                exMessage = "Workspace " & workspacePath & " does not exist."
                Exit Function
            End If
            Dim pRasterDs As IRasterDataset

            ' Folder workspaces are reopened through the raster workspace factory by path; other
            ' workspace types are cast straight to IRasterWorkspace.
            If pWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                pRasterWork = pUtils.OpenRasterWorkspace(pWorkspace.PathName)
                pRasterDs = pRasterWork.OpenRasterDataset(saveName)
            Else
                pRMBanc = pWorkspace
                pRasterDs = pRMBanc.OpenRasterDataset(saveName)
            End If
            OpenGridDataset = pRasterDs
            Exit Function
        Catch ex As Exception
            ' hope for a catch
            OpenGridDataset = Nothing
            Exit Function
        Finally
            ' Only the workspace objects are released; the returned dataset stays live for the
            ' caller.
            If Not pRasterWork Is Nothing Then
                ' release objct from memory
                Marshal.ReleaseComObject(pRasterWork)
                pRasterWork = Nothing
            End If
            If Not (pWorkspace Is Nothing) Then
                ' release objct from memory
                Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
            If Not (pRMBanc Is Nothing) Then
                ' release objct from memory
                Marshal.ReleaseComObject(pRMBanc)
                pRMBanc = Nothing
            End If
            If Not (pWorkspaceFact Is Nothing) Then
                ' release objct from memory
                Marshal.ReleaseComObject(pWorkspaceFact)
                pWorkspaceFact = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Set the default Raster Analysis environment settings for temporal work.
    ''' </summary>
    ''' <param name="geoGrid">geoGrid dataset to set cell size and map extent.</param>
    ''' <param name="exceptionMessage">Exception Message.</param>
    ''' <param name="workspace">IWorkspace interface for temporal workspace.</param>
    Public Shared Function SetNewDefaultEnvironment(ByVal geoGrid As IGeoDataset, _
                                                     ByRef exceptionMessage As String, _
                                                                        Optional ByRef workspace As IWorkspace = Nothing) _
                                                                        As IRasterAnalysisEnvironment
        Try
            If TypeOf geoGrid Is IRaster Then
                Dim pEnvironment As IRasterAnalysisEnvironment
                pEnvironment = New RasterAnalysis

                Dim pRstProps As IRasterProps
                pRstProps = geoGrid
                Dim pCellSize As Object = pRstProps.MeanCellSize().X
                ' A mean cell size of 0 leaves the default cell size in place.
                If pCellSize <> 0 Then
                    pEnvironment.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, pCellSize)
                End If
                Dim workspatePath As String
                ' With no workspace passed in, a new timestamped temp folder is made and opened;
                ' because the parameter is ByRef, the caller receives that workspace.
                If (workspace Is Nothing) Then
                    workspatePath = GetTempRasterWorkspace()
                    workspace = ApConfigWork.pApProgMgr.pUtils.OpenRasterWorkspace(workspatePath)
                End If

                If (Not workspace Is Nothing) Then
                    pEnvironment.OutWorkspace = workspace
                End If
                If (Not pRstProps.Extent Is Nothing) Then
                    pEnvironment.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pRstProps.Extent, geoGrid)
                End If
                If (Not pRstProps.SpatialReference Is Nothing) Then
                    pEnvironment.OutSpatialReference = pRstProps.SpatialReference
                End If
                ' Later RasterAnalysis objects pick up these cell size, extent, workspace and
                ' spatial reference values as their defaults.
                pEnvironment.SetAsNewDefaultEnvironment()
                Return pEnvironment
            Else
                ' Non-raster input returns Nothing without setting exceptionMessage.
                Return Nothing
            End If
        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Return the path of temporal dir.
    ''' </summary>
    ''' <param name="tempdir">Name of temp folder, if it is "" then use the system temp folder</param>
    Public Shared Function GetTempRasterWorkspace(Optional ByVal tempdir As String = "") As String
        Try
            If tempdir = "" Then
                ' GetTempPath ends with a separator; a caller-supplied tempdir must end with one
                ' too, since the name is appended directly.
                tempdir = System.IO.Path.GetTempPath()

            End If
            ' The name has second resolution, e.g. "AH" plus 14 digits in yyyyMMddHHmmss form. Two
            ' calls in the same second get the same folder, which the Exists check reuses.
            Dim timestr As String = Now().ToString("yyyyMMddHHmmss")
            tempdir &= "AH" & timestr & "\"
            If Not System.IO.Directory.Exists(tempdir) Then
                System.IO.Directory.CreateDirectory(tempdir)
            End If
            ' The path is returned with a trailing backslash, or Nothing if the folder could not
            ' be created.
            Return tempdir
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Set the busy cursor when loading or at times of heavy processing, and set it to default after. (iCursorID = 3 for busy ; iCursorID = 0 for default)
    ''' </summary>
    ''' <param name="iCursorID">3 for busy , 0 for default</param>
    Public Shared Function UpdateMouseCursor(ByVal iCursorID As Integer, Optional ByVal pMouseCursor As MouseCursor = Nothing) As Integer
        ' Any cursor error is ignored, so a failed cursor change never interrupts processing.
        On Error Resume Next
        If pMouseCursor Is Nothing Then
            pMouseCursor = New MouseCursor
        End If
        pMouseCursor.SetCursor(iCursorID)
    End Function

    ''' <summary>
    ''' Reapplies selection to a feature layer, optionally will refresh active view (must set bRefresh to True)
    ''' </summary>
    ''' <param name="pFeatureLayer">the input feature layer to set selection on</param>
    ''' <param name="pSelectionSet">the input selection set</param>
    ''' <param name="pMap">map to do refresh on</param>
    ''' <param name="bRefresh">do refersh (optional, default : False)</param>
    Public Shared Sub ReApplySelection(ByVal pFeatureLayer As IFeatureLayer, ByVal pSelectionSet As ISelectionSet, Optional ByVal pMap As IMap = Nothing, Optional ByVal bRefresh As Boolean = False)

        If pFeatureLayer Is Nothing Then
            Exit Sub
        End If
        Dim pFeatureSelection As ESRI.ArcGIS.Carto.IFeatureSelection
        pFeatureSelection = pFeatureLayer

        pFeatureSelection.SelectionSet = pSelectionSet
        ' The map is refreshed only when a map is given and bRefresh is True.
        If Not pMap Is Nothing Then
            If bRefresh = True Then
                ' refresh layer & map
                Dim pSelEvents As ESRI.ArcGIS.Carto.ISelectionEvents = pMap
                ' SelectionChanged is raised before the redraw so selection listeners update along
                ' with the view.
                pSelEvents.SelectionChanged()
                Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView
                pActiveView = pMap
                pActiveView.Refresh()
            End If
        End If

    End Sub

    Public Shared Function ParseNumberWithRegionalSettingsDelimiter(ByVal NumbertoParse As String) As String
        Try

            Dim numdel As String = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator
            ' A string that already holds the culture's separator is returned unchanged. Example:
            ' under a "," culture, "3.5" becomes "3,5" but "3,5" is left alone. Cultures with
            ' other separators are never altered.
            If InStr(NumbertoParse, numdel) = 0 Then
                If numdel = "." Then
                    ' should only have commas if they're anything
                    If InStr(NumbertoParse, ",") > 0 Then
                        NumbertoParse = Replace(NumbertoParse, ",", numdel)
                    End If
                ElseIf numdel = "," Then
                    ' should only have periods if they're anything
                    If InStr(NumbertoParse, ".") > 0 Then
                        NumbertoParse = Replace(NumbertoParse, ".", numdel)
                    End If
                End If
            End If
        Catch ex As Exception
            Return NumbertoParse
        End Try

        Return NumbertoParse

    End Function

    Public Shared Function runPython(ByVal cmd As String, ByVal args As String) As Double
        ' -99999 is the result when the process fails to start, throws, or prints something that
        ' is not a single number.
        Dim result As Double = -99999
        Try
            Dim start As New ProcessStartInfo()
            start.FileName = cmd  ' "path of your python inerpreter which could be like C:\python26\python.exe"
            start.Arguments = args
            start.UseShellExecute = False
            start.RedirectStandardOutput = True
            start.WindowStyle = ProcessWindowStyle.Hidden

            Using proc As Process = Process.Start(start)
                Using reader As StreamReader = proc.StandardOutput
                    ' Only standard output is redirected; ReadToEnd blocks until the script closes
                    ' it, so the call waits for the script to finish.
                    Dim stderr As String = reader.ReadToEnd() ' here is the oupput of your script
                    ' Python prints "." as its decimal point, so it is swapped for the culture's
                    ' separator before TryParse with the current culture. Example: "2.5" becomes
                    ' "2,5" under a "," culture.
                    stderr = Replace(stderr, ".", System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)

                    ' TryParse allows leading and trailing whitespace, so a trailing newline still
                    ' parses, but any other text in the output gives -99999.
                    If Not Double.TryParse(stderr, result) Then 'parse to double
                        result = -99999
                    End If
                    Console.Write(stderr)
                End Using
            End Using

        Catch ex As Exception


        End Try

        Return result
    End Function


End Class
