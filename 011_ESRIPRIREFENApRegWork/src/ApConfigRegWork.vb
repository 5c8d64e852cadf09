Imports Microsoft.Win32

''' <summary>
''' Searches the subkeys under a given key for a text in the key name or in its default value.
''' Matches go to a ListBox or out through Add2ListEvent.
''' </summary>
Public Class ApConfigRegWork
    Inherits ApConfigG

    Public Shared Event ProgressEvent(ByVal sMsg As String)
    Public Shared Event Add2ListEvent(ByVal oItem As RegItem)
    ''' <summary>
    ''' Shared by all searches and never reset here. The UI can set it during DoEvents to stop a
    ''' search. It must be set back to False before the next search, or every search exits at once.
    ''' </summary>
    Public Shared bCancel As Boolean = False



    ''' <summary>
    ''' Enumeration of ValueMatchType. Contains=1, StartWith=2, EndWith=4, Exact=8.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum MatchType
        ''' <summary>
        ''' The search methods compare ValueMatchType against single values, so a combined value
        ''' such as 3 selects no test and nothing matches.
        ''' </summary>
        Contains = 1
        StartWith = 2
        EndWith = 4
        Exact = 8
    End Enum

    ''' <summary>
    ''' Enumeration of SearchExtent. Keyonly=1, KeyAndValue=2, Recursive_keyOnly=4,All=7
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum SearchExtent
        ''' <summary>
        ''' Read as bits: 2 adds the default value test and 4 adds recursion. Bit 1 is never tested,
        ''' so the key name is always compared. All = 7 sets all three bits.
        ''' </summary>
        KeyOnly = 1
        KeyAndValue = 2
        Recursive_KeyOnly = 4
        All = 7
    End Enum

    ''' <summary>
    ''' evaluate registry and populate ListBox objects.
    ''' </summary>
    ''' <param name="lstBox"></param>
    ''' <param name="pKey"></param>
    ''' <param name="sKey"></param>
    ''' <param name="itemsTotal"></param>
    ''' <param name="intAdded"></param>
    ''' <param name="ValueMatchType"></param>
    ''' <param name="SearchExt"></param>
    ''' <param name="StatusBar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRegEntries2List(ByVal lstBox As ListBox, ByVal pKey As RegistryKey, _
                                ByVal sKey As String, _
                                ByRef itemsTotal As Integer, _
                                ByRef intAdded As Integer, _
                                Optional ByVal ValueMatchType As Integer = 1, Optional ByVal SearchExt As Integer = 7, Optional ByVal StatusBar As ToolStripStatusLabel = Nothing) As String


        Dim oKey As RegistryKey
        Dim sName, KeyName As String
        Dim bCondMet As Boolean = False
        Dim strValue As String
        Dim oItem As RegItem
        Dim sNameNoClass As String = ""

        sKey = sKey.ToUpper  ' search key is all in uppercase, so support compare is more easy
        For Each sName In pKey.GetSubKeyNames 'looping all subkey names
            ' Exit For only leaves this level. Each parent level sees bCancel at its next key, so
            ' the whole recursion unwinds.
            If bCancel Then Exit For
            Try
                ' Counted before opening, so keys that fail to open or throw still count as
                ' visited.
                itemsTotal = itemsTotal + 1
                ' Opened read-only. A key that cannot be opened throws, and the Catch logs it and
                ' moves on to the next sibling.
                oKey = pKey.OpenSubKey(sName, False)
                'evaluate current sub-key name
                If (StatusBar IsNot Nothing) Then
                    StatusBar.Text = oKey.Name
                End If
                ' Lets the form repaint and handle a cancel click between keys.
                Application.DoEvents()
                bCondMet = False
                KeyName = sName.ToUpper 'make key name uppercase for compare
                ' evaluate subkeys, see if match with search key
                Select Case ValueMatchType
                    Case 1 '1 - Contains
                        bCondMet = KeyName.Contains(sKey)
                    Case 2 '2 - StartWith
                        bCondMet = KeyName.StartsWith(sKey)
                    Case 4 ' 4 - endWith
                        bCondMet = KeyName.EndsWith(sKey)
                    Case 8
                        bCondMet = KeyName.Equals(sKey)
                    Case 3
                End Select
                If bCondMet Then 'childKey match 'Name contains search key
                    oItem = New RegItem
                    oItem.NameAlias = sName
                    oItem.FullName = oKey.Name
                    ' GetBaseClass splits off the hive, e.g. HKEY_CLASSES_ROOT\Foo\Bar gives
                    ' BaseClass HKEY_CLASSES_ROOT and Name Foo\Bar. If FullName has no backslash,
                    ' sNameNoClass keeps its previous value.
                    oItem.BaseClass = ApConfigRegWork.GetBaseClass(oItem.FullName, sNameNoClass)
                    oItem.Name = sNameNoClass
                    lstBox.Items.Add(oItem)
                    intAdded = intAdded + 1
                End If

                'further check the value of key if match the criteria {default value}
                If Not bCondMet AndAlso Not oKey Is Nothing Then
                    If (SearchExt And 2) = 2 Then

                        ' Reads the default value, which is Nothing when unset. A binary or
                        ' multi-string value is treated as unset.
                        strValue = GetDefaultValueString(oKey)
                        If Not strValue Is Nothing Then 'child key has a default value?
                            KeyName = strValue.ToUpper 'start evaluating its values
                            Select Case ValueMatchType
                                Case 1 '1 - Contains
                                    bCondMet = KeyName.Contains(sKey)
                                Case 2 '2 - StartWith
                                    bCondMet = KeyName.StartsWith(sKey)
                                Case 4 ' 4 - endWith
                                    bCondMet = KeyName.EndsWith(sKey)
                                Case 8
                                    bCondMet = KeyName.Equals(sKey)
                                Case 3
                            End Select
                            If bCondMet Then 'childKey match
                                oItem = New RegItem
                                ' A key Foo whose default value is Bar shows as Foo->Bar.
                                oItem.NameAlias = sName & "->" & strValue
                                oItem.FullName = oKey.Name
                                oItem.BaseClass = ApConfigRegWork.GetBaseClass(oItem.FullName, sNameNoClass)
                                oItem.Name = sNameNoClass
                                lstBox.Items.Add(oItem)
                                intAdded = intAdded + 1
                            End If
                        End If
                    End If
                End If

                'if not match the key, try recurn till no subkey was found
                '--------- recursing sub function -----------------------------------
                If Not bCondMet AndAlso Not oKey Is Nothing AndAlso ((SearchExt And 4) = 4 And oKey.SubKeyCount > 0) Then
                    ' A matched key is listed once and its subkeys are not searched. Recursion
                    ' only goes below keys that failed both tests.
                    GetRegEntries2List(lstBox, oKey, sKey, itemsTotal, intAdded, ValueMatchType, SearchExt, StatusBar)
                End If
            Catch ex As Exception
                write2Log("GetRegEntries2List,-123 " & ex.Message, False)
            Finally
                If oKey IsNot Nothing Then oKey.Close()
                oKey = Nothing
            End Try

        Next
        ' Returns the running total, which includes whatever intAdded held when the top-level call
        ' started.
        Return CType(intAdded, String)
    End Function

    ''' <summary>
    ''' Progress fires on every nRefresh-th visited key, e.g. keys 50, 100 and 150 with the default
    ''' of 50. Zero makes Mod throw for each key, so every key lands in the Catch.
    ''' </summary>
    Public Shared nRefresh As Integer = 50
    ''' <summary>
    ''' final number of matched items, if max iteration reached, this would be 0.
    ''' </summary>
    ''' <param name="pKey"></param>
    ''' <param name="sKey"></param>
    ''' <param name="itemsTotal"></param>
    ''' <param name="intAdded"></param>
    ''' <param name="ValueMatchType"></param>
    ''' <param name="SearchExt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRegEntries(ByVal pKey As RegistryKey, _
                                    ByVal sKey As String, _
                                    ByRef itemsTotal As Integer, _
                                    ByRef intAdded As Integer, _
                                    Optional ByVal ValueMatchType As Integer = 1, Optional ByVal SearchExt As Integer = 7) As Integer

        ' Same search as GetRegEntries2List, but matches go out through Add2ListEvent and progress
        ' through ProgressEvent instead of touching controls.
        Dim oKey As RegistryKey
        Dim sName, KeyName As String
        Dim bCondMet As Boolean = False
        Dim strValue As String
        Dim oItem As RegItem
        Dim sNameNoClass As String = ""
        sKey = sKey.ToUpper  ' search key is all in uppercase, so support compare is more easy
        For Each sName In pKey.GetSubKeyNames 'looping all subkey names

            If bCancel Then Exit For
            Try

                itemsTotal = itemsTotal + 1


                oKey = pKey.OpenSubKey(sName, False)

                If (itemsTotal Mod nRefresh = 0) Then
                    ' If the subkey vanished, oKey is Nothing here, and the resulting exception
                    ' lands in the Catch.
                    RaiseEvent ProgressEvent(oKey.Name)
                    Application.DoEvents()
                End If

                'evaluate current sub-key name

                bCondMet = False
                KeyName = sName.ToUpper 'make key name uppercase for compare
                ' evaluate subkeys, see if match with search key
                Select Case ValueMatchType
                    Case 1 '1 - Contains
                        bCondMet = KeyName.Contains(sKey)
                    Case 2 '2 - StartWith
                        bCondMet = KeyName.StartsWith(sKey)
                    Case 4 ' 4 - endWith
                        bCondMet = KeyName.EndsWith(sKey)
                    Case 8
                        bCondMet = KeyName.Equals(sKey)
                    Case 3
                End Select
                If bCondMet Then 'childKey match 'Name contains search key
                    oItem = New RegItem
                    oItem.NameAlias = sName
                    oItem.FullName = oKey.Name
                    oItem.BaseClass = ApConfigRegWork.GetBaseClass(oItem.FullName, sNameNoClass)
                    oItem.Name = sNameNoClass
                    RaiseEvent Add2ListEvent(oItem)

                    intAdded = intAdded + 1
                End If

                'further check the value of key if match the criteria {default value}
                If Not bCondMet AndAlso Not oKey Is Nothing Then
                    If (SearchExt And 2) = 2 Then

                        strValue = GetDefaultValueString(oKey)
                        If Not strValue Is Nothing Then 'child key has a default value?
                            KeyName = strValue.ToUpper 'start evaluating its values
                            Select Case ValueMatchType
                                Case 1 '1 - Contains
                                    bCondMet = KeyName.Contains(sKey)
                                Case 2 '2 - StartWith
                                    bCondMet = KeyName.StartsWith(sKey)
                                Case 4 ' 4 - endWith
                                    bCondMet = KeyName.EndsWith(sKey)
                                Case 8
                                    bCondMet = KeyName.Equals(sKey)
                                Case 3
                            End Select
                            If bCondMet Then 'childKey match
                                oItem = New RegItem
                                oItem.NameAlias = sName & "->" & strValue
                                oItem.FullName = oKey.Name
                                oItem.BaseClass = ApConfigRegWork.GetBaseClass(oItem.FullName, sNameNoClass)
                                oItem.Name = sNameNoClass
                                RaiseEvent Add2ListEvent(oItem)
                                intAdded = intAdded + 1
                            End If
                        End If
                    End If
                End If

                'if not match the key, try recurn till no subkey was found
                '--------- recursing sub function -----------------------------------
                If Not bCondMet AndAlso Not oKey Is Nothing AndAlso ((SearchExt And 4) = 4 And oKey.SubKeyCount > 0) Then
                    GetRegEntries(oKey, sKey, itemsTotal, intAdded, ValueMatchType, SearchExt)
                End If
            Catch ex As Exception
                write2Log("GetRegEntries,-228 " & ex.Message, False)
            Finally
                If oKey IsNot Nothing Then oKey.Close()
                oKey = Nothing
            End Try

        Next
        Return intAdded
    End Function

    ''' <summary>
    ''' specifically written for bulk registry entries 2014-05-27
    ''' </summary>
    ''' <param name="pKey"></param>
    ''' <param name="lKeys"></param>
    ''' <param name="dCnt"></param>
    ''' <param name="itemsTotal"></param>
    ''' <param name="intAdded"></param>
    ''' <param name="ValueMatchType"></param>
    ''' <param name="SearchExt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRegEntries(ByVal pKey As RegistryKey, _
                                       ByVal lKeys As List(Of String), _
                                       ByRef dCnt As Dictionary(Of String, Integer), _
                                       ByRef itemsTotal As Integer, _
                                       ByRef intAdded As Integer, _
                                       Optional ByVal ValueMatchType As Integer = 1, Optional ByVal SearchExt As Integer = 7) As Integer

        ' Tests each key against every term in lKeys. The first matching term in list order wins,
        ' and only its count in dCnt goes up.
        Dim oKey As RegistryKey
        Dim sName, KeyName As String
        Dim bCondMet As Boolean = False
        Dim strValue As String
        Dim oItem As RegItem
        Dim sNameNoClass As String = ""
        Dim sKey As String
        Dim iCnt As Integer
        For Each sName In pKey.GetSubKeyNames 'looping all subkey names
            If bCancel Then Exit For
            Try

                itemsTotal = itemsTotal + 1
                oKey = pKey.OpenSubKey(sName, False)

                ' Terms are compared as given against the uppercased name and value, so they must
                ' already be uppercase to match.
                For Each sKey In lKeys

                    ' This check sits inside the term loop, so on every 20th key ProgressEvent
                    ' fires once per term tested.
                    If (itemsTotal Mod 20 = 0) Then
                        RaiseEvent ProgressEvent(oKey.Name)
                        Application.DoEvents()
                    End If


                    'evaluate current sub-key name
                    bCondMet = False
                    KeyName = sName.ToUpper 'make key name uppercase for compare
                    ' evaluate subkeys, see if match with search key
                    Select Case ValueMatchType
                        Case 1 '1 - Contains
                            bCondMet = KeyName.Contains(sKey)
                        Case 2 '2 - StartWith
                            bCondMet = KeyName.StartsWith(sKey)
                        Case 4 ' 4 - endWith
                            bCondMet = KeyName.EndsWith(sKey)
                        Case 8
                            bCondMet = KeyName.Equals(sKey)
                        Case 3
                    End Select
                    If bCondMet Then 'childKey match 'Name contains search key
                        oItem = New RegItem
                        oItem.NameAlias = sName
                        oItem.FullName = oKey.Name
                        oItem.BaseClass = ApConfigRegWork.GetBaseClass(oItem.FullName, sNameNoClass)
                        oItem.Name = sNameNoClass
                        RaiseEvent Add2ListEvent(oItem)


                        ' dCnt needs an entry for every term. A missing one throws after
                        ' Add2ListEvent has fired, and the Catch then skips intAdded and recursion
                        ' for this key.
                        iCnt = dCnt(sKey)
                        iCnt = iCnt + 1
                        dCnt(sKey) = (iCnt)

                        intAdded = intAdded + 1
                        ' Stops testing further terms, so a key counts toward one term only.
                        ' bCondMet stays True, which blocks recursion.
                        Exit For
                    End If
                    'further check the value of key if match the criteria {default value}
                    If Not bCondMet AndAlso Not oKey Is Nothing AndAlso (SearchExt And 2) = 2 Then
                        strValue = GetDefaultValueString(oKey)
                        If Not strValue Is Nothing Then 'child key has a default value?
                            KeyName = strValue.ToUpper 'start evaluating its values
                            Select Case ValueMatchType
                                Case 1 '1 - Contains
                                    bCondMet = KeyName.Contains(sKey)
                                Case 2 '2 - StartWith
                                    bCondMet = KeyName.StartsWith(sKey)
                                Case 4 ' 4 - endWith
                                    bCondMet = KeyName.EndsWith(sKey)
                                Case 8
                                    bCondMet = KeyName.Equals(sKey)
                                Case 3
                            End Select
                            If bCondMet Then 'childKey match
                                oItem = New RegItem
                                oItem.NameAlias = sName & "->" & strValue
                                oItem.FullName = oKey.Name
                                oItem.BaseClass = ApConfigRegWork.GetBaseClass(oItem.FullName, sNameNoClass)
                                oItem.Name = sNameNoClass
                                RaiseEvent Add2ListEvent(oItem)

                                iCnt = dCnt(sKey)
                                iCnt = iCnt + 1
                                dCnt(sKey) = (iCnt)
                                intAdded = intAdded + 1
                                Exit For
                            End If
                        End If
                    End If
                Next
                'if not match the key, try recurn till no subkey was found
                '--------- recursing sub function -----------------------------------
                If Not bCondMet AndAlso Not oKey Is Nothing AndAlso ((SearchExt And 4) = 4 And oKey.SubKeyCount > 0) Then
                    ' bCondMet here holds the result of the last term tested, or True when a match
                    ' ended the term loop early.
                    GetRegEntries(oKey, lKeys, dCnt, itemsTotal, intAdded, ValueMatchType, SearchExt)
                End If
            Catch ex As Exception
                write2Log("GetRegEntries,-228 " & ex.Message, False)
            Finally
                If oKey IsNot Nothing Then oKey.Close()
                oKey = Nothing
            End Try

        Next
        Return intAdded
    End Function
    ''' <summary>
    ''' Returns the key's default value as text: Nothing when unset, and also Nothing for a binary
    ''' or multi-string value.
    ''' </summary>
    Private Shared Function GetDefaultValueString(ByVal oKey As RegistryKey) As String
        Dim oDefault As Object = oKey.GetValue("")
        Return If(TypeOf oDefault Is Array, Nothing, CType(oDefault, String))
    End Function
    Public Shared Function GetBaseClass(ByVal Name As String, ByRef sName As String) As String
        Dim sBaseClass As String = Name
        Dim iPos As Integer

        Try

            ' The first backslash is used, so only the hive is split off and the rest of the path
            ' stays in sName.
            iPos = Name.IndexOf("\")
            ' A result of -1 (no backslash) or 0 returns the whole Name and leaves sName
            ' untouched.
            If iPos > 0 Then
                sBaseClass = Name.Substring(0, iPos)
                sName = Name.Substring(iPos + 1, Name.Length - (iPos + 1))
            End If
        Catch ex As Exception
            write2Log("GetBaseClass,-244 " & ex.Message, False)
        End Try

        Return sBaseClass
    End Function
End Class
