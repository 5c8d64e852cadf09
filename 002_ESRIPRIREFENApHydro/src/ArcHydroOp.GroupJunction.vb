' Builds the group junction points for pitted group basins by clearing the GroupJunction feature
' class and refilling it from HydroJunction through a chain of geoprocessing tools. Control runs
' top to bottom in one shared function. Boundary lines are cut from the pitted group basins into a
' temporary file geodatabase. Junctions lying on those lines are kept by connection hydraulic
' type, or by lowest elevation per boundary; terminal sink junctions and dendritic inlet, outlet
' and confluence junctions are then added. Each step hands its result to the next through named
' feature layers and temp tables under one GeoProcessor, so the order of the Execute calls
' matters, and HydroIDs are assigned only after the last append.
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto

Partial Public Class ArcHydroOp

#Region "Group Boundary"

    ''' <summary>
    ''' Returns a status string: fixed success text, the exception text on failure, or the value of
    ''' message at the early return when duplicate terminal sinks are found. Only the keys of
    ''' connectionHash are read; they are the hydraulic type values that mark a boundary junction as
    ''' a connection. exMessage receives the exception text and is also passed to the GDBHelper
    ''' calls. trackcancel goes to most tools, but the Append, RemoveJoin and Delete calls pass
    ''' Nothing instead.
    ''' </summary>
    Public Shared Function GenerateGroupJunction(ByVal apLayers As ApFramework.ApLayers, ByRef connectionHash As Hashtable, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim message As String
        Dim pTable As ITable = Nothing
        Dim bAddOpToMap As Boolean
        Dim bOverwrite As Boolean
        Dim bCreated As Boolean
        Dim AHTempPath As String
        ' One GeoProcessor runs every tool, so the layer names made by one MakeFeatureLayer call
        ' can be used by name in the later calls of this method.
        Dim pGP As GeoProcessor = New GeoProcessorClass()
        bAddOpToMap = CType(pGP, IGeoProcessor).AddOutputsToMap
        bOverwrite = CType(pGP, IGeoProcessor).OverwriteOutput
        Dim linearUnit As String = "Feet"
        Try
            ' Outputs reuse fixed names in the temp geodatabase and in the layer namespace.
            ' Overwrite must be on or a rerun fails on the existing names. The Finally block
            ' puts back the values read when pGP was created.
            CType(pGP, IGeoProcessor).OverwriteOutput = True
            ' With this off, the intermediate layers and tables made below are not added to the
            ' host map.
            CType(pGP, IGeoProcessor).AddOutputsToMap = False
            Dim pUtils As New ApUtilsGen

            Dim pGPUtilities As IGPUtilities2 = New GPUtilitiesClass

            Dim tempWorkspace As String = RasterHelper.GetTempRasterWorkspace("")
            Dim tempGDBName As String = "AHTempPath"
            tempGDBName = ApConfig.GetUniqueDirName(tempWorkspace, tempGDBName, AHTempPath, ".gdb", False, 10000)
            Dim tempGDB = pUtils.Try2OpenOrCreateFileGDB(tempWorkspace, tempGDBName, 0, bCreated, Nothing, True)
            ' AHTempPath is reset from the opened workspace and given a trailing backslash, so
            ' each temp output below can be named by plain concatenation, e.g. AHTempPath &
            ' "groupbnd".
            AHTempPath = (CType(tempGDB, IWorkspace)).PathName
            If AHTempPath.EndsWith("\") = False Then
                AHTempPath += "\"
            End If

            ' cellsize with linearUnit forms the search distance "0.05 Feet" used by both the
            ' boundary selection and the spatial join, so a junction within that distance of a
            ' boundary line counts as on it.
            Dim cellsize As Double = 0.05

            Dim pGroupBasin As ApLayer = apLayers.GetApLayerByTagName("GroupBasin")
            Dim pGroupBasinFC As IFeatureClass = CType(pGroupBasin.pLayer, IFeatureLayer).FeatureClass
            ' Field indexes are refreshed from the live table before the ISPITTED tag is resolved
            ' to a field name.
            pGroupBasin.Fields.UpdateFieldsIndex(CType(pGroupBasinFC, ITable))
            Dim pGroupBasinIsPitted As ApField = pGroupBasin.Fields.GetApFieldByTagName("ISPITTED")

            ' The duplicate check runs only when the basin class has an NbTerminalSinks field;
            ' without it the method goes straight on.
            If pGroupBasinFC.Fields.FindField("NbTerminalSinks") > -1 Then
                Dim pVariantArray As IVariantArray = New VarArrayClass()
                pVariantArray.Add(pGroupBasin.FullDataPathFC)
                pVariantArray.Add(pGroupBasin.Name + "_duplicate")
                pVariantArray.Add("NbTerminalSinks > 1")
                CType(pGP, IGeoProcessor).Execute("MakeFeatureLayer_management", pVariantArray, trackcancel)

                pVariantArray = New VarArrayClass()
                pVariantArray.Add(pGroupBasin.Name + "_duplicate")
                ' GetCount returns its result as text; a non-numeric result is treated the same as
                ' zero duplicates.
                s = CType(pGP, IGeoProcessor).Execute("GetCount_management", pVariantArray, trackcancel).GetOutput(0).GetAsText()
                If IsNumeric(s) AndAlso CDbl(s) > 0 Then
                    If messages IsNot Nothing Then
                        messages.AddWarning(s & " group basin(s) with duplicate terminal catchments found (NbTerminalSinks > 1)." & vbCrLf & "You need to run Update Preferred Edges and rerun Generate Group Basin.")
                    End If
                    ' This return comes before the delete below, so existing group junctions are
                    ' left as they are and only the _duplicate layer has been made.
                    Return message
                End If
            End If

            Dim pHydroJunction As ApLayer = apLayers.GetApLayerByTagName("HydroJunction")
            Dim pHydroJunctionFC As IFeatureClass = CType(pHydroJunction.pLayer, IFeatureLayer).FeatureClass

            Dim pHydroJunctionHydraulicType As ApField = pHydroJunction.Fields.GetApFieldByTagName("HYDRAULIC_TYPE_DESC")
            Dim pHydroJunctionHydroID As ApField = pHydroJunction.Fields.GetApFieldByTagName("HYDROID")
            Dim pHydroJunctionFType As ApField = pHydroJunction.Fields.GetApFieldByTagName("FTYPE")
            Dim pHydroJunctionElev As ApField = pHydroJunction.Fields.GetApFieldByTagName("ELEV")

            Dim pSinkPoint As ApLayer = apLayers.GetApLayerByTagName("SinkPoint")
            Dim pSinkPointIsTerminal As ApField = pSinkPoint.Fields.GetApFieldByTagName("ISTERMINAL")

            Dim pGroupJunction As ApLayer = apLayers.GetApLayerByTagName("GroupJunction")
            Dim pGroupJunctionFC As IFeatureClass = CType(pGroupJunction.pLayer, IFeatureLayer).FeatureClass
            ' Indexes for GroupJunction are refreshed so the FTYPE tag used in the sink query
            ' resolves against this table.
            pGroupJunction.Fields.UpdateFieldsIndex(CType(pGroupJunctionFC, ITable))
            Dim pGroupJunctionHydroID As ApField = pGroupJunction.Fields.GetApFieldByTagName("HYDROID")
            Dim pGroupJunctionFType As ApField = pGroupJunction.Fields.GetApFieldByTagName("FTYPE")
            Dim pGroupJunctionJunctionID As ApField = pGroupJunction.Fields.GetApFieldByTagName("JUNCTIONID")
            Dim pGroupJunctionElev As ApField = pGroupJunction.Fields.GetApFieldByTagName("ELEV")

            '---delete group junction feature class
            pTable = CType(pGroupJunctionFC, ITable)
            Try
                ' All existing group junctions are removed first so the appends below do not
                ' stack on a previous run's rows. A failed delete stops the run before any
                ' append.
                pTable.DeleteSearchedRows(Nothing)
            Catch ex As Exception
                Throw
            End Try

            '---initialize---

            '---iterate throug connection hash
            Dim sQuery As String = ""
            ' Keys become a quoted SQL IN list, e.g. keys A and B give ('A','B'). An empty hash
            ' leaves sQuery empty.
            For Each hydType As Object In connectionHash.Keys
                If sQuery = "" Then
                    sQuery = "('" & CStr(hydType) & "'"
                Else
                    sQuery = sQuery + ",'" & CStr(hydType) & "'"
                End If
            Next
            If sQuery <> "" Then sQuery = sQuery + ")"

            ' Select Boundary Connection Junction
            If messages IsNot Nothing Then
                messages.AddMessage("Make feature layer HydroJunction_ML1...")
            End If
            Dim pVariantArray1 As IVariantArray = New VarArrayClass()
            pVariantArray1.Add(pHydroJunction.FullDataPathFC)
            pVariantArray1.Add(pHydroJunction.Name + "_ML1")
            pVariantArray1.Add("")
            ' _ML1 starts as an unfiltered layer over all hydro junctions. It is reused for the
            ' boundary, sink and dendritic selections, so its selection changes as the method goes
            ' on.
            CType(pGP, IGeoProcessor).Execute("MakeFeatureLayer_management", pVariantArray1, trackcancel)

            If messages IsNot Nothing Then messages.AddMessage("Make feature layer GroupBasin_deranged...")

            pVariantArray1 = New VarArrayClass()
            pVariantArray1.Add(pGroupBasin.FullDataPathFC)
            pVariantArray1.Add(pGroupBasin.Name & "_deranged")
            ' Only basins with ISPITTED equal to 1 feed the boundary lines, so only junctions near
            ' the edges of those basins can become boundary group junctions.
            pVariantArray1.Add(pGroupBasinIsPitted.Name & "=1")
            CType(pGP, IGeoProcessor).Execute("MakeFeatureLayer_management", pVariantArray1, trackcancel)

            If messages IsNot Nothing Then messages.AddMessage("Creating group boundary line features...")

            pVariantArray1 = New VarArrayClass()
            pVariantArray1.Add(pGroupBasin.Name & "_deranged")
            pVariantArray1.Add(AHTempPath & "groupbnd0")
            ' PolygonToLine writes LEFT_FID and RIGHT_FID on each line, naming the polygon on
            ' either side of it.
            CType(pGP, IGeoProcessor).Execute("PolygonToLine_management", pVariantArray1, trackcancel)

            pVariantArray1 = New VarArrayClass()
            pVariantArray1.Add(AHTempPath & "groupbnd0")
            pVariantArray1.Add(AHTempPath & "groupbnd")
            pVariantArray1.Add("LEFT_FID;RIGHT_FID")
            pVariantArray1.Add("")
            pVariantArray1.Add("SINGLE_PART")
            ' Dissolving on the LEFT_FID and RIGHT_FID pair as single parts leaves one line per
            ' continuous stretch shared by the same two sides. For example, a basin touching two
            ' neighbours gives at least two boundary lines.
            CType(pGP, IGeoProcessor).Execute("Dissolve_management", pVariantArray1, trackcancel)

            GDBHelper.AddFieldToObjectClass(AHTempPath & "groupbnd", "BNDID", "LONG", exMessage, False)
            pVariantArray1 = New VarArrayClass()
            pVariantArray1.Add(AHTempPath & "groupbnd")
            pVariantArray1.Add("BNDID")
            pVariantArray1.Add("!OBJECTID!")
            pVariantArray1.Add("PYTHON")
            ' BNDID copies OBJECTID into a plain field so each boundary keeps its id when its
            ' attributes are carried into the spatial join and statistics tables, where OBJECTID
            ' is not carried over.
            CType(pGP, IGeoProcessor).Execute("CalculateField_management", pVariantArray1, trackcancel)

            ' select junctions intersecting a boundary
            If messages IsNot Nothing Then messages.AddMessage("Selecting junctions intersecting a deranged group basin")
            Dim defaultMaxDistance As String = CStr(cellsize) & " " & linearUnit
            Dim pVariantArray2 As IVariantArray = New VarArrayClass()
            pVariantArray2.Add(pHydroJunction.Name & "_ML1")
            pVariantArray2.Add("INTERSECT")
            pVariantArray2.Add(AHTempPath & "groupbnd")
            pVariantArray2.Add(defaultMaxDistance)
            pVariantArray2.Add("SUBSET_SELECTION")
            ' The selection is kept on _ML1 so the next MakeFeatureLayer builds _bnd from the
            ' selected boundary junctions only.
            CType(pGP, IGeoProcessor).Execute("SelectLayerByLocation_management", pVariantArray2, trackcancel)

            If messages IsNot Nothing Then messages.AddMessage("Make feature layer of bnd Group Junctions...")

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add(pHydroJunction.Name & "_ML1")
            pVariantArray2.Add(pHydroJunction.Name & "_bnd")
            pVariantArray2.Add("")
            ' _bnd holds just the selected boundary junctions, so the NEW_SELECTION queries on it
            ' below choose among those records only.
            CType(pGP, IGeoProcessor).Execute("MakeFeatureLayer_management", pVariantArray2, trackcancel)

            If messages IsNot Nothing Then messages.AddMessage("Selecting boundary junction of hydraulic type " & sQuery & "...")

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add(pHydroJunction.Name & "_bnd")
            pVariantArray2.Add("NEW_SELECTION")
            pVariantArray2.Add(pHydroJunctionHydraulicType.Name & " IN " & sQuery)
            ' Boundary junctions whose hydraulic type matches one of the connection keys are
            ' copied as they are, one group junction per junction.
            CType(pGP, IGeoProcessor).Execute("SelectLayerByAttribute_management", pVariantArray2, trackcancel)

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add(pHydroJunction.Name & "_bnd")
            s = CType(pGP, IGeoProcessor).Execute("GetCount_management", pVariantArray2, trackcancel).GetOutput(0).GetAsText()
            If IsNumeric(s) AndAlso CDbl(s) > 0 Then
                If messages IsNot Nothing Then messages.AddMessage("Copying Boundary Group Junctions")
                pVariantArray1 = New VarArrayClass()
                pVariantArray1.Add(pHydroJunction.Name & "_bnd")
                pVariantArray1.Add(pGroupJunction.FullDataPathFC)
                pVariantArray1.Add("NO_TEST")
                ' The field mapping fills JunctionID from HydroID, FType from HYDRAULIC_TYPE_DESC
                ' and Elev from Elev. NO_TEST lets the differing schemas append through just these
                ' mapped fields.
                pVariantArray1.Add("JunctionID JunctionID true true false 4 Long 0 0 ,First,#," + pHydroJunction.FullDataPathFC + ",HydroID,-1,-1;FType FType true true false 30 Text 0 0 ,First,#," + pHydroJunction.FullDataPathFC + ",HYDRAULIC_TYPE_DESC,-1,-1;Elev Elev true true false 8 Double 0 0 ,First,#," + pHydroJunction.FullDataPathFC + ",Elev,-1,-1")
                CType(pGP, IGeoProcessor).Execute("Append_management", pVariantArray1, Nothing)
            End If

            ' Don't Currently consider case where hydraulic type is NOT boundary, but there is a drainage inlet on the group boundary

            If messages IsNot Nothing Then messages.AddMessage("Selecting boundary junction...")
            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add(pHydroJunction.Name & "_bnd")
            pVariantArray2.Add("NEW_SELECTION")
            ' This NEW_SELECTION replaces the connection-type selection on _bnd with junctions
            ' whose hydraulic type is 'NO' or whose FType is 'Boundary Node'.
            pVariantArray2.Add(pHydroJunctionHydraulicType.Name & " = 'NO' OR " & pHydroJunctionFType.Name & "='Boundary Node'")
            CType(pGP, IGeoProcessor).Execute("SelectLayerByAttribute_management", pVariantArray2, trackcancel)

            If messages IsNot Nothing Then messages.AddMessage("Make feature layer of bnd Group Junctions...")

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add(pHydroJunction.Name & "_bnd")
            pVariantArray2.Add(pHydroJunction.Name & "_candNO")
            pVariantArray2.Add("")
            CType(pGP, IGeoProcessor).Execute("MakeFeatureLayer_management", pVariantArray2, trackcancel)

            Dim inCandNO As String = pHydroJunction.Name & "_candNO"

            If messages IsNot Nothing Then messages.AddMessage("Performing spatial join...")

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add(inCandNO)
            pVariantArray2.Add(AHTempPath & "groupbnd")
            pVariantArray2.Add(AHTempPath & "NOjunctionBnd_spatialjoin")
            pVariantArray2.Add("JOIN_ONE_TO_MANY")
            pVariantArray2.Add("KEEP_COMMON")
            pVariantArray2.Add("")
            pVariantArray2.Add("INTERSECT")
            pVariantArray2.Add(defaultMaxDistance)
            CType(pGP, IGeoProcessor).Execute("SpatialJoin_analysis", pVariantArray2, trackcancel)

            If messages IsNot Nothing Then messages.AddMessage("Identify lower elevations for each group drainage boundary...")

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add(AHTempPath & "NOjunctionBnd_spatialjoin")
            pVariantArray2.Add(AHTempPath & "NObnd_Stats")
            pVariantArray2.Add(pHydroJunctionElev.Name & " MIN")
            pVariantArray2.Add("BNDID")
            ' MIN of elevation grouped by BNDID gives the lowest candidate elevation on each
            ' boundary line, written as MIN_ plus the elevation field name in NObnd_Stats.
            CType(pGP, IGeoProcessor).Execute("Statistics_analysis", pVariantArray2, trackcancel)

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add(AHTempPath & "NOjunctionBnd_spatialjoin")
            pVariantArray2.Add("NOjunctionBnd_view")
            pVariantArray2.Add("")
            CType(pGP, IGeoProcessor).Execute("MakeFeatureLayer_management", pVariantArray2, trackcancel)

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add("NOjunctionBnd_view")
            pVariantArray2.Add("BNDID")
            pVariantArray2.Add(AHTempPath & "NObnd_Stats")
            pVariantArray2.Add("BNDID")
            pVariantArray2.Add("KEEP_ALL")
            CType(pGP, IGeoProcessor).Execute("AddJoin_Management", pVariantArray2, trackcancel)

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add("NOjunctionBnd_view")
            pVariantArray2.Add("NEW_SELECTION")
            ' Rows whose elevation equals their boundary's minimum are selected, so each boundary
            ' keeps its lowest junction. Junctions tied at that lowest elevation are all kept.
            pVariantArray2.Add("NOjunctionBnd_spatialjoin." + pHydroJunctionElev.Name + "= NObnd_Stats.MIN_" & pHydroJunctionElev.Name)
            CType(pGP, IGeoProcessor).Execute("SelectLayerByAttribute_management", pVariantArray2, trackcancel)

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add("NOjunctionBnd_view")
            pVariantArray2.Add("NObnd_Stats")
            ' The join is removed before the HydroID join below, so the two joins do not stack on
            ' the view.
            CType(pGP, IGeoProcessor).Execute("RemoveJoin_management", pVariantArray2, Nothing)

            If messages IsNot Nothing Then messages.AddMessage("Identify lower elevations for each group drainage boundary...")

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add("NOjunctionBnd_view")
            pVariantArray2.Add(AHTempPath & "NObnd_Stats1")
            pVariantArray2.Add("BNDID MIN")
            pVariantArray2.Add("HydroID")
            ' MIN of BNDID per HydroID, taken over the lowest-elevation rows, picks one boundary
            ' for a junction that is lowest on several. For example, a junction lowest on
            ' boundaries 3 and 7 gets MIN_BNDID 3.
            CType(pGP, IGeoProcessor).Execute("Statistics_analysis", pVariantArray2, trackcancel)

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add("NOjunctionBnd_view")
            pVariantArray2.Add("HydroID")
            pVariantArray2.Add(AHTempPath & "NObnd_Stats1")
            pVariantArray2.Add("HydroID")
            pVariantArray2.Add("KEEP_ALL")
            CType(pGP, IGeoProcessor).Execute("AddJoin_Management", pVariantArray2, trackcancel)

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add("NOjunctionBnd_view")
            pVariantArray2.Add("NEW_SELECTION")
            ' Only the row whose BNDID equals that minimum is selected, so the junction in the
            ' example is appended once, on boundary 3. Rows of junctions that are lowest nowhere
            ' find no Stats1 match and are left out.
            pVariantArray2.Add("NOjunctionBnd_spatialjoin.BNDID = NObnd_Stats1.MIN_BNDID")
            CType(pGP, IGeoProcessor).Execute("SelectLayerByAttribute_management", pVariantArray2, trackcancel)

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add("NOjunctionBnd_view")
            pVariantArray2.Add("NObnd_Stats1")
            CType(pGP, IGeoProcessor).Execute("RemoveJoin_management", pVariantArray2, Nothing)

            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add("NOjunctionBnd_view")
            pVariantArray2.Add(pGroupJunction.FullDataPathFC)
            pVariantArray2.Add("NO_TEST")
            pVariantArray2.Add("JunctionID JunctionID true true false 4 Long 0 0 ,First,#," + pHydroJunction.FullDataPathFC + ",HydroID,-1,-1;FType FType true true false 30 Text 0 0 ,First,#," + pHydroJunction.FullDataPathFC + ",HYDRAULIC_TYPE_DESC,-1,-1;Elev Elev true true false 8 Double 0 0 ,First,#," + pHydroJunction.FullDataPathFC + ",Elev,-1,-1")
            ' The selected rows of the view are appended with the same field mapping used for the
            ' connection junctions.
            CType(pGP, IGeoProcessor).Execute("Append_management", pVariantArray2, Nothing)

            If messages IsNot Nothing Then messages.AddMessage("Make feature layer SinkPoint_ML1...")
            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add(pSinkPoint.FullDataPathFC)
            pVariantArray2.Add("SinkPoint_ML1")
            ' Only sink points flagged ISTERMINAL = 1 are used to pick sink junctions.
            pVariantArray2.Add(pSinkPointIsTerminal.Name + "= 1")
            CType(pGP, IGeoProcessor).Execute("MakeFeatureLayer_management", pVariantArray2, trackcancel)

            ' Whatever selection this call leaves on _ML1 decides which junctions the next Append
            ' copies.
            GDBHelper.SelectFeaturesByLocationGP(pHydroJunction.Name & "_ML1", "SinkPoint_ML1", "INTERSECT", exMessage)

            If messages IsNot Nothing Then messages.AddMessage("Copying sink Group Junctions")
            pVariantArray1 = New VarArrayClass()
            pVariantArray1.Add(pHydroJunction.Name + "_ML1")
            pVariantArray1.Add(pGroupJunction.FullDataPathFC)
            pVariantArray1.Add("NO_TEST")
            ' Unlike the boundary appends, this mapping has no Elev entry and takes FType from the
            ' junction's FType field rather than its hydraulic type.
            pVariantArray1.Add("JunctionID JunctionID true true false 4 Long 0 0 ,First,#," + pHydroJunction.FullDataPathFC + ",HydroID,-1,-1;FType FType true true false 30 Text 0 0 ,First,#," + pHydroJunction.FullDataPathFC + ",FType,-1,-1")
            CType(pGP, IGeoProcessor).Execute("Append_management", pVariantArray1, Nothing)

            If messages IsNot Nothing Then messages.AddMessage("Make feature layer GroupJunction_ML1...")
            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add(pGroupJunction.FullDataPathFC)
            pVariantArray2.Add(pGroupJunction.Name + "_ML1")
            ' Every GroupJunction row whose FType reads 'Sink Node' is picked, including rows from
            ' the earlier appends if their FType has that value.
            pVariantArray2.Add(pGroupJunctionFType.Name + "= 'Sink Node'")
            CType(pGP, IGeoProcessor).Execute("MakeFeatureLayer_management", pVariantArray2, trackcancel)

            If messages IsNot Nothing Then messages.AddMessage("Populating FType field with SINK...")
            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add(pGroupJunction.Name + "_ML1")
            pVariantArray2.Add(pGroupJunctionFType.Name)
            ' The doubled quotes make the Python expression a string literal, so the field is set
            ' to the text SINK.
            pVariantArray2.Add("""SINK""")
            pVariantArray2.Add("PYTHON")
            CType(pGP, IGeoProcessor).Execute("CalculateField_management", pVariantArray2, trackcancel)

            ' _ML1 is selected again by location, this time against the whole group basin class.
            ' SUBSET_SELECTION below then narrows that result by FType.
            GDBHelper.SelectFeaturesByLocationGP(pHydroJunction.Name & "_ML1", pGroupBasin.FullDataPathFC, "INTERSECT", exMessage)

            If messages IsNot Nothing Then messages.AddMessage("Selecting junctions of ftype Drainage Inlet, Drainage Outlet or Stream Confluence...")
            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add(pHydroJunction.Name + "_ML1")
            pVariantArray2.Add("SUBSET_SELECTION")
            pVariantArray2.Add(pHydroJunctionFType.Name & " in ('Drainage Inlet','Drainage Outlet','Stream Confluence')")
            CType(pGP, IGeoProcessor).Execute("SelectLayerByAttribute_management", pVariantArray2, trackcancel)

            If messages IsNot Nothing Then messages.AddMessage("Copying dendritic Group Boundary Junctions")
            pVariantArray1 = New VarArrayClass()
            pVariantArray1.Add(pHydroJunction.Name + "_ML1")
            pVariantArray1.Add(pGroupJunction.FullDataPathFC)
            pVariantArray1.Add("NO_TEST")
            pVariantArray1.Add("JunctionID JunctionID true true false 4 Long 0 0 ,First,#," + pHydroJunction.FullDataPathFC + ",HydroID,-1,-1;FType FType true true false 30 Text 0 0 ,First,#," + pHydroJunction.FullDataPathFC + ",FType,-1,-1")
            CType(pGP, IGeoProcessor).Execute("Append_management", pVariantArray1, Nothing)

            If messages IsNot Nothing Then messages.AddMessage("Assigning HydroID to group junction features...")
            pVariantArray2 = New VarArrayClass()
            pVariantArray2.Add(pGroupJunction.FullDataPathFC)
            pVariantArray2.Add("OVERWRITE_YES")
            ' HydroIDs are assigned after all three appends, over the whole group junction class
            ' with overwrite on, so rows from each append are covered.
            CType(pGP, IGeoProcessor).Execute("AssignHydroID_archydro", pVariantArray2, trackcancel)

            'clean up
            If messages IsNot Nothing Then messages.AddMessage("Cleaning up views...")

            ' Each view is deleted in its own Try with an empty Catch, so a failed delete neither
            ' stops the remaining deletes nor turns a finished run into a failure.
            Try
                pVariantArray2 = New VarArrayClass()
                pVariantArray2.Add(pHydroJunction.Name + "_ML1")
                CType(pGP, IGeoProcessor).Execute("Delete_management", pVariantArray2, Nothing)
            Catch ex As Exception
            End Try

            Try
                pVariantArray2 = New VarArrayClass()
                pVariantArray2.Add(pGroupBasin.Name + "_deranged")
                CType(pGP, IGeoProcessor).Execute("Delete_management", pVariantArray2, Nothing)
            Catch ex As Exception
            End Try

            Try
                pVariantArray2 = New VarArrayClass()
                pVariantArray2.Add(pHydroJunction.Name + "_bnd")
                CType(pGP, IGeoProcessor).Execute("Delete_management", pVariantArray2, Nothing)
            Catch ex As Exception
            End Try

            Try
                pVariantArray2 = New VarArrayClass()
                pVariantArray2.Add(pHydroJunction.Name + "_candNO")
                CType(pGP, IGeoProcessor).Execute("Delete_management", pVariantArray2, Nothing)
            Catch ex As Exception
            End Try

            Try
                pVariantArray2 = New VarArrayClass()
                pVariantArray2.Add("NOjunctionBnd_view")
                CType(pGP, IGeoProcessor).Execute("Delete_management", pVariantArray2, Nothing)
            Catch ex As Exception
            End Try

            Try
                pVariantArray2 = New VarArrayClass()
                pVariantArray2.Add("SinkPoint_ML1")
                CType(pGP, IGeoProcessor).Execute("Delete_management", pVariantArray2, Nothing)
            Catch ex As Exception
            End Try

            Try
                pVariantArray2 = New VarArrayClass()
                pVariantArray2.Add(pGroupJunction.Name + "_ML1")
                CType(pGP, IGeoProcessor).Execute("Delete_management", pVariantArray2, Nothing)
            Catch ex As Exception
            End Try

            message = "Generating group junctions completed successfully!"

        Catch ex As Exception
            ' Any failure ends here, including the rethrown delete error. The full exception text
            ' goes to both the return value and exMessage, and rows already deleted or appended
            ' are not rolled back.
            exMessage = ex.ToString()
            message = ex.ToString()
        Finally
            '---restore
            If Not pGP Is Nothing Then
                ' Restoring happens on success, failure and the early return alike, because all
                ' three pass through Finally.
                CType(pGP, IGeoProcessor).OverwriteOutput = bOverwrite
                CType(pGP, IGeoProcessor).AddOutputsToMap = bAddOpToMap
            End If

            If Not (pTable Is Nothing) Then
                ' The table from the delete step is released explicitly rather than left to the
                ' garbage collector.
                Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If
            System.Windows.Forms.Application.DoEvents()
            ' Forcing a collection and waiting for finalizers lets COM wrappers left unreferenced
            ' by this run be finalized before the function returns.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

        Return message
    End Function

#End Region

End Class
