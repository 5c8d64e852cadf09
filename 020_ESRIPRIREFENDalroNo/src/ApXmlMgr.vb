' Wraps a System.Xml XmlDocument kept in oXMLDoc and offers loading, saving, XPath lookups, node
' creation and recursive merging of one XML tree into another. Most members take an optional
' document and fall back to oXMLDoc when it is Nothing, so the same helpers work on any document.
' Lookups prefix "//" to bare names so the search covers the whole tree. Creation helpers build on
' one another: GetSectionNode walks a slash path and calls InsertNode for missing steps, and
' InsertNodeWithFullPath recurses up its parent path using CreateNode and InsertNodeUnder. Merge
' and MergeAll pass the two document elements to UpdateNodes or UpdateAllNodes, and most errors
' become Nothing, -1 or False results.
Option Explicit On

Imports System.Xml
Imports System.Runtime.InteropServices
''' <summary>
''' Registers the class for COM under this ProgId so COM clients can create it by name.
''' </summary>
<ProgId("ApXmlMgr")>
Public Class ApXmlMgr

		Public sXMLFileName As String

		Private Const K_S = "/"

		Private bLoaded As Boolean
		Private strURL As String
		''' <summary>
		''' Shared document that every member without an explicit document argument reads or
		''' changes; the constructor sets it to a new empty XmlDocument.
		''' </summary>
		Private oXMLDoc As XmlDocument

		''' <summary>
		''' XMLDoc and DOMDoc both expose the same field, so assigning either one replaces the
		''' shared document reference.
		''' </summary>
		Public Property XMLDoc() As XmlDocument
			Get
				XMLDoc = oXMLDoc
			End Get
			Set(ByVal Value As XmlDocument)
				oXMLDoc = Value
			End Set
		End Property

		Public Function GetSeperator() As String
			Const K_S = "/"

			GetSeperator = K_S
		End Function

		Public Property DOMDoc() As XmlDocument
			Get
				DOMDoc = oXMLDoc
			End Get
			Set(ByVal Value As XmlDocument)
				On Error Resume Next
				oXMLDoc = New XmlDocument
				oXMLDoc = Value
			End Set
		End Property
		Public ReadOnly Property TotalNodes(Optional ByVal oDomIn As XmlDocument = Nothing) As Integer
			Get
				Dim oNodeList As XmlNodeList
				Dim oDom As XmlDocument
				Dim iTotalNodes As Integer

				iTotalNodes = -1
				If Not oDomIn Is Nothing Then
					oDom = oDomIn
				Else
					oDom = oXMLDoc
				End If
				If Not oDom Is Nothing Then
					oNodeList = oDom.SelectNodes("//*")
				End If
				If Not oNodeList Is Nothing Then
					iTotalNodes = oNodeList.Count
				End If
				TotalNodes = iTotalNodes
			End Get
		End Property
		''' <summary>
		''' Finds the elements matching the name, then adds up their child node counts rather than
		''' counting the matches; text and comment children count as well. Two &lt;Item&gt; matches
		''' with 3 and 2 children give 5. No matches give 0, and no document or a bad XPath gives
		''' -1.
		''' </summary>
		Public ReadOnly Property TotalNodesByName(ByVal sNodeName As String, Optional ByVal oDomIn As XmlDocument = Nothing) As Integer
			Get
				Dim oNodeList As XmlNodeList
				Dim oChildNodeList As XmlNodeList
				Dim oDom As XmlDocument
				Dim iTotalNodes As Integer
				Dim oRootNode As XmlNode
				Dim icntNode, iCntR As Integer
				iTotalNodes = -1
				On Error GoTo L0
				If Not oDomIn Is Nothing Then
					oDom = oDomIn
				Else
					oDom = oXMLDoc
				End If
				If Not oDom Is Nothing Then
					' InStr finds "//" anywhere in the string, so an input such as "a//b" is used
					' unchanged rather than prefixed.
					If InStr(sNodeName, "//") = 0 Then
						sNodeName = "//" & sNodeName
					End If
					oNodeList = oDom.SelectNodes(sNodeName)
				End If
				If Not oNodeList Is Nothing Then
					iTotalNodes = 0
					For icntNode = 0 To oNodeList.Count - 1
						oRootNode = oNodeList.Item(icntNode)
						If Not oRootNode Is Nothing Then
							oChildNodeList = oRootNode.ChildNodes
							If Not oChildNodeList Is Nothing Then
								iTotalNodes = iTotalNodes + oChildNodeList.Count
							End If
						End If
					Next
				End If
				TotalNodesByName = iTotalNodes
				Exit Property
L0:
				TotalNodesByName = -1
				oDom = Nothing
			End Get
		End Property
		Public Function LoadXml(ByRef sFileName As String) As XmlDocument
			Dim i, i2 As Short
			Dim s As String
			Try
				If oXMLDoc Is Nothing Then
					oXMLDoc = New XmlDocument
				End If
				If InStr(LCase(sFileName), "http://") > 0 Or InStr(LCase(sFileName), "https://") > 0 Or InStr(LCase(sFileName), "file:///") > 0 Then
					oXMLDoc.Load(sFileName)
				Else
					i = InStr(sFileName, "///")
					If Not i <= 0 Then
						sFileName = Right(sFileName, (Len(sFileName) - (i + 2)))
					End If
					oXMLDoc.Load("file:///" & sFileName)
				End If
			Catch ex As Exception

			End Try
			LoadXml = oXMLDoc
		End Function
		''' <summary>
		''' Called only from the constructor, so every new instance starts with an empty shared
		''' document.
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
		''' <summary>
		''' Writes the given document, or the shared one, to sFileName. An empty name writes to
		''' "XMLTest.xml" in the current directory, and any error skips straight to the end with no
		''' report.
		''' </summary>
		Public Sub Save(ByRef sFileName As String, Optional ByRef oDomIn As XmlDocument = Nothing)
			Dim oDom As XmlDocument
			On Error GoTo L0
			If Not oDomIn Is Nothing Then
				oDom = oDomIn
			Else
				oDom = oXMLDoc
			End If
			If sFileName <> "" Then
				If Not oDom Is Nothing Then
					oDom.Save(sFileName)
				End If
			Else
				oDom.Save("XMLTest.xml")
			End If
			Exit Sub
L0:
		End Sub
		''' <summary>
		''' RootSection is used as an XPath, and an empty value means every element. The method
		''' returns the first node in document order whose attribute equals sValue. The comparison
		''' uppercases both sides but trims only sValue, so " abc " matches "ABC" but not " abc".
		''' The attribute name must match exactly. It returns Nothing when nothing matches or an
		''' error occurs.
		''' </summary>
		Public Function GetNodeByAttributeValue(ByVal RootSection As String, ByRef sAttributeName As String, ByRef sValue As String) As XmlNode
			Dim nodeList As XmlNodeList
			Dim node2Return As XmlNode
			Dim oProperty As XmlNode
			Dim namedNodeMap As Xml.XmlNamedNodeMap
			Dim oAttribute As XmlAttribute
			Dim icntNode As Integer
			Dim sCompValue As String

			If RootSection = "" Then RootSection = "//*"
			nodeList = Nothing
			node2Return = Nothing

			Try

				RootSection = IIf(InStr(RootSection, "//") = 0, "//" & RootSection, RootSection)
				sCompValue = UCase(Trim(sValue))
				If Not oXMLDoc Is Nothing Then
					nodeList = oXMLDoc.SelectNodes(RootSection)
					node2Return = Nothing
					If Not nodeList Is Nothing Then
						If nodeList.Count > 0 Then
							For icntNode = 0 To nodeList.Count - 1
								oProperty = nodeList.Item(icntNode)
								If Not (oProperty Is Nothing) Then
									If Not oProperty.Attributes Is Nothing Then
										namedNodeMap = oProperty.Attributes
										If Not namedNodeMap Is Nothing Then
											oAttribute = CType(namedNodeMap.GetNamedItem(sAttributeName), XmlAttribute)
											If Not oAttribute Is Nothing Then
												If UCase(oAttribute.Value) = sCompValue Then
													node2Return = oProperty
													Exit For
												End If
											End If
										End If
									End If
								End If
							Next
						End If
					End If
				End If

			Catch ex As Exception

			End Try
			GetNodeByAttributeValue = node2Return

		End Function
		''' <summary>
		''' Works like GetNodeByAttributeValue but collects every match into a 1-based VB
		''' Collection. It returns an empty collection when nothing matches, and Nothing when
		''' SelectNodes fails, because the collection is created only after the query has run.
		''' </summary>
		Public Function GetNodesByAttributeValue(ByVal RootSection As String, ByRef sAttributeName As String, ByRef sValue As String) As Collection
			Dim nodeList As XmlNodeList
			Dim node2Return As Collection
			Dim oProperty As XmlNode
			Dim namedNodeMap As Xml.XmlNamedNodeMap
			Dim oAttribute As XmlAttribute
			Dim i, iCountNode As Integer
			Dim sCompValue As String

			If RootSection = "" Then RootSection = "//*"
			RootSection = IIf(InStr(RootSection, "//") = 0, "//" & RootSection, RootSection)
			node2Return = Nothing
			Try

				sCompValue = UCase(Trim(sValue))
				nodeList = oXMLDoc.SelectNodes(RootSection)
				node2Return = New Collection
				If Not nodeList Is Nothing Then
					iCountNode = nodeList.Count()
					If iCountNode > 0 Then
						For i = 0 To iCountNode - 1
							oProperty = nodeList.Item(i)
							If Not (oProperty Is Nothing) Then
								namedNodeMap = oProperty.Attributes
								If Not namedNodeMap Is Nothing Then
									oAttribute = CType(namedNodeMap.GetNamedItem(sAttributeName), XmlAttribute)
									If Not oAttribute Is Nothing Then
										If UCase(oAttribute.Value) = sCompValue Then
											node2Return.Add(oProperty)
										End If
									End If
								End If
							End If
						Next i
					End If
				End If

			Catch ex As Exception

			End Try
			GetNodesByAttributeValue = node2Return

		End Function
		''' <summary>
		''' sName is evaluated as an XPath relative to pNode, so a plain name returns the direct
		''' children with that name. An error, such as a Nothing node or a bad expression, returns
		''' Nothing.
		''' </summary>
		Public Function GetChildNodesByName(ByRef pNode As XmlNode, ByRef sName As String) As XmlNodeList
			On Error GoTo L0

			GetChildNodesByName = pNode.SelectNodes(sName)
			Exit Function
L0:
			GetChildNodesByName = Nothing
		End Function
		''' <summary>
		''' Compares the LocalName of each direct child, so namespace prefixes are ignored. The loop
		''' does not stop on a match, so the last matching child wins: for children
		''' &lt;A/&gt;&lt;a/&gt;&lt;A/&gt;, a case-sensitive "A" returns the third one. When no
		''' child matches, the unchanged sName is tried as an XPath relative to pNode.
		''' </summary>
		Public Function GetChildNodeByName(ByRef pNode As XmlNode, ByRef sName As String, Optional ByRef bCaseSensitive As Boolean = True) As XmlNode
			Dim oNodeList As XmlNodeList
			Dim oNode2Return As XmlNode
			Dim i As Integer
			Dim iCount As Integer
			Dim oNode As XmlNode
			Dim sComp As String
			Dim sCompName As String
			Dim sName2Comp As String

			oNode2Return = Nothing

			sComp = sName
			' In case-insensitive mode both sides are trimmed and uppercased before they are
			' compared.
			If bCaseSensitive = False Then
				sComp = UCase(Trim(sComp))
			End If
			Try
				If Not pNode Is Nothing Then
					If pNode.HasChildNodes Then
						oNodeList = pNode.ChildNodes
						iCount = oNodeList.Count
						If iCount > 0 Then
							For i = 0 To iCount - 1
								oNode = oNodeList.Item(i)
								sName2Comp = oNode.LocalName
								If bCaseSensitive = False Then
									sName2Comp = UCase(Trim(sName2Comp))
								End If
								If sName2Comp = sComp Then
									oNode2Return = oNode
								End If
							Next i
						End If
					End If
					If oNode2Return Is Nothing Then
						oNode2Return = pNode.SelectSingleNode(sName)
					End If
				End If
			Catch ex As Exception

			End Try
			GetChildNodeByName = oNode2Return
		End Function

		''' <summary>
		''' Uses GetElementsByTagName, so the name is matched literally rather than as an XPath, and
		''' the first element in document order is returned. Errors or no match give Nothing.
		''' </summary>
		Public Function GetNodeByName(ByRef sNodeNameIn As String, Optional ByRef oDomIn As XmlDocument = Nothing) As XmlNode
			Dim oNodeList As XmlNodeList
			Dim sNodeName As String
			Dim oNode2Return As XmlNode
			Dim oDom As XmlDocument

			oNode2Return = Nothing
			Try
				sNodeName = sNodeNameIn
				If Not oDomIn Is Nothing Then
					oDom = oDomIn
				Else
					oDom = oXMLDoc
				End If

				oNodeList = oDom.GetElementsByTagName(sNodeName)
				If oNodeList.Count > 0 Then
					oNode2Return = oNodeList.Item(0)
				End If
			Catch ex As Exception

			End Try
			GetNodeByName = oNode2Return
		End Function
		''' <summary>
		''' Normalises the name to a descendant XPath before selecting: "x" and "/x" both become
		''' "//x", "//x" stays as it is, and one trailing slash is removed. For example, "/Root/"
		''' becomes "//Root", so absolute paths are searched anywhere in the tree. Errors return
		''' Nothing.
		''' </summary>
		Public Function GetNodesByName(ByRef sNodeNameIn As String, Optional ByRef oDomIn As XmlDocument = Nothing) As XmlNodeList
			Dim oNodeList As XmlNodeList
			Dim sNodeName As String
			Dim oDom As XmlDocument

			sNodeName = sNodeNameIn
			On Error GoTo l0
			If Not oDomIn Is Nothing Then
				oDom = oDomIn
			Else
				oDom = oXMLDoc
			End If
			If Not Left(sNodeName, 2) = "//" Then
				If Left(sNodeName, 1) = "/" Then
					sNodeName = "/" & sNodeName
				Else
					sNodeName = "//" & sNodeName
				End If
			End If
			sNodeName = IIf(Right(sNodeName, 1) = "/", Mid(sNodeName, 1, Len(sNodeName) - 1), sNodeName)
			GetNodesByName = oDom.SelectNodes(sNodeName)
			oDom = Nothing
			Exit Function
L0:
			GetNodesByName = Nothing
			oDom = Nothing
		End Function
		''' <summary>
		''' Merges SourceNode into TargetNode in place. Each source attribute overwrites the target
		''' attribute with the same name, or is added with SetAttribute, which needs TargetNode to
		''' be an element. Each source child is then matched to a target child by the value of the
		''' KeyName attribute. A matched pair is merged recursively, and an unmatched child is
		''' deep-copied and appended.
		''' </summary>
		Public Sub UpdateNodes(ByRef TargetNode As XmlNode, ByRef SourceNode As XmlNode, Optional ByVal KeyName As String = "TagName")

			Dim iTargetAttributes As Short
			Dim iSourceAttributes As Short
			Dim tagNameNode As XmlNode
			Dim sourceNodeList As XmlNodeList, targetNodeList As XmlNodeList
			Dim namedNodeMap As XmlElement
			Dim iSrcAttributeIndex As Short
			Dim tgtNamedNodeMap As XmlElement
			Dim iTgtAttributeIndex As Short
			Dim bUpdated As Boolean
			Dim tagNode As XmlNode
			Dim rootNode As XmlNode
			Dim TgtTagName As String, SrcTagName As String
			Dim bNeedToCreate As Boolean
			bNeedToCreate = False

			If Not TargetNode Is Nothing Then
				' Attributes is Nothing for non-element nodes such as text, so for those nodes
				' only the child step runs.
				If Not (TargetNode.Attributes Is Nothing) AndAlso Not (SourceNode.Attributes Is Nothing) Then
					iTargetAttributes = TargetNode.Attributes.Count
					iSourceAttributes = SourceNode.Attributes.Count
					If iSourceAttributes > 0 Then
						For iSrcAttributeIndex = 0 To iSourceAttributes - 1
							If iTargetAttributes > 0 Then
								For iTgtAttributeIndex = 0 To iTargetAttributes - 1
									' After the inner loop, bUpdated is False only when no target
									' attribute had this name, which is the case that adds the
									' attribute below.
									If SourceNode.Attributes.Item(iSrcAttributeIndex).Name = TargetNode.Attributes.Item(iTgtAttributeIndex).Name Then
										bUpdated = True
										TargetNode.Attributes.Item(iTgtAttributeIndex).Value = SourceNode.Attributes.Item(iSrcAttributeIndex).Value
										Exit For
									Else
										bUpdated = False
									End If
								Next iTgtAttributeIndex
								If Not bUpdated Then
									CType(TargetNode, System.Xml.XmlElement).SetAttribute(SourceNode.Attributes.Item(iSrcAttributeIndex).Name, SourceNode.Attributes.Item(iSrcAttributeIndex).Value)
								End If
							Else
								CType(TargetNode, System.Xml.XmlElement).SetAttribute(SourceNode.Attributes.Item(iSrcAttributeIndex).Name, SourceNode.Attributes.Item(iSrcAttributeIndex).Value)
							End If
						Next iSrcAttributeIndex
					End If
				End If
				If SourceNode.HasChildNodes Then
					sourceNodeList = SourceNode.ChildNodes
					If TargetNode.HasChildNodes Then
						targetNodeList = TargetNode.ChildNodes
						For Each tagNode In sourceNodeList
							For Each tagNameNode In targetNodeList
								' GetAttributeValue returns "" when the attribute is missing, so
								' two children that both lack KeyName, such as text nodes, count
								' as a match.
								SrcTagName = GetAttributeValue(tagNode, KeyName)
								TgtTagName = GetAttributeValue(tagNameNode, KeyName)
								If SrcTagName = TgtTagName Then
									UpdateNodes(tagNameNode, tagNode, KeyName)
									bNeedToCreate = False
									Exit For
								Else
									bNeedToCreate = True
								End If
							Next
							If bNeedToCreate Then
								' ImportNode makes a deep copy owned by the target's document,
								' which is required when the source belongs to another
								' XmlDocument. Because ChildNodes is live, nodes appended here are
								' compared against later source children.
								TargetNode.AppendChild(TargetNode.OwnerDocument.ImportNode(tagNode, True))
							End If
						Next

					Else
						For Each tagNode In sourceNodeList
							TargetNode.AppendChild(TargetNode.OwnerDocument.ImportNode(tagNode, True))
						Next tagNode
					End If
				End If
			End If
			Exit Sub
		End Sub
		''' <summary>
		''' Pairs the two document elements and merges the incoming root into the given or shared
		''' document's root, regardless of the roots' names or keys.
		''' </summary>
		Public Sub Merge(ByRef oXmlDocIn As XmlDocument, Optional ByRef oExistingDom As XmlDocument = Nothing, Optional ByRef KeyName As String = "TagName")
			Dim oDom, oDomIn As XmlDocument
			Dim IncomingNode, targetNode As XmlNode
			Dim oNodeList, oNodeListIn As XmlNodeList
			Dim tagNode, tagNodeIn As XmlNode

			If Not oExistingDom Is Nothing Then
				oDom = oExistingDom
			Else
				oDom = oXMLDoc
			End If
			targetNode = oDom.DocumentElement
			IncomingNode = oXmlDocIn.DocumentElement
			UpdateNodes(targetNode, IncomingNode, KeyName)
		End Sub
		''' <summary>
		''' Builds a slash-joined name path by recursing through ParentNode. The document node
		''' contributes "", so a nested element gives "Root/Section/Item" with no leading slash. A
		''' node with no parent, such as a detached node or an attribute, gives "", and a text node
		''' ends the path with "#text".
		''' </summary>
		Public Function GetFullPath(ByRef pNode As XmlNode) As String
			Dim pFatherNode As XmlNode
			Dim strTagName As String
			Dim strReturn As String
			Dim strFatherName As String
			If pNode Is Nothing Then
				strTagName = ""
			Else
				strTagName = pNode.Name
				If LCase(strTagName) = "#document" Then
					strTagName = ""
				Else
					pFatherNode = pNode.ParentNode
					If pFatherNode Is Nothing Then
						strTagName = ""
					Else
						strFatherName = GetFullPath(pFatherNode)
						strTagName = IIf(strFatherName = "", strTagName, strFatherName & "/" & strTagName)

					End If
				End If
			End If
			GetFullPath = strTagName
		End Function
		''' <summary>
		''' Resolves the parent from strPath2ParentNode as an XPath, after stripping one trailing
		''' slash. It falls back to the document element when the path is empty or finds nothing.
		''' When no node exists at parent/name, a new node of NodeType is created. When one exists
		''' and bOverwrite is False, that node is returned unchanged. Otherwise the attributes are
		''' applied and AppendChild moves the node to the end of the parent. Any failure, including
		''' an empty document, returns Nothing.
		''' </summary>
		Public Function InsertNode(ByRef strPath2ParentNode As String, ByRef sNodeName As String, ByRef bOverwrite As Boolean, Optional ByRef NodeType As XmlNodeType = XmlNodeType.Element, Optional ByRef dNodeAttributes As dCollection = Nothing, Optional ByRef oDomIn As XmlDocument = Nothing, Optional ByVal NameSpaceURI As String = "") As XmlNode
			Dim pParentNode As XmlNode, pNode As XmlNode
			Dim oDom As XmlDocument
			Dim oNewNode As XmlElement
			Dim i As Integer
			Dim key As Object
			Dim sKey As String, sValue As String
			Try
				If oDomIn Is Nothing Then
					oDom = oXMLDoc
				Else
					oDom = oDomIn
				End If
				If strPath2ParentNode <> "" Then
					strPath2ParentNode = IIf(Right(strPath2ParentNode, 1) = "/", Left(strPath2ParentNode, Len(strPath2ParentNode) - 1), strPath2ParentNode)
					pParentNode = oDom.SelectSingleNode(strPath2ParentNode)
				Else
					pParentNode = Nothing
				End If
				If pParentNode Is Nothing Then
					pParentNode = oDom.DocumentElement
				End If
				If strPath2ParentNode = "" Then
					' With no parent path, sNodeName is resolved relative to the document node, so
					' a plain name matches only the document element itself.
					pNode = oDom.selectSingleNode(sNodeName)
				Else
					pNode = oDom.selectSingleNode(strPath2ParentNode & "/" & sNodeName)
				End If
				If pNode Is Nothing Then
					pNode = oDom.CreateNode(NodeType, sNodeName, NameSpaceURI)
				ElseIf bOverwrite = False Then
					Exit Try
				End If
				If Not dNodeAttributes Is Nothing Then
					' Attributes require an element; casting any other node type throws, and the
					' Catch then returns Nothing.
					oNewNode = pNode
					For Each key In dNodeAttributes.ReturnKeys()
						sKey = CStr(key)
						sValue = dNodeAttributes.GetValueString(sKey)
						oNewNode.SetAttribute(sKey, sValue)
					Next
				End If
				pParentNode.AppendChild(pNode)
			Catch ex As Exception
				pNode = Nothing
			End Try
			InsertNode = pNode
		End Function
		''' <summary>
		''' With bClone set, a deep clone is appended and the original stays where it was. Without
		''' it, a node that is already in a tree is moved under pParentNode. Errors are ignored, so
		''' the returned node may not be attached. A Nothing parent returns Nothing.
		''' </summary>
		Public Function InsertNodeUnder(ByRef pParentNode As XmlNode, ByRef pNode As XmlNode, ByRef bClone As Boolean) As XmlNode
			Dim pNodeInserted As XmlNode = Nothing
			On Error Resume Next
			If Not pParentNode Is Nothing Then
				If bClone Then
					pNodeInserted = pNode.CloneNode(True)
				Else
					pNodeInserted = pNode
				End If
				pParentNode.AppendChild(pNodeInserted)
			End If
			InsertNodeUnder = pNodeInserted
		End Function
		''' <summary>
		''' Splits SectionPath on "/" and resolves each step relative to the document node using the
		''' accumulated path. For "Root/A/B" it queries "Root", "Root/A" and "Root/A/B" in turn.
		''' Each missing step is created through InsertNode with TagName, Name and Alias attributes
		''' all set to the step name. The method returns the node for the last step, or Nothing on
		''' an exception.
		''' </summary>
		Public Function GetSectionNode(ByRef SectionPath As String, Optional ByRef oDomIn As XmlDocument = Nothing) As XmlNode
			Dim oDom As XmlDocument
			Dim varray() As String
			Dim i, iCount As Short
			Dim pNode As XmlNode = Nothing
			Dim newTagName As dCollection
			Dim lastNodeName As String = ""
			Dim strTmp As String = ""
			Try
				If Not oDomIn Is Nothing Then
					oDom = oDomIn
				Else
					oDom = oXMLDoc
				End If
				varray = SectionPath.Split("/".ToCharArray)
				iCount = varray.Length
				If iCount > 0 Then
					For i = 0 To iCount - 1
						strTmp = varray(i)
						If i = 0 Then
							pNode = oDom.SelectSingleNode(strTmp)
							lastNodeName = ""
						Else
							pNode = oDom.SelectSingleNode(lastNodeName & "/" & strTmp)
						End If
						If pNode Is Nothing Then
							newTagName = New dCollection
							newTagName.Add(strTmp, "TagName")
							newTagName.Add(strTmp, "Name")
							newTagName.Add(strTmp, "Alias")
							pNode = InsertNode(lastNodeName, strTmp, True, , newTagName, oDom)
							If pNode Is Nothing Then
								' Shows a modal message box, so this path needs an interactive
								' session.
								MsgBox("From GetSectionNode: " & lastNodeName & "/" & strTmp & " cannot be created.")
							End If
							newTagName = Nothing
						End If
						' The accumulated path serves both as the next XPath prefix and as the
						' parent path given to InsertNode.
						lastNodeName = IIf(lastNodeName = "", strTmp, lastNodeName & "/" & strTmp)
					Next
				End If
			Catch ex As Exception
				pNode = Nothing
			End Try
			GetSectionNode = pNode
		End Function
		''' <summary>
		''' Creates a node in the given or shared document without attaching it. The Text type
		''' yields an empty text node and ignores the name and attributes. Any other type receives
		''' one attribute per dAttributes key, with that key's string value. Errors are skipped
		''' because of Resume Next.
		''' </summary>
		Public Function CreateNode(ByRef sNodeName As String, Optional ByRef dAttributes As dCollection = Nothing, Optional ByRef intNodeType As XmlNodeType = XmlNodeType.Element, Optional ByRef oDomIn As XmlDocument = Nothing) As XmlNode
			On Error Resume Next
			Dim newNode As XmlElement
			Dim pNode As XmlNode
			Dim oDom As XmlDocument
			Dim i, iCounts As Short
			Dim key As Object, sKey, sValue As String
			If Not oDomIn Is Nothing Then
				oDom = oDomIn
			Else
				oDom = oXMLDoc
			End If
			If intNodeType = XmlNodeType.Text Then
				pNode = oDom.CreateTextNode("")
				CreateNode = pNode
			Else

				newNode = oDom.CreateNode(intNodeType, sNodeName, "")
				If Not dAttributes Is Nothing Then
					iCounts = dAttributes.Count
					If iCounts > 0 Then
						For Each key In dAttributes.ReturnKeys()
							sKey = CStr(key)
							sValue = dAttributes.GetValueString(sKey)
							newNode.SetAttribute(sKey, sValue)
						Next
					End If
				End If
				CreateNode = newNode
			End If
		End Function
		''' <summary>
		''' Works like UpdateNodes with three differences. Errors are skipped through Resume Next.
		''' Children are matched by the KeyName attribute only when either side has repeated child
		''' names, and otherwise by node name. A childless text source copies its value onto a text
		''' target.
		''' </summary>
		Public Sub UpdateAllNodes(ByRef TargetNode As XmlNode, ByRef SourceNode As XmlNode, Optional ByVal KeyName As String = "TagName")
			Dim iTargetAttributes As Short
			Dim iSourceAttributes As Short
			Dim tagNameNode As XmlNode
			Dim sourceNodeList As XmlNodeList, targetNodeList As XmlNodeList
			Dim namedNodeMap As XmlElement
			Dim iSrcAttributeIndex As Short
			Dim tgtNamedNodeMap As XmlElement
			Dim iTgtAttributeIndex As Short
			Dim bUpdated As Boolean
			Dim tagNode As XmlNode               ' child nodes
			Dim rootNode As XmlNode
			Dim TgtTagName As String, SrcTagName As String
			Dim bNeedToCreate As Boolean
			Dim bHasDuplicateSrcNodeNames As Boolean
			Dim bHasDuplicateTgtNodeNames As Boolean
			Dim namedNodeMap2 As XmlNamedNodeMap
			Dim att2 As XmlAttribute
			Dim iAttributes As Short
			Dim IAtt As Short
			Dim strAttrname As String

			bNeedToCreate = False

			On Error Resume Next
			If Not TargetNode Is Nothing Then
				If Not (TargetNode.Attributes Is Nothing) Then
					iTargetAttributes = TargetNode.Attributes.Count
					If Not SourceNode.Attributes Is Nothing Then
						iSourceAttributes = SourceNode.Attributes.Count
						If iSourceAttributes > 0 Then
							For iSrcAttributeIndex = 0 To iSourceAttributes - 1
								If iTargetAttributes > 0 Then
									For iTgtAttributeIndex = 0 To iTargetAttributes - 1
										If SourceNode.Attributes.Item(iSrcAttributeIndex).Name = TargetNode.Attributes.Item(iTgtAttributeIndex).Name Then
											bUpdated = True
											TargetNode.Attributes.Item(iTgtAttributeIndex).Value = SourceNode.Attributes.Item(iSrcAttributeIndex).Value
											Exit For
										Else
											bUpdated = False
										End If
									Next iTgtAttributeIndex
									If bUpdated = False Then
										namedNodeMap = TargetNode
										namedNodeMap.SetAttribute(SourceNode.Attributes.Item(iSrcAttributeIndex).Name, SourceNode.Attributes.Item(iSrcAttributeIndex).Value)
									End If
								Else
									namedNodeMap = TargetNode
									namedNodeMap.SetAttribute(SourceNode.Attributes.Item(iSrcAttributeIndex).Name, SourceNode.Attributes.Item(iSrcAttributeIndex).Value)
								End If
							Next iSrcAttributeIndex
						End If
					End If
				Else
					If Not SourceNode.Attributes Is Nothing Then
						iSourceAttributes = SourceNode.Attributes.Count
						For iSrcAttributeIndex = 0 To iSourceAttributes - 1
							namedNodeMap.SetAttribute(SourceNode.Attributes.Item(iSrcAttributeIndex).Name, SourceNode.Attributes.Item(iSrcAttributeIndex).Value)
						Next
					End If
				End If
				If SourceNode.HasChildNodes Then
					sourceNodeList = SourceNode.ChildNodes
					' Children such as text nodes all share the name "#text", so they take part in
					' the duplicate check like elements do.
					bHasDuplicateSrcNodeNames = HasDuplicateNodeNames(SourceNode)
					If TargetNode.HasChildNodes Then
						targetNodeList = TargetNode.ChildNodes
						bHasDuplicateTgtNodeNames = HasDuplicateNodeNames(TargetNode)
						If bHasDuplicateTgtNodeNames = True Or bHasDuplicateSrcNodeNames = True Then
							For Each tagNode In sourceNodeList
								For Each tagNameNode In targetNodeList
									SrcTagName = GetAttributeValue(tagNode, KeyName)
									TgtTagName = GetAttributeValue(tagNameNode, KeyName)
									If SrcTagName = TgtTagName Then
										UpdateAllNodes(tagNameNode, tagNode, KeyName)
										bNeedToCreate = False
										Exit For
									Else
										bNeedToCreate = True
									End If
								Next
								If bNeedToCreate Then TargetNode.AppendChild(TargetNode.OwnerDocument.ImportNode(tagNode, True))
							Next
						Else
							' With unique names on both sides, <Cfg><A/><B/></Cfg> merges into the
							' target's own A and B, whatever their key attributes hold.
							For Each tagNode In sourceNodeList
								For Each tagNameNode In targetNodeList
									If tagNode.Name = tagNameNode.Name Then
										UpdateAllNodes(tagNameNode, tagNode, KeyName)
										bNeedToCreate = False
										Exit For
									Else
										bNeedToCreate = True
									End If
								Next
								If bNeedToCreate Then TargetNode.AppendChild(TargetNode.OwnerDocument.ImportNode(tagNode, True))
							Next
						End If
					ElseIf Not (TargetNode.NodeType = XmlNodeType.Comment) Then
						For Each tagNode In sourceNodeList
							TargetNode.AppendChild(TargetNode.OwnerDocument.ImportNode(tagNode, True))

						Next tagNode
					End If
				Else
					' Text nodes have no children, so leaf text values are carried over here.
					If TargetNode.NodeType = XmlNodeType.Text And SourceNode.NodeType = XmlNodeType.Text Then
						TargetNode.Value = SourceNode.Value
					End If
				End If
			End If

		End Sub
		''' <summary>
		''' Adds each child's Name under itself as the key into a dCollection. The method reports
		''' duplicates only when the collection ends up holding fewer entries than there are
		''' children. Any error returns False.
		''' </summary>
		Public Function HasDuplicateNodeNames(ByRef pNode As XmlNode) As Boolean
			On Error GoTo l0
			Dim columnCollection As New dCollection
			Dim tmpNode As XmlNode
			Dim iNodeCount, iTotalNodes As Short

			With pNode.ChildNodes
				iNodeCount = .Count

				For Each tmpNode In pNode.ChildNodes
					Call columnCollection.Add(tmpNode.Name, tmpNode.Name)
				Next tmpNode

			End With
			iTotalNodes = columnCollection.Count()
			If (iTotalNodes < iNodeCount) Then
				HasDuplicateNodeNames = True
			Else
				HasDuplicateNodeNames = False
			End If
			Exit Function
l0:
			HasDuplicateNodeNames = False
		End Function
		''' <summary>
		''' Merges the source root into the target root in place through UpdateAllNodes, using
		''' TargetDOM or the shared document. New content is imported as copies, so SourceDOM itself
		''' is not changed. A Nothing SourceDOM makes no change.
		''' </summary>
		Public Sub MergeAll(ByRef SourceDOM As XmlDocument, Optional ByRef TargetDOM As XmlDocument = Nothing, Optional ByRef KeyName As String = "TagName")
			Dim targetNode As XmlNode
			Dim IncomingNode As XmlNode
			Dim oTargetDomIn As Xml.XmlDocument

			If Not TargetDOM Is Nothing Then
				oTargetDomIn = TargetDOM
			Else
				oTargetDomIn = oXMLDoc
			End If
			If oTargetDomIn Is Nothing Then
				oTargetDomIn = SourceDOM
			Else
				If Not SourceDOM Is Nothing Then
					targetNode = oTargetDomIn.DocumentElement
					IncomingNode = SourceDOM.DocumentElement
					UpdateAllNodes(targetNode, IncomingNode, KeyName)
				End If
			End If
		End Sub
		''' <summary>
		''' Returns the attribute's value, or "" when pNode has no attributes, the name is absent,
		''' or pNode is Nothing. A missing attribute and an empty one therefore look the same to
		''' callers. The name must match exactly.
		''' </summary>
		Public Function GetAttributeValue(ByRef pNode As XmlNode, ByRef AttributeName As String, Optional ByRef oDomIn As XmlDocument = Nothing) As String
			Dim oAttribute As XmlAttribute
			Dim oNamedNodeMap As System.Xml.XmlNamedNodeMap
			Dim strReturn As String = ""
			Dim oDom As XmlDocument
			oAttribute = Nothing
			Try
				oDom = oDomIn
				oNamedNodeMap = pNode.Attributes
				If Not oNamedNodeMap Is Nothing Then
					If oNamedNodeMap.Count > 0 Then
						oAttribute = CType(oNamedNodeMap.GetNamedItem(AttributeName), XmlAttribute)
					End If
				End If
				If Not oAttribute Is Nothing Then
					strReturn = oAttribute.Value
				End If
			Catch ex As Exception
				strReturn = ""
			End Try
			getAttributeValue = strReturn
		End Function
		''' <summary>
		''' Splits sPath at its last "/" into a parent path and a new node name, and always creates
		''' a new node even if a same-named one exists. For "A/B/C", the parent "A/B" is searched as
		''' "//A/B"; if missing, the method recurses on "A/B", which looks up "A" with GetNodeByName
		''' and creates it under the root if absent. With no slash, the node goes directly under the
		''' document element. A Nothing pDoc is replaced by the shared document, and the caller's
		''' ByRef variable sees that too.
		''' </summary>
		Public Function InsertNodeWithFullPath(ByRef sPath As String, Optional ByRef dAttributes As dCollection = Nothing, Optional ByRef pDoc As Xml.XmlDocument = Nothing) As XmlNode
			Dim pNode, pNode2Insert, pParentNode As XmlNode
			Dim sFilePath As String = ""
			Dim sFileName As String = ""
			InsertNodeWithFullPath = Nothing
			If pDoc Is Nothing Then pDoc = oXMLDoc
			Try
				Call GetPathAndFileName(sPath, sFilePath, sFileName, "/")
				If sFilePath = "" Then
					If sFileName <> "" Then
						pParentNode = pDoc.DocumentElement
						pNode2Insert = CreateNode(sFileName, dAttributes, , pDoc)
						pNode2Insert = InsertNodeUnder(pParentNode, pNode2Insert, False)
					End If
				Else
					sFilePath = IIf(Right(sFilePath, 1) = "/", Left(sFilePath, Len(sFilePath) - 1), sFilePath)
					If InStr(sFilePath, "/") > 0 Then
						pParentNode = pDoc.SelectSingleNode("//" & sFilePath)
					Else
						pParentNode = GetNodeByName(sFilePath, pDoc)
					End If
					If pParentNode Is Nothing Then
						pParentNode = InsertNodeWithFullPath(sFilePath, Nothing, pDoc)
					End If
					If Not pParentNode Is Nothing Then
						pNode2Insert = CreateNode(sFileName, dAttributes, , pDoc)
						pNode2Insert = InsertNodeUnder(pParentNode, pNode2Insert, False)
					End If
				End If
			Catch ex As Exception

			End Try
			InsertNodeWithFullPath = pNode2Insert
		End Function

		''' <summary>
		''' Splits at the last separator. FilePath keeps the trailing separator and the return value
		''' is its position: "A/B/C" with "/" gives 4, "A/B/" and "C". With no separator it returns
		''' 0, an empty FilePath and the whole string as FileName. An error returns -1.
		''' </summary>
		Public Function GetPathAndFileName(ByRef FullPath As String, ByRef FilePath As String, ByRef FileName As String, Optional ByRef Seperator As String = "\") As Short
			Dim i As Short = -1
			On Error GoTo L0

			i = InStrRev(FullPath, Seperator)
			If i > 0 Then
				FileName = Right(FullPath, Len(FullPath) - i)
				FilePath = Left(FullPath, i)
			Else
				FilePath = ""
				FileName = FullPath
			End If
			GetPathAndFileName = i
			Exit Function
L0:
			GetPathAndFileName = -1
		End Function
		''' <summary>
		''' Copies the first element with that tag name from the shared document into a new document
		''' as its root and saves it. An empty FileName goes through Save, which writes
		''' "XMLTest.xml". When no element matches, nothing is written but the result is still True;
		''' only errors return False.
		''' </summary>
		Public Function SaveNode2File(ByRef FileName As String, ByRef XMLNodeName As String) As Boolean
			Dim pNode As XmlNode
			Dim pDoc As XmlDocument
			On Error GoTo L0
			pNode = GetNodeByName(XMLNodeName)
			If Not pNode Is Nothing Then
				pDoc = New XmlDocument
				pDoc.AppendChild(pDoc.ImportNode(pNode, True))
				If FileName <> "" Then
					pDoc.Save(FileName)
				Else
					Me.Save(FileName, pDoc)
				End If
			End If
			pDoc = Nothing
			SaveNode2File = True
			Exit Function
L0:
			pDoc = Nothing
			SaveNode2File = False
		End Function

End Class
