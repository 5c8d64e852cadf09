Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr

''' <summary>
''' This class performs raster data extraction under a point located inside the watershed.
''' </summary>
<ComClass(PointExtractOp.ClassId, PointExtractOp.InterfaceId, PointExtractOp.EventsId)> _
<ProgId("ESRI.PRIREFEN.WSHPTools.PointExtractOp")> _
    Public Class PointExtractOp
  Implements IWSHParamOp

#Region "COM GUIDs"
  ''' <summary>
  ''' These GUIDs identify the class and its interfaces to COM through ComClass and the ProgId.
  ''' Changing them breaks any registration or caller that created this operation by ID.
  ''' </summary>
  Public Const ClassId As String = "3765676f-9a41-4664-9f5d-47e122f09a5a"
  Public Const InterfaceId As String = "eb5f43cc-bdb2-4006-a926-79b9a959a320"
  Public Const EventsId As String = "6e008db7-5f67-43b4-a5c8-ff3903f0b1b1"
#End Region

  ''' <summary>
  ''' Set again on every call from the PROGMGR entry of the supporting data, so it holds the
  ''' manager of the most recent call.
  ''' </summary>
  Private pApProgmgr As ApProgworkMgr

  ''' <summary>
  ''' COM creation needs a public constructor with no parameters. All inputs arrive per call
  ''' through the supporting data.
  ''' </summary>
  Public Sub New()
    'empty for now
  End Sub
  ''' <Description>
  ''' Extracts the raster value under the point feature that corresponds to the local watershed. 
  ''' </Description>
  ''' <param name="pApField">(in) this is the field coresponding to the RasterStaistic to compute 
  ''' the value of the field will be overwritten by the result of the computation</param>
  ''' <param name="pRaster">(in) this is an input raster, can be used to extract data vallues. It is not used</param>
  ''' <param name="pZonalRaster">(in) this is an input raster, can be used to extract data vallues. It is not used</param>
  ''' <param name="pPolygon">(in) this is an input polygon, its spatial reference is used to project the point</param>
  ''' <param name="dSupportingData">(in) is a collection of ancillary data to be used for computing the parameter value. 
  ''' This collection includes the follalowing: Messages, LOCALFEATURE, HUCFEATURE, CATCHFEATURE, MFEATURE,
  '''  PROGMGR as ApProgworkMgr</param>
  ''' <param name="messages">(in/out) message to be passed back to GP</param>
  Public Function Evaluate(ByRef pApField As ApFramework.ApField, _
                     ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, _
                     Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                     Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, _
                     Optional ByRef dSupportingData As ApFramework.dCollection = Nothing, _
                     Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
    ' A validation failure or an exception returns 1. The caller reads the MSG entry of
    ' dSupportingData to learn what went wrong.
    Dim errMessage As String
    Dim errorExists As Short
    Dim lCollectionStep As Short
    Dim pApLayers As ApLayers
    Dim sDatasetName As String
    Dim pFCursor As IFeatureCursor
    Dim pQFilter As IQueryFilter
    Dim lConstant As Double, lConversion As Double
    Try
      Dim strValue As String = ""
      'Start error handling
      lCollectionStep = 0
      pApLayers = pApField.ApLayers
      lCollectionStep = 1
      Evaluate = 0
      errorExists = 0
      ' Earlier messages in MSG are kept and new text is appended to them.
      errMessage = CStr(dSupportingData.GetValueString("MSG", ""))
      Dim pFeature As IFeature = CType(dSupportingData.GetValue("LOCALFEATURE"), IFeature)
      Dim mFeature As IFeature = CType(dSupportingData.GetValue("MFEATURE"), IFeature)
      lCollectionStep = 2
      pApProgmgr = CType(dSupportingData.GetValue("PROGMGR"), ApProgworkMgr)
      Dim pUtils As ApUtilsGen = pApProgmgr.pUtils()
      lCollectionStep = 3
      'chk that there is only one input layer and one raster layer
      If pApField.ApLayers.Count <> 2 AndAlso Not (pApField.ApLayers.Count = 3 And CType(pApField.ApLayers.GetApLayerByTagName("RelatedParams"), ApLayer) IsNot Nothing) Then
        errorExists = 1
        errMessage = errMessage & ControlChars.NewLine & "2 input layers are needed to extract the raster value at a point."
        GoTo ExitSub
      End If
      Dim sLayerName As String
      Dim sLayerTag As String
      Dim sRasterTag As String = ""
      Dim sFeatureTag As String = ""
      ' RelatedParams is skipped by a case- and space-insensitive tag match. If several feature
      ' or raster layers are present, the last one enumerated is used.
      For Each pApLayer As ApLayer In pApField.ApLayers.Values()
        sLayerTag = pApLayer.TagName
        If Trim(UCase(sLayerTag)) <> Trim(UCase("RelatedParams")) Then
          If pApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
            sFeatureTag = sLayerTag
          ElseIf pApLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then
            sRasterTag = sLayerTag
          End If
        End If
      Next
      If sRasterTag = "" Or sFeatureTag = "" Then
        errorExists = 1
        errMessage = errMessage & ControlChars.NewLine & "2 input layers are needed to extract the raster value at a point."
        GoTo ExitSub
      End If
      'get the point layer 
      Dim pApLayer1 As ApLayer = pApLayers.GetApLayerByTagName(sFeatureTag)
      If pApLayer1 Is Nothing Then
        errorExists = 1
        errMessage = errMessage & ControlChars.NewLine & "Point extraction cannot be performed. Input Point Layer is not defined in the XML."
        GoTo ExitSub
      End If
      Dim pFeatureLayer As IFeatureLayer = CType(pApLayer1.pLayer, IFeatureLayer)
      If pFeatureLayer Is Nothing Then
        errorExists = 1
        errMessage = errMessage & ControlChars.NewLine & "Point extraction cannot be performed. Input Point Layer " & pApLayer1.Name & " not found."
        GoTo ExitSub
      End If
      Dim pFClass As IFeatureClass = pFeatureLayer.FeatureClass
      ' Refreshes the field indexes against this feature class before any field is looked up by
      ' tag.
      pApLayer1.Fields.UpdateFieldsIndex(pFClass)
      Dim pPtsApField As ApField = pApLayer1.Fields.GetApFieldByTagName("DRAINID")
      'get the raster layer
      Dim pApLayer2 As ApLayer = pApLayers.GetApLayerByTagName(sRasterTag)
      If pApLayer2 Is Nothing Then
        errorExists = 1
        errMessage = errMessage & ControlChars.NewLine & "Point extraction cannot be performed. Raster to extract is not defined in the XML."
        GoTo ExitSub
      End If
      Dim pRasterLayer As IRasterLayer = CType(pApLayer2.pLayer, IRasterLayer)
      lCollectionStep = 5
      If pRasterLayer Is Nothing Then
        errorExists = 1
        errMessage = errMessage & ControlChars.NewLine & "Point extraction cannot be performed. Raster to extract " & pApLayer2.Name & " is nothing."
        GoTo ExitSub
      End If
      'get the DrainID from the local watershed polygon 
      Dim mFld As Short = pFeature.Class.FindField("HYDROID")
      Dim drainID As Object = pFeature.Value(mFld)
      lCollectionStep = 6
      pQFilter = New QueryFilter
      ' The ID is inserted without quotes, so this clause suits a numeric DrainID field.
      pQFilter.WhereClause = "DrainID = " & drainID & ""
      pFCursor = pFClass.Search(pQFilter, False)
      ' Only the first matching point is used. The cursor is released at once so that the
      ' fallback search below can reuse the variable.
      Dim pFe As IFeature = pFCursor.NextFeature()
      If pFCursor IsNot Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
        pFCursor = Nothing
      End If
      'added on 12/18/2015 in case the local watershed has a different drain id column
      If pFe Is Nothing Then
        ' Fallback order on MFEATURE: its DRAINID if that field exists and is filled, otherwise
        ' its HYDROID.
        mFld = mFeature.Class.FindField("DRAINID")
        If mFld < 0 Then
          mFld = mFeature.Class.FindField("HYDROID")
        Else
          drainID = mFeature.Value(mFld)
          If "" & drainID = "" Then
            mFld = mFeature.Class.FindField("HYDROID")
          End If
        End If
        drainID = mFeature.Value(mFld)
        ' The "" & concatenation turns a null or DBNull value into an empty string, so both
        ' count as "not populated".
        If "" & drainID = "" Then
          errorExists = 1
          errMessage = errMessage & ControlChars.NewLine & "DrainID and HydroID fieldS are not populated for watershed with OID " & mFeature.OID & "."
          GoTo ExitSub
        End If
        pQFilter = New QueryFilter
        pQFilter.WhereClause = "DrainID = " & drainID & ""
        pFCursor = pFClass.Search(pQFilter, False)
        pFe = pFCursor.NextFeature()
        If pFCursor IsNot Nothing Then
          Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
          pFCursor = Nothing
        End If
      End If
      If pFe Is Nothing Then
        errorExists = 1
        errMessage = errMessage & ControlChars.NewLine & "No corresponding " & pFClass.AliasName & " point feature found for watershed " & drainID & "."
        GoTo ExitSub
      End If
      lCollectionStep = 7
      'get all the params even though they might not be used; the unit for instance
      Dim pCollection As dCollection = pApField.GetAdditionalParams("", ";", "=", False)
      lCollectionStep = 70
      'Extract the data under the point in the shapefile
      Dim pInGeometry As IPoint = New PointClass()
      ' ShapeCopy makes the projection below act on a copy and leave the stored feature
      ' unchanged.
      pInGeometry = CType(pFe.ShapeCopy, IPoint)
      Dim pNewGeometry As IPoint = pInGeometry
      ' Reprojects only when both references exist and their names differ. Without pPolygon
      ' the point is used as it is.
      If Not pInGeometry.SpatialReference Is Nothing AndAlso Not pPolygon Is Nothing AndAlso Not pPolygon.SpatialReference Is Nothing AndAlso pInGeometry.SpatialReference.Name <> pPolygon.SpatialReference.Name Then
        pNewGeometry = ApHydro.GeometryHelper.projectGeo(CType(pInGeometry, IGeometry2), pPolygon.SpatialReference, "", "")
      End If
      Dim pIdent As IIdentify = CType(pRasterLayer, IIdentify)
      lCollectionStep = 71
      ' Identify returns Nothing when the raster has no cell under the point. Only the first
      ' element is read.
      Dim pIdarr As IArray = pIdent.Identify(CType(pNewGeometry, IGeometry))
      lCollectionStep = 72
      If Not pIdarr Is Nothing Then
        lCollectionStep = 73
        Dim pRIdentObj As IRasterIdentifyObj = CType(pIdarr.Element(0), IRasterIdentifyObj)
        lCollectionStep = 74
        ' A cell without data is reported through the MapTip text "NoData", so it is caught by
        ' this string comparison.
        If pRIdentObj.MapTip <> "NoData" Then
          lCollectionStep = 75
          strValue = pRIdentObj.MapTip
          lCollectionStep = 76
          GoTo CreateTheExtractValue
        Else
          lCollectionStep = 77
          errorExists = 1
          errMessage = errMessage & ControlChars.NewLine & "Nodata under watershed point " & drainID & "."
          GoTo ExitSub
        End If
      End If
      ' Reached only when Identify returned Nothing.
      lCollectionStep = 78
      errorExists = 1
      errMessage = errMessage & " No raster found under local watershed point " & drainID & "."
      GoTo ExitSub
      '==========================================
CreateTheExtractValue:
      lCollectionStep = 79
      Dim lExtParams As New ExtractParams
      If strValue <> "" Then
        lCollectionStep = 80
        ' Both factors start at 1, so with no UNITS the raw value passes through unchanged.
        lConversion = 1
        lConstant = 1
        Dim sConvUnits As String = CStr(pCollection.GetValueString("UNITS", ""))
        Dim pGDataset As IGeoDataset = CType(pRasterLayer, IGeoDataset)
        lCollectionStep = 9
        ' Both factors are passed to GetDatasetLinearUnitConv and then multiplied into the
        ' value. For example, a cell value of 250 with factors 1 and 0.3048 gives 76.2.
        If sConvUnits <> "" Then lExtParams.GetDatasetLinearUnitConv(pGDataset, sConvUnits, lConstant, lConversion, sDatasetName, "")
      End If
      lCollectionStep = 12
      ' Only numeric cell text is scaled and offset. Other text, such as a class label, is
      ' stored as it is.
      If IsNumeric(strValue) Then
        Dim dZ As Double = CDbl(strValue) * lConstant * lConversion
        If pCollection.GetValueString("EXPRESSION", "") <> "" Then
          Dim sTemp As String = CStr(pCollection.GetValueString("EXPRESSION", ""))
          ' EXPRESSION is used only as a constant to add; non-numeric text is ignored. For
          ' example, 76.2 with EXPRESSION "10" stores "86.2".
          If IsNumeric(sTemp) Then dZ = dZ + CDbl(sTemp)
        End If
        ' The result is stored as text in the field value.
        pApField.Value = CStr(dZ)
      Else
        pApField.Value = strValue
      End If
      lCollectionStep = 13
ExitSub:
      If errorExists <> 0 Then Evaluate = 1
      'End error handling
    Catch ex As Exception
      'Error message
      If errorExists = 0 Then
        If errMessage = "" Then
          ' lCollectionStep is reported as "line=" to show which step was reached when the
          ' exception happened.
          errMessage = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & lCollectionStep & "."
        Else
          errMessage = errMessage & ControlChars.NewLine & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & lCollectionStep & "."
        End If
      End If
      Evaluate = 1
    Finally
      ' When the unit lookup filled sDatasetName, that text is appended to the message.
      If sDatasetName <> "" Then
        errMessage = errMessage & ControlChars.NewLine & sDatasetName
      End If
      If pFCursor IsNot Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
        pFCursor = Nothing
      End If
      ' MSG is written back on every path: success, validation failure or exception.
      dSupportingData.SetValue(errMessage, "MSG")
      If pFCursor IsNot Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
        pFCursor = Nothing
      End If
      ' Releasing the COM objects explicitly frees the underlying cursor and filter without
      ' waiting for .NET garbage collection.
      If pQFilter IsNot Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(pQFilter)
        pQFilter = Nothing
      End If
    End Try
  End Function
  ''' <Description>
  ''' Extracts the raster value under the watershed point, looking up the raster tile when the raster layer does not cover the point. 
  ''' </Description>
  ''' <param name="pApField">(in) this is the field coresponding to the RasterStaistic to compute 
  ''' the value of the field will be overwritten by the result of the computation</param>
  ''' <param name="pRaster">(in)this is an input raster, can be used to extract data vallues.It is not used</param>
  ''' <param name="pZonalRaster">(in) this is an input raster, can be used to extract data vallues.It is not used</param>
  ''' <param name="pPolygon">(in) this is an input polygon, its spatial reference is used when no local projection is given</param>
  ''' <param name="dSupportingData">(in) is a collection of ancilary data to be used for computing the parameter value. 
  ''' This collection includes the follalowing: Messages, LOCALFEATURE, HUCFEATURE, CATCHFEATURE, MFEATURE,
  '''  PROGMGR as ApProgworkMgr</param>
  Public Function GetGlobalParameter(ByRef pApField As ApFramework.ApField, _
                   Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                   Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                   Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, _
                   Optional ByRef dSupportingData As ApFramework.dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
    Dim errMessage As String
    Dim errorExists As Short
    Dim lCollectionStep As Short
    Dim pApLayers As ApLayers
    Dim sDatasetName As String
    Dim pFCursor As IFeatureCursor
    Dim pFCursort As IFeatureCursor
    Dim pQFilter As IQueryFilter
    Dim lConstant As Double, lConversion As Double
    Try
      Dim strValue As String = ""
      'Start error handling
      lCollectionStep = 0
      pApLayers = pApField.ApLayers
      lCollectionStep = 1
      GetGlobalParameter = 0
      errorExists = 0
      errMessage = CStr(dSupportingData.GetValueString("MSG", ""))
      Dim pFeature As IFeature = CType(dSupportingData.GetValue("LOCALFEATURE"), IFeature)
      Dim mFeature As IFeature = CType(dSupportingData.GetValue("MFEATURE"), IFeature)
      lCollectionStep = 2
      pApProgmgr = CType(dSupportingData.GetValue("PROGMGR"), ApProgworkMgr)
      Dim pUtils As ApUtilsGen = pApProgmgr.pUtils()
      lCollectionStep = 3
      'chk that there is only one input layer and one raster layer
      If pApField.ApLayers.Count <> 2 AndAlso Not (pApField.ApLayers.Count = 3 And CType(pApField.ApLayers.GetApLayerByTagName("RelatedParams"), ApLayer) IsNot Nothing) Then
        errorExists = 1
        errMessage = errMessage & ControlChars.NewLine & "2 input layers are needed to extract the raster value at a point."
        GoTo ExitSub
      End If
      Dim sLayerName As String
      Dim sLayerTag As String
      Dim sRasterTag As String = ""
      Dim sFeatureTag As String = ""
      For Each pLayerItem As ApLayer In pApField.ApLayers.Values()
        sLayerTag = pLayerItem.TagName
        If Trim(UCase(sLayerTag)) <> Trim(UCase("RelatedParams")) Then
          If pLayerItem.LayerType = ApLayer.ApLayerType.FeatureLayer Then
            sFeatureTag = sLayerTag
          ElseIf pLayerItem.LayerType = ApLayer.ApLayerType.RasterLayer Then
            sRasterTag = sLayerTag
          End If
        End If
      Next
      If sRasterTag = "" Or sFeatureTag = "" Then
        errorExists = 1
        errMessage = errMessage & ControlChars.NewLine & "2 input layers are needed to extract the raster value at a point."
        GoTo ExitSub
      End If
      'get the pour point layer 
      Dim pApLayer As ApLayer = pApLayers.GetApLayerByTagName(sFeatureTag)
      If pApLayer Is Nothing Then
        errorExists = 1
        errMessage = errMessage & ControlChars.NewLine & "Point extraction cannot be performed. Input Point Layer is not defined in the XML."
        GoTo ExitSub
      End If
      Dim pFeatureLayer As IFeatureLayer = CType(pApLayer.pLayer, IFeatureLayer)
      Dim pFClass As IFeatureClass = pFeatureLayer.FeatureClass
      pApLayer.Fields.UpdateFieldsIndex(pFClass)
      Dim pPtsApField As ApField = pApLayer.Fields.GetApFieldByTagName("DRAINID")
      'get the raster layer
      Dim pApLayer1 As ApLayer = pApLayers.GetApLayerByTagName(sRasterTag)
      If pApLayer1 Is Nothing Then
        errorExists = 1
        errMessage = errMessage & ControlChars.NewLine & "Point extraction cannot be performed. Raster to extract is not defined in the XML."
        GoTo ExitSub
      End If
      Dim pRasterLayer As IRasterLayer = CType(pApLayer1.pLayer, IRasterLayer)
      lCollectionStep = 4
      'get the DrainID from the watershed polygon 
      Dim mFld As Short = mFeature.Class.FindField("DRAINID")
      Dim drainID As Object
      If mFld < 0 Then
        mFld = mFeature.Class.FindField("HYDROID")
      Else
        drainID = mFeature.Value(mFld)
        If "" & drainID = "" Then mFld = mFeature.Class.FindField("HYDROID")
      End If
      drainID = mFeature.Value(mFld)
      If "" & drainID = "" Then
        errorExists = 1
        errMessage = errMessage & ControlChars.NewLine & "DrainID and HydroID fieldS are not populated for watershed with OID " & mFeature.OID & "."
        GoTo ExitSub
      End If
      lCollectionStep = 6
      pQFilter = New QueryFilter
      ' The ID is inserted unquoted here as well, and only the first matching point is used.
      pQFilter.WhereClause = "DrainID = " & drainID & ""
      pFCursor = pFClass.Search(pQFilter, False)
      Dim pFe As IFeature = pFCursor.NextFeature()
      If pFCursor IsNot Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
        pFCursor = Nothing
      End If
      If pFe Is Nothing Then
        errorExists = 1
        errMessage = errMessage & ControlChars.NewLine & "No corresponding watershed point found for watershed " & drainID & "."
        GoTo ExitSub
      End If
      lCollectionStep = 7
      'get all the params even though they might not be used; the unit for instance
      Dim pCollection As dCollection = pApField.GetAdditionalParams("", ";", "=", False)
      lCollectionStep = 70
      'Extract the data under the point in the shapefile
      Dim pInGeometry As IPoint = New PointClass()
      pInGeometry = CType(pFe.ShapeCopy, IPoint)
      ' Projection precedence is LOCALPROJECTION from the supporting data, then pPolygon, then
      ' the MFEATURE shape.
      Dim pProjection As ISpatialReference2 = CType(dSupportingData.GetValue("LOCALPROJECTION"), ESRI.ArcGIS.Geometry.ISpatialReference2)
      'changed on 3/13/2016 to project the point geometry to local watershed projection if it is not project to local watershed
      Dim pPrj As ISpatialReference2
      If pProjection IsNot Nothing Then
        pPrj = pProjection
      ElseIf pPolygon IsNot Nothing Then
        pPrj = pPolygon.SpatialReference
      ElseIf mFeature IsNot Nothing AndAlso mFeature.ShapeCopy IsNot Nothing Then
        pPrj = mFeature.ShapeCopy.SpatialReference
      End If
      If Not pInGeometry.SpatialReference Is Nothing AndAlso Not pPrj Is Nothing AndAlso pInGeometry.SpatialReference.Name <> pPrj.Name Then
        Dim pt1 As IPoint = ApHydro.GeometryHelper.projectGeo(CType(pInGeometry, IGeometry2), pPrj, "", "")
      End If
      Dim pIdent As IIdentify = CType(pRasterLayer, IIdentify)
      Dim pRasterDst As IGeoDataset = CType(pRasterLayer, IGeoDataset)
      lCollectionStep = 71
      ' Identify runs against the raster layer first. A Nothing result means the point lies
      ' outside that layer's cells, which leads to the tile lookup below.
      Dim pIdarr As IArray = pIdent.Identify(CType(pInGeometry, IGeometry))
      If Not pIdarr Is Nothing Then
        Dim pRIdentObj As IRasterIdentifyObj = CType(pIdarr.Element(0), IRasterIdentifyObj)
        ' A point inside the layer that lands on a cell without data ends here, and no tile
        ' lookup is tried.
        If pRIdentObj.MapTip <> "NoData" Then
          strValue = pRIdentObj.MapTip

          GoTo CreateTheExtractValue
        Else
          errorExists = 1
          errMessage = errMessage & ControlChars.NewLine & "Nodata under point " & drainID & "."
          GoTo ExitSub
        End If
      Else
        Dim sRasterFileName As String
        Dim sRasterPath As String
        'checking if this is the right raster in case more than 1 raster of the same type
        'are saved in same folder
        sRasterPath = pApLayer1.pWorkSpace.PathName
        sRasterFileName = CStr(dSupportingData.GetValueString("DATAPATH", ""))
        If Right(sRasterFileName, 1) = "\" Then sRasterFileName = Left(sRasterFileName, Len(sRasterFileName) - 1)
        If Right(sRasterPath, 1) = "\" Then sRasterPath = Left(sRasterPath, Len(sRasterPath) - 1)
        If Trim(UCase(sRasterFileName)) <> Trim(UCase(sRasterPath)) Then
          'no raster is found
          errorExists = 1
          errMessage = errMessage & ControlChars.NewLine & "No raster was found under point with DrainID " & drainID & "."
          GoTo ExitSub
        End If
        '==========================================
        Dim sTileFName As String
        ' Without HUCPOLYLAYER, sRasterPath stays the workspace path of the raster layer, and
        ' the raster is reopened from there.
        Dim pApHUCLayer As ApLayer = CType(dSupportingData.GetValue("HUCPOLYLAYER"), ApLayer)
        If pApHUCLayer IsNot Nothing Then
          Dim pHUCFClass As IFeatureClass = CType(pApHUCLayer.pLayer, IFeatureLayer).FeatureClass
          pApHUCLayer.Fields.UpdateFieldsIndex(pHUCFClass)
          Dim lNameFld As Integer = pHUCFClass.FindField("NAME")
          Dim pSFilter As ISpatialFilter = New SpatialFilter
          pSFilter.Geometry = CType(pInGeometry, IGeometry)
          pSFilter.GeometryField = "SHAPE"
          pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
          ' Finds the region polygons that contain the point. Their NAME field gives the tile
          ' name.
          pFCursort = pHUCFClass.Search(CType(pSFilter, IQueryFilter), False)
          Dim pTempFeat As IFeature = pFCursort.NextFeature
          If pTempFeat Is Nothing Then
            ' With no region found, text is added to MSG but the error flag is not set.
            errMessage = errMessage & " NO FEATURE FOUND"
            GoTo ExitSub
          Else
            ' When several regions intersect the point, the NAME read last is the one used.
            While Not pTempFeat Is Nothing
              sTileFName = CStr(pTempFeat.Value(lNameFld))
              pTempFeat = pFCursort.NextFeature
            End While
          End If
          If pFCursort IsNot Nothing Then
            Runtime.InteropServices.Marshal.ReleaseComObject(pFCursort)
            pFCursort = Nothing
          End If
          Dim sFolderPath As String = CStr(dSupportingData.GetValueString("GLOBALDATAPATH", ""))
          ' Guarantees one separator between the folder and the tile name. For example,
          ' "C:\Tiles" and "T1" give "C:\Tiles\T1".
          If sFolderPath <> "" Then sFolderPath = CStr(IIf(Right(sFolderPath, 1) = "\", sFolderPath, sFolderPath & "\"))
          sRasterPath = sFolderPath & sTileFName
        End If

        '========================================
        'open and identify from that raster tile file
        Dim pRasterDs As IRasterDataset = pUtils.OpenRasterDataset(pApLayer1.Name, sRasterPath, Nothing)
        Dim pIDentRasterLayer As IIdentify
        Dim pIdentRasterLyr As New RasterLayer
        ' pRasterDst now points to the tile layer, so unit conversion below reads the tile's
        ' dataset instead of the original layer.
        pRasterDst = CType(pIdentRasterLyr, ESRI.ArcGIS.Geodatabase.IGeoDataset)
        pIdentRasterLyr.CreateFromRaster(pRasterDs.CreateDefaultRaster())
        pIDentRasterLayer = CType(pIdentRasterLyr, IIdentify)
        pIdarr = pIDentRasterLayer.Identify(CType(pInGeometry, IGeometry))
        If Not pIdarr Is Nothing Then
          Dim pRIdentObj As IRasterIdentifyObj = CType(pIdarr.Element(0), IRasterIdentifyObj)
          If pRIdentObj.MapTip <> "NoData" Then
            strValue = pRIdentObj.MapTip

            GoTo CreateTheExtractValue
          Else
            errorExists = 1
            errMessage = errMessage & ControlChars.NewLine & "Nodata under point " & drainID & "."
            GoTo ExitSub
          End If
        Else
          errorExists = 1
          errMessage = errMessage & ControlChars.NewLine & "No raster has been found under point with DrainID " & drainID & "."
          GoTo ExitSub
        End If
      End If
CreateTheExtractValue:
      Dim lExtParams As New ExtractParams
      If strValue <> "" Then
        lConversion = 1
        lConstant = 1
        Dim sConvUnits As String = CStr(pCollection.GetValueString("UNITS", ""))
        lCollectionStep = 9
        ' pRasterDst is either the original raster layer or the tile layer, depending on where
        ' the value was found.
        If sConvUnits <> "" Then lExtParams.GetDatasetLinearUnitConv(pRasterDst, sConvUnits, lConstant, lConversion, sDatasetName, "")
      End If
      lCollectionStep = 12
      If IsNumeric(strValue) Then
        Dim dZ As Double = CDbl(strValue) * lConstant * lConversion
        If pCollection.GetValueString("EXPRESSION", "") <> "" Then
          Dim sTemp As String = CStr(pCollection.GetValueString("EXPRESSION", ""))
          If IsNumeric(sTemp) Then dZ = dZ + CDbl(sTemp)
        End If
        pApField.Value = CStr(dZ)
      Else
        pApField.Value = strValue
      End If
      lCollectionStep = 13
ExitSub:
      If errorExists <> 0 Then GetGlobalParameter = 1
      'End error handling
    Catch ex As Exception
      'Error message
      If errorExists = 0 Then

        If errMessage = "" Then
          errMessage = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & lCollectionStep & "."
        Else
          errMessage = errMessage & ControlChars.NewLine & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & lCollectionStep & "."
        End If
      End If
      GetGlobalParameter = 1
    Finally

      If sDatasetName <> "" Then
        errMessage = errMessage & ControlChars.NewLine & sDatasetName
      End If
      If pFCursor IsNot Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
        pFCursor = Nothing
      End If
      If pFCursort IsNot Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(pFCursort)
        pFCursort = Nothing
      End If
      If pQFilter IsNot Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(pQFilter)
        pQFilter = Nothing
      End If
      ' MSG is written back on every path, after the cursors and the filter are released.
      dSupportingData.SetValue(errMessage, "MSG")

    End Try
  End Function
End Class
