' Shared configuration support for an ArcMap add-in. initConfig finds the ApProgWorkMgr extension,
' or builds a new manager when there is no host application, and loads an XML configuration file.
' It records the returned node name per file in htConfigs, reads the LogFile and Debug program
' parameters, and may open a logger. The other routines read the same shared state (pApProgMgr,
' m_ConfigNodeName, mApLogger), so XMLLoaded, getMXDPath and copyLayerFiles need a manager to be
' set first. Helpers also check ApLayers, copy layer files and apply .lyr renderers.
Imports ESRI.PRIREFEN.ApFramework.ApProgWork
Imports System.IO
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Runtime.InteropServices

Partial Public Class ApConfig
    Inherits ESRI.PRIREFEN.ApFramework.ApConfigWork


    ''' <summary>
    ''' Default help file name; initConfig replaces it with the name the manager returns for the
    ''' loaded configuration node.
    ''' </summary>
    Protected Shared m_HelpFileName As String = "ARCHYDRO.chm"
    Protected Shared lastPath As String = ""
    ''' <summary>
    ''' Set once iniConstants has run, so later initConfig calls do not run it again.
    ''' </summary>
    Public Shared bIniConst As Boolean = False
    ''' <summary>
    ''' Application debug level, kept apart from ProgDebugLevel; initConfig sets it from its iDebug
    ''' argument or from the "Debug" program parameter.
    ''' </summary>
    Protected Shared mAppDebugLevel As Integer = 0

    Public Shared Property AppDebugLevel() As Integer
        Get
            Return mAppDebugLevel
        End Get
        Set(ByVal value As Integer)
            mAppDebugLevel = value
        End Set
    End Property



    Public Shared Property pApLogger() As ApLogger
        Get
            Return mApLogger
        End Get
        Set(ByVal value As ApLogger)
            mApLogger = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a logger only when none exists; later calls return the existing one and ignore every
    ''' argument. With no path it uses MyDocuments\LogFiles\; a given path only gets a trailing
    ''' backslash, so "C:\Temp" becomes "C:\Temp\" with no LogFiles folder added. Exceptions are
    ''' swallowed, so the result can be Nothing.
    ''' </summary>
    Public Shared Function CreateApLogger(Optional ByVal logFilePath As String = "", Optional ByVal LogFileHd As String = "AP", Optional ByVal bAddDateTimeString As Boolean = True, Optional ByVal sConfigName As String = "", Optional ByVal bWriteDT As Boolean = True) As ApLogger

        Try
            If pApLogger Is Nothing Then
                Dim sFolder As String
                If logFilePath = "" Then
                    sFolder = GetWindowFolder(Environment.SpecialFolder.MyDocuments)
                    sFolder = IIf(Right(sFolder, 1) = "\", sFolder, sFolder & "\")
                    logFilePath = sFolder & "LogFiles\"
                End If
                logFilePath = IIf(logFilePath.EndsWith("\"), logFilePath, logFilePath & "\")
                pApLogger = New ApLogger(logFilePath, LogFileHd, bAddDateTimeString)

                ' pApLogger is already set here, so Write2Log sends this first line to the new
                ' logger and not to ApConfigBasic.
                Write2Log("AppDebug=" & AppDebugLevel & " ProgDebugLevel=" & ProgDebugLevel & ". OpenedAt=" & Date.Now.ToString)
                If sConfigName = "" Then
                Else
                    Write2Log("ConfigName=" & sConfigName)
                End If

            End If
        Catch ex As Exception
        End Try
        Return pApLogger

    End Function

    ''' <summary>
    ''' Computed on first read and cached in mExePath: the folder of the executing assembly with a
    ''' trailing backslash, so an assembly at C:\App\Ap.dll gives "C:\App\".
    ''' </summary>
    Public Shared ReadOnly Property getExePath() As String
        Get

            If mExePath = "" Then

                Dim asm As System.Reflection.Assembly
                asm = System.Reflection.Assembly.GetExecutingAssembly()
                Dim fPath As String = asm.Location
                Dim vFile As New FileInfo(fPath)
                mExePath = vFile.DirectoryName
                mExePath = IIf(mExePath.EndsWith("\"), mExePath, mExePath & "\")
            End If
            Return mExePath
        End Get


    End Property
   
    ''' <summary>
    ''' With a file name, the getter looks it up in htConfigs. A hit also becomes the current
    ''' m_ConfigNodeName, so reading this property can switch the active configuration. A blank or
    ''' unknown name returns the current value unchanged.
    ''' </summary>
    Public Shared Property ConfigNodeName(Optional ByVal configurationFileName As String = "") As String
        Get
            If Trim(configurationFileName) = "" Then Return m_ConfigNodeName
            Dim sConfigName As String = HashtableGetString(htConfigs, configurationFileName, "")
            If sConfigName = "" Then Return m_ConfigNodeName
            m_ConfigNodeName = sConfigName
            Return m_ConfigNodeName
        End Get
        Set(ByVal Value As String)

            m_ConfigNodeName = Value

        End Set
    End Property

    Public Shared ReadOnly Property pMap() As IMap
        Get
            ' Needs pApp to be set; the document is used as an IMxDocument.
            Return pDoc.FocusMap
        End Get
    End Property

    Public Shared ReadOnly Property pDoc() As IMxDocument
        Get
            Dim pMxDoc As IMxDocument
            pMxDoc = pApp.Document
            Return pMxDoc
        End Get
    End Property

    ''' <summary>
    ''' Looks up the manager extension by its ProgID only while pApProgMgr is empty and caches the
    ''' result, so later calls reuse it whatever pApp they pass. Returns False when it is not found
    ''' or the lookup throws; the message box appears only when bSilence is False.
    ''' </summary>
    Shared Function ApFrameworkLoaded(ByVal pApp As ESRI.ArcGIS.Framework.IApplication, Optional ByVal bSilence As Boolean = True, Optional ByVal sTitle As String = "") As Boolean
        Dim bLoaded As Boolean = True
        Try
            If pApProgMgr Is Nothing And Not pApp Is Nothing Then

                Dim pUID As New ESRI.ArcGIS.esriSystem.UID
                pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"

                pApProgMgr = pApp.FindExtensionByCLSID(pUID)
            End If
            bLoaded = Not (pApProgMgr Is Nothing)
        Catch ex As Exception
            bLoaded = False
        Finally


        End Try
        If Not bLoaded Then
            If Not bSilence Then
                MsgBox("ApFramework is not loaded.", MsgBoxStyle.OkOnly, sTitle)
            End If

        End If
        Return bLoaded
    End Function

    ''' <summary>
    ''' True only when the file already has a node name and the XML manager can find root/node.
    ''' initConfig uses this to skip loading the same file again.
    ''' </summary>
    Shared Function XMLLoaded(ByVal configFileName As String) As Boolean
        Dim bLoaded As Boolean = False
        Dim sConfigNodeName As String = GetConfigNodeName(configFileName)
        If sConfigNodeName <> "" Then
            Try
                Dim pNode As Xml.XmlNode
                pNode = apProgMgr.XMLMgr.GetNodeByName(K_RootNodeName & "/" & sConfigNodeName, Nothing)
                If pNode Is Nothing Then
                    bLoaded = False
                    ' Leaving here returns the function's default value, False.
                    Exit Function
                End If
                bLoaded = True
            Catch ex As Exception
                bLoaded = False
            End Try
        Else
            bLoaded = False
        End If
        Return bLoaded
    End Function

    Public Shared ReadOnly Property helpFileName() As String
        Get

            Return m_HelpFileName
        End Get
    End Property

    ''' <summary>
    ''' Every ApLayer needs a valid layer or, when it has no layer, a non-null table. The check
    ''' stops at the first failure. Text is appended to whatever sMsg held on entry, and a Nothing
    ''' or empty collection fails.
    ''' </summary>
    Public Shared Function allLayersOk(ByVal apLayers As ApLayers, Optional ByRef sMsg As String = "") As Boolean

        Dim bOK As Boolean = True

        Try
            If apLayers Is Nothing Then
                sMsg = sMsg & "apLayers is nothing."
                bOK = False
                GoTo foot
            End If

            If apLayers.Count = 0 Then
                sMsg = sMsg & "apLayers.count=0."
                bOK = False
                GoTo foot
            End If
            For Each pApLayer As ApLayer In apLayers.Values
                Dim pLayer As ILayer
                pLayer = pApLayer.pLayer
                If pLayer Is Nothing Then
                    Dim pTable As ITable
                    pTable = pApLayer.pTable
                    If pTable Is Nothing Then
                        sMsg = sMsg & " " & pApLayer.Name & "'s pLayer/pTable is nothing."
                        bOK = False
                        GoTo foot
                    End If
                Else
                    If Not pLayer.Valid Then
                        sMsg = sMsg & " " & pApLayer.Name & "'s pLayer is not valid."
                        bOK = False
                        GoTo foot
                    End If

                End If
            Next
        Catch ex As Exception
            ApConfigBasic.write2Log("allLayersOK,-233 " & ex.ToString(), False)
            sMsg = sMsg & ", " & ex.ToString
            bOK = False
        Finally

        End Try
' All early exits jump here, so bOK keeps the value set at the failure.
foot:
        Return bOK
    End Function

    Public Shared Function initConfig(ByVal configFileName As String, Optional ByVal bCreateLog As Boolean = False, Optional ByVal LogFileHd As String = "Ap", _
    Optional ByVal iDebug As Integer = 0, Optional ByVal LogFilePath As String = "") As Boolean
        Dim t1 As Long = Date.Now.Ticks
        initConfig = True
        Try
            Dim nodeName As String
            ' An already loaded file returns True before any debug or log setting is touched.
            If XMLLoaded(configFileName) Then
                Return True

            End If

            ProgDebugLevel = iDebug
            bCreateLogFile = bCreateLog
            nodeName = ApConfig.getExePath
            nodeName = IIf(Right(nodeName, 1) = "\", nodeName, nodeName & "\")

            Dim pUID As New ESRI.ArcGIS.esriSystem.UID
            pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            ' With a host application the manager is the registered extension; without one a new
            ' ApProgworkMgr is built. An existing manager is kept in both cases.
            If Not pApp Is Nothing Then
                If pApProgMgr Is Nothing Then

                    pApProgMgr = pApp.FindExtensionByCLSID(pUID)
                End If
            Else
                If pApProgMgr Is Nothing Then
                    pApProgMgr = New ApProgworkMgr
                End If
            End If

            If pApProgMgr IsNot Nothing Then

                ' A file name that does not exist as given is resolved against the assembly
                ' folder, so "Config.xml" becomes getExePath & "Config.xml".
                Dim pFileInfo As New FileInfo(configFileName)
                If pFileInfo.Exists Then
                    ConfigNodeName() = pApProgMgr.LoadXml(configFileName)
                Else
                    ConfigNodeName() = pApProgMgr.LoadXml(nodeName & configFileName)

                End If

                ' When LoadXml returns the same text as resource string 132, or an empty name, the
                ' load is retried from the assembly folder.
                If ConfigNodeName = pApProgMgr.GetResString(132) Or ConfigNodeName = "" Then
                    configNodeName() = pApProgMgr.LoadXml(nodeName & configFileName)
                End If

                ' Records the file-to-node mapping that XMLLoaded and ConfigNodeName(file) read
                ' later; blank file names are not recorded.
                If ConfigNodeName() IsNot Nothing Then
                    If configFileName <> "" Then
                        HashtableAddValue(m_htConfigs, configFileName, ConfigNodeName, True)
                    End If

                End If

                m_HelpFileName = pApProgMgr.GetHelpFileName(m_ConfigNodeName)
                Try
                    ' When the caller passes 0, the configuration decides. LogFile "NOLOG" turns
                    ' logging off, and any other value, including a missing one, turns it on.
                    ' Debug is parsed into iDebug, and TryParse leaves iDebug at 0 when parsing
                    ' fails. Otherwise the caller's level wins and any nonzero level turns logging
                    ' on.
                    If iDebug = 0 Then
                        s = pApProgMgr.GetProgramParam(configNodeName(), "LogFile", "")
                        If s = "NOLOG" Then
                            bCreateLog = False
                        Else
                            bCreateLog = True
                        End If
                        s = pApProgMgr.GetProgramParam(configNodeName(), "Debug", "")
                        If Integer.TryParse(s, iDebug) Then
                            AppDebugLevel = iDebug
                        End If

                    Else
                        AppDebugLevel = iDebug
                        bCreateLog = Not (iDebug = 0)
                    End If
                Catch ex As Exception
                    ' Failure while reading the parameters leaves logging on.
                    bCreateLog = True
                End Try

                ' Success requires a non-empty node name; without a manager the function keeps its
                ' initial True.
                initConfig = Not m_ConfigNodeName = ""

            End If

            ' A logger needs all three conditions. For example, Debug="0" with LogFile unset turns
            ' bCreateLog on but leaves AppDebugLevel at 0, so no logger is made and Write2Log
            ' falls back to ApConfigBasic.
            If pApLogger Is Nothing And bCreateLog And AppDebugLevel > 0 Then

                If LogFilePath = Nothing Then
                    LogFilePath = ""
                End If

                If LogFilePath = "" Then
                    LogFilePath = GetWindowFolder(Environment.SpecialFolder.MyDocuments)
                End If
                LogFilePath = IIf(LogFilePath.EndsWith("\"), LogFilePath, LogFilePath & "\")
                createApLogger(LogFilePath & "LogFiles\", LogFileHd)
            End If
            If Not bIniConst Then
                iniConstants()
                bIniConst = True
            End If
            If bCreateLog Then
                Write2Log("In ApConfig.init ConfigNodeName=" & ConfigNodeName())
                Write2Log("In ApConfig.init AppDebug=" & AppDebugLevel & " ProgDebugLevel=" & ProgDebugLevel)


            End If
            ' Bit 0 of iDebug, possibly replaced by the parsed Debug value, adds a timed line from
            ' start ticks t1. Debug="3" gives 3 And 1 = 1.
            If (iDebug And 1) = 1 Then
                If LogFileOpened Then
                    Write2Log("ApConfig.iniConifg", True, t1)
                End If
            End If

        Catch ex As Exception
            ' Any exception makes the whole call report False, even after partial setup.
            initConfig = False
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Opens a fallback logger only when none exists: in the temp folder by default, or in a given
    ''' folder that is created first. LogFiles\ is appended in both cases.
    ''' </summary>
    Public Shared Sub Try2OpenLogFileTemp(Optional ByVal logFilePath As String = "", Optional ByVal LogFileHd As String = "AP")

        If pApLogger Is Nothing Then

            If logFilePath = Nothing Then
                logFilePath = ""
            End If
            If logFilePath = "" Then
                Dim sTempFolder As String
                sTempFolder = GetTempFolder()
                sTempFolder = IIf(sTempFolder.EndsWith("\"), sTempFolder, sTempFolder & "\")
                logFilePath = sTempFolder
            Else
                logFilePath = IIf(logFilePath.EndsWith("\"), logFilePath, logFilePath & "\")
                MakeSureDirectoryPathExists(logFilePath)
            End If
            createApLogger(logFilePath & "LogFiles\", LogFileHd)
            Write2Log("In Try2OpenLogFile ConfigNodeName=" & ConfigNodeName())
            Write2Log("In Try2OpenLogFile AppDebug=" & AppDebugLevel & " ProgDebugLevel=" & ProgDebugLevel)
        End If
    End Sub

    ''' <summary>
    ''' Routes to the logger when one exists, else to ApConfigBasic. bTimeBeforeMsg reaches only the
    ''' fallback, because the logger call always passes False there.
    ''' </summary>
    Public Shared Function Write2Log(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Long = -1, _
    Optional ByVal bTimeBeforeMsg As Boolean = True, Optional ByVal UID As String = "") As Integer

        If pApLogger Is Nothing Then
            Write2Log = ApConfigBasic.write2Log(sMsg, bAddTime, nTime, bTimeBeforeMsg)
        Else
            Write2Log = pApLogger.write2Log(sMsg, bAddTime, nTime, False, UID)

        End If
    End Function


    ''' <summary>
    ''' Defaults are AppPath lyrFiles\ as source, the map document's folder plus lyrFiles\ as
    ''' target, and "*.*" as pattern. The default target needs pApProgMgr to be set.
    ''' </summary>
    Public Shared Sub copyLayerFiles(Optional ByVal srcLocation As String = "", Optional ByVal targetLocation _
    As String = "", Optional ByVal pattern As String = "", Optional ByVal bOverwrite As Boolean = False)

        If srcLocation = "" Then
            srcLocation = AppPath() & "lyrFiles\"
        End If
        If targetLocation = "" Then

            targetLocation = pApProgMgr.pUtils.GetMxdPath(pApProgMgr.pApp) & "lyrFiles\"

        End If

        copyFiles(srcLocation, targetLocation, IIf(pattern = "", "*.*", pattern), bOverwrite)

    End Sub

    Public Shared Function getMXDPath() As String
        Return apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
        
    End Function

    ''' <summary>
    ''' Copies the files matching pattern from the source folder to the target folder, creating the
    ''' target when needed. A missing source folder copies nothing.
    ''' </summary>
    Shared Sub copyFiles(ByVal srcLocation As String, ByVal targetLocation As String, Optional ByVal pattern As String = "*.*", Optional ByVal bOverwrite As Boolean = False)
        Try
            Dim bCreated As Boolean

            MakeSureDirExist(targetLocation, bCreated)
            targetLocation = IIf(Right(targetLocation, 1) = "\", targetLocation, targetLocation & "\")
            ' A target folder that did not exist before switches on overwrite mode, so the existence
            ' check below is skipped for every file.
            If Not bCreated Then
                bOverwrite = True
            End If
            Dim pDirInfo As New IO.DirectoryInfo(srcLocation)
            If pDirInfo.Exists Then
                If pattern = "" Then pattern = "*.*"
                Dim pFILEinfos As IO.FileInfo() = pDirInfo.GetFiles(pattern)
                Dim iLen As Integer = pFILEinfos.Length
                Dim pFileInfo As IO.FileInfo
                If iLen > 0 Then
                    For i As Integer = 0 To iLen - 1
                        pFileInfo = pFILEinfos(i)
                        Dim bCopy As Boolean
                        If bOverwrite = True Then
                            bCopy = True
                        Else
                            Dim Len As Long = 0
                            ' Without overwrite, a file already at the target is left as it is.
                            If fileExist(targetLocation & pFileInfo.Name, Len) Then
                                bCopy = False
                            Else
                                bCopy = True
                            End If
                        End If
                        If bCopy Then
                            ' bOverwrite is passed on, so an existing target file raises an
                            ' exception only when it is False.
                            pFileInfo.CopyTo(targetLocation & pFileInfo.Name, bOverwrite)
                        End If
                    Next
                End If
            End If


        Catch ex As Exception
            ' The first failing copy ends the loop, and later files are not copied.
            write2Log("Apconfig.copyFiles. " & ex.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Applies a .lyr renderer to each ApLayer that has a layer; entries with only a table are
    ''' skipped. A layerFilesPath that does not exist falls back to AppPath lyrfiles\, which is
    ''' created if needed.
    ''' </summary>
    Public Shared Sub setApLayerRenders(ByVal apLayers As ApLayers, Optional ByVal layerFilesPath As String = "", Optional ByVal alternatePath As String = "")
        Try
            Dim pLayerFilesPath As String
            Dim pLayerFilePath As String
            pLayerFilesPath = AppPath() & "lyrfiles\"
            Dim bCreated As Boolean
            If layerFilesPath = "" Then
                layerFilesPath = pLayerFilesPath
            Else

                If Not ApConfigBasic.DirExist(layerFilesPath, False) Then
                    layerFilesPath = AppPath() & "lyrfiles\"
                    MakeSureDirExist(layerFilesPath, bCreated)
                End If
            End If
            layerFilesPath = IIf(Right(layerFilesPath, 1) = "\", layerFilesPath, layerFilesPath & "\")


            ' Lookup order is AliasName, then Name, then TagName in layerFilesPath, then the same
            ' three in AppPath lyrfiles\. A layer aliased "Streams" tries
            ' layerFilesPath\Streams.lyr first.
            For Each pApLayer As ApLayer In apLayers.Values
                If pApLayer.pLayer IsNot Nothing Then
                    pLayerFilePath = layerFilesPath & pApLayer.AliasName & ".lyr"
                    If Not fileExist(pLayerFilePath, 0) Then
                        pLayerFilePath = layerFilesPath & pApLayer.Name & ".lyr"
                        If Not fileExist(pLayerFilePath, 0) Then
                            pLayerFilePath = layerFilesPath & pApLayer.TagName & ".lyr"
                            If Not fileExist(pLayerFilePath, 0) Then
                                pLayerFilePath = pLayerFilesPath & pApLayer.AliasName & ".lyr"
                                If Not fileExist(pLayerFilePath, 0) Then
                                    pLayerFilePath = pLayerFilesPath & pApLayer.Name & ".lyr"
                                    If Not fileExist(pLayerFilePath, 0) Then
                                        pLayerFilePath = pLayerFilesPath & pApLayer.TagName & ".lyr"
                                    End If
                                End If

                            End If
                        End If
                    End If
                    ' If no candidate exists, the last path tried (default folder, TagName) is
                    ' still passed on. Exceptions in the loop are swallowed, so layers after a
                    ' failure get no renderer.
                    setLayerRenderer(pApLayer.pLayer, pLayerFilePath, Nothing, alternatePath)
                End If
            Next
        Catch ex As Exception


        End Try
    End Sub
End Class
