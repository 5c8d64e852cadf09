' Transfers identifiers and time-series values between two polygon layers through a third layer of
' intersection fragments. DoTSIdTransfer runs first: for each fragment it finds the "from" and
' "to" polygons that hold it, and writes their keys and the fragment's share of each polygon's
' area into KEYFROM, KEYTO, PCTFROM and PCTTO. DoTSValueTransfer then reads those four columns
' back. It groups fragments by KEYTO, pulls each fragment's series from the time-series table by
' KEYFROM, and writes one area-weighted value per target polygon, type id and time step into a
' target table. Both methods read their inputs from a dCollection of named parameters, open an
' edit session only for remote database workspaces, and release their COM cursors in Finally.
' StringParser splits the comma-separated type id list that drives the outer loop of the value
' transfer.
Imports System.Collections.Generic
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem.UID
Imports ESRI.PRIREFEN.ApFramework
Imports System.Data
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.IO
Imports System.Windows.Forms

Namespace ESRI.PRIREFEN.TimeSeriesMgr
Partial Public Class TSProcessor
    ''' <summary>
    ''' Default name of the identifier column in the target table; DoTSValueTransfer writes each
    ''' target polygon's key into it.
    ''' </summary>
    Private Const FEATUREIDFIELDNAME As String = "FEATUREID"

    ''' <summary>
    ''' Returns the number of intersection fragments visited, so a cancelled or failed run still
    ''' reports how far it got. Needs the from, to and intersect feature class names and the from/to
    ''' key field names in dParams; the workspace comes from dParams or is opened from the workspace
    ''' path.
    ''' </summary>
    Public Function DoTSIdTransfer(ByVal dParams As dCollection) As Integer
        Dim pFeatureCur As IFeatureCursor = Nothing
        Dim pFeatureCursorOut As IFeatureCursor = Nothing
        Dim intUpdate As Integer
        Dim pWkEdit As IWorkspaceEdit
        Dim blnStartedInAnEdit As Boolean
        Dim pWorkspace As IWorkspace
        Dim pFCFrom As IFeatureClass
        Dim pFCTo As IFeatureClass
        Dim pFCInt As IFeatureClass
        Dim fInt As IFeature
        Dim pIntersectFeature As IFeature

        Try
            ' A progress manager passed in by the host supplies the utility object; without one, a
            ' local manager is created so the method can run on its own.
            Dim pMgr As ApProgworkMgr = dParams.GetValue(GetParamConst(ParameterConst.E_ApProgMgr))
            'Create local instance if not set up by application.
            If pMgr Is Nothing Then pMgr = New ApProgworkMgr
            Dim u As ApUtilsGen = pMgr.pUtils
            pWorkspace = dParams.GetValue(GetParamConst(ParameterConst.E_Workspace))
            If pWorkspace Is Nothing Then
                Dim strWorkspaceName As String = dParams.GetValueString(GetParamConst(ParameterConst.E_WorkspacePath), "")
                pWorkspace = u.OpenVectorWorkSpace(strWorkspaceName, 0)
            End If
            Dim strDebug As String = dParams.GetValueString(GetParamConst(ParameterConst.E_Debug), "")
            If strDebug <> "" Then

            End If

            Dim strFromField As String
            Dim strToField As String
            strFromField = dParams.GetValueString(GetParamConst(ParameterConst.E_FROMFIELD), "")
            strToField = dParams.GetValueString(GetParamConst(ParameterConst.E_TOFIELD), "")
            Dim strTSFromFeatureClass As String
            Dim strTSToFeatureClass As String
            Dim strTSIntFeatureClass As String
            strTSFromFeatureClass = dParams.GetValueString(GetParamConst(ParameterConst.E_TSFromFeatureClass), "")
            strTSToFeatureClass = dParams.GetValueString(GetParamConst(ParameterConst.E_TSToFeatureClass), "")
            strTSIntFeatureClass = dParams.GetValueString(GetParamConst(ParameterConst.E_TSIntFeatureClass), "")

            ' All three classes are opened by name from the same workspace.
            pFCFrom = u.OpenFeatureClass(pWorkspace, strTSFromFeatureClass)
            pFCTo = u.OpenFeatureClass(pWorkspace, strTSToFeatureClass)
            pFCInt = u.OpenFeatureClass(pWorkspace, strTSIntFeatureClass)

            '******************************************
            'CREATE FIELDS OBJECT FOR NEW FEATURECLASS
            '******************************************
            Dim pFields As ApFields
            Dim pField As ApField
            pFields = New ApFields
            ' These four columns are the ones DoTSValueTransfer reads back: KEYFROM and KEYTO hold
            ' integers and the two percentage columns hold doubles.
            pField = pFields.Create("KEYFROM", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger, _
                                    "KEYFROM", "KEYFROM")

            'Add the field
            pFields.Add(pField, pField.TagName)

            'configure other fields
            'KEYTO
            pField = pFields.Create("KEYTO", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger, _
                                    "KEYTO", "KEYTO")
            pFields.Add(pField, pField.TagName)

            'PCTFROM
            pField = pFields.Create("PCTFROM", ApField.ApFieldMustExist.E_Yes, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, _
                                   "PCTFROM", "PCTFROM", 10, 5)
            pFields.Add(pField, pField.TagName)

            'PCTTo
            pField = pFields.Create("PCTTO", ApField.ApFieldMustExist.E_Yes, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, _
                                   "PCTTO", "PCTTO", 10, 5)
            pFields.Add(pField, pField.TagName)

            'Create a layer object and set the featureclass
            Dim pLayer As ApLayer = New ApLayer
            pLayer.TagName = GetParamConst(ParameterConst.E_TSIntFeatureClass)
            pLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
            pLayer.LayerType = ApLayer.ApLayerType.FeatureLayer
            pLayer.CanCreate = ApLayer.ApLayerCreation.E_CanNotCreate
            pLayer.FeatureType = esriFeatureType.esriFTSimple

            ' The wrapper points at the already opened intersect class so AllFieldsOk can check
            ' its schema against pFields.
            Dim pFC As IFeatureLayer = New FeatureLayer
            pFC.FeatureClass = pFCInt
            pLayer.pLayer = pFC
            pLayer.Fields = pFields
            'Make sure everything is OK.  Add any field that does not already exist.
            u.AllFieldsOk(Nothing, pLayer, pFields, Nothing, "")

            Dim iFromField As Integer
            Dim iToField As Integer
            Dim iFCFromShape As Integer
            Dim iFCToShape As Integer
            Dim iFCIntersectShape As Integer
            Dim iFCIntersectFromKey As Integer
            Dim iFCIntersectToKey As Integer
            Dim iFCIntersectPctFrom As Integer
            Dim iFCIntersectPctTo As Integer

            ' FindField returns -1 for a missing name, so any negative index stops the run before
            ' an edit session is opened or a row is touched.
            iFromField = pFCFrom.Fields.FindField(strFromField)
            iToField = pFCTo.Fields.FindField(strToField)
            iFCFromShape = pFCFrom.FindField(pFCFrom.ShapeFieldName)
            iFCToShape = pFCTo.FindField(pFCTo.ShapeFieldName)
            iFCIntersectShape = pFCInt.FindField(pFCInt.ShapeFieldName)
            iFCIntersectFromKey = pFCInt.FindField("KEYFROM")
            iFCIntersectToKey = pFCInt.FindField("KEYTO")
            iFCIntersectPctFrom = pFCInt.FindField("PCTFROM")
            iFCIntersectPctTo = pFCInt.FindField("PCTTO")
            If iFromField < 0 Or iToField < 0 Or iFCFromShape < 0 _
                    Or iFCToShape < 0 Or iFCIntersectShape < 0 _
                    Or iFCIntersectFromKey < 0 Or iFCIntersectToKey < 0 _
                    Or iFCIntersectPctFrom < 0 Or iFCIntersectPctTo < 0 Then

                strMsg = "One of the following fields not found in " & pFCInt.AliasName
                strMsg = strMsg & vbCrLf & "KEYTO, KEYFROM, PCTFROM, PCTTO " & vbCrLf & strFromField & ", " & strToField
                ApConfigWork.apProgMgr.pUtils.ShowMsgBox(strMsg, "TSProcessor.DoIDTransfer", Nothing, 1)
                Exit Try
            End If

            ' A non-recycling cursor (False) returns a separate feature object per row, which each
            ' fragment needs because it is edited and stored while the cursor is still open.
            pFeatureCursorOut = pFCInt.Search(Nothing, False)
            fInt = pFeatureCursorOut.NextFeature
            ' Only remote database workspaces get an explicit edit session here; in other
            ' workspaces Store is called without one.
            If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                pWkEdit = pWorkspace
                pWkEdit.StartEditing(False)
                pWkEdit.StartEditOperation()
            End If
            If pFCInt.FeatureCount(Nothing) > 0 Then

                Dim pTrackCancel As ITrackCancel
                pTrackCancel = New CancelTracker
                'Loop through Intersect FC
                Do Until fInt Is Nothing

                    ' The count goes up before the cancel check, so the fragment at which the user
                    ' cancels is included in the returned total.
                    intUpdate = intUpdate + 1
                    ' Lets the form repaint and the cancel tracker see user input during a long
                    ' loop.
                    Application.DoEvents()

                    ' Cancelling leaves blnStartedInAnEdit False, so Finally stops the remote edit
                    ' session without saving.
                    If Not pTrackCancel.Continue Then Exit Try

                    ' Want to grab a tolerance amount here for small frag
                    Dim dBuffer As Double
                    Dim pGeomFI As IGeometry
                    Dim pAreaFI As IArea
                    Dim pGeom2 As IGeometry2
                    Dim env As IEnvelope2
                    pGeomFI = CType(fInt.Value(iFCIntersectShape), IGeometry)
                    ' pAreaFI keeps the area of the unshrunk fragment, and both percentages below
                    ' use it.
                    pAreaFI = CType(pGeomFI, IArea)
                    env = pGeomFI.Envelope

                    ' The shrink distance is a tenth of the envelope's shorter side: a fragment
                    ' 200 by 50 map units gives dBuffer 5. Using the narrow side keeps thin
                    ' slivers from being erased outright by the negative buffer.
                    dBuffer = CType(IIf(env.Width > env.Height, env.Height, env.Width), Double) / 10

                    pGeom2 = CType(pGeomFI, ITopologicalOperator).Buffer(-dBuffer)
                    If pGeom2.IsEmpty Then pGeom2 = CType(pGeomFI, IGeometry2)


                    Dim strKeyFrom As String
                    Dim strKeyTo As String
                    Dim dFragPctFrom As Double
                    Dim dFragPctTo As Double
                    Dim pAreaFrom As IArea
                    Dim pAreaTo As IArea

                    Dim pSp5 As ISpatialFilter

                    '----------------------------------
                    'FROM layer

                    pSp5 = New SpatialFilter

                    pSp5.Geometry = pGeom2
                    pSp5.GeometryField = pFCFrom.ShapeFieldName
                    ' The query uses the shrunken fragment (or the fragment itself when shrinking
                    ' leaves nothing), so only a polygon that holds the
                    ' fragment's interior matches. Neighbours that merely share an edge with the
                    ' fragment do not match.
                    pSp5.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin

                    ' Non-recycling search over the from layer; its cursor is released as soon as
                    ' the matches are read.
                    pFeatureCur = pFCFrom.Search(pSp5, False)
                    pIntersectFeature = pFeatureCur.NextFeature

                    ' Every match overwrites the same two fields, so when more than one from
                    ' polygon holds the fragment, the one returned last wins.
                    Do Until pIntersectFeature Is Nothing

                        'Query for a Feature
                        strKeyFrom = CType(pIntersectFeature.Value(iFromField), String)
                        pAreaFrom = CType(pIntersectFeature.Value(iFCFromShape), IArea)
                        'NOTE: ASSUMPTION IS TWO INTERSECT POLYGONS CANNOT CONTAIN
                        'THE SAME PERCENTAGE OF AN OVERLAPPING POLYGON
                        dFragPctFrom = pAreaFI.Area / pAreaFrom.Area

                        ' PCTFROM is the fragment's share of the from polygon's area: a fragment
                        ' of 25 inside a polygon of 100 gives 0.25.
                        fInt.Value(iFCIntersectFromKey) = strKeyFrom
                        fInt.Value(iFCIntersectPctFrom) = dFragPctFrom

                        pIntersectFeature = pFeatureCur.NextFeature
                    Loop
                    ' Releasing the COM cursor right away, instead of waiting for garbage
                    ' collection, stops one open query per fragment from piling up.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCur)
                    pFeatureCur = Nothing
                    'END FROM
                    '-----------------------------------

                    '-----------------------------------
                    'TO layer
                    pSp5 = New SpatialFilter

                    pSp5.Geometry = pGeom2
                    pSp5.GeometryField = pFCTo.ShapeFieldName
                    pSp5.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin

                    ' This is the same containment test against the to layer, and again the last
                    ' match wins.
                    pFeatureCur = pFCTo.Search(pSp5, False)
                    pIntersectFeature = pFeatureCur.NextFeature

                    Do Until pIntersectFeature Is Nothing

                        'Query for a Feature
                        strKeyTo = CType(pIntersectFeature.Value(iToField), String)
                        pAreaTo = CType(pIntersectFeature.Value(iFCToShape), IArea)
                        ' PCTTO works the same way: a fragment of 25 inside a to polygon of 50
                        ' gives 0.5.
                        dFragPctTo = pAreaFI.Area / pAreaTo.Area

                        fInt.Value(iFCIntersectToKey) = strKeyTo
                        fInt.Value(iFCIntersectPctTo) = dFragPctTo

                        pIntersectFeature = pFeatureCur.NextFeature
                    Loop
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCur)
                    pFeatureCur = Nothing

                    ' Store writes all four columns at once; a fragment that lies inside no
                    ' polygon of a layer keeps whatever that layer's columns already held.
                    fInt.Store()
                    'Next feature
                    fInt = pFeatureCursorOut.NextFeature
                Loop

            End If
            ' Reached only when the loop ends without cancellation or error; this flag decides
            ' whether Finally saves the remote edits.
            blnStartedInAnEdit = True
            Exit Try

        Catch ex As Exception
            ' Any exception discards the remote edits, and the count of fragments visited is still
            ' returned from Finally.
            blnStartedInAnEdit = False
            Exit Try
        Finally

            ' The session is closed only when it was opened here, that is, in a remote workspace
            ' with pWkEdit assigned; edits are saved when blnStartedInAnEdit is True.
            If Not pWorkspace Is Nothing Then
                If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                    If Not pWkEdit Is Nothing Then
                        If pWkEdit.IsBeingEdited Then
                            pWkEdit.StopEditOperation()
                            pWkEdit.StopEditing(blnStartedInAnEdit)
                        End If
                    End If
                End If
            End If


            If Not pFeatureCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCur)
                pFeatureCur = Nothing
            End If

            If Not pFeatureCursorOut Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorOut)
                pFeatureCursorOut = Nothing
            End If
            pFCFrom = Nothing
            pFCTo = Nothing
            pFCInt = Nothing
            pIntersectFeature = Nothing
            fInt = Nothing
            ' Because the result is set in Finally, every path returns the visited count,
            ' including the missing-field, cancel and exception exits.
            DoTSIdTransfer = intUpdate

        End Try
    End Function

    ''' <summary>
    ''' Returns 0 when all passes finish and -1 when an exception is raised. Needs the to and
    ''' intersect class names, the to key field, the time-series table name, the target table name,
    ''' a comma-separated type id list and an append flag, all read from dParams.
    ''' </summary>
    Public Function DoTSValueTransfer(ByVal dParams As dCollection) As Integer
        Dim pFeatureCur As IFeatureCursor = Nothing
        Dim pFeatureCursOut As IFeatureCursor = Nothing
        Dim pCursor As ICursor = Nothing
        Dim pWkEdit As IWorkspaceEdit
        Dim pWorkspace As IWorkspace
        Dim strWorkspaceName As String
        Try
            Dim pMgr As ApProgworkMgr = dParams.GetValue(GetParamConst(ParameterConst.E_ApProgMgr))
            'Create local instance if not set up by application.
            If pMgr Is Nothing Then pMgr = New ApProgworkMgr
            Dim u As ApUtilsGen = pMgr.pUtils
            pWorkspace = dParams.GetValue(GetParamConst(ParameterConst.E_Workspace))
            If pWorkspace Is Nothing Then
                strWorkspaceName = dParams.GetValueString(GetParamConst(ParameterConst.E_WorkspacePath), "")
                pWorkspace = u.OpenVectorWorkSpace(strWorkspaceName, 0)
            End If
            Dim strDebug As String = dParams.GetValueString(GetParamConst(ParameterConst.E_Debug), "")
            If strDebug <> "" Then

            End If

            Dim strFromField As String
            Dim strToField As String
            Dim strTSToFeatureClass As String
            Dim strTSIntFeatureClass As String
            strFromField = dParams.GetValueString(GetParamConst(ParameterConst.E_FROMFIELD), "")
            strToField = dParams.GetValueString(GetParamConst(ParameterConst.E_TOFIELD), "")
            strTSToFeatureClass = dParams.GetValueString(GetParamConst(ParameterConst.E_TSToFeatureClass), "")
            strTSIntFeatureClass = dParams.GetValueString(GetParamConst(ParameterConst.E_TSIntFeatureClass), "")
            Dim pStrCon As String
            pStrCon = dParams.GetValueString(GetParamConst(ParameterConst.E_STRCON), "")
            Dim pType As String
            Dim pTypeIDValue As String
            Dim pTSTableName As String
            Dim pTSTableTargetName As String
            pTypeIDValue = dParams.GetValueString(GetParamConst(ParameterConst.E_TypeIDValue), "")
            pTSTableName = dParams.GetValueString(GetParamConst(ParameterConst.E_TSTableName), "")
            pTSTableTargetName = dParams.GetValueString(GetParamConst(ParameterConst.E_TSTargetTableName), "")
            Dim strAppend As String
            strAppend = dParams.GetValueString(GetParamConst(ParameterConst.E_TSAppend), "")
            Dim pTSTable As ITable
            Dim pTSTargetTable As ITable

            Dim pFCTo As IFeatureClass
            Dim pFCInt As IFeatureClass

            pFCTo = u.OpenFeatureClass(pWorkspace, strTSToFeatureClass)
            pFCInt = u.OpenFeatureClass(pWorkspace, strTSIntFeatureClass)

            ' bIsVar is False only when the target table name parameter is exactly "0"; it selects
            ' the weighting formula in the inner loop.
            Dim bIsVar As Boolean = IIf(dParams.GetValueString(GetParamConst(ParameterConst.E_TSTargetTableName), "") = "0", False, True)

            If pFCInt Is Nothing Or pFCTo Is Nothing Then
                MsgBox("IntersectFeatureLayer or ToFeatureLayer not found.")
                Exit Try
            End If
            pTSTable = u.GetpTableInWorkspace(pWorkspace, pTSTableName)
            If pTSTable Is Nothing Then
                MsgBox("TSTABLE: " & pTSTableName & " is not found in " & strWorkspaceName)
                Exit Try
            End If
            ' A missing target table is created from the field list exported from the time-series
            ' table, so it copies that table's columns. If the export yields no fields or creation
            ' returns nothing, the run stops.
            pTSTargetTable = u.GetpTableInWorkspace(pWorkspace, pTSTableTargetName)
            If pTSTargetTable Is Nothing Then
                Dim TSTargetTableFields As List(Of String) = ApConfigWork.pApProgMgr.pUtils.ExportTable2Collection(pTSTable, True)
                If TSTargetTableFields.Count > 0 Then
                    pTSTargetTable = u.CreatepTable(pWorkspace, pTSTableTargetName, TSTargetTableFields)
                End If
                If pTSTargetTable Is Nothing Then
                    MsgBox("TSTargetTABLE: " & pTSTableTargetName & " is not found in " & strWorkspaceName)
                    Exit Try
                End If
            End If

            ' Unlike DoTSIdTransfer, Finally here always saves the remote session, even after
            ' cancellation or an error.
            If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                pWkEdit = pWorkspace
                pWkEdit.StartEditing(False)
                pWkEdit.StartEditOperation()
            End If


            Dim iToField As Integer
            Dim iFCToShape As Integer
            Dim iFCIntersectShape As Integer
            Dim iFCIntersectFromKey As Integer
            Dim iFCIntersectToKey As Integer
            Dim iFCIntersectPctFrom As Integer
            Dim iFCIntersectPctTo As Integer


            iToField = pFCTo.Fields.FindField(strToField)
            iFCToShape = pFCTo.FindField(pFCTo.ShapeFieldName)
            iFCIntersectShape = pFCInt.FindField(pFCInt.ShapeFieldName)
            iFCIntersectFromKey = pFCInt.FindField("KEYFROM")
            iFCIntersectToKey = pFCInt.FindField("KEYTO")
            iFCIntersectPctFrom = pFCInt.FindField("PCTFROM")
            iFCIntersectPctTo = pFCInt.FindField("PCTTO")
            ' A missing intersect or to column stops the run before the target table is cleared.
            If iToField < 0 Or iFCToShape < 0 Or iFCIntersectShape < 0 _
                    Or iFCIntersectFromKey < 0 Or iFCIntersectToKey < 0 _
                    Or iFCIntersectPctFrom < 0 Or iFCIntersectPctTo < 0 Then
                Exit Try
            End If
            ' An append flag of "0" empties the whole target table before writing; any other
            ' value, including empty, keeps the existing rows.
            If strAppend = "0" Then
                pTSTargetTable.DeleteSearchedRows(Nothing)
            End If


            '2/9/10 -- vars for new modification
            Dim strIdentifierField As String
            Dim strValueTransferField As String
            Dim strDateField As String
            Dim strValueField As String

            Const DEFAULT_IDFIELD As String = FEATUREIDFIELDNAME
            Const DEFAULT_VARIDFIELD As String = "VARID"
            Const DEFAULT_DATEFIELD As String = "TSTIME"
            Const DEFAULT_VALUEFIELD As String = "TSVALUE"

            ' An empty name falls back to its default column: FEATUREID, VARID, TSTIME or TSVALUE.
            strIdentifierField = IIf(strIdentifierField = "", DEFAULT_IDFIELD, strIdentifierField)
            strValueTransferField = IIf(strValueTransferField = "", DEFAULT_VARIDFIELD, strValueTransferField)
            strDateField = IIf(strDateField = "", DEFAULT_DATEFIELD, strDateField)
            strValueField = IIf(strValueField = "", DEFAULT_VALUEFIELD, strValueField)

            '------------------------------

            pType = pWorkspace.PathName
            If pStrCon = "" Then
                If InStr(UCase(pType), ".MDB") > 0 Then ' ACCESS?

                    pStrCon = "DRIVER={Microsoft Access Driver (*.mdb)};DBQ=" & pType
                End If
            End If

            Dim ss() As String
            Dim i2 As Short
            ' Splits the type id list: "1,2,3" gives ss = {"1","2","3"} and i2 = 3, one outer pass
            ' per type id.
            i2 = StringParser(pTypeIDValue, ",", ss)

            '--------------------------------------
            ' Do the processing

            Dim iCount As Integer = pFCTo.FeatureCount(Nothing)
            ' The to layer cursor drives the inner loop, one target polygon per step.
            pFeatureCur = pFCTo.Search(Nothing, False)
            Dim pFeatFrom As IFeature = pFeatureCur.NextFeature
            Dim pFeatCount As Integer = pFCTo.FeatureCount(Nothing)
            ' Insert(True) opens a buffered insert cursor. A single row buffer is reused, and each
            ' of its four fields is reassigned before every InsertRow.
            pCursor = pTSTargetTable.Insert(True)
            Dim pRowBuffer As IRowBuffer = pTSTargetTable.CreateRowBuffer
            Dim iVarID As Integer = pTSTargetTable.Fields.FindField(strValueTransferField)
            Dim iTSTime As Integer = pTSTargetTable.Fields.FindField(strDateField)
            Dim iTSvalue As Integer = pTSTargetTable.Fields.FindField(strValueField)
            Dim idIndexKeyTo As Integer = pTSTargetTable.Fields.FindField(strIdentifierField)
            Dim x2 As Short
            For x2 = 0 To i2 - 1
                ' The first pass reuses the cursor opened above; later passes need a fresh one
                ' because the previous type id read it to the end.
                If x2 > 0 Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCur)
                    pFeatureCur = pFCTo.Search(Nothing, False)
                    pFeatFrom = pFeatureCur.NextFeature
                End If
                pTypeIDValue = ss(x2)
                ' Time steps for this type id come from the time-series table and are copied into
                ' sYears so the loop below can index them by position.
                Dim pts1 As dCollection = GetUniqueTimeStepsFGDB(pTypeIDValue, pTSTable, pWorkspace, pProgworkMgr)
                '2/18/10
                Dim sYears(pts1.Count - 1) As String
                Dim o As Object
                Dim jj As Integer = 0
                For Each o In pts1
                    sYears(jj) = o
                    jj = jj + 1
                Next
                jj = 0
                Dim x4 As Integer
                Dim counttimes As Integer = pts1.Count - 1
                Dim strDateTime As String
                Dim dPctTO As Double
                Dim dValue As Double


                Dim pTSHolders As TSHolders
                Dim pTSHolder As TSHolder
                Dim dToKey As Integer
                Dim dFromKey As Integer
                Dim pVal As TSValue
                '3/26/10
                Dim pTrackCancel As ITrackCancel
                pTrackCancel = New CancelTracker
                ' One step per target polygon: collect its fragments, then emit one row per time
                ' step.
                Do Until pFeatFrom Is Nothing

                    pTSHolders = New TSHolders
                    dToKey = CType(pFeatFrom.Value(iToField), Integer)

                    jj = jj + 1
                    If Not pTrackCancel.Continue Then Exit Try
                    'Query for a Feature 

                    ' fpts looks for recs in the intersect layer with the to key value
                    Dim fpts As IQueryFilter2

                    fpts = New QueryFilter
                    ' Selects the fragments whose KEYTO equals this polygon's key; the key is read
                    ' as an Integer, so the clause compares numbers.
                    fpts.WhereClause = "KEYTO=" & CStr(dToKey)
                    pFeatureCursOut = pFCInt.Search(fpts, False)
                    Dim pToFeature As IFeature = pFeatureCursOut.NextFeature
                    Do Until pToFeature Is Nothing

                        dFromKey = CType(pToFeature.Value(iFCIntersectFromKey), Integer)
                        ' Each holder carries one fragment's keys and area shares, plus the series
                        ' read from the time-series table for its KEYFROM polygon and the current
                        ' type id.
                        pTSHolder = New TSHolder
                        pTSHolder.FromKey = pToFeature.Value(iFCIntersectFromKey)
                        pTSHolder.ToKey = pToFeature.Value(iFCIntersectToKey)
                        pTSHolder.PctTo = pToFeature.Value(iFCIntersectPctTo)
                        pTSHolder.PctFrom = CType(pToFeature.Value(iFCIntersectPctFrom), Double)
                        pTSHolder.SetTSValues4TypeFID(pTSTable, pTypeIDValue, CStr(dFromKey), strValueTransferField, _
                                                      strDateField, strValueField, strIdentifierField)
                        pTSHolders.AddValue(pTSHolder)
                        pToFeature = pFeatureCursOut.NextFeature
                    Loop
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursOut)
                    pFeatureCursOut = Nothing
                    ' counttimes is the last index of sYears, so this runs once per time step;
                    ' with no time steps it never runs and no rows are written for this polygon.
                    For x4 = 0 To counttimes
                        strDateTime = sYears(x4)
                        dPctTO = 0.0
                        dValue = 0.0
                        For Each pTSHolder In pTSHolders
                            Application.DoEvents()
                            ' The series is keyed by date, so the string time step goes through
                            ' CDate; a holder whose lookup yields Nothing adds to neither sum.
                            pVal = pTSHolder.Values.Item(CDate(strDateTime))


                            If Not pVal Is Nothing Then
                                ' Both branches divide by the sum of PCTTO. For fragments with
                                ' PCTTO 0.6 and 0.4 and values 10 and 20, bIsVar gives (6 + 8) /
                                ' 1.0 = 14. Otherwise each term is also scaled by PCTFROM: with
                                ' 0.5 and 0.25 that gives (3 + 2) / 1.0 = 5.
                                If bIsVar Then
                                    dValue = dValue + (pVal.Value * pTSHolder.PctTo)
                                    dPctTO = dPctTO + pTSHolder.PctTo
                                Else
                                    dValue = dValue + (pVal.Value * pTSHolder.PctTo * pTSHolder.PctFrom)
                                    dPctTO = dPctTO + pTSHolder.PctTo
                                End If
                            End If
                        Next
                        ' When no fragment has a value for the time step, the share sum is zero
                        ' and a row with value 0 is still written.
                        If dPctTO <> 0 Then
                            dValue = dValue / dPctTO
                        Else
                            dValue = dValue
                        End If
                        pRowBuffer.Value(iTSvalue) = dValue
                        pRowBuffer.Value(iTSTime) = strDateTime
                        pRowBuffer.Value(idIndexKeyTo) = dToKey


                        ' Each row records the value, the time step, the target polygon key and
                        ' the type id of the current pass.
                        pRowBuffer.Value(iVarID) = pTypeIDValue
                        pCursor.InsertRow(pRowBuffer)
                    Next

                    'Next feature
                    pFeatFrom = pFeatureCur.NextFeature
                Loop

            Next

            DoTSValueTransfer = 0
            Exit Try

        Catch ex As Exception
            ' Any exception returns -1, and the remote edit session is still stopped with saving
            ' in Finally.
            DoTSValueTransfer = -1
            Exit Try
        Finally
            If Not pWorkspace Is Nothing Then
                If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                    If Not pWkEdit Is Nothing Then
                        If pWkEdit.IsBeingEdited Then
                            pWkEdit.StopEditOperation()
                            pWkEdit.StopEditing(True)
                        End If
                    End If
                End If
            End If
            If Not pFeatureCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCur)
                pFeatureCur = Nothing
            End If
            If Not pFeatureCursOut Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursOut)
                pFeatureCursOut = Nothing
            End If
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Splits strIn at each occurrence of strToken, fills strArray with the pieces from index 0 and
    ''' returns their count. Empty pieces are kept: "a,,b" gives {"a","","b"} and 3, ",a" gives
    ''' {"","a"} and 2, and an empty input gives {""} and 1.
    ''' </summary>
    Private Function StringParser(ByVal strIn As String, ByVal strToken As String, ByRef strArray() As String) As Short

        Dim strTemp As String
        Dim strOut As String
        Dim idx1 As Short
        Dim idx2 As Short
        Dim idx3 As Short
        Dim intTokenLen As Short
        ' Pieces are stored under their 1-based position as a string key and read back by index
        ' when the array is filled.
        Dim vStr As New Collection

        intTokenLen = Len(strToken)
        If vStr.Count > 0 Then
            For idx1 = vStr.Count To 1
                vStr.Remove(idx1)
            Next idx1
        End If

        ' Reset position to start of buffer
        idx1 = 0
        strTemp = strIn

        ' Check for consecutive tokens
        Do While Mid(strTemp, 1, intTokenLen) = strToken
            ' Each leading token adds an empty piece and is stripped, so the delimiter search
            ' below starts at real text.
            idx1 = idx1 + 1
            vStr.Add("", CStr(idx1))
            strTemp = Right(strTemp, Len(strTemp) - intTokenLen)
        Loop

        ' Look for first token delimiter
        idx3 = InStr(strTemp, strToken)
        Do While idx3 > 0

            ' Cumulative number of strings
            idx1 = idx1 + 1

            ' idx2 is the full input length, never shorter than what remains, so the Mid below
            ' always takes everything after the delimiter.
            idx2 = Len(strIn)

            ' Extract substring
            strOut = Mid(strTemp, 1, idx3 - 1)
            vStr.Add(strOut, CStr(idx1))

            ' Remove previous substring from input string
            strTemp = Mid(strTemp, CShort(idx3 + intTokenLen), idx2 - (idx3 + intTokenLen) + 1)

            idx3 = InStr(strTemp, strToken)
        Loop

        ' Whatever follows the last delimiter, even if empty, is always added as the final piece,
        ' so the count is at least 1.
        idx1 = idx1 + 1
        vStr.Add(strTemp, CStr(idx1))

        ' ReDim sizes the caller's array to exactly the piece count.
        ReDim strArray(idx1 - 1)

        For idx3 = 1 To idx1
            strArray(idx3 - 1) = vStr.Item(idx3)
        Next idx3

        StringParser = idx1
        vStr = Nothing
    End Function

    ''' <summary>
    ''' Replaces each occurrence of StrRemove with strReplace by splitting on it and rejoining:
    ''' "a-b-c" with "-" and "+" gives "a+b+c". Input without StrRemove comes back unchanged as a
    ''' single piece.
    ''' </summary>
    Private Function StringReplaceChars(ByVal strIn As String, ByVal StrRemove As String, ByVal strReplace As String) As String

        Dim lngRetVal As Short
        Dim strOut As String
        Dim strArray() As String
        Dim i As Short

        strOut = strIn
        lngRetVal = StringParser(strIn, StrRemove, strArray)

        If lngRetVal > 0 Then
            strOut = ""
            For i = 0 To lngRetVal - 1
                If i = 0 Then
                    strOut = strArray(i)
                Else
                    strOut = strOut & strReplace & strArray(i)
                End If
            Next i
        End If

        StringReplaceChars = strOut

        Erase strArray
        strOut = ""
    End Function

    ''' <summary>
    ''' Counts non-overlapping occurrences of strChar as pieces minus one: "a,b,c" with "," gives 2,
    ''' and text without strChar gives 0. Under On Error Resume Next, a failing split leaves
    ''' ArrayVals at 0, so the result is -1.
    ''' </summary>
    Private Function StringCharCnt(ByVal strIn As String, ByVal strChar As String) As Short

        On Error Resume Next
        Dim strArray() As String
        Dim ArrayVals As Short

        ArrayVals = StringParser(strIn, strChar, strArray)
        StringCharCnt = ArrayVals - 1
    End Function
End Class
End Namespace
