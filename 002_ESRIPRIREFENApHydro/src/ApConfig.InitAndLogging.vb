Imports System.Reflection
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Xml
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI


''' <summary>
''' The ApHydro module should have a ApConfig class
''' ApConfig holds all global variables used by the module.
''' TheApConfig.pApLogger.write2log method is used by all functions in the module for writting out objects reference, function runtime .... etc for debugging purpose.
''' </summary>
''' <remarks></remarks>
Partial Public Class ApConfig
    Inherits ApConfigWork

    'hydro APP
    'access views from a ApHydro.udl data file

    Public Shared Function ThiessenPolyViaRaster(ByVal pPointFC As IFeatureClass, ByVal nCellSize As Integer, ByVal sValueField As String, Optional ByVal sSnapRaster As String = "", Optional ByRef sPath2ThiessenRaster As String = "", Optional ByVal pMaskPolygon As IPolygon = Nothing, Optional ByRef sPath2ThiessenFC As String = "", Optional ByRef trackCancel As ITrackCancel = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Integer

        ' Builds Thiessen polygons from points: rasterize the points, fill every empty cell
        ' with the value of the nearest point, then convert the raster back to polygons.
        ' Returns 0 on success and -998 on any failure.
        Dim bOverWriteOutput As Boolean
        Dim bAddOutputs2Map As Boolean
        Dim pGeoProc As IGeoProcessor
        Dim sCellSize As String
        Dim sExtent As String
        Dim nRetVal As Integer = 0

        Const K_Scratch_String As String = "%scratchworkspace%\"
        Dim sSnapRasterSave As String
        Dim pEnv As IGeoProcessorResult
        Dim m_GpUtilities As IGPUtilities2
        Dim pEnvExtent As IEnvelope
        Dim pVarArray As IVariantArray


        Try

            ' The output paths are ByRef, so the caller gets back the scratch paths that were
            ' actually used when it passed none.
            If sPath2ThiessenRaster = "" Then
                sPath2ThiessenRaster = K_Scratch_String & "ThieR"
            End If

            If sPath2ThiessenFC = "" Then
                sPath2ThiessenFC = K_Scratch_String & LN_THIESSENPOLY
            End If

            'Runs the GP tool.

            m_GpUtilities = New GPUtilities
            pGeoProc = New GeoProcessor
            pVarArray = New VarArray()

            ' These settings are saved before anything changes so the Finally block can put
            ' them back, even when a tool fails.
            bOverWriteOutput = pGeoProc.OverwriteOutput
            bAddOutputs2Map = pGeoProc.AddOutputsToMap
            sSnapRasterSave = CStr(pGeoProc.GetEnvironmentValue("SnapRaster"))

            pGeoProc.AddOutputsToMap = False
            ' The intermediate rasters have fixed names in the scratch workspace, so overwrite
            ' must be on or a second run fails on existing datasets. Outputs are kept out of
            ' the map so intermediates are not added as layers.
            pGeoProc.OverwriteOutput = True

            If sSnapRaster <> "" Then
                pGeoProc.SetEnvironmentValue("SnapRaster", sSnapRaster)
            End If

            ' A zero or negative cell size becomes 5, and the same value is used for the
            ' environment and for PointToRaster.
            If nCellSize <= 0 Then
                nCellSize = 5
            End If

            'input cellsize is 0, calculate default else use input cellsize
            'point cover extent for cellsize calcuation will be use unless it is the same as the extent of SnapRaster
            'cellsize is stored in Map
            sCellSize = CStr(pGeoProc.GetEnvironmentValue("CellSize"))
            pGeoProc.SetEnvironmentValue("cellsize", nCellSize)

            sExtent = CStr(pGeoProc.GetEnvironmentValue("Extent"))

            'extent of pPolygon is used to replace SnapRaster's extent, 
            'so the output will have two cells outside of SnapRaster's extent
            If Not pMaskPolygon Is Nothing Then
                ' Only the mask's envelope bounds the analysis, not its shape. For example,
                ' XMin 100, YMin 200, XMax 500, YMax 800 gives the extent string "100 200 500
                ' 800".
                pEnvExtent = pMaskPolygon.Envelope
                pGeoProc.SetEnvironmentValue("Extent",
                CStr(pEnvExtent.XMin) & " " & CStr(pEnvExtent.YMin) & " " &
                CStr(pEnvExtent.XMax) & " " & CStr(pEnvExtent.YMax))
            End If


            ' An empty or unknown field falls back to the OID field, so each point has a
            ' distinct value and gets its own zone.
            If sValueField = "" OrElse pPointFC.Fields.FindField(sValueField) < 0 Then
                sValueField = pPointFC.OIDFieldName
            End If

            ' PntRaster, ISNullR and ConRslt are fixed scratch names that are overwritten on
            ' every call.
            Dim sPntRaster As String = K_Scratch_String & "PntRaster"

            pVarArray = New VarArray()
            pVarArray.Add(pPointFC)
            pVarArray.Add(sValueField)
            pVarArray.Add(sPntRaster)
            pVarArray.Add("")
            pVarArray.Add("")
            ' Arguments are positional: input features, value field, output, then cell
            ' assignment and priority field left empty for the tool defaults, then the cell
            ' size.
            pVarArray.Add(nCellSize)

            pEnv = pGeoProc.Execute("PointToRaster_conversion", pVarArray, Nothing)

            'get NotNullRaster
            Dim sIsNullRaster As String = K_Scratch_String & "ISNullR"
            pVarArray = New VarArray()
            pVarArray.Add(sPntRaster)
            pVarArray.Add(sIsNullRaster)
            ' IsNull writes 1 where PntRaster has no point and 0 where a point was rasterized.
            ' Con below depends on this 0/1 meaning.
            pEnv = pGeoProc.Execute("IsNull_sa", pVarArray, Nothing)

            Dim sConRaster As String = K_Scratch_String & "ConRslt"
            pVarArray = New VarArray()
            pVarArray.Add(sIsNullRaster)
            pVarArray.Add(sPntRaster)
            pVarArray.Add(sConRaster)
            pVarArray.Add("-255")
            pVarArray.Add("value = 0")
            ' Con takes the condition raster, the true raster, the output, the false constant
            ' and the where clause. Where IsNull is 0 (a point fell in the cell) the point's
            ' value is kept, and every other cell gets -255, so the -255 cells are exactly the
            ' empty cells of PntRaster.
            pEnv = pGeoProc.Execute("Con_sa", pVarArray, Nothing)

            'use nibble to fill cells where not null raster's value is 0 (null areas) 
            'Nibble_sa evaluates the input rasters on a cell-by-cell basis. It assigns the value of either the resampled Input raster or the Nibble mask to the output corresponding cell location.
            pVarArray = New VarArray()
            pVarArray.Add(sConRaster)
            pVarArray.Add(sPntRaster)
            pVarArray.Add(sPath2ThiessenRaster)
            ' Nibble replaces the cells of ConRaster that are NoData in the mask raster
            ' (PntRaster) with the nearest unmasked value. That overwrites every -255 cell
            ' with the value of the closest point, which is the raster form of the Thiessen
            ' polygons.
            pEnv = pGeoProc.Execute("Nibble_sa", pVarArray, Nothing)

            'convert notnull cells to polygon feature class
            pVarArray = New VarArray()
            pVarArray.Add(sPath2ThiessenRaster)
            pVarArray.Add(sPath2ThiessenFC)
            pVarArray.Add("SIMPLIFY")
            pVarArray.Add("Value")
            ' The raster value is written to the "Value" field so each polygon links back to
            ' its point's value field (or OID). SIMPLIFY smooths the stair-step cell edges.
            pEnv = pGeoProc.Execute("RasterToPolygon_conversion", pVarArray, Nothing)


        Catch ex As Exception

            nRetVal = -998
            ' messages may be Nothing; the failure text still goes through ShowMsgGP with
            ' severity 3.
            ShowMsgGP(messages, "ThiessenPolyViaRaster: " & ex.Message, True, True, Nothing, 3)
        Finally

            ' pGeoProc is Nothing when the failure happens before it is created, and then
            ' nothing is restored.
            If Not pGeoProc Is Nothing Then
                pGeoProc.AddOutputsToMap = bAddOutputs2Map
                pGeoProc.OverwriteOutput = bOverWriteOutput
                'put back some geoprocessor environment variables.

                pGeoProc.SetEnvironmentValue("SnapRaster", sSnapRasterSave)
                ' Snap raster, cell size and extent are always written back, even when the
                ' saved value is empty.
                pGeoProc.SetEnvironmentValue("CellSize", sCellSize)
                pGeoProc.SetEnvironmentValue("Extent", sExtent)
            End If
        End Try

        Return nRetVal

    End Function


    ''' <summary>
    ''' Read and Write
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Property AppDebugLevel As Integer
        Get
            Return mAppDebugLevel
        End Get
        Set(ByVal value As Integer)
            mAppDebugLevel = value
        End Set
    End Property

    ''' <summary>
    ''' Read and Write
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Property pApLogger As ApLogger
        Get
            Return mApLogger
        End Get
        Set(ByVal value As ApLogger)
            mApLogger = value
        End Set
    End Property

    ''' <summary>
    ''' create a ApLogger instance if it has not being done already.
    ''' </summary>
    ''' <param name="logFilePath"></param>
    ''' <param name="LogFileHd"></param>
    ''' <param name="bAddDateTimeString">add datetime in filename</param>
    ''' <param name="sConfigName"></param>
    ''' <param name="bWriteDT">write datetime to the first line of the log file</param>
    ''' <param name="nTimeLength">default 14;10: write to second 14: write to millisecond</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateMyApLogger(Optional ByVal logFilePath As String = "", Optional ByVal LogFileHd As String = "AP",
                                            Optional ByVal bAddDateTimeString As Boolean = True, Optional ByVal sConfigName As String = "",
                                            Optional ByVal bWriteDT As Boolean = True, Optional ByVal nTimeLength As Integer = 14) As ApLogger
        ' Always builds a new logger and does not store it in pApLogger. Exceptions are
        ' swallowed, so the result is Nothing when creation fails.
        Dim pApLog As ApLogger = Nothing
        Try
            If logFilePath = "" Then
                'use user's personal data's LogFiles folder as default path
                'for AP released version, use this path
                'AP-Users should no try to change ApConfig's logFilePath
                Dim pFolder As String
                pFolder = ApConfigBasic.GetWindowFolder(Environment.SpecialFolder.Personal)
                pFolder = IIf(Right(pFolder, 1) = "\", pFolder, pFolder & "\")
                logFilePath = pFolder & "LogFiles\"
            End If
            pApLog = New ApLogger(logFilePath, LogFileHd, bAddDateTimeString)

            If pApLog Is Nothing Then
                ' use input filename for filename when decide to log in same folder as mxd.
                logFilePath = IIf(logFilePath.EndsWith("\"), logFilePath, logFilePath & "\")
                'recreate apLogger if failed to create in user's folder.
                pApLog = New ApLogger(logFilePath, LogFileHd, bAddDateTimeString)
            End If

        Catch ex As Exception

        Finally
            ' Header lines are written only when a logger exists. The row of asterisks closes
            ' the header.
            If Not pApLog Is Nothing Then
                'here to add initial message to the clsASWDlog
                If bWriteDT Then
                    pApLog.write2Log("Logfile Created at " & DateTime.Now.ToString &
                                     "; AppDebug=" & CStr(AppDebugLevel) &
                                    "; ProgDebugLevel=" & CStr(ApConfigBasic.ProgDebugLevel))
                End If
                If sConfigName <> "" Then
                    pApLog.write2Log("ConfigName=" & sConfigName)
                End If
                pApLog.write2Log("****************************************************************************************")
            End If
        End Try
        Return pApLog

    End Function
    ''' <summary>
    ''' Use function CreateMyApLogger in every functions.
    ''' </summary>
    ''' <param name="logFilePath"></param>
    ''' <param name="LogFileHd"></param>
    ''' <param name="bAddDateTimeString"></param>
    ''' <param name="sConfigName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateApLogger(Optional ByVal logFilePath As String = "", Optional ByVal LogFileHd As String = "AP", Optional ByVal bAddDateTimeString As Boolean = True, Optional ByVal sConfigName As String = "", Optional ByVal bWriteDT As Boolean = True) As ApLogger

        ' The shared logger is created only once. Later calls return it and ignore every
        ' argument. Errors are swallowed, so Nothing can be returned.
        Dim pFolder As String
        Try
            If pApLogger Is Nothing _
            Then
                If logFilePath = "" Then
                    'use user's personal data's LogFiles folder as default path
                    'for AP released version, use this path
                    'AP-Users should no try to change ApConfig's logFilePath
                    pFolder = ApConfigBasic.GetWindowFolder(Environment.SpecialFolder.Personal)
                    pFolder = IIf(Right(pFolder, 1) = "\", pFolder, pFolder & "\")
                    logFilePath = pFolder & "LogFiles\"
                End If
                ' use input filename for filename when decide to log in same folder as mxd.
                logFilePath = IIf(logFilePath.EndsWith("\"), logFilePath, logFilePath & "\")

                mApLogger = New ApLogger(logFilePath, LogFileHd, bAddDateTimeString)
                Write2Log("AppDebug=" & CStr(AppDebugLevel) &
                          " ProgDebugLevel=" & CStr(ApConfigBasic.ProgDebugLevel) & ". OpenedAt=" & DateTime.Now.ToString)
                If sConfigName <> "" Then
                    Write2Log("ConfigName=" & sConfigName)
                End If
            End If
        Catch ex As Exception

        End Try
        Return mApLogger

    End Function

    ''' <summary>
    ''' read only property - the lib folder where this Assembly(dll) is places. 
    ''' After downloading unzipping ApOne to Lib Folder, need to add this Lib Folder into PATH Environment variable.
    ''' reference: https://support.microsoft.com/en-us/help/310519/how-to-manage-environment-variables-in-windows-xp
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property getExePath As String
        Get
            ' Computed on first read and cached. This is the folder of this dll, always ending
            ' in a backslash.
            If mExePath = "" Then
                Dim fullPathFilename As String = Assembly.GetExecutingAssembly().Location
                Dim fileInfo As New System.IO.FileInfo(fullPathFilename)

                'AP app should not be installed to program Files folder to avoid issues
                mExePath = fileInfo.DirectoryName
                'add backslash to the pathfolder name if required
                mExePath = IIf(mExePath.EndsWith("\"), mExePath, mExePath & "\")
            End If
            Return mExePath
        End Get
    End Property

    ''' <summary>
    ''' Read and Write
    ''' use this instead of directly use m_ConfigNodeName
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property ConfigNodeName(Optional ByVal configurationFileName As String = "") As String
        Get
            ' Reading with a file name returns the node name that initConfig recorded for it,
            ' or the current name if none was recorded. The result also becomes the current
            ' name, so a read changes what later calls without a file name return.
            If Trim(configurationFileName) = "" Then
                Return m_ConfigNodeName
            Else
                ConfigNodeName = ApConfigBasic.HashtableGetString(htConfigs, configurationFileName, "")


                If ConfigNodeName = "" Then
                    ConfigNodeName = m_ConfigNodeName
                End If
                ' make m_ConfigName = ConfigName so m_ConfigName can always point to the last loaded config XML
                m_ConfigNodeName = ConfigNodeName

            End If
        End Get
        Set(ByVal Value As String)
            m_ConfigNodeName = Value
        End Set
    End Property

    Public Shared ReadOnly Property pMap() As IMap
        Get
            Return pDoc.FocusMap
        End Get
    End Property

    Public Shared ReadOnly Property pDoc() As IMxDocument
        Get
            Return CType(pApp.Document, IMxDocument)
        End Get
    End Property


    ''' <summary>
    ''' check in application hasAp
    ''' </summary>
    ''' <param name="pApp"></param>
    ''' <param name="bSilence"></param>
    ''' <param name="sTitle"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ApFrameworkLoaded(ByVal pApp As IApplication, Optional ByVal bSilence As Boolean = True, Optional ByVal sTitle As String = "") As Boolean
        Dim bRlt As Boolean = True
        Try
            ' The manager is looked up only once. Once it is cached, later calls return True
            ' even when pApp is Nothing.
            If pApProgMgr Is Nothing AndAlso Not pApp Is Nothing Then
                Dim pUID As New UID
                pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
                pApProgMgr = pApp.FindExtensionByCLSID(pUID)
            End If

            bRlt = Not pApProgMgr Is Nothing

        Catch ex As Exception
            bRlt = False

        Finally

        End Try


        ' This sits after the Try, so the message also appears when the lookup threw.
        If bRlt = False AndAlso bSilence = False Then
            MsgBox("ApFramework is not loaded.", MsgBoxStyle.OkOnly, sTitle)
        End If
        Return bRlt

    End Function

    ''' <summary>
    ''' Check if XML is loaded
    ''' </summary>
    ''' <param name="configFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function XMLLoaded(ByVal configFileName As String) As Boolean
        Dim bRlt As Boolean = False

        ' The node is looked up as root/nodeName. An empty node name or a lookup exception
        ' gives False.
        Dim sConfigNodeName As String = GetConfigNodeName(configFileName)
        If sConfigNodeName <> "" Then
            Dim pXmlNode As XmlNode
            Try
                pXmlNode = apProgMgr.XMLMgr.GetNodeByName(K_RootNodeName & "/" & sConfigNodeName, Nothing)
                If pXmlNode Is Nothing Then
                    bRlt = False
                Else
                    bRlt = True
                End If
            Catch ex As Exception
                bRlt = False
            Finally

            End Try
        Else
            bRlt = False
        End If
        Return bRlt


    End Function
    ''' <summary>
    ''' Using ReadOnly insted of Getter because we do not want the user to change the name of the HelpFilename 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property helpFileName() As String
        Get
            Return m_HelpFileName
        End Get

    End Property


    ''' <summary>
    ''' Stops at the first failing layer. sMsg is appended to, so text the caller already put in
    ''' it is kept.
    ''' </summary>
    Public Shared Function allLayersOk(ByRef apLayers As ApLayers, Optional ByRef sMsg As String = "") As Boolean
        'function to check if all Hydor layers are Ok
        Dim bRlt As Boolean = True

        Try
            If apLayers Is Nothing Then
                sMsg = sMsg & "apLayers is nothing."
                bRlt = False
            ElseIf apLayers.Count = 0 Then
                sMsg = sMsg & "apLayers.count=0."
                bRlt = False
            Else
                Dim pLayer As ApLayer
                Dim pLyr As ILayer
                Dim pTable As ITable

                For Each pLayer In apLayers.Values
                    pLyr = pLayer.pLayer
                    ' A layer that is missing and not allowed to be null still passes when it
                    ' has a table.
                    If pLyr Is Nothing AndAlso pLayer.AllowNull = False Then
                        pTable = pLayer.pTable
                        If pTable Is Nothing Then
                            sMsg = sMsg & " " & pLayer.Name & "'s pLayer/pTable is nothing."
                            bRlt = False
                            Exit For
                        End If

                    ElseIf pLayer.LayerType = ApLayer.ApLayerType.EngineLayer Then
                        ' Engine layers must be valid unless AllowNull is set.
                        If Not pLyr Is Nothing AndAlso pLyr.Valid = False AndAlso pLayer.AllowNull = False Then
                            sMsg = sMsg & " " & pLayer.Name & "'s pLayer is not valid."
                            bRlt = False
                            Exit For
                        End If

                    Else
                        If pLayer.pLayer Is Nothing AndAlso pLayer.LayerType = ApLayer.ApLayerType.TableView Then

                            If pLayer.AllowNull = False Then
                                bRlt = False
                                Exit For
                            End If
                        End If

                    End If
                Next

            End If
        Catch ex As Exception
            ApConfigBasic.write2Log("allLayersOK,-233 " & ex.ToString, False)
            sMsg = sMsg & ", " & ex.ToString
            bRlt = False
        End Try
        Return bRlt

    End Function


    ''' <summary>
    ''' initConfig(Constants) should be called before anything else is called, although all call to ApConfig.function will automatically call initConfig as well
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' for FloodMap application, need to set default XML App Id first so it will load the right XML to AppTree
    ''' There is a problem to set FMap as the Default XML Node name HERE.
    ''' when user treat HMS project as an AP one.  HMS version 4,3 changed to using fmap even the tree id string is not, which is hms project tree name. have to set it in function form loads.
    ''' </remarks>
    Public Shared Function initConfig(ByVal configFileName As String, Optional ByVal bCreateLog As Boolean = False, Optional ByVal LogFileHd As String = "Ap", Optional ByVal iDebug As Integer = 0, Optional ByVal LogFilePath As String = "") As Boolean
        Dim bRlt As Boolean

        Dim dStart As Long = DateTime.Now.Ticks
        bRlt = True
        Try
            ' if Appstate haven't been initilized by apProgMgr yet then execute the rest of   stuff
            bRlt = XMLLoaded(configFileName)
            If bRlt = False Then
                'we no longer initilize apProgMgr in InitConfig
                ApConfigBasic.ProgDebugLevel = iDebug
                bCreateLogFile = bCreateLog

                Dim sExePath As String = getExePath
                sExePath = IIf(Right(sExePath, 1) = "\", sExePath, sExePath & "\")

                'AP's GIS app should check if hasAp to avoid load this extension twice
                'FindExtensionByCLSID throws exception if it is not loaded. add code change that returns nothing.
                'also if lauching an hydroApp from non-GIS app, there is no app look-up
                'add ApProgmgr catalog to maintain an Ap Progwork Mangager catalog even without app link - used by HMS app.
                Dim pApUID As New UID
                pApUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
                ' In a host application the manager is the loaded extension. Without an
                ' application a standalone manager is created so the config can still be
                ' loaded.
                If Not pApp Is Nothing Then
                    If pApProgMgr Is Nothing Then
                        pApProgMgr = pApp.FindExtensionByCLSID(pApUID)
                    End If
                ElseIf pApProgMgr Is Nothing Then
                    pApProgMgr = New ApProgworkMgr

                End If


                If Not pApProgMgr Is Nothing Then
                    ' if a config file is loaded then no need to load it twice
                    'here loadXML performs the same thing as mHydroProgMgr.loadxml

                    Dim pFileInfo As New IO.FileInfo(configFileName)
                    ' The file name is used as given if it exists, otherwise it is taken
                    ' relative to this dll's folder.
                    If pFileInfo.Exists Then
                        ConfigNodeName = pApProgMgr.LoadXml(configFileName)
                    Else
                        ConfigNodeName = pApProgMgr.LoadXml(sExePath & configFileName)
                    End If

                    'permits loading the configuration twice
                    If (ConfigNodeName = pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.key_ResN_DefaultConfig1) Or ConfigNodeName = "") Then
                        ConfigNodeName = pApProgMgr.LoadXml(sExePath & configFileName)
                    End If

                    If Not ConfigNodeName Is Nothing Then
                        If configFileName <> "" Then
                            ' Records which node name each config file produced;
                            ' ConfigNodeName(file) reads this later.
                            ApConfigBasic.HashtableAddValue(m_htConfigs, configFileName, ConfigNodeName, True)
                        End If

                    End If


                    ' specific to AP here,  each application will need to define its own HelpFilename property

                    ' Now going to populate global variables related to HelpFile + define defaulttoolid
                    m_HelpFileName = pApProgMgr.GetHelpFileName(m_ConfigNodeName)



                    Try
                        If iDebug = 0 Then
                            s = pApProgMgr.GetProgramParam(ConfigNodeName, "LogFile", "")
                            ' Any LogFile value other than "NOLOG", including an empty one,
                            ' turns logging on.
                            Select Case s
                                Case "NOLOG"
                                    bCreateLog = False
                                Case Else
                                    bCreateLog = True
                            End Select

                            s = pApProgMgr.GetProgramParam(ConfigNodeName, "Debug", "")
                            ' TryParse sets iDebug to 0 when Debug is missing or not a number.
                            ' That also turns off the timing entry further down.
                            If Integer.TryParse(s, iDebug) Then
                                AppDebugLevel = iDebug
                            End If
                        Else
                            ' An explicit iDebug overrides the config: any nonzero value turns
                            ' logging on.
                            AppDebugLevel = iDebug
                            bCreateLog = (iDebug <> 0)
                        End If
                    Catch ex As Exception
                        ' If the program parameters cannot be read, logging is turned on.
                        bCreateLog = True
                    End Try
                    ' Success here means a config node name is now current.
                    bRlt = (m_ConfigNodeName <> "")

                End If

                ' since this supposes to be run before app_startups
                ' if apLogger is already created then create it, or set bCreateLog = false. that is it.
                If pApLogger Is Nothing And bCreateLog And AppDebugLevel > 0 Then
                    If LogFilePath Is Nothing OrElse LogFilePath = "" Then
                        'use user's personal data's LogFiles folder as default path
                        'for AP released version, use this path
                        'AP-Users should no try to change ApConfig's logFilePath
                        LogFilePath = ApConfigBasic.GetWindowFolder(Environment.SpecialFolder.Personal)
                    End If
                    'add backslash at the end if no backslash at end is entered.
                    LogFilePath = IIf(LogFilePath.EndsWith("\"), LogFilePath, LogFilePath & "\")

                    CreateApLogger(LogFilePath & "LogFiles\", LogFileHd)
                End If

                ' the above code should be keep from executing more than once
                If bIniConst = False Then
                    ' bIniConst is shared, so the constants are set up once per process
                    ' however many configs are loaded.
                    iniConstants()
                    bIniConst = True
                End If

                'map doc/maploaded stuff need to check somewhere else    
                If bCreateLog Then
                    Write2Log("In ApConfig.init ConfigNodeName=" & ConfigNodeName)
                    Write2Log("In ApConfig.init AppDebug=" & CStr(AppDebugLevel) & " ProgDebugLevel=" & CStr(ApConfigBasic.ProgDebugLevel))
                End If
                ' Bit 1 of iDebug adds an elapsed-time entry measured from dStart. For
                ' example, iDebug 3 logs it and iDebug 2 does not.
                If (iDebug And 1) = 1 Then
                    If ApConfigBasic.LogFileOpened Then
                        Write2Log("ApConfig.iniConifg", True, dStart)
                    End If
                End If

            End If

        Catch ex As Exception
            bRlt = False
        Finally

        End Try

        Return bRlt

    End Function


    Public Shared Sub Try2OpenLogFileTemp(Optional ByVal logFilePath As String = "", Optional ByVal LogFileHd As String = "AP")

        ' Does nothing once a shared logger exists.
        If pApLogger Is Nothing Then
            'use user's personal data's LogFiles folder as default path
            'for AP released version, use this path
            'AP-Users should no try to change ApConfig's logFilePath
            If logFilePath Is Nothing OrElse logFilePath = "" Then
                'use TempFolder instead of Personal to avoid automaticlly generate folder created in Personal folder
                Dim sPF As String = ApConfigBasic.GetTempFolder
                sPF = IIf(sPF.EndsWith("\"), sPF, sPF & "\")
                logFilePath = sPF
            Else
                ' use input filename for filename when decide to log in same folder as mxd.
                logFilePath = IIf(logFilePath.EndsWith("\"), logFilePath, logFilePath & "\")

                'make sure dirpath is OK, if not try to force to create it.
                ApConfigWork.MakeSureDirectoryPathExists(logFilePath)
            End If
            ' A LogFiles subfolder is appended both to the temp folder default and to a given
            ' path.
            CreateApLogger(logFilePath & "LogFiles\", LogFileHd)
            Write2Log("In Try2OpenLogFile ConfigNodeName=" & ConfigNodeName)

            Write2Log("In Try2OpenLogFile " & "AppDebug=" & CStr(AppDebugLevel) & " ProgDebugLevel=" & CStr(ApConfigBasic.ProgDebugLevel))
        End If
    End Sub

    Public Shared Function Write2Log(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Long = -1, Optional ByVal bTimeBeforeMsg As Boolean = True, Optional ByVal UID As String = "", Optional ByVal pLoggerIn As ApLogger = Nothing) As Integer
        'this is a temporary code used by every function in this ApConfig class
        'it will be deleted after bugs are remove from ApConfig;

        Dim nRlt As Integer
        ' An explicit logger wins, then ApConfigBasic when no shared logger exists, then the
        ' shared logger. bTimeBeforeMsg applies only to the ApConfigBasic path; the other two
        ' always pass False.
        If Not pLoggerIn Is Nothing Then
            nRlt = pLoggerIn.write2Log(sMsg, bAddTime, nTime, False, UID)
        ElseIf pApLogger Is Nothing Then
            nRlt = ApConfigBasic.write2Log(sMsg, bAddTime, nTime, bTimeBeforeMsg)
        Else
            nRlt = pApLogger.write2Log(sMsg, bAddTime, nTime, False, UID)
        End If
        Return nRlt

    End Function

    Public Shared Sub copyLayerFiles(Optional ByVal srcLocation As String = "", Optional ByVal targetLocation As String = "", Optional ByVal pattern As String = "", Optional ByVal bOverwrite As Boolean = False)
        ' Defaults copy from the lyrFiles folder under the application path to the lyrFiles
        ' folder beside the current map document.
        If srcLocation = "" Then
            srcLocation = AppPath() & "lyrFiles\"
        End If
        If targetLocation = "" Then
            targetLocation = pApProgMgr.pUtils.GetMxdPath(pApProgMgr.pApp) & "lyrFiles\"
        End If
        Call copyFiles(srcLocation, targetLocation, IIf(pattern = "", "*.*", pattern), bOverwrite)
    End Sub

    Public Shared Function getMXDPath() As String
        ' The folder of the open map document, taken from the framework manager's utilities.
        getMXDPath = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
    End Function

End Class
