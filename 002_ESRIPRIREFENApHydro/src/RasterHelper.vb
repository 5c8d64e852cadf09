' Shared helpers for ArcObjects raster work in a hydrology tool. They set up Spatial Analyst
' environments, turn point coordinates into cell indices and cell centres, and snap points to grid
' cells. They also build a flow-direction "bowl" from a cost back link, copy grids, build
' attribute tables and check the Spatial Analyst license. The class has no fields, so the state
' its methods share lives outside it: in the stack of default raster analysis environments, which
' SetNewDefaultEnvironment pushes and callers such as ExtractByPolygonConOp must pop, and in
' geoprocessor settings (AddOutputsToMap, OverwriteOutput, Mask, SnapRaster, Extent), which the
' geoprocessing methods save and put back. GetTempRasterWorkspace and GetTempBaseName supply the
' scratch folders and names that the conversion, bowl and snapping methods write interim data
' into. Most methods report failure through a ByRef message and a Nothing, False, zero or empty
' result rather than by throwing.
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst

Imports System.Runtime.InteropServices
Imports System.IO

Public Class RasterHelper
  'This raster class relies on DataSourcesRaster.dll and Geodatabase.dll


  ''' <summary>
  ''' Set up an environment in which to conduct spatial analysis
  ''' </summary>
  ''' <param name="geoGrid"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function SetNewDefaultEnvironment(ByVal geoGrid As IGeoDataset, ByRef exceptionMessage As String, Optional ByRef workspace As IWorkspace = Nothing) As IRasterAnalysisEnvironment
    Try
      Dim pRaster As IRasterProps
      'Make sure we are working with raster data, if not no new environment is created
      If TypeOf geoGrid Is IRaster Then
        pRaster = geoGrid
      Else
        Return Nothing
      End If
      Dim pRastAnalEnv As IRasterAnalysisEnvironment
      pRastAnalEnv = New RasterAnalysis

      ' Only the X component of the mean cell size is used, so a raster with 30 by 20 cells gets
      ' an analysis cell size of 30. A zero width leaves the cell size setting at the
      ' environment's current default.
      Dim vCellSize As Object = pRaster.MeanCellSize().X
      'this is a major change as cell size warping of all layers causes major timeout problems.
      'you need to either resample beforehand or reproject the layer the river is coming from
      'so this isn't a problem a second time around
      If vCellSize <> 0 Then Call pRastAnalEnv.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, vCellSize)
      'Using temp workspace to store all interim rasters.
      Dim tempcgrid As String
      ' The workspace parameter is ByRef: when the caller passes none, a new timestamped temp
      ' folder is opened and handed back, so the caller can send later interim rasters to the same
      ' place.
      If workspace Is Nothing Then
        tempcgrid = GetTempRasterWorkspace()
        workspace = ApFramework.ApConfigWork.pApProgMgr.pUtils.OpenRasterWorkspace(tempcgrid)
      End If
      If Not workspace Is Nothing Then
        pRastAnalEnv.OutWorkspace = workspace
      End If
      If Not pRaster.Extent Is Nothing Then
        ' The extent is the raster's own, with geoGrid as the snap source, so cells made under
        ' this environment line up with the input grid.
        Call pRastAnalEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pRaster.Extent, geoGrid)
      End If

      If Not pRaster.SpatialReference Is Nothing Then
        pRastAnalEnv.OutSpatialReference = pRaster.SpatialReference
      End If

      ' Pushes this environment onto the default-environment stack; operators created afterwards
      ' use it until RestoreToPreviousDefaultEnvironment pops it, and that pop is left to the
      ' caller.
      pRastAnalEnv.SetAsNewDefaultEnvironment()

      Return pRastAnalEnv

    Catch ex As Exception
      ' The message and stack trace are joined with a comma, and Nothing is returned so the caller
      ' knows no environment was pushed.
      exceptionMessage = ex.Message & "," & ex.StackTrace
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Get Grid mean Cell size
  ''' </summary>
  ''' <param name="raster"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetMeanCellSize(ByVal raster As IRaster, ByRef exceptionMessage As String) As Double
    Try
      Dim pRaster As IRaster
      Dim pRasterProps As IRasterProps
      pRaster = raster
      pRasterProps = pRaster
      Dim pRasterBandCol As IRasterBandCollection
      Dim pRasterBand As IRasterBand
      pRasterBandCol = pRasterProps
      pRasterBand = pRasterBandCol.Item(0)
      ' Averages the X and Y cell sizes, e.g. 30 and 20 give 25, unlike SetNewDefaultEnvironment,
      ' which takes X alone. A failure returns 0.0 with the text in exceptionMessage.
      Return (pRasterProps.MeanCellSize.X + pRasterProps.MeanCellSize.Y) / 2
    Catch ex As Exception
      exceptionMessage = ex.Message & "," & ex.StackTrace
      Return 0.0
    End Try
  End Function
  ''' <summary>
  ''' Get raster statistics object
  ''' </summary>
  ''' <param name="raster">
  ''' </param>
  ''' <returns>
  ''' Raster statistics that assume first raster dataset in irasterbandcollection
  ''' </returns>
  ''' <remarks>
  ''' </remarks>
  Public Shared Function GetRasterStatistics(ByVal raster As IRaster, ByRef exceptionMessage As String) As IRasterStatistics
    Try
      Dim pRasterBandCol As IRasterBandCollection = raster
      ' Statistics come from band 0 only; other bands of a multiband raster are not looked at.
      Dim pRasterstats As IRasterStatistics = pRasterBandCol.Item(0).Statistics()

      Return pRasterstats
    Catch ex As Exception
      exceptionMessage = ex.Message & "," & ex.StackTrace
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Return the map tip of the raster cell under the point
  ''' </summary>
  ''' <param name="point"></param>
  ''' <param name="rasterLayer"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetCellValue(ByVal point As IPoint, ByVal rasterLayer As IRasterLayer, ByRef exceptionMessage As String) As String
    Dim pArr As IArray
    Dim pIdentifiedObj As IRasterIdentifyObj
    Dim strMapTip As String
    Try
      Dim pIdentify As IIdentify = rasterLayer
      ' Identify on a raster layer gives an array of identify objects; only the first element's
      ' map tip, the text shown for the cell under the point, is returned, and Nothing when
      ' Identify gives no array.
      pArr = pIdentify.Identify(point)

      If Not (pArr Is Nothing) Then
        pIdentifiedObj = pArr.Element(0)
        strMapTip = pIdentifiedObj.MapTip
      End If

      Return strMapTip

    Catch ex As Exception
      exceptionMessage = ex.Message & "," & ex.StackTrace
      Return Nothing
    Finally
      ' The array and identify object are released on every path, after the map tip string has
      ' been read, since the returned string does not depend on them.
      If Not pIdentifiedObj Is Nothing Then
        Marshal.ReleaseComObject(pIdentifiedObj)
        pIdentifiedObj = Nothing
      End If
      If Not pArr Is Nothing Then
        Marshal.ReleaseComObject(pArr)
        pArr = Nothing
      End If
    End Try
  End Function

  ''' <summary>
  ''' A unique name for a scratch dataset or file: "tmp" and eight hex digits of a new Guid. No file
  ''' is created, so calls in a row never get the same name back.
  ''' </summary>
  Public Shared Function GetTempBaseName() As String
    Return "tmp" & Guid.NewGuid().ToString("N").Substring(0, 8)
  End Function

  ''' <summary>
  ''' Get New Temp Folder Under Temp Folder
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetTempRasterWorkspace(Optional ByVal tempdir As String = "") As String
    Try
      ' An empty argument means the user temp path, which ends with a separator; a caller-supplied
      ' folder must also end with one, since the new folder name is appended directly.
      If tempdir = "" Then
        tempdir = System.IO.Path.GetTempPath
      End If

      Dim tempcgrid As String

      ' The folder name carries the time only to the second, so calls within the same second get
      ' the same folder: the Exists check lets the later call succeed and the callers then share
      ' it. The returned path ends with a backslash, which the geoprocessing bowl methods rely on
      ' when they append grid names.
      tempcgrid = Now.ToString("yyyyMMddHHmmss")
      tempdir = tempdir & "AH" & tempcgrid & "\"
      If Not Directory.Exists(tempdir) Then
        Directory.CreateDirectory(tempdir)
      End If


      Return tempdir
    Catch ex As Exception
      ' Nothing means the folder could not be made; no message is given.
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Get AppData/Local/Temp Folder
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetTempVectorWorkspace(ByRef exMessage As String) As IWorkspace
    Try
      Dim dummytrace As Boolean
      ' Each call makes a new temp folder and a file geodatabase named AHTemp.gdb inside it, so
      ' the workspace is apart from earlier calls unless they ran in the same second. On an
      ' exception the text goes to exMessage and Nothing is returned.
      Dim tempdir As String = GetTempRasterWorkspace()
      Dim ws As IWorkspace = (New ApFramework.ApUtilsGen).Try2OpenOrCreateFileGDB(tempdir, "AHTemp.gdb", 0, dummytrace, Nothing, True)

      Return ws
    Catch ex As Exception
      exMessage = ex.ToString
    End Try

  End Function

  ''' <summary>
  ''' 
  ''' </summary>
  ''' <param name="raster"></param>
  ''' <param name="zoneList"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function ReturnZoneList(ByVal raster As IRaster, ByRef zoneList() As Long, ByRef exceptionMessage As String) As Boolean
    Dim pCursor As ICursor

    Try
      Dim pBandCol As IRasterBandCollection = raster

      ' Zones come from the attribute table of band 0; a band without an attribute table makes the
      ' search below throw, so the method returns False with the message.
      Dim pTab As ITable = pBandCol.Item(0).AttributeTable

      pCursor = pTab.Search(Nothing, False)
      Dim pRow As IRow

      pRow = pCursor.NextRow
      ' One row is read per pass and the array grows by one with ReDim Preserve, so zoneList ends
      ' with exactly RowCount entries in cursor order, e.g. rows with values 3, 7 and 9 give {3,
      ' 7, 9}. An empty table leaves zoneList untouched and still returns True.
      For i As Long = 0 To pTab.RowCount(Nothing) - 1
        ReDim Preserve zoneList(i)

        ' The Value field of a raster attribute table holds the cell value each row stands for; it
        ' is stored as Long.
        zoneList(i) = pRow.Value(pTab.FindField("Value"))
        pRow = pCursor.NextRow
      Next
      Return True

    Catch ex As Exception
      exceptionMessage = ex.Message & "," & ex.StackTrace
      Return False

    Finally
      ' The cursor is released on every path, including after a failed read.
      If Not pCursor Is Nothing Then
        Marshal.ReleaseComObject(pCursor)
        pCursor = Nothing
      End If
    End Try
  End Function
  ''' <summary>
  ''' Convert Geometry to Raster with cell value 1. without setting an environment.
  ''' </summary>
  ''' <param name="path"></param>
  ''' <param name="geometry"></param>
  ''' <param name="tempdir">interim production</param>
  ''' <param name="exMessage"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function ConvertGeometryToGrid(ByVal path As String, ByVal geometry As IGeometry, ByRef exMessage As String, Optional ByRef tempdir As String = "") As IRaster
    Try
      Dim shapename As String = GetTempBaseName()
      ' exMessage must be empty on entry: any text, even left from an earlier call, is read as a
      ' shapefile failure and Nothing is returned.
      Dim shape As IFeatureClass = GDBHelper.CreateShapefile(path, shapename, geometry, exMessage)
      If exMessage <> "" Then Return Nothing

      Dim dataset As IDataset = shape
      Dim ws As IWorkspace = dataset.Workspace
      Dim gridws As IWorkspace = Nothing
      ' A non-empty tempdir is opened as the grid workspace; if it is empty or cannot be opened, a
      ' new temp folder is used and written back through the ByRef tempdir so the caller knows
      ' where the grid was written.
      If tempdir <> "" Then
        gridws = ApFramework.ApConfigWork.pApProgMgr.pUtils.OpenRasterWorkspace(tempdir)
      End If

      If IsNothing(gridws) Then
        tempdir = GetTempRasterWorkspace()
        gridws = ApFramework.ApConfigWork.pApProgMgr.pUtils.OpenRasterWorkspace(tempdir)
      End If

      ' add a dummy feature to allow the conversion to grid to work
      Dim feature As IFeature = shape.CreateFeature()
      feature.Shape = geometry
      ' The single feature holds the geometry with ID 1, so the conversion gives value 1 to every
      ' cell the geometry covers and NoData to the rest.
      Dim index As Long = shape.FindField("ID")
      feature.Value(index) = 1
      feature.Store()

      Dim descriptor As IFeatureClassDescriptor = New FeatureClassDescriptor
      ' The descriptor names ID as the field whose value is written into the cells.
      descriptor.Create(shape, Nothing, "ID")

      Dim pConversionOp As IConversionOp
      pConversionOp = New RasterConversionOp
      shapename = GetTempBaseName()
      ' No environment is set here, so cell size, extent and snapping come from whatever default
      ' analysis environment is current; ExtractByPolygonConOp pushes one before calling. A second
      ' fresh base name keeps the grid's name apart from the shapefile's.
      Dim dataset2 As IRasterDataset = pConversionOp.ToRasterDataset(DirectCast(descriptor, IGeoDataset), "GRID", gridws, shapename)
      Dim activeLayerGeoDEMGrid As IRaster = dataset2.CreateDefaultRaster()
      ' The interim shapefile is deleted once the grid exists; the grid stays in gridws and
      ' belongs to the caller.
      If dataset.CanDelete Then
        dataset.Delete()
      End If

      Return activeLayerGeoDEMGrid

    Catch ex As Exception
      exMessage = ex.ToString
      Return Nothing
    End Try

  End Function
  ''' <summary>
  ''' per the online help file and also the code snippet for the ExtractByMaskConOp which will not run in a geoprocessor raster object.
  ''' http://help.arcgis.com/EN/ARCGISDESKTOP/10.0/help/index.html#//009z0000011s000000.htm
  ''' set to the extent of something else and set snap to something else it worked very nicely
  ''' </summary>
  ''' <param name="inGeo"></param>
  ''' <param name="inGeometry"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function ExtractByPolygonConOp(ByVal inGeo As IGeoDataset, ByVal inGeometry As IGeometry, ByVal shapePath As String, ByRef exMessage As String) As IGeoDataset
    Dim pRaster As IRaster
    Dim pRasterEnv As IRasterAnalysisEnvironment
    ' The first push takes cell size, workspace and spatial reference from inGeo; the extent is
    ' then narrowed to the geometry's envelope, still snapped to inGeo, and pushed a second time.
    pRasterEnv = SetNewDefaultEnvironment(inGeo, exMessage)
    'Set environment's extent and snap properties
    Try
      pRasterEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, inGeometry.Envelope, inGeo)
      pRasterEnv.SetAsNewDefaultEnvironment()

      Dim pConOp As IConditionalOp = New RasterConditionalOp

      ' Made under the narrowed environment, the geometry grid is 1 inside and NoData outside.
      ' exMessage must be empty on entry for the check below to mean a failed conversion.
      pRaster = ConvertGeometryToGrid(shapePath, inGeometry, exMessage)
      If exMessage <> "" Then Return Nothing

      ' Con with no false raster takes inGeo's value where the geometry grid is true and gives
      ' NoData elsewhere, so the result is inGeo clipped to the polygon within its envelope.
      Return pConOp.Con(pRaster, inGeo)
    Catch ex As Exception
      exMessage = ex.Message
      Return Nothing
    Finally
      ' Pops the environment, pushed twice above, so later operators see the previous default again.
      pRasterEnv.RestoreToPreviousDefaultEnvironment()
      pRasterEnv.RestoreToPreviousDefaultEnvironment()
    End Try
  End Function

  ''' <summary>
  ''' Copies the dataset behind raster to workspacePath\saveName and returns the copy reopened by
  ''' name. An empty path falls back to the geoprocessor's workspace setting and then its scratch
  ''' workspace. A dataset already under that name is deleted only when overwrite is True; otherwise
  ''' the call stops with a message.
  ''' </summary>
  Public Shared Function MakePermanentGrid(ByVal raster As IRaster, ByVal workspacePath As String, ByVal saveName As String, ByVal overwrite As Boolean, ByRef exMessage As String) As IRasterDataset
    Dim pRasWS As IWorkspace
    Dim geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = Nothing
    Dim bClearHistory, brewrite As Boolean
    Try
      If workspacePath = "" Then
        Dim geoproc As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
        workspacePath = geoproc.GetEnvironmentValue("workspace")
        If workspacePath = "" Then
          workspacePath = geoproc.GetEnvironmentValue("scratchworkspace")
          If workspacePath = "" Then
            exMessage = "Raster can not be copied to empty workspace path!"
            Return Nothing
          End If
        End If
      End If

      Dim pBandCol As IRasterBandCollection = raster
      ' The copy is made from the stored dataset behind band 0, not from the IRaster object
      ' itself; a dataset that reports it cannot be copied stops the call here.
      Dim pDSinput As IRasterDataset = pBandCol.Item(0).RasterDataset
      If pDSinput.CanCopy = False Then
        exMessage = "Cannot copy the raster dataset " & pDSinput.CompleteName
        Return Nothing
      End If



      Dim pDataset As IDataset
      ' A Nothing result means no dataset of that name could be opened, which is taken to mean
      ' there is no name clash.
      Dim pRASdset As IRasterDataset = OpenGridDataset(workspacePath, saveName, exMessage)
      'if workspace has no raster dataset with table name, then pRasDset is nothing
      If Not pRASdset Is Nothing Then
        If overwrite Then
          pDataset = pRASdset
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

      ' Open the raster workspace that contains the image
      pRasWS = (New ApFramework.ApUtilsGen).OpenVectorWorkSpace(workspacePath, 0)
      If pRasWS Is Nothing Then
        exMessage = "Cannot create a raster workspace for the path " & workspacePath & "."
        Return Nothing
      End If


      geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
      Dim tcancel As ESRI.ArcGIS.esriSystem.ITrackCancel
      ' The caller's map and overwrite settings are saved so the copy adds no layer to the map,
      ' and are put back after Execute, also when it throws.
      bClearHistory = geoProcessor.AddOutputsToMap
      brewrite = geoProcessor.OverwriteOutput
      geoProcessor.AddOutputsToMap = False
      geoProcessor.OverwriteOutput = overwrite
      Dim pParamVarr As IVariantArray = New VarArray
      pParamVarr.Add(pDSinput)
      pParamVarr.Add(workspacePath + "\" + saveName)
      ' CopyRaster_management gets the input dataset and the full output path, made by joining
      ' path and name with a backslash.
      geoProcessor.Execute("CopyRaster_management", pParamVarr, tcancel)
      geoProcessor.AddOutputsToMap = bClearHistory
      geoProcessor.OverwriteOutput = brewrite

      ' Reopened by name so the caller receives the new copy, not the source dataset.
      pRASdset = OpenGridDataset(workspacePath, saveName, exMessage)

      Return pRASdset
    Catch ex As Exception
      exMessage = ex.ToString
      If geoProcessor IsNot Nothing Then
        geoProcessor.AddOutputsToMap = bClearHistory
        geoProcessor.OverwriteOutput = brewrite
      End If
      Return Nothing
    Finally
      If Not pRasWS Is Nothing Then
        Marshal.ReleaseComObject(pRasWS)
        pRasWS = Nothing
      End If
    End Try
  End Function
  ''' <summary>
  ''' change name bad f'n used to work on folder, now grid name
  ''' </summary>
  ''' <param name="workspacePath"></param>
  ''' <param name="saveName"></param>
  ''' <param name="exMessage"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function OpenGridDataset(ByVal workspacePath As String, ByVal saveName As String, ByRef exMessage As String) As IRasterDataset
    Dim pWSFact As IWorkspaceFactory2
    Dim pWS As IWorkspace
    Dim pRasWS As IRasterWorkspace
    Dim pFileRasWS As IRasterWorkspace
    Try
      'This is to chop backslash at the end, or else raster dataset can't be read
      If workspacePath.EndsWith("\") Then
        workspacePath = workspacePath.Substring(0, workspacePath.Length - 1)
      End If
      Dim pApUtils As New ApFramework.ApUtilsGen
      ' The path is first opened through the general workspace opener to learn what kind of
      ' workspace it is.
      pWS = pApUtils.OpenVectorWorkSpace(workspacePath, 0)
      If pWS Is Nothing Then
        exMessage = "Workspace " & workspacePath & " does not exist."
        Return Nothing
      End If

      Dim pRasDset As IRasterDataset
      ' A folder of grids is a file-system workspace and has to be reopened as a raster workspace
      ' before a dataset can be opened; any other type, such as a geodatabase, is cast straight to
      ' IRasterWorkspace.
      If pWS.Type = esriWorkspaceType.esriFileSystemWorkspace Then
        pFileRasWS = pApUtils.OpenRasterWorkspace(pWS.PathName)
        pRasDset = pFileRasWS.OpenRasterDataset(saveName)
      Else
        pRasWS = pWS
        pRasDset = pRasWS.OpenRasterDataset(saveName)
      End If

      Return pRasDset
    Catch ex As Exception
      ' Any failure, such as a name not present in the workspace, returns Nothing and leaves
      ' exMessage as it was; MakePermanentGrid uses this to test whether a name is taken.
      Return Nothing
    Finally
      ' Only the workspace objects are released; the returned dataset stays alive for the caller.
      If Not pFileRasWS Is Nothing Then
        Marshal.ReleaseComObject(pFileRasWS)
        pFileRasWS = Nothing
      End If
      If Not pWS Is Nothing Then
        Marshal.ReleaseComObject(pWS)
        pWS = Nothing
      End If
      If Not pRasWS Is Nothing Then
        Marshal.ReleaseComObject(pRasWS)
        pRasWS = Nothing
      End If
      If Not pWSFact Is Nothing Then
        Marshal.ReleaseComObject(pWSFact)
        pWSFact = Nothing
      End If
    End Try
  End Function
  Public Shared Function RasterPixelTypeSupported(ByVal pRasProps As IRasterProps, ByRef exMessage As String) As Boolean
    Try
      ' Accepts signed 16- and 32-bit integers, unsigned 32-bit integers and 32- and 64-bit
      ' floats. Every other type returns False, including unsigned 16-bit, both 8-bit types, the
      ' 1-, 2- and 4-bit types and the complex types, and so does any exception.
      Select Case pRasProps.PixelType
        Case rstPixelType.PT_CHAR
          Return False
        Case rstPixelType.PT_COMPLEX
          Return False
        Case rstPixelType.PT_DCOMPLEX
          Return False
        Case rstPixelType.PT_DOUBLE
          Return True
        Case rstPixelType.PT_FLOAT
          Return True
        Case rstPixelType.PT_LONG
          Return True
        Case rstPixelType.PT_SHORT
          Return True
        Case rstPixelType.PT_U1
          Return False
        Case rstPixelType.PT_U2
          Return False
        Case rstPixelType.PT_U4
          Return False
        Case rstPixelType.PT_UCHAR
          Return False
        Case rstPixelType.PT_ULONG
          Return True
        Case rstPixelType.PT_USHORT
          Return False
        Case Else
          Return False
      End Select

    Catch ex As Exception
      Return False
    End Try
  End Function

  Public Shared Function GetPointIJ(ByVal dXMin As Double, ByVal dYMin As Double, ByVal pPoint As IPoint, ByVal dCellSize As Double, ByRef i As Integer, ByRef j As Integer, ByRef exMessage As String, Optional ByVal bAbs As Boolean = True) As String

    Try
      If bAbs Then
        ' Column i and row j count whole cells from (dXMin, dYMin), so rows grow upward from the
        ' bottom edge. Example: origin (0, 0), cell 30, point (95, 61) gives i = 3, j = 2 and the
        ' string " 3, 2", as Str puts a leading space before positive numbers. With bAbs the
        ' offset is made positive before Fix truncates it, so a point 15 units left of dXMin with
        ' 10-unit cells gives i = 1, and -1 without bAbs.
        i = CInt(Fix(Math.Abs((pPoint.X - dXMin) / dCellSize)))
        j = CInt(Fix(Math.Abs((pPoint.Y - dYMin) / dCellSize)))
      Else
        i = CInt(Fix((pPoint.X - dXMin) / dCellSize))
        j = CInt(Fix((pPoint.Y - dYMin) / dCellSize))
      End If
    Catch ex As Exception
      exMessage = ex.ToString()
    End Try

    ' The string is built even after a caught exception, from whatever i and j hold at that point.
    Return Str(i) & "," & Str(j)
  End Function
  ''' <summary>
  ''' Don't let a point fall between 2 cells? 
  ''' </summary>
  ''' <param name="dXMin"></param>
  ''' <param name="dYMin"></param>
  ''' <param name="pPoint"></param>
  ''' <param name="dCellSize"></param>
  ''' <param name="i"></param>
  ''' <param name="j"></param>
  ''' <param name="exMessage"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetPointIJForCreateDL(ByVal dXMin As Double, ByVal dYMin As Double, ByVal pPoint As IPoint, ByVal dCellSize As Double, ByRef i As Integer, ByRef j As Integer, ByRef exMessage As String) As String
    ' This function is different from GetPointIJ since it checks for the river line being passing through the flow direction raster
    ' properly.  In the case when river line passes through the cell borderline, the river may pass through the cells that are
    ' at the diagonal direction with the right-down cell.
    '   bdr |
    '       |
    ' --- bdr-------
    '       |  dcell
    ' --- dcell dcell
    'In such case, the river line should pass through the bdr or dcell.

    Dim URadius As Double = 0.001
    Dim VRadius As Double = 0.001
    Dim LeftCellI As Integer
    Dim RightCellI As Integer
    Dim UpCellJ As Integer
    Dim DownCellJ As Integer

    Dim sCoordStr As String = ""

    Try
      i = CInt(Fix((pPoint.X - dXMin) / dCellSize))
      j = CInt(Fix((pPoint.Y - dYMin) / dCellSize))

      ' The cell string is built first; it is cleared below only when the point sits on a cell
      ' corner, and i and j keep the computed cell either way.
      sCoordStr = Str(i) & "," & Str(j)

      'Radius is 1/1000 of cell size.
      URadius = dCellSize / 1000
      VRadius = dCellSize / 1000

      ' Moving the point by the radius each way shows where it lies: the left and right indices
      ' differ only within one radius of a vertical cell border, and the up and down indices only
      ' within one radius of a horizontal one.
      LeftCellI = CInt(Fix((pPoint.X - URadius - dXMin) / dCellSize))
      RightCellI = CInt(Fix((pPoint.X + URadius - dXMin) / dCellSize))
      UpCellJ = CInt(Fix((pPoint.Y - VRadius - dYMin) / dCellSize))
      DownCellJ = CInt(Fix((pPoint.Y + VRadius - dYMin) / dCellSize))

      ' Only a point near both borders at once, on a corner, is skipped. With origin 0 and cell
      ' 10, (20.005, 30.004) gives left 1, right 2, up 2 and down 3 and is skipped, while (20.005,
      ' 35) has up and down both 3 and keeps " 2, 3".
      If LeftCellI <> RightCellI And UpCellJ <> DownCellJ Then
        exMessage = "Skip point"
        sCoordStr = ""
      End If

    Catch ex As Exception
      exMessage = ex.ToString
    End Try

    Return sCoordStr

  End Function
  Public Shared Function SnapToCellCenterWithXYMin(ByVal pPoint As IPoint, ByVal xMin As Double, ByVal yMin As Double, ByVal cellX As Double, ByVal cellY As Double) As IPoint
    On Error GoTo L0
    Dim i As Integer
    Dim j As Integer
    Dim snapX As Double
    Dim snapY As Double

    ' Truncates the offset from (xMin, yMin) to whole cells and adds half a cell, moving the point
    ' to the centre of its cell: xMin 0, cellX 30 and X 95 give i = 3 and snapX 105. X and Y use
    ' separate cell sizes, so non-square cells work. Any error jumps to the label at the end and
    ' the function returns Nothing.
    i = CInt(Fix((pPoint.X - xMin) / cellX))
    j = CInt(Fix((pPoint.Y - yMin) / cellY))
    snapX = xMin + (i + 0.5) * cellX
    snapY = yMin + (j + 0.5) * cellY

    Dim snapXY As IPoint
    snapXY = New ESRI.ArcGIS.Geometry.PointClass
    snapXY.X = snapX
    snapXY.Y = snapY
    Return snapXY

L0:
  End Function
  ''' <summary>
  ''' Check Two Points Fall Into the Same Cell
  ''' </summary>
  ''' <param name="dXMin"></param>
  ''' <param name="dYMax"></param>
  ''' <param name="pPoint1"></param>
  ''' <param name="pPoint2"></param>
  ''' <param name="dCellSize"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function CheckSameCell(ByVal dXMin As Double, ByVal dYMax As Double, ByVal pPoint1 As IPoint, ByVal pPoint2 As IPoint, ByVal dCellSize As Double, ByRef exMessage As String) As Boolean
    Try
      Dim i As Long
      Dim j As Long
      Dim s As Long
      Dim t As Long
      ' Columns count from dXMin and rows downward from dYMax, both as absolute whole-cell
      ' distances. With dXMin 100, dYMax 500 and cell 10, (125, 473) is column 2, row 2; (129,
      ' 471) is in the same cell and (131, 473) is in column 3. An exception makes the function
      ' return False.
      i = CLng(Fix(Math.Abs((pPoint1.X - dXMin) / dCellSize)))
      j = CLng(Fix(Math.Abs((pPoint1.Y - dYMax) / dCellSize)))

      s = CLng(Fix(Math.Abs((pPoint2.X - dXMin) / dCellSize)))
      t = CLng(Fix(Math.Abs((pPoint2.Y - dYMax) / dCellSize)))

      If i = s And j = t Then
        Return True
      Else
        Return False
      End If
    Catch ex As Exception

    End Try

  End Function


  ''' <summary>
  ''' Return the I,J of the cell
  ''' </summary>
  ''' <param name="dXMin"></param>
  ''' <param name="dYMax"></param>
  ''' <param name="pPoint"></param>
  ''' <param name="dCellSize"></param>
  ''' <param name="i"></param>
  ''' <param name="j"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function ReturnIJofPixelBlock(ByVal dXMin As Double, ByVal dYMax As Double, ByVal pPoint As IPoint, ByVal dCellSize As Double, ByRef i As Long, ByRef j As Long, ByRef exMessage As String) As String
    Try
      ' Uses the same column and row rule as CheckSameCell, counted from the upper-left corner. On
      ' success the incoming exMessage is returned unchanged, so an empty string passed in means
      ' success. On failure the exception text is returned and exMessage itself is not set.
      i = CLng(Fix(Math.Abs((pPoint.X - dXMin) / dCellSize)))
      j = CLng(Fix(Math.Abs((pPoint.Y - dYMax) / dCellSize)))

    Catch ex As Exception
      Return ex.ToString
    End Try

    Return exMessage

  End Function
  ''' <summary>
  ''' Return the center point of the cell at I,J counted from the upper left corner
  ''' </summary>
  ''' <param name="i"></param>
  ''' <param name="j"></param>
  ''' <param name="xmin"></param>
  ''' <param name="ymax"></param>
  ''' <param name="cellsize"></param>
  ''' <param name="exmessage"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function ReturnPointForIJ(ByVal i As Long, ByVal j As Long, ByVal xmin As Double, ByVal ymax As Double, ByVal cellsize As Double, ByRef exmessage As String) As IPoint
    Dim pPoint As IPoint = New ESRI.ArcGIS.Geometry.PointClass
    Try
      ' Reverses ReturnIJofPixelBlock by adding half a cell: i = 2, j = 1 with xmin 100, ymax 500
      ' and cell 10 give the centre (125, 485). Rows run downward from ymax, so y is subtracted.
      Dim x As Double = xmin + (i + 0.5) * cellsize
      Dim y As Double = ymax - (j + 0.5) * cellsize
      pPoint.PutCoords(x, y)

      Return pPoint
    Catch ex As Exception
      exmessage = ex.ToString()
    End Try

    ' Reached only after an exception, with its text in exmessage.
    Return Nothing

  End Function
  ''' <summary>
  ''' Given X_TopLeft and Y_TopLeft of the pixel block, Calculate the location of the pixelBlock(I,J) of the
  ''' upperLeft cell of the pixelBlock.
  ''' </summary>
  ''' <param name="dXTopLeft"></param>
  ''' <param name="dYTopLeft"></param>
  ''' <param name="dBlockWidth"></param>
  ''' <param name="dBlockHeight"></param>
  ''' <param name="iBlock"></param>
  ''' <param name="jBlock"></param>
  ''' <param name="exMessage"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function ReturnIJLocationofPixelBlock(ByVal dXTopLeft As Double, ByVal dYTopLeft As Double, ByVal dBlockWidth As Double, ByVal dBlockHeight As Double, ByRef iBlock As Long, ByRef jBlock As Long, ByRef exMessage As String) As String
    Try
      ' Divides the top-left coordinates by the block size and truncates, e.g. X 2500 with blocks
      ' 1000 wide gives iBlock 2. No origin is subtracted, so the coordinates act as offsets
      ' already. The return value follows the same rule as ReturnIJofPixelBlock.
      iBlock = CLng(Fix(Math.Abs(dXTopLeft / dBlockWidth)))
      jBlock = CLng(Fix(Math.Abs(dYTopLeft / dBlockHeight)))

    Catch ex As Exception
      Return ex.ToString
    End Try

    Return exMessage

  End Function
  ''' <summary>
  ''' Probes one cell away from snapPoint in the eight compass directions, keeps the probes whose
  ''' identified map tip on geoDEMCutLayer is numeric, and moves snapPoint (ByRef) to the kept probe
  ''' nearest curvePoint. With no candidate snapPoint stays where it was. True is returned either
  ''' way, and False only on an exception.
  ''' </summary>
  Public Shared Function SnapToClosestCellWithinPoly(ByRef snapPoint As IPoint, ByVal curvePoint As IPoint, ByVal geoDEMCutLayer As IRasterLayer, ByVal cellSize As Double, ByRef exMessage As String) As Boolean
    Try
      Dim surroundPoints As IPointCollection = New ESRI.ArcGIS.Geometry.MultipointClass()
      Dim candidateSnapPoints As IPointCollection = New ESRI.ArcGIS.Geometry.MultipointClass()
      Dim x As Double = snapPoint.X
      Dim y As Double = snapPoint.Y

      ' The probes are added in the order N, S, W, SW, NW, E, SE, NE; when two candidates are
      ' equally distant, the earlier one in this order is kept below.
      Dim checkPoint As IPoint = New ESRI.ArcGIS.Geometry.PointClass
      checkPoint.X = x
      checkPoint.Y = y + cellSize
      surroundPoints.AddPoint(checkPoint)

      checkPoint = New ESRI.ArcGIS.Geometry.PointClass
      checkPoint.X = x
      checkPoint.Y = y - cellSize
      surroundPoints.AddPoint(checkPoint)

      checkPoint = New ESRI.ArcGIS.Geometry.PointClass
      checkPoint.X = x - cellSize
      checkPoint.Y = y
      surroundPoints.AddPoint(checkPoint)

      checkPoint = New ESRI.ArcGIS.Geometry.PointClass
      checkPoint.X = x - cellSize
      checkPoint.Y = y - cellSize
      surroundPoints.AddPoint(checkPoint)

      checkPoint = New ESRI.ArcGIS.Geometry.PointClass
      checkPoint.X = x - cellSize
      checkPoint.Y = y + cellSize
      surroundPoints.AddPoint(checkPoint)

      checkPoint = New ESRI.ArcGIS.Geometry.PointClass
      checkPoint.X = x + cellSize
      checkPoint.Y = y
      surroundPoints.AddPoint(checkPoint)

      checkPoint = New ESRI.ArcGIS.Geometry.PointClass
      checkPoint.X = x + cellSize
      checkPoint.Y = y - cellSize
      surroundPoints.AddPoint(checkPoint)

      checkPoint = New ESRI.ArcGIS.Geometry.PointClass
      checkPoint.X = x + cellSize
      checkPoint.Y = y + cellSize
      surroundPoints.AddPoint(checkPoint)

      Dim i As Long = 0
      Dim pIdentify As IIdentify = geoDEMCutLayer
      While (i <> surroundPoints.PointCount)
        Dim cellPoint As IPoint = surroundPoints.Point(i)
        Dim pArr As IArray = pIdentify.Identify(cellPoint)
        If Not (pArr Is Nothing) Then
          Dim pIdentifiedObj As IRasterIdentifyObj = pArr.Element(0)
          Dim strMapTip As String = pIdentifiedObj.MapTip
          ' A probe whose map tip does not parse as a number is skipped. snapPoint is set to each
          ' candidate as it is found, so with a single candidate it already holds the answer and
          ' the distance pass below does not run.
          If (IsNumeric(strMapTip)) Then
            candidateSnapPoints.AddPoint(cellPoint)
            snapPoint = cellPoint
          End If
        End If
        i = i + 1
      End While

      Dim minDistanceToCurve As Double = 0.0
      Dim distanceToCurve As Double = 0.0
      ' If candidate snapping locations are found in the 8 surrounding cells, iterate to find the
      ' one closest to the curve
      If (candidateSnapPoints.PointCount > 1) Then
        i = 0
        While (i <> candidateSnapPoints.PointCount)
          Dim checkPoint1 As IPoint = candidateSnapPoints.Point(i)
          ' Squared distance orders candidates the same way as true distance, so no square root is
          ' taken; candidates 3 and 4 units from curvePoint compare as 9 and 16.
          distanceToCurve = (curvePoint.X - checkPoint1.X) * (curvePoint.X - checkPoint1.X) + (curvePoint.Y - checkPoint1.Y) * (curvePoint.Y - checkPoint1.Y)
          If (i = 0) Then
            minDistanceToCurve = distanceToCurve
            snapPoint = checkPoint1
          ElseIf (distanceToCurve < minDistanceToCurve) Then
            minDistanceToCurve = distanceToCurve
            snapPoint = checkPoint1
          End If
          i = i + 1
        End While
      End If
      Return True
    Catch ex As Exception
      exMessage = ex.ToString()
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Good brief intro explanataion of what the bowl is here
  ''' http://edndoc.esri.com/arcobjects/9.2/NET/657c682a-f58d-4c37-8fac-df79562621e8.htm
  ''' </summary>
  ''' <param name="sourceGeo"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function ReturnFlowDirectionBowl(ByVal sourceGeo As IGeoDataset, ByVal sinkGeo As IGeoDataset, ByVal debug As Integer, ByRef exMessage As String) As IGeoDataset

    Try
      Dim pRasMakerOp As IRasterMakerOp
      Dim const1Geo As IGeoDataset
      Dim const2Geo As IGeoDataset
      Dim const05Geo As IGeoDataset
      Dim const255Geo As IGeoDataset

      pRasMakerOp = New RasterMakerOp
      const1Geo = pRasMakerOp.MakeConstant(1, True)
      const2Geo = pRasMakerOp.MakeConstant(2, True)
      ' The constant rasters follow the current default analysis environment. 0.5 is made as a
      ' floating constant because an integer constant would be truncated to 0 and could never
      ' equal the power result below.
      const05Geo = pRasMakerOp.MakeConstant(0.5, False)
      const255Geo = pRasMakerOp.MakeConstant(255, True)

      Dim pRasDistOp As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp
      Dim costBkLinkGeo As IGeoDataset
      pRasDistOp = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOpClass()
      ' With a cost of 1 in every cell, each cell gets the back-link code 1 to 8 of the neighbour
      ' on its cheapest path to sourceGeo, and source cells get 0.
      costBkLinkGeo = pRasDistOp.CostBackLink(sourceGeo, const1Geo)

      Dim pLogicalOp As ILogicalOp
      Dim pConOp As ESRI.ArcGIS.SpatialAnalyst.IConditionalOp
      pLogicalOp = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOpsClass()
      pConOp = New ESRI.ArcGIS.SpatialAnalyst.RasterConditionalOpClass()
      Dim pMathOp As ESRI.ArcGIS.SpatialAnalyst.IMathOp
      pMathOp = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOpsClass

      Dim costLinkMin1 As IGeoDataset
      Dim powerGeo As IGeoDataset
      Dim condGeo As IGeoDataset
      ' Turns each code k into 2^(k-1), so codes 1 to 8 become 1, 2, 4, up to 128, the
      ' power-of-two coding of flow directions; code 8 gives 2^7 = 128. Source cells become 2^-1 =
      ' 0.5.
      costLinkMin1 = pMathOp.Minus(costBkLinkGeo, const1Geo)
      powerGeo = pMathOp.PowerByCellValue(const2Geo, costLinkMin1)
      condGeo = pLogicalOp.EqualTo(powerGeo, const05Geo)

      Dim flowDir128Geo As IGeoDataset

      ' Cells equal to 0.5, the source cells, are set to 255 and all others keep their power
      ' value, so sources stand apart from every direction value.
      flowDir128Geo = pConOp.Con(condGeo, const255Geo, powerGeo)

      Return flowDir128Geo


    Catch ex As Exception
      exMessage = ex.ToString
      Return Nothing
    End Try


  End Function

  ''' <summary>
  ''' Runs the same steps as ReturnFlowDirectionBowl through the geoprocessor on paths, writing each
  ''' interim grid under tempDir, and returns the path of the final flowDir128 grid, or an empty
  ''' string on failure. The grid names are fixed, so with OverwriteOutput on, each call in the same
  ''' tempDir replaces the grids of the previous run.
  ''' </summary>
  Public Shared Function ReturnFlowDirectionBowlGP(ByVal sourcePath As String, ByVal sinkPolyRasterPath As String, ByVal debug As Integer, ByRef exMessage As String, Optional ByRef tempDir As String = "") As String
    Dim defBClearHistory As Boolean
    Dim defBrewrite As Boolean
    Dim snapRasterEnv As String
    Dim defMaskEnv As String
    Dim geoprocessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Try
      defBClearHistory = geoprocessor.AddOutputsToMap
      defBrewrite = geoprocessor.OverwriteOutput
      geoprocessor.AddOutputsToMap = False
      geoprocessor.OverwriteOutput = True

      ' tempDir is ByRef: when none is given, a new temp folder is made and handed back. A folder
      ' passed in must end with a separator, since grid names are appended directly.
      If tempDir = "" Then
        tempDir = GetTempRasterWorkspace()
      End If

      Dim tcancel As ESRI.ArcGIS.esriSystem.ITrackCancel

      'geoprocessor set snaprasterenv to mask path
      snapRasterEnv = geoprocessor.GetEnvironmentValue("SnapRaster")
      ' Snapping to the sink raster keeps every interim grid aligned with its cells; the earlier
      ' value is read first so Finally can put it back.
      geoprocessor.SetEnvironmentValue("SnapRaster", sinkPolyRasterPath)

      Dim pParamVarr As IVariantArray = New VarArray
      pParamVarr.Add(sinkPolyRasterPath)
      pParamVarr.Add(1)
      pParamVarr.Add(tempDir + "const1Geo")
      ' Con with only a true value gives 1 where the sink raster is true and NoData elsewhere.
      ' This grid is the cost surface, so the back link reaches only through sink cells.
      geoprocessor.Execute("Con_sa", pParamVarr, tcancel)

      defMaskEnv = geoprocessor.GetEnvironmentValue("Mask")

      ' The mask is cleared for the remaining tools; the saved value returns in Finally.
      geoprocessor.SetEnvironmentValue("Mask", "")

      pParamVarr = New VarArray
      pParamVarr.Add(sourcePath)
      pParamVarr.Add(tempDir + "const1Geo")
      pParamVarr.Add(tempDir + "costBackLink")
      ' Cost back link from the source raster over the unit cost surface, giving codes 0 to 8 as
      ' in ReturnFlowDirectionBowl.
      geoprocessor.Execute("costBackLink_sa", pParamVarr, Nothing)

      pParamVarr = New VarArray
      pParamVarr.Add(tempDir + "costBackLink")
      pParamVarr.Add(1)
      pParamVarr.Add(tempDir + "costLinkMin1")
      geoprocessor.Execute("Minus_sa", pParamVarr, tcancel)

      pParamVarr = New VarArray
      pParamVarr.Add(2)
      pParamVarr.Add(tempDir + "costLinkMin1")
      pParamVarr.Add(tempDir + "powerGeo")
      ' Power_sa with 2 as base and the shifted codes as exponent gives 2^(code-1).
      geoprocessor.Execute("Power_sa", pParamVarr, tcancel)

      pParamVarr = New VarArray
      pParamVarr.Add(tempDir + "powerGeo")
      pParamVarr.Add(0.5)
      pParamVarr.Add(tempDir + "condGeo")
      geoprocessor.Execute("EqualTo_sa", pParamVarr, tcancel)

      pParamVarr = New VarArray
      pParamVarr.Add(tempDir + "condGeo")
      pParamVarr.Add(255)
      pParamVarr.Add(tempDir + "flowDir128")
      pParamVarr.Add(tempDir + "powerGeo")
      pParamVarr.Add("")
      ' The arguments are the condition, the true value 255, the output, the false raster powerGeo
      ' and an empty where clause.
      geoprocessor.Execute("Con_sa", pParamVarr, tcancel)

      Return (tempDir + "flowDir128")

    Catch ex As Exception
      exMessage = ex.ToString
      Return ""
    Finally
      ' The saved geoprocessor settings are restored on every path, after success or failure.
      If Not geoprocessor Is Nothing Then
        geoprocessor.AddOutputsToMap = defBClearHistory
        geoprocessor.OverwriteOutput = defBrewrite
        geoprocessor.SetEnvironmentValue("Mask", defMaskEnv)
        geoprocessor.SetEnvironmentValue("SnapRaster", snapRasterEnv)
      End If
    End Try


  End Function

  Public Shared Function ReturnFlowDirectionBowlWithLineGP(ByVal sourcePath As String, ByVal sinkPolyRasterPath As String, ByVal debug As Integer, ByRef exMessage As String, Optional ByRef tempDir As String = "") As String
    Dim defBClearHistory As Boolean
    Dim defBrewrite As Boolean
    Dim snapRasterEnv As String
    Dim defMaskEnv As String
    Dim apUtilsGen As New ApFramework.ApUtilsGen
    Dim geoprocessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Try
      defBClearHistory = geoprocessor.AddOutputsToMap
      defBrewrite = geoprocessor.OverwriteOutput
      geoprocessor.AddOutputsToMap = False
      geoprocessor.OverwriteOutput = True

      If tempDir = "" Then
        tempDir = GetTempRasterWorkspace()
      End If

      Dim tcancel As ESRI.ArcGIS.esriSystem.ITrackCancel

      defMaskEnv = geoprocessor.GetEnvironmentValue("Mask")
      ' Same chain as ReturnFlowDirectionBowlGP, except that here the mask is set to the sink
      ' raster while the unit cost grid is made; it is cleared again before the back link.
      geoprocessor.SetEnvironmentValue("Mask", sinkPolyRasterPath)

      snapRasterEnv = geoprocessor.GetEnvironmentValue("SnapRaster")
      geoprocessor.SetEnvironmentValue("SnapRaster", sinkPolyRasterPath)

      Dim pParamVarr As IVariantArray = New VarArray
      pParamVarr.Add(sinkPolyRasterPath)
      pParamVarr.Add(1)
      pParamVarr.Add(tempDir + "const1Geo")
      geoprocessor.Execute("Con_sa", pParamVarr, tcancel)


      ' Clearing the mask lets the back link and later steps run over the whole extent rather than
      ' only the sink cells.
      geoprocessor.SetEnvironmentValue("Mask", "")

      pParamVarr = New VarArray
      pParamVarr.Add(sourcePath)
      pParamVarr.Add(tempDir + "const1Geo")
      pParamVarr.Add(tempDir + "costBackLink")
      geoprocessor.Execute("costBackLink_sa", pParamVarr, Nothing)

      pParamVarr = New VarArray
      pParamVarr.Add(tempDir + "costBackLink")
      pParamVarr.Add(1)
      pParamVarr.Add(tempDir + "costLinkMin1")
      geoprocessor.Execute("Minus_sa", pParamVarr, tcancel)

      pParamVarr = New VarArray
      pParamVarr.Add(2)
      pParamVarr.Add(tempDir + "costLinkMin1")
      pParamVarr.Add(tempDir + "powerGeo")
      geoprocessor.Execute("Power_sa", pParamVarr, tcancel)

      pParamVarr = New VarArray
      pParamVarr.Add(tempDir + "powerGeo")
      pParamVarr.Add(0.5)
      pParamVarr.Add(tempDir + "condGeo")
      geoprocessor.Execute("EqualTo_sa", pParamVarr, tcancel)

      pParamVarr = New VarArray
      pParamVarr.Add(tempDir + "condGeo")
      pParamVarr.Add(255)
      pParamVarr.Add(tempDir + "flowDir128")
      pParamVarr.Add(tempDir + "powerGeo")
      pParamVarr.Add("")
      geoprocessor.Execute("Con_sa", pParamVarr, tcancel)

      Return (tempDir + "flowDir128")

    Catch ex As Exception
      exMessage = ex.ToString
      Return ""
    Finally
      If Not geoprocessor Is Nothing Then
        geoprocessor.AddOutputsToMap = defBClearHistory
        geoprocessor.OverwriteOutput = defBrewrite

        geoprocessor.SetEnvironmentValue("Mask", defMaskEnv)
        geoprocessor.SetEnvironmentValue("SnapRaster", snapRasterEnv)
      End If
    End Try

  End Function


  'Jun. 06.2014
  Public Shared Function ReturnFlowDirectionBowlWithLine(ByVal sourceGeo As IGeoDataset) As IGeoDataset
    ' Same operator chain as ReturnFlowDirectionBowl, taking only the source dataset; any failure
    ' returns Nothing and no message.
    Dim apUtilsGen As New ApFramework.ApUtilsGen
    Try
      Dim pRasMakerOp As IRasterMakerOp
      Dim const1Geo As IGeoDataset
      Dim const2Geo As IGeoDataset
      Dim const05Geo As IGeoDataset
      Dim const255Geo As IGeoDataset

      pRasMakerOp = New RasterMakerOp
      const1Geo = pRasMakerOp.MakeConstant(1, True)
      const2Geo = pRasMakerOp.MakeConstant(2, True)
      const05Geo = pRasMakerOp.MakeConstant(0.5, False)
      const255Geo = pRasMakerOp.MakeConstant(255, True)

      Dim pRasDistOp As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp
      Dim costBkLinkGeo As IGeoDataset
      pRasDistOp = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOpClass()
      costBkLinkGeo = pRasDistOp.CostBackLink(sourceGeo, const1Geo)

      Dim pLogicalOp As ILogicalOp
      Dim pConOp As ESRI.ArcGIS.SpatialAnalyst.IConditionalOp
      pLogicalOp = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOpsClass()
      pConOp = New ESRI.ArcGIS.SpatialAnalyst.RasterConditionalOpClass()
      Dim pMathOp As ESRI.ArcGIS.SpatialAnalyst.IMathOp
      pMathOp = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOpsClass

      Dim costLinkMin1 As IGeoDataset
      Dim powerGeo As IGeoDataset
      Dim condGeo As IGeoDataset
      costLinkMin1 = pMathOp.Minus(costBkLinkGeo, const1Geo)
      powerGeo = pMathOp.PowerByCellValue(const2Geo, costLinkMin1)
      condGeo = pLogicalOp.EqualTo(powerGeo, const05Geo)

      Dim flowDir128Geo As IGeoDataset

      flowDir128Geo = pConOp.Con(condGeo, const255Geo, powerGeo)

      Return flowDir128Geo


    Catch ex As Exception

      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' 
  ''' </summary>
  ''' <param name="rasterName"></param>
  ''' <param name="exMessage"></param>
  ''' <returns></returns>
  ''' <remarks>Used in FDCSN</remarks>
  Public Shared Function BuildVAT(ByVal rasterName As String, ByRef exMessage As String) As Boolean
    Dim defBClearHistory As Boolean
    Dim geoprocessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Try
      Dim pVarrayToolParam As ESRI.ArcGIS.esriSystem.IVariantArray
      Dim toolResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
      Dim tcancel As ESRI.ArcGIS.esriSystem.ITrackCancel

      Dim result0 As Boolean = False

      defBClearHistory = geoprocessor.AddOutputsToMap
      geoprocessor.AddOutputsToMap = False

      pVarrayToolParam = New VarArray
      ' The whole map algebra statement, BuildVat followed by rasterName and REBUILD_STA, is
      ' passed as one string to the multi-output map algebra tool.
      Call pVarrayToolParam.Add("BuildVat " & rasterName & " REBUILD_STA")
      toolResult = geoprocessor.Execute("MultiOutputMapAlgebra_sa", pVarrayToolParam, tcancel)

      ' Severity 0 or 1 counts as success, so warnings pass; 2 or more returns False with the
      ' tool's messages.
      If toolResult.MaxSeverity < 2 Then  'no warning or errors (1=warning)
        exMessage = ""
        result0 = True
      Else
        exMessage = GDBHelper.ReturnGPMessages(toolResult)
      End If

      Return result0

    Catch ex As Exception
      exMessage = ex.ToString
      Return False
    Finally
      If Not geoprocessor Is Nothing Then
        ' AddOutputsToMap is put back on every path.
        geoprocessor.AddOutputsToMap = defBClearHistory
      End If
    End Try

  End Function


  ''' <summary>
  ''' Build the raster attribute table of a raster
  ''' </summary>
  ''' <param name="rasterFullPath"></param>
  ''' <param name="exMessage"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function BuildVATNew(ByVal rasterFullPath As String, ByRef exMessage As String) As Boolean
    Dim defBClearHistory As Boolean
    Dim geoprocessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Try
      Dim pVarrayToolParam As ESRI.ArcGIS.esriSystem.IVariantArray
      Dim toolResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
      Dim tcancel As ESRI.ArcGIS.esriSystem.ITrackCancel

      Dim result0 As Boolean = False

      ' set the environments for the geoprocessor and save the current settings to restore at the end

      defBClearHistory = geoprocessor.AddOutputsToMap
      geoprocessor.AddOutputsToMap = False

      pVarrayToolParam = New VarArray
      Call pVarrayToolParam.Add(rasterFullPath)
      ' The overwrite option rebuilds the attribute table even when the raster already has one.
      Call pVarrayToolParam.Add("overwrite")
      toolResult = geoprocessor.Execute("BuildRasterAttributeTable_management", pVarrayToolParam, tcancel)

      ' As in BuildVAT, a warning still counts as success; only severity 2 or more returns False.
      If toolResult.MaxSeverity < 2 Then  'no warning or errors (1=warning)
        exMessage = ""
        result0 = True
      Else
        exMessage = GDBHelper.ReturnGPMessages(toolResult)
      End If

      Return result0

    Catch ex As Exception
      exMessage = ex.ToString
      Return False
    Finally
      If Not geoprocessor Is Nothing Then
        geoprocessor.AddOutputsToMap = defBClearHistory
      End If
    End Try

  End Function

  ''' <summary>
  ''' Zonal statistics as table through the geoprocessor
  ''' </summary>
  ''' <param name="zonelayer">output from RasterToFeature layer or raster Layer, or grid path</param>
  ''' <param name="zoneFieldName">From output of  zonelayer field name</param>
  ''' <param name="valueRasterName">Geo DEM Layer or name </param>
  ''' <param name="statTableName"></param>
  ''' <param name="exMessage"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function ZonalStatsAsTableGP(ByVal zonelayer As Object, ByVal zoneFieldName As String, ByVal valueRasterName As String, ByVal statTableName As String, ByRef exMessage As String, Optional ByVal addtoMap As Boolean = False) As ITable
    '' table is grid dataset
    Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessorClass = Nothing
    Dim defBclearhistory As Boolean
    Try
      Dim utils As New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
      Dim arguments As IVariantArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
      arguments.Add(zonelayer)
      arguments.Add(zoneFieldName)
      arguments.Add(valueRasterName)
      arguments.Add(statTableName)
      ' DATA makes the tool skip NoData cells of the value raster when it computes each zone's
      ' statistics.
      arguments.Add("DATA")

      gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()

      ' Keep the current setting so it can be restored, then set whether outputs are added to the map
      defBclearhistory = gp.AddOutputsToMap
      gp.AddOutputsToMap = addtoMap


      ' The statTable has to be passed in as a string.
      Dim toolResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult

      toolResult = gp.Execute("ZonalStatisticsAsTable_sa", arguments, Nothing)
      If toolResult.MaxSeverity < 2 Then  'no warning or errors (1=warning)
        exMessage = ""
      Else
        exMessage = GDBHelper.ReturnGPMessages(toolResult)
      End If
      ' The table is opened by name even when the tool reported severity 2 or more; exMessage is
      ' then non-empty and should be checked. An exception returns Nothing.
      Dim ourStatTable As ITable = utils.OpenTableFromString(statTableName)
      gp.AddOutputsToMap = defBclearhistory

      Return ourStatTable

    Catch ex As Exception
      exMessage = ex.ToString
      If gp IsNot Nothing Then gp.AddOutputsToMap = defBclearhistory
    End Try


  End Function

  Public Shared Function FloodFill(ByVal inputRaster As IRaster, ByVal fillValue As Object, ByVal point As IPoint, ByVal startExtent As IEnvelope, ByRef exMessage As String) As IGeometry
    'Set environment's extent and snap properties
    Dim pRasterEnv As IRasterAnalysisEnvironment

    ' Pushes the raster's environment, then narrows the extent to startExtent snapped to
    ' inputRaster and pushes again; Finally pops both.
    pRasterEnv = SetNewDefaultEnvironment(inputRaster, exMessage)
    Try
      pRasterEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, startExtent, inputRaster)

      pRasterEnv.SetAsNewDefaultEnvironment()

    Catch ex As Exception
      exMessage = ex.Message
      Return Nothing
    Finally
      pRasterEnv.RestoreToPreviousDefaultEnvironment()
      pRasterEnv.RestoreToPreviousDefaultEnvironment()
    End Try
  End Function
  ''' <summary>
  ''' Snap to Grid when error raised
  ''' </summary>
  ''' <param name="inputPoint"></param>
  ''' <param name="snapPoint">
  ''' Return snapped point (user had better make sure it is within poly edge)
  ''' </param>
  ''' <param name="areaGeom">
  ''' </param>
  ''' <param name="geoDEMCutLayer">
  ''' </param>
  ''' <param name="cellSize">
  ''' </param>
  ''' <returns>
  ''' New snap point found in cell neighborhood
  ''' </returns>
  ''' <remarks>
  ''' </remarks>
  Public Shared Function SnapToLowestNeighboringCellWithinPoly(ByVal inputPoint As IPoint, ByRef snapPoint As IPoint, ByRef areaGeom As IGeometry, ByVal geoDEMCutLayer As IRasterLayer, ByVal cellSize As Double) As Boolean
    Dim surroundPoints As IPointCollection
    Dim checkPoint As IPoint
    Dim relOp As IRelationalOperator
    Dim snapPointGeo As IClone
    Dim pArr As IArray
    Dim pIdentifiedObj As IRasterIdentifyObj
    Dim lowestPoint As IPoint = Nothing
    Try
      surroundPoints = New ESRI.ArcGIS.Geometry.MultipointClass()

      Dim numLowPoints As Integer = 0
      Dim x As Double = inputPoint.X
      Dim y As Double = inputPoint.Y
      Dim lowestValue As Double
      Dim divResult As Integer

      ' Probes sit a tenth of a cell away diagonally in the four quadrants, so they land in
      ' different cells only when inputPoint is that close to a cell corner. With cell 10, point
      ' (20.5, 30.5) gives probes (21.5, 31.5), (19.5, 31.5), (19.5, 29.5) and (21.5, 29.5), one
      ' in each cell meeting at (20, 30).
      divResult = 10
      checkPoint = New ESRI.ArcGIS.Geometry.PointClass
      checkPoint.X = x + cellSize / divResult
      checkPoint.Y = y + cellSize / divResult
      surroundPoints.AddPoint(checkPoint)

      checkPoint = New ESRI.ArcGIS.Geometry.PointClass
      checkPoint.X = x - cellSize / divResult
      checkPoint.Y = y + cellSize / divResult
      surroundPoints.AddPoint(checkPoint)

      checkPoint = New ESRI.ArcGIS.Geometry.PointClass
      checkPoint.X = x - cellSize / divResult
      checkPoint.Y = y - cellSize / divResult
      surroundPoints.AddPoint(checkPoint)

      checkPoint = New ESRI.ArcGIS.Geometry.PointClass
      checkPoint.X = x + cellSize / divResult
      checkPoint.Y = y - cellSize / divResult
      surroundPoints.AddPoint(checkPoint)

      Dim i As Long = 0
      Dim pIdentify As IIdentify = geoDEMCutLayer
      ' The test runs on a clone of areaGeom, so the object released in Finally is the clone, not
      ' the caller's geometry.
      relOp = CType(CType(areaGeom, IClone).Clone, IRelationalOperator)
      While (i <> surroundPoints.PointCount)
        Dim cellPoint As IPoint = surroundPoints.Point(i)
        ' Only probes inside or touching areaGeom are identified.
        If (Not relOp.Disjoint(cellPoint)) Then
          pArr = pIdentify.Identify(cellPoint)
          If Not (pArr Is Nothing) Then
            pIdentifiedObj = pArr.Element(0)
            Dim strMapTip As String = pIdentifiedObj.MapTip
            ' Numeric map tips are compared as values and the lowest is kept; the comparison is
            ' strict, so the first probe wins a tie.
            If (IsNumeric(strMapTip)) Then
              numLowPoints = numLowPoints + 1
              Dim strMapTipVal As Double = CDbl(strMapTip)
              If (numLowPoints = 1) Then
                lowestPoint = cellPoint
                lowestValue = strMapTipVal
              Else
                If (strMapTipVal < lowestValue) Then
                  lowestValue = strMapTipVal
                  lowestPoint = cellPoint
                End If
              End If
            End If

            pArr = Nothing

            pIdentifiedObj = Nothing
          End If
        End If

        cellPoint = Nothing
        i = i + 1
      End While
      If (Not lowestPoint Is Nothing) Then
        Dim pGeoDataset As IGeoDataset = geoDEMCutLayer.Raster
        Dim pRasterProps As IRasterProps = geoDEMCutLayer.Raster
        Dim cellSizeX As Double = pRasterProps.MeanCellSize.X
        Dim cellSizeY As Double = pRasterProps.MeanCellSize.Y
        Dim pExtent As IEnvelope = pGeoDataset.Extent
        Dim lowestPointCellI As Integer
        Dim lowestPointCellJ As Integer

        Dim xMin As Double = pExtent.XMin
        Dim yMin As Double = pExtent.YMin

        ' The lowest probe is moved to its cell centre using the raster's extent and its own X and
        ' Y cell sizes, not the cellSize argument: with xMin 0, yMin 0 and cell 10, probe (19.5,
        ' 29.5) gives column 1, row 2 and the point (15, 25).
        lowestPointCellI = CInt(Fix((lowestPoint.X - xMin) / cellSizeX))
        lowestPointCellJ = CInt(Fix((lowestPoint.Y - yMin) / cellSizeY))

        Dim lowestPointSnapX As Double = xMin + (lowestPointCellI + 0.5) * cellSizeX
        Dim lowestPointSnapY As Double = yMin + (lowestPointCellJ + 0.5) * cellSizeY

        Dim snapPointNew As IPoint = New ESRI.ArcGIS.Geometry.PointClass
        snapPointNew.PutCoords(lowestPointSnapX, lowestPointSnapY)
        snapPointGeo = snapPointNew

        ' snapPoint gets a clone, so the release of snapPointGeo in Finally does not reach the
        ' point handed to the caller.
        snapPoint = snapPointGeo.Clone
        Return True
      Else
        ' No qualifying probe returns False and leaves snapPoint unchanged.
        Return False
      End If
    Catch ex As Exception
      Return False
    Finally
      If (Not relOp Is Nothing) Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(relOp)
        relOp = Nothing
      End If
      If (Not surroundPoints Is Nothing) Then
        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(surroundPoints)
        surroundPoints = Nothing
      End If
      If (Not checkPoint Is Nothing) Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(checkPoint)
        checkPoint = Nothing
      End If

      If (Not lowestPoint Is Nothing) Then
        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(lowestPoint)
        lowestPoint = Nothing
      End If
      If (Not snapPointGeo Is Nothing) Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(snapPointGeo)
        snapPointGeo = Nothing
      End If
      If (Not pArr Is Nothing) Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pArr)
        pArr = Nothing
      End If
      If Not pIdentifiedObj Is Nothing Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pIdentifiedObj)
        pIdentifiedObj = Nothing
      End If
      If (Not lowestPoint Is Nothing) Then
        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(lowestPoint)
        lowestPoint = Nothing
      End If
    End Try


  End Function


  ''' <summary>
  ''' Returns the nearest point made from pGridGeo's data cells within dSnapDistance of pInputPoint
  ''' and sets iOnRiver to 1, or returns pInputPoint with iOnRiver 0. The cells are turned into
  ''' points by RasterToPoint, limited to the envelope of a buffer twice the snap distance around
  ''' the input, so only nearby cells are converted.
  ''' </summary>
  Public Shared Function SnapToGridGP(ByVal pInputPoint As IPoint, ByVal pGridGeo As IGeoDataset, ByVal dSnapDistance As Double, ByVal pWorkspace As IWorkspace, ByRef iOnRiver As Integer) As IPoint
    'Snap to bowl
    Dim pSnapPoint As IPoint
    Dim dTime As Long
    Dim pSnapGeo As IGeometry = Nothing
    Dim pFeatCur As IFeatureCursor
    Dim pFeat As IFeature
    Dim pRiverVertex As IPoint
    Dim pMinTestPoint As IPoint
    Dim pTestPoint As IPoint
    Dim pProxOper As IProximityOperator
    Dim dMinTestDistance As Double
    Dim dTestDistance As Double
    Dim pDataSet As IDataset
    Dim pFeatClass As IFeatureClass
    Dim pUtils As ApFramework.ApUtilsGen
    Dim geoprocessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Dim defBClearHistory As Boolean
    Dim defBrewrite As Boolean
    Dim defMaskEnv As String

    dTime = System.DateTime.Now.Ticks

    Try
      Dim pGpUtils2 As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities
      geoprocessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

      defBClearHistory = geoprocessor.AddOutputsToMap
      defBrewrite = geoprocessor.OverwriteOutput

      ' The current Extent value is kept in defMaskEnv and restored in Finally.
      defMaskEnv = geoprocessor.GetEnvironmentValue("Extent")

      ' A zero or negative distance skips the search and returns the input point unsnapped.
      If dSnapDistance > 0 Then
        pUtils = New ApFramework.ApUtilsGen

        Dim pBuff As IGeometry

        ' assume that during the try cellsize, stringfilename
        ' will be assigned a value that is not Nothing

        Try
          pBuff = CType(pInputPoint, ITopologicalOperator).Buffer(2 * dSnapDistance)
          Dim stringfilename As String = GetTempBaseName()

          geoprocessor.AddOutputsToMap = False
          geoprocessor.OverwriteOutput = True

          ' The geoprocessor takes the extent as four numbers separated by spaces: xmin, ymin,
          ' xmax, ymax.
          Dim extString As String = pBuff.Envelope.XMin & " " & pBuff.Envelope.YMin & " " & pBuff.Envelope.XMax & " " & pBuff.Envelope.YMax
          geoprocessor.SetEnvironmentValue("Extent", extString)

          Dim pParamVarr As IVariantArray = New VarArray
          pParamVarr.Add(pGridGeo)
          ' RasterToPoint writes a temp point feature class into pWorkspace under a
          ' GetTempBaseName name; Finally deletes it.
          pParamVarr.Add(pWorkspace.PathName + "\" + stringfilename)
          geoprocessor.Execute("RasterToPoint_conversion", pParamVarr, Nothing)

          pFeatClass = pGpUtils2.OpenFeatureClassFromString(pWorkspace.PathName + "\" + stringfilename)

          pMinTestPoint = New PointClass
          ' Starting the minimum at dSnapDistance means only points strictly closer than that can
          ' be chosen.
          dMinTestDistance = dSnapDistance
          pProxOper = pInputPoint

          ' The search filter is the buffer at the snap distance itself, so only points close
          ' enough to win are read.
          pSnapGeo = CType(pInputPoint, ITopologicalOperator).Buffer(dSnapDistance)
          Dim pSpatialFilter As ISpatialFilter = New SpatialFilter
          pSpatialFilter.Geometry = pSnapGeo
          pSpatialFilter.GeometryField = pFeatClass.ShapeFieldName
          pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

          pFeatCur = pFeatClass.Search(pSpatialFilter, False)
          pFeat = pFeatCur.NextFeature

          pTestPoint = New PointClass
          Do While Not pFeat Is Nothing
            If pFeat.Shape.IsEmpty = False Then
              pRiverVertex = pFeat.Shape
              pTestPoint.X = pRiverVertex.X
              pTestPoint.Y = pRiverVertex.Y
              dTestDistance = pProxOper.ReturnDistance(pTestPoint)
              ' Strict less-than keeps the first point found when two are equally near.
              If dTestDistance < dMinTestDistance Then
                dMinTestDistance = dTestDistance
                pSnapPoint = pFeat.Shape()
              End If
            End If
            pFeat = pFeatCur.NextFeature
          Loop
        Catch ex As Exception

        End Try
      End If
      If pSnapPoint Is Nothing Then
        pSnapPoint = pInputPoint
        iOnRiver = 0
      Else
        iOnRiver = 1
      End If
      Return pSnapPoint
    Catch ex As Exception

    Finally
      If Not pSnapGeo Is Nothing Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pSnapGeo)
        pSnapGeo = Nothing
      End If
      If Not pFeat Is Nothing Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeat)
        pFeat = Nothing
      End If
      If Not pFeatCur Is Nothing Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
        pFeatCur = Nothing
      End If
      If Not pFeatClass Is Nothing Then
        ' Once created, the temp feature class is deleted on every path.
        pDataSet = pFeatClass
        If pDataSet.CanDelete Then
          pDataSet.Delete()
        End If
      End If
      ' Cleanup temp files and feature classes at end of every call
      ' if important information has to be kept, make sure change
      ' the naming convention of temp files or set keep flag to true
      If Not pWorkspace Is Nothing AndAlso Not pUtils Is Nothing Then
        pUtils.Try2RemoveTempFiles("", "")
        pUtils.Try2RemoveTempFeatureClasses(Nothing, "", "")
      End If

      If Not geoprocessor Is Nothing Then
        geoprocessor.AddOutputsToMap = defBClearHistory
        geoprocessor.OverwriteOutput = defBrewrite
        ' The Extent setting is put back along with the output settings saved at the start.
        geoprocessor.SetEnvironmentValue("Extent", defMaskEnv)
      End If


    End Try
  End Function
  ''' <summary>
  ''' Does the same search as SnapToGridGP, but first converts the cells with RasterConversionOp in
  ''' an environment limited to the buffered envelope. The geoprocessor is used only if that
  ''' conversion throws and trygp is True. ddistsnapped returns the distance snapped, or -1 when the
  ''' input point comes back unsnapped.
  ''' </summary>
  Public Shared Function SnapToGrid(ByVal pInputPoint As IPoint, ByVal pGridGeo As IGeoDataset, ByVal dSnapDistance As Double, ByVal pWorkspace As IWorkspace,
                                    ByRef iOnRiver As Integer, Optional ByRef messages As IGPMessages = Nothing, Optional trygp As Boolean = True,
                                    Optional ByRef ddistsnapped As Double = 0.0) As IPoint
    'Snaps using pfDir
    'Purpose: Snap to flow direction with value 128 (on midstream channel, ie. sinkGeo as bowl input )
    'pInputPoint is in the same projection with pGridGeo
    'Hydrology extension license enabled in this routine

    Dim pSnapPoint As IPoint
    Dim dTime As Long
    Dim pSnapGeo As IGeometry = Nothing
    Dim pFeatCur As IFeatureCursor
    Dim pFeat As IFeature
    Dim pRiverVertex As IPoint
    Dim pTestPoint As IPoint
    Dim pProxOper As IProximityOperator
    Dim dMinTestDistance As Double
    Dim dTestDistance As Double
    Dim pDataSet As IDataset
    Dim pFeatClass As IFeatureClass
    Dim pUtils As ApFramework.ApUtilsGen
    Dim geoprocessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Dim defMaskEnv As String
    Dim defBClearHistory As Boolean
    Dim defBrewrite As Boolean

    dTime = System.DateTime.Now.Ticks

    Try
      If dSnapDistance > 0 Then
        pUtils = New ApFramework.ApUtilsGen
        Dim pConvFlowDir As IConversionOp
        Dim pRasterEnv As IRasterAnalysisEnvironment
        pConvFlowDir = New RasterConversionOp
        pRasterEnv = pConvFlowDir
        Dim pBuff As IGeometry

        ' assume that during the try cellsize, stringfilename
        ' will be assigned a value that is not Nothing

        Try
          pBuff = CType(pInputPoint, ITopologicalOperator).Buffer(2 * dSnapDistance)
          ' The extent and out workspace are set on this operator's environment and pushed as the
          ' default, so the RasterConversionOp created below picks them up.
          pUtils.SetAnalysisEnvironment(pGridGeo, pBuff.Envelope)

          'This actually better be setting a mask rather than an extent, i.e. an envelope
          pRasterEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pBuff.Envelope, pGridGeo)
          pRasterEnv.OutWorkspace = pWorkspace
          pRasterEnv.SetAsNewDefaultEnvironment()

          pConvFlowDir = New RasterConversionOp

          ' GetTempFileName makes an empty file to reserve a unique name; both files are deleted
          ' at once, and only their names without extension are kept, for the point feature class
          ' and the interim grid.
          Dim stringfilename As String = System.IO.Path.GetTempFileName()
          Dim tablename As String = System.IO.Path.GetTempFileName()
          System.IO.File.Delete(stringfilename)
          System.IO.File.Delete(tablename)
          stringfilename = System.IO.Path.GetFileNameWithoutExtension(stringfilename)
          tablename = System.IO.Path.GetFileNameWithoutExtension(tablename)
          Try
            pFeatClass = pConvFlowDir.RasterDataToPointFeatureData(pGridGeo, pWorkspace, stringfilename)
          Catch exg As Exception
            If (trygp) Then
              'Use try gp
              Try
                geoprocessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
                Dim pGpUtils2 As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities

                ' Keep the current settings so they can be restored, then do not add outputs to the map
                defBClearHistory = geoprocessor.AddOutputsToMap
                defBrewrite = geoprocessor.OverwriteOutput
                geoprocessor.AddOutputsToMap = False
                geoprocessor.OverwriteOutput = True

                defMaskEnv = geoprocessor.GetEnvironmentValue("Extent")

                Dim extString As String = pBuff.Envelope.XMin & " " & pBuff.Envelope.YMin & " " & pBuff.Envelope.XMax & " " & pBuff.Envelope.YMax
                geoprocessor.SetEnvironmentValue("Extent", extString)

                Dim pParamVarr As IVariantArray = New VarArray
                pParamVarr.Add(pGridGeo)
                pParamVarr.Add("0")
                pParamVarr.Add(pWorkspace.PathName + "\" + tablename)
                ' Plus_sa with 0 copies the grid within the set extent into an interim raster so
                ' its values can be counted.
                geoprocessor.Execute("Plus_sa", pParamVarr, Nothing)

                pParamVarr = New VarArray
                pParamVarr.Add(pWorkspace.PathName + "\" + tablename)
                pParamVarr.Add("UNIQUEVALUECOUNT")
                ' Conversion runs only when the clipped grid has at least one unique value;
                ' otherwise pFeatClass stays Nothing, the search below throws and the input point
                ' is returned unsnapped.
                If CInt(geoprocessor.Execute("GetRasterProperties_management", pParamVarr, Nothing).GetOutput(0).GetAsText) > 0 Then
                  pParamVarr = New VarArray
                  pParamVarr.Add(pGridGeo)
                  pParamVarr.Add(pWorkspace.PathName + "\" + stringfilename)
                  geoprocessor.Execute("RasterToPoint_conversion", pParamVarr, Nothing)

                  pFeatClass = pGpUtils2.OpenFeatureClassFromString(pWorkspace.PathName + "\" + stringfilename)
                End If

              Catch ex As System.Runtime.InteropServices.COMException
                ' Any failure on the geoprocessor path leaves pFeatClass as it was, and Finally
                ' restores the saved settings.
                Exit Try
              Catch ex As Exception
                Exit Try
              Finally
                If Not geoprocessor Is Nothing Then
                  geoprocessor.AddOutputsToMap = defBClearHistory
                  geoprocessor.OverwriteOutput = defBrewrite

                  geoprocessor.SetEnvironmentValue("Extent", defMaskEnv)
                End If
              End Try

            End If
          End Try

          ' As in SnapToGridGP, only points strictly closer than dSnapDistance can be chosen.
          dMinTestDistance = dSnapDistance
          pProxOper = pInputPoint

          pSnapGeo = CType(pInputPoint, ITopologicalOperator).Buffer(dSnapDistance)
          Dim pSpatialFilter As ISpatialFilter = New SpatialFilter
          pSpatialFilter.Geometry = pSnapGeo
          pSpatialFilter.GeometryField = pFeatClass.ShapeFieldName
          pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

          pFeatCur = pFeatClass.Search(pSpatialFilter, False)
          pFeat = pFeatCur.NextFeature

          pTestPoint = New PointClass
          Do While Not pFeat Is Nothing
            If pFeat.Shape.IsEmpty = False Then
              pRiverVertex = pFeat.Shape
              pTestPoint.X = pRiverVertex.X
              pTestPoint.Y = pRiverVertex.Y
              dTestDistance = pProxOper.ReturnDistance(pTestPoint)
              If dTestDistance < dMinTestDistance Then
                dMinTestDistance = dTestDistance
                pSnapPoint = pFeat.Shape()
              End If
            End If
            pFeat = pFeatCur.NextFeature
          Loop
        Catch ex As Exception

        End Try
      End If
      ' ddistsnapped is -1 when nothing was found, and otherwise the distance to the chosen point.
      If pSnapPoint Is Nothing Then
        pSnapPoint = pInputPoint
        iOnRiver = 0
        ddistsnapped = -1.0
      Else
        ddistsnapped = dMinTestDistance
        iOnRiver = 1
      End If

      Return pSnapPoint
    Catch ex As Exception

    Finally
      If Not pSnapGeo Is Nothing Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pSnapGeo)
        pSnapGeo = Nothing
      End If
      If Not pFeat Is Nothing Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeat)
        pFeat = Nothing
      End If
      If Not pFeatCur Is Nothing Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
        pFeatCur = Nothing
      End If
      'Remember to clean up the temporary spatial analyst output from the geodatabase
      If Not pFeatClass Is Nothing Then
        pDataSet = pFeatClass
        If pDataSet.CanDelete Then
          pDataSet.Delete()
        End If
      End If
      ' Cleanup temp files and feature classes at end of every call
      ' if important information has to be kept, make sure change
      ' the naming convention of temp files or set keep flag to true
      If Not pWorkspace Is Nothing AndAlso Not pUtils Is Nothing Then
        pUtils.Try2RemoveTempFiles("", "")
        pUtils.Try2RemoveTempFeatureClasses(Nothing, "", "")
      End If


    End Try

  End Function
  ''' <summary>
  ''' Reports through exMessage: if exMessage comes back unchanged, the license looks usable. The
  ''' return value holds the message only after a caught exception and is Nothing otherwise.
  ''' </summary>
  Public Shared Function CheckSpatialAnalystLicense(ByRef exMessage As String) As String
    Try
      ' The extension manager is created from its ProgID. If the Spatial Analyst extension is
      ' found there, its state decides: enabled leaves exMessage as it was, unavailable asks for
      ' activation, and any other state asks for it to be enabled.
      Dim extensionManager As ESRI.ArcGIS.esriSystem.IExtensionManager = Activator.CreateInstance(Type.GetTypeFromProgID("esriSystem.ExtensionManager"))
      Dim UID As ESRI.ArcGIS.esriSystem.IUID = New ESRI.ArcGIS.esriSystem.UID
      UID.Value = "esriSpatialAnalystUI.SAExtension"
      Dim extensionConfig As ESRI.ArcGIS.esriSystem.IExtensionConfig = extensionManager.FindExtension(UID)
      If Not extensionConfig Is Nothing Then
        If extensionConfig.State <> esriExtensionState.esriESEnabled Then
          If extensionConfig.State <> esriExtensionState.esriESUnavailable Then
            exMessage = "Please enable Spatial Analyst license and try again!"
          Else
            exMessage = "Please activate Spatial Analyst license and try again!"
          End If
        Else
          'spatial analyst license is okay so don't do anything.
        End If
      Else
        ' When the manager has no such extension, the license of the initialized product is
        ' checked instead: an available license that is not checked out asks for it to be enabled,
        ' and any other status asks for activation.
        Dim AOInit As ESRI.ArcGIS.esriSystem.IAoInitialize = New ESRI.ArcGIS.esriSystem.AoInitialize
        Dim productCode As esriLicenseProductCode = AOInit.InitializedProduct()

        Dim licStat As esriLicenseStatus = AOInit.IsExtensionCodeAvailable(productCode, esriLicenseExtensionCode.esriLicenseExtensionCodeSpatialAnalyst)
        Select Case licStat
          Case esriLicenseStatus.esriLicenseAvailable
            Dim bool As Boolean = AOInit.IsExtensionCheckedOut(esriLicenseExtensionCode.esriLicenseExtensionCodeSpatialAnalyst)
            If Not bool Then
              exMessage = "Please enable Spatial Analyst license and try again!"
            End If
          Case Else
            exMessage = "Please activate Spatial Analyst license and try again!"
        End Select
      End If

    Catch ex As Exception
      exMessage = ex.ToString
      Return exMessage
    End Try

  End Function

End Class
