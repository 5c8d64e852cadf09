' Computes, for each selected drainage polygon, a flow-length line from an inlet point to its
' outlet point across a DEM. It writes that line and its length in miles to a basin-length feature
' class. BasinLength reads three layers and one grid by tag name. For every basin it builds a cost
' raster that is cheapest far from the basin edge, runs a cost distance from the outlet, and
' traces the cost path back from the inlet. The same partial class also runs the Slope_sa
' geoprocessing tool with a Z factor read from the DEM, returns configuration XML as text, and
' wraps point delineation so that errors land in the result hashtable.
Imports System.Collections
Imports System
Imports Microsoft.VisualBasic
Imports System.IO
Imports ESRI.ArcGIS
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst 'SLOPE
Imports ESRI.ArcGIS.DataSourcesRaster 'UNIQUE VALUE
Imports ESRI.ArcGIS.Display
Imports Microsoft.VisualBasic.Strings
Imports System.Xml
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Math

Imports ESRI.PRIREFEN.ApUniqueIDMgr

Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' !! The method can not called multiple times within one code.
    ''' Calculates the basin length for each drainage area
    ''' </summary>
    ''' <param name="aplayers"></param>
    ''' <param name="trackCancel"></param>
    ''' <param name="messages"></param>
    ''' <param name="exMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' JUn 15, 2006 first created
    ''' </history>
    ''' 
    '''DrainageArea,BasinLengthPoint
    Public Shared Function BasinLength(ByRef aplayers As ApLayers, ByRef trackCancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        ' These locals are declared outside the Try because the Catch, the Finally and the
        ' errorHandler label all need them for cleanup.
        Dim aGPUtitlites As IGPUtilities2
        Dim sh As IStepProgressor
        Dim pSelDrainageCursor As IFeatureCursor
        Dim pCustomerCursor4 As IFeatureCursor
        Dim pRA_Env As IRasterAnalysisEnvironment

        Try

            ' The DEM grid, the drainage polygons, the inlet/outlet points and the output
            ' basin-length lines are each found by their tag name in aplayers. Each field index is
            ' refreshed against its table before any index is read.
            Dim pRasterHelper As New RasterHelper
            Dim pGDBHelper As New GDBHelper

            Dim op As New ArcHydroOp
            Dim ApUtils As New ApUtilsGen
            aGPUtitlites = New GPUtilitiesClass

            Dim pDEMGrid As IGeoDataset
            pDEMGrid = CType(aplayers.GetApLayerByTagName("BasinLengthGrid").pLayer, IRasterLayer).Raster
            Dim pDALayer As ApLayer
            pDALayer = aplayers.GetApLayerByTagName("DrainageArea")
            Dim pDrainLayer As ILayer
            pDrainLayer = pDALayer.pLayer
            Dim pDrainFC As IFeatureClass
            pDrainFC = CType(pDrainLayer, IFeatureLayer).FeatureClass
            pDALayer.Fields.UpdateFieldsIndex(CType(pDrainFC, ITable))

            Dim pOutletLayer As ApLayer
            pOutletLayer = aplayers.GetApLayerByTagName("BasinLengthPoint")
            Dim pOutletLayerT As ILayer
            pOutletLayerT = pOutletLayer.pLayer
            Dim pOutletFC As IFeatureClass
            pOutletFC = CType(pOutletLayerT, IFeatureLayer).FeatureClass
            pOutletLayer.Fields.UpdateFieldsIndex(CType(pOutletFC, ITable))

            Dim pBasinLength As ApLayer
            pBasinLength = aplayers.GetApLayerByTagName("BasinLength")
            Dim pBasinLengthLayerT As ILayer
            pBasinLengthLayerT = pBasinLength.pLayer
            Dim pBasinLengthFC As IFeatureClass
            pBasinLengthFC = CType(pBasinLengthLayerT, IFeatureLayer).FeatureClass
            pBasinLength.Fields.UpdateFieldsIndex(CType(pBasinLengthFC, ITable))

            ' DRAINID and SRCTYPE on the point layer identify which drainage polygon a point
            ' belongs to and whether it is an inlet or an outlet. Their names are used to build
            ' the where clauses further down.
            Dim iFieldInlet As Long = pOutletLayer.Fields.GetApFieldByTagName("DRAINID").index
            Dim iFieldSrcType As Long = pOutletLayer.Fields.GetApFieldByTagName("SRCTYPE").index

            Dim fdnFieldName As String = pOutletLayer.Fields.GetApFieldByTagName("DRAINID").Name
            Dim fdnFieldSrcType As String = pOutletLayer.Fields.GetApFieldByTagName("SRCTYPE").Name

            Dim iFieldPolyDrain As Long = pDALayer.Fields.GetApFieldByTagName("HYDROID").index

            ' The output feature gets the polygon's HydroID in DRAINID and its length in miles in
            ' LENGTHMI.
            Dim iFieldDrainage As Long = pBasinLength.Fields.GetApFieldByTagName("DRAINID").index
            Dim iFieldBasinLengthDist As Long = pBasinLength.Fields.GetApFieldByTagName("LENGTHMI").index

            ' Set up ProgressBar
            If trackCancel Is Nothing Then trackCancel = New CancelTracker
            Dim pSelectionSet As ISelectionSet
            Dim bIsSelectionSet As Boolean
            Dim lSelDrainageIndex As Long
            lSelDrainageIndex = 0

            ' Returns a cursor over the drainage features to process and their count in
            ' lSelDrainageIndex. A non-empty return string aborts the run before any edit session
            ' is opened.
            If ApConfig.GetSelectionFeatureLayer(CType(pDrainLayer, IFeatureLayer), pSelDrainageCursor, _
             lSelDrainageIndex, pSelectionSet, bIsSelectionSet) <> "" Then
                exMessage = "Could not get the selection set for " & pDALayer.Name & ",Operation cancelled!"
                Return APCONST.gErrorUnknown
            End If
            ' If trackCancel does not also expose IStepProgressor, the cast fails silently and sh
            ' stays Nothing, so no progress is shown.
            Try
                If Not (trackCancel Is Nothing) Then
                    ' 2 - Accessing progress bar through  ITrackCancel interface
                    sh = CType(trackCancel, IStepProgressor)
                End If
            Catch ex As Exception

            End Try

            ' The progress bar is set up and stepped only when more than one drainage feature is
            ' processed.
            If lSelDrainageIndex > 1 Then
                If Not sh Is Nothing Then
                    sh.MinRange = 0
                    sh.MaxRange = CInt(lSelDrainageIndex)
                    sh.StepValue = 1
                    sh.Message = "Computing basin length..."
                    sh.Position = 0
                    sh.Show()
                End If
            End If

            ' Every create and delete on the basin-length class happens inside this edit session.
            ' Each early return below closes it again.
            aGPUtitlites.SetupEditSession(pBasinLengthFC)
            Dim lCounter As Long = 0
            Dim pSelectedFeature As IFeature
            Dim pInletFeature As IFeature
            Dim pOutletFeature As IFeature

            pSelectedFeature = pSelDrainageCursor.NextFeature

            ''Set the properties (The important ones are cell size, the extent )
            'Set analysis environment
            pRA_Env = pRasterHelper.SetNewDefaultEnvironment(pDEMGrid, exMessage, Nothing)
            ' pRA_Env becomes the default raster analysis environment built from the DEM. Every
            ' raster operator created later in the loop picks up its extent, cell size and mask,
            ' which is why each change to it is followed by SetAsNewDefaultEnvironment.
            If exMessage <> "" Then
                aGPUtitlites.CleanupEditSession(True)
                Return APCONST.gErrorClusterNetwork
            End If

            ' The mean cell size is used twice: to spot single-cell basins, and as the half-cell
            ' constant in the cost surface.
            Dim dMeanCellSize As Double
            dMeanCellSize = pRasterHelper.GetMeanCellSize(CType(pDEMGrid, IRaster), exMessage)
            If exMessage <> "" Then
                aGPUtitlites.CleanupEditSession(True)
                Return APCONST.gErrorClusterNetwork
            End If

            Dim dLinearUnit As Double

            ' Converts the DEM's linear unit to miles per unit by dividing meters per unit by
            ' 1609. For example, a DEM in feet gives 0.3048 / 1609, so a 5280-unit line comes out
            ' at about 1.0 mile.
            dLinearUnit = pGDBHelper.ReturnMetersPerLinearUnit(pDEMGrid, exMessage)
            If exMessage <> "" Then GoTo errorHandler

            dLinearUnit = dLinearUnit / 1609

            ' Each drainage feature is handled on its own: find its points, delete old lines,
            ' compute a new line, then clear the mask before the next feature.
            Do Until pSelectedFeature Is Nothing

                lCounter = lCounter + 1
                'check user action, the variable below is set to true when user clicks
                'the Cancel button on the progress form
                If Not trackCancel Is Nothing Then
                    ' On cancel exMessage is cleared and the loop ends. The code after the loop
                    ' still closes the session normally, assigns HydroIDs and reports success for
                    ' the features written so far.
                    If Not trackCancel.Continue Then
                        exMessage = ""
                        Exit Do
                    End If
                End If

                Dim pValue As Object
                pValue = pSelectedFeature.Value(iFieldPolyDrain)

                ' A drainage polygon without a HydroID cannot be matched to its points, so the
                ' whole run ends through errorHandler.
                If IsDBNull(pValue) Then
                    exMessage = "HydroID is not assigned to the drainage feature!"
                    GoTo errorHandler
                End If

                Dim pQueryFilter As IQueryFilter
                pQueryFilter = New QueryFilter
                ' The HydroID value is inserted into the clause as it is, without quotes. Only the
                ' first matching inlet point is used.
                pQueryFilter.WhereClause = fdnFieldName & " = " & pValue & " AND " & fdnFieldSrcType & " = " & ApHydroConfig.SrcType.Inlet

                Dim pCustomerCursor3 As IFeatureCursor
                pCustomerCursor3 = pOutletFC.Search(pQueryFilter, False)

                ' The cursor is released right after its first row is read, so that one search
                ' cursor per feature does not pile up.
                pInletFeature = pCustomerCursor3.NextFeature

                ' Release the cursor
                If pCustomerCursor3 IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCustomerCursor3)
                    pCustomerCursor3 = Nothing
                End If

                pQueryFilter = New QueryFilter
                ' The same drain id with the outlet source type selects the outlet point. Only the
                ' first match is kept here as well.
                pQueryFilter.WhereClause = fdnFieldName & " = " & pValue & " AND " & fdnFieldSrcType & " = " & ApHydroConfig.SrcType.Outlet

                Dim pCustomerCursor8 As IFeatureCursor
                pCustomerCursor8 = pOutletFC.Search(pQueryFilter, False)
                pOutletFeature = pCustomerCursor8.NextFeature

                If Not pCustomerCursor8 Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCustomerCursor8)
                    pCustomerCursor8 = Nothing
                End If

                ' Basins missing either point are skipped entirely: no line is written, old lines
                ' are not deleted, and the progress bar is not stepped.
                If Not (pInletFeature Is Nothing) And Not (pOutletFeature Is Nothing) Then

                    'Set the analysis mask to this basin to find the distance
                    'from the outlet (Euc Dist) to the farthest extent of 
                    'the basin (this is the Cost Backdistance).
                    With pRA_Env

                        ' The analysis extent shrinks to this polygon's envelope, aligned to the
                        ' DEM, so that later raster operations only cover this basin.
                        .SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, _
                         pSelectedFeature.Extent.Envelope, pDEMGrid)

                        .SetAsNewDefaultEnvironment()
                    End With


                    'Create a polygon with the 'r' feature's shape
                    'This polygon is used in ExtractByMask to give
                    'the largest extent in which the backdistance
                    'from the outlets to the edge of the raster
                    'are thrown from.
                    Dim pSelPolygon As IPolygon
                    ' ShapeCopy returns an independent polygon for the extraction, so the
                    ' feature's own geometry is not altered.
                    pSelPolygon = pSelectedFeature.ShapeCopy

                    pQueryFilter = New QueryFilter
                    ' This filter uses the point layer's DRAINID field name on the basin-length
                    ' class, so both classes must share that field name.
                    pQueryFilter.WhereClause = fdnFieldName & " = " & pValue & ""

                    pCustomerCursor4 = pBasinLengthFC.Search(pQueryFilter, False)

                    Dim pBasinLengthDelFeature As IFeature
                    pBasinLengthDelFeature = pCustomerCursor4.NextFeature
                    ' Every existing basin-length line for this drain id is deleted first, so a
                    ' rerun leaves one new line per basin rather than duplicates.
                    Do Until pBasinLengthDelFeature Is Nothing

                        pBasinLengthDelFeature.Delete()

                        pBasinLengthDelFeature = pCustomerCursor4.NextFeature
                    Loop

                    ' Release the cursor
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCustomerCursor4)
                    pCustomerCursor4 = Nothing

                    Dim pAreaRound As Double

                    ' A basin whose rounded area equals one cell, such as 30 × 30 = 900 for a
                    ' 30-unit cell, is a single cell. It gets a record holding only DRAINID, with
                    ' no shape and no length.
                    pAreaRound = Round(CType(pSelectedFeature.ShapeCopy, IArea).Area, 0)
                    'used Round because both pAreaRound and pDEMCellRound were "1143" but were not "equal" because pAreaRound had a 
                    'higher precision (e.g. 1143.0021)
                    If pAreaRound = Round(System.Math.Pow(dMeanCellSize, 2), 0) Then
                        Dim pBasinLengthFeature2 As IFeature
                        pBasinLengthFeature2 = pBasinLengthFC.CreateFeature()
                        pBasinLengthFeature2.Value(iFieldDrainage) = pValue
                        pBasinLengthFeature2.Store()

                    Else
                        Dim pExtractedDEM As IGeoDataset
                        ' The DEM is clipped to the basin polygon, and this clipped grid becomes
                        ' the mask for every operation that follows on this basin.
                        pExtractedDEM = ApUtils.ExtractByPolygon(pDEMGrid, pSelPolygon, 6, 0)

                        Dim iDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

                        ' Setting the mask alone has no effect on new operators until the
                        ' environment is made the default again.
                        pRA_Env.Mask = pExtractedDEM
                        'need to reset environment for Mask
                        pRA_Env.SetAsNewDefaultEnvironment()

                        Dim pMathOp As IMathOp
                        Dim pRMOp As IRasterMakerOp
                        Dim pLogic As ILogicalOp
                        Dim pCondOp As IConditionalOp
                        Dim pRasterMaker2 As IRasterMakerOp
                        Dim pConstGrid As IGeoDataset

                        pMathOp = New RasterMathOps
                        pRMOp = New RasterMakerOp
                        pLogic = New RasterMathOps
                        pCondOp = New RasterConditionalOp

                        'The One Grid is for the ISO and Shrink methods.
                        pRasterMaker2 = New RasterMakerOp
                        ' A constant grid of 1 is used as the true value in the Con calls below.
                        pConstGrid = pRasterMaker2.MakeConstant(1, True)

                        '1)
                        Dim pIso As IGeoDataset
                        ' Iso holds 1 wherever the masked DEM is nonzero and NoData elsewhere,
                        ' giving a one-zone raster of the basin.
                        pIso = pCondOp.Con(pExtractedDEM, pConstGrid)

                        iDebugLevel = ApConfigBasic.ProgDebugLevel
                        Dim aryInt(0) As Integer
                        aryInt(0) = 1
                        Dim pVariant As Object
                        pVariant = aryInt


                        Dim pGeneralizeOp1 As IGeneralizeOp
                        pGeneralizeOp1 = New RasterGeneralizeOp

                        Dim pShrinkOut As IGeoDataset
                        ' Shrinks zone value 1, the only value passed in the array, by one cell.
                        ' Cells on the basin's outer edge drop out of the zone.
                        pShrinkOut = pGeneralizeOp1.Shrink(pIso, 1, pVariant)

                        iDebugLevel = ApConfigBasic.ProgDebugLevel

                        'Get the cells inside the 'r' basin
                        'All cells within the original raster boundaries
                        Dim pBitOp As IBitwiseOp
                        pBitOp = New RasterMathOps


                        Dim pBoundary As IGeoDataset
                        ' Takes the cells that are NoData after the shrink but set in Iso. The
                        ' result is the one-cell-wide ring along the basin edge, with value 1.
                        pBoundary = pCondOp.Con(pBitOp.And(pLogic.IsNull(pShrinkOut), pIso), pIso)

                        iDebugLevel = ApConfigBasic.ProgDebugLevel

                        'Create the Euclidian distance grid
                        Dim pEucDistanceTemp As IGeoDataset
                        Dim pDistOp As IDistanceOp
                        pDistOp = New RasterDistanceOp
                        ' Each basin cell gets its straight-line distance to the nearest edge
                        ' cell, so edge cells hold 0 and interior cells grow toward the middle.
                        pEucDistanceTemp = pDistOp.EucDistance(pBoundary)

                        iDebugLevel = ApConfigBasic.ProgDebugLevel

                        'Remove the outlet grid id from the eucdistance and add
                        'half of the cell size which is the full distance away 
                        'that it is from the outlet

                        Dim pConst As IGeoDataset
                        ' This half-cell constant is both the shift added to the distances and the
                        ' numerator of the cost. With a 30-unit cell it is 15.
                        pConst = pRasterMaker2.MakeConstant(dMeanCellSize / 2, True)

                        iDebugLevel = ApConfigBasic.ProgDebugLevel

                        Dim pTotalDistance As IGeoDataset
                        pTotalDistance = pMathOp.Plus(pEucDistanceTemp, pConst)

                        iDebugLevel = ApConfigBasic.ProgDebugLevel

                        'Make the backdistance grid in one step so as to minimize the creation of
                        'unnecessary rasters.
                        Dim pBD As IGeoDataset

                        ' The cost is half a cell divided by (distance + half a cell), so it
                        ' always falls between 0 and 1. With a 30-unit cell, an edge cell costs 15
                        ' / 15 = 1 and a cell 60 units inside costs 15 / 75 = 0.2. Cheaper
                        ' interior cells pull the path away from the basin edge.
                        pBD = pMathOp.Divide(pConst, pTotalDistance)

                        iDebugLevel = ApConfigBasic.ProgDebugLevel

                        Dim pQFilter As IQueryFilter
                        pQFilter = New QueryFilter
                        ' The outlet point(s) of this basin, carrying the drain id as their value,
                        ' become the source for the cost distance.
                        pQFilter.WhereClause = fdnFieldName & " = " & pValue & " AND " & fdnFieldSrcType & " = " & ApHydroConfig.SrcType.Outlet

                        'Create a feature class descriptor
                        Dim pFCDescriptor As IFeatureClassDescriptor
                        pFCDescriptor = New FeatureClassDescriptor
                        pFCDescriptor.Create(pOutletFC, pQFilter, fdnFieldName)


                        Dim pCostGridPower As String
                        ' CostGridPower from the BasinLength function settings sets how strongly
                        ' the path keeps to the interior. Any value that is not numeric, including
                        ' an empty one, falls back to 1.
                        pCostGridPower = apProgMgr.GetFunctionParam(pApProgMgr.ConfigNodeName, "BasinLength", "CostGridPower", "", "")

                        Dim dPower As Double
                        If IsNumeric(pCostGridPower) Then
                            dPower = CDbl(pCostGridPower)
                        Else
                            dPower = 1
                        End If

                        Dim pGridG As IGeoDataset
                        ' Raising the cost to a power above 1 widens the gap between edge and
                        ' interior. With power 2, the example costs 1 and 0.2 become 1 and 0.04.
                        pGridG = pMathOp.Power(pBD, dPower)
                        iDebugLevel = ApConfigBasic.ProgDebugLevel

                        Dim pCostDistance As IRasterBandCollection
                        ' Asks for the distance and backlink outputs and no allocation. That is
                        ' why band 0 below is read as cost distance and band 1 as backlink.
                        pCostDistance = pDistOp.CostDistanceFull(pFCDescriptor, pGridG, True, True, False)

                        Dim pRBand1 As IRasterBand
                        Dim pRDSCostDistance As IRasterDataset
                        Dim pRBand2 As IRasterBand
                        Dim pRDSCostLink As IRasterDataset

                        pRBand1 = pCostDistance.Item(0)
                        pRDSCostDistance = pRBand1.RasterDataset
                        pRBand2 = pCostDistance.Item(1)
                        pRDSCostLink = pRBand2.RasterDataset

                        iDebugLevel = ApConfigBasic.ProgDebugLevel


                        'Create a multipoint of the outlet using the outlet point
                        Dim pMultiPoint As IPointCollection
                        pMultiPoint = New Multipoint
                        ' The inlet point is the start of the path. CostPathAsPolyline follows the
                        ' backlinks from it down the accumulated cost to the outlet source.
                        pMultiPoint.AddPoint(CType(pInletFeature.Shape, IPoint))
                        Dim pPolyline As IGeometryCollection
                        pPolyline = pDistOp.CostPathAsPolyline(pMultiPoint, _
                          CType(pRDSCostDistance.CreateDefaultRaster, IGeoDataset), _
                          CType(pRDSCostLink.CreateDefaultRaster, IGeoDataset))

                        Dim pBasinLengthFeature2 As IFeature
                        pBasinLengthFeature2 = pBasinLengthFC.CreateFeature()
                        pBasinLengthFeature2.Value(iFieldDrainage) = pValue
                        ' When no path comes back, the feature keeps only its DRAINID, with no
                        ' shape and no length.
                        If pPolyline.GeometryCount > 0 Then
                            pBasinLengthFeature2.Shape = pPolyline.Geometry(0)

                            pBasinLengthFeature2.Store()

                            Dim pLine As ICurve
                            pLine = pBasinLengthFeature2.ShapeCopy

                            ' The path length in DEM units times miles per unit gives LENGTHMI. In
                            ' a meter-based DEM, for example, a 3218-unit path gives 3218 / 1609 =
                            ' 2 miles.
                            pBasinLengthFeature2.Value(iFieldBasinLengthDist) = pLine.Length * dLinearUnit

                        End If

                        ' This second Store saves the length that was written after the shape had
                        ' been stored and read back.
                        pBasinLengthFeature2.Store()

                    End If

                    Dim pCountT As Integer
                    ' pCountT is declared inside the loop body. Whether the edit session is closed
                    ' and reopened at 5000 depends on this counter.
                    pCountT = pCountT + 1

                    If pCountT = 5000 Then

                        aGPUtitlites.CleanupEditSession(False)
                        aGPUtitlites.SetupEditSession(pBasinLengthFC)
                        pCountT = 0
                    End If

                    ' The progress message shows the running feature count, including basins that
                    ' were skipped earlier.
                    If lSelDrainageIndex > 1 Then
                        If Not sh Is Nothing Then
                            sh.Step()
                            sh.Message = "Computing basin length " & CStr(lCounter)
                        End If
                    End If
                End If

                ' The mask is cleared for every feature, even skipped ones, so the next basin does
                ' not inherit this basin's clipped grid.
                pRA_Env.Mask = Nothing
                pRA_Env.SetAsNewDefaultEnvironment()

                pSelectedFeature = pSelDrainageCursor.NextFeature

            Loop
            'clean up
            aGPUtitlites.CleanupEditSession(False)

            ' Once all edits are saved, the AssignHydroID_archydro tool gives HydroIDs to the
            ' whole basin-length feature class. The empty second argument is passed as it stands.
            Dim aGeoProcessor As GeoProcessor
            'Variant array for execute function arguments (e.g. inputs to the tool)
            Dim pParameters As IVariantArray
            aGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

            'Put the commands into an array
            pParameters = New ESRI.ArcGIS.esriSystem.VarArray
            pParameters.Add(pBasinLength.FullDataPathFC)
            pParameters.Add("")
            aGeoProcessor.Execute("AssignHydroID_archydro", pParameters, trackCancel)

            exMessage = "Basin Length computation successfully completed."
            Return APCONST.gErrorNoError
        Catch ex As Exception
            ' clean up
            aGPUtitlites.CleanupEditSession(True)

            ' After a caught exception, control runs through Finally to Exit Function, so the
            ' function returns Nothing and the exception text is left in exMessage.
            exMessage = ex.ToString
        Finally
            If Not sh Is Nothing Then
                sh.Hide()
            End If

            ' pCustomerCursor4 is non-Nothing here only if an exception happened between its
            ' search and its release inside the loop.
            If Not pCustomerCursor4 Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCustomerCursor4)
                pCustomerCursor4 = Nothing
            End If

            If Not pSelDrainageCursor Is Nothing Then
                Marshal.ReleaseComObject(pSelDrainageCursor)
                pSelDrainageCursor = Nothing
            End If

            ' The mask is cleared and the environment made the default again, so later raster work
            ' elsewhere in the process does not keep this basin's mask.
            If Not pRA_Env Is Nothing Then
                'need to reset environment for Mask
                pRA_Env.Mask = Nothing
                pRA_Env.SetAsNewDefaultEnvironment()

                Marshal.ReleaseComObject(pRA_Env)
                pRA_Env = Nothing
            End If
        End Try
        Exit Function
errorHandler:
        ' Reached only by GoTo, for a bad linear-unit lookup or a drainage feature without a
        ' HydroID. Both return gErrorVectorNetwork, with the reason already set in exMessage.
        aGPUtitlites.CleanupEditSession(True)
        Return APCONST.gErrorVectorNetwork
    End Function

    ''' <summary>
    ''' Returns APCONST.gErrorNoError on success. An exception is reported in exMessage and
    ''' APCONST.gErrorUnknown is returned.
    ''' </summary>
    Public Shared Function GenerateSlope(ByRef aplayers As ApLayers, ByVal slopeUnitMeasurement As String, ByVal trackCancel As ITrackCancel, ByVal messages As IGPMessages, ByRef exMessage As String) As String
        Dim pGeoProcesser As GeoProcessor
        Dim origAddOutPutToMap As Boolean
        ' The Slope_sa tool reads RawDEM and writes to the WshSlope layer's data path, using the
        ' unit string passed in and a Z factor.
        Try
            Dim pRawDEM As ApLayer
            pRawDEM = aplayers.GetApLayerByTagName("RawDEM")
            Dim pRawDEMGrid As IGeoDataset
            pRawDEMGrid = CType(pRawDEM.pLayer, IRasterLayer).Raster
            Dim pWshSlopelayer As ApLayer
            pWshSlopelayer = aplayers.GetApLayerByTagName("WshSlope")

            Dim dZvalue As Double

            ' If the Z factor cannot be read from the projection, the code uses 1. The warning is
            ' written only when a messages object is supplied.
            dZvalue = GDBHelper.ReturnZUnitFactorGP(pRawDEMGrid, messages, exMessage)
            If exMessage <> "" Then
                If messages IsNot Nothing Then
                    messages.AddMessage(exMessage)
                    messages.AddWarning("Could not obtain Z factor from projection. Using a factor of 1 instead!")
                End If

                dZvalue = 1
            End If

            'Make the slope grid
            'Populate the slope layer
            'Variant array for execute function arguments (e.g. inputs to the tool)
            Dim pParameters As IVariantArray

            'Initialize Geoprocessor
            pGeoProcesser = New GeoProcessor
            ' The original AddOutputsToMap setting is saved so that Finally can restore it after
            ' the output was kept off the map.
            origAddOutPutToMap = pGeoProcesser.AddOutputsToMap
            'Put the commands into an array
            pParameters = New VarArray
            ' The arguments are in tool order: input raster, output raster, measurement unit, Z
            ' factor.
            pParameters.Add(pRawDEM.FullDataPathFC)
            pParameters.Add(pWshSlopelayer.FullDataPathFC)
            pParameters.Add(slopeUnitMeasurement)
            pParameters.Add(dZvalue)

            pGeoProcesser.AddOutputsToMap = False
            pGeoProcesser.Execute("Slope_sa", pParameters, trackCancel)
            Return APCONST.gErrorNoError
        Catch ex As Exception
            exMessage = ex.ToString
            Return APCONST.gErrorUnknown
        Finally
            If Not pGeoProcesser Is Nothing Then
                pGeoProcesser.AddOutputsToMap = origAddOutPutToMap
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns configuration XML as text. An exception is returned as text too, so callers cannot
    ''' tell an error from content by the return type.
    ''' </summary>
    Public Function XMLConfigToString(Optional ByVal configNode As String = "") As String
        Try
            ' An empty node name returns the string form of the whole configuration document.
            If configNode = "" Then
                Return apProgMgr.XMLMgr.XMLDoc.ToString
            End If
            ' The name is first looked up under FrameworkConfig, then as given. The inner XML of
            ' the first match is returned.
            Dim nd As XmlNode = apProgMgr.XMLMgr.GetNodeByName("FrameworkConfig/" & Trim(configNode), Nothing)
            If nd Is Nothing Then nd = apProgMgr.XMLMgr.GetNodeByName(Trim(configNode), Nothing)
            If Not nd Is Nothing Then
                Return nd.InnerXml
            Else
                Return configNode & " is not found."
            End If
        Catch ex As Exception
            Return ex.ToString
        End Try

    End Function
    ''' <summary>
    ''' Try to delineate watershed for a point location on map
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="pMap"></param>
    ''' <param name="bNeedProjection">true: the point needs to be projected from DataFrame to microwatershed coordinates.</param>
    ''' <returns>htReturnValues: hashtable</returns>
    ''' <remarks>string returnCode= htReturnValues("code") </remarks>
    Public Function doGlobalDelineation(ByVal x As Double, ByVal y As Double, ByVal pMap As IMap, _
        ByVal bNeedProjection As Boolean, ByVal htParams As Hashtable) As Hashtable
        ' The map coordinates are wrapped in a new point and all the work is passed on. Projection
        ' from the data frame happens there when bNeedProjection is true.
        Dim pPoint As IPoint
        Dim htReturnValues As Hashtable
        Try
            pPoint = New ESRI.ArcGIS.Geometry.Point
            pPoint.X = x
            pPoint.Y = y
            htReturnValues = doGlobalDelineationWork(pPoint, pMap, bNeedProjection, htParams)
        Catch ex As Exception
            If htReturnValues Is Nothing Then htReturnValues = New Hashtable
            ' An exception is recorded in the hashtable under the key
            ' ApHydrofunctions.doGlobalDelineation with its full text. A new hashtable is created
            ' first if the work call never returned one.
            HashtableAddValue(htReturnValues, "ApHydrofunctions.doGlobalDelineation", ex.ToString, False)
        End Try
        Return htReturnValues
    End Function

End Class
