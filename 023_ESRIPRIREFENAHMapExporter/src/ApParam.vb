''' <summary>
''' Holds one parsed item for MapExporter.ExportMap as plain strings: Name and TemplateValue carry
''' the key matched against template layer names, text or element names, RuntimeValue carries the
''' replacement data source, text or picture path, and the other properties hold per-kind extras
''' that ExportMap converts only when it uses them.
''' </summary>
Public Class ApParam

    Private mTemplateValue As String
    Private mRuntimeValue As String
    Private mName As String
    ''' <summary>
    ''' Definition expression applied to a matched feature layer; ExportMap skips it when it is
    ''' Nothing or empty.
    ''' </summary>
    Private mAdditionalParams As String
    ''' <summary>
    ''' Picture envelope corners, converted to Double only when passed to PutCoords, so non-numeric
    ''' text makes the whole export return the conversion error.
    ''' </summary>
    Private mXMin As String
    Private mYMin As String
    Private mXMax As String
    Private mYMax As String
    ''' <summary>
    ''' Where clause for a new selection on the matched feature layer; empty means no selection.
    ''' </summary>
    Private mShowSelected As String
    ''' <summary>
    ''' Caller-supplied layer whose feature class and renderer replace the template layer's, taking
    ''' priority over RuntimeValue.
    ''' </summary>
    Private mpLayer As ESRI.ArcGIS.Carto.ILayer
    Public Property pLayer() As ESRI.ArcGIS.Carto.ILayer
        Set(ByVal value As ESRI.ArcGIS.Carto.ILayer)
            mpLayer = value
        End Set
        Get
            Return mpLayer
        End Get
    End Property
    Public Property Name() As String
        Set(ByVal value As String)
            mName = value
        End Set
        Get
            Return mName
        End Get
    End Property

    Public Property TemplateValue() As String
        Set(ByVal value As String)
            mTemplateValue = value
        End Set
        Get
            Return mTemplateValue
        End Get
    End Property

    Public Property RuntimeValue() As String
        Set(ByVal value As String)
            mRuntimeValue = value
        End Set
        Get
            Return mRuntimeValue
        End Get
    End Property

    Public Property AdditionalParams() As String
        Set(ByVal value As String)
            mAdditionalParams = value
        End Set
        Get
            Return (mAdditionalParams)
        End Get
    End Property

    Public Property XMin() As String
        Set(ByVal value As String)
            mXMin = value
        End Set
        Get
            Return (mXMin)
        End Get
    End Property

    Public Property YMin() As String
        Set(ByVal value As String)
            mYMin = value
        End Set
        Get
            Return (mYMin)
        End Get
    End Property

    Public Property XMax() As String
        Set(ByVal value As String)
            mXMax = value
        End Set
        Get
            Return (mXMax)
        End Get
    End Property

    Public Property YMax() As String
        Set(ByVal value As String)
            mYMax = value
        End Set
        Get
            Return (mYMax)
        End Get
    End Property

    Public Property ShowSelected() As String
        Set(ByVal value As String)
            mShowSelected = value
        End Set
        Get
            Return (mShowSelected)
        End Get
    End Property

    Public Function GetDir(ByVal fileName As String) As String
        Return ApConfigBasic.GetFilePath(fileName)
    End Function

End Class
