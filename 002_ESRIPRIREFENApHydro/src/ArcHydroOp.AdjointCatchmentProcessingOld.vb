' Builds the adjoint catchment layer, where each catchment gets a polygon that is the union of all
' the area draining into it, tagged with the catchment's HydroID and GridID. It first runs
' geoprocessing joins. These fill DrainID on drainage lines and turn catchment NextDownID into the
' downstream catchment's HydroID. When a drainage-line flow split table exists, they also rebuild
' the catchment flow split table. It then walks the network downstream level by level from the
' head catchments, keeping each finished catchment's accumulated area either in memory or in a
' temporary copy of the catchment class. Finally it runs the AssignHydroID tool on the output and
' returns a status or error string.
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI


Partial Public Class ArcHydroOp


#Region "Adjoint/Catchment Processing"

    ''' <summary>
    ''' Returns a status string: the success text, a message about an existing join or a NULL
    ''' HydroID/GridID, or the exception text. On those failure paths the same text also goes into
    ''' exMessage. apLayers must resolve the tags DrainageLine, Catchment, Catchment_FS and
    ''' AdjointCatchment, plus DrainageLine_FS when side flow is found. tempwkdir is used for the
    ''' temporary file geodatabase only when it is non-empty and names an existing folder. The debug
    ''' argument is not read.
    ''' </summary>
    Public Shared Function AdjointCatchmentProcessingOld(ByVal apLayers As ApFramework.ApLayers, ByVal debug As Int32, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As System.String, Optional ByRef tempwkdir As System.String = "") As String
        ' sMessage is the only value returned, and every path that reaches NormalExit sets it,
        ' including the early GoTo exits.
        Dim sMessage As String
        '---------------------------------------------------------------------------
        'delineate adjoint catchment for all catchments in a catchment feature class 
        '---------------------------------------------------------------------------
        Dim pGPUtilities As IGPUtilities2
        ' Cursors, filters, the temporary workspace and the temporary catchment class are declared
        ' outside the Try so the Finally can release whichever of them were created.
        Dim pCatInputFC As IFeatureClass
        Dim pCatCursor As IFeatureCursor
        Dim pUpCursor As IFeatureCursor
        Dim pFeatureCur As IFeatureCursor
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim pTempCursor As IFeatureCursor
        Dim pQueryFilter2 As IQueryFilter
        Dim pFeature As IFeature
        Dim pUpdateCursor As IFeatureCursor
        Dim pAghTempWorkspace As IWorkspace2
        Dim pSpatialReference As ISpatialReference
        Dim pQueryFilterDrainageLine As IQueryFilter
        Dim pTempCatFC As IFeatureClass
        Dim APUtils As New ApFramework.ApUtilsGen

        Try
            pGPUtilities = New GPUtilitiesClass
            ' dicCatchGridID maps a catchment HydroID string to its GridID. dCollection.Add takes
            ' the item first and the key second, as the HydroID lookups below show.
            Dim dicCatchGridID As dCollection
            Dim intADJCatKK As Long
            ' dicDLIDtoCIDBranch holds catchments whose accumulated upstream area is known, and
            ' dicDLIDtoCIDSideFlow holds those still waiting. Both are keyed by HydroID string;
            ' they store a polygon in the in-memory branch and just the HydroID in the
            ' temporary-copy branch.
            Dim dicDLIDtoCIDBranch As dCollection
            Dim dicDLIDtoCIDSideFlow As dCollection
            Dim pPolygonDic1 As dCollection
            Dim aTempdic As dCollection
            ' dicFlowSplit is keyed by a flow split row's NextDownID and holds its FeatureID, so
            ' looking up a catchment HydroID yields the catchment that sends it split flow.
            Dim dicFlowSplit As dCollection
            Dim level As Long

            dicCatchGridID = New dCollection
            intADJCatKK = 0

            '--------------------------------------------
            'input Drainage Line attribute info
            Dim apDLLayer As ApFramework.ApLayer
            Dim pDLInputFL As IFeatureLayer
            Dim pDLInputFC As IFeatureClass
            Dim In_DrainageLine_GRIDID_Field As ApFramework.ApField
            Dim In_DrainageLine_DRAINID_Field As ApFramework.ApField
            Dim In_DrainageLine_NEXTDOWNID_Field As ApFramework.ApField
            Dim In_DrainageLine_HYDROID_Field As ApFramework.ApField

            apDLLayer = apLayers.GetApLayerByTagName("DrainageLine")
            pDLInputFL = apDLLayer.pLayer
            pDLInputFC = pDLInputFL.FeatureClass

            In_DrainageLine_GRIDID_Field = apDLLayer.Fields.GetApFieldByTagName("GRIDID")
            In_DrainageLine_DRAINID_Field = apDLLayer.Fields.GetApFieldByTagName("DRAINID")
            In_DrainageLine_NEXTDOWNID_Field = apDLLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
            In_DrainageLine_HYDROID_Field = apDLLayer.Fields.GetApFieldByTagName("HYDROID")

            ' The field indexes resolved here are what every later pFeature.Value and pRow.Value
            ' read depends on; without this call the index properties used below would not point
            ' at the feature class columns.
            apDLLayer.Fields.UpdateFieldsIndex(pDLInputFC)

            '--------------------------------------------
            'input Drainage Line flow split table
            Dim strDLTargetPath As String
            Dim bSideFlow As Boolean
            Dim pDLFSTable As ITable
            Dim pDLFSTableDS As IDataset
            Dim In_DrainageLineFS_FEATUREID_Field As ApFramework.ApField
            Dim In_DrainageLineFS_NEXTDOWNID_Field As ApFramework.ApField

            ' The trailing backslash lets the flow split table name "<layer>_FS" be appended
            ' directly to the location.
            strDLTargetPath = apDLLayer.TargetLocation & "\"
            bSideFlow = False
            ' A missing or unreadable flow split table is not an error: the exception is
            ' swallowed, pDLFSTable stays Nothing and side flow stays off.
            Try
                pDLFSTable = pGPUtilities.OpenTableFromString(strDLTargetPath & apDLLayer.Name & "_FS")
                pDLFSTableDS = pDLFSTable
            Catch ex As Exception
            End Try
            ' Side flow is switched on only when the table opened and holds at least one row. The
            ' flag decides both whether the catchment flow split table is rebuilt and whether
            ' dicFlowSplit is consulted during accumulation.
            If Not pDLFSTable Is Nothing AndAlso pDLFSTable.RowCount(Nothing) > 0 Then
                bSideFlow = True
                Dim apDLFSLayer As ApFramework.ApLayer = apLayers.GetApLayerByTagName("DrainageLine_FS")
                In_DrainageLineFS_FEATUREID_Field = apDLFSLayer.Fields.GetApFieldByTagName("FEATUREID")
                In_DrainageLineFS_NEXTDOWNID_Field = apDLFSLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
                apDLFSLayer.Fields.UpdateFieldsIndex(pDLFSTable)
                If In_DrainageLineFS_FEATUREID_Field.index > -1 And In_DrainageLineFS_NEXTDOWNID_Field.index > -1 Then
                    bSideFlow = True
                End If
            End If

            '--------------------------------------------
            'input Catchment attribute info
            Dim In_Catchment_GRIDID_Field As ApFramework.ApField
            Dim In_Catchment_HYDROID_Field As ApFramework.ApField
            Dim In_Catchment_NEXTDOWNID_Field As ApFramework.ApField

            Dim apCatInputLayer As ApFramework.ApLayer
            Dim fcatInputLayer As ESRI.ArcGIS.Carto.IFeatureLayer

            apCatInputLayer = apLayers.GetApLayerByTagName("Catchment")
            fcatInputLayer = apCatInputLayer.pLayer
            pCatInputFC = fcatInputLayer.FeatureClass

            In_Catchment_GRIDID_Field = apCatInputLayer.Fields.GetApFieldByTagName("GRIDID")
            In_Catchment_HYDROID_Field = apCatInputLayer.Fields.GetApFieldByTagName("HYDROID")
            In_Catchment_NEXTDOWNID_Field = apCatInputLayer.Fields.GetApFieldByTagName("NEXTDOWNID")

            apCatInputLayer.Fields.UpdateFieldsIndex(pCatInputFC)

            'CatchmentTable
            Dim apCatTableLayer As ApFramework.ApLayer
            Dim pCatTable As ITable
            Dim pCatTableDS As IDataset
            Dim In_CatchmentTable_FEATUREID_Field As ApFramework.ApField
            Dim In_CatchmentTable_NEXTDOWNID_Field As ApFramework.ApField

            ' The catchment flow split table is reached through its layer entry rather than by
            ' path. Its FEATUREID and NEXTDOWNID values are rewritten below from drainage line
            ' HydroIDs to catchment HydroIDs.
            apCatTableLayer = apLayers.GetApLayerByTagName("Catchment_FS")
            pCatTable = apCatTableLayer.pTable
            pCatTableDS = pCatTable

            In_CatchmentTable_FEATUREID_Field = apCatTableLayer.Fields.GetApFieldByTagName("FEATUREID")
            In_CatchmentTable_NEXTDOWNID_Field = apCatTableLayer.Fields.GetApFieldByTagName("NEXTDOWNID")

            apCatTableLayer.Fields.UpdateFieldsIndex(pCatTable)

            'AdjointCatchment
            Dim apADJCatLayer As ApFramework.ApLayer
            Dim pADJCatFL As IFeatureLayer
            Dim pAdjCatFC As IFeatureClass
            Dim Out_AdjointCat_DRAINID_Field As ApFramework.ApField
            Dim Out_AdjointCat_Grid_Field As ApFramework.ApField

            apADJCatLayer = apLayers.GetApLayerByTagName("AdjointCatchment")
            pADJCatFL = apADJCatLayer.pLayer
            pAdjCatFC = pADJCatFL.FeatureClass
            apADJCatLayer.Fields.GetApFieldByTagName("HYDROID")
            Out_AdjointCat_DRAINID_Field = apADJCatLayer.Fields.GetApFieldByTagName("DRAINID")
            Out_AdjointCat_Grid_Field = apADJCatLayer.Fields.GetApFieldByTagName("GRIDID")

            ' Only the DRAINID and GRIDID indexes are used when writing output rows; the output
            ' HydroID is left to the AssignHydroID step at the end.
            apADJCatLayer.Fields.UpdateFieldsIndex(pAdjCatFC)

            'removing all existing records in adjoint catchment layer
            Dim icount As Int32
            ' Existing output rows are removed before processing, so every run rebuilds the
            ' layer from scratch. A failure here ends the run with an error.
            Try
                icount = pAdjCatFC.FeatureCount(Nothing)
                If icount > 0 Then
                    'delete all existing records
                    If Not messages Is Nothing Then
                        messages.AddMessage("Deleting existing records in " & apADJCatLayer.Name & " (" & icount & " records)")
                    End If
                    pGPUtilities.SetupEditSession(pAdjCatFC)
                    CType(pAdjCatFC, ITable).DeleteSearchedRows(Nothing)
                    pGPUtilities.CleanupEditSession(False)
                End If
            Catch ex As Exception
                Throw
            End Try

            ' The variable is declared without a value, so it starts at 0 and is always set to
            ' 500. Both accumulation loops stop once the level counter exceeds it, so at most 501
            ' passes run.
            Dim intADJCatGPInternalMax As Int32
            If intADJCatGPInternalMax = 0 Then
                intADJCatGPInternalMax = 500
            End If

            '------------------------------------------------------------
            'geoprocessing: populate DrainID and NextDownID through joins
            Dim pGP As IGeoProcessor
            Dim bAddOutputsToMap As Boolean
            Dim parameters As IVariantArray

            ' One GeoProcessor runs every tool below. OverwriteOutput lets a rerun replace views
            ' and temporary copies of the same name, and bAddOutputsToMap keeps the caller's
            ' setting so it can be restored after the temporary catchment copy.
            pGP = New GeoProcessor
            bAddOutputsToMap = pGP.AddOutputsToMap
            If Not messages Is Nothing Then
                messages.AddMessage("Creating table view of DrainageLine input ...")
            End If
            pGP.OverwriteOutput = True
            parameters = New VarArray
            ' Joins are attached to the table view "<layer>_mainview" rather than to the feature
            ' class itself, so each join can later be dropped with RemoveJoin and the view
            ' deleted.
            parameters.Add(apDLLayer.FullDataPathFC)
            parameters.Add(apDLLayer.Name & "_mainview")
            pGP.Execute("MakeTableView_management", parameters, Nothing)
            ' If the drainage line layer already carries a join to the catchments, the run stops
            ' here with a message. The GoTo still passes through the Finally cleanup before
            ' returning.
            If Not GDBHelper.JoinTableExist(pDLInputFL, pCatInputFC) Then
                If Not messages Is Nothing Then
                    messages.AddMessage("Creating join between DrainageLine and Catchment using GridID/GridID")
                End If
                parameters = New VarArray
                parameters.Add(apDLLayer.Name & "_mainview")
                parameters.Add(In_DrainageLine_GRIDID_Field.Name)
                parameters.Add(apCatInputLayer.FullDataPathFC)
                parameters.Add(In_Catchment_GRIDID_Field.Name)
                ' KEEP_ALL keeps drainage lines whose GridID matches no catchment in the view, so
                ' every line's DrainID is recalculated. Lines with no match are the ones the
                ' null-DrainID passes below try to fill.
                parameters.Add("KEEP_ALL")
                pGP.Execute("AddJoin_Management", parameters, trackcancel)
            Else
                exMessage = "Join already exists between " & pDLInputFL.FeatureClass.AliasName & " and " & fcatInputLayer.FeatureClass.AliasName & "."
                sMessage = exMessage : GoTo NormalExit
            End If
            If Not messages Is Nothing Then
                messages.AddMessage("Populating DrainID field in Drainage Line")
            End If
            parameters = New VarArray
            parameters.Add(apDLLayer.Name & "_mainview")
            ' The target field is qualified with the layer name because the joined view exposes
            ' columns as "<table>.<field>". The bracketed expression reads the joined catchment's
            ' HydroID.
            parameters.Add(apDLLayer.Name & "." & In_DrainageLine_DRAINID_Field.Name)
            parameters.Add("[" & apCatInputLayer.Name & "." & In_Catchment_HYDROID_Field.Name & "]")
            pGP.Execute("CalculateField_management", parameters, trackcancel)
            ' RemoveJoin errors are swallowed, so a join that is already gone does not abort the
            ' run.
            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Removing Join between Drainage Line and Catchment")
                End If
                parameters = New VarArray
                parameters.Add(apDLLayer.Name & "_mainview")
                parameters.Add(apCatInputLayer.Name)
                pGP.Execute("RemoveJoin_management", parameters, Nothing)
            Catch ex As Exception
            End Try

            'drainage lines with no associated catchment
            Dim strTempWkDir As String
            Dim bExistAGHTW As Boolean
            Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
            Dim strRaster As String
            Dim intNullLevel As Integer

            pQueryFilterDrainageLine = New QueryFilter
            ' Selects lines that got no DrainID from a catchment and are not outlets; -1 is taken
            ' as the NextDownID of a line with nothing downstream.
            pQueryFilterDrainageLine.WhereClause = In_DrainageLine_DRAINID_Field.Name & " IS NULL AND " & In_DrainageLine_NEXTDOWNID_Field.Name & "<> -1"
            ' The whole null-DrainID step, including creating the temporary geodatabase, is
            ' skipped when every non-outlet line already has a DrainID.
            If pDLInputFC.FeatureCount(pQueryFilterDrainageLine) > 0 Then
                ' tempwkdir is used when it is non-empty and exists; otherwise a temp raster
                ' workspace is used. AHTemp.gdb in that folder holds the drainage line copies used
                ' for the self-joins.
                If Not tempwkdir = "" And IO.Directory.Exists(tempwkdir) = True Then
                    strTempWkDir = tempwkdir
                Else
                    strTempWkDir = RasterHelper.GetTempRasterWorkspace("")
                End If
                pAghTempWorkspace = APUtils.Try2OpenOrCreateFileGDB(strTempWkDir, "AHTemp.gdb", 0, bExistAGHTW, Nothing, True)
                pWorkspace = pAghTempWorkspace
                parameters = New VarArray
                parameters.Add(apDLLayer.FullDataPathFC)
                parameters.Add(pWorkspace.PathName & "\" & apDLLayer.Name & "_copy1")
                ' copy1 is a snapshot of every drainage line, so the null lines can be joined to
                ' their downstream line without joining the feature class to itself.
                pGP.Execute("CopyRows_management", parameters, Nothing)
                intNullLevel = 0
                ' At most two passes run, each reaching one line further downstream. Example: L1
                ' and L2 have no catchment, L1 drains to L2, and L2 drains to L3 with DrainID 30.
                ' Pass 1 joins L1 to L2 in copy1 (still null) and L2 to L3, so L2 gets 30. Pass 2
                ' joins L1's NextDownID to L2's row in copy2, whose copied DrainID is L3's 30, so
                ' L1 gets 30. A line three or more steps from a catchment stays null.
                Do While intNullLevel <> 2
                    intNullLevel = intNullLevel + 1
                    If Not messages Is Nothing Then
                        messages.AddMessage("Processing " & pDLInputFC.FeatureCount(pQueryFilterDrainageLine) & " line(s) with no associated catchment - level " & intNullLevel & "...")
                    End If
                    parameters = New VarArray
                    parameters.Add(apDLLayer.FullDataPathFC)
                    ' The layer is rebuilt in each pass with the same where clause, so lines
                    ' filled in pass 1 no longer appear in pass 2.
                    parameters.Add(apDLLayer.Name & "_nullDrainID")
                    parameters.Add(pQueryFilterDrainageLine.WhereClause)
                    pGP.Execute("MakeFeatureLayer_management", parameters, trackcancel)
                    parameters = New VarArray
                    parameters.Add(apDLLayer.Name & "_nullDrainID")
                    parameters.Add(In_DrainageLine_NEXTDOWNID_Field.Name)
                    parameters.Add(pWorkspace.PathName & "\" & apDLLayer.Name & "_copy" & intNullLevel)
                    ' copy1 keeps the plain field names, but copy2 is written from a joined view,
                    ' so its columns carry the source table prefix, such as "<layer>_HYDROID" and
                    ' "<layer>_copy1_DRAINID".
                    If intNullLevel = 1 Then
                        parameters.Add(In_DrainageLine_HYDROID_Field.Name)
                    Else
                        parameters.Add(apDLLayer.Name & "_" & In_DrainageLine_HYDROID_Field.Name)
                    End If
                    parameters.Add("KEEP_COMMON")
                    pGP.Execute("AddJoin_Management", parameters, trackcancel)
                    parameters = New VarArray
                    parameters.Add(apDLLayer.Name & "_nullDrainID")
                    parameters.Add(apDLLayer.Name & "." & In_DrainageLine_DRAINID_Field.Name)
                    If intNullLevel = 1 Then
                        parameters.Add("[" & apDLLayer.Name & "_copy" & intNullLevel & "." & In_DrainageLine_DRAINID_Field.Name & "]")
                    Else
                        parameters.Add("[" & apDLLayer.Name & "_copy" & intNullLevel & "." & apDLLayer.Name & "_copy" & (intNullLevel - 1) & "_" & In_DrainageLine_DRAINID_Field.Name & "]")
                    End If
                    ' KEEP_COMMON leaves only null lines that found their downstream line in the
                    ' copy, so only those lines are written here.
                    pGP.Execute("CalculateField_management", parameters, trackcancel)
                    Try
                        parameters = New VarArray
                        parameters.Add(apDLLayer.Name & "_nullDrainID")
                        parameters.Add(apDLLayer.Name & "_copy" & intNullLevel)
                        pGP.Execute("RemoveJoin_management", parameters, Nothing)
                    Catch ex As Exception
                    End Try
                    parameters = New VarArray
                    parameters.Add(apDLLayer.Name & "_nullDrainID")
                    ' The temporary layer is deleted so the next pass can recreate it under the
                    ' same name.
                    pGP.Execute("Delete_management", parameters, Nothing)
                    ' The loop ends as soon as no null line remains or after pass 2, so copy2 is
                    ' built only when a second pass will use it.
                    If pDLInputFC.FeatureCount(pQueryFilterDrainageLine) = 0 Or intNullLevel >= 2 Then
                        Exit Do
                    End If
                    If pDLInputFC.FeatureCount(pQueryFilterDrainageLine) > 0 And intNullLevel < 2 Then
                        ' copy2 joins every drainage line to its downstream line in copy1 and
                        ' copies the joined rows. Each row therefore carries its downstream line's
                        ' DrainID as it stood in copy1.
                        parameters = New VarArray
                        parameters.Add(apDLLayer.Name & "_MainView")
                        parameters.Add(In_DrainageLine_NEXTDOWNID_Field.Name)
                        parameters.Add(pWorkspace.PathName & "\" & apDLLayer.Name & "_copy" & intNullLevel)
                        parameters.Add(In_DrainageLine_HYDROID_Field.Name)
                        parameters.Add("KEEP_COMMON")
                        pGP.Execute("AddJoin_Management", parameters, trackcancel)
                        parameters = New VarArray
                        parameters.Add(apDLLayer.Name & "_MainView")
                        parameters.Add(pWorkspace.PathName & "\" & apDLLayer.Name & "_copy" & (intNullLevel + 1))
                        pGP.Execute("CopyRows_management", parameters, Nothing)
                        Try
                            parameters = New VarArray
                            parameters.Add(apDLLayer.Name & "_MainView")
                            parameters.Add(apDLLayer.Name & "_copy" & intNullLevel)
                            pGP.Execute("RemoveJoin_management", parameters, Nothing)
                        Catch ex As Exception
                        End Try
                    End If
                Loop
                ' The filter is released as soon as the null-DrainID step ends; setting it to
                ' Nothing keeps the Finally from releasing it again.
                If Not pQueryFilterDrainageLine Is Nothing Then
                    Marshal.ReleaseComObject(pQueryFilterDrainageLine)
                    pQueryFilterDrainageLine = Nothing
                End If
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Creating table view of Catchment input ...")
            End If
            ' The catchment side gets its own table view so that its joins can be added and
            ' removed the same way as on the drainage line view.
            pGP.OverwriteOutput = True
            parameters = New VarArray
            parameters.Add(apCatInputLayer.FullDataPathFC)
            parameters.Add(apCatInputLayer.Name & "_mainview")
            pGP.Execute("MakeTableView_management", parameters, Nothing)
            ' The same guard applies on the catchment side: an existing join from catchments to
            ' drainage lines ends the run with a message.
            If Not GDBHelper.JoinTableExist(fcatInputLayer, pDLInputFC) Then
                If Not messages Is Nothing Then
                    messages.AddMessage("Creating join between Catchment and Drainage Line using GridID/GridID")
                End If
                parameters = New VarArray
                parameters.Add(apCatInputLayer.Name & "_mainview")
                parameters.Add(In_Catchment_GRIDID_Field.Name)
                parameters.Add(apDLLayer.FullDataPathFC)
                parameters.Add(In_DrainageLine_GRIDID_Field.Name)
                parameters.Add("KEEP_ALL")
                pGP.Execute("AddJoin_Management", parameters, trackcancel)
            Else
                exMessage = "Join already exists between " & fcatInputLayer.FeatureClass.AliasName & " and " & pDLInputFL.FeatureClass.AliasName & "."
                sMessage = exMessage : GoTo NormalExit
            End If
            If Not messages Is Nothing Then
                messages.AddMessage("Populating NextDownID in Catchment with HydroID of associated NextDown Drainage Line")
            End If
            parameters = New VarArray
            parameters.Add(apCatInputLayer.Name & "_mainview")
            parameters.Add(In_Catchment_NEXTDOWNID_Field.Name)
            parameters.Add("[" & apDLLayer.Name & "." & In_DrainageLine_NEXTDOWNID_Field.Name & "]")
            pGP.Execute("CalculateField_management", parameters, trackcancel)
            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Removing Join between Catchment and Drainage Line")
                End If
                parameters = New VarArray
                parameters.Add(apCatInputLayer.Name & "_mainview")
                parameters.Add(apDLLayer.Name)
                pGP.Execute("RemoveJoin_management", parameters, Nothing)
            Catch ex As Exception
            End Try
            ' The GridID join was removed just above. If any join is still present at this point,
            ' the run stops here with a message.
            If Not GDBHelper.JoinTableExist(fcatInputLayer, pDLInputFC) Then
                If Not messages Is Nothing Then
                    messages.AddMessage("Creating join between Catchment and Drainage Line using NextDownID/HydroID")
                End If
                parameters = New VarArray
                parameters.Add(apCatInputLayer.Name & "_mainview")
                parameters.Add(In_Catchment_NEXTDOWNID_Field.Name)
                parameters.Add(apDLLayer.FullDataPathFC)
                parameters.Add(In_DrainageLine_HYDROID_Field.Name)
                ' KEEP_COMMON limits the second calculation to catchments whose NextDownID matched
                ' a line HydroID; all other catchments keep the value from the first step.
                parameters.Add("KEEP_COMMON")
                pGP.Execute("AddJoin_Management", parameters, trackcancel)
            Else
                exMessage = "Join already exists between " & pDLInputFL.FeatureClass.AliasName & " and " & fcatInputLayer.FeatureClass.AliasName & "."
                sMessage = exMessage : GoTo NormalExit
            End If
            If Not messages Is Nothing Then
                messages.AddMessage("Populating NextDownID in Catchment with HydroID of associated NextDown Catchment")
            End If
            parameters = New VarArray
            parameters.Add(apCatInputLayer.Name & "_mainview")
            parameters.Add(In_Catchment_NEXTDOWNID_Field.Name)
            parameters.Add("[" & apDLLayer.Name & "." & In_DrainageLine_DRAINID_Field.Name & "]")
            pGP.Execute("CalculateField_management", parameters, trackcancel)
            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Removing Join between Catchment and Drainage Line")
                End If
                parameters = New VarArray
                parameters.Add(apCatInputLayer.Name & "_mainview")
                parameters.Add(apDLLayer.Name)
                pGP.Execute("RemoveJoin_management", parameters, Nothing)
            Catch ex As Exception
            End Try

            'flow split table
            If bSideFlow Then
                If Not messages Is Nothing Then
                    messages.AddMessage("Delete any existing row in Catchment Flow Split Table")
                End If
                parameters = New VarArray
                parameters.Add(apCatTableLayer.TargetLocation & "\" & apCatTableLayer.Name)
                ' Emptying the table first means it holds only the rows appended in this run.
                pGP.Execute("DeleteRows_management", parameters, Nothing)
                If Not messages Is Nothing Then
                    messages.AddMessage("Copy Drainage Line Flow Split Table into Catchment Flow Split Table")
                End If
                parameters = New VarArray
                parameters.Add(strDLTargetPath & "\" & pDLFSTableDS.BrowseName)
                parameters.Add(apCatTableLayer.TargetLocation & "\" & apCatTableLayer.Name)
                ' The "TEST" schema type asks Append to require matching field definitions between
                ' the two flow split tables.
                parameters.Add("TEST")
                pGP.Execute("Append_management", parameters, Nothing)
                If Not messages Is Nothing Then
                    messages.AddMessage("Make Table View")
                End If
                parameters = New VarArray
                parameters.Add(apCatTableLayer.TargetLocation & "\" & apCatTableLayer.Name)
                parameters.Add(apCatTableLayer.TargetLocation & "\" & apCatTableLayer.Name & "_View")
                pGP.Execute("MakeTableView_management", parameters, Nothing)
                If Not messages Is Nothing Then
                    messages.AddMessage("Creating join between Catchment_FS and Drainage Line using FeatureID/HydroID")
                End If
                parameters = New VarArray
                parameters.Add(apCatTableLayer.TargetLocation & "\" & apCatTableLayer.Name & "_View")
                parameters.Add(In_CatchmentTable_FEATUREID_Field.Name)
                parameters.Add(apDLLayer.FullDataPathFC)
                parameters.Add(In_DrainageLine_HYDROID_Field.Name)
                parameters.Add("KEEP_COMMON")
                pGP.Execute("AddJoin_Management", parameters, trackcancel)
                If Not messages Is Nothing Then
                    messages.AddMessage("Populating FeatureID in Catchment FS with HydroID of associated Catchment")
                End If
                parameters = New VarArray
                parameters.Add(apCatTableLayer.TargetLocation & "\" & apCatTableLayer.Name & "_View")
                ' The target field is qualified with the table's browse name because the view is
                ' joined. The expression reads the DrainID of the line whose HydroID equals
                ' FEATUREID.
                parameters.Add(pCatTableDS.BrowseName & "." & In_CatchmentTable_FEATUREID_Field.Name)
                parameters.Add("[" & apDLLayer.Name & "." & In_DrainageLine_DRAINID_Field.Name & "]")
                pGP.Execute("CalculateField_management", parameters, trackcancel)
                Try
                    If Not messages Is Nothing Then
                        messages.AddMessage("Removing Join between Catchment FS and Drainage Line")
                    End If
                    parameters = New VarArray
                    parameters.Add(apCatTableLayer.TargetLocation & "\" & apCatTableLayer.Name & "_View")
                    parameters.Add(apDLLayer.Name)
                    pGP.Execute("RemoveJoin_management", parameters, Nothing)
                Catch ex As Exception
                End Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Creating join between Catchment_FS and Drainage Line using NextDownID/HydroID")
                End If
                parameters = New VarArray
                parameters.Add(apCatTableLayer.TargetLocation & "\" & apCatTableLayer.Name & "_View")
                parameters.Add(In_CatchmentTable_NEXTDOWNID_Field.Name)
                ' This join targets the drainage line main view, which still exists at this point
                ' because it is deleted only after the flow split work. KEEP_ALL keeps unmatched
                ' rows in the view.
                parameters.Add(apDLLayer.Name & "_mainview")
                parameters.Add(In_DrainageLine_HYDROID_Field.Name)
                parameters.Add("KEEP_ALL")
                pGP.Execute("AddJoin_Management", parameters, trackcancel)
                If Not messages Is Nothing Then
                    messages.AddMessage("Populating NextDownID in Catchment FS with HydroID of associated NextDown")
                End If
                parameters = New VarArray
                parameters.Add(apCatTableLayer.TargetLocation & "\" & apCatTableLayer.Name & "_View")
                parameters.Add(pCatTableDS.BrowseName & "." & In_CatchmentTable_NEXTDOWNID_Field.Name)
                parameters.Add("[" & apDLLayer.Name & "." & In_DrainageLine_DRAINID_Field.Name & "]")
                pGP.Execute("CalculateField_management", parameters, trackcancel)
                Try
                    If Not messages Is Nothing Then
                        messages.AddMessage("Removing Join between Catchment FS and Drainage Line")
                    End If
                    parameters = New VarArray
                    parameters.Add(apCatTableLayer.TargetLocation & "\" & apCatTableLayer.Name & "_View")
                    parameters.Add(apDLLayer.Name)
                    pGP.Execute("RemoveJoin_management", parameters, Nothing)
                Catch ex As Exception
                End Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Deleting Table View")
                End If
                ' The flow split view and both main views are deleted after their last use, so no
                ' view or join made here outlives the run.
                parameters = New VarArray
                parameters.Add(apCatTableLayer.TargetLocation & "\" & apCatTableLayer.Name & "_View")
                pGP.Execute("Delete_management", parameters, Nothing)
            End If
            If Not messages Is Nothing Then
                messages.AddMessage("Deleting Drainage Line View")
            End If
            parameters = New VarArray
            parameters.Add(apDLLayer.Name & "_mainview")
            pGP.Execute("Delete_management", parameters, Nothing)
            If Not messages Is Nothing Then
                messages.AddMessage("Deleting Catchment View")
            End If
            parameters = New VarArray
            parameters.Add(apCatInputLayer.Name & "_mainview")
            pGP.Execute("Delete_management", parameters, Nothing)

            'reading the flow split table
            Dim pRow As IRow
            Dim sinstring As String
            Dim strNextDown As String
            ' Reads the rebuilt catchment flow split table into dicFlowSplit. Concatenating with
            ' "" turns a NULL into "", so rows with an empty FeatureID or NextDownID are skipped.
            If bSideFlow Then
                dicFlowSplit = New dCollection
                pCursor = pCatTable.Search(Nothing, False)
                pRow = pCursor.NextRow
                Do While Not pRow Is Nothing
                    sinstring = CStr("" & pRow.Value(In_CatchmentTable_FEATUREID_Field.index))
                    strNextDown = CStr("" & pRow.Value(In_CatchmentTable_NEXTDOWNID_Field.index))
                    If Not sinstring = "" And Not strNextDown = "" Then
                        dicFlowSplit.Add(sinstring, strNextDown)
                    End If
                    pRow = pCursor.NextRow
                Loop
            End If
            ' pCursor stays Nothing when side flow is off, so this release only happens after the
            ' flow split read.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            '------------------------------------------------------------
            'Processing each catchment
            Dim pCatFeature As IFeature
            Dim pUpFeature As IFeature
            Dim pFeatureBuffer As IFeatureBuffer
            Dim pQueryFilter As IQueryFilter
            Dim intCatGRIDID As Long
            Dim intCatHydroID As Long
            Dim catID As Long
            Dim objtempo As Object
            Dim objtempn As Object
            Dim bReady As Boolean
            Dim bUpAtMain As Boolean
            Dim bDone As Boolean
            Dim bLargeData As Boolean
            Dim PctCnt As Long
            Dim FinalUpstreamCat As Long
            Dim AdjointCatPolygon As IGeometry
            Dim pAdjointCatPolyUp As IGeometry
            Dim pGeom As IGeometry
            Dim ipolgon As IGeometry
            Dim pGeometryBag As IGeometryBag
            Dim pEnumGeometry As IEnumGeometry
            Dim searchinstring As String

            bReady = False
            pQueryFilter = New QueryFilter
            ' PctCnt is the total catchment count, used both for progress messages and for
            ' choosing the processing branch below.
            PctCnt = pCatInputFC.FeatureCount(Nothing)

            If Not messages Is Nothing Then
                messages.AddMessage("Processing all upstream catchments...")
            End If

            bLargeData = False
            ' A PctCnt of 250 gives True and selects the temporary-copy branch; a count of 0
            ' selects the in-memory branch.
            If PctCnt > 0 Then
                bLargeData = True
            End If

            '*******************************************************************************************************'
            'processing with geometries kept in memory
            '*******************************************************************************************************'
            If Not bLargeData Then
                ' Classification pass. Each catchment must have a non-NULL HydroID and GridID,
                ' otherwise the run stops with a message. A catchment that no other catchment
                ' names as NextDownID is a head: unless a flow split row feeds it, its own shape
                ' is its accumulated area and it goes straight to the finished set. Every other
                ' catchment waits in the pending set together with its own shape.
                pCatCursor = pCatInputFC.Search(Nothing, False)
                pCatFeature = pCatCursor.NextFeature
                FinalUpstreamCat = 0
                bDone = False
                dicDLIDtoCIDBranch = New dCollection
                dicDLIDtoCIDSideFlow = New dCollection
                Do While Not pCatFeature Is Nothing
                    objtempo = pCatFeature.Value(In_Catchment_HYDROID_Field.index)
                    If IsDBNull(objtempo) Then
                        exMessage = In_Catchment_HYDROID_Field.Name & " field in the " & apCatInputLayer.Name & " feature class cannot contain NULL values."
                        sMessage = exMessage : GoTo NormalExit
                    End If
                    intCatHydroID = objtempo
                    objtempn = pCatFeature.Value(In_Catchment_GRIDID_Field.index)
                    If IsDBNull(objtempn) Then
                        exMessage = In_Catchment_GRIDID_Field.Name & " field in the " & apCatInputLayer.Name & " feature class cannot contain NULL values."
                        sMessage = exMessage : GoTo NormalExit
                    End If
                    intCatGRIDID = objtempn
                    dicCatchGridID.Add(intCatGRIDID, CStr(intCatHydroID)) 'starting condition
                    pQueryFilter.WhereClause = In_Catchment_NEXTDOWNID_Field.Name & "=" & intCatHydroID
                    ' Counting the catchments whose NextDownID equals this HydroID tells whether
                    ' it has any upstream neighbours; zero marks a head.
                    If pCatInputFC.FeatureCount(pQueryFilter) = 0 Then 'No Upstream Basin
                        bUpAtMain = False
                        If bSideFlow Then
                            ' The default "" is returned when no flow split row sends flow into
                            ' this catchment.
                            sinstring = CStr(dicFlowSplit.GetValueString(CStr(intCatHydroID), ""))
                            If Not sinstring = "" Then
                                'Has side flow
                                dicDLIDtoCIDSideFlow.Add(pCatFeature.ShapeCopy, CStr(intCatHydroID))
                                bUpAtMain = False
                            Else
                                bUpAtMain = True
                            End If
                        Else
                            bUpAtMain = True
                        End If
                        If bUpAtMain Then
                            dicDLIDtoCIDBranch.Add(pCatFeature.ShapeCopy, CStr(intCatHydroID))
                            FinalUpstreamCat = FinalUpstreamCat + 1
                        End If
                    Else
                        dicDLIDtoCIDSideFlow.Add(pCatFeature.ShapeCopy, CStr(intCatHydroID))
                    End If
                    pCatFeature = pCatCursor.NextFeature
                Loop
                If Not pCatCursor Is Nothing Then
                    Marshal.ReleaseComObject(pCatCursor)
                    pCatCursor = Nothing
                End If
                intADJCatKK = 1
                level = 0
                bDone = False
                If Not messages Is Nothing Then
                    messages.AddMessage("Level 0 (head catchments): " & dicDLIDtoCIDBranch.Count & " of " & PctCnt & " processed.")
                End If

                ' Insert(True) opens a buffered insert cursor, so rows reach the output when Flush
                ' is called. The one feature buffer created next is reused for every output row.
                pFeatureCur = pAdjCatFC.Insert(True)
                pFeatureBuffer = pAdjCatFC.CreateFeatureBuffer
                pGPUtilities.SetupEditSession(pAdjCatFC)

                If Not messages Is Nothing Then
                    messages.AddMessage("Processing downstream catchments...")
                End If

                ' Each pass visits every pending catchment. A catchment is ready when every
                ' catchment naming it as NextDownID is finished, or, if none does, when its flow
                ' split source is finished. Its adjoint polygon is the union of those upstream
                ' accumulated areas; adding its own shape gives its accumulated area. Example:
                ' heads A and B drain to C, and C drains to D. In pass 1 C is written as A∪B and
                ' finishes as A∪B∪C; D is ready in the same pass if visited after C, otherwise in
                ' pass 2.
                Do While Not bDone
                    level = level + 1
                    pPolygonDic1 = New dCollection

                    ' The For Each assigns each pending key, a HydroID string, to the Long
                    ' intCatHydroID.
                    For Each intCatHydroID In dicDLIDtoCIDSideFlow.ReturnKeys
                        AdjointCatPolygon = dicDLIDtoCIDSideFlow.GetValue(CStr(intCatHydroID))

                        'looking for upstream catchment
                        pQueryFilter = New QueryFilter
                        pQueryFilter.WhereClause = In_Catchment_NEXTDOWNID_Field.Name & "=" & intCatHydroID
                        pUpCursor = pCatInputFC.Search(pQueryFilter, False)
                        pUpFeature = pUpCursor.NextFeature
                        aTempdic = New dCollection

                        If Not pUpFeature Is Nothing Then
                            bReady = True
                            ' The first upstream catchment not yet finished makes this one not
                            ' ready, and the rest of the cursor is skipped.
                            Do While Not pUpFeature Is Nothing
                                catID = pUpFeature.Value(In_Catchment_HYDROID_Field.index)
                                pAdjointCatPolyUp = dicDLIDtoCIDBranch.GetValue(CStr(catID))
                                If pAdjointCatPolyUp Is Nothing Then
                                    bReady = False
                                    Exit Do
                                End If
                                aTempdic.Add(pAdjointCatPolyUp, CStr(catID))
                                pUpFeature = pUpCursor.NextFeature
                            Loop
                        ElseIf bSideFlow Then
                            sinstring = CStr(dicFlowSplit.GetValueString(CStr(intCatHydroID), ""))
                            If Not sinstring = "" Then
                                ' The accumulated area of the flow split source becomes the only
                                ' upstream part of this catchment.
                                pAdjointCatPolyUp = dicDLIDtoCIDBranch.GetValue(sinstring)
                                If pAdjointCatPolyUp Is Nothing Then
                                    bReady = False
                                Else
                                    bReady = True
                                    aTempdic.Add(pAdjointCatPolyUp, sinstring)
                                End If
                            End If
                        Else
                            bReady = False
                        End If
                        If Not pUpCursor Is Nothing Then
                            Marshal.ReleaseComObject(pUpCursor)
                            pUpCursor = Nothing
                        End If

                        pGPUtilities.SetupEditSession(pAdjCatFC)

                        ' Requiring at least one collected upstream area keeps a catchment from
                        ' producing an output row when nothing upstream of it is finished.
                        If bReady And aTempdic.Count > 0 Then
                            Try
                                ' The spatial reference comes from the last upstream polygon read;
                                ' if reading it fails, the previous value is kept.
                                pSpatialReference = pAdjointCatPolyUp.SpatialReference
                            Catch ex As Exception
                            End Try

                            'Using geometry collection instead of dictionary
                            pGeometryBag = New GeometryBag
                            pGeometryBag.SpatialReference = pSpatialReference
                            Dim pGeometrycol As IGeometryCollection = pGeometryBag

                            ' Null geometries are skipped, and ConstructUnion over the bag merges
                            ' all upstream areas into one polygon.
                            For Each pGeom In aTempdic.ReturnValues
                                If Not pGeom Is Nothing Then
                                    pGeometrycol.AddGeometry(pGeom)
                                End If
                            Next

                            If pGeometrycol Is Nothing Then
                            Else
                                If Not pGeometrycol.GeometryCount < 1 Then
                                    pEnumGeometry = CType(pGeometryBag, IEnumGeometry)
                                    Dim pTO As ITopologicalOperator2 = New Polygon
                                    pTO.ConstructUnion(pEnumGeometry)
                                    ipolgon = pTO
                                End If
                            End If

                            ' In each output row, DRAINID is the catchment's HydroID and GRIDID
                            ' comes from dicCatchGridID. The shape covers only the upstream area
                            ' and excludes the catchment itself.
                            pFeatureBuffer.Value(Out_AdjointCat_DRAINID_Field.index) = intCatHydroID
                            pFeatureBuffer.Value(Out_AdjointCat_Grid_Field.index) = dicCatchGridID.GetValue(CStr(intCatHydroID))
                            pFeatureBuffer.Shape = ipolgon
                            pFeatureCur.InsertFeature(pFeatureBuffer)
                            ' The counter starts at 1 and is reset to 0 after each flush, then
                            ' incremented. The 100th, 200th and later inserts therefore trigger a
                            ' flush, and the Flush after the loop writes whatever is left.
                            If intADJCatKK = 100 Then
                                intADJCatKK = 0
                                pFeatureCur.Flush()
                            End If
                            intADJCatKK = intADJCatKK + 1

                            'Add its own feature
                            pGeometrycol.AddGeometry(AdjointCatPolygon)

                            pEnumGeometry = CType(pGeometryBag, IEnumGeometry)
                            Dim pTO2 As ITopologicalOperator2 = New Polygon
                            pTO2.ConstructUnion(pEnumGeometry)
                            ipolgon = pTO2

                            'save polygon
                            pPolygonDic1.Add(ipolgon, CStr(intCatHydroID))
                            ' The catchment is added to the finished set at once, so a downstream
                            ' catchment visited later in the same pass can already use it.
                            dicDLIDtoCIDBranch.Add(ipolgon, CStr(intCatHydroID))

                            ipolgon = Nothing
                            pEnumGeometry = Nothing
                            pGeometryBag = Nothing
                        End If

                        If Not aTempdic Is Nothing Then
                            aTempdic.removeAll()
                            aTempdic = Nothing
                        End If
                    Next

                    'remove processed catchments
                    For Each catID In pPolygonDic1.ReturnKeys
                        dicDLIDtoCIDSideFlow.RemoveByKey(CStr(catID))
                    Next

                    If Not messages Is Nothing Then
                        messages.AddMessage("Loop " & level & ": " & dicDLIDtoCIDBranch.Count & " of " & PctCnt & " processed.")
                    End If

                    ' The walk ends when nothing is pending or the level cap is passed. A
                    ' catchment still pending at that point never gets an output row.
                    If level > intADJCatGPInternalMax Or dicDLIDtoCIDSideFlow.Count = 0 Then
                        bDone = True
                    End If
                Loop

                ' Writes the rows still held in the insert buffer before the output's edit session
                ' is cleaned up.
                pFeatureCur.Flush()
                pGPUtilities.CleanupEditSession(False)
                If Not pFeatureCur Is Nothing Then
                    Marshal.ReleaseComObject(pFeatureCur)
                    pFeatureCur = Nothing
                End If
            End If

            '*******************************************************************************************************'
            'processing with a temporary copy of the catchments
            '*******************************************************************************************************'
            If bLargeData Then
                ' The temporary geodatabase is reused if the null-DrainID step opened it;
                ' otherwise it is opened here with the same folder rule.
                If pWorkspace Is Nothing Then
                    ' The name of a fresh temp file, without its extension, gives a suffix for the
                    ' catchment copy's name.
                    strRaster = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName)
                    If Not tempwkdir = "" And IO.Directory.Exists(tempwkdir) = True Then
                        strTempWkDir = tempwkdir
                    Else
                        strTempWkDir = RasterHelper.GetTempRasterWorkspace("")
                    End If
                    pAghTempWorkspace = APUtils.Try2OpenOrCreateFileGDB(strTempWkDir, "AHTemp.gdb", 0, bExistAGHTW, Nothing, True)
                    pWorkspace = pAghTempWorkspace
                End If
                ' Adding outputs to the map is turned off only while the copy runs, and is then
                ' set back to the caller's value.
                pGP.AddOutputsToMap = False
                If Not messages Is Nothing Then
                    messages.AddMessage("Copying Catchment feature class to temp location...")
                End If
                parameters = New VarArray
                parameters.Add(fcatInputLayer)
                parameters.Add(pWorkspace.PathName & "\" & apCatInputLayer.Name & "_" & strRaster)
                pGP.Execute("CopyFeatures_management", parameters, trackcancel)
                pGP.AddOutputsToMap = bAddOutputsToMap

                ' Shapes in this temporary copy are overwritten with accumulated areas as
                ' catchments finish, taking the place of the in-memory polygons; the input
                ' catchment class is only read.
                pTempCatFC = pGPUtilities.OpenFeatureClassFromString(pWorkspace.PathName & "\" & apCatInputLayer.Name & "_" & strRaster)

                ' This is the same classification as in the in-memory branch, but both
                ' dictionaries store HydroIDs instead of shapes.
                pCatCursor = pCatInputFC.Search(Nothing, False)
                pCatFeature = pCatCursor.NextFeature
                FinalUpstreamCat = 0
                bDone = False
                dicDLIDtoCIDBranch = New dCollection
                dicDLIDtoCIDSideFlow = New dCollection
                Do While Not pCatFeature Is Nothing
                    objtempo = pCatFeature.Value(In_Catchment_HYDROID_Field.index)
                    If IsDBNull(objtempo) Then
                        exMessage = In_Catchment_HYDROID_Field.Name & " field in the " & apCatInputLayer.Name & " feature class cannot contain NULL values."
                        sMessage = exMessage : GoTo NormalExit
                    End If
                    intCatHydroID = objtempo
                    objtempn = pCatFeature.Value(In_Catchment_GRIDID_Field.index)
                    If IsDBNull(objtempn) Then
                        exMessage = In_Catchment_GRIDID_Field.Name & " field in the " & apCatInputLayer.Name & " feature class cannot contain NULL values."
                        sMessage = exMessage : GoTo NormalExit
                    End If
                    intCatGRIDID = objtempn
                    dicCatchGridID.Add(intCatGRIDID, CStr(intCatHydroID)) 'starting condition
                    pQueryFilter.WhereClause = In_Catchment_NEXTDOWNID_Field.Name & "=" & intCatHydroID
                    If pCatInputFC.FeatureCount(pQueryFilter) = 0 Then
                        bUpAtMain = False
                        If bSideFlow Then
                            sinstring = CStr(dicFlowSplit.GetValueString(CStr(intCatHydroID), ""))
                            If Not sinstring = "" Then
                                dicDLIDtoCIDSideFlow.Add(intCatHydroID, CStr(intCatHydroID))
                                bUpAtMain = False
                            Else
                                bUpAtMain = True
                            End If
                        Else
                            bUpAtMain = True
                        End If
                        If bUpAtMain Then
                            dicDLIDtoCIDBranch.Add(intCatHydroID, CStr(intCatHydroID))
                            FinalUpstreamCat = FinalUpstreamCat + 1
                        End If
                    Else
                        dicDLIDtoCIDSideFlow.Add(intCatHydroID, CStr(intCatHydroID))
                    End If
                    pCatFeature = pCatCursor.NextFeature
                Loop
                If Not pCatCursor Is Nothing Then
                    Marshal.ReleaseComObject(pCatCursor)
                    pCatCursor = Nothing
                End If
                If Not messages Is Nothing Then
                    messages.AddMessage("Level 0 (head catchments): " & dicDLIDtoCIDBranch.Count & " of " & PctCnt & " processed.")
                End If

                pFeatureCur = pAdjCatFC.Insert(True)
                pFeatureBuffer = pAdjCatFC.CreateFeatureBuffer
                pGPUtilities.SetupEditSession(pAdjCatFC)

                intADJCatKK = 1
                level = 0
                bDone = False
                If Not messages Is Nothing Then
                    messages.AddMessage("Processing downstream catchments...")
                End If

                ' This is the same level-by-level walk as above. Upstream HydroIDs are gathered
                ' into an IN list, and their accumulated shapes are read from the temporary copy.
                ' Example: upstream catchments 12 and 15 build "(12" and then "(12,15", which is
                ' closed below into "HYDROID IN (12,15)".
                Do While Not bDone
                    level = level + 1
                    pPolygonDic1 = New dCollection

                    For Each intCatHydroID In dicDLIDtoCIDSideFlow.ReturnKeys
                        'looking for upstream catchment
                        pQueryFilter = New QueryFilter
                        pQueryFilter.WhereClause = In_Catchment_NEXTDOWNID_Field.Name & "=" & intCatHydroID
                        pUpCursor = pCatInputFC.Search(pQueryFilter, False)
                        pUpFeature = pUpCursor.NextFeature
                        aTempdic = New dCollection

                        'get all catchments with the same next down ID
                        searchinstring = ""
                        If Not pUpFeature Is Nothing Then
                            bReady = True
                            Do While Not pUpFeature Is Nothing
                                catID = pUpFeature.Value(In_Catchment_HYDROID_Field.index)
                                ' A catchment counts as finished when its HydroID is present in
                                ' dicDLIDtoCIDBranch; an empty lookup result means it is still
                                ' waiting.
                                If CStr(dicDLIDtoCIDBranch.GetValueString(CStr(catID), "")) = "" Then
                                    bReady = False
                                    Exit Do
                                End If
                                aTempdic.Add(catID, CStr(catID))
                                If searchinstring = "" Then
                                    searchinstring = "(" & catID
                                Else
                                    searchinstring = searchinstring & "," & catID
                                End If
                                pUpFeature = pUpCursor.NextFeature
                            Loop
                        ElseIf bSideFlow Then
                            sinstring = CStr(dicFlowSplit.GetValueString(CStr(intCatHydroID), ""))
                            If Not sinstring = "" Then
                                If CStr(dicDLIDtoCIDBranch.GetValueString(sinstring, "")) = "" Then
                                    bReady = False
                                Else
                                    bReady = True
                                    aTempdic.Add(sinstring, sinstring)
                                    If searchinstring = "" Then
                                        searchinstring = "(" & sinstring
                                    Else
                                        searchinstring = searchinstring & "," & sinstring
                                    End If
                                End If
                            End If
                        Else
                            bReady = False
                        End If
                        If Not pUpCursor Is Nothing Then
                            Marshal.ReleaseComObject(pUpCursor)
                            pUpCursor = Nothing
                        End If

                        If bReady And aTempdic.Count > 0 Then
                            ' Adding the closing parenthesis completes the IN list started with
                            ' "(" for the first upstream ID.
                            searchinstring = searchinstring & ")"

                            Try
                                ' The spatial reference is taken from the input catchment class
                                ' rather than from an upstream shape.
                                pSpatialReference = CType(pCatInputFC, IGeoDataset).SpatialReference
                            Catch ex As Exception
                            End Try

                            'Using geometry collection instead of dictionary
                            pGeometryBag = New GeometryBag
                            pGeometryBag.SpatialReference = pSpatialReference
                            Dim pGeometrycol As IGeometryCollection = pGeometryBag

                            ' Reading from the temporary copy means the shapes of finished
                            ' upstream catchments already hold their accumulated areas.
                            pQueryFilter2 = New QueryFilter
                            pQueryFilter2.WhereClause = In_Catchment_HYDROID_Field.Name & " IN " & searchinstring
                            pTempCursor = pTempCatFC.Search(pQueryFilter2, False)
                            pFeature = pTempCursor.NextFeature
                            Do While Not pFeature Is Nothing
                                pGeometrycol.AddGeometry(pFeature.ShapeCopy)
                                pFeature = pTempCursor.NextFeature
                            Loop
                            If Not pTempCursor Is Nothing Then
                                Marshal.ReleaseComObject(pTempCursor)
                                pTempCursor = Nothing
                            End If

                            If pGeometrycol Is Nothing Then
                            Else
                                If Not pGeometrycol.GeometryCount < 1 Then
                                    pEnumGeometry = CType(pGeometryBag, IEnumGeometry)
                                    Dim pTO As ITopologicalOperator2 = New Polygon
                                    pTO.ConstructUnion(pEnumGeometry)
                                    ipolgon = pTO
                                End If
                            End If

                            pFeatureBuffer.Value(Out_AdjointCat_DRAINID_Field.index) = intCatHydroID
                            pFeatureBuffer.Value(Out_AdjointCat_Grid_Field.index) = dicCatchGridID.GetValue(CStr(intCatHydroID))
                            pFeatureBuffer.Shape = ipolgon
                            pFeatureCur.InsertFeature(pFeatureBuffer)
                            If intADJCatKK = 100 Then
                                intADJCatKK = 0
                                pFeatureCur.Flush()
                            End If
                            intADJCatKK = intADJCatKK + 1

                            'update the temporary catchment with its accumulated area
                            pGPUtilities.SetupEditSession(pTempCatFC)
                            pQueryFilter2 = New QueryFilter
                            pQueryFilter2.WhereClause = In_Catchment_HYDROID_Field.Name & " = " & intCatHydroID
                            pUpdateCursor = pTempCatFC.Update(pQueryFilter2, False)
                            pFeature = pUpdateCursor.NextFeature

                            pGeometrycol.AddGeometry(pFeature.ShapeCopy)

                            pEnumGeometry = CType(pGeometryBag, IEnumGeometry)
                            Dim pTO2 As ITopologicalOperator2 = New Polygon
                            pTO2.ConstructUnion(pEnumGeometry)
                            ipolgon = pTO2
                            pFeature.Shape = ipolgon
                            pUpdateCursor.UpdateFeature(pFeature)
                            pGPUtilities.CleanupEditSession(False)
                            If Not pUpdateCursor Is Nothing Then
                                Marshal.ReleaseComObject(pUpdateCursor)
                                pUpdateCursor = Nothing
                            End If

                            ' Only the HydroID is recorded, because the geometry now lives in the
                            ' temporary copy.
                            pPolygonDic1.Add(intCatHydroID, CStr(intCatHydroID))
                            dicDLIDtoCIDBranch.Add(intCatHydroID, CStr(intCatHydroID))

                            ipolgon = Nothing
                            pEnumGeometry = Nothing
                            pGeometryBag = Nothing
                        End If

                        If Not aTempdic Is Nothing Then
                            aTempdic.removeAll()
                            aTempdic = Nothing
                        End If
                    Next

                    'remove processed catchments
                    For Each catID In pPolygonDic1.ReturnKeys
                        dicDLIDtoCIDSideFlow.RemoveByKey(CStr(catID))
                    Next

                    If Not messages Is Nothing Then
                        messages.AddMessage("Level " & level & ": " & dicDLIDtoCIDBranch.Count & " of " & PctCnt & " processed.")
                    End If

                    ' The stop rule is the same as in the in-memory branch: nothing pending, or
                    ' more than 500 passes.
                    If level > intADJCatGPInternalMax Or dicDLIDtoCIDSideFlow.Count = 0 Then
                        bDone = True
                    End If
                Loop

                pFeatureCur.Flush()
                pGPUtilities.CleanupEditSession(False)
                If Not pFeatureCur Is Nothing Then
                    Marshal.ReleaseComObject(pFeatureCur)
                    pFeatureCur = Nothing
                End If
                '----------------------------------------------------------------------------------------------
                'Delete temporary catchment copy
                Try
                    If Not pTempCatFC Is Nothing Then
                        Marshal.ReleaseComObject(pTempCatFC)
                        pTempCatFC = Nothing
                    End If
                    parameters = New VarArray
                    parameters.Add(pWorkspace.PathName & "\" & apCatInputLayer.Name & "_" & strRaster)
                    pGP.Execute("Delete_management", parameters, Nothing)
                Catch ex As Exception
                End Try
            End If

            '----------------------------------------------------------------------------------------------
            'assign HydroID to the adjoint catchments
            parameters = New VarArray
            parameters.Add(pADJCatFL)
            parameters.Add("")
            pGP.Execute("AssignHydroID_archydro", parameters, trackcancel)

            ' This is reached only when every step ran without an exception or an early exit.
            sMessage = "Adjoint Catchment Processing successfully completed!"
        Catch ex As Exception
            ' On any exception the edit session is cleaned up with True, unlike the False used on
            ' the normal paths, and the full exception text becomes the result.
            If Not pGPUtilities Is Nothing Then pGPUtilities.CleanupEditSession(True)
            exMessage = ex.ToString : sMessage = exMessage
        Finally
            '------------------------------------------------------------
            'clean up
            If Not pFeature Is Nothing Then
                Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If
            If Not pTempCatFC Is Nothing Then
                Marshal.ReleaseComObject(pTempCatFC)
                pTempCatFC = Nothing
            End If
            If Not pCatCursor Is Nothing Then
                Marshal.ReleaseComObject(pCatCursor)
                pCatCursor = Nothing
            End If
            If Not pUpCursor Is Nothing Then
                Marshal.ReleaseComObject(pUpCursor)
                pUpCursor = Nothing
            End If
            If Not pFeatureCur Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCur)
                pFeatureCur = Nothing
            End If
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not pTempCursor Is Nothing Then
                Marshal.ReleaseComObject(pTempCursor)
                pTempCursor = Nothing
            End If
            If Not pQueryFilter2 Is Nothing Then
                Marshal.ReleaseComObject(pQueryFilter2)
                pQueryFilter2 = Nothing
            End If
            If Not pUpdateCursor Is Nothing Then
                Marshal.ReleaseComObject(pUpdateCursor)
                pUpdateCursor = Nothing
            End If
            If Not pAghTempWorkspace Is Nothing Then
                Marshal.ReleaseComObject(pAghTempWorkspace)
                pAghTempWorkspace = Nothing
            End If
            If Not pSpatialReference Is Nothing Then
                Marshal.ReleaseComObject(pSpatialReference)
                pSpatialReference = Nothing
            End If
            If Not pQueryFilterDrainageLine Is Nothing Then
                Marshal.ReleaseComObject(pQueryFilterDrainageLine)
                pQueryFilterDrainageLine = Nothing
            End If
            'Delete temp working folder
            ApConfigBasic.DeleteSubFolders(IO.Path.GetTempPath, "AH", ApConfigBasic.FolderSearchType.StartsWith)
        End Try
' NormalExit is the single return point, reached after the Finally has run.
NormalExit:
        Return sMessage

    End Function

#End Region
End Class
