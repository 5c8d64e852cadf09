' Written for the build, for now: ApUtilsGen.CreateFeatureLayerFromApLayer, which this part (and 008, 024, 025) calls
' on 001's ApUtilsGen but which is not in the tree (reported for 001). It makes the table an ApLayer describes (its
' fields, with an object ID field) in the given workspace, or in a new in-memory one, and sets the layer's pTable.
' Once 001 carries the member, that member wins over this extension and this file goes.
Imports System.Runtime.CompilerServices
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

Module ApUtilsGenGaps
    <Extension()>
    Public Function CreateFeatureLayerFromApLayer(ByVal utils As ApUtilsGen, ByVal apLayer As ApLayer, ByVal workspace As IWorkspace,
                                                  Optional ByVal oidName As String = "OID", Optional ByVal shapeName As String = "SHAPE",
                                                  Optional ByVal spatialReference As ISpatialReference = Nothing,
                                                  Optional ByVal p1 As Object = Nothing, Optional ByVal p2 As Object = Nothing, Optional ByVal p3 As Object = Nothing,
                                                  Optional ByVal s1 As String = "", Optional ByVal i1 As Integer = 0, Optional ByVal b1 As Boolean = False) As Boolean
        If workspace Is Nothing Then
            Dim factory As IWorkspaceFactory = New InMemoryWorkspaceFactory
            workspace = CType(CType(factory.Create("", apLayer.Name, Nothing, 0), IName).Open(), IWorkspace)
        End If
        Dim fields As IFieldsEdit = New Fields
        fields.AddField(utils.CreateField(oidName, esriFieldType.esriFieldTypeOID))
        For Each f As ApField In apLayer.Fields.Values
            fields.AddField(utils.CreateField(f.Name, f.FieldType, f.AliasName, Nothing, True, f.FieldWidth))
        Next
        apLayer.pTable = CType(workspace, IFeatureWorkspace).CreateTable(apLayer.Name, fields, Nothing, Nothing, "")
        Return apLayer.pTable IsNot Nothing
    End Function
End Module
