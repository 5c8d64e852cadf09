' Builds group basins by dissolving catchments on their group ID, then flags terminal sink points,
' terminal catchments and pitted group basins. GenerateGroupBasin drives every step through one
' geoprocessor. Steps pass results to each other by layer name and by tables in a scratch file
' geodatabase, so most steps depend on a layer, join or selection made by an earlier step.
' Terminal sinks are found in two passes over catchment–link pairs, and both passes only ever set
' IsTerminal to 1. Geoprocessor settings changed along the way are put back in the Finally block.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices 'for marshal
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto

Partial Public Class ArcHydroOp
#Region "Watershed Processing"

#Region "generate group basin"
    ''' <summary>
    ''' Generate GroupBasin feature class based on user specified IDFields values
    ''' </summary>
    ''' <param name="apLayers">Project all ApLayers collection</param>
    ''' <param name="debug">Print information to Arcmap Command Window</param>
    ''' <param name="trackcancel">ArcGIS trackcancel object</param> 
    ''' <param name="messages">ArcGIS geoprocessor messages</param> 
    ''' <param name="exMessage">Exception message</param>
    Public Shared Function GenerateGroupBasin(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pGeoProcessor As GeoProcessor
        Dim AddOutputsToMap As Boolean
        Dim overwrite As Boolean
        Dim pResult As IGeoProcessorResult
        Dim ResultCode As String
        Dim pGPUtil As IGPUtilities2
        Dim pFilterWhere As IQueryFilter
        Dim envQFN As String

        Dim apPCatchLayer As ApLayer, pPCatchFC As IFeatureLayer, pPCatchFClass As IFeatureClass 'preferential catchment
        Dim hydroidField As ApField 'HydroID 
        Dim groupIDField As ApField, istermField As ApField  'GroupID,IsTerminal fields 
        Dim apSinksLayer As ApLayer, pSinksFC As IFeatureLayer, pSinksFClass As IFeatureClass 'sink points
        Dim isterminalField As ApField
        Dim apPLinkLayer As ApLayer, pPLinkFC As IFeatureLayer, pPLinkFClass As IFeatureClass 'preferential link
        Dim featureid2Field As ApField 'FeatureID2
        Dim featureid1Field As ApField 'FeatureID1
        Dim apGBasinLayer As ApLayer, pGBasinFC As IFeatureLayer, pGBasinFClass As IFeatureClass 'Group Basins
        Dim isPittedField As ApField, gbasinhydroidField As ApField 'IsPitted field, GroupBasinID
        Dim pVArray As IVariantArray


        Dim uniqueGroupIDField As String 'Catchment groupid
        Dim Catlinkjoin_validfreq As String
        Dim CatlinkjoinML1 As String
        Dim CatlinkjoinValid As String
        Dim Terminal1 As String
        Dim apUtils As ApUtilsGen
        Dim pOutWS As IWorkspace
        Dim strTempWS As String
        Dim strOutWS As String
        Dim outName As String
        Dim NewWsCreated As Boolean
        ' Both counters stay 0 unless the matching GetCount further down returns a positive
        ' number, so the mismatch check compares real counts only when terminal sinks exist.
        Dim TerminalSinkPoints As Integer = 0
        Dim PittedGroupBasins As Integer = 0

        Try

            'initialize tool
            apUtils = New ApUtilsGen
            ' The GP utilities object is used only to reopen the dissolved group basin class from
            ' its path after Dissolve has written it.
            pGPUtil = New GPUtilitiesClass
            pGeoProcessor = New GeoProcessor
            ' The caller's AddOutputsToMap, OverwriteOutput and qualifiedFieldNames values are
            ' captured here so the Finally block can restore them whether the method returns
            ' early, fails or completes.
            AddOutputsToMap = pGeoProcessor.AddOutputsToMap
            overwrite = pGeoProcessor.OverwriteOutput
            envQFN = pGeoProcessor.GetEnvironmentValue("qualifiedFieldNames")
            ' With qualified field names on, joined fields are prefixed by their table name. The
            ' where clauses and the field calculation below rely on that, for example
            ' "CatLinkJoin_validfreq.HydroID IS NOT NULL" and "!groupbasinsink_freq.FREQUENCY!".
            pGeoProcessor.SetEnvironmentValue("qualifiedFieldNames", "True")

            'catchment
            apPCatchLayer = apLayers.GetApLayerByTagName("Catchment")
            pPCatchFC = apPCatchLayer.pLayer
            pPCatchFClass = pPCatchFC.FeatureClass
            ' Field indexes are refreshed against the live feature class before any field is
            ' looked up by tag, so the ApField objects below match the current schema.
            apPCatchLayer.Fields.UpdateFieldsIndex(pPCatchFClass)
            hydroidField = apPCatchLayer.Fields.GetApFieldByTagName("HYDROID")
            groupIDField = apPCatchLayer.Fields.GetApFieldByTagName("GROUPID")
            istermField = apPCatchLayer.Fields.GetApFieldByTagName("ISTERMINAL")

            'sink points
            apSinksLayer = apLayers.GetApLayerByTagName("SinkPoint")
            pSinksFC = apSinksLayer.pLayer
            pSinksFClass = pSinksFC.FeatureClass
            apSinksLayer.Fields.UpdateFieldsIndex(pSinksFClass)
            isterminalField = apSinksLayer.Fields.GetApFieldByTagName("ISTERMINAL")

            'preferential link
            apPLinkLayer = apLayers.GetApLayerByTagName("PreferentialLink")
            pPLinkFC = apPLinkLayer.pLayer
            pPLinkFClass = pPLinkFC.FeatureClass
            apPLinkLayer.Fields.UpdateFieldsIndex(pPLinkFClass)
            featureid2Field = apPLinkLayer.Fields.GetApFieldByTagName("FEATUREID2")
            featureid1Field = apPLinkLayer.Fields.GetApFieldByTagName("FEATUREID1")

            'group basin
            apGBasinLayer = apLayers.GetApLayerByTagName("GroupBasin")
            pGBasinFC = apGBasinLayer.pLayer
            ' The group basin class is not opened here because Dissolve recreates it at the path
            ' below; it is opened only after that tool succeeds.
            gbasinhydroidField = apGBasinLayer.Fields.GetApFieldByTagName("HYDROID")
            isPittedField = apGBasinLayer.Fields.GetApFieldByTagName("ISPITTED")

            ' Index building and other housekeeping outputs are kept off the map; this is switched
            ' on only for the Dissolve step.
            pGeoProcessor.AddOutputsToMap = False

            'add index
            Try
                ' The index is created only when no index exists under either the field name or
                ' the field name plus "_Index", so a rerun does not add a duplicate. Any failure
                ' is swallowed, since the index only speeds up the later joins.
                If Not apUtils.FieldIndexExists(pPCatchFClass, groupIDField.Name) And Not apUtils.FieldIndexExists(pPCatchFClass, groupIDField.Name + "_Index") Then
                    pVArray = New VarArray()
                    pVArray.Add(apPCatchLayer.FullDataPathFC)
                    pVArray.Add(groupIDField.Name)
                    pVArray.Add(groupIDField.Name + "_Index")
                    pVArray.Add("NON_UNIQUE")
                    pVArray.Add("ASCENDING")
                    pGeoProcessor.Execute("AddIndex_management", pVArray, trackcancel)
                End If

            Catch ex As Exception

            End Try

            Try
                If Not apUtils.FieldIndexExists(pPCatchFClass, hydroidField.Name) And Not apUtils.FieldIndexExists(pPCatchFClass, hydroidField.Name + "_Index") Then
                    pVArray = New VarArray()
                    pVArray.Add(apPCatchLayer.FullDataPathFC)
                    pVArray.Add(hydroidField.Name)
                    pVArray.Add(hydroidField.Name + "_Index")
                    pVArray.Add("NON_UNIQUE")
                    pVArray.Add("ASCENDING")
                    pGeoProcessor.Execute("AddIndex_management", pVArray, trackcancel)
                End If
            Catch ex As Exception

            End Try

            'if catchment group field has Null values then terminate and ask user to fix problem
            pFilterWhere = New QueryFilter

            pFilterWhere.WhereClause = groupIDField.Name & " Is Null"

            ' Comparing the null-GroupID count with the total count detects the case where every
            ' catchment is ungrouped. For example, 10 of 10 null returns the warning and stops,
            ' while 3 of 10 null only warns and continues. An empty catchment class gives 0 = 0
            ' and also stops here.
            If pPCatchFClass.FeatureCount(pFilterWhere) = pPCatchFClass.FeatureCount(Nothing) Then
                'all catchment have null group id
                exMessage = "All features have Null value for GroupID and HydroID. Please group or assign HydroID and try again!"
                If Not messages Is Nothing Then
                    messages.AddWarning(exMessage)
                End If
                Return exMessage
            ElseIf pPCatchFClass.FeatureCount(pFilterWhere) > 0 Then
                If Not messages Is Nothing Then
                    messages.AddWarning("The input " & apPCatchLayer.Name & " feature class contains " & pPCatchFClass.FeatureCount(pFilterWhere) & " feature(s) with null " & groupIDField.Name & ".")
                End If

            End If

            ' The dissolve and the null cleanup key on the catchment GroupID field name, so the
            ' group basins start out with that same field.
            uniqueGroupIDField = groupIDField.Name

            If Not pFilterWhere Is Nothing Then
                Marshal.ReleaseComObject(pFilterWhere)
                pFilterWhere = Nothing
            End If


            If Not messages Is Nothing Then
                messages.AddMessage("Generating group basins..")
            End If

            'dissolve catchment features based on GroupId
            pGeoProcessor.AddOutputsToMap = True

            pVArray = New VarArray()
            pVArray.Add(apPCatchLayer.FullDataPathFC)
            pVArray.Add(apGBasinLayer.FullDataPathFC)
            pVArray.Add(uniqueGroupIDField)
            pVArray.Add("")
            pVArray.Add("MULTI_PART")

            ' Dissolve with no statistics and MULTI_PART gives one feature per distinct GroupID,
            ' even when that group's catchments are not contiguous. Catchments with a null GroupID
            ' collapse into one extra feature whose GroupID is null.
            pResult = pGeoProcessor.Execute("Dissolve_management", pVArray, trackcancel)

            ' Geoprocessor severity 2 means an error was raised. Warnings (1) still count as
            ' success. On failure the method returns Nothing, with the tool messages in exMessage.
            If pResult.MaxSeverity < 2 Then
                exMessage = ""
            Else
                exMessage = GDBHelper.ReturnGPMessages(pResult) 'Error tolerance is hard coded to error 

                If Not messages Is Nothing Then
                    messages.AddError(2, exMessage)
                End If
                Return Nothing
            End If
            pGBasinFClass = pGPUtil.OpenFeatureClassFromString(apGBasinLayer.FullDataPathFC)

            'delete empty records 
            pFilterWhere = New QueryFilter
            ' This removes the single feature that Dissolve built from null-GroupID catchments, so
            ' every remaining group basin has a group value. A failure here is ignored.
            pFilterWhere.WhereClause = uniqueGroupIDField & " Is Null"
            Dim pTable As ITable = CType(pGBasinFClass, ITable)
            Try
                pTable.DeleteSearchedRows(pFilterWhere)
            Catch
            End Try

            'add fields to group basin feature class
            GDBHelper.AddFieldToObjectClass(apGBasinLayer.FullDataPathFC, gbasinhydroidField.Name, "LONG", exMessage, False)
            GDBHelper.AddFieldToObjectClass(apGBasinLayer.FullDataPathFC, isPittedField.Name, "SHORT", exMessage, False)

            'hydroid
            pVArray = New VarArray()
            pVArray.Add(apGBasinLayer.FullDataPathFC)
            pVArray.Add(gbasinhydroidField.Name)
            ' The Python expression copies each basin's GroupID into its HydroID, so a basin
            ' dissolved from group 42 gets HydroID 42. This copy must run before the GroupID field
            ' is deleted below.
            pVArray.Add("!" & groupIDField.Name & "!")
            pVArray.Add("PYTHON")
            pGeoProcessor.Execute("CalculateField_management", pVArray, trackcancel)

            '(1) Note on field "Shape" - it is automatically taken care of by ArcGIS.
            pVArray = New VarArray()
            pVArray.Add(apGBasinLayer.FullDataPathFC)
            pVArray.Add(groupIDField.Name)
            ' GroupID is dropped from the group basin class once its value lives on in HydroID.
            pGeoProcessor.Execute("DeleteField_management", pVArray, trackcancel)


            pVArray = New VarArray()
            pVArray.Add(apGBasinLayer.FullDataPathFC)
            pVArray.Add(isPittedField.Name)
            pVArray.Add("0")
            pVArray.Add("PYTHON")
            ' Every basin starts with IsPitted 0. Only basins that intersect a terminal sink are
            ' set to 1 near the end.
            pGeoProcessor.Execute("CalculateField_management", pVArray, trackcancel)

            ' Intermediate tables and spatial joins are written into a new file geodatabase in the
            ' temp raster workspace. Its name starts with "AHGroup" and is made unique, so reruns
            ' do not collide.
            strTempWS = RasterHelper.GetTempRasterWorkspace("")
            outName = "AHGroup"
            outName = ApConfig.GetUniqueDirName(strTempWS, outName, strOutWS, ".gdb", False, 10000)
            'create temporary file gdb
            pOutWS = apUtils.Try2OpenOrCreateFileGDB(strTempWS, outName, ApGloUtils.ESRI_FileGDBType.FileGDB1, NewWsCreated, Nothing, True)
            strOutWS = pOutWS.PathName
            ' The trailing backslash lets output names such as "CatLinkJoin" be appended directly
            ' to form full dataset paths.
            If Not strOutWS.EndsWith("\") Then strOutWS += "\"

            pGeoProcessor.AddOutputsToMap = False
            ' Overwriting is enabled so intermediate outputs and view names created by an earlier
            ' run can be replaced rather than making the tools fail.
            pGeoProcessor.OverwriteOutput = True

            pVArray = New VarArray()
            pVArray.Add(apPCatchLayer.FullDataPathFC)
            pVArray.Add(istermField.Name)
            pVArray.Add("0")
            pVArray.Add("PYTHON")
            ' IsTerminal is reset to 0 on every catchment, and next on every sink, before the
            ' passes below. The passes only ever write 1, so any flag left over from an earlier
            ' run would otherwise remain.
            pGeoProcessor.Execute("CalculateField_management", pVArray, trackcancel)

            pVArray = New VarArray()
            pVArray.Add(apSinksLayer.FullDataPathFC)
            pVArray.Add(isterminalField.Name)
            pVArray.Add("0")
            pVArray.Add("PYTHON")
            pGeoProcessor.Execute("CalculateField_management", pVArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Identifying Groups...")
            End If

            'obtain unique catchment groupid out of the preferential catchment layer
            pVArray = New VarArray()
            pVArray.Add(apPCatchLayer.FullDataPathFC)
            pVArray.Add(strOutWS & "CatchmentGroup")
            pVArray.Add(hydroidField.Name & ";" & groupIDField.Name)
            pVArray.Add("")
            ' A frequency on HydroID;GroupID gives one row per catchment with its group. This
            ' table serves as the lookup that later finds the group of the catchment at the other
            ' end of a link.
            pGeoProcessor.Execute("Frequency_analysis", pVArray, trackcancel)

            'make the preferential catchment feature layer.
            pVArray = New VarArray()
            pVArray.Add(apPCatchLayer.FullDataPathFC)
            pVArray.Add(apPCatchLayer.Name & "_view")
            pVArray.Add("")
            ' A layer view is needed because selection by location and by attribute only work on
            ' layers, not on a feature class path.
            pGeoProcessor.Execute("MakeFeatureLayer_management", pVArray, trackcancel)

            'select preferential catchments intersecting preferential link
            If Not messages Is Nothing Then
                messages.AddMessage("Selecting catchments intersecting links...")
            End If

            pVArray = New VarArray()
            pVArray.Add(apPCatchLayer.Name & "_view")
            pVArray.Add("INTERSECT")
            pVArray.Add(apPLinkLayer.FullDataPathFC)
            pVArray.Add("")
            pVArray.Add("NEW_SELECTION")
            ' Only catchments touching a preferential link are selected. Because the spatial join
            ' below takes this layer as its target, only these catchments reach CatLinkJoin.
            pGeoProcessor.Execute("SelectLayerByLocation_management", pVArray, trackcancel)

            'join preferential link with selected catchments
            pVArray = New VarArray()
            pVArray.Add(apPCatchLayer.Name & "_view")
            pVArray.Add(apPLinkLayer.FullDataPathFC)
            pVArray.Add(strOutWS & "CatLinkJoin")
            pVArray.Add("JOIN_ONE_TO_MANY")
            pVArray.Add("KEEP_COMMON")
            pVArray.Add("")
            pVArray.Add("INTERSECT")
            ' A one-to-many join that keeps only common features writes one row per catchment–link
            ' pair. For example, a catchment touched by 3 links yields 3 rows, each carrying that
            ' catchment's HydroID and GroupID plus the link's FeatureID1 and FeatureID2.
            pGeoProcessor.Execute("SpatialJoin_analysis", pVArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Clearing selection...")
            End If

            pVArray = New VarArray()
            pVArray.Add(apPCatchLayer.Name & "_view")
            pVArray.Add("CLEAR_SELECTION")
            pVArray.Add("")
            ' The selection is cleared so that later operations on this view are not limited to
            ' the link-touching catchments.
            pGeoProcessor.Execute("SelectLayerByAttribute_management", pVArray, trackcancel)

            'add index to catlink join
            Try
                ' The three indexes on CatLinkJoin support the attribute joins that key on
                ' HydroID, FeatureID2 and FeatureID1. Failures are ignored because they only
                ' affect speed.
                pVArray = New VarArray()
                pVArray.Add(strOutWS & "CatLinkJoin")
                pVArray.Add(hydroidField.Name)
                pVArray.Add(hydroidField.Name & "_Index")
                pVArray.Add("NON_UNIQUE")
                pVArray.Add("ASCENDING")
                pGeoProcessor.Execute("AddIndex_management", pVArray, trackcancel)
            Catch ex As Exception

            End Try

            Try
                pVArray = New VarArray()
                pVArray.Add(strOutWS & "CatLinkJoin")
                pVArray.Add(featureid2Field.Name)
                pVArray.Add(featureid2Field.Name & "_Index")
                pVArray.Add("NON_UNIQUE")
                pVArray.Add("ASCENDING")
                pGeoProcessor.Execute("AddIndex_management", pVArray, trackcancel)

            Catch ex As Exception

            End Try

            Try
                pVArray = New VarArray()
                pVArray.Add(strOutWS & "CatLinkJoin")
                pVArray.Add(featureid1Field.Name)
                pVArray.Add(featureid1Field.Name & "_Index")
                pVArray.Add("NON_UNIQUE")
                pVArray.Add("ASCENDING")
                pGeoProcessor.Execute("AddIndex_management", pVArray, trackcancel)
            Catch ex As Exception

            End Try

            'make feature layer of CatLinkJoin with valid featureid1(next down)
            pVArray = New VarArray()
            pVArray.Add(strOutWS & "CatLinkJoin")
            pVArray.Add("CatLinkJoin_valid")
            ' The definition query keeps only the pairs where the link's FeatureID1 is the
            ' catchment itself, so FeatureID2 names the catchment at the other end of that link.
            pVArray.Add(hydroidField.Name & "=" & featureid1Field.Name)
            pGeoProcessor.Execute("MakeFeatureLayer_management", pVArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Create list of HydroIds with valid next down...")
            End If

            Catlinkjoin_validfreq = strOutWS & "CatLinkJoin_validfreq"

            pVArray = New VarArray()
            pVArray.Add("CatLinkJoin_valid")
            pVArray.Add(Catlinkjoin_validfreq)
            pVArray.Add(hydroidField.Name)
            pVArray.Add("")
            ' The frequency on HydroID lists each catchment that appears at least once as a link's
            ' FeatureID1. The first terminal pass treats these catchments as having a next-down
            ' catchment.
            pGeoProcessor.Execute("Frequency_analysis", pVArray, trackcancel)

            'add index to catlink join
            Try
                pVArray = New VarArray()
                pVArray.Add(Catlinkjoin_validfreq)
                pVArray.Add(hydroidField.Name)
                pVArray.Add(hydroidField.Name & "_Index")
                pVArray.Add("NON_UNIQUE")
                pVArray.Add("ASCENDING")
                pGeoProcessor.Execute("AddIndex_management", pVArray, trackcancel)
            Catch ex As Exception

            End Try

            'make feature layer of CatLinkJoin with null HydroID_1
            CatlinkjoinML1 = "CatLinkJoin_ML1"

            pVArray = New VarArray()
            pVArray.Add(strOutWS & "CatLinkJoin")
            pVArray.Add("CatLinkJoin_ML1")
            pVArray.Add("")
            ' This second view covers all CatLinkJoin rows with no definition query, so the join
            ' below can mark which rows belong to catchments that have a next-down link.
            pGeoProcessor.Execute("MakeFeatureLayer_management", pVArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Creating join between CatLinkJoin and CatLinkJoin_validfreq")
            End If

            pVArray = New VarArray()
            pVArray.Add("CatLinkJoin_ML1")
            pVArray.Add(hydroidField.Name)
            pVArray.Add(strOutWS & "CatLinkJoin_validfreq")
            pVArray.Add(hydroidField.Name)
            pVArray.Add("KEEP_ALL")
            ' KEEP_ALL keeps every catchment–link row. Rows whose catchment is missing from the
            ' frequency table get null joined fields, which the next selection tests for.
            pResult = pGeoProcessor.Execute("AddJoin_Management", pVArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Select terminal catchments...")
            End If

            pVArray = New VarArray()
            pVArray.Add("CatLinkJoin_ML1")
            pVArray.Add("NEW_SELECTION")
            pVArray.Add("CatLinkJoin_validfreq." & hydroidField.Name & " IS NOT NULL")
            ' Selecting rows with a non-null joined HydroID and then switching the selection
            ' leaves only the rows of catchments that are never a link's FeatureID1. For example,
            ' if catchment 7 appears only as FeatureID2, its rows stay selected as terminal
            ' candidates.
            pGeoProcessor.Execute("SelectLayerByAttribute_management", pVArray, trackcancel)

            'Switch Selection
            pVArray = New VarArray()
            pVArray.Add("CatLinkJoin_ML1")
            pVArray.Add("SWITCH_SELECTION")
            pVArray.Add("")
            pGeoProcessor.Execute("SelectLayerByAttribute_management", pVArray, trackcancel)

            'Remove join between freq and catchment layer
            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Removing Join between CatLinkJoin_validfreq and Catchment")
                End If
                pVArray = New VarArray()
                pVArray.Add("CatLinkJoin_ML1")
                pVArray.Add("CatLinkJoin_validfreq")
                ' Removing the join keeps the switched selection on the layer, and gives the layer
                ' back its plain CatLinkJoin fields for the steps that follow.
                pResult = pGeoProcessor.Execute("RemoveJoin_management", pVArray, Nothing)
            Catch
            End Try

            'make the sink points feature layer
            pVArray = New VarArray()
            pVArray.Add(apSinksLayer.FullDataPathFC)
            pVArray.Add(apSinksLayer.Name & "_ML1")
            pVArray.Add("")
            ' The sink view is shared by both terminal passes, the final IsTerminal selection and
            ' the location selections at the end, so it is deleted only in the final cleanup.
            pGeoProcessor.Execute("MakeFeatureLayer_management", pVArray, trackcancel)

            pVArray = New VarArray()
            pVArray.Add(CatlinkjoinML1)
            ' GetCount on a layer with an active selection returns the number of selected rows.
            ' IsNumeric guards the conversion of the text output before it is compared with 0.
            pResult = pGeoProcessor.Execute("GetCount_management", pVArray, trackcancel)
            ResultCode = pResult.GetOutput(0).GetAsText()

            If IsNumeric(ResultCode) AndAlso CDbl(ResultCode) > 0 Then

                CatlinkjoinML1 = "CatLinkJoin_ML1"
                Terminal1 = "CatLinkJoin_Terminal1"

                pVArray = New VarArray()
                pVArray.Add(CatlinkjoinML1)
                pVArray.Add(Terminal1)
                pVArray.Add("")
                ' Making a layer from a layer with a selection copies only the selected rows.
                ' Terminal1 therefore holds just the candidate terminal catchments from the first
                ' pass.
                pGeoProcessor.Execute("MakeFeatureLayer_management", pVArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Selecting terminal sink points associated to terminal catchments...")
                End If

                'select sink points intersecting terminal catchments
                pVArray = New VarArray()
                pVArray.Add(apSinksLayer.Name & "_ML1")
                pVArray.Add("INTERSECT")
                pVArray.Add(Terminal1)
                pVArray.Add("")
                pVArray.Add("NEW_SELECTION")
                pGeoProcessor.Execute("SelectLayerByLocation_management", pVArray, trackcancel)

                'update the isterminal field in the sink point layer
                pVArray = New VarArray()
                pVArray.Add(apSinksLayer.Name & "_ML1")
                pVArray.Add(isterminalField.Name)
                pVArray.Add("1")
                pVArray.Add("PYTHON")
                ' CalculateField on a layer with a selection updates only the selected sinks, so
                ' only sinks inside first-pass terminal catchments become 1. All other sinks keep
                ' the 0 set earlier.
                pGeoProcessor.Execute("CalculateField_management", pVArray, trackcancel)
            End If

            'add index to terminal cat group
            Try
                ' This index on CatchmentGroup.HydroID supports the join from each link's
                ' FeatureID2 to its group. Errors are ignored.
                pVArray = New VarArray()
                pVArray.Add(strOutWS & "CatchmentGroup")
                pVArray.Add(hydroidField.Name)
                pVArray.Add(hydroidField.Name & "_Index")
                pVArray.Add("NON_UNIQUE")
                pVArray.Add("ASCENDING")
                pGeoProcessor.Execute("AddIndex_management", pVArray, trackcancel)
            Catch ex As Exception

            End Try

            'Joing valid links with catchmentgroup
            If Not messages Is Nothing Then
                messages.AddMessage("Creating join between CatLinkJoin_Valid and CatchmentGroup")
            End If

            CatlinkjoinValid = "CatLinkJoin_Valid"
            pVArray = New VarArray()
            pVArray.Add(CatlinkjoinValid)
            pVArray.Add(featureid2Field.Name)
            pVArray.Add(strOutWS & "CatchmentGroup")
            pVArray.Add(hydroidField.Name)
            pVArray.Add("KEEP_ALL")
            ' Joining FeatureID2 to CatchmentGroup.HydroID attaches the group of the catchment at
            ' the other end of each link. Rows whose FeatureID2 has no matching catchment get a
            ' null group.
            pResult = pGeoProcessor.Execute("AddJoin_Management", pVArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Selecting catchments with at least one next down catchment in same group...")
            End If

            pVArray = New VarArray()
            pVArray.Add(CatlinkjoinValid)
            pVArray.Add("NEW_SELECTION")
            ' The qualified names compare the catchment's own GroupID with the other catchment's
            ' GroupID. Only rows whose next-down catchment lies in the same group are selected.
            pVArray.Add("CatLinkJoin." & groupIDField.Name & "= CatchmentGroup." & groupIDField.Name)
            pGeoProcessor.Execute("SelectLayerByAttribute_management", pVArray, trackcancel)

            'Remove join between valid catchment link join and CatchmentGroup
            Try
                pVArray = New VarArray()
                pVArray.Add(CatlinkjoinValid)
                pVArray.Add("CatchmentGroup")
                pGeoProcessor.Execute("RemoveJoin_Management", pVArray, trackcancel)
            Catch e As Exception
            End Try


            'Create list of HydroIds with valid next down.
            If Not messages Is Nothing Then
                messages.AddMessage("Create list of HydroIds with valid next down...")
            End If

            pVArray = New VarArray()
            pVArray.Add(CatlinkjoinValid)
            pVArray.Add(strOutWS & "CatLinkJoin_freq")
            pVArray.Add(hydroidField.Name)
            pVArray.Add("")
            ' The frequency runs on the selected rows only. It lists catchments with at least one
            ' next-down catchment in their own group; every other catchment is where its group
            ' drains out.
            pGeoProcessor.Execute("Frequency_analysis", pVArray, trackcancel)

            'add index to freq
            Try
                pVArray = New VarArray()
                pVArray.Add(strOutWS & "CatLinkJoin_freq")
                pVArray.Add(hydroidField.Name)
                pVArray.Add(hydroidField.Name & "_Index")
                pVArray.Add("NON_UNIQUE")
                pVArray.Add("ASCENDING")
                pGeoProcessor.Execute("AddIndex_management", pVArray, trackcancel)
            Catch ex As Exception

            End Try

            'Clear selection
            If Not messages Is Nothing Then
                messages.AddMessage("Clear selection...")
            End If

            pVArray = New VarArray()
            pVArray.Add(CatlinkjoinValid)
            pVArray.Add("CLEAR_SELECTION")
            pVArray.Add("")
            ' The selection is cleared so the upcoming join and selection see every valid row, not
            ' only the same-group ones.
            pGeoProcessor.Execute("SelectLayerByAttribute_management", pVArray, trackcancel)

            'Create join between valId catchment link join and CatLinkJoin_freq
            If Not messages Is Nothing Then
                messages.AddMessage("Creating join between CatLinkJoin_Valid and CatLinkJoin_freq")
            End If

            pVArray = New VarArray()
            pVArray.Add(CatlinkjoinValid)
            pVArray.Add(hydroidField.Name)
            pVArray.Add(strOutWS & "CatLinkJoin_freq")
            pVArray.Add(hydroidField.Name)
            pVArray.Add("KEEP_ALL")
            pResult = pGeoProcessor.Execute("AddJoin_Management", pVArray, trackcancel)

            If Not messages Is Nothing Then
                messages.AddMessage("Selecting terminal catchments...")
            End If

            pVArray = New VarArray()
            pVArray.Add(CatlinkjoinValid)
            pVArray.Add("NEW_SELECTION")
            pVArray.Add("CatLinkJoin_freq." & hydroidField.Name & " IS NOT NULL")
            ' As in the first pass, selecting the non-null joined HydroID and switching leaves the
            ' catchments with no same-group next-down. For example, in a chain A→B→C→D where A, B
            ' and C share a group and D does not, only C's rows remain.
            pGeoProcessor.Execute("SelectLayerByAttribute_management", pVArray, trackcancel)

            'Switch Selection
            pVArray = New VarArray()
            pVArray.Add(CatlinkjoinValid)
            pVArray.Add("SWITCH_SELECTION")
            pVArray.Add("")
            pGeoProcessor.Execute("SelectLayerByAttribute_management", pVArray, trackcancel)

            'Remove join between valid catchment link join and freq
            Try
                pVArray = New VarArray()
                pVArray.Add(CatlinkjoinValid)
                pVArray.Add("CatLinkJoin_freq")
                pGeoProcessor.Execute("RemoveJoin_Management", pVArray, trackcancel)

            Catch e As Exception
            End Try

            'select terminal sink points using terminal catchments
            pVArray = New VarArray()
            pVArray.Add(CatlinkjoinValid)
            pResult = pGeoProcessor.Execute("GetCount_management", pVArray, trackcancel)
            ResultCode = pResult.GetOutput(0).GetAsText()

            ' This block runs only when the second pass found at least one such catchment.
            If IsNumeric(ResultCode) AndAlso CDbl(ResultCode) > 0 Then


                pVArray = New VarArray()
                pVArray.Add(CatlinkjoinValid)
                pVArray.Add("CatLinkJoin_Terminal")
                pVArray.Add("")
                ' As with Terminal1, the new layer holds only the selected rows, which become the
                ' terminal catchments of the second pass.
                pGeoProcessor.Execute("MakeFeatureLayer_management", pVArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Selecting terminal sink points associated to terminal catchments...")
                End If

                'select sink points intersecting terminal catchments
                pVArray = New VarArray()
                pVArray.Add(apSinksLayer.Name & "_ML1")
                pVArray.Add("INTERSECT")
                pVArray.Add("CatLinkJoin_Terminal")
                pVArray.Add("")
                pVArray.Add("NEW_SELECTION")
                pGeoProcessor.Execute("SelectLayerByLocation_management", pVArray, trackcancel)

                'update the isterminal field in the sink point layer
                pVArray = New VarArray()
                pVArray.Add(apSinksLayer.Name & "_ML1")
                pVArray.Add(isterminalField.Name)
                pVArray.Add("1")
                pVArray.Add("PYTHON")
                ' Sinks already flagged by the first pass stay at 1, because this step only writes
                ' 1 to the sinks it selects. The final set of terminal sinks is therefore the
                ' union of both passes.
                pGeoProcessor.Execute("CalculateField_management", pVArray, trackcancel)

                'delete terminal layer
                Try

                    pVArray = New VarArray()
                    pVArray.Add("CatLinkJoin_Terminal")
                    ' The temporary layer is deleted right after use; a failure to delete is
                    ' ignored.
                    pResult = pGeoProcessor.Execute("Delete_management", pVArray, Nothing)
                Catch

                End Try

            End If

            'build final list of terminal sink points
            If Not messages Is Nothing Then
                messages.AddMessage("Select terminal sink points...")
            End If

            pVArray = New VarArray()
            pVArray.Add(apSinksLayer.Name & "_ML1")
            pVArray.Add("NEW_SELECTION")
            pVArray.Add(isterminalField.Name & "=1")
            ' Selecting IsTerminal = 1 gathers every sink flagged by either pass. Later location
            ' selections use this layer together with its selection.
            pGeoProcessor.Execute("SelectLayerByAttribute_management", pVArray, trackcancel)

            'select group basins that intersect the sinks with IsTerminal value of 1
            pVArray = New VarArray()
            pVArray.Add(apSinksLayer.Name + "_ML1")
            pResult = pGeoProcessor.Execute("GetCount_management", pVArray, trackcancel)
            ResultCode = pResult.GetOutput(0).GetAsText()

            If IsNumeric(ResultCode) AndAlso CDbl(ResultCode) > 0 Then
                ' TerminalSinkPoints is the number of sink points flagged terminal across both
                ' passes.
                TerminalSinkPoints = CInt(ResultCode)

                pVArray = New VarArray()
                pVArray.Add(apPCatchLayer.FullDataPathFC)
                pVArray.Add(apPCatchLayer.Name & "_ML1")
                pVArray.Add("")
                pGeoProcessor.Execute("MakeFeatureLayer_management", pVArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Selecting terminal catchments associated to terminal sink points...")
                End If

                'Make feature layer of catchment to update IsTerminal to 1 if intersects terminal sink
                pVArray = New VarArray()
                pVArray.Add(apPCatchLayer.Name & "_ML1")
                pVArray.Add("INTERSECT")
                pVArray.Add(apSinksLayer.Name & "_ML1")
                pVArray.Add("")
                pVArray.Add("NEW_SELECTION")
                ' Catchments that intersect any selected terminal sink are selected so their
                ' IsTerminal can be set to 1. Catchments not selected keep the 0 from the reset.
                pGeoProcessor.Execute("SelectLayerByLocation_management", pVArray, trackcancel)

                'update catchment IsTerminal where it is 1
                pVArray = New VarArray()
                pVArray.Add(apPCatchLayer.Name & "_ML1")
                pVArray.Add(istermField.Name)
                pVArray.Add("1")
                pVArray.Add("PYTHON")
                pGeoProcessor.Execute("CalculateField_management", pVArray, trackcancel)

                pVArray = New VarArray()
                pVArray.Add(apGBasinLayer.FullDataPathFC)
                pVArray.Add(apGBasinLayer.Name & "_ML1")
                pVArray.Add("")
                pGeoProcessor.Execute("MakeFeatureLayer_management", pVArray, trackcancel)

                If Not messages Is Nothing Then
                    messages.AddMessage("Selecting deranged group basins...")
                End If

                'select group basins intersecting terminal sink points
                pVArray = New VarArray()
                pVArray.Add(apGBasinLayer.Name & "_ML1")
                pVArray.Add("INTERSECT")
                pVArray.Add(apSinksLayer.Name & "_ML1")
                pVArray.Add("")
                pVArray.Add("NEW_SELECTION")
                ' Group basins intersecting the terminal sinks are selected. The following
                ' calculation sets IsPitted to 1 on those basins only.
                pGeoProcessor.Execute("SelectLayerByLocation_management", pVArray, trackcancel)

                'update the group basin IsPitted field to 1
                pVArray = New VarArray()
                pVArray.Add(apGBasinLayer.Name & "_ML1")
                pVArray.Add(isPittedField.Name)
                pVArray.Add("1")
                pVArray.Add("PYTHON")
                pGeoProcessor.Execute("CalculateField_management", pVArray, trackcancel)

                'now count the selected group basins that were made deranged by terminal sink points
                pVArray = New VarArray()
                pVArray.Add(apGBasinLayer.Name & "_ML1")
                pResult = pGeoProcessor.Execute("GetCount_management", pVArray, trackcancel)
                ResultCode = pResult.GetOutput(0).GetAsText()

                If IsNumeric(ResultCode) AndAlso CDbl(ResultCode) > 0 Then
                    ' PittedGroupBasins is the number of basins that intersect at least one
                    ' terminal sink. It stays 0 if the count is not a positive number.
                    PittedGroupBasins = CInt(ResultCode)

                End If

                ' Unequal counts mean terminal sinks and pitted basins do not pair one to one. For
                ' example, 5 terminal sinks in 4 pitted basins gives 5 against 4, so the block
                ' below records how many terminal sinks each pitted basin holds.
                If PittedGroupBasins <> TerminalSinkPoints Then
                    'number of Pitted Group Basins DOES NOT EQUAL number of TerminalSinkPoints
                    If Not messages Is Nothing Then
                        messages.AddWarning("The number of Terminal Sink Points (" & CStr(TerminalSinkPoints) & ") does not match the number of pitted Group Basins (" & CStr(PittedGroupBasins) & ")." & vbCrLf & "Review the GroupBasin feature(s) having the attribute NbTerminalSinks > 1.")
                    End If

                    pVArray = New VarArray()
                    pVArray.Add(apGBasinLayer.Name & "_ML1")
                    pVArray.Add(apSinksLayer.Name & "_ML1")
                    pVArray.Add(strOutWS & "groupbasinsink_spj")
                    pVArray.Add("JOIN_ONE_TO_MANY")
                    pVArray.Add("KEEP_COMMON")
                    pVArray.Add("")
                    pVArray.Add("INTERSECT")
                    ' Because the group basin view still holds the pitted selection, only pitted
                    ' basins are joined. The one-to-many join writes one row per basin–sink pair.
                    pGeoProcessor.Execute("SpatialJoin_analysis", pVArray, trackcancel)

                    'create a groupbasinsink_freq table
                    pVArray = New VarArray()
                    pVArray.Add(strOutWS & "groupbasinsink_spj")
                    pVArray.Add(strOutWS & "groupbasinsink_freq")
                    pVArray.Add(gbasinhydroidField.Name)
                    pVArray.Add("")
                    ' The frequency on group basin HydroID turns those pairs into a per-basin
                    ' count in FREQUENCY. For example, basin 12 containing 2 terminal sinks gives
                    ' 2 rows and a frequency of 2.
                    pGeoProcessor.Execute("Frequency_analysis", pVArray, trackcancel)

                    'add Terminal Sinks Field to the feature layer
                    GDBHelper.AddFieldToObjectClass(apGBasinLayer.FullDataPathFC, "NbTerminalSinks", "SHORT", exMessage, False)

                    'join the frequency table to the feature layer
                    pVArray = New VarArray()
                    pVArray.Add(apGBasinLayer.Name & "_ML1")
                    pVArray.Add(gbasinhydroidField.Name)
                    pVArray.Add(strOutWS & "groupbasinsink_freq")
                    pVArray.Add(gbasinhydroidField.Name)
                    pVArray.Add("KEEP_ALL")
                    ' The join keys on the basin HydroID, which holds the group value copied from
                    ' GroupID earlier, on both sides.
                    pResult = pGeoProcessor.Execute("AddJoin_Management", pVArray, trackcancel)

                    'update the feature layer with the value of terminal sinks
                    pVArray = New VarArray()
                    pVArray.Add(apGBasinLayer.Name & "_ML1")
                    ' With qualified field names, the target field must be named as the group
                    ' basin table plus ".NbTerminalSinks". Only the selected pitted basins are
                    ' calculated.
                    pVArray.Add(apGBasinLayer.Name & ".NbTerminalSinks")
                    pVArray.Add("!groupbasinsink_freq.FREQUENCY!")
                    pVArray.Add("PYTHON")
                    pGeoProcessor.Execute("CalculateField_management", pVArray, trackcancel)

                    'remove join groupbasinsink_freq
                    Try

                        ' The join is removed before the view is deleted. Then the spatial join
                        ' and frequency tables are deleted from the scratch geodatabase, with any
                        ' failure ignored.
                        pVArray = New VarArray()
                        pVArray.Add(apGBasinLayer.Name + "_ML1")
                        pVArray.Add("groupbasinsink_freq")
                        pGeoProcessor.Execute("RemoveJoin_Management", pVArray, trackcancel)
                    Catch e As Exception
                    End Try

                    'delete sink freq and spj
                    Try

                        pVArray = New VarArray()
                        pVArray.Add(strOutWS + "groupbasinsink_spj")
                        pResult = pGeoProcessor.Execute("Delete_management", pVArray, Nothing)
                    Catch e As Exception
                    End Try

                    Try

                        pVArray = New VarArray()
                        pVArray.Add(strOutWS + "groupbasinsink_freq")
                        pResult = pGeoProcessor.Execute("Delete_management", pVArray, Nothing)
                    Catch e As Exception
                    End Try

                End If

                'delete views
                Try
                    If Not messages Is Nothing Then
                        messages.AddMessage("Deleting views...")
                    End If

                    ' These views exist only inside this branch, so they are deleted here rather
                    ' than in the final cleanup.
                    pVArray = New VarArray()
                    pVArray.Add(apGBasinLayer.Name & "_ML1")
                    pResult = pGeoProcessor.Execute("Delete_management", pVArray, Nothing)
                Catch
                End Try
                Try

                    pVArray = New VarArray()
                    pVArray.Add(apPCatchLayer.Name & "_ML1")
                    pResult = pGeoProcessor.Execute("Delete_management", pVArray, Nothing)
                Catch
                End Try
            End If


            'delete views
            Try
                If Not messages Is Nothing Then
                    messages.AddMessage("Deleting views...")
                End If

                pVArray = New VarArray()
                pVArray.Add(apSinksLayer.Name & "_ML1")
                ' Views are removed by name. Each deletion sits in its own Try, because some
                ' views, such as CatLinkJoin_Terminal1, are created only when their count was
                ' positive, and a missing view must not stop the cleanup.
                pResult = pGeoProcessor.Execute("Delete_management", pVArray, Nothing)
            Catch
            End Try
            Try

                pVArray = New VarArray()
                pVArray.Add("CatLinkJoin_valid")
                pResult = pGeoProcessor.Execute("Delete_management", pVArray, Nothing)
            Catch
            End Try

            Try

                pVArray = New VarArray()
                pVArray.Add("CatLinkJoin_ML1")
                pResult = pGeoProcessor.Execute("Delete_management", pVArray, Nothing)
            Catch
            End Try


            Try

                pVArray = New VarArray()
                pVArray.Add("CatLinkJoin_Terminal1")
                pResult = pGeoProcessor.Execute("Delete_management", pVArray, Nothing)
            Catch
            End Try
            ' Only the Dissolve result is checked for severity. Reaching this line returns the
            ' completion text, and exMessage keeps whatever the last field-adding call left in it.
            Return "Generating group basins completed successfully!"

        Catch ex As Exception
            ' On any unexpected exception, the full exception text is both stored in exMessage and
            ' returned, so callers see it in either place.
            exMessage = ex.ToString
            Return ex.ToString
        Finally
            If Not pGeoProcessor Is Nothing Then
                ' The caller's geoprocessor settings are put back on every exit path, including
                ' the early returns after the GroupID check and the Dissolve check.
                pGeoProcessor.AddOutputsToMap = AddOutputsToMap
                pGeoProcessor.OverwriteOutput = overwrite
                pGeoProcessor.SetEnvironmentValue("qualifiedFieldNames", envQFN)
            End If

            If Not pOutWS Is Nothing Then
                ' The scratch workspace and query filter are COM objects, so they are released
                ' explicitly here.
                Marshal.ReleaseComObject(pOutWS)
                pOutWS = Nothing
            End If
            If Not pFilterWhere Is Nothing Then
                Marshal.ReleaseComObject(pFilterWhere)
                pFilterWhere = Nothing
            End If

            System.Windows.Forms.Application.DoEvents()
            ' Forcing a collection and waiting for finalizers runs the finalizers of unreachable
            ' COM wrappers created during the run, so their COM references are dropped before the
            ' method returns.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function
#End Region

#End Region

End Class
