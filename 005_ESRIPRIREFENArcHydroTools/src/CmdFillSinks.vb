Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' ArcMap command that fills sinks in a DEM into a HydroDEM raster. It can fill all sinks or only
''' those up to a limit, and can optionally use the deranged polygons.
''' </summary>
<ComClass(CmdFillSinks.ClassId, CmdFillSinks.InterfaceId, CmdFillSinks.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdFillSinks")> _
Public Class CmdFillSinks
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Keep these GUIDs fixed; the registry key is built from ClassId.
    ''' </summary>
    Public Const ClassId As String = "292bfcd0-f5ac-4c54-9681-ea50c5cde1e6"

    Public Const InterfaceId As String = "07585621-a9e9-487b-9281-4ca6fd1e34b0"
    Public Const EventsId As String = "37899b89-4523-43e4-90d5-1a706b17acc9"
    Private m_application As IApplication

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
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Sub New()
        MyBase.New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Fill Sinks"
            m_message = "Fill sinks in a DEM"
            m_toolTip = "Fill Sinks"
            m_name = Me.GetType.Name
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The command is enabled only in ArcMap, and the configuration is loaded only when it is
    ''' enabled.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook
            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            ' First check if XML is initialized. Don't load FrameworkApp (ApF.xml) it has conflict with Solid hydro
            If m_enabled = True Then
                If (ApConfig.XMLLoaded("ArcHydroTools.xml") = False) Then
                    ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If

        End If
    End Sub
    Public Overrides Sub OnClick()
        Dim sMsg As String
        Dim sForm As String
        Dim iRet As Integer
        Dim pApLayers As ApLayers
        Dim bFillAll As Boolean
        Dim dFillLimit As Double
        Dim bUseIsSink As Boolean

        Try
            ' First check if XML is initialized. Don't load FrameworkApp (ApF.xml) it has conflict with Solid hydro
            If (ApConfig.XMLLoaded("ArcHydroTools.xml") = False) Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
            End If


            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Return
            End If

            ' find the list of layers (DEM, DerangedPoly, HydroDEM)
            sForm = ""
            pApLayers = New ApLayers
            ' The fill options come back ByRef from the form. If layer selection fails, they keep
            ' their defaults of False, 0 and False, but the command returns before using them.
            iRet = FindLayersR(pApLayers, bFillAll, dFillLimit, bUseIsSink, sForm)
            If iRet <> 0 Then
                If iRet = 1 Then
                    Return
                Else
                    ApConfigG.ShowMessage(sForm, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                    Return
                End If
            End If

            ' start create new objects
            Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
            pTrackCancel = New ESRI.ArcGIS.Display.CancelTracker

            Dim pProgDlgFact As IProgressDialogFactory
            pProgDlgFact = New ProgressDialogFactory
            Dim pStepProgressor As IProgressDialog2
            pStepProgressor = pProgDlgFact.Create(pTrackCancel, 0)

            With pStepProgressor
                .Description = "Filling sinks..."
                .Title = m_caption
                .Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral
                .CancelEnabled = True
            End With

            ' fill in all sinks or within the given range
            Try
                ArcHydroOp.FillSinks(pApLayers, bUseIsSink, bFillAll, dFillLimit, pTrackCancel, Nothing, sMsg)
            Finally
                pStepProgressor.HideDialog()
            End Try
            pTrackCancel = Nothing

            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                Return
            End If

            'save it to the map
            Dim fLayer As ApLayer
            Dim pGpUtil As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
            Dim pOutRD As ESRI.ArcGIS.Geodatabase.IRasterDataset

            ' Must match the output tag created in FindLayersR. The result is a raster dataset,
            ' not a feature class.
            fLayer = pApLayers.GetApLayerByTagName("HydroDEM")
            pGpUtil = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            pOutRD = pGpUtil.OpenRasterDatasetFromString(fLayer.FullDataPathFC)
            ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, pOutRD, fLayer.Name, False, False)
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, fLayer, False)

            ' sucessfully! 
            MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Return codes are the same as in the drainage point command. The fill options are set only on
    ''' success.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef fillAll As Boolean, ByRef fillLimit As Double, ByRef useIsSink As Boolean, ByRef sMsg As String) As Integer
        'Description:find DEM, DerangedPoly and HydroDEM layers and read the fill options
        'Argument_in: cApLayers as ApLayers, if Nothing, create a new one, return it
        '             sMsg as String for error message
        'Argument_out:fillAll, fillLimit, useIsSink from the form
        'Return:     0: Success
        '            1: Cancel by user
        '           >1: Error message in sMsg
        Dim lTime1 As Long
        Dim cApLayer As ApLayer
        Dim pApMxdoc As ApProgworkMgr
        Dim iUseCustForm As Integer
        Dim pForm As FormFillSinks

        lTime1 = Now().Ticks   ' take current time in ticks
        FindLayersR = 0        ' nothing wrong
        ' This is fixed at 1, so FormFillSinks is always shown and always supplies the options
        ' read below.
        iUseCustForm = 1
        Try
            '   find layers
            pApMxdoc = ApConfigWork.apProgMgr
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If
            ' grid or fgdb: DEM
            cApLayer = cApLayers.Create("DEM", True)
            ' add to the Layers collection (both apLayer and apdataset are added)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' fgdb or shp: DerangedPoly
            cApLayer = cApLayers.Create("DerangedPoly", True)
            ' The deranged polygon layer is optional and may be left unset on the form.
            cApLayer.AllowNull = True
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' grid or featureclass :HydroDEM
            cApLayer = cApLayers.Create("HydroDEM", False)
            ' The HydroDEM output may not exist yet, so the form is allowed to create it.
            cApLayer.CanCreate = ApLayer.ApLayerCreation.ApLayerCreationAlways
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' Ask for option first
            Dim iUseDescName As Integer = 1
            Dim pApForm As ApForm = Nothing
            If iUseCustForm = 0 Then
                pApForm = Nothing
            Else
                pApForm = New FormFillSinks
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If
            FindLayersR = ApConfig.FindApLayers(cApLayers, ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), sMsg, m_caption, ApConfig.getExePath & ApConfigAHT.helpFileName, m_caption, 1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, pApForm, 1)
            ' Cancel is detected from the form's flag, whatever FindApLayers returned, and
            ' reported as 1.
            If Not pApForm Is Nothing AndAlso pApForm.bCancelled Then
                FindLayersR = 1
                Return FindLayersR
            End If

            ' This cast relies on iUseCustForm being 1. With 0, pApForm is Nothing, and reading the
            ' controls would raise an exception that is caught as error 2.
            pForm = CType(pApForm, FormFillSinks)
            fillAll = pForm.radFillAll.Checked
            ' Non-numeric text leaves fillLimit unchanged, so "abc" gives the caller's 0 while
            ' "2.5" gives 2.5. IsNumeric and CDbl both follow the current culture.
            If IsNumeric(pForm.txtFillLimit.Text) Then
                fillLimit = CDbl(pForm.txtFillLimit.Text)
            End If
            useIsSink = pForm.chkUseIsSink.Checked

        Catch ex As Exception
            ' There is no Return here. The function falls through the Finally block and returns 2.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        Finally
            pForm = Nothing
        End Try
    End Function


End Class
