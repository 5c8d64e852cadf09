' Implements an ArcGIS geoprocessing tool that takes batch point features and a geometric network
' name, matches them to the Arc Hydro project configuration, and writes a 3D polyline feature
' class from the network path and profile computed by ExtractParams. ParameterInfo builds the four
' parameters and records each one's array position in the index fields. Validate caches that
' definition in m_parameters and runs the framework's internal validation. Execute uses
' m_parameters and m_gpUtilities as set up there, so Validate must run first. ParameterInfo and
' Execute both get the shared ApProgworkMgr from the open map, or else load ArcHydroTools.xml from
' the application path. Execute passes its inputs to the worker through a Hashtable and reads
' error text back from the same table.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.GISXDE

''' <summary>
''' The public IGPFunction2 members hold the tool's behavior. Each Private IGPFunction2_ member has
''' no Implements clause; it either returns a default value or forwards to a numbered overload.
''' </summary>
Public Class AHStreamstatsFindNetworkPath 'CLASS_NAME
	Implements IGPFunction2

#Region "class members"
	Public Const ClassId As String = "fcf7f9bd-3bcc-4393-b258-f29e21ddcded"	'CLASS_ID 
	Public Const InterfaceId As String = "887926e2-a5a1-4cff-b7b3-dc914229d957"
	Public Const EventsId As String = "7905e6d7-a3fc-44a5-9f06-33d237fc5ee6"
	''' <summary>
	''' Returned unchanged by MetadataFile.
	''' </summary>
	Private m_metaDataFile As String = "StreamstatsFindNetworkPath_archydro.xml"
	Private m_helpContextID As Long = 60060510
	''' <summary>
	''' Created lazily in ParameterInfo. Validate and Execute call InternalValidate, PackGPValue and
	''' UnpackGPValue on it, so it must exist before either of them runs.
	''' </summary>
	Private m_gpUtilities As IGPUtilities2
	''' <summary>
	''' Parameter definitions handed to InternalValidate. The first Validate fills this from
	''' ParameterInfo, and every UpdateParameters call replaces it with the caller's paramvalues
	''' array.
	''' </summary>
	Private m_parameters As IArray
	'added for Ap
	Private m_apProgMgr As ApProgworkMgr
	''' <summary>
	''' Written only when a fresh manager loads the XML. In every case the current value is used as
	''' the lookup key for GetProgMgrInMap and for later layer lookups.
	''' </summary>
	Private m_configNodeName As String
	Private m_ahdName As String
	''' <summary>
	''' Set only when the manager comes from the map; otherwise it keeps its earlier value.
	''' </summary>
	Private m_ahProjName As String


#End Region

	Sub New()
		MyBase.New()
	End Sub


#Region "Arguments"
	''' <summary>
	''' Only its AddOutputsToMap flag is read, in Execute, to decide whether the Line3D output is
	''' added to the map.
	''' </summary>
	Dim m_geoProcessor As New GeoProcessor
	'input parameter
	Private m_globalwatershedIndex As Integer
	''' <summary>
	''' Positions in the array returned by ParameterInfo. Execute reads paramvalues.Element at these
	''' positions, so they must follow the Add order there: point 0, network name 1, output 2, XML
	''' config 3.
	''' </summary>
	Private m_pointIndex As Integer
	'optional parameters
	Private m_outputIndex As Integer
	Private m_outFlowXMLfileIndex As Integer
	Private m_xmlconfigfileIndex As Integer
	Private m_targetlocationIndex As Integer
	Private m_outtracefeaturesIndex As Integer
	Private m_flowstypesIndex As Integer
	Private m_tracedirIndex As Integer
	Private m_sessionIDIndex As Integer
	Private m_reportLayersIndex As Integer
	Private m_networknameIndex As Integer
	Private m_outTraceStringIndex As Integer
	Private s As String
#End Region


#Region "IGPFunction2 Interface Implementation"
	''' <summary>
	''' Returning Nothing means no custom dialog class is supplied for the tool.
	''' </summary>
	ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
		Get
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Empty getters like this one return Nothing.
	''' </summary>
	Private ReadOnly Property IGPFunction2_DialogCLSID() As UID
		Get
		End Get
	End Property

	ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
		Get
			Return "Streamstats Find Network Path"	'TOOL_DISPLAY_NAME
		End Get
	End Property

	Private ReadOnly Property IGPFunction2_DisplayName() As String
		Get
		End Get
	End Property

	''' <summary>
	''' Has an empty body, so IGPFunction2_Execute, which forwards here, performs no work.
	''' </summary>
	Public Overloads Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

	End Sub

	Private Sub IGPFunction2_Execute(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
		Execute1(paramvalues, TrackCancel, envMgr, message)
	End Sub

	ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
		Get
			' The name passed to the factory is the same string that Name returns; the two must
			' stay equal for the factory lookup to refer to this tool.
			Dim nameFactory As IGPFunctionFactory = New AHGPFunctionFactory
			Return DirectCast(nameFactory.GetFunctionName("StreamstatsFindNetworkPath"), IName)
		End Get
	End Property

	Private ReadOnly Property IGPFunction2_FullName() As IName
		Get
		End Get
	End Property

	Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
		Return Nothing
	End Function

	''' <summary>
	''' Returns Nothing, as GetRenderer does, so no custom renderer is supplied for any parameter.
	''' </summary>
	Public Overloads Function GetRenderer1(ByVal pParam As IGPParameter) As Object
		Return Nothing
	End Function
	Private Function IGPFunction2_GetRenderer(ByVal pParam As IGPParameter) As Object
		Return GetRenderer1(pParam)
	End Function


''' <summary>
''' Narrows the Long field m_helpContextID to Integer.
''' </summary>
ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
	Get
		Return m_helpContextID
	End Get
End Property

Private ReadOnly Property IGPFunction2_HelpContext() As Integer
	Get
	End Get
End Property

ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
	Get
		Return "arc_hydro_toolbox.chm"
	End Get
End Property

Private ReadOnly Property IGPFunction2_HelpFile() As String
	Get
	End Get
End Property

Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
	Return True
End Function

''' <summary>
''' Has no Return statement, so it yields False. IsLicensed itself always returns True.
''' </summary>
Public Overloads Function IsLicensed1() As Boolean
End Function
Private Function IGPFunction2_IsLicensed() As Boolean
	Return IsLicensed1()
End Function

	ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
		Get
			Return m_metaDataFile
		End Get
	End Property

	Private ReadOnly Property IGPFunction2_MetadataFile() As String
		Get
		End Get
	End Property


ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
	Get
		Return "StreamstatsFindNetworkPath"	'TOOL_NAME
	End Get
End Property

Private ReadOnly Property IGPFunction2_Name() As String
	Get
	End Get
End Property

''' <summary>
''' Rebuilds the parameter list on every call and returns four parameters in a fixed order. On any
''' exception the error is logged and the property returns Nothing.
''' </summary>
ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
	Get
		Try

			' Created once and kept for Validate and Execute.
			If m_gpUtilities Is Nothing Then
				m_gpUtilities = New GPUtilitiesClass
			End If

			'add ap layer 
			m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
			' Nothing was found in the map, so a new manager loads the application's
			' ArcHydroTools.xml and m_configNodeName is taken from it. Otherwise the map's element
			' name becomes the project name.
			If m_apProgMgr Is Nothing Then
				m_apProgMgr = New ApProgworkMgr
				m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
				m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

			Else
				m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
			End If

			'create the array
			Dim aHAddPointLocation_PrjLayers As IArray
			aHAddPointLocation_PrjLayers = New ESRI.ArcGIS.esriSystem.Array

			Dim pGPParam As IGPParameterEdit3
			pGPParam = New GPParameter
			Dim pGPParam_line3D As IGPParameterEdit3
			pGPParam_line3D = New GPParameter
			Dim pApLayer As ApLayer
			Dim in_nameStr As String


			' Looks up the configured BatchPoint point layer and turns it into the required input
			' at index 0.
			pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BatchPoint", in_nameStr, True, ApLayer.ApLayerType.ApEnumLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHas_nothing, ApLayer.ApHas.ApHas_nothing, Nothing)
			pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_batchpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
			aHAddPointLocation_PrjLayers.Add(pGPParam)
			m_pointIndex = 0

			' Required string parameter whose default value is "HYDRO_NET".
			pGPParam = ApConfigGP.GetGPParameterString("HYDRO_NET", "in_networkname", "Geometric Network Name", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
			aHAddPointLocation_PrjLayers.Add(pGPParam)
			m_networknameIndex = 1

			' File domain limiting the optional configuration parameter to files with the xml
			' extension.
			Dim pTempFilter As IGPFileDomain = New GPFileDomainClass
			pTempFilter.AddType("xml")


			pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line3D", in_nameStr, True, ApLayer.ApLayerType.ApEnumLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHas_nothing, ApLayer.ApHas.ApHas_nothing, Nothing)
			' Required output at index 2, built from the configured Line3D layer.
			pGPParam_line3D = ApConfigGP.GetGPParameterFromApLayer(in_nameStr, pApLayer, "out_Line3D_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)

			aHAddPointLocation_PrjLayers.Add(pGPParam_line3D)
			m_outtracefeaturesIndex = 2

			' Optional XML configuration at index 3. Execute only reads it when it is non-empty.
			pGPParam = ApConfigGP.GetGPParameterFile(pTempFilter, "", "in_xmlconfig", "Input XML Configuration File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
			aHAddPointLocation_PrjLayers.Add(pGPParam)
			m_xmlconfigfileIndex = 3

			Return aHAddPointLocation_PrjLayers
		Catch ex As Exception
			' The exception is logged and no array is returned. Validate would then store Nothing
			' in m_parameters.
			ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
		Finally
			' Forces a collection and waits for finalizers, so the wrappers created above are
			' finalized before the property returns.
			GC.Collect()
			GC.WaitForPendingFinalizers()
		End Try
	End Get
End Property

Private ReadOnly Property IGPFunction2_ParameterInfo() As IArray
	Get
	End Get
End Property

Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
	Try
		' ParameterInfo is built once, on the first validation.
		If m_parameters Is Nothing Then
			m_parameters = ParameterInfo
		End If

		' UpdateParameters replaces m_parameters with paramvalues, so after an update pass
		' InternalValidate receives the caller's array as its definitions.
		If updateValues Then
			UpdateParameters(paramvalues, envMgr)
		End If

		Dim re As IGPMessages
		' Runs the framework validation against the cached definitions. UpdateMessages then sees
		' the resulting messages.
		re = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

		UpdateMessages(paramvalues, envMgr, re)

		Return re
	Catch ex As Exception
		ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
		' A fresh message list carrying only the exception text, with error code 2, is returned in
		' place of the validation result.
		Dim errMsgs As IGPMessages = New GPMessagesClass
		errMsgs.AddError(2, ex.Message)
		Return errMsgs
	End Try
End Function

Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
	Dim pointDEGeoSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
	Try
		Dim strError As String
		' The check reports failure through strError. Any non-empty text stops the tool before
		' validation.
		RasterHelper.CheckSpatialAnalystLicense(strError)
		If strError <> "" Then
			message.AddError(2, strError)
			Return
		End If
		Dim bHasValidationChanged As Boolean


		' First validate this function to fill in any default values.
		Dim thisValResult As IGPMessages
		' Validates without updating values. An error-level severity marks the result for a second
		' validation further down.
		thisValResult = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
		If thisValResult.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
			'threw an error in validation
			bHasValidationChanged = True
		End If

		'add apProgmgr
		m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
		If m_apProgMgr Is Nothing Then
			m_apProgMgr = New ApProgworkMgr
			m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
			m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

		Else
			m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
		End If

		' When the first validation message is an error, the BatchPoint parameter value is
		' replaced by the layer configured in the project, then revalidated.
		If thisValResult.GetMessage(0).IsError = True Then
			'*********************************************************
			Dim pGPValues_in_batchpoint_features As IGPParameter
			pGPValues_in_batchpoint_features = paramvalues.Element(m_pointIndex)
			m_gpUtilities.UnpackGPValue(pGPValues_in_batchpoint_features)
			Dim in_batchpoint_features_Ln As String
			Dim in_batchpoint_features As ApLayer
			in_batchpoint_features = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BatchPoint", in_batchpoint_features_Ln, True, ApLayer.ApLayerType.ApEnumLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHas_nothing, ApLayer.ApHas.ApHas_nothing, Nothing)

			Dim gpStrmV_in_batchpoint_features As IGPValue
			gpStrmV_in_batchpoint_features = ApConfigGP.GPValueFromApLayer(in_batchpoint_features_Ln, in_batchpoint_features, esriGPParameterDirection.esriGPParameterDirectionInput)
			m_gpUtilities.PackGPValue(gpStrmV_in_batchpoint_features, pGPValues_in_batchpoint_features)

			bHasValidationChanged = True

		End If
		' Revalidates only when the first pass failed or the point parameter was repacked.
		If bHasValidationChanged Then
			thisValResult = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
		End If

		bHasValidationChanged = False

		' If the first message is still an error after the repair attempt, the tool stops with a
		' fixed message and does nothing further.
		If thisValResult.GetMessage(0).IsError = True Then
			message.AddError(2, "in_batchpoint_features not defined properly.")
			bHasValidationChanged = True
		End If
		If bHasValidationChanged = True Then
			Return
		End If

		Dim pGPParam As IGPParameter
		Dim pGPValue As IGPValue
		pGPParam = CType(paramvalues.Element(m_pointIndex), IGPParameter)
		pGPValue = CType(m_gpUtilities.UnpackGPValue(pGPParam), IGPValue)
		Dim mainPointds As IDEGeoDataset
		' The unpacked point value is used as a dataset. Its spatial reference is passed to the
		' layer resolution below and released in Finally.
		mainPointds = pGPValue
		pointDEGeoSpatialRef = mainPointds.SpatialReference


		''networkname
		pGPParam = CType(paramvalues.Element(m_networknameIndex), IGPParameter)
		Dim networkName As String
		' The network name travels to the worker in the "NetworkName" entry of objHashtable.
		networkName = m_gpUtilities.UnpackGPValue(pGPParam).GetAsText()


		' GP values
		Dim pGPParam_outtrace As IGPParameter
		pGPParam_outtrace = CType(paramvalues.Element(m_outtracefeaturesIndex), IGPParameter)
		Dim outtraceFC As IGPValue
		outtraceFC = m_gpUtilities.UnpackGPValue(pGPParam_outtrace)

		pGPParam = CType(paramvalues.Element(m_xmlconfigfileIndex), IGPParameter)
		Dim pGPValue_xmlconfigfile As IGPValue
		pGPValue_xmlconfigfile = m_gpUtilities.UnpackGPValue(pGPParam)

		Dim xmlconfigFileName As String
		' A non-empty configuration file re-initializes ApConfig from that file and makes the
		' file's node name the current configuration node.
		If pGPValue_xmlconfigfile.IsEmpty = False Then
			If pGPValue_xmlconfigfile.GetAsText <> "" Then
				xmlconfigFileName = pGPValue_xmlconfigfile.GetAsText
				ESRI.PRIREFEN.ApHydro.ApConfig.initConfig(xmlconfigFileName, False, "Ap", 0, "")

				Dim hpxXMLnode As String
				hpxXMLnode = ApConfigWork.GetConfigNodeName(xmlconfigFileName)
				ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName("") = hpxXMLnode
			End If

		End If

		' With no node name set, the one held by the manager is used, so the later
		' ConfigNodeName("") calls always see a value.
		If ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName("") = "" Then
			ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName("") = m_configNodeName
		End If
		'****************************************
		Dim objHashtable As Hashtable
		objHashtable = New Hashtable
		' objHashtable carries the worker's arguments and also returns its results, including
		' RETURNMSG and nested tables under numeric keys.
		ApConfigBasic.HashtableAddValue(objHashtable, "NetworkName", networkName, True)

		Dim objHashtable_prjLayers As Hashtable
		objHashtable_prjLayers = New Hashtable

		Dim apLayers_inMains As ApLayers
		apLayers_inMains = New ApLayers
		Dim apLayer_inMains As ApLayer
		Dim apFields_inMains As ApFields
		Dim apField_inMains As ApField
		' Describes the input layer the worker needs: BatchPoint must already have a SRCTYPE
		' field. objHashtable_prjLayers maps its tag name to the input dataset.
		apLayer_inMains = apLayers_inMains.Create("BatchPoint", True)
		apFields_inMains = apLayer_inMains.Fields
		apField_inMains = apFields_inMains.Create("SRCTYPE", ApField.ApFieldMustExist.ApEnumFieldMustExist)
		apFields_inMains.Add(apField_inMains, apField_inMains.TagName)
		apLayers_inMains.Add(apLayer_inMains, (apLayer_inMains.TagName))
		objHashtable_prjLayers.Add(apLayer_inMains.TagName, mainPointds)


		' Describes the required output: a Z-enabled polyline layer tagged Line3D, in which a
		' GROUPID integer field is created. It is mapped to the output value.
		apLayer_inMains = apLayers_inMains.Create("Line3D", False, ApLayer.ApLayerType.ApEnumFeaLayer, ApLayer.ApLayerCreation.ApEnum_Required)
		apLayer_inMains.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
		apLayer_inMains.HasZ = ApLayer.ApHas.ApHas_Yes
		apFields_inMains = apLayer_inMains.Fields
		apField_inMains = apFields_inMains.Create("GROUPID", ApField.ApFieldMustExist.ApEnumFieldCreate, esriFieldType.esriFieldTypeInteger)
		apFields_inMains.Add(apField_inMains, apField_inMains.TagName)
		apLayers_inMains.Add(apLayer_inMains, (apLayer_inMains.TagName))

		objHashtable_prjLayers.Add(apLayer_inMains.TagName, outtraceFC)


		Dim apLayers_prj As ApLayers

		' Resolves both layer descriptions against the project, using the point spatial reference.
		' Any error text returned ends the tool before the worker runs.
		apLayers_prj = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName(""), m_ahProjName, apLayers_inMains, objHashtable_prjLayers, strError, pointDEGeoSpatialRef, "", False)

		If strError <> "" Then
			message.AddError(2, strError)
			Return
		End If

		'add xmlconfigfile
		If xmlconfigFileName <> "" Then
			' Only a file name actually supplied by the user is forwarded under XMLCONFIG.
			ApConfigBasic.HashtableAddValue(objHashtable, "XMLCONFIG", xmlconfigFileName, False)
		End If

		Dim objHashtable_LatLong As Hashtable
		objHashtable_LatLong = New Hashtable
		Dim strDatumListStr As String
		Dim astrDatumList() As String = Nothing
		' Reads a ';'-separated datum list from the WshParams settings. Each name becomes a key
		' with an empty value in a nested table stored under LATLONGTYPE.
		strDatumListStr = ApConfigWork.apProgMgr.GetFunctionParam(ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName(""), "WshParams", "GeographicDatumList", "", "")
		If strDatumListStr <> "" Then
			astrDatumList = strDatumListStr.Split(";"c)
			If astrDatumList.Length > 0 Then
				Dim i As Integer
				For i = 0 To astrDatumList.Length - 1
					' The names are added last to first. For "A;B;C", Length is 3; i=0 adds index
					' 2 ("C"), i=1 adds "B", and i=2 adds "A".
					ApConfigBasic.HashtableAddValue(objHashtable_LatLong, astrDatumList(astrDatumList.Length - 1 - i), "", False)
				Next
			End If
		End If
		' LATLONGTYPE is always added, even as an empty table when no list is configured.
		ApConfigBasic.HashtableAddValue(objHashtable, "LATLONGTYPE", objHashtable_LatLong, True)

		'add selection area
		Dim geoTransformationArea As String
		' Taken from the GlobalPointDelineation settings and passed through as a string, which may
		' be empty.
		geoTransformationArea = ApConfigWork.apProgMgr.GetFunctionParam(ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName(""), "GlobalPointDelineation", "GeoTransformationArea", "", "")
		ApConfigBasic.HashtableAddValue(objHashtable, "GeoTransformationArea", geoTransformationArea, True)


		' Runs the path and profile computation. Its errors come back through strError and through
		' RETURNMSG entries in objHashtable.
		ExtractParams.doStreamstatsShowNetworkPathandProfile(apLayers_prj, ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName(""), objHashtable, 0, trackcancel, message, strError, Nothing, Nothing)

		Dim key As Object
		Dim objHashtableReturn As Hashtable
		If objHashtable IsNot Nothing Then
			' Collects RETURNMSG from each nested table under a numeric key and appends it to
			' strError. Tables under non-numeric keys, such as LATLONGTYPE, are skipped.
			For Each key In objHashtable.Keys
				If TypeOf ApConfigBasic.HashtableGetValue(objHashtable, key, Nothing, True) Is Hashtable Then
					If IsNumeric(key) Then
						objHashtableReturn = CType(ApConfigBasic.HashtableGetValue(objHashtable, key, Nothing, True), Hashtable)
						If objHashtableReturn IsNot Nothing Then

							If strError = "" Then
								strError = ApConfigBasic.HashtableGetString(objHashtableReturn, "RETURNMSG", "")
							Else
								strError = strError + ApConfigBasic.HashtableGetString(objHashtableReturn, "RETURNMSG", "")
							End If

						End If
					End If

				End If
			Next
		End If
		Dim apLayer_Line3D As ApLayer
		' The resolved Line3D layer supplies the output path used below.
		apLayer_Line3D = apLayers_prj.GetApLayerByTagName("Line3D")
		' When outputs may go to the map, the output parameter is repacked as a feature layer on
		' that path. The layer is added with symbology only if the geoprocessor's AddOutputsToMap
		' is set.
		If m_gpUtilities.CanAddToMap = True Then

			outtraceFC = m_gpUtilities.CreateParameterValue(apLayer_Line3D.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)

			m_gpUtilities.PackGPValue(outtraceFC, pGPParam_outtrace)

			If m_geoProcessor.AddOutputsToMap = True Then
				m_gpUtilities.AddToMap(outtraceFC, apLayer_Line3D.Name, False, Nothing)
				ApConfigGP.ApplySymbology(m_apProgMgr, apLayer_Line3D)
			End If

			' mark its name in GP Value
			pGPParam_outtrace.Value.SetAsText(apLayer_Line3D.FullDataPathFC)

		End If

		' The top-level RETURNMSG is appended after the nested ones. All collected text is
		' reported as a single error.
		If objHashtable IsNot Nothing Then
			If strError = "" Then
				strError = ApConfigBasic.HashtableGetString(objHashtable, "RETURNMSG", "")
			Else
				strError = strError + ApConfigBasic.HashtableGetString(objHashtable, "RETURNMSG", "")
			End If

		End If

		If strError <> "" Then
			message.AddError(2, strError)
		End If

		Return
	Catch ex As Exception
		message.AddError(2, ex.ToString)
	Finally
		' Releases the COM spatial reference on every exit path, including the early returns.
		If pointDEGeoSpatialRef IsNot Nothing Then
			System.Runtime.InteropServices.Marshal.ReleaseComObject(pointDEGeoSpatialRef)
			pointDEGeoSpatialRef = Nothing
		End If
	End Try
End Sub


''' <summary>
''' Casts Messages to a single IGPMessage. The conditional body is empty, so the visible effect is
''' logging when the cast or property access throws.
''' </summary>
Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
		Try
			Dim msg As IGPMessage = CType(Messages, IGPMessage)
			If msg.IsError Then
				''globalwatershed'

			End If
		Catch ex As Exception
			ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
		End Try
	End Sub

''' <summary>
''' Stores paramvalues as m_parameters, then builds a GlobalWatershed layer description in which
''' HYDROID must exist and DRAINID, GLOBALWSHD and RELATEDOIDS are optional.
''' </summary>
Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
		Try
			m_parameters = paramvalues
			Dim pGPParam As IGPParameter
			Dim pGPValue As IGPValue
			Dim pGPParam_Output As IGPParameter
			''globalwatershed'
			'construct fields
			Dim apLayers_basin As ApLayers
			Dim apLayer_basin As ApLayer
			Dim apFields_basin As ApFields
			Dim apField_basin As ApField

			'these fields must be the same as VPU dataset.
			apLayers_basin = New ApLayers
			apLayer_basin = apLayers_basin.Create("GlobalWatershed", True)
			apFields_basin = apLayer_basin.Fields

			apField_basin = apFields_basin.Create("HYDROID", ApField.ApFieldMustExist.ApEnumFieldMustExist)
			apFields_basin.Add(apField_basin, apField_basin.TagName)
			apField_basin = apFields_basin.Create("DRAINID", ApField.ApFieldMustExist.ApEnumFieldOption)
			apFields_basin.Add(apField_basin, apField_basin.TagName)
			apField_basin = apFields_basin.Create("GLOBALWSHD", ApField.ApFieldMustExist.ApEnumFieldOption)
			apFields_basin.Add(apField_basin, apField_basin.TagName)
			apField_basin = apFields_basin.Create("RELATEDOIDS", ApField.ApFieldMustExist.ApEnumFieldOption)
			apFields_basin.Add(apField_basin, apField_basin.TagName)

			apLayers_basin.Add(apLayer_basin, apLayer_basin.TagName)


			pGPParam = CType(paramvalues.Element(m_globalwatershedIndex), IGPParameter)
			Dim stream_defGPFeatureLayer As IGPValue
			stream_defGPFeatureLayer = m_gpUtilities.UnpackGPValue(pGPParam)
			' Works only when the globalwatershed value is non-empty and the output index differs
			' from the globalwatershed index. It then copies that schema and the input's table and
			' properties onto the output parameter.
			If stream_defGPFeatureLayer.IsEmpty = False AndAlso m_outputIndex <> m_globalwatershedIndex Then
				pGPParam_Output = CType(paramvalues.Element(m_outputIndex), IGPParameter)
				apLayer_basin = apLayers_basin.GetApLayerByTagName("GlobalWatershed")
				Dim apLayer_basin_globalwatershed As ApLayer
				apLayer_basin_globalwatershed = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, (apLayer_basin.TagName), "", True, ApLayer.ApLayerType.ApEnumLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHas_nothing, ApLayer.ApHas.ApHas_nothing, Nothing)
				' Applies the described fields, matched against the configured GlobalWatershed
				' layer, to the output parameter's schema.
				ApConfigGP.UpdateGPParameterWithFields(pGPParam_Output, apLayer_basin, apLayer_basin_globalwatershed)

				'update basin table
				ApConfigGP.UpdateOutputDETableWithInput(pGPParam, pGPParam_Output)
				' The input value is unpacked again after UpdateOutputDETableWithInput, so
				' UpdateOutputProperties sees the current input and output values. The updated
				' output is then packed back.
				pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
				Dim basinGeoDataset As IGPValue
				basinGeoDataset = m_gpUtilities.UnpackGPValue(pGPParam_Output)
				ApConfigGP.UpdateOutputProperties(pEnvMgr, pGPValue, basinGeoDataset)

				m_gpUtilities.PackGPValue(basinGeoDataset, pGPParam_Output)
			End If

		Catch ex As Exception
			ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
		End Try
	End Sub

''' <summary>
''' Has no Return statement, so it yields Nothing. The IGPFunction2_Validate forwarder passes that
''' on.
''' </summary>
Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
End Function

Private Function IGPFunction2_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
	Return Validate1(paramvalues, updateValues, envMgr)
End Function

#End Region

End Class
