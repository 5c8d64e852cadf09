' Members and classes the tools call that stand in none of this part's files: written from their callers.

''' <summary>
''' A feature of the accumulation (ApConfigGPSS.AccumulateAttributes): the values of its own source
''' fields (dApParams), the features upstream of it and the flow splits it takes part in. Once
''' every feature upstream is done, its accumulated values are its own plus theirs (SUM) or their
''' weighted average (MEAN), written to the target fields.
''' </summary>
Public Class ApParamFeature

    ''' <summary>The accumulation operations a parameter column names (ApParamT.OPType).</summary>
    Public Enum ApParamOP
        SUM
        MEAN
    End Enum

    ''' <summary>One operation of a source field: its type, the target field it writes and the value it reached.</summary>
    Public Class ApParamT
        Public Name As String
        Public OPType As ApParamOP
        Public TargetFieldIndex As Integer = -1
        Public Value As Double
    End Class

    ''' <summary>A source field with its operations, the optional weight field and the feature's own values.</summary>
    Public Class ApParam
        Public Name As String
        Public WeightField As String = ""
        Public lApParamT As New List(Of ApParamT)
        Public SourceFieldIndex As Integer = -1
        Public WeightFieldIndex As Integer = -1
        Public Value As Double
        Public Weight As Double = 1
        ''' <summary>The weight accumulated with the value (the sum of the weights upstream and own).</summary>
        Public AccWeight As Double
    End Class

    ''' <summary>The parameters by source field name.</summary>
    Public Class ApParams
        Inherits Dictionary(Of String, ApParam)

        ''' <summary>A copy whose parameters and operations are new objects (a feature's own values).</summary>
        Public Function Clone() As ApParams
            Dim c As New ApParams
            For Each kv As KeyValuePair(Of String, ApParam) In Me
                Dim p As New ApParam With {.Name = kv.Value.Name, .WeightField = kv.Value.WeightField, .SourceFieldIndex = kv.Value.SourceFieldIndex, .WeightFieldIndex = kv.Value.WeightFieldIndex}
                For Each t As ApParamT In kv.Value.lApParamT
                    p.lApParamT.Add(New ApParamT With {.Name = t.Name, .OPType = t.OPType, .TargetFieldIndex = t.TargetFieldIndex})
                Next
                c.Add(kv.Key, p)
            Next
            Return c
        End Function

        ''' <summary>Finds the source (and weight) fields in the source class and the target fields in the target class; False with the names not found.</summary>
        Public Function UpdateFieldIndex(ByVal pSourceFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal pTargetFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByRef sMsg As String, Optional ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Boolean
            Dim bOK As Boolean = True
            For Each p As ApParam In Me.Values
                p.SourceFieldIndex = pSourceFC.FindField(p.Name)
                If p.SourceFieldIndex < 0 Then bOK = False : sMsg &= p.Name & " "
                p.WeightFieldIndex = If(p.WeightField = "", -1, pSourceFC.FindField(p.WeightField))
                If p.WeightField <> "" AndAlso p.WeightFieldIndex < 0 Then bOK = False : sMsg &= p.WeightField & " "
                For Each t As ApParamT In p.lApParamT
                    t.TargetFieldIndex = pTargetFC.FindField(t.Name)
                    If t.TargetFieldIndex < 0 Then bOK = False : sMsg &= t.Name & " "
                Next
            Next
            Return bOK
        End Function

        ''' <summary>How many source fields have been found; the names of those not found go to sMsg.</summary>
        Public Function NumberOfSourceFieldsFound(ByRef sMsg As String) As Integer
            Dim n As Integer = 0
            For Each p As ApParam In Me.Values
                If p.SourceFieldIndex >= 0 Then n += 1 Else sMsg &= p.Name & " "
            Next
            Return n
        End Function

        ''' <summary>How many target fields have been found; the names of those not found go to sMsg.</summary>
        Public Function NumberOfTargetFieldsFound(ByRef sMsg As String) As Integer
            Dim n As Integer = 0
            For Each p As ApParam In Me.Values
                For Each t As ApParamT In p.lApParamT
                    If t.TargetFieldIndex >= 0 Then n += 1 Else sMsg &= t.Name & " "
                Next
            Next
            Return n
        End Function
    End Class

    ''' <summary>A flow split: the upstream feature, the number of links it splits into plus one, its sources.</summary>
    Public Class SplitP
        Public HYDROID As Integer
        Public Count As Integer
        Public HYDROIDLIST As Object
        Public InheritanceDict As Object
    End Class

    Public dApParams As ApParams
    Public SplitIDs As New List(Of SplitP)
    Public UpStreamIDs As New List(Of Integer)
    Public OID As Integer = -1
    Public HYDROID As Integer
    Public TraceHYDROID As Integer
    Public OmitUp As Integer
    Public IsDone As Boolean

    ''' <summary>Reads the feature's own values (and weights) of the source fields.</summary>
    Public Sub GetValueFromSrc(ByVal pFeature As ESRI.ArcGIS.Geodatabase.IFeature)
        For Each p As ApParam In dApParams.Values
            If p.SourceFieldIndex >= 0 Then
                Dim v As Object = pFeature.Value(p.SourceFieldIndex)
                p.Value = If(IsDBNull(v) OrElse v Is Nothing, 0, CDbl(v))
            End If
            If p.WeightFieldIndex >= 0 Then
                Dim w As Object = pFeature.Value(p.WeightFieldIndex)
                p.Weight = If(IsDBNull(w) OrElse w Is Nothing, 0, CDbl(w))
            End If
        Next
    End Sub

    ''' <summary>Accumulates when every feature upstream is done (see ComputeFeatureValueWithFlowSplits); True when computed.</summary>
    Public Function ComputeFeatureValue(ByVal aSourceDict As Dictionary(Of Integer, ApParamFeature), ByVal aTargetDict As Dictionary(Of Integer, ApParamFeature), ByVal aDoneDict As Dictionary(Of Integer, ApParamFeature), ByVal pFeatureTarget As ESRI.ArcGIS.Geodatabase.IFeature) As Boolean
        Return ComputeFeatureValueWithFlowSplits(aSourceDict, aTargetDict, aDoneDict, pFeatureTarget, False)
    End Function

    ''' <summary>
    ''' When every feature upstream is done (in aSourceDict), sums their accumulated values (an
    ''' upstream feature that splits gives each of its downstream links an equal share when
    ''' bFlowSplits) with the feature's own, writes the results to the target fields and stores the
    ''' feature; the feature then goes into aDoneDict. True when computed, False when it waits.
    ''' </summary>
    Public Function ComputeFeatureValueWithFlowSplits(ByVal aSourceDict As Dictionary(Of Integer, ApParamFeature), ByVal aTargetDict As Dictionary(Of Integer, ApParamFeature), ByVal aDoneDict As Dictionary(Of Integer, ApParamFeature), ByVal pFeatureTarget As ESRI.ArcGIS.Geodatabase.IFeature, ByVal bFlowSplits As Boolean) As Boolean
        If IsDone Then Return True
        For Each id As Integer In UpStreamIDs
            If id <> OmitUp AndAlso Not aSourceDict.ContainsKey(id) Then Return False
        Next
        For Each p As ApParam In dApParams.Values
            Dim wOwn As Double = If(p.WeightFieldIndex >= 0, p.Weight, 1)
            p.AccWeight = wOwn
            For Each t As ApParamT In p.lApParamT
                t.Value = If(t.OPType = ApParamOP.MEAN, p.Value * wOwn, p.Value)
            Next
            For Each id As Integer In UpStreamIDs
                If id = OmitUp OrElse Not aSourceDict.ContainsKey(id) Then Continue For
                Dim up As ApParamFeature = aSourceDict(id)
                Dim share As Double = 1
                If bFlowSplits Then
                    For Each sp As SplitP In SplitIDs
                        If sp.HYDROID = id AndAlso sp.Count > 1 Then share = 1 / (sp.Count - 1)
                    Next
                End If
                Dim upP As ApParam = Nothing
                If Not up.dApParams.TryGetValue(p.Name, upP) Then Continue For
                p.AccWeight += upP.AccWeight * share
                For i As Integer = 0 To p.lApParamT.Count - 1
                    Dim upT As ApParamT = upP.lApParamT(i)
                    If p.lApParamT(i).OPType = ApParamOP.MEAN Then
                        p.lApParamT(i).Value += upT.Value * upP.AccWeight * share
                    Else
                        p.lApParamT(i).Value += upT.Value * share
                    End If
                Next
            Next
            For Each t As ApParamT In p.lApParamT
                If t.OPType = ApParamOP.MEAN Then t.Value = If(p.AccWeight = 0, 0, t.Value / p.AccWeight)
                If pFeatureTarget IsNot Nothing AndAlso t.TargetFieldIndex >= 0 Then pFeatureTarget.Value(t.TargetFieldIndex) = t.Value
            Next
        Next
        If pFeatureTarget IsNot Nothing Then pFeatureTarget.Store()
        IsDone = True
        If aDoneDict IsNot Nothing AndAlso Not aDoneDict.ContainsKey(OID) Then aDoneDict.Add(OID, Me)
        Return True
    End Function
End Class

Partial Public Class AHEditComputedParameters
    ''' <summary>No parameter of this tool depends on another's value.</summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
    End Sub
End Class

Partial Public Class AHStreamstatsEditParametersandRecomputeFlows
    ''' <summary>No parameter of this tool depends on another's value.</summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
    End Sub
End Class

''' <summary>The function name the tools' FullName makes (the host's geoprocessing function name).</summary>
Public Class AHGPFunctionName
    Inherits ESRI.ArcGIS.Geoprocessing.GPFunctionNameClass
End Class

Partial Public Class AHMxExtension
    ''' <summary>Routes the document's open, new and close events to OnOpenDocument, OnNewDocument and OnCloseDocument.</summary>
    Private Sub SetUpDocumentEvent(ByVal doc As ESRI.ArcGIS.ArcMapUI.IMxDocument)
        m_docEvents = CType(doc, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event)
        AddHandler m_docEvents.OpenDocument, AddressOf OnOpenDocument
        AddHandler m_docEvents.NewDocument, AddressOf OnNewDocument
        AddHandler m_docEvents.CloseDocument, AddressOf OnCloseDocument
    End Sub

    ''' <summary>Routes the focus map's change to OnFocusMapChanged.</summary>
    Private Sub SetUpActiveViewEvent(ByVal map As ESRI.ArcGIS.Carto.IMap)
        Dim viewEvents As ESRI.ArcGIS.Carto.IActiveViewEvents_Event = CType(map, ESRI.ArcGIS.Carto.IActiveViewEvents_Event)
        AddHandler viewEvents.FocusMapChanged, AddressOf OnFocusMapChanged
    End Sub
End Class

''' <summary>
''' The ApConfigGP members the tools call that the shared ApConfigGP pieces (compiled from 024's
''' folder) lack: the shorter forms, whose direction is input and whose parameter is required
''' unless given, and the Arc Hydro document helpers.
''' </summary>
Partial Public Class ApConfigGP

    ''' <summary>The field types ReturnNumericFieldDomain admits (its default numeric fields).</summary>
    Public Enum enumApFieldType
        ApFieldTypeEitherDblorInteger = 0
    End Enum

    Public Shared Function GetGPParameterFromApLayer(ByVal targetLocation As String, ByVal apLayer As ApLayer, ByVal paramName As String) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Return GetGPParameterFromApLayer(targetLocation, apLayer, paramName, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
    End Function

    Public Shared Function GetGPParameterFromApLayer(ByVal targetLocation As String, ByVal apLayer As ApLayer, ByVal paramName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Return GetGPParameterFromApLayer(targetLocation, apLayer, paramName, direction, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
    End Function

    Public Shared Function GetApLayer(ByRef apProgMgr As ApProgworkMgr, ByVal configNodeName As String, ByVal mapElementName As String, ByVal tagName As String) As ApLayer
        Dim targetLocation As String = ""
        Return GetApLayer(apProgMgr, configNodeName, mapElementName, tagName, targetLocation)
    End Function

    Public Shared Function GPValueFromApLayer(ByVal targetLocation As String, ByVal apLayer As ApLayer) As ESRI.ArcGIS.Geodatabase.IGPValue
        Return GPValueFromApLayer(targetLocation, apLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
    End Function

    Public Shared Function GetGPParameterBoolean(ByVal gpDomain As ESRI.ArcGIS.Geodatabase.IGPDomain, ByVal defaultValue As Boolean, ByVal paramName As String, ByVal displayName As String) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Return GetGPParameterBoolean(gpDomain, defaultValue, paramName, displayName, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
    End Function

    Public Shared Function GetGPParameterDate(ByVal paramName As String, ByVal displayName As String) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Return GetGPParameterDate(paramName, displayName, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
    End Function

    Public Shared Function GetGPParameterDouble(ByVal defaultValue As Double, ByVal lowlimit As Double, ByVal paramName As String, ByVal displayName As String) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Return GetGPParameterDouble(defaultValue, lowlimit, paramName, displayName, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
    End Function

    Public Shared Function GetGPParameterFile(ByVal gpDomain As ESRI.ArcGIS.Geodatabase.IGPDomain, ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Return GetGPParameterFile(gpDomain, defaultValue, paramName, displayName, direction, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
    End Function

    Public Shared Function GetGPParameterFolder(ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Return GetGPParameterFolder(defaultValue, paramName, displayName, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
    End Function

    Public Shared Function GetGPParameterLinearUnit(ByVal defaultUnit As ESRI.ArcGIS.esriSystem.esriUnits, ByVal defaultValue As Double, ByVal paramName As String, ByVal displayName As String, Optional ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Return GetGPParameterLinearUnit(defaultUnit, defaultValue, paramName, displayName, direction, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
    End Function

    Public Shared Function GetGPParameterStringDomain(ByVal gpDomain As ESRI.ArcGIS.Geodatabase.IGPDomain, ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String, ByVal direction As ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Return GetGPParameterStringDomain(gpDomain, defaultValue, paramName, displayName, direction, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
    End Function

    ''' <summary>The workspace in the folder, with no feature dataset and no spatial reference of its own.</summary>
    Public Shared Function CreateTargetVectorWorkspace(ByRef apProgMgr As ApProgworkMgr, ByVal dbName As String, ByVal vectorLocation As String) As ESRI.ArcGIS.Geodatabase.IWorkspace
        Return CreateTargetVectorWorkspace(apProgMgr, dbName, vectorLocation, "", Nothing)
    End Function

    ''' <summary>
    ''' The Arc Hydro document the tools work with: the one named when it exists, else a new one
    ''' made from the configuration beside the program (ArcHydroTools.xml); with no name, that
    ''' configuration itself. Returns the document's file name.
    ''' </summary>
    Public Shared Function CheckAndCreateAHD(ByVal ahdName As String) As String
        Dim template As String = ApConfig.AppPath & "ArcHydroTools.xml"
        If String.IsNullOrEmpty(ahdName) Then Return template
        If Not System.IO.File.Exists(ahdName) Then System.IO.File.Copy(template, ahdName)
        Return ahdName
    End Function

    ''' <summary>
    ''' Sets the geoprocessing environment to the Arc Hydro document and project; False with the
    ''' reason when the document does not exist.
    ''' </summary>
    Public Shared Function UpdateArcHydroEnvironmentSettings(ByVal ahdName As String, ByVal ahProjName As String, ByRef errString As String) As Boolean
        If String.IsNullOrEmpty(ahdName) OrElse Not System.IO.File.Exists(ahdName) Then
            errString = "The Arc Hydro document " & ahdName & " does not exist."
            Return False
        End If
        Dim gp As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
        gp.SetEnvironmentValue("ahdocument", ahdName)
        gp.SetEnvironmentValue("ahprojectname", ahProjName)
        Return True
    End Function
End Class

Partial Public Class ApConfigGP
    Public Shared Function GetGPParameterField(ByVal gpDomain As ESRI.ArcGIS.Geodatabase.IGPDomain, ByVal defaultValue As String, ByVal paramName As String, ByVal displayName As String) As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
        Return GetGPParameterField(gpDomain, defaultValue, paramName, displayName, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
    End Function
End Class

Partial Public Class AHGPFunctionFactory
    ''' <summary>A tool's registration is the factory's: puts the factory into the geoprocessing function factory category.</summary>
    Public Shared Sub Register(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.GPFunctionFactories.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", GetType(AHGPFunctionFactory).GUID))
    End Sub

    ''' <summary>Takes the factory out of the category again.</summary>
    Public Shared Sub Unregister(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.GPFunctionFactories.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", GetType(AHGPFunctionFactory).GUID))
    End Sub

    ''' <summary>The name the factory gives the Assign Stream Slope tool.</summary>
    Public ReadOnly Property getFuncNameAssignStreamSlope() As String
        Get
            Return "AssignStreamSlope"
        End Get
    End Property

    ''' <summary>The function name a tool reports: the factory's name of it.</summary>
    Public Function FunctionName(ByVal sName As String) As String
        Return sName
    End Function
End Class

''' <summary>The tag names of the cross section layers of the configuration.</summary>
Public Class ApGLOBALS
    Public Class ApLayerNames
        Public Const XLine3D As String = "XLine3D"
        Public Const XLine3DSimplified As String = "XLine3DSimplified"
        Public Const XLineTBL As String = "XLineTBL"
    End Class
End Class

''' <summary>Copies of geoprocessing values (the host's values clone themselves).</summary>
Public Module GPValueCopy
    ''' <summary>A new value of the same data type holding the same text.</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Clone(ByVal value As ESRI.ArcGIS.Geodatabase.IGPValue) As Object
        If value.DataType Is Nothing Then
            Dim s As New ESRI.ArcGIS.Geoprocessing.GPString
            s.SetAsText(value.GetAsText())
            Return s
        End If
        Return value.DataType.CreateValue(value.GetAsText())
    End Function
End Module

''' <summary>
''' The terrain profile chart: the elevation of the points against their distance along the line
''' (one series, or one a DEM), saved as a JPEG image of the form's size.
''' </summary>
Public Class frmGraph
    Inherits System.Windows.Forms.Form

    Private m_series As New List(Of KeyValuePair(Of String, List(Of PointElev)))
    Private m_title, m_xTitle, m_yTitle As String

    Public Sub initChart(ByVal lPointElev As List(Of PointElev), ByVal chartTitle As String, ByVal xTitle As String, ByVal yTitle As String)
        m_series.Clear()
        m_series.Add(New KeyValuePair(Of String, List(Of PointElev))("", lPointElev))
        m_title = chartTitle : m_xTitle = xTitle : m_yTitle = yTitle
    End Sub

    ''' <summary>One series a DEM of pApLayerDEMs whose name keys a point list in hPointElev.</summary>
    Public Sub initChart2(ByVal pApLayerDEMs As ApLayers, ByVal hPointElev As Hashtable, ByVal chartTitle As String, ByVal xTitle As String, ByVal yTitle As String)
        m_series.Clear()
        For Each pApDEM As ApLayer In pApLayerDEMs.Values
            If hPointElev.ContainsKey(pApDEM.Name) Then m_series.Add(New KeyValuePair(Of String, List(Of PointElev))(pApDEM.Name, CType(hPointElev(pApDEM.Name), List(Of PointElev))))
        Next
        m_title = chartTitle : m_xTitle = xTitle : m_yTitle = yTitle
    End Sub

    Public Sub SaveJPG(ByVal sFileName As String)
        Dim w As Integer = Math.Max(200, Me.Width), h As Integer = Math.Max(150, Me.Height - 85)
        Using bmp As New System.Drawing.Bitmap(w, h), g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
            g.Clear(System.Drawing.Color.White)
            Dim f As New System.Drawing.Font("Arial", 9)
            g.DrawString(m_title, f, System.Drawing.Brushes.Black, 5, 5)
            g.DrawString(m_xTitle, f, System.Drawing.Brushes.Black, w \ 2 - 40, h - 18)
            g.DrawString(m_yTitle, f, System.Drawing.Brushes.Black, 5, 22)
            Dim all As New List(Of PointElev)
            For Each s As KeyValuePair(Of String, List(Of PointElev)) In m_series
                If s.Value IsNot Nothing Then all.AddRange(s.Value)
            Next
            If all.Count > 1 Then
                Dim sMin As Double = all.Min(Function(p) p.S), sMax As Double = all.Max(Function(p) p.S)
                Dim zMin As Double = all.Min(Function(p) p.Z), zMax As Double = all.Max(Function(p) p.Z)
                Dim left As Integer = 50, top As Integer = 40, pw As Integer = w - 70, ph As Integer = h - 80
                g.DrawRectangle(System.Drawing.Pens.Black, left, top, pw, ph)
                For Each s As KeyValuePair(Of String, List(Of PointElev)) In m_series
                    If s.Value Is Nothing OrElse s.Value.Count < 2 Then Continue For
                    Dim pts As System.Drawing.PointF() = s.Value.Select(Function(p) New System.Drawing.PointF(CSng(left + If(sMax = sMin, 0, (p.S - sMin) / (sMax - sMin)) * pw), CSng(top + ph - If(zMax = zMin, 0.5, (p.Z - zMin) / (zMax - zMin)) * ph))).ToArray()
                    g.DrawLines(System.Drawing.Pens.Blue, pts)
                Next
            End If
            ' GDI+ takes the path as it is: a path joined with backslashes gets the separators of this system first.
            bmp.Save(sFileName.Replace("\"c, IO.Path.DirectorySeparatorChar), System.Drawing.Imaging.ImageFormat.Jpeg)
        End Using
    End Sub
End Class

Partial Public Class AHWatershedDelineation
    ''' <summary>
    ''' Delineation needs the Spatial Analyst extension: without it the tool stops with the
    ''' licence message. The delineation step itself stands in none of the part's files.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim sMsg As String = ""
        ESRI.PRIREFEN.ApHydro.RasterHelper.CheckSpatialAnalystLicense(sMsg)
        If sMsg <> "" Then
            message.AddError(-1, sMsg)
            Return
        End If
        message.AddError(-1, "The watershed delineation step of " & Me.DisplayName & " is not part of this build.")
    End Sub
End Class
