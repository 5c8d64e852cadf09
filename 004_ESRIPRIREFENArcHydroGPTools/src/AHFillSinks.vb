' Runs a geoprocessing tool that fills sinks in an input DEM and writes a HydroDEM raster, with an
' optional fill threshold and optional deranged polygons. ParameterInfo builds five parameters in
' a fixed order and records each one's position in the index fields, which Validate,
' UpdateParameters and Execute then use to read the parameter values. Validate fetches that
' parameter list on its first call, lets UpdateParameters change values, and then runs the
' framework's internal validation. Execute validates again and fills an empty DEM or HydroDEM from
' the project configuration. It then resolves the chosen datasets into ApLayers, calls
' ArcHydroOp.FillSinks and optionally adds the result to the map.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun

''' <summary>
''' One instance keeps state across calls: m_gpUtilities is created by ParameterInfo and used by
''' Validate and Execute, and m_iInitTool moves from its sentinel to 0 on the first UpdateParameters
''' call.
''' </summary>
Public Class AHFillSinks
   Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2


   Public Const ClassId As String = "085c7ee2-7a10-403c-8657-7f3817a014c5"
   Public Const InterfaceId As String = "e14d3cf9-17f0-4e13-822a-08b5c159ad6c"
   Public Const EventsId As String = "52bc0c31-81e3-4284-93ab-97dff0c17643"

   Private m_metaDataFile As String = "FillSinks_archydro.xml"
   ''' <summary>
   ''' Returned through HelpContext, which narrows this Long to an Integer.
   ''' </summary>
   Private m_helpContextID As Long = 60030008
   Private m_gpUtilities As IGPUtilities2
   Private m_parameters As IArray
   Private m_apProgMgr As ApProgworkMgr
   Private m_configNodeName As String
   Private m_ahdName As String
   Private m_ahProjName As String
   ''' <summary>
   ''' Only its OverwriteOutput and AddOutputsToMap settings are read, in Execute.
   ''' </summary>
   Private m_geoProcessor As GeoProcessor = New GeoProcessor
   ''' <summary>
   ''' Positions of the five parameters in the array ParameterInfo returns, assigned as each one is
   ''' added: DEM 0, HydroDEM 1, threshold 2, deranged polygons 3, IsSink flag 4.
   ''' </summary>
   Private m_demIndex As Integer
   Private m_hydroDEMIndex As Integer
   Private m_fillThresholdIndex As Integer
   Private m_derangedPolyIndex As Integer
   Private m_UseIsSinkIndex As Integer
   'Initialization tool index
   Private m_iInitTool As Integer = -9999
   ''' <summary>
   ''' Cache of the placeholder parameter array. It is filled and returned only while m_iInitTool is
   ''' not 0.
   ''' </summary>
   Private m_parametersInit As IArray

   Public ReadOnly Property [Name]() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
       Get
           Return "FillSinks"
       End Get
   End Property

   Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
       Get
           Return "Fill Sinks"
       End Get
   End Property

   Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
       Get
           ' The factory is looked up with the same string that Name returns, so the two must stay
           ' identical.
           Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
           Return CType(factory.GetFunctionName("FillSinks"), IName)
       End Get
   End Property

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

   ''' <summary>
   ''' Always reports a license; Execute checks the Spatial Analyst license itself before doing any
   ''' work.
   ''' </summary>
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

   Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
       Get
           ' If anything throws, the exception is logged and the getter returns Nothing. Validate
           ' would then keep a Nothing parameter list.
           Try
               'Initialize both tool validation arrays
               If m_gpUtilities Is Nothing Then
                   m_gpUtilities = New GPUtilitiesClass
               End If
               ' In configured mode, take the program manager from the current map. If there is
               ' none, load ArcHydroTools.xml from the application path, which yields the
               ' configuration node name. Otherwise derive the project name from the map element.
               If m_iInitTool = 0 Then
                   m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                   If m_apProgMgr Is Nothing Then
                       m_apProgMgr = New ApProgworkMgr()
                       m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                       m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                   Else
                       m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                   End If
               Else
                   ' In placeholder mode a second call returns the cached array instead of
                   ' building a new one.
                   If Not m_parametersInit Is Nothing Then
                       Return m_parametersInit
                   End If
               End If

               Dim pParams As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()

               'in put DEM 
               Dim pInParam As IGPParameterEdit3
               Dim pOutParam As IGPParameterEdit3
               pInParam = New GPParameterClass
               pOutParam = New GPParameterClass
               Dim apDEMLayer As ApLayer
               ' dataname is handed to GetApLayer for each tag and then passed on as it stands.
               ' The DEM parameter gets an empty name, while the HydroDEM and DerangedPoly
               ' parameters get dataname.
               Dim dataname As String
               If m_iInitTool = 0 Then
                   apDEMLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", dataname)
               Else
                   apDEMLayer = New ApLayer()
                   apDEMLayer.TagName = "DEM"
                   apDEMLayer.LayerType = ApLayer.ApLayerType.ArcHydroSchemaLayer
               End If

               pInParam = ApConfigGP.GetGPParameterFromApLayer("", apDEMLayer, "Input_DEM_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
               pParams.Add(pInParam)
               m_demIndex = 0

               'out HydroDEM
               If m_iInitTool = 0 Then
                   apDEMLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", dataname)
               Else
                   apDEMLayer = New ApLayer()
                   apDEMLayer.TagName = "HydroDEM"
                   apDEMLayer.LayerType = ApLayer.ApLayerType.ArcHydroSchemaLayer
               End If

               pOutParam = ApConfigGP.GetGPParameterFromApLayer(dataname, apDEMLayer, "Output_Hydro_DEM_Raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
               pParams.Add(pOutParam)
               m_hydroDEMIndex = 1

               ' fill threshold
               Dim fillThd As IGPNumericDomain
               ' The low limit is exclusive, so a threshold of 0 fails validation while 0.5
               ' passes. Leaving the parameter empty is allowed because it is optional.
               fillThd = New GPNumericDomainClass()
               fillThd.LowLimit = 0
               fillThd.LowLimitInclusive = False

               pInParam = New GPParameterClass
               With pInParam
                   .Name = "Fill_Threshold"
                   .DisplayName = "Fill Threshold"
                   .DataType = New GPDoubleType
                   .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                   .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                   .Domain = fillThd
               End With
               pParams.Add(pInParam)
               m_fillThresholdIndex = 2

               'in DerangedPoly instead of DrainagePoint
               Dim apDerangedPolyLayer As ApLayer
               If m_iInitTool = 0 Then
                   apDerangedPolyLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", dataname)
               Else
                   apDerangedPolyLayer = New ApLayer()
                   apDerangedPolyLayer.TagName = "DerangedPoly"
                   apDerangedPolyLayer.LayerType = ApLayer.ApLayerType.PolygonFeatureLayer
               End If

               pInParam = ApConfigGP.GetGPParameterFromApLayer(dataname, apDerangedPolyLayer, "Input_Deranged_Polygon_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, m_iInitTool)
               ' Clears whatever value the configured layer supplied, so the optional polygon
               ' input starts empty.
               pInParam.Value = Nothing ' no initial value posted to the model
               pParams.Add(pInParam)
               m_derangedPolyIndex = 3

               'Add Is_Sink option to the fill sinks process
               pInParam = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("ISSINK_YES", "ISSINK_NO"), False, "Use_IsSink_Field", "Use IsSink field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
               pInParam.AddDependency("Input_Deranged_Polygon_Feature_Class")
               pParams.Add(pInParam)
               m_UseIsSinkIndex = 4

               ' Only the placeholder build is cached; configured builds are rebuilt on every call
               ' so they reflect the current map.
               If m_iInitTool <> 0 Then
                   m_parametersInit = pParams
               End If
               Return pParams

           Catch ex As Exception
               ApConfig.Write2Log(ex.ToString)

           Finally

               ' Runs on success and on failure alike. It forces a collection and waits for
               ' finalizers so that unreachable objects, including COM wrappers created above, are
               ' finalized before the getter returns.
               GC.Collect() : GC.WaitForPendingFinalizers()

           End Try

       End Get
   End Property

   ''' <summary>
   ''' On any exception this logs it and returns a fresh message set with a single error holding the
   ''' exception text.
   ''' </summary>
   Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

       Try

           ' First time that it is executed
           If m_parameters Is Nothing Then
               ' m_parameters serves as the reference list for InternalValidate; UpdateParameters
               ' later replaces it with the live values.
               m_parameters = ParameterInfo
           End If

           If updateValues Then
               ' Runs before InternalValidate so that output properties derived from the DEM are
               ' validated together with the user's values.
               UpdateParameters(paramvalues, envMgr)
           End If


           ' m_gpUtilities is created in ParameterInfo.
           Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

           UpdateMessages(paramvalues, envMgr, gpMessages)

           Return gpMessages

       Catch ex As Exception
           ApConfig.Write2Log(ex.ToString)
           Dim errMessages As IGPMessages = New GPMessages
           errMessages.AddError(2, ex.ToString)
           Return errMessages
       End Try

   End Function

   Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

       Dim validateMessage As IGPMessages
       Dim fillFlag As Boolean = True
       Dim filllimit As Double
       Dim isSinkFlag As Boolean
       Dim outputName As String
       Dim errMsg As String
       Dim hasError As Boolean
       Dim pParam As IGPParameter
       Dim apLayer As ApLayer
       Dim gpValue As IGPValue
       Dim demFullPath As String

       Try

           ' The license check comes first; a non-empty errMsg aborts before any parameter is
           ' touched.
           RasterHelper.CheckSpatialAnalystLicense(errMsg)
           If errMsg <> "" Then
               message.AddError(2, errMsg)
               Exit Sub
           End If

           ' First validation pass, with no updates. Any error here also forces the second pass
           ' below, even if no value gets filled in.
           validateMessage = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

           If validateMessage.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
               'we check the DEM thing
               hasError = True
           End If

           ' Repeats the configuration lookup from ParameterInfo, because Execute needs the
           ' project and node names to resolve layers.
           m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

           If m_apProgMgr Is Nothing Then
               m_apProgMgr = New ApProgworkMgr()
               m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
               m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
           Else
               m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
           End If

           ' Message 0 is read as the DEM result and message 1 as the HydroDEM result, matching
           ' parameter order. An empty value is filled with the project's configured layer for
           ' that tag, then everything is validated again.
           If validateMessage.GetMessage(0).IsError AndAlso m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(m_demIndex), IGPParameter)).IsEmpty Then

               ' get the ApLayer out of the pParam
               pParam = paramvalues.Element(m_demIndex)
               m_gpUtilities.UnpackGPValue(pParam)
               apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", outputName)
               gpValue = ApConfigGP.GPValueFromApLayer(outputName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

               m_gpUtilities.PackGPValue(gpValue, pParam)
               hasError = True
           End If

           If validateMessage.GetMessage(1).IsError AndAlso m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(m_hydroDEMIndex), IGPParameter)).IsEmpty Then
               ' same here
               pParam = paramvalues.Element(m_hydroDEMIndex)
               m_gpUtilities.UnpackGPValue(pParam)
               apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", outputName)
               gpValue = ApConfigGP.GPValueFromApLayer(outputName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
               m_gpUtilities.PackGPValue(gpValue, pParam)
               hasError = True
           End If

           ' Second pass, run after default layers may have been packed into the empty parameters.
           If hasError = True Then
               validateMessage = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
           End If

           ' The flag is reset so that only errors still present after the second pass stop the
           ' run; errors on both rasters produce two messages.
           hasError = False
           If validateMessage.GetMessage(0).IsError Then
               hasError = True
               message.AddError(2, "Input_DEM_Raster not defined properly.")
           End If

           If validateMessage.GetMessage(1).IsError Then
               hasError = True
               message.AddError(2, "Input_Hydro_DEM_Raster not defined properly.")
           End If

           If hasError = True Then Exit Sub

           pParam = paramvalues.Element(m_demIndex)
           Dim pDemFullPath As IGPValue = m_gpUtilities.UnpackGPValue(pParam)


           Dim pOutput As IGPParameter = paramvalues.Element(m_hydroDEMIndex)
           Dim hydroDemFullPath As IGPValue = m_gpUtilities.UnpackGPValue(pOutput)

           pParam = paramvalues.Element(m_fillThresholdIndex)
           Dim pFillLimit As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

           ' fillFlag starts True, meaning fill every sink. Only a numeric threshold above 0
           ' switches it off and passes the limit on. For example, "2.5" gives filllimit 2.5 and
           ' fillFlag False, while an empty value keeps fillFlag True and filllimit 0.
           If Not pFillLimit Is Nothing Then
               If Not pFillLimit.IsEmpty Then

                   If IsNumeric(pFillLimit.GetAsText) Then
                       filllimit = CDbl(pFillLimit.GetAsText)
                       If filllimit > 0 Then fillFlag = False
                   End If

               End If
           End If

           pParam = paramvalues.Element(m_derangedPolyIndex)
           Dim pDerangedPoly As IGPValue = m_gpUtilities.UnpackGPValue(pParam)


           pParam = paramvalues.Element(m_UseIsSinkIndex)
           Dim pUseIsSink As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

           isSinkFlag = False
           If Not pUseIsSink Is Nothing Then
               If Not pUseIsSink.IsEmpty Then
                   ' Only the exact text "true" sets the flag; any other text leaves it False.
                   If pUseIsSink.GetAsText = "true" Then isSinkFlag = True
               End If
           End If

           ' The layer set and the hashtable are both keyed by tag name. They pair each ApLayer
           ' definition with the GP value the user chose, which GetApLayersByGPValueCollection
           ' resolves into actual datasets.
           Dim htLayerNames As New Hashtable
           Dim apLayers As New ApLayers()
           Dim apDemLayer As ApLayer = apLayers.Create("DEM", True)
           apLayers.Add(apDemLayer, apDemLayer.TagName)
           htLayerNames.Add(apDemLayer.TagName, pDemFullPath)

           ' HydroDEM is registered as a schema layer with CreateIfNotExist, unlike the DEM.
           apDemLayer = apLayers.Create("HydroDEM", False, ApLayer.ApLayerType.ArcHydroSchemaLayer, ApLayer.ApLayerCreation.CreateIfNotExist)
           apLayers.Add(apDemLayer, apDemLayer.TagName)
           htLayerNames.Add(apDemLayer.TagName, hydroDemFullPath)

           If Not pDerangedPoly Is Nothing Then
               If Not pDerangedPoly.IsEmpty Then

                   ' Deranged polygons are added only when a value was given. The ISSINK field is
                   ' added with CreateIfNotExist only when the IsSink flag is also on; with the
                   ' flag on but no polygons, the flag still reaches FillSinks.
                   apDemLayer = apLayers.Create("DerangedPoly", True)
                   If isSinkFlag Then
                       With apDemLayer.Fields
                           Dim tmpfield As ApField
                           tmpfield = .Create("ISSINK", ApField.ApFieldMustExist.CreateIfNotExist)
                           .Add(tmpfield, tmpfield.TagName)
                       End With
                   End If
                   apLayers.Add(apDemLayer, apDemLayer.TagName)
                   htLayerNames.Add(apDemLayer.TagName, pDerangedPoly)
               End If
           End If

           Dim upApLayers As ApLayers
           ' A non-empty errMsg from resolution stops the run before any output is deleted or
           ' written.
           upApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, htLayerNames, errMsg)

           If errMsg <> "" Then
               message.AddError(2, errMsg)
               Exit Sub
           End If

           ' With overwrite enabled, an existing HydroDEM is deleted before the fill runs.
           If m_geoProcessor.OverwriteOutput = True Then

               If m_gpUtilities.Exists(hydroDemFullPath) = True Then
                   m_gpUtilities.Delete(hydroDemFullPath)
               End If
           End If

           ' Runs on the resolved layers, not on the raw parameter values; errors come back
           ' through errMsg and are reported below.
           ArcHydroOp.FillSinks(upApLayers, isSinkFlag, fillFlag, filllimit, trackcancel, message, errMsg)

           If errMsg <> "" Then
               message.AddError(2, errMsg)
               Exit Sub
           End If

           ' The resolved HydroDEM layer supplies the final dataset path, which may differ from
           ' what the user typed.
           apDemLayer = upApLayers.GetApLayerByTagName("HydroDEM")

           If m_gpUtilities.CanAddToMap Then

               ' Rebuilds the output value as a raster layer at the resolved path and packs it
               ' back into the output parameter, so the framework sees the real dataset.
               hydroDemFullPath = m_gpUtilities.CreateParameterValue(apDemLayer.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
               m_gpUtilities.PackGPValue(hydroDemFullPath, pOutput)

               If m_geoProcessor.AddOutputsToMap = True Then
                   m_gpUtilities.AddToMap(hydroDemFullPath, apDemLayer.Name, False, Nothing)
                   ApConfigGP.ApplySymbology(m_apProgMgr, apDemLayer)
               End If
               ' Also writes the resolved path as text into the output parameter, whether or not
               ' the layer was added to the map.
               pOutput.Value.SetAsText(apDemLayer.FullDataPathFC)

           End If

       Catch ex As Exception
           message.AddError(2, ex.ToString)
       End Try
   End Sub

   ''' <summary>
   ''' Adds no messages of its own; the messages from InternalValidate pass through, and any
   ''' exception is only logged.
   ''' </summary>
   Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
       Try
           Messages.IsError()

       Catch ex As Exception
           ApConfig.Write2Log(ex.ToString)
       End Try

   End Sub

   'Update related parameter logic and values.
   Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
       Try
           Dim DEMGPValue As IGPValue
           Dim parameter As IGPParameter

           ' The first call switches to configured mode and builds the configured parameters.
           ' Their values are copied into the user's parameters in order until the first one the
           ' user already filled. For example, if parameters 0 and 1 are empty and 2 has a value,
           ' defaults fill 0 and 1 and copying stops at 2.
           If m_iInitTool <> 0 Then
               'This means the tool is ran in the toolbox
               'Copy parameters object to initialized parameters to maintain default settings between calls
               'This will not run if the parameters has previously been populated by code
               m_iInitTool = 0
               m_parameters = ParameterInfo
               If Not m_parameters Is Nothing Then
                   'Update initialized values with current values because user did not call ParameterInfo method
                   For i As Integer = 0 To m_parameters.Count - 1
                       Dim pUserParam As IGPParameter3
                       Dim pUserGPValue As IGPValue
                       ' Reads paramvalues by the same index as m_parameters, so both arrays must
                       ' have the same layout.
                       pUserParam = paramvalues.Element(i)
                       pUserGPValue = m_gpUtilities.UnpackGPValue(pUserParam)
                       If Not pUserGPValue.GetAsText = "" Then
                           Exit For  'This will stop if one parameter is populated
                       End If

                       parameter = m_parameters.Element(i)
                       Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(parameter)
                       pUserGPValue.SetAsText(pGPValue.GetAsText)
                       m_gpUtilities.PackGPValue(pUserGPValue, pUserParam)
                   Next
               End If
           End If

           ' From here on, validation and Execute compare against the live values rather than the
           ' schema built by ParameterInfo.
           m_parameters = paramvalues

           parameter = paramvalues.Element(m_demIndex)
           DEMGPValue = m_gpUtilities.UnpackGPValue(parameter)
           ' Output properties are derived only once a DEM is chosen; UpdateOutputProperties
           ' adjusts the HydroDEM value from the DEM and the environment, and the value is packed
           ' back into its parameter.
           If Not DEMGPValue.IsEmpty Then
               Dim hydroDEMParameter As IGPParameter
               Dim hydroDEMGPValue As IGPValue
               hydroDEMParameter = paramvalues.Element(m_hydroDEMIndex)
               hydroDEMGPValue = m_gpUtilities.UnpackGPValue(hydroDEMParameter)
               ApConfigGP.UpdateOutputProperties(pEnvMgr, DEMGPValue, hydroDEMGPValue)

               m_gpUtilities.PackGPValue(hydroDEMGPValue, hydroDEMParameter)

           End If


       Catch ex As Exception
           ApConfig.Write2Log(ex.ToString)
       End Try

   End Sub
End Class
