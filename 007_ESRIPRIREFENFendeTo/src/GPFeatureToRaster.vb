#Region "Imports"
Imports System.IO
Imports System.Collections.Generic
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst

#End Region

#Region "Class GPFeatureToRaster"
''' <summary>
''' Geoprocessing tool that rasterises a numeric field of a subbasin polygon layer for a chosen
''' parameter tag. The output raster is aligned to the terrain grid's extent.
''' </summary>
Public Class GPFeatureToRaster
	Implements IGPFunction2
#Region "class members"
	Private m_geoProcessor As GeoProcessor = New GeoProcessor
	Private m_gpUtilities As IGPUtilities2 'GPUtilities
	Private m_parameters As IArray
	Private m_metaDataFile As String = "FeatureToRaster_geohms.xml" 'Metadata file name
	Private m_helpContextID As Long = CType(60030018, Long)

	Private m_geohmsConfigFileName As String
	Private m_mapElementName As String
	Private m_apProgMgr As ApProgworkMgr
	Private m_configNodeName As String

	''' <summary>
	''' These indices record the position of each parameter in the array built by ParameterInfo.
	''' UpdateParameters and Execute read the values only through them. If the order of the Add
	''' calls in ParameterInfo changes, these indices must change with it.
	''' </summary>
	Private m_paramLayerIndex, m_paramTagIndex, m_paramFieldIndex, m_paramGridIndex As Integer
	Private m_rawdemIndex, m_cellsizeIndex As Integer

	Private m_utilsGen As New ApUtilsGen
	Private m_hmsFunctions As New HMSFunctions
	Private m_paramApFields As ApFields
	Private m_paramApField As ApField
	Private m_lossParamApFields As ApFields

#End Region

#Region "IGPFunction2 Interface Implementations"

	''' <summary> 
	''' Name is the internal name of the function and must be unique in the toolbox.Names should not have spaces. 
	''' If you implement this interface directly this property should return a unique name for the tool.
	''' </summary> 
	ReadOnly Property Name() As String Implements IGPFunction2.Name
		Get
			' This must match the name passed to GetFunctionName in FullName.
			Return "FeatureToRaster" 'The local name for this GP Function
		End Get
	End Property

	''' <summary> 
	''' The name that will be displayed for this function in the toolbox.The DisplayName should 
	''' be localized. If you implement this interface directly this property should return 
	''' the localized name this tool.
	''' </summary> 
	ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
		Get
			Return "Feature To Raster" 'The localized name for this GP Function
		End Get
	End Property

	''' <summary> 
	''' A name object referencing a GPFunctionFactory and the name of the function. 
	''' If you implement this interface directly this property should be an instance of IFunctionName.
	''' </summary> 
	ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
		Get
			Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
			Return CType(factory.GetFunctionName("FeatureToRaster"), IName)
		End Get
	End Property

	'''<summary> 
	''' Returns a reference to the renderer that should be used to display the output 
	''' data of this function. If null, the default renderer for the Data Type will be used. 
	'''</summary> 
	Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
		Return Nothing
	End Function
	''' <summary> 
	''' One of the HelpContext or HelpFile properties should be Implemented 
	'''since they are used to access a .chm file for this function. HelpContext 
	'''is a 32 bit integer that contains the context Id into the Html Help File
	''' (.chm) used for this function.Use of the HelpFile Property is strongly 
	'''recommended, since the file name of the Html Help can be localized.
	''' </summary> 
	ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
		Get
			' The help context value fits in an Integer, so the narrowing cast does not
			' overflow.
			Return CType(m_helpContextID, Integer)
		End Get
	End Property

	''' <summary> 
	''' One of the HelpContext or HelpFile properties should be implemented since 
	''' they are used to access a .chm file for this function.  If you Implement the
	'' The HelpFile is a file path to a Html Help File (.chm) containing the documentation 
	''' for this function.
	''' </summary> 
	ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
		Get
			Return "arc_hydro_toolbox.chm"
		End Get
	End Property

	''' <summary> 
	''' Is this Function licensed for execution ? 
	''' </summary> 
	Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
		Return True 'If the function is restricted to certain Product or Extension Licenses return them here.
	End Function
	''' <summary> 
	''' A MetadataFile should be implemented if the function requires documention which
	''' does not exist in the Item description. 
	''' The GP framework will check during tool registration if there is a metadata xml 
	''' stream already associated with the Item. If this is not present and metadatafile 
	''' name is returned, then the framework will reference this when the user clicks on
	'' the tool description button in the help pane of toolbox explorer window. This xml
	''' is then displayed as a preformated set of lines (\n, multiple spaces etc are preserved).
	''' Does not need implementing if caller only interacts with UI components. 
	''' Should localize file name, multiple localized files with same name in different 
	'''resource folders.
	''' </summary> 
	ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
		Get
			Return m_metaDataFile
		End Get
	End Property

	''' <summary> 
	''' Optional: The UID of the dialog which shows when Open is clicked. Either implement 
	'''this function and return a valid CLSID or return null.  If you return an object from pDialog this 
	'''is ignored
	''' </summary>
	ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
		Get
			Return Nothing
		End Get
	End Property

	''' <summary> 
	''' The resulting list of parameter objects to build the user interface. 
	''' Implementers of these interfaces are encouraged to both set a default value and 
	''' establish an appropriate data filter to constrain the user input in the dialogs/command-line.
	''' </summary> 
	ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
		Get
			Try
				If m_gpUtilities Is Nothing Then
					m_gpUtilities = New GPUtilities
				End If

				' The project configuration open in the map is preferred. Only if there is
				' none is the configuration file read from the application folder, with no map
				' element name.
				m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
				If m_apProgMgr Is Nothing Then
					m_apProgMgr = New ApProgworkMgr
					m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
					m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
					m_mapElementName = ""
				Else
					m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
				End If

				Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array
				Dim newParamLayer As IGPParameterEdit3 = New GPParameter
				Dim newParamGrid As IGPParameterEdit3 = New GPParameter
				Dim curApLayer As ApLayer
				Dim valTag As String = ""

				curApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "ParamLayer", valTag, True, ApLayer.ApLayerType.apFeature, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasOptional, ApLayer.ApHas.apHasOptional, Nothing)
				newParamLayer = ApConfigGP.GetGPParameterFromApLayer("", curApLayer, "in_param_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
				[paramArray].Add(newParamLayer)
				m_paramLayerIndex = 0

				'Determine HMSFieldTable parameters
				Dim paramNode As Xml.XmlNode
				paramNode = m_apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "SubbasinParams", "CommonParams/ApFields[@TagName='ApFields']", "", "")
				If Not paramNode Is Nothing Then
					m_paramApFields = m_apProgMgr.GetApFields(paramNode)
				End If

				Dim newConfigNode As Xml.XmlNode
				Dim lossConfigNode As Xml.XmlNode = m_apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "SubbasinParams", "LossMethods", "", "")
				If Not lossConfigNode Is Nothing Then
					' Only loss-method nodes marked Current="True" contribute fields. If
					' several are marked, the last one read wins.
					For n As Integer = 0 To lossConfigNode.ChildNodes.Count - 1
						newConfigNode = lossConfigNode.ChildNodes.Item(n)
						If newConfigNode.Attributes IsNot Nothing AndAlso newConfigNode.Attributes.GetNamedItem("Current") IsNot Nothing AndAlso newConfigNode.Attributes.GetNamedItem("Current").InnerXml = "True" Then
							paramNode = newConfigNode.SelectSingleNode("ApFields[@TagName='ApFields']")
							If Not paramNode Is Nothing Then
								m_lossParamApFields = m_apProgMgr.GetApFields(paramNode)
							End If
						End If
					Next
				End If

				' If the configuration defines no parameter fields at all, a single string
				' parameter is shown instead. It carries the configuration error text, so the
				' dialog explains what is wrong rather than offering an empty tag list.
				If m_paramApFields Is Nothing And m_lossParamApFields Is Nothing Then
					newParamLayer = ApConfigGP.GetGPParameterString("", "parameter", "SubbasinParams node under ApFunctions not defined correctly!", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
					[paramArray].Add(newParamLayer)
					Return [paramArray]
				End If

				Dim newItem As ApField
				Dim layerList As New ApLayers

				Dim pTagsDomain As IGPDomain
				Dim fieldsArr() As String
				Dim i As Integer = 0
				' Tags are collected in order: subbasin fields first, then loss-method fields.
				' For example, 3 subbasin fields and 2 loss fields give indices 0 to 4. Index
				' 0 becomes the default tag, and its field becomes m_paramApField.
				ReDim fieldsArr(0)
				If m_paramApFields Is Nothing Then m_paramApFields = New ApFields
				For Each newItem In m_paramApFields.Values
					ReDim Preserve fieldsArr(i)
					fieldsArr(i) = newItem.TagName
					i = i + 1
					If i = 1 Then m_paramApField = newItem
				Next

				If Not m_lossParamApFields Is Nothing Then
					For Each newItem In m_lossParamApFields.Values
						ReDim Preserve fieldsArr(i)
						fieldsArr(i) = newItem.TagName
						i = i + 1
						If i = 1 Then m_paramApField = newItem
					Next
				End If

				pTagsDomain = ApConfigGP.ReturnStringDomain(fieldsArr)
				newParamLayer = ApConfigGP.GetGPParameterStringDomain(pTagsDomain, fieldsArr(0), "param_tag", "Parameter Tag", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
				[paramArray].Add(newParamLayer)
				m_paramTagIndex = 1

				pTagsDomain = ApConfigGP.ReturnNumericFieldDomain()
				newParamLayer = ApConfigGP.GetGPParameterField(pTagsDomain,
																			"",
																			"param_field",
																			"Parameter Field",
																			esriGPParameterDirection.esriGPParameterDirectionInput,
																			esriGPParameterType.esriGPParameterTypeOptional)
				' The field list is filled from the features in in_param_features and limited
				' to numeric fields.
				newParamLayer.AddDependency("in_param_features")
				[paramArray].Add(newParamLayer)
				m_paramFieldIndex = 2

				curApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "RawDEM", valTag, True, ApLayer.ApLayerType.apFeature, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasOptional, ApLayer.ApHas.apHasOptional, Nothing)
				newParamLayer = ApConfigGP.GetGPParameterFromApLayer("", curApLayer, "in_rawdem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
				newParamLayer.DisplayName = "Input Raster Dataset for Snap and Extent"
				[paramArray].Add(newParamLayer)
				m_rawdemIndex = 3

				Dim tmpParams As dCollection
				' The default output raster name comes from the APLAYER setting of the first
				' field, which matches the default tag chosen above.
				tmpParams = m_paramApField.GetAdditionalParams()

				Dim paramApLayerName As String = CType(tmpParams.GetValueString("APLAYER", ""), String)

				curApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, paramApLayerName, valTag, True, ApLayer.ApLayerType.apFeature, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasOptional, ApLayer.ApHas.apHasOptional, Nothing)
				newParamGrid = ApConfigGP.GetGPParameterFromApLayer(valTag, curApLayer, "out_param_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
				newParamGrid.DisplayName = "Output Raster"
				[paramArray].Add(newParamGrid)
				m_paramGridIndex = 4

				newParamLayer = ApConfigGP.GetGPParameterDouble(1, 0, "in_cellsize", "Input Raster Cellsize", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999)
				' The default is cleared so the box starts empty. An empty value makes the
				' tool take the cell size from the terrain grid.
				newParamLayer.Value = Nothing
				[paramArray].Add(newParamLayer)
				m_cellsizeIndex = 5

				Return [paramArray]

			Catch ex As Exception
				ApConfig.Write2Log(ex.ToString, False, -1, True, "")
			Finally
				'this runs whether there is an error or not
				System.GC.Collect()
				System.GC.WaitForPendingFinalizers()
			End Try
		End Get
	End Property

	''' <summary> 
	''' Use Validate to set a parameters error message, show/hide parameters, 
	''' set default values and perform update that affect other parameters, 
	''' such as updating calculated results or extent and spatial reference parameters for the tool.
	''' Make sure to do as much validation and as much intelligent updating in 
	'''Validate as possible. ArcToolbox will call update and validate until no 
	'''parameter values have changed. Tools that have interdependent parameters must set 
	'''themselves dirty to make sure that the tool dialog will come up with all 
	'''appropriate warnings.
	''' </summary> 
	Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
		Try
			' The parameter definitions are built once per instance and reused by later
			' validations.
			If (m_parameters Is Nothing) Then
				m_parameters = ParameterInfo
			End If

			' Values are updated only when the framework asks for it, and this happens before
			' InternalValidate checks them.
			If updateValues Then UpdateParameters(paramvalues, envMgr)
			Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
			UpdateMessages(paramvalues, envMgr, gpMessages)
			Return gpMessages

		Catch ex As Exception
			ApConfig.Write2Log(ex.ToString, False, -1, True, "")
			Dim errMessages As IGPMessages = New GPMessagesClass
			errMessages.AddError(2, ex.Message)
			Return errMessages
		End Try
	End Function

	''' <summary> 
	''' Updates existing parameters based on updates that minimally affect other parameters 
	''' such as updating calculated results or extent and spatial reference parameters for the tool. For example,
	''' updating the cellsize parameter based on the mxd; updating the number of classes.
	''' </summary> 
	Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
		Try
			If m_gpUtilities Is Nothing Then
				m_gpUtilities = New GPUtilities
			End If
			Dim ap_dc As dCollection
			Dim paramParamApLayer As ApLayer
			Dim paramApField As ApField
			Dim paramApLayerName As String
			Dim paramParamTagVal As String
			Dim parGPValue As IGPValue
			Dim parGPParameterEdit As IGPParameterEdit3
			Dim tagGPValue As IGPValue
			Dim tagParam As IGPParameter

			tagParam = paramvalues.Element(m_paramTagIndex)
			parGPParameterEdit = paramvalues.Element(m_paramGridIndex)

			tagGPValue = m_gpUtilities.UnpackGPValue(tagParam)
			paramParamTagVal = tagGPValue.GetAsText

			paramApField = m_paramApFields.GetApFieldByTagName(paramParamTagVal)
			If paramApField Is Nothing Then
				' Subbasin fields are searched first. The loss-method fields are searched only
				' when the tag is not found among them.
				paramApField = m_lossParamApFields.GetApFieldByTagName(paramParamTagVal)
			End If

			ap_dc = paramApField.GetAdditionalParams()
			paramApLayerName = CType(ap_dc.GetValueString("APLAYER", ""), String)

			Dim valTag As String = ""

			paramParamApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, paramApLayerName, valTag, True, ApLayer.ApLayerType.apFeature, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasOptional, ApLayer.ApHas.apHasOptional, Nothing)
			parGPValue = ApConfigGP.GPValueFromApLayer(valTag, paramParamApLayer, esriGPParameterDirection.esriGPParameterDirectionOutput)
			' The output raster is replaced with the layer configured for the selected tag
			' each time parameters update, so changing the tag moves the output to that tag's
			' layer.
			parGPParameterEdit.Value = parGPValue

			Return

		Catch ex As Exception
		End Try
	End Sub

	''' <summary> 
	''' Updates error and warning messages based on existing error state for parameters 
	''' and additional error checking that may be too computationally intensive to be run 
	''' during UpdateParameters. Messages are displayed in the form of exclamation points by parameters and as red
	''' messages at the top of tool dialog if the PopupMessages box is checked in ArcToolbox. 
	''' The PopupMessages Property of the Tool can be set to disable error popups as necessary.
	''' IMPORTANT: if you SetError on any parameter in Validate 
	'''or UpdateParameters, these messages are not cleared when the user changes parameter values. 
	''' Therefore you must be careful when setting errors to make sure you clear them if
	''' the condition has been resolved.
	''' </summary> 
	Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
		Try
			Dim gpMessage As IGPMessage = CType(Messages, IGPMessage)
			' Nothing further is checked once the framework has already reported an error.
			If gpMessage.IsError Then Return
		Catch ex As Exception
			ApConfig.Write2Log(ex.ToString, False, -1, True, "")
		End Try

	End Sub

	''' <summary> 
	''' Execute is where the main processing of the tool is done. It takes the parameters 
	''' as an array ofGPValues, any selection set which is in effect, a trackcancel object which
	''' can be polled for cancelling, and the application object. When execution is complete any output
	''' variables should be set.
	''' </summary> 
	Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
		Try
			'determine pointer to the configuration XML node 
			m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
			If m_apProgMgr Is Nothing Then
				m_apProgMgr = New ApProgworkMgr
				m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
				m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
				m_mapElementName = ""
			Else
				m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
			End If

			Dim debug As Integer = ApConfigBasic.ProgDebugLevel

			Dim layerList As New ApLayers
			Dim gpHash As New Hashtable
			Dim curApLayer As ApLayer
			Dim newParamLayer As IGPParameter
			Dim gpParamLayerVal As IGPValue
			Dim gpParamTagVal As IGPValue
			Dim gpParamFieldVal As IGPValue
			Dim gpParamCSVal As IGPValue
			Dim outParamGridVal As IGPValue
			Dim rawDEMParameter As IGPParameter
			Dim rawDEMVal As IGPValue


			rawDEMParameter = paramvalues.Element(m_rawdemIndex)
			rawDEMVal = m_gpUtilities.UnpackGPValue(rawDEMParameter)
			curApLayer = layerList.Create("RawDEM", True)
			layerList.Add(curApLayer, curApLayer.TagName)
			gpHash.Add(curApLayer.TagName, rawDEMVal)

			newParamLayer = paramvalues.Element(m_paramLayerIndex)
			gpParamLayerVal = m_gpUtilities.UnpackGPValue(newParamLayer)
			curApLayer = layerList.Create("ParamLayer", True)
			layerList.Add(curApLayer, curApLayer.TagName)
			gpHash.Add(curApLayer.TagName, gpParamLayerVal)

			rawDEMParameter = paramvalues.Element(m_paramTagIndex)
			gpParamTagVal = m_gpUtilities.UnpackGPValue(rawDEMParameter)

			rawDEMParameter = paramvalues.Element(m_paramFieldIndex)
			gpParamFieldVal = m_gpUtilities.UnpackGPValue(rawDEMParameter)

			rawDEMParameter = paramvalues.Element(m_cellsizeIndex)
			gpParamCSVal = m_gpUtilities.UnpackGPValue(rawDEMParameter)

			Dim ap_dc As dCollection
			Dim paramApField As ApField

			' This requires that ParameterInfo already ran on this instance (Validate calls
			' it), because m_paramApFields is only filled there. A tag that is not a subbasin
			' field is looked up among the current loss-method fields.
			paramApField = m_paramApFields.GetApFieldByTagName(gpParamTagVal.GetAsText)
			If paramApField Is Nothing Then
				paramApField = m_lossParamApFields.GetApFieldByTagName(gpParamTagVal.GetAsText)
			End If

			Dim paramApLayerName As String
			ap_dc = paramApField.GetAdditionalParams()
			paramApLayerName = CType(ap_dc.GetValueString("APLAYER", ""), String)

			rawDEMParameter = paramvalues.Element(m_paramGridIndex)
			outParamGridVal = m_gpUtilities.UnpackGPValue(rawDEMParameter)

			' The output layer is tagged with the APLAYER name configured for the chosen
			' field. FeatureToRasterWk finds it again under that same tag.
			curApLayer = layerList.Create(paramApLayerName, False)
			layerList.Add(curApLayer, curApLayer.TagName)
			gpHash.Add(curApLayer.TagName, outParamGridVal)

			Dim errMsg As String

			Dim apLayersTmp As ApLayers

			errMsg = ""
			' Resolves each tagged layer from the GP values in gpHash, whose keys are the same
			' tag names used in layerList. Any text left in errMsg is reported as an error and
			' stops the tool before any raster is written.
			apLayersTmp = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_mapElementName, layerList, gpHash, errMsg, Nothing, "")
			If errMsg <> "" Then
				message.AddError(2, errMsg)
				Return
			End If

			' The return value is ignored. Only exMessage decides failure, so any text written
			' to it, including by the cell size lookup, is reported as an error.
			FeatureToRasterWk(apLayersTmp, paramApLayerName, gpParamFieldVal.GetAsText, gpParamCSVal.GetAsText, ApConfigBasic.ProgDebugLevel, trackcancel, message, errMsg)
			If errMsg <> "" Then
				message.AddError(2, errMsg)
				Return
			End If

			Return

		Catch ex As Exception
			ApConfig.Write2Log(ex.ToString, False, -1, True, "")
			message.AddError(2, ex.ToString)
		End Try
	End Sub

	Private Function FeatureToRasterWk(ByVal inLayers As ApLayers, ByVal paramRasterTag As String, ByVal paramFieldName As String,
									   ByVal cellsize As String, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages,
									   ByRef exMessage As String) As String
		Try
			Dim gpUts As IGPUtilities = New GPUtilities
			Dim gp As IGeoProcessor = New GeoProcessor

			Dim rawDEM As ApLayer
			Dim rawDEMGRID As IRasterLayer
			Dim raster1 As IGeoDataset
			rawDEM = inLayers.GetApLayerByTagName("RawDEM")
			rawDEMGRID = CType(rawDEM.pLayer, IRasterLayer)
			raster1 = rawDEMGRID.Raster

			Dim featureFile As IFeatureLayer
			Dim paramLayer As ApLayer
			paramLayer = inLayers.GetApLayerByTagName("ParamLayer")
			featureFile = CType(paramLayer.pLayer, IFeatureLayer)
			Dim fClass As IFeatureClass
			fClass = featureFile.FeatureClass
			' Field indices are refreshed against the actual feature class before it is handed
			' to the conversion.
			paramLayer.Fields.UpdateFieldsIndex(fClass)

			Dim paramGrid As ApLayer
			paramGrid = inLayers.GetApLayerByTagName(paramRasterTag)

			Dim snapRaster As String
			Dim snapDEMEnvelope As IEnvelope
			snapDEMEnvelope = raster1.Extent
			' The extent environment is built as "XMin YMin XMax YMax", followed by the
			' terrain grid's path, so the output grid covers the terrain extent and is snapped
			' to that grid's cells. If the geoprocessor rejects the form with the raster
			' appended, only the four coordinates are set. If that also fails, the error is
			' swallowed and whatever extent was already set stays in force.
			snapRaster = snapDEMEnvelope.XMin & " " & snapDEMEnvelope.YMin & " " & snapDEMEnvelope.XMax & " " & snapDEMEnvelope.YMax

			Dim extent As String
			extent = snapRaster + " " + rawDEM.TargetLocation + "\" + rawDEM.Name
			Try
				gp.SetEnvironmentValue("extent", extent)
			Catch ex As Exception
				Try
					gp.SetEnvironmentValue("extent", snapRaster)
				Catch ex2 As Exception
				End Try
			End Try

			' An empty or non-numeric cell size means in_cellsize was left blank
			' (ParameterInfo clears its default). In that case the mean cell size of the
			' terrain grid is used, so the output cells match the grid used for snap and
			' extent.
			If Not IsNumeric(cellsize) Then
				'Need to calculate cell size from rawgrid
				cellsize = RasterHelper.GetMeanCellSize(raster1, exMessage)
			End If

			' The arguments are positional for FeatureToRaster_conversion: input features,
			' value field, output raster path, cell size. Keep this order.
			Dim gpArray As IVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
			gpArray.Add(fClass)
			gpArray.Add(paramFieldName)
			' The output is written to the configured location of the output layer, under that
			' layer's name.
			gpArray.Add(paramGrid.TargetLocation + "\" + paramGrid.Name)
			gpArray.Add(cellsize)
			messages.AddMessage("Creating " + paramGrid.TargetLocation + "\" + paramGrid.Name)
			gp.Execute("FeatureToRaster_conversion", gpArray, Nothing)

			Return "Feature to raster conversion successfully completed!"
		Catch ex As Exception
			exMessage = ex.ToString
			Return exMessage
		End Try
	End Function

#Region "IGPFunction Interface Implementations"
	''' <summary>
	''' The IGPFunction members below forward to their IGPFunction2 counterparts, so both
	''' interfaces behave the same way.
	''' </summary>
	Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object
		Return Nothing
	End Function

	ReadOnly Property ParameterInfo1() As IArray
		Get
			Return ParameterInfo
		End Get
	End Property

	ReadOnly Property DialogCLSID1() As UID
		Get
			Return DialogCLSID
		End Get
	End Property

	ReadOnly Property DisplayName1() As String
		Get
			Return DisplayName
		End Get
	End Property

	Public Sub Execute1(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
		Execute(paramvalues, trackcancel, envMgr, message)

	End Sub

	ReadOnly Property FullName1() As IName
		Get
			Return FullName
		End Get
	End Property

	ReadOnly Property HelpContext1() As Integer
		Get
			Return HelpContext
		End Get
	End Property

	ReadOnly Property HelpFile1() As String
		Get
			Return HelpFile
		End Get
	End Property

	Public Function IsLicensed1() As Boolean
		Return IsLicensed()
	End Function

	ReadOnly Property MetadataFile1() As String
		Get
			Return MetadataFile
		End Get
	End Property

	ReadOnly Property Name1() As String
		Get
			Return Name
		End Get
	End Property

	Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
		Return Validate(paramvalues, updateValues, envMgr)
	End Function

#End Region

#End Region

End Class
#End Region
