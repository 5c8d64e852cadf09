' Implements an ArcMap command that converts feature classes to rasters in one batch, with one
' Feature to Raster geoprocessing run for each row of a selection dialog. OnCreate keeps the
' application hook and loads the BrinoDor.xml configuration. OnClick requires a saved document,
' caches the focus map and calls FeatureToRasterWp. That method merges the common SubbasinParams
' fields with the fields of the current loss method and hands them to the dialog. It then reads
' the grid rows back, can take the extent and cell size from a reference dataset, and writes each
' raster into the raster folder configured for the focus map. Tool errors are gathered into one
' message shown at the end.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

<ComClass(FeaturesToRaster.ClassId, FeaturesToRaster.InterfaceId, FeaturesToRaster.EventsId), _
ProgId("ESRI.PRIREFEN.FendeTo.FeaturesToRaster")> _
Public Class FeaturesToRaster
    Implements ESRI.ArcGIS.SystemUI.ICommand

    ''' <summary>
    ''' Set from the OnCreate hook; OnClick and Enabled read the document from it, and the workflow
    ''' uses its status bar.
    ''' </summary>
    Private m_app As IApplication
    ''' <summary>
    ''' m_doc, m_map and m_activeview are refreshed from the focus map on every click, so they
    ''' follow the map active at that moment; m_map feeds the raster output location lookup.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created anew on each click and set to the same cursor before and after each tool run.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' Filled in OnCreate from the configuration; HelpFile returns it as is.
    ''' </summary>
    Private m_helpFile As String
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen
    Private m_paramField As String
    Private m_paramPolygon As String
    Private m_editor As IEditor

#Region "COM GUIDs"
    ''' <summary>
    ''' Fixed COM identities used by the ComClass attribute; ArcMap registration is keyed on the
    ''' class GUID, so changing ClassId makes it a different component.
    ''' </summary>
    Public Const ClassId As String = "a14c5aa4-c01d-46ad-b3a0-2668c32f0aa5"
    Public Const InterfaceId As String = "fe1ec3c4-6cda-4cce-b514-03a6e9861584"
    Public Const EventsId As String = "968a4add-9da5-4953-9cbf-9a91966b1f8c"
#End Region

    ''' <summary>
    ''' Register function called when component is registered for ArcGIS.
    ''' </summary>
    ''' <param name="registerType"></param>
    ''' <remarks>Register the component in the ArcMap commands category.</remarks>
    <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Runs when the assembly is registered for COM, adding the class to the ArcMap commands
        ' category.
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Unregister function called when component is unregistered for ArcGIS.
    ''' </summary>
    ''' <param name="registerType"></param>
    ''' <remarks>Unregister the component.</remarks>
    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute(), System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces give literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{a14c5aa4-c01d-46ad-b3a0-2668c32f0aa5} for this class.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds the same key as registration, so MxCommands removes the entry added there.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#Region "ICommand Members"

    ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get
            ' Nothing converts to 0 for an Integer, so no bitmap handle is supplied.
            Return Nothing
        End Get
    End Property

    ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Return "Features to Rasters"
        End Get
    End Property

    ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get
            Return "GeoHMS9"
        End Get
    End Property

    ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get
            ' Nothing converts to False, so the command never appears checked.
            Return Nothing
        End Get
    End Property

    ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            Dim commandEnabled As Boolean
            Dim mxdoc As IMxDocument

            mxdoc = m_app.Document

            ' The result is True unconditionally; no document or map state is tested.
            commandEnabled = True

            Return commandEnabled
        End Get
    End Property

    ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get
            Return m_helpFile
        End Get
    End Property

    ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Return "Features to Rasters"
        End Get
    End Property

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Return "Features to Rasters"
        End Get
    End Property

    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick

        Try
            Try
                ' IsDocumentSaved shows the prompt with the tooltip as its title; a False result
                ' ends the click before any map state is touched.
                Dim bDocSaved As Boolean = _
                    apProgMgr.pUtils.IsDocumentSaved _
                        (m_app, _
                        "Please save the ArcMap document before continuing.", Me.Tooltip, False)
                If Not bDocSaved Then
                    Return
                End If

                ' Initialize the app global variables
                m_doc = CType(m_app.Document, IMxDocument)
                m_map = m_doc.FocusMap
                m_activeview = CType(m_map, IActiveView)
                m_mousecursor = New MouseCursor
                m_mousecursor.SetCursor(2)

                ' FeatureToRasterWp catches its own exceptions, so the handlers below mainly see
                ' failures from the setup lines above.
                FeatureToRasterWp(0)


            Catch excep As Exception
                ' An exception whose message is exactly the text 20000 (compared
                ' case-insensitively) is dropped silently; any other message is shown with the
                ' caption as title.
                If StrComp(excep.Message, 20000, CompareMethod.Text) = 0 Then
                Else
                    ' Error to be reported
                    MsgBox(excep.Message, MsgBoxStyle.Information, Caption)
                End If
            Finally
            End Try
        Catch ex As Exception
            ' This outer handler reports failures raised by the inner handler itself, such as an
            ' error while showing its message box.
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, _
                "Warning", , -1)
        End Try

    End Sub

    ''' <summary>
    ''' The hook is kept as the application, and BrinoDor.xml is loaded as configuration. Any
    ''' failure here is reported as a creation failure and does not propagate.
    ''' </summary>
    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate

        Try
            m_app = hook
            ' BrinoDor.xml is loaded first because the help file name and help topic below are
            ' both read from that configuration.
            ApConfig.initConfig("BrinoDor.xml", False)
            m_helpFile = ApConfig.helpFileName
            ' The help topic comes from the GenerateCNLayer function parameters, keyed by the tool
            ' help topic resource string, with an empty default.
            m_helpTopic = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, _
                "GenerateCNLayer", apProgMgr.GetResString(ApKeyConstants.resStrToolHelpTopic), _
                "", "")
            ' An empty topic falls back to the caption, e.g. Features to Rasters.
            m_helpTopic = IIf(m_helpTopic = "", Caption, m_helpTopic)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, _
                "Warning", , -1)
        End Try

    End Sub

    ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Return "Convert Features to Rasters"
        End Get
    End Property

#End Region


    ''Feature to Raster Conversion Workprocess
    Private Sub FeatureToRasterWp(ByVal silent As Integer)

        ' Field definitions come from two places: t holds the SubbasinParams CommonParams ApFields
        ' and p_paramfields holds the ApFields of the current loss method; each stays Nothing when
        ' its node is missing.
        Dim p_paramfields As ApFields
        Dim t As ApFields
        Dim apLCMap As ApLayers
        'XML variables
        Dim xmlLCNodeList As XmlNode

        'ApLayer List variables
        Dim apl As ApLayer
        Dim apsourceLayer As ApLayer
        Dim pRasterLocation As String
        Dim pdataset As IDataset

        'geoprocessing variables
        Dim gp As GeoProcessor
        Dim results As IGeoProcessorResult
        Dim i As Integer
        Dim mcellsize As String
        Dim prevAddOutputsToMap As Boolean
        Dim mgputilties As GPUtilities
        Dim gp_i As Integer
        Dim mmessage As String
        Dim xmlLCNodecolumn As XmlNode
        Dim fieldname As String
        Dim additionalinfo As String
        Dim iArray_gp As IVariantArray
        Dim paramNodelocation As XmlNode
        Dim geodataset1 As IGeoDataset
        Dim rasterdataset1 As IRasterDataset
        'progress bar variables
        Dim progDlg As IProgressDialog2
        Dim progDlgFact As IProgressDialogFactory
        Dim lcTagname As String
        Dim lctype As String
        Dim extenttext As String
        Try
            'Get the parameters node for featuretoraster nodes
            paramNodelocation = apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "SubbasinParams", "CommonParams/ApFields[@TagName='ApFields']")
            ' Common fields are read only when the CommonParams ApFields node exists.
            If Not paramNodelocation Is Nothing Then
                t = apProgMgr.GetApFields(paramNodelocation)
            End If
            xmlLCNodeList = apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "SubbasinParams", "LossMethods")
            If Not xmlLCNodeList Is Nothing Then
                ' Every LossMethods child whose Current attribute reads True supplies
                ' p_paramfields; if several are marked, the last one in document order wins
                ' because each overwrites the one before.
                For i = 0 To xmlLCNodeList.ChildNodes.Count - 1
                    xmlLCNodecolumn = xmlLCNodeList.ChildNodes.Item(i)
                    If xmlLCNodecolumn.Attributes.GetNamedItem("Current").InnerXml = "True" Then
                        'Set the landcoverfieldapfields
                        paramNodelocation = xmlLCNodecolumn.SelectSingleNode("ApFields[@TagName='ApFields']")
                        If Not paramNodelocation Is Nothing Then
                            'land use and soilfields
                            p_paramfields = apProgMgr.GetApFields(paramNodelocation)
                        End If
                    End If
                Next
            End If

            ' With neither group configured there is nothing to offer the dialog, so the user is
            ' told and nothing is converted.
            If t Is Nothing And p_paramfields Is Nothing Then
                MsgBox("SubbasinParams node under ApFunctions not defined correctly!")
                Exit Sub
            End If

            'concatenate the fields from the two groups
            If t Is Nothing Then
                ' When only loss-method fields exist, t becomes that same collection, so the merge
                ' below finds every tag already present and adds nothing.
                t = p_paramfields
            End If
            If Not p_paramfields Is Nothing Then
                Dim targetField As ApField
                ' The merge keeps the common entry when tags clash: with common tags A and B and
                ' loss-method tags B and C, t ends up with A, the common B, then C. t is changed
                ' in place.
                For Each targetField In p_paramfields.Values
                    'Add new fields 
                    If t.GetApFieldByTagName(targetField.TagName) Is Nothing Then
                        t.Add(targetField, targetField.TagName)
                    End If
                Next targetField
            End If

            'dialog
            If Not (HMSFeaturesToRasterForms.FeaturesSelection Is Nothing) Then
                ' An existing dialog is shown again as is; m_paramFields is assigned only when the
                ' form is first created, so later clicks keep the field set from that first time.
                HMSFeaturesToRasterForms.FeaturesSelection.ShowDialog()
            Else
                Dim frm As New frmFeaturesToRaster
                ' m_paramFields is set through the form class, not the new instance, so it is a
                ' shared member seen by every instance.
                frmFeaturesToRaster.m_paramFields = t
                HMSFeaturesToRasterForms.FeaturesSelection = frm
                HMSFeaturesToRasterForms.FeaturesSelection.ShowDialog()

            End If
            If Not HMSFeaturesToRasterForms.FeaturesSelection Is Nothing Then
                apLCMap = New ApLayers

                ' Count - 2 leaves out the grid's last row, so a grid with 4 rows yields indices 0
                ' to 2; column 0 names the layer and column 3 is passed to Create as its last
                ' argument.
                For gp_i = 0 To HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows.Count - 2
                    fieldname = HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows.Item(gp_i).Cells.Item(0).Value
                    lctype = HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows.Item(gp_i).Cells.Item(3).Value
                    apl = apLCMap.Create(fieldname, False, _
                                ApLayer.ApLayerType.ApGeneralLayer, _
                                ApLayer.ApLayerCreation.ApCreateNone, _
                                Nothing, esriGeometryType.esriGeometryNull, _
                                Nothing, False, lctype)
                    ' Layers are keyed by TagName; the second loop looks each one up again by the
                    ' column 0 value to get the output name.
                    apLCMap.Add(apl, apl.TagName)
                Next

                mgputilties = New GPUtilitiesClass
                mmessage = ""
                'Set the GP environmental variables
                gp = New GeoProcessor
                'Set extent 

                extenttext = HMSFeaturesToRasterForms.FeaturesSelection.txtRefRaster.Text

                ' Cell size text that isn't numeric is cleared, so it can be taken from a
                ' reference raster below or left empty for the tool.
                mcellsize = HMSFeaturesToRasterForms.FeaturesSelection.txtCellsize.Text

                If Not IsNumeric(mcellsize) Then
                    mcellsize = ""
                End If
                ' A reference dataset path sets the processing extent; if the dataset can't be
                ' opened, the exception is ignored and no extent is set.
                If extenttext <> "" Then
                    Try
                        pdataset = mgputilties.OpenDatasetFromLocation(extenttext)
                    Catch ex As Exception
                        ' continue to calculate 
                    End Try
                    Dim refextent As String
                    Dim refrastername As String
                    Dim refenvelope As IEnvelope
                    If Not pdataset Is Nothing Then
                        geodataset1 = pdataset
                        refenvelope = geodataset1.Extent
                        ' The extent string is the four envelope bounds separated by spaces; XMin
                        ' 0, YMin 0, XMax 1000 and YMax 500 give 0 0 1000 500.
                        refextent = CStr(refenvelope.XMin) & " " & CStr(refenvelope.YMin) & " " & CStr(refenvelope.XMax) & " " & CStr(refenvelope.YMax)
                        If TypeOf pdataset Is IRasterDataset Then
                            ' For a raster, the path is appended after the bounds; if the
                            ' environment rejects that form, the plain bounds are tried, and a
                            ' second failure leaves the extent unset.
                            refrastername = refextent & " " & extenttext
                            rasterdataset1 = pdataset
                            geodataset1 = rasterdataset1.CreateDefaultRaster

                            If mcellsize = "" Then
                                ' A blank cell size is taken as the mean cell size of the
                                ' reference raster's default raster; a number the user entered is
                                ' kept.
                                mcellsize = RasterHelper.GetMeanCellSize(CType(geodataset1, IRaster), mmessage)
                            End If
                            Try
                                gp.SetEnvironmentValue("extent", refrastername)
                            Catch ex As Exception
                                Try
                                    gp.SetEnvironmentValue("extent", refextent)
                                Catch ex0 As Exception
                                End Try
                            End Try
                        Else
                            Try
                                ' Non-raster sources contribute only their bounds; a rejected
                                ' value is ignored.
                                gp.SetEnvironmentValue("extent", refextent)
                            Catch ex0 As Exception
                            End Try
                        End If
                    End If
                End If

                ' Every output raster goes into the raster location configured for the focus map's
                ' element name.
                pRasterLocation = apProgMgr.GetRasterLocation _
                  (HMSConfig.HMSConfigNodeName, apProgMgr.GetElementName(m_map))

                'Turn on the Add Output To Map
                prevAddOutputsToMap = gp.AddOutputsToMap
                ' Outputs are added to the map during the runs; the Finally block restores the
                ' previous setting even if a run throws.
                gp.AddOutputsToMap = True

                progDlgFact = New ProgressDialogFactory
                ' The progress dialog is created before the loop, its description follows the
                ' raster being built, and Finally hides it.
                progDlg = progDlgFact.Create(Nothing, Nothing)
                progDlg.Title = Caption
                progDlg.Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral

                Try

                For gp_i = 0 To HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows.Count - 2

                    ' Column 1 is the input features and column 2 the value field; together with
                    ' the output path and the cell size they form the four positional Feature to
                    ' Raster arguments, in that order.
                    fieldname = HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows.Item(gp_i).Cells.Item(0).Value
                    lcTagname = HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows.Item(gp_i).Cells.Item(1).Value
                    additionalinfo = HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows.Item(gp_i).Cells.Item(2).Value
                    apsourceLayer = apLCMap.GetApLayerByTagName(fieldname)
                    'Features to raster task
                    iArray_gp = New VarArrayClass
                    iArray_gp.Add(lcTagname)
                    iArray_gp.Add(additionalinfo)
                    ' The output path is the raster location, a backslash and the layer name, so
                    ' location D and name landuse give D\landuse.
                    iArray_gp.Add(pRasterLocation & "\" & apsourceLayer.Name)
                    iArray_gp.Add(mcellsize)
                    m_mousecursor.SetCursor(2)
                    m_app.StatusBar.Message(0) = "Creating " & pRasterLocation & "\" & apsourceLayer.Name

                    progDlg.Description = "Creating " & pRasterLocation & "\" & apsourceLayer.Name
                    ' A failed run does not stop the loop; its messages are collected and the next
                    ' row is processed.
                    results = gp.Execute("FeatureToRaster_conversion", iArray_gp, Nothing)

                    m_mousecursor.SetCursor(2)
                    ' Check Error Status
                    If results.MaxSeverity > 1 Then
                        ' Only a maximum severity above 1, meaning an error rather than a warning,
                        ' adds the run's messages to mmessage.
                        For i = 0 To results.MessageCount - 1
                            mmessage = mmessage & vbNewLine & results.GetMessage(i)
                        Next
                    End If

                Next

                ' Any text in mmessage is shown in place of the success message.
                If mmessage = "" Then
                    MsgBox("Feature to raster conversion successfully completed!", MsgBoxStyle.Information, Caption)
                Else
                    MsgBox(mmessage)
                End If

                Finally
                    'Set the original Add Outputs to map
                    gp.AddOutputsToMap = prevAddOutputsToMap
                    progDlg.HideDialog()
                End Try
                progDlg = Nothing

            End If
        Catch ex As Exception
            ' Any exception in the workflow ends it with a message titled FeatureToRaster; rasters
            ' created before the failure are left in place.
            MsgBox(ex.Message, MsgBoxStyle.Information, "FeatureToRaster")
        End Try

    End Sub

End Class
