' Implements an ArcGIS geoprocessing tool that records target raster and vector workspace
' locations for a chosen hydro configuration and map, then opens or creates those workspaces.
' ParameterInfo builds five parameters in two modes keyed on m_iInitTool: a generic set cached in
' a shared array, or a set whose configuration and map lists come from the framework XML and the
' open map document. UpdateParameters switches to the second mode once and copies its defaults
' into the caller's values. Validate and UpdateMessages keep m_parameters pointing at the latest
' values. Execute reads parameters at the stored indices, updates the program manager and reports
' completion through the derived boolean output.
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml

<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHSetTargetLocations")> <ComClass(AHSetTargetLocations.ClassId, AHSetTargetLocations.InterfaceId, AHSetTargetLocations.EventsId)> _
Public Class AHSetTargetLocations
	Implements IGPFunction2

#Region " Hook Helper class COM Registration "
#Region "COM GUIDs"
	' These  GUIDs provide the COM identity for this class 
	' and its COM interfaces. If you change them, existing 
	' clients will no longer be able to access the class.
       Public Const ClassId As String = "f710baf9-97de-45ba-a203-9f0d4d217dda"
       Public Const InterfaceId As String = "7b83c91a-4e1c-4a12-a762-b1687a4ec971"
       Public Const EventsId As String = "c5e45561-0aa9-4c0a-b13d-48c47f43b1c9"
#End Region

#End Region

#Region "Member Variables"
	Private m_apProgMgr As ApProgworkMgr
	Private m_configNodeName As String
	''' <summary>
	''' Returned unchanged by MetadataFile.
	''' </summary>
	Private m_metaDataFile As String = "SetTargetLocations_archydro.xml"
	Private m_ahdName As String
	Private m_ahProjName As String
	''' <summary>
	''' Returned by HelpContext, narrowed to Integer.
	''' </summary>
	Private m_helpContextID As Long = 60010002

	''' <summary>
	''' Shared by every instance in the process, so the generic parameter array is built once and
	''' then reused by all of them.
	''' </summary>
	Private Shared m_parametersInit As IArray
	Private Shared m_gpUtilities As IGPUtilities2 = New GPUtilities
	Private m_geoProcessor As IGeoProcessor = New GeoProcessor()
	''' <summary>
	''' Any nonzero value selects the generic ParameterInfo mode; UpdateParameters sets it to 0 on
	''' its first call, after which ParameterInfo reads the configuration XML and map document
	''' instead.
	''' </summary>
	Private m_iInitTool As Integer = -9999

	Private m_parameters As IArray

	''' <summary>
	''' Positions of the raster, vector and output parameters inside the array, fixed at 2, 3 and 4
	''' by ParameterInfo; Execute depends on ParameterInfo having set them, since otherwise they
	''' stay 0.
	''' </summary>
	Private m_rasterlocationIndex, m_vectorlocationIndex, m_outputCompleteIndex As Integer

#End Region


	''' <summary>
	''' Name of the tool, as it shows in the ArcToolbox.
	''' </summary>
	Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
		Get
			Return "SetTargetLocations"
		End Get
	End Property
	'The display name of the tool within ArcToolbox (need localization)
	Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
		Get
			Return "Set Target Locations"
		End Get
	End Property

	Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
	Get
		Try
			' In configuration-aware mode, the program manager is resolved first: the one attached
			' to the map if found, otherwise a new one loaded from ArcHydroTools.xml in the
			' application path, whose returned node name is kept for the next lookup.
			If (m_iInitTool = 0) Then
				If (m_gpUtilities Is Nothing) Then
					m_gpUtilities = New GPUtilities
				End If

				'Initialize hydrotools
				m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
				If (m_apProgMgr Is Nothing) Then
					m_apProgMgr = New ApProgworkMgr()
					m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
					m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
				Else
					' With a program manager from the map, the project name becomes the element
					' name of its current map.
					m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
				End If
			Else
				' The cached generic array skips the rebuild, but the indices are reassigned
				' because this instance may never have built the array itself.
				If (Not m_parametersInit Is Nothing) Then
					m_rasterlocationIndex = 2
					m_vectorlocationIndex = 3
					m_outputCompleteIndex = 4
					Return m_parametersInit
				End If
			End If

			Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array
			' First parameter
			Dim parameter1 As IGPParameterEdit3 = New GPParameter
			Dim parameter2 As IGPParameterEdit3 = New GPParameter
			Dim domainConfig1 As IGPCodedValueDomain
			Dim gpString1 As IGPString

			domainConfig1 = New GPCodedValueDomain
			gpString1 = New GPString
			If (m_iInitTool = 0) Then
				If (Not ApConfigGP.ApProgMgrInMap Is Nothing) Then
					Dim xmlNodeConfigList As XmlNodeList
					Dim xmlNodeConfig As XmlNode
					' Each child of FrameworkConfig becomes a choice for the application name,
					' apart from apnconfig and defaultconfig, which are excluded by
					' case-insensitive comparison; HydroConfig is preselected only on an
					' exact-case match.
					xmlNodeConfig = m_apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//FrameworkConfig")
					If (Not xmlNodeConfig Is Nothing) Then
						xmlNodeConfigList = xmlNodeConfig.ChildNodes
						If (Not xmlNodeConfigList Is Nothing AndAlso xmlNodeConfigList.Count > 0) Then
							Dim tmpNode As XmlNode
							For i As Integer = 0 To xmlNodeConfigList.Count - 1
								tmpNode = xmlNodeConfigList.Item(i)
								If (tmpNode.Name.ToLower <> "apnconfig" And tmpNode.Name.ToLower <> "defaultconfig") Then
									domainConfig1.AddStringCode(tmpNode.Name, tmpNode.Name)
									If (tmpNode.Name = "HydroConfig") Then
										gpString1.Value = "HydroConfig"
									End If
								End If
							Next
						End If
					End If
				End If
			End If

			' When nothing preselected HydroConfig, it is added as a code and the first code
			' becomes the default; for children ApnConfig and MyConfig the domain ends as
			' MyConfig, HydroConfig and the value is MyConfig, while with no children the value is
			' HydroConfig.
			If (gpString1.Value = "") Then
				domainConfig1.AddStringCode("HydroConfig", "HydroConfig")
				gpString1.Value = domainConfig1.Name(0)
			End If
			Dim defaultValue As IGPDomain = CType(domainConfig1, IGPDomain)
			parameter1 = New GPParameter
			parameter1.Name = "in_appconfig"
			parameter1.DisplayName = "Application Name"
			parameter1.DataType = New GPStringType
			parameter1.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
			parameter1.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

			parameter1.Domain = defaultValue
			parameter1.Value = CType(gpString1, IGPValue)

			parameterArray.Add(parameter1)

			' Second parameter
			gpString1 = New GPString
			Dim domainname1 As IGPCodedValueDomain
			domainname1 = New GPCodedValueDomain
			Dim nameDomain As IGPDomain
			' In configuration-aware mode every map in the document is offered and the focus map
			' is the default; otherwise the only choice is Layers.
			If (m_iInitTool = 0) Then
				If (Not ApConfigGP.ApProgMgrInMap Is Nothing) Then
					Dim mxd As IMxDocument = ApConfigGP.ApProgMgrInMap.pMxDoc
					Dim i As Integer
					Dim mapname As String
					For i = 0 To mxd.Maps.Count - 1
						mapname = mxd.Maps.Item(i).Name
						domainname1.AddStringCode(mapname, mapname)
					Next
					nameDomain = CType(domainname1, IGPDomain)
					gpString1.Value = mxd.FocusMap.Name
				Else
					domainname1.AddStringCode("Layers", "Layers")
					nameDomain = CType(domainname1, IGPDomain)
					gpString1.Value = "Layers"
				End If
			Else
				domainname1.AddStringCode("Layers", "Layers")
				nameDomain = CType(domainname1, IGPDomain)
				gpString1.Value = "Layers"
			End If

			parameter1 = New GPParameter
			parameter1.Name = "in_mapname"
			parameter1.DisplayName = "Input Map Name"
			parameter1.DataType = New GPStringType
			parameter1.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
			parameter1.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
			parameter1.Value = CType(gpString1, IGPValue)
			parameter1.Domain = nameDomain
			parameterArray.Add(parameter1)


			'Input Raster Location
			Dim rasterLocationDomain As IGPWorkspaceDomain
			rasterLocationDomain = New GPWorkspaceDomain
			rasterLocationDomain.AddType(esriWorkspaceType.esriFileSystemWorkspace)
			rasterLocationDomain.AddType(esriWorkspaceType.esriLocalDatabaseWorkspace)
			parameter1 = New GPParameter
			parameter1.Name = "in_rasterlocation"
			parameter1.DisplayName = "Input Raster Location Workspace"
			parameter1.DataType = New DEWorkspaceType
			parameter1.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
			parameter1.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
			parameter1.Domain = CType(rasterLocationDomain, IGPDomain)
			' In configuration-aware mode the parameter starts with an empty workspace value, and
			' UpdateParameters copies it into the caller's array.
			If (m_iInitTool = 0) Then
				parameter1.Value = m_gpUtilities.CreateParameterValue("", New DEWorkspaceType, esriGPParameterDirection.esriGPParameterDirectionInput)
			End If
			parameterArray.Add(parameter1)
			m_rasterlocationIndex = 2

			'Input Vector Location
			Dim vectorLocationDomain As IGPWorkspaceDomain
			vectorLocationDomain = New GPWorkspaceDomain

			vectorLocationDomain.AddType(esriWorkspaceType.esriLocalDatabaseWorkspace)
			vectorLocationDomain.AddType(esriWorkspaceType.esriRemoteDatabaseWorkspace)
			parameter1 = New GPParameter
			parameter1.Name = "in_vectorlocation"
			parameter1.DisplayName = "Input Vector Location Workspace"
			parameter1.DataType = New DEWorkspaceType
			parameter1.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
			parameter1.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
			parameter1.Domain = CType(vectorLocationDomain, IGPDomain)
			If (m_iInitTool = 0) Then
				parameter1.Value = m_gpUtilities.CreateParameterValue("", New DEWorkspaceType, esriGPParameterDirection.esriGPParameterDirectionInput)
			End If

			parameterArray.Add(parameter1)
			m_vectorlocationIndex = 3

			'Output complete
			parameter2 = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
			parameterArray.Add(parameter2)
			m_outputCompleteIndex = 4

			' Only the generic array is cached; the configuration-aware array is rebuilt on every
			' call so it reflects the current XML and maps.
			If (m_iInitTool <> 0) Then
				m_parametersInit = parameterArray
			End If
			Return parameterArray
		Catch ex As Exception
			' Errors are logged and Nothing is returned, so callers such as Validate and
			' UpdateParameters must allow for a missing array.
			ApConfig.Write2Log(ex.ToString)
			Return Nothing
		Finally
			' Runs after every call, including the cached return, forcing a collection and waiting
			' for finalizers.
			GC.Collect()
			GC.WaitForPendingFinalizers()
		End Try
	End Get
	End Property

	'Inspect parameters so that the expensive computations are not done in UpdateParameters.
	Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
		Try
			' The template is fetched only once; after UpdateParameters or UpdateMessages run,
			' m_parameters holds the caller's values instead.
			If (m_parameters Is Nothing) Then
				m_parameters = ParameterInfo
			End If

			If (updateValues = True) Then
				UpdateParameters(paramvalues, envMgr)
			End If

			Dim messages As IGPMessages
			' Internal validation compares the incoming values against m_parameters, then
			' UpdateMessages may clear the result before it is returned.
			messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

			UpdateMessages(paramvalues, envMgr, messages)
			Return messages

		Catch ex As Exception
			ApConfig.Write2Log(ex.ToString)
			' Any failure is returned as a new message set holding the single exception message as
			' an error.
			Dim errMsgs As IGPMessages = New GPMessagesClass
			errMsgs.AddError(2, ex.Message)
			Return errMsgs
		End Try
	End Function

	'The core function of a geoprocessing tool. Receives input parameters and returns outputs
	Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
		' Start ticks for the timing entry written in the Finally block.
		Dim dtime As Long = DateTime.Now.Ticks
		Dim hydroConfigName As String
		Dim vectorlocation As String
		Dim rasterlocation As String
		Dim mapname As String
		Dim ws As IWorkspace = Nothing
		Dim isGdb As Boolean
		Try

			Dim hydroConfigNameParam As IGPParameter = paramvalues.Element(0)
			hydroConfigName = m_gpUtilities.UnpackGPValue(hydroConfigNameParam).GetAsText()
			Dim rasterlocationParam As IGPParameter = paramvalues.Element(m_rasterlocationIndex)
			rasterlocation = m_gpUtilities.UnpackGPValue(rasterlocationParam).GetAsText()
			Dim vectorlocationParam As IGPParameter = paramvalues.Element(m_vectorlocationIndex)
			vectorlocation = m_gpUtilities.UnpackGPValue(vectorlocationParam).GetAsText()

			Dim mapParam As IGPParameter = paramvalues.Element(1)
			Dim mapValue As IGPValue = m_gpUtilities.UnpackGPValue(mapParam)

			' When a program manager is found in the map, the element name of the chosen map
			' replaces this map name.
			m_ahProjName = mapValue.GetAsText()

			' Same program manager resolution as ParameterInfo, repeated because Execute may run
			' on an instance whose ParameterInfo never loaded one.
			m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
			If (m_apProgMgr Is Nothing) Then
				m_apProgMgr = New ApProgworkMgr()
				m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
				m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
			Else
				Dim chosenMap As ESRI.ArcGIS.Carto.IMap = m_apProgMgr.pMap
				For i As Integer = 0 To m_apProgMgr.pMxDoc.Maps.Count - 1
					' The last map whose name equals the chosen map name wins; if none matches,
					' the program manager's current map is used.
					If (m_apProgMgr.pMxDoc.Maps.Item(i).Name = m_ahProjName) Then chosenMap = m_apProgMgr.pMxDoc.Maps.Item(i)
				Next
				m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, chosenMap.Name, chosenMap)
			End If

			'Check whether between schemas, enterprise, personal and file geodatabse
			If (rasterlocation <> "") Then
				' Locations are stored under the configuration name and project element name
				' before any workspace is opened, so they are recorded even if creating the
				' workspace later fails.
				m_apProgMgr.SetRasterLocation(hydroConfigName, rasterlocation, m_ahProjName)
			End If
			If (vectorlocation <> "") Then
				m_apProgMgr.SetVectorLocation(hydroConfigName, vectorlocation, m_ahProjName)
			End If

			'Check raster location
			If (rasterlocation <> "") Then
				' A raster path ending in .gdb is handled as a geodatabase through the vector
				' workspace calls rather than as a raster folder.
				If (rasterlocation.ToLower.EndsWith(".gdb")) Then
					Dim ss As String() = rasterlocation.Split("\")
					Dim wsName, location As String
					location = rasterlocation
					ws = m_apProgMgr.pUtils.OpenVectorWorkSpace(location, 0)
					If (ws Is Nothing) Then
						wsName = ss(ss.Length - 1)
						' Splits the path into parent folder and workspace name: for
						' C:\data\Hydro.gdb, wsName is Hydro.gdb and location drops those 9
						' characters plus the backslash, leaving C:\data.
						location = location.Substring(0, location.Length - ss(ss.Length - 1).Length - 1)
						ws = ApConfigGP.CreateTargetVectorWorkspace(m_apProgMgr, wsName, location, "", Nothing)
						If (ws Is Nothing) Then
							' Failure adds an error message but does not stop the run; the vector
							' check still follows.
							message.AddError(2, "Could not create target raster location " & rasterlocation)
						End If
					End If
				Else
					' Any other raster path is opened as a raster workspace and created there if
					' it does not exist.
					ws = m_apProgMgr.pUtils.OpenRasterWorkspace(rasterlocation)
					If (ws Is Nothing) Then
						ws = m_apProgMgr.pUtils.CreateRasterWorkspace(rasterlocation, isGdb)
						If (ws Is Nothing) Then
							message.AddError(2, "Could not create target raster location " & rasterlocation)
						End If
					End If
				End If
			End If

			' check vectorlocation, 
			If (vectorlocation <> "") Then
				Dim ss As String() = vectorlocation.Split("\")
				Dim wsName, location As String
				location = vectorlocation
				' If opening fails, a vector workspace is created only for paths ending in .mdb or
				' .gdb; other unopened paths add no message.
				ws = m_apProgMgr.pUtils.OpenVectorWorkSpace(location, 0)
				If (ws Is Nothing AndAlso (vectorlocation.ToLower.EndsWith(".mdb") Or vectorlocation.ToLower.EndsWith(".gdb"))) Then
					wsName = ss(ss.Length - 1)
					' Same split as the raster branch: the trailing name is removed together with
					' its backslash to get the parent folder.
					location = location.Substring(0, location.Length - ss(ss.Length - 1).Length - 1)
					ws = ApConfigGP.CreateTargetVectorWorkspace(m_apProgMgr, wsName, location, "", Nothing)
					If (ws Is Nothing) Then
						message.AddError(2, "Could not create target vector location " & vectorlocation)
					End If
				End If
			End If

			'Set o_output
			Dim para3 As IGPParameter = paramvalues.Element(m_outputCompleteIndex)
			para3.Value.SetAsText("True")
			Return
		Catch ex As Exception
			' The full exception text becomes an error message, and out_complete keeps its default
			' value.
			message.AddError(2, ex.ToString)
			Return
		Finally
			' Only the workspace last assigned to ws is released here.
			If (Not ws Is Nothing) Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(ws)
				ws = Nothing
			End If
			' Logs the elapsed time of Execute from the start ticks, on success or failure.
			ApFramework.ApConfigBasic.write2Log(Me.GetType.Name & ".Execute", False, dtime)
		End Try
	End Sub


	Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
		Get
			Dim m_name As IName
			Dim nameFactory As IGPFunctionFactory = New AHGPFunctionFactory

			' Obtains the name object from AHGPFunctionFactory using the same string that Name
			' returns.
			m_name = CType(nameFactory.GetFunctionName("SetTargetLocations"), IName)

			Return m_name
		End Get
	End Property
	'the custom renderer if the tool will be symbolized 
	Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
		Return Nothing
	End Function
	Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
		Get
			Return m_helpContextID
		End Get
	End Property
	Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
		Get
			Return "arc_hydro_toolbox.chm"
		End Get
	End Property
	Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
		Return True
	End Function
	Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
		Get
			Return m_metaDataFile
		End Get
	End Property
	Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
		Get
			Return Nothing
		End Get
	End Property
	Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
		Get

		End Get
	End Property
	Public ReadOnly Property DisplayName1() As String
		Get

		End Get
	End Property
	Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

	End Sub
	Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
		Get

		End Get
	End Property
	Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

	End Function
	Public ReadOnly Property HelpContext1() As Integer
		Get

		End Get
	End Property
	Public ReadOnly Property HelpFile1() As String
		Get

		End Get
	End Property
	Public Function IsLicensed1() As Boolean

	End Function
	Public ReadOnly Property MetadataFile1() As String
		Get

		End Get
	End Property
	Public ReadOnly Property Name1() As String
		Get

		End Get
	End Property
	Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
		Get

		End Get
	End Property
	''' <summary>
	''' Makes the caller's values the current parameter set, so later validation works against what
	''' the user entered.
	''' </summary>
	Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
		Try
			m_parameters = paramvalues

			Dim gpMessage As IGPMessage
			gpMessage = Messages
			' A message set carrying error code 732 has all its messages cleared before Validate
			' returns it.
			If (gpMessage.IsError() AndAlso gpMessage.ErrorCode = 732) Then
				Messages.Clear()
			End If

			Return

		Catch ex As Exception
			ApConfig.Write2Log(ex.ToString)
		End Try
	End Sub
	''' <summary>
	''' Runs the one-time switch to configuration-aware mode and copies the new defaults into the
	''' caller's parameters, in order.
	''' </summary>
	Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
		Try

			If (m_iInitTool <> 0) Then

				' The flag must be cleared before calling ParameterInfo; otherwise the generic
				' cached array would be returned.
				m_iInitTool = 0
				m_parameters = ParameterInfo

				' If ParameterInfo failed and returned Nothing, no defaults are copied, but the
				' mode stays switched.
				If (Not m_parameters Is Nothing) Then
					Dim i As Integer
					Dim para2 As IGPParameter3
					Dim value2, value1 As IGPValue
					For i = 0 To m_parameters.Count - 1
						para2 = paramvalues.Element(i)
						value2 = m_gpUtilities.UnpackGPValue(para2)

						' Copying stops at the first parameter that the user gave a value, so
						' values after it are not defaulted even if they are empty.
						If (value2.GetAsText() <> "" AndAlso para2.Altered) Then
							Exit For
						End If

						Dim para1 As IGPParameter
						para1 = m_parameters.Element(i)
						value1 = m_gpUtilities.UnpackGPValue(para1)
						' The default is copied as text and packed back into the caller's
						' parameter so the new value takes effect.
						value2.SetAsText(value1.GetAsText)
						m_gpUtilities.PackGPValue(value2, para2)
					Next
				End If
			End If

			' Later Validate calls compare against the caller's values rather than the template
			' built above.
			m_parameters = paramvalues

		Catch ex As Exception
			ApConfig.Write2Log(ex.ToString)

		End Try
	End Sub

	Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

	End Function
End Class
