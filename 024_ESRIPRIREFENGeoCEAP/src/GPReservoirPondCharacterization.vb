' Computes storage and drainage figures for reservoir and lake/pond polygons as a geoprocessing
' tool. For each polygon it writes surface areas and volumes below two spillway depth values, and
' for each subwatershed it writes the fraction of its area that drains into those polygons.
' ParameterInfo defines seven parameters, records their positions in the index fields and creates
' the shared GP utilities object; UpdateParameters and Execute read both, so ParameterInfo has to
' run first. Execute matches the inputs to configured layers and calls
' ReservoirPondCharacteristicsWk once with the "Reservoir" tag and once with the "LakePond" tag.
' That worker rasterizes polygons on the DEM grid, builds drainage areas from the flow direction
' grid, runs zonal statistics and writes the results back through table joins inside batched edit
' sessions. Members whose names end in 1 forward to the interface members, except GetRenderer1,
' which returns Nothing itself.
Option Explicit On
Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Linq
Imports System.Windows.Forms
Imports System.Xml
Imports System.Collections
Imports System.IO
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports Microsoft.VisualBasic.ControlChars
Imports System.Runtime
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display


Public Class GPReservoirPondCharacterization
    Implements IGPFunction2

    ''' <summary>
    ''' Created only in ParameterInfo and then reused by Validate, UpdateParameters and Execute,
    ''' none of which creates it.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the definitions from ParameterInfo until UpdateParameters replaces them with the live
    ''' parameter values.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "ReservoirPondCharacterization_archydro.xml"
    Private m_helpContextID As Long = 60090003
    ''' <summary>
    ''' Full path of the configuration file, set only when no program manager is found in the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set from the map's element name only when a program manager already exists in the map;
    ''' otherwise it keeps its previous value.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap before it is ever assigned, so the first lookup uses Nothing;
    ''' LoadXml supplies its value in the fallback branch.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions in the parameter array, fixed at 0 through 6 by ParameterInfo. Until ParameterInfo
    ''' runs they are all 0, so every lookup would return the subwatershed parameter.
    ''' </summary>
    Dim m_subwatershedIndex As Integer
    Dim m_rawDEMIndex As Integer
    Dim m_flowDirIndex As Integer
    Dim m_reservoirIndex As Integer
    Dim m_lakePondIndex As Integer
    Dim m_outputReservoirIndex As Integer
    Dim m_outputPondIndex As Integer


    ''' <summary>
    ''' FullName looks the tool up in the function factory by this string, so the lookup depends on
    ''' the factory knowing this exact name.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "ReservoirPondChar"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Reservoir/Pond Characterization"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim nameObject As IGPFunctionFactory = New GPFunctionFactoryGeoCEAP
            Return nameObject.GetFunctionName(Me.Name)
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Reports the tool as licensed without checking anything.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' No custom dialog class is supplied for the tool.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter list in a fixed order: three required inputs, two optional polygon
    ''' inputs and two derived outputs. It records each position in its index field as it goes. The
    ''' rest of the class finds parameters only through those indexes, so reordering the Add calls
    ''' must keep the index assignments in step. Any exception is logged and Nothing is returned.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' The GP utilities object is created here and nowhere else in the class.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                ' Reuses a program manager already attached to the map. Otherwise it loads
                ' ArcHydroTools.xml from the application path, and LoadXml returns the
                ' configuration node name used by every later layer lookup.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim parameterArray As IArray
                parameterArray = New ESRI.ArcGIS.esriSystem.Array
                Dim reportFile As IGPParameterEdit3 = New GPParameterClass
                Dim outGDB As IGPParameterEdit3 = New GPParameterClass
                Dim sLayerName As String
                Dim apLyr As ApLayer

                ' GetApLayer finds the configured layer for the tag, and GetGPParameterFromApLayer
                ' turns it into an input parameter with the given name. The variable reportFile is
                ' reused for each input.
                apLyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sLayerName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                reportFile = ApConfigGP.GetGPParameterFromApLayer("", apLyr, "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameterArray.Add(reportFile)
                m_subwatershedIndex = 0

                apLyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", sLayerName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                reportFile = ApConfigGP.GetGPParameterFromApLayer("", apLyr, "in_rawdem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameterArray.Add(reportFile)
                m_rawDEMIndex = 1

                apLyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", sLayerName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                reportFile = ApConfigGP.GetGPParameterFromApLayer("", apLyr, "in_flowdirection_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameterArray.Add(reportFile)
                m_flowDirIndex = 2

                apLyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Reservoir", sLayerName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                ' Unlike the first three inputs, the reservoir and lake/pond inputs are optional.
                reportFile = ApConfigGP.GetGPParameterFromApLayer("", apLyr, "in_reservoir_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                parameterArray.Add(reportFile)
                m_reservoirIndex = 3

                apLyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LakePond", sLayerName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                reportFile = ApConfigGP.GetGPParameterFromApLayer("", apLyr, "in_lakepond_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, 0)
                parameterArray.Add(reportFile)
                m_lakePondIndex = 4

                ' The output parameters are derived; UpdateParameters fills them from the matching
                ' polygon input.
                outGDB = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_reservoir_features", "Output Reservoir FeatureClass")
                parameterArray.Add(outGDB)
                m_outputReservoirIndex = 5

                outGDB = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_pond_features", "Output Pond FeatureClass")
                parameterArray.Add(outGDB)
                m_outputPondIndex = 6

                Return parameterArray
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a collection and waits for finalizers, so COM wrappers created during the
                ' layer lookups are finalized before the array is returned.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Fetches the definitions when needed and, when asked, lets UpdateParameters adjust the
    ''' values. It then runs the framework's standard validation, and UpdateMessages sees its
    ''' result. An exception becomes a fresh message list holding one error with code 2 instead of
    ''' propagating.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If (m_parameters Is Nothing) Then
                ' This first call also creates m_gpUtilities, which the validation call below
                ' uses.
                m_parameters = Me.ParameterInfo
            End If
            ' Values are adjusted only when the framework asks for updates.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' Invoke the ESRI default parameter validation code
            Dim errors As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, errors)
            Return errors
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' For each polygon or subwatershed input that has a value, attaches the list of fields it must
    ''' carry. The subwatershed input needs PNDDAFRA and RESDAFRA, and the reservoir and lake/pond
    ''' inputs need ESA, PSA, EVOL and PVOL. For the two polygon inputs it also copies the input's
    ''' properties into the matching output parameter, because the results are written into the
    ''' input feature class itself. Errors are only logged.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Dim outputGdb, resultGdb As IGPValue
        Dim gpParameter As IGPParameter
        Dim outParameter As IGPParameter
        Dim apLyr As ApLayer
        Dim configLayer As ApLayer
        Try
            ' From here on m_parameters holds the live values, so InternalValidate in Validate
            ' receives the same array twice.
            m_parameters = paramvalues
            Dim apLyrs As New ApLayers
            Dim apFld As ApField
            Dim apFlds As ApFields

            ' Subwatershed
            apLyr = apLyrs.Create("Subwatershed", True)
            apFlds = apLyr.Fields
            apFld = apFlds.Create("PNDDAFRA", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("RESDAFRA", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apLyrs.Add(apLyr, apLyr.TagName)

            gpParameter = paramvalues.Element(m_subwatershedIndex)
            resultGdb = m_gpUtilities.UnpackGPValue(gpParameter)
            ' An empty input is skipped, so an unset optional input leaves its output parameter
            ' untouched.
            If Not resultGdb.IsEmpty Then
                configLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLyr.TagName, "", True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(gpParameter, apLyr, configLayer)
            End If

            ' Reservoir
            apLyr = apLyrs.Create("Reservoir", True)
            apFlds = apLyr.Fields
            apFld = apFlds.Create("ESA", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("PSA", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("EVOL", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("PVOL", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apLyrs.Add(apLyr, apLyr.TagName)

            gpParameter = paramvalues.Element(m_reservoirIndex)
            resultGdb = m_gpUtilities.UnpackGPValue(gpParameter)
            If Not resultGdb.IsEmpty Then
                configLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLyr.TagName, "", True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(gpParameter, apLyr, configLayer)
                ' The value is unpacked again after the field update, so the output is built from
                ' the updated input.
                resultGdb = m_gpUtilities.UnpackGPValue(gpParameter)
                ' added Input feature path to the output parameter
                outParameter = paramvalues.Element(m_outputReservoirIndex)
                outputGdb = m_gpUtilities.UnpackGPValue(outParameter)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, resultGdb, outputGdb)
                ' Packing writes the changed value back into the output parameter; without this
                ' the changes to outputGdb would not reach paramvalues.
                m_gpUtilities.PackGPValue(outputGdb, outParameter)
            End If

            ' LakePond
            apLyr = apLyrs.Create("LakePond", True)
            apFlds = apLyr.Fields
            apFld = apFlds.Create("ESA", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("PSA", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("EVOL", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("PVOL", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apLyrs.Add(apLyr, apLyr.TagName)

            gpParameter = paramvalues.Element(m_lakePondIndex)
            resultGdb = m_gpUtilities.UnpackGPValue(gpParameter)
            If Not resultGdb.IsEmpty Then
                configLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLyr.TagName, "", True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, ApLayer.ApHas.ApNone, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(gpParameter, apLyr, configLayer)
                resultGdb = m_gpUtilities.UnpackGPValue(gpParameter)
                ' added Input feature path to the output parameter
                outParameter = paramvalues.Element(m_outputPondIndex)
                outputGdb = m_gpUtilities.UnpackGPValue(outParameter)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, resultGdb, outputGdb)
                m_gpUtilities.PackGPValue(outputGdb, outParameter)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Adds no messages of its own. It returns at once when validation already produced an error,
    ''' and otherwise does nothing further.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
                Exit Sub
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves all five inputs into configured layers and then runs the worker for reservoirs and
    ''' then for lakes/ponds. Failures are reported as errors with code 2 on the message list. The
    ''' worker's return value is ignored; only its exMessage output signals a problem.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
            ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            ' Repeats ParameterInfo's program manager lookup, so the node and project names match
            ' the map at run time.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If


            '===================== Preliminary settings ================================
            Dim debugLevel As Integer = ApConfigBasic.ProgDebugLevel

            Dim apLyrs As New ApLayers
            Dim gpParameter As IGPParameter
            Dim resultGdb As IGPValue
            Dim apFld As ApField
            Dim apLyr As ApLayer

            ' Maps each layer tag to the user's unpacked value. GetApLayersByGPValueCollection
            ' pairs these with the field lists in apLyrs by tag. Hashtable.Add throws on a
            ' repeated key, so each tag can be added only once.
            Dim hashGPValues As New Hashtable
            Dim exMessage As String

            ' Subwatershed
            gpParameter = paramvalues.Element(m_subwatershedIndex)
            resultGdb = m_gpUtilities.UnpackGPValue(gpParameter)
            apLyr = apLyrs.Create("Subwatershed", True)
            Dim apFlds As ApFields = apLyr.Fields
            apFld = apFlds.Create("PNDDAFRA", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("RESDAFRA", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apLyrs.Add(apLyr, apLyr.TagName)
            hashGPValues.Add(apLyr.TagName, resultGdb)

            ' Reservoir
            gpParameter = paramvalues.Element(m_reservoirIndex)
            resultGdb = m_gpUtilities.UnpackGPValue(gpParameter)
            apLyr = apLyrs.Create("Reservoir", True)
            apFlds = apLyr.Fields
            ' ESD and PSD are created with FieldMustExist, unlike the four result fields. The
            ' worker reads them as inputs and rejects null values in them.
            apFld = apFlds.Create("ESD", ApField.ApFieldMustExist.FieldMustExist)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("PSD", ApField.ApFieldMustExist.FieldMustExist)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("ESA", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("PSA", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("EVOL", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("PVOL", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apLyrs.Add(apLyr, apLyr.TagName)
            hashGPValues.Add(apLyr.TagName, resultGdb)

            ' LakePond
            gpParameter = paramvalues.Element(m_lakePondIndex)
            resultGdb = m_gpUtilities.UnpackGPValue(gpParameter)
            apLyr = apLyrs.Create("LakePond", True)
            apFlds = apLyr.Fields
            apFld = apFlds.Create("ESD", ApField.ApFieldMustExist.FieldMustExist)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("PSD", ApField.ApFieldMustExist.FieldMustExist)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("ESA", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("PSA", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("EVOL", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("PVOL", ApField.ApFieldMustExist.FieldIsRequired)
            apFlds.Add(apFld, apFld.TagName)
            apLyrs.Add(apLyr, apLyr.TagName)
            hashGPValues.Add(apLyr.TagName, resultGdb)

            ' RawDEM
            gpParameter = paramvalues.Element(m_rawDEMIndex)
            resultGdb = m_gpUtilities.UnpackGPValue(gpParameter)
            ' The two rasters are registered with no field requirements.
            apLyr = apLyrs.Create("RawDEM", True)
            apLyrs.Add(apLyr, apLyr.TagName)
            hashGPValues.Add(apLyr.TagName, resultGdb)

            ' FlowDirGrid
            gpParameter = paramvalues.Element(m_flowDirIndex)
            resultGdb = m_gpUtilities.UnpackGPValue(gpParameter)
            apLyr = apLyrs.Create("FlowDirGrid", True)
            apLyrs.Add(apLyr, apLyr.TagName)
            hashGPValues.Add(apLyr.TagName, resultGdb)

            Dim operationalLayers As ApLayers
            operationalLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLyrs, hashGPValues, exMessage, Nothing, "", False)
            ' A problem resolving any layer stops the run before any data is touched.
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If
            ' The lake/pond pass runs even if the reservoir pass reported an error. Clearing
            ' exMessage in between keeps a reservoir error from being reported a second time.
            ReservoirPondCharacteristicsWk(m_apProgMgr, operationalLayers, "Reservoir", ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)
            If exMessage <> "" Then
                message.AddError(2, exMessage)
            End If
            exMessage = ""
            ReservoirPondCharacteristicsWk(m_apProgMgr, operationalLayers, "LakePond", ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)
            If exMessage <> "" Then
                message.AddError(2, exMessage)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' The full exception text, including the stack, is added as the error.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing directly, the same as GetRenderer.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' This member and the ones down to Validate1 only forward to the interface implementations
    ''' above.
    ''' </summary>
    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return Me.ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Me.DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return Me.DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Me.Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return Me.FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer
        Get
            Return Me.HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Return Me.HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Return Me.IsLicensed
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            Return Me.MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Return Me.Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Me.Validate(paramvalues, updateValues, envMgr)
    End Function

    '======================================================================================================
    Public Function ReservoirPondCharacteristicsWk(ByVal apProgMgr As ApProgworkMgr, _
                                                   ByVal apLayers As ApLayers, _
                                                   ByVal reservoirPondTag As String, _
                                                   ByVal debug As Integer, _
                                                    ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                                   ByRef messages As IGPMessages, _
                                                   ByRef exMessage As String) As String

        ' The worker below runs one pass for the polygon layer named by reservoirPondTag, using
        ' the Subwatershed, RawDEM and FlowDirGrid layers from apLayers. On a successful run it
        ' returns a success text. On failure, cancellation or null spillway values it returns the
        ' problem text and also places it in exMessage; with an empty target location it returns
        ' "" and leaves exMessage alone. A local GP utilities object opens and closes the edit
        ' sessions.
        Dim gpUtilities As IGPUtilities2 = New GPUtilitiesClass
        Dim tempFeatureCur As IFeatureCursor = Nothing
        Dim fCursor As ICursor = Nothing
        Dim updateFCursor As ICursor = Nothing
        ' Holds the permanent drainage grid once it exists, so the Finally block can delete it on
        ' any later exit.
        Dim rpFDs As IDataset = Nothing
        Dim progressor As IStepProgressor


        Try
            Dim apLyr As ApLayer
            Dim fLayer As IFeatureLayer
            ' Set Subwatershed layer and featureclass
            Dim sWshedApLayer As ApLayer = apLayers.GetApLayerByTagName("Subwatershed")
            Dim sWshedFLayer As IFeatureLayer = sWshedApLayer.pLayer
            Dim sWshedFC As IFeatureClass = sWshedFLayer.FeatureClass
            ' Resolves each ApField's index against the feature class; the .index values used when
            ' writing results depend on this call.
            sWshedApLayer.Fields.UpdateFieldsIndex(sWshedFC)

            ' Set ReservoirPond layer and featureClass based on reservoirPondTag
            Dim feat As IFeature
            apLyr = apLayers.GetApLayerByTagName(reservoirPondTag)
            ' A polygon layer with an empty target location ends the pass with an empty result and
            ' no message, so Execute reports nothing for that tag.
            If apLyr.TargetLocation = "" Then Return ""
            fLayer = apLyr.pLayer
            Dim rpFC As IFeatureClass = fLayer.FeatureClass
            apLyr.Fields.UpdateFieldsIndex(rpFC)

            ' Get Reservoir fields
            Dim ESD As ApField = apLyr.Fields.GetApFieldByTagName("ESD")
            Dim PSD As ApField = apLyr.Fields.GetApFieldByTagName("PSD")
            Dim apRawDEM As ApLayer = apLayers.GetApLayerByTagName("RawDEM")
            Dim demRasterLayer As IRasterLayer = apRawDEM.pLayer
            Dim geoDS As IGeoDataset = demRasterLayer.Raster
            Dim flowDirDS As IGeoDataset = CType(apLayers.GetApLayerByTagName("FlowDirGrid").pLayer, IRasterLayer).Raster

            ' demZ is the DEM's mean cell size, used as a cell's side length. With 10-unit cells,
            ' each cell covers 100 square units.
            Dim demZ As Double = ApHydro.RasterHelper.GetMeanCellSize(geoDS, exMessage)
            Dim qFilter As IQueryFilter = New QueryFilterClass
            ' A single null ESD or PSD value aborts the pass before any raster is built, with a
            ' message naming the field and the layer.
            qFilter.WhereClause = ESD.Name & " Is Null"
            If rpFC.FeatureCount(qFilter) > 0 Then
                exMessage = "Null value found for " & ESD.Name & " in " & apLyr.Name & " polygon"
                Return exMessage
            End If
            qFilter = New QueryFilterClass
            qFilter.WhereClause = PSD.Name & " Is Null"
            If rpFC.FeatureCount(qFilter) > 0 Then
                exMessage = "Null value found for " & PSD.Name & " in " & apLyr.Name & " polygon"
                Return exMessage
            End If

            Dim ESA As ApField = apLyr.Fields.GetApFieldByTagName("ESA")
            Dim PSA As ApField = apLyr.Fields.GetApFieldByTagName("PSA")

            Dim EVOL As ApField = apLyr.Fields.GetApFieldByTagName("EVOL")
            Dim PVOL As ApField = apLyr.Fields.GetApFieldByTagName("PVOL")

            ' Get subwatershed fields
            Dim PNDDAFRA As ApField = sWshedApLayer.Fields.GetApFieldByTagName("PNDDAFRA")
            Dim RESDAFRA As ApField = sWshedApLayer.Fields.GetApFieldByTagName("RESDAFRA")

            Dim rpWS As IWorkspace = CType(rpFC, IDataset).Workspace

            Dim sWShedSel As ISelectionSet

            ' Uses the subwatershed selection when there is one. With nothing selected it takes a
            ' snapshot of every feature, so an empty selection never means zero subwatersheds.
            sWShedSel = CType(sWshedFLayer, IFeatureSelection).SelectionSet
            If sWShedSel.Count = 0 Then
                sWShedSel = sWshedFC.Select(Nothing, esriSelectionType.esriSelectionTypeSnapshot, esriSelectionOption.esriSelectionOptionNormal, rpWS)
            End If

            'create subwatershed zone raster with correct snapping and extent
            Dim rasterEnv As IRasterAnalysisEnvironment
            ' The raster environment is taken from the DEM, so the rasters built below share the
            ' DEM's cell grid.
            rasterEnv = ApHydro.RasterHelper.SetNewDefaultEnvironment(geoDS, exMessage, Nothing)
            Dim convertOp As IConversionOp = New RasterConversionOp
            Dim fcd As IFeatureClassDescriptor = New FeatureClassDescriptor
            ' Each subwatershed cell gets its feature's OID as its value. The later join relies on
            ' this by matching the OID to the statistics table's VALUE column.
            fcd.CreateFromSelectionSet(sWShedSel, Nothing, sWshedFC.OIDFieldName)
            Dim shedRasterDS As IRasterDataset
            Dim zoneRaster As IGeoDataset = Nothing
            ' The temporary folder is used only for debug copies. GetTempFileName creates an empty
            ' file there, and only its bare name is reused as a grid name.
            Dim tempWorkspace As String = IO.Path.GetTempPath
            tempWorkspace = IO.Path.GetTempPath
            Dim shedRasterName As String
            shedRasterName = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName)

            messages.AddMessage("Creating subwatershed raster")
            ' The subwatershed grid is written to the environment's output workspace.
            shedRasterDS = convertOp.ToRasterDataset(CType(fcd, IGeoDataset), "GRID", rasterEnv.OutWorkspace, shedRasterName)
            zoneRaster = shedRasterDS.CreateDefaultRaster
            '=======================
            rasterEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, zoneRaster.Extent.Envelope)
            rasterEnv.Mask = zoneRaster
            rasterEnv.SetAsNewDefaultEnvironment()

            '====================================
            Dim pGeopro As IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            ' SelectLayerByLocation selects the polygons that intersect the subwatershed layer.
            ' The add-outputs-to-map setting is saved and restored around the call, so the tool
            ' does not change it.
            Dim bCurAddOutput As Boolean = pGeopro.AddOutputsToMap
            pGeopro.AddOutputsToMap = False
            Dim args As IVariantArray = New VarArray
            args.Add(fLayer)
            args.Add("INTERSECT")
            args.Add(sWshedFLayer)
            pGeopro.Execute("SelectLayerByLocation_management", args, Nothing)
            pGeopro.AddOutputsToMap = bCurAddOutput

            Dim reservoirSel As ISelectionSet
            reservoirSel = CType(fLayer, IFeatureSelection).SelectionSet
            ' If no polygon intersects, every polygon is used through a snapshot selection.
            If reservoirSel.Count = 0 Then
                reservoirSel = rpFC.Select(Nothing, esriSelectionType.esriSelectionTypeSnapshot, esriSelectionOption.esriSelectionOptionNormal, rpWS)
            End If

            Dim fcd2 As IFeatureClassDescriptor = New FeatureClassDescriptor
            ' Polygon cells carry the polygon's OID, matching the OID-to-VALUE joins below.
            fcd2.CreateFromSelectionSet(reservoirSel, Nothing, rpFC.OIDFieldName)
            Dim reservoirRasterName As String = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName)
            messages.AddMessage("Creating zone raster from " & reservoirPondTag & " polygons")
            Dim reservoirDS As IRasterDataset = convertOp.ToRasterDataset(CType(fcd2, IGeoDataset), "GRID", rasterEnv.OutWorkspace, reservoirRasterName)
            Dim reservoirGeo As IGeoDataset = reservoirDS

            Dim drainageRasterName As String = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName)
            Dim FDRaster As String = apRawDEM.TargetLocation
            Dim hydroOp As IHydrologyOp = New RasterHydrologyOp
            Dim zonalOp As IZonalOp = New RasterZonalOp
            messages.AddMessage("Computing drainage area for " & reservoirPondTag & " polygons")
            ' Watershed gives every cell that drains into a polygon that polygon's OID; other
            ' cells are NoData. The result is saved as a permanent grid, with a name taken from a
            ' temporary file, in the RawDEM target location, and that is the grid the Finally
            ' block deletes.
            Dim drainageRaster As IRasterDataset = ApHydro.RasterHelper.MakePermanentGrid(hydroOp.Watershed(flowDirDS, reservoirGeo), FDRaster, drainageRasterName, True, exMessage)

            Dim rasterStatistics As IRasterStatistics = ApHydro.RasterHelper.GetRasterStatistics(drainageRaster.CreateDefaultRaster, exMessage)
            ' Statistics that stay invalid even after recalculation are treated as no cell
            ' draining to any polygon, and the pass stops with a message.
            If rasterStatistics.IsValid = False Then
                rasterStatistics.Recalculate()
                If rasterStatistics.IsValid = False Then
                    exMessage = "No watershed identified for " & reservoirPondTag & " polygons"
                    messages.AddMessage(exMessage)
                    Return exMessage
                End If
            End If

            ' The value attribute table is built on the permanent grid; if that fails, the pass
            ' stops.
            If ApHydro.RasterHelper.BuildVAT(drainageRaster.CompleteName, exMessage) = False Then
                exMessage = "Building VAT failed for " & drainageRaster.CompleteName
                messages.AddMessage(exMessage)
                Return exMessage
            End If

            Dim rasterBandCollection As IRasterBandCollection = drainageRaster.CreateDefaultRaster
            Dim rasterband As IRasterBand
            rasterband = rasterBandCollection.Item(0)
            Try
                ' Casting the band to ITable throws when the band exposes no table. That exception
                ' is treated as a failed table build and ends the pass.
                Marshal.ReleaseComObject(CType(rasterband, ITable))
            Catch
                exMessage = "BUILD VAT might have failed. Make sure that raster target location is not GDB and the path does not contain space!"
                messages.AddMessage(exMessage)
                Return exMessage
            End Try

            If rasterband Is Nothing = False Then
                Marshal.ReleaseComObject(rasterband)
                rasterband = Nothing
            End If
            If rasterBandCollection Is Nothing = False Then
                Marshal.ReleaseComObject(rasterBandCollection)
                rasterBandCollection = Nothing
            End If

            ' From here on, the Finally block deletes the drainage grid when its dataset allows
            ' deletion.
            rpFDs = drainageRaster
            messages.AddMessage("Computing zonal statistics of " & reservoirPondTag & " drainage area")
            ' Zones are subwatersheds and values come from the drainage grid, and NoData cells are
            ' ignored. Each row's AREA is therefore the part of that subwatershed that drains into
            ' some polygon.
            Dim rpSWTb As ITable = zonalOp.ZonalStatisticsAsTable(shedRasterDS.CreateDefaultRaster, drainageRaster, True)
            Dim rpSWTbFD As IDataset = rpSWTb

            ' ======== ESD determination and add ESD value to reservoirPond feature class ====
            Dim fcdESD As IFeatureClassDescriptor = New FeatureClassDescriptor
            ' Rasterizes the same polygons using the ESD field as the cell value, so every cell of
            ' a polygon carries that polygon's depth value.
            fcdESD.CreateFromSelectionSet(reservoirSel, Nothing, ESD.Name)
            Dim ESDRasterName As String = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName)
            messages.AddMessage("Creating emergency spillway depth raster from " & reservoirPondTag & " polygons")
            Dim ESDGeo As IGeoDataset = convertOp.ToRasterDataset(CType(fcdESD, IGeoDataset), "GRID", rasterEnv.OutWorkspace, ESDRasterName).CreateDefaultRaster

            ' ============ PSD determination and add PSD value to reservoirPonds feature class ====
            Dim fcdPSD As IFeatureClassDescriptor = New FeatureClassDescriptor
            fcdPSD.CreateFromSelectionSet(reservoirSel, Nothing, PSD.Name)
            Dim PSDRasterName As String = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName)
            messages.AddMessage("Creating principal splillway depth raster from " & reservoirPondTag & " polygons")
            Dim PSDGeo As IGeoDataset = convertOp.ToRasterDataset(CType(fcdPSD, IGeoDataset), "GRID", rasterEnv.OutWorkspace, PSDRasterName).CreateDefaultRaster


            Dim demMapAlgebra As IMathOp = New RasterMathOps
            ' Each cell becomes DEM minus the polygon's value; for example, DEM 98 and ESD 100
            ' give -2. Cells outside every polygon are NoData.
            Dim ESDDepthGeo As IGeoDataset = demMapAlgebra.Minus(geoDS, ESDGeo)
            Dim PSDDepthGeo As IGeoDataset = demMapAlgebra.Minus(geoDS, PSDGeo)

            'The following extracts any DEM values greater than zero. It mimics
            'the exctract by values zero tool with value greater operator.
            Dim rmo As IRasterMakerOp = New RasterMakerOp
            ' A constant zero raster is the right-hand side of the comparisons below.
            Dim GC0DepthGeo As IGeoDataset = rmo.MakeConstant(0, True)

            Dim calculateOp As ILogicalOp = New RasterMathOps
            Dim conditionalOp As IConditionalOp = New RasterConditionalOp

            'ESD and PSD raster should contains null values where DEM is less than 0
            'This is important especially when raster based approach is used for dam volume computation.
            Dim ESDGTZDepthGeo As IGeoDataset = calculateOp.GreaterThan(ESDDepthGeo, GC0DepthGeo)
            Dim PSDGTZDepthGeo As IGeoDataset = calculateOp.GreaterThan(PSDDepthGeo, GC0DepthGeo)

            'Updated Extraction structure. ESD and PSD does not added new value where DEM is less than zero
            Dim ESDSetNullGeo As IGeoDataset = conditionalOp.SetNull(ESDGTZDepthGeo, ESDDepthGeo)
            ' SetNull makes a cell NoData wherever the comparison is true, that is, where DEM
            ' minus the value is positive, and keeps the difference elsewhere. With a value of
            ' 100, DEM 98 keeps -2, DEM 100 keeps 0 and DEM 101 becomes NoData.
            Dim PSDSetNullGeo As IGeoDataset = conditionalOp.SetNull(PSDGTZDepthGeo, PSDDepthGeo)

            ' Zonal statistics per polygon zone: COUNT is the number of kept cells and SUM adds
            ' their zero or negative differences, which Math.Abs later turns positive.
            Dim userESDRaster As ITable = zonalOp.ZonalStatisticsAsTable(reservoirDS.CreateDefaultRaster, ESDSetNullGeo, True)
            Dim userPSDRaster As ITable = zonalOp.ZonalStatisticsAsTable(reservoirDS.CreateDefaultRaster, PSDSetNullGeo, True)
            Dim userESDFD As IDataset = userESDRaster
            Dim userPSDFD As IDataset = userPSDRaster

            Dim outFLayer As IGeoFeatureLayer = fLayer
            Dim outFLayer2 As IGeoFeatureLayer = sWshedFLayer
            ' Existing joins are removed first, so only the two statistics tables add columns to
            ' the polygon layer.
            GDBHelper.RemoveAllJoinsLayer(sWshedFLayer, exMessage)
            GDBHelper.RemoveAllJoinsLayer(fLayer, exMessage)
            ' Both tables are joined on polygon OID to VALUE. A polygon with no kept cells gets
            ' null joined values, which the loop below skips.
            GDBHelper.JoinTableToLayer(outFLayer, userESDRaster, rpFC.OIDFieldName, "VALUE", exMessage)
            GDBHelper.JoinTableToLayer(outFLayer, userPSDRaster, rpFC.OIDFieldName, "VALUE", exMessage)

            Dim displayTable As IDisplayTable = fLayer
            Dim ESDPSDTable As ITable = displayTable.DisplayTable
            ' Results are stored directly into the polygon input feature class inside an edit
            ' session.
            gpUtilities.SetupEditSession(rpFC)

            ' The joined layer's selection is searched, so each row carries the joined statistics
            ' columns; the feature to edit is fetched separately.
            displayTable.DisplaySelectionSet.Search(Nothing, False, updateFCursor)

            Dim rowESDPSDDraines As IRow = updateFCursor.NextRow()
            Dim counter As Long = 0
            ' Every 2500 stored features the edit session is closed and reopened, with a message
            ' pump and forced collection in between. For example, 6000 features cycle after 2500
            ' and 5000, and the final close comes after the loop.
            Const counterLimit As Long = 2500
            Dim totalCount As Long = displayTable.DisplaySelectionSet.Count

            If trackcancel Is Nothing = False Then
                progressor = CType(trackcancel, IStepProgressor)
            End If
            If progressor Is Nothing = False Then
                progressor.MinRange = 0
                progressor.MaxRange = totalCount
                progressor.StepValue = 1
                progressor.Message = "Computing " & reservoirPondTag & " characteristics"
                progressor.Position = 0
                progressor.Show()
            End If

            Dim convers2Z As Double
            ' The Z factor scales the depth sums into volume units. If it cannot be computed, a
            ' warning is added and 1 is used instead.
            convers2Z = GDBHelper.ReturnZUnitFactorGP(geoDS, messages, exMessage)
            If exMessage <> "" Then
                messages.AddMessage(exMessage)
                messages.AddWarning("Z factor computation did not succeed. Using a factor of 1 instead!")
                convers2Z = 1
            End If

            messages.AddMessage("Computing " & reservoirPondTag & " characteristics")

            Dim counterVal As Object

            While Not rowESDPSDDraines Is Nothing
                'Check for cancel
                If trackcancel Is Nothing = False Then
                    ' On cancel it releases the cursor, closes the edit session and removes the
                    ' joins before returning the cancel text.
                    If trackcancel.Continue = False Then
                        Marshal.ReleaseComObject(updateFCursor)
                        updateFCursor = Nothing
                        gpUtilities.CleanupEditSession(False)
                        GDBHelper.RemoveAllJoinsLayer(fLayer, exMessage)
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If

                ' The joined row is read only for its values; the actual feature is fetched by the
                ' same OID so it can be stored.
                feat = rpFC.GetFeature(rowESDPSDDraines.OID)
                ' Joined columns are qualified with the statistics table's browse name, so the
                ' lookup uses that name followed by ":COUNT" or ":SUM".
                counterVal = rowESDPSDDraines.Value(ESDPSDTable.FindField(userESDFD.BrowseName & ":COUNT"))
                ' Area is cell count times cell area. For example, 40 cells at cell size 10 give
                ' 40 × 100 = 4000.
                If IsDBNull(counterVal) = False Then feat.Value(ESA.index) = Math.Abs(counterVal * Math.Pow(demZ, 2))
                counterVal = rowESDPSDDraines.Value(ESDPSDTable.FindField(userESDFD.BrowseName & ":SUM"))
                ' Volume is the absolute sum of differences times cell area times the Z factor.
                ' For example, a sum of -120 at cell size 10 with factor 1 gives 12000.
                If IsDBNull(counterVal) = False Then feat.Value(EVOL.index) = Math.Abs(counterVal * Math.Pow(demZ, 2) * convers2Z)

                counterVal = rowESDPSDDraines.Value(ESDPSDTable.FindField(userPSDFD.BrowseName & ":COUNT"))
                If IsDBNull(counterVal) = False Then feat.Value(PSA.index) = Math.Abs(counterVal * Math.Pow(demZ, 2))
                counterVal = rowESDPSDDraines.Value(ESDPSDTable.FindField(userPSDFD.BrowseName & ":SUM"))
                If IsDBNull(counterVal) = False Then feat.Value(PVOL.index) = Math.Abs(counterVal * Math.Pow(demZ, 2) * convers2Z)
                feat.Store()

                'Update Progessbar
                If progressor Is Nothing = False Then progressor.Step()
                counter += 1
                If counter = counterLimit Then
                    gpUtilities.CleanupEditSession(False)
                    System.Windows.Forms.Application.DoEvents()
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                    gpUtilities.SetupEditSession(rpFC)
                    counter = 0
                End If
                rowESDPSDDraines = updateFCursor.NextRow
            End While

            ' The cursor is released before the edit session is closed.
            If updateFCursor Is Nothing = False Then
                Marshal.ReleaseComObject(updateFCursor)
                updateFCursor = Nothing
            End If

            gpUtilities.CleanupEditSession(False)
            GDBHelper.RemoveAllJoinsLayer(fLayer, exMessage)

            If progressor Is Nothing = False Then progressor.Hide()

            'Join Zonal Statistics table used to create subwatershed.shp to sWshedFlayer==================================
            GDBHelper.JoinTableToLayer(outFLayer2, rpSWTb, sWshedFC.OIDFieldName, "VALUE", exMessage)

            ' =================== Calculate rp watershed area and the fraction of rp area the total drainage area ===========

            Dim displayTable2 As IDisplayTable = sWshedFLayer
            Dim rpSWShedTable As ITable = displayTable2.DisplayTable
            gpUtilities.SetupEditSession(sWshedFC)

            totalCount = displayTable2.DisplaySelectionSet.Count
            ' With no subwatershed selection the whole joined table is searched, and the progress
            ' range comes from its row count.
            If totalCount = 0 Then
                fCursor = rpSWShedTable.Search(Nothing, False)
            Else
                displayTable2.DisplaySelectionSet.Search(Nothing, False, fCursor)
            End If
            Dim rowSWShed As IRow = fCursor.NextRow()

            counter = 0
            If totalCount = 0 Then totalCount = rpSWShedTable.RowCount(Nothing)

            If progressor Is Nothing = False Then
                progressor.MinRange = 0
                progressor.MaxRange = totalCount
                progressor.StepValue = 1
                progressor.Message = "Computing " & reservoirPondTag & " drainage area fraction..."
                progressor.Position = 0
                progressor.Show()
            End If

            messages.AddMessage("Computing " & reservoirPondTag & " drainage area fraction...")
            Dim pArea As IArea

            While Not rowSWShed Is Nothing
                'Check for cancel
                If trackcancel Is Nothing = False Then
                    If trackcancel.Continue = False Then
                        Marshal.ReleaseComObject(fCursor)
                        fCursor = Nothing
                        gpUtilities.CleanupEditSession(False)
                        GDBHelper.RemoveAllJoinsLayer(sWshedFLayer, exMessage)
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If
                feat = sWshedFC.GetFeature(rowSWShed.OID)
                ' ShapeCopy gives a separate geometry, so the area is read without holding the
                ' feature's own shape.
                pArea = CType(feat.ShapeCopy, IArea)

                counterVal = rowSWShed.Value(rpSWShedTable.FindField(rpSWTbFD.BrowseName & ":AREA"))
                ' A null AREA means nothing in that subwatershed drains to a polygon, and the
                ' field is left unchanged.
                If IsDBNull(counterVal) = False Then
                    If reservoirPondTag = "LakePond" Then
                        ' The fraction is drained area over subwatershed area; for example, 250000
                        ' over 1000000 gives 0.25. The tag "LakePond" writes PNDDAFRA and any
                        ' other tag writes RESDAFRA, so the two passes fill separate fields.
                        feat.Value(PNDDAFRA.index) = counterVal / pArea.Area
                    Else
                        feat.Value(RESDAFRA.index) = counterVal / pArea.Area
                    End If
                End If

                feat.Store()
                If progressor Is Nothing = False Then progressor.Step()

                counter += 1
                If counter = counterLimit Then
                    gpUtilities.CleanupEditSession(False)
                    System.Windows.Forms.Application.DoEvents()
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                    gpUtilities.SetupEditSession(sWshedFC)
                    counter = 0
                End If
                rowSWShed = fCursor.NextRow
            End While
            If fCursor Is Nothing = False Then
                Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If

            gpUtilities.CleanupEditSession(False)

            GDBHelper.RemoveAllJoinsLayer(sWshedFLayer, exMessage)
            If progressor Is Nothing = False Then progressor.Hide()

            ' With debugging on, the intermediate rasters are saved in the temporary folder under
            ' fixed names; the subwatershed and polygon zone rasters keep their temporary names.
            If debug > 0 Then
                ApHydro.RasterHelper.MakePermanentGrid(shedRasterDS.CreateDefaultRaster, tempWorkspace, shedRasterName, True, exMessage)
                ApHydro.RasterHelper.MakePermanentGrid(reservoirDS.CreateDefaultRaster, tempWorkspace, reservoirRasterName, True, exMessage)
                ApHydro.RasterHelper.MakePermanentGrid(ESDGeo, tempWorkspace, "esdGeo", True, exMessage)
                ApHydro.RasterHelper.MakePermanentGrid(PSDGeo, tempWorkspace, "psdGeo", True, exMessage)
                ApHydro.RasterHelper.MakePermanentGrid(ESDDepthGeo, tempWorkspace, "esdDepthGeo", True, exMessage)
                ApHydro.RasterHelper.MakePermanentGrid(PSDDepthGeo, tempWorkspace, "psdDepthGeo", True, exMessage)

                ApHydro.RasterHelper.MakePermanentGrid(ESDGTZDepthGeo, tempWorkspace, "esdGTZGeo", True, exMessage)
                ApHydro.RasterHelper.MakePermanentGrid(PSDGTZDepthGeo, tempWorkspace, "psdGTZGeo", True, exMessage)

                ApHydro.RasterHelper.MakePermanentGrid(ESDSetNullGeo, tempWorkspace, "esdSetNullGeo", True, exMessage)
                ApHydro.RasterHelper.MakePermanentGrid(PSDSetNullGeo, tempWorkspace, "psdSetNullGeo", True, exMessage)

            End If

            ' Execute ignores this return value and checks only exMessage.
            Return reservoirPondTag & " characteristics computed successfully!"
        Catch ex As Exception
            ' On an exception the edit session is closed with True, unlike the False used on the
            ' normal and cancel paths. The exception text is then both returned and placed in
            ' exMessage.
            gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Runs on every exit, including early returns, releasing any cursor still held.
            If tempFeatureCur Is Nothing = False Then
                Marshal.ReleaseComObject(tempFeatureCur)
                tempFeatureCur = Nothing
            End If

            If fCursor Is Nothing = False Then
                Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
            If updateFCursor Is Nothing = False Then
                Marshal.ReleaseComObject(updateFCursor)
                updateFCursor = Nothing
            End If
            If rpFDs Is Nothing = False Then
                ' Deletes the permanent drainage grid when its dataset allows deletion.
                If rpFDs.CanDelete Then
                    rpFDs.Delete()
                End If
            End If
        End Try
    End Function
End Class
