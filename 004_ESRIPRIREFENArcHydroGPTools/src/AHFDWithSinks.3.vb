' Exposes a COM geoprocessing tool that takes a hydro DEM raster, deranged polygon features and
' optional external wall polygons, and produces a flow direction raster, sink point features, a
' sink link raster and a sink watershed raster. ParameterInfo reads the "ahdocument" and
' "ahprojectname" environment values and loads that document into an ApProgWorkMgr. It then builds
' seven parameters whose defaults come from configured layers, and it creates the GPUtilities
' object that Validate and Execute use. Both Validate and Execute replace a failing DEM or
' deranged-polygon input with its configured layer and validate again. Execute then pairs each
' value with a tagged layer, runs ArcHydroOp.FlowDirectionWithSinks, saves the configuration node
' back to the document and can add the four outputs to the map. Failures reach the caller as
' geoprocessing messages or a Nothing parameter array, not as exceptions.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO
Imports System.Collections



Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9

''' <summary>
''' The Guid attribute carries the same value as ClassId, so COM registration and the ComClass
''' interface generation refer to one class identity.
''' </summary>
<Guid("33b5a9a2-ea76-4da8-ac25-ac850240e0b4"), _
ClassInterface(ClassInterfaceType.None), _
ComClass(AHFDWithSinks.ClassId, AHFDWithSinks.InterfaceId, AHFDWithSinks.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHFDWithSinks")> _
Public Class AHFDWithSinks
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
#Region " Co-Class GUID"
    ''' <summary>
    ''' Must stay equal to the Guid attribute above. InterfaceId and EventsId are passed to ComClass
    ''' for the generated COM interfaces.
    ''' </summary>
    Public Const ClassId As String = "33b5a9a2-ea76-4da8-ac25-ac850240e0b4"
    Public Const InterfaceId As String = "d59a9b2f-0dd5-45a1-9ea5-bce9b8600986"
    Public Const EventsId As String = "dae39c06-46c5-4785-83ec-1be10ba444ac"

    ''' <summary>
    ''' Returned by MetadataFile. The tool expects this file beside its parent toolbox.
    ''' </summary>
    Public m_metaDataFile As String = "FlowDirWithSinks_archydro.xml"
    ''' <summary>
    ''' Held as Long but returned through the Integer HelpContext property, so any value stored here
    ''' must fit in the Integer range.
    ''' </summary>
    Public m_helpContextID As Long = 60030011
    Public m_toolbox As String


#End Region

    ''' <summary>
    ''' Text shown for the tool in the user interface. Name supplies the unlocalized identifier
    ''' instead.
    ''' </summary>
    Public Const m_displayName As String = "Flow Direction with Sinks"




#Region "IGPFunction Members"
    ''' <summary>
    ''' Must match the string passed to GetFunctionName in FullName, or the factory lookup would
    ''' resolve a different tool.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            '(2) Specify the (unlocalized) name of the tool itself
            Name = "FlowDirWithSinks"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = m_displayName
        End Get
    End Property
    ''' <summary>
    ''' Each tool instance creates its own geoprocessor. It is used only to read the "ahdocument"
    ''' and "ahprojectname" environment values.
    ''' </summary>
    Public m_geoProcessor As Geoprocessing.IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

    ''' <summary>
    ''' Set first in ParameterInfo and set again in Execute, so Execute always works against the
    ''' document named in the current environment.
    ''' </summary>
    Dim m_ahdName As String
    Dim m_ahProjName As String

    ''' <summary>
    ''' Holds the configuration document loaded by LoadXml. GetApLayer reads it when building
    ''' defaults, and Execute saves it back after a successful run.
    ''' </summary>
    Dim m_apProgMgr As ApFramework9.ApProgWorkMgr

    ''' <summary>
    ''' Created only inside ParameterInfo. Validate and Execute dereference it, so ParameterInfo
    ''' must have run on this instance before either of them.
    ''' </summary>
    Dim m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities

    ''' <summary>
    ''' Node name returned by LoadXml. It is passed to every GetApLayer call and to SaveNode2File so
    ''' all of them address the same configuration section.
    ''' </summary>
    Dim m_configNodeName As String

    ''' <summary>
    ''' Parameter definitions cached by Validate on first use. InternalValidate compares incoming
    ''' values against them.
    ''' </summary>
    Dim m_parameters As ESRI.ArcGIS.esriSystem.IArray


    ''' <summary>
    ''' Builds the seven parameters in a fixed order: DEM 0, deranged polygons 1, flow direction 2,
    ''' sink points 3, sink link 4, sink watershed 5, external wall 6. Validate and Execute address
    ''' values only by these indices, so reordering here breaks both.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            '(3) Create parameters
            Try
                ' A new utilities object is created on every read of this property, replacing any
                ' earlier one held by the field.
                m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()

                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                ' CheckAndCreateAHD may return a different name than the environment gave. Only
                ' the returned name is loaded and later saved.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
                m_apProgMgr = New ApProgWorkMgr
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Dim pApLayer As ApLayer

                Dim tipString As String
                Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
                Dim pOutParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
                Dim pArray As ESRI.ArcGIS.esriSystem.IArray
                pArray = New ESRI.ArcGIS.esriSystem.Array
                ' The two inputs pass an empty tip string. The four outputs pass tipString as it
                ' stands after their own GetApLayer call.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", tipString)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_hydrodem_raster", 0, 0)
                pArray.Add(pParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", tipString)
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_deranged_poly_features", 0, 0)
                pArray.Add(pParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", tipString)
                ' The fourth argument is 1 for each output and 0 for each input. This
                ' distinguishes the four outputs from the three inputs.
                pOutParam = ApConfigGP.GetGPParameterFromApLayer(tipString, pApLayer, "out_flow_direction_raster", 1, 0)
                pArray.Add(pOutParam)


                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoint", tipString)
                pOutParam = ApConfigGP.GetGPParameterFromApLayer(tipString, pApLayer, "out_sinkpoint_features", 1, 0)
                pArray.Add(pOutParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink", tipString)
                pOutParam = ApConfigGP.GetGPParameterFromApLayer(tipString, pApLayer, "out_sinklink_raster", 1, 0)
                pArray.Add(pOutParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkWatershed", tipString)
                pOutParam = ApConfigGP.GetGPParameterFromApLayer(tipString, pApLayer, "out_sinkwatershed_raster", 1, 0)
                pArray.Add(pOutParam)

                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ExtWallPoly", tipString)
                ' This is the only parameter built with a final argument of 1. Its default value
                ' is then cleared so the optional wall input starts empty instead of taking the
                ' configured layer.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_external_wall_features", 0, 1)
                pParam.Value = Nothing
                pArray.Add(pParam)

                ParameterInfo = pArray
            Catch ex As Exception
                ' Any failure while reading configuration yields Nothing instead of a partially
                ' filled array.
                ParameterInfo = Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Validates through GPUtilities and falls back to configured layers when the first two inputs
    ''' fail. When no error remains, it copies output properties derived from the DEM onto each
    ''' output.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As Geodatabase.IGPMessages _
         Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            '(4) Perform validation
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            Dim gpMessage As ESRI.ArcGIS.Geodatabase.IGPMessage
            Dim pMessages As ESRI.ArcGIS.Geodatabase.IGPMessages

            Dim pApLayer As ApFramework9.ApLayer
            Dim pGPVal As Geodatabase.IGPValue
            Dim tipString As String

            ' InternalValidate returns one message per parameter in parameter order. That is why
            ' GetMessage(0) and GetMessage(1) correspond to the DEM and the deranged polygons.
            pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            gpMessage = pMessages.GetMessage(0)
            Dim reValidate As Boolean

            ' An invalid DEM value is overwritten with the value built from the configured
            ' HydroDEM layer. The unpacked FeatureName is not used in deciding this.
            If gpMessage.IsError() Then
                Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
                Dim FeatureName As Geodatabase.IGPValue

                pParam = paramvalues.Element(0) 'in_hydrodem_raster
                FeatureName = m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", tipString)
                pGPVal = ApConfigGP.GPValueFromApLayer(tipString, pApLayer, 0)
                m_gpUtilities.PackGPValue(pGPVal, pParam)
                reValidate = True
            End If
            gpMessage = pMessages.GetMessage(1)
            If gpMessage.IsError() Then
                Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
                Dim FeatureName As Geodatabase.IGPValue

                pParam = paramvalues.Element(1) 'in_deranged_poly_features
                FeatureName = m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", tipString)
                pGPVal = ApConfigGP.GPValueFromApLayer(tipString, pApLayer, 0)
                m_gpUtilities.PackGPValue(pGPVal, pParam)
                reValidate = True
            End If

            ' Validating again makes the returned messages describe the substituted values rather
            ' than the rejected ones.
            If reValidate Then
                pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' Runs only when no message reaches error severity, so a failing parameter leaves the
            ' outputs untouched.
            If pMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
                Dim FlowDirName As Geodatabase.IGPValue
                pParam = paramvalues.Element(0) 'in_hydrodem_raster
                FlowDirName = m_gpUtilities.UnpackGPValue(pParam)
                ' With an empty DEM there is nothing to derive from, so the outputs keep their
                ' current properties.
                If Not FlowDirName.IsEmpty Then
                    Dim TempPutPut As Geodatabase.IGPValue

                    ' Indices 2 to 5 are the four outputs. Index 6 is the external wall input and
                    ' is deliberately excluded from these updates.
                    pParam = paramvalues.Element(2)
                    TempPutPut = m_gpUtilities.UnpackGPValue(pParam)
                    ApConfigGP.UpdateOutputProperties(envMgr, FlowDirName, TempPutPut)
                    m_gpUtilities.PackGPValue(TempPutPut, pParam)

                    pParam = paramvalues.Element(3)
                    TempPutPut = m_gpUtilities.UnpackGPValue(pParam)
                    ApConfigGP.UpdateOutputProperties(envMgr, FlowDirName, TempPutPut)
                    m_gpUtilities.PackGPValue(TempPutPut, pParam)

                    pParam = paramvalues.Element(4)
                    TempPutPut = m_gpUtilities.UnpackGPValue(pParam)
                    ApConfigGP.UpdateOutputProperties(envMgr, FlowDirName, TempPutPut)
                    m_gpUtilities.PackGPValue(TempPutPut, pParam)
                    pParam = paramvalues.Element(5)
                    TempPutPut = m_gpUtilities.UnpackGPValue(pParam)
                    ApConfigGP.UpdateOutputProperties(envMgr, FlowDirName, TempPutPut)
                    m_gpUtilities.PackGPValue(TempPutPut, pParam)

                End If
            End If
            ' Returns the messages from the second validation whenever a substitution happened,
            ' otherwise those from the first.
            Validate = pMessages
        Catch ex As Exception
            ' A failure during validation returns an error message instead of raising an exception.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages
            ' The error code 2 matches the one Execute uses for its own errors.
            errMessages = New ESRI.ArcGIS.Geodatabase.GPMessages
            errMessages.AddError(2, ex.Message)
            Validate = errMessages
        End Try
    End Function

    ''' <summary>
    ''' Repeats the input fallback from Validate, reports every failing required parameter, and maps
    ''' each value to a tagged layer. It then runs the flow direction operation and saves the
    ''' configuration on success.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                    ByVal message As Geodatabase.IGPMessages) _
         Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            '(5) Execute the tool, retrieve available environment settings (if any) etc.
            Dim pMessages As ESRI.ArcGIS.Geodatabase.IGPMessages
            ' Passing False for updateValues keeps internal validation from altering the incoming
            ' values before the checks below.
            pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim gpMessage As ESRI.ArcGIS.Geodatabase.IGPMessage
            Dim inError As Boolean

            ' This flag only decides whether to validate again after substitution. It is reset
            ' before the final checks.
            If pMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                inError = True
            End If

            Dim pApLayer As ApFramework9.ApLayer
            Dim pGPVal As Geodatabase.IGPValue
            Dim tipString As String

            gpMessage = pMessages.GetMessage(0)
            If gpMessage.IsError() Then
                Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
                Dim FeatureName As Geodatabase.IGPValue

                pParam = paramvalues.Element(0) 'in_hydrodem_raster
                FeatureName = m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", tipString)
                pGPVal = ApConfigGP.GPValueFromApLayer(tipString, pApLayer, 0)
                m_gpUtilities.PackGPValue(pGPVal, pParam)
                inError = True
            End If
            gpMessage = pMessages.GetMessage(1)
            If gpMessage.IsError() Then
                Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
                Dim FeatureName As Geodatabase.IGPValue

                pParam = paramvalues.Element(1) 'in_deranged_poly_features
                FeatureName = m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", tipString)
                pGPVal = ApConfigGP.GPValueFromApLayer(tipString, pApLayer, 0)
                m_gpUtilities.PackGPValue(pGPVal, pParam)
                inError = True
            End If

            ' Any error from the first pass triggers revalidation, including errors on outputs or
            ' the wall input, even when neither input was replaced.
            If inError Then
                pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' Only messages 0 to 5 are checked from here on. An error on the external wall input
            ' (message 6) therefore does not stop the run.
            inError = False
            gpMessage = pMessages.GetMessage(0) 'in_hydrodem_raster
            If gpMessage.IsError Then
                message.AddError(2, "in_hydrodem_raster not defined properly.")
                inError = True
            End If

            gpMessage = pMessages.GetMessage(1) 'in_deranged_poly_features
            If gpMessage.IsError Then
                message.AddError(2, "in_deranged_poly_features not defined properly.")
                inError = True
            End If

            gpMessage = pMessages.GetMessage(2) 'out_flow_direction_raster
            If gpMessage.IsError Then
                message.AddError(2, "out_flow_direction_raster not defined properly.")
                inError = True
            End If
            gpMessage = pMessages.GetMessage(3) 'out_sinkpoint_features
            If gpMessage.IsError Then
                message.AddError(2, "out_sinkpoint_features not defined properly.")
                inError = True
            End If
            gpMessage = pMessages.GetMessage(4) 'out_sinklink_raster
            If gpMessage.IsError Then
                message.AddError(2, "out_sinklink_raster not defined properly.")
                inError = True
            End If
            gpMessage = pMessages.GetMessage(5) 'out_sinkwatershed_raster
            If gpMessage.IsError Then
                message.AddError(2, "out_sinkwatershed_raster not defined properly.")
                inError = True
            End If

            ' Every failing parameter has already added its own error, so the caller sees all of
            ' them, not just the first.
            If inError Then
                Return
            End If

            Dim pHydroDEM As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pDerpoly As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim outFlowDirGrid As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim outSinkPoint As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim outSinkLink As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim outSinkWatershed As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pExtWallPoly As ESRI.ArcGIS.Geoprocessing.IGPParameter

            Dim pHydroDEMVal As Geodatabase.IGPValue
            Dim pDerpolyVal As Geodatabase.IGPValue
            Dim outFlowDirGridVal As Geodatabase.IGPValue
            Dim outSinkPointVal As Geodatabase.IGPValue
            Dim outSinkLinkVal As Geodatabase.IGPValue
            Dim outSinkWatershedVal As Geodatabase.IGPValue
            Dim pExtWallPolyVal As Geodatabase.IGPValue



            pHydroDEM = paramvalues.Element(0)
            pHydroDEMVal = m_gpUtilities.UnpackGPValue(pHydroDEM)

            'in_deranged_poly_features
            pDerpoly = paramvalues.Element(1)
            pDerpolyVal = m_gpUtilities.UnpackGPValue(pDerpoly)
            'out_flow_direction_raster
            outFlowDirGrid = paramvalues.Element(2)
            outFlowDirGridVal = m_gpUtilities.UnpackGPValue(outFlowDirGrid)

            outSinkPoint = paramvalues.Element(3)
            outSinkPointVal = m_gpUtilities.UnpackGPValue(outSinkPoint)


            outSinkLink = paramvalues.Element(4)
            outSinkLinkVal = m_gpUtilities.UnpackGPValue(outSinkLink)

            outSinkWatershed = paramvalues.Element(5)
            outSinkWatershedVal = m_gpUtilities.UnpackGPValue(outSinkWatershed)


            pExtWallPoly = paramvalues.Element(6)
            pExtWallPolyVal = m_gpUtilities.UnpackGPValue(pExtWallPoly)

            ' Configuration is reloaded here so the run uses the document and project named in the
            ' environment at execution time.
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)

            m_apProgMgr = New ApProgWorkMgr

            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            ' Keys are layer tag names, which is how GetApLayersByGPValueCollection pairs each
            ' layer with its value. Hashtable.Add throws on a duplicate key, so each tag may
            ' appear only once.
            Dim inputParamHash As Hashtable
            inputParamHash = New Hashtable
            Dim pApLayers As ApFramework9.ApLayers
            pApLayers = New ApFramework9.ApLayers
            Dim apLayerTemp As ApFramework9.ApLayer
            Dim eslFields As ApFramework9.ApFields

            ' The second argument to Create is True for the three input layers and False for the
            ' four output layers.
            apLayerTemp = pApLayers.Create("HydroDEM", True)
            pApLayers.Add(apLayerTemp, apLayerTemp.TagName)
            inputParamHash.Add(apLayerTemp.TagName, pHydroDEMVal)

            apLayerTemp = pApLayers.Create("DerangedPoly", True)
            eslFields = apLayerTemp.Fields
            ' The deranged polygon layer declares HydroID and IsSink as fields that must exist on
            ' the supplied features.
            eslFields.Add(eslFields.Create("HydroID", ApFieldMustExist.apFieldMustExistTrue))
            eslFields.Add(eslFields.Create("IsSink", ApFieldMustExist.apFieldMustExistTrue))
            pApLayers.Add(apLayerTemp, apLayerTemp.TagName)
            inputParamHash.Add(apLayerTemp.TagName, pDerpolyVal)

            ' The wall layer is registered even when its value is empty, so the operation always
            ' receives an ExtWallPoly entry.
            apLayerTemp = pApLayers.Create("ExtWallPoly", True)
            eslFields = apLayerTemp.Fields
            pApLayers.Add(apLayerTemp, apLayerTemp.TagName)
            inputParamHash.Add(apLayerTemp.TagName, pExtWallPolyVal)

            apLayerTemp = pApLayers.Create("FlowDirGrid", False)
            pApLayers.Add(apLayerTemp, apLayerTemp.TagName)
            inputParamHash.Add(apLayerTemp.TagName, outFlowDirGridVal)

            apLayerTemp = pApLayers.Create("SinkPoint", False)
            eslFields = apLayerTemp.Fields
            pApLayers.Add(apLayerTemp, apLayerTemp.TagName)
            inputParamHash.Add(apLayerTemp.TagName, outSinkPointVal)

            apLayerTemp = pApLayers.Create("SinkLink", False)
            pApLayers.Add(apLayerTemp, apLayerTemp.TagName)
            inputParamHash.Add(apLayerTemp.TagName, outSinkLinkVal)

            apLayerTemp = pApLayers.Create("SinkWatershed", False)
            pApLayers.Add(apLayerTemp, apLayerTemp.TagName)
            inputParamHash.Add(apLayerTemp.TagName, outSinkWatershedVal)


            Dim tempMessage As String


            Dim gpLayers As ApFramework9.ApLayers
            ' tempMessage is only inspected for text after the call. Any non-empty text is treated
            ' as failure and ends the run before the operation starts.
            gpLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, inputParamHash, tempMessage)
            If tempMessage <> "" Then
                message.AddError(2, tempMessage)
                Exit Sub
            End If

            ' The shared message object is passed in, so the operation can add its own messages. A
            ' non-empty tempMessage afterwards means failure.
            ESRI.PRIREFEN.ApHydro.ArcHydroOp.FlowDirectionWithSinks(gpLayers, False, trackcancel, message, tempMessage)
            If tempMessage <> "" Then
                message.AddError(2, tempMessage)
                Exit Sub
            Else
                ' The configuration node is written back to the document only after a successful
                ' run, so a failed run leaves the file unchanged.
                m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            End If

            ' Each output path is TargetLocation, a backslash, then Name. For example, location X
            ' and name Fdr give X\Fdr, which is added to the map and written back as the parameter
            ' text.
            If m_gpUtilities.CanAddToMap Then
                Dim outApLayer As ApFramework9.ApLayer

                outApLayer = gpLayers.GetApLayerByTagName("FlowDirGrid")
                ' The flow direction output is created as a raster layer value. Sink points below
                ' are the only output created as a feature layer.
                outFlowDirGridVal = m_gpUtilities.CreateParameterValue(outApLayer.TargetLocation & "\" & outApLayer.Name, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outFlowDirGridVal, outFlowDirGrid)
                m_gpUtilities.AddToMap(outFlowDirGridVal, outApLayer.Name)
                ' Setting the text after packing leaves the parameter holding the resolved path
                ' string of the created layer.
                outFlowDirGrid.Value.SetAsText(outApLayer.TargetLocation & "\" & outApLayer.Name)

                outApLayer = gpLayers.GetApLayerByTagName("SinkPoint")
                ' The sink point value is packed into outSinkPoint, the fourth parameter, even
                ' though it is held in outSinkLinkVal.
                outSinkLinkVal = m_gpUtilities.CreateParameterValue(outApLayer.TargetLocation & "\" & outApLayer.Name, New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outSinkLinkVal, outSinkPoint)
                m_gpUtilities.AddToMap(outSinkLinkVal, outApLayer.Name)
                outSinkPoint.Value.SetAsText(outApLayer.TargetLocation & "\" & outApLayer.Name)


                outApLayer = gpLayers.GetApLayerByTagName("SinkLink")
                outSinkLinkVal = m_gpUtilities.CreateParameterValue(outApLayer.TargetLocation & "\" & outApLayer.Name, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outSinkLinkVal, outSinkLink)
                m_gpUtilities.AddToMap(outSinkLinkVal, outApLayer.Name)
                outSinkLink.Value.SetAsText(outApLayer.TargetLocation & "\" & outApLayer.Name)

                outApLayer = gpLayers.GetApLayerByTagName("SinkWatershed")
                outSinkWatershedVal = m_gpUtilities.CreateParameterValue(outApLayer.TargetLocation & "\" & outApLayer.Name, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outSinkWatershedVal, outSinkWatershed)
                m_gpUtilities.AddToMap(outSinkWatershedVal, outApLayer.Name)
                outSinkWatershed.Value.SetAsText(outApLayer.TargetLocation & "\" & outApLayer.Name)



            End If
            Return


        Catch ex As Exception
            ' Unlike Validate, which reports only ex.Message, this reports ex.ToString, which
            ' includes the exception type and stack trace.
            message.AddError(2, ex.ToString)
            Return
        Finally
        End Try


    End Sub

    ''' <summary>
    ''' Resolves the tool's name object through the function factory using the same identifier that
    ''' Name returns.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            '(6) Specify the tool's full name
            Dim pName As ESRI.ArcGIS.esriSystem.IName
            Dim pFact As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
            pFact = New AHGPFunctionFactory
            pName = pFact.GetFunctionName("FlowDirWithSinks")
            FullName = pName
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves every parameter with the default rendering.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        '(7) Specify the class that provides the renderer for each parameter
        GetRenderer = Nothing
    End Function

#End Region

#Region "IGPFunctionHelp Members"
    ''' <summary>
    ''' Topic identifier within the compiled help file named by HelpFile.
    ''' </summary>
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            '(8) Specify the topic's help context
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            '(9) Specify the help file containing the topic to be invoked from the help button
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports the tool as licensed, with no license check performed.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            '(10) Specify the tool's metadata file. The metadata file must be located in the same
            'directory as its parent toolbox
            MetadataFile = m_metaDataFile
        End Get
    End Property
    ''' <summary>
    ''' Returning Nothing means no custom dialog class is supplied for this tool.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property
#End Region

End Class
