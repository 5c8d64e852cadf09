' Adds an ArcMap command that builds the Arc Hydro geometric network from drainage lines,
' catchments and drainage points. OnCreate enables it only in ArcMap. OnClick loads
' ArcHydroTools.xml if needed and calls FindLayersR, which declares five layers with their fields,
' resolves them through ApConfig.FindApLayers with a FormHydroNetworkGeneration, and reads the
' network name typed in that form. OnClick then passes the resolved layers and the name to
' ArcHydroOp.GenerateHydroNetwork under a cancellable progress dialog. Depending on what that call
' hands back, it shows an error caption, stops silently, or reports success.
#Region "Imports"
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Display
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
#End Region
''' <summary>
''' The Guid equals ClassId below, and ClassInterfaceType.None exposes the command to COM only
''' through the interfaces BaseCommand implements.
''' </summary>
<Guid("6dd12006-16c3-4921-8168-f332e230885e"), _
 ClassInterface(ClassInterfaceType.None), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdHydroNetworkGeneration")> _
Public Class CmdHydroNetworkGeneration
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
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

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces produce literal braces, giving the key
        ' HKEY_CLASSES_ROOT\CLSID\{guid}, which MxCommands.Register files under the ArcMap
        ' commands category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Class Constants"
    Public Const ClassId As String = "6dd12006-16c3-4921-8168-f332e230885e"
    Public Const InterfaceId As String = "6d775a10-16aa-4ff0-8fbe-9f5875477ae7"
    Public Const EventsId As String = "cd13c9f9-6602-4ed5-9b16-0401c64b0196"
#End Region

#Region "Class member variables"
    ''' <summary>
    ''' Stays Nothing when OnCreate got no hook; ApConfig.init receives it in OnCreate and again in
    ''' OnClick.
    ''' </summary>
    Private m_application As IApplication
#End Region

#Region "Class Construction"

    Public Sub New()
        MyBase.New()
        ' Construction only traces failures, so creating the command never throws.
        Try
            'Class constructor. Set the Category, Caption, Message, ToolTip and Name.
            MyBase.m_category = "Arc Hydro Tools"
            MyBase.m_caption = "Hydro Network Generation"
            MyBase.m_message = "Generate default Arc Hydro geometric network"
            MyBase.m_toolTip = "Hydro Network Generation"
            m_name = Me.GetType().Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

#End Region

#Region "Overridden Class Methods"
    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' An absent hook leaves the command with no application and m_enabled at its base class
        ' value.
        If hook Is Nothing Then
            Exit Sub
        End If

        m_application = hook
        ' Any host other than ArcMap keeps the hook but leaves the command disabled.
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
        If m_enabled Then
            ' init runs only when XMLLoaded reports that ArcHydroTools.xml is not loaded yet.
            If Not ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Hydro Network Generation command.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            ' Checked again because OnCreate skips loading when it had no hook or the command is
            ' disabled.
            If Not ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If

            'instance the form layers and load them automatically based on the layers list
            If ((ApConfigBasic.ProgDebugLevel And 2) = 2) Then
                ' Logged only when bit 2 is set in ProgDebugLevel, e.g. level 2 or 3 but not level
                ' 1.
                ApHydro.ApConfig.Write2Log(Me.GetType.ToString + " first time chking XMLFILE is loaded=" & ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
            End If

            Dim intRes As Integer
            Dim sMsg As String = ""
            Dim cApLayers As New ApLayers
            ' Set only by FindLayersR from the form's txtNetworkName; on any nonzero result
            ' OnClick returns before using it.
            Dim networkName As String

            ' Code 0 continues, 1 (including a cancelled form) returns quietly, and any other code
            ' shows sMsg.
            intRes = FindLayersR(cApLayers, networkName, sMsg)
            Select Case intRes
                Case 0

                Case 1 'just return do nothing
                    Return
                Case Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                    Return
            End Select

            ' The dialog and GenerateHydroNetwork share this tracker, so the operation can see the
            ' dialog's Cancel button.
            Dim trackCancel As ITrackCancel = New CancelTrackerClass
            Dim progDlgFact As IProgressDialogFactory = New ProgressDialogFactoryClass
            Dim progDlg As IProgressDialog2 = progDlgFact.Create(trackCancel, 0)
            progDlg.Description = "Generating HydroNetwork..."
            progDlg.Title = MyBase.m_caption
            progDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            progDlg.CancelEnabled = True

            Dim sDlgCaption As String
            Dim iRet As Integer
            ' The inner Try/Finally hides the dialog even when GenerateHydroNetwork throws; the
            ' exception then reaches the outer Catch and is shown as a message box.
            Try
                iRet = ApHydro.ArcHydroOp.GenerateHydroNetwork(cApLayers, networkName, 0, ApConfigBasic.ProgDebugLevel, trackCancel, Nothing, sDlgCaption)
            Finally
                progDlg.HideDialog()
            End Try
            trackCancel = Nothing

            ' A non-empty sDlgCaption becomes the only message and skips the completion box. An
            ' unset caption (Nothing) compares equal to "" in VB, so it counts as empty.
            If sDlgCaption <> "" Then
                MsgBox(sDlgCaption, , MyBase.m_caption)
                Return
            End If
            If iRet <> 0 Then
                ' A result of 20000 ends the command with no message at all.
                If iRet = 20000 Then
                    Return
                End If
            End If
            MsgBox(MyBase.m_caption + " successfully completed.", MsgBoxStyle.OkOnly, MyBase.m_caption)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, MyBase.m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Declares the layers the network build needs, lets FindApLayers match them through the custom
    ''' form, and returns its code. It forces 1 on a cancelled form and returns 2 with a
    ''' "FindLayers,-192" message on any exception.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef networkName As String, ByRef sMsg As String) As Integer
        FindLayersR = 0
        Dim cApLayer As ApLayer
        Dim cApField As ApField
        ' iUseCustForm is 1, so a FormHydroNetworkGeneration is built and shown (iUseDescName 1). The
        ' network name is read from that form, so with iUseCustForm 0 the form would be Nothing, reading
        ' txtNetworkName would throw, and the Catch would return 2.
        Dim iUseCustForm As Integer = 1
        Dim frmHydroNetwork As FormHydroNetworkGeneration

        Try
            Dim oProgMgr = ApConfigWork.apProgMgr
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            ' Field rules differ by layer: NEXTDOWNID is apMustExist on DrainageLine but
            ' apMustExistCanAdd on Catchment, and GRIDID is apMustExist on all three input layers.
            cApLayer = cApLayers.Create("DrainageLine", True)
            With cApLayer.Fields
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.apMustExist)
                .Add(cApField, cApField.TagName)
                cApField = .Create("GRIDID", ApField.ApFieldMustExist.apMustExist)
                .Add(cApField, cApField.TagName)
                cApField = .Create("NEXTDOWNID", ApField.ApFieldMustExist.apMustExist)
                .Add(cApField, cApField.TagName)
                cApField = .Create("DRAINID", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            cApLayer = cApLayers.Create("Catchment", True)
            With cApLayer.Fields
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.apMustExist)
                .Add(cApField, cApField.TagName)
                cApField = .Create("GRIDID", ApField.ApFieldMustExist.apMustExist)
                .Add(cApField, cApField.TagName)
                cApField = .Create("NEXTDOWNID", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("JUNCTIONID", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' DrainagePoint's HYDROID is apMustExistCanAdd, unlike the required HYDROID on
            ' DrainageLine and Catchment.
            cApLayer = cApLayers.Create("DrainagePoint", True)
            With cApLayer.Fields
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("GRIDID", ApField.ApFieldMustExist.apMustExist)
                .Add(cApField, cApField.TagName)
                cApField = .Create("DRAINID", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("JUNCTIONID", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' The edge and junction layers pass False, a geometric network layer type and
            ' apCanCreateLoadTo, and every field on them is apMustExistCanAdd, unlike the three
            ' input layers created with True.
            cApLayer = cApLayers.Create("HydroEdge", _
                                        False, _
                                        ApLayer.ApLayerType.apGeoNetEdge, _
                                        ApLayer.ApLayerCreation.apCanCreateLoadTo)
            With cApLayer.Fields
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("DRAINID", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("FTYPE", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("FLOWDIR", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("EDGETYPE", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("ENABLED", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' HydroJunction declares eight fields, all apMustExistCanAdd; it is the last layer
            ' added before the lookup.
            cApLayer = cApLayers.Create("HydroJunction", _
                                        False, _
                                        ApLayer.ApLayerType.apGeoNetJunction, _
                                        ApLayer.ApLayerCreation.apCanCreateLoadTo)
            With cApLayer.Fields
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("NEXTDOWNID", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("FTYPE", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("SCHEMAROLE", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("ANCILLARYROLE", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("ENABLED", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("JUNCTION_PLACEMENT_DESC", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
                cApField = .Create("HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            Dim iUseDescName As Integer = 1
            Dim oFormApLayers As ApForm = Nothing
            If iUseCustForm = 0 Then
                oFormApLayers = Nothing
            Else
                ' This one form instance is both the ApForm handed to FindApLayers and,
                ' afterwards, the source of the network name.
                oFormApLayers = New FormHydroNetworkGeneration
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            'need to set flag to true or else layer wont have data open properly
            'need to also set gnratt and nettype as required else ApHydroGeoNet layer is generated!!!
            Dim iRetApConnect As Integer = ApHydro.ApConfig.FindApLayers(cApLayers, ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), sMsg, m_caption, ApHydro.ApConfig.getExePath + ApConfigAHT.helpFileName, m_caption, 1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, oFormApLayers, 1)
            ' A cancelled form replaces FindApLayers' code with 1 so OnClick returns quietly; Exit
            ' Function still runs the Finally block.
            If Not IsNothing(oFormApLayers) Then
                If oFormApLayers.bCancelled Then
                    iRetApConnect = 1
                    FindLayersR = iRetApConnect
                    Exit Function
                End If
            End If
            ' The cast holds because oFormApLayers is always a FormHydroNetworkGeneration when
            ' iUseCustForm is nonzero.
            frmHydroNetwork = oFormApLayers
            ' Read whatever code FindApLayers returned; when that code is nonzero, OnClick returns
            ' before using the name.
            networkName = frmHydroNetwork.txtNetworkName.Text

            FindLayersR = iRetApConnect
        Catch exc As Exception
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & exc.Message
        Finally
            ' Runs on every exit path, including the cancel exit and the Catch, and clears only
            ' this local form reference; oFormApLayers is left as it is.
            frmHydroNetwork = Nothing
        End Try
    End Function

#End Region
End Class
