' Checks that the unique ID extension stamps HYDROID on a feature created while the editor runs
' it, and stamps nothing on one created after the editor's Shutdown. A fresh temp folder serves as
' both the SQLite counter store and the shapefile workspace, and one edit session spans both
' creates.
Imports System.Data.Common
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt

' Once the editor shuts the extension down, new features get no more IDs from it.
' Runs alone, after the other tests of the part: the ID generator is shared.
<CollectionDefinition("ShutDownWithEditor", DisableParallelization:=True)>
Public Class ShutDownWithEditorCollection
End Class

<Collection("ShutDownWithEditor")>
Public Class ShutDownWithEditorTests

    <Fact>
    Public Sub UniqueIDMgr_ShutDownWithTheEditor_StampsNoMoreIDs()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "shutdown_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        ' DataDirectory points at the temp folder, so a connection string using |DataDirectory|
        ' finds the ApUniqueID.db created below.
        AppDomain.CurrentDomain.SetData("DataDirectory", dir)
        Using c As DbConnection = DbProviderFactories.GetFactory("System.Data.SQLite").CreateConnection()
            c.ConnectionString = "Data Source=" & IO.Path.Combine(dir, "ApUniqueID.db")
            c.Open()
            Using cmd As DbCommand = c.CreateCommand()
                ' The row seeds the HYDROID counter at 7; the test only checks whether an ID is
                ' set, not its value.
                cmd.CommandText = "CREATE TABLE ApUniqueID (IDNAME TEXT, LASTID INTEGER); INSERT INTO ApUniqueID VALUES ('HYDROID', 7)"
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass With {.GeometryType_2 = esriGeometryType.esriGeometryPoint}
        flds.AddField(New FieldClass With {.Name_2 = "Shape", .Type_2 = esriFieldType.esriFieldTypeGeometry, .GeometryDef_2 = gd})
        flds.AddField(New FieldClass With {.Name_2 = "HYDROID", .Type_2 = esriFieldType.esriFieldTypeInteger})
        Dim fc As IFeatureClass = ws.CreateFeatureClass("Points", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")

        UniqueIDMgr.RegisterFunction(GetType(UniqueIDMgr))
        Dim editor As New Editor
        editor.Startup(Nothing)
        editor.StartEditing(CType(ws, IWorkspace))
        Dim p1 As IFeature = editor.CreateFeature(fc, New PointClass With {.X = 1, .Y = 2})
        Assert.False(IsDBNull(p1.Value(fc.FindField("HYDROID"))))
        ' Shutdown comes between the two creates while the edit session stays open;
        ' StopEditing(True) then saves p2, and reading it back from the class shows its HYDROID as
        ' null.
        editor.Shutdown()
        Dim p2 As IFeature = editor.CreateFeature(fc, New PointClass With {.X = 3, .Y = 4})
        editor.StopEditing(True)
        Assert.True(IsDBNull(fc.GetFeature(p2.OID).Value(fc.FindField("HYDROID"))))
    End Sub

End Class
