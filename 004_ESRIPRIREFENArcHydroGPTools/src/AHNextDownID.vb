' Defines a geoprocessing tool that fills a next-downstream-ID field on a line feature class and
' can also produce a flow split table. The framework drives it in order: ParameterInfo builds
' three parameters (input lines, derived output lines, derived flow split table) and records their
' positions in the index fields. UpdateParameters and Validate then work on the user's values, and
' Execute resolves the line layer and its fields before handing the work to
' ApHydro.ArcHydroOp.UpdateNextDownID. All of these share the progress manager, the configuration
' node name and the project name held in fields. They also share m_iInitTool, which switches
' parameter building between a placeholder mode and a map-configured mode.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing


Public Class AHNextDownID
    Implements IGPFunction2

    Private m_metaDataFile As String = "FindNextDownstreamLine_archydro.xml"

    ' Tool help file's context ID.  
    ' The context ID should match a help topic in the help file.
    '
    Private m_helpContextID As Long = 60020002
    Private m_gpUtilities As IGPUtilities2 = New GPUtilitiesClass
    ''' <summary>
    ''' Reference parameter array used by InternalValidate. It starts as the ParameterInfo output
    ''' and is later replaced by the live values passed to UpdateParameters.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass()
    ''' <summary>
    ''' Full path of the ArcHydroTools.xml configuration; set only when no progress manager is found
    ''' in the map and a new one is loaded.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' The three parameter positions below are assigned only while ParameterInfo builds the array
    ''' (0, 1 and 2). Execute and UpdateParameters read paramvalues by them, so ParameterInfo must
    ''' have run first.
    ''' </summary>
    Private m_LineIndex As Integer
    Private m_outLineFlowSplitTableIndex As Integer
    Private m_outFCIndex As Integer
    ''' <summary>
    ''' Starts at -9999, meaning placeholder mode. UpdateParameters sets it to 0, after which
    ''' ParameterInfo builds parameters from the map configuration and never caches them.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Parameters used in initialization so that it does not have to be loaded each time
    ''' </summary>
    Private m_parametersInit As ESRI.ArcGIS.esriSystem.IArray
#Region "Class constants"
    ''' <summary>
    ''' Fixed GUID strings exposed as public constants of the class.
    ''' </summary>
    Public Const ClassId As String = "63f58d55-5a8a-4806-a7d4-fc71f2f48173"
    Public Const InterfaceId As String = "62b193e6-7e54-4b4f-94ad-009946d133c9"
    Public Const EventsId As String = "66024dfc-59bb-475b-bd19-b0b1c2f4270b"
#End Region


#Region "ESRI.ArcGIS.Geoprocessing.IGPFunction2 Members"


    Public ReadOnly Property Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "FindNextDownstreamLine"
        End Get
    End Property

    Public ReadOnly Property DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Find Next Downstream Line"
        End Get
    End Property

    ''' <summary>
    ''' On an exception the error is logged and the property returns Nothing. The Finally block
    ''' forces a garbage collection on every exit, including the early return of the cached array.
    ''' </summary>
    Public ReadOnly Property ParameterInfo As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' In configured mode the progress manager is taken from the current map when
                ' possible; otherwise a new one loads ArcHydroTools.xml and keeps the node name it
                ' returns.
                If (m_iInitTool = 0) Then
                    If (m_gpUtilities Is Nothing) Then m_gpUtilities = New GPUtilitiesClass
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If (m_apProgMgr Is Nothing) Then
                        m_apProgMgr = New ApProgworkMgr 'New Global ap Progresswork manager 
                        m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        ' The project name is only available when the manager came from the map; a
                        ' newly loaded manager leaves m_ahProjName as it was.
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' Placeholder mode reuses the first array it built, so repeated calls before
                    ' configuration return the same object.
                    If (Not m_parametersInit Is Nothing) Then
                        Return m_parametersInit
                    End If
                End If
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim paramIn As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim paramOut As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim ApLayer As ApLayer
                Dim layerTag As String
                If (m_iInitTool = 0) Then
                    'Set the ap Layer 
                    ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", layerTag, True)
                Else
                    ' Without configuration, a bare "Line" layer descriptor stands in so the input
                    ' parameter can still be created with the right layer type.
                    ApLayer = New ApLayer
                    ApLayer.TagName = "Line"
                    ApLayer.LayerType = ApLayer.ApLayerType.Line
                End If


                paramIn = ApConfigGP.GetGPParameterFromApLayer("", ApLayer, "Input_Line_Feature_Class", _
                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)

                [paramArray].Add(paramIn)
                m_LineIndex = 0
                ' The derived output passes the input feature class through as the tool's result.
                paramOut = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("Output_Line_Feature_Class", "Output Line Feature Class")

                [paramArray].Add(paramOut)
                m_outFCIndex = 1

                ' The flow split table is a derived output whose value is filled by
                ' UpdateParameters and Execute, not by the user.
                paramIn = New GPParameterClass
                paramIn.Name = "Output_Line_Flow_Split_Table"
                paramIn.DisplayName = "Output Line Flow Split Table"
                paramIn.DataType = New GPTableViewTypeClass
                paramIn.Value = New GPTableView
                paramIn.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                paramIn.Enabled = True
                paramIn.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                [paramArray].Add(paramIn)
                m_outLineFlowSplitTableIndex = 2
                ' Only placeholder arrays are cached; configured arrays depend on the current map
                ' and are rebuilt on each call.
                If (Not Me.m_iInitTool = 0) Then
                    m_parametersInit = [paramArray]
                End If
                Return [paramArray]
            Catch ex As System.Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' If validation throws, the exception is logged and returned as an error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Dim returnErrors As IGPMessages
        Try
            'Make a copy of the parameters
            If (m_parameters Is Nothing) Then m_parameters = Me.ParameterInfo
            ' If updateValues add the optional fields
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            ' The reference parameters are compared against the supplied values. After
            ' UpdateParameters has run they are the caller's own values, not the defaults.
            returnErrors = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            'Do additional checking here.
            UpdateMessages(paramvalues, envMgr, returnErrors) 'Takes care of GP env
            Return returnErrors
        Catch ex As System.Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function

    ''' <summary>
    ''' Stops with an error message, without raising, whenever the input or its fields cannot be
    ''' resolved. COM references to the feature class, table and workspace are released in Finally
    ''' on every exit path, including early returns.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Dim iErrors As IGPMessages
        Dim pFSTable As ITable
        Dim ipWS As IWorkspace
        Dim pApLayer As ApLayer
        Dim pFC As IFeatureClass
        Dim pError As Boolean
        Dim pParamLine As IGPParameter2
        Dim pApLayerIn As ApLayer
        Dim pGPValueLine As IGPValue
        Dim sLayerTag As String
        Dim pGPValueFlowSplit As IGPValue
        Dim pParamFlowSplit As IGPParameter2
        Try
            ' Checks the supplied values first; an error here marks the run as failed unless the
            ' line input can be repaired below.
            iErrors = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            If iErrors.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then pError = True
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr 'New Global ap Progresswork manager 
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

            End If
            ' The first message belongs to the line input at index 0. If it is in error, the input
            ' is replaced with the line layer named in the configuration, and validation runs
            ' again.
            If iErrors.GetMessage(0).IsError() Then
                'Line layer 
                pParamLine = paramvalues.Element(m_LineIndex)
                m_gpUtilities.UnpackGPValue(pParamLine)
                pApLayerIn = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", sLayerTag, True)
                pGPValueLine = ApConfigGP.GPValueFromApLayer(sLayerTag, pApLayerIn, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueLine, pParamLine)
                pError = True

            End If

            If pError Then
                iErrors = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reset so that only the result of the second validation decides whether
            ' to stop; a repaired input lets the run continue.
            pError = False
            If iErrors.GetMessage(0).IsError() Then
                message.AddError(2, "in_line_features not defined properly.")
                pError = True
            End If
            If pError Then
                Return
            End If
            pParamLine = paramvalues.Element(m_LineIndex)
            pGPValueLine = m_gpUtilities.UnpackGPValue(pParamLine)
            pParamFlowSplit = paramvalues.Element(m_outLineFlowSplitTableIndex)
            pGPValueFlowSplit = m_gpUtilities.UnpackGPValue(pParamFlowSplit)
            Dim pAHLayers As ApLayers
            Dim htGDBs As Hashtable
            Dim pFields As ApFields
            Dim pField As ApField

            Dim sError As String
            htGDBs = New Hashtable
            pAHLayers = New ApLayers

            ' Describes the layer the operation needs: HYDROID, FROMNODE and TONODE must exist,
            ' while NEXTDOWNID may be absent and is added later.
            pApLayerIn = pAHLayers.Create("Line", True)
            pFields = pApLayerIn.Fields
            pField = pFields.Create("HYDROID", ApField.ApFieldMustExist.Yes)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("FROMNODE", ApField.ApFieldMustExist.Yes)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TONODE", ApField.ApFieldMustExist.Yes)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.Optional)
            pFields.Add(pField, pField.TagName)

            pAHLayers.Add(pApLayerIn, pApLayerIn.TagName)

            ' Maps the "Line" tag to the user's input value so the lookup below resolves the
            ' descriptor against that dataset rather than a default layer.
            htGDBs.Add(pApLayerIn.TagName, pGPValueLine)

            pAHLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pAHLayers, htGDBs, sError)

            ' A non-empty error text from the lookup ends the run before any field index is read.
            If sError <> "" Then
                message.AddError(2, sError)
                Return
            End If

            pApLayer = pAHLayers.GetApLayerByTagName("Line")

            pFC = CType(pApLayer.pLayer, IFeatureLayer).FeatureClass
            Dim pField1 As ApField = pApLayer.Fields.GetApFieldByTagName("FROMNODE")
            ' FindField returns -1 for a missing name; the checks below treat that as missing for
            ' the three required fields.
            Dim iFromNode As Long = pFC.FindField(pField1.Name)
            Dim pField2 As ApField = pApLayer.Fields.GetApFieldByTagName("TONODE")
            Dim iToNode As Long = pFC.FindField(pField2.Name)
            Dim pField3 As ApField = pApLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim iHydroID As Long = pFC.FindField(pField3.Name)
            Dim pField4 As ApField = pApLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
            Dim iNextDownID As Long = pFC.FindField(pField4.Name)

            If iFromNode = -1 Then
                message.AddError(2, pField1.Name & " field missing")
                pError = True
            End If
            If iToNode = -1 Then
                message.AddError(2, pField2.Name & " field missing")
                pError = True
            End If
            If iHydroID = -1 Then
                message.AddError(2, pField3.Name & " field missing")
                pError = True
            End If

            ' All three required fields are reported before stopping, so the user sees every
            ' missing name in one run.
            If pError Then Return
            ' A missing NEXTDOWNID field is created instead of rejected; failure to add it stops
            ' the run with the returned error text.
            If iNextDownID = -1 Then
                If Not ApConfigGP.AddFieldGP(pApLayer, "NEXTDOWNID", sError) Then
                    message.AddError(2, sError)
                    Return
                End If
            End If

            ipWS = CType(pFC, IDataset).Workspace
            Dim pFSTableName As String
            pFSTableName = ""

            ' When the update returns False with an empty error text, no error is reported and
            ' execution still goes on to the flow split output step.
            If Not ApHydro.ArcHydroOp.UpdateNextDownID(pFC, pFSTable, pField1.Name, pField2.Name, pField4.Name, pField3.Name, -1, trackcancel, message, 1, True, sError, pFSTableName) Then
                If sError <> "" Then
                    message.AddError(2, sError)
                    Return
                End If

            End If
            ' Output handling happens only when pFSTable is set after the update; otherwise the
            ' flow split parameter keeps the value UpdateParameters gave it.
            If Not (pFSTable Is Nothing) Then
                ' The table is packed and shown only when the framework can add outputs and the
                ' geoprocessor setting allows it. The map entry is named after the feature class
                ' alias plus "_FS".
                If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap = True Then
                    pGPValueFlowSplit = m_gpUtilities.CreateParameterValue(pFSTableName, New GPTableViewType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pGPValueFlowSplit, pParamFlowSplit)
                    If m_geoProcessor.AddOutputsToMap Then
                        m_gpUtilities.AddToMap(pGPValueFlowSplit, pFC.AliasName & "_FS")
                    End If
                End If

                ' The parameter text is set to the table name whether or not the table was added
                ' to the map.
                pParamFlowSplit.Value.SetAsText(pFSTableName)


            End If
        Catch ex As System.Exception
            message.AddError(2, ex.ToString)

        Finally
            If Not pFC Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFC)
            pFC = Nothing

            If Not pFSTable Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFSTable)
            pFSTable = Nothing

            If Not ipWS Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ipWS)
            ipWS = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Looks up the tool's name object through the factory using the same string the Name property
    ''' returns.
    ''' </summary>
    Public ReadOnly Property FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factoryIn As IGPFunctionFactory = New AHGPFunctionFactory
            Return factoryIn.GetFunctionName("FindNextDownstreamLine")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing 'no renderer object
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
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID

        Get
            'Set to nothing to use the default dialog provided by the geoprocessing framework
            Return Nothing
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Any exception from the cast or call is written to the log rather than raised, so message
    ''' handling never fails validation.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim pMsg As IGPMessage = Messages

            pMsg.IsError()
        Catch ex As System.Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Called from Validate when values may change. It fills in defaults on first use, adds the
    ''' field description to the input, ties the output feature class to the input and derives the
    ''' flow split table path. Exceptions are logged and not raised.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Dim lineParamIn As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim gpValueIn As IGPValue
        Dim outLineFlow As IGPParameter3
        Dim pOutLineFlowGPValue As IGPValue
        Dim pApLayerIn As ApLayer
        Dim pApFieldIn As ApField
        Dim pApLayer As ApLayer
        Try
            ' A non-zero flag means parameters were built in placeholder mode. Switching to 0 and
            ' calling ParameterInfo rebuilds them from the map configuration.
            If (Me.m_iInitTool <> 0) Then
                'This means that the tool was opened through the search
                Me.m_iInitTool = 0 ' Set the initialization tool to 0
                m_parameters = Me.ParameterInfo
                If Not (m_parameters Is Nothing) Then
                    ' Copies default text into the supplied values by position and stops at the
                    ' first value that already has text. For example, if value 0 is empty and
                    ' value 1 is filled, only value 0 receives its default.
                    For i As Integer = 0 To m_parameters.Count - 1
                        outLineFlow = paramvalues.Element(i)
                        pOutLineFlowGPValue = m_gpUtilities.UnpackGPValue(outLineFlow)
                        If (pOutLineFlowGPValue.GetAsText() <> "") Then
                            Exit For
                        End If
                        lineParamIn = m_parameters.Element(i)
                        gpValueIn = m_gpUtilities.UnpackGPValue(lineParamIn)
                        pOutLineFlowGPValue.SetAsText(gpValueIn.GetAsText())
                        m_gpUtilities.PackGPValue(pOutLineFlowGPValue, outLineFlow)
                    Next
                End If
            End If
            ' From here on the live values become the reference for later InternalValidate calls
            ' in Validate and Execute.
            m_parameters = paramvalues
            Dim sError As String = ""
            lineParamIn = paramvalues.Element(m_LineIndex)
            gpValueIn = m_gpUtilities.UnpackGPValue(lineParamIn)
            ' With an input chosen, a descriptor holding the optional NEXTDOWNID field is merged
            ' with the configured line layer. UpdateGPParameterWithFields then adjusts the input
            ' parameter from the two descriptors.
            If Not gpValueIn.IsEmpty Then
                Dim pAHLayers As New ApLayers
                pApLayerIn = pAHLayers.Create("Line", True)
                Dim apLayerInFields As ApFields = pApLayerIn.Fields
                pApFieldIn = apLayerInFields.Create("NEXTDOWNID", ApField.ApFieldMustExist.Optional)
                apLayerInFields.Add(pApFieldIn, pApFieldIn.TagName)
                pAHLayers.Add(pApLayerIn, pApLayerIn.TagName)
                pApLayerIn = pAHLayers.GetApLayerByTagName("Line")
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayerIn.TagName, sError, True)
                ApConfigGP.UpdateGPParameterWithFields(lineParamIn, pApLayerIn, pApLayer)
            End If
            'output line feature class 
            Dim outLineParam As IGPParameter = paramvalues.Element(m_outFCIndex)

            ' Keeps the derived output feature class consistent with whatever input is now set.
            ApConfigGP.UpdateOutputDETableWithInput(lineParamIn, outLineParam)

            outLineFlow = paramvalues.Element(m_outLineFlowSplitTableIndex)
            pOutLineFlowGPValue = m_gpUtilities.UnpackGPValue(outLineFlow)
            If Not gpValueIn.IsEmpty Then

                Dim pFC As IFeatureClass

                Try
                    ' If the input cannot be decoded, the table text is cleared and pFC stays
                    ' Nothing, so the path step below is skipped.
                    m_gpUtilities.DecodeFeatureLayer(gpValueIn, pFC, Nothing)
                Catch
                    pOutLineFlowGPValue.SetAsText("")
                End Try
                If Not pFC Is Nothing Then

                    Dim ipWS As IWorkspace = CType(pFC, IDataset).Workspace
                    If Not ipWS Is Nothing Then
                        ' The table path is the workspace path, a backslash, the alias and "_FS".
                        ' For example, workspace W and alias Streams give W\Streams_FS, the same
                        ' name Execute uses for its map entry.
                        pOutLineFlowGPValue.SetAsText(ipWS.PathName & "\" & pFC.AliasName & "_FS")
                    Else
                        pOutLineFlowGPValue.SetAsText("")
                    End If
                End If

            Else
                ' An empty input clears the table path so no stale name remains from an earlier
                ' selection.
                pOutLineFlowGPValue.SetAsText("")
            End If

        Catch ex As System.Exception
            ApConfig.Write2Log(ex.ToString)
        End Try

    End Sub
End Class
