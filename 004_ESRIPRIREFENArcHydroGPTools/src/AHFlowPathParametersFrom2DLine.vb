Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' Geoprocessing tool that fills flow path length, slope and elevation fields on the longest flow
''' path lines and writes the 10 and 85 percent points. Parameter order is fixed: flow path input 0,
''' raw DEM 1, point output 2, derived flow path output 3.
''' </summary>
Public Class AHFlowPathParametersFrom2DLine
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Private m_metaDataFile As String = "FlowPathParametersFrom2DLine_archydro.xml"
    ''' <summary>
    ''' HelpContext returns this value as an Integer. 60100008 is below the Integer limit of
    ''' 2147483647, so the narrowing keeps it exact.
    ''' </summary>
    Private m_helpContextID As Long = 60100008

    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray

    Private m_apProgMgr As ApProgworkMgr

    Private m_configNodeName As String
    Private m_ahdName As String
    Private m_ahProjName As String

    ''' <summary>
    ''' One geoprocessor per tool instance. Here it is only read for the AddOutputsToMap setting.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Private m_longestflowpathIndex As Integer
    Private m_slp1085pointIndex As Integer
    Private m_rawDEMindex As Integer
    Private m_outlongestflowpathIndex As Integer


    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must match the name passed to GetFunctionName in FullName.
            Return "FlowPathParametersFrom2DLine"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Flow Path Parameters from 2D Line"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            'add the category names seperated by '\' to create a custom category
            Dim pFac As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            Return pFac.GetFunctionName("FlowPathParametersFrom2DLine")
        End Get
    End Property


    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        'used to create a custom renderer or symbology for the parameter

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

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        'set the license level needed for execution
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

            Try

                'get the tool parameters based on the metadata
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                'Get the application level progwork manager for the focused map
                'Form the archydro project name
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")


                ' With no progwork manager in the map, the config is loaded from ArcHydroTools.xml
                ' in the application path. m_ahProjName is only set in the Else branch, so on this
                ' path it keeps whatever value it already had.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'create validated array
                Dim pArray As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                'create a parameter
                Dim pParam As IGPParameterEdit3 = New GPParameterClass
                Dim pOutParam As IGPParameterEdit3 = New GPParameterClass

                Dim curApLayer As ApLayer
                Dim paramName As String

                curApLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                            m_configNodeName, _
                                            m_ahProjName, _
                                            "LongestFlowPath", _
                                            paramName, _
                                            True, _
                                            ApLayer.ApLayerType.Unknown, _
                                            esriGeometryType.esriGeometryPoint, _
                                            ApLayer.ApHas.No, _
                                            ApLayer.ApHas.No, _
                                            Nothing)

                pParam = ApConfigGP.GetGPParameterFromApLayer("", _
                                                               curApLayer, _
                                                               "in_longestflowpath_features", _
                                                               esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                               esriGPParameterType.esriGPParameterTypeRequired, 0)
                pArray.Add(pParam)
                ' These index fields must match the order of the Add calls. Execute and
                ' UpdateParameters read paramvalues.Element by them, and Execute also assumes
                ' validation message i belongs to parameter i.
                m_longestflowpathIndex = 0

                curApLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                            m_configNodeName, _
                                            m_ahProjName, _
                                            "RawDEM", _
                                            paramName, _
                                            True, _
                                            ApLayer.ApLayerType.Unknown, _
                                            esriGeometryType.esriGeometryPoint, _
                                            ApLayer.ApHas.No, _
                                            ApLayer.ApHas.No, _
                                            Nothing)

                pParam = ApConfigGP.GetGPParameterFromApLayer("", _
                                                               curApLayer, _
                                                               "in_rawdem_raster", _
                                                               esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                               esriGPParameterType.esriGPParameterTypeRequired, 0)
                pArray.Add(pParam)
                m_rawDEMindex = 1

                curApLayer = ApConfigGP.GetApLayer(m_apProgMgr, _
                                                           m_configNodeName, _
                                                           m_ahProjName, _
                                                           "Slp1085Point", _
                                                           paramName, _
                                                           True, _
                                                           ApLayer.ApLayerType.Unknown, _
                                                           esriGeometryType.esriGeometryPoint, _
                                                           ApLayer.ApHas.No, _
                                                           ApLayer.ApHas.No, _
                                                           Nothing)
                ' Only this output parameter takes paramName as its name. It is the value passed
                ' to the GetApLayer call just above. The two inputs pass an empty name.
                pOutParam = ApConfigGP.GetGPParameterFromApLayer(paramName, _
                                                           curApLayer, _
                                                           "out_slp1085point_features", _
                                                           esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                           esriGPParameterType.esriGPParameterTypeRequired, 0)
                pArray.Add(pOutParam)
                m_slp1085pointIndex = 2


                ' This output is derived, not entered by the user. UpdateParameters fills in its
                ' schema from the flow path input and its fields.
                pOutParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_longestflowpath_features", "Output Longest Flow Path Feature Class")
                pArray.Add(pOutParam)
                m_outlongestflowpathIndex = 3

                Return pArray

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

            Finally
                ' Runs on success and on failure. WaitForPendingFinalizers blocks until finalizers
                ' queued by the collection have run, so every ParameterInfo call pays for a full
                ' collection.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try


        End Get
    End Property

    'Validate equivalent to updating parameter in VB6 toolbar model
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate


        Dim pGPMessages As IGPMessages

        Try

            'relies on Internal Validate in the GPUtilities object
            '"An interface to access helper methods for tool and toolbox developers"

            'Bind to the dynamic gpparameter interface collection; 
            'GetParameterInfo also unpacks the composite geodatabase types
            If m_parameters Is Nothing Then
                ' Built only once. After UpdateParameters runs, m_parameters is replaced by the
                ' live paramvalues array.
                m_parameters = ParameterInfo
            End If

            'values and properties don't need to be updated for the version to work in add-in and dialog, but needed for GP authoring
            If updateValues = True Then
                UpdateParameters(paramvalues, envMgr)
            End If


            '!!!Callback function, the first paramter, dynamic parameter array, allows access to the tool parameters. 
            'This is critical in coding parameter validation.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, _
                                                         paramvalues, _
                                                         updateValues, True, _
                                                         envMgr)


            '
            'update messages, but don't over write underlying messages that were added by the internal validate, so one down layer
            '
            Me.UpdateMessages(paramvalues, envMgr, pGPMessages)

            Return pGPMessages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs

        End Try

    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try

            'relies on Internal Validate in the GPUtilities object
            Dim pGPMessages As IGPMessages
            ' Depends on m_gpUtilities and m_parameters having been set by ParameterInfo or
            ' Validate earlier. Execute never creates them itself.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim bHasError As Boolean
            ' This flag only decides whether validation runs again below. It is reset before the
            ' real error check.
            If (pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                bHasError = True
            End If

            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If


            'overwrite the default for GP
            If (pGPMessages.GetMessage(0).IsError) Then
                Dim curGpParam As IGPParameter
                curGpParam = paramvalues.Element(m_longestflowpathIndex)

                'unpack to get the current parameter
                m_gpUtilities.UnpackGPValue(curGpParam)
                Dim curApLayer As ApLayer
                Dim curApLayerName As String

                'overwrite from ArcHydroTools.xml
                curApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPath", curApLayerName, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
                'set the unpack value to be geodatabase table or feature layer
                Dim pGpValue As IGPValue
                pGpValue = ApConfigGP.GPValueFromApLayer(curApLayerName, curApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                'pack and update the tool
                m_gpUtilities.PackGPValue(pGpValue, curGpParam)
                bHasError = True
            End If

            ' Same fallback for the raw DEM, from the RawDEM tag.
            If (pGPMessages.GetMessage(1).IsError) Then
                Dim curGpParam As IGPParameter
                curGpParam = paramvalues.Element(m_rawDEMindex)

                'unpack to get the current parameter
                m_gpUtilities.UnpackGPValue(curGpParam)
                Dim curApLayer As ApLayer
                Dim curApLayerName As String

                'overwrite from ArcHydroTools.xml
                curApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", curApLayerName, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
                'set the unpack value to be geodatabase table or feature layer
                Dim pGpValue As IGPValue
                pGpValue = ApConfigGP.GPValueFromApLayer(curApLayerName, curApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                'pack and update the tool
                m_gpUtilities.PackGPValue(pGpValue, curGpParam)
                bHasError = True
            End If

            'do this so right value is taken care of
            If bHasError Then
                ' Validation runs again so the messages checked below reflect any substituted
                ' input values.
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' From here, only errors in the revalidated messages stop the run.
            bHasError = False
            'now that we validate it, retrieve it as IGPValue and process
            'connect to the data using the link being provided.
            If (pGPMessages.GetMessage(0).IsError) Then
                message.AddError(2, "in_longestflowpath_features not defined properly.")
                bHasError = True
            End If

            If (pGPMessages.GetMessage(1).IsError) Then
                message.AddError(2, "in_rawdem_raster not defined properly.")
                bHasError = True
            End If
           
            ' The output has no configured fallback. An error on it is only reported.
            If (pGPMessages.GetMessage(2).IsError) Then
                message.AddError(2, "out_slp1085point_features not defined properly.")
                bHasError = True
            End If

            'add code to deal with other errors, although as soon as u unpack, the message array gets screwed up
            If bHasError Then
                Return
            End If

            '
            'unpack value
            '
            Dim longestflowpathGpParam As IGPParameter
            longestflowpathGpParam = paramvalues.Element(m_longestflowpathIndex)
            Dim longestflowpathGpValue As IGPValue
            longestflowpathGpValue = m_gpUtilities.UnpackGPValue(longestflowpathGpParam)
            Dim pSpatialReference As ISpatialReference
            ' The spatial reference of the flow path input is passed on when the application
            ' layers are resolved below.
            pSpatialReference = CType(longestflowpathGpValue, IDEGeoDataset).SpatialReference

            Dim rawDEMGpParam As IGPParameter
            rawDEMGpParam = paramvalues.Element(m_rawDEMindex)
            Dim rawDEMGpValue As IGPValue
            rawDEMGpValue = m_gpUtilities.UnpackGPValue(rawDEMGpParam)

            Dim slp1085pointgpParam As IGPParameter
            slp1085pointgpParam = paramvalues.Element(m_slp1085pointIndex)
            Dim slp1085pointGpValue As IGPValue
            slp1085pointGpValue = m_gpUtilities.UnpackGPValue(slp1085pointgpParam)

            'this is where we start coding
            'for a given gpvalues, find the application layers
            Dim gpValueDic As New Hashtable
            Dim apLayersIn As New ApLayers
            Dim apLayersOut As ApLayers
            Dim tempApLayer As ApLayer
            Dim tempStr As String
            Dim pApField As ApField
            Dim apFields As ApFields

            'LongestFlowPath
            tempApLayer = apLayersIn.Create("LongestFlowPath", True)
            apFields = tempApLayer.Fields
            'add fields
            pApField = apFields.Create("DRAINID", ApField.ApFieldMustExist.MustExist)
            tempStr = apFields.Add(pApField, pApField.TagName)
            pApField = apFields.Create("LENGTHMI", ApField.ApFieldMustExist.Required)
            tempStr = apFields.Add(pApField, pApField.TagName)
            pApField = apFields.Create("SLPFM", ApField.ApFieldMustExist.Required)
            tempStr = apFields.Add(pApField, pApField.TagName)
            pApField = apFields.Create("SLP1085FM", ApField.ApFieldMustExist.Required)
            tempStr = apFields.Add(pApField, pApField.TagName)
            pApField = apFields.Create("SLP", ApField.ApFieldMustExist.Required)
            tempStr = apFields.Add(pApField, pApField.TagName)
            pApField = apFields.Create("SLP1085", ApField.ApFieldMustExist.Required)
            tempStr = apFields.Add(pApField, pApField.TagName)
            pApField = apFields.Create("ELEVUP", ApField.ApFieldMustExist.Required)
            tempStr = apFields.Add(pApField, pApField.TagName)
            pApField = apFields.Create("ELEVDS", ApField.ApFieldMustExist.Required)
            tempStr = apFields.Add(pApField, pApField.TagName)
            pApField = apFields.Create("ELEV10", ApField.ApFieldMustExist.Required)
            tempStr = apFields.Add(pApField, pApField.TagName)
            pApField = apFields.Create("ELEV85", ApField.ApFieldMustExist.Required)
            tempStr = apFields.Add(pApField, pApField.TagName)

            tempStr = apLayersIn.Add(tempApLayer, tempApLayer.TagName)
            gpValueDic.Add(tempApLayer.TagName, longestflowpathGpValue)

            'rawDEM
            tempApLayer = apLayersIn.Create("RawDEM", True)
            tempStr = apLayersIn.Add(tempApLayer, tempApLayer.TagName)
            gpValueDic.Add(tempApLayer.TagName, rawDEMGpValue)

            'Slp1085Point
            tempApLayer = apLayersIn.Create("Slp1085Point", False, ApLayer.ApLayerType.Out, ApLayer.ApLayerCreation.Dup)
            apFields = tempApLayer.Fields
            'add fields
            pApField = apFields.Create("HYDROID", ApField.ApFieldMustExist.Required)
            tempStr = apFields.Add(pApField, pApField.TagName)
            pApField = apFields.Create("DRAINID", ApField.ApFieldMustExist.Required)
            tempStr = apFields.Add(pApField, pApField.TagName)
            pApField = apFields.Create("NAME", ApField.ApFieldMustExist.Required)
            tempStr = apFields.Add(pApField, pApField.TagName)
            pApField = apFields.Create("ELEV", ApField.ApFieldMustExist.Required)
            tempStr = apFields.Add(pApField, pApField.TagName)
            pApField = apFields.Create("LineID", ApField.ApFieldMustExist.Required)
            ' LineID is the only field here whose type is set explicitly, to Integer.
            pApField.FieldType = esriFieldType.esriFieldTypeInteger
            tempStr = apFields.Add(pApField, pApField.TagName)

            tempStr = apLayersIn.Add(tempApLayer, tempApLayer.TagName)
            gpValueDic.Add(tempApLayer.TagName, slp1085pointGpValue)

            Dim msg As String
            apLayersOut = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, _
                                                                m_ahProjName, apLayersIn, gpValueDic, _
                                                                msg, pSpatialReference, "", False)
            ' A non-empty message means the layers could not be resolved, so nothing is computed.
            If msg <> "" Then
                message.AddError(2, msg)
                Return
            End If

            Dim slp1085PointApLayer As ApLayer
            ' Looked up before the computation so its data path is available when the result is
            ' added to the map.
            slp1085PointApLayer = apLayersOut.GetApLayerByTagName("Slp1085Point")
            'branch out once to a standard function
            ArcHydroOp.ComputeFlowPathParametersfrom2DLine(apLayersOut, ApConfig.AppDebugLevel, trackcancel, message, msg)

            ' A message from the computation is reported as a warning only. The run still returns
            ' early, so the point layer is not added to the map.
            If msg <> "" Then
                message.AddWarning(msg)
                Return
            End If

            'add output to map
            If m_gpUtilities.CanAddToMap Then
                If m_geoProcessor.AddOutputsToMap Then
                    ' The output parameter is replaced by a feature layer value that points at the
                    ' feature class actually written.
                    slp1085pointGpValue = m_gpUtilities.CreateParameterValue(slp1085PointApLayer.FullDataPathFC, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(slp1085pointGpValue, slp1085pointgpParam)
                    'then add to the map
                    m_gpUtilities.AddToMap(slp1085pointGpValue, slp1085PointApLayer.Name, False, Nothing)

                    'apply the symbology
                    ApConfigGP.ApplySymbology(m_apProgMgr, slp1085PointApLayer)
                    ' The parameter text is set to the written feature class path again after
                    ' symbology is applied.
                    slp1085pointgpParam.Value.SetAsText(slp1085PointApLayer.FullDataPathFC)

                End If
            End If


            Return

        Catch ex As Exception
            ' Exceptions become error messages on the tool and are not rethrown.
            message.AddError(2, ex.ToString)

        End Try

    End Sub

    'Added for dialog use
    Private ReadOnly Property DialogCLSID1() As UID
        Get

        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        'NOTE: to make a custom category, add the category names to the tool FullName property

        'NOTE: always define a custom renderer or symbology for the parameter

        'NOTE: in the paramvalues array, parameters can be IGPParameter2 or IGPCompositeParameter. 
        'When set up for a composite data type, parameters are not unpacked.  

        'NOTE: Output features can change from version to version (for add data in interactive use).  For example from 
        'shapefile to file geodatabase feature class.  Must define that output properly and also properties of any 
        'parameter, especially the fields, in UpdateParameters().  The new field output workflows in GP were not 
        'really developed in last version.  Usually when the input changes, you automatically go through update parameters.

        'NOTE: trackcancel needs to be passed along into any function that is called where we want cancel to have effect 
        'in the application.
        Return
    End Sub

    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function

    Private ReadOnly Property HelpContext1() As Integer
        Get

        End Get
    End Property

    Private ReadOnly Property HelpFile1() As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property MetadataFile1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property Name1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property ParameterInfo1() As IArray
        Get

        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            '
            'get the tool parameters based on the metadata
            '

            Dim pMsg As IGPMessage = Messages
            If pMsg.IsError() Then
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try

            '
            'set the tool parameters based on the metadata
            '
            m_parameters = paramvalues
            Dim longestflowpathGpParam As IGPParameter
            longestflowpathGpParam = paramvalues.Element(m_longestflowpathIndex)
            Dim longestflowpathGpValue As IGPValue
            longestflowpathGpValue = m_gpUtilities.UnpackGPValue(longestflowpathGpParam)

            'here we need to add other dependent parameters
            If Not longestflowpathGpValue.IsEmpty Then

                'set the base one which defines the base format
                Dim slp1085pointGpParam As IGPParameter
                slp1085pointGpParam = paramvalues.Element(m_slp1085pointIndex)
                Dim slp1085pointGpValue As IGPValue
                slp1085pointGpValue = m_gpUtilities.UnpackGPValue(slp1085pointGpParam)

                'there needs to be a way to figure out which input field to attach it to
                'this is only referring to the output point feature
                ApConfigGP.UpdateOutputProperties(pEnvMgr, longestflowpathGpValue, slp1085pointGpValue)
                m_gpUtilities.PackGPValue(slp1085pointGpValue, slp1085pointGpParam)

                'this is really code to link it to output
                Dim outlongestflowpathGpParam As IGPParameter
                outlongestflowpathGpParam = paramvalues.Element(m_outlongestflowpathIndex)
                'now outlinkGpParam is what needs to be updated


                'This one need to be computed from inputs
                Dim apLayersIn As New ApLayers
                Dim tempApLayer As ApLayer
                Dim tempStr As String
                Dim pApField As ApField
                Dim apFields As ApFields

                'LongestFlowPath
                tempApLayer = apLayersIn.Create("LongestFlowPath", True)
                apFields = tempApLayer.Fields
                'add fields
                pApField = apFields.Create("DRAINID", ApField.ApFieldMustExist.MustExist)
                tempStr = apFields.Add(pApField, pApField.TagName)
                pApField = apFields.Create("LENGTHMI", ApField.ApFieldMustExist.Required)
                tempStr = apFields.Add(pApField, pApField.TagName)
                pApField = apFields.Create("SLPFM", ApField.ApFieldMustExist.Required)
                tempStr = apFields.Add(pApField, pApField.TagName)
                pApField = apFields.Create("SLP1085FM", ApField.ApFieldMustExist.Required)
                tempStr = apFields.Add(pApField, pApField.TagName)
                pApField = apFields.Create("SLP", ApField.ApFieldMustExist.Required)
                tempStr = apFields.Add(pApField, pApField.TagName)
                pApField = apFields.Create("SLP1085", ApField.ApFieldMustExist.Required)
                tempStr = apFields.Add(pApField, pApField.TagName)
                pApField = apFields.Create("ELEVUP", ApField.ApFieldMustExist.Required)
                tempStr = apFields.Add(pApField, pApField.TagName)
                pApField = apFields.Create("ELEVDS", ApField.ApFieldMustExist.Required)
                tempStr = apFields.Add(pApField, pApField.TagName)
                pApField = apFields.Create("ELEV10", ApField.ApFieldMustExist.Required)
                tempStr = apFields.Add(pApField, pApField.TagName)
                pApField = apFields.Create("ELEV85", ApField.ApFieldMustExist.Required)
                tempStr = apFields.Add(pApField, pApField.TagName)

                tempStr = apLayersIn.Add(tempApLayer, tempApLayer.TagName)

                ' The layer is read back by tag after it is added. The tag must match the
                ' "LongestFlowPath" name used in Create.
                tempApLayer = apLayersIn.GetApLayerByTagName("LongestFlowPath")

                'now get the parameter, but assign right now
                Dim curApLayer As ApLayer
                curApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, tempApLayer.TagName, "", True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.No, ApLayer.ApHas.No, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(outlongestflowpathGpParam, tempApLayer, curApLayer)

                'make the output
                ApConfigGP.UpdateOutputDETableWithInput(longestflowpathGpParam, outlongestflowpathGpParam)

                ' The input is unpacked again after the output was built from it, rather than
                ' reusing the value from the start of the method.
                longestflowpathGpValue = m_gpUtilities.UnpackGPValue(longestflowpathGpParam)
                Dim outlongestflowpathGpValue As IGPValue
                outlongestflowpathGpValue = m_gpUtilities.UnpackGPValue(outlongestflowpathGpParam)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, longestflowpathGpValue, outlongestflowpathGpValue)
                m_gpUtilities.PackGPValue(outlongestflowpathGpValue, outlongestflowpathGpParam)
            End If


            Return
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

End Class
