' Helpers for the impact-analysis tools. They clone feature-class fields under a new spatial
' reference and rebuild an output feature class, copy a folder tree, and load an XML configuration
' file kept beside the executing assembly and read values from it. They also fill combo boxes from
' geodatabase coded-value domains, table fields or other combo boxes, and flatten a cursor into
' tab-separated text. LoadXML stores the parsed document in m_pXMLDoc, which XMLDocument exposes,
' and getParam wraps GetNodeValue to supply a default. Except for CopyDirectory, the methods catch
' their own exceptions and return Nothing, an empty value or a partly filled control instead of
' throwing.
Option Explicit On

Imports System
Imports System.IO
Imports System.Collections
Imports System.Collections.Generic

Imports Microsoft.VisualBasic
Imports System.Math
Imports Xml = System.Xml
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.FileIO


Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Word

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.CatalogUI

Partial _
Public Class ImpactUtilities

#Region "CopySGeoDataset"

    ''' <summary>
    ''' Clones the source field collection through IClone, so editing the copy leaves pFC's own
    ''' fields unchanged. The clone's shape field is then given pSpatRef. pFC must have a shape
    ''' field: otherwise FindField returns -1, Field(-1) fails, a warning is shown and the function
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetOutFlds(ByVal pFC As IFeatureClass, ByVal pSpatRef As ISpatialReference) As IFields
        Try
            GetOutFlds = CType(CType(pFC.Fields, IClone).Clone, Esri.ArcGIS.Geodatabase.IFields)
            ' The geometry definition has to be cast to IGeometryDefEdit because that is the
            ' interface that allows its spatial reference to be set.
            CType(GetOutFlds.Field(GetOutFlds.FindField(pFC.ShapeFieldName)).GeometryDef, IGeometryDefEdit).SpatialReference = pSpatRef
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Function


    ''' <summary>
    ''' Opens the workspace named by sGDBName and strOutWorkPath, looks up the dataset DatasetName
    ''' and removes any existing class called strOutName. It then creates a new simple feature class
    ''' inside that dataset from pFlds and pShapeType. On any failure it shows a warning and returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetOutFC(ByVal sGDBName As String, _
                                    ByVal strOutWorkPath As String, _
                                    ByVal DatasetName As String, _
                                    ByVal strOutName As String, _
                                    ByVal pFlds As IFields, _
                                    ByVal pShapeType As esriFeatureType) As IFeatureClass

        Try
            Dim pWS As Esri.ArcGIS.Geodatabase.IWorkspace
            Dim pFWS As IFeatureWorkspace
            Dim pOutFC As IFeatureClass = Nothing
            pWS = ApConfigWork.apProgMgr.pUtils.GetMDBWorkspace(sGDBName, False, strOutWorkPath)
            pFWS = pWS
            Dim pFD As Esri.ArcGIS.Geodatabase.IFeatureDataset
            pFD = ApConfigWork.apProgMgr.pUtils.GetpDataset(pWS, DatasetName, esriDatasetType.esriDTAny)
            Dim pIDS As IDataset
            pIDS = ApConfigWork.apProgMgr.pUtils.GetpFeatureClassInWorkspace(pFWS, strOutName)
            ' An existing class with the output name is deleted first, so each call replaces the
            ' previous output of the same name.
            If pIDS IsNot Nothing Then
                pIDS.Delete()
                pIDS = Nothing
            End If
            ' The feature type is always simple, whatever the caller passes. The OID and shape
            ' field names go in as the literals "OID" and "Shape".
            pOutFC = ApConfigWork.apProgMgr.pUtils.CreateDatasetFeatureClass(pFD, strOutName, esriFeatureType.esriFTSimple, pShapeType, pFlds, Nothing, Nothing, "", "OID", "Shape", Nothing, False, False, 0)
            GetOutFC = pOutFC
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Function


#End Region

#Region "CoppyFolderToOtherFolder"
    ''' <summary>
    ''' Copies every file in sourceDir into destDir, first descending into subfolders when
    ''' fRecursive is set. A trailing separator is added to both paths so that plain concatenation
    ''' builds child paths. For example, "C:\a" becomes "C:\a\", and its subfolder "C:\a\b" is
    ''' recreated as destDir &amp; "b". The top-level destDir is not created here, so copies into a
    ''' missing folder fail and the error is rethrown.
    ''' </summary>
    Public Shared Sub CopyDirectory(ByVal sourceDir As String, _
                                    ByVal destDir As String, _
                                    ByVal fRecursive As Boolean, _
                                    ByVal overWrite As Boolean)
        Dim i As Integer, nPos As Integer, strDir As String, strFile As String
        Dim strDir_List() As String, strFile_List() As String

        If sourceDir.EndsWith(IO.Path.DirectorySeparatorChar.ToString) = False Then sourceDir &= IO.Path.DirectorySeparatorChar
        If destDir.EndsWith(IO.Path.DirectorySeparatorChar.ToString) = False Then destDir &= IO.Path.DirectorySeparatorChar

        If fRecursive Then
            strDir_List = System.IO.Directory.GetDirectories(sourceDir)
            For i = 0 To strDir_List.GetUpperBound(0)
                ' The leaf name is everything after the last literal backslash, so "C:\a\b" yields
                ' "b". Paths are therefore expected in backslash form.
                nPos = strDir_List(i).LastIndexOf("\")
                strDir = strDir_List(i).Substring(nPos + 1, strDir_List(i).Length - (nPos + 1))
                ' Directory.CreateDirectory does nothing when the folder already exists, so
                ' copying into an existing tree still recurses correctly.
                System.IO.Directory.CreateDirectory(destDir & strDir)
                ' Subfolders are handled depth-first, before the files of the current folder.
                CopyDirectory(strDir_List(i), destDir & strDir, fRecursive, overWrite)
            Next
        End If

        ' Get all files from current source directory
        strFile_List = System.IO.Directory.GetFiles(sourceDir)
        ' Copy each file to target file
        For i = 0 To strFile_List.GetUpperBound(0)
            nPos = strFile_List(i).LastIndexOf("\")
            strFile = strFile_List(i).Substring(nPos + 1, strFile_List(i).Length - (nPos + 1))
            ' The copy is first tried without overwriting. If it fails and the target file does
            ' not exist, the error is real and is rethrown when overWrite is False. If the target
            ' exists and overWrite is False, the file is skipped silently. If overWrite is True,
            ' the copy is retried with overwrite allowed, and a failure there propagates.
            Try
                System.IO.File.Copy(strFile_List(i), destDir & strFile, False)
            Catch ex As Exception
                If overWrite = False AndAlso Not System.IO.File.Exists(destDir & strFile) Then Throw
                If overWrite = True Then System.IO.File.Copy(strFile_List(i), destDir & strFile, True)
            End Try
        Next
    End Sub
#End Region

#Region "LoadXML"


    ''' <summary>
    ''' Builds the configuration path from the folder of the executing assembly plus the XMLConfig
    ''' file name, then parses it into m_pXMLDoc. If loading fails, m_pXMLDoc is set to Nothing and
    ''' the attempted path is shown, so later readers must allow for a missing document.
    ''' </summary>
    Public Sub LoadXML()
        Dim sXMLLoc As String
        Try
            sXMLLoc = System.Reflection.Assembly.GetExecutingAssembly().Location
            ' InStrRev returns the 1-based position of the last backslash, and Left keeps
            ' everything up to and including it. So "C:\bin\Tool.dll" becomes "C:\bin\", ready to
            ' have XMLConfig appended.
            sXMLLoc = Left(sXMLLoc, InStrRev(sXMLLoc, "\"))
            sXMLLoc = sXMLLoc & XMLConfig
            m_pXMLDoc = New System.Xml.XmlDocument
            ' With no resolver, Load does not fetch external resources such as DTDs referenced by
            ' the file.
            m_pXMLDoc.XmlResolver = Nothing
            m_pXMLDoc.Load(sXMLLoc)

        Catch ex As Exception
            m_pXMLDoc = Nothing
            MsgBox("XML document could not be loaded from location" & vbLf & sXMLLoc, MsgBoxStyle.OkOnly, Title)
        End Try
    End Sub

    ''' <summary>
    ''' Exposes the document held in m_pXMLDoc. Setting it lets a caller supply an already loaded
    ''' document instead of calling LoadXML.
    ''' </summary>
    Public Property XMLDocument() As Xml.XmlDocument
        Get
            Return m_pXMLDoc
        End Get
        Set(ByVal Value As Xml.XmlDocument)
            m_pXMLDoc = Value
        End Set
    End Property
    ''' <summary>
    ''' Walks the nodes at NodePath like GetNodeValue, but matches on the AttributeName attribute.
    ''' The value it compares against and the child name it looks for come from locals set inside
    ''' the method, not from parameters. Any exception is swallowed and the function returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetAttributeValue_DOESNOTWORK(ByVal XMLDoc As System.Xml.XmlDocument, _
                                          ByVal NodePath As String, _
                                          ByVal AttributeName As String) As String
        Try

            Dim pXMLNodeList As System.Xml.XmlNodeList = XMLDoc.SelectNodes(NodePath)
            Dim pXMLNode As System.Xml.XmlNode
            Dim pRtnValue As String = ""
            Dim APFunctionValue As String = ""
            Dim ItemName As String = ""
            Dim pXMLNodeList2 As System.Xml.XmlNodeList
            Dim pXMLNode2 As System.Xml.XmlNode

            For Each pXMLNode In pXMLNodeList
                If pXMLNode.Attributes.GetNamedItem(AttributeName).Value = APFunctionValue Then
                    If pXMLNode.HasChildNodes Then
                        pXMLNodeList2 = pXMLNode.ChildNodes
                        For Each pXMLNode2 In pXMLNodeList2
                            If pXMLNode2.Name = ItemName Then
                                pRtnValue = pXMLNode2.InnerText
                                Exit For
                            End If
                        Next
                    End If
                    Exit For
                End If
            Next

            Return pRtnValue
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the named attribute's value on the first node matched by the XPath NodePath. A
    ''' missing node or attribute causes a NullReferenceException, which is swallowed, so the
    ''' function falls through and returns Nothing.
    ''' </summary>
    Public Shared Function GetAttributeValue(ByVal XMLDoc As System.Xml.XmlDocument, _
                                        ByVal NodePath As String, _
                                        ByVal AttributeName As String) As String
        Try

            Return XMLDoc.SelectSingleNode(NodePath).Attributes.GetNamedItem(AttributeName).Value

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Config is the XPath selecting candidate nodes, ApFunctionName is matched against their Name
    ''' attribute, and ParamName is the child element to read. For example, if the matching node has
    ''' no child named ParamName, the call returns DefaultValue.
    ''' </summary>
    Public Shared Function getParam(ByVal XMLDoc As System.Xml.XmlDocument, _
                                    ByVal Config As String, _
                                    ByVal ApFunctionName As String, _
                                    ByVal ParamName As String, _
                                    Optional ByVal DefaultValue As String = "") As String
        Dim strValue As String

        Try

            strValue = GetNodeValue(XMLDoc, Config, ApFunctionName, ParamName)

            ' In Visual Basic, Nothing compares equal to "", so a Nothing result from GetNodeValue
            ' also falls back to DefaultValue.
            If strValue = "" Then strValue = DefaultValue

        Catch ex As Exception
            strValue = DefaultValue
        End Try

        Return strValue

    End Function


    ''' <summary>
    ''' Scans the nodes selected by NodePath until it reaches the first one whose Name attribute
    ''' equals ApFunctionValue. It returns the InnerText of that node's first child named ItemName.
    ''' If no node or child matches, the unassigned result is Nothing. A selected node without a
    ''' Name attribute makes GetNamedItem return Nothing, and the resulting exception is written to
    ''' the console.
    ''' </summary>
    Public Shared Function GetNodeValue(ByVal XMLDoc As System.Xml.XmlDocument, _
                                        ByVal NodePath As String, _
                                        ByVal ApFunctionValue As String, _
                                        ByVal ItemName As String) As String
        Try

            Dim pXMLNodeList As System.Xml.XmlNodeList = XMLDoc.SelectNodes(NodePath)
            Dim pXMLNode As System.Xml.XmlNode
            Dim pRtnValue As String
            Dim pXMLNodeList2 As System.Xml.XmlNodeList
            Dim pXMLNode2 As System.Xml.XmlNode

            For Each pXMLNode In pXMLNodeList
                If pXMLNode.Attributes.GetNamedItem("Name").Value = ApFunctionValue Then
                    If pXMLNode.HasChildNodes Then
                        pXMLNodeList2 = pXMLNode.ChildNodes
                        For Each pXMLNode2 In pXMLNodeList2
                            If pXMLNode2.Name = ItemName Then
                                pRtnValue = pXMLNode2.InnerText
                                ' Leaves only the inner child loop; the first child with the
                                ' requested name wins.
                                Exit For
                            End If
                        Next
                    End If
                    ' Leaves the outer loop as soon as one node matches, even when that node lacks
                    ' the child. Later nodes with the same Name are never examined.
                    Exit For
                End If
            Next

            GetNodeValue = pRtnValue
        Catch ex As Exception
            Console.Write(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Despite the parameter name, DomainName is matched against each coded value's description,
    ''' and the matching code is returned as a string. The comparison ignores case, so a domain
    ''' where code 1 is described as "Low" returns "1" for "low". No match, or any error, returns
    ''' "".
    ''' </summary>
    Public Shared Function ReturnCodedValueDomainCode2(ByVal codedValueDomain As Esri.ArcGIS.Geodatabase.ICodedValueDomain, _
                                                        ByVal DomainName As String) As String
        Dim bFound As Boolean
        Try
            For i As Integer = 0 To codedValueDomain.CodeCount - 1
                If StrComp(DomainName, codedValueDomain.Name(i), CompareMethod.Text) = 0 Then
                    bFound = True
                    Return CStr(codedValueDomain.Value(i))
                End If
            Next i
            ' Reaching this point means the loop finished without a match, since a match returns
            ' immediately.
            If Not bFound Then Return "" ' Was not found, so error, or bad value passed in
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Appends every code of the coded-value domain to the combo box, without clearing it first. It
    ''' returns a Hashtable mapping each description to its code. An empty domain name or a Nothing
    ''' combo returns Nothing. A domain that is not coded-value, or one with duplicate descriptions
    ''' (Hashtable.Add throws on a repeated key), also ends in Nothing, possibly after some items
    ''' have already been added.
    ''' </summary>
    Public Shared Function GetDomain(ByRef pComboBox As ComboBox, _
                                        ByVal sDomainName As String, _
                                        ByVal pWorkspace As IWorkspace) As Hashtable
        Try
            If sDomainName.Length = 0 Then GetDomain = Nothing : Exit Function
            If pComboBox Is Nothing Then GetDomain = Nothing : Exit Function
            Dim pHash As New System.Collections.Hashtable
            Dim pCodedVD As ICodedValueDomain
            pCodedVD = CType(CType(pWorkspace, IWorkspaceDomains).DomainByName(sDomainName), ICodedValueDomain)
            Dim i As Integer
            For i = 0 To pCodedVD.CodeCount - 1
                pHash.Add(pCodedVD.Name(i), pCodedVD.Value(i))
                ' The combo box receives the codes, not the descriptions.
                pComboBox.Items.Add(pCodedVD.Value(i))
            Next i
            GetDomain = pHash
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the workspace of the first top-level map layer that is a feature layer, or Nothing
    ''' when there is none. A failure while reading layers shows a message and yields Nothing.
    ''' </summary>
    Public Shared Function GetWorkspace(ByRef pMap As IMap) As IWorkspace
        Try
            Dim pLayer As ILayer
            For i As Integer = 0 To pMap.LayerCount - 1
                pLayer = pMap.Layer(i)
                If TypeOf pLayer Is IFeatureLayer Then
                    GetWorkspace = (CType(CType(pLayer, IFeatureLayer).FeatureClass, IDataset)).Workspace
                    Exit Function
                End If
            Next i
        Catch ex As Exception
            GetWorkspace = Nothing
            MsgBox("Failed to get workspace", MsgBoxStyle.OkOnly, Title)
        End Try
    End Function


    ''' <summary>
    ''' Appends the domain's codes to the combo box without clearing it. It first maps descriptions
    ''' to codes in a Hashtable and then takes the Hashtable's values through
    ''' HashtableValues2ArrayList. The same duplicate-description and non-coded-domain failures as
    ''' GetDomain apply, but here they are reported as a warning.
    ''' </summary>
    Public Shared Sub AddDomain2ComboBox(ByRef pComboBox As ComboBox, _
                                    ByVal sDomainName As String, _
                                    ByVal pWorkspace As IWorkspace, _
                                    Optional ByVal SelectFirstItem As Boolean = True, _
                                    Optional ByVal IsSorted As Boolean = True)
        Try
            If sDomainName.Length = 0 Then Exit Sub
            If pComboBox Is Nothing Then Exit Sub
            Dim pHash As New System.Collections.Hashtable
            Dim pCodedVD As ICodedValueDomain
            pCodedVD = CType(CType(pWorkspace, IWorkspaceDomains).DomainByName(sDomainName), ICodedValueDomain)
            Dim i As Integer
            For i = 0 To pCodedVD.CodeCount - 1
                pHash.Add(pCodedVD.Name(i), pCodedVD.Value(i))
            Next i
            Dim myArrLst As ArrayList = HashtableValues2ArrayList(pHash)

            ' With no codes the upper bound is -1, which declares a zero-length array, so AddRange
            ' adds nothing.
            Dim RangeValues(myArrLst.Count - 1) As Object
            For i = 0 To myArrLst.Count - 1
                RangeValues(i) = CType(myArrLst(i), Object)
            Next i

            pComboBox.Items.AddRange(RangeValues)
            pComboBox.Sorted = IsSorted
            ' The first item is selected after Sorted is set, so index 0 refers to the item order
            ' in effect at that point.
            If SelectFirstItem = True AndAlso pComboBox.Items.Count > 0 Then pComboBox.SelectedIndex = 0
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the target's items with the source's item objects, in source order. It then applies
    ''' IsSorted and optionally selects the first item. The same objects are added, not copies. Any
    ''' error is swallowed silently.
    ''' </summary>
    Shared Sub CopyItemsFromCombo2Combo(ByVal SourceCombo As ComboBox, _
                                        ByVal TargetCombo As ComboBox, _
                                        Optional ByVal FirstItemSelected As Boolean = False, _
                                        Optional ByVal IsSorted As Boolean = False)
        Try
            TargetCombo.Items.Clear()
            For J As Integer = 0 To SourceCombo.Items.Count - 1
                TargetCombo.Items.Add(SourceCombo.Items.Item(J))
            Next
            TargetCombo.Sorted = IsSorted
            If FirstItemSelected = True AndAlso TargetCombo.Items.Count > 0 Then TargetCombo.SelectedIndex = 0
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Same copy as CopyItemsFromCombo2Combo, but Sorted is left untouched, so the target keeps its
    ''' current sorting setting.
    ''' </summary>
    Shared Sub CopyItemsFromCombo2Combo1(ByVal SourceCombo As ComboBox, _
                                        ByVal TargetCombo As ComboBox, _
                                        ByVal SelectedFirstItem As Boolean)
        Try
            TargetCombo.Items.Clear()
            For J As Integer = 0 To SourceCombo.Items.Count - 1
                TargetCombo.Items.Add(SourceCombo.Items.Item(J))
            Next
            If SelectedFirstItem = True AndAlso TargetCombo.Items.Count > 0 Then TargetCombo.SelectedIndex = 0
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Clears the combo box and adds one item per row, joining the two field values with a space. A
    ''' row with 12 and "Main" gives "12 Main". Rows where either value is null are skipped. A
    ''' Nothing table or a missing field leaves the combo box empty.
    ''' </summary>
    Public Shared Sub AddTwoFields2ComboBox(ByVal SourceField1 As String, ByVal SourceField2 As String, ByVal SourceTable As ITable, ByRef pComboBox As ComboBox, Optional ByVal SelectFirstItem As Boolean = True)
        Dim Cur As ICursor = Nothing
        Try
            pComboBox.Items.Clear()
            If Not SourceTable Is Nothing Then
                Dim iField1 As Integer = SourceTable.FindField(SourceField1)
                Dim iField2 As Integer = SourceTable.FindField(SourceField2)
                ' FindField returns -1 for a missing field, so both fields must be found.
                If iField1 >= 0 And iField2 >= 0 Then
                    Cur = SourceTable.Search(Nothing, False)
                    Dim pRow As IRow = Cur.NextRow
                    Dim pValue As String
                    Do While Not pRow Is Nothing
                        If Not TypeOf pRow.Value(iField1) Is DBNull AndAlso Not TypeOf pRow.Value(iField2) Is DBNull Then
                            pValue = CStr(pRow.Value(iField1))
                            pValue = pValue & " " & CStr(pRow.Value(iField2))
                            pComboBox.Items.Add(pValue)
                        End If
                        pRow = Cur.NextRow
                    Loop
                End If
            End If
            If SelectFirstItem = True AndAlso pComboBox.Items.Count > 0 Then pComboBox.SelectedIndex = 0
            ' The cursor is released here and again in Finally. Setting Cur to Nothing after the
            ' first release stops the Finally block from releasing it twice, while Finally still
            ' covers the exception path.
            If Not Cur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(Cur)
                Cur = Nothing
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
        Finally
            If Not Cur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(Cur)
                Cur = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Clears the combo box and adds each distinct non-null value of the field, in the order first
    ''' seen. Values are compared by their string form, so the numbers 1 and 1.0 count as different
    ''' only if CStr renders them differently. Unlike the other fillers, the first item is always
    ''' selected when there is one.
    ''' </summary>
    Public Shared Sub AddUniqueFieldValues2ComboBox(ByVal SourceField As String, ByVal SourceTable As ITable, ByRef pComboBox As ComboBox, Optional ByVal IsSorted As Boolean = True)
        Dim Cur As ICursor = Nothing
        Try
            Dim pValue As String
            Dim ArLst As New ArrayList
            pComboBox.Items.Clear()
            If Not SourceTable Is Nothing Then
                Dim iField As Integer = SourceTable.FindField(SourceField)
                If iField >= 0 Then
                    Cur = SourceTable.Search(Nothing, False)
                    Dim pRow As IRow = Cur.NextRow
                    Do While Not pRow Is Nothing
                        If Not TypeOf pRow.Value(iField) Is DBNull Then
                            pValue = CStr(pRow.Value(iField))
                            If Not ArLst.Contains(pValue) Then
                                ArLst.Add(pValue)
                                pComboBox.Items.Add(pValue)
                            End If
                        End If
                        pRow = Cur.NextRow
                    Loop
                End If
            End If
            pComboBox.Sorted = IsSorted
            If pComboBox.Items.Count > 0 Then pComboBox.SelectedIndex = 0
            If Not Cur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(Cur)
                Cur = Nothing
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
        Finally
            If Not Cur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(Cur)
                Cur = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Clears the combo box and adds every non-null value of the field from rows passing QF.
    ''' Passing Nothing for QF reads all rows. Duplicates are kept. Values are gathered into an
    ''' array first and added with one AddRange call.
    ''' </summary>
    Public Shared Sub AddField2ComboBox(ByVal SourceField As String, ByVal SourceTable As ITable, ByRef pComboBox As ComboBox, Optional ByVal SelectFirstItem As Boolean = True, Optional ByVal IsSorted As Boolean = True, Optional ByVal QF As IQueryFilter = Nothing)
        Dim Cur As ICursor = Nothing
        Try
            Dim nR As Integer = If(SourceTable Is Nothing, 0, SourceTable.RowCount(QF))
            Dim pValue As String
            Dim ArrLst As New ArrayList
            pComboBox.Items.Clear()
            If Not SourceTable Is Nothing Then
                Dim iField As Integer = SourceTable.FindField(SourceField)
                If iField >= 0 Then
                    Cur = SourceTable.Search(QF, False)
                    Dim pRow As IRow = Cur.NextRow
                    Do While Not pRow Is Nothing
                        If Not TypeOf pRow.Value(iField) Is DBNull Then
                            pValue = CStr(pRow.Value(iField))
                            ArrLst.Add(pValue)
                        End If
                        pRow = Cur.NextRow
                    Loop
                End If
            End If

            Dim RangeValues(ArrLst.Count - 1) As Object
            For i As Integer = 0 To ArrLst.Count - 1
                RangeValues(i) = CType(ArrLst(i), Object)
            Next i

            pComboBox.Items.AddRange(RangeValues)

            pComboBox.Sorted = IsSorted
            If SelectFirstItem = True AndAlso pComboBox.Items.Count > 0 Then pComboBox.SelectedIndex = 0
            If Not Cur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(Cur)
                Cur = Nothing
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
        Finally
            If Not Cur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(Cur)
                Cur = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Consumes pCur and returns its rows as text: values are separated by tabs, and each row ends
    ''' with a carriage return only. Geometry, OID, blob and raster fields are left out. For fields
    ''' OID, NAME and AREA, a row (5, "Lake", 2.5) becomes Lake, a tab, 2.5 and a carriage return.
    ''' On error a warning is shown and Nothing is returned.
    ''' </summary>
    Public Shared Function Cursor2CommaDelimitedText_OLD(ByVal pCur As ICursor) As String
        Dim sText As String = ""
        Try
            Dim pRow As IRow
            Dim pFld As IField
            Dim i As Integer
            Dim strVal As String
            Dim sRowVal As String
            Dim FCou As Integer = pCur.Fields.FieldCount
            'Write the Field Value
            pRow = pCur.NextRow
            Do Until pRow Is Nothing
                sRowVal = ""
                ' J counts only the included fields, so the first included value gets no leading
                ' tab even when earlier fields were skipped.
                Dim J As Integer = -1
                For i = 0 To FCou - 1
                    pFld = pCur.Fields.Field(i)
                    If pFld.Type <> esriFieldType.esriFieldTypeGeometry And pFld.Type <> _
                            esriFieldType.esriFieldTypeOID And pFld.Type <> esriFieldType.esriFieldTypeBlob _
                            And pFld.Type <> esriFieldType.esriFieldTypeRaster Then

                        J = J + 1

                        ' CStr fails on a null (DBNull) value, so nulls, and anything else that
                        ' cannot be converted, are written as empty strings and keep the column
                        ' positions aligned.
                        Try
                            strVal = CStr(pRow.Value(i))
                        Catch
                            strVal = ""
                        End Try
                        If J = 0 Then
                            sRowVal = strVal
                        Else
                            sRowVal = sRowVal & Chr(9) & strVal
                        End If
                    End If
                Next
                sRowVal = sRowVal & Chr(13)
                sText = sText & sRowVal
                pRow = pCur.NextRow
            Loop
            Return sText
        Catch ex As Exception
            ApConfigBasic.ShowMsg(ErrorMessage(ex), MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Function


#End Region

End Class
