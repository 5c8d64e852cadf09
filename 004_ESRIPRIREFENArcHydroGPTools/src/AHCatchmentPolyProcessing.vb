' Defines a geoprocessing tool that turns a catchment raster into a catchment polygon feature
' class. ParameterInfo describes two parameters, the input raster at index 0 and the output
' feature class at index 1, and UpdateParameters and Execute reuse those indices. While
' m_iInitTool is non-zero, ParameterInfo builds placeholder layers and caches them. After
' UpdateParameters first runs, it takes defaults from the project configuration loaded through
' ApProgworkMgr. Validate drives UpdateParameters and the framework's internal validation, and
' Execute revalidates, maps both values onto ApLayers, runs ArcHydroOp.CatchmentPolygonProcessing
' and may add the result to the map.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Public Class AHCatchmentPolyProcessing
    Implements IGPFunction2

    Public Const ClassId As String = "8052927e-182f-4d8b-9fc2-5e71274937f0"
    Public Const InterfaceId As String = "30e4bdaa-e69f-47a2-9fa6-ff2b9f4d008b"
    Public Const EventsId As String = "62df8649-6ae1-42e8-9543-e0ef1e68fcc3"
    ''' <summary>
    ''' Returned as-is by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "CatchmentPolyProcessing_archydro.xml"
    Private m_helpContextID As Long = 60030005

    ''' <summary>
    ''' Created lazily by Validate, and by ParameterInfo in configured mode. Execute uses it without
    ''' creating it, so a Validate call must come first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the definitions from ParameterInfo until UpdateParameters replaces them with the
    ''' dialog's own value array. Execute validates against whatever it holds at that moment.
    ''' </summary>
    Private m_parameters As IArray
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Filled by LoadXml when no manager is attached to the map, then fed back into GetProgMgrInMap
    ''' and every GetApLayer lookup.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a manager is found in the map; otherwise it keeps its earlier value, which is
    ''' Nothing on first use.
    ''' </summary>
    Private m_ahProjName As String

    ''' <summary>
    ''' Read only for its OverwriteOutput and AddOutputsToMap settings.
    ''' </summary>
    Private m_geoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Positions of the input raster and the output feature class in parameter arrays, assigned in
    ''' ParameterInfo. Before that they default to 0.
    ''' </summary>
    Private m_catIndex As Integer
    Private m_catPolyIndex As Integer
    Private m_linkIndex As Integer

    ' added for the initialization when it has been open for a long time in ArcMap.
    Private m_iInitTool As Integer = -9999

    ''' <summary>
    ''' The parameter array built while m_iInitTool is non-zero, kept so that later reads return the
    ''' same objects instead of rebuilding.
    ''' </summary>
    Private m_parametersInit As IArray


    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "CatchmentPolyProcessing"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Catchment Polygon Processing"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory()
            ' The lookup goes through the factory by Name, so Name must match the name the factory
            ' knows this tool by.
            Return CType(factory.GetFunctionName(Name), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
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
            Try
                ' Configured mode. Use the project manager attached to the map, or load
                ' ArcHydroTools.xml from the application path when none is attached. The project
                ' name is read from the map only in the attached case.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilities
                    End If
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' Unconfigured mode. Once the placeholder array exists, it is returned
                    ' directly.
                    If Not m_parametersInit Is Nothing Then
                        ParameterInfo = m_parametersInit
                        Exit Property
                    End If
                End If

                'Get a parameter array
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array
                'Get input raster parameter
                Dim pParam As IGPParameterEdit3 = New GPParameter
                Dim pParamEdit As IGPParameterEdit3 = New GPParameter

                Dim pLayer As ApLayer
                Dim pathName As String

                If (m_iInitTool = 0) Then
                    ' Looks up the configured "CatchmentGrid" layer. pathName is handed to the
                    ' lookups here and below, and is later used as the output parameter's path.
                    pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", pathName, True, ApLayer.ApLayerType.eLayerTypeUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.eHasNotSpecified, ApLayer.ApHas.eHasNotSpecified, Nothing)
                Else
                    ' Without configuration, a bare grid layer carrying only the tag name stands
                    ' in for the lookup.
                    pLayer = New ApLayer
                    pLayer.TagName = "CatchmentGrid"
                    pLayer.LayerType = ApLayer.ApLayerType.eLayerTypeGrid

                End If

                ' The input is built with an empty path. m_iInitTool is forwarded so the helper
                ' knows which mode produced pLayer.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "Input_Catchment_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)

                [paramArray].Add(pParam)
                m_catIndex = 0

                If (m_iInitTool = 0) Then
                    pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", pathName, True, ApLayer.ApLayerType.eLayerTypeUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.eHasNotSpecified, ApLayer.ApHas.eHasNotSpecified, Nothing)
                Else
                    pLayer = New ApLayer
                    pLayer.TagName = "Catchment"
                    pLayer.LayerType = ApLayer.ApLayerType.eLayerTypePolygon

                End If

                ' The output parameter receives pathName, as left by the lookups above, as its
                ' location.
                pParamEdit = ApConfigGP.GetGPParameterFromApLayer(pathName, pLayer, "Output_Catchment_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(pParamEdit)
                m_catPolyIndex = 1


                ' Only the unconfigured build is cached. Configured builds are recreated on each
                ' read, so they follow the current map configuration.
                If Not m_iInitTool = 0 Then
                    m_parametersInit = [paramArray]
                End If


                ParameterInfo = [paramArray]


            Catch ex As Exception
                ' Errors are only logged. Because the property is assigned only at the end, a
                ' failure returns Nothing to the caller.
                ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Finally
                ' Forces a full collection and waits for finalizers on every read, so unreachable
                ' COM wrappers created while building parameters are finalized now rather than
                ' later.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' The parameter definitions are built lazily on the first validation. An exception is
            ' logged and returned as an error message.
            If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
            If m_parameters Is Nothing Then m_parameters = ParameterInfo

            ' Values are refreshed before internal validation so that the returned messages
            ' describe the updated values.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, gpMessages)

            Return gpMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessages
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim sMsg As String = ""
        Dim pGPMessages As IGPMessages
        Dim bMsg As Boolean
        Dim pGPParam As IGPParameter
        Dim pApLayer As ApLayer
        Dim pGPValueCatGrid As IGPValue
        Dim sPittedDEM As String

        Dim sr As ISpatialReference = Nothing
        Try
            'Check out Spatial Analyst License first.
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            ' A non-empty sMsg means the Spatial Analyst check failed. The tool stops before
            ' reading any parameter.
            If Not sMsg = "" Then
                message.AddError(2, sMsg)
                Exit Sub
            End If

            ' First validation, without updating values. bMsg records that an error was seen and a
            ' second validation is needed.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            If pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bMsg = True
            End If

            ' Same manager resolution as ParameterInfo, except the fallback XML is loaded from
            ' getExePath.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.getExePath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            ' Message 0 belongs to the input raster. When it is an error, the input is replaced by
            ' the configured "CatchmentGrid" layer, with sPittedDEM as its path, and packed back
            ' into paramvalues.
            If pGPMessages.GetMessage(0).IsError Then

                '''''''''''Defaulting layer'''''''
                pGPParam = paramvalues.Element(0)
                pGPValueCatGrid = m_gpUtilities.UnpackGPValue(pGPParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", sPittedDEM, True, ApLayer.ApLayerType.eLayerTypeUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.eHasNotSpecified, ApLayer.ApHas.eHasNotSpecified, Nothing)
                pGPValueCatGrid = ApConfigGP.GPValueFromApLayer(sPittedDEM, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueCatGrid, pGPParam)

                bMsg = True
            End If
            ' Revalidate after an error or after defaulting, so the checks below see the current
            ' values.
            If bMsg Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            End If
            ' bMsg is reused to collect problems from both parameters, so both errors are reported
            ' before the tool exits.
            bMsg = False
            If pGPMessages.GetMessage(0).IsError Then
                message.AddError(2, "Input_Catchment_Raster not defined properly.")
                bMsg = True
            End If
            If pGPMessages.GetMessage(1).IsError Then
                message.AddError(2, "Output_Catchment_Features not defined properly.")
                bMsg = True
            End If
            If bMsg Then Exit Sub


            Dim bOverwriteOutput As Boolean = m_geoProcessor.OverwriteOutput()

            Dim pGPParamCatGridInGP As IGPParameter = paramvalues.Element(m_catIndex)
            Dim pGPValueCatInGP As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamCatGridInGP)

            ' The input's spatial reference is passed to layer resolution. If the value is not an
            ' IDEGeoDataset, the cast throws and the outer handler reports the exception.
            sr = CType(pGPValueCatInGP, IDEGeoDataset).SpatialReference

            Dim pGPParamCatInGP As IGPParameter = paramvalues.Element(m_catPolyIndex)
            Dim pGPValueCatPolyInGP As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamCatInGP)

            ' Maps each ApLayer tag name to the value the user supplied.
            ' GetApLayersByGPValueCollection pairs layers and values by these tags.
            Dim htApLayerNameGPValue As New Hashtable

            Dim apls As ApLayers = New ApLayers()
            ' Layer described by tag only, matched to the input raster value.
            Dim pRLayer As ApLayer = apls.Create("CatchmentGrid", True)
            apls.Add(pRLayer, pRLayer.TagName())
            htApLayerNameGPValue.Add(pRLayer.TagName, pGPValueCatInGP)

            ' The output is a polygon layer created with the zero model. HYDROID and GRIDID are
            ' both marked must-exist, so the resolved feature class is expected to carry both
            ' fields.
            pRLayer = apls.Create("Catchment", False, ApLayer.ApLayerType.eLayerTypePolygon, ApLayer.ApLayerCreation.eLayerZeroModel)
            With pRLayer.Fields
                Dim aField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.eFieldMustExistTrue)
                .Add(aField, aField.TagName())

                aField = .Create("GRIDID", ApField.ApFieldMustExist.eFieldMustExistTrue)
                .Add(aField, aField.TagName())
            End With
            apls.Add(pRLayer, pRLayer.TagName())
            htApLayerNameGPValue.Add(pRLayer.TagName, pGPValueCatPolyInGP)

            ' Resolves both described layers against the configuration and the supplied values. A
            ' non-empty sMsg on return aborts the tool.
            Dim pApLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                                                  apls, htApLayerNameGPValue, sMsg, sr, "", False)
            If Not sMsg = "" Then
                message.AddError(2, sMsg)
                Exit Sub
            End If
            ' The operation receives trackcancel and message directly and reports fatal failure
            ' through sMsg.
            ArcHydroOp.CatchmentPolygonProcessing(pApLayers, trackcancel, message, sMsg)
            If Not sMsg = "" Then
                message.AddError(2, sMsg)
                Exit Sub
            End If
            '
            ' Finally set the output parameters
            '
            Dim catApLayer As ApLayer = pApLayers.GetApLayerByTagName("Catchment")

            ' The result is added only when the utilities allow map output and the geoprocessor's
            ' add-to-map setting is on. The output parameter is then repacked as a feature layer,
            ' and its text is set to the actual feature class path.
            If m_gpUtilities.CanAddToMap Then
                If m_geoProcessor.AddOutputsToMap Then  ' Does the GeoProcessor (not the tool) have the AddToMap flag set?
                    Dim pGPValueCatOutPut As IGPValue = m_gpUtilities.CreateParameterValue(catApLayer.FullDataPathFC, _
                                                                                        New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pGPValueCatOutPut, pGPParamCatInGP)
                    m_gpUtilities.AddToMap(pGPValueCatOutPut, catApLayer.Name, False, Nothing)

                    ApConfigGP.ApplySymbology(m_apProgMgr, catApLayer)
                    pGPParamCatInGP.Value.SetAsText(catApLayer.FullDataPathFC)
                End If
            End If
        Catch ex As Exception
            ' Any exception becomes an error message carrying its full text.
            message.AddError(2, ex.ToString())
        Finally


            ' Runs on every exit, including the early Exit Sub paths, so the spatial reference
            ' taken from the input is always released once obtained.
            If Not sr Is Nothing Then
                Marshal.ReleaseComObject(sr)
                sr = Nothing
            End If

        End Try
    End Sub

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

    End Sub

    Public Function GetRenderer1(ByVal pParam As IGPParameter)

    End Function

    Public Function IsLicensed1() As Boolean

    End Function

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Returns early when the messages already hold an error. Otherwise it adds nothing,
            ' and any exception is only logged.
            If (Messages.IsError) Then
                Exit Sub
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try

    End Sub


    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Try
            '-----------------------------------------------------------------------
            ' Initialization of the parameters when it is open for long time in ArcMap
            ' prevent the unknown value has not be found by the dialog.
            '-----------------------------------------------------------------------
            If Not (m_iInitTool = 0) Then
                ' The first update switches the tool to configured mode, so the next ParameterInfo
                ' call builds defaults from the project configuration.
                m_iInitTool = 0

                m_parameters = ParameterInfo
                '
                'Set the values for those unset values from the dialog
                '
                If Not m_parameters Is Nothing Then

                    Dim pGPParamTemp As IGPParameter3
                    Dim pGPValueTemp As IGPValue
                    Dim pGPParamTempInGP As IGPParameter
                    Dim pGPValueTempInGP As IGPValue

                    ' Copies default text into dialog values in order, but stops at the first
                    ' parameter that already has text. Example: if the input at 0 is set, the loop
                    ' exits at once and the output at 1 gets no default; if 0 is empty, 0 is
                    ' filled and 1 is checked next.
                    For i As Integer = 0 To m_parameters.Count() - 1

                        pGPParamTemp = paramvalues.Element(i)
                        pGPValueTemp = m_gpUtilities.UnpackGPValue(pGPParamTemp)
                        If (Not (pGPValueTemp.GetAsText() = "")) Then Exit For
                        pGPParamTempInGP = m_parameters.Element(i)

                        pGPValueTempInGP = m_gpUtilities.UnpackGPValue(pGPParamTempInGP)
                        pGPValueTemp.SetAsText(pGPValueTempInGP.GetAsText())
                        m_gpUtilities.PackGPValue(pGPValueTemp, pGPParamTemp)

                    Next i

                End If
                '------------------------------------------------------------------------------
            End If

            ' From here, m_parameters is the dialog's own array, so later Validate and Execute
            ' calls validate against the current values.
            m_parameters = paramvalues

            Dim pGPParamCatCat As IGPParameter = paramvalues.Element(m_catIndex)
            Dim pGPValueCatCat As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamCatCat)

            ' Output properties are derived from the input only when an input is set.
            ' UpdateOutputProperties gets the environment and both values, and the changed output
            ' is packed back into its parameter.
            If Not pGPValueCatCat.IsEmpty Then

                Dim pGPParamCatPolyCat As IGPParameter = paramvalues.Element(m_catPolyIndex)
                Dim pGPValueCatPolyCat As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamCatPolyCat)

                ApConfigGP.UpdateOutputProperties(pEnvMgr, pGPValueCatCat, pGPValueCatPolyCat)
                ' for the feature class

                m_gpUtilities.PackGPValue(pGPValueCatPolyCat, pGPParamCatPolyCat)

            End If
        Catch ex As Exception
            ' Failures here are only logged, so validation continues with whatever values were
            ' already packed.
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function
End Class
