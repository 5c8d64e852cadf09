' Implements an ArcGIS geoprocessing tool that rebuilds a point feature class of ICPR nodes from
' seed points and, optionally, group nodes. ParameterInfo builds four parameters and records their
' positions in index fields, which UpdateParameters and Execute later use to read the caller's
' values, so ParameterInfo must run first; Validate makes sure of this on its first call. Execute
' resolves the Arc Hydro configuration, matches each parameter value to a configured layer, reads
' a description-to-prefix table from the ICPR/ICPRNodes configuration node and passes it all to
' GenerateICPRNodeWk. That worker empties the ICPR node class, appends group nodes as stage/area
' nodes, then inserts one node for each qualifying seed point with a new HydroID, type code and
' name. ParameterInfo and Execute share configuration state through fields: the program manager,
' the configuration node name and the project name.
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Display

Imports Microsoft.VisualBasic
Imports System.Collections
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.Drawing


''' <summary>
''' One instance serves the geoprocessing framework across the ParameterInfo, Validate,
''' UpdateParameters and Execute calls, and the fields below carry state from one call to the next.
''' </summary>
Public Class GPGenerateICPRNode
    Implements IGPFunction2

    ''' <summary>
    ''' Created lazily in ParameterInfo only. Validate and Execute dereference it, so they depend on
    ''' ParameterInfo having already run on this instance.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate, then replaced by the caller's array in each
    ''' UpdateParameters call.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "GenerateICPRNode_archydro.xml"
    ''' <summary>
    ''' Held as a Long, but HelpContext narrows it with CInt. The value fits in an Int32, so the
    ''' conversion cannot overflow.
    ''' </summary>
    Private m_helpContextID As Long = 60060103

    ''' <summary>
    ''' Full path of ArcHydroTools.xml in the application folder. It is set only when no program
    ''' manager was found in the map.
    ''' </summary>
    Private m_ahdName As String

    ''' <summary>
    ''' Set only when a program manager already exists in the map. On the other branch it keeps
    ''' whatever value it had before.
    ''' </summary>
    Private m_ahProjName As String

    Private m_apProgMgr As ApProgworkMgr

    ''' <summary>
    ''' It is passed to GetProgMgrInMap before it has ever been assigned, so the first lookup runs
    ''' with Nothing. When a fresh manager is created, it takes the value that LoadXml returns.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions in the parameter array that ParameterInfo builds: seed points at 0 and ICPR nodes
    ''' at 2. They are valid only after ParameterInfo has run.
    ''' </summary>
    Private m_seedpointIndex As Integer
    Private m_icprnodeIndex As Integer
    Private m_hydroEdgeIndex As Integer
    Private m_hydroJunctionIndex As Integer

    ''' <summary>
    ''' Position of the derived output parameter (3). UpdateParameters writes its schema through
    ''' this index.
    ''' </summary>
    Private m_outputIndex As Integer

    ''' <summary>
    ''' Position of the optional group node parameter (1).
    ''' </summary>
    Private m_groupNodeIndex As Integer


    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' The same string is used in FullName to look this tool up in the function factory, so
            ' the two must stay identical.
            Return "GenerateICPRNode"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Generate ICPR Node"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoICPR
            ' TryCast returns Nothing, rather than throwing, if the factory's result does not
            ' implement IName.
            Return TryCast(factory.GetFunctionName("GenerateICPRNode"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            ' CInt narrows the Long field. With the value stored, this cannot overflow.
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return Me.m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

            ' When an exception occurs, it is logged and the getter falls through without a
            ' Return, so callers receive Nothing instead of a partial array.
            Try
                If (Me.m_gpUtilities Is Nothing) Then
                    Me.m_gpUtilities = New GPUtilitiesClass
                End If


                ' Looks for a program manager already attached to the current map, keyed by the
                ' configuration node name and the configuration file.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                If (Me.m_apProgMgr Is Nothing) Then

                    ' Fallback path: a new manager loads the configuration from the application
                    ' folder. The node name that LoadXml returns is kept so that later lookups in
                    ' this instance use it.
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Else

                    ' The project name comes from the map's element name. GetApLayer uses it below
                    ' to choose the project-specific layer configuration.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

                End If

                Dim outputParameters As IArray = New ArrayClass

                ' First parameter
                Dim seedpointParameter As IGPParameterEdit3
                Dim outputFeatureclassParameter As IGPParameterEdit3

                seedpointParameter = New GPParameter
                outputFeatureclassParameter = New GPParameter

                Dim layer As ApLayer
                Dim strErrMessage As String
                ' First Parameter
                layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ICPRSeedPoint", strErrMessage, True, ApLayer.ApLayerType.TypeFeatureClass, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.DontCare, ApLayer.ApHas.DontCare, Nothing)

                ' GetApLayer resolves the layer configured under the tag ICPRSeedPoint as a point
                ' feature class. This call then builds a required input parameter that defaults to
                ' that layer. The error text returned through strErrMessage is not consulted here.
                seedpointParameter = ApConfigGP.GetGPParameterFromApLayer("", layer, "in_icpr_seedpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                outputParameters.Add(seedpointParameter)
                ' Each index must match the order of the Add calls. If an Add is moved, the
                ' matching index must move with it, or UpdateParameters and Execute will read the
                ' wrong parameter.
                m_seedpointIndex = 0

                ' 2nd Parameter - Group Nodes
                layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GroupNode", strErrMessage, True, ApLayer.ApLayerType.TypeFeatureClass, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.DontCare, ApLayer.ApHas.DontCare, Nothing)

                ' The seedpointParameter variable is reused for every input parameter. Each Add
                ' has already stored the previous object before the variable is reassigned. Group
                ' nodes are optional, so this value can be empty at Execute.
                seedpointParameter = ApConfigGP.GetGPParameterFromApLayer("", layer, "in_groupnode_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                outputParameters.Add(seedpointParameter)
                m_groupNodeIndex = 1

                ' 3rd Parameter - ICPR Nodes
                layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ICPRNode", strErrMessage, True, ApLayer.ApLayerType.TypeFeatureClass, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.DontCare, ApLayer.ApHas.DontCare, Nothing)

                seedpointParameter = ApConfigGP.GetGPParameterFromApLayer("", layer, "in_icprnode_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                outputParameters.Add(seedpointParameter)
                m_icprnodeIndex = 2

                ' Output ICPR Node Feature
                outputFeatureclassParameter = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_icprnode_features", "Output ICPR Node FeatureClass")
                ' Derived output parameter. UpdateParameters copies the schema of the ICPR node
                ' input onto it.
                outputParameters.Add(outputFeatureclassParameter)
                m_outputIndex = 3

                Return outputParameters


            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forcing a collection and waiting for finalizers releases the COM wrappers
                ' created while the parameters were built.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' The first Validate call builds the parameter definitions. This also creates
            ' m_gpUtilities, which the following lines rely on.
            If (Me.m_parameters Is Nothing) Then
                Me.m_parameters = Me.ParameterInfo
            End If
            If (updateValues = True) Then
                ' Parameters are updated before InternalValidate, so the derived output's schema
                ' is current when the standard checks run.
                Me.UpdateParameters(paramvalues, envMgr)
            End If
            Dim gpMessages As IGPMessages = Me.m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, updateValues, True, envMgr)
            Me.UpdateMessages(paramvalues, envMgr, gpMessages)
            Return gpMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            ' On an exception, the caller gets a fresh message set holding one error with code 2
            ' instead of the framework's messages.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Describes the ICPR node layer in memory with four required fields. It then uses that
    ''' description to fill field choices on the ICPR node parameter and to set the derived output
    ''' schema.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Me.m_parameters = paramvalues


            Dim inputFeatures As IGPParameter
            Dim outputFeatures As IGPParameter
            Dim layers As New ApLayers()
            Dim layer As ApLayer
            Dim field As ApField

            ' Setup ICPR Node Layer 
            '
            layer = layers.Create("ICPRNode", True)
            ' Each field is added under its TagName. ApConfigGP matches these tags against the
            ' chosen feature class.
            With layer.Fields
                field = .Create("HYDROID", ApField.ApFieldMustExist.Yes)
                .Add(field, field.TagName)
                field = .Create("ISINCLUDED", ApField.ApFieldMustExist.Yes)
                .Add(field, field.TagName)
                field = .Create("NAME", ApField.ApFieldMustExist.Yes)
                .Add(field, field.TagName)
                field = .Create("TYPE", ApField.ApFieldMustExist.Yes)
                .Add(field, field.TagName)
            End With
            layers.Add(layer, layer.TagName)

            ' Update fields hashtable
            '
            inputFeatures = paramvalues.Element(m_icprnodeIndex)
            ' Field information is updated only when the ICPR node parameter holds a value. An
            ' empty value skips straight to the output schema step.
            If Not Me.m_gpUtilities.UnpackGPValue(inputFeatures).IsEmpty Then
                Dim pApLayer As ApLayer
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, layer.TagName, "", True, ApLayer.ApLayerType.TypeFeatureClass, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.DontCare, ApLayer.ApHas.DontCare, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(inputFeatures, layer, pApLayer)
            End If

            'Set the derived output feature type class (with correct schema) for the output feature class parameter
            '
            outputFeatures = paramvalues.Element(m_outputIndex)
            ' The derived output takes its schema from the ICPR node input. This also runs when
            ' that input is empty.
            ApConfigGP.UpdateOutputDETableWithInput(inputFeatures, outputFeatures)

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' No messages are added beyond those from InternalValidate. The check only returns
            ' early when those messages already contain an error.
            If Messages.IsError Then Return

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try

            ' Configuration is resolved again with the same logic as ParameterInfo, so Execute
            ' sets the shared fields itself rather than relying on what an earlier call left in
            ' them.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If (Me.m_apProgMgr Is Nothing) Then

                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Else

                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

            End If

            Dim debug As Integer = ApConfig.ProgDebugLevel

            ' Collect function parameters to process
            ' Get the group nodes layer
            '
            Dim strErrMessage As String
            Dim layers As ApLayers
            Dim layer As ApLayer
            Dim field As ApField

            ' Maps each layer tag to the GP value the user supplied.
            ' GetApLayersByGPValueCollection pairs every tag in layers with its entry here.
            Dim icprNodesHash As New Hashtable


            layers = New ApLayers

            Dim inputGPParam As IGPParameter
            Dim seedpointDsGpValue As IGPValue

            inputGPParam = paramvalues.Element(m_seedpointIndex)

            seedpointDsGpValue = Me.m_gpUtilities.UnpackGPValue(inputGPParam)

            layer = layers.Create("ICPRSeedPoint", True)

            With layer.Fields
                ' The seed point layer only needs the TYPE field, which is read and never written.
                field = .Create("TYPE", ApField.ApFieldMustExist.ReadOnly)
                .Add(field, field.TagName)
            End With
            layers.Add(layer, layer.TagName)
            icprNodesHash.Add(layer.TagName, seedpointDsGpValue)

            inputGPParam = paramvalues.Element(m_groupNodeIndex)

            seedpointDsGpValue = Me.m_gpUtilities.UnpackGPValue(inputGPParam)

            ' No fields are required for group nodes. When the optional value is empty, the worker
            ' tells the case apart by checking pLayer for Nothing.
            layer = layers.Create("GroupNode", True)

            layers.Add(layer, layer.TagName)

            icprNodesHash.Add(layer.TagName, seedpointDsGpValue)

            ' ICPR Nodes (input or output
            inputGPParam = paramvalues.Element(m_icprnodeIndex)

            seedpointDsGpValue = Me.m_gpUtilities.UnpackGPValue(inputGPParam)

            layer = layers.Create("ICPRNode", True)

            With layer.Fields
                field = .Create("HYDROID", ApField.ApFieldMustExist.Yes)
                .Add(field, field.TagName)
                field = .Create("NAME", ApField.ApFieldMustExist.Yes)
                .Add(field, field.TagName)
                field = .Create("TYPE", ApField.ApFieldMustExist.Yes)
                .Add(field, field.TagName)
                field = .Create("ISINCLUDED", ApField.ApFieldMustExist.Yes)
                .Add(field, field.TagName)
            End With

            layers.Add(layer, layer.TagName)
            ' A tag already present in icprNodesHash would make Hashtable.Add throw, so each of
            ' the three tags may appear only once.
            icprNodesHash.Add(layer.TagName, seedpointDsGpValue)

            Dim altApLayers As ApLayers
            ' Resolves all three tags to concrete layers at once. Any error text returned aborts
            ' the run with error code 2 before data is touched.
            altApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, layers, icprNodesHash, strErrMessage, Nothing, "", False)

            If strErrMessage <> "" Then

                message.AddError(2, strErrMessage)

                Return

            End If

            ' Each child of the ICPR/ICPRNodes configuration node is expected to carry Name and
            ' Type attributes. A missing attribute makes GetNamedItem return Nothing, and reading
            ' its Value then throws into the outer Catch.
            Dim nodesFilters As XmlNode = Me.m_apProgMgr.GetFunctionParamNode(Me.m_configNodeName, "ICPR", "ICPRNodes", "", "")

            If nodesFilters Is Nothing Then
                message.AddError(2, "Node ApFunction(ICPR)/ICPRNodes not found in Arc Hydro configuration.")
                Return
            End If

            Dim node As XmlNode


            Dim hshNodesFilter As New Hashtable

            Dim i As Integer

            ' Builds a table from node type description (Name) to name prefix (Type). For a
            ' duplicated Name, the first child wins. For example, Name="STAGE/AREA" Type="N" makes
            ' the worker prefix stage/area nodes with N.
            For i = 0 To nodesFilters.ChildNodes.Count - 1

                node = nodesFilters.ChildNodes.Item(i)

                If Not hshNodesFilter.ContainsKey(node.Attributes.GetNamedItem("Name").Value) Then

                    hshNodesFilter.Add(node.Attributes.GetNamedItem("Name").Value, node.Attributes.GetNamedItem("Type").Value)

                End If

            Next

            ' The worker's return string is discarded. Only exMessage, passed ByRef as
            ' strErrMessage, decides whether an error is reported.
            Me.GenerateICPRNodeWk(m_apProgMgr, altApLayers, hshNodesFilter, ApConfig.ProgDebugLevel, trackcancel, message, strErrMessage)

            If strErrMessage <> "" Then

                message.AddError(2, strErrMessage)

            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' The full exception text, including the stack, is reported as an error so it shows in
            ' the tool's messages.
            message.AddError(2, ex.ToString)

        End Try
    End Sub

    ''' <summary>
    ''' The members ending in 1 are public wrappers that forward to the IGPFunction2 implementations
    ''' above without adding behavior.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return Me.ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Me.DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return Me.DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Me.Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return Me.FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer
        Get
            Return Me.HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Return Me.HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Return Me.IsLicensed
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            Return Me.MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Return Me.Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Me.Validate(paramvalues, updateValues, envMgr)
    End Function

    ''' <summary>
    ''' Here icprNodesHash is the description-to-prefix table built in Execute, not the tag-to-value
    ''' table. On failure the function returns a message and sets exMessage to the same text. On
    ''' success it returns a status string and leaves exMessage unchanged.
    ''' </summary>
    Public Function GenerateICPRNodeWk(ByVal apProgMgr As ApProgworkMgr, ByVal apLayers As ApLayers, ByVal icprNodesHash As Hashtable, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As String

        Dim apGPUtils As IGPUtilities2

        Dim icprnodeFC As IFeatureClass
        Dim icprnodeTable As ITable

        Dim cursorSource As IFeatureCursor
        Dim cursorTarget As IFeatureCursor
        Dim targetInsert As IFeatureCursor
        Dim fBuffer As IFeatureBuffer


        Dim wspDomains As IWorkspaceDomains
        Dim wspAlterDomains As IWorkspaceDomains = Nothing
        Dim dsTarget As IDataset
        Dim pSchemaWorkspace As IWorkspace

        Dim apUID As ApUIDGen
        Dim strStageAreaCode As String
        Dim strStageAreaName As String
        Dim strChildLayerType As String
        Dim apGpParam As IVariantArray
        Dim progressor As IStepProgressor

        Dim cnt As Long
        Dim cycleCnt As Long

        Dim nodeName As String
        Dim nodeTypeOld As Object
        Dim nodeNameNew As String

        Dim icprNodeTypeDomainCode As String

        Try
            ' Initialize variables
            '
            apGPUtils = New GPUtilitiesClass

            'Get the ICPRSeedPoint layer
            Dim seedpointLayer As ApLayer = apLayers.GetApLayerByTagName("ICPRSeedPoint")
            ' Assumes the ICPRSeedPoint layer resolved to a feature layer. DirectCast throws
            ' otherwise, and the outer Catch reports it.
            Dim seedpointFC As IFeatureClass = DirectCast(seedpointLayer.pLayer, IFeatureLayer).FeatureClass
            ' UpdateFieldsIndex binds each configured field to its position in the actual feature
            ' class. The .index values read below are valid only after this call.
            seedpointLayer.Fields.UpdateFieldsIndex(seedpointFC)

            Dim fldSeedPointNodeType As ApField = seedpointLayer.Fields.GetApFieldByTagName("TYPE")


            ' Get the ICPR Node layer
            '
            Dim apGroupNodeLayer As ApLayer = apLayers.GetApLayerByTagName("GroupNode")


            Dim apIcprNodeLayer As ApLayer = apLayers.GetApLayerByTagName("ICPRNode")

            icprnodeFC = DirectCast(apIcprNodeLayer.pLayer, IFeatureLayer).FeatureClass

            ' Same binding for the ICPR node fields. The HYDROID, NAME, TYPE and ISINCLUDED
            ' indexes are used both for feature buffers and in geoprocessing calls.
            apIcprNodeLayer.Fields.UpdateFieldsIndex(icprnodeFC)

            Dim fldIcprNodeName As ApField = apIcprNodeLayer.Fields.GetApFieldByTagName("NAME")
            Dim fldIcprNodeType As ApField = apIcprNodeLayer.Fields.GetApFieldByTagName("TYPE")
            Dim fldIcprNodeHydroID As ApField = apIcprNodeLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim fldIcprNodeIncluded As ApField = apIcprNodeLayer.Fields.GetApFieldByTagName("ISINCLUDED")


            ' A field without a domain yields Nothing here. A field with a domain that is not a
            ' coded value domain makes DirectCast throw into the outer Catch.
            Dim pDomain As ICodedValueDomain = DirectCast(icprnodeFC.Fields.Field(fldIcprNodeType.index).Domain, ICodedValueDomain)

            Dim domainName As String

            Dim checkIcprNodeTypeCode As Boolean

            ' Fallback order: the domain on the field, then a domain of that name in the target
            ' workspace, then a copy from the schema workspace.
            If pDomain Is Nothing Then
                ' if domain cannot be found on the ICPR Node Type field of ICPR Node Feature Class, try to get it from the database workspace.
                '
                If messages IsNot Nothing Then
                    messages.AddWarning("ICPR Node Type domain is not set. Trying to use domain from workspace instead.")
                End If

                ' Compose the expected domain name from field name
                '
                domainName = fldIcprNodeType.DomainName
                If domainName = "" Then
                    ' When the configuration gives no domain name for the TYPE field, this fixed
                    ' name is used for the workspace lookups.
                    domainName = "dICPR_NODETYPE"
                End If
                ' Marks whether the domain found must still be attached to the TYPE field with
                ' AssignDomainToField.
                checkIcprNodeTypeCode = False
                ' Looks for a domain of that name in the ICPR node feature class's own workspace.
                wspDomains = CType(CType(icprnodeFC, IDataset).Workspace, IWorkspaceDomains)

                If wspDomains IsNot Nothing Then
                    pDomain = wspDomains.DomainByName(domainName)

                    If pDomain Is Nothing Then
                        ' try to copy domain from Schema workspace
                        '
                        pSchemaWorkspace = apProgMgr.GetSchemaWorkspace(ApConfig.ConfigNodeName(""))
                        If pSchemaWorkspace IsNot Nothing Then
                            wspDomains = CType(pSchemaWorkspace, IWorkspaceDomains)
                            pDomain = wspDomains.DomainByName(domainName)

                            If pDomain IsNot Nothing Then
                                wspAlterDomains = CType(CType(icprnodeFC, IDataset).Workspace, IWorkspaceDomains)
                                ' Copies the schema domain into the target workspace. From here
                                ' on, pDomain refers to the schema copy, which has the same coded
                                ' values.
                                wspAlterDomains.AddDomain(CType(pDomain, IDomain))

                                checkIcprNodeTypeCode = True

                                If messages IsNot Nothing Then
                                    messages.AddWarning("ICPR Node Type Domain copied from Schema Database.")
                                End If
                            End If
                        End If
                    Else
                        ' Domain exists in the workspace but was not on the field, so it still has
                        ' to be assigned.
                        checkIcprNodeTypeCode = True
                    End If

                    If pDomain IsNot Nothing Then
                        ' Assign ICPR Node Type Domain to the ICPR Node Type field
                        '
                        If checkIcprNodeTypeCode Then

                            apGpParam = New VarArrayClass
                            apGpParam.Add(apIcprNodeLayer.FullDataPathFC)
                            apGpParam.Add(fldIcprNodeType.Name)
                            apGpParam.Add(domainName)
                            apGpParam.Add("")
                            ' Arguments in order: feature class path, field name, domain name and
                            ' an empty subtype. This attaches the domain for later runs. The code
                            ' below uses pDomain directly.
                            ApConfigGP.GeoProcessor.Execute("AssignDomainToField_management", apGpParam, trackcancel)
                            If messages IsNot Nothing Then
                                messages.AddWarning(domainName & " domain has been assigned to the field " & fldIcprNodeType.Name & ". You may need to remove and readd the layer " & apIcprNodeLayer.Name & " to unlock the attributes table and reset its source.")
                            End If
                        End If
                    End If
                End If
            End If
            ' check if the domain is assigned
            If pDomain Is Nothing Then
                If messages IsNot Nothing Then
                    ' Without a domain, group nodes get no type code and seed point nodes get
                    ' neither TYPE nor NAME. HYDROID and ISINCLUDED are still written.
                    messages.AddWarning("ICPR Node Type domain is not set. The fields Type and Name will not be populated.")
                End If
            End If

            ' Clean up the old ICPR Nodes
            '
            Try
                ' Every existing ICPR node is deleted before regeneration, so each run rebuilds
                ' the class from scratch.
                apGpParam = New VarArrayClass
                apGpParam.Add(apIcprNodeLayer.FullDataPathFC)
                ApConfigGP.GeoProcessor.Execute("DeleteFeatures_management", apGpParam, trackcancel)
            Catch ex As Exception
                exMessage = "Cannot delete existing records in ICPR Node feature class."
                ' A failed delete returns before any edit session is opened, leaving the class as
                ' it was.
                Return exMessage
            End Try

            ' Create the ApUIDGen 
            '
            dsTarget = DirectCast(icprnodeFC, IDataset)
            ' Makes sure the unique ID tables exist in the target workspace, keyed by LAYERKEY
            ' with HYDROID values, before ApUIDGen is asked for IDs.
            apProgMgr.CreateUniqueIdTables(dsTarget.Workspace, CStr(0), CStr(1), "LAYERKEY", "HYDROID", "LAYERNAME", "")
            ' Created through its COM ProgID. If that class is not registered, CreateObject throws
            ' into the outer Catch.
            If apUID Is Nothing Then apUID = CType(CreateObject("ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen"), ApUIDGen)
            If apUID Is Nothing Then
                exMessage = "ApUniqueIDMgr not found..."
                If messages IsNot Nothing Then
                    messages.AddWarning(exMessage)
                End If
                Return exMessage
            End If


            If pDomain IsNot Nothing Then
                ' Use STAGE/AREA as default ICPR Node Type for the group nodes
                '
                strStageAreaCode = ApHydro.GDBHelper.ReturnCodedValueDomainCode(pDomain, "STAGE/AREA", exMessage)
                strStageAreaName = ApHydro.GDBHelper.ReturnCodedValueDomainName(pDomain, strStageAreaCode, exMessage)
                strChildLayerType = CStr(icprNodesHash.Item(strStageAreaName))
            End If

            ' Group nodes are processed only when the optional parameter resolved to an actual
            ' layer.
            If apGroupNodeLayer.pLayer IsNot Nothing Then

                If messages IsNot Nothing Then
                    messages.AddMessage("Copying Group Nodes as ICPR Stage/Area Nodes...")
                End If


                ' Copy group nodes into icpr nodes and create stage/area nodes
                '
                apGpParam = New VarArrayClass
                apGpParam.Add(apGroupNodeLayer.FullDataPathFC)
                apGpParam.Add(apIcprNodeLayer.FullDataPathFC)
                ' NO_TEST lets the group node schema differ from the ICPR node schema, so the
                ' append does not fail on mismatched fields.
                apGpParam.Add("NO_TEST")

                ' Passed Nothing instead of trackcancel, so the append itself cannot be cancelled.
                ApConfigGP.GeoProcessor.Execute("Append_management", apGpParam, Nothing)

                ' Assign a HydroID to the newly added ICPR Node Features
                '
                apGpParam = New VarArrayClass
                apGpParam.Add(apIcprNodeLayer.FullDataPathFC)
                apGpParam.Add("OVERWRITE_YES")

                ' OVERWRITE_YES gives every feature in the class a HydroID. Because the class was
                ' just emptied, those features are exactly the appended group nodes.
                ApConfigGP.GeoProcessor.Execute("AssignHydroID_archydro", apGpParam, trackcancel)

                If pDomain IsNot Nothing Then
                    apGpParam = New VarArrayClass
                    apGpParam.Add(apIcprNodeLayer.FullDataPathFC)
                    apGpParam.Add(fldIcprNodeType.Name)
                    apGpParam.Add(strStageAreaCode)

                    ' Sets the stage/area code on every feature present, which at this point means
                    ' only the group node copies.
                    ApConfigGP.GeoProcessor.Execute("CalculateField_management", apGpParam, trackcancel)
                End If

                ' Set ICPR Node Name for all new features
                '
                apGpParam = New VarArrayClass
                apGpParam.Add(apIcprNodeLayer.FullDataPathFC)
                apGpParam.Add(fldIcprNodeName.Name)
                ' Builds a VB-style expression that joins the prefix and the HydroID. With prefix
                ' N and HydroID 42, the name becomes N42. This runs even without a domain, in
                ' which case the name is just the HydroID.
                apGpParam.Add("""" & strChildLayerType & """ & [HydroID]")
                ApConfigGP.GeoProcessor.Execute("CalculateField_management", apGpParam, trackcancel)

                ' Set 1 to ICPR Node Included field
                '
                apGpParam = New VarArrayClass
                apGpParam.Add(apIcprNodeLayer.FullDataPathFC)
                apGpParam.Add(fldIcprNodeIncluded.Name)
                apGpParam.Add("1")

                ' Every copied group node is marked as included (1).
                ApConfigGP.GeoProcessor.Execute("CalculateField_management", apGpParam, trackcancel)

            End If

            ' Open the ICPR Node FeatureClass with edit session
            '
            apGPUtils.SetupEditSession(CType(icprnodeFC, IClass))

            ' Buffered insert cursor: features are held in memory until Flush, which the loop
            ' calls periodically and once more at the end.
            targetInsert = icprnodeFC.Insert(True)

            ' Counts all seed points, including those the loop later skips, so the progress range
            ' covers every feature visited.
            cnt = seedpointFC.FeatureCount(Nothing)

            ' Initialize progress bar
            If trackcancel IsNot Nothing Then
                progressor = CType(trackcancel, IStepProgressor)
            End If
            If progressor IsNot Nothing Then
                progressor.MinRange = 0
                progressor.MaxRange = CInt(2 * cnt)
                progressor.StepValue = 1
                progressor.Message = "Copying seed points to ICPR nodes..."
                progressor.Position = 0
                progressor.Show()
            End If
            If messages IsNot Nothing Then
                messages.AddMessage("Copying seed points to ICPR nodes...")
            End If


            cursorSource = seedpointFC.Search(Nothing, False)

            Dim sourceFeature As IFeature = cursorSource.NextFeature()

            Dim cnttemp As Object
            ' cnt is reused here to count only the seed point nodes actually inserted.
            cnt = 0
            Do Until sourceFeature Is Nothing
                ' Cancellation returns at once. The final Flush below is not reached, and the edit
                ' session is cleaned up as on failure.
                If trackcancel IsNot Nothing AndAlso Not trackcancel.Continue() Then
                    apGPUtils.CleanupEditSession(True)
                    exMessage = "Operation cancelled by the user!"
                    Return exMessage
                End If
                ' ignore WEIR, BARREL, and BRIDGE type seed
                cnttemp = sourceFeature.Value(fldSeedPointNodeType.index)
                ' Seeds with a null TYPE are skipped entirely. WEIR, BRIDGE and BARREL are skipped
                ' in any letter case, because StrComp uses CompareMethod.Text.
                If Not IsDBNull(cnttemp) Then
                    If StrComp(CStr(cnttemp), "WEIR", CompareMethod.Text) <> 0 And _
                        StrComp(CStr(cnttemp), "BRIDGE", CompareMethod.Text) <> 0 And _
                        StrComp(CStr(cnttemp), "BARREL", CompareMethod.Text) <> 0 Then

                        nodeTypeOld = sourceFeature.Value(fldSeedPointNodeType.index)
                        If Not IsDBNull(nodeTypeOld) Then
                            fBuffer = icprnodeFC.CreateFeatureBuffer

                            ' ShapeCopy gives the buffer its own geometry, so the source feature's
                            ' shape is never shared with the new feature.
                            fBuffer.Shape = sourceFeature.ShapeCopy
                            fBuffer.Value(fldIcprNodeIncluded.index) = 1

                            Dim aUId() As Double = Nothing
                            ' Requests a single HydroID for the target dataset. The array is
                            ' filled through the ByRef argument, and its only element becomes both
                            ' the HYDROID value and the name suffix.
                            Call apUID.GetUniqueIDs(dsTarget.Name, DirectCast(icprnodeFC, ITable), 1, aUId, "HYDROID", "", "")
                            fBuffer.Value(fldIcprNodeHydroID.index) = aUId(0)

                            If pDomain IsNot Nothing Then

                                ' Get ICPR Node short Name from seedpoint feature
                                ' Transform Node Type in Seedpoint feature to Node Type Code in ICPR Node feature
                                '
                                icprNodeTypeDomainCode = ApHydro.GDBHelper.ReturnCodedValueDomainCode(pDomain, CStr(nodeTypeOld), exMessage)

                                ' An unknown type aborts the whole run and discards every insert
                                ' made so far, not just the one for this seed.
                                If icprNodeTypeDomainCode Is Nothing Then
                                    apGPUtils.CleanupEditSession(True)
                                    exMessage = "Node type " & nodeTypeOld & " not found in domain " & fldIcprNodeType.DomainName & "."
                                    Return exMessage
                                End If

                                fBuffer.Value(fldIcprNodeType.index) = icprNodeTypeDomainCode

                                ' Get ICPR Node name prefix from domain
                                '

                                nodeName = ApHydro.GDBHelper.ReturnCodedValueDomainName(pDomain, icprNodeTypeDomainCode, exMessage)

                                ' Get ICPR Node name with correct prefix

                                nodeNameNew = CStr(icprNodesHash.Item(nodeName))

                                ' The name is prefix plus HydroID. With prefix N and HydroID 1001,
                                ' the name is N1001. A description missing from the configuration
                                ' leaves only the number.
                                fBuffer.Value(fldIcprNodeName.index) = nodeNameNew & CStr(aUId(0))

                            End If

                            Try
                                targetInsert.InsertFeature(fBuffer)
                                cnt = cnt + 1
                            Catch e As Exception
                                Dim errMes As String = e.Message
                                messages.AddWarning(errMes)
                            End Try

                        End If

                        ' Counts seed points that passed the type filter, failed inserts included.
                        ' This drives the periodic flush below.
                        cycleCnt = cycleCnt + 1
                    End If

                End If
                ' Every 5000 counted seeds, the buffered rows are written out so the insert buffer
                ' does not grow without bound.
                If cycleCnt = 5000 Then
                    targetInsert.Flush()
                    cycleCnt = 0
                End If
                If Not progressor Is Nothing Then
                    progressor.Step()
                End If
                sourceFeature = cursorSource.NextFeature()

            Loop

            If Not progressor Is Nothing Then
                progressor.Hide()
            End If
            If Not targetInsert Is Nothing Then
                ' Writes the remaining buffered rows before the edit session is closed with False
                ' on the next line.
                targetInsert.Flush()
            End If

            apGPUtils.CleanupEditSession(False)

            If messages IsNot Nothing Then
                messages.AddMessage(cnt & " ICPR Node feature(s) created based on Seed Point features.")
            End If

            Return "ICPR Nodes generated successfully!"

        Catch ex1 As Exception
            If apGPUtils IsNot Nothing Then
                ' Any exception closes the edit session with True, the same way cancellation does,
                ' before the text is returned to the caller.
                apGPUtils.CleanupEditSession(True)
            End If
            exMessage = ex1.ToString
            Return exMessage
        Finally
            ' The Finally block runs on every exit, including the early returns above, and
            ' releases each COM reference that is not Nothing so no cursor or workspace stays
            ' locked.
            If cursorTarget IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursorTarget)
                cursorTarget = Nothing
            End If
            If cursorSource IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursorSource)
                cursorSource = Nothing
            End If
            If targetInsert IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(targetInsert)
                targetInsert = Nothing
            End If
            If icprnodeFC IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(icprnodeFC)
                icprnodeFC = Nothing
            End If
            If icprnodeTable IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(icprnodeTable)
                icprnodeTable = Nothing
            End If
            If pSchemaWorkspace IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSchemaWorkspace)
                pSchemaWorkspace = Nothing
            End If
            If wspDomains IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(wspDomains)
                wspDomains = Nothing
            End If
            If wspAlterDomains IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(wspAlterDomains)
                wspAlterDomains = Nothing
            End If
            If dsTarget IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(dsTarget)
                dsTarget = Nothing
            End If
            If fBuffer IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fBuffer)
                fBuffer = Nothing
            End If
            ' After the explicit releases, a forced collection and a wait for finalizers clear any
            ' remaining COM wrappers before control returns to Execute.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Function

End Class
