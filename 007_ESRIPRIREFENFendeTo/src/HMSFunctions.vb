' Helper routines for an ArcGIS desktop extension: naming and deleting graphics elements,
' splitting strings, building polygon elements, and filling attributes in bulk inside edit
' sessions, plus geometry simplify and dissolve. The attribute routines fill HYDROID from
' pre-generated unique IDs, copy each catchment's HydroID into its own DRAINID and into the
' drainage line with the matching grid code, and set each reach's NEXTDOWNID from node
' connectivity. They share one pattern: find the field indexes, start an edit session on the
' target workspace through the shared ApConfigWork.Editor, walk a cursor with a status-bar
' progressor and a CancelTracker, then stop editing, saving only when the whole loop finished.
' Each returns a message string through the errorhandler label, and on success that string is left
' unset. CallPopulateHydroIDGridID must run the ID generation before PopulateHydroIDGridID
' consumes the array.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor 'Needed only if working with the ArcGIS Editor in the project
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.FendeTo.ApFunctions
Imports System.Math
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Partial Public Class HMSFunctions
    Inherits ApFunctions

    Const K_RIVORG As String = "RIVPROG"
    Const K_RIVERDOWN As String = "RIVERDOWN"
    Const K_RIVERUP As String = "RIVERUP"
    Const K_POINT2RIVER As String = "POINT2RIVER"
    Const K_RIVEREXT As String = "RIVEREXT"
    ''' <summary>
    ''' Walks the whole graphics container and deletes every element whose IElementProperties name
    ''' matches sName, ignoring case; any failure, including an element that does not support
    ''' IElementProperties, ends in an information message box.
    ''' </summary>
    Function DeleteElementsByName(ByVal pGraphContainer As IGraphicsContainer, ByVal sName As String)
        Try
            pGraphContainer.Reset()
            Dim pElement As IElement = pGraphContainer.Next
            Dim pEleProp As IElementProperties
            Do While Not pElement Is Nothing

                pEleProp = pElement
                ' UCase on both sides makes the match case-insensitive, so "Basin" deletes an
                ' element named "BASIN".
                If UCase(pEleProp.Name) = UCase(sName) Then
                    pGraphContainer.DeleteElement(pElement)
                    ' Deleting changes the container under the enumerator, so enumeration restarts
                    ' from the first element; the already-checked elements are scanned again, but
                    ' no match is skipped.
                    pGraphContainer.Reset()
                End If
                pElement = pGraphContainer.Next
            Loop
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "DeleteElementsByName")
        End Try
    End Function
    ''' <summary>
    ''' Stores sName on the element through IElementProperties, which is the same name
    ''' DeleteElementsByName later compares against.
    ''' </summary>
    Function SetElementName(ByVal pElement As IElement, ByVal sName As String)
        On Error GoTo errorhandler
        Dim pEleProp As IElementProperties
        pEleProp = pElement
        pEleProp.Name = sName
        Exit Function
errorhandler:
        MsgBox("error" & Err.Description)
    End Function
    ''' <summary>
    ''' Splits strIn on a token of any length into a zero-based strArray and returns the number of
    ''' pieces. Each leading token gives an empty piece, and a trailing token gives an empty last
    ''' piece. Example with token ",": ",,a,b" gives {"", "", "a", "b"} and returns 4, "a," gives
    ''' {"a", ""}, and an empty strIn gives {""} and returns 1.
    ''' </summary>
    Public Function StringParser(ByVal strIn As String, ByVal strToken As String, ByRef strArray() As String) As Integer
        Dim coll As New Collection
        Dim j As Integer
        Dim i As Integer
        Dim k As Integer
        Dim strLeft As String
        Dim strTmp As String
        Dim lLen As Integer
        ' The token must have at least one character: with length zero, Mid(strTmp, 1, 0) equals
        ' the empty token and the leading-token loop never ends.
        lLen = Len(strToken)
        If coll.Count > 0 Then
            For j = coll.Count To 1
                coll.Remove(j)
            Next j
        End If

        j = 0
        strTmp = strIn
        'removes all the initial instances of the token
        Do While Mid(strTmp, 1, lLen) = strToken
            j = j + 1
            coll.Add("", j)
            strTmp = Right(strTmp, Len(strTmp) - lLen)
        Loop
        ' InStr is 1-based, so a token at the very start of strTmp gives 1 and an empty piece, and
        ' 0 means no token is left.
        i = InStr(strTmp, strToken)
        Do While i > 0
            j = j + 1
            ' The original length is never smaller than strTmp's, so the Mid below simply takes
            ' everything after the token up to the end.
            k = Len(strIn)
            strLeft = Mid(strTmp, 1, i - 1)
            coll.Add(strLeft, j)
            ' Keeps the text after the token; for strTmp "a,b" with i = 2 and a one-character
            ' token this is "b".
            strTmp = Mid(strTmp, i + lLen, k - i - lLen + 1)
            i = InStr(strTmp, strToken)
        Loop
        j = j + 1
        ' Whatever follows the last token is always added as the final piece, even when it is
        ' empty.
        coll.Add(strTmp, j)
        ' The caller's array is replaced with exactly j slots, and they are filled in the order
        ' the pieces were added.
        ReDim strArray(0 To j - 1)
        For i = 1 To j
            strArray(i - 1) = coll.Item(i)
        Next i
        StringParser = j
        coll = Nothing

    End Function
    ''' <summary>
    ''' Builds a PolygonElement for ppolygon whose fill symbol uses the given fill style and colour,
    ''' and whose outline is a simple line symbol with the given style, width and colour. On any
    ''' error it shows a message box and returns Nothing.
    ''' </summary>
    Public Function CreatePolygonElement( _
    ByVal ppolygon As IGeometry, _
   ByVal lOutLineStyle As esriSimpleLineStyle, _
   ByVal lOutLineWidth As Double, _
   ByVal pColorOutLine As IRgbColor, _
    ByVal lFillStyle As esriSimpleFillStyle, _
    ByVal pColorFill As IRgbColor) As IPolygonElement
        On Error GoTo errorhandler
        Dim pPolyElement As IElement
        Dim pFillPolyele As IFillShapeElement
        Dim pNewPolyelement As IPolygonElement
        Dim pLineSymbol As ILineSymbol
        Dim pFillSymbol As ISimpleFillSymbol
        Dim pSimpleLineSym As ISimpleLineSymbol

        pSimpleLineSym = New SimpleLineSymbol

        pSimpleLineSym.Width = lOutLineWidth
        pSimpleLineSym.Style = lOutLineStyle
        pSimpleLineSym.Color = pColorOutLine
        pLineSymbol = pSimpleLineSym

        pFillSymbol = New SimpleFillSymbol
        pFillSymbol.Style = lFillStyle
        pFillSymbol.Color = pColorFill
        ' Attaching the line symbol as the fill symbol's outline is what gives the drawn polygon
        ' its border.
        pFillSymbol.Outline = pLineSymbol

        pNewPolyelement = New ESRI.ArcGIS.Carto.PolygonElement
        pFillPolyele = pNewPolyelement
        pFillPolyele.Symbol = pFillSymbol
        pPolyElement = pNewPolyelement
        pPolyElement.Geometry = ppolygon
        ' The IElement reference is returned as IPolygonElement by interface cast; it is the same
        ' element object that pNewPolyelement referred to.
        CreatePolygonElement = pPolyElement
        ' Clearing the locals only drops these references; the element returned to the caller
        ' keeps its geometry and symbol.
        pNewPolyelement = Nothing
        pPolyElement = Nothing
        pLineSymbol = Nothing
        pFillSymbol = Nothing

        Exit Function
errorhandler:

        MsgBox("Failed in calling CreatePolygonElement:" & Err.Description)
    End Function
    ''' <summary>
    ''' Counts every row of the layer's feature class, asks ApUIDGen for that many HYDROID values,
    ''' and passes the array and count to PopulateHydroIDGridID. That method's message is returned,
    ''' or the full exception text if anything here throws.
    ''' </summary>
    Public Function CallPopulateHydroIDGridID(ByRef pApp As IApplication, ByRef oApLayer As ApLayer, ByVal sGridCode As String) As String
        Dim lTotalRecs As Long
        Dim pEditor As IEditor
        Dim pIDArray() As Double
        Dim pFcursor As IFeatureCursor
        Dim pFLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pTableWshed As ITable
        Dim pUIDGen As ApUIDGen
        Try
            Dim pHS As New HMSConfig
            pUIDGen = New ApUIDGen
            'get the hydroid to be populated
            pFLayer = oApLayer.pLayer
            pFeatureClass = pFLayer.FeatureClass
            pTableWshed = pFeatureClass
            ' RowCount with no filter counts all rows, which is the same set the unfiltered cursor
            ' in PopulateHydroIDGridID walks, so each feature has one ID.
            lTotalRecs = pTableWshed.RowCount(Nothing)
            If Not pUIDGen Is Nothing Then
                ' The array starts with two slots, but PopulateHydroIDGridID reads indexes up to
                ' lTotalRecs - 1, so GetUniqueIDs has to leave at least lTotalRecs values in it.
                ReDim pIDArray(1)
                pUIDGen.GetUniqueIDs(oApLayer.Name, pFeatureClass, lTotalRecs, pIDArray, "HYDROID", "", "")
            End If
            Dim sTmp As String = PopulateHydroIDGridID(pApp, oApLayer, sGridCode, pIDArray, lTotalRecs)
            CallPopulateHydroIDGridID = sTmp
        Catch ex As Exception
            CallPopulateHydroIDGridID = ex.ToString
        Finally
            If Not pIDArray Is Nothing Then
                pIDArray = Nothing
            End If
            If Not pUIDGen Is Nothing Then
                pUIDGen = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes dArray into the HYDROID field of every feature in cursor order inside an edit
    ''' session, and saves the edits only if the loop ran to the end. It returns strMsg, which is
    ''' unset on success and holds the reason otherwise.
    ''' </summary>
    Public Function PopulateHydroIDGridID(ByRef pApp As IApplication, ByRef oLayer As ApLayer, ByVal sGridCode As String, ByRef dArray() As Double, ByVal lCount As Long) As String

        Dim bok As Boolean
        Dim pEditor As IEditor
        Dim pFcursor As IFeatureCursor
        Dim pProgressStep As IStepProgressor
        Dim strMsg As String

        Dim pUtils As New ApUtilsGen
        Dim pMX As IMouseCursor
        Dim pHS As New HMSConfig
        Dim idxHydroid As Integer
        Dim idxGridCode As Integer
        Dim j As Long
        Dim pDataset As IDataset
        Dim pFeature As IFeature
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureLayer As IFeatureLayer
        Dim pStatusBar As IStatusBar
        Dim pWorkspace As IWorkspace
        Dim i As Integer
        Dim pTrackCancel As ITrackCancel
        Dim bStartedEdit As Boolean = False
        Try
            'make sure that we are editing the workspace
            pEditor = ApConfigWork.Editor

            pFeatureLayer = oLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            pDataset = pFeatureClass
            pWorkspace = pDataset.Workspace
            pStatusBar = pApp.StatusBar
            pProgressStep = pStatusBar.ProgressBar
            pProgressStep.Show()
            ' With an empty feature class, the progressor range is left as it was.
            If lCount > 0 Then
                pProgressStep.MaxRange = lCount
                pProgressStep.MinRange = 0
                pProgressStep.StepValue = 1
                pProgressStep.Position = 0
            End If
            pProgressStep.Message = "Assigning HydroID for  " & pFeatureClass.AliasName
            pMX = New MouseCursorClass()
            pMX.SetCursor(2)
            pApp.StatusBar.Message(0) = "Assigning HydroID .."

            idxHydroid = pFeatureClass.FindField("HYDROID")
            ' A missing field jumps to errorhandler before editing starts, so bStartedEdit stays
            ' False and the Finally block does not touch the editor.
            If idxHydroid < 0 Then
                j = 20002
                strMsg = "HYDROID could not be found"
                GoTo errorhandler
            End If

            'we are Ok, let's start editing here
            pUtils.Try2RegisterAsVersioned(pDataset, True)
            pEditor.StartEditing(pWorkspace)
            pEditor.StartOperation()
            ' This flag makes sure the Finally block stops only an edit session that this method
            ' started.
            bStartedEdit = True
            'let's open the features and roll thru them
            pFcursor = pFeatureClass.Search(Nothing, False)
            pFeature = pFcursor.NextFeature
            ' lCount is reused here as the zero-based index into dArray, so the first feature gets
            ' dArray(0) and the third gets dArray(2).
            lCount = 0
            pTrackCancel = New CancelTracker
            Do While Not pFeature Is Nothing
                ' Leaving on cancel still runs Finally with bok False, so StopEditing(False)
                ' discards every HydroID stored so far, and the message is returned.
                If Not pTrackCancel.Continue() Then
                    strMsg = "Assigning HydroID was cancelled"
                    GoTo errorhandler
                End If
                pFeature.Value(idxHydroid) = dArray(lCount)
                pFeature.Store()
                pFeature = pFcursor.NextFeature
                pProgressStep.Step()
                lCount = lCount + 1
                pProgressStep.Message = "Assigning HydroID " & lCount & ".. Hit Esc to Cancel"
            Loop

            i = 0

            ' bok becomes True only after the last feature is stored, and the Finally block passes
            ' it to StopEditing, so the edits are saved only when the whole loop completes.
            bok = True
            pProgressStep.Hide()
        Catch ex As Exception
            bok = False
            strMsg = ex.Message
        Finally
            ' dArray is passed ByRef, so this also clears the caller's array variable.
            dArray = Nothing
            If Not pFcursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFcursor)
            End If
            pFcursor = Nothing
            If Not pEditor Is Nothing Then
                ' The editor can already have left the editing state, so StopOperation and
                ' StopEditing are called only while it is still editing.
                If bStartedEdit AndAlso pEditor.EditState = esriEditState.esriStateEditing Then
                    pEditor.StopOperation("HydroIDGridID")
                    pEditor.StopEditing(bok)
                End If
            End If
            If Not pProgressStep Is Nothing Then
                pProgressStep.Hide()
            End If
            If Not pFcursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFcursor)
            End If
            pFcursor = Nothing
        End Try
errorhandler:
        ' Both the early GoTo jumps and the normal path after the Try block end here, so this is
        ' the only place the result is set.
        PopulateHydroIDGridID = strMsg
    End Function

    ''' <summary>
    ''' For each catchment, copies its HYDROID into its own DRAINID. It then finds the first
    ''' drainage line whose GRID_CODE equals the catchment's GRIDCODE and writes the same HydroID
    ''' into that line's DRAINID. All edits are made in one operation on the drainage-line workspace
    ''' and are saved only when every catchment has been processed.
    ''' </summary>
    Public Function PopulateDrainID(ByRef pApp As IApplication, ByRef oWshLayer As ApLayer, ByRef oDrainageLineLayer As ApLayer) As String
        'we will browse the entire wsh layer looking for
        'catchment elements (areas) 
        Dim pEditor As IEditor
        Dim pProgressStep As IStepProgressor
        Dim bDrainIDMatch As Boolean
        Dim strMsg As String
        Dim pRivFCursor As IFeatureCursor
        Try
            Dim pUtils As New ApUtilsGen
            Dim pMX As IMouseCursor
            Dim pHS As New HMSConfig
            Dim lRowCount As Long
            Dim idxHydroid As Integer
            Dim idxGridCodeRIV As Integer
            Dim idxDrainIDRIV As Integer
            Dim idxGridCodeWSH As Integer
            Dim idxDrainIDWSH As Integer
            Dim lErr As Long
            Dim pQryFltRiv As IQueryFilter
            Dim pDatasetRiv As IDataset
            Dim pFeatureRiv As IFeature
            Dim pFeatureWsh As IFeature
            Dim pFeatureClassWsh As IFeatureClass
            Dim pFeatureClassRiv As IFeatureClass
            Dim pFeatureLayerWsh As IFeatureLayer
            Dim pFeatureLayerRiv As IFeatureLayer
            Dim pFCursor As IFeatureCursor
            Dim pQueryFilter As IQueryFilter
            Dim pStatusBar As IStatusBar
            Dim pTableWshed As ITable
            Dim pWorkspace As IWorkspace
            Dim pWorkspaceRiv As IWorkspace
            Dim i As Integer
            Dim pTrackCancel As ITrackCancel
            'get the hydroid to be populated
            pFeatureLayerWsh = oWshLayer.pLayer
            pFeatureClassWsh = pFeatureLayerWsh.FeatureClass
            pFeatureLayerRiv = oDrainageLineLayer.pLayer
            pFeatureClassRiv = pFeatureLayerRiv.FeatureClass
            pTableWshed = pFeatureClassWsh
            lRowCount = pTableWshed.RowCount(Nothing)

            'nnow let's start the actual processing
            ' let's check fields needed for this operation
            pEditor = ApConfigWork.Editor
            pDatasetRiv = pFeatureClassRiv
            pWorkspaceRiv = pDatasetRiv.Workspace
            'Deal with the progress bar
            pStatusBar = pApp.StatusBar
            pProgressStep = pStatusBar.ProgressBar
            pProgressStep.Show()
            If lRowCount > 0 Then
                pProgressStep.MaxRange = lRowCount
                pProgressStep.MinRange = 0
                pProgressStep.StepValue = 1
                pProgressStep.Position = 0
            End If

            pProgressStep.Message = "Assigning DrainID for  " & oWshLayer.Name & " and " & oDrainageLineLayer.Name
            pMX = New MouseCursorClass()
            pMX.SetCursor(2)
            pApp.StatusBar.Message(0) = "Assigning DrainID for  " & oWshLayer.Name & " and " & oDrainageLineLayer.Name
            ' checking fields for the layer to be processed(wshed)
            idxDrainIDWSH = pFeatureClassWsh.FindField("DRAINID")
            If idxDrainIDWSH < 0 Then
                lErr = 20002
                strMsg = "DrainID could not be found"
                GoTo errorhandler
            End If

            'checking fields for the layer to be processed(riv)
            idxDrainIDRIV = pFeatureClassRiv.FindField("DRAINID")
            If idxDrainIDRIV < 0 Then
                lErr = 20002
                strMsg = "DrainID could not be found"
                GoTo errorhandler
            End If

            idxGridCodeWSH = pFeatureClassWsh.FindField("GRIDCODE")
            If idxGridCodeWSH < 0 Then
                lErr = 20002
                strMsg = "GridID could not be found"
                GoTo errorhandler
            End If
            'checking fields for the layer to be processed(riv)
            idxGridCodeRIV = pFeatureClassRiv.FindField("GRID_CODE")
            If idxGridCodeRIV < 0 Then
                lErr = 20002
                strMsg = "GridID could not be found"
                GoTo errorhandler
            End If
            'WSH - lookup field
            idxHydroid = pFeatureClassWsh.FindField("HYDROID")
            If idxHydroid < 0 Then
                lErr = 20002
                strMsg = "HYDROID could not be found"
                GoTo errorhandler
            End If
            'ok fields are here, we are continuing
            pUtils.Try2RegisterAsVersioned(pDatasetRiv, True)
            pEditor.StartEditing(pWorkspaceRiv)
            pEditor.StartOperation()


            'done with checks, lets start processing records
            pFCursor = pFeatureClassWsh.Search(Nothing, False)
            pFeatureWsh = pFCursor.NextFeature

            lRowCount = 0
            pTrackCancel = New CancelTracker
            Do Until pFeatureWsh Is Nothing
                ' A cancel discards the whole operation before jumping out; the Finally block
                ' still hides the progressor.
                If Not pTrackCancel.Continue() Then
                    lErr = 20000
                    strMsg = "Operation cancelled by the user!"
                    pEditor.StopOperation("DrainID")
                    pEditor.StopEditing(False)
                    GoTo errorhandler
                End If

                'drain id
                pFeatureWsh.Value(idxDrainIDWSH) = pFeatureWsh.Value(idxHydroid)
                pFeatureWsh.Store()
                'search in the riv layer
                Dim pval As Object = pFeatureWsh.Value(idxGridCodeWSH)
                ' A catchment with a null grid code aborts the whole run and discards every edit
                ' made so far, including the DrainIDs already stored.
                If IsDBNull(pval) Then
                    lErr = 20003
                    strMsg = "Null value found for GRIDCODE"
                    pEditor.StopOperation("DrainID")
                    pEditor.StopEditing(False)
                    GoTo errorhandler
                End If

                pQryFltRiv = New QueryFilter
                ' The value is concatenated unquoted, so it is compared as a number; a GRIDCODE of
                ' 17 gives "GRID_CODE = 17".
                pQryFltRiv.WhereClause = "GRID_CODE = " & pval
                pRivFCursor = pFeatureClassRiv.Search(pQryFltRiv, False)
                pFeatureRiv = pRivFCursor.NextFeature
                ' Only the first drainage line the cursor returns is updated; other lines with the
                ' same grid code keep their DrainID, and if no line matches, only the catchment is
                ' updated.
                If Not pFeatureRiv Is Nothing Then
                    pFeatureRiv.Value(idxDrainIDRIV) = pFeatureWsh.Value(idxHydroid)
                    pFeatureRiv.Store()
                End If
                ' Each per-catchment cursor is released before the next search, so at most one
                ' such cursor is open at a time.
                If Not pRivFCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pRivFCursor)
                    pRivFCursor = Nothing
                End If

                pFeatureWsh = pFCursor.NextFeature
                pProgressStep.Step()
                lRowCount = lRowCount + 1

                pProgressStep.Message = "Assigning DrainID " & lRowCount & ".. Hit Esc to Cancel"
            Loop
            pFeatureClassWsh = Nothing
            pFeatureClassRiv = Nothing
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
            End If
            pFCursor = Nothing
            If Not pRivFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRivFCursor)
            End If
            pRivFCursor = Nothing
            ' The edits are saved only here, after the loop has covered every catchment.
            pEditor.StopOperation("DrainID")
            pEditor.StopEditing(True)
            pProgressStep.Hide()
        Catch ex As Exception
            ' An exception rolls back the session if it is still open, and the exception message
            ' is returned.
            If pEditor.EditState = esriEditState.esriStateEditing Then

                pEditor.StopOperation("DrainID")
                pEditor.StopEditing(False)
            End If

            strMsg = ex.Message
        Finally
            If Not pProgressStep Is Nothing Then
                pProgressStep.Hide()
            End If
        End Try
errorhandler:
        PopulateDrainID = strMsg
    End Function
    ''' <summary>
    ''' Links each river reach to the reach downstream of it. A reach's NEXTDOWNID is set to the
    ''' HydroID of a reach whose FROM_NODE equals this reach's TO_NODE, or to -1 when no reach
    ''' starts there. The HydroID and NextDownID field names are looked up by tag through the
    ''' layer's ApField list, while FROM_NODE and TO_NODE are fixed names.
    ''' </summary>
    Public Function FindNextDownstreamIDSameFCWk(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef oRivlayer As ApLayer, ByVal sTitle As String) As String
        Dim pProgressStep As IStepProgressor
        Dim strMsg As String
        Dim pEditor As IEditor
        Dim pFcursor As IFeatureCursor
        Dim pQryCursor As IFeatureCursor

        Try
            Dim pMX As IMouseCursor
            pMX = New MouseCursorClass
            Dim pHS As New HMSConfig
            Dim bIsNull1 As Boolean
            Dim bIsNull2 As Boolean
            Dim idxFNode As Integer
            Dim idxTNode As Integer
            Dim i As Integer
            Dim idxHydroid As Integer
            Dim idxNextDownID As Integer
            Dim iCount As Long
            Dim j As Long
            Dim pQueryFilter As IQueryFilter
            Dim pFeature As IFeature
            Dim pFeatureRiv As IFeature
            Dim pFeatureClassWsh As IFeatureClass
            Dim pFeatureLayerRiv As IFeatureLayer
            Dim pRowCount As Long
            Dim pFApHydroIDRs As ApField
            Dim pFApNextDownstrmRs As ApField
            Dim pStatusBar As IStatusBar
            Dim pTableWshed As ITable
            Dim pDataset As IDataset
            Dim pWorkspace As IWorkspace
            Dim pTrackCancel As ITrackCancel
            Dim pUtils As New ApUtilsGen
            'get the hydroid to be populated
            Dim pProgMgr As ApProgworkMgr
            pProgMgr = ApConfigWork.apProgMgr
            pEditor = ApConfigWork.Editor
            pFeatureLayerRiv = oRivlayer.pLayer
            pFeatureClassWsh = pFeatureLayerRiv.FeatureClass
            pFApHydroIDRs = oRivlayer.Fields.GetApFieldByTagName("HYDROID")
            pFApNextDownstrmRs = oRivlayer.Fields.GetApFieldByTagName("NEXTDOWNID")
            ' let's check fields needed for this operation
            'HydroID - lookup field
            If pFApHydroIDRs Is Nothing Or pFApNextDownstrmRs Is Nothing Then
                strMsg = "Problem with the field definition,Operation cancelled!"
                GoTo errorhandler
            End If

            idxFNode = pFeatureClassWsh.FindField("FROM_NODE")
            idxTNode = pFeatureClassWsh.FindField("TO_NODE")
            idxHydroid = pFeatureClassWsh.FindField(pFApHydroIDRs.Name)
            idxNextDownID = pFeatureClassWsh.FindField(pFApNextDownstrmRs.Name)
            If idxFNode < 0 Or idxTNode < 0 Or idxHydroid < 0 Or idxNextDownID < 0 Then
                strMsg = "Problem with the field definition,Operation cancelled!"
                GoTo errorhandler
            End If
            'Deal with the progress bar

            pStatusBar = pApp.StatusBar
            pProgressStep = pStatusBar.ProgressBar
            pProgressStep.Show()
            pTableWshed = pFeatureClassWsh
            pRowCount = pTableWshed.RowCount(Nothing)
            If pRowCount > 0 Then
                pProgressStep.MaxRange = pRowCount
                pProgressStep.MinRange = 0
                pProgressStep.Message = "Finding next down."
                pProgressStep.StepValue = 1
                pProgressStep.Position = 0
            End If

            pProgressStep.Message = "Finding next downstream for  " & pFeatureClassWsh.AliasName
            pDataset = pFeatureClassWsh
            pWorkspace = pDataset.Workspace
            pEditor.StartEditing(pWorkspace)
            pEditor.StartOperation()
            pFcursor = pFeatureClassWsh.Search(Nothing, False)
            pFeature = pFcursor.NextFeature
            pMX.SetCursor(2)
            pApp.StatusBar.Message(0) = "Finding the next downstream .."

            j = 0
            pTrackCancel = New CancelTracker
            Do While Not pFeature Is Nothing
                ' A cancel discards all edits and returns at once; the Finally block still
                ' releases the cursors and hides the progressor.
                If Not pTrackCancel.Continue() Then
                    pEditor.StopOperation("NEXTDOWN")
                    pEditor.StopEditing(False)
                    FindNextDownstreamIDSameFCWk = "Operation cancelled by the user!"
                    Exit Function
                End If
                j = j + 1
                Dim vfval As Object = pFeature.Value(idxFNode)
                Dim vtval As Object = pFeature.Value(idxTNode)
                bIsNull1 = IsDBNull(vfval)
                bIsNull2 = IsDBNull(vtval)
                ' A null FROM_NODE or TO_NODE on any reach aborts the run and discards every
                ' NextDownID stored so far.
                If bIsNull1 Or bIsNull2 Then
                    strMsg = "Null value found,Operation cancelled!"
                    pEditor.StopOperation("NEXTDOWN")
                    pEditor.StopEditing(False)
                    GoTo errorhandler
                End If

                pQueryFilter = New QueryFilter
                ' For a reach with TO_NODE 12, this finds reaches with FROM_NODE = 12. When
                ' several reaches start at that node, only the first returned is used.
                pQueryFilter.WhereClause = "FROM_NODE = " & vtval & ""
                pQryCursor = pFeatureClassWsh.Search(pQueryFilter, False)
                pFeatureRiv = pQryCursor.NextFeature
                If Not pFeatureRiv Is Nothing Then
                    pFeature.Value(idxNextDownID) = pFeatureRiv.Value(idxHydroid)
                    pFeature.Store()
                Else
                    ' the outlet has no NextDowns'
                    pFeature.Value(idxNextDownID) = -1
                    pFeature.Store()
                End If
                If Not pQryCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pQryCursor)
                    pQryCursor = Nothing
                End If
                pFeature = pFcursor.NextFeature
                pProgressStep.Step()
                pProgressStep.Message = "Finding downstream " & j & ".. Hit Esc to Cancel"
            Loop

            ' The edits are saved only after every reach has been given a NextDownID.
            pEditor.StopOperation("NEXTDOWN")
            pEditor.StopEditing(True)
            pProgressStep.Hide()
        Catch ex As Exception
            strMsg = ex.ToString
            ' An exception returns the full exception text and rolls back the open session.
            If pEditor.EditState = esriEditState.esriStateEditing Then

                pEditor.StopOperation("FNODE/TNODE")
                pEditor.StopEditing(False)
            End If

        Finally

            'clean-up stuff
            If Not pFcursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFcursor)
                pFcursor = Nothing
            End If
            If Not pQryCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pQryCursor)
                pQryCursor = Nothing
            End If
            If Not pProgressStep Is Nothing Then
                pProgressStep.Hide()
            End If
        End Try
errorhandler:
        FindNextDownstreamIDSameFCWk = strMsg
    End Function
    ''' <summary>
    ''' Simplifies a geometry in three passes. The first pass runs with the spatial reference's xy
    ''' units divided by nFactor, and the two later passes run after the original units are
    ''' restored. A negative nFactor becomes 100 and zero leaves the spatial reference unchanged.
    ''' Example: with units 1000 and the default factor, the first Simplify runs at 10.
    ''' </summary>
    Public Shared Function SimplifyGeometry(ByVal inGeom As IGeometry, ByVal nFactor As Double) As IGeometry
        Dim dXOrig, dYOrig, dTolerance, dNewTolerance As Double
        Dim pSpatialRef As ISpatialReference = Nothing
        Try
            If (nFactor < 0) Then
                nFactor = 100.0
            End If
            If (nFactor <> 0) Then
                pSpatialRef = inGeom.SpatialReference
                ' The change is made on the spatial reference object the geometry returns and is
                ' undone below after the first Simplify.
                pSpatialRef.GetFalseOriginAndUnits(dXOrig, dYOrig, dTolerance)
                dNewTolerance = dTolerance / nFactor
                pSpatialRef.SetFalseOriginAndUnits(dXOrig, dYOrig, dNewTolerance)
            End If

            Dim pTopoOP As ESRI.ArcGIS.Geometry.ITopologicalOperator2
            pTopoOP = inGeom

            Dim pGeomArea As IArea
            ' This cast requires the geometry to support IArea, so a geometry without area fails
            ' here and goes to the Catch with the units already reduced.
            pGeomArea = pTopoOP
            ' Clearing IsKnownSimple before each pass makes Simplify actually process the geometry
            ' instead of trusting the flag.
            pTopoOP.IsKnownSimple = False
            pTopoOP.Simplify()
            If (nFactor <> 0) Then
                pSpatialRef.SetFalseOriginAndUnits(dXOrig, dYOrig, dTolerance)
            End If
            pTopoOP.IsKnownSimple = False
            pTopoOP.Simplify()
            pTopoOP.IsKnownSimple = False
            pTopoOP.Simplify()
            SimplifyGeometry = pTopoOP
        Catch ex As Exception
            ' On any failure the original units are put back and the input geometry is returned
            ' as it stands, and it may already have been partly simplified.
            If pSpatialRef IsNot Nothing AndAlso dTolerance <> 0 Then pSpatialRef.SetFalseOriginAndUnits(dXOrig, dYOrig, dTolerance)
            SimplifyGeometry = inGeom
        End Try
    End Function
    ''' <summary>
    ''' Uses the default factor of 100 for the first pass.
    ''' </summary>
    Public Shared Function SimplifyGeometry(ByVal inGeom As IGeometry) As IGeometry
        SimplifyGeometry = SimplifyGeometry(inGeom, 100)
    End Function
    ''' <summary>
    ''' Dissolves all rows of pLayer on dissolveField with the given summary fields into a new
    ''' simple feature class named sOutputName at pWS's path. The new class takes the input's shape
    ''' field name and shape type, and it is returned wrapped in a new FeatureLayer named with its
    ''' alias. Any error shows a message box and returns Nothing.
    ''' </summary>
    Public Shared Function DissolveFeatures(ByVal pLayer As IFeatureLayer, ByVal pWS As IWorkspace, ByVal dissolveField As String, ByVal SummaryFields As String, ByVal sOutputName As String) As IFeatureLayer
        On Error GoTo errorhandler
        Dim pBasicGeoProc As IBasicGeoprocessor

        Dim pInputTable As ITable
        Dim pMemoryTable As ITable
        Dim plgDissolvedFeatures As IFeatureLayer
        Dim pDataSetName As IDatasetName
        Dim pFeatureClassName As IFeatureClassName
        Dim pFeatureClass As IFeatureClass
        Dim pMemoryFc As IFeatureClass

        ' Exit early if the input feature layer is not on disk

        pInputTable = pLayer
        pFeatureClass = pLayer.FeatureClass
        If (pInputTable Is Nothing) Then
            DissolveFeatures = Nothing
            Exit Function
        End If

        ' Create feature class name
        pFeatureClassName = New FeatureClassName
        With pFeatureClassName
            .FeatureType = esriFeatureType.esriFTSimple
            .ShapeFieldName = pFeatureClass.ShapeFieldName
            .ShapeType = pFeatureClass.ShapeType
        End With

        ' Create workspace name
        Dim pWSName As IWorkspaceName
        pWSName = New WorkspaceName
        ' The factory ProgID follows the workspace type (and .gdb path) of pWS, so the output is created with
        ' a matching factory at pWS.PathName.
        If (pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriLocalDatabaseWorkspace) Then
            pWSName.WorkspaceFactoryProgID = If(LCase(pWS.PathName).EndsWith(".gdb"), "esriDataSourcesGDB.FileGDBWorkspaceFactory", "esriCore.AccessWorkspaceFactory")

        End If
        If (pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriFileSystemWorkspace) Then
            pWSName.WorkspaceFactoryProgID = "esriCore.ShapefileWorkspaceFactory"

        End If
        If (pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace) Then
            pWSName.WorkspaceFactoryProgID = "esriCore.SdeWorkspaceFactory"

        End If
        ' Only the path comes from pWS; when none of the three workspace types matches, no factory
        ' ProgID is set.
        pWSName.PathName = pWS.PathName

        ' Create dataset name
        pDataSetName = pFeatureClassName
        pDataSetName.Name = sOutputName
        pDataSetName.WorkspaceName = pWSName

        ' Perform the dissolve
        pBasicGeoProc = New BasicGeoprocessor

        ' Passing False dissolves every row of the input table rather than only the selected ones.
        pMemoryTable = pBasicGeoProc.Dissolve(pInputTable, False, dissolveField, SummaryFields, pDataSetName)

        ' Open the dissolved feature class from the geodatabase
        pMemoryFc = pMemoryTable

        ' When the result is not a feature class, a message is shown and the function returns
        ' without setting a value, so it returns Nothing.
        If pMemoryFc Is Nothing Then
            MsgBox("IFeatureClass QI Failed")
            Exit Function
        End If

        plgDissolvedFeatures = New FeatureLayer
        plgDissolvedFeatures.FeatureClass = pMemoryFc
        plgDissolvedFeatures.Name = pMemoryFc.AliasName


        DissolveFeatures = plgDissolvedFeatures
        Exit Function
errorhandler:

        MsgBox("error" & Err.Description)

        DissolveFeatures = Nothing
    End Function

End Class
