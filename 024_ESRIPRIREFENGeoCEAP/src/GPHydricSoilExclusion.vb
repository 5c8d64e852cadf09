' Joins an SHRU table to a soil component table on soil code, keeps only components whose hydric
' field equals 1, and writes to an output table the joined rows whose total pothole percent equals
' the maximum, taken per region when a region field is given and over all rows otherwise.
' ParameterInfo builds seven parameters and records their positions in index fields. Validate,
' UpdateMessages and Execute read values back by those positions, so ParameterInfo must run on the
' instance first. Execute resolves the three tables through the ApProgworkMgr configuration and
' passes them, with the chosen field names, to HydricSoilExclusionWk. That method chains
' MakeQueryTable, CopyRows, Statistics, MakeQueryTable and CopyRows in the output table's
' workspace and reports failure through a message string.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Editor

''' <summary>
''' The members without an Implements clause hold the logic; the GPFunction2 region maps the
''' IGPFunction2 interface onto them.
''' </summary>
<CLSCompliant(False)> Public Class GPHydricSoilExclusion
    Implements IGPFunction2

    ''' <summary>
    ''' Created in ParameterInfo and then used by Validate, UpdateMessages and Execute to unpack
    ''' parameter values, so it is Nothing until ParameterInfo has run.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate, then overwritten with the current parameter
    ''' values on every UpdateMessages call.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "HydricSoilExclusion_archydro.xml"
    Private m_helpContextID As Long = 60090003
    ''' <summary>
    ''' Full path of ArcHydroTools.xml in the application folder, set only when no program manager
    ''' was found in the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager already exists in the map; otherwise it keeps whatever value
    ''' it had before.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name returned by LoadXml and passed to GetProgMgrInMap and GetApLayer; it is Nothing
    ''' until a configuration has been loaded on this instance.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' This field and the index fields below hold parameter positions assigned in ParameterInfo;
    ''' they stay 0 until it runs, and Execute and UpdateMessages use them to pick elements out of
    ''' paramvalues.
    ''' </summary>
    Private m_hruIndex As Integer
    Private m_totalPotholePctFieldIndex As Integer
    Private m_soilComponentIndex As Integer
    Private m_hydricFieldIndex As Integer
    Private m_hruRegionFieldIndex As Integer
    Private m_hydricExclusionTableIndex As Integer
    Private m_soilCodeFieldIndex As Integer

    Public ReadOnly Property Name() As String
        Get
            Name = "HydricSoilExclusion"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            DisplayName = "Hydric Soil Exclusion"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName
        Get
            ' The factory is asked for the same string that Name returns, so the two must stay
            ' equal for the tool to resolve.
            Dim pFactory As IGPFunctionFactory = New GPFunctionFactoryGeoCEAP
            FullName = CType(pFactory.GetFunctionName("HydricSoilExclusion"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object
        GetRenderer = Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities

                ' Reuses the program manager of the current map when there is one; otherwise a new
                ' one loads the configuration file and supplies the node name used by the
                ' GetApLayer calls below.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' Model Parameters
                Dim parameterArray As IArray = New esriSystem.Array
                Dim outFC As IGPParameterEdit3 = New GPParameter
                Dim outTabView As IGPParameterEdit3 = New GPParameter
                Dim outMapStr As String = ""

                ' 0 Input SHRU Table 
                Dim inShruTable As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SHRUTable", outMapStr, True, ApLayer.ApLayerType.kApLayerTypeUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.kApHasNone, ApLayer.ApHas.kApHasNone, Nothing)
                ' The parameter name "in_shru_table" is the one the soil code, pothole percent and
                ' region field parameters name in AddDependency, so their field choices come from
                ' this table.
                Dim in_shru_table As IGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer("", inShruTable, "in_shru_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameterArray.Add(in_shru_table)
                m_hruIndex = 0

                ' 1 Soil Code Field
                Dim soilCodeFieldParam As IGPParameterEdit3 = ApConfigGP.GetGPParameterField(Nothing, "", "soilcode_field", "Soil Code Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                soilCodeFieldParam.AddDependency("in_shru_table")
                parameterArray.Add(soilCodeFieldParam)
                m_soilCodeFieldIndex = 1

                ' 2 Total_Pothole_Pct Field
                Dim totalPotholePctFieldParam As IGPParameterEdit3 = ApConfigGP.GetGPParameterField(ApConfigGP.ReturnNumericFieldDomain(0), "", "total_pothole_pct_field", "Total Pothole Percent Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                totalPotholePctFieldParam.AddDependency("in_shru_table")
                parameterArray.Add(totalPotholePctFieldParam)
                m_totalPotholePctFieldIndex = 2

                ' 3 input soil component table
                Dim in_soil_component_layer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilComponent", outMapStr, True, ApLayer.ApLayerType.kApLayerTypeUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.kApHasNone, ApLayer.ApHas.kApHasNone, Nothing)
                Dim in_soil_component_table As IGPParameterEdit3 = ApConfigGP.GetGPParameterFromApLayer("", in_soil_component_layer, "in_soil_component_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameterArray.Add(in_soil_component_table)
                m_soilComponentIndex = 3

                '  4 Hydric Soil Field parameter
                Dim hydricFieldParam As IGPParameterEdit3 = ApConfigGP.GetGPParameterField(Nothing, "", "hydric_field", "Hydric Soil Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                ' Fields are offered from the soil component table; HydricSoilExclusionWk selects
                ' rows where this field equals 1.
                hydricFieldParam.AddDependency("in_soil_component_table")
                parameterArray.Add(hydricFieldParam)
                m_hydricFieldIndex = 4

                ' 5 output hydric soil exclusion table
                Dim outHydricExclusionLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydricExclusion", outMapStr, True, ApLayer.ApLayerType.kApLayerTypeUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.kApHasNone, ApLayer.ApHas.kApHasNone, Nothing)
                ' Unlike the inputs, this parameter receives outMapStr and has output direction;
                ' the workspace of its dataset later holds every intermediate table as well as the
                ' result.
                outTabView = ApConfigGP.GetGPParameterFromApLayer(outMapStr, outHydricExclusionLayer, "out_hydricsoil_exclusion_table", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameterArray.Add(outTabView)
                m_hydricExclusionTableIndex = 5

                ' 6 region-field
                Dim regionFieldParam As IGPParameterEdit3 = ApConfigGP.GetGPParameterField(Nothing, "", "region_field", "Region Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                regionFieldParam.AddDependency("in_shru_table")
                parameterArray.Add(regionFieldParam)
                m_hruRegionFieldIndex = 6

                ' The array is assigned only on success; after an exception the error is logged
                ' and the property returns Nothing.
                ParameterInfo = parameterArray
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs ParameterInfo once if needed, then UpdateParameters when updateValues is True, then
    ''' InternalValidate, then UpdateMessages; any exception becomes a single error message instead
    ''' of propagating to the caller.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages

        Try
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            ' InternalValidate compares the values against m_parameters, which after the first
            ' UpdateMessages call holds the previous values rather than the definitions from
            ' ParameterInfo.
            Dim pMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pMessages)
            Return pMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages

        Try
            ' After this assignment the next Validate call no longer calls ParameterInfo, because
            ' m_parameters is no longer Nothing.
            Me.m_parameters = paramvalues

            Dim pParam As IGPParameter = paramvalues.Element(m_hruRegionFieldIndex)
            Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pParam)
            ' For an unset region field, the message at the region position is replaced with the
            ' text "Optional".
            If pGPValue.IsEmpty Then
                Messages.ReplaceMessage(m_hruRegionFieldIndex, "Optional")
            End If
            Dim hasError As Boolean = CType(Messages, IGPMessage).IsError
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

        Try
            ' Repeats the program manager lookup from ParameterInfo so the run uses the map that
            ' is current at execution time.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim debugLevel As Integer = ProgDebugLevel                             ' get Debug level or declare

            Dim layerCollection As ApLayers

            ' Maps each layer tag name to the GP value the user chose;
            ' GetApLayersByGPValueCollection uses it together with layerCollection to resolve the
            ' actual tables.
            Dim updateLayerNames As Hashtable = New Hashtable


            layerCollection = New ApLayers

            ' 0 Input 
            Dim in_shru_table_param As IGPParameter = paramvalues.Element(m_hruIndex)
            Dim in_shru_table_value As IGPValue = m_gpUtilities.UnpackGPValue(in_shru_table_param)
            ' The tag names given to Create (SHRUTable, SoilComponent, HydricExclusion) are the
            ' ones HydricSoilExclusionWk looks up with GetApLayerByTagName, so they must match
            ' exactly.
            Dim in_shru_table_layer As ApLayer = layerCollection.Create("SHRUTable", True)
            layerCollection.Add(in_shru_table_layer, in_shru_table_layer.TagName)
            updateLayerNames.Add(in_shru_table_layer.TagName, in_shru_table_value)

            ' 3 Input
            Dim in_soil_component_table_param As IGPParameter = paramvalues.Element(m_soilComponentIndex)
            Dim in_soil_component_table_value As IGPValue = m_gpUtilities.UnpackGPValue(in_soil_component_table_param)
            Dim in_soil_component_table_layer As ApLayer = layerCollection.Create("SoilComponent", True)
            layerCollection.Add(in_soil_component_table_layer, in_soil_component_table_layer.TagName)
            updateLayerNames.Add(in_soil_component_table_layer.TagName, in_soil_component_table_value)

            ' 5 Output 
            Dim out_table_param As IGPParameter = paramvalues.Element(m_hydricExclusionTableIndex)
            Dim out_table_value As IGPValue = m_gpUtilities.UnpackGPValue(out_table_param)
            Dim out_table_layer As ApLayer = layerCollection.Create("HydricExclusion", False)
            layerCollection.Add(out_table_layer, out_table_layer.TagName)
            updateLayerNames.Add(out_table_layer.TagName, out_table_value)

            ' 1 Soil Code field
            Dim soilcodeParamIn As IGPParameter = paramvalues.Element(m_soilCodeFieldIndex)
            Dim soilcode As String = m_gpUtilities.UnpackGPValue(soilcodeParamIn).GetAsText

            '  2 Total Pothole Percent field
            Dim totalPotholePctFieldParamIn As IGPParameter = paramvalues.Element(m_totalPotholePctFieldIndex)
            Dim totalPotholePctField As String = m_gpUtilities.UnpackGPValue(totalPotholePctFieldParamIn).GetAsText

            ' 4 hydric Soil field
            Dim hydricFieldParamIn As IGPParameter = paramvalues.Element(m_hydricFieldIndex)
            Dim hydricField As String = m_gpUtilities.UnpackGPValue(hydricFieldParamIn).GetAsText

            ' 6 region field value
            Dim hruRegionFieldParamIn As IGPParameter = paramvalues.Element(m_hruRegionFieldIndex)
            Dim hruRegionValue As IGPValue = m_gpUtilities.UnpackGPValue(hruRegionFieldParamIn)
            Dim regionField As String
            ' A missing region value becomes the empty string, which HydricSoilExclusionWk treats
            ' as no region.
            If hruRegionValue Is Nothing Then
                regionField = ""
            Else
                regionField = hruRegionValue.GetAsText
            End If

            Dim outMessage As String = ""

            ' A non-empty outMessage means the tables could not be resolved; the error is reported
            ' and the tool stops before any geoprocessing runs.
            Dim inputLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, layerCollection, updateLayerNames, outMessage, Nothing, "", False)
            If outMessage <> "" Then
                message.AddError(2, outMessage)
                Exit Sub
            End If

            ' The worker reports failure through the ByRef outMessage, so its return value is not
            ' used here.
            HydricSoilExclusionWk(m_apProgMgr, inputLayers, soilcode, totalPotholePctField, hydricField, regionField, ProgDebugLevel, _
                        trackcancel, message, outMessage)
            If outMessage <> "" Then
                message.AddError(2, outMessage)
                Exit Sub
            End If


        Catch ex As Exception

            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        End Try
    End Sub

#Region "GPFunction2 Members"
    ''' <summary>
    ''' Each member in this region implements one IGPFunction2 member; all except GetRenderer1
    ''' forward to the same-named member above, and GetRenderer1 returns Nothing directly.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer

        GetRenderer1 = Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            ParameterInfo1 = ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            DialogCLSID1 = DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            DisplayName1 = DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            FullName1 = FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            HelpContext1 = HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            HelpFile1 = HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        IsLicensed1 = IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            MetadataFile1 = MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Name1 = Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Validate1 = Validate(paramvalues, updateValues, envMgr)
    End Function
#End Region

    ''' <summary>
    ''' Returns the error text both as the result and through exMessage. On success it leaves
    ''' exMessage unchanged and returns Nothing, so callers test exMessage, as Execute does starting
    ''' from an empty string. The output table is produced in two passes: hydric rows are joined and
    ''' copied, then their per-region maximum pothole percent is computed and joined back to keep
    ''' only the maximal rows.
    ''' </summary>
    Public Function HydricSoilExclusionWk(ByVal apProgMgr As ApProgworkMgr, ByVal apLayers As ApLayers, ByVal soilCode As String, ByVal totalPotholePctField As String, ByVal isHydricField As String, ByVal regionField As String, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, _
           ByRef messages As IGPMessages, ByRef exMessage As String) As String

        Dim gpUtilities2 As IGPUtilities2 = New GPUtilities
        Dim gp As Geoprocessor = Nothing
        Dim addToMap As Boolean
        Dim tmpArcCatTableAD1 As IDataset = Nothing
        Dim maxTableDs As IDataset = Nothing
        Try

            ' These tag names match the ones created in Execute; the soil code and optional region
            ' field are looked up in the SHRU table first, then checked in the soil component
            ' table.
            Dim sHRULayer As ApLayer = apLayers.GetApLayerByTagName("SHRUTable")
            Dim sHRUTable As ITable = sHRULayer.pTable
            Dim sHRUDs As IDataset = sHRUTable
            sHRULayer.Fields.UpdateFieldsIndex(sHRUTable)
            Dim potPctInd As Long = sHRUTable.FindField(totalPotholePctField)
            Dim strucCodeFieldInd As Long = sHRUTable.FindField(soilCode)
            Dim strStruCodeFieldType As esriFieldType = sHRUTable.Fields.Field(strucCodeFieldInd).Type
            Dim regionFieldInd As Long
            Dim regionFieldType As esriFieldType
            If regionField <> "" Then
                regionFieldInd = sHRUTable.FindField(regionField)
                regionFieldType = sHRUTable.Fields.Field(regionFieldInd).Type
            End If
            Dim soilCompLayer As ApLayer = apLayers.GetApLayerByTagName("SoilComponent")
            Dim soilCompTable As ITable = soilCompLayer.pTable
            Dim soilCompDs As IDataset = soilCompTable
            ' The soil code is the join key, so it must also exist in the soil component table;
            ' FindField returns -1 for a missing field, and the method returns the message before
            ' any tool runs.
            If soilCompTable.FindField(soilCode) = -1 Then
                exMessage = soilCode & " field not found in " & soilCompLayer.Name
                Return exMessage
            End If

            ' With a region field, both tables must have it because the join also matches regions.
            If regionField <> "" Then
                If soilCompTable.FindField(regionField) = -1 Then
                    exMessage = regionField & " field not found in " & soilCompLayer.Name
                    Return exMessage
                End If
            End If

            Dim hydricExclusionLayer As ApLayer = apLayers.GetApLayerByTagName("HydricExclusion")
            Dim hydricExclusionDs As IDataset = hydricExclusionLayer.pTable

            ' Builds the MakeQueryTable field list from every editable soil component field except
            ' ObjectID and geometry, keyed by name so each name is taken once. For example, field
            ' HYDRIC in dataset SoilComp yields the entry "SoilComp.HYDRIC 'HYDRIC'".
            Dim fieldsMap As Hashtable = New Hashtable
            Dim fnum As Long = soilCompTable.Fields.FieldCount - 1
            Dim fld As IField
            Dim i As Long
            For i = 0 To fnum
                fld = soilCompTable.Fields.Field(i)
                If fld.Editable = True AndAlso fld.Type <> esriFieldType.esriFieldTypeOID AndAlso fld.Type <> esriFieldType.esriFieldTypeGeometry AndAlso (Not fieldsMap.ContainsKey(fld.Name)) Then
                    fieldsMap.Add(fld.Name, soilCompDs.Name & "." & fld.Name)
                End If
            Next i
            i = 0
            Dim fieldName As String
            Dim tmpFlds As String
            ' Entries are joined with ";" in Hashtable enumeration order, which need not match the
            ' table's field order.
            For Each fieldName In fieldsMap.Keys
                If i = 0 Then
                    tmpFlds = fieldsMap.Item(fieldName) & " '" & fieldName & "'"
                Else
                    tmpFlds = tmpFlds & ";" & fieldsMap.Item(fieldName) & " '" & fieldName & "'"
                End If
                i = i + 1
            Next fieldName
            ' these are the flds in shru table
            tmpFlds = tmpFlds & ";" & sHRUDs.Name & "." & totalPotholePctField & " '" & totalPotholePctField & "'"

            ' MakeQueryTable receives the two layer names joined by ";"; the where clause below
            ' performs the join.
            Dim inputs As String = sHRULayer.Name & ";" & soilCompLayer.Name
            ' Example with datasets Shru and Comp, soil code SOIL and hydric field HYD: "Shru.SOIL
            ' = Comp.SOIL AND Comp.HYD = 1". With region REG it also gets " AND Shru.REG =
            ' Comp.REG".
            Dim whereClause As String = sHRUDs.Name & "." & soilCode & " = " & soilCompDs.Name & "." & soilCode & " AND " & soilCompDs.Name & "." & isHydricField & " = 1"
            If regionField <> "" Then
                whereClause = whereClause & " AND " & sHRUDs.Name & "." & regionField & " = " & soilCompDs.Name & "." & regionField
            End If
            ' GetTempBaseName gives a distinct base name on each call. The name is used
            ' as a table name in the output workspace.
            Dim tmpTableName As String = ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempBaseName()
            gp = New Geoprocessor
            addToMap = gp.AddOutputsToMap
            ' Intermediate tables are kept out of the map, and the setting is put back when the
            ' method ends.
            gp.AddOutputsToMap = False

            ' Arguments follow MakeQueryTable's order: input tables, output name, key field
            ' option, key fields (empty here), field list and where clause.
            Dim var As New VarArray
            var.Add(inputs)
            ' Every intermediate name is built on the output table's workspace path, so all
            ' temporary tables sit beside the final output.
            var.Add(hydricExclusionDs.Workspace.PathName & "\" & tmpTableName) 'outTable
            var.Add("NO_KEY_FIELD")
            var.Add("")
            var.Add(tmpFlds)
            var.Add(whereClause)
            Dim result As IGeoProcessorResult = gp.Execute("MakeQueryTable_management", var, Nothing)

            ' Severity 2 marks an error in a geoprocessing result; warnings do not stop the chain,
            ' and on error the tool messages are returned as the error text.
            If result.MaxSeverity >= 2 Then
                exMessage = GDBHelper.ReturnGPMessages(result)
                Return exMessage
            End If

            '=============================================================================================
            Dim tmpTableName1 As String = ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempBaseName()
            ' CopyRows writes the query table to tmpTableName1 as a stored table that can be
            ' opened, summarised and later deleted.
            var = New VarArray
            var.Add(hydricExclusionDs.Workspace.PathName & "\" & tmpTableName)
            var.Add(hydricExclusionDs.Workspace.PathName & "\" & tmpTableName1)
            result = gp.Execute("CopyRows_management", var, trackcancel)

            If result.MaxSeverity >= 2 Then
                exMessage = GDBHelper.ReturnGPMessages(result)
                Return exMessage
            End If
            ' The dataset is kept in tmpArcCatTableAD1 so the Finally block can delete it.
            Dim tmpArcCatTableA1 As ITable = gpUtilities2.OpenTableFromString(hydricExclusionDs.Workspace.PathName & "\" & tmpTableName1)
            tmpArcCatTableAD1 = tmpArcCatTableA1

            '=============================================================================================
            Dim tmpMaxName As String = ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempBaseName()
            ' Statistics computes the MAX of the pothole percent field, grouped by the region
            ' field when one is given, and names the result MAX_ plus the field name. Example:
            ' region A rows of 10 and 25 and a region B row of 40 give max rows (A, 25) and (B,
            ' 40); without a region there is a single row holding 40.
            var = New VarArray
            var.Add(hydricExclusionDs.Workspace.PathName & "\" & tmpTableName1)
            var.Add(hydricExclusionDs.Workspace.PathName & "\" & tmpMaxName)
            var.Add(totalPotholePctField & " MAX")
            If regionField <> "" Then
                var.Add(regionField)
            End If
            result = gp.Execute("Statistics_analysis", var, Nothing)

            If result.MaxSeverity >= 2 Then
                exMessage = GDBHelper.ReturnGPMessages(result)
                Return exMessage
            End If
            ' ===========================================================================
            Dim maxTable As ITable = gpUtilities2.OpenTableFromString(hydricExclusionDs.Workspace.PathName & "\" & tmpMaxName)
            ' Kept in maxTableDs so the Finally block can delete the statistics table.
            maxTableDs = maxTable

            Dim whereClause1 As String = ""
            Dim fieldsMap1 As Hashtable = New Hashtable
            inputs = hydricExclusionDs.Workspace.PathName & "\" & tmpTableName1 & ";" & _
                            hydricExclusionDs.Workspace.PathName & "\" & tmpMaxName
            ' Same field-list build as before, now over the copied table. The variable
            ' whereClause1 holds this field list, not a condition, and the output carries every
            ' listed field.
            fnum = tmpArcCatTableA1.Fields.FieldCount - 1
            For i = 0 To fnum
                fld = tmpArcCatTableA1.Fields.Field(i)
                If fld.Editable = True AndAlso fld.Type <> esriFieldType.esriFieldTypeOID AndAlso fld.Type <> esriFieldType.esriFieldTypeGeometry AndAlso (Not fieldsMap1.ContainsKey(fld.Name)) Then
                    fieldsMap1.Add(fld.Name, tmpArcCatTableAD1.Name & "." & fld.Name)
                End If
            Next i
            i = 0

            For Each fieldName In fieldsMap1.Keys
                If i = 0 Then
                    whereClause1 = fieldsMap1.Item(fieldName) & " '" & fieldName & "'"
                Else
                    whereClause1 = whereClause1 & ";" & fieldsMap1.Item(fieldName) & " '" & fieldName & "'"
                End If
                i = i + 1
            Next fieldName
            ' now the MAX field
            whereClause = tmpArcCatTableAD1.Name & "." & totalPotholePctField & " = " & maxTableDs.Name & ".MAX_" & totalPotholePctField
            ' The where clause keeps rows whose pothole percent equals the maximum of their
            ' region, or the overall maximum without a region. Continuing the example, the 25 row
            ' in A and the 40 row in B survive, and tied rows are all kept.
            If regionField <> "" Then
                whereClause = whereClause & " AND " & tmpArcCatTableAD1.Name & "." & regionField & " = " & maxTableDs.Name & "." & regionField
            End If
            Dim tempExclusionName As String = ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempBaseName()
            var = New VarArray
            var.Add(inputs)
            var.Add(hydricExclusionDs.Workspace.PathName & "\" & tempExclusionName) 'outTable
            var.Add("NO_KEY_FIELD")
            var.Add("")
            var.Add(whereClause1)
            var.Add(whereClause)

            ' The field list and where clause sit in the same argument positions as in the first
            ' MakeQueryTable call.
            result = gp.Execute("MakeQueryTable_management", var, Nothing)

            If result.MaxSeverity >= 2 Then
                exMessage = GDBHelper.ReturnGPMessages(result)
                Return exMessage
            End If
            var = New VarArray
            var.Add(hydricExclusionDs.Workspace.PathName & "\" & tempExclusionName)
            ' The final copy writes into the output table's workspace under its BrowseName; only
            ' this step produces the result dataset.
            var.Add(hydricExclusionDs.Workspace.PathName & "\" & hydricExclusionDs.BrowseName)
            result = gp.Execute("CopyRows_management", var, trackcancel)

            If result.MaxSeverity >= 2 Then
                exMessage = GDBHelper.ReturnGPMessages(result)
                Return exMessage
            End If

        Catch ex As Exception
            ' An exception is returned through the same string as tool failures, and the Finally
            ' block still runs.
            exMessage = ex.ToString
            Return exMessage
        Finally
            Try
                If gp IsNot Nothing Then gp.AddOutputsToMap = addToMap
                ' Only the copied table and the statistics table are deleted here, each only if it
                ' was opened and reports CanDelete; the two query table outputs are not touched.
                If tmpArcCatTableAD1 IsNot Nothing AndAlso tmpArcCatTableAD1.CanDelete = True Then tmpArcCatTableAD1.Delete()
                If maxTableDs IsNot Nothing AndAlso maxTableDs.CanDelete = True Then maxTableDs.Delete()
            Catch ex As Exception
                ' A cleanup error is recorded only when no earlier message exists, so the first
                ' failure is kept, and after an otherwise successful run it makes the caller see a
                ' failure.
                If exMessage = "" Then exMessage = ex.ToString
            End Try
        End Try
    End Function

End Class
