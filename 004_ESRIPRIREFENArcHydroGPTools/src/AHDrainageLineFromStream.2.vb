' Runs an Arc Hydro geoprocessing tool that derives a drainage line feature class from a stream
' feature class and a flow direction raster, with optional sink watershed and sink link rasters.
' ParameterInfo reads the Arc Hydro document and project names from the geoprocessor environment,
' loads the configuration through ApFramework9.ApProgWorkMgr, and defaults five positional
' parameters from configured layers. Validate and Execute both run InternalValidate against the
' cached parameter array; when an input reports an error, they refill it from the configured layer
' and validate again. Execute relies on m_parameters and m_gpUtilities having been set by an
' earlier ParameterInfo or Validate call. It then resolves every tag to a layer, opens the
' stream's "_FS" table, scales the configured step size by the mean cell size, and calls the
' drainage line operation before adding the output to the map.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
''' <summary>
''' The Guid and ProgId register this class for COM so the function factory can create it, and
''' ClassInterfaceType.None exposes only the implemented interfaces.
''' </summary>
<Guid("37170a6c-1121-4d35-991f-4f00df078034")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHDrainageLineFromStream")> _
Public Class AHDrainageLineFromStream: Implements IGPFunction
#Region "GPFunction Members"
    ''' <summary>
    ''' FullName passes this value to the function factory to look the tool up, so it has to match
    ''' the name the factory hands out.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "DrainageLineFromStream"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Drainage Line from Stream"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Each read creates a new factory and asks it for the name object registered under
            ' Name.
            Dim aGPFunFact As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(aGPFunFact.GetFunctionName(Me.Name), IName)
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' The Long field set in the constructor is narrowed to Integer here.
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself as licensed without any check.
        Return True
    End Function

    Private m_metaDataFile As String
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return Me.m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Nothing makes the framework show its standard parameter dialog.
            Return Nothing
        End Get
    End Property

    Private m_helpContextID As Long
    Private m_gpUtility2 As IGPUtilities2
    Private m_gpMessages As IGPMessages
    ''' <summary>
    ''' Besides the metadata and help settings, the constructor creates the geoprocessor that
    ''' ParameterInfo and Execute use to read the "ahdocument" and "ahprojectname" environment
    ''' values.
    ''' </summary>
    Sub New()
        m_metaDataFile = "DrainageLineFromStream_archydro.xml"
        m_helpContextID = 60030018
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()
    End Sub

    Private m_geoProcessor As IGeoProcessor
    Private m_gpUtilities As IGPUtilities

    ''' <summary>
    ''' Holds the loaded configuration. ParameterInfo creates it, Validate reads from it, and
    ''' Execute replaces it and then releases it in its Finally block.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr

    Private m_ahdName As String
    ''' <summary>
    ''' Caches ParameterInfo's result so InternalValidate always checks values against the same
    ''' parameter definitions.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Returned by LoadXml and passed to every configuration lookup, so it is valid only for the
    ''' manager that produced it.
    ''' </summary>
    Private m_configNodeName As String

    Private m_ahProjName As String

    ''' <summary>
    ''' Every read rebuilds m_gpUtilities and the manager from the current environment, so it also
    ''' refreshes the state that Validate and Execute share. Parameters are added in a fixed order:
    ''' 0 flow direction, 1 stream, 2 output drainage line, 3 sink watershed, 4 sink link. Validate
    ''' and Execute address values and messages by these positions, so reordering the additions
    ''' breaks both.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                m_gpUtilities = New GPUtilitiesClass

                'get the required parameters names for Arc Hydro Functional Machine
                m_ahdName = CType(m_geoProcessor.GetEnvironmentValue("ahdocument"), String)
                m_ahProjName = CType(m_geoProcessor.GetEnvironmentValue("ahprojectname"), String)
                ' CheckAndCreateAHD may return a different document name, and that returned value
                ' is the one loaded and kept.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Dim agpParams As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim aGpParam As IGPParameterEdit
                Dim outDrainageLayer As ApFramework9.ApLayer
                Dim field As String
                Dim outDrainage As IGPParameterEdit
                Dim aLayer As ApFramework9.ApLayer
                'parameters required for drainageLineFromStream

                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", field)
                ' Input parameters pass an empty string as the first argument. Only the value left
                ' in field by the DrainageLine lookup is passed on, for the output parameter.
                aGpParam = ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_flowdir_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                agpParams.Add(aGpParam)

                'input stream
                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", field)
                aGpParam = ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_stream_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                agpParams.Add(aGpParam)

                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", field)
                outDrainage = ApConfigGP.GetGPParameterFromApLayer(field, aLayer, "out_drainageline_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                agpParams.Add(outDrainage)

                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkWatershed", field)
                aGpParam = ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_sinkwatershed_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                ' Clearing the value after construction keeps the optional sink rasters empty
                ' unless the user picks one, whatever default GetGPParameterFromApLayer applied.
                aGpParam.Value = Nothing
                agpParams.Add(aGpParam)

                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink", field)
                aGpParam = ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_sinklink_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                aGpParam.Value = Nothing
                agpParams.Add(aGpParam)

                Return agpParams

            Catch ex As Exception
                ' Any failure yields Nothing instead of an array. Validate then caches Nothing,
                ' and the later InternalValidate call throws into Validate's own Catch.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Validates in two passes. A flow direction or stream input that fails is replaced with the
    ''' configured layer and checked again, and the output parameter's fields are refreshed only
    ''' when nothing is in error.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Try
            Dim outputError As Boolean

            If m_parameters Is Nothing Then
                ' On the first call this also creates m_gpUtilities, which the next line needs.
                m_parameters = Me.ParameterInfo
            End If

            Dim aMessages As IGPMessages
            ' Messages come back in parameter order, so message 0 belongs to the flow direction
            ' input and message 1 to the stream input.
            aMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            'derived output should only be fileName, so skip aMessages(2) temporaily
            Dim aMessage As IGPMessage
            Dim aGpValue As IGPValue
            Dim aGpParam As IGPParameter
            aMessage = aMessages.GetMessage(0)
            ' For example, an empty in_flowdir_raster reports an error here, gets the configured
            ' FlowDirGrid layer packed into it, and sets outputError so the whole set is validated
            ' again.
            If (aMessage.IsError) Then
                'input flow direction from ArcHydro Layers
                aGpParam = paramvalues.Element(0)
                Dim pGPVal As IGPValue = m_gpUtilities.UnpackGPValue(aGpParam)
                Dim aLayerName As String
                Dim aLayer As ApFramework9.ApLayer
                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", aLayerName)
                aGpValue = ApConfigGP.GPValueFromApLayer(aLayerName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(aGpValue, aGpParam)
                outputError = True
            End If

            aMessage = aMessages.GetMessage(1)
            If (aMessage.IsError) Then
                'input stream from ArcHydro Layers
                aGpParam = paramvalues.Element(1)
                Dim pGPVal As IGPValue = m_gpUtilities.UnpackGPValue(aGpParam)
                Dim aLayerName As String
                Dim aLayer As ApFramework9.ApLayer
                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", aLayerName)
                aGpValue = ApConfigGP.GPValueFromApLayer(aLayerName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(aGpValue, aGpParam)
                outputError = True
            End If

            If (outputError) Then
              
                ' Re-running validation makes the returned messages reflect the filled-in values.
                ' The result can still be an error if the configured layer cannot satisfy the
                ' parameter.
                aMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            End If

            'testing verion
            If (aMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError) Then
                ' This is reached only when no message is an error. It describes the DrainageLine
                ' layer with five required string fields so the output parameter can be brought in
                ' line with the configuration.
                Dim apLayers As ApFramework9.ApLayers
                apLayers = New ApFramework9.ApLayers
                'drainageline
                Dim apLayer As ApFramework9.ApLayer
                apLayer = apLayers.Create("DrainageLine", False, ApFramework9.ApLayerType.apLayerGdbFeatureClass, ApFramework9.ApLayerCreation.defaultLayer, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
                Dim pFields As ApFramework9.ApFields = apLayer.Fields
                'HydroID
                Dim aField As ApFramework9.ApField
                ' apFieldMustExist marks these fields as required on the output, while Execute
                ' describes the stream's fields with apFieldCanExist.
                aField = pFields.Create("HydroID", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString, , , , , , 1)
                pFields.Add(aField, aField.TagName)

                'gridcode
                aField = pFields.Create("GridID", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString, , , , , , 1)
                pFields.Add(aField, aField.TagName)

                'nextdown Field
                aField = pFields.Create("NextDownID", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString, , , , , , 1)
                pFields.Add(aField, aField.TagName)

                'from node and tonode
                aField = pFields.Create("FromNode", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString, , , , , , 1)
                pFields.Add(aField, aField.TagName)
                'from node and tonode
                aField = pFields.Create("ToNode", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString, , , , , , 1)
                pFields.Add(aField, aField.TagName)

                apLayers.Add(apLayer, apLayer.TagName)
                ' Index 2 is the output drainage line parameter, and it is updated only when it
                ' already holds a value.
                aGpParam = paramvalues.Element(2)
                aGpValue = m_gpUtilities.UnpackGPValue(aGpParam)
                If Not (aGpValue.IsEmpty) Then
                    'update the output parameter with possible changes
                    apLayer = apLayers.GetApLayerByTagName("DrainageLine")
                    Dim aApLayer2 As ApFramework9.ApLayer
                    ' The locally built layer supplies only its tag here. The configured
                    ' DrainageLine layer is what updates the output parameter's fields.
                    aApLayer2 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLayer.TagName, "")
                    ApConfigGP.UpdateGPParameterWithFields(aGpParam, aApLayer2)


                End If
            End If

            Return aMessages

        Catch ex As Exception
            ' Any exception during validation is returned as an error message.
            Dim errMessages As IGPMessages = New GPMessagesClass
            ' Severity code 2 is used for every error this class adds, and returning the exception
            ' text keeps a validation failure from escaping to the framework.
            errMessages.AddError(2, ex.ToString)
            Return errMessages

        End Try
    End Function
    ''' <summary>
    ''' Refills failing inputs from configuration and stops with a message if flow direction or
    ''' stream remains invalid. It then resolves every parameter to a configured layer, runs the
    ''' drainage line operation and publishes the output. Errors are reported through message rather
    ''' than thrown.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Try
            'revalidate to get updated messages back
            Dim aMessages As IGPMessages
            ' Unlike Validate, this pass does not update values, so it only reports the current
            ' state.
            aMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim outputError As Boolean

            'get the data derived determined in update parameters and make sure it's valid
            'cehck the error state, if only the derived data is invalid, then update those as well

            If (aMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                ' Any error at all forces a second validation below, even if none of the inputs
                ' checked next is replaced.
                outputError = True
            End If

            Dim aMessage As IGPMessage
            Dim aGpValue As IGPValue
            Dim aGpParam As IGPParameter

            aMessage = aMessages.GetMessage(0)
            If (aMessage.IsError) Then
                'io flow direction from ArcHydro Layers
                aGpParam = paramvalues.Element(0)
                Dim pGPVal As IGPValue = m_gpUtilities.UnpackGPValue(aGpParam)
                Dim aLayerName As String
                Dim aLayer As ApFramework9.ApLayer
                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", aLayerName)
                aGpValue = ApConfigGP.GPValueFromApLayer(aLayerName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(aGpValue, aGpParam)
                outputError = True
            End If

            aMessage = aMessages.GetMessage(1)
            If (aMessage.IsError) Then
                'input stream from ArcHydro Layers
                aGpParam = paramvalues.Element(1)
                Dim pGPVal As IGPValue = m_gpUtilities.UnpackGPValue(aGpParam)
                Dim aLayerName As String
                Dim aLayer As ApFramework9.ApLayer
                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", aLayerName)
                aGpValue = ApConfigGP.GPValueFromApLayer(aLayerName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(aGpValue, aGpParam)
                outputError = True
            End If

            'sink watershed
            aMessage = aMessages.GetMessage(3)
            If (aMessage.IsError) Then
                'input sink watershed from ArcHydro Layers
                aGpParam = paramvalues.Element(3)
                Dim pGPVal As IGPValue = m_gpUtilities.UnpackGPValue(aGpParam)
                Dim aLayerName As String
                Dim aLayer As ApFramework9.ApLayer
                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkWatershed", aLayerName)
                aGpValue = ApConfigGP.GPValueFromApLayer(aLayerName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(aGpValue, aGpParam)
                outputError = True
            End If


            aMessage = aMessages.GetMessage(4)
            If (aMessage.IsError) Then
                'input sink link from ArcHydro Layers
                aGpParam = paramvalues.Element(4)
                Dim pGPVal As IGPValue = m_gpUtilities.UnpackGPValue(aGpParam)
                Dim aLayerName As String
                Dim aLayer As ApFramework9.ApLayer
                aLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink", aLayerName)
                aGpValue = ApConfigGP.GPValueFromApLayer(aLayerName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(aGpValue, aGpParam)
                outputError = True
            End If

            If (outputError) Then

                aMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            End If
            ' The flag is reset so that only flow direction or stream errors left after the refill
            ' stop the run. Errors on the output or sink parameters do not stop it here.
            outputError = False
            aMessage = aMessages.GetMessage(0)
            If (aMessage.IsError) Then
                message.AddError(2, "in_flowdir_raster not defined properly.")
                outputError = True
            End If

            aMessage = aMessages.GetMessage(1)
            If (aMessage.IsError) Then
                message.AddError(2, "in_stream_features not defined properly.")
                outputError = True
            End If


            If (outputError) Then
                Exit Sub
            End If

            ' Values are unpacked by the same fixed positions that ParameterInfo defined.
            aGpParam = paramvalues.Element(0)
            Dim aGpFlowDir As IGPValue
            aGpFlowDir = m_gpUtilities.UnpackGPValue(aGpParam)

            aGpParam = paramvalues.Element(1)
            Dim aGpStream As IGPValue
            aGpStream = m_gpUtilities.UnpackGPValue(aGpParam)

            'get drainage layer possible set by user
            Dim aGpDrainage As IGPValue
            Dim aGpDrainageParam As IGPParameter
            aGpDrainageParam = paramvalues.Element(2)
            aGpDrainage = m_gpUtilities.UnpackGPValue(aGpDrainageParam)

            'get sinkwatershed layer
            aGpParam = paramvalues.Element(3)
            Dim aGpSinkWatershed As IGPValue
            aGpSinkWatershed = m_gpUtilities.UnpackGPValue(aGpParam)

            'get sinklink layer
            aGpParam = paramvalues.Element(4)
            Dim aGpSinkLink As IGPValue
            aGpSinkLink = m_gpUtilities.UnpackGPValue(aGpParam)

            'get ArcHydroData path
            m_ahdName = CType(m_geoProcessor.GetEnvironmentValue("ahdocument"), String)
            m_ahProjName = CType(m_geoProcessor.GetEnvironmentValue("ahprojectname"), String)
            ' The manager left from ParameterInfo is released before being replaced, so the old
            ' COM object is not kept alive alongside the new one.
            If Not (m_apProgMgr Is Nothing) Then
                Marshal.ReleaseComObject(m_apProgMgr)
            End If
            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Dim iProgDebug As Integer
            iProgDebug = m_apProgMgr.iProgDebug

            '****** this code we leave here although some lines might be confusing but
            '****** is not used. We have to retrieve all of the private variables ie. aFlowDirLayer etc before
            '****** the tool is called otherwise the procedure will crash.

            'add input flowdirection grid to apLayers
            Dim apLayers As ApFramework9.ApLayers
            Dim apLayer As ApFramework9.ApLayer
            Dim apFields As ApFramework9.ApFields
            Dim aField As ApFramework9.ApField
            Dim hashValue As Hashtable
            ' hashValue maps each layer tag to the value the user supplied for it, so
            ' GetApLayersByGPValueCollection can pair every described layer with its input.
            hashValue = New Hashtable
            apLayers = New ApFramework9.ApLayers
            ' Input layers pass True and the defaultLayer mode. The DrainageLine output passes
            ' False and newLayer.
            apLayer = apLayers.Create("FlowDirGrid", True, ApFramework9.ApLayerType.apLayerGdbFeatureClass, ApFramework9.ApLayerCreation.defaultLayer, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            apLayers.Add(apLayer, apLayer.TagName)
            hashValue.Add(apLayer.TagName, aGpFlowDir)

            'add input stream to apLayers
            apLayer = apLayers.Create("Stream", True, ApFramework9.ApLayerType.apLayerGdbFeatureClass, ApFramework9.ApLayerCreation.defaultLayer, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            apFields = apLayer.Fields
            'hydroid
            aField = apFields.Create("HydroID", ApFramework9.ApFieldMustExist.apFieldCanExist, esriFieldType.esriFieldTypeString, , , , , , 1)
            apFields.Add(aField, aField.TagName)
            'nextdownid
            aField = apFields.Create("NextDownID", ApFramework9.ApFieldMustExist.apFieldCanExist, esriFieldType.esriFieldTypeString, , , , , , 1)
            apFields.Add(aField, aField.TagName)
            'from node
            aField = apFields.Create("FromNode", ApFramework9.ApFieldMustExist.apFieldCanExist, esriFieldType.esriFieldTypeString, , , , , , 1)
            apFields.Add(aField, aField.TagName)
            'tonode
            aField = apFields.Create("ToNode", ApFramework9.ApFieldMustExist.apFieldCanExist, esriFieldType.esriFieldTypeString, , , , , , 1)
            apFields.Add(aField, aField.TagName)

            apLayers.Add(apLayer, apLayer.TagName)
            hashValue.Add(apLayer.TagName, aGpStream)

            'input output drainage line
            apLayer = apLayers.Create("DrainageLine", False, ApFramework9.ApLayerType.apLayerGdbFeatureClass, ApFramework9.ApLayerCreation.newLayer, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            apFields = apLayer.Fields
            'hydroid
            aField = apFields.Create("HydroID", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString, , , , , , 1)
            apFields.Add(aField, aField.TagName)
            'gridid
            aField = apFields.Create("GridID", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString, , , , , , 1)
            apFields.Add(aField, aField.TagName)
            'nextdownid
            aField = apFields.Create("NextDownID", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString, , , , , , 1)
            apFields.Add(aField, aField.TagName)

            'from node and tonode
            aField = apFields.Create("FromNode", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString, , , , , , 1)
            apFields.Add(aField, aField.TagName)
            'from node and tonode
            aField = apFields.Create("ToNode", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString, , , , , , 1)
            apFields.Add(aField, aField.TagName)

            apLayers.Add(apLayer, apLayer.TagName)
            ' The drainage value may be empty when the user gave no output. The empty value still
            ' goes into the map, and resolving it is left to the configuration lookup.
            hashValue.Add(apLayer.TagName, aGpDrainage)

            'sink watershed
            apLayer = apLayers.Create("SinkWatershed", True, ApFramework9.ApLayerType.apLayerGdbFeatureClass, ApFramework9.ApLayerCreation.defaultLayer, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            apLayers.Add(apLayer, apLayer.TagName)
            hashValue.Add(apLayer.TagName, aGpSinkWatershed)

            'sink link
            apLayer = apLayers.Create("SinkLink", True, ApFramework9.ApLayerType.apLayerGdbFeatureClass, ApFramework9.ApLayerCreation.defaultLayer, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            apFields = apLayer.Fields
            apLayers.Add(apLayer, apLayer.TagName)
            hashValue.Add(apLayer.TagName, aGpSinkLink)

            Dim apLayers2 As ApFramework9.ApLayers
            Dim aErrorMsg As String
            ' Any non-empty aErrorMsg ends the run before any data is touched. apLayers2 holds the
            ' resolved layers that the rest of the method reads by tag.
            apLayers2 = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, hashValue, aErrorMsg)

            'update paramters derived
            If Not (aErrorMsg = "") Then
                message.AddError(2, aErrorMsg)
                Exit Sub
            End If

            Dim aFeatureLayer As IFeatureLayer
            Dim aFlowDirLayer As IRasterLayer

            apLayer = apLayers2.GetApLayerByTagName("Stream")
            aFeatureLayer = apLayer.pLayer

            Dim aApUtilsGen As ApFramework9.ApUtilsGen
            aApUtilsGen = New ApFramework9.ApUtilsGenClass
            Dim streamFile As String
            ' The "_FS" table is looked for beside the stream layer first. For example,
            ' TargetLocation "X\Gdb" and layer name "Stream" give "X\Gdb\Stream_FS".
            streamFile = apLayer.TargetLocation & "\"

            Dim aDataset As IGeoDataset
            Dim meanCellSize As Double

            Dim aTable As ITable
            ' Opening failures are swallowed on purpose. A missing table leaves aTable as Nothing,
            ' which is handled below.
            Try
                aTable = m_gpUtilities.OpenTableFromString(streamFile & apLayer.Name & "_FS")
            Catch ex As Exception
            End Try

            If aTable Is Nothing AndAlso Not String.IsNullOrEmpty(m_ahProjName) Then
                'running it with From_North only
                streamFile = apLayer.TargetLocation.Substring(0, apLayer.TargetLocation.Length - m_ahProjName.Length)
                Try
                    aTable = m_gpUtilities.OpenTableFromString(streamFile & apLayer.Name & "_FS")
                Catch ex As Exception
                End Try
            End If

            If aTable Is Nothing Then
                ' The message names the last folder searched and tells the user to run NextDownID
                ' first.
                aErrorMsg = apLayer.Name & "_FS table does not exist in " & streamFile & ". Run NextDownID function and try again!"
                message.AddError(2, aErrorMsg)
                Exit Sub
            End If

            apLayer = apLayers2.GetApLayerByTagName("FlowDirGrid")
            aFlowDirLayer = apLayer.pLayer
            aDataset = aFlowDirLayer.Raster
            ' The mean cell size of the flow direction raster turns the configured step size into
            ' map units.
            meanCellSize = ApHydro.RasterHelper.GetMeanCellSize(aDataset, aErrorMsg)

            'run the actual geoprocessing process
            Dim stepSize As String
            'read in the parameters from config.xml file


            stepSize = m_apProgMgr.GetFunctionParam(m_configNodeName, "HydroRiverFromDigitizedRiver", "StepSize", "")
            ' An empty or non-numeric setting becomes 1 cell. For example, "2" with 30-unit cells
            ' gives 60, and "abc" gives 30. The product is stored back into the String variable.
            stepSize = IIf(stepSize = "", 1, stepSize)
            stepSize = IIf(IsNumeric(stepSize), stepSize, 1)

            stepSize = CDbl(stepSize) * meanCellSize

            ' The operation receives the resolved layers, the "_FS" table, the scaled step size,
            ' the debug level, the cancel tracker and the message list. It reports failure through
            ' aErrorMsg.
            ApHydro.ArcHydroOp.DrainageLineFromStream(apLayers2, aTable, stepSize, CInt(m_apProgMgr.iProgDebug), trackcancel, message, aErrorMsg)
            If Not (aErrorMsg = "") Then
                message.AddError(2, aErrorMsg)
                Exit Sub
            End If

            ' Writes the configuration node back to the Arc Hydro document file after a successful
            ' run.
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            '** if you generate mulitple outputs, the first output should be the one added to the map
            '** by default
            'add the output to the tocview
            If m_gpUtilities.CanAddToMap Then
                apLayer = apLayers2.GetApLayerByTagName("DrainageLine")
                aGpValue = m_gpUtilities.CreateParameterValue(apLayer.TargetLocation & "\" & apLayer.Name, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(aGpValue, aGpDrainageParam)
                m_gpUtilities.AddToMap(aGpValue, apLayer.Name, False, Nothing)
                aGpDrainageParam.Value.SetAsText(apLayer.TargetLocation & "\" & apLayer.Name)
            End If

        Catch ex As Exception
            message.AddError(2, ex.ToString)
        Finally
            ' Runs on every exit path, including each Exit Sub above, so the manager created in
            ' this call is always released.
            If Not (m_apProgMgr Is Nothing) Then
                Marshal.ReleaseComObject(m_apProgMgr)
                m_apProgMgr = Nothing
            End If
        End Try
    End Sub

#End Region
End Class
