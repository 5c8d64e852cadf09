' An ArcMap command that builds an impact analysis report in Word for one selected feature.
' OnClick reads the active dataset and report tags from the framework XML configuration, then
' stores the report's XPath in m_ReportNodePath and its field definitions in m_paramApFields.
' GenerateReportWp uses those fields to collect every layer the report needs, following FROMFIELD
' join chains, and has the framework match them to map layers. GenerateReportWk then requires
' exactly one selected feature in the REPORTLAYER and passes it to CreateReport. GenerateReportWp
' and GenerateReportWk depend on state that OnClick sets, so they only work after it has run.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports ESRI.PRIREFEN.ApHydro

Imports word = Microsoft.Office.Interop.Word
Imports System.Xml
Imports System.ComponentModel
Imports System.IO

<ComClass(GenerateReport.ClassId, GenerateReport.InterfaceId, GenerateReport.EventsId)> _
Partial Public Class GenerateReport
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "Class constants"  ' ********** class constants  *************
    ''' <summary>
    ''' COM identities passed to the ComClass attribute above; Reg and Unreg register the class
    ''' under them.
    ''' </summary>
    Public Const ClassId As String = "237ed18d-ea2a-429b-b39f-965d9a9fbb8d"
    Public Const InterfaceId As String = "6bccd25a-b398-4351-b064-bb13e70a1bdd"
    Public Const EventsId As String = "17e85bf4-fcbc-43a6-8104-e517b5dfa1f5"
#End Region
#Region "Class Member Variables "  ' ********** member variables  *************


    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigImpact As ApConfigImpact
    Private m_paramApFields As ApFields
    Private m_XMLDoc As XmlDocument
    ''' <summary>
    ''' Full XPath of the active ApReport node, built in OnClick and read later by GenerateReportWk
    ''' and CreateReport.
    ''' </summary>
    Private m_ReportNodePath As String
    ''' <summary>
    ''' TagName of the active ApFunctionDataset, read from the ActiveNode attribute of
    ''' ApFunctionDatasets.
    ''' </summary>
    Private m_activenode As String
    ''' <summary>
    ''' TagName of the active ApReport, read from the ActiveNode attribute of the ApReports node for
    ''' the active dataset.
    ''' </summary>
    Private m_activereportnode As String
    Private m_utilsGen As New ApUtilsGen
    Private m_helpTopic As String
    Dim ccImageFormat As String = ".bmp"
    Dim ccResolution As Integer = 96
#End Region

    ''' <summary>
    ''' Runs during COM registration and adds the class to the ArcMap commands component category.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' A missing bitmap resource only raises a warning, so the command is still created with its
    ''' caption and tooltip set.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try
            m_caption = "Generate Impact Report"
            m_category = "ImpactAnalysis"
            m_message = "Generate Impact Report"
            m_toolTip = "Generate Impact Report"
            m_name = "GenerateImpactReport"

            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.ImpactAnalysis.ImpactReport.bmp"))
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Fields are set only when the hook is an ArcMap application; any other hook leaves m_app and
    ''' m_doc unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                ApConfig.init(m_app, "ArcHydroTools.xml")
                m_helpFile = ApConfig.helpFileName
                m_helpTopic = "Generate Impact Report"
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
                m_helpID = 251
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
            Exit Sub
        End Try
    End Sub

    Public Overloads Overrides Sub OnClick()
        Try

            ' Every later step reads configuration and layers through the framework's program
            ' manager, so the command stops here if it is not loaded.
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            ' The report requires a saved map document; the user is asked to save it and the
            ' command ends.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app,
 "Please save the ArcMap document before continuing.", Tooltip) Then
                Exit Sub
            End If


            ' Reads the document and focus map again on each click, so later steps use the map
            ' that is current at that moment.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_mouseCursor = New MouseCursor


            Dim nodepath As String
            Dim impactConfigStr As String
            impactConfigStr = "FrameworkConfig/" & ApConfig.ConfigNodeName & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets"

            Dim configNode As XmlNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(impactConfigStr)

            ' Which dataset to use is chosen by configuration, not by the user: the ActiveNode
            ' attribute names the TagName of the dataset.
            m_activenode = ApConfigWork.apProgMgr.XMLMgr.GetAttributeValue(configNode, "ActiveNode")
            ' Example: if ActiveNode is X, the path ends in
            ' ApFunctionDataset[@TagName='X']/ApFunction[@TagName='GenerateReport']/ApReports, and
            ' that node's ActiveNode attribute names the report.
            nodepath = impactConfigStr & "/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='GenerateReport']/ApReports"
            configNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(nodepath)
            m_activereportnode = ApConfigWork.apProgMgr.XMLMgr.GetAttributeValue(configNode, "ActiveNode")

            ' Repeats the prefix from impactConfigStr and adds the ApReport selected by
            ' m_activereportnode; ApFields are read below this path.
            m_ReportNodePath = "FrameworkConfig/" & ApConfig.ConfigNodeName & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & _
                               "']/ApFunction[@TagName='GenerateReport']/ApReports/ApReport[@TagName='" & m_activereportnode & "']"
            Dim tmpstr As String
            tmpstr = m_ReportNodePath & "/" & "ApFields"

            configNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(tmpstr)
            ' A report with no ApFields node ends the command before any layer is resolved.
            If Not configNode Is Nothing Then
                m_paramApFields = ApConfigWork.apProgMgr.GetApFields(configNode)
            Else
                MsgBox("GenerateReport node not defined under ApFunctions!")
                Exit Sub
            End If
            ' Passing 0 means not silent, so the result text from GenerateReportWk is shown.
            GenerateReportWp(0)

        Catch ex As Exception
            ' An exception message of exactly 20000 is treated as a silent cancel; any other
            ' message is shown.
            If StrComp(ex.Message, 20000, vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)

            End If
            Exit Sub
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim bFlag As Boolean = True

            Return bFlag
        End Get
    End Property
    
    ''' <summary>
    ''' Builds the set of input layers from the report fields, resolves them against the map, and
    ''' runs the report. A silent value of 0 shows the result text; any other value suppresses it.
    ''' </summary>
    Private Sub GenerateReportWp(ByVal silent As Integer)

        Dim msg As String
        Try
       

            Dim inputApLayers As New ApLayers


            Dim DFields As ApFields = m_paramApFields
            For Each Dfield As ApField In DFields.Values 'input fields 
                ' Report fields accept blank values, so empty attributes do not stop layer
                ' resolution.
                Dfield.AllowNull = 1 'input layers may have blank field value
                Dim fieldApLayers As ApLayers = Dfield.ApLayers
                If Not fieldApLayers Is Nothing Then
                    If fieldApLayers.Count > 0 Then
                        For Each iLayer As ApLayer In fieldApLayers.Values
                            ' Layers are de-duplicated by TagName; when a tag repeats, only fields
                            ' that the stored layer lacks by name are merged into it.
                            Dim testLayer As ApLayer = inputApLayers.GetApLayerByTagName(iLayer.TagName)
                            If testLayer Is Nothing Then
                                iLayer.ForInput = True
                                inputApLayers.Add(iLayer, iLayer.TagName)
                            Else
                                For Each fld As ApField In iLayer.Fields.Values
                                    If testLayer.Fields.GetApFieldByName(fld.Name) Is Nothing Then
                                        testLayer.Fields.Add(fld, fld.TagName)
                                    End If
                                Next
                            End If
                            Dim inField As ApField
                            ' Follows join chains. Example: layer A has a FROMFIELD linking to B,
                            ' and B has one linking to C; the loop adds B and then C, and stops
                            ' when C has no FROMFIELD.
                            inField = iLayer.Fields.GetApFieldByTagName("FROMFIELD")
                            While Not inField Is Nothing
                                Dim linkLayers As ApLayers = inField.ApLayers
                                inField = Nothing
                                If Not linkLayers Is Nothing Then
                                    For Each flayer As ApLayer In linkLayers.Values
                                        ' Linked layers are de-duplicated by Name, while top-level
                                        ' layers are de-duplicated by TagName.
                                        testLayer = inputApLayers.GetApLayerByName(flayer.Name)
                                        If testLayer Is Nothing Then
                                            flayer.ForInput = True 'need this flag in GetLayersByCollection
                                            inputApLayers.Add(flayer, flayer.TagName)
                                        Else
                                            For Each fld As ApField In flayer.Fields.Values
                                                If testLayer.Fields.GetApFieldByName(fld.Name) Is Nothing Then
                                                    testLayer.Fields.Add(fld, fld.TagName)
                                                End If
                                            Next
                                        End If

                                        inField = flayer.Fields.GetApFieldByTagName("FROMFIELD") 'note if inField is not null, the while loop go over again
                                        ' Only the first linked layer at each step is followed,
                                        ' and its FROMFIELD decides whether the While loop runs
                                        ' again.
                                        Exit For ' multiple join table;  no need to start with last one or lookup table doesn't have to be in order 
                                    Next

                                End If
                            End While
                        Next

                    End If


                End If

            Next

            For Each tLayer As ApLayer In inputApLayers.Values
                For Each fld As ApField In tLayer.Fields.Values
                    ' Every field of every collected layer is marked required before the layers
                    ' are resolved.
                    fld.MustExist = 1 'impact layer fields must exist.
                Next
            Next
            ' Parameters for layer resolution, each keyed by a localized resource string: title,
            ' help file and topic, the layer tag flag, the map name and the config node name.
            Dim apCol As dCollection
            apCol = New dCollection

            apCol.Add(Caption, ApConfigWork.apProgMgr.GetResString(101)) 'title
            apCol.Add(ApConfig.AppPath() & ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(135)) 'help file
            apCol.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(102)) 'help topic
            apCol.Add(1, ApConfigWork.apProgMgr.GetResString(105)) 'App layer tags
            apCol.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(103)) 'localized App Dataset node name
            apCol.Add(ApConfig.ConfigNodeName, ApConfigWork.apProgMgr.GetResString(131))


            ' Index 0 of the returned collection holds the resolved layers and index 1 holds an
            ' ApError when they could not be resolved.
            apCol = ApConfigWork.apProgMgr.GetApLayersByCollection(inputApLayers, apCol)
            If apCol Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                Throw New System.ApplicationException(msg)
            End If

            inputApLayers = apCol.GetValue(0)

            ' If the layers are Nothing and the error message is 20000, the method ends quietly,
            ' the same silent-cancel rule that OnClick uses.
            If inputApLayers Is Nothing Then


                Dim apErr As ApError
                apErr = apCol.GetValue(1)


                If Not apErr Is Nothing Then
                    msg = "Problem with input themes.  Operation cancelled!"
                    If apErr.Message <> CStr(20000) Then


                        msg = apErr.ToString & " " & msg
                        Throw New System.ApplicationException(msg)
                    End If
                End If
            Else


                If inputApLayers.Count = 0 Then
                    msg = "Problem with input layers,Operation cancelled!"
                    Throw New System.ApplicationException(msg)
                End If



                ' An empty result means the user was already told why nothing was produced, so no
                ' message box is shown for it.
                Dim tstr As String = GenerateReportWk(inputApLayers, Caption, m_paramApFields)
                If tstr <> "" And silent = 0 Then
                    MsgBox(tstr, MsgBoxStyle.Information, Caption)

                End If
            End If

            

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Information, "GenerateReportWp")
        End Try
 
    End Sub

    ''' <summary>
    ''' Finds the REPORTLAYER, requires exactly one selected feature, and runs CreateReport. Returns
    ''' the success text, an error text, or an empty string when a message has already been shown.
    ''' </summary>
    Public Function GenerateReportWk(ByVal apLayers As ApLayers, ByVal title As String, ByVal cApFields As ApFields) As String

        Dim reportFc As IFeatureClass = Nothing
        Dim reportLayer As IFeatureLayer = Nothing
        Dim fCursor As IFeatureCursor = Nothing
        Dim iCount As Long
        Dim selectionSet As ISelectionSet = Nothing
        Dim hasSelection As Boolean
        Try
            Dim reportApLayer As ApLayer
            reportApLayer = apLayers.GetApLayerByTagName("REPORTLAYER")
          
            reportLayer = reportApLayer.pLayer
            reportFc = reportLayer.FeatureClass
            ' Maps the configured fields to their positions in the layer's feature class before
            ' any attributes are read.
            reportApLayer.Fields.UpdateFieldsIndex(reportFc)

            Dim nodepath As String
            nodepath = m_ReportNodePath & "/" & "ApFields"
            ' Loads the ApFields from the report node again, so the value stored in OnClick is
            ' replaced with a fresh copy.
            Dim fieldsNode As System.Xml.XmlNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(nodepath)
            If Not fieldsNode Is Nothing Then
                m_paramApFields = ApConfigWork.apProgMgr.GetApFields(fieldsNode)
            End If

          
            Dim selFeature As IFeature
            Dim errMsg As String
            ' Fills the cursor, count, selection set and hasSelection flag by reference; any error
            ' text is replaced by a generic message that names the layer.
            errMsg = ApConfig.GetSelectionFeatureLayer(reportLayer, fCursor, iCount, selectionSet, hasSelection)
            If errMsg <> "" Then
                errMsg = "Could not get the selection set for report layer " & reportApLayer.Name & "."
                Return errMsg
            End If
            ' A count of 0 or of 2 or more shows a message and returns an empty string, so the
            ' caller shows nothing more.
            If iCount <> 1 Then
                MsgBox("You must select only one and only one feature to process from " & reportApLayer.Name & "." & vbCrLf & _
                            "Please select one feature and rerun the function.", MsgBoxStyle.OkOnly, m_caption)
                Return ""
            End If
            ' Takes the only feature and releases the cursor at once; the Finally block checks the
            ' cursor for Nothing, so it is not released twice.
            selFeature = fCursor.NextFeature

            If Not fCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If

            ' A False result means CreateReport has already shown its error, so an empty string is
            ' returned.
            If Not CreateReport(selFeature, apLayers) Then
                Return ""
            End If
           
            GenerateReportWk = "Generate Report successfully completed!"

        Catch ex As Exception
            GenerateReportWk = ex.ToString()

        Finally

            ' When the layer had no selection of its own, the saved selection set is handed back
            ' to ReAssignSelectionSet. This also runs on early returns and errors.
            If Not hasSelection Then
                ApConfig.ReAssignSelectionSet(m_map, reportLayer, selectionSet)
            End If

            If Not fCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
            ' Releases the feature class COM reference on every path, including early returns.
            If Not reportFc Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(reportFc)
                reportFc = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Sends the feature, the resolved layers, a fixed page title and the report node path to
    ''' WriteReportWithWord. Returns True only if no exception was raised.
    ''' </summary>
    Public Function CreateReport(ByVal pfeature As IFeature, ByVal apLayers As ApLayers) As Boolean
        Try
            Dim docFullPath As String

            docFullPath = ApConfig.AppPath
            Dim strPageTitle As String = "Impact Analysis Report"
            WriteReportWithWord(pfeature, apLayers, strPageTitle, m_ReportNodePath)
            CreateReport = True

        Catch ex As Exception
            ' Errors are shown here and not passed up; the False result keeps GenerateReportWk
            ' from returning its success text.
            ApConfigBasic.ShowMsg(ImpactUtilities.ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning")
        End Try


    End Function
End Class
