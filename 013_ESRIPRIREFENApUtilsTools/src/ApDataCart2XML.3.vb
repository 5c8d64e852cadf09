' Exposes a geoprocessing tool that writes the rows of a layer or table to an XML file.
' ParameterInfo defines two parameters: an input layer or table view and an output file. Execute
' revalidates the values against the cached m_parameters and reads them by position in that same
' order. It builds one cursor, over the current selection when that has rows or otherwise over
' every row, hands it to DataCartCursor2XML, parses the returned string into an XmlDocument and
' saves it to the output path. Validate and Execute both fill m_parameters from ParameterInfo on
' first use, and Name and FullName share one tool name.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports System.Xml
Imports ESRI.ArcGIS.esriSystem
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ADF.Local
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.PRIREFEN.DalroNo


<ComClass("2a47f9ac-64d9-4e7c-b619-831e6617141d", "2484c858-8dea-42ae-bc4a-d52d5bad69e2", "0020a40a-3807-417b-a65b-a7cc7fc06f00")> Partial Public Class ApDataCart2XML
    Implements IGPFunction
    '
    ' Class variables
    '
    '
    'Implement IGPFunction properties
    '
    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Export Data Cart to XML"
        End Get
    End Property
    ''' <summary>
    ''' Reports problems through message instead of throwing. Errors opening a layer are logged with
    ''' code -128, errors building or saving the XML with 1, and anything else with 185. Input types
    ''' other than a layer, feature class or table view leave the cursor Nothing, so no file is
    ''' written and no error is added.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        '
        ' Procedure variables
        '
        Dim pWs As IWorkspace = Nothing
        Dim pWs2 As IWorkspace = Nothing
        Dim strInputTable As String = ""
        Dim catalogPath As String
        Dim featureCount As Integer
        Dim pEnumF As ICursor
        Dim pFC As IFeatureClass
        Dim pFL As IFeatureLayer
        Dim pFS As IFeatureSelection
        Dim pQf As IQueryFilter
        Dim pSel As ISelection
        Dim pSS As ISelectionSet
        Dim tbl As ITable
        Dim tblView As ITableView
        ' These ticks are passed to Write2Log in the Finally block, which logs the run's duration
        ' when function timing is enabled.
        Dim startTime As Long = DateTime.Now.Ticks
        Dim tblName As String
        Dim xmlDataCart As String = ""
        Dim pCursor As ICursor
        Dim counter As Integer = 0
        Dim bIsFirstRecord As Boolean = True
        Dim rowIdentifier As String = ""
        Dim bIsFirstField As Boolean = True
        Dim utilsGen As ApUtilsGen
        Try
            ' Bit test: logs only when the DebugUtility flag is set within ProgDebugLevel,
            ' whatever other flags are also set.
            If (ApConfigBasic.ProgDebugLevel And ProgDebug.DebugUtility) = ProgDebug.DebugUtility Then
                ApConfig.Write2Log("ApDataCart2XML Start Executing", True)
            End If
            If CBool(ApConfigGP.IsArcMap) Then
                utilsGen = apProgMgr.pUtils
            End If
            If gpUtilities Is Nothing Then
                gpUtilities = New GPUtilities
            End If
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            ' groundwork - validate parameters
            Dim returnMessages As IGPMessage
            ' Runs the same validation as Validate but with updateValues False. If it reports an
            ' error, the messages are passed on and no parameter is read.
            returnMessages = gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' are there any errors?
            If returnMessages.IsError() Then
                message.Add(returnMessages)
                Exit Sub
            End If
            message.AddMessage("Reading Input Parameters...")
            Dim gpParam As IGPParameter
            Dim gpValue As IGPValue
            ' Element(0) is the input defined first in ParameterInfo. Its text is used in progress
            ' messages and in the timing log.
            gpParam = paramvalues.Element(0)
            gpValue = gpUtilities.UnpackGPValue(gpParam)
            strInputTable = gpValue.GetAsText
            message.AddMessage("Opening " & strInputTable & " ...")
            ' Layer and feature class values take this branch. Table values take the ElseIf branch
            ' below.
            If TypeOf gpValue Is IGPFeatureLayer OrElse TypeOf gpValue Is IDEFeatureClass OrElse TypeOf gpValue Is IDELayer Then
                Try
                    pFL = gpUtilities.DecodeLayer(gpValue)
                    pFC = pFL.FeatureClass
                    pFS = pFL
                    pSS = pFS.SelectionSet
                    featureCount = pSS.Count
                    ' Example: with 3 features selected, only those 3 are read. With none selected
                    ' and 250 in the class, all 250 are counted and read with a Nothing filter.
                    If featureCount > 0 Then
                        message.AddMessage("Processing " & featureCount & " feature(s) selected from " & pFL.Name & " ...")
                        pSS.Search(Nothing, False, pEnumF)
                    Else
                        message.AddMessage("No features selected from " & pFL.Name & " ...")
                        featureCount = pFC.FeatureCount(Nothing)
                        message.AddMessage("Processing " & featureCount & " feature(s) from " & pFL.Name & " ...")
                        pEnumF = pFC.Search(Nothing, False)
                    End If
                Catch ex As Exception
                    message.AddError(-128, "DataCart2XML: Execute " & ex.Message)
                End Try
            ElseIf TypeOf gpValue Is IGPTableView OrElse TypeOf gpValue Is IDEGdbTable Then
                pQf = New ESRI.ArcGIS.Geodatabase.QueryFilter
                ' DecodeTableView fills tbl and pQf. The same pQf is reused for the count and the
                ' search below, so both cover the same rows.
                gpUtilities.DecodeTableView(gpValue, tbl, pQf)
                strInputTable = gpValue.GetAsText
                ' A new TableView is built over the decoded table and filter to obtain a selection
                ' set for it.
                tblView = New TableView
                tblView.QueryFilter = pQf
                tblView.Table = tbl
                pSS = tblView.SelectionSet
                ' The view's selection set can be Nothing. That case is handled the same way as an
                ' empty selection: every row passing the query filter is exported.
                If pSS IsNot Nothing Then
                    featureCount = pSS.Count
                    If featureCount > 0 Then
                        message.AddMessage("Processing " & featureCount & " records selected from " & strInputTable & " ...")
                        pSS.Search(Nothing, False, pEnumF)
                    Else
                        message.AddMessage("No records selected from " & strInputTable & " ...:")
                        ' Counts and searches in this branch pass the decoded query filter, so they
                        ' cover every row passing it.
                        featureCount = tbl.RowCount(pQf)
                        message.AddMessage("Processing " & featureCount & " records from " & strInputTable & " ...")
                        pEnumF = tbl.Search(pQf, False)
                    End If
                Else
                    message.AddMessage("No records selected from " & strInputTable & " ...>")
                    featureCount = tbl.RowCount(pQf)
                    message.AddMessage("Processing " & featureCount & " records from " & strInputTable & " ...")
                    pEnumF = tbl.Search(pQf, False)
                End If
            End If
            If Not pEnumF Is Nothing Then
                ' Element(1) is the output file parameter. Its text is used as the path for
                ' saving.
                gpParam = paramvalues.Element(1)
                gpValue = gpUtilities.UnpackGPValue(gpParam)
                catalogPath = gpValue.GetAsText()

                Dim outDataCartXmlDoc As New XmlDocument
                Try
                    message.AddMessage("Constructing request XML ...")
                    ' The cursor is consumed here. The string returned must be well-formed XML for
                    ' the load below to succeed.
                    xmlDataCart = DataCartCursor2XML(pEnumF, False, tblName & "XML")
                    message.AddMessage("Creating XML...")
                    ' Parsing before saving means a malformed string raises an exception, which is
                    ' caught below, and then no file is written.
                    outDataCartXmlDoc.LoadXml(xmlDataCart)
                    outDataCartXmlDoc.Save(catalogPath)
                    ' featureCount was taken before reading, from the selection or the row count,
                    ' and is not recounted from the cursor.
                    message.AddMessage(featureCount & " record(s) saved to " & catalogPath)
                Catch ex As Exception
                    message.AddError(1, "DataCart2XML: " & ex.ToString())
                End Try

            End If
        Catch ex As Exception
            message.AddError(185, ex.ToString())
        Finally
            ' Runs whether Execute succeeded, failed or left early after validation.
            If (ApConfigBasic.ProgDebugLevel And ProgDebug.DebugFunctionTime) = ProgDebug.DebugFunctionTime Then ApConfig.Write2Log(strInputTable, False, startTime)
            ' The COM objects are released here rather than when the garbage collector runs. Each
            ' is checked for Nothing because which ones exist depends on the branch taken.
            If Not pEnumF Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pEnumF)
                pEnumF = Nothing
            End If
            If Not pSel Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSel)
                pSel = Nothing
            End If
            If Not pFS Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFS)
                pFS = Nothing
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
            If Not tblView Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(tblView)
                tblView = Nothing
            End If
            If Not tbl Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(tbl)
                tbl = Nothing
            End If
            If Not pQf Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pQf)
                pQf = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Builds the name through the function factory, using the same string as Name. On failure it
    ''' shows a message box and returns Nothing.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory = New ApGPFunctionFactory
            Dim name As IName = Nothing
            Try
                name = factory.GetFunctionName("ExportDataCartToXML")
            Catch ex As Exception
                name = Nothing
                MsgBox("DataCart2XML FullName: " & ex.ToString())
            End Try
            Return name
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' not implemented
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    ''' <summary>
    ''' Reports the tool as licensed on every call, with no license check.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        IsLicensed = True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "ExportDataCartToXML"
        End Get
    End Property
    ''' <summary>
    ''' Builds a new array on each call. Execute and Validate cache it in m_parameters and read
    ''' values by the positions set here: input at 0, output at 1.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            '
            'Create the parameter array
            '
            Dim [paramArray] As IArray
            [paramArray] = New ESRI.ArcGIS.esriSystem.Array
            Try
                If gpUtilities Is Nothing Then gpUtilities = New GPUtilities
                Dim param As IGPParameterEdit
                '
                ' First parameter
                '
                param = New GPParameter
                With param
                    ' The input is declared as a table view type. Execute branches on the type of
                    ' the unpacked value rather than on this declaration.
                    .DataType = New GPTableViewType
                    .Value = New GPTableView
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Data Cart Layer/Table"
                    .Enabled = True
                    .Name = "input_datacarttable"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                [paramArray].Add(param)
                '
                ' Second parameter - Output file
                '
                param = New GPParameter
                With param
                    ' Output direction with a file type, so the value is a path, and Execute saves
                    ' the XML there.
                    .DataType = New DEFileType
                    .Value = New DEFile
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Data Cart XML File"
                    .Enabled = True
                    .Name = "output_datacartxmlfile"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                [paramArray].Add(param)
            Catch ex As Exception
                MsgBox("ExportDataCartToXML ParamInfo: " & ex.ToString())
            Finally
                ' Forces a collection and waits for finalizers before returning, whether or not
                ' building the array failed. On failure the array may hold fewer than two
                ' parameters.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
            Return [paramArray]
        End Get
    End Property

    ''' <summary>
    ''' Uses a fresh GPUtilities instead of the shared gpUtilities field and passes updateValues
    ''' through. If validation throws, a message box is shown and Nothing is returned.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, _
                ByVal updateValues As Boolean, _
                ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        '
        'Validate parameter values
        '
        Dim outMessages As IGPMessages = Nothing
        Dim gp As IGPUtilities
        Try
            gp = New GPUtilities
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            outMessages = gp.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        Catch ex As Exception
            MsgBox("ExportDataCartToXML Validate: " & ex.ToString())
        End Try
        Return outMessages
    End Function
End Class
