' Reads cell values from an Excel workbook back into map tables and feature classes, then runs
' configured models whose arguments come from sheet cells. The geoprocessing framework calls
' ParameterInfo first, which defines the input file and output flag, creates the utilities object
' and finds or loads the program manager and config node. Validate and Execute rely on that state.
' Execute attaches to an Excel instance already showing the file or starts one, opens the
' workbook, and walks the worksheet definitions from the XML config. For each sheet it optionally
' copies cells into matching layer rows, then gathers cells into a model's argument list and runs
' it, and it can finish by running MapToExcel_archydro on the same file.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports System.Xml
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.WshpTools
Imports System.IO
Imports ESRI.PRIREFEN.ApUniqueIDMgr


Public Class AHExcelToMap
    Implements IGPFunction2


    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter definitions cached by Validate on its first call, taken from ParameterInfo.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "ExcelToMap_archydro.xml"
    Private m_helpContextID As Long = 60070004

    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Config node name returned by LoadXml; Nothing until the config has been loaded, and passed
    ''' back to GetProgMgrInMap on later calls.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions in the parameter array set by ParameterInfo; Execute reads the input path at
    ''' m_inputExcelIndex, so these must match the order in which parameters are added.
    ''' </summary>
    Private m_inputExcelIndex As Integer
    Private m_outputCompleteIndex As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Name = "ExcelToMap"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            DisplayName = "Excel to Map"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim pFuncFactory As IGPFunctionFactory = New AHGPFunctionFactory

            ' Asks the toolbox factory for the name object using the same string that Name
            ' returns.
            FullName = pFuncFactory.GetFunctionName("ExcelToMap")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed

        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' m_gpUtilities is created only here; Validate and Execute call it without a null
                ' check, so ParameterInfo must have run first.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                'get the progworkmanager
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    'load a config node
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a map-bound manager the project name is taken from the map element
                    ' instead.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'prepare parameters
                Dim pParameters As IArray = New ArrayClass
                Dim pGPparam As IGPParameterEdit3
                Dim param As IGPParameterEdit3

                'input excel file
                pGPparam = New GPParameterClass
                ' The file domain limits the input to xlsm and xls files.
                Dim pGPFileDomian As IGPFileDomain = New GPFileDomainClass
                pGPFileDomian.AddType("xlsm")
                pGPFileDomian.AddType("xls")
                pGPparam = ApConfigGP.GetGPParameterFile(pGPFileDomian, "", "input_excel_file", "Input Excel File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pGPparam)
                m_inputExcelIndex = 0


                param = New GPParameterClass
                ' Derived boolean output with default False, added second so it sits at index 1.
                param = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                pParameters.Add(param)
                m_outputCompleteIndex = 1

                ParameterInfo = pParameters

            Catch ex As Exception
                ' On failure the error is logged and the property returns Nothing, since its value
                ' is assigned only after both parameters are built.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a collection and waits for finalizers after every call, so wrappers
                ' created here are finalized before returning.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

        Try
            ' Lazy fill on the first call; this is also what creates m_gpUtilities before
            ' InternalValidate uses it.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            'Call the update methods
            If (updateValues = True) Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' Framework validation of the values against the cached definitions; its messages pass
            ' through UpdateMessages and are returned.
            Dim pInitMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, pInitMessages)
            Validate = pInitMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim pErrMessages As IGPMessages = New GPMessagesClass
            ' Any exception becomes a single error message with code 2 instead of propagating to
            ' the framework.
            pErrMessages.AddError(2, ex.ToString)
            Validate = pErrMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Stops when framework validation already reported an error; no further checks are
            ' made in either case.
            If Messages.IsError Then
                Exit Sub
            Else

            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        ' Declared outside the Try so the Finally block can release whichever COM objects were
        ' obtained before a failure.
        Dim pCur As ICursor = Nothing
        Dim xlApplica As Object = Nothing
        Dim xlWorkBook As Object = Nothing
        Dim xSheets As Object = Nothing

        Try
            'get the progworkmanager
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                'load a config node
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim iDebugLevel As Integer = ApConfigBasic.ProgDebugLevel


            Dim pGPParam As IGPParameter = paramvalues.Element(m_inputExcelIndex)
            Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim excelFile As System.IO.FileInfo = New FileInfo(pGPValue.GetAsText)
            ' Process names are given without extension; every running Excel instance is checked
            ' because, as noted below, the file may sit in any of them.
            Dim pProcs() As Process = System.Diagnostics.Process.GetProcessesByName("excel")
            Dim iProc As Integer
            xlApplica = Nothing
            'IMPORTANT: excel application object are created for each exel file, so there are more than one excel application opened even if an open file are closed manually
            For iProc = 0 To pProcs.Length - 1
                ' A main window title containing the file name marks the instance holding the
                ' workbook; an exited process is killed, otherwise its window is brought forward
                ' and GetObject on the full path returns the open workbook, whose Application is
                ' reused.
                If pProcs(iProc).MainWindowTitle.Contains(excelFile.Name) Then
                    If pProcs(iProc).HasExited Then
                        pProcs(iProc).Kill()
                    Else
                        AppActivate(pProcs(iProc).Id)

                        Try
                            'if this does not generate an exception, then we can use the opened file.
                            xlApplica = GetObject(pGPValue.GetAsText).Application
                            Exit For
                        Catch ex As Exception
                            ' If the file shows in Excel but cannot be bound, the tool stops
                            ' rather than open a second copy.
                            message.AddError(2, "Could not open the excel file " & pGPValue.GetAsText & ". Please close all open excel files and try again!")
                            Exit Sub
                        End Try
                    End If

                End If
            Next
            ' No instance had the file, so a new Excel application is started.
            If xlApplica Is Nothing Then
                xlApplica = CreateObject("Excel.Application")
            End If

            If xlApplica Is Nothing Then
                message.AddError(2, "Could not start microsoft excel. Please close all open excel files and try again!")
                Exit Sub
            End If

            If (xlApplica.Visible = False) Then
                xlApplica.Visible = True
            End If

            xlWorkBook = Nothing
            Try
                ' Looks the workbook up by file name among those already open; the lookup throws
                ' when absent, and the empty Catch lets the code fall through to opening it from
                ' the full path.
                If xlApplica.Workbooks.count > 0 Then
                    xlWorkBook = xlApplica.Workbooks(excelFile.Name)
                End If
            Catch ex As Exception

            End Try
            If xlWorkBook Is Nothing Then
                xlWorkBook = xlApplica.Workbooks.Open(pGPValue.GetAsText)
            End If

            If (xlWorkBook Is Nothing) Then
                message.AddError(2, "Could not open the excel file " & pGPValue.GetAsText & ". Please close all open excel files and try again!")
                Exit Sub
            End If

            'retrieve the excel sheets info from the xml config node
            Dim pVarArray As IVariantArray = New VarArray
            Dim pGeoProcReadExcel As New GeoProcessorClass
            pGeoProcReadExcel.OverwriteOutput = True

            xSheets = Nothing
            ' Sheet definitions are read from the MapToExcel function entry; each child names one
            ' worksheet by its Name attribute.
            Dim xWorkSheets As XmlNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "MapToExcel", "WorkSheets", "", "")
            If xWorkSheets Is Nothing Then
                message.AddError(2, "WorkSheets node is not defined properly under HydroConfig->ProgParams->ApFunctions->MapToExcel!")
                Exit Sub
            End If

            For Each xSheet As XmlNode In xWorkSheets.ChildNodes
                ' The previous sheet is released before the next lookup; a sheet missing from the
                ' workbook leaves xSheets Nothing, and the whole entry, import and model alike, is
                ' skipped.
                If xSheets IsNot Nothing Then Marshal.ReleaseComObject(xSheets)
                xSheets = Nothing
                Try
                    xSheets = xlWorkBook.Sheets.Item(xSheet.Attributes.GetNamedItem("Name").InnerText)
                    xSheets.Activate()
                Catch ex As Exception

                End Try

                If xSheets IsNot Nothing Then

                    'import the data stored info _cn table
                    Dim xImportNode As XmlNode = xSheet.SelectSingleNode(".//ImportExcelData")
                    ' Import runs only when the sheet's ImportExcelData text is exactly True; any
                    ' other value goes straight to the model step.
                    If xImportNode IsNot Nothing AndAlso xImportNode.InnerText = "True" Then
                        Dim xApLayers As XmlNode = xSheet.SelectSingleNode("ApLayers")
                        ' Layers are keyed by TagName; each is matched to a map table, or to a
                        ' feature layer's feature class, by name and then by alias.
                        Dim pApLayers As ApLayers = m_apProgMgr.GetApLayers(xApLayers, "TagName")
                        message.AddMessage("Importing data from Excel...")
                        For Each pApLayer As ApLayer In pApLayers.Values

                            'find the corresponding map layer or table
                            Dim pTable As ITable = Nothing
                            If pApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                                pTable = m_gpUtilities.FindMapTable(pApLayer.Name)
                                If pTable Is Nothing Then pTable = m_gpUtilities.FindMapTable(pApLayer.AliasName)
                            ElseIf pApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                                Dim pFlayer As IFeatureLayer = m_gpUtilities.FindMapLayer(pApLayer.Name)
                                If pFlayer Is Nothing Then pFlayer = m_gpUtilities.FindMapLayer(pApLayer.AliasName)
                                If pFlayer IsNot Nothing Then
                                    pTable = pFlayer.FeatureClass
                                End If
                            End If

                            If pTable IsNot Nothing Then
                                ' Unfiltered, non-recycling cursor over all rows; cursor order
                                ' decides which spreadsheet row each record takes.
                                pCur = pTable.Search(Nothing, False)

                                Dim pRow As IRow = pCur.NextRow

                                Dim iRecCount As Long = 0


                                ' All writes for this table happen inside an edit session opened
                                ' here and closed after the loop.
                                m_gpUtilities.SetupEditSession(pTable)
                                Do Until pRow Is Nothing
                                    Dim index As Integer
                                    Dim xCell As Object


                                    Dim value As Object
                                    Dim r As Integer
                                    Dim c As Integer

                                    For Each lyrField As ApField In pApLayer.Fields.Values

                                        ' Fields not found (FindField gives -1), the field at
                                        ' position 0 and non-editable fields are skipped.
                                        index = pTable.FindField(lyrField.Name)
                                        If index > 0 AndAlso pTable.Fields.Field(index).Editable = True Then
                                            ' The field's extra parameters are parsed as
                                            ' name=value pairs split by semicolons; R is the sheet
                                            ' row of the first record and C its column.
                                            Dim rowColParams As dCollection = lyrField.GetAdditionalParams("", ";", "=", False)
                                            If rowColParams IsNot Nothing Then


                                                ' The row advances with the record count: with R=5
                                                ' and C=3 the first record reads cell (5,3), the
                                                ' second (6,3), the tenth (14,3).
                                                r = iRecCount + rowColParams.GetValueString("R", "")
                                                c = rowColParams.GetValueString("C", "")
                                                xCell = xSheets.Cells(r, c)
                                                value = xCell
                                                ' A field is written only when its cell holds a value.
                                                ' An empty cell leaves the field as it is.
                                                If value.Value IsNot Nothing AndAlso Not IsDBNull(value.Value) Then
                                                    pRow.Value(index) = value.Value
                                                    ' Each written field is stored at once, so a row
                                                    ' with three filled cells is stored three times.
                                                    pRow.Store()
                                                End If
                                            End If
                                        End If
                                    Next

                                    iRecCount += 1
                                    ' After every 500th row (500, 1000 and so on) the edit session
                                    ' is closed and reopened on the same table.
                                    If iRecCount Mod 500 = 0 Then
                                        m_gpUtilities.CleanupEditSession(False)
                                        m_gpUtilities.SetupEditSession(pTable)
                                    End If
                                    pRow = pCur.NextRow
                                Loop
                                ' The cursor is released per table, so the Finally block only
                                ' deals with one left open by an exception.
                                If pCur IsNot Nothing Then
                                    Marshal.ReleaseComObject(pCur)
                                    pCur = Nothing
                                End If
                                m_gpUtilities.CleanupEditSession(False)
                            End If

                        Next
                    End If

                    'next update the model parameter. xSheets are remembered and activated at diff locations
                    Dim xModelParams As XmlNode = xSheet.SelectSingleNode(".//ModelParameters")
                    pVarArray = New VarArray
                    For Each xModelParam As XmlNode In xModelParams
                        Dim params As String() = xModelParam.InnerText.Split(";")
                        Dim firstpara As String() = params(0).Split("=")
                        Dim secondpara As String() = params(1).Split("=")
                        Dim r As Integer = CInt(firstpara(1))
                        Dim c As Integer = CInt(secondpara(1))
                        Dim xCell As Object = xSheets.Cells(r, c)
                        Dim value As Object = xCell.value
                        pVarArray.Add(value)
                    Next

                    ' The model to run is named by the ModelName attribute on the ModelParameters
                    ' node.
                    Dim modelFN As String = xModelParams.Attributes.GetNamedItem("ModelName").Value

                    Try
                        message.AddMessage("Running model using parameters from Excel...")
                        ' A failing model stops the tool with its error, and later sheets are not
                        ' processed.
                        pGeoProcReadExcel.Execute(modelFN, pVarArray, Nothing)
                    Catch ex As Exception
                        message.AddError(2, ex.ToString)
                        Exit Sub
                    End Try
                End If

            Next
            ' Releases the last sheet, which the loop keeps until the next lookup.
            If xSheets IsNot Nothing Then
                Marshal.ReleaseComObject(xSheets)
                xSheets = Nothing
            End If

            ' Workbook and application references are dropped before MapToExcel runs on the same
            ' file path.
            Marshal.ReleaseComObject(xlWorkBook)
            xlWorkBook = Nothing
            Marshal.ReleaseComObject(xlApplica)
            xlApplica = Nothing



            'update the excel file again. Run MapToExcel GP tool
            Dim xNode As XmlNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "MapToExcel", "RunMapToExcelGP", "", "")
            ' When RunMapToExcelGP is exactly True, MapToExcel_archydro is run with the input path
            ' as its only argument.
            If xNode IsNot Nothing AndAlso xNode.InnerText = "True" Then

                pVarArray = New VarArray
                pVarArray.Add(pGPValue.GetAsText)
                Try
                    message.AddMessage("Running MapToExcel to update Excel...")
                    pGeoProcReadExcel.Execute("MapToExcel_archydro", pVarArray, Nothing)
                Catch ex As Exception
                    message.AddError(2, ex.ToString)
                    Exit Sub
                End Try
            End If

        Catch ex As Exception
            ' Any unexpected failure is both logged and reported as error code 2.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        Finally
            ' Each reference is released only if still held; the normal path sets them to Nothing
            ' after release, so nothing is released twice.
            If pCur IsNot Nothing Then
                Marshal.ReleaseComObject(pCur)
                pCur = Nothing
            End If
            If xSheets IsNot Nothing Then
                Marshal.ReleaseComObject(xSheets)
                xSheets = Nothing
            End If
            If xlWorkBook IsNot Nothing Then
                Marshal.ReleaseComObject(xlWorkBook)
                xlWorkBook = Nothing
            End If
            If xlApplica IsNot Nothing Then
                Marshal.ReleaseComObject(xlApplica)
                xlApplica = Nothing
            End If
        End Try
    End Sub

End Class
