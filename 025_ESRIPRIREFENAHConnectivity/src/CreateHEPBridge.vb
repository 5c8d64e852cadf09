' An ArcMap tool that places bridge hydraulic element points on the map and links them to one new
' row in a configured sub-element table. OnMouseDown makes sure the layer set exists (building it
' through CreateHEPBridgeWp if needed), turns the click into a map point and calls
' CreateHEPBridgeWk, which shows an attribute form and stores the point. For BRIDGE PIER the
' sub-element step runs right after each point; for other bridge types, points pile up until a
' right-click shows the finish/cancel menu and CreateSubElementWk runs. m_deleteStringHEPPoint
' holds the open OID list of points stored since the last finish, and the cancel paths and
' Deactivate delete those points. Callers treat return code 20000 as a silent cancel and 20003 as
' an error whose text is in msgReturn.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApHydro
Imports System.Xml
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesRaster


''' <summary>
''' COM class for an ArcMap tool that places bridge HEP points (deck, opening or pier) and links
''' them to a sub-element table row. Its COM class ID is ClassId below (ComClass gives the class
''' its Guid).
''' </summary>
<ComClass(CreateHEPBridge.ClassId, CreateHEPBridge.InterfaceId, CreateHEPBridge.EventsId)> _
Public Class CreateHEPBridge
    Inherits BaseTool

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM; MxCommands.Register files the class under the
    ''' ArcMap commands component category so the tool can be added to toolbars.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register and unregister the Class with ArcGIS
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Runs when the assembly is unregistered for COM and removes the entry that Reg added.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        MxCommands.Unregister(regKey)

    End Sub
#End Region

#Region "Class Constants"
    ''' <summary>
    ''' These are the COM identities used by the ComClass attribute; changing them breaks existing
    ''' registrations and any saved customizations that refer to the tool.
    ''' </summary>
    Public Const ClassId As String = "088a92a0-7026-4c39-a7eb-31fc05e1d524"
    Public Const InterfaceId As String = "6f330079-6e92-4c2d-aeab-046d46afbf48"
    Public Const EventsId As String = "f765382c-1ff3-484e-8730-92abc02fcf69"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_mousecursor As IMouseCursor
    Private m_apConfig As ApConfigLANVANEX
    ''' <summary>
    ''' Helper for dataset base names, opening tables, copying domains and creating tables from
    ''' ApLayer definitions.
    ''' </summary>
    Private m_utilsGen As ApUtilsGen = New ApUtilsGen
    Private m_activeview As IActiveView
    ''' <summary>
    ''' The map point of the last left click; it is set in OnMouseDown before CreateHEPBridgeWk
    ''' reads it, and that method snaps and projects it in place.
    ''' </summary>
    Private m_point As IPoint
    ''' <summary>
    ''' Layer set with entries RawDEM, HYDRAULIC_ELEMENT_POINT and HydroJunction. It is Nothing
    ''' until CreateHEPBridgeWp fills it, and OnClick clears it so the next click rebuilds it
    ''' against the current map.
    ''' </summary>
    Private m_apLayers As ApLayers
    Private m_helpTopic As String
    ''' <summary>
    ''' Form for the sub-element row; CreateSubElementWk creates it and disposes it.
    ''' </summary>
    Private m_subElemEditAttributesForm As frmEditAttributes
    ''' <summary>
    ''' Created lazily in CreateHEPBridgeWk; CreateSubElementWk assigns a HYDROID only when this is
    ''' set.
    ''' </summary>
    Private m_uidMgr As ApUIDGen
    ''' <summary>
    ''' Open OID list of HEP points stored since the last finish or cancel. For example, after
    ''' points with OIDs 12 and 15 it holds "(12,15". A closing ")" is appended only just before the
    ''' list is used in an IN clause.
    ''' </summary>
    Private m_deleteStringHEPPoint As String
    ''' <summary>
    ''' Snap environment of the shared editor, used to snap each click before the point is stored.
    ''' </summary>
    Private m_snapEnv As ISnapEnvironment
    ''' <summary>
    ''' True when no bridge point is pending. It is passed to the attribute form as m_upstream, set
    ''' False after a point is stored, and set True again after a finish, a cancel or a deletion.
    ''' </summary>
    Private m_bridgeComplete As Boolean
    ''' <summary>
    ''' Last HEP feature stored; the sub-element form receives it as m_usFeature.
    ''' </summary>
    Private m_hepFeature As IFeature

    ''' <summary>
    ''' Sets the BaseTool display members. A failure is shown in a message box and not rethrown, so
    ''' the COM object is still created.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "Create HEP Bridge Type"
            m_category = "AHConnectivity"
            m_message = "Create HEP Bridge Type"
            m_toolTip = "Create HEP Bridge Type"
            m_name = "CreateHEPBridgeType"

            ' The resource name must match the embedded bitmap's qualified name; a wrong name
            ' makes the Bitmap constructor throw, and the exception is caught below.
            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.AHConnectivity.bridge.bmp"))
            m_cursor = System.Windows.Forms.Cursors.Cross
            m_helpID = 227

        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Fields are set only when the hook is the ArcMap application. With any other hook m_app stays
    ''' Nothing, and OnClick then fails inside its own Catch.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                m_helpFile = ApConfigLANVANEX.helpFileName
                m_helpTopic = "Create HEP"
                ' The plain topic name is turned into the framework's full help topic string.
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
            End If

        Catch ex As Exception
            MsgBox("ApTool creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
    ''' <summary>
    ''' Re-evaluated each time it is requested, so the text follows the HEP list combo as it is at
    ''' that moment. The match ignores case, and any text other than deck or opening, including
    ''' non-bridge types, gives the pier prompt.
    ''' </summary>
    Public Overrides ReadOnly Property Tooltip() As String
        Get
            If StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "BRIDGE DECK", CompareMethod.Text) = 0 Then

                Return "For BRIDGE DECK, right click to finish adding points for BRIDGE DECK SubElement"

            ElseIf StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "BRIDGE OPENING", CompareMethod.Text) = 0 Then

                Return "For BRIDGE OPENING, right click to finish adding points for BRIDGE OPENING SubElement"


            Else

                Return "Click on a point to create BRIDGE PIER"

            End If

        End Get
    End Property
    ''' <summary>
    ''' Status-bar text; it uses the same combo tests and wording as Tooltip.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get

            If StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "BRIDGE DECK", CompareMethod.Text) = 0 Then

                Return "For BRIDGE DECK, right click to finish adding points for BRIDGE DECK SubElement"

            ElseIf StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "BRIDGE OPENING", CompareMethod.Text) = 0 Then

                Return "For BRIDGE OPENING, right click to finish adding points for BRIDGE OPENING SubElement"


            Else

                Return "Click on a point to create BRIDGE PIER"

            End If
        End Get
    End Property

    ''' <summary>
    ''' When the selected HEP type does not start with BRIDGE, this command is swapped for the
    ''' general CreateHEP tool: a shortcut bar is created, the command is added to it and made the
    ''' current tool. StartsWith here is case-sensitive, unlike the StrComp Text tests elsewhere.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            If ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text.StartsWith("BRIDGE") = False Then

                Dim barmanager As ICommandBars = m_app.Document.CommandBars

                Dim tooldock(1) As ICommandItem
                Dim bar As ICommandBar = barmanager.Create("HEP", esriCmdBarType.esriCmdBarTypeShortCutMenu)
                Dim cmdUID As New UIDClass
                cmdUID.Value = "ESRI.PRIREFEN.AHConnectivity.CreateHEP"
                tooldock(0) = bar.Add(cmdUID)
                m_app.CurrentTool = tooldock(0)

                Exit Sub

            End If

            ' Per-activation state: the focus map, its active view and a fresh cursor helper.
            ' m_bridgeComplete is set True so the next point counts as the first of a bridge.
            m_doc = CType(m_app.Document, IMxDocument)

            m_map = m_doc.FocusMap
            m_mousecursor = New MouseCursor
            m_activeview = m_map
            m_bridgeComplete = True

            ' Dropping the cached layer set forces the next left click to run CreateHEPBridgeWp
            ' again.
            If m_apLayers IsNot Nothing Then

                For Each layer As ApLayer In m_apLayers.Values

                Next
                m_apLayers = Nothing

            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg(m_caption & " activation failure:" & vbCrLf & Me.GetType().ToString() & vbCrLf & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        End Try
    End Sub
    ''' <summary>
    ''' For every type except BRIDGE PIER, a right-click shows the finish/cancel menu and then runs
    ''' CreateSubElementWk. Returning True tells ArcMap that the tool handled the context menu; for
    ''' piers the result stays False and the default menu appears. Exceptions are ignored.
    ''' </summary>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean

        Try
            If StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "BRIDGE PIER", CompareMethod.Text) <> 0 Then

                Dim msgReturn As String
                Dim ret As Long

                ' The menu is shown before CreateSubElementWk runs. That method then acts on
                ' ApConfigLANVANEX.BOOL_BRIDGE_CANCEL or BOOL_BRIDGE_FINISH; if neither is set, it
                ' only looks up the config node and refreshes the view.
                ShowContextMenu()
                OnContextMenu = True

                ret = CreateSubElementWk(m_apLayers, m_caption, msgReturn)

                ' 20000 counts as a silent cancel and 0 as success; any other code shows
                ' msgReturn.
                If ret <> 20000 Then

                    If ret <> 0 Then
                        MsgBox(msgReturn, vbInformation, m_caption)
                    End If

                End If

            End If
        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Builds a shortcut bar with BridgeFinish at index 0 and BridgeCancel at index 1 and pops it
    ''' up. The UID object is reused because Add is called before its Value is changed. Errors are
    ''' ignored, so a failed menu only means CreateSubElementWk runs without a new choice.
    ''' </summary>
    Private Sub ShowContextMenu()


        Try
            Dim MC As ICommandBar = m_app.Document.CommandBars.Create("MyShortCut", esriCmdBarType.esriCmdBarTypeShortCutMenu)
            Dim cmdID As UID = New UIDClass()
            cmdID.Value = "ESRI.PRIREFEN.AHConnectivity.BridgeFinish"
            cmdID.SubType = 1
            MC.Add(cmdID, 0)

            cmdID.Value = "ESRI.PRIREFEN.AHConnectivity.BridgeCancel"
            cmdID.SubType = 2
            MC.Add(cmdID, 1)

            MC.Popup(0, 0)

        Catch
        End Try
    End Sub



    ''' <summary>
    ''' The tool is enabled in every state; the checks on type and layers happen at click time.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Decides whether ArcMap may switch away from this tool. Pier points are never left pending,
    ''' and an empty list has nothing to undo, so both cases use the base behaviour. Otherwise the
    ''' user is asked: Yes deletes the pending points, No returns False and keeps the tool active.
    ''' If an exception is swallowed, the function result stays False.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Try
            If StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "BRIDGE PIER", CompareMethod.Text) = 0 Then

                Return MyBase.Deactivate

            End If

            ' A field that was never assigned is Nothing, and in VB Nothing = "" is True, so a
            ' tool that never stored a point takes this branch.
            If m_deleteStringHEPPoint = "" Then

                Return MyBase.Deactivate

            End If

            If MsgBox("You did not finish adding HEPs. Edits since the last RightClick->Finish will be deleted." & vbCrLf + "Do you want to continue?", MsgBoxStyle.YesNo, ApConfigLANVANEX.FRM_HEPLIST.Text) = MsgBoxResult.Yes Then

                ' The field positions are re-read against the live feature class before it is
                ' edited.
                Dim hepLayer As ApLayer = m_apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
                Dim fc As IFeatureClass = CType(hepLayer.pLayer, IFeatureLayer).FeatureClass
                hepLayer.Fields.UpdateFieldsIndex(CType(fc, ITable))
                Dim qf As ESRI.ArcGIS.Geodatabase.IQueryFilter
                Dim gputils As IGPUtilities2 = New GPUtilities

                If m_deleteStringHEPPoint <> "" Then


                    gputils.SetupEditSession(fc)

                    ' Closes the list: "(12,15" becomes "(12,15)", which gives a clause such as
                    ' "<OID field> IN (12,15)".
                    m_deleteStringHEPPoint = m_deleteStringHEPPoint & ")"
                    qf = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    qf.WhereClause = fc.OIDFieldName & " IN " & m_deleteStringHEPPoint
                    CType(fc, ITable).DeleteSearchedRows(qf)
                    gputils.CleanupEditSession(False)

                    ' With the points deleted, no bridge is pending any more, so the next point
                    ' starts a new one.
                    m_deleteStringHEPPoint = ""
                    m_bridgeComplete = True
                    Return MyBase.Deactivate

                Else

                    Return True

                End If

            Else

                Return False

            End If


        Catch ex As Exception
        Finally

            If m_activeview IsNot Nothing Then
                m_activeview.Refresh()
            End If

        End Try

    End Function
    ''' <summary>
    ''' Handles the left button only. It validates the layer set, building it once through
    ''' CreateHEPBridgeWp if the check fails, then stores a point through CreateHEPBridgeWk. For
    ''' piers it then completes the sub-element straight away.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Try
            Dim success As Boolean = False
            Dim errMsgs As String
            Dim msgReturn As String

            If Button = 1 Then

                Try
                    ' Any exception from the check, for example while m_apLayers is still Nothing,
                    ' counts as a failed check.
                    success = ApConfig.allLayersOk(m_apLayers, errMsgs)

                Catch ex As Exception
                    success = False
                End Try

                If success = False Then
                    CreateHEPBridgeWp(1)
                    ' CreateHEPBridgeWp has already shown its own messages, or the user cancelled,
                    ' so this exits without another message.
                    If m_apLayers Is Nothing Then
                        success = False
                        Exit Sub
                    Else
                        Try
                            success = ApConfig.allLayersOk(m_apLayers, errMsgs)

                        Catch ex As Exception
                            success = False
                        End Try
                    End If
                End If

                If success = False Then
                    MsgBox(errMsgs)
                    Exit Sub
                End If

                ' Converts the click from screen pixels to map coordinates through the focus
                ' screen's display transformation.
                Dim displayTransform As IDisplayTransformation = CType(m_app, IMxApplication).Display.FocusScreen.DisplayTransformation
                m_point = displayTransform.ToMapPoint(X, Y)

                Dim ret As Long
                ret = CreateHEPBridgeWk(m_apLayers, m_caption, msgReturn)
                ' 20000 stops silently, 20003 shows msgReturn and stops, and 0 goes on to the pier
                ' step.
                If ret <> 20000 Then
                    If ret <> 0 Then
                        MsgBox(msgReturn, vbInformation, m_caption)
                    End If
                    If ret = 20003 Then
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If

                If StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "BRIDGE PIER", CompareMethod.Text) = 0 Then
                    ' When the dialog in CreateHEPBridgeWk ends with FRM_HEP_EDITATTRIBUTES set to
                    ' Nothing, that method returns 0 without storing a point, and this test then
                    ' skips the sub-element step. Setting BOOL_BRIDGE_FINISH makes
                    ' CreateSubElementWk take its finish branch for this single pier point.
                    If ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES IsNot Nothing Then
                        ApConfigLANVANEX.BOOL_BRIDGE_FINISH = True
                        ret = CreateSubElementWk(m_apLayers, m_caption, msgReturn)

                        If ret <> 20000 Then

                            If ret <> 0 Then
                                MsgBox(msgReturn, vbInformation, m_caption)
                            End If

                        End If

                    End If
                End If


            End If

        Catch ex As Exception

            ' The integer 20000 is compared as the text "20000", so an exception whose message is
            ' exactly that code is treated as a cancel and not shown.
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                'cancel message not encountered
                MsgBox(ex.Message, vbInformation, m_caption)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Declares the layers and fields the tool needs and has the framework resolve them against the
    ''' map, possibly through its layer dialog. The resolved set or Nothing ends up in m_apLayers.
    ''' Errors are shown here and not rethrown, so callers only see m_apLayers.
    ''' </summary>
    Private Function CreateHEPBridgeWp(ByVal silent As Integer) As Long

        Try

            'make sure ap is loaded
            If ApConfigWork.apProgMgr Is Nothing Then
                ' Exits with m_apLayers unchanged, so OnMouseDown's Nothing test still stops the
                ' click.
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Function
            End If

            ' Replaces any earlier set, so stale layer references are not reused.
            m_apLayers = New ApLayers

            Dim msg As String

            Dim newLayer As ApLayer

            ' The DEM supplies point elevations. It is created if it does not already exist,
            ' whereas the HEP layer below is reported as an error when it is missing.
            newLayer = m_apLayers.Create("RawDEM", True, ApLayer.ApLayerType.RASTER, ApLayer.ApLayerCreation.CREATE_IF_NOTALREADY_EXISTS)
            m_apLayers.Add(newLayer, newLayer.TagName)

            newLayer = m_apLayers.Create("HYDRAULIC_ELEMENT_POINT", True, ApLayer.ApLayerType.VECTOR, ApLayer.ApLayerCreation.PROMPT_ERROR_IF_NOTALREADY_EXISTS, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            With newLayer.Fields

                Dim field As ApField

                ' All six HEP fields must exist in the layer; CreateHEPBridgeWk and
                ' CreateSubElementWk look them up by these tag names.
                field = .Create("HYDROCODE", ApField.ApFieldMustExist.MUST_EXIST, esriFieldType.esriFieldTypeString)
                .Add(field, field.TagName)

                field = .Create("SUBELEMENT_TYPE", ApField.ApFieldMustExist.MUST_EXIST, esriFieldType.esriFieldTypeInteger)
                .Add(field, field.TagName)

                field = .Create("POINT_TYPE_DESC", ApField.ApFieldMustExist.MUST_EXIST, esriFieldType.esriFieldTypeString)
                .Add(field, field.TagName)

                field = .Create("SUBELEMENT_INDEX_CNT", ApField.ApFieldMustExist.MUST_EXIST, esriFieldType.esriFieldTypeInteger)
                .Add(field, field.TagName)
                field = .Create("ELEMENTZ", ApField.ApFieldMustExist.MUST_EXIST, esriFieldType.esriFieldTypeDouble)
                .Add(field, field.TagName)

                field = .Create("SUBELEMENTID", ApField.ApFieldMustExist.MUST_EXIST, esriFieldType.esriFieldTypeInteger)
                .Add(field, field.TagName)

            End With
            m_apLayers.Add(newLayer, newLayer.TagName)

            newLayer = m_apLayers.Create("HydroJunction", True, ApLayer.ApLayerType.VECTOR, ApLayer.ApLayerCreation.CREATE_IF_NOTALREADY_EXISTS, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            With newLayer.Fields

                Dim field As ApField

                ' The HydroJunction entry uses the ALWAYS mode for its two fields.
                field = .Create("HYDROID", ApField.ApFieldMustExist.ALWAYS, esriFieldType.esriFieldTypeInteger)
                .Add(field, field.TagName)

                field = .Create("HYDROCODE", ApField.ApFieldMustExist.ALWAYS, esriFieldType.esriFieldTypeString)
                .Add(field, field.TagName)

            End With
            m_apLayers.Add(newLayer, newLayer.TagName)

            'layers to be used
            Dim inLayers As dCollection = New dCollection

            ' Settings for the framework's layer-resolution call: the dialog title, help file and
            ' topic, verify flag, map name and config node name.
            inLayers.Add(m_caption, ApConfigWork.K_Title)
            inLayers.Add(ApConfig.AppPath() & ApConfigLANVANEX.helpFileName, ApConfigWork.K_HelpFileName)
            inLayers.Add(m_helpTopic, ApConfigWork.K_HelpTopic)
            inLayers.Add(0, ApConfigWork.K_Verify)
            inLayers.Add(m_map.Name, ApConfigWork.K_MapName)
            inLayers.Add(ApConfig.ConfigNodeName("ArcHydroTools.xml"), ApConfigWork.K_ConfigNodeName)

            ' The returned collection holds the resolved ApLayers under key "0" and, on failure,
            ' an ApError under key "1".
            inLayers = ApConfigWork.apProgMgr.GetApLayersByCollection(m_apLayers, inLayers)

            If inLayers Is Nothing Then 'serious problem with the program
                msg = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(msg)
            Else

                '---------is filling themes frame cancelled?
                m_apLayers = CType(inLayers.GetValue(CStr(0)), ApLayers)

                If (m_apLayers Is Nothing) Then  'no good.  think there is a problem

                    'get the error out
                    Dim layerError As ApError = CType(inLayers.GetValue(CStr(1)), ApError)

                    ' An error whose message is "20000" is a cancel: m_apLayers stays Nothing and
                    ' no message is shown. Any other error is thrown and shown by the Catch below.
                    If Not layerError Is Nothing Then

                        m_apLayers = Nothing  'no good
                        msg = "Problem with input themes.  Operation cancelled!"

                        'perhaps a total cancell without error message
                        If layerError.Message <> CStr(20000) Then
                            msg = layerError.ToString() & " " & msg

                            Throw New ApplicationException(msg)
                        End If

                    End If

                ElseIf m_apLayers.Count = 0 Then

                    ' A resolved but empty layer set is also treated as a failure.
                    msg = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(msg)

                End If

            End If


        Catch ex As Exception

            MsgBox(ex.Message, vbInformation, "CreateHEPBridgeWp")

        End Try

    End Function
    ''' <summary>
    ''' Stores one bridge HEP point at m_point. It checks the type, the subtype and the point-type
    ''' domain, and reads the HEPType config for the sub-element table and the required selection.
    ''' It samples the DEM, shows the attribute form, creates and snaps the feature, then writes the
    ''' form values with subtype and coded-value translation. It returns 0 on success or when the
    ''' form is abandoned, and 20003 with msgReturn otherwise. It reads m_apLayers rather than its
    ''' apLayers argument.
    ''' </summary>
    Public Function CreateHEPBridgeWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long

        Dim utils As IGPUtilities2
        Dim fCursor As IFeatureCursor = Nothing
        Dim nCursor As IFeatureCursor = Nothing
        Dim ds As IDataset
        Dim ws As IWorkspace
        Dim workWs As IWorkspace

        Dim qf As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim f As IFeature
        Dim layer As IFeatureLayer
        Dim thePointSelectionSet As ISelectionSet = Nothing
        Dim pointCount As Long
        Dim frm As frmEditAttributes
        Dim theHEPType As String
        Dim rowIndex As Long

        Try

            utils = New GPUtilities
            ' The snap environment is taken from the shared editor on each call and used before
            ' the feature is created.
            m_snapEnv = CType(ApConfigWork.Editor, ISnapEnvironment)

            ' Repeats OnClick's type guard for callers that reach this method directly.
            If ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text.StartsWith("BRIDGE") = False Then

                msgReturn = "Click CreateHEP Tool to create HEP of Non-BRIDGE type!"
                Return 20003

            End If

            Dim demLayer As IRasterLayer = CType(m_apLayers.GetApLayerByTagName("RawDEM").pLayer, IRasterLayer)
            Dim demGeoDataset As IGeoDataset = CType(demLayer.Raster, IGeoDataset)

            Dim hepPointApLayer As ApLayer = m_apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")

            Dim fcls As IFeatureClass = CType(hepPointApLayer.pLayer, IFeatureLayer).FeatureClass
            ' Field positions must be resolved against the live table before any ApField index is
            ' used.
            hepPointApLayer.Fields.UpdateFieldsIndex(CType(fcls, ITable))

            Dim hydroCodeField As ApField = hepPointApLayer.Fields.GetApFieldByTagName("HYDROCODE")
            Dim subElementIndexField As ApField = hepPointApLayer.Fields.GetApFieldByTagName("SUBELEMENT_INDEX_CNT")
            Dim subElementIDField As ApField = hepPointApLayer.Fields.GetApFieldByTagName("SUBELEMENTID")
            Dim pointTypeDescriptionField As ApField = hepPointApLayer.Fields.GetApFieldByTagName("POINT_TYPE_DESC")


            Dim hydroJunctionApLayer As ApLayer = m_apLayers.GetApLayerByTagName("HydroJunction")
            layer = CType(hydroJunctionApLayer.pLayer, IFeatureLayer)
            Dim fClass As IFeatureClass = layer.FeatureClass

            hydroJunctionApLayer.Fields.UpdateFieldsIndex(CType(fClass, ITable))

            'get the selected junctions
            thePointSelectionSet = CType(layer, IFeatureSelection).SelectionSet
            pointCount = thePointSelectionSet.Count

            thePointSelectionSet.Search(Nothing, False, fCursor)

            'Move to first feature.
            Dim apFeature As IFeature

            ' First selected junction, or Nothing when none is selected; the variable is reused
            ' later for the new HEP feature.
            f = fCursor.NextFeature

            ds = CType(fcls, IDataset)
            ws = ds.Workspace

            Dim pathPrefix As String = ""

            ' In a remote database workspace the HEP layer's qualifier, as returned in pathPrefix,
            ' gets a trailing dot so that sub-element tables are opened with the same
            ' qualification. For example, a prefix "owner" makes table X open as "owner.X".
            If ws.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                m_utilsGen.GetDatasetBaseName(hepPointApLayer.Name, ".", pathPrefix)
                If pathPrefix <> "" Then
                    pathPrefix = pathPrefix & "."
                End If
            End If


            Dim hepType As String = ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text

            'check the subtype of the feature class and the domain of its point type field

            Dim subtypeFeatureClass As ISubtypes = CType(fcls, ISubtypes)


            ' The selected HEP type is turned into a subtype code, so the class must define
            ' subtypes.
            If subtypeFeatureClass.HasSubtype = False Then

                msgReturn = "Subtype field not defined for layer " & hepPointApLayer.Name & "."
                Return 20003

            End If

            hepType = ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text
            ds = CType(fcls, IDataset)
            ws = ds.Workspace


            Dim subTypeCode As Long = GDBHelper.ReturnSubTypeCode(subtypeFeatureClass, hepType, theHEPType)

            ' This is the domain attached to POINT_TYPE_DESC for the selected subtype; when there
            ' is none, a matching workspace domain is looked for and attached.
            Dim subtypeDomain As IDomain = subtypeFeatureClass.Domain(CInt(subTypeCode), pointTypeDescriptionField.Name)

            If subtypeDomain Is Nothing Then

                ' make the domain available

                Dim workspaceDomains As IWorkspaceDomains = CType(ws, IWorkspaceDomains)
                ' The domain name comes from the type text: it is trimmed and upper-cased and its
                ' spaces are removed. For example "Bridge Deck" gives "dPOINTTYPE_BRIDGEDECK",
                ' while PIPE and BARREL share dPOINTTYPE_PIPEBARREL.
                Dim dmName As String = Trim(UCase(hepType))
                dmName = Replace(dmName, " ", "")
                Dim domainName As String

                If dmName = "PIPE" Or dmName = "BARREL" Then

                    domainName = "dPOINTTYPE_PIPEBARREL"

                Else

                    domainName = "dPOINTTYPE_" + dmName

                End If

                If workspaceDomains IsNot Nothing Then
                    subtypeDomain = workspaceDomains.DomainByName(domainName)
                End If

                ' When the data workspace lacks the domain, the schema workspace is searched, and
                ' if it has the domain, the schema domains are copied into the data workspace.
                If subtypeDomain Is Nothing Then 'copy from schema

                    'get schema workspace 
                    workWs = ApConfigWork.apProgMgr.GetSchemaWorkspace(ApConfig.ConfigNodeName(""))

                    If workWs IsNot Nothing Then

                        subtypeDomain = CType(workWs, IWorkspaceDomains).DomainByName(domainName)

                        If subtypeDomain IsNot Nothing Then

                            'copy the domains
                            m_utilsGen.CopyDomains(workWs, ws)

                        End If

                    End If


                End If

                ' Re-reads the domain from the data workspace, so the domain attached belongs to
                ' that workspace and not to the schema.
                subtypeDomain = workspaceDomains.DomainByName(domainName)


                If subtypeDomain IsNot Nothing Then

                    Try
                        ' A failed assignment is ignored, and the point is stored without the
                        ' subtype domain.
                        subtypeFeatureClass.Domain(CInt(subTypeCode), pointTypeDescriptionField.Name) = subtypeDomain
                    Catch ex As Exception
                    End Try


                End If

            End If


            ' Finds the HEPType element whose Name equals the combo text exactly; its
            ' SubElementTable and Selection attributes drive the steps below.
            Dim heppointnode As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "HEPDataEntry", "HEPTypes/HEPType[@Name='" & hepType & "']", "", "")

            If heppointnode Is Nothing Then

                msgReturn = "HEPDataEntry Node not defined for " & hepType & "!"
                Return 20003

            End If

            Dim apLayersNode As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "HEPDataEntry", "ApLayers[@TagName='ApLayers']", "", "")

            If apLayersNode Is Nothing Then

                msgReturn = "HEPDataEntry/ApLayers Node not defined!"
                Return 20003

            End If

            ' Definitions of the sub-element tables, looked up by TagName.
            Dim theApLayers As ApLayers = ApConfigWork.apProgMgr.GetApLayers(apLayersNode, "TagName")
            'need to get associated subelement themes
            Dim subElementApLayerName As String = heppointnode.Attributes.GetNamedItem("SubElementTable").Value

            ' "None" in any case means this HEP type has no sub-element table to check.
            If StrComp(subElementApLayerName, "None", CompareMethod.Text) <> 0 Then

                Dim subElementApLayer As ApLayer = theApLayers.GetApLayerByTagName(subElementApLayerName)
                If subElementApLayer IsNot Nothing Then

                    subElementApLayerName = pathPrefix & subElementApLayerName

                    ' When the qualified table is missing, domains are copied from the schema and
                    ' the table is created from its ApLayer definition; pTable stays Nothing if
                    ' creation did not produce it.
                    Dim tbl As ITable = m_utilsGen.OpenTable(ws, subElementApLayerName, "")

                    If tbl Is Nothing Then 'we need to create it

                        workWs = ApConfigWork.apProgMgr.GetSchemaWorkspace(ApConfig.ConfigNodeName(""))

                        m_utilsGen.CopyDomains(workWs, ws)
                        m_utilsGen.CreateFeatureLayerFromApLayer(subElementApLayer, ws, "OID", "SHAPE", Nothing, Nothing, Nothing, Nothing, "", 0, False)

                        If subElementApLayer.pTable Is Nothing Then

                            msgReturn = "Subelement table " & subElementApLayerName & " associated to subtype " & hepType & " does not exist in workspace " & ws.PathName & "."
                            Return 20003

                        End If

                    End If
                Else
                    msgReturn = "Subelement table ApLayer not properly defined for subelement table " & subElementApLayerName & "."
                    Return 20003
                End If

            End If

            'next do the feature selection
            Dim selection As String = heppointnode.Attributes.GetNamedItem("Selection").Value


            ' "None" means no selection is needed. Any other value requires something to be
            ' selected in the map, and HydroJunction additionally requires exactly one selected
            ' junction, which is handed to the form.
            If StrComp(selection, "None", CompareMethod.Text) <> 0 Then


                If m_map.SelectionCount = 0 Then

                    msgReturn = "Please select a feature from " & selection & " and try again!"
                    Return 20003

                Else

                    If StrComp(selection, "HydroJunction", CompareMethod.Text) = 0 Then

                        If pointCount = 0 Then

                            msgReturn = "Please select a HydroJunction feature and try again!"
                            Return 20003

                        ElseIf pointCount > 1 Then
                            msgReturn = "Please select only one feature from " & selection & " and try again!"
                            Return 20003
                        End If

                        apFeature = f

                    End If

                End If
            End If


            Dim hepApFields As ApFields = theApLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT").Fields
            ' A non-numeric cell value, such as one outside the DEM, leaves the elevation at 0.
            Dim elevationVal As String = RasterHelper.GetCellValue(m_point, demLayer, theHEPType)
            Dim elevation As Double = 0

            If IsNumeric(elevationVal) Then
                elevation = CType(elevationVal, Double)
            End If

            ' The form's inputs are class-level members of frmEditAttributes and only Text is set
            ' on the instance. The instance is published as FRM_HEP_EDITATTRIBUTES, and the code
            ' after ShowDialog reads that global.
            frm = New frmEditAttributes
            ' True for the first point of a bridge and False for the points after it.
            frmEditAttributes.m_upstream = m_bridgeComplete
            frmEditAttributes.m_apFields = hepApFields
            frm.Text = "Hydraulic Element Point - " & ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text
            frmEditAttributes.m_map = m_map
            frmEditAttributes.m_hepApLayer = hepPointApLayer
            frmEditAttributes.m_elevation = elevation
            frmEditAttributes.m_selectedFeature = apFeature
            frmEditAttributes.m_objectClass = fcls
            ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES = frm

            ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES.ShowDialog()

            ' A Nothing reference after the dialog makes this method delete every pending point of
            ' the bridge and return 0 without creating a feature.
            If ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES Is Nothing Then

                If m_deleteStringHEPPoint <> "" Then

                    utils.SetupEditSession(fcls)

                    m_deleteStringHEPPoint = m_deleteStringHEPPoint & ")"
                    qf = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    qf.WhereClause = fcls.OIDFieldName & " IN " & m_deleteStringHEPPoint
                    CType(fcls, ITable).DeleteSearchedRows(qf)

                    m_deleteStringHEPPoint = ""
                    utils.CleanupEditSession(False)

                End If
                m_bridgeComplete = True

                Exit Function

            End If

            m_mousecursor.SetCursor(2)

            If m_uidMgr Is Nothing Then
                ' The ID generator is created through its ProgID once and kept for
                ' CreateSubElementWk.
                m_uidMgr = CType(CreateObject("ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen", ""), ApUIDGen)
            End If

            ApConfigWork.apProgMgr.CreateUniqueIdTables(ds.Workspace, CStr(0), CStr(1), "LAYERKEY", "HYDROID", "LAYERNAME", "")

            ApConfig.startEditor(ws, fcls)

            ' SnapPoint moves m_point onto the nearest snap target of the editor's snap
            ' environment.
            m_snapEnv.SnapPoint(m_point)

            f = fcls.CreateFeature
            ' The point is projected in place into the feature's spatial reference before it
            ' becomes the shape.
            If f.Shape.SpatialReference IsNot Nothing Then
                m_point.Project(f.Shape.SpatialReference)
            End If
            f.Shape = m_point


            ' The first Store gives the feature its OID, which is added to the pending list before
            ' the attributes are written.
            f.Store()


            ' The first point opens the list and later points append to it. For example, OID 12
            ' then 15 gives "(12" and then "(12,15".
            If m_deleteStringHEPPoint = "" Then

                m_deleteStringHEPPoint = "(" & f.OID

            Else

                m_deleteStringHEPPoint = m_deleteStringHEPPoint & "," & f.OID

            End If
            'add all the atributes

            Dim subTypeFieldName As String = subtypeFeatureClass.SubtypeFieldName

            ' Grid rows are paired with fields by position: rowIndex goes up once per ApField,
            ' even for skipped fields, so row n of the form's grid must correspond to the n-th
            ' value of hepApFields. Column 1 holds the value.
            For Each afield As ApField In hepApFields.Values

                Dim idx As Long = fcls.FindField(afield.Name)

                If idx <> -1 Then

                    If fcls.Fields.Field(CInt(idx)).Editable Then

                        Dim tobeStored As Object = ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES.dgrdFeatures.Rows(CInt(rowIndex)).Cells(1).Value


                        If Not IsDBNull(tobeStored) Then

                            ' The literal text "Null" leaves the field at its default.
                            If tobeStored <> "Null" Then

                                ' The subtype field holds the subtype name in the grid. It is
                                ' converted to its code, and an unknown name (-1) falls back to
                                ' the class's default subtype.
                                If StrComp(afield.Name, subTypeFieldName, CompareMethod.Text) = 0 Then

                                    subTypeCode = GDBHelper.ReturnSubTypeCode(subtypeFeatureClass, tobeStored, theHEPType)


                                    If subTypeCode = -1 Then

                                        tobeStored = subtypeFeatureClass.DefaultSubtypeCode

                                    Else
                                        tobeStored = subTypeCode

                                    End If

                                Else

                                    'get the domain
                                    Dim codedDomain As ICodedValueDomain = CType(fcls.Fields.Field(CInt(idx)).Domain, ICodedValueDomain)

                                    If codedDomain Is Nothing Then

                                        codedDomain = CType(subtypeFeatureClass.Domain(CInt(subTypeCode), afield.Name), ICodedValueDomain)

                                    End If

                                    If codedDomain IsNot Nothing Then

                                        ' A coded-value domain turns the description shown in the
                                        ' grid into the stored code.
                                        tobeStored = GDBHelper.ReturnCodedValueDomainCode(codedDomain, tobeStored, theHEPType)

                                    End If

                                End If


                                f.Value(CInt(idx)) = tobeStored

                            End If

                        End If

                    End If

                End If

                rowIndex = rowIndex + 1

            Next

            f.Store()

            ' Saves the edit; the Catch below stops the editor without saving instead.
            ApConfig.stopEditor(ds.Workspace, True, "")

            m_hepFeature = f

            ' From here on, the next point belongs to the same bridge until a finish or cancel.
            m_bridgeComplete = False

        Catch ex As Exception

            ' Ends both edit sessions and returns the full exception text as msgReturn.
            If ds IsNot Nothing Then
                ApConfig.stopEditor(ds.Workspace, False, "")
            End If
            utils.CleanupEditSession(True)
            msgReturn = ex.ToString
            Return 20003

        Finally
            m_activeview.Refresh()

            If fCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If

            If nCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(nCursor)
                nCursor = Nothing
            End If

            If frm IsNot Nothing Then
                frm.Dispose()
                frm = Nothing
            End If

            If workWs IsNot Nothing Then

                Runtime.InteropServices.Marshal.ReleaseComObject(workWs)
                workWs = Nothing

            End If

            ' Hands the saved junction selection back to the map and refreshes, but only when
            ' exactly one junction was selected.
            If pointCount = 1 Then
                ApConfig.ReAssignSelectionSet(m_map, layer, thePointSelectionSet)
                m_activeview.Refresh()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Completes or cancels a bridge. With BOOL_BRIDGE_CANCEL set it deletes the pending points.
    ''' With BOOL_BRIDGE_FINISH set it creates a row in the configured sub-element table, gives it a
    ''' HYDROID, lets the user edit it, and writes that HYDROID into SUBELEMENTID of the HEP points
    ''' that share the row's HYDROCODE and SUBELEMENT_INDEX_CNT. It returns 0, or 20003 with
    ''' msgReturn on error.
    ''' </summary>
    Public Function CreateSubElementWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long

        Dim utils As IGPUtilities2
        Dim fCursor As IFeatureCursor = Nothing
        Dim codeDescription As String
        Dim rowIDs() As Double
        Try

            utils = New GPUtilities


            Dim theHEPType As String = ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text

            Dim theHEPNode As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "HEPDataEntry", "HEPTypes/HEPType[@Name='" & theHEPType & "']", "", "")

            If theHEPNode Is Nothing Then

                msgReturn = "HEPDataEntry Node not defined for " & theHEPType & "!"
                Return 20003

            End If

            Dim theApLayer As ApLayer = m_apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
            Dim theFCLs As IFeatureClass = CType(theApLayer.pLayer, IFeatureLayer).FeatureClass

            theApLayer.Fields.UpdateFieldsIndex(CType(theFCLs, ITable))

            ' Cancel is checked first, so it wins if both flags are set.
            If ApConfigLANVANEX.BOOL_BRIDGE_CANCEL AndAlso m_deleteStringHEPPoint <> "" Then

                utils.SetupEditSession(theFCLs)

                m_deleteStringHEPPoint = m_deleteStringHEPPoint & ")"
                Dim qf As ESRI.ArcGIS.Geodatabase.IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                qf.WhereClause = theFCLs.OIDFieldName & " IN " & m_deleteStringHEPPoint
                CType(theFCLs, ITable).DeleteSearchedRows(qf)
                utils.CleanupEditSession(False)

                m_deleteStringHEPPoint = ""
                m_bridgeComplete = True
            ElseIf ApConfigLANVANEX.BOOL_BRIDGE_FINISH Then
                Dim hydroCodeField As ApField = theApLayer.Fields.GetApFieldByTagName("HYDROCODE")
                Dim subElementIndexField As ApField = theApLayer.Fields.GetApFieldByTagName("SUBELEMENT_INDEX_CNT")
                Dim subElementIDField As ApField = theApLayer.Fields.GetApFieldByTagName("SUBELEMENTID")


                'find the subelement layer first
                Dim ds As IDataset = CType(theFCLs, IDataset)
                Dim ws As IWorkspace = ds.Workspace
                Dim pathPrefix As String = ""

                ' Same qualifier rule as in CreateHEPBridgeWk, so the sub-element table is opened
                ' with the HEP layer's qualification.
                If ws.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                    m_utilsGen.GetDatasetBaseName(theApLayer.Name, ".", pathPrefix)
                    If pathPrefix <> "" Then
                        pathPrefix = pathPrefix & "."
                    End If
                End If

                Dim apLayersNode As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "HEPDataEntry", "ApLayers[@TagName='ApLayers']", "", "")


                If apLayersNode IsNot Nothing Then

                    ' When the config node exists, the caller's apLayers is replaced by the
                    ' config's layer definitions; otherwise the caller's set is searched.
                    apLayers = ApConfigWork.apProgMgr.GetApLayers(apLayersNode, "TagName")

                End If

                Dim subElementApLayerName As String = theHEPNode.Attributes.GetNamedItem("SubElementTable").Value

                If StrComp(subElementApLayerName, "None", CompareMethod.Text) <> 0 Then

                    Dim subElementApLayer As ApLayer = apLayers.GetApLayerByTagName(subElementApLayerName)

                    If subElementApLayer IsNot Nothing Then

                        subElementApLayerName = pathPrefix & subElementApLayerName

                        Dim tbl As ITable = m_utilsGen.OpenTable(ws, subElementApLayerName, "")

                        ' If the table cannot be opened, nothing is created, but the flags and
                        ' pending list are still reset below.
                        If tbl IsNot Nothing Then

                            utils.SetupEditSession(tbl)

                            Dim subElementRow As IRow = tbl.CreateRow

                            'assign HYDROID
                            If m_uidMgr IsNot Nothing Then

                                ' Requests one unique ID for the dataset name and writes it to
                                ' HYDROID, so the row already has its ID when the form opens.
                                m_uidMgr.GetUniqueIDs(ds.Name, CType(theFCLs, ITable), 1, rowIDs, "HYDROID", "", "")
                                Dim idx As Long = tbl.FindField("HYDROID")

                                If idx <> -1 Then

                                    subElementRow.Value(CInt(idx)) = rowIDs(0)
                                    subElementRow.Store()

                                End If

                            End If

                            utils.CleanupEditSession(False)

                            Dim subElementFields As ApFields = subElementApLayer.Fields
                            m_subElemEditAttributesForm = New frmEditAttributes


                            ' The form inputs are class-level members; m_usFeature is the last HEP
                            ' point stored and m_hydroID is the row's new ID.
                            frmEditAttributes.m_apFields = subElementFields
                            frmEditAttributes.m_map = m_map
                            frmEditAttributes.m_hepApLayer = theApLayer
                            m_subElemEditAttributesForm.Text = "SubElement Table - " & ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text
                            frmEditAttributes.m_objectClass = CType(tbl, IObjectClass)
                            frmEditAttributes.m_usFeature = m_hepFeature
                            Dim hydroIDfld As ApField = subElementFields.GetApFieldByTagName("HYDROID")
                            Dim hydroIDIdx As Long = tbl.FindField(hydroIDfld.Name)
                            ' This stays Nothing if the table has no HYDROID field, and it is also
                            ' the value later written to SUBELEMENTID.
                            Dim hydroIDVal As Object

                            If hydroIDIdx <> -1 Then
                                hydroIDVal = subElementRow.Value(CInt(hydroIDIdx))

                                If Not IsDBNull(hydroIDVal) Then
                                    frmEditAttributes.m_hydroID = CType(hydroIDVal, Long)
                                End If

                            End If

                            ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES = m_subElemEditAttributesForm
                            ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES.ShowDialog()

                            ' A Nothing reference after the dialog removes the new row and all
                            ' pending points, resets the state and returns 0.
                            If ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES Is Nothing Then

                                If subElementRow IsNot Nothing Then
                                    utils.SetupEditSession(tbl)
                                    subElementRow.Delete()
                                    utils.CleanupEditSession(False)
                                End If
                                'delete the point
                                If m_deleteStringHEPPoint <> "" Then

                                    m_deleteStringHEPPoint = m_deleteStringHEPPoint & ")"
                                    Dim qf As ESRI.ArcGIS.Geodatabase.IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                                    qf.WhereClause = theFCLs.OIDFieldName & " IN " & m_deleteStringHEPPoint
                                    Dim theTbl As ITable = CType(theFCLs, ITable)
                                    utils.SetupEditSession(theFCLs)
                                    theTbl.DeleteSearchedRows(qf)
                                    utils.CleanupEditSession(False)

                                End If

                                m_deleteStringHEPPoint = ""
                                m_bridgeComplete = True
                                ApConfigLANVANEX.BOOL_BRIDGE_FINISH = False


                                Exit Function

                            End If


                            utils.SetupEditSession(tbl)

                            Dim j As Long = 0


                            ' As for the HEP point, grid row j pairs with the j-th sub-element
                            ' ApField, and j advances for skipped fields too.
                            For Each aField As ApField In subElementFields.Values

                                Dim idx As Long = tbl.FindField(aField.Name)

                                If idx <> -1 Then
                                    If tbl.Fields.Field(CInt(idx)).Editable Then

                                        Dim tobeStored As Object = ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES.dgrdFeatures.Rows(CInt(j)).Cells(1).Value

                                        If Not IsDBNull(tobeStored) Then

                                            ' The field's own coded domain is used first, then a
                                            ' workspace domain named by the ApField. Either one
                                            ' turns the shown description into the stored code.
                                            Dim subtypeDomain As ICodedValueDomain = CType(tbl.Fields.Field(CInt(idx)).Domain, ICodedValueDomain)

                                            If subtypeDomain IsNot Nothing Then

                                                tobeStored = GDBHelper.ReturnCodedValueDomainCode(subtypeDomain, tobeStored, codeDescription)

                                            ElseIf aField.DomainName <> "" Then

                                                subtypeDomain = CType(CType(ws, IWorkspaceDomains).DomainByName(aField.DomainName), ICodedValueDomain)

                                                If subtypeDomain IsNot Nothing Then

                                                    tobeStored = GDBHelper.ReturnCodedValueDomainCode(subtypeDomain, tobeStored, codeDescription)

                                                End If

                                            End If

                                            ' The literal text "Null" leaves the field unset.
                                            If tobeStored <> "Null" Then
                                                subElementRow.Value(CInt(idx)) = tobeStored
                                            End If

                                        End If

                                    End If
                                End If
                                j = j + 1
                            Next
                            subElementRow.Store()
                            utils.CleanupEditSession(False)

                            ' The pending points now belong to this sub-element, so they must no
                            ' longer be deleted on cancel or deactivate.
                            m_deleteStringHEPPoint = ""

                            'assign hydroID and index to point
                            Dim fldIdx As Long = tbl.FindField(hydroCodeField.Name)
                            Dim hydroCode As Object = subElementRow.Value(CInt(fldIdx))


                            fldIdx = tbl.FindField(subElementIndexField.Name)
                            Dim subElemIndex As Object = subElementRow.Value(CInt(fldIdx))


                            utils.SetupEditSession(theFCLs)
                            If (Not IsDBNull(hydroCode)) AndAlso (Not IsDBNull(subElemIndex)) Then
                                Dim qf As ESRI.ArcGIS.Geodatabase.IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                                ' The quotes in the code are doubled. For example, code AB'1 with
                                ' index 3 gives "<HYDROCODE field> = 'AB''1' AND <index field> =
                                ' 3".
                                qf.WhereClause = hydroCodeField.Name & " = '" & Replace(hydroCode & "", "'", "''") & "' AND " & subElementIndexField.Name & " = " & subElemIndex

                                fCursor = theFCLs.Search(qf, False)
                                Dim f As IFeature = fCursor.NextFeature
                                Do Until f Is Nothing
                                    ' The index is valid because UpdateFieldsIndex ran on this
                                    ' class at the start of the method.
                                    f.Value(subElementIDField.Index) = hydroIDVal
                                    f.Store()
                                    f = fCursor.NextFeature
                                Loop

                                If fCursor IsNot Nothing Then
                                    Runtime.InteropServices.Marshal.ReleaseComObject(fCursor)
                                    fCursor = Nothing
                                End If
                            End If

                            utils.CleanupEditSession(False)
                        End If
                    End If
                End If
                ' Reached after a finish whether or not a row was created, so the next point
                ' starts a new bridge and BOOL_BRIDGE_FINISH is cleared.
                If m_subElemEditAttributesForm IsNot Nothing Then
                    m_subElemEditAttributesForm.Dispose()
                End If
                m_subElemEditAttributesForm = Nothing
                m_bridgeComplete = True
                m_deleteStringHEPPoint = ""
                ApConfigLANVANEX.BOOL_BRIDGE_FINISH = False
            End If

        Catch ex As Exception

            ' Ends the edit session and returns the exception text with code 20003.
            utils.CleanupEditSession(True)
            msgReturn = ex.ToString
            Return 20003

        Finally

            If fCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
            ' Disposes the form on the error paths; on the normal path it was already released
            ' above.
            If m_subElemEditAttributesForm IsNot Nothing Then
                m_subElemEditAttributesForm.Dispose()
                m_subElemEditAttributesForm = Nothing
            End If
            If m_activeview IsNot Nothing Then
                m_activeview.Refresh()
            End If
        End Try

    End Function
End Class
