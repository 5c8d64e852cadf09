' Implements a geoprocessing tool that turns a data cart into downloaded time series data written
' to an output geodatabase path. Execute builds the cart as XML, either from the rows of an input
' layer or table (its selection if there is one, otherwise all rows) or from an XML file on disk.
' It then hands that XML either to a local ApHydroOp object together with the output path, or to a
' web service whose returned file address is fetched with WebClient. UpdateParameters, which
' Validate runs, sets the bIsLayer field from the first parameter, and Execute reads that field to
' choose its input path, so validation has to run on the same instance first. The IGPFunction2
' members at the end only forward to the public members above them.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.GeoDatabaseUI

'-----------------------------------------------------------------------------
' File: ApGetTSData.vb
'
' Description: Class to perform the DownloadTimeSeriesData
'
' Script started: 2/25/2010
' Last modified: 4/28/2011
'-----------------------------------------------------------------------------
<ComClass("f423169f-5e3a-4256-a657-88c14eb01a14", "e8714423-849a-4dcf-acf0-cc78bf679c14", "d9c6297c-f0af-4b2f-9229-ef6d948ffed6")> _
Public Class ApGetTSData
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
#Region "Fields"
    ''' <summary>
    ''' Created on demand by Execute or ParameterInfo. UpdateParameters uses it without creating it,
    ''' so one of those two has to run first.
    ''' </summary>
    Private gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Starts as the parameter definitions from ParameterInfo and is passed to InternalValidate.
    ''' UpdateParameters replaces it with the live parameter values array.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "DownloadTimeSeriesData_archydro.xml"
    Private m_helpContextID As Long = 60050007
    ''' <summary>
    ''' True only when the first parameter reads exactly "Layer/Table". It is set only in
    ''' UpdateParameters and defaults to False, so an Execute that no update has preceded takes the
    ''' XML file path.
    ''' </summary>
    Private bIsLayer As Boolean
    ''' <summary>
    ''' Set to 0 each time ParameterInfo builds the parameter list.
    ''' </summary>
    Private m_InputType As Integer
#End Region
    'Overrode Dialog CLSID.
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Nothing
        End Get
    End Property

    'Overrode Display Name. Appears as tooltip on toolbox and in results.  Can be overwritten by obtaining the localized name
    Public ReadOnly Property DisplayName() As String
        Get
            Return "Download Time Series Data"
        End Get
    End Property

    'Overrode Execute.  Contains main procedure of the GPFunction
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        ' The cursor, selection, feature selection, selection set, layer, feature class, table
        ' view, table and query filter locals are all released in Finally whichever path ran, so a
        ' new ArcObjects reference added here needs a matching release there.
        Dim pCursor As ICursor = Nothing
        Dim pSelection As ISelection = Nothing
        Dim pFeatureSelection As IFeatureSelection = Nothing
        Dim pSelSet As ISelectionSet = Nothing
        Dim pLayer As IFeatureLayer = Nothing
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pTableView As ITableView = Nothing
        Dim pTable As ITable = Nothing
        Dim pQueryFilter As IQueryFilter = Nothing
        Dim pApGen As ApFramework.ApUtilsGen = Nothing
        Dim sValue As String
        Dim sLayer As String = ""
        ' Captured before any work is done and passed to Write2Log in Finally as its start time.
        Dim StartXTime As Long = System.DateTime.Now.Ticks
        Dim sInputtedAddress As String = "http://wshost.example/ApHydroWS/HydroOp.asmx"
        Dim pInParam As IGPParameter
        Dim pInValue As IGPValue
        Dim iTemp As Integer
        Dim sCarttable As String = ""
        Dim aXMLWS As ApUtilsTools.ApHydroWS.HydroOp
        Dim aXMLOp As DalroNo.ApHydroOp
        Dim iCount As Integer
        Dim bSaveXML As Integer = 0
        ' The HydroConfig settings are read only inside ArcMap. Everywhere else these defaults
        ' stand: the local operation, no saved XML, the exe path as the schema folder,
        ' DownloadSchema.mdb, and seed 0.
        Dim bUseLocalOp As Boolean = True
        Dim sResultFile As String
        Dim sDownloadFile As String
        Dim sSchemaDB As String = "DownloadSchema.mdb"
        Dim sSchemaDir As String = ""
        Dim iIDSeed As Integer = 0
        Dim bIsGDB As Boolean
        Try
            ' The debug level is a bit mask, and the gpShowDebug bit alone decides whether the
            ' start is logged.
            If (ApConfigBasic.ProgDebugLevel And ESRI.PRIREFEN.ApFramework.gpDebug.gpShowDebug) = gpDebug.gpShowDebug Then
                ApConfig.Write2Log("Start Executing", True, -1, True, "", Nothing)
            End If
            If ESRI.PRIREFEN.ApFramework.ApConfigGP.IsArcMap Then
                pApGen = ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.pUtils
                sValue = ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "UseLocalOp", "", "")
                If sValue <> "" Then
                    ' "1" turns the local operation on and "0" turns it off. A value that does not
                    ' parse, such as "yes", also turns it off, while an empty value leaves the
                    ' default of True.
                    If Not (Integer.TryParse(sValue, iTemp)) Then
                        bUseLocalOp = False
                    Else
                        bUseLocalOp = (iTemp <> 0)
                    End If
                End If

                If bUseLocalOp = False Then
                    sValue = ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "WSURL", "", "")
                    If sValue <> "" AndAlso (sValue.ToLower().StartsWith("http://") OrElse sValue.ToLower().StartsWith("https://")) Then
                        sInputtedAddress = sValue
                    End If
                End If

                sValue = ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "SaveXML", "", "")
                If sValue <> "" Then
                    ' Any nonzero integer later means True for saving XML. A value that does not
                    ' parse gives 0.
                    If Not (Integer.TryParse(sValue, bSaveXML)) Then
                        bSaveXML = 0
                    End If
                End If

                sValue = ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "SchemaDir", "", "")
                If sValue <> "" Then
                    sSchemaDir = sValue
                End If
                sValue = ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "SchemaDB", "", "")
                If sValue <> "" Then
                    sSchemaDB = sValue
                End If
                sValue = ESRI.PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetFunctionParam("HydroConfig", "DownloadTimeSeriesData", "IDSeed", "", "")
                If sValue <> "" Then
                    ' The seed stays 0 unless the setting parses as an integer. It is passed
                    ' straight to DownloadData on the local path.
                    If Not (Integer.TryParse(sValue, iIDSeed)) Then
                        iIDSeed = 0
                    End If
                End If
            End If
            ' Set up the utility functions
            If pApGen Is Nothing Then
                ' Outside ArcMap pApGen is still Nothing at this point, so it is created here.
                pApGen = New ApFramework.ApUtilsGen
            End If
            ' Make sure the GP utilities is created
            If gpUtilities Is Nothing Then
                gpUtilities = New GPUtilitiesClass
            End If

            If m_parameters Is Nothing Then
                ' Built on first use so that InternalValidate has the parameter definitions, even
                ' if Validate never ran on this instance.
                m_parameters = Me.ParameterInfo
            End If
            ' Validate 
            Dim errorMessages As IGPMessage = gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' A validation error stops Execute before any data is opened. The validation messages
            ' are passed on to the caller.
            If errorMessages.IsError() Then
                message.Add(errorMessages)
                ' do not proceed
                Exit Sub
            End If
            ' Index 3 is the output workspace, the fourth parameter built in ParameterInfo. The
            ' indexes used here must follow that order.
            Dim pInParam4 As IGPParameter = paramvalues.Element(3)
            Dim pFirstDataCartTable As IGPValue = Me.gpUtilities.UnpackGPValue(pInParam4)
            If sSchemaDir = "" Then
                sSchemaDir = ApConfigGPT.getExePath
            End If
            ' Adds a trailing backslash, so "C:\Schemas" becomes "C:\Schemas\", and the file name
            ' can then be appended directly.
            sSchemaDir = IIf(sSchemaDir.EndsWith("\"), sSchemaDir, sSchemaDir + "\")
            Dim sOutValue As String
            Dim sPath As String
            sOutValue = pFirstDataCartTable.GetAsText()
            ' The .gdb test is not case sensitive. Any other ending, such as .mdb, gives False,
            ' and the flag is passed to DownloadData.
            If sOutValue.ToLower().EndsWith(".gdb") Then
                bIsGDB = True
            Else
                bIsGDB = False
            End If
            ' sPath is the folder that holds the output workspace, with a trailing backslash. For
            ' "C:\Out\Result.gdb" it is "C:\Out\". It serves as the working folder for the saved
            ' XML, InitOP and DownloadData.
            Dim aFile As FileInfo = New FileInfo(sOutValue)
            sPath = aFile.DirectoryName
            sPath = IIf(sPath.EndsWith("\"), sPath, sPath + "\")

            message.AddMessage("Reading Input Parameters...")
            If bIsLayer Then
                ' Index 1 is the optional Layer/Table parameter, which UpdateParameters enables
                ' only in layer mode.
                pInParam = paramvalues.Element(1)
                pInValue = gpUtilities.UnpackGPValue(pInParam)
                sLayer = pInValue.GetAsText()
                message.AddMessage("Opening " + sLayer + " ...")
                ' Feature inputs are read through the decoded layer, and table inputs through a
                ' table view. An input of any other kind leaves the cursor Nothing, so the cart
                ' stays empty and nothing is downloaded.
                If TypeOf pInValue Is IGPFeatureLayer OrElse TypeOf pInValue Is IDEFeatureClass OrElse TypeOf pInValue Is ESRI.ArcGIS.DataSourcesFile.IDELayer Then
                    Try
                        pLayer = gpUtilities.DecodeLayer(pInValue)
                        pFeatureClass = pLayer.FeatureClass
                        pFeatureSelection = pLayer
                        pSelSet = pFeatureSelection.SelectionSet
                        ' A selection takes precedence. With no selection, the search passes no
                        ' filter and reads every feature in the feature class.
                        iCount = pSelSet.Count
                        If iCount > 0 Then
                            message.AddMessage("Processing " + CStr(iCount) + " feature(s) selected from " + pLayer.Name + " ...")
                            pSelSet.Search(Nothing, False, pCursor)
                        Else
                            message.AddMessage("No features selected from " + pLayer.Name + " ...")
                            iCount = pFeatureClass.FeatureCount(Nothing)
                            message.AddMessage("Processing " + CStr(iCount) + " feature(s) from " + pLayer.Name + " ...")
                            pCursor = pFeatureClass.Search(Nothing, False)
                        End If
                    Catch ex As Exception
                        ' An error here is reported, but execution goes on. With no cursor, the
                        ' cart stays empty and both download paths are skipped.
                        message.AddError(-128, ex.Message)
                    End Try
                ElseIf TypeOf pInValue Is IGPTableView OrElse TypeOf pInValue Is IDEGdbTable Then
                    pQueryFilter = New QueryFilterClass
                    ' DecodeTableView fills both pTable and pQueryFilter, and the filter then
                    ' limits every count and search on the table below.
                    gpUtilities.DecodeTableView(pInValue, pTable, pQueryFilter)
                    sLayer = pInValue.GetAsText()
                    ' A new TableView is wrapped around the decoded table and filter, and its
                    ' selection set decides between selected rows and filtered rows.
                    pTableView = New TableView
                    pTableView.QueryFilter = pQueryFilter
                    pTableView.Table = pTable
                    pSelSet = pTableView.SelectionSet
                    ' A Nothing selection set is treated like an empty one, so every row passing the
                    ' query filter is read.
                    If Not pSelSet Is Nothing Then
                        iCount = pSelSet.Count()
                        If iCount > 0 Then
                            message.AddMessage("Processing " + CStr(iCount) + " record(s) selected from " + sLayer + " ...")
                            pSelSet.Search(Nothing, False, pCursor)
                        Else
                            message.AddMessage("No records selected from " + sLayer + " ...:")
                            ' The count uses the same filter as the search that follows, so the
                            ' reported number matches the rows the cursor returns.
                            iCount = pTable.RowCount(pQueryFilter)
                            message.AddMessage("Processing " + CStr(iCount) + " record(s) from " + sLayer + " ...")
                            pCursor = pTable.Search(pQueryFilter, False)
                        End If
                    Else
                        message.AddMessage("No records selected from " + sLayer + " ...>")
                        iCount = pTable.RowCount(pQueryFilter)
                        message.AddMessage("Processing " + CStr(iCount) + " record(s) from " + sLayer + " ...")
                        pCursor = pTable.Search(pQueryFilter, False)
                    End If
                End If
                If Not pCursor Is Nothing Then
                    message.AddMessage("Constructing request XML ...")
                    ' Converts the cursor rows into the cart XML. A nonzero bSaveXML becomes True,
                    ' and a path such as "C:\Out\XML" is given as the save location.
                    sCarttable = ApConfigGPT.DataCartCursor2XML(pCursor, CType((bSaveXML <> 0), Boolean), sPath + "XML")
                End If
                message.AddMessage("XML Construction completed...")

            Else
                ' Index 2 is the optional XML file parameter, which UpdateParameters enables only
                ' when the type is not "Layer/Table".
                pInParam = paramvalues.Element(2)
                pInValue = gpUtilities.UnpackGPValue(pInParam)
                sLayer = pInValue.GetAsText()
                Dim pFileInfo As New FileInfo(sLayer)

                ' A missing file leaves sCarttable empty without adding an error, so Execute ends
                ' without downloading anything.
                If pFileInfo.Exists = True Then
                    Dim pXMLDoc As New System.Xml.XmlDocument
                    Try
                        pXMLDoc.Load(sLayer)
                        ' The cart is the document as XmlDocument serializes it again, not the
                        ' file text byte for byte. A file that is not well formed fails at Load.
                        sCarttable = pXMLDoc.OuterXml
                    Catch ex As Exception
                        sCarttable = ""
                        message.AddError(-128, ex.Message)
                    End Try
                Else
                    'do nothing
                End If
            End If
            ' An empty cart skips both download paths. This happens with a missing or unreadable
            ' XML file, or with no cursor; only an unreadable XML file adds an error.
            If sCarttable.Length <> 0 Then
                ' The local operation is the default choice. The web service path is taken only in
                ' ArcMap with a UseLocalOp setting that is 0 or does not parse.
                If bUseLocalOp Then
                    aXMLOp = New DalroNo.ApHydroOp
                    ' Passes the tool's debug level to the operation object.
                    aXMLOp.ProgDebugLevel = ApConfigBasic.ProgDebugLevel

                    If sSchemaDB = "" Then
                        sSchemaDB = "DownloadSchema.mdb"
                    End If

                    Dim aSchemaDir As DirectoryInfo = New DirectoryInfo(sSchemaDir)
                    Dim aSchemaFile As FileInfo

                    Dim sExePath As String = ApConfigGPT.getExePath
                    ' A schema folder that does not exist falls back to the exe path, and only a
                    ' message is added.
                    If Not aSchemaDir.Exists Then
                        message.AddMessage("SchemaDir: " + sSchemaDir + " does not exist. Use ExePath " + sExePath + " as SchemaDir.")
                        sSchemaDir = sExePath
                    End If
                    sSchemaDir = PRIREFEN.ApFramework.ApConfigBasic.GetPathNameWithBackSlash(sSchemaDir)
                    aSchemaFile = New FileInfo(sSchemaDir + sSchemaDB)
                    ' The schema is looked up in two steps: first the configured name in the
                    ' folder, then DownloadSchema.mdb in the same folder. If neither exists,
                    ' Execute returns after the "does not exist" message, without adding an error.
                    If Not (aSchemaFile.Exists) Then
                        message.AddMessage("SchemaDB: " + sSchemaDir + sSchemaDB + " does not exist.")
                        aSchemaFile = New FileInfo(sSchemaDir + "DownloadSchema.mdb")
                        If aSchemaFile.Exists Then
                            sSchemaDB = "DownloadSchema.mdb"
                            message.AddMessage("Use " + aSchemaFile.FullName + " as SchemaDB.")
                        Else
                            Exit Sub
                        End If
                    End If
                    ' InitOP receives the schema folder, the schema database name and the working
                    ' folder, and it is called before DownloadData on the same object.
                    aXMLOp.InitOP(sSchemaDir, sSchemaDB, sPath)
                    sDownloadFile = sOutValue
                    ' Passes the cart XML, the output workspace path, the layer or file text, the
                    ' working folder, the seed, the .gdb flag, and the tool's trackcancel and
                    ' message objects. The message after the call prints sDownloadFile as it
                    ' stands once DownloadData returns.
                    aXMLOp.DownloadData(sCarttable, sDownloadFile, sLayer, sPath, False, iIDSeed, bIsGDB, trackcancel, message)
                    message.AddMessage("Resulting database: " + sDownloadFile)
                Else
                    aXMLWS = New ApUtilsTools.ApHydroWS.HydroOp()
                    ' The address is either the configured WSURL or the default set at the top of
                    ' Execute.
                    aXMLWS.Url = sInputtedAddress
                    message.AddMessage("Request sent to " + sInputtedAddress)
                    message.AddMessage("Start downloading TS for " & iCount & " data item(s)...")
                    ' The web service returns, in sResultFile, an address to fetch. In this path
                    ' iCount is the row count from the layer path, or 0 when the cart came from an
                    ' XML file.
                    aXMLWS.DownloadData("SOAPAPI", "SOAPAPI", "user@example.com", sCarttable, sResultFile, sLayer)
                    message.AddMessage("sinfo " & sResultFile)
                    ' In Visual Basic, comparing a string with Nothing is also true for an empty
                    ' string, so an empty result ends the run with this error as well.
                    If sResultFile = Nothing Then
                        message.AddError(-128, "Unable to download data.")
                        Exit Sub
                    Else
                        sDownloadFile = sResultFile
                    End If
                    iTemp = sDownloadFile.LastIndexOf("/")
                    sDownloadFile.Substring(iTemp + 1, sDownloadFile.Length - (iTemp + 1))

                    ' Using disposes the WebClient even if the download throws. The file at the
                    ' returned address is saved at the output workspace path.
                    Using aWC As New System.Net.WebClient
                        message.AddMessage("Downloading file from " + sDownloadFile + " to " + sOutValue)
                        aWC.DownloadFile(sDownloadFile, sOutValue)
                    End Using
                End If
            End If
        Catch ex As Exception
            ' The exception text replaces sLayer so that Finally writes it to the log, but only
            ' when gpWriteLog is on. The error is also added to the geoprocessing messages.
            sLayer = ex.ToString
            ' Every error this tool adds uses code -128.
            message.AddError(-128, ex.Message)
        Finally
            ' On success sLayer holds the input layer, table or file text, and after a failure it
            ' holds the exception text. It is logged only when the gpWriteLog bit is set.
            If (ApConfigBasic.ProgDebugLevel And ESRI.PRIREFEN.ApFramework.gpDebug.gpWriteLog) = gpDebug.gpWriteLog Then
                ApConfig.Write2Log(sLayer, False, StartXTime, True, "", Nothing)
            End If
            ' Each reference is released only if it was assigned, because the path taken decides
            ' which ones are set.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not pSelection Is Nothing Then
                Marshal.ReleaseComObject(pSelection)
                pSelection = Nothing
            End If
            If Not pFeatureSelection Is Nothing Then
                Marshal.ReleaseComObject(pFeatureSelection)
                pFeatureSelection = Nothing
            End If
            If Not pSelSet Is Nothing Then
                Marshal.ReleaseComObject(pSelSet)
                pSelSet = Nothing
            End If
            If Not pLayer Is Nothing Then
                Marshal.ReleaseComObject(pLayer)
                pLayer = Nothing
            End If
            If Not pFeatureClass Is Nothing Then
                Marshal.ReleaseComObject(pFeatureClass)
                pFeatureClass = Nothing
            End If
            If Not pTableView Is Nothing Then
                Marshal.ReleaseComObject(pTableView)
                pTableView = Nothing
            End If
            If Not pTable Is Nothing Then
                Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If
            If Not pQueryFilter Is Nothing Then
                Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If
        End Try
    End Sub

    'Overrode FullName.  Name of the assembly containing the function
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            Dim pUIDName As IName
            ' The name is looked up from ApGPFunctionFactory by the same string that Name returns.
            ' If the lookup fails, a message box shows the error and Nothing is returned.
            Dim pFunctionFactory As IGPFunctionFactory = New ApGPFunctionFactory
            Try
                pUIDName = pFunctionFactory.GetFunctionName("DownloadTimeSeriesData")
            Catch ex As Exception
                pUIDName = Nothing
                MsgBox("DownloadTimeSeriesData FullName: " + ex.ToString)
            End Try
            Return pUIDName
        End Get
    End Property

    'Overrode GetRenderer.  The UIID to use for the custom renderer.  When NULL the renderer is not loaded.
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    'Overrode HelpContext.  Used to provide help to the function.
    Public ReadOnly Property HelpContext() As Integer
        Get
            Return m_HelpContextID
        End Get
    End Property

    'Overrode HelpFile.  Can be used to provide help to the function.
    Public ReadOnly Property HelpFile() As String
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    'Used to identify if tool is licensed and able to run.  Can be used to perform a dynamic license check
    Public Function IsLicensed() As Boolean
        ' No license check is made, so the tool always reports itself as licensed.
        Return True
    End Function

    'Overrode MetadataFile.  Location of XML used for base tool help
    Public ReadOnly Property MetadataFile() As String
        Get
            Return m_metaDataFile
        End Get
    End Property

    'Overrode Name.  Provides the name that identifies the function
    Public ReadOnly Property Name() As String
        Get
            Return "DownloadTimeSeriesData"
        End Get
    End Property

    'Overrode ParameterInfo.  Returns array of parameters to create in your function
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            ' A new array is built on every call, in a fixed order: input type, layer or table,
            ' XML file, and output workspace. Execute and UpdateParameters read parameters by
            ' these indexes, so a reordering must be made in all three.
            Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array
            Try

                If gpUtilities Is Nothing Then
                    gpUtilities = New GPUtilitiesClass
                End If
                ' The choices are "Layer/Table" and "XML File", with "Layer/Table" as the default.
                ' UpdateParameters compares against that exact text, so a change to the choice
                ' string must be made there as well.
                Dim inParam As IGPParameterEdit = ApConfigGPT.GetGPParameterStringDomain(ApConfigGPT.ReturnStringDomain("Layer/Table", "XML File"), "Layer/Table", "input_datacarttype", "Input Data Cart Type", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(inParam)
                m_InputType = 0

                inParam = New GPParameter
                inParam.DataType = New GPTableViewType
                inParam.Value = New GPTableView
                inParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                inParam.DisplayName = "Input Data Cart Layer/Table"
                inParam.Enabled = True
                inParam.Name = "input_datacarttable"
                ' Both input parameters are optional, because only the one that matches the chosen
                ' type is enabled and used.
                inParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramArray].Add(inParam)

                inParam = New GPParameter
                inParam.DataType = New DEFileType
                inParam.Value = New ESRI.ArcGIS.DataSourcesFile.DEFile
                inParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                inParam.DisplayName = "Input Data Cart XML File"
                inParam.Enabled = True
                inParam.Name = "input_datacartxmlfile"
                inParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                [paramArray].Add(inParam)

                Dim workspaceDomain As IGPWorkspaceDomain = New GPWorkspaceDomain
                ' The domain allows only local database workspaces, which matches the .mdb and
                ' .gdb output described in the display name.
                workspaceDomain.AddType(esriWorkspaceType.esriLocalDatabaseWorkspace)

                inParam = New GPParameter
                inParam.DataType = New DEWorkspaceType
                inParam.Value = gpUtilities.CreateParameterValue("", New DEWorkspaceType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                inParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                inParam.DisplayName = "Output Personal Geodatabase (.mdb or .gdb)"
                inParam.Enabled = True
                inParam.Name = "output_geodatabase"
                inParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                inParam.Domain = workspaceDomain
                [paramArray].Add(inParam)

            Catch ex As Exception
                ' After an error, a message box is shown, and the array returned holds only the
                ' parameters added before the failure.
                MsgBox("DownloadTimeSeriesData ParamInfo: " + ex.ToString)
            Finally
                ' A full collection runs each time the parameter list is built, whether or not an
                ' error occurred.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
            Return [paramArray]
        End Get

    End Property

    'Overrode Validate
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Dim errorMessages As IGPMessages = Nothing
        Try
            ' A new GPUtilitiesClass is created on every call, separate from the gpUtilities
            ' field.
            Dim pUtilities As GPUtilitiesClass = New GPUtilitiesClass
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            If updateValues Then
                ' The update runs before InternalValidate, so the enabled flags and bIsLayer
                ' already reflect the chosen type. It also replaces m_parameters with paramvalues,
                ' which are then validated against themselves.
                UpdateParameters(paramvalues, envMgr)
            End If
            errorMessages = pUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        Catch ex As Exception
            MsgBox("DownloadTimeSeriesData Validate: " + ex.ToString)
            ' If an error occurs, the returned messages hold error code 2 with the exception text,
            ' after a message box has shown it.
            If errorMessages Is Nothing Then errorMessages = New GPMessagesClass
            errorMessages.AddError(2, ex.Message)
        End Try
        Return errorMessages
    End Function

#Region "Old Template"
    'Overrode DialogCLSID
    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    'Overrode Display Name
    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return Me.DisplayName
        End Get
    End Property

    'Overrode Execute
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        ' The geoprocessing framework calls this interface member, and it runs the public Execute
        ' unchanged.
        Me.Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    'Overrode FullName
    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Return Me.FullName
        End Get
    End Property

    'Overroad GetRenderer
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Me.GetRenderer(pParam)
    End Function

    'OVerrode HelpContext
    Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return Me.HelpContext
        End Get
    End Property

    'Overrode HelpFile
    Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return Me.HelpFile
        End Get
    End Property

    'Overrode IsLicensed
    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return Me.IsLicensed
    End Function

    'Overrode MetadataFile
    Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return Me.MetadataFile
        End Get
    End Property

    'Overrode Name
    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return Me.Name
        End Get
    End Property

    'Overrode ParameterInfo
    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Return Me.ParameterInfo
        End Get
    End Property
    'overrode UpdateMessage
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
    End Sub
    'overrode UpdateParameters
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Replacing m_parameters here means that later InternalValidate calls in Validate
            ' receive the current values as the parameter list.
            m_parameters = paramvalues
            Dim pParam As IGPParameter
            Dim pValue As IGPValue
            pParam = paramvalues.Element(0)
            pValue = Me.gpUtilities.UnpackGPValue(pParam)
            Dim sDataType As String
            sDataType = pValue.GetAsText

            Dim pLayerParam As IGPParameterEdit3
            pLayerParam = paramvalues.Element(1)
            Dim pFileParam As IGPParameterEdit3
            pFileParam = paramvalues.Element(2)
            ' The comparison is exact and case sensitive, so "XML File", or any other text,
            ' switches to file mode. Only the matching input parameter stays enabled.
            If sDataType = "Layer/Table" Then
                bIsLayer = True
            Else
                bIsLayer = False
            End If
            pLayerParam.Enabled = bIsLayer
            pFileParam.Enabled = Not bIsLayer
        Catch ex As Exception
            ' Errors are only written to the log, and the enabled flags and bIsLayer keep their
            ' previous values.
            Call ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
    'Overrode Validate
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        ' The interface Validate forwards to the public Validate, so the parameter update and
        ' validation both run there.
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region

End Class
