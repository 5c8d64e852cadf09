' Implements an ArcGIS geoprocessing tool. It takes a trace feature class with a next-down ID
' field and a source feature class, checks that the two are related, and has
' ApHydroConfig.MergeShape write the accumulated shapes into an output feature class.
' ParameterInfo builds the four parameters in a fixed order and stores their positions in fields
' that UpdateParameters and Execute read back. m_iInitTool starts at -9999, so the first
' ParameterInfo call builds generic placeholders and caches them. The first UpdateParameters call
' sets it to 0 and rebuilds the parameters from the ArcHydro project found in the map. Execute
' resolves the project again, binds the values to tagged ApLayer definitions, merges, and can add
' the output to the map.
Imports System.Runtime.InteropServices
Imports System.IO


Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog

Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.WshpTools

Public Class AHAccumulateShapes
  Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "Variable Declaration"
  '***Required Variable***
  Private m_metaDataFile As String = "AccumulateShapes_archydro.xml"
  Private m_helpContextID As Long = 60030036
  Private m_gpUtilities As IGPUtilities2
  ''' <summary>
  ''' Parameter definitions used by InternalValidate. They are first filled from ParameterInfo, then
  ''' replaced by the live parameter values on every UpdateParameters call.
  ''' </summary>
  Private m_parameters As IArray
  Private m_geoProcessor As GeoProcessor = New GeoProcessor

  ''' <summary>
  ''' Path of the application's ArcHydroTools.xml, set only when no project manager is found in the
  ''' map and the configuration must be loaded from disk.
  ''' </summary>
  Private m_ahdName As String
  Private m_ahProjName As String
  Private m_apProgMgr As ApProgworkMgr
  ''' <summary>
  ''' Configuration node name returned by LoadXml and passed to every configuration lookup
  ''' (GetProgMgrInMap, GetApLayer, GetFunctionParam).
  ''' </summary>
  Private m_configNodeName As String
  ''' <summary>
  ''' Positions of the four parameters in the array that ParameterInfo builds. They are assigned
  ''' there, and Execute and UpdateParameters index paramvalues with them, so they must match the
  ''' order in which ParameterInfo adds the parameters.
  ''' </summary>
  Private m_tracelayerindex As Integer
  Private m_tracelayernextdownfieldIndex As Integer
  Private m_sourcelayerIndex As Integer
  Private m_accumulatelayerIndex As Integer
  ''' <summary>
  ''' -9999 means the tool is not yet bound to an ArcHydro project, and 0 means project-aware
  ''' initialization has happened. With any nonzero value, ParameterInfo caches its array in
  ''' m_parametersInit and returns that array on later calls.
  ''' </summary>
  Private m_iInitTool As Integer = -9999
  ''' <summary>
  ''' Placeholder parameter array cached while m_iInitTool is nonzero.
  ''' </summary>
  Private m_parametersInit As IArray
  ''' <summary>
  ''' Serves as the tool name, the tag of the output ApLayer, the name looked up in the function
  ''' factory, and the configuration section for the debug and MaxLoops settings.
  ''' </summary>
  Const C_AccumulateShape As String = "AccumulateShapes"
  Const FD_HYDROID As String = "HYDROID"
  Const FD_FEATUREID As String = "FEATUREID"
  Const FD_NextDownID As String = "NEXTDOWNID"
  ''' <summary>
  ''' Suffix appended to the trace class's base name to find the table that Execute passes to
  ''' MergeShape.
  ''' </summary>
  Const C_SplitFT As String = "_FS"

  ''' <summary>
  ''' Debug level read from the tool's configuration in Execute; it falls back to 0 when the setting
  ''' is missing or not an integer.
  ''' </summary>
  Private idebug As Integer

  Public Const ClassId As String = "77aa40ce-f55f-4362-a618-40671e06c7b5"
  Public Const InterfaceId As String = "5df06a81-23f8-478e-9c3e-729c9886049d"
  Public Const EventsId As String = "47f723fa-20c0-4711-9dd4-561a252e471f"

#End Region

#Region "Interface Implementation"
  '''<summary>Name of the tool displayed on ArcGIS Toolbox</summary> 
  Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
    Get
      ' Must equal the name the function factory registers, because FullName looks the tool up by
      ' this same constant.
      Return C_AccumulateShape 'AccumulateShapes
    End Get
  End Property

  '''<summary>Name Description</summary>
  Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
    Get
      Return "Accumulate Shapes"
    End Get
  End Property
  '''<summary>Parameter Definition</summary>
  Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
    Get
      Dim prjName As String
      ' Works in two modes. With m_iInitTool at 0, it finds the project manager and fills the
      ' parameters from the layers configured in the project. Otherwise it returns the cached
      ' array if there is one, or builds placeholders and caches them. Exceptions are logged and
      ' Nothing is returned.
      Try
        'Check ApProgMgr in arcmap document from C_Accumulate
        'Init must be from project arcgis, iInitTool=0
        Dim pApLayer As ApLayer
        If m_iInitTool = 0 Then
          If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

          'get Hydro Project
          m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
          ' With no ArcHydro project in the map, the configuration XML is loaded from the
          ' application folder. Otherwise the project name is taken from the map element, so that
          ' the GetApLayer calls below resolve against that project.
          If m_apProgMgr Is Nothing Then
            m_apProgMgr = New ApProgworkMgr
            m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
          Else
            m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
          End If
        Else
          If Not m_parametersInit Is Nothing Then
            Return m_parametersInit
          End If
        End If

        ' The order of the Add calls below fixes the parameter positions that the index fields
        ' record.
        Dim ipArray As IArray = New ArrayClass
        Dim pGpParm As IGPParameterEdit3 = New GPParameterClass
        Dim pGpParmOut As IGPParameterEdit3 = New GPParameterClass

        If m_iInitTool = 0 Then
          pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TraceLayer", prjName, True, ApLayer.ApLayerType.apltUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.hasUnknown, ApLayer.ApHas.hasUnknown)
        End If
        ' Fallback when there is no project mode or no configured layer: an empty ApLayer with
        ' only the tag and the layer type, so that a parameter can still be built.
        If pApLayer Is Nothing Then
          pApLayer = New ApLayer
          pApLayer.TagName = "TraceLayer"
          pApLayer.LayerType = ApLayer.ApLayerType.apltFeatureClassInDatabase
        End If

        pGpParm = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "Input_Trace_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
        ipArray.Add(pGpParm)
        m_tracelayerindex = 0

        pGpParm = New GPParameterClass
        ' The field parameter depends on Input_Trace_Feature_Class, so its choices come from that
        ' class, and the numeric field domain limits them to numeric fields.
        pGpParm = ApConfigGP.GetGPParameterField(ApConfigGP.ReturnNumericFieldDomain(0), "", "Input_NextDownID_Field", "Input NextDownID Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
        pGpParm.AddDependency("Input_Trace_Feature_Class")
        ipArray.Add(pGpParm)
        m_tracelayernextdownfieldIndex = 1

        pApLayer = Nothing
        If m_iInitTool = 0 Then
          pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SourceLayer", prjName, True, ApLayer.ApLayerType.apltUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.hasUnknown, ApLayer.ApHas.hasUnknown)
        End If
        If pApLayer Is Nothing Then
          pApLayer = New ApLayer
          pApLayer.TagName = "SourceLayer"
          pApLayer.LayerType = ApLayer.ApLayerType.apltFeatureClassInDatabase
          ' Unlike the trace and output placeholders, the source placeholder is given a polygon
          ' shape type.
          pApLayer.ShapeType = esriGeometryType.esriGeometryPolygon
        End If

        pGpParm = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "Input_Source_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
        ipArray.Add(pGpParm)
        m_sourcelayerIndex = 2

        pApLayer = Nothing
        If m_iInitTool = 0 Then
          pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, C_AccumulateShape, prjName, True, ApLayer.ApLayerType.apltUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.hasUnknown, ApLayer.ApHas.hasUnknown)
        End If
        If pApLayer Is Nothing Then
          pApLayer = New ApLayer
          pApLayer.TagName = C_AccumulateShape
          pApLayer.LayerType = ApLayer.ApLayerType.apltFeatureClassInDatabase
        End If

        ' Only the output parameter receives prjName; both input parameters pass an empty string.
        pGpParmOut = ApConfigGP.GetGPParameterFromApLayer(prjName, pApLayer, "Output_Accumulated_Shape_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
        ipArray.Add(pGpParmOut)
        m_accumulatelayerIndex = 3

        ' The array is cached only in placeholder mode; project mode rebuilds it on each call so
        ' that it reflects the current project.
        If m_iInitTool <> 0 Then
          m_parametersInit = ipArray
        End If

        '***End of Required***
        Return ipArray
      Catch ex As Exception
        ApConfig.Write2Log(ex.ToString)
      Finally
        ' Forces collection and finalization, so that the COM objects created while building the
        ' parameters are released promptly.
        GC.Collect()
        GC.WaitForPendingFinalizers()
      End Try
      Return Nothing
    End Get
  End Property

  '''<summary>Validate the input parameters and return the error and warning messages</summary>
  Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
    ' Loads the definitions from ParameterInfo when none exist yet and runs UpdateParameters when
    ' the framework requests value updates. It then validates against m_parameters, which after
    ' UpdateParameters is the paramvalues array itself. Any exception is logged and returned as a
    ' single error message.
    Try
      'if no parameters are defined, get the parameters definition from the parameterinfo
      If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
      If updateValues Then UpdateParameters(paramvalues, envMgr)
      If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
      Dim Messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
      Me.UpdateMessages(paramvalues, envMgr, Messages)
      Return Messages
    Catch ex As Exception
      ApConfig.Write2Log(ex.ToString)
      Dim pErrMessages As IGPMessages = New GPMessagesClass
      pErrMessages.AddError(2, ex.Message)
      Return pErrMessages
    End Try

  End Function

  '''<summary>This function is used to execute the tool</summary>
  Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
    Dim pMxDoc As IMxDocument
    Dim pCV As IContentsView
    Dim sr As ISpatialReference = Nothing
    Dim MapMessage As String
    Try
      Dim aoInvalidArgs As IGPMessages
      aoInvalidArgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
      Dim m_maxseverity As Integer
      m_maxseverity = aoInvalidArgs.MaxSeverity

      ' The project manager is resolved again instead of reusing the one from ParameterInfo, with
      ' the same fallback to the application's XML file.
      m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

      If m_apProgMgr Is Nothing Then
        m_apProgMgr = New ApProgworkMgr
        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
      Else
        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
      End If

      Dim pGpVal As IGPValue
      Dim pGpParm As IGPParameter


      ' Each value is read at the position recorded by ParameterInfo and unpacked to its
      ' underlying GP value.
      pGpParm = paramvalues.Element(m_tracelayerindex)
      Dim strTracelayer As IGPValue = m_gpUtilities.UnpackGPValue(pGpParm)

      pGpParm = paramvalues.Element(m_tracelayernextdownfieldIndex)
      Dim strNextDownfield As IGPValue = m_gpUtilities.UnpackGPValue(pGpParm)

      pGpParm = paramvalues.Element(m_sourcelayerIndex)
      Dim strSourcelayer As IGPValue = m_gpUtilities.UnpackGPValue(pGpParm)

      Dim poutParameter As IGPParameter = paramvalues.Element(m_accumulatelayerIndex)
      Dim strAccumulate As IGPValue = m_gpUtilities.UnpackGPValue(poutParameter)

      'Check ApProgMgr in arcmap document

      sr = CType(strSourcelayer, IDEGeoDataset).SpatialReference

      ' hshValue maps each ApLayer tag to the user's GP value. GetApLayersByGPValueCollection
      ' pairs them by tag, so the tags used here must match the ones later passed to
      ' GetApLayerByTagName.
      Dim hshValue As New System.Collections.Hashtable
      Dim ApLayers As New ApLayers
      Dim pApLayer As ApLayer
      Dim pApField As ApField
      ' The trace layer is declared with HYDROID and NEXTDOWNID, both marked as required fields.
      pApLayer = ApLayers.Create("TraceLayer", True)
      With pApLayer.Fields
        pApField = .Create(FD_HYDROID, ApField.ApFieldMustExist.hasMustExist)
        .Add(pApField, pApField.TagName)
        pApField = .Create(FD_NextDownID, ApField.ApFieldMustExist.hasMustExist)
        .Add(pApField, pApField.TagName)
      End With
      ApLayers.Add(pApLayer, pApLayer.TagName)
      hshValue.Add(pApLayer.TagName, strTracelayer)

      pApLayer = ApLayers.Create("SourceLayer", True)
      ApLayers.Add(pApLayer, pApLayer.TagName)
      hshValue.Add(pApLayer.TagName, strSourcelayer)

      'add accumulated shape grid layer for sorting ID table
      pApLayer = ApLayers.Create(C_AccumulateShape, False, 0, 3)
      With pApLayer.Fields
        ' The accumulated output carries integer GRIDID and FEATUREID fields declared with hasMustExistID.
        pApField = .Create("GRIDID", ApField.ApFieldMustExist.hasMustExistID, esriFieldType.esriFieldTypeInteger)
        .Add(pApField, pApField.TagName)
        pApField = .Create(FD_FEATUREID, ApField.ApFieldMustExist.hasMustExistID, esriFieldType.esriFieldTypeInteger)
        .Add(pApField, pApField.TagName)
      End With
      ApLayers.Add(pApLayer, pApLayer.TagName)
      hshValue.Add(pApLayer.TagName, strAccumulate)

      ' Turns the tagged definitions into actual layers, passing the source class's spatial
      ' reference. A non-empty MapMessage stops the tool before anything is written.
      Dim pApLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, ApLayers, hshValue, MapMessage, sr)
      If MapMessage <> "" Then
        message.AddError(2, MapMessage)
        Exit Sub
      End If

      ' TryParse fails on a missing or non-numeric setting, and that leaves debug off.
      If Not Integer.TryParse(m_apProgMgr.GetFunctionParam(m_configNodeName, C_AccumulateShape, "debug"), idebug) Then
        idebug = 0
      End If

      Dim iMaxLoops As Integer
      ' Loop limit handed to MergeShape. A missing or non-integer MaxLoops setting, such as "abc",
      ' gives 1000.
      If Not Integer.TryParse(m_apProgMgr.GetFunctionParam(m_configNodeName, C_AccumulateShape, "MaxLoops"), iMaxLoops) Then
        iMaxLoops = 1000
      End If

      Dim pAcc_pApLayer As ApLayer
      pAcc_pApLayer = pApLayers.GetApLayerByTagName(C_AccumulateShape)

      Dim pSource_pApLayer As ApLayer
      pSource_pApLayer = pApLayers.GetApLayerByTagName("SourceLayer")

      Dim pTrace_pApLayer As ApLayer
      pTrace_pApLayer = pApLayers.GetApLayerByTagName("TraceLayer")

      Dim pAccFC As IFeatureClass
      ' Each resolved layer must be a feature layer; otherwise the cast throws and the handler
      ' below reports the error.
      pAccFC = CType(pAcc_pApLayer.pLayer, IFeatureLayer).FeatureClass


      Dim pTracelyrField As String
      ' The user's chosen field name is taken as text, so the field can be named differently from
      ' the NEXTDOWNID field that the trace layer definition requires.
      pTracelyrField = strNextDownfield.GetAsText()

      Dim pTraceFC As IFeatureClass
      Dim pSourceFC As IFeatureClass
      pTraceFC = CType(pTrace_pApLayer.pLayer, IFeatureLayer).FeatureClass
      pSourceFC = CType(pSource_pApLayer.pLayer, IFeatureLayer).FeatureClass

      'Related layer between Trace and source layer

      If pTrace_pApLayer.FullDataPathFC <> pSource_pApLayer.FullDataPathFC Then
        ' The relationship check runs only when trace and source resolve to different full data
        ' paths; when both are the same class it is skipped. CheckRelatedLayer can supply a
        ' specific message, and a generic one is built only if it leaves the message empty.
        MapMessage = ""
        If CheckRelatedLayer(pTraceFC, pSourceFC, MapMessage) = -1 Then
          If MapMessage = "" Then
            MapMessage = "No relationship was found between " & pTraceFC.AliasName & " and " & pSourceFC.AliasName & "."
          End If
          message.AddError(2, MapMessage)
          Exit Sub
        End If
      End If

      ' The table is opened from the trace class's workspace under the trace alias's base name
      ' plus "_FS". For example, a base name of "Catchment" opens "Catchment_FS".
      Dim pWS As IFeatureWorkspace = CType(CType(pTraceFC, IDataset).Workspace, IFeatureWorkspace)
      Dim mergePath As String = pTraceFC.AliasName
      mergePath = m_apProgMgr.pUtils.pUtilsSup.GetDatasetBaseName(mergePath)
      mergePath = mergePath & C_SplitFT
      Dim piFT As ITable
      piFT = m_apProgMgr.pUtils.OpenTable(pWS, mergePath)

      Dim tempmessage As String
      ' MergeShape returns its summary text, reported as an informational message. A failure
      ' raises, and the handler below reports it as an error.
      tempmessage = ApHydroConfig.MergeShape(m_apProgMgr, pTraceFC, pSourceFC, pAccFC, piFT, pTracelyrField, iMaxLoops, True, False, FD_FEATUREID, trackcancel, message)
      If tempmessage <> "" Then
        message.AddMessage(tempmessage)
      End If

      ' The output is packed as a feature layer value at the output's full data path. It is added
      ' to the map and symbolized only when the geoprocessor's AddOutputsToMap setting is on,
      ' while the parameter text is set to the path in either case.
      If m_gpUtilities.CanAddToMap Then
        pGpVal = m_gpUtilities.CreateParameterValue(pAcc_pApLayer.FullDataPathFC, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
        m_gpUtilities.PackGPValue(pGpVal, poutParameter)

        If m_geoProcessor.AddOutputsToMap Then
          m_gpUtilities.AddToMap(pGpVal, pAcc_pApLayer.Name, False)
          ApConfigGP.ApplySymbology(m_apProgMgr, pAcc_pApLayer)
        End If
        poutParameter.Value.SetAsText(pAcc_pApLayer.FullDataPathFC)
      End If

      ' When the project manager lives in the map, the first contents view is made current and the
      ' table of contents is refreshed, so that the new layer shows.
      If Not ApConfigGP.ApProgMgrInMap Is Nothing Then

        pMxDoc = m_apProgMgr.pMxDoc
        pCV = pMxDoc.ContentsView(0)
        pMxDoc.CurrentContentsView = pCV
        pMxDoc.UpdateContents()
      End If

    Catch ex As Exception
      ' Every exception, including one raised by MergeShape, is reported as an error with its full
      ' text, stack included.
      message.AddError(2, ex.ToString)
    Finally
      ' Runs on every exit path, including the Exit Sub returns above, so the spatial reference's
      ' COM reference is always released.
      If Not sr Is Nothing Then
        Runtime.InteropServices.Marshal.ReleaseComObject(sr)
        sr = Nothing
      End If
    End Try
  End Sub

  '''<summary>Distinguish your tool in the ArcCatalog and ArcToolbox windows with a full name (Toolset.ToolName)</summary> 
  Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
    Get
      'empty namespace
      Dim nameFactory As IGPFunctionFactory = New AHGPFunctionFactory
      ' The factory resolves the function name from the same constant that Name returns.
      Return CType(nameFactory.GetFunctionName(C_AccumulateShape), IName)

    End Get
  End Property

  '''<summary>Return the ArcMap renderer for this tool's output</summary>
  Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
    ' Returning Nothing leaves the output with default rendering.
    Return Nothing
  End Function

  '''<summary>Help context ID of the tool</summary> 
  Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
    Get
      Return m_helpContextID
    End Get
  End Property

  '''<summary>Used to activate help for your tool</summary> 
  Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
    Get
      Return "arc_hydro_toolbox.chm"
    End Get
  End Property

  '''<summary>Used to flag the tool that requires a special license to run</summary>
  Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
    ' No license check is made; the tool always reports itself as licensed.
    Return True
  End Function

  '''<summary>Metadata file of the tool</summary> 
  Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
    Get
      Return m_metaDataFile
    End Get
  End Property

  '''<summary>Custom dialog of the tool</summary> 
  Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
    Get
      ' Nothing means the standard geoprocessing dialog is used.
      Return Nothing
    End Get
  End Property

  ReadOnly Property IGPFunction2_DialogCLSID() As UID
    Get
    End Get
  End Property

  ReadOnly Property IGPFunction2_DisplayName() As String
    Get
    End Get
  End Property


  Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
  End Sub

  Sub IGPFunction2_Execute(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
    Me.Execute1(paramvalues, TrackCancel, envMgr, message)
  End Sub

  ReadOnly Property IGPFunction2_FullName() As IName
    Get
    End Get
  End Property

  Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
  End Function

  Function IGPFunction2_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
    Return Me.GetRenderer1(pParam)
  End Function

  ReadOnly Property IGPFunction2_HelpContext() As Integer
    Get
    End Get
  End Property

  ReadOnly Property IGPFunction2_HelpFile() As String
    Get
    End Get
  End Property

  Public Function IsLicensed1() As Boolean
  End Function

  Function IGPFunction2_IsLicensed() As Boolean
    Return Me.IsLicensed1()
  End Function

  ReadOnly Property IGPFunction2_MetadataFile() As String
    Get
    End Get
  End Property

  ReadOnly Property IGPFunction2_Name() As String
    Get
    End Get
  End Property

  ReadOnly Property IGPFunction2_ParameterInfo() As IArray
    Get
    End Get
  End Property

  '''<summary>This function validates the values of the parameters, and returns error and warming messages.  Any parameter values made with UpdateParameters will already exist in the parameters variable.  Messages generated from this function will automatically be displayed on the tool dialog.  Use the “message” variable to return any messages; otherwise it should be returned as Nothing in this function.  This function will be called internally by Tool Validator.</summary> 
  Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
    Try
      If Messages.IsError Then
      End If

    Catch ex As Exception
      ApConfig.Write2Log(ex.ToString)
    End Try
  End Sub
  '''<summary>This sub is used to update parameters after the paramvalues are changed by users.</summary> 
  Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
    ' On the first call after placeholder mode, switches to project mode and rebuilds the
    ' definitions from the project. Default text is then copied into the leading parameters that
    ' are still empty.
    Try
      If m_iInitTool <> 0 Then
        m_iInitTool = 0
        m_parameters = Me.ParameterInfo 'create ParameterInfo with project
        If Not m_parameters Is Nothing Then
          Dim i As Integer
          For i = 0 To m_parameters.Count - 1
            Dim paramvar As IGPParameter3 = paramvalues.Element(i)
            Dim gpval As IGPValue = m_gpUtilities.UnpackGPValue(paramvar)
            ' Copying stops at the first parameter the user has already filled. If parameter 0 is
            ' empty and parameter 1 has text, only parameter 0 receives its project default.
            If gpval.GetAsText <> "" Then Exit For
            Dim param As IGPParameter = m_parameters.Element(i)
            Dim gpval0 As IGPValue = m_gpUtilities.UnpackGPValue(param)
            gpval.SetAsText(gpval0.GetAsText)
            m_gpUtilities.PackGPValue(gpval, paramvar)
          Next
        End If
      End If
      ' From here on, m_parameters holds the live values, so later Validate calls check against
      ' them.
      m_parameters = paramvalues


      Dim pGPParm As IGPParameter
      Dim pGPValInput As IGPValue
      Dim pGPValOutput As IGPValue

      'If not initialized yet, derived output parameters will not be updated at all
      'Otherwise they will remain previously generated values and will prevent re-initializing

      pGPParm = paramvalues.Element(m_sourcelayerIndex)
      pGPValInput = m_gpUtilities.UnpackGPValue(pGPParm)
      ' Once a source class is chosen, the output's properties are derived from it and the
      ' environment, then packed back into the output parameter.
      If Not pGPValInput.IsEmpty Then
        Dim pGPParmOutput As IGPParameter = paramvalues.Element(m_accumulatelayerIndex)
        pGPValOutput = m_gpUtilities.UnpackGPValue(pGPParmOutput)
        ApConfigGP.UpdateOutputProperties(pEnvMgr, pGPValInput, pGPValOutput)
        m_gpUtilities.PackGPValue(pGPValOutput, pGPParmOutput)
      End If

    Catch ex As Exception
      ApConfig.Write2Log(ex.ToString)
    End Try
  End Sub
  '''<summary>This function validates the values of the parameters, and returns error and warming messages.  Any parameter values made with UpdateParameters will already exist in the parameters variable.  Messages generated from this function will automatically be displayed on the tool dialog.  Use the “message” variable to return any messages; otherwise it should be returned as Nothing in this function.  This function will be called internally after UpdateMessages.</summary> 
  Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
  End Function

  Function IGPFunction2_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
    Return Me.Validate1(paramvalues, updateValues, envMgr)
  End Function

#End Region

#Region "Private methods"

#End Region

  ''' <summary>
  ''' Returns 0 when the trace class takes part in a relationship class whose origin or destination
  ''' alias equals the source alias; otherwise it returns -1. Different workspace paths give -1 with
  ''' a message. An exception also leaves -1, because every success returns before reaching the
  ''' handler.
  ''' </summary>
  Private Function CheckRelatedLayer(ByRef pFCTrace As IFeatureClass, ByRef pFCSource As IFeatureClass, ByRef exmessage As String) As Integer
    Dim relClsLong As IRelationshipClass
    Dim pRelClasses As IEnumRelationshipClass
    Dim bFlagLong As Integer = -1
    Try
      Dim pDS_Source As IDataset = pFCSource
      Dim pDS_Trace As IDataset = pFCTrace
      If pDS_Source.Workspace.PathName <> pDS_Trace.Workspace.PathName Then
        exmessage = pFCTrace.AliasName & " and " & pFCSource.AliasName & " must belong to the same workspace."
        Return bFlagLong
      End If

      ' relate path for Source to Trace
      ' if relationship is found, first class is the origin and second class is the destination
      pRelClasses = pFCTrace.RelationshipClasses(esriRelRole.esriRelRoleAny)
      ' Relationship classes are taken from the trace class in any role, so a match is found
      ' whether the source is the origin or the destination.
      relClsLong = pRelClasses.Next
      Do While Not relClsLong Is Nothing
        ' Matching uses alias names, not dataset identity.
        If relClsLong.OriginClass.AliasName = pFCSource.AliasName Then
          bFlagLong = 0
          Return bFlagLong
        End If
        If relClsLong.DestinationClass.AliasName = pFCSource.AliasName Then
          bFlagLong = 0
          Return bFlagLong
        End If
        relClsLong = pRelClasses.Next
      Loop
    Catch ex As Exception
    End Try
    Return bFlagLong
  End Function

End Class
