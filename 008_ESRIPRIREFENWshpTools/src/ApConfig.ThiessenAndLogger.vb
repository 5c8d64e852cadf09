' Shared helpers for the partial ApConfig class: reflection-based object dumps, polygon union,
' raster-based Thiessen polygons, log file creation, and lookups of the ArcMap map, configuration
' node and required layers. The Thiessen routine chains five geoprocessing tools through scratch
' rasters and puts the geoprocessor environment back afterwards. The shared field mApLogger holds
' the one logger that CreateApLogger builds and pApLogger exposes. CreateMyApLogger builds
' separate loggers that are not stored. ApFrameworkLoaded caches the framework extension in
' pApProgMgr.
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports System
Imports System.IO
Imports System.Collections
Imports System.Collections.Generic
Imports System.Text
Imports System.Reflection
Imports System.Xml
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoDatabaseDistributed
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.CatalogUI
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports ESRI.ArcGIS.DataManagementTools

Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Shared debug level backed by mAppDebugLevel; both logger factories write it into the log
    ''' header.
    ''' </summary>
    Public Shared Property AppDebugLevel() As Integer
        Get
            Return mAppDebugLevel
        End Get
        Set(ByVal value As Integer)
            mAppDebugLevel = value
        End Set
    End Property
    ''' <summary>
    ''' Builds an indented text dump of an object by reflection: the object's ToString on one line,
    ''' then one "name=value" line per public property or field. It recurses into values that
    ''' ApConfigBasic.IsTypeObject accepts, one level deeper each time. With nSpaces=2 and iLevel=1
    ''' the header is indented 2 spaces, its members 4, and nested objects start at 4. iIndex &gt;=
    ''' 0 prefixes the header with "iIndex. ", so array and collection items come out numbered.
    ''' </summary>
    Public Shared Function ToDescString(ByVal InObject As Object, ByVal nSpaces As Integer, ByVal iLevel As Integer, Optional ByVal iIndex As Integer = -1) As String
        ToDescString = ""
        Dim myObj As Object = Nothing
        Dim aboType As String = ""

        Dim myObjectType As String = InObject.GetType.Name
        ' GetMembers returns methods, events and constructors too; the loop filters them down to
        ' properties and fields.
        Dim miList() As MemberInfo = InObject.GetType.GetMembers
        Dim miType As Type = InObject.GetType
        Dim sLeft As String = Space(nSpaces * iLevel)
        Dim sb As New Text.StringBuilder
        If iIndex >= 0 Then
            sb.Append(sLeft + CStr(iIndex) + ". " + InObject.ToString)
        Else
            sb.Append(sLeft + InObject.ToString)
        End If

        Dim mi As MemberInfo
        Dim pi As PropertyInfo
        Dim fi As FieldInfo
        Dim myObjType As MemberTypes
        ' Members are indented one level deeper than the object's own header line.
        sLeft = Space(nSpaces * (iLevel + 1))
        Dim sRt As String
        For Each mi In miList
            myObjectType = mi.Name
            myObjType = mi.MemberType
            If mi.MemberType = MemberTypes.Property Or mi.MemberType = MemberTypes.Field Then
                Try
                    ' Reset for each member so a failed read leaves Nothing rather than the
                    ' previous member's value.
                    myObj = Nothing
                    If mi.MemberType = MemberTypes.Property Then
                        Try
                            ' Properties that throw on read, such as indexers that need arguments,
                            ' give Nothing and are skipped silently.
                            pi = InObject.GetType.GetProperty(myObjectType)
                            myObj = pi.GetValue(InObject, Nothing)
                        Catch ex As Exception
                            myObj = Nothing
                        End Try
                        ' Members whose value is Nothing produce no line at all.
                        If Not myObj Is Nothing Then
                            sb.Append(vbCrLf + sLeft + myObjectType + "=" + myObj.ToString)
                        End If
                    ElseIf mi.MemberType = MemberTypes.Field Then
                        Try
                            fi = InObject.GetType.GetField(myObjectType)
                            myObj = fi.GetValue(InObject)
                        Catch ex As Exception
                        End Try
                        If Not myObj Is Nothing Then
                            sb.Append(vbCrLf + sLeft + myObjectType + "=" + myObj.ToString)
                        End If
                    End If
                    If ApConfigBasic.IsTypeObject(myObj, aboType) Then
                        If Not myObj Is Nothing Then
                            ' Arrays are walked with late-bound Length and indexing, and each
                            ' element is dumped with its position.
                            If IsArray(myObj) Then
                                Dim iLen As Integer = CInt(myObj.length)
                                sb.Append(" " & myObj.length)
                                For i As Integer = 0 To iLen - 1
                                    Dim nObj As Object = myObj(i)
                                    sRt = ToDescString(nObj, nSpaces, iLevel + 1, i)
                                    sb.Append(vbCrLf + sRt)
                                Next
                            ElseIf TypeOf myObj Is Collection Then
                                Dim idx As Integer = 0
                                Dim myCol As Collection = DirectCast(myObj, Collection)
                                For Each oItem As Object In myCol
                                    sRt = ToDescString(oItem, nSpaces, iLevel + 1, idx)
                                    sb.Append(vbCrLf + sRt)
                                    idx += 1
                                Next
                            ElseIf TypeOf myObj Is ICollection Then
                                Dim idx As Integer = 0
                                Dim myCol As ICollection = DirectCast(myObj, ICollection)
                                For Each oItem As Object In myCol
                                    sRt = ToDescString(oItem, nSpaces, iLevel + 1, idx)
                                    sb.Append(vbCrLf + sRt)
                                    idx += 1
                                Next
                            Else
                                sRt = ToDescString(myObj, nSpaces, iLevel + 1)
                                sb.Append(vbCrLf + sRt)
                            End If
                        End If
                    Else
                    End If
                Catch ex As Exception
                    ' Any other failure while dumping a member interrupts the user with a message
                    ' box, then the loop carries on with the next member.
                    MsgBox("1. " + ex.ToString)
                End Try
            End If
        Next

        ToDescString = sb.ToString
    End Function
    ''' <summary>
    ''' Try to union pPoly1 with pPoly2. Return pPoly1 if fail.
    ''' </summary>
    Public Shared Function Try2Union(ByVal pPoly1 As IPolygon, ByVal pPoly2 As IPolygon) As IPolygon
        Try
            Dim polygon4 As ITopologicalOperator4
            Try
                ' Matches spatial references before the union: pPoly1's reference wins when it has
                ' a nonzero factory code, otherwise pPoly2's is used. Project changes the geometry
                ' in place, so the caller's polygon may come back reprojected.
                If ((Not pPoly1.SpatialReference Is Nothing) AndAlso (pPoly1.SpatialReference.FactoryCode <> 0)) Then
                    pPoly2.Project(pPoly1.SpatialReference)
                ElseIf ((Not pPoly2.SpatialReference Is Nothing) AndAlso (pPoly2.SpatialReference.FactoryCode <> 0)) Then
                    pPoly1.Project(pPoly2.SpatialReference)
                End If
            Catch ex As Exception

            End Try
            polygon4 = CType(pPoly1, ITopologicalOperator4)
            ' Simplify is applied to pPoly1 in place before the union; the topological operator
            ' expects simple geometry.
            polygon4.Simplify()
            Return CType(polygon4.Union(pPoly2), IPolygon)
        Catch ex As Exception
            ' On any failure the first polygon is returned, possibly already projected or
            ' simplified by the steps above.
            Return pPoly1
        End Try
    End Function
    ''' <summary>
    ''' Thiessen polygons via ArcGIS Toolbox raster tools.
    ''' </summary>
    Public Shared Function ThiessenPolyViaRaster(ByVal pPointFC As IFeatureClass, ByVal nCellSize As Integer, ByVal sValueField As String, _
                                          Optional ByVal sSnapRaster As String = "", _
                                          Optional ByRef sPath2ThiessenRaster As String = "", _
                                          Optional ByVal pMaskPolygon As IPolygon = Nothing, _
                                          Optional ByRef sPath2ThiessenFC As String = "", _
                                          Optional ByRef trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = Nothing, _
                                          Optional ByRef messages As IGPMessages = Nothing) As Integer
        ' Returns 0 on success and -998 when any geoprocessing step throws. Defaults for the ByRef
        ' output paths are written back, so the caller learns where the results went.
        ThiessenPolyViaRaster = 0
        ' All intermediate and default outputs go to the geoprocessor's scratch workspace, and
        ' overwrite is switched on so repeated runs replace them.
        Dim sWorkspace As String = "%scratchworkspace%\"
        Dim gp As IGeoProcessor = Nothing
        Dim bkOverwriteOutput As Boolean
        Dim bkAddOutputsToMap As Boolean
        Dim sBkSnapRaster As String
        Dim sBkCellSize As String
        Dim sBkExtent As String
        Try
            Try
                If sPath2ThiessenRaster = "" Then
                    sPath2ThiessenRaster = sWorkspace + "ThieR"
                End If
                If sPath2ThiessenFC = "" Then
                    sPath2ThiessenFC = sWorkspace + LN_THIESSENPOLY
                End If
                'setup GP tools
                Dim gpUtilities3 As IGPUtilities2 = New GPUtilitiesClass()
                gp = New GeoProcessorClass()
                Dim paramValues As IVariantArray = New VarArrayClass()
                ' The overwrite, add-to-map and environment settings are saved here so the Finally
                ' block can restore them for other tools that share the geoprocessor settings.
                bkOverwriteOutput = gp.OverwriteOutput
                bkAddOutputsToMap = gp.AddOutputsToMap
                sBkSnapRaster = CStr(gp.GetEnvironmentValue("SnapRaster"))
                gp.AddOutputsToMap = False
                gp.OverwriteOutput = True
                If sSnapRaster <> "" Then gp.SetEnvironmentValue("SnapRaster", sSnapRaster)
                ' A cell size of zero or less falls back to 5 map units.
                If nCellSize <= 0 Then nCellSize = 5

                sBkCellSize = CStr(gp.GetEnvironmentValue("CellSize"))
                gp.SetEnvironmentValue("cellsize", nCellSize)
                sBkExtent = CStr(gp.GetEnvironmentValue("Extent"))
                ' Only the mask polygon's envelope is used, as the "xmin ymin xmax ymax"
                ' processing extent; the polygon's own shape does not clip the result.
                If Not pMaskPolygon Is Nothing Then
                    Dim env As IEnvelope = pMaskPolygon.Envelope
                    gp.SetEnvironmentValue("Extent", env.XMin & " " & env.YMin & " " & env.XMax & " " & env.YMax)
                End If

                ' Falls back to the object ID field when no value field is given or the named
                ' field does not exist. Each point then gets its own zone.
                If sValueField = "" OrElse Not pPointFC.Fields.FindField(sValueField) >= 0 Then sValueField = pPointFC.OIDFieldName
                Dim sWSPRaster As String = sWorkspace + "PntRaster"
                'Execute the Point to Raster tool.
                paramValues = New VarArrayClass()
                paramValues.Add(pPointFC)
                paramValues.Add(sValueField)
                paramValues.Add(sWSPRaster)
                paramValues.Add("")
                paramValues.Add("")
                paramValues.Add(nCellSize)
                Dim pGPResult As IGeoProcessorResult = gp.Execute("PointToRaster_conversion", paramValues, Nothing)

                ' Step 2: IsNull gives 1 where the point raster is NoData and 0 where a point
                ' fell.
                Dim sWSIsNullRaster As String = sWorkspace + "ISNullR"
                paramValues = New VarArrayClass()
                paramValues.Add(sWSPRaster)
                paramValues.Add(sWSIsNullRaster)
                pGPResult = gp.Execute("IsNull_sa", paramValues, Nothing)
                ' Step 3: Con keeps the point value where IsNull is 0 and writes the constant -255
                ' everywhere else, so the result has no NoData cells.
                Dim sWSConRslt As String = sWorkspace + "ConRslt"
                paramValues = New VarArrayClass()
                paramValues.Add(sWSIsNullRaster)
                paramValues.Add(sWSPRaster)
                paramValues.Add(sWSConRslt)
                paramValues.Add("-255")
                paramValues.Add("value = 0")
                pGPResult = gp.Execute("Con_sa", paramValues, Nothing)

                ' Step 4: Nibble takes the point raster as its mask. Every cell that is NoData
                ' there is replaced with the value of the nearest point cell, so each cell ends up
                ' holding its closest point's value.
                paramValues = New VarArrayClass()
                paramValues.Add(sWSConRslt)
                paramValues.Add(sWSPRaster)
                paramValues.Add(sPath2ThiessenRaster)
                pGPResult = gp.Execute("Nibble_sa", paramValues, Nothing)

                ' Step 5: convert the zones to simplified polygons, keeping the zone value as the
                ' polygon attribute.
                paramValues = New VarArrayClass()
                paramValues.Add(sPath2ThiessenRaster)
                paramValues.Add(sPath2ThiessenFC)
                paramValues.Add("SIMPLIFY")
                paramValues.Add("Value") ' VALUE is a reserved field name of grid in ArcMap, upper case.
                pGPResult = gp.Execute("RasterToPolygon_conversion", paramValues, Nothing)
            Catch exGrid As Exception
                ThiessenPolyViaRaster = -998
                Call ApConfig.ShowMsgGP(messages, "ThiessenPolyViaRaster: " + exGrid.Message, True, True, Nothing, 3)
            End Try
        Finally
            ' Restoring here, in Finally, also runs after a tool failure, so a partial run does
            ' not leave overwrite on or the extent narrowed.
            If Not gp Is Nothing Then
                gp.AddOutputsToMap = bkAddOutputsToMap
                gp.OverwriteOutput = bkOverwriteOutput
                gp.SetEnvironmentValue("SnapRaster", sBkSnapRaster)
                gp.SetEnvironmentValue("CellSize", sBkCellSize)
                ' Snap raster, cell size and extent are always written back, even when the saved
                ' value is empty.
                gp.SetEnvironmentValue("Extent", sBkExtent)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Logger shared through pApLogger. CreateApLogger only creates it while it is Nothing, so
    ''' later calls reuse the first instance.
    ''' </summary>
    Private Shared mApLogger As ApLogger

    ''' <summary>
    ''' Add DateTimeString into logfilename. default=true
    ''' </summary>
    ''' <param name="LogFileHd">default="AP"</param>
    ''' <param name="bAddDateTimeString">default=true</param>
    ''' <param name="bWriteDT">default=true</param>
    Public Shared Function CreateMyApLogger(Optional ByVal logFilePath As String = "", Optional ByVal LogFileHd As String = "AP", _
                                            Optional ByVal bAddDateTimeString As Boolean = True, Optional ByVal sConfigName As String = "", _
                                            Optional ByVal bWriteDT As Boolean = True, Optional ByVal nTimeLength As Integer = 14) As ApLogger
        'Prepare log file
        CreateMyApLogger = Nothing
        Dim logFolder As String = ""
        Try
            If logFilePath = "" Then
                logFolder = ApConfigBasic.GetWindowFolder(Environment.SpecialFolder.MyDocuments)
                ' Adds a trailing backslash when My Documents lacks one, so the folder name can be
                ' appended directly.
                logFolder = CStr(IIf(Microsoft.VisualBasic.Right(logFolder, 1) = "\", logFolder, logFolder + "\"))
                logFilePath = logFolder + "LogFiles\"
            End If
            CreateMyApLogger = New ApLogger(logFilePath, LogFileHd, bAddDateTimeString)
            If CreateMyApLogger Is Nothing Then
                logFilePath = CStr(IIf(logFilePath.EndsWith("\"), logFilePath, logFilePath + "\"))
                CreateMyApLogger = New ApLogger(logFilePath, LogFileHd, bAddDateTimeString)
            End If
        Catch ex As Exception
        Finally
            If Not CreateMyApLogger Is Nothing Then
                If bWriteDT Then
                    ' The header records creation time and both debug levels, and a separator line
                    ' follows so separate runs stand apart in the log.
                    CreateMyApLogger.write2Log("Logfile Created at " + Date.Now.ToString + "; AppDebug=" + CStr(AppDebugLevel) + _
                                    "; ProgDebugLevel=" + CStr(ApConfigBasic.ProgDebugLevel))
                End If
                If sConfigName <> "" Then
                    CreateMyApLogger.write2Log("ConfigName=" + sConfigName)
                End If
                CreateMyApLogger.write2Log("****************************************************************************************")
            End If
        End Try
    End Function
    ''' <summary>
    ''' Creates the shared logger the first time and returns it. When pApLogger is already set, all
    ''' arguments are ignored and the existing logger is returned. Errors are swallowed, so the
    ''' result can be Nothing.
    ''' </summary>
    Public Shared Function CreateApLogger(Optional ByVal logFilePath As String = "", Optional ByVal LogFileHd As String = "AP", _
                                            Optional ByVal bAddDateTimeString As Boolean = True, Optional ByVal sConfigName As String = "", _
                                            Optional ByVal bWriteDT As Boolean = True) As ApLogger
        'Prepare log file
        Try
            If pApLogger Is Nothing Then
                Dim logFolder As String
                If logFilePath = "" Then
                    logFolder = ApConfigBasic.GetWindowFolder(Environment.SpecialFolder.MyDocuments)
                    logFolder = CStr(IIf(Microsoft.VisualBasic.Right(logFolder, 1) = "\", logFolder, logFolder + "\"))
                    logFilePath = logFolder + "LogFiles\"
                End If
                ' Unlike CreateMyApLogger, a trailing backslash is always added to the path before
                ' the logger is built.
                logFilePath = CStr(IIf(logFilePath.EndsWith("\"), logFilePath, logFilePath + "\"))
                mApLogger = New ApLogger(logFilePath, LogFileHd, bAddDateTimeString)
                ' Write2Log is only called after mApLogger has been assigned, so the header
                ' follows the creation of the logger.
                Write2Log("AppDebug=" + CStr(AppDebugLevel) + " ProgDebugLevel=" + CStr(ApConfigBasic.ProgDebugLevel) + ". OpenedAt=" + Date.Now.ToString)
                If sConfigName <> "" Then
                    Write2Log("ConfigName=" + sConfigName)
                End If
            End If
        Catch ex As Exception
        End Try
        Return mApLogger
    End Function
    ''' <summary>
    ''' Direct access to the shared logger. Setting it to Nothing lets the next CreateApLogger call
    ''' build a fresh one.
    ''' </summary>
    Public Shared Property pApLogger() As ApLogger
        Get
            pApLogger = mApLogger
        End Get
        Set(ByVal Value As ApLogger)
            mApLogger = Value
        End Set
    End Property
    Shared mExePath As String
    ''' <summary>
    ''' Folder of the executing assembly with a trailing backslash, computed once and cached in
    ''' mExePath. For an assembly inside a folder named Tools the result ends in "Tools\".
    ''' </summary>
    Public Shared ReadOnly Property getExePath() As String
        Get
            If mExePath = "" Then
                Dim sExeLine As String = System.Reflection.Assembly.GetExecutingAssembly.Location()
                Dim fin As FileInfo = New FileInfo(sExeLine)
                mExePath = fin.DirectoryName
                mExePath = CStr(IIf(mExePath.EndsWith("\"), mExePath, mExePath + "\"))
            End If
            Return mExePath
        End Get
    End Property
    Private Shared m_ConfigNodeName As String
    ''' <summary>
    ''' Without a file name, returns the last stored node name. With one, looks the name up in
    ''' htConfigs and falls back to the stored name when nothing is found. Either result is then
    ''' stored, so the getter also updates m_ConfigNodeName.
    ''' </summary>
    Public Shared Property ConfigNodeName(Optional ByVal configurationFileName As String = "") As String
        Get
            If Trim(configurationFileName) = "" Then
                ConfigNodeName = m_ConfigNodeName
            Else
                ConfigNodeName = HashtableGetString(htConfigs, configurationFileName)
                If ConfigNodeName = "" Then
                    ConfigNodeName = m_ConfigNodeName
                End If
                m_ConfigNodeName = ConfigNodeName
            End If
        End Get
        Set(ByVal Value As String)
            m_ConfigNodeName = Value
        End Set
    End Property

    ''' <summary>
    ''' Focus map of the current ArcMap document; it is read through pDoc on every access rather
    ''' than cached.
    ''' </summary>
    Public Shared ReadOnly Property pMap() As IMap
        Get
            pMap = pDoc.FocusMap
        End Get
    End Property
    Public Shared ReadOnly Property pDoc() As IMxDocument
        Get
            ' DirectCast throws when the application's document is not an IMxDocument.
            pDoc = DirectCast(pApp.Document, IMxDocument)
        End Get
    End Property

    ''' <summary>
    ''' Default sTitle="".
    ''' </summary>
    Public Shared Function ApFrameworkLoaded(ByVal pApp As IApplication, Optional ByVal bSilence As Boolean = True, _
                                             Optional ByVal sTitle As String = "") As Boolean
        ApFrameworkLoaded = True
        Dim pUID As UID
        Try
            If ((pApProgMgr Is Nothing)) Then
                If Not pApp Is Nothing Then
                    pUID = New UID()
                    pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
                    pApProgMgr = CType(pApp.FindExtensionByCLSID(pUID), ApProgworkMgr)
                End If
            End If
            ApFrameworkLoaded = ((Not pApProgMgr Is Nothing))
        Catch ex As Exception
            ApFrameworkLoaded = False
        Finally
        End Try

        ' The warning dialog appears only when bSilence is False; the default is silent.
        If Not (ApFrameworkLoaded) Then
            If Not bSilence Then
                MsgBox("ApFramework is not loaded.", MsgBoxStyle.OkOnly, sTitle)
            End If
        End If
    End Function

    ''' <summary>
    ''' True only when a node name can be resolved for the configuration file and a node at
    ''' K_RootNodeName/&lt;name&gt; exists in the XML manager. An empty name or any exception gives
    ''' False.
    ''' </summary>
    Public Shared Function XMLLoaded(ByVal configFileName As String) As Boolean
        XMLLoaded = False
        Dim sNodeName As String = GetConfigNodeName(configFileName)
        If sNodeName <> "" Then
            Dim xmlNode As XmlNode
            Try
                xmlNode = apProgMgr.XMLMgr.GetNodeByName(K_RootNodeName + "/" + sNodeName)
                If xmlNode Is Nothing Then
                    XMLLoaded = False
                Else
                    XMLLoaded = True
                End If
            Catch ex As Exception
                XMLLoaded = False
            End Try
        Else
            XMLLoaded = False
        End If
    End Function

    Public Shared ReadOnly Property helpFileName() As String
        Get
            helpFileName = m_HelpFileName
        End Get
    End Property

    ''' <summary>
    ''' Check whether all required layers in cApLayers have been added into current map of ArcMap.
    ''' </summary>
    Public Shared Function allLayersOk(ByRef apLayers As ApLayers, Optional ByRef sMsg As String = "") As Boolean
        allLayersOk = True
        Try
            If apLayers Is Nothing Then
                sMsg = sMsg + "apLayers is nothing."
                allLayersOk = False
                Exit Function
            ElseIf apLayers.Count = 0 Then
                sMsg = sMsg + "apLayers.count=0."
                allLayersOk = False
                Exit Function
            End If
            Dim pApLayer As ApLayer
            For Each pApLayer In apLayers.Values

                Dim tmpLayer As ILayer = pApLayer.pLayer
                ' A missing layer that is not allowed to be null still passes when the entry has a
                ' table, so standalone tables count as present.
                If tmpLayer Is Nothing AndAlso Not pApLayer.AllowNull Then
                    Dim aTable As ITable = pApLayer.pTable
                    If aTable Is Nothing Then
                        sMsg = sMsg + " " + pApLayer.Name + "'s pLayer/pTable is nothing."
                        allLayersOk = False
                        Exit For
                    End If
                Else
                    If pApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                        ' An existing but invalid feature layer fails unless the entry allows
                        ' null.
                        If Not tmpLayer Is Nothing AndAlso Not tmpLayer.Valid AndAlso Not pApLayer.AllowNull Then
                            sMsg = sMsg + " " + pApLayer.Name + "'s pLayer is not valid."
                            allLayersOk = False
                            Exit For
                        End If
                    Else
                        If pApLayer.pLayer Is Nothing AndAlso pApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                            If Not (pApLayer.AllowNull) Then
                                allLayersOk = False
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' Exceptions are logged under the tag -233, their text is appended to sMsg and the
            ' check fails.
            ApConfigBasic.write2Log("allLayersOK,-233 " + ex.ToString)
            sMsg = sMsg + ", " + ex.ToString
            allLayersOk = False
        End Try
    End Function
End Class
