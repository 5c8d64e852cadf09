' Defines a geoprocessing tool that fills FROMNODE and TONODE string fields on a line feature
' class. ParameterInfo finds the program manager attached to the current map, or loads one from
' ArcHydroTools.xml, and builds two parameters: a required input line layer and a derived output
' feature class. Validate and Execute share that manager and the stored configuration node and
' project names. Each runs internal validation and, when the first message is an error, swaps in
' the configured default "Line" layer and validates again. Execute then builds a "Line" layer
' definition carrying both node fields, resolves it against the input, reads a snap tolerance and
' calls ArcHydroOp.GenerateFromNodeToNode.
Imports System
Imports System.Collections
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geoprocessing


Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun

<ComClass("dc9226fe-85a3-45d8-8c43-67c4e1d03723", "e3ce1839-32cc-46e6-9de9-9778b9ee29a8", "45cac1e8-e2ad-4e13-b23f-883cd383c125"), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHGenerateFNodeTNode")> _
Public Class AHGenerateFNodeTNode

    Implements IGPFunction

    Private m_metaDataFile As String = "GenerateFNodeTNode_archydro.xml"
    ''' <summary>
    ''' Returned through HelpContext, which is typed Integer; 60020003 fits within the Integer
    ''' range.
    ''' </summary>
    Private m_helpContextID As Long = 60020003
    Private m_parameters As IArray
    Private m_gpUtilities As IGPUtilities
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_configNodeName As String
    Private m_ahProjName As String
    Private m_ahdName As String

    ''' <summary>
    ''' Used only to switch off AddOutputsToMap while the node generation runs, and to restore it
    ''' afterwards.
    ''' </summary>
    Private m_geoProcessor As New Geoprocessing.GeoProcessorClass

    '%region Function Definitions
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            ' Must match the name that FullName passes to the function factory, or the factory
            ' lookup returns a different function name.
            Return "GenerateFNodeTNode"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Generate From/To Node for Lines"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                ' Created lazily here; Validate reaches m_gpUtilities only through this property,
                ' which it calls when m_parameters is still empty.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                ' If no manager is attached to the map, a new one loads ArcHydroTools.xml from the
                ' application path and LoadXml supplies the configuration node name. Otherwise the
                ' project name is taken from the map element name. Both names feed every later
                ' GetApLayer call.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr ' New ApProgWorkMgrClass
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim apLayer As ApFramework9.ApLayer
                Dim ahd As String
                'Get the input ahd which contains gp tool configuration
                Dim [paramArray] As IArray = New ArrayClass
                ' The ahd variable filled alongside this layer is what Validate and Execute later
                ' pass to GPValueFromApLayer to build the default input value.
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", ahd, True)
                Dim inputLinesParam As IGPParameterEdit = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_line_features", _
                                                                     esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                     esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(inputLinesParam)

                ' Derived output: the tool writes into the input lines, and this parameter only
                ' reports the result as a feature class.
                Dim OutputLinesParam As IGPParameterEdit = ApConfigGPNoAHD.GetGPParameterDerivedFeatureTypeClass("out_featureclass", _
                                                 "Output FeatureClass")
                [paramArray].Add(OutputLinesParam)

                Return [paramArray]
            Catch ex As Exception
                ' A failure yields Nothing, so Validate's cache stays empty and it calls this
                ' property again on the next validation.
                Return Nothing
            Finally
                ' Runs on success and failure alike, so every read of ParameterInfo forces a full
                ' collection and waits for finalizers.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property


    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Try
            ' The parameter array is cached on the first validation, and that first call also
            ' initialises m_gpUtilities and the program manager fields used below.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            Dim returnMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Dim hasUpdated As Boolean
            ' Only the first message is checked; an error there means the input line parameter
            ' failed, so its value is replaced by the configured default layer.
            Dim gpMessage As IGPMessage = returnMessages.GetMessage(0)
            If gpMessage.IsError Then
                Dim param As IGPParameter
                Dim gpval As IGPValue
                param = paramvalues.Element(0)
                gpval = m_gpUtilities.UnpackGPValue(param)
                Dim apLayer As ApFramework9.ApLayer
                Dim ahd As String
                'Get the input ahd which contains gp tool configuration
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", ahd, True)
                gpval = ApConfigGPNoAHD.GPValueFromApLayer(ahd, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, param)
                hasUpdated = True
            End If

            ' Revalidates so the messages reflect the substituted default input rather than the
            ' original empty or bad value.
            If hasUpdated Then
                returnMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If
            ' The layer definition is built only when no message reached error severity.
            If returnMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                'create input line layer
                Dim apLyrs As ApFramework9.ApLayers = New ApFramework9.ApLayers
                Dim inputStreamLayer As ApFramework9.ApLayer
                ' Both fields are added to this layer's field collection before it is registered
                ' in apLyrs, so the lookup by tag "Line" below returns a layer that carries them.
                inputStreamLayer = apLyrs.Create("Line", True)

                'Check to see if the necessary fields are added (FromNode, ToNode), if not, add them
                Dim inputStreamApFlds As ApFramework9.ApFields = inputStreamLayer.Fields
                Dim fldToAdd As ApFramework9.ApField
                fldToAdd = inputStreamApFlds.Create("FROMNODE", ApFramework9.ApFieldMustExist.MustNotExist, esriFieldType.esriFieldTypeString)
                inputStreamApFlds.Add(fldToAdd, fldToAdd.TagName)
                fldToAdd = inputStreamApFlds.Create("TONODE", ApFramework9.ApFieldMustExist.MustNotExist, esriFieldType.esriFieldTypeString)
                inputStreamApFlds.Add(fldToAdd, fldToAdd.TagName)
                apLyrs.Add(inputStreamLayer, inputStreamLayer.TagName)

                Dim gpParam As IGPParameter
                Dim gpValue As IGPValue
                'Upate input stream layer if input layer is not empty
                gpParam = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                ' With an empty input there is nothing to match against the configuration, so the
                ' parameter fields and the output are left as they are.
                If Not gpValue.IsEmpty Then
                    inputStreamLayer = apLyrs.GetApLayerByTagName("Line")
                    Dim configuredLayer As ApFramework9.ApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, inputStreamLayer.TagName, "", True)
                    ApConfigGPNoAHD.UpdateGPParameterWithFields(gpParam, configuredLayer)
                    ' Element 0 is read again after UpdateGPParameterWithFields, and the updated
                    ' input is then used to describe the output parameter.
                    gpParam = paramvalues.Element(0)
                    Dim outputParam As IGPParameter = paramvalues.Element(1)
                    ApConfigGPNoAHD.UpdateOutputDETableWithInput(gpParam, outputParam)
                End If
            End If
            Return returnMessages
        Catch ex As Exception
            ' Any exception during validation is returned as an error message.
            Dim errMessages As IGPMessages = New GPMessagesClass
            ' Error code 2 is used for every error this tool reports.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try
            Dim updateParams As Boolean
            Dim returnMessage As IGPMessage

            Dim gpLayers As ApFramework9.ApLayers
            Dim inputStreamLayer As ApFramework9.ApLayer
            Dim apLyrs As ApFramework9.ApLayers
            Dim inputStreamApFlds As ApFramework9.ApFields
            Dim fldToAdd As ApFramework9.ApField
            Dim inputLyrTagValueHash As Hashtable
            Dim configKeyword As String

            Dim gpReturnMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' Any error-severity message triggers revalidation, even when the first message alone
            ' is not an error.
            If gpReturnMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then updateParams = True
            returnMessage = gpReturnMessages.GetMessage(0)
            If returnMessage.IsError Then
                Dim gpParam As IGPParameter
                gpParam = paramvalues.Element(0)
                Dim paramValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                'Assign the default configuration file
                Dim apLayer As ApFramework9.ApLayer
                Dim ahd As String
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", ahd, True)
                paramValue = ApConfigGPNoAHD.GPValueFromApLayer(ahd, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(paramValue, gpParam)
                updateParams = True
            End If
            If updateParams Then
                gpReturnMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' The flag is reset so it now only records whether the input is still invalid after
            ' the default was substituted.
            updateParams = False
            'Check to see if the input streams layer/file is configured properly
            returnMessage = gpReturnMessages.GetMessage(0)
            ' Execution stops here when the first message is still an error after revalidation.
            If returnMessage.IsError Then
                message.AddError(2, "in_drainagearea_features not defined properly.")
                updateParams = True
            End If
            If updateParams Then
                Exit Sub
            End If
            'validate the input and output
            Dim gpParamStreams As IGPValue
            gpParamStreams = m_gpUtilities.UnpackGPValue(paramvalues.Element(0))


            'Upate input lines layer if input lines layer is not empty
            ' NEED to NOT pass in the fields of the input layer, because below, you always create a Line layer,
            'with necessary attributes
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' Repeats the manager lookup from ParameterInfo, so m_apProgMgr and the configuration
            ' or project name are set again before the layers are resolved.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr ' New ApProgWorkMgrClass
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            inputLyrTagValueHash = New Hashtable

            apLyrs = New ApFramework9.ApLayers
            inputStreamLayer = apLyrs.Create("Line", True)

            'Check to see if the necessary fields are added (FromNode, ToNode), if not, add them
            inputStreamApFlds = inputStreamLayer.Fields
            fldToAdd = inputStreamApFlds.Create("FROMNODE", ApFramework9.ApFieldMustExist.MustNotExist, esriFieldType.esriFieldTypeString)
            inputStreamApFlds.Add(fldToAdd, fldToAdd.TagName)
            fldToAdd = inputStreamApFlds.Create("TONODE", ApFramework9.ApFieldMustExist.MustNotExist, esriFieldType.esriFieldTypeString)
            inputStreamApFlds.Add(fldToAdd, fldToAdd.TagName)
            apLyrs.Add(inputStreamLayer, inputStreamLayer.TagName)
            ' The hash maps tag "Line" to the unpacked input value, so
            ' GetApLayersByGPValueCollection binds the required-field definition to the user's
            ' layer.
            inputLyrTagValueHash.Add(inputStreamLayer.TagName, gpParamStreams)

            ' configKeyword starts as Nothing, which VB treats as equal to "", so the check below
            ' fires only when this call puts a message into it.
            gpLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLyrs, inputLyrTagValueHash, configKeyword, Nothing)
            inputStreamLayer = gpLayers.GetApLayerByTagName("Line")

            If configKeyword <> "" Then
                message.AddError(2, configKeyword)
                Exit Sub
            End If

            ' The snap tolerance factor is read from the FindNextDownstreamIDSameFC settings. For
            ' example, "" becomes 0.1, "abc" fails IsNumeric and becomes 0.1, and "0.5" is kept.
            ' The result stays a string when passed on.
            Dim smDist As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "FindNextDownstreamIDSameFC", "SnapToleranceFactor", "")
            smDist = IIf(smDist = "", 0.1, smDist)

            smDist = IIf(IsNumeric(smDist), smDist, 0.1)

            Dim savedOutputsToMap As Boolean = m_geoProcessor.AddOutputsToMap
            ' Output adding is turned off for the run and restored in the Finally block, even if
            ' GenerateFromNodeToNode throws.
            m_geoProcessor.AddOutputsToMap = False

            ' A missing cancel tracker is replaced with a new one, so the operation always
            ' receives a tracker object.
            If (trackcancel Is Nothing) Then trackcancel = New CancelTracker
            Try
                Call ArcHydroOp.GenerateFromNodeToNode(inputStreamLayer, smDist, m_apProgMgr.iProgDebug, trackcancel, message, configKeyword)
            Finally
                m_geoProcessor.AddOutputsToMap = savedOutputsToMap
            End Try

            ' configKeyword is also passed to GenerateFromNodeToNode and is checked afterwards; a
            ' non-empty value is reported as an error.
            If configKeyword <> "" Then
                message.AddError(2, configKeyword)
                Exit Sub
            End If
        Catch ex As Exception
            ' Unlike Validate, which reports only ex.Message, this reports the full exception text
            ' including the stack trace.
            message.AddError(2, ex.ToString)
        Finally
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            ' The name is resolved through the tool's function factory using the same string that
            ' Name returns.
            Dim factoryIn As IGPFunctionFactory = New AHGPFunctionFactory
            Return factoryIn.GetFunctionName("GenerateFNodeTNode")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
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

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No licence check is made; the tool reports itself as licensed.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing means no custom dialog is registered for the tool.
            Return Nothing
        End Get
    End Property
    '%endregion

End Class
