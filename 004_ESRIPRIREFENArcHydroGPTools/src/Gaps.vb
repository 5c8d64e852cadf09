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
