Option Explicit On
Imports System
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Soap

''' <summary>
''' Wraps one XmlDocument, created in the constructor. Most members take an optional document and
''' fall back to this in-memory one when it is Nothing.
''' </summary>
<System.Runtime.InteropServices.ProgId("ApXmlMgr")> Public Class ApXmlMgr
    Public sXMLFileName As String
    Const K_S = "/"

    Private bLoaded As Boolean  'flag to indicate if there is an existing configuration
    Private strURL As String
    Private oXMLDoc As XmlDocument
    ''' <summary>
    ''' Replacing the document here changes the default target of every member that takes an
    ''' optional document.
    ''' </summary>
    Public Property XMLDoc() As XmlDocument
        Get
            Return oXMLDoc
        End Get
        Set(ByVal value As XmlDocument)
            oXMLDoc = value
        End Set
    End Property
    Public Function GetSeperator() As String
        Dim pStr As String = K_S
        GetSeperator = pStr
    End Function
    Public ReadOnly Property TotalNodes(Optional ByVal oDomIn As XmlDocument = Nothing) As Integer
        Get
            Dim oDoc As System.Xml.XmlDocument
            Dim mxln As XmlNodeList = Nothing
            Dim nTotalNodes As Integer
            nTotalNodes = -1
            If Not oDomIn Is Nothing Then
                oDoc = oDomIn
            Else
                oDoc = oXMLDoc
            End If
            If Not oDoc Is Nothing Then
                mxln = oDoc.SelectNodes("//*")
                If Not mxln Is Nothing Then
                    nTotalNodes = mxln.Count
                End If
            End If
            TotalNodes = nTotalNodes
        End Get
    End Property
    ''' <summary>
    ''' Sums the ChildNodes counts of every match, so text, comment and element children all count.
    ''' Any error returns -1.
    ''' </summary>
    Public ReadOnly Property TotalNodesByName(ByVal sNodeName As String, Optional ByVal oDomIn As XmlDocument = Nothing) As Integer
        Get
            Dim oDoc As XmlDocument
            Dim mxlnChild As XmlNodeList = Nothing
            Dim mxln As XmlNodeList = Nothing
            Dim mNode As XmlNode
            Dim nTotalNodes As Integer
            Dim j As Integer, k As Integer
            nTotalNodes = -1
            On Error GoTo Exit_Here
            If Not oDomIn Is Nothing Then
                oDoc = oDomIn
            Else
                oDoc = oXMLDoc
            End If
            If Not oDoc Is Nothing Then
                ' The "//" prefix is added unless the name already contains "//" anywhere. So "a"
                ' becomes "//a", while "a//b" is left as it is.
                If InStr(sNodeName, "//") = 0 Then
                    sNodeName = "//" & sNodeName
                End If
                mxln = oDoc.SelectNodes(sNodeName)
                If Not mxln Is Nothing Then
                    nTotalNodes = 0
                    For k = 0 To mxln.Count - 1
                        mNode = mxln.Item(k)
                        If Not mNode Is Nothing Then
                            mxlnChild = mNode.ChildNodes
                            If Not mxlnChild Is Nothing Then
                                nTotalNodes = nTotalNodes + mxlnChild.Count
                            End If
                        End If
                    Next k
                End If
            End If
            TotalNodesByName = nTotalNodes
            Exit Property
Exit_Here:
            TotalNodesByName = -1
            oDoc = Nothing
        End Get
    End Property
    ' ==============================================================================
    ' Purpose:     Load an XML file into memory.
    ' In:          sFileName -- file path
    ' Out:         Resulting XML document.
    '=============================================================================
    Public Function LoadXml(ByRef sFileName As String) As XmlDocument
        ' Loading replaces the content of the same XmlDocument object, so anyone holding XMLDoc
        ' sees the new content. On failure a message box is shown and the document object is still
        ' returned, so the return value does not signal failure.
        Dim nIndex As Int16

        Try
            ' Create the XML document.
            If oXMLDoc Is Nothing Then oXMLDoc = New XmlDocument
            If InStr(LCase(sFileName), "http://") > 0 Or InStr(LCase(sFileName), "https://") > 0 Or InStr(LCase(sFileName), "file:///") > 0 Then
                oXMLDoc.Load(sFileName)
            Else
                nIndex = InStr(sFileName, "///")
                If nIndex > 0 Then
                    sFileName = Right(sFileName, Len(sFileName) - (nIndex + 2))
                End If
                oXMLDoc.Load("file:///" & sFileName)
            End If
        Catch e As System.Exception
            MsgBox("LoadXML -123" & vbCrLf & e.ToString)
        End Try

        Return oXMLDoc
    End Function
    ''' <summary>
    ''' Called from the constructor, so oXMLDoc is never Nothing after construction unless it is set
    ''' through XMLDoc.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        oXMLDoc = New XmlDocument
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        oXMLDoc = Nothing
    End Sub
    '=============================================================================
    ' Purpose:      Saves the output XML file;
    ' In:           sFileName -- file path
    '               oDomIn -- XML file in memory currently
    '        
    ' Out:          An XML file
    '=============================================================================
    Public Sub Save(ByRef sFileName As String, Optional ByRef oDomIn As XmlDocument = Nothing)
        ' Exceptions are discarded, so a failed write gives the caller no signal. An empty name
        ' writes "XMLTest.xml" relative to the current directory.
        Dim oDoc As XmlDocument
        Try
            If Not oDomIn Is Nothing Then
                oDoc = oDomIn
            Else
                oDoc = oXMLDoc
            End If
            If sFileName <> "" Then
                If Not oDoc Is Nothing Then
                    oDoc.Save(sFileName)
                End If
            Else
                oDoc.Save("XMLTest.xml")
            End If
            Exit Sub
        Catch e As System.Exception
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Only direct children are searched. The attribute name must match exactly, including any
    ''' prefix. The value is compared upper-cased unless bCaseSensitive is set. Any error leaves the
    ''' list as built so far, so a Nothing node gives an empty list.
    ''' </summary>
    Public Function GetChildNodesByAttributeValue(ByVal oXMLNode As XmlNode, ByVal sAttributeName As String, ByVal sValue As String, Optional bCaseSensitive As Boolean = False) As List(Of XmlNode)

        Dim oChildNodeList As List(Of XmlNode) = New List(Of XmlNode)
        Dim value As String
        Try
            If Not bCaseSensitive Then
                sValue = sValue.ToUpper()
            End If
            For Each pChildNode As XmlNode In oXMLNode.ChildNodes
                If Not pChildNode.Attributes Is Nothing Then
                    If pChildNode.Attributes.Count > 0 Then
                        For Each pAttrib As XmlAttribute In pChildNode.Attributes
                            Try
                                If pAttrib.Name = sAttributeName Then
                                    If Not bCaseSensitive Then
                                        value = pAttrib.Value.ToUpper()
                                    Else
                                        value = pAttrib.Value
                                    End If
                                    If value = sValue Then
                                        oChildNodeList.Add(pChildNode)
                                        ' Stops scanning this child's attributes after a match, so
                                        ' each child is added at most once.
                                        Exit For
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        Return oChildNodeList
    End Function
    '=============================================================================
    ' Purpose:      Loops thru DOM and finds node based
    '               on given attribute and value; 
    ' In:           RootSection - node path
    '               sAttributeName - attribute to look for
    '               sAttributeValue - value to match attribute on
    '        
    ' Out:          null | XMLNode object if match is found
    '=============================================================================
    Public Function GetNodeByAttributeValue(ByVal RootSection As String, ByRef sAttributeName As String, ByRef sValue As String) As XmlNode
        ' Returns the first match in document order, or Nothing. Only the search value is trimmed,
        ' so an attribute value with surrounding spaces does not match. UCase on both sides makes
        ' the comparison case-insensitive.
        Dim oRootNodeList As XmlNodeList
        Dim i As Integer
        Dim oRoot As XmlNode
        Dim attribs As XmlNamedNodeMap
        Dim oAttrib As XmlAttribute
        Dim sval1 As String

        If RootSection = "" Then
            RootSection = "//*"
        End If
        GetNodeByAttributeValue = Nothing
        Try
            ' A section without "//" is searched for anywhere in the document.
            RootSection = IIf(InStr(RootSection, "//") = 0, "//" & RootSection, RootSection)
            sval1 = UCase(Trim(sValue))
            If Not oXMLDoc Is Nothing Then
                oRootNodeList = oXMLDoc.SelectNodes(RootSection)
                GetNodeByAttributeValue = Nothing
                If Not oRootNodeList Is Nothing Then
                    If oRootNodeList.Count > 0 Then
                        For i = 0 To oRootNodeList.Count - 1
                            oRoot = oRootNodeList.Item(i)
                            If Not oRoot Is Nothing Then
                                If Not oRoot.Attributes Is Nothing Then
                                    attribs = oRoot.Attributes
                                    If Not attribs Is Nothing Then
                                        oAttrib = attribs.GetNamedItem(sAttributeName)
                                        If Not oAttrib Is Nothing Then
                                            If UCase(oAttrib.Value) = sval1 Then
                                                GetNodeByAttributeValue = oRoot
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next i
                    End If
                End If
            End If
        Catch e As Exception
        End Try

        Return GetNodeByAttributeValue

    End Function
    Public Function GetNodesByAttributeValue(ByVal RootSection As String, ByRef sAttributeName As String, ByRef sValue As String) As Collection
        ' Returns a 1-based VB Collection of all matches in document order. It is Nothing when the
        ' query fails (the error is logged) and empty when nothing matches.
        Dim oRootNodeList As XmlNodeList
        Dim nLen As Integer
        Dim i As Integer
        Dim oRoot As XmlNode
        Dim attribs As XmlNamedNodeMap
        Dim oAttrib As XmlAttribute
        Dim NodeCol As Collection = Nothing
        Dim sVal1 As String

        If RootSection = "" Then
            RootSection = "//*"
        End If

        RootSection = IIf(InStr(RootSection, "//") = 0, "//" & RootSection, RootSection)

        Try
            sVal1 = UCase(Trim(sValue))
            oRootNodeList = oXMLDoc.SelectNodes(RootSection)

            NodeCol = New Collection
            If Not oRootNodeList Is Nothing Then
                nLen = oRootNodeList.Count
                If nLen > 0 Then
                    For i = 0 To nLen - 1
                        oRoot = oRootNodeList.Item(i)
                        If Not oRoot Is Nothing Then
                            attribs = oRoot.Attributes
                            If Not attribs Is Nothing Then
                                oAttrib = attribs.GetNamedItem(sAttributeName)
                                If Not oAttrib Is Nothing Then
                                    If UCase(oAttrib.Value) = sVal1 Then
                                        NodeCol.Add(oRoot)
                                    End If
                                End If
                            End If
                        End If
                    Next i
                End If
            End If
        Catch e As Exception
            ApConfigBasic.write2Log("GetNodesByAttributeValue,-265 " & e.Message, False)
        End Try
        Return NodeCol

    End Function
    '=============================================================================
    ' Purpose:      Retrieve child nodes by name
    ' In:           pNode -- XMLNode object
    '               sName -- string representation of child node name.
    '        
    ' Out:          XMLNodeList object for the given parameters
    '=============================================================================
    Public Function GetChildNodesByName(ByRef pNode As XmlNode, ByRef sName As String) As XmlNodeList
        ' sName is an XPath expression relative to pNode, so a path such as "a/b" reaches below
        ' the direct children.
        Try
            GetChildNodesByName = pNode.SelectNodes(sName)
        Catch e As Exception
            GetChildNodesByName = Nothing
        End Try
    End Function
    '=============================================================================
    ' Purpose:      Returns a single child node using a given name
    ' In:           pNode -- XMLNode
    '               sName -- string
    '        
    ' Out:          XMLNode object
    '=============================================================================
    Public Function GetChildNodeByName(ByRef pNode As XmlNode, ByRef sName As String, Optional ByRef bCaseSensitive As Boolean = True) As XmlNode
        Dim pChildNodeList As XmlNodeList
        Dim nLen As Integer
        Dim j As Integer
        Dim mNode As XmlNode
        Dim sLocalName As String
        Dim sMatchName As String
        Dim pRetNode As XmlNode

        pRetNode = Nothing
        sMatchName = sName
        If Not bCaseSensitive Then
            sMatchName = UCase(Trim(sMatchName))
        End If

        Try
            If Not pNode Is Nothing Then
                If pNode.HasChildNodes Then
                    pChildNodeList = pNode.ChildNodes
                    nLen = pChildNodeList.Count
                    If nLen > 0 Then
                        For j = 0 To nLen - 1
                            mNode = pChildNodeList.Item(j)
                            sLocalName = mNode.LocalName
                            If Not bCaseSensitive Then
                                sLocalName = UCase(Trim(sLocalName))
                            End If
                            ' There is no exit on a match, so the last matching direct child wins.
                            If sLocalName = sMatchName Then
                                pRetNode = mNode
                            End If
                        Next j
                    End If
                End If
            End If
            ' The fallback uses the original, untrimmed sName as XPath. That lookup is
            ' case-sensitive and can reach deeper than the direct children.
            If pRetNode Is Nothing Then
                If Not pNode Is Nothing Then
                    pRetNode = pNode.SelectSingleNode(sName)
                End If
            End If

        Catch e As Exception
            ApConfigBasic.write2Log("GetChildNodeByName,-330" & e.Message, False)
        End Try
        Return pRetNode
    End Function

    Public Function GetNodeByName(ByRef sNodeNameIn As String, _
                                  Optional ByRef oDomIn As XmlDocument = Nothing) As XmlNode
        Dim pTopicNodes As XmlNodeList
        Dim oNode As XmlNode = Nothing
        Try
            Dim NodeName As String = sNodeNameIn
            Dim oDoc As XmlDocument
            If oDomIn Is Nothing Then
                oDoc = oXMLDoc
            Else
                oDoc = oDomIn
            End If

            pTopicNodes = GetNodesByName(NodeName, oDoc)
            ' If GetNodesByName fails it returns Nothing. The Count call then throws, and the
            ' catch returns Nothing.
            If pTopicNodes.Count > 0 Then
                oNode = pTopicNodes.Item(0)
            End If

        Catch e As Exception
            ApConfigBasic.write2Log("GetNodeByName,-361 " & e.Message, False)
        End Try
        Return oNode
    End Function
    '=============================================================================
    ' Purpose:     Returns a list of Nodes based on the given name
    ' In:          sNodeNameIn -- string pertaining to the name desired
    '              
    ' Out:         nNodes -- XMLNodeList object representing the desired nodes
    '=============================================================================
    Public Function GetNodesByName(ByRef sNodeNameIn As String, _
                                   Optional ByRef oDomIn As XmlDocument = Nothing) As XmlNodeList
        Dim pNodeList As XmlNodeList = Nothing
        Dim oDoc As XmlDocument
        Dim NodeName As String = sNodeNameIn

        Try
            If Not oDomIn Is Nothing Then
                oDoc = oDomIn
            Else
                oDoc = oXMLDoc
            End If

            ' "a" becomes "//a", "/a" also becomes "//a", and "//a" stays as it is. A leading
            ' single slash therefore does not anchor the search at the root; matching elements
            ' anywhere in the document are returned.
            If Left(NodeName, 2) <> "//" Then
                If Left(NodeName, 1) = "/" Then
                    NodeName = "/" & NodeName
                Else
                    NodeName = "//" & NodeName
                End If
            End If

            ' Example: "/root/child/" ends up as "//root/child".
            NodeName = IIf(Right(NodeName, 1) = "/", Mid(NodeName, 1, Len(NodeName) - 1), NodeName)

            ''For this globally namespaced XML load:
            ''<applicationConfiguration xmlns="Y">
            ''<TagName TagName="Node" Name="Node" AliasName="Node">Expected Value</TagName>
            ''</applicationConfiguration>

            ''You need to use XmlNamespaceManager instead of XmlNameTable otherwise the "dummy" prefix will appear somewhere
            ''in the XML doc itself hence shows up in XSLT.  The only option seems also to be to copy the namespaces to the
            ''XPathNavigator not those of the XmlDocument.

            If NodeName.Contains(":") Then
                ' Prefix bindings are read by re-parsing oDoc's OuterXml on each call. The
                ' query itself then runs against oDoc.
                Dim xmlnstable As System.Xml.NameTable = oDoc.NameTable
                Dim xmlnsManager As XmlNamespaceManager = New XmlNamespaceManager(xmlnstable)

                Dim xpStrDoc As XPathDocument = New XPathDocument(New StringReader(oDoc.OuterXml))

                Dim xpNavi As XPathNavigator = xpStrDoc.CreateNavigator
                ' The navigator stops at the document element, so only prefixes in scope there are
                ' registered, including the built-in xml prefix. Prefixes declared on deeper
                ' elements are unknown to the query.
                xpNavi.MoveToFollowing(XPathNodeType.Element)
                Dim nmspaces As IDictionary = xpNavi.GetNamespacesInScope(XmlNamespaceScope.All) ' it's the same as GetNamespacesOnNode function

                For Each pr As String In nmspaces.Keys
                    xmlnsManager.AddNamespace(pr, nmspaces(pr))
                Next

                pNodeList = oDoc.SelectNodes(NodeName, xmlnsManager)
            Else
                pNodeList = oDoc.SelectNodes(NodeName)
            End If


        Catch
            pNodeList = Nothing
        End Try

        Return pNodeList
    End Function
    '=============================================================================
    ' Purpose:      Merging will "update" nodes; with that comes some
    '               assumptions when updating
    '               1) We want all the attributes of the Source
    '                  to overwrite the Existing Target
    '               2) If the source has CHILDREN that do not exist in our
    '                  in-memory DOM, then add them to the in-memory doc
    ' In:           targetNode -- XMLNode object representing the resident node
    '                               that will essentially be updated
    '               "KeyName" -- The name of the attribute which we will
    '                            compare by value in order to decide
    '                            whether to update or insert a NEW node
    '                            This value like the value of "BuildType"
    '                            is assumed to be CaseSensitive (the same)
    '               sourceNode -- XMLNode object representing the node 
    '               in the source document which has a newer value                               
    ' Out:         Not valid; value shows up within doc object 
    '=============================================================================
    Public Sub UpdateNodes(ByRef TargetNode As XmlNode, _
                           ByRef SourceNode As XmlNode, _
                           Optional ByVal KeyName As String = "TagName")

        ' Source attributes overwrite target attributes of the same qualified name, and missing
        ' ones are added, which requires TargetNode to be an element. Each source child is matched
        ' to the first target child with an equal KeyName value and merged recursively. Unmatched
        ' children are appended.
        Dim found As Boolean
        Dim bInsertNode As Boolean
        Dim i As Short, j As Short, nTargetLen As Short, nSourceLen As Short
        Dim pTgtNode As XmlNode, pSrcNode As XmlNode
        Dim pTgtNodeList As XmlNodeList, pSrcNodeList As XmlNodeList
        Dim KeyValue As String, sVal As String

        bInsertNode = False
        If Not TargetNode Is Nothing Then
            'First update the attributes of the resident Node
            'always assuming that the source node holds the
            'latest attribute values
            If Not TargetNode.Attributes Is Nothing AndAlso Not SourceNode.Attributes Is Nothing Then
                nTargetLen = TargetNode.Attributes.Count
                nSourceLen = SourceNode.Attributes.Count
                If nSourceLen > 0 Then
                    For i = 0 To nSourceLen - 1
                        If nTargetLen > 0 Then
                            For j = 0 To nTargetLen - 1
                                If SourceNode.Attributes(i).Name = TargetNode.Attributes(j).Name Then
                                    'DE 76 changes
                                    found = True
                                    TargetNode.Attributes(j).Value = SourceNode.Attributes(i).Value
                                    Exit For
                                Else
                                    found = False
                                End If
                            Next j
                            'DE 76 changes
                            If Not found Then
                                CType(TargetNode, XmlElement).SetAttribute(SourceNode.Attributes(i).Name, SourceNode.Attributes(i).Value)
                            End If
                        Else 'DE 76
                            CType(TargetNode, XmlElement).SetAttribute(SourceNode.Attributes(i).Name, SourceNode.Attributes(i).Value)

                        End If
                    Next i
                End If
            End If

            If SourceNode.HasChildNodes Then
                pSrcNodeList = SourceNode.ChildNodes
                If TargetNode.HasChildNodes Then
                    pTgtNodeList = TargetNode.ChildNodes
                    'ensure childnodes are different - should be same nodetype name
                    ' but different bldType values

                    For Each pSrcNode In pSrcNodeList
                        For Each pTgtNode In pTgtNodeList
                            KeyValue = GetAttributeValue(pSrcNode, KeyName)
                            sVal = GetAttributeValue(pTgtNode, KeyName)
                            ' Nodes lacking the KeyName attribute, including text nodes, both give
                            ' "" and so match each other here.
                            If KeyValue = sVal Then
                                Call UpdateNodes(pTgtNode, pSrcNode, KeyName)
                                bInsertNode = False
                                Exit For
                            Else
                                bInsertNode = True
                            End If
                        Next
                        If bInsertNode Then
                            TargetNode.AppendChild(TargetNode.OwnerDocument.ImportNode(pSrcNode, True))
                        End If
                    Next
                Else : 'insert the source childnodes into oDoc
                    For Each pSrcNode In pSrcNodeList
                        TargetNode.AppendChild(TargetNode.OwnerDocument.ImportNode(pSrcNode, True))
                    Next
                End If
            End If
        End If

    End Sub
    '=============================================================================
    ' Purpose:      Merge two Xml Documents.  The design of normal merge is to update
    '               the resident document rather than the incoming.
    '               Any additional sections parsed from the incoming document will
    '               be appended to the resident document.
    ' In:           oXmlDocIn-- XMLDoc object to be merged into the existing one.
    '               oExistingDom -- XMLDoc object that is updated; defaults to the
    '               in-memory document.
    '               KeyName -- attribute used to match nodes.
    ' Out:          Not valid; the resident XMLDoc is modified in memory
    '=============================================================================
    Public Sub Merge(ByRef oXmlDocIn As XmlDocument, _
                     Optional ByRef oExistingDom As XmlDocument = Nothing, _
                     Optional ByRef KeyName As String = "TagName")
        ' Only the two document elements are passed on, so the incoming root's attributes
        ' overwrite the resident root's. There is no error handling here, so a missing document or
        ' root surfaces as an exception.
        Dim oDoc As XmlDocument
        Dim nodeTarget As XmlNode
        Dim nodeSource As XmlNode

        If Not oExistingDom Is Nothing Then
            oDoc = oExistingDom
        Else
            oDoc = oXMLDoc
        End If
        nodeTarget = oDoc.DocumentElement
        nodeSource = oXmlDocIn.DocumentElement
        Call UpdateNodes(nodeTarget, nodeSource, KeyName)

    End Sub
    '=============================================================================
    ' Purpose:      Return the full path (using xpath syntax) for the given node, 
    '               by recursing the parent nodes.
    ' In:           pNode --desired node
    ' Out:          A string representation of the full path
    '               Eg. master/rootNode/childNode/thisNode
    '=============================================================================
    Public Function GetFullPath(ByRef pNode As XmlNode) As String
        ' Names are joined with "/" and the document node adds nothing, so a path starts with the
        ' root element name, e.g. "cfg/Tools/Tool". No positions are included, so the path may
        ' select several nodes. A node without a parent yields "", so inside a detached subtree
        ' the path starts below its top node. Attribute nodes also have no parent and yield "".
        Dim theParentName As String
        Dim theFullPath As String
        Dim pParentNode As XmlNode

        If pNode Is Nothing Then
            theFullPath = ""
            Return theFullPath
        End If

        theParentName = pNode.Name

        If LCase(theParentName) = "#document" Then
            theFullPath = ""
        Else
            pParentNode = pNode.ParentNode
            If pParentNode Is Nothing Then
                theFullPath = ""
            Else
                Dim theChildName As String
                theChildName = GetFullPath(pParentNode)
                theFullPath = IIf(theChildName = "", theParentName, theChildName & "/" & theParentName)
            End If
        End If
        Return theFullPath

    End Function
    '=============================================================================
    ' Purpose:      Creates and/or Inserts nodes into the in-memory DOM; 
    '               this function provides the calling module with an option
    '               of re-writing an already existing node.  This is important
    '               so that we only have ONE un-ambigious tag name to reference.
    '               Note: This function is similar to InsertNodeUnder() and 
    '               CreateNode(), two newly introduced functions. This will be 
    '               eventually deprecated.
    ' In:           strPath2ParentNode - parent node to append the new node to.
    '               sNodeName - name of the node to create and/or append.
    '               bOverwrite - ability to re-write an already existing node. 
    '               intNodeType -- the node type of the node we are inserting.
    '               oDomIn -- XML document
    ' Out:          XMLNode object
    '=============================================================================

    Public Function InsertNode(ByRef strPath2ParentNode As String, _
                            ByRef sNodeName As String, _
                            ByRef bOverwrite As Boolean, _
                            Optional ByRef NodeType As XmlNodeType = XmlNodeType.Element, _
                            Optional ByRef dNodeAttributes As dCollection = Nothing, _
                           Optional ByRef oDomIn As XmlDocument = Nothing, _
                            Optional NameSpaceURI As String = "") As XmlNode
        ' Returns the existing node unchanged when bOverwrite is False; otherwise it returns the
        ' new or updated node. Returns Nothing on any error.
        Dim xDoc As XmlDocument
        Dim rootNode As XmlNode
        Dim aNode As XmlNode
        Dim attribKey As String
        Dim attribValue As String
        Dim xe As XmlElement
        Dim lstNodes() As String
        Dim strNodeName As String

        Try
            If Not oDomIn Is Nothing Then
                xDoc = oDomIn
            Else
                xDoc = oXMLDoc
            End If

            If strPath2ParentNode <> "" Then
                ' strPath2ParentNode is ByRef, so the trailing slash is also removed from the
                ' caller's string.
                strPath2ParentNode = IIf(Right(strPath2ParentNode, 1) = "/", Left(strPath2ParentNode, Len(strPath2ParentNode) - 1), strPath2ParentNode)
                rootNode = xDoc.SelectSingleNode(strPath2ParentNode)
            Else
                rootNode = Nothing
            End If

            ' A parent path that selects nothing falls back to the document element, so the node
            ' is placed under the root instead of the call failing.
            If rootNode Is Nothing Then rootNode = xDoc.DocumentElement


            'get the node by path - check for existence of node
            If strPath2ParentNode = "" Then
                ' With no parent path the name is resolved from the document node, so a plain name
                ' only finds the document element itself. Any other name is created under the
                ' document element.
                aNode = xDoc.SelectSingleNode(sNodeName)
            Else
                aNode = xDoc.SelectSingleNode(strPath2ParentNode & "/" & sNodeName)
            End If

            If aNode Is Nothing Then
                ' A name may carry one predicate, as in Item[@TagName='X']. The element is then
                ' created as Item, and the predicate is reduced to a name and value pair (TagName,
                ' X) that is added to dNodeAttributes. A predicate that does not split at "=" into
                ' exactly two parts adds no attribute.
                lstNodes = sNodeName.Split("[".ToCharArray)
                strNodeName = lstNodes(0)
                If lstNodes.Length > 1 Then
                    Try
                        lstNodes = lstNodes(1).Replace("@", "").Replace("'", "").Replace("""", "").Replace("]", "").Split("=".ToCharArray)
                        If lstNodes.Length = 2 Then
                            If dNodeAttributes Is Nothing Then
                                dNodeAttributes = New dCollection
                            End If
                            dNodeAttributes.Add(Trim(lstNodes(1)), Trim(lstNodes(0)))
                        End If

                    Catch ex As Exception
                        dNodeAttributes = Nothing
                    End Try
                End If
                aNode = xDoc.CreateNode(NodeType, strNodeName, NameSpaceURI)
            Else
                If bOverwrite = False Then
                    Return aNode
                End If
            End If

            'now introduce any attributes to the node being created/or inserted
            If Not dNodeAttributes Is Nothing Then
                xe = CType(aNode, XmlElement)
                For Each attribKey In dNodeAttributes.ReturnKeys
                    attribValue = dNodeAttributes.GetValueString(attribKey, "")
                    xe.SetAttribute(attribKey, attribValue)
                Next attribKey
            End If

            ' For an existing node (bOverwrite True), this append moves it from its current place
            ' to the last child of rootNode, after its attributes have been set.
            rootNode.AppendChild(aNode)

        Catch e As Exception
            aNode = Nothing
        End Try
        Return aNode
    End Function
    '=============================================================================
    ' Purpose:      Simpler function to insert a Node in the in-memory DOM.
    ' In:           pParentNode -- string representing the parent Node.
    '               pNode -- string representing the node you are inserting.
    '               bClone -- boolean value representing whether we should clone
    '                         node object which could either be represented as the same 
    '                         Doc (for intra-document insertion) OR we can import a Node
    '                         object from a different DOM.
    'pDocOfParentNode -- Xml Doc object containing the Node you are inserting into.
    ' Out:          XMLNode object
    '=============================================================================
    Public Function InsertNodeUnder(ByRef pParentNode As XmlNode, _
                                    ByRef pNode As XmlNode, _
                                    Optional ByRef bClone As Boolean = True, _
                                    Optional pDocOfParentNode As XmlDocument = Nothing, _
                                    Optional pNodeRef As XmlNode = Nothing, _
                                    Optional IsAfter As Boolean = True) As XmlNode
        ' Without bClone or an import, pNode is moved from wherever it currently is. With bClone,
        ' a deep copy is inserted and pNode stays where it was. When pNode belongs to another
        ' document, pDocOfParentNode must be given so that ImportNode can make a copy owned by it.
        ' pNodeRef must be a child of pParentNode. Errors are logged.
        Dim pNodeInsert As XmlNode = Nothing
        Try
            If Not pParentNode Is Nothing Then
                If bClone Then
                    pNodeInsert = pNode.CloneNode(True)
                Else
                    pNodeInsert = pNode
                End If
                If pNodeRef Is Nothing Then
                    If pDocOfParentNode Is Nothing Then
                        pParentNode.AppendChild(pNodeInsert)
                    Else
                        pNodeInsert = pParentNode.AppendChild(pDocOfParentNode.ImportNode(pNodeInsert, True))
                    End If
                Else
                    If pDocOfParentNode Is Nothing Then
                        If IsAfter Then
                            pParentNode.InsertAfter(pNodeInsert, pNodeRef)
                        Else
                            pParentNode.InsertBefore(pNodeInsert, pNodeRef)
                        End If
                    Else
                        If IsAfter Then
                            pNodeInsert = pParentNode.InsertAfter(pDocOfParentNode.ImportNode(pNodeInsert, True), pNodeRef)
                        Else
                            pNodeInsert = pParentNode.InsertBefore(pDocOfParentNode.ImportNode(pNodeInsert, True), pNodeRef)
                        End If
                    End If
                End If
            End If

        Catch e As Exception
            ApConfigBasic.write2Log("InsertNodeUnder,-666 " & e.Message)
        End Try
        Return pNodeInsert
    End Function

    '=============================================================================
    ' Purpose:      Returns a Section node by path,we ensure this node 
    '               will exist by introducing it into the in-memory DOM if
    '               it doesn't exist.
    ' In:           SectionPath-- path of xmlnode which will be parsed.
    '               pDoc ref. - pass by reference Xml Document which we will
    '               be doing all the insertions into.
    ' Out:          XMLNode object
    '=============================================================================
    Public Function GetSectionNode(ByRef SectionPath As String, Optional ByRef oDomIn As XmlDocument = Nothing) As XmlNode
        ' Walks "a/b/c" one segment at a time: "a", then "a/b", then "a/b/c", creating each
        ' missing level under the one before it. Returns the node of the last segment, or Nothing
        ' on error.
        Dim oDoc As XmlDocument
        Dim sections() As String
        Dim i As Int16, sSection As String
        Dim pNode As XmlNode = Nothing, PreviewsSectionPath As String = ""

        Try
            If Not oDomIn Is Nothing Then
                oDoc = oDomIn
            Else
                oDoc = oXMLDoc
            End If
            sections = SectionPath.Split("/".ToCharArray)

            If Not sections Is Nothing Then
                If sections.Length > 0 Then
                    For i = 0 To sections.Length - 1
                        sSection = sections(i)
                        If i = 0 Then
                            pNode = oDoc.SelectSingleNode(sSection)
                            PreviewsSectionPath = ""
                        Else
                            pNode = oDoc.SelectSingleNode(PreviewsSectionPath & "/" & sSection)
                        End If
                        If pNode Is Nothing Then
                            pNode = InsertNode(PreviewsSectionPath, sSection, True, XmlNodeType.Element, Nothing, oDoc)
                            If pNode Is Nothing Then
                                ApConfigBasic.write2Log("From GetSectionNode: " & PreviewsSectionPath & "/" & sSection & " cannot be created.")
                            End If
                        End If
                        ' Updated only after the current level exists, so the next segment is
                        ' looked up and created under it.
                        PreviewsSectionPath = IIf(PreviewsSectionPath = "", sSection, PreviewsSectionPath & "/" & sSection)
                    Next
                End If
            End If
        Catch e As Exception
            pNode = Nothing
        End Try

        Return pNode
    End Function
    '=============================================================================
    ' Purpose:      Creates an XML Node 
    ' In:           ByRef sNodeName - desired name of the Node created.
    '               ByRef dAttributes - Collection of dkeys and values 
    '               to be inserted into the Node.
    '               intNodeType - intrinsically, the type of Xml objects that
    '               we are creating will be of type element.
    '               oDomIn -- reference to an existing Xml document.
    ' Out:          XMLNode object
    '=============================================================================
    Public Function CreateNode(ByRef sNodeName As String, Optional ByRef dAttributes As dCollection = Nothing, Optional ByRef intNodeType As XmlNodeType = XmlNodeType.Element, Optional ByRef oDomIn As XmlDocument = Nothing) As XmlNode
        ' The node is created detached, so the caller must insert it. For Text, sNodeName becomes
        ' the text content and attributes are ignored. Other types are cast to XmlElement, so a
        ' non-element type ends in the catch and returns Nothing. Elements get no namespace.
        Dim oXmlDoc As XmlDocument
        Dim xe As XmlElement = Nothing
        Dim xNode As XmlNode
        Dim strKey As String
        Dim strValue As String
        Try
            If Not oDomIn Is Nothing Then
                oXmlDoc = oDomIn
            Else
                oXmlDoc = oXMLDoc
            End If
            If intNodeType = XmlNodeType.Text Then
                xNode = oXmlDoc.CreateTextNode(sNodeName)
                Return xNode
            Else
                xe = CType(oXmlDoc.CreateNode(intNodeType, sNodeName, ""), XmlElement)
                xNode = xe
                If Not dAttributes Is Nothing Then
                    If dAttributes.Count > 0 Then
                        For Each strKey In dAttributes.ReturnKeys
                            strValue = dAttributes.GetValueString(strKey, "")
                            xe.SetAttribute(strKey, strValue)
                        Next
                    End If
                End If
            End If


        Catch e As Exception
            xNode = Nothing
        End Try

        Return xNode

    End Function
    'DE 39 modified 07/09/2011 
    '=============================================================================
    ' Purpose:      Merging will "update" nodes; with that comes some
    '               assumptions when updating
    '               1) We want all the attributes of the Source
    '                  to overwrite the Existing Target
    '               2) If the source has CHILDREN that do not exist in our
    '                  in-memory DOM, then add them to the in-memory doc
    ' In:           targetNode -- XMLNode object representing the resident node
    '                               that will essentially be updated
    '               "KeyName" -- The name of the attribute which we will
    '                            compare by value in order to decide
    '                            whether to update or insert a NEW node
    '                            This value like the value of "BuildType"
    '                            is assumed to be CaseSensitive (the same)
    '               sourceNode -- XMLNode object representing the node 
    '               in the source document which has a newer value                               
    ' Out:         Not valid; value shows up within doc object 
    '=============================================================================
    Public Sub UpdateAllNodes(ByVal pTargetDoc As XmlDocument, _
                              ByVal TargetNode As XmlNode, _
                              ByVal SourceNode As XmlNode, _
                              Optional ByVal KeyName As String = "TagName")


        ' Works like UpdateNodes, but source children are imported, so pTargetDoc must be the
        ' document that owns TargetNode. Errors are logged, and whatever was merged before the
        ' error stays merged.
        Dim found As Boolean
        Dim bInsertNode As Boolean
        Dim i As Int16, j As Int16, nTargetLen As Int16, nSourceLen As Int16
        Dim pTgtNode As XmlNode, pSrcNode As XmlNode
        Dim pTgtNodeList As XmlNodeList, pSrcNodeList As XmlNodeList
        Dim KeyValue As String, sVal As String
        Dim xe As XmlElement

        Try
            bInsertNode = False

            If Not TargetNode Is Nothing Then
                'First update the attributes of the resident Node
                'always assuming that the source node holds the
                'latest attribute values

                If TargetNode.Attributes Is Nothing Then
                    If TargetNode.NodeType = XmlNodeType.Element Then
                        xe = CType(TargetNode, XmlElement)
                        If SourceNode.Attributes Is Nothing = False Then
                            nSourceLen = SourceNode.Attributes.Count
                            For j = 0 To nSourceLen - 1
                                xe.SetAttribute(SourceNode.Attributes(j).Name, SourceNode.Attributes(j).Value)
                            Next
                        End If
                    End If

                    GoTo Create_Children
                End If

                nTargetLen = TargetNode.Attributes.Count
                ' Text and comment nodes have no attributes and go straight to the children step.
                If SourceNode.Attributes Is Nothing Then GoTo Create_Children
                nSourceLen = SourceNode.Attributes.Count

                If nSourceLen > 0 Then
                    For i = 0 To nSourceLen - 1
                        If nTargetLen > 0 Then
                            For j = 0 To nTargetLen - 1
                                If SourceNode.Attributes(i).Name = TargetNode.Attributes(j).Name Then
                                    'DE 76 changes
                                    found = True
                                    TargetNode.Attributes(j).Value = SourceNode.Attributes(i).Value
                                    Exit For
                                Else
                                    found = False
                                End If
                            Next j
                            'DE 76 changes
                            If Not found Then
                                xe = CType(TargetNode, XmlElement)
                                xe.SetAttribute(SourceNode.Attributes(i).Name, SourceNode.Attributes(i).Value)
                            End If
                        Else
                            xe = CType(TargetNode, XmlElement)
                            xe.SetAttribute(SourceNode.Attributes(i).Name, SourceNode.Attributes(i).Value)
                        End If
                    Next i
                End If

Create_Children:
                If SourceNode.HasChildNodes Then
                    pSrcNodeList = SourceNode.ChildNodes
                    ' The matching mode is chosen at each level. If either side has two children
                    ' with the same name, children are matched by their KeyName value; otherwise
                    ' they are matched by node name.
                    Dim HasDuplicateNames As Boolean = HasDuplicateNodeNames(SourceNode)
                    If TargetNode.HasChildNodes Then
                        pTgtNodeList = TargetNode.ChildNodes
                        'ensure childnodes are different - should be same nodetype name
                        ' but different bldType values
                        If HasDuplicateNodeNames(TargetNode) Or HasDuplicateNames Then
                            For Each pSrcNode In pSrcNodeList
                                For Each pTgtNode In pTgtNodeList
                                    KeyValue = GetAttributeValue(pSrcNode, KeyName)
                                    sVal = GetAttributeValue(pTgtNode, KeyName)
                                    ' Both key values must be non-empty here. Children without the
                                    ' key attribute, such as text or comment nodes, therefore
                                    ' never match and are always imported as new children.
                                    If KeyValue <> "" And sVal <> "" AndAlso KeyValue = sVal Then
                                        Call UpdateAllNodes(pTargetDoc, pTgtNode, pSrcNode, KeyName)
                                        bInsertNode = False
                                        Exit For
                                    Else
                                        bInsertNode = True
                                    End If
                                Next
                                If bInsertNode Then
                                    ' ImportNode copies the source subtree into pTargetDoc. The
                                    ' source document is left unchanged, and the two documents may
                                    ' be different.
                                    TargetNode.AppendChild(pTargetDoc.ImportNode(pSrcNode, True))
                                End If
                            Next
                        Else
                            For Each pSrcNode In pSrcNodeList
                                For Each pTgtNode In pTgtNodeList
                                    ' With unique names on both sides, children pair by Name
                                    ' alone. Text nodes therefore pair as "#text", and the ElseIf
                                    ' below copies the source text into the target. Example:
                                    ' <a>old</a> merged with <a>new</a> leaves <a>new</a>.
                                    If pSrcNode.Name = pTgtNode.Name Then
                                        Call UpdateAllNodes(pTargetDoc, pTgtNode, pSrcNode, KeyName)
                                        bInsertNode = False
                                        Exit For
                                    Else
                                        bInsertNode = True
                                    End If
                                Next
                                If bInsertNode Then
                                    TargetNode.AppendChild(pTargetDoc.ImportNode(pSrcNode, True))
                                End If
                            Next
                        End If
                    Else
                        'if source node is comments  than continue
                        If TargetNode.NodeType <> XmlNodeType.Comment Then
                            For Each pSrcNode In pSrcNodeList
                                TargetNode.AppendChild(pTargetDoc.ImportNode(pSrcNode, True)) 'insert the source childnodes into oDoc
                            Next
                        End If
                    End If
                ElseIf TargetNode.NodeType = XmlNodeType.Text And SourceNode.NodeType = XmlNodeType.Text Then
                    TargetNode.Value = SourceNode.Value
                End If
            End If

        Catch e As Exception
            ApConfigBasic.write2Log("UpdateAllNodes,-922 " & e.ToString)
        End Try
    End Sub
    Public Function HasDuplicateNodeNames(ByRef pNode As XmlNode) As Boolean
        Dim pNodeList As XmlNodeList, pChildNode As XmlNode
        Dim htNames As New Hashtable
        Dim nLen As Short
        HasDuplicateNodeNames = False
        Try
            pNodeList = pNode.ChildNodes
            nLen = pNodeList.Count
            ' Text and comment children count under the names "#text" and "#comment". Example:
            ' <a>x<b/>y</a> has two "#text" children and returns True, which switches
            ' UpdateAllNodes to key matching.
            For Each pChildNode In pNodeList
                If ApConfigBasic.HashtableGetValue(htNames, pChildNode.Name, Nothing, True) Is Nothing Then
                    htNames.Add(pChildNode.Name, pChildNode.Name)
                Else
                    HasDuplicateNodeNames = True
                End If
            Next
        Catch e As Exception
        End Try
    End Function
    '=============================================================================
    ' Purpose:      Merges the source document into the target document.
    ' In:           SourceDoc -- document holding the newer values.
    '               TargetDoc -- document to be updated; defaults to the
    '               in-memory document.
    '               KeyName -- attribute used to match nodes.
    '               MergeLevel -- 0 merges the document elements; otherwise the
    '               source document element is merged under the target's.
    ' Out:          Not valid; the target document is modified in memory.
    '=============================================================================
    Public Sub MergeAll(ByRef SourceDoc As XmlDocument, _
                        ByRef TargetDoc As XmlDocument, _
                        Optional ByRef KeyName As String = "TagName", Optional ByVal MergeLevel As Integer = 0)
        ' A missing SourceDoc leaves the target unchanged. Errors are logged.
        Dim pDoc As XmlDocument
        Dim nodeTarget As XmlNode
        Dim nodeSource As XmlNode

        Try
            If Not TargetDoc Is Nothing Then
                pDoc = TargetDoc
            Else
                pDoc = oXMLDoc
            End If

            If pDoc Is Nothing Then
                pDoc = SourceDoc
            Else
                If SourceDoc Is Nothing Then GoTo ExitHere
                nodeTarget = pDoc.DocumentElement
                nodeSource = SourceDoc.DocumentElement
                Dim mnode As XmlNode
                ' From the document node, "*" selects the document element, so mnode is the same
                ' node as nodeSource.
                mnode = SourceDoc.SelectSingleNode("*")
                ' MergeLevel 0 merges the two document elements directly. Otherwise the source
                ' document element is merged into the child of the target root that has the same
                ' name. Example: target <cfg><Tools/></cfg> and source <Tools/> merge into
                ' cfg/Tools. If cfg had no Tools child, a copy of the source root is appended
                ' under cfg.
                If MergeLevel = 0 Then
                    Call UpdateAllNodes(pDoc, nodeTarget, nodeSource, KeyName)
                Else
                    Dim dummy As XmlNode
                    dummy = nodeTarget.SelectSingleNode(nodeSource.Name)
                    If dummy Is Nothing Then
                        ' not yet in the Target 'may be someone added new node. So we can't update it, for this we will simply add it. 
                        pDoc.DocumentElement.AppendChild(pDoc.ImportNode(mnode, True))
                    Else
                        Call UpdateAllNodes(pDoc, dummy, nodeSource, KeyName)
                    End If
                End If
            End If
ExitHere:
        Catch e As Exception
            ApConfigBasic.write2Log("MergeAll,-996 " & e.ToString)
        End Try
    End Sub

    '=============================================================================
    ' Purpose:      Introduced to be more accomondating in case individuals
    '               don't read our published SDK (naming attribute nodes a certain
    '               way ie. tagName, or TagName and we decide on the root tag).
    ' In:           oNode -- Xml Node
    '               sName -- attribute name
    '               bTryCases -- In event of misnaming, try the lower case
    '                            name first and then the upper case name.
    ' Out:          NULL | Attribute based on parameters
    '=============================================================================
    Public Function GetAttribte(ByRef oNode As XmlNode, _
                                ByVal sName As String, _
                                Optional ByVal bTryCases As Boolean = True)
        ' Tries the name as given, then all lower case, then all upper case. Example: "TagName"
        ' also finds "tagname" or "TAGNAME", but not "tagName". Returns Nothing when the attribute
        ' is absent or the node has no attributes.
        Dim pAttrib As XmlAttribute = Nothing
        Try
            If Not oNode.Attributes Is Nothing Then
                If oNode.Attributes.Count > 0 Then
                    pAttrib = oNode.Attributes(sName)
                    If pAttrib Is Nothing Then
                        If bTryCases Then
                            pAttrib = oNode.Attributes(sName.ToLower)
                            If pAttrib Is Nothing Then
                                pAttrib = oNode.Attributes(sName.ToUpper)
                            End If
                        End If
                    End If
                End If
            End If

        Catch e As Exception
            pAttrib = Nothing
        End Try

        Return pAttrib
    End Function
    '=============================================================================
    ' Purpose:      Returns attribute value based on a TagName value
    ' In:           pNode -- Xml Node
    '               AttributeName -- attribute name
    '               oDomIn -- Xml document currently being processed.    
    ' Out:          String: attribute value or defaults to emptystring
    '=============================================================================
    Public Function GetAttributeValue(ByRef pNode As XmlNode, ByRef AttributeName As String, Optional ByRef oDomin As XmlDocument = Nothing) As String
        ' Returns "" for a missing attribute, a node without attributes or a Nothing node, so a
        ' missing attribute cannot be told apart from an empty one.
        Dim retString As String = ""
        Dim pAttrColl As XmlAttributeCollection
        Dim pAttrib As XmlAttribute = Nothing
        Try
            pAttrColl = pNode.Attributes
            If Not pAttrColl Is Nothing AndAlso pAttrColl.Count > 0 Then
                pAttrib = pAttrColl.GetNamedItem(AttributeName)
                If Not pAttrib Is Nothing Then
                    retString = pAttrib.Value
                Else
                    retString = ""
                End If
            End If

        Catch e As Exception
            ' The error is logged only when bit value 4 is set in ProgDebugLevel.
            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log("GetAttributeValue,-1026 " & e.ToString)
            End If
            retString = ""
        End Try
        Return retString
    End Function
    '=============================================================================
    ' Purpose:      Inserts node with a full path, this inertion is new since
    '               we will need an insertion capability using full path but 
    '               it also needs to accomodate the creation of node w/ attribute
    '               insertion of the node itself is not satisfied.
    ' In:           sPath-- string representing the full path of the xml node.
    '               dAttributes-- collection of attributes and values.
    '               pDoc-- XmlDocument object is used to create and insert the node.
    ' Out:          InsertNodeWithFullPath
    '=============================================================================
    Public Function InsertNodeWithFullPath(ByRef sPath As String, _
                                           Optional ByRef dAttributes As dCollection = Nothing, _
                                           Optional ByRef pDoc As XmlDocument = Nothing) As XmlNode
        ' A new final node is always created, even when one with the same path already exists.
        ' Example: "root/a/b" looks up //root/a, creates root/a first if it is absent, then
        ' appends a new b. A bare name is appended under the document element. pDoc is ByRef, so a
        ' caller passing Nothing gets oXMLDoc back in that variable.
        Dim sNodeName As String = ""
        Dim sPathName As String = ""
        Dim pChildNode As XmlNode = Nothing
        Dim pParentNode As XmlNode = Nothing
        Dim bInsert As Boolean = False
        If pDoc Is Nothing Then
            pDoc = oXMLDoc
        End If
        Try
            ' sPathName comes back with its trailing "/", which is trimmed below before the
            ' lookup.
            Call GetPathAndFileName(sPath, sPathName, sNodeName, "/")
            '1st case where we just want to insert at the root node
            If sPathName = "" Then
                If sNodeName <> "" Then
                    ' If the document has no element yet, the parent is Nothing and
                    ' InsertNodeUnder returns Nothing.
                    pParentNode = pDoc.DocumentElement
                    pChildNode = CreateNode(sNodeName, dAttributes, XmlNodeType.Element, pDoc)
                    ' bInsert is False, so the new node itself is appended rather than a clone of
                    ' it.
                    pChildNode = InsertNodeUnder(pParentNode, pChildNode, bInsert, Nothing, Nothing, True)
                End If
            Else
                sPathName = IIf(Right(sPathName, 1) = "/", Left(sPathName, Len(sPathName) - 1), sPathName)
                ' The parent is found by a descendant search (see GetNodesByName), so the first
                ' element anywhere that matches the path is used. A missing parent is created by
                ' recursing on the shorter path, without attributes.
                pParentNode = GetNodeByName(sPathName, pDoc)
                If pParentNode Is Nothing Then
                    pParentNode = InsertNodeWithFullPath(sPathName, Nothing, pDoc)
                End If
                If Not pParentNode Is Nothing Then
                    pChildNode = CreateNode(sNodeName, dAttributes, XmlNodeType.Element, pDoc)
                    pChildNode = InsertNodeUnder(pParentNode, pChildNode, bInsert, Nothing, Nothing, True)
                End If
            End If
        Catch e As Exception
            ApConfigBasic.write2Log("InsertNodeWithFullPath,-1067 " & e.ToString)
        End Try

        Return pChildNode

    End Function
    '=============================================================================
    ' Purpose:      Breaks up the full path into path and filename, return 
    '               the pathname minus filename into pathname.
    ' In:           FullPath -- string representing the full path.
    '               FilePath -- passed by reference string which holds a value of path.
    '               FileName -- passed by reference string which holds a value of filename.
    '               seperator -- strict value of either \ or / by default is backward.
    ' Out:          Position of the last seperator, 0 if none, -1 on failure.
    '=============================================================================
    Public Function GetPathAndFileName(ByRef FullPath As String, ByRef FilePath As String, ByRef FileName As String, Optional ByRef Seperator As String = "\") As Int16
        ' The returned position is 1-based, and FilePath keeps the trailing separator. Example:
        ' "a/b/c" with "/" returns 4, with FilePath "a/b/" and FileName "c". A plain "c" returns 0
        ' with FilePath "". The return type is Int16, so a separator position beyond 32767
        ' overflows into the catch and yields -1.
        Try
            'initialized as not success
            GetPathAndFileName = -1

            'assume we are parsing the last seperator in string
            GetPathAndFileName = InStrRev(FullPath, Seperator)
            If GetPathAndFileName > 0 Then
                FileName = Right(FullPath, Len(FullPath) - GetPathAndFileName)
                FilePath = Left(FullPath, GetPathAndFileName)
            Else  'no path specified so just return the filename
                FilePath = ""
                FileName = FullPath
            End If

        Catch e As Exception
            GetPathAndFileName = -1
            ApConfigBasic.write2Log("GetPathAndfileName,-1092 " & e.Message)
        End Try

    End Function
    '=============================================================================
    ' Purpose:      Saves a node from an inmemory XML DOM to a separate XML file.
    ' In:           FileName -- string which will hold the name of the savefile
    '               XMLNodeName -- string 
    ' Out:          Successful execution or failuress.
    '=============================================================================
    Public Function SaveNode2File(ByRef FileName As String, ByRef XMLNodeName As String) As Boolean
        ' The first element matching XMLNodeName anywhere becomes the root of a new document.
        ' Clone and import produce a copy, so the in-memory document is not changed. True is also
        ' returned when nothing matches, in which case no file is written. A failed write
        ' returns False.
        SaveNode2File = True
        Dim pNode As XmlNode
        Dim oDoc As XmlDocument
        Try
            pNode = GetNodeByName(XMLNodeName)
            If Not pNode Is Nothing Then
                oDoc = New XmlDocument
                oDoc.AppendChild(oDoc.ImportNode(pNode.CloneNode(True), True))
                If FileName <> "" Then
                    oDoc.Save(FileName)
                Else
                    Me.Save(FileName, oDoc)
                End If
            End If
        Catch e As Exception
            SaveNode2File = False
            ApConfigBasic.write2Log("SaveNode2File,-1109 " & e.Message)
        Finally
            oDoc = Nothing
        End Try
    End Function
    '=============================================================================
    ' Purpose:      Inserts a child node into the in-memory Xml object.
    ' In:           oDoc-- Xml Doc.
    '               sRootNodeName-- String which represents the name of the node
    '               attributes which will be inserted initially.
    ' Out:          XMLNode object
    '=============================================================================
    Public Function AddRootNode(ByVal oDoc As XmlDocument, ByVal sRootNodeName As String) As XmlNode
        ' TagName, Name and AliasName are all set to the node name. A document holds only one
        ' element at top level, so calling this on a document that already has a root throws, and
        ' nothing here catches it.
        Dim pNode As XmlElement
        pNode = CType(oDoc.CreateNode(XmlNodeType.Element, sRootNodeName, ""), XmlElement)
        pNode.SetAttribute("TagName", sRootNodeName)
        pNode.SetAttribute("Name", sRootNodeName)
        pNode.SetAttribute("AliasName", sRootNodeName)
        oDoc.AppendChild(pNode)
        Return pNode
    End Function
End Class
