' An ArcMap command that exports S-curve time series to RAI files in an output directory the user
' picks. OnCreate keeps the application and document; OnClick checks that the framework and its
' XML configuration are loaded and that the document is saved, then calls ExportSCurve.
' ExportSCurve builds the layer and table set the export needs and has the framework match it to
' the map. It then shows a dialog, stores the chosen directory in the configuration and hands
' everything to a TSProcessor. The processor's ShowMsg event is sent to the framework's message
' area while the export runs.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN
Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml


Namespace ESRI.PRIREFEN.TimeSeriesMgr

    ''' <summary>
    ''' The three GUID constants give this class its COM identity; a changed ClassId registers it as
    ''' a different COM class.
    ''' </summary>
    <ComClass(CmdSCurveExport.ClassId, CmdSCurveExport.InterfaceId, CmdSCurveExport.EventsId), _
    ProgId("ESRI.PRIREFEN.TimeSeriesMgr.CmdSCurveExport")> _
    Public Class CmdSCurveExport
        Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
        ''' <summary>
        ''' Called during COM registration of the assembly, so the command is registered through
        ''' MxCommands under its CLSID key.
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
        ''' Required method for ArcGIS Component Category registration -
        '''  Do not modify the contents of this method with the code editor.
        ''' </summary>
        Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
            ' The doubled braces in the format string give literal braces, so the key reads
            ' HKEY_CLASSES_ROOT\CLSID\{3442d1b9-5c62-44c7-b0f1-091888e23ab4} for this class.
            Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
            MxCommands.Register(regKey)
        End Sub

        ''' <summary>
        ''' Required method for ArcGIS Component Category unregistration -
        '''  Do not modify the contents of this method with the code editor.
        ''' </summary>
        Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
            ' Builds the same key as registration, so unregistering removes exactly what was
            ' added.
            Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
            MxCommands.Unregister(regKey)

        End Sub

#End Region
#End Region

        Public Const ClassId As String = "3442d1b9-5c62-44c7-b0f1-091888e23ab4"
        Public Const InterfaceId As String = "1cdbe1fc-c8f8-4a8d-ad93-afb3c3775790"
        Public Const EventsId As String = "3f77e380-6041-4849-a245-c1063f3c8d33"

        'Global variables
        Private m_pApp As IApplication
        ''' <summary>
        ''' Set in OnCreate when the hook is ArcMap, and read again on each click so the current
        ''' document is used.
        ''' </summary>
        Private m_pMxDoc As IMxDocument

        ''' <summary>
        ''' Declared WithEvents so pTSProcessor_ShowMsg is hooked to whichever processor is assigned
        ''' here; each export run replaces it.
        ''' </summary>
        Private WithEvents pTSProcessor As TSProcessor
        ''' <summary>
        ''' Passed as the last argument when the drainage-area layer requirement is created in
        ''' ExportSCurve.
        ''' </summary>
        Const TSDispLayerName As String = "HydroResponseUnit" 'user these variabels for param



        ''' <summary>
        ''' Function node name used to read tool parameters from the XML configuration; OnClick
        ''' resets it before each export.
        ''' </summary>
        Private K_FUNCTIONNAME As String = "TimeSeriesDisplay"

        ''' <summary>
        ''' Only sets the base command's display fields; any exception is just traced, so the
        ''' command is still created.
        ''' </summary>
        Public Sub New()
            Try
                m_category = "TimeSeries Management Tools"
                m_caption = "Export SCurve to RAI"
                m_message = m_caption
                m_toolTip = "Export SCurve to RAI"
                m_name = Me.GetType().Name
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
            End Try

        End Sub

        Public Overrides Sub OnCreate(ByVal hook As Object)
            If Not hook Is Nothing Then
                ' The hook is kept as the application even when it is not ArcMap, but then the
                ' command stays disabled.
                m_pApp = hook ' get pointer 
                'Disable if it is not ArcMap
                If TypeOf hook Is IMxApplication Then
                    m_enabled = True
                Else
                    m_enabled = False
                End If
                If m_enabled Then
                    m_pMxDoc = m_pApp.Document
                End If
            End If
        End Sub
        Public Overrides Sub OnClick()
            ' Stops when the framework is not loaded; otherwise loads ArcHydroTools.xml on the
            ' first run only.
            If Not ApConfig.ApFrameworkLoaded(m_pApp, False, Me.GetType().ToString) Then Exit Sub
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            End If
            ' The export runs only on a saved document; otherwise the click does nothing more.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, "", m_caption, False) Then Exit Sub
            m_pMxDoc = m_pApp.Document
            ' Logs only when bit 2 of the debug level is set: level 3 gives 3 And 2 = 2 and logs,
            ' level 1 gives 0 and does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
            'begin to run
            K_FUNCTIONNAME = "TimeSeriesDisplay"
            ExportSCurve()

        End Sub

        Private Sub ExportSCurve()
            Dim pUID As New UID
            pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            ' The UID holds a ProgID, not a GUID string; when the framework extension is absent
            ' the user is told and nothing runs.
            Dim pProgworkMgr As ApProgworkMgr = m_pApp.FindExtensionByCLSID(pUID)
            If pProgworkMgr Is Nothing Then
                MsgBox("ApFramework is not loaded.", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            Dim fExport As frmSCurveExport = Nothing
            Try

                ' The old processor is dropped so only the new instance raises ShowMsg into this
                ' command.
                If Not pTSProcessor Is Nothing Then pTSProcessor = Nothing
                pTSProcessor = New TSProcessor
                Dim strTSConfig As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
                pProgworkMgr.GetFunctionParam(strTSConfig, K_FUNCTIONNAME, "FromField", "", "")

                Dim pApLyrs As New ApLayers
                Dim pApLyr As ApLayer
                ' First requirement: the drainage-area feature layer, of any geometry, which must
                ' have the HYDROID and Name fields defined below.
                pApLyr = pApLyrs.Create(pTSProcessor.LN_DRAINAGEAREA, True, ApLayer.ApLayerType.FeatureLayer, 0, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, False, TSDispLayerName)
                Dim gpFlds As ApFields = pApLyr.Fields

                Dim pfld As New ApField
                pfld.Name = "HYDROID"
                pfld.FieldType = esriFieldType.esriFieldTypeInteger
                pfld.MustExist = ApField.ApFieldMustExist.E_Yes
                gpFlds.Add(pfld, pfld.Name) 'this field name depends on , can not use HYDROID all the time
                pfld = New ApField
                pfld.Name = "Name"
                pfld.FieldType = esriFieldType.esriFieldTypeInteger
                pfld.MustExist = ApField.ApFieldMustExist.E_Yes
                gpFlds.Add(pfld, pfld.Name)
                ' Layers are keyed by tag name; the framework later looks them up by that tag.
                pApLyrs.Add(pApLyr, pApLyr.TagName)

                pApLyr = pApLyrs.Create(pTSProcessor.LN_TSSCurveExport, True, ApLayer.ApLayerType.TableLayer) 'also need to add default field in the table
                pApLyr.Desc = "Source TS Table:"
                pApLyrs.Add(pApLyr, pApLyr.TagName)
                pApLyr = pApLyrs.Create(pTSProcessor.LN_VARIABLEDEFINITION, True, ApLayer.ApLayerType.TableLayer) 'also need to add default field in the table
                pApLyrs.Add(pApLyr, pApLyr.TagName)

                Dim strErrorMSG As String = ""
                Dim iHasError As Short = 0
                ' Settings the framework needs to resolve the layers: title, help file and topic,
                ' error flag, map name and configuration node, each keyed by a resource string.
                Dim aCollection As New ApFramework.dCollection
                Dim strMxDoc As String = pProgworkMgr.GetElementName(m_pMxDoc.FocusMap)
                aCollection.Add(m_caption, pProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_Title))
                Dim strToolHelp As String = pProgworkMgr.GetFunctionParam(strTSConfig, K_FUNCTIONNAME, pProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic), "", "")
                ' An empty help topic in the configuration falls back to the command caption.
                strToolHelp = IIf(strToolHelp = "", m_caption, strToolHelp) 'if no function name in the xml file
                strToolHelp = ApConfigBasic.ConstructHelpTopic(strToolHelp)
                aCollection.Add(ApConfigTSMgr.helpFileName, pProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName))
                aCollection.Add(strToolHelp, pProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))
                aCollection.Add(iHasError, pProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_Value))
                aCollection.Add(strMxDoc, pProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_MapName))
                aCollection.Add(strTSConfig, pProgworkMgr.GetResString(ApConfigWork.ApKeyConstants.E_ConfigNodeName))
                ' The first element of the returned array is the resolved layer set; an empty or
                ' missing set ends the command without a message.
                pApLyrs = pProgworkMgr.GetApLayersByCollection(pApLyrs, aCollection).GetValue(0)
                If pApLyrs Is Nothing Then Exit Sub
                If pApLyrs.Count = 0 Then Exit Sub
                pApLyr = pApLyrs.GetApLayerByTagName("TSTABLE")
                Dim strVarID As String = pProgworkMgr.GetFunctionParam(strTSConfig, K_FUNCTIONNAME, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVARIDFIELD), "", "")
                Dim strTsTimeF As String = pProgworkMgr.GetFunctionParam(strTSConfig, K_FUNCTIONNAME, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSTIMEFIELD), "", "")
                Dim strTsValueF As String = pProgworkMgr.GetFunctionParam(strTSConfig, K_FUNCTIONNAME, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVALUEFIELD), "", "")
                strVarID = IIf(strVarID = "", "VarID", strVarID) 'if no function name in the xml file
                strTsTimeF = IIf(strTsTimeF = "", "TSTIME", strTsTimeF) 'if no function name in the xml file
                strTsValueF = IIf(strTsValueF = "", "TSVALUE", strTsValueF) 'if no function name in the xml file
                ' When the target table resolves, it is added to the focus map's tables so it
                ' appears in the document.
                pApLyr = pApLyrs.GetApLayerByTagName(pTSProcessor.LN_TSTARGET)
                If Not pApLyr Is Nothing Then
                    If Not pApLyr.pTable Is Nothing Then CType(m_pMxDoc.FocusMap, ITableCollection).AddTable(pApLyr.pTable)
                End If
                ' The processor gets the framework before the form receives it.
                pTSProcessor.initFrameworkOnly(pProgworkMgr)


                fExport = New frmSCurveExport
                fExport.initForm(pApLyrs, pTSProcessor, "Export SCurve")
                ' Modal; on cancel the method exits, and the Finally block still closes and
                ' disposes the form.
                fExport.ShowDialog()
                If fExport.bCancelled Then
                    Exit Sub
                End If

                Dim iTSType As Integer = fExport.iTsTypeV
                Dim strDirectory As String = fExport.OutputPath
                Dim iDecimals As Short = fExport.iDecimals
                ' Sorting applies only when the checkbox is fully checked, not indeterminate.
                Dim iApplySorting As Boolean = (fExport.chkApplySorting.CheckState = CheckState.Checked)
                ' When SetFunctionParam returns False, a new RAIDirectorySCurve element holding
                ' the directory is appended under the function node, if that node exists.
                If Not pProgworkMgr.SetFunctionParam(strTSConfig, "GreenAmptCalculation", "RAIDirectorySCurve", strDirectory, "") Then
                    Dim pNode As Xml.XmlNode = pProgworkMgr.GetFunctionNode(strTSConfig, "GreenAmptCalculation", "")
                    If pNode IsNot Nothing Then
                        Dim xmlnewelem As XmlElement = pProgworkMgr.XMLMgr.XMLDoc.CreateElement("RAIDirectorySCurve")
                        If xmlnewelem IsNot Nothing Then
                            Dim xmlElem As Xml.XmlNode = xmlnewelem
                            xmlElem.InnerText = strDirectory
                            pNode.AppendChild(xmlElem)
                        End If
                    End If
                End If
                ' The same directory is also stored under the TimeSeriesDisplay node, so both
                ' functions keep the last export path.
                If Not pProgworkMgr.SetFunctionParam(strTSConfig, "TimeSeriesDisplay", "RAIDirectorySCurve", strDirectory, "") Then
                    Dim pNode As Xml.XmlNode = pProgworkMgr.GetFunctionNode(strTSConfig, "TimeSeriesDisplay", "")
                    If pNode IsNot Nothing Then
                        Dim xmlnewelem As XmlElement = pProgworkMgr.XMLMgr.XMLDoc.CreateElement("RAIDirectorySCurve")
                        If xmlnewelem IsNot Nothing Then
                            Dim xmlElem As Xml.XmlNode = xmlnewelem
                            xmlElem.InnerText = strDirectory
                            pNode.AppendChild(xmlElem)
                        End If
                    End If
                End If

                ' Field names NAME and HYDROID are passed as literals, and the shown message text
                ' comes from strErrorMSG after the call.
                pTSProcessor.ExportSCurve(pApLyrs, strDirectory, iTSType, "NAME", "HYDROID", strErrorMSG, iDecimals, 1, iApplySorting)
                MsgBox(strErrorMSG, MsgBoxStyle.OkOnly, "Export SCurve to RAI")


            Catch ex As Exception
                ' Errors are only written to the log; the user sees no message box.
                ApConfigBasic.write2Log("ExportSCurve,-289 " & ex.ToString, False)
            Finally
                ' Runs on every exit path after the form exists, so no dialog is left open.
                If Not fExport Is Nothing Then
                    fExport.Close()
                    fExport.Dispose()
                    fExport = Nothing
                End If
            End Try

        End Sub
        ''' <summary>
        ''' Sends processor progress text to the framework message area, and DoEvents lets the UI
        ''' repaint during the export.
        ''' </summary>
        Private Sub pTSProcessor_ShowMsg(sMsg As String) Handles pTSProcessor.ShowMsg
            pTSProcessor.pProgworkMgr.SetMsg(sMsg)
            System.Windows.Forms.Application.DoEvents()
        End Sub
    End Class


End Namespace
