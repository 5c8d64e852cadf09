' Computes a watershed polygon's centroid for a parameter field. It stores the X coordinate as the
' field value and, when a layer tagged "Centroid" is configured, also writes a point feature
' carrying both coordinates. Evaluate and GetGlobalParameter differ only in which feature they
' take from the supporting collection and how errors are labelled; both hand off to
' ComputeCentroid. ComputeCentroid reads the map, program manager, projections and pending message
' from that same collection. It writes the message back under "MSG", so callers find most errors
' there rather than in the return value.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Carto
''' <summary>
''' The ComClass attribute exposes this class to COM under the three GUIDs below and the ProgId, so
''' these IDs must stay fixed once registered.
''' </summary>
<ComClass(CentroidXOp.ClassId, CentroidXOp.InterfaceId, CentroidXOp.EventsId), _
ProgId("ESRI.PRIREFEN.WSHPTools.CentroidXOp")> _
Public Class CentroidXOp
    Implements IWSHParamOp
#Region "COM GUIDs"
    Public Const ClassId As String = "ccbc7998-5a82-4bb1-933b-edf76d9bae7c"
    Public Const InterfaceId As String = "adbd7e2f-ebe7-47d7-a40c-8d399f5066c3"
    Public Const EventsId As String = "f4cf752f-804d-4672-9b93-321663900206"
#End Region

    'Private declarations
    Private pApProgmgr As ApProgworkMgr

    ''' <summary>
    ''' Works on the "LOCALFEATURE" watershed with the flag False, so errors are reported as
    ''' "local". Exceptions here are logged and 1 is returned.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApFramework.ApField, ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim pWshFeature As IFeature
        Dim bglobal As Boolean = False
        Try
            ' If dSupportingData is Nothing, this line throws and the Catch returns 1; errors
            ' inside ComputeCentroid are handled there and reported through "MSG" instead.
            pWshFeature = dSupportingData.GetValue("LOCALFEATURE")
            Return ComputeCentroid(pApField, pWshFeature, dSupportingData, bglobal)
        Catch ex As Exception
            ApConfigBasic.write2Log("CentroidXOp.execute,-37 " & ex.Message, False)
        End Try
        Return 1
    End Function


    Public Function GetGlobalParameter(ByRef pApField As ApFramework.ApField, Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
        Dim shRes As Short = 0
        Dim pWshFeature As IFeature
        ' Despite its name, this True is passed as bglobal, so errors from this path are labelled
        ' "global".
        Dim blocal As Boolean = True
        Try
            pWshFeature = dSupportingData.GetValue("MFEATURE")
            shRes = ComputeCentroid(pApField, pWshFeature, dSupportingData, blocal)
            Return shRes
        Catch ex As Exception
            shRes = 1
            ApConfigBasic.write2Log("CentroidXOp.GetGlobalParameter,-55 " & ex.Message, False)
        End Try
        Return shRes
    End Function

    ''' <summary>
    ''' dSupportingData is typed Object, so its GetValue, GetValueString and SetValue calls bind at
    ''' run time. Returns 1 only when the output shape cannot be set; any other error leaves 0 and
    ''' appears only in the "MSG" text.
    ''' </summary>
    Private Function ComputeCentroid(ByRef pApField As ApFramework.ApField, ByRef pWshFeature As IFeature, ByRef dSupportingData As Object, Optional ByRef bglobal As Boolean = False) As Short
        Dim shRes As Short = 0
        Dim pRes As Boolean
        Dim sMsg As String = ""
        Dim sShapeMsg As String = Nothing
        Dim pCenterpoint As IPoint
        Dim dX As Double
        Dim dY As Double
        Dim pSpatialReferenceFact As ISpatialReferenceFactory
        Dim pMap As IMap
        Dim pLPoly As IPolygon
        Dim sPRJ As String = ""
        Dim pGLSLayer As ESRI.PRIREFEN.ApFramework.ApLayer
        Dim pFLayer As IFeatureLayer
        Dim pDataset As IGeoDataset
        Dim pTargetSpatialReference As ISpatialReference = Nothing
        Dim pApLayers As ApLayers
        Dim pApLayer As ApLayer
        Dim pApFC As IFeatureClass
        Dim pMFeature As IFeature
        Dim pMShape As IPoint = Nothing
        Dim shHydroIDIndex As Short = 0
        Dim sGlobal As String
        Dim pFCursor As IFeatureCursor = Nothing


        Try
            pSpatialReferenceFact = New SpatialReferenceEnvironment
            shRes = 0
            sPRJ = ""
            pMap = dSupportingData.GetValue("MAP")
            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            sMsg = dSupportingData.GetValueString("MSG")
            Dim pLSpatialReference As ISpatialReference2 = dSupportingData.Getvalue("LOCALPROJECTION")
            Dim sGeoTransformation As String = dSupportingData.GetValueString("GeoTransformationArea")

            Dim pDCol As dCollection = pApField.GetAdditionalParams
            If pDCol IsNot Nothing Then
                ' The target projection for the reported coordinates comes from the field's own
                ' PROJECTIONFILENAME parameter; an empty name leaves it Nothing and the
                ' coordinates stay in the local or layer system.
                sPRJ = pDCol.GetValueString("PROJECTIONFILENAME", "")
            End If
            If sPRJ <> "" Then
                If ApConfigWork.DoesFileExist(sPRJ) Then
                    pTargetSpatialReference = pSpatialReferenceFact.CreateESRISpatialReferenceFromPRJFile(sPRJ)
                Else 'try adding the apppath
                    ' A name that does not exist as given is retried under APPPATH, e.g. "wsh.prj"
                    ' becomes APPPATH & "\wsh.prj"; if neither file exists the target silently
                    ' stays Nothing.
                    Dim sAppPath As String = dSupportingData.GetValueString("APPPATH")
                    If ApConfigWork.DoesFileExist(sAppPath & "\" & sPRJ) Then
                        pTargetSpatialReference = pSpatialReferenceFact.CreateESRISpatialReferenceFromPRJFile(sAppPath & "\" & sPRJ)
                    End If
                End If
            End If

            ' With no watershed feature nothing is computed, the message is written back unchanged
            ' and 0 is returned.
            If pWshFeature IsNot Nothing Then
                ' ShapeCopy returns a copy, so the projection and simplification below leave the
                ' feature's stored geometry untouched.
                pLPoly = pWshFeature.ShapeCopy
                'project the polygon to local coordinates
                If pLPoly.SpatialReference IsNot Nothing Then
                    If pLSpatialReference IsNot Nothing Then
                        ' Reprojection happens only when both the polygon and the LOCALPROJECTION
                        ' reference are known; otherwise the polygon keeps its own coordinates.
                        pLPoly = GeometryHelper.projectGeo(pLPoly, pLSpatialReference, sGeoTransformation)
                    End If
                End If
                With CType(pLPoly, ITopologicalOperator2)
                    ' Clearing IsKnownSimple makes Simplify actually run, so the rings are valid
                    ' before the centroid and disjoint test.
                    .IsKnownSimple = False
                    .Simplify()
                End With
                pCenterpoint = CType(pLPoly, IArea).Centroid
                ' An area centroid can fall outside a concave or multipart polygon; it is then
                ' replaced by the nearest point on the polygon's boundary, so the reported point
                ' always touches the watershed.
                If CType(pLPoly, IRelationalOperator).Disjoint(pCenterpoint) Then
                    'get the closest point in the polygon
                    Dim ppoint As IPoint = New PointClass
                    pLPoly.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pCenterpoint, False, ppoint, 0, Nothing, 0)
                    pCenterpoint = ppoint
                End If
                ' pMShape and pCenterpoint refer to the same point object until the optional
                ' projection below replaces pMShape.
                pMShape = pCenterpoint
                'make sure the local feature has a coordinate system
                If pCenterpoint.SpatialReference Is Nothing Then
                    'get the watershed layer
                    pGLSLayer = dSupportingData.GetValue("WATERSHEDLAYER")
                    If pGLSLayer IsNot Nothing Then
                        pFLayer = pGLSLayer.pLayer
                    Else
                        pFLayer = dSupportingData.GetValue("WATERSHEDFLAYER")
                    End If
                    If pFLayer IsNot Nothing Then
                        pDataset = pFLayer.FeatureClass
                        pCenterpoint.SpatialReference = pDataset.SpatialReference
                        pMShape = pCenterpoint
                        pMShape.SpatialReference = pDataset.SpatialReference
                    ElseIf pMap IsNot Nothing Then
                        pCenterpoint.SpatialReference = pMap.SpatialReference
                        pMShape = pCenterpoint
                        pMShape.SpatialReference = pMap.SpatialReference
                    End If
                End If
                ' When projected, pMShape becomes a new point in the target system, while
                ' pCenterpoint stays in the local system.
                If pTargetSpatialReference IsNot Nothing Then
                    pMShape = pCenterpoint
                    If pCenterpoint.SpatialReference IsNot Nothing Then
                        If pTargetSpatialReference IsNot Nothing Then ' do we need to upgrade the geotransformation?
                            pMShape = ApHydro.GeometryHelper.projectGeo(pCenterpoint, pTargetSpatialReference, sGeoTransformation)
                        End If
                    End If
                End If
                dY = pMShape.Y
                dX = pMShape.X
                ' Only X becomes the field value; Y goes only to the output layer. CStr formats
                ' the number using the current culture.
                pApField.Value = CStr(dX)
                'write the out point
                pApLayers = pApField.ApLayers
                ' Without an ApLayers collection or a "Centroid" layer, the jump ends the work
                ' with the field value already set and 0 returned.
                If pApLayers Is Nothing Then GoTo skipdlayer
                pApLayer = pApLayers.GetApLayerByTagName("Centroid")
                'get the output feature class
                If pApLayer Is Nothing OrElse pApLayer.pLayer Is Nothing Then GoTo skipdlayer
                pApFC = CType(pApLayer.pLayer, IFeatureLayer).FeatureClass

                ' Refreshing the field indexes against this feature class makes the .index checks
                ' below refer to its columns.
                pApLayer.Fields.UpdateFieldsIndex(pApFC)
                Dim pHydroId As ApField = pApLayer.Fields.GetApFieldByTagName("DRAINID")
                Dim pCentroidX As ApField = pApLayer.Fields.GetApFieldByTagName("CENTROIDX")
                Dim pCentroidY As ApField = pApLayer.Fields.GetApFieldByTagName("CENTROIDY")


                ' Yields -1 when the DRAINID field's name is not found in the output class; the ID
                ' is then not copied.
                Dim pFIdx As Short = pApFC.FindField(pHydroId.Name)
                Dim hydroid As Object
                shHydroIDIndex = pWshFeature.Class.FindField("HYDROID")
                hydroid = pWshFeature.Value(shHydroIDIndex)
                Dim pQFilter As IQueryFilter = New QueryFilter
                ' The HYDROID value is concatenated unquoted, so the filter fits a numeric column,
                ' e.g. a value of 42 gives "<name> = 42".
                pQFilter.WhereClause = pHydroId.Name & " = " & hydroid & ""

                'clean up existing features
                pFCursor = pApFC.Search(pQFilter, False)


                Dim pFeature As IFeature = pFCursor.NextFeature

                If pFeature IsNot Nothing Then
                    Do Until pFeature Is Nothing
                        pFeature.Delete()
                        pFeature = pFCursor.NextFeature
                    Loop
                End If
                If pFCursor IsNot Nothing Then

                    ' The cursor is released once deletion is done and set to Nothing so the
                    ' Finally block does not release it a second time.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                    pFCursor = Nothing
                End If
                'add the new features
                pMFeature = pApFC.CreateFeature
                If pCentroidX IsNot Nothing Then
                    If pCentroidX.index > -1 Then
                        ' The attribute columns receive pMShape's coordinates, i.e. those in the
                        ' target projection when one was loaded.
                        pMFeature.Value(pCentroidX.index) = dX
                    End If
                End If
                If pCentroidY IsNot Nothing Then
                    If pCentroidY.index > -1 Then
                        pMFeature.Value(pCentroidY.index) = dY
                    End If
                End If
                If pFIdx > -1 Then pMFeature.Value(pFIdx) = hydroid
                Try
                    ' Failures to assign a HydroID are ignored; the feature still gets its shape
                    ' and is stored.
                    Dim lHydroID As Integer = ApConfigWSHP.SetHydroID(pMFeature, pApFC, pApProgmgr.pApp, "HYDROID", True)
                Catch ex As Exception

                End Try

                'set shape
                If pCenterpoint IsNot Nothing Then
                    ' The stored geometry is pCenterpoint, in the local or layer system, not the
                    ' target projection used for the attributes.
                    pRes = ApConfigWSHP.SetShape(pMFeature, pCenterpoint, sShapeMsg)
                    If pRes = False Then
                        shRes = 1
                        ' The unstored feature is removed and the exception reaches the Catch with
                        ' shRes already 1, so the message uses sShapeMsg.
                        pMFeature.Delete()
                        Throw New Exception(sShapeMsg)
                    End If
                End If
                pMFeature.Store()
            End If
skipdlayer:
        Catch ex As Exception
            If bglobal Then
                sGlobal = "global"
            Else
                sGlobal = "local"
            End If
            ' shRes separates a shape failure (1, text from SetShape) from any other exception (0,
            ' text from ex.Message).
            If shRes = 0 Then
                If sMsg = "" Then
                    ' The first error names the watershed scope; later errors are appended on new
                    ' lines without it.
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the " & sGlobal & " watershed: " & ex.Message & "."
                Else
                    sMsg &= vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & "."
                End If
            Else
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the " & sGlobal & " watershed: " & sShapeMsg & "."
                Else
                    sMsg &= vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & sShapeMsg & "."
                End If
            End If
        Finally
            If pFCursor IsNot Nothing Then

                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try
        ' Writing the message back lets the caller and later parameters see the accumulated
        ' errors, even when shRes is 0.
        dSupportingData.SetValue(sMsg, "MSG")
        Return shRes
    End Function


End Class
