' Defines an ArcGIS geoprocessing tool that wraps the Arc Hydro stream segmentation operation,
' taking a stream raster, a flow direction raster and optional sink watershed and sink link
' rasters, and producing a stream link raster. ParameterInfo builds five raster parameters in a
' fixed order. It works in one of two modes: as bare placeholders cached in m_parametersInit while
' m_iInitTool keeps its starting value, or resolved from the Arc Hydro project configuration once
' the first UpdateParameters call sets m_iInitTool to 0. Validate and UpdateParameters keep
' m_parameters as the reference list for InternalValidate. Execute checks the Spatial Analyst
' license and revalidates, filling in unresolved inputs from configuration. It then maps the
' values by tag name into ApLayers, runs ArcHydroOp.StreamSegmentation and can add the output to
' the map.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro


''' <summary>
''' COM-visible class with a fixed Guid and ProgId; through IGPFunction2 the geoprocessing framework
''' drives it by calling ParameterInfo, Validate, UpdateParameters and Execute.
''' </summary>
<ComVisible(True)> <Guid("47ce27e7-4b7e-47e2-95d4-8d2e929da277")> <ProgId("ArcHydroGPTools.AHStreamSegmentation")> Public Class AHStreamSegmentation
    Implements IGPFunction2

#Region "COM GUIDs"
    ''' <summary>
    ''' Same value as the Guid attribute on the class, so the two must be changed together.
    ''' </summary>
    Public Const ClassId As String = "47ce27e7-4b7e-47e2-95d4-8d2e929da277"
    Public Const InterfaceId As String = "98508817-2aac-40f0-a532-89f6c23fed47"
    Public Const EventsId As String = "f9abfbdc-f282-4749-8956-762e37f0997d"
#End Region

#Region "Class constructor"
    Sub New()

    End Sub
    Private m_metaDataFile As String = "StreamSegmentation_archydro.xml" 'get the full name from the project properties
    ''' <summary>
    ''' Exposed through the Integer HelpContext property; the value fits in the Integer range, so
    ''' the narrowing there succeeds.
    ''' </summary>
    Private m_helpContextID As Long = 60030016 'define in the HTML helpfile
    ''' <summary>
    ''' Used for packing and unpacking parameter values and for InternalValidate; ParameterInfo
    ''' recreates it if it has been set to Nothing.
    ''' </summary>
    Private m_gpUtilities As GPUtilities = New GPUtilities
    Private m_parameters As IArray
    ''' <summary>
    ''' Arc Hydro program manager, taken from the current map or, failing that, created by loading
    ''' ArcHydroTools.xml.
    ''' </summary>
    Private m_apProgMgr As ApFramework.ApProgworkMgr
    ''' <summary>
    ''' Set by loadXML when a fresh manager is created, and passed to every configuration lookup.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Only its AddOutputsToMap flag is read, to decide whether Execute adds the output to the map.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Positions of each parameter in the array, assigned in ParameterInfo to match the order in
    ''' which parameters are added.
    ''' </summary>
    Private m_SinkLnkIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_strIndex As Integer
    Private m_SinkWshdIndex As Integer
    Private m_strLinkIndex As Integer
    ''' <summary>
    ''' -9999 marks init mode, where parameters are built without configuration lookups and then
    ''' cached; the first UpdateParameters call sets it to 0, and it stays 0 for the life of the
    ''' object.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Parameter list cached in init mode, so repeated ParameterInfo calls return the same array
    ''' instead of rebuilding it.
    ''' </summary>
    Private m_parametersInit As IArray
#End Region

#Region "IGPFunction2 Members"
    ''' <summary>
    ''' Must match the name FullName asks the factory for, or the function name would not resolve
    ''' back to this tool.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "StreamSegmentation"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Stream Segmentation"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory

            Return CType(factory.GetFunctionName("StreamSegmentation"), IName)
        End Get
    End Property


    ''' <summary>
    ''' Returning Nothing leaves output rendering to the framework default.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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
    ''' Reports licensed unconditionally; the Spatial Analyst license is checked at the start of
    ''' Execute instead.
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
    ''' Nothing means the framework shows its standard tool dialog.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the five-parameter list. In execute mode each layer definition is looked up in the
    ''' Arc Hydro configuration; in init mode plain raster placeholders are used and the result is
    ''' cached.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

            Try
                'Init apProgMgr
                If m_iInitTool = 0 Then
                    'call this only for Execute part
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilities
                    End If
                    ' Looks for a program manager registered in the map. If none exists, a new one
                    ' loads ArcHydroTools.xml from the application path, which also fills
                    ' m_configNodeName.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    'for use if Archydro tools not loaded yet
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApFramework.ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.loadXML(m_ahdName)
                    Else
                        ' The map element name acts as the project name that later GetApLayer
                        ' calls use to find configured layers.
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                ElseIf Not m_parametersInit Is Nothing Then
                    'return if same execute tool or init tool has been implemented, the Init tool variables are initialized
                    Return m_parametersInit
                End If

                'For Execute part ADD new parameters
                Dim pParameters As IArray = New ESRI.ArcGIS.esriSystem.Array
                ' These initial instances are replaced by each GetGPParameterFromApLayer result.
                Dim pParam As IGPParameterEdit3 = New GPParameter
                Dim pParamOut As IGPParameterEdit3 = New GPParameter

                'In_Grid as raster (Diffno) 
                Dim pApLayer As ApFramework.ApLayer
                Dim sName As String
                If m_iInitTool = 0 Then
                    ' Execute mode: the StreamGrid definition comes from configuration, and sName
                    ' receives the configured layer name.
                    pApLayer = ApConfigGP.GetApLayer(
                    m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "StreamGrid", sName, _
                    True, ApFramework.ApLayer.ApLayerType.NONE, esriGeometryType.esriGeometryPoint, _
                    ApFramework.ApLayer.ApHas.NONE, ApFramework.ApLayer.ApHas.NONE, Nothing)
                Else
                    ' Init mode: a bare ApLayer carrying only its tag and raster type, with no
                    ' configuration lookup.
                    pApLayer = New ApFramework.ApLayer
                    pApLayer.tagname = "StreamGrid"
                    pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.RASTER
                End If
                ' Inputs get an empty default name; the index constants below must stay in step
                ' with this Add order.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "Input_Stream_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                pParameters.Add(pParam)
                m_strIndex = 0  'this is important as the index will be used in Update parameters to toggle Display output 

                'flowdir grid
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(
                    m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "FlowDirGrid", sName, _
                    True, ApFramework.ApLayer.ApLayerType.NONE, esriGeometryType.esriGeometryPoint, _
                    ApFramework.ApLayer.ApHas.NONE, ApFramework.ApLayer.ApHas.NONE, Nothing)
                Else
                    pApLayer = New ApFramework.ApLayer
                    pApLayer.tagname = "FlowDirGrid"
                    pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.RASTER
                End If
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "Input_Flow_Direction_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                pParameters.Add(pParam)
                m_flowDirIndex = 1

                'Stream Link
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(
                    m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "StreamLink", sName, _
                    True, ApFramework.ApLayer.ApLayerType.NONE, esriGeometryType.esriGeometryPoint, _
                    ApFramework.ApLayer.ApHas.NONE, ApFramework.ApLayer.ApHas.NONE, Nothing)
                Else
                    pApLayer = New ApFramework.ApLayer
                    pApLayer.tagname = "StreamLink"
                    pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.RASTER
                End If
                ' Only the output receives sName, the name just resolved for StreamLink, so it
                ' opens with a configured default name; in init mode sName is never assigned.
                pParamOut = ApConfigGP.GetGPParameterFromApLayer(sName, pApLayer, "Output_Stream_Link_Raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                pParameters.Add(pParamOut)
                m_strLinkIndex = 2

                'In_Grid SinkSheds (Diffno) 
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(
                    m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "SinkWatershedGrid", sName, _
                    True, ApFramework.ApLayer.ApLayerType.NONE, esriGeometryType.esriGeometryPoint, _
                    ApFramework.ApLayer.ApHas.NONE, ApFramework.ApLayer.ApHas.NONE, Nothing)
                Else
                    pApLayer = New ApFramework.ApLayer
                    pApLayer.tagname = "SinkWatershedGrid"
                    pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.RASTER
                End If
                'IS OPTIONAL
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "Input_Sink_Watershed_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, m_iInitTool)
                ' Cleared so the optional input starts empty; Execute treats an empty value as not
                ' supplied.
                pParam.Value = Nothing
                pParameters.Add(pParam)
                m_SinkWshdIndex = 3

                'Sink link
                If m_iInitTool = 0 Then
                    pApLayer = ApConfigGP.GetApLayer(
                    m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "SinkLink", sName, _
                    True, ApFramework.ApLayer.ApLayerType.NONE, esriGeometryType.esriGeometryPoint, _
                    ApFramework.ApLayer.ApHas.NONE, ApFramework.ApLayer.ApHas.NONE, Nothing)
                Else
                    pApLayer = New ApFramework.ApLayer
                    pApLayer.tagname = "SinkLink"
                    pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.RASTER
                End If
                'IS OPTIONAL
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "Input_Sink_Link_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, m_iInitTool)
                pParam.Value = Nothing
                pParameters.Add(pParam)
                ' Sink link is the fifth and last parameter, at position 4.
                m_SinkLnkIndex = 4

                ' Only init-mode lists are cached; execute-mode lists are rebuilt from
                ' configuration on each call.
                If Not m_iInitTool = 0 Then
                    'save it in m_parametersInit
                    m_parametersInit = pParameters
                End If

                Return pParameters
            Catch ex As Exception
                ' The error is logged, and the property then returns Nothing.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a full collection and waits for finalizers on every exit, whether it
                ' succeeded or failed.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' m_parameters is the reference list that InternalValidate checks against. UpdateParameters
    ''' runs first so that any defaults it fills in get validated too. On an exception the error is
    ''' logged and returned as a message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            If updateValues Then
                ' UpdateParameters replaces m_parameters with paramvalues, so the validation below
                ' runs against the values it has just updated.
                UpdateParameters(paramvalues, envMgr)
            End If

            Dim valMessages As IGPMessages = CType(m_gpUtilities, IGPUtilities).InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, valMessages)
            Return valMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Order of steps: license check, validation, program manager setup, replacing failed required
    ''' inputs with configured layers, revalidation, building tag-keyed layers, running the
    ''' operation, then optionally adding the output to the map.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            Dim strMsg As String
            'check extension
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(strMsg)
            If Not strMsg = "" Then
                message.AddError(2, strMsg)
                Exit Sub
            End If

            ' Validates without updating values; the code reads the resulting messages by
            ' parameter position, so GetMessage(0) belongs to the stream raster.
            Dim valMessages As IGPMessages = CType(m_gpUtilities, IGPUtilities).InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            'is it possible that there is an error and geoproc was cancelled before? after validate...
            Dim bCancel As Boolean
            If valMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bCancel = True  'if any error was not handled ...
            End If


            'Init apProgMgr
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            'for use if Archydro tools not loaded yet
            If m_apProgMgr Is Nothing Then
                ' Fallback for when no manager is registered in the map, mirroring ParameterInfo.
                m_apProgMgr = New ApFramework.ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.loadXML(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'Modify input to add layername if derived from prj element
            Dim pParamIn As IGPParameter
            Dim sName As String
            ' If the stream raster failed validation, the layer configured under StreamGrid is
            ' packed into the parameter instead, and a revalidation is requested.
            If valMessages.GetMessage(0).IsError Then
                pParamIn = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(pParamIn)
                Dim pApLayer As ApFramework.ApLayer = ApConfigGP.GetApLayer(
                    m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "StreamGrid", sName, _
                    True, ApFramework.ApLayer.ApLayerType.NONE, esriGeometryType.esriGeometryPoint, _
                    ApFramework.ApLayer.ApHas.NONE, ApFramework.ApLayer.ApHas.NONE, Nothing)
                Dim pValBase As IGPValue = ApConfigGP.GPValueFromApLayer(sName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pValBase, pParamIn)
                bCancel = True  'to revalidate after...
            End If

            'REPEAT
            If valMessages.GetMessage(1).IsError Then
                ' Same substitution for the flow direction raster at position 1, using the
                ' FlowDirGrid configuration.
                pParamIn = paramvalues.Element(1)
                m_gpUtilities.UnpackGPValue(pParamIn)
                Dim pApLayer As ApFramework.ApLayer = ApConfigGP.GetApLayer(
                    m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "FlowDirGrid", sName, _
                    True, ApFramework.ApLayer.ApLayerType.NONE, esriGeometryType.esriGeometryPoint, _
                    ApFramework.ApLayer.ApHas.NONE, ApFramework.ApLayer.ApHas.NONE, Nothing)
                Dim pValBase As IGPValue = ApConfigGP.GPValueFromApLayer(sName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pValBase, pParamIn)
                bCancel = True  'to revalidate after...
            End If

            ' Revalidates so that any substituted values are checked before their errors are
            ' reported.
            If bCancel Then
                'revalidate
                valMessages = CType(m_gpUtilities, IGPUtilities).InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            'CHECK ERROR present via message
            bCancel = False
            ' bCancel is reset so that only errors remaining after revalidation stop the run; each
            ' failing required parameter adds its own message.
            If valMessages.GetMessage(0).IsError Then
                message.AddError(2, "Input_Stream_Raster not defined properly.")
                bCancel = True  'if any error was not handled ...
            End If
            If valMessages.GetMessage(1).IsError Then
                message.AddError(2, "Input_Flow_Direction_Raster not defined properly.")
                bCancel = True  'if any error was not handled ...
            End If
            If valMessages.GetMessage(2).IsError Then
                message.AddError(2, "Output_Link_Raster not defined properly.")
                bCancel = True  'if any error was not handled ...
            End If
            ' Stops only after all three checks, so every failing parameter is reported in one
            ' run.
            If bCancel = True Then Exit Sub

            ' Values are unpacked by position, in the same order ParameterInfo added them.
            pParamIn = paramvalues.Element(0)
            Dim pParamIn0r As IGPValue = CType(m_gpUtilities, IGPUtilities).UnpackGPValue(pParamIn)
            pParamIn = paramvalues.Element(1)
            Dim pParamIn1r As IGPValue = CType(m_gpUtilities, IGPUtilities).UnpackGPValue(pParamIn)
            Dim pParamOut0 As IGPParameter = paramvalues.Element(2)
            Dim pParamOut0r As IGPValue = CType(m_gpUtilities, IGPUtilities).UnpackGPValue(pParamOut0)
            pParamIn = paramvalues.Element(3)
            Dim pParamSinkWshedfldrOut1r As IGPValue = CType(m_gpUtilities, IGPUtilities).UnpackGPValue(pParamIn)
            pParamIn = paramvalues.Element(4)
            Dim pParamSinkfldrOutLink As IGPValue = CType(m_gpUtilities, IGPUtilities).UnpackGPValue(pParamIn)

            'handle optional
            Dim bSinkwshd As Boolean
            Dim bSinkLnk As Boolean
            ' Nothing or an empty value means the optional raster was not supplied. For example,
            ' if Sink Watershed is left blank, bSinkwshd becomes True and SinkWatershedGrid is
            ' left out of the layer set.
            If pParamSinkWshedfldrOut1r Is Nothing Then
                bSinkwshd = True
            ElseIf pParamSinkWshedfldrOut1r.IsEmpty = True Then
                bSinkwshd = True
            End If
            If pParamSinkfldrOutLink Is Nothing Then
                bSinkLnk = True
            ElseIf pParamSinkfldrOutLink.IsEmpty = True Then
                bSinkLnk = True
            End If
            'll pass a hashtable for parameters values so it does again input values...
            Dim hsValue As Hashtable = New Hashtable
            ' apLayers and hsValue share the same tag names as keys, so each layer definition can
            ' be paired with its parameter value.
            Dim apLayers As ApFramework.ApLayers = New ApFramework.ApLayers
            Dim apL As ApFramework.ApLayer

            Dim apLOut As ApFramework.ApLayers

            ' Inputs are created as existing layers; the StreamLink output below is created with
            ' the RASTER type and the CREATE flag.
            apL = apLayers.Create("StreamGrid", True)
            apLayers.Add(apL, apL.TagName)
            hsValue.Add(apL.TagName, pParamIn0r)
            apL = apLayers.Create("FlowDirGrid", True)
            apLayers.Add(apL, apL.TagName)
            hsValue.Add(apL.TagName, pParamIn1r)
            apL = apLayers.Create("StreamLink", False, ApFramework.ApLayer.ApLayerType.RASTER, ApFramework.ApLayer.ApLayerCreation.CREATE)
            apLayers.Add(apL, apL.TagName)
            hsValue.Add(apL.TagName, pParamOut0r)
            If bSinkwshd = False Then
                apL = apLayers.Create("SinkWatershedGrid", True)
                apLayers.Add(apL, apL.TagName)
                hsValue.Add(apL.TagName, pParamSinkWshedfldrOut1r)
            End If
            If bSinkLnk = False Then
                apL = apLayers.Create("SinkLink", True)
                apLayers.Add(apL, apL.TagName)
                hsValue.Add(apL.TagName, pParamSinkfldrOutLink)
            End If
            ' Resolves the tagged definitions and values into concrete layers for this project; a
            ' non-empty strMsg stops the run with that error.
            apLOut = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, hsValue, strMsg, Nothing, "", False)
            If Not strMsg = "" Then
                message.AddError(2, strMsg)
                Exit Sub
            End If
            ' Taken before the operation so its data path and name can be used afterwards to add
            ' it to the map.
            Dim pApLayerOut As ApFramework.ApLayer = apLOut.GetApLayerByTagName("StreamLink")


            ' The operation reports failure through strMsg, which is checked next.
            ArcHydroOp.StreamSegmentation(apLOut, trackcancel, message, strMsg)

            If Not strMsg = "" Then
                message.AddError(2, strMsg)
                Exit Sub
            ElseIf m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                ' A new raster layer value built from the created output's data path replaces the
                ' unpacked value, so the map layer and the parameter both point at the written
                ' raster.
                pParamOut0r = m_gpUtilities.CreateParameterValue(pApLayerOut.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pParamOut0r, pParamOut0)
                CType(m_gpUtilities, IGPUtilities).AddToMap(pParamOut0r, pApLayerOut.Name, False, Nothing)
                pParamOut0.Value.SetAsText(pApLayerOut.FullDataPathFC)
            End If

        Catch ex As Exception
            ' Any exception becomes an error message carrying the full exception text, stack trace
            ' included.
            message.AddError(2, ex.ToString)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Called by Validate with the messages from InternalValidate; exceptions are logged rather
    ''' than raised.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
                'Modify error messages as required
            Else
                'Modify warning or informative messages as required
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The first call switches the tool into execute mode, rebuilds the parameters from
    ''' configuration and copies defaults into empty leading entries. Every call then stores
    ''' paramvalues and refreshes the output link properties from the stream raster.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            'Init apProgMgr
            If Not m_iInitTool = 0 Then
                'call this only for Execute part
                'changed for gp class ll keep as member variable
                m_iInitTool = 0

                'reset m_parameters
                m_parameters = Me.ParameterInfo
                'll need to reset it. if previous value change will need to use stored parameters
                If Not m_parameters Is Nothing Then
                    Dim j As Integer
                    ' Copies configured default text into paramvalues until it reaches the first
                    ' non-empty entry. For example, if entry 0 is empty and entry 1 is filled,
                    ' entry 0 gets its default and the loop stops at 1, leaving entries 1 to 4
                    ' unchanged.
                    For j = 0 To m_parameters.Count - 1
                        Dim pParamToUpdate As IGPParameter3 = paramvalues.Element(j)
                        Dim pParamToUpdategp As IGPValue = CType(m_gpUtilities, IGPUtilities).UnpackGPValue(pParamToUpdate)
                        If Not pParamToUpdategp.GetAsText = "" Then
                            Exit For
                        End If
                        Dim pParamCopy As IGPParameter = m_parameters.Element(j)
                        Dim pParamCopygp As IGPValue = CType(m_gpUtilities, IGPUtilities).UnpackGPValue(pParamCopy)
                        pParamToUpdategp.SetAsText(pParamCopygp.GetAsText)
                        CType(m_gpUtilities, IGPUtilities).PackGPValue(pParamToUpdategp, pParamToUpdate)

                    Next
                End If
            End If

            'save a copy of parameters for next call...
            m_parameters = paramvalues

            'toggle visibility for outlink depends on StreamSheds
            Dim pParamIn0 As IGPParameter = paramvalues.Element(m_strIndex)
            Dim pParamIn0r As IGPValue = CType(m_gpUtilities, IGPUtilities).UnpackGPValue(pParamIn0)
            'change the code for below to toggle property link raster is different from stream raster based in its design
            If Not pParamIn0r.IsEmpty Then
                Dim pParamfldr As IGPParameter = paramvalues.Element(m_strLinkIndex)
                Dim pParamfldrrfinal As IGPValue = CType(m_gpUtilities, IGPUtilities).UnpackGPValue(pParamfldr)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, pParamIn0r, pParamfldrrfinal)
                CType(m_gpUtilities, IGPUtilities).PackGPValue(pParamfldrrfinal, pParamfldr)
            End If
        Catch ex As Exception
            ' Errors are logged, and the parameters keep whatever changes were made before the
            ' failure.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

#Region "IGPFunction2 function to eliminate if not needed"
    Private ReadOnly Property IGPFunction2_DialogCLSID() As UID
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get

        End Get
    End Property

    Private Sub IGPFunction2_Execute(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

    End Sub

    Private ReadOnly Property IGPFunction2_FullName() As IName
        Get

        End Get
    End Property

    Private Function IGPFunction2_GetRenderer(ByVal pParam As IGPParameter) As Object

    End Function

    Private ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile() As String
        Get

        End Get
    End Property

    Private Function IGPFunction2_IsLicensed() As Boolean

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

    Private Function IGPFunction2_Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages

    End Function

#End Region


End Class
