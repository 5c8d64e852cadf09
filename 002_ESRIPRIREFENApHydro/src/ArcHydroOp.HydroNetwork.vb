' Builds a hydro geometric network out of the DrainageLine, Catchment and DrainagePoint layers,
' writing new HydroEdge and HydroJunction features and linking IDs across all five layers.
' GenerateHydroNetwork first looks up every layer and field by tag name, checks that the
' workspaces match, and makes sure a HydroJunction-to-Catchment relationship class exists. It then
' loads an empty utility network over the HydroEdge and HydroJunction classes. In one edit session
' it walks each DrainageLine: it finds or creates a junction at each end, chains the junctions by
' NextDownID, pushes JunctionID, DrainID and NextDownID into the matching catchment and drainage
' point, and copies the line into a HydroEdge. A second edit session then sets every network edge
' to flow in its digitized direction, and the Finally block closes any open edit without saving
' and releases the COM objects.
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.editor


Partial Public Class ArcHydroOp


	''' <summary>
	''' Returns 20000 when the user cancels and 20003 with exMessage set on any validation failure
	''' or exception. On success it reaches End Function without a Return, so the caller gets the
	''' Integer default of 0.
	''' </summary>
	Public Shared Function GenerateHydroNetwork(ByVal apLayers As ApLayers, ByVal networkName As String, ByVal networkSnapTol As Double, ByVal debug As Integer, _
		ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As Integer
		' These FTYPE values are written into the junctions and edges created below; other
		' junction FTYPEs are written as literals.
		Const StreamConfluence As String = "Stream Confluence"
		Const SyntheticChannel As String = "Synthetic Channel"

		Dim strOutletName As String

		Dim pDLayer As ApLayer
		Dim pDFC As IFeatureClass
		Dim pDrainIDFld As ApField
		Dim pGridIDFld As ApField
		Dim pHydroIDFld As ApField
		Dim pNextDownIDFld As ApField
		Dim lDrainIDIdx As Integer
		Dim lDGridIDIdx As Integer
		Dim lHydroIDIdx As Integer
		Dim lNextDownIDIdx As Integer
		Dim pDCur As IFeatureCursor
		Dim pDFeature As IFeature
		Dim pDSetCur As IFeatureCursor
		Dim pDSetFeature As IFeature

		Dim pCatLayer As ApLayer
		Dim pCatFC As IFeatureClass
		Dim pCatGridIDFld As ApField
		Dim pCatHydroIDFld As ApField
		Dim pCatJunctionIDFld As ApField
		Dim pCatNextDownIDFld As ApField
		Dim lCatGridIDIdx As Integer
		Dim lCatHydroIDIdx As Integer
		Dim lCatNextDownIDIdx As Integer
		Dim lCatJunctionIDIdx As Integer
		Dim pCatCur As IFeatureCursor
		Dim pCatFeature As IFeature
		Dim pCatSp As IFeatureCursor
		Dim pCatFeatureSp As IFeature

		Dim pDrainagePointLayer As ApLayer
		Dim pDrainagePointFC As IFeatureClass
		Dim pDrainagePointDrainIDFld As ApField
		Dim pDrainagePointGridIDFld As ApField
		Dim pDrainagePointJunctionIDFld As ApField
		Dim lDrainagePointDrainIDIdx As Integer
		Dim lDrainagePointGridIDIdx As Integer
		Dim lDrainagePointJunctionIDIdx As Integer
		Dim pDrainagePoint As IFeatureCursor
		Dim pDrainagePointFeature As IFeature
		Dim pDrainagePointSp As IFeatureCursor
		Dim pDrainagePointFeatureSp As IFeatureCursor

		Dim pHydroEdgeLayer As ApLayer
		Dim pHydroEdgeFC As IFeatureClass
		Dim pHydroEdgeHydroIDFld As ApField
		Dim pHydroEdgeDrainIDFld As ApField
		Dim pHydroEdgeFlowDirFld As ApField
		Dim pHydroEdgeFtypeFld As ApField
		Dim pHydroEdgeEdgeTypeFld As ApField
		Dim pHydroEdgeEnabledFld As ApField
		Dim lHydroEdgeHydroIDIdx As Integer
		Dim lHydroEdgeDrainIDIdx As Integer
		Dim lHydroEdgeFlowDirIdx As Integer
		Dim lHydroEdgeFtypeIdx As Integer
		Dim lHydroEdgeEdgeTypeIdx As Integer
		Dim lHydroEdgeEnabledIdx As Integer
		Dim pHydroEdgeFeature As IFeature

		Dim pHydroJunctionLayer As ApLayer
		Dim pHydroJunctionFC As IFeatureClass
		Dim pHydroJunctionHydroIDFld As ApField
		Dim pHydroJunctionNextDownIDFld As ApField
		Dim pHydroJunctionFtypeFld As ApField
		Dim pHydroJunctionEnabledFld As ApField
		Dim pHydroJunctionAncillaryFld As ApField
		Dim pHydroJunctionSchemaRoleFld As ApField
		Dim pHydroJunctionPlacementDescFld As ApField
		Dim pHydroJunctionTypeDescFld As ApField
		Dim lHydroJunctionHydroIDIdx As Integer
		Dim lHydroJunctionNextDownIDIdx As Integer
		Dim lHydroJunctionFtypeIdx As Integer
		Dim lHydroJunctionEnabledIdx As Integer
		Dim lHydroJunctionAncillaryIdx As Integer
		Dim lHydroJunctionSchemaRoleIdx As Integer
		Dim lHydroJunctionPlacementDescIdx As Integer
		Dim lHydroJunctionTypeDescIdx As Integer
		Dim pHydroJunctionCursor As IFeatureCursor
		Dim pFromJuncFeature As IFeature
		Dim pToJuncFeature As IFeature
		Dim pNewJuncFeature As IFeature

		Dim pWorkspace As IWorkspace
		Dim pWorkspaceEdit As IWorkspaceEdit

		Dim pNetwork As IUtilityNetwork
		Dim pNetworkGeo As IGeometricNetwork
		Dim pNetworkRel As IRelationshipClass
		Dim pNetworkLoader As INetworkLoader2
		Dim pNetWorkCol As INetworkCollection
		Dim pNetBrowser As IEnumNetEID
		Dim pCurve As ICurve
		Dim pStartPoint As IPoint
		Dim pEndPoint As IPoint

		Dim pSpatialFilter As ISpatialFilter
		Dim pSpatialFilter1 As ISpatialFilter
		Dim pQueryFilter As IQueryFilter
		Dim eid As Long
		Dim lCount As Long
		Dim lTotalFeatureCount As Long
		Dim pStepPro As IStepProgressor
		Dim strScratchName As String
		' var is reused for different values: first the downstream junction's HydroID, which is
		' also written as JunctionID to the catchment and drainage point, and later the
		' DrainageLine's NextDownID.
		Dim var As Object
		Dim gridIDVar As Object
		Dim catHydroIDVar As Object

		Try
			Dim pApUtilsGen As New ApFramework.ApUtilsGen
			Dim pGPUtil2 As IGPUtilities2 = New GPUtilities

			'get the feature class of the source drainage lines
			pDLayer = apLayers.GetApLayerByTagName("DrainageLine")
			' Each CType to IFeatureLayer throws if the tagged layer is not a feature layer, and
			' the outer Catch turns that into 20003.
			pDFC = CType(pDLayer.pLayer, IFeatureLayer).FeatureClass

			'get the feature class of the source catchments
			pCatLayer = apLayers.GetApLayerByTagName("Catchment")
			pCatFC = CType(pCatLayer.pLayer, IFeatureLayer).FeatureClass

			'get the feature class of the source DrainagePoints
			pDrainagePointLayer = apLayers.GetApLayerByTagName("DrainagePoint")
			pDrainagePointFC = CType(pDrainagePointLayer.pLayer, IFeatureLayer).FeatureClass

			'get the feature class of the target HydroEdges
			pHydroEdgeLayer = apLayers.GetApLayerByTagName("HydroEdge")
			pHydroEdgeFC = CType(pHydroEdgeLayer.pLayer, IFeatureLayer).FeatureClass

			'get the feature class of the target HydroJunctions
			pHydroJunctionLayer = apLayers.GetApLayerByTagName("HydroJunction")
			pHydroJunctionFC = CType(pHydroJunctionLayer.pLayer, IFeatureLayer).FeatureClass

			'get the fields from each of the layers
			pDrainIDFld = pDLayer.Fields.GetApFieldByTagName("DRAINID")
			pGridIDFld = pDLayer.Fields.GetApFieldByTagName("GRIDID")
			pHydroIDFld = pDLayer.Fields.GetApFieldByTagName("HYDROID")
			pNextDownIDFld = pDLayer.Fields.GetApFieldByTagName("NEXTDOWNID")

			pCatGridIDFld = pCatLayer.Fields.GetApFieldByTagName("GRIDID")
			pCatHydroIDFld = pCatLayer.Fields.GetApFieldByTagName("HYDROID")
			pCatJunctionIDFld = pCatLayer.Fields.GetApFieldByTagName("JUNCTIONID")
			pCatNextDownIDFld = pCatLayer.Fields.GetApFieldByTagName("NEXTDOWNID")

			pDrainagePointDrainIDFld = pDrainagePointLayer.Fields.GetApFieldByTagName("DRAINID")
			pDrainagePointGridIDFld = pDrainagePointLayer.Fields.GetApFieldByTagName("GRIDID")
			pDrainagePointJunctionIDFld = pDrainagePointLayer.Fields.GetApFieldByTagName("JUNCTIONID")

			pHydroEdgeHydroIDFld = pHydroEdgeLayer.Fields.GetApFieldByTagName("HYDROID")
			pHydroEdgeDrainIDFld = pHydroEdgeLayer.Fields.GetApFieldByTagName("DRAINID")
			pHydroEdgeFlowDirFld = pHydroEdgeLayer.Fields.GetApFieldByTagName("FLOWDIR")
			pHydroEdgeFtypeFld = pHydroEdgeLayer.Fields.GetApFieldByTagName("FTYPE")
			pHydroEdgeEdgeTypeFld = pHydroEdgeLayer.Fields.GetApFieldByTagName("EDGETYPE")
			pHydroEdgeEnabledFld = pHydroEdgeLayer.Fields.GetApFieldByTagName("ENABLED")

			pHydroJunctionHydroIDFld = pHydroJunctionLayer.Fields.GetApFieldByTagName("HYDROID")
			pHydroJunctionNextDownIDFld = pHydroJunctionLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
			pHydroJunctionFtypeFld = pHydroJunctionLayer.Fields.GetApFieldByTagName("FTYPE")
			pHydroJunctionEnabledFld = pHydroJunctionLayer.Fields.GetApFieldByTagName("ENABLED")
			pHydroJunctionAncillaryFld = pHydroJunctionLayer.Fields.GetApFieldByTagName("ANCILLARYROLE")
			pHydroJunctionSchemaRoleFld = pHydroJunctionLayer.Fields.GetApFieldByTagName("SCHEMAROLE")
			pHydroJunctionPlacementDescFld = pHydroJunctionLayer.Fields.GetApFieldByTagName("JUNCTION_PLACEMENT_DESC")
			pHydroJunctionTypeDescFld = pHydroJunctionLayer.Fields.GetApFieldByTagName("HYDRAULIC_TYPE_DESC")

			'get the indices of the required fields
			lDrainIDIdx = pDFC.FindField(pDrainIDFld.Name)
			lDGridIDIdx = pDFC.FindField(pGridIDFld.Name)
			lHydroIDIdx = pDFC.FindField(pHydroIDFld.Name)
			lNextDownIDIdx = pDFC.FindField(pNextDownIDFld.Name)

			lCatGridIDIdx = pCatFC.FindField(pCatGridIDFld.Name)
			lCatHydroIDIdx = pCatFC.FindField(pCatHydroIDFld.Name)
			lCatNextDownIDIdx = pCatFC.FindField(pCatNextDownIDFld.Name)
			lCatJunctionIDIdx = pCatFC.FindField(pCatJunctionIDFld.Name)

			lDrainagePointDrainIDIdx = pDrainagePointFC.FindField(pDrainagePointDrainIDFld.Name)
			lDrainagePointGridIDIdx = pDrainagePointFC.FindField(pDrainagePointGridIDFld.Name)
			lDrainagePointJunctionIDIdx = pDrainagePointFC.FindField(pDrainagePointJunctionIDFld.Name)

			lHydroEdgeHydroIDIdx = pHydroEdgeFC.FindField(pHydroEdgeHydroIDFld.Name)
			lHydroEdgeDrainIDIdx = pHydroEdgeFC.FindField(pHydroEdgeDrainIDFld.Name)
			lHydroEdgeFlowDirIdx = pHydroEdgeFC.FindField(pHydroEdgeFlowDirFld.Name)
			lHydroEdgeFtypeIdx = pHydroEdgeFC.FindField(pHydroEdgeFtypeFld.Name)
			lHydroEdgeEdgeTypeIdx = pHydroEdgeFC.FindField(pHydroEdgeEdgeTypeFld.Name)
			lHydroEdgeEnabledIdx = pHydroEdgeFC.FindField(pHydroEdgeEnabledFld.Name)

			lHydroJunctionHydroIDIdx = pHydroJunctionFC.FindField(pHydroJunctionHydroIDFld.Name)
			lHydroJunctionNextDownIDIdx = pHydroJunctionFC.FindField(pHydroJunctionNextDownIDFld.Name)
			lHydroJunctionFtypeIdx = pHydroJunctionFC.FindField(pHydroJunctionFtypeFld.Name)
			lHydroJunctionEnabledIdx = pHydroJunctionFC.FindField(pHydroJunctionEnabledFld.Name)
			lHydroJunctionAncillaryIdx = pHydroJunctionFC.FindField(pHydroJunctionAncillaryFld.Name)
			lHydroJunctionSchemaRoleIdx = pHydroJunctionFC.FindField(pHydroJunctionSchemaRoleFld.Name)
			lHydroJunctionPlacementDescIdx = pHydroJunctionFC.FindField(pHydroJunctionPlacementDescFld.Name)
			lHydroJunctionTypeDescIdx = pHydroJunctionFC.FindField(pHydroJunctionTypeDescFld.Name)

			'Check if the Catchment feature class is in the same workspace as the HydroEdge
			Dim pCatDataset As IDataset = CType(pCatFC, IDataset)
			Dim pHydroEdgeDataset As IDataset = CType(pHydroEdgeFC, IDataset)
			If Not pCatDataset.Workspace.PathName = pHydroEdgeDataset.Workspace.PathName Then
				exMessage = "The layer " & pCatLayer.AliasName & " used as " & pCatLayer.TagName & " must be located in the target vector workspace " & pHydroEdgeDataset.Workspace.PathName & "."
				Return 20003
			End If

			'get the number of features in DrainageLine
			lTotalFeatureCount = CType(pDFC, ITable).RowCount(Nothing)

			'display the progress_bar
			Try
				If Not trackcancel Is Nothing Then
					pStepPro = CType(trackcancel, IStepProgressor)
				End If
			Catch exCast As Exception
			End Try
			If Not pStepPro Is Nothing Then
				pStepPro.MinRange = 0
				pStepPro.MaxRange = CInt(lTotalFeatureCount * 2)
				pStepPro.StepValue = 1
				pStepPro.Message = "Generating HydroNetwork"
				pStepPro.Position = 0
				pStepPro.Show()
			End If

			'loop through the DrainageLine features
			pDCur = pDFC.Search(Nothing, False)
			pDFeature = pDCur.NextFeature

			'Get the Relationship class or create if it does not exist
			Dim WaterJunctionDataset As IFeatureDataset = pHydroJunctionFC.FeatureDataset
			Dim pRelClasses As IRelationshipClassContainer
			pRelClasses = CType(WaterJunctionDataset, IRelationshipClassContainer)
			pNetworkRel = GDBHelper.GetRelationshipByName(pHydroJunctionFC, pHydroJunctionLayer.AliasName)
			If pNetworkRel Is Nothing Then
				pNetworkRel = pRelClasses.CreateRelationshipClass(pHydroJunctionLayer.Name & "Has" & pCatLayer.Name, pHydroJunctionFC, pCatFC, "Catchment", "HydroJunction", esriRelCardinality.esriRelCardinalityOneToMany, esriRelNotification.esriRelNotificationNone, False, False, Nothing, pHydroJunctionHydroIDFld.Name, "", pCatJunctionIDFld.Name, "")
			End If

			'get the feature dataset that contains the HydroEdges and HydroJunctions and create the networkloader
			Dim pNetworkDatasetName As IDatasetName
			strOutletName = pHydroEdgeLayer.TargetDataset
			pWorkspace = pHydroEdgeDataset.Workspace
			Dim pDSNames As IEnumDatasetName
			pDSNames = pWorkspace.DatasetNames(esriDatasetType.esriDTFeatureDataset)
			pNetworkDatasetName = pDSNames.Next
			Do While Not pNetworkDatasetName Is Nothing
				If pApUtilsGen.GetDatasetBaseName(pNetworkDatasetName.Name, ".", "") = pApUtilsGen.GetDatasetBaseName(strOutletName, ".", "") Then Exit Do
				pNetworkDatasetName = pDSNames.Next
			Loop
			pNetworkLoader = New ESRI.ArcGIS.NetworkAnalysis.NetworkLoader
			pNetworkLoader.FeatureDatasetName = pNetworkDatasetName

			' An empty name becomes ArcHydro before the existence check.
			If networkName = "" Then networkName = "ArcHydro"
			If NetworkHelper.CheckNetworkExist(WaterJunctionDataset, networkName) Then
				exMessage = "A network called " + networkName + " already exists. Please select another name for the network."
				Return 20003
			End If
			pNetWorkCol = CType(WaterJunctionDataset, INetworkCollection)
			pNetworkLoader = New NetworkLoader
			pNetworkLoader.FeatureDatasetName = pNetworkDatasetName
			If networkName = "" Then networkName = "ArcHydro"
			pNetworkLoader.NetworkName = networkName
			pNetworkLoader.NetworkType = esriNetworkType.esriNTUtilityNetwork

			'get the snap tolerance
			pNetworkLoader.SnapTolerance = pNetworkLoader.MinSnapTolerance
			Dim pSpatialOffset As Double = 10 * pNetworkLoader.MinSnapTolerance

			'check whether the featureClasses are already added to a geometric network
			Dim networkInvolvedFC As String
			networkInvolvedFC = ""
			If pNetworkLoader.CanUseFeatureClass(pHydroEdgeLayer.Name) = esriNetworkLoaderFeatureClassCheck.esriNLFCCInAnotherNetwork Then
				networkInvolvedFC = pHydroEdgeLayer.Name + " already belongs to another geometric network."
			End If
			If pNetworkLoader.CanUseFeatureClass(pHydroJunctionLayer.Name) = esriNetworkLoaderFeatureClassCheck.esriNLFCCInAnotherNetwork Then
				If networkInvolvedFC = "" Then
					networkInvolvedFC = pHydroJunctionLayer.Name + " already belongs to another geometric network."
				Else
					networkInvolvedFC = networkInvolvedFC + " " + pHydroJunctionLayer.Name + " already belongs to another geometric network."
				End If
			End If
			If networkInvolvedFC <> "" Then
				exMessage = networkInvolvedFC
				Return 20003
			End If

			'add the featureClasses to the geometric network
			pNetworkLoader.AddFeatureClass(pHydroEdgeLayer.Name, esriFeatureType.esriFTComplexEdge, Nothing, True)
			pNetworkLoader.AddFeatureClass(pHydroJunctionLayer.Name, esriFeatureType.esriFTSimpleJunction, Nothing, True)

			'load the network
			pNetworkLoader.LoadNetwork()
			' One generator issues every new HydroID; GetUniqueIDWK is called per created feature
			' with the target class's table.
			Dim pAHUIDGen As New ApUIDGen

			'turn on editing
			pWorkspaceEdit = CType(pWorkspace, IWorkspaceEdit)

			' StartEditing(False) opens the session without undo/redo, and a single edit operation
			' wraps the whole DrainageLine loop, so nothing is committed until StopEditing(True)
			' after the loop.
			pApUtilsGen.Try2RegisterAsVersioned(pHydroEdgeDataset, True)
			pWorkspaceEdit.StartEditing(False)
			pWorkspaceEdit.StartEditOperation()

			' One pass per DrainageLine; each pass writes to up to two junctions, one catchment,
			' one drainage point, one new HydroEdge and the line itself.
			Do While Not pDFeature Is Nothing
				If Not pStepPro Is Nothing Then
					pStepPro.Message = "Generating HydroEdges and HydroJunctions " & eid & ".. Hit Esc to Cancel"
				End If
				Dim FromNodeOutFlow As Boolean = False
				Dim ToNodeInFlow As Boolean = False
				' A cancel returns 20000, and the Finally block then stops editing without saving,
				' discarding this loop's edits; the network loaded above stays.
				If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue Then
					Return 20000
				End If
				eid = eid + 1

				' ShapeCopy gives a detached geometry, so reading its end points leaves the stored
				' line shape untouched.
				pCurve = CType(pDFeature.ShapeCopy, ICurve)
				pStartPoint = New Point
				pEndPoint = New Point

				pCurve.QueryFromPoint(pStartPoint)
				pCurve.QueryToPoint(pEndPoint)

				'create fromJunc
				'   try to find at pStartPoint an existing HydroJunction within spatialOffset
				Dim junctionGeometry As IGeometry
				junctionGeometry = CType(pStartPoint, ITopologicalOperator).Buffer(pSpatialOffset)

				pSpatialFilter = New SpatialFilterClass
				pSpatialFilter.Geometry = junctionGeometry
				pSpatialFilter.GeometryField = pDFC.ShapeFieldName
				pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
				'do we have a single DrainageLine at the start point?
				Try
					pSpatialFilter1 = New SpatialFilterClass
					pSpatialFilter1.Geometry = junctionGeometry
					pSpatialFilter1.GeometryField = pDFC.ShapeFieldName
					pSpatialFilter1.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
					lCount = pDFC.FeatureCount(pSpatialFilter1)
				Catch myex As Exception
				Finally
					If Not pSpatialFilter1 Is Nothing Then
						System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialFilter1)
						pSpatialFilter1 = Nothing
					End If
				End Try
				If lCount = 1 Then
					FromNodeOutFlow = True
				End If

				'   if not exists
				'   create a feature based on featureClass HydroJunction
				pDrainagePointFeatureSp = pHydroJunctionFC.Search(CType(pSpatialFilter, IQueryFilter), False)
				pFromJuncFeature = pDrainagePointFeatureSp.NextFeature
				If pFromJuncFeature Is Nothing Then
					pNewJuncFeature = pHydroJunctionFC.CreateFeature
					Dim newPoint As IPoint = New PointClass
					newPoint.PutCoords(pStartPoint.X, pStartPoint.Y)
					pNewJuncFeature.Shape = newPoint
					pNewJuncFeature.Value(lHydroJunctionEnabledIdx) = 1
					pNewJuncFeature.Value(lHydroJunctionAncillaryIdx) = 0
					pNewJuncFeature.Value(lHydroJunctionPlacementDescIdx) = "AH"
					pNewJuncFeature.Value(lHydroJunctionTypeDescIdx) = "NONE"
					' A new start junction is a Stream Confluence with SchemaRole 1 when several
					' lines meet, and a Drainage Inlet with SchemaRole 0 when this line starts
					' alone; both get AncillaryRole 0.
					If FromNodeOutFlow = False Then
						pNewJuncFeature.Value(lHydroJunctionFtypeIdx) = StreamConfluence
						pNewJuncFeature.Value(lHydroJunctionSchemaRoleIdx) = 1

					Else
						pNewJuncFeature.Value(lHydroJunctionFtypeIdx) = "Drainage Inlet"
						pNewJuncFeature.Value(lHydroJunctionSchemaRoleIdx) = 0
					End If

					Dim FromJuncHydroID As Integer
					' The junction is stored right after it gets its HydroID, so later lines'
					' buffer searches in this same session find and reuse it.
					FromJuncHydroID = CInt(pAHUIDGen.GetUniqueIDWK(pHydroJunctionLayer.Name, "HYDROID", CType(pHydroJunctionFC, ITable), 1, "", ""))
					pNewJuncFeature.Value(lHydroJunctionHydroIDIdx) = FromJuncHydroID
					pNewJuncFeature.Store()

					newPoint = CType(pNewJuncFeature.ShapeCopy, IPoint)
					pFromJuncFeature = pNewJuncFeature
				End If

				If Not pDrainagePointFeatureSp Is Nothing Then
					System.Runtime.InteropServices.Marshal.ReleaseComObject(pDrainagePointFeatureSp)
					pDrainagePointFeatureSp = Nothing
				End If

				'create toJunc
				'   try to find at pEndPoint an existing HydroJunction within spatialOffset
				junctionGeometry = CType(pEndPoint, ITopologicalOperator).Buffer(pSpatialOffset)
				pSpatialFilter = New SpatialFilterClass
				pSpatialFilter.Geometry = junctionGeometry
				pSpatialFilter.GeometryField = pDFC.ShapeFieldName
				pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
				'do we have a single DrainageLine at the end point?
				pDrainagePointSp = GDBHelper.SpatialQuery(pDFC, junctionGeometry, esriSpatialRelEnum.esriSpatialRelIntersects, lCount, exMessage)
				If Not pDrainagePointSp Is Nothing Then
					System.Runtime.InteropServices.Marshal.ReleaseComObject(pDrainagePointSp)
					pDrainagePointSp = Nothing
				End If
				If lCount = 1 Then
					ToNodeInFlow = True
				End If
				'   if not exists
				'   create a feature based on featureClass HydroJunction
				pHydroJunctionCursor = pHydroJunctionFC.Search(CType(pSpatialFilter, IQueryFilter), False)
				pToJuncFeature = pHydroJunctionCursor.NextFeature
				' A new end junction always gets SchemaRole 1. A line ending alone makes a
				' Drainage Outlet with AncillaryRole 2; otherwise it is a Stream Confluence with
				' AncillaryRole 0.
				If pToJuncFeature Is Nothing Then
					pNewJuncFeature = pHydroJunctionFC.CreateFeature
					Dim newPoint As IPoint = New PointClass
					newPoint.PutCoords(pEndPoint.X, pEndPoint.Y)
					pNewJuncFeature.Shape = newPoint
					pNewJuncFeature.Value(lHydroJunctionEnabledIdx) = 1
					pNewJuncFeature.Value(lHydroJunctionSchemaRoleIdx) = 1
					pNewJuncFeature.Value(lHydroJunctionPlacementDescIdx) = "AH"
					pNewJuncFeature.Value(lHydroJunctionTypeDescIdx) = "NONE"
					If ToNodeInFlow = True Then
						pNewJuncFeature.Value(lHydroJunctionAncillaryIdx) = 2
						pNewJuncFeature.Value(lHydroJunctionFtypeIdx) = "Drainage Outlet"
					Else
						pNewJuncFeature.Value(lHydroJunctionAncillaryIdx) = 0
						pNewJuncFeature.Value(lHydroJunctionFtypeIdx) = StreamConfluence
					End If
					Dim ToJuncHydroID As Integer
					ToJuncHydroID = CInt(pAHUIDGen.GetUniqueIDWK(pHydroJunctionLayer.Name, "HYDROID", CType(pHydroJunctionFC, ITable), 1, "", ""))
					pNewJuncFeature.Value(lHydroJunctionHydroIDIdx) = ToJuncHydroID
					pNewJuncFeature.Store()
					pToJuncFeature = pNewJuncFeature
				End If

				If Not pHydroJunctionCursor Is Nothing Then
					System.Runtime.InteropServices.Marshal.ReleaseComObject(pHydroJunctionCursor)
					pHydroJunctionCursor = Nothing
				End If

				' an outlet junction has no NextDownID
				If ToNodeInFlow = True Then
					var = -1
					pToJuncFeature.Value(lHydroJunctionNextDownIDIdx) = var
					pToJuncFeature.Store()
				End If

				' Set NextDownID at the from junction to the HydroID of the to junction
				var = pToJuncFeature.Value(lHydroJunctionHydroIDIdx)
				pFromJuncFeature.Value(lHydroJunctionNextDownIDIdx) = var
				pFromJuncFeature.Store()

				' Set JunctionID in the catchment of the DrainageLine
				gridIDVar = pDFeature.Value(lDGridIDIdx)
				If IsDBNull(gridIDVar) Then
					exMessage = "Null value found for " & pGridIDFld.Name & " in " & pDLayer.Name & ",Operation cancelled!"
					Return 20003
				End If
				pQueryFilter = New QueryFilter
				pQueryFilter.WhereClause = pCatGridIDFld.Name & " = " & gridIDVar & ""
				pCatCur = pCatFC.Search(pQueryFilter, False)
				pCatFeature = pCatCur.NextFeature
				' Only the first catchment with this GRIDID is updated. Its HydroID is kept in
				' catHydroIDVar for the drainage point, the line's DRAINID and the new HydroEdge.
				If pCatFeature Is Nothing Then
					exMessage = "Mismatch in " & pGridIDFld.Name & "."
					Return 20003
				Else
					pCatFeature.Value(lCatJunctionIDIdx) = var
					pCatFeature.Store()
					catHydroIDVar = pCatFeature.Value(lCatHydroIDIdx)
				End If

				If Not pCatCur Is Nothing Then
					System.Runtime.InteropServices.Marshal.ReleaseComObject(pCatCur)
					pCatCur = Nothing
				End If

				' The drainage point sharing the GRIDID gets the downstream junction's HydroID as
				' JUNCTIONID and the catchment's HydroID as DRAINID; a missing point aborts with
				' 20003.
				pQueryFilter = New QueryFilter
				pQueryFilter.WhereClause = pDrainagePointGridIDFld.Name & " = " & gridIDVar & ""
				pDrainagePoint = pDrainagePointFC.Search(pQueryFilter, False)
				pDrainagePointFeature = pDrainagePoint.NextFeature
				If pDrainagePointFeature Is Nothing Then
					exMessage = "Mismatch in " & pGridIDFld.Name & "."
					Return 20003
				Else
					pDrainagePointFeature.Value(lDrainagePointJunctionIDIdx) = var
					pDrainagePointFeature.Value(lDrainagePointDrainIDIdx) = catHydroIDVar
					pDrainagePointFeature.Store()
				End If
				If Not pDrainagePoint Is Nothing Then
					System.Runtime.InteropServices.Marshal.ReleaseComObject(pDrainagePoint)
					pDrainagePoint = Nothing
				End If

				' NextDownID -1 marks a terminal line, so its catchment also gets -1. Otherwise
				' the downstream line is found by HydroID, its GRIDID leads to its catchment, and
				' that catchment's HydroID becomes this catchment's NextDownID.
				var = pDFeature.Value(lNextDownIDIdx)
				If IsDBNull(var) Then
					exMessage = "Null value found for " & pNextDownIDFld.Name & " in " & pDLayer.Name & ",Operation cancelled!"
					Return 20003
				End If
				If var = -1 Then
					pCatFeature.Value(lCatNextDownIDIdx) = -1
					pCatFeature.Store()
				Else
					pQueryFilter = New QueryFilter
					pQueryFilter.WhereClause = pHydroIDFld.Name & " = " & var & ""
					pDSetCur = pDFC.Search(pQueryFilter, False)
					pDSetFeature = pDSetCur.NextFeature
					If pDSetFeature Is Nothing Then
						exMessage = "Mismatch in " & pNextDownIDFld.Name & "."
						Return 20003
					End If
					If Not pDSetCur Is Nothing Then
						System.Runtime.InteropServices.Marshal.ReleaseComObject(pDSetCur)
						pDSetCur = Nothing
					End If
					gridIDVar = pDSetFeature.Value(lDGridIDIdx)
					If IsDBNull(gridIDVar) Then
						exMessage = "Null value found for " & pGridIDFld.Name & " in " & pDLayer.Name & ",Operation cancelled!"
						Return 20003
					End If
					pQueryFilter = New QueryFilter
					pQueryFilter.WhereClause = pCatGridIDFld.Name & " = " & gridIDVar & ""
					pCatSp = pCatFC.Search(pQueryFilter, False)
					pCatFeatureSp = pCatSp.NextFeature
					' Only the fetched feature is needed, so the cursor is released before its row
					' is read.
					If Not pCatSp Is Nothing Then
						System.Runtime.InteropServices.Marshal.ReleaseComObject(pCatSp)
						pCatSp = Nothing
					End If
					If pCatFeatureSp Is Nothing Then
						exMessage = "Mismatch in " & pGridIDFld.Name & "."
						Return 20003
					Else
						pCatFeature.Value(lCatNextDownIDIdx) = pCatFeatureSp.Value(lCatHydroIDIdx)
						pCatFeature.Store()
					End If
				End If

				' create a feature pHydroEdgeFeature based on class pHydroEdgeFC
				pHydroEdgeFeature = pHydroEdgeFC.CreateFeature
				pHydroEdgeFeature.Shape = pDFeature.ShapeCopy
				pHydroEdgeFeature.Value(lHydroEdgeFlowDirIdx) = 1
				pHydroEdgeFeature.Value(lHydroEdgeFtypeIdx) = SyntheticChannel
				pHydroEdgeFeature.Value(lHydroEdgeEdgeTypeIdx) = 1
				pHydroEdgeFeature.Value(lHydroEdgeEnabledIdx) = 1
				pHydroEdgeFeature.Value(lHydroEdgeDrainIDIdx) = pCatFeature.Value(lCatHydroIDIdx)

				Dim HydroEdgeHydroID As Integer
				HydroEdgeHydroID = CInt(pAHUIDGen.GetUniqueIDWK(pHydroEdgeLayer.Name, "HYDROID", CType(pHydroEdgeFC, ITable), 1, "", ""))
				pHydroEdgeFeature.Value(lHydroEdgeHydroIDIdx) = HydroEdgeHydroID
				pHydroEdgeFeature.Store()
				pDFeature.Value(lDrainIDIdx) = catHydroIDVar
				pDFeature.Store()
				' The cursor advances only after every write for the current line has been stored.
				pDFeature = pDCur.NextFeature
				If Not pStepPro Is Nothing Then
					' step the ProgressBar
					pStepPro.Step()
					pStepPro.Message = "Generating HydroEdges and HydroJunctions " & eid & ".. Hit Esc to Cancel"
				End If

			Loop
			' stop editing
			pWorkspaceEdit.StopEditOperation()
			pWorkspaceEdit.StopEditing(True)

			If Not pDCur Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pDCur)
				pDCur = Nothing
			End If

			If Not pStepPro Is Nothing Then
				pStepPro.Hide()
			End If

			' The network is fetched by name from the junction dataset's collection and cast to
			' IUtilityNetwork, which is the interface that offers SetFlowDirection.
			pNetworkGeo = pNetWorkCol.GeometricNetworkByName(networkName)
			pNetwork = CType(pNetworkGeo.Network, IUtilityNetwork)

			'browse the edges to set their flow direction
			pNetBrowser = pNetwork.CreateNetBrowser(esriElementType.esriETEdge)

			' Registers an ApLayer for the network's default junction class, named after the
			' network (ArcHydro gives ArcHydro_Junctions), and declares a required integer HYDROID
			' field on it.
			Dim pWSEdgeLayer As ApLayer = apLayers.Create("DefaultJunctionFC", True, ApLayer.ApLayerType.ExistingLayer, ApLayer.ApLayerCreation.AddPossible, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimpleJunction, True, networkName & "_Junctions")
			Dim pWSEdgeIDFld As ApField = pWSEdgeLayer.Fields.Create("HYDROID", ApField.ApFieldMustExist.Must, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
			pWSEdgeLayer.Fields.Add(pWSEdgeIDFld, pWSEdgeIDFld.Name)

			ApConfig.FindpLayer4ApLayerWithoutMap(pWSEdgeLayer, strScratchName, pHydroEdgeLayer.TargetLocation)

			pWSEdgeLayer.TargetLocation = pHydroEdgeLayer.TargetLocation

			' Adds the HYDROID field to that class through geoprocessing; the returned status and
			' exMessage are not checked here.
			GDBHelper.AddFieldGP(pWSEdgeLayer, "HYDROID", exMessage)

			' Flow direction is stored network data, so it is changed inside its own edit session,
			' opened after the first one has been saved.
			pWorkspaceEdit.StartEditing(False)
			pWorkspaceEdit.StartEditOperation()
			Dim i As Integer
			Dim lWSEdgeID As Long
			' Reset puts the browser back at the first edge EID, and the loop takes exactly Count
			' EIDs. WithFlow follows each edge's digitized order from its start point to its end
			' point, matching the inlet and outlet roles set above.
			pNetBrowser.Reset()
			For i = 0 To pNetBrowser.Count - 1
				lWSEdgeID = pNetBrowser.Next()
				'Set the flow direction along the edge
				pNetwork.SetFlowDirection(CInt(lWSEdgeID), esriFlowDirection.esriFDWithFlow)
			Next
			pWorkspaceEdit.StopEditOperation()
			pWorkspaceEdit.StopEditing(True)
		Catch ex As Exception
			If Not pWorkspaceEdit Is Nothing Then
				If pWorkspaceEdit.IsBeingEdited Then
					pWorkspaceEdit.StopEditOperation()
					pWorkspaceEdit.StopEditing(False)
				End If
			End If
			exMessage = ex.Message
			Return 20003
		Finally
			If Not pStepPro Is Nothing Then
				pStepPro.Hide()
			End If

			If Not pWorkspaceEdit Is Nothing Then
				If pWorkspaceEdit.IsBeingEdited Then
					pWorkspaceEdit.StopEditOperation()
					pWorkspaceEdit.StopEditing(False)
				End If
			End If

			If Not pDCur Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pDCur)
				pDCur = Nothing
			End If
			If Not pCatSp Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pCatSp)
				pCatSp = Nothing
			End If
			If Not pDrainagePointSp Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pDrainagePointSp)
				pDrainagePointSp = Nothing
			End If
			If Not pDrainagePointFeatureSp Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pDrainagePointFeatureSp)
				pDrainagePointFeatureSp = Nothing
			End If
			If Not pHydroJunctionCursor Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pHydroJunctionCursor)
				pHydroJunctionCursor = Nothing
			End If
			If Not pCatCur Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pCatCur)
				pCatCur = Nothing
			End If
			If Not pDrainagePoint Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pDrainagePoint)
				pDrainagePoint = Nothing
			End If
			If Not pDSetCur Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pDSetCur)
				pDSetCur = Nothing
			End If
			If Not pWorkspace Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
				pWorkspace = Nothing
			End If
			If Not pWorkspaceEdit Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspaceEdit)
				pWorkspaceEdit = Nothing
			End If
			If Not pNetwork Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pNetwork)
				pNetwork = Nothing
			End If
			If Not pNetworkGeo Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pNetworkGeo)
				pNetworkGeo = Nothing
			End If
			If Not pHydroEdgeFC Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pHydroEdgeFC)
				pHydroEdgeFC = Nothing
			End If
			If Not pHydroJunctionFC Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pHydroJunctionFC)
				pHydroEdgeFC = Nothing
			End If
			If Not pNetworkLoader Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pNetworkLoader)
				pNetworkLoader = Nothing
			End If
			If Not pNetworkRel Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pNetworkRel)
				pNetworkRel = Nothing
			End If
			If Not pNetWorkCol Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pNetWorkCol)
				pNetWorkCol = Nothing
			End If
			If Not pNetBrowser Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pNetBrowser)
				pNetBrowser = Nothing
			End If
			' DoEvents lets the UI process pending messages, and the forced collection plus
			' WaitForPendingFinalizers finalizes any remaining runtime wrappers before the
			' function returns.
			System.Windows.Forms.Application.DoEvents()
			GC.Collect()
			GC.WaitForPendingFinalizers()
		End Try

	End Function

End Class
