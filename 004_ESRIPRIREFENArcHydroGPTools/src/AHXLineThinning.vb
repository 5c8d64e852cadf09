' Defines a geoprocessing tool that thins the vertices of 3D cross-section polylines and writes a
' simplified feature class plus a companion table. ParameterInfo reads defaults from the
' ArcHydroTools.xml configuration and builds five parameters in a fixed order: input polylines,
' thinning method, threshold, output feature class and output table. While building them it fills
' cApLayers, whose Index values are those positions. Validate builds the parameters on its first
' call and runs UpdateParameters before the internal check. UpdateParameters swaps the threshold
' when the method changes and keeps the table name in step with the output name. Execute relies on
' the cApLayers and m_apProgMgr that ParameterInfo set on this same instance; it resolves them to
' datasets, runs ApConfigGPSS.XLineThinning and packs both outputs.
Option Strict Off
Imports System
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports System.Collections
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApHydro


Public Class AHXLineThinning
    Implements IGPFunction2
    ''' <summary>
    ''' Sentinel for m_outFCLast, so that the first UpdateParameters call only records the output
    ''' name and does not rename the table.
    ''' </summary>
    Const UNSETFCNAME As String = "OUTFCUNSET"
    ' function info
    Private m_metaDataFile As String = "ThinCrossSection_archydro.xml"  'for gp help
    ''' <summary>
    ''' Returned unchanged by HelpContext.
    ''' </summary>
    Dim m_helpContextID As Long = 60060604 'for gp help

    'variables for interal
    Private m_gpUtilities As IGPUtilities2      'gputility to be used extensively
    ''' <summary>
    ''' Parameter array used by Validate; ParameterInfo sets it on the first Validate, and after
    ''' that UpdateParameters replaces it with the live values.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Configuration manager, either bound to the current map or loaded from ArcHydroTools.xml in
    ''' ParameterInfo; Execute passes it on to resolve the layers.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Read only for AddOutputsToMap, which decides whether Execute adds the outputs to the map.
    ''' </summary>
    Dim m_geoProcessor As New GeoProcessor
    'local variables
    Private m_configNodeName As String

    'gp parameters

    Private Const k_FunctionName As String = "XLineThinning"

    ''' <summary>
    ''' Position of the method parameter in the array; ParameterInfo sets it to 1, and
    ''' UpdateParameters and Execute read paramvalues at this index.
    ''' </summary>
    Private m_thinningTypeIndex As Integer
    ''' <summary>
    ''' Position of the threshold parameter; ParameterInfo sets it to 2.
    ''' </summary>
    Private m_ThresholdIndex As Integer

    'end of gp parameters

    Private k_MaxNumberOfVertices As String = "MaxNumberOfVertices"
    ''' <summary>
    ''' Also used as the initial m_LastType, which UpdateParameters compares with the method
    ''' parameter's text to detect a change of method.
    ''' </summary>
    Private k_DeltaArea As String = "DeltaArea"
    Private k_FractionOfVertices As String = "FractionOfVertices"
    Dim m_LastType As String = k_MaxNumberOfVertices
    ''' <summary>
    ''' The "Last" values remember one threshold per method, so switching back to a method restores
    ''' the value last entered for it; the area value is used for any method other than the two
    ''' vertex methods.
    ''' </summary>
    Dim m_AreaImpactThdLast As Double = 0.0000003
    ''' <summary>
    ''' A negative value means "not yet loaded"; ParameterInfo then reads it from the configuration.
    ''' </summary>
    Dim m_MaxPointsLast As Double = -500
    ''' <summary>
    ''' A negative value means "not yet loaded", as for m_MaxPointsLast.
    ''' </summary>
    Dim m_FrcOfPointsLast As Double = -0.3
    ''' <summary>
    ''' Passed to XLineThinning; ParameterInfo reloads it from the configuration and keeps it in the
    ''' range 0 to 20.
    ''' </summary>
    Dim m_PeakSurroundingPoints As Integer = -2
    ''' <summary>
    ''' Passed to XLineThinning; ParameterInfo reloads it from the configuration, falling back to 1.
    ''' </summary>
    Dim m_HPeaksChecking As Integer = 1
    Dim m_outFCLast As String = UNSETFCNAME
    ''' <summary>
    ''' Scratch text: the debug setting in Execute and the exception text in UpdateParameters.
    ''' </summary>
    Private ss As String
    ''' <summary>
    ''' Layer definitions keyed by tag name, with Index equal to the parameter position (input 0,
    ''' output feature class 3, table 4); both Execute and UpdateParameters look entries up here.
    ''' </summary>
    Private cApLayers As ApLayers
    ''' <summary>
    ''' Shared counter; ParameterInfo fills the method domain with it, and Execute reuses it for the
    ''' numeric thinning method.
    ''' </summary>
    Private i As Integer
#Region "IGeoProcessingFunction Implementations"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must match the name passed to the factory in FullName.
            Return "ThinCrossSection"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Thin Cross-Section" 'this one shows in the ArcToolbox
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Asks the tool's own function factory for its name object; any failure yields Nothing
            ' rather than an exception.
            Try 'try function name for arcgis 10
                Dim pName As IName
                Dim pFactory As IGPFunctionFactory
                pFactory = New AHGPFunctionFactory
                pName = CType(pFactory.GetFunctionName("ThinCrossSection"), IName)
                Return pName
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public Function GetRenderer(ByVal gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                ' If no manager bound to the current map is returned, the XML from the application
                ' folder is loaded instead, and LoadXml supplies the config node name; otherwise
                ' the project name is taken from the map.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                'm_apProgMgr = Nothing => using Map data, Nothing =>using program data
                If m_apProgMgr Is Nothing Then 'load XML file, set the last nodename
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pGPParameters As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim pFDuration, pMaxDuration, pFraction As IGPParameterEdit3
                Dim sDefault As String

                ' Loaded only once, while the field is still negative. Text that fails to parse
                ' gives 0.3, and a value outside 0 to just below 1 gives 0.35; for example "1.2"
                ' parses but is at least 1, so it becomes 0.35.
                If m_FrcOfPointsLast < 0 Then
                    sDefault = m_apProgMgr.GetFunctionParam(m_configNodeName, k_FunctionName, "FractionOfVertices", "", "")
                    If Not Double.TryParse(sDefault, m_FrcOfPointsLast) Then m_FrcOfPointsLast = 0.3
                    If m_FrcOfPointsLast < 0 Or m_FrcOfPointsLast >= 1 Then m_FrcOfPointsLast = 0.35
                End If

                ' Same pattern for the vertex count: "750" gives 750, unparsable text gives 500,
                ' and a negative value gives 500.
                If m_MaxPointsLast < 0 Then
                    sDefault = m_apProgMgr.GetFunctionParam(m_configNodeName, k_FunctionName, k_MaxNumberOfVertices, "", "")
                    If Not Integer.TryParse(sDefault, m_MaxPointsLast) Then m_MaxPointsLast = 500
                    If m_MaxPointsLast < 0 Then m_MaxPointsLast = 500
                End If


                ' Allowed range is 0 to 20; unparsable text gives 3 and an out-of-range value
                ' gives 4, so "25" becomes 4.
                If m_PeakSurroundingPoints < 0 Then
                    sDefault = m_apProgMgr.GetFunctionParam(m_configNodeName, k_FunctionName, "PeakSurroundingPoints", "", "")
                    If Not Integer.TryParse(sDefault, m_PeakSurroundingPoints) Then m_PeakSurroundingPoints = 3
                    If m_PeakSurroundingPoints < 0 OrElse m_PeakSurroundingPoints > 20 Then m_PeakSurroundingPoints = 4
                End If
                ' Read again on every ParameterInfo call, so the configured value takes effect
                ' even after the first load.
                sDefault = m_apProgMgr.GetFunctionParam(m_configNodeName, k_FunctionName, "PeakSurroundingPoints", "", "")
                If Not Integer.TryParse(sDefault, m_PeakSurroundingPoints) Then m_PeakSurroundingPoints = 3
                If m_PeakSurroundingPoints < 0 OrElse m_PeakSurroundingPoints > 20 Then m_PeakSurroundingPoints = 4

                ' No range check here; unparsable text gives 1.
                sDefault = m_apProgMgr.GetFunctionParam(m_configNodeName, k_FunctionName, "HPeaksChecking", "", "")
                If Not Integer.TryParse(sDefault, m_HPeaksChecking) Then m_HPeaksChecking = 1


                pFDuration = New GPParameterClass
                pMaxDuration = New GPParameterClass

                Dim pfldDeltaArea As ApField
                Dim plyrXLineCrossSection As ApLayer
                Dim sDefGDB As String
                cApLayers = New ApLayers

                sDefGDB = m_apProgMgr.GetVectorLocation(m_configNodeName, "")
                ' Looks up the configured layer for the XLine3D tag. If none is configured, a
                ' cross-section definition with an integer HYDROID field is built. Either way it
                ' is then forced to be an input polyline with Z at parameter index 0.
                plyrXLineCrossSection = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, ApGLOBALS.ApLayerNames.XLine3D, sDefGDB, True, ApLayer.ApLayerType.apltNotDefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApDontCare, ApLayer.ApHas.ApDontCare, Nothing)

                If plyrXLineCrossSection Is Nothing Then
                    plyrXLineCrossSection = New ApLayer
                    plyrXLineCrossSection.TagName = ApGLOBALS.ApLayerNames.XLine3D
                    plyrXLineCrossSection.LayerType = ApLayer.ApLayerType.apltCrossSection
                    plyrXLineCrossSection.ForInput = True

                    pfldDeltaArea = New ApField
                    pfldDeltaArea.TagName = "HYDROID"
                    pfldDeltaArea.FieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    plyrXLineCrossSection.Fields.Add(pfldDeltaArea, pfldDeltaArea.TagName)
                End If
                plyrXLineCrossSection.ForInput = True
                plyrXLineCrossSection.ShapeType = esriGeometryType.esriGeometryPolyline
                plyrXLineCrossSection.HasZ = ApLayer.ApHas.ApHasTrue
                ' Execute reads paramvalues at this index to find the input dataset.
                plyrXLineCrossSection.Index = 0
                cApLayers.Add(plyrXLineCrossSection, plyrXLineCrossSection.TagName)


                '----------Inputs ---------------


                'Polyline-----Cross-section
                pFDuration = ApConfigGP.GetGPParameterFromApLayer("", plyrXLineCrossSection, "in_xline_fc", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pGPParameters.Add(pFDuration)

                Dim aryAHLineThinningType As System.Array = Nothing
                Dim aryAHLineThinningValues As System.Array = Nothing
                ' Fills one array with the names of LineThinningType and the other with its
                ' values; the names become the choices of the method parameter.
                ApConfig.EnumsGet(GetType(ApConfig.LineThinningType), aryAHLineThinningType, aryAHLineThinningValues)

                Dim domainLineThinningMethod As String() = New String(aryAHLineThinningType.Length) {}
                domainLineThinningMethod = aryAHLineThinningType
                i = 0

                ' Copies each enum name into the domain array, reusing the shared counter i.
                For Each sDefault In aryAHLineThinningType
                    domainLineThinningMethod(i) = sDefault
                    i = i + 1
                Next
                ' The default choice is the second enum name, at index 1.
                Dim pThinningMethod As IGPParameterEdit = ApConfigGP.GetGPParameterStringDomain( _
                 ApConfigGP.ReturnStringDomain(domainLineThinningMethod), domainLineThinningMethod(1), _
                  "thinningType", "Thinning Method", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)

                pGPParameters.Add(pThinningMethod)
                ' Must match the position of the Add call above: input is 0, method is 1.
                m_thinningTypeIndex = 1


                ' One threshold serves both methods: it is read as a vertex count or as a fraction
                ' depending on the method, and UpdateParameters swaps its value when the method
                ' changes.
                pMaxDuration = ApConfigGP.GetGPParameterDouble(0.3, 0.0, "Threshold", "Max Number/Fraction of Vertices", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, -999, True, 0)
                pGPParameters.Add(pMaxDuration)
                m_ThresholdIndex = 2  'starting index of array

                ''-----------Outputs--------------
                '*************************out_XLineSimplified********************
                Dim plyrOutXLine As ApLayer
                Dim pfld As ApField
                sDefGDB = m_apProgMgr.GetVectorLocation(m_configNodeName, "")
                ' The output feature class sits at index 3, after the three inputs; a missing
                ' configuration gets a definition with HYDROID and FEATUREID integer fields.
                plyrOutXLine = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, ApGLOBALS.ApLayerNames.XLine3DSimplified, sDefGDB, True, ApLayer.ApLayerType.apltNotDefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApDontCare, ApLayer.ApHas.ApDontCare, Nothing)

                If plyrOutXLine Is Nothing Then
                    plyrOutXLine = New ApLayer
                    plyrOutXLine.TagName = ApGLOBALS.ApLayerNames.XLine3DSimplified
                    plyrOutXLine.LayerType = ApLayer.ApLayerType.apltCrossSection
                    plyrOutXLine.ForInput = False

                    'add hydro id field
                    pfld = New ApField
                    pfld.TagName = "HYDROID"
                    pfld.FieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    plyrOutXLine.Fields.Add(pfld, pfld.TagName)

                    'add feature id field
                    pfld = New ApField
                    pfld.TagName = "FEATUREID"
                    pfld.FieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    plyrOutXLine.Fields.Add(pfld, pfld.TagName)


                End If
                plyrOutXLine.ForInput = False
                plyrOutXLine.ShapeType = esriGeometryType.esriGeometryPolyline
                plyrOutXLine.HasZ = ApLayer.ApHas.ApHasTrue
                plyrOutXLine.Index = 3
                plyrOutXLine.CanCreate = ApLayer.ApLayerCreation.ApCanCreateAndUpdate
                ' The feature class name is captured before the variable is reused, so the table
                ' can be named after it; for example "Foo" gives a table named "Foo_TBL".
                Dim sFCName As String = plyrOutXLine.Name
                cApLayers.Add(plyrOutXLine, plyrOutXLine.TagName)

                pFraction = ApConfigGP.GetGPParameterFromApLayer(sDefGDB, plyrOutXLine, "out_XLineSimplified", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pGPParameters.Add(pFraction)

                '*************************out_XLineTable********************

                plyrOutXLine = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, ApGLOBALS.ApLayerNames.XLineTBL, sDefGDB, True, ApLayer.ApLayerType.apltNotDefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApDontCare, ApLayer.ApHas.ApDontCare, Nothing)
                If plyrOutXLine Is Nothing Then
                    plyrOutXLine = New ApLayer
                    plyrOutXLine.TagName = ApGLOBALS.ApLayerNames.XLineTBL
                    plyrOutXLine.LayerType = ApLayer.ApLayerType.apltXSectionTable
                    plyrOutXLine.ForInput = False

                    'add hydro id field
                    pfld = New ApField
                    pfld.TagName = "HYDROID"
                    pfld.FieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    pfld.MustExist = 3
                    plyrOutXLine.Fields.Add(pfld, pfld.TagName)

                    'add feature id field
                    pfld = New ApField
                    pfld.TagName = "FEATUREID"
                    pfld.FieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    pfld.MustExist = 3
                    plyrOutXLine.Fields.Add(pfld, pfld.TagName)

                    'add included field
                    pfld = New ApField
                    pfld.TagName = "INCLUDED"
                    pfld.FieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    pfld.MustExist = 3
                    plyrOutXLine.Fields.Add(pfld, pfld.TagName)

                    pfld = New ApField
                    pfld.TagName = "HYDROID"
                    pfld.FieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    pfld.MustExist = 3
                    plyrOutXLine.Fields.Add(pfld, pfld.TagName)

                End If

                ' The _TBL name overrides whatever name the configuration gave the table.
                plyrOutXLine.Name = sFCName & "_TBL"
                plyrOutXLine.AliasName = sFCName & "_TBL"
                plyrOutXLine.ForInput = False
                plyrOutXLine.Index = 4
                plyrOutXLine.LayerType = ApLayer.ApLayerType.apltXSectionTable
                plyrOutXLine.CanCreate = ApLayer.ApLayerCreation.ApCanCreateAndUpdate
                cApLayers.Add(plyrOutXLine, plyrOutXLine.TagName)

                pFraction = ApConfigGP.GetGPParameterFromApLayer(sDefGDB, plyrOutXLine, "out_XLineTBL", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pGPParameters.Add(pFraction)

                ' Returns five parameters in the order input, method, threshold, output feature
                ' class, output table; every Index used elsewhere depends on this order.
                Return pGPParameters

            Catch ex As Exception
                ' Any failure is logged and Nothing is returned instead of a parameter array.
                ApConfig.Write2Log("AHXLineThinning.ParameterInfo -226," & ex.ToString, False, -1, True, "", Nothing)
                Return Nothing
            End Try
        End Get
    End Property


    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' The first Validate call builds the definitions, which also fills cApLayers and loads
            ' the configuration.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            If updateValues Then
                ' Runs before InternalValidate, so a threshold swapped or clamped here is what
                ' gets validated.
                UpdateParameters(paramvalues, envMgr)
            End If
            Dim pMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' Runs after InternalValidate, on the messages it produced.
            UpdateMessages(paramvalues, envMgr, pMessages)
            Validate = pMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' An exception becomes a single error message rather than propagating.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
        '*****function parameters***
        Dim bOverwriteCurrentValue As Boolean
        Dim sConfigKeyword As String
        Dim ht As Hashtable = Nothing
        Dim gpParam As IGPParameter
        Dim pGPVal, vGPval As IGPValue
        Dim pApPol As ApLayer
        Dim pFC As IFeatureClass
        Dim pGeoDS As IGeoDataset
        Dim pSpatialReference As ISpatialReference = Nothing
        Dim pApLayers As ApLayers
        Dim sErrMsg As String
        Dim sMessages As String
        Try
            '------------------------
            '1, get input/output parameters
            '-------------------------
            ht = New Hashtable
            ' Unpacks each layer parameter by its Index and stores it under its tag name for the
            ' resolution step below. The input layer must be a feature class with Z, otherwise the
            ' run stops with error -2735. Its spatial reference is kept for the outputs.
            For Each pApPol In cApLayers.Values
                gpParam = paramvalues.Element(pApPol.Index)
                pGPVal = m_gpUtilities.UnpackGPValue(gpParam)
                ht.Add(pApPol.TagName, pGPVal)
                ' Bit 2 of the debug level echoes each parameter's position, name and value.
                If (ApConfig.AppDebugLevel And 2) = 2 Then
                    message.AddMessage(pApPol.Index & ". " & pApPol.Name & ", " & pGPVal.GetAsText)
                End If
                If pApPol.ForInput Then
                    m_gpUtilities.DecodeFeatureLayer(pGPVal, pFC, Nothing)
                    pGeoDS = pFC
                    'check if input fc has Z
                    If ApConfig.FCHasZ(pFC, False) = False Then
                        message.AddError(-2735, "Z-value is required. " & pFC.AliasName & " does not have Z-value")
                        Exit Sub
                    End If
                    pSpatialReference = pGeoDS.SpatialReference
                End If
                ' Makes the output definition request a polyline with Z before
                ' GetApLayersByGPValueCollection resolves it.
                If pApPol.TagName = ApGLOBALS.ApLayerNames.XLine3DSimplified Then
                    pApPol.ShapeType = esriGeometryType.esriGeometryPolyline
                    pApPol.HasZ = ApLayer.ApHas.ApHasTrue
                End If
            Next
            ' Resolves the GP values into usable layers using the input's spatial reference; any
            ' error text aborts the run.
            pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, _
                m_ahProjName, cApLayers, ht, sErrMsg, pSpatialReference, "", False)
            If sErrMsg <> "" Then
                message.AddError(2, sErrMsg)
                Exit Sub
            End If
            'get params
            gpParam = paramvalues.Element(m_thinningTypeIndex)
            pGPVal = m_gpUtilities.UnpackGPValue(gpParam)
            ' The threshold comes from paramvalues, the values this run was given.
            Dim threshParam As IGPParameter = paramvalues.Element(m_ThresholdIndex)
            Dim GpVal As IGPValue = m_gpUtilities.UnpackGPValue(threshParam)
            Dim sType As String = pGPVal.GetAsText
            ' Converts the threshold text with CType, so non-numeric text throws and ends in the
            ' -422 error.
            Dim dbValue As Double = CType(GpVal.GetAsText, Double)
            ' Turns the method text back into its enum value.
            i = ApConfig.EnumGetValue(GetType(ApConfig.LineThinningType), sType)
            Dim AppDebugLevel As Integer
            ' A ProgDebug value that parses overrides the global debug level; otherwise the global
            ' level is used unchanged.
            ss = ApConfigWork.pApProgMgr.GetProgramParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "ProgDebug", "")
            If Not Integer.TryParse(ss, AppDebugLevel) Then
                AppDebugLevel = ApConfig.AppDebugLevel
            Else
                ApConfig.AppDebugLevel = AppDebugLevel
            End If
            ' Only enum values 0 and 1 run the thinning; any other method only produces a warning.
            If i <> 1 AndAlso i <> 0 Then
                message.AddWarning("Thinning by area_impact_threshold is to be implemented.")
            Else
                ' Receives the resolved layers, the method value, the threshold and the two peak
                ' settings loaded in ParameterInfo.
                ApConfigGPSS.XLineThinning(pApLayers, i, dbValue, trackcancel, message, sErrMsg, AppDebugLevel, m_PeakSurroundingPoints, m_HPeaksChecking)
            End If

            If Not bOverwriteCurrentValue AndAlso sConfigKeyword <> "" Then
                'config file is NOT over writen by usre defined parameters
                message.AddMessage(sConfigKeyword)
            End If


            'set output parameters

            pApPol = pApLayers.GetApLayerByTagName(ApGLOBALS.ApLayerNames.XLine3DSimplified)
            ' Re-creates the output value from the resolved layer's full path so the tool reports
            ' the dataset actually written; it is added to the map only when both the utilities
            ' and the geoprocessor allow it.
            gpParam = paramvalues.Element(pApPol.Index)
            Dim pXsectionTblVal As IGPValue = m_gpUtilities.CreateParameterValue(pApPol.FullDataPathFC, New GPFeatureLayerTypeClass, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
            m_gpUtilities.PackGPValue(pXsectionTblVal, gpParam)
            If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                m_gpUtilities.AddToMap(pXsectionTblVal, pApPol.Name, False, Nothing)
            End If
            'output table parameter
            pApPol = pApLayers.GetApLayerByTagName(ApGLOBALS.ApLayerNames.XLineTBL)
            gpParam = paramvalues.Element(pApPol.Index)
            ' The table is packed as a table view instead of a feature layer.
            Dim pXsectionlayerVal As IGPValue = m_gpUtilities.CreateParameterValue(pApPol.FullDataPathFC, New GPTableViewTypeClass, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
            m_gpUtilities.PackGPValue(pXsectionlayerVal, gpParam)
            If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                m_gpUtilities.AddToMap(pXsectionlayerVal, pApPol.Name, False, Nothing)
            End If


        Catch ex As Exception
            message.AddError(-422, "AHXLineThinning: " & ex.ToString)
        Finally
            ' Releases the spatial reference's COM object and forces a collection so finalizers
            ' release the remaining COM wrappers, including after an error.
            If pSpatialReference IsNot Nothing Then
                Marshal.ReleaseComObject(pSpatialReference)
                pSpatialReference = Nothing
            End If
            GC.Collect()
            GC.WaitForPendingFinalizers()

        End Try

    End Sub

#End Region

#Region "IGPFunction Members"

    ''' <summary>
    ''' These private members are not bound to any interface; only IGPFunction_ParameterInfo returns
    ''' a value, by delegating to ParameterInfo.
    ''' </summary>
    Private ReadOnly Property IGPFunction_DialogCLSID() As UID
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
    End Sub

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
    End Function

    Private ReadOnly Property IGPFunction_HelpContext() As Integer
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean
    End Function

    Private ReadOnly Property IGPFunction_MetadataFile() As String
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return Me.ParameterInfo
        End Get

    End Property

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Adds nothing, so callers see the messages exactly as InternalValidate produced them.
            If Messages.IsError Then
                'update warnings
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Keeps the threshold consistent with the method. m_LastType starts as "MaxNumberOfVertices".
    ''' If the method text differs from it, the threshold is replaced by that method's remembered
    ''' value: choosing FractionOfVertices loads m_FrcOfPointsLast, such as 0.35. If the method is
    ''' unchanged, the user's threshold is clamped and remembered for that method.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Dim gpParam As IGPParameter
        Dim gpVal As IGPValue
        Dim StrMaxVal As String
        Dim ParamMaxVal As IGPParameter
        Dim gpMaxVal As IGPValue
        Dim ThinningType As Integer
        Dim bApplyDefault As Boolean = True
        Try

            ' From here on, Validate checks against these live values.
            m_parameters = paramvalues
            gpParam = paramvalues.Element(m_thinningTypeIndex)
            gpVal = m_gpUtilities.UnpackGPValue(gpParam)
            ParamMaxVal = m_parameters.Element(m_ThresholdIndex)
            gpMaxVal = m_gpUtilities.UnpackGPValue(ParamMaxVal)

            StrMaxVal = gpVal.GetAsText
            If m_LastType <> StrMaxVal Then
                'type has changed
                bApplyDefault = True
                ' An empty method still updates m_LastType but leaves the threshold as it is.
                If Not gpVal.IsEmpty Then
                    ThinningType = ApConfig.EnumGetValue(GetType(ApConfig.LineThinningType), StrMaxVal)
                    If ThinningType = ApConfig.LineThinningType.MaxNumberOfVertices Then
                        gpMaxVal.SetAsText(m_MaxPointsLast)
                        m_gpUtilities.PackGPValue(gpMaxVal, ParamMaxVal)
                    ElseIf ThinningType = ApConfig.LineThinningType.FractionOfVertices Then
                        gpMaxVal.SetAsText(m_FrcOfPointsLast)
                        m_gpUtilities.PackGPValue(gpMaxVal, ParamMaxVal)
                    Else
                        gpMaxVal.SetAsText(m_AreaImpactThdLast)
                        m_gpUtilities.PackGPValue(gpMaxVal, ParamMaxVal)
                    End If

                End If
                m_LastType = StrMaxVal

            Else
                bApplyDefault = False
            End If
            If Not bApplyDefault Then
                'not change type
                If Not gpMaxVal.IsEmpty Then
                    ThinningType = ApConfig.EnumGetValue(GetType(ApConfig.LineThinningType), StrMaxVal)
                    If ThinningType = ApConfig.LineThinningType.MaxNumberOfVertices Then
                        ' A count below 1 is reset to 100; for example 0.5 becomes 100, while 250
                        ' is kept and remembered.
                        If CType(gpMaxVal.GetAsText, Double) < 1 Then gpMaxVal.SetAsText(100)
                        m_MaxPointsLast = gpMaxVal.GetAsText
                    ElseIf ThinningType = ApConfig.LineThinningType.FractionOfVertices Then
                        ' A fraction of 1 or more is reset to 0.35; for example 1.5 becomes 0.35.
                        If CType(gpMaxVal.GetAsText, Double) >= 1 Then gpMaxVal.SetAsText(0.35)
                        m_FrcOfPointsLast = gpMaxVal.GetAsText
                    Else
                        m_AreaImpactThdLast = gpMaxVal.GetAsText
                    End If

                End If
            End If

            'when the output feature class name changes, update its corresponding table name
            Dim plyr As ApLayer
            Dim vLyr As ApLayer
            ' The table name follows the output feature class. When the output path changes, its
            ' last segment plus "_TBL" is placed under the table layer's target location; for
            ' example a path ending in "\Foo" gives "Foo_TBL". The layer's Name and AliasName are
            ' updated to match.
            plyr = cApLayers.GetApLayerByTagName(ApGLOBALS.ApLayerNames.XLine3DSimplified)
            vLyr = cApLayers.GetApLayerByTagName(ApGLOBALS.ApLayerNames.XLineTBL)
            gpParam = paramvalues.Element(plyr.Index)
            Dim sOutFN As String = m_gpUtilities.UnpackGPValue(gpParam).GetAsText
            ' The first name seen is only recorded, so the table keeps the name ParameterInfo gave
            ' it.
            If m_outFCLast = UNSETFCNAME Then
                m_outFCLast = sOutFN
            End If
            If m_outFCLast <> sOutFN Then
                m_outFCLast = sOutFN
                'need to update ApGPValue
                sOutFN = IO.Path.GetFileName(sOutFN)
                Dim sTableName As String = sOutFN & "_TBL"
                Dim gvTable As IGPParameter = paramvalues.Element(vLyr.Index)
                Dim gpVTable As IGPValue = m_gpUtilities.UnpackGPValue(gvTable)
                gpVTable.SetAsText(vLyr.TargetLocation & sTableName)
                m_gpUtilities.PackGPValue(gpVTable, gvTable)
                vLyr.Name = sTableName
                vLyr.AliasName = sTableName
            End If

        Catch ex As Exception
            ' Exceptions are swallowed into ss, and any values already packed stay as they are.
            ss = ex.ToString
        Finally
        End Try

    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        ' Delegates to Validate.
        Validate1 = Validate(paramvalues, updateValues, envMgr)
    End Function



#End Region
End Class
