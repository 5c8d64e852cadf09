' Written for the build: this part's copy of the project's shared ApConfig class (each part compiles one), with
' only the members this part calls, after the copies the other parts carry.
Imports System.Reflection
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports System.Xml

Public Class ApConfig
    Inherits ApConfigWork

    Private Shared m_ConfigNodeName As String = ""
    Private Shared mExePath As String = ""
    Protected Shared m_HelpFileName As String = ""

    ''' <summary>The folder of this dll, ending in a backslash.</summary>
    Public Shared ReadOnly Property getExePath As String
        Get
            If mExePath = "" Then
                mExePath = New System.IO.FileInfo(Assembly.GetExecutingAssembly().Location).DirectoryName
                mExePath = IIf(mExePath.EndsWith("\"), mExePath, mExePath & "\")
            End If
            Return mExePath
        End Get
    End Property

    Public Shared Function AppPath() As String
        Try
            Return getExePath
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>The node name recorded for a config file (or the last one); it becomes the current one.</summary>
    Public Shared Function ConfigNodeName(Optional ByVal configurationFileName As String = "") As String
        If Trim(configurationFileName) <> "" Then
            Dim s As String = GetConfigNodeName(configurationFileName)
            If s <> "" Then m_ConfigNodeName = s
        End If
        Return m_ConfigNodeName
    End Function

    Public Shared Function get_ConfigNodeName(ByVal configurationFileName As String) As String
        Return ConfigNodeName(configurationFileName)
    End Function

    Public Shared ReadOnly Property helpFileName() As String
        Get
            Return m_HelpFileName
        End Get
    End Property

    Public Shared Function ApFrameworkLoaded(ByVal pApp As IApplication, Optional ByVal bSilence As Boolean = True, Optional ByVal sTitle As String = "") As Boolean
        Dim bRlt As Boolean
        Try
            If pApProgMgr Is Nothing AndAlso Not pApp Is Nothing Then
                Dim pUID As New UID
                pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
                pApProgMgr = pApp.FindExtensionByCLSID(pUID)
            End If
            bRlt = Not pApProgMgr Is Nothing
        Catch ex As Exception
            bRlt = False
        End Try
        If bRlt = False AndAlso bSilence = False Then
            MsgBox("ApFramework is not loaded.", MsgBoxStyle.OkOnly, sTitle)
        End If
        Return bRlt
    End Function

    ''' <summary>True when the config file's node stands under the framework's root node.</summary>
    Public Shared Function XMLLoaded(ByVal configFileName As String) As Boolean
        Dim sConfigNodeName As String = GetConfigNodeName(configFileName)
        If sConfigNodeName = "" Then Return False
        Try
            Return Not apProgMgr.XMLMgr.GetNodeByName(K_RootNodeName & "/" & sConfigNodeName, Nothing) Is Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Sub init(ByVal pAppIn As IApplication, ByVal configFileName As String, Optional ByVal bCreateLog As Boolean = True, Optional ByVal LogFileHd As String = "Ap", Optional ByVal LogFilePath As String = "")
        If pApp Is Nothing Then pApp = pAppIn
        If XMLLoaded(configFileName) Then Return
        If pApProgMgr Is Nothing AndAlso Not pApp Is Nothing Then
            Dim pUID As New UID
            pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            pApProgMgr = pApp.FindExtensionByCLSID(pUID)
        End If
        initConfig(configFileName, bCreateLog, LogFileHd, 0, LogFilePath)
    End Sub

    ''' <summary>Loads the config file (as given, else beside this dll) into the framework and records its node name.</summary>
    Public Shared Function initConfig(ByVal configFileName As String, Optional ByVal bCreateLog As Boolean = False, Optional ByVal LogFileHd As String = "Ap", Optional ByVal iDebug As Integer = 0, Optional ByVal LogFilePath As String = "") As Boolean
        Dim bRlt As Boolean = XMLLoaded(configFileName)
        If bRlt Then Return True
        Try
            ApConfigBasic.ProgDebugLevel = iDebug
            bCreateLogFile = bCreateLog
            If pApp IsNot Nothing AndAlso pApProgMgr Is Nothing Then
                Dim pUID As New UID
                pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
                pApProgMgr = pApp.FindExtensionByCLSID(pUID)
            ElseIf pApProgMgr Is Nothing Then
                pApProgMgr = New ApProgworkMgr
            End If
            If pApProgMgr Is Nothing Then Return False
            Dim sNode As String
            If New System.IO.FileInfo(configFileName).Exists Then
                sNode = pApProgMgr.LoadXml(configFileName)
            Else
                sNode = pApProgMgr.LoadXml(getExePath & configFileName)
            End If
            If sNode <> "" Then
                m_ConfigNodeName = sNode
                If configFileName <> "" Then ApConfigBasic.HashtableAddValue(htConfigs, configFileName, sNode, True)
                m_HelpFileName = pApProgMgr.GetHelpFileName(sNode)
            End If
            bRlt = (sNode <> "")
        Catch ex As Exception
            bRlt = False
        End Try
        Return bRlt
    End Function

    Public Shared Overloads Function Write2Log(ByVal sMsg As String, ByVal bAddTime As Boolean, ByVal nTime As Long, ByVal bTimeBeforeMsg As Boolean, ByVal UID As String, Optional ByVal pLoggerIn As Object = Nothing) As Integer
        Return ApConfigBasic.write2Log(sMsg, bAddTime, nTime, bTimeBeforeMsg)
    End Function

    ''' <summary>Finds the layers through the framework's layer form: 0 found, 1 none found, 2 nothing returned, 5 bad parameters.</summary>
    Public Shared Function FindApLayers(ByRef cApLayers As ApLayers, ByVal ConfigNodeName As String, ByRef sMsg As String, ByVal sTitle As String, ByVal sHelpFileName As String, ByVal sHelpTopic As String, Optional ByVal iVerify As Integer = 1, Optional ByVal iUseCustForm As Integer = 0, Optional ByVal nCols As Integer = 1, Optional ByVal iGap As Integer = 5, Optional ByVal iMinInputWidth As Integer = 100, Optional ByVal iMinLabelWidth As Integer = 110, Optional ByVal dChar2Width As Double = 0.8, Optional ByVal iUseDescName As Integer = 1, Optional ByVal apForm As ApForm = Nothing, Optional ByVal iVerifyWhenNull As Integer = 1) As Integer
        Try
            Dim dCol As New dCollection
            If iUseCustForm > 0 AndAlso Not apForm Is Nothing Then dCol.Add(apForm, K_UserForm)
            If nCols < 0 Or nCols > 4 Then nCols = 1
            If iGap < 0 Or iGap > 20 Then iGap = 5
            If iMinLabelWidth <= 0 Or iMinLabelWidth > 200 Then iMinLabelWidth = 110
            If iMinInputWidth <= 0 Or iMinInputWidth > 200 Then iMinInputWidth = 120
            If dChar2Width < 0.0 Or dChar2Width > 2.0 Then dChar2Width = 0.8
            If iVerify < 0 Then iVerify = 0
            dCol.Add(sTitle, K_Title)
            dCol.Add(sHelpFileName, K_HelpFileName)
            dCol.Add(ApConfigBasic.ConstructHelpTopic(sHelpTopic), K_HelpTopic)
            dCol.Add(iVerify, K_Verify)
            dCol.Add(pApProgMgr.pMap.Name, K_MapName)
            dCol.Add(ConfigNodeName, K_ConfigNodeName)
            dCol.Add(nCols, K_nCOLS)
            dCol.Add(iGap, K_GAP)
            dCol.Add(iMinLabelWidth, K_MinLabelWidth)
            dCol.Add(iMinInputWidth, K_MinInputWidth)
            dCol.Add(dChar2Width, K_Char2Pixel)
            dCol.Add(iVerifyWhenNull, K_VerifyWhenNull)
            Dim col As dCollection = pApProgMgr.GetApLayersByCollection(cApLayers, dCol)
            cApLayers = CType(col.GetValue(0), ApLayers)
            If Not cApLayers Is Nothing Then Return 0
            Dim errCur As ApError = CType(col.GetValue(1), ApError)
            If errCur Is Nothing Then Return 2
            If errCur.Message = CStr(20000) Then Return 1
            sMsg = errCur.Message
            Return 2
        Catch ex As Exception
            sMsg = "FindApLayers,-2898" & ex.Message
            Return 5
        End Try
    End Function
    Public Shared ReadOnly Property pMap() As IMap
        Get
            Return CType(pApp.Document, IMxDocument).FocusMap
        End Get
    End Property

    ''' <summary>The names of the application configs under the framework's root node.</summary>
    Public Shared Function GetApplicationNames() As ArrayList
        GetApplicationNames = New ArrayList
        Try
            If Not apProgMgr Is Nothing Then
                Dim pAppNode As XmlNode = apProgMgr.XMLMgr.GetNodeByName(K_RootNodeName, Nothing)
                If Not pAppNode Is Nothing Then
                    For Each pNode As XmlNode In pAppNode.ChildNodes
                        GetApplicationNames.Add(pNode.Name)
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Shared Sub setAttribute(ByVal pNode As XmlNode, ByVal sName As String, ByVal sValue As String)
        Try
            CType(pNode, XmlElement).SetAttribute(sName, sValue)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function IField2ApField(ByVal pField As IField) As ApField
        Dim pApField As New ApField
        pApField.Name = pField.Name
        pApField.AliasName = pField.AliasName
        pApField.FieldType = pField.Type
        pApField.FieldWidth = pField.Length
        pApField.Decimals = pField.Precision
        If Not pField.Domain Is Nothing Then pApField.DomainName = pField.Domain.Name
        Return pApField
    End Function

    Public Shared Function IsAlphaNumeric(ByVal str As String) As Boolean
        Return System.Text.RegularExpressions.Regex.Match(str.Trim(), "^[a-zA-Z0-9]*$").Success
    End Function

    ''' <summary>The first feature layer (top level or in a group) whose feature class alias matches, ignoring case.</summary>
    Public Shared Function ReturnLayerByFeatureClassAliasName(ByVal pMap As IMap, ByVal sFeatureClassAliasName As String) As IFeatureLayer
        Try
            Dim pResultLayer As IFeatureLayer = Nothing
            For i As Integer = 0 To pMap.LayerCount - 1
                If TypeOf pMap.Layer(i) Is IGroupLayer Then
                    Dim pCompLayer As ICompositeLayer = pMap.Layer(i)
                    For j As Integer = 0 To pCompLayer.Count - 1
                        If TypeOf pCompLayer.Layer(j) Is IFeatureLayer AndAlso UCase(CType(pCompLayer.Layer(j), IFeatureLayer).FeatureClass.AliasName) = UCase(sFeatureClassAliasName) Then
                            pResultLayer = pCompLayer.Layer(j)
                            Exit For
                        End If
                    Next
                End If
                If TypeOf pMap.Layer(i) Is IFeatureLayer Then
                    Dim pFLayer As IFeatureLayer = pMap.Layer(i)
                    If Not pFLayer.FeatureClass Is Nothing AndAlso UCase(pFLayer.FeatureClass.AliasName) = UCase(sFeatureClassAliasName) Then
                        pResultLayer = pFLayer
                        Exit For
                    End If
                End If
            Next
            Return pResultLayer
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Adds the field (nullable, with the ApField's name, alias, type and width) unless the table has it.</summary>
    Public Shared Function AddFieldAO(ByRef pTable As ITable, ByVal pApField As ApField, ByRef pMessages As Object, Optional ByVal sConfigNodeName As String = "") As Boolean
        Try
            If pTable.Fields.FindField(pApField.Name) < 0 Then
                Dim pField As IFieldEdit = New FieldClass()
                pField.Type = pApField.FieldType
                pField.Name = pApField.Name
                pField.IsNullable = True
                pField.AliasName = pApField.AliasName
                pField.Length = pApField.FieldWidth
                pTable.AddField(pField)
            End If
            Return True
        Catch ex As Exception
            If Not pMessages Is Nothing Then pMessages.AddMessage("AddFieldAO: -3745 " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>The path of the workspace holding the layer's feature class; sDataset gets the dataset's name.</summary>
    Public Shared Function GetLayerWorkspacePath(ByVal pFLayer As ILayer, ByRef sDataset As String) As String
        Dim pDS As IDataset = CType(pFLayer, IFeatureLayer).FeatureClass
        sDataset = pDS.Name
        Return GetWorkspacePath(pDS.Workspace, pDS)
    End Function

    Public Shared Function GetTableWorkspacePath(ByVal pTable As ITable) As String
        Dim pDS As IDataset = pTable
        Return GetWorkspacePath(pDS.Workspace, pDS)
    End Function
End Class
