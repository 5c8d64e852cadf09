' Builds and reads a per-variable table of distinct time steps, and paints a feature layer for one
' chosen step. CreateTSTimeStepTBL indexes the time-series table and finds or creates the step
' table. It records the variable's value range in the TimeSeriesDisplay configuration and, if the
' step table has no rows for that variable, writes one row per distinct time. GetSortedTimeSteps
' builds "TS_STEP" on demand and returns the steps inside a date window. RenderTimeSeries copies
' each feature's value for one step into the display field, sets class breaks and refreshes the
' map.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Geoprocessor

Imports ESRI.PRIREFEN.ApFramework

Namespace ESRI.PRIREFEN.TimeSeriesMgr
''' <summary>
''' The main class for managing time-series data input, processing, and display
''' </summary>
''' <remarks></remarks>
Partial Public Class TSProcessor
    ''' <summary>
    ''' Values are fixed from 0 to 3, so stored or compared numbers keep their meaning if members
    ''' are reordered.
    ''' </summary>
    Public Enum OpType
        E_Overwrite = 0
        E_Append = 1
        E_Clear = 2
        E_Skip = 3
    End Enum
    ''' <summary>
    ''' Only the first member is set explicitly; each later one is one more than the previous, so
    ''' inserting a member shifts every value after it.
    ''' </summary>
    Public Enum ParameterConst
        E_TSPROCESSORNAME = 0
        E_TSVARIABLEDEFINITIONTABLE
        E_TSVARIDFIELD
        E_TSVARIDVARDEFFIELD
        E_TSVARNAMEFIELD
        E_TSVALUEFIELD
        E_TSTIMEFIELD
        E_LINKFIELDS
        E_LINKFIELD
        E_STRCON
        E_DISPFIELD
        E_FROMFIELD
        E_TOFIELD
        E_TIMESERIESTABLE
        E_XMARGIN
        E_YMARGIN
        E_NUMBERFORMAT
        E_FEATUREIDFIELD
        E_TSDISPLAY
        E_COLORRAMPALGORITHM
        E_LineSize
        E_PointSize
        E_ApProgMgr
        E_WorkspacePath
        E_Workspace
        E_TSFromFeatureClass
        E_TSToFeatureClass
        E_TSIntFeatureClass
        E_Debug
        E_TypeIDValue
        E_TSTableName
        E_TSTargetTableName
        E_IsIntensiveProperty
        E_TSFromField
        E_TSToField
        E_TSAppend
        E_TSINDEXHD
    End Enum
    Public Delegate Sub ShowMsgEventHandler(ByVal sMsg As String)


    REM Returns a time step out put table
    Public Function CreateTSTimeStepTBL(ByVal pWorkspace As IWorkspace, ByVal pTable As ITable, _
                                        ByVal pProgMgr As ApProgworkMgr, _
                                        ByVal TSTypeID As Integer, ByVal TSTBL As String, Optional ByVal bApplySorting As Boolean = False) As ITable
        Dim pTSSTEP As ApLayer
        Dim pField As ApField
        Dim iStatus As Integer
        Dim pTest As IDataset
        Dim bLayerExist As Boolean
        Dim pRCursor As ICursor = Nothing
        Dim dMaxTS As Double, dMinTS As Double

        ' Tick counts are passed to Write2Log as reference times for the timing entries; dsStart
        ' is reset once the value statistics are done.
        Dim dsStart As Double = Date.Now.Ticks
        Dim dsDebug As Double = dsStart

        Try

            pTest = pTable
            REM Adding indexes
            If Not pTest Is Nothing Then
                ' Indexes on the feature ID, time and variable ID fields of the source table; the
                ' status of each AddFieldIndex call is only logged and shown, never checked.
                pProgMgr.SetMsg("Adding indexes for " & pTest.Name & " table on " & FD_FEATUREID & " and " & FD_TSTIME & " fields...")
                System.Windows.Forms.Application.DoEvents()
                dsDebug = Date.Now.Ticks
                iStatus = pProgworkMgr.pUtils.AddFieldIndex(pTable, FD_FEATUREID)
                Write2Log("Index on " & FD_FEATUREID & " field added.." & iStatus, , dsDebug)
                pProgMgr.SetMsg("Index on " & FD_FEATUREID & " field added.." & iStatus)

                dsDebug = Date.Now.Ticks
                iStatus = pProgworkMgr.pUtils.AddFieldIndex(pTable, FD_TSTIME)
                Write2Log("Index on " & FD_TSVARID & " field added.." & iStatus, , dsDebug)
                pProgMgr.SetMsg("Index on " & FD_FEATUREID & " field added.." & iStatus)
                iStatus = pProgworkMgr.pUtils.AddFieldIndex(pTable, FD_TSVARID)
                Write2Log("Index on " & FD_TSVARID & " field added.." & iStatus, , dsDebug)
                pProgMgr.SetMsg("Index on " & FD_TSVARID & " field added.." & iStatus)
            Else
                pProgMgr.SetMsg("Preparing Time Series Display: " & pTest.Name)
            End If

            dsDebug = Date.Now.Ticks

            System.Windows.Forms.Application.DoEvents()
            pTSSTEP = New ApLayer
            pTSSTEP.Name = TSTBL
            pTSSTEP.LayerType = ApLayer.ApLayerType.TableLayer
            pTSSTEP.ForInput = False
            ' The step table has three fields: variable ID, a running TSINDEX and the time.
            With pTSSTEP.Fields
                pField = New ApField
                With pField
                    .Name = FD_TSVARID
                    .FieldType = esriFieldType.esriFieldTypeInteger
                    .MustExist = 3
                End With
                .Add(pField, pField.Name)

                pField = New ApField
                With pField
                    .Name = "TSINDEX"
                    .FieldType = esriFieldType.esriFieldTypeInteger
                    .MustExist = 3
                End With
                .Add(pField, pField.Name)

                pField = New ApField
                With pField
                    .Name = FD_TSTIME
                    .FieldType = esriFieldType.esriFieldTypeDate
                    .MustExist = 3
                End With
                .Add(pField, pField.Name)
            End With

            bLayerExist = False
            ' An existing table with this name is reused as is; the field list is used only when
            ' the table must be created.
            pTSSTEP.pTable = pProgMgr.pUtils.GetpTableInWorkspace(pWorkspace, pTSSTEP.Name)
            If pTSSTEP.pTable Is Nothing Then pTSSTEP.pTable = pProgMgr.pUtils.CreatepTableWithApFields(pWorkspace, pTSSTEP.Name, pTSSTEP.Fields)
            ' The result is the table behind pTSSTEP, whether it was just created or already existed.
            CreateTSTimeStepTBL = pTSSTEP.pTable

            Write2Log(pTSSTEP.Name & " is created.", , dsDebug)

            Dim cValuedelimiter As String

            ' Quotes the ID in the filter when the step table's variable field is text, e.g.
            ' TSTypeID 7 gives FD_TSVARID = '7' rather than = 7.
            If CreateTSTimeStepTBL.Fields.Field(CreateTSTimeStepTBL.Fields.FindField(FD_TSVARID)).Type = esriFieldType.esriFieldTypeString Then
                cValuedelimiter = "'"
            Else
                cValuedelimiter = ""
            End If

            Dim pRowBuffer As IRow
            pProgworkMgr.SetMsg("Getting Unique time steps to " & pTSSTEP.Name & ": LayerExist=" & bLayerExist & " ds=" & Date.Now.Ticks - dsStart)

            dsDebug = Date.Now.Ticks
            Dim pQDef As IQueryFilter = New QueryFilterClass
            pQDef.WhereClause = FD_TSVARID & "=" & cValuedelimiter & TSTypeID & cValuedelimiter
            pTest = CreateTSTimeStepTBL
            iStatus = CreateTSTimeStepTBL.RowCount(pQDef)
            Write2Log(pTest.Name & ", " & iStatus & ", " & pQDef.WhereClause & ", ", , dsDebug)

            ' Existing rows for this variable are left untouched; steps are only generated when
            ' none exist yet.
            If iStatus = 0 Then
                ' The source table filter never quotes the ID, whatever the step table's field
                ' type.
                pQDef.WhereClause = FD_TSVARID & "=" & TSTypeID
                pTest = pTable
                iStatus = pTable.RowCount(pQDef)
                Write2Log(pTest.Name & ", " & iStatus & ", " & pQDef.WhereClause & ", ", , dsDebug)

                pProgworkMgr.SetMsg(pTest.Name & ", " & iStatus & ", " & pQDef.WhereClause & ", " & Date.Now.Ticks - dsDebug)

                If iStatus > 0 Then
                    ShowMsg_Renamed("Getting Unique Max/Min TSValue, TSTYPEID=" & TSTypeID & " nRecs=" & iStatus & " ds=" & Date.Now.Ticks - dsStart)
                    System.Windows.Forms.Application.DoEvents()
                    pRCursor = pTable.Search(pQDef, False)
                    Dim pDStat As IDataStatistics = New DataStatisticsClass
                    pDStat.Field = FD_TSValue
                    pDStat.Cursor = pRCursor
                    Dim iTSValue As Short = CreateTSTimeStepTBL.Fields.FindField(FD_TSValue)
                    Dim iTSTypeIDFld As Short = CreateTSTimeStepTBL.Fields.FindField(FD_TSVARID)
                    Dim iTSIndexFld As Short = CreateTSTimeStepTBL.Fields.FindField("TSINDEX")
                    Dim iTSTimeFld As Short = CreateTSTimeStepTBL.Fields.FindField(FD_TSTIME)
                    Dim iTSIndex As Integer
                    dMaxTS = pDStat.Statistics.Maximum
                    dMinTS = pDStat.Statistics.Minimum

                    REM Add Max/MinValues to the configuration
                    If dMaxTS > -3.40282346638529E+30 Then
                        ' When SetFunctionParam reports failure, a new element such as "MaxValue7"
                        ' for TSTypeID 7 is appended under the TimeSeriesDisplay node; if that
                        ' node is missing, nothing is stored.
                        If Not pProgMgr.SetFunctionParam(ApConfig.ConfigNodeName(), "TimeSeriesDisplay", "MaxValue" & TSTypeID, dMaxTS) Then
                            Dim ConfigNode As Xml.XmlNode
                            ConfigNode = pProgMgr.GetFunctionNode(ApConfig.ConfigNodeName(), "TimeSeriesDisplay")
                            If Not ConfigNode Is Nothing Then
                                Dim newEle As Xml.XmlElement
                                newEle = pProgMgr.XMLMgr.XMLDoc.CreateElement("MaxValue" & TSTypeID)
                                If Not newEle Is Nothing Then
                                    Dim sNode1 As Xml.XmlNode = newEle
                                    sNode1.InnerText = dMaxTS
                                    ConfigNode.AppendChild(sNode1)
                                End If
                            End If
                        End If
                    End If
                    If dMinTS < 3.40282346638529E+30 Then
                        If Not pProgMgr.SetFunctionParam(ApConfig.ConfigNodeName(), "TimeSeriesDisplay", "MinValue" & TSTypeID, dMinTS) Then
                            Dim ConfigNode As Xml.XmlNode
                            ConfigNode = pProgMgr.GetFunctionNode(ApConfig.ConfigNodeName(), "TimeSeriesDisplay")
                            If Not ConfigNode Is Nothing Then
                                Dim newEle As Xml.XmlElement
                                newEle = pProgMgr.XMLMgr.XMLDoc.CreateElement("MinValue" & TSTypeID)
                                If Not newEle Is Nothing Then
                                    Dim sNode1 As Xml.XmlNode = newEle
                                    sNode1.InnerText = dMinTS
                                    ConfigNode.AppendChild(sNode1)
                                End If
                            End If
                        End If
                    End If

                    Write2Log("Getting Unique Time Steps... TS MaxValue=" & dMaxTS & ", MinValue=" & dMinTS, , dsDebug)
                    ShowMsg_Renamed("Getting Unique Time Steps... TS MaxValue=" & dMaxTS & ", MinValue=" & dMinTS & " ds=" & Date.Now.Ticks - dsStart)
                    dsStart = Date.Now.Ticks

                    System.Windows.Forms.Application.DoEvents()
                    Dim pDStat4Time As IDataStatistics = New DataStatisticsClass
                    pDStat4Time.Field = FD_TSTIME
                    ' The value statistics pass read through the first cursor, so a new search
                    ' with the same filter feeds the unique time values.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pRCursor)
                    pRCursor = pTable.Search(pQDef, False) ' refresh the cursor 
                    pDStat4Time.Cursor = pRCursor
                    Dim varCV As IEnumerator = pDStat4Time.UniqueValues
                    Dim TSDisplayArr() As String
                    varCV.Reset()
                    Dim sTimeSteps As String
                    iTSIndex = 0
                    Dim nRecs As Integer = 0
                    dsDebug = Date.Now.Ticks
                    Write2Log("bApplySorting = " & bApplySorting)
                    ' Both branches write rows numbered from 0 and skip empty times without using
                    ' up an index; only the sorted branch reorders them.
                    If bApplySorting Then GoTo 20
                    Do While varCV.MoveNext
                        sTimeSteps = varCV.Current
                        nRecs = nRecs + 1
                        If Not sTimeSteps = "" Then
                            pRowBuffer = CreateTSTimeStepTBL.CreateRow
                            pRowBuffer.Value(iTSTypeIDFld) = TSTypeID
                            pRowBuffer.Value(iTSIndexFld) = iTSIndex
                            pRowBuffer.Value(iTSTimeFld) = sTimeSteps
                            pRowBuffer.Store()
                            iTSIndex = iTSIndex + 1
                        End If
                    Loop
                    GoTo 25
20:
                    Do While varCV.MoveNext
                        sTimeSteps = varCV.Current
                        nRecs = nRecs + 1
                        If Not sTimeSteps = "" Then
                            ' Times are collected first because the sort needs the whole set
                            ' before any row is written.
                            ReDim Preserve TSDisplayArr(iTSIndex)
                            TSDisplayArr(iTSIndex) = sTimeSteps
                            iTSIndex = iTSIndex + 1
                        End If
                    Loop

                    REM Sorting by date
                    If iTSIndex > 0 Then
                        ' iIndex has one slot per collected time; row k takes
                        ' TSDisplayArr(iIndex(k)), so if iIndex is {1,0}, TSINDEX 0 gets the
                        ' second collected time.
                        Dim iIndex(UBound(TSDisplayArr)) As Integer
                        ApConfigBasic.SortByValueDate(TSDisplayArr, iIndex, 1)
                        For iTSIndex = 0 To UBound(iIndex)
                            pRowBuffer = CreateTSTimeStepTBL.CreateRow
                            pRowBuffer.Value(iTSTypeIDFld) = TSTypeID
                            pRowBuffer.Value(iTSIndexFld) = iTSIndex
                            pRowBuffer.Value(iTSTimeFld) = TSDisplayArr(iIndex(iTSIndex))
                            pRowBuffer.Store()
                        Next iTSIndex
                    End If
25:
                    Write2Log("After sorting.", , dsDebug)

                End If
            End If

            Write2Log("Getting Unique Time Steps... TS MaxValue=" & dMaxTS & ", MinValue=" & dMinTS, , dsStart)
            System.Windows.Forms.Application.DoEvents()

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, "Display Time Series")
            CreateTSTimeStepTBL = Nothing
        Finally
            If Not pRCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRCursor)
                pRCursor = Nothing
            End If
        End Try

    End Function 'CreateTSTimeStepTBL
    ''' <summary>
    ''' Returns True unless an exception occurs, in which case it returns False. TimeSteps, TSDF and
    ''' TSIndex are resized only when matching rows exist.
    ''' </summary>
    Public Function GetSortedTimeSteps(ByVal pProgMgr As ApProgworkMgr, ByVal pTable As ITable,
                                ByVal TSTypeID As Integer,
                                ByVal StartDate As Date, ByVal EndDate As Date,
                                ByRef TimeSteps() As String, ByRef TSDF() As Double, ByRef TSIndex() As Integer) As Short
        Dim pQDef As IQueryFilter = New QueryFilterClass
        pQDef.WhereClause = FD_TSVARID & "=" & TSTypeID
        Dim nSteps As Integer
        Dim nRecs As Integer
        Dim pRow As IRow
        Dim iTimeValueFld As Short
        Dim pRCursor As ICursor = Nothing
        Dim sTime As String
        Dim dtTime As Date
        Dim bError As Boolean = True
        Dim pTest As ITable

        Try
            Dim pDataset As IDataset = pTable
            If Not pDataset Is Nothing Then
                ' Assigns the class-level pWorkspace, which RenderTimeSeries also sets and uses.
                pWorkspace = pDataset.Workspace

                pTest = pProgworkMgr.pUtils.OpenTable(pWorkspace, "TS_STEP")
                If pTest Is Nothing Then
                    ' Creates or refills TS_STEP in sorted order when the table is missing or has
                    ' no rows for this variable.
                    pTest = CreateTSTimeStepTBL(pWorkspace, pTable, pProgMgr, TSTypeID, "TS_STEP", True)
                Else
                    If pTest.RowCount(pQDef) = 0 Then
                        pTest = CreateTSTimeStepTBL(pWorkspace, pTable, pProgMgr, TSTypeID, "TS_STEP", True)
                    End If
                End If
            End If

            If Not pTest Is Nothing Then
                If pTest.RowCount(pQDef) > 0 Then
                    pRCursor = pTest.Search(pQDef, False)
                    iTimeValueFld = pRCursor.Fields.FindField(FD_TSTIME)
                    pRow = pRCursor.NextRow
                    Do While Not (pRow Is Nothing)
                        ' Prefixing "" turns a null field into an empty string, so null times are
                        ' skipped.
                        sTime = "" & pRow.Value(iTimeValueFld)
                        If sTime <> "" Then
                            If Date.TryParse(sTime, dtTime) Then
                                ' Keeps a step when DateCompare gives a value of at least 0
                                ' against StartDate and at most 0 against EndDate; unparseable
                                ' times are dropped.
                                If ApConfigBasic.DateCompare(dtTime, StartDate) >= 0 And ApConfigBasic.DateCompare(dtTime, EndDate) <= 0 Then
                                    ReDim Preserve TimeSteps(nSteps)
                                    ' TSIndex grows in step with TimeSteps, but its entries are
                                    ' not assigned here.
                                    ReDim Preserve TSIndex(nSteps)
                                    TimeSteps(nSteps) = sTime
                                    nSteps = nSteps + 1
                                End If
                            End If
                        End If
                        pRow = pRCursor.NextRow
                    Loop
                    nRecs = nSteps

                    ' If rows exist but none fall in the window, TSIndex was never allocated,
                    ' UBound raises, and the method returns False.
                    ReDim TSDF(UBound(TSIndex))
                    For nSteps = 0 To nRecs - 1
                        ' Under Option Strict Off the stored text converts implicitly back to a
                        ' Date.
                        dtTime = TimeSteps(nSteps)
                        ' Each step gets its DateCompare value against StartDate, and TSDF,
                        ' TSIndex and the count go to ApConfigBasic.SortByValue together.
                        TSDF(nSteps) = ApConfigBasic.DateCompare(dtTime, StartDate)
                    Next
                    ApConfigBasic.SortByValue(TSDF, TSIndex, nRecs, 1)
                End If
            End If

        Catch ex As Exception
            bError = False
            GoTo errHandle
        Finally
            If Not pRCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRCursor)
                pRCursor = Nothing
            End If
        End Try

errHandle:
        Return bError
    End Function


    ''' <summary>
    ''' Writes to DispFieldName of each feature the value pList gives for its link field value: the
    ''' feature's value at sTimeStep in the time series table, from GetTSValues4TypeTime. It then
    ''' applies class breaks to the layer on that field and redraws the map.
    ''' </summary>
    Public Function RenderTimeSeries(ByVal sDataType As String, ByVal sTimeStep As String, _
                                     ByVal nBreaksCount As Integer, Optional ByVal sTimeStepPrefix As String = "#", _
                                     Optional ByVal sTimeStepSuffix As String = "#", _
                                     Optional ByVal bUseFullRange As Boolean = False, _
                                     Optional ByVal bAutoUpdate As Boolean = False) As Boolean
        System.Windows.Forms.Application.DoEvents()

        ' Returns False, the function default, when there is no feature layer or feature class, or
        ' when the class has no features.
        If pFeatureLayer Is Nothing Then Exit Function

        Dim pStatusBar As IStatusBar = pProgworkMgr.pApp.StatusBar

        Dim dMaxValue As Double = 99999999999.0
        Dim dMinValue As Double = -9999999999.0
        Dim dMissingValue As Double

        Dim pStepProg As esriSystem.IStepProgressor = pStatusBar.ProgressBar
        pStepProg.Show()

        Dim pFeatCls As IFeatureClass = pFeatureLayer.FeatureClass
        If pFeatCls Is Nothing Then
            pStepProg.Hide()
            Exit Function
        End If
        ' Writes the shared pWorkspace from the layer's feature class.
        pWorkspace = CType(pFeatCls, IDataset).Workspace
        Dim pWSEdit As IWorkspaceEdit
        Dim bEditSessionStarted As Boolean

        pWSEdit = CType(pWorkspace, IWorkspaceEdit)

        bEditSessionStarted = pApUtils.GetWorkspaceEditStatus(pWorkspace)

        Dim pRCursor As ICursor
        Dim iTSFromTimeField As Long
        Dim iTSJoinTimeField As Long
        Dim pRow As IRow
        Dim sTime As String
        Dim sConvert As String
        Dim lTotal As Long

        lTotal = pFeatCls.FeatureCount(Nothing)

        If lTotal > 0 Then
            pRCursor = pFeatCls.Search(Nothing, False)
            ' The bar moves once per 20 updated rows, so e.g. 1000 features give a range of 50
            ' steps.
            pStepProg.MaxRange = lTotal / 20
            pStepProg.MinRange = 0
            pStepProg.Message = "Copy features."
            pStepProg.StepValue = 1
            pStepProg.Position = 0

            iTSFromTimeField = pRCursor.Fields.FindField(DispFieldName)
            iTSJoinTimeField = pRCursor.Fields.FindField(m_pLinkField.FromField)
            m_pLinkField.lFromField = iTSJoinTimeField
            ' Both the display field and the link field must sit at a position greater than zero;
            ' otherwise no values are copied but the renderer and refresh still run.
            If iTSFromTimeField > 0 And iTSJoinTimeField > 0 Then
                ' From here on, any runtime error in this method moves to the next statement
                ' instead of raising.
                On Error Resume Next

                If Not bUseFullRange Then
                    dMaxValue = 99999999999.0
                    dMinValue = -9999999999.0
                End If

                ' The min, max and missing values prepared here are used both to build the lookup
                ' and to set the class breaks.
                GetMaxMinMissingValues(sDataType, dMinValue, dMaxValue, dMissingValue, 1.0F)

                ' pList is keyed by the link field value and gives the text to write for each
                ' feature at sTimeStep.
                Dim pList As dCollection = GetTSValues4TypeTime(sDataType, sTimeStep, sTimeStepPrefix, sTimeStepSuffix, dMinValue, dMaxValue, dMissingValue, pProgworkMgr.pUtils.OpenTable(pWorkspace, TimeSeriesTableName, ""))

                pRow = pRCursor.NextRow
                Dim nRowProcessed As Long = 1

                Do While Not pRow Is Nothing
                    sTime = "" & pRow.Value(iTSJoinTimeField)
                    If sTime <> "" Then
                        sConvert = pList.GetValueString(sTime)
                        ' An empty result leaves the feature's existing display value unchanged.
                        If sConvert <> "" Then
                            ' The counter starts at 1, so the first progress step comes after 19
                            ' updates and then every 20.
                            nRowProcessed = nRowProcessed + 1
                            pRow.Value(iTSFromTimeField) = sConvert
                            pRow.Store()
                            If nRowProcessed Mod 20 = 0 Then
                                pStepProg.Step()
                                pStepProg.Message = "Updating " & nRowProcessed & " values " & Format(sConvert, NumberFormat)
                            End If
                        End If
                    End If
                    pRow = pRCursor.NextRow
                Loop

            End If

            System.Runtime.InteropServices.Marshal.ReleaseComObject(pRCursor)
            'Stops the edit session
            If bEditSessionStarted = False Then pWSEdit.StopEditing(True)

            'Calculate symbolization using the ClassBreaksRenderer object
            strMsg = "Data: " & sDataType & ", TimeStep: " & sTimeStep
            ' Class breaks are built on the display field with polygon shape type, using the min
            ' and max passed to GetMaxMinMissingValues.
            SetLayerClassBreaksRenderer(DispFieldName, strMsg, dMinValue, dMaxValue, nBreaksCount, pFeatureLayer, bAutoUpdate, Nothing, Nothing, esriShapeType.esriShapePolygon, 0.1)


            '' Repaint Map
            If strMsg <> "" Then
                ' The previous label text is erased before strMsg is replaced by the new step.
                EraseText(strMsg)
            End If
            sCurrentTimeStep = sTimeStep
            strMsg = sTimeStep

            Dim pDoc As IMxDocument
            pDoc = pProgworkMgr.pApp.Document
            pDoc.UpdateContents()

            Dim pAC As IActiveView
            pAC = pProgworkMgr.pMap
            pAC.Refresh()
            RenderTimeSeries = True
        Else
            ' With no features, a session is stopped without saving under the same status check.
            If bEditSessionStarted = False Then pWSEdit.StopEditing(False)
        End If
        pStepProg.Hide()

    End Function
    ''' <summary>
    ''' Does nothing unless iDebug is above zero; otherwise it forwards the message to the program
    ''' manager's log.
    ''' </summary>
    Public Sub Write2Log(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal ds As Double = -1)
        If iDebug > 0 Then
            pProgworkMgr.Write2Log(sMsg, bAddTime, ds, True)
        End If
    End Sub

End Class

End Namespace
