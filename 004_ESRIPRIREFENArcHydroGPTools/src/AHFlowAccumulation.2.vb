' Computes flow accumulation from a flow direction raster as a geoprocessing tool exposed through
' COM, handing the actual computation to the Spatial Analyst FlowAccumulation_sa tool.
' ParameterInfo defines an input flow direction raster and an output accumulation raster from
' layer settings in ArcHydroTools.xml, or from a program manager already attached to the current
' map. Validate and Execute both replace an invalid input with the configured FlowDirGrid layer
' and validate again. Execute then resolves both layers through the configuration, builds the tool
' arguments and runs it. Execute validates against m_parameters, which only Validate fills, so
' Validate must run before Execute.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE

''' <summary>
''' The three GUIDs are the class, interface and event identifiers that ComClass registers; together
''' with the ProgId they identify this tool to COM clients.
''' </summary>
<ComClass("3dd09737-7d1a-497f-a694-b7e32cd26a91", "3db7db3a-91c8-4657-aa0a-e3e39cdd3ab0", "eec16877-57f2-4c69-91cf-d774b398e899"), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHFlowAccumulation")> _
Public Class AHFlowAccumulation
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    ''' <summary>
    ''' Must stay equal to the literal that FullName passes to the function factory.
    ''' </summary>
    Private Const m_name As String = "FlowAccumulation"
    Private Const m_displayName As String = "Flow Accumulation"

    Private m_metaDataFile As String = "FlowAccumulation_archydro.xml"
    ''' <summary>
    ''' Stored as Long but handed out by HelpContext through CInt; the value fits in an Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60030009
    Private m_mncte As Double
    Private m_http As String
    Private m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Program manager that holds the loaded configuration. ParameterInfo and Execute replace it on
    ''' every call.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Set only when a program manager is found in the map. Otherwise it keeps its earlier value,
    ''' which is Nothing on a new instance.
    ''' </summary>
    Private m_ahProjName As String
    Private m_ahdName As String
    Private m_geoProcessor As GeoProcessor
    ''' <summary>
    ''' Starts as Nothing and is passed to GetProgMgrInMap as it is. It is filled from LoadXml only
    ''' when the configuration has to be read from file.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Cached parameter definitions. They are built on the first Validate call and reused by
    ''' Execute for InternalValidate.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>
    ''' Both helpers are created once per instance and shared by Validate and Execute.
    ''' </summary>
    Public Sub New()
        m_gpUtilities = New GPUtilitiesClass
        m_geoProcessor = New GeoProcessorClass
    End Sub

    ' A function that returns the name of the function
    Public ReadOnly Property Name() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return m_name
        End Get
    End Property

    ' A function that returns the display name of the function
    Public ReadOnly Property DisplayName() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return m_displayName
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Looks up this tool's name object through the project's own factory, using the same
            ' string as m_name.
            Return factory.GetFunctionName("FlowAccumulation")
        End Get
    End Property

    ' A function that returns if the tool has a UI
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    ' A function that returns the help context from this interface
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    ' A function that returns the help file from this interface
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    ' A function that returns if the tool is licensed to execute
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is made; the tool always reports itself as licensed.
        Return True
    End Function

    ' A function that returns the location of tool metadata file
    Public ReadOnly Property MetadataFile() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ' A function that returns the tool class ID (not available for task)
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is supplied.
            Return Nothing
        End Get
    End Property


    ' A function that returns the parameters of the function as an array of parameters
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Any failure while reading the configuration or building parameters makes this
            ' property return Nothing instead of a partial array.
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If
                ' Prefers the program manager attached to the current map, found under the
                ' configuration node name and file.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    ' Falls back to ArcHydroTools.xml in the application folder. LoadXml returns
                    ' the node name used by every later layer lookup.
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a map-attached manager, the map element name selects which project's
                    ' layer settings are used.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim paremetersArray As IArray = New ArrayClass
                Dim param1, param2 As IGPParameterEdit
                Dim apLayer As ApFramework9.ApLayer
                Dim layerFullName As String
                ' GetApLayer returns the configured FlowDirGrid layer and its full name through
                ' layerFullName. The input parameter is nevertheless built with an empty default.
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", layerFullName, True)
                param1 = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                ' The order of Add calls fixes the parameter indexes: 0 is the input raster and 1
                ' is the output. Validate and Execute read Element(0) and Element(1) by position.
                paremetersArray.Add(param1)
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", layerFullName, True)
                ' The output parameter is preset with the configured FlowAccGrid full name, so it
                ' has a default path.
                param2 = ApConfigGPNoAHD.GetGPParameterFromApLayer(layerFullName, apLayer, "out_flow_accumulation_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paremetersArray.Add(param2)
                Return paremetersArray
            Catch ex As Exception
                Return Nothing
            Finally
                ' Forces a full collection and waits for finalizers, so the .NET wrappers created
                ' here are finalized before returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        ' Builds the parameter definitions lazily. This also initialises m_apProgMgr and the
        ' configuration fields that the fallback below relies on.
        If m_parameters Is Nothing Then
            m_parameters = ParameterInfo
        End If
        If m_gpUtilities Is Nothing Then
            m_gpUtilities = New GPUtilitiesClass
        End If

        ' Perform basic checking
        Dim paramMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        ' Perform other validiation
        Dim updateParameter As Boolean = False
        ' InternalValidate returns one message per parameter in parameter order, so message 0
        ' reports on the input flow direction raster.
        Dim messageP As IGPMessage = paramMessages.GetMessage(0)
        If messageP.IsError Then

            ' get input layer name and get from TOC

            Dim pField0Param As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
            Dim pField0 As IGPValue = m_gpUtilities.UnpackGPValue(pField0Param)
            Dim apLayer As ApFramework9.ApLayer
            Dim layerFullName As String
            ' When the input is invalid, it is replaced by the FlowDirGrid layer from the
            ' configuration.
            apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", layerFullName, True)
            Dim gpValue As IGPValue = ApConfigGPNoAHD.GPValueFromApLayer(layerFullName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(gpValue, pField0Param)
            updateParameter = True
        End If

        If updateParameter = True Then
            ' Validates again so the returned messages describe the substituted input rather than
            ' the rejected one.
            paramMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        End If

        ' Output properties are derived only when nothing is in error, because they depend on a
        ' usable input value.
        If paramMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
            Dim pGPParam As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
            Dim pFieldsVar As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

            ' With an empty input there is nothing to copy output properties from.
            If Not pFieldsVar.IsEmpty Then
                Dim pInputTable As IGPParameter = CType(paramvalues.Element(1), IGPParameter)
                Dim pTableVar As IGPValue = m_gpUtilities.UnpackGPValue(pInputTable)
                ' Adjusts the output value from the input value and the environment settings.
                ApConfigGPNoAHD.UpdateOutputProperties(envMgr, pFieldsVar, pTableVar)

                ' Packing the value back is what makes the adjusted output visible to the caller.
                m_gpUtilities.PackGPValue(pTableVar, pInputTable)
            End If
        End If

        Return paramMessages

    End Function


    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        'Execute the geoprocessing module
        Try
            '  read the parameter value
            Dim paramMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' Any error, on either parameter, forces the revalidation below. Only the input,
            ' however, is replaced with the configured default.
            Dim updateParameter As Boolean = False
            If paramMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                updateParameter = True
            End If

            Dim messageP As IGPMessage = paramMessages.GetMessage(0)
            If messageP.IsError Then
                'set flow direction layer to the default and get value (full path)

                Dim pField0Param As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                Dim pField0 As IGPValue = m_gpUtilities.UnpackGPValue(pField0Param)
                Dim apLayer As ApFramework9.ApLayer
                Dim layerFullName As String
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", layerFullName, True)
                Dim gpValue As IGPValue = ApConfigGPNoAHD.GPValueFromApLayer(layerFullName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, pField0Param)
                updateParameter = True
            End If

            If updateParameter = True Then
                paramMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            End If
            ' The flag is reused from here on to mean that a parameter is still invalid after the
            ' substitution.
            updateParameter = False

            messageP = paramMessages.GetMessage(0)
            If messageP.IsError Then
                updateParameter = True
                ' The first argument of AddError is the error code. Execution stops below instead
                ' of running with a bad input.
                message.AddError(2, "in_flow_direction_raster not defined properly.")
            End If

            messageP = paramMessages.GetMessage(1)
            If messageP.IsError Then
                updateParameter = True

                message.AddError(2, "out_flow_accumulation_raster not defined properly.")
            End If

            ' Both parameters are checked before stopping, so each invalid one gets its own
            ' message.
            If updateParameter = True Then Exit Sub

            Dim flowAccumulationGridVar As IGPValue
            Dim dataParam, flowAccumulationGrid As IGPParameter
            Dim flowDirGridLayer, flowAccLayer As ApFramework9.ApLayer
            Dim flowDirGridObjDS As IGeoDataset
            Dim flowDirGridVar As IGPValue
            Dim fieldsVar As IVariantArray

            ' Positions 0 and 1 match the order set up in ParameterInfo.
            dataParam = CType(paramvalues.Element(0), IGPParameter)
            flowDirGridVar = m_gpUtilities.UnpackGPValue(dataParam)
            flowAccumulationGrid = CType(paramvalues.Element(1), IGPParameter)
            flowAccumulationGridVar = m_gpUtilities.UnpackGPValue(flowAccumulationGrid)

            ' Refreshes the program manager the same way ParameterInfo does, so the layer
            ' resolution below uses the current map's configuration.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' Maps each layer's TagName to the GP value the user supplied.
            ' GetApLayersByGPValueCollection pairs these with pLayers by tag. Hashtable.Add throws
            ' on a repeated tag, so each tag may appear only once.
            Dim layerValues As New Hashtable
            Dim pLayers As ApFramework9.ApLayers
            Dim pOutLayers As ApFramework9.ApLayers

            'set internal flowdirgrid layer object as input
            pLayers = New ApFramework9.ApLayers
            ' The flow direction layer is declared as existing, because it must already be
            ' present.
            flowDirGridLayer = pLayers.Create("FlowDirGrid", True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apExisting, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasNone, ApFramework9.ApHas.apHasNone, "", True)
            pLayers.Add(flowDirGridLayer, flowDirGridLayer.TagName)
            layerValues.Add(flowDirGridLayer.TagName, flowDirGridVar)

            ' The accumulation layer is declared as a new raster layer, because the tool creates
            ' it.
            flowAccLayer = pLayers.Create("FlowAccGrid", False, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerCreation.apNew, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasNone, ApFramework9.ApHas.apHasNone, "", True)
            pLayers.Add(flowAccLayer, flowAccLayer.TagName)
            layerValues.Add(flowAccLayer.TagName, flowAccumulationGridVar)

            ' match the schema of the input layers
            Dim pLayersError As String = ""


            pOutLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, layerValues, pLayersError, Nothing)

            ' A non-empty error string means the supplied values could not be matched to the
            ' configured layers. The error is reported and nothing is run.
            If Not pLayersError = "" Then
                message.AddError(2, pLayersError)
                Exit Sub
            End If


            flowDirGridLayer = pOutLayers.GetApLayerByTagName("FlowDirGrid")

            flowDirGridObjDS = CType(CType(flowDirGridLayer.pLayer, IRasterLayer).Raster, IGeoDataset)

            flowAccLayer = pOutLayers.GetApLayerByTagName("FlowAccGrid")
            Dim flowAccPath As String
            Dim pString As String

            ' pString comes back from GetApLayerFullPath and decides, below, whether the path or
            ' only the layer name is passed as the output.
            flowAccPath = ApConfigGPNoAHD.GetApLayerFullPath(flowAccLayer, pString)

            ' Arguments follow the Flow Accumulation signature: input direction raster, output
            ' raster, weight raster (empty means unweighted) and the FLOAT output data type.
            fieldsVar = New VarArrayClass
            fieldsVar.Add(flowDirGridVar.GetAsText)
            If pString = "" Then
                fieldsVar.Add(flowAccLayer.Name)
            Else
                fieldsVar.Add(flowAccPath)
            End If


            fieldsVar.Add("")
            fieldsVar.Add("FLOAT")
            Dim bOverWrite As Boolean = m_geoProcessor.OverwriteOutput
            ' An existing output is deleted only when overwrite is enabled. Otherwise the tool
            ' itself handles the existing dataset.
            If (bOverWrite = True) AndAlso m_gpUtilities.Exists(flowAccumulationGridVar) Then
                m_gpUtilities.Delete(flowAccumulationGridVar)
            End If

            Dim bAddToMap As Boolean = m_geoProcessor.AddOutputsToMap
            ' Forces the result to be added to the map for this one run. The user's setting is
            ' restored in Finally even if the tool fails or is cancelled.
            m_geoProcessor.AddOutputsToMap = True
            Try
                m_geoProcessor.Execute("FlowAccumulation_sa", fieldsVar, trackcancel)
            Finally
                m_geoProcessor.AddOutputsToMap = bAddToMap
            End Try

            ' Records flowAccPath as the output parameter's value after the run, even when the
            ' layer name was passed to the tool instead.
            flowAccumulationGrid.Value.SetAsText(flowAccPath)
            Return
        Catch ex As Exception
            ' Every failure is turned into an error message with the full exception text. Nothing
            ' is rethrown to the caller.
            message.AddError(2, ex.ToString)
        Finally
        End Try
    End Sub

End Class
