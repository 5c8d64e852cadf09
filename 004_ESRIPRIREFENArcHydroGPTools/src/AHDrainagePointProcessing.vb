' Runs a geoprocessing tool that takes a flow accumulation raster, a catchment raster and a
' catchment polygon feature class, and produces a drainage point feature class through
' ArcHydroOp.DrainagePointProcessing. ParameterInfo builds the four parameters in a fixed order.
' Validate fetches them once, lets UpdateParameters replace them with the live values, and then
' validates. Execute validates again and swaps any failing input for the layer the project
' configuration holds for its tag. It then pairs each tag with its value and hands the resolved
' layers to the processing call. The program manager, config node name and project name are shared
' state read by all these steps.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.RasterHelper

''' <summary>
''' Implements IGPFunction2 so the geoprocessing framework can describe, validate and run the tool;
''' FullName resolves it through AHGPFunctionFactory by the same string that Name returns.
''' </summary>
Public Class AHDrainagePointProcessing
  Implements IGPFunction2

#Region "Custom Members"
  Dim m_metaDataFile As String = "DrainagePointProcessing_archydro.xml"
  Dim m_helpContextID As Long = 60030019
  ''' <summary>
  ''' Created with the instance, but ParameterInfo creates it again if it has been set to Nothing.
  ''' </summary>
  Dim m_gpUtilities As IGPUtilities2 = New GPUtilitiesClass
  ''' <summary>
  ''' Parameter set used for validation: Validate first fills it from ParameterInfo, and
  ''' UpdateParameters then replaces it with the caller's live values.
  ''' </summary>
  Dim m_parameters As IArray
  Dim m_geoProcessor As New GeoProcessor
  Dim m_ahdName As String
  Dim m_ahProjName As String
  ''' <summary>
  ''' Program manager taken from the map, or loaded from ArcHydroTools.xml when the map holds none;
  ''' every configuration lookup below passes it together with m_configNodeName.
  ''' </summary>
  Dim m_apProgMgr As ApProgworkMgr
  Dim m_configNodeName As String

  ''' <summary>
  ''' Positions of the four parameters in the array that ParameterInfo builds; they stay 0 until
  ''' ParameterInfo has run. UpdateParameters reads the catchment polygon and drainage point
  ''' positions, while Execute uses positions 0 to 3 as literals, so the order must change in both
  ''' places together.
  ''' </summary>
  Dim m_drainagePointIndex As Integer
  Dim m_catIndex As Integer
  Dim m_catPolyIndex As Integer
  Dim m_flowAccIndex As Integer

  ''' <summary>
  ''' Mode switch. Any value other than 0 makes ParameterInfo build generic parameters without
  ''' reading the project configuration, and cache them. UpdateParameters sets it to 0 on its first
  ''' call, so later builds use the configuration. Because it starts at -9999, the first build is
  ''' always the generic one.
  ''' </summary>
  Dim m_iInitTool As Integer = -9999
  ''' <summary>
  ''' Cached generic parameter array, returned unchanged by later ParameterInfo calls while
  ''' m_iInitTool is not 0.
  ''' </summary>
  Dim m_parametersInit As IArray

#End Region

#Region "ESRI IGPFunction interface default properties"
  'Properties
  Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
      Get
          Return "DrainagePointProcessing"
      End Get
  End Property
  Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
      Get
          Return "Drainage Point Processing"
      End Get
  End Property
  Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
      Get
          Dim pFnFact As IGPFunctionFactory = New AHGPFunctionFactory
          Return CType(pFnFact.GetFunctionName("DrainagePointProcessing"), ESRI.ArcGIS.esriSystem.IName)

      End Get
  End Property
  Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
      Return Nothing
  End Function
  Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
      Get
          Return m_helpContextID ' IDs over 1 million are reserved. ESRI documentation - Creating Tool Help
      End Get
  End Property
  Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
      Get
          Return "arc_hydro_toolbox.chm" 'could also be "umn.chm" for instance
      End Get
  End Property
  Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
      Return True
  End Function
  Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
      Get
          Return m_metaDataFile 'name of the pain text file which stores the metadata for the tool. Only used if the item toolbox is empty
      End Get
  End Property
  Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
      Get
          Return Nothing 'no custom dialog used
      End Get
  End Property
  Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
      Get
          Dim longTagName As String

          'To store the list of parameters to be displayed on the dialog
          Dim [paramArray] As IArray
          Dim pParam As IGPParameterEdit3
          Dim pDrainagePointPram As IGPParameterEdit3
          Dim ap As ApLayer

          Try
              ' In configured mode the program manager is looked up first. If the map holds none
              ' under m_configNodeName, the XML in the application path is loaded and its node
              ' name is kept. Otherwise the project name is read from the map element.
              If m_iInitTool = 0 Then
                  If m_gpUtilities Is Nothing Then
                      m_gpUtilities = New GPUtilitiesClass
                  End If
                  'for the global
                  m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                  'an xml file and reloaded it to the map
                  If m_apProgMgr Is Nothing Then
                      m_apProgMgr = New ApProgworkMgr
                      m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                      m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                  Else
                      m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                  End If
              Else
                  ' In generic mode, a second call returns the cached array, so the framework
                  ' keeps getting the same parameter objects.
                  If Not m_parametersInit Is Nothing Then
                      Return m_parametersInit
                  End If
              End If

              'Create the Input parameters
              [paramArray] = New ESRI.ArcGIS.esriSystem.Array

              'first input parameter
              pParam = New GPParameterClass
              pDrainagePointPram = New GPParameterClass
              ' In configured mode each input is described by the layer the project configuration
              ' holds for its tag. In generic mode only the tag and the raster or vector type are
              ' set, so the dialog can be built without reading a map.
              If m_iInitTool = 0 Then
                  ap = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", longTagName, True, ApLayer.ApLayerType.ApLayerTypeNotDefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasTypeDoNotCare, ApLayer.ApHas.ApHasTypeDoNotCare, Nothing)
              Else
                  ap = New ApLayer
                  ap.TagName = "FlowAccGrid"
                  ap.LayerType = ApLayer.ApLayerType.ApLayerTypeRaster
              End If
              pParam = ApConfigGP.GetGPParameterFromApLayer("", ap, "Input_Flow_Accumulation_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
              ' The order of the Add calls defines the parameter positions: flow accumulation 0,
              ' catchment raster 1, catchment polygons 2, drainage point output 3.
              [paramArray].Add(pParam)
              m_flowAccIndex = 0

              'second input parameter
              If m_iInitTool = 0 Then
                  ap = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", longTagName, True, ApLayer.ApLayerType.ApLayerTypeNotDefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasTypeDoNotCare, ApLayer.ApHas.ApHasTypeDoNotCare, Nothing)
              Else
                  ap = New ApLayer
                  ap.TagName = "CatchmentGrid"
                  ap.LayerType = ApLayer.ApLayerType.ApLayerTypeRaster
              End If
              pParam = ApConfigGP.GetGPParameterFromApLayer("", ap, "Input_Catchment_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
              [paramArray].Add(pParam)
              m_catIndex = 1

              'third input parameter
              If m_iInitTool = 0 Then
                  ap = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", longTagName, True, ApLayer.ApLayerType.ApLayerTypeNotDefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasTypeDoNotCare, ApLayer.ApHas.ApHasTypeDoNotCare, Nothing)
              Else
                  ap = New ApLayer
                  ap.TagName = "Catchment"
                  ap.LayerType = ApLayer.ApLayerType.ApLayerTypeVector
              End If
              pParam = ApConfigGP.GetGPParameterFromApLayer("", ap, "Input_Catchment_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
              [paramArray].Add(pParam)
              m_catPolyIndex = 2

              'output Drainage point
              If m_iInitTool = 0 Then
                  ap = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainagePoint", longTagName, True, ApLayer.ApLayerType.ApLayerTypeNotDefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasTypeDoNotCare, ApLayer.ApHas.ApHasTypeDoNotCare, Nothing)
              Else
                  ap = New ApLayer
                  ap.TagName = "DrainagePoint"
                  ap.LayerType = ApLayer.ApLayerType.ApLayerTypeVector
              End If
              ' Only the output parameter is given longTagName, which in configured mode is set by
              ' the DrainagePoint lookup just above; the inputs get an empty string.
              pDrainagePointPram = ApConfigGP.GetGPParameterFromApLayer(longTagName, ap, "Output_Drainage_Point_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
              [paramArray].Add(pDrainagePointPram)
              m_drainagePointIndex = 3

              ' Only the generic build is cached; configured builds are made fresh on each call so
              ' they reflect the current map.
              If Not m_iInitTool = 0 Then
                  m_parametersInit = [paramArray]
              End If
              Return [paramArray]

          Catch ex As Exception
              ' On failure the error is logged and the getter returns Nothing, because no Return
              ' statement is reached.
              ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
          Finally
              ' Runs on every exit, including the cached return. It forces a collection and waits
              ' for finalizers, so objects dropped during the build are finalized before the
              ' framework continues.
              GC.Collect()
              GC.WaitForPendingFinalizers()

          End Try


      End Get
  End Property
  Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
      Try
          ' Parameter definitions are fetched only once. After UpdateParameters has run,
          ' m_parameters holds the caller's values instead.
          If m_parameters Is Nothing Then
              m_parameters = Me.ParameterInfo()
          End If

          ' UpdateParameters runs before InternalValidate so that its changes to the output fields
          ' and properties are part of this validation.
          If updateValues = True Then
              Me.UpdateParameters(paramvalues, envMgr)
          End If

          Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

          'if successful, do not update the messages.
          Me.UpdateMessages(paramvalues, envMgr, gpMessages)

          Return gpMessages

      Catch ex As Exception
          ' Errors are logged and returned as an error in the message list.
          ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
          ' Exceptions are turned into a message list holding a single error with code 2, so the
          ' failure is shown rather than lost.
          Dim pErrMessages As IGPMessages = New GPMessagesClass
          pErrMessages.AddError(2, ex.ToString)
          Return pErrMessages
      End Try
  End Function
  Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
      Try
          Dim errString As String
          ' The license check comes first: any text placed in errString stops the tool before the
          ' parameters are read.
          Call RasterHelper.CheckSpatialAnalystLicense(errString)
          If errString <> "" Then
              message.AddError(2, errString)
              Exit Sub
          End If

          Dim gpMessages As IGPMessages
          ' Validation runs with updateValues False, so the values are checked without being
          ' changed; an error-level result marks the set for a second validation.
          gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
          Dim bNeedReload As Boolean = False
          If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
              bNeedReload = True
          End If


          ' The program manager is refreshed here as well, because the lookups below need the
          ' current map's configuration even when ParameterInfo ran in generic mode.
          m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

          'an xml file and reloaded it to the map
          If m_apProgMgr Is Nothing Then
              m_apProgMgr = New ApProgworkMgr
              m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
              m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
          Else
              m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
          End If

          'flow direction grid
          Dim layerName As String
          Dim apL As ApLayer
          Dim pGPParameter As IGPParameter
          Dim pGpVal As IGPValue
          ' Each of the first three inputs whose message is an error is replaced by the configured
          ' layer for its tag and repacked into its parameter, and the set is marked for
          ' revalidation. For example, if message 1 fails and messages 0 and 2 pass, only the
          ' CatchmentGrid parameter is rewritten.
          If gpMessages.GetMessage(0).IsError Then
              pGPParameter = paramvalues.Element(0)
              m_gpUtilities.UnpackGPValue(pGPParameter)

              apL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", layerName, True, ApLayer.ApLayerType.ApLayerTypeNotDefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasTypeDoNotCare, ApLayer.ApHas.ApHasTypeDoNotCare, Nothing)
              pGpVal = ApConfigGP.GPValueFromApLayer(layerName, apL, esriGPParameterDirection.esriGPParameterDirectionInput)
              m_gpUtilities.PackGPValue(pGpVal, pGPParameter)

              bNeedReload = True
          End If
          If gpMessages.GetMessage(1).IsError Then
              pGPParameter = paramvalues.Element(1)
              m_gpUtilities.UnpackGPValue(pGPParameter)

              apL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", layerName, True, ApLayer.ApLayerType.ApLayerTypeNotDefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasTypeDoNotCare, ApLayer.ApHas.ApHasTypeDoNotCare, Nothing)
              pGpVal = ApConfigGP.GPValueFromApLayer(layerName, apL, esriGPParameterDirection.esriGPParameterDirectionInput)
              m_gpUtilities.PackGPValue(pGpVal, pGPParameter)

              bNeedReload = True
          End If
          If gpMessages.GetMessage(2).IsError Then
              pGPParameter = paramvalues.Element(2)
              m_gpUtilities.UnpackGPValue(pGPParameter)

              apL = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", layerName, True, ApLayer.ApLayerType.ApLayerTypeNotDefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasTypeDoNotCare, ApLayer.ApHas.ApHasTypeDoNotCare, Nothing)
              pGpVal = ApConfigGP.GPValueFromApLayer(layerName, apL, esriGPParameterDirection.esriGPParameterDirectionInput)
              m_gpUtilities.PackGPValue(pGpVal, pGPParameter)

              bNeedReload = True
          End If

          ' The second validation lets the checks below see the repacked inputs.
          If bNeedReload Then
              gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
          End If

          bNeedReload = False
          ' After the second pass, an error on message 0 or 1 adds an error for each failing one
          ' and ends the run.
          If gpMessages.GetMessage(0).IsError Then
              message.AddError(2, "Input_Stream_Link_Raster not defined properly.")
              bNeedReload = True
          End If
          If gpMessages.GetMessage(1).IsError Then
              message.AddError(2, "Input_Sink_Link_Raster not defined properly.")
              bNeedReload = True
          End If
          If bNeedReload Then
              Exit Sub
          End If


          ' Values are unpacked in the order ParameterInfo added them: flow accumulation,
          ' catchment raster, catchment polygons, then the drainage point output.
          pGPParameter = paramvalues.Element(0)
          Dim pGpValFlowAcc As IGPValue = m_gpUtilities.UnpackGPValue(pGPParameter)

          pGPParameter = paramvalues.Element(1)
          Dim pGpValCatchGrid As IGPValue = m_gpUtilities.UnpackGPValue(pGPParameter)

          pGPParameter = paramvalues.Element(2)
          Dim pGpValCatchPoly As IGPValue = m_gpUtilities.UnpackGPValue(pGPParameter)

          Dim pDrainagePointGpParameter As IGPParameter = paramvalues.Element(3)
          Dim pGpValDrainagePoint As IGPValue = m_gpUtilities.UnpackGPValue(pDrainagePointGpParameter)


          ' The spatial reference for the output comes from the catchment polygon dataset. A value
          ' that is not an IDEGeoDataset makes this cast throw, and the outer handler reports the
          ' exception.
          Dim spRef As ISpatialReference = CType(pGpValCatchPoly, IDEGeoDataset).SpatialReference

          ' apLayers describes each layer by its tag and required fields, while htAP maps the same
          ' tags to the values the user supplied; the two are paired by tag when the layers are
          ' resolved.
          Dim htAP As New Hashtable
          Dim apLayers As New ApLayers
          Dim pAPLayer As ApLayer
          pAPLayer = apLayers.Create("FlowAccGrid", True)
          apLayers.Add(pAPLayer, pAPLayer.TagName)
          htAP.Add(pAPLayer.TagName, pGpValFlowAcc)

          pAPLayer = apLayers.Create("CatchmentGrid", True)
          apLayers.Add(pAPLayer, pAPLayer.TagName)
          htAP.Add(pAPLayer.TagName, pGpValCatchGrid)

          pAPLayer = apLayers.Create("Catchment", True)
          Dim pApFlds As ApFields = pAPLayer.Fields
          Dim pApFld As ApField
          ' HYDROID is marked Required on the catchment polygons, while HYDROID, DRAINID and
          ' GRIDID on the output are NotNeeded. The output layer is requested with
          ' ApLayerCreationAlways.
          pApFld = pApFlds.Create("HYDROID", ApField.ApFieldMustExist.Required)
          pApFlds.Add(pApFld, pApFld.TagName)
          apLayers.Add(pAPLayer, pAPLayer.TagName)
          htAP.Add(pAPLayer.TagName, pGpValCatchPoly)

          pAPLayer = apLayers.Create("DrainagePoint", False, ApLayer.ApLayerType.ApLayerTypeVector, ApLayer.ApLayerCreation.ApLayerCreationAlways)
          pApFlds = pAPLayer.Fields
          pApFld = pApFlds.Create("HYDROID", ApField.ApFieldMustExist.NotNeeded)
          pApFlds.Add(pApFld, pApFld.TagName)
          pApFld = pApFlds.Create("DRAINID", ApField.ApFieldMustExist.NotNeeded)
          pApFlds.Add(pApFld, pApFld.TagName)
          pApFld = pApFlds.Create("GRIDID", ApField.ApFieldMustExist.NotNeeded)
          pApFlds.Add(pApFld, pApFld.TagName)
          apLayers.Add(pAPLayer, pAPLayer.TagName)
          htAP.Add(pAPLayer.TagName, pGpValDrainagePoint)

          'this will just created/create the layers (not copy from *_Interop)
          Dim apLys As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, htAP, errString, spRef, "", False)
          ' Any text left in errString after resolution stops the run; the same check follows the
          ' processing call.
          If errString <> "" Then
              message.AddError(2, errString)
              Exit Sub
          End If

          ' The processing call receives the resolved layer set, the debug level from
          ' ApConfigBasic, the cancel tracker and the shared message list.
          Call ArcHydroOp.DrainagePointProcessing(apLys, ApConfigBasic.ProgDebugLevel, trackcancel, message, errString)
          If errString <> "" Then
              message.AddError(2, errString)
              Exit Sub
          End If

          ' The output is added to the map only when the utilities allow it and AddOutputsToMap is
          ' set. In that case the parameter value is rebuilt from the feature class path,
          ' symbology is applied, and the parameter text is set to that path.
          If m_gpUtilities.CanAddToMap() Then
              If m_geoProcessor.AddOutputsToMap Then
                  Dim tempAPL As ApLayer = apLys.GetApLayerByTagName("DrainagePoint")
                  pGpValDrainagePoint = m_gpUtilities.CreateParameterValue(tempAPL.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                  m_gpUtilities.PackGPValue(pGpValDrainagePoint, pDrainagePointGpParameter)

                  m_gpUtilities.AddToMap(pGpValDrainagePoint, tempAPL.Name, False, Nothing)
                  ApConfigGP.ApplySymbology(m_apProgMgr, tempAPL)
                  pDrainagePointGpParameter.Value.SetAsText(tempAPL.FullDataPathFC)
              End If
          End If

      Catch ex As Exception
          ' Exceptions surface as code 2 error messages; unlike in Validate, they are not written
          ' to the log here.
          message.AddError(2, ex.ToString())
      End Try
  End Sub
#Region "IGPFunction2 Members"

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
          ' Leaves the messages from InternalValidate as they are; any exception is only logged.
          Messages.IsError()

      Catch ex As Exception
          ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
      End Try
  End Sub

  Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
      Try

          'get output value at first.
          'code from HeadCutsGP for reference of where do it when using *_Interop.
          If m_iInitTool <> 0 Then
              Dim pParam0 As IGPParameter
              Dim pGpValueFrom As IGPValue
              Dim i As Integer

              'when called from AH GUI, it may have been executed and the *_Interop layer was updated as an input layer.
              'in this case, the *_Interop name shows in the dialog box instead of the output name.
              'to fix this, check if the input paramvalues has a value, and copy the value to the returned parameters
              m_iInitTool = 0
              m_parameters = ParameterInfo()
              If Not m_parameters Is Nothing Then

                  For i = 0 To m_parameters.Count - 1
                      Dim pPara As IGPParameter3 = paramvalues.Element(i)
                      Dim paraValue As IGPValue
                      paraValue = m_gpUtilities.UnpackGPValue(pPara)

                      If paraValue.GetAsText() <> "" Then
                          Exit For
                      End If

                      pParam0 = m_parameters.Element(i)
                      pGpValueFrom = m_gpUtilities.UnpackGPValue(pParam0)
                      paraValue.SetAsText(pGpValueFrom.GetAsText())
                      m_gpUtilities.PackGPValue(paraValue, pPara)
                  Next
              End If

          End If
          ' From here on, validation uses the caller's values rather than the built definitions.
          m_parameters = paramvalues

          ' Template holding the optional HYDROID, DRAINID and GRIDID fields, used to set up the
          ' output parameter's fields.
          Dim apLayers As New ApLayers
          Dim pAPLayer As ApLayer
          Dim pApFlds As ApFields
          Dim pApFld As ApField
          pAPLayer = apLayers.Create("DrainagePoint", False)
          pApFlds = pAPLayer.Fields
          pApFld = pApFlds.Create("HYDROID", ApField.ApFieldMustExist.NotNeeded)
          pApFlds.Add(pApFld, pApFld.TagName)
          pApFld = pApFlds.Create("DRAINID", ApField.ApFieldMustExist.NotNeeded)
          pApFlds.Add(pApFld, pApFld.TagName)
          pApFld = pApFlds.Create("GRIDID", ApField.ApFieldMustExist.NotNeeded)
          pApFlds.Add(pApFld, pApFld.TagName)
          apLayers.Add(pAPLayer, pAPLayer.TagName)

          Dim catchPolyParam As IGPParameter = paramvalues.Element(m_catPolyIndex)
          Dim pGpValCatch As IGPValue = m_gpUtilities.UnpackGPValue(catchPolyParam)

          ' The output parameter is left untouched until a catchment polygon value has been
          ' chosen.
          If pGpValCatch.IsEmpty() Then Exit Sub

          'here catchments already exist
          Dim drainagePointParam As IGPParameter = paramvalues.Element(m_drainagePointIndex)
          pAPLayer = apLayers.GetApLayerByTagName("DrainagePoint")
          Dim longTagName As String = ""
          ' The configured DrainagePoint layer is passed together with the template, so the output
          ' parameter's fields reflect both.
          Dim ap As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pAPLayer.TagName, longTagName, True, ApLayer.ApLayerType.ApLayerTypeNotDefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasTypeDoNotCare, ApLayer.ApHas.ApHasTypeDoNotCare, Nothing)
          ApConfigGP.UpdateGPParameterWithFields(drainagePointParam, pAPLayer, ap)

          Dim pGpVal As IGPValue = m_gpUtilities.UnpackGPValue(drainagePointParam)
          ' When the output has a value, its properties are derived from the catchment polygon
          ' value and the environment, then repacked so the change reaches the caller's array.
          If Not pGpVal.IsEmpty() Then
              ApConfigGP.UpdateOutputProperties(pEnvMgr, pGpValCatch, pGpVal)
              m_gpUtilities.PackGPValue(pGpVal, drainagePointParam)
          End If
      Catch ex As Exception
          ' Errors are only logged; the values keep any updates made before the failure.
          ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
      End Try
  End Sub

  Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

  End Function

#End Region

#End Region

#Region "ESRI Registration Function"
  'Do not make any changes to this section.
  'The following GUIDs are used to uniquely identify COM registration entries.
  'NOTE: to avoid breaking older models, do not change GUIDs from previous versions. Only change GUIDs for new tools.


  'The following GUIDs are used to uniquely identify COM registration entries.
  'NOTE: to avoid breaking older models, do not change GUIDs from previous versions. Only change GUIDs for new tools.
  Public Const ClassId As String = "5e4ff5c7-ef43-46e4-9452-50f6d21e17a0"
  Public Const InterfaceId As String = "fbbcd54a-6e0a-4efb-a0de-3b6bb6585439"
  Public Const EventsId As String = "be0dae87-4e39-4fca-b949-c525b6478093"

#End Region

End Class
