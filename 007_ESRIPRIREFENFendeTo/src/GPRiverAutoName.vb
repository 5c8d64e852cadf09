' Implements a geoprocessing tool that writes a name built from each river feature's HydroID into
' its NAME field. ParameterInfo resolves the program manager and configuration node, then defines
' two parameters: the input river layer at index 0 and a derived output at index 1. Validate and
' UpdateParameters use those indexes to attach the NAME field to the input and derive the output
' from it. Execute resolves the chosen layer, with its HYDROID and NAME fields, and passes it to
' RiverAutoNameWk, which edits every feature inside an edit session.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Public Class GPRiverAutoName
    Implements IGPFunction2
    Dim m_geoProcessor As Geoprocessing.GeoProcessor = New Geoprocessing.GeoProcessorClass
    ''' <summary>
    ''' Created only inside ParameterInfo. Validate, UpdateParameters and Execute call it without
    ''' creating it, so ParameterInfo must have run first.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo until UpdateParameters replaces them with
    ''' the values the caller passes in.
    ''' </summary>
    Dim m_parameters As IArray
    Dim m_metaDataFile As String = "RiverAutoName_geohms.xml"
    Dim m_helpContextID As Long = 60030018
    ''' <summary>
    ''' These configuration fields are filled by ParameterInfo and again by Execute.
    ''' m_configNodeName is passed to GetProgMgrInMap before it is first assigned, so on a fresh
    ''' instance that lookup receives Nothing.
    ''' </summary>
    Dim m_geohmsConfigFileName As String
    Dim m_mapElementName As String
    Dim m_apProgMgr As ApFramework.ApProgworkMgr
    Dim m_configNodeName As String
    ''' <summary>
    ''' Positions of the input and output parameters in the array from ParameterInfo. They stay 0
    ''' until that property has run.
    ''' </summary>
    Dim m_riverIndex As Integer
    Dim m_outputIndex As Integer

#Region "IGPFunction2 Members"
    ReadOnly Property Name() As String
        Get
            Return "RiverAutoName"
        End Get
    End Property

    ReadOnly Property DisplayName() As String
        Get
            Return "River Auto Name"
        End Get
    End Property

    ''' <summary>
    ''' Looked up through the toolbox's function factory by the same string that Name returns.
    ''' </summary>
    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return factory.GetFunctionName("RiverAutoName")
        End Get
    End Property

    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Function IsLicensed() As Boolean
        Return True
    End Function

    ReadOnly Property MetadataFile() As String
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter list fresh on every call and also refreshes the shared configuration
    ''' fields as a side effect, which Validate, UpdateParameters and Execute rely on.
    ''' </summary>
    ReadOnly Property ParameterInfo() As IArray
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                ' When the map already holds a program manager, the map element name comes from
                ' the current map. Otherwise the XML configuration is loaded from the application
                ' folder and the element name is left empty.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework.ApProgworkMgr
                    m_geohmsConfigFileName = ApConfig.AppPath + "BrinoDor.xml"
                    ' LoadXml returns the configuration node name, which the later layer lookups
                    ' need.
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                    m_mapElementName = ""
                Else
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim [paramArray] As IArray = New esriSystem.Array
                Dim riverParam As New GPParameterClass
                Dim outputTableParam As New GPParameterClass
                Dim apLayer As ApFramework.ApLayer
                Dim riverFeatureLayerName As String = ""
                ' Asks the configuration for the layer tagged "River" as a point feature dataset.
                ' The name argument starts empty.
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, _
                        "River", riverFeatureLayerName, True, ApLayer.ApLayerType.ApLayerTypeFeatureDataset, esriGeometryType.esriGeometryPoint)

                riverParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_river_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(riverParam)
                m_riverIndex = 0

                'Output
                outputTableParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_river_features", "Output River Features")
                [paramArray].Add(outputTableParam)
                m_outputIndex = 1
                Return [paramArray]
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs on every exit, including the error path: it forces a collection and waits
                ' for pending finalizers before the property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Ensures definitions exist, lets UpdateParameters adjust the values when asked, then runs the
    ''' framework's internal validation. Any exception becomes a single error message with code 2
    ''' instead of propagating.
    ''' </summary>
    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As Geoprocessing.IGPEnvironmentManager) As IGPMessages
        Try
            ' On the first call this also runs ParameterInfo, which creates m_gpUtilities and sets
            ' the parameter indexes.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo

            If updateValues Then UpdateParameters(paramvalues, envMgr)

            'Calls InternalValidate and UpdateMessages
            Dim validateMsg As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, validateMsg)

            Return validateMsg
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Declares that the River layer must carry a NAME field. It applies that declaration to the
    ''' input parameter only when a river value is chosen, then always derives the output from the
    ''' input. Errors are logged and swallowed.
    ''' </summary>
    Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As Geoprocessing.IGPEnvironmentManager) Implements Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
            Dim newLayers As ApLayers
            Dim apLayer As ApLayer
            Dim gpApLayer As ApLayer
            Dim apFields As ApFields
            Dim apField As ApField
            ' This template describes what the tool expects, not the actual layer. It is matched
            ' against the configured layer resolved below.
            newLayers = New ApLayers
            apLayer = newLayers.Create("River")
            apFields = apLayer.Fields
            apField = apFields.Create("NAME")
            apFields.Add(apField, apField.TagName)
            newLayers.Add(apLayer, apLayer.TagName)


            Dim riverParam As IGPParameter
            Dim riverGPValue As IGPValue
            riverParam = paramvalues.Element(m_riverIndex)
            riverGPValue = m_gpUtilities.UnpackGPValue(riverParam)
            ' An empty input skips the field update, but the output is still derived from that
            ' empty input parameter.
            If Not riverGPValue.IsEmpty Then
                gpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, _
                        apLayer.TagName, "", True, ApLayer.ApLayerType.ApLayerTypeFeatureDataset, esriGeometryType.esriGeometryPoint)
                ApConfigGP.UpdateGPParameterWithFields(riverParam, apLayer, gpApLayer)
            End If


            Dim outputParam As IGPParameter
            outputParam = paramvalues.Element(m_outputIndex)
            ApConfigGP.UpdateOutputDETableWithInput(riverParam, outputParam)
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim gpMessage As IGPMessage = Messages
            If gpMessage.IsError Then Exit Sub

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Re-resolves the configuration the same way ParameterInfo does, maps the input value to a
    ''' River layer template, and runs the naming loop. Problems are reported as error messages with
    ''' code 2 rather than thrown.
    ''' </summary>
    Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As esriSystem.ITrackCancel, ByVal envMgr As Geoprocessing.IGPEnvironmentManager, ByVal message As IGPMessages)
        Try
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework.ApProgworkMgr
                m_geohmsConfigFileName = ApConfig.AppPath + "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim debug As Integer = ApFramework.ApConfigBasic.ProgDebugLevel

            Dim riverParam As Geoprocessing.IGPParameter
            Dim riverGPValue As IGPValue
            riverParam = paramvalues.Element(m_riverIndex)
            riverGPValue = m_gpUtilities.UnpackGPValue(riverParam)
            Dim apLayers As ApFramework.ApLayers
            Dim apLayer As ApFramework.ApLayer
            Dim apFields As ApFramework.ApFields
            Dim apField As ApFramework.ApField
            Dim apValues As New Hashtable
            apLayers = New ApFramework.ApLayers
            apLayer = apLayers.Create("River")
            apFields = apLayer.Fields
            ' HYDROID is created with the Either existence option, while NAME uses the default.
            ' RiverAutoNameWk reads the first field and writes the second.
            apField = apFields.Create("HYDROID", ApFramework.ApField.ApFieldMustExist.Either)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("NAME")
            apFields.Add(apField, apField.TagName)
            apLayers.Add(apLayer, apLayer.TagName)
            ' The hashtable pairs each template tag with its GP value, so the resolver knows which
            ' input backs the "River" layer.
            apValues.Add(apLayer.TagName, riverGPValue)
            Dim exMessage As String = ""
            ' The resolver reports problems through exMessage, not exceptions. A non-empty text
            ' stops the run before any edit starts.
            Dim apGPLayers As ApFramework.ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_mapElementName, apLayers, apValues, exMessage)


            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If
            ' RiverAutoNameWk sets exMessage only on cancellation, a null HydroID or an exception.
            ' On success the text stays empty and no error is added.
            Dim result As String = RiverAutoNameWk(apGPLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Unexpected exceptions are logged and also surfaced to the tool with their full stack
            ' trace.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' These suffixed members implement IGPFunction2 by delegating to the matching unsuffixed
    ''' member, so the behaviour lives in one place.
    ''' </summary>
    Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Return Me.ParameterInfo
        End Get
    End Property

    ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Me.DialogCLSID
        End Get
    End Property

    ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return Me.DisplayName
        End Get
    End Property

    Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Me.Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Return Me.FullName
        End Get
    End Property

    ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return Me.HelpContext
        End Get
    End Property

    ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return Me.HelpFile
        End Get
    End Property

    Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return Me.IsLicensed
    End Function

    ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return Me.MetadataFile
        End Get
    End Property

    ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return Me.Name
        End Get
    End Property

    Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Return Me.Validate(paramvalues, updateValues, envMgr)
    End Function
#End Region

    ''' <summary>
    ''' Walks every feature of the River layer and writes "R" followed by ten times its HydroID into
    ''' NAME. It returns a status text and fills exMessage with the same text when it stops early or
    ''' fails.
    ''' </summary>
    Public Function RiverAutoNameWk(ByVal apLayers As ApFramework.ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim gpUtilities As Geoprocessing.IGPUtilities2 = New GPUtilitiesClass
        Dim editCount As Long
        Dim pprogressor As IStepProgressor
        Dim pCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Try
            'reading parameters ----------------------------------------------------------------------
            Dim apTargetLayer As ApFramework.ApLayer = apLayers.GetApLayerByTagName("River")
            Dim apFeatureLayer As IFeatureLayer = apTargetLayer.pLayer
            Dim apFeatureClass As IFeatureClass = apFeatureLayer.FeatureClass
            ' Field indexes must be resolved against this feature class before Index is read
            ' inside the loop.
            apTargetLayer.Fields.UpdateFieldsIndex(apFeatureClass)
            Dim apField As ApField
            Dim nameField As ApField
            apField = apTargetLayer.Fields.GetApFieldByTagName("HYDROID")
            nameField = apTargetLayer.Fields.GetApFieldByTagName("NAME")
            ' A non-recycling cursor with no filter visits every feature. Each fetched feature is
            ' a separate object that can be stored.
            pCursor = apFeatureClass.Search(Nothing, False)
            ' The unfiltered count sets the progressor range, so one Step per feature ends the bar
            ' at its maximum.
            Dim featureCount As Long = apFeatureClass.FeatureCount(Nothing)

            ' Edits must happen inside an edit session. The session is reopened every 5000 stores
            ' further down.
            gpUtilities.SetupEditSession(apFeatureClass)
            If Not trackcancel Is Nothing Then
                pprogressor = trackcancel
                pprogressor.MinRange = 0
                pprogressor.MaxRange = featureCount
                pprogressor.StepValue = 1
                pprogressor.Message = ("Computing basin slope..")
                pprogressor.Position = 0
                pprogressor.Show()
            End If
            messages.AddMessage("Computing river autoname.")
            Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature = pCursor.NextFeature()
            Do Until pFeature Is Nothing
                If Not trackcancel Is Nothing Then
                    ' On cancel the progressor is hidden and the session is closed with False
                    ' before returning. Features stored before this point are not reverted here.
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        If Not pprogressor Is Nothing Then pprogressor.Hide()
                        gpUtilities.CleanupEditSession(False)
                        Return exMessage
                    End If
                End If
                Dim hydroId = pFeature.Value(apField.Index)
                ' The first feature with a null HydroID stops the whole run, because a name cannot
                ' be derived from it.
                If IsDBNull(hydroId) Then
                    exMessage = "HydroID is not populated for " & apTargetLayer.Name & "."
                    If Not pprogressor Is Nothing Then pprogressor.Hide()
                    gpUtilities.CleanupEditSession(False)
                    Return exMessage
                End If

                ' Multiplication binds tighter than the & operator, so a HydroID of 12 gives 12 *
                ' 10 = 120, and NAME becomes "R120".
                pFeature.Value(nameField.Index) = "R" & hydroId * 10
                pFeature.Store()
                editCount += 1
                ' Every 5000 stores the session is closed and reopened, and the counter restarts
                ' at zero. For example, 12000 features pass through two such cycles.
                If editCount = 5000 Then
                    gpUtilities.CleanupEditSession(False)
                    gpUtilities.SetupEditSession(apFeatureClass)
                    editCount = 0
                End If
                If Not pprogressor Is Nothing Then
                    pprogressor.Step()
                End If
                pFeature = pCursor.NextFeature()
            Loop

            If Not pprogressor Is Nothing Then
                pprogressor.Hide()
            End If
            ' The normal finish closes the session with False, the same as the cancel and
            ' null-HydroID exits.
            gpUtilities.CleanupEditSession(False)

            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            RiverAutoNameWk = "Computing river auto name completed successfully!"

        Catch ex As Exception
            ' Only the exception path closes the session with True. The full exception text
            ' becomes both the return value and exMessage.
            gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            RiverAutoNameWk = exMessage
        Finally
            ' Releases the cursor on every exit, including the early returns inside the loop,
            ' which skip the release above.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function

End Class
