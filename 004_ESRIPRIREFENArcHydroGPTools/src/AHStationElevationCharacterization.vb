' Implements an ArcGIS geoprocessing tool that reads 3D line features and writes elevation and
' station values for them into a station-elevation (SE) table. ParameterInfo defines six
' parameters and records each one's position in the index fields. Validate builds those
' definitions on first use, then runs UpdateParameters, InternalValidate and UpdateMessages.
' Execute unpacks the values by the stored indexes and maps the line and table values to the layer
' tags "Line3D" and "SETable". It converts the options to flags and a z factor, calls
' ArcHydroOp.StationElevationCharacterization, and may add the output table to the map. The
' program manager, config node name and project name are shared between ParameterInfo and Execute.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ArcHydroGPTools.AHGPFunctionFactory
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.ArcHydro
Imports ESRI.ArcGIS.Geometry
Public Class AHStationElevationCharacterization
    Implements IGPFunction2

    ''' <summary>
    ''' Read only in Execute, where its AddOutputsToMap setting decides whether the output table is
    ''' added to the map.
    ''' </summary>
    Dim m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New Geoprocessing.GeoProcessor()
    Private m_gpUtilities As Geoprocessing.IGPUtilities2
    Private m_parameters As IArray
    Private m_metaDataFile As String = "StationElevationCharacterization_archydro.xml"
    ''' <summary>
    ''' Stored as Long but returned through the Integer HelpContext property; the value fits in
    ''' Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60080206
    ''' <summary>
    ''' Full path of ArcHydroTools.xml, set only when no program manager is found in the current
    ''' map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name used to scope every layer lookup; it is set only when a program manager is
    ''' found in the map, otherwise it keeps its previous value.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Program manager shared by ParameterInfo, UpdateParameters and Execute, and passed to each
    ''' ApConfigGP layer lookup.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name returned by LoadXml and passed back to GetProgMgrInMap on the next lookup, so it
    ''' starts empty until a config file has been loaded.
    ''' </summary>
    Private m_configNodeName As String
    '' indexs of parameters
    Private m_lineIndex As Integer
    ''' <summary>
    ''' These indexes are assigned only in ParameterInfo and stay 0 until it runs, so
    ''' UpdateParameters and Execute depend on ParameterInfo having been called first; Validate
    ''' ensures this.
    ''' </summary>
    Private m_seIndex As Integer
    Private m_zFactorIndex As Integer
    Private m_useMIndex As Integer
    Private m_measureFormatIndex As Integer
    Private m_overwriteIndex As Integer


#Region "IGPFunction2 Members"

    Public ReadOnly Property Name As String Implements Geoprocessing.IGPFunction2.Name
        Get
            Return "StationElevationCharacterization"
        End Get
    End Property

    Public ReadOnly Property DisplayName As String Implements Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Station-Elevation Characterization"
        End Get
    End Property

    Public ReadOnly Property FullName As IName Implements Geoprocessing.IGPFunction2.FullName
        Get
            Dim aofName As IGPFunctionFactory = New AHGPFunctionFactory
            ' The factory is asked for an entry by the Name string, so changing Name changes which
            ' function name is returned here.
            Return DirectCast(aofName.GetFunctionName(Me.Name), IName)
        End Get
    End Property


    Public Function GetRenderer(pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext As Integer Implements Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile As String Implements Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements Geoprocessing.IGPFunction2.IsLicensed
        Return True 'return a boolean value here if the function is licensed
    End Function

    Public ReadOnly Property MetadataFile As String Implements Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID As UID Implements Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo As IArray Implements Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Only this property creates the utilities object, yet Validate, UpdateParameters
                ' and Execute all use it.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New Geoprocessing.GPUtilitiesClass
                End If

                ' Reuses a program manager already held by the current map; otherwise it loads
                ' ArcHydroTools.xml from the application path and keeps the node name that LoadXml
                ' returns.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, configurationFileName:="ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    Me.m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pParamArr As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pParameter As IGPParameterEdit3
                Dim pParameterSE As IGPParameterEdit3

                Dim paramDes, paramName As String

                pParameter = New Geoprocessing.GPParameterClass
                pParameterSE = New Geoprocessing.GPParameterClass
                paramName = ""
                ' The line input is described by the configured "Line3D" layer and exposed as
                ' in_line_features_3d at position 0.
                Dim jLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName,
                                                              m_ahProjName, "Line3D", paramDes, True)
                pParameter = ApConfigGP.GetGPParameterFromApLayer(paramName, jLayer, "in_line_features_3d")
                pParamArr.Add(pParameter)
                m_lineIndex = 0

                ' Multivalue string with three choices and a default of Measure_Pct; Execute reads
                ' the chosen values as text and tests them by substring.
                Dim domain As IGPCodedValueDomain = ApConfigGP.ReturnStringCodeValueDomain(New String() {"Measure_Pct",
                                                                                                         "Measure_Fraction", "Measure_Length"})
                Dim defaultValue() As String = New String() {"Measure_Pct"}
                pParameter = ApConfigGP.GetGPParameterMultivalueString(domain, defaultValue, "measure_format",
                                                                           "Measure Format", esriGPParameterDirection.esriGPParameterDirectionInput,
                                                                           esriGPParameterType.esriGPParameterTypeRequired)

                pParamArr.Add(pParameter)
                m_measureFormatIndex = 1
                jLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName,
                       m_ahProjName, "SETable", paramDes, True)
                ' The SE table is the only output parameter, at position 2; UpdateParameters reads
                ' it from this position to refresh its fields.
                pParameterSE = ApConfigGP.GetGPParameterFromApLayer(paramDes, jLayer, "out_se_table", esriGPParameterDirection.esriGPParameterDirectionOutput)
                pParamArr.Add(pParameterSE)
                m_seIndex = 2
                ' Optional; when the user leaves it empty, Execute uses a z factor of 1.0.
                pParameter = ApConfigGP.GetGPParameterDouble(1, 0, "zfactor", "Z Factor", esriGPParameterDirection.esriGPParameterDirectionInput,
                                                             esriGPParameterType.esriGPParameterTypeOptional)
                pParamArr.Add(pParameter)
                m_zFactorIndex = 3

                ' Optional flag with a default of False; Execute treats only the text "true" as
                ' set.
                pParameter = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("USEM_YES", "USEM_NO"), False,
                                                              "use_m", "Use M Value from Line", esriGPParameterDirection.esriGPParameterDirectionInput,
                                                              esriGPParameterType.esriGPParameterTypeOptional)
                pParamArr.Add(pParameter)
                m_useMIndex = 4
                pParameter = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("OVERWRITE_YES", "OVERWRITE_NO"), False,
                                                              "overwrite_se", "Overwrite Existing SE Values", esriGPParameterDirection.esriGPParameterDirectionInput,
                                                              esriGPParameterType.esriGPParameterTypeOptional)
                pParamArr.Add(pParameter)
                m_overwriteIndex = 5
                ' The order of the Add calls fixes each parameter's position, so every index
                ' assignment above must match the number of parameters added before it.
                Return pParamArr

            Catch ex As Exception
                ' On any exception the error is logged and the property returns Nothing.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs on every call, whether or not the parameters were built.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(paramvalues As IArray, updateValues As Boolean, envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements Geoprocessing.IGPFunction2.Validate
        Try
            ' Definitions are built only while m_parameters is empty, but UpdateParameters
            ' replaces m_parameters with paramvalues, so later InternalValidate calls compare
            ' against the last values passed in.
            If (m_parameters Is Nothing) Then
                m_parameters = Me.ParameterInfo
            End If
            If updateValues = True Then
                Me.UpdateParameters(paramvalues, envMgr)
            End If
            Dim gpMessages As IGPMessages
            ' InternalValidate checks paramvalues against m_parameters, and its messages are then
            ' handed to UpdateMessages before being returned.
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Me.UpdateMessages(paramvalues, envMgr, gpMessages)

            Return gpMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' A failure during validation is returned as a fresh message set holding one error
            ' with code 2, instead of propagating.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function


    Public Sub UpdateParameters(paramvalues As IArray, pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
            Dim pParameterfield As IGPParameter
            Dim jLayer As ApLayer
            ' Builds a template SETable layer with the five fields Execute also declares;
            ' ApFieldMustExist.Either allows each field to be present or absent.
            Dim jLayers As ApLayers = New ApLayers
            jLayer = jLayers.Create("SETable", False)
            Dim jFields As ApFields
            Dim pField As ApField
            jFields = jLayer.Fields
            pField = jFields.Create("FEATUREID", ApField.ApFieldMustExist.Either)
            jFields.Add(pField, pField.TagName)

            pField = jFields.Create("ELEVATION", ApField.ApFieldMustExist.Either)
            jFields.Add(pField, pField.TagName)

            pField = jFields.Create("STATIONMPCT", ApField.ApFieldMustExist.Either)
            jFields.Add(pField, pField.TagName)
            pField = jFields.Create("STATIONMFRA", ApField.ApFieldMustExist.Either)
            jFields.Add(pField, pField.TagName)
            pField = jFields.Create("STATIONMLEN", ApField.ApFieldMustExist.Either)
            jFields.Add(pField, pField.TagName)
            jLayers.Add(jLayer, jLayer.TagName)

            pParameterfield = paramvalues.Element(m_seIndex)
            ' Field information is applied only once the output table parameter has a value; the
            ' configured layer is looked up by the template's tag name.
            If (Not (m_gpUtilities.UnpackGPValue(pParameterfield).IsEmpty) = True) Then
                jLayer = jLayers.GetApLayerByTagName("SETable")
                ApConfigGP.UpdateGPParameterWithFields(pParameterfield, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, jLayer.TagName, "", True))
            End If



        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateMessages(paramvalues As IArray, pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Nothing follows this check, so the messages from InternalValidate pass through
            ' unchanged in either case.
            If Messages.IsError() Then Return

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub Execute(paramvalues As IArray, [trackcancel] As ESRI.ArcGIS.esriSystem.ITrackCancel, envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            Dim Validatemessages As ESRI.ArcGIS.Geodatabase.IGPMessages
            ' Validates the values against m_parameters without updating them.
            Validatemessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Select Case Validatemessages.MaxSeverity
                Case Else

            End Select

            ' get parameter m_geoprocessor and other unpack values

            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, configurationFileName:="ArcHydroTools.xml")
            ' Repeats the program manager lookup from ParameterInfo so the node and project names
            ' reflect the map at run time.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                Me.m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim progDebugLevel As Integer = ApConfigBasic.ProgDebugLevel
            Dim pValueLine, pValueSE, pValueMFormat, pValueUseM, pValueZFactor, pValueOverwrite As IGPValue
            Dim pParameterLine, pParameterSE, pParameterMFormat, pParameterUseM, pParameterZFactor, pParameterOverwrite As IGPParameter
            ' Each value is read by the index recorded in ParameterInfo, not by parameter name.
            pParameterLine = paramvalues.Element(m_lineIndex)
            pValueLine = m_gpUtilities.UnpackGPValue(pParameterLine)
            pParameterSE = paramvalues.Element(m_seIndex)
            pValueSE = m_gpUtilities.UnpackGPValue(pParameterSE)
            pParameterMFormat = paramvalues.Element(m_measureFormatIndex)
            pValueMFormat = m_gpUtilities.UnpackGPValue(pParameterMFormat)
            pParameterUseM = paramvalues.Element(m_useMIndex)
            pValueUseM = m_gpUtilities.UnpackGPValue(pParameterUseM)
            pParameterZFactor = paramvalues.Element(m_zFactorIndex)
            pValueZFactor = m_gpUtilities.UnpackGPValue(pParameterZFactor)
            pParameterOverwrite = paramvalues.Element(m_overwriteIndex)
            pValueOverwrite = m_gpUtilities.UnpackGPValue(pParameterOverwrite)


            ' Maps layer tag names to the unpacked GP values so GetApLayersByGPValueCollection can
            ' resolve each tagged layer to the user's input or output.
            Dim collval As New Hashtable()
            Dim jLayers As ApLayers = New ApLayers
            Dim jLayer As ApLayer
            Dim pField As ApField
            Dim jFields As ApFields

            jLayer = jLayers.Create("Line3D", True)

            jFields = jLayer.Fields
            ' HYDROID is declared with ApFieldMustExist.True, unlike the SE table fields, which
            ' may be missing.
            pField = jFields.Create("HYDROID", ApField.ApFieldMustExist.True)
            jFields.Add(pField, pField.TagName)
            jLayers.Add(jLayer, jLayer.TagName)
            collval.Add(jLayer.TagName, pValueLine)
            '   end inputFC

            jLayer = jLayers.Create("SETable", False, ApLayer.ApLayerType.TableView, ApLayer.ApLayerCreation.SearchThenCreate)
            ' Declares the same five fields as UpdateParameters, each with
            ' ApFieldMustExist.Either, so the table can be matched whether or not these fields
            ' already exist.
            jFields = jLayer.Fields
            pField = jFields.Create("FEATUREID", ApField.ApFieldMustExist.Either)
            jFields.Add(pField, pField.TagName)
            pField = jFields.Create("ELEVATION", ApField.ApFieldMustExist.Either)
            jFields.Add(pField, pField.TagName)
            pField = jFields.Create("STATIONMPCT", ApField.ApFieldMustExist.Either)
            jFields.Add(pField, pField.TagName)
            pField = jFields.Create("STATIONMFRA", ApField.ApFieldMustExist.Either)
            jFields.Add(pField, pField.TagName)
            pField = jFields.Create("STATIONMLEN", ApField.ApFieldMustExist.Either)
            jFields.Add(pField, pField.TagName)
            jLayers.Add(jLayer, jLayer.TagName)
            collval.Add(jLayer.TagName, pValueSE)


            Dim pstrMessage As String
            Dim jLayersOut As ApLayers
            jLayersOut = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, jLayers, collval, pstrMessage)
            ' Any message from layer resolution is reported as an error, and the tool stops before
            ' any analysis runs.
            If Not pstrMessage = "" Then
                message.AddError(2, pstrMessage)
                Return
            End If

            Dim bUseM As Boolean
            ' Only the exact text "true" turns the flag on; an empty value or any other text
            ' leaves it False.
            If (pValueUseM.IsEmpty) Then
                bUseM = False
            Else
                If pValueUseM.GetAsText = "true" Then
                    bUseM = True
                Else
                    bUseM = False
                End If
            End If
            Dim zFactor As Double
            ' An empty value gives 1.0; otherwise the text is converted implicitly to Double, so
            ' "0.3048" becomes 0.3048.
            If (pValueZFactor.IsEmpty) Then
                zFactor = 1.0
            Else
                zFactor = pValueZFactor.GetAsText
            End If
            Dim strMeasureFormat As String
            ' A multivalue value arrives as one text string, so "Measure_Pct;Measure_Length" sets
            ' bPct and bLength and leaves bFra False.
            If Not (pValueMFormat.IsEmpty) Then
                strMeasureFormat = pValueMFormat.GetAsText
            End If
            Dim bPct, bFra, bLength As Boolean
            bPct = False
            bFra = False
            bLength = False
            ' The shorter prefixes "Measure_Fra" and "Measure_Len" match the domain values
            ' Measure_Fraction and Measure_Length.
            If strMeasureFormat.Contains("Measure_Pct") Then bPct = True
            If strMeasureFormat.Contains("Measure_Fra") Then bFra = True
            If strMeasureFormat.Contains("Measure_Len") Then bLength = True
            Dim bOverwrite As Boolean
            ' Follows the same rule as the Use M flag: only the text "true" sets it.
            If (pValueOverwrite.IsEmpty) Then
                bOverwrite = False
            Else
                If pValueOverwrite.GetAsText = "true" Then
                    bOverwrite = True
                Else
                    bOverwrite = False
                End If
            End If

            ' The three format flags, z factor, Use M flag and overwrite flag are passed in that
            ' order; a non-empty pstrMessage after the call is reported as an error and ends the
            ' run.
            ArcHydroOp.StationElevationCharacterization(jLayersOut, ApConfigBasic.ProgDebugLevel, trackcancel, message, pstrMessage, bPct, bFra, bLength,
                                                        zFactor, bUseM, bOverwrite)
            If Not pstrMessage = "" Then
                message.AddError(2, pstrMessage)
                Return
            End If
            ' The output is added only when the utilities allow it and the geoprocessor's
            ' AddOutputsToMap setting is on. The resolved table path is then packed into the
            ' output parameter, added to the map under the layer's name and written back as the
            ' parameter text.
            If (m_gpUtilities.CanAddToMap AndAlso (DirectCast(m_geoProcessor, ESRI.ArcGIS.Geoprocessing.IGeoProcessor)).AddOutputsToMap) Then
                jLayer = jLayersOut.GetApLayerByTagName("SETable")

                pValueSE = m_gpUtilities.CreateParameterValue(jLayer.FullDataPathFC, New GPTableViewTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pValueSE, pParameterSE)
                m_gpUtilities.AddToMap(pValueSE, jLayer.Name)
                pParameterSE.Value.SetAsText(jLayer.FullDataPathFC)

            End If

        Catch ex As Exception
            ' Any exception is logged and also reported as an error with code 2 that carries the
            ' full exception text.
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)

        End Try
    End Sub

#End Region
End Class
