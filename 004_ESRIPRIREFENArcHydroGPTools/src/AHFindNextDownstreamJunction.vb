' Geoprocessing tool that takes a point junction layer, resolves it together with its HYDROID and
' NEXTDOWNID fields, and passes them to the Arc Hydro operation FindNextDownstreamJunction.
' ParameterInfo creates the shared GP utilities and builds two parameters: the input junction
' layer at index 0 and a derived output feature class at index 1. Validate calls ParameterInfo
' lazily, then UpdateParameters, internal validation and UpdateMessages. Execute relies on
' m_gpUtilities and m_parameters, which only that path sets, so ParameterInfo or Validate must run
' first. ParameterInfo and Execute both look for the Arc Hydro program manager in the map, and
' load ArcHydroTools.xml from the application path when none is found.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ESRI.PRIREFEN.ApFramework


Public Class AHFindNextDownstreamJunction
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    Private m_metaDataFile As String = "FindNextDownstreamJunction_archydro.xml"
    Private m_helpContextID As Long = 60020007
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo until UpdateParameters replaces it with
    ''' the caller's current values array. Execute validates against whichever of the two it holds
    ''' at that moment.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr

    ''' <summary>
    ''' Passed into GetProgMgrInMap before it has ever been set. It is filled only by LoadXml when
    ''' no program manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String
    'Input shapes
    Private m_junctionIndex As Integer
    Private m_outFCIndex As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "FindNextDownstreamJunction"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Find Next Downstream Junction"
        End Get
    End Property
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            ' On any exception the error is logged and the Get ends without a Return, so the
            ' property yields Nothing.
            Try
                ''Create the gp utilities if need to
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
                'define ap layer objects
                Dim ap_jctLayer As ApLayer
                Dim nodeKey As String

                'Init ap program manager
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    'set project name
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If


                'create the parameter array
                Dim parameterArray As IArray = New ArrayClass

                'junction layer
                Dim pJunctionLayerPrm As IGPParameterEdit3 = New GPParameterClass
                Dim pOutJunctionParam As IGPParameterEdit3 = New GPParameterClass
                ' Looks up the configured point layer tagged Junction and builds the required
                ' input parameter from it.
                ap_jctLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Junction", nodeKey, _
                                True, ApLayer.ApLayerType.TABLE_VIEW_NONE, _
                                ShapeType:=esriGeometryType.esriGeometryPoint)
                pJunctionLayerPrm = GetGPParameterFromApLayer("", ap_jctLayer, "in_junction_features", _
                                esriGPParameterDirection.esriGPParameterDirectionInput, _
                                esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(pJunctionLayerPrm)
                m_junctionIndex = 0

                'Out_featureclass
                pOutJunctionParam = GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                parameterArray.Add(pOutJunctionParam)
                m_outFCIndex = 1

                Return parameterArray

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs after both success and failure, forcing a collection and waiting for
                ' finalizers of objects released while the parameters were built.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' First call only: this also creates m_gpUtilities, which the InternalValidate call
            ' below needs.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            If updateValues Then
                Me.UpdateParameters(paramvalues, envMgr)
            End If
            Dim messagesOut As IGPMessages
            messagesOut = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Me.UpdateMessages(paramvalues, envMgr, messagesOut)
            Return messagesOut
        Catch ex As Exception
            ' On an exception the function returns a message set holding the error.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' Error code 2 is the same code that Execute uses for all of its errors.
            Dim errMessages As IGPMessages = New GPMessages
            errMessages.AddError(2, ex.ToString)
            Return errMessages
        End Try
    End Function
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            'initialize result
            Dim messages As IGPMessages
            Dim bHasError As Boolean
            Dim pGpParam As IGPParameter
            Dim jctApLayer As ApLayer
            Dim gpVal As IGPValue
            Dim jctTableName As String

            'internal validate
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                False, False, _
                envMgr)
            ' Only error-level maximum severity marks the first pass as failed; warnings let it
            ' through.
            If messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bHasError = True
            End If

            'init ApFramework variables
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                'set project name
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            '---------------------------------------------------------------------------------------------------------
            ' get values and call arc hydro operation
            If messages.GetMessage(0).IsError AndAlso m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(m_junctionIndex), IGPParameter)).IsEmpty Then

                'get the input junction layer
                pGpParam = paramvalues.Element(m_junctionIndex)
                m_gpUtilities.UnpackGPValue(pGpParam)
                jctApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Junction", jctTableName, _
                                   True, ApLayer.ApLayerType.TABLE_VIEW_NONE, _
                                   ShapeType:=esriGeometryType.esriGeometryPoint)
                gpVal = GPValueFromApLayer(jctTableName, jctApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpVal, pGpParam)
                bHasError = True
            End If

            'internal validate
            If bHasError Then
                ' Validates again so that the fallback value just packed is taken into account.
                messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                    False, False, _
                    envMgr)
            End If
            ' Cleared so that only the first message of the latest validation decides whether to
            ' stop.
            bHasError = False

            If messages.GetMessage(0).IsError Then
                message.AddError(2, "in_junction_features not defined properly.")
                bHasError = True
            End If

            '-------------------------------------------------------------------------------------------------------
            'Call arc hydro operation
            If bHasError Then Return

            'get input junction layer
            pGpParam = paramvalues.Element(m_junctionIndex)
            gpVal = m_gpUtilities.UnpackGPValue(pGpParam)

            'junction layer
            Dim hshGpValues As Hashtable = New Hashtable
            ' Describes one layer tagged Junction: HYDROID must exist, and NEXTDOWNID may be
            ' missing and is typed integer for when it has to be created. The hashtable maps the
            ' tag to the user's value so the lookup below can resolve it.
            Dim aGPnames As ApLayers = New ApLayers
            jctApLayer = aGPnames.Create("Junction", True)
            With jctApLayer.Fields
                Dim fieldItem As ApField
                fieldItem = .Create("HYDROID", ApField.ApFieldMustExist.MUST)
                .Add(fieldItem, fieldItem.TagName)
                fieldItem = .Create("NEXTDOWNID", ApField.ApFieldMustExist.DO_NOT_CARE, esriFieldType.esriFieldTypeInteger)
                .Add(fieldItem, fieldItem.TagName)
            End With
            aGPnames.Add(jctApLayer, jctApLayer.TagName)
            hshGpValues.Add(jctApLayer.TagName, gpVal)

            'get input shapes as named geodatasets for operation
            Dim strMessageIn As String
            Dim aGPLayers As ApLayers
            aGPLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                       aGPnames, hshGpValues, _
                                                       strMessageIn, Nothing, "", False)

            ' Any non-empty text from layer resolution is treated as fatal.
            If Not strMessageIn = "" Then
                message.AddError(2, strMessageIn)
                Return
            End If

            'get feature class
            Dim pJctLayer As ApLayer
            pJctLayer = aGPLayers.GetApLayerByTagName("Junction")
            ' The cast assumes the resolved layer is a feature layer. If it is not, the cast
            ' throws and the outer Catch reports the exception.
            Dim jctFC As IFeatureClass = CType(pJctLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            Dim jctFieldHydroID As ApField
            Dim fieldIndexHydroIDInFC As Long
            jctFieldHydroID = pJctLayer.Fields.GetApFieldByTagName("HYDROID")
            ' FindField returns -1 when the field name is absent from the feature class.
            fieldIndexHydroIDInFC = jctFC.FindField(jctFieldHydroID.Name)
            Dim jctFieldNextDownID As ApField
            Dim fieldIndexNextDownIDInFC As Long
            jctFieldNextDownID = pJctLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
            fieldIndexNextDownIDInFC = jctFC.FindField(jctFieldNextDownID.Name)

            'validate
            If fieldIndexHydroIDInFC = -1 Then
                message.AddError(2, jctFieldHydroID.Name & " field missing")
                bHasError = True
            End If
            If bHasError Then Return
            ' A missing NEXTDOWNID is created rather than rejected. If AddFieldGP fails, its
            ' message is reported and the tool stops.
            If fieldIndexNextDownIDInFC = -1 Then
                If Not AddFieldGP(pJctLayer, "NEXTDOWNID", strMessageIn) Then
                    message.AddError(2, strMessageIn)
                    Return
                End If
            End If

            'call ArcHydro Operation

            Dim pWkspCurrent As IWorkspace = CType(jctFC, IDataset).Workspace

            ' The literal "FEATUREID" and False are passed through unchanged. A False result turns
            ' strMessageIn into an error.
            If Not FindNextDownstreamJunction(aGPLayers, jctFieldHydroID.Name, jctFieldNextDownID.Name, "FEATUREID", False, _
               trackcancel, message, strMessageIn) Then
                message.AddError(2, strMessageIn)
                Return
            End If

            ' The operation succeeded but left text in strMessageIn; it is surfaced as a warning
            ' instead.
            If Not strMessageIn = "" Then
                message.AddWarning(strMessageIn)
            End If


        Catch ex As Exception
            ' Any exception becomes error code 2 in the caller's messages; nothing is rethrown.
            message.AddError(2, ex.ToString)
        End Try
    End Sub
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim toolFactoryName As IGPFunctionFactory
            toolFactoryName = New AHGPFunctionFactory
            ' Resolves the name through the tool factory using Name, so the factory must recognise
            ' "FindNextDownstreamJunction".
            Return CType(toolFactoryName.GetFunctionName(Me.Name), IName)
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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
        ' Always reports the tool as licensed.
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then

            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' From here on m_parameters refers to the live values array rather than the
            ' definitions from ParameterInfo.
            m_parameters = paramvalues

            'Update junction layer
            Dim junctionLyrPrm As IGPParameter
            Dim outPrm As IGPParameter

            junctionLyrPrm = paramvalues.Element(m_junctionIndex)
            ' Field information is refreshed only when a junction layer has been chosen.
            If Not m_gpUtilities.UnpackGPValue(junctionLyrPrm).IsEmpty Then
                Dim aGPnames As ApLayers = New ApLayers
                Dim dischargeLyr As ApLayer
                dischargeLyr = aGPnames.Create("Junction", True)
                With dischargeLyr.Fields
                    Dim fieldItem As ApField
                    fieldItem = .Create("NEXTDOWNID", ApField.ApFieldMustExist.DO_NOT_CARE)
                    .Add(fieldItem, fieldItem.TagName)
                End With
                aGPnames.Add(dischargeLyr, dischargeLyr.TagName)

                dischargeLyr = aGPnames.GetApLayerByTagName("Junction")
                Dim configApLayer As ApLayer
                configApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, dischargeLyr.TagName, "", _
                                True, ApLayer.ApLayerType.TABLE_VIEW_NONE, _
                                ShapeType:=esriGeometryType.esriGeometryPoint)
                ' Applies the NEXTDOWNID field spec against the configured Junction layer to
                ' update the input parameter.
                UpdateGPParameterWithFields(junctionLyrPrm, dischargeLyr, configApLayer)
            End If
            ' The output parameter is updated from the input on every call, even when the input is
            ' empty.
            outPrm = paramvalues.Element(m_outFCIndex)
            UpdateOutputDETableWithInput(junctionLyrPrm, outPrm)

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' These members have no Implements clause, so they are not reached through IGPFunction2. Each
    ''' empty function or property returns its type's default value.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
    End Function
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
    End Function
    Public Function IsLicensed1() As Boolean
    End Function
    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property
    Private ReadOnly Property DisplayName1() As String
        Get
        End Get
    End Property
    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
        End Get
    End Property
    Private ReadOnly Property HelpContext1() As Integer
        Get
        End Get
    End Property
    Private ReadOnly Property HelpFile1() As String
        Get
        End Get
    End Property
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
End Class
