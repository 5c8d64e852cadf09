' Implements an ArcGIS geoprocessing tool that defines drainage boundaries from drainage area
' features and a terrain raster, producing a boundary feature class and a DrainConn table.
' ParameterInfo builds four parameters at fixed indices 0 to 3. It first builds them from generic
' layer templates, and from the Arc Hydro configuration loaded through ApProgworkMgr once
' UpdateParameters has switched m_iInitTool to 0. Validate runs UpdateParameters and then
' InternalValidate. Execute unpacks the four values, matches them to configured layers with
' GetApLayersByGPValueCollection, reads two numeric limits from configuration and passes
' everything to ArcHydroOp.DrainageBoundaryDefinition, optionally adding the outputs to the map.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Runtime.CompilerServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Public Class AHDrainageBoundaryDefinition
    Implements IGPFunction2

#Region "class members"
    ''' <summary>
    ''' Used in Execute only to read AddOutputsToMap, which together with CanAddToMap decides
    ''' whether outputs are added to the map.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo or Validate; Execute uses it without a null check, so it
    ''' relies on one of those having run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter array that InternalValidate checks values against; it starts as ParameterInfo's
    ''' result and is replaced by the caller's paramvalues in UpdateParameters.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "DrainageBoundaryDefinition_archydro.xml"
    Private m_helpContextID As Long = 60080202
    ''' <summary>
    ''' Full path of ArcHydroTools.xml under the application path; set only when no program manager
    ''' was found in the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name read from the program manager when one exists in the map; passed with
    ''' m_configNodeName to every ApConfigGP layer lookup.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name returned by LoadXml; it starts as Nothing and is also passed to GetProgMgrInMap on
    ''' every lookup.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Parameter positions, assigned in ParameterInfo as 0 to 3 in the order the parameters are
    ''' added; UpdateParameters and Execute read paramvalues through them, so reordering the Add
    ''' calls means updating these assignments.
    ''' </summary>
    Private m_drainageAreaIndex As Integer
    Private m_demGridIndex As Integer
    Private m_drainageBoundaryIndex As Integer
    Private m_drainConnIndex As Integer
    Private m_externalBoundaryIndex As Integer
    ''' <summary>
    ''' Mode switch: any nonzero value, initially -9999, makes ParameterInfo build parameters from
    ''' bare ApLayer templates without reading configuration. UpdateParameters sets it to 0, after
    ''' which every ParameterInfo call reads the configuration. The value is also passed on to
    ''' GetGPParameterFromApLayer.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cache of the template-built parameter array, returned directly by later ParameterInfo calls
    ''' while m_iInitTool is nonzero.
    ''' </summary>
    Private m_parametersInit As IArray
#End Region

#Region "class functions"
    ''' <summary>
    ''' FullName asks the toolbox factory for the function under this same string, so the two
    ''' literals must stay identical.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "DrainageBoundaryDefinition"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Drainage Boundary Definition"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return pFactory.GetFunctionName("DrainageBoundaryDefinition")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' The Long field is narrowed to Integer on return; the stored value lies within
            ' Integer range.
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports licensed, so the framework performs no licence check before Execute.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property


    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds four required parameters in fixed order: drainage area features and terrain raster as
    ''' inputs, drainage boundary features and DrainConn table as outputs.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' construct array of parameters (if needed) 
                ' - prevents error "invalid array" returned from tool validation.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
                    ' In configured mode the program manager is looked up in the current map
                    ' first. When none is found, a new manager loads ArcHydroTools.xml and
                    ' supplies the node name; otherwise the project name is taken from the map
                    ' element.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                ElseIf m_parametersInit IsNot Nothing Then
                    ' While still in template mode, a second call returns the cached array, so
                    ' template parameters are built once per tool instance.
                    Return m_parametersInit
                End If

                'get all app layers involved for this tool
                Dim aoLayerNames As New ESRI.ArcGIS.esriSystem.Array

                ' These initial GPParameterClass objects are replaced by each
                ' GetGPParameterFromApLayer result; someAHParameter carries the inputs and
                ' anotherAHParameter the outputs.
                Dim someAHParameter As IGPParameterEdit3 = New GPParameterClass
                Dim anotherAHParameter As IGPParameterEdit3 = New GPParameterClass
                Dim sLayerName As String
                Dim aApLayer As ApLayer


                '  AHDrainageArea
                If m_iInitTool = 0 Then
                    ' The configured branch resolves the layer by tag from the configuration. The
                    ' template branch builds a bare ApLayer with the tag and expected type:
                    ' feature, raster, feature and table for the four parameters in turn.
                    aApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageArea", sLayerName)
                Else
                    aApLayer = New ApLayer
                    aApLayer.TagName = "DrainageArea"
                    aApLayer.LayerType = ApLayer.ApLayerType.ApLayerTypeFeature

                End If
                ' Input parameters pass an empty layer name. The output parameters below pass
                ' sLayerName as it stands after the preceding GetApLayer call; in template mode
                ' nothing assigns it.
                someAHParameter = ApConfigGP.GetGPParameterFromApLayer("", aApLayer, "in_drainage_area_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                aoLayerNames.Add(someAHParameter)
                m_drainageAreaIndex = 0

                '  Dem and Dem derivatives
                If m_iInitTool = 0 Then
                    aApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", sLayerName)
                Else
                    aApLayer = New ApLayer
                    aApLayer.TagName = "DEM"
                    aApLayer.LayerType = ApLayer.ApLayerType.ApLayerTypeRaster
                End If
                someAHParameter = ApConfigGP.GetGPParameterFromApLayer("", aApLayer, "in_terrain_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                aoLayerNames.Add(someAHParameter)
                m_demGridIndex = 1

                '  AHDrainageBoundary
                If m_iInitTool = 0 Then
                    aApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageBoundary", sLayerName)
                Else
                    aApLayer = New ApLayer
                    aApLayer.TagName = "DrainageBoundary"
                    aApLayer.LayerType = ApLayer.ApLayerType.ApLayerTypeFeature
                End If
                ' Output direction, so the framework treats the boundary feature class as
                ' something the tool writes rather than reads.
                anotherAHParameter = ApConfigGP.GetGPParameterFromApLayer(sLayerName, aApLayer, "out_drainageboundary_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                aoLayerNames.Add(anotherAHParameter)
                m_drainageBoundaryIndex = 2

                '  AHDrainConn
                If m_iInitTool = 0 Then
                    aApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainConn", sLayerName)
                Else
                    aApLayer = New ApLayer
                    aApLayer.TagName = "DrainConn"
                    aApLayer.LayerType = ApLayer.ApLayerType.ApLayerTypeTable
                End If
                ' DrainConn is built as a table-type output, matching the GPTableViewTypeClass
                ' value Execute creates for it later.
                anotherAHParameter = ApConfigGP.GetGPParameterFromApLayer(sLayerName, aApLayer, "out_drainconn_table", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                aoLayerNames.Add(anotherAHParameter)
                m_drainConnIndex = 3


                ' Only template-mode arrays are cached; configured arrays are rebuilt on each call
                ' so they follow the current map's configuration.
                If m_iInitTool <> 0 Then
                    m_parametersInit = aoLayerNames
                End If

                Return aoLayerNames
            Catch ex As Exception
                ' On failure the error is logged and the property returns Nothing, because the
                ' Catch sets no value.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs on success and failure alike, forcing a collection and waiting for
                ' finalizers so wrappers dropped during the build are finalized before the caller
                ' continues.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try


        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
            ' The first call fills m_parameters from ParameterInfo, which is still in template
            ' mode if UpdateParameters has not yet run.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' UpdateParameters runs before InternalValidate so that copied defaults and field
            ' lists are already in place when the values are checked.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            Dim pGPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pGPMessages)
            Return pGPMessages
        Catch ex As Exception
            ' On error the method logs it and returns it as a validation error.
            ApConfig.Write2Log(ex.ToString)
            Dim pErrMessages As IGPMessages = New GPMessagesClass
            pErrMessages.AddError(2, ex.ToString)
            Return pErrMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            'first update parameter directions according to whether the tool is simply re-running.
            Dim pGPParameter As IGPParameter
            Dim pGPValue As IGPValue
            Dim i As Integer
            ' The first call switches to configured mode, rebuilds the parameters from
            ' configuration, then copies their default texts into the caller's values.
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = ParameterInfo
                If m_parameters IsNot Nothing Then
                    For i = 0 To m_parameters.Count - 1
                        Dim pGPparam As IGPParameter3 = paramvalues.Element(i)
                        Dim pGPvalue2 As IGPValue = m_gpUtilities.UnpackGPValue(pGPparam)
                        ' Copying stops at the first parameter that already has text, so only a
                        ' leading run of empty values receives defaults. For example, if index 0
                        ' is empty and index 1 is filled, only index 0 is set.
                        If pGPvalue2.GetAsText <> "" Then
                            Exit For
                        End If
                        pGPParameter = m_parameters.Element(i)
                        pGPValue = m_gpUtilities.UnpackGPValue(pGPParameter)
                        ' The default travels as text from the configured parameter into the
                        ' caller's value, and PackGPValue writes that value back into the caller's
                        ' parameter.
                        pGPvalue2.SetAsText(pGPValue.GetAsText)
                        m_gpUtilities.PackGPValue(pGPvalue2, pGPparam)
                    Next i
                End If
            End If

            ''''
            ''  check the input parameters for differences and update m_parameters if something has changed
            ''
            m_parameters = paramvalues


            '  adding filter for AHDrainageArea
            Dim aoApLayers As ApLayers = New ApLayers
            Dim aoApLayer As ApLayer
            Dim oApField As ApField

            ' Each tag's expected fields are listed as optional (MustExist False); the checks
            ' below look a layer up by tag and use its TagName for the configuration lookup.
            aoApLayer = aoApLayers.Create("DrainageArea", True)
            With aoApLayer.Fields
                oApField = .Create("ISPITTED", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
            End With
            aoApLayers.Add(aoApLayer, aoApLayer.TagName)

            '  adding filter for AHDrainageBoundary
            aoApLayer = aoApLayers.Create("DrainageBoundary", True)
            With aoApLayer.Fields
                oApField = .Create("HYDROID", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
                oApField = .Create("MINELEV", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
                oApField = .Create("MAXELEV", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
                oApField = .Create("ISINCLUDED", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
                oApField = .Create("ISDONE", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
            End With
            aoApLayers.Add(aoApLayer, aoApLayer.TagName)

            '  adding filter for AHDrainConn
            aoApLayer = aoApLayers.Create("DrainConn", True)
            With aoApLayer.Fields
                oApField = .Create("FEATUREID", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
                oApField = .Create("FEATUREID1", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
                oApField = .Create("FEATUREID2", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
                oApField = .Create("CONNECTTYPE", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
            End With
            aoApLayers.Add(aoApLayer, aoApLayer.TagName)

            'try to update parameters with fields for all already-defined input/output
            pGPParameter = paramvalues.Element(m_drainageAreaIndex)
            ' Field lists are refreshed only for parameters that already hold a value; the DEM
            ' parameter at m_demGridIndex is not touched here.
            If Not m_gpUtilities.UnpackGPValue(pGPParameter).IsEmpty Then
                aoApLayer = aoApLayers.GetApLayerByTagName("DrainageArea")
                ' The configured ApLayer for the tag is fetched with an empty layer name, and its
                ' fields are applied to the caller's parameter.
                ApConfigGP.UpdateGPParameterWithFields(pGPParameter, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, aoApLayer.TagName, ""))
            End If
            pGPParameter = paramvalues.Element(m_drainageBoundaryIndex)
            If Not m_gpUtilities.UnpackGPValue(pGPParameter).IsEmpty Then
                aoApLayer = aoApLayers.GetApLayerByTagName("DrainageBoundary")
                ApConfigGP.UpdateGPParameterWithFields(pGPParameter, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, aoApLayer.TagName, ""))
            End If
            pGPParameter = paramvalues.Element(m_drainConnIndex)
            If Not m_gpUtilities.UnpackGPValue(pGPParameter).IsEmpty Then
                aoApLayer = aoApLayers.GetApLayerByTagName("DrainConn")
                ApConfigGP.UpdateGPParameterWithFields(pGPParameter, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, aoApLayer.TagName, ""))
            End If

        Catch ex As Exception
            ' Errors are only logged, so Validate goes on with whatever parameter values were set
            ' before the failure.
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Receives the messages InternalValidate produced in Validate; any exception is logged and
    ''' never reaches the caller.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            If Not Messages.IsError Then
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim aSR As ISpatialReference = Nothing
        Dim sError As String
        Try
            Dim result As Integer = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity

            '----------------------------------------------------------------------------
            'Find the tools location
            '
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            ' Execute resolves the program manager again in the same order as ParameterInfo: map
            ' first, then a fresh load of ArcHydroTools.xml.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim iDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

            '-------------------------------------------------------------------------------
            ' Get the input and output parameters
            Dim drainageAreaParam As IGPParameter = paramvalues.Element(m_drainageAreaIndex)
            ' Each value is unpacked by its fixed index: aPath holds the drainage area, sinkPath
            ' the DEM, fdirPath the drainage boundary and facuPath the DrainConn value.
            Dim aPath As IGPValue = m_gpUtilities.UnpackGPValue(drainageAreaParam)

            Dim demGridParam As IGPParameter = paramvalues.Element(m_demGridIndex)
            Dim sinkPath As IGPValue = m_gpUtilities.UnpackGPValue(demGridParam)

            Dim drainageBoundaryParam As IGPParameter = paramvalues.Element(m_drainageBoundaryIndex)
            Dim fdirPath As IGPValue = m_gpUtilities.UnpackGPValue(drainageBoundaryParam)

            Dim drainConnParam As IGPParameter = paramvalues.Element(m_drainConnIndex)
            Dim facuPath As IGPValue = m_gpUtilities.UnpackGPValue(drainConnParam)

            ' Setup the spatial reference
            aSR = CType(aPath, IDEGeoDataset).SpatialReference

            '--------------------------------------------------------------------------------
            Dim oList As System.Collections.Hashtable = New System.Collections.Hashtable
            ' oList maps each tag to the value the user supplied and aoApLayers holds the matching
            ' filters; both are keyed by the same tags so GetApLayersByGPValueCollection can pair
            ' them.
            Dim aoApLayers As ApLayers = New ApLayers
            Dim aoApLayer As ApLayer
            Dim oApField As ApField


            '  adding filter for AHDrainageArea
            aoApLayer = aoApLayers.Create("DrainageArea", True)
            With aoApLayer.Fields
                ' HYDROID is required on the drainage area input (MustExist True), whereas
                ' UpdateParameters lists only ISPITTED for this layer.
                oApField = .Create("HYDROID", ApField.ApFieldMustExist.True)
                .Add(oApField, oApField.TagName)
                oApField = .Create("ISPITTED", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
            End With
            aoApLayers.Add(aoApLayer, aoApLayer.TagName)
            oList.Add(aoApLayer.TagName, aPath)

            '  adding filter for AHDEM
            aoApLayer = aoApLayers.Create("DEM", True)
            aoApLayers.Add(aoApLayer, aoApLayer.TagName)
            oList.Add(aoApLayer.TagName, sinkPath)

            '  adding filter for AHDrainageBoundary
            aoApLayer = aoApLayers.Create("DrainageBoundary", False, ApLayer.ApLayerType.ApLayerTypeFeature, ApLayer.ApLayerCreation.ApLayerCreationDelayed)
            ' Unlike the inputs, both outputs pass False, an explicit layer type and
            ' ApLayerCreationDelayed to Create; their field lists match those used in
            ' UpdateParameters.
            With aoApLayer.Fields
                oApField = .Create("HYDROID", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
                oApField = .Create("MINELEV", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
                oApField = .Create("MAXELEV", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
                oApField = .Create("ISINCLUDED", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
                oApField = .Create("ISDONE", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)

            End With
            aoApLayers.Add(aoApLayer, aoApLayer.TagName)
            oList.Add(aoApLayer.TagName, fdirPath)

            '  adding filter for AHDrainConn
            aoApLayer = aoApLayers.Create("DrainConn", False, ApLayer.ApLayerType.ApLayerTypeTable, ApLayer.ApLayerCreation.ApLayerCreationDelayed)
            With aoApLayer.Fields
                oApField = .Create("FEATUREID", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
                oApField = .Create("FEATUREID1", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
                oApField = .Create("FEATUREID2", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
                oApField = .Create("CONNECTTYPE", ApField.ApFieldMustExist.False)
                .Add(oApField, oApField.TagName)
            End With
            aoApLayers.Add(aoApLayer, aoApLayer.TagName)
            oList.Add(aoApLayer.TagName, facuPath)

            Dim aoScratchApLayers As ApLayers

            '  get the layers that fit the filter, or better undefined layers created according to filter
            aoScratchApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, aoApLayers, oList, sError, aSR)
            ' An error from resolving layers stops the tool before the hydrology step, so no
            ' output is added to the map.
            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

            '-----------------------------------------------------------------------------------------

            'execute the tool with appropriate parameters

            Dim sMaxPolygonToLineFeatures As String
            ' Defaults to 700,000 unless the configuration holds an integral number. "250000"
            ' passes because CInt and CDbl agree; "2.5" is rejected because CInt gives 2. A value
            ' beyond Integer range throws in CInt, the exception is swallowed, and the default is
            ' kept.
            Dim iMaxPolygonToLineFeatures As Integer = 700 * 1000
            Try
                sMaxPolygonToLineFeatures = m_apProgMgr.GetFunctionParam(m_configNodeName, "DrainageBoundaryDefinition", "MaxPolygonToLineFeatures")
                If IsNumeric(sMaxPolygonToLineFeatures) AndAlso CInt(sMaxPolygonToLineFeatures) = CDbl(sMaxPolygonToLineFeatures) Then
                    iMaxPolygonToLineFeatures = CInt(sMaxPolygonToLineFeatures)
                End If
            Catch ex As Exception

            End Try


            ' FishnetDivider defaults to 500 and is read with the same integral-number rule,
            ' reusing the same string variable.
            Dim iFishnetDivider As Integer = 500
            Try
                sMaxPolygonToLineFeatures = m_apProgMgr.GetFunctionParam(m_configNodeName, "DrainageBoundaryDefinition", "FishnetDivider")
                If IsNumeric(sMaxPolygonToLineFeatures) AndAlso CInt(sMaxPolygonToLineFeatures) = CDbl(sMaxPolygonToLineFeatures) Then
                    iFishnetDivider = CInt(sMaxPolygonToLineFeatures)
                End If
            Catch ex As Exception

            End Try

            ' Both limits and the resolved layers go to the hydrology routine; any text it returns
            ' in sError stops Execute before outputs are added to the map.
            ArcHydroOp.DrainageBoundaryDefinition(aoScratchApLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, sError, iMaxPolygonToLineFeatures, iFishnetDivider)
            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

            '----------------------------------------------------------------------------------------------
            ' Output the new parameters to be added to the map (optional)
            '
            If m_gpUtilities.CanAddToMap Then
                ' Outputs are added only when the utilities allow it and the GeoProcessor's
                ' AddOutputsToMap setting is on.
                If m_geoProcessor.AddOutputsToMap Then
                    'drainage boundary
                    aoApLayer = aoScratchApLayers.GetApLayerByTagName("DrainageBoundary")
                    ' A new output value is built from the layer's full data path, packed back
                    ' into the caller's parameter, then added to the map under the layer's name.
                    fdirPath = m_gpUtilities.CreateParameterValue(aoApLayer.FullDataPathFC, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(fdirPath, drainageBoundaryParam)
                    m_gpUtilities.AddToMap(fdirPath, aoApLayer.Name)
                    ' Symbology is applied only to the boundary feature layer; the DrainConn table
                    ' is added as a table view without it.
                    ApConfigGP.ApplySymbology(m_apProgMgr, aoApLayer)
                    ' The parameter text is also set to the full data path, so the parameter
                    ' itself records where the output was written.
                    drainageBoundaryParam.Value.SetAsText(aoApLayer.FullDataPathFC)

                    'drainConn
                    aoApLayer = aoScratchApLayers.GetApLayerByTagName("DrainConn")
                    facuPath = m_gpUtilities.CreateParameterValue(aoApLayer.FullDataPathFC, New GPTableViewTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(facuPath, drainConnParam)
                    m_gpUtilities.AddToMap(facuPath, aoApLayer.Name)
                    drainConnParam.Value.SetAsText(aoApLayer.FullDataPathFC)

                End If
            End If

        Catch ex As Exception
            'handle errors
            ApConfig.Write2Log(ex.ToString)
            ' The error is added only when a message object exists; the exception is logged either
            ' way.
            If message IsNot Nothing Then
                message.AddError(2, ex.ToString)
            End If
        Finally
            ' Runs on every exit path, including the early Exit Sub returns, releasing the spatial
            ' reference taken from the drainage area input.
            If aSR IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(aSR)
                aSR = Nothing
            End If
        End Try
    End Sub


#End Region

End Class
