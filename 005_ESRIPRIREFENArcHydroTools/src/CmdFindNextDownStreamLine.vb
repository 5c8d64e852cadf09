' Adds an ArcMap command that fills in the next-downstream field of a line feature class by
' running the FindNextDownstreamLine_archydro geoprocessing tool. OnCreate keeps the hook and
' enables the command only in ArcMap. OnClick loads the ArcHydroTools.xml configuration if needed
' and calls FindLayersR, which describes the required Line layer and resolves it through
' ApConfig.FindApLayers. OnClick then passes that layer's feature class path to the tool under a
' cancellable progress dialog. FindLayersR and OnClick share one ApLayers collection, and its Line
' entry must be resolved before the tool runs.
#Region ": Imports"
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Display
Imports System.Windows.Forms
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

#End Region
''' <summary>
''' The Guid repeats ClassId below. ClassInterfaceType.None means COM sees the command only through
''' the interfaces that BaseCommand implements.
''' </summary>
<Guid("d895682a-e9e4-4831-ac8c-e236f3aab2c4"), _
 ClassInterface(ClassInterfaceType.None), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdNextDownStreamIDSameFC")> _
Public Class CmdFindNextDownStreamLine
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, so ArcMap can list the command.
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

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces emit literal braces, so a GUID g gives HKEY_CLASSES_ROOT\CLSID\{g},
        ' the class's CLSID key, which is then filed under the ArcMap commands category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Class Constants"
    ''' <summary>
    ''' ClassId is the same string as the Guid attribute; none of the three identifiers is read
    ''' elsewhere in this class.
    ''' </summary>
    Public Const ClassId As String = "d895682a-e9e4-4831-ac8c-e236f3aab2c4"
    Public Const InterfaceId As String = "17343fd3-fdd4-4b8d-9c2e-dda06698ca05"
    Public Const EventsId As String = "318fac77-1c80-4841-a413-6271cdeba05c"
#End Region

#Region "Class member variables"
    ''' <summary>
    ''' Set in OnCreate from the hook and passed to ApConfig.init in OnCreate and OnClick; it stays
    ''' Nothing if OnCreate got no hook.
    ''' </summary>
    Private m_application As IApplication


#End Region

#Region "Class Construction"

    Public Sub New()
        MyBase.New()
        ' A failure while setting the captions is only traced, so the constructor never throws,
        ' and fields set before the failure keep their values.
        Try
            'Class constructor. Set the Category, Caption, Message, ToolTip and Name.
            MyBase.m_category = "Arc Hydro Tools"
            MyBase.m_caption = "Find Next Downstream Line"
            MyBase.m_message = "Determine NextDownID in a line feature class (based on digitized direction)"
            MyBase.m_toolTip = "Find Next Downstream Line"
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
        ' With no hook the method returns early, leaving m_application Nothing and m_enabled at
        ' the base class value.
        If hook Is Nothing Then
            Exit Sub
        End If

        m_application = hook
        ' Only an ArcMap (IMxApplication) host enables the command; other hosts still store the
        ' hook, but the command stays disabled.
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If

        If m_enabled Then
            ' The XMLLoaded check skips init when the configuration is already loaded.
            If Not ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If
    End Sub


    ''' <summary>
    ''' The Find Next Downstream Line command.
    ''' </summary>
    Public Overrides Sub OnClick()
        ' Declared before the Try so the Catch can hide the dialog when the tool throws after the
        ' dialog was created.
        Dim progDlg As IProgressDialog2 = Nothing
        Try
            ' Repeated here because OnCreate skips this step when it had no hook or the command is
            ' disabled.
            If Not ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If

            'instance the form layers and load them automatically based on the layers list
            If ((ApConfigBasic.ProgDebugLevel And 2) = 2) Then
                ' Bit 2 of ProgDebugLevel turns this log line on; for example, level 3 (binary 11)
                ' logs it and level 1 does not.
                ApHydro.ApConfig.Write2Log(Me.GetType.ToString + " first time chking XMLFILE is loaded=" & ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
            End If

            Dim sMsg As String = ""
            Dim cApLayers As New ApLayers 'All relevant layers

            Dim intRes As Integer = FindLayersR(cApLayers, sMsg)

            ' Code 0 falls through to run the tool, 1 ends quietly, and any other code (2 when
            ' FindLayersR throws) shows the text left in sMsg.
            Select Case intRes
                Case 0

                Case 1 'just return do nothing
                    Return
                Case Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                    Return
            End Select

            ' The same tracker goes to the progress dialog and to gp.Execute, so the dialog's
            ' Cancel button is tied to the running tool.
            Dim trackCancel As ITrackCancel = New CancelTrackerClass
            Dim progDlgFact As IProgressDialogFactory = New ProgressDialogFactoryClass
            progDlg = progDlgFact.Create(trackCancel, 0)
            progDlg.Description = "Populating NextDownID for lines..."
            progDlg.Title = MyBase.m_caption
            progDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            progDlg.CancelEnabled = True

            Dim gp As IGeoProcessor = New GeoProcessorClass
            Dim argArray As IVariantArray

            Dim cApLayer As ApLayer
            ' Looked up by the tag name created in FindLayersR; the tool's only argument is that
            ' layer's full feature class path.
            cApLayer = cApLayers.GetApLayerByTagName("Line")
            argArray = New VarArrayClass
            argArray.Add(cApLayer.FullDataPathFC)

            ' A failing tool raises an exception into the Catch, which hides the dialog and shows
            ' the error instead of the completion box.
            gp.Execute("FindNextDownstreamLine_archydro", argArray, trackCancel)

            progDlg.HideDialog()
            trackCancel = Nothing


            MsgBox(MyBase.m_caption + " successfully completed.", MsgBoxStyle.OkOnly, MyBase.m_caption)

        Catch exc As Exception
            If progDlg IsNot Nothing Then
                progDlg.HideDialog()
            End If
            MsgBox(exc.Message, MsgBoxStyle.OkOnly, MyBase.m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Returns FindApLayers' own code unchanged, or 2 with a message prefixed "FindLayers,-192"
    ''' when anything throws, which OnClick then shows.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        FindLayersR = 0
        Dim cApLayer As ApLayer
        Dim cApField As ApField
        Dim iUseCustForm As Integer = 0

        Try
            Dim oProgMgr = ApConfigWork.apProgMgr
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            ' HYDROID, FROMNODE and TONODE are apMustExist, while NEXTDOWNID is the only one of
            ' the four marked apMustExistCanAdd.
            cApLayer = cApLayers.Create("Line", True)
            With cApLayer.Fields
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.apMustExist)
                .Add(cApField, cApField.TagName)
                cApField = .Create("FROMNODE", ApField.ApFieldMustExist.apMustExist)
                .Add(cApField, cApField.TagName)
                cApField = .Create("TONODE", ApField.ApFieldMustExist.apMustExist)
                .Add(cApField, cApField.TagName)
                cApField = .Create("NEXTDOWNID", ApField.ApFieldMustExist.apMustExistCanAdd)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            Dim iUseDescName As Integer = 1
            Dim oFormApLayers As ApForm = Nothing
            ' iUseCustForm is 0 here, so no form is built, oFormApLayers stays Nothing and iUseDescName
            ' stays 1.
            If iUseCustForm = 0 Then
                oFormApLayers = Nothing
            Else
                oFormApLayers = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            Dim iRetApConnect As Integer = ApHydro.ApConfig.FindApLayers(cApLayers, ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), sMsg, m_caption, ApHydro.ApConfig.getExePath + ApConfigAHT.helpFileName, m_caption, 1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, oFormApLayers, 1)

            FindLayersR = iRetApConnect
        Catch exc As Exception
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & exc.Message
        End Try
    End Function

#End Region
End Class
