' Runs the Drainage Area Characterization geoprocessing tool: it collects drainage area features,
' a terrain raster, optional exclusion areas and slicing settings, then fills a DrainEAV table
' through ApHydro.ArcHydroOp.DrainageAreaCharacterization. ParameterInfo builds the eight
' parameters in a fixed order and records each position in the index fields. Validate,
' UpdateParameters and Execute read values back through those indices, so ParameterInfo must run
' first. UpdateParameters keeps exactly one of slice count and slice increment enabled, and
' Execute passes 0 for the disabled one. Execute finds the Arc Hydro program manager, maps each
' tag name to its GP value, resolves the layers, runs the operation and can add the table to the
' map.
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro

Public Class AHDrainageAreaCharacterization
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    ''' <summary>
    ''' Used only in Execute, where its AddOutputsToMap setting decides whether the DrainEAV result
    ''' is added to the map.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
    ''' <summary>
    ''' Created lazily in ParameterInfo. Validate, UpdateParameters and Execute use it without a
    ''' null check, so ParameterInfo has to have run before any of them.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Holds the parameter array that InternalValidate checks against. Validate first fills it from
    ''' ParameterInfo, and UpdateParameters then replaces it with the live values it was given.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_metaDataFile As String = "DrainageAreaCharacterization_archydro.xml"
    Private m_helpContextID As Long = 60080207
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager is found in the map. On the fallback path it keeps its
    ''' previous value, which is Nothing on a first call.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Starts as Nothing, so the first GetProgMgrInMap lookup gets no node name. It is filled from
    ''' LoadXml only when no manager was found in the map.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of each parameter in the array, assigned 0 through 7 in ParameterInfo. The order
    ''' is drainage areas, terrain, exclusion area, EAV table, extrusion, slice count, slice
    ''' increment, overwrite. Until ParameterInfo runs, all of them are 0.
    ''' </summary>
    Private m_drainageAreaIndex, _
            m_eavIndex, _
            m_extrusionIndex, _
            m_sliceCountIndex, _
            m_sliceIncrementIndex, _
            m_overwriteIndex, _
            m_terrainIndex, _
            m_exclusionAreaIndex As Integer
    Sub New()

    End Sub

#Region "IGPFunction Interface Implementations"

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must stay identical to the name passed to GetFunctionName in FullName and to the
            ' name the function factory knows, or the tool cannot be resolved.
            Name = "DrainageAreaCharacterization"
        End Get
    End Property
    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Drainage Area Characterization"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Resolves the tool's name object through the project's function factory, using the
            ' same string returned by Name.
            Dim pFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            Return pFactory.GetFunctionName("DrainageAreaCharacterization")
        End Get
    End Property

    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Always reports licensed. The Spatial Analyst license is checked at the start of Execute
        ' instead.
        IsLicensed = True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Returning Nothing leaves the tool with the framework's standard parameter dialog.
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Each call rebuilds the whole array from the Arc Hydro configuration, so configured layer
    ''' names can supply default values. If anything throws, the error is logged and the property
    ''' returns Nothing.
    ''' </summary>
    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                Dim pArrayOut As ESRI.ArcGIS.esriSystem.IArray
                Dim out_parameterName As String ''hold the output parameter name

                If (m_gpUtilities Is Nothing) Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
                End If
                ' Looks for a program manager already attached to the current map. The same lookup
                ' and fallback are repeated in Execute.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                Dim inputParameterTerrain As IGPParameterEdit3
                Dim inputParameterDrainageAreas As IGPParameterEdit3
                Dim inputParameterExclusionArea As IGPParameterEdit3
                Dim outputParameterEAV As IGPParameterEdit3

                If m_apProgMgr Is Nothing Then
                    ' No manager in the map, so one is built from ArcHydroTools.xml in the
                    ' application folder, and its node name is kept for later lookups.
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Else 'Otherwise we get the project name from the MXD
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'Make a new IArray for parameters
                Dim pParameters As IArray = New ESRI.ArcGIS.esriSystem.Array

                inputParameterDrainageAreas = New GPParameter
                outputParameterEAV = New GPParameter

                Dim pinLayer As ApLayer
                ' out_parameterName is passed to every lookup, but only the value from the
                ' DrainEAV lookup is used, as the name of the output parameter.
                pinLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageArea", out_parameterName)
                inputParameterDrainageAreas = ApConfigGP.GetGPParameterFromApLayer("", pinLayer, "in_drainage_area_features")
                pParameters.Add(inputParameterDrainageAreas)
                ' Each index must match the parameter's position in pParameters. Inserting a
                ' parameter means shifting every index that follows it.
                m_drainageAreaIndex = 0

                pinLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", out_parameterName)
                inputParameterTerrain = ApConfigGP.GetGPParameterFromApLayer("", pinLayer, "in_terrain_raster")
                pParameters.Add(inputParameterTerrain)
                m_terrainIndex = 1

                pinLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ExclusionArea", out_parameterName)
                ' Optional, so the tool can run without exclusion areas. Execute skips the layer
                ' when its text is empty.
                inputParameterExclusionArea = ApConfigGP.GetGPParameterFromApLayer("", pinLayer, "in_exclusion_area_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParameters.Add(inputParameterExclusionArea)
                m_exclusionAreaIndex = 2

                pinLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainEAV", out_parameterName)
                ' The only output parameter. Execute later writes the table's full path back into
                ' it.
                outputParameterEAV = ApConfigGP.GetGPParameterFromApLayer(out_parameterName, pinLayer, "out_eav_table", esriGPParameterDirection.esriGPParameterDirectionOutput)
                pParameters.Add(outputParameterEAV)
                m_eavIndex = 3

                'Extrusion
                outputParameterEAV = ApConfigGP.GetGPParameterDouble(0.0#, 0.0#, "extrusion_value", "Extrusion (linear units)", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParameters.Add(outputParameterEAV)
                m_extrusionIndex = 4

                'Slice Count
                outputParameterEAV = ApConfigGP.GetGPParameterDouble(10.0#, 1.0#, "slice_count", "Slice Count", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
                pParameters.Add(outputParameterEAV)
                m_sliceCountIndex = 5

                'Slice Increment
                outputParameterEAV = ApConfigGP.GetGPParameterDouble(10.0#, 0.0#, "slice_increment", "Slice Increment (linear units)", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999.0#, False)
                ' Slice increment starts disabled. Execute treats a disabled slice parameter as 0,
                ' so a fresh tool runs with count 10 and increment 0.
                outputParameterEAV.Enabled = False
                pParameters.Add(outputParameterEAV)
                m_sliceIncrementIndex = 6

                'Overwrite Switch
                outputParameterEAV = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("OVERWRITE_YES", "OVERWRITE_NO"), False, "overwrite_eav", "Overwrite Existing DrainEAV Values", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParameters.Add(outputParameterEAV)
                m_overwriteIndex = 7

                pArrayOut = pParameters

                Return pArrayOut

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Forces a full collection and waits for finalizers after every build, whether it
                ' succeeded or failed.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property 'Returns an array of IGPParameter interfaces
    ''' <summary>
    ''' Validates the current values and, when the framework asks for updates, first runs
    ''' UpdateParameters to adjust slice settings and output fields. Any exception becomes a single
    ''' error message.
    ''' </summary>
    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' ParameterInfo is used only once here as the schema. UpdateParameters later
            ' overwrites m_parameters with the live values.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            If updateValues = True Then
                UpdateParameters(paramvalues, envMgr)
            End If
            ' If anything above throws, the error is logged and returned as a validation error.
            Dim pgpMsgs As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pgpMsgs)
            Return pgpMsgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim pErrMsgs As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            ' Code 2 is the error code this class uses for every error it reports.
            pErrMsgs.AddError(2, ex.Message)
            Return pErrMsgs
        End Try
    End Function

    'Used to update the parameter collection
    Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        ' Adjusts parameters while the user edits them: it refreshes the output table's field
        ' schema and keeps the slice count and slice increment mutually exclusive.
        Try
            m_parameters = paramvalues

            'Build an ApLayers to hold our output, none of these names will be used as they are only temporary objects
            Dim pOutApLayers As New ApLayers
            Dim outApLayer As ApLayer

            outApLayer = pOutApLayers.Create("DrainEAV", False)
            Dim outApFields As ApFields = outApLayer.Fields
            Dim outApField As ApField

            outApField = outApFields.Create("FEATUREID", ApField.ApFieldMustExist.False)
            outApFields.Add(outApField, outApField.TagName)

            outApField = outApFields.Create("BOTTOMELEV", ApField.ApFieldMustExist.False)
            outApFields.Add(outApField, outApField.TagName)

            outApField = outApFields.Create("TOPELEV", ApField.ApFieldMustExist.False)
            outApFields.Add(outApField, outApField.TagName)

            outApField = outApFields.Create("SLCELEV", ApField.ApFieldMustExist.False)
            outApFields.Add(outApField, outApField.TagName)

            outApField = outApFields.Create("SLCAREA", ApField.ApFieldMustExist.False)
            outApFields.Add(outApField, outApField.TagName)

            outApField = outApFields.Create("CUMAREA", ApField.ApFieldMustExist.False)
            outApFields.Add(outApField, outApField.TagName)

            outApField = outApFields.Create("SLCPERIMETER", ApField.ApFieldMustExist.False)
            outApFields.Add(outApField, outApField.TagName)

            pOutApLayers.Add(outApLayer, outApLayer.TagName)

            Dim inputParameterEAV As IGPParameter
            inputParameterEAV = paramvalues.Element(m_eavIndex)

            'Build one if the file has changed.
            If Not m_gpUtilities.UnpackGPValue(inputParameterEAV).IsEmpty Then
                outApLayer = pOutApLayers.GetApLayerByTagName("DrainEAV")
                ApConfigGP.UpdateGPParameterWithFields(inputParameterEAV, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, outApLayer.TagName))
            End If

            'Slice handling and fix
            Dim SlcCount As IGPParameterEdit3
            SlcCount = paramvalues.Element(m_sliceCountIndex)
            Dim SlcCnt As IGPValue
            SlcCnt = m_gpUtilities.UnpackGPValue(SlcCount)

            Dim SlcIncrement As IGPParameterEdit3
            SlcIncrement = paramvalues.Element(m_sliceIncrementIndex)
            Dim SlcInc As IGPValue
            SlcInc = m_gpUtilities.UnpackGPValue(SlcIncrement)

            ' Only an empty value or the exact text "0" counts as unset. Example: count 0 and
            ' increment 5 sets count to 10 but disables it and enables increment, so Execute gets
            ' count 0 and increment 5. On the next pass the count is no longer "0", so the
            ' increment branch is checked, and it flips back only if the increment is empty or
            ' "0".
            If (SlcCnt.IsEmpty Or SlcCnt.GetAsText = "0") Then
                SlcCnt.SetAsText("10")
                m_gpUtilities.PackGPValue(SlcCnt, SlcCount)
                SlcCount.Enabled = False
                SlcIncrement.Enabled = True
            ElseIf (SlcInc.IsEmpty Or SlcInc.GetAsText = "0") Then
                SlcInc.SetAsText("10")
                m_gpUtilities.PackGPValue(SlcInc, SlcIncrement)
                SlcIncrement.Enabled = False
                SlcCount.Enabled = True
            End If

        Catch ex As Exception
            ' Errors here are only logged, and validation continues with whatever state was
            ' reached.
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Casts the message collection to a single message and calls IsError without using the result.
    ''' No message is added or changed.
    ''' </summary>
    Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim m_gpMsg As ESRI.ArcGIS.Geodatabase.IGPMessage
            m_gpMsg = Messages
            m_gpMsg.IsError()
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Checks the license and the inputs, reads every value by its stored index, resolves the
    ''' layers, runs the characterization and optionally adds the result to the map. Each failure
    ''' adds an error and returns early.
    ''' </summary>
    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            'Check out the ArcGIS Spatial Analyst extension license
            Dim sMsg As String
            ' A non-empty sMsg means the Spatial Analyst license could not be obtained.
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                message.AddError(2, sMsg)
                Return
            End If

            ' Revalidates without updating values. Error severity aborts the run before any layer
            ' is opened.
            Dim pSeverityLevel As Integer = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity
            If pSeverityLevel = esriGPMessageSeverity.esriGPMessageSeverityError Then
                message.AddError(2, "Invalid input parameters.")
                Return
            End If

            ' The manager, node name and project name are resolved again so the layer lookups
            ' below use the map that is current when the tool runs.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Else 'Otherwise we get the project name from the MXD
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim iLevel As Integer = ApConfigBasic.ProgDebugLevel

            Dim inputParameterTerrain, _
                inputParameterDrainageAreas, _
                inputParameterExclusionArea, _
                inputParameterEAV As IGPParameter
            Dim valueTerrain, _
                valueDrainageAreas, _
                valueExclusionArea, _
                valueEAV As IGPValue
            Dim extrusionParameter, _
                sliceIncrementParameter, _
                sliceCountParameter, _
                overwriteParameter As IGPParameter
            Dim extrusionValue, _
                sliceIncrementValue, _
                sliceCountValue, _
                overwriteValue As IGPValue

            inputParameterDrainageAreas = paramvalues.Element(m_drainageAreaIndex)
            valueDrainageAreas = m_gpUtilities.UnpackGPValue(inputParameterDrainageAreas)
            inputParameterTerrain = paramvalues.Element(m_terrainIndex)
            valueTerrain = m_gpUtilities.UnpackGPValue(inputParameterTerrain)
            inputParameterExclusionArea = paramvalues.Element(m_exclusionAreaIndex)
            valueExclusionArea = m_gpUtilities.UnpackGPValue(inputParameterExclusionArea)
            inputParameterEAV = paramvalues.Element(m_eavIndex)
            valueEAV = m_gpUtilities.UnpackGPValue(inputParameterEAV)
            extrusionParameter = paramvalues.Element(m_extrusionIndex)
            extrusionValue = m_gpUtilities.UnpackGPValue(extrusionParameter)
            sliceCountParameter = paramvalues.Element(m_sliceCountIndex)
            sliceCountValue = m_gpUtilities.UnpackGPValue(sliceCountParameter)
            sliceIncrementParameter = paramvalues.Element(m_sliceIncrementIndex)
            sliceIncrementValue = m_gpUtilities.UnpackGPValue(sliceIncrementParameter)
            overwriteParameter = paramvalues.Element(m_overwriteIndex)
            overwriteValue = m_gpUtilities.UnpackGPValue(overwriteParameter)

            'Turn a list of inputs into a GP hash table
            Dim htGPValues As New System.Collections.Hashtable

            'Create Layer Info
            Dim inApLayers As New ApLayers
            Dim inApLayer As ApLayer

            inApLayer = inApLayers.Create("DEM", True)
            inApLayers.Add(inApLayer, inApLayer.TagName)
            htGPValues.Add(inApLayer.TagName, valueTerrain)

            inApLayer = inApLayers.Create("DrainageArea", True)
            Dim inApFields As ApFields = inApLayer.Fields
            Dim inApField As ApField

            ' HYDROID must already exist and ISPITTED is created when missing. MINELEV, MAXELEV
            ' and ISDONE are not required.
            inApField = inApFields.Create("HYDROID", ApField.ApFieldMustExist.True)
            inApFields.Add(inApField, inApField.TagName)
            inApField = inApFields.Create("MINELEV", ApField.ApFieldMustExist.False)
            inApFields.Add(inApField, inApField.TagName)
            inApField = inApFields.Create("MAXELEV", ApField.ApFieldMustExist.False)
            inApFields.Add(inApField, inApField.TagName)
            inApField = inApFields.Create("ISPITTED", ApField.ApFieldMustExist.CreateIfNotExist)
            inApFields.Add(inApField, inApField.TagName)
            inApField = inApFields.Create("ISDONE", ApField.ApFieldMustExist.False)
            inApFields.Add(inApField, inApField.TagName)

            inApLayers.Add(inApLayer, inApLayer.TagName)
            htGPValues.Add(inApLayer.TagName, valueDrainageAreas)

            ' The exclusion layer is described and mapped only when a non-empty value was given,
            ' so an empty optional parameter never reaches the layer matching.
            If Not valueExclusionArea Is Nothing AndAlso valueExclusionArea.GetAsText <> "" Then
                inApLayer = inApLayers.Create("ExclusionArea", True)
                inApLayers.Add(inApLayer, inApLayer.TagName)
                htGPValues.Add(inApLayer.TagName, valueExclusionArea)
            End If

            ' The DrainEAV output is an arbitrary table that is created when it does not exist.
            ' Its field list ends with CUMVOLUME.
            inApLayer = inApLayers.Create("DrainEAV", False, ApLayer.ApLayerType.esriArbitraryTable, ApLayer.ApLayerCreation.CreateIfNotExist)
            Dim outApFields As ApFields = inApLayer.Fields

            Dim outApField As ApField

            outApField = outApFields.Create("FEATUREID", ApField.ApFieldMustExist.False)
            outApFields.Add(outApField, outApField.TagName)
            outApField = outApFields.Create("BOTTOMELEV", ApField.ApFieldMustExist.False)
            outApFields.Add(outApField, outApField.TagName)

            outApField = outApFields.Create("TOPELEV", ApField.ApFieldMustExist.False)
            outApFields.Add(outApField, outApField.TagName)

            outApField = outApFields.Create("SLCELEV", ApField.ApFieldMustExist.False)
            outApFields.Add(outApField, outApField.TagName)

            outApField = outApFields.Create("SLCAREA", ApField.ApFieldMustExist.False)
            outApFields.Add(outApField, outApField.TagName)

            outApField = outApFields.Create("CUMAREA", ApField.ApFieldMustExist.False)
            outApFields.Add(outApField, outApField.TagName)

            outApField = outApFields.Create("CUMVOLUME", ApField.ApFieldMustExist.False)
            outApFields.Add(outApField, outApField.TagName)

            inApLayers.Add(inApLayer, inApLayer.TagName)
            htGPValues.Add(inApLayer.TagName, valueEAV)

            Dim apLayers As ApLayers
            'Get the feature layers that correspond to the input GP values and the ApLayers,
            'return a matched set of ApLayers where each ApLayer has an associated FeatureLayer
            apLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, inApLayers, htGPValues, sMsg)

            ' sMsg is reused as the matching routine's error text. Any text means some input could
            ' not be paired with a layer.
            If sMsg <> "" Then
                message.AddError(2, sMsg)
                Return
            End If

            Dim CVB As Boolean
            'Logically Check the if the overwrite existing results boolean is set to true or false
            If overwriteValue.IsEmpty Then
                CVB = False
            ElseIf overwriteValue.GetAsText = "true" Then
                CVB = True
            Else
                CVB = False
            End If

            Dim sliceIncrement, sliceCount, extrusion As Double

            ' The Enabled state set by UpdateParameters chooses the slicing mode. Example: with
            ' the defaults, count is enabled with 10 and increment is disabled, so sliceCount = 10
            ' and sliceIncrement = 0.
            If sliceCountParameter.Enabled Then
                If sliceCountValue.IsEmpty Then
                    sliceCount = 10
                Else
                    ' The text is converted implicitly to Double using the current culture. Text
                    ' that cannot be converted throws and is reported by the Catch below.
                    sliceCount = sliceCountValue.GetAsText()
                End If
            Else
                sliceCount = 0
            End If

            If sliceIncrementParameter.Enabled Then
                If sliceIncrementValue.IsEmpty Then
                    sliceIncrement = 10
                Else
                    sliceIncrement = sliceIncrementValue.GetAsText()
                End If
            Else
                sliceIncrement = 0
            End If

            ' An empty extrusion means 0, the same as the parameter's default.
            If extrusionValue.IsEmpty Then
                extrusion = 0
            Else
                extrusion = extrusionValue.GetAsText()
            End If

            Dim outMsg As String
            ' Hands the matched layers, debug level, cancel tracker, message list and the three
            ' numbers to the Arc Hydro routine. sMsg carries back any error text.
            ApHydro.ArcHydroOp.DrainageAreaCharacterization(apLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, sMsg, sliceCount, sliceIncrement, extrusion, CVB)
            ' Check whether the routine has returned any warning or error message
            If sMsg <> "" Then
                message.AddError(2, sMsg)
                Return
            End If


            ' Return any warning messages
            If outMsg <> "" Then
                message.AddMessage(outMsg)
            End If

            'Add results to map if we can and only if output has been added
            If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                inApLayer = apLayers.GetApLayerByTagName("DrainEAV")
                ' Builds a table view value from the resolved DrainEAV path, so the map layer
                ' points at the table actually written rather than the name the user typed.
                valueEAV = m_gpUtilities.CreateParameterValue(inApLayer.FullDataPathFC, _
                New GPTableViewType, esriGPParameterDirection.esriGPParameterDirectionOutput)

                m_gpUtilities.PackGPValue(valueEAV, inputParameterEAV)
                m_gpUtilities.AddToMap(valueEAV, inApLayer.Name, False, Nothing)

                ' Writes the resolved path back into the output parameter's value.
                inputParameterEAV.Value.SetAsText(inApLayer.FullDataPathFC)
            End If

        Catch ex As Exception
            ' Any exception is logged and also returned to the user as an error with the full
            ' exception text.
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
        End Try
    End Sub

#End Region


End Class
