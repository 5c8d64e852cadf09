' Shared helpers on ApConfig that move data between ArcGIS tables, feature classes, coded and
' range domains, selection sets, XML and a WinForms tree view. CopyTable2FC builds a name-matched
' field map once, then walks a cursor and creates one feature per source row, reporting progress
' through apProgMgr. The string overload of addNode2TreeView splits its comma lists and hands them
' to the array overload, which recurses down the XML children. The domain helpers translate
' between codes and descriptions in both directions, and the serializer pair writes and reads
' ArcObjects XML. CreateIDTable asks the user for a workspace and passes it to the CreateIDTable
' overload that takes one.
Imports System.IO
Imports System.Xml.Serialization

Imports System.Xml

Imports ESRI.ArcGIS.Framework

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile


Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Catalog

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork

Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Returns the source row count, not the number of features stored, or -1 after an unexpected
    ''' error. htParams is ByVal, so a Hashtable created here when the caller passed Nothing never
    ''' reaches the caller.
    ''' </summary>
    Public Shared Function CopyTable2FC(ByVal pFC As IFeatureClass, _
       ByVal pTable As ITable, _
       ByVal bDeleteExistingRecords As Boolean, _
       ByVal ShapeXFld As String, _
       ByVal ShapeYFld As String, _
       ByVal htParams As Hashtable) As Integer
        Dim pCursor As ICursor = Nothing
        Dim ndx As Long
        Dim htFieldIndex As New Hashtable
        Dim i As Integer
        Dim ival As Integer
        Dim itmp As Integer
        Dim ishapex As Integer
        Dim ishapey As Integer
        Dim pFeature As IFeature
        Dim pFromField As IField
        Dim pToField As IField
        Dim pFromFields As IFields
        Dim pToFields As IFields
        Dim pPoint As IPoint
        Dim pRow As IRow
        Dim pTableDel As ITable
        Dim dShapeX As Double
        Dim dShapeY As Double
        Dim nFields As Integer
        Dim nRows As Integer
        Try
            If htParams Is Nothing Then htParams = New Hashtable()
            ' DeleteSearchedRows with no filter removes every feature in pFC before any copying
            ' starts, so a later failure leaves the class emptied.
            If bDeleteExistingRecords Then 'delete existing rec
                pTableDel = CType(pFC, ITable)
                pTableDel.DeleteSearchedRows(Nothing)
            End If

            ' FindField gives -1 for a missing name, and a point shape is only built when both
            ' indexes are found, so a blank or wrong coordinate field name just turns geometry
            ' off.
            ishapex = pTable.Fields.FindField(ShapeXFld)
            ishapey = pTable.Fields.FindField(ShapeYFld)
            pFromFields = pTable.Fields
            pToFields = pFC.Fields
            nFields = pTable.Fields.FieldCount
            ' Maps source field name to target index once for the whole copy. Example: source
            ' field NAME found at target index 5 gives htFieldIndex("NAME") = 5, which is looked
            ' up again for every row.
            For i = 0 To nFields - 1
                pFromField = pFromFields.Field(i)
                ival = pToFields.FindField(pFromField.Name)
                If ival >= 0 Then
                    pToField = pToFields.Field(ival)
                    ' OID and geometry targets are left out because the geodatabase assigns the
                    ' OID and the shape is set separately from the coordinate fields.
                    If pToField.Type <> esriFieldType.esriFieldTypeOID And pToField.Type <> esriFieldType.esriFieldTypeGeometry Then
                        ' Keyed by the source field name, as it is looked up below.
                        htFieldIndex.Add(pFromField.Name, ival)
                    End If
                End If
            Next



            ' Counted before the cursor opens; it only feeds the progress text and the return
            ' value.
            nRows = pTable.RowCount(Nothing)
            ndx = 0
            ' A non-recycling cursor (False) hands back a separate row object on each NextRow
            ' call.
            pCursor = pTable.Search(Nothing, False)
            pRow = pCursor.NextRow()
            itmp = 0
            Do Until pRow Is Nothing
                ' Lets the UI repaint and handle other events during a long copy, so other
                ' handlers can run between rows.
                System.Windows.Forms.Application.DoEvents()
                ndx += 1
                pFeature = pFC.CreateFeature
                For i = 0 To nFields - 1
                    pFromField = pTable.Fields.Field(i)
                    If htFieldIndex.ContainsKey(pFromField.Name) Then
                        ' A value the target field rejects is dropped for that field only; the
                        ' feature is still stored with its other values.
                        Try
                            pFeature.Value(CType(htFieldIndex(pFromField.Name), Integer)) = pRow.Value(i)
                        Catch ex As Exception
                        End Try
                    End If
                Next
                If ishapex >= 0 And ishapey >= 0 Then
                    Try
                        ' A null or non-numeric coordinate makes the conversion throw, so that
                        ' feature is stored without a shape and itmp is not increased. Example: X
                        ' = 12.5 with Y null gives no point.
                        dShapeX = CType(pRow.Value(ishapex), Double)
                        dShapeY = CType(pRow.Value(ishapey), Double)
                        pPoint = New ESRI.ArcGIS.Geometry.PointClass
                        pPoint.X = dShapeX
                        pPoint.Y = dShapeY
                        pFeature.Shape = pPoint
                        itmp += 1
                    Catch ex As Exception
                        pPoint = Nothing
                    End Try
                End If
                ' s is not a local of this method, so the last message stays set after the loop.
                ' Example: "Processing 3 of 10 recs, 2 shapes added."
                s = "Processing " & ndx & " of " & nRows & " recs, " & itmp & " shapes added."
                If Not apProgMgr Is Nothing Then
                    apProgMgr.SetMsg(s)
                End If
                Try
                    ' A failed Store is only reported; the loop goes on, and that row still counts
                    ' in ndx.
                    pFeature.Store()
                Catch ex As Exception
                    If Not apProgMgr Is Nothing Then
                        s = "Processing " & ndx & " of " & nRows & " recs. err:" & ex.ToString
                        apProgMgr.SetMsg(s)
                    End If
                End Try
                pRow = pCursor.NextRow()
            Loop

            ' With an empty source table the loop never runs, so whatever s already held is what
            ' gets stored.
            HashtableAddValue(htParams, "RETURNMSG", s, False)
            Return nRows
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return -1
        Finally
            ' Runs on success and on failure so the COM cursor is always released.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the text after the last dot. Example: "db.owner.Parcels" gives InStrRev = 9, Len =
    ''' 16, Right(…, 7) = "Parcels"; a name with no dot comes back unchanged.
    ''' </summary>
    Public Shared Function GetLayerBaseName(ByVal sName As String) As String
        Dim sPos As String = InStrRev(sName, ".")
        If sPos > 0 Then
            sName = Right(sName, Len(sName) - sPos)
        End If
        Return sName
    End Function

    ''' <summary>
    ''' Empty strings become Nothing arrays. Skip names are not trimmed later, so "A, B" skips only
    ''' "A", while exclude entries are trimmed in the array overload.
    ''' </summary>
    Public Shared Sub addNode2TreeView(ByRef oTreeView As System.Windows.Forms.TreeView, _
             ByRef oElem As XmlNode, _
             ByRef oTreeNode As System.Windows.Forms.TreeNode, _
             ByVal sExclude As String, _
             Optional ByVal DisplayField As String = "TagName", _
             Optional ByVal sSkipNodeNames As String = "")

        Dim areExclude() As String
        Dim arSkipNodes() As String
        areExclude = Nothing
        arSkipNodes = Nothing
        If sExclude <> "" Then
            areExclude = sExclude.Split(",")
        End If
        If sSkipNodeNames <> "" Then
            arSkipNodes = sSkipNodeNames.Split(",")
        End If
        addNode2TreeView(oTreeView, oElem, oTreeNode, areExclude, DisplayField, arSkipNodes)

    End Sub
    ''' <summary>
    ''' With no parent node, it adds a root node to the tree view; otherwise it adds a child under
    ''' oTreeNode. Elements named in the skip list get no node of their own, and their children
    ''' attach to the parent instead. Each node's Tag holds its XmlNode.
    ''' </summary>
    Public Shared Sub addNode2TreeView(ByRef oTreeView As System.Windows.Forms.TreeView, _
       ByRef oElem As XmlNode, _
       Optional ByRef oTreeNode As System.Windows.Forms.TreeNode = Nothing, _
       Optional ByVal arExclude() As String = Nothing, _
       Optional ByVal DisplayField As String = "TagName", _
       Optional ByVal arSkipNodeNames() As String = Nothing)

        Dim sNO As String
        Dim  sName As String = ""
        Dim sTagName As String = ""
        Dim sXmlName As String

        Dim bChildFound As Boolean = False
        Dim bSkipNode As Boolean = False
        Dim i As Long

        Dim pChildNode As System.Windows.Forms.TreeNode
        Dim oChildNodes As XmlNodeList
        Dim pAttr As XmlAttribute
        Dim pAttributes As XmlAttributeCollection
        ' The skip list is not checked for the root element; the root label set here is
        ' overwritten further down.
        If oTreeNode Is Nothing Then
            If DisplayField = "" Then
                sXmlName = oElem.Name
            Else
                ' Needs apProgMgr to be set whenever DisplayField is not empty; the element name
                ' is the fallback when the attribute is empty.
                sXmlName = apProgMgr.XMLMgr.GetAttributeValue(oElem, DisplayField, Nothing)
                If sXmlName = "" Then
                    sXmlName = oElem.Name
                End If
            End If
            pChildNode = oTreeView.Nodes.Add(sXmlName)
        Else
            If Not (arSkipNodeNames Is Nothing) AndAlso arSkipNodeNames.Length > 0 Then
                For Each sNO In arSkipNodeNames
                    If oElem.Name = sNO Then
                        bSkipNode = True
                        Exit For
                    End If
                Next
            End If
            If Not bSkipNode Then
                ' The parent's text is only a placeholder until the real label is assigned below.
                pChildNode = oTreeNode.Nodes.Add(oTreeNode.Text)
            Else
                pChildNode = oTreeNode
            End If
        End If
        If Not oElem Is Nothing Then
            If Not bSkipNode Then
                pAttributes = oElem.Attributes
                If Not (pAttributes Is Nothing) AndAlso pAttributes.Count > 0 Then
                    sName = ""
                    sTagName = ""
                    ' Stops scanning once both the TagName value and the FN_HUCFIELD value have
                    ' been found.
                    For Each pAttr In pAttributes
                        If pAttr.Name = "TagName" Then
                            sTagName = pAttr.Value
                        ElseIf pAttr.Name = FN_HUCFIELD Then
                            sName = pAttr.Value
                        End If
                        If sTagName <> "" And sName <> "" Then
                            Exit For
                        End If
                    Next
                End If
                ' Label examples for element Layer: TagName "roads" and hucfield "12" gives "Layer
                ' (roads,12)"; no TagName with hucfield "12" gives "Layer(12)"; a hucfield equal
                ' to TagName gives "Layer (roads)".
                If DisplayField = "" Then
                    If sTagName = "" Then
                        sName = oElem.Name & IIf(sName = "" Or sName = sTagName, "", "(" & sName & ")")
                    Else
                        sName = oElem.Name & " (" & sTagName & IIf(sName = "" Or sName = sTagName, ")", "," & sName & ")")
                    End If

                Else
                    sXmlName = apProgMgr.XMLMgr.GetAttributeValue(oElem, DisplayField, Nothing)
                    If sXmlName = "" Then
                        sXmlName = oElem.Name
                    End If
                    ' With DisplayField set, the parentheses are always added, so an element with
                    ' neither attribute shows as "Name ()".
                    sName = sXmlName & " (" & sTagName & IIf(sName = "" Or sName = sTagName, ")", "," & sName & ")")
                End If
            End If


            If Not (pChildNode Is Nothing) Then
                If Not bSkipNode Then
                    pChildNode.Text = sName
                    pChildNode.Tag = oElem
                End If
                ' A skipped element still has its children walked, using the parent node as their
                ' parent. ChildNodes also holds text nodes, named "#text", which get their own
                ' entries unless excluded.
                oChildNodes = oElem.ChildNodes
                For i = 0 To oChildNodes.Count - 1
                    bChildFound = True
                    If Not arExclude Is Nothing Then

                        For j As Integer = 0 To arExclude.Length - 1
                            ' sName is reused here as the exclusion pattern, after the label has
                            ' already been assigned. A trailing * means a case-sensitive prefix
                            ' match: "Temp*" excludes "Temp" and "TempA". Any other entry must
                            ' match the name exactly.
                            sName = Trim(arExclude(j))
                            If sName.EndsWith("*") Then
                                If oChildNodes.Item(i).Name.StartsWith(sName.Substring(0, sName.Length - 1)) Then
                                    bChildFound = False
                                    Exit For
                                End If
                            Else
                                If oChildNodes.Item(i).Name = sName Then
                                    bChildFound = False
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    If bChildFound Then
                        addNode2TreeView(oTreeView, oChildNodes.Item(i), pChildNode, arExclude, DisplayField, arSkipNodeNames)
                    End If
                Next
            End If
        End If


    End Sub

    ''' <summary>
    ''' nTry is held to 1–10 (zero or less becomes 2) and the sleep to 1–5000 ms (zero or less
    ''' becomes 500). It returns True on the first stopEditor success. It also sleeps after the last
    ''' failed try, so 3 tries at 500 ms can wait 1.5 s.
    ''' </summary>
    Public Shared Function tryToStopEditor(ByRef pWorkspace As IWorkspace, _
            ByVal bSave As Boolean, _
            ByVal sMsg As String, _
            Optional ByVal nTry As Integer = 2, _
            Optional ByVal nSleepIntervel As Integer = 500) As Boolean
        ' Returns False when every try fails or an exception is thrown.
        tryToStopEditor = True
        Try
            If nTry <= 0 Then nTry = 2
            If nTry > 10 Then nTry = 10
            If nSleepIntervel <= 0 Then nSleepIntervel = 500
            If nSleepIntervel > 5000 Then nSleepIntervel = 5000
            For i As Integer = 1 To nTry
                If stopEditor(pWorkspace, bSave, IIf(bSave, "Editing Saved.", "Editing Aborted.")) Then
                    Exit Function
                End If
                System.Threading.Thread.Sleep(nSleepIntervel)
            Next
            tryToStopEditor = False
        Catch ex As Exception
            tryToStopEditor = False
        End Try


    End Function
    ''' <summary>
    ''' Creates a selection set from pFC when none is given, then adds each OID parsed with CInt.
    ''' Any exception ends the adding quietly: ["4","7","x","9"] adds 4 and 7 and returns the set.
    ''' If Select itself fails, Nothing is returned.
    ''' </summary>
    Public Shared Function UpdateSelectionSet(ByVal pFC As IFeatureClass, _
                        ByVal aOIDs() As String, _
                        ByVal pSelectionSet As ISelectionSet, _
                        Optional ByVal pQF As IQueryFilter = Nothing, _
                        Optional ByVal SelType As esriSelectionType = esriSelectionType.esriSelectionTypeHybrid, _
                        Optional ByVal SelOption As esriSelectionOption = esriSelectionOption.esriSelectionOptionEmpty) As ISelectionSet
        Dim sOID As String
        Dim pDS As IDataset
        Try
            If pSelectionSet Is Nothing Then
                ' The feature class is cast to IDataset only to get the workspace that Select
                ' needs.
                pDS = pFC
                pSelectionSet = pFC.Select(pQF, SelType, SelOption, pDS.Workspace)
            End If
            For Each sOID In aOIDs
                pSelectionSet.Add(CInt(sOID))
            Next
        Catch ex As Exception
        End Try
        Return pSelectionSet
    End Function
    ''' <summary>
    ''' Same as the string version, with no parsing; a Nothing array is swallowed and the set is
    ''' returned unchanged.
    ''' </summary>
    Public Shared Function UpdateSelectionSet(ByVal pFC As IFeatureClass, _
    ByVal aOIDs() As Integer, _
    ByVal pSelectionSet As ISelectionSet, _
    Optional ByVal pQF As IQueryFilter = Nothing, _
    Optional ByVal SelType As esriSelectionType = esriSelectionType.esriSelectionTypeHybrid, _
    Optional ByVal SelOption As esriSelectionOption = esriSelectionOption.esriSelectionOptionEmpty) As ISelectionSet
        Dim sOID As Integer
        Dim pDS As IDataset
        Try
            If pSelectionSet Is Nothing Then
                pDS = pFC
                pSelectionSet = pFC.Select(pQF, SelType, SelOption, pDS.Workspace)
            End If
            For Each sOID In aOIDs
                pSelectionSet.Add(sOID)
            Next
        Catch ex As Exception
        End Try
        Return pSelectionSet
    End Function
    ''' <summary>
    ''' Keys are the codes as strings and values are the descriptions. Hashtable.Add throws on a
    ''' repeated key, which ends the loop and returns the entries added so far.
    ''' </summary>
    Public Shared Function CodedDomain2Hashtable(ByVal pCVDomain As ICodedValueDomain) As Hashtable
        Dim sName As String
        Dim sVal As String
        Dim i As Long
        Dim htReturn As New Hashtable
        Try
            For i = 0 To pCVDomain.CodeCount - 1
                sVal = CStr(pCVDomain.Value(i))
                sName = pCVDomain.Name(i)
                htReturn.Add(sVal, sName)
            Next
        Catch ex As Exception
        End Try
        Return htReturn
    End Function
    ''' <summary>
    ''' The domain bounds are converted to Long, so fractional bounds of a double range are rounded
    ''' by VB's conversion. The same values go into MIN and MAX and into the ByRef outputs.
    ''' </summary>
    Public Shared Function RangeDomain2Hashtable(ByVal pCVDomain As IRangeDomain, _
                ByRef MinVal As Long, _
                ByRef MaxVal As Long) As Hashtable
        Dim htReturn As New Hashtable
        Try

            MinVal = pCVDomain.MinValue
            MaxVal = pCVDomain.MaxValue
            htReturn.Add("MIN", MinVal)
            htReturn.Add("MAX", MaxVal)
        Catch ex As Exception
        End Try
        Return htReturn
    End Function
    ''' <summary>
    ''' Returns the code whose description matches sCodeName, ignoring case and surrounding spaces,
    ''' with the first match winning. Example: " residential " matches "Residential". With no match,
    ''' a non-coded domain or an error, the input comes back unchanged.
    ''' </summary>
    Public Shared Function GetDomainValue(ByVal pDomain As IDomain, _
                ByVal sCodeName As String) As String
        Dim pCVDomain As ICodedValueDomain
        Dim i As Integer
        Dim sName As String
        Try
            GetDomainValue = sCodeName
            sName = Trim(UCase(sCodeName))
            If pDomain.Type = esriDomainType.esriDTCodedValue Then
                pCVDomain = pDomain
                For i = 0 To pCVDomain.CodeCount - 1
                    If sName = Trim(UCase(pCVDomain.Name(i))) Then
                        GetDomainValue = pCVDomain.Value(i)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            GetDomainValue = sCodeName
        End Try
        
    End Function
    ''' <summary>
    ''' The reverse lookup: returns the description of the matching code, or the input when nothing
    ''' matches or an error occurs.
    ''' </summary>
    Public Shared Function GetDomainName(ByVal pDomain As IDomain, _
            ByVal sCodeValue As String) As String
        Dim pCVDomain As ICodedValueDomain
        Dim i As Integer
        Dim sVal As String
        Try
            GetDomainName = sCodeValue
            sVal = Trim(UCase(sCodeValue))
            If pDomain.Type = esriDomainType.esriDTCodedValue Then
                pCVDomain = pDomain
                For i = 0 To pCVDomain.CodeCount - 1
                    ' Codes are compared as text, so input "03" does not match a numeric code 3,
                    ' whose text is "3".
                    If sVal = Trim(UCase(pCVDomain.Value(i))) Then
                        GetDomainName = pCVDomain.Name(i)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            GetDomainName = sCodeValue
        End Try

    End Function
    ''' <summary>
    ''' Names and Keys are filled only when the caller passes a non-Nothing array of any size; each
    ''' is resized to CodeCount and lines up index by index with the domain.
    ''' </summary>
    Public Shared Function CodedValueDomain2Hashtable(ByVal pCVDomain As ICodedValueDomain, _
            Optional ByRef Names() As String = Nothing, _
            Optional ByRef Keys() As String = Nothing) As Hashtable
        Dim i As Integer
        Dim nCnt As Integer
        Dim sName As String
        Dim sVal As String
        Dim Htable As New Hashtable
        Try
            nCnt = pCVDomain.CodeCount
            ' ReDim without Preserve drops the caller's old contents; a domain with zero codes
            ' gives empty arrays.
            If Not Names Is Nothing Then ReDim Names(nCnt - 1)
            If Not Keys Is Nothing Then ReDim Keys(nCnt - 1)
            For i = 0 To nCnt - 1
                sVal = pCVDomain.Value(i)
                sName = pCVDomain.Name(i)
                If Not Names Is Nothing Then Names(i) = sName
                If Not Keys Is Nothing Then Keys(i) = sVal
                HashtableAddValue(Htable, sVal, sName, False)
            Next
        Catch ex As Exception

        End Try
        Return Htable

    End Function
    ''' <summary>
    ''' Serializes obj into an in-memory XML stream first and deletes any existing file only after
    ''' that succeeds, so a failed WriteObject leaves the old file in place. Returns False on any
    ''' error.
    ''' </summary>
    Public Shared Function SerializeObject(ByVal obj As Object, _
            ByVal [file] As String, _
            Optional ByVal binGeometry As Boolean = False) As Boolean


        Dim xmlFlag As IXMLFlags = Nothing

        SerializeObject = False
        Try
            'XMLWriter-XMLStream will be output target.
            Dim xmlWriter As IXMLWriter = New XMLWriterClass()
            Dim xmlStream As IXMLStream = New XMLStreamClass()
            xmlWriter.WriteTo(CType(xmlStream, IStream))
            If (binGeometry) Then
                'Represents bin format for storing geometry.
                xmlFlag = New XMLFlagsClass()
                xmlFlag.SetFlag("XMLBinary", True)

            End If
            Dim xmlSerializer As IXMLSerializer = New XMLSerializerClass()
            xmlSerializer.WriteObject(xmlWriter, Nothing, xmlFlag, "", "", obj)
            If System.IO.File.Exists([file]) Then
                System.IO.File.Delete([file])
            End If
            xmlStream.SaveToFile([file])
            SerializeObject = True
        Catch ex As Exception
            SerializeObject = False
        End Try

    End Function
    ''' <summary>
    ''' Same serialization as the file overload, but the stream's XML text is returned instead of
    ''' saved.
    ''' </summary>
    Public Shared Function SerializeObject(ByVal obj As Object, _
                                       Optional ByVal binGeometry As Boolean = False) As String
        Dim xmlFlag As IXMLFlags = Nothing
        Dim xmlStream As IXMLStream
        Dim xmlWriter As IXMLWriter
        Dim xmlSerializer As IXMLSerializer
        'XMLWriter-XMLStream will be output target.

        Try
            xmlWriter = New XMLWriterClass()
            xmlStream = New XMLStreamClass()
            xmlWriter.WriteTo(CType(xmlStream, IStream))
            If (binGeometry) Then
                'Represents bin format for storing geometry.
                xmlFlag = New XMLFlagsClass()
                xmlFlag.SetFlag("XMLBinary", True)
            End If
            xmlSerializer = New XMLSerializerClass()
            xmlSerializer.WriteObject(xmlWriter, Nothing, xmlFlag, "", "", obj)
            Return xmlStream.SaveToString
        Catch ex As Exception
            ' On failure the result is an empty string, not XML.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads back a file written by the file overload of SerializeObject. It has no error handling,
    ''' so load or parse failures go to the caller.
    ''' </summary>
    Public Shared Function DeserializeObject([file] As String) As Object


        Dim xmlReader As IXMLReader = New XMLReaderClass()
        Dim xmlStream As IXMLStream = New XMLStreamClass()
        xmlStream.LoadFromFile([file])
        xmlReader.ReadFrom(CType(xmlStream, IStream))

        Dim xmlSerializer As IXMLSerializer = New XMLSerializerClass()
        Return xmlSerializer.ReadObject(xmlReader, Nothing, Nothing)

    End Function
    ''' <summary>
    ''' The starting folder comes from GetVectorLocation, but it is cleared when it equals the
    ''' DIR_VECTOR resource string. The owner window is 0 when pApp is Nothing.
    ''' </summary>
    Public Shared Function CreateIDTable(ByRef sMsg As String, _
        Optional ByVal ConfigName As String = "HydroConfig", _
        Optional ByVal MapName As String = "") As Boolean
        CreateIDTable = True
        Try
            Dim pWorkspace As IWorkspace
            Dim sPath As String
            Try
                sPath = apProgMgr.GetVectorLocation(ConfigName, MapName)
                If sPath = apProgMgr.GetResString(ApKeyConstants.DIR_VECTOR) Then sPath = ""

                Dim hwnd As Integer
                Dim sCaption As String = "Browse for workspace"
                Dim bConnectDB As Boolean = False
                If pApp Is Nothing Then
                    hwnd = 0
                Else
                    hwnd = pApp.hWnd
                End If


                pWorkspace = apProgMgr.pUtils.BrowseForWorkSpace(hwnd, sPath, sCaption, bConnectDB, "Browse Workspace")

                If Not (pWorkspace Is Nothing) Then


                    CreateIDTable = CreateIDTable(pWorkspace, sMsg)

                Else
                    ' The browse returned no workspace, so nothing is created and the result is
                    ' False.
                    CreateIDTable = False
                End If
            Catch ex As Exception
                ' Errors are appended to sMsg on a new line rather than replacing earlier
                ' messages.
                sMsg = sMsg & vbNewLine & ex.Message
                CreateIDTable = False
            End Try
        Finally
        End Try
    End Function


End Class
	 
