' Runs inside the ArcGIS editor as an extension that writes generated unique numbers into ID
' fields of features as they are created. Startup takes the editor, keeps its event and layer
' interfaces, calls WireEvents, and builds one Shared ID generator and one Shared collection of ID
' definitions. The definitions come from application settings, or a single HYDROID definition when
' none are configured. For a new feature, OnCreateFeature goes through every definition, looks for
' the matching field in the row, and gets the next number from a web service, an external
' database, or tables in the feature's own workspace, preferring them in that order. When the
' current edit layer changes, definitions stored in that layer's workspace are merged into the
' Shared collection after the previous layer's merged entries are taken out.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports System.Data.OleDb
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports System.Configuration
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Xml
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework


<ComClass("782b3683-0025-4450-bdd8-fee9250996c8", "f38b1bbd-8a1a-413c-bccf-da45f1621e85", "ee79412f-d517-40fa-b93b-bf22c99dd1d9"), _
    ProgId("ESRI.PRIREFEN.ApUniqueIDMgrExt.UniqueIDMgr")> _
Partial Public Class UniqueIDMgr
    Implements ESRI.ArcGIS.esriSystem.IExtension

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class to the ArcGIS editor
    ''' extension category; ComVisible(False) keeps these helpers out of the COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes, so a class GUID of 782b3683-... yields
        ' HKEY_CLASSES_ROOT\CLSID\{782b3683-...}.
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        'Register
        EditorExtensions.Register(sKey)
    End Sub

    ''' <summary>
    ''' Builds the same key as registration, so unregistering removes exactly the category entry
    ''' that registration added.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        'Unregister
        EditorExtensions.Unregister(sKey)

    End Sub

#End Region

    ''' <summary>
    ''' COM creation needs a public parameterless constructor; all editor-dependent setup waits for
    ''' Startup.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' These three fields hold the same editor object seen through different interfaces, and each
    ''' is set only in Startup.
    ''' </summary>
    Dim m_editor As IEditor
    Dim m_editEvents As IEditEvents_Event
    Dim m_editLayers As ESRI.ArcGIS.Editor.IEditLayers


    ''' <summary>
    ''' The delegate instances are kept because RemoveHandler must be given the same delegates that
    ''' were attached to detach them.
    ''' </summary>
    Dim dCreateFeature As IEditEvents_OnCreateFeatureEventHandler
    Dim dCurrentLayerChanged As IEditEvents_OnCurrentLayerChangedEventHandler
    Dim dSketchFinished As IEditEvents_OnSketchFinishedEventHandler

    ''' <summary>
    ''' When True, OnCreateFeature returns at once, so no IDs are written, including for features
    ''' passed on from OnSratchFeatureFinish.
    ''' </summary>
    Dim bEventDisabled As Boolean = False


    ''' <summary>
    ''' EventDisabled and DisableEvent both read or write the same flag, so either can be used to
    ''' pause ID assignment.
    ''' </summary>
    Property EventDisabled() As Boolean
        Get
            EventDisabled = bEventDisabled
        End Get
        Set(ByVal value As Boolean)
            bEventDisabled = value
        End Set
    End Property

    Public Sub DisableEvent(ByVal bDisable As Boolean)
        bEventDisabled = bDisable
    End Sub

    ''' <summary>
    ''' Returns the runtime type name, which is UniqueIDMgr for this class.
    ''' </summary>
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.esriSystem.IExtension.Name
        Get
            Name = Me.GetType.Name
        End Get
    End Property

    ''' <summary>
    ''' RemoveEvents runs before the references are cleared because it needs m_editEvents to detach
    ''' the handlers.
    ''' </summary>
    Public Sub Shutdown() Implements ESRI.ArcGIS.esriSystem.IExtension.Shutdown
        RemoveEvents()
        Me.m_editEvents = Nothing
        Me.m_editor = Nothing
    End Sub

    Public Sub Startup(ByRef initializationData As Object) Implements ESRI.ArcGIS.esriSystem.IExtension.Startup
        Try
            ' Anything other than an Editor is ignored, which leaves the extension with no editor
            ' and no events.
            If TypeOf initializationData Is Editor Then
                Me.m_editor = initializationData
                Me.m_editEvents = m_editor
                m_editLayers = m_editor
                WireEvents()
                ' Builds the generator and definitions at startup, not on the first created
                ' feature; later calls find mUniqueIDGen set and skip the work.
                If mUniqueIDGen Is Nothing Then
                    InitialApUIDGen()
                End If
            End If
        Catch ex As Exception
            ' Startup failures are shown to the user in a message box rather than passed back to
            ' the editor.
            MsgBox(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Works even if Startup never ran. The delegates are cleared in every case, so a later
    ''' Shutdown call only detaches handlers that are still attached.
    ''' </summary>
    Public Sub RemoveEvents()
        If Not Me.m_editEvents Is Nothing Then
            RemoveHandler Me.m_editEvents.OnCreateFeature, dCreateFeature
            RemoveHandler Me.m_editEvents.OnCurrentLayerChanged, dCurrentLayerChanged
            RemoveHandler Me.m_editEvents.OnSketchFinished, dSketchFinished

        End If
        dCreateFeature = Nothing
        dCurrentLayerChanged = Nothing
        dSketchFinished = Nothing
    End Sub

    ''' <summary>
    ''' Swallows every exception, so a failure here leaves the remaining selected features without
    ''' IDs and shows no message.
    ''' </summary>
    Private Sub OnSratchFeatureFinish()
        Dim pFeature As IFeature
        Dim pEnumFeature As IEnumFeature
        Try
            ' Only the task named "Auto-Complete Polygon" is handled. Each feature in the current
            ' edit selection is sent through OnCreateFeature, so those features get IDs exactly as
            ' created features do.
            If m_editor.CurrentTask.Name = "Auto-Complete Polygon" Then
                pEnumFeature = m_editor.EditSelection
                pEnumFeature.Reset()
                pFeature = pEnumFeature.Next()
                Do While Not pFeature Is Nothing
                    OnCreateFeature(pFeature)
                    pFeature = pEnumFeature.Next()
                Loop
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' mUniqueIDsLocal records which workspace entries were merged into mUniqueIDs, so the next
    ''' layer change can take out exactly those entries before merging the new layer's entries.
    ''' </summary>
    Private Sub OnCurrentLayerChanged()
        Dim pFeatureClass As IFeatureClass
        Dim pDataset As IDataset
        Dim pFLayer As IFeatureLayer
        Dim UIDTmp As UniqueID
        Dim pWorkspace As IWorkspace

        Try
            ' Undo step: removing by FieldName takes the previous layer's entries out of the
            ' Shared collection before anything is read from the new layer.
            If Not mUniqueIDsLocal Is Nothing Then
                If mUniqueIDsLocal.Count > 0 Then
                    For Each UIDTmp In mUniqueIDsLocal.Values
                        mUniqueIDs.Remove(UIDTmp.FieldName)
                    Next
                End If
            End If

            pFLayer = m_editLayers.CurrentLayer
            pFeatureClass = pFLayer.FeatureClass
            pDataset = pFeatureClass
            pWorkspace = pDataset.Workspace
            mUniqueIDsLocal = GetLocalUIDs(pWorkspace)
            ' Entries whose FieldName is already in mUniqueIDs, such as configured ones, are
            ' dropped from the local set. Configured definitions therefore win and are never
            ' removed by a later layer change. For example, with HYDROID configured and a
            ' workspace listing HYDROID and FEATUREID, only FEATUREID is merged.
            For Each UIDTmp In mUniqueIDs.Values
                mUniqueIDsLocal.Remove(UIDTmp.FieldName)
            Next
            For Each UIDTmp In mUniqueIDsLocal.Values
                mUniqueIDs.Add(UIDTmp.FieldName, UIDTmp)
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads ID definitions from two optional tables in the workspace and combines them under
    ''' FieldName keys. A missing table, missing field or any error ends that part of the read. The
    ''' caller still receives a possibly empty collection, never Nothing.
    ''' </summary>
    Public Function GetLocalUIDs(ByVal pWorkspace As IWorkspace) As UniqueIDs
        Dim idxID As Integer
        Dim idxLayerKey As Integer
        Dim pCursor As ICursor = Nothing
        Dim pTable As ITable
        Dim pRow As IRow
        Dim UIDData As UniqueID
        Dim UIDGen As ApUIDGen
        GetLocalUIDs = New UniqueIDs
        Try
            UIDGen = UniqueIDServer
            ' From the layer-key table, each row gives FieldName and Name from the ID-field column
            ' and IDName from the layer-key column.
            pTable = ApConfigIDMgr.Try2OpenTable(pWorkspace, UIDGen.TB_LayerKey)
            If Not pTable Is Nothing Then
                Try
                    idxID = pTable.Fields.FindField(UIDGen.FD_IDFLDName)
                    idxLayerKey = pTable.Fields.FindField(UIDGen.FD_LayerKey)
                    ' A -1 "not found" result makes this table be skipped.
                    If idxID >= 0 AndAlso idxLayerKey >= 0 Then
                        ' The cursor is non-recycling, so each row object stays valid after
                        ' NextRow moves on.
                        pCursor = pTable.Search(Nothing, False)
                        pRow = pCursor.NextRow()
                        Dim uidValue As String
                        Dim layerKey As String
                        Do While Not pRow Is Nothing
                            ' CStr throws on a null field value, and the exception ends the scan
                            ' of this table while keeping the rows already added.
                            uidValue = CStr(pRow.Value(idxID))
                            layerKey = CStr(pRow.Value(idxLayerKey))
                            UIDData = New UniqueID
                            UIDData.FieldName = uidValue
                            UIDData.IDName = layerKey
                            UIDData.Name = uidValue
                            GetLocalUIDs.Add(UIDData.FieldName, UIDData)
                            pRow = pCursor.NextRow
                        Loop
                    End If
                Catch ex As Exception

                Finally
                    ' Releases the COM cursor right away so the table is not held open until
                    ' garbage collection.
                    If Not pCursor Is Nothing Then
                        Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If
                End Try
            End If

            ' From the unique-ID table, each row supplies one value that is used as FieldName,
            ' IDName and Name alike.
            pTable = ApConfigIDMgr.Try2OpenTable(pWorkspace, mUniqueIDGen.TB_UniqueID)
            If Not pTable Is Nothing Then
                Try
                    idxID = pTable.Fields.FindField(UIDGen.FD_IDName)
                    If idxID >= 0 Then
                        pCursor = pTable.Search(Nothing, False)
                        pRow = pCursor.NextRow()
                        Dim uidValue As String
                        Dim layerKey As String
                        Do While Not pRow Is Nothing
                            layerKey = CStr(pRow.Value(idxID))
                            uidValue = layerKey
                            UIDData = New UniqueID
                            UIDData.FieldName = uidValue
                            UIDData.IDName = layerKey
                            UIDData.Name = uidValue
                            GetLocalUIDs.Add(UIDData.FieldName, UIDData)
                            pRow = pCursor.NextRow
                        Loop
                    End If
                Catch ex As Exception

                Finally
                    If Not pCursor Is Nothing Then
                        Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If
                End Try
            End If


        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Fills every configured ID field found in the new row. The per-definition try block lets one
    ''' failing definition be logged without stopping the others. The value is assigned to the row
    ''' but not stored here.
    ''' </summary>
    Private Sub OnCreateFeature(ByVal obj As IObject)
        Dim bHasGlobalID As Boolean = False
        Dim _Get_GlobalID_DataBySchema As Boolean
        Dim _Get_GlobalID_HasIDFieldName As Boolean = False
        Dim iUID As Integer
        Dim idxFd As Integer
        Dim pDataset As IDataset
        Dim pFWS As IFeatureWorkspace
        Dim ApUID As ApUIDGen
        Dim pTable As ITable
        Dim pOClass As IObjectClass
        Dim pRow As IRow
        Dim pUID As UniqueID
        Dim pWorkspace As IWorkspace
        Dim UIDKey As String = ""
        Dim FieldName As String = ""
        Dim llrName As String
        Try
            If bEventDisabled Then Exit Sub
            pRow = obj
            pOClass = pRow.Table
            pDataset = pOClass
            pWorkspace = pDataset.Workspace
            ApUID = UniqueIDServer
            llrName = pDataset.Name
            ' The dataset name is reduced with "." as the separator before it is used as the layer
            ' key in ID name lookups.
            llrName = ApConfigBasic.GetBaseName(llrName, ".")
            pFWS = pWorkspace
            ' The workspace layer-key table counts only when it exists and has rows. Whether it
            ' has the ID-field column decides if lookups below pass the definition's FieldName or
            ' an empty key.
            pTable = ApConfigIDMgr.Try2OpenTable(pFWS, ApUID.TB_LayerKey)
            If pTable Is Nothing Then
                bHasGlobalID = False
            ElseIf pTable.RowCount(Nothing) = 0 Then
                bHasGlobalID = False
            Else
                bHasGlobalID = True
                If pTable.Fields.FindField(ApUID.FD_IDFLDName) < 0 Then
                    _Get_GlobalID_HasIDFieldName = False
                Else
                    _Get_GlobalID_HasIDFieldName = True
                End If
            End If
            Dim ConnStr As String
            Dim DBFactory As String
            ' Reading htUniqueIDs builds the definitions on first use, so the loop also works when
            ' Startup did not initialize them.
            If Not htUniqueIDs Is Nothing And htUniqueIDs.Count > 0 Then
                ConnStr = ApUID.DBConnString
                DBFactory = ApUID.DBFactory
                For Each pUID In htUniqueIDs.Values
                    Try
                        idxFd = pRow.Fields.FindField(pUID.FieldName)
                        FieldName = pUID.IDName
                        _Get_GlobalID_DataBySchema = False
                        ' Only a field index above zero gets a value; a definition whose field is
                        ' not in the row is skipped.
                        If idxFd > 0 Then
                            Dim DataSource As String
                            DataSource = pUID.UniqueIDWSURL
                            ' A non-empty web service URL takes priority over every database
                            ' source, and one ID is requested from it.
                            If DataSource <> "" Then
                                iUID = ApUID.GetNextIDWSJS(DataSource, 1)
                            Else
                                Dim DBConn As String
                                Dim UIDFactory As String
                                DBConn = pUID.DBConn
                                UIDFactory = pUID.DBFactory
                                If DBConn <> "" AndAlso UIDFactory <> "" Then
                                    ' The result of CheckLayerKeyTable stays in bHasGlobalID for
                                    ' later definitions in the same loop, including ones that fall
                                    ' through to the workspace branch.
                                    bHasGlobalID = ApUID.CheckLayerKeyTable(DBConn, UIDFactory, _Get_GlobalID_DataBySchema, _Get_GlobalID_HasIDFieldName)
                                    If bHasGlobalID Then
                                        FieldName = ApUID.GetIDName(DBConn, UIDFactory, llrName, pUID.FieldName)
                                    End If
                                    If FieldName = "" Then
                                        FieldName = pUID.IDName
                                    End If
                                    iUID = ApUID.GetNextID(FieldName, 1, DBConn, UIDFactory)
                                Else
                                    ' Workspace branch: the layer-key table maps this layer, and
                                    ' optionally this field, to an ID name. An empty lookup result
                                    ' falls back to the definition's IDName.
                                    If bHasGlobalID Then
                                        If _Get_GlobalID_HasIDFieldName Then
                                            UIDKey = pUID.FieldName
                                        Else
                                            UIDKey = ""
                                        End If
                                        FieldName = ApUID.GetIDName(pTable, llrName, UIDKey)
                                        If FieldName = "" Then
                                            FieldName = pUID.IDName
                                        End If
                                    Else
                                        FieldName = pUID.IDName
                                    End If
                                    ' Last fallback: with no ID name from any source, the HYDROID
                                    ' sequence is used, for example for a definition whose IDName
                                    ' is empty and whose workspace has no layer-key table.
                                    If FieldName = "" Then
                                        FieldName = "HYDROID"
                                    End If
                                    iUID = ApUID.GetNextID(pWorkspace, FieldName, 1)
                                End If
                            End If
                            ' Assigns the number to the row in memory; persisting it is left to
                            ' the edit operation that raised the event.
                            pRow.Value(idxFd) = iUID
                        End If
                    Catch ex As Exception
                        ' The log entry carries the class name and the full exception text, after
                        ' which the loop continues with the next definition.
                        ApConfigBasic.write2Log(Me.GetType.ToString + "-257:" + ex.ToString())
                    End Try

                Next
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log(Me.GetType.ToString + "-360:" + ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Writes a fixed set of generated definitions as XML to the root of drive C and returns how
    ''' many were added.
    ''' </summary>
    Private Function SaveConfig2File(ByVal FileName As String) As Integer
        Dim idxUID As Integer
        Dim UID As UniqueID
        Dim UIDs As New UniqueIDs
        Dim XMlDoc As XmlDocument
        Do
            UID = New UniqueID
            UID.IDName = "NAME" & CStr(idxUID)
            UID.FieldName = "UniqueID" & CStr(idxUID)
            UID.IDMgr = "UniqueIDMgr" & CStr(idxUID)
            UIDs.Add(UID.Name, UID)
            idxUID = idxUID + 1
            ' idxUID goes 0, 1, 2 before the exit test passes, so three entries are built, for
            ' example NAME0, UniqueID0 and UniqueIDMgr0.
            If idxUID > 2 Then
                Exit Do
            End If
        Loop
        XMlDoc = UIDs.ToXMLDoc(Nothing)
        XMlDoc.Save("c:\" & FileName)
        SaveConfig2File = UIDs.Count

    End Function


    ''' <summary>
    ''' One generator per process, shared by every instance; it is created only by InitialApUIDGen.
    ''' </summary>
    Private Shared mUniqueIDGen As ApUIDGen

    ''' <summary>
    ''' Creates the generator and definitions on first access, so callers always get the Shared
    ''' instance.
    ''' </summary>
    Public ReadOnly Property UniqueIDServer() As ApUIDGen
        Get

            If mUniqueIDGen Is Nothing Then
                InitialApUIDGen()
            End If
            UniqueIDServer = mUniqueIDGen
        End Get
    End Property

    Public Function GetExePath() As String
        Return ApConfigBasic.GetDllPath()
    End Function
    ''' <summary>
    ''' Builds a multi-line name=value report of paths, logging state, table and field names, the
    ''' definitions as XML and the generator's own report.
    ''' </summary>
    Public Function GetConfigReport() As String
        GetConfigReport = "ExePath=" + GetExePath()
        GetConfigReport = GetConfigReport + vbCrLf + "LogFileName=" + ApConfigBasic.LogFileName
        GetConfigReport = GetConfigReport + vbCrLf + "ConfigInfo=" + ApConfigIDMgr.ConfigInfo
        GetConfigReport = GetConfigReport + vbCrLf + "DebugLevel=" + CStr(ApConfigIDMgr.DebugLevel)
        GetConfigReport = GetConfigReport + vbCrLf + "LogFileOpened=" + CStr(ApConfigBasic.LogFileOpened)
        GetConfigReport = GetConfigReport + vbCrLf + "EventDisabled=" + CStr(Me.EventDisabled)
        GetConfigReport = GetConfigReport + vbCrLf + "TB_UniqueID=" + ApConfigIDMgr.TB_UniqueID
        GetConfigReport = GetConfigReport + vbCrLf + "FD_IDName=" + ApConfigIDMgr.FD_IDName
        ' The label reads FD_LastName, but the value shown is FD_LastID.
        GetConfigReport = GetConfigReport + vbCrLf + "FD_LastName=" + ApConfigIDMgr.FD_LastID
        GetConfigReport = GetConfigReport + vbCrLf + "ConfigNodeName=" + ApConfigIDMgr.ConfigNodeName
        ' Reading htUniqueIDs here may run initialization as a side effect of asking for the
        ' report.
        GetConfigReport = GetConfigReport + vbCrLf + "UniqueIDs.XML=" + Me.htUniqueIDs.ToXMLString()
        If Not UniqueIDServer Is Nothing Then
            GetConfigReport = GetConfigReport + vbCrLf + UniqueIDServer.GetConfigReport()
        End If
    End Function
    ''' <summary>
    ''' Runs only while no generator exists. It creates the generator before LoadConfig, because
    ''' LoadConfig writes settings onto it, and then applies ApConfigIDMgr overrides and opens the
    ''' log. The result is False when LoadConfig found nothing or the log could not be opened, even
    ''' though defaults were added.
    ''' </summary>
    Public Function InitialApUIDGen() As Boolean
        InitialApUIDGen = True
        If mUniqueIDGen Is Nothing Then
            mUniqueIDGen = New ApUIDGen
            InitialApUIDGen = LoadConfig()
            ' The empty branches send a failed load, a missing collection and an empty collection
            ' to AddDefaultUniqueIDs. Only a non-empty collection jumps past it.
            If InitialApUIDGen = False Then
            ElseIf htUniqueIDs Is Nothing Then
            ElseIf htUniqueIDs.Count = 0 Then
            Else
                GoTo SetApUIDGen
            End If
            AddDefaultUniqueIDs()
SetApUIDGen:
            ' Each non-empty ApConfigIDMgr value replaces the generator's own setting, and empty
            ' values leave it unchanged.
            If ApConfigIDMgr.TB_UniqueID <> "" Then
                mUniqueIDGen.TB_UniqueID = ApConfigIDMgr.TB_UniqueID
            End If
            If ApConfigIDMgr.FD_IDName <> "" Then
                mUniqueIDGen.FD_IDName = ApConfigIDMgr.FD_IDName
            End If
            If ApConfigIDMgr.FD_LastID <> "" Then
                mUniqueIDGen.FD_LastID = ApConfigIDMgr.FD_LastID
            End If
            ' This runs after LoadConfig, so an ApConfigIDMgr connection string overrides the one
            ' from app settings, and the factory is replaced along with it even when the factory
            ' is empty.
            If ApConfigIDMgr.DBConnString <> "" Then
                mUniqueIDGen.DBConnString = ApConfigIDMgr.DBConnString
                mUniqueIDGen.DBFactory = ApConfigIDMgr.DBFactory
            End If
            If ApConfigBasic.LogFileName <> "" Then
                Try
                    Dim idxLogFolder As Integer
                    Dim LogFolder As String
                    LogFolder = ApConfigBasic.GetFilePath(ApConfigBasic.LogFileName)
                    ' The search is case-sensitive. If the folder is D:\App\LogFiles\, InStr
                    ' returns 8 and Left keeps D:\App\, so the UID log is opened beside the
                    ' LogFiles folder rather than inside it.
                    idxLogFolder = InStr(LogFolder, "LogFiles", CompareMethod.Binary)
                    If idxLogFolder > 0 Then
                        LogFolder = Left(LogFolder, idxLogFolder - 1)
                    End If
                    mUniqueIDGen.OpenLogFile("UID", LogFolder)
                Catch ex As Exception
                    ApConfigBasic.write2Log(Me.GetType.ToString + "-425:" + ex.Message)
                    InitialApUIDGen = False
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the ESRI.PRIREFEN.UIDS app setting. Entries are split on "|" and fields on ",", in the
    ''' order field name, ID name, name, DB factory, DB connection, web service URL. Fields past the
    ''' sixth are ignored, and values are not trimmed. Because of the split, a connection string or
    ''' URL given here cannot contain "," or "|". Returns True only when at least one entry was
    ''' added.
    ''' </summary>
    Public Function LoadConfig() As Boolean
        Dim UID() As String
        Dim sUIDs() As String
        Dim nUIDs As Integer
        Dim idxUIDs As Integer
        Dim idxUID As Integer
        Dim UIDData As UniqueID
        Dim DBConn As String = ""
        Dim DBFactory As String = ""
        Dim sUID As String
        Dim UIDsSetting As String
        Dim UID_WS As String

        Try
            ' Each call replaces the Shared collection, so entries from an earlier load or from
            ' layer merges are dropped.
            mUniqueIDs = New UniqueIDs
            DBFactory = ConfigurationManager.AppSettings("ESRI.PRIREFEN.DBFACTORY")
            DBConn = ConfigurationManager.AppSettings("ESRI.PRIREFEN.DBCONN")
            UID_WS = ConfigurationManager.AppSettings("ESRI.PRIREFEN.UNIQUEID_WS_URL")
            UIDsSetting = ConfigurationManager.AppSettings("ESRI.PRIREFEN.UIDS")
            If Not UIDsSetting Is Nothing Then
                If UIDsSetting.Trim.Length > 0 Then
                    'UidName,IDName,Name,DBFactory,DBConnectionString | UidName2,IDName2,NAme,DBFactory,DBConnectionString
                    'Parse sUIDs(String Array)
                    sUIDs = UIDsSetting.Split("|")
                    nUIDs = sUIDs.Length
                    For idxUIDs = 0 To nUIDs - 1
                        Try
                            sUID = sUIDs(idxUIDs)
                            UID = sUID.Split(",")
                            UIDData = New UniqueID
                            For idxUID = 0 To UID.Length - 1
                                Select Case idxUID
                                    Case 0
                                        UIDData.FieldName = UID(idxUID)
                                    Case 1
                                        UIDData.IDName = UID(idxUID)
                                    Case 2
                                        UIDData.Name = UID(idxUID)
                                    Case 3
                                        ' A blank or whitespace-only factory or connection becomes
                                        ' empty, which lets the global default fill it below.
                                        UIDData.DBFactory = IIf(Trim(UID(idxUID)).Length = 0, "", UID(idxUID))
                                    Case 4
                                        UIDData.DBConn = IIf(Trim(UID(idxUID)).Length = 0, "", UID(idxUID))
                                    Case 5
                                        UIDData.UniqueIDWSURL = UID(idxUID)
                                End Select
                                ' Checked after every field, so an entry with an empty or missing
                                ' name field takes its FieldName. For example, "FID,HYDROID" gets
                                ' Name FID.
                                If UIDData.Name = "" Then
                                    UIDData.Name = UIDData.FieldName
                                End If
                            Next
                            Try
                                ' Global DB factory, connection and web service settings act as
                                ' defaults only for entries that left those fields empty.
                                If Not DBFactory Is Nothing Then
                                    If DBFactory.Trim().Length > 0 Then
                                        If UIDData.DBFactory = "" Then UIDData.DBFactory = DBFactory
                                    End If
                                End If
                                If Not DBConn Is Nothing Then
                                    If DBConn.Trim().Length > 0 Then
                                        If UIDData.DBConn = "" Then UIDData.DBConn = DBConn
                                    End If
                                End If
                                If Not UID_WS Is Nothing Then
                                    If UID_WS.Trim().Length > 0 Then
                                        If UIDData.UniqueIDWSURL = "" Then UIDData.UniqueIDWSURL = UID_WS
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                            ' An entry that throws, for example while being added, is skipped and
                            ' the remaining entries are still read.
                            mUniqueIDs.Add(UIDData.FieldName, UIDData)
                        Catch ex As Exception
                        End Try
                    Next

                    ' These globals reach the generator only when the UIDS setting is non-empty,
                    ' because this block sits inside that check.
                    If Not DBFactory Is Nothing Then
                        If DBFactory.Trim().Length > 0 Then
                            mUniqueIDGen.DBFactory = DBFactory
                        End If
                    End If
                    If Not DBConn Is Nothing Then
                        If DBConn.Trim().Length > 0 Then
                            mUniqueIDGen.DBConnString = DBConn
                        End If
                    End If
                    If Not UID_WS Is Nothing Then
                        If UID_WS.Trim().Length > 0 Then
                            mUniqueIDGen.UniqueIDWSURL = UID_WS
                        End If
                    End If
                End If
            End If
            If mUniqueIDs.Count > 0 Then
                LoadConfig = True
            Else
                LoadConfig = False
            End If
        Catch ex As Exception
            LoadConfig = False
        End Try


    End Function

    ''' <summary>
    ''' Returns the Shared definition collection, creating it on first use.
    ''' </summary>
    Public Function GetSupportedUIDs(Optional ByVal sXMLFile As String = "") As UniqueIDs
        GetSupportedUIDs = htUniqueIDs
    End Function
    ''' <summary>
    ''' Holds the definitions used by every instance; configured entries and entries merged from the
    ''' current layer's workspace live here together, keyed by FieldName.
    ''' </summary>
    Public Shared mUniqueIDs As UniqueIDs

    ''' <summary>
    ''' The getter runs InitialApUIDGen only when the collection is Nothing. If the generator
    ''' already exists, that call does nothing and the getter can still return Nothing.
    ''' </summary>
    Public Property htUniqueIDs() As UniqueIDs
        Get
            If mUniqueIDs Is Nothing Then
                InitialApUIDGen()
            End If
            htUniqueIDs = mUniqueIDs
        End Get
        Set(ByVal value As UniqueIDs)
            mUniqueIDs = value
        End Set
    End Property

    ''' <summary>
    ''' Adds the HYDROID definition only when the collection is missing or empty, so configured
    ''' entries are never replaced. It returns False only if adding throws.
    ''' </summary>
    Public Function AddDefaultUniqueIDs() As Boolean
        AddDefaultUniqueIDs = True
        Try
            If mUniqueIDs Is Nothing OrElse mUniqueIDs.Count = 0 Then
                mUniqueIDs = New UniqueIDs
                Dim UIDs As UniqueID = New UniqueID
                UIDs.Name = "HYDROID"
                UIDs.IDName = "HYDROID"
                UIDs.FieldName = "HYDROID"
                ApConfigBasic.HashtableAddValue(mUniqueIDs, UIDs.FieldName, UIDs, True)
            End If
            AddDefaultUniqueIDs = True
        Catch ex As Exception
            AddDefaultUniqueIDs = False
        End Try
    End Function

End Class
