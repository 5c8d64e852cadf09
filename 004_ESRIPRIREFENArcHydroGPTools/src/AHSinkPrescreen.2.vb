' Wraps an Arc Hydro sink prescreening operation as an ArcGIS geoprocessing tool. The tool takes a
' raw DEM and a non-negative minimum drainage area, and writes two rasters: a pre-fill DEM and a
' sink grid. ParameterInfo builds the four parameters and takes their defaults from the Arc Hydro
' layer configuration. That configuration is read from the map's program manager, or else from
' ArcHydroTools.xml under the application path. Validate caches those definitions in m_parameters
' and checks them. Execute relies on m_gpUtilities and m_parameters already being set by that
' earlier ParameterInfo/Validate sequence. Execute maps each value to a layer tag, resolves the
' layers, runs SinkPreScreen, and can add both outputs to the map.
Imports System
Imports System.Xml
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile

Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun

Imports ESRI.PRIREFEN.ApHydro
Imports Microsoft.Win32

''' <summary>
''' The three GUIDs are the COM class, interface and event identifiers that the ComClass attribute
''' requires, and ProgId is the name the class is registered under.
''' </summary>
<ComClass("5e49c56f-1569-4be0-9a78-e740c710db8e", "0f38bb62-3165-4e22-97e4-936d93429baa", "bc597a79-a6bd-475e-8939-73db04480eb7"), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHSinkPrescreen")> _
Public Class AHSinkPrescreen
    Implements IGPFunction

    ''' <summary>
    ''' Parameter definitions cached on the first Validate call and reused as the reference array in
    ''' every InternalValidate call in Validate and Execute.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate and Execute use it without creating it themselves.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities

    Private m_FullName As IName

    Private m_metaDataFile As String = "SinkPrescreen_archydro.xml"
    ''' <summary>
    ''' Exposed through HelpContext after conversion with CInt.
    ''' </summary>
    Private m_helpContextID As Long = 60030013

    Private m_geoProcessor As IGeoProcessor
    ''' <summary>
    ''' Configuration state filled by the load step in ParameterInfo and Execute, then passed to
    ''' every ApConfigGPNoAHD layer lookup.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' Only set when a program manager is found in the map; the XML fallback leaves it at its
    ''' previous value.
    ''' </summary>
    Private m_ahProjName As String
    Private m_ahdName As String

#Region "constructor"
    Public Sub New()

        m_geoProcessor = New GeoProcessor

    End Sub
#End Region

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Name = "SinkPrescreen"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Sink Prescreening"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try

                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass


                'if they were not defined thru metadata
                'also when arctoolbox is not referencing to map's XML.

                Me.m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' With no manager in the map, a fresh one loads ArcHydroTools.xml from the
                ' application path, and LoadXml supplies the node name used by later lookups.
                If m_apProgMgr Is Nothing Then
                    Me.m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Else
                    ' With a map manager, the project name is taken from the map element matching
                    ' the current map.
                    m_ahProjName = Me.m_apProgMgr.pUtils.GetMapElementName(Me.m_apProgMgr.pMxDoc, Me.m_apProgMgr.pMap.Name, Me.m_apProgMgr.pMap)


                End If
                ' The order of additions fixes the indexes that Validate and Execute read: 0 raw
                ' DEM, 1 area, 2 pre-fill DEM, 3 sink raster.
                Dim vParams As IArray
                vParams = New ESRI.ArcGIS.esriSystem.Array

                Dim aLayer As ApFramework9.ApLayer
                Dim gpParam As IGPParameterEdit

                Dim apPath As String

                'in_rawdem_raster

                aLayer = ApConfigGPNoAHD.GetApLayer( _
                                                    m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                    "RawDEM", apPath, True)

                ' The RawDEM configuration layer provides the default for the required input
                ' raster.
                gpParam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", aLayer, "in_rawdem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                vParams.Add(gpParam)

                ' threshold area

                Dim pArea As IGPDouble
                pArea = New GPDouble
                ' The default area is 0, which the domain below accepts.
                pArea.Value = 0

                Dim pDomNum As IGPNumericDomain
                pDomNum = New GPNumericDomain
                ' An inclusive lower limit of 0 makes validation reject negative areas while
                ' allowing 0.
                pDomNum.LowLimit = 0
                pDomNum.LowLimitInclusive = True

                gpParam = New GPParameter
                With gpParam
                    .Name = "prescreen_area"
                    .DisplayName = "Minimum drainage area for potential sinks"
                    .DataType = New GPDoubleType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Value = pArea
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = pDomNum
                End With
                vParams.Add(gpParam)

                ' out_prefill_dem_raster
                aLayer = ApConfigGPNoAHD.GetApLayer( _
                                                    m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                    "PreFillDEM", apPath, True)

                ' Output defaults come from the PreFillDEM configuration layer and the path
                ' returned by GetApLayer.
                gpParam = ApConfigGPNoAHD.GetGPParameterFromApLayer(apPath, aLayer, "out_prefildem_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                vParams.Add(gpParam)

                ' out_sink_raster

                aLayer = ApConfigGPNoAHD.GetApLayer( _
                                                    m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                    "Sink", apPath, True)

                gpParam = ApConfigGPNoAHD.GetGPParameterFromApLayer(apPath, aLayer, "out_sink_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                vParams.Add(gpParam)

                ParameterInfo = vParams


            Catch ex As Exception

                ' Any failure while building the parameters returns Nothing instead of raising to
                ' the caller.
                ParameterInfo = Nothing

            Finally

                ' Runs after both success and failure, forcing a full collection and waiting for
                ' finalizers before the property returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try

            Dim bRefreshparams As Boolean
            ' Only the first call builds the definitions; later calls reuse the cached array.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            Dim msgs As IGPMessages
            msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)


            Dim msg As IGPMessage
            ' Only the first message is checked; an error there triggers a reset of the raw DEM to
            ' its configured default.
            msg = msgs.GetMessage(0)

            If msg.IsError Then
                Dim pRawDEM As ESRI.ArcGIS.Geoprocessing.IGPParameter
                Dim pRawDEMValue, pVal As ESRI.ArcGIS.Geodatabase.IGPValue
                Dim pApp As ApFramework9.ApLayer
                Dim apPath As String

                pRawDEM = paramvalues.Element(0)
                pRawDEMValue = m_gpUtilities.UnpackGPValue(pRawDEM)

                pApp = ApConfigGPNoAHD.GetApLayer( _
                                                    m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                    "RawDEM", apPath, True)
                ' The configured RawDEM layer is turned into an input value and packed back into
                ' parameter 0, replacing what the user supplied.
                pVal = ApConfigGPNoAHD.GPValueFromApLayer(apPath, pApp, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pVal, pRawDEM)
                bRefreshparams = True
            End If

            ' Validation is rerun so the returned messages reflect the replaced raw DEM.
            If bRefreshparams Then msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'make sure empty

            If msgs.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim pRawDEM As ESRI.ArcGIS.Geoprocessing.IGPParameter
                Dim pVal As IGPValue

                ' Reached only when no message reaches error severity; both outputs then inherit
                ' properties from the raw DEM value.
                pRawDEM = paramvalues.Element(0)
                pVal = m_gpUtilities.UnpackGPValue(pRawDEM)

                ' An empty raw DEM leaves the output parameters untouched.
                If Not pVal.IsEmpty Then
                    Dim pParam As IGPParameter
                    Dim pgpVal As IGPValue
                    pParam = paramvalues.Element(2)   'out_prefildem_raster
                    pgpVal = m_gpUtilities.UnpackGPValue(pParam)

                    ' UpdateOutputProperties receives the environment and the raw DEM value before
                    ' the updated output is packed back into its parameter.
                    ApConfigGPNoAHD.UpdateOutputProperties(envMgr, pVal, pgpVal)
                    m_gpUtilities.PackGPValue(pgpVal, pParam)

                    pParam = paramvalues.Element(3)    'out_sink_raster
                    pgpVal = m_gpUtilities.UnpackGPValue(pParam)

                    ApConfigGPNoAHD.UpdateOutputProperties(envMgr, pVal, pgpVal)
                    m_gpUtilities.PackGPValue(pgpVal, pParam)
                End If
            End If

            Validate = msgs

        Catch ex As Exception

            ' Any exception is returned as a single error message.
            Dim errMsgs As IGPMessages
            errMsgs = New GPMessages
            ' Any exception becomes a single error message with code 2 and the exception's message
            ' text.
            errMsgs.AddError(2, ex.Message)
            Validate = errMsgs

        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Try
            Dim pDeliverableApLayers As ApFramework9.ApLayers
            Dim msgs As IGPMessages
            Dim msg As IGPMessage

            ' Passing False for updateValues checks the values as given, without updating them.
            msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim bRefreshparams As Boolean
            ' Any error-level message marks the parameters for revalidation, even when the first
            ' message itself is not an error.
            If msgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bRefreshparams = True
            End If

            msg = msgs.GetMessage(0)
            If msg.IsError Then
                Dim pRawDEM As ESRI.ArcGIS.Geoprocessing.IGPParameter
                Dim pVal, pRawDEMValue As ESRI.ArcGIS.Geodatabase.IGPValue
                Dim pApp As ApFramework9.ApLayer
                Dim apPath As String

                pRawDEM = paramvalues.Element(0)
                pRawDEMValue = m_gpUtilities.UnpackGPValue(pRawDEM)
                pApp = ApConfigGPNoAHD.GetApLayer( _
                                                    m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                    "RawDEM", apPath, True)
                ' Execute repeats the raw DEM fallback from Validate: on a first-message error,
                ' parameter 0 is replaced with the configured RawDEM value.
                pVal = ApConfigGPNoAHD.GPValueFromApLayer(apPath, pApp, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pVal, pRawDEM)
                bRefreshparams = True

            End If

            If bRefreshparams Then
                msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' After revalidation the flag is reused: only an error in the first message stops the
            ' run, with a fixed error text.
            bRefreshparams = False
            msg = msgs.GetMessage(0)
            If msg.IsError Then
                message.AddError(2, "in_raw_dem not defined properly.")
                bRefreshparams = True
            End If
            If bRefreshparams Then
                Exit Sub
            End If
            '..end validate

            'Do the work here.

            Dim pRawDEM0, pOutAPFDEM, pScratchFolder, pOutFolder As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pRawDEMVal, pPArea, pOutAPFDEMVal, pOutFolderVal As ESRI.ArcGIS.Geodatabase.IGPValue

            pRawDEM0 = paramvalues.Element(0)
            pRawDEMVal = m_gpUtilities.UnpackGPValue(pRawDEM0)

            ' The same variable is reused to unpack index 1, the minimum drainage area.
            pRawDEM0 = paramvalues.Element(1)
            pPArea = m_gpUtilities.UnpackGPValue(pRawDEM0)

            pOutAPFDEM = paramvalues.Element(2)
            pOutAPFDEMVal = m_gpUtilities.UnpackGPValue(pOutAPFDEM)

            ' Index 3 is out_sink_raster, the second output.
            pOutFolder = paramvalues.Element(3)
            pOutFolderVal = m_gpUtilities.UnpackGPValue(pOutFolder)

            ' ** ArcGIS classes **

            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            ' Repeats the configuration load from ParameterInfo so Execute uses the manager of the
            ' map that is current at run time.
            If m_apProgMgr Is Nothing Then
                Me.m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)


            Else
                m_ahProjName = Me.m_apProgMgr.pUtils.GetMapElementName(Me.m_apProgMgr.pMxDoc, Me.m_apProgMgr.pMap.Name, Me.m_apProgMgr.pMap)

            End If

            ' Maps each layer tag to the value the user supplied; GetApLayersByGPValueCollection
            ' uses it to match the three deliverable layers created below.
            Dim htResults As New Hashtable

            pDeliverableApLayers = New ApFramework9.ApLayers

            Dim pApLayerPre As ApFramework9.ApLayer
            ' The raw DEM is created with True as the second argument, unlike the two outputs.
            pApLayerPre = pDeliverableApLayers.Create("RawDEM", True)
            pDeliverableApLayers.Add(pApLayerPre, pApLayerPre.TagName)
            htResults.Add(pApLayerPre.TagName, pRawDEMVal)

            Dim ApLayer As ApFramework9.ApLayer

            ApLayer = pDeliverableApLayers.Create("PreFillDEM")
            pDeliverableApLayers.Add(ApLayer, ApLayer.TagName)
            htResults.Add(ApLayer.TagName, pOutAPFDEMVal)

            ApLayer = pDeliverableApLayers.Create("Sink")
            pDeliverableApLayers.Add(ApLayer, ApLayer.TagName)
            htResults.Add(ApLayer.TagName, pOutFolderVal)

            Dim pExistinglayers As ApFramework9.ApLayers
            Dim outMessage As String

            ' A non-empty outMessage from resolving the layers stops the run before any
            ' processing.
            pExistinglayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pDeliverableApLayers, htResults, outMessage, Nothing)

            If (outMessage <> "") Then
                message.AddError(2, outMessage)
                Exit Sub
            End If

            '** SinkPreScreen
            Dim myThreshArea As Double
            ' Empty text gives a threshold of 0; otherwise the text is converted, so "250" becomes
            ' 250.0. Text that cannot be converted throws and is reported by the catch block.
            If (pPArea.GetAsText() <> "") Then
                myThreshArea = CType(pPArea.GetAsText(), Double)
            Else
                myThreshArea = 0
            End If

            ' SinkPreScreen gets the resolved layers and the threshold, and reports problems
            ' through outMessage, which is checked right after.
            ESRI.PRIREFEN.ApHydro.ArcHydroOp.SinkPreScreen(pExistinglayers, myThreshArea, 0, trackcancel, message, outMessage)

            If (outMessage <> "") Then
                message.AddError(2, outMessage)
                Exit Sub
            End If

            ' Outputs are added to the map only when the geoprocessing utilities allow it.
            If m_gpUtilities.CanAddToMap Then

                Dim pDEMPath As String
                Dim outDEMgpnewValue As ESRI.ArcGIS.Geodatabase.IGPValue

                Dim pSinkPath As String
                Dim outSinkgpnewValue As ESRI.ArcGIS.Geodatabase.IGPValue

                ApLayer = pExistinglayers.GetApLayerByTagName("PreFillDEM")
                ' The pre-fill DEM's full path comes from its resolved layer rather than from the
                ' parameter value.
                pDEMPath = ApConfigGPNoAHD.GetApLayerFullPath(ApLayer, outMessage)

                outDEMgpnewValue = m_gpUtilities.CreateParameterValue( _
                                                               pDEMPath, _
                                                               New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, _
                                                               esriGPParameterDirection.esriGPParameterDirectionOutput)

                ' The new raster layer value is packed into the output parameter before being
                ' added to the map under the layer's configured name.
                m_gpUtilities.PackGPValue(outDEMgpnewValue, pOutAPFDEM)
                m_gpUtilities.AddToMap(outDEMgpnewValue, ApLayer.Name, False, Nothing)

                ' The parameter text is then set to the same path, so the parameter shows where
                ' the raster was written.
                pOutAPFDEM.Value.SetAsText(pDEMPath)

                ApLayer = pExistinglayers.GetApLayerByTagName("Sink")
                pSinkPath = ApConfigGPNoAHD.GetApLayerFullPath(ApLayer, outMessage)

                outSinkgpnewValue = m_gpUtilities.CreateParameterValue( _
                                                               pSinkPath, _
                                                               New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, _
                                                               esriGPParameterDirection.esriGPParameterDirectionOutput)

                m_gpUtilities.PackGPValue(outSinkgpnewValue, pOutFolder)
                ' The sink raster follows the same pack, add and set-text steps as the pre-fill
                ' DEM.
                m_gpUtilities.AddToMap(outSinkgpnewValue, ApLayer.Name, False, Nothing)

                pOutFolder.Value.SetAsText(pSinkPath)

            End If

        Catch ex As Exception

            ' ToString is used here, so the message includes the exception type and stack trace,
            ' unlike Validate, which reports only the message.
            message.AddError(2, ex.ToString)

        Finally

        End Try

    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get

            Dim pGPFuncFact As IGPFunctionFactory
            pGPFuncFact = New AHGPFunctionFactory
            ' A new factory is built on each call and asked for the function named
            ' "SinkPrescreen", the same string returned by Name.
            FullName = pGPFuncFact.GetFunctionName("SinkPrescreen")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' CInt converts the stored Long to the Integer the interface requires.
            HelpContext = CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Reports the tool as licensed on every call.
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing provides no custom dialog class.
            Return Nothing
        End Get
    End Property


End Class
