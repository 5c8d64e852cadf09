' Fills the NAME field of subbasin features, one feature at a time, with "W" followed by ten times
' the feature's HydroID. ParameterInfo builds the two tool parameters: the input subbasin features
' at index 0 and a derived output at index 1. It also creates the shared m_gpUtilities and
' resolves the program manager and map element name, either from a manager found in the map or
' from BrinoDor.xml. Validate calls ParameterInfo on first use, optionally refreshes the values
' through UpdateParameters, then runs the utility's internal validation. Execute resolves the
' configuration again, maps the input value to an ApLayer that must carry HYDROID, and hands it to
' BasinAutoNameWk, which reports failure through its ByRef message.
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices

Public Class GPBasinAutoName
    Implements IGPFunction2


    ' Managing geoprocessing
    Private m_geoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created only inside ParameterInfo; Validate, UpdateParameters and Execute all call it, so
    ''' ParameterInfo must have run on this instance before any of them.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate, then replaced by the caller's value array
    ''' each time UpdateParameters runs.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_metaDataFile As String = "BasinAutoName_geohms.xml"
    ''' <summary>
    ''' Stored as a Long and narrowed to Integer by HelpContext.
    ''' </summary>
    Private m_helpContextID As Long = 60030018 'see ArcHydro_Toolbox.chm	
    Private m_geohmsConfigFileName As String
    Private m_mapElementName As String
    Private m_apProgMgr As ApFramework.ApProgworkMgr
    ''' <summary>
    ''' Starts as Nothing and is passed to GetProgMgrInMap; when the configuration is read from the
    ''' file it becomes the node name returned by LoadXml.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Both indices are set by ParameterInfo to match the order in which parameters are added;
    ''' UpdateParameters and Execute read values at these positions.
    ''' </summary>
    Private m_subbasinIndex As Integer
    Private m_outputIndex As Integer

    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "BasinAutoName"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Basin Auto Name"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction2.FullName
        Get
            Dim progFact As IGPFunctionFactory = New GPFunctionFactoryGeoHMS()
            ' The factory is asked for the same string that Name returns, so the two must stay
            ' identical for the lookup to find this tool.
            Return CType(progFact.GetFunctionName("BasinAutoName"), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            ' CType from Long to Integer throws OverflowException for values outside the Integer
            ' range; the stored ID fits.
            Return CType(m_helpContextID, Integer)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction2.ParameterInfo
        Get
            Try
                ' Created once and reused by later calls on the same instance.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                End If

                ' An existing prog manager in the map is preferred. Otherwise the configuration is
                ' loaded from BrinoDor.xml in the application path, and no map element name is
                ' used.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework.ApProgworkMgr
                    m_geohmsConfigFileName = ApConfig.AppPath() & "BrinoDor.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                    m_mapElementName = ""
                Else
                    ' With a manager already in the map, the element name is derived from its map
                    ' document and the active map's name.
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim paramList As ESRI.ArcGIS.esriSystem.IArray
                Dim paramInput As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
                Dim paramOutput As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
                paramList = New ESRI.ArcGIS.esriSystem.ArrayClass
                paramInput = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                paramOutput = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

                Dim strLayerName As String = ""


                ' Resolves the layer configured under the Subbasin tag so the input parameter can
                ' be built from it.
                Dim pLayer As ApFramework.ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                                                          m_mapElementName, _
                                                                          "Subbasin", strLayerName)

                paramInput = ApConfigGP.GetGPParameterFromApLayer("", pLayer, _
                                                                  "in_subbasin_features", _
                                                                   esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                      esriGPParameterType.esriGPParameterTypeRequired)
                paramList.Add(paramInput)
                ' Must equal the position of paramInput in paramList; reordering the Add calls
                ' requires changing both indices.
                m_subbasinIndex = 0

                ' The output is a derived parameter, so the user does not enter it;
                ' UpdateParameters fills it from the input.
                paramOutput = ApConfigGP.GetGPParameterDerivedFeatureTypeClass(
                                                                "out_subbasin_features", _
                                                                "Output Subbasin Features")
                paramList.Add(paramOutput)
                m_outputIndex = 1

                Return paramList
            Catch ex As Exception
                ' Failures are only logged; the Get then ends without a Return, so the caller
                ' receives Nothing.
                ApConfig.Write2Log(ex.ToString)

            Finally
                ' Finally runs after the Return as well, so every call forces a full collection
                ' and waits for finalizers.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    '----------------------------------------------------------------------------------------------
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                                    ByVal updateValues As Boolean, _
                                    ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
                                    As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction2.Validate
        Try
            ' The first call builds the parameter definitions, which also creates the
            ' m_gpUtilities that InternalValidate needs.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            If updateValues Then
                Call UpdateParameters(paramvalues, envMgr)
            End If
            ' Values are checked against the definitions in m_parameters; once UpdateParameters
            ' has run, that is the same array as paramvalues.
            Dim msg As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                                              updateValues, True, envMgr)
            Call UpdateMessages(paramvalues, envMgr, msg)
            Return msg
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' On any exception a new message list carrying a single error, code 2, with the
            ' exception text is returned instead of the validation result.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    '----------------------------------------------------------------------------------------------
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

        Try
            Dim pApLayers As ApFramework.ApLayers
            Dim pApLayer As ApFramework.ApLayer
            Dim pApFields As ApFramework.ApFields
            Dim pApField As ApFramework.ApField
            Dim pGPVal As ESRI.ArcGIS.Geodatabase.IGPValue

            ' From here on m_parameters refers to the caller's array, not the definitions built by
            ' ParameterInfo.
            m_parameters = paramvalues

            ' Create ApLayers corresponding to each GP parameter.
            pApLayers = New ApFramework.ApLayers

            ' Only NAME is declared here, with the Add option; Execute additionally declares
            ' HYDROID with Must.
            pApLayer = pApLayers.Create("Subbasin", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("NAME", ApFramework.ApField.ApFieldMustExist.Add)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)


            ' update in_subbasin_features
            Dim pInputFCGPparam As IGPParameter
            pInputFCGPparam = paramvalues.Element(m_subbasinIndex)
            pGPVal = m_gpUtilities.UnpackGPValue(pInputFCGPparam)
            ' An empty input skips the field update, but the output step below still runs with the
            ' same input parameter.
            If Not pGPVal.IsEmpty Then
                Dim pStreamLayer As ApFramework.ApLayer
                ' The configured layer for the same tag is passed alongside the local description
                ' so both can shape the input parameter.
                pStreamLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, _
                                                                          m_mapElementName, _
                                                                          pApLayer.TagName)

                ApConfigGP.UpdateGPParameterWithFields(pInputFCGPparam, pApLayer, _
                                                        pStreamLayer)

            End If

            'update Output Subbasin Features
            Dim paramOutput As IGPParameter
            paramOutput = paramvalues.Element(m_outputIndex)
            ' The derived output is refreshed from the input on every call, whether or not the
            ' input had a value.
            ApConfigGP.UpdateOutputDETableWithInput(pInputFCGPparam, paramOutput)

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                              ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                              ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages

        Try
            Dim pGPMessage As ESRI.ArcGIS.Geodatabase.IGPMessage = Messages
            ' Returns early on an error; without one nothing else happens either, so the messages
            ' from InternalValidate pass through unchanged.
            If pGPMessage.IsError Then
                Return
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    '----------------------------------------------------------------------------------------------
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                                ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                                ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.Execute
        Try
            Dim pApLayers As ApFramework.ApLayers
            Dim pInLayers As ApFramework.ApLayers

            ' The same resolution as in ParameterInfo is repeated so the manager and map element
            ' name reflect the map at run time.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework.ApProgworkMgr
                m_geohmsConfigFileName = ApConfig.AppPath() & "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim debug As Integer
            debug = ApFramework.ApConfigBasic.ProgDebugLevel


            ' Uses m_gpUtilities and m_subbasinIndex, both set by an earlier ParameterInfo call.
            Dim paramInput As IGPParameter = paramvalues.Element(m_subbasinIndex)
            Dim pInGPVal As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(paramInput)
            Dim pInputGPFCHash As New Hashtable

            ' Create ApLayers corresponding to each GP parameter.
            pApLayers = New ApFramework.ApLayers

            Dim pApLayer As ApFramework.ApLayer
            Dim pApFields As ApFramework.ApFields
            Dim pApField As ApFramework.ApField

            pApLayer = pApLayers.Create("Subbasin", True)
            pApFields = pApLayer.Fields
            ' HYDROID is declared with Must and NAME with Add; BasinAutoNameWk reads both fields
            ' by these tag names.
            pApField = pApFields.Create("HYDROID", ApFramework.ApField.ApFieldMustExist.Must)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("NAME", ApFramework.ApField.ApFieldMustExist.Add)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            ' Keyed by the layer tag so the resolver can pair the Subbasin description with the
            ' user's input value.
            pInputGPFCHash.Add(pApLayer.TagName, pInGPVal)

            Dim strLayerReturn As String
            strLayerReturn = ""
            pInLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, _
                                                                  m_mapElementName, pApLayers, pInputGPFCHash, _
                                                                  strLayerReturn)
            ' A non-empty strLayerReturn means the layer could not be resolved; it is reported as
            ' an error and the naming step is skipped.
            If strLayerReturn <> "" Then
                message.AddError(2, strLayerReturn)
                Exit Sub
            End If

            ' The returned string is ignored; failure is signalled only through strLayerReturn,
            ' passed ByRef as exMessage, which the function leaves unchanged on success.
            BasinAutoNameWk(pInLayers, ApFramework.ApConfigBasic.ProgDebugLevel, trackcancel, message, strLayerReturn)

            If strLayerReturn <> "" Then
                message.AddError(2, strLayerReturn)
                Exit Sub
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
        End Try
    End Sub
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return Me.ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Me.DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return Me.DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Me.Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return Me.FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer
        Get
            Return Me.HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Return Me.HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Return Me.IsLicensed
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            Return Me.MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Return Me.Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Me.Validate(paramvalues, updateValues, envMgr)
    End Function

    ''' <summary>
    ''' Walks the Subbasin feature class and writes each feature's name inside an edit session. It
    ''' returns a status string and, on cancel, a null HydroID or an exception, also sets exMessage,
    ''' which is what Execute checks.
    ''' </summary>
    Public Function BasinAutoNameWk(ByVal apLayers As ApFramework.ApLayers, ByVal debug As Integer, _
                            ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                            ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
                            ByRef exMessage As String) As String


        Dim pGPUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
        Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor

        Try
            Dim pSubbasinLayer As ApFramework.ApLayer = apLayers.GetApLayerByTagName("Subbasin")
            Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer = pSubbasinLayer.pLayer
            Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = pFeatureLayer.FeatureClass
            ' Refreshes the field indices against the actual feature class so the index values
            ' read below point at real columns.
            pSubbasinLayer.Fields.UpdateFieldsIndex(pFC)

            Dim pNameFld As ApFramework.ApField = pSubbasinLayer.Fields.GetApFieldByTagName("NAME")
            Dim pHydroIDFld As ApFramework.ApField = pSubbasinLayer.Fields.GetApFieldByTagName("HYDROID")

            ' A non-recycling cursor over all features, with no filter; it is released before the
            ' method returns on every path.
            pFCursor = pFC.Search(Nothing, False)
            ' Used only as the progressor's maximum, so each feature advances the bar by one step.
            Dim lCount As Long = pFC.FeatureCount(Nothing)

            pGPUtilities.SetupEditSession(pFC)

            Dim pStepProgWSLayer As ESRI.ArcGIS.esriSystem.IStepProgressor
            If Not trackcancel Is Nothing Then
                ' The cancel tracker also serves as the step progressor.
                pStepProgWSLayer = trackcancel
                With pStepProgWSLayer
                    .MinRange = 0
                    .MaxRange = lCount
                    .StepValue = 1
                    .Message = "Computing basin auto name.."
                    .Position = 0
                    .Show()
                End With
            End If

            messages.AddMessage("Computing basin auto name..")

            Dim iCount As Long


            Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
            Dim hydroId As Object

            pFeature = pFCursor.NextFeature

            Do While Not pFeature Is Nothing
                If Not trackcancel Is Nothing Then
                    ' Cancellation is checked before each feature; the progressor is hidden and
                    ' the edit session ended before returning, and Finally releases the cursor.
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        If Not pStepProgWSLayer Is Nothing Then pStepProgWSLayer.Hide()
                        pGPUtilities.CleanupEditSession(False)
                        Return exMessage
                    End If
                End If

                hydroId = pFeature.Value(pHydroIDFld.index)


                ' One null HydroID stops the whole run at that feature, and the message names the
                ' layer.
                If IsDBNull(hydroId) Then
                    exMessage = "HydroID is not populated for " & pSubbasinLayer.Name & "."
                    If Not pStepProgWSLayer Is Nothing Then pStepProgWSLayer.Hide()
                    pGPUtilities.CleanupEditSession(False)
                    Return exMessage
                End If

                ' Multiplication binds tighter than concatenation, so a HydroID of 57 gives 570
                ' and the name "W570".
                pFeature.Value(pNameFld.index) = "W" & hydroId * 10
                pFeature.Store()
                iCount = iCount + 1
                ' After every 5000 stored features the edit session is ended and reopened, so
                ' edits are committed in batches; 12000 features give two restarts, with the last
                ' 2000 closed after the loop.
                If iCount = 5000 Then
                    pGPUtilities.CleanupEditSession(False)
                    pGPUtilities.SetupEditSession(pFC)
                    iCount = 0
                End If
                If Not pStepProgWSLayer Is Nothing Then
                    pStepProgWSLayer.Step()
                End If
                pFeature = pFCursor.NextFeature
            Loop

            If Not pStepProgWSLayer Is Nothing Then
                pStepProgWSLayer.Hide()
            End If

            ' Released here on success and set to Nothing, so the check in Finally does not
            ' release it a second time.
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            pGPUtilities.CleanupEditSession(False)
            ' exMessage is left unchanged here, which is how Execute tells success from failure.
            Return "Computing basin auto name completed successfully!"

        Catch ex As Exception
            ' The exception path ends the session with True, whereas the cancel, null and success
            ' paths pass False; exMessage carries the full exception text.
            pGPUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage

        Finally
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try
    End Function
End Class
