' Declares the parameters and validation for a geoprocessing tool. Its inputs are points to
' delineate, flow direction, stream, optional snap stream, catchment and adjoint catchment layers,
' and its outputs are watershed and watershed-point feature layers. ParameterInfo builds the eight
' parameters in a fixed order and records each position in an index field. UpdateParameters later
' reads values through those indices, so ParameterInfo must run first and the Add order must match
' the index values. Validate fetches ParameterInfo on first use, lets UpdateParameters fill output
' fields and properties when asked to update values, then runs the framework's internal validation
' and UpdateMessages. Layer defaults come from a project manager found in the current map or,
' failing that, loaded from the tools' XML configuration, and that manager and the config node and
' project names are kept across calls.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.gp
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Partial Public Class AHWatershedDelineation : Implements IGPFunction2
#Region "Private Fields"
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter set used for internal validation; filled from ParameterInfo on the first Validate
    ''' and replaced with the caller's values whenever UpdateParameters runs.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "WatershedDelineation_archydro.xml"
    Private m_helpContextID As Long = 60080205
    ''' <summary>
    ''' Full path of the XML configuration file, set only when no project manager is found in the
    ''' map.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Project manager and configuration node name shared by ParameterInfo and UpdateParameters for
    ''' every layer lookup; the node name stays Nothing until the fallback load sets it.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions of each parameter in the array built by ParameterInfo; all stay 0 until that
    ''' getter runs, and UpdateParameters reads parameter values through them.
    ''' </summary>
    Private m_PointIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_streamGridIndex As Integer
    Private m_snapStreamGridIndex As Integer
    Private m_catchmentIndex As Integer
    Private m_adjointCatchmentIndex As Integer
    Private m_watershedIndex As Integer
    Private m_watershedPointIndex As Integer
#End Region
#Region "Class constructor"
    Public Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    End Sub
#End Region
#Region "IGPFunction Interface Implementations"
    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "WatershedDelineation"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Watershed Delineation"
        End Get
    End Property
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction2.FullName
        Get

            ' Asks the tool factory for the name object registered under the same string that Name
            ' returns, so the two strings must stay equal.
            Return CType(New AHGPFunctionFactory(), IGPFunctionFactory).GetFunctionName("WatershedDelineation")
        End Get
    End Property
    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            ' Convert.ToInt32 would throw if the stored Long left the Int32 range; the value held
            ' here fits.
            Return Convert.ToInt32(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    ''' <summary>
    ''' The tool reports itself licensed in every case.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction2.DialogCLSID
        Get
            ' Nothing means no custom dialog class is named for the tool.
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction2.ParameterInfo
        Get
            Dim sOutPath As String
            Try
                ' Utilities are created lazily here, and Validate and UpdateParameters rely on the
                ' instance this getter leaves behind.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Looks for a project manager in the current map; on the first call
                ' m_configNodeName is still Nothing when passed in.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                Dim pFLayer As IFeatureLayer
                Dim pDomain As IGPFeatureClassDomain

                Dim pRecordSetInit As IRecordSetInit
                Dim pGPRecordSet As IGPRecordSet
                Dim pGPFeatureRecordSetLayer As IGPFeatureRecordSetLayer

                ' Fallback: load the configuration file from the application path and keep the
                ' node name LoadXml returns; m_ahProjName keeps whatever value it had in this
                ' branch.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name is the map element name of the active map and is passed to
                    ' every GetApLayer lookup below.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' The order of Add calls below defines the parameter positions, and each index
                ' field is set right after its Add; for example flow direction is the second Add,
                ' so m_flowDirIndex is 1.
                Dim pArray As IArray = New ESRI.ArcGIS.esriSystem.Array
#Region "Input Parameters"

                'input points
                Dim input_points As IGPParameter = New GPParameterClass
                Dim pGPParameterEdit3 As IGPParameterEdit3 = CType(input_points, IGPParameterEdit3)
                Dim pGPParameter As IGPParameter = New GPParameterClass

                Dim pFeatureSchema As IGPFeatureSchema = New GPFeatureSchemaClass
                pFeatureSchema.GeometryType = esriGeometryType.esriGeometryPoint

                Dim pSchema As IGPSchema = CType(pFeatureSchema, IGPSchema)

                ' The feature class of this layer file gives the schema for the points the user
                ' supplies; if opening or reading it fails, control goes to the Catch and the
                ' getter returns Nothing.
                Dim sFileName As String = ApConfig.AppPath & "lyrfiles\WatershedDelineationPoint.lyr"
                pFLayer = m_gpUtilities.OpenFeatureLayerFromString(sFileName)
                pDomain = New GPFeatureClassDomain
                ' The domain accepts point geometry only.
                pDomain.AddType(esriGeometryType.esriGeometryPoint)
                pGPParameterEdit3.Domain = CType(pDomain, IGPDomain)

                ' A record set is built from the template feature class with no query filter and
                ' placed in a feature record set layer that becomes the parameter's default value.
                pRecordSetInit = New RecordSetClass
                pRecordSetInit.SetSourceTable(CType(pFLayer.FeatureClass, ITable), _
                                                   CType(Nothing, IQueryFilter))
                pGPRecordSet = New GPRecordSetClass
                pGPRecordSet.RecordSet = CType(pRecordSetInit, IRecordSet)
                Dim pgpfrl As IGPRecordSet = New GPFeatureRecordSetLayerClass
                pgpfrl.RecordSet = New RecordSetClass
                pgpfrl.RecordSet = CType(pRecordSetInit, IRecordSet)

                pGPFeatureRecordSetLayer = CType(New GPFeatureRecordSetLayerClass, IGPFeatureRecordSetLayer)
                pGPFeatureRecordSetLayer = CType(pgpfrl, IGPFeatureRecordSetLayer)
                ' The parameter's data type is a feature record set layer, matching the value
                ' object assigned on the next line.
                pGPParameterEdit3.DataType = CType(New GPFeatureRecordSetLayerType, IGPDataType)
                pGPParameterEdit3.Value = CType(pGPFeatureRecordSetLayer, IGPValue)
                pGPParameterEdit3.DisplayName = "Points to delineate"
                pGPParameterEdit3.Name = "in_delpoint_features"
                pGPParameterEdit3.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pGPParameterEdit3.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pArray.Add(input_points)
                m_PointIndex = 0

                'flow direction grid 
                Dim pApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                        m_ahProjName, "FlowDirGrid", sOutPath, True, ApLayer.ApLayerType.DatLayer, esriGeometryType.esriGeometryPoint, _
                        ApLayer.ApHas.DontCare, ApLayer.ApHas.DontCare, Nothing)
                ' Each remaining parameter is built from the layer defaults configured for a tag
                ' name; inputs pass an empty path, while the outputs pass sOutPath as it stands
                ' after their own GetApLayer call.
                pGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pArray.Add(pGPParameterEdit3)
                m_flowDirIndex = 1

                'Stream grid layer
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                        m_ahProjName, "StreamGrid", sOutPath, True, ApLayer.ApLayerType.DatLayer, esriGeometryType.esriGeometryPoint, _
                        ApLayer.ApHas.DontCare, ApLayer.ApHas.DontCare, Nothing)
                pGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_stream_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pArray.Add(pGPParameterEdit3)
                m_streamGridIndex = 2

                'Snap Stream Grid Layer
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                        m_ahProjName, "SnapStreamGrid", sOutPath, True, ApLayer.ApLayerType.DatLayer, esriGeometryType.esriGeometryPoint, _
                        ApLayer.ApHas.DontCare, ApLayer.ApHas.DontCare, Nothing)
                ' The snap stream grid is the only optional input; every other input is required.
                pGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_snapstream_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                pArray.Add(pGPParameterEdit3)
                m_snapStreamGridIndex = 3

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                        m_ahProjName, "Catchment", sOutPath, True, ApLayer.ApLayerType.DatLayer, esriGeometryType.esriGeometryPoint, _
                        ApLayer.ApHas.DontCare, ApLayer.ApHas.DontCare, Nothing)
                pGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pArray.Add(pGPParameterEdit3)
                m_catchmentIndex = 4

                'AdjointCatchment Layer
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                        m_ahProjName, "AdjointCatchment", sOutPath, True, ApLayer.ApLayerType.DatLayer, esriGeometryType.esriGeometryPoint, _
                        ApLayer.ApHas.DontCare, ApLayer.ApHas.DontCare, Nothing)
                pGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_adjointcatchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pArray.Add(pGPParameterEdit3)
                m_adjointCatchmentIndex = 5

#End Region

#Region " Output Parameters"
                '' OUTPUT Delineated Catchment 
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                        m_ahProjName, "Watershed", sOutPath, True, ApLayer.ApLayerType.DatLayer, esriGeometryType.esriGeometryPoint, _
                        ApLayer.ApHas.DontCare, ApLayer.ApHas.DontCare, Nothing)
                ' The two outputs are added last, at positions 6 and 7, and both are required.
                pGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer(sOutPath, pApLayer, "out_watershed_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pArray.Add(pGPParameterEdit3)
                m_watershedIndex = 6

                '' OUTPUT Delineated Catchment Point
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                        m_ahProjName, "WatershedPoint", sOutPath, True, ApLayer.ApLayerType.DatLayer, esriGeometryType.esriGeometryPoint, _
                        ApLayer.ApHas.DontCare, ApLayer.ApHas.DontCare, Nothing)
                pGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer(sOutPath, pApLayer, "out_watershedpoint_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pArray.Add(pGPParameterEdit3)
                m_watershedPointIndex = 7
#End Region
                ' Reached only when every step succeeded; after an exception the getter logs it
                ' and returns Nothing, because no Return runs.
                Return pArray
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a collection and waits for pending finalizers before the getter returns,
                ' whether or not the build succeeded.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Runs UpdateParameters before internal validation so output fields and properties are current
    ''' when checked; an exception yields a message set holding one error with code 2 and the
    ''' exception text instead of propagating.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction2.Validate

        Try
            ' Fetching ParameterInfo here also sets the index fields and m_gpUtilities that the
            ' following calls depend on.
            If (m_parameters Is Nothing) Then
                m_parameters = ParameterInfo
            End If

            '' internally validate
            If updateValues Then
                Me.UpdateParameters(paramvalues, envMgr)
            End If
            Dim pGPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            '' update error messages
            UpdateMessages(paramvalues, envMgr, pGPMessages)

            Return pGPMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Dim pFlowDirParam As IGPParameter
        Dim pGPValue As IGPValue


        Try
            ' Stores the caller's values as the parameter set that later Validate calls validate
            ' against.
            m_parameters = paramvalues

            ' The flow direction value, read through its stored index, is the source from which
            ' output properties are derived below.
            pFlowDirParam = CType(paramvalues.Element(m_flowDirIndex), IGPParameter)
            pGPValue = m_gpUtilities.UnpackGPValue(pFlowDirParam)
            Dim pApLayers As New ApLayers
            Dim pApLayer As ApLayer
            Dim pApField As ApField
            ' In-memory descriptions of the two outputs with optional fields; further down only
            ' their tag names are used, to look up the configured layers.
            pApLayer = pApLayers.Create("Watershed", False)
            With pApLayer.Fields()
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Optional)
                .Add(pApField, pApField.TagName)
                pApField = .Create("NAME", ApField.ApFieldMustExist.Optional)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = pApLayers.Create("WatershedPoint", False)
            With pApLayer.Fields()
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Optional)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.Optional)
                .Add(pApField, pApField.TagName)
                pApField = .Create("NAME", ApField.ApFieldMustExist.Optional)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.Optional)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            Dim pOutCatchment As IGPParameter
            Dim pOutCatchmentpoint As IGPParameter
            Dim pOutCatchGPValue As IGPValue
            Dim pOutCatchmentpointGPValue As IGPValue

            pOutCatchment = CType(paramvalues.Element(m_watershedIndex), IGPParameter)
            pOutCatchGPValue = m_gpUtilities.UnpackGPValue(pOutCatchment)
            ' An output with no value yet is left untouched.
            If Not pOutCatchGPValue.IsEmpty Then
                pApLayer = pApLayers.GetApLayerByTagName("Watershed")
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                           m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.DatLayer, esriGeometryType.esriGeometryPoint, _
                           ApLayer.ApHas.DontCare, ApLayer.ApHas.DontCare, Nothing)
                ' Attaches the configured layer's fields to the output parameter; then, only when
                ' a flow direction value exists, derives the output's properties from it and the
                ' environment and packs the changed value back into the parameter.
                ApConfigGP.UpdateGPParameterWithFields(pOutCatchment, pApLayer)
                If Not pGPValue.IsEmpty Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pGPValue, pOutCatchGPValue)
                    m_gpUtilities.PackGPValue(pOutCatchGPValue, pOutCatchment)
                End If
            End If

            ' The watershed point output goes through the same steps with its own tag name.
            pOutCatchmentpoint = CType(paramvalues.Element(m_watershedPointIndex), IGPParameter)
            pOutCatchmentpointGPValue = m_gpUtilities.UnpackGPValue(pOutCatchmentpoint)
            If Not pOutCatchmentpointGPValue.IsEmpty Then
                pApLayer = pApLayers.GetApLayerByTagName("WatershedPoint")
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                        m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.DatLayer, esriGeometryType.esriGeometryPoint, _
                        ApLayer.ApHas.DontCare, ApLayer.ApHas.DontCare, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(pOutCatchmentpoint, pApLayer)
                If Not pGPValue.IsEmpty Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pGPValue, pOutCatchmentpointGPValue)
                    m_gpUtilities.PackGPValue(pOutCatchmentpointGPValue, pOutCatchmentpoint)
                End If
            End If

        Catch ex As Exception
            ' Errors are logged and swallowed, so an output already updated before the failure
            ' keeps its changes.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            ' Nothing is added when validation already produced errors; otherwise the messages
            ' also pass through unchanged.
            If Messages.IsError Then
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
#End Region
#Region " old interface"
    ''' <summary>
    ''' These private members forward to the public interface members with the same arguments and
    ''' return their results.
    ''' </summary>
    Private Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function
    Private ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return ParameterInfo
        End Get
    End Property
    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return DialogCLSID
        End Get
    End Property
    Private ReadOnly Property DisplayName1() As String
        Get
            Return DisplayName
        End Get
    End Property
    Private Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        ' Passes all four arguments straight to Execute.
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub
    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return FullName
        End Get
    End Property
    Private ReadOnly Property HelpContext1() As Integer
        Get
            Return HelpContext
        End Get
    End Property
    Private ReadOnly Property HelpFile1() As String
        Get
            Return HelpFile
        End Get
    End Property
    Private Function IsLicensed1() As Boolean
        Return IsLicensed()
    End Function
    Private ReadOnly Property MetadataFile1() As String
        Get
            Return MetadataFile
        End Get
    End Property
    Private ReadOnly Property Name1() As String
        Get
            Return Name
        End Get
    End Property
    Private Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region
End Class
