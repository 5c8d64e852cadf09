' Defines a geoprocessing tool that takes a raw DEM and a minimum drainage area and writes a
' pre-fill DEM and a sink raster through ArcHydroOp.SinkPreScreen. ParameterInfo builds four
' parameters in a fixed order and records their positions in the index fields. Validate calls
' ParameterInfo on first use, then UpdateParameters copies the input raster's properties onto both
' outputs. Execute checks the Spatial Analyst license, revalidates, falls back to the configured
' RawDEM layer when the first parameter fails, maps the GP values onto ApLayers by tag name, runs
' the operation and can add both outputs to the map. The configuration manager, node name and
' project name are shared fields that ParameterInfo and Execute both refresh.
Imports System
Imports Microsoft.VisualBasic
Imports System.Collections
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.UtilsAppTasks
Imports ESRI.ArcGIS.Geoprocessing

Public Class AHSinkPrescreen

	Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
	Private m_metaDataFile As String = "SinkPrescreen_archydro.xml"
	Private m_helpContextID As Long = 60030013
	''' <summary>
	''' Created only inside ParameterInfo. Validate, Execute and UpdateParameters use it without a
	''' null check, so ParameterInfo must have run on this instance first.
	''' </summary>
	Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
	''' <summary>
	''' Parameter definitions passed to InternalValidate. Validate first fills it from
	''' ParameterInfo, and UpdateParameters later replaces it with the live parameter values.
	''' </summary>
	Private m_parameters As IArray
	''' <summary>
	''' Read only for its AddOutputsToMap setting at the end of Execute.
	''' </summary>
	Private m_geoProcessor As GeoProcessor = New GeoProcessor
	Private m_ahdName, m_ahProjName As String
	Private m_apProgMgr As ApProgworkMgr
	''' <summary>
	''' Passed to GetProgMgrInMap before anything assigns it, so it is Nothing on the first lookup.
	''' It is set only when the XML is loaded.
	''' </summary>
	Private m_configNodeName As String

	''' <summary>
	''' Positions of the four parameters in the array that ParameterInfo returns: 0 raw DEM, 1
	''' drainage area, 2 pre-fill DEM, 3 sink. Execute uses the literal indexes 0 to 3, so both
	''' places must change together.
	''' </summary>
	Private m_RawDEMIndex, m_MinDrainAreaIndex, m_PreFillDEMIndex, m_SinkRasterIndex As Integer


    Public Const ClassId As String = "5e49c56f-1569-4be0-9a78-e740c710db8e"
    Public Const InterfaceId As String = "0f38bb62-3165-4e22-97e4-936d93429baa"
    Public Const EventsId As String = "bc597a79-a6bd-475e-8939-73db04480eb7"

    ''' <summary>
    ''' Name of the gp tool
    ''' </summary>
    Public ReadOnly Property Name() As String _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "SinkPrescreen"
        End Get
    End Property
	''' <summary>
    ''' Display name of the gp tool
    ''' </summary>
    Public ReadOnly Property DisplayName() As String _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Sink Prescreening"
        End Get
    End Property
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try

				If m_gpUtilities Is Nothing Then
					m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
				End If

				' Uses the manager already attached to the map when there is one. Otherwise it
				' loads the tool configuration from the application folder, and in that branch
				' m_ahProjName keeps whatever value it held before.
				m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName,"ArcHydroTools.xml")
				If m_apProgMgr Is Nothing Then
					m_apProgMgr =New ApProgworkMgr
					m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
					m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
				Else
					m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
				End If
				Dim prarray As IArray = New ESRI.ArcGIS.esriSystem.Array
				Dim rawDEMParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
				Dim prefilldemParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter

				Dim pApLayer As ApLayer
				Dim ApName As String

				' ApName is filled by this call and reused as the default name for the next
				' parameter built from the layer.
				pApLayer= ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", ApName)
				' The input parameter is built with an empty name, while the outputs below receive
				' the configured ApName.
				rawDEMParam = ApConfigGP.GetGPParameterFromApLayer( "", pApLayer, "in_rawdem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                prarray.Add(rawDEMParam)
				m_RawDEMIndex = 0			'layers index, for easy access and update 

				'Make default values
				Dim pdblDef As IGPDouble = New GPDouble
				' The drainage area defaults to 0, and the domain below accepts 0 itself
				' (inclusive low limit) but rejects any negative value during validation.
				pdblDef.Value = 0
				'Make the domain for the parameter
				Dim pNumericDom As IGPNumericDomain = New GPNumericDomain
				pNumericDom.LowLimit = 0
				pNumericDom.LowLimitInclusive = True

				'create a parameter
				rawDEMParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
				rawDEMParam.Name = "prescreen_area"
				rawDEMParam.DisplayName = "Minimum drainage area for potential sinks"
				rawDEMParam.DataType = New GPDoubleType
				rawDEMParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
				rawDEMParam.Value = pdblDef
				rawDEMParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
				rawDEMParam.Domain = pNumericDom
				prarray.Add(rawDEMParam)

				m_MinDrainAreaIndex = 1				'layers index, for easy access and update 

				pApLayer= ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreFillDEM", ApName)
				' Both outputs are required, so validation reports an error until each has a
				' value.
				prefilldemParam = ApConfigGP.GetGPParameterFromApLayer(ApName, pApLayer, "out_prefildem_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
				prarray.Add(prefilldemParam)
				m_PreFillDEMIndex = 2

				pApLayer= ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Sink", ApName)
				prefilldemParam = ApConfigGP.GetGPParameterFromApLayer(ApName, pApLayer, "out_sink_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
				prarray.Add(prefilldemParam)
				m_SinkRasterIndex = 3

				' The order of the Add calls here defines the index fields set above.
				Return prarray
			Catch ex As Exception
				ApConfig.Write2Log(ex.ToString)
            Finally
                ' The Finally block runs after the return value has been produced, on both the
                ' success path and the failure path.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                             ByVal updateValues As Boolean, _
                             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager _
                             ) As ESRI.ArcGIS.Geodatabase.IGPMessages _
            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Use the utility library to validate the incoming parameters.
            If m_parameters Is Nothing Then
                ' Calling the property also creates m_gpUtilities, which InternalValidate below
                ' needs.
                m_parameters = ParameterInfo
            End If
            ' If something has just changed, update your parameters.
            If (updateValues) Then
                ' Runs before InternalValidate so that the checks see output properties already
                ' derived from the current input raster.
                UpdateParameters(paramvalues, envMgr)
            End If
            Dim gpMessage As IGPMessages = m_gpUtilities.InternalValidate( _
                        m_parameters, paramvalues, _
                        updateValues, True, envMgr)
            ' If something has just changed, update your error messages.
            UpdateMessages(paramvalues, envMgr, gpMessage)

            Return gpMessage
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Any failure during validation is returned to the caller as an error message instead
            ' of being thrown.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub Execute( _
                        ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                        ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                        ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages _
            ) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Try
            Dim strErrMsg As String

            'check spatial analyst license exists. 
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(strErrMsg)
            If strErrMsg <> "" Then
                message.AddError(2, strErrMsg)
                Exit Sub
            End If

            'initialize
            Dim val As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim gpMessages As IGPMessages
            Dim bNeedMakeValueTable As Boolean

            ' Validates without updating values. This relies on m_parameters and m_gpUtilities
            ' having been set up by an earlier Validate call.
            gpMessages = m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, False, False, envMgr)
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bNeedMakeValueTable = True
            End If

			m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName,"ArcHydroTools.xml")
			If m_apProgMgr Is Nothing Then
				m_apProgMgr = New ApProgworkMgr
				m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
				m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
			Else
				m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
			End If

			Dim param As IGPParameter
			Dim pApLayer As ApLayer
			Dim gpValue As ESRI.ArcGIS.Geodatabase.IGPValue
			Dim ApName As String

			'get in_rawdem_raster
			If gpMessages.GetMessage(0).IsError Then
				param = paramvalues.Element(0)
				m_gpUtilities.UnpackGPValue(param)
				pApLayer= ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", ApName)
				gpValue = ApConfigGP.GPValueFromApLayer(ApName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(gpValue, param)
				bNeedMakeValueTable = True			'redo internal validation
			End If
			If bNeedMakeValueTable Then
				gpMessages = m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, False, False, envMgr)
			End If

			' The flag is reset so that, after the retry, only a raw DEM that is still invalid
			' stops execution.
			bNeedMakeValueTable = False
			If gpMessages.GetMessage(0).IsError Then
				message.AddError(2, "in_raw_dem not defined properly.")
                bNeedMakeValueTable = True
			End If
			If bNeedMakeValueTable Then
				Exit Sub
			End If

			'process	'
			Dim ipRawDemGPV As ESRI.ArcGIS.Geodatabase.IGPValue
			Dim ipMinDrainAreaGPV As ESRI.ArcGIS.Geodatabase.IGPValue
			Dim ipPreFillDemGPV As ESRI.ArcGIS.Geodatabase.IGPValue
			Dim ipSinkGPV As ESRI.ArcGIS.Geodatabase.IGPValue

			' Parameters are read by position, matching the order built in ParameterInfo.
			param = paramvalues.Element(0)
			ipRawDemGPV = m_gpUtilities.UnpackGPValue(param)
			param = paramvalues.Element(1)
			ipMinDrainAreaGPV = m_gpUtilities.UnpackGPValue(param)

			Dim preFillDemParam As IGPParameter
			Dim sinkParam As IGPParameter
			preFillDemParam = paramvalues.Element(2)
			ipPreFillDemGPV = m_gpUtilities.UnpackGPValue(preFillDemParam)
			sinkParam = paramvalues.Element(3)
			ipSinkGPV = m_gpUtilities.UnpackGPValue(sinkParam)

			Dim hshApLayerName As Hashtable
			hshApLayerName = New Hashtable
			Dim pApLayers As ApFramework.ApLayers = New ApLayers
			Dim pOutApLayers As ApLayers

			'change gp parameter value to ApLayers
			pApLayer= pApLayers.Create("RawDEM", True)
			pApLayers.Add(pApLayer,  pApLayer.TagName)
			hshApLayerName.Add(pApLayer.TagName, ipRawDemGPV)

			pApLayer= pApLayers.Create("PreFillDEM", False)
			pApLayers.Add(pApLayer,  pApLayer.TagName)
			hshApLayerName.Add(pApLayer.TagName, ipPreFillDemGPV)

			pApLayer= pApLayers.Create("Sink", False)
			pApLayers.Add(pApLayer,  pApLayer.TagName)
			hshApLayerName.Add(pApLayer.TagName, ipSinkGPV)


			'process	 
            Dim strMinDrainArea As String
			Dim dMinDrainArea As Double
			' Resolves the GP values into configured output layers. Any problem comes back in
			' strErrMsg rather than as an exception.
			pOutApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, hshApLayerName, strErrMsg)
			If strErrMsg <> "" Then
				message.AddError(2, strErrMsg)
				Exit Sub
			End If

			' Empty text leaves the area at 0. Text such as "250" becomes 250.0 through CDbl,
			' which parses using the current culture.
			If ipMinDrainAreaGPV.GetAsText() <> "" Then
				dMinDrainArea = CDbl(ipMinDrainAreaGPV.GetAsText())
			End If

			' The operation reports cancellation or failure through strErrMsg, which is checked
			' right after the call.
			ArcHydroOp.SinkPreScreen(pOutApLayers, dMinDrainArea, 0, trackcancel, message,  strErrMsg)

			'use for cancel or error
			If strErrMsg <> "" Then
				message.AddError(2, strErrMsg)
				Exit Sub
			End If

			' Outputs are added to the map only when both the utilities and the geoprocessor
			' setting allow it.
			If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
				pApLayer = pOutApLayers.GetApLayerByTagName("PreFillDEM")
				' The parameter is rebuilt from the resolved layer's full path, so the tool
				' reports the dataset that was actually written rather than the text the user
				' entered.
				ipPreFillDemGPV = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, _
													New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, _
													esriGPParameterDirection.esriGPParameterDirectionOutput)
				m_gpUtilities.PackGPValue(ipPreFillDemGPV, preFillDemParam)
				m_gpUtilities.AddToMap(ipPreFillDemGPV, pApLayer.Name, False)
				Call ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
				preFillDemParam.Value.SetAsText(pApLayer.FullDataPathFC)

				' The Sink output goes through the same repack, add-to-map and symbology steps as
				' the pre-fill DEM.
				pApLayer = pOutApLayers.GetApLayerByTagName("Sink")
				ipSinkGPV = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, _
													New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, _
													esriGPParameterDirection.esriGPParameterDirectionOutput)
				m_gpUtilities.PackGPValue(ipSinkGPV, sinkParam)
				m_gpUtilities.AddToMap(ipSinkGPV, pApLayer.Name, False)
				Call ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
				sinkParam.Value.SetAsText(pApLayer.FullDataPathFC)
			End If       

		Catch ex As Exception
            ' Any unexpected exception is reported as a tool error with its full text and is not
            ' rethrown.
            message.AddError(2, ex.ToString)
        End Try

	End Sub
	Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName _
            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Looked up through the function factory using the same string that Name returns, so
            ' the two must stay equal.
            Return CType(CType(New AHGPFunctionFactory, ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory).GetFunctionName("SinkPrescreen"), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object _
            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer _
            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String _
            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    Public Function IsLicensed() As Boolean _
            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Always reports the tool as licensed. The Spatial Analyst license is checked only when
        ' Execute runs.
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String _
            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                              ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                              ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages _
                              ) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            If (Messages.IsError) Then

            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                     ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try

            'keep m_parameters on date
            m_Parameters = paramvalues

            Dim outputGPValue As IGPValue
            Dim derivedGPParam As IGPParameter

            Dim inputGPvalue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim param As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_RawDEMIndex)
            inputGPvalue = m_gpUtilities.UnpackGPValue(param)		 'in_raw_dem
            ' With no input raster, the output parameters are left untouched.
            If Not inputGPvalue.IsEmpty() Then

                derivedGPParam = paramvalues.Element(m_PreFillDEMIndex)
                outputGPValue = m_gpUtilities.UnpackGPValue(derivedGPParam)
                ' The same input raster's properties are copied onto each output in turn, and each
                ' output is then packed back into its parameter.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, inputGPvalue, outputGPValue)
                m_gpUtilities.PackGPValue(outputGPValue, derivedGPParam)

                derivedGPParam = paramvalues.Element(m_sinkRasterIndex)
                outputGPValue = m_gpUtilities.UnpackGPValue(derivedGPParam)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, inputGPvalue, outputGPValue)
                m_gpUtilities.PackGPValue(outputGPValue, derivedGPParam)

            End If

        Catch ex As Exception
            ' Failures are only logged, so validation continues with whatever output values were
            ' already packed.
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub
End Class
