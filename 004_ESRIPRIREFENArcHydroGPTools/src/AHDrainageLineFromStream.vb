' Builds drainage line polylines from a stream feature class and a flow direction raster, with
' optional sink watershed and sink link rasters. ParameterInfo defines five parameters in a fixed
' order (flow direction, stream, output drainage line, sink watershed, sink link), and Validate
' and Execute read values and messages by those same indexes 0 to 4. All three find ArcHydro layer
' settings through m_apProgMgr, m_configNodeName and m_ahProjName, which come from the tools open
' in the map or from ArcHydroTools.xml. Execute relies on m_gpUtilities being created by
' ParameterInfo and on m_parameters being cached by Validate. Execute resolves the layers, finds
' the stream's "_FS" table, derives a step size and hands everything to
' ArcHydroOp.DrainageLineFromStream.
#Region "Imports"

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices

#End Region

''' <summary>
''' The three GUIDs in ComClass and the ProgId register the class with COM, so the geoprocessing
''' framework can create it by that ProgId; changing them breaks existing registrations.
''' </summary>
<ComClass("37170a6c-1121-4d35-991f-4f00df078034", "1dea4dec-01c7-4857-a6de-d6bf65156ffb", "31fb0287-7fc4-4bd0-8bdc-0a87a53dc0bf"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHDrainageLineFromStream")> _
   Public Class AHDrainageLineFromStream
    Implements IGPFunction
    ''' <summary>
    ''' Returned as is by MetadataFile.
    ''' </summary>
    Dim m_metaDataFile As String = "DrainageLineFromStream_archydro.xml"
    ''' <summary>
    ''' Held as Int64 but returned by HelpContext as Integer; the value fits in the Integer range,
    ''' so the conversion does not overflow.
    ''' </summary>
    Dim m_helpContextID As Int64 = 60030018
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate and Execute use it without creating it themselves.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Parameter definitions cached on the first Validate call and passed to every InternalValidate
    ''' as the reference that values are checked against.
    ''' </summary>
    Dim m_parameters As IArray
    ''' <summary>
    ''' Either the manager already attached to the map or a new one loaded from ArcHydroTools.xml;
    ''' it supplies layer settings, function parameters and the debug flag.
    ''' </summary>
    Dim m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Node name returned by LoadXml, passed to every configuration lookup in this class.
    ''' </summary>
    Dim m_configNodeName As String
    ''' <summary>
    ''' Set only when the tools are found in the map, from the map element name; otherwise it stays
    ''' empty, which also turns off the workspace retry in Execute.
    ''' </summary>
    Dim m_ahProjName As String
    ''' <summary>
    ''' Full path of ArcHydroTools.xml under ApConfig.appPath, set only when the configuration is
    ''' loaded from file.
    ''' </summary>
    Dim m_ahdName As String

    Dim m_geoProcessor As IGeoProcessor
    Sub New()
        m_geoProcessor = New GeoProcessor
    End Sub

    ''' <summary>
    ''' Must match the string passed to GetFunctionName in FullName so the factory returns this
    ''' function's name object.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "DrainageLineFromStream"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Drainage Line from Stream"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Dim factoryHydro As IGPFunctionFactory = New AHGPFunctionFactory
            Return factoryHydro.GetFunctionName("DrainageLineFromStream")
        End Get
    End Property


    ''' <summary>
    ''' Nothing means no custom renderer is used for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return (m_helpContextID)
        End Get
    End Property


    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' Reports the tool as licensed in every case, with no license check.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Nothing makes the framework use its default dialog.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Each call re-detects the configuration source and rebuilds all five parameters, taking each
    ''' default from the ArcHydro layer configured under a tag. The order of the Add calls fixes the
    ''' indexes used by Validate and Execute, so reordering them breaks both.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                ' Created here on first use; Validate and Execute depend on this having run before
                ' them.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities


                'Find out whether the AH tools are already in a ArcMap session
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' When no tools are found in the map, the configuration is loaded from the XML
                ' file and m_ahProjName is left untouched.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With tools in the map, the project name is taken from the active map's
                    ' element name and later used to scope layer lookups.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim paramvarray As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim param As IGPParameterEdit
                Dim layerName As String
                Dim pApLayer As ApFramework9.ApLayer

                ' Input parameters are built with an empty name, so their default value comes from
                ' the configured layer alone; only the output at 117 gets layerName as its name.
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", layerName, True)
                param = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_flowdir_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvarray.Add(param)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", layerName, True)
                param = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_stream_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvarray.Add(param)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", layerName, True)
                ' Output parameter for the drainage line feature class; unlike the inputs it is
                ' built with the layer name the lookup produced.
                Dim dLineparam As IGPParameterEdit = ApConfigGPNoAHD.GetGPParameterFromApLayer(layerName, pApLayer, "out_drainageline_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paramvarray.Add(dLineparam)


                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkWatershed", layerName, True)
                param = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_sinkwatershed_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                ' Sink rasters are optional, so any configured default is cleared and the
                ' parameter starts empty.
                param.Value = Nothing
                paramvarray.Add(param)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink", layerName, True)
                param = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_sinklink_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                param.Value = Nothing
                paramvarray.Add(param)

                Return paramvarray
            Catch ex As Exception
                ' On any failure the error is logged and Nothing is returned instead of a
                ' parameter array.
                ApConfig.Write2Log(ex.ToString)
                Return Nothing
            Finally
                ' Forces a collection and waits for finalizers so wrappers for the COM objects
                ' made above are finalized before the property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get

    End Property

    ''' <summary>
    ''' InternalValidate yields one message per parameter in parameter order. An error on the flow
    ''' direction or stream value resets it to the configured layer, then validation runs again.
    ''' Only when no error remains is the output parameter given the configured DrainageLine fields.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Dim gpMessages As IGPMessages
        Try
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Dim msg As IGPMessage
            Dim pTempGPValue As IGPValue
            Dim pValue As IGPValue
            Dim dirty As Boolean
            Dim Param As IGPParameter
            Dim tableName As String
            Dim pApLayer As ApFramework9.ApLayer
            Dim pApField As ApFramework9.ApField
            Dim pApFields As ApFramework9.ApFields
            Dim pLayers As ApFramework9.ApLayers
            Dim dLineValue As IGPValue
            Dim dLineApLayer As ApFramework9.ApLayer

            'check errors in in_flowdir_raster parameter
            msg = gpMessages.GetMessage(0)
            If msg.IsError Then
                'reset to the AHDb value
                Param = CType(paramvalues.Element(0), IGPParameter)
                pValue = m_gpUtilities.UnpackGPValue(Param)
                ' On error the parameter is overwritten with the configured FlowDirGrid layer,
                ' replacing whatever the user entered.
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", tableName, True)

                pTempGPValue = ApConfigGPNoAHD.GPValueFromApLayer(tableName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pTempGPValue, Param)
                dirty = True
            End If

            'check errors in in_stream parameter
            msg = gpMessages.GetMessage(1)
            If msg.IsError Then
                'reset to the AHDb value
                Param = CType(paramvalues.Element(1), IGPParameter)
                pValue = m_gpUtilities.UnpackGPValue(Param)
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", tableName, True)

                pTempGPValue = ApConfigGPNoAHD.GPValueFromApLayer(tableName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pTempGPValue, Param)
                dirty = True
            End If

            'validate again to get the final messages, after you have made changes to the parameters
            If dirty Then gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'check errors in out_drainageline_feature parameter 
            'If only if there is no errors in other parameters before output
            If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then

                ' Builds a DrainageLine template with five string fields flagged
                ' apFieldMustCreate, the same set Execute creates at its own DrainageLine layer.
                pLayers = New ApFramework9.ApLayers
                pApLayer = pLayers.Create("DrainageLine", False)
                ' Add Fields
                pApFields = pApLayer.Fields
                pApField = pApFields.Create("HYDROID", _
                            ApFramework9.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeString)
                pApFields.Add(pApField, pApField.TagName)

                pApField = pApFields.Create("GRIDID", _
                            ApFramework9.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeString)
                pApFields.Add(pApField, pApField.TagName)

                pApField = pApFields.Create("NEXTDOWNID", _
                            ApFramework9.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeString)
                pApFields.Add(pApField, pApField.TagName)

                pApField = pApFields.Create("FROMNODE", _
                            ApFramework9.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeString)
                pApFields.Add(pApField, pApField.TagName)

                pApField = pApFields.Create("TONODE", _
                            ApFramework9.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeString)
                pApFields.Add(pApField, pApField.TagName)

                pLayers.Add(pApLayer, pApLayer.TagName)

                Dim drainageLineParam As IGPParameter

                drainageLineParam = CType(paramvalues.Element(2), IGPParameter)
                dLineValue = m_gpUtilities.UnpackGPValue(drainageLineParam)

                ' Field information is applied only when the user supplied an output value; an
                ' empty output is left as it is.
                If Not dLineValue.IsEmpty Then
                    pApLayer = pLayers.GetApLayerByTagName("DrainageLine")
                    ' Looks up the DrainageLine layer by the template's tag with an empty name,
                    ' then copies its field definitions onto the output parameter.
                    dLineApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True)
                    ApConfigGPNoAHD.UpdateGPParameterWithFields(drainageLineParam, dLineApLayer)
                End If

            End If

            Return gpMessages

        Catch ex As Exception
            ' An exception is reported as an error in a new messages object, so the caller still
            ' gets a validation result.
            Dim errMessages As IGPMessages = New GPMessages
            errMessages.AddError(2, ex.ToString)
            Return errMessages

        End Try

    End Function


    ''' <summary>
    ''' Validates without updating values, resets erroneous inputs 0, 1, 3 and 4 to their configured
    ''' layers, validates again and stops if flow direction or stream is still in error. It then
    ''' resolves all five layers, opens the stream's "_FS" table, runs the drainage line operation
    ''' and adds the output to the map when allowed. Errors are reported through the message
    ''' argument rather than thrown.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try
            Dim gpMessages As IGPMessages
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim msg As IGPMessage
            Dim tableName As String
            Dim param As IGPParameter
            Dim pTempGPValue As IGPValue
            Dim pApLayer As ApFramework9.ApLayer
            Dim pValue As IGPValue
            Dim dirty As Boolean

            ' Any error at all, including one on the output parameter, forces the second
            ' validation at 316 even if no input is reset.
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                dirty = True
            End If

            msg = gpMessages.GetMessage(0)
            If msg.IsError Then

                param = CType(paramvalues.Element(0), IGPParameter)
                pValue = m_gpUtilities.UnpackGPValue(param)
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", tableName, True)

                pTempGPValue = ApConfigGPNoAHD.GPValueFromApLayer(tableName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pTempGPValue, param)
                dirty = True
            End If

            msg = gpMessages.GetMessage(1)
            If msg.IsError Then
                'reset to the AHDb value
                param = CType(paramvalues.Element(1), IGPParameter)
                pValue = m_gpUtilities.UnpackGPValue(param)
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", tableName, True)

                pTempGPValue = ApConfigGPNoAHD.GPValueFromApLayer(tableName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pTempGPValue, param)
                dirty = True
            End If

            ' Unlike Validate, Execute also resets the optional sink watershed and sink link
            ' parameters when they report errors.
            msg = gpMessages.GetMessage(3)
            If msg.IsError Then
                'reset to the AHDb value
                param = CType(paramvalues.Element(3), IGPParameter)
                pValue = m_gpUtilities.UnpackGPValue(param)
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkWatershed", tableName, True)

                pTempGPValue = ApConfigGPNoAHD.GPValueFromApLayer(tableName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pTempGPValue, param)
                dirty = True
            End If

            msg = gpMessages.GetMessage(4)
            If msg.IsError Then
                'reset to the AHDb value
                param = CType(paramvalues.Element(4), IGPParameter)
                pValue = m_gpUtilities.UnpackGPValue(param)
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SinkLink", tableName, True)

                pTempGPValue = ApConfigGPNoAHD.GPValueFromApLayer(tableName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pTempGPValue, param)
                dirty = True
            End If

            If dirty Then gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' The flag is reused from here on to mean that Execute must stop.
            dirty = False

            ' Only flow direction and stream errors halt the run; remaining errors on the output
            ' or sink parameters are not reported here.
            msg = gpMessages.GetMessage(0)
            If msg.IsError Then
                message.AddError(2, "in_flowdir_raster not defined properly.")
                dirty = True
            End If

            msg = gpMessages.GetMessage(1)
            If msg.IsError Then
                message.AddError(2, "in_stream_features not defined properly.")
                dirty = True
            End If
            If dirty Then Exit Sub

            param = CType(paramvalues.Element(0), IGPParameter)
            Dim flowdirGV As IGPValue = m_gpUtilities.UnpackGPValue(param)

            param = CType(paramvalues.Element(1), IGPParameter)
            Dim in_streamGV As IGPValue = m_gpUtilities.UnpackGPValue(param)

            Dim out_drainagelineParam As IGPParameter = CType(paramvalues.Element(2), IGPParameter)
            Dim out_drainagelineGV As IGPValue = m_gpUtilities.UnpackGPValue(out_drainagelineParam)

            param = CType(paramvalues.Element(3), IGPParameter)
            Dim in_sinkwatershedGV As IGPValue = m_gpUtilities.UnpackGPValue(param)

            param = CType(paramvalues.Element(4), IGPParameter)
            Dim in_sinklinkGV As IGPValue = m_gpUtilities.UnpackGPValue(param)

            'following code is here so that it recognizes if AHTools is already open when called from
            'some other program.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            ' The configuration is resolved again because Execute may run without ParameterInfo in
            ' the same process, for example when the tool is called from another program.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim iDebug As Integer = m_apProgMgr.iProgDebug

            ' Maps each layer tag to the GP value the user gave; GetApLayersByGPValueCollection
            ' resolves the layers by these tags.
            Dim inputParams As Hashtable = New Hashtable

            'Create the apLayer param list and load the Input and Output layers from the GPValue collection.
            Dim pApLayers As ApFramework9.ApLayers = New ApFramework9.ApLayers

            pApLayer = pApLayers.Create("FlowDirGrid", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            inputParams.Add(pApLayer.TagName, flowdirGV)

            pApLayer = pApLayers.Create("Stream", True)

            Dim pApFields As ApFramework9.ApFields = pApLayer.Fields
            Dim pApField As ApFramework9.ApField

            ' Stream fields are flagged apFieldMustExist, while the DrainageLine fields below are
            ' flagged apFieldMustCreate.
            pApField = pApFields.Create("HYDROID", _
                        ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("NEXTDOWNID", _
                        ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("FROMNODE", _
                        ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("TONODE", _
                        ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)
            inputParams.Add(pApLayer.TagName, in_streamGV)


            ' The output layer is declared as a polyline layer created with the fields listed
            ' below.
            pApLayer = pApLayers.Create("DrainageLine", False, ApFramework9.ApLayerType.apPolyline, ApFramework9.ApLayerCreation.apCreateWithFieldsInLayer)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", _
                        ApFramework9.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("GRIDID", _
                        ApFramework9.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("NEXTDOWNID", _
                        ApFramework9.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("FROMNODE", _
                        ApFramework9.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("TONODE", _
                        ApFramework9.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)
            inputParams.Add(pApLayer.TagName, out_drainagelineGV)

            pApLayer = pApLayers.Create("SinkWatershedGrid", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            inputParams.Add(pApLayer.TagName, in_sinkwatershedGV)

            pApLayer = pApLayers.Create("SinkLink", True)
            pApFields = pApLayer.Fields
            pApLayers.Add(pApLayer, pApLayer.TagName)
            inputParams.Add(pApLayer.TagName, in_sinklinkGV)

            Dim errMsg As String

            ' Returns the resolved layers by tag; any text in errMsg aborts the run below.
            Dim gpApLayers As ApFramework9.ApLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
                    pApLayers, inputParams, errMsg, Nothing)

            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If


            Dim inStreamApLayer As ApFramework9.ApLayer
            inStreamApLayer = gpApLayers.GetApLayerByTagName("Stream")
            Dim inStreamFLayer As IFeatureLayer
            inStreamFLayer = inStreamApLayer.pLayer

            Dim pUtils As ApFramework9.ApUtilsGen
            pUtils = New ApFramework9.ApUtilsGenClass

            Dim workspace As String
            ' First guess for the "_FS" table is the stream layer's own target location, with a
            ' trailing backslash added.
            workspace = inStreamApLayer.TargetLocation & "\"
            Dim Ftable As ITable

            Try
                ' An exception is ignored here so a failed open falls through to the retry and
                ' then to the Nothing check.
                Ftable = m_gpUtilities.OpenTableFromString(workspace & inStreamApLayer.Name & "_FS")
            Catch ex As Exception
            End Try

            If Ftable Is Nothing AndAlso Not String.IsNullOrEmpty(m_ahProjName) Then

                ' This retries one level up by cutting the project name off the end of
                ' TargetLocation. For example, "D:\h\basin.mdb\Proj" with m_ahProjName "Proj"
                ' gives "D:\h\basin.mdb\". m_ahProjName is only set when the tools are found in
                ' the map. If it is not set, this retry is skipped.
                workspace = inStreamApLayer.TargetLocation.Substring(0, inStreamApLayer.TargetLocation.Length - m_ahProjName.Length)

                Try
                    Ftable = m_gpUtilities.OpenTableFromString(workspace & inStreamApLayer.Name & "_FS")
                Catch ex As Exception
                End Try

            End If
            ' Both attempts failed, so the run stops; the message points the user to the
            ' NextDownID function.
            If Ftable Is Nothing Then

                errMsg = inStreamApLayer.Name & "_FS table does not exist in " & workspace & ". Run NextDownID function and try again!"
                message.AddError(2, errMsg)
                Exit Sub

            End If
            Dim pApLayer2 As ApFramework9.ApLayer
            pApLayer2 = gpApLayers.GetApLayerByTagName("FlowDirGrid")
            Dim flowdirRLayer As IRasterLayer
            flowdirRLayer = pApLayer2.pLayer
            Dim flowdirGDS As IGeoDataset
            ' The flow direction raster is read as a geodataset only to get its mean cell size.
            flowdirGDS = flowdirRLayer.Raster

            Dim meanCellSize As Double
            meanCellSize = RasterHelper.GetMeanCellSize(flowdirGDS, errMsg)

            Dim stepSize As String
            ' Step size comes from the BurnStreamSlope configuration node and is given in cells.
            ' Empty or non-numeric values become 1, the number is parsed with the regional decimal
            ' separator, then multiplied by the mean cell size. For example StepSize "2" with a 30
            ' unit cell gives 60, and an empty value gives 30.
            stepSize = m_apProgMgr.GetFunctionParam(m_configNodeName, "BurnStreamSlope", "StepSize", "")
            stepSize = Microsoft.VisualBasic.IIf(stepSize = "", 1, stepSize)
            stepSize = Microsoft.VisualBasic.IIf(IsNumeric(stepSize), stepSize, 1)
            stepSize = ApConfigGPNoAHD.ParseNumberWithRegionalSettingsDelimiter(stepSize)
            stepSize = CDbl(stepSize) * meanCellSize

            ' Runs the drainage line operation with the resolved layers, the "_FS" table, the step
            ' size in map units, the debug flag and the cancel tracker; errors come back through
            ' errMsg.
            ArcHydroOp.DrainageLineFromStream(gpApLayers, Ftable, stepSize, m_apProgMgr.iProgDebug, _
                        trackcancel, message, errMsg)

            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If


            'Now Load the outputs to the Map.
            If m_gpUtilities.CanAddToMap Then
                pApLayer = gpApLayers.GetApLayerByTagName("DrainageLine")
                out_drainagelineGV = m_gpUtilities.CreateParameterValue(pApLayer.TargetLocation & "\" & pApLayer.Name, _
                                New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(out_drainagelineGV, out_drainagelineParam)
                m_gpUtilities.AddToMap(out_drainagelineGV, pApLayer.Name, False, Nothing)
                out_drainagelineParam.Value.SetAsText(pApLayer.TargetLocation & "\" & pApLayer.Name)
            End If

        Catch ex As Exception
            ' Any exception ends the run as an error message with the full exception text; nothing
            ' is rethrown to the caller.
            message.AddError(2, ex.ToString)
        Finally


        End Try

    End Sub
End Class
