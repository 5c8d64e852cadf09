' Builds a geoprocessing tool that turns a catchment raster into catchment polygons, one dissolved
' feature per distinct raster value, each given a HydroID and a GRIDID holding that raster value.
' ParameterInfo reads the Arc Hydro configuration, either from the program manager attached to the
' current map or by loading ArcHydroTools.xml. From it, it builds one required input raster
' parameter and one required output feature parameter with configured defaults. Validate caches
' those parameters, fills an invalid input with the configured CatchmentGrid layer, and derives
' output properties from the input. Execute repeats that substitution, resolves the project
' layers, then chains RasterToPolygon, Dissolve, field creation, AssignHydroID and CalculateField
' through a temporary file geodatabase. Execute validates against the m_parameters array that only
' Validate assigns, so Validate must have run first.
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports System.Windows.Forms
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ApFramework9
''' <summary>
''' The class, interface and event GUIDs plus the ProgId are the COM identity under which ArcGIS
''' creates this tool, so changing them detaches it from existing registrations.
''' </summary>
<ComClass("8052927e-182f-4d8b-9fc2-5e71274937f0", "30e4bdaa-e69f-47a2-9fa6-ff2b9f4d008b", "62df8649-6ae1-42e8-9543-e0ef1e68fcc3"), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHCatchmentPolyProcessing")> _
Public Class AHCatchmentPolyProcessing
    Implements IGPFunction

#Region " Class Constructor "
    ''' <summary>
    ''' Sets the metadata file and help ID, and creates the utilities and geoprocessor that Validate
    ''' and Execute use without re-creating the geoprocessor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_metaDataFile = "CatchmentPolyProcessing_archydro.xml"
        m_helpContextID = 60030005
        m_gpUtilities = New GPUtilitiesClass
        m_geoProcessor = New GeoProcessorClass
    End Sub

#End Region
#Region " IGPFunction Interface Implementation "

    Public ReadOnly Property Name() As String _
        Implements IGPFunction.Name
        Get
            ' FullName looks the tool up by this same string, so the two must stay identical.
            Return "CatchmentPolyProcessing"
        End Get

    End Property

    Public ReadOnly Property DisplayName() As String _
        Implements IGPFunction.DisplayName
        Get
            Return "Catchment Polygon Processing"
        End Get

    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName _
        Implements IGPFunction.FullName
        Get
            Dim pFNF As IGPFunctionFactory
            pFNF = New AHGPFunctionFactory()
            ' The function factory resolves the tool's name object from the string, which must
            ' match Name.
            Return pFNF.GetFunctionName("CatchmentPolyProcessing")
        End Get

    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object _
        Implements IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer _
        Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String _
        Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean _
        Implements IGPFunction.IsLicensed
        ' No license check is made, so the tool is always available.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String _
        Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile

        End Get

    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID _
        Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the tool on the default geoprocessing dialog.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray _
        Implements IGPFunction.ParameterInfo
        Get
            Try
                '
                ' Create the parameter array
                '
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                Dim pCatchmentGridLayer As ApLayer
                Dim pCatchmentGridParam As IGPParameterEdit
                Dim pCatchmentLayer As ApLayer
                Dim pCatchmentParam As IGPParameterEdit

                '
                'information from ArcHydroTools.xml
                '
                'NOTE: 
                'Initializing these member variables is the only
                'way we can get the Pro management into the Geoprocessing 
                'environment settings.
                '
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' With no program manager attached to the map, a new one loads ArcHydroTools.xml
                ' from the application folder and its result becomes the config node name;
                ' m_ahProjName is left as it was in this branch.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgrClass


                    m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' Otherwise the project name is the map element name of the manager's active
                    ' map.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If


                '
                'getting input layers from config file and create output layers or 
                '   assign path to input parameter
                '
                Dim pParams As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim strCatchmentGridPath As String
                ' The configured path comes back in strCatchmentGridPath, but the input parameter
                ' is built with an empty path, so only the layer definition seeds it; the output
                ' below does get its configured path as default.
                pCatchmentGridLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", strCatchmentGridPath, True)
                pCatchmentGridParam = GetGPParameterFromApLayer("", pCatchmentGridLayer, _
                                                                "in_catchment_raster", _
                                                                esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                esriGPParameterType.esriGPParameterTypeRequired)
                ' Adding order fixes the indices: element 0 is the input raster and element 1 the
                ' output features, and Validate and Execute read both parameter and message
                ' indices 0 and 1 on that basis.
                pParams.Add(pCatchmentGridParam)

                Dim strCatchmentPath As String
                pCatchmentLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", strCatchmentPath, True)
                pCatchmentParam = GetGPParameterFromApLayer(strCatchmentPath, pCatchmentLayer, _
                                                            "out_catchment_features", _
                                                            esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                            esriGPParameterType.esriGPParameterTypeRequired)
                pParams.Add(pCatchmentParam)

                Return pParams

            Catch ex As Exception
                ' Any failure yields Nothing, which Validate reports as a configuration error.
                Return Nothing
            Finally
                ' Release COM objects if needed
                System.GC.Collect()
                ' Runs on every call, including failures, so COM wrappers created while building
                ' parameters are collected and finalized.
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                             ByVal updateValues As Boolean, _
                             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages _
    Implements IGPFunction.Validate
        Try
            ' The parameter array is built once and cached; Execute validates against this cached
            ' array.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo()
            End If
            If m_parameters Is Nothing Then
                Dim pErrMessages As IGPMessages = New GPMessagesClass
                pErrMessages.AddError(2, "Parameters could not be built from the Arc Hydro configuration.")
                Return pErrMessages
            End If
            If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

            '
            'validate everything else
            '
            Dim pGPMessages As IGPMessages
            ' The code treats message 0 as the input raster's status and message 1 as the
            ' output's.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            '
            'populate default GPValues
            '
            Dim v As Boolean
            Dim msg As IGPMessage
            msg = pGPMessages.GetMessage(0)
            ' An input error, such as an empty value when the dialog first opens, is replaced by a
            ' value built from the configured CatchmentGrid layer and its default name, and
            ' validation runs again so the returned messages describe the substituted value.
            If msg.IsError Then
                Dim pGPparam As IGPParameter
                Dim pGPValue As IGPValue
                Dim pApLayer As ApLayer
                Dim pStrDefName As String
                'trying to update input catchment grid
                pGPparam = paramvalues.Element(0)
                ' The unpacked value is not used; the whole value is replaced before packing.
                Call m_gpUtilities.UnpackGPValue(pGPparam)

                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", pStrDefName, True)
                pGPValue = GPValueFromApLayer(pStrDefName, pApLayer, _
                    esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pGPValue, pGPparam)
                v = True
            End If
            If v Then pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' update output properties
            'Catchment
            If pGPMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim pGPParam As IGPParameter
                Dim pGPValue As IGPValue
                pGPParam = paramvalues.Element(0)
                pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                ' An empty input leaves the output parameter unchanged.
                If Not pGPValue.IsEmpty Then
                    Dim pFeatureGPValue As IGPValue
                    Dim pFeatureGPParam As IGPParameter
                    pFeatureGPParam = paramvalues.Element(1)
                    pFeatureGPValue = m_gpUtilities.UnpackGPValue(pFeatureGPParam)
                    ' The output value is adjusted from the environment and the input raster
                    ' value, then packed back into parameter 1 so the change is visible to the
                    ' caller.
                    Call UpdateOutputProperties(envMgr, pGPValue, pFeatureGPValue)
                    m_gpUtilities.PackGPValue(pFeatureGPValue, pFeatureGPParam)
                End If
            End If

            Return pGPMessages

        Catch ex As Exception
            Dim pErrMessages As IGPMessages = New GPMessagesClass
            ' Any exception becomes a single error message carrying its full text instead of
            ' reaching the framework.
            pErrMessages.AddError(2, ex.ToString)
            Return pErrMessages

        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                       ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                       ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) _
    Implements IGPFunction.Execute
        ' Captured before the Try so the Finally block restores the setting after early exits and
        ' exceptions too.
        Dim bAddOutputsToMap As Boolean = m_geoProcessor.AddOutputsToMap
        Try

            Dim pGPMessages As IGPMessages
            ' Values are not updated here; only the first-message error triggers the substitution
            ' below.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bParamError As Boolean
            If pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then bParamError = True

            '
            'populating parameters with error using default names
            '
            Dim msg As IGPMessage
            Dim strDefName As String
            msg = pGPMessages.GetMessage(0)
            ' Same default substitution for the input raster as in Validate, followed by one more
            ' validation.
            If msg.IsError Then
                Dim pGPParam As IGPParameter
                Dim pGPValue As IGPValue
                pGPParam = paramvalues.Element(0)
                Dim pFeatureGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                Dim pInApLayer As ApLayer
                pInApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", strDefName, True)
                pGPValue = GPValueFromApLayer(strDefName, pInApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pGPParam)
                bParamError = True
            End If
            If bParamError Then pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            'stop here if parameters have errors
            bParamError = False
            msg = pGPMessages.GetMessage(0)
            If msg.IsError Then
                message.AddError(2, "in_catchment_raster not defined properly.")
                bParamError = True
            End If

            ' Both parameters are checked before exiting so both errors can be reported in one
            ' run.
            msg = pGPMessages.GetMessage(1)
            If msg.IsError Then
                message.AddError(2, "out_catchment_features not defined properly.")
                bParamError = True
            End If

            If bParamError Then
                Exit Sub
            End If

            Dim bSaveOutput As Boolean
            ' With overwrite enabled, an existing output dataset is deleted before the tools run.
            bSaveOutput = m_geoProcessor.OverwriteOutput
            Dim pGPParam1 As IGPParameter
            Dim pGPParam2 As IGPParameter

            pGPParam1 = paramvalues.Element(0)
            Dim pCatchmentGridGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam1)
            Dim pCatchmentGridDataset As IDEGeoDataset = pCatchmentGridGPValue
            ' The input raster's spatial reference is passed when resolving project layers, so
            ' created output layers take it.
            Dim pSpRef As ISpatialReference = pCatchmentGridDataset.SpatialReference

            pGPParam2 = paramvalues.Element(1)
            Dim pCatchmentGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam2)

            ' Re-resolved as in ParameterInfo so the config node and project name reflect the map
            ' at execution time.
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgWorkMgrClass


                m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            '
            'preparing project layers
            '
            Dim pApLayerColl As ApLayers
            Dim pApLayer As ApLayer
            Dim pApLayers As ApLayers
            Dim pGPValues As Hashtable
            'In this script, we put all the input and output parameter to the input parameter list from the very beginning so output GPValues can be populated 
            'in case either input or output has been changed.
            '
            'Create a list of all input and output aplayers

            pGPValues = New Hashtable
            ' Layers and GP values are paired by tag name; adding the same tag twice to the
            ' Hashtable would throw.
            pApLayerColl = New ApLayers

            'input parameter
            pApLayers = pApLayerColl
            pApLayer = pApLayers.Create("CatchmentGrid", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pGPValues.Add(pApLayer.TagName, pCatchmentGridGPValue)

            'output parameter
            pApLayers = pApLayerColl
            ' The output is declared a non-input feature layer created on the GP output default,
            ' with HYDROID and GRIDID registered as its fields.
            pApLayer = pApLayers.Create("Catchment", False, _
                                ApLayerType.ApFeatureLayer, ApLayerCreation.ApCreateOnGPOutputDefault)
            Dim pFields As ApFields = pApLayer.Fields
            Dim pField As ApField = pFields.Create("HYDROID")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("GRIDID")
            pFields.Add(pField, pField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pGPValues.Add(pApLayer.TagName, pCatchmentGPValue)

            Dim pApLayersWOutputDefaults As ApLayers

            'getting project ApLayers collection based on parameters in GPValue collection
            Dim strError As String
            ' Any non-empty strError marks failure to resolve or create the project layers.
            pApLayersWOutputDefaults = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayerColl, pGPValues, strError, pSpRef)


            'quitting if error creating ArcHydro Geodatabase
            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If

            '
            'define paths for project layers 
            '
            Dim pCatchmentLayer As ApLayer
            Dim pHydroIDField As ApField
            ' The resolved Catchment layer supplies the full path used as the Dissolve output and
            ' the field names written later.
            pCatchmentLayer = pApLayersWOutputDefaults.GetApLayerByTagName("Catchment")

            pHydroIDField = pCatchmentLayer.Fields.GetApFieldByName("HYDROID")

            Dim strCatchmentFullPath As String, strTempFullPath As String
            Dim strOutName As String
            strCatchmentFullPath = GetApLayerFullPath(pCatchmentLayer, strOutName)

            'delete existing
            If bSaveOutput Then
                If m_gpUtilities.Exists(pCatchmentGPValue) Then
                    m_gpUtilities.Delete(pCatchmentGPValue)
                End If
            End If

            bAddOutputsToMap = m_geoProcessor.AddOutputsToMap
            ' Turned off so the intermediate RasterToPolygon result is not added to the map; it is
            ' restored right after that tool.
            m_geoProcessor.AddOutputsToMap = False
            'preparing a temp geodatabase to put the intermediate files in
            'checking whether a temp file geodatabase exist. if not creating one
            Dim strFolder As String
            strFolder = System.IO.Path.GetTempPath

            Dim bCreated As Boolean
            ' A file geodatabase named AHTemp.gdb in the system temp folder is opened, or created
            ' if absent, and reused across runs.
            Dim tmpWorkspace As IWorkspace = m_apProgMgr.pUtils.Try2OpenOrCreateFileGDB(strFolder, "AHTemp.gdb", 0, bCreated, Nothing, True)
            Dim strTempGridName As String = ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempBaseName()
            ' The temp feature class is named after a fresh Path.GetTempFileName result, whose
            ' empty .tmp file is deleted at once, so names do not collide between
            ' runs in the shared AHTemp.gdb.
            strTempFullPath = tmpWorkspace.PathName + "\" + strTempGridName
            Dim pTempDataset As IDataset
            pTempDataset = m_gpUtilities.OpenDatasetFromLocation(strTempFullPath)
            ' Any leftover dataset at the temp path is removed so RasterToPolygon can write there.
            If Not pTempDataset Is Nothing Then
                If pTempDataset.CanDelete Then
                    pTempDataset.Delete()
                End If
            End If

            'executing  
            Dim pVariantArray As IVariantArray

            'Raster to polygon
            pVariantArray = New VarArray
            ' Arguments are input raster, output feature class, NO_SIMPLIFY to keep boundaries on
            ' cell edges, and an empty raster field so the default value field is used; each
            ' polygon carries its cell value in GRIDCODE.
            pVariantArray.Add(pCatchmentGridGPValue.GetAsText)
            pVariantArray.Add(strTempFullPath)
            pVariantArray.Add("NO_SIMPLIFY")
            pVariantArray.Add("")
            m_geoProcessor.Execute("RasterToPolygon_conversion", pVariantArray, trackcancel)
            m_geoProcessor.AddOutputsToMap = bAddOutputsToMap

            'dissolve polygon 
            pVariantArray = New VarArray
            pVariantArray.Add(strTempFullPath)
            pVariantArray.Add(strCatchmentFullPath)
            ' Dissolving on GRIDCODE merges every polygon sharing a raster value: value 7 in two
            ' disconnected patches gives two polygons, which become one feature with GRIDCODE 7.
            pVariantArray.Add("GRIDCODE")
            m_geoProcessor.AddOutputsToMap = True 'setting this to true to avoid output been marked with "in_memory" which is the output of RasterToPolygon in this model
            m_geoProcessor.Execute("Dissolve_management", pVariantArray, trackcancel)
            m_geoProcessor.AddOutputsToMap = bAddOutputsToMap
            'cleanup the temp dataset
            pTempDataset = m_gpUtilities.OpenDatasetFromLocation(strTempFullPath)

            ' The intermediate polygons are reopened after Dissolve and deleted from the temp
            ' geodatabase.
            If Not pTempDataset Is Nothing Then
                If pTempDataset.CanDelete Then
                    pTempDataset.Delete()
                End If
            End If


            '
            'assigning HydroIDs and copying fields and values
            '
            Dim pGridIDField As ApField
            pGridIDField = pCatchmentLayer.Fields.GetApFieldByTagName("GRIDID")
            ' Both fields must exist before AssignHydroID and CalculateField write them; each
            ' failure stops the run with the reported error.
            If Not AddFieldGP(pCatchmentLayer, "HYDROID", strError) Then
                message.AddError(2, strError)
                Exit Sub
            End If


            If Not AddFieldGP(pCatchmentLayer, "GRIDID", strError) Then
                message.AddError(2, strError)
                Exit Sub
            End If

            pVariantArray = New VarArray
            pVariantArray.Add(strCatchmentFullPath)
            pVariantArray.Add("")
            ' The Arc Hydro AssignHydroID tool fills HYDROID on the dissolved output; its second
            ' argument is passed empty.
            m_geoProcessor.Execute("AssignHydroID_archydro", pVariantArray, trackcancel)

            pVariantArray = New VarArray
            pVariantArray.Add(strCatchmentFullPath)
            pVariantArray.Add(pGridIDField.Name)
            pVariantArray.Add("[GRIDCODE]")
            ' The expression "[GRIDCODE]" copies each feature's raster value into the configured
            ' GRIDID field, so the feature with GRIDCODE 7 gets GRIDID 7.
            m_geoProcessor.Execute("CalculateField_management", pVariantArray, trackcancel)

            'populate output
            pGPParam2.Value.SetAsText(strCatchmentFullPath)

        Catch ex As Exception
            ' Exceptions are reported as error messages; the output parameter text is set only
            ' after every step succeeds.
            message.AddError(2, ex.ToString)


        Finally
            ' The map-output setting is restored on every exit path, including early Exit Sub
            ' calls inside the Try.
            m_geoProcessor.AddOutputsToMap = bAddOutputsToMap
        End Try
    End Sub

#End Region


#Region " Class Data "
    Private m_metaDataFile As String
    ''' <summary>
    ''' Held as Long and returned by HelpContext as an Integer.
    ''' </summary>
    Private m_helpContextID As Long 'Help Context ID
    Private m_gpUtilities As IGPUtilities
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Assigned only in Validate and used by Execute, which relies on it being set.
    ''' </summary>
    Dim m_parameters As IArray
    ''' <summary>
    ''' Program manager giving access to the config, map document and utilities; it is re-resolved
    ''' in ParameterInfo and Execute.
    ''' </summary>
    Private m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Config node returned by LoadXml, used in every GetApLayer lookup.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name of the active map, used as the project name in layer lookups.
    ''' </summary>
    Private m_ahProjName As String
#End Region

End Class
