' Adds an ArcMap command that creates drainage line structures from the layers the user binds in a
' custom form. OnCreate keeps the application hook and enables the command only inside ArcMap.
' OnClick first checks the framework, the configuration, that the document is saved and that a
' Spatial Analyst license is available. It then calls FindLayersR to fill an ApLayers collection
' and read the form's options, reads numeric settings from the ArcHydroTools.xml configuration
' with fallbacks, and runs ArcHydroOp.CreateDrainageLineStructures under a cancellable progress
' dialog. On success it adds the StreamFlowDir and StreamLink rasters and the output table to the
' map, looking each layer up in the shared collection by tag name.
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
Imports ESRI.ArcGIS.Geoprocessing


''' <summary>
''' COM identity of the command; this GUID must stay equal to ClassId below, because registration
''' writes it under the ArcMap commands category.
''' </summary>
<Guid("bf319a04-022b-49de-bb27-7ec0473e4d0a"), _
ClassInterface(ClassInterfaceType.None), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdCreateDrainageLineStructures")> _
Public Class CmdCreateDrainageLineStructures
    Inherits BaseCommand
    ''' <summary>
    ''' Application hook saved by OnCreate; OnClick passes it to the framework-loaded and
    ''' document-saved checks.
    ''' </summary>
    Dim m_application As ESRI.ArcGIS.Framework.IApplication

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class to the ArcMap command
    ''' category, so the command can be placed on toolbars.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Counterpart of RegisterFunction; runs on unregistration so the category entry is removed
    ''' along with the class.
    ''' </summary>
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
        ' The doubled braces in the format string produce literal braces around the GUID in the
        ' registry key.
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
    Public Const ClassId As String = "bf319a04-022b-49de-bb27-7ec0473e4d0a"
    Public Const InterfaceId As String = "8dc42ceb-5073-45c4-8e87-e4e67f448089"
    Public Const EventsId As String = "98c04cc8-00f4-4b2b-9d63-a3d3dfcae430"
    ''' <summary>
    ''' Sets the command's metadata; m_caption is also reused as the title of every message box and
    ''' of the progress dialog. Errors are only traced, so a failure leaves the command built with
    ''' whatever was already set.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try

            m_category = "Arc Hydro Tools"  'localizable text 
            '***This is used for application check**********
            m_caption = "Create Drainage Line Structures"
            m_message = Me.GetType().ToString
            m_toolTip = Me.GetType().ToString
            m_name = Me.GetType().Name  'unique id, non-localizable (e.g. "MyCategory_ArcMapcommand")

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs once when ArcMap creates the command; a Nothing hook leaves both the stored application
    ''' and the enabled flag untouched.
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
    ''' Runs the whole tool. An exception from any step reaches the outer Catch, which hides the
    ''' progress dialog if one was created and shows the message.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApLayers As ApLayers
        Dim pFCl As ApLayer
        Dim sMsg As String
        Dim sErr As String
        Dim bClearRightAngles As Boolean
        Dim bOptUseRasterExtent As Boolean
        Dim iprogmgr As IProgressDialog2 = Nothing

        Try
            'Common part
            If Not ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then Exit Sub

            ' Loads the configuration only on the first click; later clicks skip the init because
            ' XMLLoaded is already true.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ESRI.PRIREFEN.ApFramework.ApConfigBasic.ProgDebugLevel)
            End If
            ' The tool runs only on a saved document; if the check fails, the click ends here.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, , m_caption, False) Then Exit Sub
            '**************************************


            Dim sXMLFilelName As String = ApConfig.ConfigNodeName("ArcHydroTools.xml")
            ' Refreshes the debug level from the configuration node on every click, so the log
            ' test below uses the current setting.
            ESRI.PRIREFEN.ApFramework.ApConfigBasic.ProgDebugLevel = (ESRI.PRIREFEN.ApFramework.ApConfigWork.pApProgMgr.GetProgDebug(sXMLFilelName, ""))

            ' Bit value 2 of the debug level turns on this log line; for example, level 3 (binary
            ' 11) logs and level 1 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"))

            'Spatial analysist check

            RasterHelper.CheckSpatialAnalystLicense(sErr)
            ' The license check reports through sErr; any non-empty text stops the tool before the
            ' layer form is shown.
            If sErr <> "" Then
                MsgBox(sErr, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            sMsg = ""


            Dim iResult As Integer
            Dim IslandFlagFieldName As String = ""

            ' pApLayers is still Nothing here; FindLayersR creates and fills it ByRef and returns
            ' the island flag field and the two checkbox options the same way. A return of 1 means
            ' the user cancelled, so the tool exits quietly; any other non-zero value carries
            ' error text in sMsg.
            iResult = FindLayersR(pApLayers, IslandFlagFieldName, bClearRightAngles, bOptUseRasterExtent, sMsg)
            If iResult <> 0 Then
                If iResult = 1 Then
                    Exit Sub
                Else
                    'Error condition; or no available layer loaded
                    ApConfigG.ShowMessage(sMsg)
                    Exit Sub

                End If

            End If

            Dim itrackCancel As ITrackCancel

            Dim ivProcessingThreshold As Integer
            Dim sProcessingThreshold As String
            Dim ivnCells4ShortLine As Double
            Dim svnCells4ShortLine As String


            Dim sStepSize As String
            Dim sAssignStartElevation As String

            ' The step size comes from the BurnStreamSlope section. Empty or non-numeric text
            ' falls back to 0.75, then passes through ParseNumberWithRegionalSettingsDelimiter
            ' before CDbl converts it in the call below.
            sStepSize = ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "BurnStreamSlope", "StepSize", "", "")
            sStepSize = IIf(sStepSize = "", 0.75, sStepSize)
            sStepSize = IIf(IsNumeric(sStepSize), sStepSize, 0.75)
            sStepSize = ApConfigAHT.ParseNumberWithRegionalSettingsDelimiter(sStepSize)


            ' The start elevation comes from the AssignStreamSlope section. Empty or non-numeric
            ' text falls back to 10000, and unlike the step size it reaches CDbl without the
            ' regional delimiter step.
            sAssignStartElevation = ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), _
                                                                       "AssignStreamSlope", "StartElevation", "", "")
            sAssignStartElevation = IIf(sAssignStartElevation = "", 10000, sAssignStartElevation)
            sAssignStartElevation = IIf(IsNumeric(sAssignStartElevation), sAssignStartElevation, 10000)
            ' One cancel tracker is shared: the progress dialog's Cancel button drives it, and the
            ' same object is passed to CreateDrainageLineStructures.
            itrackCancel = New CancelTracker
            iprogmgr = New ProgressDialogFactory().Create(itrackCancel, 0)
            iprogmgr.Description = "Creating Drainage Line Structures..."
            iprogmgr.Title = m_caption
            iprogmgr.Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral
            iprogmgr.CancelEnabled = True

            'Adding ArcGIS 10.1 processing threshold and short lines tolerance scalar
            sProcessingThreshold = ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), _
                                                                       "CreateDrainageLineStructures", "ProcessingThreshold", "", "")
            ' Resulting threshold: a parsable integer is used as is, so "20000" gives 20000 and
            ' "0" gives 0. Empty or non-integer text makes TryParse fail and gives 15001. A
            ' negative value such as "-5" is replaced by 15000.
            ivProcessingThreshold = 15002
            If Not Integer.TryParse(sProcessingThreshold, ivProcessingThreshold) Then
                ivProcessingThreshold = 15001
            End If
            If ivProcessingThreshold < 0 Then
                ivProcessingThreshold = 15000
            End If


            'short line parameter
            svnCells4ShortLine = ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), _
                                                                       "CreateDrainageLineStructures", "nCells4ShortLine", "", "")
            ' The short-line factor is parsed with the current culture. Unparsable text gives
            ' 2.85, and a parsed value of zero or less gives 2.88; for example, "4" stays 4.
            ivnCells4ShortLine = 2.9

            If Not Double.TryParse(svnCells4ShortLine, ivnCells4ShortLine) Then
                ivnCells4ShortLine = 2.85
            End If
            If ivnCells4ShortLine <= 0 Then
                ivnCells4ShortLine = 2.88
            End If

            ''handle input optional parameter 
            ''note: make sure input parameter makes sense
            Dim sStructTypes As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), _
                               "CreateDrainageLineStructures", "StructTypes", "", "")

            ' The optional StructTypes list is split on commas and each entry is kept exactly as
            ' written, so "A, B," gives "A", " B" and "". An empty setting passes Nothing instead
            ' of an empty list.
            Dim lstDLStructType As List(Of String)
            If sStructTypes <> "" Then
                lstDLStructType = New List(Of String)
                Dim arrTypes() As String = sStructTypes.Split(CChar(","))
                For Each sType As String In arrTypes
                    lstDLStructType.Add(sType)
                Next
            Else
                lstDLStructType = Nothing
            End If

            ' This is the Stream entry bound in FindLayersR; only its name is passed, together
            ' with the whole collection.
            pFCl = pApLayers.GetApLayerByTagName("Stream")
            Dim sDrainageLineStructuresTableName As String = ""
            ' sErr collects the operation's error text; sDrainageLineStructuresTableName is empty
            ' before the call and is read afterwards to open the output table.
            ApHydro.ArcHydroOp.CreateDrainageLineStructures(pApLayers, pFCl.Name, _
                                                    CDbl(sStepSize), _
                                                    CDbl(sAssignStartElevation), _
                                                    bClearRightAngles, _
                                                    itrackCancel, _
                                                    Nothing, sErr, _
                                                    0, _
                                                    ivProcessingThreshold, _
                                                    ivnCells4ShortLine, _
                                                    bOptUseRasterExtent, _
                                                    lstDLStructType, _
                                                    sDrainageLineStructuresTableName, _
                                                    IslandFlagFieldName)


            ' On the normal path the dialog is hidden here; if the call throws, the outer Catch
            ' hides it instead.
            iprogmgr.HideDialog()
            itrackCancel = Nothing
            iprogmgr = Nothing


            ' A reported error stops the tool before any output is added to the map.
            If sErr <> "" Then
                MsgBox(sErr, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If
            'add all necessary grid outputs to map

            Dim pGpUtil As IGPUtilities2 = New GPUtilitiesClass

            Dim pFl As ApLayer
            Dim pRsDs As IRasterDataset
            Dim pTb As ITable

            ' Each output raster is opened from its full data path through the GP utilities, added
            ' under its layer name and then given the configured symbology. The tag names must
            ' match those registered in FindLayersR.
            pFl = pApLayers.GetApLayerByTagName("StreamFlowDir")
            pRsDs = pGpUtil.OpenRasterDatasetFromString(pFl.FullDataPathFC)

            ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, pRsDs, pFl.Name, False, False)
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pFl)

            pFl = pApLayers.GetApLayerByTagName("StreamLink")
            pRsDs = pGpUtil.OpenRasterDatasetFromString(pFl.FullDataPathFC)

            ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, pRsDs, pFl.Name, False, False)
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pFl)

            'add table to map
            Try
                ' A failure to open the table is swallowed; pTb then stays Nothing and the table
                ' is not added, while the success message still shows.
                pTb = pGpUtil.OpenTableFromString(sDrainageLineStructuresTableName)
            Catch ex As Exception

            End Try

            If Not pTb Is Nothing Then
                ApConfigWork.apProgMgr.pUtils.AddTableToMap(ApConfig.pMap, pTb)
            End If

            MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
        Catch ex As Exception
            If Not iprogmgr Is Nothing Then iprogmgr.HideDialog()
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Declares the layers the tool needs, shows the custom form to bind them and copies the form's
    ''' options back through the ByRef parameters. It returns 1 when the user cancels and 2 on an
    ''' exception, with the text in sMsg; otherwise it returns the code from FindApLayers, which is
    ''' 0 on success.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef divFlagFieldName As String, _
                             ByRef clearRightAngles As Boolean, _
                            ByRef useRasterExtent As Boolean, ByRef sMsg As String) As Integer
        Dim dtStart As Long
        dtStart = Date.Now.Ticks
        Dim iRes As Integer = 0
        'Single layers
        Dim pFl As ApLayer
        Dim pFd As ApField
        Dim iUseCustForm As Integer

        iUseCustForm = 1 'apShowInput

        Dim pForm As FormDrainageLineStructures
        Dim pApTool As ApProgworkMgr


        Try
            'Common part
            pApTool = ApConfigWork.apProgMgr


            ' OnClick passes Nothing, so the collection is created here; a collection that is
            ' passed in is extended instead.
            If cApLayers Is Nothing Then cApLayers = New ApLayers
            'Step 1 needed layers
            pFl = cApLayers.Create("RawDEM", True)
            ' Every layer is added under its tag name, the key that OnClick later uses with
            ' GetApLayerByTagName.
            cApLayers.Add(pFl, pFl.TagName)

            pFl = cApLayers.Create("Stream", True)
            With pFl.Fields
                ' The stream layer's HYDROID field is declared with apShpMustExist.
                pFd = .Create("HYDROID", ApField.ApFieldMustExist.apShpMustExist)
                .Add(pFd, pFd.TagName)
            End With
            cApLayers.Add(pFl, pFl.TagName)

            ' Both rasters are declared apLayerCanCreate; after the operation runs, OnClick opens
            ' them from FullDataPathFC and adds them to the map.
            pFl = cApLayers.Create("StreamFlowDir", False, ApLayer.ApLayerType.apLayerRaster, ApLayer.ApLayerCreation.apLayerCanCreate)
            cApLayers.Add(pFl, pFl.TagName)


            pFl = cApLayers.Create("StreamLink", False, ApLayer.ApLayerType.apLayerRaster, ApLayer.ApLayerCreation.apLayerCanCreate)
            cApLayers.Add(pFl, pFl.TagName)

            ' DrainageLine is declared apLayerMustCreate, and its six integer ID and node fields
            ' are each declared with apShpOrFgdbNoMustExist.
            pFl = cApLayers.Create("DrainageLine", False, ApLayer.ApLayerType.apLayerFeature, ApLayer.ApLayerCreation.apLayerMustCreate)
            With pFl.Fields
                pFd = .Create("HYDROID", ApField.ApFieldMustExist.apShpOrFgdbNoMustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pFd, pFd.TagName)
                pFd = .Create("FEATUREID", ApField.ApFieldMustExist.apShpOrFgdbNoMustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pFd, pFd.TagName)
                pFd = .Create("GRIDID", ApField.ApFieldMustExist.apShpOrFgdbNoMustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pFd, pFd.TagName)
                pFd = .Create("NEXTDOWNID", ApField.ApFieldMustExist.apShpOrFgdbNoMustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pFd, pFd.TagName)

                pFd = .Create("FROMNODE", ApField.ApFieldMustExist.apShpOrFgdbNoMustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pFd, pFd.TagName)
                pFd = .Create("TONODE", ApField.ApFieldMustExist.apShpOrFgdbNoMustExist, esriFieldType.esriFieldTypeInteger)
                .Add(pFd, pFd.TagName)

            End With
            cApLayers.Add(pFl, pFl.TagName)


            'Look for layers in an arcMap session
            Dim sTitle As String = m_caption
            ' These values are passed straight to FindApLayers to lay out the form: one column, a
            ' gap of 5, minimum input and label widths of 100 and 60, and a character-width factor
            ' of 1.
            Dim sConfigNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath & helpFileName
            Dim sHelpCaption As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 1
            Dim iUseDescName As Integer = 1
            Dim pApForm As ApForm = Nothing
            If iUseCustForm = 0 Then
                pApForm = Nothing
            Else
                ' With iUseCustForm fixed at 1, the form is always created. The DirectCast below
                ' relies on it being a FormDrainageLineStructures.
                pApForm = New FormDrainageLineStructures
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            'Show UI
            iRes = ApConfig.FindApLayers(cApLayers, sConfigNodeName, sMsg, sTitle, sHelpFile, sHelpCaption, _
                                        iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, _
                                        iUseDescName, pApForm, 1)

            'Button bCancel pressed
            If pApForm.bCancelled Then
                ' A cancelled form overrides whatever FindApLayers returned, so OnClick exits
                ' without a message.
                iRes = 1
                Return iRes
            End If

            pForm = DirectCast(pApForm, FormDrainageLineStructures)

            ' The options are read from the form only after it has closed without being cancelled.
            clearRightAngles = pForm.chkClearRightAngles.Checked
            useRasterExtent = pForm.chkUseRasterExtent.Checked
            divFlagFieldName = CType(pForm.cboDivFlagField.SelectedItem, String)
            ' The "Null" entry in the field list means no island flag field, and it is passed on
            ' as an empty string.
            If divFlagFieldName = "Null" Then divFlagFieldName = ""

        Catch ex As Exception
            ' Any exception, including one raised while reading the form, becomes code 2 with a
            ' tagged message for OnClick to show.
            iRes = 2
            sMsg = "FindLayers,-192 " & ex.Message

        Finally
            pForm = Nothing

        End Try

        Return iRes

    End Function
End Class
