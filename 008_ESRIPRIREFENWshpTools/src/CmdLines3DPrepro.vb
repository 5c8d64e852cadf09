' Adds an ArcMap command that builds 3D (Z-aware) copies of 2D lines by sampling elevation
' rasters. OnClick checks the framework, configuration and saved document, then FindLayersR
' resolves the Line2D, CUPolygon and Line3D layers into an ApLayers collection. PreprocessZLineWk
' walks the selected or all 2D lines, finds the polygon under each line's midpoint, and opens that
' polygon's DEM from a folder named after its NAME value. CreateZCurve4 turns each line into a
' Z-aware polyline, which is written as a new Line3D feature. Problems found along the way are
' gathered into one message shown when the run ends.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools.Sessions
Imports ESRI.PRIREFEN.WshpTools.ApConfigWSHP
Imports System.Runtime.InteropServices
Imports System.Diagnostics

Imports Microsoft.VisualBasic
Imports System.IO
Imports System.IO.File
Imports System
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApUniqueIDMgr


<ComClass(CmdLines3DPrepro.ClassId, CmdLines3DPrepro.InterfaceId, CmdLines3DPrepro.EventsId), ProgId("ESRI.PRIREFEN.WshpTools.CmdLines3DPrepro")> _
Public Class CmdLines3DPrepro
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These three constants feed the ComClass attribute and form the command's COM identity;
    ''' changing them gives ArcMap a different command, so existing registrations and toolbar
    ''' placements stop resolving to it.
    ''' </summary>
    Public Const ClassId As String = "2b850b1c-21ee-4ca2-b869-0de540b56297"
    Public Const InterfaceId As String = "a6694a9e-53e3-4969-9737-a2dfbd11f68c"
    Public Const EventsId As String = "61c77c60-fad4-4a87-86b7-197f7d169870"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, so the command gets listed in ArcMap's command
    ''' category; UnregisterFunction undoes this.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string are escapes that yield literal braces, so the
        ' key ends in the class GUID wrapped in {} as HKEY_CLASSES_ROOT\CLSID expects.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Set in OnCreate from the hook and later passed to the framework and document-saved checks in
    ''' OnClick.
    ''' </summary>
    Private m_application As IApplication

    ''' <summary>
    ''' Fills the BaseCommand fields that ArcMap reads for the category, caption, status message and
    ''' tooltip; the name is taken from the runtime type so it follows any class rename.
    ''' </summary>
    Public Sub New()
        Try
            m_category = "ESRI.PRIREFEN.WSHPTools" 'localizable text
            m_caption = "Lines 3D Prepro"
            m_message = Me.m_caption
            m_toolTip = Me.m_caption
            m_name = Me.GetType.Name

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ArcMap passes the hosting application as the hook; the command stays enabled only when that
    ''' host is ArcMap (IMxApplication), so other hosts show it greyed out.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                ' m_enabled is left unset when hook is Nothing, so the BaseCommand default then
                ' applies.
                m_enabled = True
            Else
                m_enabled = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Runs the whole tool: environment checks first, then layer lookup, then processing, and
    ''' finally one message box with either the gathered problems or a success note.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim strMsg As String
        Dim cApLayers As ApLayers
        Dim strmsg1 As String = ""
        Try
            ' Each guard below exits quietly when it fails, so nothing after it runs without the
            ' framework, a loaded configuration and a saved document.
            If ApFrameworkLoaded(m_application, False, Me.GetType.ToString) = False Then
                Exit Sub
            End If
            If XMLLoaded("ArcHydroTools.xml") = False Then
                Call initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            End If
            ' The document has to be saved before processing, and the tool stops when
            ' IsDocumentSaved returns False.
            If apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) = False Then Exit Sub
            ' Bit 2 of the debug level turns on this log line; for example a level of 3 gives 3
            ' And 2 = 2 and logs, while a level of 1 gives 0 and skips it.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
            End If

            ' FindLayersR returns 0 when all layers resolved, 1 when a layer was not found, and
            ' any other value (2 from its own Catch) for an error whose text is in strmsg1.
            Select Case FindLayersR(cApLayers, strmsg1)
                Case 0

                ' No message is shown here for a missing layer; only the error case below displays
                ' strmsg1.
                Case 1 'layer not found
                    Exit Sub
                Case Else 'function error
                    ApConfigG.ShowMessage(strmsg1, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                    Exit Sub
            End Select

            ' The function's return code is ignored; success is judged only by whether strMsg came
            ' back empty. VB compares a Nothing string as equal to "", so an untouched strMsg also
            ' counts as success.
            PreprocessZLineWk(apProgMgr, cApLayers, m_caption, strMsg)

            If strMsg <> "" Then
                pApProgMgr.pUtils.ShowMsgBox(strMsg, m_caption, Nothing, 1)
            Else
                MsgBox(m_caption & " successfully completed.", , m_caption)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, , m_caption)

        End Try

    End Sub

    ''' <summary>
    ''' Declares the layers and fields the tool needs and hands them to FindApLayers, which matches
    ''' them to map layers and returns the status code that OnClick switches on. The tag names used
    ''' here are the keys PreprocessZLineWk later passes to GetApLayerByTagName and
    ''' GetApFieldByTagName, so a rename must be made in both places.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        FindLayersR = 0
        Dim pApLayer As ApLayer
        Dim pApField As ApField
        Dim iUseCustForm As Integer = 0
        Try
            With apProgMgr
                If cApLayers Is Nothing Then
                    cApLayers = New ApLayers
                End If

                ' Line2D and CUPolygon are the inputs; their HYDROID and NAME fields are declared
                ' with E_Yes under ApFieldMustExist.
                pApLayer = cApLayers.Create("Line2D", True)
                With pApLayer.Fields
                    pApField = .Create("HYDROID", ApField.ApFieldMustExist.E_Yes)
                    .Add(pApField, pApField.TagName)
                End With
                cApLayers.Add(pApLayer, pApLayer.TagName)

                pApLayer = cApLayers.Create("CUPolygon", True)
                With pApLayer.Fields
                    pApField = .Create("NAME", ApField.ApFieldMustExist.E_Yes)
                    .Add(pApField, pApField.TagName)
                End With
                cApLayers.Add(pApLayer, pApLayer.TagName)

                ' Line3D is the output layer and is declared differently from the inputs: False as
                ' the second argument, the create-and-clear creation option, and a LINE2DID field
                ' set to E_CheckOrCreate.
                pApLayer = cApLayers.Create("Line3D", False, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanCreateAndClear)
                With pApLayer.Fields
                    pApField = .Create("LINE2DID", ApField.ApFieldMustExist.E_CheckOrCreate)
                    .Add(pApField, pApField.TagName)
                End With
                cApLayers.Add(pApLayer, pApLayer.TagName)


                Dim sTitle As String = m_caption 'Title
                Dim sConfigNodeName As String = GetConfigNodeName("ArcHydroTools.xml") 'ConfigNodeName
                ' The help file path is the configured DLL folder plus the help file name, joined
                ' with a backslash.
                Dim sHelpFile As String = pApProgMgr.GetProgramParam(sConfigNodeName, K_DllPath, "") & "\" & ApConfigWSHP.helpFileName 'HelpFile
                Dim sVersion As String = m_caption 'Version
                Dim iVerify As Integer = 1  'Verify
                Dim nCols As Integer = 1  'Cols
                Dim iGap As Integer = 5  'Gap
                Dim iMinInputWidth As Integer = 100  'MinInputWidth
                Dim iMinLabelWidth As Integer = 60  'MinLabelWidth
                Dim dChar2Width As Double = 0.8 'Char2Width
                Dim iUseDescName As Integer = 1
                Dim m_ApForm As ApForm = Nothing 'ApReviewForm2

                ' iUseCustForm is 0 here, so FindApLayers receives no form.
                If iUseCustForm = 0 Then
                    m_ApForm = Nothing
                Else
                    m_ApForm = New ApUserForm
                    If iUseCustForm = 1 Then
                        iUseDescName = 1
                    Else
                        iUseDescName = 0
                    End If
                End If

                ' The remaining arguments set the title, help, verification and layout values of
                ' the layer-selection dialog that FindApLayers may show; its return value becomes
                ' FindLayersR's result.
                FindLayersR = FindApLayers(cApLayers, sConfigNodeName, sMsg, sTitle, sHelpFile, sVersion, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, m_ApForm, 1)

            End With

        Catch ex As Exception
            ' Any exception maps to code 2, which OnClick treats as an error and reports with this
            ' message.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Returns 0 when the loop completes and 1 on a bad selection, missing output, cancel, bad data
    ''' path or exception. Per-line problems do not stop the run; they are appended to strmsg one
    ''' per line with vbCrLf, and the line is skipped.
    ''' </summary>
    Private Function PreprocessZLineWk(ByVal pApProgmgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String, Optional ByRef strmsg As String = "") As Long
        ' Remembers cataloging unit names already reported as lacking a data folder, so each such
        ' name is reported only once however many lines fall in it.
        Dim crs As New dCollection
        Dim pFLine2D As IFeatureLayer
        Dim pFLine3D As IFeatureLayer
        Dim pApLayer As ApLayer
        Dim pCursor As IFeatureCursor = Nothing
        Dim pFCursor2 As IFeatureCursor = Nothing
        Dim pWorkspace As IWorkspace = Nothing
        Dim pWorkspaceEdit As IWorkspaceEdit = Nothing

        Try
            pApLayer = cApLayers.GetApLayerByTagName("Line2D")
            pApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateOrAppend
            pFLine2D = pApLayer.pLayer

            Dim pFCline2D As IFeatureClass = pFLine2D.FeatureClass
            Dim iL2DHydroID As Integer = pApLayer.Fields.GetApFieldByTagName("HYDROID").index

            Dim pApLayer2 As ApLayer
            pApLayer2 = cApLayers.GetApLayerByTagName("CUPolygon")
            Dim pFCpoly As IFeatureClass = CType(pApLayer2.pLayer, IFeatureLayer).FeatureClass
            Dim pApFieldName As ApField = pApLayer2.Fields.GetApFieldByTagName("NAME")
            Dim iPolyName As Integer = pApFieldName.index

            Dim pLayer As IFeatureLayer = pFLine2D
            Dim iFcount As Long
            Dim sExpr As String
            Dim pFeature As IFeature, pfeature2 As IFeature
            Dim pDEMRasterLayer As IRasterLayer
            Dim pDEM As IGeoDataset
            Dim pSpatFilter As ISpatialFilter
            Dim pFeature3 As IFeature

            Dim sPolyName As String
            Dim bUseSelection As Boolean

            bUseSelection = False
            Dim pSelectionset As ISelectionSet = Nothing
            sExpr = "" 'only use selected feature where selection is available
            ' Fills pCursor with the features to process (the selection when one is in use),
            ' iFcount with their count, and returns a non-empty error text on failure.
            sExpr = ApConfig.GetSelectionFeatureLayer(pLayer, pCursor, iFcount, pSelectionset, bUseSelection)

            If sExpr <> "" Then
                strmsg = "Could not get the selection set for " & pLayer.Name & vbCrLf & sExpr
                PreprocessZLineWk = 1
                Exit Function
            End If

            ' The first feature is fetched before the output and DEM checks, and the loop below
            ' starts from it.
            pFeature = pCursor.NextFeature


            Dim pOutClass As IFeatureClass
            Dim pApLayerOutput As ApLayer
            pApLayerOutput = cApLayers.GetApLayerByTagName("Line3D")
            pFLine3D = pApLayerOutput.pLayer

            ' A missing output layer ends the run before any raster lookup or editing starts.
            If pFLine3D Is Nothing Then
                strmsg = "Output feature class " & pApLayerOutput.Name & " not found."
                Return 1
            End If
            pOutClass = pFLine3D.FeatureClass


            Dim iL3DHydroID As Integer = pApLayerOutput.Fields.GetApFieldByTagName("LINE2DID").index
            Dim sDemGrid, sDEMGridPath As String
            Dim pWSFinal As IWorkspace
            ' The DEM raster name and the base data folder come from the GlobalPointDelineation
            ' section of the configuration; an empty raster name falls back to DEM.
            sDemGrid = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfigWork.pApProgMgr.ConfigNodeName, "GlobalPointDelineation", "RawDEM", "", "")
            If Trim(sDemGrid) = "" Then sDemGrid = "DEM"
            sDEMGridPath = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfigWork.pApProgMgr.ConfigNodeName, "GlobalPointDelineation", "DataPath", "", "")

            ' Ensures a trailing backslash so that appending a polygon's NAME value gives that
            ' unit's subfolder; a path that already ends in one is kept as it is.
            If sDEMGridPath <> "" Then sDEMGridPath = IIf(Microsoft.VisualBasic.Right(sDEMGridPath, 1) = "\", sDEMGridPath, sDEMGridPath & "\")

            pWSFinal = ApConfigWork.pApProgMgr.pUtils.OpenRasterWorkspace(sDEMGridPath)

            ' When the stored folder is empty or cannot be opened as a raster workspace, the user
            ' is asked to pick one; cancelling ends the run with 1.
            If pWSFinal Is Nothing Or sDEMGridPath = "" Then
                Dim fbDialog As New FolderBrowserDialog
                fbDialog.Description = "Select the data path to the preprocessed cataloging units"
                fbDialog.ShowNewFolderButton = False
                If fbDialog.ShowDialog() <> DialogResult.Cancel Then
                    sDEMGridPath = fbDialog.SelectedPath
                Else
                    fbDialog = Nothing
                    strmsg = "Operation cancelled by the user!"
                    PreprocessZLineWk = 1
                    Exit Function
                End If

                ' The chosen folder is checked by opening it, and its normalized path is saved
                ' back to the configuration so later runs reuse it without asking.
                pWSFinal = ApConfigWork.pApProgMgr.pUtils.OpenRasterWorkspace(sDEMGridPath)
                If Not pWSFinal Is Nothing Then
                    sDEMGridPath = pWSFinal.PathName
                    sDEMGridPath = IIf(Microsoft.VisualBasic.Right(sDEMGridPath, 1) = "\", sDEMGridPath, sDEMGridPath & "\")
                    ApConfigWork.pApProgMgr.SetFunctionParam(ApConfigWork.pApProgMgr.ConfigNodeName, "GlobalPointDelineation", "DataPath", sDEMGridPath, "")
                Else
                    strmsg = sDEMGridPath & " is not a valid DataPath."
                    PreprocessZLineWk = 1
                    Exit Function
                End If
            End If
            Dim pDataset As IDataset
            pDataset = pOutClass
            pWorkspace = pDataset.Workspace
            pWorkspaceEdit = pWorkspace
            ' This call gets True and the output dataset, and its inline note limits registration
            ' to suitable workspace types.
            ApConfigWork.pApProgMgr.pUtils.Try2RegisterAsVersioned(pDataset, True) 'register as versioned if correct workspace type

            ' An edit session is opened only for remote database workspaces; other workspaces get
            ' their features created and stored with no session, so features stored before a
            ' cancel or error are kept there.
            If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                pWorkspaceEdit.StartEditing(False)
                pWorkspaceEdit.StartEditOperation()
            End If

            Dim pStatusBar As IStatusBar
            pStatusBar = pApp.StatusBar
            pStatusBar.Message(0) = "Generating Z lines."
            ' Continue is polled once per line; a False result ends the run with 1, and the
            ' Finally block then discards a remote-database edit session.
            Dim pCancel As ITrackCancel = New CancelTracker
            Dim iCnt As Long = 0
            Dim p3Dcurve As ICurve
            Dim pPt As IPoint

            ' Each pass handles one 2D line: find its polygon, open that polygon's DEM, build the
            ' 3D curve, and store a new output feature.
            Do While Not pFeature Is Nothing
                iCnt = iCnt + 1
                pStatusBar.Message(0) = "Processing line " & iCnt & " of " & iFcount & "..."
                If pCancel.Continue = False Then
                    strmsg = "Operation cancelled by the user!"
                    PreprocessZLineWk = 1
                    Exit Function
                End If
                ' A copy of the shape is used so the 3D build works on a geometry separate from
                ' the stored feature.
                Dim pPLine2D As ICurve = pFeature.ShapeCopy
                pPt = New Point
                ' With asRatio True, 0.5 means halfway along the line, and that midpoint alone
                ' decides which cataloging unit polygon, and so which DEM, serves the whole line.
                ' QueryPoint fills the point created just above.
                pPLine2D.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPt)

                pSpatFilter = New SpatialFilter()
                pSpatFilter.Geometry = pPt
                pSpatFilter.GeometryField = "SHAPE" '"SHAPE"
                pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                ' The previous line's polygon cursor is released before the next search, so only
                ' one such cursor is held open at a time.
                If Not pFCursor2 Is Nothing Then Marshal.ReleaseComObject(pFCursor2)
                pFCursor2 = pFCpoly.Search(pSpatFilter, False)
                pfeature2 = pFCursor2.NextFeature

                ' Only the first polygon the midpoint intersects is used; when none is found the
                ' line is reported by OID and skipped.
                If pfeature2 Is Nothing Then
                    If strmsg = "" Then
                        strmsg = "Cataloging Unit Polygon polygon not found for OID: " & pFeature.OID & "."
                    Else
                        strmsg = strmsg & vbCrLf & "Cataloging Unit Polygon not found for OID: " & pFeature.OID & "."
                    End If
                Else
                    ' A DBNull or empty NAME is reported with the polygon's OID, because without a
                    ' name no DEM folder can be built.
                    If IsDBNull(pfeature2.Value(iPolyName)) Then
                        sPolyName = ""
                    Else
                        sPolyName = CType(pfeature2.Value(iPolyName), String)
                    End If
                    If sPolyName = "" Then
                        If strmsg = "" Then
                            strmsg = "Null value found for " & pApFieldName.Name & " in " & pApLayer2.Name & " for feature " & pfeature2.OID & "."
                        Else
                            strmsg = strmsg & vbCrLf & "Null value found for " & pApFieldName.Name & " in " & pApLayer2.Name & " for feature " & pfeature2.OID & "."
                        End If
                    Else
                        ' Each unit's data lives in a subfolder named after it; for example a NAME
                        ' of U1 makes the tool look in the base data path followed by U1.
                        pWSFinal = ApConfigWork.pApProgMgr.pUtils.OpenRasterWorkspace(sDEMGridPath & sPolyName)
                        If pWSFinal Is Nothing Then
                            ' GetValueString returns "" for a name not yet seen, so the message is
                            ' added and the name recorded; later lines in the same unit add
                            ' nothing more.
                            If "" & crs.GetValueString(sPolyName, "") = "" Then
                                crs.Add(sPolyName, sPolyName)
                                If strmsg = "" Then
                                    strmsg = "Cataloging Unit: " & sPolyName & " does not have supporting data."
                                Else
                                    strmsg = strmsg & vbCrLf & "Cataloging Unit: " & sPolyName & " does not have supporting data."
                                End If
                            End If
                        Else
                            ' Unlike a missing folder, a missing DEM inside an existing folder is
                            ' reported again for every line that needs it.
                            pDEM = ApConfigWork.pApProgMgr.pUtils.OpenRasterDataset(sDemGrid, sDEMGridPath & sPolyName, Nothing)
                            If pDEM Is Nothing Then
                                If strmsg = "" Then
                                    strmsg = "Could not find " & sDemGrid & " in " & sDEMGridPath & sPolyName & "."
                                Else
                                    strmsg = strmsg & vbCrLf & "Could not find " & sDemGrid & " in " & sDEMGridPath & sPolyName & "."
                                End If
                            Else
                                pDEMRasterLayer = New RasterLayer()
                                pDEMRasterLayer.CreateFromDataset(pDEM)

                                Dim strm1 As String
                                strm1 = ""
                                ' strm1 can come back non-empty even when Success is True, because
                                ' CreateZCurve4 also uses it for null-elevation warnings; both
                                ' kinds are appended with the 2D line's OID.
                                Dim Success As Boolean = CreateZCurve4(pPLine2D, pDEMRasterLayer, p3Dcurve, strm1)

                                If strm1 <> "" Then
                                    If strmsg = "" Then
                                        strmsg = "OID " & pFeature.OID & " " & strm1
                                    Else
                                        strmsg = strmsg & vbCrLf & "OID " & pFeature.OID & " " & strm1
                                    End If
                                End If

                                ' An output feature is created only when the curve was built; the
                                ' link to the source line is LINE2DID, which takes the 2D
                                ' feature's HYDROID value.
                                If Success Then
                                    pFeature3 = pOutClass.CreateFeature
                                    pFeature3.Value(iL3DHydroID) = pFeature.Value(iL2DHydroID)
                                    If Not p3Dcurve Is Nothing Then
                                        ' A failed SetShape is reported, but the feature is still
                                        ' stored below.
                                        Success = ApConfigWSHP.SetShape(pFeature3, p3Dcurve, strm1)
                                        If Success = False Then
                                            If strmsg = "" Then
                                                strmsg = "OID " & pFeature.OID & " " & strm1
                                            Else
                                                strmsg = strmsg & vbCrLf & "OID " & pFeature.OID & " " & strm1
                                            End If
                                        End If
                                    End If
                                    ' Errors from assigning the output's HydroID are swallowed, so
                                    ' that step cannot stop the run.
                                    Try
                                        ApConfigWSHP.SetHydroID(pFeature3, pOutClass, Nothing, "HYDROID", True)
                                    Catch
                                    End Try
                                    pFeature3.Store()
                                End If

                            End If
                        End If
                    End If

                End If
                pFeature = pCursor.NextFeature
            Loop

            ' A normal finish saves the remote-database edits with StopEditing(True).
            If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                pWorkspaceEdit.StopEditOperation()
                pWorkspaceEdit.StopEditing(True)
            End If

            ApConfigWork.pApProgMgr.pMxDoc.ActiveView.Refresh()

            ' Returning here still runs the Finally block, which then finds no edit session open
            ' and only releases the cursors.
            Return 0

        Catch ex As Exception
            ' The full exception text, stack trace included, replaces any messages gathered so
            ' far.
            PreprocessZLineWk = 1
            strmsg = ex.ToString
        Finally
            ' An edit session still open at this point means the run ended early through cancel,
            ' an exit or an exception, so the open operation is stopped and StopEditing(False)
            ' discards the edits.
            If Not pWorkspace Is Nothing AndAlso pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                If pWorkspaceEdit.IsBeingEdited Then
                    pWorkspaceEdit.StopEditOperation()
                    pWorkspaceEdit.StopEditing(False)
                End If
            End If

            ' Both cursors are released explicitly, so the geodatabase does not keep them open
            ' until the COM objects are finalized.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If Not pFCursor2 Is Nothing Then
                Marshal.ReleaseComObject(pFCursor2)
                pFCursor2 = Nothing
            End If


        End Try

    End Function

    ''' <summary>
    ''' Builds a Z-aware polyline that follows pCurve segment by segment: the first segment's start
    ''' point, then one sample per raster cell width along each segment, then each segment's end
    ''' point, with Z read from the DEM through Identify. Returns True and sets pZCurve unless an
    ''' exception occurs, in which case it returns False with the exception text in strMsg. Each new
    ''' warning replaces the last one in strMsg, so only the last one reaches the caller.
    ''' </summary>
    Private Function CreateZCurve4(ByVal pCurve As ICurve, ByVal pDEMRasterLayer As IRasterLayer, ByRef pZCurve As ICurve, _
                                   Optional ByRef strMsg As String = "") As Boolean
        'for processing is using segments, add start point then subsequent points alone the line

        Dim pDEM As IGeoDataset
        Dim xmin, ymin, xmax, ymax As Double
        Dim ByDistDistinctPointColl2 As IPointCollection
        Dim Cell1, Cell2 As Double
        Dim sHeight As String
        Dim lDistConversion As Double

        ' GetDatasetZFactor receives the DEM and lDistConversion; every Z below is the identified
        ' cell value multiplied by lDistConversion.
        Dim pZFactor As New ExtractParams

        Try
            ' The multiplier starts at 1; with 1, a cell value of 123.4 gives Z = 123.4.
            lDistConversion = 1
            strMsg = ""

            Dim pPoint1, pPoint2, pPoint3 As IPoint
            Dim SegmentLength, nDistanceAlongSegment As Double
            Dim pArray As IArray
            Dim pIdent As IIdentify
            Dim bSameCell, bSuccess As Boolean
            Dim nSegmentStart As Double = 0
            Dim subcurve1 As ICurve
            Dim pTempPoint As IPoint
            Dim pSegmentCollection As ISegmentCollection
            Dim pSegment As ICurve
            Dim iSegmentId As Integer = 0

            pDEM = pDEMRasterLayer.Raster
            ' xmin and ymax give the raster's top-left corner, which is passed with the cell size
            ' to CheckSameCell below.
            pDEM.Extent.QueryCoords(xmin, ymin, xmax, ymax)

            ' The output must be Z-aware so the Z values set on the added points are kept.
            ByDistDistinctPointColl2 = New Polyline
            CType(ByDistDistinctPointColl2, IZAware).ZAware = True

            ' The sampling step Cell2 equals the mean cell width in X, which gives roughly one
            ' sample per cell along the line.
            Cell1 = CType(pDEM, IRasterProps).MeanCellSize.X
            Cell2 = Cell1

            'grab the scale factor for the z
            pZFactor.GetDatasetZFactor(pDEM, lDistConversion, strMsg)

            ' pPoint3 has to exist before the QueryPoint calls below, which fill an existing
            ' point; the first two get reassigned inside the loop.
            pPoint1 = New PointClass
            pPoint2 = New PointClass
            pPoint3 = New PointClass

            pIdent = pDEMRasterLayer

            pPoint1 = pCurve.FromPoint
            pPoint2 = pCurve.ToPoint

            ' Walking segments rather than the whole curve keeps every original vertex in the
            ' output, because each segment's endpoints are added on their own.
            pSegmentCollection = CType(pCurve, ISegmentCollection)

            ' Green marks a substitute sample point and blue the endpoint that got its elevation;
            ' graphics drawn with a Nothing color are what the messages call red points.
            Dim greencolor As IColor = pApUtilsGen.GetRGBColor(0, 255, 0)  'green
            Dim bluecolor As IColor = pApUtilsGen.GetRGBColor(0, 0, 255)       'blue
            'LOOP for each segment
            For nSegmentStart = 0 To pSegmentCollection.SegmentCount - 1 Step 1
                ' nSegmentStart is a Double used as the segment index.
                pSegment = pSegmentCollection.Segment(nSegmentStart)
                SegmentLength = pSegment.Length
                pPoint1 = pSegment.FromPoint
                pPoint2 = pSegment.ToPoint

                'Handle start point
                If nSegmentStart = 0 Then
                    ' Only the first segment adds its start point; later segments start at the
                    ' previous segment's end point, which is already in the collection, so shared
                    ' vertices appear once. When Identify returns Nothing, no point is added.
                    pArray = pIdent.Identify(pPoint1)
                    If Not pArray Is Nothing Then
                        sHeight = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                        If IsNumeric(sHeight) Then
                            pPoint1.Z = CDbl(sHeight) * lDistConversion
                            ByDistDistinctPointColl2.AddPoint(pPoint1)
                        Else
                            ' A non-numeric MapTip marks a null cell, so the start point takes the
                            ' value found half a cell along the whole curve; if that is null too,
                            ' the start point is set to Z = 0.
                            pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, Cell1 / 2, False, pPoint3)
                            pArray = pIdent.Identify(pPoint3)
                            If Not pArray Is Nothing Then
                                sHeight = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                                If IsNumeric(sHeight) Then
                                    pPoint1.Z = CDbl(sHeight) * lDistConversion
                                    ByDistDistinctPointColl2.AddPoint(pPoint1)
                                    strMsg = "Null elevation value found for the From Point (blue). Elevation from the next downstream point was used (green)."
                                    ' Marks the substitute sample in green and the start point in
                                    ' blue so the user can check the borrowed elevation on the
                                    ' map.
                                    pApUtilsGen.AddGraphicPoint(pPoint3, pApProgMgr.pMap, 6, greencolor, 0, "pnt", False, 0, False)
                                    pApUtilsGen.AddGraphicPoint(pPoint1, pApProgMgr.pMap, 6, bluecolor, 0, "pnt", False, 0, False)
                                Else
                                    pApUtilsGen.AddGraphicPoint(pPoint1, pApProgMgr.pMap, 6, Nothing, 0, "pnt", False, 0, False)
                                    strMsg = "Null elevation value found for FromPoint. Elevation was set to 0 at corresponding red point."
                                    pPoint1.Z = 0
                                    ByDistDistinctPointColl2.AddPoint(pPoint1)
                                End If
                            End If
                        End If
                    End If
                End If

                'add a point for each cell along the segment
                nDistanceAlongSegment = Cell2 / 2
                ' GetSubcurve from 0 to the distance, with asRatio False, ends at the sample
                ' point; its ToPoint is the point to identify.
                pSegment.GetSubcurve(0, nDistanceAlongSegment, False, subcurve1)
                ' Samples start half a cell in and step one cell width at a time while still short
                ' of the segment length; for example a length of 35 with cells of 10 gives samples
                ' at 5, 15 and 25 before the end point is added.
                Do While nDistanceAlongSegment < SegmentLength
                    ' A sample is skipped when CheckSameCell reports it against the segment's
                    ' start or end point, since those two points get their own elevations.
                    bSameCell = ApConfigWSHP.CheckSameCell(xmin, ymax, pPoint1, subcurve1.ToPoint, Cell1)
                    If Not bSameCell Then
                        bSameCell = ApConfigWSHP.CheckSameCell(xmin, ymax, pPoint2, subcurve1.ToPoint, Cell1)
                    End If
                    If Not bSameCell Then
                        pTempPoint = New PointClass
                        ' A null cell along the line is not replaced by a neighbour; the point is
                        ' kept with Z = 0 and marked on the map.
                        pTempPoint = subcurve1.ToPoint
                        pArray = pIdent.Identify(pTempPoint)
                        If Not pArray Is Nothing Then
                            sHeight = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                            If IsNumeric(sHeight) Then
                                pTempPoint.Z = CDbl(sHeight) * lDistConversion
                                ByDistDistinctPointColl2.AddPoint(pTempPoint)
                            Else
                                pApUtilsGen.AddGraphicPoint(pTempPoint, pApProgMgr.pMap, 6, Nothing, 0, "pnt", False, 0, False)
                                strMsg = "Null elevation value found along the line. Elevation was set to 0 at corresponding red point."
                                pTempPoint.Z = 0
                                ByDistDistinctPointColl2.AddPoint(pTempPoint)
                            End If
                        End If
                    End If
                    ' The subcurve is recomputed for the next distance even when the loop is about
                    ' to end; that last subcurve is not used.
                    nDistanceAlongSegment = nDistanceAlongSegment + Cell2
                    pSegment.GetSubcurve(0, nDistanceAlongSegment, False, subcurve1)
                Loop

                'Handle end point
                pArray = pIdent.Identify(pPoint2)
                ' Each segment's end point is added here, so the next segment does not add it
                ' again as its start.
                If Not pArray Is Nothing Then
                    sHeight = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                    If IsNumeric(sHeight) Then
                        pPoint2.Z = CDbl(sHeight) * lDistConversion
                        ByDistDistinctPointColl2.AddPoint(pPoint2)
                    ElseIf nSegmentStart = pSegmentCollection.SegmentCount - 1 Then
                        pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, pCurve.Length - Cell1 / 2, False, pPoint3)
                        pArray = pIdent.Identify(pPoint3)
                        If Not pArray Is Nothing Then
                            sHeight = CType(pArray.Element(0), IRasterIdentifyObj).MapTip
                            If IsNumeric(sHeight) Then
                                pPoint2.Z = CDbl(sHeight) * lDistConversion
                                ByDistDistinctPointColl2.AddPoint(pPoint2)
                                strMsg = "Null elevation value found for the To Point (blue). Elevation from the next upstream point was used (green)."
                                pApUtilsGen.AddGraphicPoint(pPoint3, pApProgMgr.pMap, 6, greencolor, 0, "pnt", False, 0, False)
                                pApUtilsGen.AddGraphicPoint(pPoint2, pApProgMgr.pMap, 6, bluecolor, 0, "pnt", False, 0, False)
                            Else
                                pApUtilsGen.AddGraphicPoint(pPoint2, pApProgMgr.pMap, 6, Nothing, 0, "pnt", False, 0, False)
                                strMsg = "Null elevation value found for ToPoint. Elevation was set to 0 at corresponding red point."
                                pPoint2.Z = 0
                                ByDistDistinctPointColl2.AddPoint(pPoint2)
                            End If
                        End If
                    Else
                        ' Interior vertices with a null cell get no fallback sample and are set to
                        ' Z = 0.
                        pApUtilsGen.AddGraphicPoint(pPoint2, pApProgMgr.pMap, 6, Nothing, 0, "pnt", False, 0, False)
                        strMsg = "Null elevation value found for ToPoint. Elevation was set to 0 at corresponding red point."
                        pPoint2.Z = 0
                        ByDistDistinctPointColl2.AddPoint(pPoint2)
                    End If
                End If
            Next
            ' The point collection becomes the returned curve, holding the points in the order
            ' they were added along the line.
            pZCurve = ByDistDistinctPointColl2
            bSuccess = True
            CreateZCurve4 = bSuccess

        Catch ex As Exception
            ' bSuccess stays False here, so the function returns False and the caller stores no
            ' feature for this line.
            strMsg = ex.Message
        End Try

    End Function

End Class
