' Helpers that copy, convert, measure and dissolve features in ArcGIS feature classes. They export
' features with optional reprojection and GRIDCODE carry-over, drape 2D polylines on a surface to
' build 3D features, move Z values from source lines onto joined lines, read unit factors from
' projected spatial references, and run dissolves. Copy2DFeaturesTo3D depends on CopyFieldValues
' for attributes and on GetMinMaxElevFrom3DLine for elevation fields, and the editing methods wrap
' their writes in a geoprocessing edit session. Most methods catch exceptions and return a
' sentinel such as False, -1, 0, "" or Nothing, with the text in a ByRef message, and COM cursors
' and buffers are released in Finally blocks.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing

Imports System.Collections.Generic
Imports System.Runtime.InteropServices


Partial Public Class GDBHelper
    ''' <summary>
    ''' convert features from fromFeatureClass to toFeatureClass
    ''' </summary>
    Public Shared Function ExportFeatureClass(ByVal fromFeatureClass As IFeatureClass, _
                  ByVal toFeatureClass As IFeatureClass, ByVal doProject As Boolean, _
                  ByRef exceptionMessage As String) As Boolean
        ' Declared outside the Try so the Finally block can release the cursor even when the copy
        ' loop throws partway through.
        Dim pFeatCur As IFeatureCursor = Nothing
        Try
            Dim pTopoDS As IGeoDataset
            Dim sSpRef As ISpatialReference
            Dim pFeature As IFeature
            Dim pNewFeature As IFeature
            Dim oGeometry As IGeometry
            Dim lOldGridcodeIdx As Long
            Dim lNewGridcodeIdx As Long

            ' The target's spatial reference is read through IGeoDataset; it is used only when
            ' doProject asks for reprojection.
            pTopoDS = toFeatureClass
            sSpRef = pTopoDS.SpatialReference

            ' FindField gives -1 when GRIDCODE is absent, so either class may lack the field; the
            ' value is copied only when both indices were found.
            lOldGridcodeIdx = fromFeatureClass.FindField("GRIDCODE")
            lNewGridcodeIdx = toFeatureClass.FindField("GRIDCODE")

            ' A non-recycling cursor returns a separate feature object on each NextFeature, so the
            ' source feature stays valid while the new one is filled.
            pFeatCur = fromFeatureClass.Search(Nothing, False)
            pFeature = pFeatCur.NextFeature
            While Not pFeature Is Nothing
                ' CreateFeature makes the target row at once; its shape and GRIDCODE are written
                ' only when Store runs below.
                pNewFeature = toFeatureClass.CreateFeature
                If doProject Then
                    ' ShapeCopy is projected so the source feature's own geometry is not altered
                    ' by the projection.
                    oGeometry = pFeature.ShapeCopy
                    oGeometry = GeometryHelper.projectGeo(oGeometry, sSpRef, "", "")
                    pNewFeature.Shape = oGeometry
                Else
                    ' Without projection the source geometry is assigned unchanged, so its
                    ' coordinates are taken as already being in the target's reference.
                    pNewFeature.Shape = pFeature.Shape
                End If

                If Not lNewGridcodeIdx = -1 And Not lOldGridcodeIdx = -1 Then
                    pNewFeature.Value(lNewGridcodeIdx) = pFeature.Value(lOldGridcodeIdx)
                End If

                pNewFeature.Store()

                pFeature = pFeatCur.NextFeature
            End While

            ' True means every source feature was stored; on an exception the features stored
            ' before it remain in the target.
            Return True

        Catch ex As Exception
            ' The message and the stack trace are joined with a comma so the caller gets both in
            ' one string.
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return False
        Finally
            If Not pFeatCur Is Nothing Then
                Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Copy features from 2D feature class to 3D feature class. elevations are assigned from the surface
    ''' </summary>
    Public Shared Function Copy2DFeaturesTo3D(ByVal fromFeatureClass As IFeatureClass, _
                     ByVal toFeatureClass As IFeatureClass, _
                     ByVal surface As ISurface, _
                     ByVal rasterlayer As IRasterLayer, _
                     ByVal zFactor As Double, _
                     ByVal trackCancel As ITrackCancel, _
                     ByRef exMessage As String, _
                     Optional ByVal iMinElevFieldIndex As Integer = -1, _
                     Optional ByVal iMaxElevFieldIndex As Integer = -1 _
                     ) As Boolean

        ' These COM objects are declared outside the Try so the Finally block can release each one
        ' on success, cancel or failure.
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim fBuffer As IFeatureBuffer = Nothing
        Dim pGeoUtil As IGPUtilities2 = Nothing
        Dim pcursor As IFeatureCursor = Nothing
        Try
            pGeoUtil = New GPUtilitiesClass
            Dim pFeature As IFeature
            Dim pNewGeometry As IGeometry = Nothing
            Dim i As Long = 0
            Dim iTotalNumFeatures As Long
            Dim pStepProg As IStepProgressor = Nothing
            ' Progress is shown only when a cancel tracker is given and it also supports
            ' IStepProgressor; a failed cast is swallowed and leaves pStepProg Nothing.
            If Not trackCancel Is Nothing Then
                Try
                    pStepProg = trackCancel
                Catch ex As Exception

                End Try
                iTotalNumFeatures = fromFeatureClass.FeatureCount(Nothing)
            End If
            Dim lProgressStepValue As Integer
            If Not pStepProg Is Nothing Then
                pStepProg.MinRange = 0
                pStepProg.MaxRange = iTotalNumFeatures
                pStepProg.Message = "Assigning Z values..."
                pStepProg.Position = 0
                ' One step per 1% of features: 12,345 features gives 123.45, stored as 123; under
                ' 100 features the value rounds toward 0 and is raised to 1 so the Mod below never
                ' divides by zero.
                lProgressStepValue = iTotalNumFeatures / 100
                If lProgressStepValue < 1 Then lProgressStepValue = 1
                pStepProg.Show()
            End If

            ' The edit session must be open on the target before the insert cursor is made; it is
            ' closed with False on success and with True on cancel or error.
            pGeoUtil.SetupEditSession(toFeatureClass)
            ' A buffered insert cursor (True) holds inserted rows until Flush, which is why the
            ' loop flushes every 2500 features and once more after the loop.
            pFeatureCursor = toFeatureClass.Insert(True)
            ' One buffer is reused for every feature; each insert overwrites its shape, the copied
            ' fields and the elevation fields.
            fBuffer = toFeatureClass.CreateFeatureBuffer()

            pcursor = fromFeatureClass.Search(Nothing, False)
            pFeature = pcursor.NextFeature
            While Not pFeature Is Nothing
                If Not trackCancel Is Nothing Then
                    ' A cancel ends the edit session the same way as the error path and returns
                    ' False with a cancel message.
                    If Not trackCancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        pGeoUtil.CleanupEditSession(True)
                        If Not pStepProg Is Nothing Then
                            pStepProg.Hide()
                        End If
                        Return False
                    End If
                End If

                ' DirectCast needs polyline input; any other shape type throws and is reported
                ' through the Catch block.
                Dim pPolyline As IPolyline = DirectCast(pFeature.ShapeCopy, IPolyline)

                ' ZFactor is set on the shared surface object and stays set on it after this
                ' method returns.
                surface.ZFactor = zFactor
                surface.InterpolateShape(pPolyline, pNewGeometry)

                '-----------------------------------------------------------------------------------------------------------
                'check if the interpolateShape method generate a valid shape
                If Not pNewGeometry Is Nothing Then
                    'InterpolateShape method generates a geometry correctly, but its length does not match perimeter length.
                    If Not pNewGeometry.IsEmpty Then
                        Dim pTempCurve As ICurve = pNewGeometry
                        ' Any length difference, however small, counts as a mismatch: 100.0
                        ' against 100.0000001 sends the line to Convert2DTo3D instead.
                        If Math.Abs(CType(pPolyline, ICurve).Length - pTempCurve.Length) > 0 Then
                            pNewGeometry = Convert2DTo3D(pPolyline, surface, rasterlayer, zFactor)
                        End If
                    End If

                Else
                    pPolyline = DirectCast(pFeature.ShapeCopy, IPolyline)
                    ' When InterpolateShape gives no geometry at all, the feature is rebuilt from
                    ' a fresh shape copy through Convert2DTo3D.
                    pNewGeometry = Convert2DTo3D(pPolyline, surface, rasterlayer, zFactor)
                    If Not pNewGeometry Is Nothing Then
                        If pNewGeometry.IsEmpty = True Then
                            pPolyline = DirectCast(pFeature.ShapeCopy, IPolyline)
                        End If
                    End If
                End If
                '------------------------------------------------------------------------------------------------------------
                If Not pNewGeometry Is Nothing Then
                    ' Features that end with no geometry or an empty one are not inserted, though
                    ' they still count toward progress and the flush counter.
                    If pNewGeometry.IsEmpty = False Then
                        ' Marking the geometry Z-aware keeps its Z values when it is assigned to
                        ' the Z-enabled target buffer.
                        DirectCast(pNewGeometry, IZAware).ZAware = True
                        fBuffer.Shape = pNewGeometry
                        ' A copy failure ends the run with its message.
                        If Not CopyFieldValues(pFeature, fBuffer, exMessage) Then
                            ' Throwing sends the copy failure to the Catch block, which ends the
                            ' edit session and adds the stack trace to the message.
                            Throw New Exception(exMessage)
                        End If

                        ' Elevation fields are written only when the caller passed a target field
                        ' index of 0 or more for them.
                        If iMaxElevFieldIndex > -1 Or iMinElevFieldIndex > -1 Then
                            'retrieve the min/max elevation from the 3d line and copy them to the user specified fields
                            Dim dMinElev As Double
                            Dim dMaxElev As Double
                            ' For a line whose vertices have Z values 12, 15 and 9, this gives a
                            ' minimum of 9 and a maximum of 15.
                            GetMinMaxElevFrom3DLine(pNewGeometry, dMinElev, dMaxElev, exMessage)
                            If iMaxElevFieldIndex > -1 Then
                                fBuffer.Value(iMaxElevFieldIndex) = dMaxElev
                            End If
                            If iMinElevFieldIndex > -1 Then
                                fBuffer.Value(iMinElevFieldIndex) = dMinElev
                            End If
                        End If

                        ' The buffer's current values are added to the insert cursor's pending
                        ' rows, so the same buffer can be refilled for the next feature.
                        pFeatureCursor.InsertFeature(fBuffer)
                    End If
                End If

                ' One counter drives both the progress steps and the flush interval, and it is
                ' reset to 0 after every 2500 features.
                i = i + 1
                If Not pStepProg Is Nothing Then
                    If i Mod lProgressStepValue = 0 Then
                        pStepProg.Step()
                    End If
                End If

                ' Flushing every 2500 processed features limits how many inserted rows wait in the
                ' buffered cursor.
                If i = 2500 Then
                    i = 0
                    pFeatureCursor.Flush()
                End If
                pFeature = pcursor.NextFeature
            End While
            ' The final flush must come before the edit session closes so the last buffered rows
            ' are written inside it.
            If Not pFeatureCursor Is Nothing Then
                pFeatureCursor.Flush()
            End If

            pGeoUtil.CleanupEditSession(False)

            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If

            ' A successful run clears any message left by earlier steps, so callers can test for
            ' an empty message.
            exMessage = ""
            Return True
        Catch ex As Exception
            pGeoUtil.CleanupEditSession(True)
            exMessage = ex.Message & "," & ex.StackTrace
            Return False
        Finally
            ' The buffer and both cursors are released here on every exit path, including the
            ' early return on cancel.
            If Not fBuffer Is Nothing Then
                Marshal.ReleaseComObject(fBuffer)
                fBuffer = Nothing
            End If
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pcursor Is Nothing Then
                Marshal.ReleaseComObject(pcursor)
                pcursor = Nothing
            End If

        End Try
    End Function


    ''' <summary>
    ''' Walks every vertex of every part of a 3D polyline and returns the lowest and highest Z
    ''' through the ByRef arguments.
    ''' </summary>
    Public Shared Function GetMinMaxElevFrom3DLine(ByVal p3DPolyline As IPolyline, ByRef dMinElev As Double, ByRef dMaxElev As Double, ByRef exMessage As String) As Boolean
        Try
            Dim pEnumVer As IEnumVertex = Nothing
            Dim pPoint As IPoint = Nothing
            Dim vid_part As Long = 0
            Dim vid_vertex As Long = 0
            Dim iPartCount As Long = 0
            ' The extremes are seeded so the first vertex replaces both; a line with no vertices
            ' returns True with Double.MaxValue as the minimum and Double.MinValue as the maximum.
            dMinElev = Double.MaxValue
            dMaxElev = Double.MinValue

            ' A polyline is a geometry collection of paths, so each part is read as its own point
            ' collection.
            Dim pGeoColl As IGeometryCollection = p3DPolyline
            iPartCount = pGeoColl.GeometryCount
            For k As Integer = 0 To iPartCount - 1

                'create a new 3D polyline
                Dim pLine As New PolylineClass
                DirectCast(pLine, IZAware).ZAware = True
                ' A fresh point is created for each part; QueryNext fills it in place with the
                ' next vertex's coordinates.
                pPoint = New ESRI.ArcGIS.Geometry.Point
                'set up an enumeration to store the list of vertices of the 3D feature
                pEnumVer = DirectCast(pGeoColl.Geometry(k), IPointCollection).EnumVertices
                ' QueryNext sets the point empty once the part has no more vertices, which is what
                ' ends the While loop below.
                pEnumVer.QueryNext(pPoint, vid_part, vid_vertex)
                'loop through the list of vertices
                Dim dZ As Double
                ' For vertices with Z values 12, 15 and 9 the minimum goes 12 then 9 and the
                ' maximum goes 12 then 15.
                While Not pPoint.IsEmpty
                    'query z value
                    dZ = pPoint.Z
                    'check if this is the current minimum/maximal elevation value
                    If dZ < dMinElev Then
                        dMinElev = dZ
                    End If
                    If dZ > dMaxElev Then
                        dMaxElev = dZ
                    End If
                    'advance to the next vertex in the part and continue
                    pEnumVer.QueryNext(pPoint, vid_part, vid_vertex)
                End While

            Next
            Return True
        Catch ex As Exception
            exMessage = ex.Message & "," & ex.StackTrace
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns "" on success and otherwise the error or cancel text, which it also puts into
    ''' exMessage.
    ''' </summary>
    Public Shared Function AccordionInterpolateZ(ByVal fromFeatureClass As IFeatureClass, _
                                            ByVal toFeatureClass As IFeatureClass, _
                                            ByVal primaryField As String, _
                                            ByVal foreignField As String, _
                                            ByVal trackCancel As ITrackCancel, _
                                            ByRef exMessage As String) As String
        Dim pFeatureCursor As IFeatureCursor = Nothing

        Try
            Dim pGeoUtil As IGPUtilities2 = New GPUtilitiesClass
            Dim pNewGeometry As IGeometry
            Dim i As Long = 0
            Dim pSourceFeature As IFeature

            'join fromFeatureClass to toFeatureClass using the primary and foreign fields
            Dim pRelClass As IRelationshipClass = JoinObjectClassesInMemory(fromFeatureClass, toFeatureClass, _
                                                 esriRelCardinality.esriRelCardinalityOneToOne, primaryField, foreignField, exMessage)

            'set step progressor
            Dim iTotalNumFeatures As Long
            Dim pStepProg As IStepProgressor = Nothing

            If Not trackCancel Is Nothing Then
                Try
                    pStepProg = trackCancel
                Catch ex As Exception

                End Try

                ' The progress range is based on the source feature count even though the loop
                ' below walks the target features.
                iTotalNumFeatures = fromFeatureClass.FeatureCount(Nothing)
            End If
            If Not pStepProg Is Nothing Then
                pStepProg.MinRange = 0
                ' The range is twice the source count, while each target feature advances the bar
                ' by one step.
                pStepProg.MaxRange = iTotalNumFeatures * 2
                pStepProg.StepValue = 1
                pStepProg.Message = "Interpolating Z values from original line to smooth line..."
                pStepProg.Position = 0
                pStepProg.Show()
            End If

            'assign z value to smooth line
            pGeoUtil.SetupEditSession(toFeatureClass)

            ' The target is read with a plain search cursor and each feature is updated through
            ' Store inside the edit session.
            pFeatureCursor = toFeatureClass.Search(Nothing, False)
            Dim pFlowline As IFeature = pFeatureCursor.NextFeature
            While Not pFlowline Is Nothing

                If Not trackCancel Is Nothing Then
                    If Not trackCancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        pGeoUtil.CleanupEditSession(True)
                        Return exMessage
                    End If
                End If

                'get set of features from original line to interpolate Z values from
                Dim pSet As ISet = pRelClass.GetObjectsRelatedToObject(pFlowline)
                'reset the set pointer to first element in the collection
                pSet.Reset()
                pSourceFeature = CType(pSet.Next, IFeature)

                If Not pSourceFeature Is Nothing Then
                    ' exMessage is the only error signal from InterpolateZFromSource, so any
                    ' non-empty text at this point ends the run, including text left by the join
                    ' or passed in by the caller.
                    pNewGeometry = InterpolateZFromSource(pSourceFeature.ShapeCopy, pFlowline.ShapeCopy, exMessage)
                    'if function returned an error message, then exit function
                    If Not exMessage = "" Then
                        pGeoUtil.CleanupEditSession(True)
                        Return exMessage
                    End If

                    ' Marking the result Z-aware keeps the interpolated Z values when the shape is
                    ' stored on the target feature.
                    DirectCast(pNewGeometry, IZAware).ZAware = True

                    pFlowline.Shape = pNewGeometry
                    pFlowline.Store()


                End If

                i = i + 1
                'counter resets every 2500 
                'in order to avoid Geodatabase Exception
                'An error occurred communicating with the DBMS server
                If i = 2500 Then
                    ' Each restart ends the session with False, as on success, so a later cancel
                    ' only reaches edits made since the last restart.
                    pGeoUtil.CleanupEditSession(False)
                    pGeoUtil.SetupEditSession(toFeatureClass)
                    i = 0
                End If
                If Not pStepProg Is Nothing Then
                    ' One step per target feature, matching the StepValue of 1 set above.
                    pStepProg.Step()
                End If

                pFlowline = pFeatureCursor.NextFeature
            End While

            pGeoUtil.CleanupEditSession(False)

            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If
            ' Clearing the message makes success return "" and leaves exMessage empty for the
            ' caller to test.
            exMessage = ""
            Return exMessage

        Catch ex As Exception
            exMessage = ex.Message & "," & ex.StackTrace
            Return exMessage
        Finally
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Copies field values from fromRow to toRowBuffer. the target and source fields have the same name. 
    ''' </summary>
    ''' <param name="fromRow">Source row</param>
    ''' <param name="toRowBuff">Target row buffer</param>
    Public Shared Function CopyFieldValues(ByVal fromRow As IRow, _
                                                ByVal toRowBuff As IRowBuffer, _
                                                ByRef exMessage As String _
                                                ) As Boolean
        Try
            Dim pFromFields As IFields
            ' Fields are matched by name and not by position, so the two classes may order their
            ' fields differently.
            pFromFields = fromRow.Table.Fields

            Dim pField As IField
            Dim pToFields As IFields
            pToFields = toRowBuff.Fields
            For i As Integer = 0 To pFromFields.FieldCount - 1
                pField = pFromFields.Field(i)

                ' Do not inherit shape field or related fields since this is handled seperatley
                If StrComp(UCase(pField.Name), "SHAPE", CompareMethod.Text) = 0 Or _
                    StrComp(UCase(pField.Name), "SHAPE_LENG", CompareMethod.Text) = 0 Or _
                    StrComp(UCase(pField.Name), "SHAPE_LENGTH", CompareMethod.Text) = 0 Or _
                    StrComp(UCase(pField.Name), "SHAPE_AREA", CompareMethod.Text) = 0 Then
                    Continue For
                End If

                'only copy the fields that are not read only
                If Not DirectCast(pField, IFieldEdit).Editable Then Continue For
                ' FindField gives -1 when the target has no field with this exact name.
                Dim lToFieldIdx As Long = pToFields.FindField(pField.Name)
                'for non-geodatabase feature class, the field name maybe like SDO_GEOMETRY.NUM
                If lToFieldIdx = -1 AndAlso pField.Name.Contains(".") Then
                    Dim splitName() As String = pField.Name.Split("."c)
                    lToFieldIdx = pToFields.FindField(splitName(splitName.Length - 1))
                End If

                ' Source fields with no matching target field are skipped without an error.
                If Not lToFieldIdx = -1 Then
                    toRowBuff.Value(lToFieldIdx) = fromRow.Value(i)
                End If
            Next

            Return True
        Catch ex As Exception
            ' ToString keeps the exception type, message and stack trace in one string for the
            ' caller.
            exMessage = ex.ToString()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gets the XY unit factor from the spatial reference of a given geodataset
    ''' </summary>
    ''' <param name="geoData">Given geodataset</param>
    ''' <param name="exceptionMessage">Exception message</param>
    Public Shared Function ReturnMetersPerLinearUnit(ByVal geoData As IGeoDataset, ByRef exceptionMessage As String) As Double
        Try
            Dim pSpatialReference As ISpatialReference = geoData.SpatialReference

            ' Geographic references are rejected as well as missing ones, since only a projected
            ' system supplies a coordinate unit here; -1 signals failure.
            If pSpatialReference Is Nothing Or Not TypeOf pSpatialReference Is IProjectedCoordinateSystem Then
                exceptionMessage = "Please specify the spatial reference for the dataset!"
                Return -1
            End If

            Dim pUnit As ILinearUnit = CType(pSpatialReference, IProjectedCoordinateSystem).CoordinateUnit

            If pUnit Is Nothing Then
                exceptionMessage = "Spatial reference does not have linear unit."
                Return -1
            End If
            ' For example, a projection in international feet returns 0.3048, and one in meters
            ' returns 1.
            Return pUnit.MetersPerUnit

        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Gets the XY unit factor from the spatial reference of a given geodataset or the current map
    ''' </summary>
    ''' <param name="geoData">Given geodataset</param>
    ''' <param name="exceptionMessage">Exception message</param>
    Public Shared Function ReturnZUnitFactor(ByVal geoData As IGeoDataset, ByVal map As IMap, ByRef exceptionMessage As String) As Double
        Try
            Dim pSpatialReference As ISpatialReference = geoData.SpatialReference
            ' The dataset's reference is preferred, and the map's is used only when the dataset
            ' has no projected one; a Nothing map then throws and returns 0.
            If pSpatialReference Is Nothing Or Not TypeOf pSpatialReference Is IProjectedCoordinateSystem Then
                pSpatialReference = map.SpatialReference
                If pSpatialReference Is Nothing Or Not TypeOf pSpatialReference Is IProjectedCoordinateSystem Then
                    exceptionMessage = "Please specify the spatial reference for the dataset or the map!"
                    Return 0
                End If
            End If

            Dim pPj As IProjectedCoordinateSystem = pSpatialReference
            Dim pZunit = pPj.ZCoordinateUnit()
            If pZunit Is Nothing Then
                exceptionMessage = "Spatial reference does not have z unit."
                Return 0
            End If

            Dim pXYunit As ILinearUnit = CType(pSpatialReference, IProjectedCoordinateSystem).CoordinateUnit

            If pXYunit Is Nothing Then
                exceptionMessage = "Spatial reference does not have xy unit."
                Return 0
            End If
            ' The factor converts Z units to XY units: Z in feet (0.3048) over XY in meters (1)
            ' gives 0.3048; 0 signals failure.
            Return pZunit.MetersPerUnit / pXYunit.MetersPerUnit

        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return 0
        End Try
    End Function

    Public Shared Function ReturnZUnitFactorGP(ByVal geoData As IGeoDataset, _
                                               ByVal messages As IGPMessages, _
                                               ByRef exceptionMessage As String) As Double
        Try
            Dim pSpatialReference As ISpatialReference = geoData.SpatialReference
            ' There is no map fallback here; a missing or unprojected reference returns 0 and also
            ' reports the text to the geoprocessing messages when they are given.
            If pSpatialReference Is Nothing Or Not TypeOf pSpatialReference Is IProjectedCoordinateSystem Then
                exceptionMessage = "The dataset does not have spatial reference. Please specify a valid spatial reference!"
                If Not messages Is Nothing Then
                    messages.AddMessage(exceptionMessage)
                End If
                Return 0
            End If

            Dim pPj As IProjectedCoordinateSystem = pSpatialReference
            Dim pZunit = pPj.ZCoordinateUnit()
            If pZunit Is Nothing Then
                If Not messages Is Nothing Then
                    messages.AddWarning("Spatial reference does not have z unit. Assuming ZUnit is the same as linear unit and zfactor = 1")
                End If
                ' A missing Z unit is not a failure here: a warning is added and a factor of 1 is
                ' assumed.
                Return 1
            End If

            Dim pXYunit As ILinearUnit = CType(pSpatialReference, IProjectedCoordinateSystem).CoordinateUnit

            If pXYunit Is Nothing Then
                If Not messages Is Nothing Then
                    messages.AddWarning("Spatial reference does not have z unit. Assuming ZUnit is the same as linear unit and zfactor = 1")
                End If
                Return 1
            End If
            Dim dZfactor As Double
            dZfactor = pZunit.MetersPerUnit / pXYunit.MetersPerUnit
            ' Rounding to five decimals snaps near-unit ratios to exactly 1, so 0.999999 becomes 1
            ' while 0.3048 is kept as it is.
            If Math.Round(dZfactor, 5) = 1 Then dZfactor = 1
            Return dZfactor

        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Gets the XY unit factor from the spatial reference of a given geodataset or the current map
    ''' </summary>
    ''' <param name="geoData">Given geodataset</param>
    ''' <param name="exceptionMessage">Exception message</param>
    Public Shared Function ReturnLinearUnitFactor(ByVal geoData As IGeoDataset, ByVal map As IMap, ByRef exceptionMessage As String) As Double
        Try
            Dim pSpatialReference As ISpatialReference = geoData.SpatialReference
            ' Same dataset-then-map lookup as ReturnZUnitFactor, with 0 returned when neither has
            ' a projected reference.
            If pSpatialReference Is Nothing Or Not TypeOf pSpatialReference Is IProjectedCoordinateSystem Then
                pSpatialReference = map.SpatialReference
                If pSpatialReference Is Nothing Or Not TypeOf pSpatialReference Is IProjectedCoordinateSystem Then
                    exceptionMessage = "Please specify the spatial reference for the dataset or the map!"
                    Return 0
                End If
            End If

            Dim pXYunit As ILinearUnit = CType(pSpatialReference, IProjectedCoordinateSystem).CoordinateUnit

            If pXYunit Is Nothing Then
                exceptionMessage = "Spatial reference does not have linear unit."
                Return 0
            End If
            ' Returns the unit's ConversionFactor, whereas ReturnMetersPerLinearUnit reads
            ' MetersPerUnit.
            Return pXYunit.ConversionFactor

        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return 0
        End Try
    End Function

    Public Shared Function ReturnLinearUnitName(ByVal geoData As IGeoDataset, ByRef exceptionMessage As String, Optional ByVal map As IMap = Nothing) As String
        Try
            Dim pSpatialReference As ISpatialReference = geoData.SpatialReference
            If pSpatialReference Is Nothing Or Not TypeOf pSpatialReference Is IProjectedCoordinateSystem Then
                ' The map is optional here, so with no map the dataset's reference alone decides,
                ' and "" signals failure.
                If Not map Is Nothing Then
                    pSpatialReference = map.SpatialReference
                End If
                If pSpatialReference Is Nothing Or Not TypeOf pSpatialReference Is IProjectedCoordinateSystem Then
                    exceptionMessage = "Please specify the spatial reference for the dataset or the map!"
                    Return ""
                End If
            End If

            Dim pXYunit As ILinearUnit = CType(pSpatialReference, IProjectedCoordinateSystem).CoordinateUnit

            If pXYunit Is Nothing Then
                exceptionMessage = "Spatial reference does not have linear unit."
                Return ""
            End If
            Return pXYunit.Name

        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return ""
        End Try
    End Function

    Public Shared Function DissolveFeatures(ByVal inputLayer As IFeatureLayer, _
                                            ByVal workspace As IWorkspace, _
                                            ByVal dissolveField As String, _
                                            ByVal summaryFields As String, _
                                            ByVal name As String, _
                                            ByRef exceptionMessage As String) As IFeatureClass

        Try
            ' A feature layer is read as its table for the dissolve, while the feature class
            ' supplies the output's shape field name and type.
            Dim pInputTable As ITable = CType(inputLayer, ITable)
            Dim pFeatureClass As IFeatureClass = inputLayer.FeatureClass
            If pInputTable Is Nothing Then
                exceptionMessage = "Input table is nothing"
                Return Nothing
            End If
            '*** define the output feature class ***
            Dim pFeatureClassName As IFeatureClassName = New FeatureClassName
            ' The output name object describes a simple feature class with the input's shape field
            ' name and geometry type.
            pFeatureClassName.FeatureType = esriFeatureType.esriFTSimple
            pFeatureClassName.ShapeFieldName = pFeatureClass.ShapeFieldName
            pFeatureClassName.ShapeType = pFeatureClass.ShapeType

            '*** define the target workspace ***
            Dim pWorkspaceName As IWorkspaceName = New WorkspaceName

            ' The factory ProgID follows the workspace type: a local database whose path ends in
            ' ".gdb" in any case is a file geodatabase and any other is an Access one; other
            ' workspace types leave the ProgID unset.
            If workspace.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriLocalDatabaseWorkspace Then
                pWorkspaceName.WorkspaceFactoryProgID = If(LCase(workspace.PathName).EndsWith(".gdb"), "esriDataSourcesGDB.FileGDBWorkspaceFactory", "esriCore.AccessWorkspaceFactory")
            ElseIf workspace.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriFileSystemWorkspace Then
                pWorkspaceName.WorkspaceFactoryProgID = "esriCore.ShapefileWorkspaceFactory"
            ElseIf workspace.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                pWorkspaceName.WorkspaceFactoryProgID = "esriCore.SdeWorkspaceFactory"
            End If

            pWorkspaceName.PathName = workspace.PathName
            Dim pDatasetName As IDatasetName = pFeatureClassName
            ' The output class takes the given name inside the same workspace path as the input
            ' workspace.
            pDatasetName.Name = name
            pDatasetName.WorkspaceName = pWorkspaceName

            Dim pBasicGP As IBasicGeoprocessor = New BasicGeoprocessorClass
            ' useSelected is False, so every row of the input table is dissolved and not only a
            ' selection; a Nothing result is reported as a failure.
            Dim pOutputFeatClass As IFeatureClass = pBasicGP.Dissolve(pInputTable, False, dissolveField, summaryFields, pDatasetName)
            If pOutputFeatClass Is Nothing Then
                exceptionMessage = "Dissolve operation failed failed"
                Return Nothing
            End If
            Return pOutputFeatClass
        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return Nothing
        End Try

    End Function

    Public Shared Function DissolveFeaturesGP(ByVal inputName As String, _
                                              ByVal outputName As String, _
                          ByVal workspace As IWorkspace, _
                          ByVal dissolveField As String, _
                          ByRef exMessage As String) As IFeatureClass
        Try
            Try
                Dim pGeoProc As New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

                ' The AddOutputsToMap setting is saved and turned off so the tool's output is not
                ' added to a map, then restored after Execute.
                Dim bOutputToMap As Boolean = pGeoProc.AddOutputsToMap
                pGeoProc.AddOutputsToMap = False
                Dim pVariant As ESRI.ArcGIS.esriSystem.IVariantArray
                pVariant = New ESRI.ArcGIS.esriSystem.VarArray
                ' Input and output are given as full paths made from the workspace path, a
                ' backslash and the class name.
                pVariant.Add(workspace.PathName & "\" & inputName)
                pVariant.Add(workspace.PathName & "\" & outputName)
                pVariant.Add(dissolveField)
                ' Runs the Dissolve_management tool with the input path, the output path and the
                ' dissolve field as its arguments.
                pGeoProc.Execute("Dissolve_management", pVariant, Nothing)
                pGeoProc.AddOutputsToMap = bOutputToMap

                ' The result is looked up by the output name in the same workspace and returned as
                ' a feature class.
                Dim dsUtils As New ApFramework.ApUtilsGen
                Return CType(dsUtils.GetDatasetByName(ApFramework.ApUtilsGen.ApSubObjectType.ESRI_DataElement, _
                                                      "", "", outputName, _
                                                      ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureClass, workspace), IFeatureClass)

            Catch ex As Exception
                ' The full exception text is returned through exMessage and the function returns
                ' Nothing; anything thrown outside this inner block is caught by the outer Try,
                ' and the function then returns Nothing without a message.
                exMessage = ex.ToString
                Return Nothing
            End Try
        Catch ex2 As Exception

        End Try
    End Function

End Class
