' Shows the attributes of one XmlNode as FIELD/VALUE rows and lets the user change them. Changes
' can be typed in place, made through the separate frmEdit form, deleted (optionally down through
' child elements), or made by copying the Name value into several alias attributes. FilllvwInfo
' must run first, because it sets the XmlNode and TreeNode that every later action reads and
' writes. Mouse and selection handlers track the clicked row, its XmlAttribute and whether a row
' was hit, and the context menu is enabled from that. OK relabels the tree node from its
' TagName/Name attributes, raises NodeAdded when adding, sets ApConfigXML.isDirty and closes.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports System.Collections.Hashtable


Public Class frmView

    Public Sub New()
        MyBase.New()

        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化

    End Sub

    ''' <summary>
    ''' Raised only from btnOK_Click, and only while bAddingNode is True, always with True and the
    ''' current XmlNode.
    ''' </summary>
    Public Event NodeAdded(ByVal bOK As Boolean, ByVal pNodeNew As XmlNode)
    ''' <summary>
    ''' Set from outside the form; decides whether OK raises NodeAdded.
    ''' </summary>
    Public bAddingNode As Boolean
    ''' <summary>
    ''' Tree node whose Text is rebuilt on OK; Nothing when FilllvwInfo was called without one, and
    ''' then no relabelling happens.
    ''' </summary>
    Dim oCurrentNode As TreeNode
    ''' <summary>
    ''' Node whose attributes are listed; in-place edits, deletes and CopyNameValue all write to
    ''' this node.
    ''' </summary>
    Dim pCurrentNode As xml.XmlNode = Nothing
    ''' <summary>
    ''' XmlAttribute taken from the Tag of the last row hit by a mouse-down; handed to frmEdit by
    ''' "Edit".
    ''' </summary>
    Dim pAttribute As xml.XmlAttribute = Nothing

    Dim oCurrentItem As ListViewItem    'the clicked item
    Dim oEditedItem As ListViewItem     'the item being edited
    ''' <summary>
    ''' False after a mouse-down that hit no row; the context menu then leaves only "Add" enabled.
    ''' </summary>
    Dim bEnableEdit As Boolean = True

    Private Sub frmView_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetupPopupmenu()
        txtEditor.Visible = False

    End Sub
    ''' <summary>
    ''' Menu items are created here at run time, and the handler is attached to the strip's own
    ''' Click rather than to each item, so HandleCtxMenu must work out which entry was clicked.
    ''' </summary>
    Private Sub SetupPopupmenu()

        Me.ctxMenuLvwInfo.Items.Clear()

        AddHandler ctxMenuLvwInfo.Click, AddressOf HandleCtxMenu

        ctxMenuLvwInfo.Items.Add("Edit")
        ctxMenuLvwInfo.Items.Add("Add")
        ctxMenuLvwInfo.Items.Add("Delete")
        ctxMenuLvwInfo.Items.Add("-")
        ctxMenuLvwInfo.Items.Add("CopyNameValue")
        ctxMenuLvwInfo.Items.Add("-")
        ctxMenuLvwInfo.Items.Add("ToUpper")
        ctxMenuLvwInfo.Items.Add("ToLower")
        '
    End Sub

    ''' <summary>
    ''' Picks the highlighted entry of the strip and acts on its text; if nothing is highlighted
    ''' oItem stays Nothing and the exception from reading its Text is shown by the Catch below.
    ''' </summary>
    Sub HandleCtxMenu(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim lbl As String
        Try
            If TypeOf sender Is ContextMenuStrip Then
                Dim ctxMenu As ContextMenuStrip = CType(sender, ContextMenuStrip)
                Dim oItem As ToolStripItem = Nothing
                For Each ctxItem As ToolStripItem In ctxMenu.Items
                    If ctxItem.Selected = True Then
                        oItem = ctxItem
                        Exit For
                    End If
                Next

                lbl = oItem.Text()

                ' The menu is hidden before any dialog or message box is opened from it.
                ctxMenuLvwInfo.Visible = False

                Select Case lbl
                    Case "Add"
                        ' A placeholder "NewItem" row is added first and passed to frmEdit
                        ' together with a Nothing attribute and True; frmEdit is the default
                        ' instance, so it is closed first and reopened with the new arguments.
                        oCurrentItem = lvwInfo.Items.Add("NewItem")
                        If frmEdit.Visible Then frmEdit.Close()
                        frmEdit.SetAttribute(pCurrentNode, Nothing, oCurrentItem, True)
                        frmEdit.Show(Me)
                    Case "Edit"
                        If frmEdit.Visible Then frmEdit.Close()
                        frmEdit.SetAttribute(pCurrentNode, pAttribute, oCurrentItem, False)
                        frmEdit.Show(Me)
                    Case "Delete"
                        ' Only the first selected row is deleted, and rows with an empty name are
                        ' ignored.
                        If Not (lvwInfo.SelectedItems Is Nothing) And lvwInfo.SelectedItems.Count > 0 Then
                            Dim curItem As ListViewItem = lvwInfo.SelectedItems.Item(0)
                            If Not curItem Is Nothing AndAlso curItem.Text <> "" Then
                                Dim i As Integer = MsgBox("Apply the delete attribute operation recursively to its child-nodes?" & vbCrLf & _
                                      "Yes - apply the delete operation to child-nodes." & vbCrLf & _
                                      "No - apply the delete operation to current node only." & vbCrLf & _
                                      "Cancel - do not delete.", _
                                      MsgBoxStyle.YesNoCancel, "Deleting attribute " & curItem.Text & "(=" & curItem.SubItems.Item(1).Text & ")")
                                ' Yes removes the attribute from this element and all descendants,
                                ' No only from this element; the list row is removed in both cases
                                ' and nothing happens on Cancel.
                                If i = MsgBoxResult.No Or i = MsgBoxResult.Yes Then
                                    RemoveAttribute(pCurrentNode, curItem.Text, i = MsgBoxResult.Yes)
                                    lvwInfo.Items.Remove(lvwInfo.SelectedItems.Item(0))
                                End If
                            End If
                        End If

                    Case "CopyNameValue"
                        CopyNameValue()
                    Case Else

                End Select

            End If
        Catch ex As Exception
            MsgBox(Me.GetType.Name & ", " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Works depth-first: non-element nodes such as text or comments end their branch. Example: for
    ''' &lt;a Name="x"&gt;&lt;b Name="y"/&gt;text&lt;/a&gt; with bIncludeSubNodes True, Name goes
    ''' from a and b, and the text node is passed over.
    ''' </summary>
    Private Sub RemoveAttribute(ByVal pXMLNode As xml.XmlNode, ByVal AttributeName As String, ByVal bIncludeSubNodes As Boolean)
        Try
            If pXMLNode Is Nothing OrElse pXMLNode.NodeType <> xml.XmlNodeType.Element Then Exit Sub
            Dim pXMLElement As xml.XmlElement = pXMLNode
            ' RemoveAttribute is only called when the attribute exists on this element.
            If Not pXMLElement.Attributes Is Nothing AndAlso Not pXMLElement.Attributes.GetNamedItem(AttributeName) Is Nothing Then
                pXMLElement.RemoveAttribute(AttributeName)
            End If
            If bIncludeSubNodes AndAlso pXMLNode.HasChildNodes AndAlso Not pXMLNode.ChildNodes Is Nothing AndAlso pXMLNode.ChildNodes.Count > 0 Then
                Dim pNode As xml.XmlNode
                For i As Integer = 0 To pXMLNode.ChildNodes.Count - 1
                    pNode = pXMLNode.ChildNodes.Item(i)
                    RemoveAttribute(pNode, AttributeName, bIncludeSubNodes)
                Next
            End If
        Catch ex As Exception
            MsgBox(Me.GetType.Name & ", " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Every entry except "Add" and the separators follows bEnableEdit, so right-clicking empty
    ''' space offers only "Add".
    ''' </summary>
    Private Sub ctxMenuLvwInfo_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ctxMenuLvwInfo.Opening
        Dim ctxItem As ToolStripItem
        Dim lbl As String
        For Each ctxItem In ctxMenuLvwInfo.Items
            lbl = ctxItem.Text()
            If lbl = "Edit" OrElse lbl = "CopyNameValue" OrElse lbl = "ToUpper" OrElse lbl = "ToLower" OrElse lbl = "Delete" Then ctxItem.Enabled = bEnableEdit
        Next
    End Sub
    ''' <summary>
    ''' Double-click toggles an inline TextBox over the VALUE column of the current row, filled from
    ''' sub-item 1; nothing happens if the last mouse-down hit no row.
    ''' </summary>
    Private Sub lvwInfo_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvwInfo.MouseDoubleClick
        If oCurrentItem Is Nothing Then Exit Sub

        txtEditor.Visible = Not (txtEditor.Visible)
        If txtEditor.Visible Then
            oEditedItem = oCurrentItem
            txtEditor.Text = oCurrentItem.SubItems.Item(1).Text
            SetSize(lvwInfo, oCurrentItem, txtEditor)
            txtEditor.Focus()
        End If
    End Sub

    ''' <summary>
    ''' A hit sets oCurrentItem and, if the row has a name, pAttribute from its Tag. A miss clears
    ''' oCurrentItem but leaves pAttribute as it was. Any exception here is swallowed.
    ''' </summary>
    Private Sub lvwInfo_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvwInfo.MouseDown
        'will change lvwInfo.SelectedItems after this event

        Try
            If lvwInfo.HitTest(New Drawing.Point(e.X, e.Y)).Item Is Nothing Then
                bEnableEdit = False
            Else
                bEnableEdit = True
            End If

            Dim curItem As ListViewItem
            If bEnableEdit Then
                curItem = lvwInfo.HitTest(New Drawing.Point(e.X, e.Y)).Item
                If Not curItem Is Nothing AndAlso curItem.Text <> "" Then
                    pAttribute = curItem.Tag
                End If

            Else
                curItem = Nothing
            End If
            oCurrentItem = curItem

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Keyboard or programmatic selection also updates oCurrentItem, but pAttribute changes only on
    ''' mouse-down.
    ''' </summary>
    Private Sub lvwInfo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwInfo.SelectedIndexChanged
        If Me.lvwInfo.SelectedItems.Count > 0 Then
            Me.oCurrentItem = Me.lvwInfo.SelectedItems.Item(0)
        End If
    End Sub
    ''' <summary>
    ''' Places the editor to the right of the first column. Example: item X 0, entire width 300,
    ''' label width 100 gives Left = ListView.Left + 105 and Width = 195 (5 is the gap). The height
    ''' is one row.
    ''' </summary>
    Private Sub SetSize(ByVal oListView As ListView, ByVal oItem As ListViewItem, ByVal oCtrl As Object)
        Dim iLeft As Integer
        Dim iTop As Integer
        Dim iGap As Integer = 5
        If oItem Is Nothing OrElse Not TypeOf oCtrl Is Control Then Exit Sub
        Dim oEditorCtrl As Control = CType(oCtrl, Control)
        iLeft = oListView.Left + oItem.GetBounds(ItemBoundsPortion.Entire).X + oItem.GetBounds(ItemBoundsPortion.Label).Width + iGap
        iTop = oItem.GetBounds(ItemBoundsPortion.Entire).Y

        oEditorCtrl.Top = iTop
        oEditorCtrl.Left = iLeft
        oEditorCtrl.Height = oItem.GetBounds(ItemBoundsPortion.Entire).Height
        oEditorCtrl.Width = oItem.GetBounds(ItemBoundsPortion.Entire).Width - oItem.GetBounds(ItemBoundsPortion.Label).Width - iGap
    End Sub
    ''' <summary>
    ''' Label rules, for an element named Layer: TagName=Name="R" gives "Layer (R)"; TagName "T" and
    ''' Name "N" give "Layer (T,N)"; only one of them gives "Layer (T)" or "Layer (N)"; neither
    ''' gives "Layer".
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            If Not oCurrentNode Is Nothing And Not pCurrentNode Is Nothing Then
                Dim sModalName As String = ""
                Dim sName As String = ""

                Dim pAttributes As xml.XmlAttributeCollection = pCurrentNode.Attributes
                Dim sTagName As String = ""
                If Not pAttributes Is Nothing AndAlso pAttributes.Count > 0 Then
                    For Each pAttr As xml.XmlAttribute In pAttributes
                        If pAttr.Name = "TagName" Then sTagName = pAttr.Value
                        If pAttr.Name = "Name" Then sName = pAttr.Value
                        ' The loop stops early once both TagName and Name have been found.
                        If sTagName <> "" AndAlso sName <> "" Then Exit For
                    Next
                End If
                sModalName = pCurrentNode.Name
                If sTagName <> "" Or sName <> "" Then
                    If sTagName <> "" Then
                        If sName = sTagName Then
                            sModalName = pCurrentNode.Name & " (" & sTagName & ")"
                        Else
                            sModalName = pCurrentNode.Name & " (" & sTagName & _
                            IIf(sName = "", ")", "," & sName & ")")
                        End If
                    Else
                        sModalName = pCurrentNode.Name & " (" & sName & ")"
                    End If
                End If
                oCurrentNode.Text = sModalName
            End If

            If bAddingNode Then

                RaiseEvent NodeAdded(True, pCurrentNode)
            End If
            ApConfigXML.isDirty = True
        Catch ex As Exception
            ' Errors are logged instead of shown, and the form closes either way.
            ApConfigBasic.write2Log(Me.GetType.ToString() & " " & ex.ToString)
        End Try
        Me.Close()
    End Sub

    ''' <summary>
    ''' Commits the inline edit to the row and to the XmlNode; SetAttribute adds the attribute when
    ''' the row's name is not yet on the element. Clearing oEditedItem makes a later LostFocus write
    ''' nothing.
    ''' </summary>
    Private Sub txtEditor_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEditor.LostFocus
        If Not oEditedItem Is Nothing Then
            oEditedItem.SubItems.Item(1).Text = txtEditor.Text
            If oEditedItem.Text <> "" AndAlso Not pCurrentNode Is Nothing Then
                CType(pCurrentNode, Xml.XmlElement).SetAttribute(oEditedItem.Text, oEditedItem.SubItems.Item(1).Text)
            End If
        End If
        txtEditor.Visible = False
        oEditedItem = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds the list for pNode. If pNode is Nothing the list stays empty but pCurrentNode keeps
    ''' its previous value. Each row's Tag holds its XmlAttribute, which lvwInfo_MouseDown later
    ''' reads into pAttribute.
    ''' </summary>
    Public Sub FilllvwInfo(ByVal pNode As xml.XmlNode, Optional ByVal oNodeCurrentIn As TreeNode = Nothing)
        Try
            ResetlvwInfo()
            If Not oNodeCurrentIn Is Nothing Then
                oCurrentNode = oNodeCurrentIn
            Else
                oCurrentNode = Nothing
            End If

            If Not pNode Is Nothing Then
                pCurrentNode = pNode

                Dim pXMLAttribute As xml.XmlAttribute
                Dim pAttributes As xml.XmlAttributeCollection = pNode.Attributes
                If Not pAttributes Is Nothing Then
                    For Each pXMLAttribute In pAttributes
                        Dim lvw As ListViewItem = Me.lvwInfo.Items.Add(pXMLAttribute.Name)
                        lvw.Tag = pXMLAttribute
                        lvw.SubItems.Add(pXMLAttribute.Value)
                    Next
                End If
                Me.Text = "Attributes of " & pNode.Name
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Column widths are one third and 1.9 thirds of the control width, e.g. 100 and 190 for a
    ''' width of 300; this clears every row.
    ''' </summary>
    Public Sub ResetlvwInfo()
        With Me.lvwInfo
            .HeaderStyle = ColumnHeaderStyle.Clickable

            .Columns.Clear()
            .Columns.Add("FIELD", Convert.ToInt32(.Width / 3), HorizontalAlignment.Left)
            .Columns.Add("VALUE", Convert.ToInt32(.Width * 1.9 / 3), HorizontalAlignment.Left)

            .View = View.Details
            .BorderStyle = BorderStyle.FixedSingle
            .GridLines = True
            .HoverSelection = True
            .Items.Clear()
        End With
    End Sub
    ''' <summary>
    ''' Shared helper for any ListView and Hashtable. OrderList fixes the row order only when its
    ''' count equals the Hashtable's count; otherwise rows follow the Hashtable's own key
    ''' enumeration, which has no set order. With bWithIndex a 1-based index column of width/10
    ''' comes first and the key moves to the second column.
    ''' </summary>
    Public Shared Sub PopulateListView(ByVal lv As ListView, ByVal htParams As Hashtable, Optional ByVal NameHeader As String = "NAME", Optional ByVal ValueHeader As String = "VALUE", Optional ByVal NamePercent As Double = 0.5, Optional ByVal valuePercent As Double = 0.5, Optional ByVal bWithIndex As Boolean = False, Optional ByVal OrderList As ArrayList = Nothing, Optional ByVal htTags As Hashtable = Nothing, Optional ByVal bClearAll As Boolean = True)
        Try
            Dim iIdx As Integer
            If bClearAll Then
                lv.Columns.Clear()
                lv.Items.Clear()
            End If
            lv.HeaderStyle = ColumnHeaderStyle.Clickable
            If bWithIndex Then lv.Columns.Add("IDX", CInt(lv.Width / 10), HorizontalAlignment.Left)
            lv.Columns.Add(NameHeader, Convert.ToInt32(lv.Width * NamePercent), HorizontalAlignment.Left)
            lv.Columns.Add(ValueHeader, Convert.ToInt32(lv.Width * valuePercent), HorizontalAlignment.Left)
            Dim lvw As ListViewItem
            If Not OrderList Is Nothing AndAlso OrderList.Count = htParams.Count Then
                For Each sKey As String In OrderList
                    iIdx += 1
                    If bWithIndex Then
                        lvw = lv.Items.Add(CStr(iIdx))
                        lvw.SubItems.Add(sKey)
                    Else
                        lvw = lv.Items.Add(sKey)
                    End If
                    lvw.SubItems.Add(ApConfigBasic.HashtableGetValue(htParams, sKey, Nothing, True).ToString)
                    If Not htTags Is Nothing Then
                        Try
                            ' Hashtable.Item gives Nothing for a missing key, so such rows get no
                            ' Tag; errors while setting a Tag only skip that Tag.
                            lvw.Tag = htTags.Item(sKey)
                        Catch ex As Exception

                        End Try
                    End If
                Next
            Else
                For Each sKey As String In htParams.Keys
                    iIdx += 1
                    If bWithIndex Then
                        lvw = lv.Items.Add(CStr(iIdx))
                        lvw.SubItems.Add(sKey)
                    Else
                        lvw = lv.Items.Add(sKey)
                    End If
                    lvw.SubItems.Add(ApConfigBasic.HashtableGetValue(htParams, sKey, Nothing, True).ToString)
                    If Not htTags Is Nothing Then
                        Try
                            lvw.Tag = ApConfigBasic.HashtableGetValue(htTags, sKey, Nothing, True)
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If
            ' In a single-line If both statements after Then are conditional, so focus is set only
            ' when there are rows; errors anywhere in this method are swallowed.
            If lv.Items.Count > 0 Then lv.Items.Item(0).Selected = True : lv.Focus()
        Catch ex As Exception
        End Try

    End Sub

#Region "--- copy named node names to aliasname and desc attributes ---"
    ''' <summary>
    ''' Copies the Name value into TagName, AliasName and Desc. Under On Error Resume Next a missing
    ''' attribute makes only its own assignment fail, and execution goes on with the next line.
    ''' LayerAlias and FieldAlias are tested explicitly, and the list is then refilled to show the
    ''' new values.
    ''' </summary>
    Private Sub CopyNameValue()
        On Error Resume Next
        Dim pAttr As Xml.XmlAttribute
        If Not pCurrentNode Is Nothing Then

            Dim pNodeMap As xml.XmlNamedNodeMap = pCurrentNode.Attributes
            Dim pAttNameValue As xml.XmlAttribute
            If Not pNodeMap Is Nothing Then
                pAttNameValue = pNodeMap.GetNamedItem("Name")
                pAttr = pNodeMap.GetNamedItem("TagName")
                pAttr.Value = pAttNameValue.Value
                pAttr = pNodeMap.GetNamedItem("AliasName")
                pAttr.Value = pAttNameValue.Value
                pAttr = pNodeMap.GetNamedItem("Desc")
                pAttr.Value = pAttNameValue.Value

                pAttr = pNodeMap.GetNamedItem("LayerAlias")
                If Not pAttr Is Nothing Then pAttr.Value = pAttNameValue.Value
                pAttr = pNodeMap.GetNamedItem("FieldAlias")
                If Not pAttr Is Nothing Then pAttr.Value = pAttNameValue.Value

                FilllvwInfo(pCurrentNode, Me.oCurrentNode)
            End If
        End If

    End Sub
#End Region


End Class
