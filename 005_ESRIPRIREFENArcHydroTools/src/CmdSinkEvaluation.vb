' Adds an ArcMap command that evaluates sinks in a DEM and adds the resulting polygon layers to
' the map. When clicked, it checks in turn that the framework is loaded, the configuration XML is
' loaded, the document is saved and a Spatial Analyst license is available. It then collects a DEM
' input and two generated feature outputs through FindLayersR and runs
' ApHydro.ArcHydroOp.SinkEvaluation with a Z factor derived from the DEM. The ApLayers collection
' that FindLayersR builds is the shared state: OnClick looks its entries up by the tags DEM,
' SinkPoly and SinkDArea, so those tags must match in both methods. After the operation succeeds,
' the two output feature classes are opened from their data paths, added to the map and
' symbolized.
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.IO
Imports System.Xml

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.Display

''' <summary>
''' Summary description for CmdSinkEvaluation.
''' </summary>
<ComClass(CmdSinkEvaluation.ClassId, CmdSinkEvaluation.InterfaceId, CmdSinkEvaluation.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdSinkEvaluation")> _
Public Class CmdSinkEvaluation
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "febda1c1-642a-45b3-8fda-11bf27c57f17"
    Public Const InterfaceId As String = "e9d44534-3947-4017-809f-8bc9a8cdf06d"
    Public Const EventsId As String = "2abcca4f-2a5f-4297-aba3-7c3ba53948c2"
#End Region

    ''' <summary>
    ''' Set from the hook in OnCreate and used by OnClick for the framework check and the
    ''' saved-document check.
    ''' </summary>
    Private m_application As IApplication

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Hidden from COM itself and called during COM registration; it delegates to
    ''' ArcGISCategoryRegistration so the class is filed under the ArcMap commands category.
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
    ''' <summary>
    ''' The doubled braces in the format string produce literal braces, so a GUID g becomes
    ''' HKEY_CLASSES_ROOT\CLSID\{g}, which is the key handed to MxCommands.Register.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Builds the same key as registration so that MxCommands.Unregister removes exactly the entry
    ''' that was added.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Sets the category and caption that ArcMap shows, and uses the full type name as message and
    ''' tooltip; any exception is only traced, so construction itself does not fail.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_category = "Arc Hydro Tools" 'localizable text 
            m_caption = "Sink Evaluation"  'localizable text 
            m_message = Me.GetType.ToString
            m_toolTip = Me.GetType.ToString 'localizable text 
            m_name = Me.GetType.Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the hook as IApplication first, then enables the command only when that hook is an
    ''' ArcMap application (IMxApplication); any other host gets a disabled command.
    ''' </summary>
    Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            If (m_enabled = True) Then
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each guard below ends the click, either quietly or after a message, before any layer is
    ''' touched; any exception thrown later in the sequence is caught at the end and shown with the
    ''' command caption.
    ''' </summary>
    Public Overloads Overrides Sub OnClick()
        Try
            If Not ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then Exit Sub
            ' The configuration XML is loaded on demand, so only the first click in a session
            ' calls initConfig.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            End If
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then Exit Sub
            ' ProgDebugLevel is tested as a bit mask: a level of 3 gives 3 And 2 = 2 and writes
            ' the log entry, while a level of 1 gives 0 and skips it.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then Call ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)

            'check if there is spatial analyst Licence
            Dim sErr As String
            ' The license check reports only through sErr; any non-empty text stops the command
            ' with an information box.
            RasterHelper.CheckSpatialAnalystLicense(sErr)
            If sErr <> "" Then
                MsgBox(sErr, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            '


            '
            '1. now check if we can find everything
            ' find DEM,
            Dim pLayers As ApLayers
            Dim sMsg As String = ""
            ' A result of 0 means all layers resolved; 1 exits without a message; any other value,
            ' including 2 from FindLayersR's own exception handler, shows sMsg.
            Dim iRes As Integer = FindLayersR(pLayers, sMsg)
            If iRes <> 0 Then
                If iRes = 1 Then
                    Exit Sub
                Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                    Exit Sub
                End If
            End If
            ' The Z unit factor comes from the raster of the layer tagged DEM together with the
            ' current map, so that tag must be the one FindLayersR registered.
            Dim zFactor As Double = GDBHelper.ReturnZUnitFactor(CType(CType(pLayers.GetApLayerByTagName("DEM").pLayer, IRasterLayer).Raster, IGeoDataset), ApConfigWork.apProgMgr.pMap, sErr)
            If sErr <> "" Then
                ' zFactor is set to 1 before the answer is checked, so Yes proceeds with a factor
                ' of 1 and No abandons the command.
                iRes = MsgBox(sErr & vbCrLf & "Z factor computation did not succeed. Do you want to use a factor of 1 and proceed?", MsgBoxStyle.YesNo, m_caption)
                zFactor = 1
                If (iRes = vbNo) Then Exit Sub
            End If

            '
            sErr = ""
            '
            Dim pTrackCancel As ITrackCancel = New CancelTrackerClass
            Dim pProgDlgFact As IProgressDialogFactory = New ProgressDialogFactoryClass
            ' The same cancel tracker goes to the progress dialog and to SinkEvaluation, which
            ' connects the dialog's cancel button to the running operation.
            Dim pProgDlg As IProgressDialog2 = pProgDlgFact.Create(pTrackCancel, 0)
            pProgDlg.Description = "Evaluating sinks..."
            pProgDlg.Title = m_caption
            pProgDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgDlg.CancelEnabled = True

            Dim pGPMessages As IGPMessages = Nothing
            Try
                ' sErr was cleared just before this call, so a Z-factor error the user accepted
                ' with Yes does not trip the error check that follows.
                ApHydro.ArcHydroOp.SinkEvaluation(pLayers, zFactor, 0, pTrackCancel, pGPMessages, sErr)
            Finally
                ' HideDialog runs in Finally so that the dialog closes even when the operation
                ' throws; the exception then reaches the outer Catch.
                pProgDlg.HideDialog()
            End Try
            pTrackCancel = Nothing
            '
            If (sErr <> "") Then
                MsgBox(sErr, , m_caption)
                Exit Sub
            End If
            '
            '4a. sinkpoly
            Dim pApLayer As ApLayer = pLayers.GetApLayerByTagName("SinkPoly")
            '4b. drainpoly
            Dim pApLayer2 As ApLayer = pLayers.GetApLayerByTagName("SinkDArea")

            Dim pGPUtil As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            ' The outputs are opened again from their resolved data paths and added to the map
            ' under the layer names that FindLayersR resolved.
            Dim inFeatureClassPoly As ESRI.ArcGIS.Geodatabase.IFeatureClass = pGPUtil.OpenFeatureClassFromString(pApLayer.FullDataPathFC)
            ApConfigWork.apProgMgr.pUtils.AddFeatureLayer(ApConfigWork.pApp, inFeatureClassPoly, pApLayer.Name, True, True)
            '
            Dim inFeatureClassDArea As ESRI.ArcGIS.Geodatabase.IFeatureClass = pGPUtil.OpenFeatureClassFromString(pApLayer2.FullDataPathFC)
            ApConfigWork.apProgMgr.pUtils.AddFeatureLayer(ApConfigWork.pApp, inFeatureClassDArea, pApLayer2.Name, True, True)

            '6. ApSymbolLayersMgr: AHTSinkPoly
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pApLayer, False)
            '7. ApSymbolLayersMgr: AHTSinkEvaluation
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pApLayer2, False)
            '4. deal with the output
            MsgBox(m_caption & " successfully completed.", , m_caption)

        Catch ex As Exception
            MsgBox(ex.Message, , m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the request for one input (DEM) and two generated feature outputs, each with the
    ''' fields it must carry, then hands the collection and dialog layout values to
    ''' ApConfig.FindApLayers. A new collection is created when the caller passes Nothing, and the
    ''' caller reads that same instance back through ByRef. Returns FindApLayers' result, or 2 with
    ''' sMsg prefixed by the method tag when an exception occurs.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        '
        'make sure we have all layers
        Dim iResult As Integer = 0
        Dim pApLayer As ApLayer
        Dim pApField As ApField
        Dim iUseCustForm As Integer = 0
        Try
            Dim pApLayers As ApProgworkMgr = ApConfigWork.apProgMgr
            If cApLayers Is Nothing Then cApLayers = New ApLayers
            pApLayer = cApLayers.Create("DEM", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("SinkPoly", False, ApLayer.ApLayerType.eFeatureLayer, ApLayer.ApLayerCreation.eLCTGenerated)
            '1. sinkpoly
            With pApLayer.Fields
                ' Every field is marked eFldCanExist, and the tag given to Create also serves as
                ' the field's key in the Fields collection.
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.eFldCanExist, esriFieldType.esriFieldTypeInteger) : .Add(pApField, pApField.TagName)
                pApField = .Create("GRIDID", ApField.ApFieldMustExist.eFldCanExist, esriFieldType.esriFieldTypeInteger) : .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.eFldCanExist, esriFieldType.esriFieldTypeInteger) : .Add(pApField, pApField.TagName)
                pApField = .Create("ISSINK", ApField.ApFieldMustExist.eFldCanExist, esriFieldType.esriFieldTypeSmallInteger) : .Add(pApField, pApField.TagName)
                pApField = .Create("FILLDEPTH", ApField.ApFieldMustExist.eFldCanExist, esriFieldType.esriFieldTypeDouble) : .Add(pApField, pApField.TagName)
                pApField = .Create("FILLAREA", ApField.ApFieldMustExist.eFldCanExist, esriFieldType.esriFieldTypeDouble) : .Add(pApField, pApField.TagName)
                pApField = .Create("FILLVOLUME", ApField.ApFieldMustExist.eFldCanExist, esriFieldType.esriFieldTypeDouble) : .Add(pApField, pApField.TagName)
                pApField = .Create("BOTTOMELEV", ApField.ApFieldMustExist.eFldCanExist, esriFieldType.esriFieldTypeDouble) : .Add(pApField, pApField.TagName)
                pApField = .Create("FILLELEV", ApField.ApFieldMustExist.eFldCanExist, esriFieldType.esriFieldTypeDouble) : .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINAREA", ApField.ApFieldMustExist.eFldCanExist, esriFieldType.esriFieldTypeDouble) : .Add(pApField, pApField.TagName)

            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' The drainage-area output declares only the two identifier fields, HYDROID and
            ' GRIDID.
            pApLayer = cApLayers.Create("SinkDArea", False, ApLayer.ApLayerType.eFeatureLayer, ApLayer.ApLayerCreation.eLCTGenerated)
            '2. drainpoly
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.eFldCanExist, esriFieldType.esriFieldTypeInteger) : .Add(pApField, pApField.TagName)
                pApField = .Create("GRIDID", ApField.ApFieldMustExist.eFldCanExist, esriFieldType.esriFieldTypeInteger) : .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            Dim caption As String = m_caption
            Dim ConfgNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim HelpPathName As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sUsage As String = m_caption
            Dim iVerify As Integer = 1
            ' These layout values go straight to FindApLayers: one column, a gap of 5, a minimum
            ' input width of 100, a minimum label width of 60 and a character-to-width ratio of
            ' 0.8.
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim pCustomForm As ApForm = Nothing
            ' iUseCustForm is always 0 here, so no custom form is passed and iUseDescName stays 1.
            If iUseCustForm = 0 Then
                pCustomForm = Nothing
            Else
                pCustomForm = New ApUserForm()
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' The integer returned here is the code that OnClick branches on; sMsg is filled by
            ' FindApLayers through ByRef.
            iResult = ApConfig.FindApLayers(cApLayers, ConfgNodeName, sMsg, caption, HelpPathName, sUsage, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pCustomForm, 1)

        Catch ex As Exception
            iResult = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return iResult
    End Function
End Class
