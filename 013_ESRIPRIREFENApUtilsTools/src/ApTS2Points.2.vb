' Implements a geoprocessing tool that writes one time-series value onto each point feature.
' ParameterInfo builds five parameters in a fixed order: the point layer, the time-series table, a
' variable ID, a time, and a derived success flag. UpdateParameters fills the variable ID choices
' from the distinct VARID values in the table, labelled from a VariableDefinition table when one
' exists. It then fills the time choices with the sorted TSTIME values for the chosen VARID.
' Execute resolves both inputs through the Ap configuration, calls ApConfigGPT.SetTSValue2Points
' and sets the flag. The IGPFunction2 members forward to the IGPFunction ones, and the methods
' share state through m_parameters, m_gpUtilities, the program-manager fields and the index
' fields.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Imports ESRI.PRIREFEN.ApFramework


<ComClass("56f78025-0b65-4949-842e-bb264b936042", "5f693b78-cbc0-4127-8943-822cdc34b7cd", "5fcee915-5d99-40d1-9f45-dba28e8ff98b")> _
Public Class ApTS2Points
    Implements IGPFunction2
    'private metadata
    Private m_metaDataFile As String = "UpdateTSValueonPoints_archydro.xml" ' "ApUpdateTS.xsl"
    ''' <summary>
    ''' Returned by HelpContext.
    ''' </summary>
    Private m_helpContextID As Long = 60050003
    ''' <summary>
    ''' Created only inside ParameterInfo when m_iInitTool is 0. UpdateParameters must therefore
    ''' have run before Validate or Execute can use it.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    Private m_helpFile As String
    Private m_geoProcessor As IGeoProcessor = New GeoProcessor
    ' Parameters 
    Private m_parameters As IArray 'stores parameter enabled/disabled values across method calls
    '
    Private m_PointZIndex As Integer = 0
    ''' <summary>
    ''' Positions of each parameter in paramvalues. They must match the order in which ParameterInfo
    ''' adds them: points 0, table 1, VARID 2, TSTime 3, output 4. ParameterInfo reassigns only the
    ''' point, table and output indexes, so the other two rely on these initial values.
    ''' </summary>
    Private m_TSTableIndex As Integer = 1
    Private m_TSVarIDIndex As Integer = 2
    Private m_TSTimeIndex As Integer = 3
    Private m_OutputCompleteIndex As Object = 4

    ''' <summary>
    ''' While this is -9999, ParameterInfo builds the parameters without reading the configuration
    ''' and caches them in m_parametersInit. The first UpdateParameters call sets it to 0, and every
    ''' later ParameterInfo call then looks layers up in the configuration.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cached parameter array, used only while the tool is still unconfigured.
    ''' </summary>
    Private m_parametersInit As IArray '

    ''' <summary>
    ''' Program manager and configuration names shared by ParameterInfo and Execute. m_ahProjName is
    ''' assigned only when a manager was found in the map.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    Private m_ahdName As String
    Private m_ahProjName As String

#Region "IGPFunction Members"
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        'NOT IMPLEMENTED
        Get
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Update TSValue on Points"
        End Get
    End Property

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            'validate parameters
            Dim gpMessages As IGPMessages = Nothing
            ' Any error-level message from the framework check stops the run before any data is
            ' touched. Warnings are allowed through.
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bHasError As Boolean
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bHasError = True
            End If
            If bHasError Then
                message.AddError(2, "Parameter validation failed.")
                Return
            End If

            ' Uses the manager already attached to the map if there is one. Otherwise it loads
            ' ArcHydroTools.xml from the application path, and in that branch m_ahProjName keeps
            ' its previous value.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            'NOTE: If APPMgr is not there, create one with default ArcHydroTools.xml location
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            '
            ' Get input pointz and tstable 
            ' TS Table
            Dim pInPointZParam As IGPParameter
            Dim pInTSTableParam As IGPParameter
            Dim pInParameterParam As IGPParameter
            Dim pInTSTimeParam As IGPParameter
            Dim pInPointz As IGPValue = Nothing
            pInPointZParam = paramvalues.Element(m_PointZIndex)
            pInPointz = m_gpUtilities.UnpackGPValue(pInPointZParam)
            '
            Dim pInTSTable As IGPValue = Nothing
            pInTSTableParam = paramvalues.Element(m_TSTableIndex)
            pInTSTable = m_gpUtilities.UnpackGPValue(pInTSTableParam)
            'TSVarID (LU ID for SWAT, MT ID for MT3D,et.)
            Dim pInParameter As IGPValue = Nothing
            pInParameterParam = paramvalues.Element(m_TSVarIDIndex)
            pInParameter = m_gpUtilities.UnpackGPValue(pInParameterParam)
            Dim iParameter As Integer = 0
            Dim sVarID As String
            sVarID = pInParameter.GetAsText()
            ' The variable ID must be integer text. For example, "12" gives 12, while "abc"
            ' silently becomes 0 and the update then runs with VarID 0.
            If Not Integer.TryParse(sVarID, iParameter) Then iParameter = 0

            'TSTime
            Dim pInTSTime As IGPValue = Nothing
            pInTSTimeParam = paramvalues.Element(m_TSTimeIndex)
            pInTSTime = m_gpUtilities.UnpackGPValue(pInTSTimeParam)
            Dim sTime As String = ""
            Dim iTime As DateTime
            sTime = pInTSTime.GetAsText()
            ' A time that does not parse ends the run with an ordinary message, not an error. The
            ' output flag is left untouched.
            If DateTime.TryParse(sTime, iTime) = False Then
                message.AddMessage("Incorrect DateTime: " & sTime)
                Return
            End If

            'Load GPValueTableView to LayerFile
            Dim aNamegpV As New Hashtable
            Dim aplayers As New ApLayers
            'Point
            Dim aplayer As ApLayer = aplayers.Create("Point", True)
            Dim apFields As ApFields = aplayer.Fields
            Dim apField As ApField
            ' Declares TSVALUE as a double and TSDESC as a string of length 20 on the Point layer
            ' definition, so the resolver knows which fields the update will write.
            apField = apFields.Create("TSVALUE", ApField.ApFieldMustExist.AlwaysTrue, esriFieldType.esriFieldTypeDouble)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("TSDESC", ApField.ApFieldMustExist.AlwaysTrue, esriFieldType.esriFieldTypeString, "TSDESC", "TSDESC", 20)
            apFields.Add(apField, apField.TagName)
            'Point
            aplayers.Add(aplayer, aplayer.TagName)
            aNamegpV.Add(aplayer.TagName, pInPointz)

            'TS Table
            aplayer = aplayers.Create("TSTABLE", True)
            aplayers.Add(aplayer, aplayer.TagName)
            aNamegpV.Add(aplayer.TagName, pInTSTable)

            Dim sLayerErr As String = ""
            ' Turns the tag-to-value pairs into real layer and table objects. Any non-empty error
            ' text aborts the run.
            Dim pvApLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, aplayers, aNamegpV, sLayerErr, Nothing, "", False)
            If sLayerErr <> "" Then
                message.AddError(2, sLayerErr)
                Return
            End If

            'END GPValueTableView to LayerFile
            aplayer = pvApLayers.GetApLayerByTagName("Point")
            Dim pPointLayer As IFeatureLayer = aplayer.pLayer
            aplayer = pvApLayers.GetApLayerByTagName("TSTABLE")
            Dim pTSTableName As String = aplayer.Name
            Dim pTSTable As ITable = aplayer.pTable

            'update Point with TSTable
            Dim sMsg As String = ""

            ' Writes into the fields named "TSValue" and "TSDESC" for the chosen VarID and time.
            ' Success is judged only by whether sMsg comes back empty.
            ApConfigGPT.SetTSValue2Points(pPointLayer.FeatureClass, pTSTable, iParameter, iTime, sMsg, "TSValue", "TSDESC")

            ' The derived output parameter gets the text "True" or "False", so a model can branch
            ' on whether the update succeeded.
            Dim pGPOutputParam As IGPParameter = paramvalues.Element(m_OutputCompleteIndex)
            If sMsg <> "" Then
                pGPOutputParam.Value.SetAsText("False")
                message.AddError(2, sMsg)
            Else
                pGPOutputParam.Value.SetAsText("True")
                message.AddMessage("Updating Completed: " & pTSTableName & "->" & pPointLayer.Name & "(TSVALUE, TSDESC,TSTIME) with [VarID=" & iParameter & " TSTime=" & iTime & "]")
            End If
        Catch ex As Exception
            ' Any exception is reported as an error with its full text, and the output flag is not
            ' set.
            message.AddError(2, ex.ToString)
        Finally
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Asks the function factory for the same name that Name returns. If that fails, a
            ' message box is shown and Nothing is returned.
            Dim pGPFnFactory As IGPFunctionFactory = New ApGPFunctionFactory
            Dim pName As IName = Nothing
            Try
                pName = CType(pGPFnFactory.GetFunctionName("UpdateTSValueonPoints"), ESRI.ArcGIS.esriSystem.IName)
            Catch ex As Exception
                pName = Nothing
                MsgBox("UpdateTSValueonPoints FullName: " & ex.ToString)
            End Try
            Return pName  'QI
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' Input renderers are defined in the parameter configuration file (*.pit)
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' No license check is made.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "UpdateTSValueonPoints"
        End Get
    End Property

    ''' <summary>
    ''' Builds the five tool parameters. In unconfigured mode the layer definitions are bare
    ''' defaults and the built array is cached. In configured mode the point and table definitions
    ''' are read from the Ap configuration, and a fresh array is built on every call.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Dim [paramArray] As IArray = New ArrayClass
            Dim pGPParameterEditPointz As IGPParameterEdit3 = New GPParameterClass
            Dim pGPParameterEditParameter As IGPParameterEdit
            Dim pGPParameterEditOutput As IGPParameterEdit3 = New GPParameterClass

            Try
                ' Configured mode guarantees that a GP utilities object and a program manager
                ' exist, using the same fallback to the default XML that Execute uses.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    'NOTE: If APPMgr is not there, create one with default ArcHydroTools.xml location
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' Unconfigured calls after the first return the cached array, so the same
                    ' parameter objects are reused until UpdateParameters switches modes.
                    If m_parametersInit Is Nothing = False Then Return m_parametersInit
                End If

                Dim pVar As String
                'Input Points
                Dim pApLayer As ApLayer = Nothing
                Dim apDomain As IGPDomain
                ' Input Points
                If m_iInitTool = 0 Then pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", pVar, True, ApLayer.ApLayerType.VectorLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                If pApLayer Is Nothing Then
                    pApLayer = New ApLayer
                    pApLayer.Name = "Point"
                    pApLayer.LayerType = ApLayer.ApLayerType.VectorLayer
                    pApLayer.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                End If
                'The name may change, use descriptive name 
                If pApLayer.TagName = pApLayer.Desc Then pApLayer.Desc = "Point"
                pGPParameterEditPointz = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_point_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(pGPParameterEditPointz)
                m_PointZIndex = 0

                'TS Table
                pApLayer = Nothing
                ' The TSTABLE lookup asks for a table view. The fallback definition is marked as a
                ' tabular layer.
                If m_iInitTool = 0 Then pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", pVar, True, ApLayer.ApLayerType.TableView, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                If pApLayer Is Nothing Then
                    pApLayer = New ApLayer
                    pApLayer.Name = "TSTABLE"
                    pApLayer.LayerType = ApLayer.ApLayerType.TabularLayer
                End If
                pGPParameterEditPointz = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_table_ts", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                [paramArray].Add(pGPParameterEditPointz)
                m_TSTableIndex = 1

                'Input Parameter 
                Dim sArr(-1) As String
                apDomain = ApConfigGPT.ReturnStringDomain(sArr)
                pGPParameterEditParameter = ApConfigGPT.GetGPParameterStringDomain(apDomain, "", "VARID", "Variable", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pGPParameterEditParameter)

                'Input Date
                ReDim sArr(-1)
                apDomain = ApConfigGPT.ReturnStringDomain(sArr)
                ' UpdateParameters treats a TSTime value equal to the literal text "TSTime" as not
                ' yet chosen and then replaces it with the earliest time.
                pGPParameterEditParameter = ApConfigGPT.GetGPParameterStringDomain(apDomain, "TSTime", "TSTime", "TSTime", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pGPParameterEditParameter)

                'Output complete?
                pGPParameterEditOutput = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                [paramArray].Add(pGPParameterEditOutput)
                m_OutputCompleteIndex = 4


                ' Only unconfigured builds are cached, so configured builds always reflect the
                ' current configuration.
                If m_iInitTool <> 0 Then m_parametersInit = [paramArray]
            Catch ex As Exception
                'LogFile
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
                ' On any failure the caller receives Nothing, and the error is logged.
                [paramArray] = Nothing
            Finally
                ' Forces a collection and waits for finalizers, so COM wrappers dropped during the
                ' build are released right away.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

            Return [paramArray]
        End Get
    End Property

    ''' <summary>
    ''' The first call seeds m_parameters from ParameterInfo. When updateValues is set,
    ''' UpdateParameters runs first and ends by storing paramvalues in m_parameters, so
    ''' InternalValidate then checks against that updated array.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pMessages As IGPMessages = Nothing
        Try
            'NOTE: most validation is handled in UpdateParameters
            If m_parameters Is Nothing Then m_parameters = ParameterInfo

            If updateValues Then UpdateParameters(paramvalues, envMgr)
            pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pMessages)
        Catch ex As Exception
            ' Exceptions are logged, and the messages gathered so far (possibly Nothing) are
            ' returned.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
        Return pMessages
    End Function
#End Region

#Region "IGPFunction2 Members"
    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        'NOT IMPLEMENTED
        Get
        End Get
    End Property

    ''' <summary>
    ''' Each IGPFunction2 member below forwards to its IGPFunction counterpart, so both interfaces
    ''' report and run the same way.
    ''' </summary>
    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return Me.DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Me.Execute(paramvalues, TrackCancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Return Me.FullName
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' Input renderers are defined in the parameter configuration file (*.pit)
        Return Me.GetRenderer(pParam)
    End Function

    Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return Me.HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return Me.HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return Me.IsLicensed
    End Function

    Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return Me.MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return Me.Name
        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Return Me.ParameterInfo
        End Get
    End Property

    ''' <summary>
    ''' Adds no messages of its own.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
    End Sub

    ''' <summary>
    ''' Works in three stages, each gated by a HasBeenValidated flag. A changed table rebuilds the
    ''' VARID choices, a changed VARID rebuilds the time choices, and a changed time is written
    ''' back. Because the first stage marks VARID as unvalidated, the time list is rebuilt in the
    ''' same call.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        'need to implement logic to (at least) update the parameters that take lists of objects in the model
        'to reflect the values chosen in the input-value parameters.
        Dim iVarIDField As Integer = -1
        Dim iTSTimeField As Integer = -1
        Dim iTSValueField As Integer = -1
        Dim iFeatureIDField As Integer = -1
        Dim pcrsr As ICursor
        Try
            'Validate all fields and make sure not to call InternalValidate
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = ParameterInfo
                If m_parameters Is Nothing = False Then
                    ' reset output because we want to keep all default values
                    Dim pInputParameter As IGPParameter
                    Dim pInputValue As IGPValue
                    Dim pOutputParameter As IGPParameter3
                    Dim pOutputValue As IGPValue

                    ' Loop through the parameters and to reset any value already set
                    For iParmCount As Integer = 0 To m_parameters.Count - 1

                        pOutputParameter = paramvalues.Element(iParmCount)
                        pOutputValue = m_gpUtilities.UnpackGPValue(pOutputParameter)

                        ' Don't reload the stuff already in progress. This may result from double loading.
                        If pOutputValue.GetAsText = "" Then
                            ' For each parameter, load the value directly from input to output
                            pInputParameter = m_parameters.Element(iParmCount)
                            pInputValue = m_gpUtilities.UnpackGPValue(pInputParameter)
                            pOutputValue.SetAsText(pInputValue.GetAsText)
                            m_gpUtilities.PackGPValue(pOutputValue, pOutputParameter)
                        Else
                            ' if we've loaded stuff into a non-blank parameter we're in trouble. Time to get out of here.
                            Exit For
                        End If
                    Next iParmCount
                End If
            End If

            ' From here on m_parameters refers to the live values, which Validate and Execute
            ' check against.
            m_parameters = paramvalues
            'Get TSTable
            Dim pInDATATABLE_Param As IGPParameter = paramvalues.Element(m_TSTableIndex)
            Dim pInDATATABLE_Value As IGPValue = m_gpUtilities.UnpackGPValue(pInDATATABLE_Param)
            Dim pVarIDParam As IGPParameter = paramvalues.Element(m_TSVarIDIndex)
            Dim pVarIDValue As IGPValue = m_gpUtilities.UnpackGPValue(pVarIDParam)
            Dim ptsTimeParam As IGPParameter = paramvalues.Element(m_TSTimeIndex)
            Dim ptsTimeValue As IGPValue = m_gpUtilities.UnpackGPValue(ptsTimeParam)
            ' Rebuilds the VARID choices only when the table parameter has changed since it was
            ' last validated.
            If pInDATATABLE_Param.HasBeenValidated = False Then
                Dim iTSTABLEOID_field As Integer = -1
                Dim iVARNAME_field As Integer = -1
                Dim aVARID_dom As IGPCodedValueDomain = Nothing
                aVARID_dom = New GPCodedValueDomainClass()
                Try
                    Dim inMTable As ITable = Nothing
                    Dim inMQF As IQueryFilter = Nothing
                    ' When the input cannot be decoded to a table, the domain stays empty and
                    ' VARID is left as it is.
                    m_gpUtilities.DecodeTableView(pInDATATABLE_Value, inMTable, inMQF)
                    If inMTable Is Nothing = False Then
                        'IsValidInputTable2Network
                        iTSTimeField = inMTable.Fields.FindField("TSTIME")
                        iTSValueField = inMTable.Fields.FindField("TSVALUE")
                        iVarIDField = inMTable.Fields.FindField("VARID")
                        iFeatureIDField = inMTable.Fields.FindField("FEATUREID")
                        ' The table must have FEATUREID, VARID, TSTIME and TSVALUE. If any is
                        ' missing, the Return leaves the whole method and skips the time stages,
                        ' although Finally still runs.
                        If iFeatureIDField < 0 OrElse iVarIDField < 0 OrElse
                        iTSTimeField < 0 OrElse iTSValueField < 0 Then Return
                        'IsValidInputTable2Network--END
                        Dim iVarid As Integer
                        aVARID_dom = New GPCodedValueDomainClass()
                        Dim apVarID As New List(Of Integer)
                        ' Scans every row and keeps the distinct VARID values in first-seen order.
                        ' For example, rows with 3, 1, 3, 2 give 3, 1, 2. Rows whose value cannot
                        ' convert are skipped by the empty Catch.
                        pcrsr = inMTable.Search(Nothing, False)
                        Dim pRow As IRow = pcrsr.NextRow
                        Do While (pRow Is Nothing = False)
                            Try
                                iVarid = pRow.Value(iVarIDField)
                                If apVarID.Contains(iVarid) = False Then
                                    apVarID.Add(iVarid)
                                End If
                            Catch ex As Exception
                            End Try
                            pRow = pcrsr.NextRow
                        Loop
                        ' The scan cursor is released before lookups start on another table.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pcrsr)
                        pcrsr = Nothing
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        If apVarID.Count > 0 Then
                            Dim pTableDS As IDataset = inMTable
                            Dim pFWorkspace As IFeatureWorkspace = pTableDS.Workspace
                            Dim pCRTable As ITable
                            Try
                                ' Variable names come from a VariableDefinition table in the same
                                ' workspace. If it cannot be opened, the domain uses bare IDs.
                                pCRTable = pFWorkspace.OpenTable("VariableDefinition")
                            Catch ex As Exception
                                pCRTable = Nothing
                            End Try
                            Dim bVarNameAdded As Boolean = False
                            If pCRTable Is Nothing = False Then
                                iVARNAME_field = pCRTable.FindField("VARNAME")
                                iTSTABLEOID_field = pCRTable.FindField("HYDROID")
                                If iTSTABLEOID_field >= 0 AndAlso
                                iVARNAME_field >= 0 Then
                                    Dim aCRFilter As IQueryFilter = New QueryFilter
                                    For Each iVarid In apVarID
                                        Try
                                            ' Looks up each ID by HYDROID. For example, ID 7 with
                                            ' VARNAME "Flow" is labelled "7-Flow", while a blank
                                            ' name or no matching row labels it just "7".
                                            aCRFilter.WhereClause = "HYDROID=" & iVarid
                                            pcrsr = pCRTable.Search(aCRFilter, False)
                                            pRow = pcrsr.NextRow
                                            If pRow Is Nothing = False Then
                                                Dim sVARNAME As String = "" & pRow.Value(iVARNAME_field)
                                                If sVARNAME <> "" Then
                                                    aVARID_dom.AddStringCode(iVarid, iVarid & "-" & sVARNAME)
                                                Else
                                                    aVARID_dom.AddStringCode(iVarid, iVarid)
                                                End If
                                            Else
                                                aVARID_dom.AddStringCode(iVarid, iVarid)
                                            End If
                                            ' Set once any code has been added. The fallback below
                                            ' then adds plain IDs only if the lookup loop added
                                            ' nothing.
                                            bVarNameAdded = True
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pcrsr)
                                            pcrsr = Nothing
                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If
                            End If
                            ' Reached when the lookup table is missing or lacks VARNAME or HYDROID.
                            If bVarNameAdded = False Then
                                For Each iVarid In apVarID
                                    aVARID_dom.AddStringCode(iVarid, iVarid)
                                Next
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ApConfig.Write2Log("UpdateParameters " & ex.ToString, False, -1, True, "", Nothing)
                End Try
                ' When there are choices, the first one becomes the current VARID. Marking VARID
                ' unvalidated forces the time stage below to rebuild for it during this call.
                If aVARID_dom.CodeCount > 0 Then
                    Dim pGPParamEDIT As IGPParameterEdit3 = pVarIDParam
                    pGPParamEDIT.Domain = aVARID_dom
                    pVarIDValue.SetAsText(aVARID_dom.Value(0).GetAsText)
                    m_gpUtilities.PackGPValue(pVarIDValue, pVarIDParam)
                    pGPParamEDIT.HasBeenValidated = False
                End If
            End If
            ' Rebuilds the time choices whenever VARID has changed or was just reset above.
            If pVarIDParam.HasBeenValidated = False Then
                Try
                    Dim inMTable1 As ITable = Nothing
                    Dim inMQF1 As IQueryFilter = Nothing
                    'Get tstime from MTTABLE
                    m_gpUtilities.DecodeTableView(pInDATATABLE_Value, inMTable1, inMQF1)
                    If inMTable1 Is Nothing = False Then
                        'IsValidInputTable2Network
                        iTSTimeField = inMTable1.Fields.FindField("TSTIME")
                        iTSValueField = inMTable1.Fields.FindField("TSVALUE")
                        iVarIDField = inMTable1.Fields.FindField("VARID")
                        iFeatureIDField = inMTable1.Fields.FindField("FEATUREID")
                        If iFeatureIDField < 0 OrElse iVarIDField < 0 OrElse
                        iTSTimeField < 0 OrElse iTSValueField < 0 Then Return
                        'IsValidInputTable2Network--END
                        Dim aTSTime_dom As IGPCodedValueDomain = Nothing
                        aTSTime_dom = New GPCodedValueDomainClass()
                        Dim ATSTime As New List(Of String)
                        Dim aCRFilter As IQueryFilter = New QueryFilter
                        ' Converts the VARID text to Integer implicitly. Non-numeric text throws
                        ' here, and the error is logged by the handler at the end of this stage.
                        Dim iVarid As Integer = pVarIDValue.GetAsText
                        aCRFilter.WhereClause = "VARID=" & iVarid
                        ' Sorts the rows for this VARID by TSTIME in ascending order. The distinct
                        ' texts therefore enter the domain oldest first, and the first code is the
                        ' earliest time.
                        Dim pSortau As ITableSort = New TableSort()
                        With pSortau
                            .Fields = "TSTIME"
                            .Ascending("TSTIME") = True
                            .QueryFilter = aCRFilter
                            .Table = inMTable1
                        End With
                        pSortau.Sort(Nothing)
                        pcrsr = pSortau.Rows
                        Dim pRow As IRow = pcrsr.NextRow
                        Do While (pRow Is Nothing = False)
                            Try
                                Dim sTSTime As String = pRow.Value(iTSTimeField)
                                If ATSTime.Contains(sTSTime) = False Then
                                    ATSTime.Add(sTSTime)
                                    aTSTime_dom.AddStringCode(sTSTime, sTSTime)
                                End If
                            Catch ex As Exception
                            End Try
                            pRow = pcrsr.NextRow
                        Loop
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pcrsr)
                        pcrsr = Nothing
                        ' Reads the current time before the domain is replaced.
                        Dim sTSTimeCrr As String = ptsTimeValue.GetAsText()
                        If aTSTime_dom.CodeCount > 0 Then
                            Dim pGPParamEDIT As IGPParameterEdit3 = ptsTimeParam
                            pGPParamEDIT.Domain = aTSTime_dom
                            ' Replaces only the literal "TSTime", so a time the user already chose
                            ' is kept even if the new list lacks it.
                            If sTSTimeCrr = "TSTime" Then
                                ptsTimeValue.SetAsText(aTSTime_dom.Value(0).GetAsText)
                                m_gpUtilities.PackGPValue(ptsTimeValue, ptsTimeParam)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ApConfig.Write2Log("UpdateParameters -485" & ex.ToString, False, -1, True, "", Nothing)
                End Try
            End If
            ' A changed time is written back as-is through SetAsText and PackGPValue.
            If ptsTimeParam.HasBeenValidated = False Then
                Dim sTSTimeCrr As String = ptsTimeValue.GetAsText()
                ptsTimeValue.SetAsText(sTSTimeCrr)
                m_gpUtilities.PackGPValue(ptsTimeValue, ptsTimeParam)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        Finally
            ' Releases any cursor left open by an early Return or an exception.
            If pcrsr Is Nothing = False Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pcrsr)
                pcrsr = Nothing
            End If
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

    End Function
#End Region

End Class
