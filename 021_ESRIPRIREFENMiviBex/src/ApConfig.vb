' Written for the build: this part's own members of the shared ApConfig class, whose other members stand in 015's
' ApConfig.vb (this part's vbproj compiles it too; this part imports only the ApFramework namespace, which has none).
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfig

    ''' <summary>A config file the framework has not loaded yet is loaded from this dll's folder first, as init does
    ''' in the other parts (ConfigNodeName calls this).</summary>
    Private Shared Sub LoadConfig(ByVal configFileName As String, ByRef sNode As String)
        Try
            If apProgMgr Is Nothing OrElse Not System.IO.File.Exists(AppPath() & configFileName) Then Return
            sNode = apProgMgr.LoadXml(AppPath() & configFileName)
            If sNode <> "" Then
                HashtableAddValue(htConfigs, configFileName, sNode, True)
                m_HelpFileName = apProgMgr.GetHelpFileName(sNode)
            End If
        Catch ex As Exception
            sNode = ""
        End Try
    End Sub

    ''' <summary>Finds the layers through the framework's layer form: 0 found, 1 cancelled, 2 nothing returned, 5 bad parameters.</summary>
    Public Shared Function FindApLayers(ByRef cApLayers As ApLayers, ByVal ConfigNodeName As String, ByRef sMsg As String, ByVal sTitle As String, ByVal sHelpFileName As String, ByVal sHelpTopic As String, Optional ByVal iVerify As Integer = 1, Optional ByVal iUseCustForm As Integer = 0, Optional ByVal nCols As Integer = 1, Optional ByVal iGap As Integer = 5, Optional ByVal iMinInputWidth As Integer = 100, Optional ByVal iMinLabelWidth As Integer = 110, Optional ByVal dChar2Width As Double = 0.8, Optional ByVal iUseDescName As Integer = 1, Optional ByVal apForm As ApForm = Nothing, Optional ByVal iVerifyWhenNull As Integer = 1) As Integer
        Try
            Dim dCol As dCollection = LayerFormParams(apForm, iUseCustForm, sTitle, sHelpFileName, sHelpTopic, iVerify, ConfigNodeName)
            dCol.Add(iVerifyWhenNull, K_VerifyWhenNull)
            Return ShowLayerForm(cApLayers, dCol, sMsg)
        Catch ex As Exception
            sMsg = "FindApLayers " & ex.Message
            Return 5
        End Try
    End Function

    ''' <summary>
    ''' "" on success, else the exception text. With nothing selected every feature counts as selected: the cursor
    ''' runs over the whole class and selectedAll becomes True.
    ''' </summary>
    Public Shared Function GetSelectionFeatureLayer(ByVal featureLayer As IFeatureLayer, ByRef featureCursor As IFeatureCursor, ByRef selCount As Long, Optional ByRef selectionSet As ISelectionSet = Nothing, Optional ByRef selectedAll As Boolean = False) As String
        Try
            Dim featureClass As IFeatureClass = featureLayer.FeatureClass
            selectionSet = CType(featureLayer, IFeatureSelection).SelectionSet
            Dim selCrs As ICursor = Nothing
            If selectionSet.Count = 0 Then
                selectionSet = featureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
                selectionSet.Search(Nothing, False, selCrs)
                selCount = CType(featureClass, ITable).RowCount(Nothing)
                selectedAll = True
            Else
                selectionSet.Search(Nothing, False, selCrs)
                selCount = selectionSet.Count
            End If
            featureCursor = selCrs
            Return ""
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function

    Public Shared Function ReAssignSelectionSet(ByVal map As IMap, ByVal featureLayer As IFeatureLayer, ByVal selectionset As ISelectionSet) As Boolean
        Try
            CType(featureLayer, IFeatureSelection).SelectionSet = selectionset
            CType(map, ISelectionEvents).SelectionChanged()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The features meeting the relation with geometry; featureCount gets their number. Nothing on failure.</summary>
    Public Shared Function SpatialQuery(ByRef featureClass As IFeatureClass, ByRef geometry As IGeometry, ByVal SpatialRelation As esriSpatialRelEnum, ByRef featureCount As Long) As IFeatureCursor
        Try
            Dim spatialFilter As ISpatialFilter = New SpatialFilter
            spatialFilter.Geometry = geometry
            spatialFilter.GeometryField = featureClass.ShapeFieldName
            spatialFilter.SpatialRel = SpatialRelation
            Dim cursor As IFeatureCursor = featureClass.Search(spatialFilter, False)
            featureCount = featureClass.FeatureCount(spatialFilter)
            Return cursor
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The factor from the dataset's xy unit to eOutUnit (map unit to meters to eOutUnit). An unset unit gives
    ''' False with a factor of 1.
    ''' </summary>
    Public Shared Function getDatasetLinearUnitConv(ByRef pDataset As IGeoDataset, ByRef eOutUnit As ApConfigBasic.OtherUnit, ByRef dMapUnit2OutUnit As Double, Optional ByRef zFactor As Double = 1, Optional ByRef sMsg As String = "", Optional ByRef sZUnitMsg As String = "") As Boolean
        Try
            zFactor = 1
            sMsg = ""
            sZUnitMsg = ""
            dMapUnit2OutUnit = -1
            If Not pDataset Is Nothing Then
                Dim pSpRef As ISpatialReference = pDataset.SpatialReference
                If TypeOf pSpRef Is IProjectedCoordinateSystem Then
                    Dim pLinUnit As ILinearUnit = CType(pSpRef, IProjectedCoordinateSystem).CoordinateUnit
                    If Not pLinUnit Is Nothing Then dMapUnit2OutUnit = pLinUnit.MetersPerUnit
                ElseIf TypeOf pSpRef Is IGeographicCoordinateSystem Then
                    Dim pAngUnit As IAngularUnit = CType(pSpRef, IGeographicCoordinateSystem).CoordinateUnit
                    If Not pAngUnit Is Nothing Then dMapUnit2OutUnit = pAngUnit.ConversionFactor
                End If
            End If
            If dMapUnit2OutUnit = -1 Then
                sMsg = "XY coordinate unit is not set "
                dMapUnit2OutUnit = 1
                Return False
            End If
            dMapUnit2OutUnit = dMapUnit2OutUnit * ApConfigBasic.Meter2OtherUnit(eOutUnit)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
