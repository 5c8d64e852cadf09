' Runs the DrainageConnectivityCharacterization operation as an ArcGIS geoprocessing tool.
' ParameterInfo builds the parameter array in a fixed order and stores each position in an index
' field. Validate and UpdateParameters keep the dialog values in step with the ArcHydro
' configuration. Execute reads the values back by those same indexes and pairs each value with an
' ApLayer schema in a hashtable keyed by tag name. It resolves the pairs through ApConfigGP, runs
' ArcHydroOp and adds the outputs to the map. m_iInitTool switches ParameterInfo between
' placeholder mode and config mode, so UpdateParameters must run before the config-backed
' parameters appear.
#Region "Imports"

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApFramework

#End Region


'****************************************************************************************************************
'This class calls the DrainageConnectivityCharacterization function in ap module
'
'Notes to change the class name, you need to change the instanced class name in ArcHydroGPToolbox
'Add\Name\Add\Custom to add a new custom tool, make sure the NAME is identical to the change class name here
'****************************************************************************************************************
''' <summary>
''' This geoprocessing tool declares nine parameters: six inputs and three outputs. It fills them
''' from the ArcHydro config, hands the resolved layers to
''' ArcHydroOp.DrainageConnectivityCharacterization in Execute, and then adds the three outputs to
''' the map.
''' </summary>
Public Class AHDrainageConnectivityCharacterization
    Implements IGPFunction2    ' all tool must head with AH* for ArcHydro*,WSHP* for Watershed Processing*, Class name MUST match full file name
    ''' <summary>
    ''' Only read in Execute, where its AddOutputsToMap setting and m_gpUtilities.CanAddToMap must
    ''' both be True before outputs are added to the map.
    ''' </summary>
    Private m_geoProcessor As Geoprocessor = New GeoProcessor
    ''' <summary>
    ''' Created on demand in ParameterInfo (config mode) and in Validate. UpdateParameters and
    ''' Execute use it without a null check, so one of those two must have run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2

    ''' <summary>
    ''' Reference parameter array that InternalValidate checks values against. Validate fills it
    ''' from ParameterInfo when empty, and UpdateParameters replaces it with the live paramvalues
    ''' array.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Metadata file name handed to the framework through MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "DrainageConnectivityCharacterization_archydro.xml"  'give the xml file name here

    ''' <summary>
    ''' Topic id returned by HelpContext, which converts this Long to Integer on return; the value
    ''' fits in the Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60080208
    ''' <summary>
    ''' m_ahdName is set only when no manager is attached to the map, and holds ApConfig.AppPath
    ''' followed by ArcHydroTools.xml. m_ahProjName is set only when a manager is found, from the
    ''' map element name, and is then passed to every GetApLayer lookup.
    ''' </summary>
    Private m_ahdName, m_ahProjName As String
    ''' <summary>
    ''' Manager through which all configuration lookups go. It is either taken from the map document
    ''' or created new and loaded from the xml file.
    ''' </summary>
    Private m_apProgMgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr
    ''' <summary>
    ''' Passed into GetProgMgrInMap, and overwritten by the value LoadXml returns when the xml file
    ''' is loaded directly.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Each index field records a parameter's position in the array ParameterInfo builds: 0 to 8 in
    ''' the order of the Add calls. UpdateParameters and Execute pick elements out of paramvalues
    ''' with these values, so reordering the Add calls without changing the assignments would hand
    ''' the wrong datasets to the operation.
    ''' </summary>
    Private m_drainageAreaIndex As Integer
    Private m_demGridIndex As Integer

    Private m_drainageBoundaryIndex As Integer
    Private m_drainConnIndex As Integer
    Private m_externalBoundaryIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_drainagePointIndex As Integer

   Private m_hydroEdgeIndex, m_HydroJunctionIndex, m_boundaryDrainageLineIndex As Integer
  
    ''' <summary>
    ''' Any nonzero value means placeholder mode: ParameterInfo builds ApLayers without reading
    ''' config and caches the result. UpdateParameters sets it to 0 on its first call, and from then
    ''' on ParameterInfo reads config on every call. The value is also passed on to
    ''' GetGPParameterFromApLayer.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cache of the placeholder parameter array. While m_iInitTool is nonzero, every call after the
    ''' first returns this same array.
    ''' </summary>
    Private m_parametersInit As IArray

#Region "Arguments Definition"

    'give this dialog an internal tool name
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            ' Same string that FullName passes to AHGPFunctionFactory.GetFunctionName, so both
            ' lookups resolve to this tool.
            Return "DrainageConnectivityCharacterization"
        End Get
    End Property

    'this display name will show in the ArcCatolog
    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Drainage Connectivity Characterization"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory
            factory = New AHGPFunctionFactory
            ' The name object comes from the toolbox factory by internal tool name, not from this
            ' instance.
            Return factory.GetFunctionName("DrainageConnectivityCharacterization")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' Always reports the tool as licensed; the Spatial Analyst license is checked at the start
        ' of Execute, where a failure stops the run with an error.
        Return True
    End Function

  
    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is supplied for this tool.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                ' Handed to each config GetApLayer call and later passed only to the three output
                ' parameters. In placeholder mode no lookup happens, so nothing is ever assigned
                ' to it.
                Dim pCatalogConnectionInString As String '' gdb Name or shape file name get return from GetApLayer() function
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilities
                    End If
                    ' Looks first for a manager attached to the open map document; when none
                    ' exists, it loads ArcHydroTools.xml from the application path and takes the
                    ' config node name from that load.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then   'if not defined in the map document
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' Placeholder mode: the first call falls through and builds the array, and
                    ' later calls return the cached copy unchanged.
                    If m_parametersInit IsNot Nothing Then
                        Return m_parametersInit
                    End If
                End If

                ' Each of the nine blocks below follows one pattern. It takes an ApLayer by tag
                ' name from config (config mode) or makes a bare one with only a tag name and
                ' layer type (placeholder mode). It turns that layer into a required parameter
                ' with a fixed parameter name and direction, adds it to the array and records its
                ' position.
                Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim gdb_dem As IGPParameter = New GPParameter
                Dim gdb_hydroEdge, gdb_HydroJunction, gdb_boundaryDrainageLine As IGPParameterEdit3
                Dim gdb_flowDirGrid, gdb_drainageArea, gdb_drainageBoundary, gdb_drainagePoint, gdb_drainConn As IGPParameter
                Dim pApLayer As ApLayer ''variable for all datasets
                If m_iInitTool = 0 Then ''in ArcGIS, get from config
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", pCatalogConnectionInString)
                Else ''set directly
                    pApLayer = New ApLayer
                    pApLayer.TagName = "DEM"
                    pApLayer.LayerType = ApLayer.ApLayerType.GridLayer
                End If
               
                ' Input parameters receive an empty connection string as their first argument.
                gdb_dem = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_terrain_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(gdb_dem)   'add this gdb_dem into parameters array
                m_demGridIndex = 0   ' this is the index of gdb_dem in the parameters array

                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", pCatalogConnectionInString)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "FlowDirGrid"
                    pApLayer.LayerType = ApLayer.ApLayerType.GridLayer
                End If
                ' Index 1: flow direction grid, built the same way as the DEM as a grid layer.
                gdb_flowDirGrid = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(gdb_flowDirGrid)
                m_flowDirIndex = 1

                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageArea", pCatalogConnectionInString)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "DrainageArea"
                    pApLayer.LayerType = ApLayer.ApLayerType.Drainage
                End If
               ' Index 2: drainage area features. UpdateParameters also uses this value as the
               ' reference input for output properties, and Execute takes its spatial reference
               ' from it.
               gdb_drainageArea = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_drainage_area_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(gdb_drainageArea)
                m_drainageAreaIndex = 2

                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageBoundary", pCatalogConnectionInString)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "DrainageBoundary"
                    pApLayer.LayerType = ApLayer.ApLayerType.Drainage
                End If
                ' Index 3: drainage boundary features.
                gdb_drainageBoundary = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_drainageboundary_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(gdb_drainageBoundary)
                m_drainageBoundaryIndex = 3  

                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainagePoint", pCatalogConnectionInString)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "DrainagePoint"
                    pApLayer.LayerType = ApLayer.ApLayerType.Drainage
                End If
               ' Index 4: drainage point features.
               gdb_drainagePoint = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_drainagepoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(gdb_drainagePoint)
                m_drainagePointIndex = 4

                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainConn", pCatalogConnectionInString)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "DrainConn"
                    pApLayer.LayerType = ApLayer.ApLayerType.Table
                End If
                ' Index 5: the DrainConn table, which is the only input typed as a table rather
                ' than a grid or feature layer.
                gdb_drainConn = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_drainconn_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(gdb_drainConn)
                m_drainConnIndex = 5

                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", pCatalogConnectionInString)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "HydroEdge"
                    pApLayer.LayerType = ApLayer.ApLayerType.Stream
                End If
                ' Output parameters, unlike the inputs, receive pCatalogConnectionInString as
                ' their first argument.
                gdb_hydroEdge = ApConfigGP.GetGPParameterFromApLayer(pCatalogConnectionInString, pApLayer, "out_hydroedge_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(gdb_hydroEdge)
                m_hydroEdgeIndex = 6

                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroJunction", pCatalogConnectionInString)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "HydroJunction"  '<---- make this consistent with eariler definition
                    pApLayer.LayerType = ApLayer.ApLayerType.Junction
                End If
                ' Index 7: HydroJunction output, built as a junction layer.
                gdb_HydroJunction = ApConfigGP.GetGPParameterFromApLayer(pCatalogConnectionInString, pApLayer, "out_hydrojunction_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(gdb_HydroJunction)
                m_HydroJunctionIndex = 7

                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BoundaryDrainageLine", pCatalogConnectionInString)
                Else
                    pApLayer = New ApLayer
                    pApLayer.TagName = "BoundaryDrainageLine"
                    pApLayer.LayerType = ApLayer.ApLayerType.DrainageLine
                End If
                ' Index 8: BoundaryDrainageLine output, the last position in the array.
                gdb_boundaryDrainageLine = ApConfigGP.GetGPParameterFromApLayer(pCatalogConnectionInString, pApLayer, "out_boundarydrainageline_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(gdb_boundaryDrainageLine)
                m_boundaryDrainageLineIndex = 8

                ' Only placeholder arrays are cached. Config-mode arrays are rebuilt on every call
                ' so they reflect the current map and configuration.
                If m_iInitTool <> 0 Then  ' save the initialized parameter 
                    m_parametersInit = parameters
                End If
                Return parameters
            Catch ex As Exception
                ' On an exception the error is logged and the property returns Nothing. Validate
                ' would then store Nothing in m_parameters.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' The Finally block also runs after the Return statements above, so a collection
                ' is forced on every call, including cached returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property


#End Region

#Region "Validation Execution"
    'update the parameter values and messages programmatically
    'using the getvalue or setvalue methods
    'the messages the method adds are those that would appear as warnings or errors
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        '**************************************************************************
        Try
            ' The first validation call fills the reference array; later calls keep whatever
            ' UpdateParameters last stored there.
            If Me.m_parameters Is Nothing Then
                Me.m_parameters = ParameterInfo
            End If
            If m_gpUtilities Is Nothing Then
                m_gpUtilities = New GPUtilities
            End If
            If updateValues = True Then  ' this is called by the ArcGIS eachtime you update the parameters, all these paramvalues will be changed by your code here
                ' Runs before InternalValidate so that default validation sees the output paths
                ' and field settings that UpdateParameters has just packed.
                Me.UpdateParameters(paramvalues, envMgr)
            End If
            ' Perform default validation (i.e check for required values and values from a domain)
            Dim msgs As IGPMessages = Me.m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, updateValues, True, envMgr)
            ' UpdateMessages receives the message set produced by InternalValidate, and that same
            ' set is returned to the framework.
            Me.UpdateMessages(paramvalues, envMgr, msgs)
            Return msgs
        Catch ex As Exception
            ' On an exception the error is logged and returned as a validation error.
            ApConfig.Write2Log(ex.ToString)
            Dim pErrMessages As IGPMessages = New GPMessagesClass
            ' Severity code 2 is the same code Execute uses for every error it reports.
            pErrMessages.AddError(2, ex.ToString)
            Return pErrMessages
        End Try
    End Function

    'use updateParameter method to update values before GP Execution
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        ' Every call rebuilds output settings from the current dialog values. Only the first call
        ' switches to config mode and seeds the dialog from config. Each output with a non-empty
        ' path then gets its field list from the configured layer for its tag. When a drainage
        ' area is also set, the output also gets properties from the environment.
        Try
            Dim pParam As IGPParameter
            Dim pOutputFC As IGPValue, outputPath As IGPValue
            Dim pOutputParam As IGPParameter

            ' Skip the logic if we are just tabbing through the dialog
            '   otherwise we step on the user's choice
            If m_iInitTool <> 0 Then
                ' Mode is switched before calling ParameterInfo, so that call reads the
                ' configuration instead of returning the cached placeholder array.
                m_iInitTool = 0
                Me.m_parameters = ParameterInfo
                ' Sync any values entered in the dialog with the parmeterinfo
                If m_parameters IsNot Nothing Then
                    ' Copies config values into dialog slots in index order and stops at the first
                    ' slot that already holds text; slots after it keep their current values.
                    ' paramvalues needs at least as many elements as m_parameters.
                    For index As Integer = 0 To m_parameters.Count - 1
                        Dim pParamInfo As IGPParameter3 = paramvalues.Element(index)
                        Dim pParamInfoValue As IGPValue = m_gpUtilities.UnpackGPValue(pParamInfo)
                        ' If value is entered in the dialog already, we are done
                        If pParamInfoValue.GetAsText <> "" Then
                            Exit For
                        End If

                        Dim pParameter As IGPParameter = m_parameters.Element(index)
                        Dim pValue As IGPValue = Me.m_gpUtilities.UnpackGPValue(pParameter)
                        ' The value is transferred as text: read from the config parameter and
                        ' written into the dialog value, which is then packed back into its
                        ' parameter.
                        pParamInfoValue.SetAsText(pValue.GetAsText)
                        Me.m_gpUtilities.PackGPValue(pParamInfoValue, pParamInfo)
                    Next index
                End If
            End If

            ' From here on, the live dialog values are the reference array that Validate and
            ' Execute pass to InternalValidate.
            Me.m_parameters = paramvalues

            ' in the ArcGIS UI interface, after the tool is drawn, the tool will cause the GUI interface to lose focus, delete all GUI elements, 
            ' recall all commands to assemble the GUI elements.  The UpdateParameters() function is called each the GUI loses focus, or when one paramemter is changed.
            ' For the first several time, the paramvalues will be nothing for debug purposes as the GUI is being assembled by ArcGIS.  
            ' In the next time, the paramvalues are filled corresponding to the ParameterInfo for you to populate data to those GUI elements
            pParam = paramvalues.Element(m_drainageAreaIndex)  ''get the most current paramvalues
            ' Unpacked once and shared by all three output blocks. If it is empty, outputs still
            ' get their field lists but UpdateOutputProperties is skipped.
            pOutputFC = Me.m_gpUtilities.UnpackGPValue(pParam)

            Dim pApLayers As ApLayers
            pApLayers = New ApLayers
            Dim pApLayer As ApLayer

            ' Local schema for the three outputs. The blocks below read only each layer's TagName
            ' from it to look up the matching configured layer.
            pApLayer = pApLayers.Create("HydroEdge")
            With pApLayer.Fields
                Dim pApField As ApField
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.MFE_Must)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = pApLayers.Create("HydroJunction")
            With pApLayer.Fields
                Dim pApField As ApField
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.MFE_Must)
                .Add(pApField, pApField.TagName)
                pApField = .Create("ELEV", ApField.ApFieldMustExist.MFE_Must, esriFieldType.esriFieldTypeDouble)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = pApLayers.Create("BoundaryDrainageLine")
            With pApLayer.Fields
                Dim pApField As ApField
                pApField = .Create("LINKID", ApField.ApFieldMustExist.MFE_Must)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.MFE_Must)
                .Add(pApField, pApField.TagName)
                pApField = .Create("FTYPE", ApField.ApFieldMustExist.MFE_Must)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)

            '' process HydroEdge
            pOutputParam = (paramvalues.Element(m_hydroEdgeIndex))
            outputPath = Me.m_gpUtilities.UnpackGPValue(pOutputParam)
            ' An output is processed only if its path is filled. Its parameter receives the fields
            ' of the configured layer with the same tag. When a drainage area is set, it also
            ' receives output properties derived from the environment and the drainage area, and
            ' the updated value is packed back.
            If outputPath.IsEmpty = False Then
                pApLayer = pApLayers.GetApLayerByTagName("HydroEdge")
                Dim pApLayerExist As ApLayer
                pApLayerExist = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(pOutputParam, pApLayerExist)
                If pOutputFC.IsEmpty = False Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pOutputFC, outputPath)
                    Me.m_gpUtilities.PackGPValue(outputPath, pOutputParam)
                End If
            End If

            '' process HydroJunction
            pOutputParam = (paramvalues.Element(m_HydroJunctionIndex))
            outputPath = Me.m_gpUtilities.UnpackGPValue(pOutputParam)
            ' Same steps as HydroEdge, applied to the HydroJunction output at its index.
            If outputPath.IsEmpty = False Then
                pApLayer = pApLayers.GetApLayerByTagName("HydroJunction")
                ApConfigGP.UpdateGPParameterWithFields(pOutputParam, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True))
                If pOutputFC.IsEmpty = False Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pOutputFC, outputPath)
                    Me.m_gpUtilities.PackGPValue(outputPath, pOutputParam)
                End If
            End If
            '' process BoundaryDrainageline
            pOutputParam = (paramvalues.Element(m_boundaryDrainageLineIndex))
            outputPath = Me.m_gpUtilities.UnpackGPValue(pOutputParam)
            ' Same steps again for the BoundaryDrainageLine output.
            If outputPath.IsEmpty = False Then
                pApLayer = pApLayers.GetApLayerByTagName("BoundaryDrainageLine")
                ApConfigGP.UpdateGPParameterWithFields(pOutputParam, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True))
                If pOutputFC.IsEmpty = False Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pOutputFC, outputPath)
                    Me.m_gpUtilities.PackGPValue(outputPath, pOutputParam)
                End If
            End If

        Catch ex As Exception
            ' Errors are only logged. Any output values packed before the failure stay in the
            ' dialog, and validation continues.
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    'update the messages created by internal validation reformating individual messages.
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            'Note: If an error message is produced during validation,
            ' the description of the message should not contain the name of the parameter.
            Messages.IsError()

        Catch ex As Exception
            ' A failure here is only logged, and the messages from InternalValidate reach the
            ' caller unchanged.
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ' Execute will only be called if the inputs passed validation. 
    ' use the getvalue and setvalue methods to get the values 
    ' Any messages that would appear as errors or warnings should be 
    ' Created using the addmessage method, these methods are used for both the 
    ' Script and dialog-based tools. 
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pSpatialReference As ISpatialReference
        Dim dicDSNames As System.Collections.Hashtable = New System.Collections.Hashtable
        Dim pApLayers As ApLayers
        Dim pApFeatureLayers As ApLayers
        Dim returnErrStr As String
        Try
            ' The license result comes back through returnErrStr, and any non-empty text aborts
            ' the run before any parameter is read.
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(returnErrStr) 'Make sure we have a Spatial Analyst Extension License available.
            If returnErrStr <> "" Then
                message.AddError(2, returnErrStr)
                Return
            End If

            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, False, False, envMgr)
            Dim maxMSeverity As esriGPMessageSeverity = msgs.MaxSeverity

            ' Configuration is resolved again here, exactly as in ParameterInfo's config mode, so
            ' Execute works with the current map's manager or the xml file.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"  'a little fasters
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim debugInt As Integer = ApConfigBasic.ProgDebugLevel

            Dim pParam As IGPParameter
            ' Values are read by the indexes recorded in ParameterInfo; for example m_demGridIndex
            ' is 0, so the first element is taken as the DEM.
            pParam = paramvalues.Element(m_demGridIndex)
            Dim pDEMDS As IGPValue
            pDEMDS = m_gpUtilities.UnpackGPValue(pParam)

            pParam = paramvalues.Element(m_flowDirIndex)
            Dim pFlowDirDS As IGPValue
            pFlowDirDS = m_gpUtilities.UnpackGPValue(pParam)

            pParam = paramvalues.Element(m_drainageAreaIndex)
            Dim pDrainageAreaDS As IGPValue
            pDrainageAreaDS = m_gpUtilities.UnpackGPValue(pParam)

            pParam = paramvalues.Element(m_drainageBoundaryIndex)
            Dim pDrainabeBoundaryDS As IGPValue
            pDrainabeBoundaryDS = m_gpUtilities.UnpackGPValue(pParam)

            pParam = paramvalues.Element(m_drainagePointIndex)
            Dim pDrainagePointDS As IGPValue
            pDrainagePointDS = m_gpUtilities.UnpackGPValue(pParam)

            pParam = paramvalues.Element(m_drainConnIndex)
            Dim pDrainConnDS As IGPValue
            pDrainConnDS = m_gpUtilities.UnpackGPValue(pParam)

            Dim pHydroEdgeParam As IGPParameter
            pHydroEdgeParam = paramvalues.Element(m_hydroEdgeIndex)
            Dim pHydroEdgeDS As IGPValue
            pHydroEdgeDS = m_gpUtilities.UnpackGPValue(pHydroEdgeParam)

            Dim pHydroJunctionParam As IGPParameter
            pHydroJunctionParam = paramvalues.Element(m_HydroJunctionIndex)
            Dim pHydroJunctionsDS As IGPValue
            pHydroJunctionsDS = m_gpUtilities.UnpackGPValue(pHydroJunctionParam)

            Dim pBoundaryDrainageLineParam As IGPParameter
            pBoundaryDrainageLineParam = paramvalues.Element(m_boundaryDrainageLineIndex)
            Dim pBoundaryDrainageLineDS As IGPValue
            pBoundaryDrainageLineDS = m_gpUtilities.UnpackGPValue(pBoundaryDrainageLineParam)

            ' The spatial reference comes from the drainage area value and is passed to the layer
            ' resolution below. If the value is not an IDEGeoDataset, the cast throws and the
            ' Catch block reports the error.
            pSpatialReference = CType(pDrainageAreaDS, IDEGeoDataset).SpatialReference

            ' Each tag is added both to pApLayers and to dicDSNames under the same key, so the
            ' resolver can pair a schema with its value. Hashtable.Add throws on a duplicate key,
            ' so each tag may appear only once.
            pApLayers = New ApLayers
            Dim pApLayer As ApLayer
            Dim pApFields As ApFields
            Dim pApField As ApField

            ' Input layers are created with True as the second argument; the three outputs below
            ' use False together with a layer type and AccLyr_GP.
            pApLayer = pApLayers.Create("DEM", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            dicDSNames.Add(pApLayer.TagName, pDEMDS)

            pApLayer = pApLayers.Create("FlowDirGrid", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            dicDSNames.Add(pApLayer.TagName, pFlowDirDS)

            ' Each required field is listed with its own must-exist level (MFE_Must, MFE_Should or
            ' MFE_Could). These levels go to the resolver together with the layer.
            pApLayer = pApLayers.Create("DrainageArea", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.MFE_Should)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("JUNCTIONID", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISPITTED", ApField.ApFieldMustExist.MFE_Should)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            dicDSNames.Add(pApLayer.TagName, pDrainageAreaDS)

            pApLayer = pApLayers.Create("DrainageBoundary", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.MFE_Should)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISINCLUDED", ApField.ApFieldMustExist.MFE_Should)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISDONE", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            dicDSNames.Add(pApLayer.TagName, pDrainabeBoundaryDS)

            pApLayer = pApLayers.Create("DrainagePoint", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.MFE_Could)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            dicDSNames.Add(pApLayer.TagName, pDrainagePointDS)

            ' Each DrainConn field is declared with MFE_Could.
            pApLayer = pApLayers.Create("DrainConn", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("FEATUREID", ApField.ApFieldMustExist.MFE_Could)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FEATUREID1", ApField.ApFieldMustExist.MFE_Could)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FEATUREID2", ApField.ApFieldMustExist.MFE_Could)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            dicDSNames.Add(pApLayer.TagName, pDrainConnDS)

            ' The output junction schema lists nine fields, all MFE_Must. ELEV is the only field
            ' given an explicit type, double, matching its declaration in UpdateParameters.
            pApLayer = pApLayers.Create("HydroJunction", False, ApLayer.ApLayerType.Junction, ApLayer.ApLayerCreation.AccLyr_GP)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FTYPE", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ENABLED", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ANCILLARYROLE", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("SCHEMAROLE", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("JUNCTION_PLACEMENT_DESC", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ELEV", ApField.ApFieldMustExist.MFE_Must, esriFieldType.esriFieldTypeDouble)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            dicDSNames.Add(pApLayer.TagName, pHydroJunctionsDS)

            ' The HydroEdge output has six required fields. HYDROID is the only field it shares
            ' with UpdateParameters' HydroEdge schema.
            pApLayer = pApLayers.Create("HydroEdge", False, ApLayer.ApLayerType.Stream, ApLayer.ApLayerCreation.AccLyr_GP)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FLOWDIR", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FTYPE", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("EDGETYPE", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ENABLED", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            dicDSNames.Add(pApLayer.TagName, pHydroEdgeDS)

            ' The BoundaryDrainageLine fields match those declared in UpdateParameters, listed in
            ' a different order.
            pApLayer = pApLayers.Create("BoundaryDrainageLine", False, ApLayer.ApLayerType.DrainageLine, ApLayer.ApLayerCreation.AccLyr_GP)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("LINKID", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FTYPE", ApField.ApFieldMustExist.MFE_Must)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            dicDSNames.Add(pApLayer.TagName, pBoundaryDrainageLineDS)

            ' Turns the schema and value pairs into the layer collection the operation works on.
            ' Any text left in returnErrStr ends the run with an error before the operation
            ' starts.
            pApFeatureLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, dicDSNames, returnErrStr, pSpatialReference)
            If returnErrStr <> "" Then
                If message IsNot Nothing Then
                    message.AddError(2, returnErrStr)
                End If
                Return
            End If

            ' The main operation receives the resolved layers, the debug level, the cancel tracker
            ' and the message set. It reports failure through returnErrStr, which is checked the
            ' same way as after resolution.
            ArcHydroOp.DrainageConnectivityCharacterization(pApFeatureLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, returnErrStr)
            If returnErrStr <> "" Then
                If message IsNot Nothing Then
                    message.AddError(2, returnErrStr)
                End If
                Return
            End If

            '****************************************************************************************************
            ' add the output feature back to the map
            '****************************************************************************************************
            If m_gpUtilities.CanAddToMap = True AndAlso m_geoProcessor.AddOutputsToMap = True Then
                Dim pParamValue As IGPValue
                ' For each output: build a feature-layer value from the resolved path, pack it
                ' into the output parameter, add it to the map under the layer's name, apply the
                ' configured symbology, then write the path back as the parameter's text.
                pApLayer = pApFeatureLayers.GetApLayerByTagName("HydroEdge")
                pParamValue = Me.m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, _
                                                                    New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                Me.m_gpUtilities.PackGPValue(pParamValue, pHydroEdgeParam)
                Me.m_gpUtilities.AddToMap(pParamValue, pApLayer.Name, False, Nothing)
                ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                pHydroEdgeParam.Value.SetAsText(pApLayer.FullDataPathFC)

                ' Same steps for HydroJunction, taking the path from the collection returned by
                ' resolution.
                pApLayer = pApFeatureLayers.GetApLayerByTagName("HydroJunction")
                pParamValue = Me.m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, _
                                                                    New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                Me.m_gpUtilities.PackGPValue(pParamValue, pHydroJunctionParam)
                Me.m_gpUtilities.AddToMap(pParamValue, pApLayer.Name, False, Nothing)
                ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                pHydroJunctionParam.Value.SetAsText(pApLayer.FullDataPathFC)

                ' Same steps for BoundaryDrainageLine, the last of the three outputs.
                pApLayer = pApFeatureLayers.GetApLayerByTagName("BoundaryDrainageLine")
                pParamValue = Me.m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, _
                                                                    New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                Me.m_gpUtilities.PackGPValue(pParamValue, pBoundaryDrainageLineParam)
                Me.m_gpUtilities.AddToMap(pParamValue, pApLayer.Name, False, Nothing)
                ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                pBoundaryDrainageLineParam.Value.SetAsText(pApLayer.FullDataPathFC)
            End If

        Catch ex As Exception
            ' Any exception in the run is logged, then reported as a severity 2 error when a
            ' message set was supplied.
            ApConfig.Write2Log(ex.ToString)
            If message IsNot Nothing Then
                message.AddError(2, ex.ToString)
            End If
        Finally
            ' Runs on every exit, including the early Returns. It releases the spatial reference
            ' COM object, empties the tag-to-value table and drops both layer collections.
            If pSpatialReference IsNot Nothing Then
                Marshal.ReleaseComObject(pSpatialReference)
                pSpatialReference = Nothing
            End If

            If dicDSNames IsNot Nothing Then
                dicDSNames.Clear()
                dicDSNames = Nothing
            End If
            pApFeatureLayers = Nothing
            pApLayers = Nothing
        End Try

    End Sub
#End Region

End Class
