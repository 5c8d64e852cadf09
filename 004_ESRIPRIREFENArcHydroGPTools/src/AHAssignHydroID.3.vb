' Implements an ArcGIS geoprocessing tool that fills the HydroID field of a table or feature class
' with unique identifiers. ParameterInfo defines three parameters, and Validate and Execute read
' them by position: input, overwrite flag, derived output. ParameterInfo also creates the shared
' GPUtilities object, so both methods call it first while m_parameters is still empty. Validate
' adds a HydroID field to a cloned schema so the tool's output description shows it before any
' data changes. Execute adds the field for real if needed, requests a block of IDs sized to the
' rows to update, and writes them row by row inside edit sessions committed every 1000 rows.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem


<ComClass("d9630949-dea3-4cbc-af33-2ac1bf290dec", "585642ff-4d42-4a6f-bd6f-dac2a42a2199", "5c8332e0-49d7-4dd4-92a0-2013fc8399d2")> _
Public Class AHAssignHydroID
    Implements IGPFunction
    ''' <summary>
    ''' Created in ParameterInfo rather than in a constructor; Validate and Execute use it and
    ''' depend on ParameterInfo having run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Cached parameter definitions, filled lazily on the first Validate or Execute; while it is
    ''' Nothing, m_gpUtilities has not been created either.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "AssignHydroID_archydro.xml"
    Private m_helpContextID As Long = 60020001

#Region "IGPFunction Members"

    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "AssignHydroID"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Assign HydroID"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Dim pFunctionFactoryName As IGPFunctionFactory
            Dim pName As IName = Nothing

            Try
                ' Any failure while building the name is swallowed, so the property then returns
                ' Nothing.
                pFunctionFactoryName = New AHGPFunctionFactory
                pName = pFunctionFactoryName.GetFunctionName("AssignHydroID")
            Catch ex As Exception

            End Try

            Return CType(pName, ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer

    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
          Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        GenUtils.CheckSpatialAnalystLicense()
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get

        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
        Get
            Dim pParameters As IArray
            Dim pParam As IGPParameterEdit

            Try
                ' Created here so that Validate and Execute get a usable utilities object when
                ' they call this property lazily.
                m_gpUtilities = New GPUtilitiesClass
                pParameters = New ESRI.ArcGIS.esriSystem.Array

                Dim pInputFC As IGPParameterEdit
                Dim pValue As IGPValue

                ' Index 0 is the table or feature class whose rows receive HydroIDs.
                pInputFC = New GPParameter
                With pInputFC
                    .Name = "in_objectclass"
                    .DisplayName = "Input Feature Class/Table Name"
                    .DataType = New GPTableViewType
                    pValue = New GPTableView
                    .Value = pValue
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput

                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                End With
                pParameters.Add(pInputFC)

                ' Index 1 is an optional flag; Execute treats only the text "true" as overwrite,
                ' so leaving it unset keeps existing HydroIDs.
                Dim pOvrwt As IGPDomain
                pOvrwt = ApConfigGP.ReturnBooleanDomain("OVERWRITE_YES", "OVERWRITE_NO")
                pParam = New GPParameter
                With pParam
                    .Name = "overwrite"
                    .DisplayName = "Overwrite HydroID"
                    .DataType = New GPBooleanType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput

                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional

                    .Domain = pOvrwt
                End With
                pParameters.Add(pParam)

                ' Index 2 is a derived output pointing at the same data, so other tools can follow
                ' this one; Validate fills it from the input.
                pInputFC = New GPParameter
                With pInputFC
                    .Name = "out_objectclass"
                    .DisplayName = "Output Feature Class/Table Name"
                    .DataType = New GPTableViewType
                    pValue = New GPTableView
                    .Value = pValue
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionOutput

                    .Enabled = True
                    .ParameterType = esriGPParameterType.esriGPParameterTypeDerived
                End With
                pParameters.Add(pInputFC)

                ' Assigning to the property name sets its return value; if anything above throws,
                ' the exception is swallowed and Nothing is returned.
                ParameterInfo = pParameters

            Catch ex As Exception

            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Try

            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo()
            End If
            Dim messages As IGPMessages
            ' Standard checks run first; the schema update below happens only when they found no
            ' error.
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            If messages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim pParam As IGPParameter
                Dim pValue As IGPValue
                Dim pOutValue As IGPValue

                pParam = paramvalues.Element(0)
                pValue = m_gpUtilities.UnpackGPValue(pParam)
                Dim pDETable As IDETable
                ' Works on a copy of the unpacked value, which is then packed back into the input
                ' parameter with the extra field added.
                pOutValue = CType(pValue, IClone).Clone

                pDETable = m_gpUtilities.DecodeDETable(pOutValue)
                If Not pDETable Is Nothing Then

                    Dim pField As IField
                    ' If the field is missing, an Integer HydroID field is added to the described
                    ' schema only; the real table is changed in Execute.
                    pField = m_gpUtilities.FindField(pOutValue, "HydroID")
                    If pField Is Nothing Then

                        Dim pFEdit As IFieldEdit
                        Dim pFieldsEdit As IFieldsEdit
                        pFieldsEdit = pDETable.Fields

                        pFEdit = New ESRI.ArcGIS.Geodatabase.Field
                        pFEdit.Name = "HydroID"
                        pFEdit.Type = esriFieldType.esriFieldTypeInteger

                        pFieldsEdit.AddField(pFEdit)
                        pDETable.Fields = pFieldsEdit  'TRICKY CAST to IFields not needed
                    End If

                    m_gpUtilities.PackGPValue(pOutValue, pParam)

                    'Call internal utility to set output derived dataset and field name
                    pParam = paramvalues.Element(0)
                    ' Element 2 is the derived output; it is updated from the re-read input so it
                    ' shows the same dataset and fields.
                    Dim deriveParam As IGPParameter = paramvalues.Element(2)
                    ApConfigGP.UpdateOutputDETableWithInput(pParam, deriveParam)
                End If
            End If
            Return messages
        Catch ex As Exception
            ' Exceptions become a single error message with code 2 rather than propagating to the
            ' caller.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.ToString)
            Return errMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute

        ' Declared outside the Try so that Finally can release it.
        Dim pCursor As ICursor = Nothing
        ' Counts rows visited since the last commit, not only rows actually changed.
        Dim iNumberOfEdits As Integer = 0


        Try

            Dim messages As IGPMessages
            Dim pInTable As ITable = Nothing
            Dim pParameter As IGPParameter
            Dim pInputValue As IGPValue
            Dim pFilter As IQueryFilter = Nothing

            Dim pUID As ApUniqueIDMgr.IApUIDGen
            Dim pInRow As IRow

            Dim iHydroIDFldIndex As Long
            Dim pProgWorkMgr As ApFramework9.ApProgWorkMgr
            Dim dblIDArray() As Double
            Dim pDSet As IDataset
            Dim pMessage As IGPMessage
            Dim iIDCounter As Long = 0
            Dim iMaxID As Long
            Dim iMinId As Long
            Dim bOverwrite As Boolean

            'Check out any necessary licenses
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo()
            End If
            ' Re-validates without updating values; on error the messages are passed back and
            ' nothing is modified.
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            pMessage = messages
            If pMessage.IsError Then
                message.Add(pMessage)
                Exit Sub
            End If

            message.AddMessage("Reading Input Parameters...")

            pParameter = paramvalues.Element(0)
            pInputValue = m_gpUtilities.UnpackGPValue(pParameter)

            ' Fills pInTable and pFilter from the table view; pFilter carries the view's query
            ' filter, which is used as it is when overwriting.
            m_gpUtilities.DecodeTableView(pInputValue, pInTable, pFilter)
            iHydroIDFldIndex = pInTable.FindField("HydroID")

            'If HydroID not in table, add
            If iHydroIDFldIndex < 0 Then
                Dim aVarArray As IVariantArray

                ' Arguments follow the AddField tool's order: table, name, type, precision, scale,
                ' length, alias, nullability, required, domain; blanks keep the defaults.
                aVarArray = New VarArray
                aVarArray.Add(pInputValue.GetAsText)
                aVarArray.Add("HydroID")
                aVarArray.Add("LONG")
                aVarArray.Add("")
                aVarArray.Add("")
                aVarArray.Add("")
                aVarArray.Add("")
                aVarArray.Add("NULLABLE")
                aVarArray.Add("")
                aVarArray.Add("")

                Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
                pGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
                Dim pGeoProcessorResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult

                pGeoProcessorResult = pGeoProcessor.Execute("AddField_management", aVarArray, Nothing)
                ' Severity 2 is an error; its messages are copied into this tool's output and
                ' execution stops.
                If pGeoProcessorResult.MaxSeverity >= 2 Then
                    Dim s As String
                    s = ApConfigGP.ReturnGPMessages(pGeoProcessorResult)
                    message.AddError(2, s)
                    Exit Sub
                End If
            End If

            ' Looked up again because the index was -1 before the field was added.
            iHydroIDFldIndex = pInTable.FindField("HydroID")

            pParameter = paramvalues.Element(1)
            pInputValue = m_gpUtilities.UnpackGPValue(pParameter)
            If Not pInputValue Is Nothing Then
                If pInputValue.GetAsText = "true" Then
                    bOverwrite = True
                End If
            End If

            If pUID Is Nothing Then
                pUID = CreateObject("ApUniqueIDMgr.ApUIDGen")
            End If

            pDSet = CType(pInTable, IDataset)

            pProgWorkMgr = New ApFramework9.ApProgWorkMgr
            ' Prepares the unique-ID tables in the input's workspace before any IDs are requested
            ' from pUID.
            pProgWorkMgr.CreateUniqueIdTables(pDSet.Workspace, pProgWorkMgr.GetAppConst(ApFramework9.ApProgConstants.APPROOTKEY), pProgWorkMgr.GetAppConst(ApFramework9.ApProgConstants.APPLAYERROOTKEY), "LAYERKEY", "HYDROID", "LAYERNAME", "", "IDNAME")

            ' Without overwrite, only rows whose HydroID is null are selected, replacing the
            ' view's filter.
            If bOverwrite = False Then
                pFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                pFilter.WhereClause = "HydroID IS NULL"
            End If

            Dim iRowCount As Long
            ' The count sizes the ID request: for example, 250 matching rows request 250 IDs, so
            ' every visited row gets its own array entry.
            iRowCount = pInTable.RowCount(pFilter)

            If iRowCount = 0 Then
                message.AddWarning("No records found for HydroID assignment.")
                Exit Sub
            End If

            If Not pUID Is Nothing Then
                ' Requests iRowCount IDs from the generator into dblIDArray.
                pUID.GetUniqueIDs(pDSet.Name, pInTable, iRowCount, dblIDArray, "HYDROID", "", "")
            End If

            ' The first and last array entries are reported at the end; with 250 rows these are
            ' dblIDArray(0) and dblIDArray(249).
            iMinId = dblIDArray(0)
            iMaxID = dblIDArray(iRowCount - 1)

            ' All row edits below are made inside an edit session opened on the table.
            Call m_gpUtilities.SetupEditSession(CType(pInTable, ESRI.ArcGIS.Geodatabase.IClass))

            ' A non-recycling cursor returns a fresh row object for each call, so each row can be
            ' stored on its own.
            pCursor = pInTable.Search(pFilter, False)
            pInRow = pCursor.NextRow

            message.AddMessage("Assigning HydroID...")

            While Not pInRow Is Nothing
                ' On cancel, cleanup is called with True, as on the exception path, and the method
                ' stops.
                If Not trackcancel.Continue Then
                    Call m_gpUtilities.CleanupEditSession(True)
                    Exit Sub
                End If

                ' A null value is always filled, but a non-null one is replaced only when
                ' overwriting. iIDCounter advances for every visited row, so a row left unchanged
                ' still uses up an ID.
                If IsDBNull(pInRow.Value(iHydroIDFldIndex)) Then
                    pInRow.Value(iHydroIDFldIndex) = dblIDArray(iIDCounter)
                    pInRow.Store()

                ElseIf bOverwrite = True Then
                    pInRow.Value(iHydroIDFldIndex) = dblIDArray(iIDCounter)
                    pInRow.Store()

                End If

                ' The check runs before the increment, so the session is committed and reopened
                ' after every 1000 rows visited, for example at the start of rows 1001 and 2001,
                ' which limits the size of each edit session.
                If iNumberOfEdits = 1000 Then
                    Call m_gpUtilities.CleanupEditSession(False)
                    Call m_gpUtilities.SetupEditSession(CType(pInTable, ESRI.ArcGIS.Geodatabase.IClass))

                    iNumberOfEdits = 0
                End If

                iNumberOfEdits = iNumberOfEdits + 1
                iIDCounter = iIDCounter + 1

                pInRow = pCursor.NextRow
            End While

            message.AddMessage("The HydroIDs ranged from " & iMinId & " to " & iMaxID & ".")

            ' Commits the last partial batch.
            Call m_gpUtilities.CleanupEditSession(False)

        Catch ex As Exception
            ' Any failure ends the edit session with True and reports the exception as an error.
            Call m_gpUtilities.CleanupEditSession(True)

            message.AddError(2, ex.ToString)
            Exit Sub

        Finally
            If Not pCursor Is Nothing Then
                ' Releasing the COM cursor frees its hold on the table without waiting for garbage
                ' collection.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

    End Sub

#End Region
End Class
