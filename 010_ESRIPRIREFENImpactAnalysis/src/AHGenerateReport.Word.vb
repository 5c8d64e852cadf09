Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApHydro.ApConfig
Imports word = Microsoft.Office.Interop.Word

' The piece of AHGenerateReport that writes a report with Word. It is called but was not in the
' tree: written from its callers (CreateReport here and in GenerateReport) and the report
' configuration they read (the report's Bookmarks fields, REPORTLAYER, MAPELEMENTSLAYER,
' FROMFIELD and the map image settings ccImageFormat and ccResolution).
Partial Public Class AHGenerateReport

    ''' <summary>
    ''' Writes the report of pfeature to RptName: a document from the Word template sTemplate (or
    ''' the report's Template parameter; a new document without one), with sTitle and, for each
    ''' bookmark field of the report, its value. Returns 0, or -1 with sWarningMsg naming the
    ''' bookmarks that could not be filled.
    ''' </summary>
    Public Function WriteReportWithWord(ByVal pfeature As IFeature, ByVal apLayers As ApLayers, ByVal sTitle As String, _
            ByVal sTemplate As String, ByVal RptName As String, ByRef sWarningMsg As String) As Integer
        If sTemplate = "" Then
            sTemplate = apProgMgr.GetFunctionParam(ConfigNodeName("ArcHydroTools.xml"), "GenerateReport", _
                "ApReports/ApReport[@TagName='" & m_activereportnode & "']/Template", "", "")
        End If
        Dim sMissing As String = WriteWordReport(pfeature, apLayers, m_paramApFields, sTitle, sTemplate, RptName, m_doc, ccImageFormat, ccResolution)
        If sMissing <> "" Then
            sWarningMsg = "No value for bookmark(s) " & sMissing & "."
            Return -1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Opens Word, fills the document and saves it as sFileName. Returns the names of the
    ''' bookmarks left empty, separated by ", ".
    ''' </summary>
    Friend Shared Function WriteWordReport(ByVal pfeature As IFeature, ByVal apLayers As ApLayers, ByVal cBookmarks As ApFields, _
            ByVal sTitle As String, ByVal sTemplate As String, ByVal sFileName As String, ByVal pMxDoc As IMxDocument, _
            ByVal sImageFormat As String, ByVal iResolution As Integer) As String
        Dim wordApp As word.Application = Nothing
        Dim doc As word.Document = Nothing
        Dim missing As New ArrayList
        Try
            wordApp = CreateObject("Word.Application")
            wordApp.Visible = False
            If sTemplate <> "" Then
                doc = wordApp.Documents.Add(sTemplate)
            Else
                doc = wordApp.Documents.Add()
            End If
            WriteAtBookmark(doc, "TITLE", "", sTitle)
            If Not cBookmarks Is Nothing Then
                For Each pBookmark As ApField In cBookmarks.Values
                    Dim pSource As ApLayer = Nothing
                    If Not pBookmark.ApLayers Is Nothing Then
                        For Each pSource In pBookmark.ApLayers.Values
                            Exit For
                        Next
                    End If
                    If Not pSource Is Nothing AndAlso Trim(UCase(pSource.TagName)) = "MAPELEMENTSLAYER" Then
                        ' The map as it shows now, exported to an image and put at the bookmark.
                        Dim sImage As String = ImpactUtilities.GetUniqueTempFileName(sImageFormat.TrimStart("."c))
                        If ImpactUtilities.ExportActiveView(pMxDoc, sImage, iResolution, Nothing) AndAlso IO.File.Exists(sImage) Then
                            GetBookmarkRange(doc, pBookmark.TagName, pBookmark.AliasName).InlineShapes.AddPicture(sImage)
                        Else
                            missing.Add(pBookmark.TagName)
                        End If
                    Else
                        Dim values As ArrayList = GetBookmarkValues(pBookmark, pSource, pfeature, apLayers)
                        If values.Count = 0 Then missing.Add(pBookmark.TagName)
                        WriteAtBookmark(doc, pBookmark.TagName, pBookmark.AliasName, ImpactUtilities.ArrayList2String(values))
                    End If
                Next
            End If
            doc.SaveAs(sFileName)
        Finally
            If Not doc Is Nothing Then doc.Close(False)
            If Not wordApp Is Nothing Then
                wordApp.Quit(False)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(wordApp)
            End If
        End Try
        Return ImpactUtilities.ArrayList2String(missing)
    End Function

    ''' <summary>The range of the bookmark; where the document has none, a new line at its end, headed by the label.</summary>
    Private Shared Function GetBookmarkRange(ByVal doc As word.Document, ByVal sName As String, ByVal sLabel As String) As word.Range
        If doc.Bookmarks.Exists(sName) Then Return doc.Bookmarks.Item(sName).Range
        Dim pContent As word.Range = doc.Content
        pContent.InsertAfter(IIf(sLabel = "", "", sLabel & ": "))
        Return doc.Range(pContent.End, pContent.End)
    End Function

    Private Shared Sub WriteAtBookmark(ByVal doc As word.Document, ByVal sName As String, ByVal sLabel As String, ByVal sText As String)
        If doc.Bookmarks.Exists(sName) Then
            doc.Bookmarks.Item(sName).Range.Text = sText
        Else
            doc.Content.InsertAfter(IIf(sLabel = "", "", sLabel & ": ") & sText & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' The values of a bookmark: the field of the first ApField of its source layer (a field that
    ''' is not FROMFIELD), read from the report feature when the source is REPORTLAYER or has no
    ''' source, else from the rows of the source layer related to the report feature through its
    ''' FROMFIELD chain (FROMFIELD's name is the key field of the source; its own layer and field
    ''' give the key values).
    ''' </summary>
    Private Shared Function GetBookmarkValues(ByVal pBookmark As ApField, ByVal pSource As ApLayer, ByVal pfeature As IFeature, ByVal apLayers As ApLayers) As ArrayList
        If pSource Is Nothing Then Return ValuesOf(pfeature, pBookmark.Name)
        Return GetLayerValues(pSource, ValueFieldName(pSource, pBookmark.Name), pfeature, apLayers)
    End Function

    Private Shared Function GetLayerValues(ByVal pSource As ApLayer, ByVal sField As String, ByVal pfeature As IFeature, ByVal apLayers As ApLayers) As ArrayList
        Dim values As New ArrayList
        If Trim(UCase(pSource.TagName)) = "REPORTLAYER" Then Return ValuesOf(pfeature, sField)
        Dim pKey As ApField = pSource.Fields.GetApFieldByTagName("FROMFIELD")
        Dim keys As ArrayList = Nothing
        If Not pKey Is Nothing AndAlso Not pKey.ApLayers Is Nothing Then
            For Each pParent As ApLayer In pKey.ApLayers.Values
                keys = GetLayerValues(pParent, ValueFieldName(pParent, pKey.Name), pfeature, apLayers)
                Exit For
            Next
        End If
        If keys Is Nothing Then Return values
        Dim pResolved As ApLayer = apLayers.GetApLayerByTagName(pSource.TagName)
        If pResolved Is Nothing Then pResolved = apLayers.GetApLayerByName(pSource.Name)
        If pResolved Is Nothing Then Return values
        Dim pTable As ITable = pResolved.pTable
        If pTable Is Nothing AndAlso TypeOf pResolved.pLayer Is IFeatureLayer Then pTable = CType(pResolved.pLayer, IFeatureLayer).FeatureClass
        If pTable Is Nothing Then Return values
        Dim iKey As Integer = pTable.Fields.FindField(pKey.Name)
        Dim iValue As Integer = pTable.Fields.FindField(sField)
        If iKey < 0 Or iValue < 0 Then Return values
        Dim pCursor As ICursor = pTable.Search(Nothing, False)
        Try
            Dim pRow As IRow = pCursor.NextRow
            While Not pRow Is Nothing
                If keys.Contains(CStr(ImpactUtilities.Object2String(pRow.Value(iKey)))) Then values.Add(ImpactUtilities.Object2String(pRow.Value(iValue)))
                pRow = pCursor.NextRow
            End While
        Finally
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        End Try
        Return values
    End Function

    Private Shared Function ValueFieldName(ByVal pLayer As ApLayer, ByVal sDefault As String) As String
        For Each pFld As ApField In pLayer.Fields.Values
            If UCase(pFld.TagName) <> "FROMFIELD" Then Return pFld.Name
        Next
        Return sDefault
    End Function

    Private Shared Function ValuesOf(ByVal pfeature As IFeature, ByVal sField As String) As ArrayList
        Dim values As New ArrayList
        Dim i As Integer = pfeature.Fields.FindField(sField)
        If i >= 0 Then values.Add(ImpactUtilities.Object2String(pfeature.Value(i)))
        Return values
    End Function
End Class
