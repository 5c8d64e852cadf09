' Acts as an ArcGIS editor extension that tracks which unique-ID definitions apply while editing.
' Startup receives the editor, keeps its edit-event and layer interfaces, calls WireEvents, and
' lazily builds the shared ApUIDGen through InitialApUIDGen. That call fills mUniqueIDs from app
' settings through LoadConfig, or with a single HYDROID default. When the current layer changes,
' IDs read from tables in that layer's workspace are merged into mUniqueIDs and withdrawn again on
' the next change. Both htUniqueIDs and UniqueIDServer start initialization on first access, so
' either one can come first.
Imports System.Runtime.InteropServices
Imports System.Configuration
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.PRIREFEN.ApUniqueIDMgr
<ComClass("782b3683-0025-4450-bdd8-fee9250996c8", "f38b1bbd-8a1a-413c-bccf-da45f1621e85", "ee79412f-d517-40fa-b93b-bf22c99dd1d9"), ProgId("ESRI.PRIREFEN.ApUniqueIDMgrExt.UniqueIDMgr")> _
Partial Public Class UniqueIDMgr
    Implements IExtension

#Region "Component Category Registration"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class to the editor extension
    ''' category, so the ArcGIS editor loads it.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Runs when the assembly is unregistered for COM and removes the category entry added at
    ''' registration.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces in String.Format, so a GUID g gives the key
        ' HKEY_CLASSES_ROOT\CLSID\{g}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        EditorExtensions.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        EditorExtensions.Unregister(regKey)

    End Sub

#End Region
    ''' <summary>
    ''' The flag starts as False; in this class it is only read and written through EventDisabled
    ''' and DisableEvent.
    ''' </summary>
    Public Sub New()
        bEventDisabled = False
    End Sub
    Public Property EventDisabled As Boolean
        Get
            Return bEventDisabled
        End Get
        Set(value As Boolean)
            bEventDisabled = value
        End Set
    End Property
    ''' <summary>
    ''' Has the same effect as setting EventDisabled.
    ''' </summary>
    Public Sub DisableEvent(ByVal bDisable As Boolean)
        bEventDisabled = bDisable
    End Sub
    Public ReadOnly Property Name() As String Implements IExtension.Name
        Get
            ' Returns the runtime class name, which is "UniqueIDMgr" unless the class is
            ' subclassed.
            Return Me.GetType().Name
        End Get
    End Property
    ''' <summary>
    ''' Handlers are detached before the editor references are cleared, so no edit event reaches the
    ''' extension after shutdown; m_editLayers is left as it is.
    ''' </summary>
    Public Sub Shutdown() Implements IExtension.Shutdown

        RemoveEvents()
        m_editEvents = Nothing
        m_editor = Nothing
    End Sub
    Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
        Try
            ' Only an Editor object activates the extension; any other initializationData leaves
            ' it with no editor references and no handlers.
            If TypeOf initializationData Is ESRI.ArcGIS.Editor.Editor Then
                m_editor = CType(initializationData, IEditor)
                ' The same editor object is cast to its event and layer interfaces; a failed cast
                ' is caught and shown in a message box.
                m_editEvents = CType(m_editor, IEditEvents_Event)
                m_editLayers = CType(m_editor, IEditLayers)
                WireEvents()
                ' The generator is built once, and later Startup calls reuse it.
                If mUniqueIDGen Is Nothing Then InitialApUIDGen()
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Can run before any wiring: handler removal is skipped while m_editEvents is Nothing, and the
    ''' delegate fields are cleared in either case.
    ''' </summary>
    Public Sub RemoveEvents()
        If m_editEvents IsNot Nothing Then

            RemoveHandler m_editEvents.OnCreateFeature, dCreateFeature
            RemoveHandler m_editEvents.OnCurrentLayerChanged, dCurrentLayerChanged
            RemoveHandler m_editEvents.OnSketchFinished, dSketchFinished

        End If
        dCreateFeature = Nothing
        dCurrentLayerChanged = Nothing
        dSketchFinished = Nothing
    End Sub
    ''' <summary>
    ''' Only the task named "Auto-Complete Polygon" is handled. Every feature in the edit selection
    ''' goes to OnCreateFeature in turn, and other tasks are ignored. Any error, such as a null
    ''' current task, is swallowed.
    ''' </summary>
    Private Sub OnSratchFeatureFinish()
        Try
            If m_editor.CurrentTask.Name = "Auto-Complete Polygon" Then
                Dim pEnumFeature As IEnumFeature = m_editor.EditSelection
                ' Reset puts the enumerator before the first feature, so the loop visits the whole
                ' selection.
                pEnumFeature.Reset()
                Dim pFeature As IFeature = pEnumFeature.Next
                While pFeature IsNot Nothing
                    OnCreateFeature(pFeature)
                    pFeature = pEnumFeature.Next
                End While
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Keeps mUniqueIDs equal to the configured IDs plus the current workspace's local IDs. It
    ''' first removes, by FieldName, the local entries that were added for the previous layer.
    ''' </summary>
    Private Sub OnCurrentLayerChanged()
        Try
            If mUniqueIDsLocal IsNot Nothing AndAlso mUniqueIDsLocal.Count > 0 Then
                For Each pUniqueID As UniqueID In mUniqueIDsLocal.Values
                    mUniqueIDs.Remove(pUniqueID.FieldName)
                Next
            End If
            ' With no current layer this line throws. The catch then leaves mUniqueIDs without
            ' local entries, while mUniqueIDsLocal still holds the old set, which the next change
            ' removes again.
            Dim pWorkspace As IWorkspace = CType(m_editLayers.CurrentLayer.FeatureClass, IDataset).Workspace
            mUniqueIDsLocal = GetLocalUIDs(pWorkspace)
            ' Local names that are already configured are dropped, so the configured entry wins
            ' and the Add below meets no duplicate key. For example, config {HYDROID} with
            ' workspace {HYDROID, PARCELID} gives local {PARCELID} and mUniqueIDs {HYDROID,
            ' PARCELID}.
            For Each pUniqueID As UniqueID In mUniqueIDs.Values
                mUniqueIDsLocal.Remove(pUniqueID.FieldName)
            Next
            For Each pUniqueID As UniqueID In mUniqueIDsLocal.Values
                mUniqueIDs.Add(pUniqueID.FieldName, pUniqueID)
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reads two optional tables named by the generator. TB_LayerKey rows give FieldName and Name
    ''' from FD_IDFLDName, and IDName from FD_LayerKey. TB_UniqueID rows give all three from
    ''' FD_IDName. A missing table or field, or a failing row, only ends reading of that table. The
    ''' result can be empty but is never Nothing.
    ''' </summary>
    Public Function GetLocalUIDs(ByVal pWorkspace As IWorkspace) As UniqueIDs
        Dim pUniqueIDs As New UniqueIDs
        Dim pCursor As ICursor = Nothing
        Try
            ' UniqueIDServer builds the generator if needed, so the mUniqueIDGen used for the
            ' second table is this same object.
            Dim pGen As ApUIDGen = Me.UniqueIDServer
            Dim pTable As ITable = ApConfigIDMgr.Try2OpenTable(CType(pWorkspace, IFeatureWorkspace), pGen.TB_LayerKey)
            If pTable IsNot Nothing Then
                Dim pUniqueID As UniqueID
                Dim iFDIDName As Integer
                Dim iFDIDName2 As Integer
                Dim sIDName As String, sLocalKey As String
                Try
                    iFDIDName = pTable.Fields.FindField(pGen.FD_IDFLDName)
                    iFDIDName2 = pTable.Fields.FindField(pGen.FD_LayerKey)
                    If iFDIDName >= 0 AndAlso iFDIDName2 >= 0 Then
                        ' A Nothing filter returns every row, through a non-recycling cursor.
                        pCursor = pTable.Search(Nothing, False)
                        Dim prow As IRow = pCursor.NextRow
                        While prow IsNot Nothing
                            ' CStr throws on a DBNull value, which ends this table at that row;
                            ' rows read before it stay in the result.
                            sIDName = CStr(prow.Value(iFDIDName))
                            sLocalKey = CStr(prow.Value(iFDIDName2))
                            pUniqueID = New UniqueID
                            pUniqueID.FieldName = sIDName
                            pUniqueID.IDName = sLocalKey
                            pUniqueID.Name = sIDName
                            ' Entries are keyed by FieldName, the same key OnCurrentLayerChanged
                            ' uses to add and remove them.
                            pUniqueIDs.Add(pUniqueID.FieldName, pUniqueID)
                            prow = pCursor.NextRow
                        End While
                    End If
                Catch ex As Exception
                Finally
                    If pCursor IsNot Nothing Then
                        ' The COM cursor is released at once rather than at garbage collection.
                        ' Resetting pCursor keeps the second table's Finally from releasing it
                        ' again.
                        Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If
                End Try
            End If

            Dim pTable2 As ITable = ApConfigIDMgr.Try2OpenTable(CType(pWorkspace, IFeatureWorkspace), mUniqueIDGen.TB_UniqueID)
            If pTable2 IsNot Nothing Then
                Dim pUniqueID As UniqueID
                Dim iFDIDName2 As Integer
                Dim sIDName As String, sLocalKey As String
                Try

                    iFDIDName2 = pTable2.Fields.FindField(pGen.FD_IDName)
                    If iFDIDName2 > 0 Then
                        pCursor = pTable2.Search(Nothing, False)
                        Dim prow As IRow = pCursor.NextRow
                        While prow IsNot Nothing
                            sIDName = CStr(prow.Value(iFDIDName2))
                            ' Entries from this table use the ID name as field name, local key and
                            ' display name alike.
                            sLocalKey = sIDName
                            pUniqueID = New UniqueID
                            pUniqueID.FieldName = sLocalKey
                            pUniqueID.IDName = sIDName
                            pUniqueID.Name = sLocalKey
                            pUniqueIDs.Add(pUniqueID.FieldName, pUniqueID)
                            prow = pCursor.NextRow
                        End While
                    End If
                Catch ex As Exception
                Finally
                    If pCursor IsNot Nothing Then
                        Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If

                End Try
            End If

        Catch ex As Exception
        End Try
        Return pUniqueIDs
    End Function
    ''' <summary>
    ''' Builds three sample entries numbered 0 to 2 and saves them as XML under FileName at the root
    ''' of the C: drive. Returns the number of entries the collection holds.
    ''' </summary>
    Private Function SaveConfig2File(ByVal FileName As String) As Integer
        Dim pUniqueIDs As New UniqueIDs
        For iIndex As Integer = 0 To 2
            Dim pUniqueID As New UniqueID
            pUniqueID.IDName = "NAME" & iIndex
            pUniqueID.FieldName = "UniqueID" & iIndex
            pUniqueID.IDMgr = "UniqueIDMgr" & iIndex

            pUniqueIDs.Add(pUniqueID.Name, pUniqueID)
        Next
        Dim pDoc As System.Xml.XmlDocument = pUniqueIDs.ToXMLDoc(Nothing)
        pDoc.Save("c:\" & FileName)
        Return pUniqueIDs.Count
    End Function
    ''' <summary>
    ''' The generator is created on first read.
    ''' </summary>
    Public ReadOnly Property UniqueIDServer As ApUIDGen
        Get
            If mUniqueIDGen Is Nothing Then InitialApUIDGen()
            Return mUniqueIDGen
        End Get

    End Property
    Public Function GetExePath() As String
        Return ApConfigBasic.GetDllPath()
    End Function
    ''' <summary>
    ''' Returns one line per setting: paths, config values, the ID list as XML, then the generator's
    ''' own report. Reading htUniqueIDs and UniqueIDServer here can start initialization.
    ''' </summary>
    Public Function GetConfigReport() As String
        Dim sReport As String = "ExePath=" & GetExePath()
        sReport &= vbCrLf & "LogFileName=" & ApConfigBasic.LogFileName
        sReport &= vbCrLf & "ConfigInfo=" & ApConfigIDMgr.ConfigInfo
        sReport &= vbCrLf & "DebugLevel=" & ApConfigIDMgr.DebugLevel
        sReport &= vbCrLf & "LogFileOpened=" & ApConfigBasic.LogFileOpened
        sReport &= vbCrLf & "EventDisabled=" & EventDisabled

        sReport &= vbCrLf & "TB_UniqueID=" & ApConfigIDMgr.TB_UniqueID
        sReport &= vbCrLf & "FD_IDName=" & ApConfigIDMgr.FD_IDName
        sReport &= vbCrLf & "FD_LastName=" & ApConfigIDMgr.FD_LastID
        sReport &= vbCrLf & "ConfigNodeName=" & ApConfigIDMgr.ConfigNodeName
        sReport &= vbCrLf & "UniqueIDs.XML=" & htUniqueIDs.ToXMLString()
        If Me.UniqueIDServer IsNot Nothing Then sReport &= vbCrLf & Me.UniqueIDServer.GetConfigReport()
        Return sReport
    End Function

    ''' <summary>
    ''' The order matters. The generator exists before LoadConfig, which may set its connection
    ''' fields. Defaults are added when nothing loaded. ApConfigIDMgr values then override table and
    ''' field names, and its connection string and factory when the string is non-empty. Returns
    ''' False if config failed or the log could not open. A repeat call does nothing and returns
    ''' True.
    ''' </summary>
    Public Function InitialApUIDGen() As Boolean
        Dim bRet As Boolean = True
        If mUniqueIDGen Is Nothing Then
            mUniqueIDGen = New ApUIDGen
            bRet = LoadConfig()
            ' The HYDROID default is used when loading failed or produced no entries.
            If bRet = False OrElse htUniqueIDs Is Nothing OrElse htUniqueIDs.Count = 0 Then
                AddDefaultUniqueIDs()
            End If

            If ApConfigIDMgr.TB_UniqueID <> "" Then mUniqueIDGen.TB_UniqueID = ApConfigIDMgr.TB_UniqueID
            If ApConfigIDMgr.FD_IDName <> "" Then mUniqueIDGen.FD_IDName = ApConfigIDMgr.FD_IDName
            If ApConfigIDMgr.FD_LastID <> "" Then mUniqueIDGen.FD_LastID = ApConfigIDMgr.FD_LastID
            If ApConfigIDMgr.DBConnString <> "" Then
                mUniqueIDGen.DBConnString = ApConfigIDMgr.DBConnString
                mUniqueIDGen.DBFactory = ApConfigIDMgr.DBFactory
            End If
            If ApConfigBasic.LogFileName <> "" Then
                Try
                    Dim sPath As String = ApConfigBasic.GetFilePath(ApConfigBasic.LogFileName)
                    ' Cuts the path at "LogFiles", so C:\App\LogFiles\x.log becomes C:\App\ and
                    ' the "UID" log opens under that parent folder.
                    Dim iPos As Integer = InStr(sPath, "LogFiles")
                    If iPos > 0 Then sPath = Left(sPath, iPos - 1)
                    mUniqueIDGen.OpenLogFile("UID", sPath)
                Catch ex As Exception
                    ApConfigBasic.write2Log(Me.GetType.ToString & "-425:" & ex.Message)
                    bRet = False
                End Try
            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Reads the ESRI.PRIREFEN.UIDS setting as "|"-separated entries. Each entry is a comma list of
    ''' FieldName, IDName, Name, DBFactory, DBConn and service URL, and any further fields are
    ''' ignored. For example, "HYDROID,HID" gives Name HYDROID, because an empty Name falls back to
    ''' FieldName. Returns True only if at least one entry was added.
    ''' </summary>
    Public Function LoadConfig() As Boolean
        Dim sLayerName As String = ""
        Dim XMLString() As String
        Dim sDBCONN As String = ""
        Dim sDBFACTORY As String = ""
        Dim sUniqueIDWSURL As String = ""

        Try
            ' The collection is replaced before anything is read, so earlier entries, local ones
            ' included, are dropped even when loading fails.
            mUniqueIDs = New UniqueIDs
            sDBFACTORY = ConfigurationManager.AppSettings("ESRI.PRIREFEN.DBFACTORY")
            sDBCONN = ConfigurationManager.AppSettings("ESRI.PRIREFEN.DBCONN")
            sUniqueIDWSURL = ConfigurationManager.AppSettings("ESRI.PRIREFEN.UNIQUEID_WS_URL")

            sLayerName = ConfigurationManager.AppSettings("ESRI.PRIREFEN.UIDS")
            If sLayerName IsNot Nothing AndAlso sLayerName.Trim.Length > 0 Then
                XMLString = sLayerName.Split("|".ToCharArray)
                Dim i As Integer
                For i = 0 To XMLString.Length - 1
                    Try
                        Dim sKV() As String = XMLString(i).Split(",".ToCharArray)
                        Dim pUniqueID As New UniqueID
                        Dim j As Integer
                        For j = 0 To sKV.Length - 1
                            Select Case j
                                Case 0 : pUniqueID.FieldName = sKV(j)
                                Case 1 : pUniqueID.IDName = sKV(j)
                                Case 2 : pUniqueID.Name = sKV(j)
                                ' Whitespace-only values become "", so the global settings below
                                ' fill them in.
                                Case 3 : pUniqueID.DBFactory = CStr(IIf(Trim(sKV(j)).Length = 0, "", sKV(j)))
                                Case 4 : pUniqueID.DBConn = CStr(IIf(Trim(sKV(j)).Length = 0, "", sKV(j)))
                                Case 5 : pUniqueID.UniqueIDWSURL = sKV(j)
                                Case Else
                            End Select
                            If pUniqueID.Name = "" Then pUniqueID.Name = pUniqueID.FieldName
                        Next
                        Try ' in case of old style UID configuration that doesn't do DBConn and DBFactory
                            If sDBFACTORY IsNot Nothing AndAlso sDBFACTORY.Trim.Length > 0 Then
                                If pUniqueID.DBFactory = "" Then pUniqueID.DBFactory = sDBFACTORY
                            End If
                            If sDBCONN IsNot Nothing AndAlso sDBCONN.Trim.Length > 0 Then
                                If pUniqueID.DBConn = "" Then pUniqueID.DBConn = sDBCONN
                            End If
                            If sUniqueIDWSURL IsNot Nothing AndAlso sUniqueIDWSURL.Trim.Length > 0 Then
                                If pUniqueID.UniqueIDWSURL = "" Then pUniqueID.UniqueIDWSURL = sUniqueIDWSURL
                            End If
                        Catch ex As Exception

                        End Try
                        ' Entries are keyed by FieldName; an entry that throws is skipped and the
                        ' rest still load.
                        mUniqueIDs.Add(pUniqueID.FieldName, pUniqueID)
                    Catch ex As Exception

                    End Try
                Next
                ' The global settings reach the generator only when the UIDS setting itself is
                ' non-empty.
                If sDBFACTORY IsNot Nothing AndAlso sDBFACTORY.Trim.Length > 0 Then mUniqueIDGen.DBFactory = sDBFACTORY
                If sDBCONN IsNot Nothing AndAlso sDBCONN.Trim.Length > 0 Then mUniqueIDGen.DBConnString = sDBCONN
                If sUniqueIDWSURL IsNot Nothing AndAlso sUniqueIDWSURL.Trim.Length > 0 Then mUniqueIDGen.UniqueIDWSURL = sUniqueIDWSURL
            End If
            Return mUniqueIDs.Count > 0
        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' sXMLFile is ignored; the method returns the same collection as htUniqueIDs.
    ''' </summary>
    Public Function GetSupportedUIDs(Optional ByVal sXMLFile As String = "") As UniqueIDs
        Return htUniqueIDs
    End Function
    Public Property htUniqueIDs() As UniqueIDs
        Get
            ' Only a Nothing collection starts full initialization; the setter replaces the
            ' collection without touching the generator.
            If mUniqueIDs Is Nothing Then InitialApUIDGen()
            Return mUniqueIDs
        End Get
        Set(ByVal Value As UniqueIDs)
            mUniqueIDs = Value
        End Set
    End Property
    ''' <summary>
    ''' Adds one HYDROID entry, with name, ID name and field all set to HYDROID, only when the
    ''' collection is missing or empty, so loaded config is never overwritten. Returns False only if
    ''' the add throws.
    ''' </summary>
    Public Function AddDefaultUniqueIDs() As Boolean
        Dim bRet As Boolean = True
        Try
            If mUniqueIDs Is Nothing OrElse mUniqueIDs.Count = 0 Then
                mUniqueIDs = New UniqueIDs

                Dim pUniqueID As New UniqueID
                pUniqueID.Name = "HYDROID"
                pUniqueID.IDName = "HYDROID"
                pUniqueID.FieldName = "HYDROID"
                ApConfigBasic.HashtableAddValue(mUniqueIDs, pUniqueID.FieldName, pUniqueID, True)
            End If
            bRet = True
        Catch ex As Exception
            bRet = False
        End Try
        Return bRet
    End Function
End Class
