' Written for the build: the project's shared ApConfig class as the parts 015, 018 and 021 compile it (each its own
' copy, in its root namespace: the vbproj of 018 and 021 name this file), with the members all three call;
' ApConfig.Load.vb beside it has the members 015 and 018 call, each part's ApConfig.vb its own.
Imports System.Reflection
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfig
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
            If s = "" Then LoadConfig(configurationFileName, s)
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

    ''' <summary>Loads a config file the framework has not loaded yet, where a part's own piece of the class says how
    ''' (sNode gets its node name); elsewhere the call falls away.</summary>
    Partial Private Shared Sub LoadConfig(ByVal configFileName As String, ByRef sNode As String)
    End Sub

    ''' <summary>The layer form's parameters every FindApLayers passes: the custom form (when asked for), the title,
    ''' help, verify mode, map and config node.</summary>
    Private Shared Function LayerFormParams(ByVal apForm As ApForm, ByVal iUseCustForm As Integer, ByVal sTitle As String, ByVal sHelpFileName As String, ByVal sHelpTopic As String, ByVal iVerify As Integer, ByVal ConfigNodeName As String) As dCollection
        Dim dCol As New dCollection
        If iUseCustForm > 0 AndAlso Not apForm Is Nothing Then dCol.Add(apForm, K_UserForm)
        dCol.Add(sTitle, K_Title)
        dCol.Add(sHelpFileName, K_HelpFileName)
        dCol.Add(ApConfigBasic.ConstructHelpTopic(sHelpTopic), K_HelpTopic)
        dCol.Add(iVerify, K_Verify)
        dCol.Add(pApProgMgr.pMap.Name, K_MapName)
        dCol.Add(ConfigNodeName, K_ConfigNodeName)
        Return dCol
    End Function

    ''' <summary>Shows the framework's layer form for dCol: 0 found, 1 cancelled, 2 nothing returned (sMsg gets
    ''' the error's message).</summary>
    Private Shared Function ShowLayerForm(ByRef cApLayers As ApLayers, ByVal dCol As dCollection, ByRef sMsg As String) As Integer
        Dim col As dCollection = pApProgMgr.GetApLayersByCollection(cApLayers, dCol)
        cApLayers = CType(col.GetValue(0), ApLayers)
        If Not cApLayers Is Nothing Then Return 0
        Dim errCur As ApError = CType(col.GetValue(1), ApError)
        If errCur Is Nothing Then Return 2
        If errCur.Message = CStr(20000) Then Return 1
        sMsg = errCur.Message
        Return 2
    End Function

    Public Shared Overloads Function Write2Log(ByVal sMsg As String, ByVal bAddTime As Boolean, ByVal nTime As Long, ByVal bTimeBeforeMsg As Boolean, ByVal UID As String, Optional ByVal pLoggerIn As Object = Nothing) As Integer
        Return ApConfigBasic.write2Log(sMsg, bAddTime, nTime, bTimeBeforeMsg)
    End Function
End Class
