' Defines an ArcGIS geoprocessing tool that collects hydro junction, hydro edge, sink point and
' catchment inputs, plus an optional hydraulic element point input, and produces a preferential
' node and a preferential link feature class. ParameterInfo builds the seven parameters from the
' project configuration and records each one's position in the index fields. Validate and
' UpdateParameters fit the two output schemas to a fixed field list. Execute reads the values at
' those recorded positions, pairs each value with a layer description, and resolves them into real
' layers. It then reads a junction-type-to-connection-method table and passes everything to
' ArcHydroOp.AddPointStructureToPreferentialLink before adding the outputs to the map.
' ParameterInfo must run before Execute, because it creates m_gpUtilities and sets the indices,
' and those indices stay 0 until it does.
#Region "Namespaces"

Imports System.Xml
Imports ESRI.PRIREFEN.ArcHydroGPTools.AoFunctions
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ProjectMgr
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports System.Runtime.InteropServices

#End Region

Public Class AHAddPointStructureToPreferentialLink
    Implements IGPFunction2
#Region "Class Member Variables"

    ''' <summary>
    ''' Only read in Execute, through AddOutputsToMap, to decide whether the results are added to
    ''' the map.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, UpdateParameters and Execute call it without a
    ''' null check, so ParameterInfo must have run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Starts as the parameter definitions from ParameterInfo, but UpdateParameters overwrites it
    ''' with the current values, so later Validate calls pass those values to InternalValidate as
    ''' the definitions.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String                  'Holds the optional metadata file name for the function
    Private m_helpContextID As Long

    ''' <summary>
    ''' Set to the full configuration file path only when a new manager has to load it from the
    ''' application path.
    ''' </summary>
    Private m_ahdName As String                  'Holds the arc Hydro menu name
    Private m_ahProjName As String                  'Holds the arc Hydro Project name
    ''' <summary>
    ''' Project manager that every ApConfigGP lookup receives; ParameterInfo and Execute each
    ''' refresh it from the current map.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Configuration node name returned by LoadXml; it is passed unchanged into every layer lookup.
    ''' </summary>
    Private m_configNodeName As String


#End Region

#Region "Class Constructor"

    Public Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

        'To store the metadata file name as a variable
        m_metaDataFile = "AddPointStructureHydroEdgestoPreferentialLink_archydro.xml"
        m_helpContextID = 60080102

    End Sub

#End Region

#Region "IGPFunction Interface Implementations"

    ''' <summary>
    ''' Must stay identical to the string that FullName hands to the function factory, or the
    ''' factory would not resolve this tool.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Name = "AddPointStructureHydroEdgesToPreferentialLink"

        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Add Point Structure HydroEdges to Preferential Link"

        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Looks the tool up by the same string that Name returns, so that the name object
            ' points back to this function.
            Return factory.GetFunctionName("AddPointStructureHydroEdgesToPreferentialLink")

        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' Narrows the stored Long to the Integer that the interface requires.
            Return CInt(m_helpContextID)
        End Get
    End Property


    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Reports the tool as licensed unconditionally; no license check is made.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile

        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing

        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh parameter array on each read: four required inputs, two required outputs and
    ''' one optional input, in a fixed order that the index fields record.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Lazily creates the utilities object that the other interface methods depend on.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities()
                End If
                ' Reuses a project manager already attached to the map if there is one; otherwise
                ' a new manager loads the configuration file and supplies the node name.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else  'looking for ArcHydro Go from the m_apProgMgr initiated
                    ' The project name comes from the current map only when an existing manager
                    ' was found; on the other branch m_ahProjName keeps whatever value it had
                    ' before.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim [paramArray] As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim param_in As IGPParameterEdit3 = New GPParameter
                Dim param_out As IGPParameterEdit3 = New GPParameter

                'hydrojunctions
                Dim tmp_name As String
                Dim tmp_apLayer As ApLayer
                ' Each lookup resolves the configured layer for a tag such as HydroJunction, and
                ' GetGPParameterFromApLayer turns it into a parameter with the given name,
                ' direction and type.
                tmp_apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroJunction", tmp_name, True, ApLayer.ApLayerType.ApLayerTypeAny)
                param_in = ApConfigGP.GetGPParameterFromApLayer("", tmp_apLayer, "in_hydrojunction_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(param_in)
                ' The position is recorded right after the Add, so that UpdateParameters and
                ' Execute read paramvalues at the same slot; reordering the Adds without updating
                ' these numbers would mismatch every value.
                m_hydroJunctionIndex = 0

                'hydroEdges
                tmp_apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", tmp_name, True, ApLayer.ApLayerType.ApLayerTypeAny)
                param_in = ApConfigGP.GetGPParameterFromApLayer("", tmp_apLayer, "in_hydroedge_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(param_in)
                m_hydroEdgeIndex = 1

                'Sinkpoint
                tmp_apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoint", tmp_name, True, ApLayer.ApLayerType.ApLayerTypeAny)
                param_in = ApConfigGP.GetGPParameterFromApLayer("", tmp_apLayer, "in_sinkpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(param_in)
                m_sinkPointIndex = 2

                'Catchment
                tmp_apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", tmp_name, True, ApLayer.ApLayerType.ApLayerTypeAny)
                param_in = ApConfigGP.GetGPParameterFromApLayer("", tmp_apLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(param_in)
                m_catchmentIndex = 3

                ' output nodes created
                tmp_apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialNode", tmp_name, True, ApLayer.ApLayerType.ApLayerTypeAny)
                ' Output parameters receive tmp_name from the preceding lookup as their first
                ' argument, where input parameters receive an empty string.
                param_out = ApConfigGP.GetGPParameterFromApLayer(tmp_name, tmp_apLayer, "out_preferentialnode_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(param_out)
                m_nodeIndex = 4

                ' output link created
                tmp_apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialLink", tmp_name, True, ApLayer.ApLayerType.ApLayerTypeAny)
                param_out = ApConfigGP.GetGPParameterFromApLayer(tmp_name, tmp_apLayer, "out_preferentiallink_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(param_out)
                m_linkIndex = 5

                'Hydraulic Elements Point
                tmp_apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HYDRAULIC_ELEMENT_POINT", tmp_name, True, ApLayer.ApLayerType.ApLayerTypeAny)
                ' This is the only optional parameter; Execute skips its layer entirely when the
                ' value is missing or empty.
                param_in = ApConfigGP.GetGPParameterFromApLayer("", tmp_apLayer, "in_hep_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(param_in)
                m_hepIndex = 6

                Return [paramArray]

            Catch ex As Exception
                ' After a failure is logged, the property returns Nothing, so a caller gets no
                ' parameter array.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs on both success and failure, forcing a collection and waiting for
                ' finalizers before the property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try

            ' The first validation fills m_parameters from ParameterInfo, which also initialises
            ' m_gpUtilities and the index fields.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            If updateValues Then
                ' Rewrites the output schemas before InternalValidate runs, so the validation
                ' checks the updated parameters.
                Call UpdateParameters(paramvalues, envMgr)
            End If

            ' If an error is logged here, the function returns a messages object that carries
            ' the error.
            Dim tmpMsg As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            ' UpdateMessages only inspects tmpMsg; the same object is returned to the caller.
            Call UpdateMessages(paramvalues, envMgr, tmpMsg)
            Return tmpMsg
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Any exception becomes a fresh messages object holding one error with code 2 and the
            ' exception text, so validation never throws to the caller.
            Dim errMsgs As IGPMessages = New GPMessages
            errMsgs.AddError(2, ex.ToString)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Replaces the stored definitions with the current values; see the note on
            ' m_parameters.
            m_parameters = paramvalues
            'out_preferentialnode_features
            Dim apLayers As New ESRI.PRIREFEN.ApFramework.ApLayers
            Dim apLayer As ApLayer
            Dim apField As ApFramework.ApField
            Dim tmpGpParam As IGPParameter
            Dim tmpApLayer As ApFramework.ApLayer

            ' Describes the three fields the node output is expected to carry; the same list is
            ' built in Execute and must be kept in step with it.
            apLayer = apLayers.Create("PreferentialNode", True)
            With apLayer.Fields
                apField = .Create("HYDROID", ApFramework.ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)
                apField = .Create("SINKID", ApFramework.ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)
                apField = .Create("DRAINID", ApFramework.ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)
            End With

            'Retrieves the existing input parameter values
            tmpGpParam = paramvalues.Element(m_nodeIndex)
            'update schema from input value
            If Not m_gpUtilities.UnpackGPValue(tmpGpParam).IsEmpty Then
                'update
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLayer.TagName)
                ' Runs only when the user has already supplied an output value; the configured
                ' layer for the tag is passed along with the field template to adjust that
                ' parameter.
                Call ApConfigGP.UpdateGPParameterWithFields(tmpGpParam, apLayer, tmpApLayer)
            End If

            ' The link output gets the same treatment with its own six-field template, again
            ' mirrored in Execute.
            apLayer = apLayers.Create("PreferentialLink", True)
            With apLayer.Fields  'the attribute fields
                apField = .Create("HYDROID", ApFramework.ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)

                apField = .Create("FNID", ApFramework.ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)

                apField = .Create("TNID", ApFramework.ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)

                apField = .Create("FEATUREID1", ApFramework.ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)

                apField = .Create("FEATUREID2", ApFramework.ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)

                apField = .Create("ISFLIPPED", ApFramework.ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)
            End With

            'Retrieves the existing input parameter values
            tmpGpParam = paramvalues.Element(m_linkIndex)
            'update schema from input values
            If Not m_gpUtilities.UnpackGPValue(tmpGpParam).IsEmpty Then
                'update
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLayer.TagName)
                Call ApConfigGP.UpdateGPParameterWithFields(tmpGpParam, apLayer, tmpApLayer)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Returns early when errors are already present; otherwise no further checks are made.
            If Messages.IsError() Then
                Return
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        ' Filled from configuration later in Execute and cleared in Finally, whichever way the
        ' method exits.
        Dim connMethodDic As Hashtable
        Dim spatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing
        ' Starts as Nothing, and a Visual Basic string comparison treats Nothing as equal to "",
        ' so the checks below fail only when a callee writes text into it.
        Dim tmpMsg As String
        ' Repeats the project manager lookup from ParameterInfo, because Execute can run in a
        ' different call sequence, but it still relies on ParameterInfo for m_gpUtilities and the
        ' indices.
        Try

            'retrieve the main designer parent node
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else  'looking for ArcHydro Go from the m_apProgMgr initiated
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim debugLevel As Integer = ProgDebugLevel

            Dim gpParam As IGPParameter
            Dim gpValue As IGPValue
            ' The junction value stays in gpValue, and gpParam is reused for each later input.
            gpParam = paramvalues.Element(m_hydroJunctionIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = paramvalues.Element(m_hydroEdgeIndex)
            Dim inHydroEdgeFC As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = paramvalues.Element(m_hepIndex)
            Dim inhepGv As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = paramvalues.Element(m_sinkPointIndex)
            Dim inSinkPointFC As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = paramvalues.Element(m_catchmentIndex)
            Dim inCatchmentFC As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            ' The link parameter gets its own variable because gpParam is overwritten; it is
            ' needed again when the output is packed for the map.
            Dim linkParam As IGPParameter = paramvalues.Element(m_linkIndex)
            Dim outPrefLinkFC As IGPValue = m_gpUtilities.UnpackGPValue(linkParam)

            ' After this line gpParam holds the node parameter, and the map step packs the node
            ' output into it, so this must stay the last assignment to gpParam.
            gpParam = paramvalues.Element(m_nodeIndex)
            Dim outPrefNodeFC As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            ' The hydro edge dataset supplies the spatial reference used when resolving layers; a
            ' value that is not a dataset element throws an InvalidCastException here, which the
            ' Catch reports.
            spatialRef = CType(inHydroEdgeFC, IDEGeoDataset).SpatialReference

            ' Maps each layer tag to its unpacked value; every description added to apLayers gets
            ' an entry under the same tag, and a repeated tag would make Hashtable.Add throw.
            Dim unpackValues As New Hashtable

            ' create apLayers
            Dim apLayers As New ApLayers
            Dim apLayer As ApLayer
            Dim apField As ApField

            ' hydrojunction
            apLayer = apLayers.Create("HydroJunction", True)
            ' The four required inputs mark their fields as must-exist Yes, the optional and
            ' catchment inputs use No, and the outputs use Standard.
            With apLayer.Fields
                apField = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistYes)
                .Add(apField, apField.TagName)

                apField = .Create("HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.ApFieldMustExistYes)
                .Add(apField, apField.TagName)

                apField = .Create("FTYPE", ApField.ApFieldMustExist.ApFieldMustExistYes)
                .Add(apField, apField.TagName)

                apField = .Create("ELEV", ApField.ApFieldMustExist.ApFieldMustExistYes)
                .Add(apField, apField.TagName)

                apField = .Create("ISPREFERRED", ApField.ApFieldMustExist.ApFieldMustExistYes)
                .Add(apField, apField.TagName)
            End With
            apLayers.Add(apLayer, apLayer.TagName)
            unpackValues.Add(apLayer.TagName, gpValue)

            apLayer = apLayers.Create("HydroEdge", True)
            With apLayer.Fields
                apField = .Create("ISPREFERRED", ApField.ApFieldMustExist.ApFieldMustExistYes)
                .Add(apField, apField.TagName)
                apField = .Create("FTYPE", ApField.ApFieldMustExist.ApFieldMustExistYes)
                .Add(apField, apField.TagName)
                apField = .Create("FLOWDIR", ApField.ApFieldMustExist.ApFieldMustExistYes)
                .Add(apField, apField.TagName)
            End With
            apLayers.Add(apLayer, apLayer.TagName)
            unpackValues.Add(apLayer.TagName, inHydroEdgeFC)

            ' Both a missing value and an empty value leave this layer out of apLayers and
            ' unpackValues, so the operation below receives no such layer.
            If Not inhepGv Is Nothing AndAlso Not inhepGv.IsEmpty Then
                apLayer = apLayers.Create("HYDRAULIC_ELEMENT_POINT", True)
                With apLayer.Fields
                    apField = .Create("JUNCTIONID", ApField.ApFieldMustExist.ApFieldMustExistNo)
                    .Add(apField, apField.TagName)

                    apField = .Create("POINT_TYPE_DESC", ApField.ApFieldMustExist.ApFieldMustExistNo)
                    .Add(apField, apField.TagName)
                End With
                apLayers.Add(apLayer, apLayer.TagName)
                unpackValues.Add(apLayer.TagName, inhepGv)
            End If

            ' sinkPoint
            apLayer = apLayers.Create("SinkPoint", True)
            With apLayer.Fields
                apField = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistYes)
                .Add(apField, apField.TagName)
            End With
            apLayers.Add(apLayer, apLayer.TagName)
            unpackValues.Add(apLayer.TagName, inSinkPointFC)

            ' catchment boundary polygons
            apLayer = apLayers.Create("Catchment", True)
            With apLayer.Fields
                apField = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistNo)
                .Add(apField, apField.TagName)
            End With
            apLayers.Add(apLayer, apLayer.TagName)
            unpackValues.Add(apLayer.TagName, inCatchmentFC)

            ' output preferential pathway node
            apLayer = apLayers.Create("PreferentialNode", False, ApLayer.ApLayerType.ApLayerTypeGDBFeatureClass, ApLayer.ApLayerCreation.ApLayerCreationOverwrite)

            ' The outputs are described as geodatabase feature classes created with the overwrite
            ' option; their field lists match those in UpdateParameters.
            With apLayer.Fields
                apField = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)

                apField = .Create("SINKID", ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)

                apField = .Create("DRAINID", ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)
            End With
            apLayers.Add(apLayer, apLayer.TagName)
            unpackValues.Add(apLayer.TagName, outPrefNodeFC)

            ' output preferential pathway link
            apLayer = apLayers.Create("PreferentialLink", False, ApLayer.ApLayerType.ApLayerTypeGDBFeatureClass, ApLayer.ApLayerCreation.ApLayerCreationOverwrite)
            ' the attribute fields
            With apLayer.Fields
                apField = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)

                apField = .Create("FNID", ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)

                apField = .Create("TNID", ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)

                apField = .Create("FEATUREID1", ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)

                apField = .Create("FEATUREID2", ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)

                apField = .Create("ISFLIPPED", ApField.ApFieldMustExist.ApFieldMustExistStandard)
                .Add(apField, apField.TagName)
            End With
            apLayers.Add(apLayer, apLayer.TagName)
            unpackValues.Add(apLayer.TagName, outPrefLinkFC)

            ' Pairs each description with its value by tag, using the hydro edge spatial
            ' reference; a non-empty tmpMsg stops the tool with an error before any processing.
            Dim apLayers_ori As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, unpackValues, tmpMsg, spatialRef)
            If tmpMsg <> "" Then
                message.AddError(2, tmpMsg)
                Return
                'real function to process input parameters of AddPointStructureToPreferentialLink tool
            End If

            ' read connection method
            connMethodDic = New Hashtable
            Dim connMtdNode As XmlNode
            Dim childMtdNode As XmlNode
            Dim iNode As Integer
            ' Reads the junction type table through ApConfigWork.apProgMgr and the default
            ' configuration node, not through m_apProgMgr.
            connMtdNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "ConnectJunctions", "JunctionTypes", "", "")
            ' Without the table, a warning is issued and five hydraulic types are all mapped to
            ' BridgeType; for example, a CULV junction is then handled the same way as a BRID one.
            If connMtdNode Is Nothing Then
                message.AddWarning("Could not find the ApFunction(ConnectJunctions)>JunctionTypes node in the XML. Using default hydraulic types: BRID, CULV, DAM, LEV, CS.")
                connMethodDic.Add("BRID", "BridgeType")
                connMethodDic.Add("CULV", "BridgeType")
                connMethodDic.Add("DAM", "BridgeType")
                connMethodDic.Add("LEV", "BridgeType")
                connMethodDic.Add("CS", "BridgeType")
            Else
                ' Each child node adds its Name attribute as the key and its ConnectionMethod
                ' attribute as the value. A repeated Name makes Add throw, and a missing attribute
                ' makes GetNamedItem return Nothing, so Value throws; either way the Catch reports
                ' the exception.
                For iNode = 0 To connMtdNode.ChildNodes.Count - 1
                    childMtdNode = connMtdNode.ChildNodes.Item(iNode)
                    connMethodDic.Add(childMtdNode.Attributes.GetNamedItem("Name").Value, childMtdNode.Attributes.GetNamedItem("ConnectionMethod").Value)
                Next
            End If

            ' Does the actual processing on the resolved layers; tmpMsg is the channel it uses to
            ' report failure.
            Call ArcHydroOp.AddPointStructureToPreferentialLink(apLayers_ori, connMethodDic, debugLevel, trackcancel, message, tmpMsg)

            If tmpMsg <> "" Then
                message.AddError(2, tmpMsg)
                Return
            End If

            ' Outputs are added only when the utilities allow adding to the map and the
            ' geoprocessor's setting asks for it.
            If m_gpUtilities.CanAddToMap Then
                If m_geoProcessor.AddOutputsToMap Then
                    apLayer = apLayers_ori.GetApLayerByTagName("PreferentialNode")
                    ' Builds a feature layer value from the resolved node layer's data path and
                    ' packs it into gpParam, which still holds the node parameter. The value is
                    ' then added to the map with the layer's name and given its configured
                    ' symbology.
                    outPrefNodeFC = m_gpUtilities.CreateParameterValue(apLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(outPrefNodeFC, gpParam)
                    m_gpUtilities.AddToMap(outPrefNodeFC, apLayer.Name)
                    ApConfigGP.ApplySymbology(m_apProgMgr, apLayer)
                    gpParam.Value.SetAsText(apLayer.FullDataPathFC)

                    apLayer = apLayers_ori.GetApLayerByTagName("PreferentialLink")
                    outPrefLinkFC = m_gpUtilities.CreateParameterValue(apLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    ' Packs into linkParam, kept from earlier, so the link output reaches its own
                    ' parameter rather than the node parameter.
                    m_gpUtilities.PackGPValue(outPrefLinkFC, linkParam)
                    m_gpUtilities.AddToMap(outPrefLinkFC, apLayer.Name)
                    ApConfigGP.ApplySymbology(m_apProgMgr, apLayer)
                    linkParam.Value.SetAsText(apLayer.FullDataPathFC)
                End If
            End If

            Return
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
            Return
        Finally
            ' Runs on every exit path, including the early returns after errors.
            If Not connMethodDic Is Nothing Then
                connMethodDic.Clear()
                connMethodDic = Nothing
            End If
            If Not spatialRef Is Nothing Then
                ' Releases the COM wrapper for the spatial reference taken from the hydro edge
                ' input.
                Marshal.ReleaseComObject(spatialRef)
                spatialRef = Nothing
            End If
        End Try
    End Sub

#End Region

#Region "Class Private Methods"

#End Region

    Private m_sinkPointIndex As Integer

    Private m_hydroJunctionIndex As Integer

    Private m_hydroEdgeIndex As Integer

    Private m_hepIndex As Integer

    Private m_catchmentIndex As Integer

    Private m_linkIndex As Integer

    Private m_nodeIndex As Integer

    Private m_dbIndex As Integer

End Class
