''' <summary>
''' Holds one series: a site's code, name and coordinates, a variable code, and its observations.
''' The observations are a list of ValueInfo, each pairing a date string and a value string with an
''' integer FeatureID and TSTypeID. Every field is stored as given, with no parsing or validation,
''' and all strings start as "". addValueInfo appends one new ValueInfo per call, in call order,
''' with no check for duplicate dates. If the valueInfo property was set to Nothing, it first
''' creates an empty list. The valueInfo getter returns the list itself, so items added through it
''' land in the same series.
''' </summary>
Public Class TimeSeries
    Private _siteCode As String = ""
    Private _siteName As String = ""
    Private _latitude As String = ""
    Private _longitude As String = ""
    Private _variableCode As String = ""
    Private _valueInfo As List(Of ValueInfo) = New List(Of ValueInfo)

    Public Property siteCode() As String
        Get
            siteCode = _siteCode
        End Get
        Set(ByVal value As String)
            _siteCode = value
        End Set
    End Property

    Public Property siteName() As String
        Get
            siteName = _siteName
        End Get
        Set(ByVal value As String)
            _siteName = value
        End Set
    End Property

    Public Property latitude() As String
        Get
            latitude = _latitude
        End Get
        Set(ByVal value As String)
            _latitude = value
        End Set
    End Property

    Public Property longitude() As String
        Get
            longitude = _longitude
        End Get
        Set(ByVal value As String)
            _longitude = value
        End Set
    End Property

    Public Property variableCode() As String
        Get
            variableCode = _variableCode
        End Get
        Set(ByVal value As String)
            _variableCode = value
        End Set
    End Property

    Public Property valueInfo() As List(Of ValueInfo)
        Get
            Return _valueInfo
        End Get
        Set(ByVal value As List(Of ValueInfo))
            _valueInfo = value
        End Set
    End Property

    Public Sub addValueInfo(ByVal strDate As String, ByVal strVal As String, ByVal FeatureID As Integer, ByVal TSTypeID As Integer)
        If _valueInfo Is Nothing Then
            _valueInfo = New List(Of ValueInfo)()
        End If
        Dim vinfo As ValueInfo = New ValueInfo()
        vinfo.dateTime = strDate
        vinfo.value = strVal
        vinfo.FeatureID = FeatureID
        vinfo.TSTypeID = TSTypeID
        _valueInfo.Add(vinfo)
    End Sub
End Class

Public Class ValueInfo
    Private _value As String
    Private _dateTime As String
    Private _FeatureID As Integer
    Private _TSTypeID As Integer

    Public Property value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            _value = value
        End Set
    End Property

    Public Property dateTime() As String
        Get
            Return _dateTime
        End Get
        Set(ByVal value As String)
            _dateTime = value
        End Set
    End Property

    Public Property FeatureID() As Integer
        Get
            Return _FeatureID
        End Get
        Set(ByVal value As Integer)
            _FeatureID = value
        End Set
    End Property

    Public Property TSTypeID() As Integer
        Get
            Return _TSTypeID
        End Get
        Set(ByVal value As Integer)
            _TSTypeID = value
        End Set
    End Property

End Class
