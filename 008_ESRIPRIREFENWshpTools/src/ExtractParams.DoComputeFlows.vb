' Two shared routines of ExtractParams drive per-feature hydrologic processing over layers looked
' up by tag in an ApLayers collection. doComputeFlows reads the global watersheds (GLOBALWSHD=1)
' from the layer's selection, or from the whole class when nothing is selected. It pairs each one
' with its local watershed and its outlet point through a shared DRAINID, and calls ComputeFlows
' once per watershed. doStreamstatsTracetoNetwork runs a raindrop trace from each batch point and
' writes the merged line, the path to the network and the intersection point into three output
' classes keyed by FEATUREID. Both routines first load configuration from the XMLCONFIG entry of
' htReturn, then store one result hashtable per processed feature in htReturn keyed by OID, and
' gather errors in exMessage instead of stopping.
Imports System
Imports System.Math
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Partial Public Class ExtractParams

#Region "  Generate Flowlines using EM module"


    ''' <summary>
    ''' Results come back through the ByRef htReturn, which gains one entry per processed global
    ''' watershed, keyed by its OID and holding the parameter hashtable passed to ComputeFlows; the
    ''' function itself returns Nothing. On entry htReturn may carry XMLCONFIG, the target location,
    ''' APREGIONSLAYERS and SAVEWSHGR. A failure for one watershed is appended to exMessage and the
    ''' loop moves on to the next.
    ''' </summary>
    Public Shared Function doComputeFlows(ByRef apLayers As ApLayers, ByVal m_ConfigNodeName As String, ByRef htReturn As Hashtable, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String, Optional ByVal pMap As ESRI.ArcGIS.Carto.IMap = Nothing, Optional ByRef sMessage As String = "") As Hashtable

        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pFeatureClass As IFeatureClass

        Dim pFeature As IFeature

        Dim pPointCursor As IFeatureCursor = Nothing
        Dim pPointFeatureClass As IFeatureClass
        Dim pPointFeature As IFeature
        Dim pSelFtrCls As IFeatureSelection
        Dim pSelSet As ISelectionSet
        Dim pQueryFilter As IQueryFilter = Nothing
        Dim sReturnMsg As String = ""
        Dim aLayerName As String = ""
        Dim pQueryFilter0 As IQueryFilter = Nothing
        Dim pQFilter2 As IQueryFilter = Nothing
        Dim sWhereClause As String = ""

        Dim apDrainID As ApField
        Dim inDrainID As Integer

        Try
            With apLayers
                Dim apLayer As ApLayer
                Dim apPointLayer As ApLayer
                Dim ipLayer As ILayer = Nothing
                Dim inStrmOID As Integer
                Dim inPointID As Integer
                Dim inOutletID As Integer

                '-------------------------
                ' create global watershed layer and featurecursor

                apLayer = .GetApLayerByTagName("GlobalWatershed")
                Dim pFeatLayer As IFeatureLayer = apLayer.pLayer
                pFeatureClass = pFeatLayer.FeatureClass
                ' Field indexes are refreshed against this feature class before any index is read,
                ' so the DRAINID index taken next matches the class's actual field order.
                apLayer.Fields.UpdateFieldsIndex(pFeatureClass)

                apDrainID = apLayer.Fields.GetApFieldByTagName("DRAINID")
                ' inDrainID holds a field index here; inside the watershed loop the same variable
                ' is reused to hold a global watershed OID.
                inDrainID = apDrainID.index

                ' create global watershed point layer and watershed point featurecursor
                apPointLayer = .GetApLayerByTagName("GlobalWatershedPoint")
                Dim pPointFeatureLayer As IFeatureLayer = apPointLayer.pLayer
                pPointFeatureClass = pPointFeatureLayer.FeatureClass
                apPointLayer.Fields.UpdateFieldsIndex(pPointFeatureClass)

                '-------------------------

                Dim apDrainIDOutlet As ApField = apPointLayer.Fields.GetApFieldByTagName("DRAINID")
                Dim inDrainIDOutlet As Integer = apDrainIDOutlet.index
                '----------------------------
                ' If no watersheds are selected pick up all watershed boundaries

                pSelFtrCls = pFeatLayer
                pSelSet = pSelFtrCls.SelectionSet
                ' An empty selection means every global watershed in the class is processed;
                ' otherwise only selected features that also pass GLOBALWSHD=1 are, so a selection
                ' holding only local watersheds leaves nothing to process.
                Dim iSelWshdCount As Integer = pSelSet.Count

                pQueryFilter0 = New QueryFilter
                pQueryFilter0.WhereClause = "GLOBALWSHD=1"
                If iSelWshdCount = 0 Then
                    pFeatureCursor = pFeatureClass.Search(pQueryFilter0, False)
                Else
                    pSelSet.Refresh()
                    pSelSet.Search(pQueryFilter0, False, pFeatureCursor)
                End If
                pFeature = pFeatureCursor.NextFeature

                If htReturn Is Nothing Then htReturn = New Hashtable
                Dim sXMLConfigure As String = ApConfigBasic.HashtableGetString(htReturn, "XMLCONFIG", "")
                ' A non-empty XMLCONFIG reinitialises the shared ApConfig before any
                ' config-dependent work; the node name passed in is applied only when the
                ' configuration has none set.
                If sXMLConfigure <> "" Then
                    ApConfig.initConfig(sXMLConfigure, False, "Ap", 0, "")
                End If
                If ApConfig.ConfigNodeName = "" Then
                    ApConfig.ConfigNodeName = m_ConfigNodeName
                End If
                ' getting the app names
                Dim sFinalLocation As String = ApConfigBasic.HashtableGetString(htReturn, ApConfigWork.K_TargetLocation, "")
                Dim pAPRegionsLayers As ApLayers = ApConfigBasic.HashtableGetValue(htReturn, "APREGIONSLAYERS", Nothing, True)
                Dim applicationNames As String = ApConfigBasic.HashtableGetString(htReturn, "GeoTransformationArea", "")

                ' Maps each global watershed OID to its DRAINID value. Reading the whole cursor up
                ' front lets it be released before the per-watershed searches, which reuse
                ' pFeatureCursor.
                Dim htDrainID As New Hashtable
                ' save the drainid before watershed processed
                While Not pFeature Is Nothing
                    ApConfigBasic.HashtableAddValue(htDrainID, pFeature.OID, pFeature.Value(inDrainID), False)
                    pFeature = pFeatureCursor.NextFeature
                End While
                If Not pFeatureCursor Is Nothing Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                End If
                ' give a warning rather then a error when there is no watershed boundary in database
                If htDrainID.Count = 0 Then
                    If Not messages Is Nothing Then messages.AddWarning("There are no valid global watershed features to process.")
                Else
                    If Not messages Is Nothing Then messages.AddMessage("Computing flows for " & htDrainID.Count & " global watershed(s).")
                End If
                ' saving the geographic area boundaries
                '--------------------------
                Dim bSavewshgr As Boolean = False
                Dim sSaveGeogDir As String = ""
                ' With SAVEWSHGR set to 1, the save folder is a sibling of the watershed workspace
                ' named Temp plus the workspace name without its extension, e.g. C:\data\Basin.gdb
                ' gives C:\data\TempBasin. If that folder does not exist the path is blanked, but
                ' SAVEWSHGR is still passed on to ComputeFlows.
                If ApConfigBasic.HashtableGetString(htReturn, "SAVEWSHGR", "") = "1" Then
                    bSavewshgr = True
                    sSaveGeogDir = CType(pFeatureClass, IDataset).Workspace.PathName
                    Dim sTempgdbName As String = "Temp" & IO.Path.GetFileNameWithoutExtension(sSaveGeogDir)
                    sSaveGeogDir = IO.Path.GetDirectoryName(sSaveGeogDir) & "\" & sTempgdbName
                    If Not IO.Directory.Exists(sSaveGeogDir) Then
                        sSaveGeogDir = ""
                    End If
                End If
                '------------------------------
                ' tranverse each watershed selected
                For Each inDrainID0 As Integer In htDrainID.Keys
                    ' Keys are global watershed OIDs; the DRAINID looked up from htDrainID ties
                    ' each global polygon to its local polygon and its outlet point. Hashtable key
                    ' order is not the order in which the features were read.
                    inDrainID = inDrainID0
                    Try
                        ' A fresh parameter table per watershed carries the point layer name,
                        ' configuration, target layers and location to ComputeFlows, and
                        ' afterwards holds that call's results, including RETURNMSG.
                        Dim htParams2 As New Hashtable
                        ApConfigBasic.HashtableAddValue(htParams2, "GlobalWatershedPoint", apPointLayer.Name, False)
                        ApConfigBasic.HashtableAddValue(htParams2, "XMLCONFIG", sXMLConfigure, False)
                        ApConfigBasic.HashtableAddValue(htParams2, "TARGETLAYERS", apLayers, False)
                        ApConfigBasic.HashtableAddValue(htParams2, ApConfigWork.K_TargetLocation, sFinalLocation, False)
                        ApConfigBasic.HashtableAddValue(htParams2, "GeoTransformationArea", True, False)
                        'If there is any census tract layer to make attribute join
                        If Not pAPRegionsLayers Is Nothing AndAlso pAPRegionsLayers.Keys.Count > 0 Then ApConfigBasic.HashtableAddValue(htParams2, "APREGIONSLAYERS", pAPRegionsLayers, True)
                        If bSavewshgr Then
                            ApConfigBasic.HashtableAddValue(htParams2, "SAVEWSHGR", "1", True)
                        End If
                        ' Defaults to the global watershed's own OID, which is what ComputeFlows
                        ' gets when no local watershed shares its DRAINID.
                        inStrmOID = inDrainID

                        pQFilter2 = New QueryFilter
                        ' Looks for the local (GLOBALWSHD=0) polygon with the same DRAINID; if
                        ' several match, only the first returned is used. A key with no integer
                        ' value falls back to 0 in the query.
                        pQFilter2.WhereClause = "GLOBALWSHD=0" & " AND DRAINID=" & ApConfigBasic.HashtableGetInteger(htDrainID, inDrainID, 0)
                        pFeatureCursor = pFeatureClass.Search(pQFilter2, False)
                        pFeature = pFeatureCursor.NextFeature
                        If Not pFeature Is Nothing Then
                            inStrmOID = pFeature.OID
                        End If
                        If Not pFeatureCursor Is Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                            pFeatureCursor = Nothing
                        End If

                        ' pointOIDs should be consistent with watershed drainageID
                        pQueryFilter = New QueryFilter
                        ' The outlet is the first point whose DRAINID equals the watershed's; its
                        ' OID is handed to ComputeFlows as PNTOID.
                        pQueryFilter.WhereClause = "DRAINID=" & ApConfigBasic.HashtableGetInteger(htDrainID, inDrainID, 0)
                        pPointCursor = pPointFeatureClass.Search(pQueryFilter, False)
                        pPointFeature = pPointCursor.NextFeature

                        ' give a waning rather then a error when there is no outlet for current base stream
                        If Not pPointFeature Is Nothing Then
                            inOutletID = pPointFeature.OID
                            ApConfigBasic.HashtableAddValue(htParams2, "PNTOID", inOutletID, False)
                            ' ComputeFlows receives the local watershed OID as the stream OID and
                            ' the global watershed OID as the drain ID, together with the save
                            ' folder, which may be blank.
                            ComputeFlows(pMap, inStrmOID, inDrainID, apLayer.Name, htParams2, messages, sMessage, sSaveGeogDir)

                            Dim sReturnMsg2 As String = ApConfigBasic.HashtableGetString(htParams2, "RETURNMSG", "")
                            ' Return messages are joined with newlines, with no leading newline
                            ' before the first one.
                            If sReturnMsg = "" Then
                                sReturnMsg = sReturnMsg2
                            Else
                                sReturnMsg = sReturnMsg & ControlChars.NewLine & sReturnMsg2
                            End If
                            ' htParams2 is stored only when an outlet was found, so a watershed
                            ' without a point has no entry in htReturn.
                            ApConfigBasic.HashtableAddValue(htReturn, inDrainID, htParams2, False)
                        Else
                            ' A missing outlet raises no exception; it is recorded in exMessage
                            ' with the where clause that found nothing, e.g. "Query DRAINID=12
                            ' does not return any point."
                            If exMessage = "" Then
                                exMessage = "Query " & pQueryFilter.WhereClause & " does not return any point."
                            Else
                                exMessage = exMessage & ControlChars.NewLine & "Query " & pQueryFilter.WhereClause & " does not return any point."
                            End If
                        End If

                    Catch ex As Exception
                        ' An exception for one watershed is appended to exMessage and the loop
                        ' continues with the next key.
                        If exMessage = "" Then
                            exMessage = ex.ToString
                        Else
                            exMessage = exMessage & ControlChars.NewLine & ex.ToString
                        End If
                    Finally
                        ' Each COM object is released and then set to Nothing, so the outer
                        ' Finally, which checks some of the same variables, does not release it a
                        ' second time.
                        If Not pQueryFilter Is Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)
                            pQueryFilter = Nothing
                        End If
                        If Not pPointCursor Is Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(pPointCursor)
                            pPointCursor = Nothing
                        End If
                        If Not pFeatureCursor Is Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                            pFeatureCursor = Nothing
                        End If
                        If Not pQFilter2 Is Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(pQFilter2)
                            pQFilter2 = Nothing
                        End If

                    End Try

                Next
            End With
        Catch ex As Exception
            ' An error outside the per-watershed loop, such as a layer or DRAINID field that
            ' cannot be found, replaces any text already in exMessage rather than appending to it.
            exMessage = ex.ToString
        Finally
            If Not pFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pPointCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pPointCursor)
                pPointCursor = Nothing
            End If
            If Not pQueryFilter0 Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter0)
                pQueryFilter0 = Nothing
            End If
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Traces every batch point, or only the selected ones, with ArcHydroOp.doRaindropTrace and
    ''' saves three of the trace's outputs. htReturn receives one trace result table per point,
    ''' keyed by point OID, and supplies the XMLCONFIG, GeoTransformationArea and NetworkName
    ''' entries. There is no Return statement, so the function value is Nothing.
    ''' </summary>
    Public Shared Function doStreamstatsTracetoNetwork(ByRef apLayers As ApLayers, ByVal m_ConfigNodeName As String, ByRef htReturn As Hashtable, ByVal intdir As Integer, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String, Optional ByVal pMap As ESRI.ArcGIS.Carto.IMap = Nothing, Optional ByVal pMapNet As ESRI.ArcGIS.Carto.IMap = Nothing) As Hashtable


        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim sReturnMsg As String = ""
        Try
            Dim apLayer As ApLayer
            Dim pFeatureClass As IFeatureClass
            Dim pFeature As IFeature

            Dim pInlineFeatureClass As IFeatureClass = CType(apLayers.GetApLayerByTagName("Line3D").pLayer, IFeatureLayer).FeatureClass
            ' FindField returns -1 when the class has no FEATUREID field.
            Dim inFeaturID1 As Integer = pInlineFeatureClass.FindField("FEATUREID")
            Dim pInline As IPolyline
            Dim pPathToNetworkFeatureClass As IFeatureClass = CType(apLayers.GetApLayerByTagName("PathtoNetwork3d").pLayer, IFeatureLayer).FeatureClass
            Dim inPathFeaturID As Integer = pPathToNetworkFeatureClass.FindField("FEATUREID")
            Dim pIntersectPointFeatureClass As IFeatureClass = CType(apLayers.GetApLayerByTagName("IntersectPoint").pLayer, IFeatureLayer).FeatureClass
            Dim pIntersectPoint As IPoint
            Dim inInterFeaturID As Integer = pIntersectPointFeatureClass.FindField("FEATUREID")

            apLayer = apLayers.GetApLayerByTagName("BatchPoint")
            Dim pPointFeatureLayer As IFeatureLayer = apLayer.pLayer
            pFeatureClass = pPointFeatureLayer.FeatureClass
            apLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            Dim apHYDROID As ApField = apLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim inHydroID As Integer = apHYDROID.index

            Dim pSelSet As ISelectionSet = CType(pPointFeatureLayer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectionSet

            ' With no selection on the batch point layer, every point in its class is traced.
            If pSelSet.Count = 0 Then
                pFeatureCursor = pFeatureClass.Search(Nothing, False)
            Else
                pSelSet.Refresh()
                pSelSet.Search(Nothing, False, pFeatureCursor)
            End If
            pFeature = pFeatureCursor.NextFeature
            If htReturn Is Nothing Then htReturn = New Hashtable

            Dim sXMLConfigure As String = ApConfigBasic.HashtableGetString(htReturn, "XMLCONFIG", "")
            If sXMLConfigure <> "" Then
                ApConfig.initConfig(sXMLConfigure, False, "Ap", 0, "")
            End If
            If ApConfig.ConfigNodeName = "" Then
                ApConfig.ConfigNodeName = m_ConfigNodeName
            End If
            Dim sApplicationName As String = ApConfigBasic.HashtableGetString(htReturn, "GeoTransformationArea", "")
            Dim sNetworkName As String = ApConfigBasic.HashtableGetString(htReturn, "NetworkName", "")
            While Not pFeature Is Nothing
                Try
                    Dim pValue As Object = Nothing
                    ' The output key is the point's HYDROID when that field exists and holds a
                    ' number, otherwise the point's OID; e.g. a HYDROID of 1234 gives
                    ' FEATUREID=1234, while a null HYDROID on OID 57 gives FEATUREID=57.
                    If inHydroID > -1 Then
                        pValue = pFeature.Value(inHydroID)
                    End If

                    If Not IsNumeric(pValue) Then
                        pValue = pFeature.OID
                    End If

                    ' This per-point parameter table goes into the trace, which hands back the
                    ' table whose MERGEDLINE, PATHTONETWORK, INTERSECTPOINT and RETURNMSG entries
                    ' are read below.
                    Dim ht As New Hashtable
                    ApConfigBasic.HashtableAddValue(ht, "GlobalWatershedPoint", apLayer.Name, False)
                    ApConfigBasic.HashtableAddValue(ht, "XMLCONFIG", sXMLConfigure, False)
                    ApConfigBasic.HashtableAddValue(ht, "TARGETLAYERS", apLayers, False)
                    ApConfigBasic.HashtableAddValue(ht, "GeoTransformationArea", sApplicationName, True)
                    ApConfigBasic.HashtableAddValue(ht, "NetworkName", sNetworkName, True)

                    ' ht is replaced by the table the trace returns, so later lookups read the
                    ' trace's outputs.
                    ht = ArcHydroOp.doRaindropTrace(CType(pFeature.ShapeCopy, ESRI.ArcGIS.Geometry.IPoint), pMap, True, ht, Nothing, messages, "")
                    'export this merged line
                    Dim pQFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter = New QueryFilter
                    ' The same FEATUREID filter serves all three output classes, both for counting
                    ' and for deleting old rows.
                    pQFilter.WhereClause = "FEATUREID=" & pValue
                    Try
                        pInline = ApConfigBasic.HashtableGetValue(ht, "MERGEDLINE", Nothing, True)
                        ' Rows with the same FEATUREID are deleted before the new row is created,
                        ' so tracing a point again replaces its earlier output instead of adding a
                        ' duplicate.
                        If pInlineFeatureClass.FeatureCount(pQFilter) > 0 Then
                            CType(pInlineFeatureClass, ITable).DeleteSearchedRows(pQFilter)
                        End If
                        Dim pIFeatureInline As IFeature = pInlineFeatureClass.CreateFeature()
                        pIFeatureInline.Value(inFeaturID1) = pValue
                        pIFeatureInline.Shape = pInline
                        pIFeatureInline.Store()
                    Catch ex As Exception
                        ' Each output has its own Try, so a failure writing one of them is
                        ' reported as a warning and the other two are still written.
                        If Not messages Is Nothing Then messages.AddWarning(ex.ToString)
                    End Try
                    'export this pline to the network
                    Try
                        pInline = ApConfigBasic.HashtableGetValue(ht, "PATHTONETWORK", Nothing, True)
                        If pPathToNetworkFeatureClass.FeatureCount(pQFilter) > 0 Then
                            CType(pPathToNetworkFeatureClass, ITable).DeleteSearchedRows(pQFilter)
                        End If
                        Dim pIFeatureInline As IFeature = pPathToNetworkFeatureClass.CreateFeature()
                        pIFeatureInline.Value(inPathFeaturID) = pValue
                        pIFeatureInline.Shape = pInline
                        pIFeatureInline.Store()
                    Catch ex As Exception
                        If Not messages Is Nothing Then messages.AddWarning(ex.ToString)
                    End Try
                    'export this point to network
                    Try
                        ' The intersection point is saved the same way as the two lines: delete by
                        ' FEATUREID, then create, set the key and shape, and store.
                        pIntersectPoint = ApConfigBasic.HashtableGetValue(ht, "INTERSECTPOINT", Nothing, True)
                        If pIntersectPointFeatureClass.FeatureCount(pQFilter) > 0 Then
                            CType(pIntersectPointFeatureClass, ITable).DeleteSearchedRows(pQFilter)
                        End If
                        Dim CIFeatureIp As IFeature = pIntersectPointFeatureClass.CreateFeature()
                        CIFeatureIp.Value(inInterFeaturID) = pValue
                        CIFeatureIp.Shape = pIntersectPoint
                        CIFeatureIp.Store()
                    Catch ex As Exception
                        If Not messages Is Nothing Then messages.AddWarning(ex.ToString)
                    End Try
                    ' Return messages from all traced points are joined with newlines, with no
                    ' leading newline before the first.
                    Dim sReturnMsg2 As String = ApConfigBasic.HashtableGetString(ht, "RETURNMSG", "")
                    If sReturnMsg = "" Then
                        sReturnMsg = sReturnMsg2
                    Else
                        sReturnMsg = sReturnMsg & ControlChars.NewLine & sReturnMsg2
                    End If
                    ' The result is stored under the batch point's OID, not the FEATUREID value
                    ' used in the output classes.
                    ApConfigBasic.HashtableAddValue(htReturn, pFeature.OID, ht, False)
                Catch ex As Exception
                    ' An error for one point is appended to exMessage and tracing continues with
                    ' the next point.
                    If exMessage = "" Then
                        exMessage = ex.ToString
                    Else
                        exMessage = exMessage & ControlChars.NewLine & ex.ToString
                    End If
                End Try
                ' The cursor advances outside the per-point Try, so a point that throws still
                ' moves the loop forward.
                pFeature = pFeatureCursor.NextFeature
            End While
        Catch ex As Exception
            ' An error outside the per-point loop, such as a layer tag that cannot be found,
            ' replaces any text already in exMessage.
            exMessage = ex.ToString
        Finally
            If Not pFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try

    End Function

#End Region

End Class
