' Written for the build: the members of the shared ApConfig class (ApConfig.vb) that the parts 015 and 018 call
' (the vbproj of 018 names this file).
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfig

    ''' <summary>
    ''' The manager found here is cached in the shared pApProgMgr, and later calls reuse it whatever
    ''' pApp they pass. An exception counts as not loaded. The message appears only when bSilence is
    ''' False.
    ''' </summary>
    Public Shared Function ApFrameworkLoaded(ByVal pApp As IApplication, Optional ByVal bSilence As Boolean = True, Optional ByVal sTitle As String = "") As Boolean
        Dim bRlt As Boolean
        Try
            ' The lookup runs only when nothing is cached and an application is given. With pApp
            ' Nothing and no cached manager, the result is False.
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
        ' An empty recorded node name means the file was never loaded, so False is returned
        ' without asking the framework. Otherwise the node is looked up as root/node.
        Dim sConfigNodeName As String = GetConfigNodeName(configFileName)
        If sConfigNodeName = "" Then Return False
        Try
            ' An exception, such as no manager being set yet, is reported as not loaded.
            Return Not apProgMgr.XMLMgr.GetNodeByName(K_RootNodeName & "/" & sConfigNodeName, Nothing) Is Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Sub init(ByVal pAppIn As IApplication, ByVal configFileName As String, Optional ByVal bCreateLog As Boolean = True, Optional ByVal LogFileHd As String = "Ap", Optional ByVal LogFilePath As String = "")
        ' The first application given is kept, and later calls cannot replace it.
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
        ' A config that is already loaded returns True at once, and the debug level and log flag
        ' stay untouched.
        Dim bRlt As Boolean = XMLLoaded(configFileName)
        If bRlt Then Return True
        Try
            ApConfigBasic.ProgDebugLevel = iDebug
            bCreateLogFile = bCreateLog
            ' With an application, the extension is looked up. With none, a standalone manager is
            ' created. An application without the extension leaves Nothing and returns False.
            If pApp IsNot Nothing AndAlso pApProgMgr Is Nothing Then
                Dim pUID As New UID
                pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
                pApProgMgr = pApp.FindExtensionByCLSID(pUID)
            ElseIf pApProgMgr Is Nothing Then
                pApProgMgr = New ApProgworkMgr
            End If
            If pApProgMgr Is Nothing Then Return False
            Dim sNode As String
            ' A path that exists is loaded as given. Otherwise the name is taken relative to this
            ' dll's folder, so "ArcHydroTools.xml" becomes getExePath & "ArcHydroTools.xml".
            If New System.IO.FileInfo(configFileName).Exists Then
                sNode = pApProgMgr.LoadXml(configFileName)
            Else
                sNode = pApProgMgr.LoadXml(getExePath & configFileName)
            End If
            ' An empty node name means the load failed and no state changes. Otherwise the node
            ' becomes current, is recorded under the file name so XMLLoaded finds it later, and
            ' supplies the help file.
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

    ''' <summary>Finds the layers through the framework's layer form: 0 found, 1 none found, 2 nothing returned, 5 bad parameters.</summary>
    Public Shared Function FindApLayers(ByRef cApLayers As ApLayers, ByVal ConfigNodeName As String, ByRef sMsg As String, ByVal sTitle As String, ByVal sHelpFileName As String, ByVal sHelpTopic As String, Optional ByVal iVerify As Integer = 1, Optional ByVal iUseCustForm As Integer = 0, Optional ByVal nCols As Integer = 1, Optional ByVal iGap As Integer = 5, Optional ByVal iMinInputWidth As Integer = 100, Optional ByVal iMinLabelWidth As Integer = 110, Optional ByVal dChar2Width As Double = 0.8, Optional ByVal iUseDescName As Integer = 1, Optional ByVal apForm As ApForm = Nothing, Optional ByVal iVerifyWhenNull As Integer = 1) As Integer
        ' Out-of-range layout values are replaced by defaults rather than rejected. For example,
        ' nCols 6 becomes 1, iGap 25 becomes 5 and dChar2Width 3.0 becomes 0.8.
        Try
            If nCols < 0 Or nCols > 4 Then nCols = 1
            If iGap < 0 Or iGap > 20 Then iGap = 5
            If iMinLabelWidth <= 0 Or iMinLabelWidth > 200 Then iMinLabelWidth = 110
            If iMinInputWidth <= 0 Or iMinInputWidth > 200 Then iMinInputWidth = 120
            If dChar2Width < 0.0 Or dChar2Width > 2.0 Then dChar2Width = 0.8
            If iVerify < 0 Then iVerify = 0
            ' The shared parameters come first, then the layout keys. The return code is
            ' ShowLayerForm's.
            Dim dCol As dCollection = LayerFormParams(apForm, iUseCustForm, sTitle, sHelpFileName, sHelpTopic, iVerify, ConfigNodeName)
            dCol.Add(nCols, K_nCOLS)
            dCol.Add(iGap, K_GAP)
            dCol.Add(iMinLabelWidth, K_MinLabelWidth)
            dCol.Add(iMinInputWidth, K_MinInputWidth)
            dCol.Add(dChar2Width, K_Char2Pixel)
            dCol.Add(iVerifyWhenNull, K_VerifyWhenNull)
            Return ShowLayerForm(cApLayers, dCol, sMsg)
        Catch ex As Exception
            ' Any exception, including one while building the parameters, returns 5 with the
            ' message prefixed.
            sMsg = "FindApLayers,-2898" & ex.Message
            Return 5
        End Try
    End Function
End Class
