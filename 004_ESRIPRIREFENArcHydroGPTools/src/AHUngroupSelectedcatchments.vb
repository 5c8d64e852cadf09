' Defines a geoprocessing tool that takes a catchment feature layer as input, declares a derived
' output feature class, and at run time passes the catchment layer to the Arc Hydro ungroup
' operation. ParameterInfo builds the two-parameter list and records where the input and output
' sit in m_catchmentIndex and m_outputIndex. Validate, UpdateParameters and Execute read values by
' those positions, and Validate calls ParameterInfo itself when nothing is cached. ParameterInfo
' and Execute both find or load the program manager from ArcHydroTools.xml and set the shared
' config node name and project name used by later lookups.
Option Explicit On

Imports System
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports System.Collections

''' <summary>
''' Tool to Ungroup Selected Catchments
''' </summary>
Public Class AHUngroupSelectedcatchments
    Implements IGPFunction2

    Private m_geoProcessor As GeoProcessor
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray
    Private m_metaDataFile As String
    Private m_helpContextID As Long
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApFramework.ApProgworkMgr
    Private m_configNodeName As String
    Private m_catchmentIndex As Integer
    Private m_outputIndex As Integer

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        m_geoProcessor = New GeoProcessor
        m_metaDataFile = "UngroupSelectedCatchments_archydro.xml"
        ' The help context ID is returned by HelpContext and, together with HelpFile, identifies
        ' the help topic for this tool.
        m_helpContextID = 60080307
    End Sub

    ''' <summary>
    ''' Name of tool
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "UngroupSelectedCatchments"
        End Get
    End Property

    ''' <summary>
    ''' Name of tool presented in the toolbox
    ''' </summary>
    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Ungroup Selected Catchments"
        End Get
    End Property

    ''' <summary>
    ''' Full Name of the tool
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            Dim pNameFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' The function name is looked up through the factory using the same string that Name
            ' returns.
            Return pNameFactory.GetFunctionName("UngroupSelectedCatchments")
        End Get
    End Property

    ''' <summary>
    ''' Renderer for the paramaters of the tool
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing 'use the default renderer
    End Function

    ''' <summary>
    ''' HelpContext
    ''' </summary>
    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ''' <summary>
    ''' Helpfile of tool
    ''' </summary>
    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Called when the tool is started to see if tool is licensed
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' metadatafile
    ''' </summary>
    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Definition of custom dialog
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing 'make no use of custom dialog
        End Get
    End Property

    ''' <returns>IArray</returns>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Try
                ' m_gpUtilities is only created here, so Validate and Execute depend on
                ' ParameterInfo having run first.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities

                'initialize progmanager
                Dim sLayerName As String
                ' Looks for a program manager already loaded in the map under the current config
                ' node name, which is still Nothing on the first call.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    ' If none is found, a new manager is loaded from ArcHydroTools.xml in the
                    ' application path. The value LoadXml returns becomes the config node name,
                    ' while the project name stays unset on this path.
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else 'only use project name if already loaded
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim parameters As IArray = New ArrayClass
                Dim pSTParam As IGPParameterEdit3
                Dim pOutParam As IGPParameterEdit3
                pSTParam = New GPParameter
                pOutParam = New GPParameter

                'setup input catchments
                Dim pLayer As ApFramework.ApLayer
                ' Looks up the configured layer tagged "Catchment" for the current project; the
                ' result describes the input parameter built next.
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", sLayerName, True, ApLayer.ApLayerType.apUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apNotSet, ApLayer.ApHas.apNotSet, Nothing)
                ' Wraps the layer as the required input parameter "in_catchment_features".
                pSTParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameters.Add(pSTParam)
                ' Index 0 matches the position just added; if parameters are added or reordered,
                ' both indices must be updated to match.
                m_catchmentIndex = 0
                ' The output is a derived parameter, so its value is filled from the input in
                ' UpdateParameters rather than entered by the user.
                pOutParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_catchment", "Output Catchment FeatureClass")
                parameters.Add(pOutParam)
                m_outputIndex = 1
                Return parameters
            Catch ex As System.Exception
                ' After logging, the property returns Nothing, because no Return statement is
                ' reached on this path.
                ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
            Finally
                ' Runs a full garbage collection and waits for finalizers whether or not an error
                ' occurred, so objects created during the lookup are finalized before the property
                ' returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <returns>IGPMessages</returns>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try
            ' m_parameters is filled from ParameterInfo on first use, which also sets
            ' m_gpUtilities and the two indices.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            ' Parameters are updated before internal validation, so the derived output already
            ' reflects the current input when it is checked.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            ' Checks the user's values against the parameter list held in m_parameters and returns
            ' the messages that UpdateMessages then receives.
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, messages)
            Return messages
        Catch ex As System.Exception
            ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
            ' On an exception, a fresh message set holding one error with code 2 is returned
            ' instead of Nothing.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' After this assignment, m_parameters holds the current values rather than the
            ' definitions from ParameterInfo, and later Validate calls pass it to
            ' InternalValidate.
            m_parameters = paramvalues 'cache parameters for use in Execute
            Dim pGPParam As IGPParameter = paramvalues.Element(m_catchmentIndex)
            Dim pOutParam As IGPParameter = paramvalues.Element(m_outputIndex)
            ' Copies the description of the input catchment value onto the derived output
            ' parameter.
            ApConfigGP.UpdateOutputDETableWithInput(pGPParam, pOutParam)
        Catch ex As System.Exception
            ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
            End If
        Catch ex As System.Exception
            ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Try

            'initialize progmanager if its necessary
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else 'only use project name if already loaded
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim nDebugLevel As Integer = ApConfigBasic.ProgDebugLevel 'Debug level 0 means nothing, >0 will write debug message

            Dim pGPParam As IGPParameter
            Dim pCatchmentValue As IGPValue
            Dim sFields As Hashtable
            Dim pLayers As ApFramework.ApLayers
            Dim pLayer As ApFramework.ApLayer
            Dim pField As ApFramework.ApField
            Dim pFields As ApFramework.ApFields
            Dim apLayers As ApFramework.ApLayers
            Dim strMessage As String

            pGPParam = paramvalues.Element(m_catchmentIndex)
            pCatchmentValue = m_gpUtilities.UnpackGPValue(pGPParam)
            sFields = New Hashtable
            pLayers = New ApFramework.ApLayers
            ' Builds a one-layer request tagged "Catchment" whose GROUPID field is marked as
            ' required to exist.
            pLayer = pLayers.Create("Catchment", True)
            pFields = pLayer.Fields
            pField = pFields.Create("GROUPID", ApField.ApFieldMustExist.apMustExist)
            pFields.Add(pField, pField.TagName)
            pLayers.Add(pLayer, pLayer.TagName)
            ' sFields maps the layer tag to the user's input value, which ties the requested layer
            ' description to the actual data being resolved.
            sFields.Add(pLayer.TagName, pCatchmentValue)

            ' Resolves the requested layers against the input value; a non-empty strMessage
            ' signals that resolution failed.
            apLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, sFields, strMessage, Nothing, "", False)

            ' A resolution error is reported and the ungroup operation is skipped entirely.
            If strMessage <> "" Then
                message.AddError(2, strMessage)
            Else
                ' Passes the resolved layers, the program debug level, the cancel tracker and the
                ' message list. The operation reports its own failure through strMessage.
                ApHydro.ArcHydroOp.UngroupSelectedCatchments(apLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, strMessage)
                If strMessage <> "" Then message.AddError(2, strMessage)
            End If

        Catch ex As System.Exception
            ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
            ' Exceptions are logged and also added to the tool's messages as an error with their
            ' full text.
            message.AddError(2, ex.ToString)
        End Try
    End Sub
End Class
