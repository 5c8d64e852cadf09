' Defines a geoprocessing tool that takes one or more polyline edge feature classes and passes
' them to ArcHydroOp.StoreFlowDirection. Each input must be a simple or complex edge class with a
' FLOWDIR field. ParameterInfo builds the two parameter definitions and records their positions in
' m_EdgeIndex and m_outputIndex, which Execute later reads. Validate calls ParameterInfo on first
' use, which also creates m_gpUtilities, so Execute relies on that having happened. ParameterInfo
' and Execute both look for a program manager in the open map and otherwise load ArcHydroTools.xml
' from the application path. Execute sets the derived boolean output to "True" or "False"
' depending on whether the operation returned an error string.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' Implements the geoprocessing function contract, so the framework drives it through
''' ParameterInfo, Validate, UpdateParameters, UpdateMessages and Execute.
''' </summary>
Public Class AHStoreFlowDirection
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "class member variables"
    'class member
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass
    ''' <summary>
    ''' Created once, inside ParameterInfo, and then reused by Validate and Execute for validation,
    ''' unpacking values and opening layers.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Starts as the definitions from ParameterInfo, then UpdateParameters replaces it with the
    ''' current values each time Validate runs with updateValues set.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "StoreFlowDirection_archydro.xml" 'name of the medata file
    ''' <summary>
    ''' Returned by HelpContext together with the help file name to locate this tool's help topic.
    ''' </summary>
    Private m_helpContextID As Long = 60090004
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap to find the manager, and overwritten with the node name that
    ''' LoadXml returns when no manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Position of the edge parameter in the array built by ParameterInfo, read back in Execute.
    ''' </summary>
    Private m_EdgeIndex As Integer
    ''' <summary>
    ''' Position of the derived boolean output, used in Execute to report success or failure.
    ''' </summary>
    Private m_outputIndex As Integer
    Private m_flowDirTypeIndex As Integer
    Private m_flowDirFieldIndex As Integer
#End Region

#Region " IGPFunction2 Members"
    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "StoreFlowDirection"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Store Flow Direction"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction2.FullName
        Get

            ' Resolves the function name through the toolbox factory, so the string must match the
            ' value returned by Name.
            Dim functionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return functionFactory.GetFunctionName("StoreFlowDirection")
        End Get
    End Property


    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        ' Returning Nothing leaves the rendering of parameter values to the default.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ' This function is called to determine whether the tool is licensed
    ' to execute.
    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        ' No license check is made, so the tool is always reported as available.
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile 'get from me.m_metadatafile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing   'use the default dialog
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Try
                'enable the arcgis ArcUtilites, there are useful functions there
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                'check if there is a program manager in the ArcMap document
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' With no manager in the map, a fresh one is built from the XML file beside the
                ' application, and the node name it reports is stored for later lookups.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' When a manager exists, the project name is taken from the map element that
                    ' matches the current map's name.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'create the parameters 

                Dim aryParam As New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim paramEdge As IGPParameterEdit3
                Dim paramOutComplete As IGPParameterEdit3

                paramEdge = New GPParameterClass
                paramOutComplete = New GPParameterClass

                'Edge Feature Classes
                Dim dataType3 As IGPDataType = New GPFeatureLayerTypeClass
                ' The input is a multivalue whose members are feature layers, so the user can pick
                ' several edge classes in one parameter.
                Dim dataTypeMultiValue As IGPMultiValueType = New GPMultiValueTypeClass
                dataTypeMultiValue.MemberDataType = dataType3
                Dim multiValue As IGPMultiValue = New GPMultiValueClass
                multiValue.MemberDataType = dataType3
                Dim fcDomain As IGPFeatureClassDomain = New GPFeatureClassDomainClass
                ' The domain only accepts polyline feature classes.
                fcDomain.AddType(esriGeometryType.esriGeometryPolyline)
                With paramEdge
                    .Name = "input_edge_features"
                    .DisplayName = "Input Edge Feature Classes"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DataType = dataTypeMultiValue
                    .Value = multiValue
                    .Domain = fcDomain
                End With
                ' Must match the order of the Add calls, because Execute reads the edge input by
                ' this index.
                m_EdgeIndex = 0
                aryParam.Add(paramEdge)

                'Output complete
                paramOutComplete = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                aryParam.Add(paramOutComplete)
                ' Set to 1 because the output is the second entry added to the array.
                m_outputIndex = 1

                Return aryParam

            Catch ex As Exception
                ' On an exception, the error is logged and the getter returns Nothing.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs on every call, whether or not an exception occurred, and forces a
                ' collection that waits for pending finalizers.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, _
                            ByVal updateValues As Boolean, _
                            ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try

            ' The first validation fetches the parameter definitions, which also initialises
            ' m_gpUtilities and the two index fields.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            'set output values
            If updateValues = True Then Me.UpdateParameters(paramvalues, envMgr)

            'internally validates the parameter using geoprocessor
            Dim pMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, _
                                                                                      paramvalues, _
                                                                                      updateValues, _
                                                                                      True, _
                                                                                      envMgr)
            ' Gives UpdateMessages a chance to add to the messages produced by the internal
            ' validation before they are returned.
            Me.UpdateMessages(paramvalues, envMgr, pMessages)
            Return pMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' The exception is turned into an error message rather than rethrown, so the dialog
            ' shows the failure.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            ' Stores the incoming values so the next InternalValidate call receives them as the
            ' parameter list.
            m_parameters = paramvalues

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    'called after returning from the internal validation to allow
    'additional messages to be returned to the user
    Public Sub UpdateMessages(ByVal paramvalues As IArray, _
                                ByVal pEnvMgr As IGPEnvironmentManager, _
                                ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            ' Reads the error state, but adds no further messages.
            Dim bError As Boolean = Messages.IsError

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the program manager, resolves each edge input to a layer, and collects the valid
    ''' ones into an ApLayers set. It then runs the flow-direction operation and records the outcome
    ''' in the output parameter.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, _
                        ByVal trackcancel As ITrackCancel, _
                        ByVal envMgr As IGPEnvironmentManager, _
                        ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Try

            'unpack object and complete the procedure. 
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim progDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

            'input, output, open output here
            Dim gpParam As IGPParameter
            Dim pGPValue As IGPValue
            Dim pFeatureLayer As IFeatureLayer
            Dim pFeatureClass As IFeatureClass

            'store edge layers 
            Dim EdgeNames As String
            Dim AEdgeNames() As String

            'edge layer
            gpParam = paramvalues.Element(m_EdgeIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            ' A multivalue reports its members as one semicolon-separated text, so "Rivers;Canals"
            ' splits into two names.
            If TypeOf pGPValue Is IGPMultiValue Then
                EdgeNames = pGPValue.GetAsText()
                If EdgeNames <> "" Then
                    AEdgeNames = EdgeNames.Split(";")
                    Dim count As Integer = AEdgeNames.Length
                End If
            End If

            'get layers
            Dim FlowDirName As String = "FlowDir"
            Dim fcName As String
            Dim SimpleEdgeCollection As New System.Collections.Hashtable
            Dim pApLayers As New ApLayers

            ' Tag names depend on the input count: one input gives "Edge", while three give
            ' "Edge0", "Edge1" and "Edge2".
            For i As Integer = 0 To AEdgeNames.Length - 1
                fcName = "Edge"
                If (AEdgeNames.Length > 1) Then
                    fcName = fcName & CStr(i)
                End If
                Dim pApLayer As ApLayer
                ' Wraps an existing layer description without creating data; the actual layer is
                ' attached later, only if the input passes every check.
                pApLayer = pApLayers.Create(fcName, True, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.ApLayerNoCreate, Nothing, esriGeometryType.esriGeometryLine)
                Dim pApFields As ApFields = pApLayer.Fields
                Dim fld As ApField
                ' Registers FLOWDIR as a small-integer field expected on the layer, and adds it
                ' under its tag name.
                fld = pApFields.Create("FLOWDIR", ApField.ApFieldMustExist.ApFieldLikelyExist, esriFieldType.esriFieldTypeSmallInteger)
                pApFields.Add(fld, fld.TagName)


                ' Each name is first decoded as a map layer; an exception here is treated the same
                ' as finding no layer.
                pGPValue = m_gpUtilities.CreateParameterValue(AEdgeNames(i), New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionInput)
                Try
                    pFeatureLayer = m_gpUtilities.DecodeLayer(pGPValue)
                    If Not pFeatureLayer Is Nothing Then
                        pFeatureClass = pFeatureLayer.FeatureClass
                    End If
                Catch ex As Exception
                    pFeatureLayer = Nothing
                End Try
                ' If no layer was found, the text is opened as a feature class path and wrapped in
                ' a new feature layer.
                If pFeatureLayer Is Nothing Then
                    pFeatureClass = m_gpUtilities.OpenFeatureClassFromString(pGPValue.GetAsText())
                    If Not pFeatureClass Is Nothing Then
                        pFeatureLayer = New FeatureLayerClass
                        pFeatureLayer.FeatureClass = pFeatureClass
                    End If
                End If

                'create simple edge collection
                'check if it is simple edge
                If pFeatureLayer Is Nothing Then
                    ' Each failing input adds an error and is skipped, and the loop continues with
                    ' the next name, so later inputs are still checked.
                    message.AddError(2, "Feature layer not found for edge feature class " & AEdgeNames(i) & ".")
                ElseIf pFeatureClass Is Nothing Then
                    message.AddError(2, AEdgeNames(i) & " is not a valid feature class.")
                ElseIf pFeatureClass.FeatureType <> esriFeatureType.esriFTSimpleEdge And _
                    pFeatureClass.FeatureType <> esriFeatureType.esriFTComplexEdge Then
                    message.AddError(2, AEdgeNames(i) & " is not a simple or complex edge feature class.")
                ElseIf pFeatureClass.Fields.FindField("FLOWDIR") < 0 Then
                    message.AddError(2, "FlowDir field not found in edge feature class " & AEdgeNames(i) & ".")
                Else
                    ' Only inputs that pass every check are added, named after the feature class
                    ' alias.
                    pApLayer.pLayer = pFeatureLayer
                    pApLayer.Name = pFeatureClass.AliasName
                    pApLayers.Add(pApLayer, pApLayer.TagName)
                End If
            Next
            'call the hydro function
            Dim sErr As String

            ' The operation reports failure through sErr; a non-empty string means it did not
            ' succeed.
            ArcHydroOp.StoreFlowDirection(pApLayers, _
                              FlowDirName, _
                              ApConfigBasic.ProgDebugLevel, _
                              trackcancel, _
                              message, _
                                sErr)

            ' The derived output sits at the index recorded by ParameterInfo.
            Dim flowdirGpParam As IGPParameter = paramvalues.Element(Me.m_outputIndex)
            If sErr <> "" Then
                flowdirGpParam.Value.SetAsText("False")
                message.AddError(2, sErr)
            Else
                flowdirGpParam.Value.SetAsText("True")
                ' The view is refreshed only when a program manager is actually found in the map
                ' document.
                If Not ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml") Is Nothing Then
                    m_apProgMgr.pMxDoc.ActiveView.Refresh()
                End If
            End If

        Catch ex As Exception
            ' Unexpected exceptions are logged and the full exception text is reported as a tool
            ' error.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString())
        End Try

    End Sub
#End Region

End Class
