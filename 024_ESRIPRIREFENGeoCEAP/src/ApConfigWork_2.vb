' Utility routines for geodatabase tables, feature classes, map layers and graphics, most of them
' static helpers on the ApConfig partial class. SetFromToNodeList numbers line endpoints so that
' lines meeting at a rounded coordinate share a node id. The statistics helpers, field and row
' copy routines, selection helpers, spatial queries and graphic element helpers each stand alone.
' Each helper that opens a cursor or statistics COM object releases it in Finally. Most helpers
' report failure through a sentinel return value, a message string or the log instead of throwing.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB

Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Writes a 1-based node number into the from-node and to-node fields of each polyline in pFC
    ''' through an update cursor. Each endpoint becomes a text key of X and Y formatted with
    ''' sPrecisionFormat, so points that round to the same text share a node. With "0.000000", a
    ''' first line (0,0)-(1,0) gets nodes 1 and 2. A second line (1,0)-(2,0) finds key
    ''' "1.000000,0.000000" at index 1, giving node 2, and adds its end as node 3. A failure on one
    ''' feature is logged and the loop goes on to the next feature.
    ''' </summary>
    Public Shared Function SetFromToNodeList(pFC As IFeatureClass,
                             Optional FromNodeFld As String = "FROM_NODE",
                             Optional ToNodeFld As String = "TO_NODE",
                           Optional ByRef sMsg As String = "",
                           Optional sPrecisionFormat As String = "0.000000") As Long

        Dim lngTick As Long = Date.Now.Ticks
        Dim bOK As Integer = 0
        Dim nFromNodeIdx As Integer, nToNodeIdx As Integer, nPoints As Integer
        Dim lstNode As List(Of String) = Nothing
        Dim pFCursor As IFeatureCursor = Nothing
        Dim pFeat As IFeature = Nothing, pFrPoint As IPoint, pToPoint As IPoint
        Dim nFromNode As Integer, nToNode As Integer, nFCount As Integer = 0, pStDate As Date = Date.Now
        Dim nCountMod As Integer = 10000, dblTick As Long = Date.Now.Ticks
        Try
            ' nCountMod starts as a fallback but is replaced by the feature count, which sizes the
            ' key list and serves as the "of" total in progress messages.
            nCountMod = pFC.FeatureCount(Nothing)
            lstNode = New List(Of String)(nCountMod)

            ' FindField returns -1 for a missing field, so setting Value on that index fails per
            ' feature and is caught by the inner handler.
            nFromNodeIdx = pFC.Fields.FindField(FromNodeFld)
            nToNodeIdx = pFC.Fields.FindField(ToNodeFld)

            ' An update cursor with recycling off hands out a separate feature object per row, so
            ' UpdateFeature can write each one back.
            pFCursor = pFC.Update(Nothing, False)

            pFeat = pFCursor.NextFeature
            While Not pFeat Is Nothing
                nFCount += 1
                Try
                    ' ShapeCopy gives a detached geometry, so reading its endpoints cannot disturb
                    ' the row being edited.
                    Dim tPolyline As IPolyline = CType(pFeat.ShapeCopy, IPolyline)

                    pFrPoint = tPolyline.FromPoint
                    pToPoint = tPolyline.ToPoint
                    Dim frPointKey As String = Format(pFrPoint.X, sPrecisionFormat) & "," & Format(pFrPoint.Y, sPrecisionFormat)
                    Dim toPointKey As String = Format(pToPoint.X, sPrecisionFormat) & "," & Format(pToPoint.Y, sPrecisionFormat)

                    nFromNode = -1 : nToNode = -1
                    If nFCount > 1 Then
                        ' IndexOf is a linear search over every key so far, so the total time
                        ' grows with the square of the node count on large classes.
                        nFromNode = lstNode.IndexOf(frPointKey)
                        If nFromNode < 0 Then
                            lstNode.Add(frPointKey)
                            ' A key just appended sits at index Count-1, so Count is its 1-based
                            ' node number.
                            nFromNode = lstNode.Count
                        Else
                            ' A found index is 0-based, so adding one matches the numbering used
                            ' for new keys.
                            nFromNode += 1
                        End If

                        ' The to-key is looked up after the from-key may have been appended, so a
                        ' closed line gets the same node at both ends.
                        nToNode = lstNode.IndexOf(toPointKey)
                        If nToNode < 0 Then
                            lstNode.Add(toPointKey)
                            nToNode = lstNode.Count
                        Else
                            nToNode += 1
                        End If
                    Else
                        ' The first feature adds its ends without a lookup, so they become
                        ' nodes 1 and 2, or node 1 alone when they meet.
                        nFromNode = lstNode.Count + 1
                        lstNode.Add(frPointKey)
                        If toPointKey = frPointKey Then
                            nToNode = nFromNode
                        Else
                            nToNode = lstNode.Count + 1
                            lstNode.Add(toPointKey)
                        End If
                    End If
                    pFeat.Value(nFromNodeIdx) = nFromNode
                    pFeat.Value(nToNodeIdx) = nToNode

                    ' Writes the two node values back for the current row; without this call the
                    ' Value assignments are lost.
                    pFCursor.UpdateFeature(pFeat)
                Catch ex As Exception
                    ApConfigBasic.write2Log("SetFromToNode,-289 " & ex.ToString & ", " & nFCount, False, lngTick)
                End Try

                pFeat = pFCursor.NextFeature
                ' Every 100 features it posts a progress message and pumps window messages so the
                ' UI stays responsive. dblTick is reset so each message times only the last batch.
                If nFCount Mod 100 = 0 Then
                    ApConfigWork.apProgMgr.SetMsg(pStDate.ToString & " Processing " & nFCount &
                                                    " of " & nCountMod & " NodesAdded=" & lstNode.Count & " " &
                                                    ApConfigBasic.GetDSMsg(dblTick))
                    System.Windows.Forms.Application.DoEvents()
                    dblTick = Date.Now.Ticks
                End If
            End While

            nPoints = lstNode.Count
            apProgMgr.SetMsg("Start:" & pStDate.ToString & " Processing " & nFCount &
                            " nPoints=" & nPoints & "End:" & Date.Now.ToString)
        Catch ex As Exception
            ' Outer errors, such as a missing feature class or cursor failure, are logged only
            ' when bit 1 of ProgDebugLevel is set.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then _
                ApConfigBasic.write2Log("SetFromToNode,_3049 " & ex.ToString, False, lngTick)
        Finally
            ' The cursor is released in Finally so the update cursor is closed even when the loop
            ' stops on an error.
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then _
                ApConfigBasic.write2Log("Processing " & nFCount & " recs. nPoints=" & nPoints & ", ds=" & ApConfigBasic.GetDSMsg(lngTick))
            If Not lstNode Is Nothing Then
                lstNode.Clear() : lstNode = Nothing
            End If
            ' sMsg is filled in Finally, so the caller gets counts and timing even after an outer
            ' failure.
            sMsg = " Processing " & nFCount & " recs. " & vbCrLf & "nPoints=" & nPoints & vbCrLf &
                    "ds=" & ApConfigBasic.GetDSMsg(lngTick) & vbCrLf &
                    "Start:" & pStDate.ToString & " Processing " & nFCount &
                            " nPoints=" & nPoints & " End:" & Date.Now.ToString
        End Try
        ' bOK is never changed after its declaration, so 0 is what every path returns.
        Return bOK
    End Function

    ''' <summary>
    ''' Scans every feature and returns the shortest polyline length. bFirst makes the first
    ''' readable length the starting minimum. A feature whose shape cannot be cast to IPolyline is
    ''' skipped silently. With no readable features the result stays at the Double default of 0.
    ''' </summary>
    Public Shared Function GetMinLengthFC(pFC As IFeatureClass) As Double
        Dim pFCursor As IFeatureCursor = Nothing
        Dim pFeat As IFeature = Nothing
        Dim dLen As Double
        Dim bFirst As Boolean = True
        Try

            pFCursor = pFC.Search(Nothing, False)
            pFeat = pFCursor.NextFeature()
            While Not pFeat Is Nothing
                Try
                    dLen = CType(pFeat.Shape, IPolyline).Length
                    ' The function name doubles as the running minimum, e.g. lengths 5, 2, 7 leave
                    ' 2.
                    If bFirst OrElse dLen < GetMinLengthFC Then
                        GetMinLengthFC = dLen
                        bFirst = False
                    End If

                Catch ex As Exception
                End Try

                pFeat = pFCursor.NextFeature()
            End While
        Catch ex As Exception
            ApConfigBasic.write2Log("GetMinLengthFC,-3087 " & ex.Message, False)
        Finally
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the field minimum from GetStats. Double.MinValue signals that no rows were counted
    ''' or that the call threw, so callers can tell this apart from a real minimum.
    ''' </summary>
    Public Shared Function GetMinValue(pTable As ITable, FieldName As String) As Double
        Dim dMax As Double, dMin As Double, dMean As Double, dSum As Double
        Try
            If GetStats(pTable, FieldName, dMax, dMin, dMean, dSum) <= 0 Then
                dMin = Double.MinValue
            End If
        Catch ex As Exception
            dMin = Double.MinValue
        End Try
        Return dMin
    End Function

    ''' <summary>
    ''' Runs DataStatistics over a cursor of all rows for one numeric field and returns the count.
    ''' The max, min, mean and sum come back through the ByRef arguments. On an exception the count
    ''' stays 0, and any outputs not yet assigned keep the values the caller passed in.
    ''' </summary>
    Public Shared Function GetStats(pTable As ITable, FieldName As String,
                                    ByRef dMax As Double, ByRef dMin As Double,
                                    ByRef dMean As Double, ByRef dSum As Double) As Long
        Dim lngTick As Long = Date.Now.Ticks
        Dim pFCursor As ICursor = Nothing
        Dim pStatistic As IDataStatistics = Nothing
        Dim nCount As Long = 0
        Dim pResults As ESRI.ArcGIS.esriSystem.IStatisticsResults = Nothing
        Try
            pFCursor = pTable.Search(Nothing, False)

            pStatistic = New DataStatistics()
            pStatistic.Field = FieldName
            ' The statistics object reads from this cursor, so the cursor must stay alive until
            ' Statistics() has run; it is released last in Finally.
            pStatistic.Cursor = CType(pFCursor, ICursor)

            pResults = pStatistic.Statistics()
            dMax = pResults.Maximum
            dMin = pResults.Minimum
            nCount = pResults.Count
            dSum = pResults.Sum
            dMean = pResults.Mean
        Catch ex As Exception
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then _
                ApConfigBasic.write2Log("GetStats,-3152" & ex.ToString, False, lngTick)
        Finally
            ' Logs elapsed time from lngTick on every call when debug bit 1 is set, whether or not
            ' an error occurred.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then _
                ApConfigBasic.write2Log("GetStats", False, lngTick)

            If Not pStatistic Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pStatistic)
                pStatistic = Nothing
            End If
            If Not pResults Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pResults)
                pResults = Nothing
            End If
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try
        Return nCount
    End Function

    ''' <summary>
    ''' Finds a subfolder name under sDirPath that does not yet exist and returns just that name.
    ''' The full path goes to sFullPath. It first tries header+suffix, then header1+suffix,
    ''' header2+suffix and so on. With "Run" and folders Run and Run1 present, it returns "Run2".
    ''' sDirPath is created if missing. On any exception it returns "" and sFullPath is left
    ''' unchanged.
    ''' </summary>
    Public Shared Function GetUniqueDirName(sDirPath As String, sDirHeader As String, _
                                        ByRef sFullPath As String, Optional sDirSuffix As String = "", _
                                        Optional bCreate As Boolean = False, _
                                        Optional iMaxIndex As Integer = 10000) As String
        Dim depthcount As Integer = 0
        Dim aDir As String = ""
        Dim pFolder As System.IO.DirectoryInfo
        GetUniqueDirName = ""
        ' Any limit of 10 or below is replaced by 10000.
        If iMaxIndex <= 10 Then iMaxIndex = 10000

        pFolder = New System.IO.DirectoryInfo(sDirPath)
        Try
            If pFolder.Exists = False Then
                pFolder.Create()
            End If

            ' Adds a trailing backslash so the folder name can be appended directly.
            sDirPath = IIf(sDirPath.EndsWith("\"), sDirPath, sDirPath & "\")
            aDir = sDirHeader
            If sDirSuffix <> "" Then
                aDir = sDirHeader & sDirSuffix
            End If

            pFolder = New System.IO.DirectoryInfo(sDirPath & aDir)
            ' The loop stops after at most iMaxIndex+1 numbered tries, and the last candidate
            ' built is then returned.
            Do While pFolder.Exists = True And depthcount <= iMaxIndex
                depthcount = depthcount + 1
                If sDirSuffix <> "" Then
                    aDir = sDirHeader & depthcount & sDirSuffix
                Else
                    aDir = sDirHeader & depthcount
                End If
                pFolder = New System.IO.DirectoryInfo(sDirPath & aDir)
            Loop
            sFullPath = pFolder.FullName
            ' The folder is created only on request; otherwise two callers could receive the same
            ' name before either creates it.
            If bCreate = True Then pFolder.Create()

            GetUniqueDirName = aDir
        Catch ex As Exception
            aDir = ""

        Finally
            pFolder = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the result of getExePath, or "" if that call throws.
    ''' </summary>
    Public Shared Function AppPath() As String
        Try
            AppPath = getExePath
        Catch ex As Exception
            AppPath = ""
        End Try
    End Function

    ''' <summary>
    ''' Copies name, alias, type, length, scale and domain name from a geodatabase field into a new
    ''' ApField. DomainName is set only when the field has a domain.
    ''' </summary>
    Public Shared Function IField2ApField(pField As IField) As ApField
        Dim returnApField As New ApField
        returnApField.Name = pField.Name
        returnApField.AliasName = pField.AliasName
        returnApField.FieldType = pField.Type
        returnApField.FieldWidth = pField.Length
        ' Field scale is stored as Decimals.
        returnApField.Decimals = pField.Scale
        If Not pField.Domain Is Nothing Then returnApField.DomainName = pField.Domain.Name

        Return returnApField
    End Function


    ''' <summary>
    ''' Replaces the last occurrence of orgtext. When bToEnd is True everything from that point on
    ''' is dropped, so ("a.b.c", ".", "_") gives "a.b_". When bToEnd is False only the match itself
    ''' is replaced, giving "a.b_c". If orgtext is not found, or on any error, the original string
    ''' comes back.
    ''' </summary>
    Public Shared Function StringReplaceLast(OrgString As String, orgtext As String, newtext As String, _
                                              Optional bToEnd As Boolean = True) As String
        Dim Idx As Integer
        StringReplaceLast = OrgString
        Try
            Idx = OrgString.LastIndexOf(orgtext)
            If Idx >= 0 Then
                If bToEnd Then
                    StringReplaceLast = OrgString.Substring(0, Idx) & newtext
                Else
                    Dim remainderStr As String
                    Dim nLen As Integer = OrgString.Length
                    ' When the match ends the string there is no remainder, so only the prefix and
                    ' newtext are joined.
                    If (Idx + orgtext.Length) < nLen Then
                        remainderStr = OrgString.Substring(Idx + orgtext.Length)
                        StringReplaceLast = OrgString.Substring(0, Idx) & newtext & remainderStr
                    Else
                        StringReplaceLast = OrgString.Substring(0, Idx) & newtext
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable field described by pApField to pTable unless a field already has that name
    ''' or alias. It returns True in both cases, and False only when adding throws. A named domain
    ''' is looked up in the table's own workspace first. Failing that, it comes from the schema
    ''' workspace for sConfigNodeName, is cloned and is registered in the table's workspace before
    ''' being attached. Domain errors are reported to pMessages, and the field is then added without
    ''' a domain.
    ''' </summary>
    Public Shared Function AddFieldAO(ByRef pTable As ITable, _
                                      pApField As ApField, _
                                      ByRef pMessages As IGPMessages, _
                                      Optional sConfigNodeName As String = "") As Boolean
        Dim lngTick As Long = Date.Now.Ticks
        Dim pDomain As IDomain = Nothing
        Dim pSchemaWS As IWorkspace, pWorkspace As IWorkspace
        Dim pCloneD As ESRI.ArcGIS.esriSystem.IClone
        Dim pFieldEdit As IFieldEdit
        Dim sMsg As String = ""
        Try
            ' The name is checked against both names and aliases, so a field whose alias equals
            ' the new name also blocks the add.
            If pTable.Fields.FindField(pApField.Name) >= 0 OrElse
                pTable.Fields.FindFieldByAliasName(pApField.Name) <> -1 Then
            Else
                Try
                    ' Domain handling is skipped when either the domain name or the config node
                    ' name is empty.
                    If pApField.DomainName <> "" AndAlso sConfigNodeName <> "" Then
                        ' Cast the workspace to IWorkspaceDomains
                        pWorkspace = CType(CType(pTable, IDataset).Workspace, IWorkspace)
                        pDomain = (CType(pWorkspace, IWorkspaceDomains)).DomainByName(pApField.DomainName)

                        If pDomain Is Nothing Then
                            pSchemaWS = apProgMgr.GetSchemaWorkspace(sConfigNodeName)
                            If Not pSchemaWS Is Nothing Then
                                pDomain = (CType(pSchemaWS, IWorkspaceDomains)).DomainByName(pApField.DomainName)
                                If Not pDomain Is Nothing Then
                                    ' The domain is cloned before adding because it belongs to the
                                    ' schema workspace; the clone is what the table's workspace
                                    ' receives.
                                    pCloneD = TryCast(pDomain, IClone)
                                    pDomain = CType(pCloneD.Clone, IDomain)
                                    CType(pWorkspace, IWorkspaceDomains).AddDomain(pDomain)
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    If Not pMessages Is Nothing Then pMessages.AddMessage("AddFieldAO: -3725 " & ex.ToString)
                End Try

                ' Set field properties using field edit interface
                pFieldEdit = New Field()
                pFieldEdit.Type = pApField.FieldType
                pFieldEdit.Name = pApField.Name
                pFieldEdit.IsNullable = True
                pFieldEdit.AliasName = pApField.AliasName
                pFieldEdit.Length = pApField.FieldWidth
                If Not pDomain Is Nothing Then
                    ' Assign the domain to the field
                    pFieldEdit.Domain = pDomain
                End If

                ' Add field to field collection
                pTable.AddField(pFieldEdit)
            End If
            AddFieldAO = True

        Catch ex As Exception
            If Not pMessages Is Nothing Then pMessages.AddMessage("AddFieldAO: -3745 " & ex.ToString)
            AddFieldAO = False
        Finally
            ' Timing is reported only when a message sink exists and debug bit 1 is set.
            If Not pMessages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                sMsg = "AddFieldAO: FieldName=" & pApField.Name & ". ddt = " &
                    ApConfigBasic.GetDSMsg(lngTick)
                pMessages.AddMessage(sMsg)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Creates a new row or feature in pTable, copies matching attribute values from pRow, stores
    ''' it and returns it. Blob, geometry, OID and GlobalID fields are never copied. Without
    ''' htNames, each target field is filled from the source field of the same name. The target's
    ''' length and area fields, and any name found in cApExcludedFields, are skipped. With htNames,
    ''' the source field name is looked up by the target field name, and the exclusion rules do not
    ''' apply. On an error the row is logged and returned as it stands, possibly unstored.
    ''' </summary>
    Public Shared Function CopyRow2Table(pTable As ITable, pRow As IRow, _
                                         Optional cApExcludedFields As ApFields = Nothing, _
                        Optional htNames As Hashtable = Nothing) As IRow
        Dim pFC As IFeatureClass = Nothing, pNewRow As IRow = Nothing
        Dim pNewFeat As IFeature, pFields As IFields, nFldIdx As Integer
        Dim pFeature As IFeature
        Dim pField As IField, sFldName As String = "", sAreaField As String = ""
        Dim sName As String, nIdx As Integer, sNewFldName As String
        Dim bOK As Boolean
        Try
            If TypeOf pTable Is IFeatureClass Then
                pFC = CType(pTable, IFeatureClass)
                pNewFeat = pFC.CreateFeature
                pNewRow = pNewFeat
                If TypeOf pRow Is IFeature Then pFeature = CType(pRow, IFeature)
                ' Names are upper-cased so the comparison with each target field name ignores
                ' case. For a plain table they stay "" and exclude nothing.
                If Not pFC.AreaField Is Nothing Then sAreaField = UCase(pFC.AreaField.Name)
                If Not pFC.LengthField Is Nothing Then sFldName = UCase(pFC.LengthField.Name)
            Else
                pNewRow = pTable.CreateRow
            End If
            pFields = pNewRow.Fields
            For nFldIdx = 0 To pFields.FieldCount - 1
                pField = pFields.Field(nFldIdx)
                sNewFldName = ""
                If Not ((pField.Type = esriFieldType.esriFieldTypeBlob) Or
                        (pField.Type = esriFieldType.esriFieldTypeGeometry) Or
                         (pField.Type = esriFieldType.esriFieldTypeOID) Or
                         (pField.Type = esriFieldType.esriFieldTypeGlobalID)) Then
                    If Not htNames Is Nothing Then
                        sNewFldName = ApConfigBasic.HashtableGetString(htNames, pField.Name)
                        ' When a mapping table is given, every non-system field is a candidate; an
                        ' empty mapped name later skips it.
                        bOK = True
                    Else
                        sNewFldName = pField.Name
                        sName = UCase(pField.Name)
                        If sName <> sFldName And sName <> sAreaField Then
                            If Not cApExcludedFields Is Nothing Then
                                If cApExcludedFields.GetApFieldByName(sName) Is Nothing Then
                                    bOK = True
                                Else
                                    bOK = False
                                End If
                            Else
                                bOK = True
                            End If
                        Else
                            bOK = False
                        End If
                    End If
                    If bOK And sNewFldName <> "" Then
                        ' The value is read from the source by its index in the source's fields,
                        ' since the two tables can order their fields differently.
                        nIdx = pRow.Fields.FindField(sNewFldName)
                        If nIdx >= 0 Then
                            ' A value that cannot be assigned, such as a type mismatch or
                            ' over-length text, is ignored and leaves that field at its default.
                            Try
                                If Not pNewFeat Is Nothing Then
                                    pNewFeat.Value(nFldIdx) = pRow.Value(nIdx)
                                Else
                                    pNewRow.Value(nFldIdx) = pRow.Value(nIdx)
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            Next
            If Not pNewFeat Is Nothing Then
                If pFeature IsNot Nothing Then
                    If cApExcludedFields Is Nothing Then
                        bOK = True
                    Else
                        ' The shape is copied only when the source is a feature and the target's
                        ' shape field name is not in the exclusion list.
                        If cApExcludedFields.GetApFieldByName(pFC.ShapeFieldName) Is Nothing Then
                            bOK = True
                        Else
                            bOK = False
                        End If
                    End If
                    If bOK Then pNewFeat.Shape = pFeature.ShapeCopy()

                    pNewRow = pNewFeat
                    pNewRow.Store()
                Else
                    pNewRow.Store()
                End If

            Else
                pNewRow.Store()
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString)
        Finally
            pFC = Nothing
            pFeature = Nothing
        End Try
        Return pNewRow
    End Function

    ''' <summary>
    ''' Trims the text and accepts only ASCII letters and digits. Empty or all-space input matches
    ''' because the pattern allows zero characters.
    ''' </summary>
    Public Shared Function IsAlphaNumeric(ByVal str As String) As Boolean
        Return System.Text.RegularExpressions.Regex.Match(str.Trim, "^[a-zA-Z0-9]*$").Success
    End Function

    ''' <summary>
    ''' Opens a cursor on the layer's current selection and reports its size through selCount. When
    ''' nothing is selected, it instead selects every feature as an ID set in the default scratch
    ''' workspace, counts all rows and sets selectedAll. The cursor and selection set come back
    ''' through the ByRef arguments. It returns "" on success or the exception text on failure.
    ''' </summary>
    Public Shared Function GetSelectionFeatureLayer(featureLayer As IFeatureLayer,
                                                    ByRef featureCursor As IFeatureCursor,
                                                    ByRef selCount As Long,
                                                    Optional ByRef selectionSet As ISelectionSet = Nothing,
                                                    Optional ByRef selectedAll As Boolean = False) As String
        Dim returnErr As String = ""
        Dim pFeatureClass As IFeatureClass
        Try
            Dim pFeatureSelection As IFeatureSelection
            Dim pScratchWksp As IWorkspace
            Dim pScratchWorkspaceFactory As IScratchWorkspaceFactory
            Dim pSelectionCursor As ICursor
            Dim pTable As ITable

            pFeatureClass = featureLayer.FeatureClass
            pFeatureSelection = CType(featureLayer, IFeatureSelection)

            selectionSet = pFeatureSelection.SelectionSet
            If selectionSet.Count = 0 Then
                ' Open a Scratch Workspace for the selection set...
                pScratchWorkspaceFactory = New ScratchWorkspaceFactoryClass
                pScratchWksp = pScratchWorkspaceFactory.DefaultScratchWorkspace
                selectionSet = pFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet,
                                    esriSelectionOption.esriSelectionOptionNormal, pScratchWksp)
                ' featureCursor is passed as Search's output cursor, and the filled cursor is cast
                ' back so the caller receives it.
                pSelectionCursor = CType(featureCursor, ICursor)
                selectionSet.Search(Nothing, False, pSelectionCursor)
                featureCursor = CType(pSelectionCursor, IFeatureCursor)
                pTable = pFeatureClass
                ' For the all-features case the count comes from the table's row count, not from
                ' the new selection set.
                selCount = pTable.RowCount(Nothing)
                selectedAll = True
            Else
                pSelectionCursor = CType(featureCursor, ICursor)
                selectionSet.Search(Nothing, False, pSelectionCursor)
                featureCursor = CType(pSelectionCursor, IFeatureCursor)
                selCount = selectionSet.Count
            End If
        Catch ex As Exception
            returnErr = ex.ToString
            Return returnErr
        End Try
        Return returnErr
    End Function

    ''' <summary>
    ''' Puts a selection set back on a layer, then raises SelectionChanged on the map so views and
    ''' listeners refresh. It returns False if either cast or the event fails.
    ''' </summary>
    Public Shared Function ReAssignSelectionSet(map As IMap, featureLayer As IFeatureLayer, selectionset As ISelectionSet) As Boolean
        Try
            Dim pFeatureSelection As IFeatureSelection = CType(featureLayer, IFeatureSelection)
            pFeatureSelection.SelectionSet = selectionset
            Dim pSelectionEvent As ISelectionEvents = CType(map, ISelectionEvents)
            pSelectionEvent.SelectionChanged()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every graphic element whose name matches, ignoring case, and returns how many were
    ''' removed. After each delete the enumeration restarts from the first element, so no element is
    ''' skipped, at the cost of rescanning. On an error it returns the count so far negated, so a
    ''' failure before any delete returns 0.
    ''' </summary>
    Public Shared Function DeleteElementsByName(graphContainer As IGraphicsContainer, name As String) As Integer
        Dim nResult As Integer = 0
        Try
            Dim element As IElement

            graphContainer.Reset()
            element = graphContainer.Next()
            While Not element Is Nothing
                If UCase(CType(element, IElementProperties).Name) = UCase(name) Then
                    'The name exist, Delete
                    graphContainer.DeleteElement(element)
                    nResult += 1
                    graphContainer.Reset()
                End If
                element = CType(graphContainer.Next(), IElement)
            End While
            Return nResult
        Catch ex As Exception
            Return nResult * -1
        End Try

    End Function

    ''' <summary>
    ''' Sets an element's name through IElementProperties. It returns "" on success or the exception
    ''' text, for instance when the element lacks that interface.
    ''' </summary>
    Public Shared Function SetElementName(element As IElement, name As String) As String
        Dim returnErr As String = ""
        Try
            ' Set element name
            CType(element, IElementProperties).Name = name

            Return returnErr
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Builds a spatial filter on the feature class's shape field and returns a non-recycling
    ''' search cursor. featureCount is set by a second query with the same filter, so it counts at
    ''' the time of the call, not by walking the cursor. On failure it returns Nothing, and
    ''' featureCount is left unchanged unless only the count call failed.
    ''' </summary>
    Public Shared Function SpatialQuery(ByRef featureClass As IFeatureClass,
            ByRef geometry As IGeometry,
            ByVal SpatialRelation As esriSpatialRelEnum, ByRef featureCount As Long) As IFeatureCursor

        SpatialQuery = Nothing
        Dim spatialFilter As ISpatialFilter = Nothing
        Try
            ' Create a new spatial filter
            spatialFilter = New SpatialFilter()

            ' Initialize the spatial filter
            spatialFilter.Geometry = geometry
            spatialFilter.GeometryField = featureClass.ShapeFieldName
            spatialFilter.SpatialRel = SpatialRelation

            ' Apply the spatial filter
            SpatialQuery = featureClass.Search(spatialFilter, False)

            featureCount = featureClass.FeatureCount(spatialFilter)
        Catch
            SpatialQuery = Nothing
        Finally
            spatialFilter = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the same spatial filter as a hybrid selection stored in the default scratch workspace
    ''' and returns the selection set, or Nothing if any step throws.
    ''' </summary>
    Public Shared Function SpatialQuery(ByRef featureClass As IFeatureClass,
            ByRef geometry As IGeometry,
            ByVal SpatialRelation As esriSpatialRelEnum) As ISelectionSet

        Dim spatialFilter As ISpatialFilter = Nothing
        Try
            ' Create a new spatial filter
            spatialFilter = New SpatialFilter()

            ' Initialize the spatial filter
            spatialFilter.Geometry = geometry
            spatialFilter.GeometryField = featureClass.ShapeFieldName
            spatialFilter.SpatialRel = SpatialRelation

            ' Apply the spatial filter
            Dim pWorkspace As IWorkspace
            pWorkspace = CType(New ScratchWorkspaceFactoryClass(), IScratchWorkspaceFactory).DefaultScratchWorkspace
            Return featureClass.Select(spatialFilter,
                esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, pWorkspace)

        Catch
            Return Nothing
        Finally
            spatialFilter = Nothing
        End Try
    End Function


End Class
