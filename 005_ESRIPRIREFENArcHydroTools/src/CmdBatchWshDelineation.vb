Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ArcHydroTools.ApConfigAHT
Imports Microsoft.Office.Interop


''' <summary>
''' A COM-visible ArcMap command; the three GUIDs below must stay equal to the Guid attribute and
''' the ComClass arguments, or registration and the command's identity will not match.
''' </summary>
<Guid("45bf6900-1946-44fc-8224-bf8ebd273b8a"), _
ClassInterface(ClassInterfaceType.None), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdBatchWshDelineation")> _
Public Class CmdBatchWshDelineation
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "45bf6900-1946-44fc-8224-bf8ebd273b8a"
    Public Const InterfaceId As String = "3ffba18d-5625-4888-a77b-28f3e43d41f9"
    Public Const EventsId As String = "2c07a291-567e-43f5-a7db-c5103027da99"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Add any unique registration code here
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Add any unique unregistration code here
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

#End Region

    Private m_application As IApplication

    Private m_mousecursor As IMouseCursor

    Public Sub New()
        MyBase.New()

        Try
            m_category = "Arc Hydro Tools" 'localizable text
            m_caption = "Batch Watershed Delineation"
            m_message = "Batch Watershed Delineation"
            m_toolTip = "Batch Watershed Delineation"
            m_name = Me.GetType.Name

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)

        If Not hook Is Nothing Then

            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
            If m_enabled Then
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ' The XMLLoaded guard keeps the config from being loaded twice when OnClick
                    ' runs the same check.
                    Call ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If
        End If

    End Sub

#Region "collect input parameters"

    'This function checks whether all required layers exist on the map and
    'if their alias matches the context.  It then populates the arguments 
    'using information from cApLayers.
    'returns 0 - success, 1 - user input OK but wants to cancel, 
    '2 - fatal errors, e.g. required layers are not available, errors rasied
    '3 - Invalid input, , e.g. user input provides invalid value, for example
    'a point file path is specified but the file does not exists, throws warning message
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim T0 As Long
        T0 = System.DateTime.Now.Ticks 'In 100s of a nano second

        Dim bReturn As Integer = 0 '0, sucess or 1, user input OK but wants to cancel, 2 fatal erros
        Dim cApLayer As ApLayer = Nothing
        Dim cApField As ApField = Nothing
        Dim cApFields As ApFields
        ' With iUseCustForm at 0 no starting form is created and pStartingForm stays Nothing,
        ' so the return code comes only from FindApLayers or the Catch.
        Dim iUseCustForm As Integer = 0
        Dim sTitle As String = m_caption
        Dim iVerify As Integer = 1
        Dim nCols As Integer = 1
        Dim iGap As Integer = 5
        Dim iMinInputWidth As Integer = 100
        Dim iMinLabelWidth As Integer = 60
        Dim dChar2Width As Double = 0.8
        Dim pStartingForm As ApForm = Nothing

        Try
            Dim pMx As ApProgworkMgr = ApConfigWork.apProgMgr

            'NOTES:
            'ApLayers object
            'cApLayers.list.Add() -<---Responcible Populating the object 
            'cApLayers.list.Item() - Get Item
            'cApLayers.list.Count - Get Count

            'Create an instance of Apayers, then add Aplayer individually to AppLayers, then call event handler
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers()
            End If

            ' BatchPoint must carry NAME, DESCRIPTION, SNAPON and BATCHDONE; its fields are added
            ' before the layer goes into cApLayers.
            cApLayer = cApLayers.Create("BatchPoint", CType(1, Boolean))
            Dim pApFlds As ApFields = cApLayer.Fields
            cApField = pApFlds.Create("NAME", ApField.ApFieldMustExist.ApFieldMustExistYes)
            pApFlds.Add(cApField, cApField.TagName)
            cApField = pApFlds.Create("DESCRIPTION", ApField.ApFieldMustExist.ApFieldMustExistYes)
            pApFlds.Add(cApField, cApField.TagName)
            cApField = pApFlds.Create("SNAPON", ApField.ApFieldMustExist.ApFieldMustExistYes)
            pApFlds.Add(cApField, cApField.TagName)
            cApField = pApFlds.Create("BATCHDONE", ApField.ApFieldMustExist.ApFieldMustExistYes)
            pApFlds.Add(cApField, cApField.TagName)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'Add additional layers 
            cApLayer = cApLayers.Create("FlowDirGrid", CType(1, Boolean))
            cApLayers.Add(cApLayer, cApLayer.TagName)

            cApLayer = cApLayers.Create("StreamGrid", CType(1, Boolean))
            cApLayers.Add(cApLayer, cApLayer.TagName)

            cApLayer = cApLayers.Create("SnapStreamGrid", CType(1, Boolean), ApLayer.ApLayerType.ApLayerTypeRaster)
            cApLayer.AllowNull = True
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' Catchment and AdjointCatchment each require a GRIDID field.
            cApLayer = cApLayers.Create("Catchment", CType(1, Boolean))
            cApFields = cApLayer.Fields
            cApField = cApFields.Create("GRIDID", ApField.ApFieldMustExist.ApFieldMustExistYes)
            cApFields.Add(cApField, cApField.TagName)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            cApLayer = cApLayers.Create("AdjointCatchment", CType(1, Boolean))
            cApFields = cApLayer.Fields
            cApField = cApFields.Create("GRIDID", ApField.ApFieldMustExist.ApFieldMustExistYes)
            cApFields.Add(cApField, cApField.TagName)
            cApLayers.Add(cApLayer, cApLayer.TagName)


            ' Watershed and WatershedPoint use ApLayerFromBoth with ApFieldNotNull fields; NAME
            ' and DESCRIPTION are declared as strings, while HYDROID and DRAINID take the default
            ' type.
            cApLayer = cApLayers.Create("Watershed", CType(0, Boolean), ApLayer.ApLayerType.ApLayerTypePolygon, ApLayer.ApLayerCreation.ApLayerFromBoth, Nothing, esriGeometryType.esriGeometryPolygon)
            cApFields = cApLayer.Fields
            cApField = cApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFieldNotNull)
            cApFields.Add(cApField, cApField.TagName)
            cApField = cApFields.Create("NAME", ApField.ApFieldMustExist.ApFieldNotNull, esriFieldType.esriFieldTypeString)
            cApFields.Add(cApField, cApField.TagName)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            cApLayer = cApLayers.Create("WatershedPoint", CType(0, Boolean), ApLayer.ApLayerType.ApLayerTypePoint, ApLayer.ApLayerCreation.ApLayerFromBoth)
            cApFields = cApLayer.Fields
            cApField = cApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFieldNotNull)
            cApFields.Add(cApField, cApField.TagName)
            cApField = cApFields.Create("DRAINID", ApField.ApFieldMustExist.ApFieldNotNull)
            cApFields.Add(cApField, cApField.TagName)
            cApField = cApFields.Create("NAME", ApField.ApFieldMustExist.ApFieldNotNull, esriFieldType.esriFieldTypeString)
            cApFields.Add(cApField, cApField.TagName)
            cApField = cApFields.Create("DESCRIPTION", ApField.ApFieldMustExist.ApFieldNotNull, esriFieldType.esriFieldTypeString)
            cApFields.Add(cApField, cApField.TagName)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            '-==============================================================
            'Setup parameters for FindApLayers
            Dim sCFGFullFilename As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath & helpFileName
            Dim iUseDescName As Integer = 1
            If (iUseCustForm = 0) Then
                pStartingForm = Nothing
            Else
                pStartingForm = New ApUserForm()
                If (iUseCustForm = 1) Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If
            bReturn = ApConfig.FindApLayers(cApLayers, sCFGFullFilename, sMsg, sTitle, sHelpFile, m_caption, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pStartingForm, 1)

        Catch ex As Exception
            bReturn = 2 'RTN_CODE_FATAL_ERROR
            sMsg = "FindLayers,-192 " + ex.Message
        End Try

        Return bReturn

    End Function

#End Region


    Public Overrides Sub OnClick()
        Dim msg As String
        Dim bReturn As Integer
        Dim sErrorMsg As String
        Dim pApLayers As ApLayers
        Dim deltaX As Double
        Dim sSnapNumCells As String
        Dim dSnapNumCells As Double
        Dim pSnapStreamGrid As IRasterLayer, pRasterDataset As IRasterProps
        Dim sOutputWshed As String
        Dim pProgDialog2 As IProgressDialog2 = Nothing

        Try
            'Lazy initialization, watershed process core will check if already loaded, only initialize if it is not.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                Call ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' Only bit 2 of ProgDebugLevel gates this entry, so levels such as 2, 3 or 6 all log
            ' it.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                Call ApConfig.Write2Log(Me.[GetType]().ToString() & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
            End If

            'check whether the extension is allowed
            Call ESRI.PRIREFEN.ApHydro.RasterHelper.CheckSpatialAnalystLicense(msg)
            ' In VB an unset msg compares equal to "", so an empty message means the Spatial
            ' Analyst check passed.
            If msg <> "" Then
                MsgBox(msg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            'collect parameters
            pApLayers = New ApLayers
            ' Code 1 exits quietly; codes 2 and 3 both show sErrorMsg.
            bReturn = FindLayersR(pApLayers, sErrorMsg)        'bReturn = 0 if succeed otherwise 1 user cancel, 2 error, 3 invalid input
            If bReturn <> 0 Then
                If bReturn = 1 Then
                    Exit Sub
                Else
                    ApConfigG.ShowMessage(sErrorMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)        'user did not specify enough information 
                    Exit Sub
                End If
            End If

            'Get the snapDistance from Ini
            sSnapNumCells = ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "BatchWatershedDelineation", "SnapToleranceNumCells", "", "")
            ' IIf evaluates both branches and returns Object; under Option Strict Off the fallback
            ' 6 comes back as the string "6", so an empty setting means a 6-cell tolerance.
            sSnapNumCells = IIf(sSnapNumCells = "", 6, sSnapNumCells)
            ' A value IsNumeric rejects also falls back to 6 cells; this check runs before the
            ' delimiter is normalized below.
            sSnapNumCells = IIf(IsNumeric(sSnapNumCells), sSnapNumCells, 6)
            'the Parse calls are to support countries that use comma as decimal delimiter not PERIOD
            sSnapNumCells = ApConfigAHT.ParseNumberWithRegionalSettingsDelimiter(sSnapNumCells)
            dSnapNumCells = CDbl(sSnapNumCells)

            'Use user input Snap Tolerance to convert from number of number of cells to a euclidian distance
            pSnapStreamGrid = pApLayers.GetApLayerByTagName("SnapStreamGrid").pLayer
            ' SnapStreamGrid allows null, so when it yields no layer the cell size is taken from
            ' StreamGrid instead.
            If pSnapStreamGrid Is Nothing Then pSnapStreamGrid = pApLayers.GetApLayerByTagName("StreamGrid").pLayer

            ' Under Option Strict Off this assignment casts the raster to IRasterProps at run
            ' time; pRasterDataset holds those properties, not a dataset.
            pRasterDataset = pSnapStreamGrid.Raster
            deltaX = pRasterDataset.MeanCellSize.X
            ' The tolerance in cells becomes a distance in map units: a mean cell size of 30 with
            ' 6 cells gives 180. Only the X cell size is used.
            deltaX *= dSnapNumCells

            'show the cursor in hour glass form
            m_mousecursor = New MouseCursor()
            m_mousecursor.SetCursor(2)

            'create a cancel traker and progress bar
            Dim pTrackCancel As ITrackCancel = New CancelTrackerClass
            pProgDialog2 = New ProgressDialogFactoryClass().Create(pTrackCancel, 0)
            With pProgDialog2
                .Description = "Generating watershed(s)..."
                .Title = m_caption
                .Animation = esriProgressAnimationTypes.esriProgressSpiral
                .CancelEnabled = True
            End With

            '=========================================================================
            ' call the batch watershed delineation process
            '-------------------------------------------------------------------------
            sOutputWshed = ArcHydroOp.DelineateWatershedBatch(pApLayers, False, deltaX, ApConfigBasic.ProgDebugLevel, pTrackCancel, Nothing, msg)


            pProgDialog2.HideDialog()
            pTrackCancel = Nothing

            ' The view is refreshed before any message, so results drawn by the batch run show
            ' even when msg reports a problem.
            ApConfigWork.apProgMgr.pMxDoc.ActiveView.Refresh()

            ' msg takes precedence; sOutputWshed is shown only when msg is empty, and when both
            ' are empty no box appears.
            If msg <> "" Then
                MsgBox(msg, MsgBoxStyle.OkOnly, m_caption)
            ElseIf sOutputWshed <> "" Then
                MsgBox(sOutputWshed, MsgBoxStyle.OkOnly, m_caption)
            End If

        Catch ex As Exception
            If Not pProgDialog2 Is Nothing Then pProgDialog2.HideDialog()
            MsgBox(ex.Message, MsgBoxStyle.Critical, m_caption)
        Finally
            ' Finally runs on every exit from the Try, including the early Exit Sub paths, so the
            ' cursor reference is always released.
            m_mousecursor = Nothing
        End Try

    End Sub

End Class
