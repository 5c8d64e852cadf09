' Wraps ArcGIS geoprocessing tools and geometry routines that copy field values, create or copy
' feature classes, look up subtypes, drape 2D features onto an elevation surface, and set flow
' direction on network edges. Each geoprocessing wrapper fills an IVariantArray in the tool's
' parameter order and runs it on a new GeoProcessor. A MaxSeverity below 2 counts as success;
' otherwise ReturnGPMessages gathers the tool messages into the ByRef exMessage. Errors are
' reported through exMessage rather than thrown. CalculateZValuesFromSurface rewrites every shape
' inside an edit session using Convert2DTo3D, which relies on GetElevationFromSurface and falls
' back to identifying the raster layer.
Option Strict Off
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing

Partial Public Class GDBHelper
   ''' <summary>
   ''' Runs Calculate Field on the layer at TargetLocation\Name and writes into the field tagged
   ''' fromFieldTag. The Python expression copies the value of the field tagged toFieldTag, so a
   ''' to-field named ELEV gives the expression "!ELEV!". The result is True only when the tool
   ''' finishes below error severity. If an exception is caught, no value is assigned, so the
   ''' function returns the default False.
   ''' </summary>
   Public Shared Function CalculateFieldGP(ByVal apLayer As ApFramework.ApLayer, ByVal fromFieldTag As String, ByVal toFieldTag As String, ByRef exMessage As String) As Boolean
      Try

         Dim lKyresult As Boolean
         ' Return variable
         Dim lApFieldFrom As ApFramework.ApField
         Dim lApFieldTo As ApFramework.ApField
         ' If either tag lookup yields Nothing, reading its Name throws and the Catch reports it
         ' in exMessage.
         lApFieldFrom = apLayer.Fields.GetApFieldByTagName(fromFieldTag)
         lApFieldTo = apLayer.Fields.GetApFieldByTagName(toFieldTag)

         Dim args As IVariantArray = New VarArray()
         args.Add(apLayer.TargetLocation & "\" & apLayer.Name)
         args.Add(lApFieldFrom.Name)
         args.Add("!" & lApFieldTo.Name & "!")
         args.Add("PYTHON")

         Dim pGeoProcessor As IGeoProcessor = New GeoProcessor()

         Dim pGPResult As IGeoProcessorResult
         pGPResult = pGeoProcessor.Execute("CalculateField_management", args, Nothing)

         ' Geoprocessing severities are 0 for messages, 1 for warnings and 2 for errors, so a run
         ' that only produced warnings still counts as success.
         If pGPResult.MaxSeverity < 2 Then
            lKyresult = True


         Else
            exMessage = ReturnGPMessages(pGPResult)

         End If

         Return lKyresult
      Catch ex As Exception
         exMessage = ex.ToString
      End Try
   End Function

   ''' <summary>
   ''' Joins every tool message, putting a CRLF before each one, so a non-empty result starts with a
   ''' line break. With zero messages the string is never assigned and Nothing is returned.
   ''' </summary>
   Public Shared Function ReturnGPMessages(ByVal gpResult As IGeoProcessorResult) As String
      Dim lIndex As Long
      Dim lStr As String
      For lIndex = 0 To gpResult.MessageCount - 1
         lStr = lStr & vbCrLf & gpResult.GetMessage(lIndex)
      Next
      Return lStr
   End Function
   ''' <summary>
   ''' Finds the subtype code whose name matches subTypeName, ignoring case, so "main" matches
   ''' "MAIN". IEnumSubtype.Next returns the name and fills the code by reference. An empty name
   ''' ends the loop. Returns -1 when nothing matches or when an exception is caught.
   ''' </summary>
   Public Shared Function ReturnSubTypeCode(ByVal subTypes As ISubtypes, ByVal subTypeName As String, ByRef exMessage As String) As Long
      Try
         Dim lEnumSubtype As IEnumSubtype
         Dim lSubtypeName As String
         Dim lSubtypeCode As Long
         Dim lFount As Boolean = False
         lEnumSubtype = subTypes.Subtypes
         lSubtypeName = lEnumSubtype.Next(lSubtypeCode)
         Do While Len(lSubtypeName) > 0
            If StrComp(subTypeName, lSubtypeName, CompareMethod.Text) = 0 Then
               lFount = True
               ReturnSubTypeCode = lSubtypeCode
               Exit Do
            End If
            lSubtypeName = lEnumSubtype.Next(lSubtypeCode)
         Loop
         If lFount = False Then ReturnSubTypeCode = -1
      Catch ex As Exception
         exMessage = ex.ToString
         ReturnSubTypeCode = -1
      End Try
   End Function
   ''' <summary>
   ''' Mirror of ReturnSubTypeCode: it scans the same enumeration for an exact code match and
   ''' returns that subtype's name. It returns an empty string when no code matches or when an
   ''' exception is caught.
   ''' </summary>
   Public Shared Function ReturnSubTypeName(ByVal subTypes As ISubtypes, ByVal subTypeCode As Long, ByRef exMessage As String) As String
      Try
         Dim lEnumSubtype As IEnumSubtype
         Dim lSubtypeName As String
         Dim lSubtypeCode As Long
         Dim lFount As Boolean = False
         lEnumSubtype = subTypes.Subtypes
         lSubtypeName = lEnumSubtype.Next(lSubtypeCode)
         Do While Len(lSubtypeName) > 0
            If lSubtypeCode = subTypeCode Then
               lFount = True
               ReturnSubTypeName = lSubtypeName
               Exit Do
            End If
            lSubtypeName = lEnumSubtype.Next(lSubtypeCode)
         Loop
         If lFount = False Then ReturnSubTypeName = ""
      Catch ex As Exception
         exMessage = ex.ToString
         ReturnSubTypeName = ""
      End Try
   End Function
   ''' <summary>
   ''' Runs Create Feature Class and then opens path\layerName as the returned class. The open
   ''' happens even when the tool reported errors, so a class that already exists under that name
   ''' can come back alongside a non-empty exMessage. If an exception is caught, the result is
   ''' Nothing and AddOutputsToMap is put back.
   ''' </summary>
   Public Shared Function CreateFeatureClassGP(ByVal path As String, ByVal layerName As String, ByVal geomType As esriGeometryType, ByRef exMessage As String, Optional ByVal templateName As String = "",
                                               Optional ByVal hasZ As String = "", Optional ByVal hasM As String = "", Optional ByVal spatialRef As ISpatialReference = Nothing, Optional ByVal addtoMap As Boolean = False) As IFeatureClass
      Dim lFeatureClass As IFeatureClass
      Dim lgpUtilities As IGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities()
      Dim lGeoProcessor As GeoProcessor = Nothing
      Dim lcurValue As Boolean
      Try
         ' Any geometry type other than point, multipoint, polyline or polygon is sent to the tool
         ' as POLYGON.
         Dim geomTypeString As String = ReturnGeometryTypeString(geomType, exMessage)
         Dim args As IVariantArray = New VarArray()
         args.Add(path)
         args.Add(layerName)
         args.Add(geomTypeString)
         args.Add(templateName)
         ' hasM is added before hasZ to match the tool's argument order (out path, name, geometry,
         ' template, has M, has Z, spatial reference).
         args.Add(hasM)
         args.Add(hasZ)
         args.Add(spatialRef)

         lGeoProcessor = New GeoProcessor
         ' The previous AddOutputsToMap value is restored after the run, and when an exception is
         ' thrown.
         lcurValue = lGeoProcessor.AddOutputsToMap
         lGeoProcessor.AddOutputsToMap = addtoMap

         ' Execute the tool
         Dim pGPResult As IGeoProcessorResult
         pGPResult = lGeoProcessor.Execute("CreateFeatureClass_management", args, Nothing)

         If pGPResult.MaxSeverity < 2 Then
            exMessage = ""
         Else
            exMessage = ReturnGPMessages(pGPResult)
         End If
         ' The class is opened from the same path and name that were passed to the tool, not from
         ' the tool result.
         lFeatureClass = lgpUtilities.OpenFeatureClassFromString(path & "\" & layerName)
         lGeoProcessor.AddOutputsToMap = lcurValue
      Catch ex As Exception
         exMessage = ex.ToString
         lFeatureClass = Nothing
         If lGeoProcessor IsNot Nothing Then lGeoProcessor.AddOutputsToMap = lcurValue
      End Try
      Return lFeatureClass
   End Function
   ''' <summary>
   ''' Runs Copy Features from fromLayerName to toLayerName and reopens toLayerName as the returned
   ''' feature class. Both names go to the tool exactly as given. When an exception is caught, the
   ''' Catch has no Return, so the function yields Nothing after restoring AddOutputsToMap.
   ''' </summary>
   Public Shared Function CopyFeaturesGP(ByVal fromLayerName As String, ByVal toLayerName As String, ByRef exMessage As String, Optional ByVal addtoMap As Boolean = False) As IFeatureClass
      Dim lFeatureClass As IFeatureClass
      Dim lGeoProcessor As GeoProcessor = Nothing
      Dim lcurValue As Boolean
      Try
         Dim lgpUtilities As IGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities()
         Dim args As IVariantArray = New VarArray()
         args.Add(fromLayerName)
         args.Add(toLayerName)

         lGeoProcessor = New GeoProcessor
         ' The GeoProcessor's previous AddOutputsToMap value is saved here so both the success
         ' path and the Catch can restore it.
         lcurValue = lGeoProcessor.AddOutputsToMap
         lGeoProcessor.AddOutputsToMap = addtoMap
         ' Execute the tool
         Dim pGPResult As IGeoProcessorResult
         pGPResult = lGeoProcessor.Execute("CopyFeatures_management", args, Nothing)

         If pGPResult.MaxSeverity < 2 Then
            exMessage = ""
         Else
            exMessage = ReturnGPMessages(pGPResult)
         End If
         lFeatureClass = lgpUtilities.OpenFeatureClassFromString(toLayerName)
         lGeoProcessor.AddOutputsToMap = lcurValue
         Return lFeatureClass
      Catch ex As Exception
         exMessage = ex.ToString
         If lGeoProcessor IsNot Nothing Then lGeoProcessor.AddOutputsToMap = lcurValue
      End Try
   End Function
   ''' <summary>
   ''' Maps an esriGeometryType to the keyword used by Create Feature Class. The result starts as
   ''' POLYGON, so an unlisted type such as esriGeometryLine also gives "POLYGON".
   ''' </summary>
   Public Shared Function ReturnGeometryTypeString(ByVal geometryType As esriGeometryType, ByRef exMessage As String) As String
      Try
         ReturnGeometryTypeString = "POLYGON"
         Select Case geometryType
            Case esriGeometryType.esriGeometryPoint
               ReturnGeometryTypeString = "POINT"
            Case esriGeometryType.esriGeometryMultipoint
               ReturnGeometryTypeString = "MULTIPOINT"
            Case esriGeometryType.esriGeometryPolyline
               ReturnGeometryTypeString = "POLYLINE"
            Case esriGeometryType.esriGeometryPolygon
               ReturnGeometryTypeString = "POLYGON"
         End Select
      Catch ex As Exception
         exMessage = ex.Message & "," & ex.StackTrace
         ReturnGeometryTypeString = ""
      End Try
   End Function
   ''' <summary>
   ''' Turns each ring of the polygon into one path of a new Polyline by copying the ring's
   ''' segments. A polygon with an outer ring and one hole therefore gives a two-path polyline. The
   ''' input geometry is read but not reassigned. On an exception, exMessage is set and Nothing is
   ''' returned.
   ''' </summary>
   Public Shared Function PolygonToPolyline(ByRef polygon As IPolygon, ByRef exMessage As String) As IGeometryCollection
      Try
         Dim pOutPath As ISegmentCollection
         Dim pOutPolyline As IGeometryCollection

         pOutPolyline = New Polyline
         With DirectCast(polygon, IGeometryCollection)
            Dim lgeomIndex As Long
            For lgeomIndex = 0 To .GeometryCount - 1
               pOutPath = New Path
               'assign the individual path of the polygon to the individual path of the output polyline
               pOutPath.AddSegmentCollection(.Geometry(lgeomIndex))
               pOutPolyline.AddGeometry(pOutPath)
            Next

         End With
         Return pOutPolyline
      Catch ex As Exception
         exMessage = ex.ToString
         Return Nothing
      End Try
   End Function
   ''' <summary>
   ''' Replaces each feature's shape with a 3D version taken from the surface, with the raster layer
   ''' as fallback, and stores it. A missing surface sets exMessage and leaves through Exit Try with
   ''' the default False. Features already stored before a later failure stay stored.
   ''' </summary>
   Public Shared Function CalculateZValuesFromSurface(ByVal featureClass As IFeatureClass, ByVal rasterLayer As IRasterLayer, ByVal surface As ISurface, ByVal zFactor As Double, ByRef exMessage As String) As Boolean
      Dim lGPUtilities2 As IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities()
      Try
         If surface Is Nothing Then
            exMessage = "No surface provided"
            Exit Try
         End If
         Dim lFeatureCursor As IFeatureCursor
         lGPUtilities2.SetupEditSession(featureClass)
         ' A non-recycling cursor is used, so each fetched feature is its own object and can be
         ' given a new shape and stored.
         lFeatureCursor = featureClass.Search(Nothing, False)
         Dim lFeature As IFeature
         Dim lCounter As Long
         lFeature = lFeatureCursor.NextFeature
         While Not (lFeature Is Nothing)
            ' ShapeCopy gives Convert2DTo3D a copy, so the feature's current shape is not changed
            ' in place. If the conversion returns Nothing, the DirectCast on the next line throws
            ' and the Catch returns False.
            Dim lNewGeometry As IGeometry = Convert2DTo3D(lFeature.ShapeCopy, surface, rasterLayer, zFactor)
            DirectCast(lNewGeometry, IZAware).ZAware = True
            lFeature.Shape = lNewGeometry
            lFeature.Store()
            lCounter = lCounter + 1
            ' Every 2500 stored features the edit session is closed and a new one is opened on the
            ' same class. The counter then restarts at 0.
            If lCounter = 2500 Then
               lGPUtilities2.CleanupEditSession(False)
               lGPUtilities2.SetupEditSession(featureClass)
               lCounter = 0
            End If
            lFeature = lFeatureCursor.NextFeature

         End While
         lGPUtilities2.CleanupEditSession(False)
         CalculateZValuesFromSurface = True

      Catch ex As Exception
         exMessage = ex.Message & "," & ex.StackTrace
         CalculateZValuesFromSurface = False
      End Try
   End Function
   ''' <summary>
   ''' Builds a Z-aware polyline for every part of the input by walking its vertices. Between
   ''' consecutive vertices it inserts samples spaced about one raster cell apart, and each point
   ''' gets a Z from the surface or the raster. The output is always a Polyline, whatever the input
   ''' type, and any exception yields Nothing.
   ''' </summary>
   Private Shared Function Convert2DTo3D(ByVal p2Dpolyline As IGeometry, ByVal pSurf As ISurface, ByVal pRasterLayer As IRasterLayer, Optional ByVal ZFactor As Double = 1) As IGeometry

      Try
         Dim partPoints As IPointCollection
         Dim partIndex As Long
         Dim pointIndex As Long
         Dim pPoint As IPoint
         Dim pPointsEnum As IEnumVertex
         Dim outNewList As IPointCollection
         Dim pIn3DGeomColl As IGeometryCollection
         Dim numParts As Integer
         Dim partCounter As Integer
         Dim ZValue As Double
         Dim pIdentify As IIdentify
         Dim pArray As ESRI.ArcGIS.esriSystem.IArray
         Dim pRasterIdentify As IRasterIdentifyObj
         Dim pOutPolyline As IGeometry
         Dim pOut3DGeomColl As IGeometryCollection
         pIn3DGeomColl = p2Dpolyline
         numParts = pIn3DGeomColl.GeometryCount
         partCounter = 0
         pOutPolyline = New Polyline
         pOut3DGeomColl = pOutPolyline
         pIdentify = pRasterLayer
         Dim pRasterProp As IRasterProps = pRasterLayer.Raster
         Dim pRasterBands As IRasterBandCollection = pRasterProp
         Dim pRasterBand As IRasterBand = pRasterBands.Item(0)
         ' The sampling step is the mean of the raster's X and Y cell sizes. Cells of 10 by 20
         ' give a step of 15.
         Dim lCellSize As Double = (pRasterProp.MeanCellSize().X + pRasterProp.MeanCellSize().Y) / 2

         Do Until partCounter = numParts

            Dim lVertexCounter As Integer = 0
            ' Each part gets its own vertex counter and point list, so no samples are inserted
            ' across the gap between parts.
            partPoints = New Polyline
            DirectCast(partPoints, IZAware).ZAware = True
            pPoint = New Point
            pPointsEnum = DirectCast(DirectCast(pIn3DGeomColl.Geometry(partCounter), IPointCollection).EnumVertices, IEnumVertex)
            pPointsEnum.QueryNext(pPoint, partIndex, pointIndex)
            While Not pPoint.IsEmpty
               Dim lStartPointZ As Double
               Dim pStartPoint As IPoint
               ' outNewList holds the two-point segment from the previous vertex to the current
               ' one. It only exists from the second vertex on, which is why the first vertex is
               ' never preceded by samples.
               If lVertexCounter > 0 Then
                  Dim lcurve As ICurve = outNewList
                  Dim lLength As Double = lcurve.Length
                  ' Samples go at half a cell along the segment and then one cell apart. With cell
                  ' 10 and length 35: the first sample is at 5, lNumberPoint is Int(3.5) = 3, and
                  ' the loop adds 15 and 25 before the vertex at 35. A segment of 4 gets no
                  ' samples. A segment of 12 gets only the sample at 5.
                  If lLength > lCellSize / 2 Then
                     pStartPoint = New Point
                     lcurve.QueryPoint(esriSegmentExtension.esriNoExtension, lCellSize / 2, False, pStartPoint)
                     lStartPointZ = GetElevationFromSurface(pStartPoint, pSurf)
                     ' -99 is the failure value from GetElevationFromSurface. The fallback
                     ' identifies the raster layer at the point and parses the first result's
                     ' MapTip as a number. Only this fallback value is multiplied by ZFactor. A
                     ' "NoData" tip leaves the Z at -99.
                     If lStartPointZ = -99 Then
                        pArray = pIdentify.Identify(pStartPoint)
                        If Not pArray Is Nothing Then
                           pRasterIdentify = pArray.Element(0)
                           If pRasterIdentify.MapTip <> "NoData" Then
                              lStartPointZ = CType(pRasterIdentify.MapTip, Double) * ZFactor
                           End If
                        End If
                     End If
                     pStartPoint.Z = lStartPointZ
                     partPoints.AddPoint(pStartPoint)
                     Dim lCounterPoint As Integer
                     Dim lNumberPoint As Integer
                     lNumberPoint = CInt(Int(lLength / lCellSize))
                     lCounterPoint = 1
                     If lNumberPoint > 1 Then
                        Do Until lCounterPoint = lNumberPoint
                           pStartPoint = New Point
                           lcurve.QueryPoint(esriSegmentExtension.esriNoExtension, lCellSize / 2 + lCounterPoint * lCellSize, False, pStartPoint)
                           lStartPointZ = GetElevationFromSurface(pStartPoint, pSurf)
                           If lStartPointZ = -99 Then
                              pArray = pIdentify.Identify(pStartPoint)
                              If Not pArray Is Nothing Then
                                 pRasterIdentify = pArray.Element(0)
                                 If pRasterIdentify.MapTip <> "NoData" Then
                                    lStartPointZ = CType(pRasterIdentify.MapTip, Double) * ZFactor
                                 End If
                              End If
                           End If
                           pStartPoint.Z = lStartPointZ
                           partPoints.AddPoint(pStartPoint)
                           lCounterPoint = lCounterPoint + 1
                        Loop

                     End If
                  End If
               End If
               ' The vertex itself is added after any samples on the segment that ends at it, so
               ' points stay in order along the line.
               ZValue = GetElevationFromSurface(pPoint, pSurf)
               If ZValue = -99 Then
                  pArray = pIdentify.Identify(pPoint)
                  If Not pArray Is Nothing Then
                     pRasterIdentify = pArray.Element(0)
                     If pRasterIdentify.MapTip <> "NoData" Then
                        ZValue = CType(pRasterIdentify.MapTip, Double) * ZFactor
                     End If
                  End If
               End If
               pPoint.Z = ZValue
               partPoints.AddPoint(pPoint)
               ' outNewList restarts at the current vertex. After QueryNext, the next vertex is
               ' added as its end, so on the next pass it spans the segment just walked. The loop
               ' stops when QueryNext leaves pPoint empty.
               outNewList = New Polyline
               DirectCast(outNewList, IZAware).ZAware = True
               outNewList.AddPoint(pPoint)
               lVertexCounter = lVertexCounter + 1
               pPointsEnum.QueryNext(pPoint, partIndex, pointIndex)
               outNewList.AddPoint(pPoint)
            End While

            pOut3DGeomColl.AddGeometryCollection(partPoints)
            partCounter = partCounter + 1
         Loop
         Convert2DTo3D = pOutPolyline
      Catch ex As Exception
         Convert2DTo3D = Nothing
      End Try
      Convert2DTo3D = Convert2DTo3D

   End Function
   ''' <summary>
   ''' Transfers Z values from fromPolyline's vertices to matching positions on toPolyline. The
   ''' first vertex keeps its own XY and Z. Every later vertex is projected onto fromPolyline to get
   ''' its distance as a ratio, and the end of toPolyline's subcurve at that same ratio takes the
   ''' vertex's Z. A vertex halfway along the source thus lands halfway along the target. The result
   ''' is a single-part polyline; an exception sets exMessage and returns Nothing.
   ''' </summary>
   Private Shared Function InterpolateZFromSource(ByVal fromPolyline As IGeometry, ByVal toPolyline As IGeometry, ByRef exMessage As String) As IGeometry
      Try
         Dim partPoints As IPointCollection
         Dim partIndex As Long
         Dim pointIndex As Long
         Dim pPoint As IPoint
         Dim pPointsEnum As IEnumVertex
         Dim pOutPoint As IPoint
         Dim pIn3DGeomColl As IGeometryCollection
         Dim partCounter As Integer
         Dim pOutPolyline As IGeometry
         Dim pOut3DGeomColl As IGeometryCollection
         Dim lcurve As ICurve
         Dim rCurve As ICurve
         Dim newCurve As ICurve = Nothing
         Dim distanceAlongCurve As Double
         Dim distanceFromCurve As Double
         Dim bRightSide As Boolean
         pIn3DGeomColl = fromPolyline
         partCounter = 0
         pOutPolyline = New Polyline
         pOut3DGeomColl = pOutPolyline
         lcurve = fromPolyline
         rCurve = toPolyline
         partPoints = New Polyline
         DirectCast(partPoints, IZAware).ZAware = True
         pPoint = New Point
         pPointsEnum = DirectCast(fromPolyline, IPointCollection).EnumVertices
         pPointsEnum.QueryNext(pPoint, partIndex, pointIndex)
         While Not pPoint.IsEmpty
            pOutPoint = New Point
            ' partCounter counts vertices here, not parts, so only the very first vertex takes the
            ' copy branch.
            If partCounter = 0 Then
               pOutPoint.PutCoords(pPoint.X, pPoint.Y)
               pOutPoint.Z = pPoint.Z
               partPoints.AddPoint(pOutPoint)
            Else
               lcurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, True, pOutPoint, distanceAlongCurve, distanceFromCurve, bRightSide)
               rCurve.GetSubcurve(0, distanceAlongCurve, True, newCurve)
               ' If the subcurve is empty, the point falls back to the end point of fromPolyline.
               If Not newCurve.IsEmpty Then
                  pOutPoint = newCurve.ToPoint
                  pOutPoint.Z = pPoint.Z
                  partPoints.AddPoint(pOutPoint)
               Else
                  pOutPoint = lcurve.ToPoint
                  pOutPoint.Z = pPoint.Z
                  partPoints.AddPoint(pOutPoint)
               End If
            End If

            partCounter += 1
            pPointsEnum.QueryNext(pPoint, partIndex, pointIndex)
            If Not newCurve Is Nothing Then
               ' The subcurve COM object is released on each pass and newCurve is reset to Nothing
               ' before the next GetSubcurve call.
               System.Runtime.InteropServices.Marshal.ReleaseComObject(newCurve)
               newCurve = Nothing
            End If
         End While
         pOut3DGeomColl.AddGeometryCollection(partPoints)
         Return pOutPolyline
      Catch ex As Exception
         exMessage = ex.ToString
         Return Nothing

      End Try
   End Function
   ''' <summary>
   ''' Turns any error raised by ISurface.GetElevation into -99, the value the callers in this file
   ''' test for before trying the raster layer.
   ''' </summary>
   Private Shared Function GetElevationFromSurface(ByVal pPoint As Point, ByVal pSurf As ISurface) As Double
      On Error GoTo L0

      GetElevationFromSurface = pSurf.GetElevation(pPoint)
      Exit Function
L0:
      GetElevationFromSurface = -99
   End Function
   ''' <summary>
   ''' Sets the given flow direction on every network edge element of every feature, but only when
   ''' the class belongs to a geometric network. Otherwise it returns True without changing
   ''' anything. The cursor is released in Finally whether the loop finishes or throws.
   ''' </summary>
   Public Shared Function AssignFlowDirection(ByVal featureClass As IFeatureClass, ByVal flowdirection As esriFlowDirection, ByRef exMessage As String) As Boolean
      Dim lFeatureCursor As IFeatureCursor
      Try

         If TypeOf (featureClass) Is INetworkClass Then
            Dim lGeometricNetwork As IGeometricNetwork
            lGeometricNetwork = DirectCast(featureClass, INetworkClass).GeometricNetwork
            If Not lGeometricNetwork Is Nothing Then
               lFeatureCursor = featureClass.Search(Nothing, False)
               Dim lFeature As IFeature
               lFeature = lFeatureCursor.NextFeature
               Dim lUtilityNetwork As IUtilityNetwork
               Dim edgeFlag As Long
               Dim lEnumNetEID As IEnumNetEID
               Dim lIndex As Long
               Do Until lFeature Is Nothing
                  lUtilityNetwork = lGeometricNetwork.Network
                  ' GetEIDs returns the edge element IDs of the feature, found by its class ID and
                  ' OID. Each one is read in turn with Next, up to Count, and given the requested
                  ' direction.
                  lEnumNetEID = DirectCast(lUtilityNetwork, INetElements).GetEIDs(featureClass.ObjectClassID, lFeature.OID, esriElementType.esriETEdge)
                  For lIndex = 1 To lEnumNetEID.Count
                     edgeFlag = lEnumNetEID.Next()
                     lUtilityNetwork.SetFlowDirection(edgeFlag, flowdirection)
                  Next
                  lFeature = lFeatureCursor.NextFeature
               Loop
            End If
         End If

         Return True
      Catch ex As Exception
         exMessage = ex.ToString
         Return False
      Finally
         If Not lFeatureCursor Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(lFeatureCursor)
            lFeatureCursor = Nothing
         End If
      End Try
   End Function
End Class
