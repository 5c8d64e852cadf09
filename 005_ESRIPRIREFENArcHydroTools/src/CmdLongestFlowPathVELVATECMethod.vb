Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.WshpTools
Imports ApConfig = ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster


''' <summary>
''' Summary of CmdLongestFlowPathVELVATECMethod.
''' </summary>
<Guid("4d3a7c8e-7659-475d-af40-17a4387947fc"), _
   ClassInterface(ClassInterfaceType.None), _
   ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdLongestFlowPathVELVATECMethod")> _
Public Class CmdLongestFlowPathVELVATECMethod
    Inherits BaseCommand
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM calls this while the assembly is registered; it forwards to the helper that writes the
    ''' ArcMap command category entry for this class.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub


    ''' <summary>
    ''' The doubled braces in the format string produce literal braces, so a GUID g becomes the key
    ''' "HKEY_CLASSES_ROOT\CLSID\{g}", which is the key COM registration creates for the class.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)

        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' ClassId repeats the Guid attribute on the class, so both must be changed together or the
    ''' registered key and the class id no longer agree.
    ''' </summary>
    Public Const ClassId As String = "4d3a7c8e-7659-475d-af40-17a4387947fc"
    Public Const InterfaceId As String = "930b35c7-1ebd-449f-ba2b-90cc0ba6e6cd"
    Public Const EventsId As String = "d501fe3e-a0c4-491c-96f6-d735440941af"

    ''' <summary>
    ''' Set in OnCreate and passed to each framework check in OnClick; it stays Nothing if OnCreate
    ''' received no hook.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        MyBase.New()
        Try
            m_category = "Arc Hydro Tools"
            ' Caption, message, tooltip and name all come from the type name, so renaming the
            ' class changes the text users see and the title of its message boxes.
            m_caption = Me.GetType().Name
            m_message = m_caption
            m_toolTip = m_caption
            m_name = Me.GetType.Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' CType throws if the hook is not an IApplication; the command is enabled only when the host
    ''' is ArcMap, and with a Nothing hook the enabled flag keeps its base value.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim sMsg As String
        'ApplicationRef member variable that stores the reference to the ArcMap Application object. 
        Try
            ' The guards run in this order because the configuration and apProgMgr utilities
            ' depend on the framework being loaded; the configuration file is loaded only when it
            ' is not loaded yet, and an unsaved document ends the command.
            If Not ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then Return
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel)
            If Not apProgMgr.pUtils.IsDocumentSaved(m_application, , m_caption, False) Then Return
            If (ProgDebugLevel And DebugMode.ProgramFlowCheck) = DebugMode.ProgramFlowCheck Then ApConfig.Write2Log((Me.GetType.ToString + " first time chking XMLFILE is loaded=") & ApConfig.XMLLoaded("ArcHydroTools.xml"))

            ' sMsg is still unset here, and in VB an unset string compares equal to "", so the
            ' command continues when the license check leaves the message empty.
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Return
            End If

            sMsg = ""

            ' Answering Yes builds a multi-line report of the application path, executable path,
            ' configuration node names, map document name and path, and the listed configuration
            ' settings, and shows it through the framework's message box.
            sMsg = Me.GetType.Name & ".Click() is to be implemented."
            If MsgBox(sMsg & vbCrLf & "More info?", MsgBoxStyle.YesNo) = vbYes Then
                sMsg = "ApFramework.AppPath=" & ApConfig.AppPath
                sMsg &= vbCrLf & "ExePath=" & ApConfig.getExePath
                sMsg &= vbCrLf & "ConfigFileName=" & "ArcHydroTools.xml"
                sMsg &= vbCrLf & "ConfigNodeName("")=" & ApConfig.ConfigNodeName("")
                sMsg &= vbCrLf & "ConfigNodeName(ApConfigAHT.ConfigNodeName(""ArcHydroTools.xml"")=" & ApConfig.ConfigNodeName("ArcHydroTools.xml")

                sMsg &= vbCrLf & "ApConfigAHT.apProgMgr.pUtils.GetMxdFullName(m_application)=" & apProgMgr.pUtils.GetMxdFullName(m_application)
                sMsg &= vbCrLf & "ApConfigAHT.apProgMgr.pUtils.GetMxdPath(m_application)=" & apProgMgr.pUtils.GetMxdPath(m_application)
                sMsg &= vbCrLf & "ApConfigAHT.apProgMgr.pUtils.GetMxdName(m_application)=" & apProgMgr.pUtils.GetMxdName(m_application)
                sMsg &= vbCrLf & "Configuration=" & apProgMgr.ListConfigSettings()
                apProgMgr.pUtils.ShowMsgBox(sMsg)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Me.m_caption)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 0 when no error occurs, the code from FindApLayers otherwise, or 2 after an
    ''' exception; cApLayers is created when Nothing, and each layer is added under its own tag
    ''' name.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer

        Dim nError As Integer = 0 'Default=no error
        Dim oApLayer As ApLayer
        Dim oApField As ApField
        Dim oUserForm As ApUserForm
        Dim iUseCust As Integer = 0

        Try
            ' Cancel or non-numeric text falls back to 0, the standard form; any number other than
            ' 0 selects a custom form below.
            sMsg = InputBox("Use CustForm? " & vbCrLf & "0=StandardForm" & vbCrLf & "1=UserFormwith ApLayer.Desc" & vbCrLf & "2=UserForm with Form's DESC", _
                "Select input Form Type", 0)
            If Not Integer.TryParse(sMsg, iUseCust) Then iUseCust = 0
            With apProgMgr
                If cApLayers Is Nothing Then cApLayers = New ApLayers
                ' The project point and centroid layers are requested by fixed names, while the
                ' river, DEM, subbasin and HMS layers take their names from the required-name
                ' settings.
                oApLayer = cApLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.eFCBasePointFeatureLayer)
                cApLayers.Add(oApLayer, oApLayer.TagName)

                oApLayer = cApLayers.Create("Centroid", True, ApLayer.ApLayerType.eFCCentroidLayer)
                cApLayers.Add(oApLayer, oApLayer.TagName)

                ';Required layer "RiverLayer" User selected River Layer		River_Bas
                oApLayer = cApLayers.Create(apProgMgr.pReqLayerNames.RiverLayer, True, ApLayer.ApLayerType.eFCBaseLineLayer)
                With oApLayer.Fields
                    ' Both river fields are marked MustExistInput and are added to the river layer
                    ' before that layer is added to the collection.
                    oApField = .Create(apProgMgr.pRequiredFields.IsHead, ApField.ApFieldMustExist.MustExistInput)
                    .Add(oApField, oApField.TagName)
                    oApField = .Create(apProgMgr.pRequiredFields.IsDone, ApField.ApFieldMustExist.MustExistInput)
                    .Add(oApField, oApField.TagName)
                End With
                cApLayers.Add(oApLayer, oApLayer.TagName)

                ';Required layer "TerrainLayer" 				The analysis DEM (albers)
                oApLayer = cApLayers.Create(apProgMgr.pReqLayerNames.DEMLayer, True, ApLayer.ApLayerType.eRasterDEMLayer)
                oApLayer.AllowNull = False
                cApLayers.Add(oApLayer, oApLayer.TagName)
                ' The subbasin layer is requested only with the standard form (choice 0); with
                ' either custom form it is left out of the dialog.
                If iUseCust = 0 Then
                    ';Required layer "SubbasinLayer" User selected SB layer			Subbasins_cl
                    oApLayer = cApLayers.Create(apProgMgr.pReqLayerNames.SubbasinLayer, True, ApLayer.ApLayerType.eFCBaseAreaLayer)
                    cApLayers.Add(oApLayer, oApLayer.TagName)
                End If
                ';Join layer not required  "HMSLinkLayer" Handy for joining differently projected data
                oApLayer = cApLayers.Create(apProgMgr.pReqLayerNames.HMSLinkLayer, False, ApLayer.ApLayerType.SetAtRuntime, ApLayer.ApLayerCreation.CopyType, , , , True, "HMSLink")
                cApLayers.Add(oApLayer, oApLayer.TagName)

                ';Join layer not required  "HMSNodeLayer" Handy for joining differently projected data
                oApLayer = cApLayers.Create(apProgMgr.pReqLayerNames.HMSNodeLayer, False, ApLayer.ApLayerType.SetAtRuntime, ApLayer.ApLayerCreation.CopyType, , , , True, "HMSNode")
                cApLayers.Add(oApLayer, oApLayer.TagName)
            End With
            'Show the FindApLyr dialog.

            Dim sFormCaption As String = "Testing Input Layers."
            ' The help file path is the executable path joined directly to the help file name,
            ' with no separator inserted.
            Dim sInstructFileName As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sCaption As String = m_caption
            Dim iVerify As Integer = 0
            Dim nCols = 1
            Dim iGap As Integer = 5

            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim oForm As ApForm = Nothing
            ' Choice 0 passes no form; any other choice creates an ApUserForm, and only choice 1
            ' sets iUseDescName to 1. For example, typing 5 gives a user form with iUseDescName 0.
            If iUseCust = 0 Then
                oForm = Nothing
            Else
                oForm = New ApUserForm
                If iUseCust = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If
            nError = ApConfig.FindApLayers(cApLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, sFormCaption, sInstructFileName, sCaption, iVerify, iUseCust, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, oForm, 1)

            ' With a custom form, the text box and the two radio-button states are read after the
            ' dialog returns and shown, and then the form is closed.
            If iUseCust > 0 Then
                oUserForm = oForm

                sMsg = "The Text you enntered: " & oUserForm.txtCust.Text
                sMsg &= vbCrLf & "oUserForm.rbAM.Checked " & oUserForm.rbAM.Checked & vbCrLf & "oUserForm.rbPM.Checked " & oUserForm.rbPM.Checked
                MsgBox(sMsg)

                oUserForm.Close()
                oUserForm = Nothing
            End If

        Catch ex As Exception
            ' Any exception is turned into error code 2, with the exception text placed after a
            ' fixed prefix in sMsg.
            nError = 2
            sMsg = "FindLayers,-192 " & ex.Message

        End Try

        Return nError
    End Function

End Class
