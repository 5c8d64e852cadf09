' Exposes the Arc Hydro sink selection operation as a geoprocessing tool. ParameterInfo reads the
' ahdocument and ahprojectname environment values, makes sure the document exists, loads its
' configuration and builds seven parameters. Validate and Execute read those parameters by
' position. When the first validation message is an error, both refill the input from the
' configured DerangedPoly layer and validate again. Execute then resolves the input to Arc Hydro
' layers, parses the overwrite flag and four thresholds, calls ArcHydroOp.SinkSelection and writes
' the configuration node back to the document. Execute relies on m_parameters and m_gpUtilities
' set through ParameterInfo or Validate, so one of those must run first on the same instance.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ArcHydroGPTools.ConfigGP
Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports ApFramework9

<ComClass("8be46397-7ca7-438e-8041-8ad4dabd7c26", "4e0e2e38-ebb0-4fc6-8ac4-688ce1341f41", "0058d6d6-2b81-45f1-9ef3-de036ada35c5")> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHSinkSelection")> _
Public Class AHSinkSelection
    Implements IGPFunction

    ''' <summary>
    ''' Parameter definitions cached by Validate on first use and reused by Execute for
    ''' InternalValidate; Nothing until Validate has run.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "SinkSelection_archydro.xml"
    ''' <summary>
    ''' Stored as Long but returned through the Integer HelpContext property; this value fits in
    ''' Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60030014
    Private m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Created with the instance and used only to read the ahdocument and ahprojectname environment
    ''' values.
    ''' </summary>
    Private m_geoProcessor As IGeoProcessor = New GeoProcessorClass
    ''' <summary>
    ''' Set from the environment in ParameterInfo and again in Execute; m_ahdName is also the file
    ''' Execute saves the configuration node to.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Holds the loaded document; m_configNodeName is the node name returned by LoadXml, passed to
    ''' every layer lookup and to the final save.
    ''' </summary>
    Private m_apProgMgr As ApProgWorkMgr
    Private m_configNodeName As String

#Region "IGPFunction Members"


    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' The same string is passed to GetFunctionName in FullName; change both together.
            Return "SinkSelection"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Sink Selection"
        End Get
    End Property

    ''' <summary>
    ''' Parameter order is fixed: 0 input polygons, 1-4 thresholds, 5 overwrite flag, 6 derived
    ''' output. Validate and Execute read them by these indexes. Any exception here is passed on
    ''' to the caller.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Assigned only here, so Validate and Execute depend on this getter having run
                ' first.
                m_gpUtilities = New GPUtilitiesClass


                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                ' make sure ahd file exist
                m_ahdName = CheckAndCreateAHD(m_ahdName)

                m_apProgMgr = New ApProgWorkMgrClass
                ' The returned node name scopes the GetApLayer lookup below and the later lookups
                ' in Validate and Execute.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Dim pParameterArray As IArray = New ArrayClass
                Dim pParam As IGPParameterEdit
                Dim pParamDomain As IGPDomain
                Dim pParamEdit As IGPParameterEdit

                Dim AHLayer As ApLayer
                Dim strFeatureClassGpValue As String
                ' Input Deranged Polygon Features
                AHLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", strFeatureClassGpValue)
                ' Index 0: the required input, built from the ApLayer found for the DerangedPoly
                ' tag in the loaded configuration.
                pParam = GetGPParameterFromApLayer("", AHLayer, "in_deranged_poly_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParameterArray.Add(pParam)

                ' Minimum Depth
                pParam = GetGPParameterDouble(0, 0, "min_depth", "Minimum Depth", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999)
                ' Indexes 1 to 4 are optional doubles; Execute treats an empty value as 0.
                pParameterArray.Add(pParam)

                ' Minimum Area
                pParam = GetGPParameterDouble(0, 0, "min_area", "Minimum Area", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999)
                pParameterArray.Add(pParam)

                ' Minimum Volume
                pParam = GetGPParameterDouble(0, 0, "min_volume", "Minimum Volume", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999)
                pParameterArray.Add(pParam)

                ' Minimum drainage area
                pParam = GetGPParameterDouble(0, 0, "min_drainage_area", "Minimum Drainage Area", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999)
                pParameterArray.Add(pParam)

                ' Overwrite Selection
                Dim strArray(1) As String
                ' These two strings form the whole domain, and Execute compares against
                ' OVERWRITE_YES exactly.
                strArray(0) = "OVERWRITE_YES"
                strArray(1) = "OVERWRITE_NO"
                pParamDomain = ReturnStringDomain(strArray)
                ' Defaults to OVERWRITE_YES, although Execute treats an empty value as no
                ' overwrite.
                pParam = GetGPParameterStringDomain(pParamDomain, "OVERWRITE_YES", "overwrite_selection", "Overwrite Selection", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParameterArray.Add(pParam)

                ' output FeatureClass
                pParamEdit = GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                ' Index 6: derived output whose properties Validate fills from the input value.
                pParameterArray.Add(pParamEdit)

                Return pParameterArray
            Catch ex As Exception
                Throw
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try

            ' Cached so the parameter set, and the document load inside ParameterInfo, are built
            ' once per instance.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            Dim gpMessages As IGPMessages
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Dim needUpdateEnv As Boolean
            Dim strFeatureClassGpValue As String
            Dim pMessage As IGPMessage = gpMessages.GetMessage(0)
            ' An error in the first message causes the input to be replaced with the value built
            ' from the configured DerangedPoly layer.
            If pMessage.IsError Then
                Dim pGPParam As IGPParameter = paramvalues.Element(0)
                Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

                Dim anAHLayer As ApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", strFeatureClassGpValue)
                Dim anApGPValue As IGPValue = GPValueFromApLayer(strFeatureClassGpValue, anAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(anApGPValue, pGPParam)
                needUpdateEnv = True
            End If
            ' Validates again only when the input was replaced, so the returned messages reflect
            ' the new value.
            If needUpdateEnv Then gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' Output properties are updated only when no message reaches error severity and the
            ' input holds a value; an empty input leaves parameter 6 untouched.
            If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim pGPParam As IGPParameter = paramvalues.Element(0)
                Dim pGPVal As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                If Not pGPVal.IsEmpty Then
                    Dim pOP As IGPParameter = paramvalues.Element(6)
                    Dim pOV As IGPValue = m_gpUtilities.UnpackGPValue(pOP)
                    UpdateOutputProperties(envMgr, pGPVal, pOV)
                    ' Packing writes the updated output value back into paramvalues so the
                    ' framework sees it.
                    m_gpUtilities.PackGPValue(pOV, pOP)
                End If
            End If


            Return gpMessages
        Catch ex As Exception
            ' Any exception is returned as an error in a message set.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Try
            Dim updatemessages As IGPMessages
            ' Run-time validation with updateValues False, against the definitions cached by
            ' Validate.
            updatemessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bHasError As Boolean
            ' At this stage bHasError only marks that a second validation is needed; it is reset
            ' before the real check.
            If updatemessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bHasError = True
            End If
            Dim pGPParam As IGPParameter
            Dim strFeatureClassGpValue As String
            Dim pMessage As IGPMessage = updatemessages.GetMessage(0)
            If pMessage.IsError Then
                pGPParam = paramvalues.Element(0)
                Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

                Dim anAHLayer As ApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", strFeatureClassGpValue)
                Dim anApGPValue As IGPValue = GPValueFromApLayer(strFeatureClassGpValue, anAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(anApGPValue, pGPParam)
                bHasError = True
            End If
            If bHasError Then updatemessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ' Only the first message of the final validation decides whether to stop; errors in
            ' later messages do not halt the run.
            bHasError = False
            pMessage = updatemessages.GetMessage(0)
            If pMessage.IsError Then
                message.AddError(2, "in_deranged_poly_features not defined properly.")
                bHasError = True
            End If
            If bHasError Then
                Exit Sub
            End If

            Dim pGPParamDerangedPoly As IGPParameter = paramvalues.Element(0)
            Dim pGPValueDerangedPoly As IGPValue = m_gpUtilities.UnpackGPValue(pGPParamDerangedPoly)
            pGPParam = paramvalues.Element(1)
            Dim pGPValue_min_depth As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            pGPParam = paramvalues.Element(2)
            Dim pGPValue_min_area As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            pGPParam = paramvalues.Element(3)
            Dim pGPValue_min_vol As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            pGPParam = paramvalues.Element(4)
            Dim pGPValue_min_draina As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            pGPParam = paramvalues.Element(5)
            Dim pGPValue_overwrite As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)


            ' The environment and document are reloaded so Execute works on the current document;
            ' CheckAndCreateAHD is not repeated here.
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")

            m_apProgMgr = New ApProgWorkMgrClass
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Dim pGPVHash As New Hashtable
            Dim derangedApLayers As New ApLayers
            Dim derangedApLayer As ApLayer
            ' Create DerangedPoly layer
            derangedApLayer = derangedApLayers.Create("DerangedPoly", True, ApLayerType.ApLayerGisStreamNetwork, ApLayerCreation.ApLayerCreateIfNotExist, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.ApNone, ApHas.ApNone, "", True)
            Dim derangedApFields As ApFields = derangedApLayer.Fields
            Dim anApField As ApField
            ' IsSink is created with the can-drop flag, while the four fill and drainage fields
            ' use must-exist.
            anApField = derangedApFields.Create("IsSink", ApFieldMustExist.ApFieldCanDrop, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, False, Nothing, 1)
            derangedApFields.Add(anApField, anApField.TagName)
            anApField = derangedApFields.Create("FillDepth", ApFieldMustExist.ApFieldMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, False, Nothing, 1)
            derangedApFields.Add(anApField, anApField.TagName)
            anApField = derangedApFields.Create("FillArea", ApFieldMustExist.ApFieldMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, False, Nothing, 1)
            derangedApFields.Add(anApField, anApField.TagName)
            anApField = derangedApFields.Create("FillVolume", ApFieldMustExist.ApFieldMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, False, Nothing, 1)
            derangedApFields.Add(anApField, anApField.TagName)
            anApField = derangedApFields.Create("DrainArea", ApFieldMustExist.ApFieldMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, False, Nothing, 1)
            derangedApFields.Add(anApField, anApField.TagName)

            derangedApLayers.Add(derangedApLayer, derangedApLayer.TagName)
            ' The hash links the descriptor's tag to the input value, which tells the lookup which
            ' dataset stands for DerangedPoly.
            pGPVHash.Add(derangedApLayer.TagName, pGPValueDerangedPoly)
            Dim DerangedAPLayer2 As ApLayers
            Dim strMessage As String
            DerangedAPLayer2 = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, derangedApLayers, pGPVHash, strMessage)
            ' A non-empty message from the lookup stops the run before the operation and before
            ' the document is saved.
            If strMessage <> "" Then
                message.AddError(2, strMessage)
                Exit Sub
            End If

            ' if overwrite_selection is provided then use it, otherwise do not overwrite.

            Dim bOverwrite As Boolean
            If pGPValue_overwrite.IsEmpty Then
                bOverwrite = False
            Else
                ' Exact match under VB string comparison, so empty input or any other text gives
                ' False and only OVERWRITE_YES overwrites.
                If pGPValue_overwrite.GetAsText = "OVERWRITE_YES" Then
                    bOverwrite = True
                Else
                    bOverwrite = False
                End If
            End If

            Dim dMinDepth As Double
            Dim dMinArea As Double
            Dim dMinVolume As Double
            Dim dMinDrainageArea As Double

            ' An empty threshold leaves its Double at 0. For example, a blank min_area and a
            ' min_depth of "1.5" give dMinArea 0 and dMinDepth 1.5. Text that CDbl cannot convert
            ' throws, and the outer Catch reports it.
            If pGPValue_min_depth.GetAsText() <> "" Then
                dMinDepth = CDbl(pGPValue_min_depth.GetAsText())
            End If
            If pGPValue_min_area.GetAsText() <> "" Then
                dMinArea = CDbl(pGPValue_min_area.GetAsText())
            End If
            If pGPValue_min_vol.GetAsText() <> "" Then
                dMinVolume = CDbl(pGPValue_min_vol.GetAsText())
            End If
            If pGPValue_min_draina.GetAsText() <> "" Then
                dMinDrainageArea = CDbl(pGPValue_min_draina.GetAsText())
            End If
            ' The third argument is passed as 0, and strMessage is checked afterwards for error
            ' text from the operation.
            Call ArcHydroOp.SinkSelection(DerangedAPLayer2, bOverwrite, 0, dMinDepth, dMinArea, dMinVolume, dMinDrainageArea, trackcancel, message, strMessage)

            If strMessage <> "" Then
                message.AddError(2, strMessage)
                Exit Sub
            End If

            ' Reached only on success, since every error path above exits first; writes the
            ' configuration node back to the document file.
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

        Catch ex As Exception
            ' The full exception text, including the stack trace, goes into the message set and
            ' nothing is rethrown, so the caller sees a failed run rather than an exception.
            message.AddError(2, ex.ToString)
        Finally
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim gpFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Resolves this tool's name object through the project's function factory by the same
            ' name that Name returns.
            Return CType(gpFactory.GetFunctionName("SinkSelection"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself licensed without any check.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Nothing means no custom dialog is supplied for this tool.
            Return Nothing
        End Get
    End Property
#End Region
End Class
