' Two ArcMap commands that list themselves in the ArcMap commands category when registered with
' COM. The field-transfer command reads its target layer and a pipe-separated list of source
' layers and fields from the ApUtilitiesConfig.xml function settings, and lets the framework
' locate those layers in the map. Then, for each source feature, it finds the target features that
' meet a spatial relation with its shape and copies the source's non-empty field values into
' target fields of the same name. On remote database workspaces all writes run inside one edit
' session and operation, which is saved only if the pass over the source layers does not throw.
' The second command finds the editor's UniqueID manager extension and, after asking the user,
' switches its event-disabled state.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework

<ComClass(ApTransferFieldValues.ClassId, ApTransferFieldValues.InterfaceId, ApTransferFieldValues.EventsId), ProgId("ESRI.PRIREFEN.ApUtilities.ApTransferFieldValues")> _
Public Class ApTransferFieldValues
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' The ComClass attribute above takes these three GUIDs, so changing any of them makes COM see
    ''' a different class.
    ''' </summary>
    Public Const ClassId As String = "74566a23-b0bd-4e4b-8c0e-a8b2faf11723"
    Public Const InterfaceId As String = "64ba2a68-5573-49bf-804e-8adaf2b7ecd6"
    Public Const EventsId As String = "c0d6dda8-ba29-4aa6-8531-a473dc26a68b"
#End Region

#Region "Private functions and subs"
#Region "COMRegistraion"
    'This class is registered as a control, an object, an application, or a Toolbar menu.
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Shadows Sub RegisterFunction(ByVal registerType As [Type])
        ' Runs when the assembly is registered with COM, so the command appears under the ArcMap
        ' commands category.
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Shadows Sub UnregisterFunction(ByVal registerType As [Type])
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes, so the key reads HKEY_CLASSES_ROOT\CLSID\
        ' followed by the type's GUID inside single braces.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Set in OnCreate from the hook, and used by OnClick for the framework check, the
    ''' saved-document check and the focus map.
    ''' </summary>
    Private m_application As ESRI.ArcGIS.Framework.IApplication

    Public Sub New()
        Try
            m_category = "ApUtilities" 'localizable text
            m_caption = "Transfer Field Values"
            m_message = m_caption 'localizable text
            m_toolTip = m_caption 'localizable text
            m_name = "ApTransferFieldValues"

        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        ' The hook is stored even when it is not ArcMap; only the enabled flag differs.
        If Not hook Is Nothing Then
            m_application = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

        End If

    End Sub

    Public Overrides Sub OnClick()
        ' Each precondition ends the click, either silently or after its own prompt: the framework
        ' must be loaded, the config XML loaded, and the document saved.
        If ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) = False Then Exit Sub

        If Not ApConfig.XMLLoaded("ApUtilitiesConfig.xml") Then
            ' The configuration is loaded on the first click; later clicks find it already loaded
            ' and skip this step.
            ApConfig.initConfig("ApUtilitiesConfig.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
        End If
        'Check if document is saved
        If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) = False Then Exit Sub
        ' The debug level is a bit mask, and bit 2 turns on this log line: levels 2, 3 and 6 log
        ' it, levels 1 and 4 do not.
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            ApConfig.Write2Log(MyBase.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ApUtilitiesConfig.xml"), False, -1, True, "")
        End If
        Dim pMap As IMap = CType(m_application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        Dim sMsg As String = ""
        Dim pApLayerTarget As ESRI.PRIREFEN.ApFramework.ApLayer = Nothing
        Try
            Dim pApProgWork As ApProgworkMgr = ApConfigWork.apProgMgr
            Dim sNodeName As String = ApConfig.ConfigNodeName("ApUtilitiesConfig.xml")
            ' A missing definition node only raises a warning; execution goes on, and the
            ' parameter lookup below may then find nothing.
            If pApProgWork.GetFunctionNode(sNodeName, "TransferFieldValues", "") Is Nothing Then
                MsgBox("TransferFieldValues function definition node is not found under " & sNodeName)
            End If
            'Validate target layer and fields
            Dim pParamNode As Xml.XmlNode = pApProgWork.GetFunctionParamNode(sNodeName, "TransferFieldValues", pApProgWork.GetResString(ApConfigWork.ApKeyConstants.E_LayersNode), "", "")
            ' Target layers are keyed by TagName, so the same entry can be fetched again by that
            ' tag after FindLayersR.
            Dim cApLayersTarget As ApLayers = pApProgWork.GetApLayers(pParamNode, "TagName")
            ' After this loop, pApLayerTarget is the last target layer, and only that one is
            ' used. With no target layer, reading AdditionalParams at 111 throws, and the
            ' outer catch ends the click and reports the error.
            For Each pApLayerTarget In cApLayersTarget.Values
                pApLayerTarget.ForInput = True
            Next
            sMsg = ""
            'Collect AdditionalParams and add LayerName and Fields to pApLayerTarget.AdditionalParams
            Dim sParams As String = pApLayerTarget.AdditionalParams
            Dim bProceed As Boolean
            ' Problems in the source-layer spec come back in sMsg rather than as exceptions, so
            ' the user can choose to go on with the layers that did resolve.
            Dim cApLayerSource As ApLayers = GetApLayersFromString(pMap, sParams, sMsg)
            If sMsg <> "" Then
                If (MsgBox(sMsg & " Would you like to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes) Then
                    bProceed = True
                Else
                    bProceed = False
                End If
            Else
                bProceed = True
            End If
            If bProceed Then
                Dim pApFieldSource As ApField
                For Each pApLayerSource As ApLayer In cApLayerSource.Values
                    For Each pApFieldSource In pApLayerSource.Fields.Values()
                        ' Each source field is given MustExist 3 and then cloned into the target's
                        ' field list under the same name. Once the target's field indexes are
                        ' refreshed against the target class, each name links a source column to a
                        ' target column.
                        pApFieldSource.MustExist = 3
                        pApLayerTarget.Fields.Add(pApFieldSource.Clone, pApFieldSource.Name)
                    Next
                Next
                'Validate target layer and fields
                sMsg = "Transfer Field Values"
                ' FindLayersR takes the collection ByRef and hands it to the framework, which is
                ' why the target is fetched again by TagName below instead of reusing the earlier
                ' reference.
                Dim iFound As Integer = FindLayersR(cApLayersTarget, sMsg)
                ' FindLayersR replaces a Nothing collection with a new one before the framework
                ' call, so the ElseIf branch runs only if that call leaves the collection Nothing.
                If Not cApLayersTarget Is Nothing Then
                    pApLayerTarget = cApLayersTarget.GetApLayerByTagName(pApLayerTarget.TagName)
                    ' A target with no resolved map layer cannot be written, so the user sees the
                    ' framework's message instead.
                    If pApLayerTarget Is Nothing OrElse pApLayerTarget.pLayer Is Nothing Then
                        MsgBox("Target layer not found in map. " & sMsg)
                    Else
                        ' The returned summary holds the start time, the last status line for each
                        ' source layer, the total and the elapsed seconds.
                        sMsg = UpdateFieldValues(pApLayerTarget, cApLayerSource)
                        MsgBox(sMsg)
                    End If
                ElseIf iFound <> 1 Then
                    MsgBox("Target layer not found in map. " & sMsg)
                End If
            End If

        Catch ex As Exception
            ' Any exception in the steps above, including one from a missing target layer, ends
            ' here in a single message box.
            MsgBox(m_caption & ", " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The names here are reversed from OnClick: pFCT is the target's feature class, but pFCursorT
    ''' and pFeatureT walk the source features, while pFCursorS and pFeatureS update target
    ''' features. iCntT counts the source features read, iCntS counts the target rows updated, and
    ''' iTotal counts the source features that issued an update query. The returned string is the
    ''' text OnClick shows to the user.
    ''' </summary>
    Private Function UpdateFieldValues(ByVal pApLayerTarget As ApLayer, ByVal cApLayerSource As ApLayers) As String
        Dim iTotal As Long
        Dim bSuccess As Boolean
        Dim pFCT As IFeatureClass
        Dim pFCS As IFeatureClass
        Dim pApFields As ApFields
        Dim pFCursorT As IFeatureCursor = Nothing
        Dim pFeatureT As IFeature
        Dim pApLayerS As ApLayer
        Dim pFCursorS As IFeatureCursor = Nothing
        Dim pFeatureS As IFeature
        Dim sValue As String
        Dim pApFieldT As ApField
        Dim pApFieldS1 As ApField
        Dim iStartTicks As Long = Now.Ticks
        Dim pFilterS As ISpatialFilter
        Dim bUpdate As Boolean = False
        Dim pWSEdit As IWorkspaceEdit2 = Nothing
        Dim pWS As IWorkspace
        Dim sResultMsg As String = ""
        Dim sStatusMsg As String = ""
        Try
            ' pApLayerS points at the target only so the target's field indexes can be refreshed;
            ' the For Each below reassigns it to each source layer in turn.
            pApLayerS = pApLayerTarget
            pFCT = CType(pApLayerS.pLayer, IFeatureLayer).FeatureClass
            ' This gives the source fields cloned in OnClick their target column indexes, which
            ' GetApFieldByName later reads.
            pApLayerS.Fields.UpdateFieldsIndex(pFCT) 'need to re-use defined fields names
            pWS = CType(pFCT, IDataset).Workspace
            ' Only remote database workspaces get an edit session without undo and a single edit
            ' operation that covers all source layers; other workspaces are written directly
            ' through the update cursor.
            If pWS.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then

                pWSEdit = CType(pWS, IWorkspaceEdit2)
                pWSEdit.StartEditing(False)
                pWSEdit.StartEditOperation()
            End If
            ' Assigning Nothing to a numeric variable sets it to 0.
            iTotal = Nothing
            Dim iCntS As Long = Nothing
            Dim iCntT As Integer = Nothing
            sResultMsg = "Started at " & Now() & " Results:"
            Dim sMsg As String = ""
            For Each pApLayerS In cApLayerSource.Values
                iCntT = Nothing
                ' A fresh filter is built for each source layer. Its geometry field is the
                ' target's shape field because the filter runs against the target class.
                pFilterS = New SpatialFilter
                pFilterS.GeometryField = pFCT.ShapeFieldName
                Dim pRelEnum As esriSpatialRelEnum
                Try
                    ' AdditionalParams holds the relation stored by GetApLayersFromString; if it
                    ' cannot be converted, the relation falls back to intersects.
                    pRelEnum = CType(pApLayerS.AdditionalParams, esriSpatialRelEnum)
                Catch ex As Exception
                    pRelEnum = esriSpatialRelEnum.esriSpatialRelIntersects
                End Try
                pFilterS.SpatialRel = pRelEnum
                Try
                    pFCS = CType(pApLayerS.pLayer, IFeatureLayer).FeatureClass
                    pApFields = pApLayerS.Fields
                    pApFields.UpdateFieldsIndex(pFCS)  'need to re-use defined fields names
                    ' A non-recycling cursor over every source feature, with no where clause.
                    pFCursorT = pFCS.Search(Nothing, False)
                    pFeatureT = pFCursorT.NextFeature
                    Dim sFlds As String = ""
                    For Each pApFieldT In pApFields.Values
                        If sFlds = "" Then
                            sFlds = pApFieldT.Name
                        Else
                            sFlds = sFlds & "," & pApFieldT.Name
                        End If
                    Next
                    iCntS = Nothing
                    sMsg = "Transfer " & sFlds & " from " & pApLayerS.Name & " to " & pApLayerTarget.Name
                    sStatusMsg = sMsg
                    Do Until pFeatureT Is Nothing
                        Try
                            bUpdate = False
                            'Update Fields in target feature
                            For Each pApFieldT In pApFields.Values
                                ' FieldWidth serves as a slot for the target column index. It is
                                ' reset to -1 for each source feature and set only when that
                                ' feature has a non-empty value and the target has a field of that
                                ' name, so a Value left over from an earlier feature is never
                                ' written while the width stays -1.
                                pApFieldT.FieldWidth = -1
                                If pApFieldT.index >= 0 Then
                                    ' Concatenating with an empty string turns the field value
                                    ' into text; an empty result means nothing is copied for that
                                    ' field from this feature.
                                    sValue = "" & pFeatureT.Value(pApFieldT.index)
                                    If sValue <> "" Then
                                        pApFieldT.Value = sValue
                                        pApFieldS1 = pApLayerTarget.Fields.GetApFieldByName(pApFieldT.Name)
                                        If Not pApFieldS1 Is Nothing Then
                                            pApFieldT.FieldWidth = pApFieldS1.index
                                            bUpdate = True
                                        End If
                                    End If
                                End If
                            Next

                            If bUpdate Then
                                ' ShapeCopy gives the filter its own geometry rather than the
                                ' source feature's shape.
                                pFilterS.Geometry = pFeatureT.ShapeCopy
                                ' The update cursor on the target class returns only features that
                                ' meet the chosen relation with the source shape. Every matched
                                ' target gets all mapped values of this source feature, so a
                                ' target matched by several sources ends up with the values of the
                                ' last one read.
                                pFCursorS = pFCT.Update(pFilterS, False)
                                pFeatureS = pFCursorS.NextFeature
                                Do Until pFeatureS Is Nothing
                                    For Each pApFieldT In pApFields.Values
                                        If pApFieldT.index >= 0 AndAlso pApFieldT.Value <> "" AndAlso pApFieldT.FieldWidth >= 0 Then
                                            pFeatureS.Value(pApFieldT.FieldWidth) = pApFieldT.Value
                                        End If
                                    Next
                                    pFCursorS.UpdateFeature(pFeatureS)
                                    pFeatureS = pFCursorS.NextFeature
                                    iCntS += 1
                                    ' Every 500 updated target rows, the status is refreshed and
                                    ' DoEvents lets the window repaint; for example, after 1000
                                    ' updates the message shows iCntS as 1000.
                                    If iCntS Mod 500 = 0 Then
                                        sStatusMsg = sMsg & " iCnt,iCntS=" & iCntS & "," & iCntT & " recs. iTotal=" & iTotal & " ds=" & ApConfigBasic.GetDSMsg(iStartTicks, -1, 10000000, "0.00", "s")
                                        ApConfigWork.apProgMgr.SetMsg(sStatusMsg)
                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                Loop
                                ' This counts every source feature whose values were pushed, even
                                ' when the filter matched no target feature.
                                iTotal += 1
                            End If
                            iCntT += 1
                            ' The status is also posted after every source feature, whether or not
                            ' that feature updated anything.
                            sStatusMsg = sMsg & " iCnt,iCntS=" & iCntS & "," & iCntT & " recs. iTotal=" & iTotal & " ds=" & ApConfigBasic.GetDSMsg(iStartTicks, -1, 10000000, "0.00", "s")
                            ApConfigWork.apProgMgr.SetMsg(sStatusMsg)
                            System.Windows.Forms.Application.DoEvents()

                        Catch ex As Exception
                            ' A failure on one source feature is logged, and the loop moves on to
                            ' the next source feature.
                            ApConfigBasic.write2Log("UpdateFieldValues,-290  iCntT,iCntS=" & iCntS & "," & iCntT & " " & ex.ToString, False)
                        Finally
                            ' The update cursor is released after every source feature, so no
                            ' target cursor stays open from one iteration to the next.
                            If Not pFCursorS Is Nothing Then Marshal.ReleaseComObject(pFCursorS) : pFCursorS = Nothing
                            GC.Collect()
                            GC.WaitForPendingFinalizers()
                        End Try
                        pFeatureT = pFCursorT.NextFeature
                    Loop
                    bSuccess = True
                Catch ex As Exception
                    ApConfigBasic.write2Log("UpdateFieldValues,-289 " & ex.ToString, False)
                    MsgBox(ex.ToString)
                Finally

                    ' A layer that fails is reported here, and the next source layer is still
                    ' processed; such a failure does not change whether the edits are saved.
                    If Not pFCursorS Is Nothing Then Marshal.ReleaseComObject(pFCursorS) : pFCursorS = Nothing
                    If Not pFCursorT Is Nothing Then Marshal.ReleaseComObject(pFCursorT) : pFCursorT = Nothing
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End Try
                ' Each source layer adds one line to the summary: its latest status.
                sResultMsg = sResultMsg & vbCrLf & sStatusMsg
            Next
            ' This is reached only when the loop over the source layers finishes; the edit session
            ' below saves the edits on True and discards them on False.
            bSuccess = True
        Catch ex As Exception
            ApConfigBasic.write2Log("UpdateFieldValues,-306 " & ex.ToString, False)
            MsgBox(ex.ToString)
            bSuccess = False
        Finally
            If Not pWSEdit Is Nothing Then
                ' The edit operation is closed before the session, and StopEditing saves the edits
                ' only when bSuccess is True.
                pWSEdit.StopEditOperation()
                pWSEdit.StopEditing(bSuccess)
            End If
        End Try
        ' GetDSMsg is given 10000000 ticks per second, since a tick is 100 ns, so the elapsed time
        ' shows in seconds with two decimals.
        Return sResultMsg & vbCrLf & "Total = " & iTotal & " dt=" & ApConfigBasic.GetDSMsg(iStartTicks, -1, 10000000, "0.00", "s")
    End Function


    ''' <summary>
    ''' Parses a spec such as "Parcels;OWNER,ZONE;1|Roads;NAME" into one ApLayer for each map layer
    ''' found, holding the fields that exist and the relation, here 1 cast to esriSpatialRelEnum.
    ''' Unknown layers and unknown fields are reported line by line in sMsg and left out. A Nothing
    ''' sParams makes the split throw; the outer catch swallows that, and an empty collection is
    ''' returned.
    ''' </summary>
    Private Function GetApLayersFromString(ByVal pMap As IMap, ByVal sParams As String, ByRef sMsg As String) As ApLayers
        'parameters are  2 fields :
        'LayerName;Fields
        'separated by |
        Dim aParams() As String
        Dim sParam, sLayerName As String
        Dim pFLayer As IFeatureLayer
        Dim pApLayer As ApLayer
        Dim pApField As ApField
        Dim pFCS As IFeatureClass
        Dim iField As Integer
        Dim sField As String
        Dim eSpatialRel As esriSpatialRelEnum
        Dim cApLayers As New ApLayers
        Try
            Dim aLayerParams() As String = sParams.Split("|".ToCharArray)
            For Each sParam In aLayerParams
                Try
                    ' Parts are split on ";". With no field list, aParams(1) throws, and the
                    ' inner catch skips this entry and reports it in sMsg.
                    aParams = sParam.Split(";".ToCharArray) 'layerName;Fields
                    sLayerName = aParams(0)
                    ' The framework helper matches the layer name against the map; a miss adds a
                    ' "not found in map" line to sMsg.
                    pFLayer = ApConfigWork.apProgMgr.pUtils.GetpLayerByName(pMap, sLayerName, False)
                    If Not pFLayer Is Nothing Then
                        pApLayer = New ApLayer
                        pApLayer.Name = sLayerName
                        pApLayer.pLayer = pFLayer
                        pFCS = pFLayer.FeatureClass
                        Dim aFieldName() As String = aParams(1).Split(",".ToCharArray)
                        For Each sField In aFieldName
                            Try
                                ' FindField returns -1 for an unknown name, which is reported in
                                ' sMsg instead of dropping the whole entry; an exception from a
                                ' single field is swallowed silently.
                                iField = pFCS.Fields.FindField(sField)
                                If iField >= 0 Then
                                    pApField = ApConfig.IField2ApField(pFCS.Fields.Field(iField))
                                    pApLayer.Fields.Add(pApField, pApField.Name)
                                Else
                                    If sMsg = "" Then
                                        sMsg = sField & " not found in layer " & sLayerName
                                    Else
                                        sMsg = sMsg & vbCrLf & sField & " not found in layer " & sLayerName
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                        ' The optional third part is the numeric value of esriSpatialRelEnum.
                        ' Without it, or with text that is not numeric, the relation is intersects.
                        eSpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                        ' iField is reused here as the parse target; for example,
                        ' "Parcels;OWNER;7" stores 7 cast to the enum.
                        If aParams.Length > 2 AndAlso Integer.TryParse(aParams(2), iField) Then eSpatialRel = CType(iField, esriSpatialRelEnum)
                        pApLayer.AdditionalParams = eSpatialRel
                        cApLayers.Add(pApLayer, pApLayer.Name)
                    Else
                        If sMsg = "" Then
                            sMsg = sLayerName & " not found in map " & pMap.Name
                        Else
                            sMsg = sMsg & vbCrLf & sLayerName & " not found in map " & pMap.Name
                        End If
                    End If
                Catch ex As Exception
                    If sMsg = "" Then
                        ' The whole entry text is echoed, so the user can see which part was
                        ' dropped.
                        sMsg = sParam & " skipped: " & ex.Message
                    Else
                        sMsg = sMsg & vbCrLf & sParam & " skipped: " & ex.Message
                    End If
                End Try
            Next
        Catch ex As Exception
        End Try
        Return cApLayers
    End Function

    ''' <summary>
    ''' Passes fixed layout settings to the framework's layer finder (one column, a gap of 5,
    ''' minimum input and label widths of 100 and 60, and a character-to-width factor of 0.8) and
    ''' hands the collection and message through ByRef. Returns whatever FindApLayers returns, or 2
    ''' with a coded message if anything throws.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        'Find layer object and return objCol
        Dim iCnt As Integer = 0
        Dim iUseCustForm As Integer = 0
        Try
            'get Map name and Layername
            Dim pApProgWork As ApProgworkMgr = ApConfigWork.apProgMgr

            ' Makes sure the framework always receives a collection.
            If cApLayers Is Nothing Then cApLayers = New ApLayers

            Dim sFunctionName As String = "Transfer Field Values"
            Dim sHelpFile As String = ApConfig.getExePath & ApConfig.helpFileName
            Dim sCaption As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1

            iCnt = ApConfig.FindApLayers(cApLayers, ApConfig.ConfigNodeName("ApUtilitiesConfig.xml"), sMsg, sFunctionName, sHelpFile, sCaption, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, Nothing)

        Catch ex As Exception
            iCnt = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return iCnt
    End Function
End Class

<ComClass(ApUniqueIDSwitch.ClassId, ApUniqueIDSwitch.InterfaceId, ApUniqueIDSwitch.EventsId), ProgId("ESRI.PRIREFEN.ApUtilities.ApUniqueIDSwitch")> _
Public NotInheritable Class ApUniqueIDSwitch
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "3fa7443b-8ee4-46ce-a29a-c28623acda49"
    Public Const InterfaceId As String = "5851fd40-86a4-4ab3-8ebf-7ac18a033844"
    Public Const EventsId As String = "bd6fc733-f2f6-40b5-937c-6c06b2d8d05a"
#End Region

#Region "COMRegistraion"
    'This class is registered as a control, an object, an application, or a Toolbar menu.
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Shadows Sub RegisterFunction(ByVal registerType As [Type])
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Shadows Sub UnregisterFunction(ByVal registerType As [Type])
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region

    Private bEnabled As Boolean
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' Captured in OnCreate only for ArcMap hooks; otherwise it stays Nothing.
    ''' </summary>
    Private m_pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument

    ' Constructor
    Public Sub New()
        MyBase.New()

        m_category = "ApUtilities" 'localizable text 
        m_caption = "Enable/Disable UniqueID Manager"     'localizable text 
        m_message = "Enable/Disable UniqueID Manager."   'localizable text 
        m_toolTip = ""   'localizable text 
        m_name = "ESRI.PRIREFEN.ApUtilities.ApUniqueIDSwitch"   'unique id, non-localizable (e.g. "MyCategory_MyCommand")
    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)

        If Not hook Is Nothing Then
            ' The hook is stored even when it is not ArcMap; only the enabled flag and the
            ' document differ.
            m_pApp = hook

            ' Disables the button if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
                m_pMxDoc = m_pApp.Document
            Else
                m_enabled = False
            End If
        End If

    End Sub


    Public Overrides Sub OnClick()
        Dim pEditor As ESRI.ArcGIS.Editor.IEditor = Nothing
        Dim pUniqueIDMgr As ApUniqueIDMgrExt.UniqueIDMgr = Nothing
        Dim uid As New ESRI.ArcGIS.esriSystem.UID

        ' The ProgID of the ArcMap editor extension, which the application lookup below resolves.
        uid.Value = "esriEditor.Editor"

        Try
            ' locate the editor extension
            pEditor = m_pApp.FindExtensionByCLSID(uid)
            If pEditor Is Nothing Then
                ' the editor was not found.
                MsgBox("Could not find the editor.", MsgBoxStyle.OkOnly, "Assign UniqueID")
                Return
            Else
                Dim uidExt As New ESRI.ArcGIS.esriSystem.UID
                uidExt.Value = "ESRI.PRIREFEN.ApUniqueIDMgrExt.UniqueIDMgr"
                ' The UniqueID manager is looked up by ProgID as an extension of the editor, not
                ' of the application.
                pUniqueIDMgr = pEditor.FindExtension(uidExt)
                If Not pUniqueIDMgr Is Nothing Then
                    Dim EnableDisableMsg As String
                    Dim Msg As String
                    ' The prompt wording follows the current state, so Yes always means switching
                    ' to the other state.
                    If pUniqueIDMgr.EventDisabled Then
                        Msg = "UniqueID manager is currently disabled."
                        EnableDisableMsg = "Would you like to ENABLE the UniqueID manager ?"
                    Else
                        Msg = "UniqueID manager is currently enabled."
                        EnableDisableMsg = "Would you like to DISABLE the UniqueID manager ?"
                    End If
                    If MsgBox(EnableDisableMsg, MsgBoxStyle.YesNo, Msg) = MsgBoxResult.Yes Then
                        ' Passing the negation of the current flag switches it: a disabled manager
                        ' gets False and is enabled, and an enabled one gets True and is disabled.
                        pUniqueIDMgr.DisableEvent(Not pUniqueIDMgr.EventDisabled)
                    End If
                Else
                    MsgBox("UniqueIDMgr is not loaded.")
                End If
            End If
        Catch ex As Exception
            MsgBox(Me.GetType.ToString & ", " & ex.Message)
        Finally
            'Release object, removing COM reference can help
            If Not pEditor Is Nothing Then
                pEditor = Nothing
            End If
            If Not pUniqueIDMgr Is Nothing Then
                pUniqueIDMgr = Nothing
            End If
        End Try
    End Sub

End Class
