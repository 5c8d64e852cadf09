' An ArcMap command that, on click, loads the Arc Hydro configuration and checks that the document
' is saved and a Spatial Analyst license is present. It then has FindLayersR resolve the flow
' direction grid, stream grid and point source inputs plus the Watershed and WatershedPoint
' layers. Once the layers resolve, it reads a snap tolerance in cells from the configuration and
' runs the multiple inlet/outlet delineation under a cancellable progress dialog. It then zooms
' the active view to the watershed feature the operation reports. OnCreate must have stored the
' application in m_application before OnClick can load the framework.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.PRIREFEN.ApHydro.ApConfig

''' <summary>
''' The Guid attribute and the ClassId constant carry the same value and must stay equal, so that
''' the registered CLSID matches the class.
''' </summary>
<Guid("c1f7be5d-c6d9-4c52-8342-3f2d88546eb4")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdDelineatefromMultipleInletsandOutlets")> _
Public Class CmdDelineatefromMultipleInletsandOutlets
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "c1f7be5d-c6d9-4c52-8342-3f2d88546eb4"
    Public Const InterfaceId As String = "036d7072-832f-4153-b234-22cb300c7aff"
    Public Const EventsId As String = "7db1e17d-1c26-48c3-b090-5faf5ae2a9a8"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, placing the command in ArcMap's command
    ''' category through ArcGISCategoryRegistration.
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
        ' The doubled braces in the format string produce literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
    ''' <summary>
    ''' Set only in OnCreate from a non-null hook; OnClick passes it to the framework loader and the
    ''' document-saved check.
    ''' </summary>
    Private m_application As IApplication
    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"  'localizable text
            m_caption = "Delineate from Multiple Inlets and Outlets"  'localizable text
            m_message = m_caption
            m_toolTip = m_caption ' localizable text

            ' m_name uses the short class name, whereas ToString elsewhere gives the
            ' namespace-qualified name.
            m_name = Me.GetType().Name 'unique id, non-localizable (e.g. "MyCategory_MyCommand")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The command is enabled only when the hook is an ArcMap application; CType throws if the hook
    ''' does not implement IApplication at all.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
            'disable if it is not mapcontrol
            If m_enabled = False Then
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The click stops silently when the framework cannot be loaded for this application.
            If Not ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then Exit Sub 'didn't OnCreate.pApp so can't load framework
            ' to load framework need Arc Objects ApFramework, ApDotNet compiled
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ' The configuration file is loaded only when it is not yet loaded, so later clicks
                ' reuse the loaded settings.
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApFramework.ApConfigBasic.ProgDebugLevel, "")
            End If
            ' Stops when the document is not saved, as reported by IsDocumentSaved.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then
                Exit Sub 'cancel out as it should be saved
            End If
            ' The debug level is a bit mask; And isolates the verbose flag, so logging happens
            ' only when that bit is set.
            If (ApFramework.ApConfigBasic.ProgDebugLevel And ApFramework.ProgDebugLevels.Debug_2_Verbose) = ApFramework.ProgDebugLevels.Debug_2_Verbose Then
                '9/6/2009 LogFile System
                Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)

            End If
            Dim sError As String

            ' The license check reports problems through sError; any non-empty text ends the click
            ' before layers are searched.
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(sError)
            If sError <> "" Then
                MsgBox(sError, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            ' Passed to the delineation call and then used as the object ID when fetching the
            ' watershed feature for the zoom.
            Dim lWatershedOID As Integer

            Dim cApLayers As ApLayers
            Dim sMsg As String = ""
            Dim iReturn As Integer
            iReturn = FindLayersR(cApLayers, sMsg)
            ' 0 means the layers resolved and the delineation runs, 1 ends the click with no
            ' message, and any other value shows sMsg.
            Select Case iReturn
                Case 0
                    Dim dSnapToleranceNumCells As Double = 6.0
                    Dim sTagNode As String

                    ' The snap tolerance comes from the DelineatefromMultipleInletsOutlets
                    ' function entry in the configuration; the two IIf lines fall back to 6 when
                    ' it is empty or not numeric, so "8" gives 8.0 cells and "abc" gives 6.0.
                    sTagNode = ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "DelineatefromMultipleInletsOutlets", "SnapToleranceNumCells", "", "")
                    sTagNode = IIf(sTagNode = "", 6, sTagNode)
                    sTagNode = IIf(IsNumeric(sTagNode), sTagNode, 6)

                    ' The text is normalised for the regional decimal delimiter before CDbl, which
                    ' converts using the current culture.
                    sTagNode = ApConfigAHT.ParseNumberWithRegionalSettingsDelimiter(sTagNode)
                    dSnapToleranceNumCells = CDbl(sTagNode)

                    Dim pTrackCancel As ITrackCancel
                    ' The same cancel tracker goes to the progress dialog and to the operation, so
                    ' the dialog's Cancel button reaches the running delineation.
                    pTrackCancel = New CancelTracker
                    Dim pProgressDialogFactory As ESRI.ArcGIS.Framework.IProgressDialogFactory
                    pProgressDialogFactory = New ProgressDialogFactory
                    Dim pStepProgressor As IProgressDialog2
                    pStepProgressor = pProgressDialogFactory.Create(pTrackCancel, 0)
                    pStepProgressor.Description = "Generating watershed from multiple inlets and outlets..."
                    pStepProgressor.Title = m_caption
                    pStepProgressor.Animation = esriProgressAnimationTypes.esriProgressSpiral
                    pStepProgressor.CancelEnabled = True

                    ' Finally hides the dialog even when the operation throws; the exception then
                    ' reaches the outer Catch and is shown in a message box.
                    Try
                        ' sTagNode is reused here to hold the text the operation returns, shown
                        ' after the zoom when it is not empty.
                        sTagNode = ArcHydroOp.DelineatefromMultipleInletsandOutlets(cApLayers, dSnapToleranceNumCells, lWatershedOID, ApConfigBasic.ProgDebugLevel, pTrackCancel, Nothing, sError)
                    Finally
                        pStepProgressor.HideDialog()
                    End Try
                    pStepProgressor = Nothing
                    pTrackCancel = Nothing
                    ' An error from the operation ends the click before any zoom is attempted.
                    If sError <> "" Then
                        MsgBox(sError, MsgBoxStyle.OkOnly, m_caption)
                        Exit Sub
                    End If
                    'zoom to the watershed
                    Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
                    Dim pEnv As IEnvelope
                    Dim pGeomfromFC As ESRI.ArcGIS.Geometry.IGeometry
                    Dim pFCSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
                    Dim pMSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
                    ' The feature is read by object ID from the feature class behind the layer
                    ' tagged "Watershed".
                    pFeature = CType(cApLayers.GetApLayerByTagName("Watershed").pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass.GetFeature(lWatershedOID)
                    If Not ApConfigWork.apProgMgr.pMap Is Nothing Then
                        pMSpatialRef = ApConfigWork.apProgMgr.pMap.SpatialReference
                    End If
                    If Not pFeature Is Nothing Then
                        ' ShapeCopy gives a geometry that can be projected without touching the
                        ' stored feature shape.
                        pGeomfromFC = pFeature.ShapeCopy
                        If Not pGeomfromFC Is Nothing Then
                            If Not pGeomfromFC.IsEmpty Then
                                pFCSpatialRef = pGeomfromFC.SpatialReference
                                ' Projection happens only when both spatial references are known;
                                ' otherwise the envelope stays in the feature class's coordinates.
                                If Not pMSpatialRef Is Nothing And Not pFCSpatialRef Is Nothing Then
                                    GeometryHelper.doProjection(pGeomfromFC, pFCSpatialRef, pMSpatialRef)
                                End If
                                pEnv = pGeomfromFC.Envelope
                                ' Expanding by 1.2 with asRatio True scales the envelope to 120%
                                ' about its centre, so a 1000 m wide watershed is shown in a 1200
                                ' m wide extent.
                                pEnv.Expand(1.2, 1.2, True)
                                ApConfigWork.apProgMgr.pMxDoc.ActiveView.Extent = pEnv
                                ApConfigWork.apProgMgr.pMxDoc.ActiveView.Refresh()
                            End If
                        End If
                    End If
                    If sTagNode <> "" Then
                        MsgBox(sTagNode, MsgBoxStyle.OkOnly, m_caption)
                    End If
                ' Return value 1 ends the click without a message.
                Case 1
                Case Else
                    'Error
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
            End Select

            Exit Sub

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the layer descriptions by tag name, together with the fields expected on the point
    ''' source and output layers. It then hands them to FindApLayers, whose return becomes the
    ''' result. Any exception gives 2 and a message prefixed "FindLayers,-192".
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, _
                                       ByRef sMsg As String _
                                     ) As Integer
        Dim iReturn As Integer = 0
        Dim iRC As Integer
        Dim pApLayer As ApLayer
        Dim pApField As ApField

        Dim eApFindStatus As ApLayer.ApFindStatus
        Dim pProgbar As ProgressBar
        ' Never assigned, so it stays 0: pForm stays Nothing, iUseDescName stays 1 and the
        ' user-form block after FindApLayers is skipped.
        Dim iUseCustForm As Integer
        Try
            Dim pProgMgr = ApConfigWork.apProgMgr
            ' The ByRef collection is created here when the caller passes Nothing, so OnClick
            ' receives the filled collection.
            If cApLayers Is Nothing Then cApLayers = New ApLayers
            '# Flow Direction Grid 
            pApLayer = cApLayers.Create("FlowDirGrid", True)
            eApFindStatus = ApLayer.ApFindStatus.NotSet
            ' iRC is overwritten for each layer; the status that decides the outcome is the value
            ' FindApLayers returns.
            iRC = pApLayer.FindLayer(eApFindStatus, pProgbar)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            '# Stream Grid 
            pApLayer = cApLayers.Create("StreamGrid", True)
            eApFindStatus = ApLayer.ApFindStatus.NotSet
            iRC = pApLayer.FindLayer(eApFindStatus, pProgbar)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            '# In Point Source 
            pApLayer = cApLayers.Create("PointSource", True)
            '9/20/2010 Can set explicity with pApField or pApFields as shown below it
            Dim pDefaultFields As ApFields = pApLayer.Fields  ' see ApLayer.Fields implements the defaults
            Dim pApFields As ApFields
            pApFields = pApLayer.Fields
            ' Fields are added to the point source layer's Fields collection under their tag
            ' names, here NAME, DESCRIPTION, SRCTYPE and SNAPON.
            pApField = pApFields.Create("NAME", , esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DESCRIPTION", , esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("SRCTYPE", , esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("SNAPON", , esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            '#  Watershed 
            pApLayer = cApLayers.Create("Watershed", False, 0, ApLayer.ApLayerCreation.FeatureWith1DVinZ)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", , esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            '# WatershedPoint 
            pApLayer = cApLayers.Create("WatershedPoint", False, 0, ApLayer.ApLayerCreation.FeatureWith1DVinZ)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", , esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("DRAINID", , esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("NAME", , esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DESCRIPTION", , esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("SRCTYPE", , esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ONRIVER", , esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            Dim iUseDescName As Integer = 1
            Dim pForm As ApForm = Nothing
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
            ' The layer collection and configuration node name go to FindApLayers, which fills
            ' sMsg and returns the status that FindLayersR passes back to OnClick.
            iReturn = ApConfig.FindApLayers(cApLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, m_caption, ApConfig.getExePath & ApConfigAHT.helpFileName, m_caption, 1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, pForm, 1) '0-No 1-YES
            ' Reached only when a custom form was requested; it reports the form's entries and
            ' then closes the form.
            If iUseCustForm > 0 Then
                Dim oUserForm As ApUserForm = CType(pForm, ApUserForm)
                sMsg = "The Text you enntered: " & oUserForm.txtCust.Text
                sMsg = sMsg & vbCrLf & "oUserForm.rbAM.Checked " & oUserForm.rbAM.Checked & vbCrLf & "oUserForm.rbPM.Checked " & oUserForm.rbPM.Checked

                MsgBox(sMsg, MsgBoxStyle.OkOnly)
                oUserForm.Close()
                oUserForm = Nothing

            End If

        Catch ex As Exception
            ' 2 falls into OnClick's Case Else, which shows sMsg.
            iReturn = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return iReturn
    End Function


End Class
