' Computes a watershed parameter whose value is the X coordinate of the point feature linked to a
' watershed, called by the parameter framework through the IWSHParamOp interface. Both public
' entry points find the point layer in the field's layer list and read a watershed ID from a
' feature held in dSupportingData. They then select the point whose DrainID equals that ID,
' optionally project it with a .prj file named in the field's additional parameters, and store the
' point's X in pApField.Value. Evaluate starts from LOCALFEATURE and falls back to MFEATURE, while
' GetGlobalParameter uses MFEATURE only. Each returns 0 on success or 1 on failure, and any error
' text is appended to the MSG entry of dSupportingData.
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesGDB

Imports System
Imports System.IO

Imports libStreamstatsDB

''' <summary>
''' Exposed to COM under the GUIDs below and this ProgId, and implements IWSHParamOp so the
''' framework can call Evaluate and GetGlobalParameter through that interface.
''' </summary>
<ComClass(PointXOp.ClassId, PointXOp.InterfaceId, PointXOp.EventsId), _
 ProgId("ESRI.PRIREFEN.WSHPTools.PointXOp")> _
Public Class PointXOp
    Implements ESRI.PRIREFEN.WshpTools.IWSHParamOp


#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "d94de70b-6cc7-43d6-bd45-1e3b68efec44"
    Public Const InterfaceId As String = "5c10a23e-294a-4278-a1b5-b2a2a1e3e895"
    Public Const EventsId As String = "52c48035-937b-4b09-990a-4424f4b0c956"
#End Region

    ''' <summary>
    ''' Progress manager read from the PROGMGR entry on every call. Because it is instance state,
    ''' each call overwrites the value left by the previous one, and only its pUtils member is read
    ''' here.
    ''' </summary>
    Dim pApProgmgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr

    'Register this function with the "Point Extract" field
    Public Function Evaluate(ByRef pApField As PRIREFEN.ApFramework.ApField, ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short
        Dim sMessage As String
        Dim iZ As Short
        Dim iErrorStatus As Short
        Dim sPrjFileName As String
        Dim pSRef As ISpatialReference
        Dim pCurrInputLayer As ApLayer
        Dim pFC As IFeatureCursor

        ' Step marker advanced as the method proceeds. The catch block reports it as "line=", so a
        ' failure after the HYDROID value was read shows "line= 6".
        Dim stp As Short = 0

        Try
            stp = 1

            'OK, assume success
            iZ = 0
            iErrorStatus = 0

            'Get the message from previous operation
            sMessage = dSupportingData.GetValueString("MSG")

            'Get the progress manager object
            pApProgmgr = CType(dSupportingData.GetValue("PROGMGR"), ApProgworkMgr)
            'Get the required utility objects class:
            Dim pAoUtils As Object
            pAoUtils = pApProgmgr.pUtils

            stp = 3
            'This operator requires that one input layer be present in the pApField object
            If pApField.ApLayers.Count = 1 OrElse (pApField.ApLayers.Count = 2 And Not IsNothing(pApField.ApLayers.GetApLayerByTagName("RelatedParams"))) Then
            Else
                ' Reached when the field has no layers, three or more layers, or two layers
                ' without a RelatedParams one. The GoTo leaves the Try, still runs Finally, and
                ' lands at FINISH where the message is saved.
                iErrorStatus = 1
                sMessage = sMessage & vbCrLf & "1 input layer is needed to extract the raster value at a point."
                GoTo FINISH
            End If

            Dim sLayerTagname As String = ""
            ' Picks the tag of a feature layer that is not RelatedParams, comparing
            ' case-insensitively after trimming. If several layers qualify, the last one
            ' enumerated wins. A field whose only layer is RelatedParams leaves the tag empty.
            For Each player As ApLayer In pApField.ApLayers.Values
                Dim sLayerTag As String = player.TagName
                If Trim(UCase(sLayerTag)) <> Trim(UCase("RelatedParams")) Then
                    If player.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                        sLayerTagname = (sLayerTag)
                    End If
                End If
            Next

            If sLayerTagname = "" Then
                iErrorStatus = 1
                sMessage = sMessage & vbCrLf & "1 input layer is needed for the point."
                GoTo FINISH
            End If

            'Get the point layer
            pCurrInputLayer = pApField.ApLayers.GetApLayerByTagName(sLayerTagname)
            If pCurrInputLayer Is Nothing Then
                iErrorStatus = 1
                sMessage = sMessage & vbCrLf & "Input Point Layer is not defined in the XML."
                GoTo FINISH
            End If

            Dim pPointFc As IFeatureClass
            ' The chosen ApLayer must wrap a feature layer. Its feature class is passed to the
            ' layer's Fields collection through UpdateFieldsIndex before any field lookup.
            pPointFc = CType(pCurrInputLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            pCurrInputLayer.Fields.UpdateFieldsIndex(pPointFc)
            Dim pApField3 As ApField = pCurrInputLayer.Fields.GetApFieldByTagName("DRAINID")
            Dim pPtFeature As IFeature

            stp = 5
            Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature

            'Use LOCALFEATURE from dSupportingData and its HYDROID attribute
            pFeature = dSupportingData.GetValue("LOCALFEATURE")

            'Get the HydroID value
            Dim valueIndex As Short = pFeature.Class.FindField("HYDROID")
            ' The watershed ID is taken from the HYDROID attribute of the LOCALFEATURE entry.
            ' FindField locates the column by name.
            Dim gpOID As Object = pFeature.Value(valueIndex)
            stp = 6

            Dim pqf As IQueryFilter = New QueryFilterClass
            ' The ID is concatenated without quotes, so a HydroID of 57 yields the filter DrainID
            ' = 57. The search is non-recycling, and only the first matching point is used.
            pqf.WhereClause = "DrainID = " & gpOID & ""
            pFC = pPointFc.Search(pqf, False)
            pPtFeature = pFC.NextFeature

            ' Fallback when no point matches the local feature's HydroID: the ID is taken from the
            ' MFEATURE entry instead.
            If pPtFeature Is Nothing Then
                'If point feature was not found for LOCALFEATURE, 
                'check MFEATURE for a DRAINID or HYDROID attribute
                Dim pFeature2 As ESRI.ArcGIS.Geodatabase.IFeature = dSupportingData.GetValue("MFEATURE")

                'Get the DrainID value
                valueIndex = pFeature2.Class.FindField("DRAINID")
                ' Prefers DRAINID on MFEATURE. HYDROID is used when DRAINID does not exist
                ' (FindField gives -1) or when it holds an empty or null value, which the "" &
                ' concatenation turns into an empty string.
                If valueIndex < 0 Then
                    valueIndex = pFeature2.Class.FindField("HYDROID")
                Else
                    gpOID = pFeature2.Value(valueIndex)
                    If "" & gpOID = "" Then
                        valueIndex = pFeature2.Class.FindField("HYDROID")
                    End If
                End If
                gpOID = pFeature2.Value(valueIndex)

                ' Fails when the field finally chosen is empty as well, for example when DRAINID
                ' is missing and HYDROID is null.
                If "" & gpOID = "" Then
                    iErrorStatus = 1
                    sMessage = sMessage & vbCrLf & "DrainID and HydroID fieldS are not populated for watershed with OID " & pFeature2.OID & "."
                    GoTo FINISH
                End If

                ' Releases the first cursor before pFC is reassigned, because Finally only
                ' releases whichever cursor pFC holds last.
                Call Marshal.ReleaseComObject(pFC)
                pqf = New QueryFilterClass
                pqf.WhereClause = "DrainID = " & gpOID & ""
                pFC = pPointFc.Search(pqf, False)
                pPtFeature = pFC.NextFeature
            End If

            ' Reached when neither ID matched a point. The message cites the last ID tried.
            If pPtFeature Is Nothing Then
                iErrorStatus = 1
                sMessage = sMessage & vbCrLf & "No corresponding " & pPointFc.AliasName & " point feature found for watershed " & gpOID & "."
                GoTo FINISH
            End If

            'Get the point location
            Dim pPoint As IPoint = New ESRI.ArcGIS.Geometry.Point
            ' ShapeCopy returns a copy of the geometry, so setting its spatial reference or
            ' projecting it leaves the stored feature unchanged.
            pPoint = pPtFeature.ShapeCopy

            Dim pSRefFactory As ISpatialReferenceFactory = New SpatialReferenceEnvironment

            'New code to use the configured output geodatabase spatial projection system to synchronize all projections:
            Dim pAdditonalParams As dCollection = pApField.GetAdditionalParams
            If IsNothing(pAdditonalParams) = False Then
                sPrjFileName = pAdditonalParams.GetValueString("PROJECTIONFILENAME")
            End If

            ' sPrjFileName stays empty when there are no additional parameters or no
            ' PROJECTIONFILENAME entry, and then no projection is done. A name that does not exist
            ' as given is tried relative to APPPATH: with APPPATH D:\Tools and name out.prj, the
            ' second try is D:\Tools\out.prj. If neither file exists, pSRef stays Nothing.
            If sPrjFileName <> "" Then
                '*** Note that sPrjFileName may represent a full path name 
                'Check against the Current Application drive if the path is does not exist:
                If ApConfigWork.DoesFileExist(sPrjFileName) = True Then
                    pSRef = pSRefFactory.CreateESRISpatialReferenceFromPRJFile(sPrjFileName)
                Else
                    Dim sAppPath As String
                    sAppPath = dSupportingData.GetValueString("APPPATH")
                    If ApConfigWork.DoesFileExist(sAppPath & "\" & sPrjFileName) = True Then
                        pSRef = pSRefFactory.CreateESRISpatialReferenceFromPRJFile(sAppPath & "\" & sPrjFileName)
                    End If
                End If
            End If

            Dim pGeoDataset As IGeoDataset = pPointFc
            ' Tags the copied point with the feature class's own spatial reference, so it carries
            ' the system it was stored in before any projection.
            pPoint.SpatialReference = pGeoDataset.SpatialReference

            Dim outPoint As IPoint = pPoint
            ' Without a resolved prj file, the X stays in the feature class's own coordinate
            ' system.
            If Not pSRef Is Nothing Then
                outPoint = GeometryHelper.projectGeo(CType(outPoint, ESRI.ArcGIS.Geometry.IGeometry2), pSRef)
            End If

            ' Only the X coordinate becomes the field's value; the Y is not used.
            pApField.Value = outPoint.X

            iZ = 0 'All Done... 

            'Error Handling
        Catch ex As Exception
            ' Validation failures leave through GoTo before reaching the catch, so here the
            ' exception text and step are appended. The wording differs depending on whether MSG
            ' was empty.
            If iErrorStatus = 0 Then

                If sMessage = "" Then
                    sMessage = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & stp & "."
                Else
                    sMessage = sMessage & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & stp & "."
                End If

            End If
            iZ = 1 'Error Condition...

        Finally
            If pFC Is Nothing = False Then
                Call Marshal.ReleaseComObject(pFC)
                pFC = Nothing
            End If
        End Try

FINISH:
        ' Reached after normal completion, after a caught exception, or from any GoTo, so MSG
        ' always receives the accumulated text. Any validation error forces the return value to 1.
        dSupportingData.SetValue(sMessage, "MSG")
        If iErrorStatus <> 0 Then iZ = 1
        Return iZ
    End Function
    ''' <summary>
    ''' Interface implementation that forwards its arguments unchanged to the public Evaluate.
    ''' </summary>
    Private Function IWSHParamOp_Evaluate(ByRef pApField As PRIREFEN.ApFramework.ApField, ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As PRIREFEN.ApFramework.dCollection = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short Implements ESRI.PRIREFEN.WshpTools.IWSHParamOp.Evaluate
        Return Me.Evaluate(pApField, pRaster, pZonalRaster, pPolygon, dSupportingData, messages)
    End Function

    'Register this function with the "Point Extract" field
    Public Function GetGlobalParameter(ByRef pApField As PRIREFEN.ApFramework.ApField, Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As PRIREFEN.ApFramework.dCollection = Nothing) As Short
        Dim sMessage As String
        Dim iZ As Short
        Dim iErrorStatus As Short
        Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pqf As IQueryFilter

        Dim stp As Short = 0

        Try
            stp = 1

            'OK, assume success
            iZ = 0
            iErrorStatus = 0

            'Get the message from previous operation
            sMessage = dSupportingData.GetValueString("MSG")

            stp = 2
            'Get the progress manager object
            pApProgmgr = CType(dSupportingData.GetValue("PROGMGR"), ApProgworkMgr)
            'Get the required utility objects class:
            Dim pAoUtils As Object
            pAoUtils = pApProgmgr.pUtils

            stp = 3
            'This operator requires that one input layer be present in the pApField object
            If pApField.ApLayers.Count = 1 OrElse (pApField.ApLayers.Count = 2 And Not IsNothing(pApField.ApLayers.GetApLayerByTagName("RelatedParams"))) Then
            Else
                ' Same layer rule as Evaluate: exactly one layer, or two layers where one is
                ' tagged RelatedParams.
                iErrorStatus = 1
                sMessage = sMessage & vbCrLf & "1 input layer is needed for the input point."
                GoTo FINISH
            End If

            Dim sLayerTagname As String = ""
            For Each player As ApLayer In pApField.ApLayers.Values
                Dim sLayerTag As String = player.TagName
                If Trim(UCase(sLayerTag)) <> Trim(UCase("RelatedParams")) Then
                    If player.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                        sLayerTagname = (sLayerTag)
                    End If
                End If
            Next

            If sLayerTagname = "" Then
                iErrorStatus = 1
                sMessage = sMessage & vbCrLf & "1 input layer is needed for the input point."
                GoTo FINISH
            End If

            'Get the point layer
            Dim pCurrInputLayer As ApLayer = pApField.ApLayers.GetApLayerByTagName(sLayerTagname)
            If pCurrInputLayer Is Nothing Then
                iErrorStatus = 1
                sMessage = sMessage & vbCrLf & "Point extraction cannot be performed. Input Point Layer is not defined in the XML."
                GoTo FINISH
            End If


            Dim pPointFc As IFeatureClass
            pPointFc = CType(pCurrInputLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            pCurrInputLayer.Fields.UpdateFieldsIndex(pPointFc)
            Dim pApField3 As ApField = pCurrInputLayer.Fields.GetApFieldByTagName("DRAINID")

            stp = 5
            'Use MFEATURE from dSupportingData if it has a DRAINID or HYDROID attribute
            Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature = dSupportingData.GetValue("MFEATURE")

            'Get the DrainID value
            Dim valueIndex As Short = pFeature.Class.FindField("DRAINID")
            ' Unlike Evaluate, only MFEATURE is used and no LOCALFEATURE lookup is made. DRAINID
            ' is preferred, and HYDROID replaces it when DRAINID is absent or holds an empty or
            ' null value.
            If valueIndex < 0 Then
                valueIndex = pFeature.Class.FindField("HYDROID")
            Else
                Dim gpOID As Object = pFeature.Value(valueIndex)
                If "" & gpOID = "" Then
                    valueIndex = pFeature.Class.FindField("HYDROID")
                End If
            End If
            Dim pOID As Object = pFeature.Value(valueIndex)


            ' Fails when the field finally chosen is empty or null, reporting the OID of the
            ' MFEATURE feature.
            If "" & pOID = "" Then
                iErrorStatus = 1
                sMessage = sMessage & vbCrLf & "DrainID and HydroID fieldS are not populated for watershed with OID " & pFeature.OID & "."
                GoTo FINISH
            End If

            stp = 6
            pqf = New QueryFilterClass
            ' Same unquoted filter as in Evaluate: an ID of 12 queries DrainID = 12, and the first
            ' returned point is taken.
            pqf.WhereClause = "DrainID = " & pOID & ""
            pFCursor = pPointFc.Search(pqf, False)
            Dim pPtFeature As IFeature = pFCursor.NextFeature

            If pPtFeature Is Nothing Then
                iErrorStatus = 1
                sMessage = sMessage & vbCrLf & "No corresponding watershed point found for watershed " & pOID & "."
                GoTo FINISH
            End If

            ' The cursor and filter are released as soon as the point is fetched and then set to
            ' Nothing. This keeps the Finally block from releasing them a second time.
            If pFCursor Is Nothing = False Then
                Call Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            If pqf Is Nothing = False Then
                Call Marshal.ReleaseComObject(pqf)
                pqf = Nothing
            End If

            stp = 7

            Dim pAdditonalParams As dCollection = pApField.GetAdditionalParams
            Dim sPrjFileName As String
            Dim pSRef As ISpatialReference

            'Get the point location
            Dim pPoint As IPoint = New ESRI.ArcGIS.Geometry.Point
            pPoint = pPtFeature.ShapeCopy
            Dim pSRefFactory As ISpatialReferenceFactory = New SpatialReferenceEnvironment

            'New code to use the configured output geodatabase spatial projection system to synchronize all projections:
            pAdditonalParams = pApField.GetAdditionalParams
            If IsNothing(pAdditonalParams) = False Then
                sPrjFileName = pAdditonalParams.GetValueString("PROJECTIONFILENAME")
            End If

            ' Same resolution as in Evaluate: the name is tried as given, then relative to
            ' APPPATH; otherwise no projection is applied.
            If sPrjFileName <> "" Then
                '*** Note that sPrjFileName may represent a full path name 
                'Check against the Current Application drive if the path is does not exist:
                If ApConfigWork.DoesFileExist(sPrjFileName) = True Then
                    pSRef = pSRefFactory.CreateESRISpatialReferenceFromPRJFile(sPrjFileName)
                Else
                    Dim sAppPath As String
                    sAppPath = dSupportingData.GetValueString("APPPATH")
                    If ApConfigWork.DoesFileExist(sAppPath & "\" & sPrjFileName) = True Then
                        pSRef = pSRefFactory.CreateESRISpatialReferenceFromPRJFile(sAppPath & "\" & sPrjFileName)
                    End If
                End If
            End If

            Dim pGeoDataset As IGeoDataset = pPointFc
            pPoint.SpatialReference = pGeoDataset.SpatialReference

            Dim outPoint As IPoint = pPoint
            If Not pSRef Is Nothing Then
                outPoint = GeometryHelper.projectGeo(CType(outPoint, ESRI.ArcGIS.Geometry.IGeometry2), pSRef)
            End If
            ' The X is stored in the projected system when a prj file was found, otherwise in the
            ' feature class's native system.
            pApField.Value = outPoint.X

            stp = 13

            iZ = 0 'All Done...

            'Error Handling
        Catch ex As Exception
            If iErrorStatus = 0 Then

                If sMessage = "" Then
                    sMessage = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & stp & "."
                Else
                    sMessage = sMessage & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & stp & "."
                End If

            End If
            iZ = 1 'Error Condition...
        Finally
            ' Releases the cursor and filter when a GoTo or an exception left before the early
            ' release above.
            If pFCursor Is Nothing = False Then
                Call Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            If pqf Is Nothing = False Then
                Call Marshal.ReleaseComObject(pqf)
                pqf = Nothing
            End If


            ' MSG is written in Finally here, so it is saved on every exit path, including each
            ' GoTo FINISH, because leaving a Try by GoTo still runs Finally.
            dSupportingData.SetValue(sMessage, "MSG")
        End Try

FINISH:
        ' Any validation failure turns the return value into 1; a return of 0 means pApField.Value
        ' was set.
        If iErrorStatus <> 0 Then iZ = 1
        Return iZ
    End Function
    ''' <summary>
    ''' Interface implementation that forwards its arguments unchanged to the public
    ''' GetGlobalParameter.
    ''' </summary>
    Private Function IWSHParamOp_GetGlobalParameter(ByRef pApField As PRIREFEN.ApFramework.ApField, Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As PRIREFEN.ApFramework.dCollection = Nothing) As Short Implements ESRI.PRIREFEN.WshpTools.IWSHParamOp.GetGlobalParameter
        Return Me.GetGlobalParameter(pApField, pRaster, pZonalRaster, pPolygon, dSupportingData)
    End Function
End Class
