' Implements an ArcGIS geoprocessing function that takes a DEM raster and writes two polygon
' feature outputs, sink polygons and their drainage areas, through the Arc Hydro layer framework.
' ParameterInfo builds a three-parameter list from layer tags in the Arc Hydro configuration. That
' configuration comes either from the open map document or from ArcHydroTools.xml in the
' application folder. Validate and Execute both fill an invalid first parameter with the
' configured DEM and revalidate. Validate then adjusts the output properties from the DEM, while
' Execute maps the values onto tagged layers, computes a z factor and runs the sink evaluation.
' Execute relies on ParameterInfo and Validate having run first, since m_gpUtilities and
' m_parameters are assigned only there.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports System
Imports System.Xml
Imports System.Collections
Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' <para>The Sink Evaluation geoprocessing tool evaluates the sinks in a DEM. </para>    
''' </summary>
<ComClass("e9cb1b1b-14f7-4b37-8629-f3df11407b4a", "9106640e-0a9b-4f12-bec5-1356acdd9880", "7fea58e9-d8b3-4dcb-8399-964df72b62fe")> _
    <ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHSinkEval")> _
    Public Class AHSinkEval
    Implements IGPFunction

    ' Note that by default the helpContextID is the CLSID of the function.
    ' Use this member variable if the helpContextID is different from the 
    ' function's CLSID.  This value is returned by the HelpContext property.
    Dim m_metaDataFile As String = "SinkEvaluation_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext, which declares Integer, so the value is narrowed on return; this
    ''' number fits within Integer range.
    ''' </summary>
    Dim m_helpContextID As Int64 = 60030012
    Dim m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities

    ''' <summary>
    ''' Arc Hydro program manager shared by ParameterInfo, Validate and Execute; ParameterInfo and
    ''' Execute each replace it with the one found in the open map, or with a new one loaded from
    ''' ArcHydroTools.xml.
    ''' </summary>
    Dim m_apProgMgr As ApFramework9.ApProgWorkMgr
    Dim m_ahdName As String
    ''' <summary>
    ''' Configuration node name, assigned only from LoadXml when no map holds a program manager, and
    ''' passed to every layer lookup.
    ''' </summary>
    Dim m_configNodeName As String
    ''' <summary>
    ''' Element name of the active map, assigned only when a program manager is found in the open
    ''' map; used with m_configNodeName to find layers configured for that map.
    ''' </summary>
    Dim m_ahProjName As String

    ''' <summary>
    ''' Parameter definitions cached on the first Validate call and reused by Execute for
    ''' InternalValidate.
    ''' </summary>
    Dim m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Dim m_geoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

#Region "IGPFunction Members"

    Public ReadOnly Property Name() As String _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Must match the name passed to the function factory in FullName.
            Name = "SinkEvaluation"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Sink Evaluation"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Created lazily here; Validate reaches this through ParameterInfo on its first
                ' call, while Execute uses the object without creating it.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                End If

                'description of the input DEM
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' No program manager in an open map: the configuration file in the application
                ' folder is loaded instead, and LoadXml's result becomes the node name for later
                ' lookups.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
                    'arcmap doc is not open
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a map open, the project name is the map's element name, so lookups find
                    ' the layers configured for that map.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim esriParams As ESRI.ArcGIS.esriSystem.IArray
                Dim inputDEM As ApFramework9.ApLayer
                Dim sinkLayer As ApFramework9.ApLayer
                Dim dareaLayer As ApFramework9.ApLayer
                Dim inPath As String
                Dim param As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
                Dim param3 As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit

                esriParams = New ESRI.ArcGIS.esriSystem.ArrayClass

                ' Each parameter is seeded from the layer configured under a tag (DEM, SinkPoly,
                ' SinkDArea); the order of the Add calls fixes the indices 0, 1 and 2 that
                ' Validate and Execute read.
                inputDEM = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", inPath, True)
                param = ApConfigGPNoAHD.GetGPParameterFromApLayer("", inputDEM, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                esriParams.Add(param)

                sinkLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoly", inPath, True)
                ' Output parameters receive inPath as their path, whereas the DEM parameter gets
                ' an empty path.
                param = ApConfigGPNoAHD.GetGPParameterFromApLayer(inPath, sinkLayer, "out_sink_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                esriParams.Add(param)

                dareaLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkDArea", inPath, True)
                param3 = ApConfigGPNoAHD.GetGPParameterFromApLayer(inPath, dareaLayer, "out_sink_drainage_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                esriParams.Add(param3)


                ParameterInfo = esriParams

            Catch ex As Exception
                ' Any exception yields Nothing rather than a partially filled array.
                ParameterInfo = Nothing
            Finally
                ' Forces a collection and waits for finalizers, so COM wrappers left unreferenced
                ' while building parameters are finalized before the getter returns, on success or
                ' failure.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Try
            'Validate the incoming parameter values.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            Dim returnMessages As ESRI.ArcGIS.Geodatabase.IGPMessages
            ' The first message describes the DEM parameter, which the check below relies on.
            returnMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'if there is an error message for parameter(0) because the environments are not set, set the environments and revalidate 
            Dim gpMsg As IGPMessage
            Dim IsChanged As Boolean
            gpMsg = returnMessages.GetMessage(0)

            ' When the DEM parameter is in error, for example when left empty, the DEM layer from
            ' the configuration is converted to an input value and packed into it.
            If (gpMsg.IsError) Then
                'set the environments according to parameter(0)
                Dim aoi As ESRI.ArcGIS.Geodatabase.IGPValue
                Dim gpDEM As ESRI.ArcGIS.Geodatabase.IGPValue

                Dim navInParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(0)
                aoi = m_gpUtilities.UnpackGPValue(navInParam)

                Dim DEMPath As String
                Dim inputDEM As ApFramework9.ApLayer
                inputDEM = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", DEMPath, True)

                gpDEM = ApConfigGPNoAHD.GPValueFromApLayer(DEMPath, inputDEM, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpDEM, navInParam)
                IsChanged = True
            End If

            ' Revalidate only after the DEM was replaced, so the returned messages describe the
            ' substituted value.
            If IsChanged Then returnMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'update the outputs according to messages from parameter(0) and (1)
            If returnMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim aoi As ESRI.ArcGIS.Geodatabase.IGPValue
                Dim drainagegp As ESRI.ArcGIS.Geodatabase.IGPValue

                Dim demParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(0)
                aoi = m_gpUtilities.UnpackGPValue(demParam)

                ' Outputs are adjusted only once a DEM value exists; each output value is
                ' unpacked, passed with the environment manager and DEM value to
                ' UpdateOutputProperties, then packed back into its parameter.
                If Not aoi.IsEmpty Then
                    'update output paths and workspace according to AOI 

                    Dim dareaParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(1)
                    ' Index 1 is the sink polygon output and index 2 the drainage area output,
                    ' following the order built in ParameterInfo.
                    drainagegp = m_gpUtilities.UnpackGPValue(dareaParam)
                    ApConfigGPNoAHD.UpdateOutputProperties(envMgr, aoi, drainagegp)
                    m_gpUtilities.PackGPValue(drainagegp, dareaParam)

                    Dim demareaParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(2)
                    drainagegp = m_gpUtilities.UnpackGPValue(demareaParam)
                    ApConfigGPNoAHD.UpdateOutputProperties(envMgr, aoi, drainagegp)
                    m_gpUtilities.PackGPValue(drainagegp, demareaParam)
                End If

            End If

            Validate = returnMessages
        Catch ex As Exception
            ' Any exception during validation is returned as an error in the message list.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            ' Error code 2 is the same code Execute uses for its errors.
            errMessages.AddError(2, ex.Message)
            Validate = errMessages
        End Try
    End Function


    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim gpMessages As ESRI.ArcGIS.Geodatabase.IGPMessages
        Try

            'Validate the parameter information again. For example, if a feature set is passed in
            '  a selection on the features may have been made since Validate.
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim gpMsg As IGPMessage
            Dim IsChanged As Boolean
            ' Any validation error marks the values as changed, which forces the second validation
            ' below even if the DEM is not replaced.
            If gpMessages.MaxSeverity = ESRI.ArcGIS.Geodatabase.esriGPMessageSeverity.esriGPMessageSeverityError Then
                IsChanged = True
            End If

            gpMsg = gpMessages.GetMessage(0)

            ' Same DEM substitution as in Validate, but validation here passes False for
            ' updateValues.
            If (gpMsg.IsError) Then
                'set the environments according to parameter(0)
                Dim aoi As ESRI.ArcGIS.Geodatabase.IGPValue
                Dim gpDEM As ESRI.ArcGIS.Geodatabase.IGPValue

                Dim navInParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(0)
                aoi = m_gpUtilities.UnpackGPValue(navInParam)

                Dim DEMPath As String
                Dim demLayer As ApFramework9.ApLayer
                demLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", DEMPath, True)

                gpDEM = ApConfigGPNoAHD.GPValueFromApLayer(DEMPath, demLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpDEM, navInParam)
                IsChanged = True
            End If

            If IsChanged Then gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ' The flag is reused to mean "stop"; only the DEM's message is checked, so errors
            ' reported for the two outputs do not end the run here.
            IsChanged = False
            gpMsg = gpMessages.GetMessage(0)
            If (gpMsg.IsError) Then
                message.AddError(2, "in_dem_raster not defined properly.")
                IsChanged = True
            End If

            If IsChanged Then Exit Sub

            'get dem and sinks and ainput layer
            Dim demParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(0)
            Dim demgp As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(demParam)

            Dim sinkparam As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(1)
            Dim sinkgp As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(sinkparam)

            Dim dareaparam As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(2)
            Dim dareagp As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(dareaparam)

            ' Repeats the lookup done in ParameterInfo so the layer resolution below uses the
            ' current map or the configuration file.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
                'arcmap doc is not open
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim gpvarray As Hashtable
            Dim inputDEM As ApFramework9.ApLayer
            Dim inputSink As ApFramework9.ApLayer
            Dim inputDArea As ApFramework9.ApLayer

            Dim aLayers As ApFramework9.ApLayers
            Dim outLayers As ApFramework9.ApLayers
            Dim inPath As String
            Dim pathMsg As String

            Dim neededFields As ApFramework9.ApFields

            ' Maps each layer tag to the value supplied for it; Hashtable.Add throws on a repeated
            ' key, so each tag can be added only once.
            gpvarray = New Hashtable

            aLayers = New ApFramework9.ApLayers

            ' The DEM is created with True as the second argument, while both outputs pass False
            ' and request apLCFeatureCreate with polygon geometry.
            inputDEM = aLayers.Create( _
                "DEM", _
                True)
            aLayers.Add(inputDEM)
            gpvarray.Add(inputDEM.TagName, demgp)

            inputSink = aLayers.Create(
                "SinkPoly", _
                False, _
                , _
                ApFramework9.ApLayerCreation.apLCFeatureCreate, _
                Nothing, _
                esriGeometryType.esriGeometryPolygon)
            ' Fields the sink output must carry, all declared as strings; GRIDID alone passes an
            ' extra argument of 0.
            neededFields = inputSink.Fields
            neededFields.Add(neededFields.Create("HYDROID", _
                                                ApFramework9.ApFieldMustExist.apFMEField, _
                                                esriFieldType.esriFieldTypeString))
            neededFields.Add(neededFields.Create("GRIDID", _
                                                ApFramework9.ApFieldMustExist.apFMEField, _
                                                esriFieldType.esriFieldTypeString, , , 0))
            neededFields.Add(neededFields.Create("DRAINID", _
                                                ApFramework9.ApFieldMustExist.apFMEField, _
                                                esriFieldType.esriFieldTypeString))
            neededFields.Add(neededFields.Create("ISSINK", _
                                                ApFramework9.ApFieldMustExist.apFMEField, _
                                                esriFieldType.esriFieldTypeString))
            neededFields.Add(neededFields.Create("FILLDEPTH", _
                                                ApFramework9.ApFieldMustExist.apFMEField, _
                                                esriFieldType.esriFieldTypeString))
            neededFields.Add(neededFields.Create("FILLAREA", _
                                                ApFramework9.ApFieldMustExist.apFMEField, _
                                                esriFieldType.esriFieldTypeString))
            neededFields.Add(neededFields.Create("FILLAREA", _
                                                ApFramework9.ApFieldMustExist.apFMEField, _
                                                esriFieldType.esriFieldTypeString))
            neededFields.Add(neededFields.Create("FILLVOLUME", _
                                                ApFramework9.ApFieldMustExist.apFMEField, _
                                                esriFieldType.esriFieldTypeString))
            neededFields.Add(neededFields.Create("BOTTOMELEV", _
                                                ApFramework9.ApFieldMustExist.apFMEField, _
                                                esriFieldType.esriFieldTypeString))
            neededFields.Add(neededFields.Create("FILLELEV", _
                                                ApFramework9.ApFieldMustExist.apFMEField, _
                                                esriFieldType.esriFieldTypeString))
            neededFields.Add(neededFields.Create("DRAINAREA", _
                                                ApFramework9.ApFieldMustExist.apFMEField, _
                                                esriFieldType.esriFieldTypeString))

            aLayers.Add(inputSink)
            gpvarray.Add(inputSink.TagName, sinkgp)

            inputDArea = aLayers.Create(
                "SinkDArea", _
                False, _
                , _
                ApFramework9.ApLayerCreation.apLCFeatureCreate, _
                Nothing, _
                esriGeometryType.esriGeometryPolygon)

            ' The drainage area output needs only the HYDROID and GRIDID fields.
            neededFields = inputDArea.Fields
            neededFields.Add(neededFields.Create("HYDROID", _
                                                ApFramework9.ApFieldMustExist.apFMEField, _
                                                esriFieldType.esriFieldTypeString))
            neededFields.Add(neededFields.Create("GRIDID", _
                                                ApFramework9.ApFieldMustExist.apFMEField, _
                                                esriFieldType.esriFieldTypeString))

            aLayers.Add(inputDArea)
            gpvarray.Add(inputDArea.TagName, dareagp)

            Dim dsGeo As ESRI.ArcGIS.Geodatabase.IDEGeoDataset
            ' The DEM value is cast to IDEGeoDataset to read its spatial reference; a value that
            ' does not implement it raises an exception reported by the catch below.
            dsGeo = demgp
            ' Resolves every tagged layer against the supplied values and the DEM's spatial
            ' reference; a non-empty inPath afterwards carries an error text and ends the run.
            outLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, aLayers, gpvarray, inPath, dsGeo.SpatialReference)

            If inPath <> "" Then
                message.AddError(2, inPath)
                Exit Sub
            End If

            'get the dem raster layer filename from DEM
            inputDEM = outLayers.GetApLayerByTagName("DEM")
            Dim inputDEMLayer As ApFramework9.ApLayer = aLayers.GetApLayerByTagName("DEM")
            Dim demRLayer As ESRI.ArcGIS.Carto.IRasterLayer
            ' The DEM's raster layer and its raster as a geodataset are needed to read the
            ' vertical units for the z factor.
            demRLayer = inputDEMLayer.pLayer
            Dim demDs As ESRI.ArcGIS.Geodatabase.IGeoDataset
            demDs = demRLayer.Raster
            'as of version 2.0, use this factor that converts from z units to meters instead of linear unit factor
            Dim zFactor As Double

            ' The call reports trouble through inPath rather than by throwing; as a worked case, a
            ' DEM whose z values are in centimeters would need a factor of 0.01 to reach meters.
            zFactor = ESRI.PRIREFEN.ApHydro.GDBHelper.ReturnZUnitFactorGP(demDs, message, inPath)

            ' A non-empty inPath here is not fatal: its text is reported and the run continues
            ' with 1.0, which leaves elevations unchanged, as if they were already in meters.
            If inPath <> "" Then
                'AddWarning also automatically raises a message
                message.AddMessage(inPath)
                message.AddWarning("Z factor computation did not succeed. Using a factor of 1 instead!")
                zFactor = 1.0
            End If


            ' Runs the evaluation on the resolved layers; as with the earlier calls, a non-empty
            ' inPath afterwards is an error text.
            ApHydro.ArcHydroOp.SinkEvaluation(outLayers, zFactor, , trackcancel, message, inPath)
            If inPath <> "" Then
                message.AddError(2, inPath)
                Exit Sub
            End If

            'outputs
            Dim outputParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim outputDs As String

            ' Only when the host can add to a map are the outputs rebuilt as feature layer values
            ' from their full paths, packed into their parameters and added to the map; otherwise
            ' the parameters keep the values given at the start.
            If m_gpUtilities.CanAddToMap Then
                outputParam = sinkparam 'IGPParameter
                Dim sinkoutGP As ESRI.ArcGIS.Geodatabase.IGPDataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                inputSink = outLayers.GetApLayerByTagName("SinkPoly")
                outputDs = ApConfigGPNoAHD.GetApLayerFullPath(inputSink, pathMsg)
                sinkgp = m_gpUtilities.CreateParameterValue(outputDs, sinkoutGP, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(sinkgp, outputParam)
                m_gpUtilities.AddToMap(sinkgp, inputSink.Name, False, Nothing)
                outputParam.Value.SetAsText(outputDs)

                Dim dareaoutGP As ESRI.ArcGIS.Geodatabase.IGPDataType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                outputParam = dareaparam 'IGPParameter
                inputDArea = outLayers.GetApLayerByTagName("SinkDArea")
                outputDs = ApConfigGPNoAHD.GetApLayerFullPath(inputDArea, pathMsg)
                dareaGP = m_gpUtilities.CreateParameterValue(outputDs, dareaoutGP, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(dareaGP, outputParam)
                m_gpUtilities.AddToMap(dareaGP, inputDArea.Name, False, Nothing)
                outputParam.Value.SetAsText(outputDs)
            End If

            Exit Sub

        Catch ex As Exception
            ' ToString carries the exception type and stack trace, not only the message that
            ' Validate reports.
            message.AddError(2, ex.ToString)
            Exit Sub
        Finally
        End Try
    End Sub


    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim productName As ESRI.ArcGIS.esriSystem.IName
            ' The name is resolved through the package's function factory under the same string
            ' that Name returns.
            Dim factoryName As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            productName = factoryName.GetFunctionName("SinkEvaluation")
            FullName = productName
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        GetRenderer = Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed

        ' No license check is made; the tool always reports itself licensed.
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' If you return a valid CLSID string, ArcGIS will show your dialog 
            ' when the tool is opened in ArcToolbox.
            ' If you return Nothing, a generic non-editable dialog will be shown.
            DialogCLSID = Nothing
        End Get
    End Property

#End Region

End Class
