' Members and classes the tools call that stand in none of this part's files: written from their callers.

''' <summary>
''' A feature of the accumulation (ApConfigGPSS.AccumulateAttributes): its own parameter values
''' (dApParams), the features upstream of it and the flow splits it takes part in.
''' </summary>
Public Class ApParamFeature

    ''' <summary>The accumulation operations a parameter column names (ApParamT.OPType).</summary>
    Public Enum ApParamOP
        SUM
        MEAN
    End Enum

    ''' <summary>One operation of a source field: its type and the target field it writes.</summary>
    Public Class ApParamT
        Public Name As String
        Public OPType As ApParamOP
    End Class

    ''' <summary>A source field with its operations and the optional weight field.</summary>
    Public Class ApParam
        Public Name As String
        Public WeightField As String = ""
        Public lApParamT As New List(Of ApParamT)
    End Class

    ''' <summary>The parameters by source field name.</summary>
    Public Class ApParams
        Inherits Dictionary(Of String, ApParam)
    End Class

    ''' <summary>A flow split: the feature, the number of links it splits into plus one, its sources.</summary>
    Public Class SplitP
        Public HYDROID As Integer
        Public Count As Integer
        Public HYDROIDLIST As Object
        Public InheritanceDict As Object
    End Class

    Public dApParams As ApParams
    Public SplitIDs As New List(Of SplitP)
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
