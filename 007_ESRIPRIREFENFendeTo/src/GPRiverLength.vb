' Computes the length of each river feature's shape and writes it into the field configured under
' the tag RIVLEN on the layer tagged River. ParameterInfo builds two parameters: input river
' features at index 0 and a derived output at index 1. It takes its configuration from a program
' manager found in the map, or otherwise from BrinoDor.xml. Validate runs UpdateParameters and
' then the platform's internal validation, both through the shared m_gpUtilities. Execute resolves
' the River layer against the configuration and hands it to RiverLengthWk, which updates features
' inside an edit session and uses NextUnprocessed to skip features already written after each
' session restart.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB

Imports ESRI.PRIREFEN.ApFramework

Public Class GPRiverLength
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    ' Geoprocessor
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()
    ''' <summary>
    ''' Created on demand by ParameterInfo or Execute and then reused; Validate and UpdateParameters
    ''' call it without checking, so they rely on ParameterInfo having run first.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2

    ' GPFunctions members
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray

    ' Tool Help Members
    Private m_metaDataFile As String = "RiverLength_geohms.xml" 'metadata file name
    Private m_helpContextID As Long = 60030018 'context ID for the top of the metadata document

    'xmlconfig parameters
    Private m_geohmsConfigFileName As String

    ''' <summary>
    ''' Empty when the configuration came from BrinoDor.xml rather than from a program manager found
    ''' in the map.
    ''' </summary>
    Private m_mapElementName As String
    ''' <summary>
    ''' Shared configuration state, set by ParameterInfo and again by Execute, and read by
    ''' UpdateParameters when it looks up the configured River layer.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions in the parameter array, assigned in ParameterInfo in the same order the parameters
    ''' are added. Execute reads only m_riverIndex, whose default of 0 matches the position assigned
    ''' there.
    ''' </summary>
    Private m_riverIndex As Integer
    Private m_outputIndex As Integer
    Private m_utilsGen As New ApUtilsGen


#Region " Get GP_FunctionFactory Properties "
    'Geoprocessing Name 
    Public ReadOnly Property Name() As String
        Get
            ' The same string that FullName passes to the function factory, so the two stay in
            ' step.
            Return "RiverLength"
        End Get
    End Property
    'Tool DisplayName
    Public ReadOnly Property DisplayName() As String 'happens at runtime, what it shows in the toolbox
        Get
            Return "River Length"
        End Get
    End Property
    'Returns the full geoprocessing name including the toolbox alias. This property is read-only.
    ' This should match name of the parent Toolbox.
    Public ReadOnly Property FullName() As IName
        Get
            Dim pFacID As IGPFunctionFactory = New GPFunctionFactoryGeoHMS()
            ' The name object comes from the toolbox's function factory, looked up by this tool's
            ' name.
            Return pFacID.GetFunctionName("RiverLength")
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function
    'Tool HelpContext (where in the help file does the help for this utility begin)
    Public ReadOnly Property HelpContext() As Integer
        Get
            ' The Long value is narrowed with CInt; 60030018 lies within the Integer range, so the
            ' conversion does not overflow.
            Return CInt(m_helpContextID)
        End Get
    End Property
    'Tool's help file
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
    Public ReadOnly Property DialogCLSID() As UID
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property ParameterInfo() As IArray
        Get
            Try
                ' Created only once, then kept for Validate, UpdateParameters and Execute.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()
                End If

                ' A program manager already in the map is reused; otherwise BrinoDor.xml is
                ' loaded from the application folder and no map element name is used. Execute
                ' repeats this lookup because it may run without ParameterInfo on the same
                ' instance.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                    m_mapElementName = ""
                Else
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pParameterArr As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim pInputFeatureClassParam0 As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim pOutFeatureClassParam2 As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

                ' River Stem Layer
                Dim tagName As String = ""
                ' Looks up the configured layer registered under the tag River, along with its
                ' properties, so the input parameter can be built from it.
                Dim pApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "River", tagName, True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)

                ' Required input, named in_river_features, built from the configured River layer.
                pInputFeatureClassParam0 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_river_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParameterArr.Add(pInputFeatureClassParam0)
                ' Recorded so that UpdateParameters and Execute can find this parameter, which was
                ' added first.
                m_riverIndex = 0

                ' Derived output parameter; UpdateParameters fills it in from the input parameter
                ' on every validation pass.
                pOutFeatureClassParam2 = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_river_features", "Output River Features")
                pParameterArr.Add(pOutFeatureClassParam2)
                m_outputIndex = 1

                Return pParameterArr
            Catch ex As Exception
                ' A failure is only logged, and the caller receives Nothing instead of a parameter
                ' array.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "")
                Return Nothing
            Finally
                ' Runs on both the success and the failure path. The forced collection, followed
                ' by waiting for finalizers, lets the runtime wrappers created above release their
                ' COM references before control returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

            End Try

        End Get
    End Property
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Try
            ' The parameter definitions are built once, on the first validation, and cached for
            ' later calls.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            ' UpdateParameters runs before internal validation, so the field settings and the
            ' derived output are already filled in when the checks run.
            If updateValues = True Then
                UpdateParameters(paramvalues, envMgr)
            End If

            Dim pMessages As ESRI.ArcGIS.Geodatabase.IGPMessages
            ' m_parameters has just been replaced with paramvalues by UpdateParameters whenever
            ' updateValues is True.
            pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, pMessages)

            Return pMessages

        Catch ex As Exception
            ' call.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            ' Any exception becomes a single error message with code 2, built from the exception
            ' text, so the framework receives a message list instead of an exception.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function
    '**************************************************************************
    'This function is used to populate some parameters with default values in this case extension
    '**************************************************************************
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters 'input paramvalues 
        Try
            ' Validate passes this array to InternalValidate afterwards.
            m_parameters = paramvalues
            'update the river default name
            Dim pApLayers As New ApLayers
            ' Builds a template of what the tool needs, the layer tag River with a mandatory field
            ' tag RIVLEN; Execute builds the same template.
            Dim pApLayer_River As ApLayer = pApLayers.Create("River", True)
            Dim pApFields_River As ApFields = pApLayer_River.Fields
            Dim pApField_RIVLEN As ApField = pApFields_River.Create("RIVLEN", ApField.ApFieldMustExist.Yes)
            pApFields_River.Add(pApField_RIVLEN, pApField_RIVLEN.TagName)
            pApLayers.Add(pApLayer_River, pApLayer_River.TagName)

            Dim pInputFeatureClassParameter As IGPParameter = paramvalues.Element(m_riverIndex)
            Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pInputFeatureClassParameter)

            ' The configured layer is looked up and its fields applied to the input parameter only
            ' once the user has supplied an input value.
            If Not pGPValue.IsEmpty Then
                Dim pApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, pApLayer_River.TagName, "", True, ApLayer.ApLayerType.Undefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(pInputFeatureClassParameter, pApLayer_River, pApLayer)
            End If

            Dim pDerivedParameter As IGPParameter = paramvalues.Element(m_outputIndex)
            ' Runs even when the input is empty, so the derived output always follows the current
            ' input parameter.
            ApConfigGP.UpdateOutputDETableWithInput(pInputFeatureClassParameter, pDerivedParameter)

        Catch ex As Exception
            ' Errors are only logged, so validation continues with whatever state the parameters
            ' have reached.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
        End Try
    End Sub
    '**************************************************************************
    'This function is used to fine-tune the validation performed in the Validate method of the geoprocessor
    '**************************************************************************
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages 'input paramvalues 
        Try
            ' The message list is read through its single-message interface to check its error
            ' state.
            Dim pGPMessage As IGPMessage = Messages

            ' Returns early when internal validation already reported an error.
            If pGPMessage.IsError Then
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
        End Try
    End Sub

    '**************************************************************************
    'This function is used for executing the tool.
    '**************************************************************************
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Try
            '***********************************************************
            '       initialize dataset data and layer names.
            '***********************************************************
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim debug As Integer = ApConfigBasic.ProgDebugLevel

            ' m_gpUtilities is normally created by ParameterInfo; it is created here if not.
            If m_gpUtilities Is Nothing Then
                m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()
            End If
            ' This is the input river features parameter, despite the variable name; its unpacked
            ' value supplies the layer used for the run.
            Dim pOutFeatureClassParam0 As IGPParameter = paramvalues.Element(m_riverIndex)
            Dim pOutFeatureClassGPval0 As IGPValue = m_gpUtilities.UnpackGPValue(pOutFeatureClassParam0)
            ' Maps each template layer tag to the value the user chose for it, for the lookup
            ' below.
            Dim pHashtable As New Hashtable


            Dim pApLayers As New ApLayers

            Dim pApLayer_River As ApLayer = pApLayers.Create("River", True)

            Dim pApFields_River As ApFields = pApLayer_River.Fields
            Dim pApField_RIVLEN As ApField = pApFields_River.Create("RIVLEN", ApField.ApFieldMustExist.Yes)
            pApFields_River.Add(pApField_RIVLEN, pApField_RIVLEN.TagName)
            pApLayers.Add(pApLayer_River, pApLayer_River.TagName)
            pHashtable.Add(pApLayer_River.TagName, pOutFeatureClassGPval0)

            Dim exMessage As String = ""
            ' Resolves the template layers into actual layers, using the configuration and the
            ' hashtable. Any problem comes back as text in exMessage; a non-empty message ends the
            ' run with error code 2.
            Dim pApLayers2 As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_mapElementName, pApLayers, pHashtable, exMessage, Nothing, "")
            If Not exMessage = "" Then
                message.AddError(2, exMessage)
                Return
            End If

            ' The returned status string is not used. Cancellation and failures reach this method
            ' only through exMessage, which is passed by reference.
            RiverLengthWk(pApLayers2, ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)

            If Not exMessage = "" Then
                message.AddError(2, exMessage)
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "")
            ' The full exception text, including the stack trace, goes to the tool's messages as
            ' well as to the log.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

#End Region

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function
    ''' <summary>
    ''' Members ending in 1 are the explicit IGPFunction2 implementations. From here through
    ''' Validate1, each one forwards to the public member with the same base name.
    ''' </summary>
    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property
    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return DisplayName
        End Get
    End Property
    ''' <summary>
    ''' The framework runs the tool through this entry point.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub
    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Return FullName
        End Get
    End Property
    Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return HelpContext
        End Get
    End Property
    Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return HelpFile
        End Get
    End Property
    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return IsLicensed()
    End Function
    Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return MetadataFile
        End Get
    End Property
    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return Name
        End Get
    End Property
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        ' The framework calls this on each parameter change, with updateValues deciding whether
        ' UpdateParameters runs.
        Return Validate(paramvalues, updateValues, envMgr)
    End Function
    ''' <summary>
    ''' Writes each feature's curve length into the RIVLEN field and returns a status string. Errors
    ''' and cancellation are also placed in exMessage, which the caller reads.
    ''' </summary>
    Private Function RiverLengthWk(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As String

        Dim pGPutility As IGPUtilities2 = New GPUtilitiesClass
        Dim pFeatureCur As IFeatureCursor = Nothing

        Try
            Dim pApLayer_River As ApLayer = apLayers.GetApLayerByTagName("River")
            Dim pFeatureLayer As IFeatureLayer = pApLayer_River.pLayer
            Dim pFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass
            Dim pApField_RIVLEN As ApField = pApLayer_River.Fields.GetApFieldByTagName("RIVLEN")
            ' FindField returns -1 when no field has that name; the value assignment in the loop
            ' then raises an exception, which the catch block reports.
            Dim lLengthfldIndex As Integer = pFeatureClass.FindField(pApField_RIVLEN.Name)
            Dim pCurve As ICurve
            Dim pFeature As IFeature

            ' Holds the OID of every feature already stored, so that features are not written
            ' twice after the cursor is reopened from the start of the class.
            Dim pDone As New Hashtable

            ' Features can be stored only inside the edit session opened here.
            pGPutility.SetupEditSession(pFeatureClass)

            ' Whole class, non-recycling cursor, opened inside the edit session and reopened
            ' after each restart; features already written are passed over.
            pFeatureCur = pFeatureClass.Search(Nothing, False)
            pFeature = pFeatureCur.NextFeature

            Dim pStepProg As IStepProgressor = Nothing

            ' The cancel tracker is also used as a step progressor. Its range is the total row
            ' count of the class, and it advances one step per stored feature.
            If Not trackcancel Is Nothing Then
                pStepProg = trackcancel
                pStepProg.MinRange = 0
                pStepProg.MaxRange = pFeatureClass.FeatureCount(Nothing)
                pStepProg.StepValue = 1
                pStepProg.Message = "Computing river length.."
                pStepProg.Position = 0
                pStepProg.Show()
            End If

            messages.AddMessage("Computing river length..")
            Dim lCurRowNumStore As Long = 0
            Do Until pFeature Is Nothing
                ' The copied shape is treated as a curve; for a shape type that is not a curve,
                ' this conversion raises an exception and the run ends through the catch block.
                pCurve = pFeature.ShapeCopy
                If Not trackcancel Is Nothing Then
                    ' Cancellation is checked before each write. It ends the edit session the same
                    ' way normal completion does and reports the cancellation through exMessage.
                    If trackcancel.Continue = False Then
                        exMessage = "Operation cancelled by the user!"
                        If Not pStepProg Is Nothing Then
                            pStepProg.Hide()
                        End If
                        pGPutility.CleanupEditSession(False)
                        Return exMessage
                    End If
                End If
                ' The length is in the units of the feature class's spatial reference.
                pFeature.Value(lLengthfldIndex) = pCurve.Length
                pFeature.Store()
                ' Setting the key adds it, or overwrites it if it already exists, so an OID is
                ' recorded only once.
                pDone(pFeature.OID) = True
                lCurRowNumStore = lCurRowNumStore + 1
                ' After every 5000 stores, the cursor is released and the edit session is closed
                ' and reopened, so the work proceeds in batches. The new cursor starts again from
                ' the first row, which is why pDone and NextUnprocessed are needed.
                If lCurRowNumStore = 5000 Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCur)
                    pFeatureCur = Nothing
                    pGPutility.CleanupEditSession(False)
                    pGPutility.SetupEditSession(pFeatureClass)
                    pFeatureCur = pFeatureClass.Search(Nothing, False)
                    lCurRowNumStore = 0
                End If
                If Not pStepProg Is Nothing Then
                    pStepProg.Step()
                End If
                ' Skips any feature already recorded in pDone; right after a reopen, this covers
                ' every feature stored so far.
                pFeature = NextUnprocessed(pFeatureCur, pDone)
            Loop

            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If

            ' Normal completion closes the session with False, while the catch block closes it
            ' with True.
            pGPutility.CleanupEditSession(False)

            If Not pFeatureCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCur)
                pFeatureCur = Nothing
            End If

            ' Only a status string; Execute does not use it.
            Return "Computing river length completed successfully!"

        Catch ex As Exception
            ' On an exception the edit session is closed with True, unlike the False used on the
            ' other paths.
            pGPutility.CleanupEditSession(True)

            exMessage = ex.ToString
            Return exMessage
        Finally
            ' The cursor is released here only if an earlier step did not already release it;
            ' those steps set the variable to Nothing, so it is never released twice.
            If Not pFeatureCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCur)
                pFeatureCur = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the next feature from the cursor whose OID is not in done, or Nothing.
    ''' </summary>
    Private Function NextUnprocessed(ByVal pFeatureCur As IFeatureCursor, ByVal done As Hashtable) As IFeature
        ' Each OID check is a hashtable lookup, but a reopened cursor walks again over every row
        ' already done. For example, after the second reopen at 10,000 stores, 10,000 rows are
        ' skipped before the next new feature is returned.
        Dim pFeature As IFeature = pFeatureCur.NextFeature
        Do While Not pFeature Is Nothing AndAlso done.ContainsKey(pFeature.OID)
            pFeature = pFeatureCur.NextFeature
        Loop
        Return pFeature
    End Function

End Class
