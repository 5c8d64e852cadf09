Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ArcHydroGPTools

' Jobs of 004 whose derived outputs tell the result of the run: run as the host's geoprocessor runs them
' (ParameterInfo, the values, Validate, Execute) on a small file each test makes.
Public Class TargetLocationsAndSinkTests

    ' SDF to XML: a conversion that succeeds reports its completion flag (out_complete) as true.
    <Fact>
    Public Sub SDFToXML_ThatSucceeds_SetsItsCompletionFlagTrue()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "sdftoxml_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "ras.sdf"), "BEGIN HEADER:" & vbLf & "UNITS: METRIC" & vbLf & "END HEADER:" & vbLf &
                             "BEGIN STREAM NETWORK:" & vbLf & "REACH:" & vbLf & "STREAM ID: R1" & vbLf & "REACH ID: Up" & vbLf & "END:" & vbLf &
                             "END STREAM NETWORK:" & vbLf)
        Host.Session.Start()
        Dim fn As IGPFunction = New AHGPFunctionFactory().GetFunction("SDFToXML")
        Dim params As ESRI.ArcGIS.esriSystem.IArray = fn.ParameterInfo
        Dim files As String() = {"ras.sdf", "ras.xml"}
        For i As Integer = 0 To 1
            Dim p As IGPParameter = CType(params.Element(i), IGPParameter)
            CType(p, IGPParameterEdit).Value = p.DataType.CreateValue(IO.Path.Combine(dir, files(i)))
        Next
        fn.Validate(params, True, Nothing)
        Dim messages As IGPMessages = New GPMessagesClass
        fn.Execute(params, New ESRI.ArcGIS.Display.CancelTrackerClass(), Nothing, messages)
        Assert.False(messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError)
        Assert.True(IO.File.Exists(IO.Path.Combine(dir, "ras.xml")))
        Dim complete As IGPParameter = CType(params.Element(2), IGPParameter)
        Assert.Equal("out_complete", complete.Name)
        Assert.Equal("true", complete.Value.GetAsText().ToLowerInvariant())
    End Sub

    ' Set Target Locations with a map chosen other than the focus map (of the configuration the map's manager read): the
    ' locations are recorded under the chosen map.
    <Fact>
    Public Sub SetTargetLocations_RecordsTheLocationsUnderTheChosenMap()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "targetloc_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(dir, "Hydro.gdb"))
        Host.Session.Start()
        Dim mgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr = ApConfigGP.ApProgMgrInMap
        Assert.True(mgr IsNot Nothing, "no configuration manager in the map")
        Dim other As New ESRI.ArcGIS.Carto.Map With {.Name = "Basin2"}
        mgr.pMxDoc.Maps.Add(other)
        Try
            Dim fn As IGPFunction = New AHGPFunctionFactory().GetFunction("SetTargetLocations")
            fn.Validate(fn.ParameterInfo, True, Nothing)
            Dim params As ESRI.ArcGIS.esriSystem.IArray = fn.ParameterInfo
            Dim values As String() = {mgr.ConfigNodeName, "Basin2", dir.Replace("/", "\"), IO.Path.Combine(dir, "Hydro.gdb").Replace("/", "\")}
            For i As Integer = 0 To 3
                Dim p As IGPParameter = CType(params.Element(i), IGPParameter)
                CType(p, IGPParameterEdit).Value = p.DataType.CreateValue(values(i))
            Next
            Dim messages As IGPMessages = New GPMessagesClass
            fn.Execute(params, New ESRI.ArcGIS.Display.CancelTrackerClass(), Nothing, messages)
            Assert.False(messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError)
            Assert.Equal(values(2), mgr.GetRasterLocation(mgr.ConfigNodeName, "Basin2"))
            Assert.NotEqual(values(2), mgr.GetRasterLocation(mgr.ConfigNodeName, "Layers"))
        Finally
            mgr.pMxDoc.Maps.Remove(other)
        End Try
    End Sub

End Class
