' Builds Thiessen (nearest-point) zones from a point feature class with a chain of Spatial Analyst
' geoprocessing tools, and holds the shared helpers this class uses for configuration, logging,
' layer checks and file copying. The raster method saves geoprocessor environment settings,
' overrides them for its run and writes them back in its Finally block. Configuration state sits
' in shared fields: initConfig finds or creates the ApProgWorkMgr, loads the XML configuration,
' maps the file name to its node name, reads the LogFile and Debug parameters and then may create
' the shared logger. Write2Log sends each message to an explicit logger, then the shared logger,
' then the base-class logger, so it can be called before any logger exists.
Imports System.IO

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml

Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Rasterizes the points, fills every empty cell with the value of its nearest point cell using
    ''' Nibble, then converts that raster to polygons. Returns 0 on success and -998 if any step
    ''' throws. The two ByRef path arguments come back holding the paths actually used, so a caller
    ''' passing empty strings can still find the outputs, for example "%scratchworkspace%\ThieR" for
    ''' the raster.
    ''' </summary>
    Public Shared Function ThiessenPolyViaRaster(ByVal pPointFC As IFeatureClass, ByVal nCellSize As Integer, ByVal sValueField As String,
                                                 Optional ByVal sSnapRaster As String = "",
                                                 Optional ByRef sPath2ThiessenRaster As String = "",
                                                 Optional ByVal pMaskPolygon As IPolygon = Nothing,
                                                 Optional ByRef sPath2ThiessenFC As String = "",
                                                 Optional ByRef trackCancel As ITrackCancel = Nothing,
                                                 Optional ByRef messages As IGPMessages = Nothing) As Integer
        Dim pGP As IGeoProcessor = Nothing
        Dim bOverwriteOld As Boolean
        Dim bAddOutputsOld As Boolean
        ' These Old variables keep the geoprocessor settings read before they are overridden, so
        ' that the Finally block can put them back.
        Dim sSnapRasterOld As String = Nothing
        Dim sCellSizeOld As String = Nothing
        Dim sExtentOld As String = Nothing
        Dim pParams As IVariantArray
        ' The geoprocessor expands this inline variable to the scratch workspace path, so every
        ' intermediate raster lands there under a fixed name.
        Dim sScratch As String = "%scratchworkspace%\"
        Dim pEnv As IEnvelope
        Dim nResult As Integer = 0
        Try
            If sPath2ThiessenRaster = "" Then
                sPath2ThiessenRaster = sScratch & "ThieR"
            End If
            If sPath2ThiessenFC = "" Then
                sPath2ThiessenFC = sScratch & LN_THIESSENPOLY
            End If
            Dim pGPUtils As IGPUtilities2 = New GPUtilitiesClass
            pGP = New GeoProcessorClass
            pParams = New VarArrayClass
            bOverwriteOld = pGP.OverwriteOutput
            bAddOutputsOld = pGP.AddOutputsToMap
            sSnapRasterOld = CStr(pGP.GetEnvironmentValue("SnapRaster"))
            ' OverwriteOutput lets a repeated call replace the fixed-name intermediates such as
            ' PntRaster left by an earlier run, and the outputs stay off the map.
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True
            If sSnapRaster <> "" Then
                pGP.SetEnvironmentValue("SnapRaster", sSnapRaster)
            End If
            ' A zero or negative cell size falls back to 5, and the same number is both the
            ' cellsize environment and the PointToRaster cell size.
            If nCellSize <= 0 Then
                nCellSize = 5
            End If
            sCellSizeOld = CStr(pGP.GetEnvironmentValue("CellSize"))
            pGP.SetEnvironmentValue("cellsize", nCellSize)
            sExtentOld = CStr(pGP.GetEnvironmentValue("Extent"))
            ' Only the mask polygon's bounding envelope limits the processing extent, given as
            ' "xmin ymin xmax ymax", so the polygon's own outline is not used as a mask.
            If pMaskPolygon IsNot Nothing Then
                pEnv = pMaskPolygon.Envelope
                pGP.SetEnvironmentValue("Extent", pEnv.XMin & " " & pEnv.YMin & " " & pEnv.XMax & " " & pEnv.YMax)
            End If
            ' An empty or unknown value field falls back to the object ID field, which gives each
            ' point a distinct cell value and therefore its own zone.
            If sValueField = "" OrElse pPointFC.Fields.FindField(sValueField) < 0 Then
                sValueField = pPointFC.OIDFieldName
            End If

            ' PointToRaster takes the features, value field, output, cell assignment, priority
            ' field and cell size; the two empty strings leave assignment and priority at the tool
            ' defaults.
            Dim sPntRaster As String = sScratch & "PntRaster"
            pParams = New VarArrayClass
            pParams.Add(pPointFC)
            pParams.Add(sValueField)
            pParams.Add(sPntRaster)
            pParams.Add("")
            pParams.Add("")
            pParams.Add(nCellSize)
            pGP.Execute("PointToRaster_conversion", pParams, Nothing)

            ' IsNull writes 1 where the point raster has NoData and 0 where a point was
            ' rasterized.
            Dim sIsNullRaster As String = sScratch & "ISNullR"
            pParams = New VarArrayClass
            pParams.Add(sPntRaster)
            pParams.Add(sIsNullRaster)
            pGP.Execute("IsNull_sa", pParams, Nothing)

            ' Con keeps the point value where IsNull is 0 and puts -255 everywhere else, so Nibble
            ' gets an input with no NoData gaps.
            Dim sConRaster As String = sScratch & "ConRslt"
            pParams = New VarArrayClass
            pParams.Add(sIsNullRaster)
            pParams.Add(sPntRaster)
            pParams.Add(sConRaster)
            pParams.Add("-255")
            pParams.Add("value = 0")
            pGP.Execute("Con_sa", pParams, Nothing)

            pParams = New VarArrayClass
            pParams.Add(sConRaster)
            pParams.Add(sPntRaster)
            pParams.Add(sPath2ThiessenRaster)
            ' Nibble replaces input cells wherever the mask (the point raster) is NoData with the
            ' nearest unmasked value. For example, a -255 cell whose closest point cell holds
            ' object ID 7 becomes 7, so each zone covers the cells nearest one point.
            pGP.Execute("Nibble_sa", pParams, Nothing)

            ' SIMPLIFY smooths the stair-step cell edges of the polygons, and the raster's Value
            ' field supplies the zone value of each polygon.
            pParams = New VarArrayClass
            pParams.Add(sPath2ThiessenRaster)
            pParams.Add(sPath2ThiessenFC)
            pParams.Add("SIMPLIFY")
            pParams.Add("Value")
            pGP.Execute("RasterToPolygon_conversion", pParams, Nothing)
        Catch ex As Exception
            nResult = -998
            ' The error goes out through the messages object and is not rethrown, so callers have
            ' to check the return value.
            ShowMsgGP(messages, "ThiessenPolyViaRaster: " & ex.Message, True, True, Nothing, 3)
        Finally
            ' pGP is Nothing only when the failure came before the geoprocessor was created, and
            ' then there is nothing to restore.
            If pGP IsNot Nothing Then
                pGP.AddOutputsToMap = bAddOutputsOld
                pGP.OverwriteOutput = bOverwriteOld
                pGP.SetEnvironmentValue("SnapRaster", sSnapRasterOld)
                pGP.SetEnvironmentValue("CellSize", sCellSizeOld)
                ' Snap raster, cell size and extent are written back even when the saved value is
                ' empty, which clears the mask envelope set above.
                pGP.SetEnvironmentValue("Extent", sExtentOld)
            End If
        End Try
        Return nResult
    End Function

#Region " LogFile Ops. Level 1: Enable any one the AppDebugLevel >0 "

    'pDebugLevel=0, no logfile. 
    'pDebugLevel>=1, create logfile.

    Public Shared Property AppDebugLevel() As Integer
        Get
            Return mAppDebugLevel
        End Get
        Set(ByVal value As Integer)
            mAppDebugLevel = value
        End Set
    End Property
    ''' <summary>
    ''' The shared logger that Write2Log prefers when no explicit logger is passed in.
    ''' </summary>
    Public Shared Property pApLogger() As ApLogger
        Get
            Return mApLogger
        End Get
        Set(ByVal value As ApLogger)
            mApLogger = value
        End Set
    End Property
    ''' <summary>
    ''' Returns a new logger on each call and does not store it in the shared field, so it serves as
    ''' a separate log file. It defaults to a LogFiles folder under My Documents. Exceptions are
    ''' swallowed and Nothing comes back on failure. The header lines are written only when a logger
    ''' exists.
    ''' </summary>
    Public Shared Function CreateMyApLogger(Optional ByVal logFilePath As String = "", Optional ByVal LogFileHd As String = "AP", Optional ByVal bAddDateTimeString As Boolean = True, Optional ByVal sConfigName As String = "", Optional ByVal bWriteDT As Boolean = True, Optional ByVal nTimeLength As Integer = 14) As ApLogger
        Dim pLogger As ApLogger = Nothing
        Dim tmpFolderName As String
        Try

            If logFilePath = "" Then
                tmpFolderName = GetWindowFolder(Environment.SpecialFolder.MyDocuments)
                ' Ensures a single trailing backslash before "LogFiles\" is appended.
                tmpFolderName = IIf(Right(tmpFolderName, 1) = "\", tmpFolderName, tmpFolderName & "\")
                logFilePath = tmpFolderName & "LogFiles\"
            End If
            pLogger = New ApLogger(logFilePath, LogFileHd, bAddDateTimeString)
            If pLogger Is Nothing Then
                logFilePath = IIf(logFilePath.EndsWith("\"), logFilePath, logFilePath & "\")
                pLogger = New ApLogger(logFilePath, LogFileHd, bAddDateTimeString)
            End If

        Catch ex As Exception

        Finally
            If Not pLogger Is Nothing Then
                If bWriteDT Then
                    pLogger.write2Log("Logfile Created at " & Date.Now.ToString & "; AppDebug=" & AppDebugLevel & "; ProgDebugLevel=" & ApConfigBasic.ProgDebugLevel)
                End If
                If sConfigName <> "" Then
                    pLogger.write2Log("ConfigName=" & sConfigName)
                End If
                pLogger.write2Log("****************************************************************************************")
            End If

        End Try
        Return pLogger
    End Function

    ''' <summary>
    ''' Creates the shared logger only once. Later calls ignore their arguments and return the
    ''' existing logger. Any exception is swallowed, so the result may be Nothing.
    ''' </summary>
    Public Shared Function CreateApLogger(Optional ByVal logFilePath As String = "", Optional ByVal LogFileHd As String = "AP", Optional ByVal bAddDateTimeString As Boolean = True, Optional ByVal sConfigName As String = "", Optional ByVal bWriteDT As Boolean = True) As ApLogger

        Dim tmpFolderName As String
        Try
            If pApLogger Is Nothing Then
                If logFilePath = "" Then
                    tmpFolderName = GetWindowFolder(Environment.SpecialFolder.MyDocuments)
                    tmpFolderName = IIf(Right(tmpFolderName, 1) = "\", tmpFolderName, tmpFolderName & "\")
                    logFilePath = tmpFolderName & "LogFiles\"
                End If
                logFilePath = IIf(logFilePath.EndsWith("\"), logFilePath, logFilePath & "\")
                mApLogger = New ApLogger(logFilePath, LogFileHd, bAddDateTimeString)
                ' This goes through Write2Log and therefore into the logger just assigned to
                ' mApLogger.
                Write2Log("AppDebug=" & AppDebugLevel & " ProgDebugLevel=" & ApConfigBasic.ProgDebugLevel & ". OpenedAt=" & Date.Now.ToString)
                If sConfigName <> "" Then
                    Write2Log("ConfigName=" & sConfigName)
                End If
            End If
        Catch ex As Exception

        End Try
        Return pApLogger
    End Function

    ''' <summary>
    ''' Folder of the executing assembly, with a trailing backslash, worked out on the first read
    ''' and cached in mExePath from then on.
    ''' </summary>
    Public Shared ReadOnly Property getExePath() As String
        Get
            If mExePath = "" Then
                Dim strdllPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
                Dim fileinfo As New FileInfo(strdllPath)

                mExePath = fileinfo.DirectoryName
                mExePath = IIf(mExePath.EndsWith("\"), mExePath, mExePath & "\")
            End If
            Return mExePath
        End Get
    End Property

    ''' <summary>
    ''' With a file name, the getter looks up the node name in htConfigs, falls back to the current
    ''' name and also makes the result current. For example, reading it for "a.xml" when that file
    ''' maps to "NodeA" leaves m_ConfigNodeName set to "NodeA".
    ''' </summary>
    Public Shared Property ConfigNodeName(Optional ByVal configurationFileName As String = "") As String
        Get
            Dim sNodeName As String
            If Trim(configurationFileName) = "" Then
                sNodeName = m_ConfigNodeName
            Else
                sNodeName = ApConfigBasic.HashtableGetString(ApConfigWork.htConfigs, configurationFileName, "")
                If sNodeName = "" Then
                    sNodeName = m_ConfigNodeName
                End If
                m_ConfigNodeName = sNodeName
            End If
            Return sNodeName
        End Get
        Set(ByVal Value As String)
            m_ConfigNodeName = Value
        End Set
    End Property

    ''' <summary>
    ''' Reached through pApp.Document.FocusMap, so it works only while pApp refers to an ArcMap
    ''' application.
    ''' </summary>
    Public Shared ReadOnly Property pMap() As ESRI.ArcGIS.Carto.IMap
        Get
            Return pDoc.FocusMap
        End Get
    End Property

    Public Shared ReadOnly Property pDoc() As IMxDocument
        Get
            Return pApp.Document
        End Get
    End Property

    ''' <summary>
    ''' The pApp parameter here hides the shared pApp. The manager found through the application is
    ''' cached in pApProgMgr, so later calls skip the lookup. A message box appears only when
    ''' bSilence is False.
    ''' </summary>
    Public Shared Function ApFrameworkLoaded(ByVal pApp As ESRI.ArcGIS.Framework.IApplication,
                                           Optional ByVal bSilence As Boolean = True,
                                           Optional ByVal sTitle As String = "") As Boolean
        Dim bLoaded As Boolean = True

        Try
            If pApProgMgr Is Nothing Then
                If pApp IsNot Nothing Then
                    Dim uid As New ESRI.ArcGIS.esriSystem.UID
                    ' The UID is given as a ProgID string, and FindExtensionByCLSID resolves it to
                    ' the registered extension.
                    uid.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"

                    pApProgMgr = pApp.FindExtensionByCLSID(uid)
                End If
            End If
            If pApProgMgr Is Nothing Then
                bLoaded = False
            End If
        Catch ex As System.Exception
            bLoaded = False
        End Try
        If Not bLoaded AndAlso Not bSilence Then
            MsgBox("ApFramework is not loaded.", MsgBoxStyle.OkOnly, sTitle)
        End If
        Return bLoaded
    End Function

    ''' <summary>
    ''' True only when a node name is known for the file and the node at K_RootNodeName/nodeName
    ''' exists in the XML manager. initConfig uses it to skip loading a second time.
    ''' </summary>
    Public Shared Function XMLLoaded(ByVal configFileName As String) As Boolean
        Dim sNodeName As String
        Dim bLoaded As Boolean = False
        sNodeName = ApConfigWork.GetConfigNodeName(configFileName)
        If sNodeName <> "" Then
            Try
                Dim pXMLMgr As ApXmlMgr = ApConfigWork.apProgMgr.XMLMgr

                Dim pDocument As XmlDocument = Nothing
                If pXMLMgr.GetNodeByName(ApConfigWork.K_RootNodeName & "/" & sNodeName, pDocument) Is Nothing Then
                    bLoaded = False
                Else
                    bLoaded = True
                End If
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
    ''' sMsg is ByRef and built up by appending, and the loop stops at the first failing layer. A
    ''' missing layer passes when its table is set or when AllowNull is True. Raster layers must
    ''' also report Valid unless AllowNull is True.
    ''' </summary>
    Public Shared Function allLayersOk(ByRef apLayers As ApLayers, Optional ByRef sMsg As String = "") As Boolean
        Dim bOK As Boolean = True
        Try
            If apLayers Is Nothing Then
                sMsg = sMsg & "apLayers is nothing."
                bOK = False
            ElseIf apLayers.Count = 0 Then
                sMsg = sMsg & "apLayers.count=0."
                bOK = False
            Else
                Dim pLayer As ESRI.ArcGIS.Carto.ILayer
                For Each apLayer As ApLayer In apLayers.Values
                    pLayer = apLayer.pLayer

                    If pLayer Is Nothing AndAlso Not apLayer.AllowNull Then
                        If apLayer.pTable IsNot Nothing Then
                            '''''do nothing
                        Else
                            sMsg = sMsg & " " & apLayer.Name & "'s pLayer/pTable is nothing."
                            bOK = False
                            Exit For
                        End If
                    ElseIf apLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then
                        If apLayer.AllowNull OrElse pLayer.Valid Then
                            '''''do nothing
                        Else
                            sMsg = sMsg & " " & apLayer.Name & "'s pLayer is not valid."
                            bOK = False
                            Exit For
                        End If

                    ElseIf apLayer.pLayer Is Nothing AndAlso apLayer.LayerType = ApLayer.ApLayerType.FeatureLayer AndAlso Not apLayer.AllowNull Then
                        bOK = False
                        Exit For
                    End If
                Next

            End If
        Catch ex As Exception
            ' Exceptions are logged and appended to sMsg, and the layers count as not OK.
            ApConfigBasic.write2Log("allLayersOK,-233 " & ex.ToString, False)
            sMsg = sMsg & ", " & ex.ToString
            bOK = False
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Returns True at once when the XML for this file is already loaded. Otherwise it loads it and
    ''' returns True only when a node name comes out. With iDebug 0 the LogFile and Debug parameters
    ''' decide logging. For example, LogFile "NOLOG" with Debug "2" gives AppDebugLevel 2 and no log
    ''' file.
    ''' </summary>
    Public Shared Function initConfig(ByVal configFileName As String,
                               Optional ByVal bCreateLog As Boolean = False,
                               Optional ByVal LogFileHd As String = "Ap",
                               Optional ByVal iDebug As Integer = 0,
                               Optional ByVal LogFilePath As String = "") As Boolean

        ' The start ticks are handed to the timing log line at the end of this method.
        Dim tTic As Long = Date.Now.Ticks
        Dim iniOK As Boolean = True
        Dim exepath As String
        Try
            iniOK = XMLLoaded(configFileName)
            If Not iniOK Then
                ApConfigBasic.ProgDebugLevel = iDebug
                ApConfigWork.bCreateLogFile = bCreateLog

                exepath = getExePath

                exepath = IIf(Right(exepath, 1) = "\", exepath, exepath & "\")


                Dim uid As New ESRI.ArcGIS.esriSystem.UIDClass
                uid.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"


                If pApp IsNot Nothing Then

                    If pApProgMgr Is Nothing Then pApProgMgr = pApp.FindExtensionByCLSID(uid)

                Else

                    ' Without an application no extension can be looked up, so a manager is built
                    ' directly.
                    If pApProgMgr Is Nothing Then pApProgMgr = New ApProgworkMgr

                End If
                If pApProgMgr IsNot Nothing Then
                    ' The path is first tried as given and then relative to the assembly folder.
                    If (New FileInfo(configFileName)).Exists Then
                        ConfigNodeName() = pApProgMgr.LoadXml(configFileName)

                    Else

                        ConfigNodeName() = pApProgMgr.LoadXml(exepath & configFileName)

                    End If

                    ' A bad-file marker or an empty node name from the first load triggers a retry
                    ' from the assembly folder.
                    If ConfigNodeName() = pApProgMgr.GetResString(ApKeyConstants.K_BadFileName) Or ConfigNodeName() = "" Then
                        ConfigNodeName() = pApProgMgr.LoadXml(exepath & configFileName)
                    End If
                    ' This mapping is what ConfigNodeName(file) and XMLLoaded look up later.
                    If ConfigNodeName() IsNot Nothing AndAlso configFileName <> "" Then
                        ApConfigBasic.HashtableAddValue(ApConfigWork.m_htConfigs, configFileName, ConfigNodeName(), True)
                    End If
                    m_HelpFileName = pApProgMgr.GetHelpFileName(m_ConfigNodeName)
                    Try
                        If iDebug = 0 Then
                            ApConfigWork.s = pApProgMgr.GetProgramParam(ConfigNodeName(), "LogFile", "")
                            If ApConfigWork.s = "NOLOG" Then
                                bCreateLog = False
                            Else
                                bCreateLog = True
                            End If
                            ApConfigWork.s = pApProgMgr.GetProgramParam(ConfigNodeName(), "Debug", "")
                            ' A Debug value that is not an integer leaves AppDebugLevel unchanged.
                            If Integer.TryParse(ApConfigWork.s, iDebug) Then AppDebugLevel = iDebug
                        Else
                            AppDebugLevel = iDebug
                            bCreateLog = iDebug <> 0
                        End If
                    Catch ex As Exception
                        ' If reading the parameters fails, logging stays on.
                        bCreateLog = True
                    End Try
                    iniOK = (m_ConfigNodeName <> "")
                End If

                ' The shared logger is made only when logging is wanted and AppDebugLevel is above
                ' 0, and it defaults to My Documents\LogFiles\.
                If pApLogger Is Nothing And bCreateLog And AppDebugLevel > 0 Then
                    If LogFilePath Is Nothing OrElse LogFilePath = "" Then
                        LogFilePath = ApConfigBasic.GetWindowFolder(Environment.SpecialFolder.MyDocuments)
                    End If
                    LogFilePath = IIf(LogFilePath.EndsWith("\"), LogFilePath, LogFilePath & "\")
                    CreateApLogger(LogFilePath & "LogFiles\", LogFileHd)
                End If
                ' bIniConst makes iniConstants run once for all later initConfig calls.
                If Not bIniConst Then
                    iniConstants()
                    bIniConst = True
                End If

                If bCreateLog Then
                    Write2Log("In ApConfig.init ConfigNodeName=" & ConfigNodeName)
                    Write2Log("In ApConfig.init AppDebug=" & AppDebugLevel & " ProgDebugLevel=" & ApConfigBasic.ProgDebugLevel)
                End If
                ' Bit 1 of iDebug turns on the timing line. For example, iDebug 3 gives 3 And 1 =
                ' 1, while iDebug 2 gives 0.
                If (iDebug And 1) = 1 AndAlso ApConfigBasic.LogFileOpened Then
                    Write2Log("ApConfig.iniConifg", True, tTic)
                End If
            End If

        Catch ex As Exception
            iniOK = False
        End Try
        Return iniOK
    End Function

    ''' <summary>
    ''' Does nothing once a shared logger exists. By default the log goes under the temp folder, and
    ''' a given folder is created first.
    ''' </summary>
    Public Shared Sub Try2OpenLogFileTemp(Optional ByVal logFilePath As String = "", Optional ByVal LogFileHd As String = "AP")
        If pApLogger Is Nothing Then
            If logFilePath Is Nothing OrElse logFilePath = "" Then
                Dim tep As String = GetTempFolder()
                tep = IIf(tep.EndsWith("\"), tep, tep & "\")
                logFilePath = tep
            Else
                logFilePath = IIf(logFilePath.EndsWith("\"), logFilePath, logFilePath & "\")
                MakeSureDirectoryPathExists(logFilePath)
            End If
            CreateApLogger(logFilePath & "LogFiles\", LogFileHd)

            Write2Log("In Try2OpenLogFile ConfigNodeName=" & ConfigNodeName)
            Write2Log("In Try2OpenLogFile AppDebug=" & AppDebugLevel & " ProgDebugLevel=" & ApConfigBasic.ProgDebugLevel)
        End If


    End Sub
    ''' <summary>
    ''' A logger passed in wins, then the shared logger, then the base-class logger. bTimeBeforeMsg
    ''' reaches only that last fallback, and the other two always get False.
    ''' </summary>
    Public Shared Function Write2Log(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Long = -1, Optional ByVal bTimeBeforeMsg As Boolean = True, Optional ByVal UID As String = "", Optional ByVal pLoggerIn As ApLogger = Nothing) As Integer

        If pLoggerIn IsNot Nothing Then
            Return pLoggerIn.write2Log(sMsg, bAddTime, nTime, False, UID)
        ElseIf pApLogger Is Nothing Then
            Return ApConfigBasic.write2Log(sMsg, bAddTime, nTime, bTimeBeforeMsg)
        Else
            Return pApLogger.write2Log(sMsg, bAddTime, nTime, False, UID)
        End If

    End Function

    ''' <summary>
    ''' By default, copies from lyrFiles under the application path to lyrFiles next to the current
    ''' map document.
    ''' </summary>
    Public Shared Sub copyLayerFiles(Optional ByVal srcLocation As String = "", Optional ByVal targetLocation As String = "", Optional ByVal pattern As String = "", Optional ByVal bOverwrite As Boolean = False)
        If srcLocation = "" Then srcLocation = AppPath() & "lyrFiles\"
        If targetLocation = "" Then targetLocation = pApProgMgr.pUtils.GetMxdPath(pApProgMgr.pApp) & "lyrFiles\"
        copyFiles(srcLocation, targetLocation, pattern, bOverwrite)
    End Sub

    Public Shared Function getMXDPath() As String
        Return apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
    End Function
    ''' <summary>
    ''' Creates the target folder if needed and copies the matching files. Any exception is logged
    ''' and stops the files not yet copied.
    ''' </summary>
    Public Shared Sub copyFiles(ByVal srcLocation As String, ByVal targetLocation As String, Optional ByVal pattern As String = "*.*", Optional ByVal bOverwrite As Boolean = False)
        Dim bExistBefore As Boolean
        Try
            ApConfigBasic.MakeSureDirExist(targetLocation, bExistBefore)
            targetLocation = IIf(Right(targetLocation, 1) = "\", targetLocation, targetLocation & "\")
            ' A freshly created target cannot hold older copies, so every file is copied.
            If Not bExistBefore Then bOverwrite = True

            Dim infoSourceFolder As New DirectoryInfo(srcLocation)

            If infoSourceFolder.Exists Then
                If pattern = "" Then pattern = "*.*"

                Dim sourceFiles As FileInfo() = infoSourceFolder.GetFiles(pattern)
                'Copy each file in the current folder to the target location that the user specifies
                Dim info As FileInfo
                Dim nFileCount As Integer = sourceFiles.Length
                If nFileCount > 0 Then
                    Dim bCopy As Boolean
                    For i As Integer = 0 To nFileCount - 1

                        info = sourceFiles(i)
                        If bOverwrite Then
                            bCopy = True
                        Else
                            Dim sTargetFileName As String = targetLocation & info.Name
                            Dim nTargetFileLenght As Long = 0
                            ' Without overwrite, a file already at the target is skipped whatever
                            ' its length.
                            If fileExist(sTargetFileName, nTargetFileLenght) Then
                                bCopy = False
                            Else
                                bCopy = True
                            End If
                        End If
                        ' The overwrite flag passed to CopyTo matches bOverwrite, so an existing
                        ' file is replaced only when overwriting was requested or forced.
                        If bCopy Then info.CopyTo(targetLocation & info.Name, bOverwrite)
                    Next

                End If
            End If
        Catch ex As Exception
            write2Log("Apconfig.copyFiles. " & ex.ToString)
        End Try
    End Sub

#End Region

End Class
