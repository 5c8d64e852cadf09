' Exposes a geoprocessing tool that runs the Arc Hydro build-walls operation on a DEM raster. It
' takes a wall height, two cell-buffer counts and optional external wall, internal wall and breach
' line features, and writes a walled DEM. ParameterInfo builds eight parameters in a fixed order,
' seeding layers and numbers from the Arc Hydro configuration document named by the "ahdocument"
' environment value; Validate and Execute read the parameters back by those positions. Execute
' resolves the inputs to configuration layers, calls ArchydroOp.BuildWalls, saves the numbers back
' as the next defaults, and adds the output raster to the map. m_gpUtilities and m_parameters are
' assigned only in ParameterInfo and Validate, so Execute depends on those running first.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcCatalog
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ArcHydroGPTools.ToolBoxHelpers
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ApFramework9


''' <summary>
''' ComClass registers the tool for COM with fixed class, interface and event GUIDs and a ProgId, so
''' the geoprocessing framework can create it by those identifiers; changing them breaks existing
''' registrations.
''' </summary>
<ComClass("b4fab7e5-6fd0-4250-a613-7665f5567817", "1694e047-3f46-4df6-b6d7-d694d7711dbf", "0097a97a-a4ac-4fa7-b2e0-7b6fc4300a97"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHBuildWalls")> _
Public Class AHBuildWalls
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    'Define GP Utilities
    Private m_gpUtilities As GPUtilities ' esri utilities used for validating, opening datasets, etc…
    ''' <summary>
    ''' Returned as-is by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "BuildWalls_archydro.xml"
    ''' <summary>
    ''' Declared Long but returned through the Integer HelpContext property, so it must stay within
    ''' Integer range.
    ''' </summary>
    Dim m_helpContextID As Long = 60030023
    ''' <summary>
    ''' Created once in the constructor and used only to read the "ahdocument" and "ahprojectname"
    ''' environment values.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor
    ''' <summary>
    ''' Parameter definitions cached on the first Validate call and reused as the reference list for
    ''' every InternalValidate call in Validate and Execute.
    ''' </summary>
    Private m_parameters As IArray
    Private m_ahdName As String
    Private m_ahProjName As String
    '******************************************command section***********************************************************
    Private m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Configuration node name returned by ApProgWorkMgr.LoadXml; every GetApLayer,
    ''' GetFunctionParam and SetFunctionParam call is scoped by it.
    ''' </summary>
    Private m_configNodeName As String

    Public Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
    End Sub

    Public ReadOnly Property Name() As String Implements Geoprocessing.IGPFunction.Name
        Get
            Return "BuildWalls"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Build Walls"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements Geoprocessing.IGPFunction.FullName
        Get

            ' The name passed to the factory must match the Name property, or the framework's
            ' function name will point at a different tool.
            Dim factoryName As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            Return factoryName.GetFunctionName("BuildWalls")
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports the tool as licensed.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Nothing makes the framework use its default dialog.
            Return Nothing 'No user interface
        End Get
    End Property
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Any exception while building the list makes the property return Nothing instead of a
            ' partial list.
            Try
                Dim optParamList As IGPParameterEdit
                Dim paramList As IArray = New Array
                ' GPUtilities is first created here, which is why Validate calls ParameterInfo
                ' before using m_gpUtilities.
                m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                m_ahdName = CStr(m_geoProcessor.GetEnvironmentValue("ahdocument"))
                m_ahProjName = CStr(m_geoProcessor.GetEnvironmentValue("ahprojectname"))
                ' CheckAndCreateAHD's return value replaces the environment value and is the
                ' document name LoadXml loads on the next line.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
                Dim strMessage As String
                m_apProgMgr = New ApProgWorkMgr
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                'input DEM
                Dim apDEMLayer As ApLayer
                ' strMessage is passed in uninitialised; after this call it carries whatever the
                ' helper reports, and the WalledDEM output call below consumes it.
                apDEMLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", strMessage)
                ' Parameter 0 is the input DEM; Validate and Execute read it as Element(0), so
                ' this order must not change.
                optParamList = ApConfigGP.GetGPParameterFromApLayer("", apDEMLayer, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramList.Add(optParamList)
                Dim InnerWall_Height As String
                InnerWall_Height = m_apProgMgr.GetFunctionParam(m_configNodeName, "BuildWalls", "WallHeight", "")
                ' A saved value that is not numeric (for example the empty default "") falls back
                ' to 500; a saved "12.5" is kept and becomes 12.5 through CDbl below.
                InnerWall_Height = CStr(IIf(IsNumeric(InnerWall_Height), InnerWall_Height, 500))
                optParamList = ApConfigGP.GetGPParameterDouble(CDbl(InnerWall_Height), 1.0, "innerwall_height", "Inner Wall Height (DEM Z-Unit)", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, -999)
                paramList.Add(optParamList)
                Dim InnerWall_NumPixelsBuffered As String
                InnerWall_NumPixelsBuffered = m_apProgMgr.GetFunctionParam(m_configNodeName, "BuildWalls", "WallBufferNumCells", "")
                ' Falls back to 0 cells when the saved value is not numeric. CLng rounds, so a
                ' saved "2.6" becomes 3.
                InnerWall_NumPixelsBuffered = CStr(IIf(IsNumeric(InnerWall_NumPixelsBuffered), InnerWall_NumPixelsBuffered, 0))
                optParamList = ApConfigGP.GetGPParameterLong(CLng(InnerWall_NumPixelsBuffered), 0.0, "innerwall_buffer", "Inner Wall Buffer (Number of Cells)", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramList.Add(optParamList)
                Dim BreachLine_NumPixelsBuffered As String
                BreachLine_NumPixelsBuffered = m_apProgMgr.GetFunctionParam(m_configNodeName, "BuildWalls", "BreachLineBufferNumCells", "")
                ' Same defaulting as the inner wall buffer, read from its own configuration key.
                BreachLine_NumPixelsBuffered = CStr(IIf(IsNumeric(BreachLine_NumPixelsBuffered), BreachLine_NumPixelsBuffered, 0))
                optParamList = ApConfigGP.GetGPParameterLong(CLng(BreachLine_NumPixelsBuffered), 0.0, "breachline_buffer", "Breachline Buffer (Number of Cells)", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramList.Add(optParamList)
                'output walled DEM
                Dim apDemWallLayer As ApLayer
                Dim paramGPoutput As IGPParameterEdit
                apDemWallLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "WalledDEM", strMessage)
                ' The output walled DEM is parameter 4, which Validate and Execute read as
                ' Element(4).
                paramGPoutput = ApConfigGP.GetGPParameterFromApLayer(strMessage, apDemWallLayer, "out_walleddem_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paramList.Add(paramGPoutput)

                'input External Wall
                Dim apExtWallLayer As ApLayer
                apExtWallLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ExtWallPoly", strMessage)
                ' Parameters 5, 6 and 7 are the optional external wall, internal wall and breach
                ' line features, in that order.
                optParamList = ApConfigGP.GetGPParameterFromApLayer("", apExtWallLayer, "in_external_wall_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                ' The value is cleared so the optional input starts empty even if the
                ' configuration has a layer for it.
                optParamList.Value = Nothing
                paramList.Add(optParamList)

                'input Interal Wall

                Dim apIntWallLayer As ApLayer
                apIntWallLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntWallFeature", strMessage)
                optParamList = ApConfigGP.GetGPParameterFromApLayer("", apIntWallLayer, "in_internal_wall_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                optParamList.Value = Nothing
                paramList.Add(optParamList)

                'input Breach Line
                Dim apBreachLineLayer As ApLayer
                apBreachLineLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BreachLine", strMessage)
                optParamList = ApConfigGP.GetGPParameterFromApLayer("", apBreachLineLayer, "in_breachline_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                optParamList.Value = Nothing
                paramList.Add(optParamList)
                ' Returns eight parameters in the order DEM, wall height, wall buffer, breach line
                ' buffer, walled DEM, external wall, internal wall, breach line.
                Return paramList

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements Geoprocessing.IGPFunction.Validate

        ' Set when the DEM parameter has been replaced, so validation is run again against the new
        ' value.
        Dim bDEMUpdated As Boolean = False
        Try
            ' The first call runs ParameterInfo, which also creates m_gpUtilities and m_apProgMgr
            ' and loads the configuration that the fallback below relies on.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            '-- Explicit Validate
            Dim errorMessages As Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)


            ' Only the first message is examined; if it is an error, the DEM parameter is
            ' overwritten with the DEM layer from the configuration.
            Dim eMessage As IGPMessage = errorMessages.GetMessage(0)
            Dim strMessage As String
            If eMessage.IsError Then


                Dim paramGPinput As IGPParameter = paramvalues.Element(0)
                Dim paramGPvalue As IGPValue = m_gpUtilities.UnpackGPValue(paramGPinput)
                Dim apDEMLayer As ApLayer
                apDEMLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", strMessage)
                Dim DEMGPValue As IGPValue = ApConfigGP.GPValueFromApLayer(strMessage, apDEMLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                ' Packing writes the configured DEM into paramvalues, so the change appears in the
                ' caller's parameter array.
                m_gpUtilities.PackGPValue(DEMGPValue, paramGPinput)
                bDEMUpdated = True

            End If
            If bDEMUpdated Then
                ' Revalidates so the returned messages reflect the substituted DEM instead of the
                ' original error.
                errorMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If
            '-- Custom Validate for Output Properties
            If errorMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                'Update the output properties from the input DEM

                Dim pInputParamvalue As IGPParameter = paramvalues.Element(0)
                ' Output properties are derived only when validation has no errors and a DEM value
                ' is present.
                Dim InputDEMGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pInputParamvalue)

                If Not InputDEMGPValue.IsEmpty Then
                    Dim pOutputParamvalue As IGPParameter = paramvalues.Element(4)
                    Dim OutputDEMGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pOutputParamvalue)
                    ' Copies properties from the input DEM and environment onto the output value,
                    ' which is then packed back into parameter 4.
                    ApConfigGP.UpdateOutputProperties(envMgr, InputDEMGPValue, OutputDEMGPValue)
                    m_gpUtilities.PackGPValue(OutputDEMGPValue, pOutputParamvalue)

                End If

            End If

            Return errorMessages
        Catch ex As Exception
            ' An exception is returned as an error in a new message list.
            Dim exMessages As IGPMessages = New GPMessagesClass
            ' Exceptions are not rethrown; they come back as an error message list with the
            ' exception text.
            exMessages.AddError(2, ex.ToString)
            Return exMessages
        End Try

    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements Geoprocessing.IGPFunction.Execute
        Dim strMessage As String
        Try
            ' Execute repeats Validate's checks because the caller's values may have changed since
            ' validation; updateValues is False here.
            Dim errorMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bShowMessages As Boolean = False
            ' An error severity forces the second validation pass below even when the first
            ' message alone is not an error.
            If errorMessages.MaxSeverity = ESRI.ArcGIS.Geodatabase.esriGPMessageSeverity.esriGPMessageSeverityError Then
                bShowMessages = True
            End If
            Dim eMessage As IGPMessage = errorMessages.GetMessage(0)
            ' Same fallback as Validate: the DEM parameter is replaced with the configured DEM
            ' layer before revalidating.
            If eMessage.IsError Then
                Dim strDEMMessage As String
                Dim paramGPinput As IGPParameter = paramvalues.Element(0)
                Dim paramGPvalue As IGPValue = m_gpUtilities.UnpackGPValue(paramGPinput)
                Dim apDEMLayer As ApLayer
                apDEMLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", strDEMMessage)
                Dim DEMGPValue As IGPValue = ApConfigGP.GPValueFromApLayer(strDEMMessage, apDEMLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(DEMGPValue, paramGPinput)
                bShowMessages = True
            End If
            If bShowMessages Then
                errorMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' Execution stops after the validation messages are copied into message.
            If errorMessages.MaxSeverity = ESRI.ArcGIS.Geodatabase.esriGPMessageSeverity.esriGPMessageSeverityError Then
                ' Remaining errors are handed to the caller's message list and nothing is built.
                message.AddMessages(errorMessages)
                Exit Sub
            End If

            Dim pParam As IGPParameter
            Dim pOutputParam As IGPParameter

            '-- Extract values from the ESRI.ArcGIS.esriSystem.IArray
            pParam = paramvalues.Element(0)
            ' Unpacking follows the positions created in ParameterInfo; reordering parameters
            ' there requires changing these indices.
            Dim InputDEMGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(1)
            Dim WallHeightGPvalue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(2)
            Dim WallBufferGPvalue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(3)
            Dim BreachLineBufferGPvalue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            pOutputParam = paramvalues.Element(4)
            Dim OutputWalledDEMGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pOutputParam)
            pParam = paramvalues.Element(5)
            Dim InputExtWallFeaturesGPvalue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(6)
            Dim InputIntWallFeaturesGPvalue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(7)
            Dim InputBleachLineGPvalue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)


            '-- Get the Config name and load from config file
            m_ahdName = CStr(m_geoProcessor.GetEnvironmentValue("ahdocument"))
            m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)

            m_ahProjName = CStr(m_geoProcessor.GetEnvironmentValue("ahprojectname"))


            m_apProgMgr = New ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Dim debugLevel As Integer

            debugLevel = m_apProgMgr.iProgDebug


            Dim CommandParam As ApLayers  '######################tool imput command section################################
            Dim apParam As ApLayer
            Dim m_htGPValue As Hashtable
            Dim m_apOutFeatureClassLayer As New ApLayers
            ' Each tag name maps to the GP value supplied for it, so the helper can pair layer
            ' definitions with user values by tag.
            m_htGPValue = New Hashtable
            ' The four input tags are created with True and only the WalledDEM output with False.
            apParam = m_apOutFeatureClassLayer.Create("DEM", True)
            m_apOutFeatureClassLayer.Add(apParam, apParam.TagName)
            m_htGPValue.Add(apParam.TagName, InputDEMGPValue)

            apParam = m_apOutFeatureClassLayer.Create("ExtWallPoly", True)
            m_apOutFeatureClassLayer.Add(apParam, apParam.TagName)
            m_htGPValue.Add(apParam.TagName, InputExtWallFeaturesGPvalue)

            apParam = m_apOutFeatureClassLayer.Create("IntWallFeature", True)
            m_apOutFeatureClassLayer.Add(apParam, apParam.TagName)
            m_htGPValue.Add(apParam.TagName, InputIntWallFeaturesGPvalue)

            apParam = m_apOutFeatureClassLayer.Create("BreachLine", True)
            m_apOutFeatureClassLayer.Add(apParam, apParam.TagName)
            m_htGPValue.Add(apParam.TagName, InputBleachLineGPvalue)

            apParam = m_apOutFeatureClassLayer.Create("WalledDEM", False)
            m_apOutFeatureClassLayer.Add(apParam, apParam.TagName)
            m_htGPValue.Add(apParam.TagName, OutputWalledDEMGPValue)
            ' Resolves the tagged values into configured layers; a non-empty strMessage means
            ' resolution failed. strMessage may still be Nothing, which VB compares as equal to
            ' "", so that case counts as success.
            CommandParam = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, m_apOutFeatureClassLayer, m_htGPValue, strMessage)
            If strMessage <> "" Then
                message.AddError(2, strMessage)
                Exit Sub
            End If


            ' Numeric parameters are read as text and converted with CDbl, so both Long buffer
            ' counts arrive as Doubles; for example "500" becomes 500.0.
            ArchydroOp.BuildWalls(CommandParam, CDbl(WallHeightGPvalue.GetAsText), CDbl(WallBufferGPvalue.GetAsText), CDbl(BreachLineBufferGPvalue.GetAsText), trackcancel, message, strMessage)
            ' BuildWalls reports failure through strMessage, and the configuration is then left
            ' unchanged.
            If strMessage <> "" Then
                message.AddError(2, strMessage)
                Exit Sub
            End If

            '######################output command section################################
            'set config data

            m_apProgMgr.SetFunctionParam(m_configNodeName, "BuildWalls", "WallHeight", WallHeightGPvalue.GetAsText, "")
            m_apProgMgr.SetFunctionParam(m_configNodeName, "BuildWalls", "WallBufferNumCells", WallBufferGPvalue.GetAsText, "")
            m_apProgMgr.SetFunctionParam(m_configNodeName, "BuildWalls", "BreachLineBufferNumCells", BreachLineBufferGPvalue.GetAsText, "")
            'set default in map
            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                ' The map's configuration manager is updated too when one exists, so tools using
                ' that copy see the same defaults.
                ApConfigGP.ApProgMgrInMap.SetFunctionParam(m_configNodeName, "BuildWalls", "WallHeight", WallHeightGPvalue.GetAsText, "")
                ApConfigGP.ApProgMgrInMap.SetFunctionParam(m_configNodeName, "BuildWalls", "WallBufferNumCells", WallBufferGPvalue.GetAsText, "")
                ApConfigGP.ApProgMgrInMap.SetFunctionParam(m_configNodeName, "BuildWalls", "BreachLineBufferNumCells", BreachLineBufferGPvalue.GetAsText, "")
            End If
            'save xml
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)
            '*******************command end***********************************
            ''******************************************************output section****************************************************************
            Dim apLayerTemp As ApLayer
            ' The output is replaced and added only when the framework allows adding results to
            ' the map and an output value was given.
            If m_gpUtilities.CanAddToMap() = True Then

                If OutputWalledDEMGPValue.IsEmpty = False Then
                    apLayerTemp = CommandParam.GetApLayerByTagName("WalledDEM")
                    ' The output path joins the layer's target location and name with a backslash,
                    ' for example "X" and "WalledDEM" give "X\WalledDEM", and is wrapped as a
                    ' raster layer value.
                    OutputWalledDEMGPValue = m_gpUtilities.CreateParameterValue(apLayerTemp.TargetLocation & "\" & apLayerTemp.Name, New GPRasterLayerType(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(OutputWalledDEMGPValue, pOutputParam)
                    m_gpUtilities.AddToMap(OutputWalledDEMGPValue, apLayerTemp.Name, False, Nothing)
                    ' The parameter's text is set to the same joined path so the caller sees where
                    ' the raster was written.
                    pOutputParam.Value.SetAsText(apLayerTemp.TargetLocation & "\" & apLayerTemp.Name)
                End If
            End If

        Catch ex As Exception
            ' Exceptions become error messages in the caller's list rather than propagating.
            message.AddError(2, ex.ToString)
        Finally
            If Not m_apProgMgr Is Nothing Then
                ' Finally runs on every exit, including the early Exit Sub paths, so the
                ' configuration manager's COM reference is always released and the field cleared;
                ' any later use needs a new ApProgWorkMgr.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_apProgMgr)
                m_apProgMgr = Nothing
            End If
        End Try
    End Sub

End Class
