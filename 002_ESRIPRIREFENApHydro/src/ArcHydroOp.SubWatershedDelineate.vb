' Two shared hydrology routines of ArcHydroOp. SubWatershedDelineate runs a Spatial Analyst
' watershed over a flow direction raster from given source cells, turns the resulting zones into a
' polygon feature class and returns it, or Nothing on failure. FindNextDownID runs a chain of
' geoprocessing tools that fills each line's NextDownID with the HydroID of a line starting at its
' ToNode, writes -1 where there is none, and rebuilds a companion table named after the feature
' class with an _FS suffix that lists the remaining downstream branches. The two routines share no
' state. FindNextDownID uses one GeoProcessor and a scratch file geodatabase, and its Finally
' block puts back the processor settings it changed.
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.Math
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ArcCatalog
Imports ESRI.ArcGIS.ArcCatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports RAS41
Imports SDF2XML
Imports ESRI.ArcGIS.Editor
Imports VB = Microsoft.VisualBasic

Partial Public Class ArcHydroOp

#Region ".Public Methods."
#Region ".ArcHydro Processing."
    ''' <summary>
    ''' Delineates the area draining to the cells of sourceGeo across the flow direction grid
    ''' flowDirGeo and stores it as polygons called name in workspace. The result is the new polygon
    ''' dataset, or Nothing when the conversion yields nothing or any step throws.
    ''' </summary>
    Public Shared Function SubWatershedDelineate(ByVal workspace As IWorkspace, _
                               ByVal sourceGeo As IGeoDataset, _
                               ByVal flowDirGeo As IGeoDataset, _
                               ByVal name As String, _
                               ByVal exceptionMessage As String) As IGeoDataset
        Dim curGeo As IGeoDataset = Nothing
        Try
            Dim hydroOp As IHydrologyOp = _
               New RasterHydrologyOp
            Dim convOp As IConversionOp = _
            New RasterConversionOp
            ' Watershed gives every cell the value of the source zone it drains to, so the raster
            ' holds one value per source zone; cells draining to no source stay NoData.
            Dim watGeo As IGeoDataset = _
                CType(hydroOp.Watershed(flowDirGeo, sourceGeo), IGeoDataset)
            ' Writes the zone raster as polygons into the target workspace; False leaves the
            ' cell-edge boundaries unsimplified.
            curGeo = _
                convOp.RasterDataToPolygonFeatureData(watGeo, workspace, name, False)
            If curGeo Is Nothing Then
                exceptionMessage = "No delineated subwatershed returned!"
                Return Nothing
            End If
            Return curGeo
        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills NextDownID on fc in place and rebuilds the flow split table beside it. It expects fc
    ''' to have the four named fields and node values that link the lines, so a line's ToNode equals
    ''' the FromNode of each line starting where it ends. Returns True on success. On a missing
    ''' field or a tool failure it returns False with exMessage set. Steps already run, such as a
    ''' deleted _FS table or a partly filled NextDownID, stay as they are.
    ''' </summary>
    Public Shared Function FindNextDownID(ByRef fc As IFeatureClass, _
                                    ByRef flowSplitTable As ITable, _
                                    ByVal fromNodeFieldName As String, _
                                    ByVal toNodeFieldName As String, _
                                    ByVal hydroIDFieldName As String, _
                                    ByVal nextDownIDFieldName As String, _
                                    ByVal featureIDFieldName As String, _
                                    ByRef trackcancel As ITrackCancel, _
                                    ByRef messages As IGPMessages, _
                                    ByRef exMessage As String) As Boolean
        Dim geoProc As IGeoProcessor = Nothing
        Dim bAddOutputsToMap As Boolean
        Dim bOverwriteOutput As Boolean
        Dim ptempGDB As IWorkspace = Nothing
        Dim bGDBCreated As Boolean
        Dim strOldQualifiedFieldNameEnv As String = Nothing
        Try
            Dim tmpUtils As New ApUtilsGen
            Dim gpUtil2 As IGPUtilities2 = New GPUtilities
            Dim tempFolder As String = RasterHelper.GetTempRasterWorkspace("")
            ' The scratch geodatabase AHTemp.gdb under the raster temp folder receives the query
            ' table, its copy and the statistics table.
            ptempGDB = CType(tmpUtils.Try2OpenOrCreateFileGDB(tempFolder, "AHTemp.gdb", 0, bGDBCreated, Nothing, True), IWorkspace)
            Dim tempGDBPath As String = ptempGDB.PathName
            ' A trailing backslash is added so table names can be appended directly:
            ' ...\AHTemp.gdb becomes ...\AHTemp.gdb\ and then ...\AHTemp.gdb\River_querytable.
            If Not tempGDBPath.EndsWith("\") Then
                tempGDBPath &= "\"
            End If
            Dim bFieldMissing As Boolean
            Dim idxFromNode As Integer = fc.FindField(fromNodeFieldName)
            Dim idxToNode As Integer = fc.FindField(toNodeFieldName)
            Dim idxHydroID As Integer = fc.FindField(hydroIDFieldName)
            Dim idxNextDownID As Integer = fc.FindField(nextDownIDFieldName)
            ' FindField returns -1 for an absent name, so any negative index ends the run before
            ' any table or index is touched.
            If idxFromNode < 0 Or idxToNode < 0 Or _
                idxHydroID < 0 Or idxNextDownID < 0 Then
                exMessage = fc.AliasName & " must have FromNode/ToNode/HydroID/NextDownID field"
                bFieldMissing = True
            End If
            If bFieldMissing Then Return False
            Dim inputDS As IDataset = CType(fc, IDataset)
            Dim outputCopyName As String
            Dim fdsName As String
            Try
                ' FeatureDataset is Nothing for a class outside a feature dataset, so reading
                ' BrowseName throws and the empty name marks that case.
                fdsName = fc.FeatureDataset.BrowseName
            Catch ex As Exception
                fdsName = ""
            End Try
            ' inputFullName is the container used to address fc itself: the workspace, or
            ' workspace\dataset. The attribute copy and the _FS table are always addressed at the
            ' workspace root.
            Dim inputFullName As String = inputDS.Workspace.PathName
            If fdsName <> "" Then
                inputFullName = inputFullName & "\" & fdsName
            End If
            geoProc = New GeoProcessor
            ' The caller's AddOutputsToMap and OverwriteOutput values are saved for the Finally
            ' block. Overwrite is switched on because the views and scratch tables reuse fixed
            ' names from run to run.
            bAddOutputsToMap = geoProc.AddOutputsToMap
            bOverwriteOutput = geoProc.OverwriteOutput
            geoProc.AddOutputsToMap = False
            geoProc.OverwriteOutput = True
            ' add environment setting to avoid field name being qualified by table name
            strOldQualifiedFieldNameEnv = CStr(geoProc.GetEnvironmentValue("qualifiedFieldNames"))
            geoProc.SetEnvironmentValue("qualifiedFieldNames", "True")
            'Create stepprogressor
            Dim stepProgressor As IStepProgressor
            ' The cast throws when trackcancel does not implement IStepProgressor. The exception
            ' is swallowed and progress text then goes only to messages.
            Try
                If Not trackcancel Is Nothing Then
                    stepProgressor = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception
            End Try
            Dim argArray As IVariantArray

            'Open Flow Split table
            Try
                ' The ByRef flowSplitTable receives the existing <name>_FS table, or Nothing when
                ' opening it throws, which here just means there is nothing to delete.
                flowSplitTable = gpUtil2.OpenTableFromString(inputDS.Workspace.PathName + "\" + inputDS.BrowseName + "_FS")
            Catch ex As Exception
                flowSplitTable = Nothing
            End Try
            'delete existing Flow Split table
            If Not flowSplitTable Is Nothing Then
                If Not messages Is Nothing Then
                    messages.AddMessage("Deleting Flow Split Table...")
                End If
                argArray = New VarArray
                argArray.Add(inputDS.Workspace.PathName + "\" + inputDS.BrowseName + "_FS")
                ' The old table is dropped up front; the tool chain below builds it again from
                ' scratch.
                geoProc.Execute("Delete_management", argArray, Nothing)
            End If

            'Delete the index from the NextDownID field
            If Not stepProgressor Is Nothing Then
                stepProgressor.Message = "Deleting existing index on NextDownID field..."
                stepProgressor.Show()
            End If
            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Deleting existing index on NextDownID field...")
                End If
                ' Removing the index fails when none exists, and that error is ignored. The index
                ' is rebuilt at the end, once NextDownID holds its final values.
                argArray = New VarArray
                argArray.Add(inputFullName & "\" & inputDS.BrowseName)
                argArray.Add(nextDownIDFieldName & "_Index")
                geoProc.Execute("RemoveIndex_management", argArray, trackcancel)
            Catch ex As Exception
            End Try
            If Not stepProgressor Is Nothing Then
                stepProgressor.Message = "Creating table view of input for join ..."
                stepProgressor.Show()
            End If

            'Create a table view of the input stream feature class
            If Not messages Is Nothing Then
                messages.AddMessage("Creating table view of input for join ...")
            End If
            argArray = New VarArray
            argArray.Add(inputFullName & "\" & inputDS.BrowseName)
            argArray.Add(inputDS.BrowseName & "_mainview")
            ' _mainview is the view of fc that later gets the join and the field calculations, so
            ' writes through it change fc's rows.
            geoProc.Execute("MakeTableView_management", argArray, Nothing)

            'export the attributes of the input features to a new table
            If Not messages Is Nothing Then
                messages.AddMessage("Copying line feature class...")
            End If
            outputCopyName = inputDS.BrowseName & "_copy"
            ' GetTempFileName creates an empty, uniquely named file. Only its base name is kept as
            ' the name of the attribute copy, so repeated runs do not collide, and the file is
            ' deleted at once.
            Dim tempFileName As String = IO.Path.GetTempFileName()
            outputCopyName = System.IO.Path.GetFileNameWithoutExtension(tempFileName)
            IO.File.Delete(tempFileName)
            argArray = New VarArray
            argArray.Add(inputFullName & "\" & inputDS.BrowseName)
            argArray.Add(inputDS.Workspace.PathName & "\" & outputCopyName)
            ' A second physical copy of the attributes lets the same lines appear twice in one
            ' query table: fc as the upstream side and the copy as the downstream side.
            geoProc.Execute("CopyRows_management", argArray, Nothing)
            If Not messages Is Nothing Then
                messages.AddMessage("Creating query table of input for join...")
            End If

            'Create a query table for the upstream input stream
            argArray = New VarArray
            argArray.Add(inputFullName & "\" & inputDS.BrowseName & ";" & _
                            inputDS.Workspace.PathName & "\" & outputCopyName)
            argArray.Add(tempGDBPath & inputDS.BrowseName & "_querytable")
            argArray.Add("USE_KEY_FIELDS")
            argArray.Add("")
            ' Carries only the shape, the upstream HydroID and ToNode, and the downstream HydroID;
            ' each # leaves the alias unset.
            argArray.Add(inputDS.BrowseName & ".shape #;" & _
                         inputDS.BrowseName & "." & hydroIDFieldName & " #;" & _
                         inputDS.BrowseName & "." & toNodeFieldName & " #;" & _
                         outputCopyName & "." & hydroIDFieldName & " #")
            argArray.Add(inputDS.BrowseName & "." & toNodeFieldName & " = " & outputCopyName & "." & fromNodeFieldName & " AND " & _
                         "(" & outputCopyName & "." & fromNodeFieldName & " <> 0 OR " & _
                         outputCopyName & "." & toNodeFieldName & " <> 0)")
            geoProc.Execute("MakeQueryTable_management", argArray, Nothing)


            'Copy the query table
            If Not messages Is Nothing Then
                messages.AddMessage("Copying query table...")
            End If
            argArray = New VarArray
            argArray.Add(tempGDBPath & inputDS.BrowseName & "_querytable")
            argArray.Add(tempGDBPath & inputDS.BrowseName & "_querycopy")
            ' Copying stores the query table as a real table in the scratch geodatabase, with
            ' plain <table>_<field> columns that can be indexed, summarized and joined.
            geoProc.Execute("CopyRows_management", argArray, Nothing)

            'Build index on HydroID field
            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Building index on HydroIDs field...")
                End If
                ' Index builds here only speed up the later steps; each failure is swallowed.
                argArray = New VarArray
                argArray.Add(tempGDBPath & inputDS.BrowseName & "_querycopy")
                argArray.Add(outputCopyName & "_" & hydroIDFieldName)
                argArray.Add("HydroID1_Index")
                argArray.Add("NON_UNIQUE")
                argArray.Add("ASCENDING")
                geoProc.Execute("AddIndex_management", argArray, trackcancel)
            Catch ex As Exception
            End Try
            Try
                argArray = New VarArray
                argArray.Add(tempGDBPath & inputDS.BrowseName & "_querycopy")
                argArray.Add(inputDS.BrowseName & "_" & hydroIDFieldName)
                argArray.Add("HydroID_Index")
                argArray.Add("NON_UNIQUE")
                argArray.Add("ASCENDING")
                geoProc.Execute("AddIndex_management", argArray, trackcancel)
            Catch ex As Exception
            End Try
            'Build index on TO_NODE field
            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Building index on TO_NODE field...")
                End If
                argArray = New VarArray
                argArray.Add(tempGDBPath & inputDS.BrowseName & "_querycopy")
                argArray.Add(inputDS.BrowseName & "_" & toNodeFieldName)
                argArray.Add("TO_NODE1_Index")
                argArray.Add("NON_UNIQUE")
                argArray.Add("ASCENDING")
                geoProc.Execute("AddIndex_management", argArray, trackcancel)
            Catch ex As Exception
            End Try
            If Not messages Is Nothing Then
                messages.AddMessage("Performing summary statistics to identify frequency of next downstream features...")
            End If

            ' summary statistics on the copy based on HydroID
            argArray = New VarArray
            argArray.Add(tempGDBPath & inputDS.BrowseName & "_querycopy")
            argArray.Add(tempGDBPath & inputDS.BrowseName & "_querystats")
            argArray.Add(outputCopyName & "_" & hydroIDFieldName & " COUNT;" & outputCopyName & "_" & hydroIDFieldName & " MIN")
            argArray.Add(inputDS.BrowseName & "_" & hydroIDFieldName)
            geoProc.Execute("Statistics_analysis", argArray, trackcancel)

            ' add join between the original input view and the summary table, based on HydroID and HydroID
            If Not messages Is Nothing Then
                messages.AddMessage("Adding join between input view and stats table based on HydroID/HydroID...")
            End If
            argArray = New VarArray
            argArray.Add(inputDS.BrowseName & "_mainview")
            argArray.Add(hydroIDFieldName)
            argArray.Add(tempGDBPath & inputDS.BrowseName & "_querystats")
            argArray.Add(inputDS.BrowseName & "_" & hydroIDFieldName)
            ' KEEP_ALL keeps lines that have no stats row; their joined MIN is null.
            argArray.Add("KEEP_ALL")
            geoProc.Execute("AddJoin_Management", argArray, trackcancel)

            ' Populate NextDownID field with min value from join
            If Not messages Is Nothing Then
                messages.AddMessage("Populating NextDownID field with initial value...")
            End If
            argArray = New VarArray
            argArray.Add(inputDS.BrowseName & "_mainview")
            argArray.Add(inputDS.BrowseName & "." & nextDownIDFieldName)
            argArray.Add("!" & inputDS.BrowseName & "_querystats.MIN_" & outputCopyName & "_" & hydroIDFieldName & "!")
            argArray.Add("PYTHON")
            geoProc.Execute("CalculateField_management", argArray, trackcancel)

            ' Remove join
            If Not messages Is Nothing Then
                messages.AddMessage("Deleting join...")
            End If
            argArray = New VarArray
            ' Removing the join leaves only fc's own fields in _mainview.
            argArray.Add(inputDS.BrowseName & "_mainview")
            argArray.Add(inputDS.BrowseName & "_querystats")
            geoProc.Execute("RemoveJoin_management", argArray, Nothing)

            If Not messages Is Nothing Then
                messages.AddMessage("Creating table view of records having null NextDownID...")
            End If
            argArray = New VarArray
            argArray.Add(inputDS.BrowseName & "_mainview")
            argArray.Add(inputDS.BrowseName & "_view")
            ' Selects the lines that got no stats row, i.e. lines whose ToNode starts no other
            ' line.
            argArray.Add(inputDS.BrowseName & "." & nextDownIDFieldName & " IS NULL")
            geoProc.Execute("MakeTableView_management", argArray, Nothing)

            ' Populate NextDownID field with -1 if MIN_HydroID is NULL
            If Not messages Is Nothing Then
                messages.AddMessage("Populating null NextDownID with -1...")
            End If
            argArray = New VarArray
            argArray.Add(inputDS.BrowseName & "_view")
            argArray.Add(nextDownIDFieldName)
            ' -1 marks a line with no downstream feature.
            argArray.Add("-1")
            argArray.Add("PYTHON")
            geoProc.Execute("CalculateField_management", argArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Deleting table view...")
            End If
            argArray = New VarArray
            ' Deleting a table view removes only the view, not rows of fc.
            argArray.Add(inputDS.BrowseName & "_view")
            geoProc.Execute("Delete_management", argArray, Nothing)
            ' add join between the original input view and the summary table, based on HydroID and HydroID
            If Not messages Is Nothing Then
                messages.AddMessage("Creating table view of input for join ...")
            End If
            argArray = New VarArray
            ' The copied query rows are joined to the stats again so that each row can be compared
            ' with its group's minimum.
            argArray.Add(tempGDBPath & inputDS.BrowseName & "_querycopy")
            argArray.Add(inputDS.BrowseName & "_queryview")
            geoProc.Execute("MakeTableView_management", argArray, Nothing)


            If Not messages Is Nothing Then
                messages.AddMessage("Adding join between input view and stats table based on HydroID/HydroID...")
            End If
            argArray = New VarArray
            argArray.Add(inputDS.BrowseName & "_queryview")
            argArray.Add(inputDS.BrowseName & "_" & hydroIDFieldName)
            argArray.Add(tempGDBPath & inputDS.BrowseName & "_querystats")
            argArray.Add(inputDS.BrowseName & "_" & hydroIDFieldName)
            argArray.Add("KEEP_ALL")
            geoProc.Execute("AddJoin_Management", argArray, trackcancel)
            'flow split table
            If Not messages Is Nothing Then
                messages.AddMessage("Creating flow split table...")
            End If
            argArray = New VarArray
            argArray.Add(inputDS.BrowseName & "_queryview")
            argArray.Add(inputDS.Workspace.PathName)
            argArray.Add(inputDS.BrowseName & "_FS")
            argArray.Add(inputDS.BrowseName & "_querycopy." & outputCopyName & "_" & hydroIDFieldName & " <> " & inputDS.BrowseName & "_querystats." + "MIN_" & outputCopyName & "_" + hydroIDFieldName)
            ' Field map: FeatureID takes the upstream HydroID and NextDownID takes the downstream
            ' HydroID, both Long with the First merge rule. Each _FS row thus names one extra
            ' downstream branch of a split; a line with a single downstream neighbour gets no row.
            argArray.Add(featureIDFieldName + " " + featureIDFieldName & " true true false 4 Long 0 0 ," & _
                            "First,#," & _
                            tempGDBPath & inputDS.BrowseName & "_querycopy," & _
                            inputDS.BrowseName & "_querycopy." & inputDS.BrowseName & "_" & hydroIDFieldName & ",-1,-1; " & _
                            nextDownIDFieldName & " " + nextDownIDFieldName & " true true false 4 Long 0 0 ," & _
                            "First,#," & _
                            tempGDBPath & inputDS.BrowseName & "_querycopy," & _
                            inputDS.BrowseName & "_querycopy." & outputCopyName & "_" & hydroIDFieldName & ",-1,-1")
            ' Written to the workspace root as <BrowseName>_FS, the same path that was opened and
            ' deleted at the start.
            geoProc.Execute("TableToTable_conversion", argArray, Nothing)

            ' Remove join
            If Not messages Is Nothing Then
                messages.AddMessage("Removing join...")
            End If
            argArray = New VarArray
            ' Cleanup drops the join, the query view, the query table, the main view and then the
            ' attribute copy.
            argArray.Add(inputDS.BrowseName & "_queryview")
            argArray.Add(inputDS.BrowseName & "_querystats")
            geoProc.Execute("RemoveJoin_management", argArray, Nothing)

            ' Delete query view
            If Not messages Is Nothing Then
                messages.AddMessage("Deleting query view...")
            End If
            argArray = New VarArray
            argArray.Add(inputDS.BrowseName & "_queryview")
            geoProc.Execute("Delete_management", argArray, Nothing)

            If Not messages Is Nothing Then
                messages.AddMessage("Deleting query table...")
            End If
            argArray = New VarArray
            argArray.Add(tempGDBPath & inputDS.BrowseName & "_querytable")
            geoProc.Execute("Delete_management", argArray, Nothing)
            ' Delete main view table
            If Not messages Is Nothing Then
                messages.AddMessage("Deleting main view table...")
            End If
            argArray = New VarArray
            argArray.Add(inputDS.BrowseName & "_mainview")
            geoProc.Execute("Delete_management", argArray, Nothing)
            Try
                ' A failure to delete the attribute copy does not fail the run.
                argArray = New VarArray
                argArray.Add(inputDS.Workspace.PathName & "\" & outputCopyName)
                geoProc.Execute("Delete_management", argArray, Nothing)
            Catch ex As Exception
            End Try

            ' Add index to NextDownID field of original
            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Building index on NextDownID field...")
                End If
                argArray = New VarArray
                ' Recreates the NextDownID index on fc that was removed at the start, now that the
                ' values are final.
                argArray.Add(inputFullName & "\" & inputDS.BrowseName)
                argArray.Add(nextDownIDFieldName)
                argArray.Add(nextDownIDFieldName & "_Index")
                argArray.Add("NON_UNIQUE")
                argArray.Add("ASCENDING")
                geoProc.Execute("AddIndex_management", argArray, trackcancel)
            Catch ex As Exception
            End Try
            ' Add index to Flow Split table
            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Building index on FeatureID field in Flow Split table...")
                End If
                argArray = New VarArray
                ' Indexes both _FS columns; as with the other index builds, failures are
                ' swallowed.
                argArray.Add(inputDS.Workspace.PathName & "\" & inputDS.BrowseName & "_FS")
                argArray.Add(featureIDFieldName)
                argArray.Add(featureIDFieldName & "_Index")
                argArray.Add("NON_UNIQUE")
                argArray.Add("ASCENDING")
                geoProc.Execute("AddIndex_management", argArray, trackcancel)
            Catch ex As Exception
            End Try
            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Building index on NextDownID fields in Flow Split table...")
                End If
                argArray = New VarArray
                argArray.Add(inputDS.Workspace.PathName & "\" & inputDS.BrowseName & "_FS")
                argArray.Add(nextDownIDFieldName)
                argArray.Add(nextDownIDFieldName & "_Index")
                argArray.Add("NON_UNIQUE")
                argArray.Add("ASCENDING")
                geoProc.Execute("AddIndex_management", argArray, trackcancel)
            Catch ex As Exception
            End Try
            Return True
        Catch ex As Exception
            ' Any tool failure ends up here; ex.ToString keeps the exception type, message and
            ' stack trace in exMessage.
            exMessage = ex.ToString
            Return False
        Finally
            ' geoProc is still Nothing when the field check returns early, hence the test before
            ' the three saved settings are restored.
            If Not geoProc Is Nothing Then
                geoProc.AddOutputsToMap = bAddOutputsToMap
                geoProc.OverwriteOutput = bOverwriteOutput
                geoProc.SetEnvironmentValue("qualifiedFieldNames", strOldQualifiedFieldNameEnv)
            End If
            If Not ptempGDB Is Nothing Then
                ' The scratch geodatabase's COM object is released explicitly rather than left for
                ' finalization.
                Marshal.ReleaseComObject(ptempGDB)
                ptempGDB = Nothing
            End If
        End Try
    End Function
#End Region
#End Region ' Public Methods


End Class
