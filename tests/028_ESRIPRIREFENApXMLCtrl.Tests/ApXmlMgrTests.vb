' Tests an XML configuration manager, its key/value collection, the forms that view and edit node
' attributes and text, and two file and enum helpers, with each test building its own data. File
' tests use paths from TempFile, so runs never share a folder. Form tests show real forms and call
' Application.DoEvents before finding controls by name with Controls.Find. Code that may open a
' modal message box runs inside WithDialogsClosed, which closes each dialog and records its
' caption so the test neither hangs nor misses it. ApConfigXML.isDirty is shared static state,
' reset before a test asserts on it.
Imports System.Windows.Forms
Imports System.Xml
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApXMLCtrl

Public Class ApXmlMgrTests
    ''' <summary>
    ''' Several tests rely on these exact values: ProgParams has three attributes, in the order
    ''' TagName, DEBUG ("1") and LOGFILE ("ap.log").
    ''' </summary>
    Private Const Config As String = "<Config TagName=""Config""><ProgParams TagName=""ProgParams"" DEBUG=""1"" LOGFILE=""ap.log"" /></Config>"

    Private Shared Function TempFile(name As String) As String
        ' A new GUID-named folder is made on each call, so two files from one test sit in separate
        ' folders; nothing here deletes them.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "apxml_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return IO.Path.Combine(dir, name)
    End Function

    <Fact>
    Public Sub ApXmlMgr_ReadsAddsAndWritesNodes()
        Dim sIn As String = TempFile("config.xml")
        IO.File.WriteAllText(sIn, Config)
        Dim m As New ApXmlMgr
        m.LoadXml(sIn)
        ' GetNodeByName is called here with a bare name and later with a slash path
        ' ("Config/ProgParams/UniqueID"); both forms must find the node.
        Dim pNode As XmlNode = m.GetNodeByName("ProgParams")
        Assert.Equal("1", m.GetAttributeValue(pNode, "DEBUG"))

        Dim d As New dCollection
        d.Add("HYDROID", "IDNAME")
        Assert.NotNull(m.InsertNodeWithFullPath("Config/ProgParams/UniqueID", d))
        Dim sOut As String = TempFile("saved.xml")
        ' The document is saved and reloaded into a second manager to check that the inserted node
        ' and the original attributes both survive the round trip through the file.
        m.Save(sOut)

        Dim m2 As New ApXmlMgr
        m2.LoadXml(sOut)
        Dim pAdded As XmlNode = m2.GetNodeByName("Config/ProgParams/UniqueID")
        Assert.Equal("HYDROID", m2.GetAttributeValue(pAdded, "IDNAME"))
        Assert.Equal("ap.log", m2.GetAttributeValue(m2.GetNodeByName("ProgParams"), "LOGFILE"))
    End Sub

    <Fact>
    Public Sub ApXmlMgr_MissingNode_IsNothing_MissingFile_IsReportedAndLeavesAnEmptyDocument()
        Dim m As New ApXmlMgr
        m.XMLDoc.LoadXml(Config)
        Assert.Null(m.GetNodeByName("NoSuchNode"))

        Dim shown As New List(Of String)
        Dim sMissing As String = TempFile("missing.xml")
        ' Loading a missing file must show exactly one modal dialog and return a document with no
        ' root element.
        Dim doc As XmlDocument = WithDialogsClosed(shown, Function() New ApXmlMgr().LoadXml(sMissing))
        Assert.Single(shown)
        Assert.Null(doc.DocumentElement)
    End Sub

    <Fact>
    Public Sub FrmViewAndFrmEdit_OpenOnAConfigNode_AndEditAnAttribute()
        Dim doc As New XmlDocument
        doc.LoadXml(Config)
        Dim pNode As XmlNode = doc.SelectSingleNode("//ProgParams")
        Using fView As New frmView
            fView.FilllvwInfo(pNode, New TreeNode("ProgParams"))
            fView.Show()
            Application.DoEvents()
            Dim lvw As ListView = CType(fView.Controls.Find("lvwInfo", True)(0), ListView)
            Assert.Equal("Attributes of ProgParams", fView.Text)
            ' The three attribute rows follow attribute order, so DEBUG is at index 1.
            Assert.Equal(3, lvw.Items.Count)
            Assert.Equal("DEBUG", lvw.Items(1).Text)
            Assert.Equal("1", lvw.Items(1).SubItems(1).Text)

            ' Cleared first, so the later True can only come from the edit.
            ApConfigXML.isDirty = False
            Using fEdit As New frmEdit
                ' The list item is passed as well, so clicking OK updates both the attribute and
                ' the list row, as asserted after the Using block.
                fEdit.SetAttribute(pNode, pNode.Attributes("DEBUG"), lvw.Items(1), False)
                fEdit.Show(fView)
                Application.DoEvents()
                CType(fEdit.Controls.Find("txtValue", True)(0), TextBox).Text = "3"
                CType(fEdit.Controls.Find("btnOK", True)(0), Button).PerformClick()
                Assert.False(fEdit.Visible)
            End Using
            Assert.Equal("3", pNode.Attributes("DEBUG").Value)
            Assert.Equal("3", lvw.Items(1).SubItems(1).Text)
            Assert.True(ApConfigXML.isDirty)
        End Using
    End Sub

    <Fact>
    Public Sub ApXmlMgr_WorksInTheDocumentItIsGiven_KeepsTheCallersAttributes_AndMergesIntoItsOwnDocument()
        Dim m As New ApXmlMgr
        m.XMLDoc.LoadXml(Config)
        Dim other As New XmlDocument
        other.LoadXml("<Config TagName=""Config"" />")
        ' The missing section is created in the document passed in, not in the manager's own
        ' XMLDoc.
        Assert.NotNull(m.GetSectionNode("Config/MapViews", other))
        Assert.NotNull(other.SelectSingleNode("Config/MapViews"))
        Assert.Null(m.XMLDoc.SelectSingleNode("Config/MapViews"))

        Dim d As New dCollection
        d.Add("HYDROID", "IDNAME")
        Assert.Equal("HYDROID", m.GetAttributeValue(m.InsertNode("Config", "UniqueID", True, XmlNodeType.Element, d), "IDNAME"))

        Dim src As New XmlDocument
        src.LoadXml("<Config TagName=""Config""><Tools TagName=""Tools"" /></Config>")
        m.MergeAll(src, Nothing)
        Assert.NotNull(m.XMLDoc.SelectSingleNode("Config/Tools"))
    End Sub

    <Fact>
    Public Sub DCollection_AddUnderAKeyAlreadyThere_ReturnsFalseAndKeepsTheFirstValue()
        Dim d As New dCollection
        Assert.True(d.Add("HYDROID", "IDNAME"))
        ' A second Add under an existing key returns False and leaves the first value in place.
        Assert.False(d.Add("OTHER", "IDNAME"))
        Assert.Equal("HYDROID", d.GetValue("IDNAME"))
    End Sub

    <Fact>
    Public Sub FrmEdit_SavingTheTextOfANodeWithChildElements_KeepsThem()
        Dim doc As New XmlDocument
        ' Note holds mixed content; pressing OK without changes must keep the child element and
        ' the escaped ampersand, and must show no dialog.
        doc.LoadXml("<Config><Note>keep <b>this</b> &amp; that</Note></Config>")
        Dim pNode As XmlNode = doc.SelectSingleNode("//Note")
        Dim shown As New List(Of String)
        Using fEdit As New frmEdit
            fEdit.SetNodeText(pNode, New TreeNode("Note"))
            fEdit.Show()
            Application.DoEvents()
            ' If OK raised a message box, it would be closed and recorded here instead of blocking
            ' the test.
            WithDialogsClosed(shown, Function()
                                         CType(fEdit.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                         Return True
                                     End Function)
            Assert.False(fEdit.Visible)
        End Using
        Assert.Empty(shown)
        Assert.Equal("keep <b>this</b> &amp; that", pNode.InnerXml)
    End Sub

    <Fact>
    Public Sub WriteList2File_WithAShorterList_LeavesOnlyTheNewLines_AndAnUnknownEnumNameIsNothing()
        Dim sFile As String = TempFile("list.txt")
        ApConfigBasic.WriteList2File(sFile, New List(Of String) From {"first line", "second line", "third line"})
        ' Reading back only "only" proves the second write replaces the whole longer file.
        ApConfigBasic.WriteList2File(sFile, New List(Of String) From {"only"})
        Assert.Equal(New List(Of String) From {"only"}, ApConfigBasic.ReadFile2List(sFile))
        Assert.Null(ApConfigBasic.EnumGetValue(GetType(DayOfWeek), "NoSuchDay"))
    End Sub

    ' Runs work on this thread while a timer closes each modal dialog it opens (the code's own
    ' message boxes), recording each dialog's caption.
    Private Shared Function WithDialogsClosed(Of T)(shown As List(Of String), work As Func(Of T)) As T
        ' A Windows Forms timer ticks through the message loop, which a modal dialog keeps
        ' pumping, so Tick still runs while work is blocked inside it.
        Using tmr As New Timer With {.Interval = 200}
            AddHandler tmr.Tick,
                Sub()
                    ' OpenForms is copied first because closing a form changes that collection
                    ' during the loop.
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        If f.Modal Then
                            shown.Add(f.Text)
                            f.Close()
                        End If
                    Next
                End Sub
            tmr.Start()
            ' The timer keeps running until work returns, then the Using block disposes it.
            Return work()
        End Using
    End Function
End Class
