' Registers a geoprocessing tool that turns a hydro DEM raster and drainage line features into
' river point features and a stream link raster. ParameterInfo reads the Arc Hydro document and
' project name from geoprocessor environment values, loads its config, and builds four parameters
' from configured layers. Validate and Execute run the built-in validation, fill an empty or
' invalid input with its configured default layer, then validate again. Execute maps each
' parameter to a layer tag, resolves them against the config, and derives a step size from the DEM
' cell size. It then runs the segmentation, saves the config node back to the document and adds
' the outputs to the map when allowed.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApHydro


<ComClass("4e41dea7-18b1-4daf-9ec6-51ba6d85f4a2", "73abf41b-7bce-4425-bcdc-729077690588", "ee87e7f5-5ec8-4767-98b0-44de355fa3b8"), _
 System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHStreamSegFromDrainageLine")> _
Public Class AHStreamSegFromDrainageLine
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
#Region "private properties"

    ''' <summary>
    ''' Created in ParameterInfo and used unchanged by Validate and Execute, so one of those
    ''' ParameterInfo calls has to come before Execute.
    ''' </summary>
    Dim m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities
#End Region

#Region "Common to all gp functions"
    ''' <summary>
    ''' Config manager. ParameterInfo and Execute each build a new one, and the Finally block of
    ''' Execute releases it, so every run reloads the config.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_ahProjName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Config node name returned by LoadXml. It is passed to every config lookup and to
    ''' SaveNode2File.
    ''' </summary>
    Private m_configNodeName As String
    Private m_metaDataFile As String = "StreamSegmentationFromDrainageLine_archydro.xml"
    ''' <summary>
    ''' Declared as Long but handed out through the Integer HelpContext property.
    ''' </summary>
    Private m_helpContextID As Long = 60030021
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
    ''' <summary>
    ''' Cached parameter definitions for InternalValidate. Validate fills this on its first call;
    ''' Execute assumes it is already set.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    ''' <summary>
    ''' Messages from the most recent InternalValidate. Index 0 belongs to the DEM parameter and
    ''' index 1 to the drainage line parameter, in the order of the parameter array.
    ''' </summary>
    Private m_msgs As ESRI.ArcGIS.Geodatabase.IGPMessages

    Public Sub New()
        ' This geoprocessor is only used to read the "ahdocument" and "ahprojectname" environment
        ' values.
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    End Sub

    'gp functions names have to be unique among all geoprocessing function. 
    'restricted to Alphanumeric characters plus '_' and must start with a character
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "StreamSegmentationFromDrainageLine"
        End Get
    End Property

    'the display name does not have the above restriction.
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Stream Segmentation from Drainage Line"
        End Get
    End Property


    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            'add you function factory here.
            Dim factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            ' Looks up this tool's name object in the project's function factory, using the unique
            ' Name above as the key.
            Return CType(factory.GetFunctionName(Me.Name), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' Returns no custom renderer for any parameter.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            'return CHM file name
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Always reports the tool as licensed, with no license check.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            'give the metadata file name
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returns Nothing, so no custom dialog class is supplied.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Assigned here, on every read of this property, because Validate and Execute rely
                ' on it afterwards.
                m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities


                ''''''''''''''''''''''''''''''''
                'get the openarhydro directory
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                ''''''''''''''''''''''''''''''''

                'if m_ahdName='currentmap' create dummy ahd file
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)


                ''''''''''''''''''''''''''''''
                'load config xml
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                ' LoadXml returns the config node name that every later GetApLayer and
                ' GetFunctionParam call uses.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)


                Dim [paramArray] As New ESRI.ArcGIS.esriSystem.Array
                Dim pParam1, pParam2 As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit

                Dim apLayer1 As ApFramework9.ApLayer
                ' Passed to each GetApLayer call. Its current value becomes the target location of
                ' the two output parameters, while the input parameters pass an empty location.
                Dim strTatgetLoc As String

                '''''''
                '''''''''''''''''''''''''''''''''''''''''''''
                'WaterSgmnt
                apLayer1 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", strTatgetLoc)
                ' Parameter 0 is the required HydroDEM raster input. Its default value comes from
                ' the configured HydroDEM layer.
                pParam1 = ApConfigGP.GetGPParameterFromApLayer("", apLayer1, "in_hydrodem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pParam1)


                apLayer1 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", strTatgetLoc)
                ' Parameter 1 is the required DrainageLine feature input.
                pParam1 = ApConfigGP.GetGPParameterFromApLayer("", apLayer1, "in_drainageline_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pParam1)



                'output
                apLayer1 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroRiverPoints", strTatgetLoc)
                ' Parameter 2 is the required HydroRiverPoints output. Validate later attaches its
                ' field list, and Execute fills it with the final path.
                pParam2 = ApConfigGP.GetGPParameterFromApLayer(strTatgetLoc, apLayer1, "out_riverpoints_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pParam2)

                apLayer1 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", strTatgetLoc)
                ' Parameter 3 is the required StreamLink raster output. Validate derives its
                ' properties from the DEM.
                pParam2 = ApConfigGP.GetGPParameterFromApLayer(strTatgetLoc, apLayer1, "out_streamlink_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pParam2)


                'return the parameter info array to be used in the GP UI 
                Return [paramArray]
            Catch ex As Exception
                ' Any exception, such as a config that fails to load, yields Nothing instead of a
                ' parameter array.
                Return Nothing
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try

            Dim bSetDefault As Boolean
            Dim apLayer1 As ApFramework9.ApLayer
            Dim msg As IGPMessage
            Dim gpvalue As IGPValue
            Dim cParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim strTargetName As String


            If m_parameters Is Nothing Then
                ' The first call triggers ParameterInfo, which also creates m_gpUtilities and
                ' loads the config used below.
                m_parameters = Me.ParameterInfo
            End If

            'Call the IGPUtilities method InternalValidate() to check for conditions:
            'required parameters without values, values not meeting domain constraints, etc.
            'The GP UI relies on this to print warning/error messages to the user.
            m_msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ''''''''''''''''''
            'wateshed delination
            msg = m_msgs.GetMessage(0)
            ' An error on the DEM parameter, such as an empty value, is replaced by the configured
            ' HydroDEM layer, and the value is packed back into the parameter.
            If msg.IsError Then
                cParam = paramvalues.Element(0)
                gpvalue = m_gpUtilities.UnpackGPValue(cParam)
                apLayer1 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", strTargetName)
                gpvalue = ApConfigGP.GPValueFromApLayer(strTargetName, apLayer1, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpvalue, cParam)
                bSetDefault = True
            End If

            msg = m_msgs.GetMessage(1)
            ' The drainage line parameter is defaulted in the same way, from the configured
            ' DrainageLine layer.
            If msg.IsError Then
                cParam = paramvalues.Element(1)
                gpvalue = m_gpUtilities.UnpackGPValue(cParam)
                apLayer1 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", strTargetName)
                gpvalue = ApConfigGP.GPValueFromApLayer(strTargetName, apLayer1, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpvalue, cParam)
                bSetDefault = True
            End If

            ' The parameters are validated again only when a default was filled in, so the
            ' returned messages describe the replaced values.
            If (bSetDefault) Then m_msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)


            ' The block below runs only when no message reaches error severity. Warnings still let
            ' it run.
            If m_msgs.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                'make changes in attribute
                'create fields
                Dim apFields As ApFramework9.ApFields
                Dim apLayers As New ApFramework9.ApLayers
                Dim apField As ApFramework9.ApField

                ' Builds a HydroRiverPoints layer definition whose LinkID string field uses the
                ' apFMECreate mode. Only its TagName is used below, to look up the configured
                ' layer.
                apLayer1 = apLayers.Create("HydroRiverPoints")
                apFields = apLayer1.Fields
                apField = apFields.Create("LinkID", ApFramework9.ApFieldMustExist.apFMECreate, esriFieldType.esriFieldTypeString, , , , , , 1)
                apFields.Add(apField, apField.TagName)
                apLayers.Add(apLayer1, apLayer1.TagName)


                cParam = paramvalues.Element(0)
                gpvalue = m_gpUtilities.UnpackGPValue(cParam)
                ' With a DEM chosen, the StreamLink output's properties are updated from that DEM
                ' and the environment, then packed back so the dialog shows them.
                If Not gpvalue.IsEmpty() Then
                    gpvalue = m_gpUtilities.UnpackGPValue(cParam)
                    Dim cParamOutStreamSeg As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(3)
                    Dim outStreamSeg As IGPValue = m_gpUtilities.UnpackGPValue(cParamOutStreamSeg)
                    ApConfigGP.UpdateOutputProperties(envMgr, gpvalue, outStreamSeg)
                    m_gpUtilities.PackGPValue(outStreamSeg, cParamOutStreamSeg)
                End If


                cParam = paramvalues.Element(2)
                gpvalue = m_gpUtilities.UnpackGPValue(cParam)
                ' With an output path set for the river points, the configured HydroRiverPoints
                ' layer's fields are applied to that parameter.
                If Not gpvalue.IsEmpty Then
                    apLayer1 = apLayers.GetApLayerByTagName("HydroRiverPoints")
                    ApConfigGP.UpdateGPParameterWithFields(cParam, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLayer1.TagName, ""))
                End If

            End If

            Return m_msgs
        Catch ex As Exception
            ' Any exception is returned as an error message.
            Dim errMsgs As IGPMessages = New GPMessages
            ' Any exception becomes one error message, code 2, that carries the full exception
            ' text. The previous validation messages are dropped.
            errMsgs.AddError(2, ex.ToString)
            Return errMsgs
        End Try

    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try

            Dim bError As Boolean
            Dim apLayer1, apLayerHydroDEM As ApFramework9.ApLayer
            Dim msg As IGPMessage
            Dim gpvalue As IGPValue
            Dim apLayers As ApFramework9.ApLayers
            Dim cParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim strTargetName As String
            Dim strErr As String


            'Call the IGPUtilities method InternalValidate() to check for conditions: 
            'required parameters without values, values not meeting domain constraints, etc.
            'The GP UI relies on this to print warning/error messages to the user.
            m_msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            'check for error
            'no need to check warning
            If m_msgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then bError = True


            ''''''''''''''''''
            'wateshed delination
            '0: in_hyderdem
            '1: in_drainageline_features
            msg = m_msgs.GetMessage(0)
            ' The inputs get the same defaulting as in Validate. Here the flag records only that
            ' validation must run again.
            If msg.IsError Then
                'add default layer
                cParam = paramvalues.Element(0)
                gpvalue = m_gpUtilities.UnpackGPValue(cParam)
                apLayer1 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", strTargetName)
                gpvalue = ApConfigGP.GPValueFromApLayer(strTargetName, apLayer1, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpvalue, cParam)
                bError = True
            End If

            msg = m_msgs.GetMessage(1)
            If msg.IsError Then
                cParam = paramvalues.Element(1)
                gpvalue = m_gpUtilities.UnpackGPValue(cParam)
                apLayer1 = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", strTargetName)
                gpvalue = ApConfigGP.GPValueFromApLayer(strTargetName, apLayer1, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpvalue, cParam)
                bError = True
            End If

            'get a string after all parameters are resolved
            'revalidate value after param values changed.
            If (bError) Then m_msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' The flag is reset, so only errors on parameters 0 and 1 stop the run. Each one adds
            ' its own message before the sub exits.
            bError = False
            msg = m_msgs.GetMessage(0)
            If msg.IsError Then
                message.AddError(2, "in_hydrodem_raster not defined properly.")
                bError = True
            End If
            msg = m_msgs.GetMessage(1)
            If msg.IsError Then
                message.AddError(2, "in_drainageline_features not defined properly.")
                bError = True
            End If
            If (bError) Then Exit Sub
            ''''''''''''''''''''''''''''

            '''''''''''''''''''
            'retrieve values
            Dim cParamInHyderoDEM As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(0)
            ' The parameter values are unpacked only after defaulting and revalidation, so they
            ' include any default layers packed in above.
            Dim inHydroDEM As IGPValue = m_gpUtilities.UnpackGPValue(cParamInHyderoDEM)

            Dim cParamInDrLine As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(1)
            Dim inDrLine As IGPValue = m_gpUtilities.UnpackGPValue(cParamInDrLine)

            Dim cParamOutHydrRiverPoints As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(2)
            Dim outHydrRiverPoints As IGPValue = m_gpUtilities.UnpackGPValue(cParamOutHydrRiverPoints)

            Dim cParamOutStreamSeg As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(3)
            Dim outStreamSeg As IGPValue = m_gpUtilities.UnpackGPValue(cParamOutStreamSeg)

            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            'get openarhydro directory
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)

            'load config xml
            m_apProgMgr = New ApFramework9.ApProgWorkMgr

            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            'get apLayers 
            Dim htLayerList As New Hashtable
            ' Each layer definition is added under its tag name, and htLayerList maps that same
            ' tag to the parameter value the user supplied. GetApLayersByGPValueCollection pairs
            ' the two.
            apLayers = New ApFramework9.ApLayers

            'add in_hydrodem
            apLayerHydroDEM = apLayers.Create("HydroDEM")
            apLayers.Add(apLayerHydroDEM, apLayerHydroDEM.TagName)
            htLayerList.Add(apLayerHydroDEM.TagName, inHydroDEM)


            'add in_drainagelinefeature
            Dim apField As ApFramework9.ApField
            Dim apFields As ApFramework9.ApFields
            apLayer1 = apLayers.Create("DrainageLine")
            apFields = apLayer1.[Fields]
            ' DrainageLine must supply a HydroID string field, with the apFMEUseOld mode.
            apField = apFields.Create("HydroID", ApFramework9.ApFieldMustExist.apFMEUseOld, esriFieldType.esriFieldTypeString, , , , , , 1)
            apFields.Add(apField, apField.TagName)
            apLayers.Add(apLayer1, apLayer1.TagName)
            htLayerList.Add(apLayer1.TagName, inDrLine)

            'add out_hydrorverpoint
            apLayer1 = apLayers.Create("HydroRiverPoints", False)
            apFields = apLayer1.[Fields]
            ' HydroRiverPoints gets a LinkID string field with the apFMECreate mode, the same as
            ' the definition in Validate.
            apField = apFields.Create("LinkID", ApFramework9.ApFieldMustExist.apFMECreate, esriFieldType.esriFieldTypeString, , , , , , 1)
            apFields.Add(apField, apField.TagName)
            apLayers.Add(apLayer1, apLayer1.TagName)
            htLayerList.Add(apLayer1.TagName, outHydrRiverPoints)


            'add out_streamlinki
            apLayer1 = apLayers.Create("StreamLink", False)
            apFields = apLayer1.[Fields]
            apLayers.Add(apLayer1, apLayer1.TagName)
            htLayerList.Add(apLayer1.TagName, outStreamSeg)


            ''''''''''''''''''''''''''
            Dim gpLayers As ApFramework9.ApLayers
            ' Resolves each tag's value into a configured layer. A non-empty strErr means
            ' resolution failed and is reported as-is. Exit Sub still runs the Finally block.
            gpLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, htLayerList, strErr)
            ''''''''''''''''''''''''''

            If strErr <> "" Then
                message.AddError(2, strErr)
                Exit Sub
            End If

            'update apLayers to map layer
            Dim pApLayer As ApFramework9.ApLayer
            pApLayer = gpLayers.GetApLayerByTagName("HydroDEM")
            ' The DEM layer must cast to IRasterLayer. Any other layer type throws, and the Catch
            ' below reports the exception.
            Dim lyr As IRasterLayer = pApLayer.pLayer
            Dim geoDataset As IGeoDataset = lyr.Raster
            ' The mean cell size of the DEM raster sets the unit of the step size below. A
            ' non-empty strErr aborts the run.
            Dim dCellsize As Double = RasterHelper.GetMeanCellSize(geoDataset, strErr)
            If strErr <> "" Then
                message.AddError(2, strErr)
                Exit Sub
            End If

            Dim strStepSize As String = String.Empty

            ' StepSize is read from the "HydroRiverFromDigitizedRiver" function's settings, not
            ' from this tool's own entry.
            strStepSize = m_apProgMgr.GetFunctionParam(m_configNodeName, "HydroRiverFromDigitizedRiver", "StepSize", "")
            ' An empty or non-numeric setting falls back to 1, and the result is scaled by the
            ' cell size. For example, "2" with a 30-unit cell gives 60, which is kept as the text
            ' "60".
            strStepSize = IIf(strStepSize = "", 1, strStepSize)
            strStepSize = IIf(IsNumeric(strStepSize), strStepSize, 1)
            strStepSize = strStepSize * dCellsize


            ''''''''''''''''''''''''''''''''
            'gp tool execution
            ArcHydroOp.StreamSegmentationFromDrainageLine(gpLayers, strStepSize, m_apProgMgr.iProgDebug, trackcancel, message, strErr)
            If strErr <> "" Then
                message.AddError(2, strErr)
                Exit Sub
            End If

            '''''''''''''''''''''''''''''''''''
            'export to config.XML file
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            ''''''''''''''''
            'Set and add output to map
            If m_gpUtilities.CanAddToMap() Then
                pApLayer = gpLayers.GetApLayerByTagName("HydroRiverPoints")
                ' The output value is rebuilt as TargetLocation\Name of the resolved layer, so the
                ' map receives the layer that was actually written, which can differ from the path
                ' the user typed.
                outHydrRiverPoints = m_gpUtilities.CreateParameterValue(pApLayer.TargetLocation & "\" & pApLayer.Name, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outHydrRiverPoints, cParamOutHydrRiverPoints)
                m_gpUtilities.AddToMap(outHydrRiverPoints, pApLayer.Name, False)

                pApLayer = gpLayers.GetApLayerByTagName("StreamLink")
                outStreamSeg = m_gpUtilities.CreateParameterValue(pApLayer.TargetLocation & "\" & pApLayer.Name, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outStreamSeg, cParamOutStreamSeg)
                m_gpUtilities.AddToMap(outStreamSeg, pApLayer.Name, False)

                ' The path is also set as text on the StreamLink parameter, on top of the packed
                ' value.
                cParamOutStreamSeg.Value.SetAsText(pApLayer.TargetLocation & "\" & pApLayer.Name)
            End If

        Catch ex As Exception
            ' Any exception in the run is reported as error code 2 with the full exception text.
            ' The Finally block still releases the config manager.
            message.AddError(2, ex.ToString)
            Exit Sub
        Finally
            'Release variables used
            If Not m_apProgMgr Is Nothing Then
                ' Releases the COM config manager after every run, whether it succeeded, failed or
                ' exited early, and clears the field.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_apProgMgr)
                m_apProgMgr = Nothing
            End If
        End Try
    End Sub
#End Region


End Class
