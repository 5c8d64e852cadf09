' Holds one field mapping between a source field and a target field, named by FromField and
' ToField. It also keeps an integer position for each field, two extra text values and a string
' value. Its tag and display names fall back to values built from the two field names, and a text
' dump lists every member for logging.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Namespace ESRI.PRIREFEN.ApFramework

<ProgId("TrnField_NET.TrnField")> _
Public Class TrnField

    ' used to describe a field for creating or editing a table

    Dim m_TagName As String
    Dim m_Name As String

    Public FromField As String
    Public ToField As String
    Public lFromField As Integer
    Public lToField As Integer
    Public qtF As String
    Public qtT As String

    Private m_value As String


    ''' <summary>
    ''' All text members start empty and both positions start at -1, before any caller fills them
    ''' in.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        FromField = ""
        ToField = ""
        lFromField = -1
        lToField = -1
        qtF = ""
        qtT = ""
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Public Property TagName() As String
        Get
            ' On the first read with no tag set, the tag becomes FromField-ToField (fields "a" and
            ' "b" give "a-b") and is stored, so later changes to FromField or ToField no longer
            ' alter it.
            m_TagName = IIf(m_TagName = "", FromField & "-" & ToField, m_TagName)
            TagName = m_TagName
        End Get
        Set(ByVal Value As String)
            m_TagName = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            ' Same fallback as TagName but upper-cased: fields "a" and "b" give "A-B", which is
            ' kept once it has been read.
            m_Name = IIf(m_Name = "", UCase(FromField & "-" & ToField), m_Name)
            Name = m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Value = m_value
        End Get
        Set(ByVal newValue As String)
            m_value = newValue
        End Set
    End Property

    Public Function GetValueAsNumber() As Double
        ' Text that IsNumeric rejects, including a value that was never set, yields 0 rather than
        ' raising an error.
        If IsNumeric(m_value) Then
            GetValueAsNumber = CDbl(m_value)
        Else
            GetValueAsNumber = 0
        End If
    End Function

    ''' <summary>
    ''' Every line is prefixed with LeadingSpaces so nested dumps can be indented, and the last line
    ''' has no trailing newline. An exception appends its text to whatever was already built.
    ''' </summary>
    Public Function toString_Renamed(Optional ByRef LeadingSpaces As String = "") As String
        Dim s As String = ""
        Try
            s = LeadingSpaces & "TagName=" & Me.TagName & ControlChars.NewLine
            s = s & LeadingSpaces & ApConfigWork.K_Name & "=" & Me.Name & ControlChars.NewLine
            s = s & LeadingSpaces & "FromField=" & Me.FromField & ControlChars.NewLine
            s = s & LeadingSpaces & "ToField=" & Me.ToField & ControlChars.NewLine
            s = s & LeadingSpaces & "lFromField = " & Me.lFromField & ControlChars.NewLine
            s = s & LeadingSpaces & "lToField=" & Me.lToField & ControlChars.NewLine
            s = s & LeadingSpaces & "Value=" & Me.Value & ControlChars.NewLine
            s = s & LeadingSpaces & "qtF,qtT=" & Me.qtF & "," & Me.qtT
        Catch ex As Exception
            s = s & "ex=" & ex.ToString
        End Try
        Return s
    End Function
End Class
End Namespace
