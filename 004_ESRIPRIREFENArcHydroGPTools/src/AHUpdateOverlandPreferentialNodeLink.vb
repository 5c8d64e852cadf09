' A geoprocessing tool that builds preferential node and link feature classes from catchment, sink
' point, hydro edge, drainage boundary and DEM inputs. ParameterInfo resolves an ApProgworkMgr and
' config node, then builds seven parameters in a fixed order and records each position in an index
' field. Validate, UpdateParameters and Execute read parameter values through those index fields
' and through m_gpUtilities, so they rely on ParameterInfo having run first. Execute wraps each
' value in an ApLayer with its expected fields and resolves them all in one call. It then runs
' UpdateOverlandPreferentialNodeLink and then AddLinearStructureToPreferentialLink, stopping at
' the first error text. When the map allows it, Execute packs both outputs back into their
' parameters and adds them to the map with symbology.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml
Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApHydro

Public Class AHUpdateOverlandPreferentialNodeLink
   Implements IGPFunction2

#Region "Class member variables"
   ''' <summary>
   ''' Used in Execute only to read its AddOutputsToMap setting, which together with CanAddToMap
   ''' decides whether outputs go to the map.
   ''' </summary>
   Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
   ''' <summary>
   ''' Created lazily in ParameterInfo and not elsewhere, yet Validate, UpdateParameters and Execute
   ''' all call through it to unpack, validate and pack values.
   ''' </summary>
   Private m_gpUtilities As IGPUtilities2
   ''' <summary>
   ''' Validate fills this once from ParameterInfo, and UpdateParameters then overwrites it with the
   ''' current parameter values.
   ''' </summary>
   Private m_parameters As IArray
   ''' <summary>
   ''' Returned as-is by MetadataFile, and the help context ID below is returned by HelpContext.
   ''' </summary>
   Private m_metaDataFile As String = "UpdatePreferentialNodeLink_archydro.xml"
   Private m_helpContextID As Long = 60080106
   ''' <summary>
   ''' Full path of ArcHydroTools.xml under ApConfig.AppPath, set only when no program manager is
   ''' found in the map and the config is loaded from disk.
   ''' </summary>
   Private m_ahdName As String
   ''' <summary>
   ''' Set only when a program manager is found in the map, from the map element name; in the
   ''' fallback path it keeps whatever value it already had.
   ''' </summary>
   Private m_ahProjName As String
   ''' <summary>
   ''' Program manager shared by ParameterInfo, UpdateParameters and Execute for every layer lookup.
   ''' </summary>
   Private m_apProgMgr As ApProgworkMgr
   ''' <summary>
   ''' Passed to GetProgMgrInMap before it has been set, and replaced by the node name that LoadXml
   ''' returns when the config is loaded from the application folder.
   ''' </summary>
   Private m_configNodeName As String
   'input
   Private m_sinkPointIndex As Integer
   ''' <summary>
   ''' The index fields, with m_sinkPointIndex above, are set by ParameterInfo to the order
   ''' parameters are added: catchment 0, sink point 1, hydro edge 2, drainage boundary 3, DEM 4,
   ''' preferential node 5, preferential link 6.
   ''' </summary>
   Private m_hydroEdgeIndex As Integer
   Private m_catchmentIndex As Integer
   Private m_demGridIndex As Integer
   Private m_dbIndex As Integer
   Private m_linkIndex As Integer
   Private m_nodeIndex As Integer
   Private m_toleranceIndex As Integer
#End Region
#Region "IGPFunction Interface Implementation"
   ''' <summary>
   ''' FullName passes this string to the function factory, so it must match the name the factory
   ''' knows the tool by.
   ''' </summary>
   Public ReadOnly Property Name() As System.String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
       Get
           Return ("UpdatePreferentialNodeLink")
       End Get
   End Property

   Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
       Get
           Return ("Update Preferential Node Link Schema")
       End Get
   End Property

   Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
       Get
           ' Looks up this tool's function name in AHGPFunctionFactory by Name and returns it as
           ' an IName.
           Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
           Return CType(factory.GetFunctionName(Me.Name), IName)
       End Get
   End Property

   ''' <summary>
   ''' The body is empty, so it returns Nothing for every parameter.
   ''' </summary>
   Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

   End Function

   Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
       Get
           Return (m_helpContextID)
       End Get
   End Property

   Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
       Get
           Return ("arc_hydro_toolbox.chm")
       End Get
   End Property

   ''' <summary>
   ''' Returns True unconditionally, so the tool never reports itself as unlicensed.
   ''' </summary>
   Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
       Return True
   End Function

   Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
       Get
           Return (m_metaDataFile)
       End Get
   End Property

   ''' <summary>
   ''' No dialog class ID is supplied.
   ''' </summary>
   Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
       Get
           Return Nothing
       End Get
   End Property

   Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
       Get
           Try

               ' Created only once per instance; later calls reuse the same utilities object.
               If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
               ' First tries the program manager attached to the current map. If none is found, a
               ' new manager loads ArcHydroTools.xml from the application path, and the node name
               ' it returns drives the later layer lookups. If one is found, the project name
               ' comes from the active map's element name.
               m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
               If m_apProgMgr Is Nothing Then
                   m_apProgMgr = New ApProgworkMgr
                   m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                   m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
               Else
                   m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
               End If
               ' The order of the Add calls below fixes each parameter's position, and every index
               ' field is assigned the matching position right after its Add.
               Dim np As IArray = New ESRI.ArcGIS.esriSystem.Array
               Dim gpParam, gpParam2 As IGPParameterEdit3
               gpParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
               gpParam2 = New ESRI.ArcGIS.Geoprocessing.GPParameter
               Dim pApLayer As ApLayer
               Dim paramName As String

               ' Each GetApLayer call looks up the configured layer for a tag. Input parameters
               ' are built with an empty name, while output parameters pass paramName as it stands
               ' after their GetApLayer call.
               pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", paramName, True, ApLayer.ApLayerType.ApUnknownLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.UnKnown, ApLayer.ApHas.UnKnown, Nothing)
               gpParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
               np.Add(gpParam)
               ' If parameters are reordered, these literals must change with them, because every
               ' other method reads values only through the index fields.
               m_catchmentIndex = 0

               pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoint", paramName, True, ApLayer.ApLayerType.ApUnknownLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.UnKnown, ApLayer.ApHas.UnKnown, Nothing)
               gpParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_sinkpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
               np.Add(gpParam)
               m_sinkPointIndex = 1

               pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", paramName, True, ApLayer.ApLayerType.ApUnknownLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.UnKnown, ApLayer.ApHas.UnKnown, Nothing)
               gpParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_hydroedge_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
               np.Add(gpParam)
               m_hydroEdgeIndex = 2

               pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageBoundary", paramName, True, ApLayer.ApLayerType.ApUnknownLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.UnKnown, ApLayer.ApHas.UnKnown, Nothing)
               gpParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_drainageboundary_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
               np.Add(gpParam)
               m_dbIndex = 3

               pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", paramName, True, ApLayer.ApLayerType.ApUnknownLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.UnKnown, ApLayer.ApHas.UnKnown, Nothing)
               gpParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_terrain_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
               np.Add(gpParam)
               m_demGridIndex = 4

               ' Both output parameters use gpParam2 and the Output direction, so they are the
               ' ones Execute later repacks with the created feature class paths.
               pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialNode", paramName, True, ApLayer.ApLayerType.ApUnknownLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.UnKnown, ApLayer.ApHas.UnKnown, Nothing)
               gpParam2 = ApConfigGP.GetGPParameterFromApLayer(paramName, pApLayer, "out_preferentialnode_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
               np.Add(gpParam2)
               m_nodeIndex = 5

               pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialLink", paramName, True, ApLayer.ApLayerType.ApUnknownLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.UnKnown, ApLayer.ApHas.UnKnown, Nothing)
               gpParam2 = ApConfigGP.GetGPParameterFromApLayer(paramName, pApLayer, "out_preferentiallink_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
               np.Add(gpParam2)
               m_linkIndex = 6


               Return np
           Catch ex As Exception
               ' On any exception the error is logged and nothing is assigned to the return value,
               ' so the getter yields Nothing.
               ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

           Finally
               ' Forces a collection and waits for finalizers, so runtime wrappers of COM objects
               ' created while building parameters are finalized before the getter returns.
               GC.Collect()
               GC.WaitForPendingFinalizers()
           End Try

       End Get
   End Property

   Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
       Try
           ' Parameter definitions are built only on the first call and cached for later
           ' validations.
           If m_parameters Is Nothing Then
               m_parameters = Me.ParameterInfo
           End If
           ' Runs before InternalValidate, so the field updates for the output parameters are
           ' already applied when validation messages are produced.
           If (updateValues) Then
               UpdateParameters(paramvalues, envMgr)
           End If
           Dim gpMessages As IGPMessages
           gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
           ' UpdateMessages adds nothing further, returning early when an error is present.
           UpdateMessages(paramvalues, envMgr, gpMessages)
           Return gpMessages
       Catch ex As Exception
           ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
           ' Exceptions are not rethrown; they become a single error message with code 2 returned
           ' to the framework.
           Dim errMsgs As IGPMessages = New GPMessagesClass
           errMsgs.AddError(2, ex.Message)
           Return errMsgs
       End Try
   End Function

   Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
       Try
           ' From here on m_parameters holds the current values rather than the definitions built
           ' by ParameterInfo.
           m_parameters = paramvalues

           ' Builds a template PreferentialNode layer with four fields marked as required.
           ' UpdateGPParameterWithFields compares it with the configured layer to update the
           ' output parameter.
           Dim myApLayers As New ApLayers
           Dim myApLayer As ApLayer
           myApLayer = myApLayers.Create("PreferentialNode", True)
           With myApLayer.Fields
               Dim fld As ApField
               fld = .Create("HYDROID", ApField.ApFieldMustExist.True)
               .Add(fld, fld.TagName)
               fld = .Create("SINKID", ApField.ApFieldMustExist.True)
               .Add(fld, fld.TagName)
               fld = .Create("DRAINID", ApField.ApFieldMustExist.True)
               .Add(fld, fld.TagName)
               fld = .Create("ISCONNECTED", ApField.ApFieldMustExist.True)
               .Add(fld, fld.TagName)
           End With
           'update alias
           Dim gpParam As IGPParameter
           ' Reads the node output through m_nodeIndex, which ParameterInfo set to 5.
           gpParam = CType(paramvalues.Element(m_nodeIndex), IGPParameter)
           Dim pApLayer As ApLayer
           Dim Value As IGPValue
           Dim testStr As String
           Value = m_gpUtilities.UnpackGPValue(gpParam)
           ' Runs only when the output already has a value; testStr is reset to an empty string
           ' before each lookup.
           If Not Value.IsEmpty() Then
               testStr = ""
               pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, myApLayer.TagName, testStr, True, ApLayer.ApLayerType.ApUnknownLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.UnKnown, ApLayer.ApHas.UnKnown, Nothing)
               ApConfigGP.UpdateGPParameterWithFields(gpParam, myApLayer, pApLayer)
           End If

           ' Same steps for the PreferentialLink output, with six required fields instead of four.
           myApLayer = myApLayers.Create("PreferentialLink", True)
           With myApLayer.Fields
               Dim fld As ApField
               fld = .Create("HYDROID", ApField.ApFieldMustExist.True)
               .Add(fld, fld.TagName)
               fld = .Create("FNID", ApField.ApFieldMustExist.True)
               .Add(fld, fld.TagName)
               fld = .Create("TNID", ApField.ApFieldMustExist.True)
               .Add(fld, fld.TagName)
               fld = .Create("FEATUREID1", ApField.ApFieldMustExist.True)
               .Add(fld, fld.TagName)
               fld = .Create("FEATUREID2", ApField.ApFieldMustExist.True)
               .Add(fld, fld.TagName)
               fld = .Create("ISFLIPPED", ApField.ApFieldMustExist.True)
               .Add(fld, fld.TagName)
           End With

           'update alias
           gpParam = CType(paramvalues.Element(m_linkIndex), IGPParameter)
           Value = m_gpUtilities.UnpackGPValue(gpParam)
           If Not Value.IsEmpty() Then
               testStr = ""
               pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, myApLayer.TagName, testStr, True, ApLayer.ApLayerType.ApUnknownLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.UnKnown, ApLayer.ApHas.UnKnown, Nothing)
               ApConfigGP.UpdateGPParameterWithFields(gpParam, myApLayer, pApLayer)
           End If
       Catch ex As Exception
           ' Errors are logged and swallowed, so Validate still goes on to InternalValidate.
           ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
       End Try
   End Sub

   Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
       Try
           ' Stops as soon as validation has reported an error; otherwise no further messages are
           ' added.
           If (Messages.IsError()) Then
               Return
           End If

       Catch ex As Exception
           ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
       End Try


   End Sub

   ' Geodatabase Geometry library
   Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
       ' Declared outside Try so the Finally block can release it. It stays Nothing if execution
       ' fails before the spatial reference is read.
       Dim pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
       Try
           ' Resolves the program manager again with the same fallback as ParameterInfo,
           ' refreshing the config node and project name used by the lookups below.
           m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
           If m_apProgMgr Is Nothing Then
               m_apProgMgr = New ApProgworkMgr
               m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
               m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
           Else
               m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
           End If

           ' The debug level read from ApConfigBasic is passed unchanged to both ArcHydroOp calls.
           Dim debug As Integer = ApConfigBasic.ProgDebugLevel
           Dim gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
           Dim Value As ESRI.ArcGIS.Geodatabase.IGPValue

           ' Every value is unpacked by the index recorded in ParameterInfo; the node and link
           ' parameters are kept so their values can be replaced after execution.
           gpParam = CType(paramvalues.Element(m_catchmentIndex), IGPParameter)
           Dim catchFc As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
           gpParam = CType(paramvalues.Element(m_sinkPointIndex), IGPParameter)
           Dim sinkFc As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
           gpParam = CType(paramvalues.Element(m_hydroEdgeIndex), IGPParameter)
           Dim hydroedgeFc As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
           gpParam = CType(paramvalues.Element(m_dbIndex), IGPParameter)
           Dim dbFc As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
           gpParam = CType(paramvalues.Element(m_demGridIndex), IGPParameter)
           Dim demGrid As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
           Dim linkParam As IGPParameter = CType(paramvalues.Element(m_linkIndex), IGPParameter)
           Dim linkFc As IGPValue = m_gpUtilities.UnpackGPValue(linkParam)
           Dim nodeParam As IGPParameter = CType(paramvalues.Element(m_nodeIndex), IGPParameter)
           Dim nodeFc As IGPValue = m_gpUtilities.UnpackGPValue(nodeParam)

           ' Each ApLayer goes into pApLayers and its GP value into pLayerHt under the same tag
           ' name. Hashtable.Add throws on a duplicate key, so each tag may appear only once.
           Dim pLayerHt As New Hashtable
           Dim pApLayers As New ApLayers
           Dim pApLayer As ApLayer
           Dim pField As ApField

           pApLayer = pApLayers.Create("Catchment", True)
           With pApLayer.Fields
               ' Input layers list their fields with ApFieldMustExist.UnKnown, while both output
               ' layers below mark every field as True.
               pField = .Create("HYDROID", ApField.ApFieldMustExist.UnKnown)
               .Add(pField, pField.TagName)
           End With
           pApLayers.Add(pApLayer, pApLayer.TagName)
           pLayerHt.Add(pApLayer.TagName, catchFc)

           pApLayer = pApLayers.Create("SinkPoint", True)
           With pApLayer.Fields
               pField = .Create("HYDROID", ApField.ApFieldMustExist.UnKnown)
               .Add(pField, pField.TagName)
           End With
           pApLayers.Add(pApLayer, pApLayer.TagName)
           pLayerHt.Add(pApLayer.TagName, sinkFc)

           pApLayer = pApLayers.Create("HydroEdge", True)
           With pApLayer.Fields
               pField = .Create("DRAINID", ApField.ApFieldMustExist.UnKnown)
               .Add(pField, pField.TagName)
               pField = .Create("FLOWDIR", ApField.ApFieldMustExist.UnKnown)
               .Add(pField, pField.TagName)
               pField = .Create("ISPREFERRED", ApField.ApFieldMustExist.UnKnown)
               .Add(pField, pField.TagName)
               pField = .Create("FTYPE", ApField.ApFieldMustExist.UnKnown)
               .Add(pField, pField.TagName)
           End With
           pApLayers.Add(pApLayer, pApLayer.TagName)
           pLayerHt.Add(pApLayer.TagName, hydroedgeFc)

           ' DrainageBoundary is registered with no field requirements, and DEM below gets no
           ' fields at all.
           pApLayer = pApLayers.Create("DrainageBoundary", True)
           With pApLayer.Fields
           End With
           pApLayers.Add(pApLayer, pApLayer.TagName)
           pLayerHt.Add(pApLayer.TagName, dbFc)

           ' Outputs are created with False, an ApFeatureLayer type and GeoDBFc creation, unlike
           ' the inputs, which are created with True only.
           pApLayer = pApLayers.Create("PreferentialNode", False, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.GeoDBFc)
           With pApLayer.Fields
               pField = .Create("HYDROID", ApField.ApFieldMustExist.True)
               .Add(pField, pField.TagName)
               pField = .Create("SINKID", ApField.ApFieldMustExist.True)
               .Add(pField, pField.TagName)
               pField = .Create("DRAINID", ApField.ApFieldMustExist.True)
               .Add(pField, pField.TagName)
               pField = .Create("ISCONNECTED", ApField.ApFieldMustExist.True)
               .Add(pField, pField.TagName)
           End With
           pApLayers.Add(pApLayer, pApLayer.TagName)
           pLayerHt.Add(pApLayer.TagName, nodeFc)

           pApLayer = pApLayers.Create("PreferentialLink", False, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.GeoDBFc)
           With pApLayer.Fields
               pField = .Create("HYDROID", ApField.ApFieldMustExist.True)
               .Add(pField, pField.TagName)
               pField = .Create("FNID", ApField.ApFieldMustExist.True)
               .Add(pField, pField.TagName)
               pField = .Create("TNID", ApField.ApFieldMustExist.True)
               .Add(pField, pField.TagName)
               pField = .Create("FEATUREID1", ApField.ApFieldMustExist.True)
               .Add(pField, pField.TagName)
               pField = .Create("FEATUREID2", ApField.ApFieldMustExist.True)
               .Add(pField, pField.TagName)
               pField = .Create("ISFLIPPED", ApField.ApFieldMustExist.True)
               .Add(pField, pField.TagName)
           End With
           pApLayers.Add(pApLayer, pApLayer.TagName)
           pLayerHt.Add(pApLayer.TagName, linkFc)

           pApLayer = pApLayers.Create("DEM", True)
           pApLayers.Add(pApLayer, pApLayer.TagName)
           pLayerHt.Add(pApLayer.TagName, demGrid)

           ' The catchment value must cast to IDEGeoDataset; otherwise an InvalidCastException
           ' reaches the Catch below. Its spatial reference is passed to the layer resolution
           ' call.
           pSpatialRef = CType(catchFc, IDEGeoDataset).SpatialReference

           Dim pApLayers2 As ApLayers
           Dim errMsg As String
           'add two new layer in the apLayers;add layers in plyerHt to apLayers
           pApLayers2 = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, _
                                                                pLayerHt, errMsg, pSpatialRef, "", False)
           'if not found we force it failed?
           If errMsg <> "" Then
               ' A non-empty errMsg from resolving the layers is reported as error code 2, and
               ' nothing further runs.
               message.AddError(2, errMsg)
               Return
           End If
           ' Both ArcHydroOp calls work on the same resolved pApLayers2. The second runs only if
           ' the first leaves errMsg empty.
           ArcHydroOp.UpdateOverlandPreferentialNodeLink(pApLayers2, _
                                                            debug, trackcancel, message, errMsg, False)
           If errMsg <> "" Then
               message.AddError(2, errMsg)
               Return
           End If

           ' addLinear is fixed at True and passed to AddLinearStructureToPreferentialLink.
           Dim addLinear As Boolean = True
           ArcHydroOp.AddLinearStructureToPreferentialLink(pApLayers2, debug, trackcancel, message, errMsg, addLinear, False)

           If errMsg <> "" Then
               message.AddError(2, errMsg)
               Return
           End If

           ' Outputs are added only when the utilities can add to the map and the geoprocessor's
           ' AddOutputsToMap setting is on; otherwise both output parameters keep their original
           ' values.
           If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
               pApLayer = pApLayers2.GetApLayerByTagName("PreferentialNode")
               ' Builds a feature layer value from the created feature class path and packs it
               ' into the node parameter. It then adds the value to the map under the layer name,
               ' applies symbology and sets the parameter text to the same path.
               Value = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, _
                             New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
               m_gpUtilities.PackGPValue(Value, nodeParam)
               m_gpUtilities.AddToMap(Value, pApLayer.Name, False, Nothing)

               ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
               nodeParam.Value.SetAsText(pApLayer.FullDataPathFC)

               ' Same steps for the PreferentialLink output, using linkParam.
               pApLayer = pApLayers2.GetApLayerByTagName("PreferentialLink")
               Value = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, _
                             New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
               m_gpUtilities.PackGPValue(Value, linkParam)
               m_gpUtilities.AddToMap(Value, pApLayer.Name, False, Nothing)

               ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
               linkParam.Value.SetAsText(pApLayer.FullDataPathFC)

           End If

           Return
       Catch ex As Exception

           ' The exception is logged, and its full text, not just the message, is added as error
           ' code 2.
           ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
           message.AddError(2, ex.ToString)
           Return

       Finally
           ' Releases the spatial reference's COM object whether execution succeeded, returned
           ' early or threw, and clears the variable afterwards.
           If Not pSpatialRef Is Nothing Then
               System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialRef)
               pSpatialRef = Nothing
           End If
       End Try

   End Sub

#End Region

#Region "IGPFunction2 Interface"

   ''' <summary>
   ''' These private IGPFunction_ members carry no Implements clause, so they are reachable only
   ''' inside the class and simply forward to the public members.
   ''' </summary>
   Private Function IGPFunction_GetRenderer(ByVal pParam As IGPParameter) As Object

   End Function
   Private ReadOnly Property IGPFunction_ParameterInfo() As IArray
       Get
           Return Me.ParameterInfo
       End Get
   End Property
   Private ReadOnly Property IGPFunction_DialogCLSID() As UID
       Get
           Return Me.DialogCLSID
       End Get
   End Property
   Private ReadOnly Property IGPFunction_DisplayName() As String
       Get
           Return Me.DisplayName
       End Get
   End Property
   ''' <summary>
   ''' Forwards unchanged to Execute, so all run logic lives in one place.
   ''' </summary>
   Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
       Me.Execute(paramvalues, trackcancel, envMgr, message)
   End Sub
   Private ReadOnly Property IGPFunction_FullName() As IName
       Get
           Return Me.FullName
       End Get
   End Property
   Private ReadOnly Property IGPFunction_HelpContext() As Integer
       Get
           Return Me.HelpContext
       End Get
   End Property
   Private ReadOnly Property IGPFunction_HelpFile() As String
       Get
           Return Me.HelpFile
       End Get
   End Property
   Private Function IGPFunction_IsLicensed() As Boolean
       Return Me.IsLicensed()
   End Function
   Private ReadOnly Property IGPFunction_MetadataFile() As String
       Get
           Return Me.MetadataFile
       End Get
   End Property
   Private ReadOnly Property IGPFunction_Name() As String
       Get
           Return Me.Name
       End Get
   End Property
   Private Function IGPFunction_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
       Return Me.Validate(paramvalues, updateValues, envMgr)
   End Function
#End Region
End Class
