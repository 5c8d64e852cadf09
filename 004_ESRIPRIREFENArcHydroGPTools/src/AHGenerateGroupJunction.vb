' Implements a geoprocessing tool that builds group junction features from group basin, hydro
' junction and sink point inputs. ParameterInfo builds four parameters in a fixed order and stores
' each position in an index field. Validate, UpdateParameters and Execute read parameter values
' through those index fields, so they depend on ParameterInfo having run, because until then every
' index is zero. ParameterInfo and Execute each find or load the ApProgworkMgr for
' ArcHydroTools.xml and share the config node and project names it yields. Execute describes the
' fields each layer must have, resolves the layers from the chosen values, and gathers the set of
' hydraulic junction types. It passes all of this to ArcHydroOp.GenerateGroupJunction and, when
' allowed, adds the result to the map.
Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.Collections
Imports System.Diagnostics
Imports System.Xml

Public Class AHGenerateGroupJunction
   Implements IGPFunction2


#Region "Class Member Variables"
	''' <summary>
	''' Used only in Execute, to read its AddOutputsToMap setting before the output is added to the
	''' map.
	''' </summary>
	Dim m_geoProcessor As GeoProcessor = New GeoProcessorClass
	''' <summary>
	''' Created lazily in ParameterInfo; Validate, UpdateParameters and Execute call it without a
	''' null check, so they rely on ParameterInfo having created it first.
	''' </summary>
	Dim m_gpUtilities As IGPUtilities2 = Nothing
	''' <summary>
	''' Filled from ParameterInfo on the first Validate, then replaced by the live values whenever
	''' UpdateParameters runs; InternalValidate checks against whichever is current.
	''' </summary>
	Dim m_parameters As IArray = Nothing

	Private m_metaDataFile As String = "GenerateGroupJunction_archydro.xml"
	Private m_helpContextID As Long = 60080302
	Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Assigned only when no manager is found in the map and the XML is loaded; otherwise it keeps
    ''' its previous value, which is Nothing on the first call.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of each parameter in the array built by ParameterInfo; they must match its Add
    ''' order or every lookup by index reads the wrong parameter.
    ''' </summary>
    Private m_hydroJunctionIndex As Integer
    Private m_sinkPointIndex As Integer
    Private m_groupBasinIndex As Integer
    Private m_groupJunctionIndex As Integer
#End Region


    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "GenerateGroupJunction"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Generate Group Junction"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            ' Resolves the tool's name object through the Arc Hydro function factory, using the
            ' same string that Name returns.
            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(factoryName.GetFunctionName("GenerateGroupJunction"), IName)
        End Get
    End Property

    'Return the renderer
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Dim tmpPath As String

            Try

                ' Only created once; later calls to ParameterInfo reuse the same utilities object.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                ' Tries to reuse a manager already attached to the current map before falling back
                ' to loading the config file from the application path.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                Dim tmpLayer As ApLayer

                'if ProgMgr is nothing, load the xml
                If m_apProgMgr Is Nothing Then

                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Else
                    ' When a map manager exists, the project name comes from the map element, and
                    ' later layer lookups use it to find project-specific layers.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If


                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array()
                Dim groupBasinInParam As IGPParameterEdit3 = New GPParameter
                Dim groupJunctionOutParam As IGPParameterEdit3 = New GPParameter


                ' Each GetApLayer call receives tmpPath. Only the output parameter below is built
                ' with tmpPath; the three inputs get an empty path.
                tmpLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GroupBasin", tmpPath, True)
                groupBasinInParam = ApConfigGP.GetGPParameterFromApLayer("", tmpLayer, "in_groupbasin_features")
                parameterArray.Add(groupBasinInParam)
                ' Set right after each Add, so index 0 is group basin, 1 hydro junction, 2 sink
                ' point and 3 group junction.
                m_groupBasinIndex = 0

                tmpLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroJunction", tmpPath, True)
                groupBasinInParam = ApConfigGP.GetGPParameterFromApLayer("", tmpLayer, "in_hydrojunction_features")
                parameterArray.Add(groupBasinInParam)
                m_hydroJunctionIndex = 1

                tmpLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoint", tmpPath, True)
                groupBasinInParam = ApConfigGP.GetGPParameterFromApLayer("", tmpLayer, "in_sinkpoint_features")
                parameterArray.Add(groupBasinInParam)
                m_sinkPointIndex = 2

                tmpLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GroupJunction", tmpPath, True)
                ' The only parameter marked as output. The other three use
                ' GetGPParameterFromApLayer's default direction.
                groupJunctionOutParam = ApConfigGP.GetGPParameterFromApLayer(tmpPath, tmpLayer, "out_groupjunction_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                parameterArray.Add(groupJunctionOutParam)
                m_groupJunctionIndex = 3

                Return parameterArray

            Catch ex As Exception
                ' On failure the error is logged and the property falls through, returning
                ' Nothing, which is VB's default for a reference-typed property.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs on every exit, success or failure, forcing a collection and waiting for
                ' finalizers before the property returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try

            'Set the global parameter variables
            If m_parameters Is Nothing Then
                ' ParameterInfo also sets the index fields and the utilities object, so this first
                ' call prepares the state that the rest of Validate needs.
                m_parameters = ParameterInfo
            End If

            'Consolidating the GetParameterByName calls 
            If updateValues Then
                ' Runs only when the framework asks for value updates, and before internal
                ' validation so the checks see the refreshed field lists.
                UpdateParameters(paramvalues, envMgr)
            End If

            'Internally validate the parameters according to property type
            Dim eMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' Update messages
            UpdateMessages(paramvalues, envMgr, eMessages)

            Return eMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Any exception becomes a single error message with code 2 instead of propagating to
            ' the framework.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

        Try
            ' From here on, InternalValidate in Validate checks the values passed in rather than
            ' the template array.
            m_parameters = paramvalues


            'update in_groupbasin_features XML input schema parameter
            Dim apls As New ApLayers
            Dim apl As ApLayer
            Dim apf As ApFields
            Dim apft As ApField
            Dim mapLayer As ApLayer
            ' Builds the expected schema for the output: HYDROID, FTYPE, JUNCTIONID and ELEV, all
            ' marked as required.
            apl = apls.Create("GroupJunction", False)
            apf = apl.Fields()
            apft = apf.Create("HYDROID", ApField.ApFieldMustExist.msg_True)
            apf.Add(apft, apft.TagName)
            apft = apf.Create("FTYPE", ApField.ApFieldMustExist.msg_True)
            apf.Add(apft, apft.TagName)
            apft = apf.Create("JUNCTIONID", ApField.ApFieldMustExist.msg_True)
            apf.Add(apft, apft.TagName)
            apft = apf.Create("ELEV", ApField.ApFieldMustExist.msg_True)
            apf.Add(apft, apft.TagName)
            apls.Add(apl, apl.TagName)


            ' Reads the output parameter by the index recorded in ParameterInfo.
            Dim gpParam As IGPParameter = CType(paramvalues.Element(m_groupJunctionIndex), IGPParameter)
            Dim gpValue = m_gpUtilities.UnpackGPValue(gpParam)

            ' Field information is pushed into the parameter only when the user has supplied a
            ' value; an empty value leaves the parameter unchanged.
            If Not gpValue.IsEmpty Then
                mapLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apl.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(gpParam, apl, mapLayer)
            End If


            ' Same pattern for the group basin input, which must carry an ISPITTED field.
            apl = apls.Create("GroupBasin", True)
            apf = apl.Fields()
            apft = apf.Create("ISPITTED", ApField.ApFieldMustExist.msg_True)
            apf.Add(apft, apft.TagName)
            apls.Add(apl, apl.TagName)

            gpParam = CType(paramvalues.Element(m_groupBasinIndex), IGPParameter)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)

            If Not gpValue.IsEmpty Then
                mapLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apl.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(gpParam, apl, mapLayer)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If CType(Messages, IGPMessage).IsError Then Exit Sub

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Dim SpatialRef As ISpatialReference = Nothing
        Dim valueTable As New Hashtable

		Try

            ' Execute repeats the manager lookup, so it gets the config node and project names
            ' even when ParameterInfo ran against a different map state.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            'if ProgMgr is nothing, load the xml
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim codeLocation As String = "Begin Execute"
            Dim debugLevel = ApConfigBasic.ProgDebugLevel()
            Dim errorString As String

            'Process data 
            Dim pGPParam As IGPParameter
            Dim groupBasinGPValue As IGPValue
            Dim hydroJunctionGPValue As IGPValue
            Dim sinkPointGPValue As IGPValue
            Dim groupJunctionGPValue As IGPValue

            'load workspace
            pGPParam = CType(paramvalues.Element(m_groupBasinIndex), IGPParameter)
            ' Each of the four values is unpacked by its stored index, in the same order as
            ' ParameterInfo built them.
            groupBasinGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

            pGPParam = CType(paramvalues.Element(m_hydroJunctionIndex), IGPParameter)
            hydroJunctionGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

            pGPParam = CType(paramvalues.Element(m_sinkPointIndex), IGPParameter)
            sinkPointGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

            pGPParam = CType(paramvalues.Element(m_groupJunctionIndex), IGPParameter)
            groupJunctionGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

            ' Each layer description is paired with its chosen value under the same tag name in
            ' valueTable. Hashtable.Add throws on a repeated key, so each tag may be added only
            ' once.
            Dim apls As New ApLayers
            Dim apl As ApLayer
            Dim apf As ApFields
            Dim apft As ApField
            'group basin
            apl = apls.Create("GroupBasin", True)
            apf = apl.Fields()
            apft = apf.Create("ISPITTED", ApField.ApFieldMustExist.msg_True)
            apf.Add(apft, apft.TagName)
            apls.Add(apl, apl.TagName)
            valueTable.Add(apl.TagName, groupBasinGPValue)

            ' hydro junction
            apl = apls.Create("HydroJunction", True)
            apf = apl.Fields()
            ' The hydro junction layer needs HYDRAULIC_TYPE_DESC, presumably the field that
            ' ArcHydroOp tests against the junction type set built below.
            apft = apf.Create("HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.[True])
            apf.Add(apft, apft.TagName)
            apft = apf.Create("HYDROID", ApField.ApFieldMustExist.[True])
            apf.Add(apft, apft.TagName)
            apft = apf.Create("FTYPE", ApField.ApFieldMustExist.[True])
            apf.Add(apft, apft.TagName)
            apft = apf.Create("ELEV", ApField.ApFieldMustExist.[True])
            apf.Add(apft, apft.TagName)
            apls.Add(apl, apl.TagName)
            valueTable.Add(apl.TagName, hydroJunctionGPValue)

            'sink point
            apl = apls.Create("SinkPoint", True)
            apf = apl.Fields()
            apft = apf.Create("ISTERMINAL", ApField.ApFieldMustExist.[True])
            apf.Add(apft, apft.TagName)
            apls.Add(apl, apl.TagName)
            valueTable.Add(apl.TagName, sinkPointGPValue)

            ' group junction 
            apl = apls.Create("GroupJunction", False, ApLayer.ApLayerType.apFeature, ApLayer.ApLayerCreation.ApInMemory)
            apf = apl.Fields()
            apft = apf.Create("HYDROID", ApField.ApFieldMustExist.msg_True)
            apf.Add(apft, apft.TagName)
            apft = apf.Create("FTYPE", ApField.ApFieldMustExist.msg_True)
            apf.Add(apft, apft.TagName)
            apft = apf.Create("JUNCTIONID", ApField.ApFieldMustExist.msg_True, esriFieldType.esriFieldTypeInteger)
            apf.Add(apft, apft.TagName)
            apft = apf.Create("ELEV", ApField.ApFieldMustExist.msg_True, esriFieldType.esriFieldTypeDouble)
            apf.Add(apft, apft.TagName)
            apls.Add(apl, apl.TagName)
            valueTable.Add(apl.TagName, groupJunctionGPValue)


            ' The spatial reference is taken from the group basin input. If that value is not a
            ' dataset the cast throws, and the outer Catch reports the error.
            SpatialRef = CType(groupBasinGPValue, IDEGeoDataset).SpatialReference

            'create aplayers based on gpvalues
            Dim resultLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apls, valueTable, errorString, SpatialRef, "", False)
            ' errorString starts as Nothing, and in VB, Nothing = "" is True, so an untouched
            ' string counts as no error here.
            If Not errorString = "" Then
                'some error happens, ApConfigGP show messagebox already, so the following line may not be shown in GP windows
                message.AddError(2, errorString)
                Exit Sub
            End If


            ' Used as a set: every junction type name is stored as both key and value.
            Dim jTypeTable As New Hashtable
            ' This lookup goes through ApConfigWork.apProgMgr and ApConfig.ConfigNodeName() rather
            ' than the manager and node name found above.
            Dim jTypeRoot As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(), "GenerateGroupJunction", "JunctionTypes")
            ' Without a JunctionTypes node, a warning is added and the five built-in types are
            ' used instead.
            If jTypeRoot Is Nothing Then
                message.AddWarning("Could not find the ApFunction(GenerateGroupJunction)>JunctionTypes node in the XML. Using default hydraulic types: BRID, CULV, DAM, LEV, CS.")
                jTypeTable.Add("BRID", "BRID")
                jTypeTable.Add("CULV", "CULV")
                jTypeTable.Add("DAM", "DAM")
                jTypeTable.Add("LEV", "LEV")
                jTypeTable.Add("CS", "CS")
            Else
                ' Each child node contributes its Name attribute. For example, children named BRID
                ' and DAM give the set {BRID, DAM}. A repeated name makes Hashtable.Add throw, and
                ' a child without Name yields Nothing from GetNamedItem; both end in the outer
                ' Catch.
                For ix As Integer = 0 To jTypeRoot.ChildNodes.Count - 1
                    Dim jTypeNode As XmlNode = jTypeRoot.ChildNodes.Item(ix)
                    jTypeTable.Add(jTypeNode.Attributes.GetNamedItem("Name").Value, jTypeNode.Attributes.GetNamedItem("Name").Value)
                Next
            End If

            ' Does the actual generation on the resolved layers, honouring cancellation through
            ' trackcancel and reporting failures through errorString.
            ArcHydroOp.GenerateGroupJunction(resultLayers, jTypeTable, ApConfigBasic.ProgDebugLevel, trackcancel, message, errorString)
            If Not errorString = "" Then 'all error messages need show MessageBox here and add in GP messages for the development of error message on GP windows
                message.AddError(2, errorString)
                Exit Sub
            End If

            'Post processing, add the layer to map and apply generic symbology
            If m_gpUtilities.CanAddToMap() = True Then
                If m_geoProcessor.AddOutputsToMap Then
                    Dim groupJunctionLayer As ApLayer = resultLayers.GetApLayerByTagName("GroupJunction")
                    ' Rebuilds the output value from the real feature class path, packs it back
                    ' into the parameter, adds it to the map with symbology, and then sets the
                    ' same path as the parameter's text.
                    groupJunctionGPValue = m_gpUtilities.CreateParameterValue(groupJunctionLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(groupJunctionGPValue, pGPParam)
                    m_gpUtilities.AddToMap(groupJunctionGPValue, groupJunctionLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, groupJunctionLayer)
                    pGPParam.Value.SetAsText(groupJunctionLayer.FullDataPathFC)
                End If
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
        Finally
            ' Runs on every exit path and releases the COM spatial reference taken from the group
            ' basin input, if one was obtained.
            If Not SpatialRef Is Nothing Then
                Marshal.ReleaseComObject(SpatialRef)
                SpatialRef = Nothing
            End If
        End Try
    End Sub

End Class
