' Builds a combined link raster from a stream link raster and a sink link raster, handing the
' combining work itself to ArcHydroOp.CombineStreamLinkAndSinkLink. ParameterInfo reads the
' "ahdocument" and "ahprojectname" environment values and loads that document through an
' ApProgWorkMgr. It then defines three parameters: stream link input, sink link input and link
' grid output, with defaults taken from the StreamLink, SinkLink and LinkGrid layers of the loaded
' configuration. Validate and Execute both run internal validation, replace any input that reports
' an error with its configured layer, and validate again. Execute then maps the parameter values
' onto tagged ApLayers, runs the operation, saves the configuration node back to the document and
' may add the output to the map. The ApProgWorkMgr is state shared by all these methods: it is
' recreated on demand by EnsureApProgMgr and released in Execute's Finally block.
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApHydro
'======================================================
'Name: CombineStreamLinkAndSinkLink
'Purpose: combine sink links to the stream link grids so that given a raster cell
'		you could know if it is a stream or a sink
'   Inputs - 
'       Stream Link raster grid
'       Sink Link raster grid
'   Outputs - 
'       Stream Link and Sink link raster grid
'======================================================
''' <summary>
''' These three GUIDs are the class, interface and event IDs under which the tool is registered with
''' COM; changing any of them changes its COM identity.
''' </summary>
<ComClass("1736d3fa-bc57-4a59-bc7c-4d256b2825b7", "914c7e3f-af3c-488f-8d47-912aa35078d2", "be4feb40-b047-40f1-b960-cd3d13d1ed13")> _
Public Class AHCombineStreamLinkAndSinkLink
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    'Misc
    Private m_geoProcessor As IGeoProcessor
    ''' <summary>
    ''' Created only in ParameterInfo; Validate and Execute use it without creating it, so
    ''' ParameterInfo must have run first. Validate guarantees this by reading ParameterInfo when
    ''' m_parameters is still Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities3
    ''' <summary>
    ''' Parameter definitions cached on the first Validate call. Execute passes them to
    ''' InternalValidate without filling them itself, so Execute depends on an earlier Validate.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String
    Private m_helpContextID As Long
    ''' <summary>
    ''' Holds the document read from the environment. After ParameterInfo it holds whatever
    ''' CheckAndCreateAHD returned for that value.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Created in ParameterInfo, recreated by EnsureApProgMgr and again in Execute, and released
    ''' and set to Nothing when Execute finishes.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' The result of LoadXml. Every GetApLayer lookup and the final SaveNode2File call are keyed on
    ''' it, so it must come from the same manager instance that uses it.
    ''' </summary>
    Private m_configNodeName As String

    Public Sub New()
        m_metaDataFile = "CombineStreamLinkAndSinkLink_archydro.xml"
        ' Returned unchanged by HelpContext.
        m_helpContextID = 60030017
        m_geoProcessor = New GeoProcessor
    End Sub
    ''' <summary>
    ''' Rebuilds the manager after Execute has released it. It reloads from m_ahdName as last stored
    ''' and does not reread the environment, so it uses the document seen at the last ParameterInfo
    ''' or Execute.
    ''' </summary>
    Private Sub EnsureApProgMgr()
        If m_apProgMgr Is Nothing Then
            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
        End If
    End Sub
    '======================================================
    'Interface implementation
    '======================================================
#Region "IGPFunction Implementations"
    'Properties
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "CombineStreamLinkAndSinkLink"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Combine Stream Link and Sink Link"
        End Get
    End Property

    ''' <summary>
    ''' The factory is asked for the same string that Name returns, so the two strings must stay
    ''' equal for the function to resolve to this tool.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pFuncFact As IGPFunctionFactory = New AHGPFunctionFactory
            Return pFuncFact.GetFunctionName("CombineStreamLinkAndSinkLink")
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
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
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Each read resets the utilities, environment values and manager, and builds a fresh array.
    ''' The order of the array matters: index 0 is stream link, 1 is sink link and 2 is the output.
    ''' Validate and Execute reach the values only by these indexes.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                m_gpUtilities = New GPUtilities
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                m_ahdName = CheckAndCreateAHD(m_ahdName)
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Dim pParameters As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pParam As IGPParameterEdit
                Dim pOutParam As IGPParameterEdit
                Dim pApLayer As ApFramework9.ApLayer
                ' Passed to every GetApLayer call. Only the output parameter hands it on to
                ' GetGPParameterFromApLayer; both inputs pass an empty name instead.
                Dim tagname As String

                'stream Link raster
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", tagname)
                pParam = GetGPParameterFromApLayer("", pApLayer, "in_streamlink_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pParam)

                'sink Link grid
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink", tagname)
                pParam = GetGPParameterFromApLayer("", pApLayer, "in_sinklink_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pParam)

                'out link grid
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LinkGrid", tagname)
                pOutParam = GetGPParameterFromApLayer(tagname, pApLayer, "out_link_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(pOutParam)


                Return pParameters
            Catch ex As Exception
                ' Any failure while building the parameters yields Nothing rather than an
                ' exception. Validate then stores Nothing, and because m_parameters stays Nothing,
                ' the next Validate call tries ParameterInfo again.
                Return Nothing
            End Try

        End Get
    End Property
    ''' <summary>
    ''' The first InternalValidate call passes True as its fourth argument, so each item's own
    ''' validation also runs. The returned messages line up with the parameters by index: message 0
    ''' belongs to the stream link and message 1 to the sink link.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            EnsureApProgMgr()
            'Call InternalValidate, the fourth arg "True" means to invoke the item's validate method
            Dim pGPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Dim pMsg As IGPMessage
            Dim updated As Boolean
            Dim pGPValue As IGPValue
            Dim pGPParam As IGPParameter

            Dim currentGPValue As IGPValue
            Dim apName As String
            Dim apLayer As ApFramework9.ApLayer

            'Validate stream Link
            pMsg = pGPMessages.GetMessage(0)
            If pMsg.IsError Then
                pGPParam = paramvalues.Element(0)
                currentGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", apName)
                pGPValue = GPValueFromApLayer(apName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pGPParam)
                updated = True
            End If

            'Validate Sink Link
            pMsg = pGPMessages.GetMessage(1)
            If pMsg.IsError Then
                pGPParam = paramvalues.Element(1)
                currentGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink", apName)
                pGPValue = GPValueFromApLayer(apName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pGPParam)
                updated = True
            End If

            ' Runs the validation again so that the returned messages describe the substituted
            ' values and not the rejected ones.
            If updated Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' Runs only when no error remains. It copies properties from the stream link input
            ' (index 0) to the output (index 2) and writes the result back. Nothing is copied if
            ' either value is empty.
            If pGPMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                'Inherit some properties such as extension, ahtarget, etc. from the input grid to the output grid
                Dim inGPValue As IGPValue
                Dim inGPParameter As IGPParameter = paramvalues.Element(0)
                inGPValue = m_gpUtilities.UnpackGPValue(inGPParameter)
                If Not inGPValue.IsEmpty Then
                    Dim outGPValue As IGPValue
                    Dim outGPParameter As IGPParameter
                    outGPParameter = paramvalues.Element(2)
                    outGPValue = m_gpUtilities.UnpackGPValue(outGPParameter)
                    If Not outGPValue.IsEmpty Then
                        UpdateOutputProperties(envMgr, inGPValue, outGPValue)
                        m_gpUtilities.PackGPValue(outGPValue, outGPParameter)
                    End If
                End If
            End If

            Return pGPMessages
        Catch ex As Exception
            ' Errors are returned as a message collection with code 2 rather than thrown, so the
            ' dialog shows the exception text.
            Dim pErrMessages As IGPMessages = New GPMessages
            pErrMessages.AddError(2, ex.ToString)
            Return pErrMessages
        End Try


    End Function
    ''' <summary>
    ''' Both InternalValidate calls here pass False for updating values and for item validation,
    ''' unlike Validate.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pGPMessages As IGPMessages
        Try
            EnsureApProgMgr()
            'Internal validation
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim pMsg As IGPMessage
            Dim hasError As Boolean = False
            Dim pGPValue As IGPValue
            Dim pGPParam As IGPParameter
            Dim currentGPValue As IGPValue
            Dim apName As String
            Dim apLayer As ApFramework9.ApLayer
            ' The flag starts from the overall severity, so any error, including one on the
            ' output, causes the second validation below.
            If pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                hasError = True
            End If

            'Validate stream Link
            pMsg = pGPMessages.GetMessage(0)
            If pMsg.IsError Then
                pGPParam = paramvalues.Element(0)
                currentGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", apName)
                pGPValue = GPValueFromApLayer(apName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pGPParam)
                hasError = True
            End If

            'Validate Sink Link
            pMsg = pGPMessages.GetMessage(1)
            If pMsg.IsError Then
                pGPParam = paramvalues.Element(1)
                currentGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink", apName)
                pGPValue = GPValueFromApLayer(apName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pGPParam)
                hasError = True
            End If

            'Validate again if any error
            If hasError Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            'Exit if any error
            hasError = False
            pMsg = pGPMessages.GetMessage(0)
            If pMsg.IsError Then
                message.AddError(2, "in_streamlink_raster not defined properly.")
                hasError = True
            End If
            pMsg = pGPMessages.GetMessage(1)
            If pMsg.IsError Then
                message.AddError(2, "in_sinklink_raster not defined properly.")
                hasError = True
            End If
            If hasError Then
                Return
            End If

            'Get the parameters
            Dim pGPVaue_LinkGrid As IGPValue
            Dim pGPVaue_SinkLink As IGPValue
            Dim pGPVaue_StreamLink As IGPValue
            Dim pOutFGPParameter As IGPParameter
            pGPParam = paramvalues.Element(0)
            pGPVaue_StreamLink = m_gpUtilities.UnpackGPValue(pGPParam)
            pGPParam = paramvalues.Element(1)
            pGPVaue_SinkLink = m_gpUtilities.UnpackGPValue(pGPParam)
            pOutFGPParameter = paramvalues.Element(2)
            pGPVaue_LinkGrid = m_gpUtilities.UnpackGPValue(pOutFGPParameter)


            ' Rereads the environment and builds a new manager, so the run loads the document
            ' named in the current environment rather than the one loaded during validation.
            ' CheckAndCreateAHD is not applied at this point.
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            If Not m_apProgMgr Is Nothing Then
                ReleaseComObject(m_apProgMgr)
            End If
            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            'Get the input data from GPValue to Apdatalayers
            Dim pGPValueCollection As New Collections.Hashtable
            Dim pApLayers As ApFramework9.ApLayers
            Dim pApLayer As ApFramework9.ApLayer
            Dim pApFields As ApFramework9.ApFields
            pApLayers = New ApFramework9.ApLayers

            'Get all input that related as Applayers type in the local space
            pApLayer = pApLayers.Create("StreamLink", True, 0, 0, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pGPValueCollection.Add(pApLayer.TagName, pGPVaue_StreamLink)
            pApLayer = pApLayers.Create("SinkLink", True, 0, 0, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pGPValueCollection.Add(pApLayer.TagName, pGPVaue_SinkLink)
            pApLayer = pApLayers.Create("LinkGrid", False, 0, 0, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            pApFields = pApLayer.Fields
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pGPValueCollection.Add(pApLayer.TagName, pGPVaue_LinkGrid)

            Dim pOutApLayers As ApFramework9.ApLayers
            ' apName serves as an error out-value here: a non-empty string is reported as an error
            ' and ends the run before any processing.
            pOutApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pGPValueCollection, apName)
            If apName <> "" Then
                message.AddError(2, apName)
                Return
            End If

            'Call ArcHydroOP to do the main part
            ArcHydroOp.CombineStreamLinkAndSinkLink(pOutApLayers, m_apProgMgr.iProgDebug, trackcancel, message, apName)
            If apName <> "" Then
                message.AddError(2, apName)
                Return
            End If

            'Save all updated Applayers to XML files
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            'Output condition
            If m_gpUtilities.CanAddToMap = True Then
                pApLayer = pOutApLayers.GetApLayerByTagName("LinkGrid")
                pGPVaue_LinkGrid = m_gpUtilities.CreateParameterValue(pApLayer.TargetLocation & "\" & pApLayer.Name, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pGPVaue_LinkGrid, pOutFGPParameter)
                m_gpUtilities.AddToMap(pGPVaue_LinkGrid, pApLayer.Name)
                pOutFGPParameter.Value.SetAsText(pApLayer.TargetLocation & "\" & pApLayer.Name)
            End If


        Catch ex As Exception
            ' Exceptions are reported through the message sink with code 2 rather than passed to
            ' the caller.
            message.AddError(2, ex.ToString)
        Finally
            ' Runs on every exit path, including the early returns. Any later Validate or Execute
            ' therefore finds the manager as Nothing and rebuilds it through EnsureApProgMgr.
            If Not m_apProgMgr Is Nothing Then
                ReleaseComObject(m_apProgMgr)
                m_apProgMgr = Nothing
            End If

        End Try



    End Sub
#End Region

End Class
