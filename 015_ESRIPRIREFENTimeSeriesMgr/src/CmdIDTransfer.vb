' Implements an ArcMap command that fills the key and share fields of an intersect polygon class
' from two other polygon classes. On click it asks the ApFramework extension to resolve three
' layers tagged TSFROM, TSTO and TSINT. It then lets the user pick the key field of each source
' class and walks every intersect feature. For each one, the label point selects the containing
' TSFROM and TSTO polygons, whose keys and area ratios are written back through an update cursor.
' OnCreate enables the command only inside ArcMap and loads the configuration file, OnClick stores
' the status bar that ShowMsg writes to, and DoIdTransfer does the work inside an edit session on
' remote database workspaces.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display

Namespace ESRI.PRIREFEN.TimeSeriesMgr
''' <summary>
''' The three GUID constants below give the command its COM identity. Changing them makes ArcMap
''' treat it as a different command, so existing toolbar placements no longer find it.
''' </summary>
<ComClass(CmdIDTransfer.ClassId, CmdIDTransfer.InterfaceId, CmdIDTransfer.EventsId), ProgId("ESRI.PRIREFEN.TimeSeriesMgr.CmdIDTransfer")> _
Public Class CmdIDTransfer
    Inherits BaseCommand
    ''' <summary>
    ''' Set in OnCreate only when the hook is an ArcMap application; DoIdTransfer reads its
    ''' FocusMap.
    ''' </summary>
    Private m_pMxdoc As IMxDocument

    ''' <summary>
    ''' Assigned in OnClick before DoIdTransfer runs, so ShowMsg does nothing if called earlier.
    ''' </summary>
    Private pStatusBar As IStatusBar
    Private Const K_FUNCTIONNAME As String = "TSIdTransfer"

    ''' <summary>
    ''' Filled from the key field dialog on each run and used to look up field indexes in the TSFROM
    ''' and TSTO classes.
    ''' </summary>
    Private sFromKeyField As String
    Private sToKeyField As String
    Private bFieldsSet As Boolean

#Region "COM Registration Function(s)"

    Public Const ClassId As String = "e45dfa7e-44bc-4155-9c0b-d58fa793cfb6"

    Public Const InterfaceId As String = "52485b75-a13c-4fb3-84e7-39851e6a6869"
    Public Const EventsId As String = "fd1d0b3d-4e62-41ad-b252-c557bf5b4948"
    Private m_application As IApplication

    '''Register the class with ArcGIS.
    '''To be registered as an MxCommand, the class must be added to the MxCommands category.
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub
    '''Unregister class with ArcGIS.
    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces around {0} are literal braces, so the key ends in the GUID wrapped in
        ' braces, the form used under CLSID.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Public Sub New()
        Try
            ' These BaseCommand fields supply the category, caption, status message and tooltip
            ' that ArcMap shows for the command; m_caption is also reused as the tool name and
            ' help fallback in DoIdTransfer.
            m_category = "TimeSeries Management Tools" 'localizable text 
            m_caption = "Transfer ID"  'localizable text 
            m_message = "Transfer ID" 'localizable text 
            m_toolTip = "Transfer ID" 'localizable text
            m_name = Me.GetType.Name

        Catch ex As Exception
            ' Only the message is traced, so a failure here leaves the command with whatever
            ' fields were already set.
            Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                ' Outside ArcMap the command stays disabled and m_pMxdoc stays Nothing.
                m_enabled = True
                m_pMxdoc = m_application.Document
            Else
                m_enabled = False
            End If
            If (m_enabled) Then
                ' Loads the shared configuration once per session when the command becomes
                ' enabled; OnClick repeats the check in case it was not loaded then.
                If (Not (ApConfig.XMLLoaded("ArcHydroTools.xml"))) Then
                    ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If
        End If
    End Sub

    Overrides Sub OnClick()
        Try
            If (Not (ApConfig.XMLLoaded("ArcHydroTools.xml"))) Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' Bit 2 of the debug level turns on logging of the configuration state.
            If (ESRI.PRIREFEN.ApFramework.ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString() & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
            End If
            pStatusBar = m_application.StatusBar
            Dim lResult As Long
            ' The False value is passed as DoIdTransfer's bSilent argument, so all its message
            ' boxes are shown.
            Dim bNotSilent As Boolean = False
            Dim bCancel As Boolean = False
            lResult = DoIdTransfer(bNotSilent, bCancel)
            ' DoIdTransfer sets bCancel on every early exit, cancel and error, so the success box
            ' appears only after a full pass. Its count is the total feature count of the
            ' intersect class, not the number of matched features.
            If bCancel = False And bNotSilent = False Then
                MsgBox("Transfer ID operation successfully completed for " & lResult & " features.", MsgBoxStyle.OkOnly, "Transfer ID")
            End If
        Catch ex As Exception
        End Try
    End Sub

#Region "Generic Transfer at layer"

    ''' <summary>
    ''' Returns 0 when it stops before processing starts, and the total feature count otherwise,
    ''' even when cancelled midway; callers must check bCancel to tell these apart.
    ''' </summary>
    Private Function DoIdTransfer(ByVal bSilent As Boolean, Optional ByRef bCancel As Boolean = False) As Long
        Dim pUID As UID = New UIDClass
        Dim pFeatureCursor As IFeatureCursor
        Dim pWorkspace As IWorkspace
        Dim pWorkspaceEdit As IWorkspaceEdit
        Dim pFromCursor As IFeatureCursor
        Dim pToCursor As IFeatureCursor
        Dim sFilter As ISpatialFilter
        Dim lCount As Long, lNumFeatures As Long
        Dim mpCursor As IMouseCursor
        Dim r As Int32
        Try
            ' The framework extension is found by ProgID; without it no layers can be resolved.
            pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            Dim pApp As ApProgworkMgr
            pApp = m_application.FindExtensionByCLSID(pUID)
            If pApp Is Nothing Then
                bCancel = True
                MsgBox("ApFramework is not loaded.", MsgBoxStyle.OkOnly, "Transfer ID")
                Return Nothing
            End If
            Dim aLayers As New ApLayers
            Dim aLayer As ApLayer

            ' Each layer is registered under its tag name, which is how the returned set is
            ' searched later.
            aLayer = aLayers.Create("TSFROM", True)
            aLayers.Add(aLayer, aLayer.TagName)
            aLayer = aLayers.Create("TSTO", True)
            aLayers.Add(aLayer, aLayer.TagName)
            ' TSINT is added to the set only after its field list is attached, so the framework
            ' sees the four required fields with it.
            aLayer = aLayers.Create("TSINT", True)

            Dim pFields As New ApFields()
            Dim pField As ApField
            ' The key fields are declared as doubles with precision 10 and scale 0. The share
            ' fields use scale 5, enough for ratios such as 0.25000.
            pField = pFields.Create("KEYFROM", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble, "KEYFROM", "KEYFROM", 10, 0)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("KEYTO", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble, "KEYTO", "KEYTO", 10, 0)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("PCTFROM", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble, "PCTFROM", "PCTFROM", 10, 5)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("PCTTO", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeDouble, "PCTTO", "PCTTO", 10, 5)
            pFields.Add(pField, pField.TagName)
            aLayer.Fields = pFields
            aLayers.Add(aLayer, aLayer.TagName)
            Dim pColl As New ApFramework.dCollection
            Dim sLayerName As String
            ' The name of the focus map is passed under the input layer name parameter key.
            sLayerName = pApp.GetElementName(m_pMxdoc.FocusMap)
            pColl.Add(m_caption, pApp.GetResString(ApConstants.iDS_PARAM_CURRENTTOOL))

            Dim sMxThemeName As String
            sMxThemeName = pApp.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", pApp.GetResString(ApConstants.iDS_PARAM_CURRENTTOOLINFO), "", "")
            ' If the configuration gives no help topic, the caption is used.
            sMxThemeName = IIf(sMxThemeName = "", m_caption, sMxThemeName)
            sMxThemeName = ApConfigBasic.ConstructHelpTopic(sMxThemeName)
            pColl.Add(ApConfigTSMgr.helpFileName, pApp.GetResString(ApConstants.iDS_PARAM_HELPFILENAME))
            pColl.Add(sMxThemeName, pApp.GetResString(ApConstants.iDS_PARAM_CURRENTTOOLINFO))
            pColl.Add(1, pApp.GetResString(ApConstants.iDS_PARAM_DIMENSION))
            pColl.Add(sLayerName, pApp.GetResString(ApConstants.iDS_PARAM_INPUTLAYERNAME))
            pColl.Add(ApConfig.ConfigNodeName("ArcHydroTools.xml"), pApp.GetResString(ApConstants.iDS_PARAM_CONFIG))
            ' The call returns an array whose first element is the resolved layer set; DoEvents
            ' then lets pending window messages run before checks continue.
            aLayers = pApp.GetApLayersByCollection(aLayers, pColl).GetValue(0)
            System.Windows.Forms.Application.DoEvents()
            ' Nothing means the user or the framework abandoned the layer choice, so the code
            ' exits without a message.
            If aLayers Is Nothing Then
                bCancel = True
                Exit Function
            ElseIf aLayers.Count = 0 Then
                If Not bSilent Then MsgBox("No ApLayers returned.", MsgBoxStyle.OkOnly, "Transfer ID")
                bCancel = True
                Exit Function
            End If
            Dim pFromLayer As IFeatureLayer
            aLayer = aLayers.GetApLayerByTagName("TSFROM")
            If (aLayer Is Nothing) Then
                If Not bSilent Then MsgBox("Feature class (TSFROM) does not exist.", MsgBoxStyle.OkOnly, "Transfer ID")
                bCancel = True
                Exit Function

            Else
                pFromLayer = aLayer.pLayer
            End If
            Dim pToLayer As IFeatureLayer
            aLayer = aLayers.GetApLayerByTagName("TSTO")
            If (aLayer Is Nothing) Then
                If Not bSilent Then MsgBox("Feature class (TSTO) does not exist.", MsgBoxStyle.OkOnly, "Transfer ID")
                bCancel = True
                Exit Function

            Else
                pToLayer = aLayer.pLayer
            End If
            Dim pIntersectLayer As IFeatureLayer
            aLayer = aLayers.GetApLayerByTagName("TSINT")
            If (aLayer Is Nothing) Then
                If Not bSilent Then MsgBox("Feature class (TSINTERSECT) does not exist.", MsgBoxStyle.OkOnly, "Transfer ID")
                bCancel = True
                Exit Function

            Else
                pIntersectLayer = aLayer.pLayer
            End If

            Dim pIntersectFC As IFeatureClass
            Dim pFromFC As IFeatureClass
            Dim pToFC As IFeatureClass

            pIntersectFC = pIntersectLayer.FeatureClass
            pFromFC = pFromLayer.FeatureClass
            pToFC = pToLayer.FeatureClass

            If Not pIntersectFC Is Nothing AndAlso Not pFromFC Is Nothing AndAlso Not pToFC Is Nothing Then
                Dim frmKeyFields As New frmKeyFields
                Dim sDefaultKey As String = "HYDROID"
                ' If the dialog cannot be initialized, the method stops quietly; HYDROID is
                ' offered as the default key name.
                If frmKeyFields.init(pFromFC, pToFC, sDefaultKey) Then
                    frmKeyFields.ShowDialog()
                    If frmKeyFields.bOK Then
                        sFromKeyField = frmKeyFields.cboFromKeyField.Text
                        sToKeyField = frmKeyFields.cboToKeyField.Text
                        frmKeyFields.Close()
                    Else
                        frmKeyFields.Close()
                        bCancel = True
                        Exit Function
                    End If
                Else
                    bCancel = True
                    Exit Function
                End If
            Else
                If Not bSilent Then MsgBox("Feature class (TSFROM, TSTO, or TSIntersect) does not exist.", MsgBoxStyle.OkOnly, "Transfer ID")
                bCancel = True
                Exit Function
            End If
            ' FindField returns -1 for a missing field. All six indexes must be valid or the
            ' listed indexes are shown and the run stops.
            Dim indexFromKeyFromField As Long = pFromFC.Fields.FindField(sFromKeyField)
            Dim indexToKeyFromField As Long = pToFC.Fields.FindField(sToKeyField)
            Dim indexKeyFldIntFrom As Long = pIntersectFC.FindField("KEYFROM")
            Dim indexKeyFldIntTo As Long = pIntersectFC.FindField("KEYTO")
            Dim indexPctFrom As Long = pIntersectFC.FindField("PCTFROM")
            Dim indexPctTo As Long = pIntersectFC.FindField("PCTTO")
            If (indexFromKeyFromField < 0 OrElse indexToKeyFromField < 0 OrElse indexKeyFldIntFrom < 0 OrElse indexKeyFldIntTo < 0 OrElse indexPctFrom < 0) Or indexPctTo < 0 Then
                If Not bSilent Then
                    Dim sMsg As String

                    sMsg = "Index of " & sFromKeyField & " = " & CStr(indexFromKeyFromField)
                    sMsg = sMsg & vbNewLine & "Index of " & sToKeyField & " = " & CStr(indexToKeyFromField)
                    sMsg = sMsg & vbNewLine & "Index of KEYFldIntFrom = " & CStr(indexKeyFldIntFrom)
                    sMsg = sMsg & vbNewLine & "Index of KEYFldIntTo = " & CStr(indexKeyFldIntTo)
                    sMsg = sMsg & vbNewLine & "Index of PctFrom = " & CStr(indexPctFrom)
                    sMsg = sMsg & vbNewLine & "Index of PctTo = " & CStr(indexPctTo)

                    MsgBox(sMsg)
                End If
                bCancel = True
                Exit Function
            End If

            pWorkspace = CType(pIntersectFC, IDataset).Workspace
            ' An edit session with undo turned off is opened only for remote database workspaces;
            ' other workspaces are written through the update cursor directly.
            If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                pWorkspaceEdit = CType(pWorkspace, IWorkspaceEdit)
                pWorkspaceEdit.StartEditing(False)
                pWorkspaceEdit.StartEditOperation()
            End If
            ' The update cursor covers every intersect feature; UpdateFeature below writes each
            ' row back through it.
            pFeatureCursor = pIntersectFC.Update(Nothing, False)
            Dim pIntersectFeat As IFeature

            pIntersectFeat = pFeatureCursor.NextFeature()
            ' The variable r is never assigned in this method, so the mouse cursor is always
            ' changed here and then restored in the Finally block.
            If (r = 0) Then
                mpCursor = New MouseCursor
                mpCursor.SetCursor(2)
            End If

            ' The total drives the progress text and is the value returned to OnClick.
            lNumFeatures = pIntersectFC.FeatureCount(Nothing)

            If lNumFeatures > 0 Then
                Dim pTrackCancel As ITrackCancel
                pTrackCancel = New CancelTracker
                Do Until pIntersectFeat Is Nothing
                    lCount += 1
                    If Not pTrackCancel.Continue Then
                        ShowMsg("Cancelled on processing " & CStr(lCount) & " of " & lNumFeatures & " features.")
                        bCancel = True
                        Return lNumFeatures
                    End If
                    ' Progress is posted every 100 features. With 250 features the bar shows 100
                    ' and 200, then the final line after the loop shows 250 of 250.
                    If lCount Mod 100 = 0 Then
                        ShowMsg("Processing " & CStr(lCount) & " of " & lNumFeatures & " features.")
                    End If
                    Dim pArea As IArea = CType(pIntersectFeat.ShapeCopy, IArea)

                    ' A polygon's label point lies inside it, so the Within test finds source
                    ' polygons that contain part of this intersect piece.
                    Dim pArea1Point As IPoint = pArea.LabelPoint
                    ' Bit 4 of the debug level draws each label point on the map for checking.
                    If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                        pApp.pUtils.AddGraphicPoint(pArea1Point, pApp.pMap, 6, Nothing, 0, "pnt", False, 0, False)
                    End If
                    sFilter = New SpatialFilter
                    sFilter.Geometry = pArea1Point
                    sFilter.GeometryField = pFromFC.ShapeFieldName
                    sFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
                    Try
                        Dim sKeyString As String
                        Dim pFromfeat As IFeature
                        pFromCursor = pFromFC.Search(sFilter, False)

                        pFromfeat = pFromCursor.NextFeature()
                        ' If several source polygons contain the point, each overwrites the
                        ' fields, so the last one returned wins.
                        Do Until pFromfeat Is Nothing
                            ' Concatenating with an empty string turns a null key value into an
                            ' empty string, which stops the whole run below.
                            sKeyString = "" & pFromfeat.Value(indexFromKeyFromField)
                            If sKeyString = "" Then
                                If Not bSilent Then MsgBox("Empty identifier in source feature with OID= " & pFromfeat.OID, MsgBoxStyle.OkOnly, "Transfer ID")
                                bCancel = True
                                Return lNumFeatures
                            End If
                            Dim pFromArea As IArea = CType(pFromfeat.ShapeCopy, IArea)
                            ' The share is the intersect area over the source polygon area; a 25
                            ' square unit piece of a 100 square unit polygon gives 0.25. A
                            ' zero-area source gives an infinite or NaN result rather than an
                            ' error.
                            Dim pctFrom As Double = pArea.Area / pFromArea.Area
                            pIntersectFeat.Value(indexKeyFldIntFrom) = sKeyString
                            pIntersectFeat.Value(indexPctFrom) = pctFrom

                            pFromfeat = pFromCursor.NextFeature()
                        Loop
                    Catch ex As Exception
                        ' A failure here is reported but not fatal. The feature is still written
                        ' below with whatever values were set before the failure.
                        If Not bSilent Then MsgBox(ex.ToString, MsgBoxStyle.OkOnly, "Transfer ID")
                    Finally
                        If Not pFromCursor Is Nothing Then
                            ' Each per-feature cursor is released at once so cursors do not pile
                            ' up over a long loop.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFromCursor)
                            pFromCursor = Nothing
                        End If
                    End Try
                    sFilter = New SpatialFilter
                    sFilter.Geometry = pArea1Point
                    sFilter.GeometryField = pToFC.ShapeFieldName
                    sFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
                    Try
                        Dim sKeyString As String
                        Dim pTofeat As IFeature
                        pToCursor = pToFC.Search(sFilter, False)

                        pTofeat = pToCursor.NextFeature()
                        Do Until pTofeat Is Nothing
                            sKeyString = "" & pTofeat.Value(indexToKeyFromField)
                            If sKeyString = "" Then
                                If Not bSilent Then MsgBox("Empty identifier in target feature with OID= " & pTofeat.OID, MsgBoxStyle.OkOnly, "Transfer ID")
                                bCancel = True
                                Return lNumFeatures
                            End If
                            Dim pToArea As IArea = CType(pTofeat.ShapeCopy, IArea)
                            ' The same ratio rule as above is applied against the target polygon,
                            ' filling KEYTO and PCTTO.
                            Dim pctTo As Double = pArea.Area / pToArea.Area
                            pIntersectFeat.Value(indexKeyFldIntTo) = sKeyString
                            pIntersectFeat.Value(indexPctTo) = pctTo
                            pTofeat = pToCursor.NextFeature()
                        Loop
                    Catch ex As Exception
                        If Not bSilent Then MsgBox(ex.ToString)
                    Finally
                        If Not pToCursor Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pToCursor)
                            pToCursor = Nothing
                        End If
                    End Try
                    ' Every intersect feature is written back, including those whose label point
                    ' matched no polygon, which keep their old values.
                    pFeatureCursor.UpdateFeature(pIntersectFeat)
                    pIntersectFeat = pFeatureCursor.NextFeature()
                Loop

                ShowMsg("Processing " & CStr(lCount) & " of " & lNumFeatures & " features.")
            End If
        Catch ex As Exception
            ' Any other failure is logged and reported as a cancel, and the Finally block still
            ' closes the edit session and releases the cursors.
            ApConfigBasic.write2Log("DoIDTransfer,-399 " & ex.Message, False)
            bCancel = True
        Finally
            If (Not pWorkspace Is Nothing) Then
                If (pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace) Then
                    If (Not pWorkspaceEdit Is Nothing) Then
                        ' The edit session is stopped with saving on, so rows already updated are
                        ' kept even after a cancel or an error.
                        If (pWorkspaceEdit.IsBeingEdited) Then
                            pWorkspaceEdit.StopEditOperation()
                            pWorkspaceEdit.StopEditing(True)
                        End If
                    End If
                End If
            End If
            If Not pToCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pToCursor)
                pToCursor = Nothing
            End If
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If (Not (mpCursor Is Nothing)) Then
                ' Restores the mouse cursor changed before the loop.
                mpCursor.SetCursor(0)
            End If
            bSilent = False
        End Try

        Return lNumFeatures
    End Function
    ''' <summary>
    ''' Writes to the first status bar pane and makes the bar visible if it was hidden.
    ''' </summary>
    Public Sub ShowMsg(ByVal strMsg As String)
        If Not pStatusBar Is Nothing Then
            pStatusBar.Message(0) = strMsg
            If Not pStatusBar.Visible Then
                pStatusBar.Visible = True
            End If
        End If
    End Sub 'ShowMsg
#End Region

End Class
End Namespace
