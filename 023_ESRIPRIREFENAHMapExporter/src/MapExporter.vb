' Exports an ArcMap page layout to an image or document file after swapping in runtime values. The
' string ExportMap parses delimited layer, text, picture and extent strings into ApParams
' collections and an envelope, then hands them to the collection-based ExportMap. That overload
' opens the template with MapReader or uses a live IMxDocument, repoints matching layers, replaces
' picture and text elements, sets the extent and renders the layout through an IExport chosen by
' file extension. Both overloads report failure by returning an exception message in place of the
' output path, so callers must tell the two apart.
Imports System.Runtime.InteropServices
Imports System.IO

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Exposed to COM under the fixed GUIDs below, which are the identity that COM clients bind to.
''' </summary>
<ComClass(MapExporter.ClassId, MapExporter.InterfaceId, MapExporter.EventsId)> _
Public Class MapExporter

#Region "COM GUIDs"
    Public Const ClassId As String = "97f9e7ec-e506-41d6-afc5-7f51473e44d5"
    Public Const InterfaceId As String = "f0f99384-c7f0-46e2-94fb-c7a658c29323"
    Public Const EventsId As String = "5bee8afb-c25c-4aae-a730-803fdb8f1c5d"
#End Region

    ''' <summary>
    ''' The desktop window handle is passed to IActiveView.Activate for the layout and maps of a
    ''' template opened by MapReader.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetDesktopWindow")>
    Public Shared Function GetDesktopWindow() As IntPtr
    End Function

    Public Sub New()
        MyBase.New()
        ' Runs before any ArcObjects class is created by this instance; its Boolean result is not
        ' checked here.
        ApConfigMapExp.InitializeAO()
    End Sub

    ''' <summary>
    ''' String entry point. Layer items are KEY;VALUE[;DEFINITION[;SELECTION]], text items are
    ''' KEY;VALUE, picture items are KEY;PATH;XMIN;YMIN;XMAX;YMAX, and the extent is
    ''' XMIN;YMIN;XMAX;YMAX. Returns the output path, or the exception message if parsing or the
    ''' export throws. A Nothing sMapLayers throws and also returns a message.
    ''' </summary>
    Public Function ExportMap(ByVal MxtFile As String,
                              ByVal outputFile As String,
                              ByVal sMapLayers As String,
                              ByVal sMapTexts As String,
                              ByVal sMapPictures As String,
                              ByVal sMapExtent As String,
                              Optional ByVal ItemSep As String = "|",
                              Optional ByVal KVSep As String = ";",
                              Optional ByVal resolution As Integer = 60,
                              Optional ByVal ExtSpRef As ISpatialReference = Nothing,
                              Optional ByVal pMxDoc As IMxDocument = Nothing,
                              Optional ByVal dRendererLayers As Dictionary(Of String, ILayer) = Nothing,
                              Optional ByVal bUseSymbolLevels As Boolean = True) As String

        ' Stay Nothing for empty text or picture input, which the other overload treats as nothing
        ' to replace.
        Dim cMapLayers As ApParams = Nothing
        Dim cMapTexts As ApParams = Nothing
        Dim cMapPictures As ApParams = Nothing

        Try
            ' Parsing input string
            If ItemSep = "" Then
                ' An empty separator falls back to the default, because String.Split with an empty
                ' character array splits on whitespace.
                ItemSep = ApConfigMapExp.K_ItemSep
            End If
            If KVSep = "" Then
                KVSep = ApConfigMapExp.K_KVSep
            End If

            Dim paramPairs() As String
            Dim paramPair() As String

            ' Keys and paths are uppercased; definition expressions and where clauses keep their
            ' case. Split uses every character of the
            ' separator, so "|;" splits on either one.
            paramPairs = sMapLayers.Split(ItemSep.ToCharArray)

            cMapLayers = New ApParams

            For idx As Integer = 0 To paramPairs.Length - 1
                paramPair = paramPairs(idx).Split(KVSep.ToCharArray)
                ' Items with fewer than two fields, such as the empty item after a trailing
                ' separator, are skipped. Example: "roads;c:\data\r.shp;TYPE=1;ID>5" gives key
                ' ROADS, RuntimeValue C:\DATA\R.SHP, definition TYPE=1 and selection ID>5.
                If paramPair.Length >= 2 Then
                    Dim sKey, sValue, sAdditionalParams, sShowSelected As String
                    Dim cApParam As New ApParam
                    sKey = paramPair(0).ToUpper()
                    sValue = paramPair(1).ToUpper()

                    cApParam.Name = sKey
                    cApParam.TemplateValue = sKey
                    cApParam.RuntimeValue = sValue
                    ' Starts empty so the export skips selection when no fourth field is given.
                    cApParam.ShowSelected = ""

                    If paramPair.Length >= 3 Then
                        sAdditionalParams = paramPair(2)
                        cApParam.AdditionalParams = sAdditionalParams
                        ' A selection is kept only with exactly four fields; with five or more the
                        ' definition is still set but the selection stays empty.
                        If paramPair.Length = 4 Then
                            sShowSelected = paramPair(3)
                            cApParam.ShowSelected = sShowSelected
                        End If
                    End If
                    If dRendererLayers IsNot Nothing Then
                        Try
                            ' The lookup uses the uppercased key, so dictionary keys must match
                            ' that form; a missing key throws, which is swallowed and leaves
                            ' pLayer Nothing.
                            Dim pLayer As ILayer = dRendererLayers(cApParam.Name)
                            cApParam.pLayer = pLayer
                        Catch ex As Exception
                            ' not found.
                        End Try
                    End If
                    cMapLayers.Add(sKey, cApParam)
                End If
            Next

            ' A Nothing or empty string compares equal to "" in VB and skips this block; texts
            ' keep their case.
            If sMapTexts <> "" Then
                paramPairs = sMapTexts.Split(ItemSep.ToCharArray)
                cMapTexts = New ApParams()
                For idx As Integer = 0 To paramPairs.Length - 1
                    paramPair = paramPairs(idx).Split(KVSep.ToCharArray)
                    ' Exactly two fields are required, so a text value containing a separator
                    ' character is dropped entirely.
                    If paramPair.Length = 2 Then
                        Dim sKey, sValue As String
                        sKey = paramPair(0)
                        sValue = paramPair(1)
                        Dim cApParam As New ApParam
                        cApParam.Name = sKey
                        cApParam.TemplateValue = sKey
                        cApParam.RuntimeValue = sValue
                        cMapTexts.Add(sKey, cApParam)
                    End If
                Next
            End If

            If sMapPictures <> "" Then
                paramPairs = sMapPictures.Split(ItemSep.ToCharArray)
                cMapPictures = New ApParams()
                For idx As Integer = 0 To paramPairs.Length - 1
                    paramPair = paramPairs(idx).Split(KVSep.ToCharArray)
                    ' Exactly six fields are required; "LOGO;c:\img\logo.bmp;1;1;3;2" places the
                    ' picture in a layout envelope from (1,1) to (3,2).
                    If paramPair.Length = 6 Then
                        Dim sKey, sValue, sXmin, sYmin, sXMax, sYMax As String
                        sKey = paramPair(0)
                        sValue = paramPair(1)
                        sXmin = paramPair(2)
                        sYmin = paramPair(3)
                        sXMax = paramPair(4)
                        sYMax = paramPair(5)

                        Dim cApParam As New ApParam
                        cApParam.Name = sKey
                        cApParam.TemplateValue = sKey
                        cApParam.RuntimeValue = sValue
                        cApParam.XMin = sXmin
                        cApParam.YMin = sYmin
                        cApParam.XMax = sXMax
                        cApParam.YMax = sYMax
                        cMapPictures.Add(sKey, cApParam)
                    End If
                Next
            End If
            Dim pExt As IEnvelope = Nothing
            ' Only the key/value separator is used here: "100;200;300;400" gives XMin 100, YMin
            ' 200, XMax 300, YMax 400, parsed with the current culture.
            If Not sMapExtent Is Nothing AndAlso sMapExtent.Trim() <> "" Then
                paramPairs = sMapExtent.Split(KVSep.ToCharArray)
                Try
                    Dim dMapXMin As Double
                    Dim dMapYMin As Double
                    Dim dMapXMax As Double
                    Dim dMapYMax As Double

                    ' Any unparsable number leaves pExt Nothing, and fewer than four fields throw
                    ' into the inner Catch, so the template's own extent is kept.
                    If Not Double.TryParse(paramPairs(0), dMapXMin) Then
                        pExt = Nothing
                        Exit Try
                    End If
                    If Not Double.TryParse(paramPairs(1), dMapYMin) Then
                        pExt = Nothing
                        Exit Try
                    End If
                    If Not Double.TryParse(paramPairs(2), dMapXMax) Then
                        pExt = Nothing
                        Exit Try
                    End If
                    If Not Double.TryParse(paramPairs(3), dMapYMax) Then
                        pExt = Nothing
                        Exit Try
                    End If

                    pExt = New EnvelopeClass
                    pExt.XMin = dMapXMin
                    pExt.YMin = dMapYMin
                    pExt.XMax = dMapXMax
                    pExt.YMax = dMapYMax
                Catch ex As Exception
                    pExt = Nothing
                End Try
            End If

            ' Resolution defaults to 60 in this overload but 96 in the one it calls.
            ExportMap = ExportMap(MxtFile, outputFile, cMapLayers, cMapTexts, cMapPictures, pExt, resolution, ExtSpRef, pMxDoc, bUseSymbolLevels)
        Catch ex As Exception
            ' Parsing errors such as a Nothing sMapLayers come back as the message text.
            ExportMap = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Opens the template or uses pMxDoc, then repoints layers, replaces pictures and text, sets
    ''' the extent and exports. Exceptions in the body are not rethrown: the resolved output path
    ''' comes back when the file was written, the exception message when not.
    ''' </summary>
    Public Function ExportMap(ByVal MxtFile As String,
                              ByVal outputFile As String,
                              ByVal cMapLayers As ApParams,
                              ByVal cMapTexts As ApParams,
                              ByVal cMapPictures As ApParams,
                              Optional ByVal pExt As IEnvelope = Nothing,
                              Optional ByVal resolution As Integer = 96,
                              Optional ByVal ExtSpRef As ISpatialReference = Nothing,
                              Optional ByVal pMxDoc As IMxDocument = Nothing,
                              Optional ByVal bUseSymbolLevels As Boolean = True
                              ) As String

        Dim pMapReader As MapReader = Nothing
        Dim pExportor As IExport = Nothing

        Try

            ' Opens feature classes and raster datasets from the RuntimeValue strings.
            Dim pGPUtilities As IGPUtilities = New GPUtilitiesClass()

            Dim cApParam As ApParam
            Dim pLayout As IPageLayout
            Dim pMap As IMap
            Dim pLayer As ILayer = Nothing
            Dim mapLayerCount As Integer

            Dim pDs As IDataset = Nothing
            Dim pRasterDs As IRasterDataset = Nothing
            Dim pFeatureLayer As IFeatureLayer = Nothing

            ' Without a live document, the template file is opened here and closed in Finally;
            ' with one, the open document's layout and focus map are changed in place.
            If (pMxDoc Is Nothing) Then
                If Not System.IO.File.Exists(MxtFile) Then
                    ' File doesn’t exists !
                    Throw New Exception(String.Format("Cannot find the MxtFile. Full path is: {0}", MxtFile))
                End If
                pMapReader = New MapReader
                pMapReader.Open(MxtFile)
                Dim lDesktopWindow As Integer = GetDesktopWindow().ToInt32()
                ' The layout and every map are activated against the desktop window before their
                ' extents are set or the layout is output.
                DirectCast(pMapReader.PageLayout, IActiveView).Activate(lDesktopWindow)
                For idx As Integer = 0 To pMapReader.MapCount - 1
                    DirectCast(pMapReader.Map(idx), IActiveView).Activate(lDesktopWindow)
                Next
                pLayout = pMapReader.PageLayout
                ' Only the first map is edited; any other maps are activated but keep their
                ' layers.
                pMap = pMapReader.Map(0)
            Else
                pLayout = pMxDoc.PageLayout
                pMap = pMxDoc.FocusMap
            End If
            ' Set before layers are changed so the exported drawing follows it.
            pMap.UseSymbolLevels = bUseSymbolLevels

            mapLayerCount = pMap.LayerCount

            If mapLayerCount > 0 Then
                For idx As Integer = 0 To mapLayerCount - 1
                    ' Any error for one layer is swallowed here, so the remaining layers are still
                    ' processed.
                    Try
                        pLayer = pMap.Layer(idx)

                        If cMapLayers IsNot Nothing Then ' replace data source if required
                            cApParam = cMapLayers.GetApParamByTemplateValue(pLayer.Name)
                            ' Fallback when the layer name differs from the key, for example a
                            ' layer whose feature class alias equals the key.
                            If cApParam Is Nothing AndAlso TypeOf pLayer Is IFeatureLayer Then
                                pFeatureLayer = pLayer
                                cApParam = cMapLayers.GetApParamByTemplateValue(pFeatureLayer.FeatureClass.AliasName)
                            End If

                            If Not cApParam Is Nothing Then

                                Try
                                    pDs = Nothing
                                    pFeatureLayer = Nothing
                                    If TypeOf pLayer Is IFeatureLayer Then

                                        ' When the caller supplied a layer, its feature class and
                                        ' renderer go into the template layer, so the template's
                                        ' layer keeps its place in the map but draws the caller's
                                        ' data and symbology.
                                        If cApParam.pLayer IsNot Nothing Then

                                            Dim clonedFeatureLayer As IFeatureLayer = DirectCast(cApParam.pLayer, IFeatureLayer)

                                            Dim pFc As IFeatureClass = clonedFeatureLayer.FeatureClass
                                            pDs = pFc

                                            Dim pGfl As IGeoFeatureLayer = DirectCast(clonedFeatureLayer, IGeoFeatureLayer)
                                            Dim pGFlOriginal As IGeoFeatureLayer = DirectCast(pLayer, IGeoFeatureLayer)
                                            pFeatureLayer = pLayer
                                            pFeatureLayer.FeatureClass = pFc
                                            pGFlOriginal.Renderer = pGfl.Renderer
                                            DirectCast(pMap, IActiveView).Refresh()
                                        Else
                                            Try
                                                ' A failure to open here shows a message box and
                                                ' leaves pFeatureLayer Nothing, so the definition
                                                ' and selection steps below are skipped.
                                                pDs = pGPUtilities.OpenFeatureClassFromString(cApParam.RuntimeValue)
                                                pFeatureLayer = pLayer
                                                pFeatureLayer.FeatureClass = pDs
                                            Catch
                                                MsgBox("Cannot open feature class from string " & cApParam.RuntimeValue)
                                            End Try
                                        End If
                                        If Not pFeatureLayer Is Nothing Then
                                            ' A Nothing AdditionalParams compares equal to "" and
                                            ' is skipped.
                                            If Not cApParam.AdditionalParams = "" Then
                                                DirectCast(pFeatureLayer, IFeatureLayerDefinition).DefinitionExpression = cApParam.AdditionalParams
                                            End If
                                            If Not cApParam.ShowSelected = "" Then
                                                Dim pQueryFilter As QueryFilter = New QueryFilter
                                                pQueryFilter.WhereClause = cApParam.ShowSelected
                                                Dim pFeatureSelection As IFeatureSelection = pFeatureLayer
                                                ' Replaces any existing selection with the features
                                                ' matching the where clause; SelectionChanged
                                                ' notifies listeners of the new selection.
                                                pFeatureSelection.SelectFeatures(pQueryFilter, esriSelectionResultEnum.esriSelectionResultNew, False)
                                                pFeatureSelection.SelectionChanged()
                                            End If

                                            DirectCast(pMap, IActiveView).Refresh()
                                        End If

                                    ElseIf TypeOf pLayer Is IRasterLayer Then
                                        ' Raster layers are rebuilt from the dataset named by
                                        ' RuntimeValue; errors land in the Catch below and show a
                                        ' message box.
                                        pRasterDs = pGPUtilities.OpenRasterDatasetFromString(cApParam.RuntimeValue)
                                        Dim pRasterLayer As IRasterLayer = pLayer
                                        pRasterLayer.CreateFromRaster(pRasterDs.CreateDefaultRaster())
                                    End If
                                Catch ex As Exception
                                    MsgBox("Error: " & ex.ToString)
                                End Try
                            End If
                        End If
                    Catch
                    End Try
                Next
            End If

            Dim pGraphicContainer As IGraphicsContainer
            pGraphicContainer = pLayout
            pGraphicContainer.Reset()
            Dim pElement As IElement = pGraphicContainer.Next

            If Not cMapPictures Is Nothing AndAlso cMapPictures.Count > 0 Then
                ' For each picture key, the first layout element whose name matches, ignoring case
                ' and surrounding spaces, is deleted. A new picture is then added under the same
                ' name, so repeated exports replace pictures rather than stack them.
                For Each sCName As String In cMapPictures.Keys
                    ' The container is reset for every key so each search starts at the first
                    ' element.
                    pGraphicContainer = pLayout
                    pGraphicContainer.Reset()
                    pElement = pGraphicContainer.Next
                    While Not pElement Is Nothing

                        Dim sName As String = DirectCast(pElement, IElementProperties).Name
                        If Trim(UCase(sName)) = Trim(UCase(sCName)) Then
                            pGraphicContainer.DeleteElement(pElement)
                            Exit While
                        End If
                        pElement = pGraphicContainer.Next
                    End While
                    pElement = Nothing


                    cApParam = cMapPictures(sCName)
                    If Not (cApParam Is Nothing) Then
                        Dim sPath = cApParam.RuntimeValue
                        If sPath <> "" Then
                            ' An empty path only removes the old element and adds nothing.
                            pElement = GetJpeg(sPath)
                            If Not pElement Is Nothing Then
                                DirectCast(pElement, IElementProperties).Name = sCName
                                Dim pEnv As IEnvelope
                                pEnv = New EnvelopeClass
                                ' The string coordinates are converted implicitly; a non-numeric
                                ' value throws, and the export returns that message.
                                pEnv.PutCoords(cApParam.XMin, cApParam.YMin, cApParam.XMax, cApParam.YMax)
                                pElement.Geometry = pEnv
                                ' Index 0 is the zorder argument of AddElement.
                                pGraphicContainer.AddElement(pElement, 0)
                            End If
                        End If
                    End If
                Next


                ' pElement holds the new picture when the last key produced one, else Nothing.
                ' That element is sent behind the other layout graphics.
                If Not pElement Is Nothing Then
                    Dim pGraphicsContainerSelect As IGraphicsContainerSelect
                    pGraphicsContainerSelect = pGraphicContainer
                    pGraphicsContainerSelect.SelectElement(pElement)
                    Dim pElementEnum As IEnumElement
                    pElementEnum = pGraphicsContainerSelect.SelectedElements
                    pGraphicContainer.SendToBack(pElementEnum)
                End If
            End If

            ' Restarts the walk for text replacement over every layout element.
            pGraphicContainer.Reset()
            pElement = pGraphicContainer.Next

            If Not cMapTexts Is Nothing AndAlso cMapTexts.Count > 0 Then
                Dim pTextElement As ITextElement = Nothing
                Dim sOriginal As String
                Dim sName As String
                While Not pElement Is Nothing
                    Try
                        If TypeOf pElement Is ITextElement Then
                            pTextElement = pElement
                            sOriginal = pTextElement.Text
                            ' Matches first by the element's current text, so a text element
                            ' reading TITLE is matched by key TITLE, and then falls back to the
                            ' element name; an error on one element is swallowed and the walk
                            ' continues.
                            cApParam = cMapTexts.GetApParamByTemplateValue(sOriginal)
                            If cApParam Is Nothing Then
                                sName = DirectCast(pElement, IElementProperties).Name
                                cApParam = cMapTexts.GetApParamByTemplateValue(sName)
                            End If
                            If Not (cApParam Is Nothing) Then
                                pTextElement.Text = cApParam.RuntimeValue
                            End If
                        End If
                    Catch
                    End Try
                    pElement = pGraphicContainer.Next
                End While
            End If


            ' Only a successfully parsed envelope changes the first map's extent; otherwise the
            ' template's saved extent is kept.
            If Not pExt Is Nothing Then
                Dim pActiveView As IActiveView = DirectCast(pMap, IActiveView)
                pActiveView.Extent = pExt
                pActiveView.Refresh()
            End If

            ' Output
            If resolution < 0 Then resolution = 96
            ' The test looks for a colon or for two consecutive backslash characters; a name with
            ' neither, such as "map.png", is placed in the temp folder, and that resolved path is
            ' what gets returned.
            If outputFile.IndexOf(":") < 0 And outputFile.IndexOf("\\") < 0 Then
                outputFile = System.IO.Path.GetTempPath() & outputFile
            End If

            ' An unrecognized extension throws here, so nothing is written and its message is
            ' returned.
            pExportor = getExporter(outputFile, resolution)

            ' Build the pixel frame the exporter renders into.
            Dim pExportFrame As tagRECT
            Dim pPixelBounds As IEnvelope
            Dim hdc As Integer
            pExportFrame.left = 0
            pExportFrame.top = 0
            ' The layout frame is treated as 96-dpi pixels and scaled to the exporter's
            ' resolution: a 1100-pixel width at 300 dpi gives 1100 × 300 / 96 = 3437.5, which
            ' Convert.ToInt32 rounds to the even 3438.
            pExportFrame.right = Convert.ToInt32(DirectCast(pLayout, IActiveView).ExportFrame.right * (pExportor.Resolution / 96))
            pExportFrame.bottom = Convert.ToInt32(DirectCast(pLayout, IActiveView).ExportFrame.bottom * (pExportor.Resolution / 96))

            pPixelBounds = TryCast(New EnvelopeClass(), IEnvelope)
            pPixelBounds.PutCoords(CType(pExportFrame.left, Double), CType(pExportFrame.top, Double), CType(pExportFrame.right, Double), CType(pExportFrame.bottom, Double))

            ' PixelBounds must be set before StartExporting, which returns the device context the
            ' layout draws into.
            pExportor.PixelBounds = pPixelBounds
            hdc = pExportor.StartExporting

            ' Draws the whole layout into the exporter's device context at the exporter's
            ' resolution.
            DirectCast(pLayout, IActiveView).Output(hdc, Convert.ToInt32(pExportor.Resolution), pExportFrame, Nothing, Nothing)


            ' Finally repeats these calls, with errors from FinishExporting ignored, so the
            ' exporter is finished and released even when an earlier step threw.
            pExportor.FinishExporting()
            pExportor.Cleanup()

        Catch ex As Exception
            ' Finally still runs before this message is returned.
            Return ex.Message
        Finally
            If Not pExportor Is Nothing Then
                Try
                    pExportor.FinishExporting()
                Catch
                Finally
                    pExportor.Cleanup()
                    ' Drops the COM references at once instead of waiting for finalization;
                    ' GC.Collect below reclaims any remaining wrappers.
                    Marshal.ReleaseComObject(pExportor)
                    pExportor = Nothing
                End Try
            End If
            ' Closes only a template that this method opened; a caller's document stays open.
            If Not pMapReader Is Nothing Then
                pMapReader.Close()
                Marshal.ReleaseComObject(pMapReader)
                pMapReader = Nothing
            End If
            GC.Collect()
        End Try

        ' Reached only when nothing threw, so the caller gets the resolved output path.
        Return outputFile
    End Function

    ''' <summary>
    ''' Chooses the exporter by lower-cased extension, so "OUT.PNG" gives ExportPNG. Extensions such
    ''' as ".tiff" or ".jpeg", or a name with no extension, throw, and the export returns that
    ''' message before anything is written.
    ''' </summary>
    Private Function getExporter(ByVal outputFile As String, ByVal resolution As Integer) As IExport
        Dim cExportor As IExport = Nothing
        Dim sExt As String = System.IO.Path.GetExtension(outputFile)
        sExt = sExt.ToLower
        Select Case sExt
            Case ".jpg"
                cExportor = New ExportJPEG()
            Case ".pdf"
                cExportor = New ExportPDF()
            Case ".svg"
                cExportor = New ExportSVG()
            Case ".png"
                cExportor = New ExportPNG()
            Case ".ps"
                cExportor = New ExportPS()
            Case ".tif"
                cExportor = New ExportTIFF()
            Case ".bmp"
                cExportor = New ExportBMP()
            Case ".gif"
                cExportor = New ExportGIF()
            Case ".ai"
                cExportor = New ExportAI()
            Case Else
                Throw New Exception("format not recognized")
        End Select

        ' The exporter gets the same file name and resolution that ExportMap uses for its pixel
        ' frame.
        cExportor.ExportFileName = outputFile
        cExportor.Resolution = resolution
        getExporter = cExportor
    End Function

    ''' <summary>
    ''' Loads the file at sPath as an OLE picture through BasicRasterPicture and wraps it in a
    ''' BmpPictureElement with no name or geometry; the caller sets both. Loading errors are not
    ''' caught here.
    ''' </summary>
    Public Function GetJpeg(ByVal sPath As String) As IElement
        Dim pRasterPic As IRasterPicture
        pRasterPic = New BasicRasterPicture
        Dim pFrmBmp As IOlePictureElement
        pFrmBmp = New BmpPictureElement
        pFrmBmp.ImportPicture(pRasterPic.LoadPicture(sPath))
        Return pFrmBmp
    End Function
End Class
