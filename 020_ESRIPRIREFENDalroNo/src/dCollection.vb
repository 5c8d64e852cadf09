Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Collection

''' <summary>
''' Two VB Collections kept in step: mCol holds the values, keyed when a key is given, and mkey
''' holds the keys. Both use the same 1-based order, so position i in one matches position i in the
''' other.
''' </summary>
<ProgId("dCollection_NET.dCollection")> _
Public Class dCollection
    Implements IEnumerable

    ' copy the private variabe for the public object
    Private CutOff As Integer
    Private mCol As Collection
    Private mkey As Collection

    '*************************************************
    '*: Function Name  : Add
    '*: Parameters     : Individual item
    '*:                : String item as Optional
    '*: Returns        : TRUE if successful
    '*:                : FALSE if error
    '*************************************************
Public Function Add(ByRef objNewMember As Object, ByRef sKey As String) As Boolean
        '  implements error handling

        On Error GoTo InvalidOperation

        ' An empty key adds the value unkeyed.
        If Len(sKey) = 0 Then
            mCol.Add(objNewMember)
        Else
            mCol.Add(objNewMember, sKey)
        End If
        ' "" is still pushed for an unkeyed value so positions stay aligned. A duplicate key fails
        ' in mCol.Add before this line runs, so neither list changes and False is returned.
        mkey.Add(sKey)

        Add = True
        Exit Function

InvalidOperation:
        Add = False
    End Function

    Public Function [SetValue](ByRef objNewMember As Object, ByRef sKey As String) As Boolean
        '  implements error handling

        On Error GoTo InvalidOperation
        ' The result is ignored, so a missing key still leads to an add. A replaced value moves to
        ' the end of the order.
        RemoveByKey(sKey)


        Call Add(objNewMember, sKey)

        SetValue = True
        Exit Function

InvalidOperation:
        SetValue = False
    End Function
    Public Sub removeAll()
        Dim i As Integer
        ' Removes from the end so the remaining indices stay valid while both lists shrink.
        For i = mCol.Count To 1 Step -1
            mCol.Remove(i)
            mkey.Remove(i)
        Next
    End Sub

    Public Function GetValue(ByRef sKey As String) As Object
        '  implements error handling

        On Error GoTo InvalidOperation

        ' A stored Nothing comes back as "", while a missing key raises and comes back as Nothing.
        If mCol.Item(sKey) Is Nothing Then

            GetValue = ""

        ElseIf UCase(TypeName(mCol.Item(sKey))) = "UNKNOWN" Then

            GetValue = mCol.Item(sKey)

        Else
            GetValue = mCol.Item(sKey)

        End If

        Exit Function

InvalidOperation:
        GetValue = Nothing

    End Function

    ''' <summary>
    ''' Takes a key string or a 1-based index, and returns Nothing instead of raising on a miss.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As Object
        Get
            Try
                Item = mCol.Item(vntIndexKey)
            Catch exN As Exception
                Item = Nothing
            End Try

        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get

            Count = mCol.Count

        End Get
    End Property

    ' added in case of conflicts/ambiguity
    Public ReadOnly Property Item2(ByVal vntIndexKey As Object) As Object
        Get
            '  implements error handling

            On Error GoTo InvalidOperation

            Item2 = mCol.Item(vntIndexKey)

            Exit Property

InvalidOperation:
            Item2 = Nothing
        End Get
    End Property

    Public Function RemoveByKey(ByRef sKey As String) As Boolean
        '  implements error handling
        Dim i As Integer
        On Error GoTo InvalidOperation

        ' The value is removed first. If the key is absent this raises, and mkey is left
        ' untouched.
        mCol.Remove(sKey)

        For i = mkey.Count To 1 Step -1
            If String.Equals(CStr(mkey.Item(i)), sKey, StringComparison.OrdinalIgnoreCase) Then Exit For
        Next

        If i > 0 Then
            mkey.Remove(i)
        End If


        RemoveByKey = True
        Exit Function

InvalidOperation:
        RemoveByKey = False
    End Function

    Public Function RemoveByIndex(ByRef lIndex As Integer) As Boolean
        '  implements error handling

        On Error GoTo InvalidOperation

        ' lIndex must be within 1..Count for both lists.
        mCol.Remove(lIndex)  ' NOTE:  is one based !!


        mkey.Remove(lIndex)

        RemoveByIndex = True
        Exit Function

InvalidOperation:
        RemoveByIndex = False
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the first equal key, or -1 when there is none.
    ''' </summary>
    Private Function FindIndex(ByRef mkey As Collection, ByRef v As Object) As Integer
        Dim lRet As Integer
        lRet = -1
        Dim i As Integer
        For i = 1 To mkey.Count
            If v = mkey.Item(i) Then
                lRet = i
                Exit For
            End If
        Next
        FindIndex = lRet
    End Function

    ''' <summary>
    ''' Both lists must exist before any other member is used; New calls this.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        ' create the private variable for the object
        mCol = New Collection
        mkey = New Collection
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()

        ' destroy the object
        mCol = Nothing
        mkey = Nothing

    End Sub

    '*************************************************
    '*: Function Name  : ReturnKeysAsString
    '*: Parameters     : string optional delimeter
    '*: Returns        : string of all the keys
    '*************************************************
    Public Function ReturnKeysAsString(Optional ByRef sDel As String = ",") As String
        '  implements error handling

        On Error Resume Next
        Dim sIndex As Object
        Dim sText As String
        Dim sReturn As String
        If Not (mkey Is Nothing) Then

            ' A blank or all-space delimiter becomes ",". Since sDel is ByRef, the caller's
            ' variable is changed too.
            If Trim(sDel) = "" Then
                sDel = ","
            End If

            sReturn = ""
            Dim bFirst As Boolean = True
            ' Keys are joined in insertion order, and unkeyed entries show as empty, so keys "a",
            ' "" and "b" give "a,,b".
            For Each sIndex In mkey

                sText = CStr(sIndex)
                If bFirst Then
                    sReturn = sText
                    bFirst = False
                Else
                    sReturn = sReturn & sDel & sText
                End If

            Next
        End If

        ReturnKeysAsString = sReturn
    End Function

    '*************************************************
    '*: Function Name  : ReturnKeys
    '*: Returns        : A ref to the collection of the keys
    '*************************************************
    Public Function ReturnKeys() As Collection
        ' Returns the internal collection itself; changing it breaks the pairing with the values.
        ReturnKeys = mkey
    End Function
    Public Function ReturnValues() As Collection
        ReturnValues = mCol
    End Function
    Public Function GetValueString(ByRef sKey As String) As Object

        On Error GoTo InvalidOperation
        ' Returns "" for a missing key or for a value that cannot be turned into a string.
        GetValueString = CStr(mCol.Item(sKey))

        Exit Function

InvalidOperation:
        GetValueString = ""
    End Function

    '*************************************************
    '*: Function Name  : bValueExist
    '*: Description    : checks for member of collection
    '*: Parameters     : string value search for
    '*:                : string case sensative value
    '*: Returns        : TRUE if exists
    '*:                : FALSE if not
    '*************************************************
    Public Function bValueExist(ByVal sValue As String, ByVal bCaseSensitive As Boolean) As Boolean
        '  implements error handling

        On Error GoTo InvalidOperation
        Dim bRet As Boolean
        Dim sValueIn As String
        Dim sVAL As Object
        If bCaseSensitive = False Then
            sValue = UCase(sValue)
        End If
        bRet = False
        ' Each value is compared through CStr. A value that cannot convert aborts the whole scan
        ' with False.
        For Each sVAL In mCol
            sValueIn = CStr(sVAL)
            If bCaseSensitive = False Then
                sValueIn = UCase(sValueIn)
            End If
            If sValueIn = sValue Then
                bRet = True
                Exit For
            End If
        Next
        bValueExist = bRet

        Exit Function

InvalidOperation:
        bValueExist = False
    End Function

    '*************************************************
    '*: Function Name  : FindIndexOfKey
    '*: Description    : find the index of a givin key
    '*: Parameters     : string ref v
    '*: Returns        : int index to collection
    '*:                : -1 on failure
    '*************************************************
    Public Function FindIndexOfKey(ByRef v As Object) As Integer
        FindIndexOfKey = FindIndex(mkey, v)
        Exit Function
    End Function

    '*************************************************
    '*: Function Name  : FindValueKey
    '*: Description    : Finds the key of a given value
    '*: Parameters     : object to find
    '*: Returns        : key
    '*:                : empty string if not found
    '*************************************************
    Public Function FindValueKey(ByVal v As Object) As String
        Dim lRet As String
        Dim FoundObj As Object
        lRet = ""
        '  implements error handling
        On Error GoTo InvalidOperation

        Dim i As Integer

        For i = 1 To mCol.Count
            ' TypeOf ... Is Object is true for any value that is not Nothing, so the Else branches
            ' run only for Nothing.
            If TypeOf (mCol.Item(i)) Is Object Then
                FoundObj = CType(mCol.Item(i), Object)
            Else
                FoundObj = mCol.Item(i)
            End If

            If TypeOf (v) Is Object Then
                ' Late-bound "=" compares numbers and strings by value. Objects without an "="
                ' operator raise, which jumps to the error path.
                If FoundObj = v Then
                    lRet = mkey.Item(i)
                    Exit For
                End If
            Else
                If CType(FoundObj, String) = CType(v, String) Then
                    lRet = mkey.Item(i)
                    Exit For
                End If

            End If
        Next

        FindValueKey = lRet


        Exit Function

InvalidOperation:
        ' The -1 is converted to the String "-1". Callers see "-1" on error and "" when nothing
        ' matches.
        FindValueKey = -1
    End Function

    '*************************************************
    '*: Function Name  : QuicksortString
    '*: Parameters     : string array list to sort
    '*:                : integer min
    '*:                : integer max
    '*************************************************
    Private Sub QuicksortString(ByRef List() As String, ByVal min As Integer, ByVal max As Integer)

        Dim part As String
        Dim traveler As Integer
        Dim bar As Integer
        Dim marker As Integer

        If (max - min) < CutOff Then                    ' if list small enough
            Call SelectionsortString(List, min, max)        ' use selection sort
            Exit Sub                                ' and exit routine
        End If

        ' Rnd is in [0, 1), so marker falls within min..max; with min 0 and max 9, Int(10 * Rnd)
        ' gives 0..9.
        marker = Int((max - min + 1) * Rnd() + min) ' choose a random element as the dividing element
        part = List(marker)          '    save it in temp
        ' The pivot is held in part, and the slot at min becomes the hole the partition fills.
        List(marker) = List(min)     '    and put the first element where the dividing element used to be
        bar = min                               ' "bar" is going to divide the top and the bottom of the lists
        traveler = max                          ' "traveler" is going to start at the bottom of the list and move up
        Do
            ' move traveler up until you find an element smaller than the dividing element
            Do While List(traveler) >= part
                traveler = traveler - 1
                If traveler <= bar Then Exit Do
            Loop
            If traveler <= bar Then
                ' the traveler met the bar, put the dividing element at the bar
                List(bar) = part
                Exit Do
            End If
            ' save the small element at the bar and move the bar down
            List(bar) = List(traveler)
            bar = bar + 1
            ' move the bar until you find an element not smaller than the dividing element
            Do While List(bar) < part
                bar = bar + 1
                If bar >= traveler Then Exit Do
            Loop
            If bar >= traveler Then
                ' the bar met the traveler, put the dividing element there
                bar = traveler
                List(traveler) = part
                Exit Do
            End If
            ' save the large element at the traveler
            List(traveler) = List(bar)
        Loop
        ' The pivot is now final at bar, with smaller values left of it and values not smaller
        ' right of it, so only the two sides recurse.
        Call QuicksortString(List, min, bar - 1)  'recurs to sort the lower side of the list
        Call QuicksortString(List, bar + 1, max)  ' recurs to sort the top
    End Sub

    ''' <summary>
    ''' Insertion sort of positions. SrtIndex(0..n-1) receives indices into inValue in ascending
    ''' value order, and inValue is not moved. For {3, 1, 2} the result is {1, 2, 0}. SrtIndex(0) is
    ''' written even when n is 0. Equal values end in reverse order of their positions.
    ''' </summary>
    Public Sub SortByValue(ByRef inValue As Object, ByRef SrtIndex() As Integer, ByRef n As Integer)

        Dim i As Integer, j As Integer

        SrtIndex(0) = 0
        For i = 1 To n - 1
            j = i
            Do Until (inValue(SrtIndex(j - 1)) < inValue(i))
                SrtIndex(j) = SrtIndex(j - 1)
                j = j - 1
                If j = 0 Then
                    Exit Do
                End If
            Loop
            SrtIndex(j) = i
        Next i

    End Sub
    ''' <summary>
    ''' Same partition scheme as QuicksortString, on Integers; min and max are inclusive.
    ''' </summary>
    Private Sub Quicksort(ByRef List() As Integer, ByVal min As Integer, ByVal max As Integer)

        Dim part As Integer
        Dim traveler As Integer
        Dim bar As Integer
        Dim marker As Integer

        If (max - min) < CutOff Then                    ' if list small enough
            Call Selectionsort(List, min, max)        ' use selection sort
            Exit Sub                                ' and exit routine
        End If

        marker = Int((max - min + 1) * Rnd() + min) ' choose a random element as the dividing element
        part = List(marker)          '    save it in temp
        List(marker) = List(min)     '    and put the first element where the dividing element used to be
        bar = min                               ' "bar" is going to divide the top and the bottom of the lists
        traveler = max                          ' "traveler" is going to start at the bottom of the list and move up
        Do
            ' move traveler up until you find an element smaller than the dividing element
            Do While List(traveler) >= part
                traveler = traveler - 1
                If traveler <= bar Then Exit Do
            Loop
            If traveler <= bar Then
                ' the traveler met the bar, put the dividing element at the bar
                List(bar) = part
                Exit Do
            End If
            ' save the small element at the bar and move the bar down
            List(bar) = List(traveler)
            bar = bar + 1
            ' move the bar until you find an element not smaller than the dividing element
            Do While List(bar) < part
                bar = bar + 1
                If bar >= traveler Then Exit Do
            Loop
            If bar >= traveler Then
                ' the bar met the traveler, put the dividing element there
                bar = traveler
                List(traveler) = part
                Exit Do
            End If
            ' save the large element at the traveler
            List(traveler) = List(bar)
        Loop
        Call Quicksort(List, min, bar - 1)  'recurs to sort the lower side of the list
        Call Quicksort(List, bar + 1, max)  ' recurs to sort the top
    End Sub

    '*************************************************
    '*: Function Name  : IsNumericCollection
    '*: Parameters     : collection of items
    '*: Returns        : True if all elements of collection are numeric
    '*:                : False if not
    '*************************************************
    Public Function IsNumericCollection(ByRef CollectionIn As Collection) As Boolean

        On Error GoTo InvalidOperation
        Dim bReturnSortedNumeric As Integer

        bReturnSortedNumeric = 0
        ' A Nothing collection returns False, because the result is never set on that path. An
        ' empty collection returns True.
        If (CollectionIn Is Nothing) Then
            bReturnSortedNumeric = 1
        Else

            Dim sValue As String
            Dim lRet As Boolean
            lRet = True
            For Each sValue In CollectionIn
                If IsNumeric(sValue) Then
                Else
                    lRet = False
                    Exit For
                End If
            Next
            IsNumericCollection = lRet
        End If
        Exit Function
InvalidOperation:
        IsNumericCollection = False
    End Function

    ''' <summary>
    ''' Fills nArray with the values sorted ascending and returns the count. It returns -1 if any
    ''' value is not numeric or fails to convert, and 0 for both an empty and a Nothing collection.
    ''' </summary>
    Public Function ReturnSortedNumeric(ByRef nArray() As Integer, ByRef CollectionIn As Collection) As Integer
        Dim nel As Integer

        On Error GoTo InvalidOperation
        Dim bReturnSortedNumeric As Integer

        bReturnSortedNumeric = 0
        If (CollectionIn Is Nothing) Then
            bReturnSortedNumeric = 1
            nel = -1
        Else

            nel = CollectionIn.Count
            Dim lSRT(nel - 1) As Object
            If IsNumericCollection(CollectionIn) Then
                ReDim nArray(nel - 1)
                Dim sValue As String
                Dim nCnt As Integer
                nCnt = 0
                For Each sValue In CollectionIn
                    ' Each string is converted to Integer, so "2.6" becomes 3. A value beyond the
                    ' Integer range raises and gives -1.
                    nArray(nCnt) = sValue
                    nCnt = nCnt + 1
                Next
                Quicksort(nArray, 0, nel - 1)
            Else
                bReturnSortedNumeric = 1
                GoTo InvalidOperation
            End If

            ReturnSortedNumeric = nel
        End If
        Exit Function
InvalidOperation:
        ReturnSortedNumeric = -1
    End Function

    '*************************************************
    '*: Function Name  : ReturnSortedString
    '*: Parameters     : string array of List
    '*:                : collection of items
    '*: Returns        : number of items passed back
    '*:                : -1 on failure
    '*************************************************
    Public Function ReturnSortedString(ByRef sArray() As String, ByRef CollectionIn As Collection) As Integer
        Dim nel As Integer

        On Error GoTo InvalidOperation
        Dim bReturnSortedNumeric As Integer

        bReturnSortedNumeric = 0
        If (CollectionIn Is Nothing) Then
            bReturnSortedNumeric = 1
            nel = -1
        Else

            nel = CollectionIn.Count
            ' No numeric check here. An empty collection gives a zero-length array and a result of
            ' 0.
            ReDim sArray(nel - 1)
            Dim sValue As String
            Dim nCnt As Integer
            nCnt = 0
            For Each sValue In CollectionIn
                sArray(nCnt) = sValue
                nCnt = nCnt + 1
            Next
            QuicksortString(sArray, 0, nel - 1)
            ReturnSortedString = nel
        End If
        Exit Function
InvalidOperation:
        ReturnSortedString = -1
    End Function

    '*************************************************
    '*: Function Name  : Selectionsort
    '*: Description    : use selection sort to sort small lists, use on integer
    '*: Parameters     : int array list
    '*:                : integer min
    '*:                : integer max
    '*************************************************
    Private Sub Selectionsort(ByRef List() As Integer, ByRef min As Integer, ByRef max As Integer)
        ' Sorts min..max inclusive in place by swapping the smallest remaining value into each
        ' position in turn. The ByRef bounds are not changed.
        Dim currentItem As Integer
        Dim pointer As Integer
        Dim smallest As Integer
        Dim smallPosition As Integer

        For currentItem = min To max - 1
            smallest = List(currentItem)
            smallPosition = currentItem
            For pointer = currentItem + 1 To max
                If List(pointer) < smallest Then
                    smallest = List(pointer)
                    smallPosition = pointer
                End If
            Next
            List(smallPosition) = List(currentItem)
            List(currentItem) = smallest
        Next
    End Sub

    '*************************************************
    '*: Function Name  : SelectionsortString
    '*: Description    : use selection sort to sort small lists, use on string
    '*: Parameters     : string array list
    '*:                : integer min
    '*:                : integer max
    '*************************************************
    Private Sub SelectionsortString(ByRef List() As String, ByRef min As Integer, ByRef max As Integer)

        Dim currentItem As Integer
        Dim pointer As Integer
        Dim smallest As String
        Dim smallPosition As Integer

        For currentItem = min To max - 1
            smallest = List(currentItem)
            smallPosition = currentItem
            For pointer = currentItem + 1 To max
                If List(pointer) < smallest Then
                    smallest = List(pointer)
                    smallPosition = pointer
                End If
            Next
            List(smallPosition) = List(currentItem)
            List(currentItem) = smallest
        Next
    End Sub

    '*************************************************
    '*: Function Name  : ReturnSortedDouble
    '*: Parameters     : double array of List
    '*:                : collection of items
    '*: Returns        : number of items passed back
    '*:                : -1 on failure
    '*************************************************
    Public Function ReturnSortedDouble(ByRef nArray() As Double, ByRef CollectionIn As Collection) As Integer
        Dim nel As Integer

        On Error GoTo InvalidOperation
        Dim bReturnSortedNumeric As Integer

        bReturnSortedNumeric = 0
        If (CollectionIn Is Nothing) Then
            bReturnSortedNumeric = 1
            nel = -1
        Else

            ' Like ReturnSortedNumeric, but values are kept as Double, so "2.6" stays 2.6.
            nel = CollectionIn.Count
            Dim lSRT(nel - 1) As Object
            If IsNumericCollection(CollectionIn) Then
                ReDim nArray(nel - 1)
                Dim sValue As String
                Dim nCnt As Integer
                nCnt = 0
                For Each sValue In CollectionIn
                    nArray(nCnt) = sValue
                    nCnt = nCnt + 1
                Next
                QuicksortDouble(nArray, 0, nel - 1)
            Else
                bReturnSortedNumeric = 1
                GoTo InvalidOperation
            End If

            ReturnSortedDouble = nel
        End If
        Exit Function
InvalidOperation:
        ReturnSortedDouble = -1
    End Function

    '*************************************************
    '*: Function Name  : QuicksortDouble
    '*: Description    : use quicksort to sort arrays, use on double
    '*:                : colletions
    '*: Parameters     : double array
    '*:                : integer min
    '*:                : integer max
    '*************************************************
    Public Sub QuicksortDouble(ByRef List() As Double, ByVal min As Integer, ByVal max As Integer)

        Dim part As Double
        Dim traveler As Integer
        Dim bar As Integer
        Dim marker As Integer

        If (max - min) < CutOff Then                    ' if list small enough
            Call SelectionsortDouble(List, min, max)        ' use selection sort
            Exit Sub                                ' and exit routine
        End If

        marker = Int((max - min + 1) * Rnd() + min) ' choose a random element as the dividing element
        part = List(marker)          '    save it in temp
        List(marker) = List(min)     '    and put the first element where the dividing element used to be
        bar = min                               ' "bar" is going to divide the top and the bottom of the lists
        traveler = max                          ' "traveler" is going to start at the bottom of the list and move up
        Do
            ' move traveler up until you find an element smaller than the dividing element
            Do While List(traveler) >= part
                traveler = traveler - 1
                If traveler <= bar Then Exit Do
            Loop
            If traveler <= bar Then
                ' the traveler met the bar, put the dividing element at the bar
                List(bar) = part
                Exit Do
            End If
            ' save the small element at the bar and move the bar down
            List(bar) = List(traveler)
            bar = bar + 1
            ' move the bar until you find an element not smaller than the dividing element
            Do While List(bar) < part
                bar = bar + 1
                If bar >= traveler Then Exit Do
            Loop
            If bar >= traveler Then
                ' the bar met the traveler, put the dividing element there
                bar = traveler
                List(traveler) = part
                Exit Do
            End If
            ' save the large element at the traveler
            List(traveler) = List(bar)
        Loop
        Call QuicksortDouble(List, min, bar - 1)  'recurs to sort the lower side of the list
        Call QuicksortDouble(List, bar + 1, max)  ' recurs to sort the top
    End Sub

    '*************************************************
    '*: Function Name  : SelectionsortDouble
    '*: Description    : use selection sort to sort small lists, use on DOUBLE
    '*: Parameters     : double array list
    '*:                : integer min
    '*:                : integer max
    '*************************************************
    Private Sub SelectionsortDouble(ByRef List() As Double, ByRef min As Integer, ByRef max As Integer)

        Dim currentItem As Integer
        Dim pointer As Integer
        Dim smallest As Double
        Dim smallPosition As Integer

        For currentItem = min To max - 1
            smallest = List(currentItem)
            smallPosition = currentItem
            For pointer = currentItem + 1 To max
                If List(pointer) < smallest Then
                    smallest = List(pointer)
                    smallPosition = pointer
                End If
            Next
            List(smallPosition) = List(currentItem)
            List(currentItem) = smallest
        Next
    End Sub

    '*************************************************
    '*: Function Name  : GetEnumerator
    '*: Description    : This allows for
    '*:                : iteration using foreach x in dcoll
    '*: Returns        : enumerated collection of objects
    '*************************************************
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates only the values, in insertion order; keys come from ReturnKeys.
        GetEnumerator = mCol.GetEnumerator
    End Function
End Class
