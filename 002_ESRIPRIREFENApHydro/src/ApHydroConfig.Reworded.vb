' Holds shared helpers and setup for the hydro configuration: writing lines to a text file,
' splitting a string on a multi-character token, starting the configuration once per XML file, and
' snapping a point to the nearest raster cell center. The constructor reuses an already loaded
' configuration node when htConfigs knows the XML file name, and otherwise runs initConfig. It
' also fills the shared htReturnMsg table. SnapToGrid converts grid cells around the point into a
' temporary point feature class and searches it. It then restores the raster analysis environment
' and removes the temporary data in its Finally block.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase

<CLSCompliant(False)> _
Partial Public Class ApHydroConfig
    Inherits ApConfig

    ''' <summary>
    ''' Shared map from EnumReturns codes to message text; each constructor call adds the Success
    ''' and HucUnitNotFound entries through HashtableAddValue.
    ''' </summary>
    Public Shared htReturnMsg As Hashtable = New Hashtable()

    ''' <summary>
    ''' Writes each item of stringList as its own line and returns False if any step throws, so
    ''' callers learn of failure only through the result.
    ''' </summary>
    Public Shared Function WriteList2File(ByVal fileName As String, ByVal stringList As ArrayList, ByVal overwrite As Boolean) As Boolean
        Dim bWriteList2File As Boolean = True
        Dim fStream As IO.FileStream = Nothing
        Try
            ' With overwrite set, the old file is deleted first; Append mode then creates a fresh
            ' file, and without overwrite new lines go after the existing content.
            If overwrite = True Then
                Dim fInfo As New IO.FileInfo(fileName)
                fInfo.Delete()
            End If
            fStream = New IO.FileStream(fileName, IO.FileMode.Append)
            Dim writer As IO.TextWriter = New IO.StreamWriter(fStream)
            Dim str As String
            For Each str In stringList
                writer.WriteLine(str)
            Next
            writer.Flush()
            writer.Close()
            fStream.Close()
        Catch ex As Exception
            bWriteList2File = False
        Finally
            ' Closing again here releases the handle when writing threw before the closes in the
            ' Try block were reached.
            If Not fStream Is Nothing Then fStream.Close()
        End Try
        Return bWriteList2File
    End Function
    ''' <summary>
    ''' Splits StrIn on strToken, puts the pieces in order in strArray, and returns their count,
    ''' which is always at least 1; for example ",a,b" on "," gives 3 pieces: "", "a", "b".
    ''' </summary>
    Public Shared Function stringparser(ByVal StrIn As String, ByVal strToken As String, ByRef strArray() As String) As Integer
        ' Purpose:      To parse ‘sTmp’ based on the substring passed into ‘strToken’.
        ' Purpose:      The function returns the parsed result in the argument
        ' Purpose:      ‘arrString’ (Declare it as String Array)

        Dim sTmp As String = StrIn
        Dim tokenAt As Integer
        Dim count As Integer = 0
        Dim col As New Microsoft.VisualBasic.Collection
        Dim strThis As String
        Dim endstr As Integer
        Dim intlength As Integer
        ' Make sure there are no items in the collection from previous run
        Dim intLoop As Integer
        Dim tokenlength As Integer = Len(strToken)
        If col.Count > 0 Then
            For intLoop = col.Count To 1
                col.Remove(intLoop)
            Next intLoop
        End If
        count = 0


        ' If tokenstring comes at front of string, we have to bypass empty string before token
        While Mid(sTmp, 1, tokenlength) = strToken
            count = count + 1
            ' Add empty string before token here
            col.Add("", count)
            sTmp = Microsoft.VisualBasic.Right(sTmp, Microsoft.VisualBasic.Len(sTmp) - tokenlength)
        End While

        ' return position of the token string
        tokenAt = InStr(sTmp, strToken)

        ' Each pass takes the text before the next token as a piece and keeps the text after the
        ' token; tracing "a,b": tokenAt is 2, "a" is stored, and Mid returns "b".
        Do While tokenAt > 0
            ' Increment the count
            count = count + 1
            endstr = Len(StrIn)
            strThis = Mid(sTmp, 1, tokenAt - 1)
            col.Add(strThis, count)
            ' The length argument is based on the full original string, so it is at least as long
            ' as what remains and Mid simply returns the rest of sTmp.
            sTmp = Mid(sTmp, tokenAt + tokenlength, endstr - (tokenAt + tokenlength - 1))
            tokenAt = InStr(sTmp, strToken)
        Loop
        ' ‘add the last element after last token into the return list
        count = count + 1
        ' The text after the last token is always added, so a trailing token gives a final empty
        ' piece and input with no token gives one piece, the whole string.
        col.Add(sTmp, count)
        ' Dimension the Returned Array based on the Upper bound of the Collection 
        ReDim strArray(0 To count - 1)
        For tokenAt = 1 To count
            strArray(tokenAt - 1) = col.Item(tokenAt)
        Next tokenAt
        stringparser = count
        col = Nothing
    End Function
    ''' <summary>
    ''' Sets the shared debug level and keeps an application path that is already set; xmlPath is
    ''' used only when m_AppPath is still empty.
    ''' </summary>
    Public Sub New(Optional ByVal App As ESRI.ArcGIS.Framework.IApplication = Nothing, Optional ByVal bCreateLog As Boolean = True, Optional ByVal LogFileHd As String = "ApN", Optional ByVal xmlPath As String = "", Optional ByVal xmlFileName As String = "", Optional ByVal iDebugIn As Integer = 0)

        ApConfigBasic.ProgDebugLevel = iDebugIn
        If ApConfigBasic.m_AppPath = "" Then ApConfigBasic.m_AppPath = xmlPath
        m_ConfigNodeName = ApConfigBasic.HashtableGetValue(ApConfigWork.htConfigs, xmlFileName)
        ' An empty node name means this XML file was not loaded before, so initConfig runs with
        ' XML_CONFIG when no file name was given.
        Dim bConfigInit As Boolean = Not m_ConfigNodeName = ""
        If Not bConfigInit Then
            Try
                If Trim(xmlFileName) = "" Then xmlFileName = XML_CONFIG
                bConfigInit = ApConfig.initConfig(xmlFileName, bCreateLog, LogFileHd, iDebugIn)
                ' Bit 1 of the debug level switches on logging of the running assembly's location.
                If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then Write2Log("System.Reflection.Assembly.GetExecutingAssembly.Location()=" + System.Reflection.Assembly.GetExecutingAssembly().Location)

            Catch ex As Exception
                ' Setup errors are logged and not rethrown, so the object is still built and the
                ' return messages are still registered.
                Write2Log("ApHydroConfig " & ex.ToString, True)
            Finally

            End Try
        End If
        ApConfigBasic.HashtableAddValue(htReturnMsg, EnumReturns.Success, "success")
        ApConfigBasic.HashtableAddValue(htReturnMsg, EnumReturns.HucUnitNotFound, "HUC Polygon not found.")
    End Sub
    ''' <summary>
    ''' Returns the center of the nearest grid cell found within dSnapDistance of pInputPoint and
    ''' sets iOnRiver to 1. If no cell is that close, it returns the input point with iOnRiver 0. If
    ''' an error escapes before that choice, it returns Nothing and leaves iOnRiver unchanged.
    ''' </summary>
    Public Shared Function SnapToGrid(ByVal pProgmgr As ApProgworkMgr, ByVal pInputPoint As IPoint, ByVal pGridGeo As IGeoDataset, ByVal dSnapDistance As Double, ByVal pWorkspace As IWorkspace, ByRef iOnRiver As Integer) As IPoint
        Dim pSnapPoinrt As IPoint

        Dim dStart As Long = DateTime.Now.Ticks

        '1. Set environment
        Dim pBuffer As IGeometry
        Dim pRA_Env As IRasterAnalysisEnvironment
        Dim pConver As IConversionOp
        Dim pRasterdistOp As IGeoDataset
        Dim pPointFeature As IFeature
        Dim pPointFeatureCursor As IFeatureCursor
        Dim dSearchDistance As Double
        Dim pSnapPoint As IPoint
        Dim dDistance As Double
        Dim pFCTemp As IFeatureClass
        Dim strTempPoint As String
        Dim pDataset As IDataset
        Try
            pConver = New RasterConversionOp
            pRA_Env = pConver
            Dim pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator
            pTopoOp = pInputPoint
            ' The analysis extent is the envelope of a buffer twice the snap distance, so the
            ' raster-to-point conversion covers every cell the later search can reach.
            pBuffer = pTopoOp.Buffer(2.0F * dSnapDistance)
            apProgMgr.pUtils.SetAnalysisEnvironment(pGridGeo, pBuffer.Envelope)

            pRA_Env.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pBuffer.Envelope, pGridGeo)

            pRA_Env.OutWorkspace = pWorkspace
            ' This becomes the default raster environment until
            ' RestoreToPreviousDefaultEnvironment runs in the Finally block.
            pRA_Env.SetAsNewDefaultEnvironment()
            pConver = New RasterConversionOp
            ' The tick count makes the temporary feature class name differ between calls; a
            ' leftover dataset with that name is deleted, or a unique name is requested when
            ' deletion is not allowed.
            strTempPoint = "StrPt" + CStr(DateTime.Now.Ticks)
            Dim pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
            pFeatureWorkspace = pWorkspace
            pRasterdistOp = pProgmgr.pUtils.GetDatasetByName(0, pWorkspace.PathName, "*", strTempPoint, ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureClass, pFeatureWorkspace)
            If Not pRasterdistOp Is Nothing Then
                pDataset = pRasterdistOp
                If pDataset.CanDelete Then
                    Try
                        pDataset.Delete()
                    Catch ex As Exception
                        apProgMgr.pUtils.Try2RemoveTempFiles(pWorkspace.PathName, strTempPoint)
                    End Try
                Else
                    strTempPoint = pProgmgr.pUtils.GetUniqueFeatureClassName(pFeatureWorkspace, strTempPoint)

                End If
            End If

            Try
                pRasterdistOp = pConver.RasterDataToPointFeatureData(pGridGeo, pWorkspace, strTempPoint)
                pSnapPoinrt = New PointClass
                ' Find the nearest pixel center within the snap distance
                dSearchDistance = dSnapDistance
                Dim pProximityOper As IProximityOperator
                pProximityOper = pInputPoint
                pFCTemp = pRasterdistOp
                Dim pSearchNearestFea As ISpatialFilter
                pTopoOp = pInputPoint
                pSearchNearestFea = New SpatialFilter
                ' The spatial filter keeps only converted points that intersect a buffer of the
                ' plain snap distance, which reduces how many features the loop has to measure.
                pBuffer = pTopoOp.Buffer(dSnapDistance)
                With pSearchNearestFea
                    .Geometry = pBuffer
                    .GeometryField = pFCTemp.ShapeFieldName
                    .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                End With
                pPointFeatureCursor = pFCTemp.Search(pSearchNearestFea, False)
                pRasterdistOp = Nothing
                pPointFeature = pPointFeatureCursor.NextFeature
                Dim pFeaturePoint As IPoint
                Dim pInputPointClone As IPoint
                ' Only the X and Y of each feature point are copied into this reused point before
                ' the distance is measured from the input point.
                pInputPointClone = New PointClass
                Do Until pPointFeature Is Nothing
                    If Not pPointFeature.Shape.IsEmpty Then
                        pFeaturePoint = pPointFeature.Shape
                        pInputPointClone.X = pFeaturePoint.X
                        pInputPointClone.Y = pFeaturePoint.Y
                        dDistance = pProximityOper.ReturnDistance(pInputPointClone)
                        If dDistance < dSearchDistance Then
                            dSearchDistance = dDistance
                            pSnapPoint = pPointFeature.Shape
                        End If

                    End If
                    pPointFeature = pPointFeatureCursor.NextFeature
                Loop
            Catch ex As Exception
                Write2Log("SnapToGrid " & ex.ToString, True)
            End Try
            If pSnapPoint Is Nothing Then
                pSnapPoint = pInputPoint
                iOnRiver = 0
            Else
                iOnRiver = 1
            End If

        Catch ex As Exception
            Write2Log("SnapToGrid " & ex.ToString, True)
        Finally
            If Not pBuffer Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pBuffer)
                pBuffer = Nothing
            End If

            If Not pPointFeature Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pPointFeature)
                pPointFeature = Nothing
            End If
            If Not pPointFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pPointFeatureCursor)
                pPointFeatureCursor = Nothing
            End If
            ' The temporary point feature class is deleted even when the search failed, and any
            ' files left in the workspace under that name are then removed.
            If Not pFCTemp Is Nothing Then
                pDataset = pFCTemp
                If pDataset.CanDelete Then pDataset.Delete()


            End If
            If Not (pWorkspace Is Nothing) Then apProgMgr.pUtils.Try2RemoveTempFiles(pWorkspace.PathName, strTempPoint)
            ' Bit 1 of WebDebug logs the time elapsed since dStart.
            If (ApConfigBasic.WebDebug And 1) = 1 Then Write2Log("SnapToGrid: ", , dStart)
            If Not pRA_Env Is Nothing Then pRA_Env.RestoreToPreviousDefaultEnvironment()
        End Try
        Return pSnapPoint
    End Function

    Public Shared Function CheckExcludeZone(ByVal pPoint As IPoint, ByVal pExcludePolyFC As IFeatureClass, ByRef strMsg As String) As Boolean


    End Function
End Class
