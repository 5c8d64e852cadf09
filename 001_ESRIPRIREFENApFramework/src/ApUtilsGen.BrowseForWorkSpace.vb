Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.PRIREFEN.ApFramework
' ApUtilsGen.BrowseForWorkSpace, which frmBrowseLocation calls and no file defines.
Partial Public Class ApUtilsGen

    ''' <summary>
    ''' Lets the user pick a workspace folder (a folder of shapefiles or grids, or a .gdb), starting
    ''' at sInDirectory, and opens it as a raster workspace (bRaster) or a vector workspace. sPath
    ''' gets the chosen path ("" when cancelled); the opened workspace is returned (Nothing when
    ''' cancelled or when it does not open).
    ''' </summary>
    Public Function BrowseForWorkSpace(ByVal hWnd As Integer, ByVal sInDirectory As String, ByRef sPath As String,
                                       ByVal bRaster As Boolean, ByVal sTitle As String) As IWorkspace
        sPath = ""
        Using oDialog As New System.Windows.Forms.FolderBrowserDialog
            oDialog.Description = IIf(sTitle = "", IIf(bRaster, "Raster location", "Vector location"), sTitle)
            If sInDirectory <> "" AndAlso System.IO.Directory.Exists(sInDirectory) Then oDialog.SelectedPath = sInDirectory
            If oDialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return Nothing
            sPath = oDialog.SelectedPath
        End Using
        Try
            If bRaster Then
                Return TryCast(Me.OpenRasterWorkspace(sPath), IWorkspace)
            Else
                Return Me.OpenVectorWorkSpace(sPath, hWnd)
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log("BrowseForWorkSpace: " & ex.Message, False)
            Return Nothing
        End Try
    End Function

End Class
End Namespace
