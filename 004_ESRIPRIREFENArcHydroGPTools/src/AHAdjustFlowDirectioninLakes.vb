' Wraps a lake flow-direction adjustment as a geoprocessing tool with three inputs (flow direction
' raster, lake feature class, stream raster) and one output raster. ParameterInfo builds the
' parameter list and records each parameter's index. Validate and UpdateParameters fill in default
' values and output properties. Execute checks the Spatial Analyst license, revalidates and swaps
' invalid inputs for configured default layers, gathers the layers into an ApLayers collection
' keyed by tag name, and passes them to ArcHydroOp.AdjustFlowDirectioninLakes. The field
' m_iInitTool decides whether ParameterInfo reads the ArcHydroTools.xml configuration, and Execute
' expects Validate to have run first so that m_gpUtilities and m_parameters are already set.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.IO
Imports ESRI.PRIREFEN.GISXDE


Public Class AHAdjustFlowDirectioninLakes
  Implements IGPFunction2
#Region "Class constants"
#End Region

#Region "Class member variables"
  ''' <summary>
  ''' MetadataFile returns this name.
  ''' </summary>
  Private m_metaDataFile As String = "AdjustFlowDirectionInLakes_archydro.xml"
  ''' <summary>
  ''' HelpContext returns this value.
  ''' </summary>
  Private m_helpContextID As Long = 60030027
  Private m_gpUtilities As IGPUtilities2
  Private m_parameters As IArray
  ''' <summary>
  ''' Execute reads only AddOutputsToMap from this processor, to decide whether the output is added
  ''' to the map.
  ''' </summary>
  Private m_geoProcessor As New GeoProcessor
  Private m_ahdName As String
  Private m_ahProjName As String
  ''' <summary>
  ''' Filled either from the current map or by loading ArcHydroTools.xml. GetApLayer and
  ''' GetApLayersByGPValueCollection read it together with m_configNodeName and m_ahProjName.
  ''' </summary>
  Private m_apProgMgr As ApProgworkMgr
  Private m_configNodeName As String

  'parameters
  Private m_lakeIndex As Integer
  ''' <summary>
  ''' The parameter indices are set by ParameterInfo in the order the parameters are added, giving 0
  ''' to 3. Until that runs they are all 0, so UpdateParameters and Execute would read the wrong
  ''' elements of paramvalues.
  ''' </summary>
  Private m_flowDirIndex As Integer
  Private m_strIndex As Integer
  Private m_bowlflowDirIndex As Integer
  ''' <summary>
  ''' Any nonzero value means the tool has not been initialized yet. In that state ParameterInfo
  ''' builds parameters with no configured layers and caches them. UpdateParameters sets the value
  ''' to 0 once, and after that ParameterInfo reads the configuration.
  ''' </summary>
  Private m_iInitTool As Integer = -9999
  ''' <summary>
  ''' Cache for the parameter array built while m_iInitTool is nonzero.
  ''' </summary>
  Private m_parametersInit As IArray

#End Region

#Region "Class properties"
  Public Const ClassId As String = "cb401d0c-e3e3-4209-b0da-df48eb40c163"
  Public Const InterfaceId As String = "7590e123-c667-455c-9cd0-19d2a0c2e7e1"
  Public Const EventsId As String = "695069d9-5498-4b3b-9030-29571c291a2e"
#End Region
 
#Region "IGPFunction2 Implementation"
  Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
    Get
      Return "AdjustFlowDirectioninLakes"
    End Get
  End Property

  Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
    Get
      Return "Adjust Flow Direction in Lakes"
    End Get
  End Property

  Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
    Get
      Try
        ' Configured mode: make sure m_gpUtilities exists and get a program manager for the map,
        ' which supplies the default layers.
        If m_iInitTool = 0 Then
          If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
          ' If no manager is found in the map, the XML is loaded from the application path
          ' instead, and LoadXml returns the configuration node name. Otherwise the project name
          ' comes from the map element.
          m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
          If m_apProgMgr Is Nothing Then
            m_apProgMgr = New ApProgworkMgr
            m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
          Else
            m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
          End If
        Else  'not called by the tool itself
          ' Returning the cached array gives the framework the same parameter objects each time,
          ' and the index fields keep the values from the first build.
          If Not m_parametersInit Is Nothing Then
            Return m_parametersInit
          End If
        End If
        'return the parameters
        Dim pParameters As IArray = New Array
        Dim pInGrid As IGPParameterEdit3 = New GPParameter
        Dim pInOutGrid As IGPParameterEdit3 = New GPParameter
        Dim shortName As String

        'input
        Dim pApLayer As ApLayer
        ' Each parameter follows the same pattern. In configured mode the layer, with its default,
        ' comes from the configuration by tag name. Otherwise a bare ApLayer of the right type is
        ' made.
        If m_iInitTool = 0 Then
          pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", shortName)
        Else  'not called by the tool itself
          pApLayer = New ApLayer
          pApLayer.TagName = "FlowDirGrid"
          pApLayer.LayerType = ApLayer.ApLayerType.APLYR_TYPE_RASTER
        End If
        ' Inputs get an empty short name.
        pInGrid = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "Input_Flow_Direction_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
        pParameters.Add(pInGrid)
        ' The index must match the position of the Add just above, because every other method
        ' reads paramvalues by these indices.
        m_flowDirIndex = 0

        If m_iInitTool = 0 Then
          pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Lake", shortName)
        Else  'not called by the tool itself
          pApLayer = New ApLayer
          pApLayer.TagName = "Lake"
          pApLayer.LayerType = ApLayer.ApLayerType.APLYR_TYPE_FEATURE
        End If
        pInGrid = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "Input_Lake_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
        pParameters.Add(pInGrid)
        m_lakeIndex = 1

        If m_iInitTool = 0 Then
          pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamGrid", shortName)
        Else  'not called by the tool itself
          pApLayer = New ApLayer
          pApLayer.TagName = "StreamGrid"
          pApLayer.LayerType = ApLayer.ApLayerType.APLYR_TYPE_RASTER
        End If
        pInGrid = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "Input_Stream_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
        pParameters.Add(pInGrid)
        m_strIndex = 2

        'output
        If m_iInitTool = 0 Then
          ' The shortName set by this lookup becomes the default name of the output parameter
          ' below. It stays empty in the other branch.
          pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BowlFlowDir", shortName)
        Else  'not called by the tool itself
          pApLayer = New ApLayer
          pApLayer.TagName = "BowlFlowDir"
          pApLayer.LayerType = ApLayer.ApLayerType.APLYR_TYPE_RASTER
        End If
        pInOutGrid = ApConfigGP.GetGPParameterFromApLayer(shortName, pApLayer, "Output_Lake_Adjusted_Flow_Direction_Raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
        pParameters.Add(pInOutGrid)
        m_bowlflowDirIndex = 3

        ' Only the unconfigured build is cached, so configured builds always reread the
        ' configuration.
        If m_iInitTool <> 0 Then
          m_parametersInit = pParameters
        End If

        'return arguments
        Return pParameters
      Catch ex As Exception
        ' On an exception the error is logged and the property returns Nothing.
        ApConfig.Write2Log(ex.ToString)
      Finally
        ' A forced collection with finalizers runs after every build, whether it succeeded or
        ' failed.
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
      End Try
    End Get
  End Property

  Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
    Try
      ' m_parameters is filled lazily. UpdateParameters then replaces it with paramvalues before
      ' InternalValidate runs, so validation sees the defaults and output properties that were
      ' just applied.
      If m_parameters Is Nothing Then m_parameters = ParameterInfo
      If updateValues Then Me.UpdateParameters(paramvalues, envMgr)
      If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
      Dim msg As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
      Me.UpdateMessages(paramvalues, envMgr, msg)
      Return msg
    Catch ex As Exception
      ApConfig.Write2Log(ex.ToString)
      ' On an exception, an error message with code 2 is returned instead of the framework's
      ' messages.
      Dim errMsg As IGPMessages = New GPMessages
      errMsg.AddError(2, ex.Message)
      Return errMsg
    End Try
  End Function

  Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
    Dim spatialReference As ISpatialReference = Nothing
    Try
      Dim shortMsg As String
      Dim isUpdated As Boolean
      'check spatial analyst license
      RasterHelper.CheckSpatialAnalystLicense(shortMsg)
      If shortMsg <> "" Then
        message.AddError(2, shortMsg)
        Exit Sub
      End If

      'validate the parameters
      Dim msg As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
      'update parameters to avoid null data source
      If msg.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then isUpdated = True
      ' Each input whose validation message is an error is replaced with the default layer for its
      ' tag from the configuration. This uses the program manager from the earlier ParameterInfo
      ' or Validate call, because the manager is fetched again only further down.
      If msg.GetMessage(m_flowDirIndex).IsError Then
        Dim pParam As IGPParameter = CType(paramvalues.Element(m_flowDirIndex), IGPParameter)
        Dim pVal As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pParam)
        'get default layer from accessed layers
        Dim shortName As String
        Dim pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim pDefApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", shortName)
        pGPValue = ApConfigGP.GPValueFromApLayer(shortName, pDefApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
        m_gpUtilities.PackGPValue(pGPValue, pParam)
        isUpdated = True
      End If
      If msg.GetMessage(m_lakeIndex).IsError Then
        Dim pParam As IGPParameter = CType(paramvalues.Element(m_lakeIndex), IGPParameter)
        Dim pVal As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pParam)
        'get default layer from accessed layers
        Dim shortName As String
        Dim pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim pDefApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Lake", shortName)
        pGPValue = ApConfigGP.GPValueFromApLayer(shortName, pDefApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
        m_gpUtilities.PackGPValue(pGPValue, pParam)
        isUpdated = True
      End If
      If msg.GetMessage(m_strIndex).IsError Then
        Dim pParam As IGPParameter = CType(paramvalues.Element(m_strIndex), IGPParameter)
        Dim pVal As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pParam)
        'get default layer from accessed layers
        Dim shortName As String
        Dim pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim pDefApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamGrid", shortName)
        pGPValue = ApConfigGP.GPValueFromApLayer(shortName, pDefApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
        m_gpUtilities.PackGPValue(pGPValue, pParam)
        isUpdated = True
      End If
      ' Revalidate so that msg reflects the substituted defaults.
      If isUpdated Then
        msg = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
      End If

      isUpdated = False
      If isUpdated Then Exit Sub

      ' Unpack all four values. pParameter ends up pointing at the output parameter, and the
      ' map-output step at the end repacks it.
      Dim pParameter As IGPParameter = CType(paramvalues.Element(m_flowDirIndex), IGPParameter)
      Dim pFlowDirValue As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pParameter)
      pParameter = CType(paramvalues.Element(m_strIndex), IGPParameter)
      Dim pStrValue As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pParameter)
      pParameter = CType(paramvalues.Element(m_lakeIndex), IGPParameter)
      Dim pLakeValue As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pParameter)
      pParameter = CType(paramvalues.Element(m_bowlflowDirIndex), IGPParameter)
      Dim pBowlFlowDirValue As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(pParameter)

      'Create and read ArcHydro Layers
      'if m_apProgMgr is not created in Updateparameters due to no GUI available
      m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
      If m_apProgMgr Is Nothing Then
        m_apProgMgr = New ApProgworkMgr
        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
      Else
        'set process project
        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
      End If

      ' create a hashtable of layers types/GpValues
      Dim pTypeValueTable As New Hashtable
      'create ApLayers collection
      Dim players As ApLayers = New ApLayers
      'get flow direction
      Dim pApLayer As ApLayer = players.Create("FlowDirGrid", True)
      ' The same tag name keys both the ApLayers collection and the hashtable. Hashtable.Add
      ' throws on a duplicate key, so each tag may appear only once.
      players.Add(pApLayer, pApLayer.TagName)
      pTypeValueTable.Add(pApLayer.TagName, pFlowDirValue)
      'lake features
      pApLayer = players.Create("Lake", True)
      players.Add(pApLayer, pApLayer.TagName)
      pTypeValueTable.Add(pApLayer.TagName, pLakeValue)
      'Stream grid layer
      pApLayer = players.Create("StreamGrid", True)
      players.Add(pApLayer, pApLayer.TagName)
      pTypeValueTable.Add(pApLayer.TagName, pStrValue)
      'adjusted flow direction
      pApLayer = players.Create("BowlFlowDir", False, ApLayer.ApLayerType.APLYR_TYPE_RASTER, ApLayer.ApLayerCreation.APCRTN_TYPE_OUTPUT)
      players.Add(pApLayer, pApLayer.TagName)
      pTypeValueTable.Add(pApLayer.TagName, pBowlFlowDirValue)

      'get spatial reference from input flowdirection grid
      spatialReference = CType(pFlowDirValue, IDEGeoDataset).SpatialReference
      'read ArcHydro data layers
      Dim pAhLayers As ApLayers
      ' Matches the tagged GP values to configured layers. A non-empty shortMsg means failure and
      ' stops before the operation runs.
      pAhLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, players, pTypeValueTable, shortMsg, spatialReference)
      If shortMsg <> "" Then
        message.AddError(2, shortMsg)
        Exit Sub
      End If

      'Execute tool
      ArcHydroOp.AdjustFlowDirectioninLakes(pAhLayers, 0, trackcancel, message, shortMsg)
      ' The operation also reports failure through shortMsg. Any error is added as code 2 before
      ' returning.
      If shortMsg <> "" Then
        message.AddError(2, shortMsg)
        Return
      End If

      ' When outputs can go to the map, the output parameter is repacked with the path of the
      ' layer that was actually produced, and it is added to the map under the layer's name if the
      ' processor allows that.
      If m_gpUtilities.CanAddToMap Then
        pApLayer = pAhLayers.GetApLayerByTagName("BowlFlowDir")
        pBowlFlowDirValue = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
        m_gpUtilities.PackGPValue(pBowlFlowDirValue, pParameter)
        If m_geoProcessor.AddOutputsToMap Then
          m_gpUtilities.AddToMap(pBowlFlowDirValue, pApLayer.Name)
        End If
        ' Also set the parameter text to that path, so it reports the real output location.
        pParameter.Value.SetAsText(pApLayer.FullDataPathFC)
      End If

    Catch ex As Exception
      ' Exceptions are reported as error messages that carry the full exception text.
      message.AddError(2, ex.ToString)
    Finally
      ' Runs on every exit path, including the early Exit Sub and Return, so the COM spatial
      ' reference is always released once acquired.
      If spatialReference IsNot Nothing Then
        System.Runtime.InteropServices.Marshal.ReleaseComObject(spatialReference)
        spatialReference = Nothing
      End If
    End Try
  End Sub

  Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
    Get
      ' Looks up the function name through AHGPFunctionFactory using Name.
      Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
      Return CType(factory.GetFunctionName(Me.Name), IName)
    End Get
  End Property

  Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
    ' No custom renderer is supplied for any parameter.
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
    ' Always reports licensed here. The Spatial Analyst license is checked in Execute instead.
    Return True
  End Function

  Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
    Get
      Return m_metaDataFile
    End Get
  End Property

 
  Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
    Get
      ' No custom dialog: the framework's default is used.
      Return Nothing
    End Get
  End Property

  Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
    Get
    End Get
  End Property

  Private ReadOnly Property DisplayName1() As String
    Get
    End Get
  End Property

  Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

  End Sub

  Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
    Get
    End Get
  End Property

  Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

  End Function

  Private ReadOnly Property HelpContext1() As Integer
    Get
    End Get
  End Property

  Private ReadOnly Property HelpFile1() As String
    Get
    End Get
  End Property

  Public Function IsLicensed1() As Boolean

  End Function


  Private ReadOnly Property MetadataFile1() As String
    Get
    End Get
  End Property

  Private ReadOnly Property Name1() As String
    Get
    End Get
  End Property

  Private ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
    Get
    End Get
  End Property
  Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
    Try
      Messages.IsError()
    Catch ex As Exception
      ApConfig.Write2Log(ex.ToString)
    End Try

  End Sub
  Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
    Try
      'initialize m_parameters if tool is called from ArcHydro
      If m_iInitTool <> 0 Then
        m_iInitTool = 0
        m_parameters = ParameterInfo

        'only fill default values while the parameters are still empty
        If Not m_parameters Is Nothing Then
          Dim pParam As IGPParameter
          Dim pParam3 As IGPParameter3
          Dim pGPVal As ESRI.ArcGIS.Geodatabase.IGPValue
          Dim pDefaultVal As ESRI.ArcGIS.Geodatabase.IGPValue
          ' Copy configured defaults into the user's values in parameter order, stopping at the
          ' first value that is not empty. For example, if the flow direction raster is already
          ' set, the loop exits at i = 0, and the lake and stream parameters stay empty.
          For i As Integer = 0 To m_parameters.Count - 1
            pParam3 = CType(paramvalues.Element(i), IGPParameter3)
            pGPVal = m_gpUtilities.UnpackGPValue(pParam3)
            If pGPVal.GetAsText <> "" Then Exit For
            pParam = CType(m_parameters.Element(i), IGPParameter)
            pDefaultVal = m_gpUtilities.UnpackGPValue(pParam)
            pGPVal.SetAsText(pDefaultVal.GetAsText)
            m_gpUtilities.PackGPValue(pGPVal, pParam3)
          Next
        End If
      End If
      ' From here on, m_parameters is the live paramvalues array, which Validate and Execute
      ' validate against.
      m_parameters = paramvalues

      'set the environment to outputs if not already set
      Dim pInputParam As IGPParameter
      pInputParam = CType(paramvalues.Element(m_flowDirIndex), IGPParameter)
      Dim pInputGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
      pInputGPValue = m_gpUtilities.UnpackGPValue(pInputParam)
      ' Only once a flow direction raster is given are the output raster's properties derived from
      ' the environment and that input.
      If pInputGPValue.IsEmpty = False Then
        Dim pOutputParam As IGPParameter
        Dim pOutputGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
        pOutputParam = CType(paramvalues.Element(m_bowlflowDirIndex), IGPParameter)
        pOutputGPValue = m_gpUtilities.UnpackGPValue(pOutputParam)
        ApConfigGP.UpdateOutputProperties(pEnvMgr, pInputGPValue, pOutputGPValue)
        m_gpUtilities.PackGPValue(pOutputGPValue, pOutputParam)
      End If
    Catch ex As Exception
      ApConfig.Write2Log(ex.ToString)
    End Try

  End Sub

  Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

  End Function
#End Region

End Class
