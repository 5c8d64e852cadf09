' Turns a stream link raster and a flow direction raster into a drainage line feature class,
' exposed as a geoprocessing tool that the framework drives through ParameterInfo, Validate and
' Execute. ParameterInfo and Execute each locate or load the project configuration into
' m_apProgMgr, m_configNodeName and m_ahProjName, which the layer lookups share. Validate caches
' the parameter definitions in m_parameters, and Execute reads that cache later. Whenever an input
' fails validation, both methods refill it from the layer configured for its tag and validate
' again. Execute then masks the flow direction grid, converts the streams to lines, deletes the
' temporary raster and runs the cleanup, field and HydroID steps on the output.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Registered as a COM class so the geoprocessing framework can create it, and it answers the
''' framework through the IGPFunction members below.
''' </summary>
<ComClass("0F51BBDD-C1EE-4342-AB91-CBBEE6985578", "FA6F9793-7424-40B4-A1A9-F2D7D2834FDF", "5EDA6352-37B5-4E8B-A7D3-C638779D19AD")> _
Public Class AHDrainageLineProcessing
    Implements IGPFunction
#Region "class members"
    ''' <summary>
    ''' Returned by MetadataFile so the framework can find the tool's metadata document.
    ''' </summary>
    Private m_metaDataFile As String = "DrainageLineProcessing_archydro.xml"
    ''' <summary>
    ''' Held as a Long, but HelpContext narrows it to Integer on every read.
    ''' </summary>
    Private m_helpContextID As Long = 60030007
    ''' <summary>
    ''' Parameter definitions from ParameterInfo, filled lazily in Validate. Execute passes this
    ''' field to InternalValidate without filling it, so it holds definitions only after Validate
    ''' has run.
    ''' </summary>
    Private m_parameters As IArray
    Private m_gpUtilities As IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities
    Private m_geoProcessor As IGeoProcessor2 = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Project work manager, either taken from the current map or built from ArcHydroTools.xml.
    ''' ParameterInfo and Execute reset it on each call.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_ahdName As String
    ''' <summary>
    ''' Passed as the lookup key to GetProgMgrInMap and to every GetApLayer call. It receives a
    ''' value only when the XML is loaded fresh.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Set only when a manager is found in the map. It stays empty when the configuration is loaded
    ''' from the file.
    ''' </summary>
    Private m_ahProjName As String
#End Region
#Region "IGPFunction Implementation"
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "DrainageLineProcessing"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Drainage Line Processing"
        End Get
    End Property
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Dim aoGPFF As IGPFunctionFactory = New AHGPFunctionFactory
            ' The name asked of the factory must match the Name property, or the tool resolves to
            ' a different function.
            Return aoGPFF.GetFunctionName("DrainageLineProcessing")
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return CType(m_helpContextID, Integer)
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
        Get
            Dim pInDirection As IGPParameterEdit
            Dim pInDrainaleine As IGPParameterEdit
            Dim pParameters As IArray
            Dim apTOCLayer As ApFramework9.ApLayer
            Dim locateFn As String
            Try
                'create a new instance of a ESRI.ArcGIS.Geoprocessing.Gputility object
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
                End If

                '*************
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                '************

                'create a new instance of a ESRI.ArcGIS.Geoprocessing.IArray (IArray Parameter collection) COM Interface
                pParameters = New ESRI.ArcGIS.esriSystem.ArrayClass


                'build a new directino from link raster parameter

                apTOCLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", locateFn, True)
                ' The order of the Add calls fixes the indexes that Validate and Execute use: 0 is
                ' the link raster, 1 is the flow direction raster and 2 is the output lines.
                pInDirection = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apTOCLayer, "in_link_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pInDirection)

                apTOCLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", locateFn, True)
                pInDirection = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apTOCLayer, "in_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pInDirection)


                apTOCLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", locateFn, True)
                ' Only the output parameter receives the locateFn produced by the DrainageLine
                ' lookup. Both inputs pass an empty string in that position.
                pInDrainaleine = ApConfigGPNoAHD.GetGPParameterFromApLayer(locateFn, apTOCLayer, "out_drainageline_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pInDrainaleine)


                'return the parameters
                ParameterInfo = pParameters
                ' Leaving early still runs the Finally block, so the forced collection happens on
                ' success and on failure alike.
                Exit Property
            Catch ex As Exception
                'return nothing
                ParameterInfo = Nothing
            Finally
                ' Forcing a collection and waiting for finalizers releases the COM references held
                ' by the helper objects created above. Without it, those objects stay alive until
                ' the next garbage collection.
                GC.Collect()
                GC.WaitForPendingFinalizers()  'mandatory call to terminate each helper class and release its respective COM reference (forces actual release of object)
            End Try
        End Get
    End Property

    'Implement the logic to validate Geoprocessing component inputs when they are changed in the Geoprocessing dialog
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Dim pGpMessages As IGPMessages
        Dim aIGPMessage As IGPMessage
        Dim pTOCGrid As ApFramework9.ApLayer
        Dim inParam As IGPParameter
        Dim gpValue As IGPValue
        Dim pValue As IGPValue
        Dim bNeedsUpdate As Boolean
        Dim layerName As String

        ' The first call fills the cache from ParameterInfo, which also sets m_apProgMgr and the
        ' configuration fields that the GetApLayer calls below depend on.
        If m_parameters Is Nothing Then
            'Call ESRI.ArcGIS.Geoprocessing.gp utilities method InitializeParameter ESRI.ArcGIS.Geoprocessing.IGPParameters
            'either objects can be passed to this method both the IGPParameters and IGPParameter are returned from the call to ParameterInfo
            '   in this case a new geoprocessing utilities class will serve as a temp holder of the parameters that were created from the calls to the
            '   Toolbox and metadata file locations as well as additional created parameters
            m_parameters = ParameterInfo
        End If
        'create a new instance of a ESRI.ArcGIS.Geoprocessing.Gputility object
        If m_gpUtilities Is Nothing Then
            m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
        End If
        ' The code treats message i as the outcome for parameter i, so the messages are indexed in
        ' the same order as the parameters.
        pGpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        aIGPMessage = pGpMessages.GetMessage(0)
        If aIGPMessage.IsError Then
            ' A failing link raster is replaced by the layer configured under the "StreamLink"
            ' tag. layerName comes back from GetApLayer and names the value that is packed into
            ' the parameter.
            inParam = paramvalues.Element(0)
            gpValue = m_gpUtilities.UnpackGPValue(inParam)
            pTOCGrid = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", layerName, True)
            pValue = ApConfigGPNoAHD.GPValueFromApLayer(layerName, pTOCGrid, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(pValue, inParam)
            bNeedsUpdate = True
        End If
        aIGPMessage = pGpMessages.GetMessage(1)
        If aIGPMessage.IsError Then
            ' Same repair for the flow direction raster, using the "FlowDirGrid" tag.
            inParam = paramvalues.Element(1)
            gpValue = m_gpUtilities.UnpackGPValue(inParam)
            pTOCGrid = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", layerName, True)
            pValue = ApConfigGPNoAHD.GPValueFromApLayer(layerName, pTOCGrid, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(pValue, inParam)
            bNeedsUpdate = True
        End If


        'update the messages if needed
        If bNeedsUpdate Then
            ' Validation runs again only after a repair, so the returned messages describe the
            ' replaced values rather than the originals.
            pGpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        End If
        ' Output properties are adjusted only when nothing is at error severity.
        If pGpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
            'add more custom validation info if necessary
            Dim inParam2 As IGPParameter
            Dim gpLayerfile As IGPValue


            inParam2 = paramvalues.Element(0)
            gpValue = m_gpUtilities.UnpackGPValue(inParam2)
            ' The output is refreshed only once the link raster has a value. Element 2 is passed
            ' to UpdateOutputProperties together with the environment and then packed back into
            ' its parameter.
            If Not gpValue.IsEmpty Then
                inParam2 = paramvalues.Element(2)
                gpLayerfile = m_gpUtilities.UnpackGPValue(inParam2)
                ApConfigGPNoAHD.UpdateOutputProperties(envMgr, gpLayerfile, gpLayerfile)
                m_gpUtilities.PackGPValue(gpLayerfile, inParam2)
            End If

        End If
        Return pGpMessages
    End Function
    ' Execute
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
        ' Captured before the Try so that the Finally block can restore the geoprocessor's setting
        ' even if the first statement fails.
        Dim CurrentAddOutputsToMap As Boolean = m_geoProcessor.AddOutputsToMap
        Try

            Dim aIGPMessage As IGPMessage
            Dim pGPMessages As IGPMessages
            Dim pTOCGrid As ApFramework9.ApLayer
            Dim inParam As IGPParameter
            Dim gpValue As IGPValue
            Dim pValue As IGPValue
            Dim layerName As String
            Dim apLayers As ApFramework9.ApLayers
            Dim outLayers As ApFramework9.ApLayers
            Dim pFLayer As ApFramework9.ApLayer
            Dim resultName As String


            Dim clipName As String
            Dim aFLayer As ApFramework9.ApLayer
            Dim pDataSet As IDEGeoDataset
            Dim errorMsg As String
            Dim pLines As IFeatureClass
            Dim streamLinkGP As IGPValue
            Dim gridGP As IGPValue
            Dim DrainageLineGP As IGPValue
            Dim AHLineName As String
            Dim pDSource As ApFramework9.ApField
            Dim UseWeights As Boolean

            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'get the IGPMession from the validate
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' Any error at all marks the parameters for a second validation after the repairs
            ' below.
            If pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                UseWeights = True
            End If

            'check for layers not exist. fix it
            aIGPMessage = pGPMessages.GetMessage(0)
            If aIGPMessage.IsError Then
                inParam = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(inParam)

                ' Same repair as in Validate: a failing input is refilled from the configured
                ' "StreamLink" layer and flagged for revalidation.
                pTOCGrid = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", layerName, True)
                pValue = ApConfigGPNoAHD.GPValueFromApLayer(layerName, pTOCGrid, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pValue, inParam)
                UseWeights = True
            End If
            'check for layers not exist. fix it
            aIGPMessage = pGPMessages.GetMessage(1)
            If aIGPMessage.IsError Then
                inParam = paramvalues.Element(1)
                gpValue = m_gpUtilities.UnpackGPValue(inParam)

                ' Same repair for the flow direction input from the "FlowDirGrid" layer.
                pTOCGrid = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", layerName, True)
                pValue = ApConfigGPNoAHD.GPValueFromApLayer(layerName, pTOCGrid, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pValue, inParam)
                UseWeights = True
            End If
            If UseWeights Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' The flag is reused from here on and means "some parameter still fails". Every
            ' failing parameter adds its own error message before the tool stops.
            UseWeights = False
            aIGPMessage = pGPMessages.GetMessage(0)
            If aIGPMessage.IsError = True Then
                'add custom message for this message
                message.AddError(2, "in_link_raster not defined properly.")
                UseWeights = True
            End If
            aIGPMessage = pGPMessages.GetMessage(1)
            If aIGPMessage.IsError = True Then
                'add custom message for this message
                message.AddError(2, "in_flow_direction_raster not defined properly.")
                UseWeights = True
            End If
            aIGPMessage = pGPMessages.GetMessage(2)
            If aIGPMessage.IsError = True Then
                'add custom message for this message
                message.AddError(2, "out_drainageline_features not defined properly.")
                UseWeights = True
            End If

            If UseWeights Then
                Exit Sub
            End If
            inParam = paramvalues.Element(0)

            streamLinkGP = m_gpUtilities.UnpackGPValue(inParam)
            ' The link raster value is cast to a raster dataset so its spatial reference can be
            ' passed to the layer lookup below.
            pDataSet = streamLinkGP
            Dim spatialRef As ISpatialReference
            spatialRef = pDataSet.SpatialReference

            inParam = paramvalues.Element(1)
            gridGP = m_gpUtilities.UnpackGPValue(inParam)
            inParam = paramvalues.Element(2)
            DrainageLineGP = m_gpUtilities.UnpackGPValue(inParam)

            Dim gpValueCollection As Hashtable
            gpValueCollection = New Hashtable

            '****************************************************
            'Create IApLayers collections of input
            apLayers = New ApFramework9.ApLayers

            ' Each ApLayer's tag name keys both apLayers and gpValueCollection, which is how
            ' GetApLayersByGPValueCollection pairs each configured layer with the value the user
            ' chose.
            pFLayer = apLayers.Create("StreamLink", True)
            apLayers.Add(pFLayer, pFLayer.TagName)
            gpValueCollection.Add(pFLayer.TagName, streamLinkGP)

            pFLayer = apLayers.Create("FlowDirGrid", True)
            apLayers.Add(pFLayer, pFLayer.TagName)
            gpValueCollection.Add(pFLayer.TagName, gridGP)

            'Include ApFields to the output if an empty output does not exist
            pFLayer = apLayers.Create("DrainageLine", False)
            pDSource = pFLayer.Fields.Create("HYDROID", ApFramework9.ApFieldMustExist.apFldExistNo, esriFieldType.esriFieldTypeString)
            pFLayer.Fields.Add(pDSource)
            pDSource = pFLayer.Fields.Create("GRIDID", ApFramework9.ApFieldMustExist.apFldExistNo, esriFieldType.esriFieldTypeString)
            pFLayer.Fields.Add(pDSource)

            apLayers.Add(pFLayer, pFLayer.TagName)
            gpValueCollection.Add(pFLayer.TagName, DrainageLineGP)


            '***************************************************
            'get the tag names from the dialog parameters of the Geoprocessing object

            outLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, gpValueCollection, errorMsg, spatialRef)
            ' Any text in errorMsg, even a warning, is reported as an error and the tool stops.
            If errorMsg <> "" Then
                message.AddError(2, errorMsg)
                Exit Sub
            End If


            '**************************************************


            aFLayer = outLayers.GetApLayerByTagName("DrainageLine")
            'get layers objects
            AHLineName = ApConfigGPNoAHD.GetApLayerFullPath(aFLayer, resultName)

            'Overwrite output if user chooses to overwrite
            If (m_geoProcessor.OverwriteOutput = True) Then
                ' When overwriting is on, an existing output is deleted first so that
                ' StreamToFeature can create it again.
                If (m_gpUtilities.Exists(DrainageLineGP)) Then
                    m_gpUtilities.Delete(DrainageLineGP)
                End If
            End If

            CurrentAddOutputsToMap = m_geoProcessor.AddOutputsToMap
            ' Turned off so the temporary masked raster is not added to the map.
            m_geoProcessor.AddOutputsToMap = False

            ' The same temporary path is built three times, for the Con output, the
            ' StreamToFeature input and the Delete. All three must agree.
            clipName = ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempBaseName()

            Dim parameterArray As IVariantArray

            parameterArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
            parameterArray.Add(gridGP.GetAsText())
            parameterArray.Add(gridGP.GetAsText())
            parameterArray.Add(System.IO.Path.GetTempPath() & "\" & clipName)
            ' Con_sa uses the flow direction grid as both the condition raster and the true value.
            ' Cells whose value is one of the eight listed values keep it, and every other cell
            ' becomes 0.
            parameterArray.Add("0")
            parameterArray.Add("VALUE IN (1,2,4,8,16,32,64,128)")

            m_geoProcessor.Execute("Con_sa", parameterArray, trackcancel)

            ' Turned back on so the drainage line output from the next step can be added to the
            ' map.
            m_geoProcessor.AddOutputsToMap = True


            parameterArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
            parameterArray.Add(streamLinkGP.GetAsText())
            parameterArray.Add(System.IO.Path.GetTempPath() & "\" & clipName)
            parameterArray.Add(AHLineName)
            parameterArray.Add("NO_SIMPLIFY")
            ' The link raster supplies the stream cells and the masked grid supplies the
            ' direction. NO_SIMPLIFY keeps the lines unsimplified.
            m_geoProcessor.Execute("StreamToFeature_sa", parameterArray, trackcancel)

            parameterArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
            parameterArray.Add(System.IO.Path.GetTempPath() & "\" & clipName)
            ' The masked raster is needed only by StreamToFeature, so it is removed right after.
            m_geoProcessor.Execute("Delete_management", parameterArray, trackcancel)

            m_geoProcessor.AddOutputsToMap = CurrentAddOutputsToMap

            ' The new lines are opened as a feature class for the cleanup step, which works on the
            ' GRID_CODE field that the conversion wrote.
            pLines = CType(m_gpUtilities.OpenDatasetFromLocation(AHLineName), IFeatureClass)

            ' Clean up stream Feature
            ESRI.PRIREFEN.ApHydro.ArcHydroOp.CleanUpStreamFeatures(pLines, "GRID_CODE", trackcancel, message, errorMsg)
            If errorMsg <> "" Then
                message.AddError(2, errorMsg)
                Exit Sub
            End If

            ' The GRIDID field object is kept so that its actual field name can be used in the
            ' CalculateField call.
            pDSource = aFLayer.Fields.GetApFieldByTagName("GRIDID")

            ' Both fields must be in place before HydroIDs are assigned and GRID_CODE is copied.
            ' Failing to add either one stops the tool.
            If ApConfigGPNoAHD.AddFieldGP(aFLayer, "HYDROID", errorMsg) = False Then
                message.AddError(2, errorMsg)
                Exit Sub
            End If

            If ApConfigGPNoAHD.AddFieldGP(aFLayer, "GRIDID", errorMsg) = False Then
                message.AddError(2, errorMsg)
                Exit Sub
            End If


            parameterArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
            parameterArray.Add(AHLineName)
            parameterArray.Add("")
            ' Assigns HydroIDs to the output lines, passing an empty string as the second
            ' argument.
            m_geoProcessor.Execute("AssignHydroID_archydro", parameterArray, trackcancel)

            parameterArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
            parameterArray.Add(AHLineName)
            parameterArray.Add(pDSource.Name)
            parameterArray.Add("[GRID_CODE]")
            ' Copies each line's GRID_CODE into the GRIDID field, using the bracketed field
            ' expression syntax.
            m_geoProcessor.Execute("CalculateField_management", parameterArray, trackcancel)

            parameterArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
            parameterArray.Add(AHLineName)
            ' Runs last, after HydroIDs exist on every line.
            m_geoProcessor.Execute("FindNextDownstreamLine_archydro", parameterArray, trackcancel)

            'create the output
            inParam.Value.SetAsText(AHLineName)

        Catch ex As Exception
            ' Any exception is reported as an error message rather than thrown back to the
            ' framework.
            message.AddError(2, ex.ToString)
        Finally
            ' Restores the map-output setting whatever path led here, including the early Exit Sub
            ' returns.
            m_geoProcessor.AddOutputsToMap = CurrentAddOutputsToMap
        End Try

    End Sub
#End Region


End Class
