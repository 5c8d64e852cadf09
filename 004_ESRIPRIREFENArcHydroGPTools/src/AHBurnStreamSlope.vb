' Wraps the Arc Hydro BurnStreamSlope operation as a geoprocessing tool that takes a DEM and
' stream lines and writes a stream slope raster and an edit points feature class. ParameterInfo
' builds four parameters with defaults drawn from the ArcHydroTools.xml configuration and records
' their positions for UpdateParameters. Validate builds those parameters on first use, lets
' UpdateParameters copy DEM output properties onto the slope raster, and then runs the standard
' validation. Execute checks the Spatial Analyst license, fills missing inputs from configuration,
' resolves all four layers through the configuration, runs the operation with configured step size
' and start elevation, and can add both outputs to the map. The methods share the GP utilities,
' the cached parameter array and the configuration manager, so Execute relies on ParameterInfo or
' Validate having run first.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI


Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.ArcGIS.GeoAnalyst
'================================================================================
' Class AHBurnStreamSlope
'
' For each grid cell in DEM, delete a grid cell if it intersects with any stream line.
' Assign stream slope for the deleted grid cells.
'================================================================================
<ClassInterface(ClassInterfaceType.None)> _
<Guid("98d0a2e1-fbb2-4cc3-bf96-a673d81a13e2")> _
Public Class AHBurnStreamSlope
    Implements IGPFunction2

#Region "Class Constants"
    ''' <summary>
    ''' Same value as the Guid attribute on the class.
    ''' </summary>
    Public Const ClassId As String = "98d0a2e1-fbb2-4cc3-bf96-a673d81a13e2"
    Private m_metaDataFile As String = "BurnStreamSlope_archydro.xml"
    Public Const InterfaceId As String = "e894f775-46ca-4dfc-9db1-f2b75859187c"
    Public Const EventsId As String = "84a1857b-9c0d-4291-a9d1-2bc6c217717d"
    ''' <summary>
    ''' Returned by HelpContext and narrowed to Integer there.
    ''' </summary>
    Private m_helpContextID As Long = 60030003
#End Region

#Region "Class Private variables"
    ''' <summary>
    ''' Created on the first read of ParameterInfo; Validate, Execute and UpdateParameters all use
    ''' it without a Nothing check.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the ParameterInfo array until UpdateParameters replaces it with the caller's values;
    ''' Execute validates against whatever it holds then.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>
    ''' Used only to read the AddOutputsToMap setting at the end of Execute.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass()
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String

    ''' <summary>
    ''' Set by ParameterInfo to 0 to 3 in declaration order; they stay 0 until ParameterInfo runs,
    ''' and Execute uses the literal positions 0 to 3 instead.
    ''' </summary>
    Private m_DEMIndex As Integer
    Private m_editPointIndex As Integer
    Private m_strSlopeIndex As Integer
    Private m_streamIndex As Integer
#End Region
    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "BurnStreamSlope"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Burn Stream Slope"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                ' Initialize parameters
                Dim [paramArray] As IArray
                Dim prjPath As String

                ' The first call may pass m_configNodeName while it is still Nothing.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' When no manager is returned, a new one loads ArcHydroTools.xml from the
                ' application folder and its result becomes the node name; otherwise only the
                ' project name is refreshed from the manager's map, so m_ahProjName stays unset in
                ' the first case.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                [paramArray] = New ArrayClass
                '================================================================================================
                ' Name for parameters
                '================================================================================================
                Dim apLayer As ApLayer
                ' DEM Raster
                Dim paraDEMRaster As IGPParameterEdit3 = New GPParameterClass
                Dim paraOutDEM As IGPParameterEdit3 = New GPParameterClass
                ' Inputs are built with an empty path, while the two outputs receive prjPath so
                ' their defaults sit under the project location.
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", prjPath)
                paraDEMRaster = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_dem_raster")
                [paramArray].Add(paraDEMRaster)
                m_DEMIndex = 0

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", prjPath)
                ' The variable is reused; the stream parameter is a separate object added at
                ' position 1.
                paraDEMRaster = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_stream_features")
                [paramArray].Add(paraDEMRaster)
                m_streamIndex = 1

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StrSlpDEM", prjPath)
                ' Both outputs are required, so validation reports an error when either is empty.
                paraOutDEM = ApConfigGP.GetGPParameterFromApLayer(prjPath, apLayer, "out_streamslope_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(paraOutDEM)
                m_strSlopeIndex = 2

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "EditPoints", prjPath)
                paraOutDEM = ApConfigGP.GetGPParameterFromApLayer(prjPath, apLayer, "out_editpoints_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(paraOutDEM)
                m_editPointIndex = 3

                ' Returns Nothing when an exception is caught, because the Get then ends without a
                ' Return.
                Return [paramArray]
            Catch ex As Exception
                Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs on every read, success or failure, forcing a full collection and waiting
                ' for finalizers.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Validation with the parameter definitions cached on first call, optional parameter updates,
    ''' and custom message handling.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                            ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate

        Try
            ' ParameterInfo also creates m_gpUtilities, which the next lines need.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            ' UpdateParameters runs before InternalValidate, so copied output properties are part
            ' of what gets validated.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            Dim msg As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, msg)
            Return msg
        Catch ex As Exception
            ' Any failure is logged and reported as a single error message with code 2 instead of
            ' being thrown.
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Runs the tool: license check, default filling, layer resolution, the burn operation, then
    ''' optional map output.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
            ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute

        Try
            Dim msg As String
            ' CheckSpatialAnalystLicense reports failure through msg; any non-empty text stops the
            ' tool before anything is read.
            Call RasterHelper.CheckSpatialAnalystLicense(msg)
            If msg <> "" Then
                message.AddError(2, msg)
                Exit Sub
            End If

            'Validate the parameters
            Dim iMsg As IGPMessages 'hold param warnings
            ' Validates against m_parameters without updating values, so that field must already
            ' hold an array from ParameterInfo or UpdateParameters.
            iMsg = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim bInitalPass As Boolean = False
            ' Any error, including one on an output parameter, makes the second validation pass
            ' run even if neither input gets a default.
            If iMsg.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then bInitalPass = True

            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim prjPath As String
            Dim apLayer As ApLayer
            Dim defaultParamGPValue As IGPValue

            ' Message 0 belongs to the DEM parameter; when it is in error, the configured DEM
            ' layer is packed into the parameter as its value.
            If iMsg.GetMessage(0).IsError Then
                'raster layer
                Dim paramDefault As IGPParameter = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(paramDefault)

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", prjPath)
                defaultParamGPValue = ApConfigGP.GPValueFromApLayer(prjPath, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(defaultParamGPValue, paramDefault)
                'Revalidate
                bInitalPass = True
            End If
            ' Message 1 is the stream parameter, filled from the configured Stream layer in the
            ' same way.
            If iMsg.GetMessage(1).IsError Then
                'create the default value for the raster
                Dim paramDefault As IGPParameter = paramvalues.Element(1)
                m_gpUtilities.UnpackGPValue(paramDefault)

                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", prjPath)
                defaultParamGPValue = ApConfigGP.GPValueFromApLayer(prjPath, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(defaultParamGPValue, paramDefault)


                'Revalidate
                bInitalPass = True
            End If
            If bInitalPass Then
                iMsg = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' After the second pass, only errors on the two inputs stop the tool; output parameter
            ' errors are not checked here.
            bInitalPass = False
            If iMsg.GetMessage(0).IsError Then
                message.AddError(2, "in_dem_raster not defined properly.")
                bInitalPass = True
            End If
            If iMsg.GetMessage(1).IsError Then
                message.AddError(2, "in_stream_features not defined properly.")
                bInitalPass = True
            End If

            If bInitalPass Then
                Exit Sub
            End If

            Dim inParam As IGPParameter = paramvalues.Element(0)
            Dim inDEMGPValue As IGPValue = m_gpUtilities.UnpackGPValue(inParam)
            Dim inParam2 As IGPParameter = paramvalues.Element(1)
            Dim inSTRLyrGPValue As IGPValue = m_gpUtilities.UnpackGPValue(inParam2)
            Dim outParam As IGPParameter = paramvalues.Element(2)
            Dim outStrSlpGPValue As IGPValue = m_gpUtilities.UnpackGPValue(outParam)
            Dim outParam2 As IGPParameter = paramvalues.Element(3)
            Dim outEditPointGPValue As IGPValue = m_gpUtilities.UnpackGPValue(outParam2)

            Dim pInStrmFClass As IFeatureClass
            ' The class decoded here is replaced after layer resolution by the class of the
            ' resolved Stream layer.
            m_gpUtilities.DecodeFeatureLayer(inSTRLyrGPValue, pInStrmFClass, Nothing)

            ' Maps each layer tag to the value the user supplied, so the configuration lookup can
            ' pair every ApLayer with its input or output value.
            Dim pGPValueHT As Hashtable = New Hashtable
            Dim pApLayers As ApLayers = New ApLayers
            Dim pApLayer As ApLayer
            Dim pApField As ApField

            pApLayer = pApLayers.Create("DEM", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pGPValueHT.Add(pApLayer.TagName, inDEMGPValue)

            pApLayer = pApLayers.Create("Stream", True)
            With pApLayer.Fields
                ' FROMELEV and TOELEV are created with the IfExist option on the stream layer, so
                ' the stream layer carries both field definitions.
                pApField = .Create("FROMELEV", ApField.ApFieldMustExist.esriApFieldIfExist)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TOELEV", ApField.ApFieldMustExist.esriApFieldIfExist)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pGPValueHT.Add(pApLayer.TagName, inSTRLyrGPValue)

            ' The slope raster is declared as a grid layer created from a copy, while EditPoints
            ' is a new geodatabase layer with ELEVOLD and ELEVNEW.
            pApLayer = pApLayers.Create("StrSlpDEM", False, ApLayer.ApLayerType.esriApGridLayer, ApLayer.ApLayerCreation.esriApfFromCopy)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pGPValueHT.Add(pApLayer.TagName, outStrSlpGPValue)

            pApLayer = pApLayers.Create("EditPoints", False, ApLayer.ApLayerType.esriApLayerGdb, ApLayer.ApLayerCreation.esriApLayerCreationCreate)
            With pApLayer.Fields
                pApField = .Create("ELEVOLD", ApField.ApFieldMustExist.esriApFieldContinueIfNotExist)
                .Add(pApField, pApField.TagName)
                pApField = .Create("ELEVNEW", ApField.ApFieldMustExist.esriApFieldContinueIfNotExist)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pGPValueHT.Add(pApLayer.TagName, outEditPointGPValue)

            Dim pSpatialReference As ISpatialReference
            ' DirectCast throws if the DEM value is not an IDEGeoDataset; the outer Catch then
            ' reports the full exception text.
            pSpatialReference = DirectCast(inDEMGPValue, IDEGeoDataset).SpatialReference
            Dim tag4Subtype As String = "" 'must assign subtype.
            ' Resolves all four tagged layers against the configuration using the DEM spatial
            ' reference; a non-empty msg afterwards means resolution failed.
            Dim pApLayers2 As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, _
                                                        m_ahProjName, pApLayers, pGPValueHT, msg, pSpatialReference, tag4Subtype, False)
            If msg <> "" Then
                message.AddError(2, msg)
                Exit Sub
            End If

            If msg <> "" Then
                message.AddError(2, msg)
                Exit Sub
            End If

            ' Execute the Burn Stream Script
            Dim pStrSlpDEMLayer As Object
            pStrSlpDEMLayer = pApLayers2.GetApLayerByTagName("StrSlpDEM")
            Dim pApStrLayer As ApLayer

            pApStrLayer = pApLayers2.GetApLayerByTagName("Stream")
            ' Takes the feature class from the resolved Stream layer, which must be a feature
            ' layer for this cast.
            pInStrmFClass = DirectCast(pApStrLayer.pLayer, IFeatureLayer).FeatureClass

            Dim nodeField As ApField = pApStrLayer.Fields.GetApFieldByTagName("FROMNODE")
            Dim ndIDField As ApField = pApStrLayer.Fields.GetApFieldByTagName("TONODE")
            Dim eleFromField As ApField = pApStrLayer.Fields.GetApFieldByTagName("FROMELEV")
            Dim eleToField As ApField = pApStrLayer.Fields.GetApFieldByTagName("TOELEV")
            ' StepSize falls back to 0.75 when empty or non-numeric, so "" or "abc" both yield
            ' 0.75 and "1.5" is kept; the result is then parsed for the regional decimal separator
            ' before CDbl.
            Dim sStepSize As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "BurnStreamSlope", "StepSize", "", "")
            sStepSize = IIf(sStepSize = "", 0.75, sStepSize)
            sStepSize = IIf(IsNumeric(sStepSize), sStepSize, 0.75)
            sStepSize = ApConfigGP.ParseNumberWithRegionalSettingsDelimiter(sStepSize)

            ' The start elevation is read from the AssignStreamSlope section, defaults to 10000
            ' when empty or non-numeric, and is not passed through the regional parser.
            Dim sStartElev As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "AssignStreamSlope", "StartElevation", "", "")
            sStartElev = IIf(sStartElev = "", 10000, sStartElev)
            sStartElev = IIf(IsNumeric(sStartElev), sStartElev, 10000)

            ' Receives the resolved layer set; a message left in msg afterwards is reported as an
            ' error and ends the tool before any map output.
            Call ApHydro.ArcHydroOp.BurnStreamSlope(pApLayers2, _
                                                    CDbl(sStepSize), CDbl(sStartElev), trackcancel, message, msg)

            If msg <> "" Then
                message.AddError(2, msg)
                Exit Sub
            End If

            ' add creat output to the map option for vb.net
            If (m_gpUtilities.CanAddToMap() AndAlso m_geoProcessor.AddOutputsToMap) Then
                apLayer = pApLayers2.GetApLayerByTagName("StrSlpDEM")
                ' Rebuilds the output value from the resolved layer's full path and packs it back
                ' into parameter 2, so the tool reports where the raster was actually written.
                outStrSlpGPValue = m_gpUtilities.CreateParameterValue(apLayer.FullDataPathFC, New GPRasterLayerTypeClass(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outStrSlpGPValue, outParam)
                m_gpUtilities.AddToMap(outStrSlpGPValue, apLayer.Name, False, Nothing)

                ' Symbology is applied to the StrSlpDEM layer object fetched before the operation
                ' ran.
                ApConfigGP.ApplySymbology(m_apProgMgr, pStrSlpDEMLayer)
                outParam.Value.SetAsText(apLayer.FullDataPathFC)

                apLayer = pApLayers2.GetApLayerByTagName("EditPoints")
                ' Same steps for the edit points, packed back into parameter 3 as a feature layer
                ' value.
                outEditPointGPValue = m_gpUtilities.CreateParameterValue(apLayer.FullDataPathFC, New GPFeatureLayerTypeClass(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outEditPointGPValue, outParam2)
                m_gpUtilities.AddToMap(outEditPointGPValue, apLayer.Name, False, Nothing)

                outParam2.Value.SetAsText(apLayer.FullDataPathFC)
            End If

        Catch ex As Exception
            ' Any exception is reported as an error holding the full exception text, with no
            ' logging.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the function name through the toolbox factory using "BurnStreamSlope", which must
    ''' match Name.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            Dim functionFactory As IGPFunctionFactory
            Dim functionName As Object
            functionFactory = New AHGPFunctionFactory
            functionName = functionFactory.GetFunctionName("BurnStreamSlope")
            Return DirectCast(functionName, IName)
        End Get
    End Property

    ''' <summary>
    ''' Nothing leaves output rendering to the defaults.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID ' Return the help context identifier
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm" ' Return the path to the .chm or .hlp file
        End Get
    End Property
    ''' <summary>
    ''' Always True; the Spatial Analyst check happens at the start of Execute instead.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    ''' <summary>
    ''' Nothing means the standard tool dialog is used.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Exceptions raised here are only logged, so Validate still returns the messages it was given.
    ''' </summary>
    Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            Call CType(Messages, IGPMessage).IsError()
        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the caller's values in m_parameters and, when a DEM is set, copies output properties
    ''' from it onto the stream slope raster parameter; the edit points output is not changed.
    ''' </summary>
    Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
            Dim inParam As IGPParameter
            ' Relies on the indices set by ParameterInfo; Validate calls ParameterInfo first,
            ' which sets them.
            inParam = paramvalues.Element(m_DEMIndex)
            Dim inDEMGPValue As IGPValue = m_gpUtilities.UnpackGPValue(inParam)

            Dim outBFillDEMGPValue As IGPValue
            If Not inDEMGPValue.IsEmpty Then
                Dim outParam As IGPParameter
                outParam = paramvalues.Element(m_strSlopeIndex)
                outBFillDEMGPValue = m_gpUtilities.UnpackGPValue(outParam)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, inDEMGPValue, outBFillDEMGPValue)
                m_gpUtilities.PackGPValue(outBFillDEMGPValue, outParam)
            End If

        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

End Class
