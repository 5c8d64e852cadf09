' Assigns unique numeric IDs to the rows of a table or feature class as a geoprocessing tool.
' ParameterInfo builds four parameters (input table view, optional ID field, overwrite flag,
' derived output) and records their positions in the index fields that Validate, UpdateParameters
' and Execute use to read values. During validation, UpdateParameters adds the ID field to the
' described schema when it is missing, so the derived output shows it. Execute adds the field for
' real if needed and makes sure the unique ID tables exist in the input's workspace. It then
' selects the rows to number, requests one block of IDs from ApUIDGen and writes them inside an
' edit session.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.PRIREFEN.ApFramework.ApPublicEnumerations
Imports ESRI.PRIREFEN.WshpTools

Public Class AHAssignUniqueID
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "Class Member Variables"
    ''' <summary>
    ''' Returned as-is by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "AssignUniqueID_archydro.xml"
    Private m_helpContextID As Long = 60020102
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, Execute and UpdateParameters assume it is set,
    ''' which holds because each path reaches ParameterInfo first while m_parameters is still
    ''' Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Starts as the definitions from ParameterInfo, then UpdateParameters replaces it with the
    ''' live values array, so later InternalValidate calls check against what the user entered.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Looked up from the map by m_configNodeName; when no manager is found, a new one is created
    ''' and loaded from ArcHydroTools.xml in ApConfig.AppPath.
    ''' </summary>
    Private m_apProgMgr As ApFramework.ApProgworkMgr
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

    ''' <summary>
    ''' Nothing until LoadXml returns a node name, which later GetProgMgrInMap lookups then reuse.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions of the four parameters, set in ParameterInfo in the same order as the Add calls;
    ''' if the parameter order changes, these must change with it or every paramvalues.Element read
    ''' gets the wrong parameter.
    ''' </summary>
    Private m_inTableIndex As Integer
    Private m_UniqueIDFieldIndex As Integer
    Private m_overwriteIndex As Integer
    Private m_outTableIndex As Integer
#End Region

#Region "IGPFunction2 Interface Implementations"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Name = "AssignUniqueID"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            DisplayName = "Assign UniqueID"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get

            ' Any failure from the factory is swallowed, and FullName then returns Nothing.
            Try
                Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
                FullName = factory.GetFunctionName("AssignUniqueID")
            Catch

            End Try

        End Get
    End Property

    Public Function GetRenderer(ByVal gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get

        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo

        Get
            ' A new array is built on every call, and the same call also sets up m_gpUtilities and
            ' m_apProgMgr as side effects.
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")


                Dim tParam As IGPParameterEdit3
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework.ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' When a manager was found in the map, only the project name is read from its
                    ' map element and the XML is not reloaded.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pFunctionReturnArray As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass

                '1st Parameter feature class or table
                tParam = New GPParameterClass
                tParam.Name = "in_objectclass"
                tParam.DisplayName = "Input Feature Class/Table Name"
                tParam.DataType = New GPTableViewTypeClass
                tParam.Value = New GPTableViewClass
                tParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                tParam.Enabled = True
                tParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pFunctionReturnArray.Add(tParam)
                m_inTableIndex = 0

                '2nd Parameter feature name ****************************************************
                tParam = New GPParameterClass
                ' Optional field parameter limited to a numeric field domain; the dependency on
                ' in_objectclass makes its field list come from the chosen table.
                tParam = ApConfigGP.GetGPParameterField(ApConfigGP.ReturnNumericFieldDomain(0), "", "uniqueID_field", "UniqueID Field",
                                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                tParam.AddDependency("in_objectclass")
                pFunctionReturnArray.Add(tParam)
                m_UniqueIDFieldIndex = 1

                '3rd Parameter overwite
                tParam = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("OVERWRITE_YES", "OVERWRITE_NO"), False,
                                "overwrite", "Overwrite UniqueID",
                                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pFunctionReturnArray.Add(tParam)
                m_overwriteIndex = 2

                '4th Parameter feature class name
                tParam = New GPParameterClass
                tParam.Name = "out_objectclass"
                tParam.DisplayName = "Output Feature Class/Table Name"
                tParam.DataType = New GPTableViewTypeClass
                tParam.Value = New GPTableViewClass
                tParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                tParam.Enabled = True
                ' Derived, so the user never enters it; UpdateParameters copies the input's
                ' description into it.
                tParam.ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                pFunctionReturnArray.Add(tParam)
                m_outTableIndex = 3

                ParameterInfo = pFunctionReturnArray
            Catch
            Finally
                ' Forces collection and finalization so the COM objects created above are released
                ' promptly.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try


            'get the parameters
            If (m_parameters Is Nothing) Then m_parameters = ParameterInfo
            ' Parameters are only rewritten when the framework asks for updated values; the
            ' field-adding schema change therefore happens only on that path.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            ' InternalValidate checks paramvalues against the definitions held in m_parameters and
            ' collects the resulting messages.
            Dim errors As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, errors)
            Return errors
        Catch ex As Exception
            ' On failure the error is logged, and Validate returns it as an error message.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim failMessages As IGPMessages = New GPMessagesClass
            failMessages.AddError(2, ex.ToString)
            Return failMessages
        End Try

    End Function

    Private ReadOnly Property IGPFunction2_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)


    End Sub

    Private ReadOnly Property IGPFunction2_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function

    Private ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile() As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property IGPFunction2_MetadataFile() As String
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_Name() As String
        Get

        End Get
    End Property

    Private ReadOnly Property IGPFunction2_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get

        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

#End Region

    'this is the custom Execute method. All your tools' functionality go here.
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim outTable As ITable
        Dim updateRowCursor As ICursor
        Dim updateRow As IRow
        Dim uidGen As ApUniqueIDMgr.ApUIDGen
        Dim queryFilter As IQueryFilter
        Dim assignUIDQueryFilter As IQueryFilter
        Dim layerWS As IWorkspace
        Dim ifOverWrite As Boolean

        Try
            If (m_parameters Is Nothing) Then m_parameters = ParameterInfo
            ' Validates again without updating values; an error stops Execute before any data is
            ' touched.
            Dim errors As IGPMessage = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            'check for input table errors
            If errors.IsError Then
                If (Not message Is Nothing) Then
                    message.Add(errors)
                End If
                Exit Sub
            End If
            ' Repeats the lookup-or-load done in ParameterInfo so that m_apProgMgr is set before
            ' CreateUniqueIdTables is called below.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework.ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'get all the input parameters
            If (Not message Is Nothing) Then message.AddMessage("Reading Input Parameters...")

            'get the input table and the query filter (if it exists
            Dim gpParam As IGPParameter
            Dim gpValue As IGPValue, param As IGPParameter
            gpParam = paramvalues.Element(m_inTableIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            ' Splits the input view into its underlying table, which is the one edited, and its
            ' query filter, which later limits which rows are selected.
            m_gpUtilities.DecodeTableView(gpValue, outTable, queryFilter)

            'Get field name if the has already been one defined
            param = paramvalues.Element(m_UniqueIDFieldIndex)
            ' Text of the optional field parameter; FindField below returns a negative index when
            ' no such field exists.
            Dim UniqueIDFieldName As String = m_gpUtilities.UnpackGPValue(param).GetAsText

            Dim uniqueIDFieldIndex As Long
            uniqueIDFieldIndex = outTable.FindField(UniqueIDFieldName)
            'if the uniqueID field index does not exist, then create one
            If uniqueIDFieldIndex < 0 Then
                ' Positional AddField_management arguments: table path, field name, LONG type,
                ' blank precision, scale, length and alias, NULLABLE, then blank required and
                ' domain. Nullable matters because the IS NULL filter below must match the new,
                ' empty field.
                Dim args As IVariantArray = New ESRI.ArcGIS.esriSystem.VarArray
                args.Add(gpValue.GetAsText())
                args.Add(UniqueIDFieldName)
                args.Add("LONG")
                args.Add("")
                args.Add("")
                args.Add("")
                args.Add("")
                args.Add("NULLABLE")
                args.Add("")
                args.Add("")

                Dim igpResult As IGeoProcessorResult = CType(New ESRI.ArcGIS.Geoprocessing.GeoProcessor, IGeoProcessor).Execute("AddField_management", args, Nothing)
                ' A severity of 2 or higher is an error; its messages are passed on and nothing
                ' else runs.
                If igpResult.MaxSeverity >= 2 Then
                    Dim msg As String = ApConfigGP.ReturnGPMessages(igpResult)
                    message.AddError(2, msg)
                    Return
                End If
            End If
            ' Looked up again because the schema may have just changed, which makes the earlier
            ' index stale.
            uniqueIDFieldIndex = outTable.FindField(UniqueIDFieldName)

            'overwrite Parameter
            gpParam = paramvalues.Element(m_overwriteIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            If Not gpValue Is Nothing Then
                If gpValue.GetAsText = "true" Then ifOverWrite = True
            End If


            'new Code below
            If uidGen Is Nothing Then uidGen = New ApUniqueIDMgr.ApUIDGen
            Dim inTable As IDataset
            inTable = outTable
            layerWS = inTable.Workspace

            ' Creates the layer key and unique ID tables (names from resource strings, with
            ' LAYERKEY, HYDROID and LAYERNAME columns) in the input's workspace before any IDs are
            ' requested.
            m_apProgMgr.CreateUniqueIdTables(inTable.Workspace,
                            ApFramework.ApConfigWork.apProgMgr.GetResString(ApFramework.ApConfigWork.ApKeyConstants.LAYERKEYTABLE),
                            ApFramework.ApConfigWork.apProgMgr.GetResString(ApFramework.ApConfigWork.ApKeyConstants.UNIQUEIDTABLE),
                            "LAYERKEY", "HYDROID", "LAYERNAME", "")
            assignUIDQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
            ' Without overwrite, only rows whose ID is null qualify; with overwrite the filter has
            ' no where clause, so every row of the selection qualifies.
            If Not ifOverWrite Then
                assignUIDQueryFilter.WhereClause = UniqueIDFieldName & " IS NULL"
            End If
            ' Limits fetched columns to the ID field, the only one the loop reads or writes.
            assignUIDQueryFilter.SubFields = UniqueIDFieldName
            layerWS = inTable.Workspace

            ' The update cursor below writes inside this session; it is closed with True on cancel
            ' and on error, and with False on success and when there is nothing to assign.
            m_gpUtilities.SetupEditSession(outTable)
            Dim selectedSet As ISelectionSet2
            ' Applies the input view's own filter first, so that a definition query or selection
            ' on the layer is respected.
            selectedSet = outTable.Select(queryFilter, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, layerWS)

            Dim nRows2assign As Long
            ' A non-empty selection is narrowed by the assignment filter and an update cursor is
            ' opened over it. When the first selection is empty, the count stays 0 and execution
            ' ends at the warning below.
            If selectedSet.Count > 0 Then
                selectedSet = selectedSet.Select(assignUIDQueryFilter, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, layerWS)
                selectedSet.Refresh()
                selectedSet.Update(assignUIDQueryFilter, False, updateRowCursor)
                nRows2assign = selectedSet.Count
            Else
                selectedSet.Update(assignUIDQueryFilter, False, updateRowCursor)
                nRows2assign = selectedSet.Count
            End If

            'if no records, exit the function
            If nRows2assign = 0 Then
                message.AddWarning("No records found for uniqueID assignment.")
                m_gpUtilities.CleanupEditSession(False)
                Exit Sub
            End If


            Dim uIDArray() As Double
            ' Fills uIDArray with nRows2assign IDs for this dataset and field. For 5 rows, indexes
            ' 0 to 4 are filled, and the message reports uIDArray(0) to uIDArray(4) as the range.
            If Not (uidGen Is Nothing) Then uidGen.GetUniqueIDs(inTable.Name, outTable, nRows2assign, uIDArray, UniqueIDFieldName, "", "")
            Dim minHydroId As Long = uIDArray(0)
            Dim maxHydroId As Long = uIDArray(nRows2assign - 1)
            ' Walks the cursor and takes one ID per row in cursor order; iUnique advances for
            ' every row visited, so indexing assumes the cursor yields no more rows than
            ' nRows2assign.
            updateRow = updateRowCursor.NextRow
            message.AddMessage("Assigning UniqueID...")
            Dim iUnique As Long = 0
            While Not updateRow Is Nothing
                ' Cancellation is checked once per row, and the edit session is closed with True
                ' before leaving.
                If Not (trackcancel Is Nothing) Then
                    If Not trackcancel.Continue Then
                        m_gpUtilities.CleanupEditSession(True)
                        Exit Sub
                    End If
                End If
                ' Null IDs are always written; existing IDs are replaced only when overwrite is
                ' on.
                If IsDBNull(updateRow.Value(uniqueIDFieldIndex)) Then
                    updateRow.Value(uniqueIDFieldIndex) = uIDArray(iUnique)
                    updateRowCursor.UpdateRow(updateRow)
                Else
                    If ifOverWrite Then
                        updateRow.Value(uniqueIDFieldIndex) = uIDArray(iUnique)
                        updateRowCursor.UpdateRow(updateRow)
                    End If
                End If
                iUnique = iUnique + 1
                updateRow = updateRowCursor.NextRow
            End While

            If (Not (message Is Nothing)) Then
                message.AddMessage("The " & UniqueIDFieldName & "s ranged from " & minHydroId & " to " & maxHydroId & ".")
            End If

            m_gpUtilities.CleanupEditSession(False)

        Catch ex As Exception
            ' Any failure closes the edit session with True and is reported as a severity 2 error
            ' instead of being rethrown.
            m_gpUtilities.CleanupEditSession(True)
            message.AddError(2, ex.ToString)

        Finally
            ' The COM objects are released explicitly on every exit path, including the early Exit
            ' Sub and Return statements inside the Try.
            If Not updateRowCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(updateRowCursor)
                updateRowCursor = Nothing
            End If
            If Not updateRow Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(updateRow)
                updateRow = Nothing
            End If
            If Not layerWS Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(layerWS)
                layerWS = Nothing
            End If
            If Not queryFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(queryFilter)
                queryFilter = Nothing
            End If
            If Not assignUIDQueryFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(assignUIDQueryFilter)
                assignUIDQueryFilter = Nothing
            End If
        End Try
    End Sub

#Region "Utility sub routines"

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Only evaluates IsError on the messages and adds nothing to them; exceptions are
            ' logged rather than raised.
            CType(Messages, IGPMessage).IsError()

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    'standard routine that updates the parameters as the user enters values.
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Try
            ' Stores the live values so that the InternalValidate call in Validate checks what the
            ' user actually entered.
            m_parameters = paramvalues
            Dim param As IGPParameter
            Dim gpValue As IGPValue

            'get the input table view
            param = paramvalues.Element(m_inTableIndex)

            gpValue = m_gpUtilities.UnpackGPValue(param)

            ' With no input chosen, nothing further is done and the output parameter is left
            ' unchanged.
            If (gpValue.IsEmpty) Then Exit Sub

            'Get the uniqueID field parameter
            Dim outparam As IGPParameter
            Dim uniqueIDParam As IGPParameter
            uniqueIDParam = paramvalues.Element(m_UniqueIDFieldIndex)
            Dim uniqueIDValue As IGPValue
            uniqueIDValue = m_gpUtilities.UnpackGPValue(uniqueIDParam)
            Dim UniqueIDFieldName As String 'String of UniqueID
            ' The name stays empty when the optional field is blank, and then no field is added.
            If (Not uniqueIDValue.IsEmpty) AndAlso uniqueIDValue.GetAsText <> "" Then
                UniqueIDFieldName = uniqueIDValue.GetAsText
            End If

            Dim oldTableView As IGPValue
            ' Works on a clone of the input value; the clone is decoded into a DE table, extended
            ' if needed and packed back into the input parameter.
            oldTableView = CType((CType(gpValue, IClone)).Clone, IGPValue)
            Dim outputTable As IDETable
            outputTable = m_gpUtilities.DecodeDETable(oldTableView)
            If UniqueIDFieldName <> "" Then
                If Not outputTable Is Nothing Then
                    If m_gpUtilities.FindField(oldTableView, UniqueIDFieldName) Is Nothing Then
                        Dim fieldsEdit As IFieldsEdit
                        fieldsEdit = outputTable.Fields
                        Dim field As IFieldEdit
                        field = New ESRI.ArcGIS.Geodatabase.Field
                        field.Name = UniqueIDFieldName
                        ' Integer type, matching the LONG field that Execute adds through
                        ' AddField_management.
                        field.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                        fieldsEdit.AddField(field)
                        outputTable.Fields = fieldsEdit
                    End If
                End If
            End If
            m_gpUtilities.PackGPValue(oldTableView, param)

            param = paramvalues.Element(m_inTableIndex)
            outparam = paramvalues.Element(m_outTableIndex)
            ' Copies the input description, now carrying the ID field, into the derived output so
            ' later tools can see the field.
            ApConfigGP.UpdateOutputDETableWithInput(param, outparam)

        Catch ex As Exception
            ' Errors are logged and not raised, so a failed update leaves the parameters as they
            ' were before it.
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)

        End Try

    End Sub

#End Region
End Class
