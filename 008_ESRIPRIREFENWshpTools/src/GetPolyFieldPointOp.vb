' Sets a parameter field's value from one attribute of the polygon features that intersect a point
' taken from the supporting data. Evaluate reads the running message and a progress manager from
' dSupportingData and checks the layer and field setup. It then projects the point into the
' polygon class's spatial reference when needed and copies the field from each intersecting
' polygon into pApField. Problems are added to the "MSG" entry, which is written back in Finally,
' and the return code is 1 on failure and 0 on success.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing


Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Carto

<ComClass(GetPolyFieldPointOp.ClassId, GetPolyFieldPointOp.InterfaceId, GetPolyFieldPointOp.EventsId), _
ProgId("ESRI.PRIREFEN.WSHPTools.GetPolyFieldPointOp")> _
Public Class GetPolyFieldPointOp
    Implements IWSHParamOp

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs and the ProgId fix the class's COM identity, so changing any of them breaks
    ''' lookups by clients that registered the old values.
    ''' </summary>
    Public Const ClassId As String = "10c2d3b7-0102-4145-94b9-dd87f752cf93"
    Public Const InterfaceId As String = "851026d4-0fea-4c1f-865c-20b6882265b5"
    Public Const EventsId As String = "d0609f09-6dd4-4c01-b1c9-33f397cc9775"
#End Region

#Region "class properties..."
    ''' <summary>
    ''' Reassigned from the "PROGMGR" supporting-data entry on every Evaluate call; only its pUtils
    ''' member is read.
    ''' </summary>
    Private pApProgMgr As ApProgworkMgr
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

#Region "class methods..."


    ''' <summary>
    ''' Needs dSupportingData with "MSG", "PROGMGR" and "PFEATURE" entries, since it is used before
    ''' any check. The raster, polygon and messages arguments are not read here.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim sMsg As String
        Dim sWorkspaceName As String
        Dim iRetval As Short
        Dim iLine As Short
        Dim pApLayers As ApLayers
        Dim pApWorkspace As ApWorkspace
        Dim bMustStop As Short
        Dim pCursor As IFeatureCursor

        Try
            ' iLine marks progress checkpoints (0, 1, 3, 4, 41, 42, 43) and is quoted in the
            ' exception message to show roughly where the failure happened.
            iLine = 0
            pApLayers = pApField.ApLayers
            iLine = 1

            iRetval = 0
            bMustStop = 0
            sMsg = CType(dSupportingData.GetValueString("MSG", ""), String)
            pApProgMgr = CType(dSupportingData.GetValue("PROGMGR"), ApProgworkMgr)

            pApWorkspace = pApProgMgr.pUtils
            iLine = 3

            'Only 1 polygon layer and 1 point layer...
            If pApField.ApLayers.Count <> 1 Then
                ' Accepts exactly one layer, or two layers when one of them has the tag
                ' "RelatedParams". For example, a count of 2 with no RelatedParams layer, or a
                ' count of 3, stops with this message.
                If Not ((pApField.ApLayers.Count = 2) And (Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing)) Then
                    bMustStop = 1
                    sMsg = sMsg & vbCrLf & "1 input layer is needed to get the value from a field in an underlying polygon."
                    GoTo ExitSub
                End If
            End If


            Dim pApLayer As ApLayer
            Dim sAppLTagName As String
            Dim sPolLayerName As String = ""
            ' Picks a feature layer whose tag is not RelatedParams, ignoring case and surrounding
            ' spaces; if several qualify, the last one in enumeration order wins.
            For Each pApLayer In pApField.ApLayers.Values
                sAppLTagName = pApLayer.TagName
                If Trim(UCase(sAppLTagName)) <> Trim(UCase("RelatedParams")) Then
                    If pApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                        sPolLayerName = sAppLTagName
                    End If
                End If
            Next pApLayer

            If sPolLayerName = "" Then
                bMustStop = 1
                sMsg = sMsg & vbCrLf & "1 input layer is needed for the polygon."
                GoTo ExitSub
            End If

            Dim pApPolLayer As ApLayer
            Dim pFeatLayer As IFeatureLayer
            Dim pFClass As IFeatureClass
            Dim pApPolField As ApField

            pApPolLayer = pApLayers.GetApLayerByTagName(sPolLayerName)

            If pApPolLayer Is Nothing Then
                bMustStop = 1
                sMsg = sMsg & vbCrLf & "Input Polygon Layer is not defined in the XML."
                GoTo ExitSub
            End If

            iLine = 4

            pFeatLayer = pApPolLayer.pLayer
            iLine = 41
            If pFeatLayer Is Nothing Then
                bMustStop = 1
                sMsg = sMsg & vbCrLf & "Input polygon feature class " & pApPolLayer.Name & " not found."
                GoTo ExitSub
            End If
            pFClass = pFeatLayer.FeatureClass
            iLine = 42
            pApPolLayer.Fields.UpdateFieldsIndex(pFClass)
            iLine = 43

            'Only 1 field...
            If pApPolLayer.Fields.Count <> 1 Then
                bMustStop = 1
                sMsg = sMsg & vbCrLf & "Only 1 field must be defined under the input Polygon Layer in the XML."
                GoTo ExitSub
            End If

            Dim iPolFilIdx As Integer
            ' Tries the field's Name first, then its AliasName; iPolFilIdx stays -1 if neither is
            ' found in the class.
            For Each pApPolField In pApPolLayer.Fields.Values
                sAppLTagName = pApPolField.Name
                iPolFilIdx = pFClass.FindField(pApPolField.Name)
                If iPolFilIdx < 0 Then
                    iPolFilIdx = pFClass.FindField(pApPolField.AliasName)
                End If
            Next pApPolField

            Dim pPoint As IPoint
            ' ShapeCopy returns a copy of the geometry, so projecting it below leaves the source
            ' feature's shape untouched. The cast assumes the feature's shape is a point.
            pPoint = CType(dSupportingData.GetValue("PFEATURE"), IFeature).ShapeCopy

            Dim pSrs, pPolSrs, pPointSrs As ISpatialReference
            Dim pGeoDataset As IGeoDataset
            pGeoDataset = CType(pFClass, IGeoDataset)
            pSrs = pPoint.SpatialReference
            pPolSrs = pGeoDataset.SpatialReference
            ' Projects only when both references are known and their names differ; two references
            ' with the same name are treated as identical.
            If Not pSrs Is Nothing And Not pPolSrs Is Nothing Then
                If pSrs.Name <> pPolSrs.Name Then
                    pPoint.Project(pPolSrs)
                End If
            End If

            'Related layers defined...Check the number of params..
            Dim pSpatialFilter As ISpatialFilter
            ' An intersects test also matches a point lying on a polygon boundary, so neighbouring
            ' polygons can both be returned.
            pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            pSpatialFilter.Geometry = pPoint
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pSpatialFilter.GeometryField = pFClass.ShapeFieldName
            pCursor = pFClass.Search(pSpatialFilter, False)

            Dim pFeat As IFeature
            pFeat = pCursor.NextFeature

            'There must be only one local watershed containing the outlet point..
            While Not pFeat Is Nothing
                pApField.Value = CStr(pFeat.Value(iPolFilIdx))
                pFeat = pCursor.NextFeature
            End While

' GoTo ExitSub lands here at the end of the Try block, so configuration errors skip the Catch,
' return 1, and reach the Finally only to save their message.
ExitSub:
            If bMustStop = 1 Then iRetval = 1
        Catch ex As Exception
            If bMustStop = 0 Then
                ' When no earlier message exists, the text names the local watershed; otherwise
                ' the error is appended on a new line.
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & iLine & "."
                Else
                    sMsg = sMsg & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & iLine & "."
                End If
            End If

            iRetval = 1

        Finally
            ' Runs on every path, including success, so the caller always gets the accumulated
            ' message back in "MSG".
            dSupportingData.SetValue(sMsg, "MSG")

            ' Releases the COM cursor explicitly so it does not hold geodatabase resources until
            ' garbage collection.
            If (Not pCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

        End Try

        ' Returns 1 after an exception or a configuration error, otherwise 0.
        Evaluate = iRetval
    End Function


    ''' <summary>
    ''' Nothing is assigned to the result, so it always returns the Short default of 0.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
        'Not being used for the moment...
    End Function

#End Region

End Class
