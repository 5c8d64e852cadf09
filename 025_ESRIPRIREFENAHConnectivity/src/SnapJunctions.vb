' Adds an ArcMap command that moves junction points onto the nearest drainage boundary line when
' they lie within a distance the user enters. OnCreate keeps the application and loads the shared
' XML configuration, and OnClick captures the focus map, its view and a mouse cursor.
' SnapJunctionsWp then resolves the two required layers through the framework program manager and
' calls SnapJunctionsWk. The worker reads the snap distance from frmSnap through the shared
' ApConfigLANVANEX.FRM_SNAP reference and filters junctions by their attributes. It finds each
' one's nearest boundary through a spatial feature index and stores the new geometry inside a
' geoprocessing edit session. SnapJunctionsWk uses fields set in OnCreate and OnClick, so both
' must have run first.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Editor

<ComClass(SnapJunctions.ClassId, SnapJunctions.InterfaceId, SnapJunctions.EventsId)> _
Public Class SnapJunctions
    Inherits BaseCommand

#Region "Class Constants"
    ''' <summary>
    ''' These GUIDs fix the COM identity given through the ComClass attribute; changing them gives
    ''' the command a new identity, so existing registrations no longer match it.
    ''' </summary>
    Public Const ClassId As String = "84E2FE43-4338-4E45-867B-48B3C7FFEAE4"
    Public Const InterfaceId As String = "1F4344C1-002B-4DE1-A5A1-10E1577F05DF"
    Public Const EventsId As String = "FAD370AF-311D-4148-B9AC-3AAA980B57A6"
#End Region

    ''' <summary>
    ''' Set only in OnCreate, and only when the hook is an ArcMap application; OnClick and
    ''' SnapJunctionsWk both read it, so they depend on that having happened.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    ''' <summary>
    ''' Created on each click; SnapJunctionsWk uses it to change the cursor, so calling the public
    ''' worker before any click finds it unset.
    ''' </summary>
    Private m_mouseCursor As IMouseCursor
    Private m_utilsGen As ApUtilsGen = New ApUtilsGen()
    Private m_helpTopic As String

#Region "Constructor"
    Public Sub New()
        Try
            m_caption = "Snap HydroJunctions"
            m_category = "AHConnectivity"
            m_message = "Snap HydroJunctions"
            m_toolTip = "Snap HydroJunctions"
            m_name = "SnapHydroJunctions"

            ' The help topic starts as the caption and is expanded by ConstructHelpTopic once
            ' OnCreate runs.
            m_helpTopic = m_caption
            m_helpID = 195
        Catch ex As Exception
            MsgBox("SnapJunctions construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                ' The configuration is loaded only if ArcHydroTools.xml is not already loaded, so
                ' creating the command again does not reload it.
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.init(m_app, "ArcHydroTools.xml", True, "ApR", "")
                m_helpFile = ApConfigLANVANEX.helpFileName
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("SnapJunctions creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            'Get some important variables...
            m_doc = m_app.Document
            ' The document and focus map are read again on every click, so the command acts on
            ' whichever map is active at that moment.
            m_map = m_doc.FocusMap
            m_activeView = CType(m_map, IActiveView)
            m_mouseCursor = New MouseCursorClass
            '
            'Call the SnapJunctionsWp function
            '
            SnapJunctionsWp(0)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("SnapJunctions activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            'If the conditions on a tool can change dynamically (based on user actions, 
            'mode changes, etc.), you can use the Enabled property to set whether your tool 
            'is disabled and grayed out. This is checked periodically (about every 0.5 seconds), 
            'so you don’t want to do any major computations here, since making this function 
            'execute continuously might degrade system performance. Simple checks, such as whether 
            'the Editor has an edit task active, are reasonable. You can access the app object to 
            'find out what is going on in other components of ArcGIS, and also get information about, 
            'for example, what feature layers are available to be edited, whether the Editor is in an 
            'edit session, what is the extent of the map currently, etc. 
            Return True
        End Get
    End Property

#Region "SnapJunctionsWp"
    ''' <summary>
    ''' Declares the needed layers, which are a drainage boundary polyline layer and a junction
    ''' point layer with three fields, and has the framework program manager resolve them before
    ''' running SnapJunctionsWk. A silent value of 0, which OnClick passes, shows the worker's
    ''' returned text in a message box; any other value suppresses it.
    ''' </summary>
    Private Sub SnapJunctionsWp(ByVal silent As Integer)
        Dim result As String = ""
        Dim msg As String
        Try
            'some checks...
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Return
            End If
            'get themes, specific to the modules, called before the into message...
            Dim apLayersNeed As New ApLayers() 'set of needed layers
            Dim needLayer As ApLayer = apLayersNeed.Create("DrainageBoundary", True, ApLayer.ApLayerType.ApLayerTypeAny, _
                                  ApLayer.ApLayerCreation.ApLayerCreationAny, Nothing, esriGeometryType.esriGeometryPolyline, _
                                  esriFeatureType.esriFTSimple, False)
            apLayersNeed.Add(needLayer, needLayer.TagName)
            '
            ' Setting the junction layer
            '
            needLayer = apLayersNeed.Create("HydroJunction", True, ApLayer.ApLayerType.ApLayerTypeAny, _
                          ApLayer.ApLayerCreation.ApLayerCreationAny, Nothing, esriGeometryType.esriGeometryPoint, _
                          esriFeatureType.esriFTSimple, False)
            Dim layerFields As ApFields = needLayer.Fields
            ' HYDRAULIC_TYPE_DESC is declared as required, while INCLUDECONNECT_DESC and
            ' JUNCTION_PLACEMENT_DESC are declared optional; all three are later looked up by tag
            ' name in the worker.
            Dim layerField As ApField = layerFields.Create("HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.ApFieldMustExistTrue, _
                                esriFieldType.esriFieldTypeString)
            layerFields.Add(layerField, layerField.TagName)
            layerField = layerFields.Create("INCLUDECONNECT_DESC", ApField.ApFieldMustExist.ApFieldMustExistFalse, esriFieldType.esriFieldTypeInteger)
            layerFields.Add(layerField, layerField.TagName)
            layerField = layerFields.Create("JUNCTION_PLACEMENT_DESC", ApField.ApFieldMustExist.ApFieldMustExistFalse, esriFieldType.esriFieldTypeString)
            layerFields.Add(layerField, layerField.TagName)
            apLayersNeed.Add(needLayer, needLayer.TagName)

            'Create parameter (dCollection) collection
            Dim parameters As New dCollection
            ' The keyed parameters give the framework the dialog title, help file and topic, a
            ' verify flag of 1, the focus map name and the configuration node name.
            parameters.Add(CObj(m_caption), ApConfigWork.K_Title)
            parameters.Add(CObj(ApConfig.AppPath() & ApConfigLANVANEX.helpFileName), ApConfigWork.K_HelpFileName)
            parameters.Add(CObj(m_helpTopic), ApConfigWork.K_HelpTopic)
            parameters.Add(1, ApConfigWork.K_Verify)
            parameters.Add(CObj(m_map.Name), ApConfigWork.K_MapName)
            parameters.Add(CObj(ApConfig.ConfigNodeName("")), ApConfigWork.K_ConfigNodeName)
            Dim dcResults As dCollection = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayersNeed, parameters)
            ' Index 0 of the result holds the resolved layers and index 1 an ApError; a Nothing
            ' layer set means no layers came back.
            apLayersNeed = CType(dcResults.GetValue(0), ApLayers)
            If apLayersNeed Is Nothing Then
                Dim apErr As ApError = CType(dcResults.GetValue(1), ApError)
                If Not apErr Is Nothing Then
                    msg = "Problem with input themes.  Operation cancelled!"
                    ' An error whose Message is the text 20000 ends the command without any
                    ' message, as does a Nothing error.
                    If apErr.Message <> CStr(20000) Then
                        msg = apErr.ToString & " " & msg
                        ApConfigG.ShowMessage(msg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
                        Return
                    End If
                End If
            Else
                ' An empty but non-Nothing layer set is also treated as a failure.
                If apLayersNeed.Count = 0 Then
                    msg = "Problem with input layers,Operation cancelled!"
                    ApConfigG.ShowMessage(msg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
                    Return
                End If
                '
                ' Now call the work function
                '
                result = SnapJunctionsWk(apLayersNeed, m_caption)
                If silent = 0 Then
                    If result <> "" Then
                        MsgBox(result, MsgBoxStyle.Information, m_caption)
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "SnapJunctions")
        End Try
    End Sub
#End Region
#Region "Public function SnapJunctionsWk"
    ''' <summary>
    ''' Asks for the snap distance and builds an attribute filter over the junction layer's
    ''' selection. For every matching junction it finds the nearest boundary feature through a
    ''' feature index, and it moves the junction onto that line when the gap is within the distance.
    ''' It returns a count message, an empty string when the user cancels, or the exception text on
    ''' failure.
    ''' </summary>
    Public Function SnapJunctionsWk(neededLayers As ApLayers, ByVal title As String) As String
        Dim fCursor As IFeatureCursor = Nothing
        Dim featureCount As Long
        Dim bHasSelectedFeatures As Boolean
        Dim selectionSet As ISelectionSet = Nothing
        Dim joinID As Long
        Dim targetFC As IFeatureClass
        Dim jFld As ApField
        Dim hydroTypeFld As ApField
        Dim includeCnctFld As ApField
        Dim jFeature As IFeature
        Dim i As Integer
        Dim distance As Double
        Dim hydType() As String
        Dim qf As IQueryFilter
        Dim idxQuery As IIndexQuery2
        Dim featureIndex As IFeatureIndex2
        Dim layer As ApLayer
        Dim targetLayer As IFeatureLayer
        Dim aTracker As ITrackCancel
        Dim objGeoDS As IGeoDataset
        Dim gpUtil As IGPUtilities2
        Dim outPoint As IPoint
        Dim hitDist As Double
        Dim hydJunction As IFeatureLayer
        Dim hydJuncClass As IFeatureClass
        Dim distTuple As Double
        Dim countx As Long
        Dim joinJuncID As Long
        Dim strHydType As String = ""
        Dim userEditing As Boolean = True

        Try
            ' The edit state is captured before anything else so the Finally block can tell
            ' whether an edit session it finds was already active before this run.
            userEditing = ApConfigWork.Editor.EditState = esriEditState.esriStateEditing
            ApConfigLANVANEX.FRM_SNAP = New frmSnap()
            ApConfigLANVANEX.FRM_SNAP.ShowDialog()
            ' Cancel sets FRM_SNAP to Nothing before hiding the dialog, whereas OK only hides it
            ' after the text passes IsNumeric, so Nothing here means the user cancelled.
            If ApConfigLANVANEX.FRM_SNAP Is Nothing Then
                Return ""
            End If
            distance = CDbl(ApConfigLANVANEX.FRM_SNAP.txtSnap.Text)

            ' SnapType is a comma-separated list read from the SnapHydroJunctions entry of the
            ' configuration node; an empty value stops the run with a message.
            Dim lakeType As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "SnapHydroJunctions", "SnapType", "", "")
            If lakeType = "" Then
                Return "Please check the junction Types for snapping in the XML configuration file."
            End If
            ' Each listed type becomes a quoted SQL literal with embedded single quotes doubled,
            ' so the value X,O'Y gives ('X','O''Y'). Split does not trim, so a space after a comma
            ' stays part of the next value.
            hydType = lakeType.Split(","c)
            For i = 0 To hydType.GetUpperBound(0)
                If i = 0 Then
                    strHydType = "('" & hydType(i).Replace("'", "''") & "'"
                Else
                    strHydType = strHydType & ",'" & hydType(i).Replace("'", "''") & "'"
                End If

            Next
            If strHydType <> "" Then
                strHydType = strHydType & ")"
            End If

            layer = neededLayers.GetApLayerByTagName("DrainageBoundary")
            targetFC = DirectCast(layer.pLayer, IFeatureLayer).FeatureClass
            ' UpdateFieldsIndex resolves field positions against the actual feature class, and the
            ' later Value(field.Index) reads and writes rely on those positions.
            layer.Fields.UpdateFieldsIndex(targetFC)
            layer = neededLayers.GetApLayerByTagName("HydroJunction")
            hydJunction = DirectCast(layer.pLayer, IFeatureLayer)
            hydJuncClass = hydJunction.FeatureClass
            layer.Fields.UpdateFieldsIndex(hydJuncClass)

            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Snapping Hydro Junctions"

            'set up the gp util
            gpUtil = New GPUtilities
            ' The geoprocessing edit session must be open on the junction class before any Store
            ' call in the loop; it is restarted after every 5000 snaps and closed after the loop.
            gpUtil.SetupEditSession(hydJuncClass)

            'get the selection set
            targetLayer = hydJunction
            ' A non-empty return string signals failure; otherwise the call fills the cursor,
            ' feature count, selection set and selection flag that the rest of the method uses.
            If ApConfig.GetSelectionFeatureLayer(targetLayer, fCursor, featureCount, selectionSet, bHasSelectedFeatures) <> "" Then
                Return "Could not get the selection set for " & layer.Name & ",Operation cancelled!"
            End If
            If bHasSelectedFeatures Then
                If MsgBox("There are no selected features in the layer " & layer.Name & "." & vbCrLf & _
                    "Do you want to process all the features?", MsgBoxStyle.OkCancel, m_caption) = MsgBoxResult.Cancel Then
                    Return ""
                End If
            End If
            hydroTypeFld = layer.Fields.GetApFieldByTagName("HYDRAULIC_TYPE_DESC")
            includeCnctFld = layer.Fields.GetApFieldByTagName("INCLUDECONNECT_DESC")
            jFld = layer.Fields.GetApFieldByTagName("JUNCTION_PLACEMENT_DESC")

            'set a cursor and deal only with the selection set
            qf = New QueryFilter
            ' Only junctions with an include flag of 1 or null, a placement of MAN or null, and a
            ' hydraulic type in the configured list are visited. For example, a junction with flag
            ' 0 or with any placement other than MAN is never moved.
            qf.WhereClause = "(" & includeCnctFld.Name & " = 1 or " & includeCnctFld.Name & " Is Null)"
            qf.WhereClause = qf.WhereClause & " AND (" & jFld.Name & " = 'MAN' or " & jFld.Name & " Is Null)"
            If strHydType <> "" Then
                qf.WhereClause = qf.WhereClause & " AND " & hydroTypeFld.Name & " IN " & strHydType
            End If
            ' Searching the selection set rather than the feature class limits the returned rows
            ' to members of that set.
            selectionSet.Search(qf, False, fCursor)

            jFeature = fCursor.NextFeature
            'Spatial Query on the feature index...
            objGeoDS = CType(targetFC, IGeoDataset)
            ' The index covers the full extent of the boundary class in its own spatial reference,
            ' so nearest-feature queries consider every boundary feature, not only selected ones.
            featureIndex = New FeatureIndexClass
            idxQuery = CType(featureIndex, IIndexQuery2)
            aTracker = New CancelTracker
            featureIndex.FeatureClass = targetFC
            featureIndex.OutputSpatialReference(targetFC.ShapeFieldName) = objGeoDS.SpatialReference
            featureIndex.Index(aTracker, objGeoDS.Extent)

            While Not jFeature Is Nothing
                ' A null include flag is written as 1 and stored even when the junction is not
                ' moved afterwards, so a later run sees 1 instead of null.
                If IsDBNull(jFeature.Value(includeCnctFld.Index)) Then
                    jFeature.Value(includeCnctFld.Index) = 1
                    jFeature.Store()
                End If
                m_app.StatusBar.Message(0) = "Snapping HydroJunction with OBJECTID = " & jFeature.OID
                Dim nearFeatureIndex As Integer
                ' The position returned here is used below as the boundary feature's object ID,
                ' and -1 means nothing was found; hitDist is provisional because
                ' QueryPointAndDistance overwrites it.
                idxQuery.NearestFeature(jFeature.Shape, nearFeatureIndex, hitDist)
                joinID = nearFeatureIndex
                If joinID > -1 Then
                    'Find the nearest location on the boundary feature from the junction feature
                    Dim targetShapeCopy As ICurve = DirectCast(targetFC.GetFeature(joinID).ShapeCopy, ICurve)
                    outPoint = New ESRI.ArcGIS.Geometry.Point()
                    ' Without segment extension, outPoint receives the closest point on the
                    ' boundary curve itself, distTuple the distance along the curve and hitDist
                    ' the gap to the junction. With a snap distance of 10, a junction 4 units away
                    ' is moved and one 12 units away is left as it is.
                    targetShapeCopy.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, jFeature.ShapeCopy, _
                        False, outPoint, distTuple, hitDist, False)
                    If hitDist <= distance Then
                        'We snap the point to the nearest drainage boundary
                        Dim newJunction As IPoint = New ESRI.ArcGIS.Geometry.Point()
                        ' A fresh point with only X and Y copied from outPoint replaces the shape,
                        ' so nothing beyond those two coordinates is carried over.
                        newJunction.PutCoords(outPoint.X, outPoint.Y)
                        ' We update the geometry as needed
                        jFeature.Shape = newJunction
                        jFeature.Store()
                        'Increment the counter
                        joinJuncID = joinJuncID + 1
                        countx = countx + 1
                        'Save the feature changes every 5000 features
                        If countx = 5000 Then
                            gpUtil.CleanupEditSession(False)
                            gpUtil.SetupEditSession(hydJuncClass)
                            countx = 0
                        End If
                    End If
                End If
                jFeature = fCursor.NextFeature
            End While

            ' The cursor is released before the edit session closes and set to Nothing so that the
            ' Finally block does not release it a second time.
            If Not fCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
            'Cleanup the changes
            gpUtil.CleanupEditSession(False)

            'If the original selection set was empty, remove the selection
            ' to leave things in the state it was found
            If bHasSelectedFeatures = False Then
                ApConfig.ReAssignSelectionSet(m_map, targetLayer, selectionSet)
            End If
            ' Redraws the map so that moved junctions appear at their new positions.
            m_activeView.Refresh()

            ' The count covers only junctions that were actually moved, so visiting 7 junctions
            ' and snapping 3 reports 3 HydroJunction(s) processed.
            Return CStr(joinJuncID) & " HydroJunction(s) processed."
        Catch ex As Exception
            '
            ' Finished with code protected by try...finally, just return any errors 
            '
            Return ex.ToString
        Finally
            If Not fCursor Is Nothing Then
                ' This runs after success, early returns and errors; the cursor is released here
                ' only if the normal path has not already done so.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
            ' Reached after errors too. If editing is still active and was not before the run, the
            ' operation is stopped and editing ends without saving.
            If Not userEditing AndAlso ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            'release memory...
            System.GC.Collect()
            ' Forcing a collection and waiting for finalizers lets COM wrappers created during the
            ' run, such as the feature index and geometries, be freed before the method returns.
            System.GC.WaitForPendingFinalizers()
        End Try
    End Function
#End Region
End Class
