' Copies a feature class and its rows into a target workspace or feature dataset, with smaller
' geodatabase helpers alongside. CopyFeatureClassWithData resolves or creates the target dataset,
' may register it as versioned and open an edit session, resolves the name clash with an existing
' class, creates the target schema, then builds a source-to-target field map and copies each
' feature through it. The remaining functions trim qualified dataset names, find layers, copy
' domains, start or report workspace edits, delete datasets, register datasets as versioned, set
' up the raster analysis environment and reach the map's workspace.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing


Namespace ESRI.PRIREFEN.ApFramework
Partial Public Class ApUtilsGen

    ''' <summary>copies feature class with its data to the target dataset/workspace, returns number of records processed</summary>
    Public Function CopyFeatureClassWithData(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, _
            ByRef pSourceFeatureClass As IFeatureClass, _
            ByRef TargetDataSetName As String, _
            Optional ByRef TargetFeatureClassName As String = "", _
            Optional ByRef pTargetWorkSpace As IWorkspace = Nothing, _
            Optional ByRef UseExistingLayer As Short = 0, _
            Optional ByRef pExcludedFields As ApFields = Nothing) As Integer
        'primary purpose to copy S .GDB versioned fearture class/dataset to personal GDB
        '------------------------------------------------------------------------------------------------
        Dim FldName As String
        Dim r, iRow As Integer
        Dim pFClassDataset As IDataset
        Dim pFeatureDataset As IFeatureDataset
        Dim pTransFCDataset As IDataset
        Dim lTotalCount As Integer
        Dim pEditor As IEditor
        Dim MouseCursor As IMouseCursor = Nothing
        Dim pTargetFeatureClass As IFeatureClass = Nothing
        Dim pTargetFCDataset As IDataset
        Dim ans As Short
        Dim lRowCount As Integer
        Dim pSourceRowCursor As IFeatureCursor = Nothing
        Dim pTargetRowCursor As IFeatureCursor = Nothing
        Dim pTargetFeature As IFeature = Nothing
        Dim i As Short
        Dim pUID As New ESRI.ArcGIS.esriSystem.UID
        Dim pExtension As IExtension = Nothing
        Dim OperationActive As Boolean
        Dim pSourceFeature As IFeature
        Dim FieldTrns As TrnField = Nothing
        Dim FieldTrnsArr() As TrnField
        Dim pNewFields As IFields
        Dim pSourceFields As IFields
        Dim pSourceField As IField
        Dim lFieldTrns As Short
        Dim pFCWorkspace As IWorkspace
        Dim pStatusBar As IStatusBar
        Dim pProgressBar As IStepProgressor = Nothing
        Dim pSchemaTempWorkspace As IWorkspace
        Dim pGeometricNetworkCollection As INetworkCollection
        Dim IsNetwork As Boolean
        Dim pTempFeatureDataset As IFeatureDataset
        Dim pTempGeoDataset As IGeoDataset
        Dim pSRef As ISpatialReference
        Try
            '-------------------------------------------------------------------------------
            ' Prepare data environment: feature data set, feature class, table
            ' Handle DataSet topologies, Networks?
            '-------------------------------------------------------------------------------
            If Not pApp Is Nothing Then
                ' When an application is given, the copy runs only if ChkEditState approves;
                ' otherwise the jump to ExitFunc passes through Finally, which sets the result to
                ' zero.
                If Not ChkEditState(pApp) Then GoTo ExitFunc
            End If
            ' An empty target name defaults to the source alias. Because the parameter is ByRef,
            ' the caller's variable receives that name too.
            If TargetFeatureClassName = "" Then
                TargetFeatureClassName = pSourceFeatureClass.AliasName
            End If
            ' Without a target workspace the copy goes into the source class's own workspace, so a
            ' name clash with the source itself is possible and is handled by the existence check
            ' below.
            If pTargetWorkSpace Is Nothing Then
                pTransFCDataset = pSourceFeatureClass
                pTargetWorkSpace = pTransFCDataset.Workspace
            End If
            If TargetDataSetName = "" Then
                pFeatureDataset = Nothing
            Else
                ' An empty dataset name means a standalone target class. A named dataset that is
                ' not found is created with the source's spatial reference so copied shapes keep
                ' their coordinates.
                pFeatureDataset = GetDatasetByName(CType(0, System.Int64), "", "", TargetDataSetName, esriDatasetType.esriDTFeatureDataset, pTargetWorkSpace)
                If pFeatureDataset Is Nothing Then
                    pSRef = CType(pSourceFeatureClass, IGeoDataset).SpatialReference
                    pFeatureDataset = CreateDataset(TargetDataSetName, pTargetWorkSpace, pSRef)
                End If
            End If
            'register as versioned
            Dim IsNetworkDataSet As Boolean = False
            If Not pFeatureDataset Is Nothing Then
                Try2RegisterAsVersioned(pFeatureDataset)
                ' The feature dataset is cast to INetworkCollection so that any geometric network
                ' in it forces the edit-session branch below.
                pGeometricNetworkCollection = pFeatureDataset
                If Not pGeometricNetworkCollection Is Nothing Then
                    If pGeometricNetworkCollection.GeometricNetworkCount > 0 Then IsNetworkDataSet = True
                End If
            End If
            ' Edit if versioned
            If Not pApp Is Nothing Then ' if pApp.nothing editstate not changable
                ' An edit session is opened only for remote database workspaces or datasets
                ' holding a geometric network. OperationActive = False marks that this method
                ' started the session and must close it later; True means an existing session is
                ' left to its owner.
                If pTargetWorkSpace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Or IsNetworkDataSet Then
                    pUID.Value = "esriEditor.Editor"
                    pEditor = DirectCast(pApp.FindExtensionByCLSID(pUID), IEditor)
                    If pEditor.EditState = esriEditState.esriStateNotEditing Then
                        pTargetFCDataset = pFeatureDataset
                        Try2RegisterAsVersioned(pTargetFCDataset)
                        pEditor.StartEditing(pTargetWorkSpace)
                        pEditor.StartOperation()
                        OperationActive = False
                    Else
                        OperationActive = True
                    End If
                End If
            End If
            ' Check existing layer
            If pApp Is Nothing Then
                pTargetFCDataset = GetDatasetByName(CType(0, System.Int64), "", TargetDataSetName, TargetFeatureClassName, esriDatasetType.esriDTFeatureClass, pTargetWorkSpace)
            Else
                pTargetFCDataset = GetDatasetByName(pApp.hWnd, "", TargetDataSetName, TargetFeatureClassName, esriDatasetType.esriDTFeatureClass, pTargetWorkSpace)
            End If
            ' UseExistingLayer 0 asks the user: Yes deletes the existing class so a fresh one is
            ' created below, No or Cancel returns 0. A value of 1 appends to the existing class,
            ' and 2 empties it first.
            If Not pTargetFCDataset Is Nothing Then
                If UseExistingLayer = 0 Then
                    ans = MsgBox(TargetFeatureClassName & " already exist." & vbCrLf & _
                            "Would you like to remove the layer ? ", MsgBoxStyle.YesNoCancel)
                    If ans = MsgBoxResult.No Or ans = MsgBoxResult.Cancel Then
                        If ans = MsgBoxResult.No Then MsgBox("Can't overwrite the layer. Operation Cancelled.")
                        GoTo ExitFunc
                    Else
                        If pTargetFCDataset.CanDelete Then
                            pTargetFCDataset.Delete()
                        Else
                            MsgBox("Cannot delete the dataset: " & TargetFeatureClassName)
                            GoTo ExitFunc
                        End If
                    End If
                Else
                    If UseExistingLayer = 1 Then
                        pTargetFeatureClass = pTargetFCDataset
                    ElseIf UseExistingLayer = 2 Then
                        ' DeleteSearchedRows with no filter removes every row while keeping the
                        ' schema, so the class is reused empty.
                        CType(pTargetFCDataset, ITable).DeleteSearchedRows(Nothing)
                        pTargetFeatureClass = pTargetFCDataset
                    End If
                End If
            End If

            If Not pApp Is Nothing Then
                pStatusBar = pApp.StatusBar
                pProgressBar = pStatusBar.ProgressBar
                pProgressBar.Show()
                'statusbar show
            End If
            ' The full row count drives the progress range. With zero rows the bar is hidden, and
            ' the copy loop below simply finds no feature.
            lTotalCount = CType(pSourceFeatureClass, ITable).RowCount(Nothing)
            If Not pApp Is Nothing Then ' ** progress manipulations fro pApp null, invisible
                If lTotalCount > 0 Then
                    pProgressBar.MaxRange = lTotalCount
                    pProgressBar.MinRange = 0
                    pProgressBar.Message = "Copy features."
                    pProgressBar.StepValue = 1
                    pProgressBar.Position = 0
                Else
                    MsgBox(pSourceFeatureClass.AliasName & " has no records to copy.")
                    pProgressBar.Hide()
                End If
                System.Windows.Forms.Application.DoEvents()
                pProgressBar.Message = "Copy " & pSourceFeatureClass.AliasName
            End If
            ' Create target master FC: feature class or dataset NETWORK or TOPOLOGY or single feature class
            ' The main problem is tables and related tables
            ' Create pTargetFeatureClass

            'check for instance: geometric network needs to be switched to the ApWorkspace
            'also dataset has to be defined in a proper workspace
            'check if network exists in the S workspace?

            If pTargetFeatureClass Is Nothing Then
                If Not pFeatureDataset Is Nothing Then
                    ' Only the dataset variant receives pExcludedFields. Fields it drops are
                    ' missing from the target and end up with a field index of -1 in the map built
                    ' below.
                    pTargetFeatureClass = CopyFeatureClass2Dataset(pFeatureDataset, pSourceFeatureClass, TargetFeatureClassName, pExcludedFields)
                Else
                    pTargetFeatureClass = CopyFeatureClass2Workspace(pTargetWorkSpace, pSourceFeatureClass, TargetFeatureClassName)
                End If
            End If

            pSourceRowCursor = pSourceFeatureClass.Search(Nothing, False)
            ' The target cursor is opened only to read the target's field list; no rows are read
            ' through it.
            pTargetRowCursor = pTargetFeatureClass.Search(Nothing, False)
            pSourceFields = pSourceRowCursor.Fields
            pNewFields = pTargetRowCursor.Fields

            MouseCursor = New MouseCursorClass
            System.Windows.Forms.Application.DoEvents()
            MouseCursor.SetCursor(2)

            '-----------------------------------------------------------------
            ' Create Field TRANSLATION structure, excluding NON updatable fields
            '-----------------------------------------------------------------
            lFieldTrns = 0
            ' Geometry, OID, SHAPE_LENGTH and SHAPE_AREA (compared case-insensitively) are skipped
            ' because they cannot be written. Shape is copied separately after the attribute loop.
            For iRow = 0 To pSourceFields.FieldCount - 1
                pSourceField = pSourceFields.Field(iRow)
                If Not pSourceField.Type = esriFieldType.esriFieldTypeGeometry And Not pSourceField.Type = esriFieldType.esriFieldTypeOID And _
                            UCase(pSourceField.Name) <> "SHAPE_LENGTH" And UCase(pSourceField.Name) <> "SHAPE_AREA" Then
                    FieldTrns = New TrnField
                    FieldTrns.FromField = pSourceField.Name
                    FieldTrns.lFromField = iRow
                    FieldTrns.ToField = pSourceField.Name
                    ' FindField returns -1 when the target has no field of that name. Such entries
                    ' stay in the map but are skipped during the copy.
                    FieldTrns.lToField = pNewFields.FindField(pSourceField.Name)
                    ' The array grows by one slot per kept field. If no field qualifies it stays
                    ' unallocated, but lFieldTrns stays 0 so the inner copy loop never indexes it.
                    ReDim Preserve FieldTrnsArr(lFieldTrns)
                    FieldTrnsArr(lFieldTrns) = FieldTrns
                    lFieldTrns = lFieldTrns + 1
                End If
            Next

            ' The first feature is read before the loop, and each iteration reads the next one at
            ' its end, so the loop ends when NextFeature returns Nothing.
            pSourceFeature = pSourceRowCursor.NextFeature

            If Not pApp Is Nothing Then
                pProgressBar.Message = pSourceFields.FieldCount & " fields copied."
            End If
            iRow = 0
            System.Windows.Forms.Application.DoEvents()
            MouseCursor.SetCursor(2)
            'step 2: Copy ALL features-----------------------------
            While Not pSourceFeature Is Nothing
                ' iRow is counted after Store, so the returned number includes only rows actually
                ' written; a feature that fails is logged and its unfilled target removed.
                Try '------------------------
                    pTargetFeature = Nothing
                    ' CreateFeature adds a row to the target class, which is why a failure later
                    ' in this block deletes the partly filled feature.
                    pTargetFeature = pTargetFeatureClass.CreateFeature
                    For i = 0 To lFieldTrns - 1
                        FieldTrns = FieldTrnsArr(i)
                        If FieldTrns.lToField >= 0 Then
                            pSourceField = pSourceFields.Field(FieldTrns.lFromField)
                            If pSourceField.Type = esriFieldType.esriFieldTypeString Then
                                ' String source values are concatenated with an empty string,
                                ' which coerces them to a String before they are assigned.
                                pTargetFeature.Value(FieldTrns.lToField) = "" & pSourceFeature.Value(FieldTrns.lFromField)
                            Else
                                pTargetFeature.Value(FieldTrns.lToField) = pSourceFeature.Value(FieldTrns.lFromField)
                            End If
                        End If
                    Next
                    ' Shape is assigned after the attributes and before Store, so each stored
                    ' feature carries both at once.
                    pTargetFeature.Shape = pSourceFeature.Shape
                    pTargetFeature.Store()
                    pTargetFeature = Nothing
                    iRow = iRow + 1
                    ' update progress
                    If Not pApp Is Nothing Then
                        pProgressBar.Step()
                        pProgressBar.Message = "Copy " & iRow & " features"
                    End If
                Catch ex As Exception
                    write2Log("CopyFeatureClassWithData, " & ex.Message, False)
                    If Not pTargetFeature Is Nothing Then
                        Try
                            ' A failed delete is ignored so that one bad feature cannot stop the
                            ' remaining copy.
                            pTargetFeature.Delete()
                        Catch
                        End Try
                        pTargetFeature = Nothing
                    End If
                End Try
                ' DoEvents after each feature keeps the application's window and the progress bar
                ' responsive during long copies.
                System.Windows.Forms.Application.DoEvents()
                pSourceFeature = pSourceRowCursor.NextFeature
            End While
            'The operation below will try minimize number of edit sessions(them can result into switching versions)
            '--------------------------
            lRowCount = iRow
            If Not pEditor Is Nothing Then
                If Not OperationActive Then
                    If pEditor.EditState = esriEditState.esriStateEditing Then
                        pEditor.StopOperation("Copy completed. ")
                        pEditor.StopEditing(True)
                    End If
                End If
            End If
            ' The jump still runs Finally. By then the session is no longer editing, so the
            ' error-time stop in Finally does nothing on the success path.
            GoTo ExitFunc
        Catch ex As Exception
            ' Any error ends the copy. Finally then saves the features already stored and returns
            ' how many were written before the failure.
            GoTo ExitFunc
        Finally
            ' The result is recomputed here so every exit path, early or failing, returns the
            ' count of stored features, for example 0 when the edit-state check fails.
            lRowCount = iRow
            If Not pEditor Is Nothing Then
                If Not OperationActive Then
                    If pEditor.EditState = esriEditState.esriStateEditing Then
                        ' StopEditing(True) saves edits even on error, so features stored before
                        ' the failure remain in the target.
                        pEditor.StopOperation("Copy stopped due to error. " & Err.Number & ", " & Err.Description)
                        pEditor.StopEditing(True)
                    End If
                End If
            End If
            If Not pProgressBar Is Nothing Then pProgressBar.Hide()
            If Not MouseCursor Is Nothing Then MouseCursor.SetCursor(0)
            If Not pSourceRowCursor Is Nothing Then
                ' The cursors are released explicitly instead of waiting for garbage collection to
                ' free the COM objects.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSourceRowCursor)
                pSourceRowCursor = Nothing
            End If
            If Not pTargetRowCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTargetRowCursor)
                pTargetRowCursor = Nothing
            End If
        End Try
ExitFunc:
        CopyFeatureClassWithData = lRowCount
    End Function

    ''' <summary>
    ''' Returns the text after the last dot. For example, "SDE.OWNER.ROADS" has its last dot at
    ''' position 10, so the last 15 - 10 = 5 characters give "ROADS"; a name with no dot is returned
    ''' unchanged.
    ''' </summary>
    Public Function GetLayerBaseName(ByVal sName As String) As String
        Dim i As String
        i = InStrRev(sName, ".")
        If i > 0 Then sName = Right(sName, Len(sName) - i)
        GetLayerBaseName = sName
    End Function

    ''' <summary>returns dataset name with no qualifiers (workspace-less), if still has '.' - its not a dataset :), doesn't check for existence</summary>
    Public Function GetDatasetBaseName(ByRef DatasetName As String, _
                            Optional ByVal Qualifier As String = ".", _
                            Optional ByRef OwnerName As String = "") As String
        'returns dataset name with no qualifiers (workspace-less), if still has '.' - its not a dataset :), doesn't check for existence
        Dim i As Short
        ' The result defaults to the input, so an empty name returns "" and leaves OwnerName
        ' untouched.
        Dim dsBasename As String = DatasetName
        Try
            If DatasetName <> "" Then
                ' InStrRev gives 0 when the qualifier is absent. Then Right takes the whole name
                ' and OwnerName becomes "". For "OWNER.ROADS", i = 6, the base is the last 5
                ' characters "ROADS" and the owner is "OWNER".
                i = InStrRev(DatasetName, Qualifier)
                If i >= 0 Then
                    dsBasename = Right(DatasetName, Len(DatasetName) - i)
                    If i = 0 Then
                        OwnerName = Left(DatasetName, i)
                    Else
                        OwnerName = Left(DatasetName, i - 1)
                    End If
                Else
                    dsBasename = DatasetName
                End If
            End If
        Catch ex As Exception
        End Try
        GetDatasetBaseName = dsBasename
    End Function

    ''' <summary>
    ''' Two names match when they are equal ignoring case, or when their last segments match and
    ''' either owner part is empty or both owners are equal. For example, "owner.Roads" and "ROADS"
    ''' match, but "A.ROADS" and "B.ROADS" do not.
    ''' </summary>
    Public Function HasSameBaseName(ByVal sName As String, ByVal sNameToCompare As String) As Boolean
        On Error Resume Next
        'compare to qualified name
        sName = UCase(sName)
        sNameToCompare = UCase(sNameToCompare)
        Dim sOwnerName As String = ""
        Dim sNameToCompareOwnerName As String = ""
        If sName = sNameToCompare Then
            HasSameBaseName = True
            Exit Function
        End If
        ' OwnerName is passed ByRef, so each call fills the owner prefix used in the comparison
        ' below.
        sName = GetDatasetBaseName(sName, ".", sOwnerName)
        sNameToCompare = GetDatasetBaseName(sNameToCompare, ".", sNameToCompareOwnerName)
        If sName = sNameToCompare Then
            If sOwnerName = "" Or sNameToCompareOwnerName = "" Then
                HasSameBaseName = True
            ElseIf sOwnerName = sNameToCompareOwnerName Then
                HasSameBaseName = True
            Else
                HasSameBaseName = False
            End If
        Else
            HasSameBaseName = False
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Scans only the map's top-level layers in order and returns the first feature layer whose
    ''' class alias matches, ignoring case. Without a match the result stays Nothing.
    ''' </summary>
    Public Function GetpLayerByFeatureClassName(ByVal pMap As IMap, ByVal sName As String, Optional ByVal bMainNameOnly As Boolean = False) As IFeatureLayer
        Dim pLayer As ILayer
        Dim iCount, i As Short
        Dim pFeatureLayer As IFeatureLayer = Nothing
        Dim pFeatureClass As IFeatureClass
        Dim sFCName As String
        Try
            iCount = pMap.LayerCount
            sName = UCase(sName)
            For i = 0 To iCount - 1
                pLayer = pMap.Layer(i)
                If TypeOf pLayer Is IFeatureLayer Then
                    pFeatureLayer = pLayer
                    pFeatureClass = pFeatureLayer.FeatureClass
                    If Not pFeatureClass Is Nothing Then
                        sFCName = UCase(pFeatureClass.AliasName)
                        ' bMainNameOnly trims only the layer's alias to its last dot segment;
                        ' sName is compared as given, so it should already be a base name.
                        If bMainNameOnly Then sFCName = GetLayerBaseName(sFCName)
                        If sFCName = sName Then
                            GetpLayerByFeatureClassName = pFeatureLayer
                            Exit For
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            GetpLayerByFeatureClassName = Nothing
        End Try

        Exit Function
    End Function


    ''' <summary>
    ''' Clones each source domain and adds it only when the target has no domain of that name.
    ''' Existing names are never overwritten.
    ''' </summary>
    Public Function CopyDomains(ByVal pFromWorkSpace As IWorkspace, ByVal pToWorkSpace As IWorkspace) As Short
        On Error Resume Next
        Dim pWorkspaceDomains, pFromWorkspaceDomains As IWorkspaceDomains
        Dim pEnumDomain As IEnumDomain
        Dim pDomain As IDomain
        Dim pClone As IClone
        Dim i As Short
        pWorkspaceDomains = pToWorkSpace
        pFromWorkspaceDomains = pFromWorkSpace
        pEnumDomain = pFromWorkspaceDomains.Domains
        If Not pEnumDomain Is Nothing Then
            pDomain = pEnumDomain.Next
            i = 0
            Do While Not pDomain Is Nothing
                pClone = pDomain
                ' The clone is added instead of the source domain object, so the target gets its
                ' own copy.
                pDomain = pClone.Clone
                If pWorkspaceDomains.DomainByName(pDomain.Name) Is Nothing Then
                    pWorkspaceDomains.AddDomain(pDomain)
                    If Err.Number <> 0 Then write2Log("CopyDomains, " & Err.Description, False) : Err.Clear()
                    ' The counter increases even when AddDomain logged an error, so the result
                    ' counts attempted additions. It stays 0 when the source has no domain
                    ' enumeration.
                    i = i + 1
                End If
                pDomain = pEnumDomain.Next
            Loop
            CopyDomains = i
        End If
    End Function

    ''' <summary>
    ''' Returns True when the workspace is not a remote database, or when it is already being
    ''' edited. Otherwise it starts an edit session without undo/redo and returns False, so the
    ''' caller knows that session was opened here.
    ''' </summary>
    Public Function GetWorkspaceEditStatus(ByVal pWorkSpaceEdit As IWorkspaceEdit) As Boolean
        'check if workspace is versioned and being edited
        Dim pWorkspace As IWorkspace
        '=========================================================
        pWorkspace = pWorkSpaceEdit
        On Error Resume Next

        If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then

            pWorkSpaceEdit = pWorkspace
            If pWorkSpaceEdit.IsBeingEdited Then
                GetWorkspaceEditStatus = True
            Else
                GetWorkspaceEditStatus = False
                pWorkSpaceEdit.StartEditing(False)

            End If
        Else
            GetWorkspaceEditStatus = True
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Returns the name of the feature dataset that contains a feature class. Standalone classes
    ''' and datasets that are not feature classes give "".
    ''' </summary>
    Public Function GetFeatureDatasetName(ByVal pDataset As IDataset) As String
        Dim sFActCurrent As String = ""
        Dim pFD As IFeatureDataset

        If TypeOf pDataset Is IFeatureClass Then
            pFD = CType(pDataset, IFeatureClass).FeatureDataset
            If Not pFD Is Nothing Then
                sFActCurrent = pFD.Name
            End If
        End If
        GetFeatureDatasetName = sFActCurrent
    End Function

    ''' <summary>
    ''' Returns True only when the dataset exists, reports CanDelete and is deleted without error.
    ''' Nothing, an undeletable dataset or a failed delete gives False.
    ''' </summary>
    Public Function DeleteDataset(ByVal pDataset As IDataset) As Boolean
        On Error GoTo ErrHandler
        DeleteDataset = True
        If Not pDataset Is Nothing Then
            If pDataset.CanDelete Then
                pDataset.Delete()
            Else
                DeleteDataset = False
            End If
        Else
            DeleteDataset = False
        End If

        Exit Function
ErrHandler:
        DeleteDataset = False

    End Function

    Private Function GetSchemaFeatureClass(ByVal SubTypeName As String, ByVal pSchemaWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace) As IFeatureClass
        Dim sTable As String
        Dim sOwner As String
        Dim sSubTypeFeatureClass() As String = Nothing
        Dim iSubParts As Integer
        Dim pFeatureClass As IFeatureClass = Nothing

        Try
            If SubTypeName <> "" Then
                If Not pSchemaWorkspace Is Nothing Then
                    ' The name is split on "/" first and on "\" only if that does not yield
                    ' exactly two parts. For example, "Water/Mains" passes "Water" in the
                    ' dataset-name position and "Mains" as the class name.
                    iSubParts = StringParser(SubTypeName, "/", sSubTypeFeatureClass)
                    If iSubParts <> 2 Then iSubParts = StringParser(SubTypeName, "\", sSubTypeFeatureClass)
                    If iSubParts = 2 Then
                        sTable = sSubTypeFeatureClass(0)
                        sOwner = sSubTypeFeatureClass(1)
                        pFeatureClass = GetDatasetByName(CType(0, System.Int64), "", sTable, sOwner, esriDatasetType.esriDTFeatureClass, pSchemaWorkspace)
                    Else
                        ' A name without a two-part split is looked up as a feature class directly
                        ' in the workspace, with no dataset name.
                        pFeatureClass = GetDatasetByName(CType(0, System.Int64), "", "", SubTypeName, esriDatasetType.esriDTFeatureClass, pSchemaWorkspace)
                    End If
                End If
            End If
        Catch ex As Exception
            write2Log("GetSchemaFeatureClass,-6988 " & ex.Message, False)
            pFeatureClass = Nothing
        End Try
        Return pFeatureClass

    End Function

    Public Function SetAnalysisEnvironment(ByVal pGeoGrid As IGeoDataset, _
            Optional ByVal pExt As IEnvelope = Nothing) As IRasterAnalysisEnvironment
        'sets raster analysis environment and returns it
        Dim pRExtGrid As IGeoDataset = Nothing
        Dim pRasterProp As IRasterProps
        Dim CellSize As Double
        Dim pDS2 As IDataset
        Dim TempDir1 As String
        Dim pWorkSpace2 As IWorkspace
        Dim sSQL As String
        Dim CellSizeObject As System.Object
        Dim pEnv As Object
        Dim pGenv As Object
        Dim nCellSize As Double
        Dim dblSpacing As Double
        Dim dblSpacing2 As Double
        Dim pRasterAnalysisEnviron As IRasterAnalysisEnvironment = Nothing

        Try
            ' Anything that is not a raster returns Nothing without touching the default
            ' environment.
            If Not TypeOf pGeoGrid Is IRaster Then GoTo ExitFunc
            pRasterAnalysisEnviron = New ESRI.ArcGIS.GeoAnalyst.RasterAnalysisClass
            pRasterProp = pGeoGrid
            dblSpacing = pRasterProp.MeanCellSize.X
            dblSpacing2 = pRasterProp.MeanCellSize.Y
            ' The larger of the two mean cell dimensions is used. For example, 10 by 12.5 gives a
            ' cell size of 12.5; a result of 0 leaves the cell size unset.
            dblSpacing = IIf(dblSpacing > dblSpacing2, dblSpacing, dblSpacing2)
            If dblSpacing <> 0 Then pRasterAnalysisEnviron.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, _
                    dblSpacing)


            TempDir1 = GetTempFolder() ' get application temporary directory"
            ' A trailing backslash is ensured before the folder is opened as a raster workspace,
            ' which then receives the analysis output.
            TempDir1 = IIf(Right(TempDir1, 1) = "\", TempDir1, TempDir1 & "\")
            pWorkSpace2 = OpenRasterWorkspace(TempDir1)
            If Not pWorkSpace2 Is Nothing Then pRasterAnalysisEnviron.OutWorkspace = pWorkSpace2

            If ApConfigBasic.ProgDebugLevel <> 0 Then
                sSQL = "TempDir=" & TempDir1
                If Not pWorkSpace2 Is Nothing Then sSQL = sSQL & vbCrLf & GetWorkspacePath(pWorkSpace2, Nothing, "")
            End If
            ' An explicit envelope takes precedence; otherwise the raster's own extent is used,
            ' snapped against the same raster.
            If Not pExt Is Nothing Then
                pRasterAnalysisEnviron.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pExt, pGeoGrid)
            ElseIf Not pRasterProp.Extent Is Nothing Then
                pRasterAnalysisEnviron.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pRasterProp.Extent, pGeoGrid)
            End If

            If Not pRasterProp.SpatialReference Is Nothing Then
                pRasterAnalysisEnviron.OutSpatialReference = pRasterProp.SpatialReference
            End If


            ' The configured environment becomes the default for raster analysis operations that
            ' follow, as well as being returned. Any failure returns Nothing.
            pRasterAnalysisEnviron.SetAsNewDefaultEnvironment()

        Catch ex As Exception
            pRasterAnalysisEnviron = Nothing
        End Try
ExitFunc:
        SetAnalysisEnvironment = pRasterAnalysisEnviron
    End Function
    'register as versioned if not registered.
    Public Function Try2RegisterAsVersioned(ByVal TargetDataset As IDataset, Optional ByVal AsVersioned As Boolean = True) As Boolean
        Dim pGeoDataset As IDataset
        Dim pWorkspace As IWorkspace
        Dim pFeatureDataset As IFeatureDataset = Nothing
        Dim pVersionedObject As IVersionedObject2
        ' The result stays True when nothing needs doing. Only an exception during registration
        ' makes it False.
        Try2RegisterAsVersioned = True
        Try
            If TargetDataset Is Nothing Then Exit Function
            pWorkspace = TargetDataset.Workspace
            If Not pWorkspace Is Nothing Then
                If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                    ' Registration always targets a feature dataset: for a feature class its
                    ' parent dataset is registered, and a standalone class or a workspace other
                    ' than a remote database is left as is.
                    If TargetDataset.Type = esriDatasetType.esriDTFeatureDataset Then
                        pFeatureDataset = CType(TargetDataset, IFeatureDataset)
                    ElseIf TargetDataset.Type = esriDatasetType.esriDTFeatureClass Then
                        pFeatureDataset = CType(TargetDataset, IFeatureClass).FeatureDataset
                    End If
                    If Not pFeatureDataset Is Nothing Then
                        pVersionedObject = pFeatureDataset
                        If Not pVersionedObject.IsRegisteredAsVersioned Then
                            pVersionedObject.RegisterAsVersioned(AsVersioned)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Try2RegisterAsVersioned = False
        End Try
    End Function

    ''' <summary>
    ''' Forms may be any enumerable of forms. Names are compared trimmed and case-insensitively, and
    ''' a missing collection returns False.
    ''' </summary>
    Public Function IsFormLoadedByName(ByVal FormName As String, Optional ByVal Forms As Object = Nothing) As Boolean
        Dim frm As System.Windows.Forms.Form
        IsFormLoadedByName = False
        If Forms Is Nothing Then Exit Function
        For Each frm In Forms
            If UCase(Trim(frm.Name)) = UCase(Trim(FormName)) Then
                IsFormLoadedByName = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' A shape counts as usable only when it exists and is not empty. Any exception while checking
    ''' also gives False.
    ''' </summary>
    Public Function GeometryOK(ByVal pGeoShape As ESRI.ArcGIS.Geometry.IGeometry) As Boolean
'geometry is not empty
        Try
            GeometryOK = False
            If pGeoShape Is Nothing Then Exit Function
            If pGeoShape.IsEmpty Then Exit Function
            GeometryOK = True
            Exit Function
        Catch ex As Exception
            GeometryOK = False
        End Try
        Exit Function
    End Function

    ''' <summary>
    ''' Takes the focus map of the application's ArcMap document and delegates to
    ''' GetWorkSpaceViaMap. A missing application or map, or any error, returns Nothing.
    ''' </summary>
    Public Function GetWorkspaceViaApp(ByRef pApp As IApplication, _
                Optional ByVal ServerName As String = "", _
                Optional ByVal UserName As String = "") As IWorkspace
        Dim pMap As IMap

        GetWorkspaceViaApp = Nothing
        Try
            If Not pApp Is Nothing Then
                pMap = CType(pApp.Document, IMxDocument).FocusMap
                If Not pMap Is Nothing Then
                    GetWorkspaceViaApp = GetWorkSpaceViaMap(pMap, ServerName, UserName)
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
End Class
End Namespace
