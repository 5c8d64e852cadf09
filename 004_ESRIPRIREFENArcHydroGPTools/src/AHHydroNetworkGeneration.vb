' Defines a geoprocessing tool that builds a hydro network from drainage line, catchment and
' drainage point feature classes, producing HydroEdge and HydroJunction outputs named by a
' network-name parameter. ParameterInfo builds a six-entry parameter array in one of two modes
' chosen by m_iInitTool: a placeholder mode whose array is cached, and a configured mode that
' resolves layers through the ArcHydroTools.xml program manager. Validate calls UpdateParameters,
' which on its first call switches the class to configured mode, copies configured defaults into
' empty leading parameters and repoints m_parameters at the live values. Execute revalidates,
' fills failing inputs from configuration, declares the fields each layer needs, resolves real
' layers and calls ArcHydroOp.GenerateHydroNetwork. When outputs may be added to the map, it then
' adds the two outputs and makes the new geometric network current in the network analysis
' extension.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.GISXDE

''' <summary>
''' One instance keeps state between ArcGIS's calls to ParameterInfo, Validate, UpdateParameters and
''' Execute, so the parameter indexes, the mode flag and m_parameters set by earlier calls are what
''' later calls read.
''' </summary>
Public Class AHHydroNetworkGeneration
    Implements IGPFunction2
    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Dim m_metaDataFile As String = "HydroNetworkGeneration_archydro.xml"
    ''' <summary>
    ''' Declared Long but handed out as Integer by HelpContext; 60090001 is below 2,147,483,647, so
    ''' the implicit narrowing succeeds.
    ''' </summary>
    Dim m_helpContextID As Long = 60090001
    ''' <summary>
    ''' Shared by every member for validation, packing and unpacking values and map insertion;
    ''' ParameterInfo recreates it if it has become Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2 = New GPUtilities
    ''' <summary>
    ''' Set lazily by Validate from ParameterInfo, then replaced by UpdateParameters with the live
    ''' parameter values, so Execute's InternalValidate checks against the values last seen during
    ''' validation.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Only read in Execute, where its AddOutputsToMap setting decides whether results are put in
    ''' the map.
    ''' </summary>
    Private m_geoProcessor As New Geoprocessor
    ''' <summary>
    ''' Full path of ArcHydroTools.xml under ApConfig.AppPath; set only when no program manager is
    ''' found in the map and the XML is loaded directly.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name of the project; assigned only when a program manager already exists in the
    ''' map, otherwise it keeps whatever value it had before.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Program manager passed to every configuration lookup; reacquired at the start of
    ''' configured-mode ParameterInfo and of every Execute.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed into GetProgMgrInMap and overwritten by the node name LoadXml returns when the XML
    ''' has to be loaded directly.
    ''' </summary>
    Private m_configNodeName As String

    '
    'parameter indice
    '
    Dim m_drainagePointIndex As Integer
    ''' <summary>
    ''' The index fields are assigned inside ParameterInfo in array order: 0 drainage line, 1
    ''' catchment, 2 drainage point, 3 network name, 4 HydroEdge, 5 HydroJunction. Execute's first
    ''' checks use the literals 0 to 2, which match this order.
    ''' </summary>
    Dim m_drainageLineIndex As Integer
    Dim m_catPolyIndex As Integer
    Dim m_hydroEdgeIndex As Integer
    Dim m_hydroJunctionIndex As Integer
    Dim m_hydroNetworkNameIndex As Integer
    Dim m_hydroNetworkSnapTolIndex As Integer
    ''' <summary>
    ''' Any nonzero value means placeholder mode; the first UpdateParameters call sets it to 0, and
    ''' nothing sets it back.
    ''' </summary>
    Dim m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Holds the placeholder-mode array so that repeated ParameterInfo calls before the mode switch
    ''' return the same instance instead of building a new one.
    ''' </summary>
    Dim m_parametersInit As IArray
    '
    ' Construction
    '
    Public Const ClassId As String = "3a29b9cf-1c56-4021-a633-d28defcb5a1f"
    Public Const InterfaceId As String = "19739e10-77f3-4840-84c1-6c18abdf6e1a"
    Public Const EventsId As String = "fc8bbd5e-335d-4196-b062-ec4634e18dcd"



    ''' <summary>
    ''' This string must equal the name FullName passes to AHGPFunctionFactory, and both are
    ''' currently "HydroNetworkGeneration".
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Name = "HydroNetworkGeneration"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            DisplayName = "Hydro Network Generation"

        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter list by taking each layer either from configuration (mode 0) or from a
    ''' bare ApLayer carrying only a tag name. The same ApConfigGP helpers then turn each layer into
    ''' a GP parameter, and the mode is forwarded to them.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try

                'Create GPUtilities
                '
                Dim configKeyword As String
                ' Configured mode: a program manager has to be available before any GetApLayer
                ' lookup below can run.
                If Me.m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities

                    ' A manager already attached to the current map is preferred; only when none
                    ' is found is a new one created and loaded from the XML on disk.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = String.Concat(ApConfig.AppPath, "ArcHydroTools.xml")
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        ' The project name comes from the map the manager is attached to; the
                        ' fresh-load branch leaves m_ahProjName as it was.
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If

                Else
                    ' In placeholder mode, a second and later call returns the cached array and
                    ' skips the rebuild below.
                    If Not Me.m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If

                End If

                ' The GPParameter objects created for par0 and par1 are only initial values; each
                ' step below replaces them with the parameter returned by ApConfigGP.
                Dim [paramArray] As IArray = New Array
                Dim par0 As IGPParameterEdit3 = New GPParameter
                Dim par1 As IGPParameterEdit3 = New GPParameter
                Dim layer As ApLayer


                'In_DrainageLine_features
                '
                If Me.m_iInitTool = 0 Then
                    ' Looks up the layer configured under the DrainageLine tag so the parameter
                    ' can default to it.
                    layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", configKeyword, True, ApLayer.ApLayerType.ApAHTypeAny, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasUndefined, ApLayer.ApHas.ApHasUndefined, Nothing)
                Else
                    ' The placeholder carries only the tag and an unspecified type, so the
                    ' resulting parameter has no configured default.
                    layer = New ApLayer
                    layer.TagName = "DrainageLine"
                    layer.LayerType = ApLayer.ApLayerType.ApAHTypeUnspecified
                End If
                ' Inputs pass an empty string as the first argument, while the two outputs below
                ' pass configKeyword. The mode flag also goes through so the helper can tell
                ' placeholder layers from configured ones.
                par0 = ApConfigGP.GetGPParameterFromApLayer("", layer, "in_drainageline_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, Me.m_iInitTool)
                [paramArray].Add(par0)
                ' Execute and UpdateParameters read the parameter through this index, so it must
                ' equal the position the parameter was just added at.
                m_drainageLineIndex = 0

                'In_catchment_features
                '
                If Me.m_iInitTool = 0 Then
                    ' Same lookup as for the drainage line, under the Catchment tag.
                    layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", configKeyword, True, ApLayer.ApLayerType.ApAHTypeAny, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasUndefined, ApLayer.ApHas.ApHasUndefined, Nothing)
                Else
                    layer = New ApLayer
                    layer.TagName = "Catchment"
                    layer.LayerType = ApLayer.ApLayerType.ApAHTypeUnspecified
                End If
                par0 = ApConfigGP.GetGPParameterFromApLayer("", layer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, Me.m_iInitTool)
                [paramArray].Add(par0)
                ' Catchment sits at position 1; Execute's literal GetMessage(1) check relies on
                ' this.
                m_catPolyIndex = 1


                'In_DrainagePoint_features
                '
                If m_iInitTool = 0 Then
                    ' Same lookup under the DrainagePoint tag.
                    layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainagePoint", configKeyword, True, ApLayer.ApLayerType.ApAHTypeAny, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasUndefined, ApLayer.ApHas.ApHasUndefined, Nothing)
                Else
                    layer = New ApLayer
                    layer.TagName = "DrainagePoint"
                    layer.LayerType = ApLayer.ApLayerType.ApAHTypeUnspecified
                End If
                par0 = ApConfigGP.GetGPParameterFromApLayer("", layer, "in_drainagepoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, Me.m_iInitTool)
                [paramArray].Add(par0)
                ' Drainage point is the third input, at position 2, matching Execute's literal
                ' GetMessage(2) check.
                m_drainagePointIndex = 2

                'out_hydronetwork
                '
                par0 = ApConfigGP.GetGPParameterString("ArcHydro", "network_name", "Network Name", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                ' The network name is a required string and is added between the inputs and the
                ' outputs, so it sits at index 3.
                [paramArray].Add(par0)
                m_hydroNetworkNameIndex = 3

                'Out_HydroEdge
                '
                If m_iInitTool = 0 Then
                    ' The output layers are looked up in configuration too, so their default paths
                    ' can come from the ArcHydro setup.
                    layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", configKeyword, True, ApLayer.ApLayerType.ApAHTypeAny, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasUndefined, ApLayer.ApHas.ApHasUndefined, Nothing)
                Else
                    layer = New ApLayer
                    layer.TagName = "HydroEdge"
                    layer.LayerType = ApLayer.ApLayerType.ApAHTypeUnspecified
                End If
                ' Output direction; the HydroEdge default is built with configKeyword rather than
                ' an empty string.
                par1 = ApConfigGP.GetGPParameterFromApLayer(configKeyword, layer, "out_hydroedge_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, Me.m_iInitTool)
                [paramArray].Add(par1)
                ' UpdateParameters and Execute both use index 4 to reach the HydroEdge parameter.
                m_hydroEdgeIndex = 4

                'Out_HydroJunction
                '
                If m_iInitTool = 0 Then
                    ' Same lookup under the HydroJunction tag.
                    layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroJunction", configKeyword, True, ApLayer.ApLayerType.ApAHTypeAny, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasUndefined, ApLayer.ApHas.ApHasUndefined, Nothing)
                Else
                    layer = New ApLayer
                    layer.TagName = "HydroJunction"
                    layer.LayerType = ApLayer.ApLayerType.ApAHTypeUnspecified
                End If
                par1 = ApConfigGP.GetGPParameterFromApLayer(configKeyword, layer, "out_hydrojunction_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, Me.m_iInitTool)
                [paramArray].Add(par1)
                ' HydroJunction is the last entry, so the finished array always has six elements.
                m_hydroJunctionIndex = 5

                'save init tool values
                '
                If Me.m_iInitTool <> 0 Then
                    ' Only placeholder arrays are cached; configured-mode arrays are rebuilt on
                    ' every call so they follow the current map's configuration.
                    m_parametersInit = [paramArray]
                End If

                Return [paramArray]

            Catch ex As Exception
                ' On any failure the error is logged and Nothing is returned. Validate then keeps
                ' m_parameters as Nothing and tries again on its next call.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
                Return Nothing
            Finally
                ' Runs on every exit, including the cached early return, forcing a collection and
                ' waiting for finalizers so released wrappers are cleaned up before control goes
                ' back to the framework.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property



    ''' <summary>
    ''' Order matters: parameters are updated first, so the internal validation and UpdateMessages
    ''' both see the adjusted outputs and the repointed m_parameters.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try

            ' The first Validate call builds the parameter definitions; once UpdateParameters has
            ' run, m_parameters holds the live values instead.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            ' Only when the framework asks for value updates does UpdateParameters run, and with
            ' it the one-time switch to configured mode.
            If updateValues = True Then
                'update parameters
                Me.UpdateParameters(paramvalues, envMgr)
            End If
            'check for base messages
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' UpdateMessages adds nothing, so the messages from InternalValidate are what is
            ' returned.
            UpdateMessages(paramvalues, envMgr, messages)

            Return messages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' Exceptions are logged and turned into a single error message with code 2, so the
            ' framework receives an error instead of an exception.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function


    ''' <summary>
    ''' Runs the tool in four stages: validate and repair the inputs, describe the layers and their
    ''' fields, resolve and generate, then optionally publish to the map. Every COM object obtained
    ''' along the way is released in Finally.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        ' These are declared outside the Try so that Finally can release whichever of them were
        ' obtained before a return or an exception.
        Dim networkAnalystExtension As INetworkAnalysisExt = Nothing
        Dim uid As ESRI.ArcGIS.esriSystem.UID = New UIDClass
        Dim geoNetwork As IGeometricNetwork = Nothing
        Dim networkCollection As INetworkCollection = Nothing
        Dim pFClass As IFeatureClass = Nothing
        Dim spatialReference As ISpatialReference = Nothing

        Try
            '
            'validate parameter values
            '
            Dim errorMsg As IGPMessages
            ' Checks the submitted values against m_parameters without updating them.
            errorMsg = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim FoundErr As Boolean
            ' An error on any parameter, outputs and name included, sets the flag, which later
            ' forces a second validation.
            If errorMsg.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                FoundErr = True
            End If


            
            ''---------------------------------------------------------------------------
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' The program manager is reacquired here rather than reused from ParameterInfo, using
            ' the same map-first, then XML-file order.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = String.Concat(ApConfig.AppPath, "ArcHydroTools.xml")
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim layer As ApLayer
            Dim fromString As String
            'params 0 drainage line
            If errorMsg.GetMessage(0).IsError Then
                ' When input 0 fails validation, its value is replaced by the configured
                ' DrainageLine layer and packed back, and the flag is set so the input is
                ' revalidated below.
                Dim par0 As IGPParameter = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(par0)
                ' fromString is passed to GetApLayer and then to GPValueFromApLayer, linking the
                ' layer lookup to the value it produces.
                layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", fromString, True, ApLayer.ApLayerType.ApAHTypeAny, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasUndefined, ApLayer.ApHas.ApHasUndefined, Nothing)
                Dim configVal As IGPValue = ApConfigGP.GPValueFromApLayer(fromString, layer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(configVal, par0)
                FoundErr = True
            End If

            'params 1 catpolygon
            If errorMsg.GetMessage(1).IsError Then
                ' The same repair for the catchment input, at position 1.
                Dim par0 As IGPParameter = paramvalues.Element(1)
                m_gpUtilities.UnpackGPValue(par0)
                layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", fromString, True, ApLayer.ApLayerType.ApAHTypeAny, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasUndefined, ApLayer.ApHas.ApHasUndefined, Nothing)
                Dim configVal As IGPValue = ApConfigGP.GPValueFromApLayer(fromString, layer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(configVal, par0)
                FoundErr = True
            End If

            'params 2 drainagepoint
            If errorMsg.GetMessage(2).IsError Then
                ' The same repair for the drainage point input, at position 2.
                Dim par0 As IGPParameter = paramvalues.Element(2)
                m_gpUtilities.UnpackGPValue(par0)
                layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainagePoint", fromString, True, ApLayer.ApLayerType.ApAHTypeAny, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasUndefined, ApLayer.ApHas.ApHasUndefined, Nothing)
                Dim configVal As IGPValue = ApConfigGP.GPValueFromApLayer(fromString, layer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(configVal, par0)
                FoundErr = True
            End If

            If FoundErr = True Then
                ' Revalidates so the checks below see any values substituted from configuration.
                errorMsg = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reset, so from here only the three inputs decide whether to stop; errors
            ' that remain on the network name or the outputs do not end the run.
            FoundErr = False
            'check for parameter error
            '
            If errorMsg.GetMessage(0).IsError = True Then
                message.AddError(2, "in_drainageline_features not defined properly.")
                FoundErr = True
            End If
            If errorMsg.GetMessage(1).IsError = True Then
                message.AddError(2, "in_catchment_features not defined properly.")
                FoundErr = True
            End If
            If errorMsg.GetMessage(2).IsError = True Then
                message.AddError(2, "in_drainagepoint_features not defined properly.")
                FoundErr = True
            End If
            ' Each bad input has already been reported by name; returning here still runs Finally.
            If FoundErr = True Then Return

            Dim drainageLineVal As IGPValue
            Dim catchmentVal As IGPValue
            Dim drainagePointVal As IGPValue
            Dim hydroEdgeVal As IGPValue
            Dim hydroJunctionVal As IGPValue
            Dim hydroNetworkVal As IGPValue
            'params 0 drainageline
            Dim par0_drainageLine As IGPParameter = paramvalues.Element(Me.m_drainageLineIndex)
            drainageLineVal = m_gpUtilities.UnpackGPValue(par0_drainageLine)
            Dim par1_catpoly As IGPParameter = paramvalues.Element(Me.m_catPolyIndex)
            catchmentVal = m_gpUtilities.UnpackGPValue(par1_catpoly)
            Dim par2_drainagePoint As IGPParameter = paramvalues.Element(Me.m_drainagePointIndex)
            drainagePointVal = m_gpUtilities.UnpackGPValue(par2_drainagePoint)
            'param 4
            Dim par0_hydroEdge As IGPParameter = paramvalues.Element(Me.m_hydroEdgeIndex)
            hydroEdgeVal = m_gpUtilities.UnpackGPValue(par0_hydroEdge)
            'param 5
            Dim par1_hydroJunction As IGPParameter = paramvalues.Element(Me.m_hydroJunctionIndex)
            hydroJunctionVal = m_gpUtilities.UnpackGPValue(par1_hydroJunction)
            'param 3 network name
            Dim par1_hydroNetworkName As IGPParameter = paramvalues.Element(Me.m_hydroNetworkNameIndex)
            ' The network name is unpacked last; its text is later both the name of the network
            ' generated and the name looked up in the feature dataset.
            hydroNetworkVal = m_gpUtilities.UnpackGPValue(par1_hydroNetworkName)


            '
            'set command parameters and Execute
            '
            spatialReference = CType(drainageLineVal, IDEGeoDataset).SpatialReference
            ' Keys are the same tag names as in layers, so GetApLayersByGPValueCollection can pair
            ' each layer description with its GP value. Hashtable.Add throws on a repeated key,
            ' and each tag is added once.
            Dim apValues As New Hashtable
            Dim layers As New ApLayers
            ' Inputs are created with True. HYDROID, GRIDID and NEXTDOWNID must exist on the
            ' drainage lines, while DRAINID may be missing.
            layer = layers.Create("DrainageLine", True)
            With layer.Fields
                Dim field As ApField
                field = .Create("HYDROID", ApField.ApFieldMustExist.ApMustExist)
                .Add(field, field.TagName)
                field = .Create("GRIDID", ApField.ApFieldMustExist.ApMustExist)
                .Add(field, field.TagName)
                field = .Create("NEXTDOWNID", ApField.ApFieldMustExist.ApMustExist)
                .Add(field, field.TagName)
                field = .Create("DRAINID", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
            End With
            layers.Add(layer, layer.TagName)
            apValues.Add(layer.TagName, drainageLineVal)

            ' On catchments only GRIDID and HYDROID are required; NEXTDOWNID and JUNCTIONID are
            ' optional.
            layer = layers.Create("Catchment", True)
            With layer.Fields
                Dim field As ApField
                field = .Create("GRIDID", ApField.ApFieldMustExist.ApMustExist)
                .Add(field, field.TagName)
                field = .Create("HYDROID", ApField.ApFieldMustExist.ApMustExist)
                .Add(field, field.TagName)
                field = .Create("NEXTDOWNID", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("JUNCTIONID", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
            End With
            layers.Add(layer, layer.TagName)
            apValues.Add(layer.TagName, catchmentVal)

            ' Drainage points need only GRIDID; the other three fields are allowed to be absent.
            layer = layers.Create("DrainagePoint", True)
            With layer.Fields
                Dim field As ApField
                field = .Create("GRIDID", ApField.ApFieldMustExist.ApMustExist)
                .Add(field, field.TagName)
                field = .Create("HYDROID", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("DRAINID", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("JUNCTIONID", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
            End With
            layers.Add(layer, layer.TagName)
            apValues.Add(layer.TagName, drainagePointVal)


            ' The outputs are created with False and ApNotCreateDataset, and every field is
            ' ApAllowEmpty, so none of their fields are required up front.
            layer = layers.Create("HydroEdge", False, ApLayer.ApLayerType.ApAHTypeUnspecified, ApLayer.ApLayerCreation.ApNotCreateDataset)
            With layer.Fields
                Dim field As ApField
                field = .Create("HYDROID", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("DRAINID", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("FTYPE", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("FLOWDIR", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("EDGETYPE", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("ENABLED", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
            End With
            layers.Add(layer, layer.TagName)
            apValues.Add(layer.TagName, hydroEdgeVal)

            ' HydroJunction is described the same way as HydroEdge, with optional fields only.
            layer = layers.Create("HydroJunction", False, ApLayer.ApLayerType.ApAHTypeUnspecified, ApLayer.ApLayerCreation.ApNotCreateDataset)
            With layer.Fields
                Dim field As ApField
                field = .Create("HYDROID", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("NEXTDOWNID", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("FTYPE", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("SCHEMAROLE", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("ANCILLARYROLE", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("ENABLED", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("JUNCTION_PLACEMENT_DESC", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
                field = .Create("HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.ApAllowEmpty)
                .Add(field, field.TagName)
            End With
            layers.Add(layer, layer.TagName)
            apValues.Add(layer.TagName, hydroJunctionVal)

            'create layers
            Dim strErr As String
            ' The drainage line's spatial reference is passed in, so resolved layers can use it.
            ' Any error text stops the run before generation.
            Dim newLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, layers, apValues, strErr, spatialReference, "", False)
            If strErr <> "" Then
                message.AddError(2, strErr)
                Return
            End If

            ' Takes the resolved layers keyed by tag and generates the network under the name
            ' typed by the user, reporting progress and cancellation through trackcancel and
            ' message.
            ApHydro.ArcHydroOp.GenerateHydroNetwork(newLayers, hydroNetworkVal.GetAsText, 0, 0, trackcancel, message, strErr)
            If strErr <> "" Then
                message.AddError(2, strErr)
                Return
            End If

            ' Output publishing is skipped entirely unless the utilities allow adding to the map
            ' and the geoprocessor's AddOutputsToMap setting is on.
            If (Me.m_gpUtilities.CanAddToMap AndAlso (m_geoProcessor.AddOutputsToMap)) Then
                Dim edgeLayer As ApLayer = newLayers.GetApLayerByTagName("HydroEdge")
                ' Builds a fresh feature-layer value from the path actually produced, packs it
                ' into the output parameter, adds it to the map and applies the configured
                ' symbology.
                hydroEdgeVal = m_gpUtilities.CreateParameterValue(edgeLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(hydroEdgeVal, par0_hydroEdge)
                m_gpUtilities.AddToMap(hydroEdgeVal, edgeLayer.Name, False, Nothing)
                ' After the map insertion, the parameter text is set to the full data path so the
                ' tool result reports the real output location.
                par0_hydroEdge.Value.SetAsText(edgeLayer.FullDataPathFC)
                ApConfigGP.ApplySymbology(m_apProgMgr, edgeLayer)

                Dim junctionLayer As ApLayer = newLayers.GetApLayerByTagName("HydroJunction")
                ' The junction output is published with the same steps as the edge output.
                hydroJunctionVal = m_gpUtilities.CreateParameterValue(junctionLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(hydroJunctionVal, par1_hydroJunction)
                m_gpUtilities.AddToMap(hydroJunctionVal, junctionLayer.Name, False, Nothing)
                par1_hydroJunction.Value.SetAsText(junctionLayer.FullDataPathFC)
                ApConfigGP.ApplySymbology(m_apProgMgr, junctionLayer)

                ' The edge feature class is opened so that its feature dataset, which holds the
                ' geometric network, can be reached.
                pFClass = m_gpUtilities.OpenFeatureClassFromString(edgeLayer.FullDataPathFC)
                Dim pFDS As IDataset = pFClass.FeatureDataset
                ' Any failure during the cast or the name lookup is ignored, leaving geoNetwork as
                ' Nothing, which makes the next block do nothing.
                Try
                    networkCollection = CType(pFDS, INetworkCollection)

                    geoNetwork = networkCollection.GeometricNetworkByName(hydroNetworkVal.GetAsText)

                Catch ex As Exception
                End Try

                Try

                    If Not geoNetwork Is Nothing Then
                        ' When the network was found, it becomes the current network of the
                        ' utility network analysis extension; failures here are ignored as well.
                        uid.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
                        networkAnalystExtension = ApConfigWork.pApp.FindExtensionByCLSID(uid)
                        networkAnalystExtension.CurrentNetwork = geoNetwork
                    End If

                Catch ex As Exception
                End Try
            End If



        Catch ex As Exception
            ' An unexpected exception is reported as one error carrying the full exception text.
            message.AddError(2, ex.ToString)
        Finally
            ' Each held COM reference is released only if it was obtained, so early returns and
            ' exceptions leave no reference held by this method.
            If Not spatialReference Is Nothing Then
                Marshal.ReleaseComObject(spatialReference)
                spatialReference = Nothing
            End If
            If Not networkAnalystExtension Is Nothing Then
                Marshal.ReleaseComObject(networkAnalystExtension)
                networkAnalystExtension = Nothing
            End If
            If Not geoNetwork Is Nothing Then
                Marshal.ReleaseComObject(geoNetwork)
                geoNetwork = Nothing
            End If
            If Not networkCollection Is Nothing Then
                Marshal.ReleaseComObject(networkCollection)
                networkCollection = Nothing
            End If
            If Not pFClass Is Nothing Then
                Marshal.ReleaseComObject(pFClass)
                pFClass = Nothing
            End If
        End Try
    End Sub


    

    ''' <summary>
    ''' The factory looks the function up by the same string that Name returns.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            '
            'if GP tool does not need a custom name
            'use AHGPFunctionFactory() as general factory for all GeoProcessing Tools
            'otherwise, create separate GPFunctionFactory for each GP tool
            '
            Dim pFName As IGPFunctionName = New AHGPFunctionFactory().GetFunctionName("HydroNetworkGeneration")
            Return CType(pFName, IName)

        End Get

    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing

    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            ' Converts the Long field to Integer, which succeeds for the current value.
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Licensing is never checked, so the tool always reports itself as licensed.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' No custom dialog class is supplied.
            Return Nothing

        End Get
    End Property

    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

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


    Private ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get

        End Get
    End Property

    ''' <summary>
    ''' Returns early on error and otherwise adds nothing, so validation messages pass through
    ''' unchanged either way.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError = True Then
                Return
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' On its first call this method switches to configured mode and copies configured defaults
    ''' into user parameters. After that it keeps m_parameters pointing at the live values and
    ''' derives the output properties from the drainage line input.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try

            ' One-time switch: after this the flag stays 0, so ParameterInfo keeps rebuilding from
            ' configuration and this block never runs again.
            If Me.m_iInitTool <> 0 Then
                Me.m_iInitTool = 0
                m_parameters = ParameterInfo
                If Not m_parameters Is Nothing Then
                    ' Copying stops at the first parameter that already has text, not just skips
                    ' it. For example, if parameters 0 and 1 are empty and 2 is filled, only 0 and
                    ' 1 receive configured defaults, and 2 through 5 stay as they are.
                    For i As Integer = 0 To m_parameters.Count - 1
                        Dim par1 As IGPParameter3 = paramvalues.Element(i)
                        Dim gpVala As IGPValue = m_gpUtilities.UnpackGPValue(par1)

                        If gpVala.GetAsText() <> "" Then Exit For
                        Dim par As IGPParameter = m_parameters.Element(i)
                        Dim gpVal As IGPValue = m_gpUtilities.UnpackGPValue(par)
                        gpVala.SetAsText(gpVal.GetAsText())
                        m_gpUtilities.PackGPValue(gpVala, par1)
                    Next
                End If

            End If
            ' From here on m_parameters is the live value array, which Execute's InternalValidate
            ' later checks against.
            m_parameters = paramvalues
            Dim par0 As IGPParameter = paramvalues.Element(m_drainageLineIndex)
            Dim drainageLineVal As IGPValue = m_gpUtilities.UnpackGPValue(par0)

            ' The output properties are updated only once a drainage line is chosen; both outputs
            ' derive their properties from that input.
            If Not drainageLineVal.IsEmpty Then
                Dim par0_hydroEdge As IGPParameter = paramvalues.Element(Me.m_hydroEdgeIndex)
                Dim hydroEdgeVal As IGPValue = m_gpUtilities.UnpackGPValue(par0_hydroEdge)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, drainageLineVal, hydroEdgeVal)
                m_gpUtilities.PackGPValue(hydroEdgeVal, par0_hydroEdge)

                Dim par1_hydroJunction As IGPParameter = paramvalues.Element(Me.m_hydroJunctionIndex)
                Dim hydroJunctionVal As IGPValue = m_gpUtilities.UnpackGPValue(par1_hydroJunction)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, drainageLineVal, hydroJunctionVal)
                m_gpUtilities.PackGPValue(hydroJunctionVal, par1_hydroJunction)

            End If
        Catch ex As Exception
            ' Errors are logged and swallowed so validation continues with whatever values were
            ' already packed.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function
End Class
