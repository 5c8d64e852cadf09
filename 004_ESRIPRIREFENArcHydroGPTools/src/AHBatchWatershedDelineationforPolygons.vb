' Runs a geoprocessing tool that takes a batch polygon feature layer and a flow direction raster
' and produces an output feature layer tagged Watershed. ParameterInfo builds the three parameters
' from the Arc Hydro XML configuration and stores their positions in the index fields.
' UpdateParameters and Execute read values through those index fields. Validate builds the
' parameter list on its first call, lets UpdateParameters attach field rules and output
' properties, and then runs internal validation. Execute checks the Spatial Analyst license,
' resolves each input into a configured ApLayer, calls DelineateBatchWatershedforPolygons, and may
' add the result to the map. Exceptions are logged and reported as messages rather than rethrown.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices


Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ArcHydroGPTools.ConfigGP
Imports ESRI.PRIREFEN.ArcHydroGPTools.GeoDBOp
Imports System.IO

Imports System.Runtime.InteropServices.Marshal

Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ESRI.PRIREFEN.ApHydro.RasterHelper

Public Class AHBatchWatershedDelineationforPolygons
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "class members"
    
    ''' <summary>
    ''' Used only to read AddOutputsToMap at the end of Execute.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor()
    ''' <summary>
    ''' Created lazily in ParameterInfo. Validate and Execute call it without creating it, so
    ''' ParameterInfo must have run on this instance first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the definitions returned by ParameterInfo until UpdateParameters replaces them with
    ''' the current values. Execute validates against whichever was stored last.
    ''' </summary>
    Private m_parameters As IArray
    'this is the name of the metadata file
    Private m_metaDataFile As String = "BatchWatershedDelineationForPolygons_archydro.xml"
    ' this is the location in the Contents TOC for the Search function
    Private m_helpContextID As Long = 60100004
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a manager is found in the map. Otherwise it keeps its previous value, which is
    ''' Nothing on first use.
    ''' </summary>
    Private m_ahProjName As String

    ''' <summary>
    ''' Taken from the current map when one is available, otherwise loaded from ArcHydroTools.xml.
    ''' The node name returned by LoadXml is stored in m_configNodeName for later layer lookups.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' These three positions must match the order in which ParameterInfo adds parameters (0, 1, 2).
    ''' Reordering the Add calls without updating them would make UpdateParameters and Execute read
    ''' the wrong values.
    ''' </summary>
    Private m_batchPolygonIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_watershedIndex As Integer


#End Region

#Region "IGPFunction members"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            'this is the internal name
            Name = "BatchWatershedDelineationForPolygons"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Batch Watershed Delineation for Polygons"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pFnFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Uses the same internal name as Name, so the factory can resolve this tool.
            FullName = pFnFactory.GetFunctionName("BatchWatershedDelineationForPolygons")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' The Long field is converted to Integer on return, and 60100004 is within Integer
            ' range.
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property


    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Created once and reused by Validate, UpdateParameters and Execute.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities

                Dim VTabName As String

                ' get input layer names from project layers 

                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The map element name becomes the project key that GetApLayer uses to look up
                    ' configured layers.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pParamArray As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pApLayer As ApLayer
                Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3

                ' Make first Input Feature Class or Shapefile (Required)
                pParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim pTmpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BatchPolygon", VTabName, True)
                ' The input parameters pass an empty first argument. Only the output parameter
                ' below passes VTabName.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_batchpolygon_features")
                pParamArray.Add(pParam)
                m_batchPolygonIndex = 0

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", VTabName, True)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flow_direction_raster")
                pParamArray.Add(pParam)
                m_flowDirIndex = 1

                ' Add output
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Watershed", VTabName, True)
                pParam = ApConfigGP.GetGPParameterFromApLayer(VTabName, pApLayer, "out_watershed_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                pParamArray.Add(pParam)
                m_watershedIndex = 2

                ' If any step above throws, this assignment is skipped and the property returns
                ' Nothing.
                ParameterInfo = pParamArray

            Catch exc As Exception
                ApConfig.Write2Log(exc.ToString, False)

            Finally
                ' Runs whether or not building the parameters succeeded.
                Call System.GC.Collect()
                Call System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property


#End Region

#Region "Validate, Execute and other members"


    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' The first validation builds the parameter definitions, which also creates
            ' m_gpUtilities.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            If (updateValues) Then
                ' Runs before InternalValidate so that validation sees the output parameter
                ' already updated.
                UpdateParameters(paramvalues, envMgr)
            End If
            Dim editParamInfos As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            ' Parameter updates, new messages, or updated values do not have to be returned. Therefore, this return statement is optional.
            UpdateMessages(paramvalues, envMgr, editParamInfos)
            Return editParamInfos
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' A validation failure is returned as an error message with code 2 instead of
            ' propagating to the caller.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        ''Implement Updateparameters the same way IGPFunction2 does, otherwise, the classical parameter behavior
        Try

            ' From here on the stored parameters are the user's current values, not the original
            ' definitions.
            m_parameters = paramvalues

            '''Set output symbology
            ' Get the output parameter
            Dim pParam2 As IGPParameter = paramvalues.Element(m_flowDirIndex)

            ' Get the output value
            Dim pValue2 As IGPValue = m_gpUtilities.UnpackGPValue(pParam2)

            Dim pParam As IGPParameter
            Dim pValue As IGPValue
            Dim pApLayers As ApLayers = New ApLayers
            Dim pApLayer As ApLayer

            Dim pApField As ApField
            ' This local layer description requires HYDROID. Only its tag name is used below to
            ' fetch the configured Watershed layer.
            pApLayer = pApLayers.Create("Watershed", False)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.True)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)

            pParam = paramvalues.Element(m_watershedIndex)
            pValue = m_gpUtilities.UnpackGPValue(pParam)
            ' Nothing is updated until the user supplies an output value.
            If (pValue.IsEmpty = False) Then
                pApLayer = pApLayers.GetApLayerByTagName("Watershed")
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName)
                ApConfigGP.UpdateGPParameterWithFields(pParam, pApLayer)

                '''Set output symbology
                If (pValue2.IsEmpty = False) Then
                    ' The output value takes its properties from the environment and the flow
                    ' direction value, then is packed back into the parameter so the dialog shows
                    ' the change.
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pValue2, pValue)
                    m_gpUtilities.PackGPValue(pValue, pParam)
                End If
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim Messages2 As IGPMessage
            ' The IGPMessages argument is cast to IGPMessage. The method returns early on error
            ' and otherwise does nothing further.
            Messages2 = Messages
            If Messages2.IsError Then
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False)
        End Try

    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            Dim errMsg As String
            ' The license check reports failure only by filling errMsg. A non-empty string stops
            ' Execute before any data is touched.
            RasterHelper.CheckSpatialAnalystLicense(errMsg)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If

            Dim result As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim maxSev As Integer = result.MaxSeverity

            ' The configuration is resolved the same way as in ParameterInfo, so the project name
            ' and node name reflect the map at run time.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim iDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

            'pBoundary
            Dim pParam As IGPParameter
            Dim pValue As IGPValue
            pParam = paramvalues.Element(m_batchPolygonIndex)
            Dim pBoundaryGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

            'pFlowDirection
            pParam = paramvalues.Element(m_flowDirIndex)
            Dim pFlowDirectionGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

            'pWatershed
            Dim pParam2 As IGPParameter = paramvalues.Element(m_watershedIndex)
            Dim pOutputGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam2)


            ' Maps each tag name to the user's GP value. Together with the ApLayers field rules,
            ' it lets GetApLayersByGPValueCollection resolve every tag into a concrete layer.
            Dim pDictionary As System.Collections.Hashtable = New System.Collections.Hashtable
            Dim pApLayers As ApLayers
            Dim pApLayer As ApLayer
            Dim pApField As ApField
            pApLayers = New ApLayers
            ' For the batch polygons, HYDROID is added if it is missing, while DRAINID and
            ' BATCHDONE must already exist.
            pApLayer = pApLayers.Create("BatchPolygon", True)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.AddIfMissing)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.True)
                .Add(pApField, pApField.TagName)
                pApField = .Create("BATCHDONE", ApField.ApFieldMustExist.True)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pDictionary.Add(pApLayer.TagName, pBoundaryGPValue)

            pApLayer = pApLayers.Create("FlowDirGrid", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pDictionary.Add(pApLayer.TagName, pFlowDirectionGPValue)

            ' The watershed output is a feature layer created as RequiredDrawExisting. It must
            ' carry HYDROID and an integer FEATUREID.
            pApLayer = pApLayers.Create("Watershed", False, ApLayer.ApLayerType.GPFeatureLayerString,
                                        ApLayer.ApLayerCreation.RequiredDrawExisting)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.True)
                .Add(pApField, pApField.TagName)
                pApField = .Create("FEATUREID", ApField.ApFieldMustExist.True, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pDictionary.Add(pApLayer.TagName, pOutputGPValue)

            ' The spatial reference comes from the flow direction raster and is passed on for
            ' resolving layers. If the value is not an IDEGeoDataset, DirectCast throws and the
            ' outer handler reports the error.
            Dim pSpatialRef As ISpatialReference = DirectCast(pFlowDirectionGPValue, IDEGeoDataset).SpatialReference

            ' Any resolution problem is reported through errMsg, which aborts Execute before
            ' delineation starts.
            Dim pGPApLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pDictionary, errMsg, pSpatialRef)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If

            Dim iDebug As Integer = ApConfigBasic.ProgDebugLevel

            ' The returned string is informational only. Failure is signalled separately through
            ' errMsg.
            Dim backValue As String = DelineateBatchWatershedforPolygons(pGPApLayers, iDebug, trackcancel, message, errMsg)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If

            If Not backValue = "" Then
                message.AddMessage(backValue)
            End If

            ' Make sure we only publish inmem fcs etc.
            If m_gpUtilities.CanAddToMap = True AndAlso m_geoProcessor.AddOutputsToMap = True Then

                pApLayer = pGPApLayers.GetApLayerByTagName("Watershed")
                Dim TagName As String
                ' Gets the full path of the resolved Watershed layer. TagName is passed along but
                ' not read afterwards.
                Dim outputPath As String = ApConfigGP.GetApLayerFullPath(pApLayer, TagName)
                ' The parameter is rebuilt as an output feature layer value from that path and
                ' packed back, so that the map and the parameter refer to the same dataset.
                pOutputGPValue = m_gpUtilities.CreateParameterValue(outputPath, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pOutputGPValue, pParam2)

                m_gpUtilities.AddToMap(pOutputGPValue, pApLayer.Name, False, Nothing)
                ' Symbology is applied after AddToMap, so the layer must already be in the map.
                ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                ' The parameter text is set to the final path as well, so the tool shows where the
                ' output was written.
                pParam2.Value.SetAsText(outputPath)
            End If

        Catch ex As Exception
            ' Any unexpected failure is logged, and its full text is also reported as an error
            ' message.
            ApConfig.Write2Log(ex.ToString, False)
            message.AddError(2, ex.ToString)
        End Try
    End Sub


#End Region

End Class
'''End BatchWatershedDelinWshpTool--
