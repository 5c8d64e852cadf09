' Assigns unique integer IDs to newly created features during an ArcGIS edit session, acting as an
' editor extension registered under the editor-extension COM category. Startup keeps the editor,
' hooks its create-feature event and lazily builds the ApUIDGen generator and the list of UniqueID
' series from application settings, falling back to a single HYDROID series. For each created
' feature, every configured series whose field is on the row gets its next number, drawn either
' from a series-specific database or from the feature's own workspace. A layer key table can map
' layer and field to a series name. The generator and series list are created on first access, so
' InitialApUIDGen must build the generator before LoadConfig writes into it.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.PRIREFEN.ApUniqueIDMgr

<ComClass(UniqueIDMgr.ClassId, UniqueIDMgr.InterfaceId, UniqueIDMgr.EventsId), ProgId("ESRI.PRIREFEN.ApUniqueIDMgrExt.UniqueIDMgr")> _
Partial Public Class UniqueIDMgr
    Implements IExtension

#Region "COM Registration"

  ''' <summary>
  ''' Required method for ArcGIS Component Category Registration
  ''' </summary>
  <ComRegisterFunction(), ComVisible(False)> _
Public Shared Sub RegisterFunction(ByVal registerType As Type)
    ' Registration only records the class under the editor-extension category, so the editor loads
    ' it at session start.
    ArcGISCategoryRegistration(registerType)
  End Sub

  ''' <summary>
  ''' Required method for ArcGIS Component Category unregistration
  ''' </summary>
  <ComUnregisterFunction(), ComVisible(False)> _
  Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    ArcGISCategoryUnregistration(registerType)
  End Sub

  Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
    ' The doubled braces in the format string emit literal braces, giving a key such as
    ' HKEY_CLASSES_ROOT\CLSID\{guid}.
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    EditorExtensions.Register(regKey)

  End Sub
  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    EditorExtensions.Unregister(regKey)

  End Sub

#End Region

  ''' <summary>
  ''' These three GUIDs are the COM identities the ComClass attribute gives the class, its interface
  ''' and its event interface; changing them breaks existing registrations.
  ''' </summary>
  Public Const ClassId As String = "782b3683-0025-4450-bdd8-fee9250996c8"
  Public Const InterfaceId As String = "f38b1bbd-8a1a-413c-bccf-da45f1621e85"
  Public Const EventsId As String = "ee79412f-d517-40fa-b93b-bf22c99dd1d9"


#Region "Member Variables"
  Private m_application As Application

  ''' <summary>
  ''' EventDisabled and DisableEvent set the same flag; while it is True, OnCreateFeature returns
  ''' without assigning any IDs.
  ''' </summary>
  Public Property EventDisabled() As Boolean
    Get
      Return bEventDisabled
    End Get
    Set(ByVal Value As Boolean)
      bEventDisabled = Value
    End Set
  End Property
  Public Sub DisableEvent(ByVal bDisable As Boolean)
    bEventDisabled = bDisable
  End Sub
#End Region

  ReadOnly Property Name() As String Implements IExtension.Name
    Get
      ' Returns the runtime type name, so a subclass would report its own name.
      Return Me.GetType().Name
    End Get
  End Property

  Sub Shutdown() Implements IExtension.Shutdown

    ' Handlers must be removed before m_editEvents is cleared, because RemoveEvents needs that
    ' reference to unhook.
    RemoveEvents()

    m_editEvents = Nothing
    m_editor = Nothing
  End Sub

  Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
    Try
      ' Only an Editor argument starts the extension; any other initialization data leaves it idle
      ' with no events wired.
      If TypeOf initializationData Is Editor Then
        m_editor = initializationData
        m_editEvents = m_editor
        WireEvents()
        If mUniqueIDGen Is Nothing Then
          InitialApUIDGen()
        End If
      End If
    Catch ex As Exception
      ' Startup failures are shown to the user rather than raised to the host application.
      MsgBox(ex.ToString)
    End Try

  End Sub

  Public Sub RemoveEvents()
    ' Without an event source the handler cannot be removed, but the delegate is still cleared so
    ' it is not reused.
    If m_editEvents IsNot Nothing Then
      RemoveHandler m_editEvents.OnCreateFeature, dCreateFeature
    End If
    dCreateFeature = Nothing
  End Sub

  ''' <summary>
  ''' Runs for each new feature and writes one ID into every configured field present on the row; a
  ''' failure in one series is logged and the remaining series continue.
  ''' </summary>
  Private Sub OnCreateFeature(ByVal obj As ESRI.ArcGIS.Geodatabase.IObject)
    Dim bUse1LayerKeyTable As Boolean = False
    Dim bNewLayerKey As Boolean = False
    Dim bAddFD_LastID As Boolean
    Dim newID, iField As Integer
    Dim sIDName As String = ""
    Dim sLayerKey As String = ""
    Dim pDataSet As IDataset
    Dim pFeatWS As IFeatureWorkspace
    Dim pApUIDGen As ApUniqueIDMgr.ApUIDGen
    Dim pITable As ITable
    Dim pOBJClass As IObjectClass
    Dim pRow As IRow
    Dim pUniqueID As UniqueID
    Dim pWorkspace As IWorkspace
    Dim sDBConn, sDBFactory, sSQLPrefix As String
    Dim sLayerName As String, s1 As String, sDBConn1 As String, sDBFactory1 As String

    Try
      If bEventDisabled Then
        Exit Sub
      End If
      pRow = obj
      pOBJClass = pRow.Table
      pDataSet = pOBJClass
      pWorkspace = pDataSet.Workspace
      pApUIDGen = UniqueIDServer
      sLayerName = pDataSet.Name
      ' The base name drops any qualifier before the last dot, so key-table lookups use the bare
      ' layer name.
      sLayerName = ApConfigBasic.GetBaseName(sLayerName, ".")
      pFeatWS = pWorkspace
      pITable = ApConfigIDMgr.Try2OpenTable(pFeatWS, pApUIDGen.TB_LayerKey)
      If pITable Is Nothing Then
        bUse1LayerKeyTable = False
      Else
        ' An empty key table is treated as absent, so names come straight from the UniqueID
        ' settings.
        If pITable.RowCount(Nothing) = 0 Then
          bUse1LayerKeyTable = False
        Else
          bUse1LayerKeyTable = True
          ' When the key table has no ID field column, lookups pass an empty field name below and
          ' match on layer name alone.
          If pITable.Fields.FindField(pApUIDGen.FD_IDFLDName) < 0 Then
            bAddFD_LastID = False
          Else
            bAddFD_LastID = True
          End If
        End If
      End If
      If Not (htUniqueIDs Is Nothing) And htUniqueIDs.Count > 0 Then
        sDBConn = pApUIDGen.DBConnString
        sDBFactory = pApUIDGen.DBFactory
        For Each pUniqueID In htUniqueIDs.Values
          Try

            iField = pRow.Fields.FindField(pUniqueID.FieldName)
            sIDName = pUniqueID.IDName
            bNewLayerKey = False
            ' FindField returns -1 when the row lacks the field; only a field found at an index
            ' above zero receives an ID.
            If iField > 0 Then
              sDBConn1 = pUniqueID.DBConn
              sDBFactory1 = pUniqueID.DBFactory
              ' Both connection and factory must be non-empty for a series to use its own
              ' database; otherwise the feature's workspace supplies the counter.
              If sDBConn1 <> "" And sDBFactory1 <> "" Then
                ' This result applies to the current series only. The workspace key-table check
                ' stays in place for later series.
                Dim bDBAddFD_LastID As Boolean = bAddFD_LastID
                Dim bUseDBKeyTable As Boolean = pApUIDGen.CheckLayerKeyTable(sDBConn1, sDBFactory1, bNewLayerKey, bDBAddFD_LastID)
                If bUseDBKeyTable Then
                  ' The database key table may rename the series per layer and field; an empty
                  ' result falls back to the configured IDName.
                  sIDName = pApUIDGen.GetIDName(sDBConn1, sDBFactory1, sLayerName, pUniqueID.FieldName)
                End If
                If sIDName = "" Then
                  sIDName = pUniqueID.IDName
                End If
                newID = pApUIDGen.GetNextID(sIDName, 1, sDBConn1, sDBFactory1)
              Else
                If bUse1LayerKeyTable Then
                  ' Passing an empty field name makes the lookup match on layer name alone.
                  If bAddFD_LastID Then
                    s1 = pUniqueID.FieldName
                  Else
                    s1 = ""
                  End If
                  sIDName = pApUIDGen.GetIDName(pITable, sLayerName, s1)
                  If sIDName = "" Then
                    sIDName = pUniqueID.IDName
                  End If
                Else
                  sIDName = pUniqueID.IDName
                End If
                ' With neither the key table nor the settings supplying a name, the counter falls
                ' back to HYDROID.
                If sIDName = "" Then
                  sIDName = "HYDROID"
                End If
                ' The counter is advanced by one per created feature.
                newID = pApUIDGen.GetNextID(pWorkspace, sIDName, 1)
              End If
              pRow.Value(iField) = newID
            End If
          Catch ex As Exception
            ApConfigBasic.write2Log(Me.GetType().ToString & "-257:" & ex.ToString())
          End Try
        Next pUniqueID
      End If
    Catch ex As Exception
      ApConfigBasic.write2Log(Me.GetType().ToString & "-360:" & ex.Message)
    Finally
    End Try
  End Sub

#Region "定義參數設定檔"
  ''' <summary>
  ''' Builds three sample series named NAME0 to NAME2 and writes them as XML to the root of drive C,
  ''' returning the number of entries written.
  ''' </summary>
  Private Function SaveConfig2File(ByVal FileName As String) As Integer
    Dim htUIDs As New UniqueIDs
    Dim sBuf As String
    Dim i As Integer
    Dim pUniqueID As UniqueID
    For i = 0 To 2
      pUniqueID = New UniqueID
      With pUniqueID
        .IDName = "NAME" & i
        .FieldName = "UniqueID" & i
        .IDMgr = "UniqueIDMgr" & i
      End With
      htUIDs.Add(pUniqueID.Name, pUniqueID)
    Next i
    Dim pXDoc As System.Xml.XmlDocument
    pXDoc = htUIDs.ToXMLDoc(Nothing)
    pXDoc.Save("c:\" & FileName)
    SaveConfig2File = htUIDs.Count

  End Function
#End Region


#Region "連結及設定UniqueIDMgr=========="
  Public Shared _ApUIDGen As ApUIDGen
  ''' <summary>
  ''' First access builds the generator and loads configuration, so callers never see an
  ''' uninitialized server unless initialization throws.
  ''' </summary>
  Public ReadOnly Property UniqueIDServer() As ApUniqueIDMgr.ApUIDGen

    Get
      If mUniqueIDGen Is Nothing Then
        InitialApUIDGen()
      End If
      UniqueIDServer = mUniqueIDGen
    End Get
  End Property

  Public Function GetExePath() As String
    Dim sExePath As String
    sExePath = ApConfigBasic.GetDllPath
    GetExePath = sExePath
  End Function

  ''' <summary>
  ''' Produces one key=value line per setting, followed by the generator's own report when it
  ''' exists.
  ''' </summary>
  Public Function GetConfigReport() As String
    Dim sBuf As String

    sBuf = "ExePath=" & GetExePath()         '取得EXE檔所在目錄
    sBuf = sBuf & vbNewLine & "LogFileName=" & ApConfigBasic.LogFileName  '取得記錄檔檔名
    sBuf = sBuf & vbNewLine & "ConfigInfo=" & ApConfigIDMgr.ConfigInfo  '取得參數來源
    sBuf = sBuf & vbNewLine & "DebugLevel=" & ApConfigIDMgr.DebugLevel  '除錯層級
    sBuf = sBuf & vbNewLine & "LogFileOpened=" & ApConfigBasic.LogFileOpened  '記錄檔是否已開啟(T/F)
    sBuf = sBuf & vbNewLine & "EventDisabled=" & EventDisabled
    sBuf = sBuf & vbNewLine & "TB_UniqueID=" & ApConfigIDMgr.TB_UniqueID  '來自參數檔
    sBuf = sBuf & vbNewLine & "FD_IDName=" & ApConfigIDMgr.FD_IDName  '來自參數檔
    sBuf = sBuf & vbNewLine & "FD_LastName=" & ApConfigIDMgr.FD_LastID  '來自參數檔
    sBuf = sBuf & vbNewLine & "ConfigNodeName=" & ApConfigIDMgr.ConfigNodeName  '來自參數檔
    sBuf = sBuf & vbNewLine & "UniqueIDs.XML=" & htUniqueIDs.ToXMLString

    If Not (UniqueIDServer Is Nothing) Then
      sBuf = sBuf & vbNewLine & UniqueIDServer.GetConfigReport()
    End If

    GetConfigReport = sBuf
  End Function

  ''' <summary>
  ''' Builds the generator only once; a second call does nothing and returns True.
  ''' </summary>
  Public Function InitialApUIDGen() As Boolean
    Dim bLoadConfig As Boolean
    bLoadConfig = True
    If mUniqueIDGen Is Nothing Then
      ' The generator must exist before LoadConfig, which writes the database connection into it.
      mUniqueIDGen = New ApUIDGen
      bLoadConfig = LoadConfig()
      ' Reading htUniqueIDs here does not recurse, because the generator is already set and
      ' InitialApUIDGen skips its body.
      If bLoadConfig = False OrElse htUniqueIDs Is Nothing OrElse htUniqueIDs.Count = 0 Then


        AddDefaultUniqueIDs()

      End If

      ' Blank configuration values leave the generator's own defaults in place.
      If ApConfigIDMgr.TB_UniqueID <> "" Then mUniqueIDGen.TB_UniqueID = ApConfigIDMgr.TB_UniqueID
      If ApConfigIDMgr.FD_IDName <> "" Then mUniqueIDGen.FD_IDName = ApConfigIDMgr.FD_IDName
      If ApConfigIDMgr.FD_LastID <> "" Then mUniqueIDGen.FD_LastID = ApConfigIDMgr.FD_LastID
      ' A configured connection string overrides one set by LoadConfig, and the factory is copied
      ' with it even if blank.
      If ApConfigIDMgr.DBConnString <> "" Then
        mUniqueIDGen.DBConnString = ApConfigIDMgr.DBConnString
        mUniqueIDGen.DBFactory = ApConfigIDMgr.DBFactory
      End If

      If ApConfigBasic.LogFileName <> "" Then
        Dim sFilePath As String
        Dim iPos As Integer
        Try
          sFilePath = ApConfigBasic.GetFilePath(ApConfigBasic.LogFileName)
          ' Text from LogFiles onward is dropped, so D:\Ap\LogFiles\x.log becomes D:\Ap\ before
          ' the UID log is opened there.
          iPos = InStr(sFilePath, "LogFiles")
          If iPos > 0 Then
            sFilePath = Left(sFilePath, iPos - 1)
          End If
          mUniqueIDGen.OpenLogFile("UID", sFilePath)
        Catch ex As Exception
          ApConfigBasic.write2Log(Me.GetType().ToString & "-425:" & ex.Message)
          bLoadConfig = False
        End Try
      End If

    End If
    InitialApUIDGen = bLoadConfig
  End Function

  ''' <summary>
  ''' Rebuilds the series list from application settings and returns True only when at least one
  ''' series was read.
  ''' </summary>
  Public Function LoadConfig() As Boolean
    Dim sDBFactory As String = ""
    Dim sDBConn As String = ""
    Dim sArrayST() As String, sArrayUID() As String
    Dim iRows, i, j As Integer
    Dim sBuf As String
    Dim pUniqueID As UniqueID
    Try
      mUniqueIDs = New UniqueIDs

      sDBFactory = System.Configuration.ConfigurationManager.AppSettings("ESRI.PRIREFEN.DBFACTORY")
      sDBConn = System.Configuration.ConfigurationManager.AppSettings("ESRI.PRIREFEN.DBCONN")
      sBuf = System.Configuration.ConfigurationManager.AppSettings("ESRI.PRIREFEN.UIDS")
      If Not (sBuf Is Nothing) AndAlso sBuf.Trim.Length > 0 Then   '應有資料
        ' UIDS holds series separated by "|", each as FieldName,IDName,Name,DBFactory,DBConn; for
        ' example "HYDROID,HYDROID,Hydro|CODE,CODEID,Code" yields two series with no database of
        ' their own.
        sArrayST = sBuf.Split("|".ToCharArray)
        iRows = sArrayST.Length
        For i = 0 To iRows - 1
          Try
            sBuf = sArrayST(i)
            sArrayUID = sBuf.Split(",".ToCharArray)
            pUniqueID = New UniqueID
            For j = 0 To sArrayUID.Length - 1
              Select Case j
                Case 0
                  pUniqueID.FieldName = sArrayUID(j)
                Case 1
                  pUniqueID.IDName = sArrayUID(j)
                Case 2
                  pUniqueID.Name = sArrayUID(j)
                Case 3
                  ' Whitespace-only factory or connection values become empty so the global
                  ' settings below can fill them.
                  pUniqueID.DBFactory = IIf(Trim(sArrayUID(j)).Length = 0, "", sArrayUID(j))
                Case 4
                  pUniqueID.DBConn = IIf(Trim(sArrayUID(j)).Length = 0, "", sArrayUID(j))
              End Select
            Next j
            Try
              If Not (sDBFactory Is Nothing) AndAlso sDBFactory.Trim.Length > 0 AndAlso pUniqueID.DBFactory = "" Then
                pUniqueID.DBFactory = sDBFactory
              End If
              If Not (sDBConn Is Nothing) AndAlso sDBConn.Trim.Length > 0 AndAlso pUniqueID.DBConn = "" Then
                pUniqueID.DBConn = sDBConn
              End If
            Catch ex As Exception

            End Try
            ' Series are keyed by field name; an entry that throws while parsing or adding is
            ' skipped without affecting the others.
            mUniqueIDs.Add(pUniqueID.FieldName, pUniqueID)
          Catch ex As Exception

          End Try
        Next i
        ' The generator's default database is set only when both global factory and connection are
        ' non-blank.
        If (Not (sDBFactory Is Nothing) AndAlso sDBFactory.Trim.Length > 0) And (Not (sDBConn Is Nothing) AndAlso sDBConn.Trim.Length > 0) Then
          mUniqueIDGen.DBFactory = sDBFactory
          mUniqueIDGen.DBConnString = sDBConn
        End If
      End If
      LoadConfig = mUniqueIDs.Count > 0
    Catch ex As Exception
      LoadConfig = False
    End Try
  End Function
#End Region

  Public Function GetSupportedUIDs(Optional ByVal sXMLFile As String = "") As UniqueIDs
    GetSupportedUIDs = htUniqueIDs
  End Function
  Public Property htUniqueIDs() As UniqueIDs
    Get
      ' A missing list triggers full initialization, which loads settings or adds the default
      ' series.
      If mUniqueIDs Is Nothing Then
        InitialApUIDGen()
      End If
      htUniqueIDs = mUniqueIDs
    End Get
    Set(ByVal Value As UniqueIDs)
      mUniqueIDs = Value
    End Set
  End Property
  Public Function AddDefaultUniqueIDs() As Boolean
    Try
      ' Defaults are added only to an empty or missing list, so configured series are never mixed
      ' with HYDROID.
      If mUniqueIDs Is Nothing OrElse mUniqueIDs.Count = 0 Then
        mUniqueIDs = New UniqueIDs

        Dim pUniqueID As UniqueID
        pUniqueID = New UniqueID
        pUniqueID.Name = "HYDROID"
        pUniqueID.IDName = "HYDROID"
        pUniqueID.FieldName = "HYDROID"
        ApConfigBasic.HashtableAddValue(mUniqueIDs, pUniqueID.FieldName, pUniqueID, True)

      End If

      AddDefaultUniqueIDs = True
    Catch ex As Exception
      AddDefaultUniqueIDs = False
    End Try
  End Function

End Class
