' Runs an ArcGIS geoprocessing tool that turns a list of data items into a request XML and uses it
' to get time series data into an output geodatabase. Execute reads settings from the program
' manager, checks the parameters, and builds the XML in one of two ways: from the selected rows of
' a layer or table (or all rows if none are selected), or from an XML file. It then either runs a
' local operation against a schema database, or calls a web service that returns a URL and
' downloads that file. ParameterInfo defines four parameters, and Execute reads them by the same
' indices (1, 2 and 3). The m_parameters and gpUtilities fields are filled on first use and shared
' between ParameterInfo, Validate and Execute. The members with a "1" suffix implement
' IGPFunction2 by forwarding to the public members of the same base name.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApUtilsTools.ApHydroWS

<ComClass("f423169f-5e3a-4256-a657-88c14eb01a14", "e8714423-849a-4dcf-acf0-cc78bf679c14", "d9c6297c-f0af-4b2f-9229-ef6d948ffed6")> _
Partial Public Class ApGetTSData
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    '*****************************************************
    'DialogCLSID
    '*****************************************************
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
            ' No custom dialog class is supplied, and DialogCLSID1 passes this Nothing on to the
            ' interface.
            DialogCLSID = Nothing

        End Get
    End Property

    '*****************************************************
    'DisplayName
    '*****************************************************
    Public ReadOnly Property DisplayName() As String
        Get
            ' This is the label users see; the tool name at Name is the one FullName looks up in
            ' the function factory.
            DisplayName = "Download Time Series Data"
        End Get
    End Property

    '*****************************************************
    'Execute
    '*****************************************************
    Public Sub Execute(ByVal paramvalues As esriSystem.IArray, ByVal trackcancel As esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

        ' The tool takes this object from the program manager when running in ArcMap and creates a
        ' new one further down otherwise.
        Dim pUtils As ApFramework9.ApUtilsGen = Nothing
        ' The tick count at start is passed with the final log entry in Finally.
        Dim lHandle As Long = DateTime.Now.Ticks
        Dim strCurLayerName As String = ""

        Dim pFGWS As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Dim pWS As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Dim bbGDB As Boolean
        Dim sTableFieldMapFile As String
        ' The cursor, layer, selection, table and filter references are declared before the Try so
        ' the Finally block can release whichever of them were actually created.
        Dim pCursor As ICursor = Nothing
        Dim pFC As IFeatureClass = Nothing
        Dim pFL As IFeatureLayer = Nothing
        Dim pFSL As IFeatureSelection = Nothing
        Dim pQF As IQueryFilter = Nothing
        Dim pSel As ESRI.ArcGIS.Carto.ISelection = Nothing
        Dim pSS As ISelectionSet = Nothing
        Dim pTable As ITable = Nothing
        Dim pTV As ESRI.ArcGIS.GeoDatabaseUI.ITableView = Nothing

        Try
            ' The debug level is a bit mask: bit 2 logs the start here, and bit 1 logs the final
            ' entry in Finally, so a level of 3 gives both.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfigBasic.write2Log("Start Executing", True)
            End If
            Dim theFile As System.IO.FileInfo
            Dim theFolder As System.IO.DirectoryInfo
            Dim strSchemaDir As String
            Dim strTimeSeriesDirectory As String
            ' The default service address is used only when local operation is turned off and no
            ' valid WSURL setting is found.
            Dim strWSURL As String = "http://hydrows.example/ApHydroWS/HydroOp.asmx"
            Dim strInnerXML As String = ""
            Dim iMode As Integer
            ' Local operation is the default unless the UseLocalOp setting turns it off.
            Dim bUseLocalOp As Boolean = True

            Dim strSchemaDB As String = "DownloadSchema.mdb"
            Dim iSaveXML As Integer = 0
            strSchemaDir = ""

            Dim bEncrypt As Boolean = False
            Dim iNumDL As Integer = 0
            ' The seed is passed to the local DownloadData call; the web service path does not use
            ' it.
            Dim iSeedForRecID As Integer = 0

            'Read the tool settings.
            If ApConfigGPT.IsArcMap Then
                pUtils = ApConfig.apProgMgr.pUtils
                Dim sVal As String = ""
                ' An empty UseLocalOp keeps local mode. Text that is not an integer, such as
                ' "yes", turns it off. An integer 0 turns it off and any other integer, such as 1
                ' or -1, turns it on.
                sVal = ApConfig.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "UseLocalOp", "")
                If sVal <> "" Then
                    If Not Integer.TryParse(sVal, iMode) Then
                        bUseLocalOp = False
                    Else
                        bUseLocalOp = (iMode <> 0)
                    End If
                End If
                If Not bUseLocalOp Then
                    sVal = ApConfig.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "WSURL", "")
                    If sVal <> "" AndAlso (sVal.ToLower.StartsWith("http://") OrElse sVal.ToLower.StartsWith("https://")) Then
                        strWSURL = sVal
                    End If
                End If
                sVal = ApConfig.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "SaveXML", "")
                ' SaveXML text that is not an integer leaves the value at 0, which means the
                ' request XML is not saved.
                If sVal <> "" AndAlso Not Integer.TryParse(sVal, iSaveXML) Then

                    iSaveXML = 0
                End If
                sVal = ApConfig.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "SchemaDir", "")
                If sVal <> "" Then
                    strSchemaDir = sVal
                End If
                sVal = ApConfig.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "SchemaDB", "")
                If sVal <> "" Then
                    strSchemaDB = sVal
                End If
                ' IDSeed text that is not an integer leaves the seed at 0.
                sVal = ApConfig.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "IDSeed", "")
                If sVal <> "" AndAlso Not (Integer.TryParse(sVal, iSeedForRecID)) Then
                    iSeedForRecID = 0
                End If

            End If

            ' Outside ArcMap, or if the program manager gave nothing, a new utility object is
            ' created.
            If pUtils Is Nothing Then pUtils = New ApFramework9.ApUtilsGenClass

            ' gpUtilities is a class field that ParameterInfo may already have created; it is
            ' reused here.
            If gpUtilities Is Nothing Then gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            ' The cached parameter definitions are checked against the supplied values without
            ' updating them. Any error is added to the messages and the tool returns before doing
            ' any work.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo()
            Dim pIPOutput As IGPMessage = gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            If pIPOutput.IsError Then
                message.Add(pIPOutput)
                Exit Sub
            End If

            ' Index 3 is the output geodatabase, the fourth parameter defined in ParameterInfo.
            Dim igpParamOut As IGPParameter = paramvalues.Element(3)
            Dim paramvalueOut As IGPValue = gpUtilities.UnpackGPValue(igpParamOut)

            ' The schema directory defaults to the executable path and always gets a trailing
            ' backslash for later concatenation, so "C:\Schema" becomes "C:\Schema\".
            If strSchemaDir = "" Then strSchemaDir = ApConfigGPT.getExePath
            strSchemaDir = IIf(strSchemaDir.EndsWith("\"), strSchemaDir, strSchemaDir & "\")
            strTimeSeriesDirectory = paramvalueOut.GetAsText
            ' The check is case-sensitive. An output path ending in ".gdb" passes True to
            ' DownloadData, while ".mdb", or ".GDB" in capitals, passes False.
            If strTimeSeriesDirectory.EndsWith(".gdb") Then
                bbGDB = True
            Else
                bbGDB = False
            End If
            message.AddMessage("Reading Input Parameters...")
            ' The class field bIsLayer picks the source: the layer/table parameter at index 1 or
            ' the XML file parameter at index 2.
            If bIsLayer Then
                'just open the layer to get the ids
                Dim igpParam As IGPParameter = paramvalues.Element(1)
                Dim paramvalue As IGPValue = gpUtilities.UnpackGPValue(igpParam)
                strCurLayerName = paramvalue.GetAsText
                message.AddMessage("Opening " & strCurLayerName & " ...")
                ' For feature data a selection wins. With 5 features selected the cursor reads
                ' those 5; with none selected it reads every feature in the class.
                If TypeOf paramvalue Is IGPFeatureLayer OrElse TypeOf paramvalue Is IDEFeatureClass OrElse TypeOf paramvalue Is IDELayer Then
                    Try
                        pFL = gpUtilities.DecodeLayer(paramvalue)
                        pFC = pFL.FeatureClass
                        pFSL = pFL
                        pSS = pFSL.SelectionSet
                        iNumDL = pSS.Count
                        If iNumDL > 0 Then
                            message.AddMessage("Processing " & iNumDL & " feature(s) selected from " & pFL.Name & " ...")
                            pSS.Search(Nothing, False, pCursor)
                        Else
                            message.AddMessage("No features selected from " & pFL.Name & " ...")
                            iNumDL = pFC.FeatureCount(Nothing)
                            message.AddMessage("Processing " & iNumDL & " feature(s) from " & pFL.Name & " ...")
                            pCursor = pFC.Search(Nothing, False)
                        End If
                    Catch ex As Exception
                        message.AddError("-128", ex.Message)
                    End Try

                ElseIf TypeOf paramvalue Is IGPTableView OrElse TypeOf paramvalue Is IDEGdbTable Then
                    'is a table view
                    pQF = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    ' DecodeTableView fills pTable and pQF from the parameter. Wrapping them in a
                    ' TableView gives access to the view's selection set.
                    gpUtilities.DecodeTableView(paramvalue, pTable, pQF)
                    strCurLayerName = paramvalue.GetAsText()
                    pTV = New ESRI.ArcGIS.GeoDatabaseUI.TableView
                    pTV.QueryFilter = pQF
                    pTV.Table = pTable
                    pSS = pTV.SelectionSet
                    ' Without a selection set every row passing the query filter is requested, the
                    ' same as an empty selection.
                    If Not pSS Is Nothing Then
                        iNumDL = pSS.Count
                        If iNumDL > 0 Then
                            message.AddMessage("Processing " & iNumDL & " record(s) selected from " & strCurLayerName & " ...")
                            pSS.Search(Nothing, False, pCursor)
                        Else
                            message.AddMessage("No records selected from " & strCurLayerName & " ...:")
                            iNumDL = pTable.RowCount(pQF)
                            message.AddMessage("Processing " & iNumDL & " record(s) from " & strCurLayerName & " ...")
                            pCursor = pTable.Search(pQF, False)
                        End If
                    Else
                        message.AddMessage("No records selected from " & strCurLayerName & " ...>")
                        iNumDL = pTable.RowCount(pQF)
                        message.AddMessage("Processing " & iNumDL & " record(s) from " & strCurLayerName & " ...")
                        pCursor = pTable.Search(pQF, False)
                    End If
                End If
                ' When the parameter is of neither recognised kind, no cursor exists and the
                ' request stays empty. DataCartCursor2XML turns the cursor's rows into the request
                ' text, and the SaveXML setting controls its second argument.
                If Not pCursor Is Nothing Then
                    'OK we have an active cursor
                    message.AddMessage("Constructing request XML ...")
                    strInnerXML = ApConfigGPT.DataCartCursor2XML(pCursor, iSaveXML <> 0, sTableFieldMapFile & "XML")
                End If
                ' This message is written even when no cursor was opened.
                message.AddMessage("XML Construction completed...")

            Else
                'xml input
                Dim igpParam As IGPParameter = paramvalues.Element(2)
                Dim paramvalue As IGPValue = gpUtilities.UnpackGPValue(igpParam)
                strCurLayerName = paramvalue.GetAsText()
                Dim pFInfo As System.IO.FileInfo
                pFInfo = New System.IO.FileInfo(strCurLayerName)
                If pFInfo.Exists Then
                    'read the xml
                    Dim pXMLDoc As New Xml.XmlDocument
                    ' With no resolver, loading does not fetch external entities or DTDs
                    ' referenced by the file.
                    pXMLDoc.XmlResolver = Nothing
                    Try
                        pXMLDoc.Load(strCurLayerName)
                        ' OuterXml serialises the whole parsed document, root element included, so
                        ' the request is the full file content.
                        strInnerXML = pXMLDoc.OuterXml
                    Catch ex As Exception
                        strInnerXML = ""
                        message.AddError("-128", "Unable to read XML file " & strCurLayerName & ": " & ex.Message)
                    End Try
                End If
            End If

            ' An empty request ends the tool; only an unreadable XML file has added an error.
            If strInnerXML.Length = 0 Then
                Exit Sub
            End If
            ' Local mode runs the download operation in-process against a schema database;
            ' otherwise the web service produces a file that is fetched by URL.
            If bUseLocalOp Then
                Dim pHydroOp As New DalroNo.ApHydroOp
                ' If the setting left the schema database name empty, the default file name is
                ' used.
                If strSchemaDB = "" Then strSchemaDB = "DownloadSchema.mdb"

                theFolder = New System.IO.DirectoryInfo(strSchemaDir)
                Dim strExePath As String = ApConfigGPT.getExePath
                ' A configured schema directory that does not exist is replaced by the executable
                ' path, and a message records the switch.
                If Not theFolder.Exists Then
                    message.AddMessage("SchemaDir: " & strSchemaDir & " does not exist. Use ExePath " & strExePath & " as SchemaDir.")
                    strSchemaDir = strExePath
                End If
                ' The path is normalised again because the executable-path fallback did not go
                ' through the earlier trailing-backslash step.
                strSchemaDir = ApConfig.GetPathNameWithBackSlash(strSchemaDir)
                theFile = New System.IO.FileInfo(strSchemaDir & strSchemaDB)
                ' A missing schema database falls back to DownloadSchema.mdb in the same
                ' directory. If that file is also missing, the tool exits with only an
                ' informational message and no error.
                If Not theFile.Exists Then
                    message.AddMessage("SchemaDB: " & strSchemaDir & strSchemaDB & " does not exist.")
                    theFile = New System.IO.FileInfo(strSchemaDir & "DownloadSchema.mdb")
                    If theFile.Exists Then
                        strSchemaDB = "DownloadSchema.mdb"
                        message.AddMessage("Use " & theFile.FullName & " as SchemaDB.")
                    Else
                        Exit Sub
                    End If
                End If
                ' InitOP sets up the operation with the schema location and must run before
                ' DownloadData.
                pHydroOp.InitOP(strSchemaDir, strSchemaDB, sTableFieldMapFile)

                Dim strTSDB As String = strTimeSeriesDirectory
                ' DownloadData receives the request XML, the output geodatabase path, the source
                ' name, the record ID seed and the .gdb flag, plus the cancel tracker and message
                ' list so it can report progress.
                pHydroOp.DownloadData(strInnerXML, strTSDB, strCurLayerName, sTableFieldMapFile, False, iSeedForRecID, bbGDB, trackcancel, message)
                message.AddMessage("Resulting database: " & strTSDB)
            Else
                Dim sinfo As String
                ' The service proxy's Url is set to the configured or default address before the
                ' call.
                Dim hydroWSService As New ApHydroWS.HydroOp
                hydroWSService.Url = strWSURL
                message.AddMessage("Request sent to " & strWSURL)
                message.AddMessage("Start downloading TS for " & iNumDL & " data item(s)...")

                ' sinfo receives the service's reply, which the code after this treats as the URL
                ' of the result file.
                hydroWSService.DownloadData("SOAPAPI", "SOAPAPI", "downloader@example.com", strInnerXML, sinfo, strCurLayerName)

                Dim iIndex As Integer

                message.AddMessage("sinfo " & sinfo)
                ' VB compares a Nothing string as equal to "", so both a missing and an empty
                ' reply take this branch, and the tool stops with an error before the download.
                If sinfo = Nothing Then
                    message.AddError("-128", "Unable to download data.")
                    Exit Sub
                End If


                ' The part after the last slash is taken as a file name, so a reply ending in
                ' "/out/ts.mdb" gives "ts.mdb". A reply with no slash gives -1 here, and the whole
                ' string is taken.
                iIndex = sinfo.LastIndexOf("/")
                Dim strTSDB As String
                strTSDB = sinfo.Substring(iIndex + 1, sinfo.Length - (iIndex + 1))


                Dim strURL As String = sinfo
                ' Using disposes the WebClient after the download. Download failures reach the
                ' outer Catch, which adds an error message.
                Using dwnLoaderDB As New System.Net.WebClient

                    message.AddMessage("Downloading file from " & strURL & " to " & strTimeSeriesDirectory)
                    dwnLoaderDB.DownloadFile(strURL, strTimeSeriesDirectory)
                End Using

            End If
        Catch ex As Exception
            ' The exception text replaces the layer name so the Finally block logs it when bit 1
            ' is set. The error is also added to the tool messages.
            strCurLayerName = ex.ToString
            message.AddError("-128", ex.Message)
        Finally
            ' Bit 1 logs either the source name or, after a failure, the exception text, together
            ' with the start handle.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfigBasic.write2Log(strCurLayerName, False, lHandle)
            End If

            ' Each COM reference taken above is released here whether the run succeeded, failed or
            ' returned early, so it does not wait for garbage collection.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If Not pSel Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSel)
                pSel = Nothing
            End If


            If Not pFSL Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFSL)
                pFSL = Nothing
            End If
            If Not pSS Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSS)
                pSS = Nothing
            End If
            If Not pFL Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFL)
                pFL = Nothing
            End If
            If Not pFC Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFC)
                pFC = Nothing
            End If
            If Not pTV Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTV)
                pTV = Nothing
            End If
            If Not pTable Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If
            If Not pQF Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pQF)
                pQF = Nothing
            End If
        End Try
    End Sub



    '*****************************************************
    'FullName
    '*****************************************************
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            ' The factory is asked for the function name "DownloadTimeSeriesData", which must
            ' match Name, and the result is returned as IName.
            Dim pfacFunc As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
            ' Instantiate an IGPFunctionFactory.
            pfacFunc = New ApGPFunctionFactory
            Dim retName As ESRI.ArcGIS.esriSystem.IName = Nothing
            Try
                'Use the function factory's GetFunctionName method to return an IGPFunctionName
                Dim funcname As ESRI.ArcGIS.Geoprocessing.IGPFunctionName
                funcname = pfacFunc.GetFunctionName("DownloadTimeSeriesData")
                'QI for IName
                retName = funcname
            Catch ex As Exception
                retName = Nothing
                ' On failure a message box shows the exception and Nothing is returned.
                MsgBox("DownloadTimeSeriesData FullName: " & ex.ToString)
            End Try
            FullName = retName
        End Get

    End Property


    '*****************************************************
    'GetRenderer
    '*****************************************************
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        ' No custom renderer is provided for any parameter.
        GetRenderer = Nothing
    End Function

    '*****************************************************
    'HelpContext
    '*****************************************************
    Public ReadOnly Property HelpContext() As Integer
        Get
            ' The help context and metadata file come from class fields set outside these members.
            HelpContext = m_helpContextID
        End Get
    End Property

    '*****************************************************
    'HelpFile
    '*****************************************************
    Public ReadOnly Property HelpFile() As String
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    '*****************************************************
    'IsLicensed
    '*****************************************************
    Public Function IsLicensed() As Boolean
        ' The tool reports itself as licensed without any check.
        IsLicensed = True
    End Function

    '*****************************************************
    'MetadataFile
    '*****************************************************
    Public ReadOnly Property MetadataFile() As String
        Get
            MetadataFile = m_metaDataFile

        End Get
    End Property

    '*****************************************************
    'Name
    '*****************************************************
    Public ReadOnly Property Name() As String
        Get
            Name = "DownloadTimeSeriesData"
        End Get
    End Property

    '*****************************************************
    'ParameterInfo
    '*****************************************************
    Public ReadOnly Property ParameterInfo() As esriSystem.IArray
        Get

            ' A new array is built on each call. The order of the Add calls fixes the indices
            ' Execute reads: 0 input type, 1 layer/table, 2 XML file, 3 output geodatabase.
            Dim params As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
            Dim pParam As IGPParameterEdit
            Try
                If gpUtilities Is Nothing Then gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                'input data type
                Dim allType(1) As String
                allType(0) = "Layer/Table"
                allType(1) = "XML File"

                Dim allType_dom As ESRI.ArcGIS.Geodatabase.IGPDomain = ApConfigGPT.ReturnStringDomain(allType)
                ' The input type is a required string limited to the two choices above, with
                ' "Layer/Table" as its default.
                pParam = ApConfigGPT.GetGPParameterStringDomain(allType_dom, "Layer/Table", "input_datacarttype", "Input Data Cart Type", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                params.Add(pParam)
                ' Each time parameters are built, m_InputType is set to InputType.ly, matching the
                ' "Layer/Table" default.
                m_InputType = InputType.ly
                'input data cart layer/table
                pParam = New GPParameter
                With pParam
                    .DataType = New GPTableViewType
                    .Value = New GPTableView
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Data Cart Layer/Table"
                    .Enabled = True
                    .Name = "input_datacarttable"
                    ' Both input parameters are optional because only the one matching the chosen
                    ' input type is used.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                End With
                params.Add(pParam)

                'input data cart xml file
                pParam = New GPParameter
                With pParam
                    .DataType = New DEFileType
                    .Value = New DEFile
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Data Cart XML File"
                    .Enabled = True
                    .Name = "input_datacartxmlfile"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional


                End With
                params.Add(pParam)


                'output target geodatabase
                Dim gpWorkspaceDom As IGPWorkspaceDomain
                gpWorkspaceDom = New ESRI.ArcGIS.Geoprocessing.GPWorkspaceDomain
                ' The output domain accepts only local database workspaces, matching the .mdb or
                ' .gdb choice named in the display text.
                gpWorkspaceDom.AddType(ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace)
                pParam = New GPParameter
                With pParam
                    .DataType = New DEWorkspaceType
                    ' The output starts as an empty workspace value created for the output
                    ' direction.
                    .Value = gpUtilities.CreateParameterValue("", New DEWorkspaceType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Personal Geodatabase (.mdb or .gdb)"
                    .Enabled = True
                    .Name = "output_geodatabase"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = gpWorkspaceDom
                End With
                params.Add(pParam)

            Catch ex As Exception
                ' After an error a message box is shown, and the array returned holds only the
                ' parameters added before the failure.
                MsgBox("DownloadTimeSeriesData ParamInfo: " & ex.ToString)
            Finally
                ' A full collection with finalizers runs on every call, so COM wrappers left over
                ' from building the parameters are finalised now.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

            ParameterInfo = params
        End Get

    End Property

    '*****************************************************
    'Validate
    '*****************************************************
    Public Function Validate(ByVal paramvalues As esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Dim pMessages As IGPMessages = Nothing

        Try
            ' This local object shadows the class-level gpUtilities field inside Validate.
            Dim gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities
            gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo()

            ' UpdateParameters runs only when values may be updated, and it runs before
            ' InternalValidate so validation sees the updated values.
            If updateValues = True Then
                UpdateParameters(paramvalues, envMgr)
            End If

            pMessages = gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        Catch ex As Exception
            ' After an exception a message box is shown and Validate returns Nothing.
            MsgBox("DownloadTimeSeriesData Validate: " & ex.ToString)
        End Try

        Validate = pMessages
    End Function


    ''' <summary>
    ''' Nothing is done here, so the messages from Validate reach the user unchanged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
    End Sub



    ''' <summary>
    ''' The interface properties and methods below forward to the public members, so callers through
    ''' IGPFunction2 and direct callers see the same values.
    ''' </summary>
    Public ReadOnly Property DialogCLSID1() As esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Me.DialogCLSID
        End Get
    End Property


    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return Me.DisplayName
        End Get
    End Property

    ''' <summary>
    ''' The interface Execute hands all four arguments to the public Execute unchanged.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As esriSystem.IArray, ByVal trackcancel As esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Me.Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Return Me.FullName
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Me.GetRenderer(pParam)
    End Function

    Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return Me.HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return Me.HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return Me.IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return Me.MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return Me.Name
        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Return Me.ParameterInfo
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Return Me.Validate(paramvalues, updateValues, envMgr)
    End Function
End Class
