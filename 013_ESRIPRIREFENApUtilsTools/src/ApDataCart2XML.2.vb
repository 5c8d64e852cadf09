' Geoprocessing tool that writes the rows of a layer or table to an XML file. Execute validates
' the incoming values against the parameter array from ParameterInfo, reads input parameter 0, and
' opens a cursor over the selected rows, or over every row when nothing is selected. It then
' passes that cursor to ApConfigGPT.DataCartCursor2XML, loads the returned string into an
' XmlDocument and saves it to the path in parameter 1. ParameterInfo builds the two-parameter
' array that Execute and Validate cache in m_parameters, and Validate hands it to
' GPUtilities.InternalValidate. The COM objects Execute acquires are released in its Finally block
' whether or not the export succeeds.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoDatabaseUI

<ClassInterface(ClassInterfaceType.None)> _
<ComClass("2a47f9ac-64d9-4e7c-b619-831e6617141d", "2484c858-8dea-42ae-bc4a-d52d5bad69e2", "0020a40a-3807-417b-a65b-a7cc7fc06f00")> _
<Guid("2a47f9ac-64d9-4e7c-b619-831e6617141d")> _
Public Class ApDataCart2XML

    Implements IGPFunction

    ' IGPFunction is the interface that the developer must implement to register a function with the
    ' geoprocessor. It has a set of methods and properties that the geprocessor will call internally
    ' when the function is executed.
    '
    ' member variables for general use
    ' In case there is a need to modify the metadata xml at run-time, this provides a handle to load
    ' the xml file.
    Private m_metaDataFile As String = "ExportDataCartToXML_archydro.xml"
    ''' <summary>
    ''' Created on first use by Execute or ParameterInfo and kept for later calls; Validate uses its
    ''' own local instance instead.
    ''' </summary>
    Private gpUtilities As IGPUtilities
    Private m_metaData As IMetadata3
    Private m_class As Object
    Private guid As Object
    ''' <summary>
    ''' Filled from ParameterInfo on the first Execute or Validate call, so later calls validate
    ''' against the same array instead of rebuilding it.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Returned unchanged by HelpContext.
    ''' </summary>
    Private m_helpContextID As Long = 60050008


    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID _
            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID

        Get
            ' Returning Nothing means no custom dialog class is supplied for the tool.
            Return Nothing
        End Get
    End Property


    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            ' This is the label shown to users, while Name supplies the "ExportDataCartToXML"
            ' identifier used by FullName.
            Return "Export Data Cart to XML"
        End Get
    End Property

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim m_AOInit As clsAOInit
        Dim sFeatLayerName As String

        Dim nRec As Integer

        Dim pFLayer As IFeatureLayer
        Dim pFeatClass2Scan As IFeatureClass
        Dim pFSelection As IFeatureSelection
        Dim pFeatCursor As ICursor
        Dim myUtil As ApUtilsGen
        Dim myWks As IWorkspace = Nothing
        Dim myOKWks As IWorkspace = Nothing
        Dim sInDataCartName As String = ""
        Dim tmrStart As Long = DateTime.Now.Ticks

        Dim pFilter As IQueryFilter
        Dim saveTraceValue As String  'saved trace value in registry
        Dim pSelection As ISelection
        Dim pSelSet As ISelectionSet
        Dim pTable As ITable
        Dim pTView As ITableView
        Dim pDouble As IGPDouble
        Dim pTmpStr As String
        Dim dBufferMeter As Double
        Dim OutCartXML As String = ""
        Dim i As Integer = 0
        Dim bFirstRec As Boolean = True
        Dim sMessage As String = ""
        Dim bContinue As Boolean = True

        Try
            ' ProgDebugLevel is read as bit flags: bit 2 logs the start, and bit 1 logs the
            ' elapsed time in Finally. For example, a level of 3 gives 3 And 2 = 2, so the start
            ' is logged; a level of 1 gives 0, so it is not.
            If 2 = (ApConfigBasic.ProgDebugLevel And 2) Then ApConfig.Write2Log("ApDataCart2XML Start Executing", True, -1)

            ' code start here...
            'Get parameters
            If ApConfigGP.IsArcMap Then myUtil = ApConfigWork.apProgMgr.pUtils
            If (gpUtilities Is Nothing) Then gpUtilities = New GPUtilities

            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' updateValues is False here, unlike in Validate, so the incoming values are checked
            ' but not changed. On an error, the message is passed on and the sub exits before any
            ' data source is opened.
            Dim pMessages As IGPMessages = gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim pEITMessage As IGPMessage = pMessages
            If pEITMessage.IsError = True Then
                message.Add(pEITMessage)
                Exit Sub
            End If

            message.AddMessage("Reading Input Parameters...")
            '
            Dim gpParam As IGPParameter = paramvalues.Element(0)
            ' Element(0) is the input because ParameterInfo adds the input first; reordering that
            ' array would break both reads in this method.
            Dim gpValue As IGPValue = gpUtilities.UnpackGPValue(gpParam)
            sInDataCartName = gpValue.GetAsText

            message.AddMessage("Opening " & sInDataCartName & " ...")

            ' A feature layer, a feature class or a layer is decoded as a feature layer, so its
            ' selection set can be used.
            If TypeOf gpValue Is IGPFeatureLayer OrElse _
               TypeOf gpValue Is IDEFeatureClass OrElse _
               TypeOf gpValue Is IDELayer Then

                Try
                    ' If decoding or the search fails, the error is recorded here and execution
                    ' goes on. When no cursor was opened, the export block below is skipped and no
                    ' file is written.
                    pFLayer = gpUtilities.DecodeLayer(gpValue)

                    'Open the feature class
                    pFeatClass2Scan = pFLayer.FeatureClass()

                    ' Get Selected Features
                    pFSelection = pFLayer
                    pSelSet = pFSelection.SelectionSet
                    ' A non-empty selection limits the export to those features. For example, with
                    ' 5 of 200 features selected, nRec is 5 and only those 5 are read; with none
                    ' selected, nRec becomes 200 and the whole class is scanned.
                    nRec = pSelSet.Count()
                    If (nRec > 0) Then
                        message.AddMessage("Processing " + CType(nRec, String) + " feature(s) selected from " + pFLayer.Name + " ...")
                        ' With recycling set to False, each row fetched from the cursor is a
                        ' separate object rather than one reused buffer.
                        pSelSet.Search(Nothing, False, pFeatCursor) ' not recycling
                    Else
                        message.AddMessage("No features selected from " + pFLayer.Name + " ...")
                        nRec = pFeatClass2Scan.FeatureCount(Nothing)
                        message.AddMessage("Processing " + CType(nRec, String) + " feature(s) from " + pFLayer.Name + " ...")
                        pFeatCursor = pFeatClass2Scan.Search(Nothing, False)
                    End If
                Catch ex As Exception
                    message.AddError(-128, "DataCart2XML: Execute " & ex.Message)
                End Try


            ElseIf TypeOf gpValue Is IGPTableView OrElse _
                  TypeOf gpValue Is IDEGdbTable Then
                pFilter = New QueryFilter
                ' DecodeTableView fills pTable and pFilter through its arguments; the filter then
                ' bounds both the row count and the search below.
                gpUtilities.DecodeTableView(gpValue, pTable, pFilter)
                sInDataCartName = gpValue.GetAsText
                pTView = New TableView
                pTView.QueryFilter = pFilter
                pTView.Table = pTable
                pSelSet = pTView.SelectionSet()

                ' A table view may have no selection set at all; that case falls back to
                ' exporting every row passing the filter, the same as an empty selection.
                If (Not pSelSet Is Nothing) Then
                    nRec = pSelSet.Count()
                    If (nRec > 0) Then
                        message.AddMessage("Processing " + CType(nRec, String) + " records selected from " + sInDataCartName + " ...")
                        pSelSet.Search(Nothing, False, pFeatCursor) ' not recycling
                    Else
                        message.AddMessage("No records selected from " + sInDataCartName + " ...:")
                        ' RowCount uses the same filter as the search on the next lines, so nRec
                        ' matches the rows the cursor returns.
                        nRec = pTable.RowCount(pFilter)
                        message.AddMessage("Processing " + CType(nRec, String) + " records from " + sInDataCartName + " ...")
                        pFeatCursor = pTable.Search(pFilter, False)
                    End If
                Else
                    message.AddMessage("No records selected from " + sInDataCartName + " ...>")
                    nRec = pTable.RowCount(pFilter)
                    message.AddMessage("Processing " + CType(nRec, String) + " records from " + sInDataCartName + " ...")
                    pFeatCursor = pTable.Search(pFilter, False)
                End If

            End If

            ' A cursor exists only when one of the two branches above succeeded. An input of any
            ' other type leaves it Nothing, and nothing is written, with no error added.
            If Not pFeatCursor Is Nothing Then
                gpParam = paramvalues.Element(1)
                gpValue = gpUtilities.UnpackGPValue(gpParam)

                Dim sOutXMLFile As String = gpValue.GetAsText
                Dim myXMLDoc As New XmlDocument


                Try
                    message.AddMessage("Constructing request XML ...")
                    ' The XML is built as one string from the open cursor; the count reported
                    ' later is nRec from above, not a count taken from the XML.
                    OutCartXML = ApConfigGPT.DataCartCursor2XML(pFeatCursor, False, sFeatLayerName & "XML")
                    message.AddMessage("Creating XML...")
                    'construct xml
                    myXMLDoc.LoadXml(OutCartXML)
                    ' Save creates the file at the output path or overwrites an existing file.
                    myXMLDoc.Save(sOutXMLFile)
                    message.AddMessage(nRec.ToString & " record(s) saved to " & sOutXMLFile)
                Catch ex As Exception
                    message.AddError(1, "DataCart2XML: " & ex.ToString)
                End Try

            End If

        Catch ex As Exception
            ' Catches failures outside the two inner Try blocks, such as a failed parameter
            ' unpack.
            message.AddError(185, ex.ToString)
        Finally
            ' Runs whether or not the export succeeded, passing tmrStart so the log can show the
            ' time taken.
            If 1 = (ApConfigBasic.ProgDebugLevel And 1) Then ApConfig.Write2Log(sInDataCartName, False, tmrStart)

            ' Each reference is checked for Nothing before release because the path taken through
            ' Execute decides which objects were ever assigned.
            If Not pFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If

            If Not pSelection Is Nothing Then
                Marshal.ReleaseComObject(pSelection)
                pSelection = Nothing
            End If

            If Not pFSelection Is Nothing Then
                Marshal.ReleaseComObject(pFSelection)
                pFSelection = Nothing
            End If

            If Not pSelSet Is Nothing Then
                Marshal.ReleaseComObject(pSelSet)
                pSelSet = Nothing
            End If

            If Not pFLayer Is Nothing Then
                Marshal.ReleaseComObject(pFLayer)
                pFLayer = Nothing
            End If

            If Not pFeatClass2Scan Is Nothing Then
                Marshal.ReleaseComObject(pFeatClass2Scan)
                pFeatClass2Scan = Nothing
            End If

            If Not pTView Is Nothing Then
                Marshal.ReleaseComObject(pTView)
                pTView = Nothing
            End If

            If Not pTable Is Nothing Then
                Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If

            If Not pFilter Is Nothing Then
                Marshal.ReleaseComObject(pFilter)
                pFilter = Nothing
            End If

        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' A new factory is created on each read. The name is looked up with the same string
            ' that Name returns, so the two must stay equal.
            Dim factory As IGPFunctionFactory = New ApGPFunctionFactory()
            Dim pName As IName = Nothing
            Try
                pName = factory.GetFunctionName("ExportDataCartToXML")
            Catch ex As Exception
                pName = Nothing
                ' On failure, a message box is shown and Nothing is returned as the name.
                MsgBox("DataCart2XML FullName: " + ex.ToString)
            End Try
            Return pName

        End Get
    End Property

    ''' <summary>
    ''' Nothing means the tool supplies no custom renderer for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' make sure to generate the Arc Hydro toolbox help file and put it under 
            ' the same directory with your tool dll
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself as licensed in every case, with no check.
        Return True
    End Function

    ' the function will install the metadata xml file as long as it is under the 
    ' same relative directory as the function/toolbox dll
    '
    ' In case there is a need to modify the metadata xml at run-time, the IGPFunction implementation
    ' is responsible for loading and unloading the m_metadata xml as appropriate.

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            ' Returns the metadata file name set in the field declaration; no path is added here.
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Used as the function name in the toolbox.
            Return "ExportDataCartToXML"
        End Get
    End Property

    ''' <summary>
    ''' The array is rebuilt on every read. Its order is a contract: Execute reads index 0 as the
    ''' input table or layer and index 1 as the output file path.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Gets the parameters for this function.
            ' This function has one input parameter and one output.
            Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array

            Dim param0 As IGPParameterEdit = Nothing
            Dim param1 As IGPParameterEdit = Nothing


            Try
                If (gpUtilities Is Nothing) Then gpUtilities = New GPUtilities

                ' the first input parameter 
                param0 = New GPParameter
                With param0
                    ' GPTableView is the value type Execute later unpacks and tests against the
                    ' table-view and feature-layer branches.
                    .DataType = New GPTableViewType
                    .Value = New GPTableView
                    .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "Input Data Cart Layer/Table"
                    .Enabled = True
                    .Name = "input_datacarttable"
                    .ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                End With
                parameterArray.Add(param0)


                ' this is the output file
                param1 = New GPParameter
                With param1
                    ' A file data element lets the value's text be used directly as the path
                    ' passed to XmlDocument.Save.
                    .DataType = New DEFileType
                    .Value = New DEFile
                    .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput
                    .DisplayName = "Output Data Cart XML File"
                    .Enabled = True
                    .Name = "output_datacartxmlfile"
                    .ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired
                End With

                ' On an exception, the message box is shown and whatever parameters were added so
                ' far are still returned.
                parameterArray.Add(param1)


            Catch ex As Exception
                MsgBox("ExportDataCartToXML ParamInfo: " + ex.ToString)
            Finally
                ' A full garbage collection and finalizer wait run every time this property is
                ' read, including on the first Execute or Validate call.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
            Return parameterArray
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        ' validate the value set against the parameter array of the FC.

        Validate = Nothing

        Try
            ' get the gp utilities...
            Dim gpUtilities As IGPUtilities = New GPUtilities()

            ' Shares the cached array with Execute, so both validate against the same parameter
            ' definitions.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo

            ' updateValues is passed through from the caller, and the fourth argument is True
            ' here, whereas Execute passes False. If an exception occurs, the result stays Nothing
            ' after the message box.
            Validate = gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        Catch ex As Exception
            MsgBox("ExportDataCartToXML Validate: " + ex.ToString)
        End Try

    End Function

End Class
