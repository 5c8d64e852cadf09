' Builds derived line features in one feature class from the features of another, one output row
' per source row. Construct3DLine takes lines from the layer tagged Line2D and gives them Z values
' from the raster tagged RawDEM, writing to Line3D. Smooth3DLine takes Line3D features and writes
' smoothed copies to SmoothLine3D. Both run the same sequence: make sure the target has the
' source's fields, open an edit session and get a cursor from GDBHelper.GetLayerSelection. For
' each source row they delete target rows already linked to its HydroID, then create a row, copy
' the matching attributes and store it. Last, they close the edit session and run
' AssignHydroID_archydro on the target.
Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB


Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Returns "20003" when the selection cannot be read and "20000" on user cancel, and leaves the
    ''' return value unset otherwise. Text for failures, including caught exceptions, goes to
    ''' exMessage.
    ''' </summary>
    Public Shared Function Construct3DLine(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pUtils As ApUtilsGen

        Dim pCursor, pNewCursor As IFeatureCursor
        Dim pFeature, pNewFeat As IFeature
        Dim featCount As Long
        Dim pSelSet As ISelectionSet
        Dim inGPUtil As IGPUtilities2
        Dim pStPrg As IStepProgressor
        Dim line2DHydroIDIndex, line3DArcID As Integer
        Dim id, pNewGeom As ICurve
        Dim pQueryFilter As IQueryFilter
        Dim lineHydroID
        Dim fldCheck As Boolean

        Try
            inGPUtil = New GPUtilities
            pUtils = New ApUtilsGen


            '************Open Layers and set a pointer to layers
            'write field data (HydroID, LineLength, Area Name, Source FC)

            Dim pFLayer, pFLayer2 As IFeatureLayer
            Dim pRLayer As IRasterLayer
            Dim pGeoDS As IGeoDataset

            'Read and write data - this operation reads from a line2DLayer and writes to line3DLayer
            Dim line2DLayer As ApLayer
            ' Layers are found by tag, not by display name, so the caller's ApLayers must hold
            ' layers tagged Line2D, RawDEM and Line3D.
            line2DLayer = apLayers.GetApLayerByTagName("Line2D")
            pFLayer = line2DLayer.pLayer

            Dim line2DFc As IFeatureClass = pFLayer.FeatureClass
            Dim line2DHydroIDApField As ApField

            Dim rawDEMLayer As ApLayer
            rawDEMLayer = apLayers.GetApLayerByTagName("RawDEM")
            pRLayer = rawDEMLayer.pLayer
            pGeoDS = pRLayer.Raster

            Dim line3DLayer As ApLayer
            line3DLayer = apLayers.GetApLayerByTagName("Line3D")
            pFLayer2 = line3DLayer.pLayer
            Dim line3DFc As IFeatureClass = pFLayer2.FeatureClass

            'Make sure that necessary fields are available in the output feature class
            GDBHelper.EnsureFieldsExist(line3DFc, line2DFc.Fields)

            ' The source HydroID and the target's LINE2DID link field are resolved through their
            ' tags. Their actual column names are then looked up with FindField.
            line2DHydroIDApField = line2DLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim LINE2DIDApField As ApField = line3DLayer.Fields.GetApFieldByTagName("LINE2DID")

            line2DHydroIDIndex = line2DFc.FindField(line2DHydroIDApField.Name)
            ' line3DArcID marks the output column that holds the source HydroID. The copy loop
            ' below skips this index so the copied attributes do not overwrite the link.
            line3DArcID = line3DFc.FindField(LINE2DIDApField.Name)
            Dim pWorkspaceEdit As IWorkspace
            pWorkspaceEdit = CType(line3DFc, IDataset).Workspace

            '           ENABLE WORKSPACE EDIT
            inGPUtil.SetupEditSession(line3DFc)

            ' GetLayerSelection returns an empty string on success. Any other result aborts before
            ' a row is touched, closing the edit session with True as the other failure paths do.
            If GDBHelper.GetLayerSelection(pFLayer, pCursor, featCount, exMessage, pSelSet, False) <> "" Then
                exMessage = "Could not get the selection set for " & line2DLayer.Name & ",Operation cancelled!"
                Construct3DLine = CStr(20003)
                inGPUtil.CleanupEditSession(True)
                Exit Function
            End If

            ' The cast fails when trackcancel does not implement IStepProgressor. The empty Catch
            ' leaves pStPrg as Nothing, and all progress updates are then skipped.
            Try
                If trackcancel IsNot Nothing Then
                    pStPrg = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception

            End Try

            If pStPrg IsNot Nothing Then
                pStPrg.Show()

                ' The range is set only for more than one feature, and the loop steps once per
                ' feature. With 10 features the range is 0 to 20 and the last step puts the
                ' position at 10.
                If featCount > 1 Then
                    pStPrg.MaxRange = featCount * 2
                    pStPrg.MinRange = 0
                    pStPrg.Message = "Constructing 3D lines..."
                    pStPrg.StepValue = 1
                    pStPrg.Position = 0
                End If

            End If
            pFeature = pCursor.NextFeature()

            Dim featureIndex As Long = 0
            Dim areaFieldName As String = "", lengthFieldName As String = ""
            Dim fldObj As IField

            ' The geodatabase keeps the area and length fields itself, so their names are
            ' collected here to keep them out of the attribute copy. When the class reports none,
            ' SHAPE_AREA and SHAPE_LENGTH are used as the names to skip.
            fldObj = line3DFc.AreaField
            If Not fldObj Is Nothing Then
                areaFieldName = fldObj.Name
            End If
            fldObj = line3DFc.LengthField
            If Not fldObj Is Nothing Then
                lengthFieldName = fldObj.Name
            End If
            If areaFieldName = "" Then areaFieldName = "SHAPE_AREA"
            If lengthFieldName = "" Then lengthFieldName = "SHAPE_LENGTH"

            Dim iFldCount As Long = line3DFc.Fields.FieldCount
            Dim iFld As Long
            Dim pFieldsTarget As IFields = line3DFc.Fields
            Dim pFieldsSource As IFields = line2DFc.Fields
            Dim pFldTarget As IField, sourceFldIndex As Long

            ' Gathers one "HydroID <id> <message>" line per problem reported by the Z-curve build
            ' or by SetShape, joined with CRLF.
            Dim strFallInFailedThree As String

            While Not pFeature Is Nothing
                featureIndex = featureIndex + 1
                ' The cancel check runs before each feature. On cancel, rows already stored stay
                ' in the edit session, which is closed with True, and the Finally block still
                ' hides the progress bar and releases the cursor.
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        Construct3DLine = CStr(20000)
                        inGPUtil.CleanupEditSession(True)
                        Exit Function
                    End If
                End If
                lineHydroID = pFeature.Value(line2DHydroIDIndex)
                ' A null HydroID skips the deletion of earlier outputs, because there is no value
                ' to match. A row can still be created for that feature, with a null link.
                fldCheck = IsDBNull(lineHydroID)

                ''get the shape of the curve
                id = pFeature.Shape

                If Not fldCheck Then
                    ''in case a cancellation is implemented, first remove all objects
                    ''together the line3D was created before
                    pQueryFilter = New QueryFilter
                    ' The HydroID is joined into the clause without quotes, so it has to be
                    ' numeric. HydroID 57 gives "LINE2DID = 57", which removes any 3D line built
                    ' from this 2D line on an earlier run so re-running does not duplicate it.
                    pQueryFilter.WhereClause = LINE2DIDApField.Name & " = " & lineHydroID

                    ApConfigWork.pApProgMgr.pUtils.Try2RemoveRecords(line3DFc, pQueryFilter)
                End If

                Dim strFallInFailed As String = ""
                Dim bRefVal As Boolean

                ' CreateZCurve4 reports success through its return value and fills pNewGeom with
                ' the Z-enabled curve built against the DEM layer. A message can come back in
                ' strFallInFailed even when it succeeds, which is why the message is checked on
                ' its own first.
                bRefVal = GeometryHelper.CreateZCurve4(id, pRLayer, pNewGeom, strFallInFailed)

                If strFallInFailed <> "" Then
                    If strFallInFailedThree = "" Then
                        strFallInFailedThree = "HydroID " & lineHydroID & " " & strFallInFailed
                    Else
                        strFallInFailedThree = strFallInFailedThree & vbCrLf & "HydroID " & lineHydroID & " " & strFallInFailed
                    End If
                End If

                ' When the curve cannot be built, no output row is created for this feature, but
                ' the loop goes on to the next one.
                If bRefVal Then
                    ' Create a new line in the line3D layer
                    pNewFeat = line3DFc.CreateFeature()

                    pNewFeat.Value(line3DArcID) = lineHydroID

                    For iFld = 0 To iFldCount - 1
                        If iFld <> line3DArcID Then

                            pFldTarget = pFieldsTarget.Field(iFld)
                            ' Fields are skipped when they are the object ID, the geometry, the
                            ' area or length field, or HYDROID, compared without regard to case.
                            ' HYDROID is left empty here and is filled later by
                            ' AssignHydroID_archydro.
                            If Not (pFldTarget.Type = esriFieldType.esriFieldTypeOID) And Not (pFldTarget.Type = esriFieldType.esriFieldTypeGeometry) _
                                And Not UCase(pFldTarget.Name) = UCase(areaFieldName) And Not UCase(pFldTarget.Name) = UCase(lengthFieldName) And Not UCase(pFldTarget.Name) = "HYDROID" Then
                                ' Attributes are matched by name only. A target field with no
                                ' source field of that name keeps its default value.
                                sourceFldIndex = pFieldsSource.FindField(pFldTarget.Name)
                                If sourceFldIndex <> -1 Then
                                    pNewFeat.Value(iFld) = pFeature.Value(sourceFldIndex)
                                End If
                            End If
                        End If
                    Next

                    If Not pNewGeom Is Nothing Then
                        ' When SetShape fails, its message joins the collected problems, and the
                        ' row is still stored below.
                        If Not GDBHelper.SetShape(pNewFeat, pNewGeom, strFallInFailed) Then
                            If strFallInFailedThree = "" Then
                                strFallInFailedThree = "HydroID " & lineHydroID & " " & strFallInFailed
                            Else
                                strFallInFailedThree = strFallInFailedThree & vbCrLf & "HydroID " & lineHydroID & " " & strFallInFailed
                            End If
                        End If
                    End If

                    pNewFeat.Store()
                End If

                ' The cursor moves on before the progress step, so featureIndex in the message is
                ' the number of the feature just finished.
                pFeature = pCursor.NextFeature

                If featCount > 1 Then
                    If Not pStPrg Is Nothing Then
                        pStPrg.Step()
                        pStPrg.Message = "Constructing 3D Line " & featureIndex & ".. Hit Esc to Cancel"
                    End If
                End If

            End While

            ' The cursor is released before the edit session is closed, and set to Nothing so the
            ' Finally block does not release it a second time.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            inGPUtil.CleanupEditSession(False)

            Dim gp As IGeoProcessor
            Dim args As IVariantArray
            gp = New GeoProcessor
            args = New VarArray
            ' The tool runs on the output feature class after the edits are closed, with an empty
            ' second argument, and it can be cancelled through the same trackcancel.
            args.Add(line3DLayer.FullDataPathFC)
            args.Add("")
            gp.Execute("AssignHydroID_archydro", args, trackcancel)

        Catch ex As Exception
            ' Only the message text is kept here. The edit session is closed with True, as on the
            ' other failure paths, and the return value stays unset.
            exMessage = ex.Message
            inGPUtil.CleanupEditSession(True)

        Finally
            ' The Finally block runs after the early Exit Function paths as well, so the progress
            ' bar is always hidden and any cursor still held is released.
            If Not pStPrg Is Nothing Then
                pStPrg.Hide()
            End If

            If Not pNewCursor Is Nothing Then
                Marshal.ReleaseComObject(pNewCursor)
                pNewCursor = Nothing
            End If

            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If


        End Try

    End Function

    ''' <summary>
    ''' Uses the same return codes and exMessage handling as Construct3DLine. The link field is
    ''' LINE3DID, which holds the HydroID of the source Line3D feature.
    ''' </summary>
    Public Shared Function Smooth3DLine(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pCursor, pNewCursor As IFeatureCursor
        Dim pFeature, pNewFeat As IFeature
        Dim featCount As Long
        Dim pSelSet As ISelectionSet
        Dim inGPUtil As IGPUtilities2
        Dim pStPrg As IStepProgressor
        Dim line3DHydroIDIndex, line3DArcID As Integer
        Dim id, pNewGeom As ICurve
        Dim pQueryFilter As IQueryFilter
        Dim lineHydroID
        Dim fldCheck As Boolean
        Dim pApFld, pApFld2 As ApField

        Try
            inGPUtil = New GPUtilities

            Dim line3DLayer As ApLayer
            line3DLayer = apLayers.GetApLayerByTagName("Line3D")
            Dim pFLayer As IFeatureLayer = line3DLayer.pLayer
            Dim line3DFc As IFeatureClass = pFLayer.FeatureClass

            Dim smoothLine3DLayer As ApLayer
            smoothLine3DLayer = apLayers.GetApLayerByTagName("SmoothLine3D")
            ' EnsureFieldsExist copies the Line3D schema into SmoothLine3D, so fields that
            ' Construct3DLine copied from Line2D can carry over again.
            Dim smoothLine3DFc As IFeatureClass = CType(smoothLine3DLayer.pLayer, IFeatureLayer).FeatureClass
            GDBHelper.EnsureFieldsExist(smoothLine3DFc, line3DFc.Fields)

            pApFld = line3DLayer.Fields.GetApFieldByTagName("HYDROID")
            pApFld2 = smoothLine3DLayer.Fields.GetApFieldByTagName("LINE3DID")

            line3DHydroIDIndex = line3DFc.FindField(pApFld.Name)
            line3DArcID = smoothLine3DFc.FindField(pApFld2.Name)


            '           ENABLE WORKSPACE EDIT
            inGPUtil.SetupEditSession(smoothLine3DFc)

            ' A failed selection read aborts before any edit, returning "20003" after closing the
            ' edit session with True.
            If GDBHelper.GetLayerSelection(pFLayer, pCursor, featCount, exMessage, pSelSet, False) <> "" Then

                exMessage = "Could not get the selection set for " & line3DLayer.Name & ", Operation cancelled!"

                Smooth3DLine = CStr(20003)
                inGPUtil.CleanupEditSession(True)
                Exit Function
            End If

            ' As in Construct3DLine, progress is shown only when the cancel tracker is also a step
            ' progressor.
            Try
                If trackcancel IsNot Nothing Then
                    pStPrg = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception

            End Try

            If pStPrg IsNot Nothing Then
                pStPrg.Show()

                If featCount > 1 Then
                    pStPrg.MaxRange = featCount * 2
                    pStPrg.MinRange = 0
                    pStPrg.Message = "Smoothing 3D lines."
                    pStPrg.StepValue = 1
                    pStPrg.Position = 0
                End If

            End If
            pFeature = pCursor.NextFeature()

            Dim featureIndex As Long = 0
            Dim areaFieldName As String = "", lengthFieldName As String = ""
            Dim fldObj As IField

            fldObj = smoothLine3DFc.AreaField
            If Not fldObj Is Nothing Then
                areaFieldName = fldObj.Name
            End If
            fldObj = smoothLine3DFc.LengthField
            If Not fldObj Is Nothing Then
                lengthFieldName = fldObj.Name
            End If
            If areaFieldName = "" Then areaFieldName = "SHAPE_AREA"
            If lengthFieldName = "" Then lengthFieldName = "SHAPE_LENGTH"

            Dim iFldCount As Long = smoothLine3DFc.Fields.FieldCount
            Dim iFld As Long
            Dim pFieldsTarget As IFields = smoothLine3DFc.Fields
            Dim pFieldsSource As IFields = line3DFc.Fields
            Dim pFldTarget As IField, sourceFldIndex As Long

            While Not pFeature Is Nothing
                featureIndex = featureIndex + 1
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        Smooth3DLine = CStr(20000)
                        inGPUtil.CleanupEditSession(True)
                        Exit Function
                    End If
                End If
                lineHydroID = pFeature.Value(line3DHydroIDIndex)
                fldCheck = IsDBNull(lineHydroID)

                ' Any smoothed rows already made from this Line3D HydroID are deleted first,
                ' matched with an unquoted numeric clause such as "LINE3DID = 12".
                If Not fldCheck Then
                    ''in case a cancellation is implemented, first remove all objects
                    ''together the line3D was created before
                    pQueryFilter = New QueryFilter
                    pQueryFilter.WhereClause = pApFld2.Name & " = " & lineHydroID

                    ApConfigWork.pApProgMgr.pUtils.Try2RemoveRecords(smoothLine3DFc, pQueryFilter)
                End If

                ' Here the row is created for every source feature before smoothing, so no
                ' per-feature success check decides whether a row is written.
                pNewFeat = smoothLine3DFc.CreateFeature()

                pNewFeat.Value(line3DArcID) = lineHydroID

                ' The copy rules are the same as in Construct3DLine: the link column, OID,
                ' geometry, area, length and HYDROID fields are skipped, and the others are
                ' matched by name.
                For iFld = 0 To iFldCount - 1
                    If iFld <> line3DArcID Then
                        pFldTarget = pFieldsTarget.Field(iFld)
                        If Not (pFldTarget.Type = esriFieldType.esriFieldTypeOID) And Not (pFldTarget.Type = esriFieldType.esriFieldTypeGeometry) _
                            And Not UCase(pFldTarget.Name) = UCase(areaFieldName) And Not UCase(pFldTarget.Name) = UCase(lengthFieldName) And Not UCase(pFldTarget.Name) = "HYDROID" Then
                            sourceFldIndex = pFieldsSource.FindField(pFldTarget.Name)
                            If sourceFldIndex <> -1 Then
                                pNewFeat.Value(iFld) = pFeature.Value(sourceFldIndex)
                            End If
                        End If
                    End If
                Next

                ' ShapeCopy hands SmoothZCurve a copy of the geometry, so the stored Line3D shape
                ' is not changed by smoothing.
                id = pFeature.ShapeCopy
                Dim refVal As String = ""
                ' The result of SmoothZCurve and the message in refVal are not checked. Whatever
                ' is in pNewGeom afterwards becomes the new shape.
                GeometryHelper.SmoothZCurve(id, pNewGeom, refVal)

                pNewFeat.Shape = pNewGeom

                pNewFeat.Store()

                pFeature = pCursor.NextFeature

                If Not pStPrg Is Nothing Then
                    If featCount > 1 Then
                        pStPrg.Step()
                        pStPrg.Message = "Smoothing 3D Line " & featureIndex & ".. Hit Esc to Cancel"

                    End If
                End If
            End While

            If Not pNewCursor Is Nothing Then
                Marshal.ReleaseComObject(pNewCursor)
                pNewCursor = Nothing
            End If
            ' The edit session is closed with False only after every feature is processed. The
            ' source cursor is released later, in the Finally block.
            inGPUtil.CleanupEditSession(False)


            Dim gp As IGeoProcessor
            Dim args As IVariantArray
            gp = New GeoProcessor
            args = New VarArray
            args.Add(smoothLine3DLayer.FullDataPathFC)
            args.Add("")
            gp.Execute("AssignHydroID_archydro", args, trackcancel)

        Catch ex As Exception
            ' inGPUtil is checked here because the exception could be raised before it is
            ' assigned. ex.ToString keeps the full exception text, stack trace included, in
            ' exMessage.
            If inGPUtil IsNot Nothing Then
                inGPUtil.CleanupEditSession(True)
            End If
            exMessage = ex.ToString

        Finally
            ' Progress is hidden and both cursors are released whether the method ends normally,
            ' by an early exit or by an exception.
            If Not pStPrg Is Nothing Then
                pStPrg.Hide()
            End If

            If Not pNewCursor Is Nothing Then
                Marshal.ReleaseComObject(pNewCursor)
                pNewCursor = Nothing
            End If

            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

        End Try

    End Function


End Class
