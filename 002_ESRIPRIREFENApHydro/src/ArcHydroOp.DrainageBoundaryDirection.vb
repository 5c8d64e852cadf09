' Three shared routines of the ArcHydroOp class that work on hydro layers looked up by tag name in
' an ApLayers set. Two of them orient line features against the lines that cross them, and the
' third writes elevation slice rows for 3D lines into a table. Each one works on the layer's
' current selection, or on every feature of the class when nothing is selected. Each walks those
' features one by one, checks ITrackCancel for cancellation and steps the progressor cast from it.
' Edits run inside an edit session opened through IGPUtilities2, which is committed in batches of
' 2500 features; CleanupEditSession gets False on success and True on cancel or error. Each
' routine returns a status text, sets exMessage on cancel or error, and releases open COM cursors
' in its Finally block.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt


Partial Public Class ArcHydroOp
#Region "Arc Hydro Characterize functions"

  ''' <summary>
  ''' Orients each drainage boundary line against the first PreferentialLink line it intersects,
  ''' then fills the matching DrainConn row with the HydroIDs of the DrainageArea features found at
  ''' the link's two end points.
  ''' </summary>
  Public Overloads Shared Function DrainageBoundaryDirection(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
    Dim pGPUtilities As IGPUtilities2
    Dim pFeatureClass As IFeatureClass
    Dim pFeatureCursor As IFeatureCursor
    Dim pFeature As IFeature
    Dim pFromLineFeatureClass As IFeatureClass
    Dim pTraceInFeatureCur As IFeatureCursor
    Dim pTraceInFeature As IFeature
    Dim pToLineFeatureClass As IFeatureClass
    Dim pTraceOutFeatureCur As IFeatureCursor
    Dim pTraceOutFeature As IFeature

    Dim pTempUtils As New ApUtilsGen
    Dim pDrainageBoundaryTable As ITable
    Dim pDrainConnCursor As ICursor
    Dim pNewDrainageRow As IRow
    Dim pDrainageBoundaryLayer As ApLayer
    Dim pDA_LineFeatureClass As IFeatureClass
    Dim pDA_Cursor As IFeatureCursor
    Dim pDA_LineFeature As IFeature
    Dim pField_DA_ID As ApField
    Dim pSelectionSet As ISelectionSet
    Dim pStepPro As IStepProgressor
    Dim lErrCount As Long
    Dim lEditCount As Long
    Dim pDrainageBoundaryFeatureClass As IFeatureClass
    Dim pFeatureLayer As IFeatureLayer
    Dim pDrainageConnectionLayer As ApLayer
    Dim pField_DrainageBndID As ApField
    Dim pField_InFC_ID As ApField
    Dim pField_OutFC_ID As ApField
    Dim lSelectCount As Long
    Dim pStreamLinkLayer As ApLayer
    Dim pField_StreamDirection As ApField
    Dim lID As Long
    Dim frmBar As Windows.Forms.Form = Nothing
    Dim pQueryFilter As IQueryFilter
    Dim sDrainageBndID As String
    Dim lOutID As Long
    Dim pPolyline As IPolyline
    Dim pDA_Layer As ApLayer
    Dim pField_DA_HydroID As ApField
    Dim objDA_ID As Object
    Dim pSpatialfilter As ISpatialFilter
    Dim pTopoOperator As ITopologicalOperator
    Dim tempGeo As IGeometry
    Dim tempGeo2 As IGeometry
    Dim tempPolyline As ICurve
    Dim tempPolyline2 As ICurve
    Dim objInPCHydroID As Object
    Dim objOutPCHydroID As Object
    Dim nCount As Long

    Try
      pGPUtilities = New GPUtilities

      pDrainageBoundaryLayer = apLayers.GetApLayerByTagName("DrainageBoundary")
      pFeatureLayer = pDrainageBoundaryLayer.pLayer
      pFeatureClass = pFeatureLayer.FeatureClass
      ' This is called before any ApField.index of this layer is read in the loop below, so the
      ' indexes are tied to this feature class.
      pDrainageBoundaryLayer.Fields.UpdateFieldsIndex(pFeatureClass)
      pSelectionSet = CType(pFeatureLayer, IFeatureSelection).SelectionSet
      ' An empty selection means the whole class is processed, so a run with nothing selected
      ' touches every boundary.
      If pSelectionSet.Count = 0 Then
        pSelectionSet = pFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
      End If
      pField_DA_ID = pDrainageBoundaryLayer.Fields.GetApFieldByTagName("HYDROID")

      ' DrainConn rows are keyed by the boundary HydroID in the FEATUREID field, and the loop
      ' writes the In and Out HydroIDs into FEATUREID1 and FEATUREID2.
      pDrainageConnectionLayer = apLayers.GetApLayerByTagName("DrainConn")
      pDrainageBoundaryTable = pDrainageConnectionLayer.pTable
      pDrainageConnectionLayer.Fields.UpdateFieldsIndex(pDrainageBoundaryTable)
      pField_DrainageBndID = pDrainageConnectionLayer.Fields.GetApFieldByTagName("FEATUREID")
      pField_InFC_ID = pDrainageConnectionLayer.Fields.GetApFieldByTagName("FEATUREID1")
      pField_OutFC_ID = pDrainageConnectionLayer.Fields.GetApFieldByTagName("FEATUREID2")

      ' Links from this layer are the cutters that decide boundary orientation. Their end points
      ' locate the drainage areas on either side.
      pStreamLinkLayer = apLayers.GetApLayerByTagName("PreferentialLink")
      pToLineFeatureClass = CType(pStreamLinkLayer.pLayer, IFeatureLayer).FeatureClass
      pStreamLinkLayer.Fields.UpdateFieldsIndex(pToLineFeatureClass)

      pDA_Layer = apLayers.GetApLayerByTagName("DrainageArea")
      pFromLineFeatureClass = CType(pDA_Layer.pLayer, IFeatureLayer).FeatureClass
      pDA_Layer.Fields.UpdateFieldsIndex(pFromLineFeatureClass)
      pField_DA_HydroID = pDA_Layer.Fields.GetApFieldByTagName("HYDROID")

      lSelectCount = pSelectionSet.Count

      ' If trackcancel does not implement IStepProgressor, the cast throws, the error is swallowed
      ' and pStepPro stays Nothing, so every progress call below is skipped.
      Try
        If Not trackcancel Is Nothing Then
          pStepPro = trackcancel
        End If
      Catch ex As Exception
      End Try

      If Not pStepPro Is Nothing Then
        pStepPro.MinRange = 0
        pStepPro.MaxRange = lSelectCount * 2
        pStepPro.StepValue = 1
        pStepPro.Message = "Assigning drainage boundary direction"
        pStepPro.Position = 0
        pStepPro.Show()
      End If
      ' One filter is reused for every search. Only its Geometry changes: the boundary line, then
      ' the link's from point, then the link's to point.
      pSpatialfilter = New SpatialFilter
      pSpatialfilter.GeometryField = "SHAPE"
      pSpatialfilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

      pDrainageBoundaryTable.CreateRowBuffer()
      pGPUtilities.SetupEditSession(pFeatureClass)
      If Not messages Is Nothing Then messages.AddMessage("Assigning drainage boundary direction")
      ' Recycling is False, so each returned feature is its own object and can still be stored
      ' after the other searches made inside the loop.
      pSelectionSet.Search(Nothing, False, pFeatureCursor)
      pFeature = pFeatureCursor.NextFeature

      Do Until pFeature Is Nothing
        ' Cancelling aborts the edit session (True), so edits since the last 2500-feature batch
        ' are handled as a failed session. The Finally block still releases the cursors.
        If Not trackcancel Is Nothing Then
          If Not trackcancel.Continue Then
            pGPUtilities.CleanupEditSession(True)
            exMessage = "Operation cancelled by the user!"
            Return exMessage
          End If
        End If
        objDA_ID = pFeature.Value(pField_DA_ID.index)
        ' ShapeCopy gives a detached geometry, so reversing it changes nothing until it is
        ' assigned back to pFeature.Shape.
        tempPolyline = pFeature.ShapeCopy
        pTopoOperator = tempPolyline
        pSpatialfilter.Geometry = tempPolyline
        ' Only the first intersecting link is used, even when several links cross the boundary.
        pTraceOutFeatureCur = pToLineFeatureClass.Search(pSpatialfilter, False)
        pTraceOutFeature = pTraceOutFeatureCur.NextFeature
        If Not pTraceOutFeature Is Nothing Then
          tempPolyline2 = pTraceOutFeature.ShapeCopy
          ' Cut splits the boundary into the parts lying left (tempGeo) and right (tempGeo2) of
          ' the link, as seen along the link's direction.
          pTopoOperator.Cut(tempPolyline2, tempGeo, tempGeo2)
          ' Both parts must exist, meaning the link actually splits the boundary. A boundary that
          ' only touches a link is left as it is, and its DrainConn row is not updated.
          If Not tempGeo Is Nothing And Not tempGeo2 Is Nothing Then
            ' When the start point is not on the left part, the line is reversed. For a boundary
            ' crossed once, it then starts on the left of the link and ends on its right.
            If CType(tempGeo, IRelationalOperator).Disjoint(tempPolyline.FromPoint) Then
              tempPolyline.ReverseOrientation()
              pFeature.Shape = tempPolyline
              pFeature.Store()
            End If
            ' The drainage area under the link's start point supplies the In HydroID.
            pSpatialfilter.Geometry = tempPolyline2.FromPoint
            pTraceInFeatureCur = pFromLineFeatureClass.Search(pSpatialfilter, False)
            pTraceInFeature = pTraceInFeatureCur.NextFeature
            If Not pTraceInFeature Is Nothing Then
              objInPCHydroID = pTraceInFeature.Value(pField_DA_HydroID.index)
            Else
              ' -1 marks "no drainage area at this end", so FEATUREID1 or FEATUREID2 receives -1
              ' instead of DBNull.
              objInPCHydroID = -1
            End If
            If Not pTraceInFeatureCur Is Nothing Then
              Marshal.ReleaseComObject(pTraceInFeatureCur)
              pTraceInFeatureCur = Nothing
            End If

            ' The drainage area under the link's end point supplies the Out HydroID.
            pSpatialfilter.Geometry = tempPolyline2.ToPoint
            pTraceInFeatureCur = pFromLineFeatureClass.Search(pSpatialfilter, False)
            pTraceInFeature = pTraceInFeatureCur.NextFeature
            If Not pTraceInFeature Is Nothing Then
              objOutPCHydroID = pTraceInFeature.Value(pField_DA_HydroID.index)
            Else
              objOutPCHydroID = -1
            End If
            If Not pTraceInFeatureCur Is Nothing Then
              Marshal.ReleaseComObject(pTraceInFeatureCur)
              pTraceInFeatureCur = Nothing
            End If
            ' The IsDBNull tests use And, not AndAlso, so all three are evaluated. Any DBNull
            ' among the IDs leaves the DrainConn table untouched for this boundary.
            If Not IsDBNull(objDA_ID) And Not IsDBNull(objInPCHydroID) And Not IsDBNull(objOutPCHydroID) Then
              pQueryFilter = New QueryFilter
              ' The ID is concatenated without quotes. For example, HydroID 42 gives "<field> =
              ' 42", so it only matches numeric key fields.
              pQueryFilter.WhereClause = pField_DrainageBndID.Name & " = " & objDA_ID
              pDrainConnCursor = pDrainageBoundaryTable.Search(pQueryFilter, False)
              pNewDrainageRow = pDrainConnCursor.NextRow
              ' Only the first matching row is updated, and no row is created when none matches.
              If Not pNewDrainageRow Is Nothing Then
                pNewDrainageRow.Value(pField_InFC_ID.index) = objInPCHydroID
                pNewDrainageRow.Value(pField_OutFC_ID.index) = objOutPCHydroID
                pNewDrainageRow.Store()
              End If
              If Not pDrainConnCursor Is Nothing Then
                Marshal.ReleaseComObject(pDrainConnCursor)
                pDrainConnCursor = Nothing
              End If
            End If
          End If
        End If
        If Not pTraceOutFeatureCur Is Nothing Then
          Marshal.ReleaseComObject(pTraceOutFeatureCur)
          pTraceOutFeatureCur = Nothing
        End If
        ' The counter counts boundaries, not stored rows. Every 2500 of them the session is closed
        ' with False and reopened, committing the batch so far.
        lEditCount = lEditCount + 1
        If lEditCount = 2500 Then
          pGPUtilities.CleanupEditSession(False)
          pGPUtilities.SetupEditSession(pFeatureClass)
          lEditCount = 0
        End If
        If Not pStepPro Is Nothing Then
          pStepPro.Step()
        End If
        pFeature = pFeatureCursor.NextFeature
      Loop

      ' The last, partial batch is committed here.
      pGPUtilities.CleanupEditSession(False)

      If Not pStepPro Is Nothing Then
        pStepPro.Hide()
      End If
      ' On success exMessage is left as the caller passed it, so only the return text signals
      ' success.
      Return "Drainage Boundary Direction computed successfully!"
    Catch ex As Exception
      ' The session is aborted with True. exMessage and the return value both carry the full
      ' exception text.
      If Not pGPUtilities Is Nothing Then pGPUtilities.CleanupEditSession(True)
      exMessage = ex.ToString
      Return ex.ToString
    Finally
      ' Cursors still open after a cancel or an exception are released here. The loop has already
      ' released the ones it closed normally.
      If Not pFeatureCursor Is Nothing Then
        Marshal.ReleaseComObject(pFeatureCursor)
        pFeatureCursor = Nothing
      End If
      If Not pTraceOutFeatureCur Is Nothing Then
        Marshal.ReleaseComObject(pTraceOutFeatureCur)
        pTraceOutFeatureCur = Nothing
      End If
      If Not pTraceInFeatureCur Is Nothing Then
        Marshal.ReleaseComObject(pTraceInFeatureCur)
        pTraceInFeatureCur = Nothing
      End If
      If Not pDrainConnCursor Is Nothing Then
        Marshal.ReleaseComObject(pDrainConnCursor)
        pDrainConnCursor = Nothing
      End If
      ' Pumping messages and forcing a collection with finalizers lets released COM objects
      ' actually be freed before control goes back to the caller.
      System.Windows.Forms.Application.DoEvents()
      GC.Collect()
      GC.WaitForPendingFinalizers()
    End Try
  End Function

  ''' <summary>
  ''' Orients each cross section line by the same left/right test against the first intersecting
  ''' feature of the "Line" layer. It changes geometry only and writes through an update cursor
  ''' rather than Store.
  ''' </summary>
  Public Overloads Shared Function CrossSectionDirection(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
    Dim pGPUtilities As IGPUtilities2
    Dim pFeatureClass As IFeatureClass
    Dim pFeatureCursor As IFeatureCursor
    Dim pFeature As IFeature
    Dim pTraceOutFeatureCur As IFeatureCursor
    Dim pTraceOutFeature As IFeature

    Dim pTempUtils As New ApUtilsGen
    Dim pLineFeatureClass As IFeatureClass
    Dim pCrossSectionLayer As ApLayer
    Dim pLineLayer As ApLayer
    Dim pSelectionSet As ISelectionSet2
    Dim pStepPro As IStepProgressor
    Dim lErrCount As Long
    Dim lEditCount As Long
    Dim pFeatureLayer As IFeatureLayer

    Dim lSelectCount As Long
    Dim pStreamLinkLayer As ApLayer
    Dim lID As Long
    Dim frmBar As Windows.Forms.Form = Nothing
    Dim pQueryFilter As IQueryFilter
    Dim sDrainageBndID As String
    Dim lOutID As Long
    Dim pPolyline As IPolyline
    Dim pDA_Layer As ApLayer
    Dim pDA_LineFeatureClass As IFeatureClass
    Dim pDA_Cursor As IFeatureCursor
    Dim pDA_LineFeature As IFeature
    Dim pField_DA_ID As ApField
    Dim pField_DA_HydroID As ApField
    Dim objDA_ID As Object
    Dim pSpatialfilter As ISpatialFilter
    Dim pTopoOperator As ITopologicalOperator
    Dim tempGeo As IGeometry
    Dim tempGeo2 As IGeometry
    Dim tempPolyline As ICurve
    Dim tempPolyline2 As ICurve
    Dim objInPCHydroID As Object
    Dim objOutPCHydroID As Object
    Dim nCount As Long

    Try
      pGPUtilities = New GPUtilities

      pCrossSectionLayer = apLayers.GetApLayerByTagName("CrossSection")
      pFeatureLayer = pCrossSectionLayer.pLayer
      pFeatureClass = pFeatureLayer.FeatureClass
      pCrossSectionLayer.Fields.UpdateFieldsIndex(pFeatureClass)
      ' ISelectionSet2 is needed because its Update method supplies the update cursor used in the
      ' loop.
      pSelectionSet = CType(pFeatureLayer, IFeatureSelection).SelectionSet
      If pSelectionSet.Count = 0 Then
        pSelectionSet = pFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
      End If

      pLineLayer = apLayers.GetApLayerByTagName("Line")
      pLineFeatureClass = CType(pLineLayer.pLayer, IFeatureLayer).FeatureClass
      pLineLayer.Fields.UpdateFieldsIndex(pLineFeatureClass)

      lSelectCount = pSelectionSet.Count

      Try
        If Not trackcancel Is Nothing Then
          pStepPro = trackcancel
        End If
      Catch ex As Exception
      End Try

      If Not pStepPro Is Nothing Then
        pStepPro.MinRange = 0
        pStepPro.MaxRange = lSelectCount * 2
        pStepPro.StepValue = 1
        pStepPro.Message = "Assigning cross section direction"
        pStepPro.Position = 0
        pStepPro.Show()
      End If
      pSpatialfilter = New SpatialFilter
      pSpatialfilter.GeometryField = "SHAPE"
      pSpatialfilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

      pGPUtilities.SetupEditSession(pFeatureClass)
      If Not messages Is Nothing Then messages.AddMessage("Assigning cross section direction")
      ' An update cursor is opened, so changed shapes must be written back with UpdateFeature on
      ' this same cursor.
      pSelectionSet.Update(Nothing, False, pFeatureCursor)
      pFeature = pFeatureCursor.NextFeature

      Do Until pFeature Is Nothing
        If Not trackcancel Is Nothing Then
          If Not trackcancel.Continue Then
            pGPUtilities.CleanupEditSession(True)
            exMessage = "Operation cancelled by the user!"
            Return exMessage
          End If
        End If
        tempPolyline = pFeature.ShapeCopy
        pTopoOperator = tempPolyline
        pSpatialfilter.Geometry = tempPolyline
        pTraceOutFeatureCur = pLineFeatureClass.Search(pSpatialfilter, False)
        pTraceOutFeature = pTraceOutFeatureCur.NextFeature
        If Not pTraceOutFeature Is Nothing Then
          tempPolyline2 = pTraceOutFeature.ShapeCopy
          ' Same split as for drainage boundaries: tempGeo is the part left of the crossing line,
          ' tempGeo2 the part to the right.
          pTopoOperator.Cut(tempPolyline2, tempGeo, tempGeo2)
          If Not tempGeo Is Nothing And Not tempGeo2 Is Nothing Then
            ' When the start point is not on the left part, the line is reversed. For a line
            ' crossed once, it then starts on the left side of the crossing line.
            If CType(tempGeo, IRelationalOperator).Disjoint(tempPolyline.FromPoint) Then
              tempPolyline.ReverseOrientation()
              pFeature.Shape = tempPolyline
              ' The change goes through the update cursor, and it only reaches the table when the
              ' cursor is flushed.
              pFeatureCursor.UpdateFeature(pFeature)
            End If
          End If
        End If
        If Not pTraceOutFeatureCur Is Nothing Then
          Marshal.ReleaseComObject(pTraceOutFeatureCur)
          pTraceOutFeatureCur = Nothing
        End If
        lEditCount = lEditCount + 1
        ' Here the 2500-feature batch flushes the update cursor instead of cycling the edit
        ' session. The final CleanupEditSession(False) commits the rest.
        If lEditCount = 2500 Then
          pFeatureCursor.Flush()
          lEditCount = 0
        End If
        If Not pStepPro Is Nothing Then
          pStepPro.Step()
        End If
        pFeature = pFeatureCursor.NextFeature
      Loop

      pGPUtilities.CleanupEditSession(False)

      If Not pStepPro Is Nothing Then
        pStepPro.Hide()
      End If
      Return "Cross section direction computed successfully!"
    Catch ex As Exception
      If Not pGPUtilities Is Nothing Then pGPUtilities.CleanupEditSession(True)
      exMessage = ex.ToString
      Return ex.ToString
    Finally
      If Not pFeatureCursor Is Nothing Then
        Marshal.ReleaseComObject(pFeatureCursor)
        pFeatureCursor = Nothing
      End If
      If Not pTraceOutFeatureCur Is Nothing Then
        Marshal.ReleaseComObject(pTraceOutFeatureCur)
        pTraceOutFeatureCur = Nothing
      End If
      System.Windows.Forms.Application.DoEvents()
      GC.Collect()
      GC.WaitForPendingFinalizers()
    End Try
  End Function

  ''' <summary>
  ''' Cuts the elevation range of each 3D line into horizontal slices and writes one BndEWA row per
  ''' slice. Each row gets the slice's bottom, top and mid elevation plus values from
  ''' CalcWidthAreaPeri. The slices are set by a fixed count, a fixed increment, and an optional
  ''' extra extrusion slice above the top.
  ''' </summary>
  Overloads Public Shared Function ElevationWidthAreaCharacterization(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByVal sliceCount As Double = 0, Optional ByVal sliceIncrement As Double = 0, Optional ByVal zFactor As Double = 1, Optional ByVal extrusion As Double = 0, Optional ByVal overwrite As Boolean = False) As String
    Dim pGPUtilities As IGPUtilities2
    Dim pCrossSectionCursor As IFeatureCursor
    Dim pFeatureClass As IFeatureClass

    Dim pTempUtils As ApUtilsGen
    Dim pBndElevationWidthArea As ITable
    Dim pRowBufferEWA As IRowBuffer
    Dim pCusorEWA As ICursor
    Dim pRowEWA As IRow
    Dim pCrossSectionLayer As ApLayer
    Dim pLine3DLayer As ApLayer
    Dim pEWALayer As ApLayer
    Dim pStepPro As IStepProgressor
    Dim lErrCount As Long
    Dim lEditCount As Long
    Dim pFeatureLayer As IFeatureLayer

    Dim pCrossSectionSelectionSet As ISelectionSet
    Dim lSelectCount As Long
    Dim pStreamLinkLayer As ApLayer
    Dim lID As Long
    Dim frmBar As Windows.Forms.Form = Nothing
    Dim pQueryFilter As IQueryFilter
    Dim sDrainageBndID As String
    Dim sCrossSectionCatchment As String
    Dim lOutID As Long
    Dim pPolyline As IPolyline
    Dim pDA_Layer As ApLayer
    Dim pDA_LineFeatureClass As IFeatureClass
    Dim pDA_Cursor As IFeatureCursor
    Dim pDA_LineFeature As IFeature
    Dim pField_DA_ID As ApField
    Dim pField_DA_HydroID As ApField
    Dim objDA_ID As Object
    Dim pSpatialfilter As ISpatialFilter
    Dim pTopoOperator As ITopologicalOperator
    Dim tempGeo As IGeometry
    Dim tempGeo2 As IGeometry
    Dim tempPolyline As ICurve
    Dim tempPolyline2 As ICurve
    Dim objInPCHydroID As Object
    Dim objOutPCHydroID As Object
    Dim nCount As Long
    Dim lngSlicePointer As Integer
    Dim dicStnElevation As ApFramework.dCollection
    Dim pField_Slice_Feature_ID As ApField
    Dim pField_StationElev As ApField
    Dim pField_SliceArea As ApField
    Dim pField_Slice_Width As ApField
    Dim pField_TopElev As ApField
    Dim pField_BottomElev As ApField
    Dim pField_SlicePerimeter As ApField
    Dim pField_CumArea As ApField
    Dim dbVal1 As Double
    Dim dbVal2 As Double
    Dim dbBottomElev As Double
    Dim dbStnElev As Double
    Dim dbLowest As Double
    Dim dbHighest As Double
    Dim pField_Line3D_HydroID As ApField
    Dim lngSliceCount As Long
    Dim lngEWA_FeatureID As Integer
    Dim lngEWA_SliceElevation As Integer
    Dim lngEWA_SliceArea As Integer
    Dim lngEWA_SliceWidth As Integer
    Dim lngEWA_TopElev As Integer
    Dim lngEWA_BottomElev As Integer
    Dim lngEWA_SlicePeri As Integer
    Dim lngEWA_CumArea As Integer
    Dim lng3dHydroID As Integer
    Dim lngFeatureCount As Long
    Dim strHydroID_where As String
    Dim pQueryFilter2 As IQueryFilter
    Dim dbWidth As Double
    Dim dbArea As Double
    Dim dbPeri As Double
    Dim dbCumArea As Double
    Dim bChkField As Boolean
    Dim objTempCol As Collection
    Dim pSelectionSet As ISelectionSet
    Dim bSingleElevation As Boolean

    Try
      pGPUtilities = New GPUtilities

      pLine3DLayer = apLayers.GetApLayerByTagName("Line3D")
      ' The Line3D layer is both the source of the features and of the HydroID field. Column
      ' positions are found with FindField below rather than through ApField indexes.
      pCrossSectionLayer = pLine3DLayer
      pFeatureLayer = pCrossSectionLayer.pLayer
      pFeatureClass = pFeatureLayer.FeatureClass
      pField_Line3D_HydroID = pCrossSectionLayer.Fields.GetApFieldByTagName("HYDROID")

      pEWALayer = apLayers.GetApLayerByTagName("BndEWA")
      pBndElevationWidthArea = pEWALayer.pTable
      ' A non-zero sliceCount selects fixed-count mode (bSingleElevation True). Otherwise
      ' sliceIncrement is used. When both are zero the method returns before any edit session is
      ' opened.
      If sliceCount = 0 Then
        bSingleElevation = False
        If sliceIncrement = 0 Then
          exMessage = "Both slice count and slice increment can not be zero!"
          Return exMessage
        End If
      Else
        bSingleElevation = True
      End If

      Dim dbNewElevation As Double

      pField_Slice_Feature_ID = pEWALayer.Fields.GetApFieldByTagName("FEATUREID")
      pField_StationElev = pEWALayer.Fields.GetApFieldByTagName("SLCELEV")
      pField_SliceArea = pEWALayer.Fields.GetApFieldByTagName("SLCAREA")
      pField_Slice_Width = pEWALayer.Fields.GetApFieldByTagName("SLCWIDTH")
      pField_TopElev = pEWALayer.Fields.GetApFieldByTagName("TOPELEV")
      pField_BottomElev = pEWALayer.Fields.GetApFieldByTagName("BOTTOMELEV")
      pField_CumArea = pEWALayer.Fields.GetApFieldByTagName("CUMAREA")

      pField_SlicePerimeter = pEWALayer.Fields.GetApFieldByTagName("SLCPERIMETER")

      ' FindField returns -1 for a name the table lacks. Each index is resolved once here and
      ' reused for every row.
      lngEWA_FeatureID = pBndElevationWidthArea.FindField(pField_Slice_Feature_ID.Name)
      lngEWA_SliceElevation = pBndElevationWidthArea.FindField(pField_StationElev.Name)
      lngEWA_SliceArea = pBndElevationWidthArea.FindField(pField_SliceArea.Name)
      lngEWA_SliceWidth = pBndElevationWidthArea.FindField(pField_Slice_Width.Name)
      lngEWA_TopElev = pBndElevationWidthArea.FindField(pField_TopElev.Name)
      lngEWA_BottomElev = pBndElevationWidthArea.FindField(pField_BottomElev.Name)
      lngEWA_SlicePeri = pBndElevationWidthArea.FindField(pField_SlicePerimeter.Name)
      lngEWA_CumArea = pBndElevationWidthArea.FindField(pField_CumArea.Name)
      lng3dHydroID = pFeatureClass.FindField(pField_Line3D_HydroID.Name)

      pCrossSectionSelectionSet = CType(pFeatureLayer, IFeatureSelection).SelectionSet
      If pCrossSectionSelectionSet.Count = 0 Then
        pCrossSectionSelectionSet = pFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
      End If
      pCrossSectionSelectionSet.Search(Nothing, False, pCrossSectionCursor)

      lngFeatureCount = pCrossSectionSelectionSet.Count

      Try
        If Not trackcancel Is Nothing Then
          pStepPro = trackcancel
        End If
      Catch ex As Exception
      End Try

      If Not pStepPro Is Nothing Then
        pStepPro.MinRange = 0
        pStepPro.MaxRange = lngFeatureCount * 2
        pStepPro.StepValue = 1
        pStepPro.Message = "Calculating Elevation-Width-Area for line features.."
        pStepPro.Position = 0
        pStepPro.Show()
      End If

      If Not messages Is Nothing Then messages.AddMessage("Calculating Elevation-Width-Area for line features..")

      pGPUtilities.SetupEditSession(pBndElevationWidthArea)
      ' The first pass only collects HydroIDs into an SQL list. For example, HydroIDs 5, 7 and 9
      ' give "(5,7,9)".
      Dim strFeatureIDs As String = ""
      Dim pCrossSectionFeature As IFeature = pCrossSectionCursor.NextFeature
      Do Until pCrossSectionFeature Is Nothing
        If strFeatureIDs = "" Then
          strFeatureIDs = "(" & pCrossSectionFeature.Value(lng3dHydroID)
        Else
          strFeatureIDs = strFeatureIDs & "," & pCrossSectionFeature.Value(lng3dHydroID)
        End If
        pCrossSectionFeature = pCrossSectionCursor.NextFeature
      Loop
      pCrossSectionCursor = Nothing
      strFeatureIDs = strFeatureIDs & ")"
      ' With overwrite, earlier BndEWA rows of the processed lines are deleted first, so a rerun
      ' does not add duplicate slices. Without it, new rows are appended next to the old ones.
      If overwrite Then
        Dim pQueryFilter3 As IQueryFilter
        pQueryFilter3 = New QueryFilter
        pQueryFilter3.WhereClause = pField_Slice_Feature_ID.Name & " in " & strFeatureIDs
        ' Any error from the count or the delete is swallowed, and the old rows then stay in
        ' place.
        Try
          If pBndElevationWidthArea.RowCount(pQueryFilter3) > 0 Then
            pBndElevationWidthArea.DeleteSearchedRows(pQueryFilter3)
          End If
        Catch
        End Try
      End If
      ' A second search reopens the selection, because the first cursor was used up building the
      ' ID list.
      pCrossSectionSelectionSet.Search(Nothing, False, pCrossSectionCursor)
      lngFeatureCount = 0
      pCrossSectionFeature = pCrossSectionCursor.NextFeature
      Do Until pCrossSectionFeature Is Nothing
        If Not trackcancel Is Nothing Then
          If Not trackcancel.Continue Then
            pGPUtilities.CleanupEditSession(True)
            exMessage = "Operation cancelled by the user!"
            Return exMessage
          End If
        End If
        dicStnElevation = New ApFramework.dCollection
        ' Lines with an empty shape write no rows, but they still count toward the batch and the
        ' progress.
        If Not pCrossSectionFeature.Shape.IsEmpty Then
          ' After this call the code reads dbLowest and dbHighest as the bottom and top of the
          ' range to slice, with zFactor passed along.
          dicStnElevation = GetStnElvCollection(pCrossSectionFeature.Shape, dbLowest, dbHighest, zFactor, False)
          ' Fixed-count mode: range 100 to 110 with sliceCount 4 gives a step of 2.5.
          If bSingleElevation = True Then
            lngSliceCount = CLng(sliceCount)
            dbNewElevation = (dbHighest - dbLowest) / lngSliceCount
          Else
            ' Increment mode: range 10 with increment 3 gives CLng(3.33) = 3 slices. CLng rounds
            ' halves to even, so increment 4 gives CLng(2.5) = 2.
            lngSliceCount = CLng((dbHighest - dbLowest) / sliceIncrement)
            dbNewElevation = sliceIncrement
          End If
          ' A positive extrusion adds one more slice, which reaches from dbHighest up to dbHighest
          ' + extrusion.
          If extrusion > 0 Then
            lngSliceCount = lngSliceCount + 1
          End If
          ' The per-feature running values restart at the line's lowest elevation. dbPeri is
          ' cleared so the first width difference starts from zero.
          dbPeri = 0
          dbVal1 = dbLowest
          dbBottomElev = dbLowest
          Dim bFirstLoop As Boolean
          Dim lngSliceEnd As Long
          ' A flat line (lowest = highest) ignores the slice count and gets loop end 1, or 2 with
          ' extrusion.
          If dbLowest = dbHighest Then
            If extrusion > 0 Then
              lngSliceEnd = 2
            Else
              lngSliceEnd = 1
            End If
          Else
            bFirstLoop = True
            lngSliceEnd = lngSliceCount
          End If
          ' The loop runs from 0 to lngSliceEnd inclusive. For a sloped line the pass at 0 writes
          ' a zero-thickness slice at dbLowest, because top and bottom are both dbLowest there.
          ' Example: 100 to 110 in count mode 4 writes tops 100, 102.5, 105, 107.5 and 110.
          For lngSlicePointer = 0 To lngSliceEnd
            ' For a flat line the pass at 0 writes nothing, so it gets one row at its elevation,
            ' plus the extrusion slice when one is set.
            If Not (lngSlicePointer = 0 And dbLowest = dbHighest) Then
              dbVal2 = dbVal1
              ' The slice elevation is the midpoint of bottom and top. For example, bottom 100 and
              ' top 102.5 give 101.25.
              dbStnElev = (dbBottomElev + dbVal2) / 2
              pRowEWA = pBndElevationWidthArea.CreateRow
              pRowEWA.Value(lngEWA_FeatureID) = pCrossSectionFeature.Value(lng3dHydroID)
              pRowEWA.Value(lngEWA_BottomElev) = dbBottomElev
              pRowEWA.Value(lngEWA_TopElev) = dbVal2
              pRowEWA.Value(lngEWA_SliceElevation) = dbStnElev
              ' A flat line has no height to slice, so its area and cumulative area are both its
              ' 2D length, and width and perimeter are 0.
              If dbLowest = dbHighest Then
                dbArea = CType(pCrossSectionFeature.Shape, ICurve).Length
                dbWidth = 0
                dbPeri = 0
                dbCumArea = dbArea
              Else
                ' CalcWidthAreaPeri is called with the slice top. Item 1 is read as area, item 2
                ' as a running total, and item 3 as cumulative area. bFirstLoop is True only on
                ' the first call for each line.
                objTempCol = CalcWidthAreaPeri(dbVal2, dicStnElevation, bFirstLoop)
                bFirstLoop = False
                dbArea = CDbl(objTempCol.Item(1))
                ' Item 2 is a running total, so this slice's share is its increase over the
                ' previous call. For example, 12 after 8 gives 4.
                dbWidth = CDbl(objTempCol.Item(2)) - dbPeri
                dbPeri = CDbl(objTempCol.Item(2))
                dbCumArea = CDbl(objTempCol.Item(3))
              End If

              pRowEWA.Value(lngEWA_SliceArea) = dbWidth
              pRowEWA.Value(lngEWA_SliceWidth) = dbArea
              pRowEWA.Value(lngEWA_SlicePeri) = dbCumArea
              pRowEWA.Value(lngEWA_CumArea) = dbPeri
              pRowEWA.Store()
              ' The next slice starts where this one ended, so the slices stack without gaps.
              dbBottomElev = dbVal2
            End If
            ' With extrusion, the slice before last is clamped to dbHighest in increment mode, and
            ' the last one reaches dbHighest + extrusion. For example, 100 to 110, increment 3,
            ' extrusion 5 gives tops 100, 103, 106, 110 and 115.
            If extrusion > 0 Then
              If lngSlicePointer = lngSliceEnd - 2 And bSingleElevation = False Then
                dbVal1 = dbHighest
              ElseIf lngSlicePointer = lngSliceEnd - 1 Then
                dbVal1 = dbHighest + extrusion
              Else
                dbVal1 = dbVal1 + dbNewElevation
              End If
            Else
              ' Without extrusion, increment mode clamps the final top to dbHighest so it is never
              ' passed. For example, 100 to 110 with increment 3 gives tops 103, 106 and then 110.
              If lngSlicePointer = lngSliceEnd - 1 And bSingleElevation = False Then
                dbVal1 = dbVal1 + (dbHighest - dbVal1)
              Else
                dbVal1 = dbVal1 + dbNewElevation
              End If
            End If
          Next

        End If
        ' Batching counts lines, not slice rows. Every 2500 lines the session on the BndEWA table
        ' is committed and reopened.
        lEditCount = lEditCount + 1
        If lEditCount = 2500 Then
          pGPUtilities.CleanupEditSession(False)
          pGPUtilities.SetupEditSession(pBndElevationWidthArea)
          lEditCount = 0
        End If
        If Not pStepPro Is Nothing Then
          pStepPro.Step()
        End If
        pCrossSectionFeature = pCrossSectionCursor.NextFeature
      Loop
      ' The cursor is released here on the normal path, so the Finally block finds it Nothing and
      ' skips it.
      If Not pCrossSectionCursor Is Nothing Then
        Marshal.ReleaseComObject(pCrossSectionCursor)
        pCrossSectionCursor = Nothing
      End If

      If Not pStepPro Is Nothing Then
        pStepPro.Hide()
      End If
      pGPUtilities.CleanupEditSession(False)
      Return "Line Elevation-Width-Area characterization computed successfully!"
    Catch ex As Exception
      If Not pGPUtilities Is Nothing Then pGPUtilities.CleanupEditSession(True)
      exMessage = ex.ToString
      Return ex.ToString
    Finally
      If Not pCrossSectionCursor Is Nothing Then
        Marshal.ReleaseComObject(pCrossSectionCursor)
        pCrossSectionCursor = Nothing
      End If
    End Try
  End Function

#End Region

End Class
