' Computes, for each reach feature the cursor returns, whether any structure feature intersects a
' buffer around it, and writes 1 or 0 into the reach's HASSTRUCTURE field, exposed as a
' geoprocessing tool. ParameterInfo builds three parameters (reach input, structure input, derived
' reach output), records their positions in the index fields and loads the project configuration
' into m_apProgMgr. Validate and UpdateParameters then rely on those indexes and on the
' m_gpUtilities instance that ParameterInfo creates. Execute reloads the configuration, maps the
' two input values to layer tags, resolves them to layers and hands them to StructureManagementWk,
' which edits the reach class inside an edit session. The members whose names end in 1 are the
' explicit IGPFunction2 implementations, and each forwards to its public counterpart.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Runtime.InteropServices

Public Class GPStructureManagement
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    ''' <summary>
    ''' Created lazily only inside ParameterInfo; Validate, UpdateParameters and Execute call
    ''' through it without creating it, so ParameterInfo must have run on this instance first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate call, then replaced by the caller's values
    ''' each time UpdateParameters runs.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "StructureManagement_archydro.xml"
    Private m_helpContextID As Long = 60090003

    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Shared by ParameterInfo, UpdateParameters and Execute; ParameterInfo and Execute each fetch
    ''' it again from the map before use.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap while still Nothing on a fresh instance, and assigned only from
    ''' LoadXml's return when no manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String

    Public ReadOnly Property Name() As String
        Get
            Return "StructureManagement"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            Return "Structure Management"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            Dim pFactory As IGPFunctionFactory = New GPFunctionFactoryGeoCEAP
            Return pFactory.GetFunctionName("StructureManagement")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' On an exception the error is logged and the getter falls through, returning Nothing; the
    ''' Finally block forces a full collection and waits for finalizers on every exit, successful or
    ''' not.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Dim pArrayOfParameters As IArray
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If


                ' Prefers a manager already attached to the current map; otherwise it loads
                ' ArcHydroTools.xml from the application path into a new manager.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name is set only in this branch; after the load branch it keeps
                    ' its earlier value, Nothing on a fresh instance, and that value is what
                    ' GetApLayer receives.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                pArrayOfParameters = New ESRI.ArcGIS.esriSystem.Array()

                Dim inReachFeatureClassParameter As IGPParameterEdit3 = New GPParameterClass()
                Dim outputderivedFeatureParameter As IGPParameterEdit3 = New GPParameterClass()

                Dim pApLayer As ApLayer
                Dim pVariableName As String


                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Reach", pVariableName, True, ApLayer.ApLayerType.apltNone, esriGeometryType.esriGeometryPoint)

                inReachFeatureClassParameter = GetGPParameterFromApLayer("", pApLayer, "in_reach_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pArrayOfParameters.Add(inReachFeatureClassParameter)
                ' The index fields record each parameter's position in the array, so the order of
                ' the Add calls must match 0, 1 and 2, since UpdateParameters and Execute read
                ' paramvalues.Element by these indexes.
                m_geoceapReachIndex = 0

                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Structure", pVariableName, True, ApLayer.ApLayerType.apltNone, esriGeometryType.esriGeometryPoint)

                ' The same variable is reused for the structure parameter; the reach parameter
                ' object is already held in the array.
                inReachFeatureClassParameter = GetGPParameterFromApLayer("", pApLayer, "in_structure_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pArrayOfParameters.Add(inReachFeatureClassParameter)
                m_structureIndex = 1

                ' The output is derived, so its properties are filled in UpdateParameters from the
                ' reach input rather than entered by the user.
                outputderivedFeatureParameter = GetGPParameterDerivedFeatureTypeClass("out_reach_features", "Output Reach FeatureClass")
                pArrayOfParameters.Add(outputderivedFeatureParameter)
                m_outputIndex = 2

                Return pArrayOfParameters
            Catch ex As Exception
                Call ApConfig.Write2Log(ex.ToString)
            Finally
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                                ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
                                As ESRI.ArcGIS.Geodatabase.IGPMessages
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo()
            End If
            ' Runs before InternalValidate, so the derived output is already populated from the
            ' reach input when the values are checked.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Call UpdateMessages(paramvalues, envMgr, messages)
            Return messages
        Catch ex As Exception
            Call ApConfig.Write2Log(ex.ToString)
            ' On an exception the caller still receives a messages object, holding one error with
            ' code 2 and the exception text.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Builds a Reach layer description with the extra HASSTRUCTURE field; when the reach input has
    ''' a value, fills that parameter's fields from the configured layer and copies its properties
    ''' onto the derived output. An empty reach input leaves the output untouched, and exceptions
    ''' are only logged.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
            Dim pApLayers As New ApLayers
            Dim pValue As IGPValue
            Dim pParam As IGPParameter

            Dim pOutReachApLayer As ApLayer = pApLayers.Create("Reach")
            ''Add additional fields for Reach
            Dim pReachFields = pOutReachApLayer.Fields
            Dim pField = pReachFields.Create("HASSTRUCTURE")
            pReachFields.Add(pField, pField.TagName)
            pApLayers.Add(pOutReachApLayer, pOutReachApLayer.TagName)
            pParam = paramvalues.Element(m_geoceapReachIndex)
            pValue = m_gpUtilities.UnpackGPValue(pParam)
            If pValue.IsEmpty = False Then
                'update the reach apLayer

                Dim pAPlayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pOutReachApLayer.TagName, "", True, ApLayer.ApLayerType.apltNone, esriGeometryType.esriGeometryPoint)
                UpdateGPParameterWithFields(pParam, pOutReachApLayer, pAPlayer)

                ' Unpacked again after UpdateGPParameterWithFields, so the output is derived from
                ' the parameter as that call left it.
                pValue = m_gpUtilities.UnpackGPValue(pParam)
                Dim outPutParam As IGPParameter = CType(paramvalues.Element(m_outputIndex), IGPParameter)
                Dim outPutValue As IGPValue = m_gpUtilities.UnpackGPValue(outPutParam)
                Call UpdateOutputProperties(pEnvMgr, pValue, outPutValue)
                ' Packing writes the modified output value back into its parameter in paramvalues.
                m_gpUtilities.PackGPValue(outPutValue, outPutParam)
            End If

        Catch ex As Exception
            Call ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError = True Then
            Else

            End If
        Catch ex As Exception
            Call ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                    ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                    ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Try

            Dim pValue As IGPValue
            Dim pParam As IGPParameter


            ' Same configuration lookup as in ParameterInfo, repeated here so each run works
            ' against the map current at execution time.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim debugLevel As Long = ApConfigBasic.ProgDebugLevel
            Dim messages As IGPMessages
            Dim pApPara As IGPParameter
            'Create a key value pair array as custom table to be used to construct ApLayers
            Dim tableLayers As New Hashtable

            Dim pApLayers As ApLayers
            pApLayers = New ApLayers
            'Retrieve Feature Class

            pParam = paramvalues.Element(m_geoceapReachIndex)
            pValue = m_gpUtilities.UnpackGPValue(pParam)
            ' Reach gets the same HASSTRUCTURE field as in UpdateParameters, so the resolved layer
            ' carries it for StructureManagementWk, which looks it up by tag.
            Dim pOutReachApLayer = pApLayers.Create("Reach", False)
            Dim pReachFields = pOutReachApLayer.Fields
            Dim pField = pReachFields.Create("HASSTRUCTURE")
            pReachFields.Add(pField, pField.TagName)
            pApLayers.Add(pOutReachApLayer, pOutReachApLayer.TagName)
            tableLayers.Add(pOutReachApLayer.TagName, pValue)

            'Retrieve Structure features
            pParam = paramvalues.Element(m_structureIndex)
            pValue = m_gpUtilities.UnpackGPValue(pParam)

            Dim pStructureApLayer = pApLayers.Create("Structure")

            pApLayers.Add(pStructureApLayer, pStructureApLayer.TagName)

            tableLayers.Add(pStructureApLayer.TagName, pValue)


            Dim outMessage As String = ""

            Dim pOverlapApLayers As ApLayers

            ' Any text left in outMessage means resolution failed; an error with code 2 is added
            ' and the run stops before any feature is edited.
            pOverlapApLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, tableLayers, outMessage)

            If outMessage <> "" Then
                message.AddError(2, outMessage)
                Exit Sub
            End If

            ' The returned status text is discarded; only outMessage decides whether an error is
            ' reported, so any non-empty text left by any step, including the cancellation text,
            ' becomes an error.
            Call StructureManagementWk(m_apProgMgr, pOverlapApLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, outMessage)
            If outMessage <> "" Then
                message.AddError(2, outMessage)
            End If

        Catch ex As Exception
            Call ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString())
        End Try

    End Sub
    Private m_geoceapReachIndex As Integer
    Private m_structureIndex As Integer
    Private m_outputIndex As Integer

    ''' <summary>
    ''' Walks every reach in the resolved reach layer, buffers it, counts intersecting structures
    ''' and stores a 0/1 flag, reporting progress and honouring cancellation. Returns a status
    ''' string, and on cancel or exception also sets exMessage.
    ''' </summary>
    Function StructureManagementWk( _
   ByVal apProgMgr As ApProgworkMgr, _
   ByVal apLayers As ApLayers, _
   ByVal debug As Integer, _
   ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
   ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
   ByRef exMessage As String) As String
        Dim pFeatCur, pFeatCur2 As IFeatureCursor
        Dim pGeometry As IGeometry
        Dim pGPUtil As IGPUtilities2
        Dim stepProgressor As IStepProgressor
        Dim bufferDist As Double

        pGPUtil = New GPUtilities
        Try

            Dim pInReachApLayer = apLayers.GetApLayerByTagName("Reach")
            Dim pReachFeatureClass As IFeatureClass
            pReachFeatureClass = CType(pInReachApLayer.pLayer, IFeatureLayer).FeatureClass

            ' Binds the field descriptions to the actual feature class so pHasStructureFld.index
            ' is a usable column index for Value.
            Call pInReachApLayer.Fields.UpdateFieldsIndex(pReachFeatureClass)
            Dim pHasStructureFld = pInReachApLayer.Fields.GetApFieldByTagName("HASSTRUCTURE")

            Dim pOutStructureApLayer = apLayers.GetApLayerByTagName("Structure")
            Dim pStructureFeatureClass As IFeatureClass
            pStructureFeatureClass = CType(pOutStructureApLayer.pLayer, IFeatureLayer).FeatureClass

            Call pOutStructureApLayer.Fields.UpdateFieldsIndex(pStructureFeatureClass)

            pGPUtil.SetupEditSession(pReachFeatureClass)

            Dim totalCnt As Long = pReachFeatureClass.FeatureCount(Nothing)
            ' The cancel tracker is reused as the progressor through an implicit conversion; when
            ' trackcancel is Nothing no progress is shown.
            If Not trackcancel Is Nothing Then stepProgressor = trackcancel
            ' bufferDist is 1000 divided by the tolerance: a tolerance of 0.001 gives 1,000,000
            ' and 0.5 gives 2000. A zero tolerance leaves bufferDist at 0, so reaches are tested
            ' with a zero-width buffer. ReturnXYTolerance can also write exMessage.
            Dim xyTol As Double = GDBHelper.ReturnXYTolerance(pReachFeatureClass, exMessage)
            If xyTol <> 0 Then
                bufferDist = 1000 / xyTol
            End If
            'initialize progressor
            If Not stepProgressor Is Nothing Then
                stepProgressor.MinRange = 0
                stepProgressor.MaxRange = CInt(totalCnt)
                stepProgressor.StepValue = 1
                stepProgressor.Message = "Checking if reaches intersect with structures..."
                stepProgressor.Position = 0
                stepProgressor.Show()
            End If
            messages.AddMessage("Checking if reaches intersect with structures...")
            ' Non-recycling cursor (False), so each row is a separate feature object, as editing
            ' through Store needs while the cursor stays open.
            pFeatCur = pReachFeatureClass.Search(Nothing, False)

            Dim pReachFeature = pFeatCur.NextFeature
            Dim processCnt As Long = 0
            Do While Not pReachFeature Is Nothing
                If Not trackcancel Is Nothing Then
                    ' On cancel the edit session is closed with the plain cleanup call, the
                    ' progressor is hidden, and the text is returned and also left in exMessage.
                    If trackcancel.Continue = False Then
                        exMessage = "Operation cancelled by the user!"
                        pGPUtil.CleanupEditSession()
                        If Not stepProgressor Is Nothing Then stepProgressor.Hide()
                        Return exMessage
                    End If
                End If

                ' ShapeCopy keeps the buffer operation from touching the stored reach geometry.
                pGeometry = CType(pReachFeature.ShapeCopy, ITopologicalOperator).Buffer(bufferDist)
                Dim cnt As Long
                ' cnt receives how many structures intersect the buffer: for example, cnt 3 stores
                ' 1 and cnt 0 stores 0.
                pFeatCur2 = GDBHelper.SpatialQuery(pStructureFeatureClass, pGeometry, esriSpatialRelEnum.esriSpatialRelIntersects, cnt, exMessage)

                If cnt > 0 Then
                    pReachFeature.Value(pHasStructureFld.index) = 1
                Else
                    pReachFeature.Value(pHasStructureFld.index) = 0
                End If
                pReachFeature.Store()
                If Not pFeatCur2 Is Nothing Then
                    Marshal.ReleaseComObject(pFeatCur2)
                    pFeatCur2 = Nothing
                End If

                processCnt = processCnt + 1
                ' The edit session is closed and reopened after every 1000 stored reaches; with
                ' 2500 reaches it cycles after the 1000th and 2000th, and the final 500 are closed
                ' after the loop.
                If processCnt = 1000 Then
                    pGPUtil.CleanupEditSession()
                    pGPUtil.SetupEditSession(pReachFeatureClass)
                    processCnt = 0
                End If
                If Not stepProgressor Is Nothing Then
                    stepProgressor.Step()
                End If
                pGeometry = Nothing

                pReachFeature = pFeatCur.NextFeature
            Loop
            pGPUtil.CleanupEditSession()
            If Not stepProgressor Is Nothing Then stepProgressor.Hide()

            StructureManagementWk = "Structure management computed successfully!"
        Catch ex As Exception
            ' The exception path passes True, unlike the normal and cancel paths, and the
            ' exception text becomes both exMessage and the return value.
            pGPUtil.CleanupEditSession(True)
            exMessage = ex.ToString()
            StructureManagementWk = exMessage
        Finally
            ' Runs on every exit. pFeatCur2 is normally released inside the loop already, so here
            ' it only catches a cursor left by an exception.
            If Not pFeatCur Is Nothing Then
                Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If

            If Not pFeatCur2 Is Nothing Then
                Marshal.ReleaseComObject(pFeatCur2)
                pFeatCur2 = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' These members implement IGPFunction2 explicitly and only forward to the public members
    ''' above, so behaviour changes belong in those members.
    ''' </summary>
    Public Function GetRenderer1(pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As UID Implements IGPFunction2.DialogCLSID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements IGPFunction2.DisplayName
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(paramvalues As IArray, trackcancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages) Implements IGPFunction2.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As IName Implements IGPFunction2.FullName
        Get
            Return FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer Implements IGPFunction2.HelpContext
        Get
            Return HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements IGPFunction2.HelpFile
        Get
            Return HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements IGPFunction2.IsLicensed
        Return IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String Implements IGPFunction2.MetadataFile
        Get
            Return MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements IGPFunction2.Name
        Get
            Return Name
        End Get
    End Property

    Public Function Validate1(paramvalues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

End Class
