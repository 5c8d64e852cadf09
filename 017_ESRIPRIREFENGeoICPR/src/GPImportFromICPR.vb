' Imports ICPR model output from a folder of tables into the configured geodatabase tables, as a
' geoprocessing tool. ParameterInfo finds or loads the configuration, builds the tool's seven
' parameters and records each one's index in the fields. Execute reads those indices, resolves the
' four output tags and the variable table to layers, then calls ImportFromICPR. ImportFromICPR
' copies the node and link result tables and merges the node and link hydrograph tables into
' single tables. It then adds each new single-precision field of the node result table as a row of
' the variable definition table.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApHydro
Imports System.Xml


''' <summary>
''' Implements IGPFunction2, and the members with a trailing 1 forward to the matching interface
''' members. ParameterInfo must run on an instance before Execute, because it sets the parameter
''' indices and creates m_gpUtilities, which Validate and ImportFromICPR use.
''' </summary>
Public Class GPImportFromICPR
	Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2


	'private class members
	Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
	''' <summary>
	''' Created only in ParameterInfo and then reused by Validate, Execute and ImportFromICPR.
	''' </summary>
	Private m_gpUtilities As IGPUtilities2
	''' <summary>
	''' Parameter definitions cached by Validate on its first call, so later validations reuse the
	''' same array instead of rebuilding it.
	''' </summary>
	Private m_parameters As IArray
	Private m_metaDataFile As String = "ImportFromICPR_archydro.xml"
	Private m_helpContextID As Long = 60060104
	'new parameter for 3.0 release
	Private m_ahdName As String 'name of XML files
	''' <summary>
	''' Map element name, set only when the configuration comes from the map; otherwise it keeps its
	''' previous value.
	''' </summary>
	Private m_ahProjName As String 'name of map
	Private m_apProgMgr As ApProgworkMgr
	''' <summary>
	''' Filled in by LoadXml or taken from an earlier call, and passed to every configuration
	''' lookup, including GetFunctionParamNode in ImportFromICPR.
	''' </summary>
	Private m_configNodeName As String

	'parameter index
	Private m_tsTypeTableIndex As Integer
	''' <summary>
	''' Like the other indices, each is 0 until ParameterInfo assigns it, and Execute reads
	''' paramvalues by these positions.
	''' </summary>
	Private m_nodeResultTableIndex As Integer
	Private m_linkResultTableIndex As Integer
	Private m_nodeHydrographTableIndex As Integer
	Private m_linkHydrographTableIndex As Integer
	Private m_modelResultFolderIndex As Integer
	Private m_outputCompleteIndex As Integer
	'
	' IGPFunction Implementation
	'
	'Name
	Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
		Get
			Name = "ImportFromICPR"
		End Get
	End Property

	'Display Name (this is the tool name appeared in the dialog
	Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
		Get
			DisplayName = "Import from ICPR"
		End Get
	End Property

	'Full Name (tool ID)
	Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
		Get
			' The tool name is resolved through the function factory so that it matches the name
			' returned by Name.
			Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoICPR
			FullName = CType(factory.GetFunctionName("ImportFromICPR"), ESRI.ArcGIS.esriSystem.IName)
		End Get
	End Property
	'Renderer
	Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
		GetRenderer = Nothing
	End Function

	'Help Context ID
	Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
		Get
			HelpContext = m_helpContextID
		End Get
	End Property

	'Help File
	Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
		Get
			HelpFile = "arc_hydro_toolbox.chm"
		End Get
	End Property

	'is function licensed
	Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
		IsLicensed = True
	End Function
	'Metadata file
	Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
		Get
			MetadataFile = m_metaDataFile
		End Get
	End Property
	'dialog CLSID
	Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
		Get
			DialogCLSID = Nothing
		End Get
	End Property

	'Parameter Info updated to ArcHydroTools.xml for 3.0 release
	Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
		Get
			' Any exception is logged and the property then returns Nothing, since ParameterInfo
			' is assigned only at the end of the block.
			Try
				If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
				'************* 3.0 merge with toolbox xml file****************
				m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

				' When the map has no configuration, the default file is loaded from the
				' application path, and LoadXml returns the config node name that the lookups
				' below need. When the map does have one, only the project name is refreshed.
				If m_apProgMgr Is Nothing Then
					'not in the map
					m_apProgMgr = New ApProgworkMgr
					m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
					m_configNodeName = m_apProgMgr.LoadXml(m_ahdName) 'After this point config node is defined.
				Else
					'not using the DEFAULT Config File
					m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
				End If


				'***********************************

				Dim pParameters As IArray
				Dim gpParam1, gpParam2 As IGPParameterEdit3
				Dim pApLayer As ApLayer
				Dim pString As String


				' Parameters are added in a fixed order and each index field is set to match it (0
				' folder, 1 variable table, 2 to 5 output tables, 6 completion flag), so inserting
				' a parameter means updating every later index.
				pParameters = New ESRI.ArcGIS.esriSystem.Array
				gpParam1 = New GPParameter
				gpParam2 = New GPParameter

				'param1: ICPR model result folder
				gpParam1 = ApConfigGP.GetGPParameterFolder("", "in_modelresult_location", "Input Model Result Location", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
				pParameters.Add(gpParam1)
				m_modelResultFolderIndex = 0

				'param2 pre-defined variables table
				pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "VariableDefinition", pString, True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
				' The variable definition table is an input with no default text, while each
				' output table below passes along the pString that GetApLayer was given as its
				' default.
				gpParam1 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_variabledefinition_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
				pParameters.Add(gpParam1)
				m_tsTypeTableIndex = 1

				'param3 ICPR_NODE_RESULT Table
				pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ICPRNodeResult", pString, True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
				gpParam2 = ApConfigGP.GetGPParameterFromApLayer(pString, pApLayer, "out_node_result_table", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
				pParameters.Add(gpParam2)
				m_nodeResultTableIndex = 2

				'param4 ICPR_LINK_RESULT Table
				pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ICPRLinkResult", pString, True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
				gpParam2 = ApConfigGP.GetGPParameterFromApLayer(pString, pApLayer, "out_link_result_table", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
				pParameters.Add(gpParam2)
				m_linkResultTableIndex = 3

				'param5 ICPR_NODE_Hydrograph Table
				pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ICPRNodeHydrograph", pString, True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
				gpParam2 = ApConfigGP.GetGPParameterFromApLayer(pString, pApLayer, "out_node_hydrograph_table", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
				pParameters.Add(gpParam2)
				m_nodeHydrographTableIndex = 4

				'param6 ICPR_LINK_Hydrograph Table
				pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ICPRLinkHydrograph", pString, True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
				gpParam2 = ApConfigGP.GetGPParameterFromApLayer(pString, pApLayer, "out_link_hydrograph_table", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
				pParameters.Add(gpParam2)
				m_linkHydrographTableIndex = 5

				'param7: output complete flag
				gpParam2 = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
				pParameters.Add(gpParam2)
				m_outputCompleteIndex = 6

				ParameterInfo = pParameters

			Catch ex As Exception
				ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
			Finally
				' Runs after every call, whether or not an exception occurred, forcing a full
				' collection and waiting for pending finalizers.
				System.GC.Collect()
				System.GC.WaitForPendingFinalizers()
			End Try


		End Get

	End Property

	'Validate
	Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
		Try
			' Calling ParameterInfo here also creates m_gpUtilities on a fresh instance before
			' InternalValidate uses it.
			If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
			If updateValues = True Then Call UpdateParameters(paramvalues, envMgr)
			' Standard checks against the cached definitions, after the empty UpdateParameters
			' hook and before UpdateMessages.
			Dim Messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
			Call UpdateMessages(paramvalues, envMgr, Messages)
			Validate = Messages
		Catch ex As Exception
			ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
			' Any exception is returned as a single error message (code 2) instead of propagating
			' to the geoprocessing framework.
			Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
			errMessages.AddError(2, ex.Message)
			Return errMessages
		End Try
	End Function

	''' <summary>
	''' No parameter depends on another, so nothing is changed here.
	''' </summary>
	Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

	End Sub

	Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
		Try
			' Any exception from the messages object is logged and does not fail validation.
			Messages.IsError()
		Catch ex As Exception
			ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
		End Try
	End Sub


	''' <summary>
	''' Refreshes the configuration exactly as ParameterInfo does, unpacks the six input and output
	''' values by their stored indices, and maps each configuration tag to its value. After
	''' resolving them to layers it runs the import and reports failure as an error with code 2.
	''' </summary>
	Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
		Try
			'****************3.0 changes: updated to ArcHydroTools.xml
			m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

			If m_apProgMgr Is Nothing Then
				'not in the map
				m_apProgMgr = New ApProgworkMgr
				m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
				m_configNodeName = m_apProgMgr.LoadXml(m_ahdName) 'After this point config node is defined.
			Else
				'not using the DEFAULT Config File
				m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
			End If

			Dim pDebug As Integer = ApConfigBasic.ProgDebugLevel

			'Get the Parameter
			Dim pParam As IGPParameter

			'get the input model result folder
			pParam = CType(paramvalues.Element(m_modelResultFolderIndex), IGPParameter)
			' The folder value is later passed as text (GetAsText) and opened as a workspace by
			' ImportFromICPR.
			Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

			pParam = CType(paramvalues.Element(m_tsTypeTableIndex), IGPParameter)
			Dim pGPValueTsType As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

			pParam = CType(paramvalues.Element(m_nodeResultTableIndex), IGPParameter)
			Dim pGPValueOutNodeResultTable As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

			pParam = CType(paramvalues.Element(m_linkResultTableIndex), IGPParameter)
			Dim pGPValueOutLinkResultTable As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

			pParam = CType(paramvalues.Element(m_nodeHydrographTableIndex), IGPParameter)
			Dim pGPValueOutNodeHydroTable As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

			pParam = CType(paramvalues.Element(m_linkHydrographTableIndex), IGPParameter)
			Dim pGPValueOutLinkHydroTable As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

			' Keyed by the same tag names as pApLayers, so the resolver can pair each layer
			' template with the value the user gave.
			Dim pHashTable As New Hashtable
			Dim pApLayers As New ApLayers

			Dim pApLayer As ApLayer

			' The variable table must already exist and have a VARNAME field, because
			' ImportFromICPR writes new variable names into that field.
			pApLayer = pApLayers.Create("VariableDefinition", True)
			With pApLayer.Fields
				Dim pApField As ApField
				pApField = .Create("VARNAME", ApField.ApFieldMustExist.Yes)
				.Add(pApField, pApField.TagName)
			End With
			pApLayers.Add(pApLayer, pApLayer.TagName)
			pHashTable.Add(pApLayer.TagName, pGPValueTsType)

			' The four output tags are declared as geodatabase tables with creation set to Always,
			' unlike the variable table, which has no extra type or creation arguments.
			pApLayer = pApLayers.Create("ICPRNodeResult", False, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.GeoDatabaseTable, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerCreation.Always)
			pApLayers.Add(pApLayer, pApLayer.TagName)
			pHashTable.Add(pApLayer.TagName, pGPValueOutNodeResultTable)

			pApLayer = pApLayers.Create("ICPRLinkResult", False, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.GeoDatabaseTable, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerCreation.Always)
			pApLayers.Add(pApLayer, pApLayer.TagName)
			pHashTable.Add(pApLayer.TagName, pGPValueOutLinkResultTable)

			pApLayer = pApLayers.Create("ICPRNodeHydrograph", False, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.GeoDatabaseTable, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerCreation.Always)
			pApLayers.Add(pApLayer, pApLayer.TagName)
			pHashTable.Add(pApLayer.TagName, pGPValueOutNodeHydroTable)

			pApLayer = pApLayers.Create("ICPRLinkHydrograph", False, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.GeoDatabaseTable, ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerCreation.Always)
			pApLayers.Add(pApLayer, pApLayer.TagName)
			pHashTable.Add(pApLayer.TagName, pGPValueOutLinkHydroTable)

			Dim strMessage As String
			' A non-empty strMessage means some layer could not be resolved; the tool stops before
			' touching any data.
			Dim pApLayersInMap As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pHashTable, strMessage, Nothing, "", False)
			If strMessage <> "" Then
				message.AddError(2, strMessage)
				Exit Sub
			End If
			' ImportFromICPR reports failure through the ByRef strMessage (the exception text),
			' not through its return value, which is ignored here.
			ImportFromICPR(m_apProgMgr, pApLayersInMap, pGPValue.GetAsText, ApConfigBasic.ProgDebugLevel, trackcancel, message, strMessage)

			If strMessage <> "" Then
				message.AddError(2, strMessage)
				Exit Sub
			End If

			' The completion flag is set only when the import reaches this point without an error.
			pParam = CType(paramvalues.Element(m_outputCompleteIndex), IGPParameter)
			If strMessage <> "" Then
				pParam.Value.SetAsText("False")
				message.AddError(2, strMessage)
			Else
				pParam.Value.SetAsText("True")
			End If

		Catch ex As Exception
			ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
			message.AddError(2, ex.ToString)
		End Try

	End Sub
	''' <summary>
	''' Reads the configuration through the fields m_apProgMgr, m_configNodeName and m_gpUtilities
	''' rather than its apProgMgr argument; debug and trackcancel are not read. Any exception ends
	''' the edit session, is copied into exMessage and becomes the return value.
	''' </summary>
	Public Function ImportFromICPR(ByVal apProgMgr As ApProgworkMgr, ByVal apLayers As ApLayers, ByVal resultFolder As String, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
		Dim pGPUtilities2 As IGPUtilities2
		Try
			pGPUtilities2 = New GPUtilities
			'Get the model table names and their tags from the configuration
			Dim pTableRootNode As Xml.XmlNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "ICPR", "ModelTableNames", "", "")

			Dim pTableNode As Xml.XmlNode
			Dim i As Integer
			Dim pHash As New Hashtable
			' Each child node of ModelTableNames gives a tag (first attribute) and a name pattern
			' (second attribute). A repeated tag makes Hashtable.Add throw, which ends the import
			' through the Catch.
			For i = 0 To pTableRootNode.ChildNodes.Count - 1
				pTableNode = pTableRootNode.ChildNodes.Item(i)
				pHash.Add(pTableNode.Attributes(0).Value, pTableNode.Attributes(1).Value)
			Next
			Dim variableDefinitionTable As ITable
			Dim varNameField As ApField
			Dim pApLayer As ApLayer

			' The field index is refreshed against the opened table so that varNameField.index is
			' valid for the row writes at the end.
			pApLayer = apLayers.GetApLayerByTagName("VariableDefinition")
			variableDefinitionTable = pApLayer.pTable
			pApLayer.Fields.UpdateFieldsIndex(variableDefinitionTable)
			varNameField = pApLayer.Fields.GetApFieldByTagName("VARNAME")

			Dim pNodeResultTable As ApLayer
			pNodeResultTable = apLayers.GetApLayerByTagName("ICPRNodeResult")

			Dim pLinkResultTable As ApLayer
			pLinkResultTable = apLayers.GetApLayerByTagName("ICPRLinkResult")

			Dim pNodeHydrographTable As ApLayer
			pNodeHydrographTable = apLayers.GetApLayerByTagName("ICPRNodeHydrograph")

			Dim pLinkHydrographTable As ApLayer
			pLinkHydrographTable = apLayers.GetApLayerByTagName("ICPRLinkHydrograph")

			Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
			Dim pDatasetEnum As ESRI.ArcGIS.Geodatabase.IEnumDataset
			Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
			Dim pInputRows As ESRI.ArcGIS.esriSystem.IVariantArray
			Dim pWorkspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory

			pWorkspaceFactory = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory
			' Opens the result folder as a shapefile workspace and enumerates only its standalone
			' tables.
			pDatasetEnum = pWorkspaceFactory.OpenFromFile(resultFolder, 0).Datasets(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTTable)
			pDatasetEnum.Reset()
			pDataset = pDatasetEnum.Next
			Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
			Dim pField As ESRI.ArcGIS.Geodatabase.IField
			Dim i1 As Integer
			Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
			Dim pTable As ESRI.ArcGIS.Geodatabase.ITable

			Dim calHydrographs As String
			Dim observedHydrographs As String

			' Merge field mapping stubs for the link hydrograph output: Name, Variable, TSTime and
			' TSValue. Each matching source table later appends its own source column to each
			' stub.
			Dim pICPRLinkResult As String = "Name 'Name' true true false 15 Text 0 0 ,First,#"
			Dim pICPRLinkVariable As String = "Variable 'Variable' true true false 15 Text 0 0 ,First,#"
			Dim pICPRLinkTSTime As String = "TSTime 'TSTime' true true false 8 Float 0 0 ,First,#"
			Dim pICPRLinkTSValue As String = "TSValue 'TSValue' true true false 8 Float 0 0 ,First,#"

			' Node hydrograph stubs match the link ones, except that TSValue is later fed from
			' STAGE instead of FLOW.
			Dim pICPRNodeResult As String = "Name 'Name' true true false 15 Text 0 0 ,First,#"
			Dim pICPRNodeVariable As String = "Variable 'Variable' true true false 15 Text 0 0 ,First,#"
			Dim pICPRNodeTSTime As String = "TSTime 'TSTime' true true false 8 Float 0 0 ,First,#"
			Dim pICPRNodeTSValue As String = "TSValue 'TSValue' true true false 8 Float 0 0 ,First,#"


			While Not pDataset Is Nothing
				' Result tables are matched when the dataset name ends with the configured
				' pattern, and hydrograph tables when it contains the pattern. The tests are
				' independent, so one dataset can satisfy more than one of them.
				pTable = pDataset
				'Import the node result table
				If pDataset.BrowseName.EndsWith(pHash(pNodeResultTable.TagName)) Then
					If Not messages Is Nothing Then messages.AddMessage("Copying " + pDataset.BrowseName + " to " + pNodeResultTable.Name)
					pInputRows = New ESRI.ArcGIS.esriSystem.VarArray
					pInputRows.Add(pTable)
					pInputRows.Add(pNodeResultTable.TargetLocation + "\" + pNodeResultTable.Name)
					' A failed copy throws, so the error is reported and the remaining
					' datasets are not processed.
					pGeoProcessor.Execute("CopyRows_management", pInputRows, Nothing)
				End If
				'Import the link result table
				If pDataset.BrowseName.EndsWith(pHash(pLinkResultTable.TagName)) Then
					If Not messages Is Nothing Then messages.AddMessage("Copying " + pDataset.BrowseName + " to " + pLinkResultTable.Name)
					pInputRows = New ESRI.ArcGIS.esriSystem.VarArray
					pInputRows.Add(pTable)
					pInputRows.Add(pLinkResultTable.TargetLocation + "\" + pLinkResultTable.Name)
					pGeoProcessor.Execute("CopyRows_management", pInputRows, Nothing)
				End If
				'Collect the node hydrograph tables
				If pDataset.BrowseName.Contains(pHash(pNodeHydrographTable.TagName)) Then
					' For source tables A then B, the Name mapping becomes "Name 'Name' ...
					' ,First,#,A,NAME,-1,-1,B,NAME,-1,-1", so the merged table takes NAME, SIM,
					' TIME and STAGE from every source.
					pICPRNodeResult += "," + pDataset.BrowseName + ",NAME,-1,-1"
					pICPRNodeVariable += "," + pDataset.BrowseName + ",SIM,-1,-1"
					pICPRNodeTSTime += "," + pDataset.BrowseName + ",TIME,-1,-1"
					pICPRNodeTSValue += "," + pDataset.BrowseName + ",STAGE,-1,-1"
					' Builds the semicolon-separated input list for Merge, for example "A;B", in
					' the same order as the field mapping entries.
					If calHydrographs = "" Then
						calHydrographs = pDataset.BrowseName
					Else
						calHydrographs += ";" + pDataset.BrowseName
					End If
				End If
				'Collect the link hydrograph tables
				If pDataset.BrowseName.Contains(pHash(pLinkHydrographTable.TagName)) Then
					pICPRLinkResult += "," + pDataset.BrowseName + ",NAME,-1,-1"
					pICPRLinkVariable += "," + pDataset.BrowseName + ",SIM,-1,-1"
					pICPRLinkTSTime += "," + pDataset.BrowseName + ",TIME,-1,-1"
					pICPRLinkTSValue += "," + pDataset.BrowseName + ",FLOW,-1,-1"
					If observedHydrographs = "" Then
						observedHydrographs = pDataset.BrowseName
					Else
						observedHydrographs += ";" + pDataset.BrowseName
					End If
				End If
				pDataset = pDatasetEnum.Next
			End While
			'Merge the node hydrograph tables
			If calHydrographs <> "" Then
				Dim pNodeHydrorgraphDataset As IDataset
				' An existing output must be removed first, because Merge creates its output
				' table.
				pNodeHydrorgraphDataset = m_gpUtilities.OpenDatasetFromLocation(pNodeHydrographTable.TargetLocation + "\" + pNodeHydrographTable.Name)
				If Not pNodeHydrorgraphDataset Is Nothing Then
					' The dataset is reopened only after a delete; if it still opens afterwards,
					' or if it could not be deleted, a warning is issued and the merge is skipped.
					If pNodeHydrorgraphDataset.CanDelete Then
						pNodeHydrorgraphDataset.Delete()
					End If
					If Not messages Is Nothing Then messages.AddMessage("nodeHydrographDataset " + CStr(pNodeHydrorgraphDataset Is Nothing))
					pNodeHydrorgraphDataset = m_gpUtilities.OpenDatasetFromLocation(pNodeHydrographTable.TargetLocation + "\" + pNodeHydrographTable.Name)
				End If
				If pNodeHydrorgraphDataset Is Nothing Then
					If Not messages Is Nothing Then messages.AddMessage("Copying stage time series to " + pNodeHydrographTable.Name)
					Dim pFieldMetaTable As String
					' The four field mappings are joined with semicolons into the field mapping
					' argument, which is the third Merge argument after the inputs and the output
					' path.
					pFieldMetaTable = pICPRNodeResult + ";" + pICPRNodeVariable + ";" + pICPRNodeTSTime + ";" + pICPRNodeTSValue
					pInputRows = New ESRI.ArcGIS.esriSystem.VarArray
					pInputRows.Add(calHydrographs)
					pInputRows.Add(pNodeHydrographTable.TargetLocation + "\" + pNodeHydrographTable.Name)
					pInputRows.Add(pFieldMetaTable)
					pGeoProcessor.Execute("Merge_management", pInputRows, Nothing)
				Else
					If Not messages Is Nothing Then messages.AddWarning(pNodeHydrographTable.TargetLocation + "\" + pNodeHydrographTable.Name + " could not be deleted. Please check if the table is in use!")
				End If
			End If
			'Merge the link hydrograph tables
			If observedHydrographs <> "" Then
				Dim pLinkHydrorgraphDataset As IDataset
				' Same delete-then-merge sequence as for the node hydrographs, except that the
				' link output receives FLOW values.
				pLinkHydrorgraphDataset = m_gpUtilities.OpenDatasetFromLocation(pLinkHydrographTable.TargetLocation + "\" + pLinkHydrographTable.Name)
				If Not pLinkHydrorgraphDataset Is Nothing Then
					If pLinkHydrorgraphDataset.CanDelete Then
						pLinkHydrorgraphDataset.Delete()
					End If
					pLinkHydrorgraphDataset = m_gpUtilities.OpenDatasetFromLocation(pLinkHydrographTable.TargetLocation + "\" + pLinkHydrographTable.Name)
				End If
				If pLinkHydrorgraphDataset Is Nothing Then
					If Not messages Is Nothing Then messages.AddMessage("Copying flow time series to " + pLinkHydrographTable.Name)
					Dim pFieldMetaTable As String
					pFieldMetaTable = pICPRLinkResult + ";" + pICPRLinkVariable + ";" + pICPRLinkTSTime + ";" + pICPRLinkTSValue
					pInputRows = New ESRI.ArcGIS.esriSystem.VarArray
					pInputRows.Add(observedHydrographs)
					pInputRows.Add(pLinkHydrographTable.TargetLocation + "\" + pLinkHydrographTable.Name)
					pInputRows.Add(pFieldMetaTable)
					pGeoProcessor.Execute("Merge_management", pInputRows, Nothing)
				Else
					If Not messages Is Nothing Then messages.AddWarning(pLinkHydrographTable.TargetLocation + "\" + pLinkHydrographTable.Name + " could not be deleted. Please check if the table is in use!")
				End If
			End If
			'Register the result variables of the node result table
			pFields = m_gpUtilities.OpenTableFromString(pNodeResultTable.TargetLocation + "\" + pNodeResultTable.Name).Fields
			' Reopens the node result table copied above by its target path; only that table's
			' fields are registered, not the link result table's.
			For i1 = 0 To pFields.FieldCount - 1
				pField = pFields.Field(i1)
				'Only insert the single type fields into the table.
				If pField.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle Then
					pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
					' Single quotes in the field name are doubled for the SQL literal, for example
					' Max'Stg gives VARNAME = 'Max''Stg'.
					pQueryFilter.WhereClause = "VARNAME = '" + pField.Name.Replace("'", "''") + "'"
					' Inserts the name only when no row has it yet, so running the import again
					' adds no duplicate variable names.
					If variableDefinitionTable.RowCount(pQueryFilter) = 0 Then
						Dim pRow As ESRI.ArcGIS.Geodatabase.IRow
						pRow = variableDefinitionTable.CreateRow
						pRow.Value(varNameField.index) = pField.Name
						Call pRow.Store()
					End If
				End If
			Next
			' This return value is the only sign of success; the caller judges success by
			' exMessage remaining empty.
			ImportFromICPR = "ICPR model results imported successfully!"
		Catch ex As Exception
			' Ends the edit session through a new GPUtilities instance before the error text is
			' returned.
			pGPUtilities2.CleanupEditSession(True)
			exMessage = ex.ToString
			ImportFromICPR = exMessage
		End Try
	End Function

	'new GetRenderer for 3.0 release
	Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
		GetRenderer1 = Nothing
	End Function

	''' <summary>
	''' This and the other members with a trailing 1 delegate to the interface members, so both
	''' entry points behave the same.
	''' </summary>
	Public ReadOnly Property ParameterInfo1() As IArray
		Get
			ParameterInfo1 = ParameterInfo
		End Get
	End Property

	Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID

		Get
			DialogCLSID1 = DialogCLSID
		End Get
	End Property

	Public ReadOnly Property DisplayName1() As String
		Get
			DisplayName1 = DisplayName
		End Get
	End Property

	Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
		Execute(paramvalues, trackcancel, envMgr, message)
	End Sub

	Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
		Get
			FullName1 = FullName
		End Get
	End Property

	Public ReadOnly Property HelpContext1() As Integer
		Get
			HelpContext1 = HelpContext
		End Get
	End Property

	Public ReadOnly Property HelpFile1() As String
		Get
			HelpFile1 = HelpFile
		End Get
	End Property

	Public Function IsLicensed1() As Boolean
		IsLicensed1 = IsLicensed()
	End Function

	Public ReadOnly Property MetadataFile1() As String
		Get
			MetadataFile1 = MetadataFile
		End Get
	End Property

	Public ReadOnly Property Name1() As String
		Get
			Name1 = Name
		End Get
	End Property

	Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
		Validate1 = Validate(paramvalues, updateValues, envMgr)
	End Function
End Class
