' Sets the flow-direction field of HydroEdge features from the PreferentialLink features they lie
' within, by running a chain of geoprocessing tools against a scratch file geodatabase. A
' one-to-many spatial join pairs each edge with every link that contains it. A frequency table
' then counts how many links each edge HydroID matched. Edges matched once are written directly,
' while edges matched more than once first pass through a greedy pass that keeps one pairing per
' edge and per link. An edge whose DrainID equals the link's FeatureID1 gets 2, one whose DrainID
' equals FeatureID2 gets 1; with the group option the group direction and group link fields are
' written as well. Intermediate layers use fixed names and are deleted at the end, and the
' geoprocessor's output settings are put back whatever the outcome.
Imports System
Imports System.Collections
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.FileIO
Imports ApUniqueIDMgr

Imports SDF2XML.SdfConvertArg

Partial Public Class ArcHydroOp

#Region "Edit Edge"

    ''' <summary>
    ''' Expects apLayers to resolve the tags "HydroEdge" and "PreferentialLink", with a FLOWDIR
    ''' field on HydroEdge and, when bforGroup is True, GROUPFDR and GROUPLINK fields on both
    ''' layers. Returns a fixed success sentence, or on any exception the exception text, which is
    ''' also written to exMessage. messages may be Nothing; every progress message is guarded. Every
    ''' tool call passes trackcancel except the clean-up deletes and the join removal, which pass
    ''' Nothing.
    ''' </summary>
    Public Shared Function SetFlowDirectionUsingPreferentialLink(ByVal apLayers As ESRI.PRIREFEN.ApFramework.ApLayers, bforGroup As Boolean, debug As Integer, ByRef trackcancel As ITrackCancel, _
            ByRef messages As IGPMessages, ByRef exMessage As String) As String

        Dim gpUtilities2 As IGPUtilities2
        Dim pCursor As IFeatureCursor = Nothing
        Dim gp As IGeoProcessor
        Dim result As IGeoProcessorResult
        Dim returnMessages As String
        Dim addOutput As Boolean
        Dim overwriteOutput As Boolean
        Dim variantAry As IVariantArray

        Dim ApUtils As ApFramework.ApUtilsGen

        Dim pFC As IFeatureClass
        Dim pApLayerHydroEdge As ApLayer
        Dim pApFieldFlowDir As ApField
        Dim pApFieldGroupFDR As ApField
        Dim pApFieldGroupLink As ApField
        Dim pApLayerHydroEdgeLink As ApLayer
        Dim pApFieldGroupFDRLink As ApField
        Dim pApFieldGroupLinkLink As ApField
        Dim edgeLinkCount As Long
        Dim fromQuery As String
        Dim gdb As IWorkspace
        Dim gdbFound As Boolean
        Dim gdbPath As String
        Dim errorMessages As String

        Dim pFeature As IFeature
        ' These two tables record which edge HydroID values and which joined-link HydroID_1 values
        ' have already been given EdgeOK = 1 in the duplicate pass. Key and value are the same
        ' object, so only ContainsKey matters.
        Dim dictFeatureID1 As Hashtable = New Hashtable
        Dim dictFeatureID2 As Hashtable = New Hashtable
        Dim fID1 As Object
        Dim fID2 As Object

        ' Despite their names, the first two indexes are set to the HydroID and HydroID_1 fields
        ' of edgeduplicate, not to FeatureID1 and FeatureID2.
        Dim featureID1FieldIndex As Integer
        Dim featureID2FieldIndex As Integer
        Dim EdgeOKFieldIndex As Integer

        Try
            gpUtilities2 = New GPUtilities
            ApUtils = New ApFramework.ApUtilsGen
            gp = New GeoProcessor

            ' The caller's geoprocessor settings are captured here so the Finally block can
            ' restore them after this method changes both.
            addOutput = gp.AddOutputsToMap
            overwriteOutput = gp.OverwriteOutput

            pApLayerHydroEdge = apLayers.GetApLayerByTagName("HydroEdge")
            Dim pFLayer As IFeatureLayer = pApLayerHydroEdge.pLayer
            Dim pFCHydroEdge As IFeatureClass = pFLayer.FeatureClass
            pApFieldFlowDir = pApLayerHydroEdge.Fields.GetApFieldByTagName("FLOWDIR")
            ' The group fields are looked up only in group mode; otherwise they stay Nothing, and
            ' every later use of them sits inside a bforGroup check.
            If bforGroup Then
                pApFieldGroupFDR = pApLayerHydroEdge.Fields.GetApFieldByTagName("GROUPFDR")
                pApFieldGroupLink = pApLayerHydroEdge.Fields.GetApFieldByTagName("GROUPLINK")
            End If

            pApLayerHydroEdgeLink = apLayers.GetApLayerByTagName("PreferentialLink")
            If bforGroup Then
                pApFieldGroupFDRLink = pApLayerHydroEdgeLink.Fields.GetApFieldByTagName("GROUPFDR")
                pApFieldGroupLinkLink = pApLayerHydroEdgeLink.Fields.GetApFieldByTagName("GROUPLINK")
            End If

            gpUtilities2 = New GPUtilities
            ApUtils = New ApFramework.ApUtilsGen

            Dim workspace As String
            Dim gdbsuffix As String

            ' The scratch geodatabase goes under the temporary raster workspace. Its name is built
            ' from the suffix AHTempLink by GetUniqueDirName and then opened or created.
            workspace = RasterHelper.GetTempRasterWorkspace("")
            gdbsuffix = "AHTempLink"

            Dim gp_name As String
            gp_name = ApConfig.GetUniqueDirName(workspace, gdbsuffix, gdbPath, ".gdb", False, 10000)
            gdb = ApUtils.Try2OpenOrCreateFileGDB(workspace, gp_name, 0, gdbFound, Nothing, True)

            ' gdbPath is rebuilt from the opened workspace and given a trailing backslash, because
            ' every output below is formed by appending a bare table name such as
            ' "edgelink_spatialjoin" to it.
            gdbPath = gdb.PathName
            If Not gdbPath.EndsWith("\") Then gdbPath &= "\"

            ' This counts selected HydroEdge features, not links. When some are selected, the
            ' layer name is passed to the tools so they work only on the selection; when none are,
            ' the full feature class path is passed so all features are used. The same choice is
            ' repeated for _ML2, _ML3 and _ML4.
            edgeLinkCount = CType(pFLayer, IFeatureSelection).SelectionSet.Count
            'update edge link
            gp.AddOutputsToMap = False
            ' Overwriting is switched on because every intermediate output and layer uses a fixed
            ' name, so a leftover from an earlier run does not make a tool fail.
            gp.OverwriteOutput = True

            '1. select HydroEdge to a feature layer
            variantAry = New VarArray
            If edgeLinkCount > 0 Then
                variantAry.Add(pApLayerHydroEdge.Name)
            Else
                variantAry.Add(pApLayerHydroEdge.FullDataPathFC)
            End If
            variantAry.Add(pApLayerHydroEdge.Name & "_ML1")
            variantAry.Add("DrainID IS NOT NULL")
            gp.Execute("MakeFeatureLayer_management", variantAry, trackcancel)

            '2. select PreferentialLink feature class to ingroup_ML1 and spatial join with the selected features above
            Dim sSjoinLayer1 As String = pApLayerHydroEdge.Name & "_ML1"
            Dim sSjoinLayer2 As String = pApLayerHydroEdgeLink.FullDataPathFC
            ' In group mode only links whose GROUPLINK is 1 take part in the join; otherwise the
            ' whole PreferentialLink feature class is used.
            If bforGroup Then
                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdgeLink.FullDataPathFC)
                variantAry.Add(pApLayerHydroEdgeLink.Name & "ingroup_ML1")
                variantAry.Add(pApFieldGroupLinkLink.Name & "=1")
                sSjoinLayer2 = pApLayerHydroEdgeLink.Name & "ingroup_ML1"

                gp.Execute("MakeFeatureLayer_management", variantAry, trackcancel)
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Performing spatial join between " & sSjoinLayer1 & " and " & sSjoinLayer2 & "...")
            End If
            variantAry = New VarArray

            variantAry.Add(sSjoinLayer1)
            variantAry.Add(sSjoinLayer2)
            variantAry.Add(gdbPath & "edgelink_spatialjoin")
            variantAry.Add("JOIN_ONE_TO_MANY")
            variantAry.Add("KEEP_COMMON")
            variantAry.Add("")
            variantAry.Add("WITHIN")
            variantAry.Add("")
            gp.Execute("SpatialJoin_analysis", variantAry, trackcancel)

            'Add filed to edgelink_spatialjoin
            If Not messages Is Nothing Then
                messages.AddMessage("Adding field Frequency and EdgeOK to edgelink_spatialjoin...")
            End If

            ' Both fields start empty. Frequency is filled from the frequency table below, and
            ' EdgeOK is set only by the greedy pass on the copy edgeduplicate, which inherits the
            ' field from this table.
            GDBHelper.AddFieldToObjectClass(gdbPath & "edgelink_spatialjoin", "Frequency", "Short", exMessage, False)
            GDBHelper.AddFieldToObjectClass(gdbPath & "edgelink_spatialjoin", "EdgeOK", "Short", exMessage, False)

            If Not messages Is Nothing Then
                messages.AddMessage("Building indexes...")
            End If
            ' Each index build has its own Try with an empty Catch so that a failed index does not
            ' stop the run. The indexes only serve the joins and queries that follow.
            Try

                variantAry = New VarArray
                variantAry.Add(gdbPath & "edgelink_spatialjoin")
                variantAry.Add("HydroID")
                variantAry.Add("HydroID_Index")
                variantAry.Add("NON_UNIQUE")
                variantAry.Add("ASCENDING")
                gp.Execute("AddIndex_management", variantAry, trackcancel)
            Catch ex As Exception

            End Try

            Try
                variantAry = New VarArray
                variantAry.Add(gdbPath & "edgelink_spatialjoin")
                variantAry.Add("DrainID")
                variantAry.Add("DrainID_Index")
                variantAry.Add("NON_UNIQUE")
                variantAry.Add("ASCENDING")
                gp.Execute("AddIndex_management", variantAry, trackcancel)
            Catch ex As Exception

            End Try

            Try
                variantAry = New VarArray
                variantAry.Add(gdbPath & "edgelink_spatialjoin")
                variantAry.Add("FeatureID1")
                variantAry.Add("FeatureID1_Index")
                variantAry.Add("NON_UNIQUE")
                variantAry.Add("ASCENDING")
                gp.Execute("AddIndex_management", variantAry, trackcancel)
            Catch ex As Exception

            End Try

            Try
                variantAry = New VarArray
                variantAry.Add(gdbPath & "edgelink_spatialjoin")
                variantAry.Add("FeatureID2")
                variantAry.Add("FeatureID2_Index")
                variantAry.Add("NON_UNIQUE")
                variantAry.Add("ASCENDING")
                gp.Execute("AddIndex_management", variantAry, trackcancel)
            Catch ex As Exception

            End Try

            Try
                variantAry = New VarArray
                variantAry.Add(gdbPath & "edgelink_spatialjoin")
                variantAry.Add(pApFieldFlowDir.Name)
                variantAry.Add(pApFieldFlowDir.Name & "_Index")
                variantAry.Add("NON_UNIQUE")
                variantAry.Add("ASCENDING")
                gp.Execute("AddIndex_management", variantAry, trackcancel)
            Catch ex As Exception

            End Try

            If bforGroup Then
                Try
                    variantAry = New VarArray
                    variantAry.Add(gdbPath & "edgelink_spatialjoin")
                    variantAry.Add(pApFieldGroupFDR.Name & "_1")
                    variantAry.Add(pApFieldGroupFDR.Name & "1_Index")
                    variantAry.Add("NON_UNIQUE")
                    variantAry.Add("ASCENDING")
                    gp.Execute("AddIndex_management", variantAry, trackcancel)
                Catch ex As Exception
                End Try
            End If


            If Not messages Is Nothing Then
                messages.AddMessage("Find frequency of edge HydroID in edgelink_spatialjoin...")
            End If

            ' The frequency table holds one row per distinct HydroID with the number of
            ' spatial-join rows it has. For example, edge 101 lying within links 7 and 9 gives
            ' Frequency 2, and edge 102 lying within only link 7 gives Frequency 1.
            variantAry = New VarArray
            variantAry.Add(gdbPath & "edgelink_spatialjoin")
            variantAry.Add(gdbPath & "edgelinkhid_freq")
            variantAry.Add("HydroID")
            variantAry.Add("")
            gp.Execute("Frequency_analysis", variantAry, trackcancel)

            Try
                variantAry = New VarArray
                variantAry.Add(gdbPath & "edgelinkhid_freq")
                variantAry.Add("HydroID")
                variantAry.Add("HydroID_Index")
                variantAry.Add("NON_UNIQUE")
                variantAry.Add("ASCENDING")
                gp.Execute("AddIndex_management", variantAry, trackcancel)
            Catch ex As Exception

            End Try

            Try
                variantAry = New VarArray
                variantAry.Add(gdbPath & "edgelinkhid_freq")
                variantAry.Add("Frequency")
                variantAry.Add("Frequency_Index")
                variantAry.Add("NON_UNIQUE")
                variantAry.Add("ASCENDING")
                gp.Execute("AddIndex_management", variantAry, trackcancel)
            Catch ex As Exception

            End Try

            'join tabel edgelinkhid_freq to edgelink_spatialjoin
            If Not messages Is Nothing Then
                messages.AddMessage("Create view edgelink_view for join...")
            End If

            ' AddJoin and SelectLayerByAttribute work on a layer rather than on a feature class
            ' path, so edgelink_view becomes the working layer over the spatial-join output for
            ' the rest of the method.
            variantAry = New VarArray
            variantAry.Add(gdbPath & "edgelink_spatialjoin")
            variantAry.Add("edgelink_view")
            variantAry.Add("")
            gp.Execute("MakeFeatureLayer_management", variantAry, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Creating join between edgelink and edgelinkhid_freq...")
            End If

            ' Every HydroID in the spatial-join output also appears in the frequency table built
            ' from it, so each row finds its count.
            variantAry = New VarArray
            variantAry.Add("edgelink_view")
            variantAry.Add("HydroID")
            variantAry.Add(gdbPath & "edgelinkhid_freq")
            variantAry.Add("HydroID")
            variantAry.Add("KEEP_ALL")
            gp.Execute("AddJoin_Management", variantAry, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Populating Frequency in edgelink_spatialjoin...")
            End If
            ' While the join is active, field names carry their table prefixes, so the target and
            ' the Python expression both name their tables explicitly.
            variantAry = New VarArray
            variantAry.Add("edgelink_view")
            variantAry.Add("edgelink_spatialjoin.Frequency")
            variantAry.Add("!edgelinkhid_freq.Frequency!")
            variantAry.Add("PYTHON")
            gp.Execute("CalculateField_management", variantAry, trackcancel)

            ' The join is removed so that the later where clauses on edgelink_view can use the
            ' unqualified names Frequency, DrainID, FeatureID1 and FeatureID2.
            Try

                If Not messages Is Nothing Then
                    messages.AddMessage("Removing Join between edgelink_view and edgelinkhid_freq")
                End If
                variantAry = New VarArray
                variantAry.Add("edgelink_view")
                variantAry.Add("edgelinkhid_freq")
                gp.Execute("RemoveJoin_management", variantAry, Nothing)
            Catch ex As Exception

            End Try

            Try
                variantAry = New VarArray
                variantAry.Add("edgelink_view")
                variantAry.Add("Frequency")
                variantAry.Add("Frequency_Index")
                variantAry.Add("NON_UNIQUE")
                variantAry.Add("ASCENDING")
                gp.Execute("AddIndex_management", variantAry, trackcancel)
            Catch ex As Exception

            End Try

            'exclude links in DrainID=FeatureID1 AND Frequency=1

            If Not messages Is Nothing Then
                messages.AddMessage("Select edge with frequency = 1 and DrainID=FeatureID1...")
            End If

            ' This selects rows for edges that matched exactly one link and whose DrainID equals
            ' that link's FeatureID1.
            variantAry = New VarArray
            variantAry.Add("edgelink_view")
            variantAry.Add("NEW_SELECTION")
            variantAry.Add("DrainID=FeatureID1 AND Frequency=1")
            gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

            'create a view of HydroEdge and edgesagainstdigitized
            If Not messages Is Nothing Then
                messages.AddMessage("Creating join edgesagainstdigitized...")
            End If
            ' The new layer is made while only those rows are selected, so edgesagainstdigitized
            ' carries just them.
            variantAry = New VarArray
            variantAry.Add("edgelink_view")
            variantAry.Add("edgesagainstdigitized")
            variantAry.Add("")
            gp.Execute("MakeFeatureLayer_management", variantAry, trackcancel)

            'join tabel edgesagainstdigitized to HydroEdge
            If Not messages Is Nothing Then
                messages.AddMessage("Creating join between HydroEdge and edgesagainstdigitized")
            End If
            ' With KEEP_COMMON, _ML1 is reduced to the edges found in edgesagainstdigitized.
            ' Because the join is made on a layer, later queries must qualify fields with the
            ' table name, and the edge's own fields are qualified with the HydroEdge layer name.
            variantAry = New VarArray
            variantAry.Add(pApLayerHydroEdge.Name & "_ML1")
            variantAry.Add("HydroID")
            variantAry.Add("edgesagainstdigitized")
            variantAry.Add("HydroID")
            variantAry.Add("KEEP_COMMON")
            gp.Execute("AddJoin_Management", variantAry, trackcancel)


            If Not messages Is Nothing Then
                messages.AddMessage("Select edge in " & pApLayerHydroEdge.Name & "_ML1 with frequency = 1 and DrainID=FeatureID1...")
            End If

            ' CalculateField writes only to selected rows, so this selection limits the update to
            ' the joined edges that meet the criteria.
            variantAry = New VarArray
            variantAry.Add(pApLayerHydroEdge.Name & "_ML1")
            variantAry.Add("NEW_SELECTION")
            variantAry.Add("edgelink_spatialjoin.DrainID=edgelink_spatialjoin.FeatureID1 AND edgelink_spatialjoin.Frequency=1")
            gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Populating field " & pApFieldFlowDir.Name & " in " & pApLayerHydroEdge.Name & "_ML1 with against digitized (2)...")
            End If

            '2
            variantAry = New VarArray
            variantAry.Add(pApLayerHydroEdge.Name & "_ML1")
            variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldFlowDir.Name)
            variantAry.Add("2")
            variantAry.Add("PYTHON")
            gp.Execute("CalculateField_management", variantAry, trackcancel)

            'for group
            If bforGroup = True Then
                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML1")
                variantAry.Add("NEW_SELECTION")
                variantAry.Add("edgelink_spatialjoin.DrainID=edgelink_spatialjoin.FeatureID1 AND edgelink_spatialjoin.Frequency=1 AND edgelink_spatialjoin.GroupFDR_1=1")
                gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML1")
                variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupFDR.Name)
                variantAry.Add("2")
                variantAry.Add("PYTHON")
                gp.Execute("CalculateField_management", variantAry, trackcancel)

                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML1")
                variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupLink.Name)
                variantAry.Add("1")
                variantAry.Add("PYTHON")
                gp.Execute("CalculateField_management", variantAry, trackcancel)

                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML1")
                variantAry.Add("NEW_SELECTION")
                variantAry.Add("edgelink_spatialjoin.DrainID=edgelink_spatialjoin.FeatureID1 AND edgelink_spatialjoin.Frequency=1 AND edgelink_spatialjoin.GroupFDR_1=2")
                gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML1")
                variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupFDR.Name)
                variantAry.Add("1")
                variantAry.Add("PYTHON")
                gp.Execute("CalculateField_management", variantAry, trackcancel)

                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML1")
                variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupLink.Name)
                variantAry.Add("1")
                variantAry.Add("PYTHON")
                gp.Execute("CalculateField_management", variantAry, trackcancel)
            End If


            'exclude links in DrainID=FeatureID2 AND Frequency=1
            If Not messages Is Nothing Then
                messages.AddMessage("Select edge with frequency = 1 and DrainID=FeatureID2...")
            End If

            ' NEW_SELECTION replaces the FeatureID1 selection. edgesagainstdigitized was already
            ' built from that earlier selection before this point.
            variantAry = New VarArray
            variantAry.Add("edgelink_view")
            variantAry.Add("NEW_SELECTION")
            variantAry.Add("DrainID=FeatureID2 AND Frequency=1")
            gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

            'join tabel edgewithdigitized to HydroEdge
            If Not messages Is Nothing Then
                messages.AddMessage("Creating view edgewithdigitized...")
            End If
            variantAry = New VarArray
            variantAry.Add("edgelink_view")
            variantAry.Add("edgewithdigitized")
            variantAry.Add("")
            gp.Execute("MakeFeatureLayer_management", variantAry, trackcancel)

            'create feature layer
            If Not messages Is Nothing Then
                messages.AddMessage("Creating view " & pApLayerHydroEdge.Name & "_ML2...")
            End If

            ' _ML1 still carries its join to edgesagainstdigitized, so a fresh layer _ML2 over the
            ' same edges is made to take the join to edgewithdigitized.
            variantAry = New VarArray
            If edgeLinkCount > 0 Then
                variantAry.Add(pApLayerHydroEdge.Name)
            Else
                variantAry.Add(pApLayerHydroEdge.FullDataPathFC)
            End If

            variantAry.Add(pApLayerHydroEdge.Name & "_ML2")
            variantAry.Add("DRAINID IS NOT NULL")

            gp.Execute("MakeFeatureLayer_management", variantAry, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Creating join between HydroEdge and edgewithdigitized")
            End If

            variantAry = New VarArray
            variantAry.Add(pApLayerHydroEdge.Name & "_ML2")
            variantAry.Add("HydroID")
            variantAry.Add("edgewithdigitized")
            variantAry.Add("HydroID")
            variantAry.Add("KEEP_COMMON")
            gp.Execute("AddJoin_Management", variantAry, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Select edge with frequency = 1 and DrainID=FeatureID2...")
            End If

            variantAry = New VarArray
            variantAry.Add(pApLayerHydroEdge.Name & "_ML2")
            variantAry.Add("NEW_SELECTION")
            variantAry.Add("edgelink_spatialjoin.DrainID=edgelink_spatialjoin.FeatureID2 AND edgelink_spatialjoin.Frequency=1")
            gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Populating FlowDir with with digitized (1)...")
            End If

            '1
            variantAry = New VarArray
            variantAry.Add(pApLayerHydroEdge.Name & "_ML2")
            variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldFlowDir.Name)
            variantAry.Add("1")
            variantAry.Add("PYTHON")
            gp.Execute("CalculateField_management", variantAry, trackcancel)


            'for group
            If bforGroup = True Then
                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML2")
                variantAry.Add("NEW_SELECTION")
                variantAry.Add("edgelink_spatialjoin.DrainID=edgelink_spatialjoin.FeatureID2 AND edgelink_spatialjoin.Frequency=1 AND edgelink_spatialjoin.GroupFDR_1=1")
                gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML2")
                variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupFDR.Name)
                variantAry.Add("1")
                variantAry.Add("PYTHON")
                gp.Execute("CalculateField_management", variantAry, trackcancel)

                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML2")
                variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupLink.Name)
                variantAry.Add("1")
                variantAry.Add("PYTHON")
                gp.Execute("CalculateField_management", variantAry, trackcancel)

                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML2")
                variantAry.Add("NEW_SELECTION")
                variantAry.Add("edgelink_spatialjoin.DrainID=edgelink_spatialjoin.FeatureID2 AND edgelink_spatialjoin.Frequency=1 AND edgelink_spatialjoin.GroupFDR_1=2")
                gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML2")
                variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupFDR.Name)
                variantAry.Add("2")
                variantAry.Add("PYTHON")
                gp.Execute("CalculateField_management", variantAry, trackcancel)

                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML2")
                variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupLink.Name)
                variantAry.Add("1")
                variantAry.Add("PYTHON")
                gp.Execute("CalculateField_management", variantAry, trackcancel)
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Select edge with frequency > 1...")
            End If

            ' These are the rows for edges lying within more than one link. For them, the link to
            ' use must be chosen before any direction is written.
            variantAry = New VarArray
            variantAry.Add("edgelink_view")
            variantAry.Add("NEW_SELECTION")
            variantAry.Add("Frequency > 1")
            gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

            variantAry = New VarArray
            Dim s As String
            variantAry.Add("edgelink_view")
            ' GetCount reports the number of selected rows as text. When that text is not numeric
            ' or is zero, the whole duplicate block is skipped, including the deletion of the
            ' layers it would have created.
            result = gp.Execute("GetCount_management", variantAry, trackcancel)
            s = result.GetOutput(0).GetAsText
            If IsNumeric(s) AndAlso CDbl(s) > 0 Then

                If Not messages Is Nothing Then
                    messages.AddMessage("Creating view edgeduplicate_view...")
                End If

                variantAry = New VarArray
                variantAry.Add("edgelink_view")
                variantAry.Add("edgeduplicate_view")
                variantAry.Add("")
                gp.Execute("MakeFeatureLayer_management", variantAry, trackcancel)

                gp.AddOutputsToMap = False

                If Not messages Is Nothing Then
                    messages.AddMessage("Copying duplicate edge link to temp location...")
                End If
                ' Only the selected rows are copied. The result is a real feature class that can
                ' be opened by path and edited with an update cursor.
                variantAry = New VarArray
                variantAry.Add("edgeduplicate_view")
                variantAry.Add(gdbPath & "edgeduplicate")
                gp.Execute("CopyFeatures_management", variantAry, trackcancel)

                Try
                    variantAry = New VarArray
                    variantAry.Add(gdbPath & "edgeduplicate")
                    variantAry.Add("DRAINID")
                    variantAry.Add("DrainID_Index")
                    variantAry.Add("NON_UNIQUE")
                    variantAry.Add("ASCENDING")
                    gp.Execute("AddIndex_management", variantAry, trackcancel)
                Catch ex As Exception

                End Try

                Try
                    variantAry = New VarArray
                    variantAry.Add(gdbPath & "edgeduplicate")
                    variantAry.Add("FeatureID1")
                    variantAry.Add("FeatureID1_Index")
                    variantAry.Add("NON_UNIQUE")
                    variantAry.Add("ASCENDING")
                    gp.Execute("AddIndex_management", variantAry, trackcancel)
                Catch ex As Exception

                End Try

                'set EdgeOK

                pFC = gpUtilities2.OpenFeatureClassFromString(gdbPath & "edgeduplicate")
                gpUtilities2.SetupEditSession(pFC)
                featureID1FieldIndex = pFC.Fields.FindField("HydroID")
                featureID2FieldIndex = pFC.Fields.FindField("HydroID_1")
                EdgeOKFieldIndex = pFC.Fields.FindField("EdgeOK")

                ' The update cursor walks every row in cursor order with no filter, and that order
                ' decides which pairing wins when several compete.
                pCursor = pFC.Update(Nothing, False)
                pFeature = pCursor.NextFeature()

                Do While Not pFeature Is Nothing

                    fID1 = pFeature.Value(featureID1FieldIndex)
                    fID2 = pFeature.Value(featureID2FieldIndex)

                    ' A row gets EdgeOK = 1 only when neither its edge HydroID nor its link
                    ' HydroID_1 has been used yet, so each edge and each link ends up in at most
                    ' one pairing. For example, with rows (edge 10, link 500), (10, 501), (11,
                    ' 500) and (11, 502), the first and fourth rows are marked: the second is
                    ' skipped because edge 10 is taken, and the third because link 500 is taken.
                    If Not dictFeatureID1.ContainsKey(fID1) And Not dictFeatureID2.ContainsKey(fID2) Then
                        pFeature.Value(EdgeOKFieldIndex) = 1
                        pCursor.UpdateFeature(pFeature)
                        dictFeatureID1.Add(fID1, fID1)
                        dictFeatureID2.Add(fID2, fID2)
                    End If

                    pFeature = pCursor.NextFeature()
                Loop
                ' The cursor is released and set to Nothing here, so the Finally block does not
                ' release it a second time.
                pCursor.Flush()

                If Not pCursor Is Nothing Then
                    Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If
                ' The success path closes the edit session with False, while the Catch block
                ' closes it with True.
                gpUtilities2.CleanupEditSession(False)

                'exclude links in edgeduplicate.EdgeOK = 1 AND edgeduplicate.DRAINID = edgeduplicate.FeatureID1

                variantAry = New VarArray
                variantAry.Add(gdbPath & "edgeduplicate")
                variantAry.Add("edgeduplAgainstDigitized")
                variantAry.Add("EdgeOK = 1 AND DRAINID = FeatureID1")
                gp.Execute("MakeFeatureLayer_management", variantAry, trackcancel)

                variantAry = New VarArray

                ' Another fresh layer, _ML3, is made so that the join to edgeduplAgainstDigitized
                ' does not stack on the joins already held by _ML1 and _ML2.
                If edgeLinkCount > 0 Then
                    variantAry.Add(pApLayerHydroEdge.Name)
                Else
                    variantAry.Add(pApLayerHydroEdge.FullDataPathFC)
                End If

                variantAry.Add(pApLayerHydroEdge.Name & "_ML3")
                variantAry.Add("DRAINID IS NOT NULL")

                gp.Execute("MakeFeatureLayer_management", variantAry, trackcancel)

                'the ML3 is the actual HydroEdge feature classes with only DrainID is not null.
                If Not messages Is Nothing Then
                    messages.AddMessage("Creating join between HydroEdge and edgesagainstdigitized")
                End If
                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML3")
                variantAry.Add("HydroID")
                variantAry.Add("edgeduplAgainstDigitized")
                variantAry.Add("HydroID")
                variantAry.Add("KEEP_COMMON")
                gp.Execute("AddJoin_Management", variantAry, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Select edge with frequency > 1 and DrainID=FeatureID1...")
                End If

                ' After the join, the query must qualify its fields with the edgeduplicate table
                ' name.
                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML3")
                variantAry.Add("NEW_SELECTION")
                variantAry.Add("edgeduplicate.EdgeOK = 1 AND edgeduplicate.DRAINID = edgeduplicate.FeatureID1")
                gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Populating " & pApFieldFlowDir.Name & " with Against digitized (2)...")
                End If

                '2
                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML3")
                variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldFlowDir.Name)
                variantAry.Add("2")
                variantAry.Add("PYTHON")
                gp.Execute("CalculateField_management", variantAry, trackcancel)

                ' As in the single-match case, a FeatureID1 pairing inverts the link's group
                ' direction (1 becomes 2, 2 becomes 1) and sets GROUPLINK to 1.
                If bforGroup Then
                    If Not messages Is Nothing Then
                        messages.AddMessage("Selecting layer " & pApLayerHydroEdge.Name & "_ML3 by Attribute...")
                    End If

                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdge.Name & "_ML3")
                    variantAry.Add("NEW_SELECTION")
                    variantAry.Add("edgeduplicate.EdgeOK = 1 AND edgeduplicate.DRAINID = edgeduplicate.FeatureID1 AND edgeduplicate.GroupFDR_1=1")
                    gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

                    If Not messages Is Nothing Then
                        messages.AddMessage("Populating field " & pApLayerHydroEdge.Name & "." & pApFieldGroupFDR.Name & "...")
                    End If
                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdge.Name & "_ML3")
                    variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupFDR.Name)
                    variantAry.Add("2")
                    variantAry.Add("PYTHON")
                    gp.Execute("CalculateField_management", variantAry, trackcancel)


                    If Not messages Is Nothing Then
                        messages.AddMessage("Populating field " & pApLayerHydroEdge.Name & "." & pApFieldGroupLink.Name & "...")
                    End If

                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdge.Name & "_ML3")
                    variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupLink.Name)
                    variantAry.Add("1")
                    variantAry.Add("PYTHON")
                    gp.Execute("CalculateField_management", variantAry, trackcancel)

                    If Not messages Is Nothing Then
                        messages.AddMessage("Selecting layer " & pApLayerHydroEdge.Name & "_ML3 by Attribute...")
                    End If

                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdge.Name & "_ML3")
                    variantAry.Add("NEW_SELECTION")
                    variantAry.Add("edgeduplicate.EdgeOK = 1 AND edgeduplicate.DRAINID = edgeduplicate.FeatureID1 AND edgeduplicate.GroupFDR_1=2")
                    gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

                    If Not messages Is Nothing Then
                        messages.AddMessage("Populating field " & pApLayerHydroEdge.Name & "." & pApFieldGroupFDR.Name & "...")
                    End If
                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdge.Name & "_ML3")
                    variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupFDR.Name)
                    variantAry.Add("1")
                    variantAry.Add("PYTHON")
                    gp.Execute("CalculateField_management", variantAry, trackcancel)

                    If Not messages Is Nothing Then
                        messages.AddMessage("Populating field " & pApLayerHydroEdge.Name & "." & pApFieldGroupLink.Name & "...")
                    End If
                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdge.Name & "_ML3")
                    variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupLink.Name)
                    variantAry.Add("1")
                    variantAry.Add("PYTHON")
                    gp.Execute("CalculateField_management", variantAry, trackcancel)

                End If

                If Not messages Is Nothing Then
                    messages.AddMessage("Making feature layer edgeduplWithDigitized...")
                End If
                ' This layer holds the winning pairings in which the edge's DrainID equals
                ' FeatureID2. These edges receive 1.
                variantAry = New VarArray
                variantAry.Add(gdbPath & "edgeduplicate")
                variantAry.Add("edgeduplWithDigitized")
                variantAry.Add("EdgeOK = 1 AND DRAINID = FEATUREID2")
                gp.Execute("MakeFeatureLayer_management", variantAry, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Making feature layer " & pApLayerHydroEdge.Name & "_ML4...")
                End If
                ' _ML4 is a fresh edge layer for the FeatureID2 join, for the same reason as _ML3.
                variantAry = New VarArray

                If edgeLinkCount > 0 Then
                    variantAry.Add(pApLayerHydroEdge.Name)
                Else
                    variantAry.Add(pApLayerHydroEdge.FullDataPathFC)
                End If

                variantAry.Add(pApLayerHydroEdge.Name & "_ML4")
                variantAry.Add("DRAINID IS NOT NULL")

                gp.Execute("MakeFeatureLayer_management", variantAry, trackcancel)


                If Not messages Is Nothing Then
                    messages.AddMessage("Creating join between HydroEdge and edgeduplWithDigitized")
                End If
                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML4")
                variantAry.Add("HydroID")
                variantAry.Add("edgeduplWithDigitized")
                variantAry.Add("HydroID")
                variantAry.Add("KEEP_COMMON")
                gp.Execute("AddJoin_Management", variantAry, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Select edge with frequency > 1 and DrainID=FeatureID2...")
                End If

                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML4")
                variantAry.Add("NEW_SELECTION")
                variantAry.Add("edgeduplicate.EdgeOK = 1 AND edgeduplicate.DRAINID = edgeduplicate.FeatureID2")
                gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Populating " & pApFieldFlowDir.Name & " with With digitized (1)...")
                End If

                '1
                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML4")
                variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldFlowDir.Name)
                variantAry.Add("1")
                variantAry.Add("PYTHON")
                gp.Execute("CalculateField_management", variantAry, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Populating for groups...")
                End If
                ' A FeatureID2 pairing copies the link's group direction unchanged and sets
                ' GROUPLINK to 1.
                If bforGroup Then
                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdge.Name & "_ML4")
                    variantAry.Add("NEW_SELECTION")
                    variantAry.Add("edgeduplicate.EdgeOK = 1 AND edgeduplicate.DRAINID = edgeduplicate.FeatureID2 AND edgeduplicate.GroupFDR_1=1")
                    gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdge.Name & "_ML4")
                    variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupFDR.Name)
                    variantAry.Add("1")
                    variantAry.Add("PYTHON")
                    gp.Execute("CalculateField_management", variantAry, trackcancel)

                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdge.Name & "_ML4")
                    variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupLink.Name)
                    variantAry.Add("1")
                    variantAry.Add("PYTHON")
                    gp.Execute("CalculateField_management", variantAry, trackcancel)


                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdge.Name & "_ML4")
                    variantAry.Add("NEW_SELECTION")
                    variantAry.Add("edgeduplicate.EdgeOK = 1 AND edgeduplicate.DRAINID = edgeduplicate.FeatureID2 AND edgeduplicate.GroupFDR_1=2")
                    gp.Execute("SelectLayerByAttribute_management", variantAry, trackcancel)

                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdge.Name & "_ML4")
                    variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupFDR.Name)
                    variantAry.Add("2")
                    variantAry.Add("PYTHON")
                    gp.Execute("CalculateField_management", variantAry, trackcancel)

                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdge.Name & "_ML4")
                    variantAry.Add(pApLayerHydroEdge.Name & "." & pApFieldGroupLink.Name)
                    variantAry.Add("1")
                    variantAry.Add("PYTHON")
                    gp.Execute("CalculateField_management", variantAry, trackcancel)

                End If

                ' These layers exist only when the duplicate block ran. Each deletion has its own
                ' Try so that one failure does not stop the rest.
                Try

                    If Not messages Is Nothing Then
                        messages.AddMessage("Deleting Table Views")
                    End If
                    variantAry = New VarArray
                    variantAry.Add("edgeduplAgainstDigitized")
                    gp.Execute("Delete_management", variantAry, Nothing)

                Catch ex As Exception

                End Try

                Try

                    variantAry = New VarArray
                    variantAry.Add("edgeduplWithDigitized")
                    gp.Execute("Delete_management", variantAry, Nothing)

                Catch ex As Exception

                End Try

                Try

                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdge.Name & "_ML3")
                    gp.Execute("Delete_management", variantAry, Nothing)

                Catch ex As Exception

                End Try

                Try

                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdge.Name & "_ML4")
                    gp.Execute("Delete_management", variantAry, Nothing)

                Catch ex As Exception

                End Try

                Try

                    variantAry = New VarArray
                    variantAry.Add("edgeduplicate_view")
                    gp.Execute("Delete_management", variantAry, Nothing)

                Catch ex As Exception

                End Try

                'delete views
            End If
            ' The layers below are created on every run. A failed deletion is ignored so that it
            ' cannot turn a completed update into an error result.
            If Not messages Is Nothing Then
                messages.AddMessage("Deleting Table Views...")
            End If


            Try

                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML1")
                gp.Execute("Delete_management", variantAry, Nothing)

            Catch ex As Exception

            End Try


            Try

                variantAry = New VarArray
                variantAry.Add(pApLayerHydroEdge.Name & "_ML2")
                gp.Execute("Delete_management", variantAry, Nothing)

            Catch ex As Exception

            End Try


            Try
                variantAry = New VarArray
                variantAry.Add("edgewithdigitized")
                gp.Execute("Delete_management", variantAry, Nothing)

            Catch ex As Exception

            End Try

            Try
                variantAry = New VarArray
                variantAry.Add("edgesagainstdigitized")
                gp.Execute("Delete_management", variantAry, Nothing)

            Catch ex As Exception

            End Try

            Try

                If Not messages Is Nothing Then
                    messages.AddMessage("Deleting Table Views")
                End If
                variantAry = New VarArray
                variantAry.Add("edgelink_view")
                gp.Execute("Delete_management", variantAry, Nothing)

            Catch ex As Exception

            End Try

            ' The grouped-link layer was made only in group mode, so it is deleted only then.
            If bforGroup Then
                Try

                    variantAry = New VarArray
                    variantAry.Add(pApLayerHydroEdgeLink.Name & "ingroup_ML1")
                    gp.Execute("Delete_management", variantAry, Nothing)

                Catch ex As Exception

                End Try
            End If

            ' Assigning to the function name sets the return value.
            SetFlowDirectionUsingPreferentialLink = "Setting flow direction to hydroEdges using preferential links completed successfully!"

        Catch excep As System.Exception
            ' gpUtilities2 can be Nothing if construction failed at the start. Otherwise any open
            ' edit session is closed with True. The exception text replaces the success sentence
            ' and also goes into exMessage.
            If Not gpUtilities2 Is Nothing Then
                gpUtilities2.CleanupEditSession(True)
            End If
            exMessage = excep.ToString()
            SetFlowDirectionUsingPreferentialLink = excep.ToString()
        Finally

            ' The caller's AddOutputsToMap and OverwriteOutput are restored on every exit path. gp
            ' is Nothing only if its construction threw.
            If Not gp Is Nothing Then
                gp.AddOutputsToMap = addOutput
                gp.OverwriteOutput = overwriteOutput
            End If
            ' Pending window messages are processed, then a forced collection with a wait for
            ' finalizers lets unreferenced COM wrappers be finalized before the explicit releases
            ' below.
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            ' The cursor is normally released inside the duplicate block; this catches the case
            ' where an exception left it open in the middle of the loop.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            ' pFC is set only when the duplicate block ran, and gdb only once the scratch
            ' geodatabase was opened, so both are checked before release.
            If Not pFC Is Nothing Then
                Marshal.ReleaseComObject(pFC)
                pFC = Nothing
            End If

            If Not gdb Is Nothing Then
                Marshal.ReleaseComObject(gdb)
                gdb = Nothing
            End If

        End Try
    End Function

#End Region

End Class
