' Loads a program configuration through a shared ApProgworkMgr, sets debug and log levels from it,
' and opens a log file when one is called for. It then offers helpers that copy .lyr files and
' restyle map layers from them, copy renderers and labels onto live layers, open coverage
' workspaces and feature classes, and map geometry types to coverage class names. All members are
' Shared and work on static state inherited from ApConfigWork and ApConfigBasic, mainly
' pApProgMgr, pApLogger, the config node name and the debug levels. initConfig must run first,
' because the copy, path and log helpers read the manager and logger it sets up.
Imports System.IO
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Returns True when the config is already loaded or was loaded now with a non-empty
    ''' m_ConfigNodeName, and returns False on any exception. iDebug is ByVal, so changing it inside
    ''' the method never reaches the caller.
    ''' </summary>
    Public Shared Function initConfig(ByVal configFileName As String, Optional ByVal bCreateLog As Boolean = False, Optional ByVal LogFileHd As String = "Ap", Optional ByVal iDebug As Int32 = 0, Optional ByVal LogFilePath As String = "") As Boolean
        Dim bRet As Boolean = True
        Dim dtStart As Int64 = Date.Now.Ticks
        Dim sExePath As String

        Try
            ' If XMLLoaded reports the file as already loaded, the Try is left early and every
            ' later setup step is skipped, so a second call returns True without reloading.
            bRet = XMLLoaded(configFileName)

            If bRet Then
                Exit Try
            End If
            ApConfigBasic.ProgDebugLevel = iDebug
            ApConfigWork.bCreateLogFile = bCreateLog

            sExePath = ApConfig.getExePath
            ' Gives the folder a trailing backslash so that a bare config file name can be
            ' appended to it later.
            sExePath = IIf(Right(sExePath, 1) = "\", sExePath, sExePath & "\")

            Dim charID As System.Guid = New System.Guid("78FF7FA1-FB2F-11D1-94A2-080009EEBECB")
            ' Creates a COM object from the fixed CLSID and uses it as an ArcGIS UID; its Value
            ' names the manager class so that the host application can look up the extension.
            Dim arcUID As ESRI.ArcGIS.esriSystem.UID = System.Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(charID))
            arcUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"

            ' Inside a host application the manager is taken from the loaded extension; without a
            ' host a new standalone manager is built. An existing manager is always reused.
            If ApConfigWork.pApp IsNot Nothing Then
                If ApConfigWork.pApProgMgr Is Nothing Then
                    ApConfigWork.pApProgMgr = CType(ApConfigWork.pApp.FindExtensionByCLSID(arcUID), ApProgworkMgr)
                End If
            Else
                If ApConfigWork.pApProgMgr Is Nothing Then
                    ApConfigWork.pApProgMgr = New ApProgworkMgr
                End If
            End If
            Dim fi As System.IO.FileInfo
            If ApConfigWork.pApProgMgr IsNot Nothing Then
                fi = New FileInfo(configFileName)
                ' A path that exists as given is loaded directly; otherwise the name is resolved
                ' against the executable's folder.
                If fi.Exists Then
                    ConfigNodeName = ApConfigWork.pApProgMgr.LoadXml(configFileName)
                Else
                    ConfigNodeName = ApConfigWork.pApProgMgr.LoadXml(sExePath & configFileName)
                End If
                ' Or evaluates both sides. If the load returned the "not defined" resource string
                ' or an empty name, the load is retried from the executable folder.
                If ConfigNodeName = ApConfigWork.pApProgMgr.GetResString(ApKeyConstants.K_VectorCatalog_NotDef) Or ConfigNodeName = "" Then
                    ConfigNodeName = ApConfigWork.pApProgMgr.LoadXml(sExePath & configFileName)
                End If

                If ConfigNodeName IsNot Nothing Then
                    If configFileName <> "" Then
                        ' Caches the node name under the config file name in m_htConfigs, but only
                        ' for a non-empty file name and a non-Nothing result.
                        ApConfigBasic.HashtableAddValue(ApConfigWork.m_htConfigs, configFileName, ConfigNodeName, True)
                    End If
                End If
                m_HelpFileName = ApConfigWork.pApProgMgr.GetHelpFileName(m_ConfigNodeName)
                Try
                    ' When the caller passes no debug level, the config decides. A LogFile value
                    ' of "NOLOG" turns logging off, and any other value, including a missing one,
                    ' turns it on. A numeric Debug value sets AppDebugLevel, and a non-numeric one
                    ' leaves it unchanged.
                    If iDebug = 0 Then
                        ApConfigWork.s = ApConfigWork.pApProgMgr.GetProgramParam(ConfigNodeName, "LogFile", "")
                        If ApConfigWork.s = "NOLOG" Then
                            bCreateLog = False
                        Else
                            bCreateLog = True
                        End If
                        ApConfigWork.s = ApConfigWork.pApProgMgr.GetProgramParam(ConfigNodeName, "Debug", "")
                        If Int32.TryParse(ApConfigWork.s, iDebug) Then
                            AppDebugLevel = iDebug
                        End If
                    Else
                        ' A debug level from the caller overrides the config, and logging follows
                        ' it: any nonzero level turns the log on.
                        AppDebugLevel = iDebug
                        bCreateLog = If(iDebug = 0, False, True)
                    End If
                Catch ex As Exception
                    ' A failure while reading these parameters still turns logging on.
                    bCreateLog = True
                End Try
                bRet = If(m_ConfigNodeName = "", False, True)
            End If

            ' A logger is created only once, and only when logging is on and AppDebugLevel is
            ' above zero. With the default empty path, log files go to Documents\LogFiles\.
            If (pApLogger Is Nothing) And (bCreateLog = True) And AppDebugLevel > 0 Then
                If LogFilePath Is Nothing OrElse LogFilePath = "" Then
                    LogFilePath = ApConfigBasic.GetWindowFolder(Environment.SpecialFolder.MyDocuments)
                End If

                LogFilePath = IIf(LogFilePath.EndsWith("\"), LogFilePath, LogFilePath & "\")
                CreateApLogger(LogFilePath & "LogFiles\", LogFileHd, True, "", True)
            End If

            ' bIniConst makes iniConstants run once for each process, even across several
            ' initConfig calls.
            If Not bIniConst Then
                iniConstants()
                bIniConst = True
            End If
            If bCreateLog = True Then
                Write2Log("In ApConfig.init ConfigNodeName=" & ConfigNodeName)
                Write2Log("In ApConfig.init AppDebug=" & CStr(AppDebugLevel) & " ProgDebugLevel=" & CStr(ApConfigBasic.ProgDebugLevel))
            End If

            ' Bit 0 of iDebug requests a timing entry. For example, iDebug = 3 has bit 0 set, so
            ' the time elapsed since dtStart is logged if a log file is open.
            If (iDebug And 1) = 1 Then
                If ApConfigBasic.LogFileOpened Then
                    Write2Log("ApConfig.iniConifg", True, dtStart)
                End If
            End If
        Catch ex As Exception
            bRet = False
        Finally
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Creates a fallback logger only when none exists yet. Without a path it writes to the temp
    ''' folder's LogFiles\ subfolder; with a path it first makes sure that directory exists.
    ''' </summary>
    Public Shared Sub Try2OpenLogFileTemp(Optional ByVal logFilePath As String = "", Optional ByVal LogFileHd As String = "AP")
        If (pApLogger Is Nothing) Then
            If logFilePath Is Nothing OrElse logFilePath = "" Then
                Dim sPath As String = ApConfigBasic.GetTempFolder()
                sPath = IIf(sPath.EndsWith("\"), sPath, sPath & "\")
                logFilePath = sPath
            Else
                logFilePath = IIf(logFilePath.EndsWith("\"), logFilePath, logFilePath & "\")
                ApConfigWork.MakeSureDirectoryPathExists(logFilePath)
            End If
            CreateApLogger(logFilePath & "LogFiles\", LogFileHd, True, "", True)
            Write2Log("In Try2OpenLogFile ConfigNodeName=" & ConfigNodeName)
            Write2Log("In Try2OpenLogFile AppDebug=" & CStr(AppDebugLevel) & " ProgDebugLevel=" & CStr(ApConfigBasic.ProgDebugLevel))
        End If
    End Sub
    ''' <summary>
    ''' Chooses where a message goes: an explicit logger wins, then the shared pApLogger, and only
    ''' when neither exists does ApConfigBasic.write2Log take it. bTimeBeforeMsg reaches only that
    ''' last fallback, while both logger paths pass False. The return value is whatever the chosen
    ''' writer returns.
    ''' </summary>
    Public Shared Function Write2Log(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Int64 = -1, Optional ByVal bTimeBeforeMsg As Boolean = True, Optional ByVal UID As String = "", Optional ByVal pLoggerIn As ApHydro.ApLogger = Nothing) As Int32
        Dim iRet As Int32
        If pLoggerIn IsNot Nothing Then
            iRet = pLoggerIn.write2Log(sMsg, bAddTime, nTime, False, UID)
        Else
            If (pApLogger Is Nothing) Then
                iRet = ApConfigBasic.write2Log(sMsg, bAddTime, nTime, bTimeBeforeMsg)
            Else
                iRet = pApLogger.write2Log(sMsg, bAddTime, nTime, False, UID)
            End If
        End If
        Return iRet
    End Function
    ''' <summary>
    ''' Copies the application's lyrFiles folder into a lyrFiles folder beside the path that
    ''' GetMxdPath returns. With an empty target it needs pApProgMgr to be set, so initConfig has to
    ''' run first. An empty pattern means every file.
    ''' </summary>
    Public Shared Sub copyLayerFiles(Optional ByVal srcLocation As String = "", Optional ByVal targetLocation As String = "", Optional ByVal pattern As String = "", Optional ByVal bOverwrite As Boolean = False)
        If srcLocation = "" Then
            srcLocation = AppPath() & "lyrFiles\"
        End If
        If targetLocation = "" Then
            targetLocation = ApConfigWork.pApProgMgr.pUtils.GetMxdPath(ApConfigWork.pApProgMgr.pApp) & "lyrFiles\"
        End If
        copyFiles(srcLocation, targetLocation, IIf(pattern = "", "*.*", pattern), bOverwrite)
    End Sub
    Public Shared Function getMXDPath() As String
        ' Reads the path through ApConfigWork.apProgMgr, not through pApProgMgr.
        getMXDPath = ApConfigWork.apProgMgr.pUtils.GetMxdPath(ApConfigWork.apProgMgr.pApp)
    End Function
    ''' <summary>
    ''' Copies the files that match pattern from srcLocation into targetLocation. A missing source
    ''' folder copies nothing.
    ''' </summary>
    Public Shared Sub copyFiles(ByVal srcLocation As String, ByVal targetLocation As String, Optional ByVal pattern As String = "*.*", Optional ByVal bOverwrite As Boolean = False)
        Dim bTargetExist As Boolean
        Dim dirInfo As DirectoryInfo
        Dim f As System.IO.FileInfo
        Dim fileArr() As FileInfo
        Dim bCopy As Boolean
        Dim nFileCnt, iFile As Int32
        Try
            ' bTargetExist reports whether the target was already there before MakeSureDirExist
            ' ran.
            ApConfigBasic.MakeSureDirExist(targetLocation, bTargetExist)
            targetLocation = IIf(Right(targetLocation, 1) = "\", targetLocation, targetLocation & "\")
            ' A target folder that had to be created holds nothing to protect, so copying switches
            ' to overwrite mode.
            If bTargetExist = False Then
                bOverwrite = True
            End If
            dirInfo = New DirectoryInfo(srcLocation)
            If dirInfo.Exists Then
                If pattern = "" Then
                    pattern = "*.*"
                End If
                fileArr = dirInfo.GetFiles(pattern)
                nFileCnt = fileArr.Length
                If nFileCnt > 0 Then
                    For iFile = 0 To nFileCnt - 1
                        f = fileArr(iFile)

                        ' Without overwrite, a file that already exists in the target is skipped.
                        ' For example, a.lyr and b.lyr in the source with a.lyr already in the
                        ' target means only b.lyr is copied.
                        If bOverwrite Then
                            bCopy = True
                        Else
                            If ApConfigBasic.fileExist(targetLocation & f.Name, 0) Then
                                bCopy = False
                            Else
                                bCopy = True
                            End If
                        End If
                        If bCopy Then
                            f.CopyTo(targetLocation & f.Name, bOverwrite)
                        End If
                    Next
                End If
            End If
        Catch ex As System.Exception
            ' One Try wraps the whole loop, so the first failed copy is logged and the rest of the
            ' files are not attempted.
            Write2Log("Apconfig.copyFiles. " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Restyles each ApLayer that has a live pLayer from a matching .lyr file. Layers whose pLayer
    ''' is Nothing are skipped.
    ''' </summary>
    Public Shared Sub setApLayerRenders(ByVal apLayers As ApLayers, Optional ByVal layerFilesPath As String = "", Optional ByVal alternatePath As String = "")
        Dim apLayer As ApLayer
        Dim bExist As Boolean
        Dim defaultLayerPath, fullFileName As String
        Try
            defaultLayerPath = AppPath() & "lyrfiles\"
            If layerFilesPath = "" Then
                layerFilesPath = defaultLayerPath
            Else
                ' A custom folder that does not exist is replaced by the application's default
                ' lyrfiles folder, which is created if needed.
                If Not ApConfigBasic.DirExist(layerFilesPath, False) Then
                    layerFilesPath = AppPath() & "lyrfiles\"
                    ApConfigBasic.MakeSureDirExist(layerFilesPath, bExist)
                End If
            End If
            layerFilesPath = IIf(Right(layerFilesPath, 1) = "\", layerFilesPath, layerFilesPath & "\")
            For Each apLayer In apLayers.Values
                If apLayer.pLayer IsNot Nothing Then
                    ' Candidates are tried in this order: AliasName, then Name, then TagName in
                    ' layerFilesPath, and then the same three in the default folder. When none
                    ' exists, the last candidate, default\TagName.lyr, is still passed on so that
                    ' setLayerRenderer can try alternatePath.
                    fullFileName = layerFilesPath & apLayer.AliasName & ".lyr"
                    If Not ApConfigBasic.fileExist(fullFileName, 0) Then
                        fullFileName = layerFilesPath & apLayer.Name & ".lyr"
                        If Not ApConfigBasic.fileExist(fullFileName, 0) Then
                            fullFileName = layerFilesPath & apLayer.TagName & ".lyr"
                            If Not ApConfigBasic.fileExist(fullFileName, 0) Then
                                fullFileName = defaultLayerPath & apLayer.AliasName & ".lyr"
                                If Not ApConfigBasic.fileExist(fullFileName, 0) Then
                                    fullFileName = defaultLayerPath & apLayer.Name & ".lyr"
                                    If Not ApConfigBasic.fileExist(fullFileName, 0) Then
                                        fullFileName = defaultLayerPath & apLayer.TagName & ".lyr"
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' The Boolean result is ignored. An exception anywhere in the loop is
                    ' swallowed silently and stops processing of the remaining layers.
                    setLayerRenderer(apLayer.pLayer, fullFileName, Nothing, alternatePath)
                End If
            Next
        Catch ex As System.Exception
        End Try
    End Sub
    ''' <summary>
    ''' Copies symbology from a layer file onto pLayerIn. Feature layers get the renderer and
    ''' labels, and mosaic or raster layers get a raster renderer. Any other layer type is left
    ''' alone and the result is True. The result is False only when an exception is caught and
    ''' logged.
    ''' </summary>
    Public Shared Function setLayerRenderer(ByVal pLayerIn As ESRI.ArcGIS.Carto.ILayer, ByVal fullFileName As String, Optional ByVal layerFile As IGxLayer = Nothing, Optional ByVal alternatePath As String = "") As Boolean
        Dim bRet As Boolean
        Dim nFieldCount As Int32
        Dim oFileInfo As FileInfo
        Dim annotationLayer As IAnnotateLayerProperties = Nothing
        Dim annotationFeature As IAnnotateLayerProperties = Nothing
        Dim pAnnoClasses As IAnnotateLayerPropertiesCollection
        Dim annoClasses As IAnnotateLayerPropertiesCollection
        Dim pFeatureRenderer As IFeatureRenderer
        Dim geoFeatureLayerLayerFile As IGeoFeatureLayer
        Dim geoFeatureLayerFresh As IGeoFeatureLayer
        Dim pILabelEngineLayerPropertiesLayerFile As ILabelEngineLayerProperties
        Dim pLabelEngineLayerPropertiesFresh As ILabelEngineLayerProperties
        Dim uniquevalRenderer As IUniqueValueRenderer
        Dim sFilePath, fName As String
        Dim placeHoldr As String = ""
        annotationFeature = Nothing
        annotationLayer = Nothing
        Try
            If layerFile Is Nothing Then
                ' When the .lyr file is missing, a file with the same name is looked for in
                ' alternatePath and copied to the expected location. If that copy fails, the
                ' alternate file is read in place instead.
                bRet = ApConfigBasic.fileExist(fullFileName, 0)
                If Not bRet Then
                    If ApConfigBasic.DirExist(alternatePath, False) Then
                        alternatePath = IIf(Right(alternatePath, 1) = "\", alternatePath, alternatePath & "\")
                        fName = ApConfigBasic.GetFileName(fullFileName, placeHoldr, "", "")
                        bRet = ApConfigBasic.fileExist(alternatePath & fName, 0)
                        If bRet Then
                            Try
                                oFileInfo = New FileInfo(fullFileName)
                                sFilePath = oFileInfo.DirectoryName
                                ApConfigWork.MakeSureDirectoryPathExists(sFilePath)
                                File.Copy(alternatePath & fName, fullFileName)
                            Catch ex As Exception
                                fullFileName = alternatePath & fName
                            End Try
                        End If
                    End If
                End If
                Dim charIDf As System.Guid = New System.Guid("BDBBB40F-D0B2-11D1-AED9-080009EC734B")
                ' Creates a COM object from the fixed CLSID, which is used as IGxLayer and,
                ' through IGxFile, pointed at the file path. The path is not checked again here,
                ' so a file that still does not exist surfaces as an exception later on.
                layerFile = System.Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(charIDf))
                Dim gxf As IGxFile = CType(layerFile, IGxFile)
                gxf.Path = fullFileName
            End If
            If layerFile IsNot Nothing Then
                Try
                    If TypeOf pLayerIn Is ESRI.ArcGIS.Carto.FeatureLayer Then
                        geoFeatureLayerFresh = CType(pLayerIn, IGeoFeatureLayer)
                        geoFeatureLayerLayerFile = CType(layerFile.Layer, IGeoFeatureLayer)
                        ' A fresh feature layer that is not Valid is left untouched, yet the
                        ' result is still True.
                        If geoFeatureLayerFresh.Valid Then
                            pFeatureRenderer = geoFeatureLayerLayerFile.Renderer
                            If TypeOf pFeatureRenderer Is UniqueValueRenderer Then
                                uniquevalRenderer = CType(pFeatureRenderer, IUniqueValueRenderer)
                                nFieldCount = uniquevalRenderer.FieldCount
                                ' A unique-value renderer is copied only when its last field
                                ' exists in the target feature class. For example, a renderer
                                ' keyed on "TYPE" is not applied to a class without a TYPE field,
                                ' while the labels are still copied below.
                                If nFieldCount > 0 Then
                                    If geoFeatureLayerFresh.FeatureClass.FindField(uniquevalRenderer.Field(nFieldCount - 1)) >= 0 Then
                                        geoFeatureLayerFresh.Renderer = geoFeatureLayerLayerFile.Renderer
                                    End If
                                End If
                            Else
                                geoFeatureLayerFresh.Renderer = geoFeatureLayerLayerFile.Renderer
                            End If
                            annoClasses = geoFeatureLayerLayerFile.AnnotationProperties
                            pAnnoClasses = geoFeatureLayerFresh.AnnotationProperties
                            ' Only the first annotation class of each layer, at index 0, is used.
                            ' The target's class is renamed "Default" and receives the file's
                            ' where clause, label expression and text symbol.
                            annoClasses.QueryItem(0, annotationLayer, Nothing, Nothing)
                            pAnnoClasses.QueryItem(0, annotationFeature, Nothing, Nothing)
                            annotationFeature.Class = "Default"
                            annotationFeature.WhereClause = annotationLayer.WhereClause
                            pILabelEngineLayerPropertiesLayerFile = CType(annotationLayer, ILabelEngineLayerProperties)
                            pLabelEngineLayerPropertiesFresh = CType(annotationFeature, ILabelEngineLayerProperties)
                            pLabelEngineLayerPropertiesFresh.Expression = pILabelEngineLayerPropertiesLayerFile.Expression
                            pLabelEngineLayerPropertiesFresh.Symbol = pILabelEngineLayerPropertiesLayerFile.Symbol
                            ' The display field and the DisplayAnnotation flag are copied too, so
                            ' label visibility follows the layer file.
                            geoFeatureLayerFresh.DisplayField = geoFeatureLayerLayerFile.DisplayField
                            geoFeatureLayerFresh.DisplayAnnotation = geoFeatureLayerLayerFile.DisplayAnnotation
                        End If
                    Else
                        If TypeOf pLayerIn Is ESRI.ArcGIS.Carto.IMosaicLayer Then
                            Dim mosaicLayerFreshMxd As ESRI.ArcGIS.Carto.IMosaicLayer
                            Dim imageServerLayerFreshMxd As ESRI.ArcGIS.Carto.IImageServerLayer
                            mosaicLayerFreshMxd = CType(pLayerIn, ESRI.ArcGIS.Carto.IMosaicLayer)
                            ' On a mosaic layer the renderer is set on its preview image-server
                            ' layer, not on the mosaic itself.
                            imageServerLayerFreshMxd = mosaicLayerFreshMxd.PreviewLayer
                            If TypeOf layerFile.Layer Is ESRI.ArcGIS.Carto.IMosaicLayer Then
                                Dim mosaicLayerLayerFile As ESRI.ArcGIS.Carto.IMosaicLayer
                                Dim imageServerLayerLayerFile As ESRI.ArcGIS.Carto.IImageServerLayer
                                mosaicLayerLayerFile = CType(layerFile.Layer, ESRI.ArcGIS.Carto.IMosaicLayer)
                                imageServerLayerLayerFile = mosaicLayerLayerFile.PreviewLayer
                                ' The source renderer comes from the file's mosaic preview layer
                                ' when the file holds a mosaic, or from its raster layer when it
                                ' holds a raster. Any other file content changes nothing.
                                imageServerLayerFreshMxd.Renderer = imageServerLayerLayerFile.Renderer
                            Else
                                If TypeOf layerFile.Layer Is ESRI.ArcGIS.Carto.IRasterLayer Then
                                    Dim rasterLayerLayerFile As ESRI.ArcGIS.Carto.IRasterLayer = CType(layerFile.Layer, ESRI.ArcGIS.Carto.IRasterLayer)
                                    imageServerLayerFreshMxd.Renderer = rasterLayerLayerFile.Renderer
                                End If
                            End If
                        Else
                            If TypeOf pLayerIn Is ESRI.ArcGIS.Carto.IRasterLayer Then
                                Dim rasterLayerFreshMxd As ESRI.ArcGIS.Carto.IRasterLayer
                                rasterLayerFreshMxd = CType(pLayerIn, IRasterLayer)
                                ' A raster target likewise takes the renderer from either a mosaic
                                ' preview layer or a raster layer in the file.
                                If TypeOf layerFile.Layer Is ESRI.ArcGIS.Carto.IMosaicLayer Then
                                    Dim mosaicLayerLayerFile As ESRI.ArcGIS.Carto.IMosaicLayer
                                    Dim imageServerLayerLayerFile As ESRI.ArcGIS.Carto.IImageServerLayer
                                    mosaicLayerLayerFile = CType(layerFile.Layer, ESRI.ArcGIS.Carto.IMosaicLayer)
                                    imageServerLayerLayerFile = mosaicLayerLayerFile.PreviewLayer
                                    rasterLayerFreshMxd.Renderer = imageServerLayerLayerFile.Renderer
                                Else
                                    If TypeOf layerFile.Layer Is ESRI.ArcGIS.Carto.IRasterLayer Then
                                        Dim rasterLayerLayerFile As ESRI.ArcGIS.Carto.IRasterLayer
                                        rasterLayerLayerFile = CType(layerFile.Layer, ESRI.ArcGIS.Carto.IRasterLayer)
                                        rasterLayerFreshMxd.Renderer = rasterLayerLayerFile.Renderer
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Write2Log("ApConfig.setLayerRenderer: " & ex.ToString)
                    Return False
                End Try
            End If
            Return True
        Catch ex As Exception
            Write2Log("ApConfig.setLayerRenderer: " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a workspace factory from a fixed CLSID and opens sPath with it. Any failure,
    ''' including a bad path, returns Nothing instead of throwing.
    ''' </summary>
    Public Shared Function openAIWorkspace(ByVal sPath As String) As IWorkspace
        Dim ws As IFeatureWorkspace

        Try
            Dim charID As System.Guid = New System.Guid("1D887452-D9F2-11D1-AA81-00C04FA33A15")
            Dim ipWorkspaceFactory As IWorkspaceFactory = System.Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(charID))
            ws = ipWorkspaceFactory.OpenFromFile(sPath, 0)
        Catch ex As Exception
            ws = Nothing
        End Try

        Return ws
    End Function

    ''' <summary>
    ''' Finds a feature class inside the feature dataset named sCoverName. A passed workspace wins
    ''' over sPath, and with neither, Nothing is returned.
    ''' </summary>
    Public Shared Function openAICoverage(ByVal sCoverName As String, ByVal sPath As String, ByVal sType As String, ByVal sCovFCName As String, Optional ByVal pWorkspace As IFeatureWorkspace = Nothing) As IFeatureClass
        Dim pFDataset As IFeatureDataset
        Dim pEnumDataset As IEnumDataset
        Dim pFClass As IFeatureClass
        Dim pFC As IFeatureClass = Nothing
        Dim pws As IFeatureWorkspace

        Try
            If pWorkspace Is Nothing Then
                If sPath <> "" Then
                    pws = openAIWorkspace(sPath)
                End If
            Else
                pws = pWorkspace
            End If

            If Not pws Is Nothing Then
                pFDataset = pws.OpenFeatureDataset(sCoverName)

                If Not pFDataset Is Nothing Then
                    pEnumDataset = pFDataset.Subsets

                    ' The first search matches sCovFCName against each subset's AliasName,
                    ' ignoring case, and stops at the first hit.
                    If sCovFCName <> "" Then
                        sCovFCName = UCase(sCovFCName)
                        pFClass = pEnumDataset.Next
                        Do Until pFClass Is Nothing
                            If sCovFCName = UCase(pFClass.AliasName) Then
                                pFC = pFClass
                                Exit Do
                            End If

                            pFClass = pEnumDataset.Next
                        Loop
                    End If

                    ' The fallback search matches by type name. An empty sType defaults to
                    ' "point", and sType is trimmed and lowercased, while sCovFCName is only
                    ' uppercased. For example, sType " Arc " becomes "arc" and matches a subset
                    ' whose alias is "arc".
                    If pFC Is Nothing Then
                        If sType = "" Then
                            sType = "point"
                        End If

                        sType = LCase(Trim(sType))
                        ' Reset is needed because the name search may already have used up the
                        ' enumerator.
                        pEnumDataset.Reset()
                        pFClass = pEnumDataset.Next

                        Do Until pFClass Is Nothing
                            If sType = LCase(pFClass.AliasName) Then
                                pFC = pFClass
                                Exit Do
                            End If

                            pFClass = pEnumDataset.Next
                        Loop
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        ' Exceptions are swallowed, so an unopenable dataset or workspace yields Nothing, or
        ' whatever class had been found before the error.
        Return pFC
    End Function

    ''' <summary>
    ''' Maps a geometry type to "arc", "polygon" or "point", the same words that openAICoverage
    ''' compares aliases against. Curve and segment types count as arc, bags and envelopes count as
    ''' polygon, and any unlisted type returns an empty string.
    ''' </summary>
    Public Shared Function getTypeName(ByVal geomType As esriGeometryType) As String
        Dim sRet As String = ""

        Select Case geomType
            Case esriGeometryType.esriGeometryLine, esriGeometryType.esriGeometryPath, esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryCircularArc, esriGeometryType.esriGeometryBezier3Curve, esriGeometryType.esriGeometryEllipticArc, esriGeometryType.esriGeometryRay
                sRet = "arc"
            Case esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryBag, esriGeometryType.esriGeometryEnvelope
                sRet = "polygon"
            Case esriGeometryType.esriGeometryMultipoint, esriGeometryType.esriGeometryPoint
                sRet = "point"
        End Select

        Return sRet
    End Function

End Class
