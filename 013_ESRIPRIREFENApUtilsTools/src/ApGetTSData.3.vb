' Implements a geoprocessing tool that turns a data cart, either the rows of a layer or table or a
' saved XML document, into request XML and downloads the matching time series into a local
' database. Execute reads optional settings from the host's HydroConfig section and validates the
' parameters that ParameterInfo defines. It then builds or loads the XML and hands it either to a
' local ApHydroOp object or to the HydroOp web service, whose returned file address is fetched
' with WebClient to the output path. Parameter positions are shared by ParameterInfo and Execute:
' 0 is the input type, 1 the layer or table, 2 the XML file and 3 the output workspace. Validate
' fills m_parameters lazily and runs UpdateParameters only when values may change, and most
' members bound to the older IGPFunction interface forward to their IGPFunction2 counterparts.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.IO
Imports System.Web.Services
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework

<ComClass("f423169f-5e3a-4256-a657-88c14eb01a14", "e8714423-849a-4dcf-acf0-cc78bf679c14", "d9c6297c-f0af-4b2f-9229-ef6d948ffed6")> _
Partial Public Class ApGetTSData
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    ''' <summary>
    ''' The getter has no Return statement, so it yields Nothing.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get

        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Download Time Series Data"
        End Get
    End Property

    ''' <summary>
    ''' Errors are reported through message rather than thrown, and every early Exit Sub still
    ''' passes through the Finally block, which writes the debug log and releases the COM objects
    ''' gathered on the way.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        ' Start time in ticks, handed to Write2Log in the Finally block together with sdest.
        Dim lTickCount As Long = Date.Now.Ticks
        ' Stays 0 on the XML file path, so the web service progress message then reports 0 data
        ' items.
        Dim pRecCnt As Integer

        'Variables need to construct search query
        Dim pValue As IGPValue
        Dim pGPParam As IGPParameter

        Dim pRecordSet As ICursor
        Dim pFC As IFeatureClass
        Dim pLayer As IFeatureLayer
        Dim pFeatureSelection As IFeatureSelection
        Dim pQf As IQueryFilter
        Dim pSel As ISelection
        Dim pSelectionSet As ISelectionSet

        Dim pTable As ITable
        Dim pTableView As ITableView

        ' Holds the input's text path and, after an exception, the full exception text; this is
        ' what the Finally block logs.
        Dim sdest As String = ""
        Dim sparams As String
        Dim sxml As String = ""

        Dim pUtilsGen As ApFramework.ApUtilsGen = Nothing

        ' These defaults apply whenever HydroConfig has no value, or is not read at all outside
        ' ArcMap; the web service address is used only when UseLocalOp turns the local operation
        ' off.
        Dim sWSUrl As String = "http://hydro.example/ApHydroWS/HydroOp.asmx"
        Dim nSaveXML As Integer = 0
        Dim bUseLocalOp As Boolean = True
        Dim sSchemaDB As String = "DownloadSchema.mdb"
        Dim sSchemaDir As String = ""
        Dim nPKIDSeed As Integer = 0

        Try
            ' Bit 2 of ProgDebugLevel logs the start here; bit 1 logs the end in Finally.
            If ProgDebugLevel And 2 Then ApConfig.Write2Log("Start Executing", True, -1, True, "")

            Dim sValue As String
            ' Configuration is read only when hosted in ArcMap; elsewhere the declared defaults
            ' stand and a new ApUtilsGen is created below.
            If IsArcMap Then
                pUtilsGen = apProgMgr.pUtils

                Dim ResultTypeInt As Integer

                ' UseLocalOp must be an integer: 0 selects the web service and any other number
                ' selects the local operation, while text that does not parse, such as "yes", also
                ' turns the local operation off.
                sValue = apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "UseLocalOp", "")
                If sValue <> "" Then
                    If Integer.TryParse(sValue, ResultTypeInt) = False Then
                        bUseLocalOp = False
                    Else
                        bUseLocalOp = CBool(ResultTypeInt)
                    End If
                End If
                If Not bUseLocalOp Then
                    sValue = apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "WSURL", "")
                    If sValue <> "" Then
                        If sValue.ToLower.StartsWith("http://") Or sValue.ToLower.StartsWith("https://") Then
                            sWSUrl = sValue
                        End If
                    End If
                End If

                sValue = apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "SaveXML", "")
                If sValue <> "" Then
                    ' A SaveXML value that does not parse resets to 0, so False is later passed to
                    ' DataCartCursor2XML.
                    If Integer.TryParse(sValue, nSaveXML) = False Then
                        nSaveXML = 0
                    End If
                End If
                sValue = apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "SchemaDir", "")
                If sValue <> "" Then
                    sSchemaDir = sValue
                End If
                sValue = apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "SchemaDB", "")
                If sValue <> "" Then
                    sSchemaDB = sValue
                End If
                sValue = apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "IDSeed", "")
                If sValue <> "" Then
                    ' A non-integer IDSeed falls back to 0 before it is handed to DownloadData.
                    If Integer.TryParse(sValue, nPKIDSeed) = False Then
                        nPKIDSeed = 0
                    End If
                End If
            End If


            If pUtilsGen Is Nothing Then
                pUtilsGen = New ApFramework.ApUtilsGen
            End If

            ' gpUtilities and m_parameters are class-level and created on first use, so Execute
            ' does not depend on ParameterInfo or Validate having run first.
            If gpUtilities Is Nothing Then
                gpUtilities = New GPUtilitiesClass
            End If

            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            ' InternalValidate checks paramvalues against the parameter definitions; the result is
            ' read as a single IGPMessage, and an error is copied to the caller's messages before
            ' stopping.
            Dim messages As IGPMessages = gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim gpMessage As IGPMessage = messages

            If gpMessage.IsError Then
                message.Add(gpMessage)
                Exit Sub
            End If

            ' Index 3 is the output workspace, as ordered in ParameterInfo.
            Dim pGPParamOutput As IGPParameter = paramvalues.Element(3)
            Dim pValueOutput As IGPValue = gpUtilities.UnpackGPValue(pGPParamOutput)
            ' Without a configured SchemaDir the executable's folder is used, and a trailing
            ' backslash is added so that file names can be appended directly.
            If sSchemaDir = "" Then
                sSchemaDir = ApConfigGPT.getExePath
            End If
            sSchemaDir = IIf(sSchemaDir.EndsWith("\"), sSchemaDir, sSchemaDir & "\")
            Dim sDBName As String = pValueOutput.GetAsText
            Dim bIsGDB As Boolean
            ' A .gdb suffix in any letter case marks a file geodatabase; every other name,
            ' including .mdb, gives False for the GDB flag passed to DownloadData.
            If sDBName.ToLower.EndsWith(".gdb") Then
                bIsGDB = True
            Else
                bIsGDB = False
            End If
            ' The XML workspace is the folder holding the output database: C:\data\out.gdb gives
            ' C:\data\, so DataCartCursor2XML receives C:\data\XML. For C:\out.mdb, DirectoryName
            ' already ends in a backslash, so none is added.
            Dim fi As New FileInfo(sDBName)
            Dim sXMLWorkspace As String = fi.DirectoryName
            sXMLWorkspace = IIf(sXMLWorkspace.EndsWith("\"), sXMLWorkspace, sXMLWorkspace & "\")

            message.AddMessage("Reading Input Parameters...")
            ' bIsLayer picks the source: when it is set, rows come from parameter 1; otherwise the
            ' XML document named by parameter 2 is loaded.
            If bIsLayer Then

                pGPParam = paramvalues.Element(1)
                pValue = gpUtilities.UnpackGPValue(pGPParam)
                sdest = pValue.GetAsText

                message.AddMessage("Opening " & sdest & " ...")
                ' Feature layers and feature classes are decoded to a layer so that its current
                ' selection can be honoured.
                If TypeOf pValue Is IGPFeatureLayer Or TypeOf pValue Is IDEFeatureClass Or TypeOf pValue Is IDELayer Then

                    Try
                        pLayer = gpUtilities.DecodeLayer(pValue)
                        pFC = pLayer.FeatureClass
                        pFeatureSelection = pLayer
                        pSelectionSet = pFeatureSelection.SelectionSet
                        pRecCnt = pSelectionSet.Count
                        ' A selection limits the request to the selected features; with none,
                        ' every feature of the class is searched with no filter.
                        If pRecCnt > 0 Then

                            message.AddMessage("Processing " & pRecCnt & " feature(s) selected from " & pLayer.Name & " ...")
                            pSelectionSet.Search(Nothing, False, pRecordSet)
                        Else
                            message.AddMessage("No features selected from " & pLayer.Name & " ...")
                            pRecCnt = pFC.FeatureCount(Nothing)
                            message.AddMessage("Processing " & pRecCnt & " feature(s) from " & pLayer.Name & " ...")
                            pRecordSet = pFC.Search(Nothing, False)
                        End If
                    Catch ex As Exception
                        message.AddError(-128, ex.Message)
                    End Try
                ElseIf TypeOf pValue Is IGPTableView Or TypeOf pValue Is IDEGdbTable Then

                    ' DecodeTableView fills pTable and pQf from the table view value, so any
                    ' filter it carries applies to the row count and search below.
                    pQf = New QueryFilter
                    gpUtilities.DecodeTableView(pValue, pTable, pQf)
                    sdest = pValue.GetAsText
                    ' A TableView over the decoded table and filter supplies a selection set; a
                    ' missing or empty set falls back to all rows matching pQf.
                    pTableView = New TableView With {.QueryFilter = pQf, .Table = pTable}
                    pSelectionSet = pTableView.SelectionSet

                    If Not pSelectionSet Is Nothing Then
                        pRecCnt = pSelectionSet.Count
                        If pRecCnt > 0 Then
                            message.AddMessage("Processing " & pRecCnt & " record(s) selected from " & sdest & " ...")
                            pSelectionSet.Search(Nothing, False, pRecordSet)
                        Else
                            message.AddMessage("No records selected from " & sdest & " ...:")
                            pRecCnt = pTable.RowCount(pQf)
                            message.AddMessage("Processing " & pRecCnt & " record(s) from " & sdest & " ...")
                            pRecordSet = pTable.Search(pQf, False)
                        End If
                    Else
                        message.AddMessage("No records selected from " & sdest & " ...>")
                        pRecCnt = pTable.RowCount(pQf)
                        message.AddMessage("Processing " & pRecCnt & " record(s) from " & sdest & " ...")
                        pRecordSet = pTable.Search(pQf, False)
                    End If
                End If
                ' If the value matched none of the handled types, pRecordSet is still Nothing and
                ' no XML is built, although the completion message is still written.
                If Not pRecordSet Is Nothing Then
                    message.AddMessage("Constructing request XML ...")
                    ' The SaveXML setting goes in as a Boolean, along with the XML subfolder of
                    ' the output's folder.
                    sxml = ApConfigGPT.DataCartCursor2XML(pRecordSet, nSaveXML <> 0, sXMLWorkspace & "XML")
                End If
                message.AddMessage("XML Construction completed...")
            Else

                pGPParam = paramvalues.Element(2)
                pValue = gpUtilities.UnpackGPValue(pGPParam)
                sdest = pValue.GetAsText
                fi = New FileInfo(sdest)
                ' A missing XML file is skipped without any message, leaving sxml empty.
                If fi.Exists Then
                    Dim xmldoc As New XmlDocument
                    ' With XmlResolver cleared, XmlDocument does not fetch external DTDs or
                    ' entities while loading.
                    xmldoc.XmlResolver = Nothing
                    Try
                        xmldoc.Load(sdest)
                        sxml = xmldoc.OuterXml
                    Catch ex As Exception
                        sxml = ""
                        message.AddError(-128, ex.Message)
                    End Try
                End If
            End If
            ' Empty XML ends the run without a further error; only messages already added explain
            ' why.
            If sxml.Length = 0 Then
                Exit Sub
            End If
            Dim hydroOp As DalroNo.ApHydroOp
            Dim hydroWSOp As ApHydroWS.HydroOp
            ' bUseLocalOp chooses between the in-process ApHydroOp and the HydroOp web service.
            If bUseLocalOp Then
                hydroOp = New DalroNo.ApHydroOp
                If sSchemaDB = "" Then
                    sSchemaDB = "DownloadSchema.mdb"
                End If
                Dim diSchemaDir As New DirectoryInfo(sSchemaDir)
                Dim sExePath As String = ApConfigGPT.getExePath
                ' Schema lookup falls back in two steps: a missing SchemaDir becomes the
                ' executable folder, then a missing SchemaDB becomes DownloadSchema.mdb in that
                ' folder. For example, an absent Custom.mdb with DownloadSchema.mdb present uses
                ' the latter.
                If Not diSchemaDir.Exists Then
                    message.AddMessage("SchemaDir: " & sSchemaDir & " does not exist. Use ExePath " & sExePath & " as SchemaDir.")
                    sSchemaDir = sExePath
                End If
                sSchemaDir = ApConfigBasic.GetPathNameWithBackSlash(sSchemaDir)
                Dim fiSchemaDB As New FileInfo(sSchemaDir & sSchemaDB)
                If Not fiSchemaDB.Exists Then
                    message.AddMessage("SchemaDB: " & sSchemaDir & sSchemaDB & " does not exist.")
                    fiSchemaDB = New FileInfo(sSchemaDir & "DownloadSchema.mdb")

                    If fiSchemaDB.Exists Then
                        sSchemaDB = "DownloadSchema.mdb"
                        message.AddMessage("Use " & fiSchemaDB.FullName & " as SchemaDB.")
                    Else
                        ' With no schema database found, the run ends with only the informational
                        ' message above, not an error.
                        Exit Sub
                    End If
                End If
                ' InitOP is called before DownloadData with the resolved schema folder, the schema
                ' file name and the XML workspace.
                hydroOp.InitOP(sSchemaDir, sSchemaDB, sXMLWorkspace)
                ' The output path is copied into sDBSaveAs, and that variable, not sDBName, is
                ' reported as the resulting database.
                Dim sDBSaveAs As String = sDBName
                ' The request XML, output path, input path, workspace, ID seed and GDB flag are
                ' passed, and so are the host's cancel tracker and message sink.
                hydroOp.DownloadData(sxml, sDBSaveAs, sdest, sXMLWorkspace, False, nPKIDSeed, bIsGDB, trackcancel, message)
                message.AddMessage("Resulting database: " & sDBSaveAs)
            Else
                hydroWSOp = New ApHydroWS.HydroOp
                hydroWSOp.Url = sWSUrl
                message.AddMessage("Request sent to " & sWSUrl)
                message.AddMessage("Start downloading TS for " & pRecCnt & " data item(s)...")
                ' The service receives the request XML and returns in sparams the address of the
                ' file to fetch, as the comment below notes.
                hydroWSOp.DownloadData("SOAPAPI", "SOAPAPI", "user@mail.example", sxml, sparams, sdest)

                message.AddMessage("sinfo " & sparams)
                Dim zfilename As String    'this is the full address to the file to be downloaded
                ' In VB, a String compared with vbNullString using = matches both Nothing and an
                ' empty string, so either result counts as a failed download.
                If sparams = vbNullString Then
                    message.AddError(-128, "Unable to download data.")
                    Exit Sub
                Else
                    zfilename = sparams
                End If
                ' The text after the last slash is taken as the file name, so .../out/TS.mdb gives
                ' TS.mdb; with no slash, LastIndexOf returns -1 and the whole address is kept.
                Dim pos As Integer = zfilename.LastIndexOf("/")
                Dim dbname As String = zfilename.Substring(pos + 1, zfilename.Length - (pos + 1))

                ' The file is written to the output path from parameter 3, not under the server's
                ' name, and Using disposes the client even if DownloadFile throws.
                Using MyClient As New System.Net.WebClient
                    message.AddMessage("Downloading file from " & zfilename & " to " & sDBName)
                    MyClient.DownloadFile(zfilename, sDBName)
                End Using
            End If
        Catch ex As Exception
            ' Any unhandled failure is stored in sdest for the log and reported as error -128, the
            ' code used by the other errors in this method.
            sdest = ex.ToString
            message.AddError(-128, ex.Message)
        Finally
            If ProgDebugLevel And 1 Then ApConfig.Write2Log(sdest, False, lTickCount, True, "")
            ' Each COM reference is released explicitly whether the run succeeded, failed or
            ' exited early; setting it to Nothing afterwards keeps the released wrapper from being
            ' used again.
            If Not pRecordSet Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRecordSet)
                pRecordSet = Nothing
            End If
            If Not pSel Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSel)
                pSel = Nothing
            End If
            If Not pFeatureSelection Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureSelection)
                pFeatureSelection = Nothing
            End If
            If Not pSelectionSet Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSelectionSet)
                pSelectionSet = Nothing
            End If
            If Not pLayer Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pLayer)
                pLayer = Nothing
            End If
            If Not pFC Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFC)
                pFC = Nothing
            End If
            If Not pTableView Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTableView)
                pTableView = Nothing
            End If
            If Not pTable Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If
            If Not pQf Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pQf)
                pQf = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Looks the tool up through the function factory under the same name that Name returns; on
    ''' failure, a message box shows the exception and Nothing is returned.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Add the factory to the returned name object
            Dim factory As IGPFunctionFactory = New ApGPFunctionFactory

            Dim name As IName = Nothing
            Try
                name = factory.GetFunctionName("DownloadTimeSeriesData") 'My function name
            Catch ex As Exception
                name = Nothing
                MsgBox("DownloadTimeSeriesData FullName: " & ex.ToString)
            End Try
            Return name
        End Get
    End Property

    ''' <summary>
    ''' The body is empty, so Nothing is returned for every parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Reports the tool as licensed unconditionally.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "DownloadTimeSeriesData"
        End Get
    End Property
    ''' <summary>
    ''' Builds a new array on every read, in the order Execute relies on: input type, layer or
    ''' table, XML file, output workspace.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim [paramarray] As IArray = New ESRI.ArcGIS.esriSystem.Array
            Try
                If gpUtilities Is Nothing Then
                    gpUtilities = New GPUtilitiesClass
                End If

                Dim ps() As String = {"Layer/Table", "XML File"}
                Dim domain0 As IGPDomain = ApConfigGPT.ReturnStringDomain(ps)
                Dim paramInputType As IGPParameterEdit = ApConfigGPT.GetGPParameterStringDomain(domain0, "Layer/Table", "input_datacarttype", "Input Data Cart Type", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramarray].Add(paramInputType)
                ' Reading the parameters also resets m_InputType to 0, which matches index 0 of
                ' the choice list, Layer/Table, the default value.
                m_InputType = 0

                Dim pInputLayer As IGPParameterEdit

                pInputLayer = New GPParameterClass
                With pInputLayer
                    .DataType = New GPTableViewTypeClass
                    .Value = New GPTableViewClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Data Cart Layer/Table"

                    .Enabled = True
                    .Name = "input_datacarttable"
                    ' Execute reads only one of the two inputs, chosen by bIsLayer, so neither is
                    ' marked required here.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                [paramarray].Add(pInputLayer)

                Dim pInputXmlFile As IGPParameterEdit

                pInputXmlFile = New GPParameterClass
                With pInputXmlFile
                    .DataType = New DEFileTypeClass
                    .Value = New DEFileClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Data Cart XML File"

                    .Enabled = True
                    .Name = "input_datacartxmlfile"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                End With
                [paramarray].Add(pInputXmlFile)

                Dim pWorkspaceDomain As IGPWorkspaceDomain
                pWorkspaceDomain = New GPWorkspaceDomainClass()
                ' The output domain admits only local database workspaces, in line with the .mdb
                ' or .gdb output named in the display text.
                pWorkspaceDomain.AddType(esriWorkspaceType.esriLocalDatabaseWorkspace)

                'Outputs
                Dim pOutputDB As IGPParameterEdit = New GPParameterClass
                With pOutputDB
                    .DataType = New DEWorkspaceTypeClass()
                    ' The initial value is an empty output workspace value made by gpUtilities,
                    ' which is why gpUtilities is ensured at the top of this getter.
                    .Value = gpUtilities.CreateParameterValue("", New DEWorkspaceTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Personal Geodatabase (.mdb or .gdb)"
                    .Enabled = True
                    .Name = "output_geodatabase"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = pWorkspaceDomain
                End With
                [paramarray].Add(pOutputDB)

            Catch ex As Exception
                ' On error, a message box shows the exception and the partly filled array is still
                ' returned.
                MsgBox("DownloadTimeSeriesData ParamInfo: " & ex.ToString)
            Finally
                ' Every read forces a full garbage collection and waits for pending finalizers,
                ' whether or not building succeeded.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

            Return [paramarray]
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Dim messages As IGPMessages = Nothing
        Try
            ' This local instance shadows the class-level gpUtilities for the rest of Validate,
            ' while m_parameters is filled once from ParameterInfo and then reused.
            Dim gpUtilities As IGPUtilities = New GPUtilitiesClass()
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            ' UpdateParameters runs only when the framework allows values to change, and it runs
            ' before InternalValidate so that validation sees the updated values.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            messages = gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        Catch ex As Exception
            ' After a failure, a message box shows the exception and Nothing is returned in place
            ' of messages.
            MsgBox("DownloadTimeSeriesData Validate: " & ex.ToString)
        End Try
        Try

        Catch
        End Try
        Return messages
    End Function

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get

        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return DisplayName
        End Get
    End Property

    ''' <summary>
    ''' From here on, the IGPFunction members forward to the IGPFunction2 members above, except
    ''' those whose bodies are empty.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return FullName
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return GetRenderer(pParam)
    End Function

    Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return Name
        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.UpdateMessages

    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

    End Function

End Class
