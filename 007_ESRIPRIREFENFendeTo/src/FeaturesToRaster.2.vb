' Adds an ArcMap command that converts feature layers chosen in a dialog into rasters with the
' FeatureToRaster_conversion tool. The registration functions place the class in the ArcMap
' command category when it is registered for COM. OnClick checks that the document is saved and
' calls FeatureToRasterWp. That method merges the common subbasin parameter fields with those of
' the current loss method and shows a shared selection form. It then optionally takes the extent
' and cell size from a reference dataset and runs one conversion per grid row into the configured
' raster folder. Tool errors are collected and shown once at the end, after the geoprocessor
' setting is restored.
Imports System
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports System.Xml
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' Exposed to COM with fixed class, interface and event GUIDs; the ProgId is the name ArcMap uses
''' to create the command.
''' </summary>
<ComClass("a14c5aa4-c01d-46ad-b3a0-2668c32f0aa5", "fe1ec3c4-6cda-4cce-b514-03a6e9861584", "968a4add-9da5-4953-9cbf-9a91966b1f8c"), ProgId("ESRI.PRIREFEN.FendeTo.FeaturesToRaster")> _
Public Class FeaturesToRaster
    Implements ESRI.ArcGIS.SystemUI.ICommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration; adds the class to the ArcMap command category through its
    ''' CLSID registry key.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The tripled braces escape a literal brace on each side of the placeholder, so a GUID g
        ' becomes "HKEY_CLASSES_ROOT\CLSID\{g}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Mirror of the registration: removes the same CLSID key from the ArcMap command category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region
#Region "Class Data and Instance"
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_activeview As IActiveView
    Private m_map As IMap
    Private m_mousecursor As IMouseCursor
    Private m_statusbar As IStatusBar
    Private m_hmsFunctions As New HMSFunctions
    Private m_utilsGen As New ApUtilsGen
    Private m_helpFile As String
    Private m_helpTopic As String
#End Region

    Public Sub New() 'instance constructor
        MyBase.New()
    End Sub

    '  *** Command objects override the properties below to supply information to the host customization environment.

#Region "Properties (Significant)"

    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get
        End Get
    End Property
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Return "Features to Rasters"
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get
            Return "GeoHMS9"
        End Get
    End Property
    Public ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get
        End Get
    End Property
    Public ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            ' Always enabled; the saved-document check is deferred to OnClick.
            Return True
        End Get
    End Property
    Public ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get
            Return m_helpFile
        End Get
    End Property
    Public ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Return "Features to Rasters"
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Return "Features to Rasters"
        End Get
    End Property
    'Activates the command
    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        ' The inner handler reports workflow exceptions, skipping any whose message equals "20000"
        ' in a case-insensitive text comparison. The outer handler catches exceptions raised while
        ' the inner one is handling, and reports them as an activation failure.
        Try
            Try
                ' Returns before touching the document when IsDocumentSaved gives False; the
                ' message text and tooltip are passed for that check to use.
                If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Me.Tooltip, False) = False Then Return 'Checks to make sure the TOC is saved and if applicable, ArcMap document is saved
                ' The document, focus map and view are re-read on each click, so the conversion
                ' targets the map that is in focus now.
                m_doc = CType(m_app.Document, IMxDocument)
                m_map = m_doc.FocusMap
                m_activeview = CType(m_map, IActiveView)
                m_mousecursor = New MouseCursor
                m_mousecursor.SetCursor(2)
                Call FeatureToRasterWp()
            Catch ex As Exception
                If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                    MsgBox(ex.Message, MsgBoxStyle.Information, Me.Caption)
                End If
            End Try
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    'Create command tool and retrieve help file and help context id
    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        Try
            m_app = CType(hook, IApplication)
            ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
            m_helpFile = ApConfig.helpFileName
            ' The help topic is read from the GenerateCNLayer function entry; an empty result
            ' falls back to the caption.
            m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateCNLayer", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Help_Topic), "", "")
            m_helpTopic = CStr(IIf(m_helpTopic = "", Caption, m_helpTopic))
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub
    Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Return "Convert Features to Rasters"
        End Get
    End Property
#End Region

#Region "Workflow procedures"
    ''' <summary>
    ''' Builds the field list, shows the selection form, then converts each selected row. Any
    ''' exception inside is shown in a message box titled "FeatureToRaster" and not rethrown, so
    ''' OnClick's handlers never see it.
    ''' </summary>
    Private Sub FeatureToRasterWp(Optional ByVal silent As Integer = 0)
        Try
            Dim subbasinFieldsCollection As ApFields = Nothing
            Dim fieldCopy As ApField
            Dim commonFields As ApFields = Nothing
            ' Common fields come from CommonParams under the SubbasinParams entry. Either this
            ' source or the loss-method fields may be missing, but not both.
            Dim paramList As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "SubbasinParams", "CommonParams/ApFields[@TagName='ApFields']", "", "")
            Dim subbasinFields As XmlNode = Nothing
            Dim lossFields As XmlNode
            Dim i As Integer

            If paramList IsNot Nothing Then
                commonFields = ApConfigWork.apProgMgr.GetApFields(paramList)
            End If
            subbasinFields = ApConfigWork.apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "SubbasinParams", "LossMethods", "", "")

            If subbasinFields IsNot Nothing Then
                ' Every loss-method child is scanned and must carry a Current attribute. The match
                ' on "True" is exact text, and when several children match, the last one's fields
                ' win because each match overwrites the collection.
                For i = 0 To subbasinFields.ChildNodes.Count - 1
                    lossFields = subbasinFields.ChildNodes.Item(i)
                    If lossFields.Attributes.GetNamedItem("Current").InnerXml = "True" Then
                        paramList = lossFields.SelectSingleNode("ApFields[@TagName='ApFields']")
                        If paramList IsNot Nothing Then
                            subbasinFieldsCollection = ApConfigWork.apProgMgr.GetApFields(paramList)
                        End If
                    End If
                Next
            End If

            ' Common fields keep priority; loss-method fields are added only for tag names not yet
            ' present. For example, common {A, B} and loss {B, C} give {A, B, C} with the common
            ' B. When only loss-method fields exist, they become the list itself, so the loop
            ' finds every tag and adds nothing.
            If commonFields Is Nothing And subbasinFieldsCollection Is Nothing Then
                MsgBox("SubbasinParams node under ApFunctions not defined correctly!")
                Exit Sub
            ElseIf subbasinFieldsCollection Is Nothing = False Then
                If commonFields Is Nothing Then commonFields = subbasinFieldsCollection
                For Each fieldCopy In subbasinFieldsCollection.Values
                    If commonFields.GetApFieldByTagName(fieldCopy.TagName) Is Nothing Then
                        commonFields.Add(fieldCopy, fieldCopy.TagName)
                    End If
                Next
            End If
            ' The form lives in a shared holder and is reused on later clicks with its previous
            ' entries. The merged fields are assigned only when the form is first created, so a
            ' reused form keeps its original field list.
            If HMSFeaturesToRasterForms.FeaturesSelection IsNot Nothing Then
                HMSFeaturesToRasterForms.FeaturesSelection.ShowDialog()
            Else
                Dim frmFeaturesToRaster As New frmFeaturesToRaster
                frmFeaturesToRaster.m_paramFields = commonFields
                HMSFeaturesToRasterForms.FeaturesSelection = frmFeaturesToRaster
                HMSFeaturesToRasterForms.FeaturesSelection.ShowDialog()
            End If
            ' If the holder is empty once the dialog closes, nothing is converted and the method
            ' ends.
            If HMSFeaturesToRasterForms.FeaturesSelection Is Nothing Then Exit Sub
            Dim outputLayers As New ApLayers
            Dim outputLayer As ApLayer
            Dim featureTagName As String
            Dim parameterTagName As String
            ' The last grid row is excluded; with 4 rows, indices 0 to 2 are read. Column 0 holds
            ' the feature tag name, which keys the output layer, and column 3 holds the parameter
            ' tag passed to Create.
            For i = 0 To HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows.Count - 2
                featureTagName = CStr(HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows(i).Cells(0).Value)
                parameterTagName = CStr(HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows(i).Cells(3).Value)
                ' Each row defines a new raster layer whose Name later forms the output raster
                ' file name.
                outputLayer = outputLayers.Create(featureTagName, False, ApLayer.ApLayerType.ApRasterLayer, ApLayer.ApLayerCreation.ApNew, Nothing, esriGeometryType.esriGeometryNull, CType(0, esriFeatureType), False, parameterTagName)
                outputLayers.Add(outputLayer, outputLayer.TagName)
            Next
            Dim gpUtilities As IGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            Dim errMessage As String = ""
            Dim gp As IGeoProcessor = New GeoProcessor()
            Dim parameters As IVariantArray
            Dim refData As String = HMSFeaturesToRasterForms.FeaturesSelection.txtRefRaster.Text
            Dim outCellSize As String = HMSFeaturesToRasterForms.FeaturesSelection.txtCellsize.Text
            ' A non-numeric entry, such as "abc" or an empty box, becomes an empty string. It is
            ' filled from a reference raster below, or passed to the tool empty if none supplies a
            ' value.
            If Not IsNumeric(outCellSize) Then outCellSize = ""
            If refData <> "" Then
                Dim refDataGdb As IDataset = Nothing
                ' Opening failures are swallowed, leaving refDataGdb as Nothing, so no extent or
                ' cell size is taken from the reference.
                Try
                    refDataGdb = gpUtilities.OpenDatasetFromLocation(refData)
                Catch ex As Exception

                End Try
                If Not refDataGdb Is Nothing Then
                    Dim fileGdbDs As IGeoDataset = CType(refDataGdb, IGeoDataset)
                    Dim env As IEnvelope = fileGdbDs.Extent
                    ' The extent string lists the four bounds separated by spaces in XMin YMin
                    ' XMax YMax order; for example, bounds 0, 0, 100, 50 give "0 0 100 50".
                    Dim extent As String = CStr(env.XMin) + " " + CStr(env.YMin) + " " + CStr(env.XMax) + " " + CStr(env.YMax)
                    If TypeOf refDataGdb Is IRasterDataset Then
                        ' For a raster, the reference path is appended after the four bounds; this
                        ' form is tried first, and the plain extent is the fallback.
                        Dim rasterExtent As String = extent + " " + refData
                        ' A default raster is created from the dataset so its mean cell size can
                        ' be measured; errMessage is passed along to that call.
                        fileGdbDs = CType(CType(refDataGdb, IRasterDataset).CreateDefaultRaster(), IGeoDataset)
                        'Get the cellSize if it is not set
                        If outCellSize = "" Then outCellSize = CStr(RasterHelper.GetMeanCellSize(CType(fileGdbDs, ESRI.ArcGIS.Geodatabase.IRaster), errMessage))
                        Try
                            gp.SetEnvironmentValue("extent", rasterExtent)
                        Catch ex As Exception
                            'An error occured trying to reset the environment to the extent of the raster: for example the name of the raster may be too long
                            'try setting the env to the extent of the feature dataset
                            Try
                                ' If both settings fail, the extent environment is left unchanged.
                                gp.SetEnvironmentValue("extent", extent)
                            Catch ex1 As Exception

                            End Try
                        End Try
                    Else

                        Try
                            ' Non-raster reference data sets only the plain extent; no cell size
                            ' is taken from it.
                            gp.SetEnvironmentValue("extent", extent)
                        Catch ex As Exception

                        End Try

                    End If
                End If
            End If
            ' The output folder is looked up by the map's element name. Each raster is written to
            ' this folder, plus a backslash and the layer name.
            Dim rasterOutput As String = ApConfigWork.apProgMgr.GetRasterLocation(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetElementName(m_map))
            Dim setAddOutputsToMap As Boolean = gp.AddOutputsToMap
            ' Forced to True so each new raster is added to the map; the previous value is
            ' restored in the Finally block below.
            gp.AddOutputsToMap = True

            Dim progressDialog2 As IProgressDialog2
            Dim progressDialogFact As IProgressDialogFactory = New ProgressDialogFactoryClass()
            ' The dialog has no step range; only its description changes for each row.
            progressDialog2 = CType(progressDialogFact.Create(Nothing, 0), IProgressDialog2) ' Dialog to display progress
            progressDialog2.Title = Me.Caption
            progressDialog2.Animation = esriProgressAnimationTypes.esriProgressSpiral
            Try
            Dim featureType As String
            Dim valueField As String
            Dim gpResult As IGeoProcessorResult
            Dim gpErrCount As Integer

            ' Reads the same rows as the layer loop above, so each tag name finds the layer
            ' created for it. Column 1 is passed as the input features and column 2 as the value
            ' field.
            For i = 0 To HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows.Count - 2
                featureTagName = CStr(HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows(i).Cells(0).Value)
                featureType = CStr(HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows(i).Cells(1).Value)
                valueField = CStr(HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows(i).Cells(2).Value)
                outputLayer = outputLayers.GetApLayerByTagName(featureTagName)

                parameters = New VarArray
                parameters.Add(featureType) ' param for feature layer
                parameters.Add(valueField)
                ' The parameters follow the tool's order: input features, value field, output
                ' raster path, cell size.
                parameters.Add(rasterOutput + "\" + outputLayer.Name)
                parameters.Add(outCellSize)
                m_mousecursor.SetCursor(2) 'Set cursor
                m_app.StatusBar.Message(0) = "Creating " + rasterOutput + "\" + outputLayer.Name 'Update status bar message
                progressDialog2.Description = "Creating " + rasterOutput + "\" + outputLayer.Name ' Description of what is being done
                gpResult = gp.Execute("FeatureToRaster_conversion", parameters, Nothing) ' Call the gp function
                m_mousecursor.SetCursor(2) 'Set cursor
                ' Only error severity passes this test; warnings do not. All messages of a failing
                ' run are appended, each after a line break, and the loop goes on to the next row.
                If gpResult.MaxSeverity > esriGPMessageSeverity.esriGPMessageSeverityWarning Then
                    For gpErrCount = 0 To gpResult.MessageCount - 1
                        errMessage = errMessage + vbCrLf + gpResult.GetMessage(gpErrCount)
                    Next
                End If
            Next
            Finally
                ' Runs even when a conversion throws, so the caller's AddOutputsToMap setting is
                ' restored and the dialog hidden before the outer handler reports the exception.
                gp.AddOutputsToMap = setAddOutputsToMap
                progressDialog2.HideDialog()
            End Try
            ' Success is reported only when errMessage stayed empty through the cell-size lookup
            ' and every conversion.
            If errMessage = "" Then
                MsgBox("Feature to raster conversion successfully completed!", MsgBoxStyle.Information, Caption)
            Else
                MsgBox(errMessage, MsgBoxStyle.OkOnly)
            End If
            progressDialog2 = Nothing
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "FeatureToRaster")
        End Try
    End Sub
#End Region

End Class
