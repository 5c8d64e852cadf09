' Shared helpers for the ApConfig class that are independent of one another. They copy table rows
' into point features, draw an XML tree in a TreeView, retry stopping an edit session, add object
' ids to selection sets, and turn geodatabase domains into hashtables and lookups. They also save
' ArcObjects to XML files or strings and read them back, and create unique-id tables. CopyTable2FC
' reports progress through apProgMgr. Each string-based entry point (the comma-list
' addNode2TreeView and the browsing CreateIDTable) does its setup and then delegates to the
' overload that takes the prepared array or workspace.
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Makes one new feature in pFC for every row of pTable, copying attributes by matching field
    ''' names and building a point shape from the two coordinate fields. For example, table fields
    ''' (NAME, X, Y) and feature class fields (OBJECTID, SHAPE, NAME) copy only NAME, and the point
    ''' comes from X and Y.
    ''' </summary>
    Public Shared Function CopyTable2FC(ByVal pFC As IFeatureClass, ByVal pTable As ITable, ByVal bDeleteExistingRecords As Boolean, ByVal ShapeXFld As String, ByVal ShapeYFld As String, ByVal htParams As Hashtable) As Integer
        Dim pFeature As IFeature
        Dim pCursor As ICursor = Nothing
        Dim pRow As IRow
        Dim nCnt As Integer, nSuccess As Integer, nFldCnt As Integer
        Dim i As Integer, j As Integer
        Dim htFields As New Hashtable
        Dim pField As IField
        Dim pFields As IFields
        Dim pFC00 As IField
        Dim pFCFields As IFields
        Dim fld00 As Integer, fldr As Integer
        Dim ldX As Double, ldY As Double
        Dim pPt As IPoint


        Try
            ' htParams is passed ByVal, so a table created here is not seen by the caller;
            ' RETURNMSG only reaches a caller that passed its own table.
            If htParams Is Nothing Then htParams = New Hashtable
            If bDeleteExistingRecords = True Then
                ' DeleteSearchedRows with no filter removes every existing feature, so the copy
                ' replaces the contents instead of appending.
                CType(pFC, ITable).DeleteSearchedRows(Nothing)
            End If

            ' FindField gives -1 for a name that is not present; if either coordinate field is
            ' missing, no row gets a shape.
            fldr = pTable.Fields.FindField(ShapeXFld)
            fld00 = pTable.Fields.FindField(ShapeYFld)

            pFields = pTable.Fields
            pFCFields = pFC.Fields

            nFldCnt = pTable.Fields.FieldCount
            For i = 0 To nFldCnt - 1
                pField = pFields.Field(i)
                j = pFCFields.FindField(pField.Name)
                If j >= 0 Then
                    pFC00 = pFCFields.Field(j)
                    ' Object id and geometry fields are never copied, because the feature class
                    ' assigns the id and the shape is built separately below. Coordinate fields
                    ' are still copied as attributes when pFC has fields with the same names.
                    If Not (pFC00.Type = esriFieldType.esriFieldTypeOID) And _
                       Not (pFC00.Type = esriFieldType.esriFieldTypeGeometry) Then
                        ' Keys are the table field names and values are the matching index in
                        ' pFC, so the row loop can write by index.
                        htFields.Add(pField.Name, j)
                    End If
                End If
            Next
            ' The row count is used only in the progress text.
            nCnt = pTable.RowCount(Nothing)
            i = 0
            pCursor = pTable.Search(Nothing, False)
            pRow = pCursor.NextRow
            nSuccess = 0
            Do While Not pRow Is Nothing
                ' Lets the UI repaint the progress message and respond during a long copy.
                Application.DoEvents()
                i += 1 : s = "Processing " & i & " of " & nCnt & " recs, " & nSuccess & " shapes added."
                If Not apProgMgr Is Nothing Then apProgMgr.SetMsg(s)

                ' A feature is created for each row before its values are set; it is saved only by
                ' Store further down.
                pFeature = pFC.CreateFeature
                For j = 0 To nFldCnt - 1
                    pField = pTable.Fields.Field(j)
                    If htFields.ContainsKey(pField.Name) Then
                        Try
                            ' A value that the target field rejects is skipped, and the remaining
                            ' fields of the row are still copied.
                            pFeature.Value(htFields(pField.Name)) = pRow.Value(j)
                        Catch ex As Exception

                        End Try
                    End If
                Next
                If fldr >= 0 And fld00 >= 0 Then
                    Try
                        ' A null or non-numeric coordinate throws when converted to Double, so
                        ' that row gets no shape and is not counted. For example, X=12.5 with
                        ' Y=DBNull leaves nSuccess unchanged.
                        ldX = pRow.Value(fldr)
                        ldY = pRow.Value(fld00)
                        pPt = New ESRI.ArcGIS.Geometry.Point
                        pPt.X = ldX
                        pPt.Y = ldY
                        pFeature.Shape = pPt
                        nSuccess += 1
                    Catch ex As Exception
                        pPt = Nothing

                    End Try

                End If
                ' The message is rebuilt after the shape step so that the shape count includes the
                ' current row.
                s = "Processing " & i & " of " & nCnt & " recs, " & nSuccess & " shapes added."
                If Not apProgMgr Is Nothing Then apProgMgr.SetMsg(s)

                Try
                    ' If Store fails, the error is shown in the progress message and the loop goes
                    ' on; nSuccess counts shapes built, not features saved.
                    pFeature.Store()
                Catch ex As Exception
                    If Not apProgMgr Is Nothing Then
                        s = "Processing " & i & " of " & nCnt & " recs. err:" & ex.ToString
                        apProgMgr.SetMsg(s)
                    End If
                End Try
                pRow = pCursor.NextRow
            Loop
            ' The last progress message is handed back to the caller under the RETURNMSG key.
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", s, False)
        Catch ex As Exception
            ' An error outside the per-row handlers ends the copy; features already stored stay in
            ' pFC.
            write2Log("CopyTable2FC,-3087 " & ex.ToString, False)
        Finally
            If Not pCursor Is Nothing Then
                ' The cursor is released in Finally so the COM object is freed even when the loop
                ' fails.
                Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

        End Try

    End Function
    ''' <summary>
    ''' Returns the text after the last dot, for example "db.owner.Roads" gives "Roads", because the
    ''' dot is at position 9 of 14 and the right 5 characters are kept. A name with no dot comes
    ''' back unchanged.
    ''' </summary>
    Public Shared Function GetLayerBaseName(ByVal sName As String) As String
        Dim ls As String
        ls = InStrRev(sName, ".")
        If ls > 0 Then
            sName = Right(sName, Len(sName) - ls)
        End If
        Return sName
    End Function

    ''' <summary>
    ''' utility to display an xml in a treeview
    ''' </summary>
    ''' <param name="oTreeView">tree view control</param>
    ''' <param name="oElem">xml element to add to treeview</param>
    ''' <param name="oTreeNode">parent tree node</param>
    ''' <param name="sExclude">string containing element names to exclude, comma separated list</param>
    Public Shared Sub addNode2TreeView(ByRef oTreeView As TreeView, ByRef oElem As XmlNode, ByRef oTreeNode As TreeNode, ByVal sExclude As String, Optional ByVal DisplayField As String = "TagName", Optional ByVal sSkipNodeNames As String = "")
        Dim arExclude() As String = Nothing
        Dim arSkipNodeNames() As String = Nothing

        ' Exclude entries are trimmed later when compared, but skip names are compared exactly, so
        ' a space after a comma stops a skip name from matching.
        If sExclude <> "" Then arExclude = sExclude.Split(",")
        If sSkipNodeNames <> "" Then arSkipNodeNames = sSkipNodeNames.Split(",")

        addNode2TreeView(oTreeView, oElem, oTreeNode, arExclude, DisplayField, arSkipNodeNames)
    End Sub

    ''' <summary>
    ''' utility to display an xml in a treeview
    ''' </summary>
    ''' <param name="oTreeView">tree view control</param>
    ''' <param name="oElem">xml element to add to treeview</param>
    ''' <param name="oTreeNode">parent tree node</param>
    ''' <param name="arExclude">array of element names (child of oElem) to exclude from tree</param>
    Public Shared Sub addNode2TreeView(ByRef oTreeView As TreeView, ByRef oElem As XmlNode,
                                       Optional ByRef oTreeNode As TreeNode = Nothing,
                                       Optional ByVal arExclude() As String = Nothing,
                                       Optional ByVal DisplayField As String = "TagName",
                                       Optional ByVal arSkipNodeNames() As String = Nothing)
        Dim oNewNode As TreeNode
        Dim oChildNodes As XmlNodeList
        Dim sNewkey As String = ""
        Dim i As Long
        Dim sTag0 As String = ""
        Dim oAttrs As System.Xml.XmlAttributeCollection
        Dim oAttr As System.Xml.XmlAttribute
        Dim bInclude As Boolean = False
        Dim j As Integer
        Dim s As String, scmpr As String
        Dim bSkip As Boolean = False
        ' With no parent node, the element becomes a top-level node whose text is the DisplayField
        ' attribute, or the element name if that attribute is empty.
        If oTreeNode Is Nothing Then
            If DisplayField = "" Then
                s = oElem.Name
            Else
                s = apProgMgr.XMLMgr.GetAttributeValue(oElem, DisplayField, Nothing)
                If s = "" Then s = oElem.Name
            End If
            oNewNode = oTreeView.Nodes.Add(s)
        Else
            ' A skipped element gets no node of its own; its children are attached straight to the
            ' parent node, which flattens that level of the tree.
            If Not arSkipNodeNames Is Nothing AndAlso arSkipNodeNames.Length > 0 Then
                For Each scmpr In arSkipNodeNames
                    If oElem.Name = scmpr Then
                        bSkip = True : Exit For
                    End If
                Next
            End If

            If bSkip = False Then
                ' The text given here is temporary; it is replaced by the computed label further
                ' down.
                oNewNode = oTreeNode.Nodes.Add(oTreeNode.Text)
            Else
                oNewNode = oTreeNode
            End If
        End If

        If Not (oElem Is Nothing) Then
            If bSkip = False Then
                oAttrs = oElem.Attributes
                If Not oAttrs Is Nothing AndAlso oAttrs.Count > 0 Then
                    sNewkey = ""
                    sTag0 = ""
                    ' Looks for the TagName and FN_HUCFIELD attributes and stops early once both
                    ' have non-empty values.
                    For Each oAttr In oAttrs
                        If oAttr.Name = "TagName" Then
                            sTag0 = oAttr.Value
                        ElseIf oAttr.Name = FN_HUCFIELD Then
                            sNewkey = oAttr.Value
                        End If
                        If sTag0 <> "" And sNewkey <> "" Then Exit For
                    Next
                End If

                If DisplayField = "" Then
                    If sTag0 = "" Then

                        ' Examples: element "Layer" with key "R1" and no TagName gives
                        ' "Layer(R1)"; with TagName "Roads" it gives "Layer (Roads,R1)"; a key
                        ' equal to the tag gives "Layer (Roads)".
                        sNewkey = oElem.Name & IIf(((sNewkey = "") Or (sNewkey = sTag0)), "", "(" & sNewkey & ")")
                    Else
                        sNewkey = oElem.Name & " (" & sTag0 & IIf(((sNewkey = "") Or (sNewkey = sTag0)), ")", "," & sNewkey & ")")
                    End If
                Else
                    s = apProgMgr.XMLMgr.GetAttributeValue(oElem, DisplayField, Nothing)
                    'if displayField not found show elemnt name
                    If s = "" Then s = oElem.Name
                    ' With a DisplayField the parentheses are always added, so value "X" with no
                    ' TagName and no key gives "X ()".
                    sNewkey = s & " (" & sTag0 & IIf(((sNewkey = "") Or (sNewkey = sTag0)), ")", "," & sNewkey & ")")
                End If
            End If

            If Not oNewNode Is Nothing Then
                If bSkip = False Then
                    oNewNode.Text = sNewkey
                    ' The node keeps its XmlNode in Tag, so code handling the tree can get back to
                    ' the element.
                    oNewNode.Tag = oElem
                End If

                oChildNodes = oElem.ChildNodes
                ' ChildNodes also includes text and comment nodes, and each one is recursed into
                ' unless its Name is excluded.
                For i = 0 To oChildNodes.Count - 1
                    bInclude = True
                    If Not arExclude Is Nothing Then
                        For j = 0 To arExclude.Length - 1
                            ' sNewkey is reused here to hold the exclusion pattern; the label was
                            ' already assigned above.
                            sNewkey = Trim(arExclude(j))
                            ' A pattern ending in "*" matches by prefix, so "Temp*" excludes
                            ' "Temp" and "TempA"; any other pattern must match the name exactly,
                            ' case included.
                            If sNewkey.EndsWith("*") Then
                                If oChildNodes.Item(i).Name.StartsWith(sNewkey.Substring(0, sNewkey.Length - 1)) Then
                                    bInclude = False : Exit For
                                End If
                            Else
                                If oChildNodes.Item(i).Name = sNewkey Then
                                    bInclude = False : Exit For
                                End If
                            End If
                        Next
                    End If
                    If bInclude = True Then
                        addNode2TreeView(oTreeView, oChildNodes.Item(i), oNewNode, arExclude, DisplayField, arSkipNodeNames)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Try to close editor.
    ''' </summary>
    Public Shared Function tryToStopEditor(ByRef pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal bSave As Boolean, ByVal sMsg As String, Optional ByVal nTry As Integer = 2, Optional ByVal nSleepIntervel As Integer = 500) As Boolean
        ' Calls stopEditor up to nTry times and sleeps after each failed attempt. sMsg is not
        ' used; the message passed depends only on bSave.
        Dim bOK As Boolean = True
        Try
            ' Limits the input: a non-positive retry count becomes 2 and the count is capped at
            ' 10; a non-positive interval becomes 500 ms and it is capped at 5000 ms. For example,
            ' 3 tries at 500 ms that all fail spend 1500 ms sleeping.
            If nTry <= 0 Then nTry = 2
            If nTry > 10 Then nTry = 10
            If nSleepIntervel <= 0 Then nSleepIntervel = 500
            If nSleepIntervel > 5000 Then nSleepIntervel = 5000
            For i As Integer = 1 To nTry
                If stopEditor(pWorkspace, bSave, IIf(bSave = True, "Editing Saved.", "Editing Aborted.")) Then Return bOK
                Threading.Thread.Sleep(nSleepIntervel)
            Next
            bOK = False
        Catch ex As Exception
            bOK = False
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' add features to a passed in selection set or create a new selection set and add features.
    ''' does not update map display. as slow as building selectionset features...
    ''' </summary>
    ''' <param name="pFC">feature class holding the feature to be selected</param>
    ''' <param name="aOIDs">objectids of features to be selected</param>
    ''' <param name="pSelectionSet">selectionset to have features added to</param>
    ''' <param name="pQF">querfilter to define selection</param>
    ''' <param name="SelType">selectiontype</param>
    ''' <param name="SelOption">selection option</param>
    Public Shared Function UpdateSelectionSet(ByVal pFC As IFeatureClass, ByVal aOIDs() As String, ByVal pSelectionSet As ISelectionSet,
                                                Optional ByVal pQF As IQueryFilter = Nothing,
                                                Optional SelType As esriSelectionType = esriSelectionType.esriSelectionTypeHybrid,
                                                Optional SelOption As esriSelectionOption = esriSelectionOption.esriSelectionOptionEmpty) As ISelectionSet
        Dim s As String
        Dim pDS As IDataset
        Try
            ' Without a set from the caller, a new one is built from pFC.Select in the feature
            ' class's workspace. With the default Empty option it starts empty, so it holds only
            ' the ids given here.
            If pSelectionSet Is Nothing Then
                pDS = pFC
                pSelectionSet = pFC.Select(pQF, SelType, SelOption, pDS.Workspace)
            End If
            ' Each id string goes through CInt. A non-numeric entry or a Nothing array stops the
            ' loop, and the set is returned with only the ids added so far.
            For Each s In aOIDs
                pSelectionSet.Add(CInt(s))
            Next

        Catch ex As Exception
        End Try
        Return pSelectionSet
    End Function

    ''' <summary>
    ''' add features to a passed in selection set or create a new selection set and add features.
    ''' does not update map display. as slow as building selectionset features...
    ''' </summary>
    ''' <param name="pFC">feature class holding the feature to be selected</param>
    ''' <param name="aOIDs">objectids of features to be selected</param>
    ''' <param name="pSelectionSet">selectionset to have features added to</param>
    ''' <param name="pQF">querfilter to define selection</param>
    ''' <param name="SelType">selectiontype</param>
    ''' <param name="SelOption">selection option</param>
    Public Shared Function UpdateSelectionSet(ByVal pFC As IFeatureClass, ByVal aOIDs() As Integer, ByVal pSelectionSet As ISelectionSet,
                                                Optional ByVal pQF As IQueryFilter = Nothing,
                                                Optional SelType As esriSelectionType = esriSelectionType.esriSelectionTypeHybrid,
                                                Optional SelOption As esriSelectionOption = esriSelectionOption.esriSelectionOptionEmpty) As ISelectionSet
        Dim s As Integer
        Dim pDS As IDataset
        Try
            If pSelectionSet Is Nothing Then
                pDS = pFC
                pSelectionSet = pFC.Select(pQF, SelType, SelOption, pDS.Workspace)
            End If
            ' Same as the string overload except that the ids need no conversion.
            For Each s In aOIDs
                pSelectionSet.Add(s)
            Next

        Catch ex As Exception
        End Try
        Return pSelectionSet
    End Function

    ''' <summary>
    ''' Maps each code, as a string, to its description; for example, code 1 becomes key "1". A
    ''' repeated code string makes Add throw, which ends the loop, and the partial table is
    ''' returned.
    ''' </summary>
    Public Shared Function CodedDomain2Hashtable(ByVal pCVDomain As ICodedValueDomain) As Hashtable
        Dim i As Long
        Dim sCode As String, sName As String
        Dim myHash As New Hashtable
        Try
            For i = 0 To pCVDomain.CodeCount - 1
                sCode = pCVDomain.Value(i)
                sName = pCVDomain.Name(i)
                myHash.Add(sCode, sName)
            Next
        Catch ex As Exception

        End Try
        Return myHash
    End Function

    ''' <summary>
    ''' CLng rounds to the nearest integer with halves going to even, so 2.5 gives 2 and 3.5 gives
    ''' 4. The table holds the rounded values under "MIN" and "MAX", and both are also returned
    ''' ByRef.
    ''' </summary>
    Public Shared Function RangeDomain2Hashtable(ByVal pCVDomain As IRangeDomain, ByRef MinVal As Long, ByRef MaxVal As Long) As Hashtable
        Dim myHash As New Hashtable
        Try
            MinVal = CLng(pCVDomain.MinValue)
            MaxVal = CLng(pCVDomain.MaxValue)
            myHash.Add("MIN", MinVal)
            myHash.Add("MAX", MaxVal)
        Catch ex As Exception

        End Try
        Return myHash
    End Function

    ''' <summary>
    ''' Reverse lookup from description to code, ignoring case and outer spaces; for example, "
    ''' paved " matches "Paved" and returns its code. A non-coded domain, no match or an error
    ''' returns the input unchanged.
    ''' </summary>
    Public Shared Function GetDomainValue(ByVal pDomain As IDomain, ByVal sCodeName As String) As String
        Dim pCVDomain As ICodedValueDomain
        Dim sName As String, sVal As String
        Dim i As Integer
        Try
            sVal = sCodeName
            sName = Trim(UCase(sCodeName))
            If pDomain.Type = esriDomainType.esriDTCodedValue Then

                pCVDomain = pDomain
                For i = 0 To pCVDomain.CodeCount - 1
                    If sName = Trim(UCase(pCVDomain.Name(i))) Then
                        sVal = pCVDomain.Value(i)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            sVal = sCodeName
        End Try

        Return sVal

    End Function

    ''' <summary>
    ''' Lookup from code to description, the mirror of GetDomainValue. The code is compared as
    ''' trimmed upper-case text, and the input comes back unchanged when there is no match.
    ''' </summary>
    Public Shared Function GetDomainName(ByVal pDomain As IDomain, ByVal sCodeValue As String) As String
        Dim pCVDomain As ICodedValueDomain
        Dim sName As String, sVal As String
        Dim i As Integer
        Try
            sVal = sCodeValue
            sName = Trim(UCase(sCodeValue))
            If pDomain.Type = esriDomainType.esriDTCodedValue Then

                pCVDomain = pDomain
                For i = 0 To pCVDomain.CodeCount - 1
                    If sName = Trim(UCase(pCVDomain.Value(i))) Then
                        sVal = pCVDomain.Name(i)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            sVal = sCodeValue
        End Try

        Return sVal

    End Function

    ''' <summary>
    ''' Names and Keys are filled only when the caller passes an array of any size; they are resized
    ''' to CodeCount and filled in parallel, in domain order. A domain with no codes gives empty
    ''' arrays.
    ''' </summary>
    Public Shared Function CodedValueDomain2Hashtable(ByVal pCVDomain As ICodedValueDomain, Optional ByRef Names() As String = Nothing, Optional ByRef Keys() As String = Nothing) As Hashtable
        Dim myHash As New Hashtable
        Try
            Dim i As Integer, nCnt As Integer
            Dim sKey As String, sVal As String

            nCnt = pCVDomain.CodeCount
            If Not Names Is Nothing Then ReDim Names(nCnt - 1)
            If Not Keys Is Nothing Then ReDim Keys(nCnt - 1)

            For i = 0 To nCnt - 1
                sKey = pCVDomain.Value(i)
                sVal = pCVDomain.Name(i)
                If Not Names Is Nothing Then
                    Names(i) = sVal
                End If
                If Not Keys Is Nothing Then
                    Keys(i) = sKey
                End If
                ' Unlike CodedDomain2Hashtable, entries go through HashtableAddValue instead of
                ' Hashtable.Add.
                HashtableAddValue(myHash, sKey, sVal, False)
            Next
        Catch ex As Exception

        End Try
        Return myHash
    End Function

    ''' <summary>
    ''' Serializes obj into an in-memory XML stream first and only then deletes and rewrites the
    ''' file, so the old file is kept when WriteObject fails. Returns False on any error.
    ''' </summary>
    Public Shared Function SerializeObject(ByVal obj As Object, ByVal [file] As String, Optional ByVal binGeometry As Boolean = False) As Boolean
        Dim pXmlWriter As IXMLWriter
        Dim pXmlStream As IXMLStream
        Dim pXmlSerializer As IXMLSerializer
        Dim pXmlFlags As IXMLFlags = Nothing
        Dim results As Boolean = False
        Try
            pXmlWriter = New ESRI.ArcGIS.esriSystem.XMLWriter
            pXmlStream = New XMLStream
            pXmlWriter.WriteTo(pXmlStream)

            ' When binGeometry is set, the XMLBinary flag is passed to WriteObject; otherwise the
            ' flags argument is Nothing.
            If binGeometry = True Then
                pXmlFlags = New XMLFlags
                pXmlFlags.SetFlag("XMLBinary", True)
            End If
            pXmlSerializer = New XMLSerializer
            pXmlSerializer.WriteObject(pXmlWriter, Nothing, pXmlFlags, "", "", obj)

            If System.IO.File.Exists([file]) Then
                System.IO.File.Delete([file])
            End If

            pXmlStream.SaveToFile([file])
            results = True
        Catch ex As Exception
            results = False
        End Try
        Return results
    End Function
    ''' <summary>
    ''' Same serialization as the file overload, but returns the XML as a string.
    ''' </summary>
    Public Shared Function SerializeObject(ByVal obj As Object, Optional ByVal binGeometry As Boolean = False) As String
        Dim pXmlWriter As IXMLWriter
        Dim pXmlStream As IXMLStream
        Dim pXmlSerializer As IXMLSerializer
        Dim pXmlFlags As IXMLFlags = Nothing
        Dim sResults As String
        Try
            pXmlWriter = New ESRI.ArcGIS.esriSystem.XMLWriter
            pXmlStream = New XMLStream
            pXmlWriter.WriteTo(pXmlStream)

            If binGeometry = True Then
                pXmlFlags = New XMLFlags
                pXmlFlags.SetFlag("XMLBinary", True)
            End If
            pXmlSerializer = New XMLSerializer
            pXmlSerializer.WriteObject(pXmlWriter, Nothing, pXmlFlags, "", "", obj)

            sResults = pXmlStream.SaveToString
        Catch ex As Exception
            ' On failure the result is an empty string, not XML.
            sResults = ""
        End Try
        Return sResults
    End Function

    ''' <summary>
    ''' Reads an object from a file written by the file overload of SerializeObject. There is no
    ''' handler here, so a missing file or unreadable XML raises to the caller.
    ''' </summary>
    Public Shared Function DeserializeObject(ByVal [file] As String) As Object
        Dim pXmlReader As IXMLReader = New ESRI.ArcGIS.esriSystem.XMLReader
        Dim pXmlStream As IXMLStream = New XMLStream

        pXmlStream.LoadFromFile([file])
        pXmlReader.ReadFrom(pXmlStream)

        Dim pXmlSerializer As IXMLSerializer = New XMLSerializer
        Return pXmlSerializer.ReadObject(pXmlReader, Nothing, Nothing)
    End Function

    'don't do very useful checking on whether file can be written to when called this way, so do that in c.s.
    Public Shared Function CreateIDTable(ByRef sMsg As String, Optional ByVal ConfigName As String = "HydroConfig", Optional ByVal MapName As String = "") As Boolean
        Dim sVectorLoc As String
        Dim pWorkspace As IWorkspace
        Dim bCanDo As Boolean = True
        Try
            sVectorLoc = apProgMgr.GetVectorLocation(ConfigName, MapName)
            If sVectorLoc = apProgMgr.GetResString(ApKeyConstants.ApUniqueIDTableLoc) Then
                sVectorLoc = ""
            End If
            pWorkspace = apProgMgr.pUtils.BrowseForWorkSpace(If(pApp Is Nothing, 0, pApp.hWnd), sVectorLoc, "Browse for workspace", False, "Browse Workspace")
            If Not pWorkspace Is Nothing Then
                bCanDo = CreateIDTable(pWorkspace, sMsg)
            Else
                ' No workspace came back from the browser, so nothing is created and sMsg is left
                ' unchanged.
                bCanDo = False
            End If
        Catch ex As Exception
            ' Errors are added to the end of sMsg on a new line, so text the caller already put
            ' there is kept.
            sMsg = sMsg & vbNewLine & ex.Message
            bCanDo = False
        End Try


        Return bCanDo
    End Function
    ''' <summary>
    ''' Asks apProgMgr to create the APUIDTABLE and LAYERKEYTABLE tables with the LAYERKEY, HYDROID
    ''' and LAYERNAME fields in pWorkspace. Any exception gives False, with its message added to
    ''' sMsg.
    ''' </summary>
    Public Shared Function CreateIDTable(ByVal pWorkspace As IWorkspace, ByRef sMsg As String) As Boolean
        Dim bCanDo As Boolean = True
        Try
            apProgMgr.CreateUniqueIdTables(pWorkspace, "APUIDTABLE", "LAYERKEYTABLE", "LAYERKEY", "HYDROID", "LAYERNAME", "")

            bCanDo = True
        Catch ex As Exception
            sMsg = sMsg & vbCrLf & ex.Message
            bCanDo = False
        End Try
        Return bCanDo
    End Function

End Class
