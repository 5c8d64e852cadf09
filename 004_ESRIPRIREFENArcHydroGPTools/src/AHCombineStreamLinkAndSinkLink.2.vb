' Wraps an Arc Hydro operation as a geoprocessing tool that combines a stream link raster and a
' sink link raster into one link grid raster. ParameterInfo builds three parameters in a fixed
' order (stream link input, sink link input, link grid output), using defaults from the Arc Hydro
' layer configuration. Validate and Execute both run internal validation; when either input fails,
' they refill it from the configured default layer and validate again. Execute then pairs each
' parameter value with a tagged ApLayer, resolves those layers, and runs
' ArcHydroOp.CombineStreamLinkAndSinkLink. Execute reads m_gpUtilities, m_parameters and the
' manager fields that earlier ParameterInfo and Validate calls leave behind.
Imports System
Imports System.Collections
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils.Operations
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun

Imports ApFramework9

''' <summary>
''' The ComClass GUIDs are the COM class, interface and event identifiers, and the ProgId is the
''' name under which the class is registered for COM creation.
''' </summary>
<ComClass("1736d3fa-bc57-4a59-bc7c-4d256b2825b7", "914c7e3f-af3c-488f-8d47-912aa35078d2", "be4feb40-b047-40f1-b960-cd3d13d1ed13"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHCombineStreamLinkAndSinkLink")> _
Public Class AHCombineStreamLinkAndSinkLink
    Implements IGPFunction

#Region "GPToolBox Helper Library"
    ''' <summary>
    ''' Metadata document name returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "CombineStreamLinkAndSinkLink_archydro.xml"
    Private m_parameters As IArray 'This array holds parameter objects defined in ParameterInfo
    ''' <summary>
    ''' Help topic identifier handed out through HelpContext, together with the help file named in
    ''' HelpFile.
    ''' </summary>
    Private m_helpContextID As Long = 60030017
    ''' <summary>
    ''' Arc Hydro program manager shared by ParameterInfo, Validate and Execute. It is taken from
    ''' the current map when one is attached there; otherwise it is created by loading
    ''' ArcHydroTools.xml.
    ''' </summary>
    Dim m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Configuration node passed to every ApConfigGPNoAHD lookup. When no manager is found in the
    ''' map, it is set from the result of LoadXml.
    ''' </summary>
    Dim m_configNodeName As String
    ''' <summary>
    ''' Project name read from the map element. It is assigned only when a manager already exists in
    ''' the map.
    ''' </summary>
    Dim m_ahProjName As String
    ''' <summary>
    ''' Full path of the configuration file, built from the application path when a new manager has
    ''' to load it.
    ''' </summary>
    Private m_ahdName As String
#End Region

#Region "GeoProcessor vars"
    ''' <summary>
    ''' Created on the first ParameterInfo call; Validate and Execute both depend on it already
    ''' existing.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
#End Region

    ''' <summary>
    ''' This string is the same one FullName passes to the function factory, so the two must stay
    ''' equal.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Name = "CombineStreamLinkAndSinkLink"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Combine Stream Link and Sink Link"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The function name object comes from the tool's own factory, looked up by the tool
            ' name.
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            FullName = factory.GetFunctionName("CombineStreamLinkAndSinkLink")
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
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' The tool reports itself as licensed unconditionally.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' No custom dialog class is supplied for the tool.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get

            ' Any exception makes the property return Nothing. The Finally block forces a
            ' collection and waits for finalizers so that wrappers around COM objects created here
            ' get released.
            Try
                ' prepare parameters
                If m_gpUtilities Is Nothing Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

                ' Resolve the manager and project first, because every layer lookup below needs
                ' the manager, the node name and the project name.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim outputParameters As ESRI.ArcGIS.esriSystem.IArray
                Dim pApLayer As ApFramework9.ApLayer
                Dim strDataElement As String

                outputParameters = New ESRI.ArcGIS.esriSystem.ArrayClass

                ' strDataElement is reused by all three lookups. The two inputs are built with an
                ' empty data element; only the LinkGrid output passes the value returned by its
                ' lookup.
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", strDataElement, True)
                ' Parameters are added in the order stream link, sink link, link grid, which makes
                ' them indexes 0, 1 and 2. Validate and Execute read paramvalues and validation
                ' messages by those indexes.
                Dim env As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_streamlink_raster", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                outputParameters.Add(env)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink", strDataElement, True)
                env = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_sinklink_raster", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                outputParameters.Add(env)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LinkGrid", strDataElement, True)
                ' The output parameter is built from the configured LinkGrid layer, so a default
                ' output location is offered when the tool opens.
                Dim pEnv As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit = ApConfigGPNoAHD.GetGPParameterFromApLayer(strDataElement, pApLayer, "out_link_raster", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                outputParameters.Add(pEnv)

                ParameterInfo = outputParameters
            Catch ex As Exception
                ParameterInfo = Nothing
            Finally
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' The parameter definitions are built once and cached for later validations, and
            ' Execute reads the same cache.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            Dim pGPMessages As IGPMessages
            Dim pGPMessage As IGPMessage
            Dim updateParameters As Boolean

            ' Messages 0 and 1 are read below as the status of the first and second parameters, in
            ' the order ParameterInfo added them.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Dim pGPParam As IGPParameter
            Dim pInGPValue, pOutGPValue As IGPValue
            Dim strDataElement As String

            ' An invalid stream link input, for example one left empty, is replaced by the
            ' configured StreamLink layer before the user sees an error.
            pGPMessage = pGPMessages.GetMessage(0)
            If pGPMessage.IsError Then
                pGPParam = paramvalues.Element(0)
                pInGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                Dim pApLayer As ApFramework9.ApLayer
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", strDataElement, True)
                pOutGPValue = ApConfigGPNoAHD.GPValueFromApLayer(strDataElement, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pOutGPValue, pGPParam)
                updateParameters = True
            End If

            ' The same substitution for the sink link input, using the configured SinkLink layer.
            pGPMessage = pGPMessages.GetMessage(1)
            If pGPMessage.IsError Then
                pGPParam = paramvalues.Element(1)
                pInGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                Dim pApLayer As ApFramework9.ApLayer
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink", strDataElement, True)
                pOutGPValue = ApConfigGPNoAHD.GPValueFromApLayer(strDataElement, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pOutGPValue, pGPParam)
                updateParameters = True
            End If

            ' Validate again so the returned messages describe the substituted values instead of
            ' the original errors.
            If updateParameters = True Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' The output is adjusted only when nothing is at error severity and both the stream
            ' link input and the output hold values. UpdateOutputProperties then takes settings
            ' from the input and the environment, and the result is packed back into parameter 2.
            If pGPMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim pInValue, pOutValue As IGPValue
                Dim pParam As IGPParameter
                pParam = paramvalues.Element(0)
                pInValue = m_gpUtilities.UnpackGPValue(pParam)
                If Not pInValue.IsEmpty Then
                    pParam = paramvalues.Element(2)
                    pOutValue = m_gpUtilities.UnpackGPValue(pParam)
                    If Not pOutValue.IsEmpty Then
                        ApConfigGPNoAHD.UpdateOutputProperties(envMgr, pInValue, pOutValue)
                        m_gpUtilities.PackGPValue(pOutValue, pParam)
                    End If
                End If
            End If

            Validate = pGPMessages
        Catch ex As Exception
            ' On an exception the framework gets an error message describing it.
            Dim pErrMessages As IGPMessages = New GPMessagesClass
            ' Returning a fresh message set with error code 2 turns the exception into a
            ' validation error rather than letting it escape.
            pErrMessages.AddError(2, ex.Message)
            Validate = pErrMessages
        End Try

    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            ' Execute validates without updating values, so parameters are only checked, except
            ' for the explicit substitutions below.
            Dim pGPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim updateParameters As Boolean = False

            ' An error on any parameter, including the output, already forces the second
            ' validation pass further down.
            If pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                updateParameters = True
            End If

            'get layers
            Dim pGPParam As IGPParameter
            Dim pInGPValue, pOutGPValue As IGPValue
            Dim pApLayer As ApLayer


            Dim pGPMessage As IGPMessage
            ' Repeats the default-layer substitution from Validate, so a run started without
            ' validation still gets the configured inputs.
            pGPMessage = pGPMessages.GetMessage(0)
            If pGPMessage.IsError Then
                pGPParam = paramvalues.Element(0)
                pInGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                Dim strDataElement As String
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", strDataElement, True)
                pOutGPValue = ApConfigGPNoAHD.GPValueFromApLayer(strDataElement, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pOutGPValue, pGPParam)
                updateParameters = True
            End If

            pGPMessage = pGPMessages.GetMessage(1)
            If pGPMessage.IsError Then
                pGPParam = paramvalues.Element(1)
                pInGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                Dim strDataElement As String
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink", strDataElement, True)
                pOutGPValue = ApConfigGPNoAHD.GPValueFromApLayer(strDataElement, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pOutGPValue, pGPParam)
                updateParameters = True
            End If

            If updateParameters = True Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reused from here on to mean "abort". Both inputs are checked first so
            ' that both error messages can be reported in one run.
            updateParameters = False

            pGPMessage = pGPMessages.GetMessage(0)
            If pGPMessage.IsError Then
                message.AddError(2, "in_streamlink_raster not defined properly.")
                updateParameters = True
            End If

            pGPMessage = pGPMessages.GetMessage(1)
            If pGPMessage.IsError Then
                message.AddError(2, "in_sinklink_raster not defined properly.")
                updateParameters = True
            End If

            If updateParameters = True Then
                Exit Sub
            End If

            'get pathnames

            Dim pInGPValueStreamLink, pInGPValueSinkLink As IGPValue
            ' Input values are unpacked only after both inputs have passed validation.
            pGPParam = paramvalues.Element(0)
            pInGPValueStreamLink = m_gpUtilities.UnpackGPValue(pGPParam)

            pGPParam = paramvalues.Element(1)
            pInGPValueSinkLink = m_gpUtilities.UnpackGPValue(pGPParam)

            'next output parameter

            Dim pOutParam As IGPParameter
            Dim pOutGPValueLinkGrid As IGPValue
            pOutParam = paramvalues.Element(2)
            pOutGPValueLinkGrid = m_gpUtilities.UnpackGPValue(pOutParam)

            ' The manager lookup repeats the logic in ParameterInfo so that Execute works with the
            ' manager currently attached to the map.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgWorkMgr
                m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim aLayers As ApFramework9.ApLayers
            Dim hsGPValue As Hashtable
            Dim pAccFields As ApFields

            ' The ApLayers collection and the hashtable are both keyed by each layer's TagName.
            ' That shared key is how GetApLayersByGPValueCollection pairs every configured layer
            ' with its parameter value.
            hsGPValue = New Hashtable
            aLayers = New ApFramework9.ApLayers

            With aLayers
                ' add layer, StreamLink
                pApLayer = .Create("StreamLink", True)
                .Add(pApLayer, pApLayer.TagName)
                hsGPValue.Add(pApLayer.TagName, pInGPValueStreamLink)

                ' add layer, SinkLink
                pApLayer = .Create("SinkLink", True)
                .Add(pApLayer, pApLayer.TagName)
                hsGPValue.Add(pApLayer.TagName, pInGPValueSinkLink)

                ' add layer, LinkGrid
                pApLayer = .Create("LinkGrid", False)
                ' The LinkGrid layer is created with the opposite flag from the two inputs,
                ' matching its role as the output layer.
                pAccFields = pApLayer.Fields
                .Add(pApLayer, pApLayer.TagName)
                hsGPValue.Add(pApLayer.TagName, pOutGPValueLinkGrid)
            End With

            'get updated Apdatalayers  that will be used in function
            Dim pApLayers As ApLayers
            Dim strErr As String
            ' Any text left in strErr is reported as an error and stops the tool before the
            ' operation runs.
            pApLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, aLayers, hsGPValue, strErr, Nothing)
            If strErr <> "" Then
                message.AddError(2, strErr)
                Exit Sub
            End If

            'Calling CombineStreamLinkAndSinkLink function
            ESRI.PRIREFEN.ApHydro.ArcHydroOp.CombineStreamLinkAndSinkLink(pApLayers, m_apProgMgr.iProgDebug, trackcancel, message, strErr)
            If strErr <> "" Then
                message.AddError(2, strErr)
                Exit Sub
            End If

            ' When the output may be added to the map, the output parameter is rebuilt as a raster
            ' layer value from the LinkGrid layer's resolved full path. That value is added to the
            ' map under the layer's name, and the parameter text is set to the same path.
            If m_gpUtilities.CanAddToMap Then
                Dim strPath As String
                Dim strPathInfo As String
                pApLayer = pApLayers.GetApLayerByTagName("LinkGrid")
                strPath = ApConfigGPNoAHD.GetApLayerFullPath(pApLayer, strPathInfo)
                pOutGPValueLinkGrid = m_gpUtilities.CreateParameterValue(strPath, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pOutGPValueLinkGrid, pOutParam)
                m_gpUtilities.AddToMap(pOutGPValueLinkGrid, pApLayer.Name, False, Nothing)
                pOutParam.Value.SetAsText(strPath)
            End If

            Exit Sub
        Catch ex As Exception
            ' Unlike Validate, Execute reports the full exception text, including the stack trace,
            ' rather than only the message.
            message.AddError(2, ex.ToString)
            Exit Sub
        Finally

        End Try
    End Sub

End Class
