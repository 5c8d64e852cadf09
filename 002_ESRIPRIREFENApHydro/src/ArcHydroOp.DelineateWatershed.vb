' Delineates a watershed for a map point and writes the results into watershed and watershed-point
' feature classes. DelineateWatershed projects the point into the flow direction raster's spatial
' reference. If the point falls on a sink cell, the largest sink watershed polygon with that ID
' becomes the result; otherwise it delineates from the flow direction, stream and catchment
' layers. Either way it returns a dCollection keyed "POURWSH" and "POURPNT", which
' StoreDelineatedWatershed reads. StoreDelineatedGlobalWatershed reads global and optional local
' polygons from a Hashtable instead; both storers share HydroIDs between the point and polygon
' features they create.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt


Partial Public Class ArcHydroOp


  ''' <summary>
  ''' Returns Nothing and sets exMessage when the point lies outside the flow direction data or an
  ''' exception occurs; the Catch has no Return, so VB yields the default Nothing there. A
  ''' non-Nothing result may still carry a snap message in exMessage.
  ''' </summary>
  Public Shared Function DelineateWatershed(ByVal ppoint As IPoint, ByVal apLayers As ApLayers, _
  ByVal wshdName As String, ByVal wshdDesc As String, _
  ByVal dSnapDist As Double, ByVal iOnRiver As Integer, ByVal debug As Integer, _
  ByRef trackcancel As ITrackCancel, _
  ByRef messages As IGPMessages, ByRef exMessage As String) As dCollection

    Dim snapdistance As Double
    Dim sSnapMessage As String
    Dim iSnapped As Integer
    Dim bWorkspaceCreated As Boolean
    'for sink watershed, make sure sink watershed does contains the point
    Dim apSinkWatershedLayer As ApLayer
    Dim fWSel As IFeatureCursor
    Dim feature As IFeature
    Dim queryFilter As IQueryFilter
    Dim apFieldSinkID As ApField

    Try
      '//Generate watershed
      Dim apFlowDir As ApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
      Dim flowdir As IRasterLayer = apFlowDir.pLayer
      Dim geodataset As IGeoDataset = flowdir.Raster
      Dim apStrm As ApLayer = apLayers.GetApLayerByTagName("StreamGrid")
      Dim streams As IRasterLayer = apStrm.pLayer
      ' The SnapStreamGrid raster, when its layer is loaded, is used for snapping in place of
      ' StreamGrid; delineation itself still receives the StreamGrid layer.
      Dim snapStreams As IRasterLayer = apLayers.GetApLayerByTagName("SnapStreamGrid").pLayer
      Dim streamsgeodataset As IGeoDataset
      If snapStreams Is Nothing Then
        streamsgeodataset = streams.Raster
      Else
        streamsgeodataset = snapStreams.Raster
      End If
      Dim apCatchment As ApLayer = apLayers.GetApLayerByTagName("Catchment")
      Dim catchmentfeatureclass As IFeatureClass = CType(apCatchment.pLayer, IFeatureLayer).FeatureClass
      ' The GRIDID field names of both catchment classes are passed by name to the delineation
      ' helper so it can relate grid cells to catchment polygons.
      Dim apFieldCatchmentID As ApField = apCatchment.Fields.GetApFieldByTagName("GRIDID")

      Dim apAdjCatchment As ApLayer = apLayers.GetApLayerByTagName("AdjointCatchment")
      Dim adjointcatchmentfeatureclass As IFeatureClass = CType(apAdjCatchment.pLayer, IFeatureLayer).FeatureClass
      Dim apFieldAdjCatchmentID As ApField = apAdjCatchment.Fields.GetApFieldByTagName("GRIDID")

      Dim geomprojectedpoint As IPoint = ppoint
      Dim projgeomprojectedpoint As IPoint

      Dim geomfrom As ISpatialReference2 = ppoint.SpatialReference
      Dim geomto As ISpatialReference = geodataset.SpatialReference
      Dim pWorkspace As IWorkspace
      Dim tempgdbname As String


      '//If geomfrom and geomto are both valid and they are different projection then project point
      If Not geomfrom Is Nothing And Not geomto Is Nothing Then
        ' Projections are compared by name only, so two references with the same name are treated
        ' as identical and the point is left unprojected.
        If geomfrom.Name <> geomto.Name Then
          geomprojectedpoint = GeometryHelper.doProjection(ppoint, geomto, geomfrom)
        End If
      End If

      Dim pplyarray As IArray
      Dim dict As dCollection
      Dim pIdentObj As IRasterIdentifyObj
      'First check if the point is inside any sinks
      apSinkWatershedLayer = apLayers.GetApLayerByTagName("SinkWatershed")
      If Not apSinkWatershedLayer Is Nothing Then
        apFieldSinkID = apSinkWatershedLayer.Fields.GetApFieldByTagName("SINKID")
      End If

      ' The sink check runs only when the SinkPointGrid and SinkWatershed layers, their underlying
      ' layers and the SINKID field all exist; AndAlso short-circuits before any member of a
      ' missing object is read.
      If Not apLayers.GetApLayerByTagName("SinkPointGrid") Is Nothing AndAlso Not _
apSinkWatershedLayer Is Nothing AndAlso Not apLayers.GetApLayerByTagName("SinkPointGrid").pLayer Is Nothing _
AndAlso Not apSinkWatershedLayer.pLayer Is Nothing AndAlso Not apFieldSinkID Is Nothing Then
        Try
          Dim sinkgridlayer As IRasterLayer
          Dim sinkfc As IFeatureClass
          Dim theLargestSinkFeature As IPolygon
          Dim relateSinkID As Integer
          sinkgridlayer = apLayers.GetApLayerByTagName("SinkPointGrid").pLayer
          sinkfc = CType(apSinkWatershedLayer.pLayer, IFeatureLayer).FeatureClass

          ' Identify returns Nothing when the point lies outside the sink raster; otherwise its
          ' first element describes the cell under the point.
          pplyarray = (CType(sinkgridlayer, IIdentify)).Identify(geomprojectedpoint)


          If pplyarray Is Nothing Then
            exMessage = "Point: x = " & geomprojectedpoint.X & ", y = " & geomprojectedpoint.Y & " is outside of supporting data for delineation."
            ' Returning here still runs the Finally below, so the COM objects are released.
            Return Nothing
          Else
            pIdentObj = CType(pplyarray.Element(0), IRasterIdentifyObj)

            ' MapTip holds the cell value as text. A "NoData" or non-integer value leaves dict as
            ' Nothing, so the flow direction path below runs instead.
            If pIdentObj.MapTip <> "NoData" Then
              If Integer.TryParse(pIdentObj.MapTip, relateSinkID) Then
                queryFilter = New QueryFilter
                ' For a cell value of 17 this builds a clause such as "SINKID = 17", using the
                ' configured field name.
                queryFilter.WhereClause = apFieldSinkID.Name + " = " & relateSinkID
                fWSel = sinkfc.Search(queryFilter, False)
                feature = fWSel.NextFeature()
                ' Several polygons can share one sink ID, so the one with the largest area is
                ' kept; for areas 5 and 12 the 12 polygon wins, and on equal areas the first one
                ' found stays.
                While Not feature Is Nothing
                  Try
                    ' ShapeCopy gives a separate geometry, so the kept polygon does not depend on
                    ' the cursor's current feature.
                    Dim poly As IPolygon = feature.ShapeCopy
                    If theLargestSinkFeature Is Nothing Then
                      theLargestSinkFeature = poly
                    Else
                      Dim dArea As Double = CType(poly, IArea).Area
                      If CType(theLargestSinkFeature, IArea).Area < dArea Then
                        theLargestSinkFeature = poly
                      End If
                    End If
                  Catch ex As Exception

                  End Try
                  feature = fWSel.NextFeature
                End While

                ' When no sink polygon matched, dict stays Nothing and the flow direction
                ' delineation below runs.
                If Not theLargestSinkFeature Is Nothing Then
                  dict = New dCollection
                  dict.SetValue(theLargestSinkFeature, "POURWSH")
                  ' The stored pour point is the projected point, without snapping.
                  dict.SetValue(geomprojectedpoint, "POURPNT")
                End If
              End If
            End If
          End If
        Catch ex As Exception
        Finally
          ' Errors in the sink lookup are swallowed by the empty Catch above, so the method falls
          ' back to flow direction delineation. These releases run on every exit from the sink
          ' block; feature is non-Nothing only when the loop did not finish.
          If Not queryFilter Is Nothing Then
            Marshal.ReleaseComObject(queryFilter)
            queryFilter = Nothing
          End If
          If Not feature Is Nothing Then
            Marshal.ReleaseComObject(feature)
            feature = Nothing
          End If
          If Not fWSel Is Nothing Then
            Marshal.ReleaseComObject(fWSel)
            fWSel = Nothing
          End If
        End Try
      End If


      ' Runs when no sink watershed was found, which includes every case where the sink layers are
      ' absent.
      If dict Is Nothing OrElse dict.Count = 0 Then
        pplyarray = (CType(flowdir, IIdentify)).Identify(geomprojectedpoint)

        If pplyarray Is Nothing Then
          exMessage = "Point: x = " & geomprojectedpoint.X & ", y = " & geomprojectedpoint.Y & " is outside of supporting data for delineation."
          Return Nothing
        Else
          pIdentObj = CType(pplyarray.Element(0), IRasterIdentifyObj)
          ' A NoData flow direction cell cannot drain anywhere, so no watershed is attempted.
          If pIdentObj.MapTip = "NoData" Then
            exMessage = "Point: x = " & geomprojectedpoint.X & ", y = " & geomprojectedpoint.Y & " is outside of supporting data for delineation."
            Return Nothing
          Else
            ' Snapping writes intermediate data into a file geodatabase named AHTemp.gdb in the
            ' temporary raster workspace, which is opened or created here.
            tempgdbname = RasterHelper.GetTempRasterWorkspace("")
            pWorkspace = ApConfigWork.apProgMgr.pUtils.Try2OpenOrCreateFileGDB(tempgdbname, "AHTemp.gdb", 0, _
             bWorkspaceCreated, Nothing, True)
            ' A Double compared with Nothing is compared with 0, so a snap distance of 0 skips
            ' snapping and delineates from the projected point as is.
            If dSnapDist = Nothing Then
              projgeomprojectedpoint = geomprojectedpoint
            Else
              projgeomprojectedpoint = RasterHelper.SnapToGrid(geomprojectedpoint, _
           streamsgeodataset, dSnapDist, pWorkspace, iSnapped, Nothing, True, Nothing)
            End If
            ' The helper builds the returned dCollection from the flow direction raster and the
            ' catchment and adjoint catchment polygons, and reports snapping problems through
            ' sSnapMessage.
            dict = GeometryHelper.WshDelineationFromPointAndAdjointCatchment(flowdir, apFlowDir.FullDataPathFC, streams, projgeomprojectedpoint, _
           catchmentfeatureclass, adjointcatchmentfeatureclass, apFieldCatchmentID.Name, apFieldAdjCatchmentID.Name, sSnapMessage, snapdistance, Nothing, "", "")
            ' The snap message replaces exMessage but does not stop the result from being
            ' returned.
            If Not sSnapMessage = "" Then
              exMessage = sSnapMessage
            End If
          End If
        End If
      End If

      Return dict
    Catch ex As Exception
      ' The full exception text, including the stack trace, goes back to the caller.
      exMessage = ex.ToString
    End Try

  End Function

  ''' <summary>
  ''' Writes one point feature and one watershed polygon from the dCollection returned by
  ''' DelineateWatershed. The function returns exMessage only when input is missing; other paths
  ''' return Nothing, and the OIDs stay -1 for any feature not stored.
  ''' </summary>
  Public Shared Function StoreDelineatedWatershed(ByVal apLayers As ApLayers, ByVal dFeatureCollection As dCollection, ByVal _
  wshdName As String, ByVal wshdDesc As String, ByRef wshdOID As Integer, ByRef pointOID As Integer, _
  ByVal debug As Integer, ByRef _
  trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String

    Dim gpUtil As IGPUtilities2
    Dim uIDgen As ApUIDGen

    Dim polygonFC As IFeatureClass
    Dim wshdPointFC As IFeatureClass

    Dim ipolygon As IFeature
    Dim ipoint As IFeature

    Try
      wshdOID = -1
      pointOID = -1
      Dim apWshdLayer As ApLayer = apLayers.GetApLayerByTagName("Watershed")
      polygonFC = CType(apWshdLayer.pLayer, IFeatureLayer).FeatureClass
      Dim apWshdName As ApField = apWshdLayer.Fields.GetApFieldByTagName("NAME")
      Dim apWshdHydroID As ApField = apWshdLayer.Fields.GetApFieldByTagName("HYDROID")

      Dim apWshdPointLayer As ApLayer = apLayers.GetApLayerByTagName("WatershedPoint")
      wshdPointFC = CType(apWshdPointLayer.pLayer, IFeatureLayer).FeatureClass
      Dim apPointName As ApField = apWshdPointLayer.Fields.GetApFieldByTagName("NAME")
      Dim apPointDesc As ApField = apWshdPointLayer.Fields.GetApFieldByTagName("DESCRIPTION")
      Dim apPointHydroID As ApField = apWshdPointLayer.Fields.GetApFieldByTagName("HYDROID")
      Dim apPointDrainID As ApField = apWshdPointLayer.Fields.GetApFieldByTagName("DRAINID")
      Dim pGeometry As IGeometry
      Dim PPGeometry As IGeometry

      ' A Nothing collection is what DelineateWatershed returns on failure, so it is reported here
      ' rather than dereferenced.
      If dFeatureCollection Is Nothing Then
        exMessage = "The delineation did not return any shape."
        Return exMessage
      End If
      pGeometry = dFeatureCollection.GetValue("POURWSH")
      PPGeometry = dFeatureCollection.GetValue("POURPNT")

      ' The point is required, but a missing "POURWSH" polygon is not checked here.
      If PPGeometry Is Nothing Then
        exMessage = "The delineation did not return any point."
        Return exMessage
      End If

      ' uIDgen is a local variable that starts as Nothing, so a new generator is created on every
      ' call.
      If uIDgen Is Nothing Then
        uIDgen = New ApUIDGen
      End If
      Dim retUID() As Double = Nothing
      If Not uIDgen Is Nothing Then
        ' Two IDs are requested. retUID(0) becomes the polygon's HYDROID and the point's DRAINID,
        ' which links the point to its watershed; retUID(1) becomes the point's HYDROID.
        uIDgen.GetUniqueIDs(apWshdLayer.Name, polygonFC, 2, retUID, "HYDROID", "", "")
      End If

      gpUtil = New GPUtilities
      gpUtil.SetupEditSession(polygonFC)
      ipoint = wshdPointFC.CreateFeature
      ' Attribute errors are swallowed, so the point is still stored with whatever values were set
      ' before the failure.
      Try
        ipoint.Shape = PPGeometry
        ipoint.Value(apPointName.index) = wshdName
        ipoint.Value(apPointDesc.index) = wshdDesc
        ipoint.Value(apPointHydroID.index) = retUID(1)
        ipoint.Value(apPointDrainID.index) = retUID(0)
      Catch ex As Exception

      End Try
      ipoint.Store()
      pointOID = ipoint.OID

      ipolygon = polygonFC.CreateFeature
      ' As with the point, a failed shape or attribute assignment does not stop the polygon from
      ' being stored.
      Try
        ipolygon.Shape = pGeometry
        ipolygon.Value(apWshdName.index) = wshdName
        ipolygon.Value(apWshdHydroID.index) = retUID(0)
      Catch ex As Exception

      End Try
      ipolygon.Store()
      wshdOID = ipolygon.OID
      gpUtil.CleanupEditSession(False)

    Catch ex As Exception
    Finally
      ' Closes the edit session even when an exception interrupted the writes; exceptions are
      ' otherwise swallowed, so the caller sees only the OIDs and the return value.
      If Not gpUtil Is Nothing Then
        gpUtil.CleanupEditSession(False)
      End If
    End Try
  End Function

  ''' <summary>
  ''' Stores a global watershed polygon, an optional local watershed polygon and their pour point,
  ''' reading them from the Hashtable keys GLOBALWATERSHEDPOLY, LOCALWATERSHEDPOLY and
  ''' GLOBALWATERSHEDPOINT. Returns exMessage only when input is missing.
  ''' </summary>
  Public Shared Function StoreDelineatedGlobalWatershed(ByVal apLayers As ApLayers, ByVal htParams As Hashtable, ByVal _
  wshdName As String, ByVal wshdDesc As String, ByRef wshdOID As Integer, ByRef pointOID As Integer, _
  ByVal debug As Integer, ByRef _
  trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String

    Dim gpUtil As IGPUtilities2 = New GPUtilities
    Dim uIDgen As ApUIDGen

    Dim polygonFC As IFeatureClass
    Dim wshdPointFC As IFeatureClass

    Dim ipolygon As IFeature
    Dim localipolygon As IFeature
    Dim ipoint As IFeature

    Try
      wshdOID = -1
      pointOID = -1
      Dim apWshdLayer As ApLayer = apLayers.GetApLayerByTagName("GlobalWatershed")
      polygonFC = CType(apWshdLayer.pLayer, IFeatureLayer).FeatureClass
      Dim apWshdName As ApField = apWshdLayer.Fields.GetApFieldByTagName("NAME")
      Dim apWshdDesc As ApField = apWshdLayer.Fields.GetApFieldByTagName("DESCRIPTION")
      Dim apWshdHydroID As ApField = apWshdLayer.Fields.GetApFieldByTagName("HYDROID")
      Dim apWshdDrainID As ApField = apWshdLayer.Fields.GetApFieldByTagName("DRAINID")
      Dim apWshdGlobalWshd As ApField = apWshdLayer.Fields.GetApFieldByTagName("GLOBALWSHD")
      Dim apWshdRelatedOid As ApField = apWshdLayer.Fields.GetApFieldByTagName("RELATEDOIDS")
      Dim strRelatedOids As String = ""

      Dim apWshdPointLayer As ApLayer = apLayers.GetApLayerByTagName("GlobalWatershedPoint")
      wshdPointFC = CType(apWshdPointLayer.pLayer, IFeatureLayer).FeatureClass
      Dim apPointName As ApField = apWshdPointLayer.Fields.GetApFieldByTagName("NAME")
      Dim apPointDesc As ApField = apWshdPointLayer.Fields.GetApFieldByTagName("DESCRIPTION")
      Dim apPointHydroID As ApField = apWshdPointLayer.Fields.GetApFieldByTagName("HYDROID")
      Dim apPointDrainID As ApField = apWshdPointLayer.Fields.GetApFieldByTagName("DRAINID")

      Dim pGlobalWshdGeometry As IGeometry
      Dim pLocalWshdGeometry As IGeometry
      Dim PPGeometry As IGeometry

      If htParams Is Nothing Then
        exMessage = "The delineation did not return any shape."
        Return exMessage
      End If
      pGlobalWshdGeometry = CType(ApConfigBasic.HashtableGetValue(htParams, "GLOBALWATERSHEDPOLY", Nothing, True), IGeometry)
      pLocalWshdGeometry = CType(ApConfigBasic.HashtableGetValue(htParams, "LOCALWATERSHEDPOLY", Nothing, True), IGeometry)
      PPGeometry = CType(ApConfigBasic.HashtableGetValue(htParams, "GLOBALWATERSHEDPOINT", Nothing, True), IGeometry)

      If PPGeometry Is Nothing Then
        exMessage = "The delineation did not return any point."
        Return exMessage
      End If

      If uIDgen Is Nothing Then
        uIDgen = New ApUIDGen
      End If
      Dim retUID() As Double = Nothing
      ' Three IDs are needed when there is a local polygon. With IDs [a, b, c], the local polygon
      ' gets HYDROID a and DRAINID b, the global polygon gets b for both, and the point gets
      ' HYDROID c and DRAINID b. With [a, b], the global polygon gets a, and the point gets
      ' HYDROID b and DRAINID a.
      Dim requireNumberUID As Integer = 2
      If Not pLocalWshdGeometry Is Nothing Then
        requireNumberUID = 3
      End If
      If Not uIDgen Is Nothing Then
        uIDgen.GetUniqueIDs(apWshdLayer.Name, polygonFC, requireNumberUID, retUID, "HYDROID", "", "")
      End If

      gpUtil.SetupEditSession(polygonFC)
      ' There is no inner Try here, so any failed assignment skips the remaining writes and lands
      ' in the outer Catch, and a later OID stays -1.
      ipoint = wshdPointFC.CreateFeature
      ipoint.Shape = PPGeometry
      ipoint.Value(apPointName.index) = wshdName
      ipoint.Value(apPointDesc.index) = wshdDesc
      ipoint.Value(apPointHydroID.index) = retUID(requireNumberUID - 1)
      ipoint.Value(apPointDrainID.index) = retUID(requireNumberUID - 2)
      ipoint.Store()
      pointOID = ipoint.OID

      If Not pLocalWshdGeometry Is Nothing Then
        ' The related OIDs string comes from the parameters as is and is written only to the local
        ' polygon.
        strRelatedOids = ApConfigBasic.HashtableGetString(htParams, "RELATEDOIDS", "")
        localipolygon = polygonFC.CreateFeature
        localipolygon.Shape = pLocalWshdGeometry
        localipolygon.Value(apWshdName.index) = wshdName
        ' GLOBALWSHD separates the two polygons written to the same class: 0 marks the local
        ' polygon and 1 the global one.
        localipolygon.Value(apWshdGlobalWshd.index) = 0
        localipolygon.Value(apWshdDesc.index) = wshdDesc
        localipolygon.Value(apWshdRelatedOid.index) = strRelatedOids
        localipolygon.Value(apWshdHydroID.index) = retUID(0)
        localipolygon.Value(apWshdDrainID.index) = retUID(1)
        localipolygon.Store()
      End If

      'add Global watershed polygon
      ipolygon = polygonFC.CreateFeature
      ipolygon.Shape = pGlobalWshdGeometry
      ipolygon.Value(apWshdName.index) = wshdName
      ipolygon.Value(apWshdDesc.index) = wshdDesc
      ipolygon.Value(apWshdGlobalWshd.index) = 1
      ipolygon.Value(apWshdHydroID.index) = retUID(requireNumberUID - 2)
      ipolygon.Value(apWshdDrainID.index) = retUID(requireNumberUID - 2)
      If Not localipolygon Is Nothing Then
        ' The global polygon refers back to the local one through its OID, which is available once
        ' the local feature has been created and stored above.
        ipolygon.Value(apWshdRelatedOid.index) = localipolygon.OID
      End If
      ipolygon.Store()
      wshdOID = ipolygon.OID
      gpUtil.CleanupEditSession(False)

    Catch ex As Exception
    Finally
      If Not gpUtil Is Nothing Then
        gpUtil.CleanupEditSession(False)
      End If
    End Try
  End Function

End Class
