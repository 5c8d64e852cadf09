' Adds an ArcMap command that creates sink structures. OnCreate keeps the hook and enables the
' command only inside ArcMap. OnClick loads the ArcHydroTools.xml configuration if needed and
' checks the Spatial Analyst license. It then has FindLayersR bind the DEM, draft and sink layers
' into an ApLayers collection and passes that collection to ArcHydroOp.CreateSinkStructures under
' a cancellable progress dialog. Errors reported through sErr and thrown exceptions both end in a
' message box.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystemUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools.WshpHydroOp

''' <summary>
''' COM identity of the command; this GUID must stay equal to ClassId below.
''' </summary>
<Guid("4d6b1bc2-a330-42d8-a163-66d899a412c3"), _
ClassInterface(ClassInterfaceType.None), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdCreateSinkStructures")> _
Public Class CmdCreateSinkStructures
    Inherits BaseCommand
    ''' <summary>
    ''' Hook stored by OnCreate and used when the configuration is first initialised in OnClick.
    ''' </summary>
    Dim m_application As ESRI.ArcGIS.Framework.IApplication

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

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Registers the CLSID in the ArcMap commands category; the doubled braces produce literal
        ' braces around the GUID.
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))

    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

#End Region
#End Region
    Public Const ClassId As String = "4d6b1bc2-a330-42d8-a163-66d899a412c3"
    Public Const InterfaceId As String = "48c88d36-d009-4b32-89a0-a29b8cdce0ac"
    Public Const EventsId As String = "42c0f93b-5030-4c83-bb58-f25f77f4c44a"
    ''' <summary>
    ''' Sets the command's metadata; m_caption is also the title of the message boxes and the
    ''' progress dialog.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try

            m_category = "Arc Hydro Tools"  'localizable text
            m_caption = "Create Sink Structures"
            m_message = Me.GetType().ToString  'localizable text 
            m_toolTip = Me.GetType().ToString  'localizable text 
            m_name = Me.GetType().Name  'unique id, non-localizable (e.g. "MyCategory_ArcMapcommand")

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing hook leaves both the stored application and the enabled flag untouched.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook
            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
            If Not MyBase.m_enabled Then
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs the tool from start to finish; an unexpected exception is shown with its full
    ''' ex.ToString text, stack trace included.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApLayers As ApLayers
        Dim sMsg As String
        Dim sErr As String

        Try
            'Common part
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ' Initialises the configuration with the application hook and the "ApR" prefix
                ' only on the first click; later clicks find it already loaded.
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR")

            End If

            ' Logs only when bit value 2 is set in the debug level.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"))

            'Spatial analysist check
            RasterHelper.CheckSpatialAnalystLicense(sErr)
            ' Non-empty text from the license check stops the tool before any layers are resolved.
            If sErr <> "" Then
                MsgBox(sErr, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            sMsg = ""

            Dim iResult As Integer
            ' The collection is created before FindLayersR fills it. A return of 1 exits quietly,
            ' and any other non-zero code shows sMsg.
            pApLayers = New ApLayers
            iResult = FindLayersR(pApLayers, sMsg)
            If iResult <> 0 Then
                If iResult = 1 Then
                    Exit Sub
                Else
                    'Error condition; or no available layer loaded
                    ApConfigG.ShowMessage(sMsg)
                    Exit Sub

                End If

            End If

            Dim iprogmgr As IProgressDialog2
            Dim itrackCancel As ITrackCancel


            ' The tracker links the progress dialog's Cancel button to the operation it is passed
            ' to.
            itrackCancel = New CancelTracker
            iprogmgr = New ProgressDialogFactory().Create(itrackCancel, 0)
            iprogmgr.Description = "Creating Sink Structures..."
            iprogmgr.Title = m_caption
            iprogmgr.Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral
            iprogmgr.CancelEnabled = True


            Try
                ' The Finally hides the dialog whether the operation returns or throws, so an
                ' exception that reaches the outer Catch is shown after the dialog has closed.
                ApHydro.ArcHydroOp.CreateSinkStructures(pApLayers, itrackCancel, Nothing, sErr)
            Finally
                iprogmgr.HideDialog()
            End Try
            itrackCancel = Nothing


            ' An error reported by the operation is shown in place of the success message.
            If sErr <> "" Then
                MsgBox(sErr, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If


            MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Declares the layers needed for sink creation and resolves them through FindApLayers with no
    ''' custom form. It returns FindApLayers' code, or 2 with a tagged message if an exception
    ''' occurs.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim dtStart As Long
        dtStart = Date.Now.Ticks
        Dim iRes As Integer = 0
        'Single layers
        Dim pFl As ApLayer
        Dim iUseCustForm As Integer

        iUseCustForm = 0 'apNoShow

        Dim pApTool As ApProgworkMgr

        Try
            'Common part
            pApTool = ApConfigWork.apProgMgr

            ' Creates the collection if none is passed; OnClick always passes one.
            If cApLayers Is Nothing Then cApLayers = New ApLayers

            'Step 1 needed layers

            pFl = cApLayers.Create("DEM", True)
            cApLayers.Add(pFl, pFl.TagName)

            ' The draft deranged polygons are declared as a simple polygon feature layer with
            ' apLayerNotVisible.
            pFl = cApLayers.Create("DraftDerangedPoly", True, ApLayer.ApLayerType.apLayerFeature, ApLayer.ApLayerCreation.apLayerNotVisible,
                        Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            cApLayers.Add(pFl, pFl.TagName)


            pFl = cApLayers.Create("Stream", True)
            ' Unlike DEM and DraftDerangedPoly, both Stream and DraftSinkPoint set AllowNull to
            ' True.
            pFl.AllowNull = True
            cApLayers.Add(pFl, pFl.TagName)

            pFl = cApLayers.Create("DraftSinkPoint", True)
            pFl.AllowNull = True
            cApLayers.Add(pFl, pFl.TagName)

            ' The sink outputs come in pairs. SinkPoly and SinkPoint are feature layers declared
            ' apLayerCanCreate. SinkPolyGrid and SinkPointGrid are created with the default type
            ' and then given apLayerCanCreate through the CanCreate property.
            pFl = cApLayers.Create("SinkPoly", False, ApLayer.ApLayerType.apLayerFeature, ApLayer.ApLayerCreation.apLayerCanCreate)
            cApLayers.Add(pFl, pFl.TagName)

            pFl = cApLayers.Create("SinkPolyGrid", False)
            pFl.CanCreate = ApLayer.ApLayerCreation.apLayerCanCreate
            cApLayers.Add(pFl, pFl.TagName)

            pFl = cApLayers.Create("SinkPoint", False, ApLayer.ApLayerType.apLayerFeature, ApLayer.ApLayerCreation.apLayerCanCreate)
            cApLayers.Add(pFl, pFl.TagName)

            pFl = cApLayers.Create("SinkPointGrid", False)
            pFl.CanCreate = ApLayer.ApLayerCreation.apLayerCanCreate
            cApLayers.Add(pFl, pFl.TagName)

            'Look for layers in an arcMap session
            Dim sTitle As String = m_caption
            Dim sConfigNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath & helpFileName
            Dim sHelpCaption As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim pApForm As ApForm = Nothing
            ' With iUseCustForm fixed at 0, no form object is built, so no cancellation flag is
            ' read after FindApLayers and its code is returned as is.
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

            iRes = ApConfig.FindApLayers(cApLayers, sConfigNodeName, sMsg, sTitle, sHelpFile, sHelpCaption, _
                                        iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, _
                                        iUseDescName, pApForm, 1)

        Catch ex As Exception
            ' Any exception becomes code 2, and OnClick shows the tagged sMsg.
            iRes = 2
            sMsg = "FindLayers,-192 " & ex.Message

        End Try

        Return iRes
    End Function
End Class
