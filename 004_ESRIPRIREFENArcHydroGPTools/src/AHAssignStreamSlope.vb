' Defines a geoprocessing tool that passes a stream feature class, a high starting elevation
' number and an elevation drop value to ArcHydroOp.AssignStreamSlope. ParameterInfo builds the
' tool's four parameters and takes their defaults from the ArcHydroTools.xml configuration.
' Validate builds those definitions on its first call and refreshes the input field list through
' UpdateParameters. Execute reloads the configuration and falls back to the configured Stream
' layer when the stream input fails validation. It then checks that the layer has FROMNODE, TONODE
' and numeric FROMELEV and TOELEV fields before it calls the operation. m_gpUtilities is created
' only inside ParameterInfo, so that property must run before Validate, Execute or
' UpdateParameters use it.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro


Public Class AHAssignStreamSlope
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Dim m_metaDataFile As String = "AssignStreamSlope_archydro.xml"
    Dim m_helpContextID As Long = 60030002
    ''' <summary>
    ''' Created on the first ParameterInfo call and reused afterwards; the other members dereference
    ''' it without creating it.
    ''' </summary>
    Dim m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 'make this variable global and initialized only once
    Dim m_parameters As IArray
    Dim m_geoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Full path of the config file, set only when no manager is found in the map and the XML is
    ''' loaded from the application path.
    ''' </summary>
    Dim m_ahdName As String
    Dim m_ahProjName As String
    Dim m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name returned by LoadXml; it is passed back into GetProgMgrInMap and every config
    ''' lookup, and is Nothing until the first load.
    ''' </summary>
    Dim m_configNodeName As String
    ''' <summary>
    ''' Positions in the parameter array, set while ParameterInfo adds each parameter;
    ''' UpdateParameters reads only m_StreamIndex, while Execute uses the literal positions 0 to 2.
    ''' </summary>
    Dim m_DropElevIndex As Integer
    Dim m_OutStreamIndex As Integer
    Dim m_StartElevIndex As Integer
    Dim m_StreamIndex As Integer

#Region "COM GUIDs"
    ''' <summary>
    ''' COM identities of the class, its interface and its events; changing them changes what COM
    ''' registers for this tool.
    ''' </summary>
    Public Const ClassId As String = "a0fc5ca9-e448-4a9f-a274-83942d2af3fa"
    Public Const InterfaceId As String = "e36fa543-b6e5-4cd0-8c95-6fac6613cd60"
    Public Const EventsId As String = "f6691f02-6d6e-4262-910b-b341bde56d66"
#End Region


    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            'base the function name on the gpfunctionfactory
            Dim FactoryObj As AHGPFunctionFactory = New AHGPFunctionFactory
            ' Taking the name from the function factory keeps this tool's name the same as the one
            ' the factory uses to create it.
            Name = FactoryObj.FunctionName(FactoryObj.getFuncNameAssignStreamSlope)
        End Get
    End Property


    Public ReadOnly Property DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Assign Stream Slope"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Any failure is logged and the property then returns Nothing; the Finally block
            ' forces a collection and waits for finalizers whether or not building succeeded.
            Try
                'create the GP utilities object
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                End If
                'init the ArcHydro tools config file
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pArr As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim pParam As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()

                ' The configured "Stream" layer supplies the default value of the input parameter.
                Dim pStreamLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", "")
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pStreamLayer, "in_stream_features")
                pArr.Add(pParam)
                m_StreamIndex = 0

                'Number to to be used at the start elevation location
                Dim sStartElev As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "AssignStreamSlope", "StartElevation")
                ' Missing or non-numeric config text falls back to 10000: "" gives 10000, "abc"
                ' gives 10000, "25000" stays 25000; IIf returns Object, which Option Strict Off
                ' converts back to String.
                sStartElev = IIf(sStartElev = "", 10000, sStartElev)
                sStartElev = IIf(IsNumeric(sStartElev), sStartElev, 10000)


                Dim pLongvalueS As IGPLong
                Dim pNumericDomain As IGPNumericDomain
                pLongvalueS = New GPLongClass
                ' CLng rounds a decimal string such as "12.7" to 13, and a number too large for
                ' Long throws into the Catch below.
                pLongvalueS.Value = CLng(sStartElev)
                pNumericDomain = New GPNumericDomainClass
                ' The inclusive floor means validation accepts only starting numbers of 10000 or
                ' more.
                pNumericDomain.LowLimit = 10000
                pNumericDomain.LowLimitInclusive = True
                pParam = New GPParameterClass
                With pParam
                    .Name = "number_start_elevation"
                    .DisplayName = "High number for starting elevation"
                    .DataType = New GPLongTypeClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Value = pLongvalueS
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = pNumericDomain
                End With
                pArr.Add(pParam)
                ' Recorded so later code can locate this parameter in the value array.
                m_StartElevIndex = 1

                'drop elevation between start and end elevation
                Dim sDropElev As String
                sDropElev = m_apProgMgr.GetFunctionParam(m_configNodeName, "AssignStreamSlope", "DropElevation")
                ' The same fallback as for the start value, with 10 as the default: "" or "x"
                ' gives 10.
                sDropElev = IIf(sDropElev = "", 10, sDropElev)
                sDropElev = IIf(IsNumeric(sDropElev), sDropElev, 10)

                Dim pLongvalueD As IGPLong
                pLongvalueD = New GPLongClass
                pLongvalueD.Value = CLng(sDropElev)

                pNumericDomain = New GPNumericDomainClass
                ' The drop must be at least 10 to pass the domain check.
                pNumericDomain.LowLimit = 10
                pNumericDomain.LowLimitInclusive = True

                pParam = New GPParameterClass
                With pParam
                    .Name = "number_drop_elevation"
                    .DisplayName = "Elevation drop value"
                    .DataType = New GPLongTypeClass
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Value = pLongvalueD
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = pNumericDomain
                End With
                pArr.Add(pParam)
                m_DropElevIndex = 2

                'create new stream featureclass
                pParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_features", "Output FeatureClass")
                pArr.Add(pParam)
                m_OutStreamIndex = 3


                ' Assigned only after all four parameters are added, so a failure part way through
                ' leaves the property returning Nothing.
                ParameterInfo = pArr

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property


    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean,
                             ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

        Try
            ' The first call builds the definitions, which also creates m_gpUtilities; later calls
            ' keep whatever m_parameters holds, including values stored by UpdateParameters.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo()
            If updateValues = True Then Call UpdateParameters(paramvalues, envMgr)

            ' Checks the current values against m_parameters, then lets UpdateMessages adjust the
            ' result.
            Dim gpMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Call UpdateMessages(paramvalues, envMgr, gpMessages)
            Validate = gpMessages

        Catch ex As Exception

            ApConfig.Write2Log(ex.ToString)
            ' A failure is returned as a single error message with code 2 instead of propagating
            ' to the framework.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function


    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel,
                ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            ' Validates without changing any values; an error-level result only marks the run for
            ' revalidation.
            Dim gpMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bCancel As Boolean
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then bCancel = True

            ''init config file
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pQueryFilter As IQueryFilter = Nothing
            ' check streams input layer
            If (gpMessages.GetMessage(0).IsError) Then
                Dim pParam As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                Dim pGPtest As IGPValue
                pGPtest = m_gpUtilities.UnpackGPValue(pParam)
                Dim pLayerMsg As String
                Dim pStreamLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", pLayerMsg)
                Dim pGPStreamValue As IGPValue = ApConfigGP.GPValueFromApLayer(pLayerMsg, pStreamLayer)
                m_gpUtilities.PackGPValue(pGPStreamValue, pParam)
                bCancel = True
            End If
            ' Revalidation runs only when the first check failed or the input was replaced.
            If bCancel Then gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ' The flag is reset so that only the stream input's state after revalidation can stop
            ' execution; errors on the other parameters are not checked here.
            bCancel = False
            If (gpMessages.GetMessage(0).IsError) Then
                message.AddError(2, "in_stream_features not defined properly.")
                bCancel = True
            End If

            If bCancel Then
                Exit Sub
            End If

            Dim pUSInputParam As IGPParameter = paramvalues.Element(0)
            Dim penumDEMGrids As IGPValue = m_gpUtilities.UnpackGPValue(pUSInputParam)

            Dim pInputStreamFC As IFeatureClass
            ' Decodes the input into a feature class; the resolved layer below replaces this
            ' result.
            m_gpUtilities.DecodeFeatureLayer(penumDEMGrids, pInputStreamFC, pQueryFilter)

            Dim pParam1 As IGPParameter = CType(paramvalues.Element(1), IGPParameter)
            Dim pGpStartElevValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam1)
            Dim pParam2 As IGPParameter = CType(paramvalues.Element(2), IGPParameter)
            Dim pGpDropElevValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam2)

            ''''''''''''''''''''''''''''' TEST INPUT FC against APHYDRO *
            'create dummy ApLayers
            Dim pHT As New Hashtable
            Dim pApLayers As New ApLayers()
            Dim pApLayer As ApLayer = pApLayers.Create("Stream")
            With pApLayer.Fields
                Dim pApField As ApField = .Create("FROMNODE")
                .Add(pApField, pApField.TagName)
                pApField = .Create("TONODE")
                .Add(pApField, pApField.TagName)
                ' FROMELEV and TOELEV must exist and be numeric; FROMNODE and TONODE are only
                ' listed with the default ApField rule.
                pApField = .Create("FROMELEV", ApField.ApFieldMustExist.ApMustExistNumeric)  'numeric field
                .Add(pApField, pApField.TagName)
                pApField = .Create("TOELEV", ApField.ApFieldMustExist.ApMustExistNumeric)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pHT.Add(pApLayer.TagName, penumDEMGrids)
            Dim pErrMsg As String
            Dim pTestApLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pHT, pErrMsg)
            ' A non-empty message means the input does not satisfy the template, so the tool stops
            ' before the operation runs.
            If pErrMsg <> "" Then
                message.AddError(2, pErrMsg)
                Exit Sub
            End If
            If pErrMsg <> "" Then
                message.AddError(2, pErrMsg)
                Exit Sub
            End If

            ''''''' START FUNCTION ''''''
            Dim pTestStreamLayer As ApLayer = pTestApLayers.GetApLayerByTagName("Stream")
            ' Uses the feature class of the resolved layer rather than the decoded one.
            pInputStreamFC = CType(pTestStreamLayer.pLayer, IFeatureLayer).FeatureClass
            ' Fields are looked up by tag, so the real column names passed on may differ from the
            ' tag names.
            Dim pFromNodeField As ApField = pTestStreamLayer.Fields.GetApFieldByTagName("FROMNODE")
            Dim pToNodeField As ApField = pTestStreamLayer.Fields.GetApFieldByTagName("TONODE")
            Dim pFromElevField As ApField = pTestStreamLayer.Fields.GetApFieldByTagName("FROMELEV")
            Dim pToElevField As ApField = pTestStreamLayer.Fields.GetApFieldByTagName("TOELEV")

            ' The start and drop values are passed as text; the operation reports progress and
            ' errors through message and pErrMsg, and is cancelable through trackcancel.
            ArcHydroOp.AssignStreamSlope(pInputStreamFC, pFromNodeField.Name, pToNodeField.Name, pFromElevField.Name,
                                         pToElevField.Name, pGpStartElevValue.GetAsText, pGpDropElevValue.GetAsText,
                                         trackcancel, message, pErrMsg)
            If pErrMsg <> "" Then
                message.AddError(2, pErrMsg)
            End If

        Catch ex As Exception
            ' Exceptions become an error carrying the full exception text, including its stack
            ' trace.
            message.AddError(2, ex.ToString)
        End Try

    End Sub


    Public ReadOnly Property FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim FactoryObj As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            ' The factory is cast back to its concrete type because getFuncNameAssignStreamSlope
            ' is not part of IGPFunctionFactory.
            FullName = FactoryObj.GetFunctionName(CType(FactoryObj, AHGPFunctionFactory).getFuncNameAssignStreamSlope)
        End Get
    End Property


    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' Returning Nothing leaves parameter rendering to the framework.
        GetRenderer = Nothing

    End Function


    Public ReadOnly Property HelpContext As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' The Long field is narrowed to Integer implicitly under Option Strict Off.
            HelpContext = m_helpContextID
        End Get
    End Property


    Public ReadOnly Property HelpFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' No license check is made; the tool always reports itself as licensed.
        Return True
    End Function



    Public ReadOnly Property MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property


    Public ReadOnly Property DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Nothing lets the framework use its standard tool dialog.
            Return Nothing
        End Get

    End Property

    ''' <summary>
    ''' This property and the similar ones below carry no Implements clause; their empty Get blocks
    ''' return the type's default value.
    ''' </summary>
    Private ReadOnly Property IGPFunction2_DialogCLSID As UID
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName As String
        Get

        End Get
    End Property

    ''' <summary>
    ''' No Implements clause, and the body does nothing.
    ''' </summary>
    Public Sub Execute1(paramvalues As IArray, TrackCancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages)

    End Sub

    Private ReadOnly Property IGPFunction2_FullName As IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(pParam As IGPParameter) As Object

    End Function

    Private ReadOnly Property IGPFunction2_HelpContext As Integer
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property IGPFunction2_MetadataFile As String
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_Name As String
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_ParameterInfo As IArray
        Get

        End Get
    End Property

 
    ''' <summary>
    ''' Messages from InternalValidate pass through unchanged; only an exception here is logged.
    ''' </summary>
    Public Sub UpdateMessages(paramvalues As IArray, pEnvMgr As IGPEnvironmentManager, Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub


    Public Sub UpdateParameters(paramvalues As IArray, pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            'if the update parameters are causing changes we should save new parameters
            m_parameters = paramvalues
            'Stream feature dataset
            Dim pInStreamParam As IGPParameter = CType(paramvalues.Element(m_StreamIndex), IGPParameter)
            Dim pInStreamValue As IGPValue = m_gpUtilities.UnpackGPValue(pInStreamParam)
            ' Field handling runs only once a stream input has been chosen.
            If Not (pInStreamValue.IsEmpty) Then
                'construct dummy apLayer
                Dim pApLayers As New ApLayers()
                Dim pApLayer As ApLayer = pApLayers.Create("Stream")
                With pApLayer.Fields
                    ' The template lists only the two numeric elevation fields that the operation
                    ' writes.
                    Dim pApField As ApField = .Create("FROMELEV", ApField.ApFieldMustExist.ApMustExistNumeric)  'numeric field
                    .Add(pApField, pApField.TagName)
                    pApField = .Create("TOELEV", ApField.ApFieldMustExist.ApMustExistNumeric)
                    .Add(pApField, pApField.TagName)
                    pApLayers.Add(pApLayer, pApLayer.TagName)
                End With
                pApLayer = pApLayers.GetApLayerByTagName("Stream")
                ' The configured Stream layer is passed along with the template to the field
                ' update helper.
                Dim pStreamLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName)
                Call ApConfigGP.UpdateGPParameterWithFields(pInStreamParam, pApLayer, pStreamLayer)
            End If

        Catch ex As Exception
            ' Failures are only logged, so validation continues with the parameters as they are.
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Private Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        ' Private and not tied to any interface; it always returns Nothing.
        Return Nothing
    End Function

End Class
