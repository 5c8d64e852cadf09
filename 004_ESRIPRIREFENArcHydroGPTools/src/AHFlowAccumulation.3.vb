' Wraps the Spatial Analyst FlowAccumulation tool as a geoprocessing function tied to an Arc Hydro
' project configuration. ParameterInfo reads the "ahdocument" and "ahprojectname" environment
' values and loads the project XML. It then builds one input parameter for the flow direction
' raster and one output parameter for the accumulation raster, from the configured "FlowDirGrid"
' and "FlowAccGrid" layers. Validate and Execute both refill the input from the "FlowDirGrid"
' layer when its validation fails, then validate again. Execute runs the tool through the shared
' GeoProcessor and writes both layers back into the configuration node, which it saves to the
' document file. Validate and Execute depend on the manager, node name and project name that
' ParameterInfo stores in fields, so ParameterInfo must run first.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ArcHydroGPTools.AHGPCore
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

Imports ApFramework9

''' <summary>
''' The three ComClass GUIDs are the class, interface and event IDs; the first repeats the Guid
''' attribute. With ClassInterfaceType.None no class interface is generated, so clients reach the
''' object through IGPFunction.
''' </summary>
<ComClass("3dd09737-7d1a-497f-a694-b7e32cd26a91", "3db7db3a-91c8-4657-aa0a-e3e39cdd3ab0", "eec16877-57f2-4c69-91cf-d774b398e899")> _
<Guid("3dd09737-7d1a-497f-a694-b7e32cd26a91")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHFlowAccumulation")> _
Public Class AHFlowAccumulation
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

#Region "Member Variables"
    ''' <summary>
    ''' Used for every validation pass, for packing and unpacking parameter values, and for the
    ''' existence check and delete before writing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
    ''' <summary>
    ''' Supplies the Arc Hydro environment values and runs the wrapped tool; Execute changes its
    ''' AddOutputsToMap setting only for the duration of the tool call.
    ''' </summary>
    Private m_geoProcessor As IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate call and reused by later Validate calls and
    ''' by Execute.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "FlowAccumulation_archydro.xml"
    ''' <summary>
    ''' Loaded from the Arc Hydro document by ParameterInfo and reloaded in Execute; all layer
    ''' lookups and the final save go through it.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Node name returned by LoadXml; it identifies the configuration section that layer lookups
    ''' read and that Execute saves back to the file.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Stored as Long but returned through HelpContext with CInt, so it must stay within Integer
    ''' range.
    ''' </summary>
    Private m_helpContextID As Long = 60030009
    Private m_ahdName As String
    Private m_ahProjName As String
#End Region

#Region "AH General Properties"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "FlowAccumulation"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Flow Accumulation"

        End Get
    End Property


    ''' <summary>
    ''' Resolved through the function factory under "FlowAccumulation", the same string that Name
    ''' returns, so the two must be changed together.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory = _
                New AHGPFunctionFactory
            Return CType(factory.GetFunctionName("FlowAccumulation"), IName)
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is provided for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile

        Get

            Return "Arc_Hydro_toc.chm"

        End Get

    End Property

    ''' <summary>
    ''' Always reports licensed; no license check is made here before the Spatial Analyst tool is
    ''' called.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Nothing leaves the default geoprocessing dialog in use.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property


#Region "AH Parameter Info"
    ''' <summary>
    ''' Each read reloads the configuration and rebuilds the parameter array, overwriting the shared
    ''' manager and node fields. The input parameter gets no default name, while the output takes
    ''' the layer name that GetApLayer returns by reference. Any exception makes the property return
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo

        Get
            Try
                m_ahdName = CStr(m_geoProcessor.GetEnvironmentValue("ahdocument"))
                m_ahProjName = CStr(m_geoProcessor.GetEnvironmentValue("ahprojectname"))
                ' The name returned here replaces the environment value and is the one loaded
                ' next.
                m_ahdName = AHGPCore.ApConfigGP.CheckAndCreateAHD(m_ahdName)

                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim outputLayerName As String
                Dim inputParam As IGPParameterEdit
                Dim outputParam As IGPParameterEdit

                Dim projectGroupLayer As ApLayer = AHGPCore.ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                                                                  m_ahProjName, "FlowDirGrid", outputLayerName)

                inputParam = AHGPCore.ApConfigGP.GetGPParameterFromApLayer("", projectGroupLayer, _
                                                    "in_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(inputParam)

                projectGroupLayer = AHGPCore.ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                                                                  m_ahProjName, "FlowAccGrid", outputLayerName)

                outputParam = AHGPCore.ApConfigGP.GetGPParameterFromApLayer(outputLayerName, projectGroupLayer, _
                                                            "out_flow_accumulation_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(outputParam)

                Return parameterArray

            Catch ex As Exception
                ' If an exception occurs, return Nothing
                Return Nothing

            End Try

        End Get

    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                             ByVal updateValues As Boolean, _
                             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
            As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        'set the default values and return messages
        If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
        If m_gpUtilities Is Nothing Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities

        Dim returnMessages As IGPMessages = m_gpUtilities.InternalValidate( _
                                m_parameters, paramvalues, updateValues, True, envMgr)

        'only fill out the flow direction grid if required
        Dim returnMessage As IGPMessage = returnMessages.GetMessage(0)

        Dim setMapParam As Boolean
        ' An invalid input is replaced by the value built from the configured "FlowDirGrid" layer,
        ' overwriting what the user entered.
        If returnMessage.IsError() Then
            Dim flowDirParam As IGPParameter = paramvalues.Element(0)
            Dim flowDirValue As IGPValue = m_gpUtilities.UnpackGPValue(flowDirParam)
            Dim outLayerName As String
            Dim apLayer As ApFramework9.ApLayer = AHGPCore.ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", outLayerName)
            Dim outputLyID As IGPValue = AHGPCore.ApConfigGP.GPValueFromApLayer(outLayerName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(outputLyID, flowDirParam)
            setMapParam = True

        End If

        ' Validation runs again so the returned messages describe the filled-in value rather than
        ' the rejected one.
        If setMapParam = True Then
            returnMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        End If

        ''construct the output values from the input parameter
        If returnMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then

            ' Only when no parameter is in error is the output updated from the input's
            ' properties; an empty input leaves the output untouched.
            Dim param1 As IGPParameter = paramvalues.Element(0)
            Dim value1 As IGPValue = m_gpUtilities.UnpackGPValue(param1)
            If Not value1.IsEmpty Then
                Dim param2 As IGPParameter = paramvalues.Element(1)
                Dim outValue As IGPValue = m_gpUtilities.UnpackGPValue(param2)
                AHGPCore.ApConfigGP.UpdateOutputProperties(envMgr, value1, outValue)
                m_gpUtilities.PackGPValue(outValue, param2)
            End If
        End If

        Return returnMessages

    End Function

#End Region

    ''' <summary>
    ''' Runs as a series of steps: validate; fall back to the configured input; check each
    ''' parameter; open the input raster; build the tool arguments; optionally delete the old
    ''' output; run the tool; record the layers in the project file.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                       ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                       ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) _
            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute


        Try


            ' Values are not updated during this pass; the messages are only used to decide on the
            ' fallback below.
            Dim resultMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim element As IGPMessage
            Dim errorExists As Boolean
            ' At this point the flag only means "validate again"; it is reset before the
            ' per-parameter checks.
            If (resultMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then errorExists = True

            'check to construct the input parameter
            element = resultMessages.GetMessage(0)

            ' Same fallback as in Validate; it uses the manager and node already loaded by
            ' ParameterInfo, since the reload happens further down.
            If element.IsError Then

                Dim param1 As IGPParameter = paramvalues.Element(0)
                Dim value1 As IGPValue = m_gpUtilities.UnpackGPValue(param1)
                Dim outLayerName As String
                Dim apLayer As ApFramework9.ApLayer = AHGPCore.ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", outLayerName)
                Dim outputLyID As IGPValue = AHGPCore.ApConfigGP.GPValueFromApLayer(outLayerName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(outputLyID, param1)

                errorExists = True

            End If

            If errorExists Then resultMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)


            'check the necessary parameters
            errorExists = False
            ' Messages 0 and 1 map to the input and output parameters; both are checked before
            ' returning so every problem is reported.
            element = resultMessages.GetMessage(0)
            If element.IsError Then
                errorExists = True

                message.AddError(2, "in_flow_direction_raster not defined properly.")

            End If

            element = resultMessages.GetMessage(1)
            If element.IsError Then
                errorExists = True

                message.AddError(2, "out_flow_accumulation_raster not defined properly.")

            End If

            If errorExists Then
                Return
            End If


            'get parameters, populate esriValue Array, create the output(add to the mxdoc and into xml)
            Dim projectParam As IGPParameter = paramvalues.Element(0)
            Dim projectValue As IGPValue = m_gpUtilities.UnpackGPValue(projectParam)
            Dim outputParam As IGPParameter = paramvalues.Element(1)
            Dim gpOutValueName As IGPValue = m_gpUtilities.UnpackGPValue(outputParam)

            Dim rasterDS As IRaster
            Dim rasterdataSet As IGeoDataset

            '''open the flow direction grid
            rasterDS = m_gpUtilities.DecodeRaster(projectValue)

            ' A value that cannot be decoded as a raster stops execution with an error instead of
            ' reaching the tool.
            If rasterDS Is Nothing Then
                message.AddError(2, "Could not open flowDir dataset.")
                Return
            End If

            rasterdataSet = rasterDS

            ' The configuration is reloaded so the save at the end targets the current document
            ' and project. Unlike ParameterInfo, this path does not pass the name through
            ' CheckAndCreateAHD.
            m_ahdName = CStr(m_geoProcessor.GetEnvironmentValue("ahdocument"))
            m_ahProjName = CStr(m_geoProcessor.GetEnvironmentValue("ahprojectname"))
            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Dim projectWsPath As String = m_apProgMgr.GetRasterLocation(m_configNodeName, m_ahProjName)
            Dim ouputPath As String
            Dim pathWOExt As String

            ' Fills ouputPath and pathWOExt by reference from the output value and the project
            ' raster workspace.
            ApConfigGP.GetOutputDataPathAndNameFromGPValue(gpOutValueName, ouputPath, pathWOExt, projectWsPath)
            ' The arguments follow the FlowAccumulation tool's order: input flow direction raster,
            ' output raster, an empty weight raster meaning no weighting, and FLOAT output type.
            Dim varArray As IVariantArray = New VarArray
            varArray.Add(projectValue.GetAsText)

            ' For example, a folder of "D:\hydro" and a name of "fac" give "D:\hydro\fac", while
            ' an empty folder passes "fac" alone.
            If ouputPath = "" Then
                varArray.Add(pathWOExt)
            Else
                varArray.Add(ouputPath & "\" & pathWOExt)
            End If

            varArray.Add("")
            varArray.Add("FLOAT")

            ''delete before write
            Dim overwrite As Boolean = m_geoProcessor.OverwriteOutput

            ' The existing output is deleted only when overwrite is enabled; otherwise it is left
            ' in place for the tool to handle.
            If overwrite Then
                If m_gpUtilities.Exists(gpOutValueName) Then
                    m_gpUtilities.Delete(gpOutValueName)
                End If
            End If


            ' Outputs are forced onto the map for this call, and the Finally block restores the
            ' user's setting even if the tool throws.
            Dim orgAddOutput As Boolean = m_geoProcessor.AddOutputsToMap
            m_geoProcessor.AddOutputsToMap = True

            Try
                m_geoProcessor.Execute("FlowAccumulation_sa", varArray, trackcancel)
            Finally
                m_geoProcessor.AddOutputsToMap = orgAddOutput
            End Try

            '''''save config node
            If Not m_ahdName = "" Then
                ' Both layers are recorded only when a document name exists. The output parameter
                ' text is set to the same full path passed to the tool before the node is written
                ' back to the file.
                AHGPCore.ApConfigGP.UpdateApLayerNode(projectValue, m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid")
                AHGPCore.ApConfigGP.UpdateApLayerNode(gpOutValueName, m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid")
                outputParam.Value.SetAsText(CStr(IIf(ouputPath = "", pathWOExt, ouputPath & "\" & pathWOExt)))
                m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)
            End If

        Catch ex As Exception
            ' Any failure is reported as an error message with the full exception text, and the
            ' exception is not rethrown.
            message.AddError(2, ex.ToString)

        Finally


        End Try
    End Sub

End Class
