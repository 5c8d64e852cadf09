' Publishes the Arc Hydro "store area outlets by drainage point proximity" operation as a
' geoprocessing tool. ParameterInfo builds five parameters from the Arc Hydro configuration: area,
' hydro junction and drainage point inputs, a search tolerance, and a derived output area. It
' records each parameter's position in the index fields, which later calls read. Validate caches
' that list, lets UpdateParameters shape the output from the chosen area input, and then runs the
' framework's internal validation. Execute fills bad layer inputs with configured defaults and
' builds layer and field definitions for ArcHydroOp. It then writes the resulting feature class
' path back into both the area and output parameters.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports System.Reflection


Public Class AHStoreAreaOutletsbyDrainagePoint
    Implements IGPFunction2
    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Dim m_metaDataFile As String = "StoreAreaOutletsbyDrainagePoint_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext, which narrows it to Integer; this value fits in that range.
    ''' </summary>
    Dim m_helpContextID As Long = 60020008

    '' IGPFunction
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter list used as the reference in every InternalValidate call. Validate first fills it
    ''' from ParameterInfo, and UpdateParameters later overwrites it with the current parameter
    ''' values.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Full path of ArcHydroTools.xml under ApConfig.AppPath, set only when no program manager
    ''' could be taken from the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when the program manager comes from the map; otherwise it keeps whatever value it
    ''' already had and is passed as is to the GetApLayer calls.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Re-resolved at the start of both ParameterInfo and Execute, from the map if possible, else
    ''' from the XML file.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed into GetProgMgrInMap, and replaced by the node name LoadXml returns when the
    ''' configuration has to be loaded from file.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' The five index fields hold parameter positions set by ParameterInfo: area 0, hydro junction
    ''' 1, drainage point 2, search tolerance 3, output area 4. Until ParameterInfo runs, all five
    ''' are 0.
    ''' </summary>
    Private m_areaIndex As Integer
    Private m_outputAreaIndex As Integer
    Private m_drainagePointIndex As Integer
    Private m_hydroJunctionIndex As Integer
    Private m_searchToleranceIndex As Integer

#Region "COM GUIDs"
    ''' <summary>
    ''' COM identities for this class, its interface and its events.
    ''' </summary>
    Public Const ClassId As String = "e5a25fe4-588b-4e1e-9fbf-13d31b2948d4"
    Public Const InterfaceId As String = "b3c6dc4b-316f-4584-9995-5927d3501e1c"
    Public Const EventsId As String = "aea990fa-eebc-4749-8df1-bae035e4dfae"
#End Region

    ''' <summary>
    ''' Only the geoprocessor is created here; m_gpUtilities is created lazily in ParameterInfo,
    ''' which must run before Validate or Execute can use it.
    ''' </summary>
    Public Sub New()
        m_geoProcessor = New Geoprocessing.GeoProcessorClass
    End Sub

#Region "IGPFunction2 Members"

    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "StoreAreaOutletsbyDrainagePoint"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Store Area Outlets by Drainage Point Proximity"
        End Get
    End Property

    ''' <summary>
    ''' Asks the Arc Hydro function factory for the function name under the same string that Name
    ''' returns.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim FunFact As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(FunFact.GetFunctionName("StoreAreaOutletsbyDrainagePoint"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer

        Return Nothing

    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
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

    ''' <summary>
    ''' Returning Nothing leaves the tool to the framework's standard dialog.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter array in a fixed order and stores each position in an index field right
    ''' after adding it. Any reordering must keep the index fields and the array in step. On an
    ''' exception the error is logged and the property returns Nothing. The forced collection in
    ''' Finally runs on every call, whether it succeeded or failed.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                ' Created once and kept; Validate and Execute call it without checking for
                ' Nothing.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities

                '' build program manager here - m_apProgMgr is the progworkmgr in Map

                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' Falls back to loading the configuration from file when the map has no program
                ' manager. LoadXml's result becomes the node name used by every later GetApLayer
                ' lookup.
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else        'If util and config got set then it loaded from map. Then Get AH Project name from Map
                    ' The project name is read from the map element, so layer lookups resolve
                    ' against the project held in the current map.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim [paramArray] As IArray = New ArrayClass
                Dim inAreaParam As IGPParameterEdit3 = New GPParameter
                Dim outputAreaParam As IGPParameterEdit3 = New GPParameter
                Dim inHydroJunctionParam As IGPParameterEdit3
                Dim inDrainagePointParam As IGPParameterEdit3
                Dim searchToleranceParam As IGPParameterEdit3

                '' Workspace Param
                Dim apLayer1 As ApLayer
                Dim configName As String
                ' The configured Area layer supplies the default value shown for the first
                ' parameter. configName is passed along but not read afterwards in this property.
                apLayer1 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                          m_ahProjName, "Area", configName, True, ApLayer.ApLayerType.GNAT)
                inAreaParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer1, "in_area_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                [paramArray].Add(inAreaParam)
                ' Recorded immediately after Add, so the index equals the element's position in
                ' paramArray.
                m_areaIndex = 0

                '' Workspace Param
                apLayer1 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                      m_ahProjName, "HydroJunction", configName, True, ApLayer.ApLayerType.GNAT)
                inHydroJunctionParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer1, "in_hydrojunction_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                [paramArray].Add(inHydroJunctionParam)
                m_hydroJunctionIndex = 1

                '' Drainage Point Workspace Param
                apLayer1 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                             m_ahProjName, "DrainagePoint", configName, True, ApLayer.ApLayerType.GNAT)
                inDrainagePointParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer1, "in_drainagepoint_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                [paramArray].Add(inDrainagePointParam)
                m_drainagePointIndex = 2

                '' Search Tolerance param
                searchToleranceParam = ApConfigGP.GetGPParameterLinearUnit(esriUnits.esriUnknownUnits, _
                                    0, "search_tolerance", "Search Tolerance", _
                                     esriGPParameterDirection.esriGPParameterDirectionInput, _
                                     esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(searchToleranceParam)
                ' Ties the linear-unit parameter to the area input, so the framework relates the
                ' tolerance to that dataset.
                searchToleranceParam.AddDependency("in_area_features")
                m_searchToleranceIndex = 3

                '' Output Param
                outputAreaParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_area_features", "Output Area Feature Class")
                [paramArray].Add(outputAreaParam)
                m_outputAreaIndex = 4

                Return [paramArray]
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get

    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try

            ' ParameterInfo is built only on the first call. If it failed and returned Nothing, it
            ' is rebuilt on the next call.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo

            If updateValues Then
                ' UpdateParameters replaces m_parameters with paramvalues. After an updating call,
                ' InternalValidate therefore works from the current values rather than the freshly
                ' built list.
                UpdateParameters(paramvalues, envMgr)
            End If


            ' Produces one message per parameter, in the same order as the index fields, which
            ' Execute relies on.
            Dim outError As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, outError)

            Return outError
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Any failure still returns a message list to the framework, holding one error with
            ' code 2 and the exception text.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Validates the inputs and substitutes configured defaults for broken layer inputs,
    ''' revalidating once. It stops with an error per input that is still broken. It then reads the
    ''' tolerance and calls the ArcHydroOp routine, and finally copies the result path into the area
    ''' and output parameters.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            ' Validation without updating values; only the per-parameter error state is used
            ' below.
            Dim inMessage As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim paramError As Boolean
            ' paramError here means a revalidation is needed, not that the tool must stop.
            If (inMessage.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                paramError = True
            End If

            '' program manager initialization and Ah project name get - essential to set workspace 
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else        'If util and config got set then it loaded from map. Then Get AH Project name from Map
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            '' Get Input Variables
            If inMessage.GetMessage(m_areaIndex).IsError Then
                Dim inParameter As IGPParameter
                inParameter = paramvalues.Element(m_areaIndex)
                m_gpUtilities.UnpackGPValue(inParameter)
                Dim inValue As IGPValue
                Dim configName As String
                Dim apLayer1 As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                             m_ahProjName, "Area", configName, True, ApLayer.ApLayerType.GNAT)
                inValue = ApConfigGP.GPValueFromApLayer(configName, apLayer1, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(inValue, inParameter)
                ' Marks that a default was substituted, so validation is repeated before the final
                ' checks.
                paramError = True
            End If
            If inMessage.GetMessage(m_hydroJunctionIndex).IsError Then
                Dim inParameter As IGPParameter
                inParameter = paramvalues.Element(m_hydroJunctionIndex)
                m_gpUtilities.UnpackGPValue(inParameter)
                Dim inValue As IGPValue
                Dim configName As String
                Dim apLayer1 As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                             m_ahProjName, "HydroJunction", configName, True, ApLayer.ApLayerType.GNAT)
                inValue = ApConfigGP.GPValueFromApLayer(configName, apLayer1, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(inValue, inParameter)
                paramError = True
            End If
            If inMessage.GetMessage(m_drainagePointIndex).IsError Then
                Dim inParameter As IGPParameter
                inParameter = paramvalues.Element(m_drainagePointIndex)
                m_gpUtilities.UnpackGPValue(inParameter)
                Dim inValue As IGPValue
                Dim configName As String
                Dim apLayer1 As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                             m_ahProjName, "DrainagePoint", configName, True, ApLayer.ApLayerType.GNAT)
                inValue = ApConfigGP.GPValueFromApLayer(configName, apLayer1, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(inValue, inParameter)
                paramError = True
            End If

            ' Revalidation runs once, after all substitutions, so the checks below see the default
            ' values.
            If (paramError) Then
                inMessage = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' From here on paramError means an input is still invalid after substitution, and the
            ' tool stops. Each failing input gets its own error message.
            paramError = False
            If inMessage.GetMessage(m_areaIndex).IsError Then
                message.AddError(2, "in_area_features not defined properly.")
                paramError = True
            End If
            If inMessage.GetMessage(m_hydroJunctionIndex).IsError Then
                message.AddError(2, "in_hydrojunction_features not defined properly.")
                paramError = True
            End If
            If inMessage.GetMessage(m_drainagePointIndex).IsError Then
                message.AddError(2, "in_drainagepoint_features not defined properly.")
                paramError = True
            End If
            If (paramError) Then Return

            '' Get Parameters into Values
            Dim areaparam As IGPParameter
            Dim areaValue As IGPValue
            areaparam = paramvalues.Element(m_areaIndex)
            areaValue = m_gpUtilities.UnpackGPValue(areaparam)

            Dim hydroJunctionparam As IGPParameter
            Dim hydroJunctionValue As IGPValue
            hydroJunctionparam = paramvalues.Element(m_hydroJunctionIndex)
            hydroJunctionValue = m_gpUtilities.UnpackGPValue(hydroJunctionparam)

            Dim drainagePointparam As IGPParameter
            Dim drainagePointValue As IGPValue
            drainagePointparam = paramvalues.Element(m_drainagePointIndex)
            drainagePointValue = m_gpUtilities.UnpackGPValue(drainagePointparam)

            Dim searchtolparam As IGPParameter
            Dim searchtolvalue As IGPValue
            searchtolparam = paramvalues.Element(m_searchToleranceIndex)
            searchtolvalue = m_gpUtilities.UnpackGPValue(searchtolparam)

            Dim searchtol As Double
            Dim searchunit As String
            ' The cast to IGPLinearUnit throws if the value is not a linear unit; that case is
            ' reported with the value's text and Execute returns.
            Try
                Dim gplinearunit As IGPLinearUnit
                gplinearunit = searchtolvalue
                searchunit = gplinearunit.Units
                searchtol = gplinearunit.Value
            Catch ex As Exception
                message.AddError(2, "Search tolerance not correctly specified " + searchtolvalue.GetAsText)
                Return
            End Try
            ' Only meters and feet are passed on by name. For example, 50 feet gives searchtol 50
            ' and searchunit "Feet". Any other unit, including the unknown unit the parameter
            ' starts with, is sent as "Unknown" after a warning.
            Select Case searchunit
                Case esriUnits.esriMeters
                    searchunit = "Meters"
                Case esriUnits.esriFeet
                    searchunit = "Feet"
                Case Else
                    message.AddWarning("Unit conversion only performed for Meters and Feet.")
                    searchunit = "Unknown"
            End Select

            Dim progDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

            ''' build a table of original values with layer names as keys
            Dim apOrgValues As New Hashtable
            Dim apLayersDef As New ApLayers
            Dim apLayerDef As ApLayer
            Dim apFieldDef As ApField
            '' Area Layer
            apLayerDef = apLayersDef.Create("Area", True)
            With apLayerDef.Fields
                ' HYDROID must already exist, while JUNCTIONID may be absent and is added if
                ' missing.
                apFieldDef = .Create("HYDROID", ApField.ApFieldMustExist.True)
                .Add(apFieldDef, apFieldDef.TagName)
                apFieldDef = .Create("JUNCTIONID", ApField.ApFieldMustExist.AddIfMissing)
                .Add(apFieldDef, apFieldDef.TagName)
            End With
            apLayersDef.Add(apLayerDef, apLayerDef.TagName)
            apOrgValues.Add(apLayerDef.TagName, areaValue)
            '' Hydro Junction Layer
            apLayerDef = apLayersDef.Create("HydroJunction", True)
            With apLayerDef.Fields
                apFieldDef = .Create("HYDROID", ApField.ApFieldMustExist.True)
                .Add(apFieldDef, apFieldDef.TagName)
            End With
            apLayersDef.Add(apLayerDef, apLayerDef.TagName)
            apOrgValues.Add(apLayerDef.TagName, hydroJunctionValue)

            '' Drain Point Layer
            apLayerDef = apLayersDef.Create("DrainagePoint", True)
            With apLayerDef.Fields
                ' The drainage point layer only needs its DRAINID field.
                apFieldDef = .Create("DRAINID", ApField.ApFieldMustExist.True)
                .Add(apFieldDef, apFieldDef.TagName)
            End With
            apLayersDef.Add(apLayerDef, apLayerDef.TagName)
            apOrgValues.Add(apLayerDef.TagName, drainagePointValue)

            ''''''''''''''''Read path names and names of workspace and datasets from parameters
            Dim apLayersVal As ApLayers
            Dim strErrorString As String
            ' The definitions and user values are resolved into concrete layers. Any problem comes
            ' back as a non-empty strErrorString, which stops the tool before the operation runs.
            apLayersVal = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, _
                                            m_ahProjName, apLayersDef, apOrgValues, strErrorString)
            If (strErrorString <> "") Then
                message.AddError(2, strErrorString)
                Return
            End If

            '''''''''''''''Execute Function''''''''''''''''''''''''''''''''''''
            ApHydro.ArcHydroOp.StoreAreaOutletsByDrainagePointProximity(apLayersVal, searchtol, searchunit, _
                                             ApConfigBasic.ProgDebugLevel, trackcancel, message, strErrorString)
            '''''''''''''''''''''return values back to dialog and parameter list -error handling
            If strErrorString <> "" Then
                message.AddError(2, strErrorString)
                Return
            End If

            ''''''''''''''''''''send return values back to original parameters and file path names
            Dim apAreaFL As ApLayer
            ' The area layer comes from the resolved set. Its full feature class path is written
            ' to the area input and to the derived output, so both name the same feature class.
            apAreaFL = apLayersVal.GetApLayerByTagName("Area")
            areaparam.Value.SetAsText(apAreaFL.FullDataPathFC)

            CType(paramvalues.Element(m_outputAreaIndex), IGPParameter).Value.SetAsText(apAreaFL.FullDataPathFC)

        Catch ex As Exception
            ' Unexpected exceptions become a single error message carrying the full exception
            ' text, not just its message.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    Public Sub Execute1(ByVal paramvalues As esriSystem.IArray, ByVal TrackCancel As esriSystem.ITrackCancel, ByVal envMgr As geoprocessing.IGPEnvironmentManager, ByVal message As geodatabase.IGPMessages)

    End Sub

    Public Function GetRenderer1(ByVal pParam As geoprocessing.IGPParameter) As Object

    End Function

    Public Function IsLicensed1() As Boolean

    End Function

    ReadOnly Property IGPFunction2_DialogCLSID() As UID
        Get

        End Get
    End Property

    ReadOnly Property IGPFunction2_DisplayName() As String
        Get

        End Get
    End Property

    ReadOnly Property IGPFunction2_FullName() As IName
        Get

        End Get
    End Property

    ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get

        End Get
    End Property

    ReadOnly Property IGPFunction2_HelpFile() As String
        Get

        End Get
    End Property

    ReadOnly Property IGPFunction2_MetadataFile() As String
        Get

        End Get
    End Property

    ReadOnly Property IGPFunction2_Name() As String
        Get

        End Get
    End Property

    ReadOnly Property IGPFunction2_ParameterInfo() As IArray
        Get

        End Get
    End Property

    ''' <summary>
    ''' Called by Validate after InternalValidate. Exceptions are logged and never reach the
    ''' framework.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As esriSystem.IArray, ByVal pEnvMgr As geoprocessing.IGPEnvironmentManager, ByVal Messages As geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            'added below to avoid cancel active hydroedit annotation when using any geoprocessing tool
            CType(Messages, IGPMessage).IsError()

            'end of update 
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Called from Validate only when updateValues is True. It describes the output Area with a
    ''' JUNCTIONID field that is added if missing, and applies that description, the overwrite
    ''' handling and the environment output properties to the derived output parameter.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            '' input drainage area addition and overwrite problem handling
            m_parameters = paramvalues

            Dim areaparam As IGPParameter
            Dim areavalue As IGPValue

            Dim apLayersOut As New ApLayers


            '******************2nd round definitions
            Dim apLayerOut As ApLayer
            Dim apFieldDef As ApField
            '' Table Output
            apLayerOut = apLayersOut.Create("Area", True)
            With apLayerOut.Fields
                apFieldDef = .Create("JUNCTIONID", ApField.ApFieldMustExist.AddIfMissing)
                .Add(apFieldDef, apFieldDef.TagName)
            End With
            apLayersOut.Add(apLayerOut, apLayerOut.TagName)

            '' area validation begin
            areaparam = paramvalues.Element(m_areaIndex)
            areavalue = m_gpUtilities.UnpackGPValue(areaparam)

            ' With no area chosen, the output parameter is left as it is.
            If (areavalue.IsEmpty = False) Then     'only if the grid input path is not empty
                '' update output drainage area FC name
                Dim outputIndex As Integer
                outputIndex = m_outputAreaIndex

                Dim outputareaParameter As IGPParameter
                '' Integer Fields - areas
                outputareaParameter = paramvalues.Element(outputIndex)
                apLayerOut = apLayersOut.GetApLayerByTagName("Area")
                Dim apLayerIn As ApLayer
                ' The configured Area layer is looked up by the same tag name, so the output can
                ' be compared with its configured definition.
                apLayerIn = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLayerOut.TagName)

                ' Adds the fields from the output definition to the derived output parameter.
                ApConfigGP.UpdateGPParameterWithFields(outputareaParameter, apLayerOut, apLayerIn)
                '' add overwrite ability listed below  
                ApConfigGP.UpdateOutputDETableWithInput(areaparam, outputareaParameter)

                Dim inValue As IGPValue
                Dim outValue As IGPValue
                ' Both values are unpacked only after the two updates above.
                ' UpdateOutputProperties then adjusts outValue, and PackGPValue stores it back
                ' into the output parameter.
                inValue = m_gpUtilities.UnpackGPValue(areaparam)
                outValue = m_gpUtilities.UnpackGPValue(outputareaParameter)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, inValue, outValue)
                m_gpUtilities.PackGPValue(outValue, outputareaParameter)
            End If '' drainage area grid overwrite and addition handling

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub
#End Region

#Region "IGPFunction Members"

    Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

#End Region
End Class
