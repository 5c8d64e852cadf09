Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.PRIREFEN.FendeTo.ApConfigGP
Imports ESRI.PRIREFEN.FendeTo.HMSConfig
Imports ESRI.ArcGIS.Carto
Imports System.Math
Imports System.IO


''' <summary>
''' COM-visible geoprocessing tool. Its IGPFunction2 members are the *1 members below, which
''' forward to the public members of the same name. The GUID identifies the registered class and
''' must stay fixed.
''' </summary>
<Guid("2D754AD4-CDC0-402e-9876-D628A25AFD54")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class GPGenerateDSSFromASCIIGrid : Implements IGPFunction2

#Region "member variables"
'used to execute a geoprocessing function
Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
'used to generate tool dialog
Private m_gpUtilities As IGPUtilities2
'arrary holding the parameter info
Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
'name and path of metadata file associated with the geoprocessing funtion
Private m_metaDataFile As String = "GenerateDSSFromASCIIGrid_geohms.xml"
Private m_helpContextID As Long = 60030018  'help context id
Private m_geohmsConfigFileName As String
Private m_mapElementName As String
Private m_apProgMgr As ApProgworkMgr
Private m_configNodeName As String
Private m_asciiGridIndex, m_dssFileIndex, m_dssPartAIndex, m_dssPartBIndex, m_dssPartCIndex, m_dssPartDIndex, m_dssPartEIndex, m_dssPartFIndex, m_dataUnitIndex, m_dataTypeIndex, m_gridTypeIndex, m_outputCompleteIndex As Integer


#End Region

'Return the name as it appears in a Toolbox dialog
Public ReadOnly Property DisplayName() As String
    Get
        Return "Generate DSS from ASCII Grid"
    End Get
End Property

'Return the full name as it appears in a Model
Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName
    Get
        Dim gpFunctionFactory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS

        ' This string is identical to the one returned by Name; the two are kept the same.
        Return CType(gpFunctionFactory.GetFunctionName("GenerateDSSfromASCIIGrid"), IName)
    End Get

End Property

'Return the default renderer for the output of the geoprocessing function. 
Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
    Return Nothing
End Function

'Return the HelpContext as it appears in a executed GP Function.
Public ReadOnly Property HelpContext() As Integer
    Get
        Return m_helpContextID  'Search for help with this ID
    End Get
End Property

'Return the help file that contains the help context. 
Public ReadOnly Property HelpFile() As String
    Get
        Return "arc_hydro_toolbox.chm"
    End Get
End Property


'Determine whether the given function is licensed. 
Public Function IsLicensed() As Boolean
    Return True
End Function

'Return metadata file associated with the geoprocessing function
Public ReadOnly Property MetadataFile() As String
    Get
        Return m_metaDataFile 'name and path of metadata file associated with the geoprocessing funtion 
    End Get
End Property

'Return the name of the function (this will appear in the ArcToolbox dialog)
'  also functions as the Toolname when scripting
Public ReadOnly Property Name() As String
    Get
        Return "GenerateDSSfromASCIIGrid"
    End Get
End Property

'name of the Dialog to show. 
Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
    Get
        'set to null to use the Standard Tool Dialog
        Return Nothing
    End Get
End Property

'should return the number of parameters required by the function
'Indicates the order in which the parameters should be displayed
Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
    Get

        Try
            If m_gpUtilities Is Nothing Then
                m_gpUtilities = New GPUtilities
            End If
            ' The program manager is looked up again on every call. When the map holds none,
            ' the configuration is loaded from BrinoDor.xml in the application folder.
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_geohmsConfigFileName = ApConfig.AppPath() + "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.Array


            Dim parColor As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
            Dim parColor2 As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3

            parColor = New ESRI.ArcGIS.Geoprocessing.GPParameter
            parColor2 = New ESRI.ArcGIS.Geoprocessing.GPParameter

            Dim inDs As IGPFileDomain = New GPFileDomain
            inDs.AddType("asc")
            parColor = GetGPParameterFile(inDs, "", "in_asciiGrid_file", "Input ASCII Grid File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
            parameters.Add(parColor)
            ' Each index must equal the position at which the parameter is added to the array.
            ' Execute reads values only through these fields, so reordering the Add calls
            ' requires renumbering them.
            m_asciiGridIndex = 0

            Dim dType As String() = New String() {}
            dType = GetListFromGeoHMSConfigXML("ASCIIToDSSParameters", "CValues")
            Dim def_dssPartCDomain As IGPDomain = ReturnStringDomain(dType)
            ' The first configured entry becomes the default. An empty list in the
            ' configuration makes dType(0) throw, and the Catch then returns Nothing for the
            ' whole parameter list.
            parColor = GetGPParameterStringDomain(def_dssPartCDomain, dType(0), "in_dsspartC", "Input DSS Part C", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
            parameters.Add(parColor)
            m_dssPartCIndex = 1

            Dim dUnit As String() = New String() {}
            dUnit = GetListFromGeoHMSConfigXML("ASCIIToDSSParameters", "DUnits")
            Dim def_dssDataUnitDomain As IGPDomain = ReturnStringDomain(dUnit)
            parColor = GetGPParameterStringDomain(def_dssDataUnitDomain, dUnit(0), "in_dssdataunit", "Input DSS Data Unit", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
            parameters.Add(parColor)
            m_dataUnitIndex = 2


            Dim dataType As String() = New String() {}
            dataType = GetListFromGeoHMSConfigXML("ASCIIToDSSParameters", "DTypes")
            Dim def_dssDataTypeDomain As IGPDomain = ReturnStringDomain(dataType)
            parColor = GetGPParameterStringDomain(def_dssDataTypeDomain, dataType(0), "in_dssdatatype", "Input DSS Data Type", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
            parameters.Add(parColor)
            m_dataTypeIndex = 3

            Dim gridType As String() = New String() {}
            gridType = GetListFromGeoHMSConfigXML("ASCIIToDSSParameters", "GRIDTypes")
            Dim def_dssGridTypeDomain As IGPDomain = ReturnStringDomain(gridType)
            parColor = GetGPParameterStringDomain(def_dssGridTypeDomain, gridType(0), "in_dssgridtype", "Input DSS Grid Type", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
            parameters.Add(parColor)
            m_gridTypeIndex = 4

            '-----------------------------------------------------------------------------------------------------------
            Dim outDSS As IGPFileDomain = New GPFileDomain
            outDSS.AddType("dss")
            ' The output file is declared with input direction. A bare file name given here is
            ' later resolved against the raster location in Execute.
            parColor2 = GetGPParameterFile(outDSS, "", "output_dss_file", "Output DSS File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)

            parameters.Add(parColor2)
            m_dssFileIndex = 5

            ' Parts A, B, D, E and F are optional, so each can arrive as an empty string. An
            ' empty part gives an empty slot between slashes in the pathname.
            parColor = GetGPParameterString("", "in_dsspartA", "Input DSS Part A", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
            parameters.Add(parColor)
            m_dssPartAIndex = 6

            parColor = GetGPParameterString("", "in_dsspartB", "Input DSS Part B", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
            parameters.Add(parColor)
            m_dssPartBIndex = 7

            parColor = GetGPParameterString("", "in_dsspartD", "Input DSS Part D", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
            parameters.Add(parColor)
            m_dssPartDIndex = 8

            parColor = GetGPParameterString("", "in_dsspartE", "Input DSS Part E", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
            parameters.Add(parColor)
            m_dssPartEIndex = 9

            parColor = GetGPParameterString("", "in_dsspartF", "Input DSS Part F", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
            parameters.Add(parColor)
            m_dssPartFIndex = 10

            ' This is a derived output with no user input. Execute sets it to True or False
            ' after the converter runs.
            parColor2 = GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
            parameters.Add(parColor2)
            m_outputCompleteIndex = 11

            Return parameters

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Any failure while building parameters returns Nothing. Validate then keeps
            ' m_parameters as Nothing and rebuilds on its next call.
            Return Nothing
        Finally
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Get

End Property

'called after returning from the internal validate routine
Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
    Try
        ' The parameter definitions are built once per instance and reused for every later
        ' validation.
        If m_parameters Is Nothing Then
            m_parameters = Me.ParameterInfo
        End If
        ' Custom updates run before the internal validation, so the messages reflect the
        ' updated values.
        If updateValues = True Then
            Me.UpdateParameters(paramvalues, envMgr)
        End If
        Dim validateMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        Me.UpdateMessages(paramvalues, envMgr, validateMsgs)
        Return validateMsgs
    Catch ex As Exception
        Write2Log(ex.ToString)
        Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
        errMessages.AddError(2, ex.Message)
        Return errMessages
    End Try
End Function

'Called after returning from the internal validate routine. 
'Used for any further parameter validation.
Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

End Sub

'Is called after the geoprocessor has validated the parameters. 
'Can be used to set a custom message or error description if the parameters are not valid
Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
    Dim msgErr As IGPMessage
    Try
        'Only want to set the return message

        msgErr = CType(Messages, IGPMessage)

        ' Only the overall message is checked. The whole message set is cleared for these two
        ' codes, and any other error is returned unchanged.
        If msgErr.IsError() Then
            If (msgErr.ErrorCode = 732) OrElse (msgErr.ErrorCode = 735) Then    ' Tool doesn't take domains or type into account
                Messages.Clear()
            End If
            Exit Sub
        End If
    Catch ex As Exception
        Write2Log(ex.ToString)
    End Try
End Sub

'executes the function logic
Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
    Try
        ' This repeats the lookup from ParameterInfo, because Execute can run without the
        ' dialog having been shown in this session.
        m_apProgMgr = GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
        If (m_apProgMgr Is Nothing) Then
            m_apProgMgr = New ApProgworkMgr
            m_geohmsConfigFileName = ApConfig.AppPath() + "BrinoDor.xml"
            m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
            ' With no program manager in the map, the element name is empty and the raster
            ' location lookup uses that empty name.
            m_mapElementName = ""
        Else
            m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
        End If
        ' Parameters are read by the index fields set in ParameterInfo. That property must
        ' have run on this instance first, because it also creates m_gpUtilities.
        Dim parAsciiGrid As IGPParameter = paramvalues.Element(m_asciiGridIndex)
        Dim inGridValue As IGPValue = m_gpUtilities.UnpackGPValue(parAsciiGrid)
        Dim inAsciiGrid As String = inGridValue.GetAsText()

        Dim parOutDSSFileValue As IGPValue

        Dim parDSSFile As IGPParameter = paramvalues.Element(m_dssFileIndex)
        parOutDSSFileValue = m_gpUtilities.UnpackGPValue(parDSSFile)
        Dim outDSS As String = parOutDSSFileValue.GetAsText()
        ' A value with no backslash is treated as a bare file name and placed in the raster
        ' location of the current map element. For example, "out.dss" with location
        ' "proj\Raster" becomes "proj\Raster\out.dss". The location is read through the shared
        ' ApConfigWork.apProgMgr, not m_apProgMgr.
        If Not outDSS.Contains("\") Then
            Dim dssFilePath As String
            dssFilePath = ApConfigWork.apProgMgr.GetRasterLocation(HMSConfigNodeName, m_mapElementName)
            ' This adds a separator only when one is missing, so "proj\Raster" and
            ' "proj\Raster\" both give a single backslash before the file name.
            dssFilePath = IIf(Right(dssFilePath, 1) = "\", dssFilePath, dssFilePath + "\")
            outDSS = dssFilePath & outDSS
        End If

        Dim parInDSSParameterValue As IGPValue
        Dim parDSSParameter As IGPParameter = paramvalues.Element(m_dssPartAIndex)
        parInDSSParameterValue = m_gpUtilities.UnpackGPValue(parDSSParameter)
        Dim inDSSPartA As String = parInDSSParameterValue.GetAsText()

        parDSSParameter = paramvalues.Element(m_dssPartBIndex)
        parInDSSParameterValue = m_gpUtilities.UnpackGPValue(parDSSParameter)
        Dim inDSSPartB As String = parInDSSParameterValue.GetAsText()

        parDSSParameter = paramvalues.Element(m_dssPartCIndex)
        parInDSSParameterValue = m_gpUtilities.UnpackGPValue(parDSSParameter)
        Dim inDSSPartC As String = parInDSSParameterValue.GetAsText()

        parDSSParameter = paramvalues.Element(m_dssPartDIndex)
        parInDSSParameterValue = m_gpUtilities.UnpackGPValue(parDSSParameter)
        Dim inDSSPartD As String = parInDSSParameterValue.GetAsText()

        parDSSParameter = paramvalues.Element(m_dssPartEIndex)
        parInDSSParameterValue = m_gpUtilities.UnpackGPValue(parDSSParameter)
        Dim inDSSPartE As String = parInDSSParameterValue.GetAsText()

        parDSSParameter = paramvalues.Element(m_dssPartFIndex)
        parInDSSParameterValue = m_gpUtilities.UnpackGPValue(parDSSParameter)
        Dim inDSSPartF As String = parInDSSParameterValue.GetAsText()

        Dim parDSSDataUnit As IGPParameter = paramvalues.Element(m_dataUnitIndex)
        Dim inDataUnitValue As IGPValue = m_gpUtilities.UnpackGPValue(parDSSDataUnit)
        Dim inDssDataUnit As String = inDataUnitValue.GetAsText()

        Dim parDSSDataType As IGPParameter = paramvalues.Element(m_dataTypeIndex)
        Dim inDataTypeValue As IGPValue = m_gpUtilities.UnpackGPValue(parDSSDataType)
        Dim inDssDataType As String = inDataTypeValue.GetAsText()

        Dim parGridType As IGPParameter = paramvalues.Element(m_gridTypeIndex)
        Dim gridTypeValue As IGPValue = m_gpUtilities.UnpackGPValue(parGridType)
        Dim inGridType As String = gridTypeValue.GetAsText()


        Dim exMessage As String = ""
        ' Launch errors come back through exMessage instead of being thrown.
        Ascii2GridExeute(inAsciiGrid, outDSS, inDSSPartA, inDSSPartB, inDSSPartC, inDSSPartD, inDSSPartE, inDSSPartF, inDssDataUnit, inDssDataType, inGridType, exMessage)

        Dim boolPar As IGPParameter = paramvalues.Element(m_outputCompleteIndex)
        ' An empty exMessage is the only signal of success. Any text marks the derived output
        ' False and is reported as error code 2.
        If (Not (exMessage = "")) Then
            boolPar.Value.SetAsText("False")
            message.AddError(2, exMessage)
        Else
            boolPar.Value.SetAsText("True")
        End If

    Catch ex As Exception
        Write2Log(ex.ToString)
        message.AddError(2, ex.ToString)
    End Try

End Sub

#Region "IGPFunction members"


'Return the default renderer for the output of the geoprocessing function. 
Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
    Return Nothing
End Function


'should return the number of parameters required by the function
'Indicates the order in which the parameters should be displayed
Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction2.ParameterInfo
    Get
        Return Me.ParameterInfo
    End Get
End Property


'name of the Dialog to show. 
Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction2.DialogCLSID
    Get
        Return Me.DialogCLSID
    End Get
End Property

'Return the name as it appears in a Toolbox dialog
Public ReadOnly Property DisplayName1() As String Implements IGPFunction2.DisplayName
    Get
        Return Me.DisplayName
    End Get
End Property

'executes the function logic
Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.Execute
    Me.Execute(paramvalues, trackcancel, envMgr, message)
End Sub
'Return the full name as it appears in a Model
Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction2.FullName
    Get
        Return Me.FullName
    End Get
End Property

'Return the HelpContext as it appears in a executed GP Function.
Public ReadOnly Property HelpContext1() As Integer Implements IGPFunction2.HelpContext
    Get
        Return Me.HelpContext
    End Get
End Property

'Return the help file that contains the help context. 
Public ReadOnly Property HelpFile1() As String Implements IGPFunction2.HelpFile
    Get
        Return Me.HelpFile
    End Get
End Property

'Determine whether the given function is licensed. 
Public Function IsLicensed1() As Boolean Implements IGPFunction2.IsLicensed
    Return Me.IsLicensed
End Function

'Return metadata file associated with the geoprocessing function
Public ReadOnly Property MetadataFile1() As String Implements IGPFunction2.MetadataFile
    Get
        Return Me.MetadataFile
    End Get
End Property

'Return the name of the function (this will appear in the ArcToolbox dialog)
'  also functions as the Toolname when scripting
Public ReadOnly Property Name1() As String Implements IGPFunction2.Name
    Get
        Return Me.Name
    End Get
End Property

'called after returning from the internal validate routine
Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction2.Validate
    Return Me.Validate(paramvalues, updateValues, envMgr)
End Function

#End Region

#Region "method used in excuete method"

Private Function GetListFromGeoHMSConfigXML(ByVal functionName As String, ByVal paramName As String) As String()
    Dim inListNodes As XmlNode
    Dim inListNode As XmlNode

    Dim inListStr As String
    Dim i As Integer
    Dim inList As String() = New String() {}
    ' If the node lookup yields Nothing, the Count access below throws to the caller.
    inListNodes = ApConfigWork.apProgMgr.GetFunctionParamNode(HMSConfigNodeName, functionName, paramName)
    ' Zero child nodes give an empty array. Each child's value is the InnerXml of its first
    ' attribute, in document order. A child with no attributes throws, and there is no handler
    ' here, so the exception reaches the caller.
    ReDim inList(inListNodes.ChildNodes.Count - 1)
    For i = 0 To inListNodes.ChildNodes.Count - 1
        inListNode = inListNodes.ChildNodes.Item(i)
        inListStr = inListNode.Attributes(0).InnerXml
        inList.SetValue(inListStr, i)
    Next


    Return inList
End Function

'removes double quotes so that a value cannot break out of its quoted argument
Private Function StripQuotes(ByVal value As String) As String
    If value Is Nothing Then Return value
    ' A Nothing value is returned unchanged, and concatenating it yields an empty segment. For
    ' example, ab"c becomes abc.
    Return value.Replace("""", "")
End Function

Private Sub Ascii2GridExeute(ByVal asciiGrid As String, _
                ByVal dssFile As String, ByVal dssA As String, ByVal dssB As String, _
                ByVal dssC As String, ByVal dssD As String, ByVal dssE As String, ByVal dssF As String, _
                ByVal dataUnit As String, ByVal dataType As String, ByVal gridType As String, _
                        ByRef exMessage As String)

    Try
        Dim execText As String
        ' The argument string is INPUT="..." DSSFILE="..." PATHNAME="/A/B/C/D/E/F/", followed
        ' by DTYPE, DUNIT and GRIDTYPE. Every value is passed through StripQuotes, so none can
        ' close its own quoted argument early.
        execText = "INPUT=""" & StripQuotes(asciiGrid) & """"
        execText = execText & " DSSFILE=""" & StripQuotes(dssFile) & """"
        execText = execText & " PATHNAME=""" & "/" & StripQuotes(dssA) & "/"
        execText = execText & StripQuotes(dssB) & "/"
        execText = execText & StripQuotes(dssC) & "/"
        execText = execText & StripQuotes(dssD) & "/"
        Dim outCD As Date
        ' Part E is blanked when the data type is exactly "INST-VAL" (case-sensitive). For any
        ' other type it is also blanked unless HMSConfig.IsDate accepts it under the pattern
        ' ddMMMyyyy:HHmm. Either way the path keeps all six slots, e.g. A1, B1, C1, D1, a
        ' rejected E and F1 give PATHNAME="/A1/B1/C1/D1//F1/".
        If (dataType = "INST-VAL") Then
            dssE = ""
        ElseIf (Not HMSConfig.IsDate(dssE, "ddMMMyyyy:HHmm", outCD)) Then
            dssE = ""
        End If
        execText = execText & StripQuotes(dssE) & "/"
        ' The trailing slash after part F comes before the closing quote, so the quoted
        ' pathname always ends in "/".
        execText = execText & StripQuotes(dssF) & "/"""

        ' An optional key is left out entirely when its value is empty, rather than being
        ' passed as an empty quoted string.
        If (Not (dataType = "")) Then execText = execText & " DTYPE=""" & StripQuotes(dataType) & """"
        If (Not (dataUnit = "")) Then execText = execText & " DUNIT=""" & StripQuotes(dataUnit) & """"
        If (Not (gridType = "")) Then execText = execText & " GRIDTYPE=""" & StripQuotes(gridType) & """"

        Using asc2dssGridProcess As Process = New Process
        ' The converter is expected next to the application, and it runs with that folder as
        ' its working directory.
        asc2dssGridProcess.StartInfo.FileName = ApConfig.AppPath() + "asc2dssGrid.exe"
        asc2dssGridProcess.StartInfo.Arguments = execText
        asc2dssGridProcess.StartInfo.WorkingDirectory = ApConfig.AppPath()
        ' Start launches the converter and the call then waits for it to exit. exMessage
        ' stays empty unless the launch throws or the converter returns a nonzero exit code.
        Dim blnStarted As Boolean = asc2dssGridProcess.Start()
        asc2dssGridProcess.WaitForExit()
        If (asc2dssGridProcess.ExitCode <> 0) Then exMessage = "asc2dssGrid.exe exited with code " & asc2dssGridProcess.ExitCode.ToString()
        End Using
    Catch ex As Exception
        exMessage = (ex.ToString)
    End Try

End Sub

#End Region
End Class
