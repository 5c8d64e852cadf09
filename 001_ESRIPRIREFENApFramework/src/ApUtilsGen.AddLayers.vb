' Provides ArcMap helpers built on ArcObjects for filling late-bound combo boxes with raster
' layers, adding raster and feature layers to the focus map, and building unique feature class
' names, file names and layer source paths. It also copies temporary rasters to disk, turns on the
' Spatial Analyst extension, and opens raster workspaces on directories it creates. Each combo
' filler stores the map layer index in ItemData, so a caller can map the selected item back to
' pMap.Layer(index). Most members catch their own errors and report them with a message box or a
' debug log rather than rethrowing.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF
Imports System
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB

Namespace ESRI.PRIREFEN.ApFramework
Partial Public Class ApUtilsGen

    ''' <summary>
    ''' Lists every raster layer of pMap in cboBox, a late-bound control with a VB6-style list. For
    ''' layers [Feature, Raster, Raster], the items are the two raster names with ItemData 1 and 2.
    ''' If sText is empty, the first raster layer's name is shown; otherwise sText is shown. When
    ''' the map has no layers, only the text is set and the Enabled state is left unchanged.
    ''' </summary>
    Public Sub AddRasterLayerToComboBoxEdit(ByRef cboBox As Object, ByRef pMap As ESRI.ArcGIS.Carto.IMap, ByVal sText As String)
        On Error GoTo ErrHand
        cboBox.Clear()
        Dim pLayer As ESRI.ArcGIS.Carto.ILayer
        Dim i As Integer
        Dim iLayerNum As Short
        iLayerNum = pMap.LayerCount
        If iLayerNum > 0 Then
            cboBox.Enabled = True
            For i = 0 To iLayerNum - 1
                pLayer = pMap.Layer(i)
                If TypeOf pLayer Is ESRI.ArcGIS.Carto.IRasterLayer Then
                    cboBox.AddItem(pLayer.Name)
                    cboBox.ItemData((cboBox.ListCount - 1)) = i
                End If
            Next
            ' A map whose layers are all non-raster leaves the list empty and the text untouched.
            If cboBox.ListCount > 0 Then
                cboBox.ListIndex = 0
                If sText = "" Then
                    cboBox.Text = pMap.Layer(cboBox.ItemData(0)).Name
                Else
                    cboBox.Text = sText
                End If
            End If
        Else
            cboBox.Text = sText
        End If
        Exit Sub
ErrHand:

        MsgBox("Add Layer to ComboBox:" & Err.Description)

    End Sub
    'same as above, but adds rasters with a value attribute table
    Public Sub AddDirectionRasterLayerToComboBox(ByRef cboBox As Object, ByRef pMap As ESRI.ArcGIS.Carto.IMap)
        On Error GoTo ErrHand
        cboBox.Clear()
        Dim pLayer As ESRI.ArcGIS.Carto.ILayer
        Dim i As Integer
        Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster
        Dim pRb As ESRI.ArcGIS.DataSourcesRaster.IRasterBand
        Dim iLayerNum As Short

        iLayerNum = pMap.LayerCount
        If iLayerNum <= 0 Then
            Exit Sub
        End If
        cboBox.Enabled = True
        For i = 0 To iLayerNum - 1
            pLayer = pMap.Layer(i)
            If TypeOf pLayer Is ESRI.ArcGIS.Carto.IRasterLayer Then
                pRaster = CType(pLayer, ESRI.ArcGIS.Carto.IRasterLayer).Raster
                pRb = CType(pRaster, ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection).Item(0)
                ' Float rasters are skipped; only rasters with a first-band attribute table of at
                ' most 255 rows are listed.
                If CType(pRaster, ESRI.ArcGIS.DataSourcesRaster.IRasterProps).PixelType <> rstPixelType.PT_FLOAT Then

                    ' Switches to a local handler so that a raster whose attribute table cannot be
                    ' read is skipped rather than ending the whole loop.
                    On Error GoTo ErrHandInner1
                    If Not (pRb.AttributeTable Is Nothing) Then
                        If pRb.AttributeTable.RowCount(Nothing) <= 255 Then
                            cboBox.AddItem(pLayer.Name)
                            cboBox.ItemData((cboBox.ListCount - 1)) = i
                        End If
                    End If

                End If
ErrHandInner1:
                ' GoTo -1 clears the active error so the outer handler can be armed again; float
                ' rasters also run through here harmlessly.
                On Error GoTo -1
                On Error GoTo ErrHand
                pRb = Nothing
            End If
        Next

        If cboBox.ListCount > 0 Then
            cboBox.ListIndex = 0
            cboBox.Text = pMap.Layer(cboBox.ItemData(0)).Name
        End If
        Exit Sub
ErrHand:

        MsgBox("Add Layer to ComboBox:" & Err.Description)

    End Sub

    ''' <summary>
    ''' Wraps pRaster in a new raster layer, adds it to the focus map of the ArcMap document, then
    ''' optionally refreshes the view and always updates the table of contents.
    ''' </summary>
    Public Sub AddRasterLayer(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, Optional ByVal sName As String = "", Optional ByVal bVisible As Boolean = True, Optional ByVal bRefreshView As Boolean = True)
        On Error GoTo ErrHand
        Dim pRL As ESRI.ArcGIS.Carto.IRasterLayer
        pRL = New ESRI.ArcGIS.Carto.RasterLayer
        pRL.CreateFromRaster(pRaster)
        Dim pDs As ESRI.ArcGIS.Geodatabase.IDataset
        ' With no name given, the layer takes the browse name of the dataset behind the first
        ' band.
        If sName = "" Then
            pDs = (CType(pRaster, ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection).Item(0)).RasterDataset
            pRL.Name = pDs.BrowseName
        Else
            pRL.Name = sName
        End If
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        pMxDoc = CType(pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        Dim pBasicMap As ESRI.ArcGIS.Carto.IBasicMap = pMxDoc.FocusMap
        Dim pAv As ESRI.ArcGIS.Carto.IActiveView = pMxDoc.ActiveView
        pBasicMap.AddLayer(pRL)
        ' Visibility is set after the layer has been added, so the layer is added with its default
        ' visibility first.
        pRL.Visible = bVisible
        If bRefreshView Then
            pAv.Refresh()
        End If
        pMxDoc.UpdateContents()

        Exit Sub
ErrHand:
        MsgBox("Util.AddRasterLayer: " & Err.Description)


    End Sub

    ''' <summary>
    ''' Builds a feature layer for pFClass, named after the dataset unless sName is given, and adds
    ''' it to the focus map. A Nothing class is reported and nothing is added.
    ''' </summary>
    Public Sub AddFeatureLayer(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByVal pFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, Optional ByVal sName As String = "", Optional ByVal bVisible As Boolean = True, Optional ByVal bRefresh As Boolean = True)
        On Error GoTo ErrHand
        Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        pFLayer = New ESRI.ArcGIS.Carto.FeatureLayer
        If pFClass Is Nothing Then
            MsgBox("Input FeatureClass is nothing")
            Exit Sub
        End If
        pFLayer.FeatureClass = pFClass
        Dim pDs As ESRI.ArcGIS.Geodatabase.IDataset
        If sName = "" Then
            pDs = CType(pFClass, ESRI.ArcGIS.Geodatabase.IDataset)
            pFLayer.Name = pDs.Name
        Else
            pFLayer.Name = sName
        End If
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        pMxDoc = CType(pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        Dim pMap As ESRI.ArcGIS.Carto.IMap = pMxDoc.FocusMap
        pMap.AddLayer(pFLayer)

        ' With Option Strict Off, the map is converted implicitly to IActiveView.
        Dim pAv As ESRI.ArcGIS.Carto.IActiveView = pMap
        If bRefresh = True Then
            pAv.Refresh()
        End If
        pMxDoc.UpdateContents()

        Exit Sub
ErrHand:
        MsgBox("ApUtilsGen.AddFeatureLayer: " & Err.Description & ", " & Err.Number)
    End Sub

    ''' <summary>
    ''' Adds pLayer only when the application is ArcMap and the focus map is a Map. In any other
    ''' case it silently does nothing, and it never refreshes the view.
    ''' </summary>
    Public Sub AddLayer(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef pLayer As ESRI.ArcGIS.Carto.ILayer)
        Try
            If TypeOf pApp Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then

                Dim pBasicMap As ESRI.ArcGIS.Carto.IBasicMap
                pBasicMap = CType(CType(pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).ActiveView.FocusMap, ESRI.ArcGIS.Carto.IBasicMap)
                If (pBasicMap Is Nothing) = False Then
                    If TypeOf pBasicMap Is ESRI.ArcGIS.Carto.Map Then
                        pBasicMap.AddLayer(pLayer)
                    End If
                End If
            End If


        Catch ex As Exception
            MsgBox("Util.AddLayer: " & Err.Description)
        End Try
    End Sub

    'Gets the record count of a raster's first band's attribute table, assumes the table exists
    Public Function NumOfRow(ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster) As Long
        Dim pRasBandColl As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection
        Dim pRasBand As ESRI.ArcGIS.DataSourcesRaster.IRasterBand
        Dim iCount As Long
        pRasBandColl = CType(pRaster, ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection)
        pRasBand = pRasBandColl.Item(0)
        iCount = pRasBand.AttributeTable.RowCount(Nothing)

        Return iCount

    End Function

    ''' <summary>
    ''' Tries the names prefix1, prefix2, ... until OpenFeatureClass finds no class with that name.
    ''' An empty prefix falls back to "ai".
    ''' </summary>
    Public Function GetUniqueFeatureClassName(ByVal pWs As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, Optional ByVal sPrefix As Object = Nothing) As String


        Dim sTemp As String

        If sPrefix <> "" Then
            sTemp = CStr(sPrefix)
        Else
            sTemp = "ai"
        End If
        Dim iCounter As Integer
        iCounter = 1


        Dim sSuffix As String 'need to account for shapefile name conflict

        ' A shapefile workspace gets ".shp" appended, so with prefix "ai" the tries are "ai1.shp",
        ' "ai2.shp" and so on.
        If InStr(UCase(CType(pWs, ESRI.ArcGIS.Geodatabase.IDataset).Category), "SHAPEFILE") > 0 Then
            'name conflict with shapefile REALNAME.shp and REALNAME.dbf, etc
            sSuffix = ".shp"
        Else
            sSuffix = ""
        End If

        Dim sUniqueName As String = ""
        Dim bFoundName As Boolean

        bFoundName = False

        Try
            Do While bFoundName = False
                sUniqueName = Trim(sTemp) & iCounter & sSuffix
                If OpenFeatureClass(pWs, sUniqueName) Is Nothing Then
                    bFoundName = True
                Else
                    iCounter = iCounter + 1
                End If
                ' Past 10000 tries, the name prefix10000 is returned without checking whether it
                ' exists.
                If iCounter > 10000 Then
                    sUniqueName = Trim(sTemp) & 10000 & sSuffix
                    bFoundName = True
                    Exit Do
                End If
            Loop
        Catch ex As Exception

        End Try
        ' If an exception stops the loop, the last name tried is returned unchecked.
        Return sUniqueName
    End Function


    'Get an unique file name such that there is no such a file exists in the sDir
    Public Function GetUniqueFileName(ByVal sDir As String, Optional ByVal sPrefix As String = "ai") As String
        ' Delegates to ApConfigBasic.GetUniqueName, with "ai" as the default prefix.
        Return ApConfigBasic.GetUniqueName(sDir, sPrefix, 10000)
    End Function

    ''' <summary>
    ''' Returns the last path component, so "C:\data\dem.tif" gives "dem.tif". If FileInfo rejects
    ''' the string, the input is returned unchanged.
    ''' </summary>
    Public Function SplitFileName(ByVal sWholeName As String) As String
        Dim oFile As IO.FileInfo = Nothing
        Dim sName As String = ""

        Try
            oFile = New System.IO.FileInfo(sWholeName)
            sName = oFile.Name
        Catch ex As Exception
            sName = sWholeName
        End Try
        Return sName
    End Function
    ''' <summary>
    ''' Uses a late-bound Scripting.FileSystemObject. The sOutDir and sOutName arguments are
    ''' replaced by the parent folder and file name of sInString, and being ByVal, the caller never
    ''' sees the new values.
    ''' </summary>
    Public Function CanCreateFile(ByVal sInString As String, ByVal sType As String, ByVal sOutDir As String, ByVal sOutName As String) As Boolean
        Dim oFso As Object
        oFso = CreateObject("Scripting.FileSystemObject")
        sOutDir = oFso.GetParentFolderName(sInString)
        sOutName = oFso.GetFileName(sInString)

        If sInString = "" Then
            Return False
        End If
        ' For "C:\out\roads" as a shapefile the name becomes "roads.shp". Grid names stay as
        ' given, and any other type shows a message and returns False by default.
        If LCase(sType) = "shapefile" Then
            If oFso.GetExtensionName(sInString) = "" Then
                sOutName = sOutName & ".shp"
            End If
        ElseIf LCase(sType) = "grid" Then
            sOutName = sOutName
        Else
            MsgBox("CanCreateFile does not support this format")
            Exit Function
        End If

        ' A bare name with no folder is checked against the temp folder.
        If sOutDir = "" Then
            sOutDir = ApConfigBasic.GetTempFolder()
        End If

        sOutDir = ApConfigBasic.GetPathNameWithBackSlash(sOutDir)

        ' A grid is stored as a folder, so both folder and file existence are tested. The result
        ' is True only when the target is free and its parent folder exists.
        If oFso.FolderExists(sOutDir & sOutName) Or oFso.FileExists(sOutDir & sOutName) Then
            MsgBox("Specified output file already exists, please choose a different one")
            Return False
        Else
            If oFso.FolderExists(sOutDir) Then
                Return True
            Else
                Return False
            End If

        End If
    End Function

    'All raster calculator etc functions operate on a temp raster, and need to make the results permanent
    'or disk backed. You must set the output directory and the output filename, including the extension,
    'on disk.
    '
    'Returns nothing if the output file exists, or could not be created. You must handle this appropriately
    'outside of this function.
    '
    'bAddResult2Map optional to make the result layer not to be added to the map.
    Public Function MakePermanentGrid(ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, ByVal sOutPath As String, ByRef sOutName As String, Optional ByRef pStorageDef As ESRI.ArcGIS.Geodatabase.IRasterStorageDef = Nothing, Optional ByRef sConfigDef As String = "", Optional ByRef pRasterDef As ESRI.ArcGIS.Geodatabase.IRasterDef = Nothing, Optional ByRef pGeometryDef As ESRI.ArcGIS.Geodatabase.IGeometryDef = Nothing, Optional ByVal bAddResult2Map As Boolean = False) As ESRI.ArcGIS.Geodatabase.IRasterDataset
        ' The start ticks are passed to write2Log along with any error.
        Dim sTime As Long
        sTime = System.DateTime.Now.Ticks
        Dim pRasterDs As ESRI.ArcGIS.Geodatabase.IRasterDataset
        pRasterDs = Nothing
        Dim pArgArray As ESRI.ArcGIS.esriSystem.IVariantArray


        Try
            Dim pGpUtility As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
            pGpUtility = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            Dim pGp As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
            pGp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            ' Controls whether the geoprocessor adds the copied raster to the map.
            pGp.AddOutputsToMap = bAddResult2Map
            pArgArray = New ESRI.ArcGIS.esriSystem.VarArray
            pArgArray.Add(pRaster)
            pArgArray.Add(sOutPath & "\" & sOutName)

            ' CopyRaster_management writes pRaster to sOutPath\sOutName, and that same path string
            ' is then opened as a raster dataset and returned.
            pGp.Execute("CopyRaster_management", pArgArray, Nothing)
            pRasterDs = pGpUtility.OpenRasterDatasetFromString(sOutPath & "\" & sOutName)
            Return pRasterDs
        Catch ex As Exception
            ' Logged only when bit 1 of ProgDebugLevel is set. The function then ends without a
            ' Return, so the result is Nothing.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then ApConfigBasic.write2Log(CStr((New StackFrame).GetMethod.Name) & ",-" & ex.Message, False, sTime)
        Finally
            pArgArray = Nothing

        End Try
    End Function


    ''' <summary>
    ''' Registers the Spatial Analyst UI extension with a new extension manager by its ProgID and
    ''' sets its state to enabled. Any exception along the way, such as an unavailable license,
    ''' makes it return False.
    ''' </summary>
    Public Function CheckSpatialAnalystLicense() As Boolean
        Dim bCanUseSa As Boolean = True
        Try

            Dim em As ESRI.ArcGIS.esriSystem.ExtensionManagerClass
            em = New ESRI.ArcGIS.esriSystem.ExtensionManagerClass
            Dim eam As ESRI.ArcGIS.esriSystem.IExtensionManagerAdmin
            eam = CType(em, ESRI.ArcGIS.esriSystem.IExtensionManagerAdmin)
            'Add the extension GUID
            Dim clsid As Object
            clsid = "esriSpatialAnalystUI.SAExtension.1"

            Dim pUid As ESRI.ArcGIS.esriSystem.UID
            pUid = New ESRI.ArcGIS.esriSystem.UID
            pUid.Value = clsid
            Dim PID As Object 'Intended to hold the type of type of extension, not needed.
            PID = Nothing
            eam.AddExtension(pUid, PID)

            Dim pExConf As ESRI.ArcGIS.esriSystem.IExtensionConfig
            pExConf = CType(em.FindExtension(pUid), ESRI.ArcGIS.esriSystem.IExtensionConfig)
            pExConf.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled
            'Return true if successfully load the license
            bCanUseSa = True

        Catch ex As Exception
            bCanUseSa = False
        End Try
        Return bCanUseSa
    End Function
    'To remove a layer from the current map
    Public Sub RemoveLayerInArcMap(ByRef pMap As ESRI.ArcGIS.Carto.IMap, ByRef pLayer As ESRI.ArcGIS.Carto.ILayer)
        ' Removes pLayer from pMap through DeleteLayer.
        pMap.DeleteLayer(pLayer)
    End Sub

    'Get the underline file path of a layer in ArcMap
    Public Function GetLayerPath(ByRef pLayer As ESRI.ArcGIS.Carto.ILayer) As String
        Dim sLayerPath As String = ""
        Dim sDir As String = ""

        Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFCls As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pDs As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pFd As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Dim pWs As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim iIndex1, iIndex2 As Short
        Dim sArcGISDb As String = "Database Connections\"
        Try
            If pLayer.Valid Then
                If TypeOf pLayer Is ESRI.ArcGIS.Carto.IRasterLayer Then
                    sLayerPath = (CType(pLayer, ESRI.ArcGIS.Carto.IRasterLayer)).FilePath
                ElseIf TypeOf pLayer Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                    pFLayer = pLayer
                    pFCls = pFLayer.FeatureClass
                    pDs = CType(pFCls, ESRI.ArcGIS.Geodatabase.IDataset)
                    pWs = pDs.Workspace
                    ' For an SDE workspace, only the last segment of the workspace path is kept
                    ' and placed under "Database Connections\". For example, "...\conn.sde" gives
                    ' "Database Connections\conn.sde\", followed by the feature dataset name if
                    ' any and then the layer name, not the dataset name.
                    If pWs.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                        sDir = GetWorkspacePath(pWs, Nothing, "")

                        iIndex1 = InStrRev(sDir, "\")
                        iIndex2 = Len(sDir)
                        sDir = Right(sDir, iIndex2 - iIndex1)
                        sDir = sArcGISDb & sDir
                        sDir = ApConfigBasic.GetPathNameWithBackSlash(sDir)

                        pFd = pFCls.FeatureDataset
                        If pFd Is Nothing = False Then
                            sDir = sDir & pFd.Name
                            sDir = ApConfigBasic.GetPathNameWithBackSlash(sDir)
                            sLayerPath = sDir & pFLayer.Name
                        Else
                            'when the feature class is not stored in the feature dataset, which dose not allow SDE coverages. so it is a simple feature class
                            sLayerPath = sDir & pFLayer.Name
                        End If
                    ElseIf pWs.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace Then
                        sDir = pWs.PathName
                        sDir = ApConfigBasic.GetPathNameWithBackSlash(sDir)
                        ' The shapefile path is built from the dataset name plus ".shp", not from
                        ' the layer name.
                        sLayerPath = sDir & pDs.Name & ".shp"
                    ElseIf pWs.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace Then
                        ' For a local geodatabase the path is the workspace path, then the feature
                        ' dataset name if present, then the dataset name, as in
                        ' "C:\db.mdb\fds\roads".
                        sDir = pWs.PathName
                        sDir = ApConfigBasic.GetPathNameWithBackSlash(sDir)
                        pFd = pFCls.FeatureDataset
                        If Not pFd Is Nothing Then
                            ' Local geodatabase paths use the feature class dataset name.
                            sLayerPath = sDir & pFd.Name & "\" & pDs.Name
                        Else
                            sLayerPath = sDir & pDs.Name
                        End If

                    Else
                        ' For any other workspace type, the alias name of the feature class is
                        ' used.
                        sDir = ApConfigBasic.GetPathNameWithBackSlash(pWs.PathName)
                        sLayerPath = sDir & pFLayer.FeatureClass.AliasName
                    End If
                ElseIf TypeOf pLayer Is ESRI.ArcGIS.Carto.TinLayer Then
                    'add source tin in the layer file
                    pDs = CType(CType(pLayer, ESRI.ArcGIS.Carto.ITinLayer).Dataset, ESRI.ArcGIS.Geodatabase.IDataset)
                    If pDs Is Nothing = False Then
                        pWs = pDs.Workspace
                        sLayerPath = pWs.PathName
                        sLayerPath = ApConfigBasic.GetPathNameWithBackSlash(sLayerPath)
                        sLayerPath = sLayerPath & pDs.Name
                    End If
                End If
            Else
                sLayerPath = ""
            End If
        Catch ex As Exception
            sLayerPath = ""
        End Try

        Return sLayerPath
    End Function

    'Input parameters: path name
    'Output parameters: boolean true means path exists
    'Return value: true means no error
    Public Function MakeSureDirectoryExist(ByVal sPath As String, ByRef bExist As Boolean) As Boolean
        Dim bRet As Boolean

        bRet = True
        Try
            bExist = ApConfigBasic.DirExist(sPath, False)

            sPath = ApConfigBasic.GetPathNameWithBackSlash(sPath)
            MakeSureDirectoryPathExists(sPath)
        Catch ex As Exception
            bRet = False
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then ApConfigBasic.write2Log(CStr((New StackFrame).GetMethod.Name) & ",-" & ex.Message, False)
        End Try
        Return bRet

    End Function
    'Create a raster which is capable receiving the raster from calculation functions.
    'The function's return value is pWorkspace is a disk directory workspace instance.

    Public Function CreateRasterWorkspace(ByVal sPath As String, ByRef bExist As Boolean) As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace
        Dim pWorkspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
        Dim pRasterWS As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace
        Try
            sPath = ApConfigBasic.GetPathNameWithBackSlash(sPath)
            If MakeSureDirectoryExist(sPath, bExist) Then
                pWorkspaceFactory = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
                pRasterWS = pWorkspaceFactory.OpenFromFile(sPath, 0)
                Return pRasterWS
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Class
End Namespace
