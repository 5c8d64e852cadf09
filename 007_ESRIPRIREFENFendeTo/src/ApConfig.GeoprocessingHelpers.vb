' Shared GIS helpers for ApConfig that look up geodatabase object classes by unqualified name,
' turn a segment between two points into an eight-direction flow code, and build a layer or table
' for an ApLayer straight from a data folder without a map. They also find a point in a point
' collection, read raster cell size and extent, route messages to a geoprocessing message list or
' the program manager while logging them, get a parent folder and compute the bounding envelope of
' features. The methods are independent of each other and keep no state of their own. Most of them
' catch errors and return a default value instead of throwing.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.GeoAnalyst

Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.DataSourcesRaster

Partial Public Class ApConfig
    Inherits ESRI.PRIREFEN.ApFramework.ApConfigWork

#Region "Public Functions"

    ''' <summary>
    ''' Open an object class (feature class or table) in the workspace by its name
    ''' </summary>
    ''' <param name="workspace"></param>
    ''' <param name="featureClassName"></param>
    Public Shared Function OpenObjectClass(ByVal workspace As IWorkspace, ByVal featureClassName As String) As IObjectClass

        Dim lastIndex As Integer
        Dim ds As IDataset
        Dim pDS As IEnumDataset
        Dim pSDS As IEnumDataset
        Dim result As IObjectClass = Nothing
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim allname() As String

        ' Names are split on "." and only the last part is compared, ignoring case, so a qualified
        ' name like "owner.Roads" matches "roads".
        Try
            pFeatureWorkspace = workspace

            ' Classes inside feature datasets are searched first, through each dataset's Subsets.
            pDS = workspace.Datasets(esriDatasetType.esriDTFeatureDataset)
            ds = pDS.Next

            Do Until ds Is Nothing

                pSDS = ds.Subsets
                ds = pSDS.Next

                Do Until ds Is Nothing
                    allname = ds.Name.Split(CChar("."))
                    lastIndex = allname.Length
                    If StrComp(featureClassName, allname(lastIndex - 1), CompareMethod.Text) = 0 Then
                        If (TypeOf ds Is IObjectClass) Then
                            result = CType(ds, IObjectClass)
                            ' Exit Do leaves only the inner loop, so the outer loop goes on, and a
                            ' matching class in a later feature dataset replaces this result.
                            Exit Do
                        End If
                    End If
                    ds = pSDS.Next
                Loop

                ds = pDS.Next
            Loop


            ' If nothing matched inside feature datasets, the top-level datasets of any type are
            ' searched, which covers standalone feature classes and tables.
            If result Is Nothing Then
                pDS = workspace.Datasets(esriDatasetType.esriDTAny)
                ds = pDS.Next
                Do Until ds Is Nothing
                    allname = ds.Name.Split(CChar("."))
                    lastIndex = allname.Length
                    If StrComp(featureClassName, allname(lastIndex - 1), CompareMethod.Text) = 0 Then
                        If (TypeOf ds Is IObjectClass) Then
                            result = CType(ds, IObjectClass)
                            Exit Do
                        End If
                    End If
                    ds = pDS.Next
                Loop
            End If

        Catch ex As Exception
            ' Errors are logged and the caller gets Nothing, the same as when no name matches.
            ApFramework.ApConfigBasic.Write2Log(ex.ToString(), True)
            result = Nothing
        Finally

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns the D8 flow-direction code from pPoint toward pPointNext (1 east, 128 northeast, 64
    ''' north, 32 northwest, 16 west, 8 southwest, 4 south, 2 southeast), and returns the segment
    ''' angle in radians through alpha, measured counter-clockwise from east in the range 0 to 2π.
    ''' </summary>
    Public Shared Function GetFlowDir8(ByVal pPoint As IPoint, ByVal pPointNext As IPoint, ByRef alpha As Double) As Integer
        Dim FlowDir As Integer
        Dim deltaY As Double = pPointNext.Y - pPoint.Y
        Dim deltaX As Double = pPointNext.X - pPoint.X
        Try
            ' Coincident points have no direction, so they get code 255 and alpha -π.
            If deltaX = 0 AndAlso deltaY = 0 Then
                FlowDir = 255
                alpha = -Math.PI
                Return FlowDir
            End If
            If deltaX = 0 Then
                If deltaY > 0 Then
                    alpha = Math.PI / 2
                Else
                    alpha = Math.PI * 3 / 2
                End If
            Else
                ' Acos of dx over the segment length gives an angle between 0 and π. Segments
                ' pointing downward are mirrored to 2π minus that angle. Example: dx=1, dy=-1
                ' gives acos(0.707)=π/4, which becomes 7π/4 and maps to code 2.
                alpha = Math.Acos((pPointNext.X - pPoint.X) / Math.Sqrt((pPointNext.X - pPoint.X) * (pPointNext.X - pPoint.X) + (pPointNext.Y - pPoint.Y) * (pPointNext.Y - pPoint.Y)))
                If deltaY < 0 Then
                    If deltaX < 0 Then
                        alpha = Math.PI * 2 - alpha
                    Else
                        alpha = Math.PI * 2 - alpha
                    End If
                End If
            End If

            ' Each code covers a 45-degree sector centred on a multiple of π/4. East is split
            ' across the wrap-around, below π/8 or above 15π/8.
            If alpha >= 0 And alpha < Math.PI / 8 Then
                FlowDir = 1
            ElseIf alpha > Math.PI * 15 / 8 Then
                FlowDir = 1
            ElseIf alpha >= Math.PI / 8 And alpha < Math.PI * 3 / 8 Then
                FlowDir = 128
            ElseIf alpha >= Math.PI * 3 / 8 And alpha < Math.PI * 5 / 8 Then
                FlowDir = 64
            ElseIf alpha >= Math.PI * 5 / 8 And alpha < Math.PI * 7 / 8 Then
                FlowDir = 32
            ElseIf alpha >= Math.PI * 7 / 8 And alpha < Math.PI * 9 / 8 Then
                FlowDir = 16
            ElseIf alpha >= Math.PI * 9 / 8 And alpha < Math.PI * 11 / 8 Then
                FlowDir = 8
            ElseIf alpha >= Math.PI * 11 / 8 And alpha < Math.PI * 13 / 8 Then
                FlowDir = 4
            ElseIf alpha >= Math.PI * 13 / 8 And alpha < Math.PI * 15 / 8 Then
                FlowDir = 2
            End If

        Catch ex As Exception

        End Try
        Return FlowDir
    End Function

    ''' <summary>
    ''' Opens the data for pApLayer from the folder sDataPath and stores it on pApLayer.pTable for
    ''' tables or on pApLayer.pLayer otherwise. It returns 0 when it finishes, 1 when pApLayer is
    ''' Nothing, and the error number on an exception, with sErrorMsg filled in.
    ''' </summary>
    Public Shared Function FindpLayer4ApLayerWithoutMap(ByVal pApLayer As ApFramework.ApLayer, ByRef sErrorMsg As String, Optional ByVal sDataPath As String = "") As Integer
        'GIS procedure

        Dim pLayer As ILayer
        Dim pFlayer As IFeatureLayer
        Dim nLayerIndex As Integer
        Dim result As Integer
        Dim pFClass As IFeatureClass
        Dim pTable As ITable
        Dim pRLayer As IRasterLayer
        Dim pRDataset As IRasterDataset
        Dim pFWorkspace As IWorkspace = Nothing
        Dim pDs As IDataset
        Dim pUtil As ApFramework.ApUtilsGen
        Dim sDirectoryName As String

        Try
            pUtil = pApProgMgr.pUtils

            If pApLayer Is Nothing Then
                result = 1
                Return result
            End If

            ' The existing reference is cleared first, so the data is always reopened from disk
            ' rather than reused.
            If pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.ApTableLayer Then
                pApLayer.pTable = Nothing
            Else
                pApLayer.pLayer = Nothing
            End If

            If pApLayer.pTable Is Nothing And pApLayer.pLayer Is Nothing Then

                ' A workspace is opened only when a path is given. With an empty path pFWorkspace
                ' stays Nothing, nothing is opened, pLayer is set to Nothing and the function
                ' still returns 0.
                If Not sDataPath = "" Then
                    'search for the file in the folder first
                    sDirectoryName = sDataPath
                    '1.Open workspace
                    If pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.ApRasterLayer Or pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.ApGridLayer Then
                        pFWorkspace = pUtil.OpenRasterWorkspace(sDirectoryName)
                    Else
                        pFWorkspace = pUtil.OpenFeatureWorkspace(sDirectoryName)
                    End If
                End If

                'open feature class
                If Not pFWorkspace Is Nothing Then

                    ' Raster and grid layers are opened by name from the folder and wrapped in a
                    ' new RasterLayer named after the dataset.
                    If pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.ApRasterLayer Or pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.ApGridLayer Then
                        'open raster datasets
                        pRDataset = pUtil.OpenRasterDataset(pApLayer.Name, sDataPath, Nothing)
                        If Not pRDataset Is Nothing Then
                            pDs = CType(pRDataset, IDataset)
                            pRLayer = New RasterLayer
                            pRLayer.CreateFromDataset(pRDataset)
                            pRLayer.Name = pDs.Name
                            pLayer = CType(pRLayer, ILayer)
                        End If

                    ElseIf pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.ApTableLayer Then
                        ' The table is looked up by Name first and then by AliasName.
                        pTable = pUtil.OpenTable(pFWorkspace, pApLayer.Name, sDataPath)
                        If pTable Is Nothing Then
                            pTable = pUtil.OpenTable(pFWorkspace, pApLayer.AliasName, sDataPath)
                        End If
                        If Not pTable Is Nothing Then
                            pDs = CType(pTable, IDataset)
                        End If

                    Else
                        'open feature class
                        pFClass = pUtil.OpenFeatureClass(CType(pFWorkspace, IFeatureWorkspace), pApLayer.Name)
                        If Not pFClass Is Nothing Then
                            pFlayer = New FeatureLayer
                            pFlayer.FeatureClass = pFClass
                            pFlayer.Name = pFClass.AliasName
                            pLayer = CType(pFlayer, ILayer)
                        End If
                    End If

                End If
                ' A table goes to pTable. Otherwise pLayer gets whatever was opened, which is
                ' Nothing when the open failed.
                If Not pTable Is Nothing Then
                    pApLayer.pTable = pTable
                Else
                    pApLayer.pLayer = pLayer
                End If
            End If

            result = 0

        Catch ex As Exception
            ' The message is built from the VB Err object, which holds the caught exception's
            ' number and text.
            sErrorMsg = "FindpLayer4ApLayerWithoutMap: " & CStr(Err.Number) & "," & Err.Description
            result = Err.Number
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Find the index of a point in a point collection
    ''' </summary>
    ''' <param name="pPointCol"></param>
    ''' <param name="pPoint"></param>
    ''' <param name="bSearchFromStart"></param>
    ''' <returns>index of the point, -1 if not found</returns>
    ''' <remarks></remarks>
    Public Shared Function GetPointIndex(ByVal pPointCol As IPointCollection, ByVal pPoint As IPoint, Optional ByVal bSearchFromStart As Boolean = True) As Integer
        Dim iStartIndex As Integer
        Dim i As Integer, iEndIndex As Integer
        Dim result As Integer = -1
        Dim iStep As Integer
        Dim pPointTmp As IPoint

        Dim sPoint, sPointTmp As String
        ' Both branches below set iEndIndex again.
        iEndIndex = pPointCol.PointCount - 1
        Try

            If bSearchFromStart Then
                iStartIndex = 0
                iEndIndex = pPointCol.PointCount - 1
                iStep = 1
            Else
                iStartIndex = pPointCol.PointCount - 1
                iEndIndex = 0
                iStep = -1
            End If
            ' Points are compared through their formatted "X,Y" text, so a match needs the same X
            ' and Y text exactly, with no tolerance, and Z and M are ignored.
            sPoint = pPoint.X & "," & pPoint.Y
            ' With an empty collection neither direction runs the loop (0 To -1, or -1 To 0 Step
            ' -1), so the result is -1.
            For i = iStartIndex To iEndIndex Step iStep
                pPointTmp = pPointCol.Point(i)
                sPointTmp = pPointTmp.X & "," & pPointTmp.Y
                If sPoint = sPointTmp Then
                    result = i
                    Exit For
                End If
            Next

        Catch ex As Exception

        End Try
        ' Returns the first match in the chosen direction, or -1 if none is found or an error
        ' occurs.
        Return result
    End Function

    ''' <summary>
    ''' Get cell size
    ''' </summary>
    ''' <param name="pRasterLayer"></param>
    ''' <param name="pSpRef"></param>
    ''' <param name="pExt"></param>
    ''' <param name="w"></param>
    ''' <param name="h"></param>
    ''' <returns>cell size</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCellSize(ByVal pRasterLayer As IRasterLayer, Optional ByRef pSpRef As ISpatialReference = Nothing, Optional ByRef pExt As IEnvelope = Nothing, _
                                        Optional ByRef w As Double = 0, Optional ByRef h As Double = 0) As Double
        Dim dSize As Double
        Try

            ' Delegates to the IRaster overload. Any error, such as a layer with no raster,
            ' returns 0.
            dSize = GetCellSize(pRasterLayer.Raster, pSpRef, pExt, w, h)

        Catch ex As Exception

        End Try
        Return dSize
    End Function
    ''' <summary>
    ''' Reads the raster properties and returns the mean cell size along X. The optional ByRef
    ''' arguments receive the spatial reference, the extent, and the width and height in columns and
    ''' rows.
    ''' </summary>
    Public Shared Function GetCellSize(ByVal pRaster As IRaster, Optional ByRef pSpRef As ISpatialReference = Nothing, Optional ByRef pExt As IEnvelope = Nothing, _
                                        Optional ByRef w As Double = 0, Optional ByRef h As Double = 0) As Double
        Dim pRProp As IRasterProps
        ' Assigning Nothing to a Double gives 0, which is what is returned if reading the
        ' properties fails.
        Dim dSize As Double = Nothing

        Try
            pRProp = pRaster
            dSize = pRProp.MeanCellSize.X
            pSpRef = pRProp.SpatialReference
            pExt = pRProp.Extent
            w = pRProp.Width
            h = pRProp.Height

        Catch ex As Exception
        End Try
        Return dSize

    End Function

    'Shows Error message in Dialog or in message buffer
    'Called from functions that implement IGPFunction
    Public Shared Sub ShowErrMsgGP(ByRef message As IGPMessages, ByVal sErrMsg As String, ByVal errNumber As Integer)
        Try

            ' When called from a geoprocessing tool the error goes to the tool's message list.
            ' Otherwise it goes to the program manager, and DoEvents lets the UI repaint.
            If message IsNot Nothing Then
                message.AddError(errNumber, sErrMsg)
            Else
                pApProgMgr.SetMsg(sErrMsg)
                Application.DoEvents()
            End If

        Catch ex As Exception
        Finally
            ' Logging runs in Finally, so the message is logged even if posting it fails.
            Write2Log(sErrMsg)
        End Try

    End Sub
    ' routine used to show informative message for functions that implement IGPFunction
    ' and write the same msg to a log file
    Public Shared Sub ShowMsgGP(ByRef message As IGPMessages, ByVal sMsg As String, Optional ByVal bWarning As Boolean = False)
        Try

            ' bWarning picks between a warning and a plain message in the tool's message list.
            ' Outside a tool the text goes to the program manager instead.
            If message IsNot Nothing Then
                If bWarning Then
                    message.AddWarning(sMsg)
                Else
                    message.AddMessage(sMsg)
                End If
            Else
                pApProgMgr.SetMsg(sMsg)
                Application.DoEvents()
            End If
            ' Unlike ShowErrMsgGP, logging is inside the Try, so it is skipped if posting the
            ' message throws.
            Write2Log(sMsg)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Get the parent folder of a path
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetParentPath(ByVal path As String) As String
        Dim folder As String
        Try
            Dim parent As System.IO.DirectoryInfo
            ' GetParent returns Nothing for a root such as "C:\", which gives "". For "C:\a\b.txt"
            ' the result is "C:\a".
            parent = System.IO.Directory.GetParent(path)
            ' Only null and argument errors are caught. Other exceptions from GetParent reach the
            ' caller.
            If parent IsNot Nothing Then folder = parent.FullName Else folder = ""
        Catch e As ArgumentNullException
            ' Path is a null reference.
            folder = ""
        Catch e As ArgumentException
            ' Path is an empty string, contains only white spaces, or contains invalid characters.
            folder = ""
        End Try
        Return folder
    End Function
    '<Summary>Does the given file path have write access? </summary>
    '<param name="path">directory or file path</param>
    '<returns>true if write is granted</returns>
    Public Shared Function HasWriteAccess(ByVal sPath As String) As Boolean
        Return ESRI.PRIREFEN.ApFramework.ApConfigBasic.HasWriteAccess(sPath)
    End Function

    ''' <summary>
    ''' Returns one envelope that encloses the features whose object IDs are in intIDs, or all
    ''' features when intIDs is Nothing or empty.
    ''' </summary>
    Public Shared Function GetBoundingRect(ByVal pFC As IFeatureClass, ByVal intIDs() As Integer) As IEnvelope
        Dim iRecCnt As Integer = 0
        Dim i As Integer, iCount As Integer
        Dim pCursor As IFeatureCursor
        Dim pRect1 As IEnvelope
        Dim pRect2 As IEnvelope
        Dim pFeature As IFeature
        Dim pGeom As IGeometry
        ' Min and max start at extreme values, so a value of Double.MaxValue for dMinX afterwards
        ' means no feature contributed.
        Dim dMinX As Double = Double.MaxValue
        Dim dMinY As Double = Double.MaxValue

        Dim pNormPoint As IPoint
        Dim dMaxX As Double, dMaxY As Double
        Dim dx As Double, dy As Double
        dMaxX = Double.MinValue
        dMaxY = Double.MinValue
        pRect1 = New Envelope
        pRect2 = New Envelope
        pCursor = Nothing

        Try
            If Not intIDs Is Nothing AndAlso intIDs.Length > 0 Then
                iCount = intIDs.Length
                ' The cursor is not recycling, so each feature returned is its own object.
                pCursor = pFC.GetFeatures(intIDs, False)
            Else
                iCount = pFC.FeatureCount(Nothing)
                pCursor = pFC.Search(Nothing, False)
            End If
            pFeature = pCursor.NextFeature
            Do Until pFeature Is Nothing
                Try
                    pGeom = pFeature.Shape
                    ' Point features add their coordinates directly. Other geometries add their
                    ' own envelope. iRecCnt only marks whether the bounds have been seeded yet.
                    ' Example: points (1,5) and (3,2) give XMin 1, XMax 3, YMin 2 and YMax 5.
                    If TypeOf pGeom Is IPoint Then
                        pNormPoint = CType(pFeature.Shape, IPoint)
                        If iRecCnt = 0 Then
                            dMinX = pNormPoint.X
                            dMaxX = pNormPoint.X
                            dMinY = pNormPoint.Y
                            dMaxY = pNormPoint.Y
                            iRecCnt += 1
                        Else
                            dx = pNormPoint.X
                            dy = pNormPoint.Y
                            If dx < dMinX Then dMinX = dx
                            If dx > dMaxX Then dMaxX = dx
                            If dy < dMinY Then dMinY = dy
                            If dy > dMaxY Then dMaxY = dy
                            iRecCnt += 1
                        End If
                    Else
                        ' The first feature that contributes sets all four bounds. Later features
                        ' only widen them.
                        If iRecCnt = 0 Then
                            pRect1 = pGeom.Envelope
                            dMinX = pRect1.XMin
                            dMaxX = pRect1.XMax
                            dMinY = pRect1.YMin
                            dMaxY = pRect1.YMax
                            iRecCnt += 1
                        Else
                            pRect1 = pGeom.Envelope
                            dMinX = If(pRect1.XMin < dMinX, pRect1.XMin, dMinX)
                            dMaxX = If(pRect1.XMax > dMaxX, pRect1.XMax, dMaxX)
                            dMinY = If(pRect1.YMin < dMinY, pRect1.YMin, dMinY)
                            dMaxY = If(pRect1.YMax > dMaxY, pRect1.YMax, dMaxY)
                            iRecCnt += 1
                        End If
                    End If
                Catch ex As Exception
                End Try
                'Next
                pFeature = pCursor.NextFeature
            Loop

            pRect1 = New Envelope
            ' When no feature contributed, the returned envelope is a new empty one.
            If dMinX < Double.MaxValue Then
                pRect1.XMin = dMinX
                pRect1.XMax = dMaxX
                pRect1.YMin = dMinY
                pRect1.YMax = dMaxY
            End If

        Catch ex As Exception
        Finally
            'Cleanup
            If Not pCursor Is Nothing Then
                ' The COM cursor is released explicitly, so it does not hold the feature class
                ' until garbage collection.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
        Return pRect1
    End Function

#End Region

End Class
