' Computes Green-Ampt excess rainfall for the selected subwatersheds and writes it back as time
' series rows. Rainfall rows are read into one cumulative series per subwatershed. The soil and
' land-use lookup tables are then joined to the SLURP polygons. Each SLURP polygon whose KEYFROM
' names a selected subwatershed runs a step-by-step infiltration loop on that series. Results are
' weighted by PCTFROM and summed per subwatershed in a hashtable. A second pass over the same
' selection then replaces the subwatersheds' target rows and can write one .rai text file for
' each. The joins, insert cursor and edit session set up in the middle must exist before either
' pass runs, and the Finally block removes the joins again if the run stops early.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports System.IO
Imports C = ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports System.Windows.Forms
Imports System.Collections
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Returns a success sentence, or the same text placed in exMessage when validation fails, the
    ''' user cancels or an exception inside the Try is caught. A designRainConst of 1 means observed
    ''' rain; any other value multiplies every rain value of a design event. roundingConst is the
    ''' digit count used for capacity comparisons and for output. An empty rainPath skips the .rai
    ''' files, and a non-zero debug writes a per-SLURP log.
    ''' </summary>
    Public Shared Function GreenAmptExcessRainCalc(ByVal apLayers As ApLayers, ByVal effPoroCoeff As Double, ByVal effHCondCoeff As Double, ByVal effSaturation As Double, ByVal startDate As String, ByVal endDate As String, ByVal rainTSTypeID As Integer, ByVal excessRainTSTypeID As Integer, ByVal aggregateSlurp As Boolean, ByVal aggregateTimeFactor As Integer, ByVal designRainConst As Double, ByVal roundingConst As Integer, ByVal rainPath As String, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String, Optional ByVal statusBar As IStatusBar = Nothing) As String
        ' Cursors are declared outside the Try so that the Finally block can release whichever
        ' ones are still open after an early Return or exception.
        Dim pRowC, pRowC2, pRowC3, pRowCIns As ICursor
        Dim pFeatureCursor As IFeatureCursor
        Dim pRow As IRow
        Dim pApUtils As New ApUtilsGen
        ' joinedFL is non-null only while lookup joins may still be on the SLURP layer, which
        ' tells the Finally block whether they must be removed.
        Dim joinedFL As IFeatureLayer = Nothing
        Try
            Dim gpUtilities As IGPUtilities2
            gpUtilities = New GPUtilitiesClass
            ' Get  Layers and Tables
            Dim subwatershed As ApLayer = apLayers.GetApLayerByTagName("Subwatershed")
            Dim subwatershedFL As IFeatureLayer = subwatershed.pLayer
            Dim subwatershedFC As IFeatureClass = subwatershedFL.FeatureClass
            Dim apSubwatershedHydroId As ApField = subwatershed.Fields.GetApFieldByTagName("HYDROID")
            Dim apSubwatershedNAME As ApField = subwatershed.Fields.GetApFieldByTagName("NAME")

            Dim soilLUPrecipPoly As ApLayer = apLayers.GetApLayerByTagName("SoilLUPrecipPoly")
            Dim soilLUPrecipPolyFL As IFeatureLayer = soilLUPrecipPoly.pLayer
            Dim soilLUPrecipPolyFC As IFeatureClass = soilLUPrecipPolyFL.FeatureClass

            ' Field positions are refreshed against the opened class before any ApField.index
            ' below is read.
            subwatershed.Fields.UpdateFieldsIndex(subwatershedFC)
            soilLUPrecipPoly.Fields.UpdateFieldsIndex(soilLUPrecipPolyFC)

            Dim apSoilLUPPSoilCode As ApField = soilLUPrecipPoly.Fields.GetApFieldByTagName("SOILCODE")
            Dim apSoilLUPPLUCode As ApField = soilLUPrecipPoly.Fields.GetApFieldByTagName("LANDUSECODE")
            Dim apSoilLUPPHydroId As ApField = soilLUPrecipPoly.Fields.GetApFieldByTagName("HYDROID")
            Dim apSoilLUPPKeyFrom As ApField = soilLUPrecipPoly.Fields.GetApFieldByTagName("KEYFROM")
            Dim apSoilLUPPPctFrom As ApField = soilLUPrecipPoly.Fields.GetApFieldByTagName("PCTFROM")

            Dim soilLookup As ApLayer = apLayers.GetApLayerByTagName("SoilLookup")
            Dim soilLookupTbl As ITable = soilLookup.pTable
            soilLookup.Fields.UpdateFieldsIndex(soilLookupTbl)
            Dim apSoilLookupSoilCode As ApField = soilLookup.Fields.GetApFieldByTagName("SOILCODE")

            Dim luLookup As ApLayer = apLayers.GetApLayerByTagName("LandUseLookup")
            Dim luLookupTbl As ITable = luLookup.pTable
            luLookup.Fields.UpdateFieldsIndex(luLookupTbl)
            Dim apLuLookupLuCode As ApField = luLookup.Fields.GetApFieldByTagName("LANDUSECODE")

            Dim tsTable As ApLayer = apLayers.GetApLayerByTagName("TSTABLE")
            Dim tsTableT As ITable = tsTable.pTable
            tsTable.Fields.UpdateFieldsIndex(tsTableT)
            Dim apTsFeatureId As ApField = tsTable.Fields.GetApFieldByTagName("FEATUREID")
            Dim apTsVarId As ApField = tsTable.Fields.GetApFieldByTagName("VARID")
            Dim apTsTime As ApField = tsTable.Fields.GetApFieldByTagName("TSTIME")
            Dim apTsValue As ApField = tsTable.Fields.GetApFieldByTagName("TSVALUE")
            Dim apTstime_dbl As ApField = tsTable.Fields.GetApFieldByTagName("TSTIME_DBL")

            Dim variableDefinition As ApLayer = apLayers.GetApLayerByTagName("VariableDefinition")
            Dim variableDefinitionT As ITable = variableDefinition.pTable
            variableDefinition.Fields.UpdateFieldsIndex(variableDefinitionT)
            Dim apVDHydroId As ApField = variableDefinition.Fields.GetApFieldByTagName("HYDROID")
            Dim apVDTimeStep As ApField = variableDefinition.Fields.GetApFieldByTagName("TIMESTEP")
            Dim apVDTimeUnit As ApField = variableDefinition.Fields.GetApFieldByTagName("TIMEUNITS")
            Dim apVDDataType As ApField = variableDefinition.Fields.GetApFieldByTagName("DATATYPE")

            Dim tsTarget As ApLayer = apLayers.GetApLayerByTagName("TSTARGET")
            Dim tsTargetT As ITable = tsTarget.pTable
            tsTarget.Fields.UpdateFieldsIndex(tsTargetT)
            Dim apTgtFeatureId As ApField = tsTarget.Fields.GetApFieldByTagName("FEATUREID")
            Dim apTgtVarId As ApField = tsTarget.Fields.GetApFieldByTagName("VARID")
            Dim apTgtTime As ApField = tsTarget.Fields.GetApFieldByTagName("TSTIME")
            Dim apTgtValue As ApField = tsTarget.Fields.GetApFieldByTagName("TSVALUE")

            ' Query Variable definition data for time and unit information for given rainTsId
            Dim pQf As IQueryFilter = New QueryFilterClass
            ' Only the first matching VariableDefinition row is used. If none matches, NextRow
            ' returns Nothing and reading vDRow throws, ending the run through the outer Catch.
            pQf.WhereClause = apVDHydroId.Name & " = " & rainTSTypeID
            pRowC2 = variableDefinitionT.Search(pQf, False)
            Dim vDRow As IRow = pRowC2.NextRow

            Dim vd_timeStep As Object = vDRow.Value(apVDTimeStep.index)
            Dim vd_timeUnit As Object = vDRow.Value(apVDTimeUnit.index)
            If IsDBNull(vd_timeStep) Then
                exMessage = "Null value found for time step in VariableDefinition table"
                If (Not messages Is Nothing) Then
                    messages.AddMessage(exMessage)
                End If
                Return exMessage
            End If
            If IsDBNull(vd_timeUnit) Then
                exMessage = "Null value found for time units in VariableDefinition table"
                If (Not messages Is Nothing) Then
                    messages.AddMessage(exMessage)
                End If
                Return exMessage
            End If
            'get the time step
            Dim timeStep_hr As Double = GetTSIntervalInHourTS2(vd_timeStep, vd_timeUnit)

            Dim vd_timeData As Boolean

            ' DATATYPE decides how values become cumulative. Code 2 or CUMULATIVE values are taken
            ' as already cumulative, and code 3 or INCREMENTAL values are summed while reading.
            ' Anything else stops the run. vd_timeData carries that choice.
            Dim vd_dataType As Object = vDRow.Value(apVDDataType.index)
            If IsDBNull(vd_dataType) Then
                exMessage = "Null value found for data type in Variable Definition table."
                If (Not messages Is Nothing) Then
                    messages.AddMessage(exMessage)
                End If
                Return exMessage
            ElseIf CStr(vd_dataType) = "2" Or Trim(UCase(CStr(vd_dataType))) = "CUMULATIVE" Then
                vd_timeData = True
            ElseIf CStr(vd_dataType) = "3" Or Trim(UCase(CStr(vd_dataType))) = "INCREMENTAL" Then
                vd_timeData = False
            Else
                exMessage = "The time series must be either cumulative or incremental"
                If (Not messages Is Nothing) Then
                    messages.AddMessage(exMessage)
                End If
                Return exMessage
            End If


            ' Non-design incremental series need an explicit range because every row of the
            ' variable would otherwise be read.
            If vd_timeData = False And designRainConst = 1 And (startDate = "" Or endDate = "") Then
                exMessage = "StartDate and EndDate needed for non-design events!"
                Return exMessage
            End If

            If (Not pRowC2 Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRowC2)
                pRowC2 = Nothing
            End If

            If (timeStep_hr = 0) Then
                If Not messages Is Nothing Then
                    messages.AddMessage("Could not get the time step from TimeStep and TimeUnits.")
                End If
                exMessage = "Could not get the time step from TimeStep and TimeUnits."""
                Return exMessage
            End If

            ' Indexes are added on the fields that the later queries filter on. Failures only
            ' overwrite exMessage, and the run does not stop on them.
            GDBHelper.AddFieldIndex(tsTableT, apTsFeatureId.Name, exMessage)
            GDBHelper.AddFieldIndex(tsTableT, apTsVarId.Name, exMessage)
            GDBHelper.AddFieldIndex(tsTableT, apTsTime.Name, exMessage)
            GDBHelper.AddFieldIndex(tsTableT, apTstime_dbl.Name, exMessage)

            pQf = New QueryFilterClass
            ' The range filter below compares TSTIME_DBL, so rows where it is null are filled from
            ' TSTIME first; otherwise they could not match any range.
            pQf.WhereClause = apTstime_dbl.Name & " Is Null"
            If tsTableT.RowCount(pQf) > 0 Then
                GDBHelper.CalculateFieldGP(tsTable, "TSTIME_DBL", "TSTIME", exMessage)
            End If
            GDBHelper.AddFieldIndex(tsTargetT, apTgtFeatureId.Name, exMessage)
            GDBHelper.AddFieldIndex(tsTargetT, apTgtVarId.Name, exMessage)
            GDBHelper.AddFieldIndex(tsTargetT, apTgtTime.Name, exMessage)

            'check to make shuwatershed and SLURP attributes are ok
            pQf = New QueryFilterClass
            ' These checks run before anything is written. HydroID and KeyFrom become Long
            ' hashtable keys, Name becomes the .rai file name and PctFrom weights each SLURP
            ' share.
            pQf.WhereClause = apSubwatershedHydroId.Name & " Is Null"
            If subwatershedFC.FeatureCount(pQf) > 0 Then
                exMessage = "Null value found for HydroID in Subwatershed polygon"
                Return exMessage
            End If

            pQf = New QueryFilterClass
            pQf.WhereClause = apSubwatershedNAME.Name & " Is Null"
            If subwatershedFC.FeatureCount(pQf) > 0 Then
                exMessage = "Null value found for Name in Subwatershed polygon"
                Return exMessage
            End If
            ' SLURP poly
            pQf = New QueryFilterClass
            pQf.WhereClause = apSoilLUPPHydroId.Name & " Is Null"
            If soilLUPrecipPolyFC.FeatureCount(pQf) > 0 Then
                exMessage = "Null value found for HydroID in SLURP polygon"
                Return exMessage
            End If

            pQf = New QueryFilterClass
            pQf.WhereClause = apSoilLUPPKeyFrom.Name & " Is Null"
            If soilLUPrecipPolyFC.FeatureCount(pQf) > 0 Then
                exMessage = "Null value found for KeyFrom in SLURP polygon"
                Return exMessage
            End If

            pQf = New QueryFilterClass
            pQf.WhereClause = apSoilLUPPPctFrom.Name & " Is Null"
            If soilLUPrecipPolyFC.FeatureCount(pQf) > 0 Then
                exMessage = "Null value found for PctFrom in SLURP polygon"
                Return exMessage
            End If
            Dim Workspace As IWorkspace
            Dim tsfTableWS As IWorkspace
            tsfTableWS = CType(tsTableT, IDataset).Workspace
            ' The target table's workspace path decides which date literal syntax the target
            ' filter uses below.
            Workspace = CType(tsTargetT, IDataset).Workspace

            Dim s As Double = 0

            Dim designEvent As Boolean
            ' Any designRainConst other than 1 marks a design event, where one shared rain series
            ' scaled by this value serves every subwatershed.
            If designRainConst <> 1 Then
                designEvent = True
            End If

            Dim st As Double
            Dim en As Double
            ' OLE Automation dates are day counts with the time of day as a fraction, so noon adds
            ' 0.5. InvariantCulture in the clause keeps the decimal separator a period in the SQL
            ' text whatever the system locale.
            If Not (designEvent Or vd_timeData) Then
                Dim stDate As Date = CDate(startDate)
                Dim enDate As Date = CDate(endDate)
                st = stDate.ToOADate
                en = enDate.ToOADate
            End If

            Dim where_clause As String
            ' Design and cumulative series read every row of the variable. Incremental observed
            ' series are bounded to st..en, both ends inclusive.
            If designEvent Or vd_timeData Then
                where_clause = apTsVarId.Name & " = " & rainTSTypeID
            Else
                where_clause = apTsVarId.Name & " = " & rainTSTypeID & " AND " & apTstime_dbl.Name & " >= " & st.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND " & apTstime_dbl.Name & " <= " & en.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            Dim where_clause_target As String

            ' The delete filter for target rows needs a date literal in the form the target
            ' workspace expects: date '...' for a .gdb file geodatabase, #...# for an .mdb
            ' personal geodatabase and a quoted string otherwise. Single quotes are doubled and #
            ' removed so that the supplied text cannot close the literal early.
            If Workspace.PathName.ToLower.EndsWith(".gdb") Then
                If designEvent Or vd_timeData Then
                    where_clause_target = apTsVarId.Name & " = " & excessRainTSTypeID
                Else
                    where_clause_target = apTsVarId.Name & " = " & excessRainTSTypeID & " AND " & apTsTime.Name & " >= date '" & startDate.Replace("'", "''") & "' AND " & apTsTime.Name & " <= date '" & endDate.Replace("'", "''") & "'"
                End If
            ElseIf Workspace.PathName.ToLower.EndsWith(".mdb") Then
                If designEvent Or vd_timeData Then
                    where_clause_target = apTsVarId.Name & " = " & excessRainTSTypeID
                Else
                    where_clause_target = apTsVarId.Name & " = " & excessRainTSTypeID & " AND " & apTsTime.Name & " >= #" & startDate.Replace("#", "") & "# AND " & apTsTime.Name & " <= #" & endDate.Replace("#", "") & "#"
                End If
            Else
                If designEvent Or vd_timeData Then
                    where_clause_target = apTsVarId.Name & " = " & excessRainTSTypeID
                Else
                    where_clause_target = apTsVarId.Name & " = " & excessRainTSTypeID & " AND " & apTsTime.Name & " >= '" & startDate.Replace("'", "''") & "' AND " & apTsTime.Name & " <= '" & endDate.Replace("'", "''") & "'"
                End If
            End If

            ' get Subwatershed feature selected
            Dim displaySS As ISelectionSet
            ' The layer's selection is used when there is one. Otherwise Select with no filter
            ' takes every feature of the class.
            displaySS = CType(subwatershedFL, IDisplayTable).DisplaySelectionSet
            If displaySS.Count = 0 Then
                displaySS = subwatershedFC.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            Dim selectedSubwatersheds As Hashtable = New Hashtable
            Dim ssIds As IEnumIDs = displaySS.IDs
            ssIds.Reset()
            ' IEnumIDs.Next returns -1 after the last id, which ends the loop below.
            Dim ssId As Long = ssIds.Next

            Dim n As Long = 0
            Dim m As Long = 0
            ' Maps step index 0, 1, 2… to the TSTIME values of the first subwatershed read. Every
            ' output row takes its time from here, so all series are treated as sharing those
            ' times.
            Dim htMaxHydroIdTimes As Hashtable = New Hashtable
            Dim htOutTimeSeries As Hashtable = New Hashtable
            Dim ha() As Double
            ' ha ends up holding the first subwatershed's series. In a design event every later
            ' subwatershed reuses it instead of querying again.
            ha = New Double(1000) {}
            If Not messages Is Nothing Then
                messages.AddMessage("Reading input time series for subwatersheds..." & Now.ToString)
            End If
            Do Until (ssId = -1)
                If (Not (trackcancel Is Nothing)) Then
                    If (Not trackcancel.Continue) Then
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If
                Dim subwatershedFeature As IFeature = subwatershedFC.GetFeature(ssId)
                Dim ssHydroId As Object = subwatershedFeature.Value(apSubwatershedHydroId.index)
                ' Hashtable.Add throws ArgumentException on a repeated key, so a duplicate HydroID
                ' in the selection ends the run through the outer Catch.
                selectedSubwatersheds.Add(CType(ssHydroId, Long), ssHydroId)
                If Not statusBar Is Nothing Then
                    statusBar.Message(0) = "Reading input time series for Subwatershed with HydroID = " & ssHydroId & "..."
                End If


                Dim readRRTS As Boolean = False
                pQf = New QueryFilterClass
                ' In a design event only the first subwatershed (n = 0) queries, and it reads the
                ' rows with FEATUREID = 0. Observed events query each subwatershed by its own
                ' HydroID.
                If designEvent Then
                    If n = 0 Then
                        pQf.WhereClause = where_clause & " AND " & apTsFeatureId.Name & " = 0 "
                        readRRTS = True
                    End If

                Else
                    'find catchment rainfall based on HydroID
                    pQf.WhereClause = where_clause & " AND " & apTsFeatureId.Name & " = " & ssHydroId
                    readRRTS = True
                End If

                Dim h() As Double
                If readRRTS Then
                    pRowC = tsTableT.Search(pQf, False)
                    Dim pRow2 As IRow
                    pRow2 = pRowC.NextRow

                    Dim s3 As Double = 0
                    Dim m2 As Long = 0
                    Dim rr_time As Object
                    Dim rr_value As Object
                    h = New Double(1000) {}

                    Do Until (pRow2 Is Nothing)
                        If (Not (trackcancel Is Nothing)) Then
                            If (Not trackcancel.Continue) Then
                                exMessage = "Operation cancelled by the user!"
                                Return exMessage
                            End If
                        End If

                        rr_time = pRow2.Value(apTsTime.index)
                        rr_value = pRow2.Value(apTsValue.index)

                        ' On the first subwatershed, an empty startDate takes the first row's time
                        ' so that the .rai header can be built later.
                        If n = 0 Then
                            If startDate = "" Then
                                startDate = rr_time
                            End If

                            htMaxHydroIdTimes.Add(m, rr_time)
                            m += 1
                        End If

                        ' Either branch leaves h cumulative. For example, incremental values 1, 2,
                        ' 0 with designRainConst 1.5 become 1.5, 4.5, 4.5, while cumulative values
                        ' are only scaled.
                        If vd_timeData = True Then
                            h(m2) = rr_value * designRainConst
                        Else
                            s3 = s3 + (rr_value * designRainConst)
                            h(m2) = s3
                        End If
                        pRow2 = pRowC.NextRow
                        m2 = m2 + 1
                        ' The arrays start with 1001 slots and double their upper bound when the
                        ' next index passes it, so 1000 becomes 2000.
                        If m2 > h.GetUpperBound(0) Then
                            ReDim Preserve h(h.GetUpperBound(0) * 2)
                        End If
                        If m2 > ha.GetUpperBound(0) Then
                            ReDim Preserve ha(ha.GetUpperBound(0) * 2)
                        End If
                    Loop

                    ' A query with no rows ends the whole run, not just this subwatershed.
                    If m2 = 0 Then
                        exMessage = "No Time series record found for the query " & pQf.WhereClause & "!"
                        Return exMessage
                    End If

                    ' Trimming to m2 leaves m2 + 1 slots with a zero last slot. Later code relies
                    ' on UBound equalling the record count: 3 records give UBound 3, with data at
                    ' 0..2.
                    ReDim Preserve h(m2)
                    ReDim Preserve ha(m2)

                    If Not pRowC Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pRowC)
                        pRowC = Nothing
                    End If
                    If n = 0 Then
                        ha = h
                    End If

                    ' This table is keyed by the HydroID value exactly as read, not converted to
                    ' Long.
                    htOutTimeSeries.Add(ssHydroId, h)
                Else
                    htOutTimeSeries.Add(ssHydroId, ha)
                End If

                ssId = ssIds.Next
                n = n + 1
            Loop
            If Not messages Is Nothing Then
                messages.AddMessage("Reading input time series for subwatersheds completed..." & Now.ToString)
            End If

            'join the two layers: combined with soil properties and land use lookup table
            Dim pFL As ESRI.ArcGIS.Carto.IGeoFeatureLayer = soilLUPrecipPolyFL
            ' joinedFL is set before joining so that the Finally block removes the joins even if a
            ' later step throws.
            joinedFL = soilLUPrecipPolyFL
            ' After joining, the lookup columns appear in the layer's display table as
            ' BrowseName.FieldName, which is how the SLURP loop reads them.
            GDBHelper.JoinTableToLayer(pFL, soilLookupTbl, apSoilLUPPSoilCode.Name, apSoilLookupSoilCode.Name, exMessage)
            GDBHelper.JoinTableToLayer(pFL, luLookupTbl, apSoilLUPPLUCode.Name, apLuLookupLuCode.Name, exMessage)

            Dim soilLookupTb As IDataset = soilLookupTbl
            Dim luLookupTb As IDataset = luLookupTbl

            Dim pApLuDCIA As ApField = luLookup.Fields.GetApFieldByTagName("DCIA")
            Dim pApLuPCTIMP As ApField = luLookup.Fields.GetApFieldByTagName("PCTIMP")

            Dim pApSoilLookupKSAT As ApField = soilLookup.Fields.GetApFieldByTagName("KSAT")
            Dim pApSoilLookupSOILSTORAGE As ApField = soilLookup.Fields.GetApFieldByTagName("SOILSTORAGE")
            Dim pApSoilLookupSOILSUCTION As ApField = soilLookup.Fields.GetApFieldByTagName("SOILSUCTION")
            Dim pApSoilLookupPOROSITY As ApField = soilLookup.Fields.GetApFieldByTagName("POROSITY")

            Dim pApCombinedDCIA As ApField = soilLUPrecipPoly.Fields.GetApFieldByTagName("DCIA")
            Dim pApCombinedPCTIMP As ApField = soilLUPrecipPoly.Fields.GetApFieldByTagName("PCTIMP")
            Dim pApCombinedKSAT As ApField = soilLUPrecipPoly.Fields.GetApFieldByTagName("KSAT")
            Dim pApCombinedSOILSTORAGE As ApField = soilLUPrecipPoly.Fields.GetApFieldByTagName("SOILSTORAGE")
            Dim pApCombinedSOILSUCTION As ApField = soilLUPrecipPoly.Fields.GetApFieldByTagName("SOILSUCTION")
            Dim pApCombinedPOROSITY As ApField = soilLUPrecipPoly.Fields.GetApFieldByTagName("POROSITY")

            Dim pRowIns As IRowBuffer
            ' One buffered insert cursor serves both passes. Rows are flushed after each insert
            ' and again every 100 features.
            pRowCIns = tsTargetT.Insert(True)
            pRowIns = tsTargetT.CreateRowBuffer

            Dim htHydroIdExcessMin As Hashtable = New Hashtable
            ' Column numbers in slurpConvertedRain for each step: 2 holds scaled cumulative rain,
            ' 3 intensity, 4 infiltration capacity f, 5 cumulative infiltration F and 6 cumulative
            ' excess, matching the debug header below.
            Dim tsffeatureIdIndex As Long = 2
            Dim tsfrIndex As Long = 3
            Dim tsffIndex As Long = 4
            Dim tsfFp1Index As Long = 5
            Dim tsfeIndex As Long = 6
            Dim recordFlag As Long = 0
            Dim slurpCount As Long = 0
            Dim curPercentFullName As String
            ' The temp file name only supplies a unique stem. That file is deleted, and the log
            ' goes to GA_<stem>.log in the temp folder.
            curPercentFullName = System.IO.Path.GetTempFileName
            System.IO.File.Delete(curPercentFullName)
            curPercentFullName = System.IO.Path.GetTempPath & "GA_" & System.IO.Path.GetFileNameWithoutExtension(curPercentFullName) & ".log"

            ' Target rows are written inside an edit session opened on the target table.
            gpUtilities.SetupEditSession(tsTargetT)
            If Not messages Is Nothing Then
                messages.AddMessage("Computing excess rainfall using Green And Ampt infiltration method")
                messages.AddMessage("This process may take long time to complete depending upon the number of SLURP features and input time series......")
            End If

            'order of excess computations is governed by the join table order (whether combined layer or slurp layer)
            'first join the tables whose attributes are needed along with SLURP table
            Dim soilLUPrecipPolyTable As ITable = CType(soilLUPrecipPolyFL, IDisplayTable).DisplayTable
            ' Iterating the joined display table yields rows in join order, and each row's OID
            ' fetches the SLURP feature that receives the looked-up values.
            pRowC3 = soilLUPrecipPolyTable.Search(Nothing, False)
            pRow = pRowC3.NextRow
            Dim pSlurpFeature As IFeature
            Do While Not pRow Is Nothing
                If (Not (trackcancel Is Nothing)) Then
                    If (Not trackcancel.Continue) Then
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If
                pSlurpFeature = soilLUPrecipPolyFC.GetFeature(pRow.OID)
                Dim keyFrom As Object = pSlurpFeature.Value(apSoilLUPPKeyFrom.index)
                ' SLURP polygons whose KEYFROM is not a selected subwatershed are skipped with no
                ' changes and no output.
                If selectedSubwatersheds.ContainsKey(CType(keyFrom, Long)) Then
                    Dim slurpHydroId As Object = pSlurpFeature.Value(apSoilLUPPHydroId.index)
                    If Not statusBar Is Nothing Then
                        statusBar.Message(0) = "Processing SLURP with HydroID = " & slurpHydroId
                    End If

                    ' PCTFROM is a percentage, so 25 becomes a 0.25 share of the subwatershed for
                    ' this SLURP.
                    Dim pctFrom As Object = pSlurpFeature.Value(apSoilLUPPPctFrom.index)
                    pctFrom = pctFrom / 100

                    Dim lcDCIA As Object = pRow.Value(soilLUPrecipPolyTable.FindField(luLookupTb.BrowseName & "." & pApLuDCIA.Name))
                    Dim lcPCTIMP As Object = pRow.Value(soilLUPrecipPolyTable.FindField(luLookupTb.BrowseName & "." & pApLuPCTIMP.Name))

                    Dim slKSAT As Object = pRow.Value(soilLUPrecipPolyTable.FindField(soilLookupTb.BrowseName & "." & pApSoilLookupKSAT.Name))
                    ' Conductivity and porosity are scaled by the caller's coefficients before
                    ' they are stored and used in the infiltration loop.
                    slKSAT = slKSAT * effHCondCoeff
                    Dim slSOILSTORAGE As Object = pRow.Value(soilLUPrecipPolyTable.FindField(soilLookupTb.BrowseName & "." & pApSoilLookupSOILSTORAGE.Name))
                    Dim slSOILSUCTION As Object = pRow.Value(soilLUPrecipPolyTable.FindField(soilLookupTb.BrowseName & "." & pApSoilLookupSOILSUCTION.Name))
                    Dim slPOROSITY As Object = pRow.Value(soilLUPrecipPolyTable.FindField(soilLookupTb.BrowseName & "." & pApSoilLookupPOROSITY.Name))
                    slPOROSITY = slPOROSITY * effPoroCoeff

                    'first update the attributes in the slurp layer else SlurpFeature will not get updated
                    pSlurpFeature.Value(pApCombinedDCIA.index) = lcDCIA
                    pSlurpFeature.Value(pApCombinedPCTIMP.index) = lcPCTIMP
                    pSlurpFeature.Value(pApCombinedKSAT.index) = slKSAT
                    pSlurpFeature.Value(pApCombinedSOILSTORAGE.index) = slSOILSTORAGE
                    pSlurpFeature.Value(pApCombinedSOILSUCTION.index) = slSOILSUCTION
                    pSlurpFeature.Value(pApCombinedPOROSITY.index) = slPOROSITY
                    pSlurpFeature.Store()

                    ' tfp is suction times the moisture deficit. For example, porosity 0.4,
                    ' effSaturation 0.25 and suction 10 give 0.3 × 10 = 3.
                    Dim soilAvailWaterSto As Double = (1 - effSaturation) * slPOROSITY
                    Dim tfp As Double = slSOILSUCTION * soilAvailWaterSto
                    lcDCIA = lcDCIA / 100
                    lcPCTIMP = lcPCTIMP / 100
                    Dim slurpExcessFactor As Double
                    ' DCIA 20 and PCTIMP 50 become 0.2 and 0.5, giving a factor of 0.8 / 0.5 =
                    ' 1.6. Equal values, or either at 100%, give 1, which also avoids dividing by
                    ' zero when PCTIMP is 1.
                    If lcDCIA = lcPCTIMP Or lcDCIA = 1 Or lcPCTIMP = 1 Then
                        slurpExcessFactor = 1
                    Else
                        slurpExcessFactor = (1 - lcDCIA) / (1 - lcPCTIMP)
                    End If

                    'SLURPExcessFactor is the ratio of total impervious area in subbasin to total impervious area in SLURP feature

                    Dim pQf2 As IQueryFilter
                    ' Previous per-SLURP excess in the target range is removed before new rows are
                    ' written. A failed delete ends the run.
                    If aggregateSlurp = True Then
                        pQf2 = New QueryFilterClass
                        pQf2.WhereClause = where_clause_target & " AND " & apTgtFeatureId.Name & " = " & slurpHydroId
                        Try
                            tsTargetT.DeleteSearchedRows(pQf2)
                        Catch ex As Exception
                            Throw
                        End Try
                    End If

                    ' The lookup uses keyFrom's boxed value, and Hashtable equality of boxed
                    ' numbers also compares their type. KEYFROM must therefore hold the same
                    ' numeric type as the subwatershed HydroID, or Nothing comes back and UBound
                    ' throws.
                    Dim rrSeries() As Double = htOutTimeSeries(keyFrom)
                    Dim seriesLength As Long = UBound(rrSeries)
                    Dim rainExcessSeries2d(,) As Double
                    ' The first SLURP of a subwatershed creates a 1 × (seriesLength + 1)
                    ' accumulator; later SLURPs keep adding to the stored one.
                    If Not htHydroIdExcessMin.ContainsKey(CType(keyFrom, Long)) Then
                        ReDim rainExcessSeries2d(0, seriesLength)
                    Else
                        rainExcessSeries2d = htHydroIdExcessMin(CType(keyFrom, Long))
                    End If

                    Dim slurpConvertedRain(seriesLength + 1, 8) As Double
                    Dim k As Long
                    'first get slurp Rain
                    For k = 0 To UBound(rrSeries, 1) - 1
                        slurpConvertedRain(k, tsffeatureIdIndex) = rrSeries(k) * slurpExcessFactor
                    Next

                    Dim effRain_F1 As Double
                    Dim infiltrTs As ArrayList = New ArrayList
                    Dim F1 As Double = 0
                    infiltrTs.Add("HydroID,Time,CumRain,Intensity,f,F,ExcessRain,DciaPctImpAdjustedExcess,DCIA,PctImp")
                    ' Each step k takes intensity from k to k + 1 and, except at the last step,
                    ' sets F and cumulative excess at k + 1. The last step has no following
                    ' record, so its state is not advanced.
                    For k = 0 To seriesLength - 1
                        ' Rain rising from 0.5 to 1.1 over a 0.25 hour step gives an intensity of
                        ' 2.4 per hour.
                        Dim intensity As Double = (slurpConvertedRain(k + 1, tsffeatureIdIndex) - slurpConvertedRain(k, tsffeatureIdIndex)) / timeStep_hr
                        slurpConvertedRain(k, tsfrIndex) = intensity
                        If k = 0 Then
                            slurpConvertedRain(k, tsfFp1Index) = 0
                        End If

                        If k <> seriesLength - 1 Then
                            ' Once cumulative infiltration has reached soil storage, the soil
                            ' takes no more, so all of the step's rain adds to cumulative excess.
                            If F1 >= slSOILSTORAGE Then
                                slurpConvertedRain(k + 1, tsfeIndex) = slurpConvertedRain(k, tsfeIndex) + (intensity * timeStep_hr)
                            Else
                                Dim f1_k As Double = slurpConvertedRain(k, tsfFp1Index)
                                ' Green-Ampt capacity is f = Ks × (tfp / F + 1); Ks 0.5, tfp 2 and
                                ' F 1 give 1.5. At the first step F is 0, so tfp / 0 is infinite
                                ' in floating point and condition 1 cannot hold.
                                Dim f_k1 As Double = (slKSAT * ((tfp / f1_k) + 1)) 'ExcessCompCode  = 1

                                'set the initial condition for f_k
                                slurpConvertedRain(k, tsffIndex) = f_k1
                                ' Rounding both sides to roundingConst digits lets a capacity that
                                ' is nearly equal to the intensity count as ponded.
                                If System.Math.Round(f_k1, roundingConst) <= System.Math.Round(intensity, roundingConst) Then  'condition 1
                                    ' The surface is already ponded. The function's result over a
                                    ' full step becomes F at k + 1, capped at soil storage, and
                                    ' excess is cumulative rain minus F.
                                    F1 = GAndACumulativeInfiltrationNext(tfp, slKSAT, timeStep_hr, f1_k, 100)
                                    If (F1 >= slSOILSTORAGE) Then
                                        F1 = slSOILSTORAGE
                                    End If
                                    slurpConvertedRain(k + 1, tsfFp1Index) = F1
                                    slurpConvertedRain(k + 1, tsfeIndex) = slurpConvertedRain(k + 1, tsffeatureIdIndex) - F1
                                Else
                                    ' F1Cont is the value F would take if all of the step's rain
                                    ' infiltrated. If capacity at that F has dropped to the
                                    ' intensity, ponding starts inside this step.
                                    Dim F1Cont As Double = f1_k + intensity * timeStep_hr
                                    If System.Math.Round(CDbl(slKSAT * ((tfp / F1Cont) + 1)), roundingConst) <= System.Math.Round(intensity, roundingConst) Then
                                        'ponded contion
                                        Dim effRainTPhi As Double = (slKSAT * tfp) / (intensity - slKSAT)
                                        Dim imbedDT As Double = (effRainTPhi - f1_k) / intensity
                                        If imbedDT >= timeStep_hr Then
                                            imbedDT = timeStep_hr
                                        End If
                                        F1 = GAndACumulativeInfiltrationNext(tfp, slKSAT, timeStep_hr - imbedDT, effRainTPhi, 100)
                                        If (F1 >= slSOILSTORAGE) Then
                                            F1 = slSOILSTORAGE
                                        End If
                                        slurpConvertedRain(k + 1, tsfFp1Index) = F1
                                        slurpConvertedRain(k + 1, tsfeIndex) = slurpConvertedRain(k + 1, tsffeatureIdIndex) - F1
                                    Else
                                        ' Without ponding, all of the step's rain infiltrates and
                                        ' cumulative excess carries over unchanged. Only when
                                        ' storage caps F does excess become cumulative rain minus
                                        ' storage.
                                        F1 = f1_k + intensity * timeStep_hr
                                        If (F1 >= slSOILSTORAGE) Then
                                            F1 = slSOILSTORAGE

                                            slurpConvertedRain(k + 1, tsfFp1Index) = F1
                                            slurpConvertedRain(k + 1, tsfeIndex) = slurpConvertedRain(k + 1, tsffeatureIdIndex) - F1
                                        Else
                                            slurpConvertedRain(k + 1, tsfFp1Index) = F1
                                            slurpConvertedRain(k + 1, tsfeIndex) = slurpConvertedRain(k, tsfeIndex)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Adds rain on directly connected impervious area to excess from the
                        ' pervious part. Cumulative rain 2, excess 0.5, DCIA 0.2 and PCTIMP 0.5
                        ' give 0.4 + 0.25 = 0.65. The DCIA term uses the unscaled series.
                        effRain_F1 = (lcDCIA * rrSeries(k)) + (slurpConvertedRain(k, tsfeIndex) * (1 - lcPCTIMP))

                        ' Only every aggregateTimeFactor-th step is written, so a factor of 3
                        ' writes steps 0, 3, 6… A factor of zero makes Mod throw, which ends the
                        ' run through the outer Catch.
                        If k Mod aggregateTimeFactor = 0 Then
                            If aggregateSlurp Then
                                pRowIns = tsTargetT.CreateRowBuffer
                                pRowIns.Value(apTgtFeatureId.index) = slurpHydroId
                                pRowIns.Value(apTgtVarId.index) = excessRainTSTypeID
                                pRowIns.Value(apTgtTime.index) = htMaxHydroIdTimes(k)
                                pRowIns.Value(apTgtValue.index) = effRain_F1
                                pRowCIns.InsertRow(pRowIns)
                                pRowCIns.Flush()
                            End If
                        End If

                        If debug <> 0 Then
                            infiltrTs.Add(slurpHydroId & "," & htMaxHydroIdTimes(k) & "," & System.Math.Round(slurpConvertedRain(k, tsffeatureIdIndex), roundingConst) & "," & System.Math.Round(intensity, roundingConst) & "," & System.Math.Round(slurpConvertedRain(k, tsffIndex), roundingConst) & "," & System.Math.Round(slurpConvertedRain(k, tsfFp1Index), roundingConst) & "," & System.Math.Round(slurpConvertedRain(k, tsfeIndex), roundingConst) & "," & System.Math.Round(effRain_F1, roundingConst) & "," & System.Math.Round(lcDCIA, roundingConst) & "," & System.Math.Round(lcPCTIMP, roundingConst))
                        End If
                        ' Each SLURP's value is weighted by its share and summed into its
                        ' subwatershed's series; shares 0.6 and 0.4 of values 1 and 2 give 1.4.
                        rainExcessSeries2d(0, k) = rainExcessSeries2d(0, k) + (effRain_F1 * pctFrom)
                    Next

                    If debug <> 0 Then
                        ApHydroConfig.WriteList2File(curPercentFullName, infiltrTs, False)
                    End If
                    recordFlag = recordFlag + 1
                    ' Counts processed SLURPs, flushing and reporting progress every 100.
                    If recordFlag = 100 Then
                        pRowCIns.Flush()
                        recordFlag = 0
                        If Not messages Is Nothing Then
                            messages.AddMessage(slurpCount + 1 & " slurp features processed...." & Now.ToString)
                        End If
                    End If

                    ' Remove then Add keeps exactly one accumulator entry per subwatershed key.
                    If htHydroIdExcessMin.ContainsKey(CType(keyFrom, Long)) Then
                        htHydroIdExcessMin.Remove(CType(keyFrom, Long))
                    End If
                    htHydroIdExcessMin.Add(CType(keyFrom, Long), rainExcessSeries2d)
                    slurpCount = slurpCount + 1
                End If
                pRow = pRowC3.NextRow
            Loop

            If Not messages Is Nothing Then
                messages.AddMessage(slurpCount & " slurp features processed...." & Now.ToString)
            End If

            ' The second pass walks the same selection set used for reading, in cursor order.
            displaySS.Search(Nothing, False, pFeatureCursor)

            pSlurpFeature = pFeatureCursor.NextFeature
            gpUtilities.SetupEditSession(tsTargetT)

            recordFlag = 0
            n = 0
            ' startDate, possibly filled from the first rain row, gives the .rai start line as
            ' year, month, day, hour and minute separated by spaces without padding.
            Dim pDate As Date = CDate(startDate)
            Dim currentDate As String = pDate.Year & " " & pDate.Month & " " & pDate.Day & " " & pDate.Hour & " " & pDate.Minute
            Dim currentHr As Double = pDate.Hour
            'convert Min to decimal hr
            Dim currentMin As Double = pDate.Minute / 100
            If Not messages Is Nothing Then
                messages.AddMessage("Storing excess rain time series for subwatersheds...." & Now.ToString)
            End If
            Do While Not pSlurpFeature Is Nothing
                Dim pOutSeries As ArrayList
                pOutSeries = New ArrayList
                If (Not (trackcancel Is Nothing)) Then
                    If (Not trackcancel.Continue) Then
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If
                Dim slurpAreaHydroId As Object = pSlurpFeature.Value(apSubwatershedHydroId.index)
                Dim slurpName As Object = pSlurpFeature.Value(apSubwatershedNAME.index)
                If Not statusBar Is Nothing Then
                    statusBar.Message(0) = "Processing Subwatershed with HydroID = " & slurpAreaHydroId
                End If

                pQf = New QueryFilterClass
                ' Existing target rows for this subwatershed in the range are deleted before new
                ' ones are written. A failed delete is rethrown and ends the run through the outer
                ' Catch.
                pQf.WhereClause = where_clause_target & " AND " & apTgtFeatureId.Name & " = " & slurpAreaHydroId
                Try
                    tsTargetT.DeleteSearchedRows(pQf)
                Catch ex As Exception
                    Throw
                End Try


                'Add the header
                Dim slurpHydroId_dblh(,) As Double = htHydroIdExcessMin(CType(slurpAreaHydroId, Long))
                If Not slurpHydroId_dblh Is Nothing Then
                    If rainPath <> "" Then
                        ' The header's first value is the number of records written to the file
                        ' below.
                        pOutSeries.Add(((slurpHydroId_dblh.Length - 2) \ aggregateTimeFactor + 1) & "       1")
                        pOutSeries.Add(currentDate)
                    End If

                    Dim currentHr_sw As Double = 0
                    ' Length is seriesLength + 1, so Length − 2 is the last real index. Ten
                    ' records give 11 − 2 = 9, and a factor of 3 writes steps 0, 3, 6 and 9,
                    ' matching the header count 9 \ 3 + 1 = 4.
                    Dim seriesLength As Long = slurpHydroId_dblh.Length - 2
                    For count_1 As Long = 0 To seriesLength Step aggregateTimeFactor
                        pRowIns = tsTargetT.CreateRowBuffer
                        pRowIns.Value(apTgtFeatureId.index) = slurpAreaHydroId
                        pRowIns.Value(apTgtVarId.index) = excessRainTSTypeID
                        pRowIns.Value(apTgtTime.index) = htMaxHydroIdTimes(count_1)
                        pRowIns.Value(apTgtValue.index) = CType(slurpHydroId_dblh(0, count_1), Double)
                        pRowCIns.InsertRow(pRowIns)
                        pRowCIns.Flush()
                        If rainPath <> "" Then
                            ' The first column is hours since the start, advancing by timeStep_hr
                            ' × aggregateTimeFactor per record, so 0.25 hour steps with factor 4
                            ' give 0, 1, 2.
                            pOutSeries.Add(FormatNumber(currentHr_sw, roundingConst) & "      " & FormatNumber(CType(slurpHydroId_dblh(0, count_1), Double), roundingConst))
                            currentHr_sw += timeStep_hr * aggregateTimeFactor
                        End If
                    Next
                    If rainPath <> "" Then
                        ' Each file is named from the subwatershed's NAME inside rainPath.
                        ApHydroConfig.WriteList2File(rainPath & "\" & slurpName & ".rai", pOutSeries, True)
                    End If


                    ' Counts stored subwatersheds, flushing and reporting progress every 100.
                    recordFlag = recordFlag + 1
                    If recordFlag = 100 Then
                        pRowCIns.Flush()
                        recordFlag = 0
                        If Not messages Is Nothing Then
                            messages.AddMessage(n + 1 & " subwatershed features processed...." & Now.ToString)
                        End If
                    End If
                    n = n + 1
                End If
                pSlurpFeature = pFeatureCursor.NextFeature
            Loop

            If Not messages Is Nothing Then
                messages.AddMessage(n & " subwatershed features processed...." & Now.ToString)
            End If
            'finally remove all joins
            GDBHelper.RemoveAllJoinsLayer(soilLUPrecipPolyFL, exMessage)
            joinedFL = Nothing

            Return "Green&Ampt excess rainfall computed successfully!"
        Catch ex As Exception
            ' ex.ToString carries the exception type, message and stack trace back to the caller.
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Releases the cursors that are still held, whichever way the Try was left.
            If (Not pRowC3 Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRowC3)
                pRowC3 = Nothing
            End If
            If (Not pRowC Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRowC)
                pRowC = Nothing
            End If
            If (Not pRowC2 Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRowC2)
                pRowC = Nothing
            End If
            If (Not pRowCIns Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRowCIns)
                pRowCIns = Nothing
            End If
            If (Not pFeatureCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            ' The join removal message is ignored here so that cleanup does not overwrite the
            ' result already returned.
            If (Not joinedFL Is Nothing) Then
                Dim joinMessage As String = ""
                GDBHelper.RemoveAllJoinsLayer(joinedFL, joinMessage)
                joinedFL = Nothing
            End If

            Application.DoEvents()
            ' Collecting and waiting for finalizers lets released COM wrappers finalize before
            ' control returns to the caller.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            If Not statusBar Is Nothing Then
                statusBar.Message(0) = ""
            End If
        End Try
    End Function
End Class
