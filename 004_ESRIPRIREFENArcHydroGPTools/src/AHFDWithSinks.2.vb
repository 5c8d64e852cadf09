' Runs a geoprocessing tool that builds a flow direction raster from a hydro DEM while treating
' deranged polygons as sinks, and writes a sink point feature class plus sink link and sink
' watershed rasters; external wall polygons are an optional input. ParameterInfo defines seven
' positional parameters whose defaults come from the Arc Hydro layer configuration. Validate and
' Execute both refill the first two inputs from that configuration when they fail validation.
' Execute then pairs each parameter value with a tagged ApLayer, resolves them into layers, calls
' ArcHydroOp.FlowDirectionWithSinks and adds the outputs to the map. The fields m_gpUtilities,
' m_apProgMgr, m_configNodeName, m_ahProjName and m_parameters are kept across calls, so
' ParameterInfo has to run before Validate, and Validate before Execute.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoanalyst
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.IO
Imports ESRI.ArcGIS.esriSystem.UID
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE
Imports ApUniqueIDMgr
Imports ApFramework9
Imports VB = Microsoft.VisualBasic

#Region "FlowDirectionWithSinks"
'Flow Direction with Sinks
<ComClass("33b5a9a2-ea76-4da8-ac25-ac850240e0b4", "d59a9b2f-0dd5-45a1-9ea5-bce9b8600986", "dae39c06-46c5-4785-83ec-1be10ba444ac"), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHFDWithSinks")> _
Partial Public Class AHFDWithSinks
    Implements IGPFunction 'Implement the IGPFunction interface for your class

#Region "AHFDWithSinksConstructor"
    'Constructor
    Public Sub New()
        MyBase.New()
        ' The metadata file name is handed back by MetadataFile, and the help id by HelpContext.
        m_metaDataFile = "FlowDirWithSinks_archydro.xml"
        m_helpContextID = 60030011
        m_geoProcessor = New GeoProcessor
    End Sub

#End Region

#Region "AHFDWithSinksIGPFunctionmembers"
#Region "AHFDWithSinksIGPFunctionName"


    'Return the name of the function
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' This is the same string FullName passes to the function factory, so the two must
            ' stay equal for the factory to resolve this tool.
            Return "FlowDirWithSinks"
        End Get
    End Property

#End Region

#Region "AHFDWithSinksIGPFunctionDisplayName"

    'Display name to show in ArcToolbox
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Flow Direction with Sinks"

        End Get
    End Property
#End Region

#Region "AHFDWithSinksParameters"

    ''' <summary>
    ''' Builds the parameters in a fixed order: 0 DEM, 1 deranged polygons, 2 flow direction, 3 sink
    ''' points, 4 sink link, 5 sink watershed, 6 external wall. Validate and Execute read
    ''' paramvalues only by these positions, so reordering here breaks both.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo

        Get
            Dim apLayer As ApLayer
            Dim hydrodem_in As IGPParameterEdit
            Dim dirgrid_out As IGPParameterEdit
            Dim wallPoly_in As IGPParameterEdit
            Dim gpParams As IArray
            Dim hydrodem_str As String

            Try
                ' Initialize Utility
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Reuses a program manager already held in the map for this config node. If there
                ' is none, a new one loads ArcHydroTools.xml from the application path and keeps
                ' the returned node name, and m_ahProjName is left as it was. Otherwise the
                ' project name is read from the current map element.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If


                ' The GP framework receives this array in the order items are added below.
                gpParams = New Array

                'hydrodem
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", hydrodem_str, True)
                hydrodem_in = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_hydrodem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParams.Add(hydrodem_in)

                'deranged polygons, in
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", hydrodem_str, True)
                ' Reusing hydrodem_in is harmless for the DEM parameter, because the array already
                ' holds that object; only the variable is pointed at the new deranged-polygon
                ' parameter.
                hydrodem_in = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_deranged_poly_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParams.Add(hydrodem_in)

                'flow dir grid, out
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", hydrodem_str, True)
                ' The four outputs are all required and all take their default from hydrodem_str
                ' and their configured layer.
                dirgrid_out = ApConfigGPNoAHD.GetGPParameterFromApLayer(hydrodem_str, apLayer, "out_flow_direction_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParams.Add(dirgrid_out)

                'sink points, out
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkPoint", hydrodem_str, True)
                dirgrid_out = ApConfigGPNoAHD.GetGPParameterFromApLayer(hydrodem_str, apLayer, "out_sinkpoint_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParams.Add(dirgrid_out)

                'sinklink
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink", hydrodem_str, True)
                dirgrid_out = ApConfigGPNoAHD.GetGPParameterFromApLayer(hydrodem_str, apLayer, "out_sinklink_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParams.Add(dirgrid_out)

                'sinkwatershed
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkWatershed", hydrodem_str, True)
                dirgrid_out = ApConfigGPNoAHD.GetGPParameterFromApLayer(hydrodem_str, apLayer, "out_sinkwatershed_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParams.Add(dirgrid_out)

                'External Wall
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ExtWallPoly", hydrodem_str, True)
                wallPoly_in = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_external_wall_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                ' The wall value is cleared, so the optional parameter starts empty even when a
                ' wall layer is configured.
                wallPoly_in.Value = Nothing
                gpParams.Add(wallPoly_in)


                Return gpParams
            Catch ex As Exception
                ' On failure the caller receives Nothing rather than a partial array; Validate
                ' stores that in m_parameters, which stays Nothing, so the build is retried on the
                ' next validation.
                Return Nothing

            Finally
                ' Forces a full collection with finalizers after every build so that unreferenced
                ' COM wrappers created above are released promptly.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property


#End Region

#Region "AHFDWithSinksInternalValidate"

    'Tool Validation 
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim messages As IGPMessages
        Dim apLayer As ApLayer
        Dim paramMessage As IGPMessage
        Dim pGPValue As IGPValue
        Dim bReturn As Boolean
        Dim hydrodem_str As String

        Try
            ' The parameter definitions are built once and cached; Execute later validates against
            ' this cached copy.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            ' initialize message
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' The code takes message i to be the validation message for parameter i, so index 0 is
            ' the DEM and index 1 is the deranged polygons.
            Dim errIdx As Integer = 0
            paramMessage = messages.GetMessage(errIdx)
            ' When the DEM parameter fails, for example because it is empty, it is overwritten
            ' with the value of the configured HydroDEM layer, and bReturn asks for a second
            ' validation.
            If paramMessage.IsError Then
                Dim gpParam As IGPParameter = paramvalues.Element(0)
                Dim var As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", hydrodem_str, True)
                pGPValue = ApConfigGPNoAHD.GPValueFromApLayer(hydrodem_str, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, gpParam)
                bReturn = True
            End If

            errIdx = 1
            paramMessage = messages.GetMessage(errIdx)
            ' Same recovery for the deranged polygons, using the configured DerangedPoly layer.
            If paramMessage.IsError Then
                Dim gpParam As IGPParameter = paramvalues.Element(1)
                Dim var As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", hydrodem_str, True)
                pGPValue = ApConfigGPNoAHD.GPValueFromApLayer(hydrodem_str, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, gpParam)
                bReturn = True
            End If

            ' Update the parameters if any errors
            If bReturn Then
                ' Validates again so that the returned messages reflect the substituted inputs
                ' rather than the original errors.
                messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            'Exit if there is an error
            If (messages.MaxSeverity >= esriGPMessageSeverity.esriGPMessageSeverityError) Then Return messages

            ' Reached only when no message is at error severity or above; the output properties
            ' are derived from the input DEM.
            Dim gpParam_in As IGPParameter = paramvalues.Element(0)
            Dim paramvar_in As IGPValue = m_gpUtilities.UnpackGPValue(gpParam_in)


            ' With an empty DEM the four outputs are left untouched; nothing else in this method
            ' sets them.
            If Not paramvar_in.IsEmpty Then
                'IF Input hydrodem is not empty
                'set output names
                Dim gpParam_out As IGPParameter = paramvalues.Element(2)
                Dim pVTab_out As IGPValue = m_gpUtilities.UnpackGPValue(gpParam_out)
                ' Each output at positions 2 to 5 is unpacked, updated from the environment and
                ' the DEM value, and packed back. The wall at position 6 is an input and is
                ' skipped.
                Call ApConfigGPNoAHD.UpdateOutputProperties(envMgr, paramvar_in, pVTab_out)
                m_gpUtilities.PackGPValue(pVTab_out, gpParam_out)

                gpParam_out = paramvalues.Element(3)
                pVTab_out = m_gpUtilities.UnpackGPValue(gpParam_out)
                Call ApConfigGPNoAHD.UpdateOutputProperties(envMgr, paramvar_in, pVTab_out)
                m_gpUtilities.PackGPValue(pVTab_out, gpParam_out)

                gpParam_out = paramvalues.Element(4)
                pVTab_out = m_gpUtilities.UnpackGPValue(gpParam_out)
                Call ApConfigGPNoAHD.UpdateOutputProperties(envMgr, paramvar_in, pVTab_out)
                m_gpUtilities.PackGPValue(pVTab_out, gpParam_out)

                gpParam_out = paramvalues.Element(5)
                pVTab_out = m_gpUtilities.UnpackGPValue(gpParam_out)
                Call ApConfigGPNoAHD.UpdateOutputProperties(envMgr, paramvar_in, pVTab_out)
                m_gpUtilities.PackGPValue(pVTab_out, gpParam_out)

            End If
            Return messages

        Catch ex As Exception
            ' The exception can occur before InternalValidate has produced messages, so an empty
            ' collection is created to carry the error text.
            If messages Is Nothing Then
                messages = New GPMessagesClass
            End If
            ' Error code 2 is used for every error this class reports.
            messages.AddError(2, ex.ToString)
            Return messages

        End Try

    End Function
#End Region

#Region "AHFDWithSinksExecute"

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim messages_out As IGPMessages
        Dim paramMessage As IGPMessage
        Dim apField As ApField
        Dim apFields As ApFields
        Dim apLayer As ApLayer
        Dim apLayers_in As ApLayers
        Dim apLayers_out As ApLayers
        Dim layerFullName, returnMessage, dirFileFullName As String
        Dim hydrodem, deranged, extwall_in As IGPValue
        Dim gpParam As IGPParameter
        Dim oApLayerGpValueHT As Hashtable
        Dim gpDe As IGPValue
        Dim bReturn As Boolean
        Dim pDEdataset As IDEGeoDataset
        Dim layer_parameter, sinkpoint_parameter, sinklink_parameter, sinkwatershed_parameter As IGPParameter
        Dim dirgrid_value, sinkpoint_value, sinklink_value, sinkwatershed_value As IGPValue
        Dim sr As ISpatialReference
        Dim hydrodem_str As String

        Try
            ' initialize message
            messages_out = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            'Exit if there is an error
            If (messages_out.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then bReturn = True

            ' bReturn may already be True from the severity test, and that alone forces the second
            ' validation below even when both inputs passed. The recovery itself mirrors Validate,
            ' substituting configured layers for a failing DEM or deranged-polygon input.
            Dim errIdx As Integer = 0
            paramMessage = messages_out.GetMessage(errIdx)
            If paramMessage.IsError Then
                Dim gpParam2 As IGPParameter = paramvalues.Element(0)
                Dim var2 As IGPValue = m_gpUtilities.UnpackGPValue(gpParam2)
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", hydrodem_str, True)
                gpDe = ApConfigGPNoAHD.GPValueFromApLayer(hydrodem_str, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpDe, gpParam2)
                bReturn = True
            End If

            errIdx = 1
            paramMessage = messages_out.GetMessage(errIdx)
            If paramMessage.IsError Then
                Dim gpParam2 As IGPParameter = paramvalues.Element(1)
                Dim var2 As IGPValue = m_gpUtilities.UnpackGPValue(gpParam2)
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", hydrodem_str, True)
                gpDe = ApConfigGPNoAHD.GPValueFromApLayer(hydrodem_str, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpDe, gpParam2)
                bReturn = True
            End If

            ' Update the parameters if any errors
            If bReturn Then
                ' The flags are false on this call, matching the first validation in Execute.
                messages_out = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' Resets the flag so that from here on it means a parameter still fails after the
            ' substitution.
            bReturn = False

            ' Each of the six required parameters is checked in turn, and a named error is added
            ' for each failure, so the user sees every failing parameter before the method exits.
            ' The optional wall at position 6 is not checked.
            errIdx = 0
            paramMessage = messages_out.GetMessage(errIdx)
            If paramMessage.IsError Then
                message.AddError(2, "in_hydrodem_raster not defined properly.")
                bReturn = True
            End If

            errIdx = 1
            paramMessage = messages_out.GetMessage(errIdx)
            If paramMessage.IsError Then
                message.AddError(2, "in_deranged_poly_features not defined properly.")
                bReturn = True
            End If

            errIdx = 2
            paramMessage = messages_out.GetMessage(errIdx)
            If paramMessage.IsError Then
                message.AddError(2, "out_flow_direction_raster not defined properly.")
                bReturn = True
            End If

            errIdx = 3
            paramMessage = messages_out.GetMessage(errIdx)
            If paramMessage.IsError Then
                message.AddError(2, "out_sinkpoint_features not defined properly.")
                bReturn = True
            End If

            errIdx = 4
            paramMessage = messages_out.GetMessage(errIdx)
            If paramMessage.IsError Then
                message.AddError(2, "out_sinklink_raster not defined properly.")
                bReturn = True
            End If

            errIdx = 5
            paramMessage = messages_out.GetMessage(errIdx)
            If paramMessage.IsError Then
                message.AddError(2, "out_sinkwatershed_raster not defined properly.")
                bReturn = True
            End If

            'Exit if there is an error
            If bReturn Then Exit Sub

            'get parameters
            gpParam = paramvalues.Element(0) 'input hydrodem
            ' Values are unpacked by the positions fixed in ParameterInfo.
            hydrodem = m_gpUtilities.UnpackGPValue(gpParam)
            gpParam = paramvalues.Element(1) 'deranged poly features
            deranged = m_gpUtilities.UnpackGPValue(gpParam)


            'output 1
            layer_parameter = paramvalues.Element(2) 'flow direction grid
            dirgrid_value = m_gpUtilities.UnpackGPValue(layer_parameter)

            'output 2
            sinkpoint_parameter = paramvalues.Element(3) 'sinkpoint_out
            sinkpoint_value = m_gpUtilities.UnpackGPValue(sinkpoint_parameter)

            'output 3
            sinklink_parameter = paramvalues.Element(4) 'sinklink grid
            sinklink_value = m_gpUtilities.UnpackGPValue(sinklink_parameter)

            'output 4
            sinkwatershed_parameter = paramvalues.Element(5) 'sinkwatershed grid
            sinkwatershed_value = m_gpUtilities.UnpackGPValue(sinkwatershed_parameter)

            'external wall
            gpParam = paramvalues.Element(6) 'external wall polygons
            extwall_in = m_gpUtilities.UnpackGPValue(gpParam)


            ' The same manager lookup as in ParameterInfo, repeated at run time so the manager and
            ' project name used for resolution are current.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgWorkMgr
                m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If


            'update apLayer gpvalue hashtable
            oApLayerGpValueHT = New Hashtable

            ' Builds a collection of ApLayers keyed by tag name and, in parallel, a hashtable from
            ' the same tag to the GP value. GetApLayersByGPValueCollection pairs the two by tag,
            ' so each tag must be identical in both. The second argument is True for the three
            ' inputs and False for the four outputs.
            apLayers_in = New ApLayers
            apLayer = apLayers_in.Create("HydroDEM", True)
            apLayers_in.Add(apLayer, apLayer.TagName)
            oApLayerGpValueHT.Add(apLayer.TagName, hydrodem)

            '------------------

            apLayer = apLayers_in.Create("DerangedPoly", True, ApLayerType.ApLayerType_None)
            apFields = apLayer.Fields
            ' The deranged polygons must carry integer HYDROID and ISSINK fields
            ' (ApFieldMustExist_True).
            apField = apFields.Create("HYDROID", ApFieldMustExist.ApFieldMustExist_True, _
            esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("ISSINK", ApFieldMustExist.ApFieldMustExist_True, _
            esriFieldType.esriFieldTypeInteger, , , 0)
            apFields.Add(apField, apField.TagName)
            apLayers_in.Add(apLayer, apLayer.TagName)
            oApLayerGpValueHT.Add(apLayer.TagName, deranged)

            ' The wall layer is registered even when the optional parameter is empty, so
            ' resolution receives an entry for every tag.
            apLayer = apLayers_in.Create("ExtWallPoly", True, ApLayerType.ApLayerType_None)
            apFields = apLayer.Fields
            apLayers_in.Add(apLayer, apLayer.TagName)
            oApLayerGpValueHT.Add(apLayer.TagName, extwall_in)

            apLayer = apLayers_in.Create("FlowDirGrid", False, ApLayerType.ApLayerType_None)
            apLayers_in.Add(apLayer, apLayer.TagName)
            oApLayerGpValueHT.Add(apLayer.TagName, dirgrid_value)

            ' Sink points are created by copying a schema; HYDROID is declared with
            ' ApFieldMustExist_False, so it is not required to exist beforehand.
            apLayer = apLayers_in.Create("SinkPoint", False, ApLayerType.ApLayerType_None, ApLayerCreation.ApLayerCreation_Copy_By_Schema)
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApFieldMustExist.ApFieldMustExist_False, _
                        esriFieldType.esriFieldTypeInteger)
            apFields.Add(apField, apField.TagName)
            apLayers_in.Add(apLayer, apLayer.TagName)
            oApLayerGpValueHT.Add(apLayer.TagName, sinkpoint_value)

            apLayer = apLayers_in.Create("SinkLink", False, ApLayerType.ApLayerType_None)
            apLayers_in.Add(apLayer, apLayer.TagName)
            oApLayerGpValueHT.Add(apLayer.TagName, sinklink_value)


            apLayer = apLayers_in.Create("SinkWatershed", False, ApLayerType.ApLayerType_None)
            apLayers_in.Add(apLayer, apLayer.TagName)
            oApLayerGpValueHT.Add(apLayer.TagName, sinkwatershed_value)

            ' The DEM value is cast to IDEGeoDataset to get the spatial reference used when
            ' resolving the layers. If the value is not such a dataset, the cast throws and the
            ' error is reported by the handler below.
            pDEdataset = hydrodem
            sr = pDEdataset.SpatialReference

            'Get apLayers by catalog full path
            apLayers_out = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers_in, _
                                                                   oApLayerGpValueHT, returnMessage, sr)

            ' A non-empty returnMessage means resolution failed; the error is reported and the
            ' tool stops before the hydro operation runs.
            If returnMessage <> "" Then
                message.AddError(2, returnMessage)
                Exit Sub
            End If

            'Call Arc Hydro Tools Function
            ApHydro.ArcHydroOp.FlowDirectionWithSinks(apLayers_out, 0, trackcancel, message, returnMessage)

            ' The hydro operation also signals failure through returnMessage, not through an
            ' exception.
            If returnMessage <> "" Then
                message.AddError(2, returnMessage)
                Exit Sub
            End If

            ' Outputs are added to the map only when the GP utilities allow it. In that case each
            ' parameter is repacked with the output's full catalog path, added under the layer's
            ' name, and its text is set to the same path.
            If m_gpUtilities.CanAddToMap Then
                apLayer = apLayers_out.GetApLayerByTagName("FlowDirGrid")
                dirFileFullName = ApConfigGPNoAHD.GetApLayerFullPath(apLayer, layerFullName)
                dirgrid_value = m_gpUtilities.CreateParameterValue(dirFileFullName, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(dirgrid_value, layer_parameter)
                m_gpUtilities.AddToMap(dirgrid_value, apLayer.Name, False, Nothing)
                layer_parameter.Value.SetAsText(dirFileFullName)


                apLayer = apLayers_out.GetApLayerByTagName("SinkPoint")
                dirFileFullName = ApConfigGPNoAHD.GetApLayerFullPath(apLayer, layerFullName)
                ' Sink points are packed as a feature layer value, while the other three outputs
                ' use raster layer values.
                sinkpoint_value = m_gpUtilities.CreateParameterValue(dirFileFullName, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(sinkpoint_value, sinkpoint_parameter)
                m_gpUtilities.AddToMap(sinkpoint_value, apLayer.Name, False, Nothing)
                sinkpoint_parameter.Value.SetAsText(dirFileFullName)

                apLayer = apLayers_out.GetApLayerByTagName("SinkLink")
                dirFileFullName = ApConfigGPNoAHD.GetApLayerFullPath(apLayer, layerFullName)
                ' The sinkpoint_value variable is reused here to hold the sink link raster value;
                ' it is packed into sinklink_parameter.
                sinkpoint_value = m_gpUtilities.CreateParameterValue(dirFileFullName, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(sinkpoint_value, sinklink_parameter)
                m_gpUtilities.AddToMap(sinkpoint_value, apLayer.Name, False, Nothing)
                sinklink_parameter.Value.SetAsText(dirFileFullName)

                apLayer = apLayers_out.GetApLayerByTagName("SinkWatershed")
                dirFileFullName = ApConfigGPNoAHD.GetApLayerFullPath(apLayer, layerFullName)
                sinkwatershed_value = m_gpUtilities.CreateParameterValue(dirFileFullName, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(sinkwatershed_value, sinkwatershed_parameter)
                m_gpUtilities.AddToMap(sinkwatershed_value, apLayer.Name, False, Nothing)
                sinkwatershed_parameter.Value.SetAsText(dirFileFullName)

            End If


        Catch ex As Exception
            ' Exceptions are reported as error messages instead of being rethrown to the
            ' framework.
            message.AddError(2, ex.ToString)
        Finally

        End Try
    End Sub
#End Region
#End Region

    'Return the full name and metadata of the function
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Resolves the function name through the factory with the same name string that Name
            ' returns.
            Dim gpFunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(gpFunctionFactory.GetFunctionName("FlowDirWithSinks"), IName)
        End Get
    End Property

    'Tell the tool processor that we do not have a special renderer
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' Returning Nothing makes the tool processor use its default rendering for every
        ' parameter.
        Return Nothing
    End Function


    'Help context id
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' Returns the id set in the constructor.
            Return CType(m_helpContextID, Integer)
        End Get
    End Property

    'Help file location
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' The help file name is fixed rather than configured.
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    'Indicates if the extension is licensed
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Returns True unconditionally, so the tool performs no license check of its own.
        Return True
    End Function


    'Return metadata file name
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            ' Returns the file name set in the constructor.
            Return m_metaDataFile
        End Get
    End Property

    'No custom dialog
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Nothing means the standard geoprocessing dialog is shown for this tool.
            Return Nothing
        End Get
    End Property


End Class
#End Region
