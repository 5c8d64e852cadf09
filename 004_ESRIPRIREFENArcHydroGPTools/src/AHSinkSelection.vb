' Marks sinks in a deranged polygon feature class by passing user thresholds to
' ArcHydroOp.SinkSelection, as an ArcGIS geoprocessing function. ParameterInfo builds seven
' parameters in a fixed order and records their positions in index fields. Validate fills
' m_parameters from ParameterInfo on first use, lets UpdateParameters copy the input into the
' derived output, then validates. Execute revalidates and may pull the deranged layer from the map
' configuration. It then resolves the layer with its required fields, parses the thresholds and
' overwrite flag, and runs the operation. ParameterInfo and Execute both locate or load the
' ApProgworkMgr and configuration node kept in fields, and Execute needs m_gpUtilities and
' m_parameters already set by the earlier calls.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.IO
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework


''' <summary>
''' COM registration for the tool; the GUID here must stay equal to ClassId below.
''' </summary>
<GuidAttribute("8be46397-7ca7-438e-8041-8ad4dabd7c26"), _
ProgId("ArcHydroGPTools.AHSinkSelection")> _
Public Class AHSinkSelection : Implements IGPFunction2

#Region "class members"
    Private m_metaDataFile As String
    Private m_helpContextID As Long
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, Execute and UpdateParameters all call it without
    ''' a null check.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo, but UpdateParameters overwrites it with
    ''' the current parameter values.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As New GeoProcessor
    ''' <summary>
    ''' Full path of ArcHydroTools.xml, set only when no manager was found in the map and the file
    ''' is loaded directly.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when an existing manager is found in the map; otherwise it keeps its earlier value,
    ''' or Nothing.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Configuration node name, returned by LoadXml and passed back to GetProgMgrInMap on later
    ''' calls.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions are assigned in ParameterInfo; UpdateParameters reads the deranged and output
    ''' indices, while Execute uses literal positions 0 to 5, so the order in ParameterInfo must not
    ''' change.
    ''' </summary>
    Private m_OutFCIndex As Integer
    Private m_DerangedIndex As Integer
    Private m_MinDepthIndex As Integer
    Private m_MinAreaIndex As Integer
    Private m_MinDrainAreaIndex As Integer
    Private m_MinVolumeIndex As Integer
    Private m_OverwriteIndex As Integer

    ''' <summary>
    ''' These identifiers repeat the GUID attribute values and must stay in sync with them.
    ''' </summary>
    Public Const ClassId As String = "8be46397-7ca7-438e-8041-8ad4dabd7c26"
    Public Const InterfaceId As String = "4e0e2e38-ebb0-4fc6-8ac4-688ce1341f41"
    Public Const EventsId As String = "0058d6d6-2b81-45f1-9ef3-de036ada35c5"

    ''' <summary>
    ''' Sets the metadata file and help topic returned by MetadataFile and HelpContext.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_metaDataFile = "SinkSelection_archydro.xml"
        m_helpContextID = 60030014
    End Sub

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "SinkSelection"
        End Get
    End Property
    ''' <summary>
    ''' Builds the parameter list on every read, and also reinitialises the configuration manager
    ''' fields as a side effect.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim functionReturnValue As IArray
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If
                ' Uses a manager already attached to the map when there is one; otherwise it loads
                ' the tool configuration from the application folder and keeps the returned node
                ' name.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim parameterArray As IArray = New ArrayClass
                Dim param As IGPParameterEdit3 = New GPParameterClass
                Dim derangedLayer As ApLayer
                Dim configTag As String
                Dim paramExInnet As IGPParameterEdit3 = New GPParameterClass


                'derived features
                derangedLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", configTag, True, 100, esriGeometryType.esriGeometryPoint, 0, 0, Nothing)
                ' The input parameter's default comes from the configured DerangedPoly layer, so a
                ' matching layer in the map can pre-fill the tool.
                param = ApConfigGP.GetGPParameterFromApLayer("", derangedLayer, "in_deranged_poly_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameterArray.Add(param) : m_DerangedIndex = 0

                ' The four threshold parameters are optional doubles at positions 1 to 4, in the
                ' same order Execute reads them.
                param = ApConfigGP.GetGPParameterDouble(0, 0, "min_depth", "Minimum Depth", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999, True, 0)
                parameterArray.Add(param) : m_MinDepthIndex = 1

                param = ApConfigGP.GetGPParameterDouble(0, 0, "min_area", "Minimum Area", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999, True, 0)
                parameterArray.Add(param) : m_MinAreaIndex = 2

                param = ApConfigGP.GetGPParameterDouble(0, 0, "min_volume", "Minimum Volume", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999, True, 0)
                parameterArray.Add(param) : m_MinVolumeIndex = 3

                param = ApConfigGP.GetGPParameterDouble(0, 0, "min_drainage_area", "Minimum Drainage Area", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999, True, 0)
                parameterArray.Add(param) : m_MinDrainAreaIndex = 4

                ' Overwrite is an optional string choice that defaults to OVERWRITE_YES.
                param = ApConfigGP.GetGPParameterStringDomain(ApConfigGP.ReturnStringDomain(New String() {"OVERWRITE_YES", "OVERWRITE_NO"}), "OVERWRITE_YES", "overwrite_selection", "Overwrite Selection", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parameterArray.Add(param) : m_OverwriteIndex = 5

                ' The derived output at position 6 is never read by Execute; UpdateParameters
                ' fills it from the input so the tool reports the modified feature class.
                paramExInnet = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                parameterArray.Add(paramExInnet)
                m_OutFCIndex = 6

                functionReturnValue = parameterArray
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Finally
                ' A full garbage collection runs after each build, presumably to release COM
                ' objects created while reading the configuration.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
            Return functionReturnValue
        End Get
    End Property
    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                ' ParameterInfo is read only once here; later calls reuse m_parameters, which
                ' UpdateParameters may have replaced.
                m_parameters = ParameterInfo
            End If
            If (updateValues = True) Then
                Call UpdateParameters(paramvalues, envMgr)
            End If
            ' Validation happens after UpdateParameters so the messages reflect the derived output
            ' just written.
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Call UpdateMessages(paramvalues, envMgr, messages)
            Validate = messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            ' Any exception becomes a single error message rather than propagating to the
            ' framework.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Overloads Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Dim messages As IGPMessages
        Dim isError As Boolean
        Dim param As IGPParameter
        Dim apl As ApLayer
        Dim gpValue As IGPValue
        Dim configTag As String
        Try
            ' The first validation changes no values; it only detects whether the input is missing
            ' or invalid.
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            If messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then isError = True
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else : m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            'In case the deranged poly dataset is not defined in the parameters and needs to be grabbed from the table of content, we need to do some updates.
            If messages.GetMessage(0).IsError = True Then
                ' Message 0 is treated as the message for the deranged input. When it is an error,
                ' the configured DerangedPoly layer is packed into that parameter, and isError is
                ' set so validation runs again.
                param = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(param)
                apl = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", configTag, True, 100, esriGeometryType.esriGeometryPoint, 0, 0, Nothing)
                gpValue = ApConfigGP.GPValueFromApLayer(configTag, apl, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, CType(param, Object))
                isError = True
            End If
            'If updated we must revalidate.
            If isError Then messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' The flag is reset so that only the outcome of the latest validation decides whether
            ' to stop.
            isError = False
            'check that parameters exist.
            If messages.GetMessage(0).IsError = True Then
                ' The tool stops here when the input is still invalid after the configuration
                ' fallback.
                message.AddError(2, "in_deranged_poly_features not defined properly.")
                isError = True
            End If
            If isError Then Exit Sub
            Dim DerangedValue As IGPValue
            Dim minDepthValue As IGPValue
            Dim minAreaValue As IGPValue
            Dim minVolumeValue As IGPValue
            Dim minDrainAreaValue As IGPValue
            Dim overwriteValue As IGPValue : Dim overwrite As Boolean
            Dim param2 As IGPParameter

            ' Positions 0 to 5 are read directly and must match the order built in ParameterInfo.
            param2 = paramvalues.Element(0)
            DerangedValue = m_gpUtilities.UnpackGPValue(param2)
            param2 = paramvalues.Element(1)
            minDepthValue = m_gpUtilities.UnpackGPValue(param2)
            param2 = paramvalues.Element(2)
            minAreaValue = m_gpUtilities.UnpackGPValue(param2)
            param2 = paramvalues.Element(3)
            minVolumeValue = m_gpUtilities.UnpackGPValue(param2)
            param2 = paramvalues.Element(4)
            minDrainAreaValue = m_gpUtilities.UnpackGPValue(param2)
            param2 = paramvalues.Element(5)
            overwriteValue = m_gpUtilities.UnpackGPValue(param2)


            ' Maps each layer tag to the GP value chosen by the user, for use by
            ' GetApLayersByGPValueCollection.
            Dim configs As New Hashtable
            'input deranged
            Dim apLayerDeranged As ApLayer
            Dim apLayersDeranged As New ApLayers
            ' A layer template declares the fields the operation needs: ISSINK is created when
            ' absent, and the four measure fields must already exist.
            apLayerDeranged = apLayersDeranged.Create("DerangedPoly", True)
            With apLayerDeranged.Fields
                Dim apFlField As ApField
                apFlField = .Create("ISSINK", ApField.ApFieldMustExist.AddIfMissing)
                .Add(apFlField, apFlField.TagName)

                apFlField = .Create("FILLDEPTH", ApField.ApFieldMustExist.MustExist)
                .Add(apFlField, apFlField.TagName)

                apFlField = .Create("FILLAREA", ApField.ApFieldMustExist.MustExist)
                .Add(apFlField, apFlField.TagName)

                apFlField = .Create("FILLVOLUME", ApField.ApFieldMustExist.MustExist)
                .Add(apFlField, apFlField.TagName)

                apFlField = .Create("DRAINAREA", ApField.ApFieldMustExist.MustExist)
                .Add(apFlField, apFlField.TagName)
            End With

            apLayersDeranged.Add(apLayerDeranged, apLayerDeranged.TagName)
            configs.Add(apLayerDeranged.TagName, DerangedValue)

            Dim errMessage As String
            Dim resultLayers As ApLayers
            ' Resolves the template against the input value. Any non-empty errMessage is reported
            ' as an error and ends the run before anything is changed.
            resultLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                      apLayersDeranged, configs, errMessage, Nothing, "", False)
            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Exit Sub
            End If
            ' Overwrite is true only when the text is exactly OVERWRITE_YES; an empty value or
            ' OVERWRITE_NO both give False.
            If overwriteValue.IsEmpty = True Then
                overwrite = False
            ElseIf overwriteValue.GetAsText = "OVERWRITE_YES" Then 'If the parameter has a value then look for it in the list.
                overwrite = True
            Else
                overwrite = False
            End If
            Dim sinkDepth As Double
            Dim sinkArea As Double
            Dim sinkVolume As Double
            Dim sinkDrainArea As Double
            ' An empty threshold leaves the variable at 0, so for example only a min_depth of
            ' "2.5" gives sinkDepth 2.5 and the rest stay 0. Text that cannot convert throws, and
            ' the outer Catch reports it.
            If minDepthValue.GetAsText <> "" Then sinkDepth = CType(minDepthValue.GetAsText, Double)
            If minAreaValue.GetAsText <> "" Then sinkArea = CType(minAreaValue.GetAsText, Double)
            If minVolumeValue.GetAsText <> "" Then sinkVolume = CType(minVolumeValue.GetAsText, Double)
            If minDrainAreaValue.GetAsText <> "" Then sinkDrainArea = CType(minDrainAreaValue.GetAsText, Double)
            ArcHydroOp.SinkSelection(resultLayers, overwrite, 0, sinkDepth, sinkArea, _
                                           sinkVolume, sinkDrainArea, _
                                           trackcancel, message, errMessage)
            ' An error returned by the operation is added as an error message.
            If errMessage <> "" Then message.AddError(2, errMessage) : Exit Sub

        Catch ex As Exception
            ' The full exception text, including the stack trace, goes to the tool messages
            ' instead of the log.
            message.AddError(2, ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' The name is obtained from the tool factory using the same "SinkSelection" string as Name.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim facFuncName As IGPFunctionFactory = New AHGPFunctionFactory

            Return CType(facFuncName.GetFunctionName("SinkSelection"), IName)
        End Get
    End Property
    ''' <summary>
    ''' Returning Nothing means no custom renderer is supplied for any output parameter.
    ''' </summary>
    Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return CType(m_helpContextID, Integer)
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    ''' <summary>
    ''' The tool reports itself as licensed on every call.
    ''' </summary>
    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    ''' <summary>
    ''' Returning Nothing means the standard geoprocessing dialog is used.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Sink Selection"
        End Get
    End Property

    ''' <summary>
    ''' This member and the similar ones below are not bound to IGPFunction2 by Implements, and
    ''' their empty bodies return default values.
    ''' </summary>
    Private ReadOnly Property IGPFunction2_DialogCLSID() As UID
        Get

        End Get
    End Property
    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get

        End Get
    End Property
    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

    End Sub
    Private ReadOnly Property IGPFunction2_FullName() As IName
        Get

        End Get
    End Property
    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object

    End Function
    Private ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get

        End Get
    End Property
    Private ReadOnly Property IGPFunction2_HelpFile() As String
        Get

        End Get
    End Property
    Public Function IsLicensed1() As Boolean

    End Function
    Private ReadOnly Property IGPFunction2_MetadataFile() As String
        Get

        End Get
    End Property
    Private ReadOnly Property IGPFunction2_Name() As String
        Get

        End Get
    End Property
    Private ReadOnly Property IGPFunction2_ParameterInfo() As IArray
        Get

        End Get
    End Property


    ''' <summary>
    ''' Only returns early when validation already failed; no message is added or changed in either
    ''' case.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            If Messages.IsError = True Then Exit Sub
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Runs from Validate when values may be updated. It stores the current values in m_parameters
    ''' and fills the output only when an input is set.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues

            Dim param As IGPParameter = paramvalues.Element(m_DerangedIndex)
            Dim DerangedValue As IGPValue = m_gpUtilities.UnpackGPValue(param)
            If Not DerangedValue.IsEmpty Then
                Dim outputparam As IGPParameter = paramvalues.Element(m_OutFCIndex)
                Dim outputFC As IGPValue = m_gpUtilities.UnpackGPValue(outputparam)
                ' Output properties are derived from the input and the environment before the
                ' output is repacked.
                Call ApConfigGP.UpdateOutputProperties(pEnvMgr, DerangedValue, outputFC)
                ' The output gets the same text as the input, so it names the feature class that
                ' will be modified.
                outputparam.Value.SetAsText(param.Value.GetAsText)
                m_gpUtilities.PackGPValue(outputFC, CType(outputparam, Object))
            End If
        Catch ex As Exception
            ' Errors are only logged, so validation continues with the output possibly left unset.
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages

    End Function
#End Region

End Class
