' Draws temporary marker, line and polygon graphics on a map's graphics layer, removes leftover
' temporary rasters, feature classes and files, opens the temporary workspace, asks the user to
' pick from a string list, and creates an empty copy of a feature class's schema in another
' workspace. The graphics methods share one sequence: fill in defaults, build the element through
' a helper, optionally remove earlier elements of the same name, tag the element with its name,
' add it at a non-negative z-order and optionally refresh. The cleanup methods default to the
' folder from ApConfigBasic.GetTempFolder and return how many items they deleted. Failures are
' swallowed and reported as a Nothing result or a lower count.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Namespace ESRI.PRIREFEN.ApFramework
#Region "ApUtilsGen"
Partial Public Class ApUtilsGen

#Region "TEMPORARY GRAPHIC DATA"

    ''' <summary>
    ''' Converts the envelope to a polygon and hands it to AddGraphicPolygon with all styling
    ''' arguments unchanged. If the conversion throws or yields Nothing, the result is Nothing and
    ''' nothing is drawn.
    ''' </summary>
    Public Function AddGraphicExtent(ByVal pExt As IEnvelope,
                                     ByVal pMap As IMap,
                                     Optional ByVal lOutLineStyle As esriSimpleLineStyle = esriSimpleLineStyle.esriSLSSolid,
                                     Optional ByVal lOutLineWidth As Int16 = 2,
                                     Optional ByVal pColorOutLine As IRgbColor = Nothing,
                                     Optional ByVal lFillStyle As esriSimpleFillStyle = esriSimpleFillStyle.esriSFSDiagonalCross,
                                     Optional ByVal pColorFill As IRgbColor = Nothing,
                                     Optional ByVal sName As String = "poly",
                                     Optional ByVal bOnlyOne As Boolean = False,
                                     Optional ByVal zOrder As Int16 = 0, Optional ByVal bRefresh As Boolean = False) As IPolygonElement
        Dim pPolygon As IPolygon
        Try
            pPolygon = Me.ExtentToPolygon(pExt)
        Catch ex As Exception
            pPolygon = Nothing
        End Try
        If Not pPolygon Is Nothing Then
            AddGraphicExtent = Me.AddGraphicPolygon(pPolygon, pMap, lOutLineStyle, lOutLineWidth, pColorOutLine, lFillStyle, pColorFill, sName, bOnlyOne, zOrder, bRefresh)
        Else
            AddGraphicExtent = Nothing
        End If
    End Function

    ''' <summary>
    ''' Adds a marker element for the point to the map's graphics container and returns it, or
    ''' Nothing if any step throws. With bOnlyOne set, elements already carrying sName are removed
    ''' first, so repeated calls keep a single marker under that name.
    ''' </summary>
    Public Function AddGraphicPoint(ByVal pPoint As IPoint,
                                 ByVal pMap As IMap,
                                 Optional ByVal size As Integer = 6,
                                 Optional ByVal pColor As IColor = Nothing,
                                 Optional ByVal style As Int16 = esriSimpleMarkerStyle.esriSMSCircle,
                                 Optional ByVal sName As String = "pnt",
                               Optional ByVal bOnlyOne As Boolean = False,
                               Optional ByVal zOrder As Int16 = 0, Optional ByVal bRefresh As Boolean = False) As IMarkerElement

        Dim pView As IActiveView
        Dim pMarkerElement As IMarkerElement = Nothing

        Try
            If pPoint Is Nothing Then
                pMarkerElement = Nothing
            End If
            ' Size zero or negative falls back to the default of 6, so a caller cannot draw an
            ' invisible marker.
            If size <= 0 Then
                size = 6
            End If
            If pColor Is Nothing Then
                pColor = Me.GetRGBColor(255, 0, 0)
            End If
            ' Keeps the style inside the range 0 to 4 accepted by esriSimpleMarkerStyle; for
            ' example, a style of 7 is replaced by 0, the circle.
            If (style < 0) Or (style > 4) Then
                style = 0
            End If
            ' The map object is used through its IActiveView interface to reach the graphics
            ' container and to refresh.
            pView = pMap

            Dim pGraphicsContainer As IGraphicsContainer = pView.GraphicsContainer

            'call function that converts IGeometry to IElement
            pMarkerElement = CreateMarkerElement2(pPoint, pColor, size, style)

            ' An empty name skips the removal, so unnamed elements are never cleared by name here.
            If Not sName = "" Then
                If bOnlyOne Then
                    Me.RemoveElementsByName(pMap, sName)
                End If
            End If

            ' The z-order is clamped to 0 before the element is added, so a negative value puts
            ' the element at the bottom instead of failing.
            If zOrder < 0 Then zOrder = 0
            ' The name is set before the element is added, which lets later calls with bOnlyOne
            ' find and remove it through RemoveElementsByName.
            SetElementName(pMarkerElement, sName)

            pGraphicsContainer.AddElement(pMarkerElement, zOrder)

            If bRefresh Then pView.Refresh()

        Catch ex As Exception
            pMarkerElement = Nothing
        End Try

        Return pMarkerElement
    End Function

    ''' <summary>
    ''' Adds a line element for the curve using the same default, remove-by-name and z-order
    ''' sequence as AddGraphicPoint. A Nothing curve jumps straight to the exit and returns Nothing
    ''' without touching the map.
    ''' </summary>
    Public Function AddGraphicLine(ByVal pCurve As ICurve,
                                 ByVal pMap As IMap,
                                 Optional ByVal size As Int16 = 2,
                                 Optional ByVal pColor As IColor = Nothing,
                                 Optional ByVal style As Int16 = esriSimpleLineStyle.esriSLSSolid,
                                 Optional ByVal sName As String = "line",
                     Optional ByVal bOnlyOne As Boolean = False,
                               Optional ByVal zOrder As Int16 = 0, Optional ByVal bRefresh As Boolean = False) As ILineElement

        Dim pView As IActiveView
        Dim pLineElement As ILineElement = Nothing
        Try
            If pCurve Is Nothing Then GoTo Exit_Function


            ' Line width zero or negative falls back to 2, and the colour defaults to red.
            If size <= 0 Then
                size = 2
            End If
            If pColor Is Nothing Then
                pColor = Me.GetRGBColor(255, 0, 0)
            End If
            ' Keeps the style within 0 to 5 of esriSimpleLineStyle; a value such as -1 becomes 0,
            ' the solid line.
            If (style < 0) Or (style > 5) Then
                style = 0
            End If
            pView = pMap

            Dim pGraphicsContainer As IGraphicsContainer = pView.GraphicsContainer

            'call function that converts IGeometry to IElement
            pLineElement = CreateLineElement(pCurve, style, pColor, size)

            If Not sName = "" Then
                If bOnlyOne Then
                    Me.RemoveElementsByName(pMap, sName)
                End If
            End If

            If zOrder < 0 Then zOrder = 0
            SetElementName(pLineElement, sName)

            pGraphicsContainer.AddElement(pLineElement, zOrder)

            If bRefresh Then pView.Refresh()

        Catch ex As Exception
            pLineElement = Nothing
        End Try
Exit_Function:
        ' The result is assigned at this label so that the early exit and the normal path both
        ' return through one place; after a caught exception the value is Nothing.
        AddGraphicLine = pLineElement
    End Function
    ''' <summary>
    ''' Builds a polygon element with separate outline and fill symbols through CreatePolygonElement
    ''' and adds it to the map's graphics container. Unlike the point and line methods, the style
    ''' values are passed on without range checks. Outline and fill colours default to red when
    ''' omitted. Any exception returns Nothing.
    ''' </summary>
    Public Function AddGraphicPolygon(ByVal pPolygon As IGeometry,
                                         ByVal pMap As IMap,
                                         Optional ByVal lOutLineStyle As esriSimpleLineStyle = esriSimpleLineStyle.esriSLSSolid,
                                         Optional ByVal lOutLineWidth As Int16 = 2,
                                         Optional ByVal pColorOutLine As IRgbColor = Nothing,
                                         Optional ByVal lFillStyle As esriSimpleFillStyle = esriSimpleFillStyle.esriSFSDiagonalCross,
                                         Optional ByVal pColorFill As IRgbColor = Nothing,
                                         Optional ByVal sName As String = "poly",
                                         Optional ByVal bOnlyOne As Boolean = False,
                                         Optional ByVal zOrder As Short = 0, Optional ByVal bRefresh As Boolean = False) As IPolygonElement

        Dim pActiveView As IActiveView
        Dim pPolygonElement As IPolygonElement
        Dim pGraphicsContainer As IGraphicsContainer

        Try

            If pColorFill Is Nothing Then
                pColorFill = Me.GetRGBColor(255, 0, 0)
            End If
            If pColorOutLine Is Nothing Then
                pColorOutLine = Me.GetRGBColor(255, 0, 0)
            End If

            'add polygon to map
            pActiveView = pMap
            pGraphicsContainer = pActiveView.GraphicsContainer

            'call function that converts IGeometry to IElement
            pPolygonElement = Me.CreatePolygonElement(pPolygon, lOutLineStyle, lOutLineWidth, pColorOutLine, lFillStyle, pColorFill)


            If Not sName = "" Then
                If bOnlyOne Then
                    Me.RemoveElementsByName(pMap, sName)
                End If
            End If

            If zOrder < 0 Then zOrder = 0
            SetElementName(pPolygonElement, sName)

            pGraphicsContainer.AddElement(pPolygonElement, zOrder)

            If bRefresh Then pActiveView.Refresh()

            ' The result is assigned only after the element is added, so a failure at any earlier
            ' step leaves the return value as Nothing.
            AddGraphicPolygon = pPolygonElement
        Catch ex As Exception
            AddGraphicPolygon = Nothing
        End Try
    End Function

#End Region

#Region "Try2RemoveTempRasters"
    ''' <summary>
    ''' Deletes raster datasets in the given raster workspace, or in the temporary folder when none
    ''' is passed, and returns the number actually deleted. On Error Resume Next lets the loop carry
    ''' on past any dataset whose deletion fails.
    ''' </summary>
    Public Function Try2RemoveTempRasters(Optional ByVal pRasterWorkspace As IRasterWorkspace = Nothing, Optional ByVal sNameFilter As String = "") As Int16
        On Error Resume Next

        Dim sTempFolder As String

        If pRasterWorkspace Is Nothing Then
            sTempFolder = ApConfigBasic.GetTempFolder
            pRasterWorkspace = OpenRasterWorkspace(sTempFolder)
        End If

        Dim pDatasets As IEnumDataset
        If Not pRasterWorkspace Is Nothing Then
            Dim pWorkspace As IWorkspace = pRasterWorkspace
            pDatasets = pWorkspace.Datasets(esriDatasetType.esriDTRasterDataset)
            Dim pDataset As IDataset = pDatasets.Next
            ' The filter is upper-cased once here, and each dataset name is upper-cased below, so
            ' matching is a case-insensitive substring test; for example, "tmp" matches
            ' "SLOPE_TMP1".
            If Not sNameFilter = "" Then sNameFilter = UCase(sNameFilter)
            Do While Not pDataset Is Nothing
                Dim bOK As Boolean = False
                If sNameFilter = "" Then
                    bOK = True
                ElseIf InStr(UCase(pDataset.Name), sNameFilter) > 0 Then
                    bOK = True
                End If

                If bOK Then
                    ' Datasets that report CanDelete as False are skipped and are not counted.
                    If pDataset.CanDelete Then
                        pDataset.Delete()
                        ' The function name doubles as the running counter, which starts at 0.
                        Try2RemoveTempRasters = Try2RemoveTempRasters + 1
                    End If
                End If

                pDataset = pDatasets.Next
            Loop
        End If
    End Function

#End Region

#Region "Try2RemoveTempFeatureClasses"

#Region "Try2RemoveTempFeatureClasses Function Interface"

    ''' <summary>
    ''' Deletes feature classes from a workspace, by default the temporary folder, and returns how
    ''' many were deleted. With a feature dataset name, only that dataset's members are examined.
    ''' Otherwise the members of every feature dataset are examined first, then the standalone
    ''' feature classes.
    ''' </summary>
    Public Function Try2RemoveTempFeatureClasses(Optional ByVal pWorkspace As IWorkspace = Nothing, Optional ByVal sNamePrefix As String = "", Optional ByVal sFeatureDatasetName As String = "") As Int16
        On Error Resume Next

        Dim sTempFolder As String = ApConfigBasic.GetTempFolder
        Dim pEnumDatasets As IEnumDataset

        ' bIsTemp marks a workspace inside the temporary folder, found either by opening it here
        ' or by the folder path occurring within the workspace's PathName. Without a name prefix,
        ' only such workspaces have their feature classes deleted.
        Dim bIsTemp As Boolean = False
        If pWorkspace Is Nothing Then
            pWorkspace = OpenVectorWorkSpace(sTempFolder, 0)
            bIsTemp = True
        ElseIf InStr(pWorkspace.PathName, sTempFolder) > 0 Then
            bIsTemp = True
        End If
        If Not pWorkspace Is Nothing Then
            Dim pFWorkspace As IFeatureWorkspace = pWorkspace

            If Not Trim(sFeatureDatasetName) = "" Then
                Dim pFDs As IFeatureDataset = pFWorkspace.OpenFeatureDataset(sFeatureDatasetName)
                If Not pFDs Is Nothing Then
                    pEnumDatasets = pFDs.Subsets
                    ' The function's own return variable is passed ByRef as the counter, so each
                    ' deletion inside RemoveAllSubDatasets adds to the value this function
                    ' returns.
                    RemoveAllSubDatasets(pEnumDatasets, bIsTemp, sNamePrefix, Try2RemoveTempFeatureClasses)
                End If
            Else
                Dim pEnumFDs As IEnumDataset = pWorkspace.Datasets(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureDataset)
                Dim pFDs As IFeatureDataset = pEnumFDs.Next()
                While (pFDs IsNot Nothing)
                    pEnumDatasets = pFDs.Subsets()

                    If pEnumDatasets IsNot Nothing Then RemoveAllSubDatasets(pEnumDatasets, bIsTemp, sNamePrefix, Try2RemoveTempFeatureClasses)

                    pFDs = pEnumFDs.Next()
                End While

                pEnumDatasets = pWorkspace.Datasets(esriDatasetType.esriDTFeatureClass)
                RemoveAllSubDatasets(pEnumDatasets, bIsTemp, sNamePrefix, Try2RemoveTempFeatureClasses)
            End If
        End If
    End Function

#End Region

    ''' <summary>
    ''' Walks one dataset enumeration and deletes each deletable entry that qualifies, adding one to
    ''' i for each deletion. With a prefix, an entry qualifies when its name starts with that
    ''' prefix, ignoring case; for example, the prefix "tmp_" selects "TMP_ROADS" but not
    ''' "ROADS_TMP_". Without a prefix, every entry qualifies only when bIsTemp is True, so a
    ''' non-temporary workspace is left untouched.
    ''' </summary>
    Private Sub RemoveAllSubDatasets(pEnumDataset As IEnumDataset, Optional ByVal bIsTemp As Boolean = False, Optional ByVal sNamePrefix As String = "", Optional ByRef i As Int16 = 0)

        If pEnumDataset IsNot Nothing Then
            Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset = pEnumDataset.Next()

            If Not sNamePrefix = "" Then sNamePrefix = UCase(sNamePrefix)
            Do Until pDataset Is Nothing
                Dim bOK As Boolean = False
                If sNamePrefix = "" Then
                    If bIsTemp Then bOK = True
                Else
                    If Left(UCase(pDataset.Name), Len(sNamePrefix)) = UCase(sNamePrefix) Then bOK = True
                End If

                If bOK Then
                    If pDataset.CanDelete Then
                        pDataset.Delete()
                        i = i + 1
                    End If
                End If
                pDataset = pEnumDataset.Next()
            Loop
        End If
    End Sub

#End Region

#Region "Try2RemoveTempFiles"

#Region "Try2RemoveTempFiles Function Interface"
    ''' <summary>
    ''' Deletes the files in sDir, by default the temporary folder, whose names pass the filter of
    ''' GetFileNames, and returns the number removed. A file that cannot be deleted is skipped
    ''' silently and is not counted.
    ''' </summary>
    Public Function Try2RemoveTempFiles(Optional ByVal sDir As String = "", Optional ByVal sNameFilter As String = "") As Int16
        If sDir = "" Then sDir = ApConfigBasic.GetTempFolder

        Dim sFNames() As String
        Dim j As Integer
        Dim sFName As String

        ' GetFileNames always assigns an array, empty when the folder is missing, so the length
        ' check below never sees Nothing.
        GetFileNames(sFNames, sDir, sNameFilter)
        ' A trailing backslash is added only when missing, so "C:\Temp" and "C:\Temp\" both give
        ' "C:\Temp\name".
        sDir = IIf(sDir.EndsWith("\"), sDir, sDir & "\")
        If sFNames.Length > 0 Then
            For Each sFName In sFNames
                Try
                    Dim sPath As String = sDir & sFName
                    Dim fiFile As New System.IO.FileInfo(sPath)
                    If fiFile.Exists Then
                        fiFile.Delete()
                        j = j + 1
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
        Try2RemoveTempFiles = j
    End Function
#End Region

    ''' <summary>
    ''' Fills sFileNames with the names of the files directly in sDir and returns how many were
    ''' found. An empty filter, "*" or "*.*" takes every file under its original name. Any other
    ''' filter is a case-insensitive substring test, and matching names are stored upper-cased,
    ''' which does not matter to Windows paths used later. A missing folder gives an empty array and
    ''' 0.
    ''' </summary>
    Public Function GetFileNames(ByRef sFileNames() As String, Optional ByVal sDir As String = "", Optional ByVal sNameFilter As String = "") As Integer
        On Error Resume Next

        If sDir = "" Then sDir = ApConfigBasic.GetTempFolder

        Dim sNames As New List(Of String)
        Dim sFName As String
        Dim i As Integer = 0

        Dim dirInfo As New System.IO.DirectoryInfo(sDir)
        If dirInfo.Exists Then
            Dim Files() As System.IO.FileInfo = dirInfo.GetFiles
            sNameFilter = UCase(Trim(sNameFilter))

            For Each fiFile As System.IO.FileInfo In Files
                sFName = fiFile.Name
                If Not sNameFilter = "" Then
                    If Not sNameFilter = "*.*" Then
                        If Not sNameFilter = "*" Then
                            sFName = sFName.ToUpper
                            If sFName.Contains(sNameFilter) Then
                                sNames.Add(sFName)
                                i = i + 1
                            End If
                            ' After a filtered test the code skips the unconditional add below, so
                            ' a non-matching file is never taken.
                            GoTo Next_File
                        End If
                    End If
                End If
                sNames.Add(sFName)
                i = i + 1
Next_File:
            Next
        End If
        sFileNames = sNames.ToArray
        GetFileNames = i
    End Function
#End Region

#Region "Workspace"

#Region "OpenTempWorkspace"

#Region "OpenTempWorkspace Function Interface"

    ''' <summary>
    ''' Opens the temporary folder, or sPath when given, as a raster workspace when the type is
    ''' "RASTER" in any case, and as a vector workspace for any other type. On Error Resume Next
    ''' means a failed open returns Nothing.
    ''' </summary>
    Public Function OpenTempWorkspace(Optional ByVal WorkspaceType As String = "VECTOR", Optional ByVal sPath As String = "") As IWorkspace
        On Error Resume Next

        If WorkspaceType = "" Then WorkspaceType = "VECTOR"
        If Trim(sPath) = "" Then sPath = ApConfigBasic.GetTempFolder

        If UCase(Trim(WorkspaceType)) = "RASTER" Then
            OpenTempWorkspace = OpenRasterWorkspace(sPath)
        Else
            OpenTempWorkspace = OpenVectorWorkSpace(sPath, 0)
        End If
    End Function
#End Region

#End Region

#End Region

#Region "Array"
    ''' <summary>
    ''' Shows a modal list dialog with the strings and returns the one the user picks, or an empty
    ''' string when the list is empty or the dialog is cancelled. The dialog is parented to the
    ''' application window when pApp is given, and to window handle 0 otherwise.
    ''' </summary>
    Public Function GetInputList(ByVal strArray() As String, Optional ByRef pApp As ESRI.ArcGIS.Framework.IApplication = Nothing) As String
        Dim sName As String = ""
        Dim hwnd As Integer
        If Not pApp Is Nothing Then
            hwnd = pApp.hWnd
        Else
            hwnd = 0
        End If

        ' UBound of an empty array is -1, which skips the dialog and returns an empty string.
        Dim u As Int16 = UBound(strArray)
        If u >= 0 Then
            Dim i As Int16
            Dim pDlg As IListDialog
            pDlg = New ListDialog
            For i = 0 To u
                pDlg.AddString(strArray(i))
            Next
            If pDlg.DoModal("The list:", 0, hwnd) Then
                ' Choice is a zero-based index into the list, matching the order in which the
                ' strings were added, so it indexes strArray directly.
                sName = strArray(pDlg.Choice)
            End If
        End If
        GetInputList = sName
    End Function

#End Region

#Region "Feature"
    ''' <summary>
    ''' Creates an empty feature class in pWorkspace whose schema follows pFeatureClass, or returns
    ''' the existing class of the target name with bExist set to True. Options come from dParams:
    ''' field renames, spatial reference, target name, feature dataset name, configuration keyword
    ''' and fields to leave out. Only the schema is created here; no features are copied. On error a
    ''' message with the last lNumber checkpoint is shown and Nothing is returned.
    ''' </summary>
    Public Function CopyFeatureClass(pFeatureClass As IFeatureClass, pWorkspace As IWorkspace, ByRef bExist As Boolean, dParams As dCollection) As IFeatureClass
        Dim sFDName As String = ""
        Dim pFieldsMapMap As TrnFields = Nothing
        Dim pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing
        Dim pClone As ESRI.ArcGIS.esriSystem.IClone
        Dim pFeatureClassTo As IFeatureClass
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pFields As IFields
        Dim pFieldsEdit As IFieldsEdit
        Dim pTrnField As TrnField
        Dim pField As IField
        Dim pFeatureDataset_From As IFeatureDataset
        Dim pFeatureDataset_To As IFeatureDataset
        Dim iFieldid As Integer
        Dim sFeatureClassNameTo As String = ""
        Dim sCNKeyWord As String = ""
        Dim l As Int16
        Dim pRemovedFields As ApFields = Nothing
        Dim pNewFields As IFields

        On Error GoTo Error_Handler
        ' lNumber is set to increasing checkpoint values throughout, so the error message shows
        ' how far the method got before failing.
        lNumber = 0
        If Not dParams Is Nothing Then
            pFieldsMapMap = dParams.GetValue("TRNFIELDS")
            pSpatialRef = dParams.GetValue("SPATIALREF")
            sFeatureClassNameTo = dParams.GetValueString("TONAME", "")
            sFDName = dParams.GetValueString("FDNAME", "")
            sCNKeyWord = dParams.GetValueString("CONFIGKEYWORD", "")
            pRemovedFields = dParams.GetValue("REMOVEDFIELDS")
        End If
        lNumber = 1

        ' Without a TONAME option the target takes the source's alias name.
        If sFeatureClassNameTo = "" Then sFeatureClassNameTo = pFeatureClass.AliasName


        lNumber = 5

        pFeatureWorkspace = pWorkspace
        pFeatureClassTo = OpenFeatureClass(pWorkspace, sFeatureClassNameTo)
        lNumber = 7

        pNewFields = Nothing
        If pFeatureClassTo Is Nothing Then
            bExist = False
            ' The field set is cloned so that renaming and deleting fields below never changes the
            ' source class's schema.
            pClone = pFeatureClass.Fields
            pFields = pClone.Clone

            If Not pFieldsMapMap Is Nothing Then
                For Each pTrnField In pFieldsMapMap
                    iFieldid = pFields.FindField(pTrnField.FromField)
                    If iFieldid >= 0 Then
                        pField = pFields.Field(iFieldid)
                        ' A field is renamed only when its mapping changes the name, and mappings
                        ' whose source field is absent are ignored.
                        If Not pTrnField.FromField = pTrnField.ToField Then
                            With CType(pField, IFieldEdit)
                                .AliasName = pTrnField.ToField
                                .Name = pTrnField.ToField
                            End With
                        End If
                    End If
                Next
            End If

            lNumber = 9
            pFeatureDataset_From = pFeatureClass.FeatureDataset
            If (Not pFeatureDataset_From Is Nothing) Then
                ' An explicit FDNAME wins. Otherwise a source inside a feature dataset, such as
                ' "Roads", makes the copy go into a dataset of the same name in the target.
                If sFDName = "" Then sFDName = pFeatureDataset_From.Name
            End If

            lNumber = 12
            pClone = pFields
            If Not pRemovedFields Is Nothing Then
                If pRemovedFields.Count > 0 Then
                    ' Removals act on a second clone, and each ApField's index is overwritten with
                    ' its position there, or a negative value when the field is absent.
                    pNewFields = pClone.Clone
                    pFieldsEdit = pNewFields
                    For Each pField0 As ApField In pRemovedFields.Values
                        pField0.index = pNewFields.FindField(pField0.Name)
                        If pField0.index >= 0 Then
                            pField = pNewFields.Field(pField0.index)
                            pFieldsEdit.DeleteField(pField)
                        End If
                    Next
                End If
            End If
            ' Without removals the renamed fields are cloned again, so pNewFields always holds a
            ' separate copy.
            If pNewFields Is Nothing Then pNewFields = pClone.Clone

            ' Feature datasets are used only for non-file-system workspaces; in a shapefile folder
            ' the class is always created directly in the workspace.
            If sFDName <> "" AndAlso pWorkspace.Type <> ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace Then
                Dim sFile As String = GetWorkspacePath(pWorkspace, Nothing, "")
                pFeatureDataset_To = GetDatasetByName(0, sFile, "", sFDName, ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureDataset, pWorkspace)
                lNumber = 13
                If pFeatureDataset_To Is Nothing Then
                    bExist = False
                    ' A new feature dataset takes the SPATIALREF option when given, otherwise the
                    ' source feature dataset's spatial reference.
                    If pSpatialRef Is Nothing Then
                        If Not pFeatureDataset_From Is Nothing Then
                            pSpatialRef = CType(pFeatureDataset_From, IGeoDataset).SpatialReference
                        End If
                    End If

                    lNumber = 15
                    pFeatureDataset_To = pFeatureWorkspace.CreateFeatureDataset(sFDName, pSpatialRef)
                End If

                If Not pFeatureDataset_To Is Nothing Then
                    bExist = False
                    pFeatureClassTo = pFeatureDataset_To.CreateFeatureClass(sFeatureClassNameTo,
                                                                         pNewFields, pFeatureClass.CLSID, pFeatureClass.EXTCLSID,
                                                                         pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName,
                                                                         sCNKeyWord)

                    lNumber = 20
                End If
            Else
                lNumber = 21
                bExist = False
                pFeatureClassTo = pFeatureWorkspace.CreateFeatureClass(sFeatureClassNameTo,
                                                                     pNewFields, pFeatureClass.CLSID, pFeatureClass.EXTCLSID,
                                                                     pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName,
                                                                     sCNKeyWord)
                lNumber = 22
            End If
        Else
            bExist = True
        End If
        CopyFeatureClass = pFeatureClassTo
        Exit Function
Error_Handler:

        ' The message box is shown on this path, and the function then ends with its unassigned
        ' return value, which is Nothing.
        If l = 0 Then
            MsgBox("CopyFeatureClass: " & Err.Number & ", " & Err.Description & ", lnumber=" & lNumber)
        End If

    End Function
#End Region

End Class
#End Region
End Namespace
