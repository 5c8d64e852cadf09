' Implements a geoprocessing tool that runs the Arc Hydro longest flow path operation on a
' drainage area feature class and a flow direction raster, writing line features to an output
' feature class. ParameterInfo loads the configuration manager, builds the three parameter
' definitions and records each one's position in index fields. UpdateParameters and Execute later
' use those fields to read values out of the parameter array. Validate builds the definitions on
' first use, lets UpdateParameters fill in the output schema, then runs the framework's internal
' validation. Execute checks the license, validates again, matches each value to a configured
' layer by tag name, runs the operation and can add the result to the map.
Imports System
Imports System.Runtime.InteropServices
Imports System.IO

Imports System.Windows.Forms

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Public Class AHLongestFlowPath
       Implements IGPFunction2

#Region "member variables"

       ''' <summary>
       ''' Used only in Execute, to read whether the geoprocessing settings allow outputs to be
       ''' added to the map.
       ''' </summary>
       Private m_geoProcessor As GeoProcessor = New GeoProcessorClass()
       ''' <summary>
       ''' Created lazily in ParameterInfo. Validate reaches it through ParameterInfo, but
       ''' UpdateParameters and Execute assume it has already been created.
       ''' </summary>
       Private m_gpUtilities As IGPUtilities2 'GP utility function
       ''' <summary>
       ''' Starts as the definitions built by ParameterInfo, then UpdateParameters replaces it with
       ''' the current values. Execute validates against whichever array it holds at that point.
       ''' </summary>
       Private m_parameters As IArray 'GP function parameters
       Private m_metaDataFile As String = "LongestFlowPath_archydro.xml" 'meta data file name

       ''' <summary>
       ''' Stored as Long but narrowed to Integer by HelpContext; the value fits in an Integer.
       ''' </summary>
       Private m_helpContextID As Long = 60100010

       Private m_ahdName As String
       Private m_ahProjName As String
       Private m_apProgMgr As ApProgworkMgr
       ''' <summary>
       ''' Passed to every configuration lookup. When no manager is found in the map, it is replaced
       ''' with the node name returned by LoadXml.
       ''' </summary>
       Private m_configNodeName As String

       ''' <summary>
       ''' These positions are set in ParameterInfo as 0, 1 and 2, in the order the parameters are
       ''' added. Every Element call depends on that order staying the same.
       ''' </summary>
       Private m_drainageAreaIndex As Integer
       Private m_flowDirIndex As Integer
       Private m_longestFlowPathIndex As Integer

#End Region

#Region "IGPFunction2 Members"

       ReadOnly Property Name() As String Implements IGPFunction2.Name
		Get
			Return "LongestFlowPath"
		End Get
	End Property

	ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
           Get
               Return "Longest Flow Path"
		End Get
	End Property
       Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
           Return Nothing
       End Function

       ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
           Get
               ' Asks the tool's function factory for its name object, using the same string that
               ' Name returns.
               Dim pFact As IGPFunctionFactory = New AHGPFunctionFactory()
               Return pFact.GetFunctionName("LongestFlowPath")

           End Get
       End Property
       ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
           Get
               Return CType(m_helpContextID, Integer)
           End Get
       End Property
	ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
		Get
               Return "arc_hydro_toolbox.chm"
		End Get
	End Property
	''' <summary>
	''' Always reports licensed; the Spatial Analyst license is checked only when Execute runs.
	''' </summary>
	Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
		Return True
	End Function

	ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
		Get
			Return m_metaDataFile
		End Get
	End Property
	ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
		Get
			Return Nothing
		End Get
	End Property
       ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
           Get
               Try
                   If m_gpUtilities Is Nothing Then
                       m_gpUtilities = New GPUtilitiesClass()
                   End If

                   ' Prefers a manager already attached to the current map. Otherwise it loads
                   ' ArcHydroTools.xml from the application path, and in that case m_ahProjName is
                   ' left unchanged.
                   m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                   If m_apProgMgr Is Nothing Then
                       m_apProgMgr = New ApProgworkMgr
                       m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                       m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                   Else
                       m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                   End If

                   Dim [paramArray] As New ESRI.ArcGIS.esriSystem.Array
                   Dim gpParam As IGPParameterEdit3
                   Dim gpValueTable As IGPParameter
                   Dim apLayer As ApLayer
                   Dim apName As String

                   'drainage area
                   gpParam = New GPParameterClass
                   gpValueTable = New GPParameterClass
                   ' Looks up the configured layer for each tag. Only the output parameter below
                   ' receives apName; the inputs are built with an empty string in its place.
                   apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageArea", apName, True)
                   gpParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_drainage_area_features")
                   [paramArray].Add(gpParam)
                   ' Must equal this parameter's position in paramArray after the Add above.
                   m_drainageAreaIndex = 0

                   apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", apName, True)
                   gpParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_flow_direction_raster")
                   [paramArray].Add(gpParam)
                   m_flowDirIndex = 1

                   'longestflowpath
                   apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPath", apName, True)
                   ' The only parameter marked as output, so the framework treats the longest flow
                   ' path feature class as the product of the tool.
                   gpParam = ApConfigGP.GetGPParameterFromApLayer(apName, apLayer, "out_longestflowpath_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                   [paramArray].Add(gpParam)
                   m_longestFlowPathIndex = 2

                   Return [paramArray]
               Catch ex As Exception
                   ApConfig.Write2Log(ex.ToString)
                   ' Rethrows after logging, so a failure while building parameters reaches the
                   ' caller instead of returning a partial array.
                   Throw
               Finally
                   ' These collection calls run on success and failure alike.
                   GC.Collect()
                   GC.WaitForPendingFinalizers()
               End Try
           End Get
       End Property
       Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
           Try
               ' The first call builds the definitions, which also creates m_gpUtilities before it
               ' is used below.
               If m_parameters Is Nothing Then
                   m_parameters = ParameterInfo
               End If
               ' Runs before internal validation so the output parameter already carries its field
               ' schema and output properties when it is checked.
               If updateValues = True Then
                   UpdateParameters(paramvalues, envMgr)
               End If

               Dim intermediateMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

               UpdateMessages(paramvalues, envMgr, intermediateMessages)

               Return intermediateMessages
           Catch ex As Exception
               ApConfig.Write2Log(ex.ToString)
               Dim errMsgs As IGPMessages = New GPMessagesClass
               ' Any exception becomes a single error message with code 2 instead of propagating
               ' out of validation.
               errMsgs.AddError(2, ex.Message)
               Return errMsgs
           End Try
       End Function
	Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
           Try
               ' From here on, m_parameters holds the values being edited, not the original
               ' definitions.
               m_parameters = paramvalues

               Dim drainageGPParameterArea As IGPParameter
               Dim drainageGPValueArea As IGPValue
               Dim longestFlowPathGPParameter As IGPParameter
               Dim longestFlowPathGPValue As IGPValue

               Dim apLayers As New ApLayers
               Dim apField As ApField

               'longestflowpath
               Dim lfpApLayer As ApLayer = apLayers.Create("LongestFlowPath", False)
               With lfpApLayer.Fields
                   apField = .Create("HYDROID", ApField.ApFieldMustExist.AlwaysExist)
                   .Add(apField, apField.TagName)

                   apField = .Create("DRAINID", ApField.ApFieldMustExist.AlwaysExist)
                   .Add(apField, apField.TagName)
               End With
               apLayers.Add(lfpApLayer, lfpApLayer.TagName)
               longestFlowPathGPParameter = CType(paramvalues.Element(m_longestFlowPathIndex), IGPParameter)
               longestFlowPathGPValue = m_gpUtilities.UnpackGPValue(longestFlowPathGPParameter)
               ' Nothing is updated until an output is given. Configured fields are applied to it
               ' first, and output properties are copied from the drainage area only when that
               ' input is also set.
               If longestFlowPathGPValue.IsEmpty = False Then
                   lfpApLayer = apLayers.GetApLayerByTagName("LongestFlowPath")
                   Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, lfpApLayer.TagName, "", True)
                   ApConfigGP.UpdateGPParameterWithFields(longestFlowPathGPParameter, apLayer)
                   drainageGPParameterArea = CType(paramvalues.Element(m_drainageAreaIndex), IGPParameter)
                   drainageGPValueArea = m_gpUtilities.UnpackGPValue(drainageGPParameterArea)
                   If drainageGPValueArea.IsEmpty = False Then
                       ApConfigGP.UpdateOutputProperties(pEnvMgr, drainageGPValueArea, longestFlowPathGPValue)
                       m_gpUtilities.PackGPValue(longestFlowPathGPValue, longestFlowPathGPParameter)
                   End If
               End If

           Catch ex As Exception
               ' Exceptions are logged and swallowed, so validation goes on with whatever had been
               ' updated before the failure.
               ApConfig.Write2Log(ex.ToString)
           End Try
	End Sub
       Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
           Try
               ' Reads IsError through IGPMessage and stops early on error; otherwise nothing
               ' further is added to the messages.
               If CType(Messages, IGPMessage).IsError Then
                   Return
               End If

           Catch ex As Exception
               ApConfig.Write2Log(ex.ToString)
           End Try
	End Sub
       Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
           Dim pSpatRef As ISpatialReference
           Dim strErr As String
           Try
               'Check extension
               RasterHelper.CheckSpatialAnalystLicense(strErr)
               If strErr <> "" Then
                   message.AddError(2, strErr)
                   Exit Sub
               End If

               ' A non-updating validation pass. Any error-severity message stops the run before
               ' the configuration is loaded or data is touched.
               Dim errorCode As esriGPMessageSeverity = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity
               If errorCode = esriGPMessageSeverity.esriGPMessageSeverityError Then
                   message.AddError(2, "Parameter validation failed.")
                   Exit Sub
               End If


               ' Repeats the manager lookup from ParameterInfo, so the run uses the configuration
               ' of the map that is current at execution time.
               m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

               If m_apProgMgr Is Nothing Then
                   m_apProgMgr = New ApProgworkMgr
                   m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                   m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
               Else
                   m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
               End If

               ' Read again just before the operation runs, and that second reading is the value
               ' passed on.
               Dim debugLevel As Integer = ApConfigBasic.ProgDebugLevel
               Dim gpDrainAreaParam = CType(paramvalues.Element(m_drainageAreaIndex), IGPParameter)
               Dim gpDrainAreaValue = m_gpUtilities.UnpackGPValue(gpDrainAreaParam)

               Dim gpFlowDirParam = CType(paramvalues.Element(m_flowDirIndex), IGPParameter)
               Dim gpFlowDirValue = m_gpUtilities.UnpackGPValue(gpFlowDirParam)

               Dim gpLongestFlowPathParam = CType(paramvalues.Element(m_longestFlowPathIndex), IGPParameter)
               Dim gpLongestFlowPathValue = m_gpUtilities.UnpackGPValue(gpLongestFlowPathParam)

               '----------------------------------------------------------
               'Create input apLayers from configuration file
               Dim paramTable As New Hashtable
               Dim apLayers As New ApLayers
               Dim apLayer As ApLayer
               Dim apField As ApField

               'Drainageareasourc not layer
               apLayer = apLayers.Create("DrainageArea", True)
               With apLayer.Fields
                   apField = .Create("HYDROID", ApField.ApFieldMustExist.ShouldExist)
                   .Add(apField, apField.TagName)
               End With
               apLayers.Add(apLayer, apLayer.TagName)
               paramTable.Add(apLayer.TagName, gpDrainAreaValue)

               'FlowDirRaster
               apLayer = apLayers.Create("FlowDirGrid", True)
               apLayers.Add(apLayer, apLayer.TagName)
               paramTable.Add(apLayer.TagName, gpFlowDirValue)

               'longestflowpath
               apLayer = apLayers.Create("LongestFlowPath", False, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.DoNotCreate)
               With apLayer.Fields
                   apField = .Create("HYDROID", ApField.ApFieldMustExist.AlwaysExist)
                   .Add(apField, apField.TagName)

                   apField = .Create("DRAINID", ApField.ApFieldMustExist.AlwaysExist)
                   .Add(apField, apField.TagName)
               End With
               apLayers.Add(apLayer, apLayer.TagName)
               paramTable.Add(apLayer.TagName, gpLongestFlowPathValue)

               'Get A SpatialReference from the input layer.
               pSpatRef = CType(gpDrainAreaValue, IDEGeoDataset).SpatialReference

               'Get apLayers from parameter collection and update apLayers with real user inputs
               apLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, paramTable, strErr, pSpatRef)

               ' strErr is reused. A non-empty value after resolution means the inputs could not
               ' be matched to configured layers, so the run stops before processing.
               If strErr <> "" Then
                   message.AddError(2, strErr)
                   Exit Sub
               End If

               debugLevel = ApConfigBasic.ProgDebugLevel

               ' The operation reports progress through message, can be cancelled through
               ' trackcancel, and signals failure through strErr.
               ArcHydroOp.LongestFlowPath(apLayers, debugLevel, trackcancel, message, strErr)
               If strErr <> "" Then
                   message.AddError(2, strErr)
                   Exit Sub
               End If

               ' The output is added only when the framework allows map additions and the
               ' geoprocessor setting is on.
               If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                   apLayer = apLayers.GetApLayerByTagName("LongestFlowPath")

                   ' Rebuilds the output value from the feature class path that was actually
                   ' produced. It is then packed back into the parameter, so the reported output
                   ' matches the data written.
                   gpLongestFlowPathValue = m_gpUtilities.CreateParameterValue(apLayer.FullDataPathFC, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                   m_gpUtilities.PackGPValue(gpLongestFlowPathValue, gpLongestFlowPathParam)

                   m_gpUtilities.AddToMap(gpLongestFlowPathValue, apLayer.Name)
                   ' Sets the parameter text to the same path, so the displayed value shows the
                   ' real output location.
                   gpLongestFlowPathParam.Value.SetAsText(apLayer.FullDataPathFC)
               End If
           Catch ex As Exception
               ApConfig.Write2Log(ex.ToString)
               ' Reports the full exception text, including the stack trace, as an error with code
               ' 2.
               message.AddError(2, ex.ToString)
           Finally
               ' pSpatRef stays Nothing if the run ended before the spatial reference was read, so
               ' the COM release happens only when a reference was actually obtained.
               If Not pSpatRef Is Nothing Then
                   Marshal.ReleaseComObject(pSpatRef)
                   pSpatRef = Nothing
               End If
           End Try

           Return
       End Sub
#End Region

   End Class
