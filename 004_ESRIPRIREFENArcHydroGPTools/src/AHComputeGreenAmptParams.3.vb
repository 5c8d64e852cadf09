' Registers a geoprocessing tool that takes a subwatershed feature input and six optional rasters
' and hands them to ArcHydroOp.GreenAmptParameters, which works on the subwatershed fields.
' ParameterInfo builds eight parameters in a fixed order from layers found through an
' ApProgWorkMgr. The manager comes from the current map, or else from ArcHydroTools.xml. Validate
' and Execute both validate first, refill inputs 0–6 whose message is an error from the configured
' layers, then validate again. Validate then gives output 7 its schema and properties from input
' 0. Execute resolves the layers and runs the operation, with the geoprocessor's AddOutputsToMap
' turned off during the run. Execute reads m_gpUtilities and m_parameters but never creates them,
' so ParameterInfo and Validate must have run on this instance first.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.IO
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto


#Region "Green Ampt Parameter GP"

<ComClass("29ce01b9-742b-4257-b892-f78941914a0d", _
			"34e22400-bc8f-4c63-9cbe-231398b81231", _
			"ec4b4303-f82f-4b34-ae66-9cd3516c0ea9"), _
			ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHComputeGreenAmptParams")> _
			Public Class AHComputeGreenAmptParams
	Implements IGPFunction

#Region "Constructor"

	Public Sub New()
	End Sub

#End Region

#Region "Data members"

	''' <summary>
	''' Program manager used by every GetApLayer lookup. ParameterInfo and Execute take it from the
	''' map when one is attached there, or else build it from ArcHydroTools.xml.
	''' </summary>
	Dim m_apProgMgr As ApFramework9.ApProgWorkMgr
	''' <summary>
	''' Created lazily in ParameterInfo only. Validate and Execute use it directly, so they depend
	''' on ParameterInfo having run on this instance.
	''' </summary>
	Dim m_gpUtilities As IGPUtilities3
	''' <summary>
	''' Only used to read AddOutputsToMap and switch it off temporarily around the operation in
	''' Execute.
	''' </summary>
	Dim m_geoProcessor As IGeoProcessor2 = New GeoProcessor
	''' <summary>
	''' Parameter definitions cached on the first Validate call. Execute passes this same array to
	''' InternalValidate.
	''' </summary>
	Dim m_parameters As IArray
	''' <summary>
	''' Passed to GetProgMgrInMap and every layer lookup, but assigned only when the manager is
	''' loaded from XML, from the result of LoadXml.
	''' </summary>
	Dim m_configNodeName As String
	''' <summary>
	''' Name of the active map's element. It is refreshed only when a manager is found in the map,
	''' and otherwise keeps its earlier value.
	''' </summary>
	Dim m_ahProjName As String
	''' <summary>
	''' Full path of the configuration file, built only when the manager has to be loaded from disk.
	''' </summary>
	Dim m_ahdName As String
	Dim m_metaDataFile As String = "ComputeGreenAmptParameters_archydro.xml"
	Dim m_helpContextID As Long = 60060002

#End Region
	''=========================================================================
	''" Property: Name
	''=========================================================================
	Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
		Get

			' This string must match the one FullName passes to the function factory, or the
			' tool's name object will not resolve.
			Return "ComputeGreenAmptParameters"
		End Get
	End Property

	''=========================================================================
	''" Property: DisplayName
	''=========================================================================
	Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
		Get

			Return "Compute Green and Ampt Parameters"
		End Get
	End Property

	''=========================================================================
	''" Property: FullName
	''=========================================================================
	Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
		Get
			' The name object comes from the toolbox's own factory, looked up with the same tool
			' name that Name returns.
			Dim nFact As IGPFunctionFactory = New AHGPFunctionFactory
			Return nFact.GetFunctionName("ComputeGreenAmptParameters")
		End Get
	End Property

	''=========================================================================
	''" Function: GetRenderer
	''=========================================================================
	Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

		' No custom renderer is supplied for any parameter.
		Return Nothing

	End Function


	''=========================================================================
	''" Property: HelpContext
	''=========================================================================
	Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
		Get

			' The Long field is narrowed to Integer on return. 60060002 is within Integer range,
			' so the conversion succeeds.
			Return m_helpContextID

		End Get
	End Property


	''=========================================================================
	''" Property: HelpFile
	''=========================================================================
	Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
		Get

			Return "Arc_Hydro_toc.chm"

		End Get
	End Property


	''=========================================================================
	''" Function: IsLicensed
	''"  -- just return True or if you take an extension, check it out here
	''=========================================================================
	Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed

		' No extension is checked out, so the tool reports itself licensed in every case.
		Return True
	End Function

	''=========================================================================
	''" Property: MetadataFile
	''=========================================================================
	Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
		Get

			Return m_metaDataFile

		End Get
	End Property

	''=========================================================================
	''" Property: DialogCLSID -- not implemented
	''=========================================================================
	Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
		Get
			' No custom dialog class is supplied.
			Return Nothing
		End Get
	End Property

	''=========================================================================
	''" Property: ParameterInfo
	''=========================================================================
	Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
		Get
			' Any exception while building the list makes the property return Nothing instead of
			' throwing. The Finally block runs in both cases.
			Try

				' Created only once per instance. Validate and Execute rely on this assignment.
				If m_gpUtilities Is Nothing Then
					m_gpUtilities = New GPUtilities
				End If

				' A manager already attached to the map is preferred. Otherwise a new one is built
				' from the XML in the application folder, and that path never sets m_ahProjName.
				m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
				If (m_apProgMgr Is Nothing) Then
					m_apProgMgr = New ApFramework9.ApProgWorkMgr
					m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
					' The node name returned by LoadXml becomes the key for all later
					' configuration lookups in this instance.
					m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
				Else
					' The project name is derived from the map element name of the current map. It
					' scopes the layer lookups below.
					m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
				End If

				' The order of the Add calls fixes indexes 0–7. Validate and Execute read
				' parameters and messages by these positions, so reordering here breaks both.
				Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array
				Dim outParam As IGPParameterEdit
				Dim strLayerDisplayName As String
				Dim apLayer As ApLayer

				'parameter 0
				apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", strLayerDisplayName, True)
				' The subwatershed input is the only required parameter. Unlike the rasters, it is
				' built with an empty display name.
				outParam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
				[paramArray].Add(outParam)

				'parameter 1
				apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DCIAGrid", strLayerDisplayName, True)
				outParam = ApConfigGPNoAHD.GetGPParameterFromApLayer(strLayerDisplayName, apLayer, "in_dcia_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
				' Clears whatever value came from the configured layer, so each optional raster
				' parameter starts blank.
				outParam.Value = Nothing
				[paramArray].Add(outParam)

				'parameter 2
				apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PctImpGrid", strLayerDisplayName, True)
				outParam = ApConfigGPNoAHD.GetGPParameterFromApLayer(strLayerDisplayName, apLayer, "in_pctimp_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
				outParam.Value = Nothing
				[paramArray].Add(outParam)

				'parameter 3
				apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "KSatGrid", strLayerDisplayName, True)
				outParam = ApConfigGPNoAHD.GetGPParameterFromApLayer(strLayerDisplayName, apLayer, "in_ksat_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
				outParam.Value = Nothing
				[paramArray].Add(outParam)

				'parameter 4
				apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SStGrid", strLayerDisplayName, True)
				outParam = ApConfigGPNoAHD.GetGPParameterFromApLayer(strLayerDisplayName, apLayer, "in_sst_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
				outParam.Value = Nothing
				[paramArray].Add(outParam)

				'parameter 5
				apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SSuGrid", strLayerDisplayName, True)
				outParam = ApConfigGPNoAHD.GetGPParameterFromApLayer(strLayerDisplayName, apLayer, "in_ssu_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
				outParam.Value = Nothing
				[paramArray].Add(outParam)

				'parameter 6
				apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PorosityGrid", strLayerDisplayName, True)
				outParam = ApConfigGPNoAHD.GetGPParameterFromApLayer(strLayerDisplayName, apLayer, "in_porosity_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
				outParam.Value = Nothing
				[paramArray].Add(outParam)

				'parameter 7
				Dim paramEdit As IGPParameterEdit
				' Index 7 is a derived output feature class. Validate later copies field and
				' output properties from input 0 into it.
				paramEdit = ApConfigGPNoAHD.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
				[paramArray].Add(paramEdit)

				Return [paramArray]

			Catch ex As Exception

				Return Nothing

			Finally

				' Forces a full collection and waits for pending finalizers each time the property
				' is read, on success and failure alike.
				System.GC.Collect()
				System.GC.WaitForPendingFinalizers()

			End Try
		End Get
	End Property

	''=========================================================================
	''" Function: Validate
	''=========================================================================
	Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
		' Any exception is turned into a fresh message list holding one error with the exception
		' text, so validation never throws to the caller.
		Try

			' Cached on the first call, which also runs ParameterInfo's manager lookup and so
			' initialises m_gpUtilities and the configuration fields.
			If m_parameters Is Nothing Then
				m_parameters = ParameterInfo
			End If

			' InternalValidate returns one message per parameter, so GetMessage(i) pairs with
			' paramvalues.Element(i) in the blocks below.
			Dim validateMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

			Dim bSet As Boolean
			Dim gpValue As IGPValue
			Dim pGPParam As IGPParameter
			Dim returnValue As IGPValue
			Dim apLayer As ApLayer
			bSet = False

			'parameter 0
			Dim msg As IGPMessage = validateMsgs.GetMessage(0)
			' An error on the subwatershed input is answered by packing in the project's
			' configured Subwatershed layer. bSet is then set so validation runs again.
			If msg.IsError Then ' Recover from any missing/invalid values
				pGPParam = paramvalues.Element(0)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)

				Dim strLayerDisplayName As String

				apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", strLayerDisplayName, True)
				returnValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerDisplayName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(returnValue, pGPParam)

				bSet = True

			End If

			'parameter 1
			msg = validateMsgs.GetMessage(1)
			' Parameters 1–6 repeat the same recovery, each with its own tag name (DCIAGrid,
			' PctImpGrid, KSatGrid, SStGrid, SSuGrid, PorosityGrid).
			If msg.IsError Then ' Recover from any missing/invalid values
				pGPParam = paramvalues.Element(1)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)

				Dim strLayerDisplayName As String

				apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DCIAGrid", strLayerDisplayName, True)
				returnValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerDisplayName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(returnValue, pGPParam)

				bSet = True

			End If

			'parameter 2
			msg = validateMsgs.GetMessage(2)
			If msg.IsError Then ' Recover from any missing/invalid values
				pGPParam = paramvalues.Element(2)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)

				Dim strLayerDisplayName As String

				apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PctImpGrid", strLayerDisplayName, True)
				returnValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerDisplayName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(returnValue, pGPParam)

				bSet = True

			End If

			'parameter 3
			msg = validateMsgs.GetMessage(3)
			If msg.IsError Then ' Recover from any missing/invalid values
				pGPParam = paramvalues.Element(3)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)

				Dim strLayerDisplayName As String

				apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "KSatGrid", strLayerDisplayName, True)
				returnValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerDisplayName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(returnValue, pGPParam)

				bSet = True

			End If

			'parameter 4
			msg = validateMsgs.GetMessage(4)
			If msg.IsError Then ' Recover from any missing/invalid values
				pGPParam = paramvalues.Element(4)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)

				Dim strLayerDisplayName As String

				apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SStGrid", strLayerDisplayName, True)
				returnValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerDisplayName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(returnValue, pGPParam)

				bSet = True

			End If

			'parameter 5
			msg = validateMsgs.GetMessage(5)
			If msg.IsError Then ' Recover from any missing/invalid values
				pGPParam = paramvalues.Element(5)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)

				Dim strLayerDisplayName As String

				apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SSuGrid", strLayerDisplayName, True)
				returnValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerDisplayName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(returnValue, pGPParam)

				bSet = True

			End If

			'parameter 6
			msg = validateMsgs.GetMessage(6)
			If msg.IsError Then ' Recover from any missing/invalid values
				pGPParam = paramvalues.Element(6)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)

				Dim strLayerDisplayName As String

				apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PorosityGrid", strLayerDisplayName, True)
				returnValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerDisplayName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(returnValue, pGPParam)

				bSet = True

			End If

			' Validation runs again only when a value was repacked, so the messages reflect the
			' substituted layers.
			If bSet Then validateMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
			' The output schema is built only when no message reaches error severity. If input 0
			' still could not be resolved, the output parameter is left untouched.
			If validateMsgs.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
				'Set output schema
				Dim pApLayers As ApFramework9.ApLayers
				' An in-memory Subwatershed layer description whose fields are flagged to be added
				' if missing. Only its tag name is used below to look up the configured layer.
				pApLayers = New ApFramework9.ApLayers

				'Subwatershed
				Dim pApFields As ApFramework9.ApFields
				Dim pApField As ApFramework9.ApField
				Dim pApLayer As ApFramework9.ApLayer
				pApLayer = pApLayers.Create("Subwatershed", True)
				pApFields = pApLayer.Fields
				' Each field here is declared as string type with add-if-not-exist. Validate's set
				' lacks the HYDROID and SOILCODE entries that Execute declares.
				pApField = pApFields.Create("PCTIMP", ApFieldMustExist.geApFieldMustAddIfNotExist, esriFieldType.esriFieldTypeString)
				pApFields.Add(pApField, pApField.TagName)
				pApField = pApFields.Create("DCIA", ApFieldMustExist.geApFieldMustAddIfNotExist, esriFieldType.esriFieldTypeString)
				pApFields.Add(pApField, pApField.TagName)
				pApField = pApFields.Create("KSAT", ApFieldMustExist.geApFieldMustAddIfNotExist, esriFieldType.esriFieldTypeString)
				pApFields.Add(pApField, pApField.TagName)
				pApField = pApFields.Create("SOILSTORAGE", ApFieldMustExist.geApFieldMustAddIfNotExist, esriFieldType.esriFieldTypeString)
				pApFields.Add(pApField, pApField.TagName)
				pApField = pApFields.Create("SOILSUCTION", ApFieldMustExist.geApFieldMustAddIfNotExist, esriFieldType.esriFieldTypeString)
				pApFields.Add(pApField, pApField.TagName)
				pApField = pApFields.Create("POROSITY", ApFieldMustExist.geApFieldMustAddIfNotExist, esriFieldType.esriFieldTypeString)
				pApFields.Add(pApField, pApField.TagName)
				pApLayers.Add(pApLayer, pApLayer.TagName)
				' The output is derived only when the subwatershed input actually holds a value.
				pGPParam = paramvalues.Element(0)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)
				If Not gpValue.IsEmpty Then
					pApLayer = pApLayers.GetApLayerByTagName("Subwatershed")
					Dim strError As String = ""
					' strError here only receives the display-name output of GetApLayer. The
					' parameter is updated with the fields of the configured Subwatershed layer.
					ApConfigGPNoAHD.UpdateGPParameterWithFields(pGPParam, ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, strError, True))
					' Parameter 0 is fetched again after the field update, before its value is
					' copied into the output.
					pGPParam = paramvalues.Element(0)
					' Parameter 7 is the derived output. UpdateOutputDETableWithInput copies the
					' input description into it.
					Dim pDETableOut As IGPParameter = paramvalues.Element(7)
					ApConfigGPNoAHD.UpdateOutputDETableWithInput(pGPParam, pDETableOut)
					gpValue = m_gpUtilities.UnpackGPValue(pGPParam)
					Dim outputGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pDETableOut)
					' Output properties are set from the environment and the input value, then
					' packed back so the output parameter carries them.
					ApConfigGPNoAHD.UpdateOutputProperties(envMgr, gpValue, outputGPValue)
					m_gpUtilities.PackGPValue(outputGPValue, pDETableOut)
				End If
			End If
			Return validateMsgs


		Catch ex As Exception

			' An exception during validation yields a message list holding the error.
			Dim errMsgs As IGPMessages = New GPMessages
			errMsgs.AddError(2, ex.ToString)
			Return errMsgs

		End Try
	End Function

	''=========================================================================
	''" Function: Execute
	''=========================================================================
	Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
		Try
			' Runs without updating values, using the definitions Validate cached. A call before
			' Validate would pass an unset m_parameters.
			Dim validateMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
			Dim bSet As Boolean
			Dim gpValue As IGPValue
			Dim pMsg As IGPMessage
			Dim pGPParam As IGPParameter
			Dim pReturnValue As IGPValue
			Dim pApLayer As ApLayer
			Dim strError As String
			bSet = False

			' Any error-level message sets bSet up front, so validation runs again at the end of
			' recovery even when no single block below fires.
			If validateMsgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
				bSet = True
			End If

			'parameter 0
			pMsg = validateMsgs.GetMessage(0)
			' Same recovery as in Validate: a failed input is replaced by the configured layer for
			' its tag, and bSet is set.
			If pMsg.IsError Then ' Recover from any missing/invalid values
				pGPParam = paramvalues.Element(0)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)

				Dim strLayerDisplayName As String

				pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", strLayerDisplayName, True)
				pReturnValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerDisplayName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(pReturnValue, pGPParam)

				bSet = True

			End If

			'parameter 1
			pMsg = validateMsgs.GetMessage(1)
			If pMsg.IsError Then ' Recover from any missing/invalid values
				pGPParam = paramvalues.Element(1)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)

				Dim strLayerDisplayName As String

				pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DCIAGrid", strLayerDisplayName, True)
				pReturnValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerDisplayName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(pReturnValue, pGPParam)

				bSet = True

			End If

			'parameter 2
			pMsg = validateMsgs.GetMessage(2)
			If pMsg.IsError Then ' Recover from any missing/invalid values
				pGPParam = paramvalues.Element(2)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)

				Dim strLayerDisplayName As String

				pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PctImpGrid", strLayerDisplayName, True)
				pReturnValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerDisplayName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(pReturnValue, pGPParam)

				bSet = True

			End If

			'parameter 3
			pMsg = validateMsgs.GetMessage(3)
			If pMsg.IsError Then ' Recover from any missing/invalid values
				pGPParam = paramvalues.Element(3)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)

				Dim strLayerDisplayName As String

				pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "KSatGrid", strLayerDisplayName, True)
				pReturnValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerDisplayName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(pReturnValue, pGPParam)

				bSet = True

			End If

			'parameter 4
			pMsg = validateMsgs.GetMessage(4)
			If pMsg.IsError Then ' Recover from any missing/invalid values
				pGPParam = paramvalues.Element(4)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)

				Dim strLayerDisplayName As String

				pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SStGrid", strLayerDisplayName, True)
				pReturnValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerDisplayName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(pReturnValue, pGPParam)

				bSet = True

			End If

			'parameter 5
			pMsg = validateMsgs.GetMessage(5)
			If pMsg.IsError Then ' Recover from any missing/invalid values
				pGPParam = paramvalues.Element(5)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)

				Dim strLayerDisplayName As String

				pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SSuGrid", strLayerDisplayName, True)
				pReturnValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerDisplayName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(pReturnValue, pGPParam)

				bSet = True

			End If

			'parameter 6
			pMsg = validateMsgs.GetMessage(6)
			If pMsg.IsError Then ' Recover from any missing/invalid values
				pGPParam = paramvalues.Element(6)
				gpValue = m_gpUtilities.UnpackGPValue(pGPParam)

				Dim strLayerDisplayName As String

				pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PorosityGrid", strLayerDisplayName, True)
				pReturnValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerDisplayName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(pReturnValue, pGPParam)

				bSet = True

			End If


			' A second validation after recovery decides whether the run can continue.
			If bSet Then validateMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

			Dim bError As Boolean = False
			' Only an error on parameter 0 stops the run. Errors left on the optional rasters do
			' not prevent the operation from being called.
			pMsg = validateMsgs.GetMessage(0)
			If pMsg.IsError Then
				message.AddError(2, "in_drainagearea_features not defined properly.")
				bError = True
			End If

			If bError = True Then Exit Sub

			' All seven input values are unpacked. Empty optional rasters are still passed on
			' through the mapping below.
			pGPParam = paramvalues.Element(0)
			Dim in_subwatershed_fc As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
			Dim pGPParamDCIA As IGPParameter = paramvalues.Element(1)
			Dim in_dcia_in As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamDCIA)
			Dim pGPParamPCTIMP As IGPParameter = paramvalues.Element(2)
			Dim in_pctimp_in As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamPCTIMP)
			Dim pGPParamKSat As IGPParameter = paramvalues.Element(3)
			Dim in_ksat_in As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamKSat)
			Dim pGPParamSST As IGPParameter = paramvalues.Element(4)
			Dim in_sst_in As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamSST)
			Dim pGPParamSSU As IGPParameter = paramvalues.Element(5)
			Dim in_ssu_in As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamSSU)
			Dim pGPParamPOR As IGPParameter = paramvalues.Element(6)
			Dim in_por_in As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamPOR)

			' The manager and configuration node are resolved again here, the same way as in
			' ParameterInfo, before the layer lookups.
			m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

			If (m_apProgMgr Is Nothing) Then
				m_apProgMgr = New ApFramework9.ApProgWorkMgr
				m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
				m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
			Else
				m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
			End If

			Dim pLayerList As ApLayers

			' Maps each layer tag to its GP value. Hashtable.Add throws on a duplicate key, so
			' every tag created below must be distinct.
			Dim hshGPLayersMapping As New Hashtable
			Dim pApLayers As ApLayers
			pApLayers = New ApLayers
			Dim pApFields As ApFields
			Dim pApField As ApField
			'Subwatershed
			pApLayer = pApLayers.Create("Subwatershed", True)
			pApFields = pApLayer.Fields
			' HYDROID uses compare-name, while every other field here uses add-if-not-exist. It is
			' declared to be matched by name rather than created.
			pApField = pApFields.Create("HYDROID", ApFieldMustExist.geApFieldMustCompareName, esriFieldType.esriFieldTypeString)
			pApFields.Add(pApField, pApField.TagName)
			pApField = pApFields.Create("PCTIMP", ApFieldMustExist.geApFieldMustAddIfNotExist, esriFieldType.esriFieldTypeString)
			pApFields.Add(pApField, pApField.TagName)
			pApField = pApFields.Create("DCIA", ApFieldMustExist.geApFieldMustAddIfNotExist, esriFieldType.esriFieldTypeString)
			pApFields.Add(pApField, pApField.TagName)
			' SOILCODE is declared here but not in Validate's output schema.
			pApField = pApFields.Create("SOILCODE", ApFieldMustExist.geApFieldMustAddIfNotExist, esriFieldType.esriFieldTypeString)
			pApFields.Add(pApField, pApField.TagName)
			pApField = pApFields.Create("KSAT", ApFieldMustExist.geApFieldMustAddIfNotExist, esriFieldType.esriFieldTypeString)
			pApFields.Add(pApField, pApField.TagName)
			pApField = pApFields.Create("SOILSTORAGE", ApFieldMustExist.geApFieldMustAddIfNotExist, esriFieldType.esriFieldTypeString)
			pApFields.Add(pApField, pApField.TagName)
			pApField = pApFields.Create("SOILSUCTION", ApFieldMustExist.geApFieldMustAddIfNotExist, esriFieldType.esriFieldTypeString)
			pApFields.Add(pApField, pApField.TagName)
			pApField = pApFields.Create("POROSITY", ApFieldMustExist.geApFieldMustAddIfNotExist, esriFieldType.esriFieldTypeString)
			pApFields.Add(pApField, pApField.TagName)
			pApLayers.Add(pApLayer, pApLayer.TagName)
			hshGPLayersMapping.Add(pApLayer.TagName, in_subwatershed_fc)

			'DCIA grid
			pApLayer = pApLayers.Create("DCIAGrid", True)
			pApLayers.Add(pApLayer, pApLayer.TagName)
			hshGPLayersMapping.Add(pApLayer.TagName, in_dcia_in)

			'Percent impervious grid
			pApLayer = pApLayers.Create("PctImpGrid", True)
			pApLayers.Add(pApLayer, pApLayer.TagName)
			hshGPLayersMapping.Add(pApLayer.TagName, in_pctimp_in)

			'Saturated hydraulic conductivity grid
			pApLayer = pApLayers.Create("KSatGrid", True)
			pApLayers.Add(pApLayer, pApLayer.TagName)
			hshGPLayersMapping.Add(pApLayer.TagName, in_ksat_in)

			'Soil storage grid
			pApLayer = pApLayers.Create("SStGrid", True)
			pApLayers.Add(pApLayer, pApLayer.TagName)
			hshGPLayersMapping.Add(pApLayer.TagName, in_sst_in)

			'Soil suction grid
			pApLayer = pApLayers.Create("SSuGrid", True)
			pApLayers.Add(pApLayer, pApLayer.TagName)
			hshGPLayersMapping.Add(pApLayer.TagName, in_ssu_in)

			'Porosity grid
			pApLayer = pApLayers.Create("PorosityGrid", True)
			pApLayers.Add(pApLayer, pApLayer.TagName)
			hshGPLayersMapping.Add(pApLayer.TagName, in_por_in)

			' Each tag is resolved to a concrete layer using its mapped GP value. Any error text
			' ends the run before the operation starts.
			pLayerList = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, hshGPLayersMapping, strError, Nothing)

			' In Visual Basic an unset string compares equal to "", so a Nothing strError passes
			' this check.
			If strError <> "" Then
				message.AddError(2, strError)
				Exit Sub
			End If

			' The current AddOutputsToMap setting is saved so it can be restored after the
			' operation.
			Dim bOpt As Boolean
			bOpt = m_geoProcessor.AddOutputsToMap
			m_geoProcessor.AddOutputsToMap = False

			' The inner Finally restores AddOutputsToMap even if the operation throws. The outer
			' Catch then reports that exception.
			Try
				' Cancellation tracking and the message list are passed through. strError is
				' reused, so the operation can return an error text in it.
				ArcHydroOp.GreenAmptParameters(pLayerList, 0, trackcancel, message, strError)
			Finally
				m_geoProcessor.AddOutputsToMap = bOpt
			End Try
			' Error text from the operation is added as an error message.
			If strError <> "" Then
				message.AddError(2, strError)
				Exit Sub
			End If

		Catch ex As Exception
			' Any exception is reported as an error message rather than thrown to the
			' geoprocessing framework.
			message.AddError(2, ex.ToString)
		Finally

		End Try

	End Sub

End Class

#End Region
