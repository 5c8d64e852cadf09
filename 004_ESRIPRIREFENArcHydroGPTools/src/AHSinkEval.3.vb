' Defines a geoprocessing tool that evaluates sinks in a DEM and writes two feature outputs: sink
' polygons and their drainage areas. ParameterInfo builds three positional parameters (DEM input,
' then the two outputs) from the project configuration named by the environment. Validate fills in
' a default DEM when the first validation message is an error, and copies output properties from
' the DEM. Execute reloads that configuration and builds layer definitions with their required
' fields. It resolves them against the parameter values, computes a z factor and runs the
' operation, then saves the configuration and adds the outputs to the map. Validate and Execute
' depend on the shared fields that ParameterInfo sets, so ParameterInfo must be read first.
#Region "Imports"
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ArcHydroGPTools.ApConfigGP
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ArcHydroGPTools.AHGPFunctionFactory
Imports toolDocumentation.ApToolDocumentation
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ArcHydroGPTools.References
#End Region

''' <summary>
''' The three GUIDs fix the COM class, interface and event identities, and the ProgId is the name
''' COM clients use to create the tool; changing any of them breaks existing registrations.
''' </summary>
<ComClass("e9cb1b1b-14f7-4b37-8629-f3df11407b4a", "9106640e-0a9b-4f12-bec5-1356acdd9880", "7fea58e9-d8b3-4dcb-8399-964df72b62fe"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHSinkEval")> _
Public Class AHSinkEval
Implements IGPFunction
''' <summary>
''' Parameter definitions cached on the first Validate call and reused by Execute as the reference
''' for internal validation.
''' </summary>
Friend m_parameters As IArray
''' <summary>
''' Created only inside ParameterInfo; Validate and Execute use it without creating it.
''' </summary>
Friend m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities
''' <summary>
''' Created with the object and used here only to read the "ahdocument" and "ahprojectname"
''' environment values.
''' </summary>
Friend m_geoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
Friend m_apProgMgr As ApFramework9.ApProgWorkMgr
''' <summary>
''' Node name returned by LoadXml; together with the project name it selects the configuration that
''' GetApLayer reads and that Execute saves back.
''' </summary>
Friend m_configNodeName As String
Friend m_ahdName As String
Friend m_ahProjName As String
Private m_metaDataFile As String = "SinkEvaluation_archydro.xml"
Private m_helpContextID As Long = 60030012

#Region "AHFunction Member"

#Region "Properties"

''' <summary>
''' The same string FullName passes to the function factory, so the two must stay in step.
''' </summary>
Public ReadOnly Property Name() As String Implements IGPFunction.Name
    Get
        Return "SinkEvaluation"
    End Get
End Property

Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
    Get
        Return "Sink Evaluation"
    End Get
End Property

''' <summary>
''' Every read rebuilds the whole array and, as a side effect, replaces m_gpUtilities and reloads
''' the environment and configuration fields.
''' </summary>
Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
    Get
        Try
            m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            'Get the environment settings set when this tool is executed
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")

            'get or set workspace
            m_ahdName = CheckAndCreateAHD(m_ahdName)

            'Set up the workspace manager which we will use to work with the file geodatabase
            m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
            'Here the m_ahdName variable should contain a workspace in which we will create the GDB
            'Loading the xml with set the workspace properly
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            ' The order of Add calls fixes the indexes 0, 1 and 2 that Validate and Execute read
            ' by position, so reordering here breaks both.
            Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array

            Dim tmpParam As IGPParameterEdit
            Dim sLayerName As String
            Dim apLayer As ApFramework9.ApLayer

            'IN_DEM_RASTER
            apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", sLayerName)
            ' The DEM parameter gets an empty name rather than sLayerName, and its default value
            ' is supplied later in Validate; the outputs below get the configured layer name.
            tmpParam = GetGPParameterFromApLayer("", apLayer, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
            [paramArray].Add(tmpParam)

            'OUT_Sink_Features
            apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoly", sLayerName)
            tmpParam = GetGPParameterFromApLayer(sLayerName, apLayer, "out_sink_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
            [paramArray].Add(tmpParam)

            'OUT_Sink_Drainage_Features
            apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkDArea", sLayerName)
            tmpParam = GetGPParameterFromApLayer(sLayerName, apLayer, "out_sink_drainage_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
            [paramArray].Add(tmpParam)

            Return [paramArray]
        Catch ex As Exception
            ' Any failure, such as a missing environment value or unreadable configuration, yields
            ' Nothing instead of a partial array.
            Return Nothing
        End Try

    End Get
End Property

Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
    Try
        ' Loads the definitions lazily on first use; this also creates m_gpUtilities, which the
        ' next line needs.
        If (m_parameters Is Nothing) Then m_parameters = Me.ParameterInfo
        Dim resultMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        Dim updateParameters As Boolean
        ' Only the first message is inspected, and only the DEM parameter is refilled when it
        ' reports an error.
        Dim tmpGPMessage As IGPMessage = resultMessages.GetMessage(0)
        If (tmpGPMessage.IsError = True) Then
            'Supply default values
            Dim tmpParam As IGPParameter = paramvalues.Element(0)
            Dim tmpValue As IGPValue = m_gpUtilities.UnpackGPValue(tmpParam)
            Dim apLayer As ApFramework9.ApLayer
            Dim layerName As String

            'IN_DEM_RASTER
            apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", layerName)
            tmpValue = GPValueFromApLayer(layerName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(tmpValue, tmpParam)

            updateParameters = True
        End If
        ' Revalidates so the returned messages reflect the injected default rather than the
        ' original error.
        If updateParameters = True Then resultMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        'Now update the outputs
        If (resultMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError) Then
            'GET input dem raster
            Dim pIN As IGPParameter = paramvalues.Element(0)
            Dim indemRaster As IGPValue = m_gpUtilities.UnpackGPValue(pIN)
            ' An empty DEM leaves both outputs as they are.
            If Not indemRaster.IsEmpty Then
                'update sink polygon and sink drainage polygon output properties
                Dim pOUT As IGPParameter = paramvalues.Element(1)
                Dim outSink As IGPValue = m_gpUtilities.UnpackGPValue(pOUT)
                ' Derives the sink-polygon output's properties from the DEM value and the
                ' environment, then repacks the value into its parameter.
                ApConfigGP.UpdateOutputProperties(envMgr, indemRaster, outSink)
                m_gpUtilities.PackGPValue(outSink, pOUT)

                ' Repeats the same update for the drainage-area output at index 2.
                pOUT = paramvalues.Element(2)
                outSink = m_gpUtilities.UnpackGPValue(pOUT)
                ApConfigGP.UpdateOutputProperties(envMgr, indemRaster, outSink)
                m_gpUtilities.PackGPValue(outSink, pOUT)
            End If
        End If

        Return resultMessages
    Catch ex As Exception
        '*******************************************************************************************
        'This exception will be thrown when a script tool inside of a model has just been added.
        ' This forces the Validate method to be called again, at which point the Validate method can
        ' internally validate now that the script has been updated.
        '
        Return Nothing
        '*******************************************************************************************
    End Try
End Function

Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
    Try
        Dim apLayer As ApFramework9.ApLayer

        'INI Parameters and Read from Dialog
        Dim resultMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

        Dim updateParameters As Boolean = False
        ' Any error-severity message forces a second validation below, even if the default DEM is
        ' not injected.
        If resultMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
            updateParameters = True
        End If

        Dim tmpGPMessage As IGPMessage = resultMessages.GetMessage(0)
        If tmpGPMessage.IsError = True Then
            'Supply default values
            Dim tmpParam As IGPParameter = paramvalues.Element(0)
            Dim tmpValue As IGPValue = m_gpUtilities.UnpackGPValue(tmpParam)
            Dim layerName As String

            'IN_DEM_RASTER
            apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", layerName)
            tmpValue = GPValueFromApLayer(layerName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(tmpValue, tmpParam)

            updateParameters = True
        End If
        If updateParameters = True Then resultMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

        ' The flag is reused from here on to mean "abort before running".
        updateParameters = False
        tmpGPMessage = resultMessages.GetMessage(0)
        ' If the DEM is still in error after the default was tried, error code 2 is reported and
        ' nothing is produced; only the first message is checked.
        If (tmpGPMessage.IsError = True) Then
            message.AddError(2, "in_dem_raster not defined properly.")
            updateParameters = True
        End If
        If updateParameters Then Return

        'Get inputs and outputs
        Dim tmpParam_in As IGPParameter = paramvalues.Element(0)
        Dim tmpValue_in As IGPValue = m_gpUtilities.UnpackGPValue(tmpParam_in)

        Dim tmpParam_OutSinkFea As IGPParameter = paramvalues.Element(1)
        Dim tmpValue_OutSinkFea As IGPValue = m_gpUtilities.UnpackGPValue(tmpParam_OutSinkFea)

        Dim tmpParam_OutSinkDFea As IGPParameter = paramvalues.Element(2)
        Dim tmpValue_OutSinkDFea As IGPValue = m_gpUtilities.UnpackGPValue(tmpParam_OutSinkDFea)

        'INI AHGP
        m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
        m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")

        'Set up the workspace manager which we will use to work with the file geodatabase
        m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

        'Create ApLayers we need for calling ArcHydroOperation
        Dim layerDic As New Hashtable
        Dim apLayers As New ApFramework9.ApLayers
        Dim strMsg As String

        'Layer "DEM"
        apLayer = apLayers.Create("DEM", True, ApFramework9.ApLayerType.ApFilter, ApFramework9.ApLayerCreation.ApNone, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.ApDefault, ApFramework9.ApHas.ApDefault, "", True)
        apLayers.Add(apLayer, apLayer.TagName)
        layerDic.Add(apLayer.TagName, tmpValue_in)

        'Layer "SinkPoly"
        apLayer = apLayers.Create("SinkPoly", False, ApFramework9.ApLayerType.ApFilter, ApFramework9.ApLayerCreation.ApNone, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.ApDefault, ApFramework9.ApHas.ApDefault, "", True)

        'Add fields for this layer
        Dim apFields As ApFramework9.ApFields
        Dim apField As ApFramework9.ApField
        apFields = apLayer.Fields
        ' Ten string fields are declared as required on the sink-polygon layer, and each is
        ' registered under its own tag name.
        apField = apFields.Create("HydroID", ApFramework9.ApFieldMustExist.ApYes, esriFieldType.esriFieldTypeString)
        apFields.Add(apField, apField.TagName)
        apField = apFields.Create("GridID", ApFramework9.ApFieldMustExist.ApYes, esriFieldType.esriFieldTypeString)
        apFields.Add(apField, apField.TagName)
        apField = apFields.Create("DrainID", ApFramework9.ApFieldMustExist.ApYes, esriFieldType.esriFieldTypeString)
        apFields.Add(apField, apField.TagName)
        apField = apFields.Create("IsSink", ApFramework9.ApFieldMustExist.ApYes, esriFieldType.esriFieldTypeString)
        apFields.Add(apField, apField.TagName)
        apField = apFields.Create("FillDepth", ApFramework9.ApFieldMustExist.ApYes, esriFieldType.esriFieldTypeString)
        apFields.Add(apField, apField.TagName)
        apField = apFields.Create("FillArea", ApFramework9.ApFieldMustExist.ApYes, esriFieldType.esriFieldTypeString)
        apFields.Add(apField, apField.TagName)
        apField = apFields.Create("FillVolume", ApFramework9.ApFieldMustExist.ApYes, esriFieldType.esriFieldTypeString)
        apFields.Add(apField, apField.TagName)
        apField = apFields.Create("BottomElev", ApFramework9.ApFieldMustExist.ApYes, esriFieldType.esriFieldTypeString)
        apFields.Add(apField, apField.TagName)
        apField = apFields.Create("FillElev", ApFramework9.ApFieldMustExist.ApYes, esriFieldType.esriFieldTypeString)
        apFields.Add(apField, apField.TagName)
        apField = apFields.Create("DrainArea", ApFramework9.ApFieldMustExist.ApYes, esriFieldType.esriFieldTypeString)
        apFields.Add(apField, apField.TagName)

        apLayers.Add(apLayer, apLayer.TagName)
        layerDic.Add(apLayer.TagName, tmpValue_OutSinkFea)

        'Layer "SinkDArea"
        apLayer = apLayers.Create("SinkDArea", False, ApFramework9.ApLayerType.ApFilter, ApFramework9.ApLayerCreation.ApNone, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.ApDefault, ApFramework9.ApHas.ApDefault, "", True)

        'Add fields for this layer
        apFields = apLayer.Fields
        ' The drainage-area layer declares only two required string fields.
        apField = apFields.Create("HydroID", ApFramework9.ApFieldMustExist.ApYes, esriFieldType.esriFieldTypeString)
        apFields.Add(apField, apField.TagName)
        apField = apFields.Create("GridID", ApFramework9.ApFieldMustExist.ApYes, esriFieldType.esriFieldTypeString)
        apFields.Add(apField, apField.TagName)

        apLayers.Add(apLayer, apLayer.TagName)
        layerDic.Add(apLayer.TagName, tmpValue_OutSinkDFea)

        'Execute
        Dim pBasinLayers As ApFramework9.ApLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, layerDic, strMsg)

        If strMsg <> "" Then
            message.AddError(2, strMsg)
            Exit Sub
        End If

        apLayer = pBasinLayers.GetApLayerByTagName("DEM")
        Dim pApLayer As ApFramework9.ApLayer = pBasinLayers.GetApLayerByTagName("DEM")
        ' Casts the resolved DEM layer to a raster layer; if it is not one, the cast throws and
        ' the outer handler reports the exception.
        Dim pRasterLayer As IRasterLayer = pApLayer.pLayer
        Dim pGeoDataset As IGeoDataset = pRasterLayer.Raster

        ' When the helper sets strMsg, its text is logged as an informational message and a factor
        ' of 1 is used, so the run continues instead of stopping.
        Dim zunitfactor As Double = ApHydro.GDBHelper.ReturnZUnitFactorGP(pGeoDataset, message, strMsg)
        If strMsg <> "" Then
            message.AddMessage(strMsg)
            message.AddWarning("Z factor computation did not succeed. Using a factor of 1 instead!")
            zunitfactor = 1
        End If

        ' Runs the operation on the resolved layers; a non-empty strMsg afterwards is treated as
        ' failure and reported as error code 2.
        ArcHydroOp.SinkEvaluation(pBasinLayers, zunitfactor, 0, trackcancel, message, strMsg)

        If strMsg <> "" Then
            message.AddError(2, strMsg)
            Exit Sub
        End If
        'save the xml
        m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

        If m_gpUtilities.CanAddToMap = True Then

            pApLayer = pBasinLayers.GetApLayerByTagName("SinkPoly")
            ' The output path joins the layer's target location and name with a backslash, so a
            ' location L and a name N give L\N.
            tmpValue_OutSinkFea = m_gpUtilities.CreateParameterValue(pApLayer.TargetLocation + "\" + pApLayer.Name, _
                                                                 New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
            m_gpUtilities.PackGPValue(tmpValue_OutSinkFea, tmpParam_OutSinkFea)
            ' Adds the output as a layer named after the configured layer name rather than the
            ' path.
            m_gpUtilities.AddToMap(tmpValue_OutSinkFea, pApLayer.Name, False, Nothing)

            ' Writes the final path into the parameter value so that the tool result shows where
            ' the features were written.
            tmpParam_OutSinkFea.Value.SetAsText(pApLayer.TargetLocation + "\" + pApLayer.Name)

            pApLayer = pBasinLayers.GetApLayerByTagName("SinkDArea")
            ' Repeats the same path, pack and add-to-map steps for the drainage-area output.
            tmpValue_OutSinkDFea = m_gpUtilities.CreateParameterValue(pApLayer.TargetLocation + "\" + pApLayer.Name, _
                                                                 New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
            m_gpUtilities.PackGPValue(tmpValue_OutSinkDFea, tmpParam_OutSinkDFea)
            m_gpUtilities.AddToMap(tmpValue_OutSinkDFea, pApLayer.Name, False, Nothing)

            tmpParam_OutSinkDFea.Value.SetAsText(pApLayer.TargetLocation + "\" + pApLayer.Name)

        End If


    Catch ex As Exception
        ' Any exception ends the run as error code 2 carrying the full exception text; the Finally
        ' block does nothing.
        message.AddError(2, ex.ToString)
    Finally

    End Try
End Sub

Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
    Get
        ' Looks up the function name through the factory using the same key that Name returns.
        Dim pFact As IGPFunctionFactory = New AHGPFunctionFactory
        Return pFact.GetFunctionName("SinkEvaluation")
    End Get
End Property

Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
    ' Returning Nothing leaves each parameter with its default rendering.
    Return Nothing
End Function

Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
    Get
        ' The stored Long is returned as an Integer, and the value fits within Integer's range.
        Return m_helpContextID
    End Get
End Property

Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
    Get
        Return "Arc_Hydro_toc.chm"
    End Get
End Property

Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
    ' The tool reports itself as licensed without checking any license.
    Return True
End Function

Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
    Get
        Return m_metaDataFile
    End Get
End Property

Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
    Get
        ' Returning Nothing makes the tool use the standard geoprocessing dialog.
        Return Nothing
    End Get
End Property

#End Region

#End Region

End Class
