' Defines an Arc Hydro geoprocessing tool that hands an area polygon layer to
' ArcHydroOp.StoreAreaOutletsByNextDownstreamArea and reports the processed feature class as a
' derived output. ParameterInfo builds a two-entry parameter list: the required input area
' features and the derived output. It also records their positions in m_areaIndex and
' m_outputAreaIndex, which Validate, UpdateParameters and Execute then read. Execute validates the
' input, swaps in the configured "Area" layer if the first message is an error, and validates
' again. It then binds an ApLayer description (HYDROID, NEXTDOWNID, optional JUNCTIONID) to the
' input value before running the operation. The progress manager, config node name and project
' name are kept in fields: they come from a manager found in the map, or from ArcHydroTools.xml
' when none is found.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.DataSourcesFile

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.PRIREFEN.ApUniqueIDMgr

Public Class AHStoreAreaOutletsbyNextDownArea
    Implements IGPFunction2
#Region "gp function management"
    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "StoreAreaOutletsbyNextDownArea_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext, which narrows it to Integer; the value fits in that range.
    ''' </summary>
    Private m_helpContextID As Long = 60020010

    ''' <summary>
    ''' Created only in ParameterInfo; Validate and Execute call it without a null check, so
    ''' ParameterInfo must have run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate, then replaced with the current values
    ''' whenever UpdateParameters runs; Execute validates against whatever it holds.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As GeoProcessor = New GeoProcessor

    ''' <summary>
    ''' Full path of ArcHydroTools.xml, set only when no progress manager is found in the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a progress manager is found in the map; it is passed as the project name to
    ''' every layer lookup.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Returned by LoadXml and passed to every later config lookup; it is still Nothing on the
    ''' first call to GetProgMgrInMap.
    ''' </summary>
    Private m_configNodeName As String

#End Region

    ''' <summary>
    ''' COM identity GUIDs for this class.
    ''' </summary>
    Public Const ClassId As String = "e5a25fe4-588b-4e1e-9fbf-13d31b2948d4"
    Public Const InterfaceId As String = "b3c6dc4b-316f-4584-9995-5927d3501e1c"
    Public Const EventsId As String = "aea990fa-eebc-4749-8df1-bae035e4dfae"

#Region "GP Properties"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            'Enter a name for your function
            Return "StoreAreaOutletsbyNextDownArea"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            'Enter a display name for your function
            Return "Store Area Outlets by Next Downstream Area"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The factory resolves the function name by Name, so Name must match the name
            ' registered in AHGPFunctionFactory.
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(factory.GetFunctionName(Me.Name), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' Nothing leaves the default rendering in place.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return Me.m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' The tool reports itself as licensed in every case.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return Me.m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'If your function takes no arguments do not implement this interface
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo

        Get
            Try
                ' Created lazily so that repeated ParameterInfo calls reuse one utilities object.
                If IsNothing(m_gpUtilities) Then
                    m_gpUtilities = New GPUtilities
                End If
                ' A progress manager already attached to the map is reused; otherwise one is built
                ' standalone from the config file in the application folder.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If IsNothing(m_apProgMgr) Then
                    ''set progress manager for geoprocessing
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name is the map's element name, as resolved by the manager's
                    ' utilities.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array

                'input area polygon layer
                Dim tempParameter1 As IGPParameterEdit3
                Dim tempParameter2 As IGPParameterEdit3
                tempParameter1 = New GPParameter
                tempParameter2 = New GPParameter
                Dim fcnameArea As String
                Dim pAreaLayer As ApFramework.ApLayer

                ' Resolves the configured layer tagged "Area" for this project; it seeds the input
                ' parameter's default.
                pAreaLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Area", fcnameArea, True, ApLayer.ApLayerType.apAnyType, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNo, ApLayer.ApHas.apHasNo, Nothing)
                ' Input is required and has input direction; it is added first, so it sits at
                ' index 0.
                tempParameter1 = ApConfigGP.GetGPParameterFromApLayer("", pAreaLayer, "in_area_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                parameterArray.Add(tempParameter1)
                ' Later methods read the parameters through these recorded indexes, so they must
                ' match the order of the Add calls.
                m_areaIndex = 0
                ''add output area feature class
                tempParameter2 = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_area_features", "Output Area Feature Class")
                ' Derived output takes index 1.
                parameterArray.Add(tempParameter2)
                m_outputAreaIndex = 1

                Return parameterArray
            Catch ex As Exception
                ' On failure the error is logged and the property returns Nothing below.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs on both the success and error paths so that COM wrappers made while
                ' building parameters are finalized.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' If an exception is thrown, it is logged and the function returns it as an error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' The first Validate builds the parameter definitions that InternalValidate checks
            ' against.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            ''if condition is met have System update parameters
            If updateValues Then Me.UpdateParameters(paramvalues, envMgr)

            ' Checks the supplied values against m_parameters; UpdateMessages may then amend the
            ' result.
            Dim ms As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ''update messages if need be
            UpdateMessages(paramvalues, envMgr, ms)
            Return ms
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' A new message set carries the exception text as the only error, with code 2.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Both indexes stay 0 until ParameterInfo sets them.
    ''' </summary>
    Private m_areaIndex As Integer
    Private m_outputAreaIndex As Integer

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        ' Every failure in Execute, including a missing m_gpUtilities, is reported as an error
        ' message rather than thrown.
        Try
            ''set default to continue execution of main sub
            Dim blnCancel As Boolean

            ''use InternalValidate message object to test for errors
            Dim ms As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ''if InternalValidate message object found errors return to the caller
            '' we set blnCancel to True to make sure we exit gracefully
            If ms.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                ' Here blnCancel means "validate again", not "stop"; it is reset to False before
                ' the real stop test.
                blnCancel = True
            End If

            ' Same progress manager resolution as ParameterInfo, so Execute sees the same config
            ' node and project name.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If IsNothing(m_apProgMgr) Then
                ''set progress manager for geoprocessing
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'check error message
            If ms.GetMessage(0).IsError Then
                '' we fix the area layer

                Dim gpParamArea As IGPParameter
                Dim apAreaLayer As ApFramework.ApLayer
                Dim gpAreaValue As IGPValue
                Dim fcnameArea As String

                ' Parameter 0 is overwritten with the configured Area layer, so a bad or empty
                ' input is replaced rather than rejected outright.
                gpParamArea = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(gpParamArea)
                apAreaLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Area", fcnameArea, True, ApLayer.ApLayerType.apAnyType, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNo, ApLayer.ApHas.apHasNo, Nothing)
                gpAreaValue = ApConfigGP.GPValueFromApLayer(fcnameArea, apAreaLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)

                ' Packing the new value into the parameter lets the revalidation below see it.
                m_gpUtilities.PackGPValue(gpAreaValue, gpParamArea)

                '' rerun validate
                blnCancel = True
            End If

            If blnCancel = True Then
                ' Revalidation runs only if the first validation or the first message reported an
                ' error.
                ms = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            '' then start with default value
            blnCancel = False

            '' then use default value
            If ms.GetMessage(0).IsError Then
                ' Only the first message is checked, so errors in later messages do not stop
                ' execution.
                message.AddError(2, "in_area_features not defined properly.")
                blnCancel = True
            End If


            If blnCancel = True Then Exit Sub

            '  now it is ready for running the function
            Dim gpParam As IGPParameter
            Dim gpVal As IGPValue
            ' The input value is read through the index that ParameterInfo recorded.
            gpParam = paramvalues.Element(m_areaIndex)
            gpVal = m_gpUtilities.UnpackGPValue(gpParam)

            Dim dbL As Integer = ApConfigBasic.ProgDebugLevel

            ' The key is the layer tag "Area" and the value is the unpacked input GP value;
            ' GetApLayersByGPValueCollection uses the pair to bind the described layer to the
            ' actual dataset.
            Dim Lnk As New Hashtable    'link the layer with its GP value

            Dim apLayers As New ApFramework.ApLayers
            Dim subbasinLayer As ApFramework.ApLayer
            Dim pAreaSubbasinLayers As ApFramework.ApLayers
            Dim fld As ApFramework.ApField

            ''*********only a few fields is needed

            '' add area layer
            subbasinLayer = apLayers.Create("Area", True)

            ' HYDROID and NEXTDOWNID are marked must-exist, while JUNCTIONID may be absent;
            ' UpdateParameters builds the same description, so the two must stay in sync.
            fld = subbasinLayer.Fields.Create("HYDROID", ApField.ApFieldMustExist.apMustExist)
            subbasinLayer.Fields.Add(fld, fld.TagName)
            fld = subbasinLayer.Fields.Create("NEXTDOWNID", ApField.ApFieldMustExist.apMustExist)
            subbasinLayer.Fields.Add(fld, fld.TagName)
            fld = subbasinLayer.Fields.Create("JUNCTIONID", ApField.ApFieldMustExist.apMayExist)
            subbasinLayer.Fields.Add(fld, fld.TagName)

            apLayers.Add(subbasinLayer, subbasinLayer.TagName)

            ' The key must equal the tag under which the layer was added to apLayers.
            Lnk.Add(subbasinLayer.TagName, gpVal)

            '' connect configure file with GP layers
            Dim fcName As String
            ' fcName doubles as an error channel: non-empty text after the call is treated as a
            ' failure and reported as-is.
            pAreaSubbasinLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, Lnk, fcName, Nothing, "", False)

            If fcName <> "" Then
                message.AddError(2, fcName)
                Exit Sub
            End If

            '' store the area outlets
            ApHydro.ArcHydroOp.StoreAreaOutletsByNextDownstreamArea(pAreaSubbasinLayers, ApConfigBasic.ProgDebugLevel, _
                                                      trackcancel, message, fcName)

            ' The operation uses the same convention, so any text it leaves in fcName aborts
            ' before the outputs are set.
            If fcName <> "" Then
                message.AddError(2, fcName)
                Exit Sub
            End If

            '' set the output to the area feature class
            Dim pAreaLayer As ApFramework.ApLayer
            ' Looks up the resolved layer by the same "Area" tag to get its data path.
            pAreaLayer = pAreaSubbasinLayers.GetApLayerByTagName("Area")
            ' The input parameter is rewritten with the resolved path, for the case where it was
            ' bound from configuration.
            gpParam.Value.SetAsText(pAreaLayer.FullDataPathFC)

            ' The derived output gets the same path, so the output names the input feature class
            ' the operation worked on rather than a new dataset.
            CType(paramvalues.Element(m_outputAreaIndex), IGPParameter).Value.SetAsText(pAreaLayer.FullDataPathFC)

        Catch ex As Exception
            ' The full exception text, including the stack, goes into the tool messages.
            message.AddError(2, ex.ToString)
        End Try
    End Sub
#Region "Stubs for Backwards compatibility"
    'the following members are stubbed out to implement IGPFunction2
    'we have stubbed them here to ensure backwards compatibility
    Private ReadOnly Property IgpFunction_DialogCLSID() As UID
        Get
            ' These private members implement no interface; none of the shown code calls them, and
            ' each returns a default.
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property IgpFunction_DisplayName() As String
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Empty body; geoprocessing runs the IGPFunction2 Execute above instead.
    ''' </summary>
    Public Sub IgpFunction_Execute(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
    End Sub

    Private ReadOnly Property IgpFunction_FullName() As IName
        Get
            Return Nothing
        End Get
    End Property

    Public Function IgpFunction_GetRenderer(ByVal pParam As IGPParameter) As Object
        Return Nothing
    End Function

    Private ReadOnly Property IgpFunction_HelpContext() As Integer
        Get
            ' Nothing converts to 0 for an Integer return.
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property IgpFunction_HelpFile() As String
        Get
            Return Nothing
        End Get
    End Property

    Public Function IgpFunction_IsLicensed() As Boolean
        ' Nothing converts to False for a Boolean return.
        Return Nothing
    End Function

    Private ReadOnly Property IgpFunction_MetadataFile() As String
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property IgpFunction_Name() As String
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property IgpFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Leaves the messages unchanged; only an exception raised while inspecting them is logged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            ''supported severities
            '' esriMessage - information about the execution progress of a task
            ''esriWarningMessage - warning about a potential problem
            ''esriErrorMessage - occurs if the tool could not be executed

            If Messages.IsError = True Then
                ''could retrieve error message and do additional work
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Called from Validate only when updateValues is True.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            '' store parameters
            m_parameters = paramvalues

            Dim pApLayers As New ApFramework.ApLayers
            Dim pApLayer As ApFramework.ApLayer
            Dim pApField As ApFramework.ApField
            ' Same layer and field description as in Execute, here used to shape the output
            ' parameter's fields.
            pApLayer = pApLayers.Create("Area", True)

            pApField = pApLayer.Fields.Create("HYDROID", ApField.ApFieldMustExist.apMustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("NEXTDOWNID", ApField.ApFieldMustExist.apMustExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)
            pApField = pApLayer.Fields.Create("JUNCTIONID", ApField.ApFieldMustExist.apMayExist)
            pApLayer.Fields.Add(pApField, pApField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)

            Dim gpParamArea As IGPParameter
            Dim gpAreaValue As IGPValue
            ' Uses the indexes that ParameterInfo recorded, so ParameterInfo must have run before
            ' this.
            gpParamArea = paramvalues.Element(m_areaIndex)
            gpAreaValue = m_gpUtilities.UnpackGPValue(gpParamArea)
            ' The output is updated only once the input has a value; an empty input leaves the
            ' output untouched.
            If gpAreaValue.IsEmpty <> True Then
                Dim gpParamOutArea As IGPParameter
                gpParamOutArea = paramvalues.Element(Me.m_outputAreaIndex)
                pApLayer = pApLayers.GetApLayerByTagName("Area")

                'update output gp parameter
                Dim a2ApLayer As ApFramework.ApLayer
                ' Passes an empty feature class name; the configured layer for the "Area" tag
                ' supplies the reference fields for the output.
                a2ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.apAnyType, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNo, ApLayer.ApHas.apHasNo, Nothing)
                ' Copies the described field set onto the output parameter, based on the
                ' configured layer.
                ApConfigGP.UpdateGPParameterWithFields(gpParamOutArea, pApLayer, a2ApLayer)
                ''update the output table properities based on input
                ApConfigGP.UpdateOutputDETableWithInput(gpParamArea, gpParamOutArea)
                '' update output properties based on input
                gpAreaValue = m_gpUtilities.UnpackGPValue(gpParamArea)
                Dim hru2Value As IGPValue
                hru2Value = m_gpUtilities.UnpackGPValue(gpParamOutArea)
                ' Output properties are derived from the input value and the environment manager,
                ' then packed back into the output parameter.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, gpAreaValue, hru2Value)
                '' set output parameter
                m_gpUtilities.PackGPValue(hru2Value, gpParamOutArea)
            End If
        Catch ex As Exception
            ' Errors are logged only, so a failed update leaves the parameters as they were.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' No body, so the function returns Nothing.
    ''' </summary>
    Private Function IgpFunctionV2_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        ''this function individually implement function validate as some function parameters may have dependencies 
        ''on other parameters
    End Function
#End Region

End Class
