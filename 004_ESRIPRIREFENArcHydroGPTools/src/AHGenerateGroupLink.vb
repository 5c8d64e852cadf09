' Implements an ArcGIS geoprocessing tool that takes group junction, group basin, hydro junction,
' hydro edge, catchment and preferential link feature sets and writes group node and group link
' outputs. The framework calls ParameterInfo to build the eight parameters, and that getter also
' records each parameter's position in the index fields. Validate, UpdateParameters and Execute
' then read values by those positions, so ParameterInfo must run on the instance first. Execute
' resolves the Arc Hydro program manager and configuration, describes the fields each dataset must
' provide with read or write modes, and maps each layer tag to its parameter value. It then hands
' the resolved layer set to ArcHydroOp.GenerateGroupLink. Errors are logged and returned as
' geoprocessing error messages, and non-empty outputs are added to the map when the environment
' allows it.
Option Strict Off
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE
Imports System.Collections

''' <summary>
''' Geoprocessing function object whose program manager, configuration node name and project name
''' are cached in fields and refreshed by both ParameterInfo and Execute.
''' </summary>
Public Class AHGenerateGroupLink
    Implements IGPFunction2

    ''' <summary>
    ''' Read only for its AddOutputsToMap setting, when Execute decides whether to place its outputs
    ''' in the map.
    ''' </summary>
    Private m_geoProcessor As Geoprocessing.GeoProcessor = New Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, UpdateParameters and Execute all call it, so they
    ''' depend on ParameterInfo having run on this instance.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter definitions handed to InternalValidate; filled from ParameterInfo on the first
    ''' Validate and replaced by the current values whenever UpdateParameters runs.
    ''' </summary>
    Private m_parameters As IArray

    Private m_metaDataFile As String = "GenerateGroupLink_archydro.xml"
    ''' <summary>
    ''' Held as Long but returned through the Integer HelpContext property; the narrowing conversion
    ''' compiles because Option Strict is Off, and the value fits in an Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60080303

    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApFramework.ApProgworkMgr
    Private m_configNodeName As String     'value of XML <configname></configname> node
    ''' <summary>
    ''' Positions of each parameter in the array built by ParameterInfo, assigned there as 0 through
    ''' 7; until that getter has run on the instance, every one of them is 0.
    ''' </summary>
    Private m_groupBasinIndex As Integer
    Private m_groupJunctionIndex As Integer
    Private m_hydrojunctionIndex As Integer
    Private m_hydroEdgeIndex As Integer
    Private m_groupFdrIndex As Integer
    Private m_prefNodeIndex As Integer
    Private m_prefLinkIndex As Integer
    Private m_groupNodeIndex As Integer
    Private m_groupLinkIndex As Integer
    Private m_catchmentIndex As Integer

#Region "IGPFunction Members"
    ''' <summary>
    ''' Must match the name passed to the factory in FullName so the tool can be found again through
    ''' the toolbox.
    ''' </summary>
    ReadOnly Property Name() As String Implements Geoprocessing.IGPFunction.Name
        Get
            Return "GenerateGroupLink"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Generate Group Link"
        End Get
    End Property

    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements Geoprocessing.IGPFunction.FullName
        Get
            ' Looks the tool up through the toolbox factory by the same name that Name returns.
            Dim pFac As IGPFunctionFactory = New AHGPFunctionFactory()
            Return pFac.GetFunctionName("GenerateGroupLink")
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves parameter rendering to the framework default.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' No license check is made, so the tool is always reported as licensed.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Nothing means the standard geoprocessing dialog is used rather than a custom one.
            Return Nothing
        End Get
    End Property

    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Created here because ParameterInfo is the first member the framework needs;
                ' later members reuse this instance.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If
                ' Looks for a program manager already attached to the open map; on the instance's
                ' first call m_configNodeName is still Nothing.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' With no map-bound manager, the configuration file is loaded from the application
                ' folder and LoadXml supplies the configuration node name used by later lookups;
                ' otherwise the project name is taken from the current map's element name.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim [paramArray] As ESRI.ArcGIS.esriSystem.IArray
                [paramArray] = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim paramIn As IGPParameterEdit3 = New GPParameterClass()
                Dim paramOut As IGPParameterEdit3 = New GPParameterClass()
                Dim pLayer As ApFramework.ApLayer
                ' Only the two output parameters pass fieldName on to GetGPParameterFromApLayer;
                ' the inputs pass an empty string instead.
                Dim fieldName As String


                '[in_groupjunction_features <Required; Feature Set>] 
                pLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GroupJunction", fieldName)
                ' Each layer is looked up in the configuration by its tag and turned into a
                ' required input; the index stored after each Add is its array position, so the
                ' order of the Add calls must match the numbers 0 to 7.
                paramIn = GetGPParameterFromApLayer("", pLayer, "in_groupjunction_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(paramIn)
                ' Group junctions are element 0 and group basins element 1, although Execute reads
                ' the basin value first; reordering these Adds without changing the index
                ' assignments would make Execute read the wrong dataset.
                m_groupJunctionIndex = 0

                ' [in_groupbasin_features <Required; Feature Set>]
                pLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GroupBasin", fieldName)
                paramIn = GetGPParameterFromApLayer("", pLayer, "in_groupbasin_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(paramIn)
                m_groupBasinIndex = 1

                '[in_hydrojunction_features <Required; Feature Set>] 
                pLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroJunction", fieldName)
                paramIn = GetGPParameterFromApLayer("", pLayer, "in_hydrojunction_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(paramIn)
                m_hydrojunctionIndex = 2

                '[in_hydroedge_features <Required; Feature Set>] 
                pLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", fieldName)
                paramIn = GetGPParameterFromApLayer("", pLayer, "in_hydroedge_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(paramIn)
                m_hydroEdgeIndex = 3

                '[in_catchment_features <Required; Feature Set>] 
                pLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", fieldName)
                paramIn = GetGPParameterFromApLayer("", pLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(paramIn)
                m_catchmentIndex = 4

                '[in_preferentiallink_features <Required; Feature Set>] 
                pLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialLink", fieldName)
                paramIn = GetGPParameterFromApLayer("", pLayer, "in_preferentiallink_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(paramIn)
                m_prefLinkIndex = 5

                '[out_groupnode_features <Required; Feature Set>]
                pLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GroupNode", fieldName)
                ' Outputs use the Output direction, and the parameter receives the fieldName
                ' produced by the preceding lookup.
                paramOut = GetGPParameterFromApLayer(fieldName, pLayer, "out_groupnode_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(paramOut)
                m_groupNodeIndex = 6

                '[out_grouplink_features <Required; Feature Set>] 
                pLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GroupLink", fieldName)
                paramOut = GetGPParameterFromApLayer(fieldName, pLayer, "out_grouplink_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(paramOut)
                m_groupLinkIndex = 7

                Return [paramArray]
            Catch ex As Exception
                ' On an exception the error is logged and the getter falls through, returning
                ' Nothing.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Forces a collection and waits for finalizers so COM wrappers created during the
                ' lookups are released promptly, on both the success and failure paths.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements Geoprocessing.IGPFunction.Validate
        'Adjust value dynamically
        Try
            ' The first Validate call builds the parameter definitions, which also initialises
            ' m_gpUtilities, the program manager and the index fields.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            ' UpdateParameters runs only when the framework asks for value updates, and it runs
            ' before InternalValidate so validation sees its adjustments.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' Framework validation of the values against m_parameters produces the message set
            ' that UpdateMessages then inspects.
            Dim resultMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, resultMsgs)

            ' On an exception, Validate logs it and returns it as an error message.
            Return resultMsgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' The exception message is reported with error code 2 in a fresh message set instead
            ' of any partial validation result.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements Geoprocessing.IGPFunction2.UpdateParameters
        Dim inParam As IGPParameter
        Try
            ' Replaces the cached definitions with the live values, so the next Validate checks
            ' against these.
            m_parameters = paramvalues
            ' Builds in-memory descriptions of the two outputs listing the fields they must carry;
            ' no data is read or written here.
            Dim pLayers As ApFramework.ApLayers = New ApFramework.ApLayers
            Dim pLayer As ApFramework.ApLayer = pLayers.Create("GroupLink", False)

            With pLayer.Fields
                Dim pField As ApField
                pField = .Create("HYDROID", ApField.ApFieldMustExist.ReadWrite)
                .Add(pField, pField.TagName)
                pField = .Create("FNID", ApField.ApFieldMustExist.ReadWrite)
                .Add(pField, pField.TagName)
                pField = .Create("TNID", ApField.ApFieldMustExist.ReadWrite)
                .Add(pField, pField.TagName)
                pField = .Create("FEATUREID1", ApField.ApFieldMustExist.ReadWrite)
                .Add(pField, pField.TagName)
                pField = .Create("FEATUREID2", ApField.ApFieldMustExist.ReadWrite)
                .Add(pField, pField.TagName)
                pField = .Create("ISFLIPPED", ApField.ApFieldMustExist.ReadWrite)
                .Add(pField, pField.TagName)
            End With
            pLayers.Add(pLayer, pLayer.TagName)
            '1.
            inParam = paramvalues.Element(m_groupLinkIndex)

            ' The field schema is applied only when the user has given the output a value, so an
            ' empty output is left untouched; the configured GroupLink layer from the program
            ' manager is passed alongside the in-memory schema.
            If Not m_gpUtilities.UnpackGPValue(inParam).IsEmpty Then
                UpdateGPParameterWithFields(inParam, pLayer, GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pLayer.TagName))
            End If

            pLayer = pLayers.Create("GroupNode", False)
            With pLayer.Fields
                Dim pField As ApField
                pField = .Create("HYDROID", ApField.ApFieldMustExist.ReadWrite)
                .Add(pField, pField.TagName)
                pField = .Create("DRAINID", ApField.ApFieldMustExist.ReadWrite)
                .Add(pField, pField.TagName)
                pField = .Create("SINKID", ApField.ApFieldMustExist.ReadWrite)
                .Add(pField, pField.TagName)
                pField = .Create("JUNCTIONID", ApField.ApFieldMustExist.ReadWrite)
                .Add(pField, pField.TagName)

            End With
            pLayers.Add(pLayer, pLayer.TagName)
            '2.
            inParam = paramvalues.Element(m_groupNodeIndex)
            If Not m_gpUtilities.UnpackGPValue(inParam).IsEmpty Then
                UpdateGPParameterWithFields(inParam, pLayer, GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pLayer.TagName))

            End If

        Catch ex As Exception
            ' Errors are only logged, so a failed update leaves the parameters as they were and
            ' Validate still goes on to InternalValidate.
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Option Strict Off lets the message collection be treated as a single IGPMessage to
            ' test whether it is already in error; no messages are added or changed here.
            Dim gpMsg As IGPMessage = Messages


            If gpMsg.IsError() Then Return


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements Geoprocessing.IGPFunction.Execute
        Dim inParam As IGPParameter
        Dim pSpatialRef As ISpatialReference = Nothing
        Try
            ' Repeats the configuration lookup from ParameterInfo so the manager, configuration
            ' node and project name reflect the map at run time, with the same fallback to the
            ' configuration file.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            ' The debug level is read once here and passed to the group link operation.
            Dim debugLevel As Integer = ApConfigBasic.ProgDebugLevel

            ' Each input is read by the position recorded in ParameterInfo and unpacked into its
            ' value.
            inParam = paramvalues.Element(m_groupBasinIndex)
            Dim groupBasinVal As IGPValue = m_gpUtilities.UnpackGPValue(inParam)

            inParam = paramvalues.Element(m_groupJunctionIndex)
            Dim groupJunctionVal As IGPValue = m_gpUtilities.UnpackGPValue(inParam)

            inParam = paramvalues.Element(m_hydrojunctionIndex)
            Dim hydroJunctionVal As IGPValue = m_gpUtilities.UnpackGPValue(inParam)

            inParam = paramvalues.Element(m_hydroEdgeIndex)
            Dim hydroEdgeVal As IGPValue = m_gpUtilities.UnpackGPValue(inParam)

            inParam = paramvalues.Element(m_catchmentIndex)
            Dim catchmentVal As IGPValue = m_gpUtilities.UnpackGPValue(inParam)

            inParam = paramvalues.Element(m_prefLinkIndex)
            Dim prefLinkVal As IGPValue = m_gpUtilities.UnpackGPValue(inParam)

            ' The output parameters themselves are kept, not just their values, so the new output
            ' values can be packed back into them after the run.
            Dim groupNodeParam As IGPParameter = paramvalues.Element(m_groupNodeIndex)
            Dim groupNodeVal As IGPValue = m_gpUtilities.UnpackGPValue(groupNodeParam)

            Dim groupLinkParam As IGPParameter = paramvalues.Element(m_groupLinkIndex)
            Dim groupLinkVal As IGPValue = m_gpUtilities.UnpackGPValue(groupLinkParam)

            ' apLayers describes what each dataset must provide and paramTable maps each layer tag
            ' to its value; both use the same tag so GetApLayersByGPValueCollection can pair them.
            Dim apLayers As New ApFramework.ApLayers()
            Dim pLayer As ApFramework.ApLayer
            Dim pField As ApField
            Dim paramTable As Hashtable = New Hashtable()
            Dim errMsg As String


            ' Input layers are created with the flag True, and most of their fields are ReadOnly;
            ' fields the operation writes back use ReadWrite with an explicit field type.
            pLayer = apLayers.Create("GroupBasin", True)
            With pLayer.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
                pField = .Create("ISPITTED", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
            End With
            apLayers.Add(pLayer, pLayer.TagName)
            paramTable.Add(pLayer.TagName, groupBasinVal)

            pLayer = apLayers.Create("GroupJunction", True)
            With pLayer.Fields
                pField = .Create("FTYPE", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
                pField = .Create("ELEV", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
            End With
            apLayers.Add(pLayer, pLayer.TagName)
            paramTable.Add(pLayer.TagName, groupJunctionVal)

            pLayer = apLayers.Create("HydroJunction", True)
            With pLayer.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
            End With
            apLayers.Add(pLayer, pLayer.TagName)
            paramTable.Add(pLayer.TagName, hydroJunctionVal)

            pLayer = apLayers.Create("HydroEdge", True)
            With pLayer.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
                pField = .Create("DRAINID", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
                pField = .Create("FTYPE", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
                ' GROUPFDR (Integer) and GROUPLINK (SmallInteger) are the only hydro edge fields
                ' opened for writing; the preferential links carry the same writable pair.
                pField = .Create("GROUPFDR", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeInteger)
                .Add(pField, pField.TagName)
                pField = .Create("GROUPLINK", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeSmallInteger)
                .Add(pField, pField.TagName)
            End With
            apLayers.Add(pLayer, pLayer.TagName)
            paramTable.Add(pLayer.TagName, hydroEdgeVal)

            pLayer = apLayers.Create("Catchment", True)
            With pLayer.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
                pField = .Create("GROUPID", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
                ' JUNCTIONID on catchments is the one WriteOnly field in the run.
                pField = .Create("JUNCTIONID", ApField.ApFieldMustExist.WriteOnly)
                .Add(pField, pField.TagName)
            End With
            apLayers.Add(pLayer, pLayer.TagName)
            paramTable.Add(pLayer.TagName, catchmentVal)


            pLayer = apLayers.Create("PreferentialLink", True)
            With pLayer.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
                pField = .Create("FNID", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
                pField = .Create("TNID", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
                pField = .Create("FEATUREID1", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
                pField = .Create("FEATUREID2", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
                pField = .Create("ISFLIPPED", ApField.ApFieldMustExist.ReadOnly)
                .Add(pField, pField.TagName)
                pField = .Create("GROUPFDR", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeInteger)
                .Add(pField, pField.TagName)
                pField = .Create("GROUPLINK", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeSmallInteger)
                .Add(pField, pField.TagName)
            End With
            apLayers.Add(pLayer, pLayer.TagName)
            paramTable.Add(pLayer.TagName, prefLinkVal)

            ' Outputs are created with the flag False as table views with CreateIfNotExist; the
            ' group node is given point geometry, while the group link call passes no geometry
            ' type.
            pLayer = apLayers.Create("GroupNode", False, ApFramework.ApLayer.ApLayerType.TableView, ApFramework.ApLayer.ApLayerCreation.CreateIfNotExist, Nothing, esriGeometryType.esriGeometryPoint)
            With pLayer.Fields
                pField = .Create("HYDROID", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeInteger)
                .Add(pField, pField.TagName)
                pField = .Create("DRAINID", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeInteger)
                .Add(pField, pField.TagName)
                pField = .Create("SINKID", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeSmallInteger)
                .Add(pField, pField.TagName)
                pField = .Create("JUNCTIONID", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeInteger)
                .Add(pField, pField.TagName)
            End With
            apLayers.Add(pLayer, pLayer.TagName)
            paramTable.Add(pLayer.TagName, groupNodeVal)


            pLayer = apLayers.Create("GroupLink", False, ApFramework.ApLayer.ApLayerType.TableView, ApFramework.ApLayer.ApLayerCreation.CreateIfNotExist)
            With pLayer.Fields
                Dim pField1 As ApField
                pField1 = .Create("HYDROID", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeInteger)
                .Add(pField1, pField1.TagName)
                pField1 = .Create("FNID", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeInteger)
                .Add(pField1, pField1.TagName)
                pField1 = .Create("TNID", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeInteger)
                .Add(pField1, pField1.TagName)
                pField1 = .Create("FEATUREID1", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeInteger)
                .Add(pField1, pField1.TagName)
                pField1 = .Create("FEATUREID2", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeInteger)
                .Add(pField1, pField1.TagName)
                ' The link output carries CATCHMENTID1 and CATCHMENTID2 in addition to the fields
                ' it shares with the preferential links.
                pField1 = .Create("CATCHMENTID1", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeInteger)
                .Add(pField1, pField1.TagName)
                pField1 = .Create("CATCHMENTID2", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeInteger)
                .Add(pField1, pField1.TagName)
                pField1 = .Create("ISFLIPPED", ApField.ApFieldMustExist.ReadWrite, esriFieldType.esriFieldTypeSmallInteger)
                .Add(pField1, pField1.TagName)
            End With
            apLayers.Add(pLayer, pLayer.TagName)
            paramTable.Add(pLayer.TagName, groupLinkVal)

            ' The group basin value must cast to IDEGeoDataset; otherwise an InvalidCastException
            ' reaches the Catch and is reported as an error. Its spatial reference is used when
            ' resolving all layers and is released in Finally.
            pSpatialRef = CType(groupBasinVal, IDEGeoDataset).SpatialReference
            Dim apLayers2GenerateGroupLink As ApFramework.ApLayers
            ' errMsg comes back empty when every layer resolved; a non-empty message stops the run
            ' with error code 2 in the Else branch.
            apLayers2GenerateGroupLink = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, paramTable, errMsg, pSpatialRef)
            If errMsg = "" Then
                Dim hydroJuncTypeTable As Hashtable = New Hashtable()
                ' Reads the junction type list from the GenerateGroupJunction function's
                ' JunctionTypes node, so the two tools share one list.
                Dim nodelist As Xml.XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName, "GenerateGroupJunction", "JunctionTypes")
                ' Without that node, a warning is issued and five default types are used, each as
                ' both key and value.
                If nodelist Is Nothing Then
                    message.AddWarning("Could not find the ApFunction(GenerateGroupJunction)>JunctionTypes node in the XML. Using default hydraulic types: BRID, CULV, DAM, LEV, CS.")
                    hydroJuncTypeTable.Add("BRID", "BRID")
                    hydroJuncTypeTable.Add("CULV", "CULV")
                    hydroJuncTypeTable.Add("DAM", "DAM")
                    hydroJuncTypeTable.Add("LEV", "LEV")
                    hydroJuncTypeTable.Add("CS", "CS")

                Else
                    ' Each child node's Name attribute becomes both key and value; a repeated Name
                    ' makes Hashtable.Add throw, and the outer Catch reports it as an error.
                    For k As Integer = 0 To nodelist.ChildNodes.Count - 1
                        Dim tmpNode As Xml.XmlNode = nodelist.ChildNodes.Item(k)
                        hydroJuncTypeTable.Add(tmpNode.Attributes.GetNamedItem("Name").Value, tmpNode.Attributes.GetNamedItem("Name").Value)
                    Next
                End If
                ' The basin value's text is passed alongside the resolved layers, and the
                ' operation reports failure through errMsg rather than by throwing.
                ArcHydroOp.GenerateGroupLink(apLayers2GenerateGroupLink, groupBasinVal.GetAsText, hydroJuncTypeTable, debugLevel, trackcancel, message, errMsg)
                If errMsg <> "" Then
                    message.AddError(2, errMsg)
                    Return

                Else

                    ' Outputs are added to the map only when the utilities allow it and the
                    ' geoprocessor's AddOutputsToMap setting is on; otherwise the run ends with
                    ' the outputs written but not displayed.
                    If m_gpUtilities.CanAddToMap() AndAlso m_geoProcessor.AddOutputsToMap = True Then
                        ' For a non-empty output, a feature layer value is built from the resolved
                        ' layer's feature class path and packed into the original output
                        ' parameter. It is added to the map under the layer's name and symbolised
                        ' from the configuration, and the parameter text is set to that path.
                        If Not groupLinkVal.IsEmpty() Then
                            pLayer = apLayers2GenerateGroupLink.GetApLayerByTagName("GroupLink")
                            groupLinkVal = m_gpUtilities.CreateParameterValue(pLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                            m_gpUtilities.PackGPValue(groupLinkVal, groupLinkParam)
                            m_gpUtilities.AddToMap(groupLinkVal, pLayer.Name, False)

                            ApConfigGP.ApplySymbology(m_apProgMgr, pLayer)
                            groupLinkParam.Value.SetAsText(pLayer.FullDataPathFC)

                        End If
                        ' Same sequence for the group node output.
                        If Not groupNodeVal.IsEmpty() Then
                            pLayer = apLayers2GenerateGroupLink.GetApLayerByTagName("GroupNode")
                            groupNodeVal = m_gpUtilities.CreateParameterValue(pLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                            m_gpUtilities.PackGPValue(groupNodeVal, groupNodeParam)
                            m_gpUtilities.AddToMap(groupNodeVal, pLayer.Name, False)

                            ApConfigGP.ApplySymbology(m_apProgMgr, pLayer)
                            groupNodeParam.Value.SetAsText(pLayer.FullDataPathFC)

                        End If
                    End If
                End If
            Else
                message.AddError(2, errMsg)
                Return
            End If

        Catch ex As Exception
            ' Unexpected exceptions are logged, and their full text, stack trace included, is
            ' returned as an error message.
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
        Finally
            ' The spatial reference COM object is released whether the run succeeded, failed or
            ' returned early.
            If Not pSpatialRef Is Nothing Then
                Marshal.ReleaseComObject(pSpatialRef)
                pSpatialRef = Nothing
            End If
        End Try
    End Sub

#End Region

End Class
