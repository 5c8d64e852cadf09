' Exposes a geoprocessing tool that builds stream-based flow-direction outputs from a
' flow-direction raster and a stream feature class, with layer definitions taken from a
' configuration document. ParameterInfo reads that document through the "ahdocument" and
' "ahprojectname" environment values and builds seven parameters in a fixed order. Validate and
' Execute read parameters back by that same index. When either of the first two inputs fails
' validation, both methods substitute the layer configured under the matching tag and validate
' again. Execute then pairs every tag name with its parameter value, resolves them into layers,
' reads two numeric settings and calls FlowDirectionWithStreams. On success it adds the outputs to
' the map and saves the configuration node. Execute and Validate depend on m_gpUtilities, which
' only the ParameterInfo getter creates, so that getter must have run first.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.esriSystem

Imports ApFramework9
Imports ESRI.PRIREFEN.ApHydro
Imports System.IO
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports System.Runtime.InteropServices

<ComClass("07f90d9a-9a7c-4376-ac55-61e825ddb9d1", "b9ce21e4-8c46-4043-880a-2822a67016d2", "540ce13d-a98a-4723-800d-c157e40b2e12"), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHFlowDirectionWithStreams")> _
Public Class AHFlowDirectionWithStreams
    Implements IGPFunction

    ''' <summary>
    ''' Path of the configuration document; ParameterInfo replaces the raw environment value with
    ''' the result of CheckAndCreateAHD, while Execute stores the raw environment value.
    ''' </summary>
    Dim m_ahDName As String
    ''' <summary>
    ''' Project name read from the environment and passed to every configuration lookup so layers
    ''' resolve within that project.
    ''' </summary>
    Dim m_ahProjName As String
    Dim m_metaDataFile As String = "FlowDirectionWithStreams_archydro.xml"
    Dim m_helpContextID As Long = 60030022
    ''' <summary>
    ''' Created with the instance and only used here to read environment values.
    ''' </summary>
    Dim m_geoProcessor As IGeoProcessor = New GeoProcessorClass
    ''' <summary>
    ''' Parameter array cached by Validate on first use and handed to every InternalValidate call as
    ''' the parameter definitions; Execute assumes it is already filled.
    ''' </summary>
    Dim m_parameters As IArray
    ''' <summary>
    ''' Node name returned by LoadXml; keys every layer and setting lookup and tells SaveNode2File
    ''' which node to write back.
    ''' </summary>
    Dim m_configNodeName As String
    Dim m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Replaced with a fresh manager each time ParameterInfo or Execute runs, so lookups reflect
    ''' the document as last loaded.
    ''' </summary>
    Dim m_apProgMgr As ApProgWorkMgr

    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Name = "FlowDirectionWithStreams"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            DisplayName = "Flow Direction with Streams"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            ' Each read reloads the document and builds a new array; the order of the Add calls
            ' fixes the indexes 0 to 6 that Validate and Execute use with Element(n).
            Try
                m_gpUtilities = New GPUtilitiesClass

                'Load XML document
                m_ahDName = m_GeoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_GeoProcessor.GetEnvironmentValue("ahprojectname")

                ' The path returned here, not the environment value, is what LoadXml reads.
                m_ahDName = ApConfigGP.CheckAndCreateAHD(m_ahDName)
                m_apProgMgr = New ApProgWorkMgr
                m_configNodeName = m_apProgMgr.LoadXml(m_ahDName)

                Dim ayParams As IArray
                ayParams = New ESRI.ArcGIS.esriSystem.Array

                '// in_flowdir_raster
                Dim pLayer As ApLayer
                Dim pGPParam As IGPParameterEdit
                Dim pOutGPParam As IGPParameterEdit
                Dim strGPLayerName As String

                ' Input parameters are built with an empty first argument, while each output
                ' passes strGPLayerName from its GetApLayer call so it starts from the configured
                ' layer name.
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", strGPLayerName)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_flowdir_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                ayParams.Add(pGPParam)

                '// in_stream_features 
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", strGPLayerName)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_stream_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                ayParams.Add(pGPParam)

                '// out_streamslope_fdr_raster
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StrSlpFdr", strGPLayerName)
                pOutGPParam = ApConfigGP.GetGPParameterFromApLayer(strGPLayerName, pLayer, "out_streamslope_fdr_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                ayParams.Add(pOutGPParam)

                '// out_streamlink_raster
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", strGPLayerName)
                pOutGPParam = ApConfigGP.GetGPParameterFromApLayer(strGPLayerName, pLayer, "out_streamlink_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                ayParams.Add(pOutGPParam)

                '//out_editpoints_features
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "EditPoints", strGPLayerName)
                pOutGPParam = ApConfigGP.GetGPParameterFromApLayer(strGPLayerName, pLayer, "out_editpoints_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                ayParams.Add(pOutGPParam)

                '// out_riverpoints_features
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroRiverPoints", strGPLayerName)
                pOutGPParam = ApConfigGP.GetGPParameterFromApLayer(strGPLayerName, pLayer, "out_riverpoints_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                ayParams.Add(pOutGPParam)


                '// out_drainageline_features
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", strGPLayerName)
                pOutGPParam = ApConfigGP.GetGPParameterFromApLayer(strGPLayerName, pLayer, "out_drainageline_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                ayParams.Add(pOutGPParam)

                ' Resulting order is flow direction, stream, stream-slope raster, stream link,
                ' edit points, river points, drainage line.
                ParameterInfo = ayParams

            Catch ex As Exception
                ' Any failure while reading the document or building parameters yields Nothing
                ' instead of an exception.
                ParameterInfo = Nothing
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Try
            ' Lazily caches the definitions; if the getter failed and returned Nothing, the check
            ' repeats on the next call.
            If (m_parameters Is Nothing) Then _
                m_parameters = ParameterInfo

            ' The code treats message n as the validation result for parameter n, which is why it
            ' reads messages 0 and 1 for the two inputs below.
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Dim message As IGPMessage = messages.GetMessage(0)
            Dim bValueRefreshed As Boolean
            Dim m_inGPValue As IGPValue 'input GP value

            'Get output layer from apLayer collection
            Dim pLayer As ApLayer
            Dim GPParam As IGPParameter
            Dim pGPValue As IGPValue
            Dim strGPLayerName As String

            'flowdirgrid
            If message.IsError Then
                GPParam = paramvalues.Element(0)
                m_inGPValue = m_gpUtilities.UnpackGPValue(GPParam)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", strGPLayerName)
                pGPValue = ApConfigGP.GPValueFromApLayer(strGPLayerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, GPParam)

                bValueRefreshed = True
            End If

            'stream
            message = messages.GetMessage(1)
            If message.IsError Then
                GPParam = paramvalues.Element(1)
                m_inGPValue = m_gpUtilities.UnpackGPValue(GPParam)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", strGPLayerName)
                pGPValue = ApConfigGP.GPValueFromApLayer(strGPLayerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, GPParam)

                bValueRefreshed = True
            End If

            ' Revalidates only after a substitution, so the returned messages describe the
            ' replaced values rather than the originals.
            If (bValueRefreshed = True) Then
                messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If


            ' Output properties are updated only when no message reaches error severity and the
            ' flow-direction input has a value.
            If Not messages.MaxSeverity >= esriGPMessageSeverity.esriGPMessageSeverityError Then
                '// Do post code to update output parameters inside the current workspace environment

                Dim pTargetGPValue As IGPValue

                Dim parameter0 As IGPParameter = paramvalues.Element(0)
                pTargetGPValue = m_gpUtilities.UnpackGPValue(parameter0)
                If Not pTargetGPValue.IsEmpty Then

                    Dim pOutputGPValue As IGPValue
                    Dim pOutputGPParameter As IGPParameter

                    '// Update output parameter 3
                    pOutputGPParameter = paramvalues.Element(2)
                    pOutputGPValue = m_gpUtilities.UnpackGPValue(pOutputGPParameter)

                    ' The flow-direction value and the environment are passed for the two raster
                    ' outputs, parameters 2 and 3; the feature outputs 4 to 6 are not updated
                    ' here.
                    ApConfigGP.UpdateOutputProperties(envMgr, pTargetGPValue, pOutputGPValue)

                    m_gpUtilities.PackGPValue(pOutputGPValue, pOutputGPParameter)

                    '// Update output parameter 4
                    pOutputGPParameter = paramvalues.Element(3)
                    pOutputGPValue = m_gpUtilities.UnpackGPValue(pOutputGPParameter)

                    ApConfigGP.UpdateOutputProperties(envMgr, pTargetGPValue, pOutputGPValue)

                    m_gpUtilities.PackGPValue(pOutputGPValue, pOutputGPParameter)

                    '//=== End Output Properties Code ===

                End If
            End If

            ' In the catch branch the tool reports one error, code 2, carrying the full exception
            ' text instead of the validation messages.
            Validate = messages

        Catch ex As Exception
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.ToString)
            Validate = errMessages
        End Try

    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
        Try

            Dim messages As IGPMessages
            Dim bCheck As Boolean
            Dim message1 As IGPMessage

            ' Same check as Validate, but with updating off; m_parameters and m_gpUtilities must
            ' already be set by an earlier Validate or ParameterInfo call.
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            '//==Begin Validate Code ==
            If messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bCheck = True
            End If

            '//Get output layer from apLayer collection
            Dim pLayer As ApLayer
            Dim pLayers As ApLayers
            Dim GPParamNext As IGPParameter
            Dim pGPValueNext As IGPValue
            Dim strGPLayerName As String


            '//in_flowdir_raster
            message1 = messages.GetMessage(0)
            If message1.IsError Then
                GPParamNext = paramvalues.Element(0)
                pGPValueNext = m_gpUtilities.UnpackGPValue(GPParamNext)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", strGPLayerName)
                pGPValueNext = ApConfigGP.GPValueFromApLayer(strGPLayerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueNext, GPParamNext)

                bCheck = True
            End If

            '//in_stream_features
            message1 = messages.GetMessage(1)
            If message1.IsError Then
                GPParamNext = paramvalues.Element(1)
                pGPValueNext = m_gpUtilities.UnpackGPValue(GPParamNext)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", strGPLayerName)
                pGPValueNext = ApConfigGP.GPValueFromApLayer(strGPLayerName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueNext, GPParamNext)

                bCheck = True
            End If

            If bCheck = True Then
                messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reused as an abort marker; any error among messages 0 to 2 after
            ' revalidation reports a message and leaves before anything is read, created or
            ' deleted.
            bCheck = False
            '// General Parameters Check
            message1 = messages.GetMessage(0)
            If message1.IsError Then
                message.AddError(2, "in_dem_raster not defined properly.")
                bCheck = True
            End If

            message1 = messages.GetMessage(1)
            If message1.IsError Then
                message.AddError(2, "in_flowdir_raster not defined properly.")
                bCheck = True
            End If

            message1 = messages.GetMessage(2)
            If message1.IsError Then
                message.AddError(2, "in_stream_features not defined properly.")
                bCheck = True
            End If
            If bCheck Then Exit Sub

            '//get parameters
            Dim parameter0 As IGPParameter = paramvalues.Element(0) 'in_flowdir_raster
            Dim inGPValueFlowDir As IGPValue = m_gpUtilities.UnpackGPValue(parameter0)

            Dim parameter1 As IGPParameter = paramvalues.Element(1) 'in_stream_features
            Dim inGPValueStream As IGPValue = m_gpUtilities.UnpackGPValue(parameter1)


            '//
            Dim parameter2 As IGPParameter = paramvalues.Element(2) 'out_streamslope_fdr
            Dim outGPValueStreamSlopeFdr As IGPValue = m_gpUtilities.UnpackGPValue(parameter2)

            Dim parameter3 As IGPParameter = paramvalues.Element(3) 'streamlink
            Dim outGPValueStreamLink As IGPValue = m_gpUtilities.UnpackGPValue(parameter3)

            '//out_editpoints_features
            Dim parameter4 As IGPParameter = paramvalues.Element(4)
            Dim outGPValueEditPoints As IGPValue = m_gpUtilities.UnpackGPValue(parameter4)

            '//out_riverpoints_features
            Dim parameter5 As IGPParameter = paramvalues.Element(5)
            Dim outGPValueRiverPoints As IGPValue = m_gpUtilities.UnpackGPValue(parameter5)

            '//out_drainageline_features
            Dim parameter6 As IGPParameter = paramvalues.Element(6)
            Dim outGPValueDrainageLine As IGPValue = m_gpUtilities.UnpackGPValue(parameter6)

            '// Get workspace through geoprocessor

            Dim pFeatureClass As IFeatureClass
            Dim pQFilterTemp As IQueryFilter
            m_gpUtilities.DecodeFeatureLayer(inGPValueStream, pFeatureClass, pQFilterTemp)

            ' Environment and configuration are read again here, so layer resolution and the final
            ' save use the document as it is at run time.
            m_ahDName = m_GeoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_GeoProcessor.GetEnvironmentValue("ahprojectname")

            'load XML, change to ap
            m_apProgMgr = New ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahDName)

            ' Maps each layer tag name to the parameter value the user supplied;
            ' GetApLayersByGPValueCollection pairs this table with pLayers by tag name.
            Dim dicTempComp As New Hashtable

            '//change output drainageline layer
            pLayers = New ApLayers
            ' Create gets True for the two input tags, FlowDirGrid and Stream, and False for the
            ' five output tags.
            pLayer = pLayers.Create("DrainageLine", False)

            '//change output drainageline layer
            Dim tmpFields As ApFields
            Dim tmpField As ApField
            tmpFields = pLayer.Fields

            ' Each field is registered under its own tag name, giving the drainage line layer six
            ' named fields the processing can look up.
            tmpField = tmpFields.Create("HydroID")
            tmpFields.Add(tmpField, tmpField.TagName)

            tmpField = tmpFields.Create("GridID")
            tmpFields.Add(tmpField, tmpField.TagName)

            tmpField = tmpFields.Create("NextDownID")
            tmpFields.Add(tmpField, tmpField.TagName)

            tmpField = tmpFields.Create("FromNode")
            tmpFields.Add(tmpField, tmpField.TagName)

            tmpField = tmpFields.Create("ToNode")
            tmpFields.Add(tmpField, tmpField.TagName)

            tmpField = tmpFields.Create("FeatureID")
            tmpFields.Add(tmpField, tmpField.TagName)

            'now add to the apLayers collection
            pLayers.Add(pLayer, pLayer.TagName)
            ' Each tag is entered in both collections, so a tag added twice would make the
            ' Hashtable Add throw and land in the catch below.
            dicTempComp.Add(pLayer.TagName, outGPValueDrainageLine)

            '//change output flowdirgrid layer
            pLayer = pLayers.Create("FlowDirGrid", True)
            pLayers.Add(pLayer, pLayer.TagName)
            dicTempComp.Add(pLayer.TagName, inGPValueFlowDir)

            pLayer = pLayers.Create("Stream", True)
            pLayers.Add(pLayer, pLayer.TagName)

            tmpFields = pLayer.Fields
            '//update linkid field for stream
            tmpField = tmpFields.Create("HydroID", ApFieldMustExist.apFieldMustExistYes)
            tmpFields.Add(tmpField, tmpField.TagName)
            dicTempComp.Add(pLayer.TagName, inGPValueStream)

            '//change output stream slope flow direction layer
            pLayer = pLayers.Create("StrSlpFdr", False)
            pLayers.Add(pLayer, pLayer.TagName)
            dicTempComp.Add(pLayer.TagName, outGPValueStreamSlopeFdr)

            ' Fields are added before the layer joins the collection, as with DrainageLine.
            pLayer = pLayers.Create("EditPoints", False)

            '//change output editpoints layer
            tmpFields = pLayer.Fields

            tmpField = tmpFields.Create("FeatureID")
            tmpFields.Add(tmpField, tmpField.TagName)

            'now add to the apLayers collection
            pLayers.Add(pLayer, pLayer.TagName)
            dicTempComp.Add(pLayer.TagName, outGPValueEditPoints)

            pLayer = pLayers.Create("StreamLink", False)
            pLayers.Add(pLayer, pLayer.TagName)
            dicTempComp.Add(pLayer.TagName, outGPValueStreamLink)

            pLayer = pLayers.Create("HydroRiverPoints", False)

            '//change output riverpoints layer
            tmpFields = pLayer.Fields

            tmpField = tmpFields.Create("LinkID")
            tmpFields.Add(tmpField, tmpField.TagName)

            'now add to the apLayers collection
            pLayers.Add(pLayer, pLayer.TagName)
            dicTempComp.Add(pLayer.TagName, outGPValueRiverPoints)

            Dim strError As String = ""
            Dim pTempLayers As ApLayers
            ' strError comes back filled when any tag cannot be resolved; a non-empty value stops
            ' the tool before any output is deleted.
            pTempLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, dicTempComp, strError)
            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If

            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If

            Dim tempApLayer As ApLayer
            Dim tempIFeatureLayer As IFeatureLayer
            Dim pInFeatC As IFeatureClass
            ' Fetches the resolved stream layer by its tag from the returned collection, not from
            ' pLayers.
            tempApLayer = pTempLayers.GetApLayerByTagName("Stream")
            tempIFeatureLayer = tempApLayer.pLayer
            pInFeatC = tempIFeatureLayer.FeatureClass

            Dim stepSize As String
            ' The value is held as a String: an empty or non-numeric setting such as "abc" becomes
            ' "0.75" through IIf, while "1.5" stays "1.5"; IIf evaluates both branches before
            ' choosing.
            stepSize = m_apProgMgr.GetFunctionParam(m_configNodeName, "BurnStreamSlope", "StepSize")
            stepSize = IIf(stepSize = "", 0.75, stepSize)
            stepSize = IIf(IsNumeric(stepSize), stepSize, 0.75)

            Dim startElevation As String
            ' Read from the AssignStreamSlope settings, unlike the step size; empty or non-numeric
            ' text falls back to "10000" the same way.
            startElevation = m_apProgMgr.GetFunctionParam(m_configNodeName, "AssignStreamSlope", "StartElevation")
            startElevation = IIf(startElevation = "", 10000, startElevation)
            startElevation = IIf(IsNumeric(startElevation), startElevation, 10000)

            '//delete existing stream grid
            If m_gpUtilities.Exists(outGPValueStreamSlopeFdr) Then
                m_gpUtilities.Delete(outGPValueStreamSlopeFdr)
            End If

            '//make call to processing code.
            Dim RasterDataset As IRasterDataset
            ' Errors from the processing arrive through strError and stop the tool before anything
            ' is added to the map or saved.
            RasterDataset = FlowDirectionWithStreams(pTempLayers, stepSize, startElevation, trackcancel, message, strError)

            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If


            '//set ApLayers_name and check if need to add to the map layer
            If m_gpUtilities.CanAddToMap Then

                '//add streamslopefdr to map
                pLayer = pTempLayers.GetApLayerByTagName("StrSlpFdr")
                outGPValueStreamSlopeFdr = m_gpUtilities.CreateParameterValue(pLayer.TargetLocation & "\" & pLayer.Name, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outGPValueStreamSlopeFdr, parameter2)
                m_gpUtilities.AddToMap(outGPValueStreamSlopeFdr, pLayer.Name, False, Nothing)
                parameter2.Value.SetAsText(pLayer.TargetLocation & "\" & pLayer.Name)

                '//add editpoints to map
                pLayer = pTempLayers.GetApLayerByTagName("EditPoints")
                outGPValueEditPoints = m_gpUtilities.CreateParameterValue(pLayer.TargetLocation & "\" & pLayer.Name, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outGPValueEditPoints, parameter4)
                m_gpUtilities.AddToMap(outGPValueEditPoints, pLayer.Name, False, Nothing)
                parameter4.Value.SetAsText(pLayer.TargetLocation & "\" & pLayer.Name)

                '//add DrainageLine to map
                pLayer = pTempLayers.GetApLayerByTagName("DrainageLine")
                outGPValueDrainageLine = m_gpUtilities.CreateParameterValue(pLayer.TargetLocation & "\" & pLayer.Name, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outGPValueDrainageLine, parameter6)
                m_gpUtilities.AddToMap(outGPValueDrainageLine, pLayer.Name, False, Nothing)
                parameter6.Value.SetAsText(pLayer.TargetLocation & "\" & pLayer.Name)

                '//add streamlink to map
                pLayer = pTempLayers.GetApLayerByTagName("StreamLink")
                outGPValueStreamLink = m_gpUtilities.CreateParameterValue(pLayer.TargetLocation & "\" & pLayer.Name, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outGPValueStreamLink, parameter3)
                m_gpUtilities.AddToMap(outGPValueStreamLink, pLayer.Name, False, Nothing)

                '//add Riverpoints to map
                pLayer = pTempLayers.GetApLayerByTagName("HydroRiverPoints")
                outGPValueRiverPoints = m_gpUtilities.CreateParameterValue(pLayer.TargetLocation & "\" & pLayer.Name, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outGPValueRiverPoints, parameter5)
                m_gpUtilities.AddToMap(outGPValueRiverPoints, pLayer.Name, False, Nothing)
            End If

            'save xml node
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahDName, m_configNodeName)

            Exit Sub

        Catch ex As Exception
            ' Exceptions are reported as a single error, code 2, with the exception text; nothing
            ' is rethrown.
            message.AddError(2, ex.ToString)
        Finally

        End Try
    End Sub

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' Always returns True, so the tool never checks for a license.
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Builds a 200-column by 100-row single-band 8-bit GRID at origin (0,0) with cell size 1 and
    ''' an unknown coordinate system, then fills every cell. It writes the band, computes statistics
    ''' and builds an attribute table. Any failure, including a workspace that cannot be opened,
    ''' returns Nothing.
    ''' </summary>
    Function createFileRasterDataset(ByVal directoryName As String, ByVal fileName As String) As IRasterDataset

        Try
            Dim boundingBox As IPoint
            Dim rds As IRasterDataset = Nothing

            Dim indexCols As Integer
            Dim indexRows As Integer

            boundingBox = New Point
            boundingBox.PutCoords(0, 0)

            Dim rasterWorkspace As IRasterWorkspace2 = Nothing
            rasterWorkspace = createRasterWorkspace(directoryName)


            '// Create Raster Dataset
            rds = rasterWorkspace.CreateRasterDataset(fileName, "GRID", boundingBox, 200, 100, 1, 1, 1, rstPixelType.PT_UCHAR, New UnknownCoordinateSystem, True)

            '// Create Raster Band Collection
            Dim rawPixels As IRawPixels = Nothing
            Dim pixelBlock3 As IPixelBlock3 = Nothing
            Dim ipnt As IPnt = Nothing
            Dim ipntSize As IPnt = Nothing

            Dim rasterBandCollection As IRasterBandCollection
            rasterBandCollection = rds
            Dim rasterBand As IRasterBand

            rawPixels = rasterBandCollection.Item(0)
            Dim rasterProps As IRasterProps = rawPixels

            ipnt = New Pnt
            ipnt.SetCoords(0, 0)
            ipntSize = New Pnt
            ' The block spans the full width and height, so one Read and one Write cover the whole
            ' band.
            ipntSize.SetCoords(rasterProps.Width, rasterProps.Height)
            pixelBlock3 = rawPixels.CreatePixelBlock(ipntSize)

            rawPixels.Read(ipnt, pixelBlock3)
            Dim pixelArray As System.Array
            pixelArray = pixelBlock3.PixelData(0)

            For indexCols = 0 To rasterProps.Width - 1
                For indexRows = 0 To rasterProps.Height - 1
                    ' Multiplication binds tighter than Mod, so cell (20, 13) gets 260 Mod 255 =
                    ' 5; the largest product, 199 times 99, still reduces below 255 and fits in a
                    ' byte.
                    pixelArray.SetValue(Convert.ToByte(indexCols * indexRows Mod 255), indexCols, indexRows)
                Next
            Next
            pixelBlock3.PixelData(0) = pixelArray

            Dim lCacheToken As Object
            ' The cache token is taken before the write and handed back right after it.
            lCacheToken = rawPixels.AcquireCache
            rawPixels.Write(ipnt, pixelBlock3)
            rawPixels.ReturnCache(lCacheToken)

            rasterBand = rasterBandCollection.Item(0)

            rasterBand.ComputeStatsAndHist()

            Dim rasterDatasetEdit As IRasterDatasetEdit2
            rasterDatasetEdit = rasterBand.RasterDataset
            rasterDatasetEdit.BuildAttributeTable()

            createFileRasterDataset = rds

        Catch ex As Exception
            createFileRasterDataset = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Opens the directory as a raster workspace; the IWorkspace is returned through an implicit
    ''' conversion to IRasterWorkspace2, and open failures propagate to the caller.
    ''' </summary>
    Function createRasterWorkspace(ByVal pathName As String) As IRasterWorkspace2
        Dim workspaceFactory As IWorkspaceFactory
        workspaceFactory = New RasterWorkspaceFactory
        Dim workspace As IWorkspace = workspaceFactory.OpenFromFile(pathName, 0)
        Return workspace
    End Function

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Dim pNewGPFunctionFactory As IGPFunctionFactory
            pNewGPFunctionFactory = New AHGPFunctionFactory
            ' Looks the tool up in the function factory by the same string the Name property
            ' returns, so the two must stay equal.
            FullName = CType(pNewGPFunctionFactory.GetFunctionName("FlowDirectionWithStreams"), IName)

        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        '// No renderers
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

End Class
