' Sets up a geoprocessing tool that passes configured cross-section and line layers to the Arc
' Hydro cross-section direction operation. ParameterInfo builds three parameters (cross-section
' input, line input, derived output) and records their positions in index fields that
' UpdateParameters and Execute read later. Validate fills the cached parameter list on first use,
' which also creates the GP utilities object that Validate and Execute need, so ParameterInfo must
' have run before Execute. Execute resolves the program manager, unpacks both inputs, turns them
' into configured layers keyed by tag name and hands them to ArcHydroOp.CrossSectionDirection.
' Failures are logged and returned as error messages rather than thrown to the caller.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro


Public Class AHCrossSectionDirection
    Implements IGPFunction2
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    Private m_parameters As IArray
    Private m_metaDataFile As String = "CrossSectionDirection_archydro.xml"
    Private m_helpContextID As Long = 60080201

    'progman pointor
    Private m_ahdName As String
    ''' <summary>
    ''' Filled only when a program manager is already found in the map; on the path that loads the
    ''' XML file it keeps its earlier value.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap as the lookup key, and replaced by the node name that LoadXml
    ''' returns when no manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' The three index fields are set to 0, 1 and 2 in ParameterInfo, matching the order in which
    ''' parameters are added to the list, and are used to read the parameter values arrays.
    ''' </summary>
    Private m_crossSectionIndex As Integer
    Private m_lineIndex As Integer
    Private m_outputIndex As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name

        Get
            Return "CrossSectionDirection"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Cross Section Direction"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            Return factory.GetFunctionName("CrossSectionDirection")

        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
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

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo

        Get
            Try

                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Reuses a program manager held by the current map when there is one; otherwise
                ' loads ArcHydroTools.xml from the application path and keeps the returned node
                ' name for later lookups.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim paramList As IArray = New ArrayClass
                Dim param As IGPParameterEdit3 = New GPParameterClass
                Dim outParam As IGPParameterEdit3 = New GPParameterClass


                Dim pAHLayer As ApLayer
                Dim tagName As String
                ' Resolves the configured layer for the "CrossSection" entry, and the next line
                ' wraps it as the required input parameter named in_crosssection_features.
                pAHLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CrossSection", tagName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                param = ApConfigGP.GetGPParameterFromApLayer("", pAHLayer, "in_crosssection_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                paramList.Add(param)
                m_crossSectionIndex = 0


                ' Uses the same lookup as above, for the "Line" entry, producing the second
                ' required input at position 1.
                pAHLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", tagName, True, ApLayer.ApLayerType.ApUnknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                param = ApConfigGP.GetGPParameterFromApLayer("", pAHLayer, "in_line_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                paramList.Add(param)
                m_lineIndex = 1


                ' The output is a derived parameter, so the user does not supply it;
                ' UpdateParameters links it to the cross-section input.
                outParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                paramList.Add(outParam)
                m_outputIndex = 2

                ' Assigning to the property name sets the value it returns; if an exception occurs
                ' before this line, the getter returns Nothing.
                ParameterInfo = paramList


            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs after every call, including a failed one, forcing a collection and waiting
                ' for finalizers before the getter returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try

            ' On the first call this runs ParameterInfo, which also creates m_gpUtilities, used on
            ' the next lines.
            If (m_parameters Is Nothing) Then m_parameters = Me.ParameterInfo
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            ' Framework validation of the current values against m_parameters; its messages are
            ' returned unchanged after UpdateMessages runs.
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, msgs)

            Return msgs

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Reports the exception as an error so the tool dialog shows a failed validation
            ' instead of throwing.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try

            ' Replaces the cached parameter list with the current values, so Execute later
            ' validates against the latest values and not the original definitions.
            Me.m_parameters = paramvalues
            Dim currentTableGPParameter As IGPParameter
            currentTableGPParameter = paramvalues.Element(Me.m_crossSectionIndex)
            Dim outParameter As IGPParameter = paramvalues.Element(Me.m_outputIndex)
            ' Updates the derived output parameter from the cross-section input's current value.
            ApConfigGP.UpdateOutputDETableWithInput(currentTableGPParameter, outParameter)

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub


    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            ' When framework validation has already failed, no further checks run; otherwise the
            ' messages are left as they are.
            If Messages.IsError Then
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            ' Revalidates without updating values before any work begins.
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim severity As Integer = msgs.MaxSeverity

            ' Repeats the manager resolution from ParameterInfo so that Execute uses the manager
            ' and project name of the map that is current when it runs.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim chkDebug As Integer = ApConfigBasic.ProgDebugLevel

            ' The stored indexes locate each input; UnpackGPValue then gets the underlying value
            ' from each parameter.
            Dim in_crosssectionParmeter As IGPParameter = paramvalues.Element(Me.m_crossSectionIndex)
            Dim in_crosssectionValue As IGPValue = m_gpUtilities.UnpackGPValue(in_crosssectionParmeter)
            Dim in_lineParameter As IGPParameter = paramvalues.Element(Me.m_lineIndex)
            Dim in_lineValue As IGPValue = m_gpUtilities.UnpackGPValue(in_lineParameter)

            'List data --> parameters; one GPvalue for each parameter name
            Dim pValueTable As Hashtable = New Hashtable
            Dim in_pLayers As ApLayers = New ApLayers
            Dim in_pLayer As ApLayer

            ' Each input is registered under the tag name that Create assigns, and the value table
            ' uses the same key so the two can be matched later; Hashtable.Add throws on a
            ' duplicate key, which the catch below reports.
            in_pLayer = in_pLayers.Create("CrossSection", True)
            in_pLayers.Add(in_pLayer, in_pLayer.TagName)
            pValueTable.Add(in_pLayer.TagName, in_crosssectionValue)
            in_pLayer = in_pLayers.Create("Line", True)
            in_pLayers.Add(in_pLayer, in_pLayer.TagName)
            pValueTable.Add(in_pLayer.TagName, in_lineValue)

            Dim msg As String = ""

            ' Maps the tagged values onto configured layers; any problem comes back as text in msg
            ' instead of an exception.
            Dim resultApLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, in_pLayers, pValueTable, msg, Nothing, "", False)

            ' A non-empty msg stops the run here with a severity 2 error, before the Arc Hydro
            ' operation is called.
            If (msg <> "") Then
                message.AddError(2, msg)
                Return
            End If


            '****************************************************
            'Call arc hydro plugin 
            '****************************************************
            ArcHydroOp.CrossSectionDirection(resultApLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, msg)
            ' The operation also reports failure through msg, and that text is added as an error
            ' after it returns.
            If (msg <> "") Then
                message.AddError(2, msg)
            End If


        Catch ex As Exception
            ' The full exception text, stack included, goes both to the log and to the tool's
            ' messages.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        End Try

    End Sub
End Class
