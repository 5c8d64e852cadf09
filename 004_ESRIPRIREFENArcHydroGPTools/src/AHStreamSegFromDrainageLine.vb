Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports GeoProc = ESRI.ArcGIS.Geoprocessing
Imports System.IO
Imports ESRI.ArcGIS
Imports System.Collections
Imports ESRI.PRIREFEN.ApHydro
Imports EsriGeometry = ESRI.ArcGIS.Geometry
Imports EsriGeodatabase = ESRI.ArcGIS.Geodatabase
Imports EsriCarto = ESRI.ArcGIS.Carto
Imports EsriSys = ESRI.ArcGIS.esriSystem
Imports EsriDataSourceRaster = ESRI.ArcGIS.DataSourcesRaster
Imports EsriCatalog = ESRI.ArcGIS.Catalog
''' <summary>
''' The three GUIDs register this class for COM; changing them breaks existing registrations and
''' toolbox references.
''' </summary>
<ComClass(AHStreamSegFromDrainageLine.ClassId, AHStreamSegFromDrainageLine.InterfaceId, AHStreamSegFromDrainageLine.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHStreamSegFromDrainageLine")> _
Public Class AHStreamSegFromDrainageLine
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

#Region "COM GUIDs"
    Public Const ClassId As String = "4e41dea7-18b1-4daf-9ec6-51ba6d85f4a2"
    Public Const InterfaceId As String = "73abf41b-7bce-4425-bcdc-729077690588"
    Public Const EventsId As String = "ee87e7f5-5ec8-4767-98b0-44de355fa3b8"
#End Region

    'local variables for the ArcHydro Tools & arguments
    Private m_configNodeName As String
    ''' <summary>
    ''' Name must match the name the function factory resolves in FullName.
    ''' </summary>
    Const m_functionName As String = "StreamSegmentationFromDrainageLine"
    ''' <summary>
    ''' The step size is read from the BurnStreamSlope section of the configuration, not from this
    ''' tool's own section, so both tools share one setting.
    ''' </summary>
    Const m_BurnStreamToolName As String = "BurnStreamSlope"
    Const inGrid As String = "in_hydrodem_raster"
    Const inDrainageLine As String = "in_drainageline_features"
    Const outStreamLink As String = "out_streamlink_raster"
    Const outRiverPoints As String = "out_riverpoints_features"

    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_fAppPath As String
    Private m_ahdName As String
    Private m_ahProjName As String


    'things probably should not touch
    ' Metadata and help file names
    Private m_metaDataFile As String = "StreamSegmentationFromDrainageLine_archydro.xml"

    'define the Geoprocessor
    Dim m_geoProcessor As New GeoProcessorClass
    Dim m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities

    'get the parameter info and Validate code groups for this tool
    Dim m_parameters As IArray
    'helpcontext
    Dim m_helpContextID As Long = 60030021

    ' get the name of the function tool
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return m_functionName
        End Get
    End Property

    ' Implementation of the auto-retrieved Display name for the tool - *required*
    ' here we chose not to override for locale support, rather return it directly
    ' as command classes are localized already.
    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            DisplayName = "Stream Segmentation from Drainage Line"
        End Get
    End Property

    ' Return the name object of the tool from the function factory
    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim afac As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(afac.GetFunctionName(m_functionName), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    ' Get a delegating renderer - returns nothing so that the default UI is used
    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        'Return null and get default UI
        Return Nothing
    End Function

    ' Implementation of the HelpContext parameter.
    '     Note - Consider 'hooking up' this to ArcObjects nethelp or chm file
    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    ' Implementation of the filename and path to the help documentation
    ' here we chose not to override for locale support since HelpFile and HelpContext
    ' do not have locale implementations.
    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports licensed; no licence check is made.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        'Return True if this Extension is licensed 
        IsLicensed = True
    End Function

    ' Implementation for the Metadata property - Overriding Metadata is unsupported - always returns the backing XML file here.
    '     Note -   METADATA IS ALWAYS READ/WRITE FROM/TO THIS XML BACKING FILE IN ARCCATALOG AND IT IS FOUND IN THE
    '     TOOLBOXNAME.TBX FOLDER AS TOOLNAME.XML FILE.  ONCE THIS FILE IS WRITTEN IN ARCCATALOG, IT IS TRANSACTED
    '     INTO THE TOOLBOX AS METADATA FOR THIS TOOL.  THE AUTHORITTIVE METADATA IS ALWAYS IN THE TBX NOT THIS XML
    '     FILE (which may be out-of-date if it has not been updated from the toolbox implementation). METADATA
    '     IS THE provided in the interface for reading, it should never be implemented to write 
    '     (setter property) because this is, and can only be, implemented by ARCCATALOG.
    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    ' Implementation of Dialog CLSID for customizing toolbox behavior:
    '
    ' OVERRIDE WITH CAUTION- improper use may result in tools that integrate improperly 
    ' with the toolbox (such as incorrect icons or  names)
    '
    Public ReadOnly Property DialogCLSID() As EsriSys.UID Implements IGPFunction.DialogCLSID
        Get
            '   By default pass back a Nothing value - Let the toolbox customize the UID.
            Return Nothing
        End Get
    End Property


    ' Implementation of the ParameterInfo array specifying parameters for this tool
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim pAHGPParameterInfoArray As IArray
                ' Created on first use; every later call to m_gpUtilities depends on this getter
                ' having run.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                End If

                'parameters order specifies 'optional' parameters at end of list
                '   -- DEM
                '   -- Tool specific parameters
                '   -- Output Layers

                'get  names of data from config file specific to tool -- needs to be changed for each function
                '   -- excludes project specific pathnames and anything else not constant for this tool (e.g. "C:\Temp\Layer.shp")

                'in_hydrodem_raster
                'in_drainageline_features
                'out_riverpoints_features
                'out_streamlink_raster

                'get prog mgr from ArcMap document project
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' Without a project in the map, the configuration is loaded from ArcHydroTools.xml
                ' in the application folder and m_configNodeName comes from that file; otherwise
                ' the project name comes from the map.
                If m_apProgMgr Is Nothing Then
                    'if retrieving from map fails, create new xmlPrwMgr from file
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    'ArcMap project already loaded
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                pAHGPParameterInfoArray = New esriSystem.Array

                'Translate the AH Layer to an IGPValue
                Dim pGPParameter As IGPParameterEdit

                Dim sTemp As String
                Dim pAHLayer As ApFramework9.ApLayer

                'in_hydrodem_raster
                pAHLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", sTemp, True)
                ' Inputs pass an empty default path while the outputs below pass sTemp, so only
                ' the outputs start with a path taken from the configuration.
                pGPParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pAHLayer, inGrid, esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                ' The order of these four Add calls sets the parameter indices used in Validate
                ' and Execute: 0 DEM, 1 drainage line, 2 river points, 3 stream link.
                pAHGPParameterInfoArray.Add(pGPParameter)
                'in_drainageline_features
                pAHLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", sTemp, True)
                pGPParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pAHLayer, inDrainageLine, esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pAHGPParameterInfoArray.Add(pGPParameter)
                'out_riverpoints_features
                pAHLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroRiverPoints", sTemp, True)
                pGPParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer(sTemp, pAHLayer, outRiverPoints, esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                pAHGPParameterInfoArray.Add(pGPParameter)

                'out_streamlink_raster
                pAHLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", sTemp, True)
                pGPParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer(sTemp, pAHLayer, outStreamLink, esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                pAHGPParameterInfoArray.Add(pGPParameter)

                ParameterInfo = pAHGPParameterInfoArray
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
                ' On any failure the getter returns Nothing, and the tool then has no parameters.
                ParameterInfo = Nothing

            Finally
                ' Forces a collection and waits for finalizers before the getter returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ' Implementation of the function validation method.  The internal validate object
    ' checks for validation and initialization errors automatically. Additional error checking
    ' and tailoring of messages should occur here.
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Try
            ' Execute reads m_parameters and m_gpUtilities but never sets them; both are filled
            ' only here and in ParameterInfo, so Validate must run at least once before Execute.
            If m_parameters Is Nothing Then m_parameters = MyClass.ParameterInfo

            Dim gpMessages As IGPMessages
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Dim mvgpMessage As IGPMessage
            Dim sTemp As String
            Dim fSetParameters As Boolean
            Dim gpParameter As IGPParameter
            Dim mvGPValue As IGPValue
            Dim gpValue As IGPValue

            'set the input DEM
            mvgpMessage = gpMessages.GetMessage(0)
            ' When the user value for the DEM fails validation, the HydroDEM layer from the
            ' configuration is packed into parameter 0 instead, and validation runs again below.
            If mvgpMessage.IsError Then
                gpParameter = paramvalues.Element(0)
                mvGPValue = m_gpUtilities.UnpackGPValue(gpParameter)
                Dim pAHLayer As ApFramework9.ApLayer
                pAHLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", sTemp, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(sTemp, pAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParameter)
                fSetParameters = True
            End If

            'drainage line
            mvgpMessage = gpMessages.GetMessage(1)
            If mvgpMessage.IsError Then
                gpParameter = paramvalues.Element(1)
                mvGPValue = m_gpUtilities.UnpackGPValue(gpParameter)
                Dim pAHLayer As ApFramework9.ApLayer
                pAHLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", sTemp, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(sTemp, pAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParameter)
                fSetParameters = True
            End If

            If fSetParameters Then
                ' A second validation is needed so the messages reflect the refilled values.
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' Output schemas and derived output properties are set only when validation has no
            ' errors.
            If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim m_pGPOutputAHLayersAll As ApFramework9.ApLayers
                m_pGPOutputAHLayersAll = New ApFramework9.ApLayers
                Dim pAHLayer As ApFramework9.ApLayer
                pAHLayer = m_pGPOutputAHLayersAll.Create("HydroRiverPoints", True, ApFramework9.ApLayerType.apEntirelyNewLayer)
                Dim pFld As ApFramework9.ApField
                Dim pAHFlds As ApFramework9.ApFields
                pAHFlds = pAHLayer.Fields
                ' LINKID is declared the same way in Execute; the two declarations must stay in
                ' step.
                pFld = pAHFlds.Create("LINKID", ApFramework9.ApFieldMustExist.apLyr_Static, esriFieldType.esriFieldTypeString)
                pAHFlds.Add(pFld, pFld.TagName)
                m_pGPOutputAHLayersAll.Add(pAHLayer, pAHLayer.TagName)

                ' Output properties of the stream link raster (parameter 3) are derived from the
                ' DEM value, so this needs a DEM to be set.
                gpParameter = paramvalues.Element(0)
                mvGPValue = m_gpUtilities.UnpackGPValue(gpParameter)
                If Not mvGPValue.IsEmpty Then
                    mvGPValue = m_gpUtilities.UnpackGPValue(gpParameter)
                    gpParameter = paramvalues.Element(3)
                    gpValue = m_gpUtilities.UnpackGPValue(gpParameter)
                    ApConfigGPNoAHD.UpdateOutputProperties(envMgr, mvGPValue, gpValue)
                    m_gpUtilities.PackGPValue(gpValue, gpParameter)
                End If

                ' Parameter 2 gets its fields from the configured HydroRiverPoints layer once a
                ' river points value exists.
                gpParameter = paramvalues.Element(2)
                gpValue = m_gpUtilities.UnpackGPValue(gpParameter)
                If Not gpValue.IsEmpty Then
                    Dim pOutputAHLayer As ApFramework9.ApLayer
                    pOutputAHLayer = m_pGPOutputAHLayersAll.GetApLayerByTagName("HydroRiverPoints")
                    ApConfigGPNoAHD.UpdateGPParameterWithFields(gpParameter, ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pOutputAHLayer.TagName, "", True))
                End If
            End If
            Return gpMessages
        Catch ex As Exception
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ' Implementation of the execute method for this function (the heart of the tool)
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try
            'check the environment settings with Arc Catalog and make sure they are correct
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim fNoInitErrors As Boolean
            Dim mvGPMessage As IGPMessage

            'check for validation and initialization issues
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                fNoInitErrors = True
            End If

            Dim gpParameter As IGPParameter
            Dim gpRiverPointsParameter As IGPParameter
            Dim gpStreamLinkParameter As IGPParameter
            Dim mvGPValue As IGPValue
            Dim gpValue As IGPValue
            Dim sTemp As String

            'Hydro DEM
            mvGPMessage = gpMessages.GetMessage(0)
            If mvGPMessage.IsError Then
                gpParameter = paramvalues.Element(0)
                mvGPValue = m_gpUtilities.UnpackGPValue(gpParameter)
                Dim pAHLayer As ApFramework9.ApLayer
                pAHLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", sTemp, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(sTemp, pAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParameter)
                fNoInitErrors = True
            End If

            'drainage line
            mvGPMessage = gpMessages.GetMessage(1)
            If mvGPMessage.IsError Then
                gpParameter = paramvalues.Element(1)
                mvGPValue = m_gpUtilities.UnpackGPValue(gpParameter)
                Dim pAHLayer As ApFramework9.ApLayer
                pAHLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", sTemp, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(sTemp, pAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParameter)
                fNoInitErrors = True
            End If

            If fNoInitErrors Then
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            'reset the error flag
            fNoInitErrors = False

            ' These checks use the messages after any refill, so an input is reported only when
            ' the configured layer also failed.
            mvGPMessage = gpMessages.GetMessage(0)
            If mvGPMessage.IsError Then
                message.AddError(2, "in_hydrodem_raster not defined properly.")
                fNoInitErrors = True
            End If
            mvGPMessage = gpMessages.GetMessage(1)
            If mvGPMessage.IsError Then
                message.AddError(2, "in_drainageline_features not defined properly.")
                fNoInitErrors = True
            End If

            'stop if there is some init error
            If fNoInitErrors Then Exit Sub

            Dim ipRFlowGrid As IGPValue
            Dim ipSRefFDRGrid As IGPValue
            Dim ipStrmLnkGrid As IGPValue
            Dim ipRChPointsValue As IGPValue

            gpParameter = paramvalues.Element(0)
            ipRFlowGrid = m_gpUtilities.UnpackGPValue(gpParameter)

            gpParameter = paramvalues.Element(1)
            ipSRefFDRGrid = m_gpUtilities.UnpackGPValue(gpParameter)

            gpRiverPointsParameter = paramvalues.Element(2)
            ipRChPointsValue = m_gpUtilities.UnpackGPValue(gpRiverPointsParameter)

            gpStreamLinkParameter = paramvalues.Element(3)
            ipStrmLnkGrid = m_gpUtilities.UnpackGPValue(gpStreamLinkParameter)

            'find the project name, we will assume map name
            '   a) project with same name as map (most usual)
            '   b) find it the first project in the MXD
            '   c) if unique Arc Hydro Project in MXD return that
            'get prog mgr from ArcMap document project
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' The configuration is resolved again here, and m_configNodeName and m_ahProjName from
            ' this step feed every layer lookup below.
            If m_apProgMgr Is Nothing Then
                'if retrieving from map fails, create new xmlPrwMgr from file
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                'arcmap project already loaded
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If


            'Input AH Layers need to be translated to an Ap Layers 
            Dim ipAHInputValue As ApFramework9.ApLayer
            Dim ipAHInputLayers As ApFramework9.ApLayers
            Dim oAHInputLayers As ApFramework9.ApLayers
            Dim ipAHInputFields As ApFramework9.ApFields
            Dim ipAHInputField As ApFramework9.ApField
            Dim dictRes As New Hashtable

            'inputs
            ipAHInputLayers = New ApFramework9.ApLayers

            ' dictRes maps each tag name to the user's GP value; the tags must match those given
            ' to Create, or the lookup cannot pair the layers. Inputs are created with True and
            ' outputs with False.
            ipAHInputValue = ipAHInputLayers.Create("HydroDEM", True, ApFramework9.ApLayerType.apEntirelyNewLayer) 'pGPParameter.Value as IGPValue
            ipAHInputLayers.Add(ipAHInputValue, ipAHInputValue.TagName)
            dictRes.Add(ipAHInputValue.TagName, ipRFlowGrid)

            ' Processing drainage line layer.
            ipAHInputValue = ipAHInputLayers.Create("DrainageLine", True, ApFramework9.ApLayerType.apEntirelyNewLayer)
            ipAHInputFields = ipAHInputValue.Fields
            ' HYDROID is declared as the primary key field of the drainage line layer.
            ipAHInputField = ipAHInputFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apLyr_PrimaryKey, esriFieldType.esriFieldTypeString)
            ipAHInputFields.Add(ipAHInputField, ipAHInputField.TagName)
            ipAHInputLayers.Add(ipAHInputValue, ipAHInputValue.TagName)
            dictRes.Add(ipAHInputValue.TagName, ipSRefFDRGrid)

            ' Processing river points layer.
            ipAHInputValue = ipAHInputLayers.Create("HydroRiverPoints", False, ApFramework9.ApLayerType.apEntirelyNewLayer) 'pGPParameter.Value as IGPValue
            ipAHInputFields = ipAHInputValue.Fields
            ipAHInputField = ipAHInputFields.Create("LINKID", ApFramework9.ApFieldMustExist.apLyr_Static, esriFieldType.esriFieldTypeString)
            ipAHInputFields.Add(ipAHInputField, ipAHInputField.TagName)
            ipAHInputLayers.Add(ipAHInputValue, ipAHInputValue.TagName)
            dictRes.Add(ipAHInputValue.TagName, ipRChPointsValue)

            ' Processing link layer.
            ipAHInputValue = ipAHInputLayers.Create("StreamLink", False, ApFramework9.ApLayerType.apEntirelyNewLayer) 'pGPParameter.Value as IGPValue
            ipAHInputFields = ipAHInputValue.Fields
            ipAHInputLayers.Add(ipAHInputValue, ipAHInputValue.TagName)
            dictRes.Add(ipAHInputValue.TagName, ipStrmLnkGrid)

            'Get the Ah Layers out of the GPvalues
            Dim strErr As String
            ' This call turns the GP values into Arc Hydro layers; later steps read layers only
            ' from oAHInputLayers, not from ipAHInputLayers.
            oAHInputLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, ipAHInputLayers, dictRes, strErr, Nothing)
            ' strErr starts as Nothing, and in Visual Basic Nothing compares equal to "", so only
            ' a message actually written by the lookup stops the run.
            If strErr <> "" Then
                message.AddError(2, strErr)
                Exit Sub
            End If

            'calculate the stat size parameter from the Hydro DEM
            'first get Ap Layers from Hydro DEM
            Dim ipAHHydroDemLayer As ApFramework9.ApLayer
            ipAHHydroDemLayer = oAHInputLayers.GetApLayerByTagName("HydroDEM")
            Dim pHydroDem As EsriCarto.IRasterLayer
            pHydroDem = ipAHHydroDemLayer.pLayer
            Dim pHydroDemGeoDat As IGeoDataset
            pHydroDemGeoDat = pHydroDem.Raster
            Dim dCellSize As Double
            ' The mean cell size of the DEM raster is the unit for the step size below.
            dCellSize = RasterHelper.GetMeanCellSize(CType(pHydroDemGeoDat, IRaster), strErr)
            If strErr <> "" Then
                message.AddError(2, strErr)
                Exit Sub
            End If

            'xml tag to retrieve parameter values from

            Dim sStepSize As String = m_apProgMgr.GetFunctionParam(m_configNodeName, m_BurnStreamToolName, "StepSize", "")
            ' An empty or non-numeric setting falls back to one cell; IIf returns the numeric 1,
            ' which becomes the text "1" when assigned back to the string.
            sStepSize = IIf(sStepSize = "", 1, sStepSize) 'use 1 cell size as default
            sStepSize = IIf(IsNumeric(sStepSize), sStepSize, 1)
            sStepSize = ApConfigGPNoAHD.ParseNumberWithRegionalSettingsDelimiter(sStepSize)


            ' The configured step size is in cells and is turned into map units here; for example
            ' a StepSize of 2 on a raster with a mean cell size of 30 gives 60.
            sStepSize = CStr(CDbl(sStepSize) * dCellSize)

            ' Progress and cancellation go through trackcancel and message; a failure is reported
            ' back through strErr.
            ArcHydroOp.StreamSegmentationFromDrainageLine(oAHInputLayers, CDbl(sStepSize), Me.m_apProgMgr.iProgDebug, trackcancel, message, strErr)

            If strErr <> "" Then
                message.AddError(2, strErr)
                Exit Sub
            End If

            'populate output parameters
            If m_gpUtilities.CanAddToMap Then
                Dim pAHLayer As ApFramework9.ApLayer
                pAHLayer = oAHInputLayers.GetApLayerByTagName("HydroRiverPoints")
                ' The output path is built as TargetLocation\Name of the layer returned by the
                ' segmentation step.
                ipRChPointsValue = m_gpUtilities.CreateParameterValue(pAHLayer.TargetLocation & "\" & pAHLayer.Name, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(ipRChPointsValue, gpRiverPointsParameter)
                m_gpUtilities.AddToMap(ipRChPointsValue, pAHLayer.Name, False, Nothing)

                pAHLayer = oAHInputLayers.GetApLayerByTagName("StreamLink")
                ipStrmLnkGrid = m_gpUtilities.CreateParameterValue(pAHLayer.TargetLocation & "\" & pAHLayer.Name, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(ipStrmLnkGrid, gpStreamLinkParameter)
                m_gpUtilities.AddToMap(ipStrmLnkGrid, pAHLayer.Name, False, Nothing)

                ' The stream link parameter text is set to the same path that was added to the
                ' map.
                gpStreamLinkParameter.Value.SetAsText(pAHLayer.TargetLocation & "\" & pAHLayer.Name)
            End If

        Catch ex As Exception
            ' Every exception is turned into an error message with its full text, so Execute never
            ' throws to the caller.
            message.AddError(2, ex.ToString())

        Finally
        End Try
    End Sub

End Class
