' Provides a geoprocessing tool that levels a raw DEM using lake features and writes a LevelDEM
' raster, with the Arc Hydro configuration supplying default layers and settings. ParameterInfo
' reads the "ahdocument" and "ahprojectname" environment values, loads that configuration and
' builds four parameters in a fixed order: raw DEM, lakes, output raster, and an optional fill
' elevation field. Validate and Execute both address parameters and validation messages by those
' positions. If either input is invalid, they substitute the configured layer and validate again.
' Execute then resolves the layers through the configuration, works out an integer factor and a Z
' factor, and calls ArcHydroOp.LevelDEM. It saves the configuration node and adds the result to
' the map. Execute uses m_gpUtilities and m_parameters, so ParameterInfo or Validate must have run
' first.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile

Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework


''' <summary>
''' COM registration gives the class, interface and event identifiers and the ProgId, so the
''' geoprocessing framework can create this tool through COM.
''' </summary>
<ComClass("e5a25fe4-588b-4e1e-9fbf-13d31b2948d4", "b3c6dc4b-316f-4584-9995-5927d3501e1c", "aea990fa-eebc-4749-8df1-bae035e4dfae")> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHLevelDEM")> _
Public Class AHLevelDEM
    Implements IGPFunction
    'local variables
    Private m_AHGP As AHGPFunctionFactory
    Private m_enviro As IGPEnvironmentManager
    Private m_GPParams As Hashtable
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo. Validate fills it on its first call, and
    ''' Execute passes it to InternalValidate.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Created only in ParameterInfo, and then shared by Validate and Execute.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities
    Private m_metaDataFile As String = "LevelDEM_archydro.xml"
    ''' <summary>
    ''' Returned through HelpContext, which narrows it with CInt; the value fits in an Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60030020
    ''' <summary>
    ''' The node name returned by LoadXml. Every ApConfigGP lookup and the final SaveNode2File use
    ''' it as the key into the loaded configuration.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Created in ParameterInfo and again in Execute. Execute's Finally block releases it and sets
    ''' it to Nothing.
    ''' </summary>
    Private m_apProgMgr As ApProgWorkMgr

    '5/14/08 local copies fo Ahd and ahProjName
    Private m_ahdName As String
    Private m_ahProjName As String


    ''' <summary>
    ''' Used only to read environment values and the OverwriteOutput setting.
    ''' </summary>
    Private m_geoProcessor As IGeoProcessor

    Public Sub New()
        m_geoProcessor = New GeoProcessor
    End Sub

#Region "IGPFunction Members"
    ReadOnly Property Name() As String Implements _
            IGPFunction.Name
        Get
            ' Must equal the name passed to GetFunctionName in FullName, so the factory resolves
            ' this same tool.
            Return "LevelDEM"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements _
            IGPFunction.DisplayName
        Get
            Return "Level DEM"
        End Get
    End Property

    ReadOnly Property FullName() As IName Implements _
            IGPFunction.FullName
        Get
            ' A new factory is built on each read to look up this tool's function name.
            Dim pGPFF As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(pGPFF.GetFunctionName("LevelDEM"), IName)

        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements _
            IGPFunction.GetRenderer

        ' Returning Nothing leaves rendering of outputs to the framework.
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements _
            IGPFunction.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements _
            IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements _
            IGPFunction.IsLicensed

        ' Reports the tool as licensed without checking any license.
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements _
            IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements _
            IGPFunction.DialogCLSID
        Get
            ' Returning Nothing lets the framework use its default dialog.
            Return Nothing
        End Get
    End Property

    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements _
            IGPFunction.ParameterInfo
        Get
            ' The order of the four parameters added below is a contract: Validate and Execute
            ' read them as elements 0 to 3. Any exception returns Nothing, so Validate's lazy fill
            ' of m_parameters is tried again on its next call.
            Try
                'initialize m_gpUtilities
                m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities

                'get workspace name
                m_ahdName = CStr(m_geoProcessor.GetEnvironmentValue("ahdocument"))
                'get ahprojectname
                m_ahProjName = CStr(m_geoProcessor.GetEnvironmentValue("ahprojectname"))

                '01/23/07 ensure ahdName has a configuration node with it, if not create
                'this config node will provide it all necessary information.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)

                m_apProgMgr = New ApProgWorkMgr
                ' Loads the configuration for the checked ahd name; the returned node name is the
                ' key for the layer lookups that follow.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Dim pAPLayer As ApLayer

                Dim pArrParameters As IArray
                pArrParameters = New ESRI.ArcGIS.esriSystem.ArrayClass

                ' Receives a name from each GetApLayer call. Only the output parameter uses it, as
                ' its first argument; the inputs pass an empty string.
                Dim strFC As String
                '----- close RawDEM dataset parameter  ------------------------------------------------------
                pAPLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", strFC)
                Dim pParam As IGPParameterEdit


                'in_rawdem_raster:
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pAPLayer, "in_rawdem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pArrParameters.Add(pParam)

                '----- Lake layer------------------------------------------------------
                pAPLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Lake", strFC)

                'in_lake_features
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pAPLayer, "in_lake_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pArrParameters.Add(pParam)


                Dim pParamOut As IGPParameterEdit
                '----- LevelDEM ------------------------------------------------------
                pAPLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LevelDEM", strFC)

                'out_leveldem_raster
                pParamOut = ApConfigGP.GetGPParameterFromApLayer(strFC, pAPLayer, "out_leveldem_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)

                pArrParameters.Add(pParamOut)


                '#fillelev_field
                Dim pDomain As IGPDomain
                pDomain = ApConfigGP.ReturnNumericFieldDomain()
                ' The fill elevation field is optional and limited to the numeric field domain.
                pParam = ApConfigGP.GetGPParameterField(pDomain, "", "fillelev_field", "Fill Elevation Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                ' The dependency makes the field list come from whatever is chosen for
                ' in_lake_features.
                pParam.AddDependency("in_lake_features")
                pArrParameters.Add(pParam)

                Return pArrParameters
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Validates twice when needed. If the raw DEM (message 0) or the lakes (message 1) fail, the
    ''' configured layer is packed into that parameter and validation runs again. When no error
    ''' remains, the output properties are derived from the raw DEM and the lake parameter gets the
    ''' configured fields.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
     ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
     As ESRI.ArcGIS.Geodatabase.IGPMessages Implements _
            IGPFunction.Validate
        Try
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            Dim bSame As Boolean 'check to see if values have changed
            '#in_rawdem_raster
            Dim strFC As String
            Dim pApLayer As ApLayer
            Dim gpMessages As IGPMessages
            ' InternalValidate returns one message per parameter, in parameter order, so
            ' GetMessage(0) and GetMessage(1) refer to the two inputs.
            gpMessages = m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, updateValues, True, envMgr)

            Dim pGPMessage As IGPMessage
            Dim pGPValue As IGPValue
            pGPMessage = gpMessages.GetMessage(0)
            If pGPMessage.IsError Then
                Dim pParam As IGPParameter = paramvalues.Element(0)
                Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", strFC)
                ' Builds a value from the configured RawDEM layer to replace the invalid user
                ' input.
                pGPValue = ApConfigGP.GPValueFromApLayer(strFC, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pGPValue, pParam)
                bSame = True
            End If

            pGPMessage = gpMessages.GetMessage(1)
            'in_lake_features
            If pGPMessage.IsError Then
                Dim pParam As IGPParameter = paramvalues.Element(1)
                Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Lake", strFC)
                pGPValue = ApConfigGP.GPValueFromApLayer(strFC, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                bSame = True
            End If

            'check to see if the method can recover from the error when in_rawdem_raster or in_lake_features is not valid
            If bSame Then
                ' Validates again so the messages returned describe the substituted values rather
                ' than the originals.
                gpMessages = m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            'if the inputs are valid
            If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim pAPLayers As New ApLayers
                Dim pAPLayer1 As ApLayer
                Dim pFields As ApFields

                'define a lake layer template 
                pAPLayer1 = pAPLayers.Create("Lake", True, , , Nothing, _
                   esriGeometryType.esriGeometryPoint, _
                   esriFeatureType.esriFTSimple, False)
                pFields = pAPLayer1.Fields
                Dim pField As ApField
                pField = pFields.Create("LevelElev", ApFieldMustExist.ApFieldMustAlreadyExist, _
                    esriFieldType.esriFieldTypeString, , , , , , 1)
                pFields.Add(pField, pField.TagName)
                pAPLayers.Add(pAPLayer1, pAPLayer1.TagName)

                Dim pGPValueOut As IGPValue
                pGPValue = m_gpUtilities.UnpackGPValue(paramvalues.Element(0))
                ' Only a non-empty raw DEM can give the output raster its properties.
                ' UpdateOutputProperties fills the output value from it, and the result is
                ' repacked into parameter 2.
                If Not pGPValue.IsEmpty Then
                    pGPValue = m_gpUtilities.UnpackGPValue(paramvalues.Element(0))
                    pGPValueOut = m_gpUtilities.UnpackGPValue(paramvalues.Element(2))

                    Call ApConfigGP.UpdateOutputProperties(envMgr, pGPValue, pGPValueOut)
                    Call m_gpUtilities.PackGPValue(pGPValueOut, paramvalues.Element(2))

                End If

                pGPValue = m_gpUtilities.UnpackGPValue(paramvalues.Element(1))
                If Not pGPValue.IsEmpty Then
                    pAPLayer1 = pAPLayers.GetApLayerByTagName("Lake")
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pAPLayer1.TagName, "")
                    ' Copies the field information of the configured Lake layer into the lake
                    ' parameter.
                    ApConfigGP.UpdateGPParameterWithFields(CType(paramvalues.Element(1), IGPParameter), pApLayer)
                End If
            End If
            Return gpMessages
        Catch ex As Exception
            ' On an exception the framework gets a message list holding the error text.
            Dim pErrMessages As IGPMessages = New GPMessagesClass
            ' Severity code 2 with the exception text is the only message returned in this case.
            pErrMessages.AddError(2, ex.Message)
            Return pErrMessages
        End Try
    End Function

    ''' <summary>
    ''' Repeats the input fallback from Validate, then stops with an error for each input still
    ''' invalid. It resolves the layers, deletes an existing output when overwrite is on, runs the
    ''' leveling, saves the configuration and adds the result to the map.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
     ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
     ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
     ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements _
            IGPFunction.Execute
        Try
            Dim gpMessages As IGPMessages
            Dim pGPValue As IGPValue

            '5/25/06 call internal validate before execution. This will apply fix made to validate with zFactor
            'the environment will points back currently set
            gpMessages = m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, False, False, envMgr)

            Dim bSame As Boolean
            'if it is an error
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bSame = True
            End If

            Dim pGPMessage As IGPMessage
            'in_dem
            pGPMessage = gpMessages.GetMessage(0)
            If pGPMessage.IsError Then
                Dim pParam As IGPParameter = paramvalues.Element(0)
                Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
                Dim strFC As String
                Dim pApLayer As ApLayer
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", strFC)
                pGPValue = ApConfigGP.GPValueFromApLayer(strFC, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                bSame = True
            End If

            'in_lake_features
            pGPMessage = gpMessages.GetMessage(1)
            If pGPMessage.IsError Then
                Dim pParam As IGPParameter = paramvalues.Element(1)
                Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
                Dim strFC As String
                Dim pApLayer As ApLayer
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Lake", strFC)
                pGPValue = ApConfigGP.GPValueFromApLayer(strFC, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                bSame = True
            End If

            If bSame Then
                gpMessages = m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, False, False, envMgr)
            End If

            ' bSame is reused to mean that a hard error was found. Each invalid input adds its own
            ' message before the method returns.
            bSame = False
            pGPMessage = gpMessages.GetMessage(0)
            If pGPMessage.IsError Then
                message.AddError(2, "in_rawdem_raster not defined properly.")
                bSame = True
            End If

            pGPMessage = gpMessages.GetMessage(1)
            If pGPMessage.IsError Then
                message.AddError(2, "in_lake_features not defined properly.")
                bSame = True
            End If
            ' Stops before any layer lookup or output deletion when an input is still invalid.
            If bSame Then Return


            Dim pGPParameter As IGPParameter
            'in_dem
            pGPParameter = paramvalues.Element(0)
            Dim pGPValue_demraw As IGPValue
            pGPValue_demraw = m_gpUtilities.UnpackGPValue(pGPParameter)
            'in_lake_features
            pGPParameter = paramvalues.Element(1)
            Dim pGPValue_lake As IGPValue
            pGPValue_lake = m_gpUtilities.UnpackGPValue(pGPParameter)
            'out_leveldem_raster
            pGPParameter = paramvalues.Element(2)
            Dim pGPValue_leveldem As IGPValue
            pGPValue_leveldem = m_gpUtilities.UnpackGPValue(pGPParameter)

            'fillelev_field
            pGPParameter = paramvalues.Element(3)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParameter)
            Dim strFillelev_field As String
            ' A missing fill field becomes "", and the lake template further down then requires a
            ' LevelElev field instead.
            If pGPValue Is Nothing Then
                strFillelev_field = ""
            Else : strFillelev_field = pGPValue.GetAsText
            End If


            ' Reads the environment and loads the configuration again here, with a fresh manager,
            ' instead of relying on the state left by ParameterInfo.
            m_ahdName = CStr(m_geoProcessor.GetEnvironmentValue("ahdocument"))
            'get ahprojectname
            m_ahProjName = CStr(m_geoProcessor.GetEnvironmentValue("ahprojectname"))

            m_apProgMgr = New ApProgWorkMgr
            Dim iDebugging As Integer
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            iDebugging = m_apProgMgr.iProgDebug


            ' Maps each template tag name to its user value. GetApLayersByGPValueCollection pairs
            ' them to return the resolved layers.
            Dim hashGPParametersAPLayer As New Hashtable

            Dim pAPLayers As New ApLayers
            Dim pAPLayer1 As ApLayer

            'set up in_dem template
            pAPLayer1 = pAPLayers.Create("RawDEM", True, , , Nothing, _
               esriGeometryType.esriGeometryPoint, _
               esriFeatureType.esriFTSimple, False)
            pAPLayers.Add(pAPLayer1, pAPLayer1.TagName)
            hashGPParametersAPLayer.Add(pAPLayer1.TagName, pGPValue_demraw)

            'set up in_lake
            pAPLayer1 = pAPLayers.Create("Lake", True, , , Nothing, _
                esriGeometryType.esriGeometryPoint, _
                esriFeatureType.esriFTSimple, False)
            Dim pFields As ApFields
            pFields = pAPLayer1.Fields
            ' Without a chosen fill field, the lake layer must already contain LevelElev.
            If strFillelev_field = "" Then
                Dim pField As ApField
                pField = pFields.Create("LevelElev", ApFieldMustExist.ApFieldMustAlreadyExist, _
                     esriFieldType.esriFieldTypeString, , , , , , 1)
                pFields.Add(pField, pField.TagName)
            End If


            pAPLayers.Add(pAPLayer1, pAPLayer1.TagName)
            hashGPParametersAPLayer.Add(pAPLayer1.TagName, pGPValue_lake)

            'set up out_leveldem
            pAPLayer1 = pAPLayers.Create("LevelDEM", False, , , Nothing, _
                esriGeometryType.esriGeometryPoint, _
                esriFeatureType.esriFTSimple, False)
            pFields = pAPLayer1.Fields
            pAPLayers.Add(pAPLayer1, pAPLayer1.TagName)
            hashGPParametersAPLayer.Add(pAPLayer1.TagName, pGPValue_leveldem)

            Dim pAPLayersOutputs As ApLayers
            Dim strMessage As String

            pAPLayersOutputs = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, _
                    m_ahProjName, pAPLayers, hashGPParametersAPLayer, strMessage)
            ' A non-empty message from the lookup means the layers could not be resolved, and
            ' execution stops with that error.
            If strMessage <> "" Then
                message.AddError(2, strMessage)
                Return
            End If

            'must use the the projected Z factor to make priority Q works
            Dim strIntegerFactor As String
            ' Reads IntegerFactor from the SinkEvaluation settings. Empty or non-numeric text
            ' becomes 1000: "" gives "1000", "abc" gives "1000", and "500" stays "500". CLng
            ' converts it when it is passed to LevelDEM.
            strIntegerFactor = m_apProgMgr.GetFunctionParam(m_configNodeName, "SinkEvaluation", "IntegerFactor")
            strIntegerFactor = IIf(strIntegerFactor = "", 1000, strIntegerFactor)
            strIntegerFactor = IIf(IsNumeric(strIntegerFactor), strIntegerFactor, 1000)

            Dim dZFactor As Double
            ' The Z unit factor is computed from the raster of the resolved RawDEM layer.
            Dim pGeoDataset As IGeoDataset = CType(CType(pAPLayersOutputs.GetApLayerByTagName("RawDEM").pLayer, IRasterLayer).Raster, _
                IGeoDataset)

            dZFactor = GDBHelper.ReturnZUnitFactorGP(pGeoDataset, message, strMessage)
            ' If the Z factor computation reports a problem, its text is passed on as a message
            ' and the factor falls back to 1 with a warning.
            If strMessage <> "" Then
                message.AddMessage(strMessage)
                message.AddWarning("Z factor computation did not succeed. Using a factor of 1 instead!")
                dZFactor = 1
            End If

            Dim bOverwritten As Boolean = m_geoProcessor.OverwriteOutput
            ' With overwrite enabled, an existing output is deleted first so LevelDEM can write to
            ' the same location.
            If bOverwritten Then
                If m_gpUtilities.Exists(pGPValue_leveldem) Then
                    m_gpUtilities.Delete(pGPValue_leveldem)
                End If
            End If


            ArcHydroOp.LevelDEM(pAPLayersOutputs, CLng(strIntegerFactor), strFillelev_field, dZFactor, m_apProgMgr.iProgDebug, _
                    trackcancel, message, strMessage)

            ' A message from LevelDEM is treated as failure. The configuration is saved only on
            ' success, after the operation.
            If strMessage <> "" Then
                message.AddError(2, strMessage)
                Return
            Else
                m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)


                If m_gpUtilities.CanAddToMap = True Then
                    Dim strVarPath As String
                    pAPLayer1 = pAPLayersOutputs.GetApLayerByTagName("LevelDEM")
                    ' The map path joins location and name with a backslash; for example, location
                    ' "Layers" and name "LevelDEM" give "Layers\LevelDEM".
                    strVarPath = pAPLayer1.TargetLocation & "\" & (pAPLayer1.Name)
                    pGPValue = m_gpUtilities.CreateParameterValue(strVarPath, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    ' Repacks the output parameter with a raster layer value for the created
                    ' dataset and sets its text to the same path, so the parameter names the
                    ' actual output.
                    m_gpUtilities.PackGPValue(pGPValue, paramvalues.Element(2))
                    m_gpUtilities.AddToMap((pGPValue), pAPLayer1.Name, False, Nothing)
                    paramvalues.Element(2).Value.SetAsText(pAPLayer1.TargetLocation & "\" & pAPLayer1.Name)
                End If


            End If
        Catch ex As Exception
            ' ToString carries the exception type and stack as well as the message.
            message.AddError(2, ex.ToString)
            Return
        Finally
            ' Runs on every exit, including the early returns, releasing the COM manager that
            ' Execute created.
            If Not m_apProgMgr Is Nothing Then
                Marshal.ReleaseComObject(m_apProgMgr)
                m_apProgMgr = Nothing
            End If
        End Try
    End Sub
#End Region

End Class
