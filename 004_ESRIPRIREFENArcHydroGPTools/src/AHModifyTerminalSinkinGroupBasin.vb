' Exposes an ArcHydro "Modify Terminal Sink in Group Basin" operation as an ArcGIS geoprocessing
' tool through IGPFunction2. ParameterInfo builds five required input feature parameters from the
' ArcHydro layer configuration and records each one's position in an index field. Validate builds
' those definitions once, caches them and checks the supplied values against them. Execute reads
' the values back by those indexes, declares the fields each layer must carry, resolves the layers
' and hands them to ArcHydroOp.ModifyTerminalSinkinGroupBasin. ParameterInfo must run before
' Execute, since only it creates m_gpUtilities and assigns the indexes; failures are logged and
' returned as error messages rather than thrown.
Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools

Public Class AHModifyTerminalSinkinGroupBasin
    Implements IGPFunction2

    Private m_geoProcessor As New GeoProcessor
    ''' <summary>
    ''' Created on demand in ParameterInfo; Validate uses it to check values and Execute uses it to
    ''' unpack them.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter definitions built on the first Validate call and reused afterwards; they stay
    ''' Nothing if ParameterInfo failed, so the next Validate tries again.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' xml file contains tool configuration information
    ''' </summary>
    ''' <remarks></remarks>
    Private m_metaDataFile As String = "ModifyTerminalSinkinGroupBasin_archydro.xml"
    ''' <summary>
    ''' Held as Long but narrowed with CInt in HelpContext; the value fits in an Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60080309
    ''' <summary>
    ''' xml file contains ArcHydro workspace
    ''' </summary>
    ''' <remarks></remarks>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager is found in the map; otherwise it keeps its earlier value,
    ''' which is Nothing on first use, and is still passed to the layer lookups.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Replaced on every ParameterInfo and Execute call, either with the manager attached to the
    ''' map or with one freshly loaded from ArcHydroTools.xml.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap before it has been assigned on the first call; it is set only from
    ''' the LoadXml result when no map manager exists.
    ''' </summary>
    Private m_configNodeName As String

    'define parameter index
    Private m_sinkPointIndex As Integer
    ''' <summary>
    ''' Set to 3 by ParameterInfo; Execute reads the HydroEdge value from that slot.
    ''' </summary>
    Private m_hydroEdgeIndex As Integer
    Private m_hydroJunctionIndex As Integer
    Private m_drainConnIndex As Integer
    ''' <summary>
    ''' Set to 0 by ParameterInfo, the position of the group basin parameter.
    ''' </summary>
    Private m_groupBasinIndex As Integer
    ''' <summary>
    ''' Set to 1 by ParameterInfo, the position of the catchment parameter.
    ''' </summary>
    Private m_catchmentIndex As Integer
    Private m_demGridIndex As Integer
    Private m_dbIndex As Integer
    Private m_boundaryDrainageLineIndex As Integer
    ''' <summary>
    ''' Set to 4 by ParameterInfo, the position of the PreferentialLink parameter, which is added
    ''' last.
    ''' </summary>
    Private m_linkIndex As Integer
    Private m_nodeIndex As Integer
    Private m_toleranceIndex As Integer

    ''' <summary>
    ''' Looks up each of five layers by tag in the ArcHydro configuration and turns its settings
    ''' into a required input parameter. The order of the Add calls defines the indexes Execute
    ''' depends on. If anything throws, the error is logged and the property returns Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo

        Get
            Dim pArraytemp As IArray
            Dim temp As String
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                '
                'code to get a copy of progman locally
                '
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' No manager is attached to the current map, so the toolbox configuration is
                ' loaded from the application path and the node name comes from that load.
                If m_apProgMgr Is Nothing Then '
                    'load xml file to get ArcHydro geodatabase
                    'load ArcHydro toolbox xml file (copy will be automatically created in ap program directory)
                    'ArcHydro geodatabase layer info 
                    '
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a map manager available, the project name is taken from the active map
                    ' and is used to pick that project's layer settings.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                '
                'create an array of parameters
                '
                pArraytemp = New ArrayClass

                Dim pParam As IGPParameterEdit3
                Dim pParam1 As IGPParameterEdit3
                Dim apLayer As ApLayer

                pParam = New GPParameter
                pParam1 = New GPParameter
                ' Every lookup passes esriGeometryPoint and undefined type flags, so matching
                ' rests on the tag and the configuration node.
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "GroupBasin", temp, True, ApLayer.ApLayerType.apLayerUndefined, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                    ApLayer.ApHas.apHasUndefined, ApLayer.ApHas.apHasUndefined, Nothing)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_groupbasin_features", _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)

                pArraytemp.Add(pParam)
                ' This index must equal the parameter's position in pArraytemp; moving an Add call
                ' without updating the index makes Execute read the wrong layer.
                m_groupBasinIndex = 0

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "Catchment", temp, True, ApLayer.ApLayerType.apLayerUndefined, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                    ApLayer.ApHas.apHasUndefined, ApLayer.ApHas.apHasUndefined, Nothing)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_catchment_features", _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pArraytemp.Add(pParam)
                m_catchmentIndex = 1

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                   "SinkPoint", temp, True, ApLayer.ApLayerType.apLayerUndefined, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                    ApLayer.ApHas.apHasUndefined, ApLayer.ApHas.apHasUndefined, Nothing)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_sinkpoint_features", _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pArraytemp.Add(pParam)
                m_sinkPointIndex = 2

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                   "HydroEdge", temp, True, ApLayer.ApLayerType.apLayerUndefined, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                    ApLayer.ApHas.apHasUndefined, ApLayer.ApHas.apHasUndefined, Nothing)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_hydroedge_features", _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pArraytemp.Add(pParam)
                m_hydroEdgeIndex = 3

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "PreferentialLink", temp, True, ApLayer.ApLayerType.apLayerUndefined, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                    ApLayer.ApHas.apHasUndefined, ApLayer.ApHas.apHasUndefined, Nothing)
                ' Goes through pParam1 rather than pParam but is added the same way, as the fifth
                ' and last parameter.
                pParam1 = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_preferentiallink_features", _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pArraytemp.Add(pParam1)
                m_linkIndex = 4

                Return pArraytemp

            Catch ex As Exception
                ' No Return runs on this path, so the property yields Nothing.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                '*release gp objects
                GC.Collect()
                ' Waiting for finalizers after the forced collection lets wrappers for COM objects
                ' created above release them before the property returns.
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter definitions once, runs UpdateParameters when asked to, then lets
    ''' InternalValidate compare the supplied values with the cached definitions and passes the
    ''' resulting messages through UpdateMessages. Any exception becomes a fresh message set holding
    ''' one error with code 2.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            If updateValues = True Then
                ' UpdateParameters returns at once, so this call leaves the values as they were.
                UpdateParameters(paramvalues, envMgr)
            End If
            Dim message As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, message)
            Return message
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Only the exception message reaches the user here; the full text goes to the log.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Does nothing: no parameter's value or domain is derived from another.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Exit Sub
    End Sub

    ''' <summary>
    ''' Reads IsError into a local and discards it, so the messages from InternalValidate are
    ''' returned unchanged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Dim used As Boolean
        Try
            used = Messages.IsError
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    'Does the actual work
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        ' Execute repeats the manager lookup, unpacks the five values by the indexes set in
        ' ParameterInfo, describes each layer with its required fields and pairs it by tag with
        ' its value. The resolved layers then go to ArcHydroOp.ModifyTerminalSinkinGroupBasin; any
        ' error text stops the run as an error message.
        Dim pParam As IGPParameter
        Dim pParam1 As IGPParameter
        Dim pParam2 As IGPParameter
        Dim pParam3 As IGPParameter
        Dim pParam4 As IGPParameter
        Dim gpValue As IGPValue
        Dim gpValue1 As IGPValue
        Dim gpValue2 As IGPValue
        Dim gpValue3 As IGPValue
        Dim gpValue4 As IGPValue
        Dim sRef As ISpatialReference
        Dim hshGPValue As Hashtable
        Dim aplayers As ApLayers
        Dim aplayer As ApLayer
        Dim apFld As ApField
        Dim pApLayers As ApLayers
        Dim sError As String


        Try
            '
            'code to get a copy of progman locally
            '
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' Repeated here so Execute works against the map's current state, not the one captured
            ' when the parameters were built.
            If m_apProgMgr Is Nothing Then
                '
                'load xml file to get ArcHydro geodatabase
                '
                'load ArcHydro toolbox xml file (copy will be automatically created in ap program directory)
                'ArcHydro geodatabase layer info 
                '
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' Passed to the operation to control how much diagnostic output it produces.
            Dim m_Debug As Integer = ApConfigBasic.ProgDebugLevel

            'get parameters
            pParam = paramvalues.Element(m_groupBasinIndex)
            ' Each parameter is unpacked into its underlying value before being matched to a layer
            ' description.
            gpValue = m_gpUtilities.UnpackGPValue(pParam)
            pParam1 = paramvalues.Element(m_catchmentIndex)
            gpValue1 = m_gpUtilities.UnpackGPValue(pParam1)
            pParam2 = paramvalues.Element(m_sinkPointIndex)
            gpValue2 = m_gpUtilities.UnpackGPValue(pParam2)
            pParam3 = paramvalues.Element(m_hydroEdgeIndex)
            gpValue3 = m_gpUtilities.UnpackGPValue(pParam3)
            pParam4 = paramvalues.Element(m_linkIndex)
            gpValue4 = m_gpUtilities.UnpackGPValue(pParam4)

            ' Keyed by layer tag, so GetApLayersByGPValueCollection can find the value for each
            ' entry in aplayers; adding the same tag twice would make Hashtable.Add throw.
            hshGPValue = New Hashtable

            aplayers = New ApLayers


            'groupbasin layer
            aplayer = aplayers.Create("GroupBasin", True)
            ' The group basin layer is required to carry only HYDROID.
            With aplayer.Fields
                apFld = .Create("HYDROID", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)
            End With
            aplayers.Add(aplayer, aplayer.TagName)
            ' The key must be the same tag used for aplayers.Add, or the layer and its value will
            ' not be paired.
            hshGPValue.Add(aplayer.TagName, gpValue)

            'catchment
            aplayer = aplayers.Create("Catchment", True)
            ' The catchment layer must carry its identifier, the group it belongs to and both
            ' terminal flags that the operation reads or sets.
            With aplayer.Fields
                apFld = .Create("HYDROID", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)

                apFld = .Create("GROUPID", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)

                apFld = .Create("ISTERMINAL", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)

                apFld = .Create("ISNEWTERMINAL", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)

            End With
            aplayers.Add(aplayer, aplayer.TagName)
            hshGPValue.Add(aplayer.TagName, gpValue1)

            'sinkpoint
            aplayer = aplayers.Create("SinkPoint", True)
            ' Sink points need their identifier and terminal flag.
            With aplayer.Fields
                apFld = .Create("HYDROID", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)

                apFld = .Create("ISTERMINAL", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)
            End With
            aplayers.Add(aplayer, aplayer.TagName)
            hshGPValue.Add(aplayer.TagName, gpValue2)

            'hydroedge
            aplayer = aplayers.Create("HydroEdge", True)
            ' HydroEdge is described by drainage identifier, flow direction, preference flag and
            ' feature type rather than by HYDROID.
            With aplayer.Fields
                apFld = .Create("DRAINID", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)

                apFld = .Create("FLOWDIR", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)

                apFld = .Create("ISPREFERRED", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)

                apFld = .Create("FTYPE", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)
            End With
            aplayers.Add(aplayer, aplayer.TagName)
            hshGPValue.Add(aplayer.TagName, gpValue3)

            'preferentialLink layer
            aplayer = aplayers.Create("PreferentialLink", True)
            With aplayer.Fields
                ' Unlike the other fields here, HYDROID and ISFLIPPED on PreferentialLink use
                ' apFldReqUndefined; GetApLayersByGPValueCollection handles the difference.
                apFld = .Create("HYDROID", ApField.ApFieldMustExist.apFldReqUndefined)
                .Add(apFld, apFld.TagName)

                apFld = .Create("FNID", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)

                apFld = .Create("TNID", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)

                apFld = .Create("FEATUREID1", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)

                apFld = .Create("FEATUREID2", ApField.ApFieldMustExist.apFldReq)
                .Add(apFld, apFld.TagName)

                apFld = .Create("ISFLIPPED", ApField.ApFieldMustExist.apFldReqUndefined)
                .Add(apFld, apFld.TagName)
            End With
            aplayers.Add(aplayer, aplayer.TagName)
            hshGPValue.Add(aplayer.TagName, gpValue4)

            ' The spatial reference comes from the catchment value; if that value is not a dataset
            ' element the cast throws and the Catch reports it.
            sRef = CType(gpValue1, IDEGeoDataset).SpatialReference

            ' Resolves every described layer against its value and the configuration; a non-empty
            ' sError means a layer or field could not be matched, and the operation is not run.
            pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, aplayers, hshGPValue, sError, sRef, "", False)
            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

            ' The operation receives the resolved layers, the debug level, the cancel tracker and
            ' the message sink, and reports failure through sError.
            ArcHydroOp.ModifyTerminalSinkinGroupBasin(pApLayers, m_Debug, trackcancel, message, sError)


            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

        Catch ex As Exception

            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' The full exception text, including the stack trace, is passed to the user as an
            ' error with code 2.
            message.AddError(2, ex.ToString)

        Finally
            ' Runs after the early Exit Sub paths as well, releasing the COM spatial reference
            ' obtained from the catchment value.
            If sRef IsNot Nothing Then
                Marshal.ReleaseComObject(sRef)
                sRef = Nothing
            End If
        End Try
    End Sub

#Region "ESRI_ArcGIS_Geoprocessing_IGPFunction"
    ''' <summary>
    ''' Private members in this region forward to the public IGPFunction2 members, so both entry
    ''' points behave the same.
    ''' </summary>
    Private Function ESRI_ArcGIS_Geoprocessing_IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    Private ReadOnly Property ESRI_ArcGIS_Geoprocessing_IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return ParameterInfo
        End Get
    End Property
    Private ReadOnly Property ESRI_ArcGIS_Geoprocessing_IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return DialogCLSID
        End Get
    End Property

    Private ReadOnly Property ESRI_ArcGIS_Geoprocessing_IGPFunction_DisplayName() As String
        Get
            Return DisplayName
        End Get
    End Property

    Private Sub ESRI_ArcGIS_Geoprocessing_IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub
    Private ReadOnly Property ESRI_ArcGIS_Geoprocessing_IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return FullName
        End Get
    End Property
    Private ReadOnly Property ESRI_ArcGIS_Geoprocessing_IGPFunction_HelpContext() As Integer
        Get
            Return HelpContext
        End Get
    End Property
    Private ReadOnly Property ESRI_ArcGIS_Geoprocessing_IGPFunction_HelpFile() As String
        Get
            Return HelpFile
        End Get
    End Property
    Private Function ESRI_ArcGIS_Geoprocessing_IGPFunction_IsLicensed() As Boolean
        Return IsLicensed()
    End Function
    Private ReadOnly Property ESRI_ArcGIS_Geoprocessing_IGPFunction_MetadataFile() As String
        Get
            Return MetadataFile
        End Get
    End Property
    Private ReadOnly Property ESRI_ArcGIS_Geoprocessing_IGPFunction_Name() As String
        Get
            Return Name
        End Get
    End Property

    Private Function ESRI_ArcGIS_Geoprocessing_IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function
#End Region

    ''' <summary>
    ''' FullName looks up this string in the function factory, so it must match the name the factory
    ''' registers.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "ModifyTerminalSinkinGroupBasin"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Modify Terminal Sink in Group Basin"
        End Get
    End Property


    Public ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            ' A new factory is created on each access and asked for the function name that matches
            ' Name.
            Dim factoryhs As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(factoryhs.GetFunctionName(Me.Name), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            ' CInt narrows the Long field; 60080309 is within Integer range.
            Return CInt(Me.m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        ' Always returns True: the tool adds no license check of its own.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            ' The metadata file name is returned without a path.
            Return Me.m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            ' Nothing lets ArcGIS use its standard geoprocessing dialog for this tool.
            Return Nothing
        End Get
    End Property

End Class
