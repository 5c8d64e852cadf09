Imports System.IO

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class HMSFunctions
    Inherits ApFunctions
#Region "shared Functions used in GeoHMS..."
    ''' <summary>
    ''' Remove features on the given shape (and other input options)
    ''' returns number of features removed.
    ''' </summary>
    ''' <param name="pShape"></param>
    ''' <param name="pFC"></param>
    ''' <param name="pEditor"></param>
    ''' <param name="dSearchDist"></param>
    ''' <param name="bConfirm"></param>
    ''' <param name="sMsg"></param>
    ''' <param name="sTitle"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Under construction - Testing
    ''' </remarks>
    Public Function RemoveFeaturesOnShape(ByVal pShape As IGeometry, ByVal pFC As IFeatureClass, ByVal pEditor As IEditor, _
                                          ByVal dSearchDist As Double, ByVal bConfirm As Boolean, ByRef sMsg As String, _
                                          ByVal sTitle As String, ByVal spRel As esriSpatialRelEnum, ByVal sWhere As String, _
                                          ByVal IdFieldName As String) As Integer
        '
        '   note: in general, sMsg and sTitle should be initialized to some value by calling function
        '
        Dim IsOwner As Boolean
        Dim i As Integer
        Dim ret As Integer
        Dim Id As Long
        Dim pDataset As IDataset
        Dim pFeat As IFeature
        Dim pFCurs As IFeatureCursor
        Dim pFW As IFeatureWorkspace
        Dim pGeo As IGeometry
        Dim pSpaFilter As ISpatialFilter
        Dim pTopo As ITopologicalOperator
        Dim pRelOper As IRelationalOperator
        Dim succeeded As Boolean
        Dim bOpStarted As Boolean
        Dim msgYesNoCanc As Integer
        '
        succeeded = True
        Try
            i = 0
            pGeo = pShape
            ' Polygon classes are searched with the shape as given. For other classes a positive
            ' dSearchDist buffers the shape into an area, so points or lines within that distance
            ' still match spRel.
            If pFC.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                If dSearchDist > 0 Then
                    pTopo = pShape
                    pGeo = pTopo.Buffer(dSearchDist)
                End If
            End If
            ' now
            pSpaFilter = New SpatialFilter
            With pSpaFilter
                .SpatialRel = spRel
                .GeometryField = pFC.ShapeFieldName
                .Geometry = pGeo
                .WhereClause = sWhere
            End With
            pFCurs = pFC.Search(pSpaFilter, False)
            pFeat = pFCurs.NextFeature
            If pFeat IsNot Nothing Then
                If bConfirm Then
                    ' Defaults are filled in only when the caller passed an empty text. sMsg is
                    ' ByRef, so the caller gets back the final text.
                    sMsg = IIf(sMsg = "", "Confirm to remove the feature.", sMsg)
                    sTitle = IIf(sTitle = "", "Remove features.", sTitle)
                End If
                ' When a session is already open, this method does not start one and never calls
                ' StopEditing. It starts an operation in either case, and a session only when editing is off.
                If pEditor.EditState = esriEditState.esriStateEditing Then
                    IsOwner = True
                    pEditor.StartOperation()
                Else
                    pDataset = pFC
                    pFW = pDataset.Workspace
                    pEditor.StartEditing(pFW)
                    pEditor.StartOperation()
                End If
                bOpStarted = True
                If IdFieldName <> "" Then
                    ' The index is read once from the first feature. Every row comes from the same
                    ' class, so it holds for all rows. -1 means no ID is shown in the prompt.
                    Id = pFeat.Fields.FindField(IdFieldName)
                Else
                    Id = -1
                End If
                While Not pFeat Is Nothing
                    If bConfirm Then
                        Dim sId As String
                        If Id >= 0 Then
                            ' Concatenating with "" turns a DBNull value into an empty string, so
                            ' a null ID is simply left out of the prompt.
                            sId = "" & pFeat.Value(Id) 'to avoid dbnull
                        Else
                            sId = ""
                        End If
                        If sId <> "" Then
                            ' Each ID is appended to sMsg itself, so later prompts still carry the
                            ' IDs of earlier features.
                            sMsg = sMsg + " [" + sId + "]"
                        End If
                        ' Yes deletes the feature and No skips it. Cancel stops the loop and keeps
                        ' the deletions already made.
                        msgYesNoCanc = MsgBox(sMsg, MsgBoxStyle.YesNoCancel, sTitle)
                        If msgYesNoCanc = MsgBoxResult.Yes Then
                            pFeat.Delete()
                            ret = ret + 1
                        ElseIf msgYesNoCanc = MsgBoxResult.Cancel Then
                            Exit While 'skip the rest and return to the caller with the features deleted so far
                        Else
                            'just skip and go on with the next
                        End If
                    Else
                        pFeat.Delete() 'just because delete confirmation was not requested!
                        ret = ret + 1
                    End If
                    pFeat = pFCurs.NextFeature
                End While
            End If
        Catch ex As Exception
            ' Finally still runs after this Return. With succeeded False, a session opened here is
            ' closed without saving, and the returned count covers only deletions made before the
            ' error.
            succeeded = False
            Return ret
        Finally
            If pFCurs IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCurs)
                pFCurs = Nothing
            End If
            If pEditor IsNot Nothing AndAlso bOpStarted Then
                If Not IsOwner Then
                    ' StopEditing(succeeded) saves the session started here on success and
                    ' discards it after an error.
                    If pEditor.EditState = esriEditState.esriStateEditing Then 'changes since StartEditing
                        pEditor.StopOperation("Stop editing operation.")
                        pEditor.StopEditing(succeeded)
                    End If
                Else
                    If pEditor.EditState = esriEditState.esriStateEditing Then 'changes in edit operation
                        pEditor.StopOperation("Stop editing operation.")
                    End If
                End If
            End If
        End Try
        '
        Return ret
        '
    End Function

    Public Function AllLayersOk(ByVal apLayers As ApLayers) As Boolean
        '
        '   check if all layer objects are defined with valid implementation
        '
        Dim ret As Boolean
        Dim pDSet As IDataset
        Dim pSubTypes As ISubtypes
        Dim pRow As IRow
        Dim pLayer As ILayer
        Dim pTable As ITable
        Dim l As ApLayer
        ret = True
        ' A Nothing collection counts as not OK. So does any entry with neither a layer nor a
        ' table, and any invalid layer. The first failure ends the check.
        If apLayers Is Nothing Then
            ret = False 'maybe not configured
        Else
            For Each l In apLayers.Values
                pLayer = l.pLayer
                If pLayer Is Nothing Then
                    pTable = l.pTable
                    If pTable Is Nothing Then
                        ret = False
                        Exit For
                    Else
                        'This load was done w/o a Layer, such as querylayer load from a non-spatial table
                    End If
                Else
                    If pLayer.Valid = False Then
                        ret = False
                        Exit For
                    End If
                End If
            Next
        End If
        Return ret
        '
    End Function
      
#End Region
    Public Function mergeRivers(ByVal htRivers As Hashtable, ByVal pFCRiver As IFeatureClass, ByVal nMaxLoops As Integer, ByVal dTol As Double, _
                                ByVal fcVIPs As IFeatureClass, ByVal nDrainID As Integer) As Integer
        ' try merging of old feature to the new ones
        Dim bStartEditHere As Boolean
        Dim IsOwner As Boolean
        Dim ret As Integer
        Dim errMerge As Boolean
        ' merging river part 2
        ' each set of reaches should have one upstream end and one downstream end.

        Dim idxFR As Collections.IDictionaryEnumerator
        Dim dictR As DictionaryEntry
        Dim lIdxHYD As Long
        Dim lIdxNxD As Long
        Dim pFRiverDS As IDataset = pFCRiver
        Dim pWSpc As IWorkspace
        Dim pRivF As IFeature
        Dim htUpr As Hashtable
        Dim htDnr As Hashtable
        Dim lIdxFrN As Long
        Dim vFrN As Object
        Dim vHydId As Object
        Dim pRFnew As IFeature = Nothing
        Dim lIdxF As Long
        Dim sWhere As String
        Dim lIdNew As Long
        Dim lIdOri As Long
        Dim vFRNnew As Object = Nothing
        Dim vHydIdNew As Object = Nothing
        Dim pRvCurv As ICurve
        Dim pRvGeo As IGeometry
        Dim pRFDown As IFeature
        Dim ptUp As IPoint = New Point
        Dim ptDn As IPoint = New Point
        Dim pRelOper As IRelationalOperator
        Dim n As Long
        Dim pSpRFilter As ISpatialFilter
        Dim pRvFCurs As IFeatureCursor
        Dim pFCurs As IFeatureCursor
        Dim pOrigF As IFeature = Nothing
        Dim pNxtOrig As ICurve
        Dim nFldIdx As Integer
        Dim pTopo As ITopologicalOperator

        Dim pEditor As IEditor

        pEditor = ApConfigWork.Editor
        bStartEditHere = False
        errMerge = False
        Try
            IsOwner = False 'assume it is not in edit operation by others
            ' Edit sessions apply only to geodatabase workspaces. For file-system data such as
            ' shapefiles, no session or operation is opened.
            If pFRiverDS.Workspace.Type <> esriWorkspaceType.esriFileSystemWorkspace Then 'editing is around only in gdb, sde
                '     should receive merge river from drainage...
                If pEditor.EditState = esriEditState.esriStateEditing Then
                    IsOwner = True
                Else 'start edit session
                    pEditor.StartEditing(pFRiverDS.Workspace)
                End If
                If IsOwner Then
                    ' bStartEditHere True means no operation is started here. That happens when
                    ' the caller's session already has edits, and Finally then leaves
                    ' StopOperation alone.
                    If pEditor.HasEdits Then 'no need to start edit operation here
                        bStartEditHere = True
                    End If
                End If
                If Not bStartEditHere Then
                    pEditor.StartOperation()
                End If
            Else
                IsOwner = True
                bStartEditHere = True
            End If
            ' merging river part 2
            ' each set of reaches should have one upstream end and one downstream end.
            idxFR = htRivers.GetEnumerator

            ' The reach with no upstream neighbour supplies FROM_NODE. The reach with no
            ' downstream neighbour becomes the merge base and supplies HYDROID. If a group has
            ' more than one such end, the last one enumerated wins.
            While idxFR.MoveNext
                dictR = CType(idxFR.Current, DictionaryEntry)
                pRivF = dictR.Value
                ' renumbering - sort the reach group by working from outside to the inside
                htUpr = getUpstreamRivers(pRivF, htRivers, 0.0)
                If htUpr.Count = 0 Then 'one of the end
                    pRFDown = pRivF
                    lIdxHYD = pRFDown.OID
                    ' set the org id for the first
                    lIdxFrN = pRFDown.Fields.FindField("FROM_NODE")
                    vFrN = pRFDown.Value(lIdxFrN)
                End If
                htDnr = GetDownstreamRivers(pRivF, htRivers, 0.0)
                If htDnr.Count = 0 Then  'one of the end
                    pRFnew = pRivF
                    lIdNew = pRFnew.OID
                    ' set the other id
                    lIdxFrN = pRFnew.Fields.FindField("HYDROID")
                    vHydIdNew = pRFnew.Value(lIdxFrN)

                End If
            End While
            ' doMergeFeature returns a new feature and deletes both inputs, so pRFnew is replaced
            ' on every pass. lIdNew still holds the OID of the original downstream reach, which
            ' keeps it from being merged with itself.
            For Each dictR In htRivers

                pRivF = dictR.Value

                If pRivF.OID <> lIdNew Then
                    pRFnew = doMergeFeature(pFCRiver, pRFnew, pRivF)
                End If
            Next
            ' The merged feature takes its attributes from the downstream chain. FROM_NODE is
            ' therefore set to the upstream end's value and HYDROID to the downstream end's value,
            ' so the new reach spans both ends.
            If Not pRFnew Is Nothing Then
                lIdxFrN = pRFnew.Fields.FindField("FROM_NODE")
                If lIdxFrN >= 0 Then
                    pRFnew.Value(lIdxFrN) = vFrN
                    pRFnew.Store()
                End If
                lIdxFrN = pRFnew.Fields.FindField("HYDROID")
                If lIdxFrN >= 0 Then
                    pRFnew.Value(lIdxFrN) = vHydIdNew
                    pRFnew.Store()
                End If
            End If

            'remove extra VIP points
            'make sure to keep the ones on the pour point.
            'from point should be equal to top end of the river
            'connected point should be the end point.
            'other points that is not the end point will be removed.
            'back to upstream and reconnect..
            pRvCurv = pRFnew.ShapeCopy
            ptUp = New Point
            ptDn = New Point
            pRvCurv.QueryFromPoint(ptUp)
            pRvCurv.QueryToPoint(ptDn)
            pSpRFilter = New SpatialFilter
            pSpRFilter.Geometry = pRvCurv
            pSpRFilter.GeometryField = fcVIPs.ShapeFieldName
            pSpRFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pFCurs = fcVIPs.Search(pSpRFilter, False)
            nFldIdx = pFCurs.Fields.FindField("TYPE")
            'loop thru all points on the merged river,
            'if point is not within the tolerance of either end point,
            'Delete it.
            pOrigF = pFCurs.NextFeature
            While Not (pOrigF Is Nothing)
                Try
                    Dim ptVip As IPoint
                    Dim pGeoBuf As IGeometry
                    Dim pRelOper2 As IRelationalOperator
                    Dim pTopoVIP As ITopologicalOperator

                    ptVip = pOrigF.ShapeCopy
                    pTopoVIP = ptVip
                    ' A VIP point is kept when its dTol buffer touches either end of the merged
                    ' river. With dTol 0.5, a point 0.3 from the to-point stays and a point at
                    ' mid-reach is deleted.
                    pGeoBuf = pTopoVIP.Buffer(dTol)

                    pRelOper2 = pGeoBuf
                    'keep the vip if it is at the same place as the up or down end point
                    If pRelOper2.Disjoint(ptUp) AndAlso pRelOper2.Disjoint(ptDn) Then
                        pOrigF.Delete() 'Remove VIP point because it is not the water body outlet point
                    End If
                Catch ex As Exception
                End Try
                'get next VIP point
                pOrigF = pFCurs.NextFeature
            End While
            ' Reaches whose to-point touches the merged river's from-point flow into it. Their
            ' NEXTDOWNID is set to the merged HYDROID.
            pRelOper = pRvCurv.FromPoint

            pRvFCurs = SpatialQuery(pFCRiver, pRvCurv.FromPoint, esriSpatialRelEnum.esriSpatialRelIntersects, n)
            pRFDown = pRvFCurs.NextFeature
            ' The index comes from pRFnew but is used on pRFDown. That works because both are
            ' features of pFCRiver.
            lIdxFrN = pRFnew.Fields.FindField("NEXTDOWNID")
            While Not pRFDown Is Nothing
                pNxtOrig = pRFDown.ShapeCopy
                If pRelOper.Disjoint(pNxtOrig.ToPoint) = False Then
                    If lIdxFrN >= 0 Then
                        pRFDown.Value(lIdxFrN) = vHydIdNew
                        pRFDown.Store()
                    End If
                End If
                pRFDown = pRvFCurs.NextFeature
            End While
            If Not pRvFCurs Is Nothing Then
                ' Set to Nothing after release so that Finally does not release the same cursor
                ' twice.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRvFCurs)
                pRvFCurs = Nothing
            End If
        Catch ex As Exception
            errMerge = True
        Finally
            If pRvFCurs Is Nothing Then
            Else
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRvFCurs)
                pRvFCurs = Nothing
            End If
            If Not pEditor Is Nothing Then
                If Not bStartEditHere Then
                    pEditor.StopOperation("doMergeRiver")
                End If
            End If
            If Not pFCurs Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCurs)
                pFCurs = Nothing
            End If
            ' Only a session started here is closed. It is saved when the merge ran without error
            ' and discarded otherwise.
            If Not IsOwner Then
                ' stop editing - if edit session is not started in this module...
                If Not errMerge Then
                    pEditor.StopEditing(True) 'saving
                Else
                    pEditor.StopEditing(False)
                End If
            End If
        End Try
        Return ret
    End Function
    Public Shared Function getFieldValueInt(ByVal pRow As IRow, ByVal FieldName As String, ByRef lFldIndex As Long) As Integer
        Try
            ' Returns -9999 when the text cannot become an Integer. For example, a missing field
            ' or a null value yields "" from getFieldValue, and converting "" throws.
            getFieldValueInt = getFieldValue(pRow, FieldName, lFldIndex)
        Catch ex As Exception
            getFieldValueInt = -9999 'to be used checkng in the caller
        End Try
    End Function
    Public Function getFieldValueDbl(ByVal pRow As IRow, ByVal FieldName As String, ByRef lFldIndex As Long) As Double
        Try
            getFieldValueDbl = getFieldValue(pRow, FieldName, lFldIndex)
        Catch ex As Exception
            getFieldValueDbl = -9999 'to be used checkng in the caller
        End Try
    End Function
    Public Shared Function getFieldValue(ByVal pFeature As IFeature, ByVal FieldName As String, ByRef lFldIndex As Long) As String
        Try
            ' lFldIndex is passed back to the caller and is -1 when the field does not exist.
            lFldIndex = pFeature.Fields.FindField(FieldName)
            If lFldIndex >= 0 Then
                ' A DBNull value cannot be assigned to String. It throws here and the Catch
                ' returns "".
                getFieldValue = pFeature.Value(lFldIndex)
            Else
                getFieldValue = ""
            End If
        Catch ex As Exception
            getFieldValue = "" 'to be used checkng in the caller
        End Try
    End Function
    Public Function doMergeFeature(ByVal pFeatureClass As IFeatureClass, ByVal pFeatureOne As IFeature, ByVal pFeatureTwo As IFeature, _
                                   Optional ByVal cFields2Exclude As Microsoft.VisualBasic.Collection = Nothing, _
                                   Optional ByVal cFieldsOnly As Microsoft.VisualBasic.Collection = Nothing, _
                                   Optional ByVal bSaveMergedFeature As Boolean = True _
                                     ) As IFeature
        '
        '
        Dim pNewFeature As IFeature
        Dim pNewPoly As ICurve, pPolyTwo As ICurve, pPolyOne As ICurve
        Dim pTopoOperator As ITopologicalOperator
        ' create a new feature
        pNewFeature = pFeatureClass.CreateFeature
        Try
            ' copy the first feature's attribute value to the new feature
            copyFeatureAttributes(pNewFeature, pFeatureOne, cFields2Exclude, cFieldsOnly, True)
            ' union the two shapes
            pPolyOne = pFeatureOne.ShapeCopy 'lower resolution
            pPolyTwo = pFeatureTwo.ShapeCopy 'higher resolution
            pTopoOperator = pPolyOne 'lower (less number of vertices) goes first
            pPolyOne = pTopoOperator.Union(pPolyTwo)

            pNewFeature.Shape = pPolyOne
            ' With bSaveMergedFeature False, the new feature is not stored and both originals
            ' remain. The caller then owns the Store and the deletes.
            If bSaveMergedFeature Then
                pNewFeature.Store()
                pFeatureOne.Delete() 'delete the original upper reach feature
                pFeatureTwo.Delete() 'delete the original lower reach feature
            End If
        Catch ex As Exception
            Throw
        End Try
        Return pNewFeature
    End Function
    ''' <summary>
    ''' Copies all the attributes in pFeatureSource to pFeatureTarget except shape, area, length, and objectid.
    ''' By-passes null in the target feautre (for now)
    ''' NOTE: Front-end legacy function for HMS_Functions.CopyFeatureAttributes() with a few differences in function name. 
    ''' For all other cases, use HMS_Functions.CopyFeatureAttributes()
    ''' Added Beta-2, 2.0.0.39
    ''' </summary>
    ''' <param name="pFeatureTarget">Destination feature</param>
    ''' <param name="pFeatureSource">Source feature</param>
    ''' <param name="cFields2Exclude"> a collecton of fields to exclude in copying from source to target; a subset of source feature 
    ''' [Default I or Nothing] : no fields to exclude in the transfer
    ''' [Default II ]</param>
    Public Function copyFeatureAttributes(ByRef pFeatureTarget As IFeature, ByVal pFeatureSource As IFeature, _
                                          Optional ByVal cFields2Exclude As Microsoft.VisualBasic.Collection = Nothing, _
                                          Optional ByVal cFieldsOnly As Microsoft.VisualBasic.Collection = Nothing, _
                                          Optional ByVal bIncludeNull As Boolean = False) As Integer


        On Error GoTo ErrHandler
        Dim blTransfer As Boolean
        Dim i As Long, j As Long, k As Integer, ret As Integer
        Dim sSourceFldName As String
        Dim pSourceField As IField
        Dim pSourceFields As IFields
        Dim sValue As String
        Dim retValue As Object
        Dim sFieldName As String


        ' I made all the parameters optional in order to by-pass the VB6's too many callers issue for ADVANCED SELECTION
        If pFeatureSource Is Nothing Or pFeatureTarget Is Nothing Then
            ' A Nothing source or target ends with -1 and no message box, because the handler
            ' shows one only when ret is 0.
            ret = 1
            GoTo ErrHandler
        End If
        pSourceFields = pFeatureSource.Fields
        k = pSourceFields.FieldCount
        ret = 0
        If k > 0 Then
            If Not cFieldsOnly Is Nothing Then
                ' An empty cFieldsOnly copies nothing. It does not fall back to copying all
                ' fields.
                If cFieldsOnly.Count > 0 Then
                    For Each retValue In cFieldsOnly
                        sSourceFldName = CStr(retValue)
                        i = pFeatureSource.Fields.FindField(sSourceFldName)
                        If i >= 0 Then 'source has this field
                            j = pFeatureTarget.Fields.FindField(sSourceFldName)
                            If j >= 0 Then 'target has the same field
                                ' Copies in this branch are not counted in ret.
                                If bIncludeNull Then
                                    pFeatureTarget.Value(j) = pFeatureSource.Value(i)
                                Else
                                    ' A null or empty source value is skipped, so the target keeps
                                    ' its current value.
                                    If ("" & pFeatureSource.Value(i)) <> "" Then 'bypassing null values in the target at this time
                                        pFeatureTarget.Value(j) = "" & pFeatureSource.Value(i)
                                    End If
                                End If
                            Else
                                'Nothing here
                            End If

                        End If
                    Next
                End If
            Else
                For i = 0 To k - 1
                    pSourceField = pSourceFields.Field(i)
                    sFieldName = UCase(pSourceField.Name)
                    blTransfer = True
                    ' Geometry, OID and blob columns are never copied. Shape measures and the OID
                    ' field are also skipped by name, in both the dotted and the underscore forms.
                    If pSourceField.Type = esriFieldType.esriFieldTypeGeometry Or pSourceField.Type = esriFieldType.esriFieldTypeOID Or _
                        pSourceField.Type = esriFieldType.esriFieldTypeBlob Then   'skip over the geometry, object id and binary columns
                        blTransfer = False
                        'sometime, shape area, length and object id are not travlers
                    ElseIf sFieldName = "SHAPE.AREA" Or sFieldName = "SHAPE.LEN" Or sFieldName = UCase(pFeatureSource.Table.OIDFieldName) Or _
                        sFieldName = "SHAPE_AREA" Or sFieldName = "SHAPE_LENGTH" Then
                        blTransfer = False
                    End If

                    If Not cFields2Exclude Is Nothing Then
                        If blTransfer Then
                            For Each retValue In cFields2Exclude
                                sValue = CStr(retValue)
                                ' Exclusion names are trimmed and compared in upper case, so
                                ' "hydroid " excludes HYDROID.
                                If UCase(Trim(sValue)) = sFieldName Then
                                    blTransfer = False
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    If blTransfer Then
                        j = pFeatureTarget.Fields.FindField(sFieldName)
                        If j >= 0 Then 'target has the same field
                            ' The value is written as text, and the target field converts it. ret
                            ' counts only the fields actually written.
                            sValue = "" & pFeatureSource.Value(i)
                            If sValue <> "" Then 'bypassing null values in the target at this time
                                pFeatureTarget.Value(j) = sValue
                                ret = ret + 1
                            End If
                        Else
                            'Nothing
                        End If
                    End If
                Next i
            End If

        End If
        Return ret

ErrHandler:
        ' A message is shown only when the error occurs before any field has been counted. Either
        ' way the function returns -1, and fields already written stay in the target.
        If ret = 0 Then
            MsgBox("from CopyFeatureAttributes: " + CStr(Err.Number) + "," + Err.Description)
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Save the edit status. Editor work covers only gdb and sde (not in file system).
    ''' </summary>
    ''' <param name="pEditor">Editor object</param>
    ''' <param name="bEditorWasOn">True to denote that StartEditing is already working within the caller</param>
    ''' <param name="bSaveEdit">True (or default to True) for closing with StopEditing [True] ; False for aborting the edit session</param>
    ''' <param name="Msg">Operation name for Undo/Redo</param>
    ''' <returns>True for successful operation, False otherwise.</returns>
    ''' <remarks>There is not accounting for StartOpeartion without StopOperation. 
    ''' ArcMap replies with an error message in this case.</remarks>
    Public Function saveEdit(ByVal pEditor As IEditor, ByVal bEditorWasOn As Boolean, ByVal bSaveEdit As Boolean, ByVal Msg As String) As Boolean
        Dim bSucceeded As Boolean
        Dim omsg As String
        bSucceeded = True
        Try
            If Not pEditor Is Nothing Then
        
                If pEditor.EditState = esriEditState.esriStateEditing Then 'just in case there is an edit session in progress
                    ' True means the caller opened the session and will close it, so nothing is
                    ' stopped here.
                    If bEditorWasOn Then
                        'It is going to be stopped later in the caller. Don't bother
                    Else 'StartEditing(..) was done by another routine outside and is not our concern
                        ' The operation is stopped before the session. bSaveEdit True saves the
                        ' session and False discards it. An exception from either call makes the
                        ' result False.
                        pEditor.StopOperation(Msg)
                        pEditor.StopEditing(bSaveEdit)
                    End If
                Else
                    'Never mind. It is already off...
                End If
            Else
                'Called with a non-Editor!
            End If
        Catch ex As Exception
            bSucceeded = False
        End Try
        saveEdit = bSucceeded
    End Function
    Public Function isLineType(ByVal shapeType As esriGeometryType) As Boolean
        '
        '
        isLineType = shapeType = esriGeometryType.esriGeometryBezier3Curve Or _
            shapeType = esriGeometryType.esriGeometryCircularArc Or _
            shapeType = esriGeometryType.esriGeometryEllipticArc Or _
            shapeType = esriGeometryType.esriGeometryLine Or _
            shapeType = esriGeometryType.esriGeometryPolyline Or _
            shapeType = esriGeometryType.esriGeometryRing

    End Function
    'Helper(s) for manualedit form
    Public Function removeFromHistory(ByVal alIds As ArrayList, ByVal pTable As ITable) As Integer
        Dim tStartRM As Date = Now
        Dim i As Integer
        Dim ret As Integer
        Dim lIdxHidNew As Long
        Dim lIdxHidOrg As Long
        Dim lIdxStatus As Long
        Dim lIdxDtTm As Long
        Dim pCursor As ICursor
        Dim pQfilter As IQueryFilter
        Dim pRow As IRow
        Dim sWhere As String
        Dim nConsumed As Integer
        Dim hidNowNew As Int32
        Dim hidNewCur As Integer
        Try
            'Select * from history where (HIDNEW = 200 AND STATUS = 1)
            'OR (HIDORG = 200 AND STATUS = 1) to get the most resent history
            lIdxHidNew = pTable.FindField("HIDNEW")
            lIdxHidOrg = pTable.FindField("HIDORG")
            lIdxStatus = pTable.FindField("STATUS")
            lIdxDtTm = pTable.FindField("DATETIME")
            pQfilter = New QueryFilter
            nConsumed = alIds.Count
            ret = 0
            For i = 0 To nConsumed - 1
                hidNewCur = alIds(i)
                ' Only rows with HIDNEW equal to the ID and STATUS 1 are deleted. Rows matching
                ' only HIDORG are left. Each item of alIds must convert to Integer.
                sWhere = "HIDNEW=" + CStr(hidNewCur) + " AND STATUS = 1 "
                pQfilter.WhereClause = sWhere
                pCursor = pTable.Search(pQfilter, False)
                pRow = pCursor.NextRow
                While Not pRow Is Nothing
                    ret = ret + 1
                    pRow.Delete()
                    pRow = pCursor.NextRow
                End While
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            Next
        Catch ex As Exception
            ' -1 is returned on error, and rows deleted before the error stay deleted.
            ret = -1
        Finally
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
        Return ret
    End Function
    Public Shared Function addToHistory(ByVal htIdUpdate As Hashtable, ByVal pTable As ITable, ByVal iStatus As Integer) As Integer
        Dim tStartRM As Date = Now
        Dim alUpdated As ArrayList
        Dim dictP As DictionaryEntry
        Dim ret As Integer
        Dim i As Integer, j As Integer, k As Integer
        Dim lIdxHidNew As Long
        Dim lIdxHidOrg As Long
        Dim lIdxStatus As Long
        Dim lIdxDtTm As Long
        Dim pQfilter As IQueryFilter
        Dim pRow As IRow
        Dim sWhere As String
        Dim nConsumed As Integer
        Dim hidNowNew As Int32
        Dim hidNewCur As Integer
        Try
            lIdxHidNew = pTable.FindField("HIDNEW")
            lIdxHidOrg = pTable.FindField("HIDORG")
            lIdxStatus = pTable.FindField("STATUS")
            lIdxDtTm = pTable.FindField("DATETIME")
            ret = 0
            For Each dictP In htIdUpdate
                ' Each value in the list becomes its own row, with HIDNEW set to the value and
                ' HIDORG set to the key. Key 200 with {201, 202} writes (201, 200) and (202, 200).
                hidNowNew = dictP.Key 'should be unique
                alUpdated = dictP.Value 'should have more than 1 item
                nConsumed = alUpdated.Count
                For i = 0 To nConsumed - 1
                    ret = ret + 1
                    hidNewCur = alUpdated(i)
                    pRow = pTable.CreateRow
                    pRow.Value(lIdxHidNew) = hidNewCur
                    pRow.Value(lIdxHidOrg) = hidNowNew
                    pRow.Value(lIdxStatus) = iStatus
                    ' Every row written in one call shares the timestamp taken at the start.
                    pRow.Value(lIdxDtTm) = tStartRM
                    pRow.Store()
                Next
            Next
        Catch ex As Exception
            ' -1 is returned on error, and rows stored before the error remain.
            ret = -1
        End Try
        Return ret
    End Function
    Public Shared Function updateNextDownID(ByVal pTable As ITable, ByVal NextDownIDOrg As Integer, ByVal NextDownIDNew As Integer, ByVal NextDownIDFldName As String) As Integer
        ' An empty field name falls back to NEXTDOWNID.
        If NextDownIDFldName = "" Then
            NextDownIDFldName = "NEXTDOWNID"
        End If
        Dim pCur As ICursor
        Try
            Dim lFldIdxNX As Long
            lFldIdxNX = pTable.Fields.FindField(NextDownIDFldName)
            If lFldIdxNX > 0 Then
                Dim pQF As IQueryFilter
                Dim pRow As IRow
                Dim swhere As String
                ' Every row pointing at NextDownIDOrg is repointed. With 200 and 350, all rows
                ' with NEXTDOWNID=200 get 350.
                swhere = NextDownIDFldName & "=" & CStr(NextDownIDOrg)
                pQF = New QueryFilter
                pQF.WhereClause = swhere
                pCur = pTable.Search(pQF, False)
                pRow = pCur.NextRow
                While Not pRow Is Nothing
                    pRow.Value(lFldIdxNX) = NextDownIDNew
                    pRow.Store()
                    pRow = pCur.NextRow
                End While
            Else 'little mistake can be compounded - and need to check this out later
                'Field not found - it is OK
            End If
        Catch ex As Exception
            ' On success the function ends without a Return and yields 0. An error yields -1.
            Return -1
        Finally
            'Release the cursor object 
            If Not pCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCur)
                pCur = Nothing
            End If
        End Try
    End Function
End Class
