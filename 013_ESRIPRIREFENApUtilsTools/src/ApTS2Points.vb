' Runs a geoprocessing tool that writes a time-series value for one chosen variable and time onto
' point features, using a time-series table that has FEATUREID, VARID, TSTIME and TSVALUE fields.
' ParameterInfo builds five parameters in a fixed order, and the index fields record where each
' one sits for the other methods. UpdateParameters fills the variable drop list with the distinct
' VARID values, labelled from a VariableDefinition table when one is found, then fills the time
' drop list with that variable's TSTIME values in ascending order. Execute checks the inputs,
' resolves the point layer and table through ApLayers, calls SetTSValue2Points and sets the
' derived output to True or False. The m_iInitTool flag starts at -9999 so that ParameterInfo
' returns a cached list built from built-in defaults until the first UpdateParameters call
' switches it to 0, after which the parameters are built from the project configuration.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' Exposed to COM under fixed class, interface and event GUIDs, and used by the geoprocessing
''' framework through IGPFunction2.
''' </summary>
<ComClass("56F78025-0B65-4949-842E-BB264B936042", "5F693B78-CBC0-4127-8943-822CDC34B7CD", "5FCEE915-5D99-40D1-9F45-DBA28E8FF98B")> _
 Public Class ApTS2Points
    Implements IGPFunction2

    ''' <summary>
    ''' Created lazily in ParameterInfo, and only once m_iInitTool is 0; Execute, Validate and
    ''' UpdateParameters use it to unpack, pack and validate parameter values.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    Private m_environmentManager As IGPEnvironmentManager
    Private m_trackCancel As ITrackCancel
    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "UpdateTSValueonPoints_archydro.xml"
    Private m_helpContextID As Long = 60050003
    ''' <summary>
    ''' Holds the built parameter list at first, then is replaced by the live parameter values at
    ''' each UpdateParameters call, so later InternalValidate calls in Validate and Execute compare
    ''' against the most recent values.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Cache used only while m_iInitTool is not 0, so repeated ParameterInfo calls before
    ''' initialization return the same default list instead of building it again.
    ''' </summary>
    Private m_parametersInit As IArray
    Private m_geoProcessor As IGeoProcessor = New GeoProcessor

    Private m_apProgMgr As ApProgworkMgr
    Private m_ahProjName As String
    ''' <summary>
    ''' The config node name comes from LoadXml when no manager is found in the map; m_ahdName is
    ''' the full path of the loaded config file.
    ''' </summary>
    Private m_configNodeName As String, m_ahdName As String

    ''' <summary>
    ''' These positions must match the order in which ParameterInfo adds parameters (point features,
    ''' table, variable, time, output); Execute and UpdateParameters read paramvalues by these
    ''' indexes.
    ''' </summary>
    Private m_PointZIndex As Integer = 0
    Private m_TSTableIndex As Integer = 1
    Private m_TSVarIDIndex As Integer = 2
    Private m_TSTimeIndex As Integer = 3
    ''' <summary>
    ''' Declared as Object but only ever holds 4, the position of the derived boolean output
    ''' parameter.
    ''' </summary>
    Private m_OutputCompleteIndex As Object = 4
    ''' <summary>
    ''' -9999 means not yet initialized; UpdateParameters sets it to 0 on its first call, which
    ''' makes ParameterInfo look up layers from the project configuration instead of using
    ''' placeholders.
    ''' </summary>
    Private m_iInitTool As Integer = -9999

    ''' <summary>
    ''' The getter is empty, so it returns Nothing and no custom dialog is named.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            Return "Update TSValue on Points"
        End Get
    End Property

    ''' <summary>
    ''' Runs the tool: validates values, resolves the point layer and time-series table, writes the
    ''' values, then reports success through the output parameter and messages.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Dim loGPParameter As IGPParameter, loGPParameter1 As IGPParameter, loGPParameter2 As IGPParameter, loGPParameter3 As IGPParameter
        Dim loGPValue As IGPValue, loGPValue1 As IGPValue
        Dim loTSVarID As Integer, loTSTime As String, loTSTimeDate As DateTime
        Dim loAPLayers As ApLayers, loAPLayer As ApLayer, loAPField As ApField
        Dim loGPValueHTable As Hashtable
        Dim loErrStr As String

        Try
            ' Re-validates the incoming values against m_parameters; any error-level message stops
            ' the run before any data is touched.
            Dim errorSeverity As esriGPMessageSeverity = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity
            If errorSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                message.AddError(2, "Parameter validation failed.")
                Return
            End If

            ' Reuses the program manager attached to the current map; when none exists, a new
            ' manager loads ArcHydroTools.xml from the application path and its returned node name
            ' becomes the config node, while the project name stays as it was.
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            loGPParameter = paramvalues.Element(m_PointZIndex)
            loGPValue = m_gpUtilities.UnpackGPValue(loGPParameter)

            loGPParameter1 = paramvalues.Element(m_TSTableIndex)
            loGPValue1 = m_gpUtilities.UnpackGPValue(loGPParameter1)

            loGPParameter2 = paramvalues.Element(m_TSVarIDIndex)
            ' A variable value that does not parse as an integer becomes 0 rather than stopping
            ' the run; for example, text "12" gives 12 and "abc" gives 0.
            If Not Integer.TryParse(m_gpUtilities.UnpackGPValue(loGPParameter2).GetAsText, loTSVarID) Then
                loTSVarID = 0
            End If

            loGPParameter3 = paramvalues.Element(m_TSTimeIndex)
            loTSTime = m_gpUtilities.UnpackGPValue(loGPParameter3).GetAsText
            ' A time that does not parse is reported as an ordinary message, not an error, and the
            ' run ends without setting the output parameter.
            If Not Date.TryParse(loTSTime, loTSTimeDate) Then
                message.AddMessage("Incorrect DateTime: " & loTSTime)
                Return
            End If

            ' Builds a request list of layer tags, paired through the hashtable with the user's GP
            ' values, so GetApLayersByGPValueCollection can resolve each tag to the actual layer
            ' or table.
            loGPValueHTable = New Hashtable
            loAPLayers = New ApLayers

            loAPLayer = loAPLayers.Create("Point", True)
            With loAPLayer.Fields
                ' The point layer is declared with two nullable fields, TSVALUE as double and
                ' TSDESC as a string of length 20, so the resolver can check or prepare them on
                ' the target.
                loAPField = .Create("TSVALUE", ApField.ApFieldMustExist.apFieldNullable, esriFieldType.esriFieldTypeDouble)
                .Add(loAPField, loAPField.TagName)
                loAPField = .Create("TSDESC", ApField.ApFieldMustExist.apFieldNullable, esriFieldType.esriFieldTypeString, "TSDESC", "TSDESC", 20)
                .Add(loAPField, loAPField.TagName)
            End With
            loAPLayers.Add(loAPLayer, loAPLayer.TagName)
            loGPValueHTable.Add(loAPLayer.TagName, loGPValue)

            loAPLayer = loAPLayers.Create("TSTABLE", True)
            loAPLayers.Add(loAPLayer, loAPLayer.TagName)
            loGPValueHTable.Add(loAPLayer.TagName, loGPValue1)

            loErrStr = ""
            ' Replaces the request list with the resolved layers; any non-empty error text means a
            ' layer could not be resolved and the run stops with that text as the error.
            loAPLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, loAPLayers, loGPValueHTable, loErrStr, Nothing, "", False)
            If loErrStr <> "" Then
                message.AddError(2, loErrStr)
                Return
            End If
            loAPLayer = loAPLayers.GetApLayerByTagName("Point")
            Dim loPointFtLayer As IFeatureLayer = loAPLayer.pLayer

            loAPLayer = loAPLayers.GetApLayerByTagName("TSTABLE")
            Dim loTSTableName As String = loAPLayer.Name
            Dim loTSTable As ITable = loAPLayer.pTable

            loErrStr = ""
            ' Passes "TSValue" and "TSDESC" as the target field names; the error text is cleared
            ' first so only errors from this call decide the outcome below.
            SetTSValue2Points(loPointFtLayer.FeatureClass, loTSTable, loTSVarID, loTSTimeDate, loErrStr, "TSValue", "TSDESC")
            ' The derived output at index 4 is set to "False" on failure and "True" on success so
            ' chained tools can test whether the update finished.
            loGPParameter = paramvalues.Element(m_OutputCompleteIndex)
            If loErrStr <> "" Then
                loGPParameter.Value.SetAsText("False")
                message.AddError(2, loErrStr)
            Else
                loGPParameter.Value.SetAsText("True")
                ' For example, table "TS", layer "Gauges", VarID 3 and a time of midnight on a
                ' date give a line naming those values with the field list TSVALUE, TSDESC,
                ' TSTIME.
                message.AddMessage("Updating Completed: " & loTSTableName & "->" & loPointFtLayer.Name & "(TSVALUE, TSDESC,TSTIME) with [VarID=" & loTSVarID & " TSTime=" & loTSTimeDate & "]")
            End If

        Catch ex As Exception
            ' Any unexpected exception is logged as a full error with stack text, and the output
            ' parameter is left unchanged.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the tool factory for the registered name "UpdateTSValueonPoints"; a failure shows a
    ''' message box and returns Nothing.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            Dim loFactory As IGPFunctionFactory = New ApGPFunctionFactory
            Dim loName As IName = Nothing 'Current name
            Try
                loName = loFactory.GetFunctionName("UpdateTSValueonPoints") 'FullName
            Catch ex As Exception
                loName = Nothing
                MsgBox("UpdateTSValueonPoints FullName: " & ex.ToString)
            End Try

            Return loName
        End Get
    End Property

    ''' <summary>
    ''' Has no body, so it returns Nothing and no parameter gets a custom renderer.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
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

    ''' <summary>
    ''' Always reports the tool as licensed.
    ''' </summary>
    Public Function IsLicensed() As Boolean
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return "UpdateTSValueonPoints"
        End Get
    End Property

    ''' <summary>
    ''' Builds the five parameters in index order; before initialization it returns the cached
    ''' default list when present, and after initialization it resolves layer names and descriptions
    ''' from the project configuration.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Dim loDesc As String
            Dim loParameters As IArray = New ESRI.ArcGIS.esriSystem.Array
            Dim loGPParameterEdit As IGPParameterEdit
            Dim loGPParameterEdit2 As IGPParameterEdit3 = New GPParameter
            Dim loGPParameterEdit3 As IGPParameterEdit3 = New GPParameter
            Try
                ' Only the initialized path creates GPUtilities and locates or loads the program
                ' manager, so configuration lookups never run during the early default build.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilities
                    End If

                    m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If
                End If

                ' GetApLayer is tried only after initialization; before it, or when lookup finds
                ' nothing, a placeholder layer named "Point" with point geometry is used instead.
                Dim loAPLayer As ApLayer = Nothing
                If m_iInitTool = 0 Then
                    loAPLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", loDesc, True, ApLayer.ApLayerType.apPoint, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNo, ApLayer.ApHas.apHasNo, Nothing)
                End If
                If loAPLayer Is Nothing Then
                    loAPLayer = New ApLayer
                    loAPLayer.Name = "Point"
                    loAPLayer.LayerType = ApLayer.ApLayerType.apPoint
                    loAPLayer.ShapeType = esriGeometryType.esriGeometryPoint
                End If
                ' When the description is the same as the tag, it is replaced with the plain label
                ' "Point" for display.
                If loAPLayer.TagName = loAPLayer.Desc Then
                    loAPLayer.Desc = "Point"
                End If
                ' The point input is required, direction input, and gets the parameter name
                ' in_point_features.
                loGPParameterEdit2 = GetGPParameterFromApLayer("", loAPLayer, "in_point_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                loParameters.Add(loGPParameterEdit2)
                m_PointZIndex = 0

                loAPLayer = Nothing
                If m_iInitTool = 0 Then
                    loAPLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", loDesc, True, ApLayer.ApLayerType.apTSTable, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNo, ApLayer.ApHas.apHasNo, Nothing)
                End If
                ' The table fallback uses the plain table type, while the configured lookup asks
                ' for the time-series table type.
                If loAPLayer Is Nothing Then
                    loAPLayer = New ApLayer
                    loAPLayer.Name = "TSTABLE"
                    loAPLayer.LayerType = ApLayer.ApLayerType.apTable
                End If
                loGPParameterEdit2 = GetGPParameterFromApLayer("", loAPLayer, "in_table_ts", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                loParameters.Add(loGPParameterEdit2)
                m_TSTableIndex = 1

                'var -- string domain
                loGPParameterEdit = GetGPParameterStringDomain(ReturnStringDomain(), "", "VARID", "Variable", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                loParameters.Add(loGPParameterEdit)
                loGPParameterEdit = GetGPParameterStringDomain(ReturnStringDomain(), "TSTime", "TSTime", "TSTime", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                loParameters.Add(loGPParameterEdit)

                ' A derived boolean output starting at False, which Execute sets after each run.
                loGPParameterEdit3 = GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                loParameters.Add(loGPParameterEdit3)
                m_OutputCompleteIndex = 4

                ' Only the default build is cached; lists built after initialization are returned
                ' fresh on each call.
                If m_iInitTool <> 0 Then m_parametersInit = loParameters
            Catch ex As Exception
                ' On failure the error is logged and Nothing is returned instead of a partial
                ' list.
                Write2Log("ParameterInfo " & ex.ToString, False, -1, True, "", Nothing)
                loParameters = Nothing
            Finally
                ' Forces a collection after each build, whether it succeeded or not, so COM
                ' objects from the lookups are finalized before returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

            Return loParameters
        End Get
    End Property

    ''' <summary>
    ''' Makes sure parameters exist, lets UpdateParameters refresh drop lists when values may
    ''' change, then runs the framework's internal validation and returns its messages.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Dim re As IGPMessages
        Try
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            If updateValues Then
                Me.UpdateParameters(paramvalues, envMgr)
            End If
            re = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            ' UpdateMessages has no body, so it adds nothing to the validation messages.
            Me.UpdateMessages(paramvalues, envMgr, re)
        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' Internal validation may not have produced a message set before the exception, so a
            ' new one is created to carry the error.
            If re Is Nothing Then re = New GPMessagesClass
            re.AddError(2, ex.Message)
        End Try

        Return re
    End Function

#Region "IGPFunction2 Members"

    ''' <summary>
    ''' The members in this region implement IGPFunction2 by forwarding each call to the public
    ''' member of the same name.
    ''' </summary>
    Public Sub Execute1(paramvalues As ESRI.ArcGIS.esriSystem.IArray, TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Execute(paramvalues, TrackCancel, envMgr, message)
    End Sub

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return DisplayName
        End Get
    End Property

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Return FullName
        End Get
    End Property

    Public Function GetRenderer1(pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return GetRenderer(pParam)
    End Function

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

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property

    Public Sub UpdateMessages(paramvalues As ESRI.ArcGIS.esriSystem.IArray, pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

    End Sub

    ''' <summary>
    ''' Refreshes the parameters: the first call fills empty leading values with defaults, a changed
    ''' table rebuilds the variable list, and a changed variable rebuilds the time list.
    ''' </summary>
    Public Sub UpdateParameters(paramvalues As ESRI.ArcGIS.esriSystem.IArray, pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Dim loGPParameter As IGPParameter, loGPValue As IGPValue
        Dim loGPParameter1 As IGPParameter, loGPValue1 As IGPValue
        Dim loGPParameter2 As IGPParameter, loGPValue2 As IGPValue
        Dim loQueryFilter As IQueryFilter
        Dim loCodedValueDomain As IGPCodedValueDomain

        Dim loTSTimeIdx As Integer = -1
        Dim loTSValueIdx As Integer = -1
        Dim loVarIDIdx As Integer = -1

        Dim loTable As ITable
        Dim loVarID As Integer

        Dim loCursor As ICursor = Nothing, loRow As IRow
        Dim loTSTimeStr As String
        Dim loStr As String
        Dim loGPParameter3 As IGPParameter3
        Dim loGPValue3 As IGPValue

        Try
            ' Runs once: switching the flag before calling ParameterInfo makes it build from the
            ' configuration and create m_gpUtilities, which the loop below needs.
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                'Initialize parameter list
                m_parameters = Me.ParameterInfo
                If Not m_parameters Is Nothing Then
                    ' Copies defaults into parameters in order until the first one that already
                    ' has text; for example, if only the table is filled, only the point parameter
                    ' gets its default.
                    For liIndex01 As Integer = 0 To m_parameters.Count - 1
                        loGPParameter3 = paramvalues.Element(liIndex01)
                        loGPValue3 = m_gpUtilities.UnpackGPValue(loGPParameter3)
                        If loGPValue3.GetAsText <> "" Then
                            Exit For
                        Else
                            loGPParameter1 = m_parameters.Element(liIndex01)
                            loGPValue1 = m_gpUtilities.UnpackGPValue(loGPParameter1)
                            loGPValue3.SetAsText(loGPValue1.GetAsText)
                            m_gpUtilities.PackGPValue(loGPValue3, loGPParameter3)
                        End If
                    Next
                End If
            End If

            ' From here on m_parameters points at the live values, which Validate passes to
            ' InternalValidate.
            m_parameters = paramvalues

            loGPParameter = paramvalues.Element(m_TSTableIndex)
            loGPValue = m_gpUtilities.UnpackGPValue(loGPParameter)

            loGPParameter1 = paramvalues.Element(m_TSVarIDIndex)
            loGPValue1 = m_gpUtilities.UnpackGPValue(loGPParameter1)

            loGPParameter2 = paramvalues.Element(m_TSTimeIndex)
            loGPValue2 = m_gpUtilities.UnpackGPValue(loGPParameter2)

            ' A table value that has not been validated means it was just set or changed, so the
            ' variable list is rebuilt from it.
            If Not loGPParameter.HasBeenValidated Then
                Dim loVarNameIDIdx As Integer = -1
                Dim loHydroIDIdx As Integer = -1
                'Variable ID drop list
                loCodedValueDomain = New GPCodedValueDomain
                Try
                    m_gpUtilities.DecodeTableView(loGPValue, loTable, Nothing)
                    If Not loTable Is Nothing Then
                        loTSTimeIdx = loTable.Fields.FindField("TSTIME")
                        loTSValueIdx = loTable.Fields.FindField("TSVALUE")
                        loVarIDIdx = loTable.Fields.FindField("VARID")

                        ' Leaves the method completely, skipping the variable and time refreshes,
                        ' unless the table has all four of FEATUREID, VARID, TSTIME and TSVALUE;
                        ' the Finally block still runs.
                        If loTable.Fields.FindField("FEATUREID") < 0 OrElse loVarIDIdx < 0 OrElse loTSTimeIdx < 0 OrElse loTSValueIdx < 0 Then Return

                        loCodedValueDomain = New GPCodedValueDomain
                        Dim loVariableIDList As New List(Of Integer)

                        ' Scans every row to collect distinct VARID values in the order they are
                        ' first seen; rows whose value cannot convert to an integer are skipped.
                        loCursor = loTable.Search(Nothing, False)
                        loRow = loCursor.NextRow
                        While Not loRow Is Nothing
                            Try
                                loVarID = CInt(loRow.Value(loVarIDIdx))

                                If Not loVariableIDList.Contains(loVarID) Then
                                    loVariableIDList.Add(loVarID)
                                End If
                            Catch ex As Exception
                            End Try
                            loRow = loCursor.NextRow
                        End While
                        ' The cursor is released before the workspace is opened for the definition
                        ' table, and the forced collection finalizes the row objects it returned.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(loCursor)
                        loCursor = Nothing
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        If loVariableIDList.Count > 0 Then
                            Dim loTableVariable As ITable
                            Dim loWS As IFeatureWorkspace = CType(CType(loTable, IDataset).Workspace, IFeatureWorkspace)
                            Try
                                ' The definition table is looked for in the same workspace as the
                                ' time-series table; if it cannot be opened, the plain ID list is
                                ' used instead.
                                loTableVariable = loWS.OpenTable("VariableDefinition")
                            Catch ex As Exception
                                loTableVariable = Nothing
                            End Try
                            Dim loVarName As String, lbFoundVarName As Boolean = False
                            If Not loTableVariable Is Nothing Then
                                loVarNameIDIdx = loTableVariable.FindField("VARNAME")
                                loHydroIDIdx = loTableVariable.FindField("HYDROID")
                                If loVarNameIDIdx >= 0 AndAlso loHydroIDIdx >= 0 Then
                                    loQueryFilter = New QueryFilter
                                    For Each loVID As Integer In loVariableIDList
                                        Try
                                            ' Looks up each ID by HYDROID; for ID 3 with VARNAME
                                            ' "Flow" the code is 3 and the label is "3-Flow", and
                                            ' an empty name gives label "3".
                                            loQueryFilter.WhereClause = "HYDROID=" & loVID
                                            loCursor = loTableVariable.Search(loQueryFilter, False)
                                            loRow = loCursor.NextRow
                                            If Not loRow Is Nothing Then
                                                loVarName = "" & loRow.Value(loVarNameIDIdx)
                                                If loVarName <> "" Then
                                                    loCodedValueDomain.AddStringCode(loVID, loVID & "-" & loVarName)
                                                Else
                                                    loCodedValueDomain.AddStringCode(loVID, loVID)
                                                End If
                                                ' Once any ID matches, the plain-ID fallback below
                                                ' is skipped, so IDs with no row in the definition
                                                ' table do not appear in the list.
                                                lbFoundVarName = True
                                            End If
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(loCursor)
                                            loCursor = Nothing
                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If
                            End If

                            If Not lbFoundVarName Then
                                For Each loVID As Integer In loVariableIDList
                                    loCodedValueDomain.AddStringCode(loVID, loVID)
                                Next
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Write2Log("UpdateParameters " & ex.ToString, False, -1, True, "", Nothing)
                End Try
                ' When any variable was found, the list becomes the VARID domain, the first code
                ' is selected, and VARID is marked unvalidated so the time list below is rebuilt
                ' for it.
                If loCodedValueDomain.CodeCount > 0 Then
                    Dim loGPParameterEdit3 As IGPParameterEdit3 = loGPParameter1
                    loGPParameterEdit3.Domain = loCodedValueDomain
                    loGPValue1.SetAsText(loCodedValueDomain.Value(0).GetAsText)
                    m_gpUtilities.PackGPValue(loGPValue1, loGPParameter1)
                    loGPParameterEdit3.HasBeenValidated = False
                End If
            End If

            ' Runs when the variable changed, either by the user or by the rebuild above; the
            ' table is decoded again because the earlier block may have been skipped.
            If Not loGPParameter1.HasBeenValidated Then
                Try
                    m_gpUtilities.DecodeTableView(loGPValue, loTable, Nothing)
                    If Not loTable Is Nothing Then
                        loTSTimeIdx = loTable.Fields.FindField("TSTIME")
                        loTSValueIdx = loTable.Fields.FindField("TSVALUE")
                        loVarIDIdx = loTable.Fields.FindField("VARID")
                        If loTable.Fields.FindField("FEATUREID") < 0 OrElse loVarIDIdx < 0 OrElse loTSTimeIdx < 0 OrElse loTSValueIdx < 0 Then Return
                        loCodedValueDomain = New GPCodedValueDomain
                        Dim loTSTimeList As New List(Of String)
                        loQueryFilter = New QueryFilter
                        ' A VARID text that is not an integer raises here and is caught and logged
                        ' below, leaving the time list unchanged.
                        loVarID = CInt(loGPValue1.GetAsText)
                        loQueryFilter.WhereClause = "VARID=" & loVarID

                        ' Sorts the rows for this variable by TSTIME ascending, so the first code
                        ' added is the earliest time.
                        Dim loSort As New TableSortClass
                        loSort.Fields = "TSTIME"
                        loSort.Ascending("TSTIME") = True
                        loSort.QueryFilter = loQueryFilter

                        loSort.Table = loTable
                        loSort.Sort(Nothing)
                        loCursor = loSort.Rows

                        loRow = loCursor.NextRow
                        While Not loRow Is Nothing
                            Try
                                ' Times are compared as text, so two values only merge when their
                                ' text matches exactly.
                                loTSTimeStr = CStr(loRow.Value(loTSTimeIdx))
                                If Not loTSTimeList.Contains(loTSTimeStr) Then
                                    loTSTimeList.Add(loTSTimeStr)
                                    loCodedValueDomain.AddStringCode(loTSTimeStr, loTSTimeStr)
                                End If
                            Catch ex As Exception
                            End Try
                            loRow = loCursor.NextRow
                        End While
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(loCursor)
                        loCursor = Nothing

                        loStr = loGPValue2.GetAsText
                        If loCodedValueDomain.CodeCount > 0 Then
                            Dim loGPParameterEdit3 As IGPParameterEdit3 = loGPParameter2
                            loGPParameterEdit3.Domain = loCodedValueDomain
                            ' Only the placeholder "TSTime" is replaced by the earliest time; a
                            ' time the user already chose is kept even if the new list does not
                            ' contain it.
                            If loStr = "TSTime" Then
                                loGPValue2.SetAsText(loCodedValueDomain.Value(0).GetAsText)
                                m_gpUtilities.PackGPValue(loGPValue2, loGPParameter2)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Write2Log("UpdateParameters -485" & ex.ToString, False, -1, True, "", Nothing)
                End Try
            End If
            ' Re-packs the time text unchanged when the time parameter was edited, storing it back
            ' into the parameter.
            If Not loGPParameter2.HasBeenValidated Then
                loStr = loGPValue2.GetAsText

                loGPValue2.SetAsText(loStr)
                m_gpUtilities.PackGPValue(loGPValue2, loGPParameter2)
            End If

        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
        Finally
            ' Releases a cursor left open by an early Return or an exception in either scan.
            If Not loCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(loCursor)
                loCursor = Nothing
            End If
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Framework entry point for validation, forwarding to Validate.
    ''' </summary>
    Public Function Validate1(paramvalues As ESRI.ArcGIS.esriSystem.IArray, updateValues As Boolean, envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region
End Class
