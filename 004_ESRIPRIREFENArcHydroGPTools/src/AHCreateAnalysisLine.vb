' Geoprocessing tool that builds analysis lines from a stream polyline layer and an action point
' layer, with an optional flow direction raster and an optional search tolerance. ParameterInfo
' loads the Arc Hydro configuration and describes each dataset as an ApLayer in the shared
' cApLayers collection. Each layer's Index is set to its slot in the returned parameter array.
' Execute depends on cApLayers having been filled this way, which Validate triggers through
' ParameterInfo. Execute unpacks each value by that Index, resolves the layers against the
' configuration, runs ApConfigGP.CreateAnalysisLine and writes the output feature class path back
' into the output parameter.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun


Public Class AHCreateAnalysisLine
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
#Region "Class Member Variables"
    ''' <summary>
    ''' Name of the XML metadata document returned by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "CreateAnalysisLine_archydro.xml"
    Private m_helpContextID As Long = 60100102
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray
    ''' <summary>
    ''' Program manager shared by ParameterInfo and Execute. It is taken from the current map's
    ''' configuration, or created from ArcHydroTools.xml when the map has none.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Key for every configuration lookup in this class. It is assigned from LoadXml only when no
    ''' manager was found in the map.
    ''' </summary>
    Private m_configNodeName As String  'for XDD

    'Tool name
    Private Const k_FunctionName As String = "CreateAnalysisLine"
    ''' <summary>
    ''' Scratch string reused in two places: ParameterInfo stores field tags in it, and Execute
    ''' stores the ProgDebug setting text.
    ''' </summary>
    Dim ss As String
    ''' <summary>
    ''' Layer descriptions keyed by tag name. ParameterInfo rebuilds them, and Execute iterates
    ''' them, relying on each Index matching the layer's position in paramvalues.
    ''' </summary>
    Dim cApLayers As ApLayers
    Dim i As Integer
    ''' <summary>
    ''' Parameter array slot of the search tolerance value, set when ParameterInfo adds it as the
    ''' fifth parameter.
    ''' </summary>
    Dim m_searchtolIndex As Integer
#End Region
#Region "IGPFunction2 Implementations"

#Region "IGPFunction Members"

#Region "Properties"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return k_FunctionName
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Create Analysis Line"
        End Get
    End Property

    ''' <summary>
    ''' Resolves the tool's name object through the function factory using k_FunctionName. Any
    ''' exception is swallowed and the property then returns Nothing.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Try
                Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory
                Return DirectCast(factoryName.GetFunctionName(k_FunctionName), IName)
            Catch
            End Try
        End Get
    End Property

    Public Function GetRenderer(ByVal gpParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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
    ''' The tool reports itself licensed unconditionally.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Returning Nothing leaves the geoprocessing framework to use its default tool dialog.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds five parameters in a fixed order: stream (0), action point (1), analysis line output
    ''' (2), flow direction (3) and search tolerance (4). For each layer it takes the configured
    ''' definition, or a default ApLayer when the configuration has none, then forces the shape
    ''' type, direction and Index.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                'Get geoprocessing utilities, if necessary
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If
                'local var
                Dim [paramArray] As IArray
                Dim inputLineFeatureClass As IGPParameterEdit3
                Dim outputLineFeatureClass As IGPParameterEdit3
                Dim layerName As String
                Dim curLayer As ApLayer
                Dim curField As ApField
                'Get program working directory
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' No manager is attached to the map, so one is loaded from ArcHydroTools.xml under
                ' the application path. In that case m_ahProjName is not refreshed and keeps any
                ' earlier value.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a map-based manager, the project name is the map element name, which
                    ' scopes the GetApLayer lookups below.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, _
                         m_apProgMgr.pMap)
                End If
                'Initialize the array
                [paramArray] = New ESRI.ArcGIS.esriSystem.Array
                inputLineFeatureClass = New GPParameter
                outputLineFeatureClass = New GPParameter
                ' A fresh collection on each call replaces the previous one, so Execute always
                ' sees the layers from the latest ParameterInfo call.
                cApLayers = New ApLayers
                'Input Stream Feature Class
                layerName = m_apProgMgr.GetVectorLocation(m_configNodeName, "")
                curLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", _
                                  layerName, True)
                ' The configuration has no Stream entry, so a vector input layer with that tag is
                ' built instead.
                If curLayer Is Nothing Then
                    curLayer = New ApLayer
                    curLayer.TagName = "Stream"
                    curLayer.LayerType = ApLayer.ApLayerType.Vector
                    curLayer.ForInput = True
                End If
                'Check if the field is present
                curField = curLayer.Fields.GetApFieldByTagName("HYDROID")
                If curField Is Nothing Then
                    curField = New ApField
                    curField.TagName = "HYDROID"
                    curField.FieldType = esriFieldType.esriFieldTypeInteger
                    curLayer.Fields.Add(curField, curField.TagName)
                End If
                curField = curLayer.Fields.GetApFieldByTagName("FROM_NODE")
                If curField Is Nothing Then
                    curField = New ApField
                    curField.TagName = "FROM_NODE"
                    curField.FieldType = esriFieldType.esriFieldTypeInteger
                    curLayer.Fields.Add(curField, curField.TagName)
                End If
                curField = curLayer.Fields.GetApFieldByTagName("TO_NODE")
                If curField Is Nothing Then
                    curField = New ApField
                    curField.TagName = "TO_NODE"
                    curField.FieldType = esriFieldType.esriFieldTypeInteger
                    curLayer.Fields.Add(curField, curField.TagName)
                End If
                curField = curLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
                If curField Is Nothing Then
                    curField = New ApField
                    curField.TagName = "NEXTDOWNID"
                    curField.FieldType = esriFieldType.esriFieldTypeInteger
                    curLayer.Fields.Add(curField, curField.TagName)
                End If
                ' Walks every field, including extra ones from the configuration, but raises only
                ' these four tags to Required. Other fields keep their configured level.
                For Each curField In curLayer.Fields.Values
                    ss = curField.TagName
                    Select Case ss
                        Case "HYDROID", "FROM_NODE", "TO_NODE", "NEXTDOWNID"
                            curField.MustExist = ApField.Level.Required
                    End Select
                Next
                curLayer.ForInput = True
                curLayer.ShapeType = esriGeometryType.esriGeometryPolyline
                ' Index 0 matches the first Add to paramArray. Execute reads
                ' paramvalues.Element(0) for this layer.
                curLayer.Index = 0
                cApLayers.Add(curLayer, curLayer.TagName)
                inputLineFeatureClass = ApConfigGP.GetGPParameterFromApLayer("", curLayer, "in_stream_fc", _
                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired, 0)

                [paramArray].Add(inputLineFeatureClass)

                'Input action point feature class
                curLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "ActionPoint", layerName, True)
                If curLayer Is Nothing Then
                    curLayer = New ApLayer
                    curLayer.TagName = "ActionPoint"
                    curLayer.LayerType = ApLayer.ApLayerType.Vector
                    curLayer.ForInput = True
                End If
                curLayer.ShapeType = esriGeometryType.esriGeometryPoint
                curLayer.ForInput = True
                curField = curLayer.Fields.GetApFieldByTagName("ACTIONTYPE")
                If curField Is Nothing Then
                    curField = New ApField
                    curField.TagName = "ACTIONTYPE"
                    curField.FieldType = esriFieldType.esriFieldTypeInteger
                    curLayer.Fields.Add(curField, curField.TagName)
                End If
                ' The ACTIONTYPE field is listed on the action point layer but is not required to
                ' exist.
                curField.MustExist = ApField.Level.Optional

                curField = curLayer.Fields.GetApFieldByTagName("COMPSTATUS")
                If curField Is Nothing Then
                    curField = New ApField
                    curField.TagName = "COMPSTATUS"
                    curField.FieldType = esriFieldType.esriFieldTypeInteger
                    curLayer.Fields.Add(curField, curField.TagName)
                End If
                ' COMPSTATUS and DISTAWAY are marked Computed rather than Required, so their
                ' presence is not demanded of the input.
                curField.MustExist = ApField.Level.Computed
                curField = curLayer.Fields.GetApFieldByTagName("DISTAWAY")
                If curField Is Nothing Then
                    curField = New ApField
                    curField.TagName = "DISTAWAY"
                    curField.FieldType = esriFieldType.esriFieldTypeDouble
                    curLayer.Fields.Add(curField, curField.TagName)
                End If
                curField.MustExist = ApField.Level.Computed
                curLayer.Index = 1
                cApLayers.Add(curLayer, curLayer.TagName)
                'inputActionPt
                inputLineFeatureClass = ApConfigGP.GetGPParameterFromApLayer("", curLayer, "in_actionpoint_fc", _
                    esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired, 0)

                [paramArray].Add(inputLineFeatureClass)

                ' output Feature layer
                layerName = m_apProgMgr.GetVectorLocation(m_configNodeName, "")
                curLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AnalysisLine", _
                                  layerName, True)
                If curLayer Is Nothing Then
                    curLayer = New ApLayer
                    curLayer.TagName = "AnalysisLine"
                    curLayer.LayerType = ApLayer.ApLayerType.Vector
                    curLayer.ForInput = False
                End If
                curLayer.ForInput = False
                curLayer.ShapeType = esriGeometryType.esriGeometryPolyline
                curLayer.Index = 2
                ' The output layer is marked creatable with the Temporary creation mode.
                curLayer.CanCreate = ApLayer.ApLayerCreation.Temporary

                cApLayers.Add(curLayer, curLayer.TagName)

                outputLineFeatureClass = ApConfigGP.GetGPParameterFromApLayer(layerName, curLayer, "out_stream_fc", _
                    esriGPParameterDirection.esriGPParameterDirectionOutput, _
                    esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(outputLineFeatureClass)

                ' The flow direction raster is looked up with the same vector location string as
                ' the output layer.
                curLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", _
                                  layerName, True)
                If curLayer Is Nothing Then
                    curLayer = New ApLayer
                    curLayer.TagName = "FlowDirGrid"
                    curLayer.LayerType = ApLayer.ApLayerType.Raster
                    curLayer.ForInput = True
                End If
                curLayer.ForInput = True
                ' This overload takes no direction argument. The layer's Index is set after the
                ' parameter is built, but before the layer is added to cApLayers.
                inputLineFeatureClass = ApConfigGP.GetGPParameterFromApLayer("", curLayer, "in_flowdir", _
                    esriGPParameterType.esriGPParameterTypeOptional)
                curLayer.Index = 3
                cApLayers.Add(curLayer, curLayer.TagName)

                [paramArray].Add(inputLineFeatureClass)

                'in_search_tolerance, for point snapping
                inputLineFeatureClass = ApConfigGP.GetGPParameterDouble(0, 0, "search_tolerance", _
                            "Search Tolerance (Linear Unit)", esriGPParameterDirection.esriGPParameterDirectionInput, _
                            esriGPParameterType.esriGPParameterTypeOptional, -999, True, 0)
                [paramArray].Add(inputLineFeatureClass)
                m_searchtolIndex = 4
                'Return the array
                Return [paramArray]
            Catch ex As Exception
                ' On any failure the error is logged and Nothing is returned, so Validate caches
                ' Nothing and calls ParameterInfo again on its next run.
                ApConfig.Write2Log("AHCreateAnalysisLine.ParameterInfo -226," &
                                   ex.ToString, False, -1, True)
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' ParameterInfo is fetched only once, the first time validation runs. Any exception is logged
    ''' and returned as an error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
                                          ByVal envMgr As IGPEnvironmentManager) As IGPMessages _
                                          Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            'Get the parameters, if necessary
            If m_parameters Is Nothing Then
                ' This call also rebuilds cApLayers as a side effect, which is what makes
                ' Execute's layer loop possible.
                m_parameters = Me.ParameterInfo
            End If
            'Update parameters, if necessary
            If updateValues = True Then
                UpdateParameters(paramvalues, envMgr)
            End If
            'Internally Validate the parameters, returning error and warning messages.
            Dim msg2 As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            'Update error and warning messages, if necessary
            UpdateMessages(paramvalues, envMgr, msg2)
            Return msg2
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True)
            Dim errMessages As IGPMessages = New GPMessagesClass
            ' The exception text becomes a single error with code 2 instead of propagating to the
            ' framework.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function
#End Region

#Region "Execute Function"
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim nStart As Long = Date.Now.Ticks
        Dim nValidateRunTime As Long = Date.Now.Ticks
        nValidateRunTime -= nStart
        'Get geoprocessing utilities, if necessary
        If m_gpUtilities Is Nothing Then
            m_gpUtilities = New GPUtilities
        End If

        Dim apDebug As Boolean
        Dim msg As String
        Dim sMsg As New System.Collections.Hashtable
        Dim pGpV As IGPValue
        Dim pgpP As IGPParameter
        Dim curLayer As ApLayer
        'Get the input and output datasets
        Dim coordinateSystem As ISpatialReference = Nothing

        Dim resolvedLayers As ApLayers
        Dim ApMsg As String
        Try

            'Read input parameters
            Dim pFc As IFeatureClass
            ' Maps every configured layer to its supplied value, keyed by tag. For example, Stream
            ' has Index 0, so its value comes from paramvalues.Element(0) and is stored under
            ' "Stream". A repeated tag would make Hashtable.Add throw.
            For Each curLayer In cApLayers.Values
                pgpP = paramvalues.Element(curLayer.Index)
                pGpV = m_gpUtilities.UnpackGPValue(pgpP)
                sMsg.Add(curLayer.TagName, pGpV)
                ' Bit 2 of the debug level echoes each parameter's index, layer name and text
                ' value to the messages.
                If (ApConfig.AppDebugLevel And 2) = 2 Then
                    message.AddMessage(curLayer.Index & ". " & curLayer.Name & ", " & pGpV.GetAsText)
                End If
                'Get the spatial reference of input data
                If curLayer.ForInput AndAlso curLayer.TagName = "Stream" Then
                    If TypeOf pGpV Is IGPFeatureLayer Then
                        m_gpUtilities.DecodeFeatureLayer(pGpV, pFc, Nothing)
                        coordinateSystem = DirectCast(pFc, IGeoDataset).SpatialReference
                    End If
                End If
                If curLayer.TagName = "AnalysisLine" Then
                    curLayer.ShapeType = esriGeometryType.esriGeometryPolyline
                End If
            Next
            ' Turns the raw values into concrete layers using the configuration. Any non-empty
            ' ApMsg stops the run with an error before analysis lines are built.
            resolvedLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, cApLayers, _
                                                                 sMsg, ApMsg, coordinateSystem)
            If ApMsg <> "" Then
                message.AddError(2, ApMsg)
                Exit Sub
            End If

            ' Reads the ProgDebug program setting. An integer value also overwrites the global
            ' ApConfig.AppDebugLevel, and anything else leaves the global level as the fallback.
            ss = ApConfigWork.pApProgMgr.GetProgramParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "ProgDebug")

            Dim debugLevel As Integer
            If Integer.TryParse(ss, debugLevel) = False Then
                debugLevel = ApConfig.AppDebugLevel
            Else
                ApConfig.AppDebugLevel = debugLevel
            End If
            Dim searchTol As Double = 0
            Dim gpValue As IGPValue
            pgpP = paramvalues.Element(m_searchtolIndex)
            gpValue = m_gpUtilities.UnpackGPValue(pgpP)
            Dim tolText As String = gpValue.GetAsText

            ' Only positive numeric text becomes the tolerance. For example, "25" gives 25.0,
            ' while "0", "-3", an empty value or non-numeric text leave searchTol at 0.
            If IsNumeric(tolText) AndAlso CDbl(tolText) > 0 Then
                searchTol = CDbl(tolText)
            End If

            ' The resolved layers carry the stream, action point, output and optional flow
            ' direction data into the analysis line routine.
            ApConfigGP.CreateAnalysisLine(resolvedLayers, trackcancel, message, ApMsg, _
                                           searchTol, 5000, debugLevel)

            If apDebug = False AndAlso msg <> "" Then
                message.AddMessage(msg)
            End If

            'Read output parameter
            curLayer = resolvedLayers.GetApLayerByTagName("AnalysisLine")
            If curLayer IsNot Nothing Then
                pgpP = paramvalues.Element(curLayer.Index)

                ' Packs the created feature class path as a feature layer output value into the
                ' original parameter slot, so downstream tools receive it.
                pGpV = m_gpUtilities.CreateParameterValue(curLayer.FullDataPathFC, _
                New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pGpV, pgpP)

                ' The result is added to the map only when both the utilities and the geoprocessor
                ' settings allow it.
                If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                    m_gpUtilities.AddToMap(pGpV, curLayer.Name, False, Nothing)
                End If
                pgpP.Value.SetAsText(curLayer.FullDataPathFC)
            End If

            message.AddMessage(msg)

        Catch ex As Exception
            ' Any failure becomes an error with code -422, prefixed by the tool name, instead of
            ' being rethrown.
            message.AddError(-422, k_FunctionName & ex.ToString)
        Finally
            ' Releases the COM spatial reference obtained from the stream feature class, then
            ' forces a collection so that pending COM wrappers are finalized.
            If coordinateSystem IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(coordinateSystem)
                coordinateSystem = Nothing
            End If

            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub


#End Region

#Region "Update Function"
    ''' <summary>
    ''' Reads whether the messages object reports an error but changes nothing. Any exception here
    ''' is logged and not rethrown, so validation results pass through unchanged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Dim result As Boolean
        Try
            result = CType(Messages, IGPMessage).IsError
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

    ''' <summary>
    ''' Validate calls this method when updateValues is True. It leaves every parameter value as
    ''' supplied.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
    End Sub
#End Region

#End Region
#End Region
End Class
