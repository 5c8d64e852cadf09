' Holds the names the hydrology tools share: configuration keys, tables and fields of the
' StreamStats NSS database and the HUC region tables, and the messages shown for gage-flow
' estimates. It also provides shared helpers that write a list of lines to a text file and split a
' string on a delimiter into a zero-based array. The constructor loads the XML configuration
' through the ApConfig base only when no node name is stored yet for the given file name. The
' constructor then fills the shared return-message table. SnapToGrid moves a point onto the
' nearest cell of a raster by converting a small window of the raster to a temporary point feature
' class, searching it, and always deleting it and restoring the previous default raster
' environment afterwards.
Imports System
Imports System.Data.OleDb
Imports System.IO
Imports System.Collections
Imports System.Math
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApFramework

<CLSCompliant(False)> _
Partial Public Class ApHydroConfig
    Inherits ApConfig

#Region "Statics"
    Public Const K_ENVNAME_WORKSPACE As String = "workspace"
    Public Const K_ENVNAME_SCRATCHWORKSPACE As String = "scratchworkspace"
    ''' <summary>
    ''' A mile in whole meters, truncated from about 1609.344 because the constant is a Long; for
    ''' example, 2 miles times this gives 3218 m.
    ''' </summary>
    Public Const K_METERSINMILE As Long = 1609
    Public Const K_SNAPTOLERANCENUMCELLS As String = "SnapToleranceNumCells"
    Public Const K_DELINEATEFROMMULTIPLEINLETSOUTLETS As String = "DelineatefromMultipleInletsOutlets"
    ''' <summary>
    ''' Feet per meter, so a length in meters times this is in feet; for example, 100 m gives about
    ''' 328.08 ft.
    ''' </summary>
    Public Const FEETINMETER As Double = 3.280839895
    Private Shared sID As Object

    Public Const LN_HUCJUCTION As String = "HUCJunction"
    Public Const LN_COORDINATEDREACH As String = "CoordinatedReaches"
    Public Const LN_COORDREACHEQTABLE As String = "CoordReachEqTable"

    Public Const LN_HUCREGIONSTABLE As String = "HUCRegionsTable"
    Public Const TN_HUCPFREGIONTABLE As String = "HUCPeakFlowRegions"
    Public Const TN_HUCLFREGIONTABLE As String = "HUCLowFlowRegions"
    Public Const FN_REGIONID As String = "REGIONID"

    Public Const FN_AREAINREGION As String = "AREAINREGION"
    Public Const FN_SUMAREAINREGION As String = "SUMAREAINREGION"
    Public Const FN_HUCOBJECTID As String = "HUCOID"

    Public Const K_NSSDBNAME As String = "StreamStatsDB.mdb"
    Public Const TN_NSSREGIONSTABLE As String = "REGIONS"
    Public Const FN_NSSREGIONSTATECODEFLD As String = "STATECODE"
    Public Const FN_NSSRegionIDFld As String = "REGIONID"

    Public Const TN_NSSSTATIONTABLE As String = "STATION"
    Public Const FN_NSSSTATIONIDFLD As String = "STAID"
    Public Const FN_NSSSTATIONNAMEFLD As String = "STATIONNAME"
    Public Const FN_NSSSTATIONSISREGULATEDFLD As String = "ISREGULATED"

    Public Const TN_NSSSTATISTICTABLE As String = "STATISTIC"
    Public Const FN_NSSSTATISTICSTATIONIDFLD As String = "STAID"
    Public Const FN_NSSSTATISTICLABELIDFLD As String = "STATISTICLABELID"
    Public Const FN_NSSSTATISTICVALUEFLD As String = "STATISTICVALUE"
    Public Const FN_NSSSTATISTICYEARSREC As String = "YEARSREC"

    Public Const TN_NSSSTATLABELTABLE As String = "STATLABEL"
    Public Const FN_NSSSTATLABELLABELFLD As String = "STATISTICLABEL"
    Public Const FN_NSSSTATLABELSTATLABELFLD As String = "STATLABEL"
    Public Const FN_NSSSTATLABELLABELIDFLD As String = "STATISTICLABELID"
    Public Const FN_NSSSTATLABELUNITIDFLD As String = "UNITID"
    Public Const FN_NSSSTATLABELTYPECODE As String = "STATISTICTYPECODE"

    Public Const TN_NSSSTATTYPETABLE As String = "STATTYPE"
    Public Const FN_NSSSTATTYPETYPECODE As String = "STATISTICTYPECODE"
    Public Const FN_NSSSTATTYPETYPE As String = "STATISTICTYPE"
    Public Const FN_NSSSTATTYPEID As String = "STATISTICTYPEID"

    Public Const TN_NSSDEPVARSTABLE As String = "DEPVARS"
    Public Const FN_NSSDEPVARSIDFLD As String = "DEPVARID"
    Public Const FN_NSSDEPVARSLABELIDFLD As String = "STATISTICLABELID"
    Public Const FN_NSSDEPVARSREGIONIDFLD As String = "REGIONID"
    Public Const FN_NSSDEPVARSEXPDAFLD As String = "EXPDA"

    ''' <summary>
    ''' The square brackets let the name be placed straight into SQL text, because PARAMETERS is a
    ''' Jet SQL keyword and would otherwise be read as a clause.
    ''' </summary>
    Public Const TN_NSSParamTable As String = "[PARAMETERS]"
    Public Const FN_NSSParamIDFld As String = "PARMID"
    Public Const FN_NSSParamFld As String = "PARAMETER"
    Public Const FN_NSSParamRegionFld As String = "REGIONID"

    Public Const TN_PARATABLE As String = "GISParameters"
    Public Const FN_GEOPARAFLD As String = "GISParameter"
    Public Const FN_GEOPARAMIDFLD As String = "ID"

    'these should go with paragraph node
    Public Const K_DBDownload As String = "DBDownload"
    Public Const K_GETPARAMS As String = "WshParams"
    Public Const K_STRCON As String = "ConnectionString"
    Public Const K_DATAPATHRASTER As String = "RASTERDATAPATH"
    Public Const K_DATAPATHVECTOR As String = "VECTORDATAPATH"
    Public Const K_NSSDBDATAPATH As String = "NSSDBDataPath"
    Public Const K_NSSREGIONSCONNSTRING As String = "NSSRegionsConnectionString"
    Public Const K_WSHCOMPMETHOD As String = "COMPMETHOD"
    Public Const K_APLAYER As String = "APLAYER"
    Public Const K_PROGMGR As String = "PROGMGR"
    Public Const K_CUSSTYPE As String = "CUSTTYPE"
    Public Const K_CUSTOPNAME As String = "CUSTOPNAME"
    Public Const K_WSHDISPFORMAT As String = "FORMAT"
    Public Const K_WSHPARAMDELIMITER As String = "ParameterDelimiter"
    Public Const K_USERASTERASINPUT As String = "USERASTERASINPUT"
    Public Const K_MAP As String = "MAP"
    Public Const K_LFEATURE As String = "LOCALFEATURE"
    Public Const K_EXTRACTPARAMS As String = "EXTRACTPARAMS"
    Public Const K_GLOBALPARAMETERNODE As String = "GlobalParameter"
    Public Const K_NHDNetwork As String = "NHDNetwork"
    Public Const K_GageFlows As String = "GageFlows"
    Public Const K_REGIONTHRESHOLDPCT As String = "RegionThresholdPct"
    Public Const K_UNDEFINEDREGIONID As String = "UndefinedRegionID"
    Public Const K_UNDEFINEDREGIONTHRESHOLDPCT As String = "UndefinedRegionThresholdPct"
    Public Const K_HUCREGIONSTABLECONNSTRING As String = "HUCRegionsTableConnString"

    Public Const FN_BASINNAME As String = "BASINNAME"
    Public Const FN_STREAMNAME As String = "STREAMNAME"
    Public Const FN_BEGINDA As String = "BEGINDA"
    Public Const FN_ENDDA As String = "ENDDA"

    Public Const K_HYDROMDBNAME As String = "ArcHydroSchema.mdb"
    Public Const K_NSSREGIONTABLE As String = "NSSRegions"
    Public Const K_REGIONID As String = "REGIONID"
    Public Const K_NSSREGIONIDFLD As String = "NSSREGIONID"
    Public Const K_GEOPARAFLD As String = "GISParameter"
    Public Const K_CONDITIONFLD As String = "Condition"
    Public Const K_FLOWCOEFFLD As String = "FlowCoef"

    'public dynamic arguments 
    Public Const K_APREGIONSLAYERS As String = "APREGIONSLAYERS"
    Public Const K_REGIONTYPE As String = "REGIONTYPE"
    Public Const K_REGIONDESCRIPTION As String = "REGIONDESC"
    Public Const K_REGIONLIST As String = "REGIONLIST"
    Public Const K_DREGIONCOL As String = "DREGIONCOL"
    Public Const K_DREGIONCOLORIG As String = "DREGIONCOLORIG"
    Public Const K_DREGIONCOLORIGNAME As String = "DREGIONCOLORIGNAME"
    Public Const K_CREGIONFIELDS As String = "CREGIONFIELDS"
    Public Const K_CHECKPARAMS As String = "CHECKPARAMS"
    Public Const K_COMPUTEDPARAMS As String = "COMPUTEDPARAMS"
    Public Const K_DCHECKPARAMS As String = "DCHECKPARAMS"
    Public Const K_DCHECKPARAMSWITHVALUE As String = "DCHECKPARAMSWITHVALUE"
    Public Const K_DCOMPUTEDPARAMS As String = "DCOMPUTEDPARAMS"
    Public Const K_DFLOWCOEF As String = "DFLOWCOEF"
    Public Const K_XMLPARALIST As String = "XMLPARALIST"
    Public Const K_DALLPARAMS As String = "DALLPARAMS"
    Public Const K_STATEID As String = "STATEID"
    Public Const K_STATENAME As String = "STATENAME"
    Public Const K_LASTREGION As String = "LASTREGION"
    Public Const K_XMLPARSED As String = "XMLPARSED"
    Public Const K_dNFFRegionWithArea As String = "dNFFRegionWithArea"
    Public Const K_dNSSParamVal As String = "dNSSParamVal"
    Public Const K_dRegionXMLCollection As String = "dRegionXMLCollection"
    Public Const K_ISWATERSHEDAREA As String = "ISWATERSHEDAREA"
    Public Const K_USELARGESTREGIONONLY As String = "USELARGESTREGIONONLY"
    Public Const K_GLOBAL As String = "GLOBAL"

    Public Const K_dFlows As String = "dFlows"
    Public Const K_dErrors As String = "dErrors"
    Public Const K_dErrorsPlus As String = "dErrorsPlus"
    Public Const K_dEquivYears As String = "dEquivYears"
    Public Const K_dPredInts As String = "dPredInts"
    Public Const K_sErrorType As String = "sErrorType"
    Public Const K_sErrorTypePlus As String = "sErrorTypePlus"
    Public Const K_bPredIntsExist As String = "bPredIntsExist"

    Public Const K_EXCLUDECODE As String = "EXCLUDECODE"

    Public Const K_LATNAD27 As String = "LATNAD27"
    Public Const K_LONNAD27 As String = "LONNAD27"

    Public Const K_NSSAREATAG As String = "NSSAREATAG"

    Public Const K_ApWebLayers As String = "ApWebLayers"

    Public Const K_GAGEFLOWMSGNOSTATIONS As String = "No upstream or downstream gaging station has a drainage area that is within 50 percent of the drainage area for the selected ungaged site, thus no further computations can be completed."
    ''' <summary>
    ''' The literal words MINDAPERCENT and MAXDAPERCENT stay in this text as it is declared; nothing
    ''' in this class replaces them with numbers.
    ''' </summary>
    Public Const K_GAGEFLOWSNOSTATIONSCUSTOM As String = "No upstream gaging station has a drainage area that is within MINDAPERCENT percent and no downstream gaging station has an area that is within MAXDAPERCENT percent of the drainage area for the selected ungaged site, thus no further computations can be completed."
    ''' <summary>
    ''' This message and the next use an HTML &lt;br&gt; tag as their line break, so they only break
    ''' correctly where they are rendered as HTML.
    ''' </summary>
    Public Const K_GAGEFLOWMSGUP As String = "Streamflows at the closest upstream gaging station are affected by regulation.<br>The user has chosen not to obtain flow estimates based on information from regulated stations."
    Public Const K_GAGEFLOWMSGDN As String = "Streamflows at the closest downstream gaging station are affected by regulation.<br>The user has chosen not to obtain flow estimates based on information from regulated stations."
    Public Const K_GAGEFLOWMSG1 As String = "Estimated flows for the user-selected site based solely on flows for the streamgaging station indicated above are:"


    ''' <summary>
    ''' Shared by every instance and filled by the constructor, mapping EnumReturns values to
    ''' user-facing text.
    ''' </summary>
    Public Shared htReturnMsg As New Hashtable

    ''' <summary>
    ''' Returns True only when every item has been written as its own line. Any exception makes it
    ''' return False instead of throwing, for example a missing folder, a locked file, or an item in
    ''' the ArrayList that is not a String, since the loop casts each item. An empty list still
    ''' creates an empty file.
    ''' </summary>
    Public Shared Function WriteList2File(ByVal fileName As String, ByVal stringList As ArrayList, ByVal overwrite As Boolean) As Boolean
        WriteList2File = True
        Try
            If overwrite Then
                Dim lfile As New FileInfo(fileName)
                ' FileInfo.Delete does not throw when the file is absent, so overwrite works for
                ' new files too. Together with Append mode below, it gives replace-the-content
                ' behaviour; without it, the lines are added after the existing text.
                lfile.Delete()
            End If
            ' Append mode creates the file when it is missing and starts writing at its end.
            Using fs As New FileStream(fileName, FileMode.Append)
                Using streamwriter As TextWriter = New StreamWriter(fs)
                    Dim strLine As String
                    For Each strLine In stringList
                        streamwriter.WriteLine(strLine)
                    Next
                    streamwriter.Flush()
                    streamwriter.Close()
                    fs.Close()
                End Using
            End Using
        Catch ex As Exception
            WriteList2File = False
        End Try
    End Function
    '''''''''''''''''''''''''''''''''
    ' Routine: stringparser
    '
    ' Purpose: Return array of string composed from input strIn parsed by token strToken
    '''''''''''''''''''''''''''''''''
    Public Shared Function stringparser(ByVal StrIn As String, ByVal strToken As String, ByRef strArray() As String) As Integer
        ' Splits StrIn on every occurrence of strToken and keeps empty pieces. It resizes strArray
        ' to hold them from index 0 and returns their count, which is always the number of tokens
        ' found plus one. Examples with ",": "a,,b" gives "a","","b" (3); ",a" gives "","a"; "a,"
        ' gives "a",""; "" gives a single empty piece (1).
        Dim i, x, wordLen, NoTokens As Integer
        Dim strRight, strWord As String
        Dim strColl As New Collection
        wordLen = Len(strToken)
        i = 0
        strRight = StrIn
        ' Each token at the very start adds one empty piece and is cut off, so ",,a" yields two
        ' empty entries before "a".
        While Mid(strRight, 1, wordLen) = strToken
            i = i + 1
            ' Keys are the running counter as text, so they are always unique; the items are read
            ' back later by their 1-based position.
            strColl.Add("", CStr(i))
            strRight = Right(strRight, Len(strRight) - wordLen)
        End While
        ' InStr is 1-based and returns 0 when the token is absent, so x - 1 is the length of the
        ' word in front of it.
        x = InStr(strRight, strToken)
        Do While x > 0
            i = i + 1
            Dim strLen As Integer = Len(StrIn)
            strWord = Mid(strRight, 1, x - 1)
            strColl.Add(strWord, CStr(i))
            ' Keeps everything after the token. The length is taken from the whole input, which is
            ' never shorter than the remainder, and Mid stops at the end of the string. Trace for
            ' "a,b": x = 2, word "a", Mid("a,b", 3, 3 - 2) = "b".
            strRight = Mid(strRight, x + wordLen, strLen - (x + wordLen - 1))
            x = InStr(strRight, strToken)
        Loop
        ' Whatever is left after the last token, even an empty string, becomes the final piece.
        i = i + 1
        strColl.Add(strRight, CStr(i))
        ReDim strArray(i - 1)
        For x = 1 To i
            strArray(x - 1) = strColl.Item(x)
        Next x
        NoTokens = i
        strColl = Nothing
        Return NoTokens
    End Function
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The configuration is loaded only when htConfigs gives an empty node name for xmlFileName.
    ''' That lookup uses the name exactly as passed, before a blank name is swapped for XML_CONFIG.
    ''' m_AppPath takes xmlPath only while it is still empty. Errors during loading are written to
    ''' the log rather than raised, so a constructed object may hold no configuration.
    ''' </summary>
    Public Sub New(Optional ByVal App As IApplication = Nothing, Optional ByVal bCreateLog As Boolean = True, _
                    Optional ByVal LogFileHd As String = "ApN", Optional ByVal xmlPath As String = "", _
                    Optional ByVal xmlFileName As String = "", Optional ByVal iDebugIn As Integer = 0)
        ProgDebugLevel = iDebugIn
        If (m_AppPath = "") Then m_AppPath = xmlPath
        ApConfig.m_ConfigNodeName = HashtableGetValue(htConfigs, xmlFileName, Nothing, True)

        If ApConfig.m_ConfigNodeName = "" Then
            Try
                If Trim(xmlFileName) = "" Then xmlFileName = XML_CONFIG
                initConfig(xmlFileName, bCreateLog, LogFileHd, iDebugIn, "")
                ' Bit 1 of the debug level switches on logging of the running assembly's location.
                If (ProgDebugLevel And 1) = 1 Then ApConfig.Write2Log("System.Reflection.Assembly.GetExecutingAssembly.Location()=" & System.Reflection.Assembly.GetExecutingAssembly().Location, False, -1L, True, "", Nothing)
            Catch ex As Exception
                ApConfig.Write2Log("ApHydroConfig.New " & ex.ToString, True, -1L, True, "", Nothing)
            End Try
        End If
        ' These entries are added on every construction. Because htReturnMsg is Shared, all
        ' instances read the same two messages.
        HashtableAddValue(htReturnMsg, EnumReturns.Success, "success", False)
        HashtableAddValue(htReturnMsg, EnumReturns.HucUnitNotFound, "HUC Polygon not found.", False)
    End Sub

#End Region

    ''' <summary>
    ''' Returns the nearest cell point of pGridGeo that lies strictly closer than dSnapDistance to
    ''' pInputPoint, and sets iOnRiver to 1. When no such point exists, or the search fails, it
    ''' returns pInputPoint itself and sets iOnRiver to 0. Example: with a snap distance of 60,
    ''' candidates 20 and 45 away give the one at 20, and a point exactly 60 away is never picked.
    ''' If an error occurs outside the inner search, the result can be Nothing and iOnRiver is left
    ''' unchanged.
    ''' </summary>
    Public Shared Function SnapToGrid(ByVal pProgmgr As ApProgworkMgr, ByVal pInputPoint As IPoint, ByVal pGridGeo As IGeoDataset, _
                                      ByVal dSnapDistance As Double, ByVal pWorkspace As IWorkspace, ByRef iOnRiver As Integer) As IPoint
        Dim starttime As Long = System.DateTime.Now.Ticks
        Dim pReturnPoint As IPoint
        Dim pConvOp As IConversionOp
        Dim pFeature As IFeature
        Dim pFeatureCursor As IFeatureCursor
        Dim pProximityOp As IProximityOperator
        Dim pQFilter As ISpatialFilter
        Dim pFullGeometry As IGeometry
        Dim pOutFeatureClass As IFeatureClass
        Dim dShort As Double
        Dim dc As IDataset
        Dim pGds As IGeoDataset
        Dim pWS As IFeatureWorkspace
        Dim pOutPoint, pNearPoint As IPoint
        Dim pRasterAnalEnv As IRasterAnalysisEnvironment
        Dim pOutRasterLayer As IRasterLayer
        Dim sOutputPtFtSetName As String
        Try
            pConvOp = New RasterConversionOp
            pRasterAnalEnv = pConvOp
            ' The conversion window is the envelope of a buffer of twice the snap distance. This
            ' keeps the raster-to-point output small while fully covering the later search buffer
            ' of radius dSnapDistance.
            pFullGeometry = CType(pInputPoint, ITopologicalOperator).Buffer(2 * dSnapDistance)
            apProgMgr.pUtils.SetAnalysisEnvironment(pGridGeo, pFullGeometry.Envelope)
            pRasterAnalEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pFullGeometry.Envelope, pGridGeo)
            pRasterAnalEnv.OutWorkspace = pWorkspace
            ' Making this the default environment lets operators created afterwards inherit its
            ' extent, cell settings and output workspace. The Finally block undoes it.
            pRasterAnalEnv.SetAsNewDefaultEnvironment()

            ' A new operator is created here, after the default is set, so the conversion runs
            ' with the clipped window.
            pConvOp = New RasterConversionOp

            ' The tick count makes the temporary name differ between calls. If a dataset with that
            ' name still exists, it is deleted, or a unique name is taken when it cannot be
            ' deleted.
            sOutputPtFtSetName = "StrPt" & System.DateTime.Now.Ticks
            pWS = CType(pWorkspace, IFeatureWorkspace)
            pGds = pProgmgr.pUtils.GetDatasetByName(0, pWorkspace.PathName, "*", sOutputPtFtSetName, esriDatasetType.esriDTFeatureClass, pWS)
            If Not pGds Is Nothing Then
                dc = CType(pGds, IDataset)
                If dc.CanDelete Then
                    Try
                        dc.Delete()
                    Catch ex As Exception
                        apProgMgr.pUtils.Try2RemoveTempFiles(pWorkspace.PathName, sOutputPtFtSetName)
                    End Try
                Else
                    sOutputPtFtSetName = pProgmgr.pUtils.GetUniqueFeatureClassName(pWS, sOutputPtFtSetName)
                End If
            End If
            Try
                ' Each cell with data inside the window becomes a point feature at the cell
                ' centre, written to pWorkspace.
                pGds = pConvOp.RasterDataToPointFeatureData(pGridGeo, pWorkspace, sOutputPtFtSetName)
                ' Starting the best distance at the snap distance means only a strictly closer
                ' point can become the result.
                dShort = dSnapDistance
                pProximityOp = CType(pInputPoint, IProximityOperator)
                pOutFeatureClass = CType(pGds, IFeatureClass)
                pQFilter = New SpatialFilter
                pFullGeometry = CType(pInputPoint, ITopologicalOperator).Buffer(dSnapDistance)
                pQFilter.Geometry = pFullGeometry
                pQFilter.GeometryField = pOutFeatureClass.ShapeFieldName
                pQFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                pFeatureCursor = pOutFeatureClass.Search(pQFilter, False)
                pGds = Nothing
                Dim distance As Double
                pFeature = pFeatureCursor.NextFeature
                pNearPoint = New PointClass
                While Not pFeature Is Nothing
                    ' Empty shapes have no location to measure, so they jump straight to fetching
                    ' the next feature.
                    If pFeature.Shape.IsEmpty Then GoTo NextFeature
                    pOutPoint = CType(pFeature.Shape, IPoint)
                    ' The coordinates are copied into one reused point to measure the distance.
                    ' The result keeps the feature's own shape object.
                    pNearPoint.X = pOutPoint.X
                    pNearPoint.Y = pOutPoint.Y
                    distance = pProximityOp.ReturnDistance(pNearPoint)
                    If distance < dShort Then
                        dShort = distance
                        pReturnPoint = CType(pFeature.Shape, IPoint)
                    End If
NextFeature:
                    pFeature = pFeatureCursor.NextFeature
                End While
            Catch ex As Exception
                Write2Log("SnapToGrid " & ex.ToString, True, -1L, True, "", Nothing)
            End Try
            If pReturnPoint Is Nothing Then
                pReturnPoint = pInputPoint
                iOnRiver = 0
            Else
                iOnRiver = 1
            End If
        Catch ex As Exception
            Write2Log("SnapToGrid " & ex.ToString, True, -1L, True, "", Nothing)
        Finally
            ' Cleanup runs on every path: COM objects are released, the temporary point class is
            ' deleted, leftover files with its name are removed, and the raster environment is
            ' restored.
            If Not pFullGeometry Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFullGeometry)
                pFullGeometry = Nothing
            End If
            If Not pFeature Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pOutFeatureClass Is Nothing Then
                dc = CType(pOutFeatureClass, IDataset)
                If dc.CanDelete Then dc.Delete()
            End If
            If Not pWorkspace Is Nothing Then
                apProgMgr.pUtils.Try2RemoveTempFiles(pWorkspace.PathName, sOutputPtFtSetName)
            End If
            ' Bit 1 of WebDebug logs the time elapsed since starttime.
            If (WebDebug And 1) = 1 Then
                Write2Log("SnapToGrid: ", False, starttime, True, "", Nothing)
            End If
            If Not pRasterAnalEnv Is Nothing Then
                ' Pairs with SetAsNewDefaultEnvironment above, so later raster operators get the
                ' earlier default back.
                pRasterAnalEnv.RestoreToPreviousDefaultEnvironment()
            End If
        End Try
        Return pReturnPoint
    End Function

    ''' <summary>
    ''' Returns False for every point and feature class, and leaves strMsg as it was passed in.
    ''' </summary>
    Public Shared Function CheckExcludeZone(ByVal pPoint As IPoint, ByVal pExcludePolyFC As IFeatureClass, ByRef strMsg As String) As Boolean
        Return False
    End Function

End Class
