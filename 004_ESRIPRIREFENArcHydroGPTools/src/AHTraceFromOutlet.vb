' Runs a network trace upstream or downstream from an outlet point as an Arc Hydro geoprocessing
' tool. ParameterInfo defines four inputs: watershed features, outlet point features, network name
' and trace type. It records their positions in index fields that Execute later reads. Validate
' caches those definitions in m_parameters and relies on the m_gpUtilities instance that
' ParameterInfo creates, so one of them must run before Execute. Execute revalidates the inputs
' and fills either layer input that fails from the Arc Hydro configuration. It then checks the
' required fields and passes the first outlet point to ArcHydroOp.doStreamstatsNHDTrace. Every
' failure is reported as an error message, and only ParameterInfo rethrows.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ArcGISCommon
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydroGP
Imports ESRI.PRIREFEN.ArcGISCommun
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.EditorExt
Imports System.Collections
Imports ESRI.ArcGIS.ArcHydro.GPTools
Imports ESRI.ArcGIS.SpatialAnalyst

''' <summary>
''' The ComClass attribute registers the class for COM under the three GUID constants below, which
''' is how the geoprocessing framework creates it as an IGPFunction2 tool.
''' </summary>
<ComClass(AHTraceFromOutlet.ClassId, AHTraceFromOutlet.InterfaceId, AHTraceFromOutlet.EventsId)> _
Public Class AHTraceFromOutlet
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "COM GUIDs"
    ''' <summary>
    ''' These identifiers are consumed only by the ComClass attribute; changing them changes the
    ''' tool's COM registration.
    ''' </summary>
    Public Const ClassId As String = "d67ea0a2-9383-40df-b008-072c99bcbf4c"
    Public Const InterfaceId As String = "24d86936-f3d5-4891-82f8-9d40d459c55e"
    Public Const EventsId As String = "41edca4e-7492-479f-b774-41e050d34b4a"
#End Region

#Region "Class constructor"
    ''' <summary>
    ''' COM creation needs a public parameterless constructor; all state is set up lazily in
    ''' ParameterInfo, Validate and Execute.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Geoprocessing Function Implementation"
    ''' <summary>
    ''' The metadata file name that the MetadataFile property returns unchanged.
    ''' </summary>
    Private m_metaDataFile As String = "TraceFromOutlet_archydro.xml"
    Private m_name As String
    Private m_displayName As String
    Private m_toolboxName As String

    Private m_apHydroUID As String

    ''' <summary>
    ''' HelpContext narrows this value with CInt; it lies within the Integer range, so the
    ''' conversion cannot overflow.
    ''' </summary>
    Private m_helpContextID As Long = 60090001
    Private m_helpFile As String

    'Declare variables for parameter indexes.

    Private m_globalwatershedindex As Integer
    ''' <summary>
    ''' ParameterInfo sets these positions to 0 for the watershed layer, 1 for the outlet point
    ''' layer and 3 for the trace type, and Execute reads paramvalues at them. Until ParameterInfo
    ''' runs, each of them is 0.
    ''' </summary>
    Private m_globalwatershedpointIndex As Integer
    Private m_tracetypeIndex As Integer

    ''' <summary>
    ''' Set to 2 by ParameterInfo; Execute reads the network name from this position.
    ''' </summary>
    Private m_hydroNetworkNameIndex As Integer
    '
    'Set up the GP tool
    '
    Private m_geoProcessor As IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created on first use inside ParameterInfo; Validate and Execute call it without creating it,
    ''' so it must exist by then.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2

    ''' <summary>
    ''' Refetched from the map on every ParameterInfo and Execute call; when the map has no Arc
    ''' Hydro project, a fresh manager is loaded from ArcHydroTools.xml instead.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Assigned only when a project manager is found in the map; on the fallback path it keeps
    ''' whatever value it held before.
    ''' </summary>
    Private m_ahProjName As String

    Private m_ahdName As String = ""

    ''' <summary>
    ''' Passed into GetProgMgrInMap and then replaced by the node name that LoadXml returns when the
    ''' fallback configuration is loaded.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Cached parameter definitions, filled once on the first Validate call; both Validate and
    ''' Execute validate against them.
    ''' </summary>
    Private m_parameters As IArray
#Region "Properties"

    ' Name
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' The same string is passed to GetFunctionName in FullName, so the two must stay in
            ' step.
            Return "TraceFromOutlet"
        End Get
    End Property

    ' DisplayName
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Trace from Outlet"
        End Get
    End Property

    ' ParameterInfo
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim [paramArray] As IArray

            ' Builds the parameter list fresh on every call, with each layer parameter defaulted
            ' from the layer that the Arc Hydro configuration assigns to its tag.
            Try
                ' Created once and reused by Validate and Execute.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
                End If
                '
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                '
                If m_apProgMgr Is Nothing Then
                    ' With no project in the map, the tool falls back to the configuration file in
                    ' the application folder, and LoadXml supplies the node name used by every
                    ' later lookup.
                    m_apProgMgr = New ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name is derived from the map's element name and keys the layer
                    ' lookups below.
                    Me.m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                ' A new array is built on each call, so the order of the Add calls below fixes the
                ' parameter positions.
                Dim paramArrayUpdated As IArray = New ArrayClass

                '
                Dim gpParam As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim gpParam1 As IGPParameter = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim layerName As String
                Dim globalwatershedLayer As ApLayer
                ' Looks up the point-type layer configured for the GlobalWatershed tag; layerName
                ' is filled by the call and is reused for the next lookup.
                globalwatershedLayer = ApConfigGP.GetApLayer(m_apProgMgr, Me.m_configNodeName,
                                                     m_ahProjName,
                                                     "GlobalWatershed",
                                                     layerName,
                                                     True,
                                                     ApLayer.ApLayerType.Undefined,
                                                     esriGeometryType.esriGeometryPoint,
                                                     ApLayer.ApHas.Undefined,
                                                     ApLayer.ApHas.Undefined,
                                                     Nothing)
                ' Becomes required input parameter 0; Execute relies on this position through
                ' m_globalwatershedindex.
                gpParam = ApConfigGP.GetGPParameterFromApLayer("", globalwatershedLayer, "in_globalwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                paramArrayUpdated.Add(gpParam)
                m_globalwatershedindex = 0

                Dim globalwatershedPointLayer As ApLayer
                globalwatershedPointLayer = ApConfigGP.GetApLayer(m_apProgMgr, Me.m_configNodeName,
                                                     m_ahProjName,
                                                     "GlobalWatershedPoint",
                                                     layerName,
                                                     True,
                                                     ApLayer.ApLayerType.Undefined,
                                                     esriGeometryType.esriGeometryPoint,
                                                     ApLayer.ApHas.Undefined,
                                                     ApLayer.ApHas.Undefined,
                                                     Nothing)
                ' Becomes required input parameter 1, and Execute reads it at index 1.
                gpParam = ApConfigGP.GetGPParameterFromApLayer("", globalwatershedPointLayer, "in_globalwatershedpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                paramArrayUpdated.Add(gpParam)
                Me.m_globalwatershedpointIndex = 1

                ' A required string parameter at position 2 that carries the name of the network
                ' to trace; the string "ArcHydro" is passed as the first argument.
                gpParam = ApConfigGP.GetGPParameterString("ArcHydro", "network_name", "Network Name", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArrayUpdated.Add(gpParam)
                m_hydroNetworkNameIndex = 2

                ' Trace Method
                gpParam = ApConfigGP.GetGPParameterLong(1, -1, "trace_type", "Trace Type", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, True, 0)
                ' A required long parameter at position 3; Execute turns its text into the integer
                ' direction that it hands to the trace.
                paramArrayUpdated.Add(gpParam)
                m_tracetypeIndex = 3

                [paramArray] = paramArrayUpdated

                Return [paramArray]
            Catch ex As Exception
                ' The exception is logged and then rethrown, so the framework sees the failure
                ' instead of receiving a partial parameter list.
                ApConfig.Write2Log(ex.ToString)
                Throw
            Finally
                ' Runs on success and on failure alike, forcing the finalizers of released COM
                ' wrappers to complete before control returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ' Validate
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As System.Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        'Validate the Geoprocessing tool. This method validates each argument's value against the corresponding parameter's data type and domain.
        Try
            ' The definitions are cached on first use; later changes to the configured layers
            ' reach the tool only through a fresh instance.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            '
            If updateValues Then
                ' UpdateParameters runs before the internal validation, as the framework expects.
                UpdateParameters(paramvalues, envMgr)
            End If
            Dim Messages As IGPMessages
            ' Checks each value against the type and domain of its cached definition and collects
            ' one message per parameter.
            Messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, Messages)
            Return Messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' On failure the method returns a new message set that holds a single error, instead
            ' of throwing, so the caller always receives messages.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ' Execute
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        ' pFeatureClass is set by DecodeFeatureLayer and pSpatialReference by
        ' GetApLayersByGPValueCollection; the Finally block releases any of these COM references
        ' that are set.
        Dim pUID As New UID
        Dim pNetworkAnalysisExt As INetworkAnalysisExt
        Dim pGeometricNetwork As IGeometricNetwork
        Dim pNetworkCollection As INetworkCollection
        Dim pFeatureClass As IFeatureClass
        Dim pSpatialReference As ISpatialReference

        '
        Try

            Dim Messages As IGPMessages
            ' Revalidates without updating values, because Execute can be reached with values that
            ' have not passed through Validate.
            Messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim bStop As Boolean
            ' At this point bStop means that some input failed and the messages must be rebuilt
            ' after the layer inputs are filled in.
            If Messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then bStop = True
            '
            ' Get the current ArcHydro Project and the local configuration
            '
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then   ''no AH project defined, use default Georegions ... configuration and create project datasets
                ' The same fallback as in ParameterInfo, so Execute resolves layers against the
                ' same configuration node.
                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pGpParam As IGPParameter

            ' When the watershed input is invalid, it is replaced by the configured
            ' GlobalWatershed layer: GetApLayer fills layerName, GPValueFromApLayer builds a value
            ' from it, and PackGPValue writes that value back into the parameter.
            If Messages.GetMessage(Me.m_globalwatershedindex).IsError Then
                Dim pApLayer As ApLayer
                Dim pGPValue As IGPValue
                Dim layerName As String
                pGpParam = paramvalues.Element(Me.m_globalwatershedindex)
                Me.m_gpUtilities.UnpackGPValue(pGpParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, Me.m_configNodeName,
                                                        Me.m_ahProjName,
                                                        "GlobalWatershed",
                                                        layerName,
                                                        True,
                                                        ApLayer.ApLayerType.Undefined,
                                                        esriGeometryType.esriGeometryPoint,
                                                        ApLayer.ApHas.Undefined,
                                                        ApLayer.ApHas.Undefined,
                                                        Nothing)
                pGPValue = ApConfigGP.GPValueFromApLayer(layerName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                Me.m_gpUtilities.PackGPValue(pGPValue, pGpParam)
                bStop = True
            End If

            ' The same repair for the outlet point input, using the GlobalWatershedPoint
            ' configuration.
            If Messages.GetMessage(Me.m_globalwatershedpointIndex).IsError Then
                Dim pApLayer As ApLayer
                Dim pGPValue As IGPValue
                Dim layerName As String
                pGpParam = paramvalues.Element(Me.m_globalwatershedpointIndex)
                Me.m_gpUtilities.UnpackGPValue(pGpParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, Me.m_configNodeName,
                                                        Me.m_ahProjName,
                                                        "GlobalWatershedPoint",
                                                        layerName,
                                                        True,
                                                        ApLayer.ApLayerType.Undefined,
                                                        esriGeometryType.esriGeometryPoint,
                                                        ApLayer.ApHas.Undefined,
                                                        ApLayer.ApHas.Undefined,
                                                        Nothing)
                pGPValue = ApConfigGP.GPValueFromApLayer(layerName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                Me.m_gpUtilities.PackGPValue(pGPValue, pGpParam)
                bStop = True
            End If


            ' Validation is repeated only when a repair was attempted, so the checks below see the
            ' repaired values.
            If bStop Then Messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ' From here on, bStop means that Execute must abort.
            bStop = False

            If Messages.GetMessage(Me.m_globalwatershedindex).IsError Then
                message.AddError(2, "in_globalwatershed_features not defined properly.")
                bStop = True
            End If
            ' Index 1 is the outlet point input, matching the position that ParameterInfo
            ' assigned.
            If Messages.GetMessage(1).IsError Then
                message.AddError(2, "in_globalwatershedpoint_features not defined properly.")
                bStop = True
            End If
            ' Both errors are added before the method exits, so the user sees every bad input at
            ' once.
            If bStop Then Exit Sub

            Dim pGPValueWatershed As IGPValue
            Dim pGPValueWatershedPoint As IGPValue

            ' Each value is unpacked after any repair, so it reflects either the user's layer or
            ' the configured default.
            pGpParam = paramvalues.Element(Me.m_globalwatershedindex)
            pGPValueWatershed = Me.m_gpUtilities.UnpackGPValue(pGpParam)
            pGpParam = paramvalues.Element(Me.m_globalwatershedpointIndex)
            pGPValueWatershedPoint = Me.m_gpUtilities.UnpackGPValue(pGpParam)

            pGpParam = paramvalues.Element(Me.m_hydroNetworkNameIndex)
            Dim layer_name As IGPValue
            layer_name = Me.m_gpUtilities.UnpackGPValue(pGpParam)


            pGpParam = paramvalues.Element(Me.m_tracetypeIndex)
            Dim traceType As IGPValue
            traceType = Me.m_gpUtilities.UnpackGPValue(pGpParam)

            '
            Dim localDSDic As New Hashtable

            ' Describes the layers the trace needs and their required fields: GlobalWatershed must
            ' have HYDROID by name, and the point layer must have HYDROID and DRAINID. localDSDic
            ' maps each layer's TagName to the input value that supplies it, which gives two
            ' entries here.
            Dim pLayers As New ApFramework.ApLayers

            Dim pLayer As ApLayer
            pLayer = pLayers.Create("GlobalWatershed", True)
            With pLayer.Fields
                Dim pField As ApField
                pField = .Create("HYDROID", ApField.ApFieldMustExist.MustExistByName)
                .Add(pField, pField.TagName)
            End With
            pLayers.Add(pLayer, pLayer.TagName)
            localDSDic.Add(pLayer.TagName, pGPValueWatershed)


            pLayer = pLayers.Create("GlobalWatershedPoint", True)
            With pLayer.Fields
                Dim pField As ApField
                pField = .Create("HYDROID", ApField.ApFieldMustExist.MustExistByName)
                .Add(pField, pField.TagName)

                pField = .Create("DRAINID", ApField.ApFieldMustExist.HasToExist)
                .Add(pField, pField.TagName)
            End With
            pLayers.Add(pLayer, pLayer.TagName)
            localDSDic.Add(pLayer.TagName, pGPValueWatershedPoint)


            Dim strLocalDS As String
            ' Matches the described layers against the given inputs and the configuration. On
            ' failure strLocalDS holds the error text and pSpatialReference receives the spatial
            ' reference; an empty string means that every required field was found.
            ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, Me.m_configNodeName,
                                                        Me.m_ahProjName,
                                                        pLayers, localDSDic, strLocalDS, pSpatialReference, "", False)
            If strLocalDS <> "" Then
                message.AddError(2, strLocalDS)
                Exit Sub
            End If


            '=======================================================

            ' The trace starts at the outlet point (the first feature of the outlet point input), in the focus map, on
            ' the network named (the trace reads its name as NetworkName), in the direction of the trace type; the
            ' layers traced are the network's configured ones.
            m_gpUtilities.DecodeFeatureLayer(pGPValueWatershedPoint, pFeatureClass, Nothing)
            ' Only the first feature is used as the outlet. If the class has no features,
            ' NextFeature returns Nothing, and the resulting exception is reported by the Catch
            ' block.
            Dim pPoint As IPoint = CType(pFeatureClass.Search(Nothing, False).NextFeature.ShapeCopy, IPoint)
            Dim pMap As IMap = m_apProgMgr.pMap
            Dim pLayerName As String = ""
            ' The trace type travels as text and is converted to an integer here; for example, "1"
            ' becomes 1, while non-numeric text throws an exception that ends up as an error
            ' message.
            Dim nDirection As Integer = CInt(traceType.GetAsText)
            Dim localDSDic1 As New Hashtable
            localDSDic1("NetworkName") = layer_name.GetAsText
            ' The trace reads its network's settings under the configuration node of the session (the tool's).
            ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName = m_configNodeName

            ' The trace runs on the focus map with an empty layer name and a zero argument;
            ' strLocalDS, which is empty after the check above, serves as its output for error
            ' text.
            Dim htTrace As Hashtable = ArcHydroOp.doStreamstatsNHDTrace(pPoint, pMap, pLayerName, nDirection, localDSDic1, "", "",
                                              Nothing,
                                              0, trackcancel, message, strLocalDS)

            ' The trace reports failure the same way, through the text left in strLocalDS, or through the message of
            ' its result table (RETURNMSG), which the trace's other callers report.
            If strLocalDS = "" Then strLocalDS = ApConfigBasic.HashtableGetString(htTrace, "RETURNMSG", "")
            ' Any non-empty text from either source stops the tool with an error.
            If strLocalDS <> "" Then
                message.AddError(2, strLocalDS)
                Exit Sub
            End If

        Catch ex As Exception
            ' The whole exception text, including the stack, becomes the error, so no exception
            ' escapes Execute.
            message.AddError(2, ex.ToString)
        Finally
            ' Releases only the references that were actually set; clearing each one afterwards
            ' keeps the wrapper from being used after release.
            If Not pSpatialReference Is Nothing Then
                Marshal.ReleaseComObject(pSpatialReference)
                pSpatialReference = Nothing
            End If
            If Not pNetworkAnalysisExt Is Nothing Then
                Marshal.ReleaseComObject(pNetworkAnalysisExt)
                pNetworkAnalysisExt = Nothing
            End If
            If Not pGeometricNetwork Is Nothing Then
                Marshal.ReleaseComObject(pGeometricNetwork)
                pGeometricNetwork = Nothing
            End If
            If Not pNetworkCollection Is Nothing Then
                Marshal.ReleaseComObject(pNetworkCollection)
                pNetworkCollection = Nothing
            End If
            If Not pFeatureClass Is Nothing Then
                Marshal.ReleaseComObject(pFeatureClass)
                pFeatureClass = Nothing
            End If
        End Try
        '
    End Sub

    ' FullName
    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The name comes from the tool's function factory under the same string that Name
            ' returns.
            Dim gpFuncFactory As IGPFunctionFactory
            gpFuncFactory = New AHGPFunctionFactory
            Return gpFuncFactory.GetFunctionName("TraceFromOutlet")
        End Get
    End Property

    ' GetRenderer
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' Returning Nothing leaves the framework's default rendering in place for every parameter.
        Return Nothing
    End Function

    ' HelpContext
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    ' HelpFile
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            ' A fixed help file name; the help topic inside it is chosen by HelpContext.
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ' IsLicensed
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' No license check is made; the tool always reports itself as licensed.
        Return True
    End Function

    ' MetadataFile
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    'Use dialog helper to substitue CLSID
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Nothing tells the framework to use its standard tool dialog.
            Return Nothing
        End Get
    End Property

    'Use dialog helper to substitue CLSID
    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    ' DisplayName
    Public ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property


    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

    End Sub

    ' FullName
    Public ReadOnly Property FullName1() As IName
        Get

        End Get
    End Property

    ' GetRenderer
    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object

    End Function


    ' HelpContext
    Public ReadOnly Property HelpContext1() As Integer
        Get

        End Get
    End Property

    ' HelpFile
    Public ReadOnly Property HelpFile1() As String
        Get

        End Get
    End Property

    ' IsLicensed
    Public Function IsLicensed1() As Boolean

    End Function

    ' MetadataFile
    Public ReadOnly Property MetadataFile1() As String
        Get

        End Get
    End Property

    ' Name
    Public ReadOnly Property Name1() As String
        Get

        End Get
    End Property

    ' ParameterInfo
    Public ReadOnly Property ParameterInfo1() As IArray
        Get

        End Get
    End Property

    ' UpdateMessages
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        'Modify the messages created by internal validation for the tool as necessary.
        'This method is called after the Validate method and allows you to modify any messages.
        Try
            If Messages.IsError Then
            End If
        Catch ex As Exception
            ' Exceptions here are only logged, so Validate still returns the messages it already
            ' built.
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ' UpdateParameters
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        'Modify the values and other properties of the parameters as necessary.
        'This method is called before internal validation.

    End Sub

    ' Validate
    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As System.Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages

    End Function

#End Region
#End Region
End Class
