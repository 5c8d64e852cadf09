' Stamps HYDROID values onto the rows of a table or feature class as a geoprocessing tool.
' ParameterInfo describes three parameters: the input table view, an optional overwrite flag and a
' derived output. Validate and UpdateParameters run while the dialog is being filled, and they add
' a HYDROID field to the output schema. Execute adds the field if it is absent, asks ApUIDGen for
' a block of new IDs and writes them row by row inside an edit session. The methods share
' m_parameters, m_gpUtilities, m_apProgMgr and m_iInitTool, and each creates the utilities object
' lazily, so any entry point can run first.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Public Class AHAssignHydroID
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
#Region "Class Constants"
    Public Const ClassId As String = "d9630949-dea3-4cbc-af33-2ac1bf290dec"
    Public Const InterfaceId As String = "585642ff-4d42-4a6f-bd6f-dac2a42a2199"
    Public Const EventsId As String = "5c8332e0-49d7-4dd4-92a0-2013fc8399d2"
#End Region

#Region "Class Members"
    Private m_metaDataFile As String = "AssignHydroID_archydro.xml"
    Private m_helpContextID As Long = 60020101
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_apProgMgr As ApProgworkMgr
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_geoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Private m_configNodeName As String
    ''' <summary>
    ''' Parameter positions are recorded by ParameterInfo while it builds the array, and Execute and
    ''' UpdateParameters read elements through them, so they must follow the order of the Add calls.
    ''' </summary>
    Private m_intableIndex As Integer
    Private m_overwriteIndex As Integer
    Private m_outtableIndex As Integer
    ''' <summary>
    ''' Sentinel for "not yet initialised". While it is nonzero, ParameterInfo caches its array.
    ''' UpdateParameters sets it to 0 on its first call, after which ParameterInfo rereads the
    ''' configuration and builds a fresh array on every call.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Parameter array cached by ParameterInfo before initialisation, returned as is on later
    ''' calls.
    ''' </summary>
    Private m_parametersInit As ESRI.ArcGIS.esriSystem.IArray

#End Region

    Public Sub New()
    End Sub

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "AssignHydroID"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Assign HydroID"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Try
                ' Resolves the tool's name object through the toolbox factory using the same
                ' string that Name returns; any failure yields Nothing instead of an exception.
                Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
                Return CType(factory.GetFunctionName("AssignHydroID"), IName)
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The dialog used by ArcCatalog to gather parameters. We do not supply a dialog.
    ''' </summary>
    ''' <value> </value>
    ''' <remarks></remarks>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Used to assign a custom renderer to the output symbol
    ''' </summary>
    ''' <param name="gpParam"></param>
    ''' <returns></returns>
    Public Function GetRenderer(ByVal gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' Leaves compile in that enables us to build our own COM help file. Not required.
    ''' </summary>
    ''' <value> </value>
    ''' <remarks></remarks>
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ''' <summary>
    ''' The arguments for this property are the base file name of a .chm or .html file
    ''' </summary>
    ''' <value> </value>
    ''' <remarks></remarks>
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' The function will be licensed.
    ''' </summary>
    ''' <returns></returns>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Initialised path: make sure the utilities object exists, since UpdateParameters
                ' uses it straight after calling this getter.
                If m_iInitTool = 0 Then 'scr
                    If (m_gpUtilities Is Nothing) Then
                        m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                    End If
                    ' Looks for the Arc Hydro program manager of the current map. If none is
                    ' found, a new manager loads ArcHydroTools.xml from the application path, and
                    ' the node name it returns is kept for the next lookup.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        '*important enable load xml when no project exists
                        m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        ' A manager was found, so the project name is taken from the current map
                        ' element.
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    ' Before initialisation, the first array built is reused, so repeated calls
                    ' return the same parameter objects.
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If
                End If 'scr

                Dim parameterArray As IArray = New ArrayClass
                Dim param As IGPParameterEdit3

                'input data layers, with layers from maps
                param = New GPParameterClass
                param.Name = "Input_Feature_Class_or_Table"
                param.DisplayName = "Input Feature Class or Table"
                param.DataType = New GPTableViewTypeClass
                param.Value = New GPTableViewClass
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                param.Enabled = True
                param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                parameterArray.Add(param)
                m_intableIndex = 0

                ' Optional boolean parameter with a default of False, shown with the OVERWRITE_YES
                ' and OVERWRITE_NO keywords.
                param = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("OVERWRITE_YES", "OVERWRITE_NO"), False, "Overwrite_HydroID", "Overwrite HydroID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parameterArray.Add(param)
                m_overwriteIndex = 1

                'output features
                param = New GPParameterClass
                param.Name = "Output_Feature_Class_or_Table"
                param.DisplayName = "Output Feature Class or Table"
                param.DataType = New GPTableViewTypeClass
                param.Value = New GPTableViewClass
                param.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                param.Enabled = True
                ' Derived output: the user never sets it. UpdateParameters copies the input's
                ' schema, with HYDROID added, into it.
                param.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                parameterArray.Add(param)
                m_outtableIndex = 2
                ' Only the pre-initialisation array is cached; once m_iInitTool is 0, each call
                ' returns a new array.
                If m_iInitTool <> 0 Then
                    m_parametersInit = parameterArray
                End If
                Return parameterArray

            Catch e As Exception
                ' On an exception the error is only logged, and the getter falls through to return
                ' Nothing.
                ApConfig.Write2Log(e.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a garbage collection and runs pending finalizers on every call, including
                ' the cached early return, so released COM wrappers are finalized promptly.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Dim errorMessages As IGPMessages = Nothing
        Try
            ' Parameter definitions are fetched lazily. After UpdateParameters has run,
            ' m_parameters holds the caller's current values instead of the definitions.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            If m_gpUtilities Is Nothing Then
                m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            End If
            ' The framework's own checks (required values, types, derived outputs) run against
            ' m_parameters and produce the message list that UpdateMessages then receives.
            errorMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, errorMessages)
        Catch e As Exception
            ApConfig.Write2Log(e.ToString, False, -1, True, "", Nothing)
            ' Any exception becomes a severity-2 (error) message, so the dialog shows the failure
            ' instead of crashing. A messages object is created if validation never produced one.
            If errorMessages Is Nothing Then errorMessages = New GPMessagesClass
            errorMessages.AddError(2, e.Message)
        End Try

        Return errorMessages
    End Function

    ''' <summary>
    ''' Execute the function given the array of the parameters.
    ''' </summary>
    ''' <param name="paramvalues"></param>
    ''' <param name="trackcancel"></param>
    ''' <param name="envMgr"></param>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim inTable As ITable
        Dim cursor As ICursor = Nothing
        Dim newRow As IRow = Nothing
        Dim uidGen As ApUIDGen
        Dim queryFilter As IQueryFilter = Nothing
        Dim param As IGPParameter
        Dim paramValue As IGPValue
        Dim selset As ISelectionSet2
        Dim updateFilter As IQueryFilter
        Dim workSpace As IWorkspace = Nothing
        Dim errorMessages As IGPMessage

        Dim numRows As Long
        Dim hidIndex As Long

        Try
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            If m_gpUtilities Is Nothing Then
                m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            End If
            ' Execute revalidates without updating values and stops before touching data if any
            ' error is found, passing the messages on to the caller.
            errorMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            If (errorMessages.IsError = True) Then
                If message IsNot Nothing Then
                    message.Add(errorMessages)
                End If
                Exit Sub
            End If


            ' Same manager lookup and fallback as in ParameterInfo. It is repeated here because
            ' Execute can run in a fresh instance where ParameterInfo never took the initialised
            ' path.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            If message IsNot Nothing Then
                message.AddMessage("Reading Input Parameters...")
            End If

            param = paramvalues.Element(m_intableIndex)
            paramValue = m_gpUtilities.UnpackGPValue(param)

            ' Splits the table view into the underlying table and the view's own query filter. The
            ' filter is used below to limit which rows are selected.
            m_gpUtilities.DecodeTableView(paramValue, inTable, queryFilter)

            hidIndex = inTable.FindField("HYDROID")

            ' Field missing: it is added with the AddField_management tool using the view's text
            ' path, name HYDROID, type LONG, empty precision, scale, length and alias, and
            ' NULLABLE. The remaining arguments are left empty.
            If hidIndex < 0 Then
                Dim args As IVariantArray = New VarArrayClass
                args.Add(paramValue.GetAsText())
                args.Add("HYDROID")
                args.Add("LONG")
                args.Add("")
                args.Add("")
                args.Add("")
                args.Add("")
                args.Add("NULLABLE")
                args.Add("")
                args.Add("")

                Dim addFieldResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult = _
                New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass().Execute( _
                "AddField_management", args, Nothing)
                'check any error or warning messages
                If addFieldResult.MaxSeverity >= 2 Then
                    Dim gpMessages As String = ApConfigGP.ReturnGPMessages(addFieldResult)
                    message.AddError(2, gpMessages)
                    Exit Sub
                End If
            End If

            ' Looked up again because the index is -1 whenever the field was only just added.
            hidIndex = inTable.FindField("HYDROID")

            ' Element 1 is the overwrite flag (the same position as m_overwriteIndex). Overwrite
            ' is on only when its text is exactly "true"; a missing value or any other text leaves
            ' it off.
            param = paramvalues.Element(1)
            paramValue = m_gpUtilities.UnpackGPValue(param)
            Dim overWriteHID As Boolean = False

            If paramValue Is Nothing = False Then
                If paramValue.GetAsText = "true" Then
                    overWriteHID = True
                End If
            End If

            If uidGen Is Nothing Then
                uidGen = New ApUIDGen
            End If

            Dim inDataset As IDataset = inTable
            ' Makes sure the unique-ID key tables exist in the input's workspace, with their names
            ' read from resource strings. ApUIDGen uses these tables to hand out HYDROID values.
            m_apProgMgr.CreateUniqueIdTables(inDataset.Workspace, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.UNIQUEIDKEYSTABLE), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.UNIQUEIDTABLE), "LAYERKEY", "HYDROID", "LAYERNAME", "")

            'filter update query
            updateFilter = New QueryFilter
            ' Without overwrite, only rows whose HYDROID is null are candidates. With overwrite,
            ' the filter has no where clause, so every row in the view is renumbered.
            If overWriteHID = False Then
                updateFilter.WhereClause = "HYDROID IS NULL"
            End If

            ' Only the HYDROID field is fetched through the update cursor, which is all the loop
            ' writes.
            updateFilter.SubFields = "HYDROID"

            ' Edits happen inside an edit session. Every exit path below closes it: passing True
            ' on failure, cancel or no rows, and False after a full run.
            m_gpUtilities.SetupEditSession(inTable)

            workSpace = inDataset.Workspace

            ' The view's own filter is applied first. If it yields rows, they are narrowed by
            ' updateFilter and updated through the selection. Otherwise the empty selection
            ' yields no rows to update.
            selset = inTable.Select(queryFilter, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, workSpace)
            If selset.Count > 0 Then
                selset = selset.Select(updateFilter, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, workSpace)
                selset.Refresh()
                selset.Update(updateFilter, False, cursor)
                ' numRows is the number of rows that will receive IDs, and it sets how many IDs
                ' are requested. For example, a view of 10 rows, 3 of them null, without overwrite
                ' gives 3.
                numRows = selset.Count
            Else
                selset.Update(updateFilter, False, cursor)
                numRows = selset.Count
            End If

            ' Nothing to number: warn, close the edit session the same way as on failure, and stop
            ' before asking for IDs.
            If numRows = 0 Then
                message.AddWarning("No records found for HydroID assignment.")
                m_gpUtilities.CleanupEditSession(True)
                Exit Sub
            End If

            Dim newLids() As Double

            'Get unique ids
            If uidGen IsNot Nothing Then
                ' Requests numRows consecutive IDs for this dataset, keyed by its name. newLids is
                ' filled by reference with one ID per row.
                uidGen.GetUniqueIDs(inDataset.Name, inTable, numRows, newLids, "HYDROID", "", "")
            End If

            Dim firstHID As Long
            Dim lastHID As Long
            ' The first and last IDs are kept only for the summary message. For example, IDs 101,
            ' 102 and 103 are reported as "ranged from 101 to 103".
            firstHID = newLids(0)
            lastHID = newLids(numRows - 1)

            newRow = cursor.NextRow

            'for each record, set HydroID
            message.AddMessage("Assigning HydroID...")
            Dim ldNewIDIndex As Long
            ldNewIDIndex = 0


            ' Walks the update cursor, which returns only the rows matched by updateFilter, in
            ' cursor order.
            While Not newRow Is Nothing
                If Not trackcancel Is Nothing Then
                    ' Cancelling aborts the edit session before leaving the loop.
                    ' Finally still releases the cursor and filters.
                    If trackcancel.Continue = False Then
                        m_gpUtilities.CleanupEditSession(True)
                        Exit Sub
                    End If
                End If
                ' A null HYDROID is always filled. A non-null value is replaced only when
                ' overwrite is on, which is also the only case in which such rows reach the
                ' cursor.
                If IsDBNull(newRow.Value(hidIndex)) Then
                    newRow.Value(hidIndex) = newLids(ldNewIDIndex)
                    cursor.UpdateRow(newRow)
                Else
                    If overWriteHID Then
                        newRow.Value(hidIndex) = newLids(ldNewIDIndex)
                        cursor.UpdateRow(newRow)
                    End If
                End If
                ' The ID index advances on every row, so row k of the cursor takes newLids(k).
                ' Because every row returned is written, the count of IDs matches the count of
                ' rows.
                ldNewIDIndex = ldNewIDIndex + 1
                newRow = cursor.NextRow
            End While



            If message IsNot Nothing Then
                message.AddMessage("The HYDROIDs ranged from " & firstHID & " to " & lastHID & ".")
            End If

            ' Normal completion: the edit session is closed with False, unlike the other exit
            ' paths.
            m_gpUtilities.CleanupEditSession(False)


        Catch e As Exception
            ' Any failure closes the edit session as on cancel and reports the full exception text
            ' as an error.
            m_gpUtilities.CleanupEditSession(True)
            message.AddError(2, e.ToString())
        Finally
            ' COM references taken during Execute are released whether the run succeeded, was
            ' cancelled or failed.
            If Not cursor Is Nothing Then
                Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If
            If Not newRow Is Nothing Then
                Marshal.ReleaseComObject(newRow)
                newRow = Nothing
            End If
            If Not workSpace Is Nothing Then
                Marshal.ReleaseComObject(workSpace)
                workSpace = Nothing
            End If
            If Not queryFilter Is Nothing Then
                Marshal.ReleaseComObject(queryFilter)
                queryFilter = Nothing
            End If
            If Not updateFilter Is Nothing Then
                Marshal.ReleaseComObject(updateFilter)
                updateFilter = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' These privately named members carry no Implements clause, so the interface is served by the
    ''' public members above, not by them.
    ''' </summary>
    Private ReadOnly Property IGPFunction2_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Not bound to the interface, and its body does nothing.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Try

        Catch e As Exception

        End Try
    End Sub

    Private ReadOnly Property IGPFunction2_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Used to assign a custom renderer to the output symbol
    ''' </summary>
    ''' <param name="pParam"></param>
    ''' <returns></returns>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    Private ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile() As String
        Get
            Return Nothing
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Return False
    End Function

    Private ReadOnly Property IGPFunction2_MetadataFile() As String
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_Name() As String
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Receives the messages from InternalValidate and checks whether they carry an error. Neither
    ''' outcome changes them, and any exception is only logged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            Dim errorMessages As IGPMessage
            errorMessages = Messages
            If errorMessages.IsError = True Then

            End If


        Catch e As Exception
            ApConfig.Write2Log(e.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Runs whenever Validate is called with updateValues. The first call seeds default values into
    ''' the dialog; every call then keeps the derived output's schema in step with the input.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try

            Dim param As IGPParameter
            Dim paramvalue As IGPValue

            ' First call only. Setting m_iInitTool to 0 before reading ParameterInfo makes the
            ' getter take its initialised path, which also creates m_gpUtilities for the loop
            ' below.
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = Me.ParameterInfo
                If Not m_parameters Is Nothing Then
                    For i As Integer = 0 To m_parameters.Count - 1
                        Dim param2 As IGPParameter3 = paramvalues.Element(i)
                        Dim paramvalue2 As IGPValue = m_gpUtilities.UnpackGPValue(param2)
                        'if value is set then gp is initialized
                        If paramvalue2.GetAsText() <> "" Then
                            Exit For
                        End If
                        param = m_parameters.Element(i)
                        paramvalue = m_gpUtilities.UnpackGPValue(param)
                        paramvalue2.SetAsText(paramvalue.GetAsText())
                        m_gpUtilities.PackGPValue(paramvalue2, param2)
                    Next i
                End If
            End If

            'update derived output
            m_parameters = paramvalues
            If m_gpUtilities Is Nothing Then
                m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            End If

            param = paramvalues.Element(m_intableIndex)
            paramvalue = m_gpUtilities.UnpackGPValue(param)

            If paramvalue.IsEmpty() = False Then

                'get table
                param = paramvalues.Element(m_intableIndex)
                paramvalue = m_gpUtilities.UnpackGPValue(param)

                ' Works on a clone of the input value, so the schema change below is made to a
                ' copy before that copy is packed back into the input parameter.
                Dim paramNoRest As IGPValue = CType(CType(paramvalue, IClone).Clone, IGPValue)

                Dim outTab As IDETable = m_gpUtilities.DecodeDETable(paramNoRest)

                If Not outTab Is Nothing Then

                    Dim fld As IField = m_gpUtilities.FindField(paramNoRest, "HYDROID")
                    ' If the input has no HYDROID field, an integer HYDROID field is added to the
                    ' cloned schema, so later tools can see the field Execute will create.
                    If fld Is Nothing Then
                        Dim outFields As IFieldsEdit = outTab.Fields
                        Dim hidField As IFieldEdit = New Field
                        hidField.Name = "HYDROID"
                        hidField.Type = esriFieldType.esriFieldTypeInteger
                        outFields.AddField(hidField)
                        outTab.Fields = outFields
                    End If
                    ' The clone, now with HYDROID, replaces the input value. The input's schema is
                    ' then copied into the derived output parameter.
                    m_gpUtilities.PackGPValue(paramNoRest, param)
                    param = paramvalues.Element(m_intableIndex)
                    Dim paramDer As IGPParameter = paramvalues.Element(m_outtableIndex)
                    ApConfigGP.UpdateOutputDETableWithInput(param, paramDer)
                End If
            End If

        Catch e As Exception
            ApConfig.Write2Log(e.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Not bound to the interface, and it always returns Nothing.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Nothing
    End Function
End Class
