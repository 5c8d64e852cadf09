' Adds an ArcMap command that derives a stream grid from a flow accumulation grid using a
' cell-count threshold. A click loads the shared XML configuration and checks for a Spatial
' Analyst license. FindLayersR then describes a FlowAccGrid input and a creatable StreamGrid
' output, and shows FormStreamDefinition through ApConfig.FindApLayers, which also supplies the
' threshold the user typed. ArcHydroOp.StreamDefinition runs with that threshold under a
' cancellable progress dialog. Only if it leaves sMsg empty is the StreamGrid raster opened from
' its path, added to the map and given symbology.
Imports System
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.IO
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.PRIREFEN.ArcHydroTools.CmdUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

<Guid("ed24dbc2-3754-40d9-aa21-04143bfa9978"), ClassInterface(ClassInterfaceType.None), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdStreamDefinition")> Public Class CmdStreamDefinition
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs at COM registration so the command is listed in the ArcMap commands category.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are String.Format escapes, producing
        ' HKEY_CLASSES_ROOT\CLSID\{ed24dbc2-3754-40d9-aa21-04143bfa9978}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region


    '================================================================
    ' GUIDs
    '  ClassId:        ed24dbc2-3754-40d9-aa21-04143bfa9978	
    '  InterfaceId:    8a7d7e3f-0b2e-4c17-97a6-43da380fa96c	
    '  EventsId:       7a4477df-ecf4-4cdf-8a4e-e9d0ef56e992	
    '================================================================
    Public Const ClassId As String = "ed24dbc2-3754-40d9-aa21-04143bfa9978"
    Public Const InterfaceId As String = "8a7d7e3f-0b2e-4c17-97a6-43da380fa96c"
    Public Const EventsId As String = "7a4477df-ecf4-4cdf-8a4e-e9d0ef56e992"

    '================================================================
    'member vars
    '================================================================
    Private m_application As IApplication


#Region "Constructor"

    ''' <summary> 
    ''' Constructor.
    ''' </summary>
    Public Sub New()

        Try

            ' Unlike the literal "Arc Hydro Tools" used by the other commands, the category here
            ' is the assembly's simple name, so renaming the assembly changes it.
            m_category = MyBase.GetType().Assembly.GetName().Name
            m_caption = "Stream Definition"
            m_message = "Determine synthetic stream grid based on a flow accumulation threshold"
            m_toolTip = "Stream Definition"
            m_name = MyBase.GetType.Name 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

        Catch ex As Exception
            ' Only traced, so a failure leaves the command constructible with partly set fields.
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub
#End Region

    ''' <summary> 
    ''' Called when the command is created.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        If Not hook Is Nothing Then

            ' The cast precedes the ArcMap check, so a hook without IApplication throws
            ' InvalidCastException here.
            m_application = CType(hook, IApplication)

            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            If (m_enabled = True) Then
                ' The configuration is loaded only in ArcMap and only if no earlier command has
                ' loaded it.
                If Not ApConfig.XMLLoaded(ApConfigAHT.sXMLFileName) Then ApConfig.init(m_application, ApConfigAHT.sXMLFileName)
            End If

        End If

    End Sub

    ''' <summary> 
    ''' Called when the command is clicked.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim sMsg As String
        Dim iReturn As Integer
        ' Stays 0 unless FindLayersR parses a number from the form, so non-numeric text reaches
        ' StreamDefinition as a threshold of 0.
        Dim numCells As Double

        Try

            ' Repeats the OnCreate load for the cases where OnCreate skipped it: no hook, or a
            ' host that is not ArcMap.
            If Not ApConfig.XMLLoaded(ApConfigAHT.sXMLFileName) Then ApConfig.init(m_application, ApConfigAHT.sXMLFileName)
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded(ApConfigAHT.sXMLFileName))

            ' The license check reports through sMsg; any text stops the command before a layer
            ' dialog opens.
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            Dim sFindMsg As String = ""
            Dim cApLayers As New ApLayers

            iReturn = FindLayersR(cApLayers, numCells, sFindMsg)
            ' Cancel exits quietly; an error with an empty message also exits without telling the
            ' user.
            If iReturn <> enumApFunctionErrorCode.SUCCESS Then
                If iReturn = enumApFunctionErrorCode.CANCELLED Then Exit Sub
                If sFindMsg <> "" Then ApConfigG.ShowMessage(sFindMsg)
                Exit Sub
            End If

            Dim pProgressDialog2 As IProgressDialog2
            Dim pTrackCancel As ITrackCancel = New CancelTracker
            Dim pProgressDialogFactory As IProgressDialogFactory
            pProgressDialogFactory = New ProgressDialogFactory

            ' pTrackCancel is shared with StreamDefinition, so the dialog's Cancel button reaches
            ' the running operation.
            pProgressDialog2 = pProgressDialogFactory.Create(pTrackCancel, 0)
            pProgressDialog2.Description = "Defining streams..."
            pProgressDialog2.Title = m_caption
            pProgressDialog2.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgressDialog2.CancelEnabled = True
            ' HideDialog in the Finally closes the dialog even if StreamDefinition throws; the
            ' outer Catch then shows the error.
            Try
                ArcHydroOp.StreamDefinition(cApLayers, numCells, pTrackCancel, Nothing, sMsg)
            Finally
                pProgressDialog2.HideDialog()
            End Try
            pTrackCancel = Nothing

            ' sMsg was empty after the license check, so any text here came from StreamDefinition,
            ' and the output is then left out of the map.
            If sMsg <> "" Then
                MsgBox(sMsg, , m_caption)
                Exit Sub
            End If

            '----------------------------------------------------------------
            'Step: Display output and apply symbology to the output layer
            '----------------------------------------------------------------
            Dim pApLayerStrmGrid As ApLayer = cApLayers.GetApLayerByTagName("StreamGrid")
            Dim pRDO As IRasterDataset = _
            CType(New GPUtilitiesClass, IGPUtilities2).OpenRasterDatasetFromString(pApLayerStrmGrid.FullDataPathFC)

            ' The raster is added to the map under the layer's Name, then symbolised from the same
            ' ApLayer.
            ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, pRDO, pApLayerStrmGrid.Name, False, False)
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pApLayerStrmGrid, False)

            MsgBox(m_caption & " successfully completed.", , m_caption)

        Catch ex As Exception
            MsgBox(ex.Message, , m_caption)
        End Try

    End Sub

    ''' <summary>
    ''' Describes the flow accumulation input and the stream grid output, binds them through
    ''' FormStreamDefinition, and hands back the threshold in numCells along with SUCCESS, CANCELLED
    ''' or ERROR_CODE.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef numCells As Double, ByRef sMsg As String) As Integer

        Dim iReturn As Integer = enumApFunctionErrorCode.SUCCESS 'Returns,Long: 0=Success; 1=Cancelled; 2=Error. 

        Try
            Dim apProgwMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            ' ByRef, so a collection created here replaces the caller's Nothing.
            If cApLayers Is Nothing Then cApLayers = New ApLayers

            '----------------------------------------------------------------
            ' Input Layers 
            '----------------------------------------------------------------
            Dim pApLayer As ApLayer

            '++++++++++++++++++++++++
            'Raster
            '++++++++++++++++++++++++
            pApLayer = cApLayers.Create("FlowAccGrid", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' The StreamGrid output may be created by the dialog: CanCreate is set to
            ' LAYER_CAN_CREATE after Create, instead of a creation mode being passed to Create.
            pApLayer = cApLayers.Create("StreamGrid", False)
            With pApLayer
                .CanCreate = ApLayer.ApLayerCreation.LAYER_CAN_CREATE
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            '----------------------------------------------------------------
            'Step 2. Find input layers with above information
            '----------------------------------------------------------------
            Dim iUseCustForm As Integer = 1

            Dim sTitle As String = Me.m_caption
            Dim sHelpFileFullPath As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sDlgCaption As String = Me.m_caption
            Dim iVerify As Integer = enumApLayerFindMode.VIEW_NONFC_DB_ONLY
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1

            Dim frm As ApForm = Nothing
            If iUseCustForm = 0 Then
                frm = Nothing
            Else
                ' iUseCustForm is 1, so a FormStreamDefinition is always built and iUseDescName
                ' stays 1; the later cast to read txtNumCells depends on this.
                frm = New FormStreamDefinition
                If iUseCustForm = 1 Then iUseDescName = 1 Else iUseDescName = 0
            End If
            iReturn = ApConfig.FindApLayers(cApLayers, ApConfigWork.GetConfigNodeName(ApConfigAHT.sXMLFileName), sMsg, sTitle, _
                                            sHelpFileFullPath, sDlgCaption, iVerify, iUseCustForm, nCols, _
                                            iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, frm, enumApFunctionErrorCode.GPTOOL)
            ' Cancellation is read from the form and overrides whatever FindApLayers returned;
            ' Exit Try skips reading the threshold and falls through to Return.
            If frm.bCancelled = True Then
                iReturn = enumApFunctionErrorCode.CANCELLED
                Exit Try
            End If
            Dim sNumCells As String
            sNumCells = CType(frm, FormStreamDefinition).txtNumCells.Text
            ' CLng rounds halves to even, so "2.5" gives 2 and "3.5" gives 4. A value outside the
            ' Long range throws and becomes ERROR_CODE, and non-numeric text leaves numCells
            ' unchanged.
            If IsNumeric(sNumCells) Then numCells = CLng(sNumCells)

        Catch ex As Exception
            ' Exceptions, including a failed threshold conversion, become ERROR_CODE with the
            ' prefixed message that OnClick shows.
            iReturn = enumApFunctionErrorCode.ERROR_CODE
            sMsg = "FindLayers,-192 " & ex.Message
        Finally

        End Try

        Return iReturn

    End Function

End Class
