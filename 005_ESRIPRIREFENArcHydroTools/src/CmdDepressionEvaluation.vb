' An ArcMap command that, on click, loads the Arc Hydro configuration and checks that the document
' is saved and a Spatial Analyst license is present. It then has FindLayersR resolve an input DEM
' raster and two polygon layers, Depression and DepressionDArea. It derives a z-unit factor from
' the DEM and the map and runs the depression evaluation under a cancellable progress dialog.
' Afterwards it applies symbology to both polygon layers and reports success. OnCreate stores the
' application that OnClick later uses for framework loading and the save check.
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
<Guid("0772fac4-3b0f-4738-a38d-7809509ac964")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdDepressionEvaluation")> _
Public Class CmdDepressionEvaluation
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "0772fac4-3b0f-4738-a38d-7809509ac964"
    Public Const InterfaceId As String = "8db49725-c191-4f8c-8eae-b254c362fe71"
    Public Const EventsId As String = "0374329a-1e04-45a7-b687-4cb42a096213"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, placing the command in ArcMap's command
    ''' category.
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
            m_caption = "Depression Evaluation"  'localizable text
            ' Unlike the caption, the message and tooltip show the full type name,
            ' ESRI.PRIREFEN.ArcHydroTools.CmdDepressionEvaluation.
            m_message = Me.GetType().ToString
            m_toolTip = Me.GetType().ToString ' localizable text

            m_name = Me.GetType().Name 'unique id, non-localizable (e.g. "MyCategory_MyCommand")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The command is enabled only when the hook is an ArcMap application; CType throws if the hook
    ''' does not implement IApplication.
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
            If Not ApConfig.ApFrameworkLoaded(Me.m_application, False, Me.GetType.ToString) Then Exit Sub 'didn't OnCreate.pApp so can't load framework
            ' to load framework need Arc Objects ApFramework, ApDotNet compiled
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ' The configuration is loaded only when not yet loaded, so later clicks reuse it.
                Call ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApFramework.ApConfigBasic.ProgDebugLevel, "")
            End If


            ' Stops when the document is not saved, as reported by IsDocumentSaved.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(Me.m_application, "", m_caption, False) Then
                Exit Sub 'cancel out as it should be saved
            End If
            ' The debug level is a bit mask; And isolates the verbose flag, so logging happens
            ' only when that bit is set.
            If (ApFramework.ApConfigBasic.ProgDebugLevel And ApFramework.ProgDebugLevels.Debug_2_Verbose) = ApFramework.ProgDebugLevels.Debug_2_Verbose Then
                '9/6/2009 LogFile System
                Call Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)

            End If
            Dim sError As String
            ' Any non-empty license message ends the click before the layers are searched.
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(sError)
            If sError <> "" Then
                MsgBox(sError, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            Dim cApLayers As ApLayers
            Dim sMsg As String = ""
            Dim iReturn As Integer
            iReturn = FindLayersR(cApLayers, sMsg)
            ' Unlike the delineation command, Case 0 is empty and execution continues after the
            ' Select; 1 exits silently and other values show sMsg first.
            Select Case iReturn
                Case 0
                Case 1
                    Exit Sub
                Case Else
                    'Error
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                    Exit Sub
            End Select
            Dim predemGrid As ESRI.ArcGIS.Geodatabase.IGeoDataset

            ' The DEM layer's raster is used as a geodataset so its z units can be compared with
            ' the map.
            predemGrid = CType(cApLayers.GetApLayerByTagName("DEM").pLayer, ESRI.ArcGIS.Carto.IRasterLayer).Raster
            Dim dZFactor As Double
            ' The factor from the DEM and the map is passed to DepressionEvaluation along with the
            ' layers.
            dZFactor = GDBHelper.ReturnZUnitFactor(predemGrid, ApConfigWork.apProgMgr.pMap, sError)
            'Call the function



            Dim pTrackCancel As ITrackCancel
            ' The same cancel tracker goes to the progress dialog and to the operation, so Cancel
            ' reaches the running evaluation.
            pTrackCancel = New CancelTracker
            Dim pProgressDialogFactory As ESRI.ArcGIS.Framework.IProgressDialogFactory
            pProgressDialogFactory = New ProgressDialogFactory
            Dim pStepProgressor As IProgressDialog2
            pStepProgressor = pProgressDialogFactory.Create(pTrackCancel, 0)
            pStepProgressor.Description = "Evaluating depressions..."
            pStepProgressor.Title = m_caption
            pStepProgressor.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pStepProgressor.CancelEnabled = True

            ' Finally hides the dialog even when the operation throws; the exception then reaches
            ' the outer Catch and is shown.
            Try
                ' The operation receives the program manager and configuration node as well as the
                ' resolved layers, and reports failure through sError.
                ArcHydroOP.DepressionEvaluation(ApConfigWork.apProgMgr, ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), cApLayers, dZFactor, 0, pTrackCancel, Nothing, sError)
            Finally
                pStepProgressor.HideDialog()
            End Try
            pStepProgressor = Nothing

            pTrackCancel = Nothing
            ' An error from the operation ends the click before symbology is applied or success is
            ' reported.
            If sError <> "" Then
                MsgBox(sError, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If
            'retrieve layers
            Dim pApLayerF, pApLayerD As ApLayer
            ' The two output layers are looked up by the same tag names FindLayersR used to create
            ' them.
            pApLayerF = cApLayers.GetApLayerByTagName("Depression")
            pApLayerD = cApLayers.GetApLayerByTagName("DepressionDArea")

            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pApLayerF, False)
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pApLayerD, False)

            ' The success message appears only after both layers have been given symbology without
            ' an exception.
            MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try

    End Sub
    ''' <summary>
    ''' Describes the DEM input and the Depression and DepressionDArea polygon layers with their
    ''' fields, then returns FindApLayers' status. Any exception gives 2 and a message prefixed
    ''' "FindLayers,-192".
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, _
                                       ByRef sMsg As String _
                                     ) As Integer
        Dim iReturn As Integer = 0
        Dim pApLayer As ApLayer
        Dim pApField As ApField

        Dim iUseCustForm As Integer
        Try
            Dim pProgMgr = ApConfigWork.apProgMgr
            If cApLayers Is Nothing Then cApLayers = New ApLayers

            ' Always replaces the collection, so even one passed in by the caller is discarded and
            ' the search starts empty.
            cApLayers = New ApLayers


            '# DEM 
            pApLayer = cApLayers.Create("DEM", True, ApLayer.ApLayerType.RasterType)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            '# Depression 
            pApLayer = cApLayers.Create("Depression", False, 0, ApLayer.ApLayerType.PolygonType, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            Dim pApFields As ApFields
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", , esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("GRIDID", , esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DRAINID", , esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            'Date Nov 3, 2010
            pApField = pApFields.Create("ISSINK", , esriFieldType.esriFieldTypeSmallInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FILLDEPTH", , esriFieldType.esriFieldTypeDouble)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FILLAREA", , esriFieldType.esriFieldTypeDouble)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FILLVOLUME", , esriFieldType.esriFieldTypeDouble)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("BOTTOMELEV", , esriFieldType.esriFieldTypeDouble)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FILLELEV", , esriFieldType.esriFieldTypeDouble)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DRAINAREA", , esriFieldType.esriFieldTypeDouble)
            pApFields.Add(pApField, pApField.TagName)

            ' DepressionDArea carries only HYDROID and GRIDID besides its defaults.
            pApLayer = cApLayers.Create("DepressionDArea", False, 0, ApLayer.ApLayerType.PolygonType, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", , esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("GRIDID", , esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)

            Dim iUseDescName As Integer = 1
            Dim pForm As ApForm = Nothing
            ' iUseCustForm is never assigned, so pForm stays Nothing and iUseDescName stays 1.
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
            ' FindApLayers resolves the described layers against the configuration node named for
            ' ArcHydroTools.xml, filling sMsg, and its return is passed back to OnClick.
            iReturn = ApConfig.FindApLayers(cApLayers, ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), sMsg, m_caption, ApConfig.getExePath & ApConfigAHT.helpFileName, m_caption, 1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, pForm, 1) '0-No 1-YES

        Catch ex As Exception
            ' 2 falls into OnClick's Case Else, which shows sMsg.
            iReturn = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return iReturn
    End Function


End Class
