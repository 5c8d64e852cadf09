' Keeps the identifiers of river reaches in memory and prints them for inspection. RivID holds
' eight integers (watershed, river, drain, two grid ids, the next downstream id and from/to nodes)
' behind get/set properties with no checks, so zero or negative values pass. RivIDs is a Hashtable
' whose values should be RivID objects. It finds a reach by scanning every entry, and it builds
' its text by calling each entry's ToText with a doubled indent.
Option Explicit On

Public Class RivID
    Private mWshID As Integer
    Private mRivID As Integer
    Private mDrainID As Integer
    Private mRivGridID As Integer
    Private mWshGridID As Integer
    Private mNextDownID As Integer
    Private mFromNode As Integer
    Private mToNode As Integer

    Public Sub New()
        'Nothing

    End Sub
    Public Property WshID As Integer
        Get
            Return mWshID
        End Get
        Set(value As Integer)
            mWshID = value
        End Set
    End Property

    Public Property RivID As Integer
        Get
            Return mRivID
        End Get
        Set(value As Integer)
            mRivID = value
        End Set
    End Property


    Public Property DrainID As Integer
        Get
            Return mDrainID
        End Get
        Set(value As Integer)
            mDrainID = value
        End Set
    End Property


    Public Property RivGridID As Integer
        Get
            Return mRivGridID
        End Get
        Set(value As Integer)
            mRivGridID = value
        End Set
    End Property

    Public Property WshGridID As Integer
        Get
            Return mWshGridID
        End Get
        Set(value As Integer)
            mWshGridID = value
        End Set
    End Property


    Public Property NextDownID As Integer
        Get
            Return mNextDownID
        End Get
        Set(value As Integer)
            mNextDownID = value
        End Set
    End Property

    Public Property FromNode As Integer
        Get
            Return mFromNode
        End Get
        Set(value As Integer)
            mFromNode = value
        End Set
    End Property


    Public Property ToNode As Integer
        Get
            Return mToNode
        End Get
        Set(value As Integer)
            mToNode = value
        End Set
    End Property

    ''' <summary>
    ''' Reflection returns public members only, so the private m-fields are skipped and the eight
    ''' properties give the lines. With sp = " " the result starts " RivID" and each line reads like
    ''' "  WshID=5". The assignment s = v converts the value implicitly, and a failed read puts the
    ''' exception message in its place.
    ''' </summary>
    Public Function ToText(Optional ByVal sp As String = "") As String
        Dim t = System.DateTime.Now.Ticks
        Dim s As String = ""
        Dim mtp As System.Reflection.MemberTypes
        Dim v As Object = Nothing
        Dim fld As System.Reflection.FieldInfo
        Dim mbr As System.Reflection.MemberInfo
        Dim p As System.Reflection.PropertyInfo
        Dim ti As Type
        Dim ns As String
        Dim tn As String = Me.GetType.Name
        Dim mbrs As System.Reflection.MemberInfo() = Me.GetType.GetMembers
        ti = Me.GetType
        ns = sp & ti.Name

        For Each mbr In mbrs
            tn = mbr.Name
            mtp = mbr.MemberType
            If mbr.MemberType = System.Reflection.MemberTypes.Property Or mbr.MemberType = System.Reflection.MemberTypes.Field Then
                Try
                    If mbr.MemberType = System.Reflection.MemberTypes.Property Then
                        p = Me.GetType.GetProperty(tn)
                        v = p.GetValue(Me, Nothing)
                    ElseIf mbr.MemberType = System.Reflection.MemberTypes.Field Then
                        fld = Me.GetType.GetField(tn)
                        v = fld.GetValue(Me)
                    End If
                    s = v
                Catch ex As Exception
                    s = ex.Message
                End Try
                ns = ns & vbCrLf & sp & sp & tn & "=" & s
            End If
        Next

        Return ns
    End Function

End Class

Public Class RivIDs
    Inherits Hashtable

    Public Sub New()


    End Sub

    ''' <summary>
    ''' Scans all entries, so the cost grows with the table size, and values that are not RivID fail
    ''' the cast and are skipped. With duplicate RivIDs, the match returned is the first in
    ''' Hashtable enumeration order, not insertion order; Nothing means no match.
    ''' </summary>
    Public Shadows Function GetByRivID(ByVal rivID As Integer) As RivID
        GetByRivID = Nothing

        For Each de As DictionaryEntry In Me
            Try
                Dim w = CType(Me.Item(de.Key), RivID)
                If Not w Is Nothing Then
                    If w.RivID = rivID Then Return w
                End If
            Catch ex As Exception

            End Try

        Next
    End Function


    Public Function ToText(Optional ByVal sp As String = "") As String


        Dim s As String = ""
        ' An empty table gives "0 items". Each entry's dump is appended right after its key; with
        ' the default empty sp there is no indent or separator, e.g. "key=7RivID" followed by
        ' lines like "WshID=5".
        s = Me.Count & " items"

        For Each de As DictionaryEntry In Me
            Try
                Dim w = CType(Me.Item(de.Key), RivID)
                s = s & vbCrLf & sp & "key=" & de.Key
                If Not w Is Nothing Then s = s & w.ToText(sp & sp)
            Catch ex As Exception
                s = s & ex.Message
            End Try
        Next

        Return s
    End Function
End Class
