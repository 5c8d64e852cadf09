' Registers an ArcMap command that gives input 2D points an elevation from per-cataloging-unit
' DEMs and writes them as new 3D point features. OnCreate keeps the application hook, and OnClick
' runs the steps in order: framework and config checks, the document-saved check, layer matching
' through FindLayersR, and then PreprocessZPointWk. PreprocessZPointWk reads the input points,
' finds the cataloging-unit polygon under each one, and opens the DEM in the folder named after
' that polygon's NAME under a configured data path. CreateZPoint samples that DEM at the point.
' Problems with single points are gathered into one message, which the user sees at the end.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
''' <summary>
''' The COM attributes expose the class to ArcMap under the three GUIDs below and the given ProgId.
''' </summary>
<ComClass(CmdPoints3DPrepro.ClassId, CmdPoints3DPrepro.InterfaceId, CmdPoints3DPrepro.EventsId), _
 ProgId("ESRI.PRIREFEN.WshpTools.CmdPoints3DPrepro")> _
Public Class CmdPoints3DPrepro
Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' The class GUID is written into the registry by RegisterFunction, so changing it leaves any
    ''' existing registration pointing at a stale CLSID.
    ''' </summary>
    Public Const ClassId As String = "d9a9756f-4067-4ee0-8487-621b03b7351e"
    Public Const InterfaceId As String = "a58b32a0-5077-43eb-945c-b10449b26e42"
    Public Const EventsId As String = "7a44df8f-26f4-4d04-b70b-bb0bd35d33c5"
#End Region

    ''' <summary>
    ''' Set in OnCreate and passed to the framework checks in OnClick; it stays Nothing if ArcMap
    ''' gives no hook.
    ''' </summary>
    Private m_application As IApplication
    ''' <summary>
    ''' Fills the BaseCommand fields that ArcMap reads for the command's category, caption, status
    ''' message, tooltip and name.
    ''' </summary>
    Public Sub New()
        Try
            m_category = "ESRI.PRIREFEN.WSHPTools" 'localizable text

            m_caption = "Points 3D Prepro" 'localizable text
            m_message = m_caption  'localizable text 
            m_toolTip = m_caption    'localizable text 
            ' GetType returns the runtime type, so the name resolves to CmdPoints3DPrepro.
            m_name = MyBase.GetType().Name
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With no hook there is nothing to bind to, so the command keeps its default state.
        If hook Is Nothing Then
            Return
        End If

        ' CType raises an exception if the hook does not implement IApplication.
        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            ' The command is enabled only when hosted by ArcMap, since the processing relies on
            ' the map document and its status bar.
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub

#Region ".NET COM Registration"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    ''' <param name="registerType"></param>
    ''' <remarks></remarks>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support

        'arcmap commands
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    ''' <param name="registerType"></param>
    ''' <remarks></remarks>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support

        'arcmap commands
        ArcGISCategoryUnregistration(registerType)

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    ''' <param name="registerType"></param>
    ''' <remarks></remarks>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The format string doubles the braces to emit literal ones, giving for example
        ' HKEY_CLASSES_ROOT\CLSID\{d9a9756f-4067-4ee0-8487-621b03b7351e}, which is the key placed
        ' in the ArcMap commands category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    ''' <param name="registerType"></param>
    ''' <remarks></remarks>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Removes the same category entry, using the same braced CLSID key built at registration.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

#End Region
#End Region
    ''' <summary>
    ''' Occurs when this command is clicked.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()

        Dim sMsg As String = ""
        Dim cApLayers As ApLayers
        Dim strMsg As String
        Try
            ' Stops at once if the framework reports that it is not loaded for this application.
            If ApConfig.ApFrameworkLoaded(m_application, False, MyBase.GetType().ToString()) = False Then
                Return
            End If
            'try to load the config file
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ' Loads the shared XML configuration only when it is not already in memory, so
                ' repeated clicks reuse the loaded settings.
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            End If
            'make sure all required AP frameworks were loaded
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then Return
            ' Bit 2 of the debug level switches on logging; a level of 3 or 6 logs, while 1 or 4
            ' does not.
            If ((ApConfigBasic.ProgDebugLevel) And 2) = 2 Then _
                Call ApConfig.Write2Log(MyBase.GetType.ToString & " first time chking XMLFILE is loaded=" & _
                    ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
            ' FindLayersR returns 0 when every layer was matched and 1 on cancel; any other code,
            ' including 2 from its exception handler, shows sMsg and stops.
            Select Case Me.FindLayersR(cApLayers, sMsg)
                Case 0 'nothing wrong
                Case 1 'user clicked cancel or error in the user form
                    Return
                Case Else 'not found all or not properly set
                    Call ApConfigG.ShowMessage(sMsg, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, _
                        System.Windows.Forms.MessageBoxDefaultButton.Button1, 0, False, -1) 'no point of even trying
                    Return
            End Select
            ' The return value does not decide the outcome shown; strMsg does, because per-point
            ' problems are collected there even when the run finishes.
            If PreprocessZPointWk(ApConfigWork.apProgMgr, cApLayers, m_caption, strMsg) = True Then
            Else
                'nothing done here
            End If

            ' A non-empty strMsg can hold warnings from a finished run as well as the reason for
            ' an early stop, so both go through the same message box.
            If strMsg <> "" Then
                ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(strMsg, m_caption, Nothing, 1)
            Else
                MsgBox(m_caption & " successfully completed.", , m_caption)
            End If
            Exit Try
        Catch ex As Exception
            MsgBox(ex.Message, , m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Declares the three layer roles by tag, with the fields each needs, and hands them to
    ''' ApConfig.FindApLayers. Its return code becomes the result, and an exception gives 2 along
    ''' with a message in sMsg.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim dt As System.DateTime = System.DateTime.Now
        Dim lTimeStamp As Long 'dt.Ticks
        Dim iRet As Integer
        Dim pApLayer As ApLayer
        Dim pField As ApField
        Dim glApUsage As Integer  'everything
        lTimeStamp = dt.Ticks

        Try
            iRet = 0
            With ApConfigWork.apProgMgr
                ' OnClick passes an unassigned collection, so a new one is built here; a
                ' collection passed in is extended instead.
                If cApLayers Is Nothing Then cApLayers = New ApLayers
                ' The input point layer must have a HYDROID field, which later supplies the link
                ' value for each output point.
                pApLayer = cApLayers.Create("Point2D", True)
                With pApLayer.Fields
                    pField = .Create("HYDROID", ApField.ApFieldMustExist.E_Yes)
                    .Add(pField, pField.TagName)
                End With 'pApLayer.Fields
                cApLayers.Add(pApLayer, pApLayer.TagName)
                ' The polygon layer's NAME field names the data folder that holds each unit's DEM.
                pApLayer = cApLayers.Create("CUPolygon", True)
                With pApLayer.Fields
                    pField = .Create("NAME", ApField.ApFieldMustExist.E_Yes)
                    .Add(pField, pField.TagName)
                End With 'pApLayer.Fields
                cApLayers.Add(pApLayer, pApLayer.TagName)
                ' Only the output layer may be created or appended to, and its POINT2DID field is
                ' checked or created instead of required.
                pApLayer = cApLayers.Create("Point3D", True, ApLayer.ApLayerType.AnyLayer, ApLayer.ApLayerCreation.E_CanCreateOrAppend)
                With pApLayer.Fields
                    pField = .Create("POINT2DID", ApField.ApFieldMustExist.E_CheckOrCreate)
                    .Add(pField, pField.TagName)
                End With 'pApLayer.Fields
                cApLayers.Add(pApLayer, pApLayer.TagName)
                Dim sTitle As String = m_caption
                Dim sConfigFileName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
                ' The help file path is the DLL path from the config, a backslash, and the help
                ' file name.
                Dim sHelpFile As String = ApConfigWork.pApProgMgr.GetProgramParam(sConfigFileName, ApConfigWork.K_DllPath, "") & _
                    "\" & ApConfigWSHP.helpFileName
                Dim sProgressTitle As String = m_caption
                Dim iVerify As Integer = 1 'globals.glApUsage
                Dim nCols As Integer = 1     'one layer
                Dim iGap As Integer = 5     'one layer each type only 5 
                Dim iMinInputWidth As Integer = 100
                Dim iMinLabelWidth As Integer = 60
                Dim dChar2Width As Double = 0.8
                Dim uCreateScratch As Integer = 1
                Dim ApForm As ApForm = Nothing
                ' glApUsage is never assigned here, so it keeps the Integer default of zero; which
                ' branch runs depends on the values of the ApUsage members.
                If glApUsage = ApUsage.ApNone Then
                    ApForm = Nothing
                Else
                    ApForm = New ApUserForm
                    If glApUsage = ApUsage.ApSelectiveBase Then
                        uCreateScratch = ApLayer.ApLayerCreation.E_CanNotCreate
                    Else
                        uCreateScratch = 0
                    End If
                End If
                ' The column, gap, width and character-factor values go to FindApLayers together
                ' with the optional form and the scratch-creation flag.
                iRet = ApConfig.FindApLayers(cApLayers, sConfigFileName, sMsg, sTitle, sHelpFile, sProgressTitle, iVerify, glApUsage, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, uCreateScratch, ApForm, 1)
                FindLayersR = iRet
            End With 'apProgMgr
            Exit Try
        Catch ex As Exception
            ' Code 2 sends OnClick into its Case Else branch, so this message is shown to the
            ' user.
            FindLayersR = 2 'failed
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 when the loop finishes and 1 on a setup failure, a cancel or an exception.
    ''' Per-point problems do not stop the loop; each one is added to strMsg on its own line.
    ''' </summary>
    Private Function PreprocessZPointWk(ByVal pApProgmgr As ApFramework.ApProgworkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String, Optional ByRef strMsg As String = "") As Long
        Dim pProcessingPointFeature As IFeature
        Dim pGeoProcessingPts2DCursor As IFeatureCursor
        Dim lPointCount As Long
        Dim pcuPolygonCursor As IFeatureCursor
        Dim pFeatureWorkspace As IWorkspace
        Dim pIWorkspaceEdit As IWorkspaceEdit
        Try
            'get the input 2d point layer
            Dim pApLayer3DH As ApLayer = cApLayers.GetApLayerByTagName("Point2D")

            Dim pFeatureLayerPt As IFeatureLayer = pApLayer3DH.pLayer
            pGeoProcessingPts2DCursor = Nothing
            Dim pFeatureClassPt As IFeatureClass = pFeatureLayerPt.FeatureClass

            'get fields of interest
            Dim iPoint2DHydroIDIdx As Integer = pApLayer3DH.Fields.GetApFieldByTagName("HYDROID").index

            Dim pApLayerCUPolygon As ApLayer = cApLayers.GetApLayerByTagName("CUPolygon")
            Dim pCUPolygonFClass As IFeatureClass = CType(pApLayerCUPolygon.pLayer, IFeatureLayer).FeatureClass

            Dim strUniqNameCol As ApField = pApLayerCUPolygon.Fields.GetApFieldByTagName("NAME")
            Dim iCUNameFldIdx As Integer = strUniqNameCol.index

            Dim pIFeatureLayer As IFeatureLayer = pFeatureLayerPt

            'check selection set first
            Dim pSelSet As ISelectionSet = Nothing
            Dim bFeatureIsSelected As Boolean = False 'checkout: not need to be seleted
            ' A non-empty return string means the call failed. On success it fills the point
            ' cursor and lPointCount, which is used in the progress text.
            Dim strMsgX As String = ApConfig.GetSelectionFeatureLayer(pIFeatureLayer, pGeoProcessingPts2DCursor, lPointCount, pSelSet, bFeatureIsSelected)
            If strMsgX <> "" Then
                strMsg = "Could not get the selection set for " & pFeatureLayerPt.Name _
                    & vbCrLf & strMsgX
                Return 1 'error
            End If

            ' The first feature is read before the loop, and the loop advances at its end, so an
            ' empty cursor skips the loop entirely.
            pProcessingPointFeature = pGeoProcessingPts2DCursor.NextFeature

            'get the layer
            Dim pApLayerZPoint As ApLayer = cApLayers.GetApLayerByTagName("Point3D")
            Dim pFeatureLayerZPoint As IFeatureLayer = pApLayerZPoint.pLayer
            ' The output layer can be unresolved when creation was allowed, so this check stops
            ' the run before any edit session opens.
            If pFeatureLayerZPoint Is Nothing = True Then
                strMsg = "Output feature class " & pApLayerZPoint.Name & " not found."
                Return 1
            End If
            Dim pZPointFClass As IFeatureClass = pFeatureLayerZPoint.FeatureClass


            Dim iZPointPoint2DIDfldIdx As Integer = pApLayerZPoint.Fields.GetApFieldByTagName("POINT2DID").index

            ' The DEM dataset name and the data path are read from the GlobalPointDelineation
            ' settings in the config.
            Dim strDEMDatasetName As String = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfigWork.pApProgMgr.ConfigNodeName, "GlobalPointDelineation", "RawDEM", "", "")
            ' A blank or whitespace-only setting falls back to a dataset named DEM.
            If Trim(strDEMDatasetName) = "" Then strDEMDatasetName = "DEM"
            'demandneeded raster
            Dim strDataPath As String = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfigWork.pApProgMgr.ConfigNodeName, "GlobalPointDelineation", "DataPath", "", "")

            ' Adds a trailing backslash so unit names can be appended directly, turning C:\data
            ' into C:\data\; an empty path stays empty and leads to the folder dialog.
            If strDataPath <> "" Then strDataPath = IIf(Right(strDataPath, 1) = "\", strDataPath, strDataPath & "\")
            Dim pWorkSpaceRaster As IWorkspace = ApConfigWork.pApProgMgr.pUtils.OpenRasterWorkspace(strDataPath)
            ' Both an unopenable path and an empty path send the user to pick the folder.
            If pWorkSpaceRaster Is Nothing Or strDataPath = "" Then
                Dim folderbrowsedialog As New System.Windows.Forms.FolderBrowserDialog
                folderbrowsedialog.Description = "Select the data path to the preprocessed cataloging units"
                folderbrowsedialog.ShowNewFolderButton = False
                Dim errConf As System.Windows.Forms.DialogResult = folderbrowsedialog.ShowDialog()
                ' Cancelling the dialog reports the cancel in strMsg and returns 1.
                If errConf = Windows.Forms.DialogResult.Cancel Then
                    folderbrowsedialog = Nothing
                    strMsg = "Operation cancelled by the user!"
                    Return 1
                End If
                strDataPath = folderbrowsedialog.SelectedPath
                pWorkSpaceRaster = ApConfigWork.pApProgMgr.pUtils.OpenRasterWorkspace(strDataPath)
                If Not pWorkSpaceRaster Is Nothing Then
                    ' The chosen path is normalised with a trailing backslash and saved back to
                    ' the config, so later runs skip the dialog.
                    strDataPath = pWorkSpaceRaster.PathName
                    strDataPath = IIf(Right(strDataPath, 1) = "\", strDataPath, strDataPath & "\")
                    ApConfigWork.pApProgMgr.SetFunctionParam(ApConfigWork.pApProgMgr.ConfigNodeName, _
                        "GlobalPointDelineation", "DataPath", strDataPath, "")
                Else
                    strMsg = strDataPath & " is not a valid DataPath."
                    Return 1

                End If

            End If
            'edit in the workspace of the output point feature class
            pFeatureWorkspace = CType(pZPointFClass, IDataset).Workspace
            pIWorkspaceEdit = pFeatureWorkspace
            'Start the editing session
            ApConfigWork.pApProgMgr.pUtils.Try2RegisterAsVersioned(CType(pZPointFClass, IDataset), True)
            ' An explicit edit session and operation are opened only for remote database
            ' workspaces; other workspace types are written without one.
            If pFeatureWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                pIWorkspaceEdit.StartEditing(False)
                pIWorkspaceEdit.StartEditOperation()
            End If

            Dim pStatusBar As IStatusBar = ApConfigWork.pApProgMgr.pApp.StatusBar
            pStatusBar.Message(0) = "Generating Z points."
            ' The tracker is checked once per point, so a cancel takes effect between points.
            ' Because Finally then stops editing without saving, edits made so far in a remote
            ' database are discarded.
            Dim pCancel As ITrackCancel = New CancelTracker
            ' Keeps the names of units that have no data folder, so each such unit is reported
            ' only once.
            Dim dNoflowzones As dCollection = New dCollection
            Dim lProcessCount As Long = 0
            While pProcessingPointFeature Is Nothing = False
                lProcessCount = lProcessCount + 1
                ' Shows progress such as Processing point 3 of 10, using the count from the
                ' selection call.
                pStatusBar.Message(0) = "Processing point " & lProcessCount & " of " & lPointCount & "."
                If pCancel.Continue() = False Then
                    strMsg = "Operation cancelled by the user!"
                    Return 1
                End If
                Dim pFeaturepoint As IPoint = pProcessingPointFeature.ShapeCopy

                ' Finds the cataloging-unit polygons that intersect the point through the SHAPE
                ' field; only the first match is used.
                Dim pSpatialFilterPolygon As ISpatialFilter = New SpatialFilter
                pSpatialFilterPolygon.Geometry = pFeaturepoint
                pSpatialFilterPolygon.GeometryField = "SHAPE"
                pSpatialFilterPolygon.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                ' The cursor from the previous point is released before a new search, so only one
                ' polygon cursor is held at a time; Finally releases the last one.
                If Not pcuPolygonCursor Is Nothing Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(pcuPolygonCursor)
                    pcuPolygonCursor = Nothing
                End If
                pcuPolygonCursor = pCUPolygonFClass.Search(pSpatialFilterPolygon, False)

                Dim uniqueNameFeature As IFeature
                uniqueNameFeature = pcuPolygonCursor.NextFeature()
                ' A point outside every polygon is reported by its OID and gets no output feature.
                If uniqueNameFeature Is Nothing Then
                    If strMsg = "" Then
                        strMsg = "Cataloging Unit Polygon polygon not found for OID: " & pProcessingPointFeature.OID & "..."
                    Else
                        strMsg = strMsg & vbCrLf & "Cataloging Unit Polygon not found for OID: " & pProcessingPointFeature.OID & "."
                    End If

                Else
                    'provide the DEM 
                    Dim sUniqueName = If(IsDBNull(uniqueNameFeature.Value(iCUNameFldIdx)), "", CType(uniqueNameFeature.Value(iCUNameFldIdx), String))
                    ' A DBNull NAME is turned into an empty string above, so null and empty names
                    ' both end up here and are reported by polygon OID.
                    If sUniqueName = "" Then
                        If strMsg = "" Then
                            strMsg = "Null value found for " & strUniqNameCol.Name & " in " & pApLayerCUPolygon.Name & " for feature " & CStr(uniqueNameFeature.OID) & "."
                        Else
                            strMsg = strMsg & vbCrLf & "Null value found for " & strUniqNameCol.Name & " in " & pApLayerCUPolygon.Name & " for feature " & CStr(uniqueNameFeature.OID) & "."
                        End If
                    Else
                        ' Each unit's data is the folder DataPath plus NAME. With DataPath
                        ' C:\data\ and NAME 0501, that is C:\data\0501. The folder is opened again
                        ' for every point.
                        pWorkSpaceRaster = ApConfigWork.pApProgMgr.pUtils.OpenRasterWorkspace(strDataPath & sUniqueName)
                        If pWorkSpaceRaster Is Nothing Then
                            'so we need to check the no flow and record it so that we don't have too many same error message
                            If "" & dNoflowzones.GetValueString(sUniqueName, "") = "" Then
                                dNoflowzones.Add(sUniqueName, sUniqueName)
                                'Error
                                If strMsg = "" Then
                                    strMsg = "Cataloging Unit: " & sUniqueName & " does not have supporting data."
                                Else
                                    strMsg = strMsg & vbCrLf & "Cataloging Unit: " & sUniqueName & " does not have supporting data."
                                End If
                            End If
                        Else
                            'load the dem 
                            Dim pSrcDEMDataSet As IGeoDataset = ApConfigWork.pApProgMgr.pUtils.OpenRasterDataset(strDEMDatasetName, strDataPath & sUniqueName, Nothing)
                            If pSrcDEMDataSet Is Nothing Then
                                If strMsg = "" Then
                                    strMsg = "Could not find " & strDEMDatasetName & " in " & strDataPath & sUniqueName & "."
                                Else
                                    strMsg = strMsg & vbCrLf & "Could not find " & strDEMDatasetName & " in " & strDataPath & sUniqueName & "."
                                End If
                            Else
                                ' The dataset is wrapped in a raster layer because CreateZPoint
                                ' samples through the layer's IIdentify.
                                Dim pRasterDEMLayer As IRasterLayer = New RasterLayer
                                pRasterDEMLayer.CreateFromDataset(pSrcDEMDataSet)

                                'create ZPoint
                                Dim strZPointMsg As String = ""
                                Dim pZPoint As IPoint
                                ' CreateZPoint can return True and still set a message, such as
                                ' the zero-elevation warning, so the message and the result are
                                ' handled separately.
                                Dim bCreated As Boolean = CreateZPoint(pFeaturepoint, pRasterDEMLayer, pZPoint, strZPointMsg)
                                If strZPointMsg <> "" Then
                                    If strMsg = "" Then
                                        strMsg = "OID " & CStr(pProcessingPointFeature.OID) & " " & strZPointMsg
                                    Else
                                        strMsg = strMsg & vbCrLf & "OID " & CStr(pProcessingPointFeature.OID) & " " & strZPointMsg
                                    End If
                                End If

                                If bCreated = True Then

                                    'create the ZPoint2D
                                    Dim pFtrZPoint As IFeature = pZPointFClass.CreateFeature()

                                    ' The new feature keeps the 2D point's HYDROID in POINT2DID,
                                    ' which links each 3D point to its source.
                                    pFtrZPoint.Value(iZPointPoint2DIDfldIdx) = pProcessingPointFeature.Value(iPoint2DHydroIDIdx)

                                    'shape
                                    If Not pZPoint Is Nothing Then
                                        bCreated = ApConfigWSHP.SetShape(pFtrZPoint, pZPoint, strZPointMsg)
                                        If bCreated = False Then
                                            If strMsg = "" Then
                                                strMsg = "OID " & CStr(pProcessingPointFeature.OID) & " " & strZPointMsg
                                            Else
                                                strMsg = strMsg & vbCrLf & "OID " & CStr(pProcessingPointFeature.OID) & " " & strZPointMsg
                                            End If
                                        End If
                                    End If
                                    'Set Hydro ID
                                    Try
                                        ' Any failure to assign a HydroID is ignored, so the
                                        ' feature is still stored without one.
                                        ApConfigWSHP.SetHydroID(pFtrZPoint, pZPointFClass, Nothing, "HYDROID", True)
                                    Catch ex As Exception
                                    End Try

                                    ' Store writes the feature whether or not the shape was set.
                                    pFtrZPoint.Store()

                                End If

                            End If
                        End If
                    End If


                End If

                pProcessingPointFeature = pGeoProcessingPts2DCursor.NextFeature()
            End While

            ' A finished run closes the operation and saves the edits; the Finally block then
            ' finds the session closed and does nothing.
            If pFeatureWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                pIWorkspaceEdit.StopEditOperation()
                pIWorkspaceEdit.StopEditing(True)
            End If
            Dim pActiveView As IActiveView
            pActiveView = ApConfigWork.pApProgMgr.pMxDoc.ActiveView
            ' The refresh draws the newly stored features.
            pActiveView.Refresh()
            Return 0
        Catch ex As Exception
            ' ex.ToString puts the exception type and stack trace into the message that OnClick
            ' shows.
            PreprocessZPointWk = 1
            strMsg = ex.ToString
        Finally
            ' The Finally block runs after every return. If a remote session is still open after
            ' an early return or an exception, it is closed without saving.
            If Not pFeatureWorkspace Is Nothing Then
                If pFeatureWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace _
                       AndAlso _
                       pIWorkspaceEdit.IsBeingEdited Then
                    pIWorkspaceEdit.StopEditOperation()
                    pIWorkspaceEdit.StopEditing(False)
                End If
            End If
            ' Releasing the cursors at once frees their COM references instead of waiting for
            ' garbage collection.
            If Not pGeoProcessingPts2DCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pGeoProcessingPts2DCursor)
                pGeoProcessingPts2DCursor = Nothing
            End If
            If Not pcuPolygonCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pcuPolygonCursor)
                pcuPolygonCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-point multipoint from pPoint, identifies the DEM value under it, multiplies
    ''' that value by the dataset z-factor, and returns the point through pZPoint. It returns True
    ''' only when the body finishes without an exception.
    ''' </summary>
    Public Function CreateZPoint(ByVal pPoint As IPoint, ByVal pDEMRasterLayer As IRasterLayer, ByRef pZPoint As IPoint, Optional ByRef strMsg As String = "") As Boolean
        Dim bCreateZPoint As Boolean = False
        Dim pIdentify As IIdentify
        Dim pIdentifiedObjectsArray As IArray
        Dim pIdentifiedObject As IRasterIdentifyObj
        Dim pMultiPoint As IPointCollection
        Dim pExtractZPointMultiPoint As IPointCollection
        Dim v As String
        Dim dblValue, demZFactor As Double
        Dim i As Integer
        Dim extractDEMZFactor As New ExtractParams
        Try

            ' Clears the caller's message, so any text that remains afterwards comes from this
            ' call.
            strMsg = ""

            pMultiPoint = New Multipoint
            pExtractZPointMultiPoint = New Multipoint

            ' The output collection is Z-aware so the Z values assigned below are kept on the
            ' points it holds.
            CType(pExtractZPointMultiPoint, IZAware).ZAware = True

            pMultiPoint.AddPoint(pPoint)

            pIdentify = pDEMRasterLayer
            Dim pGeoDataset As IGeoDataset
            pGeoDataset = pDEMRasterLayer.Raster
            i = 0
            ' The z-factor defaults to 1 so the raw cell value is used if GetDatasetZFactor does
            ' not change it; that call can also write to strMsg.
            demZFactor = 1.0#
            extractDEMZFactor.GetDatasetZFactor(pGeoDataset, demZFactor, strMsg)

            'assign height from the associative grid point
            For i = 0 To pMultiPoint.PointCount - 1
                Dim pExtractPoint As IPoint
                pExtractPoint = pMultiPoint.Point(i)
                ' The identify results come from the raster layer at the point's location.
                pIdentifiedObjectsArray = pIdentify.Identify(pExtractPoint)

                If (Not (pIdentifiedObjectsArray) Is Nothing) Then
                    ' Only the first identify result is read, and its MapTip text is taken as the
                    ' cell value.
                    pIdentifiedObject = pIdentifiedObjectsArray.Element(0)
                    v = pIdentifiedObject.MapTip
                    If (IsNumeric(v)) Then
                        ' A MapTip of 152.4 with a z-factor of 0.3048 gives Z = 46.45152; with the
                        ' default factor of 1 it gives 152.4.
                        dblValue = CDbl(v)
                        pExtractPoint.Z = (dblValue * demZFactor)

                        pExtractZPointMultiPoint.AddPoint(pExtractPoint)
                    Else
                        'flag the point in the map
                        ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pExtractPoint, ApConfigWork.pApProgMgr.pMap, 6, Nothing, 0, "pnt", False, 0, False)
                        strMsg = "Null elevation value found for Point. Elevation was set to 0 and point was flagged in red."
                        pExtractPoint.Z = 0.0#
                        pExtractZPointMultiPoint.AddPoint(pExtractPoint)
                    End If

                End If
            Next

            ' The multipoint holds only the one input point, so element 0 is the result; an
            ' exception raised on this line leaves the result False.
            pZPoint = pExtractZPointMultiPoint.Point(0)
            bCreateZPoint = True
        Catch ex As Exception
            bCreateZPoint = False
            ' Err.Description is added after any message already set, so a z-factor or elevation
            ' warning is kept ahead of the error.
            strMsg = strMsg & " " & vbCrLf & "CreateZPoint error " & Err.Description

        Finally
            ' The result is assigned in Finally so it is returned on both the success path and the
            ' exception path.
            CreateZPoint = bCreateZPoint
        End Try
    End Function


End Class
