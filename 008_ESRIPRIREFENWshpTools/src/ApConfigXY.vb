Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Xml
Imports System.Windows.Forms
Imports System.IO
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.Xml.Serialization
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geometry
Partial Public Class ApConfig
    Inherits ApFramework.ApConfigWork
#Region "Internal Constants"
#End Region

#Region "public variables and properties"
#End Region

#Region "Tree View"
    ''' <summary>
    ''' Add a Apconfig XMLElem to the treeView control
    ''' </summary>
    ''' <param name="oTreeView">treeview control</param>
    ''' <param name="oElem">XMLELement used to populate the tree</param>
    ''' <param name="oTreeNode">top node id. If nothing, create the first node</param>
    ''' <param name="arExclude">element names not to be added to the tree together with their children. A trailing * matches by prefix</param>
    ''' <param name="DisplayField">Attribute name used to form the node text</param>
    ''' <param name="arSkipNodeNames">Element names not to be added to the treeview. Their children are added to the parent node based on the arExclude matching</param>
    ''' <remarks>
    ''' the format of the node text is "DisplayField Value (TagName Value, HucField Value)" if HucField exists
    ''' or "DisplayField Value (TagName Value)" if the HucField does not exist
    ''' </remarks>
    Public Overloads Shared Sub addNode2TreeView(ByRef oTreeView As TreeView, ByRef oElem As XmlNode, Optional ByRef oTreeNode As TreeNode = Nothing, _
                    Optional ByVal arExclude As String() = Nothing, Optional ByVal DisplayField As String = "TagName" _
                    , Optional ByVal arSkipNodeNames As String() = Nothing _
                                )
        Dim Flag_TobeParsed As Boolean
        Dim bSkip As Boolean

        Dim i As Long
        Dim j As Integer
        Dim oNode As TreeNode
        Dim oElemList As XmlNodeList
        Dim oAtt As XmlAttribute
        Dim oAttributes As XmlAttributeCollection
        Dim sName As String
        Dim sText As String = ""
        Dim sTagName As String = ""
        Flag_TobeParsed = False
        bSkip = False
        ' The root element is always added, even if its name is in arSkipNodeNames, because
        ' the skip check only runs for child calls.
        If oTreeNode Is Nothing Then  '//if null then the top tree node has not been created
            If DisplayField = "" Then
                sName = oElem.Name
            Else
                sName = apProgMgr.XMLMgr.GetAttributeValue(oElem, DisplayField, Nothing)
                If sName = "" Then sName = oElem.Name
            End If
            oNode = oTreeView.Nodes.Add(sName)
        Else
            If Not arSkipNodeNames Is Nothing Then  'if skipping certail node names
                If arSkipNodeNames.Length > 0 Then
                    For Each sNodeName As String In arSkipNodeNames
                        If oElem.Name = sNodeName Then
                            bSkip = True
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not bSkip Then
                ' The new node briefly takes the parent's text. It is overwritten below unless
                ' oElem is Nothing.
                oNode = oTreeNode.Nodes.Add(oTreeNode.Text)
            Else
                ' A skipped element adds no node of its own. Its children attach to the parent
                ' node, and the parent keeps its own text and Tag.
                oNode = oTreeNode  '//do not add a new node
            End If

        End If
        If Not oElem Is Nothing Then
            If Not bSkip Then
                oAttributes = oElem.Attributes
                If Not oAttributes Is Nothing Then  'look for the attributes of a oElem
                    If oAttributes.Count > 0 Then
                        sText = ""
                        sTagName = ""
                        For Each oAtt In oAttributes  'try to find ID field and TagName attribute
                            If oAtt.Name = "TagName" Then
                                sTagName = oAtt.Value
                            ElseIf oAtt.Name = FN_HUCFIELD Then
                                sText = oAtt.Value
                            End If
                            ' The scan stops early once both TagName and the HUC field
                            ' attribute have been found.
                            If sTagName <> "" And sText <> "" Then Exit For
                        Next
                    End If
                End If
                ' Example: element "Layer" with TagName "Rivers" and HUC field "0102" gives
                ' "Layer (Rivers,0102)". With no TagName it gives "Layer(0102)". The HUC value
                ' is left out when it equals TagName.
                If DisplayField = "" Then
                    If sTagName = "" Then
                        '//attributes do not have a TagName and display field attributes
                        sText = oElem.Name & IIf(sText = "" Or sText = sTagName, "", "(" & sText & ")")
                    Else
                        '//the element node has a valid tag Name attribute
                        sText = oElem.Name & " (" & sTagName & IIf(sText = "" Or sText = sTagName, ")", "," & sText & ")")
                    End If
                Else
                    sName = apProgMgr.XMLMgr.GetAttributeValue(oElem, DisplayField, Nothing)
                    If sName = "" Then sName = oElem.Name
                    sText = sName & " (" & sTagName & IIf(sText = "" Or sText = sTagName, ")", "," & sText & ")")
                End If

            End If

            If Not (oNode Is Nothing) Then
                If Not bSkip Then
                    oNode.Text = sText
                    oNode.Tag = oElem
                End If

                ' ChildNodes includes text and comment nodes as well as elements, so those are
                ' recursed into too. Their Name is "#text" or "#comment", which arExclude
                ' entries can match.
                oElemList = oElem.ChildNodes

                Dim Flag_SkipathisNode As Boolean
                ' Flag_SkipathisNode = True means the child is added. A match in arExclude
                ' clears it, and the child and its whole subtree are left out.
                For i = 0 To oElemList.Count - 1
                    Flag_SkipathisNode = True
                    If Not arExclude Is Nothing Then  'check the exclusion
                        For j = 0 To arExclude.Length - 1
                            ' sText is reused here as scratch. The node text was already
                            ' assigned above, so this does not change it.
                            sText = Trim(arExclude(j))
                            If sText.EndsWith("*") Then  'for the wildcase
                                ' A trailing "*" is a prefix match, so "Hydro*" leaves out
                                ' every child whose name starts with "Hydro". Both this match
                                ' and the exact match are case-sensitive.
                                If oElemList.Item(CInt(i)).Name.StartsWith(sText.Substring(0, sText.Length - 1)) Then
                                    Flag_SkipathisNode = False
                                    Exit For
                                End If
                            Else
                                If oElemList.Item(CInt(i)).Name = sText Then
                                    Flag_SkipathisNode = False
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    If Flag_SkipathisNode Then
                        addNode2TreeView(oTreeView, oElemList.Item(CInt(i)), oNode, arExclude, DisplayField, arSkipNodeNames)
                    End If
                Next
            End If

        End If


    End Sub
#End Region


#Region "Map API"
    ''' <summary>
    ''' try multiple times to stop editor
    ''' </summary>
    ''' <param name="pWorkspace"></param>
    ''' <param name="bSave"></param>
    ''' <param name="sMsg"></param>
    ''' <param name="nTry">max. number of tries to try.</param>
    ''' <param name="nSleepIntervel">Sleeping time in mini-seconds</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function tryToStopEditor(ByRef pWorkspace As IWorkspace, ByVal bSave As Boolean, ByVal sMsg As String, Optional ByVal nTry As Integer = 2 _
                                    , Optional ByVal nSleepIntervel As Integer = 500) As Boolean
        ' This is False when every attempt returns False or an exception is thrown.
        tryToStopEditor = True
        Dim i As Integer
        Try
            ' nTry is kept in 1..10, and zero or negative becomes 2. The interval is kept in
            ' 1..5000 ms, and zero or negative becomes 500.
            If nTry <= 0 Then nTry = 2
            If nTry > 10 Then nTry = 10
            If nSleepIntervel <= 0 Then nSleepIntervel = 500
            If nSleepIntervel > 5000 Then nSleepIntervel = 5000

            ' Each failed attempt sleeps, including the last one. With the maxima of 10 tries
            ' and 5000 ms, a call can block for about 50 seconds.
            For i = 1 To nTry
                ' The message passed on depends only on bSave.
                If stopEditor(pWorkspace, bSave, IIf(bSave, "Editing Saved.", "Editing Aborted.")) Then
                    Exit Function
                Else
                    'try to sleep because of interoperability delays
                    Threading.Thread.Sleep(nSleepIntervel)
                End If
            Next
            tryToStopEditor = False
        Catch ex As Exception
            tryToStopEditor = False
        End Try

    End Function

    ''' <summary>
    ''' Selects all features from the passed in feature class that have an OID in the passed in array
    ''' </summary>
    ''' <param name="pFC">Input feature class</param>
    ''' <param name="aOIDs">array of object IDs</param>
    ''' <param name="pSelectionSet">selection set</param>
    ''' <param name="pQF">any query filter</param>
    ''' <param name="SelType">Selection type</param>
    ''' <param name="SelOption">Selection options</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateSelectionSet(ByVal pFC As IFeatureClass, ByVal aOIDs() As String, ByVal pSelectionSet As ISelectionSet, Optional ByVal pQF As IQueryFilter = Nothing, _
                                       Optional ByVal SelType As esriSelectionType = esriSelectionType.esriSelectionTypeHybrid, _
                                       Optional ByVal SelOption As esriSelectionOption = esriSelectionOption.esriSelectionOptionEmpty) As ISelectionSet
        Dim id As String
        Dim pDS As IDataset
        Try
            ' The filter, selection type and option are used only when a new set is created. A
            ' set passed in is extended as it is.
            If pSelectionSet Is Nothing Then
                ' The feature class must also be an IDataset so that its workspace can be
                ' passed to Select.
                pDS = pFC
                pSelectionSet = pFC.Select(pQF, SelType, SelOption, pDS.Workspace)
            End If
            ' A non-numeric ID makes CInt throw. The remaining IDs are skipped, and the set is
            ' returned holding only the IDs added so far. A Nothing array also ends here with
            ' the set unchanged.
            For Each id In aOIDs
                pSelectionSet.Add(CInt(id))
            Next
        Catch ex As Exception

        End Try
        Return pSelectionSet
    End Function
    ''' <summary>
    ''' Selects all features from the passed in feature class that have an OID in the passed in array
    ''' </summary>
    ''' <param name="pFC">Input feature class</param>
    ''' <param name="aOIDs">array of object IDs</param>
    ''' <param name="pSelectionSet">selection set</param>
    ''' <param name="pQF">any query filter</param>
    ''' <param name="SelType">Selection type</param>
    ''' <param name="SelOption">Selection options</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateSelectionSet(ByVal pFC As IFeatureClass, ByVal aOIDs() As Integer, ByVal pSelectionSet As ISelectionSet, Optional ByVal pQF As IQueryFilter = Nothing, _
                                       Optional ByVal SelType As esriSelectionType = esriSelectionType.esriSelectionTypeHybrid, _
                                       Optional ByVal SelOption As esriSelectionOption = esriSelectionOption.esriSelectionOptionEmpty) As ISelectionSet
        Dim id As Integer
        Dim pDS As IDataset
        Try
            If pSelectionSet Is Nothing Then
                pDS = pFC
                pSelectionSet = pFC.Select(pQF, SelType, SelOption, pDS.Workspace)
            End If
            ' A Nothing array throws inside the Try, so the set is returned unchanged.
            For Each id In aOIDs
                pSelectionSet.Add(id)
            Next
        Catch ex As Exception

        End Try
        Return pSelectionSet
    End Function

#End Region

#Region "Domain API"
    ''' <summary>
    ''' Converts a CodedDomain to a Hashtable where the value is the Key and
    ''' the Name value is the associated value
    ''' </summary>
    ''' <param name="pCVDomain">coded value domain</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function CodedDomain2Hashtable(ByVal pCVDomain As ICodedValueDomain) As Hashtable

        Dim HT As New Hashtable
        Dim i As Long
        Dim sName, sValue As String

        Try
            For i = 0 To pCVDomain.CodeCount - 1
                ' Keys are stored as strings, so lookups must use the string form of the code,
                ' not the numeric value.
                sValue = CStr(pCVDomain.Value(CInt(i)))
                sName = pCVDomain.Name(CInt(i))
                ' A duplicate code makes Add throw. The loop stops, and a partial table is
                ' returned.
                HT.Add(sValue, sName)
            Next
        Catch ex As Exception
        End Try
        Return HT
    End Function
    ''' <summary>
    ''' Gets the Minimum and Maximum Value of the
    ''' Range Domain
    ''' </summary>
    ''' <param name="pCVDomain">input Range Domain</param>
    ''' <param name="MinVal">Minimum value</param>
    ''' <param name="MaxVal">Maximum Value</param>
    ''' <returns>Hashtable containing min and max value of
    ''' a range domain</returns>
    ''' <remarks></remarks>
    Public Shared Function RangeDomain2Hashtable(ByVal pCVDomain As IRangeDomain, _
                      ByRef MinVal As Long, _
                      ByRef MaxVal As Long) _
                      As Hashtable
        Dim HT As New Hashtable
        Try
            ' CLng rounds fractional bounds to the nearest even integer, so 0.5 becomes 0 and
            ' 1.5 becomes 2. If MaxValue fails to convert, MinVal is already set and the table
            ' comes back empty.
            MinVal = CLng(pCVDomain.MinValue)
            MaxVal = CLng(pCVDomain.MaxValue)
            HT.Add("MIN", MinVal)
            HT.Add("MAX", MaxVal)
        Catch ex As Exception
        End Try
        Return HT
    End Function

    ''' <summary>
    ''' Returns the Domain Value associated with the Coded Description
    ''' Name value Passed
    ''' </summary>
    ''' <param name="pDomain">coded value Domain </param>
    ''' <param name="sCodeName">Code Description Value</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetDomainValue(ByVal pDomain As IDomain, ByVal sCodeName As String) As String
        Dim i As Integer
        Dim pCVDomain As ICodedValueDomain
        Dim sDescription As String
        Dim sName As String

        Try
            GetDomainValue = sCodeName
            ' Matching ignores case and surrounding spaces, and the first matching name wins.
            ' A domain that is not coded-value, or a name that is not found, returns the input
            ' unchanged.
            sDescription = Trim(UCase(sCodeName))
            If pDomain.Type = esriDomainType.esriDTCodedValue Then
                pCVDomain = pDomain
                For i = 0 To pCVDomain.CodeCount - 1
                    ' A Nothing domain or a failing call ends in the Catch, which also returns
                    ' the input.
                    sName = Trim(UCase(pCVDomain.Name(i)))
                    If sDescription = sName Then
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
    ''' Returns the Name Description Value Associated
    ''' With the Domain Value passed
    ''' </summary>
    ''' <param name="pDomain">coded value domain</param>
    ''' <param name="sCodeValue">Code value</param>
    ''' <returns>the corresponding name if the codedvalue is found in pDomain.
    '''           Otherwise returns sCodeValue</returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetDomainName(ByVal pDomain As IDomain, ByVal sCodeValue As String) As String
        Dim i As Integer
        Dim pCVDomain As ICodedValueDomain
        Dim sDescription As String
        Dim sName As String

        Try
            GetDomainName = sCodeValue
            sName = Trim(UCase(sCodeValue))
            If pDomain.Type = esriDomainType.esriDTCodedValue Then
                pCVDomain = pDomain
                For i = 0 To pCVDomain.CodeCount - 1
                    ' Code values are converted to upper-case strings before comparing, so
                    ' "abc" matches a code "ABC" and numeric codes compare by their text.
                    sDescription = Trim(UCase(pCVDomain.Value(i)))
                    If sDescription = sName Then
                        GetDomainName = pCVDomain.Name(i)
                        Exit For
                    End If
                Next

            End If

        Catch ex As Exception
            GetDomainName = sCodeValue
        End Try

    End Function
    Public Shared Function CodedValueDomain2Hashtable(ByVal pCVDomain As ICodedValueDomain _
                                                    , Optional ByRef Names() As String = Nothing _
                                                    , Optional ByRef Keys() As String = Nothing) As Hashtable
        Dim HT As New Hashtable
        Dim i, CodeCount As Integer
        Dim sName, sValue As String

        Try
            CodeCount = pCVDomain.CodeCount

            ' Names and Keys are filled only when the caller passes an array, and any size
            ' will do because it is resized to CodeCount. They keep the domain order, which
            ' the Hashtable does not. A domain with no codes yields empty arrays.
            If Not Names Is Nothing Then ReDim Names(CodeCount - 1)
            If Not Keys Is Nothing Then ReDim Keys(CodeCount - 1)
            For i = 0 To CodeCount - 1
                sValue = CStr(pCVDomain.Value(i))
                sName = pCVDomain.Name(i)
                If Not Names Is Nothing Then Names(i) = sName
                If Not Keys Is Nothing Then Keys(i) = sValue
                ApConfig.HashtableAddValue(HT, sValue, sName, False)
            Next
        Catch ex As Exception
        End Try
        Return HT
    End Function
#End Region

#Region "XML Serialization"
    ''' <summary>
    ''' Saves an object to a file using the ESRI Serialization API
    ''' </summary>
    ''' <param name="obj">the Object to save</param>
    ''' <param name="file">FileName</param>
    ''' <param name="binGeometry">Geometry stored internally as binary format</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function SerializeObject(ByVal obj As Object, ByVal file As String, Optional ByVal binGeometry As Boolean = False) As Boolean
        Dim xmlWrite As IXMLWriter
        Dim XMLStream As IXMLStream
        Dim XMLSerial As IXMLSerializer
        Dim xmlFlag As IXMLFlags = Nothing
        Dim bReturn As Boolean = False
        Try
            xmlWrite = New ESRI.ArcGIS.esriSystem.XMLWriter
            XMLStream = New ESRI.ArcGIS.esriSystem.XMLStream
            ' The writer has to be bound to the stream before WriteObject, or the stream
            ' receives nothing.
            xmlWrite.WriteTo(XMLStream)
            If binGeometry Then
                xmlFlag = New ESRI.ArcGIS.esriSystem.XMLFlags
                ' When no flag object is created, a Nothing flag set is passed and the
                ' serializer's default output is used.
                xmlFlag.SetFlag("XMLBinary", True)
            End If
            XMLSerial = New ESRI.ArcGIS.esriSystem.XMLSerializer
            XMLSerial.WriteObject(xmlWrite, Nothing, xmlFlag, "", "", obj)

            ' The old file is deleted only after serialization succeeded, so a failed
            ' WriteObject leaves it in place. If SaveToFile then fails, the old file is
            ' already gone.
            If System.IO.File.Exists(file) Then
                System.IO.File.Delete(file)
            End If
            XMLStream.SaveToFile(file)
            bReturn = True
        Catch ex As Exception
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Converts an Object to XML
    ''' </summary>
    ''' <param name="obj">Object to convert</param>
    ''' <returns>XML String representation of the Object</returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function SerializeObject(ByVal obj As Object, Optional ByVal binGeometry As Boolean = False) As String
        Dim xmlWrite As IXMLWriter
        Dim XMLStream As IXMLStream
        Dim XMLSerial As IXMLSerializer
        Dim xmlFlag As IXMLFlags = Nothing
        Dim sReturn As String

        Try
            xmlWrite = New ESRI.ArcGIS.esriSystem.XMLWriter
            XMLStream = New ESRI.ArcGIS.esriSystem.XMLStream
            xmlWrite.WriteTo(XMLStream)
            If binGeometry Then
                xmlFlag = New ESRI.ArcGIS.esriSystem.XMLFlags
                xmlFlag.SetFlag("XMLBinary", True)
            End If
            XMLSerial = New ESRI.ArcGIS.esriSystem.XMLSerializer

            XMLSerial.WriteObject(xmlWrite, Nothing, xmlFlag, "", "", obj)
            sReturn = XMLStream.SaveToString()
        Catch ex As Exception
            ' On failure the result is an empty string, not XML.
            sReturn = ""
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Deserializes an Xml File to an Object
    ''' </summary>
    ''' <param name="file">File with Xml for the Object</param>
    ''' <returns>Deserialized Object</returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function DeserializeObject(ByVal file As String) As Object
        Dim XMLStream As IXMLStream
        Dim XMLSerial As IXMLSerializer
        Dim XMLRead As IXMLReader
        XMLRead = New ESRI.ArcGIS.esriSystem.XMLReader
        XMLStream = New ESRI.ArcGIS.esriSystem.XMLStream

        ' There is no Try here, so a missing file or bad XML throws to the caller.
        XMLStream.LoadFromFile(file)
        XMLRead.ReadFrom(XMLStream)
        XMLSerial = New ESRI.ArcGIS.esriSystem.XMLSerializer
        Return XMLSerial.ReadObject(XMLRead, Nothing, Nothing)
    End Function

#End Region

#Region "Unique ID"
    ''' <summary>
    ''' create ID table for all hydro workspaces
    ''' </summary>
    ''' <param name="sMsg">error message associated with sMsg</param>
    ''' <param name="ConfigName">configname</param>
    ''' <param name="MapName">mapname</param>
    ''' <returns>true if success, false otherwise</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function CreateIDTable(ByRef sMsg As String, Optional ByVal ConfigName As String = "HydroConfig", Optional ByVal MapName As String = "") As Boolean
        CreateIDTable = True
        Dim sPath As String
        Dim hwn As Integer
        Dim pResultWorkspace As IWorkspace
        Try
            sPath = apProgMgr.GetVectorLocation(ConfigName, MapName)
            ' A "not found" result from the configuration is replaced with an empty string, so
            ' the browse dialog opens without a starting path.
            If sPath = apProgMgr.GetResString(ApFramework.ApConfigWork.ApKeyConstants.K_VectorCatalog_NotDef) Then sPath = ""
            If pApp Is Nothing Then
                hwn = 0
            Else
                ' With no application, handle 0 is passed, and the dialog opens without an
                ' owner window.
                hwn = pApp.hWnd
            End If
            pResultWorkspace = apProgMgr.pUtils.BrowseForWorkSpace(hwn, sPath, "Browse for workspace", False, "Browse Workspace")
            If Not pResultWorkspace Is Nothing Then
                CreateIDTable = CreateIDTable(pResultWorkspace, sMsg)
            Else
                ' Cancelling the browse dialog returns False and leaves sMsg unchanged.
                CreateIDTable = False
            End If
        Catch ex As Exception
            sMsg = sMsg & vbNewLine & ex.Message
            CreateIDTable = False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' create unique ID table for a workspace
    ''' </summary>
    ''' <param name="pWorkspace">workspace to be checked on</param>
    ''' <param name="sMsg">error message associated with sMsg</param>
    ''' <returns>true if success, false otherwise</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function CreateIDTable(ByVal pWorkspace As IWorkspace, ByRef sMsg As String) As Boolean
        Dim flag As Boolean = False
        CreateIDTable = True

        Try
            ' The ID table, key table and field names are fixed here. Every workspace gets the
            ' same schema.
            apProgMgr.CreateUniqueIdTables(pWorkspace, "APUIDTABLE", "LAYERKEYTABLE", "LAYERKEY", "HYDROID", _
                                "LAYERNAME", "")
            CreateIDTable = True
        Catch ex As Exception
            ' Errors are appended on a new line, so messages from several calls accumulate in
            ' sMsg.
            sMsg = sMsg & vbNewLine & ex.Message
            CreateIDTable = False
        Finally

        End Try

    End Function
#End Region

#Region "Map Layer API"
    ''' <summary>
    ''' Similar to sGetLayerDS, but returns the IDataset interface
    ''' for all the layers and datatables in the map
    ''' </summary>
    ''' <param name="pMap">pMap is the map object</param>
    ''' <param name="bGroupLayersOnly">whether only return the group layers</param>
    ''' <param name="bDatasetName">whether to return a dataset name or a layer name</param>
    ''' <returns>a string array</returns>
    ''' <remarks></remarks>
    Public Shared Function getLayersInMap(ByVal pMap As IMap, _
                    Optional ByVal bGroupLayersOnly As Boolean = False, _
                    Optional ByVal bDatasetName As Boolean = False) As ArrayList
        getLayersInMap = New ArrayList
        Try
            Dim i, nCount As Integer
            Dim pLayer As ILayer
            nCount = pMap.LayerCount
            If nCount > 0 Then
                For i = 0 To nCount - 1
                    pLayer = pMap.Layer(i)
                    ' Invalid layers are dropped along with everything inside them.
                    If pLayer.Valid Then
                        ' A group or composite layer is added itself, and then its contents
                        ' are flattened after it. Nested group layers below it contribute only
                        ' their non-group members, not themselves. Other layers are left out
                        ' when only group layers are asked for.
                        If TypeOf pLayer Is IGroupLayer Or _
                           TypeOf pLayer Is ICompositeLayer Then
                            If bGroupLayersOnly Then
                                getLayersInMap.Add(pLayer)
                            Else
                                getLayersInMap.Add(pLayer)
                                getLayersInGroupLayer(CType(pLayer, ICompositeLayer), getLayersInMap)
                            End If

                        Else
                            If Not bGroupLayersOnly Then getLayersInMap.Add(pLayer)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function getLayersInGroupLayer(ByVal pLayerIn As ICompositeLayer, ByVal arReturn As ArrayList) As Integer
        Dim i As Integer
        Dim pGroupLayer As ICompositeLayer
        Dim nFeatureLayers As Integer
        Dim pLayer As ILayer
        Dim pLayer2 As ILayer

        Try
            pLayer2 = pLayerIn
            If pLayer2.Valid Then
                pGroupLayer = pLayerIn

                nFeatureLayers = pGroupLayer.Count
                For i = 0 To nFeatureLayers - 1
                    pLayer = pGroupLayer.Layer(i)
                    If pLayer.Valid Then
                        ' Composite layers that are not group layers are added as single
                        ' entries at this level, without their contents.
                        If TypeOf pLayer Is IGroupLayer Then
                            getLayersInGroupLayer = getLayersInGroupLayer + getLayersInGroupLayer(CType(pLayer, ICompositeLayer), arReturn)
                        Else
                            arReturn.Add(pLayer)
                            getLayersInGroupLayer = getLayersInGroupLayer + 1
                        End If
                    End If
                Next

            End If
        Catch ex As Exception
        End Try

    End Function

#End Region
#Region "Workspace API"
    ''' <summary>
    ''' Open a table called sName from the provided workspace.
    ''' If the table is not found, it returns Nothing
    ''' </summary>
    ''' <param name="pWorkspace"></param>
    ''' <param name="sName">table name without SDE owner. ex: HUC4</param>
    ''' <returns>a ESRI ITable</returns>
    ''' <remarks></remarks>
    Public Shared Function OpenTableByName(ByVal pWorkspace As IWorkspace, ByVal sName As String) As ITable
        Dim pDataset As IDataset
        OpenTableByName = Nothing
        Try
            pDataset = OpenDatasetByName(pWorkspace, sName)
            ' A dataset that is not a table, such as a feature dataset, fails this conversion,
            ' and the result stays Nothing.
            OpenTableByName = pDataset
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Open a Dataset called sName from the provided workspace.
    ''' If the Dataset is not found, it returns Nothing
    ''' </summary>
    ''' <param name="pWorkspace"></param>
    ''' <param name="sName">Dataset name without SDE owner. ex: HUC4</param>
    ''' <param name="DataType">Dataset type (table, fc, etc. default is every type)</param>
    ''' <returns>a ESRI IDataset</returns>
    ''' <remarks></remarks>
    Public Shared Function OpenDatasetByName(ByVal pWorkspace As IWorkspace, ByVal sName As String, Optional ByVal DataType As ESRI.ArcGIS.Geodatabase.esriDatasetType = esriDatasetType.esriDTAny) As IDataset
        Dim pDataset As IDataset
        Dim sDatasetName As String
        OpenDatasetByName = Nothing
        ' The name is trimmed and lower-cased here. A Nothing name throws to the caller, since
        ' this function has no Try.
        sName = sName.ToLower.Trim
        Dim pEnumDataset As IEnumDataset
        ' Only datasets of DataType are enumerated (every type by default).
        pEnumDataset = pWorkspace.Datasets(DataType)

        pDataset = pEnumDataset.Next
        While Not pDataset Is Nothing
            sDatasetName = pDataset.Name
            sDatasetName = sDatasetName.ToLower
            ' The match ignores case. It takes either the whole name or the part after a dot,
            ' so "huc4" matches "HUC4" and "owner.HUC4". The first dataset in enumeration
            ' order wins.
            If sDatasetName = sName Or sDatasetName.EndsWith("." & "" & sName) Then
                OpenDatasetByName = pDataset
                Exit Function
            End If
            pDataset = pEnumDataset.Next
        End While
    End Function
#End Region
End Class
