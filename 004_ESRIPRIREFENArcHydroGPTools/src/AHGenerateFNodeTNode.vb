' Geoprocessing tool that takes a line feature class holding FROMNODE and TONODE fields and passes
' it to ArcHydroOp.GenerateFromNodeToNode, along with a number format read from the
' ArcHydroTools.xml configuration. ParameterInfo describes two parameters: the input lines at
' index 0 and a derived output at index 1. The m_iInitTool flag decides whether that list comes
' from a generic placeholder layer or from the layer the configuration names for the current map.
' The first UpdateParameters call flips the flag, rebuilds the list from configuration and seeds
' the dialog's values with it. Validate and Execute both run the framework's internal validation
' against m_parameters before doing anything else.
Imports System.Collections
Imports Conversion = Microsoft.VisualBasic.Conversion
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Raster
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun

Public Class AHGenerateFNodeTNode
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "COM GUIDs"
    Public Const ClassId As String = "dc9226fe-85a3-45d8-8c43-67c4e1d03723"
    Public Const InterfaceId As String = "e3ce1839-32cc-46e6-9de9-9778b9ee29a8"
    Public Const EventsId As String = "45cac1e8-e2ad-4e13-b23f-883cd383c125"
#End Region

#Region "Local variables"
	'required variables for a custom GP function
    Private m_metaDataFile As String = "GenerateFNodeTNode_archydro.xml" 'metadata file name
    ''' <summary>
    ''' Returned by HelpContext, which converts this Long to Integer; the value fits that range.
    ''' </summary>
    Private m_helpContextID As Long = 60020003
    Private m_gpUtilities As IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
    Private m_parameters As IArray
    ''' <summary>
    ''' Its AddOutputsToMap setting is switched off only around the Hydro operation in Execute and
    ''' restored afterwards.
    ''' </summary>
    Private m_geoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor

    Dim m_ahdName As String
    Dim m_ahProjName As String
    Dim m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap before any assignment, so the first lookup uses Nothing. It is
    ''' filled from LoadXml only when the map has no manager attached; m_ahProjName likewise is set
    ''' only when a manager is found in the map.
    ''' </summary>
    Dim m_configNodeName As String


    ''' <summary>
    ''' Positions of the input and output parameters, set when ParameterInfo builds the list and
    ''' read by UpdateParameters; they must match the order of the parameters.Add calls.
    ''' </summary>
    Dim m_LineIndex As Integer
    Dim m_outFCIndex As Integer
    ''' <summary>
    ''' Any nonzero value means not yet initialized from configuration, and ParameterInfo then
    ''' serves a generic cached list. UpdateParameters sets it to 0 on its first call, after which
    ''' every ParameterInfo read consults the configuration.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cache for the placeholder parameter list; filled and returned only while m_iInitTool is
    ''' nonzero.
    ''' </summary>
    Dim m_parametersInit As IArray

#End Region

#Region "IGPFunction Interface"
	'possible ESRI.GIS.Geoprocessing namespace can be added here as appropriate

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must match the name FullName passes to the function factory.
            Return "GenerateFNodeTNode"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Generate From/To Node for Lines"
        End Get
    End Property
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                    End If

                    ' Prefer the program manager attached to the current map; otherwise load a new
                    ' one from ArcHydroTools.xml in the application folder, which also yields the
                    ' configuration node name used by later lookups.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = String.Concat(ApConfig.AppPath, "ArcHydroTools.xml")
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' Placeholder mode returns the same array on every read once it has been
                    ' built.
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If
                End If

                'Create the array object to hold the parameters
                Dim parameters As IArray = New Array

                'defines parameters


                Dim gpInputLineFC As IGPParameterEdit3 = New GPParameter
                Dim gpOutputLineFC As IGPParameterEdit3 = New GPParameter

                Dim pApLayerSub As ApLayer
                Dim sLyrName As String
                ' In configured mode the input is described by the layer the configuration tags
                ' "Line"; otherwise a bare drainage layer with that tag stands in.
                If m_iInitTool = 0 Then
                    pApLayerSub = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", sLyrName, True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                Else
                    pApLayerSub = New ApLayer
                    pApLayerSub.TagName = "Line"
                    pApLayerSub.LayerType = ApLayer.ApLayerType.Drainage
                End If

                ' The init flag is passed through, so the helper knows which of the two modes the
                ' parameter is built for.
                gpInputLineFC = ApConfigGP.GetGPParameterFromApLayer("", pApLayerSub, "Input_Line_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(gpInputLineFC)
                m_LineIndex = 0

                gpOutputLineFC = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("Output_Line_Feature_Class", "Output Line Feature Class")
                parameters.Add(gpOutputLineFC)
                m_outFCIndex = 1


                ' Only the placeholder list is cached; in configured mode each read rebuilds the
                ' list from the configuration as it is at that moment.
                If m_iInitTool <> 0 Then
                    m_parametersInit = parameters

                End If
                Return parameters
            Catch ex As Exception
                Call ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Finally
                ' Finally runs on every exit, including the early cached return, so each read
                ' forces a full garbage collection and waits for pending finalizers.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            ' UpdateParameters replaces m_parameters with paramvalues, so after an update
            ' InternalValidate receives the same array as both definitions and values.
            If updateValues = True Then UpdateParameters(paramvalues, envMgr)
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, msgs)
            Return msgs
        Catch ex As Exception
            Call ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            ' On an exception a fresh message set holding only the exception text is returned, so
            ' the dialog still shows the failure.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
		'called when geoprocessing tool is run. This is the place to put your code
		'the IGPMessages interface is used as a callback to put information messages into the standard GP dialog

        Try
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            ' Validation without updating values; only severities are read from the result.
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bHasError As Boolean
            If msgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bHasError = True
            End If

            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = String.Concat(ApConfig.AppPath, "ArcHydroTools.xml")
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim gpParam As IGPParameter
            Dim pApLayerSub As ApLayer
            Dim sLyrName As String
            ' Message 0 belongs to the input line parameter. If it is in error, the value is
            ' replaced with the layer configured as "Line" for this map, and bHasError forces a
            ' second validation of the new value.
            If msgs.GetMessage(0).IsError Then
                gpParam = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(gpParam)

                pApLayerSub = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", sLyrName, True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                Dim pGPValueNew As IGPValue = ApConfigGP.GPValueFromApLayer(sLyrName, pApLayerSub, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueNew, gpParam)
                bHasError = True
            End If

            If bHasError Then
                msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' Reset so that only an input parameter that still fails after any replacement stops
            ' the run.
            bHasError = False
            If msgs.GetMessage(0).IsError Then
                message.AddError(2, "Input_Line_Feature_Classs not defined properly.")
                bHasError = True
            End If

            If bHasError Then Exit Sub

            gpParam = paramvalues.Element(0)
            Dim pDEValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            ' Maps the layer tag "Line" to the input value, the form
            ' GetApLayersByGPValueCollection takes to resolve the actual layer.
            Dim htLayerValues As New Hashtable
            Dim pApLayers As New ApLayers()


            ' Required-field spec: FROMNODE and TONODE are created as MustExist, so resolution
            ' reports a warning when the input lacks either field.
            pApLayerSub = pApLayers.Create("Line", True)

            Dim pApFields As ApFields = pApLayerSub.Fields
            Dim pApFieldSub As ApField
            pApFieldSub = pApFields.Create("FROMNODE", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pApFieldSub, pApFieldSub.TagName)


            pApFieldSub = pApFields.Create("TONODE", ApField.ApFieldMustExist.MustExist)
            pApFields.Add(pApFieldSub, pApFieldSub.TagName)
            pApLayers.Add(pApLayerSub, pApLayerSub.TagName)

            htLayerValues.Add(pApLayerSub.TagName, pDEValue)

            Dim strWarning As String
            pApLayerSub = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, htLayerValues, strWarning, Nothing, "", False).GetApLayerByTagName("Line")

            ' Any warning from resolution is reported as an error and ends the run before the
            ' operation starts.
            If strWarning <> "" Then
                message.AddError(2, strWarning)
                Exit Sub
            End If

            ' Example: a configured value of "0.000" in quotes passes the check and becomes 0.000
            ' once quotes are stripped. A missing value, or one like #.## without "0.", falls back
            ' to 0.00000. The check runs before the quotes are removed.
            Dim strPrecisionFormat As String = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "GenerateFNodeTNode", "PrecisionFormat", "", "")
            If strPrecisionFormat = "" OrElse Not strPrecisionFormat.Contains("0.") Then
                strPrecisionFormat = "0.00000"
            End If
            strPrecisionFormat = strPrecisionFormat.Replace("""", "")

            ' The setting is saved here and restored in the Finally block, so a failing operation
            ' still leaves it as it was.
            Dim bAddOutputsToMap As Boolean = m_geoProcessor.AddOutputsToMap
            m_geoProcessor.AddOutputsToMap = False
            ' The operation always receives a cancel tracker, even when the caller supplied none.
            If trackcancel Is Nothing Then trackcancel = New CancelTracker
            Try
                Call ArcHydroOp.GenerateFromNodeToNode(pApLayerSub, ApConfigBasic.ProgDebugLevel, trackcancel, message, strWarning, strPrecisionFormat)
            Finally
                m_geoProcessor.AddOutputsToMap = bAddOutputsToMap
            End Try
            ' A nonempty strWarning after the operation is reported as an error.
            If strWarning <> "" Then
                message.AddError(2, strWarning)
                Exit Sub
            End If

        Catch ex As Exception
            ' Unhandled exceptions surface in the tool messages with their full text, including
            ' the stack trace.
            message.AddError(2, ex.ToString())
        End Try

    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Resolves this tool's name object through the factory by the same string Name
            ' returns.
            Return CType(CType(New AHGPFunctionFactory, IGPFunctionFactory).GetFunctionName("GenerateFNodeTNode"), IName)
        End Get

    End Property

    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object
        'used to provide a custom renderer for symbology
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
    ''' Always reports the tool as licensed; no extension license is checked out.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' Not bound to the interface, so the framework's license check never reaches it.
    ''' </summary>
    Public Function IsLicensed1() As Boolean
        'Opportunity to check out any additional extension licenses
        Return False
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property


    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        'Modify the messages created by internal validation as necessary
        Try
            ' The result of IsError is discarded, so messages leave exactly as internal validation
            ' produced them; any exception is only logged.
            Call CType(Messages, ESRI.ArcGIS.Geodatabase.IGPMessage).IsError()
        Catch ex As Exception
            Call ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub


#End Region


    Sub UpdateParameters(ByVal paramvalues As IArray, pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim gpParamIn As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pGPValueIn As ESRI.ArcGIS.Geodatabase.IGPValue

            ' First call only: switch to configured mode, rebuild the parameter list from
            ' configuration and copy its texts into the dialog's values.
            If Not m_iInitTool = 0 Then
                m_iInitTool = 0
                m_parameters = Me.ParameterInfo
                If Not m_parameters Is Nothing Then
                    For i As Integer = 0 To m_parameters.Count - 1
                        Dim gpParamInit As IGPParameter3 = paramvalues.Element(i)
                        Dim pGPValueInit As IGPValue = m_gpUtilities.UnpackGPValue(gpParamInit)
                        ' Copying stops at the first value the dialog already holds. For example,
                        ' an empty input takes the configured layer's text, but an input that is
                        ' already set leaves both parameters untouched.
                        If pGPValueInit.GetAsText <> "" Then Exit For

                        gpParamIn = m_parameters.Element(i)
                        pGPValueIn = m_gpUtilities.UnpackGPValue(gpParamIn)
                        pGPValueInit.SetAsText(pGPValueIn.GetAsText)
                        m_gpUtilities.PackGPValue(pGPValueInit, gpParamInit)

                    Next
                End If
            End If
            ' From here on m_parameters refers to the dialog's own value array, which later
            ' Validate and Execute calls validate against.
            m_parameters = paramvalues

            gpParamIn = paramvalues.Element(m_LineIndex)
            pGPValueIn = m_gpUtilities.UnpackGPValue(gpParamIn)
            ' Only when an input is chosen is it matched against the configured "Line" layer. The
            ' parameter is then updated with field information for the required FROMNODE and
            ' TONODE fields.
            If pGPValueIn.IsEmpty = False Then
                Dim pApLayersLine As New ApLayers()
                Dim pApLayerSub As ApLayer
                Dim pApFieldSub As ApField


                pApLayerSub = pApLayersLine.Create("Line", True)
                Dim pApFields As ApFields = pApLayerSub.Fields
                pApFieldSub = pApFields.Create("FROMNODE", ApField.ApFieldMustExist.MustExist)
                pApFields.Add(pApFieldSub, pApFieldSub.TagName)
                pApFieldSub = pApFields.Create("TONODE", ApField.ApFieldMustExist.MustExist)
                pApFields.Add(pApFieldSub, pApFieldSub.TagName)
                pApLayersLine.Add(pApLayerSub, pApLayerSub.TagName)


                pApLayerSub = pApLayersLine.GetApLayerByTagName("Line")
                Dim pApLayerSource As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayerSub.TagName, "", True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                Call ApConfigGP.UpdateGPParameterWithFields(gpParamIn, pApLayerSub, pApLayerSource)
            End If

            Dim gpParameterOutput As IGPParameter = paramvalues.Element(m_outFCIndex)
            ' The derived output is updated from the input parameter on every call, including when
            ' the input is empty.
            ApConfigGP.UpdateOutputDETableWithInput(gpParamIn, gpParameterOutput)


        Catch ex As Exception
            Call ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

#Region "Unused IGPFunction interface methods"
    'dialog is created when needed automatically
    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        'used to provide a custom renderer for symbology
        Return Nothing
    End Function

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Public Overloads Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

#End Region

End Class
