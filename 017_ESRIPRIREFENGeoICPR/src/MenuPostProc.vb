' Defines ArcMap's "Post Processing" menu and a data model for ICPR floodplain raster outputs.
' MenuPostProc registers as a command bar and lists two floodplain delineation commands by ProgID.
' ICPRFloodPlain holds one time series: its water level and depth raster paths, plus a TSDesc from
' which the return period and duration are parsed. ICPRFloodplains is a dictionary keyed by TSDesc
' and filled through its own Add. It provides lookups, sorted distinct durations and return
' periods, and Python function source that maps lowercased raster file names back to TSDesc, all
' cached on first read.
Imports System.Runtime.InteropServices
Imports System.Text
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs


<ComClass(MenuPostProc.ClassId, MenuPostProc.InterfaceId, MenuPostProc.EventsId)> _
<ProgId("ESRI.PRIREFEN.GeoICPR.MenuPostProc")> _
Public NotInheritable Class MenuPostProc
    Inherits BaseMenu

    Public Const ClassId As String = "e8457079-1661-4c4e-9161-48148d909ea6"
    Public Const InterfaceId As String = "4993e085-33e2-4de5-b431-fe29946f73f4"
    Public Const EventsId As String = "f0e2e30c-9d3d-4c9a-b55a-ae4b04fa7ede"

    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces escape String.Format, so a GUID g gives HKEY_CLASSES_ROOT\CLSID\{g};
        ' MxCommandBars files that key under ArcMap's command bar category.
        MxCommandBars.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        MxCommandBars.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Public Sub New()
        ' Items are named by ProgID, so a command appears on the menu only if it is registered
        ' under exactly that ProgID.
        AddItem("ESRI.PRIREFEN.GeoICPR.FloodPlainDelineationNode")
        AddItem("ESRI.PRIREFEN.GeoICPR.FloodPlainDelineationLink")
        BeginGroup()
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Post Processing"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "MenuPostProc"
        End Get
    End Property

End Class

Public Class ICPRFloodPlain
    ''' <summary>
    ''' Only the file names of the two paths are used; initProperties lowercases them into NameElev
    ''' and NameDepth.
    ''' </summary>
    Public WaterLevelPath As String
    Public WaterDepthPath As String
    ''' <summary>
    ''' ParseReturnPeriodDuration fills these from TSDesc, and -100 marks a part that could not be
    ''' read as a number.
    ''' </summary>
    Public ReturnPeriod As Double
    Public Duration As Double
    Public TSDesc As String

    ''' <summary>
    ''' These stay empty until the matching string property is first read and are reused afterwards,
    ''' so later changes to Duration or ReturnPeriod do not change the text.
    ''' </summary>
    Private sDuration As String = ""
    Private sReturnPeriod As String = ""

    Private sNameDepth As String
    Private sNameElev As String
    ReadOnly Property NameElev As String
        Get
            Return sNameElev
        End Get
    End Property

    ReadOnly Property NameDepth As String
        Get
            Return sNameDepth
        End Get
    End Property

    ReadOnly Property DurationString As String
        Get
            If sDuration = "" Then
                Dim d1 As Integer = CInt(Duration)
                ' Whole values print without decimals. Duration 1.0 gives CInt 1, a difference of
                ' 0, and the text "1". Duration 1.5 gives CInt 2 and a difference of -0.5, so the
                ' text comes from the Double: "1.5".
                If Duration - d1 = 0 Then
                    sDuration = d1
                Else
                    sDuration = Duration
                End If
            End If
            Return sDuration
        End Get
    End Property


    ReadOnly Property ReturnPeriodString As String
        Get
            If sReturnPeriod = "" Then
                Dim d1 As Integer = CInt(ReturnPeriod)
                If ReturnPeriod - d1 = 0 Then
                    sReturnPeriod = d1
                Else
                    sReturnPeriod = ReturnPeriod
                End If

            End If
            Return sReturnPeriod
        End Get
    End Property

    ''' <summary>
    ''' TSDesc and both paths must be set before this runs. FileInfo throws on a Nothing or empty
    ''' path, and ICPRFloodplains.Add then skips the entry.
    ''' </summary>
    Sub initProperties()
        ParseReturnPeriodDuration(TSDesc)
        Dim thisFinfo As New System.IO.FileInfo(WaterDepthPath)
        ' The name is lowercased, so the generated Python functions match only names passed in
        ' lower case.
        sNameDepth = thisFinfo.Name.ToLower
        thisFinfo = New System.IO.FileInfo(WaterLevelPath)
        sNameElev = thisFinfo.Name.ToLower
    End Sub

    Sub ParseReturnPeriodDuration(ByVal sTSDESC As String)
        Try
            'DISCHARGE_300YR_1DAY
            Dim lasRetDur = sTSDESC.Replace("ELEVATION_", "").Replace("DAY_VAL", "").Split("YR_".ToCharArray)
            Dim lasRetDur2 = New List(Of String)
            For Each rd In lasRetDur
                ' This drops the empty pieces left between adjacent separators; the example keeps
                ' only "300" and "1".
                If rd.Trim = "" Then Continue For
                lasRetDur2.Add(rd)
            Next

            ' With fewer than two non-empty pieces the indexing throws, and the catch reads the
            ' first and last raw pieces instead. A Nothing TSDesc fails earlier, and the outer
            ' catch leaves both values unchanged.
            Try
                If Not Double.TryParse(lasRetDur2(0), ReturnPeriod) Then ReturnPeriod = -100
                If Not Double.TryParse(lasRetDur2(1), Duration) Then Duration = -100
            Catch ex As Exception
                If Not Double.TryParse(lasRetDur(0), ReturnPeriod) Then ReturnPeriod = -100
                If Not Double.TryParse(lasRetDur(lasRetDur.Length - 1), Duration) Then Duration = -100
            End Try

        Catch ex As Exception

        End Try

    End Sub

End Class
Public Class ICPRFloodplains
    Inherits System.Collections.Generic.Dictionary(Of String, ICPRFloodPlain)

    Private m_lDurations As List(Of Double)
    Private m_lReturnPeriods As List(Of Double)
    Private m_sDepthCodeBlock As String = ""
    Private m_sElevCodeBlock As String = ""

    ''' <summary>
    ''' Builds the source of a Python function TSDESCDepth(s) with one if/elif branch per entry.
    ''' Each branch returns that entry's TSDesc when s equals its lowercased depth file name, and
    ''' the function returns '' otherwise. The text is built on the first read and cached, so
    ''' entries added later are not included.
    ''' </summary>
    ReadOnly Property DepthCodeBlock
        Get
            If m_sDepthCodeBlock = "" Then
                Dim sb = New StringBuilder
                sb.AppendLine("def TSDESCDepth(s): ")
                sb.AppendLine(Space(4) & "ss = ''")
                sb.AppendLine("")
                Dim i As Integer = 0
                For Each k In Me.Keys
                    Dim z = Me.Item(k)
                    If i = 0 Then
                        ' For an entry with depth file "a.tif" and TSDesc "T", this emits
                        ' if(s=='a.tif'): followed by ss = 'T', indented 4 and 8 spaces to form
                        ' Python blocks.
                        sb.AppendLine(Space(4) & "if(s=='" & z.NameDepth & "'):")
                        sb.AppendLine(Space(8) & "ss = '" & z.TSDesc & "'")
                    Else
                        sb.AppendLine(Space(4) & "elif (s=='" & z.NameDepth & "'):")
                        sb.AppendLine(Space(8) & "ss = '" & z.TSDesc & "'")
                    End If
                    i = i + 1
                Next
                ' The else branch is written only after at least one if, because Python rejects an
                ' else that has no if.
                If i > 0 Then
                    sb.AppendLine(Space(4) & "else:")
                    sb.AppendLine(Space(8) & "ss = ''")
                End If
                sb.AppendLine("")
                sb.AppendLine(Space(4) & "return ss")
                m_sDepthCodeBlock = sb.ToString
            End If
            Return m_sDepthCodeBlock
        End Get

    End Property

    ''' <summary>
    ''' Built the same way as DepthCodeBlock, but the function is named TSDESCElev and matches the
    ''' lowercased water level file names.
    ''' </summary>
    ReadOnly Property ElevCodeBlock
        Get
            If m_sElevCodeBlock = "" Then
                Dim sb = New StringBuilder
                sb.AppendLine("def TSDESCElev(s): ")
                sb.AppendLine(Space(4) & "ss = ''")
                Dim i As Integer = 0
                For Each k In Me.Keys
                    Dim z = Me.Item(k)
                    If i = 0 Then
                        sb.AppendLine(Space(4) & "if(s=='" & z.NameElev & "'):")
                        sb.AppendLine(Space(8) & "ss = '" & z.TSDesc & "'")
                    Else
                        sb.AppendLine(Space(4) & "elif (s=='" & z.NameElev & "'):")
                        sb.AppendLine(Space(8) & "ss = '" & z.TSDesc & "'")
                    End If
                    i = i + 1
                Next
                If i > 0 Then
                    sb.AppendLine(Space(4) & "else:")
                    sb.AppendLine(Space(8) & "ss = ''")
                End If
                sb.AppendLine("")
                sb.AppendLine(Space(4) & "return ss")
                m_sElevCodeBlock = sb.ToString
            End If
            Return m_sElevCodeBlock
        End Get

    End Property

    ''' <summary>
    ''' Holds the distinct durations in ascending order; for example, entries with 3, 1 and 3 give
    ''' [1, 3]. The list is rebuilt only when the cache is Nothing or empty. Assigning an empty list
    ''' therefore forces a rebuild, while a non-empty assigned list is returned as it is.
    ''' </summary>
    Property Durations As List(Of Double)
        Get
            If m_lDurations Is Nothing OrElse m_lDurations.Count = 0 Then
                m_lDurations = New List(Of Double)
                For Each k In Me.Values
                    If m_lDurations.Contains(k.Duration) Then Continue For
                    m_lDurations.Add(k.Duration)
                Next
                m_lDurations = (From d In m_lDurations Order By d).ToList
            End If
            Return m_lDurations
        End Get
        Set(ByVal lDurations As List(Of Double))
            m_lDurations = lDurations
        End Set
    End Property


    ''' <summary>
    ''' Follows the same caching and ordering rules as Durations, applied to ReturnPeriod.
    ''' </summary>
    Property ReturnPeriods As List(Of Double)
        Get
            If m_lReturnPeriods Is Nothing OrElse m_lReturnPeriods.Count = 0 Then
                m_lReturnPeriods = New List(Of Double)
                For Each k In Me.Values
                    If m_lReturnPeriods.Contains(k.ReturnPeriod) Then Continue For
                    m_lReturnPeriods.Add(k.ReturnPeriod)
                Next
                m_lReturnPeriods = (From d In m_lReturnPeriods Order By d).ToList
            End If
            Return m_lReturnPeriods
        End Get
        Set(ByVal lR As List(Of Double))
            m_lReturnPeriods = lR
        End Set
    End Property


    ''' <summary>
    ''' sKey is used only to check for an existing entry, and the entry is stored under its own
    ''' TSDesc, so the two should match. An existing key leaves the old entry in place. Any
    ''' exception is swallowed and the entry is not added, including a failing initProperties or a
    ''' duplicate TSDesc reached under a different sKey.
    ''' </summary>
    Overloads Sub Add(ByVal sKey As String, _
                      ByVal pICPRFloodPlain As ICPRFloodPlain)

        Try
            If Me.GetICPRFloodPlainByTSDesc(sKey) Is Nothing Then
                pICPRFloodPlain.initProperties()
                MyBase.Add(pICPRFloodPlain.TSDesc, pICPRFloodPlain)
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Returns Nothing instead of throwing when the key is missing or is itself Nothing.
    ''' </summary>
    Function GetICPRFloodPlainByTSDesc(ByVal sTSDesc As String) As ICPRFloodPlain

        Dim x As ICPRFloodPlain = Nothing
        Try
            x = Me.Item(sTSDesc)
        Catch ex As Exception
            x = Nothing

        End Try

        Return x
    End Function

    Function GetICPRFloodPlainByPeriodDuration(ByVal dPeriod As Double, ByVal dDuration As Double) As ICPRFloodPlain

        Dim x As ICPRFloodPlain
        Try
            ' Both values are compared with exact Double equality, and the first match in
            ' dictionary order wins. When nothing matches, Item(0) throws and the function returns
            ' Nothing.
            x = (From q In Me.Values Where q.Duration = dDuration AndAlso q.ReturnPeriod = dPeriod).ToList.Item(0)
        Catch
            x = Nothing
        End Try

        Return x
    End Function

    Function SetCodeBlock() As String

    End Function

End Class
