' Adds an ArcMap command that merges stream-link and sink-link rasters into a link grid and puts
' the result on the map. OnCreate keeps the hosting application and enables the command only
' inside ArcMap. OnClick checks the framework, the configuration, the saved document and the
' Spatial Analyst license in turn. It then asks FindLayersR to resolve the input and output layers
' and runs ArcHydroOp.CombineStreamLinkAndSinkLink under a cancellable progress dialog. Last, it
' loads and symbolizes the LinkGrid output. The ApLayers collection filled by FindLayersR carries
' the layer choices into the operation and the display step.
Imports System.Diagnostics

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools
Imports ApConfig = ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' This Guid equals ClassId below and, together with the ProgId, is how COM clients locate the
''' command, so neither should change.
''' </summary>
<System.Runtime.InteropServices.Guid("768650ca-cac4-4e73-8656-4e46d5204941")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdCombineStreamLinkandSinkLink")> _
Public Class CmdCombineStreamLinkandSinkLink
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "768650ca-cac4-4e73-8656-4e46d5204941"
    Public Const InterfaceId As String = "71354986-89eb-4d1f-ad5f-3b03897d8cef"
    Public Const EventsId As String = "28f5c4cb-d415-4fee-92bf-7af805805899"
#End Region


#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration to file the class under the ArcMap commands category; the
    ''' unregister function removes it again.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As [Type])
        'Add any COM registration code after the ArcGISCategoryRegistration() call
        Call ArcGISCategoryRegistration(registerType)
    End Sub
    <System.Runtime.InteropServices.ComUnregisterFunction(), System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As [Type])
        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
        Call ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As [Type])
        ' The doubled braces in the format string are literal braces, so a GUID g yields the key
        ' HKEY_CLASSES_ROOT\CLSID\{g}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As [Type])
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    Private m_application As IApplication

    Public Sub New()
        Try
            MyBase.m_category = "Arc Hydro Tools" 'read localized strings???
            MyBase.m_caption = "Combine Stream Link and Sink Link"
            MyBase.m_message = Me.GetType.ToString
            MyBase.m_toolTip = Me.GetType.ToString
            MyBase.m_name = Me.GetType.Name '(strings module not used)
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then
            Return
        End If

        ' CType to IApplication throws if the hook does not implement it, and the enabled flag is
        ' only set after this succeeds.
        Me.m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            MyBase.m_enabled = True
        Else
            MyBase.m_enabled = False
        End If
    End Sub

    Public Overloads Overrides Sub OnClick()

        Dim sMsg As String

        Try
            ' The guards run in order: framework, then the configuration file (loaded on first
            ' use), then the saved document, then the license. Any failure exits before layers are
            ' touched.
            If Not ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then Exit Sub

            If Not XMLLoaded("ArcHydroTools.xml") Then
                Call ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel)
            End If

            If (Not apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False)) Then Exit Sub
            ' Bit 2 of the debug level turns on this log line; for example, level 3 (binary 11)
            ' logs and level 1 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString + " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"))

            'Check for Spatial Analyst License
            Call RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If Not sMsg = "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            Dim iChk As Integer
            Dim sMsgH As String
            Dim pApHydroLayerS As ApLayers
            Dim pApHydroLayer As ApLayer
            sMsgH = ""
            iChk = FindLayersR(pApHydroLayerS, sMsgH)
            ' FindLayersR returns 0 when layers are resolved. A 1 exits without a message, and any
            ' other value, including 2 from its own exception handler, shows sMsgH.
            If iChk Then
                If iChk = 1 Then
                    Exit Sub
                Else
                    ShowMessage(sMsgH)
                    Exit Sub
                End If
            End If

            Dim pProgressor As ITrackCancel
            Dim progressDialogFactory As ESRI.ArcGIS.Framework.IProgressDialogFactory
            Dim progressDialog2 As ESRI.ArcGIS.Framework.IProgressDialog2

            ' The same CancelTracker serves as the dialog's tracker and as the progressor passed
            ' to the operation, which links the dialog's cancel button to the running work.
            pProgressor = New CancelTracker

            progressDialogFactory = New ProgressDialogFactoryClass

            progressDialog2 = progressDialogFactory.Create(pProgressor, 0)
            progressDialog2.Description = "Combining sink links and stream links..."
            progressDialog2.Title = Me.m_caption
            progressDialog2.Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral
            progressDialog2.CancelEnabled = True

            Try
                ' The operation signals failure by filling sMsg, which is checked once the dialog
                ' is closed.
                ArcHydroOp.CombineStreamLinkAndSinkLink(pApHydroLayerS, 0, pProgressor, Nothing, sMsg)
            Finally
                ' Hiding the dialog in Finally closes it even when the operation throws; the
                ' exception then reaches the outer Catch.
                progressDialog2.HideDialog()
            End Try
            pProgressor = Nothing
            If Not sMsg = "" Then
                MsgBox(sMsg, MsgBoxStyle.OkOnly, Me.m_caption)
                Exit Sub
            End If
            Dim pApHydroLayerLinkGrid As ApLayer
            Dim pLinkGridrasterdataset As IRasterDataset
            Dim gpUtility As IGPUtilities2
            gpUtility = New GPUtilities
            ' The LinkGrid output is reopened from its full data path with GPUtilities, added to
            ' the map under the layer's name, then symbolized.
            pApHydroLayerLinkGrid = pApHydroLayerS.GetApLayerByTagName("LinkGrid")

            pLinkGridrasterdataset = gpUtility.OpenRasterDatasetFromString(pApHydroLayerLinkGrid.FullDataPathFC)
            AddRasterDatasetToMap(pApp, pLinkGridrasterdataset, pApHydroLayerLinkGrid.Name, False, False)

            ApplySymbology(apProgMgr, pApHydroLayerLinkGrid, False)

            MsgBox(m_caption + " successfully completed.", MsgBoxStyle.OkOnly, Me.m_caption)

        Catch ex As Exception
            Trace.WriteLine(ex.Message)
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.m_caption)
        End Try


    End Sub

    ''' <summary>
    ''' Builds this command's layer request and hands it to ApConfig.FindApLayers, resolving it
    ''' against the ArcHydroTools.xml configuration node. Returns that call's code (0 resolved, 1
    ''' ends the click silently), or 2 with a prefixed message when an exception is raised.
    ''' cApLayers and sMsg go back ByRef to OnClick.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer


        Dim iChk As Integer = 0
        Try
            Dim pProgMgr As ApProgworkMgr
            Dim pApHydroLayer As ApLayer
            Dim pApHydroFields As ApFields
            Dim pApHydroField As ApField

            pProgMgr = apProgMgr
            If (cApLayers Is Nothing) Then
                cApLayers = New ApLayers
            End If

            ' Whatever the caller passed is replaced here, so on success the collection holds the
            ' four tags added below.
            cApLayers = New ApLayers

            ' StreamLink and SinkLink must already exist as rasters; SinkLink follows the same
            ' pattern.
            pApHydroLayer = cApLayers.Create("StreamLink", True, ApLayer.ApLayerType.Raster, ApLayer.ApLayerCreation.Existing)
            cApLayers.Add(pApHydroLayer, pApHydroLayer.TagName)

            pApHydroLayer = cApLayers.Create("SinkLink", True, ApLayer.ApLayerType.Raster, ApLayer.ApLayerCreation.Existing)
            cApLayers.Add(pApHydroLayer, pApHydroLayer.TagName)

            pApHydroLayer = cApLayers.Create("DrainageLine", True, ApLayer.ApLayerType.Feature, ApLayer.ApLayerCreation.Existing)
            ' DrainageLine is an existing feature layer; its GRIDID integer field is declared
            ' optional rather than required.
            pApHydroField = pApHydroLayer.Fields.Create("GRIDID", ApField.ApFieldMustExist.[Optional], esriFieldType.esriFieldTypeInteger)
            pApHydroLayer.Fields.Add(pApHydroField, pApHydroField.Name)
            pApHydroLayer.AllowNull = True
            cApLayers.Add(pApHydroLayer, pApHydroLayer.TagName)

            ' LinkGrid differs from the inputs: its second argument is False and its creation mode
            ' is Create, marking it as the raster the operation produces.
            pApHydroLayer = cApLayers.Create("LinkGrid", False, ApLayer.ApLayerType.Raster, ApLayer.ApLayerCreation.Create)
            cApLayers.Add(pApHydroLayer, pApHydroLayer.TagName)

            Dim sCaption As String
            Dim sNodeName As String
            Dim sHelpFilePath As String
            Dim sTitle As String
            sCaption = MyBase.m_caption
            sNodeName = GetConfigNodeName("ArcHydroTools.xml")
            sHelpFilePath = ApConfig.getExePath + helpFileName
            sTitle = MyBase.m_caption
            Dim nCols As Integer = 1
            Dim iUseCustForm As Integer = 0
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iVerify As Integer = 1
            Dim pApForm As ApForm = Nothing
            Dim iUseDescName As Integer = 1
            ' With iUseCustForm fixed at 0, pApForm stays Nothing and iUseDescName stays 1.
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
            iChk = ApConfig.FindApLayers(cApLayers, sNodeName, sMsg, _
                    sCaption, sHelpFilePath, sTitle, iVerify, _
                    iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, _
                    dChar2Width, iUseDescName, pApForm, 1)

        Catch ex As Exception
            ' OnClick treats 2 as "show the message"; the prefix identifies where the exception
            ' came from.
            iChk = 2
            sMsg = "FindLayers,-192 " + ex.Message
        End Try
        Return iChk

    End Function
End Class
