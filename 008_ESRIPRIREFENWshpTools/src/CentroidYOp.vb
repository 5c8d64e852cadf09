' Computes a watershed's centroid for a parameter field, keeps its Y coordinate as the field's
' value, and writes a matching point into the layer tagged "Centroid". Evaluate and
' GetGlobalParameter only choose the local or global watershed feature from the supporting data
' and pass it to ComputeCentroid, which does all the work. The polygon is projected to the local
' projection and simplified. When its centroid falls outside, the centroid is moved onto the
' boundary. The point is then projected to an output projection file when one is found. Error text
' builds up in the supporting data's MSG entry, which is written back at the end of every
' ComputeCentroid call.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

''' <summary>
''' COM-visible class implementing IWSHParamOp; the ProgId is the name under which COM clients can
''' create it.
''' </summary>
<ComClass(CentroidYOp.ClassId, CentroidYOp.InterfaceId, CentroidYOp.EventsId), _
    ProgId("ESRI.PRIREFEN.WSHPTools.CentroidYOp")> _
Public Class CentroidYOp
    Implements IWSHParamOp
    ''' <summary>
    ''' Program manager read from the PROGMGR entry at the start of each ComputeCentroid run; its
    ''' application reference is passed on when the new centroid feature gets its HydroID.
    ''' </summary>
    Private pApProgmgr As ApProgworkMgr

#Region "COM GUIDs"
    ''' <summary>
    ''' Fixed COM identities for the class, its interface and its events; changing any of them
    ''' breaks earlier registrations of this class.
    ''' </summary>
    Public Const ClassId As String = "a772f92b-040e-4242-b328-b67afc780c91"
    Public Const InterfaceId As String = "da52a84a-8fe7-47a1-a816-f08f354aa80a"
    Public Const EventsId As String = "b9518f2a-2291-4c49-82fa-582fb682744d"
#End Region

    ''' <summary>
    ''' COM creation needs this public parameterless constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Local-watershed entry point: the polygon comes from the LOCALFEATURE entry, and the raster,
    ''' zonal raster and polygon arguments are not read. Returns ComputeCentroid's status, or 1 when
    ''' reading the entry throws, for example when dSupportingData is Nothing.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim pWshFeature As IFeature
        Dim bGlobal As Boolean = False
        Try
            pWshFeature = CType(dSupportingData.GetValue("LOCALFEATURE"), IFeature)
            Return ComputeCentroid(pApField, pWshFeature, dSupportingData, bGlobal, messages)
        Catch ex As Exception
            ApConfigBasic.write2Log("CentroidXOp.execute,-37 " & ex.Message, False)
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Global entry point: works like Evaluate but reads MFEATURE and marks the run as global, so
    ''' error text names the global watershed. No message sink is passed, so no geoprocessing
    ''' warning is added.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter      '1 error, 0 no error
        Dim pWtsFeature As IFeature
        Dim bGlobal As Boolean = True
        Try
            pWtsFeature = CType(dSupportingData.GetValue("MFEATURE"), IFeature)
            Return ComputeCentroid(pApField, pWtsFeature, dSupportingData, bGlobal)
        Catch ex As Exception
            GetGlobalParameter = 1
            ApConfigBasic.write2Log("CentroidXOp.GetGlobalParameter,-55 " & ex.Message, False)
        End Try
    End Function

    ''' <summary>
    ''' dSupportingData is typed Object, so its GetValue, GetValueString and SetValue calls are
    ''' late-bound and resolved at run time. Only a SetShape failure sets status 1. Any other
    ''' exception is caught here and appended to MSG, and the method still returns 0. With no
    ''' watershed feature, nothing is computed, 0 is returned and the field value stays as it was.
    ''' </summary>
    Private Function ComputeCentroid(ByRef pApField As ApField, ByRef pWshFeature As IFeature,
                                     ByRef dSupportingData As Object,
                                     Optional ByRef bGlobal As Boolean = False,
                                     Optional ByRef messages As IGPMessages = Nothing) As Short
        Dim pPoint As IPoint, pRPoint As IPoint
        Dim dYcentroid As Double, dXcentroid As Double
        Dim pESRISpatialRef As ISpatialReference
        Dim nErrorStatus As Short '1 error, 0 no error
        Dim sErrMsg As String
        Dim sMsg As String
        Dim pFCursor As IFeatureCursor
        Try
            Dim pSpatialRefFact As ISpatialReferenceFactory = New SpatialReferenceEnvironmentClass
            nErrorStatus = 0
            Dim sProjectionFileName As String = ""
            Dim pMap As IMap = CType(dSupportingData.GetValue("MAP"), IMap)
            pApProgmgr = CType(dSupportingData.GetValue("PROGMGR"), ApProgworkMgr)
            sMsg = dSupportingData.GetValueString("MSG")
            Dim pSpatialRef2 As ISpatialReference2 = CType(dSupportingData.Getvalue("LOCALPROJECTION"), ISpatialReference2)
            Dim sTransformationArea As String = dSupportingData.GetValueString("GeoTransformationArea")
            Dim pParams As dCollection
            'first we need to determine the projection of the centroid that we will write to the centroid feature class (local or global)
            pParams = pApField.GetAdditionalParams("", ";", "=", False)
            If Not (pParams Is Nothing) Then
                sProjectionFileName = CType(pParams.GetValueString("PROJECTIONFILENAME", ""), String)
            End If
            If sProjectionFileName <> "" Then 'first check if a global projection file exists
                ' The name is tried as given first, then under APPPATH; for example "geo.prj" with
                ' APPPATH "C:\app" becomes "C:\app\geo.prj". If neither exists, pESRISpatialRef
                ' stays Nothing and the final projection step is skipped.
                If ApConfigWork.DoesFileExist(sProjectionFileName) Then
                    pESRISpatialRef = pSpatialRefFact.CreateESRISpatialReferenceFromPRJFile(sProjectionFileName)
                Else 'if the global prj file does not exist, check the APPPATH folder
                    Dim sAppPath As String = dSupportingData.GetValueString("APPPATH")
                    If ApConfigWork.DoesFileExist(sAppPath & "\" & sProjectionFileName) Then
                        pESRISpatialRef = pSpatialRefFact.CreateESRISpatialReferenceFromPRJFile(sAppPath & "\" & sProjectionFileName)
                    End If
                End If
            End If
            If Not (pWshFeature Is Nothing) Then
                Dim pSharedPolygon As IPolygon
                ' ShapeCopy returns a separate geometry, so the projecting and simplifying below
                ' leave the stored feature's shape untouched.
                pSharedPolygon = CType(pWshFeature.ShapeCopy, IPolygon)

                Dim pWatershedGeometry As IPolygon = pSharedPolygon
                ' The polygon is projected to the local reference only when both its own spatial
                ' reference and LOCALPROJECTION are present. Otherwise its own coordinates are
                ' used.
                If Not (pSharedPolygon.SpatialReference Is Nothing OrElse pSpatialRef2 Is Nothing) Then
                    pWatershedGeometry = CType(GeometryHelper.projectGeo(pSharedPolygon, pSpatialRef2, sTransformationArea, ""), IPolygon)
                End If
                Dim pTopoOp As ITopologicalOperator2 = CType(pWatershedGeometry, ITopologicalOperator2)
                ' Clearing IsKnownSimple makes Simplify actually process the geometry, so the area
                ' centroid and the relational test below work on a valid polygon.
                pTopoOp.IsKnownSimple = False
                pTopoOp.Simplify()
                pPoint = CType(pWatershedGeometry, IArea).Centroid
                ' The area centroid of a concave or multipart polygon, such as a crescent, can lie
                ' outside it. In that case the nearest point on the polygon's boundary replaces
                ' it, and that point is not disjoint, so the stored point always touches the
                ' watershed.
                If CType(pWatershedGeometry, IRelationalOperator).Disjoint(pPoint) Then
                    pRPoint = New PointClass()
                    Dim dist As Double, distAlongCurve As Double
                    Dim bRightSide As Boolean
                    CType(pWatershedGeometry, ICurve).QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pRPoint, dist, distAlongCurve, bRightSide)
                    pPoint = pRPoint
                End If
                pRPoint = pPoint
                'setting the spatial reference. 
                If pPoint.SpatialReference Is Nothing Then
                    Dim pWtsFLayer As IFeatureLayer
                    Dim pApWtsLayer As ApLayer
                    Dim pGeoDataset As IGeoDataset
                    pApWtsLayer = CType(dSupportingData.GetValue("WATERSHEDLAYER"), ApLayer)
                    If Not pApWtsLayer Is Nothing Then
                        pWtsFLayer = CType(pApWtsLayer.pLayer, IFeatureLayer)
                    Else
                        pWtsFLayer = CType(dSupportingData.GetValue("WATERSHEDFLAYER"), IFeatureLayer)
                    End If
                    If Not (pWtsFLayer Is Nothing) Then
                        pGeoDataset = CType(pWtsFLayer.FeatureClass, IGeoDataset)
                        pPoint.SpatialReference = pGeoDataset.SpatialReference
                        pRPoint = pPoint
                        pRPoint.SpatialReference = pGeoDataset.SpatialReference
                    ElseIf Not (pMap Is Nothing) Then 'strange, we could not access the watershed layer
                        pPoint.SpatialReference = pMap.SpatialReference
                        pRPoint = pPoint
                        pRPoint.SpatialReference = pMap.SpatialReference
                    End If
                End If
                ' From here on, pRPoint holds output coordinates while pPoint stays in the
                ' watershed's coordinates. The X and Y attributes take pRPoint, and the feature's
                ' shape takes pPoint.
                pRPoint = pPoint
                If Not (pPoint.SpatialReference Is Nothing OrElse pESRISpatialRef Is Nothing) Then
                    pRPoint = CType(GeometryHelper.projectGeo(pPoint, pESRISpatialRef, sTransformationArea, ""), IPoint)

                End If
                dYcentroid = pRPoint.Y
                dXcentroid = pRPoint.X
                ' This op's result is the Y coordinate as text, formatted by CStr using the
                ' current culture.
                pApField.Value = CStr(dYcentroid)
                Dim cApLayers As ApLayers
                Dim pApLayer As ApLayer
                Dim pIFclass As IFeatureClass
                Dim pApDAtaIDField As ApField
                Dim pApXfield As ApField, pApYField As ApField
                Dim iDataIDIndex As Short, iWshHydroIDIndex As Short
                Dim cWshHydroIDValue As Object
                Dim pQueryFilter As IQueryFilter
                Dim pTempFeature As IFeature, pFeature As IFeature
                cApLayers = pApField.ApLayers
                ' Writing to the Centroid layer is skipped without error when the field has no
                ' layers, has no layer with that tag, or that layer is not loaded. The value set
                ' above is still kept.
                If Not (cApLayers Is Nothing) Then
                    pApLayer = cApLayers.GetApLayerByTagName("Centroid")
                    If Not (pApLayer Is Nothing) Then
                        If Not (pApLayer.pLayer Is Nothing) Then
                            pIFclass = CType(pApLayer.pLayer, IFeatureLayer).FeatureClass
                            ' Field indexes are refreshed against this feature class, so the index
                            ' values used below match its current schema.
                            pApLayer.Fields.UpdateFieldsIndex(pIFclass)
                            pApDAtaIDField = pApLayer.Fields.GetApFieldByTagName("DRAINID")
                            pApXfield = pApLayer.Fields.GetApFieldByTagName("CENTROIDX")
                            pApYField = pApLayer.Fields.GetApFieldByTagName("CENTROIDY")
                            iDataIDIndex = CShort(pIFclass.FindField(pApDAtaIDField.Name))
                            iWshHydroIDIndex = CShort(pWshFeature.Class.FindField("HYDROID"))
                            cWshHydroIDValue = pWshFeature.Value(iWshHydroIDIndex)
                            pQueryFilter = New QueryFilter
                            ' The watershed's HYDROID is inserted unquoted, which suits a numeric
                            ' ID field. For example, HYDROID 57 with a field named DRAINID gives
                            ' "DRAINID = 57".
                            pQueryFilter.WhereClause = pApDAtaIDField.Name & " = " & cWshHydroIDValue & ""
                            pFCursor = pIFclass.Search(pQueryFilter, False)
                            pTempFeature = pFCursor.NextFeature
                            If Not pTempFeature Is Nothing Then
                                ' Every earlier centroid row for this watershed is deleted, so
                                ' repeated runs leave one row per HYDROID value.
                                Do Until pTempFeature Is Nothing
                                    pTempFeature.Delete()
                                    pTempFeature = pFCursor.NextFeature
                                Loop
                            End If
                            If Not pFCursor Is Nothing Then
                                ' The cursor is released before the new feature is created.
                                ' Setting it to Nothing keeps the Finally block from releasing it
                                ' a second time.
                                Marshal.ReleaseComObject(pFCursor)
                                pFCursor = Nothing
                            End If
                            pFeature = pIFclass.CreateFeature
                            ' X and Y are written only when the layer defines those fields and
                            ' they were found in the class (index above -1).
                            If Not (pApXfield Is Nothing) AndAlso pApXfield.index > -1 Then
                                pFeature.Value(pApXfield.index) = dXcentroid
                            End If
                            If Not (pApYField Is Nothing) AndAlso pApYField.index > -1 Then
                                pFeature.Value(pApYField.index) = dYcentroid
                            End If
                            If iDataIDIndex > -1 Then
                                pFeature.Value(iDataIDIndex) = cWshHydroIDValue
                            End If
                            Call ApConfigWSHP.SetHydroID(pFeature, pIFclass, pApProgmgr.pApp, "HYDROID", True)
                            If Not pPoint Is Nothing Then
                                ' On failure, the new feature is deleted, the exception skips Store,
                                ' and the Catch adds sErrMsg to MSG.
                                If ApConfigWSHP.SetShape(pFeature, pPoint, sErrMsg) = False Then
                                    nErrorStatus = 1
                                    pFeature.Delete()
                                    Throw New Exception(sErrMsg)
                                End If
                            End If

                            ' Store commits the row only after all attributes and the shape have
                            ' been set.
                            pFeature.Store()

                        End If
                    End If
                End If
            Else
                'strange no polygon feature given
            End If

        Catch ex As Exception
            ' The warning reaches geoprocessing messages only when a sink was passed, which
            ' GetGlobalParameter never does.
            If Not messages Is Nothing Then
                messages.AddWarning("Compute Centroid " & ex.ToString)
            End If
            Dim sWshType As String
            If bGlobal = True Then
                sWshType = "global"
            Else
                sWshType = "local"
            End If
            ' Status 1 means SetShape failed, so its own sErrMsg is reported; any other failure
            ' reports the exception message. Only the first message in MSG names the local or
            ' global watershed. Later ones are appended on a new line without it.
            If nErrorStatus = 0 Then
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the " & sWshType & " watershed: " & ex.Message & "."
                Else
                    sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & "."
                End If
            Else
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the " & sWshType & " watershed: " & sErrMsg & "."
                Else
                    sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & sErrMsg & "."
                End If
            End If
        Finally
            ' Releases the cursor when an exception left it open, for example during the delete
            ' loop.
            If Not pFCursor Is Nothing Then
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try
        ' MSG is written back on every path, success included, so the caller always sees the
        ' accumulated text.
        dSupportingData.SetValue(sMsg, "MSG")
        Return nErrorStatus

    End Function
End Class
