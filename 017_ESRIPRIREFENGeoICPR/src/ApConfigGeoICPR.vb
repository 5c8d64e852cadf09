Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst

''' <summary>
''' Written for the build: the part's GeoICPR configuration class its commands reach by this name (no piece
''' of the part declared it; like 024's ApConfigGeoCEAP it builds on ApConfigGP): the two list forms the
''' toolbar's combo boxes live on, the variables of the VariableDefinition table and the floodplain
''' delineation for nodes and for links. The delineation is Spatial Analyst work: it first checks that
''' licence (RasterHelper.CheckSpatialAnalystLicense) and ends with its message when it is not available.
''' </summary>
Public Class ApConfigGeoICPR : Inherits ApConfigGP
    ''' <summary>The ICPR link type list, set by ICPRLinkList.OnCreate and read by CreateICPRLink.</summary>
    Public Shared FRM_ICPRLINKLIST As frmICPRLinkList
    ''' <summary>The seed point type list, set by SeedPointList.OnCreate and read by CreateICPRSeedPoint.</summary>
    Public Shared FRM_ICPRSEEDPOINTLIST As frmICPRSeedPointList

    ''' <summary>
    ''' One ApField a variable of the VariableDefinition table: Name is its VARNAME (the result table's column
    ''' of that variable), TagName its HYDROID (the VARID of the floodplains made from it). Keyed by name.
    ''' </summary>
    Public Shared Function GetApFieldsElev(ByVal pVarTable As ITable) As ApFields
        Dim cFields As New ApFields
        If pVarTable Is Nothing Then Return cFields
        Dim iName As Integer = pVarTable.FindField("VARNAME")
        Dim iID As Integer = pVarTable.FindField("HYDROID")
        If iName < 0 Then Return cFields
        Dim pCursor As ICursor = pVarTable.Search(Nothing, False)
        Dim pRow As IRow = pCursor.NextRow
        Do While Not pRow Is Nothing
            Dim sName As String = Trim(CStr(pRow.Value(iName) & ""))
            If sName <> "" AndAlso Not cFields.ContainsKey(sName) Then
                Dim cField As ApField = cFields.Create(sName)
                cField.Name = sName
                cField.TagName = If(iID >= 0, CStr(pRow.Value(iID) & ""), "")
                cFields.Add(cField, sName)
            End If
            pRow = pCursor.NextRow
        Loop
        Return cFields
    End Function

    ''' <summary>
    ''' For every selected node and chosen variable: the node's level (the variable's value in the node's
    ''' result rows, found by NAME or, without UseICPRField, by FEATUREID = HYDROID) over the DEM within the
    ''' node's basin (a node outside every basin is skipped unless bIncludeDisconnected) makes a depth grid in
    ''' sRasterDir and a floodplain feature in the ICPRFloodPlain layer. Problems come back in exMessage.
    ''' </summary>
    Public Shared Function FloodPlainDelineation(ByVal apProgMgr As ApProgworkMgr, ByVal cApLayerNode As ApLayer, ByVal pDEM As IRasterLayer, _
            ByVal cApLayerNodeResult As ApLayer, ByVal pBasinLayer As IFeatureLayer, ByVal cApLayerFloodPlain As ApLayer, ByVal cSelApFields As ApFields, _
            ByVal sRasterDir As String, ByRef sMsg As String, ByVal pWorkspace As IWorkspace, ByVal sTempRasterWorkspace As String, _
            ByVal bUseICPRField As Boolean, ByVal bIncludeDisconnected As Boolean, ByVal trackCancel As ITrackCancel, ByRef exMessage As String) As Integer
        Try
            RasterHelper.CheckSpatialAnalystLicense(exMessage)
            If exMessage <> "" Then Return 1
            Dim pNodeLayer As IFeatureLayer = cApLayerNode.pLayer
            Dim iName As Integer = pNodeLayer.FeatureClass.FindField("NAME")
            Dim iHydroID As Integer = pNodeLayer.FeatureClass.FindField("HYDROID")
            Dim pCursor As ICursor = Nothing
            CType(pNodeLayer, IFeatureSelection).SelectionSet.Search(Nothing, False, pCursor)
            Dim pNode As IFeature = CType(pCursor.NextRow, IFeature)
            Do While Not pNode Is Nothing
                Dim sName As String = CStr(pNode.Value(iName) & "")
                Dim pBasin As IGeometry = BasinOf(pBasinLayer, pNode.Shape)
                If Not pBasin Is Nothing OrElse bIncludeDisconnected Then
                    Dim sWhere As String = If(bUseICPRField, "NAME = '" & Replace(sName, "'", "''") & "'", "FEATUREID = " & CStr(pNode.Value(iHydroID)))
                    DelineateRows(cApLayerNodeResult.pTable, sWhere, cSelApFields, pDEM, pBasin, sName, CInt(pNode.Value(iHydroID)), cApLayerFloodPlain, sRasterDir, pWorkspace, exMessage)
                End If
                pNode = CType(pCursor.NextRow, IFeature)
            Loop
            Return 0
        Catch ex As Exception
            exMessage = "FloodPlainDelineation, " & ex.Message
            Return 2
        End Try
    End Function

    ''' <summary>
    ''' For every selected link and chosen variable: the level of the link is the higher of its two end nodes'
    ''' levels (the nodes at its from and to points, their results found as for nodes), laid over the DEM
    ''' within the basin the link crosses, giving a depth grid and a floodplain feature as for nodes.
    ''' </summary>
    Public Shared Function FloodPlainDelineationLinkR(ByVal apProgMgr As ApProgworkMgr, ByVal pLinkBaseLayer As ApLayer, ByVal pNodeBaseLayer As ApLayer, _
            ByVal pDEM As IRasterLayer, ByVal pResultBaseLayer As ApLayer, ByVal pBasinLayer As IFeatureLayer, ByVal pFloodPlainAPL As ApLayer, _
            ByVal cSelApFields As ApFields, ByVal sRasterDir As String, ByRef sMsg As String, ByVal pWorkspace As IWorkspace, ByVal sTempRasterWorkspace As String, _
            ByVal bUseICPRField As Boolean, ByVal trackCancel As ITrackCancel, ByRef exMessage As String) As Integer
        Try
            RasterHelper.CheckSpatialAnalystLicense(exMessage)
            If exMessage <> "" Then Return 1
            Dim pLinkLayer As IFeatureLayer = pLinkBaseLayer.pLayer
            Dim pNodeFC As IFeatureClass = CType(pNodeBaseLayer.pLayer, IFeatureLayer).FeatureClass
            Dim iName As Integer = pLinkLayer.FeatureClass.FindField("NAME")
            Dim iHydroID As Integer = pLinkLayer.FeatureClass.FindField("HYDROID")
            Dim pCursor As ICursor = Nothing
            CType(pLinkLayer, IFeatureSelection).SelectionSet.Search(Nothing, False, pCursor)
            Dim pLink As IFeature = CType(pCursor.NextRow, IFeature)
            Do While Not pLink Is Nothing
                Dim pLine As IPolyline = CType(pLink.Shape, IPolyline)
                Dim sWheres As New List(Of String)
                For Each pEnd As IPoint In New IPoint() {pLine.FromPoint, pLine.ToPoint}
                    Dim pEndNode As IFeature = NodeAt(pNodeFC, pEnd)
                    If Not pEndNode Is Nothing Then
                        sWheres.Add(If(bUseICPRField, "NAME = '" & Replace(CStr(pEndNode.Value(pNodeFC.FindField("NAME")) & ""), "'", "''") & "'", _
                                       "FEATUREID = " & CStr(pEndNode.Value(pNodeFC.FindField("HYDROID")))))
                    End If
                Next
                If sWheres.Count > 0 Then
                    DelineateRows(pResultBaseLayer.pTable, Join(sWheres.ToArray, " OR "), cSelApFields, pDEM, BasinOf(pBasinLayer, pLink.Shape), _
                                  CStr(pLink.Value(iName) & ""), CInt(pLink.Value(iHydroID)), pFloodPlainAPL, sRasterDir, pWorkspace, exMessage)
                End If
                pLink = CType(pCursor.NextRow, IFeature)
            Loop
            Return 0
        Catch ex As Exception
            exMessage = "FloodPlainDelineationLinkR, " & ex.Message
            Return 2
        End Try
    End Function

    ''' <summary>The first basin polygon the shape touches, or Nothing (also without a basin layer).</summary>
    Private Shared Function BasinOf(ByVal pBasinLayer As IFeatureLayer, ByVal pShape As IGeometry) As IGeometry
        If pBasinLayer Is Nothing Then Return Nothing
        Dim pFilter As ISpatialFilter = New SpatialFilter
        pFilter.Geometry = pShape
        pFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
        Dim pBasin As IFeature = pBasinLayer.FeatureClass.Search(pFilter, False).NextFeature
        Return If(pBasin Is Nothing, Nothing, pBasin.ShapeCopy)
    End Function

    ''' <summary>The node feature at the point (within a metre), or Nothing.</summary>
    Private Shared Function NodeAt(ByVal pNodeFC As IFeatureClass, ByVal pPoint As IPoint) As IFeature
        Dim pFilter As ISpatialFilter = New SpatialFilter
        pFilter.Geometry = CType(pPoint, ITopologicalOperator).Buffer(1)
        pFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
        Return pNodeFC.Search(pFilter, False).NextFeature
    End Function

    ''' <summary>
    ''' For every chosen variable, the highest value in the result rows the where clause finds is the level:
    ''' the DEM cells below it within the mask (the whole DEM without one) give the depth grid
    ''' (level - DEM, saved in sRasterDir) and its outline the floodplain feature with the element's name
    ''' and ID, the variable, the level and the grid paths.
    ''' </summary>
    Private Shared Sub DelineateRows(ByVal pResult As ITable, ByVal sWhere As String, ByVal cSelApFields As ApFields, _
            ByVal pDEM As IRasterLayer, ByVal pMask As IGeometry, ByVal sElemName As String, ByVal iElemID As Integer, ByVal pFloodPlainAPL As ApLayer, _
            ByVal sRasterDir As String, ByVal pWorkspace As IWorkspace, ByRef exMessage As String)
        Dim pOutFC As IFeatureClass = CType(pFloodPlainAPL.pLayer, IFeatureLayer).FeatureClass
        For Each cField As ApField In cSelApFields.Values
            Dim pFilter As IQueryFilter = New QueryFilter
            pFilter.WhereClause = sWhere
            Dim dLevel As Double = Double.NaN
            Dim vTime As Object = Nothing
            Dim pCursor As ICursor = pResult.Search(pFilter, False)
            Dim pRow As IRow = pCursor.NextRow
            Do While Not pRow Is Nothing
                If Not IsDBNull(pRow.Value(cField.index)) AndAlso (Double.IsNaN(dLevel) OrElse CDbl(pRow.Value(cField.index)) > dLevel) Then
                    dLevel = CDbl(pRow.Value(cField.index))
                    If pResult.FindField("TSTIME") >= 0 Then vTime = pRow.Value(pResult.FindField("TSTIME"))
                End If
                pRow = pCursor.NextRow
            Loop
            If Double.IsNaN(dLevel) Then Continue For

            Dim pAlgebra As IMapAlgebraOp = New RasterMapAlgebraOp
            If Not pMask Is Nothing Then
                CType(pAlgebra, IRasterAnalysisEnvironment).SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pMask.Envelope)
            End If
            pAlgebra.BindRaster(CType(pDEM.Raster, IGeoDataset), "dem")
            Dim sLevel As String = dLevel.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Dim pDepth As IGeoDataset = pAlgebra.Execute("Con([dem] < " & sLevel & ", " & sLevel & " - [dem])")
            Dim sGrid As String = Left("d" & iElemID & "_" & cField.TagName, 13)
            RasterHelper.MakePermanentGrid(CType(pDepth, IRaster), sRasterDir, sGrid, True, exMessage)
            pAlgebra.BindRaster(pDepth, "depth")
            Dim pConv As IConversionOp = New RasterConversionOp
            Dim pPolys As IFeatureClass = CType(pConv.RasterDataToPolygonFeatureData(pAlgebra.Execute("Con(IsNull([depth]) == 0, 1)"), pWorkspace, "fp" & iElemID, True), IFeatureClass)
            Dim pArea As ITopologicalOperator = Nothing
            Dim pPolyCursor As IFeatureCursor = pPolys.Search(Nothing, False)
            Dim pPoly As IFeature = pPolyCursor.NextFeature
            Do While Not pPoly Is Nothing
                pArea = If(pArea Is Nothing, CType(pPoly.ShapeCopy, ITopologicalOperator), CType(pArea.Union(pPoly.ShapeCopy), ITopologicalOperator))
                pPoly = pPolyCursor.NextFeature
            Loop
            Dim pOut As IFeature = pOutFC.CreateFeature
            If Not pArea Is Nothing Then pOut.Shape = CType(If(pMask Is Nothing, pArea, pArea.Intersect(pMask, esriGeometryDimension.esriGeometry2Dimension)), IGeometry)
            SetValue(pOut, "ICPR_NODE_NAME", sElemName) : SetValue(pOut, "FEATUREID", iElemID)
            SetValue(pOut, "VARID", Val(cField.TagName)) : SetValue(pOut, "TSTYPEDESC", cField.Name)
            SetValue(pOut, "TSVALUE", dLevel) : SetValue(pOut, "TSTIME", vTime)
            SetValue(pOut, "RASTERPATH", sRasterDir) : SetValue(pOut, "DEPTHRASTERPATH", sRasterDir & "\" & sGrid)
            pOut.Store()
        Next
    End Sub

    Private Shared Sub SetValue(ByVal pFeature As IFeature, ByVal sField As String, ByVal value As Object)
        Dim i As Integer = pFeature.Fields.FindField(sField)
        If i >= 0 AndAlso Not value Is Nothing Then pFeature.Value(i) = value
    End Sub
End Class
