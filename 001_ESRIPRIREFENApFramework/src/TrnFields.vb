Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.PRIREFEN.ApFramework
<System.Runtime.InteropServices.ProgId("TrnFields_NET.TrnFields")> Public Class TrnFields
    Implements System.Collections.IEnumerable
    'local variable to hold collection
    Private mCol As Collection

    ''' <summary>
    ''' Always returns True when no error is raised. A key that is already present makes
    ''' Collection.Add throw.
    ''' </summary>
    Public Function Add(ByRef oTrnField As TrnField, Optional ByRef sKey As String = "") As Boolean
        'create a new object
        Dim objNewMember As TrnField


        'set the properties passed into the method
        objNewMember = New TrnField
        objNewMember = oTrnField
        Dim Add_Renamed As Boolean = True
        If Len(sKey) = 0 Then
            mCol.Add(objNewMember)
        Else
            mCol.Add(objNewMember, sKey)
        End If


        'return the object created
        Add = Add_Renamed
        objNewMember = Nothing


    End Function

    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As TrnField
        Get
            'used when referencing an element in the collection
            'vntIndexKey contains either the Index or Key to the collection,
            'this is why it is declared as a Variant
            'Syntax: Set foo = x.Item(xyz) or Set foo = x.Item(5)
            On Error GoTo ErrHandler
            ' A missing key or out-of-range index yields Nothing instead of an error. Numeric
            ' indexes are 1-based.
            Item = mCol.Item(vntIndexKey)
            Exit Property
ErrHandler:
            Item = Nothing
        End Get
    End Property


    Public ReadOnly Property Count() As Integer
        Get
            'used when retrieving the number of elements in the
            'collection. Syntax: Debug.Print x.Count
            Count = mCol.Count()
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        'this property allows you to enumerate
        'this collection with the For...Each syntax
        GetEnumerator = mCol.GetEnumerator
    End Function

    Public Sub Remove(ByRef vntIndexKey As Object)
        'used when removing an element from the collection
        'vntIndexKey contains either the Index or Key, which is why
        'it is declared as a Variant
        'Syntax: x.Remove(xyz)

        On Error Resume Next
        ' Removing a missing key or index is silently ignored.
        mCol.Remove(vntIndexKey)
        On Error GoTo 0
    End Sub
    Private Sub Class_Initialize_Renamed()
        'creates the collection when this class is created
        mCol = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        'destroys collection when this class is terminated
        mCol = Nothing
    End Sub

    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub
    ''' <summary>
    ''' Resolves each mapping's field positions and quote characters against the two tables and
    ''' returns how many entries needed the object-ID fallback or stayed unresolved.
    ''' </summary>
    Public Function UpdateIndex(ByRef pTbFrom As ITable, ByRef pTbTo As ITable) As Short
        Dim pTrnField As TrnField
        Dim fldFrom As String
        Dim fldTo As String
        Dim pFld As IField
        Dim i As Short = 0
        For Each pTrnField In mCol
            If Not pTrnField Is Nothing Then
                fldFrom = pTrnField.FromField
                fldTo = pTrnField.ToField
                ' Mappings with a blank from- or to-name keep whatever indexes and quotes they
                ' already held.
                If (Trim(fldFrom) <> "" And Trim(fldTo) <> "") Then
                    ' FindField returns -1 for a missing field, so a negative index means the name
                    ' was not found.
                    pTrnField.lFromField = pTbFrom.Fields.FindField(fldFrom)
                    pTrnField.lToField = pTbTo.Fields.FindField(fldTo)
                    If (pTrnField.lFromField >= 0) Then
                        pFld = pTbFrom.Fields.Field(pTrnField.lFromField)
                        If Not (pFld Is Nothing) Then
                            Select Case pFld.Type
                                ' Only string fields get a single-quote character. Numeric, OID
                                ' and every other type get an empty one.
                                Case esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID, esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeSmallInteger
                                    pTrnField.qtF = ""
                                Case esriFieldType.esriFieldTypeString
                                    pTrnField.qtF = "'"
                                Case Else
                                    pTrnField.qtF = ""
                            End Select
                        End If
                    End If
                    If (pTrnField.lToField >= 0) Then
                        pFld = pTbTo.Fields.Field(pTrnField.lToField)
                        If Not (pFld Is Nothing) Then
                            Select Case pFld.Type
                                Case esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID, esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeSmallInteger
                                    pTrnField.qtT = ""
                                Case esriFieldType.esriFieldTypeString
                                    pTrnField.qtT = "'"
                                Case Else
                                    pTrnField.qtT = ""
                            End Select
                        End If
                    End If
                End If
            End If
            ' Entries that are blank, unresolved, or fixed by the object-ID fallback below are all
            ' counted in the return value, because the counter is bumped before knowing whether
            ' the fallback found anything.
            If (pTrnField.lToField < 0) Or (pTrnField.lFromField < 0) Then
                ' "OID" is matched in any letter case, but "OBJECTID" only in upper case. The
                ' target name becomes the object-ID field name plus "ORG", e.g. OBJECTID ->
                ' OBJECTIDORG.
                If (UCase(pTrnField.FromField) = "OID" Or pTrnField.FromField = "OBJECTID") Then
                    If (pTbFrom.HasOID) Then
                        pTrnField.FromField = pTbFrom.OIDFieldName
                        pTrnField.ToField = pTbFrom.OIDFieldName & "ORG"
                        pTrnField.lFromField = pTbFrom.Fields.FindField(pTbFrom.OIDFieldName)
                        pTrnField.lToField = pTbTo.Fields.FindField(pTrnField.ToField)
                    End If
                End If
                i = i + 1
            End If
        Next
        UpdateIndex = i

    End Function

    ''' <summary>
    ''' Joins the entries with CRLF and no trailing break, so an empty collection gives "". An entry
    ''' whose text raises an error is left out.
    ''' </summary>
    Public Function toString_Renamed() As String
        Dim pFld As TrnField
        Dim csvt As String = ""
        On Error Resume Next
        Dim i As Short = 0
        For Each pFld In mCol
            If i = 0 Then
                csvt = pFld.toString_Renamed("")
            Else
                csvt = csvt & vbCrLf & pFld.toString_Renamed("")
            End If
            i = i + 1
        Next
        toString_Renamed = csvt
    End Function
End Class
End Namespace
