' Maps rows of a geodatabase alternatives table to in-memory GLAlternative objects and back, and
' finds or deletes a table row by its AlternativeName. GLAlternative is the record: its row
' constructor reads six named columns, and UpdateRow writes them back to a row the caller
' supplies. GetAnalysisRow and DeleteAnalysisRow both filter on the same name clause.
' GLAlternatives keeps a list of these records and returns filtered copies by name, description or
' title.
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcCatalog
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' AnalysisType is neither read from nor written to a row by this class.
''' </summary>
Public Class GLAlternative
    Public AnalysisID As Integer
    Public AnalysisName As String
    Public AnalysisDesc As String
    Public AnalysisType As String
    Public AnalysisTitle As String
    Public SourceLayer As String
    Public TargetLayer As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Any failure is logged as Err-25 and not rethrown, so fields assigned before the failing
    ''' column keep their values and the rest stay at defaults.
    ''' </summary>
    Public Sub New(ByVal pRow As ESRI.ArcGIS.Geodatabase.IRow)
        Try

            AnalysisID = pRow.Value(pRow.Fields.FindField("AlternativeID"))
            AnalysisName = pRow.Value(pRow.Fields.FindField("AlternativeName"))
            AnalysisDesc = pRow.Value(pRow.Fields.FindField("AlternativeDesc"))
            AnalysisTitle = pRow.Value(pRow.Fields.FindField("AlternativeTitle"))
            SourceLayer = pRow.Value(pRow.Fields.FindField("SourceLayer"))
            TargetLayer = pRow.Value(pRow.Fields.FindField("TargetLayer"))


        Catch ex As Exception
            ApConfig.Write2Log("Err-25, Creating GLAlternative:" & ex.ToString, False, -1L, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the caller's row but does not store it; the caller must save it.
    ''' </summary>
    Public Sub UpdateRow(ByRef pRow As ESRI.ArcGIS.Geodatabase.IRow)
        Try

            pRow.Value(pRow.Fields.FindField("AlternativeName")) = AnalysisName
            pRow.Value(pRow.Fields.FindField("AlternativeDesc")) = AnalysisDesc
            pRow.Value(pRow.Fields.FindField("AlternativeTitle")) = AnalysisTitle
            ' The ID column is set from the row's own OID rather than from AnalysisID, so a record
            ' built with another ID is renumbered to the row's OID.
            pRow.Value(pRow.Fields.FindField("AlternativeID")) = pRow.OID
            pRow.Value(pRow.Fields.FindField("SourceLayer")) = SourceLayer
            pRow.Value(pRow.Fields.FindField("TargetLayer")) = TargetLayer
        Catch ex As Exception
            ApConfig.Write2Log("Err-25, Creating GLAlternativeRow:" & ex.ToString, False, -1L, True, "", Nothing)
        End Try


    End Sub

    ''' <summary>
    ''' Returns the first matching row, or Nothing when no row matches; on an error the empty Catch
    ''' falls through and the function also returns Nothing.
    ''' </summary>
    Public Function GetAnalysisRow(ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable) As ESRI.ArcGIS.Geodatabase.IRow
        Dim pQFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pRow As ESRI.ArcGIS.Geodatabase.IRow
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Try
            Dim pQFilterClass As New ESRI.ArcGIS.Geodatabase.QueryFilterClass
            ' Single quotes are doubled so names containing apostrophes still match, e.g. Bob's
            ' Road becomes 'Bob''s Road'.
            pQFilterClass.WhereClause = "AlternativeName='" & Replace(AnalysisName, "'", "''") & "'"
            pQFilter = pQFilterClass
            pCursor = pTable.Search(pQFilter, False)
            pRow = pCursor.NextRow
            Return pRow
        Catch ex As Exception

        Finally
            ' This runs after the Return too, so the cursor is released while the returned row
            ' stays with the caller.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row with this name, not only the first; it returns False only when the search
    ''' or delete throws.
    ''' </summary>
    Public Function DeleteAnalysisRow(ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable) As Boolean
        Dim pQFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        DeleteAnalysisRow = True
        Try
            Dim pQFilterClass As New ESRI.ArcGIS.Geodatabase.QueryFilterClass
            pQFilterClass.WhereClause = "AlternativeName='" & Replace(AnalysisName, "'", "''") & "'"
            pQFilter = pQFilterClass
            pTable.DeleteSearchedRows(pQFilter)
        Catch ex As Exception
            DeleteAnalysisRow = False
        End Try
    End Function

End Class

Public Class GLAlternatives


    Private lAnalyses As New List(Of GLAlternative)
    Public Sub New()

    End Sub

    Public ReadOnly Property Analyses As List(Of GLAlternative)
        Get
            ' Rebuilds the list if it was cleared, so callers adding through this property never
            ' get Nothing.
            If lAnalyses Is Nothing Then
                lAnalyses = New List(Of GLAlternative)
            End If
            Return lAnalyses
        End Get
    End Property

    Public Function GetAnalysisByName(ByVal sName As String) As List(Of GLAlternative)
        ' Builds a new list on each call, so changes to the result do not alter the collection; no
        ' match gives an empty list.
        Return (lAnalyses.Where(Function(a) a.AnalysisName = sName).ToList)
    End Function

    Public Function GetAnalysisByDesc(ByVal sTitle As String) As List(Of GLAlternative)
        Return (lAnalyses.Where(Function(a) a.AnalysisDesc = sTitle).ToList)
    End Function

    Public Function GetAnalysisByAnalysisTitle(ByVal sTitle As String) As List(Of GLAlternative)
        Return (lAnalyses.Where(Function(a) a.AnalysisTitle = sTitle).ToList)
    End Function

End Class
