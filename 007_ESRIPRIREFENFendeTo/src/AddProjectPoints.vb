' A map tool that places project outlet or inlet points where the user clicks, or removes existing
' points near a Shift+click, in a point feature class tied to a project area. OnClick must run
' first: it captures the document, map, view and graphics container that every later click uses.
' OnMouseDown reads the modifier keys into m_isInlet and m_isRemove, resolves the layer set
' through AddProjectPointsWp, draws a temporary red marker, then calls AddProjectPointsWk to edit
' the features inside an edit session. Both helpers report failure through a ByRef message string,
' and the value "20000" is swallowed rather than shown.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Drawing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.Runtime.InteropServices

''' <summary>
''' Exposes the tool to COM under the three GUID constants below; BaseTool supplies the command and
''' tool plumbing that the overrides here plug into.
''' </summary>
<ComClass(AddProjectPoints.ClassId, AddProjectPoints.InterfaceId, AddProjectPoints.EventsId)> _
Public NotInheritable Class AddProjectPoints : Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
' These  GUIDs provide the COM identity for this class 
' and its COM interfaces. If you change them, existing 
' clients will no longer be able to access the class.
    Public Const ClassId As String = "E9A75410-B773-4CE1-9555-D4252674363C"
    Public Const InterfaceId As String = "C42CC348-5F87-43C4-9592-DDAC1015DA10"
    Public Const EventsId As String = "B84241B9-EBB4-4827-927B-429AD6852124"
#End Region

#Region "Class Instance collection"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, adding the class to the ArcMap commands
    ''' category so the application can list the tool.
    ''' </summary>
    <ComRegisterFunction()> _
Public Shared Sub Reg(ByVal regKey As String)

        ' Required for ArcGIS Component Category Registrar support
        MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Counterpart of Reg, run on COM unregistration to take the class back out of the ArcMap
    ''' commands category.
    ''' </summary>
    <ComUnregisterFunction()> _
Public Shared Sub Unreg(ByVal regKey As String)

        ' Required for ArcGIS Component Category Registrar support
        MxCommands.Unregister(regKey)

    End Sub
#End Region

    Private m_app As IApplication
    Private m_editor As IEditor
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Helper used to tag, find and delete the temporary "ProjectPnt" marker and to set layer
    ''' renderers.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions
    Private m_graphCon As IGraphicsContainer
    Private m_dispTrans As IDisplayTransformation
    ''' <summary>
    ''' Map-unit location of the latest left click; set in OnMouseDown and read by
    ''' AddProjectPointsWk as the new feature's shape or as the centre of the removal search.
    ''' </summary>
    Private m_point As IPoint
    ''' <summary>
    ''' Layer set resolved by AddProjectPointsWp. It is assigned only when the lookup returns
    ''' layers, so a lookup that yields neither layers nor an error leaves the previous click's
    ''' value in place.
    ''' </summary>
    Private m_apLayers As ApLayers
    ''' <summary>
    ''' Help topic from configuration, falling back to the caption when blank; also feeds the help
    ''' file anchor built in AddProjectPointsWp.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen
    ''' <summary>
    ''' Set from the modifier keys on every left click that is not a removal; chooses the inlet or
    ''' outlet defaults and values.
    ''' </summary>
    Private m_isInlet As Boolean
    ''' <summary>
    ''' True for Shift+click; AddProjectPointsWk then deletes points instead of adding one.
    ''' </summary>
    Private m_isRemove As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The hook is the host application. Any exception is swallowed, so the tool is still created
    ''' with whichever properties were set before the failure.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            m_app = hook
            m_category = HMSConfig.ToolsCategory
            m_caption = "Add Project Points"
            m_message = "Click - Add Outlet, Ctrl + Click - Add Inlet Point, Shift + Click - Remove Point"
            m_name = m_category & "_" & m_caption
            m_toolTip = m_caption

            ' Configuration has to be loaded before helpFileName and the help topic lookup below
            ' are read, because both depend on it.
            initConfig("BrinoDor.xml")
            m_helpFile = helpFileName
            ' The bitmap comes from a resource embedded in the assembly and named relative to this
            ' class's namespace.
            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream(Me.GetType(), "AddProjectPoints.bmp"))

            m_cursor = System.Windows.Forms.Cursors.Cross

            ' Reads this tool's help topic from its configuration node; the next line falls back
            ' to the caption when nothing is configured.
            m_helpTopic = apProgMgr.GetFunctionParam(ConfigNodeName(), "AddProjectPoints", apProgMgr.GetResString(ApKeyConstants.apHelpTopic))
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs when the tool is picked. It caches the document, focus map, active view and graphics
    ''' container that OnMouseDown and both helpers depend on.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_graphCon = m_activeview.GraphicsContainer
            Dim exMessage As String = ""
            ' An unsaved document stops the setup here with a message.
            If apProgMgr.pUtils.IsDocumentSaved(m_app, "") = False Then
                exMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMessage, vbInformation, m_caption)
                Exit Sub
            End If
            ' Configuration is reloaded on each activation, so edits to the file take effect
            ' without recreating the tool.
            If initConfig("BrinoDor.xml") = False Then
                exMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(exMessage, vbInformation, m_caption)
                Exit Sub
            End If
        Catch ex As Exception

            MsgBox(ex.Message, vbInformation, m_caption)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Only the left button (1) acts. Shift is a bit mask where 1 means Shift and 2 means Ctrl, and
    ''' the tests are exact matches: Shift+Ctrl (3) is neither a removal nor an inlet, so it adds an
    ''' outlet.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)


        Try
            If Button = 1 Then
                If Shift = 1 Then
                    m_isRemove = True
                Else
                    m_isRemove = False
                    ' In remove mode m_isInlet keeps its previous value; AddProjectPointsWk
                    ' returns before reading it on that path.
                    If Shift = 2 Then
                        m_isInlet = True
                    Else
                        m_isInlet = False
                    End If
                End If

                Dim exMessage As String = ""

                ' Layer definitions are resolved before anything is drawn, so a failed lookup
                ' aborts without leaving a marker on the map.
                AddProjectPointsWp(exMessage)

                If exMessage <> "" Then
                    ' "20000" acts as a silent-cancel code: the click is abandoned without a
                    ' message box.
                    If exMessage <> CStr(20000) Then MsgBox(exMessage, vbInformation, m_caption)

                    Exit Sub
                End If

                With apProgMgr.pUtils

                    Dim pApp As IMxApplication = m_app
                    Dim pScreenDisplay As IScreenDisplay
                    pScreenDisplay = pApp.Display.FocusScreen
                    m_dispTrans = pScreenDisplay.DisplayTransformation
                    ' Converts the click's pixel coordinates to map units with the focus screen's
                    ' display transformation.
                    m_point = m_dispTrans.ToMapPoint(X, Y)

                    Dim pColor1 As IColor = .GetRGBColor(255, 0, 0)

                    ' A red circle marker of size 6 shows the click position while the points form
                    ' is open.
                    Dim pElem1 As IElement = .CreateMarkerElement2(m_point, pColor1, 6, esriSimpleMarkerStyle.esriSMSCircle)
                    ' Deleting every element named "ProjectPnt" before adding the new one keeps at
                    ' most one temporary marker on the map.
                    m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
                    m_hmsFunctions.SetElementName(pElem1, "ProjectPnt")
                    m_graphCon.AddElement(pElem1, 0)

                    ' Refreshing here makes the marker visible before the modal form opens in
                    ' AddProjectPointsWk.
                    m_activeview.Refresh()

                End With

                ' Its return value is ignored; only the message string tells whether the edit
                ' failed.
                AddProjectPointsWk(m_apLayers, exMessage)

                If exMessage <> "" Then
                    If exMessage <> CStr(20000) Then MsgBox(exMessage, vbInformation, m_caption)

                    Exit Sub
                End If

            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbInformation, m_caption)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Declares the ProjectArea and ProjectPoint layers with the fields this tool reads and writes.
    ''' Each layer and field is flagged as create-if-missing or may-exist. They are then resolved
    ''' against the map by apProgMgr together with a context dictionary of title, help, debug level,
    ''' map name and configuration node.
    ''' </summary>
    Private Sub AddProjectPointsWp(ByRef exMessage As String)

        Try
            Dim apLayers As New ApLayers
            With apLayers
                Dim pLayer As ApLayer
                Dim pField As ApField
                Dim pFields As ApFields

                pLayer = .Create("ProjectArea", False, ApLayer.ApLayerType.apFeatureLayer, ApLayer.ApLayerCreation.apCreateIfNotExist)
                pFields = pLayer.Fields
                pField = pFields.Create("NAME", ApField.ApFieldMustExist.apFieldMayExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pField, pField.TagName)

                pField = pFields.Create("HYDROID", ApField.ApFieldMustExist.apFieldMayExist, esriFieldType.esriFieldTypeInteger)
                pFields.Add(pField, pField.TagName)
                ' Writes the extended field collection back onto the layer before the layer is
                ' added to the set.
                pLayer.Fields = pFields
                .Add(pLayer, pLayer.TagName)

                pLayer = .Create("ProjectPoint", False, ApLayer.ApLayerType.apFeatureLayer, ApLayer.ApLayerCreation.apCreateIfNotExist)
                pFields = pLayer.Fields
                pField = pFields.Create("NAME", ApField.ApFieldMustExist.apFieldMayExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pField, pField.TagName)

                pField = pFields.Create("DESCRIPTION", ApField.ApFieldMustExist.apFieldMayExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pField, pField.TagName)

                pField = pFields.Create("HYDROID", ApField.ApFieldMustExist.apFieldMayExist, esriFieldType.esriFieldTypeInteger)
                pFields.Add(pField, pField.TagName)

                pField = pFields.Create("TYPE", ApField.ApFieldMustExist.apFieldMayExist, esriFieldType.esriFieldTypeSmallInteger)
                pFields.Add(pField, pField.TagName)

                pField = pFields.Create("HYELEMTYPE", ApField.ApFieldMustExist.apFieldMayExist, esriFieldType.esriFieldTypeSmallInteger)
                pFields.Add(pField, pField.TagName)

                pField = pFields.Create("PROJECTID", ApField.ApFieldMustExist.apFieldMayExist, esriFieldType.esriFieldTypeInteger)
                pFields.Add(pField, pField.TagName)
                pLayer.Fields = pFields
                .Add(pLayer, pLayer.TagName)

                Dim pDic As dCollection
                Dim uDic As New dCollection
                uDic.Add(m_caption, apProgMgr.GetResString(ApKeyConstants.apToolTitle))
                ' Builds a compiled-help link from the application path, the help file name and
                ' the topic with spaces turned into underscores; for example, a topic of "Add
                ' Project Points" becomes the anchor "#Add_Project_Points".
                uDic.Add(ApConfig.AppPath & helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), apProgMgr.GetResString(ApKeyConstants.apHelpFile))
                uDic.Add(m_helpTopic, apProgMgr.GetResString(ApKeyConstants.apHelpTopic))
                uDic.Add(ApConfigBasic.ProgDebugLevel, apProgMgr.GetResString(ApKeyConstants.apDebugLevel))
                ' m_map is set only in OnClick; without it this line throws and the exception text
                ' becomes the returned message.
                uDic.Add(m_map.Name, apProgMgr.GetResString(ApKeyConstants.keyMapName))
                uDic.Add(HMSConfig.HMSConfigNodeName, apProgMgr.GetResString(ApKeyConstants.apHydroConfigNode))

                pDic = apProgMgr.GetApLayersByCollection(apLayers, uDic)
                If pDic Is Nothing Then

                    exMessage = "Could not get input/output definition. Operation cancelled!"
                    Exit Sub
                End If
                ' The result holds two slots: slot 0 is the resolved layers and slot 1 is an
                ' ApError that explains why they are missing.
                apLayers = pDic.GetValue(0)
                If apLayers Is Nothing Then
                    Dim pApError As ApError
                    pApError = pDic.GetValue(1)
                    If pApError Is Nothing = False Then
                        exMessage = pApError.Message
                        Exit Sub
                    End If
                Else
                    m_apLayers = apLayers
                End If
            End With
        Catch ex As Exception
            ' The full exception text, stack trace included, is passed back and shown to the user
            ' by OnMouseDown.
            exMessage = ex.ToString
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Performs the edit inside an edit session on the point layer's workspace. It returns "0" only
    ''' from the removal path and Nothing otherwise, so callers rely on exMessage instead.
    ''' countaLeastOnePoint decides, in the Finally block, whether the session's edits are saved or
    ''' discarded.
    ''' </summary>
    Private Function AddProjectPointsWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String

        Dim sMsg As String
        Dim apLayer As ApLayer
        Dim apFeatClass As IFeatureClass
        Dim featLayer As IFeatureLayer
        Dim pDataSet As IDataset
        Dim pWorkspace As IWorkspace
        Dim pFeat As IFeature
        Dim pFeatPnts As IFeature
        Dim pFeatCur As IFeatureCursor
        Dim apField As ApField
        Dim itemp2 As Integer
        Dim itemp6 As Integer
        Dim itemp3 As Integer
        Dim itemp4 As Integer
        Dim iHydroID As Integer
        Dim itemp5 As Integer
        Dim apProjLayer As ApLayer
        Dim projFeatClass As IFeatureClass
        Dim projFeatLayer As IFeatureLayer
        Dim iHydroID1 As Integer
        Dim pffProj As ESRI.ArcGIS.Geodatabase.ICodedValueDomain
        Dim i1 As Integer
        Dim countaLeastOnePoint As Boolean
        Dim projectPoints As frmProjectPoints

        Dim pQueryFilter As IQueryFilter
        Dim oldProjectName As String
        Dim strOutletDomainCode As String
        Dim strInletDomainCode As String
        Dim pFilter As ISpatialFilter
        Dim pFeatCur_Search As IFeatureCursor
        Dim pGeometryBag As IGeometry
        Dim pTopo As ITopologicalOperator

        Dim pProjectPointFeature As IFeature
        Dim pFeatCur_Inlet As IFeatureCursor

        Try
            countaLeastOnePoint = False
            ' Adding needs the shared new-project form for the current project name; removing does
            ' not.
            If Not m_isRemove Then
                If newProjectForm Is Nothing Then
                    MsgBox("No new project defined, start a new project and try again!", vbOKOnly, m_caption)
                    Exit Function
                End If
                oldProjectName = newProjectForm.cboProjectName.Text
            End If

            apLayer = apLayers.GetApLayerByTagName("ProjectPoint")

            featLayer = apLayer.pLayer
            apFeatClass = featLayer.FeatureClass
            pDataSet = apFeatClass
            pWorkspace = pDataSet.Workspace

            ' The dataset is registered as versioned before the edit session is started on its
            ' workspace.
            Call m_utilsGen.Try2RegisterAsVersioned(pDataSet, True)

            ' Starts the session and operation that the Finally block stops. An early exit before
            ' this point is covered by the EditState check there.
            Call ApConfigWork.Editor.StartEditing(pWorkspace)
            ApConfigWork.Editor.StartOperation()

            ' Removal looks for points intersecting a buffer of the document's search tolerance
            ' around the click and asks about each one in turn.
            If m_isRemove Then
                pFilter = New SpatialFilter
                pTopo = m_point
                pGeometryBag = pTopo.Buffer(m_doc.SearchTolerance)
                With pFilter
                    .Geometry = pGeometryBag
                    .GeometryField = apFeatClass.ShapeFieldName
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                End With

                pFeatCur_Inlet = apFeatClass.Search(pFilter, False)
                ' Set True before the loop, so the session is saved even if every answer is No.
                countaLeastOnePoint = True
                pProjectPointFeature = pFeatCur_Inlet.NextFeature

                While Not (pProjectPointFeature Is Nothing)

                    sMsg = "Please confirm to remove the selected point: "
                    sMsg = sMsg & vbCrLf & "PROJECTID=" & m_utilsGen.GetValue(pProjectPointFeature, "PROJECTID")
                    sMsg = sMsg & vbCrLf & "NAME=" & m_utilsGen.GetValue(pProjectPointFeature, "NAME")
                    sMsg = sMsg & vbCrLf & "DESCRIPTION=" & m_utilsGen.GetValue(pProjectPointFeature, "DESCRIPTION")
                    sMsg = sMsg & vbCrLf & "HYDROID=" & m_utilsGen.GetValue(pProjectPointFeature, "HYDROID")
                    sMsg = sMsg & vbCrLf & apFeatClass.OIDFieldName & "=" & pProjectPointFeature.OID

                    ' Yes deletes the point, No skips to the next one, and Cancel stops the loop
                    ' with countaLeastOnePoint False. StopEditing then discards the session,
                    ' including deletions already confirmed during this click.
                    itemp5 = MsgBox(sMsg, vbYesNoCancel)
                    If itemp5 = vbYes Then
                        pProjectPointFeature.Delete()
                    ElseIf itemp5 = vbCancel Then
                        countaLeastOnePoint = False
                        Exit While
                    End If
                    pProjectPointFeature = pFeatCur_Inlet.NextFeature
                End While

                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur_Inlet)

                ' Cleared after release so the Finally block does not release the same cursor
                ' again.
                pFeatCur_Inlet = Nothing

                m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")

                ' Returning from inside Try still runs the Finally block, which closes the
                ' operation and the edit session.
                Return CStr(0)

            End If

            apProjLayer = apLayers.GetApLayerByTagName("ProjectArea")

            projFeatLayer = apProjLayer.pLayer
            projFeatClass = projFeatLayer.FeatureClass


            ' Field indexes follow. iHydroID1 holds the NAME index, itemp4 PROJECTID, itemp6 TYPE,
            ' i1 HYELEMTYPE and itemp2 DESCRIPTION, all on the point class; itemp3 holds HYDROID
            ' on the project area class.
            apField = apLayer.Fields.GetApFieldByTagName("NAME")
            iHydroID1 = apFeatClass.FindField(apField.Name)

            apField = apLayer.Fields.GetApFieldByTagName("PROJECTID")
            itemp4 = apFeatClass.FindField(apField.Name)

            apField = apLayer.Fields.GetApFieldByTagName("TYPE")
            itemp6 = apFeatClass.FindField(apField.Name)

            apField = apLayer.Fields.GetApFieldByTagName("HYELEMTYPE")
            i1 = apFeatClass.FindField(apField.Name)
            ' The HYELEMTYPE domain, viewed as a coded value domain, may be Nothing. The catch
            ' block below reports that case.
            pffProj = apFeatClass.Fields.Field(i1).Domain

            apField = apLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            itemp2 = apFeatClass.FindField(apField.Name)

            apField = apProjLayer.Fields.GetApFieldByTagName("HYDROID")
            itemp3 = projFeatClass.FindField(apField.Name)

            ' The value SortValue returns for the OID field plus one is used only to suggest
            ' default names; for example, 11 yields "Outlet12" or "Inlet12". It is never stored as
            ' an ID.
            iHydroID = CInt(HMSFunctions.SortValue(apFeatClass, apFeatClass.OIDFieldName, False, Nothing))
            iHydroID = iHydroID + 1

            ' Any points form still open from an earlier click is closed before the shared
            ' reference is replaced.
            If projectPointsForm IsNot Nothing Then
                projectPointsForm.Close()
            End If

            projectPoints = New frmProjectPoints
            projectPointsForm = projectPoints

            If oldProjectName <> "" Then projectPointsForm.setTitle("Project Points for " & oldProjectName)
            If m_isInlet Then
                projectPointsForm.txtPointName.Text = "Inlet" & iHydroID
                projectPointsForm.txtDescription.Text = "Inlet" & iHydroID
            Else
                projectPointsForm.txtPointName.Text = "Outlet" & iHydroID
                projectPointsForm.txtDescription.Text = "Outlet" & iHydroID
            End If

            projectPointsForm.ShowDialog()

            ' Closing or cancelling the modal form removes the marker and exits; the Finally block
            ' then stops editing without saving, since nothing was stored.
            If projectPointsForm Is Nothing Then
                m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
                m_activeview.Refresh()
                Exit Function
            ElseIf projectPointsForm.bOk = False Then
                projectPointsForm.Close()
                m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
                m_activeview.Refresh()
                Exit Function
            End If

            apField = apProjLayer.Fields.GetApFieldByTagName("NAME")

            pQueryFilter = New QueryFilter
            ' Matches the project area by the name currently in the new-project form, with single
            ' quotes doubled; for example, O'Neil becomes 'O''Neil'. Only the first match is used.
            pQueryFilter.WhereClause = apField.Name & " = '" & Replace(newProjectForm.cboProjectName.Text, "'", "''") & "'"

            pFeatCur = projFeatClass.Search(pQueryFilter, False)
            pFeatPnts = pFeatCur.NextFeature
            If pFeatPnts Is Nothing Then
                exMessage = "Project area for the defined project is not found, define a new project and try again!"
                Exit Function
            End If

            ' The area's HYDROID becomes the new point's PROJECTID, so a null value blocks the
            ' edit.
            If IsDBNull(pFeatPnts.Value(itemp3)) = True Then
                exMessage = "Project area does not have HydroID, check the UniqueID manager!"
                Exit Function
            End If

            ' A project may have at most one outlet (TYPE 0) but any number of inlets. For an area
            ' HYDROID of 25 the check queries "PROJECTID = 25 AND TYPE = 0".
            If Not m_isInlet Then
                Dim apTypeField1 As ApField
                Dim apProjectIDField1 As ApField

                apTypeField1 = apLayer.Fields.GetApFieldByTagName("TYPE")
                apProjectIDField1 = apLayer.Fields.GetApFieldByTagName("PROJECTID")
                pQueryFilter = New QueryFilter
                pQueryFilter.WhereClause = apProjectIDField1.Name & " = " & pFeatPnts.Value(itemp3) & " AND " & apTypeField1.Name & " = " & 0
                pFeatCur_Search = apFeatClass.Search(pQueryFilter, False)
                Dim projectPointsFeature As IFeature = pFeatCur_Search.NextFeature
                If Not projectPointsFeature Is Nothing Then
                    exMessage = "More than one outlet can not be defined for a Project!"

                    Exit Function
                End If

            End If

            ' The new feature is only persisted by Store further down; an exception before that
            ' means it is not kept.
            pFeat = apFeatClass.CreateFeature()

            pFeat.Shape = m_point

            ' Blank text leaves the field at the feature's default value.
            If projectPointsForm.txtPointName.Text <> "" Then
                pFeat.Value(iHydroID1) = projectPointsForm.txtPointName.Text
            End If


            If projectPointsForm.txtDescription.Text <> "" Then
                pFeat.Value(itemp2) = projectPointsForm.txtDescription.Text
            End If

            ' Looks up the domain codes for the sink and source values, falling back to the
            ' constants themselves when a lookup returns an empty string.
            strOutletDomainCode = HMSFunctions.ReturnCodedValueDomainCode2(pffProj, C_SINK)
            strInletDomainCode = HMSFunctions.ReturnCodedValueDomainCode2(pffProj, C_SOURCE)

            strOutletDomainCode = IIf(strOutletDomainCode = "", C_SINK, strOutletDomainCode)
            strInletDomainCode = IIf(strInletDomainCode = "", C_SOURCE, strInletDomainCode)

            ' TYPE 0 marks an outlet and 1 an inlet, matching the one-outlet query above. A
            ' failure here is reported only when the domain is missing, and the feature is still
            ' stored either way.
            Try
                If m_isInlet Then
                    pFeat.Value(itemp6) = 1
                    pFeat.Value(i1) = strInletDomainCode
                Else
                    pFeat.Value(itemp6) = 0
                    pFeat.Value(i1) = strOutletDomainCode
                End If
            Catch ex As Exception
                If pffProj Is Nothing = True Then ApConfigBasic.ShowMsg("Domains missing for the Point Type Field." & vbCrLf & "Make sure files GeoHMSSchema.mdb and BrinoDor.xml exist in:" & vbCrLf & AppPath() & vbCrLf & vbCrLf & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
            End Try


            ' Links the point to its project area by copying the area's HYDROID into PROJECTID.
            pFeat.Value(itemp4) = pFeatPnts.Value(itemp3)

            pFeat.Store()
            ' Marks the session for saving in the Finally block.
            countaLeastOnePoint = True

            ' Reapplies the renderers of both layers, then refreshes the table of contents so the
            ' new point shows up.
            m_hmsFunctions.setApLayerRenderer(apLayer.pLayer, "MainProjectPoint", Nothing, "")

            m_hmsFunctions.setApLayerRenderer(apProjLayer, Nothing, "")



            m_doc.UpdateContents()

        Catch ex As Exception
            ' A failure clears the flag, so StopEditing discards every edit made during this call.
            countaLeastOnePoint = False
            exMessage = ex.ToString
        Finally
            ' Runs on every exit path. It releases cursors, closes the shared points form, stops
            ' the operation, ends editing with save only when countaLeastOnePoint is True, and
            ' removes the temporary marker.
            m_activeview.Refresh()

            If Not pFeatCur_Inlet Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur_Inlet)
                pFeatCur_Inlet = Nothing
            End If

            If Not pFeatCur_Search Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur_Search)
                pFeatCur_Search = Nothing
            End If

            If Not pFeatCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If

            ' Closing the form and clearing the shared reference means the next click always
            ' starts with a fresh form.
            If Not projectPointsForm Is Nothing Then
                projectPointsForm.Close()
                projectPointsForm = Nothing
            End If

            ' Stopping only while in the editing state covers exits that happened before
            ' StartEditing ran.
            If Not ApConfigWork.Editor Is Nothing Then
                If ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                    ApConfigWork.Editor.StopOperation("Project Points")
                    ApConfigWork.Editor.StopEditing(countaLeastOnePoint)
                End If
            End If
            m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")

        End Try

    End Function

    ''' <summary>
    ''' Always allows the tool to be deactivated, so the user can switch to another tool at any
    ''' time.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean

        Return True

    End Function

End Class
