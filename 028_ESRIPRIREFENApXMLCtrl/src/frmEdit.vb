' A modal dialog that edits either the inner markup of an XML node or one attribute of an XML
' element, and mirrors the change into the TreeView or ListView entry the caller passes in. The
' caller first calls SetNodeText or SetAttribute to load the target; OK then runs doSave, which
' writes to the XmlNode, updates the UI item and, if asked, copies the attribute to every
' descendant element through Apply2ChildNodes. A successful save sets ApConfigXML.isDirty and
' closes the form; a failure is logged and shown, and the form stays open.
Imports System.Xml
Public Class frmEdit
    ''' <summary>
    ''' Chooses the branch in doSave: True means node text is edited, otherwise an attribute. Only
    ''' SetNodeText sets it.
    ''' </summary>
    Private bEditText As Boolean
    Private sFieldName As String
    Private sValue As String
    Private bHasVDomain As Boolean
    Private oLvItem As ListViewItem
    Private pCurrentNode As XmlNode
    Private pCurrentAttribute As XmlAttribute
    Private oCurrentItem As ListViewItem
    Private oCurrentNode As TreeNode
    ''' <summary>
    ''' True when the attribute is new, so the name box stays editable and doSave adds rather than
    ''' replaces.
    ''' </summary>
    Private bAdd As Boolean

    Private Sub frmEdit_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        chkChildNodes.Checked = False
        txtName.TabIndex = 0
        txtValue.TabIndex = 1
        btnOK.TabIndex = 2
        btnCancel.TabIndex = 3
        ' chkAdd starts checked, so propagation adds missing attributes unless the user unchecks
        ' it.
        chkAdd.Checked = True
        chkAdd.Visible = False

    End Sub

    Private Sub chkChildNodes_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkChildNodes.CheckedChanged
        ' chkAdd matters only when propagating to child nodes, so it is shown only then.
        If chkChildNodes.Checked Then
            chkAdd.Visible = True
        Else
            chkAdd.Visible = False
        End If
    End Sub


   
    Public Sub SetNodeText(ByVal pNode As XmlNode, ByVal oNodeIn As TreeNode)
        ' A null node leaves the form and its state unchanged.
        If pNode Is Nothing Then Exit Sub
        pCurrentNode = pNode
        oCurrentNode = oNodeIn
        txtName.Text = pNode.Name
        ' Shows InnerXml, so child markup is edited as raw text, not just the text value.
        txtValue.Text = pNode.InnerXml
        bAdd = False
        Label1.Text = "NodeName:"
        Label2.Text = "Value:"
        ' The node name cannot be changed in this mode.
        SetTxtNameReadOnly(True)
        bEditText = True
    End Sub

    Public Sub SetAttribute(ByVal pNode As XmlNode, ByVal pAttribute As XmlAttribute, ByVal oItemIn As ListViewItem, ByVal bAddIn As Boolean)

        pCurrentNode = pNode
        pCurrentAttribute = pAttribute
        txtName.Enabled = True
        ' With no attribute, both text boxes keep whatever they held before.
        If pAttribute IsNot Nothing Then

            txtValue.Text = pAttribute.Value
            txtName.Text = pAttribute.Name
        End If


        oCurrentItem = oItemIn
        Label1.Text = "AttributeName:"
        Label2.Text = "Value:"
        bAdd = bAddIn
        If bAdd Then
            Me.Text = "Add"
        Else
            Me.Text = "Edit"
        End If

        ' The name can be typed only when adding; when editing, it is fixed.
        SetTxtNameReadOnly(Not bAdd)
    End Sub

    Private Sub SetTxtNameReadOnly(ByVal bReadOnly As Boolean)
        txtName.ReadOnly = bReadOnly
        txtName.TabStop = Not bReadOnly
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        doSave()
    End Sub

    Private Sub doSave()
        Try

            If bEditText Then
                If Not pCurrentNode Is Nothing Then
                    ' InnerXml parses the text as markup, so it must be well-formed XML. On a
                    ' parse error the catch logs and shows it, isDirty is not set and the form stays open.
                    pCurrentNode.InnerXml = txtValue.Text
                    ' The tree node's first child shows the text. It is created when missing,
                    ' otherwise relabelled.
                    If oCurrentNode.Nodes.Count = 0 Then
                        oCurrentNode.Nodes.Add(txtValue.Text)
                    Else
                        oCurrentNode.Nodes(0).Text = txtValue.Text
                    End If

                    oCurrentNode.Nodes(0).Tag = pCurrentNode.ChildNodes(0)
                End If
            Else
                If Not pCurrentNode Is Nothing Then
                    Dim pAttribute As XmlAttribute
                    Dim pXmlElement As XmlElement
                    If Not bAdd Then
                        ' Implicit cast; a node that is not an element throws, and the catch
                        ' reports it.
                        pXmlElement = pCurrentNode
                        ' The old attribute is removed and re-set only if name or value changed,
                        ' which also covers a rename: editing id="1" to key="1" removes id and
                        ' sets key="1".
                        If txtValue.Text <> pCurrentAttribute.Value Or txtName.Text <> pCurrentAttribute.Name Then
                            pXmlElement.RemoveAttribute(pCurrentAttribute.Name)
                            pXmlElement.SetAttribute(txtName.Text, txtValue.Text)

                            oCurrentItem.Text = txtName.Text
                            oCurrentItem.SubItems(1).Text = txtValue.Text

                        End If
                        ' Propagation runs even when the attribute itself did not change.
                        If chkChildNodes.Checked Then

                            Apply2ChildNodes(pXmlElement, txtName.Text, txtValue.Text, chkAdd.Checked)
                        End If
                    Else
                        ' An empty name saves nothing, yet the form still marks the document dirty
                        ' and closes.
                        If txtName.Text <> "" Then
                            pXmlElement = pCurrentNode
                            pXmlElement.SetAttribute(txtName.Text, txtValue.Text)

                            oCurrentItem.Text = txtName.Text
                            If oCurrentItem.SubItems.Count = 1 Then
                                oCurrentItem.SubItems.Add(txtValue.Text)
                            End If
                            ' The new attribute is read back so the list item's Tag points to the
                            ' live XmlAttribute.
                            pAttribute = GetpAttributeByName(pCurrentNode, txtName.Text)
                            oCurrentItem.Tag = pAttribute
                            If chkChildNodes.Checked Then

                                Apply2ChildNodes(pXmlElement, txtName.Text, txtValue.Text, chkAdd.Checked)
                            End If
                        End If
                    End If
                End If
            End If
            ' Reached only if no step above threw.
            ApConfigXML.isDirty = True
            Me.Close()
        Catch ex As Exception
             ApConfigBasic.write2Log(Me.GetType().ToString & " " & ex.ToString())
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Walks all descendants depth-first. For &lt;a x="1"&gt;&lt;b/&gt;&lt;c x="2"/&gt;&lt;/a&gt;
    ''' with x=5 and bAddAttribute False, c becomes x="5" and b is untouched; with True, b also gets
    ''' x="5".
    ''' </summary>
    Private Sub Apply2ChildNodes(ByVal pNode As XmlNode, ByVal Name As String, ByVal Value As String, Optional ByVal bAddAttribute As Boolean = True)

        Try

            Dim pNodeList As XmlNodeList
            Dim pChildNode As XmlNode

            pNodeList = pNode.ChildNodes

            Dim pXmlElement As XmlElement
            If pNodeList IsNot Nothing Then
                If pNodeList.Count > 0 Then
                    Dim i As Int32
                    For i = 0 To pNodeList.Count - 1
                        pChildNode = pNodeList.Item(i)


                        ' Only element nodes have a non-null Attributes collection, so text and
                        ' comment nodes are skipped here but still recursed into.
                        If pChildNode.Attributes IsNot Nothing Then
                            pXmlElement = pChildNode
                            If GetpAttributeByName(pChildNode, Name) Is Nothing Then
                                If bAddAttribute = True Then

                                    pXmlElement.SetAttribute(Name, Value)
                                End If
                            Else
                                pXmlElement.RemoveAttribute(Name)
                                pXmlElement.SetAttribute(Name, Value)

                            End If
                        End If
                        If pChildNode.ChildNodes IsNot Nothing Then
                            Apply2ChildNodes(pChildNode, Name, Value, bAddAttribute)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
             ApConfigBasic.write2Log(Me.GetType().ToString & " " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Linear search returning the first attribute whose Name equals sName, or Nothing when none
    ''' matches.
    ''' </summary>
    Public Function GetpAttributeByName(ByVal pNode As XmlNode, ByVal sName As String) As XmlAttribute

        Try
            Dim pAttr As XmlAttributeCollection
            pAttr = pNode.Attributes()

            Dim pXmlAttr As XmlAttribute
            Dim pAttrItem As XmlAttribute = Nothing

            For Each pXmlAttr In pAttr
                If pXmlAttr.Name = sName Then
                    pAttrItem = pXmlAttr
                    Exit For
                End If
            Next

            Return pAttrItem
        Catch ex As Exception
            ApConfigBasic.write2Log(Me.GetType().ToString & " " & ex.ToString())
        End Try
    End Function


End Class
