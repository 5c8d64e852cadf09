' Copies attribute values from map tables and feature layers into cells of an Excel workbook, then
' runs configured macros and saves the workbook. The worksheets, layers, fields and target cells
' come from an XML configuration. ParameterInfo defines the input workbook and a derived boolean
' output, and stores their positions for Execute. It also creates m_gpUtilities, which Validate
' and Execute then use. ParameterInfo and Execute both reuse a program manager already attached to
' the map or load one from ArcHydroTools.xml, keeping the config node name in m_configNodeName.
' Execute attaches to or starts Excel, writes each configured sheet, saves, sets the output flag
' and writes the workbook path back into the configuration.
Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApFramework
Public Class AHMapToExcel
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Parameter definitions cached on the first Validate call and passed to InternalValidate as
    ''' the reference that incoming values are checked against.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_metaDataFile As String
    Private m_helpContextID As Long

#Region "Arc Hydro Toolbar Extention"
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Holds the loaded ArcHydro configuration; reassigned at the start of every ParameterInfo and
    ''' Execute call.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Used as the lookup key for GetProgMgrInMap and for every configuration read or write; it is
    ''' Nothing until LoadXml sets it.
    ''' </summary>
    Private m_configNodeName As String

#End Region

    ''' <summary>
    ''' Positions in paramvalues, assigned in ParameterInfo to match the order of the Add calls;
    ''' both default to 0 until ParameterInfo has run.
    ''' </summary>
    Private m_inputExcelIndex As Integer
    Private m_outputCompleteIndex As Integer

    Sub New()
        MyBase.New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor()
        m_metaDataFile = "MapToExcel_archydro.xml"
        m_helpContextID = 60070006
    End Sub

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "MapToExcel"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Map to Excel"
        End Get
    End Property

    ''' <summary>
    ''' Resolves through the tool's function factory under the same "MapToExcel" key that Name
    ''' returns.
    ''' </summary>
    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory
            factory = New AHGPFunctionFactory

            Return factory.GetFunctionName("MapToExcel")

        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            'declare the dialog to display
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the two-entry parameter list each time it is read; on an exception it logs the error,
    ''' and the Get ends without a Return, so it yields Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Created once and kept, because Validate and Execute call it without creating
                ' their own.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

                End If

                'find if a progworkMgr is already loaded
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' With no manager attached to the map, a fresh one is loaded from
                ' ArcHydroTools.xml in the application folder, and LoadXml returns the node name
                ' used for later lookups.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' An existing manager supplies the project name from the current map's element
                    ' name.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim paramIn As IGPParameterEdit3
                Dim paramOut As IGPParameterEdit3

                'input Excel file
                paramIn = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' Restricts the input file picker to the xlsm and xls extensions.
                Dim InExcelDomain As IGPFileDomain
                InExcelDomain = New ESRI.ArcGIS.Geodatabase.GPFileDomain
                InExcelDomain.AddType("xlsm")
                InExcelDomain.AddType("xls")

                paramIn = ApConfigGP.GetGPParameterFile(InExcelDomain, "", "input_excel_file", "Input Excel File", _
                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)

                [paramArray].Add(paramIn)
                ' Must equal the position of the Add above, because Execute reads paramvalues by
                ' this index.
                m_inputExcelIndex = 0

                'output boolean
                paramOut = New ESRI.ArcGIS.Geoprocessing.GPParameter
                ' Derived output defaulting to False; Execute sets it to report completion.
                paramOut = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", _
                    esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)

                [paramArray].Add(paramOut)
                m_outputCompleteIndex = 1

                Return [paramArray]

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Forces collection and finalizer runs so COM wrappers created in this call are
                ' released at this point rather than at some later collection.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Calls UpdateParameters when updateValues is set, then checks the values against the cached
    ''' definitions. Any exception becomes a single error message with code 2.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            If (updateValues) Then
                Me.UpdateParameters(paramvalues, envMgr)
            End If

            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, messages)
            Return messages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs

        End Try

    End Function

    ''' <summary>
    ''' Has no body, so the updateValues branch in Validate changes no values.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

    End Sub

    ''' <summary>
    ''' Leaves Messages unchanged; an exception from reading it is logged and not raised.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim hasError As Boolean = Messages.IsError


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try

    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        ' Declared outside the Try so that Finally can release a cursor left open when an
        ' exception interrupts the row loop.
        Dim feaCursor As ICursor = Nothing
        Try
            'find if a progworkMgr is already loaded
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim debugMode As Integer = ApConfig.ProgDebugLevel
            'read input parameter values
            Dim paramVar As IGPParameter
            Dim excelFileVar As IGPValue

            ' Read by the index that ParameterInfo saved for the workbook parameter.
            paramVar = paramvalues.Element(m_inputExcelIndex) 'input excel file
            excelFileVar = m_gpUtilities.UnpackGPValue(paramVar)

            ' Only the file name part is used to match window titles and open workbooks; the full
            ' text path is used to open the file.
            Dim excelFile As New FileInfo(excelFileVar.GetAsText)
            'check if the excel file is currently opened
            Dim excelProcs() As Process
            excelProcs = Process.GetProcessesByName("excel")

            Dim excelApp As Object
            Dim excelWorkbook As Object
            Dim i As Integer
            For i = 0 To excelProcs.Length - 1
                ' A process matches when its window title contains the file name. For example,
                ' Book.xlsm matches a window titled "Book.xlsm - Excel". String.Contains is
                ' case-sensitive here.
                If (excelProcs(i).MainWindowTitle.Contains(excelFile.Name)) Then
                    'the same file is already loaded
                    If (excelProcs(i).HasExited) Then
                        excelProcs(i).Kill()
                    Else
                        ' Brings that window to the front, then attaches to the Excel instance
                        ' registered as running. A failure to attach reports an error and ends the
                        ' tool.
                        AppActivate(excelProcs(i).Id)
                        Try
                            excelApp = CType(Runtime.InteropServices.Marshal.GetActiveObject("Excel.Application"), Object)
                            Exit For
                        Catch ex As Exception
                            message.AddError(2, "Could not open the excel file " & excelFileVar.GetAsText & ". Please close all open excel files and try again!")
                            Exit Sub
                        End Try
                    End If
                End If
            Next
            ' No matching window was found, or the loop finished without attaching, so a new
            ' late-bound Excel instance is started.
            If excelApp Is Nothing Then excelApp = CType(CreateObject("Excel.Application"), Object)

            If excelApp Is Nothing Then
                message.AddError(2, "Could not start microsoft excel. Please close all open excel files and try again!")
                Exit Sub
            End If

            If excelApp.Visible = False Then
                excelApp.Visible = True
            End If
            ' Looks up an already open workbook by file name; a failed lookup is swallowed,
            ' leaving excelWorkbook Nothing so the file is opened by path below.
            Try
                If excelApp.Workbooks.count > 0 Then
                    excelWorkbook = excelApp.Workbooks(excelFile.Name)
                End If
            Catch ex As Exception
            End Try
            If excelWorkbook Is Nothing Then
                excelWorkbook = excelApp.Workbooks.Open(excelFileVar.GetAsText)
            End If
            If excelWorkbook Is Nothing Then
                message.AddError(2, "Could not open the excel file " & excelFileVar.GetAsText & ". Please close all open excel files and try again!")
                Exit Sub
            End If

            'proceed with all the sheets that have ApLayers defined 
            Dim wsListNode As XmlNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "MapToExcel", "WorkSheets")
            If wsListNode Is Nothing Then
                message.AddError(2, "WorkSheets node is not defined properly under HydroConfig->ProgParams->ApFunctions->MapToExcel!")
                Exit Sub
            End If
            Dim workSheet As Object = Nothing
            For Each wsNode As XmlNode In wsListNode.ChildNodes
                ' Reset on each pass, so a sheet that cannot be found is skipped rather than
                ' overwriting the previous sheet.
                workSheet = Nothing
                Try
                    ' A missing sheet or missing Name attribute throws; the exception is swallowed
                    ' and the sheet is skipped.
                    workSheet = excelWorkbook.Sheets.Item(wsNode.Attributes.GetNamedItem("Name").InnerText)
                    workSheet.Activate()

                Catch ex As Exception

                End Try
                If workSheet IsNot Nothing Then
                    Dim apLayers As ApLayers
                    Dim apLayerNode As XmlNode = wsNode.SelectSingleNode("ApLayers")
                    apLayers = m_apProgMgr.GetApLayers(apLayerNode)
                    For Each apLayer As ApLayer In apLayers.Values
                        Dim table As ITable = Nothing
                        ' Tables are found by layer name first and then by alias name.
                        If apLayer.LayerType = ApLayer.ApLayerType.ApTable Then
                            table = m_gpUtilities.FindMapTable(apLayer.Name)
                            If table Is Nothing Then
                                table = m_gpUtilities.FindMapTable(apLayer.AliasName)
                            End If

                        ElseIf apLayer.LayerType = ApLayer.ApLayerType.ApFeatureLayer Then
                            ' Feature layers are found the same way, and their feature class
                            ' serves as the table whose rows are copied.
                            Dim fLayer As IFeatureLayer = CType(m_gpUtilities.FindMapLayer(apLayer.Name), IFeatureLayer)
                            If fLayer Is Nothing Then
                                fLayer = CType(m_gpUtilities.FindMapLayer(apLayer.AliasName), IFeatureLayer)

                            End If
                            If Not fLayer Is Nothing Then
                                table = fLayer.FeatureClass
                            End If
                        End If
                        If Not table Is Nothing Then
                            Dim tDs As IDataset = table
                            Dim WsAdditionalParam As dCollection = apLayer.GetAdditionalParams
                            Dim RowStart As Integer
                            Dim columnStart As Integer
                            If Not WsAdditionalParam Is Nothing Then
                                ' Only the text after the first "=" in each of the first two ";"
                                ' parts is used, and the keys are ignored. For example, "R=2;C=3"
                                ' writes the dataset's workspace path and name into row 2, column
                                ' 3. The null check is on GetAdditionalParams, but the parsing
                                ' uses the AdditionalParams string.
                                Dim paraList As String() = apLayer.AdditionalParams.Split(";")
                                RowStart = CInt(paraList(0).Split("=")(1))
                                columnStart = CInt(paraList(1).Split("=")(1))
                                workSheet.Cells(RowStart, columnStart) = tDs.Workspace.PathName & "\" & tDs.Name
                            End If
                            ' Unfiltered cursor over every row, non-recycling, so each IRow stays
                            ' valid on its own.
                            feaCursor = table.Search(Nothing, False)
                            Dim fRow As IRow = feaCursor.NextRow
                            ' Offsets each field's configured start row so that successive records
                            ' fill successive rows.
                            Dim rowCounter As Long = 0
                            While Not fRow Is Nothing
                                For Each apField As ApField In apLayer.Fields.Values
                                    Dim fieldParams As dCollection = apField.GetAdditionalParams
                                    If Not fieldParams Is Nothing Then
                                        ' The R value is added as text to the counter, and VB
                                        ' converts it to a number. For example, with R "5", the
                                        ' third record (rowCounter 2) goes to row 7 in column C.
                                        RowStart = rowCounter + fieldParams.GetValueString("R", "")
                                        columnStart = CInt(fieldParams.GetValueString("C", ""))
                                        ' The field index is looked up again for every record.
                                        ' Fields absent from the table, and null values, leave
                                        ' their cells unchanged.
                                        Dim fieldIndex As Integer = table.FindField(apField.Name)
                                        If fieldIndex >= 0 Then
                                            Dim fValue As Object = fRow.Value(fieldIndex)
                                            If Not IsDBNull(fValue) Then
                                                workSheet.Cells(RowStart, columnStart) = fValue
                                            End If
                                        End If
                                    End If
                                Next
                                rowCounter += 1
                                fRow = feaCursor.NextRow
                            End While
                            ' Released here after each layer and set to Nothing, so the Finally
                            ' block does not release it a second time.
                            If Not feaCursor Is Nothing Then
                                Marshal.ReleaseComObject(feaCursor)
                                feaCursor = Nothing
                            End If

                        End If

                    Next

                    'check the RunMacros node
                    Dim runMacroNode As XmlNode = wsNode.SelectSingleNode(".//RunMacros")
                    ' RunMacros is searched anywhere beneath the worksheet node. Each child's text
                    ' is run as a macro name, in document order, after that sheet's layers are
                    ' written.
                    If Not runMacroNode Is Nothing Then
                        For Each macroItem As XmlNode In runMacroNode
                            excelApp.Run(macroItem.InnerText)
                        Next
                    End If

                End If


            Next

            ' Saved once after all sheets are processed. workSheet holds only the last sheet
            ' visited, so that is the only sheet reference released here.
            excelWorkbook.Save()
            If Not workSheet Is Nothing Then
                Marshal.ReleaseComObject(workSheet)
                workSheet = Nothing
            End If
            Marshal.ReleaseComObject(excelWorkbook)
            excelWorkbook = Nothing
            Marshal.ReleaseComObject(excelApp)
            excelApp = Nothing

            Dim outputCompleteParam As IGPParameter
            ' The derived output parameter is read by the index stored in ParameterInfo.
            outputCompleteParam = paramvalues.Element(m_outputCompleteIndex)

            Dim msg As String
            If msg <> "" Then
                outputCompleteParam.Value.SetAsText("False")
                message.AddError(2, msg)
            Else
                outputCompleteParam.Value.SetAsText("True")
            End If

            'record this action with user specified variables
            m_apProgMgr.SetFunctionParam(m_configNodeName, "MapToExcel", "Workbook", excelFileVar.GetAsText)

        Catch ex As Exception
            ' The full exception text is reported as an error; the Excel objects are not released
            ' on this path.
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
        Finally
            ' Releases a cursor still open when an exception stopped the row loop.
            If Not feaCursor Is Nothing Then
                Marshal.ReleaseComObject(feaCursor)
                feaCursor = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' These private IGPFunction_ members forward to the public implementations and carry no
    ''' Implements clause of their own.
    ''' </summary>
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function


    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return Me.ParameterInfo
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Me.DialogCLSID
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String
        Get
            Return Me.DisplayName
        End Get
    End Property

    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Me.Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return Me.FullName
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer
        Get
            Return Me.HelpContext
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String
        Get
            Return Me.HelpFile
        End Get
    End Property

    Private Function IGPFunction_IsLicensed() As Boolean
        Return Me.IsLicensed()
    End Function

    Private ReadOnly Property IGPFunction_MetadataFile() As String
        Get
            Return Me.MetadataFile
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String
        Get
            Return Me.Name
        End Get
    End Property

    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Me.Validate(paramvalues, updateValues, envMgr)
    End Function
End Class
