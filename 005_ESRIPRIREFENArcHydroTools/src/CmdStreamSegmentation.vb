' Adds an ArcMap command that builds a stream link grid from flow direction and stream grids, with
' optional sink inputs. OnCreate enables the command only inside ArcMap and loads the
' ArcHydroTools.xml configuration. OnClick checks the Spatial Analyst license and resolves the
' layers through FindLayersR. It then runs ArcHydroOp.StreamSegmentation behind a cancelable
' progress dialog and adds the resulting StreamLink raster to the map. The ApLayers collection
' filled by FindLayersR carries the layer paths from lookup to the operation and then to the final
' map step. m_application, set in OnCreate, is what OnClick passes to ApConfig.init.
Imports System
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ESRI.PRIREFEN.ApFramework

<ComClass(CmdStreamSegmentation.ClassId, CmdStreamSegmentation.InterfaceId, CmdStreamSegmentation.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdStreamSegmentation")> _
Public Class CmdStreamSegmentation
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These GUIDs provide the COM identity for this class and its COM interfaces.
    Public Const ClassId As String = "d3c6a49d-d85a-4231-9116-f9481b1058f8"
    Public Const InterfaceId As String = "c5593278-d8cb-4478-ba7e-8049e4c69203"
    Public Const EventsId As String = "f9f3428e-76d4-48de-a7ca-4788dc1a6ff6"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called by COM registration so the class is entered in ArcMap's command category as well as
    ''' registered as a COM class.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, so a GUID g yields the
        ' key HKEY_CLASSES_ROOT\CLSID\{g}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Host application received in OnCreate; it stays Nothing until the framework calls OnCreate
    ''' with a non-null hook.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Stream Segmentation"
            m_message = "Determine stream segment grid"
            m_toolTip = "Stream Segmentation"
            ' Taken from the runtime type, so the command name always equals the class name.
            m_name = Me.GetType.Name
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing hook leaves both m_application and m_enabled untouched.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook

            'Disable if it is not Map
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
            If m_enabled Then
                ' The XMLLoaded guard means the shared configuration is read once, whichever Arc
                ' Hydro command is created first.
                If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim sMsg As String

        Try
            ' The check is repeated here so the click still has configuration if it was not loaded
            ' when the command was created.
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            ' Tests bit 2 of the debug level: a level of 2 or 3 logs, but a level of 0 or 1 does
            ' not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)

            ' sMsg starts as Nothing; in VB, Nothing compares equal to "", so only a non-empty
            ' message from the license check stops the command.
            Call RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Return
            End If

            'first find the dependent layers
            Dim sFindMsg As String = ""
            Dim iRes As Integer

            Dim cApLayers As New ApLayers
            ' A result of 0 continues; 1 exits silently; any other value shows the lookup message
            ' and exits.
            iRes = FindLayersR(cApLayers, sFindMsg)
            If (iRes <> 0) Then
                If iRes = 1 Then
                    Exit Sub
                Else
                    ApConfigG.ShowMessage(sFindMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                    Exit Sub
                End If
            End If

            ' The same tracker is given to the progress dialog and the operation, so CancelEnabled
            ' lets the dialog's Cancel button reach the running operation.
            Dim track As ITrackCancel = New CancelTracker
            Dim progdialogfact As IProgressDialogFactory = New ProgressDialogFactory
            Dim progdialog2 As IProgressDialog2 = progdialogfact.Create(track, 0)
            progdialog2.Description = "Segmenting streams..."
            progdialog2.Title = m_caption
            progdialog2.Animation = esriProgressAnimationTypes.esriProgressSpiral
            progdialog2.CancelEnabled = True

            ' Finally hides the dialog even when the operation throws; the exception then reaches
            ' the outer Catch and is shown as a message box.
            Try
                ApHydro.ArcHydroOp.StreamSegmentation(cApLayers, track, Nothing, sMsg)
            Finally
                progdialog2.HideDialog()
            End Try
            track = Nothing

            ' The operation reports failure through sMsg, and a non-empty message stops the
            ' command before the raster is added to the map.
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                Return
            End If

            'Add the StreamLink layer to the map
            Dim pApLayer As ApLayer = cApLayers.GetApLayerByTagName("StreamLink")
            Dim pGPUtil As IGPUtilities2 = New GPUtilities

            ' Opens the output raster from its full path string so it can be added to the map
            ' under the layer's Name.
            Dim pRasterDataset As IRasterDataset = pGPUtil.OpenRasterDatasetFromString(pApLayer.FullDataPathFC)
            Call ApHydro.ApConfig.AddRasterDatasetToMap(ApFramework.ApConfigWork.pApp, pRasterDataset, pApLayer.Name, False, False)

            MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try

    End Sub

    ''' <summary>
    ''' Declares two required grids, two inputs that may be null, and one output, then resolves them
    ''' through ApConfig.FindApLayers. It returns that call's code, or 2 with a prefixed message if
    ''' anything throws.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer

        Dim iMmilisec = System.DateTime.Now.Ticks
        'Initialize the FindLayers Methods with ApLayers objClass that was declared externally	
        'Return Values: 0 = No errors ; 1 = do not show anything ; 2 = Give error
        '0 = it finds every layer it just needs to know its available.
        '1 = by selecting only limited layers it can add them to the map
        '2 = can create necessary layer.

        Dim pApLayer As ApLayer
        Dim iUseCustForm As Integer = 0


        Try
            'Continue with the main body of the function
            Dim pApProgM As ApProgressMgr = ApConfigWork.apProgMgr
            ' Because the parameter is ByRef, a collection created here replaces a Nothing
            ' argument for the caller too.
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            'now set the layers

            'required layers
            pApLayer = cApLayers.Create("FlowDirGrid", True)
            ' Each layer is keyed by its TagName, which is the key GetApLayerByTagName uses later
            ' in OnClick.
            cApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = cApLayers.Create("StreamGrid", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = cApLayers.Create("SinkWatershedGrid", True)
            ' AllowNull is set to True on both sink inputs and on neither of the first two grids.
            pApLayer.AllowNull = True
            cApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = cApLayers.Create("SinkLink", True)
            pApLayer.AllowNull = True
            cApLayers.Add(pApLayer, pApLayer.TagName)


            ' The output grid is created with False, unlike the four inputs above, and marked
            ' CanCreateD.
            pApLayer = cApLayers.Create("StreamLink", False)
            pApLayer.CanCreate = ApLayer.ApLayerCreation.CanCreateD
            cApLayers.Add(pApLayer, pApLayer.TagName)


            Dim s2 As String

            ' The caption is used as the find-all message passed to FindApLayers.
            s2 = m_caption
            Dim sConfigXMLFile As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sProcess2Msg As String = m_caption

            ' These fixed layout values go to FindApLayers unchanged; nothing in this method
            ' varies them.
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim cfUserForm As ApForm = Nothing
            ' iUseCustForm is fixed at 0 above, so no user form is built and iUseDescName keeps its
            ' default. The other branches only take effect if that value changes.
            If iUseCustForm = 0 Then
                'do not display UserDlg
                cfUserForm = Nothing
            Else
                'display UserDlg
                cfUserForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' sMsg is passed ByRef, so any message FindApLayers produces reaches OnClick together
            ' with the return code.
            FindLayersR = ApConfig.FindApLayers(cApLayers, sConfigXMLFile, sMsg, s2, sHelpFile, sProcess2Msg,
                                                iVerify, iUseCustForm,
                                                nCols, iGap,
                                                iMinInputWidth, iMinLabelWidth,
                                                dChar2Width, iUseDescName, cfUserForm, 1)

        Catch ex As Exception
            ' Maps any exception to code 2, so OnClick shows the message prefixed with
            ' "FindLayers,-192 " instead of exiting silently.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try


    End Function

End Class
