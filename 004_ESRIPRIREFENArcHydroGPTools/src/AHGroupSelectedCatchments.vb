Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

#Region "Overview"
#End Region

Public Class AHGroupSelectedCatchments
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    'class members for setting up the function
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_metaDataFile As String = "GroupSelectedCatchments_archydro.xml"
    'metadata file name - the immediate file name with path to be specified at 10.1 
    Private m_helpContextID As Long = 60080304
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApFramework.ApProgworkMgr
    Private m_configNodeName As String

    'In Validate...UpdateParameters()  Order matters:
    Private m_catchmentIndex As Integer
    Private m_outputIndex As Integer
    Private m_overwriteIndex As Integer

    Public Sub New()
        'set the defaults when the function is created
        'If you need to do initialization do it here and not in the Initialize Method
        'Be careful when performing initializtion in New() because this method 
        'is fired when the functions are first discovered when ArcObjects hits the registry and not by ArcMap.

        'Public Initialize sub maybe be called twice, 
        'once for design time and once for runtime of a tool. 
        'The GP object passed is used at runtime to get/set properties. 
        'This same method is called by ArcMap/Catalog so you may want to implement a 
        'singleton within this routine to do one time initialization. 
    End Sub

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' This must equal the name passed to GetFunctionName in FullName, or the factory
            ' lookup will not find this tool.
            Return "GroupSelectedCatchments"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Group Selected Catchments"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            'It is required to reference esriCore.esriSystemUI when implementing this method
            Dim pFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(pFactory.GetFunctionName("GroupSelectedCatchments"), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' The tool never blocks on a licence check.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'Provide CLSID string of the class that implements IGPFunctionUI if you have a custom UI
            'Don't return nothing, simply don't implement this interface unless you want to use a custom UI
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                End If
                '---Use configs from ArcMap to get basic info 
                '---in the future, open ArcToolBox may also work

                Me.m_apProgMgr = GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
                ' Outside ArcMap there is no map manager, so the configuration is loaded from
                ' ArcHydroTools.xml in the application path. In that branch m_ahProjName is not
                ' set.
                If Me.m_apProgMgr Is Nothing Then
                    Me.m_apProgMgr = New ApProgworkMgr
                    Me.m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    Me.m_configNodeName = Me.m_apProgMgr.LoadXml(Me.m_ahdName)
                Else
                    Me.m_ahProjName = Me.m_apProgMgr.pUtils.GetMapElementName(Me.m_apProgMgr.pMxDoc, Me.m_apProgMgr.pMap.Name, Me.m_apProgMgr.pMap)
                End If

                Dim ahParamArray As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                Dim pcatchmentParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim poutputParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

                '---Use configs from config.xls
                Dim pcatchmentApLayer As ApLayer 'table view
                Dim pcatchmentApTag As String
                pcatchmentApLayer = GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "Catchment", pcatchmentApTag, True, ApLayer.ApLayerType.unknown, esriGeometryType.esriGeometryPoint)
                pcatchmentParam = GetGPParameterFromApLayer("", pcatchmentApLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                ahParamArray.Add(pcatchmentParam)
                ' The catchment, overwrite and output indices must match the order of the Add
                ' calls here (0, 1, 2). Validate, UpdateParameters and Execute read paramvalues
                ' only through these fields, so reordering the Add calls without updating them
                ' makes Execute read the wrong parameter.
                Me.m_catchmentIndex = 0

                'Allow overwrite
                pcatchmentParam = GetGPParameterBoolean(ReturnBooleanDomain("OVERWRITE_YES", "OVERWRITE_NO"), False, "overwrite_group", "Overwrite Existing GroupID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                ahParamArray.Add(pcatchmentParam)
                Me.m_overwriteIndex = 1

                ' The output is a derived parameter. UpdateParameters sets it from the catchment
                ' input, so the user never enters it.
                poutputParam = GetGPParameterDerivedFeatureTypeClass("out_catchment", "Output Catchment FeatureClass")
                ahParamArray.Add(poutputParam)
                Me.m_outputIndex = 2

                Return ahParamArray
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False)
            Finally
                ' This runs on every exit, including after the Return. Forcing collection and
                ' waiting for finalizers lets the ArcObjects wrappers created here release their
                ' COM references.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            'If the UpdateValues parameter is True, then call UpdateParameters and UpdateMessages
            'Cannot do anythting in Validate that will result in a schema lock
            If updateValues Then
                ' This runs before InternalValidate so that the derived output and the field
                ' checks are already in place. UpdateParameters also replaces m_parameters with
                ' paramvalues.
                UpdateParameters(paramvalues, envMgr)
            End If
            Dim pGPMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pGPMessages)
            Return pGPMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
            Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pOutParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim ApLayers As New ApFramework.ApLayers
            Dim ApLayer As ApFramework.ApLayer = ApLayers.Create("Catchment", True)
            Dim ApFields As ApFramework.ApFields = ApLayer.Fields
            Dim ApField As ApFramework.ApField
            ' GROUPID is marked as must-exist, so a catchment input without that field is rejected
            ' here and again in Execute.
            ApField = ApFields.Create("GROUPID", ApFramework.ApField.ApFieldMustExist.Yes)
            ApFields.Add(ApField, ApField.TagName)
            ApLayers.Add(ApLayer, ApLayer.TagName)

            'Assign GroupID to catchment
            'Check if the cathcment feature has been validated
            pGPParam = paramvalues.Element(Me.m_catchmentIndex)
            ' Field checks run only once the catchment parameter has a value. The output is
            ' derived from the input on every call either way.
            If Not m_gpUtilities.UnpackGPValue(pGPParam).IsEmpty Then
                UpdateGPParameterWithFields(pGPParam, ApLayer, GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, ApLayer.TagName))

            End If
            pGPParam = paramvalues.Element(Me.m_catchmentIndex)
            pOutParam = paramvalues.Element(Me.m_outputIndex)
            UpdateOutputDETableWithInput(pGPParam, pOutParam)

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
                'Do nothng now. Buffer Tool did not complete execute one layer input messed up Parameters. GP message need not be reset. 
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        '---Use configs from ArcMap to get basic info 
        Try
            ' This repeats the lookup from ParameterInfo because Execute may run on an instance
            ' whose ParameterInfo never ran.
            Me.m_apProgMgr = GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
            If Me.m_apProgMgr Is Nothing Then
                Me.m_apProgMgr = New ApProgworkMgr
                Me.m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                Me.m_configNodeName = Me.m_apProgMgr.LoadXml(Me.m_ahdName)
            Else
                Me.m_ahProjName = Me.m_apProgMgr.pUtils.GetMapElementName(Me.m_apProgMgr.pMxDoc, Me.m_apProgMgr.pMap.Name, Me.m_apProgMgr.pMap)
            End If

            Dim pParam As IGPParameter
            Dim gpVal As IGPValue

            Dim debugLevel As Integer = ApConfigBasic.ProgDebugLevel

            ' ParameterInfo makes m_gpUtilities and sets the parameter indices read below.
            If m_gpUtilities Is Nothing Then
                m_parameters = ParameterInfo
            End If
            pParam = paramvalues.Element(Me.m_catchmentIndex)
            gpVal = Me.m_gpUtilities.UnpackGPValue(pParam)

            '---GPValue array to hold target GPValue used to truncate the layers
            Dim gpValcol As Hashtable = New Hashtable
            Dim stMsgs As String
            Dim inApLayers As New ApLayers

            Dim ApLayer As ApFramework.ApLayer = inApLayers.Create("Catchment", True)
            Dim ApFields As ApFramework.ApFields = ApLayer.Fields
            Dim ApField As ApFramework.ApField
            ApField = ApFields.Create("GROUPID", ApFramework.ApField.ApFieldMustExist.Yes)
            ApFields.Add(ApField, ApField.TagName)
            inApLayers.Add(ApLayer, ApLayer.TagName)
            ' The value is keyed by the layer's tag name so that GetApLayersByGPValueCollection
            ' can pair the "Catchment" definition with the user's input.
            gpValcol.Add(ApLayer.TagName, gpVal)

            '---Populate the ApLayers collection object with the ApLayer object
            'Next UI check if GPValue is empty? So far, does not affect performance
            Dim theApLayers As ApLayers = GetApLayersByGPValueCollection(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, inApLayers, gpValcol, stMsgs)
            ' A non-empty message here means the input could not be matched to the layer
            ' definition. The tool stops before grouping, so nothing is edited.
            If stMsgs <> "" Then
                message.AddError(2, stMsgs)
                Exit Sub
            End If

            'Get overwrite parameter
            Dim oparam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim overwrite As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim bOverwrite As Boolean

            oparam = paramvalues.Element(Me.m_overwriteIndex)
            overwrite = m_gpUtilities.UnpackGPValue(oparam)
            If overwrite.IsEmpty Then
                bOverwrite = False
            Else
                ' Only the text "true" turns overwrite on. An empty value or any other text leaves
                ' existing group identifiers untouched.
                If overwrite.GetAsText = "true" Then
                    bOverwrite = True
                Else
                    bOverwrite = False
                End If
            End If

            ApHydro.ArcHydroOp.GroupSelectedCatchments(theApLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, stMsgs, bOverwrite)
            ' Messages set by the grouping operation are reported as a tool error.
            If stMsgs <> "" Then
                message.AddError(2, stMsgs)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False)
            ' Unlike the other methods, Execute also adds the exception to the tool messages so
            ' the failure shows in the geoprocessing output.
            message.AddError(2, ex.ToString)
        End Try

    End Sub

End Class
