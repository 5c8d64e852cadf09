' Defines a geoprocessing tool that traces a hydro network from an outlet point and hands the work
' to ArcHydroOp.doStreamstatsNHDTrace. ParameterInfo builds four parameters (watershed features,
' watershed point features, network name, trace type) and records each one's position in index
' fields. Validate caches that list in m_parameters, so it must run before Execute, which
' validates against the cache and reads values by those indices. Execute swaps an invalid layer
' value for the layer configured under the same tag, then validates again. It then resolves the
' layers with their required fields and takes the first point feature as the outlet for the trace.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.EditorExt
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun


''' <summary>
''' The ComClass attribute carries the class, interface and event GUIDs. ClassInterfaceType.None
''' keeps .NET from generating a class interface, so COM clients see only the implemented
''' interfaces.
''' </summary>
<Guid("d67ea0a2-9383-40df-b008-072c99bcbf4c"), _
 ComClass("d67ea0a2-9383-40df-b008-072c99bcbf4c", "24d86936-f3d5-4891-82f8-9d40d459c55e", "41edca4e-7492-479f-b774-41e050d34b4a"), _
 ClassInterface(ClassInterfaceType.None)> _
Public Class AHTraceFromOutlet
    Implements IGPFunction2
    ''' <summary>
    ''' Created lazily in ParameterInfo. Validate and Execute call it without a Nothing check, so
    ''' ParameterInfo has to have run first.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Either found attached to the open map or loaded from ArcHydroTools.xml. It is refreshed in
    ''' both ParameterInfo and Execute.
    ''' </summary>
    Dim m_apProgMgr As ApProgworkMgr
    Dim m_configNodeName As String
    Dim m_ahdName As String
    ''' <summary>
    ''' Set only when a manager is found in the map; otherwise it keeps its earlier value, which is
    ''' Nothing on a new instance.
    ''' </summary>
    Dim m_ahProjName As String
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
    ''' <summary>
    ''' Parameter definitions cached by the first Validate call. Execute passes them to
    ''' InternalValidate, so Validate must run first.
    ''' </summary>
    Private m_parameters As IArray

#Region "Singleton methods"
    Public Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
    End Sub


#End Region

#Region "IGPFunction2 Members"
    Private m_metaDataFile As String = "TraceFromOutlet_archydro.xml"
    ''' <summary>
    ''' Positions of each parameter in the array that ParameterInfo builds. Execute reads
    ''' paramvalues and validation messages by these positions.
    ''' </summary>
    Private m_globalwatershedindex As Integer
    Private m_globalwatershedpointIndex As Integer
    Private m_hydroNetworkNameIndex As Integer
    Private m_tracetypeIndex As Integer
    Private m_helpContextID As Long = 60090001

    ''' <summary>
    ''' Must match the key that FullName passes to the function factory.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return "TraceFromOutlet"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            Return "Trace from Outlet"
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing gives the standard tool dialog.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As UID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds a new parameter array on every call. On any exception the error is logged and the
    ''' property returns Nothing, because the return value is never assigned.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray
        Get

            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                '0. initilize the m_apprgmgr, m_configNodeName and m_ahProjName

                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' With no manager in the map, one is loaded from ArcHydroTools.xml in the
                ' application folder, and LoadXml's return becomes the configuration node name.
                If m_apProgMgr Is Nothing Then

                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Else
                    ' The project name comes from the map's element name in the map document.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

                End If

                'first, initilize the apLayers and gpParmeters.
                Dim gpParameters As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim inGPparam As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim outGPparam As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim pApLayer As ApLayer
                Dim errStr As String

                'In_global_watershed_features
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                "GlobalWatershed", errStr, True, ApLayer.ApLayerType.Unknown, _
                                                esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
                ' The default value is the layer configured for the "GlobalWatershed" tag. errStr
                ' from the lookup is not checked here.
                inGPparam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, _
                                                                 "in_globalwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                esriGPParameterType.esriGPParameterTypeRequired, 0)
                gpParameters.Add(inGPparam)
                ' This number must equal the parameter's position given by the order of the Add
                ' calls. Reordering the Adds without updating it would make Execute read the wrong
                ' values.
                m_globalwatershedindex = 0

                'In_Global_watershed_point_features
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                "GlobalWatershedPoint", errStr, True, ApLayer.ApLayerType.Unknown, _
                                                esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
                inGPparam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, _
                                                                 "in_globalwatershedpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                esriGPParameterType.esriGPParameterTypeRequired, 0)
                gpParameters.Add(inGPparam)
                m_globalwatershedpointIndex = 1

                'Hydro_Network_name  parameters
                inGPparam = ApConfigGP.GetGPParameterString("ArcHydro", "network_name", _
                                                            "Network Name", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            esriGPParameterType.esriGPParameterTypeRequired)
                gpParameters.Add(inGPparam)
                m_hydroNetworkNameIndex = 2

                'TraceType
                inGPparam = ApConfigGP.GetGPParameterLong(1, -1, "trace_type", _
                                                            "Trace Type", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                            esriGPParameterType.esriGPParameterTypeRequired, True, 0)
                gpParameters.Add(inGPparam)
                m_tracetypeIndex = 3

                ' Assigning to the property name sets the value the Get returns.
                ParameterInfo = gpParameters

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forcing a collection and waiting for finalizers releases COM wrappers created
                ' during the build.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                             ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Try
            ' Built once; later calls reuse the same definitions.
            If (m_parameters Is Nothing) Then m_parameters = Me.ParameterInfo
            If (updateValues = True) Then Me.UpdateParameters(paramvalues, envMgr)
            ' Checks the values against the cached definitions, with updateValues passed through.
            Dim pGPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Me.UpdateMessages(paramvalues, envMgr, pGPMessages)
            ' If anything above throws, the error is logged and Validate returns Nothing.
            Validate = pGPMessages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

        End Try
    End Function

    ''' <summary>
    ''' Validates, repairs bad layer inputs from configuration, resolves the layers, and runs the
    ''' trace. Every failure is reported through message rather than thrown.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
                       ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
        'trace from outlet
        Dim pGeometricNetwork As IGeometricNetwork = Nothing
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pNetworkAnalysisExt As INetworkAnalysisExt = Nothing
        Dim pNetworkCollection As INetworkCollection = Nothing
        Dim uInstance As UID = New UIDClass() 'Instance ID of the Geometric Network (geometric network uid)
        Dim sRef As ISpatialReference = Nothing
        'trace from outlet.
        'first, validate and get the layers.
        Dim pMessages As IGPMessages
        Dim pApLayer As ApLayer
        Dim sErrString As String
        Dim pApFields As ApFields
        Dim pApField As ApField

        ' Used twice: first it marks that validation must be repeated, then (after the reset
        ' below) that a fatal input error was found.
        Dim trustNo As Boolean = False
        Dim pGPMessage As IGPMessage
        'Network name parameter.
        Dim network_name As String
        Try
            pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' An error anywhere in validation forces a second validation, even if neither layer
            ' parameter is the one at fault.
            If pMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                trustNo = True
            End If
            ' Looked up again because the map may have changed since ParameterInfo ran.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then

                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

            End If
            ' The message list holds one entry per parameter, in parameter order, so a parameter's
            ' index selects its message.
            pGPMessage = pMessages.GetMessage(m_globalwatershedindex)
            Dim gpParam As IGPParameter
            Dim gpvParam As IGPValue
            Dim gpvTemp As IGPValue
            ' An invalid watershed value is replaced by the layer configured for "GlobalWatershed"
            ' and packed back into the same parameter.
            If pGPMessage.IsError Then 'try the generic name.
                gpParam = paramvalues.Element(m_globalwatershedindex)
                gpvParam = m_gpUtilities.UnpackGPValue(gpParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", sErrString, True, _
                                                 ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
                gpvTemp = ApConfigGP.GPValueFromApLayer(sErrString, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpvTemp, gpParam)
                trustNo = True

            End If
            'same for global watershed point.
            pGPMessage = pMessages.GetMessage(m_globalwatershedpointIndex)
            If pGPMessage.IsError Then
                gpParam = paramvalues.Element(m_globalwatershedpointIndex)
                gpvParam = m_gpUtilities.UnpackGPValue(gpParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershedPoint", sErrString, True, _
                                                 ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
                gpvTemp = ApConfigGP.GPValueFromApLayer(sErrString, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpvTemp, gpParam)
                trustNo = True
            End If
            ' Validating again makes the messages reflect the substituted values before they are
            ' checked below.
            If trustNo Then
                pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            trustNo = False
            'now ready for getting the sub layers.
            pGPMessage = pMessages.GetMessage(m_globalwatershedindex)
            If pGPMessage.IsError Then
                message.AddError(2, "in_globalwatershed_features not defined properly.")
                trustNo = True
            End If
            ' Index 1 is the watershed point parameter, the same position as
            ' m_globalwatershedpointIndex.
            pGPMessage = pMessages.GetMessage(1)
            If pGPMessage.IsError Then
                message.AddError(2, "in_globalwatershedpoint_features not defined properly.")
                trustNo = True
            End If

            ' Both checks run before the exit, so the user sees every bad input at once.
            If trustNo Then Exit Sub
            Dim gpvGlobalWatershed, gpvGlobalWatershedPoint As IGPValue
            gpParam = paramvalues.Element(m_globalwatershedindex)
            gpvGlobalWatershed = m_gpUtilities.UnpackGPValue(gpParam)
            gpParam = paramvalues.Element(m_globalwatershedpointIndex)
            gpvGlobalWatershedPoint = m_gpUtilities.UnpackGPValue(gpParam)
            Dim gpvHydroNetworkName, gpvTraceType As IGPValue
            gpParam = paramvalues.Element(Me.m_hydroNetworkNameIndex)
            gpvHydroNetworkName = m_gpUtilities.UnpackGPValue(gpParam)
            gpParam = paramvalues.Element(Me.m_tracetypeIndex)
            gpvTraceType = m_gpUtilities.UnpackGPValue(gpParam)

            'with these two gp values in hand.
            'deal with the point first.
            Dim listNames As New Hashtable
            ' Describes the layers the trace needs. Each must have HYDROID; the point layer's
            ' DRAINID is accepted whether or not it exists.
            Dim pApLayers As ApLayers = New ApLayers
            pApLayer = pApLayers.Create("GlobalWatershed", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.Yes)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            ' Maps each tag to the value the user gave, so the helper can resolve each layer from
            ' its parameter.
            listNames.Add(pApLayer.TagName, gpvGlobalWatershed)


            pApLayer = pApLayers.Create("GlobalWatershedPoint", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.Yes)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.DontCare)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            listNames.Add(pApLayer.TagName, gpvGlobalWatershedPoint)
            Dim errString As String
            Dim apLayers2 As ApLayers
            ' sRef is released in Finally whenever it is not Nothing.
            apLayers2 = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, listNames, errString, sRef, "", False)

            ' An unset errString equals "" in a Visual Basic string comparison, so a Nothing
            ' result passes as success.
            If errString <> "" Then
                message.AddError(2, errString)
                Exit Sub
            End If
            ' The trace starts at the outlet point (the first feature of the outlet point input), in the focus map, on
            ' the network named (the trace reads its name as NetworkName, under the tool's configuration node).
            m_gpUtilities.DecodeFeatureLayer(gpvGlobalWatershedPoint, pFeatureClass, Nothing)
            Dim aMap As IMap = m_apProgMgr.pMap
            ' A Nothing filter returns every feature, and the first one is the outlet. On an empty
            ' class NextFeature yields Nothing, and the resulting exception is reported by the
            ' Catch. The shape must be a point for the cast to work.
            Dim pOutletPoint As IPoint = CType(pFeatureClass.Search(Nothing, False).NextFeature.ShapeCopy, IPoint)
            Dim outletList As New Hashtable
            ' The network name reaches the trace under the "NetworkName" key.
            outletList("NetworkName") = gpvHydroNetworkName.GetAsText()
            ' Sets the shared configuration node in ApHydro so the trace reads the same
            ' configuration as this tool.
            ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName = m_configNodeName
            ' runMiniSwitch and minimiSize are both passed as zero.
            Dim runMiniSwitch = 0
            Dim minimiSize As Integer
            'do trace from outlets.
            ArcHydroOp.doStreamstatsNHDTrace(pOutletPoint, aMap, network_name, minimiSize, outletList, _
                                             "", "", Nothing, runMiniSwitch, trackcancel, message, errString)
            ' errString is checked again because the trace reports its failures through it.
            If errString <> "" Then
                message.AddError(2, errString)
                Exit Sub
            End If
        Catch ex As Exception
            ' Exceptions become error messages on the tool instead of propagating to the caller.
            message.AddError(2, ex.ToString())
        Finally
            ' Each COM reference is released only if it was set, and then cleared.
            If sRef IsNot Nothing Then
                Marshal.ReleaseComObject(sRef)
                sRef = Nothing
            End If
            If pNetworkAnalysisExt IsNot Nothing Then
                Marshal.ReleaseComObject(pNetworkAnalysisExt)
                pNetworkAnalysisExt = Nothing
            End If
            If pGeometricNetwork IsNot Nothing Then
                Marshal.ReleaseComObject(pGeometricNetwork)
                pGeometricNetwork = Nothing
            End If
            If pNetworkCollection IsNot Nothing Then
                Marshal.ReleaseComObject(pNetworkCollection)
                pNetworkCollection = Nothing
            End If
            If pFeatureClass IsNot Nothing Then
                Marshal.ReleaseComObject(pFeatureClass)
                pFeatureClass = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Looks up the function name through the toolbox factory, using the same key as Name.
    ''' </summary>
    Public ReadOnly Property FullName() As IName
        Get
            'This method will be used by Command Line. This Method will show n ArcCatalog context 
            'menu.

            Dim pFactoryName As IGPFunctionFactory = New AHGPFunctionFactory
            Return pFactoryName.GetFunctionName("TraceFromOutlet")
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves parameter layers with their default rendering.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object
        'Called whenever a parameter is added to the ArcMap table of contents

        Return Nothing

    End Function

    Public ReadOnly Property HelpContext() As Integer
        Get
            'Return the ID of the item in the help file you want to appear for ?/What's This help
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String
        Get
            'Return the name of the help file
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' No license check; the tool always reports itself licensed.
    ''' </summary>
    Public Function IsLicensed() As Boolean
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As UID Implements IGPFunction2.DialogCLSID
        Get

        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements IGPFunction2.DisplayName
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, _
                        ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute

    End Sub

    Public ReadOnly Property FullName1() As IName Implements IGPFunction2.FullName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer

    End Function

    Public ReadOnly Property HelpContext1() As Integer Implements IGPFunction2.HelpContext
        Get

        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements IGPFunction2.HelpFile
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements IGPFunction2.IsLicensed

    End Function

    Public ReadOnly Property MetadataFile1() As String Implements IGPFunction2.MetadataFile
        Get

        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements IGPFunction2.Name
        Get

        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As IArray Implements IGPFunction2.ParameterInfo
        Get

        End Get
    End Property

    ''' <summary>
    ''' Casts the message collection to a single message and returns early if it is an error; no
    ''' other messages are changed. An exception, such as a failed cast, is logged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, _
                              ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            Dim pGPMessage As IGPMessage = CType(Messages, IGPMessage)
            If pGPMessage.IsError Then
                Exit Sub
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves parameter values unchanged; any exception is only logged.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                              ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate

    End Function

#End Region

End Class
