' Implements an ArcGIS geoprocessing tool that writes a chosen loss, transform and baseflow method
' into subbasin features and a chosen route method into river features. ParameterInfo builds six
' parameters: two layer inputs and four string choice lists filled from the configuration's method
' tables. It also records each parameter's position in index fields, which Validate,
' UpdateParameters and Execute later read. Execute resolves the two layers and the four choices,
' then hands them to SelectHMSProcessWk, which edits the selected features (or every feature when
' nothing is selected) inside edit sessions and marks the chosen loss and transform methods as
' current in the configuration. ParameterInfo must run before UpdateParameters or Execute, because
' it creates m_gpUtilities and sets the indices; the members ending in 1 only forward to the
' interface members.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.Xml

''' <summary>
''' The geoprocessing framework calls the IGPFunction2 members: ParameterInfo and Validate while the
''' dialog is edited, and Execute when the tool runs.
''' </summary>
Public Class GPSelectHMSProcesses
	Implements IGPFunction2

	Dim m_geoProcessor As GeoProcessor = New GeoProcessor
	''' <summary>
	''' Created lazily in ParameterInfo and then used by Validate, UpdateParameters and Execute to
	''' unpack parameter values, so those calls depend on ParameterInfo having run first.
	''' </summary>
	Dim m_gpUtilities As IGPUtilities2
	''' <summary>
	''' Validate fills this from ParameterInfo on its first call; UpdateParameters replaces it with
	''' the live parameter array, so later validations check against the values the user edited.
	''' </summary>
	Dim m_parameters As IArray
	Dim m_metaDataFile As String = "SelectHMSProcess_geohms.xml"
	Dim m_helpContextID As Long = 60030018

	''' <summary>
	''' Full path of BrinoDor.xml in the application folder; it is set only when no project manager
	''' is attached to the current map.
	''' </summary>
	Dim m_geohmsConfigFileName As String
	''' <summary>
	''' Identifies the map's element in the configuration; it stays empty when the configuration is
	''' loaded from the installed file rather than taken from the map.
	''' </summary>
	Dim m_mapElementName As String

	''' <summary>
	''' Shared by ParameterInfo, UpdateParameters, Execute and SelectHMSProcessWk for layer and
	''' configuration lookups; ParameterInfo and Execute each resolve it again.
	''' </summary>
	Private m_apProgMgr As ApProgworkMgr
	Private m_configNodeName As String


	'Define Parameter Index
	Private m_subbasinIndex As Integer
	''' <summary>
	''' These positions are assigned in ParameterInfo in the order the parameters are added:
	''' subbasin 0, river 1, loss 2, transform 3, baseflow 4, route 5. Reordering the Add calls
	''' there without updating these values would make Execute read the wrong parameter.
	''' </summary>
	Private m_riverIndex As Integer
	Private m_riverRouteMethodIndex As Integer
	Private m_subbasinLossMethodIndex As Integer
	Private m_subbasinTransformMethodIndex As Integer
	Private m_subbasinBaseflowMethodIndex As Integer

	Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
		Get
			Return "SelectHMSProcesses"
		End Get
	End Property

	Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
		Get
			Return "Select HMS Processes"
		End Get
	End Property

	Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
		Get
			Dim gpFunName As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
			' The factory resolves the function by the same string that Name returns, so the two
			' must stay identical.
			FullName = gpFunName.GetFunctionName("SelectHMSProcesses")
		End Get
	End Property

	Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
		Return Nothing
	End Function

	Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
		Get
			' The Long field is narrowed implicitly to the Integer this property returns.
			HelpContext = m_helpContextID
		End Get
	End Property

	Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
		Get
			HelpFile = "arc_hydro_toolbox.chm"
		End Get
	End Property

	Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
		Return True
	End Function

	Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
		Get
			MetadataFile = m_metaDataFile
		End Get
	End Property

	Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
		Get
			' Returning Nothing leaves the framework to show its standard tool dialog.
			DialogCLSID = Nothing
		End Get
	End Property

	Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
		Get
			Try
				' GPUtilities is created once and kept for the object's lifetime.
				If m_gpUtilities Is Nothing Then
					m_gpUtilities = New GPUtilities
				End If

				' Reuse the project manager attached to the current map if there is one. Otherwise
				' load the installed BrinoDor.xml, take the config node name from it, and use an
				' empty map element name.
				m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
				If (m_apProgMgr Is Nothing) Then
					m_apProgMgr = New ApProgworkMgr
					m_geohmsConfigFileName = ApConfig.AppPath() & "BrinoDor.xml"
					m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
					m_mapElementName = ""
				Else
					' The element name is looked up from the current document's active map, so
					' later layer lookups resolve against that map's configuration entry.
					m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
				End If

				Dim outParams As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
				Dim basinPolygon As ApLayer
				Dim param As IGPParameterEdit3 = New GPParameter
				Dim gpParam As IGPParameterEdit3 = New GPParameter
				Dim dFieldname As String = ""

				' Looks up the layer configured under the tag "Subbasin" and wraps it as a
				' parameter named in_subbasin_features; being added first, it sits at position 0.
				basinPolygon = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "Subbasin", dFieldname, True, ApLayer.ApLayerType.ApFeatureLayer, esriGeometryType.esriGeometryPoint)
				param = ApConfigGP.GetGPParameterFromApLayer("", basinPolygon, "in_subbasin_features")
				outParams.Add(param)
				m_subbasinIndex = 0

				' The same lookup for the "River" tag, added second, so it sits at position 1.
				basinPolygon = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "River", dFieldname, True, ApLayer.ApLayerType.ApFeatureLayer, esriGeometryType.esriGeometryPoint)
				param = ApConfigGP.GetGPParameterFromApLayer("", basinPolygon, "in_river_features")
				outParams.Add(param)
				m_riverIndex = 1

				' Takes the tag names of the tables listed under LossMethods in the
				' PrepareDataForModelExport configuration. For example, two tables tagged A and B
				' produce the choice list A, B, "[Current Method]", "None".
				Dim modelNode As XmlNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "PrepareDataForModelExport", "ModelTables/ApLayers[@TagName='LossMethods']")
				Dim methodTables As ApLayers = m_apProgMgr.GetApLayers(modelNode)
				Dim tmpTable As ApLayer
				Dim lossList As ArrayList = New ArrayList
				For Each tmpTable In methodTables.Values
					lossList.Add(tmpTable.TagName)
				Next
				' SelectHMSProcessWk reads these two sentinels: "[Current Method]" leaves the
				' field unchanged and "None" writes a null. "[Current Method]" is also the default
				' passed below.
				lossList.Add("[Current Method]")
				lossList.Add("None")
				' ToArray with a type returns a plain Array, which is converted implicitly to a
				' String array here.
				Dim vals As String() = lossList.ToArray(GetType(String))

				Dim lossDomain As IGPDomain = ApConfigGP.ReturnStringDomain(vals)
				param = ApConfigGP.GetGPParameterStringDomain(lossDomain, "[Current Method]", "loss_method", "Subbasin - Loss Method")
				outParams.Add(param)
				m_subbasinLossMethodIndex = 2

				' Repeats the loss-method pattern for TransformMethods, reusing the same list
				' variable after replacing it with a fresh ArrayList.
				modelNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "PrepareDataForModelExport", "ModelTables/ApLayers[@TagName='TransformMethods']")
				methodTables = m_apProgMgr.GetApLayers(modelNode)
				lossList = New ArrayList
				For Each tmpTable In methodTables.Values
					lossList.Add(tmpTable.TagName)
				Next
				lossList.Add("[Current Method]")
				lossList.Add("None")
				Dim vals2 As String() = lossList.ToArray(GetType(String))

				lossDomain = ApConfigGP.ReturnStringDomain(vals2)
				param = ApConfigGP.GetGPParameterStringDomain(lossDomain, "[Current Method]", "transform_method", "Subbasin - Transform Method")
				outParams.Add(param)
				m_subbasinTransformMethodIndex = 3

				' The same pattern for BaseflowMethods, producing the fourth parameter at position
				' 4.
				modelNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "PrepareDataForModelExport", "ModelTables/ApLayers[@TagName='BaseflowMethods']")
				methodTables = m_apProgMgr.GetApLayers(modelNode)
				lossList = New ArrayList
				For Each tmpTable In methodTables.Values
					lossList.Add(tmpTable.TagName)
				Next
				lossList.Add("[Current Method]")
				lossList.Add("None")
				Dim vals0 As String() = lossList.ToArray(GetType(String))

				lossDomain = ApConfigGP.ReturnStringDomain(vals0)
				param = ApConfigGP.GetGPParameterStringDomain(lossDomain, "[Current Method]", "baseflow_method", "Subbasin - Baseflow Method")
				outParams.Add(param)
				m_subbasinBaseflowMethodIndex = 4

				' The same pattern for RouteMethods; this list feeds the river parameter at
				' position 5.
				modelNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "PrepareDataForModelExport", "ModelTables/ApLayers[@TagName='RouteMethods']")
				methodTables = m_apProgMgr.GetApLayers(modelNode)
				lossList = New ArrayList
				For Each tmpTable In methodTables.Values
					lossList.Add(tmpTable.TagName)
				Next
				lossList.Add("[Current Method]")
				lossList.Add("None")
				Dim vals3 As String() = lossList.ToArray(GetType(String))
				lossDomain = ApConfigGP.ReturnStringDomain(vals3)
				param = ApConfigGP.GetGPParameterStringDomain(lossDomain, "[Current Method]", "route_method", "River - Route Method")
				outParams.Add(param)
				m_riverRouteMethodIndex = 5

				Return outParams
			Catch ex As Exception
				ApConfig.Write2Log(ex.ToString)
			Finally
				' Forcing a collection and waiting for finalizers releases the COM wrappers
				' created while the parameters were built.
				GC.Collect()
				GC.WaitForPendingFinalizers()
			End Try
		End Get
	End Property

	Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
		Try
			' The first validation pulls the parameter definitions, which also sets the indices
			' and project manager that UpdateParameters relies on.
			If m_parameters Is Nothing Then m_parameters = ParameterInfo
			' UpdateParameters runs before InternalValidate so that field information attached to
			' the layer parameters is present when the values are checked.
			If updateValues Then UpdateParameters(paramvalues, envMgr)
			' After UpdateParameters, m_parameters and paramvalues refer to the same array.
			Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
			UpdateMessages(paramvalues, envMgr, messages)

			Return messages
		Catch ex As Exception
			ApConfig.Write2Log(ex.ToString)
			Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
			' Any exception becomes a single error message with code 2 in place of the framework's
			' validation messages.
			errMessages.AddError(2, ex.Message)
			Return errMessages
		End Try
	End Function

	''' <summary>
	''' Builds a template of the fields each layer is expected to carry, then, for each layer
	''' parameter that has a value, passes the template and the configured layer to
	''' UpdateGPParameterWithFields.
	''' </summary>
	Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
		Try
			m_parameters = paramvalues

			Dim hmsLayers As ApLayers
			Dim hmsLayer As ApLayer
			Dim hmsFields As ApFields
			Dim hmsField As ApField
			hmsLayers = New ApLayers
			' The Subbasin template lists LOSSMET, TRANSMET and BASEMET, each created with
			' ApFieldMustExist.False.
			hmsLayer = hmsLayers.Create("Subbasin")
			hmsFields = hmsLayer.Fields
			'LOSSMET
			hmsField = hmsFields.Create("LOSSMET", ApField.ApFieldMustExist.False)
			hmsFields.Add(hmsField, hmsField.TagName)
			'TRANSMET
			hmsField = hmsFields.Create("TRANSMET", ApField.ApFieldMustExist.False)
			hmsFields.Add(hmsField, hmsField.TagName)
			'BASEMET
			hmsField = hmsFields.Create("BASEMET", ApField.ApFieldMustExist.False)
			hmsFields.Add(hmsField, hmsField.TagName)

			hmsLayers.Add(hmsLayer, hmsLayer.TagName)

			Dim param As IGPParameter
			Dim gpValue As IGPValue
			param = paramvalues.Element(m_subbasinIndex)
			gpValue = m_gpUtilities.UnpackGPValue(param)

			Dim tmpApLayer As ApLayer
			' An empty layer parameter is skipped, so nothing is attached until the user picks a
			' layer.
			If Not gpValue.IsEmpty Then

				' The configured layer for the same tag supplies the field mapping used alongside
				' the template.
				tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, hmsLayer.TagName, "")
				ApConfigGP.UpdateGPParameterWithFields(param, hmsLayer, tmpApLayer)
			End If

			'Define River
			hmsLayer = hmsLayers.Create("River")
			' The River template carries only ROUTEMET, matching the single river field
			' SelectHMSProcessWk writes.
			hmsFields = hmsLayer.Fields
			'ROUTEMET
			hmsField = hmsFields.Create("ROUTEMET", ApField.ApFieldMustExist.False)
			hmsFields.Add(hmsField, hmsField.TagName)

			hmsLayers.Add(hmsLayer, hmsLayer.TagName)
			param = paramvalues.Element(m_riverIndex)
			gpValue = m_gpUtilities.UnpackGPValue(param)

			If Not gpValue.IsEmpty Then

				tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, hmsLayer.TagName, "")
				ApConfigGP.UpdateGPParameterWithFields(param, hmsLayer, tmpApLayer)
			End If

		Catch ex As Exception
			' Errors here are only logged, so Validate still goes on to InternalValidate.
			ApConfig.Write2Log(ex.ToString)
		End Try

	End Sub

	Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
		Try
			Dim m_message As IGPMessage = CType(Messages, IGPMessage)
			' Adds no messages of its own; a cast failure is caught and logged, so Validate still
			' returns the framework's messages.
			If m_message.IsError Then Return
		Catch ex As Exception
			ApConfig.Write2Log(ex.ToString)
		End Try
	End Sub

	Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
		Try
            ' Repeats the project-manager resolution from ParameterInfo, so the run uses the
            ' manager and map element current at execution time.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_geohmsConfigFileName = ApConfig.AppPath() & "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim debug As Integer = ApConfigBasic.ProgDebugLevel
            Dim exMessage As String
            Dim param As IGPParameter
            Dim gpValue As IGPValue
            ' Maps each layer tag to the value the user supplied; GetApLayersByGPValueCollection
            ' pairs these values with the templates in hmsLayers.
            Dim fieldValuesHT As Hashtable = New Hashtable

            Dim hmsLayers As ApLayers
            hmsLayers = New ApLayers

            param = paramvalues.Element(m_subbasinIndex)
            gpValue = m_gpUtilities.UnpackGPValue(param)

            Dim hmsLayer As ApLayer
            Dim hmsFields As ApFields
            Dim hmsField As ApField
            ' This template must list every field tag that SelectHMSProcessWk later looks up, or
            ' its GetApFieldByTagName calls would find nothing.
            hmsLayer = hmsLayers.Create("Subbasin")
            hmsFields = hmsLayer.Fields
            'LOSSMET
            hmsField = hmsFields.Create("LOSSMET", ApField.ApFieldMustExist.False)
            hmsFields.Add(hmsField, hmsField.TagName)
            'TRANSMET
            hmsField = hmsFields.Create("TRANSMET", ApField.ApFieldMustExist.False)
            hmsFields.Add(hmsField, hmsField.TagName)
            'BASEMET
            hmsField = hmsFields.Create("BASEMET", ApField.ApFieldMustExist.False)
            hmsFields.Add(hmsField, hmsField.TagName)

            hmsLayers.Add(hmsLayer, hmsLayer.TagName)
            fieldValuesHT.Add(hmsLayer.TagName, gpValue)

            param = paramvalues.Element(m_riverIndex)
            gpValue = m_gpUtilities.UnpackGPValue(param)

            hmsLayer = hmsLayers.Create("River")
            hmsFields = hmsLayer.Fields
            'ROUTEMET
            hmsField = hmsFields.Create("ROUTEMET", ApField.ApFieldMustExist.False)
            hmsFields.Add(hmsField, hmsField.TagName)

            hmsLayers.Add(hmsLayer, hmsLayer.TagName)
            fieldValuesHT.Add(hmsLayer.TagName, gpValue)

            param = paramvalues.Element(m_subbasinLossMethodIndex)
            gpValue = m_gpUtilities.UnpackGPValue(param)
            ' GetAsText returns the chosen domain string as shown, for example "[Current Method]"
            ' or "None".
            Dim lossMethod As String = gpValue.GetAsText

            param = paramvalues.Element(m_subbasinTransformMethodIndex)
            gpValue = m_gpUtilities.UnpackGPValue(param)
            Dim transformMethod As String = gpValue.GetAsText

            param = paramvalues.Element(m_subbasinBaseflowMethodIndex)
            gpValue = m_gpUtilities.UnpackGPValue(param)
            Dim baseflowMethod As String = gpValue.GetAsText

            param = paramvalues.Element(m_riverRouteMethodIndex)
            gpValue = m_gpUtilities.UnpackGPValue(param)
            Dim routeMethod As String = gpValue.GetAsText

            exMessage = ""

            ' Failures in resolving the layers come back as text in exMessage rather than as an
            ' exception; a non-empty text stops the run before any feature is edited.
            Dim outLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, _
             m_configNodeName, _
             m_mapElementName, _
             hmsLayers, _
             fieldValuesHT, _
             exMessage)
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If

            ' Baseflow comes before transform here to match the parameter order of
            ' SelectHMSProcessWk.
            SelectHMSProcessWk(outLayers, _
             lossMethod, _
             baseflowMethod, _
             transformMethod, _
             routeMethod, _
             ApConfigBasic.ProgDebugLevel, _
             trackcancel, _
             message, _
             exMessage)
            ' The returned string is ignored; only exMessage, which is set on cancellation or
            ' failure, decides whether an error is reported.
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' The full exception text, including the stack, goes to the tool's messages as well as
            ' the log.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' These members, ending in 1, carry no Implements clause; each one only forwards to the
    ''' matching interface member.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        ' Forwards unchanged, so the same index fields and project manager state apply.
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer
        Get
            Return HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Return HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Return IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            Return MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Return Name
        End Get
    End Property

	Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
		' Forwards to Validate, including its lazy call to ParameterInfo.
		Return Validate(paramvalues, updateValues, envMgr)
	End Function

	''' <summary>
	''' Runs two passes, first over subbasins and then over rivers. In each pass it opens an edit
	''' session, writes the chosen methods into every feature in the selection, restarts the session
	''' every 5000 features and reports progress. It returns a success text, or else the same text
	''' it puts in exMessage when the user cancels or an error occurs.
	''' </summary>
	Public Function SelectHMSProcessWk(ByVal apLayers As ApLayers, ByVal lossMethod As String, ByVal baseflowMethod As String, ByVal transformMethod As String, ByVal routeMethod As String, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        ' A separate GPUtilities instance owns the edit sessions opened below.
        Dim gpUtilities As IGPUtilities2 = New GPUtilities
        Dim pFeature As IFeature
        Dim pBasinCursor As IFeatureCursor = Nothing
        Dim pRiverCursor As IFeatureCursor = Nothing

        Try
            Dim appLayer As ApLayer
            Dim riverAppLayer As ApLayer

            'Updating fields in the subbasin layer
            appLayer = apLayers.GetApLayerByTagName("Subbasin")
            Dim subbasinLayer As IFeatureLayer = CType(appLayer.pLayer, IFeatureLayer)
            Dim subbasinFeatureClass As IFeatureClass = subbasinLayer.FeatureClass
            ' Resolves each ApField's position against the actual feature class, which is what
            ' makes the index values read below valid.
            appLayer.Fields.UpdateFieldsIndex(subbasinFeatureClass)

            'Updating fields in the river layer
            riverAppLayer = apLayers.GetApLayerByTagName("River")
            Dim riverLayer As IFeatureLayer = CType(riverAppLayer.pLayer, IFeatureLayer)
            Dim riverFeatureClass As IFeatureClass = riverLayer.FeatureClass
            riverAppLayer.Fields.UpdateFieldsIndex(riverFeatureClass)

            'LOSSMET
            Dim lossmetField As Long = appLayer.Fields.GetApFieldByTagName("LOSSMET").index
            'TRANSMET
            Dim transmetField As Long = appLayer.Fields.GetApFieldByTagName("TRANSMET").index
            'BASEMET
            Dim basemetField As Long = appLayer.Fields.GetApFieldByTagName("BASEMET").index

            'ROUTEMET
            Dim routemetField As Long = riverAppLayer.Fields.GetApFieldByTagName("ROUTEMET").index

            Dim pColumnLoss As IField = subbasinFeatureClass.Fields.Field(lossmetField)
            Dim pCodedValueDomainLoss As ICodedValueDomain = CType(pColumnLoss.Domain, ICodedValueDomain)
            pColumnLoss = subbasinFeatureClass.Fields.Field(transmetField)
            Dim pCodedValueDomainTrans As ICodedValueDomain = CType(pColumnLoss.Domain, ICodedValueDomain)
            pColumnLoss = subbasinFeatureClass.Fields.Field(basemetField)
            Dim pCodedValueDomainBase As ICodedValueDomain = CType(pColumnLoss.Domain, ICodedValueDomain)
            pColumnLoss = riverFeatureClass.Fields.Field(routemetField)
            Dim pCodedValueDomainRoute As ICodedValueDomain = CType(pColumnLoss.Domain, ICodedValueDomain)
            ' The layer's current selection decides which subbasins are edited. With 3 of 120
            ' features selected, only those 3 change.
            Dim pFeatureSelection As IFeatureSelection = CType(subbasinLayer, IFeatureSelection)
            Dim pSelectionSet As ISelectionSet = pFeatureSelection.SelectionSet
            Dim selectionCount As Long = pSelectionSet.Count
            If selectionCount = 0 Then
                ' With nothing selected, a selection of every feature in the class is made
                ' instead, so all 120 would change.
                pSelectionSet = subbasinFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            selectionCount = pSelectionSet.Count

            ' The cursor comes back through the ByRef argument; passing False for recycling gives
            ' a distinct feature object on each NextFeature call.
            pSelectionSet.Search(Nothing, False, pBasinCursor)
            pFeature = pBasinCursor.NextFeature

            ' The edit session must be open before the first Store call in the loop.
            gpUtilities.SetupEditSession(subbasinFeatureClass)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '''''''''''''Setup trackcancel Progressor''''''''''''''''''''''''''''
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim pStepPro As IStepProgressor
            ' The cancel tracker doubles as a step progressor whose range is the number of
            ' features to edit, advanced by one for each feature.
            If Not trackcancel Is Nothing Then
                pStepPro = trackcancel
                pStepPro.MinRange = 0
                pStepPro.MaxRange = selectionCount
                pStepPro.StepValue = 1
                pStepPro.Message = "Assigning HMS process to subbasin.."
                pStepPro.Position = 0
                pStepPro.Show()
            End If
            messages.AddMessage("Assigning HMS process to subbasin..")

            Dim featureCount As Long = 0
            Do Until pFeature Is Nothing

                If Not trackcancel Is Nothing Then
                    ' On cancellation the progressor is hidden and the session is closed with
                    ' False. The cancel text is returned and also placed in exMessage, which
                    ' Execute reports as an error.
                    If trackcancel.Continue = False Then
                        If Not pStepPro Is Nothing Then pStepPro.Hide()
                        gpUtilities.CleanupEditSession(False)
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If

                ' "[Current Method]" is compared exactly and leaves the field untouched. "None" is
                ' compared trimmed and upper-cased, so " none " also writes a null. Any other text
                ' is written as given.
                If lossMethod <> "[Current Method]" Then
                    If Trim(UCase(lossMethod)) <> "NONE" Then
                        pFeature.Value(lossmetField) = lossMethod
                    Else
                        pFeature.Value(lossmetField) = DBNull.Value
                    End If
                End If

                If transformMethod <> "[Current Method]" Then
                    If Trim(UCase(transformMethod)) <> "NONE" Then
                        pFeature.Value(transmetField) = transformMethod
                    Else
                        pFeature.Value(transmetField) = DBNull.Value
                    End If
                End If

                If baseflowMethod <> "[Current Method]" Then
                    If Trim(UCase(baseflowMethod)) <> "NONE" Then
                        pFeature.Value(basemetField) = baseflowMethod
                    Else
                        pFeature.Value(basemetField) = DBNull.Value
                    End If
                End If

                pFeature.Store()
                featureCount = featureCount + 1
                ' Every 5000 stored features the session is closed and reopened. With 12,000
                ' features it restarts after 5,000 and 10,000, and the last 2,000 are closed by
                ' the cleanup after the loop.
                If featureCount = 5000 Then
                    gpUtilities.CleanupEditSession(False)
                    gpUtilities.SetupEditSession(subbasinFeatureClass)
                    featureCount = 0
                End If

                If Not pStepPro Is Nothing Then
                    pStepPro.Step()
                End If

                pFeature = pBasinCursor.NextFeature
            Loop
            ' Setting the cursor to Nothing after release keeps the Finally block from releasing
            ' it a second time.
            If Not pBasinCursor Is Nothing Then
                Marshal.ReleaseComObject(pBasinCursor)
                pBasinCursor = Nothing
            End If

            If Not pStepPro Is Nothing Then
                pStepPro.Hide()
            End If
            gpUtilities.CleanupEditSession(False)

            ' The river pass repeats the subbasin logic with the river layer's selection and the
            ' ROUTEMET field only.
            pFeatureSelection = CType(riverLayer, IFeatureSelection)
            pSelectionSet = pFeatureSelection.SelectionSet
            selectionCount = pSelectionSet.Count
            If selectionCount = 0 Then
                pSelectionSet = riverFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            selectionCount = pSelectionSet.Count
            pSelectionSet.Search(Nothing, False, pRiverCursor)

            pFeature = pRiverCursor.NextFeature
            gpUtilities.SetupEditSession(riverFeatureClass)

            If Not trackcancel Is Nothing Then
                pStepPro = trackcancel
                pStepPro.MinRange = 0
                pStepPro.MaxRange = selectionCount
                pStepPro.StepValue = 1
                pStepPro.Message = "Assigning HMS process to river.."
                pStepPro.Position = 0
                pStepPro.Show()
            End If
            messages.AddMessage("Assigning HMS process to river..")

            featureCount = 0
            Do Until pFeature Is Nothing

                If Not trackcancel Is Nothing Then
                    If trackcancel.Continue = False Then
                        If Not pStepPro Is Nothing Then pStepPro.Hide()
                        gpUtilities.CleanupEditSession(False)
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If

                ' The same sentinel rules as the subbasin fields apply to the route method.
                If routeMethod <> "[Current Method]" Then
                    If Trim(UCase(routeMethod)) <> "NONE" Then
                        pFeature.Value(routemetField) = routeMethod
                    Else
                        pFeature.Value(routemetField) = DBNull.Value
                    End If
                End If

                pFeature.Store()
                featureCount = featureCount + 1
                If featureCount = 5000 Then
                    gpUtilities.CleanupEditSession(False)
                    gpUtilities.SetupEditSession(riverFeatureClass)
                    featureCount = 0
                End If

                If Not pStepPro Is Nothing Then
                    pStepPro.Step()
                End If

                pFeature = pRiverCursor.NextFeature
            Loop
            If Not pRiverCursor Is Nothing Then
                Marshal.ReleaseComObject(pRiverCursor)
                pRiverCursor = Nothing
            End If

            If Not pStepPro Is Nothing Then
                pStepPro.Hide()
            End If

            gpUtilities.CleanupEditSession(False)

            Dim subNode As XmlNode

            ''Update configuration files
            subNode = m_apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, _
               "SubbasinParams", _
               "LossMethods/LossMethod[@TagName='" & lossMethod & "']")
            If Not subNode Is Nothing Then
                subNode.Attributes.GetNamedItem("Current").InnerXml = "True"
            End If
            subNode = ApConfigWork.apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, _
             "SubbasinParams", _
             "LossMethods/LossMethod[@TagName='" & lossMethod & "']")
            If Not subNode Is Nothing Then
                subNode.Attributes.GetNamedItem("Current").InnerXml = "True"
            End If

            ' The same marking is applied to the transform-method node, again in both
            ' configurations.
            subNode = m_apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, _
              "SubbasinParams", _
              "TransformMethods/TransformMethod[@TagName='" & transformMethod & "']")
            If Not subNode Is Nothing Then
                subNode.Attributes.GetNamedItem("Current").InnerXml = "True"
            End If
            subNode = ApConfigWork.apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, _
             "SubbasinParams", _
             "TransformMethods/TransformMethod[@TagName='" & transformMethod & "']")
            If Not subNode Is Nothing Then
                subNode.Attributes.GetNamedItem("Current").InnerXml = "True"
            End If

            Return "Selecting HMS processes completed successfully!"

        Catch ex As Exception
            ' On failure the edit session is closed with True, and the exception text is both
            ' returned and placed in exMessage for Execute to report.
            gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString()
            Return exMessage
        Finally
            ' Releases any cursor still held when the method leaves early through cancellation or
            ' an exception; cursors already released after their loops are Nothing by then.
            If Not pBasinCursor Is Nothing Then
                Marshal.ReleaseComObject(pBasinCursor)
                pBasinCursor = Nothing
            End If
            If Not pRiverCursor Is Nothing Then
                Marshal.ReleaseComObject(pRiverCursor)
                pRiverCursor = Nothing
            End If
			End Try
		End Function

End Class
