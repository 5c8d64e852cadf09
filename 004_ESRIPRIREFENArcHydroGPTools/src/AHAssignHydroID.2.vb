' Implements a geoprocessing tool that fills an integer HYDROID field on a table or feature class
' with generated unique IDs. The framework reads ParameterInfo for the parameter list, calls
' Validate while the dialog is edited, then calls Execute when the tool runs. Validate adds a
' HYDROID field to the input's data description and copies that description to the derived output,
' so later tools in a model see the field before it exists. Execute adds the field if it is
' missing, passes the workspace to CreateUniqueIdTables, asks an ID generator for one ID per row
' to be filled, and writes those IDs through an update cursor inside an edit session. Validate and
' Execute both read ParameterInfo lazily, which also creates the shared m_gpUtilities they depend
' on.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ApUniqueIDMgr

<ComClass("d9630949-dea3-4cbc-af33-2ac1bf290dec", "585642ff-4d42-4a6f-bd6f-dac2a42a2199", "5c8332e0-49d7-4dd4-92a0-2013fc8399d2")> _
Public Class AHAssignHydroID
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

    'metadata file name (to be placed in same folder as toolbox)
    Private m_metaDataFile As String = "AssignHydroID_archydro.xml"

    'set at installtime to Desktop10.2\help\gp. when my tools added, they are not there automatically
    Private m_helpContextID As Long = 60020001

    ''' <summary>
    ''' Built once from ParameterInfo on the first Validate or Execute call, then reused for every
    ''' later InternalValidate call.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    ''' <summary>
    ''' Created only inside ParameterInfo, so any code that uses it must first make sure
    ''' ParameterInfo has been read, as Validate and Execute do through the m_parameters check.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities3

    ''' <summary>
    ''' Set in Execute, either to the manager held in ApConfigGPNoAHD.ApProgMgrInMap or to a new one
    ''' when none is held there.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr

    '' Function name
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Name = "AssignHydroID"
        End Get
    End Property

    '' Function display name
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get

            DisplayName = "Assign HydroID"
        End Get
    End Property

    '' get the full name of the function used to construct ITool from IGPFunction
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Try
                ' The Catch is empty, so if the factory call fails the property returns Nothing
                ' instead of raising.
                Dim factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
                FullName = CType(factory.GetFunctionName("AssignHydroID"), ESRI.ArcGIS.esriSystem.IName)
            Catch

            End Try
        End Get
    End Property

    '' Symbol/image for tools
    Public Function GetRenderer(ByVal gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        'Return Nothing, in-line definition given
        GetRenderer = Nothing
    End Function

    '' Used for ArcGIS Help
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            'Retreive help context (pointer to compiled HTML help topic)
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' Returns True after calling the license check; the outcome of that check does not change the
    ''' return value.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        'Return true if the extension can check out the proper license
        GenUtils.CheckSpatialAnalystLicense()
        IsLicensed = True
    End Function

    '' Returns name of the metadata file
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            '' Name of the metadata file, which lives in the same location as the toolbox
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            '' UID of the dialog box to open for this function; return null if no dialog box
            DialogCLSID = Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Every read of this property replaces m_gpUtilities with a new instance.
                m_gpUtilities = New GPUtilitiesClass

                Dim parameterArray As esriSystem.IArray = New esriSystem.ArrayClass
                Dim inputFeatureClass, outputFeatureClass As IGPParameterEdit


                ' Input Feature class table name
                inputFeatureClass = New GPParameter
                With inputFeatureClass
                    .Name = "in_objectclass"
                    .DisplayName = "Input Feature Class/Table Name"
                    .DataType = New GPTableViewType
                    .Value = New GPTableView
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                ' Parameter positions matter: Validate and Execute read index 0 as the input, 1 as
                ' the overwrite flag and 2 as the output, so reordering these Add calls breaks
                ' both methods.
                parameterArray.Add(inputFeatureClass)
                Dim overwriteDomain As IGPDomain
                overwriteDomain = ApConfigGPNoAHD.ReturnBooleanDomain("OVERWRITE_YES", "OVERWRITE_NO")
                Dim overwrite As IGPParameterEdit
                overwrite = New GPParameter
                With overwrite
                    .Name = "overwrite"
                    .DisplayName = "Overwrite HydroID"
                    .DataType = New GPBooleanType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    ' Optional, so the value can be empty; Execute treats anything other than the
                    ' text "true" as no overwrite.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    .Domain = overwriteDomain
                End With
                parameterArray.Add(overwrite)

                ' Output Feature Class Name
                outputFeatureClass = New GPParameter
                With outputFeatureClass
                    .Name = "out_objectclass"
                    .DisplayName = "Output Feature Class/Table Name"
                    .DataType = New GPTableViewType
                    .Value = New GPTableView
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput
                    .Enabled = True
                    ' Derived, so the user never picks the output; Validate fills its schema from
                    ' the input, and the same table is updated in place.
                    .ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                End With
                parameterArray.Add(outputFeatureClass)

                ParameterInfo = parameterArray

            Catch
            Finally
                ' Runs on every read, including after an exception; the empty Catch then leaves
                ' the property returning Nothing.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

            End Try


        End Get
    End Property

    '' Used to display any warnings or error messages from the invocation of the function.
    '' Be sure to call the InternalValiate method of the gpUtilities object
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Try
            'Populate the parameters variables using the parameter values array
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            Dim messages As ESRI.ArcGIS.Geodatabase.IGPMessages
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' The schema is only adjusted when validation found no error, because an invalid input
            ' may not unpack to a usable value.
            If messages.MaxSeverity < esriGPMessageType.esriGPMessageTypeError Then
                Dim outputVal1, outputVal2 As ESRI.ArcGIS.Geodatabase.IGPValue
                Dim inputParam As IGPParameter
                Dim outputParam As IGPParameter
                inputParam = paramvalues.Element(0)
                outputVal1 = m_gpUtilities.UnpackGPValue(inputParam)
                ' A clone is edited, and the changed copy is later packed back into the input
                ' parameter.
                outputVal2 = CType(outputVal1, ESRI.ArcGIS.esriSystem.IClone).Clone
                Dim dTable As IDETable
                dTable = m_gpUtilities.DecodeDETable(outputVal2)
                ' DecodeDETable gives Nothing when the value can't be read as a table description;
                ' the schema step is then skipped and only the messages are returned.
                If Not dTable Is Nothing Then
                    Dim field As IField
                    field = m_gpUtilities.FindField(outputVal2, "HYDROID")
                    ' The field is added only when it is absent, so repeated validations, or
                    ' inputs that already carry HYDROID, don't produce a duplicate field.
                    If field Is Nothing Then
                        Dim fields As IFieldsEdit
                        Dim field1 As IFieldEdit
                        fields = dTable.Fields
                        field1 = New Field
                        field1.Name = "HYDROID"
                        field1.Type = esriFieldType.esriFieldTypeInteger
                        fields.AddField(field1)
                        dTable.Fields = fields
                    End If
                    m_gpUtilities.PackGPValue(outputVal2, inputParam)
                    inputParam = paramvalues.Element(0)
                    outputParam = paramvalues.Element(2)
                    ' Runs after the pack so the output description is taken from the input that
                    ' now includes HYDROID.
                    ApConfigGPNoAHD.UpdateOutputDETableWithInput(inputParam, outputParam)
                End If
            End If
            Validate = messages
        Catch ex As Exception
            ' Any exception turns into a single error message for the dialog rather than being
            ' raised to the framework.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.ToString)
            Validate = errMessages
        End Try

    End Function

    '' When user clicks OK on dialog box, program runs this function - GIS work gets done here
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim inputCursor As ICursor
        Dim inputRow As IRow
        Try
            'Populate the parameters variables using the parameter values array
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            Dim messages As IGPMessages
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' The IGPMessages result is read through IGPMessage so that IsError can stop the run
            ' before any data is touched.
            Dim mes As IGPMessage = messages
            If (mes.IsError()) Then
                message.Add(mes)
                Return
            End If

            message.AddMessage("Reading Input Parameters...")
            Dim inputParam As IGPParameter
            Dim inputVal1 As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim inputTable As ITable
            Dim inputQueryFilter As IQueryFilter

            inputParam = paramvalues.Element(0)
            inputVal1 = m_gpUtilities.UnpackGPValue(inputParam)
            ' Fills inputTable and inputQueryFilter by reference; the filter is the view's own one
            ' and may be Nothing, meaning all rows.
            m_gpUtilities.DecodeTableView(inputVal1, inputTable, inputQueryFilter)

            Dim hydroIDIndex As Long
            hydroIDIndex = inputTable.FindField("HYDROID")

            ' FindField returns -1 when the table has no HYDROID field.
            If hydroIDIndex < 0 Then

                Dim argArray As esriSystem.IVariantArray
                ' Arguments follow AddField_management's order: table, field name, type,
                ' precision, scale, length, alias, nullable, required, domain; empty strings keep
                ' the defaults.
                argArray = New esriSystem.VarArrayClass
                argArray.Add(inputVal1.GetAsText())
                argArray.Add("HYDROID")
                argArray.Add("LONG")

                'REMAINING PARAMETERS ARE OPTIONAL: leave blank
                argArray.Add("")
                argArray.Add("")
                argArray.Add("")
                argArray.Add("")
                ' NULLABLE lets existing rows hold null in the new field, which is what the
                ' HYDROID IS NULL filter below selects.
                argArray.Add("NULLABLE")
                argArray.Add("")
                argArray.Add("")

                Dim gp As ESRI.ArcGIS.Geoprocessing.IGeoProcessor
                gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
                Dim gpResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult

                gpResult = gp.Execute("AddField_management", argArray, Nothing)

                ' Severity 2 is the error level; the AddField messages are passed on and the run
                ' stops before any IDs are requested.
                If gpResult.MaxSeverity >= 2 Then 'esriGPMessageTypeError
                    Dim gpMessage As String
                    gpMessage = ApConfigGPNoAHD.ReturnGPMessages(gpResult)
                    message.AddError(2, gpMessage)
                    Return
                End If
            End If


            ' Looked up again because the earlier result was -1 whenever the field had to be
            ' added.
            hydroIDIndex = inputTable.FindField("HYDROID")

            Dim overwriteParam As IGPParameter
            Dim overwriteVal1 As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim overwrite As Boolean
            overwrite = False

            overwriteParam = paramvalues.Element(1)
            overwriteVal1 = m_gpUtilities.UnpackGPValue(overwriteParam)
            ' Only the exact text "true" enables overwrite; a missing value or any other text
            ' leaves it False.
            If Not (overwriteVal1 Is Nothing) AndAlso overwriteVal1.GetAsText() = "true" Then
                overwrite = True
            End If
            Dim idGen As IApUIDGen
            ' idGen is a new local and so is always Nothing here; a generator is always created
            ' through its COM ProgID.
            If idGen Is Nothing Then
                idGen = CreateObject("ApUniqueIDMgr.ApUIDGen")
            End If

            Dim inputDS As IDataset

            inputDS = inputTable

            If ApConfigGPNoAHD.ApProgMgrInMap Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
            Else
                m_apProgMgr = ApConfigGPNoAHD.ApProgMgrInMap
            End If

            m_apProgMgr.CreateUniqueIdTables(inputDS.Workspace, m_apProgMgr.GetAppConst(ApFramework9.ApProgConstants.AppName), m_apProgMgr.GetAppConst(ApFramework9.ApProgConstants.AppVersion), "LAYERKEY", "HYDROID", "LAYERNAME", "", "IDNAME")

            ' Without overwrite the view's own filter is replaced, not combined, so only rows with
            ' a null HYDROID are visited, whatever the view's filter was.
            If Not overwrite Then
                inputQueryFilter = New QueryFilter
                inputQueryFilter.WhereClause = "HYDROID IS NULL"
            End If

            Dim recCount As Long
            ' The same filter drives both the count and the update cursor, so the number of IDs
            ' requested equals the number of rows visited.
            recCount = inputTable.RowCount(inputQueryFilter)

            ' When nothing matches, no IDs are requested and no edit session is opened.
            If recCount = 0 Then
                message.AddWarning("No records found for HydroID assignment.")
                Return
            End If

            Dim idArray() As Double
            If Not idGen Is Nothing Then
                ' idArray is filled by reference with recCount IDs; for 5 rows to fill, idArray(0)
                ' to idArray(4) are used.
                idGen.GetUniqueIDs(inputDS.Name, inputTable, recCount, idArray, "HYDROID", "", "")
            End If

            Dim firstIDnum As Long
            Dim lastIDnum As Long

            ' The first and last array entries are kept only for the range message at the end.
            firstIDnum = idArray(0)
            lastIDnum = idArray(recCount - 1)

            ' The edit session is opened before the update cursor is created, so the row updates
            ' fall inside it.
            Call m_gpUtilities.SetupEditSession(inputTable)

            inputCursor = inputTable.Update(inputQueryFilter, False)

            inputRow = inputCursor.NextRow

            message.AddMessage("Assigning HydroID...")

            Dim count As Long
            count = 0
            Do Until inputRow Is Nothing
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        ' Cancel passes True to CleanupEditSession, as the exception path does,
                        ' while a successful run passes False.
                        Call m_gpUtilities.CleanupEditSession(True)
                        Return
                    End If
                End If
                ' Without overwrite every row visited is null because of the filter; with
                ' overwrite, null rows are filled and rows that already have a value are replaced.
                If IsDBNull(inputRow.Value(hydroIDIndex)) Then
                    inputRow.Value(hydroIDIndex) = idArray(count)
                    inputCursor.UpdateRow(inputRow)
                Else
                    If overwrite = True Then
                        inputRow.Value(hydroIDIndex) = idArray(count)
                        inputCursor.UpdateRow(inputRow)
                    End If
                End If
                ' count advances for every row visited, so row n always receives idArray(n) and
                ' never reads past recCount - 1 while the row count holds.
                count = count + 1
                inputRow = inputCursor.NextRow
            Loop

            message.AddMessage("The HYDROIDs ranged from " & firstIDnum & " to " & lastIDnum & ".")
            message.AddWarning("If your input table was already opened, you may need to close and reopen it to view the updated HydroIDs.")

            ' Reached only when every visited row has been processed.
            Call m_gpUtilities.CleanupEditSession(False)

        Catch ex As Exception
            Call m_gpUtilities.CleanupEditSession(True)
            message.AddError(2, ex.ToString)
        Finally
            'release the row and cursor to make sure there are no locks on the data.
            If Not inputCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(inputCursor)
                inputCursor = Nothing
            End If

            ' After a full loop inputRow is already Nothing; it still holds a row only when the
            ' loop stopped early through cancel or an exception.
            If Not inputRow Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(inputRow)
                inputRow = Nothing
            End If
        End Try


    End Sub

End Class
