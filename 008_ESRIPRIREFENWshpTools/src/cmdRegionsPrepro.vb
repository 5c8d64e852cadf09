' ArcMap command that runs the regions preprocessing step. OnCreate keeps the application and
' enables the command only inside ArcMap. OnClick checks that the framework and its configuration
' are loaded and that the document is saved. FindLayersR then describes the three inputs needed
' and lets the framework resolve them, and PreprocessRegions runs on the resolved layers. The
' outcome or error text appears in a message box titled with the command caption.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' Inherits the ADF BaseCommand, so ArcMap can host the class as a toolbar command; the ProgId is
''' its COM creation name.
''' </summary>
<ComClass(CmdRegionsPrepro.ClassId, CmdRegionsPrepro.InterfaceId, CmdRegionsPrepro.EventsId), ProgId("ESRI.PRIREFEN.WshpTools.CmdRegionsPrepro")> _
Public Class CmdRegionsPrepro
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' Fixed COM identities; the class GUID is also the key written under CLSID during category
    ''' registration.
    ''' </summary>
    Public Const ClassId As String = "01c0c299-be99-4078-8ab8-9225667d7844"
    Public Const InterfaceId As String = "9bb6248e-0d06-48fa-b044-0b4c742abbbf"
    Public Const EventsId As String = "fc0b8b72-acc2-4984-89f3-6caf81340466"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Run during COM registration to add the class to the ArcMap commands category. ComVisible
    ''' False keeps the method off the COM interface.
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

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal braces in String.Format, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{guid} with the class GUID in the middle.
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

    Private m_application As IApplication

    ''' <summary>
    ''' Fills BaseCommand's display members. The caption also serves as status message, tooltip and
    ''' title of every message box, and m_name is the class name.
    ''' </summary>
    Public Sub New()
        Try
            Me.m_category = "ESRI.PRIREFEN.WSHPTools"
            Me.m_caption = "Regions Prepro"
            Me.m_message = Me.m_caption
            Me.m_toolTip = Me.m_caption
            Me.m_name = Me.GetType.Name

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' hook is the hosting application. Any host other than ArcMap disables the command, and a
    ''' Nothing hook leaves m_enabled as it was.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)
            ' Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    Public Overrides Sub OnClick()
        Dim msg As String
        Dim Cls As String = ""
        Try

            ' Each guard exits without running: the framework must be loaded, and the XML
            ' configuration is loaded on first use if needed.
            If ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) = False Then Exit Sub
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.initConfig("ArcHydroTools.xml", True, _
                                "Ap", ApConfigBasic.ProgDebugLevel, "")
            End If
            ' The command stops unless the map document has been saved.
            If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) = False Then Exit Sub
            ' Bit test on the debug level: level 3 gives 3 And 2 = 2 and logs, while level 4 gives
            ' 0 and does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & _
                                      CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
            End If

            Dim cApLayers As ApLayers
            ' A result of 0 continues and 1 stops silently; any other value shows Cls, which
            ' FindLayersR filled with its message.
            Dim idebug As Integer = FindLayersR(cApLayers, Cls)
            If idebug <> 0 Then
                If idebug = 1 Then
                    Exit Sub
                Else
                    ApConfigG.ShowMessage(Cls, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                    Exit Sub
                End If
            End If
            ApConfigWSHP.PreprocessRegions(ApConfigWork.apProgMgr, cApLayers, msg, m_caption)

            ' msg is Nothing if never assigned. In Visual Basic, Nothing compares equal to "", so
            ' that case shows the success message.
            If msg <> "" Then
                MsgBox(msg, Title:=m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", Title:=m_caption)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, Title:=m_caption)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the layer specifications and returns FindApLayers' result, or 2 with sMsg set when
    ''' building them throws.
    ''' </summary>
    Private Function FindLayersR( _
  ByRef cApLayers As ApLayers, _
  ByRef sMsg As String) As Integer
        Dim iDebug As Integer = 0
        Dim pApLayer As ApLayer
        Dim pField As ApField
        Dim iUseCustForm As Integer = 0

        Try
            Dim pAppProgmgr As ApProgworkMgr = ApConfigWork.apProgMgr

            If cApLayers Is Nothing Then cApLayers = New ApLayers
            ' RegionGrid must be a raster layer. CUPolygon requires a NAME field (E_Yes).
            ' HUCRegionTable may be created or appended to, and its four fields are only checked
            ' (E_Check).
            pApLayer = cApLayers.Create("RegionGrid", True)
            pApLayer.LayerType = ApLayer.ApLayerType.RasterLayer
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("CUPolygon", True)
            With pApLayer.Fields
                pField = .Create("NAME", ApField.ApFieldMustExist.E_Yes)
                .Add(pField, pField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("HUCRegionTable", False, _
            ApLayer.ApLayerType.TableLayer, ApLayer.ApLayerCreation.E_CanCreateOrAppend)
            With pApLayer.Fields
                pField = .Create("HUCOID", ApField.ApFieldMustExist.E_Check)
                .Add(pField, pField.TagName)
                pField = .Create("HUCNAME", ApField.ApFieldMustExist.E_Check)
                .Add(pField, pField.TagName)
                pField = .Create("REGIONID", ApField.ApFieldMustExist.E_Check)
                .Add(pField, pField.TagName)
                pField = .Create("AREAINREGION", ApField.ApFieldMustExist.E_Check)
                .Add(pField, pField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            Dim sCaption As String = m_caption
            Dim sConfigNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            ' Help path is the DLL path from this configuration node, a backslash, and the help
            ' file name.
            Dim sHelpFilename As String = ApConfigWork.pApProgMgr.GetProgramParam(sConfigNodeName, ApConfigWork.K_DllPath, "") & "\" & ApConfigWSHP.helpFileName
            Dim sFormCaption As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim pApForm As ApForm = Nothing
            ' With iUseCustForm 0, no form is passed and no layer selection dialog is built. At 1
            ' a form is created with field selection hidden; higher levels show it.
            If iUseCustForm = 0 Then
                pApForm = Nothing
            Else
                pApForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' The configuration node, caption, help file and layout values above go to
            ' FindApLayers, which fills cApLayers and sMsg. Its return value passes straight back
            ' to OnClick.
            iDebug = ApConfig.FindApLayers(cApLayers, sConfigNodeName, _
            sMsg, sCaption, sHelpFilename, sFormCaption, iVerify, iUseCustForm, nCols, _
            iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pApForm, 1)

        Catch ex As Exception
            iDebug = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        Return iDebug
    End Function

End Class
