' Implements the "Sink Selection" geoprocessing tool, which flags sinks in a deranged-polygon
' feature class as sinks when they meet optional depth, area, volume and drainage-area minimums.
' ParameterInfo builds seven parameters in a fixed order: the polygon input, four optional
' doubles, an overwrite choice, and a derived output. Validate and Execute read parameters by
' those positions. Both fill an empty polygon input from the configured "DerangedPoly" layer and
' then validate again. Execute builds the layer description, resolves it against the project, and
' passes the values to ApHydro.ArcHydroOp.SinkSelection.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9


<ComClass("8be46397-7ca7-438e-8041-8ad4dabd7c26", "4e0e2e38-ebb0-4fc6-8ac4-688ce1341f41", "0058d6d6-2b81-45f1-9ef3-de036ada35c5"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHSinkSelection")> _
Public Class AHSinkSelection
    Implements IGPFunction


    'Implement the IGPFunction interface

    Dim m_metaDataFile As String = "SinkSelection_archydro.xml"
    ''' <summary>
    ''' Node name returned by LoadXml when no program manager is found in the map; it is passed to
    ''' every ApConfigGPNoAHD lookup.
    ''' </summary>
    Dim m_configNodeName As String
    ''' <summary>
    ''' Map element name, set only when a program manager is found in the current map; otherwise it
    ''' keeps any earlier value.
    ''' </summary>
    Dim m_ahProjName As String
    Dim m_helpContextID As Long = 60030014
    ''' <summary>
    ''' Shared by ParameterInfo, Validate and Execute; it is resolved in ParameterInfo and resolved
    ''' again at the start of the real work in Execute.
    ''' </summary>
    Dim m_apProgMgr As ApFramework9.ApProgWorkMgr
    Dim m_geoProcessor As IGeoProcessor2
    Dim m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Parameter definitions cached by the first Validate call; Execute uses them without
    ''' rebuilding them.
    ''' </summary>
    Dim m_parameters As IArray
    Dim m_ahdName As String

    ''' <summary>
    ''' The geoprocessor is created here; m_gpUtilities is created lazily in ParameterInfo.
    ''' </summary>
    Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
    End Sub
    'Name reflects the fully qualified class name of the geoprocessing function
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "SinkSelection"
        End Get
    End Property

    'DisplayName reflects the name that will be displayed in the user interface
    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Sink Selection"
        End Get
    End Property

    'ParameterInfo is an array of paramters that define the definition of the geoprocessing function
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            ' Builds a fresh array on every call: first it resolves the program manager and
            ' configuration, then it adds the parameters in the index order that Validate and
            ' Execute depend on.
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                ' Reuses the program manager attached to the current map if one exists. Otherwise
                ' it creates one and loads ArcHydroTools.xml from the application path, which also
                ' sets m_configNodeName.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim pParameterArray As IArray = New ArrayClass
                Dim pGPParameter As IGPParameterEdit
                Dim pFieldLayer As ApLayer
                Dim flagstring As String
                Dim pStringDomain As IGPDomain
                Dim members() As String
                'Input DerangedPoly
                pFieldLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", flagstring, True)
                pGPParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pFieldLayer, "in_deranged_poly_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParameterArray.Add(pGPParameter)
                'Input Min Depth
                pGPParameter = ApConfigGPNoAHD.GetGPParameterDouble(0.0, 0.0, "min_depth", "Minimum Depth", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999)
                pParameterArray.Add(pGPParameter)
                'Input Min Area
                pGPParameter = ApConfigGPNoAHD.GetGPParameterDouble(0.0, 0.0, "min_area", "Minimum Area", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999)
                pParameterArray.Add(pGPParameter)
                'Input Min Volume
                pGPParameter = ApConfigGPNoAHD.GetGPParameterDouble(0.0, 0.0, "min_volume", "Minimum Volume", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999)
                pParameterArray.Add(pGPParameter)
                'Input Min Drainage Area
                pGPParameter = ApConfigGPNoAHD.GetGPParameterDouble(0.0, 0.0, "min_drainage_area", "Minimum Drainage Area", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999)
                pParameterArray.Add(pGPParameter)
                ' Index 5 is a two-member string domain that defaults to OVERWRITE_YES.
                ReDim members(1)
                members(0) = "OVERWRITE_YES"
                members(1) = "OVERWRITE_NO"
                pStringDomain = ApConfigGPNoAHD.ReturnStringDomain(members)
                pGPParameter = ApConfigGPNoAHD.GetGPParameterStringDomain(pStringDomain, "OVERWRITE_YES", "overwrite_selection", "Overwrite Selection", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParameterArray.Add(pGPParameter)
                'Output out_featureclass
                Dim pParameter As IGPParameterEdit = ApConfigGPNoAHD.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                pParameterArray.Add(pParameter)
                Return pParameterArray
            Catch ex As Exception
                ' Any failure while building parameters is logged and yields Nothing instead of a
                ' partial array.
                ApConfig.Write2Log(ex.ToString)
                Return Nothing
            Finally
                ' Runs after both the success path and the failure path and forces a full
                ' collection before returning.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property


    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Try
            ' ParameterInfo builds a new array on each call, so the first result is cached and
            ' reused for every later validation.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            Dim pGPMessages As IGPMessages
            Dim pDeriveMessage As IGPMessage
            Dim pParameter As IGPParameter
            Dim pSurfaceRaster As IGPValue
            Dim flagstring As String
            Dim pApLayer As ApLayer
            Dim pGPValue As IGPValue
            Dim updated As Boolean

            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' derive default value for demraster
            pDeriveMessage = pGPMessages.GetMessage(0)

            ' An error in the first message is taken to mean the polygon input is unusable. It is
            ' then replaced with the value built from the configured DerangedPoly layer, and
            ' validation runs again so the returned messages reflect the filled value.
            If pDeriveMessage.IsError Then
                pParameter = paramvalues.Element(0)
                pSurfaceRaster = m_gpUtilities.UnpackGPValue(pParameter)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", flagstring, True)
                pGPValue = ApConfigGPNoAHD.GPValueFromApLayer(flagstring, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParameter)
                updated = True
            End If

            If updated Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            'update output path if input filename parameter is supplied and output path parameter is not enabled by the user
            If pGPMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim pInputSurfaceParameter As IGPParameter
                Dim pInputSurface As IGPValue
                ' This runs only when no message reaches error severity, so the output is never
                ' derived from an invalid input.
                pInputSurfaceParameter = paramvalues.Element(0)
                pInputSurface = m_gpUtilities.UnpackGPValue(pInputSurfaceParameter)

                If Not pInputSurface.IsEmpty Then
                    Dim pOutFeatureLayer As IGPValue
                    Dim pOutFeatureLayerParameter As IGPParameter
                    ' Index 6 is the derived output; its properties are copied from the input and
                    ' the environment, then packed back into the parameter.
                    pOutFeatureLayerParameter = paramvalues.Element(6)
                    pOutFeatureLayer = m_gpUtilities.UnpackGPValue(pOutFeatureLayerParameter)
                    ApConfigGPNoAHD.UpdateOutputProperties(envMgr, pInputSurface, pOutFeatureLayer)
                    m_gpUtilities.PackGPValue(pOutFeatureLayer, pOutFeatureLayerParameter)
                End If
            End If
            Return pGPMessages
        Catch ex As Exception
            ' Any exception during validation is returned as an error message.
            Dim pErrorMessages As IGPMessages = New GPMessagesClass
            ' Validation exceptions are returned as messages rather than thrown, so the dialog
            ' shows the error.
            pErrorMessages.AddError(2, ex.ToString)
            Return pErrorMessages
        End Try
    End Function


    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Dim pGPMessages As IGPMessages
        Try
            Dim updated As Boolean

            ' Execute validates without updating values. Like Validate, it depends on m_parameters
            ' having been set by an earlier call.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ' Any error of overall maximum severity forces a second validation below, even when
            ' the first message is not an error.
            If pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                updated = True
            End If

            Dim pDeriveMessage As IGPMessage

            Dim pDerangedPoly_i As IGPParameter
            Dim pDerangedPoly As IGPValue
            Dim pWshedGrid_i As IGPParameter
            Dim pMinDepth_i As IGPParameter
            Dim pMinArea_i As IGPParameter
            Dim pMinVolume_i As IGPParameter
            Dim pMinDrainArea_i As IGPParameter

            Dim pMinDepth As IGPValue
            Dim pMinArea As IGPValue
            Dim pMinVolume As IGPValue
            Dim pMinDrainArea As IGPValue
            Dim pOverwrite As IGPValue

            Dim flagstring As String
            Dim layerflagstring As String
            Dim pApLayer As ApLayer
            Dim pGPValue As IGPValue

            pDeriveMessage = pGPMessages.GetMessage(0)

            ' Same fallback as in Validate: an unusable polygon input is replaced from the
            ' configured DerangedPoly layer.
            If pDeriveMessage.IsError Then
                pDerangedPoly_i = paramvalues.Element(0)
                pDerangedPoly = m_gpUtilities.UnpackGPValue(pDerangedPoly_i)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", layerflagstring, True)
                pGPValue = ApConfigGPNoAHD.GPValueFromApLayer(layerflagstring, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pDerangedPoly_i)
                updated = True
            End If

            If updated Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reused. Only an error still present in the first message after the
            ' fallback stops the run.
            updated = False
            pDeriveMessage = pGPMessages.GetMessage(0)
            If pDeriveMessage.IsError Then
                message.AddError(2, "in_deranged_poly_features not defined properly.")
                updated = True
            End If

            If updated Then
                Exit Sub
            End If

            pDerangedPoly_i = paramvalues.Element(0)
            pDerangedPoly = m_gpUtilities.UnpackGPValue(pDerangedPoly_i)

            ' The four thresholds are unpacked from indices 1 to 4 and the overwrite choice from
            ' index 5. Each value ends up in the variable named for its parameter.
            pWshedGrid_i = paramvalues.Element(1)
            pMinDepth = m_gpUtilities.UnpackGPValue(pWshedGrid_i)
            pMinDepth_i = paramvalues.Element(2)
            pMinArea = m_gpUtilities.UnpackGPValue(pMinDepth_i)
            pMinArea_i = paramvalues.Element(3)
            pMinVolume = m_gpUtilities.UnpackGPValue(pMinArea_i)
            pMinVolume_i = paramvalues.Element(4)
            pMinDrainArea = m_gpUtilities.UnpackGPValue(pMinVolume_i)
            pMinDrainArea_i = paramvalues.Element(5)
            pOverwrite = m_gpUtilities.UnpackGPValue(pMinDrainArea_i)

            ''Check for input Sink feature class else default to DerangedPoly in the ArcHydro Geodatabase
            ''Return error if Missing
            Dim pSinklayers As ApLayers
            Dim hashtab As System.Collections.Hashtable


            ' The program manager is resolved again here, in the same way as in ParameterInfo, so
            ' Execute runs against the current map or the loaded XML configuration.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            hashtab = New System.Collections.Hashtable
            pSinklayers = New ApLayers

            Dim pLayer As ApLayer
            Dim pFields As ApFields = Nothing
            Dim pField As ApField

            ' This describes the required layer under the tag "DerangedPoly". ISSINK is a
            ' mandatory field; the four fill and drainage fields are optional.
            pLayer = pSinklayers.Create("DerangedPoly", True, ApLayerType.aplFeatureClass, ApLayerCreation.aplcCreateNew, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apHasNone, ApHas.apHasNone, "", True)
            pFields = pLayer.Fields
            pField = pFields.Create("ISSINK", ApFieldMustExist.MUST_EXIST, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("FILLDEPTH", ApFieldMustExist.OPTIONAL, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("FILLAREA", ApFieldMustExist.OPTIONAL, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("FILLVOLUME", ApFieldMustExist.OPTIONAL, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("DRAINAREA", ApFieldMustExist.OPTIONAL, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)

            pSinklayers.Add(pLayer, pLayer.TagName)
            ' The hashtable maps the layer tag to the user's input value;
            ' GetApLayersByGPValueCollection uses it to return the resolved layer set used below.
            hashtab.Add(pLayer.TagName, pDerangedPoly)
            pSinklayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pSinklayers, hashtab, flagstring, Nothing)
            ' A non-empty flagstring from resolution is reported as an error and the tool stops
            ' before SinkSelection runs.
            If flagstring <> "" Then
                message.AddError(2, flagstring)
                Exit Sub
            End If

            Dim overwrite As Boolean
            ' An empty value, or any text other than OVERWRITE_YES, gives False. An empty value
            ' therefore does not take the parameter's default.
            If pOverwrite.IsEmpty Then
                overwrite = False
            ElseIf pOverwrite.GetAsText = "OVERWRITE_YES" Then
                overwrite = True
            Else : overwrite = False
            End If

            Dim flowtotalthreshold As Double
            Dim flowpercentage As Double
            Dim min_Area As Double
            Dim min_Volume As Double

            ' Empty text leaves a threshold at 0. Text such as "2.5" becomes 2.5 through CDbl;
            ' text that is not numeric throws and is reported by the Catch block.
            If pMinDepth.GetAsText <> "" Then
                flowtotalthreshold = CDbl(pMinDepth.GetAsText)
            End If

            If pMinArea.GetAsText <> "" Then
                flowpercentage = CDbl(pMinArea.GetAsText)
            End If

            If pMinVolume.GetAsText <> "" Then
                min_Volume = CDbl(pMinVolume.GetAsText)
            End If

            If pMinDrainArea.GetAsText <> "" Then
                min_Area = CDbl(pMinDrainArea.GetAsText)
            End If


            ' The minimum depth goes in as flowtotalthreshold, the minimum area as flowpercentage,
            ' and the minimum drainage area as min_Area. The literal 0 is passed in the third
            ' position.
            ApHydro.ArcHydroOp.SinkSelection(pSinklayers, overwrite, 0, flowtotalthreshold, flowpercentage, min_Volume, min_Area, trackcancel, message, flagstring)

            If flagstring <> "" Then
                message.AddError(2, flagstring)
                Exit Sub
            End If
            Exit Sub

        Catch ex As Exception
            ' Any exception is written to the tool's message list as an error instead of
            ' propagating to the caller.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Dim FunFact As IGPFunctionFactory
            FunFact = New AHGPFunctionFactory
            ' The name is looked up through the tool's function factory under the same
            ' "SinkSelection" string that Name returns.
            Return CType(FunFact.GetFunctionName("SinkSelection"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' No license check is made; the tool always reports itself as licensed.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
End Class
