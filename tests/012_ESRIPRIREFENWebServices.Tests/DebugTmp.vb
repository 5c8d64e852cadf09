Imports ESRI.PRIREFEN.ApFramework
Public Class DebugTmp
    <Fact>
    Public Sub Dbg()
        Dim t As New WebServicesTests
        Dim tool As New ESRI.PRIREFEN.WebServices.IXDEZODelineateTopo
        tool.OnCreate(ApConfigWork.pApp)
        Dim mgr As ApProgworkMgr = ApConfigWork.apProgMgr
        Dim sb As New Text.StringBuilder
        Dim cfg = ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName("")
        sb.AppendLine("cfg=" & cfg & " stream=" & ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName("StreamStats.xml"))
        Dim ws = mgr.GetSchemaWorkspace(cfg)
        sb.AppendLine("ws=" & If(ws Is Nothing, "nothing", ws.PathName))
        Try
            Dim ds = mgr.pUtils.GetDatasetByName(0, "", "", "Watershed", ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureClass, ws)
            sb.AppendLine("ds=" & If(ds Is Nothing, "nothing", "ok"))
        Catch ex As Exception
            sb.AppendLine(ex.ToString)
        End Try
        Dim lc As New ApLayers
        Dim l = lc.Create("Watershed", False, ApLayer.ApLayerType.FeatureLayerOrTable, ApLayer.ApLayerCreation.E_CanCreateOrAppend, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False)
        For Each n In {"HYDROID", "NAME"}
            Dim f = l.Fields.Create(n, ApField.ApFieldMustExist.E_Yes, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
            l.Fields.Add(f, f.TagName)
        Next
        l.Name = "Watershed" : l.TargetLocation = ws.PathName
        Try
            Dim ds2 = mgr.pUtils.GetDatasetByName(0, l.TargetLocation, l.TargetDataset, l.Name, ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureClass, Nothing)
            sb.AppendLine("ds2=" & If(ds2 Is Nothing, "nothing", CType(ds2, ESRI.ArcGIS.Geodatabase.IDataset).Name))
            Dim lp = mgr.pUtils.GetpLayerByDatasetName(mgr.pMap, CType(ds2, ESRI.ArcGIS.Geodatabase.IDataset).Name)
            sb.AppendLine("lp=" & If(lp Is Nothing, "nothing", lp.Name) & " map=" & mgr.pMap.LayerCount)
            sb.AppendLine("verify=" & mgr.VerifyOutput(l, Nothing, cfg, mgr.pUtils, "", ws))
            Dim msg As String = ""
            sb.AppendLine("fields=" & mgr.pUtils.AllFieldsOk(mgr.pApp, l, l.Fields, Nothing, msg) & " " & msg & " player=" & (l.pLayer Is Nothing))
        Catch ex As Exception
            sb.AppendLine(ex.ToString)
        End Try
        ApConfigBasic.ProgDebugLevel = 4
        Using ans As New DialogAnswerer()
            tool.OnClick()
            sb.AppendLine(String.Join(vbLf & "--" & vbLf, ans.Messages))
        End Using
        ApConfigBasic.ProgDebugLevel = 0
        IO.File.WriteAllText("/tmp/dbg.txt", sb.ToString)
    End Sub
End Class
