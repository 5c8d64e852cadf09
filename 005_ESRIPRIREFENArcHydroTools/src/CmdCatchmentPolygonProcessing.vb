' Adds an ArcMap command that builds catchment polygons from a catchment grid and puts the
' resulting feature class on the map with symbology applied. The COM register and unregister hooks
' place the class in the ArcMap commands category. The constructor sets the display strings, and
' OnCreate enables the command only inside ArcMap and loads ArcHydroTools.xml. OnClick reloads
' that configuration if needed, checks the Spatial Analyst license, calls FindLayersR to describe
' and resolve the grid input and catchment output, then runs the processing under a cancellable
' progress dialog. The ApLayers collection filled by FindLayersR is shared: the processing call
' reads it, and the map step later looks up its Catchment entry.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework

<ComClass(CmdCatchmentPolygonProcessing.ClassId, CmdCatchmentPolygonProcessing.InterfaceId, CmdCatchmentPolygonProcessing.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdCatchmentPolygonProcessing")> _
Public Class CmdCatchmentPolygonProcessing
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration of the assembly; ComVisible(False) keeps this helper off the
    ''' exposed COM interface while it adds the class to the ArcGIS command category.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' The doubled braces in the format string emit literal braces, so the key reads
    ''' HKEY_CLASSES_ROOT\CLSID\{guid} using the class's own GUID before MxCommands.Register records
    ''' it.
    ''' </summary>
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

    ''' <summary>
    ''' These three GUIDs feed the ComClass attribute and fix the COM identity of the class,
    ''' interface and events; changing any of them registers a different COM component.
    ''' </summary>
    Public Const ClassId As String = "7e965a2c-f205-4be6-b7b7-2be95486fc81"
    Public Const InterfaceId As String = "22a62825-8dc1-4637-bb73-7104c30c6235"
    Public Const EventsId As String = "e0758eb1-abc5-4eb4-8e51-1af91d782141"

    ''' <summary>
    ''' Set from the hook in OnCreate and passed to ApConfig.init whenever ArcHydroTools.xml has to
    ''' be loaded.
    ''' </summary>
    Private m_application As IApplication

    ''' <summary>
    ''' Exceptions while setting the display strings are written to the trace output instead of
    ''' propagating out of the constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            'Set the category
            m_category = "Arc Hydro Tools" 'localizable text

            'Set the caption
            m_caption = "Catchment Polygon Processing" 'localizable text

            'Set the message
            m_message = "Determine catchment polygons"

            'Set tool tip text
            m_toolTip = "Catchment Polygon Processing"

            ' The command name is the runtime type name, here CmdCatchmentPolygonProcessing.
            m_name = Me.GetType().Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' With a null hook nothing is set, so m_application stays Nothing and the enabled flag keeps
    ''' whatever the base class holds.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook


            'Disable if it is not AphydrotoolsMxdocument
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            ' The configuration is loaded as soon as the command is enabled; OnClick repeats the
            ' same check before it uses the configuration.
            If m_enabled Then
                If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "") 'reload
            End If
        End If

    End Sub
    ''' <summary>
    ''' Runs in order: configuration check, license check, layer lookup, processing under a progress
    ''' dialog, then adding and styling the output layer; each failure step reports through a
    ''' message and leaves the sub early.
    ''' </summary>
    Public Overrides Sub OnClick()

        Dim sMsg As String
        Dim pProgDialog As IProgressDialog2 = Nothing

        Try
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "") 'reload
            ' Bit 2 of the debug level turns on this log entry; for example level 3 (binary 11)
            ' logs it and level 1 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)

            'chk if spatial Analyst is checked out
            Call RasterHelper.CheckSpatialAnalystLicense(sMsg)
            ' The license helper reports through sMsg, and any non-empty text stops the command
            ' before layers are requested.
            If sMsg <> "" Then
                MsgBox(sMsg, vbInformation, m_caption)
                Return
            End If

            'Find layers given in string
            Dim sLayerNames As String = ""
            Dim cApLayers As New ApLayers
            ' sLayerNames starts empty and receives any message text that FindLayersR or
            ' FindApLayers produce.
            Dim iLayerFound As Integer = FindLayersR(cApLayers, sLayerNames)

            ' Any nonzero result stops the command: 1 exits without a message, and other values,
            ' such as vbCancel (2) from an exception in FindLayersR, show the text left in
            ' sLayerNames.
            If iLayerFound <> 0 Then
                If iLayerFound = 1 Then Exit Sub
                ApConfigG.ShowMessage(sLayerNames, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1L)
                Exit Sub
            End If

            ' The same cancel tracker is handed to the progress dialog and to the processing call,
            ' which links the dialog's cancel button to the running operation.
            Dim trackCancel As ITrackCancel = New CancelTracker()

            pProgDialog = New ProgressDialogFactoryClass().Create(trackCancel, 0)
            pProgDialog.Description = "Generating catchments..." 'localizable text
            pProgDialog.Title = m_caption 'localizable text
            pProgDialog.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgDialog.CancelEnabled = True

            ' Errors come back through sMsg; on success the output is later opened from the
            ' Catchment entry's FullDataPathFC.
            ApHydro.ArcHydroOp.CatchmentPolygonProcessing(cApLayers, trackCancel, Nothing, sMsg)

            ' The dialog is hidden before any message box is shown; the Catch block hides it as
            ' well when an exception skips this step.
            pProgDialog.HideDialog()
            trackCancel = Nothing

            If sMsg <> "" Then
                MsgBox(sMsg, vbOKOnly, m_caption)
                Exit Sub
            End If

            'add catchment layer to the view
            Dim gpUtilities3 As IGPUtilities2 = New GPUtilities
            ' Found by tag name, so the tag must match the one given when FindLayersR created the
            ' entry.
            Dim pCatchmentApLayer As ApLayer = cApLayers.GetApLayerByTagName("Catchment")
            Dim pfc As IFeatureClass = gpUtilities3.OpenFeatureClassFromString(pCatchmentApLayer.FullDataPathFC)

            ' The opened feature class is added to the map under the layer's configured name and
            ' then styled with the tool's symbology.
            ApConfigWork.apProgMgr.pUtils.AddFeatureLayer(ApConfigWork.pApp, pfc, pCatchmentApLayer.Name, True, True)
            'apply symbology
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pCatchmentApLayer, False)

            MsgBox(m_caption & " successfully completed.", vbOKOnly, m_caption)


        Catch ex As Exception
            ' pProgDialog is still Nothing when the failure happened before the dialog was
            ' created, for example during the license or layer checks.
            If Not pProgDialog Is Nothing Then pProgDialog.HideDialog()
            MsgBox(ex.Message, vbOKOnly, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Describes the layers the operation needs and hands them to ApConfig.FindApLayers, returning
    ''' its result code; on an exception it returns vbCancel with the message prefixed
    ''' "FindLayers,-192". Because cApLayers is ByRef, a Nothing argument is replaced by a new
    ''' collection that the caller then sees.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim tt As Long
        tt = Date.Now.Ticks
        Dim iChk As Integer = 0
        Dim cApLayer As ApLayer
        Dim cApField As ApField
        Dim pApFlds As ApFields
        Dim iUseCustForm As Integer = 0

        Try
            Dim pApPro As ApProgworkMgr = ApConfigWork.apProgMgr

            If cApLayers Is Nothing Then cApLayers = New ApLayers

            'with all the new options
            cApLayer = cApLayers.Create("CatchmentGrid", True)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            cApLayer = cApLayers.Create("Catchment", False)
            cApLayer.CanCreate = ApLayer.ApLayerCreation.CanCreate
            With cApLayer
                pApFlds = .Fields   'used to avoid disposed of error

                ' The catchment output must carry HYDROID and GRIDID; each field is stored in the
                ' layer's field collection under its tag name.
                cApField = pApFlds.Create("HYDROID", ApField.ApFieldMustExist.MustExist)
                pApFlds.Add(cApField, cApField.TagName)

                cApField = pApFlds.Create("GRIDID", ApField.ApFieldMustExist.MustExist)
                pApFlds.Add(cApField, cApField.TagName)

            End With
            ' The output entry is added only after its fields are set, so the collection holds the
            ' full description.
            cApLayers.Add(cApLayer, cApLayer.TagName)

            Dim sTitle As String = m_caption
            Dim sNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sCaption As String = m_caption
            ' Layout settings passed unchanged to FindApLayers: one column, a gap of 5, minimum
            ' input and label widths of 100 and 60, and 0.8 for dChar2Width.
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim pForm As ApForm = Nothing
            ' iUseCustForm is 0, so pForm stays Nothing and FindApLayers receives no custom form.
            If iUseCustForm = 0 Then
                pForm = Nothing
            Else
                pForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' Its return value becomes this function's result, and any message for the caller is
            ' left in sMsg.
            iChk = ApConfig.FindApLayers(cApLayers, sNodeName, sMsg, sTitle, sHelpFile, sCaption, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pForm, 1)

        Catch ex As Exception

            iChk = vbCancel
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        Return iChk
    End Function
End Class
