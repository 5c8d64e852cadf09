' Implements a map tool that delineates the watershed draining to a clicked point and records the
' result as an impact point and an impact watershed. Activating the tool (OnClick) caches the map
' and display, resolves the required layers into m_apLayers, and reads the active dataset node and
' global data path from the framework XML configuration. A left mouse press converts the screen
' position to a map point and draws a temporary marker. The release runs ImpactDelineationWk,
' which asks for a name, description and project manager, calls the framework's global
' delineation, writes the attributes in an edit session, then selects and zooms to the results.
' OnClick must therefore run before the mouse events, and OnMouseDown must set m_point before
' OnMouseUp uses it.
Option Strict Off
Option Explicit On
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO

Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' Summary description for ImpactDelineation.
''' </summary>
<Guid("90fbf635-c49a-42ea-8915-d4b152f96479"), _
ClassInterface(ClassInterfaceType.None)> _
Public Class ImpactDelineation
    Inherits BaseTool
#Region "Class Constants"
    ''' <summary>
    ''' COM identifiers used for registration; ClassId is the same value as the Guid attribute on
    ''' the class.
    ''' </summary>
    Public Const ClassId As String = "90fbf635-c49a-42ea-8915-d4b152f96479"
    Public Const InterfaceId As String = "a8b2364c-314d-4f28-a6b3-0ade3b2f5ffb"
    Public Const EventsId As String = "e634a671-dbe7-44e9-b469-6fa5e944b68c"
#End Region

    ''' <summary>
    ''' Host application passed to OnCreate; every later document, map and configuration lookup
    ''' starts from it.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    ''' <summary>
    ''' Focus map captured on each OnClick; delineation, graphics and selection all act on this map,
    ''' so a map switched after activation is not seen until the tool is clicked again.
    ''' </summary>
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor

    ''' <summary>
    ''' Folder of the preprocessed cataloging-unit data, read from the DataPath config node on
    ''' activation or chosen by the user in ImpactDelineationWk; it persists across clicks, so the
    ''' folder dialog appears only while it is empty or does not exist.
    ''' </summary>
    Private m_globaldatapath As String
    Private m_networkdatapath As String
    ''' <summary>
    ''' Value of the ActiveNode attribute; it selects which ApFunctionDataset element every config
    ''' path in this class targets.
    ''' </summary>
    Private m_activenode As String
    Private m_helpTopic As String

    Private m_utilsGen As New ApUtilsGen


    ''' <summary>
    ''' Holds just the single mouse-down point and is recreated on every left press.
    ''' </summary>
    Private m_pointCol As IPointCollection
    ''' <summary>
    ''' Map-space location of the last left press; ImpactDelineationWk passes it to the delineation,
    ''' so OnMouseDown must set it first.
    ''' </summary>
    Private m_point As IPoint
    Private m_graphCon As IGraphicsContainer
    Private m_disp As IScreenDisplay
    Private m_dispTrans As IDisplayTransformation

    Private m_title As String
    ''' <summary>
    ''' Layers resolved by ImpactDelineationWp and passed to ImpactDelineationWk, which looks up the
    ''' GlobalWatershedPoint and GlobalWatershed entries by tag.
    ''' </summary>
    Private m_apLayers As ApLayers
    '
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' Any failure during setup, including config initialisation or loading the embedded
        ' bitmap, is reported in a warning box, and the assignments after the failing line are
        ' skipped.
        Try
            '
            m_app = CType(hook, IApplication)
            Me.m_bitmap = Nothing
            Me.m_category = "ImpactAnalysis"
            Me.m_caption = "Impact Delineation"
            Me.m_message = "Interactively delineate the watershed for the impact point"
            Me.m_name = MyBase.m_category & "_" & MyBase.m_caption
            Me.m_toolTip = MyBase.m_caption
            ' Configuration is initialised before helpFileName is read below, since that property
            ' comes from ApConfig.
            ApConfig.init(m_app, "ArcHydroTools.xml")
            Me.m_helpFile = ApConfig.helpFileName

            m_cursor = Cursors.Cross
            Me.m_bitmap = New Bitmap([GetType]().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.ImpactAnalysis.pointer_with_large_globe.bmp"))
            Me.m_helpFile = ApConfig.helpFileName
            Me.m_helpTopic = "Impact Delineation"
            ' The fallback to the caption applies only to an empty topic; with the assignment
            ' above, the topic stays "Impact Delineation" before ConstructHelpTopic builds the
            ' final value.
            m_helpTopic = IIf(m_helpTopic = "", Me.m_caption, m_helpTopic)
            m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
            Me.m_helpID = 245

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Document, map, view, graphics container and display transformation are fetched again
            ' on every activation, so OnMouseDown converts clicks with the current view's
            ' transformation.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)
            'Change the cursor appearance...
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            '
            'Select the global graphics container
            m_graphCon = m_activeview.GraphicsContainer
            m_disp = m_activeview.ScreenDisplay
            m_dispTrans = m_disp.DisplayTransformation

            '
            Call ImpactDelineationWp(0)
            ' ImpactDelineationWp, called just above, reports its own failures instead of throwing
            ' and has already warned when the framework manager is missing; this guard keeps the
            ' XML lookups below from running without it.
            If apProgMgr Is Nothing Then Exit Sub
            'add datapath
            Dim aNode As Xml.XmlNode = apProgMgr.XMLMgr.GetNodeByName("FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets")
            ' ActiveNode picks the dataset whose GlobalPointDelineation DataPath is read next; if
            ' that node is missing, m_globaldatapath keeps whatever value it had from an earlier
            ' activation.
            m_activenode = apProgMgr.XMLMgr.GetAttributeValue(aNode, "ActiveNode")

            Dim strFunctionPath As String = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='GlobalPointDelineation']/DataPath"
            Dim datapathNode As Xml.XmlNode = apProgMgr.XMLMgr.GetNodeByName(strFunctionPath)
            If (Not (datapathNode Is Nothing)) Then
                m_globaldatapath = datapathNode.InnerText
            End If


        Catch ex As Exception
            ' StrComp returns non-zero when the strings differ, so every message is shown except
            ' one that reads exactly "20000".
            If StrComp(ex.Message, 20000, vbTextCompare) Then
                MsgBox(ex.Message, MsgBoxStyle.Information, MyBase.m_caption)
            End If
        End Try

    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        ' Any exception escaping the worker becomes 20003; only 0 and 20000 pass silently, so a
        ' failure the worker already showed in its own message box is followed by this generic
        ' one.
        Dim iRetVal As Long
        Try
            iRetVal = ImpactDelineationWk(m_apLayers, m_title)
        Catch ex As Exception
            iRetVal = 20003
        End Try
        ' Example: the worker exits early because no data path was chosen, returns the default 0,
        ' and no message appears here.
        If iRetVal <> 20000 And iRetVal <> 0 Then
            MsgBox("Error occurred while performing delineation!", MsgBoxStyle.Information, m_title)
        End If

    End Sub

    ''' <summary>
    ''' Only the left button (1) records a point; other buttons leave m_point from the previous
    ''' press in place.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Const SYMBOL_FONT_SIZE As Integer = 6
        ' Screen pixels are converted to map coordinates through the transformation cached in
        ' OnClick.
        If Not (Button = 1) Then Exit Sub
        '
        m_point = CType(m_dispTrans.ToMapPoint(X, Y), IPoint)
        'Initialize the variables...
        m_pointCol = New MultiPoint()
        m_pointCol.AddPoint(m_point) 'Add the initial mouse down pt to the collection
        ' The marker is named "ImpactPointDel" so that the Finally block of ImpactDelineationWk
        ' can remove it by that name whether delineation succeeds, fails or is cancelled.
        Call apProgMgr.pUtils.AddGraphicPoint(m_point, m_map, SYMBOL_FONT_SIZE, Nothing, 0S, "ImpactPointDel", False, 0S, False)
        '
        m_activeview.Refresh()
    End Sub

#Region "Private operational routines"
    'Proc putting things into action
    Private Sub ImpactDelineationWp(ByVal silent As Integer)
        ' Builds a layer request and has the framework resolve it, keeping the result in
        ' m_apLayers; errors are shown here rather than rethrown.
        Try
            ' Without the framework manager nothing can be resolved, so the routine warns and
            ' returns.
            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            '
            Dim iLogDebugLevel As Integer = IIf(ApConfigBasic.ProgDebugLevel = 0, 0, 1)
            Dim errMsg As String
            Dim newField As ApField
            Dim newLayer As ApLayer

            Dim inputLayers As New ApLayers
            'CUPolygon
            newLayer = inputLayers.Create("CUPolygon", True, ApLayer.ApLayerType.eFeatureLayer, ApLayer.ApLayerCreation.eOpenAlways, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            inputLayers.Add(newLayer, newLayer.TagName)
            With newLayer.Fields()
                newField = .Create("NAME", ApField.ApFieldMustExist.eMustExist, esriFieldType.esriFieldTypeString)
                .Add(newField, newField.TagName)
            End With


            ' Both output layers use eAppendIfExisting; their tags GlobalWatershedPoint and
            ' GlobalWatershed are the keys ImpactDelineationWk uses to find them, so a renamed tag
            ' must change in both places.
            newLayer = inputLayers.Create("GlobalWatershedPoint", False, ApLayer.ApLayerType.eFeatureLayer, ApLayer.ApLayerCreation.eAppendIfExisting, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "ImpactPoint", "Impact Point", "Impact Point")
            inputLayers.Add(newLayer, newLayer.TagName)
            With newLayer.Fields()
                ' NAME, DESCRIPTION and PROJECTMGR declared here are later written by index, after
                ' UpdateFieldsIndex has matched them to the real table.
                newField = .Create("HYDROID", ApField.ApFieldMustExist.eInternalTool, esriFieldType.esriFieldTypeInteger)
                .Add(newField, newField.TagName)
                newField = .Create("DRAINID", ApField.ApFieldMustExist.eInternalTool, esriFieldType.esriFieldTypeInteger)
                .Add(newField, newField.TagName)
                newField = .Create("NAME", ApField.ApFieldMustExist.eInternalTool, esriFieldType.esriFieldTypeString)
                .Add(newField, newField.TagName)
                newField = .Create("DESCRIPTION", ApField.ApFieldMustExist.eInternalTool, esriFieldType.esriFieldTypeString)
                .Add(newField, newField.TagName)
                newField = .Create("PROJECTMGR", ApField.ApFieldMustExist.eInternalTool, esriFieldType.esriFieldTypeString, "ProjectMgr", "ProjectMgr", 25S, 0S, "ProjectMgr", _
                                 1S)
                .Add(newField, newField.TagName)
            End With


            newLayer = inputLayers.Create("GlobalWatershed", False, ApLayer.ApLayerType.eFeatureLayer, ApLayer.ApLayerCreation.eAppendIfExisting, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "ImpactWatershed", "Impact Watershed", "Impact Watershed")
            inputLayers.Add(newLayer, newLayer.TagName)
            With newLayer.Fields()
                newField = .Create("HYDROID", ApField.ApFieldMustExist.eInternalTool, esriFieldType.esriFieldTypeInteger)
                .Add(newField, newField.TagName)
                newField = .Create("DRAINID", ApField.ApFieldMustExist.eInternalTool, esriFieldType.esriFieldTypeInteger)
                .Add(newField, newField.TagName)
                newField = .Create("NAME", ApField.ApFieldMustExist.eInternalTool, esriFieldType.esriFieldTypeString)
                .Add(newField, newField.TagName)
                newField = .Create("DESCRIPTION", ApField.ApFieldMustExist.eInternalTool, esriFieldType.esriFieldTypeString)
                .Add(newField, newField.TagName)
                newField = .Create("GLOBALWSHD", ApField.ApFieldMustExist.eInternalTool, esriFieldType.esriFieldTypeInteger)
                .Add(newField, newField.TagName)
                newField = .Create("RELATEDOIDS", ApField.ApFieldMustExist.eInternalTool, esriFieldType.esriFieldTypeString)
                .Add(newField, newField.TagName)
            End With
            '

            Dim dCollection As New dCollection
            '
            dCollection.Add(Me.m_caption, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.eGRESREQCALLER_TITLE))
            ' The request collection keys each parameter by a resource string: caller title, help
            ' file and topic, silent flag 0, map name and config node name.
            dCollection.Add(ApConfig.AppPath & ApConfig.helpFileName, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.eGRESREQHELPFILELOCATION))
            dCollection.Add(m_helpTopic, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.eGRESREQHELPTOPIC))
            dCollection.Add(0, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.eGRESREQSILENT))
            dCollection.Add(m_map.Name, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.eGRESREQDOCUMENT))
            dCollection.Add(ApConfig.ConfigNodeName("ArcHydroTools.xml"), apProgMgr.GetResString(ApConfigWork.ApKeyConstants.eGRESREQFRAMEWORKCONFIG))
            '
            dCollection = apProgMgr.GetApLayersByCollection(inputLayers, dCollection)
            ' The framework returns a new collection: index 0 holds the resolved ApLayers, index 1
            ' an ApError when resolution did not succeed; Nothing means the request itself failed.
            If dCollection Is Nothing Then
                errMsg = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(errMsg)

            Else
                m_apLayers = dCollection.GetValue(0)
                ' An ApError whose message is exactly "20000" raises nothing here, so m_apLayers
                ' stays Nothing without any message.
                If m_apLayers Is Nothing Then
                    Dim layerError As ApError
                    layerError = dCollection.GetValue(1)
                    If Not layerError Is Nothing Then
                        errMsg = "Problem with input themes.  Operation cancelled!"
                        If layerError.Message <> CStr(20000) Then
                            errMsg = layerError.ToString & " " & errMsg
                            Throw New ApplicationException(errMsg)
                        End If
                    End If
                ElseIf m_apLayers.Count = 0 Then
                    ' An empty ApLayers is treated as a failure as well.
                    errMsg = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(errMsg)
                End If
            End If
            '
        Catch ex As Exception
            ' The message is shown but not rethrown, so OnClick carries on to read the config.
            MsgBox(ex.Message, MsgBoxStyle.Information, "ImpactDelineationWp")
        End Try

    End Sub



    ''' <summary>
    ''' Returns 0 when it completes or exits early (dialog cancelled, no data path), and sets 20003
    ''' before rethrowing any exception to OnMouseUp.
    ''' </summary>
    Public Function ImpactDelineationWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
        Try
            Dim strFunctionPath As String
            ' by definition begin delineation goes through GlobalDelineation process
            '
            If m_globaldatapath = "" Or Not Directory.Exists(m_globaldatapath) Then

                ' Or evaluates both sides and Directory.Exists("") is False, so both an empty path
                ' and a missing folder open this dialog.
                Dim dlg As New FolderBrowserDialog
                dlg.Description = "Select the data path to the preprocessed cataloging units"
                dlg.ShowNewFolderButton = False
                ' Cancelling leaves SelectedPath empty, which the check below catches.
                dlg.ShowDialog()
                m_globaldatapath = dlg.SelectedPath
                dlg.Dispose()
                dlg = Nothing
                strFunctionPath = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='GlobalPointDelineation']/DataPath"
                Dim datapathNode As Xml.XmlNode = apProgMgr.XMLMgr.GetNodeByName(strFunctionPath)

                ' The chosen folder is written into the DataPath node of the loaded config, so
                ' later activations read it from there.
                If (Not (datapathNode Is Nothing)) Then
                    datapathNode.InnerText = m_globaldatapath
                End If
            End If
            ' Example: the user cancels the dialog, the path is "", the message is shown, and the
            ' function returns its default 0, so OnMouseUp adds no error box.
            If m_globaldatapath = "" Or Not Directory.Exists(m_globaldatapath) Then
                MsgBox("Global datapath is not set.", , m_caption)
                Exit Function
            End If

            Dim ImpactDel As New frmImpactDelineation
            Dim nameNode As Xml.XmlNode
            Dim sName As String
            Dim sDescription As String
            Dim sPM As String
            ' The ProjectMgr node prefills the form and receives the edited value afterwards, so
            ' the last entry is offered on the next run.
            strFunctionPath = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='GlobalPointDelineation']/ProjectMgr"
            nameNode = apProgMgr.XMLMgr.GetNodeByName(strFunctionPath)
            sPM = ""
            If Not nameNode Is Nothing Then
                sPM = nameNode.InnerXml
            End If
            ImpactDel.txtPM.Text = sPM
            ImpactDel.ShowDialog()
            If ImpactDel Is Nothing Then
                'meaning user hit cancel, get out right away
                Exit Function
            Else
                ' bCancel set by the form marks a cancel; the form is disposed and nothing is
                ' delineated, yet the Finally block still clears the marker.
                If ImpactDel.bCancel Then
                    ImpactDel.Dispose()
                    Exit Function
                End If
            End If
            sName = ImpactDel.txtName.Text
            sDescription = ImpactDel.txtDescription.Text
            sPM = ImpactDel.txtPM.Text
            ImpactDel.Dispose()
            If Not (nameNode Is Nothing) Then nameNode.InnerXml = sPM
            ' These two values are passed through as SearchTolScale and SearchTolScaleGeo to the
            ' delineation.
            Dim searchtolscale As Double = 80.0
            Dim tolerance As Double = 0.05

            ' Points the delineation at the active dataset's config node and hands it the resolved
            ' layers under GLOBALLAYERS.
            Dim sCfgNode As String = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']"
            Dim hshFunctionInfo As New System.Collections.Hashtable  'to store hashtable of settings
            Dim hshReturn As Collections.Hashtable  'to store values back from the function
            Call ApConfigBasic.HashtableAddValue(hshFunctionInfo, "XMLPATH", "", False)
            Call ApConfigBasic.HashtableAddValue(hshFunctionInfo, "XMLCONFIG", "ArcHydroTools.xml", False)
            Call ApConfigBasic.HashtableAddValue(hshFunctionInfo, "SearchTolScale", searchtolscale, False)
            Call ApConfigBasic.HashtableAddValue(hshFunctionInfo, "SearchTolScaleGeo", tolerance, False)
            Call ApConfigBasic.HashtableAddValue(hshFunctionInfo, "CustomFunctionNode", sCfgNode, True)
            'add the global layers to the hash table
            Call ApConfigBasic.HashtableAddValue(hshFunctionInfo, "GLOBALLAYERS", apLayers, True)

            ' Delineates from the point captured by OnMouseDown; the results come back in
            ' hshReturn.
            hshReturn = ApConfigImpact.doGlobalDelineationWork(m_point, m_map, True, hshFunctionInfo)
            'Get Watershed
            'If the delineation was successful, the WatershedID will not equal -1 and the pointID will not equal -1.
            Dim iWatershedID As Integer = ApConfigBasic.HashtableGetInteger(hshReturn, "MOID", -1)
            ' MOID and PNTOID are the object IDs of the new watershed and point; a missing key
            ' yields -1, which skips the attribute update, selection and zoom.
            Dim iPointID As Integer = ApConfigBasic.HashtableGetInteger(hshReturn, "PNTOID", -1)
            If iWatershedID <> -1 And iPointID <> -1 Then
                'We have a watershed
                Dim pointApLayer As ApLayer = apLayers.GetApLayerByTagname("GlobalWatershedPoint")
                Dim pPointFC As IFeatureClass
                Dim pPointFl As IFeatureLayer = CType(pointApLayer.pLayer, IFeatureLayer)
                pPointFC = pPointFl.FeatureClass
                ' Field indexes are refreshed from the actual tables so the index values read
                ' below match the stored schema.
                pointApLayer.Fields.UpdateFieldsIndex(CType(pPointFC, ITable))
                'Repeat the process for the watershed
                Dim pWshedFC As IFeatureClass
                Dim pWshedFl As IFeatureLayer
                ' The edit session is started on the point feature class's workspace, and both
                ' features are edited within it.
                Dim pWds As IDataset = CType(pPointFC, IDataset)
                Dim sBaseCUApLayer As ApLayer = apLayers.GetApLayerByTagname("GlobalWatershed")
                pWshedFl = CType(sBaseCUApLayer.pLayer, IFeatureLayer)
                pWshedFC = pWshedFl.FeatureClass
                sBaseCUApLayer.Fields.UpdateFieldsIndex(CType(pWshedFC, ITable))
                'Update the newly created watershed and the point
                Dim pWorks As IWorkspace = pWds.Workspace
                ' Both stores are grouped in one operation; StopEditing(True) below saves them,
                ' while the Catch block discards them with StopEditing(False).
                ApConfigWork.Editor.StartEditing(pWorks)
                ApConfigWork.Editor.StartOperation()
                'Setting values for point
                Dim pfName As ApField = pointApLayer.Fields.GetApFieldByTagName("NAME")
                Dim pfDescription As ApField = pointApLayer.Fields.GetApFieldByTagName("DESCRIPTION")
                Dim pfPM As ApField = pointApLayer.Fields.GetApFieldByTagName("PROJECTMGR")
                Dim nameIndex As Integer = pfName.index
                Dim descriptionIndex As Integer = pfDescription.index
                Dim projectMgrIndex As Integer = pfPM.index
                Dim pImpPoint As IFeature
                pImpPoint = pPointFC.GetFeature(iPointID)
                pImpPoint.Value(nameIndex) = sName
                pImpPoint.Value(descriptionIndex) = sDescription
                ' The project manager is stored only on the point; the watershed receives the name
                ' and description.
                pImpPoint.Value(projectMgrIndex) = sPM
                pImpPoint.Store()
                'Setting values for watershed
                Dim pfWName As ApField = sBaseCUApLayer.Fields.GetApFieldByTagName("NAME")
                Dim pfWDescription As ApField = sBaseCUApLayer.Fields.GetApFieldByTagName("DESCRIPTION")
                Dim iWnameIndex As Integer = pfWName.index
                Dim iWDescriptionIndex As Integer = pfWDescription.index
                Dim pWBuffer As IFeature
                pWBuffer = pWshedFC.GetFeature(iWatershedID)
                pWBuffer.Value(iWnameIndex) = sName
                pWBuffer.Value(iWDescriptionIndex) = sDescription
                pWBuffer.Store()
                'Stop Editing
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(True)
                'Select point and watershed
                Dim pQueryF As IQueryFilter = New QueryFilter
                ' Each new feature is selected by an OID equality clause, e.g. the OID field name
                ' followed by "=42" for feature 42.
                pQueryF.WhereClause = pPointFC.OIDFieldName & "=" & iPointID
                Dim pSelSet As ISelectionSet = pPointFC.Select(pQueryF, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, pWds.Workspace)
                CType(pPointFl, IFeatureSelection).SelectionSet = pSelSet
                pQueryF = New QueryFilter
                pQueryF.WhereClause = pWshedFC.OIDFieldName & "=" & iWatershedID
                Dim pSelWSet As ISelectionSet
                pSelWSet = pWshedFC.Select(pQueryF, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, pWds.Workspace)
                Dim pWshed As IFeature
                pWshed = pWshedFC.GetFeature(iWatershedID)
                CType(pWshedFl, IFeatureSelection).SelectionSet = pSelWSet
                ' Raising SelectionChanged lets listeners on the map pick up the two new
                ' selections.
                CType(m_map, ISelectionEvents).SelectionChanged()
                Dim pEnv As IEnvelope = pWshed.ShapeCopy.Envelope
                ' With asRatio True the envelope grows to 1.2 times its width and height about its
                ' centre, so a watershed 10 km wide is shown in an extent 12 km wide.
                pEnv.Expand(1.2, 1.2, True)
                m_activeview.Extent = pEnv
                m_activeview.Refresh()

            End If

            ' Reached whether or not a watershed was found; a RETURNMSG from the delineation
            ' replaces the success text.
            ImpactDelineationWk = 0
            Dim sReturnMsg As String = ApConfigBasic.HashtableGetString(hshReturn, "RETURNMSG", "")
            If sReturnMsg <> "" Then
                MsgBox(sReturnMsg, , m_caption)
            Else
                MsgBox("Impact Delineation successfully completed", , m_caption)
            End If
            Exit Function

        Catch ex As Exception
            'Delineation failed: close any open edit session before reporting the error.
            If ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ' Runs only while a session is still open, so a failure before StartEditing skips
                ' it; StopEditing(False) drops the unsaved attribute writes.
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            MsgBox(ex.ToString, , m_caption)
            ImpactDelineationWk = 20003
            ' Rethrowing sends the exception to OnMouseUp, which turns it into 20003 and shows its
            ' own message.
            Throw ex
        Finally
            ' Runs on every exit, including the early returns, to redraw and remove the temporary
            ' "ImpactPointDel" marker.
            m_activeview.Refresh()
            apProgMgr.pUtils.RemoveElementsByName(m_map, "ImpactPointDel")
        End Try

    End Function


#End Region


End Class
