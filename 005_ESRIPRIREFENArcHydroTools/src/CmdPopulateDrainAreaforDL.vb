' Adds an ArcMap command that fills the DRAINAREA values of drainage lines by passing three
' resolved layers to ArcHydroOp.PopulateDrainAreaforDrainageLine. OnClick checks that the
' framework and the ArcHydroTools.xml config are loaded and that the document is saved.
' FindLayersR then builds the DrainageLine, Catchment and AdjointCatchment specifications and
' resolves them against the map. Only when that lookup returns 0 does the population run, behind a
' cancellable progress dialog, after which either the operation's message or a success notice is
' shown.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ApConfig = ESRI.PRIREFEN.ApHydro.ApConfig

<Guid("94286bc9-362b-4e31-9fa2-0ee649633403"), _
 ClassInterface(ClassInterfaceType.None), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdPopulateDrainAreaforDL")> _
Public Class CmdPopulateDrainAreaforDL
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.

    Public Const ClassId As String = "94286bc9-362b-4e31-9fa2-0ee649633403"
    Public Const InterfaceId As String = "f0abfc94-f77c-480b-9331-dab9c576f5ae"
    Public Const EventsId As String = "aec89f68-1fb5-47b3-b44f-7274b9d6e239"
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

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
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
    ''' The hook stored by OnCreate; OnClick needs it for the framework check and the saved-document
    ''' check.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        Try
            MyBase.m_category = "Arc Hydro Tools"
            MyBase.m_caption = "Populate DrainArea for Drainage Line"
            MyBase.m_message = "Populate DrainArea for Drainage Line"
            MyBase.m_toolTip = "Populate DrainArea for Drainage Line"
            MyBase.m_name = MyBase.GetType.Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''Overriding the ESRI.ArcGIS.ADF.BaseClasses.BaseCommand.OnCreate
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' A Nothing hook returns at once; otherwise the command is enabled only inside ArcMap.
        If hook Is Nothing Then Exit Sub
        m_application = hook
        If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If


    End Sub
    ''' <summary>
    ''' pApLayers starts as Nothing; FindLayersR takes it ByRef, creates and fills the collection,
    ''' and hands it back for the population step.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApLayers As ApLayers
        Dim sMsg As String
        Dim nRtn As Integer


        Try

            If ApConfig.ApFrameworkLoaded(m_application, False, MyBase.GetType.ToString) Then
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                End If

                ' The command stops before any layer lookup unless IsDocumentSaved returns True.
                If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", MyBase.m_caption, False) Then

                Else
                    Exit Sub
                End If


            Else
                Exit Sub
            End If


            ' Logs only when bit 2 of the debug level is set, e.g. at level 2 or 3 but not at 1 or
            ' 4.
            If ApConfigBasic.ProgDebugLevel And 2 Then
                ApConfig.Write2Log(MyBase.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
            End If

            sMsg = ""
            nRtn = FindLayersR(pApLayers, sMsg)

            ' 1 ends quietly, 0 runs the population, and any other code, including 2 from an
            ' exception in FindLayersR, shows sMsg.
            Select Case nRtn
                Case 1
                Case 0
                    Dim nCnt As Integer
                    Dim pTrackCancel As ITrackCancel
                    Dim pProgressDialogFactory As IProgressDialogFactory
                    Dim pProgressDialog2 As IProgressDialog2
                    Dim sMsg0 As String
                    ' The same CancelTracker drives the dialog, whose cancel button is enabled,
                    ' and is passed to the operation; HideDialog sits in Finally so the dialog
                    ' closes even when the operation throws.
                    pTrackCancel = New CancelTracker
                    pProgressDialogFactory = New ProgressDialogFactory
                    pProgressDialog2 = pProgressDialogFactory.Create(pTrackCancel, 0)
                    pProgressDialog2.Description = "Populating DrainArea for drainage lines..."
                    pProgressDialog2.Title = MyBase.m_caption
                    pProgressDialog2.Animation = esriProgressAnimationTypes.esriProgressSpiral
                    pProgressDialog2.CancelEnabled = True

                    Try
                        nCnt = ArcHydroOp.PopulateDrainAreaforDrainageLine(pApLayers, pTrackCancel, Nothing, sMsg0)
                    Finally
                        pProgressDialog2.HideDialog()
                    End Try
                    pTrackCancel = Nothing

                    ' A count of exactly 20000 ends the command with no message box.
                    If nCnt = 20000 Then Exit Sub

                    ' A non-empty message from the operation is shown in place of the success
                    ' notice.
                    If sMsg0 <> "" Then
                        MsgBox(sMsg0, MsgBoxStyle.OkOnly, MyBase.m_caption)

                    Else
                        MsgBox(MyBase.m_caption & " successfully completed.", MsgBoxStyle.OkOnly, MyBase.m_caption)
                    End If


                Case Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
            End Select


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try

    End Sub
    ''' <summary>
    ''' Declares the three layers and their fields, then resolves them through FindApLayers; returns
    ''' its code, or 2 with a "FindLayers,-192" message when an exception is thrown.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim nRtn As Integer = 0

        Dim iUseCustForm As Integer = 0
        Try

            Dim pApProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            Dim pApLayer As ApLayer
            Dim pApField As ApField
            Dim pApFields As ApFields

            '-----------------------------------------------------------------
            If cApLayers Is Nothing Then cApLayers = New ApLayers

            ' When the caller passed Nothing, a new collection was created just above, and because
            ' cApLayers is ByRef it replaces the caller's variable. Each layer is added under its
            ' tag.
            pApLayer = cApLayers.Create("DrainageLine", True)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
                ' DRAINAREA is the only field declared CreateIfNotExist, on both DrainageLine and
                ' Catchment; the key fields are declared MustExist.
                pApField = .Create("DRAINAREA", ApField.ApFieldMustExist.CreateIfNotExist, esriFieldType.esriFieldTypeDouble)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("Catchment", True)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("GRIDID", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINAREA", ApField.ApFieldMustExist.CreateIfNotExist, esriFieldType.esriFieldTypeDouble)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = cApLayers.Create("AdjointCatchment", True)
            With pApLayer.Fields
                pApField = .Create("GRIDID", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
            End With
            ' With all three specifications added, FindApLayers resolves them using the
            ' ArcHydroTools.xml config node, the caption as title and the help file; unlike the
            ' watershed removal command, it passes 1 rather than 0 as the seventh argument.
            cApLayers.Add(pApLayer, pApLayer.TagName)

            '------------------------------------------------------
            nRtn = ApHydro.ApConfig.FindApLayers(cApLayers, ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), sMsg, _
                                                 m_caption, ApConfig.getExePath & ApConfigAHT.helpFileName, m_caption, 1, _
                                                      iUseCustForm, 1, 5, 100, 60, 0.8, 1, Nothing, 1)


        Catch ex As Exception
            ' The exception text goes back in sMsg, and OnClick shows it because 2 falls into its
            ' Case Else.
            nRtn = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        Return nRtn

    End Function
End Class
