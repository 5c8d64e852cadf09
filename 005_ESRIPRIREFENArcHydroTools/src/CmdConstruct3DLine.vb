' Adds an ArcMap command that builds 3D lines from a 2D line layer and a raw DEM. OnCreate enables
' the command only inside ArcMap and loads the ArcHydroTools.xml configuration once. OnClick
' checks that load again, then calls FindLayersR to fill an ApLayers collection with three layer
' entries keyed by tag name. When the layer lookup succeeds, the collection goes to
' ArcHydroOp.Construct3DLine along with a cancel tracker tied to a progress dialog. The message
' that call returns decides whether the user sees that text or a success notice.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Windows.Forms
Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices


<Guid("a48557e1-89e8-430d-831f-c3075ca614a9"), _
ClassInterface(ClassInterfaceType.None), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdConstruct3DLine")> _
Public Class CmdConstruct3DLine
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' Repeats the value in the Guid attribute; registration below reads the GUID from the type
    ''' itself, so the attribute is what sets the registered CLSID.
    ''' </summary>
    Public Const ClassId As String = "a48557e1-89e8-430d-831f-c3075ca614a9"
    Public Const InterfaceId As String = "264a69d5-e4de-4697-a60f-2eeb397c667b"
    Public Const EventsId As String = "c4966274-3900-44c7-b624-e343872053c6"

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and places the class in ArcMap's command
    ''' category so it can be added to a toolbar.
    ''' </summary>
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
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal, so a GUID g gives the key HKEY_CLASSES_ROOT\CLSID\{g}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Set in OnCreate from the hook and used by OnClick for configuration init and by FindLayersR
    ''' for the status bar; stays Nothing when the hook was Nothing.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Construct 3D Line"
            m_message = "Construct 3D Line"
            m_toolTip = "Construct 3D Line"
            m_name = MyBase.GetType.Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then Return

        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If

        If m_enabled = True Then
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Repeated so the click still works when the configuration was not loaded during
            ' OnCreate.
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If

            ' Bit mask test: logs only when the commands flag is set within the debug level,
            ' whatever other flags are on.
            If (ApConfig.ProgDebugLevel And eDebugLevel.eDebugLevelCommands) = eDebugLevel.eDebugLevelCommands Then
                ApConfig.Write2Log(MyBase.GetType.ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
            End If


            Dim sMsg As String = ""
            Dim oApLayers As New ApLayers
            Dim iReturn As Integer = FindLayersR(oApLayers, sMsg)
            ' Any code other than success stops here: a user cancel returns with no message, while
            ' errors show sMsg as FindLayersR set it.
            If iReturn <> eFunctionReturn.eFncRtnSuccess Then
                If iReturn = eFunctionReturn.eFncRtnUserCancel Then
                    Return
                End If
                ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                Return
            End If

            Dim oCursor As IMouseCursor = New MouseCursor
            oCursor.SetCursor(2)
            ApConfigWork.apProgMgr.SetMsg("Constructing 3D Lines...")

            ' The same tracker is handed to the progress dialog factory and to Construct3DLine,
            ' which links the dialog's cancel button to the running operation.
            Dim pCancel2 As ITrackCancel = New CancelTracker

            Dim pFact As ESRI.ArcGIS.Framework.IProgressDialogFactory = New ESRI.ArcGIS.Framework.ProgressDialogFactoryClass
            Dim pProgDlg2 As ESRI.ArcGIS.Framework.IProgressDialog2 = CType(pFact.Create(pCancel2, 0), ESRI.ArcGIS.Framework.IProgressDialog2)
            pProgDlg2.Description = "Constructing 3D lines..."
            pProgDlg2.Title = m_caption
            pProgDlg2.Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral
            pProgDlg2.CancelEnabled = True

            Dim sReturnMessage As String = ""
            Try
                ' The Finally hides the dialog even if Construct3DLine throws; the exception then
                ' reaches the outer Catch and is shown in a message box.
                ArcHydroOp.Construct3DLine(oApLayers, ApConfig.ProgDebugLevel, pCancel2, Nothing, sReturnMessage)
            Finally
                pProgDlg2.HideDialog()
            End Try
            pCancel2 = Nothing

            ' An empty return message counts as success; any text is shown as the result.
            If sReturnMessage <> "" Then
                MsgBox(sReturnMessage, , m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", , m_caption)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , m_caption)

        End Try
    End Sub


    ''' <summary>
    ''' Fills cApLayers with the Line2D input (requiring a HYDROID field), the RawDEM input and the
    ''' Line3D output (with a LINE2DID field), then lets ApConfig.FindApLayers resolve them against
    ''' the configuration and return a status code. A Nothing collection is replaced by a new one,
    ''' and the caller sees it because the parameter is ByRef. Any exception becomes
    ''' eFncRtnCallError with its message in sMsg.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim iReturn As Integer = eFunctionReturn.eFncRtnSuccess

        Dim pApLayer As ApLayer
        Dim pApField As ApField

        Dim iCheckBox As Integer = 0 ' ApConfigOp.eCheckBoxNone

        Try
            Dim pStepPrg As IStepProgressor = m_application.StatusBar.ProgressBar
            If cApLayers Is Nothing Then cApLayers = New ApLayers
            pApLayer = cApLayers.Create("Line2D", True)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.eYes)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("RawDEM", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' Unlike the two inputs, Line3D is created with False and explicit type and creation
            ' options, and its LINE2DID field uses eInclusive rather than eYes.
            pApLayer = cApLayers.Create("Line3D", False, ApLayer.ApLayerType.eATNone, ApLayer.ApLayerCreation.eCLDefault)
            With pApLayer.Fields
                pApField = .Create("LINE2DID", ApField.ApFieldMustExist.eInclusive)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            Dim v1 As String = m_caption                    ' function name to read configuration, it also used as default layer name prefix.
            Dim v2 As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")          'configuration node name
            Dim v7 As String = ApConfig.getExePath() & ApConfigAHT.helpFileName     'help file path
            Dim v8 As String = m_caption
            ' These values are passed by position to FindApLayers, so their order in that call
            ' must match its parameter list.
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim pForm As ApForm = Nothing

            ' To show an ApUserForm, iCheckBox must differ from eCheckBoxNone. eCheckBoxRadioBtnA
            ' then sets iUseDescName to 1, and any other value sets it to 0.
            If iCheckBox = ApConfigOp.eCheckBoxNone Then
                pForm = Nothing
            Else
                pForm = New ApUserForm
                If iCheckBox = ApConfigOp.eCheckBoxRadioBtnA Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If
            ' Its result becomes this function's return value, so OnClick's cancel and error
            ' handling depend on the codes FindApLayers returns.
            iReturn = ApConfig.FindApLayers(cApLayers, v2, sMsg, v1, v7, v8, iVerify, iCheckBox, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pForm, 1)

        Catch ex As Exception
            iReturn = eFunctionReturn.eFncRtnCallError
            ' The fixed prefix marks where the message came from when OnClick shows it.
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        Return iReturn
    End Function


End Class
