#Region " Imports "
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Output

#End Region

Partial Public Class ImpactUtilities

#Region "Functions"
#Region "Standard/General Functions"
    'this method will return the values of specified column name into an arraylist
    Public Shared Function GetListofColValues(ByVal pDataTable As DataTable, ByVal ColName As String) As ArrayList
        Try
            Dim sTempString As String
            Dim i, iColumnIndex As Integer

            ' If no column has this name, iColumnIndex stays 0 and the first column is read. With
            ' duplicate names the last one wins.
            For i = 0 To pDataTable.Columns.Count - 1
                If pDataTable.Columns.Item(i).ColumnName = ColName Then iColumnIndex = i
            Next

            Dim ALTemp As New ArrayList
            For i = 0 To pDataTable.Rows.Count - 1
                ' A DBNull cell cannot be assigned to a String. The exception is swallowed and the
                ' function returns Nothing, not a partial list.
                sTempString = pDataTable.Rows(i).Item(iColumnIndex)
                ALTemp.Add(sTempString)
            Next
            GetListofColValues = ALTemp
        Catch ex As Exception
        End Try
    End Function

    'given an arraylist, concatnate it into a string
    Public Shared Function ArrayList2ListWithCR(ByVal AL As ArrayList) As String
        Try
            Dim i As Integer
            Dim sTemp As String
            ' An empty list returns Nothing, not "".
            If AL.Count = 1 Then
                Dim so = AL(0)
                sTemp = CType(so, String)
                ArrayList2ListWithCR = sTemp
                Exit Function
            ElseIf AL.Count = 0 Then
                Exit Function
            End If
            sTemp = ""
            For i = 0 To AL.Count - 1
                If i < AL.Count - 1 Then
                    ' Items are joined with a bare carriage return: {"a","b","c"} gives "a" & vbCr
                    ' & "b" & vbCr & "c".
                    sTemp = sTemp & AL(i) & vbCr
                ElseIf i = AL.Count - 1 Then
                    sTemp = sTemp & AL(i)
                End If
            Next
            ArrayList2ListWithCR = sTemp
        Catch ex As Exception
        End Try
    End Function

    ' Unboxes an object variable into a string using a standard convention.
    Public Shared Function Object2String(ByVal Obj As Object) As String
        Try
            ' DBNull falls through and returns Nothing. Only a failed conversion returns "".
            If Not TypeOf Obj Is System.DBNull Then
                Return CStr(Obj)
            End If
        Catch exc As Exception
            Return ""
        End Try
    End Function

    ' Returns a formatted string of the parts of a Township
    Public Shared Function GetTownship(ByVal Township As String) As String
        Try
            Dim sTwnshpNumber As String
            Dim sFraction As String
            Dim sDirection As String
            Dim sTwnshpFormatted As String

            ' The code string must hold at least 9 characters. Characters 4-6 are the number
            ' (leading zeros dropped by CInt), 7 is a fraction digit and 8 is the direction. For
            ' example "0022N" at those positions gives "21/2N", and "0020N" gives "2N".
            sTwnshpNumber = CStr(CInt(Township.Substring(4, 3)))
            sFraction = Township.Substring(7, 1)
            ' A non-digit fraction character makes CInt throw, and the function then returns
            ' Nothing.
            If CInt(sFraction) > 0 Then
                sFraction = "1/" & sFraction
            Else
                sFraction = ""
            End If
            sDirection = Township.Substring(8, 1)
            sTwnshpFormatted = sTwnshpNumber & sFraction & sDirection
            Return sTwnshpFormatted
        Catch ex As Exception
        End Try
    End Function

    ' Returns a formatted string of the parts of a Range
    Public Shared Function GetRange(ByVal Range As String) As String
        Try
            Dim sRangeNumber As String
            Dim sFraction As String
            Dim sDirection As String
            Dim sRangeFormatted As String

            ' Positions 9-13 follow the township part read by GetTownship, so the same code string
            ' can be passed to both. The string must hold at least 14 characters.
            sRangeNumber = CStr(CInt(Range.Substring(9, 3)))
            sFraction = Range.Substring(12, 1)
            If CInt(sFraction) > 0 Then
                sFraction = "1/" & sFraction
            Else
                sFraction = ""
            End If
            sDirection = Range.Substring(13, 1)
            sRangeFormatted = sRangeNumber & sFraction & sDirection
            Return sRangeFormatted
        Catch ex As Exception
        End Try
    End Function

    ' Returns a formatted string of the parts of a Section
    Public Shared Function GetSection(ByVal Section As String) As String
        Try
            Dim sSectionFormatted As String
            ' CInt drops leading zeros: "05" gives "5". Non-numeric input returns Nothing.
            sSectionFormatted = CStr(CInt(Section))
            Return sSectionFormatted
        Catch ex As Exception
        End Try
    End Function

    'parameters: Area and its unit of measure
    'Can handle acres, square meters, hectares, square miles and square kilometers as input UOM parameter
    'returns area in acres.
    Public Shared Function GetAreaInAcres(ByVal Area As Double, ByVal UOM As String) As Double
        Try
            ' Each divisor is the size of one acre in that unit. 2 hectares / 0.404685 is about
            ' 4.94 acres, and 1 square mile / 0.0015625 is 640 acres. An unlisted unit returns the
            ' area unchanged.
            Select Case UOM
                Case "ACRES"
                Case "SQUARE METERS"
                    Area = Area / 4046.85642
                Case "HECTARES"
                    Area = Area / 0.404685
                Case "SQUARE MILES"
                    Area = Area / 0.0015625
                Case "SQUARE KILOMETERS"
                    Area = Area / 0.00404685642
            End Select
            Return Area
        Catch ex As Exception
        End Try
    End Function

    ' Format the Error Message
    Public Shared Function ErrorMessage(ByVal ex1 As Exception) As String

        Dim ErrString As String = ""
        Try
            ErrString = vbCrLf & _
              "==============================================" & vbCrLf & _
              "Message ---" & vbCrLf & _
              ex1.Message & vbCrLf & _
              "Source ---" & vbCrLf & _
              ex1.Source & vbCrLf & _
              "StackTrace ---" & vbCrLf & _
              ex1.StackTrace & vbCrLf & _
              "TargetSite ---" & vbCrLf & _
              ex1.TargetSite.ToString & vbCrLf & _
              "==============================================" & vbCrLf

            Return ErrString

        Catch ex As Exception
        End Try
        Return ErrString

    End Function

    Public Shared Function ShowLogfileMessage(ByVal ErrorLogged2File As Boolean, ByVal LogFileName As String)
        Try
            If ErrorLogged2File = True Then
                ' Opens the log file with the program associated with its extension.
                System.Diagnostics.Process.Start(LogFileName)
            End If
        Catch ex As Exception
        End Try
    End Function
#End Region
#Region "Abbreviation functions"

    Public Shared Function GetWindDirection(ByVal WindDirection As String) As String
        Try
            ' Covers the 16 compass-point abbreviations. Any other value returns Nothing.
            Select Case WindDirection
                Case "E"
                    Return "EAST"
                Case "W"
                    Return "WEST"
                Case "N"
                    Return "NORTH"
                Case "S"
                    Return "SOUTH"
                Case "ENE"
                    Return "EAST NORTH EAST"
                Case "ESE"
                    Return "EAST SOUTH EAST"
                Case "NE"
                    Return "NORTH EAST"
                Case "NNE"
                    Return "NORTH NORTH EAST"
                Case "NNW"
                    Return "NORTH NORTH WEST"
                Case "NW"
                    Return "NORTH WEST"
                Case "SE"
                    Return "SOUTH EAST"
                Case "SSE"
                    Return "SOUTH SOUTH EAST"
                Case "SSW"
                    Return "SOUTH SOUTH WEST"
                Case "SW"
                    Return "SOUTH WEST"
                Case "WNW"
                    Return "WEST NORTH WEST"
                Case "WSW"
                    Return "WEST SOUTH WEST"
            End Select

        Catch ex As Exception
        End Try
    End Function
#End Region

    Public Shared Sub VerifyTable(ByVal pTable As ITable, ByVal sTable As String, Optional ByVal bCheckRecordCount As Boolean = True)
        Try
            If pTable Is Nothing Then
                ErrMsg = "Failed to find " & sTable & " table"
                ApConfigBasic.ShowMsg(ErrMsg)
            End If
            If bCheckRecordCount Then
                ' RowCount(Nothing) counts every row. When pTable is Nothing this line throws and
                ' is swallowed, so only the first message is shown.
                If pTable.RowCount(Nothing) = 0 Then
                    ErrMsg = "Failed to find any record in " & sTable & " table"
                    ApConfigBasic.ShowMsg(ErrMsg)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' Returns the properly formatted and hyphenated Phone Number
    Public Shared Function FormatPhoneNumber(ByVal phoneNumber As String) As String
        Try
            ' Only a 10-character string is formatted, so "5551234567" becomes "(555) 123-4567".
            ' Any other length returns Nothing.
            If phoneNumber.Length = 10 Then
                Dim newPhoneNumber As String
                newPhoneNumber = "(" & phoneNumber.Substring(0, 3) & ") " & _
                phoneNumber.Substring(3, 3) & "-" & phoneNumber.Substring(6, 4)
                Return newPhoneNumber
            End If
        Catch exc As Exception
        End Try
    End Function

    ' This program opens a feature class or table in a geodatabase
    Public Shared Function OpenSDETable(ByVal pWorkspace As IWorkspace, ByVal TableName As String) As ITable
        Try
            If pWorkspace Is Nothing Then
                Return Nothing
            End If
            Dim pFWorksp As IFeatureWorkspace = pWorkspace
            Try
                'Iterate through all the datasets (objects owned by owner) to find the specified table
                Dim pEDS As IEnumDataset = pWorkspace.Datasets(esriDatasetType.esriDTAny)
                Dim pDS As IDataset = pEDS.Next
                Dim pTable As ITable
                While (pDS IsNot Nothing)
                    Dim strDSNameArray As String() = pDS.Name.Split(".")
                    Dim strLengthOfArray As Integer = strDSNameArray.Length
                    ' Only the part after the last "." is compared, ignoring case. "OWNER.PARCELS"
                    ' matches "parcels", and the first match wins.
                    If StrComp(UCase(TableName), UCase(strDSNameArray(strLengthOfArray - 1)), vbTextCompare) = 0 Then
                        ' If the matching dataset is not a table, this cast throws and the search
                        ' moves on to OpenFeatureClass.
                        pTable = pDS
                        ApConfigBasic.ShowMsg(TableName & " found while iterating through all tables in each dataset")
                        Return pTable
                    End If
                    pDS = pEDS.Next
                End While
            Catch ex As Exception
                ApConfigBasic.ShowMsg(TableName & " found while iterating through all tables in each dataset" & vbLf & ex.ToString)
            End Try
            'Iterate through all the feature class in each of the feature datasets to find the feature class
            Try
                ' OpenFeatureClass returns Nothing when no class matches, and that Nothing is
                ' returned from here.
                Dim pFeatCls As IFeatureClass = OpenFeatureClass(pWorkspace, TableName)
                If Not pFeatCls Is Nothing Then
                    ApConfigBasic.ShowMsg(TableName & " found while iterating through all feature classes in each feature dataset")
                Else
                    ApConfigBasic.ShowMsg(TableName & " not found using any methods!")
                End If
                Return pFeatCls
            Catch ex As Exception
            End Try
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("Failed to find object " & TableName & vbLf & pWorkspace.PathName & vbLf & ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Shared Function ReturnFeatureLayerByDatabaseName(ByVal map As IMap, ByVal sLayerDatabaseName As String) _
        As IFeatureLayer
        Try
            Dim i, j, iPath, iCount As Integer
            Dim pFeatureLayer As IFeatureLayer
            Dim pLayer As ILayer
            Dim pCompositeLayer As ICompositeLayer
            Dim pFeatureClass As IFeatureClass

            'Iterate through all the layers and group layers in the map
            For i = 0 To map.LayerCount - 1

                pLayer = map.Layer(i)
                ' Only one level of group nesting is searched. Layers in a group inside a group
                ' are not seen.
                If TypeOf pLayer Is IGroupLayer Then
                    ' Then check each layer in the Group Layer
                    pCompositeLayer = CType(CType(pLayer, IGroupLayer), ICompositeLayer)
                    For j = 0 To pCompositeLayer.Count - 1
                        If TypeOf pCompositeLayer.Layer(j) Is IFeatureLayer Then
                            pFeatureLayer = CType(pCompositeLayer.Layer(j), IFeatureLayer)
                            pFeatureClass = pFeatureLayer.FeatureClass
                            If Not pFeatureClass Is Nothing Then
                                'look for layer with specified feature Class
                                Dim sPathArray As String() = pFeatureClass.AliasName.Split(".")
                                iPath = sPathArray.GetLength(0) - 1
                                If StrComp(UCase(sPathArray(iPath)), UCase(sLayerDatabaseName), vbTextCompare) = 0 Then
                                    ReturnFeatureLayerByDatabaseName = pFeatureLayer
                                    iCount += 1
                                End If
                            End If
                        End If
                    Next
                End If
                ' Regular layers...
                If TypeOf pLayer Is IFeatureLayer Then
                    pFeatureLayer = CType(pLayer, IFeatureLayer)
                    pFeatureClass = pFeatureLayer.FeatureClass
                    If not pFeatureClass is nothing Then
                        Dim sPathArray As String() = pFeatureClass.AliasName.Split(".")
                        iPath = sPathArray.GetLength(0) - 1
                        If StrComp(UCase(sPathArray(iPath)), UCase(sLayerDatabaseName), vbTextCompare) = 0 Then
                            ReturnFeatureLayerByDatabaseName = pFeatureLayer
                            iCount += 1
                        End If
                    End If
                End If
            Next
            ' A match is only returned when it is unique. With two or more matches the result is
            ' Nothing, and otherwise the last match found is kept.
            If iCount > 1 Then
                ApConfigBasic.ShowMsg("More than one layer with same feature class name found in the map. Please remove the layer(s) and try again!", MsgBoxStyle.Information, _
                           "ReturnFeatureLayerByDatabaseName")
                ReturnFeatureLayerByDatabaseName = Nothing
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString)
            ReturnFeatureLayerByDatabaseName = Nothing
        End Try
    End Function

    ' This program opens a feature class or table in a geodatabase
    Public Shared Function OpenFeatureClass(ByVal workspace As IWorkspace, ByVal featureClassName As String) As _
        IFeatureClass
        ' This procedure reads a workspace and tries to open the specified table
        Try
            Dim pWorkspace As IFeatureWorkspace = workspace
            Dim featureClass As IFeatureClass
            Dim iFDArray As String() 'possible feature dataset reference
            Dim sFDName As String
            Dim iFDArrayLength As Integer

            ' Iterate through each dataset in the workspace
            Dim enumDataset As IEnumDataset = workspace.Datasets(esriDatasetType.esriDTFeatureDataset)
            enumDataset.Reset()
            Dim feaDataset As IDataset = enumDataset.Next
            Dim fcDataset As IDataset
            While Not feaDataset Is Nothing
                ' Iterate through each feature class in the dataset
                Dim enumFcDataset As IEnumDataset = feaDataset.Subsets
                enumFcDataset.Reset()
                fcDataset = enumFcDataset.Next
                While Not fcDataset Is Nothing
                    iFDArray = fcDataset.Name.Split(".")
                    iFDArrayLength = iFDArray.Length
                    'for some PGDB, fdArray(iLen - 1) is empty (instead of ""), so we need to write the below seperate msgbox
                    Try
                        sFDName = CType(iFDArray(iFDArrayLength - 1), String)
                        ApConfigBasic.ShowMsg(featureClassName & "  : " & sFDName)
                    Catch ex As Exception
                    End Try
                    ' If the feature class name equals the specified name, then set it to the 
                    If StrComp(UCase(featureClassName), UCase(iFDArray(iFDArrayLength - 1)), vbTextCompare) = 0 AndAlso TypeOf fcDataset Is IFeatureClass Then
                        featureClass = fcDataset
                        Return featureClass
                    End If
                    fcDataset = enumFcDataset.Next
                End While
                feaDataset = enumDataset.Next
            End While

            ' Iterate through any stand alone feature classes in the workspace
            enumDataset = workspace.Datasets(esriDatasetType.esriDTFeatureClass)
            enumDataset.Reset()
            feaDataset = enumDataset.Next
            While Not feaDataset Is Nothing
                iFDArray = feaDataset.Name.Split(".")
                iFDArrayLength = iFDArray.Length
                'for some PGDB, fdArray(iLen - 1) is empty, so we need to write the below seperate msgbox
                Try
                    sFDName = CType(iFDArray(iFDArrayLength - 1), String)
                    ApConfigBasic.ShowMsg(featureClassName & "  : " & sFDName)
                Catch ex As Exception
                End Try
                ' If the feature class name equals the specified name, then set it to the 
                If StrComp(UCase(featureClassName), UCase(iFDArray(iFDArrayLength - 1)), vbTextCompare) = 0 AndAlso TypeOf feaDataset Is IFeatureClass Then
                    featureClass = feaDataset
                    Return featureClass
                End If
                feaDataset = enumDataset.Next
            End While
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString)
            Return Nothing
        Finally
            ' Runs on every exit path, including the early Returns above.
            System.GC.WaitForPendingFinalizers()
        End Try
    End Function

    ' This Program Handles exporting the active view into a .BMP file, which later
    ' can be inserted into the word document.  This code was slightly modified from
    ' the CreateMap.vb code in the ESRI ArcGIS 9.X Developer's Guide
    Public Shared Function ExportActiveView(ByVal pMxDoc As IMxDocument, ByVal sExportFileName As String, _
       ByVal iOutputResolution As Integer, ByVal VisibleBounds As IEnvelope) As Boolean
        Try
            Dim iDeviceResolution As Integer = 96

            ' einen BMP Exporter erzeugen
            Dim pExporter As IExport = New ExportBMP
            ' Den Dateinamen setzen
            pExporter.ExportFileName = sExportFileName
            ' Resolution festlegen
            iOutputResolution = 96 'this is the value that retains scale and looks like what's on the screen
            pExporter.Resolution = iOutputResolution


            ' Die aktive Ansicht ermitteln
            Dim pActiveView As IActiveView
            pActiveView = pMxDoc.ActiveView
            ' Die gewünschte Bildausdehnung festlegen (ganzes Bild)
            Dim rect As tagRECT
            rect.left = 0
            rect.top = 0

            'set the export size to the export frame size times the ratio of the exporter resolution to the device resolution
            rect.right = CInt(pActiveView.ExportFrame.right * (iOutputResolution / iDeviceResolution))
            rect.bottom = CInt(pActiveView.ExportFrame.bottom * (iOutputResolution / iDeviceResolution))

            Dim pPixelBounds As IEnvelope
            pPixelBounds = New Envelope
            pPixelBounds.PutCoords(rect.left, rect.top, rect.right, rect.bottom)
            pExporter.PixelBounds = pPixelBounds

            ' Export aktivieren
            Dim iHdc As Long
            ' StartExporting must come before Output and FinishExporting after it. Output draws
            ' into the device context that StartExporting returns.
            iHdc = pExporter.StartExporting
            pActiveView.Output(CInt(iHdc), CInt(pExporter.Resolution), rect, VisibleBounds, Nothing)
            pExporter.FinishExporting()

            ' Cleanup runs only on success. Any exception returns False with no further steps.
            pExporter.Cleanup()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Converts the .bmp file into a .gif file that supports transparency.
    Public Shared Function MakeBackgroundTransparent(ByVal sExportFileName As String) As Boolean
        Try
            ' Original Code from the ESRI GIS Developer's Guide UserVBNet/MakeBackgroundTransparent
            Dim sourceBitmap As New Bitmap(sExportFileName)
            Dim bitMap1 As New Bitmap(sourceBitmap)
            ' The copy in bitMap1 is taken and the file-backed bitmap is disposed first, because
            ' GDI+ keeps the source file locked while it is open. Without this the delete and save
            ' below fail.
            sourceBitmap.Dispose()
            ' retrieve the color from the top-left pixel
            ' and set it as its transparent color
            Dim color1 As Color = bitMap1.GetPixel(1, 1)
            bitMap1.MakeTransparent(color1)
            ' save the file as a GIF under the same name (a BMP would lose the transparency)
            If File.Exists(sExportFileName) Then
                File.Delete(sExportFileName)
            End If
            bitMap1.Save(sExportFileName, System.Drawing.Imaging.ImageFormat.Gif)
        Catch ex As Exception
        End Try
    End Function

    ' Generates a new map in the ArcGIS session for exporting
    Public Shared Function AddNewMap(ByVal pMxDoc As IMxDocument, ByVal sMapName As String) As IMap
        Try
            Dim pMaps As IMaps
            pMaps = pMxDoc.Maps
            Dim pNewMap As IMap
            pNewMap = pMaps.Create
            pMaps.Add(pNewMap)
            pNewMap.Name = sMapName
            pMxDoc.UpdateContents()
            ' Add a MapFrame
            Dim pMapFrame As IMapFrame
            pMapFrame = New MapFrame()
            pMapFrame.Map = pNewMap
            ' If you plan to export it later, it’s handy to name it.
            Dim pElement As IElement = pMapFrame
            CType(pElement, IElementProperties).Name = sMapName
            ' Define the default geometry (app units)
            Dim pEnv As IEnvelope
            pEnv = New Envelope
            ' The frame is 5 x 5 page units at the page origin. It can be resized after it is
            ' added.
            pEnv.PutCoords(0, 0, 5, 5)
            pElement.Geometry = pEnv
            ' Add it to the PageLayout
            Dim pGraphicsCont As IGraphicsContainer = pMxDoc.PageLayout
            pGraphicsCont.AddElement(pMapFrame, 0)
            ' To activate a new empty data (map) view of the
            ' empty map to which we will add our table data
            pMxDoc.ActiveView = pNewMap
            Return pNewMap
        Catch ex As Exception
            MsgBox("AddNewMap: " & ex.ToString(), MsgBoxStyle.OkOnly, "Generate Report")
        End Try
    End Function

    ' This program is used to resize the image by the ratio of the passed in height and
    ' the preexisting height.  Whenever the original image is larger, then the resized
    ' image looks like it was originally sized that way, and doesn't leave any blank
    ' space.
    Public Shared Function ResizeImage(ByVal inputBitmapPath As String, ByVal dpiX As Integer, ByVal dpiY As Integer, _
                                ByVal newHeight As Single) As String
        Try
            Dim bmp As Bitmap = New Bitmap(inputBitmapPath)
            Dim pictureBoxHeightInches As Single = CSng(bmp.Height / dpiY)
            Dim pictureBoxWidthInches As Single = CSng(bmp.Width / dpiX)
            ' The ratio compares newHeight with the bitmap height in inches. For example, 960 px at
            ' dpiY 96 is 10 in, so newHeight 5 gives 0.5 and the output is 480 px high with the
            ' width also halved.
            Dim ratio As Single = CSng(newHeight / pictureBoxHeightInches)

            Dim bmp2 As Bitmap = New Bitmap(CInt(bmp.Width * ratio), CInt(bmp.Height * ratio))
            Dim g2 As Graphics = Graphics.FromImage(bmp2)
            ' Drawing one pixel past the target size makes the scaled image reach the last row and
            ' column.
            g2.DrawImage(bmp, 0, 0, bmp2.Width + 1, bmp2.Height + 1)

            Dim tempPath As String = GetUniqueTempFileName("bmp")
            bmp2.Save(tempPath)
            Return tempPath
        Catch ex As Exception
            ' Returns "" on any failure, so callers must test for an empty path.
            Return ""
        End Try
    End Function

    ' Obtain a unique temporary file name for to resize the image
    Public Shared Function GetUniqueTempFileName(ByVal fileExtension As String) As String

        Dim uniqueTempFileName As String
        Try
            ' GetTempFileName creates a zero-byte .tmp file. Only its base name is reused with the
            ' new extension (tmp1A2B.tmp gives tmp1A2B.bmp in the temp folder), and the .tmp file
            ' stays on disk.
            uniqueTempFileName = IO.Path.GetTempFileName()
            uniqueTempFileName = IO.Path.GetFileNameWithoutExtension(uniqueTempFileName)
            uniqueTempFileName = uniqueTempFileName & "." & fileExtension
            uniqueTempFileName = IO.Path.Combine(IO.Path.GetTempPath(), uniqueTempFileName)
            Return uniqueTempFileName
        Catch ex As Exception
            ' Callers get "" on failure, not Nothing.
            Return ""
        End Try
    End Function

#End Region 'Functions

End Class
