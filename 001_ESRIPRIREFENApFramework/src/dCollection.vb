Imports System.Collections
Imports System.Runtime.InteropServices

Namespace ESRI.PRIREFEN.ApFramework


''' <summary>
''' Keeps values in a VB Collection and mirrors every accepted key in mkey, in the same order, so
''' keys can be listed, joined and searched. Lookups check mkey first, so they are case-sensitive
''' even though Collection keys are not.
''' </summary>
<ProgId("dCollection_NET.dCollection")> _
Public Class dCollection
    Implements IEnumerable
    'define the cutoff value to switch to the simpler algorithm
    Dim CutOff As Integer
    'local variable to hold collection
    Private mCol As Collection
    ''' <summary>
    ''' An entry is appended only after mCol accepts the value. An empty key is stored here as ""
    ''' even though the value went into mCol without a key.
    ''' </summary>
    Private mkey As List(Of String)

    ''' <summary>
    ''' Returns False when the add fails. A duplicate key, compared case-insensitively
    ''' by Collection, throws inside mCol.Add. That skips mkey.Add and leaves both lists unchanged.
    ''' </summary>
    Public Function Add(ByVal objNewMember As Object, ByVal sKey As String) As Boolean
        'create a new object
        'set the properties passed into the method
        Try
            If Len(sKey) = 0 Then
                mCol.Add(objNewMember)
            Else
                mCol.Add(objNewMember, sKey)
            End If
            ' Must stay after the mCol.Add calls so that a rejected key never reaches mkey.
            mkey.Add(sKey)
        Catch ex As Exception
            Return False
        End Try


        Return True

    End Function
    ''' <summary>
    ''' Removes and then re-adds, so the value moves to the end of the enumeration order. The
    ''' removal result is overwritten, so a missing key is not an error. Both callees catch their
    ''' own errors and Add, with the key removed, returns True, so this returns True.
    ''' </summary>
    Public Function SetValue(ByRef objNewMember As Object, ByVal sKey As String) As Boolean
        Dim bReturn As Boolean = True

        Try
            bReturn = RemoveByKey(sKey)
            bReturn = Add(objNewMember, sKey)
        Catch ex As Exception
            bReturn = False
        End Try

        Return bReturn
    End Function
    Public Sub removeAll()
        ' Walks from Count down to 1 because Collection is 1-based and each Remove shifts later
        ' items down. Removing upward would skip items.
        For i = mCol.Count To 1 Step -1
            Try
                mCol.Remove(i)
            Catch ex As Exception

            End Try

        Next
        ' Cleared even if some removals failed.
        mkey.Clear()

    End Sub


    ''' <summary>
    ''' Returns Nothing both for a missing key and for a stored Nothing value.
    ''' </summary>
    Public Function GetValue(ByVal sKey As String) As Object

        Try
            If mkey.Contains(sKey) Then
                Return mCol.Item(sKey)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As Object
        Get

            Try
                'used when referencing an element in the collection
                'vntIndexKey contains either the Index or Key to the collection,
                'this is why it is declared as a Variant
                'Syntax: Set foo = x.Item(xyz) or Set foo = x.Item(5)
                If mkey.Contains(vntIndexKey) OrElse Not TypeOf vntIndexKey Is String Then
                    Return mCol.Item(vntIndexKey)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try


        End Get
    End Property


    Public ReadOnly Property Count() As Integer
        Get
            'used when retrieving the number of elements in the
            'collection. Syntax: Debug.Print x.Count
            Return mCol.Count()
        End Get
    End Property

    ''' <summary>
    ''' Yields the values, not the keys, in insertion order.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        'this property allows you to enumerate
        'this collection with the For...Each syntax
        Return mCol.GetEnumerator
    End Function

    Public Function get_Item2(ByVal vntIndexKey As Object, Optional ByVal DefaultValue As Object = Nothing) As Object
        get_Item2 = Nothing
        Try
            'used when referencing an element in the collection
            'vntIndexKey contains either the Index or Key to the collection,
            'this is why it is declared as a Variant
            'Syntax: Set foo = x.Item(xyz) or Set foo = x.Item(5)
            If mkey.Contains(vntIndexKey) OrElse Not TypeOf vntIndexKey Is String Then
                get_Item2 = mCol.Item(vntIndexKey)
            Else
                get_Item2 = DefaultValue
            End If
        Catch ex As Exception
            get_Item2 = DefaultValue
        End Try
    End Function

    ''' <summary>
    ''' The two removals sit in separate Try blocks; mkey is cleaned only when mCol removed the
    ''' key. False then means mCol.Remove failed. Only the first entry matching without regard to case is dropped.
    ''' </summary>
    Public Function RemoveByKey(ByVal sKey As String) As Boolean
        Dim bReturn As Boolean = True

        'used when removing an element from the collection
        'vntIndexKey contains either the Index or Key, which is why
        'it is declared as a Variant
        'Syntax: x.Remove(xyz)

        Try
            mCol.Remove(sKey)
        Catch ex As Exception
            bReturn = False
        End Try
        Try
            If bReturn Then mkey.RemoveAt(mkey.FindIndex(Function(k) String.Compare(k, sKey, True) = 0))
        Catch ex As Exception
            bReturn = False
        End Try


        Return bReturn
    End Function

    ''' <summary>
    ''' Returns the 0-based position of the first key equal to v, or -1. FindValueIndex, by
    ''' contrast, is 1-based.
    ''' </summary>
    Private Function FindIndex(ByVal mkey As List(Of String), ByRef v As Object) As Integer
        Dim i As Integer

        FindIndex = -1
        For i = 0 To mkey.Count - 1
            If v = mkey.Item(i) Then
                FindIndex = i
                Exit For
            End If
        Next i

    End Function

    Private Sub Class_Initialize_Renamed()
        'creates the collection when this class is created
        mCol = New Collection
        mkey = New List(Of String)
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        'destroys collection when this class is terminated
        mCol = Nothing
        mkey = Nothing

    End Sub
    ''' <summary>
    ''' Joins keys in insertion order: keys a, b, c with "; " give "a; b; c". A blank delimiter
    ''' becomes ",". Empty keys, leading ones too, keep their place: keys "", a give ",a".
    ''' </summary>
    Public Function ReturnKeysAsString(Optional ByVal sDel As String = ",") As String
        On Error Resume Next
        Dim sKey As String
        ReturnKeysAsString = ""
        If mkey IsNot Nothing Then
            If Trim(sDel) = "" Then
                sDel = ","
            End If
            ReturnKeysAsString = ""
            Dim bFirst As Boolean = True
            For Each sKey In mkey
                If bFirst Then
                    ReturnKeysAsString = sKey
                    bFirst = False
                Else
                    ReturnKeysAsString = ReturnKeysAsString & sDel & sKey
                End If
            Next sKey
        End If


    End Function
    ''' <summary>
    ''' Returns the live list rather than a copy. Changing it breaks its pairing with mCol.
    ''' </summary>
    Public Function ReturnKeys() As List(Of String)
        Return mkey

    End Function
    Public Function ReturnValues() As Collection
        Return mCol


    End Function
    ''' <summary>
    ''' A missing key returns sDefaultReturn, but an error returns "" rather than the default.
    ''' </summary>
    Public Function GetValueString(ByVal sKey As String, Optional ByVal sDefaultReturn As String = "") As Object

        Try
            If mkey.Contains(sKey) Then
                Return CStr(mCol.Item(sKey))
            Else
                Return sDefaultReturn
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' When bCaseSensitive is False, both sides go through UCase. A value that cannot become a
    ''' String ends the search with False.
    ''' </summary>
    Public Function bValueExist(ByVal sValue As String, ByVal bCaseSensitive As Boolean) As Boolean
        Dim sTmp As String
        Try
            If bCaseSensitive = False Then
                sValue = UCase(sValue)
            End If
            bValueExist = False
            For Each sTmp In mCol
                If bCaseSensitive = False Then
                    sTmp = UCase(sTmp)
                End If
                If sTmp = sValue Then
                    bValueExist = True
                    Exit For
                End If

            Next

        Catch ex As Exception
            bValueExist = False
        End Try

    End Function
    Public Function FindIndexOfKey(ByVal v As Object) As Integer
        FindIndexOfKey = FindIndex(mkey, v)
    End Function
    ''' <summary>
    ''' Returns the 1-based position of the first value that Equals v, 0 when none match, and -1
    ''' when an item raises, e.g. a stored Nothing.
    ''' </summary>
    Public Function FindValueIndex(ByVal v As Object) As Integer
        Dim i As Integer
        FindValueIndex = 0
        Try


            For i = 1 To mCol.Count
                If mCol.Item(i).Equals(v) Then
                    FindValueIndex = i
                    Exit For
                End If
            Next
        Catch ex As Exception
            ApConfigBasic.write2Log("FindValueIndex,-314 " & ex.ToString)
            FindValueIndex = -1
        End Try

    End Function
    ''' <summary>
    ''' Returns "-1" when no value matches. Errors are not caught here.
    ''' </summary>
    Public Function FindValueKey(ByVal v As Object) As String
        FindValueKey = "-1"


        For Each sKey As String In mkey
            If sKey <> "" AndAlso mCol.Item(sKey).Equals(v) Then
                FindValueKey = sKey
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Sorts List(min..max) ascending in place. The array is passed ByVal, but arrays are
    ''' references, so the caller's array changes.
    ''' </summary>
    Private Sub QuicksortString(ByVal List() As String, ByVal min As Integer, ByVal max As Integer)
        Dim Med As String 'Median value of the list
        Dim i, j As Integer 'i starts at bottom j at top

        ' CutOff is never assigned in this class, so it stays 0. Only an empty range (max < min)
        ' takes this branch; a single element falls through and ends with two empty recursive
        ' calls.
        If max - min < CutOff Then
            SelectionsortString(List, min, max)
            Exit Sub
        End If


        Dim Start As Integer
        'pick median as pivot and put it on top
        start = Int((max - min + 1) * Rnd + min)
        Med = List(start)
        ' The pivot is held in Med and its slot takes List(min), leaving position min as the hole
        ' the scans fill.
        List(start) = List(min)

        i = min : j = max

        ' j moves down past values >= Med and i moves up past values < Med. Each value found is
        ' moved into the current hole. When they meet, Med is written there.
        Do Until j <= i
            Do While List(j) >= Med
                j = j - 1
                If j <= i Then Exit Do
            Loop

            If j <= i Then
                List(i) = Med
                Exit Do
            End If

            List(i) = List(j) 'replace null in bottom

            i = i + 1
            Do While List(i) < Med
                i = i + 1
                If i >= j Then Exit Do
            Loop

            If i >= j Then
                i = j
                List(j) = Med 'all done, put pivot in place 
            Else
                List(j) = List(i)
            End If
        Loop

        ' Med is final at i, so it is excluded from both halves.
        QuicksortString(List, min, i - 1)
        QuicksortString(List, i + 1, max)

    End Sub


    ''' <summary>
    ''' Insertion sort on indices. inValue is not changed, and SrtIndex(0..n-1) receives positions
    ''' in ascending value order. SrtIndex needs at least one element even when n is 0. Later equal
    ''' values go first: values 3, 1, 3 give 1, 2, 0.
    ''' </summary>
    Public Sub SortByValue(ByVal inValue As Object, ByRef SrtIndex() As Integer, ByRef n As Integer)
        Dim j, k As Integer
        SrtIndex(0) = 0
        For j = 1 To n - 1
            k = j
            While k >= 1
                If inValue(SrtIndex(k - 1)) < inValue(j) Then Exit While
                SrtIndex(k) = SrtIndex(k - 1)
                k = k - 1
            End While
            SrtIndex(k) = j
        Next j

    End Sub


    ''' <summary>
    ''' Integer version of QuicksortString, with the same random pivot and hole-filling partition.
    ''' </summary>
    Private Sub Quicksort(ByVal List() As Integer, ByVal min As Integer, ByVal max As Integer)
        Dim Med As Integer 'Median value of the list
        Dim i, j As Integer 'i starts at bottom j at top

        If max - min < CutOff Then
            Selectionsort(List, min, max)
            Exit Sub
        End If


        Dim Start As Integer
        'pick median as pivot and put it on top
        start = Int((max - min + 1) * Rnd + min)
        Med = List(start)

        List(start) = List(min)

        i = min : j = max

        Do Until j <= i
            Do While List(j) >= Med
                j = j - 1
                If j <= i Then Exit Do
            Loop

            If j <= i Then
                List(i) = Med
                Exit Do
            End If

            List(i) = List(j) 'replace null in bottom

            i = i + 1
            Do While List(i) < Med
                i = i + 1
                If i >= j Then Exit Do
            Loop

            If i >= j Then
                i = j
                List(j) = Med 'all done, put pivot in place 
            Else
                List(j) = List(i)
            End If
        Loop

        Quicksort(List, min, i - 1)
        Quicksort(List, i + 1, max)

    End Sub

    ''' <summary>
    ''' Nothing gives False, and an empty collection gives True. An item that cannot convert to
    ''' String jumps to Handler and gives False.
    ''' </summary>
    Public Function IsNumericCollection(ByVal CollectionIn As Collection) As Boolean


        On Error GoTo Handler
        Dim errpos As Integer
        Dim tmpStr As String
        If CollectionIn Is Nothing Then
            errpos = 1
            GoTo Handler
        Else

            IsNumericCollection = True
            For Each tmpStr In CollectionIn
                If IsNumeric(tmpStr) = False Then
                    IsNumericCollection = False
                    Exit For
                End If

            Next tmpStr
            Exit Function
        End If

Handler:
        IsNumericCollection = False

    End Function
    ''' <summary>
    ''' Fills nArray with the items as Integers, sorted, and returns the count. An empty collection
    ''' returns 0 with an empty array. Nothing, a non-numeric item or a value outside Integer range
    ''' returns -1. CInt rounds halves to even: "2.5" gives 2.
    ''' </summary>
    Public Function ReturnSortedNumeric(ByRef nArray() As Integer, ByRef CollectionIn As Collection) As Integer


        On Error GoTo Handler
        Dim errpos As Integer
        ReturnSortedNumeric = 0
        If CollectionIn Is Nothing Then
            errpos = 1
            GoTo Handler
        End If
        Dim nCount As Integer
        nCount = CollectionIn.Count
        Dim pNumbers() As Object
        ReDim pNumbers(nCount - 1)
        Dim i As Integer


        If IsNumericCollection(CollectionIn) Then
            ReDim nArray(nCount - 1)
            i = 0
            Dim spString As String
            For Each spString In CollectionIn
                nArray(i) = CInt(spString)
                i = i + 1
            Next spString
            Quicksort(nArray, 0, nCount - 1)
        Else
            ReturnSortedNumeric = 1

            GoTo Handler
        End If

        ReturnSortedNumeric = nCount
        Exit Function
Handler:
        ReturnSortedNumeric = -1

    End Function
    ''' <summary>
    ''' Returns the count and the items as sorted strings, or -1 when the collection is Nothing. An
    ''' empty collection returns 0.
    ''' </summary>
    Public Function ReturnSortedString(ByRef sArray() As String, ByRef CollectionIn As Collection) As Integer

        On Error GoTo Handler
        Dim errpos As Integer
        ReturnSortedString = 0
        If CollectionIn Is Nothing Then
            errpos = 1
            GoTo Handler
        End If
        Dim nCount As Integer
        nCount = CollectionIn.Count
        Dim i As Integer
        ReDim sArray(nCount - 1)
        i = 0
        Dim spString As String
        For Each spString In CollectionIn
            sArray(i) = spString
            i = i + 1
        Next spString
        QuicksortString(sArray, 0, nCount - 1)

        ReturnSortedString = nCount
        Exit Function
Handler:
        ReturnSortedString = -1

    End Function


    ''' <summary>
    ''' Moves the smallest remaining value into idx1. When it is already there, both writes store
    ''' the same value.
    ''' </summary>
    Private Sub Selectionsort(ByRef List() As Integer, ByRef min As Integer, ByRef max As Integer)
        Dim tempValue As Integer
        Dim tempIndex As Integer
        For idx1 As Integer = min To max - 1
            tempValue = List(idx1)
            tempIndex = idx1
            For idx2 As Integer = idx1 + 1 To max
                If (List(idx2) < tempValue) Then
                    tempValue = List(idx2)
                    tempIndex = idx2
                End If
            Next idx2

            ' Swap items if out of place. 
            List(tempIndex) = List(idx1)
            List(idx1) = tempValue
        Next idx1
    End Sub
    Private Sub SelectionsortString(ByRef List() As String, ByRef min As Integer, ByRef max As Integer)
        Dim tempValue As String
        Dim tempIndex As Integer
        For idx1 As Integer = min To max - 1
            tempValue = List(idx1)
            tempIndex = idx1
            For idx2 As Integer = idx1 + 1 To max
                If (List(idx2) < tempValue) Then
                    tempValue = List(idx2)
                    tempIndex = idx2
                End If
            Next idx2

            ' Swap items if out of place. 
            List(tempIndex) = List(idx1)
            List(idx1) = tempValue
        Next idx1
    End Sub
    ''' <summary>
    ''' Double version of ReturnSortedNumeric, with the same return codes.
    ''' </summary>
    Public Function ReturnSortedDouble(ByRef nArray() As Double, ByRef CollectionIn As Collection) As Integer

        On Error GoTo Handler
        Dim errpos As Integer
        ReturnSortedDouble = 0
        If CollectionIn Is Nothing Then
            errpos = 1
            GoTo Handler
        End If
        Dim nCount As Integer
        nCount = CollectionIn.Count
        Dim pNumbers() As Object
        ReDim pNumbers(nCount - 1)
        Dim i As Integer


        If IsNumericCollection(CollectionIn) Then
            ReDim nArray(nCount - 1)
            i = 0
            Dim spString As String
            For Each spString In CollectionIn
                nArray(i) = CDbl(spString)
                i = i + 1
            Next spString
            QuicksortDouble(nArray, 0, nCount - 1)
        Else
            ReturnSortedDouble = 1

            GoTo Handler
        End If

        ReturnSortedDouble = nCount
        Exit Function
Handler:
        ReturnSortedDouble = -1

    End Function
    ''' <summary>
    ''' Unlike the other sorts this one is Public, and it takes the array ByRef.
    ''' </summary>
    Public Sub QuicksortDouble(ByRef List() As Double, ByVal min As Integer, ByVal max As Integer)
        Dim Med As Double 'Median value of the list
        Dim i, j As Integer 'i starts at bottom j at top

        If max - min < CutOff Then
            SelectionsortDouble(List, min, max)
            Exit Sub
        End If


        Dim Start As Integer
        'pick median as pivot and put it on top
        Start = CInt(Int((max - min + 1) * Rnd() + min))
        Med = List(Start)

        List(Start) = List(min)

        i = min : j = max

        Do Until j <= i
            Do While List(j) >= Med
                j = j - 1
                If j <= i Then Exit Do
            Loop

            If j <= i Then
                List(i) = Med
                Exit Do
            End If

            List(i) = List(j) 'replace null in bottom

            i = i + 1
            Do While List(i) < Med
                i = i + 1
                If i >= j Then Exit Do
            Loop

            If i >= j Then
                i = j
                List(j) = Med 'all done, put pivot in place 
            Else
                List(j) = List(i)
            End If
        Loop

        QuicksortDouble(List, min, i - 1)
        QuicksortDouble(List, i + 1, max)

    End Sub
    Private Sub SelectionsortDouble(ByRef List() As Double, ByRef min As Integer, ByRef max As Integer)
        Dim tempValue As Double
        Dim tempIndex As Integer
        For idx1 As Integer = min To max - 1
            tempValue = List(idx1)
            tempIndex = idx1
            For idx2 As Integer = idx1 + 1 To max
                If (List(idx2) < tempValue) Then
                    tempValue = List(idx2)
                    tempIndex = idx2
                End If
            Next idx2

            ' Swap items if out of place. 
            List(tempIndex) = List(idx1)
            List(idx1) = tempValue
        Next idx1
    End Sub

End Class
End Namespace
