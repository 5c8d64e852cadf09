Imports System.Collections.Generic
Imports System.Runtime.InteropServices

<ProgId("dCollection_NET.dCollection")> _
Public Class dCollection
    Implements System.Collections.IEnumerable

    ''' <summary>
    ''' Never assigned in this class, so it stays 0. Only empty ranges (max &lt; min) reach the
    ''' selection sorts; every other range, even a single item, is partitioned.
    ''' </summary>
    Private CutOff As Integer ' Sort cutoff for quicksort.
    Private mCol As Collection 'local collection
    Private mkey As List(Of String)
    ''' <summary>
    ''' Returns False when the Collection rejects a duplicate key; that exception skips
    ''' mkey.Add, so keys and values stay one-to-one. An empty key stores the value without a key
    ''' but still records "" in mkey, which keeps the pairing.
    ''' </summary>
    Public Function Add(ByVal objNewMember As Object, ByVal sKey As String) As Boolean 'Add Function
        Try
            If Len(sKey) = 0 Then
                mCol.Add(objNewMember)
            Else
                mCol.Add(objNewMember, sKey)
            End If
            mkey.Add(sKey)
        Catch ex As Exception
            Return False
        End Try
        Add = True
    End Function

    ''' <summary>
    ''' Replaces a value by removing and re-adding it, so it moves to the end of the order. The
    ''' result comes from Add, which finds the key removed and returns True, so a missing key is
    ''' not reported.
    ''' </summary>
    Public Function SetValue(ByRef objNewMember As Object, ByVal sKey As String) As Boolean
        SetValue = True
        Try
            SetValue = RemoveByKey(sKey)
            SetValue = Add(objNewMember, sKey)
        Catch ex As Exception
            SetValue = False
        End Try

    End Function

    Public Sub removeAll()
        Dim i As Integer
        ' Removes from the last position down, so each index stays valid as later items shift.
        For i = mCol.Count To 1 Step -1
            Try
                mCol.Remove(i)
            Catch ex As Exception
            End Try
        Next

        mkey.Clear()
    End Sub

    Public Function GetValue(ByVal sKey As String) As Object
        Try
            ' Lookups are gated on mkey, which compares case-sensitively, while Collection keys
            ' ignore case. A key that differs only in case therefore returns Nothing here, even
            ' though the Collection would accept it.
            If mkey.Contains(sKey) = True Then
                GetValue = mCol(sKey)
            Else
                GetValue = Nothing
            End If
        Catch ex As Exception
            GetValue = Nothing
        End Try

    End Function

    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As Object 'Get Property (to return a value given a key)
        Get
            Try
                If mkey.Contains(vntIndexKey) = True Then
                    Item = mCol(vntIndexKey)
                Else
                    Item = Nothing
                End If
            Catch ex As Exception
                Item = Nothing
            End Try

        End Get
    End Property


    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property

    ''' <summary>
    ''' Enumerates the stored values, not the keys.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mCol.GetEnumerator

    End Function
    Public ReadOnly Property Item2(ByVal vntIndexKey As Object, Optional ByVal DefaultValue As Object = Nothing) As Object
        Get
            Item2 = Nothing
            Try
                If mkey.Contains(vntIndexKey) = True Then
                    Item2 = mCol(vntIndexKey)
                Else
                    Item2 = DefaultValue
                End If
            Catch ex As Exception
                Item2 = DefaultValue
            End Try

        End Get
    End Property


    ''' <summary>
    ''' Returns False when the Collection has no such key; mkey is cleaned only when the Collection
    ''' removed the key. Only the first entry matching without regard to case is dropped.
    ''' </summary>
    Public Function RemoveByKey(ByVal sKey As String) As Boolean
        RemoveByKey = True

        Try
            mCol.Remove(sKey)
        Catch ex As Exception
            RemoveByKey = False
        End Try

        Try
            If RemoveByKey Then mkey.RemoveAt(mkey.FindIndex(Function(k) String.Compare(k, sKey, True) = 0))
        Catch ex As Exception
            RemoveByKey = False
        End Try

    End Function


    ''' <summary>
    ''' Returns the 0-based position in mkey, or -1 when absent. Keys and values are appended in the
    ''' same order, so mkey(i) pairs with mCol(i + 1).
    ''' </summary>
    Private Function FindIndex(ByVal mkey As List(Of String), ByRef v As Object) As Integer
        Dim i As Integer
        FindIndex = -1
        For i = 0 To mkey.Count - 1
            If v = mkey(i) Then
                FindIndex = i
                Exit For
            End If
        Next
    End Function


    Private Sub Class_Initialize_Renamed() ' constructor
        mCol = New Collection
        mkey = New List(Of String)
    End Sub

    Sub New() 'constructor New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        mCol = Nothing
        mkey = Nothing
    End Sub

    ''' <summary>
    ''' A blank or whitespace-only delimiter falls back to a comma. Keys "a" and "b" with " " give
    ''' "a,b"; with "; " they give "a; b".
    ''' </summary>
    Public Function ReturnKeysAsString(Optional ByVal sDel As String = ",") As String
        On Error Resume Next
        Dim sKey As String
        ReturnKeysAsString = ""

        If mkey Is Nothing = False Then
            If Trim(sDel) = "" Then sDel = ","
            ReturnKeysAsString = ""
            Dim bFirst As Boolean = True
            For Each sKey In mkey
                If bFirst Then
                    ReturnKeysAsString = sKey
                    bFirst = False
                Else
                    ReturnKeysAsString = ReturnKeysAsString & sDel & sKey
                End If

            Next

        End If
    End Function

    ''' <summary>
    ''' Returns the internal list itself, so changes made through it are not mirrored in mCol.
    ''' </summary>
    Public Function ReturnKeys() As List(Of String)

        ReturnKeys = Nothing
        ReturnKeys = mkey

    End Function

    ''' <summary>
    ''' Returns the internal Collection itself, so changes made through it are not mirrored in mkey.
    ''' </summary>
    Public Function ReturnValues() As Collection

        ReturnValues = Nothing
        ReturnValues = mCol

    End Function

    ''' <summary>
    ''' Returns sDefaultReturn for a missing key, but "" rather than the default when the stored
    ''' value cannot be converted to String.
    ''' </summary>
    Public Function GetValueString(ByVal sKey As String, Optional ByVal sDefaultReturn As String = "")
        Try
            If mkey.Contains(sKey) = True Then
                GetValueString = CStr(mCol(sKey))
            Else
                GetValueString = sDefaultReturn
            End If
        Catch ex As Exception
            GetValueString = ""
        End Try

    End Function

    ''' <summary>
    ''' Each value goes through CStr. One value that cannot be converted ends the whole search with
    ''' False, even if a later value would match.
    ''' </summary>
    Public Function bValueExist(ByVal sValue As String, ByVal bCaseSensitive As Boolean) As Boolean
        Dim sItem As String
        Try
            If bCaseSensitive = False Then sValue = UCase(sValue)
            bValueExist = False
            For Each oItem As Object In mCol
                sItem = CStr(oItem)
                If bCaseSensitive = False Then sItem = UCase(sItem)
                If sItem = sValue Then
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
    ''' Returns a 1-based Collection position. When nothing matches, the function keeps its default
    ''' 0; -1 comes only from an exception, such as a stored Nothing value.
    ''' </summary>
    Public Function FindValueIndex(ByVal v As Object) As Integer
        Dim i As Integer = 0
        Try
            For i = 1 To mCol.Count
                If mCol(i).Equals(v) Then
                    FindValueIndex = i
                    Exit For
                End If
            Next
        Catch ex As Exception
            write2Log("FindValueIndex,-314 " & ex.ToString)
            FindValueIndex = -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the text "-1" when no value matches. A stored Nothing throws here, since there is no
    ''' Try.
    ''' </summary>
    Public Function FindValueKey(ByVal v As Object) As String
        Dim i As String = "-1"
        For Each sKey As String In mkey
            If sKey <> "" AndAlso mCol.Item(sKey).Equals(v) Then
                Return sKey
            End If
        Next
        Return i
    End Function


    ''' <summary>
    ''' The &lt; and &gt;= comparisons on String follow the project's Option Compare setting, so
    ''' that setting decides the sort order.
    ''' </summary>
    Private Sub QuicksortString(ByVal List As String(), ByVal min As Integer, ByVal max As Integer)
        ' If the list has no more than CutOff elements, sort it with a
        ' simple method like selection sort.
        Dim Med_value As String
        Dim hi, lo, i As Integer

        If (max - min) < CutOff Then
            SelectionsortString(List, min, max)
        Else

            ' Pick a dividing item randomly.
            i = CInt(Int((max - min + 1) * Rnd() + min))
            Med_value = List(i)
            ' Swap it to the front.
            List(i) = List(min)
            ' Move the items smaller than Med_value to
            ' the left and put the others to the right.
            lo = min
            hi = max
            Do
                ' Look down from hi for a value < Med_value.
                Do While List(hi) >= Med_value
                    hi = hi - 1
                    If hi <= lo Then Exit Do
                Loop

                ' Swap or exit.

                If hi <= lo Then
                    List(lo) = Med_value
                    Exit Do
                End If

                List(lo) = List(hi)
                ' Look up from lo for a value >= Med_value.

                lo = lo + 1
                Do While List(lo) < Med_value
                    lo = lo + 1
                    If lo >= hi Then Exit Do
                Loop

                ' Swap or exit.

                If lo >= hi Then
                    lo = hi
                    List(hi) = Med_value
                    Exit Do
                End If
                List(hi) = List(lo)
            Loop

            ' Sort the two sublists.
            QuicksortString(List, min, lo - 1)
            QuicksortString(List, lo + 1, max)

        End If
    End Sub

    ''' <summary>
    ''' Insertion sort over indices. It fills SrtIndex(0..n-1) so that inValue(SrtIndex(0)),
    ''' inValue(SrtIndex(1)), ... ascend, and leaves inValue itself unchanged. SrtIndex must already
    ''' hold at least n items, and at least one even when n is 0. Example: inValue = {3, 1, 2}, n =
    ''' 3 gives SrtIndex = {1, 2, 0}.
    ''' </summary>
    Public Sub SortByValue(ByVal inValue As Object, ByRef SrtIndex() As Integer, ByRef n As Integer)
        ' Loop on the number of array elements.
        Dim i, j, k, temp As Integer
        SrtIndex(0) = 0
        For j = 1 To CInt(n - 1)
            k = j
            ' If this element is less than the minimum, interchange the two
            Do While k >= 1
                ' Stops only on a strictly smaller value, so among equal values the later index
                ' ends up first.
                If inValue(SrtIndex(k - 1)) < inValue(j) Then Exit Do
                SrtIndex(k) = SrtIndex(k - 1)
                k = k - 1
            Loop
            SrtIndex(k) = j
        Next
    End Sub


    ''' <summary>
    ''' List is passed ByVal, but arrays are reference types, so the caller's array is sorted in
    ''' place.
    ''' </summary>
    Private Sub Quicksort(ByVal List As Integer(), ByVal min As Integer, ByVal max As Integer)
        ' If the list has no more than CutOff elements, sort it with a
        ' simple method like selection sort.
        Dim Med_value As Integer
        Dim hi, lo, i As Integer

        If (max - min) < CutOff Then
            Selectionsort(List, min, max)
        Else

            ' Pick a dividing item randomly.
            i = CInt(Int((max - min + 1) * Rnd() + min))
            ' Int((max - min + 1) * Rnd() + min) always lies in min..max because Rnd returns a
            ' value in [0, 1).
            Med_value = List(i)
            ' Swap it to the front.
            List(i) = List(min)
            ' Move the items smaller than Med_value to
            ' the left and put the others to the right.
            lo = min
            ' The pivot's slot at min is now a hole. The loop fills holes alternately from the
            ' right and left ends, and the pivot fills the last hole at lo. Afterwards
            ' List(min..lo-1) < pivot and List(lo+1..max) >= pivot.
            hi = max
            Do
                ' Look down from hi for a value < Med_value.
                Do While List(hi) >= Med_value
                    hi = hi - 1
                    If hi <= lo Then Exit Do
                Loop

                ' Swap or exit.

                If hi <= lo Then
                    List(lo) = Med_value
                    Exit Do
                End If

                List(lo) = List(hi)
                ' Look up from lo for a value >= Med_value.

                lo = lo + 1
                Do While List(lo) < Med_value
                    lo = lo + 1
                    If lo >= hi Then Exit Do
                Loop

                ' Swap or exit.

                If lo >= hi Then
                    lo = hi
                    List(hi) = Med_value
                    Exit Do
                End If
                List(hi) = List(lo)
            Loop

            ' Sort the two sublists.
            Quicksort(List, min, lo - 1)
            Quicksort(List, lo + 1, max)

        End If
    End Sub

    Public Function IsNumericCollection(ByVal CollectionIn As Collection) As Boolean
        ' Checks to make sure Collection is not Empty
        On Error GoTo NullCollection
        Dim CheckValue As String
        Dim CollResult As Integer

        ' Nothing falls through to the label below and returns False. An empty collection returns
        ' True because the loop never runs. A value that cannot become a String raises an error
        ' and also returns False.
        If CollectionIn Is Nothing Then ' Checking for Empty Container
            CollResult = 1
        Else
            IsNumericCollection = True
            For Each CheckValue In CollectionIn
                If IsNumeric(CheckValue) = False Then
                    IsNumericCollection = False
                    Exit For
                End If
            Next
            Exit Function
        End If

NullCollection:
        IsNumericCollection = False
    End Function


    ''' <summary>
    ''' Returns the item count, or -1 when the collection is Nothing, holds a non-numeric value, or
    ''' a conversion fails. nArray is resized only after the numeric check passes. An empty
    ''' collection returns 0 with an empty nArray.
    ''' </summary>
    Public Function ReturnSortedNumeric(ByRef nArray() As Integer, ByRef CollectionIn As Collection) As Integer
        On Error GoTo ErrHandle
        Dim StringItem As String ' Making the input a string is probably a good move.
        Dim StringCount As Integer
        Dim X As Integer
        Dim CollResult As Integer

        If CollectionIn Is Nothing Then
            CollResult = 1
            StringCount = -1
        Else

            StringCount = CollectionIn.Count
            If IsNumericCollection(CollectionIn) Then
                ReDim nArray(0 To StringCount - 1)
                X = 0
                For Each StringItem In CollectionIn
                    ' CInt rounds halves to even, so "2.5" gives 2 and "3.5" gives 4. Values
                    ' outside the Integer range raise an overflow, which returns -1 with nArray
                    ' already resized and partly filled.
                    nArray(X) = CInt(StringItem)
                    X = X + 1
                Next
                Quicksort(nArray, 0, StringCount - 1)
            Else
                ' Empty Numeric collection (Or NULL)
                CollResult = 1
                GoTo ErrHandle
            End If
            Return StringCount
        End If

ErrHandle:
        Return -1
    End Function

    Public Function ReturnSortedString(ByRef sArray() As String, ByRef CollectionIn As Collection) As Integer
        On Error GoTo qh_Quicksort
        Dim StringItem As String
        Dim StringCount As Integer
        Dim X As Integer
        Dim CollResult As Integer

        If CollectionIn Is Nothing Then ' Checking for Empty Container
            CollResult = 1
            StringCount = -1
        Else
            StringCount = CollectionIn.Count
            ReDim sArray(0 To StringCount - 1) ' This Redim means we must pass the value back byref
            X = 0
            For Each StringItem In CollectionIn
                sArray(X) = StringItem
                X = X + 1
            Next StringItem
            QuicksortString(sArray, 0, StringCount - 1)
            Return StringCount
        End If

qh_Quicksort:
        Return -1
    End Function


    Private Sub Selectionsort(ByRef List As Integer(), ByRef min As Integer, ByRef max As Integer)
        Dim i, j, swap As Integer
        For i = min To max - 1
            swap = List(i)
            j = i
            For temp As Integer = i + 1 To max
                If List(temp) < swap Then
                    swap = List(temp)
                    j = temp
                End If
            Next temp
            List(j) = List(i)
            List(i) = swap
        Next i
    End Sub

    Private Sub SelectionsortString(ByRef List As String(), ByRef min As Integer, ByRef max As Integer)
        Dim i, j As Integer
        Dim swap As String
        For i = min To max - 1
            swap = List(i)
            j = i
            For temp As Integer = i + 1 To max
                If List(temp) < swap Then
                    swap = List(temp)
                    j = temp
                End If
            Next temp
            List(j) = List(i)
            List(i) = swap
        Next i
    End Sub

    ''' <summary>
    ''' Same contract as ReturnSortedNumeric, except that values go through CDbl, which reads
    ''' strings using the current culture.
    ''' </summary>
    Public Function ReturnSortedDouble(ByRef nArray() As Double, ByRef CollectionIn As Collection) As Integer
        On Error GoTo ErrHandle
        Dim StringItem As String ' Making the input a string is probably a good move.
        Dim StringCount As Integer
        Dim X As Integer
        Dim CollResult As Integer

        If CollectionIn Is Nothing Then
            CollResult = 1
            StringCount = -1
        Else

            StringCount = CollectionIn.Count
            If IsNumericCollection(CollectionIn) Then
                ReDim nArray(0 To StringCount - 1)
                X = 0
                For Each StringItem In CollectionIn
                    ' I convert to double so that a distinction can be made between floating point and integer numbers.
                    nArray(X) = CDbl(StringItem)
                    X = X + 1
                Next
                QuicksortDouble(nArray, 0, StringCount - 1)
            Else
                ' Empty Numeric collection (Or NULL)
                CollResult = 1
                GoTo ErrHandle
            End If
            Return StringCount
        End If

ErrHandle:
        Return -1
    End Function

    Public Sub QuicksortDouble(ByRef List As Double(), ByVal min As Integer, ByVal max As Integer)
        ' If the list has no more than CutOff elements, sort it with a simple method like selection sort.
        Dim MedValue As Double
        Dim hi, lo, i As Integer

        If (max - min) < CutOff Then
            SelectionsortDouble(List, min, max)
        Else

            ' Pick a dividing item randomly.
            i = CInt(Int((max - min + 1) * Rnd() + min))
            MedValue = List(i)
            ' Swap it to the front.
            List(i) = List(min)
            ' Move the items smaller than Med_value to the left and put the others to the right.
            lo = min
            hi = max
            Do
                ' Look down from hi for a value < Med_value.
                Do While List(hi) >= MedValue
                    hi = hi - 1
                    If hi <= lo Then Exit Do
                Loop

                ' Swap or exit.
                If hi <= lo Then
                    List(lo) = MedValue
                    Exit Do
                End If

                List(lo) = List(hi)
                lo = lo + 1
                Do While List(lo) < MedValue
                    lo = lo + 1
                    If lo >= hi Then Exit Do
                Loop

                ' Swap or exit.
                If lo >= hi Then
                    lo = hi
                    List(hi) = MedValue
                    Exit Do
                End If
                List(hi) = List(lo)
            Loop

            ' Sort the two sublists.
            QuicksortDouble(List, min, lo - 1)
            QuicksortDouble(List, lo + 1, max)

        End If
    End Sub


    Private Sub SelectionsortDouble(ByRef List As Double(), ByRef min As Integer, ByRef max As Integer)
        Dim i, j As Integer
        Dim swap As Double
        For i = min To max - 1
            swap = List(i)
            j = i
            For temp As Integer = i + 1 To max
                If List(temp) < swap Then
                    swap = List(temp)
                    j = temp
                End If
            Next
            List(j) = List(i)
            List(i) = swap
        Next
    End Sub

End Class
