' ArcMap tool that turns an existing project point into an HMS element of the kind currently
' selected in the shared element list form. OnClick binds the focus map, active view and graphics
' container and checks that the document is saved and the configuration loads. Each left click in
' OnMouseDown then resolves the "ProjectPoint" layer through AddHMSElementsWp into m_apLayers and
' converts the click into m_point. It draws a temporary red marker, and AddHMSElementsWk finds the
' single point under the click, asks for a name and description, and writes the attributes inside
' an edit session. OnClick must run before any click, because m_map, m_graphCon and m_activeview
' are only set there.
Imports System.Drawing
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geometry
<ComClass(AddHMSElements.ClassId, AddHMSElements.InterfaceId, AddHMSElements.EventsId)> _
Public Class AddHMSElements
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

    ''' <summary>
    ''' COM identity of the tool; changing any of these GUIDs makes ArcMap see it as a different
    ''' component.
    ''' </summary>
    Public Const ClassId As String = "f35ffafe-30ef-454e-a22b-a824c933e319"
    Public Const InterfaceId As String = "5ef07b26-1dd1-45f9-a7eb-5070bffae376"
    Public Const EventsId As String = "57ede782-22b7-40db-91a3-1b17098fb1fb"

    ''' <summary>
    ''' Set in OnClick, not OnCreate; OnMouseDown and AddHMSElementsWk draw and refresh through
    ''' these.
    ''' </summary>
    Private m_graphCon As IGraphicsContainer
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_utilsGen As ESRI.PRIREFEN.ApFramework.ApUtilsGen = New ESRI.PRIREFEN.ApFramework.ApUtilsGen
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    ''' <summary>
    ''' Map-coordinate position of the last left click, converted from screen pixels in OnMouseDown
    ''' and buffered by AddHMSElementsWk to find the clicked feature.
    ''' </summary>
    Private m_point As ESRI.ArcGIS.Geometry.IPoint
    ''' <summary>
    ''' Resolved layer set from the latest successful AddHMSElementsWp call; AddHMSElementsWk reads
    ''' the "ProjectPoint" entry from it.
    ''' </summary>
    Private m_apLayers As ApLayers
    Private m_helpTopic As String
    Dim m_projectPointsForm As frmProjectPoints
    Private m_dispTrans As ESRI.ArcGIS.Display.IDisplayTransformation
    Dim m_hmsFunctions As New HMSFunctions

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Adds the tool's CLSID to the ArcMap commands category so it appears among ArcMap's commands.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Fields are filled only when the hook is an ArcMap application; for any other host m_app and
    ''' the captions stay unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
                m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)

                m_caption = "Add HMS Elements"
                m_category = HMSConfig.ToolsCategory
                m_message = "Add HMS Elements"
                m_toolTip = m_caption
                m_name = "AddHMSElements"
                ' The result is ignored here; OnClick calls initConfig again and stops if it
                ' fails.
                ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
                m_helpFile = ApConfig.helpFileName
                m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "AddHMSElements", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.tlHelpTopicKey), "", "")
                ' Falls back to the caption when the configuration holds no help topic for this
                ' tool.
                m_helpTopic = CType(IIf(m_helpTopic = "", m_caption, m_helpTopic), String)
                ' The manifest resource name must match the embedded bitmap exactly, or the stream
                ' is Nothing and the failure is reported by the Catch below.
                m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.FendeTo.element.bmp"))
                m_cursor = Cursors.Cross
                m_helpID = 227
            End If
        Catch ex As Exception
            MsgBox("ApTool creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' These overrides return fixed text in place of the m_toolTip and m_message values set in
    ''' OnCreate, and keep the tool enabled.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Tooltip() As String
        Get
            Return "Change Project Point"
        End Get
    End Property

    Public Overrides ReadOnly Property Message() As String
        Get
            Return "Click on a project point to change to HMS element"
        End Get
    End Property

    Public Overrides Sub OnClick()
        Try

            ' Re-read on every click so the tool follows whichever map currently has focus.
            m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_graphCon = m_activeview.GraphicsContainer


            Dim exMessage As String = ""
            'Check documents
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                exMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub

            End If
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                exMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        End Try
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        ' Name tag of the temporary marker; deleting by this name before adding keeps at most one
        ' marker on the map.
        Const cName As String = "ProjectPnt"
        Dim exMessage As String = ""
        Dim pColor As IColor
        Try
            ' Only the left button (1) starts the operation.
            If Button <> 1 Then Exit Sub
            AddHMSElementsWp(exMessage)
            ' A message equal to "20000" ends the click silently; any other non-empty message is
            ' shown.
            If exMessage <> "" Then
                If exMessage <> CStr(20000) Then
                    MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                End If
                Exit Sub
            End If
            Dim pApp As IMxApplication = CType(m_app, IMxApplication)
            Dim pScreenDisplay As IScreenDisplay = pApp.Display.FocusScreen
            m_dispTrans = pScreenDisplay.DisplayTransformation
            ' Converts the pixel position to map units using the current display transformation.
            m_point = m_dispTrans.ToMapPoint(X, Y)

            'Draw Project Point temporarily
            pColor = m_utilsGen.GetRGBColor(255, 0, 0)
            ' Red (255, 0, 0) marker of size 6 placed at the clicked map point.
            Dim pEle As IElement = CType(m_utilsGen.CreateMarkerElement2(CType(m_point, IGeometry), CType(pColor, IRgbColor), 6, 0S), IElement)
            Call m_hmsFunctions.DeleteElementsByName(m_graphCon, cName)
            Call m_hmsFunctions.SetElementName(pEle, cName)
            Call m_graphCon.AddElement(pEle, 0)
            Call m_activeview.Refresh()
            ' Uses m_apLayers filled by the AddHMSElementsWp call just above.
            AddHMSElementsWk(m_apLayers, exMessage)
            If exMessage <> "" Then
                If exMessage <> CStr(20000) Then
                    MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                End If
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Describes a dynamic point layer tagged "ProjectPoint" with eight optional fields, plus a
    ''' tool context, and asks the program manager to resolve it. The answer collection holds the
    ''' ApLayers under key "0" and an ApError under key "1". Outcome goes through exMessage; the
    ''' return value is only set on an exception.
    ''' </summary>
    Private Function AddHMSElementsWp(ByRef exMessage As String) As String
        Try
            Dim pApLayers As New ApLayers
            Dim pLayers As dCollection
            Dim pApLayer As ApLayer = pApLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.apLayGeoDBFC, ApLayer.ApLayerCreation.apLayCreateDynamic, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False)
            Dim pApFields As ApFields = pApLayer.Fields
            Dim pApField As ApField

            ' HYDROID is the only field given extra creation arguments; the others take the
            ' defaults.
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.apFldOptional, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0S, 0S, Nothing, 1S)
            Call pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("NAME", ApField.ApFieldMustExist.apFldOptional, esriFieldType.esriFieldTypeString)
            Call pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("PROJECTID", ApField.ApFieldMustExist.apFldOptional, esriFieldType.esriFieldTypeInteger)
            Call pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DESCRIPTION", ApField.ApFieldMustExist.apFldOptional, esriFieldType.esriFieldTypeString)
            Call pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("TYPE", ApField.ApFieldMustExist.apFldOptional, esriFieldType.esriFieldTypeSmallInteger)
            Call pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("HYELEMTYPE", ApField.ApFieldMustExist.apFldOptional, esriFieldType.esriFieldTypeSmallInteger)
            Call pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISDONE", ApField.ApFieldMustExist.apFldOptional, esriFieldType.esriFieldTypeSmallInteger)
            Call pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISINTERACTIVE", ApField.ApFieldMustExist.apFldOptional, esriFieldType.esriFieldTypeSmallInteger)
            Call pApFields.Add(pApField, pApField.TagName)

            'Add the layers to apLayers
            Call pApLayers.Add(pApLayer, pApLayer.TagName)
            ' Despite its name this holds tool context, not layers: tool name, help file path,
            ' help topic, debug level, map name and config node, each keyed by a resource string.
            Dim pInputLayers As New dCollection
            Call pInputLayers.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.tlToolNameKey))
            Call pInputLayers.Add(ApConfig.AppPath() & ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.tlHelpFileKey))
            Call pInputLayers.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.tlHelpTopicKey))
            Call pInputLayers.Add(ApConfigBasic.ProgDebugLevel, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.OptionDebugKey))
            Call pInputLayers.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.InputMapKey))
            Call pInputLayers.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.tlToolConfigNodeKey))

            pLayers = ApConfigWork.apProgMgr.GetApLayersByCollection(pApLayers, pInputLayers)
            If pLayers Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Function
            End If
            ' A Nothing layer set means resolution failed; the ApError's message is passed back
            ' when one is present.
            pApLayers = CType(pLayers.GetValue(CStr(0)), ApLayers)
            If pApLayers Is Nothing Then
                Dim pApError As ApError = CType(pLayers.GetValue(CStr(1)), ApError)
                If pApError Is Nothing Then Exit Function
                exMessage = pApError.Message
                Exit Function
            End If
            ' Stored only on success, so a failed resolution leaves the previous value in place.
            m_apLayers = pApLayers
        Catch ex As Exception
            exMessage = ex.ToString
            Return exMessage
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Edits the clicked project point inside an edit session: it tries to register the dataset as
    ''' versioned, then starts editing and an operation, in that order. Every exit, including GoTo
    ''' bye and exceptions, passes through Finally. Finally releases the cursor, closes the shared
    ''' form, stops the operation and editing, saving only when pFeatReqSaved is True, and removes
    ''' the marker.
    ''' </summary>
    Private Function AddHMSElementsWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String
        Dim featC As IFeatureClass
        Dim cursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim apField As ApField
        Dim geom As IGeometry
        Dim ptSearchRadiusBuffer As ITopologicalOperator
        Dim apLayer As ApLayer
        Dim pFeatReqSaved As Boolean = False
        Dim numFoundFeats As Long
        Dim pDataset As IDataset
        Dim featLayer As IFeatureLayer
        Dim pWorkspace As IWorkspace
        Dim hyElemType As String
        Dim codedValDom As ICodedValueDomain
        Dim hyElemIndex, descField, typeIndex, nameIndex, projNameIndex As Integer
        Dim isDoneIndex, isInteractiveIndex As Integer
        Dim newPointTypeFld As String
        Try
            pFeatReqSaved = False
            Dim hyElemFlName As String
            ' Element type text from the shared list form; it drives the default names, the TYPE
            ' value and the coded-domain lookup.
            hyElemFlName = HMSConfig.FRM_HMSELEMENTLIST.cboElements.Text
            apLayer = apLayers.GetApLayerByTagName("ProjectPoint")
            With apLayer
                featLayer = CType(.pLayer, IFeatureLayer)
                featC = featLayer.FeatureClass
                pDataset = CType(featC, IDataset)
                pWorkspace = pDataset.Workspace

                Call m_utilsGen.Try2RegisterAsVersioned(pDataset, True)

                Call ApConfigWork.Editor.StartEditing(pWorkspace)
                Call ApConfigWork.Editor.StartOperation()

                Dim pTopologicalOperator As ITopologicalOperator
                pTopologicalOperator = CType(m_point, ITopologicalOperator)
                ' Buffer radius is the document's search tolerance, so the click selects any point
                ' intersecting that circle.
                geom = pTopologicalOperator.Buffer(m_doc.SearchTolerance)
                cursor = ApConfig.SpatialQuery(featC, geom, esriSpatialRelEnum.esriSpatialRelIntersects, numFoundFeats)

                ' Exactly one hit is required; for example, two points inside the tolerance give a
                ' count of 2, show the message and make no edit.
                If numFoundFeats <> 1 Then
                    ApConfigBasic.ShowMsg("Click on an existing project point to re-assign to HMS element " & hyElemFlName & "!", MsgBoxStyle.OkOnly, "", False, -1)
                    GoTo bye
                End If

                ' The cursor is released once the first feature is read and set to Nothing, so
                ' Finally does not release it a second time.
                pFeature = cursor.NextFeature
                If cursor IsNot Nothing Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
                    cursor = Nothing
                End If

                ' Indexes are found by each field's configured name, not its tag, since the two
                ' can differ.
                apField = .Fields.GetApFieldByTagName("NAME")
                nameIndex = featC.FindField(apField.Name)

                apField = .Fields.GetApFieldByTagName("PROJECTID")
                projNameIndex = featC.FindField(apField.Name)

                apField = .Fields.GetApFieldByTagName("TYPE")
                typeIndex = featC.FindField(apField.Name)

                apField = .Fields.GetApFieldByTagName("HYELEMTYPE")
                hyElemIndex = featC.FindField(apField.Name)

                ' HYELEMTYPE must carry a coded-value domain; it is what maps the element text to
                ' the stored code.
                codedValDom = CType(featC.Fields.Field(hyElemIndex).Domain, ICodedValueDomain)

                apField = .Fields.GetApFieldByTagName("DESCRIPTION")
                descField = featC.FindField(apField.Name)
                isDoneIndex = .Fields.GetApFieldByTagName("ISDONE").index
                isInteractiveIndex = .Fields.GetApFieldByTagName("ISINTERACTIVE").index

                If codedValDom Is Nothing Then
                    ApConfigBasic.ShowMsg("Domains missing for the Point Type Field." & vbCrLf & "Make sure files GeoHMSSchema.mdb and BrinoDor.xml exist in:" & vbCrLf & ApConfig.AppPath(), MsgBoxStyle.OkOnly, "", False, -1)
                    GoTo bye
                End If

                ' Only one project-points form exists at a time; any earlier one is closed before
                ' the new one is published through the shared holder.
                If HMSProjectPointsForms.projectPointsForm IsNot Nothing Then HMSProjectPointsForms.projectPointsForm.Close()
                Dim frm4Pts As New frmProjectPoints()
                HMSProjectPointsForms.projectPointsForm = frm4Pts

                HMSProjectPointsForms.projectPointsForm.setTitle("Add HMS Element")
                ' Defaults join the element text and the feature's ObjectID, so element text E
                ' with OID 12 gives "E12".
                HMSProjectPointsForms.projectPointsForm.txtPointName.Text = hyElemFlName & CStr(pFeature.OID)
                HMSProjectPointsForms.projectPointsForm.txtDescription.Text = hyElemFlName & CStr(pFeature.OID)

                ' Modal; afterwards a Nothing form or bOk False is treated as cancel, which
                ' removes the marker and skips all edits.
                HMSProjectPointsForms.projectPointsForm.ShowDialog()
                If HMSProjectPointsForms.projectPointsForm Is Nothing Then
                    Call m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
                    Call m_activeview.Refresh()
                    GoTo bye
                ElseIf Not HMSProjectPointsForms.projectPointsForm.bOk Then
                    HMSProjectPointsForms.projectPointsForm.Close()
                    Call m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
                    Call m_activeview.Refresh()
                    GoTo bye
                Else
                    ' Empty text boxes leave the stored name and description unchanged.
                    If HMSProjectPointsForms.projectPointsForm.txtPointName.Text <> "" Then pFeature.Value(nameIndex) = HMSProjectPointsForms.projectPointsForm.txtPointName.Text
                    If HMSProjectPointsForms.projectPointsForm.txtDescription.Text <> "" Then pFeature.Value(descField) = HMSProjectPointsForms.projectPointsForm.txtDescription.Text
                    ' TYPE is set only for reservoir, diversion and source; any other element
                    ' keeps its current TYPE.
                    If hyElemFlName = HMSConfig.C_RESERVOIR Then
                        pFeature.Value(typeIndex) = HMSConfig.HMSPointType.Reservoir
                    ElseIf hyElemFlName = HMSConfig.C_DIVERSION Then
                        pFeature.Value(typeIndex) = HMSConfig.HMSPointType.Diversion
                    ElseIf hyElemFlName = HMSConfig.C_SOURCE Then
                        pFeature.Value(typeIndex) = HMSConfig.HMSPointType.Source
                    End If
                    pFeature.Value(isDoneIndex) = 1
                    pFeature.Value(isInteractiveIndex) = 1
                    ' Looks up the domain code whose description matches the element text; that
                    ' code is what the field stores.
                    newPointTypeFld = HMSFunctions.ReturnCodedValueDomainCode2(codedValDom, hyElemFlName)
                    pFeature.Value(hyElemIndex) = newPointTypeFld
                    pFeature.Store()
                    ' Marks the edit for saving when StopEditing runs in Finally.
                    pFeatReqSaved = True
                End If
bye:
            End With
        Catch ex As Exception
            ' Any failure discards the session's edits, because StopEditing then receives False.
            pFeatReqSaved = False
            exMessage = ex.ToString
            Return exMessage
        Finally
            If cursor IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
            cursor = Nothing
            m_activeview.Refresh()
            If HMSProjectPointsForms.projectPointsForm IsNot Nothing Then
                HMSProjectPointsForms.projectPointsForm.Close()
                HMSProjectPointsForms.projectPointsForm = Nothing
            End If
            ' Stops the operation before the session, and only if editing is still active.
            If ApConfigWork.Editor IsNot Nothing AndAlso ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                Call ApConfigWork.Editor.StopOperation("Project Points")
                Call ApConfigWork.Editor.StopEditing(pFeatReqSaved)
            End If

            ' The temporary marker is removed on every path, including success.
            Call m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
            Call m_activeview.Refresh()
        End Try
    End Function
End Class
