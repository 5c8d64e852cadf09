' Wraps an Arc Hydro operation that adjusts flow direction inside sinks as an ArcGIS geoprocessing
' function with four raster parameters: flow direction, sink point and sink polygon inputs, plus
' one output raster. ParameterInfo first builds placeholder parameters from bare tag names and
' caches them. After the first UpdateParameters call switches m_iInitTool to 0, it rebuilds them
' from the Arc Hydro configuration found in the map or in ArcHydroTools.xml. Validate runs
' UpdateParameters before the framework validation. Execute revalidates and falls back to
' configured layers for invalid inputs. It then resolves every parameter value into ApLayers keyed
' by tag name, runs the operation, and adds the output to the map when allowed.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Runtime.InteropServices.Marshal
Imports System.Collections
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.IO
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' Geoprocessing tool that adjusts flow direction in sinks.
''' </summary>
<Guid("bbbfb1a9-2116-47e7-b26c-ac76a3fb6f24")> _
Public Class AHAdjustFlowDirectioninSinks
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "class members"
    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "AdjustFlowDirectioninSinks_archydro.xml" ' The xml document containing the metadata.
    ''' <summary>
    ''' Held as a Long but narrowed with CInt in HelpContext, so it must stay within Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60030029 ' The Help Context ID.
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray
    Private m_geoProcessor As GeoProcessor
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of the four parameters in the arrays. ParameterInfo sets them in the order it adds
    ''' the parameters, and Validate, Execute and UpdateParameters read parameter values through
    ''' them.
    ''' </summary>
    Private m_flowDirIndex As Integer
    Private m_sinkpointgridIndex As Integer
    Private m_sinkpolygridIndex As Integer
    Private m_outflowDirIndex As Integer

    ''' <summary>
    ''' Mode flag: any value other than 0 (initially -9999) means placeholder mode, in which
    ''' ParameterInfo skips the configuration lookup. UpdateParameters sets it to 0 once, and it
    ''' never changes back.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cache of the placeholder parameter list, so repeated ParameterInfo calls in placeholder mode
    ''' return the same array instead of rebuilding it.
    ''' </summary>
    Private m_parametersInit As IArray
#End Region


    ''' <summary>
    ''' ClassId repeats the Guid attribute on the class; the two values must match for COM
    ''' registration.
    ''' </summary>
    Public Const ClassId As String = "bbbfb1a9-2116-47e7-b26c-ac76a3fb6f24"
    Public Const InterfaceId As String = "d4cf23e5-a113-4650-9ca8-fd84feee8de8"
    Public Const EventsId As String = "017066d7-2fb9-4a98-bde7-dd5c99310ec3"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="AHAdjustFlowDirectioninSinks"/> class.
    ''' </summary>
    Public Sub New()
        m_geoProcessor = New GeoProcessor()
    End Sub

    ''' <summary>
    ''' Gets the Name.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must equal the name passed to the factory in FullName, or the function cannot be
            ' found by name.
            Return "AdjustFlowDirectioninSinks"
        End Get
    End Property

    ''' <summary>
    ''' Gets the Display Name.
    ''' </summary>
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Adjust Flow Direction in Sinks"
        End Get
    End Property

    ''' <summary>
    ''' Returns an array of parameter objects for the tool.
    ''' </summary>

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                Dim paraList As IArray
                Dim inputRasterFD As IGPParameterEdit3
                Dim inputRasterSP As IGPParameterEdit3
                Dim inputRasterSpoly As IGPParameterEdit3
                Dim outputRasterFD As IGPParameterEdit3

                Dim apLayer As ApLayer
                Dim displayName As String

                ' In configured mode, first tries the Arc Hydro program manager attached to the
                ' current map. If none exists, it loads ArcHydroTools.xml from the application
                ' folder, and LoadXml supplies the configuration node name. The project name is
                ' taken from the map only when a manager was found.
                If (m_iInitTool = 0) Then
                    If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr()
                        m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' In placeholder mode the first built list is reused, so the tag-only
                    ' parameters are created once.
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If
                End If

                paraList = New ESRI.ArcGIS.esriSystem.Array
                inputRasterFD = New GPParameter
                outputRasterFD = New GPParameter

                ' Each parameter uses the same two-way choice: in configured mode the layer comes
                ' from the configuration by tag name, otherwise from a bare raster ApLayer with
                ' only the tag set.
                If m_iInitTool = 0 Then
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", displayName)
                Else
                    apLayer = New ApLayer() With {.TagName = "FlowDirGrid", .LayerType = ApLayer.ApLayerType.ApRasterLayer}
                End If
                inputRasterFD = ApConfigGP.GetGPParameterFromApLayer(String.Empty, apLayer, "Input_Flow_Direction_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                 esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)

                paraList.Add(inputRasterFD)
                m_flowDirIndex = 0

                If m_iInitTool = 0 Then
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPointGrid", displayName)
                Else
                    apLayer = New ApLayer() With {.TagName = "SinkPointGrid", .LayerType = ApLayer.ApLayerType.ApRasterLayer}
                End If
                inputRasterSP = ApConfigGP.GetGPParameterFromApLayer(String.Empty, apLayer, "Input_Sink_Point_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                 esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                paraList.Add(inputRasterSP)
                m_sinkpointgridIndex = 1

                If m_iInitTool = 0 Then
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPolyGrid", displayName)
                Else
                    apLayer = New ApLayer() With {.TagName = "SinkPolyGrid", .LayerType = ApLayer.ApLayerType.ApRasterLayer}
                End If
                inputRasterSpoly = ApConfigGP.GetGPParameterFromApLayer(String.Empty, apLayer, "Input_Sink_Polygon_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                 esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                paraList.Add(inputRasterSpoly)
                m_sinkpolygridIndex = 2

                If m_iInitTool = 0 Then
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedFlowDir", displayName)
                Else
                    apLayer = New ApLayer() With {.TagName = "DerangedFlowDir", .LayerType = ApLayer.ApLayerType.ApRasterLayer}
                End If
                ' Only the output parameter receives displayName as its first argument. In
                ' placeholder mode nothing in this method assigns displayName, so it is still
                ' Nothing here.
                outputRasterFD = ApConfigGP.GetGPParameterFromApLayer(displayName, apLayer, "Output_Sink_Adjusted_Flow_Direction_Raster", esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                       esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                paraList.Add(outputRasterFD)
                m_outflowDirIndex = 3

                ' Only the placeholder list is cached; configured lists are rebuilt on every call
                ' so they reflect the current map.
                If Not m_iInitTool = 0 Then
                    m_parametersInit = paraList
                End If

                Return paraList
            Catch ex As Exception
                ' On failure the error is logged and the property returns Nothing, which Validate
                ' then stores in m_parameters.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' The Finally also runs after the cached early return, so every ParameterInfo call
                ' forces a collection and waits for finalizers, letting released COM wrappers be
                ' cleaned up.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Validates specified parameters.
    ''' </summary>
    Public Function Validate(paramvalues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try
            ' m_parameters starts as the tool's own parameter list. UpdateParameters replaces it
            ' with the incoming values, so later validation compares paramvalues against
            ' themselves.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If
            ' Argument order is parameters, values, updateValues, then True for the fourth flag;
            ' Execute passes False for both flags.
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, gpMessages)
            Return gpMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Errors are reported in a fresh message set with code 2 rather than raised to the
            ' framework.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Executes the specified parameters.
    ''' </summary>
    Public Sub Execute(paramvalues As IArray, TrackCancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages) Implements IGPFunction2.Execute
        Dim theAPLayersMap As New System.Collections.Hashtable
        Dim theAPLayers As ApLayers
        Dim pSpatialRefSelect As ISpatialReference
        Dim gpApLayers As ApLayers
        Dim sErrMsg As String = ""
        Try
            ' The license check reports through sErrMsg; any non-empty text stops the run before
            ' parameters are touched.
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(sErrMsg)
            If sErrMsg <> "" Then
                message.AddError(2, sErrMsg)
                Return
            End If

            ' The first validation only determines which inputs are invalid; it does not stop
            ' execution by itself.
            Dim GPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim hasError As Boolean
            If GPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then hasError = True

            ' For each invalid input, the value is replaced by the layer configured under the same
            ' tag. This uses the program manager and names left over from ParameterInfo or
            ' UpdateParameters, because the refresh comes later.
            If GPMessages.GetMessage(m_flowDirIndex).IsError Then
                Dim parameter As IGPParameter = paramvalues.Element(m_flowDirIndex)
                m_gpUtilities.UnpackGPValue(parameter)
                Dim apLayer As ApLayer
                Dim displayName As String
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", displayName)
                Dim val As IGPValue = ApConfigGP.GPValueFromApLayer(displayName, apLayer)
                m_gpUtilities.PackGPValue(val, parameter)
                hasError = True
            End If

            If GPMessages.GetMessage(m_sinkpointgridIndex).IsError Then
                Dim parameter As IGPParameter = paramvalues.Element(m_sinkpointgridIndex)
                m_gpUtilities.UnpackGPValue(parameter)
                Dim apLayer As ApLayer
                Dim displayName As String
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPointGrid", displayName)
                Dim val As IGPValue = ApConfigGP.GPValueFromApLayer(displayName, apLayer)
                m_gpUtilities.PackGPValue(val, parameter)
                hasError = True
            End If

            If GPMessages.GetMessage(m_sinkpolygridIndex).IsError Then
                Dim parameter As IGPParameter = paramvalues.Element(m_sinkpolygridIndex)
                m_gpUtilities.UnpackGPValue(parameter)
                Dim apLayer As ApLayer
                Dim displayName As String
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPolyGrid", displayName)
                Dim val As IGPValue = ApConfigGP.GPValueFromApLayer(displayName, apLayer)
                m_gpUtilities.PackGPValue(val, parameter)
                hasError = True
            End If

            ' Revalidates once after any substitution. If nothing was substituted and MaxSeverity
            ' was not an error, the first results are reused.
            If hasError Then
                GPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' hasError is reset so that only failures remaining after substitution count. Each one
            ' is reported separately, and the run stops once all have been listed.
            hasError = False
            If GPMessages.GetMessage(m_flowDirIndex).IsError Then
                message.AddError(2, "Input_Flow_Direction_Raster not defined properly.")
                hasError = True
            End If

            If GPMessages.GetMessage(m_sinkpointgridIndex).IsError Then
                message.AddError(2, "Input_Sink_Point_Raster not defined properly.")
                hasError = True
            End If

            If GPMessages.GetMessage(m_sinkpolygridIndex).IsError Then
                message.AddError(2, "Input_Sink_Polygon_Raster not defined properly.")
                hasError = True
            End If

            If GPMessages.GetMessage(m_outflowDirIndex).IsError Then
                message.AddError(2, "Output_Sink_Adjusted_Flow_Direction_Raster not defined properly.")
                hasError = True
            End If

            If hasError Then
                Return
            End If

            Dim inFlowDirparameter As IGPParameter = paramvalues.Element(m_flowDirIndex)
            Dim inFlowDirVal As IGPValue = m_gpUtilities.UnpackGPValue(inFlowDirparameter)
            Dim inSPparameter As IGPParameter = paramvalues.Element(m_sinkpointgridIndex)
            Dim inSPVal As IGPValue = m_gpUtilities.UnpackGPValue(inSPparameter)
            Dim inSpolyparameter As IGPParameter = paramvalues.Element(m_sinkpolygridIndex)
            Dim inSpolyVal As IGPValue = m_gpUtilities.UnpackGPValue(inSpolyparameter)
            Dim outFlowDirparameter As IGPParameter = paramvalues.Element(m_outflowDirIndex)
            Dim outFlowDirVal As IGPValue = m_gpUtilities.UnpackGPValue(outFlowDirparameter)

            ' Refreshes the program manager, configuration node and project name just before the
            ' layers are resolved, using the same lookup as ParameterInfo.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' The ApLayers collection and theAPLayersMap share tag names as keys. The tags must
            ' match those that GetApLayersByGPValueCollection and the operation look up, including
            ' DerangedFlowDir, which is read back below.
            Dim theAPLayer As ApLayer
            theAPLayers = New ApLayers
            theAPLayer = theAPLayers.Create("FlowDirGrid", True)
            theAPLayers.Add(theAPLayer, theAPLayer.TagName)
            theAPLayersMap.Add(theAPLayer.TagName, inFlowDirVal)

            theAPLayer = theAPLayers.Create("SinkPointGrid", True)
            theAPLayers.Add(theAPLayer, theAPLayer.TagName)
            theAPLayersMap.Add(theAPLayer.TagName, inSPVal)

            theAPLayer = theAPLayers.Create("SinkPolyGrid", True)
            theAPLayers.Add(theAPLayer, theAPLayer.TagName)
            theAPLayersMap.Add(theAPLayer.TagName, inSpolyVal)

            ' The output is declared as a raster layer to be created as a new Esri dataset, unlike
            ' the three inputs.
            theAPLayer = theAPLayers.Create("DerangedFlowDir", False, ApLayer.ApLayerType.ApRasterLayer, ApLayer.ApLayerCreation.ApEsriDataset)
            theAPLayers.Add(theAPLayer, theAPLayer.TagName)
            theAPLayersMap.Add(theAPLayer.TagName, outFlowDirVal)

            ' The output spatial reference comes from the flow direction input. If that value is
            ' not an IDEGeoDataset, the cast throws and the Catch reports it as an error.
            pSpatialRefSelect = CType(inFlowDirVal, IDEGeoDataset).SpatialReference

            ' Turns the tag-to-value map into resolved ApLayers. Any problem comes back in
            ' sErrMsg, and the run stops there.
            gpApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                                   theAPLayers, theAPLayersMap, sErrMsg, pSpatialRefSelect, "")
            If sErrMsg <> "" Then
                message.AddError(2, sErrMsg)
                Return
            End If

            ' The operation reports failure through sErrMsg as well as through message; a
            ' non-empty sErrMsg adds one more error and ends the run.
            ApHydro.ArcHydroOp.AdjustFlowDirectioninSinks(gpApLayers, 0, TrackCancel, message, sErrMsg)
            If sErrMsg <> "" Then
                message.AddError(2, sErrMsg)
                Return
            End If

            ' When results may be added to the map, the output parameter is repacked as a raster
            ' layer value pointing at the dataset path actually created. It is then added under
            ' the layer name if the geoprocessor's AddOutputsToMap setting allows. Finally its
            ' text is set to that path.
            If (m_gpUtilities.CanAddToMap()) Then
                theAPLayer = gpApLayers.GetApLayerByTagName("DerangedFlowDir")

                outFlowDirVal = m_gpUtilities.CreateParameterValue(theAPLayer.FullDataPathFC, New GPRasterLayerType(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outFlowDirVal, outFlowDirparameter)
                If (m_geoProcessor.AddOutputsToMap) Then
                    m_gpUtilities.AddToMap(outFlowDirVal, theAPLayer.Name)
                End If
                outFlowDirparameter.Value.SetAsText(theAPLayer.FullDataPathFC)

            End If
        Catch ex As Exception
            ' Any exception becomes an error message with the full stack trace, and cleanup still
            ' runs.
            message.AddError(2, ex.ToString())
        Finally
            ' Releases the COM reference obtained from the input dataset and clears the tag map,
            ' whether the run succeeded, stopped early or threw.
            If Not pSpatialRefSelect Is Nothing Then
                Marshal.ReleaseComObject(pSpatialRefSelect)
                pSpatialRefSelect = Nothing
            End If
            If Not theAPLayersMap Is Nothing Then
                theAPLayersMap.Clear()
                theAPLayersMap = Nothing
            End If
            gpApLayers = Nothing
            theAPLayers = Nothing
        End Try
    End Sub

    Public ReadOnly Property FullName As IName Implements IGPFunction2.FullName
        Get
            ' Resolves the function name through the toolbox factory, using the same string that
            ' Name returns.
            Dim factoryName As IGPFunctionFactory = CType(New AHGPFunctionFactory, IGPFunctionFactory)
            Return CType(factoryName.GetFunctionName("AdjustFlowDirectioninSinks"), IName)
        End Get
    End Property

    Public Function GetRenderer(pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        ' Returning Nothing leaves rendering of outputs to the framework default.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext As Integer Implements IGPFunction2.HelpContext

        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile As String Implements IGPFunction2.HelpFile

        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports licensed; the Spatial Analyst license is checked only when Execute starts.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed

        Return True
    End Function

    Public ReadOnly Property MetadataFile As String Implements IGPFunction2.MetadataFile

        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Nothing means the standard geoprocessing dialog is used.
    ''' </summary>
    Public ReadOnly Property DialogCLSID As UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public Sub UpdateMessages(paramvalues As IArray, pEnvMgr As IGPEnvironmentManager, Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            ' The cast result is discarded, so messages are left unchanged; any exception is only
            ' logged.
            CType(Messages, IGPMessage).IsError()
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateParameters(paramvalues As IArray, pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            ' Runs once: switches to configured mode and rebuilds the parameter list from the Arc
            ' Hydro configuration. Configured defaults are then copied into the incoming values in
            ' order, stopping at the first value that already has text. For example, if value 0 is
            ' empty and value 1 is set, only value 0 receives its default, and values 2 and 3 stay
            ' as they are even if empty.
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = ParameterInfo
                If Not m_parameters Is Nothing Then
                    For i As Integer = 0 To m_parameters.Count - 1
                        Dim iparameter As IGPParameter3 = paramvalues.Element(i)
                        Dim ival As IGPValue = m_gpUtilities.UnpackGPValue(iparameter)
                        If Not ival.GetAsText = "" Then
                            Exit For
                        End If
                        Dim parameter As IGPParameter = m_parameters.Element(i)
                        Dim val As IGPValue = m_gpUtilities.UnpackGPValue(parameter)
                        ival.SetAsText(val.GetAsText)
                        m_gpUtilities.PackGPValue(ival, iparameter)
                    Next
                End If
            End If
            ' From here on, m_parameters refers to the incoming values array.
            m_parameters = paramvalues
            Dim flowDirparameter As IGPParameter = paramvalues.Element(m_flowDirIndex)
            Dim flowDirVal As IGPValue = m_gpUtilities.UnpackGPValue(flowDirparameter)
            ' Once a flow direction raster is chosen, the output value's properties are updated
            ' from the environment and the flow direction value, then repacked into the output
            ' parameter. This runs on every call, not only the first.
            If flowDirVal.IsEmpty = False Then
                Dim outFlowDirparameter As IGPParameter = paramvalues.Element(m_outflowDirIndex)
                Dim outFlowDirVal As IGPValue = m_gpUtilities.UnpackGPValue(outFlowDirparameter)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, flowDirVal, outFlowDirVal)
                m_gpUtilities.PackGPValue(outFlowDirVal, outFlowDirparameter)
            End If

        Catch ex As Exception
            ' Failures are logged and otherwise ignored, so validation continues with whatever
            ' values were already packed.
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

End Class
