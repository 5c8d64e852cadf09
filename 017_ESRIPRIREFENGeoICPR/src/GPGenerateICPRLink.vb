' Rebuilds the ICPR Link feature class from Arc Hydro group basins, group links, seed points,
' hydro edges and junctions, ICPR nodes and hydraulic element points, run as a geoprocessing tool.
' ParameterInfo lays out ten parameters and stores each one's position in the index fields;
' UpdateParameters and Execute later use those fields to read the matching entries of paramvalues.
' Execute turns the chosen datasets into ApLayer descriptors, reads the ICPRLinks and ICPRNodes
' lists from the Arc Hydro configuration into name-to-type tables, and passes everything to
' GenerateICPRLinkWk. That worker empties ICPR Link and then adds links in stages: group links
' split around WEIR, BARREL and BRIDGE seed points, then structure group links typed DROP
' STRUCTURE or PIPE and split at channel nodes, then a pass driven by hydraulic element points.
' The geoprocessor's output settings are changed for the run and put back in a Finally block.
Imports System.Runtime.InteropServices
Imports System.IO

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework.ApFrameworkModule
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic

''' <summary>
''' Implements the geoprocessing function contract. The members with a "1" suffix in the second
''' region forward directly to the interface members in the first region, so behaviour lives in one
''' place and a change made there applies to both.
''' </summary>
Public Class GPGenerateICPRLink
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    ''' <summary>
    ''' Created lazily inside ParameterInfo. Validate and UpdateParameters call UnpackGPValue and
    ''' InternalValidate on it, so ParameterInfo has to run before either of them; Validate
    ''' guarantees this by filling m_parameters from ParameterInfo on its first call.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Validate fills this from ParameterInfo the first time, and UpdateParameters then overwrites
    ''' it with the live paramvalues array. After that it holds the current values, not the original
    ''' definitions.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>
    ''' Returned unchanged by MetadataFile; the tool's metadata is looked up under this file name.
    ''' </summary>
    Private m_metaDataFile As String = "GenerateICPRLink_archydro.xml"
    Private m_helpContextID As Long = 60060102
    ''' <summary>
    ''' Full path of the Arc Hydro configuration XML, set only when no progress manager is found in
    ''' the map and the file is loaded from the application folder.
    ''' </summary>
    Dim m_ahdName As String
    ''' <summary>
    ''' Map element name used to qualify layer lookups. It is set only when a manager already exists
    ''' in the map, so in the load-from-file branch it keeps whatever value it had before, possibly
    ''' Nothing.
    ''' </summary>
    Dim m_ahProjName As String
    ''' <summary>
    ''' Shared by ParameterInfo, UpdateParameters and Execute, and replaced each time ParameterInfo
    ''' or Execute runs, so it always reflects the most recent resolution of the configuration.
    ''' </summary>
    Dim m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Configuration node name returned by LoadXml. It is passed to every ApConfigGP lookup and to
    ''' GetFunctionParamNode, so all layer and parameter lookups read the same configuration
    ''' section.
    ''' </summary>
    Dim m_configNodeName As String

    ''' <summary>
    ''' The index fields below hold each parameter's position in the array that ParameterInfo
    ''' builds. They are assigned only there and stay at the Integer default of 0 until it has run,
    ''' so reading paramvalues before then would return the first parameter for every input.
    ''' </summary>
    Dim m_seedpointIndex As Integer
    Dim m_groupBasinIndex As Integer
    Dim m_groupLinkIndex As Integer
    Dim m_icprnodeIndex As Integer
    Dim m_icprlinkIndex As Integer
    Dim m_hydroEdgeIndex As Integer
    Dim m_hydroJunctionIndex As Integer
    Dim m_hepIndex As Integer
    Dim m_outputIndex As Integer
    Dim m_groupJunctionIndex As Integer

#Region "IGPFunction Members"
    ''' <summary>
    ''' Must match the key passed to GetFunctionName in FullName, because the factory resolves the
    ''' function by this string.
    ''' </summary>
    Public ReadOnly Property Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "GenerateICPRLink"
        End Get
    End Property

    Public ReadOnly Property DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Generate ICPR Link"
        End Get
    End Property

    ''' <summary>
    ''' Asks the toolbox's function factory for its name object under "GenerateICPRLink", which
    ''' links this instance back to the registered tool.
    ''' </summary>
    Public ReadOnly Property FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            'add the FullName
            Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoICPR
            Return CType(factory.GetFunctionName("GenerateICPRLink"), IName)
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves every parameter with its default rendering.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the Long help context field through an Integer property, so the stored value must
    ''' stay inside the Integer range.
    ''' </summary>
    Public ReadOnly Property HelpContext As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property


    ''' <summary>
    ''' Returning Nothing means no custom dialog class is named, so the standard geoprocessing
    ''' dialog is shown.
    ''' </summary>
    Public ReadOnly Property DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Builds the ten parameter definitions from the Arc Hydro configuration. Each definition is
    ''' added in a fixed order, and that order is recorded in the m_*Index fields right after the
    ''' Add call. Any reordering here must keep those assignments in step, or UpdateParameters and
    ''' Execute will read the wrong inputs.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim errMessage As String
            Try
                ' The utilities object is created only once and reused by Validate and
                ' UpdateParameters afterwards.
                If (m_gpUtilities Is Nothing) Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Prefers a progress manager already attached to the map. If none is found, a new
                ' manager loads ArcHydroTools.xml from the application folder, and the node name
                ' it returns is used for all later lookups.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a manager in the map, the layer lookups are qualified by the name of
                    ' the current map element.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                ' pOutputParameter3 is created here but replaced later by the derived parameter;
                ' pIGPParameter3 is likewise overwritten for each input.
                Dim parameters As ArrayClass = New ArrayClass
                Dim pIGPParameter3 As IGPParameterEdit3 = New GPParameterClass
                Dim pOutputParameter3 As IGPParameterEdit3 = New GPParameterClass

                Dim pApLayer As ApLayer
                ' Resolves the configured GroupBasin layer by its tag name. errMessage is passed
                ' in to collect any lookup problem, but it is not checked afterwards, so a missing
                ' layer still produces a parameter built from whatever the lookup returned.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                    m_ahProjName, "GroupBasin", errMessage, True, ApLayer.ApLayerType.ApLtOther, _
                    esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHNo, ApLayer.ApHas.ApHNo, Nothing)
                ' Wraps the layer as a required input feature parameter named
                ' in_groupbasin_features. Together with the next line this fixes GroupBasin at
                ' position 0.
                pIGPParameter3 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_groupbasin_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pIGPParameter3)
                ' Position 0: must match the order in which parameters.Add was called above.
                m_groupBasinIndex = 0

                ' Same pattern for the seed point layer, which becomes position 1.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                    m_ahProjName, "ICPRSeedPoint", errMessage, True, ApLayer.ApLayerType.ApLtOther, _
                    esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHNo, ApLayer.ApHas.ApHNo, Nothing)
                pIGPParameter3 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_icpr_seedpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pIGPParameter3)
                m_seedpointIndex = 1


                ' Group links become position 2. Execute queries them around each seed point and
                ' again in the structure phase.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                    m_ahProjName, "GroupLink", errMessage, True, ApLayer.ApLayerType.ApLtOther, _
                    esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHNo, ApLayer.ApHas.ApHNo, Nothing)
                pIGPParameter3 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_grouplink_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pIGPParameter3)
                m_groupLinkIndex = 2

                ' Hydro edges become position 3. Execute requires HYDROID and FLOWDIR on them and
                ' treats HYDROEDGE_HYDRAULIC_TYPE_DESC as optional.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                    m_ahProjName, "HydroEdge", errMessage, True, ApLayer.ApLayerType.ApLtOther, _
                    esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHNo, ApLayer.ApHas.ApHNo, Nothing)
                pIGPParameter3 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_hydroedge_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pIGPParameter3)
                m_hydroEdgeIndex = 3

                ' Hydro junctions become position 4. Their HYDRAULIC_TYPE_DESC field later picks
                ' out control structure junctions.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                    m_ahProjName, "HydroJunction", errMessage, True, ApLayer.ApLayerType.ApLtOther, _
                    esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHNo, ApLayer.ApHas.ApHNo, Nothing)
                pIGPParameter3 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_hydrojunction_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pIGPParameter3)
                m_hydroJunctionIndex = 4

                ' Group junctions become position 5. They are added before ICPR nodes, so index 5
                ' and index 6 do not follow the declaration order of the fields.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                    m_ahProjName, "GroupJunction", errMessage, True, ApLayer.ApLayerType.ApLtOther, _
                    esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHNo, ApLayer.ApHas.ApHNo, Nothing)
                pIGPParameter3 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_groupjunction_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pIGPParameter3)
                m_groupJunctionIndex = 5


                ' ICPR nodes become position 6. Their TYPE domain decides which nodes count as
                ' channel nodes.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                    m_ahProjName, "ICPRNode", errMessage, True, ApLayer.ApLayerType.ApLtOther, _
                    esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHNo, ApLayer.ApHas.ApHNo, Nothing)
                pIGPParameter3 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_icprnode_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pIGPParameter3)
                m_icprnodeIndex = 6

                ' Hydraulic element points, tagged HYDRAULIC_ELEMENT_POINT, become position 7 and
                ' drive the final HEP pass.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                m_ahProjName, "HYDRAULIC_ELEMENT_POINT", errMessage, True, ApLayer.ApLayerType.ApLtOther, _
                esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHNo, ApLayer.ApHas.ApHNo, Nothing)
                pIGPParameter3 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_hep_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pIGPParameter3)
                m_hepIndex = 7

                ' The ICPR Link class is position 8. It is an input parameter because its records
                ' are deleted and rewritten in place.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                    m_ahProjName, "ICPRLink", errMessage, True, ApLayer.ApLayerType.ApLtOther, _
                    esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHNo, ApLayer.ApHas.ApHNo, Nothing)
                pIGPParameter3 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_icprlink_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pIGPParameter3)
                m_icprlinkIndex = 8


                ' Derived output parameter at position 9. UpdateParameters copies the ICPR Link
                ' input into it so the same feature class is reported as the tool's output.
                pOutputParameter3 = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_icprlink_features", _
                    "Output ICPR Link FeatureClass")
                parameters.Add(pOutputParameter3)
                m_outputIndex = 9

                ' Returned as the tool's parameter list. Validate caches it in m_parameters on its
                ' first call.
                Return parameters
            Catch ex As Exception
                ' On any failure the exception is logged, and the property falls through without a
                ' Return, so it yields Nothing.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces collection of the COM wrappers created while building parameters so their
                ' references are released before the dialog continues.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Builds the parameter list on first use, optionally lets UpdateParameters adjust the values,
    ''' then runs the framework's internal validation. On an exception the error is logged and
    ''' returned as an error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' ParameterInfo also sets the index fields and m_gpUtilities, so this lazy call must
            ' run before UpdateParameters or InternalValidate are used below.
            If (m_parameters Is Nothing) Then
                m_parameters = ParameterInfo
            End If

            ' Values are adjusted only when the framework asks for updates, which happens while
            ' the user edits the dialog.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' Checks the supplied values against the cached parameter definitions.
            ' InternalValidate produces the message set that UpdateMessages can then refine.
            Dim validateMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, validateMessages)
            Return validateMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            ' Any exception becomes a single error with code 2 and the exception text, so the
            ' dialog shows a failure instead of crashing.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function
    ''' <summary>
    ''' Keeps the derived output in step with the chosen ICPR Link input. A template ApLayer lists
    ''' the link fields this tool writes, so the parameter's field mapping can be matched against
    ''' the actual layer.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' From here on m_parameters holds the live values rather than the definitions built by
            ' ParameterInfo.
            m_parameters = paramvalues
            'ICPR Link
            Dim layers As New ApLayers
            Dim pParam As IGPParameter
            Dim pOutputParam As IGPParameter

            ' Template layer whose HYDROID, TYPE and NAME fields are all optional (ApNo), so a
            ' link class missing any of them is not rejected at this stage.
            Dim linkLayer As ApLayer = layers.Create("ICPRLink", True)
            Dim linkFields As ApFields = linkLayer.Fields
            Dim foundLayer As ApLayer
            Dim field As ApField
            field = linkFields.Create("HYDROID", ApField.ApFieldMustExist.ApNo)
            linkFields.Add(field, field.TagName)
            field = linkFields.Create("TYPE", ApField.ApFieldMustExist.ApNo)
            linkFields.Add(field, field.TagName)
            field = linkFields.Create("NAME", ApField.ApFieldMustExist.ApNo)
            linkFields.Add(field, field.TagName)
            layers.Add(linkLayer, linkLayer.TagName)

            ' The parameter is read by the index ParameterInfo recorded, so it is always the ICPR
            ' Link input.
            pParam = paramvalues.Element(m_icprlinkIndex)
            ' The configured layer is looked up and matched against the template only when the
            ' user has chosen a link class.
            If Not (m_gpUtilities.UnpackGPValue(pParam).IsEmpty) Then
                foundLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                    m_ahProjName, linkLayer.TagName, "", True, ApLayer.ApLayerType.ApLtOther, _
                    esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHNo, ApLayer.ApHas.ApHNo, Nothing)
                ' Updates the parameter's field information from the template and the configured
                ' layer.
                ApConfigGP.UpdateGPParameterWithFields(pParam, linkLayer, foundLayer)
            End If

            ' The output is derived from pParam, which is always the ICPR Link parameter, whether
            ' or not it was filled in.
            pOutputParam = paramvalues.Element(m_outputIndex)
            'update the output parameter
            ApConfigGP.UpdateOutputDETableWithInput(pParam, pOutputParam)

            ' The explicit Return skips nothing; the Catch runs only on an exception.
            Return
        Catch ex As Exception
            ' Failures are logged only, so validation continues with the parameters as they were
            ' before the exception.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Adds no messages of its own. It returns at once when validation already reported an error,
    ''' and otherwise leaves the messages unchanged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Reloads the configuration, describes every input as an ApLayer with the fields it needs,
    ''' resolves those against the chosen datasets, reads the link and node type tables from
    ''' configuration, and then runs GenerateICPRLinkWk. Errors are reported through message and
    ''' never thrown.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            ' The same manager resolution as in ParameterInfo, repeated because Execute may run in
            ' a different session from the one that built the dialog.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pDebugLevel As Integer = ApConfigBasic.ProgDebugLevel
            'get input layers
            Dim inputLayersHash As New Hashtable
            Dim layers As New ApLayers
            Dim layer As ApLayer
            Dim layerFields As ApFields
            Dim field As ApField
            Dim pParam As IGPParameter
            Dim pGPValue As IGPValue

            ' Each input follows the same steps: read the value by its stored index, unpack it,
            ' create a descriptor under the configuration tag, add its required and optional
            ' fields, and register it in the collection and the hash under the same tag.
            pParam = paramvalues.Element(m_groupBasinIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            layer = layers.Create("GroupBasin", True)
            layers.Add(layer, layer.TagName)
            layers.Add(layer, layer.TagName)
            inputLayersHash.Add(layer.TagName, pGPValue)

            pParam = paramvalues.Element(m_seedpointIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            layer = layers.Create("ICPRSeedPoint", True)
            layerFields = layer.Fields
            ' ApYes marks a field that must exist in the chosen dataset. The worker reads the seed
            ' point TYPE with no fallback, and its query filter is built from that field's name.
            field = layerFields.Create("TYPE", ApField.ApFieldMustExist.ApYes)
            layerFields.Add(field, field.TagName)
            layers.Add(layer, layer.TagName)
            inputLayersHash.Add(layer.TagName, pGPValue)

            pParam = paramvalues.Element(m_groupLinkIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            layer = layers.Create("GroupLink", True)
            layers.Add(layer, layer.TagName)
            layers.Add(layer, layer.TagName)
            inputLayersHash.Add(layer.TagName, pGPValue)

            pParam = paramvalues.Element(m_hydroEdgeIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            layer = layers.Create("HydroEdge", True)
            layerFields = layer.Fields
            ' HYDROID and FLOWDIR are required on hydro edges, while the hydraulic type
            ' description is optional (ApNo).
            field = layerFields.Create("HYDROID", ApField.ApFieldMustExist.ApYes)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("HYDROEDGE_HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.ApNo)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("FLOWDIR", ApField.ApFieldMustExist.ApYes)
            layerFields.Add(field, field.TagName)
            layers.Add(layer, layer.TagName)
            inputLayersHash.Add(layer.TagName, pGPValue)

            pParam = paramvalues.Element(m_hydroJunctionIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            layer = layers.Create("HydroJunction", True)
            layerFields = layer.Fields
            field = layerFields.Create("HYDROID", ApField.ApFieldMustExist.ApYes)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.ApNo)
            layerFields.Add(field, field.TagName)
            ' JUNCTION_TYPE_DESC is required on hydro junctions, while the hydraulic type
            ' description the worker filters on is optional.
            field = layerFields.Create("JUNCTION_TYPE_DESC", ApField.ApFieldMustExist.ApYes)
            layerFields.Add(field, field.TagName)
            layers.Add(layer, layer.TagName)
            inputLayersHash.Add(layer.TagName, pGPValue)

            pParam = paramvalues.Element(m_groupJunctionIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            layer = layers.Create("GroupJunction", True)
            layerFields = layer.Fields
            ' FTYPE is the only field the descriptor asks of group junctions, and it is required.
            field = layerFields.Create("FTYPE", ApField.ApFieldMustExist.ApYes)
            layerFields.Add(field, field.TagName)
            layers.Add(layer, layer.TagName)
            inputLayersHash.Add(layer.TagName, pGPValue)

            pParam = paramvalues.Element(m_icprnodeIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            layer = layers.Create("ICPRNode", True)
            layerFields = layer.Fields
            ' ICPR nodes need only TYPE; HYDROID, NAME and ISINCLUDED are optional. The worker
            ' uses the TYPE domain to recognise channel nodes.
            field = layerFields.Create("HYDROID", ApField.ApFieldMustExist.ApNo)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("NAME", ApField.ApFieldMustExist.ApNo)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("TYPE", ApField.ApFieldMustExist.ApYes)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("ISINCLUDED", ApField.ApFieldMustExist.ApNo)
            layerFields.Add(field, field.TagName)
            layers.Add(layer, layer.TagName)
            inputLayersHash.Add(layer.TagName, pGPValue)

            pParam = paramvalues.Element(m_hepIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            layer = layers.Create("HYDRAULIC_ELEMENT_POINT", True)
            layerFields = layer.Fields
            ' All three HEP fields are required, because the HEP pass reads JUNCTIONID,
            ' SUBELEMENTID and SUBELEMENT_TYPE from every feature it visits.
            field = layerFields.Create("SUBELEMENTID", ApField.ApFieldMustExist.ApYes)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("JUNCTIONID", ApField.ApFieldMustExist.ApYes)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("SUBELEMENT_TYPE", ApField.ApFieldMustExist.ApYes)
            layerFields.Add(field, field.TagName)
            layers.Add(layer, layer.TagName)
            inputLayersHash.Add(layer.TagName, pGPValue)

            pParam = paramvalues.Element(m_icprlinkIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            layer = layers.Create("ICPRLink", True)
            layerFields = layer.Fields
            ' Every ICPR Link field is optional here; the worker still reads their indexes after
            ' UpdateFieldsIndex, and it writes each inserted link through them.
            field = layerFields.Create("HYDROID", ApField.ApFieldMustExist.ApNo)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("NAME", ApField.ApFieldMustExist.ApNo)
            layerFields.Add(field, field.TagName)
            field = layerFields.Create("TYPE", ApField.ApFieldMustExist.ApNo)
            layerFields.Add(field, field.TagName)
            layerFields.Add(field, field.TagName)
            layers.Add(layer, layer.TagName)
            inputLayersHash.Add(layer.TagName, pGPValue)

            Dim errMessage As String = ""
            ' Resolves every descriptor against its GP value into layers the worker can open. Any
            ' problem is reported through errMessage instead of an exception.
            Dim inLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, _
                 m_configNodeName, m_ahProjName, layers, _
                 inputLayersHash, errMessage, Nothing, "", False)

            ' A non-empty errMessage stops the run before any data is touched, and the text is
            ' reported as an error.
            If (errMessage <> "") Then
                message.AddError(2, errMessage)
                Return
            End If

            'get LinkTypeDict
            Dim icprLinksHash As New Hashtable
            ' Reads the ICPRLinks list under the ICPR function node. Each child is expected to
            ' carry Name and Type attributes, and a missing attribute would raise inside the loop
            ' and end in the outer Catch.
            Dim pNode As Xml.XmlNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "ICPR", "ICPRLinks", "", "")
            If pNode Is Nothing Then
                message.AddError(2, "Node ApFunction(ICPR)/ICPRLinks not found in Arc Hydro configuration.")
                Return
            End If
            Dim i As Integer
            Dim pNode1, pNode2 As Xml.XmlNode
            ' Builds a Name to Type table, in which a repeated Name keeps the first Type seen. For
            ' example, two children both named PIPE with types A and B leave PIPE mapped to A. The
            ' worker uses these Type strings as link name prefixes.
            For i = 0 To pNode.ChildNodes.Count - 1
                pNode1 = pNode.ChildNodes.Item(i)
                If Not icprLinksHash.ContainsKey(pNode1.Attributes.GetNamedItem("Name").Value) Then
                    icprLinksHash.Add(pNode1.Attributes.GetNamedItem("Name").Value, pNode1.Attributes.GetNamedItem("Type").Value)
                End If
            Next

            ' Builds the node type table the same way; the run stops with an error if the
            ' ICPRNodes section is missing.
            Dim icprNodesHash As New Hashtable
            pNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "ICPR", "ICPRNodes", "", "")
            If pNode Is Nothing Then
                message.AddError(2, "Node ApFunction(ICPR)/ICPRNodes not found in Arc Hydro configuration.")
                Return
            End If
            For i = 0 To pNode.ChildNodes.Count - 1
                pNode2 = pNode.ChildNodes.Item(i)
                If Not icprNodesHash.ContainsKey(pNode2.Attributes.GetNamedItem("Name").Value) Then
                    icprNodesHash.Add(pNode2.Attributes.GetNamedItem("Name").Value, pNode2.Attributes.GetNamedItem("Type").Value)
                End If
            Next

            ' errMessage is passed ByRef and is the only channel for failure text; the worker's
            ' return value is discarded.
            GenerateICPRLinkWk(m_apProgMgr, inLayers, icprLinksHash, icprNodesHash, _
                pDebugLevel, trackcancel, message, errMessage)

            ' Any text left in errMessage after the worker is reported as an error.
            If errMessage <> "" Then
                message.AddError(2, errMessage)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' Unexpected exceptions are both logged and reported, with full stack text, as tool
            ' errors.
            message.AddError(2, ex.ToString)
        End Try
    End Sub
#End Region

#Region "IGPFunction2 Members"


    ''' <summary>
    ''' No body, so it returns Nothing, the same as GetRenderer.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function

    ''' <summary>
    ''' The wrappers from here on add no behaviour; each returns or calls its interface counterpart.
    ''' </summary>
    Public ReadOnly Property ParameterInfo1 As ESRI.ArcGIS.esriSystem.IArray

        Get
            Return ParameterInfo
        End Get

    End Property

    Public ReadOnly Property DialogCLSID1 As ESRI.ArcGIS.esriSystem.UID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1 As String
        Get
            Return DisplayName
        End Get
    End Property

    ''' <summary>
    ''' Forwards to Execute, so both entry points run the same pipeline.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1 As ESRI.ArcGIS.esriSystem.IName
        Get
            Return FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1 As Integer
        Get
            Return HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1 As String
        Get
            Return HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Return IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1 As String
        Get
            Return MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1 As String
        Get
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' Forwards to Validate, including its lazy construction of the parameter list.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function


    ''' <summary>
    ''' Regenerates all ICPR links in four phases that share one buffer, one unique ID generator and
    ''' the cursor variables. First it deletes existing links; next it splits group links around
    ''' structure seed points; then it stages structure group links in a temporary file geodatabase,
    ''' typing them DROP STRUCTURE or PIPE, and appends or splits them at channel nodes; last it
    ''' runs a pass keyed on hydraulic element points. On failure it returns the message and also
    ''' stores it in exMessage; on success it returns a fixed message.
    ''' </summary>
    Public Function GenerateICPRLinkWk(ByVal apProgMgr As ApProgworkMgr, ByVal apLayers As ApLayers, _
                                      ByVal icprLinksHash As Hashtable, ByVal icprNodesHash As Hashtable, _
                                      ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                      ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
                                      ByRef exMessage As String) As String

        Dim dirPath As String
        ' Declared outside the Try so that the Catch can end an open edit session, and the cursors
        ' are declared here so the Finally can release them.
        Dim gpUtil As IGPUtilities2 = Nothing
        Dim fSeedPntCursor As IFeatureCursor = Nothing
        Dim pFCur2 As IFeatureCursor = Nothing
        Dim fCur As IFeatureCursor = Nothing
        Dim linkCursor As IFeatureCursor = Nothing
        Dim fCursor As IFeatureCursor = Nothing
        Dim structureEdgeFeatCur As IFeatureCursor = Nothing
        ' Hold the geoprocessor's original settings so the Finally block can restore them, even
        ' when the function returns early.
        Dim addOutputsToMap As Boolean
        Dim overwriteOutput As Boolean

        ' Buffer distance in the data's map units, used around seeds, links and junctions to find
        ' touching features. It is also the tolerance given to SplitAtPoints.
        Dim curSize1 As Double = 0.005

        Try
            'create gputils2
            gpUtil = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            Dim apUtils As New ApUtilsGen
            ' The geoprocessor settings are saved and changed only when a shared geoprocessor
            ' exists.
            If Not ApConfigGP.GeoProcessor Is Nothing Then

                addOutputsToMap = ApConfigGP.GeoProcessor.AddOutputsToMap
                overwriteOutput = ApConfigGP.GeoProcessor.OverwriteOutput

                ' Outputs are kept off the map so the many intermediate views and copies are not
                ' added to it. Overwriting lets repeated runs replace the staging datasets of the
                ' same names.
                ApConfigGP.GeoProcessor.AddOutputsToMap = False
                ApConfigGP.GeoProcessor.OverwriteOutput = True

            End If

            'get input layers
            'icprLink ApLayer
            Dim icprLinkAL, groupBasinAL, seedpointAL, groupLinkAL, hydroEdgeAL, hydroJunctionAL As ApLayer
            Dim groupJunctionAL, icprNodeAL, hydraulicElementPointAL As ApLayer

            ' The ICPR Link layer is fetched first because its existing records are cleared before
            ' anything else is read.
            icprLinkAL = apLayers.GetApLayerByTagName("ICPRLink")

            'delete all records in ICPRLink that will be created
            Dim argArray As ESRI.ArcGIS.esriSystem.IVariantArray
            ' Removes every existing ICPR link, so each run rebuilds the class from scratch. If
            ' the delete fails, the function returns before opening any edit session.
            Try
                argArray = New ESRI.ArcGIS.esriSystem.VarArray
                argArray.Add(icprLinkAL.FullDataPathFC)
                ApConfigGP.GeoProcessor.Execute("DeleteFeatures_management", argArray, trackcancel)
            Catch ex As Exception
                exMessage = "Cannot delete existing records in ICPR Link feature class."
                Return exMessage
            End Try

            ' Staging datasets go to a fresh file geodatabase in the temporary workspace, so
            ' intermediate copies never collide with the user's data.
            Dim myGDBWSName As String = RasterHelper.GetTempRasterWorkspace("")
            Dim GDBName As String = "AHICPR"
            Dim gdbCreated As Boolean

            ' Picks an unused name based on AHICPR with a .gdb extension, searching up to the
            ' given limit.
            GDBName = ESRI.PRIREFEN.ApHydro.ApConfig.GetUniqueDirName(myGDBWSName, GDBName, dirPath, ".gdb", False, 10000)
            ' Opens or creates that geodatabase; dirPath becomes its folder path and is the prefix
            ' for every staging dataset name below.
            dirPath = CType(apUtils.Try2OpenOrCreateFileGDB(myGDBWSName, GDBName, 0, gdbCreated, Nothing, True), IWorkspace).PathName

            ' A trailing backslash is added so that dirPath plus a dataset name forms a valid
            ' path, for example a folder path followed by ICPRLink_staging.
            If Not dirPath.EndsWith("\") Then
                dirPath += "\"
            End If

            groupBasinAL = apLayers.GetApLayerByTagName("GroupBasin")
            ' The feature class is read from the resolved map layer; group basins are used only as
            ' an outline in the structure selection.
            Dim groupBasinFC As IFeatureClass = (CType(groupBasinAL.pLayer, IFeatureLayer)).FeatureClass

            seedpointAL = apLayers.GetApLayerByTagName("ICPRSeedPoint")
            Dim seedpointFC As IFeatureClass = (CType(seedpointAL.pLayer, IFeatureLayer)).FeatureClass
            ' Refreshes each ApField's index against the actual feature class. Every later
            ' Value(field.index) read and write depends on this running first.
            seedpointAL.Fields.UpdateFieldsIndex(seedpointFC)
            Dim seedPointTypeField As ApField = seedpointAL.Fields.GetApFieldByTagName("TYPE")

            groupLinkAL = apLayers.GetApLayerByTagName("GroupLink")
            Dim groupLinkFC As IFeatureClass = (CType(groupLinkAL.pLayer, IFeatureLayer)).FeatureClass

            hydroEdgeAL = apLayers.GetApLayerByTagName("HydroEdge")
            Dim hydroEdgeFC As IFeatureClass = (CType(hydroEdgeAL.pLayer, IFeatureLayer)).FeatureClass
            hydroEdgeAL.Fields.UpdateFieldsIndex(hydroEdgeFC)
            ' Optional on hydro edges; only its Name is used, to build the CON/CHAN where clause.
            Dim hydroEdgeTypeDescField As ApField = hydroEdgeAL.Fields.GetApFieldByTagName("HYDROEDGE_HYDRAULIC_TYPE_DESC")
            Dim hydroEdgeHydroIDField As ApField = hydroEdgeAL.Fields.GetApFieldByTagName("HYDROID")
            Dim hydroEdgeFlowDirField As ApField = hydroEdgeAL.Fields.GetApFieldByTagName("FLOWDIR")

            hydroJunctionAL = apLayers.GetApLayerByTagName("HydroJunction")
            Dim hydroJunctionFC As IFeatureClass = (CType(hydroJunctionAL.pLayer, IFeatureLayer)).FeatureClass
            hydroJunctionAL.Fields.UpdateFieldsIndex(hydroJunctionFC)
            ' Only this field's Name is used, to select control structure junctions in the CS
            ' view.
            Dim hydroJunctionTypeDescField As ApField = hydroJunctionAL.Fields.GetApFieldByTagName("HYDRAULIC_TYPE_DESC")
            Dim hydroJunctionJTypeDescField As ApField = hydroJunctionAL.Fields.GetApFieldByTagName("JUNCTION_TYPE_DESC")
            ' Used by name in the HEP pass to find a junction by its HydroID.
            Dim hydroJHydroIDField As ApField = hydroJunctionAL.Fields.GetApFieldByTagName("HYDROID")

            groupJunctionAL = apLayers.GetApLayerByTagName("GroupJunction")
            Dim groupJunctionFC As IFeatureClass = (CType(groupJunctionAL.pLayer, IFeatureLayer)).FeatureClass
            groupJunctionAL.Fields.UpdateFieldsIndex(groupJunctionFC)
            ' Resolved for completeness; the worker does not read group junction values.
            Dim groupJunType As ApField = groupJunctionAL.Fields.GetApFieldByTagName("FTYPE")

            icprNodeAL = apLayers.GetApLayerByTagName("ICPRNode")
            Dim icprNodeFC As IFeatureClass = (CType(icprNodeAL.pLayer, IFeatureLayer)).FeatureClass
            icprNodeAL.Fields.UpdateFieldsIndex(icprNodeFC)
            Dim icprISINCLUDEDField As ApField = icprNodeAL.Fields.GetApFieldByTagName("ISINCLUDED")
            Dim icprNodeHydroIDField As ApField = icprNodeAL.Fields.GetApFieldByTagName("HYDROID")
            Dim icprNodeNameField As ApField = icprNodeAL.Fields.GetApFieldByTagName("NAME")
            Dim icprNodeTypeField As ApField = icprNodeAL.Fields.GetApFieldByTagName("TYPE")

            ' The node TYPE domain is needed to translate stored codes into names such as CHANNEL.
            ' Without it, no node is recognised as a channel node.
            Dim icprNodeCodeValueDomain As ICodedValueDomain = CType(icprNodeFC.Fields.Field(icprNodeTypeField.index).Domain, ICodedValueDomain)
            Dim icprNodeDomainName As String
            If icprNodeCodeValueDomain Is Nothing Then
                If Not messages Is Nothing Then
                    messages.AddWarning("ICPR Node Type domain is not set. Trying to use domain from workspace instead.")
                End If
                ' The fallback domain name comes from the configured field, or from the fixed
                ' default when the configuration gives none.
                icprNodeDomainName = icprNodeTypeField.DomainName
                If (icprNodeDomainName = "") Then
                    icprNodeDomainName = "dICPR_NODETYPE"
                End If
                ' Becomes True when a domain was found in the node's own workspace or copied into
                ' it, and only then is the domain assigned to the field below.
                Dim isAssigned As Boolean = False
                Dim oSchemaWorkspace As IWorkspace
                Dim workspaceDomains As IWorkspaceDomains = CType(CType(icprNodeFC, IDataset).Workspace, IWorkspaceDomains)
                If Not workspaceDomains Is Nothing Then
                    ' Looks first in the workspace that holds the ICPR Node class.
                    icprNodeCodeValueDomain = workspaceDomains.DomainByName(icprNodeDomainName)
                    If icprNodeCodeValueDomain Is Nothing Then
                        ' If the domain is not there, the configured schema workspace is searched,
                        ' and a domain found there is copied into the node workspace so the field
                        ' can reference it.
                        oSchemaWorkspace = apProgMgr.GetSchemaWorkspace(ApConfig.ConfigNodeName(""))
                        If Not oSchemaWorkspace Is Nothing Then
                            workspaceDomains = CType(oSchemaWorkspace, IWorkspaceDomains)
                            icprNodeCodeValueDomain = workspaceDomains.DomainByName(icprNodeDomainName)
                            If Not icprNodeCodeValueDomain Is Nothing Then
                                CType(CType(icprNodeFC, IDataset).Workspace, IWorkspaceDomains).AddDomain(icprNodeCodeValueDomain)
                                isAssigned = True
                                If Not messages Is Nothing Then
                                    messages.AddWarning("ICPR Node Type Domain copied from Schema Database.")
                                End If
                            End If
                        End If
                    Else
                        isAssigned = True
                    End If
                    ' Assigns the found domain to the TYPE field for all subtypes (empty subtype
                    ' argument), so later runs find it directly on the field.
                    If Not icprNodeCodeValueDomain Is Nothing Then
                        If isAssigned = True Then
                            argArray = New ESRI.ArcGIS.esriSystem.VarArray
                            argArray.Add(icprNodeAL.FullDataPathFC)
                            argArray.Add(icprNodeTypeField.Name)
                            argArray.Add(icprNodeDomainName)
                            argArray.Add("")
                            ApConfigGP.GeoProcessor.Execute("AssignDomainToField_management", argArray, trackcancel)
                            If Not messages Is Nothing Then
                                messages.AddWarning(icprNodeDomainName + " domain has been assigned to the field " _
                                    + icprNodeTypeField.Name + ". You may need to remove and readd the layer " _
                                    + icprNodeAL.Name + " to unlock the attributes table and reset its source.")
                            End If
                        End If
                    End If
                End If
            End If
            ' If no domain can be found anywhere, node types stay as raw codes, the channel checks
            ' never match, and the user is warned.
            If icprNodeCodeValueDomain Is Nothing Then
                If Not messages Is Nothing Then
                    messages.AddWarning("ICPR Node Type domain is not set. The fields Type and Name will not be populated.")
                End If
            End If

            hydraulicElementPointAL = apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
            Dim hydraulicElementPointFC As IFeatureClass = (CType(hydraulicElementPointAL.pLayer, IFeatureLayer)).FeatureClass
            hydraulicElementPointAL.Fields.UpdateFieldsIndex(hydraulicElementPointFC)
            ' HEP fields used by the final pass: JUNCTIONID, SUBELEMENTID and SUBELEMENT_TYPE.
            Dim hepJunctionIDField As ApField = hydraulicElementPointAL.Fields.GetApFieldByTagName("JUNCTIONID")
            Dim hepSubElementIDField As ApField = hydraulicElementPointAL.Fields.GetApFieldByTagName("SUBELEMENTID")
            Dim hepSubElementTypeField As ApField = hydraulicElementPointAL.Fields.GetApFieldByTagName("SUBELEMENT_TYPE")

            Dim icprLinkFC As IFeatureClass = (CType(icprLinkAL.pLayer, IFeatureLayer)).FeatureClass
            ' Refreshed so that the HYDROID, NAME and TYPE indexes used for every insert match the
            ' link class.
            icprLinkAL.Fields.UpdateFieldsIndex(icprLinkFC)
            Dim icprLinkHydroIDField As ApField = icprLinkAL.Fields.GetApFieldByTagName("HYDROID")
            Dim icprLinkNameField As ApField = icprLinkAL.Fields.GetApFieldByTagName("NAME")
            Dim icprLinkTypeField As ApField = icprLinkAL.Fields.GetApFieldByTagName("TYPE")
            ' The link TYPE domain maps names such as WEIR, PIPE, CHANNEL and DROP STRUCTURE to
            ' the codes stored in TYPE. The same fallback chain as for nodes applies when the
            ' field has none.
            Dim icprLinkCodeValueDomain As ICodedValueDomain = CType(icprLinkFC.Fields.Field(icprLinkTypeField.index).Domain, ICodedValueDomain)
            Dim icprLinkDomainName As String
            If icprLinkCodeValueDomain Is Nothing Then
                If Not messages Is Nothing Then
                    messages.AddWarning("ICPR Link Type domain is not set. Trying to use domain from workspace instead.")
                End If
                icprLinkDomainName = icprLinkTypeField.DomainName
                If (icprLinkDomainName = "") Then
                    icprLinkDomainName = "dICPR_LINKTYPE"
                End If
                Dim isAssigned As Boolean = False
                Dim oSchemaWorkspace As IWorkspace
                Dim workspaceDomains As IWorkspaceDomains = CType(CType(icprLinkFC, IDataset).Workspace, IWorkspaceDomains)
                If Not workspaceDomains Is Nothing Then
                    icprLinkCodeValueDomain = workspaceDomains.DomainByName(icprLinkDomainName)
                    If icprLinkCodeValueDomain Is Nothing Then
                        oSchemaWorkspace = apProgMgr.GetSchemaWorkspace(ApConfig.ConfigNodeName(""))
                        If Not oSchemaWorkspace Is Nothing Then
                            workspaceDomains = CType(oSchemaWorkspace, IWorkspaceDomains)
                            icprLinkCodeValueDomain = workspaceDomains.DomainByName(icprLinkDomainName)
                            If Not icprLinkCodeValueDomain Is Nothing Then
                                CType(CType(icprLinkFC, IDataset).Workspace, IWorkspaceDomains).AddDomain(icprLinkCodeValueDomain)
                                isAssigned = True
                                If Not messages Is Nothing Then
                                    messages.AddWarning("ICPR Link Type Domain copied from Schema Database.")
                                End If
                            End If
                        End If
                    Else
                        isAssigned = True
                    End If
                    If Not icprLinkCodeValueDomain Is Nothing Then
                        If isAssigned = True Then
                            argArray = New ESRI.ArcGIS.esriSystem.VarArray
                            argArray.Add(icprLinkAL.FullDataPathFC)
                            argArray.Add(icprLinkTypeField.Name)
                            argArray.Add(icprLinkDomainName)
                            argArray.Add("")
                            ApConfigGP.GeoProcessor.Execute("AssignDomainToField_management", argArray, trackcancel)
                            If Not messages Is Nothing Then
                                messages.AddWarning(icprLinkDomainName + " domain has been assigned to the field " _
                                    + icprLinkTypeField.Name + ". You may need to remove and readd the layer " _
                                    + icprLinkAL.Name + " to unlock its attributes table and reset its source.")
                            End If
                        End If
                    End If
                End If
            End If
            ' Without a link domain every link code below stays Nothing, so inserted links get no
            ' type and an empty name prefix.
            If icprLinkCodeValueDomain Is Nothing Then
                If Not messages Is Nothing Then
                    messages.AddWarning("ICPR Link domain is not set.")
                End If
            End If

            ' set up UniqueID tables
            Dim curDs As IDataset = CType(icprLinkFC, IDataset)
            ' Prepares the unique ID bookkeeping tables in the link workspace before any ID is
            ' requested.
            apProgMgr.CreateUniqueIdTables(curDs.Workspace, CStr(0), _
                CStr(1), "LAYERKEY", "HYDROID", "LAYERNAME", "")
            Dim uidGen As ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen = Nothing
            If (uidGen Is Nothing) Then
                ' The generator is created late-bound by its registered class name; each insert
                ' below asks it for one new HYDROID.
                uidGen = CreateObject("ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen")
            End If
            ' Returns before any edit session is opened, so no partial links are written if the
            ' generator is unavailable.
            If (uidGen Is Nothing) Then
                exMessage = "ApUniqueIDMgr not found..."
                If Not messages Is Nothing Then
                    messages.AddWarning(exMessage)
                End If
                Return exMessage
            End If

            Dim icprDrop As String
            If (Not icprNodeCodeValueDomain Is Nothing) Then
                Dim icprNodeTypeCode As String = GDBHelper.ReturnCodedValueDomainCode(icprNodeCodeValueDomain, "STAGE/AREA", exMessage)
                Dim icprNodeTypeName As String = GDBHelper.ReturnCodedValueDomainName(icprNodeCodeValueDomain, icprNodeTypeCode, exMessage)
                icprDrop = CStr(icprNodesHash.Item(icprNodeTypeName))
            End If


            ' First edit session, covering the seed point phase. It is closed with False after the
            ' loop and with True if the user cancels.
            gpUtil.SetupEditSession(icprLinkFC)
            ' One buffer serves every insert; each insert sets shape, type, HydroID and name
            ' again, so nothing carries over from the previous feature except unset fields.
            Dim buffer As IFeatureBuffer = icprLinkFC.CreateFeatureBuffer()
            ' Buffered insert cursor; rows reach the table when Flush is called or the cursor is
            ' released.
            fCur = icprLinkFC.Insert(True)

            'loop through ICPRSeedPoint that are Weir, Barrel or Bridge
            'create links from the seed points along the nearby group links
            Dim fQueryFilter As IQueryFilter = New QueryFilterClass
            ' Only seed points whose TYPE text is WEIR, BARREL or BRIDGE are visited.
            fQueryFilter.WhereClause = seedPointTypeField.Name & " in ('WEIR','BARREL','BRIDGE')"
            Dim seedCount As Long = seedpointFC.FeatureCount(fQueryFilter)
            Dim stepProg As IStepProgressor = Nothing
            If Not trackcancel Is Nothing Then
                stepProg = CType(trackcancel, IStepProgressor)
            End If
            If Not stepProg Is Nothing Then
                stepProg.MinRange = 0
                ' The range is twice the seed count, so the later structure loop can keep stepping
                ' the same bar. For example, 40 seeds give a range of 0 to 80.
                stepProg.MaxRange = CInt(seedCount * 2)
                stepProg.StepValue = 1
                stepProg.Message = "Processing WEIR, BARREL and BRIDGE seed points..."
                stepProg.Position = 0
                stepProg.Show()
            End If
            If Not messages Is Nothing Then
                messages.AddMessage("Creating ICPR Links by looping through Weir, Barrel and Bridge type ICPR Seed Point features...")
            End If
            ' Non-recycling cursor, so each feature returned stays valid while its shape is
            ' copied.
            fSeedPntCursor = seedpointFC.Search(fQueryFilter, False)
            Dim icprSeed As IFeature = fSeedPntCursor.NextFeature

            Dim count As Long
            Dim thisFType As String
            Dim iQueryFilter As IQueryFilter
            Dim topoOperator As ITopologicalOperator
            Dim iGeometry As IGeometry
            Dim pFeatCursor As IFeatureCursor
            Dim pFeat As IFeature
            Dim iMultipoint As IPointCollection
            Dim pFeature2 As IFeature
            Dim iPolycurve2 As IPolycurve2 = Nothing
            Dim iSplitEnum As IEnumSplitPoint = Nothing
            Dim iGeometryCol As IGeometryCollection = Nothing
            Dim iTopologicalOperator As ITopologicalOperator2 = Nothing
            Dim i As Integer

            Dim icprLinkWeirCode As String
            Dim icprLinkFromWeirToWeir As String
            Dim icprLinkChannelCode As String
            Dim icprLinkFromWeirToChannel As String
            Dim icprLinkPipeCode As String
            Dim icprLinkFromPipeToPipe As String
            Dim icprLinkDropCode As String
            Dim icprLinkFromDropToDrop As String
            Dim icprLinkBridgeCode As String
            Dim icprLinkFromBridgeToPipe As String


            ' For each link type name the stored code is found, turned back into its domain name,
            ' and that name is looked up in the configured ICPRLinks table. The resulting Type
            ' string becomes the prefix of the link NAME.
            If (Not icprLinkCodeValueDomain Is Nothing) Then
                Dim icprLinkName As String
                icprLinkWeirCode = GDBHelper.ReturnCodedValueDomainCode(icprLinkCodeValueDomain, "WEIR", exMessage)
                icprLinkName = GDBHelper.ReturnCodedValueDomainName(icprLinkCodeValueDomain, icprLinkWeirCode, exMessage)
                icprLinkFromWeirToWeir = CStr(icprLinksHash.Item(icprLinkName))

                icprLinkChannelCode = GDBHelper.ReturnCodedValueDomainCode(icprLinkCodeValueDomain, "CHANNEL", exMessage)
                icprLinkName = GDBHelper.ReturnCodedValueDomainName(icprLinkCodeValueDomain, icprLinkChannelCode, exMessage)
                icprLinkFromWeirToChannel = CStr(icprLinksHash.Item(icprLinkName))

                icprLinkPipeCode = GDBHelper.ReturnCodedValueDomainCode(icprLinkCodeValueDomain, "PIPE", exMessage)
                icprLinkName = GDBHelper.ReturnCodedValueDomainName(icprLinkCodeValueDomain, icprLinkPipeCode, exMessage)
                icprLinkFromPipeToPipe = CStr(icprLinksHash.Item(icprLinkName))

                icprLinkDropCode = GDBHelper.ReturnCodedValueDomainCode(icprLinkCodeValueDomain, "DROP STRUCTURE", exMessage)
                icprLinkName = GDBHelper.ReturnCodedValueDomainName(icprLinkCodeValueDomain, icprLinkDropCode, exMessage)
                icprLinkFromDropToDrop = CStr(icprLinksHash.Item(icprLinkName))

                ' Bridge seeds use the PIPE code and the PIPE prefix, so bridge links are written
                ' as PIPE links.
                icprLinkBridgeCode = GDBHelper.ReturnCodedValueDomainCode(icprLinkCodeValueDomain, "PIPE", exMessage)
                icprLinkName = GDBHelper.ReturnCodedValueDomainName(icprLinkCodeValueDomain, icprLinkBridgeCode, exMessage)
                icprLinkFromBridgeToPipe = CStr(icprLinksHash.Item(icprLinkName))
            End If

            Dim defaultChannelTypeStr As String
            If (Not icprNodeCodeValueDomain Is Nothing) Then
                ' The CHANNEL code of the node domain; it later builds the where clause for the
                ' channel node view.
                defaultChannelTypeStr = GDBHelper.ReturnCodedValueDomainCode(icprNodeCodeValueDomain, "CHANNEL", exMessage)
            End If

            Dim icprEdgeType As String
            Dim icprEdgeTypeConvert As String

            Dim idHash As New Hashtable

            Dim countBufferCrossedFeatureClass As Long
            Dim countBuffer1 As Long = 0

            ' For each structure seed, the first group link within the buffer distance is found
            ' and turned into one or more ICPR links. Parts holding the seed get the structure
            ' type, and the other parts become CHANNEL.
            While Not icprSeed Is Nothing
                thisFType = CStr(icprSeed.Value(seedPointTypeField.index))
                ' The query filter restricts TYPE to these three values, so one case always
                ' matches.
                Select Case thisFType
                    Case "WEIR"
                        icprEdgeType = icprLinkWeirCode
                        icprEdgeTypeConvert = icprLinkFromWeirToWeir

                    Case "BARREL"
                        icprEdgeType = icprLinkPipeCode
                        icprEdgeTypeConvert = icprLinkFromPipeToPipe

                    Case "BRIDGE"
                        icprEdgeType = icprLinkBridgeCode
                        icprEdgeTypeConvert = icprLinkFromBridgeToPipe

                End Select
                ' Cancelling ends the edit session with True and returns the message, discarding
                ' links not yet flushed in this phase.
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        gpUtil.CleanupEditSession(True)
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If

                ' Buffering the seed point turns it into a small polygon, so group links passing
                ' within the distance count as intersecting.
                topoOperator = CType(icprSeed.ShapeCopy, ITopologicalOperator)
                iGeometry = topoOperator.Buffer(curSize1)
                pFeatCursor = GDBHelper.SpatialQuery(groupLinkFC, iGeometry, _
                    esriSpatialRelEnum.esriSpatialRelIntersects, countBufferCrossedFeatureClass, exMessage)
                ' Only the first intersecting group link is used; a seed touching several group
                ' links produces links from one of them.
                pFeat = pFeatCursor.NextFeature
                iMultipoint = New MultipointClass
                If Not pFeat Is Nothing Then
                    ' The group link itself is buffered to find the ICPR nodes lying on or near
                    ' it.
                    topoOperator = CType(pFeat.ShapeCopy, ITopologicalOperator)
                    iGeometry = topoOperator.Buffer(curSize1)
                    pFCur2 = GDBHelper.SpatialQuery(icprNodeFC, iGeometry, _
                        esriSpatialRelEnum.esriSpatialRelIntersects, countBufferCrossedFeatureClass, exMessage)
                    pFeature2 = pFCur2.NextFeature
                    While Not pFeature2 Is Nothing
                        ' A node is a split point only if its TYPE is not null and its domain name
                        ' equals CHANNEL, ignoring case. Without a node domain no split points are
                        ' collected.
                        If Not IsDBNull(pFeature2.Value(icprNodeTypeField.index)) Then
                            Dim tmpSubType As String = CStr(pFeature2.Value(icprNodeTypeField.index))
                            If (Not icprNodeCodeValueDomain Is Nothing) Then
                                Dim subTypeName As String
                                subTypeName = GDBHelper.ReturnCodedValueDomainName(icprNodeCodeValueDomain, tmpSubType, exMessage)
                                If (StrComp(subTypeName, "CHANNEL", CompareMethod.Text) = 0) Then
                                    iMultipoint.AddPoint(CType(pFeature2.ShapeCopy, IPoint))
                                End If
                            End If
                        End If
                        pFeature2 = pFCur2.NextFeature
                    End While
                    ' Releases the node cursor and the temporary geometries at once, so their COM
                    ' references do not pile up over many seeds.
                    If Not pFCur2 Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCur2)
                        pFCur2 = Nothing
                    End If
                    If Not topoOperator Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(topoOperator)
                        topoOperator = Nothing
                    End If
                    If Not iGeometry Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(iGeometry)
                        iGeometry = Nothing
                    End If
                    If Not pFeatCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                        pFeatCursor = Nothing
                    End If
                    ' With no channel node on the group link, the whole link becomes one ICPR link
                    ' of the seed's structure type.
                    If iMultipoint.PointCount = 0 Then
                        buffer.Shape = pFeat.ShapeCopy
                        buffer.Value(icprLinkTypeField.index) = icprEdgeType
                        Dim uniqueIDs() As Double = Nothing
                        ' Requests exactly one new HYDROID for the link class; element 0 of the
                        ' returned array is that ID.
                        uidGen.GetUniqueIDs(curDs.Name, CType(icprLinkFC, ITable), _
                            1, uniqueIDs, "HYDROID", "", "")

                        buffer.Value(icprLinkHydroIDField.index) = uniqueIDs(0)
                        ' NAME is the configured prefix followed by the HydroID, so a prefix P and
                        ' ID 57 give P57.
                        buffer.Value(icprLinkNameField.index) = icprEdgeTypeConvert & uniqueIDs(0)

                        fCur.InsertFeature(buffer)
                        countBuffer1 = countBuffer1 + 1
                        count = count + 1
                    Else
                        ' Splits a copy of the group link at every channel node. Projection onto
                        ' the line and a new part per split let each segment become its own
                        ' feature.
                        iPolycurve2 = CType(pFeat.ShapeCopy, IPolycurve2)
                        ' Arguments: project the points onto the curve, create separate parts, and
                        ' use curSize1 as the split tolerance.
                        iSplitEnum = iPolycurve2.SplitAtPoints(iMultipoint.EnumVertices, True, True, curSize1)
                        iGeometryCol = CType(iPolycurve2, IGeometryCollection)
                        ' For example, two channel nodes inside the link give three parts, and
                        ' each part becomes one ICPR link.
                        Dim tmpNumberAfterSpliting As Integer = iGeometryCol.GeometryCount

                        For i = 0 To (tmpNumberAfterSpliting - 1)
                            Dim tmpGeoColl As IGeometryCollection = New PolylineClass
                            tmpGeoColl.AddGeometry(iGeometryCol.Geometry(i))
                            buffer.Shape = CType(tmpGeoColl, IGeometry)
                            Dim iRelationalOperator As IRelationalOperator = tmpGeoColl

                            Dim uniqueIDs() As Double = Nothing
                            uidGen.GetUniqueIDs(curDs.Name, CType(icprLinkFC, ITable), _
                                1, uniqueIDs, "HYDROID", "", "")

                            buffer.Value(icprLinkHydroIDField.index) = uniqueIDs(0)
                            ' Only the part that contains the seed point keeps the structure type;
                            ' all other parts become CHANNEL links with the CHANNEL prefix.
                            If iRelationalOperator.Contains(icprSeed.ShapeCopy) Then
                                buffer.Value(icprLinkTypeField.index) = icprEdgeType
                                buffer.Value(icprLinkNameField.index) = icprEdgeTypeConvert & uniqueIDs(0)
                            Else
                                buffer.Value(icprLinkTypeField.index) = icprLinkChannelCode
                                buffer.Value(icprLinkNameField.index) = icprLinkFromWeirToChannel & uniqueIDs(0)
                            End If

                            ' A failed insert of one part is logged as a message, and the loop
                            ' continues with the next part.
                            Try
                                fCur.InsertFeature(buffer)

                            Catch ex As Exception
                                If Not messages Is Nothing Then
                                    messages.AddMessage(ex.ToString())
                                End If
                            End Try
                            countBuffer1 = countBuffer1 + 1
                            If Not tmpGeoColl Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(tmpGeoColl)
                                tmpGeoColl = Nothing
                            End If
                            count = count + 1

                        Next
                    End If

                    ' Flushes buffered inserts once 100 links have been counted since the last
                    ' flush, which bounds the size of the insert buffer.
                    If count = 100 Then
                        fCur.Flush()
                        count = 0
                    End If

                    ' The bar steps once per seed that touched a group link; seeds with no nearby
                    ' group link do not step.
                    If Not stepProg Is Nothing Then
                        stepProg.Step()
                    End If

                    If Not iSplitEnum Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(iSplitEnum)
                        iSplitEnum = Nothing
                    End If

                    If Not iGeometryCol Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(iGeometryCol)
                        iGeometryCol = Nothing
                    End If

                    If Not iMultipoint Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(iMultipoint)
                        iMultipoint = Nothing
                    End If

                    If Not iPolycurve2 Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(iPolycurve2)
                        iPolycurve2 = Nothing
                    End If

                    If Not iTopologicalOperator Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(iTopologicalOperator)
                        iTopologicalOperator = Nothing
                    End If

                End If
                ' Covers seeds with no intersecting group link, whose cursor was not released
                ' inside the branch above.
                If Not pFeatCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                    pFeatCursor = Nothing
                End If
                icprSeed = fSeedPntCursor.NextFeature()
            End While

            ' Writes any remaining buffered links and closes the edit session before the
            ' geoprocessing tools below read and append to the same class.
            If Not fCur Is Nothing Then
                fCur.Flush()
            End If
            gpUtil.CleanupEditSession(False)

            If Not fSeedPntCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fSeedPntCursor)
                fSeedPntCursor = Nothing
            End If
            GC.Collect()
            GC.WaitForPendingFinalizers()

            If Not stepProg Is Nothing Then
                stepProg.Hide()
            End If

            If Not messages Is Nothing Then
                ' countBuffer1 counts every inserted part, including the CHANNEL parts produced by
                ' splits.
                messages.AddMessage(CStr(countBuffer1) + " WEIR/PIPE/BRIDGE and CHANNEL types ICPR Link feature(s) created based on" _
                + " WEIR/BARREL/BRIDGE type Seed Point features.")
            End If

            If Not messages Is Nothing Then
                messages.AddMessage("Creating PIPE and DROP STRUCTURE type ICPR Links by looping through Hydro Edge" + _
                    " of hydraulic type CONDUIT...")
            End If

            If Not messages Is Nothing Then messages.AddMessage("Create linear structures view...")
            Dim argArray1 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray1 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray1.Add(hydroEdgeAL.FullDataPathFC)
            argArray1.Add(hydroEdgeAL.Name + "_structures")
            ' Feature layer of hydro edges whose hydraulic type description is CON or CHAN; these
            ' are the linear structures.
            argArray1.Add(hydroEdgeTypeDescField.Name + " IN ('CON','CHAN')")
            ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", argArray1, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Reselecting structure edges crossing group basin boundaries...")
            Dim argArray2 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray2 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray2.Add(hydroEdgeAL.Name + "_structures")
            ' Narrows the structure edges to those crossed by a group basin outline, that is,
            ' those spanning two basins.
            argArray2.Add("CROSSED_BY_THE_OUTLINE_OF")
            argArray2.Add(groupBasinAL.FullDataPathFC)
            argArray2.Add("")
            argArray2.Add("NEW_SELECTION")
            ApConfigGP.GeoProcessor.Execute("SelectLayerByLocation_management", argArray2, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Create Group Link view...")
            Dim argArray3 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray3 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray3.Add(groupLinkAL.FullDataPathFC)
            argArray3.Add(groupLinkAL.Name + "_view")
            argArray3.Add("")

            ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", argArray3, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Selecting Group Link containing selected structures edges...")
            Dim argArray4 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray4 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray4.Add(groupLinkAL.Name + "_view")
            ' Selects group links that fully contain one of those selected structure edges.
            argArray4.Add("CONTAINS")
            argArray4.Add(hydroEdgeAL.Name + "_structures")
            argArray4.Add("")
            argArray4.Add("NEW_SELECTION")
            ApConfigGP.GeoProcessor.Execute("SelectLayerByLocation_management", argArray4, trackcancel)

            Dim argArray3_1 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray3_1 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray3_1.Add(groupLinkAL.Name + "_view")
            ' A feature layer made from a layer with a selection holds only the selected features,
            ' so _structures is the set of structure group links.
            argArray3_1.Add(groupLinkAL.Name + "_structures")
            argArray3_1.Add("")
            ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", argArray3_1, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Create Control Structures junctions view...")
            Dim argArray5 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray5 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray5.Add(hydroJunctionAL.FullDataPathFC)
            argArray5.Add(hydroJunctionAL.Name + "_CS")
            ' Control structure junctions are those whose hydraulic type description is CS.
            argArray5.Add(hydroJunctionTypeDescField.Name + " = 'CS'")
            ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", argArray5, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Selecting structure Group Links containing Control Structures...")
            Dim argArray6 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray6 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray6.Add(groupLinkAL.Name + "_structures")
            ' Re-selects the structure group links down to those touching a control structure
            ' junction; these become DROP STRUCTURE links.
            argArray6.Add("INTERSECT")
            argArray6.Add(hydroJunctionAL.Name + "_CS")
            argArray6.Add("")
            argArray6.Add("NEW_SELECTION")
            ApConfigGP.GeoProcessor.Execute("SelectLayerByLocation_management", argArray6, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Copying linear structures Links of type Drop Structure...")
            Dim argArray7_1 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray7_1 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray7_1.Add(groupLinkAL.Name + "_structures")
            ' Copies only the selected drop structure group links into the staging class in the
            ' temporary geodatabase.
            argArray7_1.Add(dirPath + icprLinkAL.Name + "_staging")
            ApConfigGP.GeoProcessor.Execute("CopyFeatures_management", argArray7_1, trackcancel)

            Dim argArray7_2 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray7_2 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray7_2.Add(dirPath + icprLinkAL.Name + "_staging")
            ' HydroID is removed from the staging rows so that, once appended, these links have a
            ' null HYDROID and can be picked out later for fresh IDs.
            argArray7_2.Add("HydroID")
            ApConfigGP.GeoProcessor.Execute("DeleteField_management", argArray7_2, trackcancel)

            'add field icprLinkTypeField to icprLinkAL_staging
            GDBHelper.AddFieldToObjectClass(dirPath + icprLinkAL.Name + "_staging", icprLinkTypeField.Name, _
                        "SHORT", exMessage, False)

            Dim argArray7_3 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray7_3 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray7_3.Add(dirPath + icprLinkAL.Name + "_staging")
            argArray7_3.Add(icprLinkTypeField.Name)
            ' Every row in staging at this point is a drop structure, so all of them get the DROP
            ' STRUCTURE code.
            argArray7_3.Add(icprLinkDropCode)
            ApConfigGP.GeoProcessor.Execute("CalculateField_management", argArray7_3, trackcancel)

            Dim argArray7_4 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray7_4 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray7_4.Add(groupLinkAL.Name + "_structures")
            ' Inverts the selection to the structure group links that touch no control structure
            ' junction.
            argArray7_4.Add("SWITCH_SELECTION")
            argArray7_4.Add("")
            ApConfigGP.GeoProcessor.Execute("SelectLayerByAttribute_management", argArray7_4, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Appending linear structures Links of type pipe...")
            Dim argArray7 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray7 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray7.Add(groupLinkAL.Name + "_structures")
            argArray7.Add(dirPath + icprLinkAL.Name + "_staging")
            ' These are appended without a schema check. Their TYPE stays null, which is how the
            ' next steps tell them apart from the drop structures.
            argArray7.Add("NO_TEST")
            ApConfigGP.GeoProcessor.Execute("Append_management", argArray7, Nothing)

            Dim argArray8 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray8 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray8.Add(dirPath + icprLinkAL.Name + "_staging")
            argArray8.Add(icprLinkAL.Name + "staging_view")
            argArray8.Add("")
            ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", argArray8, trackcancel)

            Dim argArray8_1 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray8_1 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray8_1.Add(icprLinkAL.Name + "staging_view")
            argArray8_1.Add("NEW_SELECTION")
            ' Rows with a null TYPE are exactly the appended non-control links, and they are set
            ' to the PIPE code.
            argArray8_1.Add(icprLinkTypeField.Name & " is null")
            ApConfigGP.GeoProcessor.Execute("SelectLayerByAttribute_management", argArray8_1, trackcancel)

            Dim argArray9 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray9 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray9.Add(icprLinkAL.Name + "staging_view")
            argArray9.Add(icprLinkTypeField.Name)
            argArray9.Add(icprLinkPipeCode)
            ApConfigGP.GeoProcessor.Execute("CalculateField_management", argArray9, trackcancel)

            Dim argArrayStaging As ESRI.ArcGIS.esriSystem.IVariantArray
            argArrayStaging = New ESRI.ArcGIS.esriSystem.VarArray
            argArrayStaging.Add(icprLinkAL.Name + "staging_view")
            ' Clears the selection so the later location query sees every staging row.
            argArrayStaging.Add("CLEAR_SELECTION")
            argArrayStaging.Add("")
            ApConfigGP.GeoProcessor.Execute("SelectLayerByAttribute_management", argArrayStaging, trackcancel)

            'find icprNodeTypeField type
            Dim icprNodeTypeFieldType As String = ""
            ' Codes are quoted only when the node TYPE field is text or date. A code 3 gives TYPE
            ' = '3' for a text field and TYPE = 3 for a numeric field.
            Dim typeField As IField = icprNodeFC.Fields.Field(icprNodeFC.Fields.FindField(icprNodeTypeField.Name))
            If typeField.Type = esriFieldType.esriFieldTypeDate OrElse typeField.Type = esriFieldType.esriFieldTypeString Then
                icprNodeTypeFieldType = "'"
            End If
            If Not messages Is Nothing Then messages.AddMessage("Creating Channel ICPR Nodes view...")
            Dim argArray11 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11.Add(icprNodeAL.FullDataPathFC)
            argArray11.Add(icprNodeAL.Name + "_Channel")
            ' The channel node view keeps only nodes whose TYPE equals the CHANNEL code.
            argArray11.Add(icprNodeTypeField.Name + " = " & icprNodeTypeFieldType & defaultChannelTypeStr & icprNodeTypeFieldType)
            ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", argArray11, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Selecting links intersecting Channel Nodes...")
            Dim argArray11_1 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1.Add(icprLinkAL.Name + "staging_view")
            argArray11_1.Add("INTERSECT")
            argArray11_1.Add(icprNodeAL.Name + "_Channel")
            argArray11_1.Add("")
            argArray11_1.Add("NEW_SELECTION")
            ' Picks the staging links that touch a channel node; these need splitting and are
            ' handled after the bulk append.
            ApConfigGP.GeoProcessor.Execute("SelectLayerByLocation_management", argArray11_1, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Creating structures lines intersecting channel nodes view...")
            Dim argArray11_1_1 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_1 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_1.Add(icprLinkAL.Name + "staging_view")
            ' The selected staging links become their own layer, which is then copied to the _cp
            ' class.
            argArray11_1_1.Add(icprLinkAL.Name + "structurewithchannel")
            argArray11_1_1.Add("")
            ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", argArray11_1_1, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Copying linear structures intersecting channel nodes...")
            Dim argArray11_1_2 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_2 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_2.Add(icprLinkAL.Name + "structurewithchannel")
            argArray11_1_2.Add(dirPath + icprLinkAL.Name + "structwithchannel_cp")
            ApConfigGP.GeoProcessor.Execute("CopyFeatures_management", argArray11_1_2, trackcancel)

            Dim structwithchanlFC As IFeatureClass = gpUtil.OpenFeatureClassFromString(dirPath + icprLinkAL.Name + "structwithchannel_cp")
            ' The channel nodes are copied only when some structure link touches them, because
            ' only then does the split phase read them.
            If structwithchanlFC.FeatureCount(Nothing) > 0 Then
                If Not messages Is Nothing Then messages.AddMessage("Copying channel nodes...")
                Dim argArray11_1_4 As ESRI.ArcGIS.esriSystem.IVariantArray
                argArray11_1_4 = New ESRI.ArcGIS.esriSystem.VarArray
                argArray11_1_4.Add(icprNodeAL.Name + "_Channel")
                argArray11_1_4.Add(dirPath + icprNodeAL.Name + "_Channel_cp")
                ApConfigGP.GeoProcessor.Execute("CopyFeatures_management", argArray11_1_4, trackcancel)
            End If

            Dim argArray11_1_5 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_5 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_5.Add(icprLinkAL.Name + "staging_view")
            ' Inverts the selection to the staging links that touch no channel node.
            argArray11_1_5.Add("SWITCH_SELECTION")
            argArray11_1_5.Add("")
            ApConfigGP.GeoProcessor.Execute("SelectLayerByAttribute_management", argArray11_1_5, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Appending linear structures Links of type pipe...")
            Dim argArray11_1_6 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_6 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_6.Add(icprLinkAL.Name + "staging_view")
            argArray11_1_6.Add(icprLinkAL.FullDataPathFC)
            argArray11_1_6.Add("NO_TEST")
            ' Those links go into ICPR Link unchanged, still with a null HYDROID, to receive IDs
            ' and names below.
            ApConfigGP.GeoProcessor.Execute("Append_management", argArray11_1_6, Nothing)

            If Not messages Is Nothing Then messages.AddMessage("Creating Channel ICPR Nodes view...")
            Dim argArray11_1_7 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_7 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_7.Add(icprNodeAL.FullDataPathFC)
            argArray11_1_7.Add(icprNodeAL.Name + "_Channel")
            argArray11_1_7.Add(icprNodeTypeField.Name + " = " & icprNodeTypeFieldType & defaultChannelTypeStr & icprNodeTypeFieldType)
            ' Recreates the channel node view.
            ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", argArray11_1_7, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Creating Channel ICPR Links view...")
            Dim argArray11_1_8 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_8 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_8.Add(icprLinkAL.FullDataPathFC)
            argArray11_1_8.Add(icprLinkAL.Name + "_view")
            argArray11_1_8.Add("")
            ApConfigGP.GeoProcessor.Execute("MakeFeatureLayer_management", argArray11_1_8, trackcancel)

            iQueryFilter = New QueryFilterClass
            ' Counts the links just appended, which are the only rows without a HYDROID at this
            ' point. This count is reported after the split phase.
            iQueryFilter.WhereClause = "HYDROID is null"
            Dim countPipeDropNonStructure As Integer
            countPipeDropNonStructure = icprLinkFC.FeatureCount(iQueryFilter)
            If Not iQueryFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(iQueryFilter)
                iQueryFilter = Nothing
            End If

            Dim icprLinkTypeFieldType As String = ""
            typeField = icprLinkFC.Fields.Field(icprLinkFC.Fields.FindField(icprLinkTypeField.Name))
            ' The same quoting rule as for nodes, applied to the link TYPE field.
            If typeField.Type = esriFieldType.esriFieldTypeDate OrElse typeField.Type = esriFieldType.esriFieldTypeString Then
                icprLinkTypeFieldType = "'"
            End If
            If Not messages Is Nothing Then messages.AddMessage("Selecting new Channel ICPR Links DROP STRUCTURE features...")
            Dim argArray11_1_9 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_9 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_9.Add(icprLinkAL.Name + "_view")
            argArray11_1_9.Add("NEW_SELECTION")
            ' Selects the newly appended links of the DROP STRUCTURE code that still lack a
            ' HydroID.
            argArray11_1_9.Add("HydroID is null and " + icprLinkTypeField.Name + " = " + icprLinkTypeFieldType _
                + icprLinkDropCode + icprLinkTypeFieldType)
            ApConfigGP.GeoProcessor.Execute("SelectLayerByAttribute_management", argArray11_1_9, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Assigning HydroID to new DROP STRUCTURE ICPR Links...")
            Dim argArray11_1_10 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_10 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_10.Add(icprLinkAL.Name + "_view")
            argArray11_1_10.Add("OVERWRITE_NO")
            ' Assigns HydroIDs to the selected rows only, leaving existing IDs untouched.
            ApConfigGP.GeoProcessor.Execute("AssignHydroID_archydro", argArray11_1_10, trackcancel)

            Dim argArray11_1_11 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_11 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_11.Add(icprLinkAL.Name + "_view")
            argArray11_1_11.Add(icprLinkNameField.Name)
            ' Builds the calculation "prefix" & [HydroID], so each selected link is named with its
            ' configured prefix followed by its new ID.
            argArray11_1_11.Add("""" + icprLinkFromDropToDrop + """ & [HydroID]")
            ApConfigGP.GeoProcessor.Execute("CalculateField_management", argArray11_1_11, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Selecting new Channel ICPR Links PIPE features...")
            Dim argArray11_1_12 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_12 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_12.Add(icprLinkAL.Name + "_view")
            argArray11_1_12.Add("NEW_SELECTION")
            ' The same ID and name steps are repeated for PIPE links.
            argArray11_1_12.Add("HydroID is null and " + icprLinkTypeField.Name + " = " + icprLinkTypeFieldType _
                + icprLinkPipeCode + icprLinkTypeFieldType)
            ApConfigGP.GeoProcessor.Execute("SelectLayerByAttribute_management", argArray11_1_12, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Assigning HydroID to new Pipe ICPR Links...")
            Dim argArray11_1_13 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_13 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_13.Add(icprLinkAL.Name + "_view")
            argArray11_1_13.Add("OVERWRITE_NO")
            ApConfigGP.GeoProcessor.Execute("AssignHydroID_archydro", argArray11_1_13, trackcancel)

            Dim argArray11_1_14 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_14 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_14.Add(icprLinkAL.Name + "_view")
            argArray11_1_14.Add(icprLinkNameField.Name)
            argArray11_1_14.Add("""" + icprLinkFromPipeToPipe + """ & [HydroID]")
            ApConfigGP.GeoProcessor.Execute("CalculateField_management", argArray11_1_14, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Selecting new Channel ICPR Links CHANNEL features...")
            Dim argArray11_1_15 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_15 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_15.Add(icprLinkAL.Name + "_view")
            argArray11_1_15.Add("NEW_SELECTION")
            ' And once more for CHANNEL links, named with the CHANNEL prefix.
            argArray11_1_15.Add("HydroID is null and " + icprLinkTypeField.Name + " = " + icprLinkTypeFieldType _
                + icprLinkChannelCode + icprLinkTypeFieldType)
            ApConfigGP.GeoProcessor.Execute("SelectLayerByAttribute_management", argArray11_1_15, trackcancel)

            If Not messages Is Nothing Then messages.AddMessage("Assigning HydroID to new CHANNEL ICPR Links...")
            Dim argArray11_1_16 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_16 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_16.Add(icprLinkAL.Name + "_view")
            argArray11_1_16.Add("OVERWRITE_NO")
            ApConfigGP.GeoProcessor.Execute("AssignHydroID_archydro", argArray11_1_16, trackcancel)

            Dim argArray11_1_17 As ESRI.ArcGIS.esriSystem.IVariantArray
            argArray11_1_17 = New ESRI.ArcGIS.esriSystem.VarArray
            argArray11_1_17.Add(icprLinkAL.Name + "_view")
            argArray11_1_17.Add(icprLinkNameField.Name)
            argArray11_1_17.Add("""" + icprLinkFromWeirToChannel + """ & [HydroID]")
            ApConfigGP.GeoProcessor.Execute("CalculateField_management", argArray11_1_17, trackcancel)
            ' Each temporary layer is deleted in its own Try, so a missing layer does not stop the
            ' others from being removed.
            Try
                Dim argArray11_2_1 As ESRI.ArcGIS.esriSystem.IVariantArray
                argArray11_2_1 = New ESRI.ArcGIS.esriSystem.VarArray
                argArray11_2_1.Add(groupLinkAL.Name + "_view")
                ApConfigGP.GeoProcessor.Execute("Delete_management", argArray11_2_1, Nothing)

            Catch ex As Exception

            End Try

            Try
                Dim argArray11_2_2 As ESRI.ArcGIS.esriSystem.IVariantArray
                argArray11_2_2 = New ESRI.ArcGIS.esriSystem.VarArray
                argArray11_2_2.Add(groupLinkAL.Name + "_structures")
                ApConfigGP.GeoProcessor.Execute("Delete_management", argArray11_2_2, Nothing)

            Catch ex As Exception

            End Try

            Try
                Dim argArray11_2_3 As ESRI.ArcGIS.esriSystem.IVariantArray
                argArray11_2_3 = New ESRI.ArcGIS.esriSystem.VarArray
                argArray11_2_3.Add(icprLinkAL.Name + "staging_view")
                ApConfigGP.GeoProcessor.Execute("Delete_management", argArray11_2_3, Nothing)

            Catch ex As Exception

            End Try

            Try
                Dim argArray11_2_4 As ESRI.ArcGIS.esriSystem.IVariantArray
                argArray11_2_4 = New ESRI.ArcGIS.esriSystem.VarArray
                argArray11_2_4.Add(hydroJunctionAL.Name + "_CS")
                ApConfigGP.GeoProcessor.Execute("Delete_management", argArray11_2_4, Nothing)

            Catch ex As Exception

            End Try

            Try
                Dim argArray11_2_5 As ESRI.ArcGIS.esriSystem.IVariantArray
                argArray11_2_5 = New ESRI.ArcGIS.esriSystem.VarArray
                argArray11_2_5.Add(icprLinkAL.Name + "_view")
                ApConfigGP.GeoProcessor.Execute("Delete_management", argArray11_2_5, Nothing)

            Catch ex As Exception

            End Try

            Try
                Dim argArray11_2_6 As ESRI.ArcGIS.esriSystem.IVariantArray
                argArray11_2_6 = New ESRI.ArcGIS.esriSystem.VarArray
                argArray11_2_6.Add(icprNodeAL.Name + "_Channel")
                ApConfigGP.GeoProcessor.Execute("Delete_management", argArray11_2_6, Nothing)

            Catch ex As Exception

            End Try

            ' The split phase runs only when some structure link touched a channel node.
            If structwithchanlFC.FeatureCount(Nothing) > 0 Then
                ' Opens the copied channel nodes, which are the split points for this phase.
                Dim channelNodeFC As IFeatureClass = gpUtil.OpenFeatureClassFromString(dirPath + icprNodeAL.Name + "_Channel_cp")
                If Not messages Is Nothing Then messages.AddMessage("Copying structures edges intersecting group basin boundaries...")
                Dim argArray11_2_8 As ESRI.ArcGIS.esriSystem.IVariantArray
                argArray11_2_8 = New ESRI.ArcGIS.esriSystem.VarArray
                argArray11_2_8.Add(hydroEdgeAL.Name + "_structures")
                argArray11_2_8.Add(dirPath + hydroEdgeAL.Name + "_structures_cp")
                ' Copies the structure hydro edges so each split part can be tested against them
                ' with a spatial filter.
                ApConfigGP.GeoProcessor.Execute("CopyFeatures_management", argArray11_2_8, trackcancel)
                Dim structurewithchannelFC As IFeatureClass = gpUtil.OpenFeatureClassFromString(dirPath + hydroEdgeAL.Name + "_structures_cp")
                ' Second edit session and insert cursor, covering only the structure links that
                ' touch channel nodes.
                gpUtil.SetupEditSession(icprLinkFC)

                buffer = icprLinkFC.CreateFeatureBuffer()
                fCur = icprLinkFC.Insert(True)

                Dim structureEdgeFeat As IFeature

                ' Iterates the copied structure links that touch channel nodes.
                structureEdgeFeatCur = structwithchanlFC.Search(Nothing, False)
                structureEdgeFeat = structureEdgeFeatCur.NextFeature
                While Not structureEdgeFeat Is Nothing
                    ' Collects the channel nodes within the buffer distance of this structure
                    ' link, with no further type check, since the copy holds only channel nodes.
                    iMultipoint = New MultipointClass
                    If Not structureEdgeFeat Is Nothing Then
                        topoOperator = CType(structureEdgeFeat.ShapeCopy, ITopologicalOperator)
                        iGeometry = topoOperator.Buffer(curSize1)
                        pFCur2 = GDBHelper.SpatialQuery(channelNodeFC, iGeometry, _
                            esriSpatialRelEnum.esriSpatialRelIntersects, countBufferCrossedFeatureClass, exMessage)
                        pFeature2 = pFCur2.NextFeature()
                        While Not pFeature2 Is Nothing
                            iMultipoint.AddPoint(CType(pFeature2.ShapeCopy, IPoint))
                            pFeature2 = pFCur2.NextFeature()
                        End While
                        If Not pFCur2 Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCur2)
                            pFCur2 = Nothing
                        End If
                        If Not topoOperator Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(topoOperator)
                            topoOperator = Nothing
                        End If
                        If Not iGeometry Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(iGeometry)
                            iGeometry = Nothing
                        End If

                        icprEdgeType = ""

                        ' The staging TYPE code of this link is read by field name, because the
                        ' copy's field order differs from ICPR Link.
                        icprEdgeType = CStr(structureEdgeFeat.Value(structureEdgeFeat.Fields.FindField(icprLinkTypeField.Name)))

                        If Not IsDBNull(icprEdgeType) Then
                            Dim tempCodedValue As String = GDBHelper.ReturnCodedValueDomainName( _
                                icprLinkCodeValueDomain, icprEdgeType, exMessage)
                            ' Decodes the stored code into its domain name and takes the matching
                            ' configured prefix.
                            icprEdgeTypeConvert = CStr(icprLinksHash(tempCodedValue))
                        End If

                        ' Tracks whether a part has already received the structure type, so that
                        ' at most one part per link keeps it.
                        Dim hasSplit As Boolean = False

                        ' With no channel node nearby the whole link is inserted with its staged
                        ' type.
                        If iMultipoint.PointCount = 0 Then
                            buffer.Shape = structureEdgeFeat.ShapeCopy
                            buffer.Value(icprLinkTypeField.index) = icprEdgeType
                            Dim uniqueIDs() As Double = Nothing
                            uidGen.GetUniqueIDs(curDs.Name, CType(icprLinkFC, ITable), _
                                1, uniqueIDs, "HYDROID", "", "")

                            buffer.Value(icprLinkHydroIDField.index) = uniqueIDs(0)
                            buffer.Value(icprLinkNameField.index) = icprEdgeTypeConvert & uniqueIDs(0)

                            fCur.InsertFeature(buffer)
                            countBuffer1 = countBuffer1 + 1
                            count = count + 1
                        Else
                            iPolycurve2 = CType(structureEdgeFeat.ShapeCopy, IPolycurve2)
                            iSplitEnum = iPolycurve2.SplitAtPoints(iMultipoint.EnumVertices, True, True, curSize1)
                            iGeometryCol = CType(iPolycurve2, IGeometryCollection)
                            Dim inumberAfterSplitting As Integer = iGeometryCol.GeometryCount
                            For i = 0 To (inumberAfterSplitting - 1)
                                Dim intersectCount As Long = 0
                                Dim tmpGeoColl As IGeometryCollection = New PolylineClass
                                tmpGeoColl.AddGeometry(iGeometryCol.Geometry(i))
                                buffer.Shape = CType(tmpGeoColl, IGeometry)
                                ' Only parts before the first structure match are tested; once
                                ' hasSplit is True, intersectCount stays 0 and the remaining parts
                                ' become CHANNEL.
                                If hasSplit = False Then
                                    iTopologicalOperator = CType(tmpGeoColl, ITopologicalOperator2)
                                    Dim bufferGeometry As IGeometry = iTopologicalOperator.Buffer(curSize1)
                                    Dim iSpatialFilter As ISpatialFilter = New SpatialFilterClass
                                    iSpatialFilter.Geometry = bufferGeometry
                                    iSpatialFilter.GeometryField = structurewithchannelFC.ShapeFieldName
                                    ' Contains selects structure edges lying wholly inside the
                                    ' buffered part. For example, with three parts where only the
                                    ' middle one encloses a structure edge: part 0 becomes
                                    ' CHANNEL, part 1 gets the structure type, and part 2 is not
                                    ' tested and becomes CHANNEL.
                                    iSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelContains

                                    intersectCount = structurewithchannelFC.FeatureCount(iSpatialFilter)
                                    If Not iSpatialFilter Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(iSpatialFilter)
                                        iSpatialFilter = Nothing
                                    End If
                                End If

                                Dim uniqueIDs() As Double = Nothing
                                uidGen.GetUniqueIDs(curDs.Name, CType(icprLinkFC, ITable), _
                                    1, uniqueIDs, "HYDROID", "", "")

                                buffer.Value(icprLinkHydroIDField.index) = uniqueIDs(0)
                                ' The part that encloses a structure edge keeps the staged type
                                ' and prefix; every other part becomes CHANNEL.
                                If intersectCount > 0 Then
                                    hasSplit = True
                                    buffer.Value(icprLinkTypeField.index) = icprEdgeType
                                    buffer.Value(icprLinkNameField.index) = icprEdgeTypeConvert & uniqueIDs(0)
                                Else
                                    buffer.Value(icprLinkTypeField.index) = icprLinkChannelCode
                                    buffer.Value(icprLinkNameField.index) = icprLinkFromWeirToChannel & uniqueIDs(0)
                                End If
                                Try
                                    fCur.InsertFeature(buffer)

                                Catch ex As Exception
                                    If Not messages Is Nothing Then
                                        messages.AddMessage(ex.ToString())
                                    End If
                                End Try
                                countBuffer1 = countBuffer1 + 1
                                If Not tmpGeoColl Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(tmpGeoColl)
                                    tmpGeoColl = Nothing
                                End If
                                count = count + 1
                            Next
                        End If
                        ' The same flush rule as in the seed phase; count carries on from there.
                        If count = 100 Then
                            fCur.Flush()
                            count = 0
                        End If
                        ' Continues stepping the bar set up in the seed phase.
                        If Not stepProg Is Nothing Then
                            stepProg.Step()
                        End If
                        If Not iSplitEnum Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(iSplitEnum)
                            iSplitEnum = Nothing
                        End If
                        If Not iGeometryCol Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(iGeometryCol)
                            iGeometryCol = Nothing
                        End If
                        If Not iMultipoint Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(iMultipoint)
                            iMultipoint = Nothing
                        End If
                        If Not iPolycurve2 Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(iPolycurve2)
                            iPolycurve2 = Nothing
                        End If
                        If Not iTopologicalOperator Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(iTopologicalOperator)
                            iTopologicalOperator = Nothing
                        End If
                    End If
                    structureEdgeFeat = structureEdgeFeatCur.NextFeature()
                End While
            End If
            If Not structureEdgeFeatCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(structureEdgeFeatCur)
                structureEdgeFeatCur = Nothing
            End If
            ' Flushes and closes this edit session, then releases the insert cursor so the HEP
            ' phase can open a new one.
            If Not fCur Is Nothing Then
                fCur.Flush()
            End If
            gpUtil.CleanupEditSession(False)

            If Not fCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCur)
                fCur = Nothing
            End If

            Try
                Dim argArray11_2_9 As ESRI.ArcGIS.esriSystem.IVariantArray
                argArray11_2_9 = New ESRI.ArcGIS.esriSystem.VarArray
                argArray11_2_9.Add(hydroEdgeAL.Name + "_structures")
                ApConfigGP.GeoProcessor.Execute("Delete_management", argArray11_2_9, Nothing)

            Catch ex As Exception

            End Try

            Try
                Dim argArray11_2_7 As ESRI.ArcGIS.esriSystem.IVariantArray
                argArray11_2_7 = New ESRI.ArcGIS.esriSystem.VarArray
                argArray11_2_7.Add(icprLinkAL.Name + "structurewithchannel")
                ApConfigGP.GeoProcessor.Execute("Delete_management", argArray11_2_7, Nothing)

            Catch ex As Exception

            End Try

            If Not messages Is Nothing Then
                ' Reports only the count of links appended without splitting; split links are not
                ' included in this number.
                messages.AddMessage(CStr(countPipeDropNonStructure) + " PIPE, DROP STRUCTURE and CHANNEL" _
                    + " types ICPR Link feature(s) created based on linear structures.")
            End If

            'Hashtable of ICPR HEPs
            Dim hepIdHash As Hashtable
            ' The hash of link OIDs consulted in the HEP loop.
            If hepIdHash Is Nothing Then hepIdHash = New Hashtable

            If Not messages Is Nothing Then messages.AddMessage("Creating ICPR Links for HEPs of type BARREL...")

            count = 0
            countBuffer1 = 0

            ' Third edit session and insert cursor, for the HEP pass.
            gpUtil.SetupEditSession(icprLinkFC)

            buffer = icprLinkFC.CreateFeatureBuffer()
            fCur = icprLinkFC.Insert(True)

            Dim icprTable As Hashtable = New Hashtable
            fQueryFilter = New QueryFilterClass()
            ' Only HEPs with a JUNCTIONID are read.
            fQueryFilter.WhereClause = hepJunctionIDField.Name & " Is Not Null"
            fCursor = hydraulicElementPointFC.Search(fQueryFilter, False)
            Dim feat As IFeature = fCursor.NextFeature()
            Dim iJunctionID As Object
            Dim ibarrelID As Object
            Dim iSubeletType As Object
            While Not (feat Is Nothing)
                iJunctionID = feat.Value(hepJunctionIDField.index)
                ibarrelID = feat.Value(hepSubElementIDField.index)
                iSubeletType = feat.Value(hepSubElementTypeField.index)
                If Not IsDBNull(iSubeletType) Then
                    ' Only SUBELEMENT_TYPE 1 records with a non-null SUBELEMENTID enter the table.
                    If iSubeletType = 1 Then
                        If Not IsDBNull(ibarrelID) Then
                            ' Maps SUBELEMENTID to JUNCTIONID, both as Long. A repeated
                            ' SUBELEMENTID keeps the junction of its first HEP.
                            If Not icprTable.ContainsKey(CLng(ibarrelID)) Then
                                icprTable.Add(CLng(ibarrelID), CLng(iJunctionID))
                            End If
                        End If
                    End If
                End If
                feat = fCursor.NextFeature()
            End While
            If Not fCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If


            If Not stepProg Is Nothing Then
                stepProg.MinRange = 0
                ' The range is twice the number of table entries; the loop below steps once per
                ' entry.
                stepProg.MaxRange = icprTable.Count * 2
                stepProg.StepValue = 1
                stepProg.Message = "Creating ICPR Links for HEPs..."
                stepProg.Position = 0
                stepProg.Show()
            End If

            'loop thru the icpr dictionary
            Dim kClass As Long
            Dim VValue As Object
            count = 0
            countBuffer1 = 0

            Dim idSet As New Hashtable
            ' Iterates the SUBELEMENTID keys; VValue is the junction ID of each.
            For Each kClass In icprTable.Keys
                VValue = icprTable.Item(kClass)
                'avoid the same junction
                If Not idSet.ContainsKey(CType(VValue, Long)) Then
                    idSet.Add(CType(VValue, Long), CType(VValue, Long))
                    Continue For
                End If
                Dim qfilter As IQueryFilter = New QueryFilterClass()
                ' The junction ID is concatenated without quotes, so the HydroID field is compared
                ' as a number.
                qfilter.WhereClause = hydroJHydroIDField.Name & " = " & VValue & ""
                Dim pCursor As IFeatureCursor = hydroJunctionFC.Search(qfilter, False)
                Dim feature1 As IFeature = pCursor.NextFeature()
                If Not feature1 Is Nothing Then
                    topoOperator = CType(feature1.ShapeCopy, ITopologicalOperator)
                    ' The junction is buffered so that ICPR links ending at it count as
                    ' intersecting.
                    iGeometry = topoOperator.Buffer(curSize1)

                    linkCursor = GDBHelper.SpatialQuery(icprLinkFC, iGeometry, _
                        esriSpatialRelEnum.esriSpatialRelIntersects, countBufferCrossedFeatureClass, exMessage)
                    Dim pFeature As IFeature = linkCursor.NextFeature
                    While Not pFeature Is Nothing
                        'check if the link is in the HEP
                        If hepIdHash.ContainsKey(CType(pFeature.OID, Long)) Then
                            buffer.Shape = pFeature.ShapeCopy

                            ' The copy keeps the original link's TYPE and receives a new HYDROID.
                            buffer.Value(icprLinkTypeField.index) = pFeature.Value(icprLinkTypeField.index)

                            Dim uniqueIDs() As Double = Nothing
                            uidGen.GetUniqueIDs(curDs.Name, CType(icprLinkFC, ITable), _
                                1, uniqueIDs, "HYDROID", "", "")

                            buffer.Value(icprLinkHydroIDField.index) = uniqueIDs(0)
                            icprEdgeType = CStr(pFeature.Value(icprLinkTypeField.index))
                            If Not IsDBNull(icprEdgeType) Then
                                Dim tempCodedValue As String = GDBHelper.ReturnCodedValueDomainName( _
                                        icprLinkCodeValueDomain, icprEdgeType, exMessage)
                                icprEdgeTypeConvert = CStr(icprLinksHash(tempCodedValue))

                                ' NAME is set only when the copied type decodes to a configured
                                ' prefix. Otherwise the buffer keeps the NAME from the previous
                                ' insert.
                                buffer.Value(icprLinkNameField.index) = icprEdgeTypeConvert & uniqueIDs(0)
                            End If

                            fCur.InsertFeature(buffer)
                            countBuffer1 = countBuffer1 + 1
                            If Not iGeometry Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(iGeometry)
                                iGeometry = Nothing
                            End If

                            If Not topoOperator Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(topoOperator)
                                topoOperator = Nothing
                            End If
                        End If
                        pFeature = linkCursor.NextFeature
                    End While
                    If Not linkCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(linkCursor)
                        linkCursor = Nothing
                    End If
                End If
                If Not pCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If

                If Not stepProg Is Nothing Then
                    stepProg.Step()
                End If
                If count = 5000 Then
                    count = 0
                End If
                count = count + 1
            Next 'For Each HEP

            If Not stepProg Is Nothing Then
                stepProg.Hide()
            End If

            If Not fCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If

            ' Saves the HEP inserts and ends the last edit session.
            gpUtil.CleanupEditSession(False)
            icprTable = Nothing
            hepIdHash = Nothing
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            If Not messages Is Nothing Then messages.AddMessage(CStr(countBuffer1) + " ICPR Link feature(s) created based on HEPs.")

            ' The success text is returned, but exMessage is left as it was, so the caller does
            ' not report it as an error.
            Return "ICPR Links generated successfully!"

        Catch ex As Exception
            ' Any failure ends an open edit session with True and returns the full exception text
            ' through both the return value and exMessage.
            If Not gpUtil Is Nothing Then
                gpUtil.CleanupEditSession(True)
            End If
            exMessage = ex.ToString()
            Return exMessage
        Finally
            ' Restores the geoprocessor settings saved at the start. This runs after early returns
            ' as well, including the failed delete and a cancel.
            If Not ApConfigGP.GeoProcessor Is Nothing Then
                ApConfigGP.GeoProcessor.AddOutputsToMap = addOutputsToMap
                ApConfigGP.GeoProcessor.OverwriteOutput = overwriteOutput
            End If

            ' Releases any cursor still held after an exception or early return, so no locks stay
            ' on the feature classes.
            If Not fSeedPntCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fSeedPntCursor)
                fSeedPntCursor = Nothing
            End If
            If Not pFCur2 Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCur2)
                pFCur2 = Nothing
            End If
            If Not fCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCur)
                fCur = Nothing
            End If
            If Not linkCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(linkCursor)
                linkCursor = Nothing
            End If
            If Not fCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
            If Not structureEdgeFeatCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(structureEdgeFeatCur)
                structureEdgeFeatCur = Nothing
            End If

            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try


    End Function

    ''' <summary>
    ''' Reports whether a junction within snapDist of geom has a hydraulic type description of BRID,
    ''' compared without regard to case. It returns False when none matches or an error occurs,
    ''' because the function falls through without a Return and the exception is swallowed.
    ''' </summary>
    Private Function CheckForBridge(ByVal geom As IGeometry, ByVal snapDist As Double, _
       ByVal junctionFC As IFeatureClass, ByVal hydraulicTypeDescFieldIndex As Integer) As Boolean

        Dim pFCur As IFeatureCursor = Nothing
        Try
            Dim pGeometry As IGeometry
            ' Buffering turns the geometry into a search area, so junctions within snapDist count
            ' as intersecting.
            pGeometry = CType(geom, ITopologicalOperator).Buffer(snapDist)

            Dim countBufferCrossedFeatureClass As Long
            Dim exMessage As String
            pFCur = GDBHelper.SpatialQuery(junctionFC, pGeometry, esriSpatialRelEnum.esriSpatialRelIntersects, countBufferCrossedFeatureClass, exMessage)
            Dim pFeat As IFeature = pFCur.NextFeature

            While Not pFeat Is Nothing
                Dim tempTypeDesc As Object = pFeat.Value(hydraulicTypeDescFieldIndex)
                If Not (IsDBNull(tempTypeDesc)) Then
                    ' The early Return skips the release below, but the Finally block still
                    ' releases the cursor.
                    If StrComp(tempTypeDesc, "BRID", CompareMethod.Text) = 0 Then
                        Return True
                    End If
                End If

                pFeat = pFCur.NextFeature
            End While

            If Not pFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If

            pGeometry = Nothing
        Catch ex As Exception

        Finally
            ' Releases the junction cursor on every path out of the function.
            If Not pFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCur)
                pFCur = Nothing
            End If
        End Try
    End Function


#End Region

End Class
