' Checks that the unique ID extension, registered and then started by the editor, numbers new
' features from a SQLite counter table. Exec runs one statement per connection to seed LASTID at
' 41, and NewPointClass makes a point shapefile with an integer HYDROID field. Two points are
' created in one edit session and saved, and they must read back as 42 and 43.
Imports System.Data.Common
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt

Public Class UniqueIDMgrTests
    ''' <summary>
    ''' Each call opens, runs and closes its own connection, so one statement has finished before
    ''' the next one starts.
    ''' </summary>
    Private Shared Sub Exec(conn As String, sql As String)
        Using c As DbConnection = DbProviderFactories.GetFactory("System.Data.SQLite").CreateConnection()
            c.ConnectionString = conn
            c.Open()
            Using cmd As DbCommand = c.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' A shapefile of points with a HYDROID field.
    Private Shared Function NewPointClass(dir As String) As IFeatureClass
        Dim ws As IFeatureWorkspace = CType(New ShapefileWorkspaceFactoryClass().OpenFromFile(dir, 0), IFeatureWorkspace)
        Dim flds As IFieldsEdit = New FieldsClass
        Dim gd As IGeometryDefEdit = New GeometryDefClass
        gd.GeometryType_2 = esriGeometryType.esriGeometryPoint
        Dim shp As IFieldEdit = New FieldClass
        shp.Name_2 = "Shape" : shp.Type_2 = esriFieldType.esriFieldTypeGeometry : shp.GeometryDef_2 = CType(gd, IGeometryDef)
        flds.AddField(shp)
        Dim id As IFieldEdit = New FieldClass
        id.Name_2 = "HYDROID" : id.Type_2 = esriFieldType.esriFieldTypeInteger
        flds.AddField(id)
        Return ws.CreateFeatureClass("Points", flds, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
    End Function

    <Fact>
    Public Sub UniqueIDMgr_StartedWithTheEditor_StampsTheNextIDOnANewFeature()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "uid022_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        ' App.config: ESRI.PRIREFEN.DBCONN = Data Source=|DataDirectory|/ApUniqueID.db, UIDS = HYDROID,HYDROID.
        AppDomain.CurrentDomain.SetData("DataDirectory", dir)
        ' This is the file the configured |DataDirectory| connection resolves to once
        ' DataDirectory is set above.
        Dim conn As String = "Data Source=" & IO.Path.Combine(dir, "ApUniqueID.db")
        Exec(conn, "CREATE TABLE ApUniqueID (IDNAME TEXT, LASTID INTEGER)")
        Exec(conn, "INSERT INTO ApUniqueID (IDNAME, LASTID) VALUES ('HYDROID', 41)")

        ' As the host does: the part's own registration, then the editor starts its registered extensions.
        UniqueIDMgr.RegisterFunction(GetType(UniqueIDMgr))
        Dim editor As New Editor
        editor.Startup(Nothing)
        ' RegisterFunction must run before Startup for the editor to pick up the extension, and
        ' this check confirms that it did.
        Assert.Contains(editor.Extensions, Function(x) TypeOf x Is UniqueIDMgr)

        Dim fc As IFeatureClass = NewPointClass(dir)
        editor.StartEditing(CType(fc, IDataset).Workspace)
        Dim p1 As IFeature = editor.CreateFeature(fc, New PointClass With {.X = 1, .Y = 2})
        Dim p2 As IFeature = editor.CreateFeature(fc, New PointClass With {.X = 3, .Y = 4})
        editor.StopEditing(True)

        Dim idx As Integer = fc.FindField("HYDROID")
        ' The counter starts at 41, and each new feature takes the next value, so p1 gets 42 and
        ' p2 gets 43; reading them back from the class after StopEditing(True) shows the values
        ' were saved.
        Assert.Equal(42, CInt(fc.GetFeature(p1.OID).Value(idx)))
        Assert.Equal(43, CInt(fc.GetFeature(p2.OID).Value(idx)))
    End Sub
End Class
