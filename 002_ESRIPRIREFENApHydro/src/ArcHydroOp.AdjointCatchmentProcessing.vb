' Builds adjoint catchments in three stages: link each drainage line to the catchment that shares
' its grid cell, point catchments at the catchment downstream, then merge catchment shapes along
' those links into the AdjointCatchment feature class. Almost all table work goes through one
' geoprocessor in a fixed cycle of make table view, add join, calculate a field from the joined
' table, then remove the join. The join must be removed before the next join on the same view, or
' the qualified "table.field" names in later expressions no longer match. Drainage lines without a
' catchment borrow a DrainID from a line one or two steps downstream, using snapshot copies kept
' in a temporary file geodatabase. When a non-empty flow-split table exists, its line-based IDs
' are rewritten as catchment IDs before the merge.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.NetworkAnalysis
Imports System.IO

Partial Public Class ArcHydroOp

#Region "Adjoint Catchment"

    ''' <summary>
    ''' On the normal path the result is whatever MergeShape returns. When a required join already
    ''' exists, it returns the text also placed in exMessage. On any exception it returns a fixed
    ''' error string and puts the full exception text in exMessage. A non-empty tempwkdir that names
    ''' an existing folder is where the temporary file geodatabase is created.
    ''' </summary>
    Public Shared Function AdjointCatchmentProcessing(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByRef tempwkdir As String = "") As String
        Dim dlLayer As ApLayer
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim gGridIDField As ApField
        Dim dlDrainIDField As ApField
        Dim dlNextDownIDField As ApField
        Dim dlHydroIDField As ApField
        Dim dlOmitUpField As ApField

        Dim catchmentLayer As ApLayer
        Dim pCatchFeatureLayer As IFeatureLayer
        Dim pCatchFeatureClass As IFeatureClass
        Dim cGridIDField As ApField
        Dim cHydroIDField As ApField
        Dim cOmitUpField As ApField
        Dim cNextDownIDField As ApField

        Dim catchmentFSLayer As ApLayer
        Dim catchmentFSTable As ITable
        Dim catchmentFSTableDS As IDataset
        Dim catchmentFSFeatureIDField As ApField
        Dim catchmentFSNextDownIDField As ApField

        Dim adjCatchLayer As ApLayer
        Dim adjCatchFeatureClass As IFeatureClass
        Dim adjCatchHydroIDField As ApField
        Dim adjCatchDrainIDField As ApField
        Dim adjCatchGridIDField As ApField

        Dim vBuilder As IVariantArray
        Dim pGPTool As IGeoProcessor
        Dim catchmentFSExist As Boolean
        Dim dblTickCount As Long

        Dim fsTable As ITable
        Dim fsDS As IDataset
        Dim fsFC As String

        Dim pApUtils As New ApUtilsGen
        Dim pDtWorkspace As IWorkspace
        Dim pDtFWorkSpaceName As IWorkspace2
        Dim pDtExisted As Boolean
        Dim pDtGDBname As String
        Dim HasOmitUpArea As Boolean = False
        Dim pQueryfilter As IQueryFilter
        Dim pQueryfilterOA As IQueryFilter
        Dim pGPUtils2 As IGPUtilities2
        Dim pGCGrouping As ISpatialReference

        AdjointCatchmentProcessing = ""

        Try
            ' The GPUtilities object opens tables by path and runs the edit session used to delete
            ' old adjoint catchments; the Catch block relies on it being set before anything can
            ' fail.
            pGPUtils2 = New GPUtilities
            Dim tmpCollection As New dCollection

            'Get the dl layer being processed
            dlLayer = apLayers.GetApLayerByTagName("DrainageLine")
            pFeatureLayer = dlLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass

            ' Get the needed fields from DrainageLine Layer
            gGridIDField = dlLayer.Fields.GetApFieldByTagName("GRIDID")
            dlDrainIDField = dlLayer.Fields.GetApFieldByTagName("DRAINID")
            dlNextDownIDField = dlLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
            dlHydroIDField = dlLayer.Fields.GetApFieldByTagName("HYDROID")
            dlOmitUpField = dlLayer.Fields.GetApFieldByTagName("OMITUP")

            ' UpdateFieldsIndex resolves each tagged field's position in the class; an index of -1
            ' means the field is missing, which later tests such as the OMITUP check depend on.
            dlLayer.Fields.UpdateFieldsIndex(pFeatureClass)

            ' fsFC already ends in a backslash; the flow-split table is expected next to the
            ' drainage lines, named after the layer plus "_FS".
            fsFC = dlLayer.TargetLocation & "\"

            catchmentFSExist = False

            ' look for the layer in the target gdb first
            Try
                ' A failed open is swallowed and leaves fsTable as Nothing, which is then treated
                ' the same as having no flow splits.
                fsTable = pGPUtils2.OpenTableFromString(fsFC & dlLayer.Name & "_FS")
                fsDS = fsTable
            Catch ex As Exception

            End Try

            ' Only a table with at least one row counts. The flag turns true only when both
            ' FEATUREID and NEXTDOWNID resolve in it, using the DrainageLine_FS field map.
            If Not fsTable Is Nothing AndAlso fsTable.RowCount(Nothing) > 0 Then
                catchmentFSExist = False

                Dim flowSplitLayer = apLayers.GetApLayerByTagName("DrainageLine_FS")
                catchmentFSFeatureIDField = flowSplitLayer.Fields.GetApFieldByTagName("FEATUREID")
                catchmentFSNextDownIDField = flowSplitLayer.Fields.GetApFieldByTagName("NEXTDOWNID")

                flowSplitLayer.Fields.UpdateFieldsIndex(fsTable)

                If catchmentFSFeatureIDField.index > -1 And catchmentFSNextDownIDField.index > -1 Then
                    catchmentFSExist = True
                End If
            End If

            ' prepare a query filter for finding Drainage Lines with OMITUP equal to one
            If Not dlOmitUpField Is Nothing AndAlso dlOmitUpField.index > -1 Then
                ' Builds the OMITUP filter for the field's type. A numeric field gives "OMITUP=1";
                ' a string field gives "OMITUP='1'", with the configured field name in place of
                ' OMITUP.
                pQueryfilterOA = New QueryFilter
                Dim checkFieldType As String
                checkFieldType = ""
                If pFeatureClass.Fields.Field(dlOmitUpField.index).Type = esriFieldType.esriFieldTypeString Then checkFieldType = "'"
                pQueryfilterOA.WhereClause = String.Concat(dlOmitUpField.Name, "=", checkFieldType, "1", checkFieldType)
                If Not messages Is Nothing Then messages.AddMessage(pQueryfilterOA.WhereClause & " count: " & pFeatureClass.FeatureCount(pQueryfilterOA))
                ' HasOmitUpArea turns true only if at least one line is flagged. It gates looking
                ' up the catchment OMITUP field, adding it, and copying its values later.
                If pFeatureClass.FeatureCount(pQueryfilterOA) > 0 Then
                    HasOmitUpArea = True
                End If
                ' The filter is released as soon as the count is known; the Finally block checks
                ' it again, so setting it to Nothing avoids a second release.
                If Not pQueryfilterOA Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryfilterOA)
                    pQueryfilterOA = Nothing
                End If
            End If

            'Get the catchment layer
            catchmentLayer = apLayers.GetApLayerByTagName("Catchment")
            pCatchFeatureLayer = catchmentLayer.pLayer
            pCatchFeatureClass = pCatchFeatureLayer.FeatureClass

            cGridIDField = catchmentLayer.Fields.GetApFieldByTagName("GRIDID")
            cHydroIDField = catchmentLayer.Fields.GetApFieldByTagName("HYDROID")
            cNextDownIDField = catchmentLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
            ' When no line is flagged, cOmitUpField stays Nothing; every later use of it sits
            ' behind HasOmitUpArea.
            If HasOmitUpArea Then
                cOmitUpField = catchmentLayer.Fields.GetApFieldByTagName("OMITUP")
            End If
            catchmentLayer.Fields.UpdateFieldsIndex(pCatchFeatureClass)

            ' get Catchment_FS TableView
            catchmentFSLayer = apLayers.GetApLayerByTagName("Catchment_FS")
            ' The Catchment_FS layer is expected to carry a table. Its FEATUREID and NEXTDOWNID
            ' fields replace the ones read from DrainageLine_FS, so later joins and calculations
            ' use the Catchment_FS names.
            catchmentFSTable = catchmentFSLayer.pTable
            catchmentFSTableDS = catchmentFSTable

            catchmentFSFeatureIDField = catchmentFSLayer.Fields.GetApFieldByTagName("FEATUREID")
            catchmentFSNextDownIDField = catchmentFSLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
            catchmentFSLayer.Fields.UpdateFieldsIndex(catchmentFSTable)

            ' get AdjointCatchment layer
            adjCatchLayer = apLayers.GetApLayerByTagName("AdjointCatchment")
            adjCatchFeatureClass = CType(adjCatchLayer.pLayer, IFeatureLayer).FeatureClass
            adjCatchHydroIDField = adjCatchLayer.Fields.GetApFieldByTagName("HYDROID")
            adjCatchDrainIDField = adjCatchLayer.Fields.GetApFieldByTagName("DRAINID")
            adjCatchGridIDField = adjCatchLayer.Fields.GetApFieldByTagName("GRIDID")
            adjCatchLayer.Fields.UpdateFieldsIndex(adjCatchFeatureClass)

            'Add the OMITUP field to the catchments if it is missing
            If (HasOmitUpArea = True) Then
                ' The field is added only when the catchment class lacks it. A string type in the
                ' field map is switched to integer first, so the added field is always an integer.
                If (cOmitUpField.index = -1) Then
                    If (cOmitUpField.FieldType = esriFieldType.esriFieldTypeString) Then
                        cOmitUpField.FieldType = esriFieldType.esriFieldTypeInteger
                    End If
                    ApConfig.AddFieldAO(pCatchFeatureClass, cOmitUpField, messages, "")
                End If
            End If


            Try
                'Delete existing adjoint catchments
                Dim fcount As Integer = adjCatchFeatureClass.FeatureCount(Nothing)
                If fcount > 0 Then
                    If Not messages Is Nothing Then messages.AddMessage("Deleting existing records in " & adjCatchLayer.Name & " (" & fcount & " records)")
                    pGPUtils2.SetupEditSession(adjCatchFeatureClass)
                    CType(adjCatchFeatureClass, ITable).DeleteSearchedRows(Nothing)
                    pGPUtils2.CleanupEditSession(False)
                End If
            Catch ex As Exception
                ' A failure here goes to the outer Catch, which closes the edit session with True
                ' instead of the False used on success.
                Throw
            End Try

            ' DateTime ticks are 100-nanosecond units; the 10,000,000 divisor passed to GetDSMsg
            ' later turns the difference into seconds.
            dblTickCount = System.DateTime.Now.Ticks

            pGPTool = New GeoProcessor
            Dim add2Map As Boolean = pGPTool.AddOutputsToMap
            ' Overwriting is needed because the same view and "_copy" names are created again on
            ' every run.
            pGPTool.OverwriteOutput = True
            vBuilder = New VarArray

            '1. Generate adjoint catchment
            '1.1 prepare drainage line layer for hydroID processing (for finding drainage lines with no associate catchments)
            'check if a join exists between the dl layer and catchment layers
            vBuilder.Add(dlLayer.FullDataPathFC)
            ' "<line layer>_mainview" is the working view of the drainage lines. Once joined, its
            ' fields must be referred to as "<table>.<field>".
            vBuilder.Add(dlLayer.Name & "_mainview")
            pGPTool.Execute("MakeTableView_management", vBuilder, Nothing)

            ' If the line layer already has a join to the catchment table, processing stops here
            ' and the message is returned. The Finally block still runs.
            If (Not GDBHelper.JoinTableExist(pFeatureLayer, CType(pCatchFeatureClass, ITable))) Then
                ' Attribute indexes on both GRIDID fields back the join; each is created only when
                ' no index named "<field>_Index" exists yet.
                If (Not ApConfigWork.pApProgMgr.pUtils.FieldIndexExists(CType(pCatchFeatureClass, ITable), cGridIDField.Name & "_Index")) Then
                    ApConfigWork.pApProgMgr.pUtils.AddFieldIndex(CType(pCatchFeatureClass, ITable), cGridIDField.Name, cGridIDField.Name & "_Index")
                End If
                If (Not ApConfigWork.pApProgMgr.pUtils.FieldIndexExists(CType(pFeatureClass, ITable), gGridIDField.Name & "_Index")) Then
                    ApConfigWork.pApProgMgr.pUtils.AddFieldIndex(CType(pFeatureClass, ITable), gGridIDField.Name, gGridIDField.Name & "_Index")
                End If
                vBuilder = New VarArray
                vBuilder.Add(dlLayer.Name & "_mainview")
                vBuilder.Add(gGridIDField.Name)
                vBuilder.Add(catchmentLayer.FullDataPathFC)
                vBuilder.Add(cGridIDField.Name)
                ' KEEP_ALL keeps lines that share no grid cell with a catchment. The calculation
                ' then leaves their DrainID null, and step 1.2 searches for exactly those lines.
                vBuilder.Add("KEEP_ALL")
                pGPTool.Execute("AddJoin_Management", vBuilder, trackcancel)
            Else
                exMessage = "Join already exists between " & pFeatureLayer.FeatureClass.AliasName & " and " & pCatchFeatureLayer.FeatureClass.AliasName & "."
                Return exMessage
            End If

            ' copy the DrainID field from Catchment to DrainageLine
            vBuilder = New VarArray
            vBuilder.Add(dlLayer.Name & "_mainview")
            vBuilder.Add(dlLayer.Name & "." & dlDrainIDField.Name)
            ' Python field references use the "!table.field!" form. For example, a line on GridID
            ' 7 joined to the catchment with GridID 7 and HydroID 100 gets DrainID 100.
            vBuilder.Add("!" & catchmentLayer.Name & "." & cHydroIDField.Name & "!")
            vBuilder.Add("PYTHON")
            pGPTool.Execute("CalculateField_management", vBuilder, trackcancel)

            Try
                'Remove join between Drainage Line and Catchment to enable StreamToFeature tool, otherwise this will break the code.
                vBuilder = New VarArray
                vBuilder.Add(dlLayer.Name & "_mainview")
                vBuilder.Add(catchmentLayer.Name)
                ' Any error from removing the join is ignored, so a missing join does not stop the
                ' run.
                pGPTool.Execute("RemoveJoin_management", vBuilder, Nothing)
            Catch ex As Exception

            End Try

            '1.2 Check for drainage lines with no associated catchments
            Dim rowCounter As Integer
            pQueryfilter = New QueryFilter
            ' Selects lines still lacking a DrainID; lines whose NextDownID is -1 are left out and
            ' keep a null DrainID.
            pQueryfilter.WhereClause = dlDrainIDField.Name & " IS NULL AND " & dlNextDownIDField.Name & "<> -1"
            If (pFeatureClass.FeatureCount(pQueryfilter) > 0) Then
                'Create a temp directory because the FeatureClassToFeatureClass tool cannot handle the output files if the base directory is in a zipped folder.
                If Not tempwkdir = "" And System.IO.Directory.Exists(tempwkdir) Then
                    pDtGDBname = tempwkdir
                Else
                    pDtGDBname = RasterHelper.GetTempRasterWorkspace("")
                End If
                'Create a temp fGDB for holding temporary results: allows for multiple instances of the tool to run concurrently
                pDtFWorkSpaceName = pApUtils.Try2OpenOrCreateFileGDB(pDtGDBname, "AHTemp.gdb", 0, pDtExisted, Nothing, True)
                pDtWorkspace = CType(pDtFWorkSpaceName, IWorkspace)

                vBuilder = New VarArray
                ' Generate Drainage Line 2 Drainage Line file
                vBuilder.Add(dlLayer.FullDataPathFC)
                ' copy1 is a snapshot of all lines taken before any DrainID is filled in. Both
                ' passes read downstream DrainIDs from these pre-fill snapshots, not from values
                ' set in pass 1.
                vBuilder.Add(pDtWorkspace.PathName & "\" & dlLayer.Name & "_copy1")
                pGPTool.Execute("CopyRows_management", vBuilder, Nothing)

                rowCounter = 0
                Do While rowCounter <> 2
                    rowCounter += 1
                    'get all the drainage lines with no associated catchments
                    If (Not messages Is Nothing) Then messages.AddMessage("Processing " & pFeatureClass.FeatureCount(pQueryfilter) & " line(s) with no associated catchment - level " & rowCounter & "...")
                    'copy the drainage line features to a temp layer
                    vBuilder = New VarArray
                    vBuilder.Add(dlLayer.FullDataPathFC)
                    vBuilder.Add(dlLayer.Name & "_nullDrainID")
                    vBuilder.Add(pQueryfilter.WhereClause)
                    ' The layer is rebuilt each pass from the same where clause, so pass 2 sees
                    ' only lines that pass 1 could not fill.
                    pGPTool.Execute("MakeFeatureLayer_management", vBuilder, trackcancel)
                    vBuilder = New VarArray
                    vBuilder.Add(dlLayer.Name & "_nullDrainID")
                    vBuilder.Add(dlNextDownIDField.Name)
                    vBuilder.Add(pDtWorkspace.PathName & "\" & dlLayer.Name & "_copy" & rowCounter)
                    ' copy2 is copied from a joined view, so its columns carry source-table
                    ' prefixes such as "<line layer>_HydroID" and "<line layer>_copy1_DrainID".
                    ' That is why the join key and the expression differ between passes.
                    If rowCounter = 1 Then
                        vBuilder.Add(dlHydroIDField.Name)
                    Else
                        vBuilder.Add(dlLayer.Name & "_" & dlHydroIDField.Name)
                    End If
                    ' KEEP_COMMON limits the calculation to null lines whose downstream line is
                    ' found in the copy; the others stay null for the next pass.
                    vBuilder.Add("KEEP_COMMON")
                    pGPTool.Execute("AddJoin_Management", vBuilder, trackcancel)
                    vBuilder = New VarArray
                    vBuilder.Add(dlLayer.Name & "_nullDrainID")
                    vBuilder.Add(dlLayer.Name & "." & dlDrainIDField.Name)
                    If rowCounter = 1 Then
                        vBuilder.Add("!" & dlLayer.Name & "_copy" & rowCounter & "." & dlDrainIDField.Name & "!")
                    Else
                        ' In pass 2 the value comes from the copy1 column inside copy2. That
                        ' column holds the snapshot DrainID of the line two steps downstream.
                        vBuilder.Add("!" & dlLayer.Name & "_copy" & rowCounter & "." & dlLayer.Name & "_copy" & rowCounter - 1 & "_" & dlDrainIDField.Name & "!")
                    End If

                    vBuilder.Add("PYTHON")
                    pGPTool.Execute("CalculateField_management", vBuilder, trackcancel)
                    Try
                        vBuilder = New VarArray
                        vBuilder.Add(dlLayer.Name & "_nullDrainID")
                        vBuilder.Add(dlLayer.Name & "_copy" & rowCounter)
                        pGPTool.Execute("RemoveJoin_management", vBuilder, Nothing)
                    Catch ex As Exception

                    End Try
                    vBuilder = New VarArray
                    vBuilder.Add(dlLayer.Name & "_nullDrainID")
                    ' The temporary layer is deleted so the same name can be made again in the
                    ' next pass.
                    pGPTool.Execute("Delete_management", vBuilder, Nothing)

                    ' Stops when no null lines remain or after pass 2. Lines more than two steps
                    ' above any line with a DrainID keep a null DrainID.
                    If ((pFeatureClass.FeatureCount(pQueryfilter) = 0) Or (rowCounter >= 2)) Then
                        Exit Do
                    ElseIf (pFeatureClass.FeatureCount(pQueryfilter) > 0 And rowCounter < 2) Then

                        ' Joins each line's NextDownID to the copy1 row of its downstream line.
                        ' Copying that joined view gives copy2, where every line row also carries
                        ' the snapshot fields of the line below it.
                        vBuilder = New VarArray
                        vBuilder.Add(dlLayer.Name & "_MainView")
                        vBuilder.Add(dlNextDownIDField.Name)
                        vBuilder.Add(pDtWorkspace.PathName & "\" & dlLayer.Name & "_copy" & rowCounter)
                        vBuilder.Add(dlHydroIDField.Name)
                        vBuilder.Add("KEEP_COMMON")
                        pGPTool.Execute("AddJoin_Management", vBuilder, trackcancel)

                        vBuilder = New VarArray
                        vBuilder.Add(dlLayer.Name & "_MainView")
                        vBuilder.Add(pDtWorkspace.PathName & "\" & dlLayer.Name & "_copy" & rowCounter + 1)
                        pGPTool.Execute("CopyRows_management", vBuilder, Nothing)

                        Try
                            vBuilder = New VarArray
                            vBuilder.Add(dlLayer.Name & "_MainView")
                            vBuilder.Add(dlLayer.Name & "_copy" & rowCounter)
                            pGPTool.Execute("RemoveJoin_management", vBuilder, Nothing)
                        Catch ex As Exception

                        End Try
                    End If
                Loop

                ' The filter is released here so the Finally block does not release it twice.
                If Not pQueryfilter Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryfilter)
                    pQueryfilter = Nothing
                End If
            End If

            'Join main views of Drainage Lines and Catchment so that Catchment and Adjoint catchments do not get assigned the HydroID field value from Drainage Lines
            pGPTool.OverwriteOutput = True
            vBuilder = New VarArray
            vBuilder.Add(catchmentLayer.FullDataPathFC)
            vBuilder.Add(catchmentLayer.Name & "_mainview")
            ' "<catchment layer>_mainview" is the working view for the two catchment passes below.
            pGPTool.Execute("MakeTableView_management", vBuilder, Nothing)

            If (Not GDBHelper.JoinTableExist(pCatchFeatureLayer, CType(pFeatureClass, ITable))) Then

                vBuilder = New VarArray
                vBuilder.Add(catchmentLayer.Name & "_mainview")
                vBuilder.Add(cGridIDField.Name)
                vBuilder.Add(dlLayer.FullDataPathFC)
                vBuilder.Add(gGridIDField.Name)
                vBuilder.Add("KEEP_ALL")
                ' Joins catchments to lines on GRIDID, the reverse direction of the earlier join.
                ' The check above guards against a leftover join on the catchment layer.
                pGPTool.Execute("AddJoin_Management", vBuilder, trackcancel)
            Else
                exMessage = "Join already exists between " & pCatchFeatureLayer.FeatureClass.AliasName & " and " & pFeatureLayer.FeatureClass.AliasName & "."
                Return exMessage
            End If

            'Here, we copy the Drainage Line's NextDownID value to the Catchment layer's NextDownID value field for later use.
            vBuilder = New VarArray
            vBuilder.Add(catchmentLayer.Name & "_mainview")
            vBuilder.Add(cNextDownIDField.Name)
            ' After this pass, the catchment NextDownID temporarily holds a line HydroID: the ID
            ' of the line below the catchment's own line.
            vBuilder.Add("!" & dlLayer.Name & "." & dlNextDownIDField.Name & "!")
            vBuilder.Add("PYTHON")
            pGPTool.Execute("CalculateField_management", vBuilder, trackcancel)

            If HasOmitUpArea = True Then
                vBuilder = New VarArray
                vBuilder.Add(catchmentLayer.Name & "_mainview")
                vBuilder.Add(cOmitUpField.Name)
                vBuilder.Add("!" & dlLayer.Name & "." & dlOmitUpField.Name & "!")
                vBuilder.Add("PYTHON")
                ' Copies each line's OMITUP value onto the catchment that shares its grid cell.
                pGPTool.Execute("CalculateField_management", vBuilder, trackcancel)
            End If

            Try
                'Remove join
                vBuilder = New VarArray
                vBuilder.Add(catchmentLayer.Name & "_mainview")
                vBuilder.Add(dlLayer.Name)
                pGPTool.Execute("RemoveJoin_management", vBuilder, Nothing)
            Catch ex As Exception

            End Try

            ' This second join matches the temporary NextDownID with line HydroIDs, which finds
            ' the downstream line of each catchment.
            If (Not GDBHelper.JoinTableExist(pCatchFeatureLayer, CType(pFeatureClass, ITable))) Then
                vBuilder = New VarArray
                vBuilder.Add(catchmentLayer.Name & "_mainview")
                vBuilder.Add(cNextDownIDField.Name)
                vBuilder.Add(dlLayer.FullDataPathFC)
                vBuilder.Add(dlHydroIDField.Name)
                vBuilder.Add("KEEP_COMMON")
                pGPTool.Execute("AddJoin_Management", vBuilder, trackcancel)
            Else
                exMessage = "Join already exists between " & pFeatureLayer.FeatureClass.AliasName & " and " & pCatchFeatureLayer.FeatureClass.AliasName & "."
                Return exMessage
            End If

            'Here, we copy the Drainage Line's DrainID value to the  Catchment layer's NextDownID value field for later use.
            vBuilder = New VarArray
            vBuilder.Add(catchmentLayer.Name & "_mainview")
            vBuilder.Add(cNextDownIDField.Name)
            vBuilder.Add("!" & dlLayer.Name & "." & dlDrainIDField.Name & "!")
            vBuilder.Add("PYTHON")
            pGPTool.Execute("CalculateField_management", vBuilder, trackcancel)

            Try
                'Remove join
                vBuilder = New VarArray
                vBuilder.Add(catchmentLayer.Name & "_mainview")
                vBuilder.Add(dlLayer.Name)
                pGPTool.Execute("RemoveJoin_management", vBuilder, Nothing)
            Catch ex As Exception

            End Try

            'copy the ajoint catchments drain id information to the adjoint catchments
            If catchmentFSExist Then

                Try
                    'The reason why catchment_FS will be joined to adjoint catchment is to get nextdownid column from catchment_FS to adjointcatchment
                    fsTable = pGPUtils2.OpenTableFromString(catchmentFSLayer.TargetLocation & "\" & catchmentFSLayer.Name)
                Catch ex As Exception
                    fsTable = Nothing
                End Try

                If Not messages Is Nothing Then messages.AddMessage("Table: " & catchmentFSLayer.TargetLocation & "\" & catchmentFSLayer.Name & " exist=" & CStr((Not fsTable Is Nothing)) & ", catchmentFSTable is nothing=" & CStr((catchmentFSTable Is Nothing)))

                If Not fsTable Is Nothing Then

                    vBuilder = New VarArray
                    vBuilder.Add(catchmentFSLayer.TargetLocation & "\" & catchmentFSLayer.Name)
                    ' Catchment_FS is emptied and then refilled from the DrainageLine flow-split
                    ' table found in step 1. NO_TEST appends without checking that the schemas
                    ' match.
                    pGPTool.Execute("DeleteRows_management", vBuilder, Nothing)

                    vBuilder = New VarArray
                    vBuilder.Add(fsFC & "\" & fsDS.BrowseName)
                    vBuilder.Add(catchmentFSLayer.TargetLocation & "\" & catchmentFSLayer.Name)
                    vBuilder.Add("NO_TEST")
                    pGPTool.Execute("Append_management", vBuilder, Nothing)

                    If Not messages Is Nothing Then messages.AddMessage("Make Table View")

                    vBuilder = New VarArray
                    vBuilder.Add(catchmentFSLayer.TargetLocation & "\" & catchmentFSLayer.Name)
                    vBuilder.Add(catchmentFSLayer.TargetLocation & "\" & catchmentFSLayer.Name & "_View")
                    pGPTool.Execute("MakeTableView_management", vBuilder, Nothing)

                    vBuilder = New VarArray
                    vBuilder.Add(catchmentFSLayer.TargetLocation & "\" & catchmentFSLayer.Name & "_View")
                    vBuilder.Add(catchmentFSFeatureIDField.Name)
                    vBuilder.Add(dlLayer.FullDataPathFC)
                    vBuilder.Add(dlHydroIDField.Name)
                    vBuilder.Add("KEEP_COMMON")
                    ' Joins each flow-split row's FEATUREID, which is a line HydroID, to the
                    ' drainage line with that HydroID.
                    pGPTool.Execute("AddJoin_Management", vBuilder, trackcancel)

                    vBuilder = New VarArray
                    vBuilder.Add(catchmentFSLayer.TargetLocation & "\" & catchmentFSLayer.Name & "_View")
                    ' The target must be qualified with the Catchment_FS table name because the
                    ' view is joined. FEATUREID is overwritten with that line's DrainID, a
                    ' catchment HydroID.
                    vBuilder.Add(catchmentFSTableDS.BrowseName & "." & catchmentFSFeatureIDField.Name)
                    vBuilder.Add("!" & dlLayer.Name & "." & dlDrainIDField.Name & "!")
                    vBuilder.Add("PYTHON")
                    pGPTool.Execute("CalculateField_management", vBuilder, trackcancel)
                    Try
                        'Remove join  between the drainage line and the new layers to we can access the drainage line fields directly without gridid_1
                        vBuilder = New VarArray
                        vBuilder.Add(catchmentFSLayer.TargetLocation & "\" & catchmentFSLayer.Name & "_View")
                        vBuilder.Add(dlLayer.Name)
                        pGPTool.Execute("RemoveJoin_management", vBuilder, Nothing)
                    Catch ex As Exception

                    End Try

                    vBuilder = New VarArray
                    vBuilder.Add(catchmentFSLayer.TargetLocation & "\" & catchmentFSLayer.Name & "_View")
                    vBuilder.Add(catchmentFSNextDownIDField.Name)
                    vBuilder.Add(dlLayer.Name & "_mainview")
                    vBuilder.Add(dlHydroIDField.Name)
                    vBuilder.Add("KEEP_COMMON")
                    ' Joins to the line main view, which still exists at this point because it is
                    ' deleted only after this block. This join matches on NEXTDOWNID instead.
                    pGPTool.Execute("AddJoin_Management", vBuilder, trackcancel)

                    vBuilder = New VarArray
                    vBuilder.Add(catchmentFSLayer.TargetLocation & "\" & catchmentFSLayer.Name & "_View")
                    vBuilder.Add(catchmentFSTableDS.BrowseName & "." & catchmentFSNextDownIDField.Name)
                    vBuilder.Add("!" & dlLayer.Name & "." & dlDrainIDField.Name & "!")
                    vBuilder.Add("PYTHON")
                    pGPTool.Execute("CalculateField_management", vBuilder, trackcancel)
                    Try
                        'Remove join  between the drainage line and the new layers to we can access the drainage line fields directly without gridid_1
                        vBuilder = New VarArray
                        vBuilder.Add(catchmentFSLayer.TargetLocation & "\" & catchmentFSLayer.Name & "_View")
                        vBuilder.Add(dlLayer.Name)
                        pGPTool.Execute("RemoveJoin_management", vBuilder, Nothing)
                    Catch ex As Exception

                    End Try

                    If Not messages Is Nothing Then messages.AddMessage("Deleting Table View")

                    'deleting Catchment_FS_View
                    vBuilder = New VarArray
                    vBuilder.Add(catchmentFSLayer.TargetLocation & "\" & catchmentFSLayer.Name & "_View")
                    ' The temporary view is deleted so the same path can be made again on the next
                    ' run.
                    pGPTool.Execute("Delete_management", vBuilder, Nothing)
                Else
                    catchmentFSExist = False
                End If
            End If

            'remove table view
            vBuilder = New VarArray
            vBuilder.Add(dlLayer.Name & "_mainview")
            ' Both main views are dropped here; on the early-return paths above they are not
            ' deleted by this method.
            pGPTool.Execute("Delete_management", vBuilder, Nothing)
            'deleting Catchment_mainview
            vBuilder = New VarArray
            vBuilder.Add(catchmentLayer.Name & "_mainview")
            pGPTool.Execute("Delete_management", vBuilder, Nothing)

            If Not messages Is Nothing Then messages.AddMessage("Populate DrainID field in Drainage Line and NextDownID in Catchment completed. (Elapsed Time: " & ApConfigBasic.GetDSMsg(dblTickCount, -1, 10000000, "0.0", "s") & ")")

            '2. Create Adjoint Catchment
            If Not messages Is Nothing Then messages.AddMessage("Generating adjoint catchments...")

            'Note: NextDownID was copied from drainage line to catchment in the previous section
            AdjointCatchmentProcessing = ApHydroConfig.MergeShape(ApConfigWork.pApProgMgr, pCatchFeatureClass, pCatchFeatureClass, adjCatchFeatureClass, catchmentFSTable, cNextDownIDField.Name, 12000, False, False, adjCatchDrainIDField.Name, trackcancel, messages, False)

            'calculating hydroID for adjoint Catchments
            dblTickCount = System.DateTime.Now.Ticks
            vBuilder = New VarArray
            vBuilder.Add(adjCatchLayer.FullDataPathFC)
            vBuilder.Add("")
            ' The Arc Hydro AssignHydroID tool runs on the adjoint class after the merge, with an
            ' empty string as its second parameter.
            pGPTool.Execute("AssignHydroID_archydro", vBuilder, trackcancel)
            If Not messages Is Nothing Then messages.AddMessage("Assign HydroID completed. (Elapsed Time: " & ApConfigBasic.GetDSMsg(dblTickCount, -1, 10000000, "0.0", "s") & ")")

            'create index on adjoint catchments
            If Not ApConfigWork.pApProgMgr.pUtils.FieldIndexExists(CType(adjCatchFeatureClass, ITable), adjCatchDrainIDField.Name & "_Index") Then
                ApConfigWork.pApProgMgr.pUtils.AddFieldIndex(CType(adjCatchFeatureClass, ITable), adjCatchDrainIDField.Name, adjCatchDrainIDField.Name & "_Index")
            End If

            If Not ApConfigWork.pApProgMgr.pUtils.FieldIndexExists(CType(adjCatchFeatureClass, ITable), adjCatchGridIDField.Name & "_Index") Then
                ApConfigWork.pApProgMgr.pUtils.AddFieldIndex(CType(adjCatchFeatureClass, ITable), adjCatchGridIDField.Name, adjCatchGridIDField.Name & "_Index")
            End If

        Catch ex As Exception
            If Not pGPUtils2 Is Nothing Then
                ' Called on any failure, whether or not the delete step opened an edit session.
                pGPUtils2.CleanupEditSession(True)
            End If
            exMessage = ex.ToString
            ' This replaces any result already received from MergeShape, so callers should read
            ' exMessage for the cause.
            AdjointCatchmentProcessing = "Error during Adjoint Catchment Processing."
        Finally
            ' The Finally block also runs on the early Return paths, so the temporary workspace
            ' and query filters are released there too.
            If Not pDtFWorkSpaceName Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDtFWorkSpaceName)
                pDtFWorkSpaceName = Nothing
            End If
            If Not pGCGrouping Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pGCGrouping)
                pGCGrouping = Nothing
            End If
            If Not pQueryfilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryfilter)
                pQueryfilter = Nothing
            End If
            If Not pQueryfilterOA Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryfilterOA)
                pQueryfilterOA = Nothing
            End If
            ' Deletes every subfolder of the system temp folder whose name starts with "AH", not
            ' only folders created by this run.
            ApConfigBasic.DeleteSubFolders(System.IO.Path.GetTempPath, "AH", ApConfigBasic.FolderSearchType.StartsWith)
        End Try
    End Function

#End Region

End Class
