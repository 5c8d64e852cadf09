' Runs a sink evaluation as an ArcGIS geoprocessing tool that takes a DEM raster and writes two
' polygon feature classes, one for sink polygons and one for sink drainage areas. ParameterInfo
' builds the three parameters at indexes 0, 1 and 2. Until UpdateParameters switches m_iInitTool
' to 0, it builds bare layer templates and caches them. After that switch, it builds them from the
' ArcHydro project configuration, which it takes from the map or loads from ArcHydroTools.xml.
' Validate calls UpdateParameters before InternalValidate, so defaults and output names are filled
' in first. Execute checks the license and revalidates, falling back to the configured DEM if
' needed. It then pairs the three values with layer definitions, derives a Z factor, calls
' SinkEvaluation and can add both outputs to the map.
#Region "Imports"
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile

Imports Microsoft.VisualBasic

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ESRI.PRIREFEN.ApHydro.RasterHelper
Imports ESRI.PRIREFEN.ApHydro.FeatureHelper
Imports ESRI.PRIREFEN.ApHydro.GDBHelper
Imports ESRI.PRIREFEN.ApHydro.ChkHelper
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports System.IO
Imports System.Xml

#End Region

Public Class AHSinkEval
	Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2


	''' <summary>
	''' Returned as is by MetadataFile.
	''' </summary>
	Dim m_metaDataFile As String = "SinkEvaluation_archydro.xml"
	''' <summary>
	''' Returned by HelpContext together with the help file name.
	''' </summary>
	Dim m_helpContextID As Long = 60030012
	''' <summary>
	''' Does all packing, unpacking, validation and map adding here; ParameterInfo recreates it if
	''' it is Nothing.
	''' </summary>
	Dim m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New GPUtilitiesClass
	''' <summary>
	''' Holds the ParameterInfo result until UpdateParameters replaces it with the dialog's own
	''' values; both InternalValidate calls validate against whatever it holds last.
	''' </summary>
	Dim m_parameters As ESRI.ArcGIS.esriSystem.IArray
	''' <summary>
	''' Only read for its AddOutputsToMap setting in Execute.
	''' </summary>
	Dim m_geoProcessor As GeoProcessor = New GeoProcessor
	''' <summary>
	''' Path of ArcHydroTools.xml in the application folder, set only when no manager is found in
	''' the map.
	''' </summary>
	Dim m_ahdName As String
	''' <summary>
	''' Project element name taken from the map; left unchanged when a fresh manager is loaded from
	''' file.
	''' </summary>
	Dim m_ahProjName As String
	Dim m_apProgMgr As ApProgworkMgr

	''' <summary>
	''' Set from LoadXml when a new manager is created, and passed to every GetApLayer and
	''' GetProgMgrInMap call.
	''' </summary>
	Dim m_configNodeName As String

	''' <summary>
	''' Parameter indexes assigned in ParameterInfo; they must match the order in which parameters
	''' are added there.
	''' </summary>
	Dim m_SinkPolyIndex As Integer
	Dim m_SinkDAIndex As Integer
	Dim m_DEMIndex As Integer

	''' <summary>
	''' -9999 means templates only; 0 means the config-driven mode. Only UpdateParameters sets it to
	''' 0, and nothing sets it back.
	''' </summary>
	Dim m_iInitTool As Integer = -9999
	''' <summary>
	''' Caches the template array so repeated ParameterInfo calls before init return the same
	''' object.
	''' </summary>
	Dim m_parametersInit As ESRI.ArcGIS.esriSystem.IArray

	''' <summary>
	''' COM registration GUIDs for the class, its interface and its events.
	''' </summary>
	Public Const ClassId As String = "e9cb1b1b-14f7-4b37-8629-f3df11407b4a"
	Public Const InterfaceId As String = "9106640e-0a9b-4f12-bec5-1356acdd9880"
	Public Const EventsId As String = "7fea58e9-d8b3-4dcb-8399-964df72b62fe"

	Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
		Get
			' FullName uses this name to look the function up in the factory.
			Return "SinkEvaluation"
		End Get
	End Property

	Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
		Get
			Return "Sink Evaluation"
		End Get
	End Property

	Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
		Get


			Try
				' check if on ini, update m_apProgMgr, m_ahProjName
				If m_iInitTool = 0 Then 'OnIni
					If m_gpUtilities Is Nothing Then
						m_gpUtilities = New GPUtilitiesClass
					End If

					' set AH TOC param
					m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

					' With no manager in the map, the configuration is loaded fresh from the
					' application folder.
					If m_apProgMgr Is Nothing Then
						m_apProgMgr = New ApProgworkMgr

						m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"

						m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
					Else
						' With a manager found, the project name is read from the active map so
						' the layer lookups below target that project.
						m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
					End If
				Else
					' Before init, the array is built once and then served from the cache.
					If Not m_parametersInit Is Nothing Then
						Return m_parametersInit
					End If
				End If

				Dim paramsArray As IArray = New ESRI.ArcGIS.esriSystem.Array
				Dim outParam As IGPParameterEdit3 = New GPParameter
				Dim inParam As IGPParameterEdit3 = New GPParameter

				' Passed to each GetApLayer lookup and then to the output parameters; the DEM
				' parameter gets an empty path instead.
				Dim sDataPath As String

				' input DEM layer
				Dim DemApL As ApLayer
				' In init mode the DEM definition comes from the project configuration; otherwise
				' a bare geodatabase raster tagged DEM stands in.
				If m_iInitTool = 0 Then
					DemApL = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", sDataPath)
				Else
					DemApL = New ApLayer
					DemApL.TagName = "DEM"
					DemApL.LayerType = ApLayer.ApLayerType.apGDBRaster
				End If
				inParam = GetGPParameterFromApLayer("", DemApL, _
					"Input_DEM_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, _
					esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
				paramsArray.Add(inParam)

				' DEM is added first, so its index is 0.
				m_DEMIndex = 0


				' output SinkPoly layer
				Dim SinkPolyApL As ApLayer
				If m_iInitTool = 0 Then
					SinkPolyApL = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoly", sDataPath)
				Else
					SinkPolyApL = New ApLayer
					SinkPolyApL.TagName = "SinkPoly"
					SinkPolyApL.LayerType = ApLayer.ApLayerType.apGDBFeatureClass
				End If
				outParam = GetGPParameterFromApLayer(sDataPath, SinkPolyApL, _
					"Output_Sink_Polygon_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionOutput, _
					 esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
				paramsArray.Add(outParam)

				' SinkPoly is the second element added.
				m_SinkPolyIndex = 1


				' output Sink drainage areas layer
				Dim SinkDAApL As ApLayer
				If m_iInitTool = 0 Then
					SinkDAApL = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkDArea", sDataPath)
				Else
					SinkDAApL = New ApLayer
					SinkDAApL.TagName = "SinkDArea"
					SinkDAApL.LayerType = ApLayer.ApLayerType.apGDBFeatureClass
				End If
				outParam = GetGPParameterFromApLayer(sDataPath, SinkDAApL, _
					"Output_Sink_Drainage_Area_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionOutput, _
					 esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
				paramsArray.Add(outParam)

				' SinkDArea is the third element added.
				m_SinkDAIndex = 2

				' Only the template array is cached; in init mode a new array is built on every
				' call.
				If m_iInitTool <> 0 Then
					m_parametersInit = paramsArray
				End If
				Return paramsArray

			Catch ex As Exception
				' Errors are only logged, and the property then returns Nothing.
				Write2Log(ex.ToString)
			Finally
				' Forces a collection and waits for finalizers after every build, whether it
				' succeeded or failed.
				GC.Collect()
				GC.WaitForPendingFinalizers()
			End Try

		End Get
	End Property

	Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
		Try
			' Builds the parameter definitions lazily on first validation.
			If m_parameters Is Nothing Then
				m_parameters = ParameterInfo
			End If

			' UpdateParameters must run before InternalValidate. It switches to init mode.
			If updateValues Then
				UpdateParameters(paramvalues, envMgr)
			End If

			Dim retMessage As ESRI.ArcGIS.Geodatabase.IGPMessages

			' now use the basic validate (to get the default error messages)
			retMessage = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

			' now update error messages
			UpdateMessages(paramvalues, envMgr, retMessage)

			Return retMessage
		Catch ex As Exception
			Write2Log(ex.ToString)
			' Turns any exception into a single error message, so the framework gets a result
			' instead of an exception.
			Dim errMsgs As IGPMessages = New GPMessagesClass
			errMsgs.AddError(2, ex.Message)
			Return errMsgs
		End Try
	End Function

	Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

		Dim bWasApErr As Boolean = False   ' true if ArcObjects error occured; i.e. bypass ArcGIS GP


		Dim msgs As IGPMessages
		Dim pSR As ISpatialReference

		Try

			Dim sMsg As String = ""

			' A non-empty sMsg means the Spatial Analyst check failed; the tool stops before
			' touching any data.
			RasterHelper.CheckSpatialAnalystLicense(sMsg)
			If sMsg <> "" Then
				message.AddError(2, sMsg)
				Exit Sub
			End If

			' do GP Validate
			msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

			' A first-pass error is only recorded here; it triggers a second validation after the
			' DEM fallback.
			If msgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
				bWasApErr = True
			End If


			' get config file
			m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

			' Config resolution is repeated here so the manager and project name reflect the map
			' at run time.
			If m_apProgMgr Is Nothing Then
				m_apProgMgr = New ApProgworkMgr

				m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"

				m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
			Else
				m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
			End If


			' 1. set DEM 
			If msgs.GetMessage(0).IsError Then
				' Message 0 is read as the DEM parameter's; when it is an error, the DEM value is
				' replaced by the DEM layer from the project configuration.
				Dim pDEM As ESRI.ArcGIS.Geoprocessing.IGPParameter3
				Dim vDEM As ESRI.ArcGIS.Geodatabase.IGPValue

				Dim DEMApL As ApLayer

				' DEM grid layer, read from input
				pDEM = paramvalues.Element(0)
				vDEM = m_gpUtilities.UnpackGPValue(pDEM)  ' raster layer
				Dim DEMpath As String

				DEMApL = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", DEMpath)

				vDEM = GPValueFromApLayer(DEMpath, DEMApL)
				m_gpUtilities.PackGPValue(vDEM, pDEM)

				' Forces the second validation below, now with the substituted DEM.
				bWasApErr = True  ' run validate again later

			End If


			If bWasApErr Then
				msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
			End If

			' The flag is reset, so only a remaining DEM error stops the run; errors on the output
			' parameters do not stop it here.
			bWasApErr = False

			If msgs.GetMessage(0).IsError Then
				message.AddError(2, "Input_DEM_Raster not defined properly.")
				bWasApErr = True
			End If

			If bWasApErr Then Exit Sub

			' do actual GP execution

			' get parameters

			Dim p0 As ESRI.ArcGIS.Geoprocessing.IGPParameter3
			Dim v0 As ESRI.ArcGIS.Geodatabase.IGPValue

			' DEM grid layer, read from input
			p0 = paramvalues.Element(0)
			v0 = m_gpUtilities.UnpackGPValue(p0)  ' raster layer

			Dim p1 As ESRI.ArcGIS.Geoprocessing.IGPParameter3
			Dim v1 As ESRI.ArcGIS.Geodatabase.IGPValue ' SinkPoly layer
			p1 = paramvalues.Element(1)
			v1 = m_gpUtilities.UnpackGPValue(p1)

			Dim p2 As ESRI.ArcGIS.Geoprocessing.IGPParameter3
			Dim v2 As ESRI.ArcGIS.Geodatabase.IGPValue ' SinkDArea layer
			p2 = paramvalues.Element(2)
			v2 = m_gpUtilities.UnpackGPValue(p2)

			' adding layers to ap layers collection

			Dim apColl As New ApLayers
			' apColl holds layer definitions keyed by tag, and valColl maps the same tags to the
			' GP values; the lookup pairs them by tag.
			Dim inApL As ApLayer
			Dim valColl As Hashtable
			valColl = New Hashtable


			' *. DEM
			inApL = apColl.Create("DEM", True)
			apColl.Add(inApL, inApL.TagName)
			valColl.Add(inApL.TagName, v0)  ' input

			' 1. SinkPoly

			inApL = apColl.Create("SinkPoly", False, ApLayer.ApLayerType.apGDBFeatureClass, ApLayer.ApLayerCreation.apCreateNew, Nothing, esriGeometryType.esriGeometryPolygon)
			' Sink polygons get ten fields, each marked apMustCreate.
			With inApL.Fields
				Dim newField As ApField
				newField = .Create("HYDROID", ApField.ApFieldMustExist.apMustCreate) : .Add(newField, newField.TagName)
				newField = .Create("GRIDID", ApField.ApFieldMustExist.apMustCreate) : .Add(newField, newField.TagName)
				newField = .Create("DRAINID", ApField.ApFieldMustExist.apMustCreate) : .Add(newField, newField.TagName)
				newField = .Create("ISSINK", ApField.ApFieldMustExist.apMustCreate) : .Add(newField, newField.TagName)
				newField = .Create("FILLDEPTH", ApField.ApFieldMustExist.apMustCreate) : .Add(newField, newField.TagName)
				newField = .Create("FILLAREA", ApField.ApFieldMustExist.apMustCreate) : .Add(newField, newField.TagName)
				newField = .Create("FILLVOLUME", ApField.ApFieldMustExist.apMustCreate) : .Add(newField, newField.TagName)
				newField = .Create("BOTTOMELEV", ApField.ApFieldMustExist.apMustCreate) : .Add(newField, newField.TagName)
				newField = .Create("FILLELEV", ApField.ApFieldMustExist.apMustCreate) : .Add(newField, newField.TagName)
				newField = .Create("DRAINAREA", ApField.ApFieldMustExist.apMustCreate) : .Add(newField, newField.TagName)
			End With
			apColl.Add(inApL, inApL.TagName)
			valColl.Add(inApL.TagName, v1)  ' output

			' 2. SinkDArea

			inApL = apColl.Create("SinkDArea", False, ApLayer.ApLayerType.apGDBFeatureClass, ApLayer.ApLayerCreation.apCreateNew, Nothing, esriGeometryType.esriGeometryPolygon)
			' Drainage areas get only HYDROID and GRIDID.
			With inApL.Fields
				Dim newField As ApField
				newField = .Create("HYDROID", ApField.ApFieldMustExist.apMustCreate) : .Add(newField, newField.TagName)
				newField = .Create("GRIDID", ApField.ApFieldMustExist.apMustCreate) : .Add(newField, newField.TagName)
			End With
			apColl.Add(inApL, inApL.TagName)
			valColl.Add(inApL.TagName, v2)  ' output

			' The DEM's spatial reference is passed to the layer lookup; a value that is not an
			' IDEGeoDataset throws, and the Catch reports it.
			pSR = DirectCast(v0, IDEGeoDataset).SpatialReference

			Dim inputLayer As ApLayers
			inputLayer = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apColl, _
				valColl, sMsg, pSR)

			' A lookup failure reported through sMsg ends the run as an error.
			If sMsg <> "" Then
				message.AddError(2, sMsg)
				Exit Sub
			End If

			' z factor
			Dim dZFactor As Double
			' find Z factor
			Dim pRasterLayer As IRasterLayer
			' The raster is read back through apColl, so the lookup must have set pLayer on the
			' DEM ApLayer it was given.
			pRasterLayer = apColl.GetApLayerByTagName("DEM").pLayer
			dZFactor = ReturnZUnitFactorGP(pRasterLayer.Raster, message, sMsg)

			' A failed Z factor is only a warning; the run goes on with factor 1, leaving
			' elevations unscaled.
			If sMsg <> "" Then
				message.AddMessage(sMsg)
				message.AddWarning("Z factor computation did not succeed. Using a factor of 1 instead!")
				dZFactor = 1
			End If


			' Cancellation goes through trackcancel; failures come back through sMsg and are
			' reported as errors.
			SinkEvaluation(inputLayer, dZFactor, 0, trackcancel, message, sMsg)

			If sMsg <> "" Then
				message.AddError(2, sMsg)
				Exit Sub
			End If


			' update outputs
			If m_gpUtilities.CanAddToMap Then
				If m_geoProcessor.AddOutputsToMap Then
					Dim oApLayer As ApLayer

					' add SinkPoly layer, symbolize
					oApLayer = inputLayer.GetApLayerByTagName("SinkPoly")
					v1 = m_gpUtilities.CreateParameterValue(oApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
					m_gpUtilities.PackGPValue(v1, p1)
					m_gpUtilities.AddToMap(v1, oApLayer.Name, False, Nothing)
					ApplySymbology(m_apProgMgr, oApLayer)
					p1.Value.SetAsText(oApLayer.FullDataPathFC)


					' add SinkDArea layer 
					oApLayer = inputLayer.GetApLayerByTagName("SinkDArea")
					v2 = m_gpUtilities.CreateParameterValue(oApLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
					m_gpUtilities.PackGPValue(v2, p2)
					m_gpUtilities.AddToMap(v2, oApLayer.Name, False, Nothing)
					ApplySymbology(m_apProgMgr, oApLayer)
					p2.Value.SetAsText(oApLayer.FullDataPathFC)

				End If
			End If

		Catch ex As Exception
			' Any exception is reported as an error with its full text instead of propagating.
			message.AddError(2, ex.ToString())

		Finally
			' Releases the DEM spatial reference on every path, including the early Exit Sub
			' returns.
			If Not pSR Is Nothing Then
				Runtime.InteropServices.Marshal.ReleaseComObject(pSR)
				pSR = Nothing
			End If

		End Try

	End Sub

	Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
		Get
			' Resolves the function name through the toolbox's own factory, using Name as the key.
			Dim factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
			Return factory.GetFunctionName(Me.Name)
		End Get
	End Property

	Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
		' No custom renderer is supplied for any parameter.
		Return Nothing
	End Function

	Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
		Get
			HelpContext = m_helpContextID
		End Get
	End Property

	Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
		Get
			Return "arc_hydro_toolbox.chm"
		End Get
	End Property

	Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
		' Always reports licensed; the Spatial Analyst check happens only in Execute.
		Return True
	End Function

	Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
		Get
			Return m_metaDataFile
		End Get
	End Property

	Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
		Get
			' No custom dialog class is given.
			Return Nothing
		End Get
	End Property


#Region "placeholder Validation methods"
	''' <summary>
	''' Leaves the messages as InternalValidate produced them; any exception is only logged.
	''' </summary>
	Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
		Try
			Dim outNoDataValueMsg As IGPMessage
			outNoDataValueMsg = Messages
			If outNoDataValueMsg.IsError() Then

			End If

		Catch ex As Exception
			Write2Log(ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' Called from Validate when updateValues is set. The first call switches to config mode, and
	''' each call refreshes the output names from the DEM.
	''' </summary>
	Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
		Try
			Dim p0 As ESRI.ArcGIS.Geoprocessing.IGPParameter3
			Dim v0 As ESRI.ArcGIS.Geodatabase.IGPValue
			Dim p1 As ESRI.ArcGIS.Geoprocessing.IGPParameter3
			Dim v1 As ESRI.ArcGIS.Geodatabase.IGPValue
			Dim p2 As ESRI.ArcGIS.Geoprocessing.IGPParameter3
			Dim v2 As ESRI.ArcGIS.Geodatabase.IGPValue

			' on ini
			If m_iInitTool <> 0 Then
				m_iInitTool = 0
				m_parameters = ParameterInfo

				If Not m_parameters Is Nothing Then

					Dim vv As IGPValue
					Dim pp As IGPParameter

					' Copies defaults in order and stops at the first non-empty value; for
					' example, if parameter 0 is empty and 1 is set, only parameter 0 gets its
					' default.
					For i As Integer = 0 To m_parameters.Count - 1
						p0 = paramvalues.Element(i)
						vv = m_gpUtilities.UnpackGPValue(p0)

						If vv.GetAsText <> "" Then
							Exit For ' break up, putting default values only if all values are empty
						End If

						pp = m_parameters.Element(i)	' default values
						v0 = m_gpUtilities.UnpackGPValue(pp)
						vv.SetAsText(v0.GetAsText)

						m_gpUtilities.PackGPValue(vv, p0)
					Next

				End If
			End If
			' From here on m_parameters is the dialog's own array, so the later InternalValidate
			' calls check these values.
			m_parameters = paramvalues

			p0 = paramvalues.Element(m_DEMIndex)
			v0 = m_gpUtilities.UnpackGPValue(p0)

			' Output properties are refreshed from the DEM only when a DEM value is present; both
			' outputs are updated against the same DEM value.
			If Not v0.IsEmpty Then
				'update default name
				p1 = paramvalues.Element(m_SinkPolyIndex)
				v1 = m_gpUtilities.UnpackGPValue(p1)

				UpdateOutputProperties(pEnvMgr, v0, v1)
				m_gpUtilities.PackGPValue(v1, p1)

				p2 = paramvalues.Element(m_SinkDAIndex)
				v2 = m_gpUtilities.UnpackGPValue(p2)

				UpdateOutputProperties(pEnvMgr, v0, v2)
				m_gpUtilities.PackGPValue(v2, p2)
			End If

		Catch ex As Exception
			Write2Log(ex.ToString)
		End Try
	End Sub

#End Region


End Class
