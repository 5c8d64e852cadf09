' Rewrites a D8 flow direction grid so that each cell under a river line vertex points toward the
' cell of the next vertex on that line, and stores those vertices as point features tagged with
' their line's value in LINKID. Both variants follow the same order: clear the point class, copy
' the input flow direction into a new grid, open an edit session and an insert cursor, walk each
' line's vertices and put ReturnD8FlowDir's code into the pixel array, then write the pixels back
' and close the session. The first variant works through the raster in full-width row bands and
' checks block bounds. The second reads the whole raster as one block. Both report failure through
' exMessage and a False return instead of throwing.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.geodatabase
Imports ESRI.ArcGIS.geometry
Imports ESRI.ArcGIS.datasourcesraster
Imports ESRI.ArcGIS.datasourcesfile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.carto
Imports ESRI.ArcGIS.analyst3D
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.spatialanalyst
Imports System.Collections.Generic
Imports ESRI.PRIREFEN.ApFramework

'''''<summary>main class for arc hydro preprocessing</summary>
Partial Public Class ArcHydroOp

#Region " Terrain Preprocessing "

#Region " Preprocessing extension "
    ''' <summary>
    ''' lineIDHash maps each line key to an IPointCollection of its vertices, and hydroIDHash maps
    ''' the same key to the value written into LINKID. xMin and yMax are the corner from which
    ''' vertex coordinates are turned into cell indices. Edits go to the dataset returned by
    ''' MakePermanentGrid, while flowDirRaster is only read.
    ''' </summary>
    Private Shared Function AdjustFlowDirectionUnderEditPoints(ByVal outputPath As String, ByVal flowDirRaster As IRaster, _
                                                             ByVal outFdrName As String, ByVal xMin As Double, ByVal yMax As Double, _
                                                             ByVal lineIDHash As Hashtable, ByVal rivPointFC As IFeatureClass, _
                                                             ByVal hydroIDHash As Hashtable, ByRef exMessage As String, _
                                                             ByRef trackcancel As ITrackCancel) As Boolean
        Dim pFcursor As IFeatureCursor = Nothing
        Dim pNewRasterBand As IRasterBand = Nothing
        Dim pixelblock3 As IPixelBlock3 = Nothing
        Dim pCursor As IRasterCursor = Nothing
        ' Holds keys of start vertices that have already been written. A key is X and Y, each
        ' formatted to two decimals, joined together, so vertices closer than that rounding share
        ' one key.
        Dim hshPtID As New Dictionary(Of String, String)
        Dim pGpUtilities As IGPUtilities2 = New GPUtilitiesClass
        ' Set only after SetupEditSession has run, so the Catch block cleans up only a session
        ' that was actually opened.
        Dim editOpen As Boolean = False
        Try
            Dim lineIDindex As Long = _
                rivPointFC.FindField("LINKID")
            'delete existing points
            Dim pTable As ITable = rivPointFC
            ' Removes every existing feature, so the class afterwards holds only the vertices
            ' written by this run.
            pTable.DeleteSearchedRows(Nothing)

            Dim pNewFDRds As IRasterDataset = ESRI.PRIREFEN.ApHydro.RasterHelper.MakePermanentGrid(flowDirRaster, outputPath, outFdrName, True, exMessage)
            pNewRasterBand = DirectCast(pNewFDRds, IRasterBandCollection).Item(0)
            Dim pNewRasterProps As IRasterProps = DirectCast(pNewRasterBand, IRasterProps)

            ' Number of inserted features after which the insert cursor is flushed and the counter
            ' restarts.
            Const FeatureWritingInterval As Integer = 5000

            Dim nCols As Integer = pNewRasterProps.Width
            Dim nRows As Integer = pNewRasterProps.Height
            ' Blocks span the full width, and the row count is reduced so that each block holds
            ' about ten million cells. Example: 5000 columns by 4000 rows gives nCells 2.0, so
            ' nRows becomes 2001 and the cursor reads two bands. For ten million cells or fewer,
            ' nRows stays at the full height. nRows is later used as the block height when local
            ' row offsets are computed.
            Dim nCells As Double = CDbl(nCols) * nRows / 10000000.0
            If nCells > 1 Then
                nRows = CInt(nRows / nCells) + 1
            End If

            'loop through the cells to change the flow direction if neccessary 
            Dim rFlowDirRaster As IRaster2 = pNewFDRds.CreateDefaultRaster
            Dim meanCS As Double = DirectCast(pNewRasterBand, IRasterProps).MeanCellSize.X

            Dim pCorner As IPnt = New PntClass()
            pCorner.SetCoords(nCols, nRows)
            pCursor = rFlowDirRaster.CreateCursorEx(pCorner)
            Dim pRasterEdit As IRasterEdit = DirectCast(rFlowDirRaster, IRasterEdit)
            ' The edit session is opened before any feature is inserted, and editOpen is set
            ' straight after it so that any later failure cleans it up.
            pGpUtilities.SetupEditSession(rivPointFC)
            editOpen = True
            pFcursor = rivPointFC.Insert(True)
            Dim pFeaBuffer As IFeatureBuffer = rivPointFC.CreateFeatureBuffer()
            Dim featureCount As Long = 0
            'progress bar
            Dim pStepProgressor As IStepProgressor = Nothing
            ' The progressor range is the number of lines, and it steps once per line within each
            ' block.
            Dim lineCount As Integer = lineIDHash.Count
            Dim i As Integer
            Dim j As Integer

            'read by blocks
            Do
                Try
                    ' trackcancel is treated as a step progressor. If that conversion fails, the
                    ' exception is swallowed and no progress is shown.
                    If Not trackcancel Is Nothing Then
                        pStepProgressor = trackcancel
                    End If
                Catch ex As Exception
                End Try
                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.MinRange = 0
                    pStepProgressor.MaxRange = lineCount
                    pStepProgressor.StepValue = 1
                    pStepProgressor.Message = "Adjusting Flow Direction under edit points for block " & i & "," & j & "..."
                    pStepProgressor.Position = 0
                    pStepProgressor.Show()
                End If

                Dim startX As Double = pCursor.TopLeft.X
                Dim startY As Double = pCursor.TopLeft.Y
                pixelblock3 = CType(pCursor.PixelBlock, IPixelBlock3)

                Dim pix As IPnt
                Dim W As Long = pixelblock3.Width
                Dim H As Long = pixelblock3.Height
                ' Applies the mask value 255 to the block before its pixels are read and edited.
                pixelblock3.Mask(255)

                ' Sets i and j, the block's column and row indices, from its top-left. Multiplying
                ' them by nCols and nRows turns whole-raster cell indices into positions inside
                ' this block's array.
                RasterHelper.ReturnIJLocationofPixelBlock(startX, startY, nCols, nRows, i, j, _
                    exMessage)

                Dim band1 As Long = 0
                Dim pPix As System.Array = _
                    pixelblock3.PixelData(band1)

                Dim newJ As Long
                Dim newI As Long
                Dim nextI As Long
                Dim nextJ As Long
                Dim kI As Long
                Dim pnt2 As IPoint
                ' Every line is scanned for every block. Vertices outside the current block are
                ' skipped here and handled when their own block comes up.
                For Each aLine As Long In lineIDHash.Keys
                    Dim rivPtFeatClass As IPointCollection = _
                        DirectCast(lineIDHash(aLine), IPointCollection)
                    ' -1 means interate 0 to pFeati.PointCount -2
                    ' then  adjust the cell  pNextPt is in 
                    For kI = 0 To rivPtFeatClass.PointCount - 2
                        Dim pNewPt As IPoint = rivPtFeatClass.Point(kI)

                        Dim newPtStr As String = Format(pNewPt.X, "0.00") & Format(pNewPt.Y, "0.00")
                        'decide if write this into point
                        Dim bWrite As Boolean = False
                        ' Only a line's first vertex is checked against hshPtID, so a start vertex
                        ' shared by several lines is written once. Interior vertices are always
                        ' written.
                        If kI = 0 Then
                            If Not hshPtID.ContainsKey(newPtStr) Then
                                bWrite = True
                            End If
                        Else
                            bWrite = True
                        End If

                        If bWrite Then
                            pnt2 = rivPtFeatClass.Point(kI + 1)

                            ' Gives the whole-raster column and row of this vertex and of the next
                            ' one, measured from the xMin, yMax corner in steps of the mean cell
                            ' size.
                            RasterHelper.ReturnIJofPixelBlock(xMin, yMax, pNewPt, meanCS, newI, _
                                          newJ, exMessage)

                            RasterHelper.ReturnIJofPixelBlock(xMin, yMax, pnt2, meanCS, nextI, _
                                          nextJ, exMessage)

                            ' Keeps only cells inside this block after removing its offset.
                            ' Example: with nRows 2001 and j = 1, a vertex in row 2500 lands at
                            ' local row 499, which is kept if H exceeds 499.
                            If newJ - j * nRows >= 0 And newJ - j * nRows < H _
                                And newI - i * nCols >= 0 And _
                                newI - i * nCols < W Then
                                ' If the two vertices do not fall in neighbouring cells,
                                ' ReturnD8FlowDir returns 255 and that value is stored.
                                pPix(newI - i * nCols, newJ - j * nRows) = _
                                    ReturnD8FlowDir(newI, newJ, nextI, nextJ, exMessage)

                                ' The start key is recorded only once the vertex has actually been
                                ' written, so a start vertex outside this block can still be
                                ' written when its own block is processed.
                                If kI = 0 Then
                                    hshPtID.Add(newPtStr, newPtStr)
                                End If

                                'output new points
                                pFeaBuffer.Shape = CType(pNewPt, IGeometry)
                                pFeaBuffer.Value(CInt(lineIDindex)) = hydroIDHash(aLine)
                                pFcursor.InsertFeature(pFeaBuffer)
                                featureCount = featureCount + 1
                                ' Flushes every 5000 inserts. Whatever remains is flushed after
                                ' the block loop ends.
                                If featureCount = FeatureWritingInterval Then
                                    pFcursor.Flush()
                                    featureCount = 0
                                End If
                            End If
                            ' Each fetched vertex is released as soon as it has been used, so COM
                            ' references do not pile up across large line sets.
                            If Not pnt2 Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pnt2)
                            End If
                        End If
                        If Not pNewPt Is Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(pNewPt)
                            pNewPt = Nothing
                        End If
                    Next kI

                    If Not pStepProgressor Is Nothing Then
                        pStepProgressor.Step()
                    End If

                Next aLine
                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Hide()
                End If

                ' The edited array is set back on the block, and the block is written at the
                ' cursor's top-left before the cursor moves to the next band.
                pixelblock3.PixelData(band1) = pPix
                pix = pCursor.TopLeft
                pRasterEdit.Write(pix, CType(pixelblock3, IPixelBlock))
            Loop While pCursor.Next()

            ' Flushes the remaining buffered features, then closes the session. editOpen is
            ' cleared so the Catch block does not close it a second time.
            pFcursor.Flush()
            pGpUtilities.CleanupEditSession(False)
            editOpen = False
            Return True
        Catch ex As Exception
            exMessage = ex.ToString
            If editOpen Then
                pGpUtilities.CleanupEditSession(False)
            End If
            Return False
        Finally
            If Not pFcursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFcursor)
                pFcursor = Nothing
            End If
            If Not pNewRasterBand Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pNewRasterBand)
                pNewRasterBand = Nothing
            End If
            If Not pixelblock3 Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pixelblock3)
                pixelblock3 = Nothing
            End If
            If Not pCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' Forces a collection after the explicit releases, so any leftover runtime wrappers
            ' for COM objects are finalized before the function returns.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function
    ''' <summary>
    ''' Single-pass variant that outputs to an ApLayer. It reads the whole flow direction raster
    ''' into one pixel block, copies it into a block for the new grid, and writes that block back at
    ''' the origin. Every vertex, not just a line's first, is checked against its coordinate key, so
    ''' a vertex shared by several lines is written only by the first line that reaches it.
    ''' </summary>
    Private Shared Function AdjustFlowDirectionUnderEditPoints1(ByVal outputPath As String, ByVal flowDirRaster As IRaster, _
                                                               ByVal outFdrName As String, ByVal xMin As Double, ByVal yMax As Double, _
                                                               ByVal lineIDHash As Hashtable, ByVal rivPointApLayer As ApFramework.ApLayer, _
                                                               ByVal hydroIDHash As Hashtable, ByRef exMessage As String) As Boolean

        Dim pGpUtilities As IGPUtilities2 = New GPUtilitiesClass
        Dim pFcursor As IFeatureCursor = Nothing
        Dim editOpen As Boolean = False

        Try
            Dim rivPtFeatClass As IFeatureClass = DirectCast(rivPointApLayer.pLayer, IFeatureLayer).FeatureClass
            ' Field indices are refreshed against the feature class before the LINKID index is
            ' looked up by tag name.
            rivPointApLayer.Fields.UpdateFieldsIndex(rivPtFeatClass)
            Dim lineIDindex As Long = _
            rivPointApLayer.Fields.GetApFieldByTagName("LINKID").index

            'delete existing points
            Dim pTable As ITable = rivPtFeatClass
            pTable.DeleteSearchedRows(Nothing)

            Dim pRasterWorkspaceEx As IRasterWorkspace2
            Dim pWorkspaceFact As IWorkspaceFactory = New RasterWorkspaceFactoryClass
            pRasterWorkspaceEx = CType(pWorkspaceFact.OpenFromFile(outputPath, 0), _
             IRasterWorkspace2)
            Dim pRasterBand As IRasterBand = DirectCast(flowDirRaster, IRasterBandCollection).Item(0)
            Dim pRasterProps As IRasterProps = DirectCast(pRasterBand, IRasterProps)
            Dim pRawPix As IRawPixels = DirectCast(pRasterBand, IRawPixels)
            'create the pixel block
            Dim pPnt As IPnt = New PntClass
            ' A single pixel block covering the full raster, so memory grows with width times
            ' height.
            pPnt.SetCoords(pRasterProps.width, pRasterProps.height)
            Dim pPixBlock As IPixelBlock = pRawPix.CreatePixelBlock(pPnt)
            Dim meanCS As Double = pRasterProps.MeanCellSize.X


            Dim pNewFDRds As IRasterDataset = ESRI.PRIREFEN.ApHydro.RasterHelper.MakePermanentGrid(flowDirRaster, outputPath, outFdrName, True, exMessage)
            Dim pNewRasterBand As IRasterBand = DirectCast(pNewFDRds, IRasterBandCollection).Item(0)
            Dim pNewRasterProps As IRasterProps = DirectCast(pNewRasterBand, IRasterProps)

            Dim rFlowDirRaster As IRaster = pNewFDRds.CreateDefaultRaster
            Dim pNewRawPix As IRawPixels = DirectCast(pNewRasterBand, IRawPixels)

            'read into new pixel block and then write back to raster
            Dim pNewPixBlock3 As IPixelBlock3 = CType(pNewRawPix.CreatePixelBlock(pPnt), IPixelBlock3)
            Dim pPix As System.Array = pNewPixBlock3.PixelData(0)
            Dim aLine As Long
            Dim rivPt As IPoint
            Dim rivPtColl As IPointCollection

            Dim nowI As Long
            Dim nowJ As Long
            Dim nextI As Long
            Dim nextJ As Long
            Dim nextFlowDirClass As Integer
            Dim nextPt As IPoint
            'reset the flow direction, fill in flowdirection for points

            Dim kI As Long
            Dim newPtStr As String
            Dim hshPtID As New Hashtable
            pPnt.X = 0.0
            pPnt.Y = 0.0
            ' Reading at the origin fills pPixBlock with the whole source raster. The loops then
            ' copy each value into pPix, indexed column first and row second.
            pRawPix.Read(pPnt, pPixBlock)
            For iI As Long = 0 To pRasterProps.Width - 1
                For jJ As Long = 0 To pRasterProps.Height - 1
                    pPix(iI, jJ) = pPixBlock.GetVal(0, CInt(iI), CInt(jJ))
                Next
            Next

            Dim pFeaBuffer As IFeatureBuffer

            pFcursor = rivPtFeatClass.Insert(True)
            pFeaBuffer = rivPtFeatClass.CreateFeatureBuffer()
            Dim pFeature As IFeature = CType(pFeaBuffer, IFeature)
            'beginedit
            pGpUtilities.SetupEditSession(rivPtFeatClass)
            editOpen = True
            For Each aLine In lineIDHash.Keys

                rivPtColl = DirectCast(lineIDHash(aLine), IPointCollection)
                ' -1 means interate 0 to pFeati.PointCount -2
                ' then  adjust the cell  pNextPt is in 
                For kI = 0 To rivPtColl.PointCount - 2
                    nextPt = rivPtColl.Point(kI)
                    newPtStr = Format(nextPt.X, "0.00") & Format(nextPt.Y, "0.00")
                    ' Any vertex whose rounded key has already been seen is skipped entirely,
                    ' whatever its position in the line.
                    If Not hshPtID.ContainsKey(newPtStr) Then
                        rivPt = rivPtColl.Point(kI + 1)

                        RasterHelper.ReturnIJofPixelBlock(xMin, yMax, nextPt, meanCS, nowI, _
                                      nowJ, exMessage)

                        RasterHelper.ReturnIJofPixelBlock(xMin, yMax, rivPt, meanCS, nextI, _
                                      nextJ, exMessage)

                        ' There is no bounds check. A vertex whose indices fall outside pPix
                        ' raises an exception, which ends as a False return with the message in
                        ' exMessage.
                        pPix(nowI, nowJ) = ReturnD8FlowDir(nowI, nowJ, nextI, nextJ, _
                            exMessage)
                        hshPtID.Add(newPtStr, newPtStr)

                        'output new points
                        pFeaBuffer.Shape = CType(nextPt, IGeometry)
                        pFeaBuffer.Value(CInt(lineIDindex)) = hydroIDHash(aLine)
                        pFcursor.InsertFeature(pFeaBuffer)
                    End If
                Next kI
            Next aLine
            ' Features are flushed and the edit session is closed before the raster is written.
            pFcursor.Flush()
            pGpUtilities.CleanupEditSession(False)
            editOpen = False
            Dim pPntref As IPnt = New PntClass
            pPntref.SetCoords(0.0, 0.0)

            ' The whole edited array is written back in one call at pixel (0, 0), and the raster
            ' is then refreshed.
            pNewPixBlock3.PixelData(0) = pPix
            Dim pVerify As IRasterEdit = CType(rFlowDirRaster, IRasterEdit)
            pVerify.Write(pPntref, CType(pNewPixBlock3, IPixelBlock))
            pVerify.Refresh()


            System.Runtime.InteropServices.Marshal.ReleaseComObject(pNewRasterBand)
            pNewRasterBand = Nothing
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pNewRawPix)
            pNewRawPix = Nothing
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pNewPixBlock3)
            pNewPixBlock3 = Nothing
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pVerify)

            Return True
        Catch ex As Exception

            exMessage = ex.ToString
            If editOpen Then
                pGpUtilities.CleanupEditSession(False)
            End If
            Return False
        Finally
            If Not pFcursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFcursor)
                pFcursor = Nothing
            End If
        End Try
    End Function

#End Region

    ''' <summary>
    ''' This function returns the D8 flow direction code from the cell (i, j)
    ''' to the neighbouring cell (nextI, nextJ).
    ''' </summary>
    ''' <returns>nextflowdirclas</returns>
    Private Shared Function ReturnD8FlowDir(ByVal i As Long, ByVal j As Long, _
                                            ByVal nextI As Long, ByVal nextJ As Long, _
                                            ByRef exMessage As String) As Integer
        Try
            ' Codes follow the standard D8 scheme, with rows increasing southward: 1 east, 2
            ' southeast, 4 south, 8 southwest, 16 west, 32 northwest, 64 north, 128 northeast.
            ' Example: from (10, 5) to (9, 6), nextI is i - 1 and nextJ is j + 1, which gives 8.
            If nextI = i + 1 And nextJ = j Then
                Return 1
            ElseIf nextI = i + 1 And nextJ = j + 1 Then
                Return 2
            ElseIf nextI = i And nextJ = j + 1 Then
                Return 4
            ElseIf nextI = i - 1 And nextJ = j + 1 Then
                Return 8
            ElseIf nextI = i - 1 And nextJ = j Then
                Return 16
            ElseIf nextI = i - 1 And nextJ = j - 1 Then
                Return 32
            ElseIf nextI = i And nextJ = j - 1 Then
                Return 64
            ElseIf nextI = i + 1 And nextJ = j - 1 Then
                Return 128
            Else
                ' Any pair that is not one of the eight neighbours, including the same cell or
                ' cells further apart, gives 255.
                Return 255
            End If

        Catch ex As Exception
            exMessage = ex.ToString
            ' 0 appears only when an exception is caught. None of the comparison branches returns
            ' it.
            Return 0
        End Try


    End Function


#End Region

End Class
