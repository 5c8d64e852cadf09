' Implements an ArcGIS geoprocessing tool that runs the Arc Hydro drainage point operation over a
' flow accumulation raster, a catchment raster and catchment features, and writes drainage point
' features. ParameterInfo loads the Arc Hydro configuration named by the "ahdocument" and
' "ahprojectname" environment values and builds four parameters, in a fixed order, from the
' configured layers. Validate and Execute both replace any of the first three inputs that fail
' internal validation with the configured default, then revalidate. Execute then pairs each
' parameter with a tagged layer description, runs the operation, saves the configuration node back
' to the document and adds the output to the map. The configuration manager, node name and GP
' utilities are shared fields set by ParameterInfo. Execute releases the manager when it finishes,
' so the next Validate or Execute call rebuilds them through ParameterInfo.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ApFramework9

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports VB = Microsoft.VisualBasic
Imports System.IO
''' <summary>
''' Exposed to COM under fixed identifiers and a ProgId so the geoprocessing framework can create
''' the tool through COM.
''' </summary>
<ComClass("5e4ff5c7-ef43-46e4-9452-50f6d21e17a0", "fbbcd54a-6e0a-4efb-a0de-3b6bb6585439", "be0dae87-4e39-4fca-b949-c525b6478093"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHDrainagePointProcessing")> _
Public Class AHDrainagePointProcessing
    Implements IGPFunction
    'http://help.arcgis.com/EN/ArcGISDesktop/10.0/help/index.html#/
    'Reference_for_geoprocessing_in_Python/00170000027r000000/00170000027r000000.htm
    
#Region "class factory property"

    ''' <summary>
    ''' Cached parameter list returned by ParameterInfo. Validate and Execute pass it to
    ''' InternalValidate as the schema for the values the user supplied.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Created only in ParameterInfo. Validate and Execute use it without creating it, so both
    ''' first make sure ParameterInfo has run.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Configuration manager loaded from the Arc Hydro document. Execute releases it and sets it to
    ''' Nothing in its Finally block, which is the signal for the next call to rebuild everything.
    ''' </summary>
    Private m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Node name returned by LoadXml. It is passed to every ApConfigGP lookup and to SaveNode2File,
    ''' so it must come from the same LoadXml call as the current m_apProgMgr.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    Private m_ahProjName As String
    'geoprocessing tool name
    Private Const m_toolName As String = "DrainagePointProcessing"

    ' Location of the metadata file that describes the tool.
    Private m_metaDataFile As String = "DrainagePointProcessing_archydro.xml"

    ' The ID of the topic in the help file.
    Private m_helpContextID As Long = 60030019

    ''' <summary>
    ''' Created once per instance and used only to read the "ahdocument" and "ahprojectname"
    ''' environment values.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass()

#End Region

#Region "IGPFunction Members"

#Region "Properties"

    Public ReadOnly Property Name() As String Implements _
    IGPFunction.Name

        Get
            ' Matches m_toolName, which FullName uses to look the tool up in the factory, so the
            ' two strings must stay equal.
            Return "DrainagePointProcessing" ' Name is what shows up in the toolbox
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements _
        IGPFunction.DisplayName

        Get
            ' DisplayName is what shows up in dialogs
            Return "Drainage Point Processing"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements _
        IGPFunction.FullName

        Get
            ' A new factory is created on each read and asked for the function name registered
            ' under m_toolName.
            Dim factoryIn As IGPFunctionFactory = New AHGPFunctionFactory
            Return factoryIn.GetFunctionName(m_toolName)
        End Get
    End Property

    'This tool does not have a renderer
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements _
        IGPFunction.GetRenderer

        'pass in a parameter to affect the renderer for that param

        'return a raster/feature/etc renderer to set the param layer's renderer
        'return Nothing to let ArcMap deal with setting the layer's renderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements _
        IGPFunction.HelpContext

        Get
            ' The Long field is narrowed to the Integer the interface expects; the stored value is
            ' within Integer range.
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements _
    IGPFunction.HelpFile

        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements _
        IGPFunction.IsLicensed

        'let anyone use this as it is just internal processing
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements _
    IGPFunction.MetadataFile

        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements _
        IGPFunction.DialogCLSID

        Get
            ' Returning Nothing leaves the framework's standard tool dialog in use.
            Return Nothing
        End Get
    End Property

#End Region

    Public ReadOnly Property ParameterInfo() As IArray Implements _
        IGPFunction.ParameterInfo

        Get
            ' Any failure while reading the environment, loading the configuration or building
            ' parameters returns Nothing instead of throwing.
            Try
                ' Each read replaces the utilities object, so later Validate or Execute calls use
                ' the instance from the most recent build.
                m_gpUtilities = New GPUtilitiesClass
                'Populate the AH and AH project information
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                ' CheckAndCreateAHD may return a different document path, and that returned path
                ' is the one loaded and later saved by Execute.
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                '
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
                '
                m_apProgMgr = New ApProgWorkMgrClass
                ' LoadXml both loads the document into the manager and returns the node name that
                ' scopes all later layer lookups.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Dim gpParams As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                ' Handed to each GetApLayer call. Only after the DrainagePoint lookup is it passed
                ' on as a parameter value; the three inputs are built with an empty value.
                Dim patameterValue As String

                'in_flowacc_raster
                Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", patameterValue)

                ' The order of Add calls fixes the indices 0 to 3 that Validate and Execute rely
                ' on: flow accumulation, catchment raster, catchment features, then the output
                ' drainage points.
                Dim gpParameter As IGPParameterEdit = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_flowacc_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)

                gpParams.Add(gpParameter)

                'in_catchment_raster'
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", patameterValue)
                gpParameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_catchment_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParams.Add(gpParameter)

                'in_catchment_features''
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", patameterValue)
                gpParameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParams.Add(gpParameter)

                'out_drainagepoint_features''
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainagePoint", patameterValue)
                Dim gpParamOut As IGPParameterEdit
                ' The output parameter is the only one seeded with patameterValue from its layer
                ' lookup.
                gpParamOut = ApConfigGP.GetGPParameterFromApLayer(patameterValue, apLayer, "out_drainagepoint_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParams.Add(gpParamOut)

                Return gpParams
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, _
        ByVal updateValues As Boolean, _
        ByVal envMgr As IGPEnvironmentManager) As IGPMessages _
        Implements IGPFunction.Validate
        ' Validate first fills in failing inputs from configuration, revalidates if anything
        ' changed, then refreshes the output schema when no errors remain.
        Try

            ' The parameter list is built once and cached, and rebuilt after Execute has released
            ' the manager. Building it also creates m_gpUtilities and m_apProgMgr, which the code
            ' below uses.
            If m_parameters Is Nothing OrElse m_apProgMgr Is Nothing Then m_parameters = Me.ParameterInfo
            'internal validate
            Dim msgs As IGPMessages = _
            m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                        updateValues, _
                        True, _
                        envMgr)
            Dim updateNeeded As Boolean

            Dim msg As IGPMessage

            Dim parameter As IGPParameter
            Dim gpValue As IGPValue
            Dim patameterValue As String

            'iterate through all messages and update from default
            msg = msgs.GetMessage(0)
            If msg.IsError Then
                parameter = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(parameter)

                'in_flowacc_raster
                Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", patameterValue)
                ' Builds an input value from the layer configured under this tag, which then
                ' overwrites whatever the user entered for this parameter.
                Dim gpValue1 As IGPValue = ApConfigGP.GPValueFromApLayer(patameterValue, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue1, parameter)
                ' Marks that a parameter was rewritten, so the messages from the first validation
                ' are stale.
                updateNeeded = True

            End If

            msg = msgs.GetMessage(1)
            If msg.IsError Then
                parameter = paramvalues.Element(1)
                gpValue = m_gpUtilities.UnpackGPValue(parameter)

                'in_catchment_raster
                Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", patameterValue)
                Dim gpValue1 As IGPValue = ApConfigGP.GPValueFromApLayer(patameterValue, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue1, parameter)
                updateNeeded = True

            End If


            msg = msgs.GetMessage(2)
            If msg.IsError Then
                parameter = paramvalues.Element(2)
                gpValue = m_gpUtilities.UnpackGPValue(parameter)

                'in_catchment_features
                Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", patameterValue)
                Dim gpValue1 As IGPValue = ApConfigGP.GPValueFromApLayer(patameterValue, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue1, parameter)
                updateNeeded = True

            End If


            'um, now for some more custom controls
            'You are responsible for updating all parameters.
            If updateNeeded Then

                'I made a change to one or more parameter, so I need
                'to revalidate everything, get the messages, and 
                'send them to ArcMap
                msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                updateValues, True, envMgr)


            End If

            'update derived parameters
            'drainage points 
            If msgs.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                'get layersequence
                Dim apLayers As ApLayers = New ApLayers
                ' Throwaway layer collection holding only a DrainagePoint description. It is used
                ' to look up the configured output layer by tag name.
                Dim apLayer As ApLayer = apLayers.Create("DrainagePoint", , , , , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)

                'add hydroid into schema in advance as we will call this tool before applying changes
                Dim apFields As ApFields = apLayer.Fields
                ' HydroID and DrainID are declared as string fields that may already exist. The
                ' output schema shown in the dialog then carries them before the operation stamps
                ' them.
                Dim apField As ApField = apFields.Create("HydroID", ApFieldMustExist.ApFieldMayExist, esriFieldType.esriFieldTypeString, , , 0, 0, , 1)
                apFields.Add(apField, apField.TagName)
                apField = apFields.Create("DrainID", ApFieldMustExist.ApFieldMayExist, esriFieldType.esriFieldTypeString, , , 0, 0, , 1)

                apFields.Add(apField, apField.TagName)

                'add hydroid and drainid in advance as field stamping will not be done before all is done
                apLayers.Add(apLayer, apLayer.TagName)

                ' The output is refreshed only when the flow accumulation input (element 0) has a
                ' value; with it empty, the output parameter is left untouched.
                Dim gpParameter As IGPParameter = paramvalues.Element(0)
                Dim streamlinkgpValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParameter)

                If Not streamlinkgpValue.IsEmpty Then 'imput Table is not empty then


                    ' Index 3 is the drainage point output parameter.
                    parameter = paramvalues.Element(3)

                    Dim symbolLayer As ApLayer = apLayers.GetApLayerByTagName("DrainagePoint")
                  
                    ' The output layer is looked up with an empty value string, so only its
                    ' configured fields and symbology are applied, not a path.
                    apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                symbolLayer.TagName, "")


                    'update the output parameter with updated field argument information and symbology


                    ApConfigGP.UpdateGPParameterWithFields(parameter, apLayer)

                    ' Re-unpacked after UpdateGPParameterWithFields so the value reflects the
                    ' updated parameter.
                    gpValue = m_gpUtilities.UnpackGPValue(parameter)

                    ' An empty output value is not updated, so a user who has not named the output
                    ' sees no derived properties.
                    If Not gpValue.IsEmpty Then
                        'update output with tableType and geomtryType
                        ApConfigGP.UpdateOutputProperties(envMgr, streamlinkgpValue, gpValue)

                        ' Packs the adjusted value back so the dialog shows the output's table and
                        ' geometry type.
                        m_gpUtilities.PackGPValue(gpValue, parameter)

                    End If
                End If


            End If
            Return msgs
        Catch ex As Exception
            ' Any exception is returned to the dialog as an error message.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Severity code 2 with the full exception text, matching how Execute reports errors.
            errMsgs.AddError(2, ex.ToString)
            Return errMsgs
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As IArray, _
        ByVal trackcancel As ITrackCancel, _
        ByVal envMgr As IGPEnvironmentManager, _
        ByVal message As IGPMessages) Implements IGPFunction.Execute

        Try

            ' After a previous Execute has released the manager, this rebuilds the parameters,
            ' manager, node name and utilities before anything else runs.
            If m_parameters Is Nothing OrElse m_apProgMgr Is Nothing Then m_parameters = Me.ParameterInfo
            'internal validate again to get auto conversions
            'derived conversions do not work in execute
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' Starts true whenever the first validation reports an error, so revalidation happens
            ' even if no default gets substituted below.
            Dim needUpdate = False
            If msgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                needUpdate = True
            End If

            Dim msg As IGPMessage
            Dim parameter As IGPParameter
            Dim gpValue As IGPValue
            Dim patameterValue As String
            Dim apLayer As ApLayer

            'iterate through all messages and update from default
            msg = msgs.GetMessage(0)
            ' The same default substitution as in Validate, applied again because Execute receives
            ' the values independently of the dialog.
            If msg.IsError Then
                parameter = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(parameter)
                'in_flowacc_raster
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", patameterValue)
                Dim gpValue1 As IGPValue = ApConfigGP.GPValueFromApLayer(patameterValue, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue1, parameter)
                needUpdate = True

            End If

            msg = msgs.GetMessage(1)
            If msg.IsError Then
                parameter = paramvalues.Element(1)
                gpValue = m_gpUtilities.UnpackGPValue(parameter)
                'in_catchment_raster
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", patameterValue)
                Dim gpValue1 As IGPValue = ApConfigGP.GPValueFromApLayer(patameterValue, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue1, parameter)
                needUpdate = True

            End If


            msg = msgs.GetMessage(2)
            If msg.IsError Then
                parameter = paramvalues.Element(2)
                gpValue = m_gpUtilities.UnpackGPValue(parameter)
                'in_catchment_features
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", patameterValue)
                Dim gpValue1 As IGPValue = ApConfigGP.GPValueFromApLayer(patameterValue, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue1, parameter)
                needUpdate = True

            End If

            'um, now for some more custom controls
            'You are responsible for updating all parameters.
            If needUpdate Then

                'I made a change to one or more parameter, so I need
                'to revalidate everything, get the messages, and 
                'send them to ArcMap
                msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                            False, False, envMgr)


            End If


            'this is execute so push severity 1 messages to errors and quit
            needUpdate = False
            ' Only messages 0 and 1 stop execution here; problems with the catchment features or
            ' the output are left for the layer resolution and operation below.
            msg = msgs.GetMessage(0)
            If msg.IsError Then
                message.AddError(2, "in_streamlink_raster not defined properly.")
                needUpdate = True

            End If
            msg = msgs.GetMessage(1)
            If msg.IsError Then
                message.AddError(2, "in_sinklink_raster not defined properly.")
                needUpdate = True

            End If
            ' Both checks run before exiting so every failing input is reported in one pass.
            If needUpdate Then Exit Sub

            Dim streamlinkgpValue As IGPValue
            Dim sinklinkgpValue As IGPValue
            Dim catchmentgpValue As IGPValue
            Dim tablegpValue As IGPValue

            'get the parameters out of the array
            parameter = paramvalues.Element(0)
            ' Each value is taken by the fixed parameter index set up in ParameterInfo; the
            ' variable names are kept as they stand.
            streamlinkgpValue = m_gpUtilities.UnpackGPValue(parameter)
            parameter = paramvalues.Element(1)
            sinklinkgpValue = m_gpUtilities.UnpackGPValue(parameter)
            parameter = paramvalues.Element(2)
            catchmentgpValue = m_gpUtilities.UnpackGPValue(parameter)
            parameter = paramvalues.Element(3)
            tablegpValue = m_gpUtilities.UnpackGPValue(parameter)


            ' Environment values are read again and a fresh manager is loaded. This keeps the run
            ' from depending on the state built during ParameterInfo.
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            ' The manager built by ParameterInfo is released before being replaced so its COM
            ' reference is not left held.
            If m_apProgMgr IsNot Nothing Then Marshal.ReleaseComObject(m_apProgMgr)
            m_apProgMgr = New ApProgWorkMgrClass
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            ' Keyed by layer tag name, so each layer description below is paired with the GP value
            ' the user supplied for it.
            Dim gpValuehash As Hashtable = New Hashtable
            Dim apLayers As ApLayers = New ApLayers
            Dim apFields As ApFields
            Dim apField As ApField

            ' Input layers use ApNoCreation, so they describe existing data rather than something
            ' to be created.
            apLayer = apLayers.Create("FlowAccGrid", True, , ApLayerCreation.ApNoCreation, , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            apLayers.Add(apLayer, apLayer.TagName)
            gpValuehash.Add(CStr(apLayer.TagName), streamlinkgpValue)

            apLayer = apLayers.Create("CatchmentGrid", True, , ApLayerCreation.ApNoCreation, , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            apLayers.Add(apLayer, apLayer.TagName)
            gpValuehash.Add(CStr(apLayer.TagName), sinklinkgpValue)

            apLayer = apLayers.Create("Catchment", True, , ApLayerCreation.ApNoCreation, , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            apFields = apLayer.Fields
            ' HydroID must already exist on the catchment features, unlike the output, where it
            ' may be added.
            apField = apFields.Create("HydroID", ApFieldMustExist.ApFieldMustExist, esriFieldType.esriFieldTypeString, , , 0, 0, , 1)
            apFields.Add(apField, apField.TagName)
            apLayers.Add(apLayer, apLayer.TagName)
            gpValuehash.Add(CStr(apLayer.TagName), catchmentgpValue)

            ' The output layer is the only one created with ApAssignAGPGeneratedWorkspace and
            ' False as the second argument, matching its role as the written result.
            apLayer = apLayers.Create("DrainagePoint", False, , ApLayerCreation.ApAssignAGPGeneratedWorkspace, , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            apFields = apLayer.Fields
            apField = apFields.Create("HydroID", ApFieldMustExist.ApFieldMayExist, esriFieldType.esriFieldTypeString, , , 0, 0, , 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DrainID", ApFieldMustExist.ApFieldMayExist, esriFieldType.esriFieldTypeString, , , 0, 0, , 1)
            apFields.Add(apField, apField.TagName)
            apLayers.Add(apLayer, apLayer.TagName)
            gpValuehash.Add(CStr(apLayer.TagName), tablegpValue)

            ' Resolves every tagged description against its GP value and the configuration. A
            ' non-empty patameterValue afterwards carries the error text, and the run stops.
            Dim pApLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, gpValuehash, patameterValue)
            If patameterValue <> "" Then
                message.AddError(2, patameterValue)
                Exit Sub
            End If

            ' Runs the operation with the manager's debug flag, the cancel tracker and the message
            ' list. Failure is reported back through patameterValue.
            ESRI.PRIREFEN.ApHydro.ArcHydroOp.DrainagePointProcessing(pApLayers, m_apProgMgr.iProgDebug, trackcancel, message, patameterValue)

            If patameterValue <> "" Then
                message.AddError(2, patameterValue)
                Exit Sub
            End If

            'save it to an ahd
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            'set output to GP value
            If m_gpUtilities.CanAddToMap Then
                'update the output gp value
                apLayer = pApLayers.GetApLayerByTagName("DrainagePoint")

                ' The output path is built as TargetLocation, a backslash, and the layer Name. For
                ' example, a target location of C:\data\ah.gdb and a name of DrainagePoint give
                ' C:\data\ah.gdb\DrainagePoint.
                tablegpValue = m_gpUtilities.CreateParameterValue(apLayer.TargetLocation & "\" & apLayer.Name, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                ' parameter still holds element 3, the output, from the unpacking above, so the
                ' new value replaces the output parameter.
                m_gpUtilities.PackGPValue(tablegpValue, parameter)
                ' Adds the new feature layer to the map under the layer name.
                m_gpUtilities.AddToMap(tablegpValue, apLayer.Name, False, Nothing)
                ' The text is also set directly so the parameter shows the full output path.
                parameter.Value.SetAsText(apLayer.TargetLocation & "\" & apLayer.Name)

            End If
            ' Leaving here still runs the Finally block, so the manager is released on success as
            ' well.
            Exit Sub
        Catch ex As Exception
            ' Any exception becomes a severity 2 error in the tool's messages instead of
            ' propagating to the framework.
            message.AddError(2, ex.ToString)
        Finally
            ' Releasing and clearing the manager is what forces the guard in the next Validate or
            ' Execute call to rebuild everything through ParameterInfo.
            If m_apProgMgr IsNot Nothing Then
                Marshal.ReleaseComObject(m_apProgMgr)
                m_apProgMgr = Nothing

            End If
        End Try

    End Sub

#End Region


End Class
