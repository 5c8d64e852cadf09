' Exports the rows of a geoprocessing input, either a feature layer or a table view, to an XML
' file on disk as an ArcGIS geoprocessing tool. ParameterInfo defines two parameters: index 0 is
' the input layer or table and index 1 is the output file, and Execute reads them by those
' positions. Execute validates the values, then opens a cursor over the selected rows, or over all
' rows when nothing is selected. It hands that cursor to ApConfigGPT.DataCartCursor2XML, parses
' the returned string and saves it to the output path. The gpUtilities and m_parameters fields are
' created lazily and shared by Execute, ParameterInfo and Validate.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabaseui

Imports System
Imports System.IO
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApUtilsTools.ApConfigGP
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork

''' <summary>
''' COM registration attributes: ComClass takes the class, interface and event GUIDs, and the class
''' GUID is repeated in GuidAttribute so COM registration finds the tool.
''' </summary>
<GuidAttribute("2a47f9ac-64d9-4e7c-b619-831e6617141d"), _
ClassInterface(ClassInterfaceType.None), _
ComClass("2a47f9ac-64d9-4e7c-b619-831e6617141d", "2484c858-8dea-42ae-bc4a-d52d5bad69e2", "0020a40a-3807-417b-a65b-a7cc7fc06f00")> _
Public Class ApDataCart2XML
    Implements IGPFunction

    ''' <summary>
    ''' File name handed back unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "ExportDataCartToXML_archydro.xml"
    ''' <summary>
    ''' Held as Long but narrowed by CInt in HelpContext; 60050008 is within Integer range, so the
    ''' conversion does not overflow.
    ''' </summary>
    Private m_helpContextID As Long = 60050008
    ''' <summary>
    ''' Created on first use by either Execute or ParameterInfo and then reused.
    ''' </summary>
    Private gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Cached parameter definitions, built once from ParameterInfo by whichever of Execute or
    ''' Validate runs first.
    ''' </summary>
    Private m_parameters As IArray

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            Dim p_uid As UID
            Return p_uid
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Export Data Cart to XML"
        End Get
    End Property

    Public Sub Execute(ByVal paramValues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim pSelection As ESRI.ArcGIS.Carto.ISelection
        Dim pFeatureSelection As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pTableView As ESRI.ArcGIS.GeodatabaseUI.ITableView
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter

        Dim pNumSelected As Integer
        Dim DocName As String

        Dim sLayerName As String = ""
        ' Start ticks, passed to Write2Log in the Finally block so the log can report elapsed
        ' time.
        Dim mStartTime As Long = System.DateTime.Now.Ticks
        Try
            ' Bitwise test of the debug level mask, so logging happens only when the MSG_3 bit is
            ' set.
            If (ApConfig.ProgDebugLevel And CShort(ESRI.PRIREFEN.ApFramework.DebugMessageLevel.MSG_3)) = DebugMessageLevel.MSG_3 Then
                ApConfig.Write2Log("ApDataCart2XML Start Executing", True, -1, True, "", Nothing)
            End If
            If ApConfigGP.IsArcMap Then
                Dim apUtils As ApFramework.ApUtils = ApConfigWork.apProgMgr.pUtils
            End If
            If gpUtilities Is Nothing Then gpUtilities = New GPUtilitiesClass
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo()
            End If
            ' Validation runs without updating values; an error message is passed to the caller
            ' and stops execution before any data is opened.
            Dim pTmpMsg As IGPMessage = gpUtilities.InternalValidate(m_parameters, paramValues, False, False, envMgr)
            If pTmpMsg.IsError = True Then
                message.Add(pTmpMsg)
                Return
            End If
            message.AddMessage("Reading Input Parameters...")
            ' Index 0 is the input parameter because ParameterInfo adds it first.
            Dim pParam As IGPParameter = paramValues.Element(0)
            Dim pValue As IGPValue = gpUtilities.UnpackGPValue(pParam)
            sLayerName = pValue.GetAsText()
            message.AddMessage("Opening " + sLayerName + " ...")
            ' Feature inputs take this branch. Table views and geodatabase tables take the ElseIf,
            ' and any other type opens no cursor at all.
            If TypeOf pValue Is IGPFeatureLayer OrElse TypeOf pValue Is IDEFeatureClass OrElse TypeOf pValue Is IDELayer Then
                Try
                    ' GP value is a catalog path to feature class.
                    pFeatureLayer = gpUtilities.DecodeLayer(pValue)
                    pFeatureClass = pFeatureLayer.FeatureClass

                    ' The assignment casts through COM interface query, so a layer without
                    ' IFeatureSelection throws and is reported by the inner Catch.
                    pFeatureSelection = pFeatureLayer
                    pSelectionSet = pFeatureSelection.SelectionSet

                    ' With 3 selected features only those 3 are read; with 0 selected the whole
                    ' feature class is counted and read.
                    pNumSelected = pSelectionSet.Count
                    If pNumSelected > 0 Then
                        message.AddMessage("Processing " & pNumSelected & " feature(s) selected from " & pFeatureLayer.Name + " ...")
                        ' A Nothing filter returns every selected row, and recycling False gives
                        ' each row its own object; the cursor comes back through the ByRef
                        ' argument.
                        pSelectionSet.Search(Nothing, False, pCursor)

                    Else
                        message.AddMessage("No features selected from " & pFeatureLayer.Name + " ...")
                        pNumSelected = pFeatureClass.FeatureCount(Nothing)
                        message.AddMessage("Processing " & pNumSelected & " feature(s) from " & pFeatureLayer.Name + " ...")
                        pCursor = pFeatureClass.Search(Nothing, False)
                    End If
                Catch ex As Exception
                    ' A failure here leaves pCursor as Nothing, because the cursor is assigned
                    ' last in both paths, so the XML step below is skipped.
                    message.AddError(128, "DataCart2XML: Execute " & ex.Message)
                End Try
            ElseIf TypeOf pValue Is IGPTableView OrElse TypeOf pValue Is IDEGdbTable Then
                pQueryFilter = New QueryFilter
                ' DecodeTableView fills pTable and the already created pQueryFilter from the GP
                ' value, so any definition query on the view carries into the counts and searches
                ' below.
                gpUtilities.DecodeTableView(pValue, pTable, pQueryFilter)

                sLayerName = pValue.GetAsText
                ' A TableView is built over the table and filter only to reach its selection set.
                pTableView = New TableView
                pTableView.QueryFilter = pQueryFilter
                pTableView.Table = pTable

                pSelectionSet = pTableView.SelectionSet
                ' A missing selection set is treated the same as an empty selection, and all rows
                ' passing the query filter are read.
                If pSelectionSet IsNot Nothing Then
                    pNumSelected = pSelectionSet.Count
                    If pNumSelected > 0 Then
                        message.AddMessage("Processing " & pNumSelected & " records selected from " & sLayerName + " ...")
                        pSelectionSet.Search(Nothing, False, pCursor)
                    Else
                        message.AddMessage("No records selected from " & sLayerName + " ...:")
                        ' RowCount uses the same filter as the search on the next lines, so the
                        ' reported count matches the rows the cursor returns.
                        pNumSelected = pTable.RowCount(pQueryFilter)
                        message.AddMessage("Processing " & pNumSelected & " records from " & sLayerName + " ...")
                        pCursor = pTable.Search(pQueryFilter, False)
                    End If
                Else
                    message.AddMessage("No records selected from " & sLayerName + " ...>")
                    pNumSelected = pTable.RowCount(pQueryFilter)
                    message.AddMessage("Processing " & pNumSelected & " records from " & sLayerName + " ...")
                    pCursor = pTable.Search(pQueryFilter, False)
                End If
            End If
            ' Without a cursor nothing is written. That happens for an unsupported input type or a
            ' failed feature branch, and the unsupported case adds no error message.
            If Not (pCursor Is Nothing) Then
                ' Index 1 is the output file parameter defined second in ParameterInfo.
                Dim pParamIn As IGPParameter = paramValues.Element(1)
                Dim pValueIn As IGPValue = gpUtilities.UnpackGPValue(pParamIn)
                Dim sXMLFile As String = pValueIn.GetAsText
                Dim sXML As String
                Dim XMLDOC As New XmlDocument
                Try
                    message.AddMessage("Constructing request XML ...")
                    ' The cursor is consumed by DataCartCursor2XML, which returns the whole
                    ' document as one string.
                    sXML = ApConfigGPT.DataCartCursor2XML(pCursor, False, DocName & "XML")
                    'write the xml
                    message.AddMessage("Creating XML...")
                    ' LoadXml parses the string first, so malformed output throws here and no file
                    ' is written; Save then creates or overwrites the target file.
                    XMLDOC.LoadXml(sXML)
                    XMLDOC.Save(sXMLFile)
                    ' The count reported is the one computed before the search, not a count taken
                    ' while writing.
                    message.AddMessage(pNumSelected & " record(s) saved to " & sXMLFile)
                Catch ex As Exception
                    message.AddError(1, "DataCart2XML: " & ex.ToString)
                End Try
            End If
        Catch ex As Exception
            ' The outer handler catches failures outside the inner Try blocks, such as parameter
            ' unpacking or the table branch, with error code 185.
            message.AddError(185, ex.ToString)
        Finally
            ' Runs in Finally, so the timing entry is logged at MSG_1 even when execution failed
            ' or returned early.
            If (ApConfig.ProgDebugLevel And CShort(ESRI.PRIREFEN.ApFramework.DebugMessageLevel.MSG_1)) = DebugMessageLevel.MSG_1 Then
                ApConfig.Write2Log(sLayerName, False, mStartTime, True, "", Nothing)
            End If
            ' Each COM reference is released explicitly and set to Nothing, so the data source is
            ' not kept open until garbage collection.
            If pCursor IsNot Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If pSelection IsNot Nothing Then
                Marshal.ReleaseComObject(pSelection)
                pSelection = Nothing
            End If
            If pFeatureSelection IsNot Nothing Then
                Marshal.ReleaseComObject(pFeatureSelection)
                pFeatureSelection = Nothing
            End If
            If pSelectionSet IsNot Nothing Then
                Marshal.ReleaseComObject(pSelectionSet)
                pSelectionSet = Nothing
            End If
            If pFeatureLayer IsNot Nothing Then
                Marshal.ReleaseComObject(pFeatureLayer)
                pFeatureLayer = Nothing
            End If
            If pFeatureClass IsNot Nothing Then
                Marshal.ReleaseComObject(pFeatureClass)
                pFeatureClass = Nothing
            End If
            If pTableView IsNot Nothing Then
                Marshal.ReleaseComObject(pTableView)
                pTableView = Nothing
            End If
            If pTable IsNot Nothing Then
                Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If
            If pQueryFilter IsNot Nothing Then
                Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The function name is looked up through the tool's own factory and must equal the string
    ''' returned by Name. A failed lookup shows a message box and returns Nothing.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Dim pFac As IGPFunctionFactory = New ApGPFunctionFactory
            Dim pName As IName = Nothing
            Try
                pName = pFac.GetFunctionName("ExportDataCartToXML")
            Catch ex As Exception
                pName = Nothing
                MsgBox("DataCart2XML FullName: " & ex.ToString)
            End Try
            Return pName
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' This function is only necessary if you are using internal renderers 
        ' for drawing the various toolbox items.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the stored Long help context ID as an Integer.
    ''' </summary>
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
    ''' The tool reports itself as licensed on every call, with no license check.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Tool name used by FullName's factory lookup; the two strings must stay identical.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "ExportDataCartToXML"
        End Get
    End Property

    ''' <summary>
    ''' A new array is built on every read. The order of the Add calls defines the indexes that
    ''' Execute uses, so reordering them breaks Execute.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim pParamInfo As IArray = New ESRI.ArcGIS.esriSystem.Array
            Try
                If gpUtilities Is Nothing Then gpUtilities = New GPUtilitiesClass
                '0
                Dim pInputParam As IGPParameterEdit = New GPParameter
                With pInputParam
                    ' The input parameter is declared as a table view type. Execute also accepts
                    ' feature layer and feature class values.
                    .DataType = New GPTableViewType
                    .Value = New GPTableView
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Data Cart Layer/Table"
                    .Enabled = True
                    .Name = "input_datacarttable"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pParamInfo.Add(pInputParam)

                '1
                Dim pOutputParam As IGPParameterEdit = New GPParameter
                With pOutputParam
                    ' The output is declared as a file data element. Its text value is used
                    ' directly as the save path.
                    .DataType = New DEFileType
                    .Value = New DEFile
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Data Cart XML File"
                    .Enabled = True
                    .Name = "output_datacartxmlfile"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pParamInfo.Add(pOutputParam)

            Catch ex As Exception
                ' If building fails, a message box is shown and whatever parameters were already
                ' added are still returned.
                MsgBox("ExportDataCartToXML ParamInfo: " & ex.ToString)
            Finally
                ' Forces a collection and waits for finalizers on every read, so COM wrappers that
                ' are no longer referenced are released promptly.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
            Return pParamInfo
        End Get
    End Property

    ''' <summary>
    ''' Validation uses a fresh GPUtilitiesClass rather than the shared field. updateValues is
    ''' passed through, so the framework can update parameter values here, unlike the call in
    ''' Execute. On an exception a message box is shown and Nothing is returned.
    ''' </summary>
    Public Function Validate(ByVal paramValues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim pMessages As IGPMessages = Nothing
        Try
            Dim pUtils As New GPUtilitiesClass
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo()
            End If
            pMessages = pUtils.InternalValidate(m_parameters, paramValues, updateValues, True, envMgr)
        Catch ex As Exception
            MsgBox("ExportDataCartToXML Validate: " & ex.ToString)
        End Try
        Return pMessages
    End Function
End Class
