Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.PRIREFEN.ApFramework
' ApLayer.Try2AddThisLayer, which FindCandidateLayersInMap calls and no file defines.
Partial Public Class ApLayer

    ''' <summary>
    ''' Offers a map layer as a candidate when its kind fits the template's LayerType (AnyLayer
    ''' takes any known kind, FeatureLayerOrTable a feature layer, RasterLayerOrTable a raster
    ''' layer), keyed by the layer's name, as the table case of FindCandidateLayersInMap does. An
    ''' unbound template binds itself to the candidate whose base name is its Name and whose
    ''' workspace path equals its TargetLocation (case ignored).
    ''' </summary>
    Private Sub Try2AddThisLayer(ByVal pLayerIn As ILayer)
        Dim oApLayer As ApLayer
        Dim pDS As IDataset
        Dim iType As ApLayerType
        Dim bFits As Boolean
        If pLayerIn Is Nothing Then Exit Sub
        iType = GetLayerType(pLayerIn)
        Select Case intLayerType
            Case ApLayerType.AnyLayer
                bFits = (iType <> ApLayerType.Unknown)
            Case ApLayerType.FeatureLayerOrTable
                bFits = (iType = ApLayerType.FeatureLayer)
            Case ApLayerType.RasterLayerOrTable
                bFits = (iType = ApLayerType.RasterLayer)
            Case Else
                bFits = (iType = intLayerType)
        End Select
        If Not bFits Then Exit Sub

        pDS = TryCast(pLayerIn, IDataset)
        If pDS Is Nothing AndAlso TypeOf pLayerIn Is IFeatureLayer Then pDS = TryCast(CType(pLayerIn, IFeatureLayer).FeatureClass, IDataset)
        oApLayer = New ApLayer
        oApLayer.ForInput = Me.ForInput
        oApLayer.AliasName = pLayerIn.Name
        oApLayer.TagName = TagName
        oApLayer.LayerType = iType
        oApLayer.TargetDataset = ""
        If pDS IsNot Nothing AndAlso pLayerIn.Valid Then
            oApLayer.Name = pDS.Name
            oApLayer.TargetLocation = ApConfigWork.GetWorkspacePath(pDS.Workspace, Nothing, "")
            oApLayer.pWorkSpace = pDS.Workspace
        Else
            oApLayer.Name = pLayerIn.Name
        End If
        oApLayer.pLayer = pLayerIn
        cCandidateLayers.Add(oApLayer, oApLayer.AliasName)
        If Me.pLayer Is Nothing AndAlso ApConfigWork.HasSameBaseName(oApLayer.Name, sName) Then
            If UCase(oApLayer.TargetLocation) = UCase(Me.sTargetLocation) Then Me.pLayer = pLayerIn
        End If
    End Sub

End Class
End Namespace
