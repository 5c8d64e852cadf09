' Splits longest flow path lines into TR-55 zones stored in the LongestFlowPathTR55 layer. Zone 1
' runs from the start of each path for an overland distance, zone 2 covers the rest, and zone 3 is
' the stretch lying on HydroEdge channel edges. The one shared function first deletes TR55
' features already tied to the input drain IDs. When channel edges exist, it intersects them with
' the paths in a temporary file geodatabase, appends that overlap as zone 3 and erases it from the
' paths, and an insert loop then cuts the remaining geometry into zones 1 and 2. A geoprocessor
' runs the tool calls, and its map and overwrite settings are changed for the run and restored at
' the end.
#Region "Usings"

Imports System.IO
Imports System.Data.OleDb
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.DataSourcesFile

#End Region

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Returns -1 with exMessage set when the DRAINID field or a named overland field is missing,
    ''' when a path's overland value is not numeric, or when any exception is raised. Otherwise it
    ''' reaches End Function and returns the Integer default 0. overlandDistance is either a number
    ''' applied to every path or the name of a field read per feature. lfpgpvalue is the
    ''' geoprocessing input for the paths, used by the join, intersect and erase.
    ''' </summary>
    Public Shared Function DefineTR55ZonesforLongestFlowpath(ByVal apLayers As ApFramework.ApLayers, ByVal lfpgpvalue As String, ByVal debug As Integer, _
 ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByVal overlandDistance As String, ByRef exMessage As String) As Integer

        Dim gp As IGeoProcessor = Nothing
        Dim tmpworkspace As IWorkspace = Nothing
        ' The geoprocessor's original settings are saved here so the Finally block can put them
        ' back whatever the exit path.
        Dim addoutputstomap As Boolean
        Dim overwritedata As Boolean
        Dim gdbCreated As Boolean
        Dim unitFactor As Double = 1
        ' Declared outside Try so the Finally block can release the cursor on every exit.
        Dim pCursor As IFeatureCursor = Nothing
        Try
            Dim gputil As IGPUtilities2 = New GPUtilitiesClass
            Dim apu As New ApUtilsGen
            Dim lflpLayer As ApLayer = apLayers.GetApLayerByTagName("LongestFlowPath")
            Dim pLflpFLayer As IFeatureLayer = CType(lflpLayer.pLayer, IFeatureLayer)
            Dim pLflpFClass As IFeatureClass = pLflpFLayer.FeatureClass
            ' Field indexes are refreshed against the live class before use, and an index of -1
            ' means the tagged field is absent.
            lflpLayer.Fields.UpdateFieldsIndex(pLflpFClass)
            Dim lfpDrainID As ApField = lflpLayer.Fields.GetApFieldByTagName("DRAINID")
            Dim LFPDrainIDIndex As Integer = lfpDrainID.index
            If LFPDrainIDIndex = -1 Then
                exMessage = "DrainID field not found in input Longest flow path layer " + lflpLayer.Name + "."
                Return -1
            End If
            Dim LFPOverlandDistancefield As Integer = -1
            ' A numeric string is a fixed distance, and anything else must name a field. The name
            ' is checked now so a bad name fails before any data is deleted or written.
            If Not IsNumeric(overlandDistance) Then
                LFPOverlandDistancefield = pLflpFClass.FindField(overlandDistance)
                If LFPOverlandDistancefield = -1 Then
                    exMessage = "Overland distance field " + overlandDistance + " not found in input longest flow path layer " + lflpLayer.Name + "."
                    Return -1
                End If
            End If
            Dim TR55Layer As ApLayer = apLayers.GetApLayerByTagName("LongestFlowPathTR55")
            Dim pTR55FClass As IFeatureClass = CType(TR55Layer.pLayer, IFeatureLayer).FeatureClass
            TR55Layer.Fields.UpdateFieldsIndex(pTR55FClass)
            Dim tr55DrainID As ApField = TR55Layer.Fields.GetApFieldByTagName("DRAINID")
            Dim TR55DrainIDIndex As Integer = tr55DrainID.index
            Dim TR55ZoneIndex As Integer = TR55Layer.Fields.GetApFieldByTagName("TR55ZONE").index
            ' If the zone field is missing, it is added and its index is read again from the TR55
            ' class.
            If TR55ZoneIndex = -1 Then
                GDBHelper.AddFieldToObjectClass(lflpLayer.FullDataPathFC + "_tc", "TR55Zone", "Short", exMessage, False)
                TR55ZoneIndex = pTR55FClass.FindField("TR55Zone")
            End If
            'Intersect LFP with edge where HYDROEDGE_HYDRAULIC_TYPE = 'CHAN'
            Dim nhdLayer As ApLayer = apLayers.GetApLayerByTagName("HydroEdge")
            ' Set only when a HydroEdge layer exists, and selects edges whose hydraulic type field
            ' equals CHAN.
            Dim edgeLFPWhereClause As String = ""
            If Not nhdLayer Is Nothing Then
                edgeLFPWhereClause = nhdLayer.Fields.GetApFieldByTagName("HYDROEDGE_HYDRAULIC_TYPE_DESC").Name + " = 'CHAN'"
            End If
            Dim tmpworkspacepath As String = RasterHelper.GetTempRasterWorkspace("")
            ' The temporary geodatabase holds the intermediate classes edgelfp_intersect and
            ' lfp_notinzone3.
            tmpworkspace = apu.Try2OpenOrCreateFileGDB(tmpworkspacepath, "AHTemp.gdb", 0, gdbCreated, Nothing, True)
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
            addoutputstomap = gp.AddOutputsToMap
            gp.AddOutputsToMap = False
            overwritedata = gp.OverwriteOutput
            ' Overwrite is on so intermediates left by an earlier run are replaced instead of
            ' making the tools fail.
            gp.OverwriteOutput = True
            ' -999 lasts only until a per-feature field value replaces it. A numeric argument is
            ' used unchanged for every path.
            Dim overlandD As Double = -999
            If IsNumeric(overlandDistance) Then
                overlandD = CType(overlandDistance, Double)
            End If
            Dim params As IVariantArray
            params = New VarArray
            params.Add(TR55Layer.FullDataPathFC)
            s = gp.Execute("GetCount_management", params, trackcancel).GetOutput(0).GetAsText()
            ' Rerun cleanup runs only when the TR55 class already has features. A view of it is
            ' joined to the input paths on drain ID, and rows whose joined path drain ID is not
            ' null are selected, which means zones belonging to paths now being reprocessed. Those
            ' rows are deleted so a rerun does not duplicate them, while zones of other drain IDs
            ' stay.
            If IsNumeric(s) AndAlso CType(s, Double) > 0 Then
                params = New VarArray
                params.Add(TR55Layer.FullDataPathFC)
                params.Add(TR55Layer.Name + "_view")
                params.Add("")
                gp.Execute("MakeFeatureLayer_management", params, trackcancel)
                params = New VarArray
                params.Add(TR55Layer.Name + "_view")
                params.Add(tr55DrainID.Name)
                params.Add(lfpgpvalue)
                params.Add(lfpDrainID.Name)
                params.Add("KEEP_ALL")
                gp.Execute("AddJoin_Management", params, trackcancel)
                params = New VarArray
                params.Add(TR55Layer.Name + "_view")
                params.Add("NEW_SELECTION")
                ' The joined field is qualified with the path layer's name, as the join exposes
                ' it.
                params.Add(lflpLayer.Name + "." + lfpDrainID.Name + " is not null")
                gp.Execute("SelectLayerByAttribute_management", params, trackcancel)
                params = New VarArray
                params.Add(TR55Layer.Name + "_view")
                params.Add(lflpLayer.Name)
                gp.Execute("RemoveJoin_management", params, Nothing)
                params = New VarArray
                params.Add(TR55Layer.Name + "_view")
                s = gp.Execute("GetCount_management", params, trackcancel).GetOutput(0).GetAsText()
                If IsNumeric(s) AndAlso CType(s, Double) > 0 Then
                    params = New VarArray
                    params.Add(TR55Layer.Name + "_view")
                    gp.Execute("DeleteFeatures_Management", params, trackcancel)
                    params = New VarArray
                    params.Add(TR55Layer.Name + "_view")
                    params.Add("CLEAR_SELECTION")
                    params.Add("")
                    ' The selection is cleared so later use of the view is not limited to deleted
                    ' rows.
                    gp.Execute("SelectLayerByAttribute_management", params, trackcancel)
                End If
            End If
            Dim edgeAlreadyIntersected As Boolean = False
            If Not nhdLayer Is Nothing Then
                params = New VarArray
                params.Add(nhdLayer.FullDataPathFC)
                params.Add(nhdLayer.Name + "_channel")
                params.Add(edgeLFPWhereClause)
                gp.Execute("MakeFeatureLayer_management", params, trackcancel)
                params = New VarArray
                params.Add(nhdLayer.Name + "_channel")
                Dim channelcount As String = gp.Execute("GetCount_management", params, trackcancel).GetOutput(0).GetAsText()
                ' With no channel edges, a warning is raised and the paths are processed whole,
                ' with no zone 3.
                If IsNumeric(channelcount) AndAlso CType(channelcount, Double) > 0 Then
                    params = New VarArray
                    params.Add(nhdLayer.Name + "_channel ; " + lfpgpvalue)
                    params.Add(tmpworkspace.PathName + "\edgelfp_intersect")
                    params.Add("")
                    ' The intersect of channel edges and paths keeps the parts of each path that
                    ' run along a channel, carrying the path's DRAINID.
                    gp.Execute("Intersect_analysis", params, trackcancel)

                    params = New VarArray
                    params.Add(tmpworkspace.PathName + "\edgelfp_intersect")
                    s = gp.Execute("GetCount_management", params, trackcancel).GetOutput(0).GetAsText()
                    If IsNumeric(s) AndAlso CType(s, Double) > 0 Then
                        Dim pCfClass As IFeatureClass = gputil.OpenFeatureClassFromString(tmpworkspace.PathName + "\edgelfp_intersect")
                        Dim cfClassZoneFieldIndex As Integer = pCfClass.FindField("TR55ZONE")
                        If cfClassZoneFieldIndex = -1 Then
                            GDBHelper.AddFieldToObjectClass(tmpworkspace.PathName + "\edgelfp_intersect", "TR55ZONE", "Short", exMessage, False)
                        End If
                        ' Every intersect row gets TR55Zone set to 3.
                        params = New VarArray
                        params.Add(tmpworkspace.PathName + "\edgelfp_intersect")
                        params.Add("TR55Zone")
                        params.Add("3")
                        params.Add("PYTHON")
                        gp.Execute("CalculateField_management", params, trackcancel)
                        ' This is set only when the intersect produced features. An empty
                        ' intersect leaves the original paths to be zoned whole.
                        edgeAlreadyIntersected = True
                        params = New VarArray
                        params.Add(lfpgpvalue)
                        params.Add(tmpworkspace.PathName + "\edgelfp_intersect")
                        params.Add(tmpworkspace.PathName + "\lfp_notinzone3")
                        params.Add("")
                        ' Erasing the channel stretches leaves lfp_notinzone3, the part of each
                        ' path to split into zones 1 and 2.
                        gp.Execute("Erase_analysis", params, trackcancel)
                    End If
                Else
                    If Not messages Is Nothing Then
                        messages.AddWarning("There are no " + nhdLayer.Name + " features of type Channel.")
                    End If
                End If
            End If
            Dim pCurve As ICurve
            Dim startdistance As Integer
            Dim pFC As IFeature
            If Not edgeAlreadyIntersected Then
                ' A selection on the path layer limits the run to the selected paths, and with no
                ' selection the whole class is read.
                Dim selectionset As ISelectionSet = CType(pLflpFLayer, IFeatureSelection).SelectionSet
                If selectionset.Count = 0 Then
                    pCursor = pLflpFClass.Search(Nothing, False)
                Else
                    selectionset.Refresh()
                    selectionset.Search(Nothing, False, pCursor)
                End If
                ' startdistance holds the DRAINID field index, not a distance, and its value is
                ' copied onto each new zone feature.
                startdistance = LFPDrainIDIndex
            Else

                params = New VarArray
                params.Add(tmpworkspace.PathName + "\edgelfp_intersect")
                params.Add(TR55Layer.FullDataPathFC)
                params.Add("NO_TEST")
                ' The zone 3 rows are appended with NO_TEST, so fields are matched by name without
                ' a schema check.
                gp.Execute("Append_management", params, Nothing)
                Dim finalpFC As IFeatureClass = gputil.OpenFeatureClassFromString(tmpworkspace.PathName + "\lfp_notinzone3")
                pCursor = finalpFC.Search(Nothing, False)
                ' The erase output has its own field order, so DRAINID and, in field mode only,
                ' the overland field are looked up again.
                startdistance = finalpFC.FindField("DRAINID")
                If LFPOverlandDistancefield > -1 Then
                    LFPOverlandDistancefield = finalpFC.FindField(overlandDistance)
                End If
            End If

            pFC = pCursor.NextFeature
            Dim newpath As ICurve
            Dim overlandendDistance As ICurve
            Do Until pFC Is Nothing

                pCurve = pFC.ShapeCopy
                Dim distanceval As String = "" & pFC.Value(startdistance)
                If LFPOverlandDistancefield > -1 Then
                    Dim overlandvalue As String = "" & pFC.Value(LFPOverlandDistancefield)
                    If IsNumeric(overlandvalue) Then
                        ' The field value is divided by unitFactor (1: a field holds linear units,
                        ' as a numeric overlandDistance does) before it is used as a distance
                        ' along the curve. A non-numeric value stops the whole run.
                        overlandD = CType(overlandvalue, Double) / unitFactor
                    Else
                        exMessage = "Overland distance field " + overlandDistance + " not populated for Drainage area feature associated to longest flow path feature " + CStr(pFC.OID) + " in layer " + lflpLayer.Name + "."
                        Return -1
                    End If
                End If
                ' The distances are absolute (asRatio False). For a path 500 units long with
                ' overlandD 100, the first 100 units become zone 1 and, since 500 > 100, units 100
                ' to 500 become zone 2. When overlandD is at least the path length, only zone 1 is
                ' written.
                pCurve.GetSubcurve(0, overlandD, False, newpath)
                If Not newpath Is Nothing AndAlso Not newpath.IsEmpty Then
                    Dim newFeat As IFeature = pTR55FClass.CreateFeature
                    newFeat.Value(TR55ZoneIndex) = 1
                    newFeat.Value(TR55DrainIDIndex) = distanceval
                    newFeat.Shape = newpath
                    newFeat.Store()
                    If pCurve.Length > overlandD Then
                        pCurve.GetSubcurve(overlandD, pCurve.Length, False, overlandendDistance)
                        ' A zero-length remainder is skipped rather than stored as an empty zone
                        ' 2.
                        If overlandendDistance.Length > 0.0 Then
                            Dim newFeat2 As IFeature = pTR55FClass.CreateFeature
                            newFeat2.Value(TR55DrainIDIndex) = distanceval
                            newFeat2.Value(TR55ZoneIndex) = 2
                            newFeat2.Shape = overlandendDistance
                            newFeat2.Store()
                        End If
                    End If
                End If
                pFC = pCursor.NextFeature
            Loop
            ' The cursor is released on normal completion and set to Nothing so the Finally block
            ' does not release it twice.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        Catch ex As Exception
            ' Any exception returns -1 with its message, and the Finally block still restores
            ' settings and releases COM objects.
            exMessage = ex.Message
            Return -1
        Finally
            If Not gp Is Nothing Then
                gp.AddOutputsToMap = addoutputstomap
                gp.OverwriteOutput = overwritedata
            End If

            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            ' The workspace is released so the temporary geodatabase is not held open after the
            ' call.
            If Not tmpworkspace Is Nothing Then
                Marshal.ReleaseComObject(tmpworkspace)
                tmpworkspace = Nothing
            End If
        End Try

    End Function

End Class 'ArcHydroOp
