' Fills attribute fields on selected line features from configured custom operators, and runs
' configured geoprocessing tools for point features. ComputeLineParameters turns each required
' field into a WshParam that holds a late-bound operator and calls ComputeLocalParameters. It then
' walks the selected line features, calling ExtParametersByLine on each to evaluate the operators
' into field values, and writes those values inside an editor session. One dCollection of
' supporting data carries the map, program manager, input fields and current feature ("LFEATURE")
' to every operator. ComputePointParameters instead passes each required field to
' ArcHydroOp.ExecuteGPTool against the point layer and gathers timing text.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports atcUtility
Imports System.Data.OleDb


Partial Public Class ExtractParams

    ' PURPOSE
    ' To Compute Line Parameters

    Public Shared Function ComputeLineParameters(ByVal ApLayers As ApFramework.ApLayers, ByVal m_sPath As String, ByVal m_ConfigNodeName As String, ByVal sTitle As String, ByVal bMap As Boolean, ByRef sMessage As String, ByRef exMessage As String, Optional ByVal cApFieldsSorted As PRIREFEN.ApFramework.ApFields = Nothing, Optional ByVal dataPath As String = "", Optional ByVal pMap As ESRI.ArcGIS.Carto.IMap = Nothing, Optional ByVal sCustomFunctionNode As String = "", Optional ByVal bSilent As Boolean = False, Optional ByRef htParams As System.Collections.Hashtable = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Object

        ' The string result is the selection-failure text, an empty string for the temporary point
        ' case, the cancellation text, the success text or the exception text. It is left as
        ' Nothing when no sorted field is still Required after ComputeLocalParameters.
        Dim running As Boolean = False

        Dim aTable As ITable = Nothing
        Dim aFWS As IFeatureWorkspace = Nothing
        Dim aFClass As IFeatureClass = Nothing
        Dim aFCursor As IFeatureCursor = Nothing
        Dim pFeature As IFeature = Nothing
        Dim aObjectClass2 As ITable = Nothing
        Dim aEnvelope As IEnvelope = Nothing
        Dim aStartPoint As IPoint = Nothing
        Dim aEndPoint As IPoint = Nothing
        Dim bHasReverseField As Boolean = True

        Dim lCount As Long = 0
        Dim qFilter As IQueryFilter2 = Nothing

        Dim aWS As IWorkspace = Nothing
        Dim lID As Long = 0

        Dim bRemoveMatchFmAll As Boolean = False
        Dim bRemoveMatchWPAll As Boolean = False
        Dim bIsWaterbodyFlowIn As Boolean = False

        Dim bEditing As Boolean = False
        Dim bContinue As Boolean = True

        Dim pProgressDialog2 As IProgressDialog2 = Nothing
        Dim bRaster As Boolean = False

        Dim pSelFeatureCursor As IFeatureCursor = Nothing
        Dim lSelCount As Long = 0

        Dim pSelSet As ISelectionSet = Nothing
        Dim bTempPointFeatureClass As Boolean = False
        Dim lTempCount As Long = 0

        Dim lEditSketchCount As Long = 0
        Dim pApLayer As ApLayer = Nothing
        Dim sMsg As String

        Dim dWshParams As dCollection
        ' Created once and shared by every operator and every feature. Per-feature data is
        ' replaced under the "LFEATURE" key on each pass rather than rebuilt.
        Dim dSupportingData As New dCollection
        Dim oParam As New ExtractParams
        Dim pTrackCancel As ITrackCancel

        Try

            Dim sec As String = Nothing
            Dim fld As ApField = Nothing

            With ApLayers

                ' The layer tagged "Line" is used without a null check, so a missing tag raises an
                ' exception that the outer Catch returns as text.
                Dim aArcHydroLineLayer As ApLayer = .GetApLayerByTagName("Line")
                Dim pFLayer As IFeatureLayer = DirectCast(aArcHydroLineLayer.pLayer, IFeatureLayer)
                aFClass = pFLayer.FeatureClass
                ' Field indexes are refreshed against the actual feature class so later index
                ' lookups match its schema.
                aArcHydroLineLayer.Fields.UpdateFieldsIndex(aFClass)

                Dim vHydroIDField As ApField = aArcHydroLineLayer.Fields.GetApFieldByTagName("HYDROID")
                Dim pSpatialReference As ISpatialReference2 = CType(aFClass, IGeoDataset).SpatialReference
                Dim pMapSpatialRefer As ISpatialReference2 = Nothing

                If pSpatialReference Is Nothing Then
                    If Not (pMap Is Nothing) Then
                        pMapSpatialRefer = CType(pMap.SpatialReference, ISpatialReference2)
                    End If
                End If

                ' cApFieldsSorted is iterated without a null check, so calling this without it
                ' ends in the Catch block.
                Dim cApFieldsInputs As New PRIREFEN.ApFramework.ApFields

                ' Only fields flagged Required become inputs, keyed by TagName.
                For Each fld In cApFieldsSorted.Values
                    If fld.Required Then
                        cApFieldsInputs.Add(fld, fld.TagName)
                    End If
                Next

                Dim pDataset As IDataset = CType(aFClass, IDataset)

                Dim cApFieldsNotExistMap As New PRIREFEN.ApFramework.ApFields

                ' Required fields whose Name is absent from the line feature class are gathered,
                ' keyed by Name, and handed to AllFieldsOk with the dataset's workspace when there
                ' is at least one.
                For Each fld In cApFieldsInputs.Values
                    If aFClass.Fields.FindField(fld.Name) < 0 Then
                        cApFieldsNotExistMap.Add(fld, fld.Name)
                    End If
                Next

                Dim pApLayer2 As ApLayer

                If cApFieldsNotExistMap.Count > 0 Then
                    ApConfigWork.pApProgMgr.pUtils.AllFieldsOk(ApConfigWork.pApp, aArcHydroLineLayer, cApFieldsNotExistMap, pDataset.Workspace, "")
                End If

                ' Each layer an input field refers to is bound to the live layer with the same tag
                ' in ApLayers, or to its table when that entry has no layer. Tags not found in
                ' ApLayers are left as they are.
                For Each fld In cApFieldsInputs.Values
                    If Not fld.ApLayers Is Nothing Then
                        If fld.ApLayers.Count > 0 Then
                            Dim colApLayers As ApFramework.ApLayers = fld.ApLayers
                            For Each pApLayer2 In colApLayers.Values
                                Dim pApLayer3 As ApLayer = ApLayers.GetApLayerByTagName(pApLayer2.TagName)
                                If Not pApLayer3 Is Nothing Then
                                    If Not pApLayer3.pLayer Is Nothing Then
                                        pApLayer2.pLayer = pApLayer3.pLayer
                                    Else
                                        pApLayer2.pTable = pApLayer3.pTable
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next

                Dim sfList As List(Of ISpatialFilter) = Nothing
                Dim dWshParam As WshParam
                Dim pApField As ApField
                Dim sID As String
                Dim dExternalParams As ApFramework.dCollection
                Dim sCustOpName As String
                Dim pOperator As IWSHParamOp

                dWshParams = New dCollection

                For Each pApField In cApFieldsInputs.Values

                    dWshParam = New WshParam

                    ' GetAdditionalParams is called with ';' and '=' as its separator arguments.
                    ' COMPMETHOD supplies the id passed to init and CUSTOPNAME the operator class
                    ' name.
                    dExternalParams = pApField.GetAdditionalParams("", ";", "=", False)
                    If Not dExternalParams Is Nothing Then
                        sID = dExternalParams.GetValueString("COMPMETHOD", "")
                    End If

                    dWshParam.init(pApField.Name, sID)

                    sCustOpName = If(dExternalParams Is Nothing, "", dExternalParams.GetValueString("CUSTOPNAME", ""))
                    ' A blank operator name clears Required on the field and registers no
                    ' WshParam, so the field is never evaluated.
                    If Trim(sCustOpName) = "" Then
                        pApField.Required = False
                    Else

                        Try
                            ' CreateObject resolves the class name at run time; a failure lands in
                            ' the Catch and triggers the retry below.
                            pOperator = CreateObject(sCustOpName)
                        Catch ex As Exception
                            pOperator = Nothing
                            ' When the configured class cannot be created, a name containing
                            ' WSHPTOOLS9 is retried with that part replaced by
                            ' WSHPTOOLS. The whole name is upper-cased first, so the
                            ' retry uses an upper-case class name.
                            If UCase(sCustOpName).Contains("WSHPTOOLS9") Then
                                Try
                                    'change custop from ESRI.PRIREFEN.WSHPTools9 to ESRI.PRIREFEN.WSHPTools
                                    sCustOpName = Replace(UCase(sCustOpName), "WSHPTOOLS9", "WSHPTOOLS")
                                    pOperator = ApConfigBasic.TryToCreateObject(sCustOpName)
                                Catch exInner As Exception
                                    pOperator = Nothing
                                End Try
                            End If
                        End Try

                        ' When neither creation attempt gave an operator, the field drops out just
                        ' as it does for a blank name.
                        If pOperator Is Nothing Then
                            pApField.Required = False
                        Else
                            dWshParam.pOperator = pOperator

                            ' The operators read the map, the program manager and the whole input
                            ' field set from this shared collection.
                            dSupportingData.Add(pMap, "MAP")
                            dSupportingData.Add(ApConfigWork.apProgMgr, "PROGMGR")
                            dSupportingData.SetValue(cApFieldsInputs, "CAPFIELDS")

                            ' ExtParametersByLine looks WshParams up by field Name, so an operator
                            ' only runs if sKeys resolves to the name given to init.
                            dWshParams.Add(dWshParam, dWshParam.sKeys)
                        End If
                    End If

                Next

                Dim lCount2 As Long = 0
                Dim sMsg2 As String = ""

                ' GetSelectionFeatureLayer fills the cursor, the feature count, the selection set
                ' and the temporary-point flag by reference. A non-empty returned string is
                ' treated as failure.
                sMsg2 = ApConfig.GetSelectionFeatureLayer(pFLayer, aFCursor, lCount, pSelSet, bTempPointFeatureClass)
                If sMsg2 <> "" Then
                    ComputeLineParameters = "Could not get the selection set for " & aArcHydroLineLayer.Name & "."
                    Exit Function
                End If

                If bTempPointFeatureClass = True AndAlso lTempCount = 2 Then
                    ComputeLineParameters = ""
                    Exit Function
                End If

                Dim bAllRequiredLines As Boolean = False
                Dim pFromFeature As ESRI.ArcGIS.Geodatabase.IFeature = Nothing
                Dim pToFeature As ESRI.ArcGIS.Geodatabase.IFeature = Nothing

                ' Runs once before any feature is visited, with no from/to features, and can
                ' change which sorted fields remain Required.
                ComputeLocalParameters(cApFieldsSorted, m_ConfigNodeName, pMap, pFromFeature, pToFeature, aArcHydroLineLayer, pApLayer, sMsg, dSupportingData, dWshParams, m_sPath, "", messages, htParams, Nothing)

                ' At least one sorted field must still be Required, otherwise the function leaves
                ' before any edit session is opened.
                For Each fld In cApFieldsSorted.Values
                    If fld.Required Then
                        bAllRequiredLines = True
                        Exit For

                    End If
                Next

                If bAllRequiredLines = False Then
                    Exit Function
                End If

                ' All writes go through the editor on the feature class's own workspace, with one
                ' edit operation open at a time.
                aWS = CType(aFClass, IDataset).Workspace

                ApConfigWork.Editor.StartEditing(aWS)
                ApConfigWork.Editor.StartOperation()

                ' Continue is checked once per feature. When it is false, the cancellation text is
                ' written to exMessage and becomes the result.
                pTrackCancel = New CancelTrackerClass
                Dim lCounter As Integer = 0
                Dim bValueAdded As Boolean = False
                Dim lcount4store As Long = 0

                pFeature = aFCursor.NextFeature
                Do Until pFeature Is Nothing
                    If Not pTrackCancel Is Nothing Then
                        If Not (pTrackCancel.Continue) Then ' Test for interrupt by the user
                            exMessage = "Operation cancelled by the user."
                            Return exMessage
                        End If
                    End If

                    ' lCounter is 1-based, so progress reads like "Processing feature 3 of 120..."
                    ' with lCount from the selection.
                    lCounter += 1
                    bValueAdded = False

                    ApConfigWork.apProgMgr.SetMsg("Processing feature " & lCounter & " of " & lCount & "...")

                    ' The current feature must be stored before evaluation so the operators can
                    ' read it. A False result throws, and the Catch then stops editing without
                    ' saving the open operation.
                    dSupportingData.SetValue(pFeature, "LFEATURE")
                    If Not ExtractParams.ExtParametersByLine(ApConfigWork.apProgMgr, cApFieldsInputs, sec, dWshParams, dSupportingData) Then
                        Throw New Exception("Could not compute the line parameters for feature " & lCounter & ".")
                    End If

                    For Each fld In cApFieldsInputs.Values
                        ' An index below 0 means the field has not been resolved yet. It is looked
                        ' up on the first feature and reused for the rest.
                        If (fld.index) < 0 Then
                            fld.index = pFeature.Fields.FindField(fld.Name)
                        End If

                        ' Only indexes above 0 are written. Finding such a field is enough to mark
                        ' the feature for Store, even when its value is blank.
                        If fld.index > 0 Then
                            If bValueAdded = False Then
                                bValueAdded = True
                            End If


                            ' A blank value leaves the field untouched. A non-numeric value is
                            ' written as it is.
                            If Not (Trim(fld.value) = "") Then
                                Dim sOK As String
                                sOK = fld.value
                                If IsNumeric(sOK) Then
                                    Dim sFormat As String
                                    sFormat = ""

                                    Dim dParam As ApFramework.dCollection = fld.GetAdditionalParams("", ";", "=", False)
                                    If Not dParam Is Nothing Then
                                        sFormat = dParam.GetValueString("FORMAT", "")
                                    End If

                                    ' A numeric value is reformatted when the field has a FORMAT
                                    ' parameter. For example, "3.14159" with FORMAT "0.00" is
                                    ' written as "3.14".
                                    If Not (sFormat = "") Then  'format field content if find "format" in xml file
                                        sOK = Format(CDbl(sOK), sFormat)
                                    End If
                                End If
                                pFeature.Value(fld.index) = sOK
                            End If
                        End If
                    Next

                    ' Every 1000 stored features the operation and session are saved and reopened,
                    ' followed by a forced collection. With 2500 stored features, saves happen
                    ' after 1000 and 2000, and the last 500 are saved after the loop.
                    If bValueAdded = True Then
                        pFeature.Store()
                        lcount4store += 1

                        If lcount4store = 1000 Then
                            ApConfigWork.Editor.StopOperation("")
                            ApConfigWork.Editor.StopEditing(True)

                            ApConfigWork.Editor.StartEditing(aWS)
                            ApConfigWork.Editor.StartOperation()
                            lcount4store = 0
                            GC.Collect()
                            GC.WaitForPendingFinalizers()

                        End If
                    End If

                    pFeature = aFCursor.NextFeature()
                Loop

                ' Saves whatever remains of the last partial batch.
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(True) 'Save the edits


                ' Set to Nothing after release so the Finally block does not release the same
                ' cursor twice.
                If Not (aFCursor Is Nothing) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(aFCursor)
                    aFCursor = Nothing
                End If

                ComputeLineParameters = "Compute Line Parameters successfully completed!"

            End With
        Catch ex As Exception

            ' Only the open operation is discarded here. Batches already saved at the 1000-feature
            ' boundaries stay saved.
            If (ApConfigWork.Editor.EditState = esriEditState.esriStateEditing) Then  'Check to make sure that it is in an edit session
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If

            exMessage = ex.ToString
            ComputeLineParameters = ex.ToString


        Finally
            If Not pProgressDialog2 Is Nothing Then
                pProgressDialog2.HideDialog()
            End If
            pTrackCancel = Nothing
            pProgressDialog2 = Nothing

            ' The cursor, workspace and feature class are released on every exit path, including
            ' the cancellation return.
            If Not aFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(aFCursor)
                aFCursor = Nothing
            End If

            If Not aWS Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(aWS)
                aWS = Nothing
            End If

            If Not aFClass Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(aFClass)
                aFClass = Nothing
            End If

        End Try
    End Function

    ''' <summary>
    ''' Resets every field value to "" first, so a field with no WshParam stays blank and is skipped
    ''' by the caller. Then it evaluates each field's WshParam, found by Name, with the shared
    ''' supporting data. Any exception turns into a False result instead of propagating.
    ''' </summary>
    Public Shared Function ExtParametersByLine(pProgmgr As ApProgworkMgr, cApFields As PRIREFEN.ApFramework.ApFields, Optional strMsg As String = "", Optional dWshParams As dCollection = Nothing, Optional dSupportingData As dCollection = Nothing) As Boolean
        Dim pApField As ApField = Nothing

        Try

            For Each pApField In cApFields.Values
                pApField.Value = ""
            Next

            If Not (dWshParams Is Nothing) Then
                For Each pApField In cApFields.Values
                    Dim pWshParam As WshParam = DirectCast(dWshParams.GetValue(pApField.Name), WshParam)
                    If Not pWshParam Is Nothing Then
                        pWshParam.Evaluate(Nothing, cApFields, False, "", dSupportingData, Nothing, Nothing)
                    End If
                Next
            End If

            ExtParametersByLine = True

        Catch ex As Exception
            ExtParametersByLine = False

        Finally
            pApField = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns 20003 when m_sPath cannot be opened as a raster workspace. The other paths never
    ''' assign the result, so they return 0, and errors are reported through exMessage and sMessage.
    ''' </summary>
    Public Shared Function ComputePointParameters(ByVal ApLayers As ApFramework.ApLayers, ByVal m_sPath As String, ByVal m_ConfigNodeName As String, ByVal sTitle As String, ByVal bMap As Boolean, ByRef sMessage As String, ByRef exMessage As String, Optional ByVal cApFieldsSorted As PRIREFEN.ApFramework.ApFields = Nothing, Optional ByVal dataPath As String = "", Optional ByVal pMap As ESRI.ArcGIS.Carto.IMap = Nothing, Optional ByVal sCustomFunctionNode As String = "", Optional ByVal bSilent As Boolean = False, Optional ByRef htParams As System.Collections.Hashtable = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Long

        Dim pOutWS As IWorkspace = Nothing
        Dim pApLayerEx As ApLayer = Nothing
        Dim sMsg1 As String
        Dim sFieldNames As String
        Dim sMsgTotal As String
        Dim dSpParamValueKeys As dCollection = Nothing
        Dim sMsg As String
        Dim gpUtilities As IGPUtilities2
        Dim dSupportingData As dCollection

        Try
            With ApLayers

                Dim apUtils As New ApFramework.ApUtilsGen
                gpUtilities = New GPUtilitiesClass
                Dim dWshParams As New dCollection
                dSupportingData = New dCollection
                sMsg = ""

                ' An empty path skips this check entirely.
                If m_sPath <> "" Then
                    If apUtils.OpenRasterWorkspace(m_sPath) Is Nothing Then
                        exMessage = "Invalid datapath " + m_sPath + "."
                        Return 20003
                    End If
                End If

                ' The layer tagged "Point" is used without a null check. A missing tag is caught
                ' by the outer Catch.
                Dim pApLayer As ApLayer = .GetApLayerByTagName("Point")

                Dim pFLayer As IFeatureLayer = DirectCast(pApLayer.pLayer, IFeatureLayer)
                Dim pFeatureClass As IFeatureClass = pFLayer.FeatureClass

                Dim vHydroIDField As ApField = pApLayer.Fields.GetApFieldByTagName("HYDROID")

                Dim hydroIDIndex As Integer
                hydroIDIndex = pFeatureClass.FindField(vHydroIDField.Name)

                If Not cApFieldsSorted Is Nothing Then
                    For Each apField As ApField In cApFieldsSorted.Values
                        ' Builds a comma-joined list of the sorted field names, for example
                        ' "A,B,C".
                        If sFieldNames = "" Then
                            sFieldNames = apField.Name
                        Else
                            sFieldNames = sFieldNames & "," & apField.Name
                        End If
                    Next
                End If

                ' Reads the layer's current selection. bSelectedPoint tells ExecuteGPTool whether
                ' features are selected, and the set is refreshed only when it is non-empty.
                Dim pSSet As ISelectionSet = CType(pFLayer, IFeatureSelection).SelectionSet
                Dim lSelCount As Long = pSSet.Count

                pOutWS = RasterHelper.GetTempRasterWorkspace("")

                Dim bSelectedPoint As Boolean = False

                If lSelCount = 0 Then
                    bSelectedPoint = False
                Else
                    bSelectedPoint = True
                    pSSet.Refresh()
                End If

                ' Appends a trailing backslash so file names can be concatenated directly, for
                ' example "data" becomes "data\".
                If m_sPath <> "" Then
                    If Right(m_sPath, 1) <> "\" Then
                        m_sPath = m_sPath & "\"
                    End If
                End If

                ' Gets no from/to features, and dSpParamValueKeys is still Nothing at this point.
                ComputeLocalParameters(cApFieldsSorted, m_ConfigNodeName, pMap, Nothing, Nothing, pApLayer, pApLayerEx, sMsg1, dSupportingData, dSpParamValueKeys, m_sPath, "", messages, htParams, Nothing)

                ApConfigWork.apProgMgr.SetMsg("Calling geoprocessing tool for each parameter...")

                ' Each required field gets its own geoprocessing call. A result other than 1
                ' copies "MSG" from the supporting data into sMsg, replacing any earlier message.
                For Each fld As ApField In cApFieldsSorted.Values
                    If fld.Required Then
                        ApConfigWork.apProgMgr.SetMsg("Calling geoprocessing tool for  " & fld.Name)
                        Try
                            ' Start ticks are passed to GetDSMsg with 10000000, the number of .NET
                            ' ticks in one second, and the unit "s". Each entry reads "TagName :
                            ' dt=..." followed by the tool's own message on a new line.
                            Dim dTime As Long = Date.Now.Ticks
                            Dim sMsgPrc1 As String = ""
                            If ApHydro.ArcHydroOp.ExecuteGPTool(fld, pFLayer, dSupportingData, False, bSelectedPoint, sMsgPrc1, True, Nothing, "GridID") <> 1 Then
                                sMsg = dSupportingData.GetValueString("MSG", "")
                            End If
                            If sMsgTotal = "" Then
                                sMsgTotal = fld.TagName & " : dt=" & ApConfigBasic.GetDSMsg(dTime, -1, 10000000, "0", "s") & vbCrLf & sMsgPrc1
                            Else
                                sMsgTotal = sMsgTotal & vbCrLf & fld.TagName & " : dt=" & ApConfigBasic.GetDSMsg(dTime, -1, 10000000, "0", "s") & vbCrLf & sMsgPrc1
                            End If

                        Catch ex As Exception

                        End Try
                    End If
                Next


            End With
        Catch ex As Exception
            ' Any outer failure records the exception text and asks the geoprocessing utilities to
            ' clean up the edit session.
            exMessage = ex.ToString
            gpUtilities.CleanupEditSession(True)

        Finally
            ' The last tool message is appended to the caller's sMessage on a new line, or becomes
            ' sMessage when it was empty.
            If sMessage = "" Then
                sMessage = sMsg
            Else
                sMessage = sMessage & vbCrLf & sMsg
            End If

            dSpParamValueKeys = Nothing
            dSupportingData = Nothing
        End Try
    End Function


End Class
