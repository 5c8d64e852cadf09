' Defines an ArcGIS geoprocessing tool, exposed to COM, that computes Green and Ampt parameters
' for subwatershed features from six optional rasters. ParameterInfo reads the Arc Hydro document
' and project name from the geoprocessor environment, loads the configuration, and builds eight
' parameters in a fixed order. Validate and Execute both run internal validation; for each of the
' first seven parameters that reports an error, they swap in the layer configured for that
' parameter's tag. Execute then resolves the values to configured layers and calls
' ArcHydroOp.GreenAmptParameters. m_gpUtilities, m_apProgMgr, m_configNodeName and m_ahProjName
' are first set by ParameterInfo and read by the other two, so ParameterInfo has to run before
' them.
#Region "Imports"
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ApFramework9
#End Region

''' <summary>
''' The three GUID constants below feed this attribute as the COM class, interface and events
''' identifiers, and the ProgId is the name the class is registered under; changing any of them
''' changes how COM clients find the tool.
''' </summary>
<ComClass(AHComputeGreenAmptParams.ClassId, AHComputeGreenAmptParams.InterfaceId, AHComputeGreenAmptParams.EventsId), _
 System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHComputeGreenAmptParams")> _
Public Class AHComputeGreenAmptParams
    Implements IGPFunction

#Region "Class constants"
    ''' <summary>
    ''' Fixed COM identifiers referenced by the ComClass attribute above; each must stay unique to
    ''' this class.
    ''' </summary>
    Public Const ClassId As String = "29ce01b9-742b-4257-b892-f78941914a0d"
    Public Const InterfaceId As String = "34e22400-bc8f-4c63-9cbe-231398b81231"
    Public Const EventsId As String = "ec4b4303-f82f-4b34-ae66-9cd3516c0ea9"
#End Region

#Region "Class member variables"
    '''<summary>
    '''  There are private members created especially for the ArcHydro GP tools.
    ''' Those members are listed in the region "ArcHydro Tools" code. 
    '''</summary>
    ''' 
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "ComputeGreenAmptParameters_archydro.xml"
    ''' <summary>
    ''' Cached parameter array; Validate fills it from ParameterInfo when it is still Nothing, and
    ''' Execute passes it to InternalValidate as it stands.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Returned by HelpContext, which is declared as Integer, so the Long value is narrowed on
    ''' return.
    ''' </summary>
    Private m_helpContextID As Long = 60060002
    ''' <summary>
    ''' Used to read the "ahdocument" and "ahprojectname" environment values and to switch
    ''' AddOutputsToMap off around the computation in Execute.
    ''' </summary>
    Dim m_geoProcessor As GeoProcessor

#End Region

#Region "ArcHydro Tools"
    ''' <summary>
    ''' Document name after CheckAndCreateAHD; Execute also passes it to SaveNode2File.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Holds the configuration loaded by LoadXml; every GetApLayer lookup in this class goes
    ''' through it.
    ''' </summary>
    Private m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Node name returned by LoadXml, paired with m_apProgMgr and m_ahProjName in each layer lookup
    ''' and in the final save.
    ''' </summary>
    Private m_configNodeName As String
#End Region

#Region "Class Constructor"
    ''' <summary>
    ''' The geoprocessor is created here so that ParameterInfo can read environment values the first
    ''' time it is called.
    ''' </summary>
    Public Sub New()
        m_geoProcessor = New GeoProcessor()
    End Sub
#End Region

#Region "IGPFunction Members"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Must equal the name passed to GetFunctionName in FullName, so the factory resolves
            ' this tool.
            Name = "ComputeGreenAmptParameters"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Compute Green and Ampt Parameters"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Enter a fully qualified name, this is the ClassName and InterfaceName in a IGPFunctionFactory Implementation
            Dim functionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' The function factory maps this tool name to its fully qualified function name
            ' object.
            FullName = functionFactory.GetFunctionName("ComputeGreenAmptParameters")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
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
        ' Returns True unconditionally, so no license check gates the tool.
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' No custom dialog class is supplied.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' m_gpUtilities is created only here, and both Validate and Execute call it, so
                ' this getter must run before them.
                m_gpUtilities = New GPUtilitiesClass

                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")

                ' The returned name replaces the environment value and is the document whose
                ' configuration is loaded next.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)

                m_apProgMgr = New ApProgWorkMgr
                ' LoadXml loads the document into the manager and returns the configuration node
                ' name used by every later layer lookup.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Dim pParams As ESRI.ArcGIS.esriSystem.IArray
                pParams = New ESRI.ArcGIS.esriSystem.Array

                Dim pGPParam As IGPParameterEdit
                Dim prjParam As IGPParameterEdit
                Dim pLayer As ApLayer
                Dim layername As String

                ' Each GetApLayer call looks up the configured layer for a tag within the current
                ' project; layername is passed along to the parameter builder for the raster
                ' entries.
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", layername)
                ' The subwatershed parameter gets an empty display name and is the only Required
                ' one; the six rasters that follow are Optional.
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, _
                      "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                ' The order of Add calls fixes the parameter indices: 0 subwatershed, 1 DCIA, 2
                ' PctImp, 3 KSat, 4 SStGrid, 5 SSuGrid, 6 porosity, 7 output. Validate and Execute
                ' address parameters by these numbers.
                pParams.Add(pGPParam)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DCIAGrid", layername)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer(layername, pLayer, _
                     "in_dcia_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParams.Add(pGPParam)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PctImpGrid", layername)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer(layername, pLayer, _
                    "in_pctimp_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParams.Add(pGPParam)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "KSatGrid", layername)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer(layername, pLayer, _
                   "in_ksat_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParams.Add(pGPParam)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SStGrid", layername)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer(layername, pLayer, _
                    "in_sst_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParams.Add(pGPParam)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SSuGrid", layername)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer(layername, pLayer, _
                    "in_ssu_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParams.Add(pGPParam)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PorosityGrid", layername)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer(layername, pLayer, _
                    "in_porosity_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParams.Add(pGPParam)

                'output, named as out_featureclass
                prjParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                ' Derived output at index 7; Validate fills its schema from the subwatershed
                ' input.
                pParams.Add(prjParam)

                ParameterInfo = pParams
            Catch ex As Exception
                ' Any failure while reading configuration yields Nothing instead of throwing, and
                ' Validate then caches that Nothing in m_parameters.
                ParameterInfo = Nothing
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' Builds the parameter definitions lazily on the first validation and reuses them
            ' afterwards.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' InternalValidate returns one message per parameter, in parameter order, which is why
            ' GetMessage(i) below pairs with paramvalues.Element(i).
            Dim retValue As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Dim msg As IGPMessage
            Dim gpParameter As IGPParameter
            Dim gpval As IGPValue
            Dim isChanged As Boolean
            Dim pLayer As ApLayer
            Dim layerName As String

            'validate,get the default value from m_apConfig, and try setting the default value from m_apConfig
            '1)if it is a aheader layer (agency header), which need to be set from the current map
            '2) if it is a normal layer(agency normal), need to reset it based on m_apConfig, the defalue value from
            '   the Hd has already been populated during the proxy control class.

            'Subwatershed 
            msg = retValue.GetMessage(0)
            ' When a parameter fails validation, its value is replaced with the layer configured
            ' for that tag. Example: an invalid DCIA raster at index 1 gets message 1 flagged as
            ' an error, and the configured DCIAGrid layer is packed into the parameter instead.
            If msg.IsError Then
                gpParameter = paramvalues.Element(0)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", layerName)
                gpval = ApConfigGP.GPValueFromApLayer(layerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParameter)
                isChanged = True
            End If

            'DCIA
            msg = retValue.GetMessage(1)
            ' Same substitution for index 1 using the DCIAGrid tag.
            If msg.IsError Then
                gpParameter = paramvalues.Element(1)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DCIAGrid", layerName)
                gpval = ApConfigGP.GPValueFromApLayer(layerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParameter)
                isChanged = True
            End If

            'PctImp
            msg = retValue.GetMessage(2)
            ' Same substitution for index 2 using the PctImpGrid tag.
            If msg.IsError Then
                gpParameter = paramvalues.Element(2)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PctImpGrid", layerName)
                gpval = ApConfigGP.GPValueFromApLayer(layerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParameter)
                isChanged = True
            End If

            'KSat
            msg = retValue.GetMessage(3)
            ' Same substitution for index 3 using the KSatGrid tag.
            If msg.IsError Then
                gpParameter = paramvalues.Element(3)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "KSatGrid", layerName)
                gpval = ApConfigGP.GPValueFromApLayer(layerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParameter)
                isChanged = True
            End If

            'SoilStorage
            msg = retValue.GetMessage(4)
            ' Same substitution for index 4 using the SStGrid tag.
            If msg.IsError Then
                gpParameter = paramvalues.Element(4)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SStGrid", layerName)
                gpval = ApConfigGP.GPValueFromApLayer(layerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParameter)
                isChanged = True
            End If

            'SoilSuction
            msg = retValue.GetMessage(5)
            ' Same substitution for index 5 using the SSuGrid tag.
            If msg.IsError Then
                gpParameter = paramvalues.Element(5)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SSuGrid", layerName)
                gpval = ApConfigGP.GPValueFromApLayer(layerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParameter)
                isChanged = True
            End If

            'PorosityGrid
            msg = retValue.GetMessage(6)
            ' Same substitution for index 6 using the PorosityGrid tag.
            If msg.IsError Then
                gpParameter = paramvalues.Element(6)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PorosityGrid", layerName)
                gpval = ApConfigGP.GPValueFromApLayer(layerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParameter)
                isChanged = True
            End If

            ' Revalidating after any substitution makes the returned messages describe the
            ' replaced values, not the original errors.
            If isChanged Then retValue = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' Schema propagation to the output runs only when no parameter is left at error
            ' severity.
            If retValue.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                ' Describes the subwatershed layer in memory with the tag "Subwatershed" and the
                ' six fields flagged aheaderExist; this is the tag used below to look up the
                ' configured layer.
                Dim pLayers As ApLayers = New ApLayers
                Dim fields As ApFields
                Dim fld As ApField
                pLayer = pLayers.Create("Subwatershed", True, ApLayerType.ALayers, 0, Nothing, _
           esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "")
                fields = pLayer.Fields

                ' Each field is keyed in the collection by its tag name, so field tags within one
                ' layer must not repeat.
                fld = fields.Create("PctImp", ApFieldMustExist.aheaderExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                fields.Add(fld, fld.TagName)

                fld = fields.Create("DCIA", ApFieldMustExist.aheaderExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                fields.Add(fld, fld.TagName)

                fld = fields.Create("KSat", ApFieldMustExist.aheaderExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                fields.Add(fld, fld.TagName)

                fld = fields.Create("SoilStorage", ApFieldMustExist.aheaderExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                fields.Add(fld, fld.TagName)

                fld = fields.Create("SoilSuction", ApFieldMustExist.aheaderExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                fields.Add(fld, fld.TagName)

                fld = fields.Create("Porosity", ApFieldMustExist.aheaderExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                fields.Add(fld, fld.TagName)

                pLayers.Add(pLayer, pLayer.TagName)

                gpParameter = paramvalues.Element(0)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                ' An empty subwatershed value leaves both the input fields and the output
                ' untouched.
                If Not gpval.IsEmpty Then
                    ' The tag from this in-memory layer drives the configured-layer lookup that
                    ' supplies the field list written onto parameter 0.
                    pLayer = pLayers.GetApLayerByTagName("Subwatershed")
                    'set fields to parameter
                    ApConfigGP.UpdateGPParameterWithFields(gpParameter, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pLayer.TagName, ""))

                    ' update the output featureclass based on in_subwatershed_features
                    gpParameter = paramvalues.Element(0)
                    ' Index 7 is the derived out_featureclass added last in ParameterInfo.
                    Dim pGPparameterOut As IGPParameter = paramvalues.Element(7)
                    ' Copies the input's description onto the output parameter, so the output
                    ' reflects the chosen subwatershed features.
                    ApConfigGP.UpdateOutputDETableWithInput(gpParameter, pGPparameterOut)

                    ' validate output using the updated input
                    Dim inputGPVal As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter)
                    Dim outGPVal As IGPValue = m_gpUtilities.UnpackGPValue(pGPparameterOut)

                    ' Output properties are adjusted from the environment and the updated input,
                    ' then packed back into parameter 7 so the dialog sees them.
                    ApConfigGP.UpdateOutputProperties(envMgr, inputGPVal, outGPVal)
                    m_gpUtilities.PackGPValue(outGPVal, pGPparameterOut)
                End If
            End If

            Validate = retValue
        Catch ex As Exception
            ' Any exception is returned to the caller as an error message.
            Dim errMessages As IGPMessages = New GPMessagesClass
            ' Any exception becomes a single error message carrying the full exception text, so
            ' callers always receive a messages object.
            errMessages.AddError(2, ex.ToString)
            Validate = errMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            ' Unlike Validate, this run passes False for updating values and for the following
            ' flag, and it uses m_parameters exactly as an earlier Validate call left it.
            Dim retValue As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim isChanged As Boolean

            ' Any error at all sets the flag, which forces the revalidation below even when no
            ' individual parameter gets substituted.
            If retValue.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                isChanged = True
            End If

            Dim msg As IGPMessage
            Dim gpParameter As IGPParameter
            Dim gpval As IGPValue
            Dim pLayer As ApLayer
            Dim layerName As String

            'Subwatershed 
            msg = retValue.GetMessage(0)
            ' The same per-index fallback as in Validate, repeated here so execution can go ahead
            ' with configured layers when the supplied values fail validation.
            If msg.IsError Then
                gpParameter = paramvalues.Element(0)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", layerName)
                gpval = ApConfigGP.GPValueFromApLayer(layerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParameter)
                isChanged = True
            End If

            'DCIA
            msg = retValue.GetMessage(1)
            If msg.IsError Then
                gpParameter = paramvalues.Element(1)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DCIAGrid", layerName)
                gpval = ApConfigGP.GPValueFromApLayer(layerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParameter)
                isChanged = True
            End If

            'PctImp
            msg = retValue.GetMessage(2)
            If msg.IsError Then
                gpParameter = paramvalues.Element(2)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PctImpGrid", layerName)
                gpval = ApConfigGP.GPValueFromApLayer(layerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParameter)
                isChanged = True
            End If

            'KSat
            msg = retValue.GetMessage(3)
            If msg.IsError Then
                gpParameter = paramvalues.Element(3)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "KSatGrid", layerName)
                gpval = ApConfigGP.GPValueFromApLayer(layerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParameter)
                isChanged = True
            End If

            'SoilStorage
            msg = retValue.GetMessage(4)
            If msg.IsError Then
                gpParameter = paramvalues.Element(4)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SStGrid", layerName)
                gpval = ApConfigGP.GPValueFromApLayer(layerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParameter)
                isChanged = True
            End If

            'SoilSuction
            msg = retValue.GetMessage(5)
            If msg.IsError Then
                gpParameter = paramvalues.Element(5)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SSuGrid", layerName)
                gpval = ApConfigGP.GPValueFromApLayer(layerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParameter)
                isChanged = True
            End If

            'PorosityGrid
            msg = retValue.GetMessage(6)
            If msg.IsError Then
                gpParameter = paramvalues.Element(6)
                gpval = m_gpUtilities.UnpackGPValue(gpParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PorosityGrid", layerName)
                gpval = ApConfigGP.GPValueFromApLayer(layerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParameter)
                isChanged = True
            End If

            ' After this revalidation the flag is reused to mean "abort".
            If isChanged Then retValue = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            isChanged = False
            msg = retValue.GetMessage(0)
            ' Only parameter 0 can stop execution here; raster parameters still flagged as errors
            ' are passed on as they are.
            If msg.IsError Then
                message.AddError(2, "in_drainagearea_features not defined properly.")
                isChanged = True
            End If

            If isChanged Then
                Exit Sub
            End If

            'SubwatershedFeatures
            gpParameter = paramvalues.Element(0)
            ' Values are read by the fixed indices 0 to 6 set up in ParameterInfo.
            Dim in_subwatershed_features As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter)

            'dcia
            gpParameter = paramvalues.Element(1)
            Dim in_dcia_raster As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter)

            'pctimp
            gpParameter = paramvalues.Element(2)
            Dim in_pctimp_raster As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter)

            'ksat
            gpParameter = paramvalues.Element(3)
            Dim in_ksat_raster As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter)

            'sst
            gpParameter = paramvalues.Element(4)
            Dim in_sst_raster As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter)

            'SSu
            gpParameter = paramvalues.Element(5)
            Dim in_ssu_raster As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter)

            'porosity
            gpParameter = paramvalues.Element(6)
            Dim in_porosity_raster As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter)

            'out features
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
            m_apProgMgr = New ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)


            'hydroid
            Dim htbValues As New Hashtable
            Dim pLayers As ApLayers = New ApLayers
            Dim fields As ApFields
            Dim fld As ApField
            ' This in-memory subwatershed description adds HydroID (optional) and SoilCode to the
            ' fields that Validate checks.
            pLayer = pLayers.Create("Subwatershed", True, ApLayerType.ALayers, 0, Nothing, _
       esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "")
            fields = pLayer.Fields

            fld = fields.Create("HydroID", ApFieldMustExist.aoptionalExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(fld, fld.TagName)

            fld = fields.Create("PctImp", ApFieldMustExist.aheaderExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(fld, fld.TagName)

            fld = fields.Create("DCIA", ApFieldMustExist.aheaderExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(fld, fld.TagName)

            fld = fields.Create("SoilCode", ApFieldMustExist.aheaderExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(fld, fld.TagName)

            fld = fields.Create("KSat", ApFieldMustExist.aheaderExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(fld, fld.TagName)

            fld = fields.Create("SoilStorage", ApFieldMustExist.aheaderExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(fld, fld.TagName)

            fld = fields.Create("SoilSuction", ApFieldMustExist.aheaderExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(fld, fld.TagName)

            fld = fields.Create("Porosity", ApFieldMustExist.aheaderExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(fld, fld.TagName)

            pLayers.Add(pLayer, pLayer.TagName)

            ' The subwatershed features are stored under the layer's tag, "Subwatershed".
            htbValues.Add(pLayer.TagName, in_subwatershed_features)

            'dcia
            pLayer = pLayers.Create("DCIAGrid", True, ApLayerType.ALayers, 0, Nothing, _
      esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "")
            ' Each raster is described as a bare layer with no fields and is registered under its
            ' tag, so the resolver can pair it with its value.
            pLayers.Add(pLayer, pLayer.TagName)
            htbValues.Add(pLayer.TagName, in_dcia_raster)

            'pctimp
            pLayer = pLayers.Create("PctImpGrid", True, ApLayerType.ALayers, 0, Nothing, _
      esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "")
            pLayers.Add(pLayer, pLayer.TagName)
            htbValues.Add(pLayer.TagName, in_pctimp_raster)

            'ksat
            pLayer = pLayers.Create("KSatGrid", True, ApLayerType.ALayers, 0, Nothing, _
      esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "")
            pLayers.Add(pLayer, pLayer.TagName)
            htbValues.Add(pLayer.TagName, in_ksat_raster)

            'sst
            pLayer = pLayers.Create("SStGrid", True, ApLayerType.ALayers, 0, Nothing, _
      esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "")
            pLayers.Add(pLayer, pLayer.TagName)
            htbValues.Add(pLayer.TagName, in_sst_raster)
            'ssu
            pLayer = pLayers.Create("SSuGrid", True, ApLayerType.ALayers, 0, Nothing, _
     esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "")
            pLayers.Add(pLayer, pLayer.TagName)
            htbValues.Add(pLayer.TagName, in_ssu_raster)

            'porosity
            pLayer = pLayers.Create("PorosityGrid", True, ApLayerType.ALayers, 0, Nothing, _
      esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "")
            pLayers.Add(pLayer, pLayer.TagName)
            htbValues.Add(pLayer.TagName, in_porosity_raster)

            Dim errMsg As String
            ' Resolves every described layer against the configuration using the supplied values;
            ' any problem comes back in errMsg, not as an exception.
            Dim outLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, htbValues, errMsg)
            ' errMsg starts as Nothing, and VB string comparison treats Nothing as equal to "", so
            ' an untouched errMsg counts as success.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            'code
            Dim addOutToMap As Boolean = m_geoProcessor.AddOutputsToMap
            m_geoProcessor.AddOutputsToMap = False
            Try
                ' Runs the computation on the resolved layers, reporting progress and cancellation
                ' through trackcancel and message and failures through errMsg.
                ESRI.PRIREFEN.ApHydro.ArcHydroOp.GreenAmptParameters(outLayers, 0, trackcancel, message, errMsg)
            Finally
                m_geoProcessor.AddOutputsToMap = addOutToMap
            End Try
            ' A computation error is reported and stops execution before the configuration is
            ' saved.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            'set output
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            Exit Sub

        Catch ex As Exception
            ' Exceptions are not rethrown; they are added to the caller's messages as an error
            ' with the full exception text.
            message.AddError(2, ex.ToString)
        End Try
    End Sub
#End Region

End Class
