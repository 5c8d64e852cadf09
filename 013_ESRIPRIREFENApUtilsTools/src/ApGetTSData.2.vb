' Defines a geoprocessing tool that downloads time series data into a local geodatabase, using a
' request built either from the rows of a layer or table or from an XML file. ParameterInfo fixes
' four parameters at indexes 0 to 3: input type, layer or table, XML file and output geodatabase.
' UpdateParameters, Validate and Execute all read these parameters by those positions.
' UpdateParameters sets the shared bIsLayer flag from the input type, and Execute later uses that
' flag to choose how to build the request XML. The request then runs either in process through
' ApHydroOp or goes to a web service whose result file is downloaded onto the output path.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Xml
Imports System.Windows.Forms
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.DalroNo
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Reflection


<ComClass("f423169f-5e3a-4256-a657-88c14eb01a14", "e8714423-849a-4dcf-acf0-cc78bf679c14", "d9c6297c-f0af-4b2f-9229-ef6d948ffed6")> _
Partial Public Class ApGetTSData
    Implements IGPFunction2

    Public ReadOnly Property DialogCLSID() As UID
        Get

            Return Nothing
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String
        Get

            Return "Download Time Series Data"
        End Get
    End Property

    ''' <summary>
    ''' Runs the tool and reports progress and errors only through message. The order is: read
    ''' optional HydroConfig settings, validate the parameters, derive the output folder, build the
    ''' request XML, then run the download locally or remotely. An empty request XML ends the run
    ''' quietly.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As esriSystem.IArray, ByVal trackcancel As esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

        Dim pUtils As ApUtilsGen = Nothing
        Dim dParam As String
        'Get the start time
        Dim tStart As Long = Date.Now.Ticks
        Dim sResult As String = ""
        Dim sWSURL As String = "http://wshost.example/ApHydroWS/HydroOp.asmx"
        Dim sRequestXML As String = ""
        Dim iSaveXML As Integer = 0
        ' These defaults stay in force whenever the run is not inside ArcMap, or when a
        ' HydroConfig entry is missing or empty.
        Dim bUseLocalOp As Boolean = True, sSchemaDB As String = "DownloadSchema.mdb", sSchemaDir As String = "", bIsPGDB As Boolean = False, lIDSeed As Integer = 0
        Dim i As Integer

        Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFSel As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim pQFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pSelection As ESRI.ArcGIS.Carto.ISelection
        Dim pSelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim pITable As ESRI.ArcGIS.Geodatabase.ITable
        Dim pTView As ESRI.ArcGIS.GeoDatabaseUI.ITableView
        Dim pCur As ESRI.ArcGIS.Geodatabase.ICursor
        Dim SetCount As Integer
        Try
            ' ProgDebugLevel is a bit mask: bit value 2 logs the start here, and bit value 1 logs
            ' the result in Finally. For example, level 3 enables both and level 1 only the final
            ' entry.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                Call ApConfig.Write2Log("Start Executing", True, -1, True, "", Nothing)
            End If

            ' HydroConfig settings are read only when running in ArcMap. Elsewhere a fresh
            ' ApUtilsGen is created below and every setting keeps its default.
            If ApConfigGP.IsArcMap Then
                pUtils = ApConfigWork.apProgMgr.pUtils
                dParam = ApConfigWork.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "UseLocalOp", "", "")
                If dParam <> "" Then
                    Dim iUse As Integer
                    ' A non-numeric UseLocalOp value such as "yes" turns local operation off,
                    ' which sends the request to the web service.
                    If Integer.TryParse(dParam, iUse) = False Then
                        bUseLocalOp = False
                    Else
                        ' With Option Strict Off the integer converts to Boolean: 0 gives False,
                        ' and any other value, such as 1 or -1, gives True.
                        bUseLocalOp = iUse
                    End If
                End If

                ' WSURL is looked up only when the web service will be used.
                If bUseLocalOp = False Then
                    dParam = ApConfigWork.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "WSURL", "", "")
                    If dParam <> "" Then
                        If dParam.ToLower.StartsWith("https://") OrElse dParam.ToLower.StartsWith("http://") Then
                            sWSURL = dParam
                        End If
                    End If
                End If

                dParam = ApConfigWork.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "SaveXML", "", "")
                If dParam <> "" Then
                    ' A non-numeric SaveXML leaves iSaveXML at 0, so the request XML is not saved
                    ' to disk.
                    If Integer.TryParse(dParam, iSaveXML) = False Then
                        iSaveXML = 0
                    End If
                End If

                ' Get additional parameters for local operation
                dParam = ApConfigWork.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "SchemaDir", "", "")
                If dParam <> "" Then
                    sSchemaDir = dParam
                End If

                dParam = ApConfigWork.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "SchemaDB", "", "")
                If dParam <> "" Then
                    sSchemaDB = dParam
                End If

                dParam = ApConfigWork.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "IDSeed", "", "")
                If dParam <> "" Then
                    ' IDSeed is passed to DownloadData for local runs only. A value that does not
                    ' parse falls back to 0.
                    If Integer.TryParse(dParam, lIDSeed) = False Then
                        lIDSeed = 0
                    End If
                End If

            End If

            If pUtils Is Nothing Then
                pUtils = New ApUtilsGen
            End If

            ' gpUtilities and m_parameters are class-level fields that may already exist from
            ' earlier Validate or ParameterInfo calls. They are created only when missing.
            If gpUtilities Is Nothing Then
                gpUtilities = New GPUtilities
            End If

            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo()
            End If

            Dim eResult As ESRI.ArcGIS.Geodatabase.IGPMessages

            ' The validation result is read as a single message. If it is flagged as an error, it
            ' is handed to the caller's messages and nothing else runs.
            eResult = gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim tmpMsg As ESRI.ArcGIS.Geodatabase.IGPMessage = CType(eResult, ESRI.ArcGIS.Geodatabase.IGPMessage)
            If tmpMsg.IsError = True Then
                message.Add(tmpMsg)
                Exit Sub
            End If

            Dim pParam As Geoprocessing.IGPParameter
            Dim pValue As ESRI.ArcGIS.Geodatabase.IGPValue

            ' Index 3 is the output geodatabase parameter. Its text is both the download target
            ' and the base for the working folder.
            Dim pDParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(3)
            Dim pDValue = gpUtilities.UnpackGPValue(pDParam)

            ' With no configured SchemaDir the executable's folder is used, and a trailing
            ' backslash is added when absent. For example, "Schemas" becomes "Schemas\" while
            ' "Schemas\" is left as is.
            If sSchemaDir = "" Then sSchemaDir = ApConfigGPT.getExePath
            sSchemaDir = IIf(sSchemaDir.EndsWith("\"), sSchemaDir, sSchemaDir & "\")

            Dim sDataCartFile As String = pDValue.GetAsText
            ' The check is made on the lowercased path, so "Cart.GDB" and "cart.gdb" both set
            ' bIsPGDB, while "cart.mdb" leaves it False.
            If sDataCartFile.ToLower.EndsWith(".gdb") = True Then
                bIsPGDB = True
            Else
                bIsPGDB = False
            End If

            ' The folder containing the output geodatabase, with a trailing backslash, becomes the
            ' working directory. For example, "out\cart.mdb" gives "out\", which is also the
            ' parent of the optional "XML" save location.
            Dim pFileInfo As FileInfo = New FileInfo(sDataCartFile)
            Dim sDirectory As String = pFileInfo.DirectoryName
            sDirectory = IIf(sDirectory.EndsWith("\"), sDirectory, sDirectory & "\")
            message.AddMessage("Reading Input Parameters...")
            ' bIsLayer was set by UpdateParameters from parameter 0. True reads parameter 1 (layer
            ' or table), and False reads parameter 2 (XML file).
            If bIsLayer = True Then
                pParam = paramvalues.Element(1)
                pValue = gpUtilities.UnpackGPValue(pParam)
                sResult = pValue.GetAsText()
                message.AddMessage("Opening " & sResult & " ...")

                ' Feature inputs are decoded as a layer so that an interactive selection on it can
                ' be honoured.
                If TypeOf pValue Is IGPFeatureLayer OrElse TypeOf pValue Is IDEFeatureClass OrElse TypeOf pValue Is IDELayer Then
                    Try
                        pFLayer = gpUtilities.DecodeLayer(pValue)
                        pFClass = pFLayer.FeatureClass
                        pFSel = pFLayer
                        pSelSet = pFSel.SelectionSet
                        SetCount = pSelSet.Count
                        ' A non-empty selection limits the request to the selected features.
                        ' Otherwise every feature of the class is read with no filter.
                        If SetCount > 0 Then
                            message.AddMessage("Processing " & SetCount & " feature(s) selected from " & pFLayer.Name & " ...")
                            pSelSet.Search(Nothing, False, pCur)
                        Else
                            message.AddMessage("No features selected from " & pFLayer.Name & " ...")
                            SetCount = pFClass.FeatureCount(Nothing)
                            message.AddMessage("Processing " & SetCount & " feature(s) from " & pFLayer.Name & " ...")
                            pCur = pFClass.Search(Nothing, False)
                        End If
                    Catch ex As Exception
                        ' The error is recorded but the run continues. pCur is then still Nothing,
                        ' no XML is built and the later empty-request check ends the run.
                        message.AddError("-128", ex.Message)
                    End Try

                ElseIf TypeOf pValue Is IGPTableView OrElse TypeOf pValue Is IDEGdbTable Then
                    ' DecodeTableView fills both the table and this filter, so a definition query
                    ' on the input view is carried into the row count and search below.
                    pQFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    'get table from the input

                    gpUtilities.DecodeTableView(pValue, pITable, pQFilter)

                    sResult = pValue.GetAsText
                    pTView = New ESRI.ArcGIS.GeoDatabaseUI.TableView
                    pTView.QueryFilter = pQFilter
                    pTView.Table = pITable
                    pSelSet = pTView.SelectionSet
                    ' A Nothing selection set is handled like an empty selection: all rows passing
                    ' the filter are read.
                    If Not pSelSet Is Nothing Then
                        SetCount = pSelSet.Count
                        If SetCount > 0 Then
                            message.AddMessage("Processing " & SetCount & " record(s) selected from " & sResult & " ...")

                            pSelSet.Search(Nothing, False, pCur)
                        Else
                            message.AddMessage("No records selected from " & sResult & " ...:")

                            SetCount = pITable.RowCount(pQFilter)
                            message.AddMessage("Processing " & SetCount & " record(s) from " & sResult & " ...")
                            pCur = pITable.Search(pQFilter, False)
                        End If
                    Else
                        message.AddMessage("No records selected from " & sResult & " ...>")
                        SetCount = pITable.RowCount(pQFilter)
                        message.AddMessage("Processing " & SetCount & " record(s) from " & sResult & " ...")
                        pCur = pITable.Search(pQFilter, False)
                    End If
                End If

                If Not pCur Is Nothing Then
                    message.AddMessage("Constructing request XML ...")
                    ' The cursor rows become the request XML. A copy is written under the "XML"
                    ' folder beside the output only when SaveXML was non-zero.
                    sRequestXML = ApConfigGPT.DataCartCursor2XML(pCur, iSaveXML <> 0, sDirectory & "XML")
                End If

                message.AddMessage("XML Construction completed...")
            Else
                pParam = paramvalues.Element(2)
                pValue = gpUtilities.UnpackGPValue(pParam)
                sResult = pValue.GetAsText()
                'load the xml file to a string
                Dim pFInfo As New FileInfo(sResult)
                ' A missing XML file leaves sRequestXML empty, so the run stops at the next check
                ' without adding an error.
                If pFInfo.Exists Then
                    'load the xml file
                    Dim pXMLDoc As New XmlDocument
                    ' Clearing the resolver stops the document load from fetching external DTDs or
                    ' entities.
                    pXMLDoc.XmlResolver = Nothing
                    Try
                        pXMLDoc.Load(sResult)
                        sRequestXML = pXMLDoc.OuterXml
                    Catch ex As Exception
                        sRequestXML = ""
                        message.AddError("-128", ex.Message)
                    End Try
                End If
            End If

            ' This is reached with an empty request after a missing XML file, a load failure, or a
            ' layer or table that yielded no cursor.
            If sRequestXML.Length = 0 Then
                Exit Sub
            End If

            ' In the local path the schema database is located first, and ApHydroOp is initialised
            ' with it before DownloadData writes into the output database.
            If bUseLocalOp = True Then
                Dim pHydroOp As New DalroNo.ApHydroOp
                pHydroOp.ProgDebugLevel = ApConfigBasic.ProgDebugLevel

                If sSchemaDB = "" Then
                    sSchemaDB = "DownloadSchema.mdb"
                End If
                Dim pDir As New System.IO.DirectoryInfo(sSchemaDir)
                Dim sExePath As String = ApConfigGPT.getExePath
                ' A configured SchemaDir that does not exist is replaced by the executable's
                ' folder, and the replacement is reported.
                If pDir.Exists = False Then
                    message.AddMessage("SchemaDir: " & sSchemaDir & " does not exist. Use ExePath " & sExePath & " as SchemaDir.")
                    sSchemaDir = sExePath
                End If
                sSchemaDir = ApConfigBasic.GetPathNameWithBackSlash(sSchemaDir)
                Dim pFInf As New FileInfo(sSchemaDir & sSchemaDB)
                ' If the named schema database is missing, DownloadSchema.mdb in the same folder
                ' is tried. If that is missing too, the run ends with only informational messages.
                If pFInf.Exists = False Then
                    message.AddMessage("SchemaDB: " & sSchemaDir & sSchemaDB & " does not exist.")
                    pFInf = New FileInfo(sSchemaDir & "DownloadSchema.mdb")
                    If pFInf.Exists = True Then
                        sSchemaDB = "DownloadSchema.mdb"
                        message.AddMessage("Use " & pFInf.FullName & " as SchemaDB.")
                    Else
                        GoTo ReturnNothing
                    End If
                End If

                ' InitOP must precede DownloadData. It receives the schema folder, the schema
                ' database name and the working directory.
                pHydroOp.InitOP(sSchemaDir, sSchemaDB, sDirectory)
                Dim sResultDB As String = sDataCartFile
                ' The output path goes in through its own variable, sResultDB, which is reported
                ' after the call. Cancellation and progress are passed through trackcancel and
                ' message.
                pHydroOp.DownloadData(sRequestXML, sResultDB, sResult, sDirectory, False, lIDSeed, bIsPGDB, trackcancel, message)
                message.AddMessage("Resulting database: " & sResultDB)

            Else
                ' In the remote path the web method returns the location of a result file, and
                ' that file is then downloaded over the output path.
                Dim pWSOp As New ApHydroWS.HydroOp

                pWSOp.Url = sWSURL
                message.AddMessage("Request sent to " & sWSURL)
                message.AddMessage("Start downloading TS for " & SetCount & " data item(s)...")

                Dim dResult As String
                'call web method
                pWSOp.DownloadData("USERNAME_PLACEHOLDER", "PASSWORD_PLACEHOLDER", "user@service.example", sRequestXML, dResult, sResult)

                message.AddMessage("sinfo " & dResult)

                Dim sTransFile As String

                ' For strings, comparing with Nothing in Visual Basic is also true for an empty
                ' string, so both a Nothing and an empty reply count as a failed download.
                If dResult = Nothing Then
                    message.AddError("-128", "Unable to download data.")
                    Exit Sub
                Else
                    sTransFile = dResult
                End If
                ' Get the file name from the transfer url
                i = sTransFile.LastIndexOf("/")
                ' The text after the last slash is taken as the file name. For example,
                ' "dir/sub/file.zip" has its last slash at index 7, giving Substring(8, 8) =
                ' "file.zip". With no slash the index is -1 and the whole string is kept.
                Dim sFileName = sTransFile.Substring(i + 1, sTransFile.Length - (i + 1))
                Using pWebClient As New System.Net.WebClient

                    'Download the file
                    message.AddMessage("Downloading file from " & sTransFile & " to " & sDataCartFile)

                    ' The downloaded file is written directly to the output geodatabase path
                    ' chosen by the user.
                    pWebClient.DownloadFile(sTransFile, sDataCartFile)
                End Using

            End If

            Exit Sub
' This is the target for a missing schema database. It leaves through Finally like every other
' exit.
ReturnNothing:
            Exit Sub

        Catch ex As Exception
            ' The full exception text replaces sResult so that the Finally log entry holds the
            ' stack trace, while the message shows only the short text.
            sResult = ex.ToString
            message.AddError("-128", ex.Message)
        Finally
            ' Bit value 1 of ProgDebugLevel logs sResult together with the start ticks. Depending
            ' on the path taken, sResult is the input name, the XML path, the web result or the
            ' exception text.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                ApConfig.Write2Log(sResult, False, tStart, True, "", Nothing)
            End If

            ' Each COM reference that was obtained is released explicitly and set to Nothing. This
            ' runs after every exit from the Try, including errors.
            If Not pCur Is Nothing Then
                Marshal.ReleaseComObject(pCur)
                pCur = Nothing
            End If
            If Not pSelection Is Nothing Then
                Marshal.ReleaseComObject(pSelection)
                pSelection = Nothing
            End If
            If Not pFSel Is Nothing Then
                Marshal.ReleaseComObject(pFSel)
                pFSel = Nothing
            End If
            If Not pSelSet Is Nothing Then
                Marshal.ReleaseComObject(pSelSet)
                pSelSet = Nothing
            End If
            If Not pFLayer Is Nothing Then
                Marshal.ReleaseComObject(pFLayer)
                pFLayer = Nothing
            End If
            If Not pFClass Is Nothing Then
                Marshal.ReleaseComObject(pFClass)
                pFClass = Nothing
            End If
            If Not pTView Is Nothing Then
                Marshal.ReleaseComObject(pTView)
                pTView = Nothing
            End If
            If Not pITable Is Nothing Then
                Marshal.ReleaseComObject(pITable)
                pITable = Nothing
            End If
            If Not pQFilter Is Nothing Then
                Marshal.ReleaseComObject(pQFilter)
                pQFilter = Nothing
            End If
        End Try
    End Sub
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            ' The name is looked up through the tool's function factory under
            ' "DownloadTimeSeriesData". A lookup failure shows a message box and returns Nothing.
            Dim pFactory As IGPFunctionFactory = New ApGPFunctionFactory
            Dim pName As IName = Nothing
            Try
                pName = CType(pFactory.GetFunctionName("DownloadTimeSeriesData"), IName)
            Catch ex As Exception
                pName = Nothing
                MsgBox("DownloadTimeSeriesData FullName: " & ex.ToString)
            End Try

            Return pName
        End Get
    End Property
    ''' <summary>
    ''' The body is empty, so Visual Basic returns Nothing and no custom renderer is supplied.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function
    Public ReadOnly Property HelpContext() As Integer
        Get
            Return m_helpContextID
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String
        Get
            Return m_metaDataFile
        End Get
    End Property


    Public ReadOnly Property Name() As String
        Get
            Return "DownloadTimeSeriesData"
        End Get
    End Property

    ''' <summary>
    ''' Builds a new array on every read. Execute and UpdateParameters depend on the order: 0 input
    ''' type, 1 layer or table, 2 XML file, 3 output workspace.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As esriSystem.IArray
        Get
            'Declare new enumerated paramter array (esriSystem library)

            Dim [paramArray] As esriSystem.IArray = New esriSystem.Array

            Try
                'Define input parameter type

                If gpUtilities Is Nothing Then
                    gpUtilities = New GPUtilities
                End If


                Dim pOutParam As IGPParameterEdit
                Dim pParam As IGPParameterEdit
                Dim sInTypes() As String = {"Layer/Table", "XML File"}
                Dim pInTypeDomain As IGPDomain = ApConfigGPT.ReturnStringDomain(sInTypes)
                ' Parameter 0 is a required string limited to the two values in sInTypes, with
                ' "Layer/Table" as the default. UpdateParameters compares its text exactly against
                ' "Layer/Table".
                pParam = ApConfigGPT.GetGPParameterStringDomain(pInTypeDomain, "Layer/Table", "input_datacarttype", "Input Data Cart Type", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pParam)
                ' Reading this property also sets the m_InputType field as a side effect.
                m_InputType = eApDataCartInputType.CrossTab

                ' Parameter 1 and parameter 2 are both optional. UpdateParameters enables exactly
                ' one of them at a time, depending on parameter 0.
                pParam = New Geoprocessing.GPParameter
                pOutParam = pParam
                pOutParam.DataType = New Geoprocessing.GPTableViewType
                pOutParam.Value = New Geoprocessing.GPTableView
                pOutParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pOutParam.DisplayName = "Input Data Cart Layer/Table"
                pOutParam.Enabled = True
                pOutParam.Name = "input_datacarttable"
                pOutParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pOutParam = Nothing
                [paramArray].Add(pParam)

                pParam = New Geoprocessing.GPParameter
                Dim pOutFileParam As IGPParameterEdit
                pOutFileParam = pParam
                pOutFileParam.DataType = New DEFileType
                pOutFileParam.Value = New DEFile
                pOutFileParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pOutFileParam.DisplayName = "Input Data Cart XML File"
                pOutFileParam.Enabled = True
                pOutFileParam.Name = "input_datacartxmlfile"
                pOutFileParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pOutFileParam = Nothing
                [paramArray].Add(pParam)


                'Define input parameter type
                Dim pTOCDomain As IGPWorkspaceDomain = New GPWorkspaceDomain
                ' Only local database workspaces are allowed for the output, and this domain is
                ' attached to parameter 3 below.
                pTOCDomain.AddType(ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace)

                'Define output parameter type
                pParam = New Geoprocessing.GPParameter
                Dim pOutWSParam As IGPParameterEdit
                pOutWSParam = pParam
                pOutWSParam.DataType = New ESRI.ArcGIS.Geodatabase.DEWorkspaceType
                ' Parameter 3 is required and is an output. Execute reads its text as the target
                ' file and derives the working folder from it.
                pOutWSParam.Value = gpUtilities.CreateParameterValue("", New ESRI.ArcGIS.Geodatabase.DEWorkspaceType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                pOutWSParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                pOutWSParam.DisplayName = "Output Personal Geodatabase (.mdb or .gdb)"
                pOutWSParam.Enabled = True
                pOutWSParam.Name = "output_geodatabase"
                pOutWSParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pOutWSParam.Domain = pTOCDomain
                pOutWSParam = Nothing
                [paramArray].Add(pParam)

            Catch ex As Exception
                MsgBox("DownloadTimeSeriesData ParamInfo: " & ex.ToString)
            Finally
                ' A full collection and finalizer wait run on every read, including after a
                ' failure. If building fails, the partly filled array is still returned.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

            Return [paramArray]
        End Get
    End Property
    ''' <summary>
    ''' Returns the internal validation messages. It returns Nothing if anything throws, and the
    ''' exception is shown in a message box instead.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

        Dim errors As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing

        Try
            ' This local GPUtilities hides the class field of the same name inside this method.
            Dim gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities
            gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            ' Take care that this is only called once.
            If m_parameters Is Nothing Then
                ' m_parameters is built only when still Nothing. Once UpdateParameters has run, it
                ' holds the caller's own parameter array.
                m_parameters = ParameterInfo()
            End If

            ' call update parameters using this set of parameters
            If updateValues Then
                ' UpdateParameters runs before validation so that the enabled state of parameters
                ' 1 and 2 already follows parameter 0.
                UpdateParameters(paramvalues, envMgr)
            End If
            errors = gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        Catch ex As Exception
            MsgBox("DownloadTimeSeriesData Validate: " & ex.ToString)
        End Try

        Try


        Catch

        End Try

        Return errors
    End Function
    ''' <summary>
    ''' Each member ending in 1 implements the matching IGPFunction2 member by forwarding to the
    ''' public member of the same name, so behaviour changes belong in those members.
    ''' </summary>
    Public ReadOnly Property DialogCLSID1() As UID Implements IGPFunction2.DialogCLSID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements IGPFunction2.DisplayName
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As esriSystem.IArray, ByVal trackcancel As esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As esriSystem.IName Implements IGPFunction2.FullName
        Get
            Return FullName
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As Geoprocessing.IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return GetRenderer(pParam)
    End Function

    Public ReadOnly Property HelpContext1() As Integer Implements IGPFunction2.HelpContext
        Get
            Return HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements IGPFunction2.HelpFile
        Get
            Dim sHelpFile As String
            sHelpFile = HelpFile
            Return sHelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements IGPFunction2.IsLicensed
        Return IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String Implements IGPFunction2.MetadataFile
        Get
            Return MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements IGPFunction2.Name
        Get
            Return Name
        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As esriSystem.IArray Implements IGPFunction2.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        'Call your custm validation code or internal validation code here

    End Sub
    'This function is called whenever there is a change to a parameter value so 
    'you can have dynamic behavior for your custom GP tool
    Public Sub UpdateParameters(ByVal paramvalues As esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        ' This uses the class-level gpUtilities, which Execute or ParameterInfo create when it is
        ' missing. Any exception is written to the log instead of being raised.
        Try
            ' Stores the caller's array as m_parameters, so later Validate and Execute calls
            ' validate against these live values.
            m_parameters = paramvalues
            Dim pParam As Geoprocessing.IGPParameter = paramvalues.Element(0)
            Dim pValue = gpUtilities.UnpackGPValue(pParam)
            Dim sInputType As String = pValue.GetAsText()
            Dim pOutParameter1 As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = CType(paramvalues.Element(1), ESRI.ArcGIS.Geoprocessing.IGPParameter3)
            Dim pOutParameter2 As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = CType(paramvalues.Element(2), ESRI.ArcGIS.Geoprocessing.IGPParameter3)

            ' Only the exact text "Layer/Table" selects table input. Any other value, such as "XML
            ' File", switches to the XML file parameter.
            If sInputType = "Layer/Table" Then
                bIsLayer = True

            Else
                bIsLayer = False
            End If
            ' Exactly one of parameters 1 and 2 is enabled at a time. The shared bIsLayer value is
            ' what Execute later reads to choose its input.
            pOutParameter1.Enabled = bIsLayer
            pOutParameter2.Enabled = Not bIsLayer
        Catch ex As Exception
            Call ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
    Public Function Validate1(ByVal paramvalues As esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction2.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function
End Class
