' Computes watershed parameter values for one zone and writes them into the Value of matching
' ApField entries. It draws on a value raster, a zone raster or shape, and a pluggable operator. A
' caller sets Name, pRaster and pOperator, then calls init with comma-separated keys and option
' types, which pairs each key (a field name in the caller's ApFields) with the statistic to fetch
' for it. Evaluate then takes one of three routes: zonal statistics read from a table, statistics
' of the value raster masked to the zone, or the operator alone when no raster is set. Afterwards
' any CONVERSION expression attached to a field is evaluated through VBScript or a Python script.
' Problems are collected as text under the MSG key of the supporting-data collection.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst


''' <summary>
''' Exposed to COM under the ProgId below; the three GUIDs in the attribute are the same values as
''' the ClassId, InterfaceId and EventsId constants.
''' </summary>
<ComClass("8b1b3e31-10b2-46d6-a429-46e0cd7eefc8", "ba4b6a70-8898-4b97-8fd2-a3b9eecc1a4c", "2a0d90f9-6bf9-4d9b-a512-10062f4536b2"), _
 System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.WSHPTools.WshParam")> _
Public Class WshParam

    'Base class for watershed parameters

    '26 Jun 2007
    '  -parameter options were binded to a layer and a raster. Here the binding was removed.
    '       - The parameter classes contain an additional member, pOperator in which a delegate
    '  Allow the parameters of the operator to connect to different rasters
    '  is supplied. The delegate, pOperator should contain the status variables
    '  available.
    '
    '      -The parameter can use a raster or a shape itself. 
    '          Only three properties of IWhshParam interface should be directly set: Name, pRaster and pOperator

    'Sep 18 2002
    ' getApfield revised to return an actor (pointer apfield). 
    'Evaluate function revised to receive an apfields collection
    'getApField functions works with name of field.
    'The init function of the wshparam set the keys and option types which 
    'were saved from a previous save (text line instance of operation )

    '19 March 2018
    'upgraded to use ApFields and items
    'use zonality in exclusive mode

    Public Const ClassId As String = "8b1b3e31-10b2-46d6-a429-46e0cd7eefc8"
    Public Const InterfaceId As String = "ba4b6a70-8898-4b97-8fd2-a3b9eecc1a4c"
    Public Const EventsId As String = "2a0d90f9-6bf9-4d9b-a512-10062f4536b2"

    ''' <summary>
    ''' Option-type names. COUNT through SUM double as column names looked up in the zonal
    ''' statistics table, while CUSTTYPE, FRACTION and PERCENT have no column and are handled by
    ''' separate branches of Evaluate.
    ''' </summary>
    Public Const ZCOUNT As String = "COUNT"
    Public Const ZAREA As String = "AREA"
    Public Const ZMIN As String = "MIN"
    Public Const ZMAX As String = "MAX"
    Public Const ZRANGE As String = "RANGE"
    Public Const ZMEAN As String = "MEAN"
    Public Const ZSTD As String = "STD"
    Public Const ZMEDIAN As String = "MEDIAN"
    Public Const ZSUM As String = "SUM"
    Public Const ZCUSTTYPE As String = "CUSTTYPE"
    Public Const ZFRACTION As String = "FRACTION"
    Public Const ZPERCENT As String = "PERCENT"

    ''' <summary>
    ''' Names for the parameter table and its columns. Within this class only WshExpression is read,
    ''' as the key in a field's additional parameters that holds its conversion expression.
    ''' </summary>
    Public Const WshParamTableName As String = "WSHPARAMS"

    Public Const WshParamID As String = "PARAMID"
    Public Const WshParamName As String = "PARAMNAME"
    Public Const WshDispFormat As String = "FORMAT"
    Public Const WshCompMethod As String = "COMPMETHOD"
    Public Const WshRasterData As String = "RASTER"
    Public Const WshFieldType As String = "FIELDTYPE"
    Public Const WshRelatedParams As String = "RelatedParams"
    Public Const WshExpression As String = "CONVERSION"
    Public Const WshEquation As String = "EQUATION"
    Public Const WshVarDelimiterNode As String = "PARAMETERDELIMITER"

    ''' <summary>
    ''' Parallel arrays filled by init: entry i of m_ArrKeys names a field in the caller's ApFields
    ''' and entry i of m_ArrOptTypes names the statistic for it, so both need at least nKeys
    ''' entries.
    ''' </summary>
    Dim m_ArrKeys() As String
    Dim m_FieldSep As String = ","
    Dim m_ArrOptTypes() As String
    Public sKeys As String
    Public sOptTypes As String
    ''' <summary>
    ''' Count of parsed keys. Every loop in Evaluate runs from 0 to nKeys-1, so while it is still 0
    ''' (before init has run) Evaluate computes nothing.
    ''' </summary>
    Public nKeys As Short
    Dim m_Name As String
    Dim m_optType As String

    ''' <summary>
    ''' Operator used for CUSTTYPE keys, for option types with no matching statistic column, and for
    ''' every key when no raster is set; its ToString also decides whether conversion expressions
    ''' are deferred.
    ''' </summary>
    Private m_pOperator As IWSHParamOp
    ''' <summary>
    ''' Value raster; whether it is set selects the zonal route in Evaluate, and when it is Nothing
    ''' only the operator is used.
    ''' </summary>
    Private m_pRaster As IRaster

    ''' <summary>
    ''' Holds the last value written to a parameter field. Evaluate returns it, so with several keys
    ''' only the last key's value comes back, and with no keys the previous content is returned.
    ''' </summary>
    Public Value As String
    Public isArcGISServer As Boolean

    Public Property GetOptType() As String
        Get
            GetOptType = m_optType
        End Get
        Set(ByVal Value As String)
            m_optType = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Name = m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property


    Public Property pOperator() As IWSHParamOp
        Get
            pOperator = m_pOperator
        End Get
        Set(ByVal Value As IWSHParamOp)
            m_pOperator = Value
        End Set
    End Property

    Public ReadOnly Property ArrKeys() As String()
        Get
            Return m_ArrKeys
        End Get
    End Property

    ''' <summary>
    ''' Replaces the key array only; nKeys and the option types are untouched, so Evaluate still
    ''' loops over the count from the last init.
    ''' </summary>
    Public WriteOnly Property Key() As String()
        Set(ByVal Value As String())
            m_ArrKeys = Value
        End Set
    End Property

    ''' <summary>
    ''' Separator used by init for both strings; it must be set before init, because strings already
    ''' parsed are not split again.
    ''' </summary>
    Public Property FieldSeperator() As String
        Get
            FieldSeperator = m_FieldSep
        End Get
        Set(ByVal Value As String)
            m_FieldSep = Value
        End Set
    End Property

    Public Property ArrOptTypes() As String()
        Get
            Return m_ArrOptTypes
        End Get
        Set(ByVal Value As String())
            m_ArrOptTypes = Value
        End Set
    End Property

    Public Property pRaster() As IRaster
        Get
            pRaster = m_pRaster
        End Get
        Set(ByVal Value As IRaster)
            m_pRaster = Value
        End Set
    End Property


    ''' <summary>
    ''' Finds the caller's field whose name equals this parameter's Name; the result is whatever
    ''' GetApFieldByName yields when nothing matches.
    ''' </summary>
    Public Function GetApField(ByRef cApFields As ApFields) As ApFramework.ApField
        GetApField = cApFields.GetApFieldByName(m_Name)
    End Function

    Public Function GetRaster() As IRaster

        GetRaster = m_pRaster

    End Function

    ''' <summary>
    ''' Stores the raw strings and splits both with the same separator so positions line up. nKeys
    ''' takes the count returned for the keys; for example, keys "SLOPE,ELEV" with types "MEAN,MAX"
    ''' pair SLOPE with MEAN and ELEV with MAX.
    ''' </summary>
    Public Sub init(ByRef sKeysIn As String, ByRef sOptTypesIn As String)

        sKeys = sKeysIn
        sOptTypes = sOptTypesIn
        ' InStr returns 0 when the separator is absent and a 1-based position otherwise, so this
        ' test holds for every input and both strings always go through stringParser.
        If InStr(sKeys, FieldSeperator) >= 0 Then
            nKeys = ApConfigBasic.stringParser(sKeys, FieldSeperator, m_ArrKeys)
            ApConfigBasic.stringParser(sOptTypes, FieldSeperator, m_ArrOptTypes)
        Else
            ReDim m_ArrKeys(0)
            m_ArrKeys(0) = sKeys
            ReDim m_ArrOptTypes(0)
            m_ArrOptTypes(0) = sOptTypes
        End If

    End Sub

    ''' <summary>
    ''' Fills the Value of each keyed ApField in cApFields and returns the last value as text, or an
    ''' error text when evaluation fails. pZonalRaster marks the zone whose value-raster cells are
    ''' summarized, and bIgnorNoData is passed to the zonal operation. dSupportingData supplies the
    ''' TempLocation, MSG, MOID and OID entries and receives messages. When given, messages collects
    ''' diagnostic warnings.
    ''' </summary>
    Public Function Evaluate(ByRef pZonalRaster As IRaster, ByRef cApFields As ApFields, _
                             Optional ByRef bIgnorNoData As Boolean = False, _
                             Optional ByRef ZonalKeyField As String = "", _
                             Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef pZonalShp As IGeometry = Nothing, _
                             Optional ByRef messages As IGPMessages = Nothing) As String  'outer apFields

        Dim shpCursor As ICursor
        Dim pRow As IRow
        Dim SFlag As Boolean

        ' Used as a flag rather than a count: it is set to 2 once a conversion expression is being
        ' evaluated, and the outer Catch then words its error as a conversion failure.
        Dim pMaxPars As Short

        Dim ArrStat As IRasterStatistics
        Dim RasterExt As Double
        Dim RasterEnvelop As IEnvelope2

        Dim sPurpose As String
        Dim nob As Short


        Dim pMath As IZonalOp
        Dim pTable As ITable
        Dim sParamType As String
        Dim lApFields As ApFields
        Dim pApField As ApField
        Dim pParamField As ApField
        Dim addPar As dCollection
        Dim srcKey As String
        Dim iAreaRasterIdx As Integer
        Dim iSumIndex As Integer
        Dim annex_ds As IDataset
        Dim pDataset As IDataset

        Dim oGridProp As ExtractParams
        Dim pCOForGridStats As IConditionalOp
        Dim pMathOpForGridStat As ILogicalOp
        Dim pGeoData As IGeoDataset

        ' Set only when the geoprocessing attempt fails. It then blocks the masked-raster
        ' statistics route below, so every key is cleared instead.
        Dim bZonalError As Boolean = False
        Try
            pMaxPars = 0
            ' Unit factors that multiply each raw statistic. They start at 1 and change only
            ' through getDatasetLinearUnitConv. Because they live for the whole call, a factor set
            ' for one key carries over to later keys that have no UNITS entry.
            Dim dscale As Double = 1
            Dim dbias As Double = 1

            Dim err_unit As String = ""
            Dim err_zunit As String = ""

            'fields of the zonal statistics table
            lApFields = New ApFields
            ' Template of the zonal table's columns keyed by statistic name. UpdateFieldsIndex
            ' later resolves each one to its position in the actual table, which lets an option
            ' type such as MEAN be mapped to a column by name.
            pApField = lApFields.Create(ZCOUNT, ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeInteger, ZCOUNT)
            lApFields.Add(pApField, pApField.TagName)
            pApField = lApFields.Create(ZAREA, ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeInteger, ZAREA)
            lApFields.Add(pApField, pApField.TagName)
            pApField = lApFields.Create(ZMIN, ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeInteger, ZMIN)
            lApFields.Add(pApField, pApField.TagName)
            pApField = lApFields.Create(ZMAX, ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeInteger, ZMAX)
            lApFields.Add(pApField, pApField.TagName)
            pApField = lApFields.Create(ZRANGE, ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeInteger, ZRANGE)
            lApFields.Add(pApField, pApField.TagName)
            pApField = lApFields.Create(ZMEAN, ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeInteger, ZMEAN)
            lApFields.Add(pApField, pApField.TagName)
            pApField = lApFields.Create(ZSTD, ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeInteger, ZSTD)
            lApFields.Add(pApField, pApField.TagName)
            pApField = lApFields.Create(ZMEDIAN, ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeInteger, ZMEDIAN)
            lApFields.Add(pApField, pApField.TagName)
            pApField = lApFields.Create(ZSUM, ApField.ApFieldMustExist.E_Check, esriFieldType.esriFieldTypeInteger, ZSUM)
            lApFields.Add(pApField, pApField.TagName)

            'Evaluate parameters

            If Not m_pRaster Is Nothing Then        'Perform a zonal operation
                Dim outWks As IWorkspace
                ' The zonal operator also serves as its own raster analysis environment, so an
                ' output workspace set on RasEnv applies to the table it produces.
                pMath = New RasterZonalOp
                Dim RasEnv As IRasterAnalysisEnvironment
                RasEnv = pMath

                Dim sTempWPath As String
                sTempWPath = ""
                ' TempLocation is optional. A trailing backslash is added when missing so table
                ' names can be appended directly to the path.
                If Not dSupportingData Is Nothing Then sTempWPath = dSupportingData.GetValueString("TempLocation", "")
                If sTempWPath <> "" Then
                    sTempWPath = IIf(Right(sTempWPath, 1) = "\", sTempWPath, sTempWPath & "\")
                    outWks = ApConfigWork.apProgMgr.pUtils.OpenRasterWorkspace(sTempWPath)
                    If Not outWks Is Nothing Then
                        RasEnv.OutWorkspace = outWks
                    End If
                End If
                ' Without TempLocation the geoprocessing table still goes to the program's
                ' temporary raster workspace, but outWks stays Nothing, so the raster operators
                ' keep their default output workspace.
                If sTempWPath = "" Then sTempWPath = ApConfigWSHP.GetTempRasterWorkspace("")
                ' First attempt, the in-process zonal operation: on failure it returns Nothing and
                ' leaves the exception text in sPurpose, which the warning just below reports.
                pTable = GetZonalTable(pMath, pZonalRaster, m_pRaster, bIgnorNoData, sPurpose)
                If Not messages Is Nothing Then
                    messages.AddWarning("after GetZonalTable ptable " & CStr(pTable Is Nothing) & " " & sPurpose)
                End If
                If pTable Is Nothing Then
                    ' Second attempt through the ZonalStatisticsAsTable geoprocessing tool. It
                    ' takes the zone raster, its VALUE field, the value raster and a unique table
                    ' name in the temporary path, with outputs overwritten and kept off the map.
                    Dim sTblName As String = ApConfigWork.apProgMgr.pUtils.GetUniqueName("zonaltbl", sTempWPath)

                    Dim pGPUtilities As IGPUtilities2 = New GPUtilities
                    Dim gp As IGeoProcessor2 = New GeoProcessor
                    Try
                        Dim arg As IVariantArray = New VarArray
                        Dim bOverwriteOutput As Boolean = gp.OverwriteOutput
                        Dim bAddOutputsToMap As Boolean = gp.AddOutputsToMap
                        gp.AddOutputsToMap = False
                        gp.OverwriteOutput = True

                        arg = New VarArray
                        arg.Add(pZonalRaster)
                        arg.Add("VALUE")
                        arg.Add(m_pRaster)
                        arg.Add(sTempWPath & sTblName)
                        gp.Execute("ZonalStatisticsAsTable_sa", arg, Nothing)
                        pTable = pGPUtilities.OpenTableFromString(sTempWPath & sTblName)

                    Catch ex As Exception
                        If Not messages Is Nothing Then
                            messages.AddWarning("Error executing ZonalStatisticsAsTable_sa  " & ex.ToString & " Using label point to retrieve value of raster.")
                        End If
                        If Not gp Is Nothing Then
                            If gp.GetReturnMessages.Count > 0 Then
                                For nob = 0 To gp.GetReturnMessages.Count - 1
                                    If gp.GetReturnMessages().GetMessage(nob).IsError Then
                                        If Not messages Is Nothing Then
                                            messages.AddWarning(gp.GetReturnMessages().GetMessage(nob).Description)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        bZonalError = True
                    End Try

                End If

                ' SFlag records whether table statistics were read. A missing table, or an empty
                ' one, leaves it False and triggers the masked-raster route.
                If pTable Is Nothing Then
                    SFlag = False
                Else
                    ' Lets pending window messages run before the table is read.
                    System.Windows.Forms.Application.DoEvents()
                    SFlag = True

                    ' Only the first row is read; statistics in any further zone rows are ignored.
                    shpCursor = pTable.Search(Nothing, False)
                    pRow = shpCursor.NextRow
                    If Not pRow Is Nothing Then
                        ' Resolves each template field to its column in this table; the index >= 0
                        ' checks below skip any statistic whose column was not found.
                        lApFields.UpdateFieldsIndex(pTable)
                        For nob = 0 To nKeys - 1
                            iAreaRasterIdx = -1
                            iSumIndex = -1

                            srcKey = m_ArrKeys(nob)
                            pParamField = cApFields.GetApFieldByName(srcKey)
                            If Not pParamField Is Nothing Then

                                sParamType = m_ArrOptTypes(nob)
                                ' Every option type except AREA first looks for a table column of
                                ' the same name. PERCENT, FRACTION and CUSTTYPE have none, so they
                                ' fall through to the ElseIf branches below.
                                If sParamType <> ZAREA Then
                                    pApField = lApFields.GetApFieldByName(sParamType)           'this will depend of the apfields and the order of the parameters
                                    'unit conversion
                                    addPar = pParamField.GetAdditionalParams("", ";", "=", False)
                                    Dim sLinearUnits As String = addPar.GetValueString("UNITS", "")
                                    If sLinearUnits <> "" Then
                                        Dim ds As IGeoDataset = CType(m_pRaster, IGeoDataset)
                                        oGridProp = New ExtractParams
                                        oGridProp.getDatasetLinearUnitConv(ds, sLinearUnits, dscale, dbias, err_unit, err_zunit)
                                        sPurpose = dSupportingData.GetValueString("MSG", "")
                                        pDataset = CType(pRaster, IRasterAnalysisProps).RasterDataset
                                        If err_unit <> "" Then
                                            Dim sSegment As String
                                            sSegment = "Unit conversion was not performed for parameter " & srcKey & " because " & err_unit & "for the raster " & pDataset.Name & "."
                                            If sPurpose = "" Then
                                                sPurpose = sSegment
                                            Else
                                                ' InStr = 0 keeps the same sentence from being added
                                                ' twice when several keys or calls report on the
                                                ' same raster.
                                                If InStr(sPurpose, sSegment) = 0 Then
                                                    sPurpose = sPurpose & vbNewLine & sSegment
                                                End If
                                            End If
                                        End If
                                        If err_zunit <> "" Then
                                            Dim sSegment As String
                                            sSegment = srcKey & " computed with the assumption that Z-unit=XY unit for the raster " & pDataset.Name & "."
                                            If sPurpose = "" Then
                                                sPurpose = sSegment
                                            Else
                                                If InStr(sPurpose, sSegment) = 0 Then
                                                    sPurpose = sPurpose & vbNewLine & sSegment
                                                End If
                                            End If
                                        End If
                                        dSupportingData.SetValue(sPurpose, "MSG")
                                    End If
                                    If Not pApField Is Nothing Then
                                        If pApField.index >= 0 Then
                                            ' The cell is read as text into Value and multiplied
                                            ' by both unit factors; for example, a MEAN of 120
                                            ' with dscale 0.3048 and dbias 1 gives 36.576.
                                            Value = "" & pRow.Value(pApField.index)
                                            pParamField.Value = Value * dscale * dbias
                                        End If
                                        ' For RANGE the MIN and MAX cells are also read, scaled
                                        ' the same way, and stored as MINVALUE and MAXVALUE in
                                        ' addPar.
                                        If sParamType = ZRANGE Then
                                            pApField = lApFields.GetApFieldByName(ZMIN)
                                            Dim dmin As Double
                                            Dim dmax As Double
                                            If Not pApField Is Nothing Then
                                                If pApField.index >= 0 Then
                                                    Value = "" & pRow.Value(pApField.index)
                                                    dmin = Value * dscale * dbias
                                                End If
                                            End If
                                            pApField = lApFields.GetApFieldByName(ZMAX)
                                            If Not pApField Is Nothing Then
                                                If pApField.index >= 0 Then
                                                    Value = "" & pRow.Value(pApField.index)
                                                    dmax = Value * dscale * dbias
                                                End If
                                            End If
                                            addPar.SetValue(CStr(dmin), "MINVALUE")
                                            addPar.SetValue(CStr(dmax), "MAXVALUE")
                                        End If

                                    ElseIf (Trim(UCase(sParamType)) = ZPERCENT Or Trim(UCase(sParamType)) = ZFRACTION) Then
                                        pApField = lApFields.GetApFieldByName(ZCOUNT)
                                        If Not pApField Is Nothing Then
                                            iAreaRasterIdx = pApField.index
                                        End If
                                        pApField = lApFields.GetApFieldByName(ZSUM)
                                        If Not pApField Is Nothing Then
                                            iSumIndex = pApField.index
                                        End If
                                        If (iAreaRasterIdx >= 0 And iSumIndex >= 0) Then
                                            Value = CDbl(pRow.Value(iSumIndex)) / CDbl(pRow.Value(iAreaRasterIdx))

                                            pParamField.Value = CDbl(pRow.Value(iSumIndex)) / CDbl(pRow.Value(iAreaRasterIdx))
                                            If (Trim(UCase(sParamType)) = ZPERCENT) Then
                                                pParamField.Value = (pParamField.Value) * 100.0
                                            End If

                                        End If
                                    ElseIf Not pOperator Is Nothing Then
                                        pOperator.Evaluate(pParamField, pRaster, pZonalRaster, pZonalShp, dSupportingData, messages)

                                        Value = pParamField.Value
                                    End If
                                Else
                                    'area: sum of the cells times the cell area
                                    pApField = lApFields.GetApFieldByName(ZSUM)
                                    If Not pApField Is Nothing AndAlso pApField.index >= 0 Then
                                        Value = "" & pRow.Value(pApField.index)
                                        addPar = pParamField.GetAdditionalParams("", ";", "=", False)
                                        Dim sLinearUnits As String = addPar.GetValueString("UNITS", "")
                                        If sLinearUnits <> "" Then
                                            Dim ds As IGeoDataset = CType(m_pRaster, IGeoDataset)
                                            oGridProp = New ExtractParams
                                            oGridProp.getDatasetLinearUnitConv(ds, sLinearUnits, dscale, dbias, err_unit, "")
                                            If err_unit <> "" Then
                                                pDataset = CType(pRaster, IRasterAnalysisProps).RasterDataset
                                                sPurpose = dSupportingData.GetValueString("MSG", "")
                                                Dim sSegment As String
                                                sSegment = "Unit conversion was not performed for parameter " & srcKey & " because " & err_unit & " for the raster " & pDataset.Name & "."
                                                If sPurpose = "" Then
                                                    sPurpose = sSegment
                                                Else
                                                    If InStr(sPurpose, sSegment) = 0 Then
                                                        sPurpose = sPurpose & vbNewLine & sSegment
                                                    End If
                                                End If
                                                dSupportingData.SetValue(sPurpose, "MSG")
                                            End If
                                        End If
                                        Dim pRasterProps As IRasterProps = CType(m_pRaster, IRasterProps)
                                        If Not pRasterProps Is Nothing Then
                                            pParamField.Value = Value * pRasterProps.MeanCellSize.X * pRasterProps.MeanCellSize.Y * dscale * dscale
                                        End If
                                    End If
                                End If
                            End If

                        Next
                    Else
                        ' A table with no rows counts as a failure and also takes the
                        ' masked-raster route.
                        SFlag = False
                    End If
                End If
                ' Fallback route: statistics are computed over the value raster restricted to the
                ' zone's cells, and each option type is then read from those statistics.
                If Not SFlag Then

                    oGridProp = New ExtractParams
                    pCOForGridStats = New RasterConditionalOp
                    pMathOpForGridStat = New RasterMathOps

                    ' Skipped when there is no zone raster or the geoprocessing attempt failed,
                    ' which leaves SFlag False.
                    If Not pZonalRaster Is Nothing And Not bZonalError Then
                        'set outer workspace
                        If Not outWks Is Nothing Then
                            ' The masking operators write to the same TempLocation workspace as
                            ' the zonal operator when one was opened.
                            RasEnv = pMathOpForGridStat
                            RasEnv.OutWorkspace = outWks
                            RasEnv = pCOForGridStats
                            RasEnv.OutWorkspace = outWks
                        End If
                        ' IsNull marks the zone's NoData cells and SetNull turns those cells to
                        ' NoData in the value raster, so only cells inside the zone remain.
                        ' GetGridProp then fills ArrStat with that raster's statistics and reports
                        ' success.
                        pGeoData = pCOForGridStats.SetNull(pMathOpForGridStat.IsNull(pZonalRaster), m_pRaster)
                        SFlag = oGridProp.GetGridProp(pGeoData, RasterExt, RasterEnvelop, ArrStat)
                    End If

                    If SFlag Then

                        For nob = 0 To nKeys - 1

                            srcKey = m_ArrKeys(nob)
                            sParamType = m_ArrOptTypes(nob)

                            ' CUSTTYPE is compared ignoring case and surrounding spaces, unlike
                            ' the Select Case below, which needs an exact uppercase match.
                            If Trim(UCase(sParamType)) = Trim(UCase(ZCUSTTYPE)) Then
                                '----------------------------------------------------------
                                pParamField = cApFields.GetApFieldByName(srcKey)
                                If Not pOperator Is Nothing AndAlso Not pParamField Is Nothing Then
                                    pOperator.Evaluate(pParamField, pRaster, pZonalRaster, pZonalShp, dSupportingData, messages)
                                    Value = pParamField.Value
                                    'make the data assignment
                                End If
                            Else
                                pParamField = cApFields.GetApFieldByName(srcKey)
                                If pParamField Is Nothing Then Continue For
                                addPar = pParamField.GetAdditionalParams("", ";", "=", False)
                                Dim sLinearUnits As String = addPar.GetValueString("UNITS", "")
                                ' Same UNITS handling and MSG deduplication as on the table route,
                                ' but using statistics of the masked raster.
                                If sLinearUnits <> "" Then
                                    Dim ds As IGeoDataset = CType(m_pRaster, IGeoDataset)
                                    oGridProp.getDatasetLinearUnitConv(ds, sLinearUnits, dscale, dbias, err_unit, err_zunit)
                                    sPurpose = dSupportingData.GetValueString("MSG", "")
                                    pDataset = CType(pRaster, IRasterAnalysisProps).RasterDataset
                                    If err_unit <> "" Then
                                        Dim sSegment As String
                                        sSegment = "Unit conversion was not performed for parameter " & srcKey & " because " & err_unit & " for the raster " & pDataset.Name & "."
                                        If sPurpose = "" Then
                                            sPurpose = sSegment
                                        Else
                                            If InStr(sPurpose, sSegment) = 0 Then
                                                sPurpose = sPurpose & vbNewLine & sSegment
                                            End If
                                        End If
                                    End If
                                    If err_zunit <> "" Then
                                        Dim sSegment As String
                                        sSegment = srcKey & " computed with the assumption that Z-unit=XY unit for the raster " & pDataset.Name & "."
                                        If sPurpose = "" Then
                                            sPurpose = sSegment
                                        Else
                                            If InStr(sPurpose, sSegment) = 0 Then
                                                sPurpose = sPurpose & vbNewLine & sSegment
                                            End If
                                        End If
                                    End If
                                    dSupportingData.SetValue(sPurpose, "MSG")
                                End If

                                If Not messages Is Nothing Then
                                    messages.AddMessage("here " & CStr(ArrStat Is Nothing) & "mean " & CStr(ArrStat.Mean))
                                End If
                                If Not pParamField Is Nothing Then
                                    ' Each statistic is scaled like the table values. COUNT, SUM,
                                    ' AREA, FRACTION and PERCENT have no case here; they only
                                    ' produce a warning and leave the field unchanged.
                                    Select Case sParamType
                                        Case ZSTD
                                            pParamField.Value = ArrStat.StandardDeviation * dscale * dbias
                                        Case ZMEDIAN
                                            pParamField.Value = ArrStat.Median * dscale * dbias
                                        Case ZMIN
                                            pParamField.Value = ArrStat.Minimum * dscale * dbias
                                        Case ZMAX
                                            pParamField.Value = ArrStat.Maximum * dscale * dbias
                                        Case ZMEAN
                                            pParamField.Value = ArrStat.Mean * dscale * dbias
                                        Case ZRANGE
                                            pParamField.Value = (ArrStat.Maximum - ArrStat.Minimum) * dscale * dbias
                                            ' As on the table route, RANGE also stores its scaled
                                            ' minimum and maximum in addPar.
                                            addPar.SetValue(CStr(ArrStat.Minimum * dscale * dbias), "MINVALUE")
                                            addPar.SetValue(CStr(ArrStat.Maximum * dscale * dbias), "MAXVALUE")
                                        Case Else
                                            If Not messages Is Nothing Then
                                                messages.AddWarning("Make sure that the format of the input grid is correct for the parameter " & srcKey & " and the operation " & sParamType & ".")
                                            End If
                                    End Select
                                End If

                            End If
                        Next

                    Else
                        ' Neither route produced statistics, so each keyed field is emptied and a
                        ' warning is issued per key. Evaluate then returns an empty string without
                        ' running conversion expressions.
                        For nob = 0 To nKeys - 1
                            srcKey = m_ArrKeys(nob)
                            pParamField = cApFields.GetApFieldByName(srcKey)
                            If Not pParamField Is Nothing Then
                                pParamField.Value = ""
                                Value = pParamField.Value
                                If Not messages Is Nothing Then
                                    messages.AddWarning("Cannot extract zonal raster. " & srcKey & " cannot be computed.")
                                End If
                            End If
                        Next
                        Evaluate = ""
                        Exit Function
                    End If
                End If
                'the zonal table may be externally provided, if not, delete it now.
                annex_ds = pTable
                ' Whichever attempt produced it, the per-call table is removed when the dataset
                ' allows deletion.
                If Not annex_ds Is Nothing AndAlso annex_ds.CanDelete Then annex_ds.Delete()

                annex_ds = Nothing
                pTable = Nothing
            Else
                'use the label point for zonal stats for both the vector mode and raster mode.
                For nob = 0 To nKeys - 1
                    iAreaRasterIdx = -1
                    iSumIndex = -1
                    srcKey = m_ArrKeys(nob)

                    ' Without a value raster the option types are not consulted: the operator
                    ' alone computes each key, and nothing is computed when there is no operator.
                    pParamField = cApFields.GetApFieldByName(srcKey)
                    If Not pParamField Is Nothing Then
                        sParamType = m_ArrOptTypes(nob)

                        If Not pOperator Is Nothing Then
                            pOperator.Evaluate(pParamField, pRaster, pZonalRaster, pZonalShp, dSupportingData, messages)
                            Value = pParamField.Value
                        End If

                    End If
                Next
            End If
            ' Make Expression filter 
            '-------------------------------------------------------------

            For nob = 0 To nKeys - 1
            ' Conversion pass over all keys on every route that did not exit early. A field's
            ' CONVERSION entry is an expression in which the field's tag name stands for its
            ' current value.
            pParamField = cApFields.GetApFieldByName(m_ArrKeys(nob))
            If pParamField Is Nothing Then Continue For
            addPar = pParamField.GetAdditionalParams("", ";", "=", False)
            sParamType = addPar.GetValueString(WshExpression, "")
            Dim bExpEvaluated As Boolean = False
            If Trim(sParamType) <> "" Then
                bExpEvaluated = True
                If Not pOperator Is Nothing Then
                    ' Operators whose type name contains GPTOOLOP run later, so their conversion
                    ' is skipped here.
                    If UCase(pOperator.ToString).Contains("GPTOOLOP") Then  'Geoprocessing tool ops are executed only at the end of processing.
                        bExpEvaluated = False
                    End If
                End If

                If bExpEvaluated = True Then
                    ' While MOID and OID differ, a numeric -9999 marks a value still pending. Its
                    ' conversion is skipped so the marker survives unchanged.
                    Dim MustExistOID As String = dSupportingData.GetValueString("MOID", "") 'New OID to be created in a Must exist model output.
                    Dim OID As String = dSupportingData.GetValueString("OID", "")
                    If Not MustExistOID = OID Then ' we have a MustExist model output that has not been completely processed yet by the StatsOp.
                        'by design -9999 is expected to be evaluated  during the entire process and mutated only at the end:
                        If IsNumeric(pParamField.Value) Then
                            If CDbl(pParamField.Value) = -9999 Then    'just assume that the user is not gonna use -9999 as value in his conversions for results in model trees that are still not complete. (Technically most uer would use 0 instead of -9999).
                                bExpEvaluated = False
                            End If
                        End If
                    End If
                End If
                If bExpEvaluated = True Then
                    ' The value is made text and decimal commas become points. The uppercased tag
                    ' name is then replaced in the uppercased expression; for example, tag SLOPE
                    ' with value 12,5 turns slope*2 into 12.5*2.
                    Dim sVal As String = If(pParamField.Value, "")
                    sVal = Replace(sVal, ",", ".")
                    sParamType = Replace(UCase(sParamType), UCase(pParamField.TagName), sVal)

                    Dim mValue As Object

                    Try
                        ' Tried first through the COM script control as a VBScript expression.
                        ' pMaxPars is set to 2 before Eval so that any failure from here on is
                        ' reported as a conversion error.
                        Dim oSC As Object = CreateObject("MSScriptControl.ScriptControl")

                        pMaxPars = 2
                        With oSC
                            .Language = "VBScript"
                            mValue = .Eval(sParamType)
                        End With

                    Catch ex As Exception

                        Try
                            ' If the script control cannot be created or Eval fails, the pyeval.py
                            ' script in the application folder is run with a fixed Python
                            ' interpreter. It is passed the lowercased expression, and its output
                            ' becomes the value.
                            Dim scriptfile As String = System.IO.Path.Combine(ApConfig.AppPath(), "pyeval.py")

                            If System.IO.File.Exists(scriptfile) Then
                                Dim program As String = Chr(34) & scriptfile & Chr(34)
                                mValue = ApConfigWSHP.runPython("C:\Python27\ArcGIS10.5\Pythonw.exe", program & " " & LCase(sParamType))
                            Else
                                ' With no script present the field is not updated. Evaluate
                                ' returns at once with the MSG text plus a conversion-error
                                ' sentence, without storing that text back in MSG, and later keys
                                ' are left unconverted.
                                mValue = -99999
                                If Not messages Is Nothing Then
                                    messages.AddWarning("Script " & scriptfile & " does not exist." & vbNewLine & "Expression " & sParamType & " could not be evaluated for parameter " & pParamField.Name & ".")
                                End If

                                sPurpose = dSupportingData.GetValueString("MSG", "")
                                If sPurpose = "" Then
                                    sPurpose = "Error when evaluating conversion expression " & sParamType & " for parameter " & pParamField.TagName & "."
                                Else
                                    sPurpose = sPurpose & vbNewLine & "Error when evaluating conversion expression " & sParamType & " for parameter " & pParamField.TagName & "."
                                End If
                                Evaluate = sPurpose
                                Exit Function

                            End If
                        Catch ex1 As Exception
                            ' A Python failure is sent to messages and then rethrown to the outer
                            ' Catch, which words it as a conversion error.
                            If Not messages Is Nothing Then
                                messages.AddWarning(ex1.ToString)
                            End If
                            pMaxPars = 2
                            Throw
                        End Try
                    End Try
                    ' The evaluated result replaces the field value and becomes the candidate
                    ' return value.
                    pParamField.Value = mValue
                    Value = pParamField.Value
                End If

            End If
            Next
            ' Normal result: the last value written during the call, in key order.
            Evaluate = Value

            Exit Function
        Catch ex As Exception
            ' Any unhandled failure empties the field being processed and returns an error text
            ' built from MSG plus the exception message. srcKey names the parameter when no field
            ' was found.
            If Not messages Is Nothing Then
                messages.AddWarning("Evaluate " & ex.ToString)
            End If
            Dim sTagName As String = srcKey
            If Not pParamField Is Nothing Then
                pParamField.Value = ""
                sTagName = pParamField.TagName
            End If

            sPurpose = dSupportingData.GetValueString("MSG", "")
            ' pMaxPars is not reset within the call, so after the first conversion attempt any
            ' later error uses the conversion wording.
            If pMaxPars = 2 Then
                If sPurpose = "" Then
                    sPurpose = "Error when evaluating conversion expression " & sParamType & " for parameter " & sTagName & "."
                Else
                    sPurpose = sPurpose & vbNewLine & "Error when evaluating conversion expression " & sParamType & " for parameter " & sTagName & "."
                End If
            Else
                If sPurpose = "" Then
                    sPurpose = "Error when evaluating parameter " & sTagName & ": " & Err.Number & ", " & Err.Description & "."
                Else
                    sPurpose = sPurpose & vbNewLine & "Error when evaluating parameter " & sTagName & ": " & Err.Number & ", " & Err.Description & "."
                End If
            End If
            Evaluate = sPurpose & vbNewLine & "Ex=" & ex.Message
            Exit Function
        Finally
            lApFields = Nothing
            pApField = Nothing
            ' The COM cursor and row are released explicitly so they are freed without waiting for
            ' garbage collection; the other references are only cleared.
            If Not shpCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(shpCursor)
                shpCursor = Nothing
            End If
            If Not pRow Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRow)
                pRow = Nothing
            End If

            pMath = Nothing
            pTable = Nothing
            annex_ds = Nothing
            pCOForGridStats = Nothing
            pMathOpForGridStat = Nothing
            pGeoData = Nothing

            RasterEnvelop = Nothing

            ArrStat = Nothing
            oGridProp = Nothing
            pDataset = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the in-process zonal statistics: failure yields Nothing with the exception message in
    ''' sMsg, and success clears sMsg. Its m_pRaster parameter shadows the field of the same name
    ''' and receives the value raster from Evaluate.
    ''' </summary>
    Private Function GetZonalTable(ByRef pZonalOp As IZonalOp, ByRef pZonalRaster As IRaster, _
                                   ByRef m_pRaster As IRaster, ByRef bIgnorNoData As Boolean, Optional ByRef sMsg As String = "") As ITable

        Try

            GetZonalTable = pZonalOp.ZonalStatisticsAsTable(pZonalRaster, m_pRaster, bIgnorNoData)
            sMsg = ""
        Catch ex As Exception
            'process should happen gracefully
            'otherwise the user will get lost and the results will be wrong.
            GetZonalTable = Nothing
            sMsg = ex.Message
        End Try
    End Function
End Class
