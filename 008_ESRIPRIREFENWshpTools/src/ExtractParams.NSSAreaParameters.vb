' Maps basin area keys to region names in a state's NSS data, and fetches the parameter list for
' one selected region. Both functions take the state from the project database's States by trimmed
' ID and walk its Regions. GetNSSRegionNames resolves keys by region name or numeric ID. Its
' output can feed GetNSSAreaParameters, which looks regions up by name. Neither function changes
' the database.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.NetworkAnalysis
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports VB = Microsoft.VisualBasic
Imports ESRI.PRIREFEN.ApHydro


Partial Public Class ExtractParams


    ''' <summary>
    ''' Returns an empty collection when the state is not found, but Nothing when any call throws.
    ''' </summary>
    Public Shared Function GetNSSRegionNames(ByVal sStateID As String, ByVal dAreasOriginal As dCollection,
                                             ByVal pNSSProject As libStreamstatsDB.nssProject) As dCollection
        GetNSSRegionNames = New dCollection
        Dim vState As libStreamstatsDB.nssState
        Try
            With pNSSProject.DB
                vState = CType(.States.Item(Trim(sStateID)), libStreamstatsDB.nssState)
                'exract Parameters for the state

                If Not vState Is Nothing Then


                    For Each rid As String In dAreasOriginal.ReturnKeys
                        Dim bAdded As Boolean = False
                        For Each vReg As libStreamstatsDB.nssRegion In vState.Regions

                            ' A key matches by name, or by ID if it is numeric; for example "3"
                            ' matches a region whose ID is 3. IsNumeric runs first so that CDbl
                            ' only sees numeric keys.
                            If vReg.Name = rid OrElse (IsNumeric(rid) AndAlso vReg.ID = CDbl(rid)) Then
                                GetNSSRegionNames.Add(dAreasOriginal.GetValueString(rid, ""), vReg.Name)
                                bAdded = True
                            End If

                        Next
                        ' Unmatched keys are kept with the key itself, so every original area
                        ' stays in the result.
                        If bAdded = False Then
                            GetNSSRegionNames.Add(dAreasOriginal.GetValueString(rid, ""), rid)
                        End If
                    Next
                End If
            End With
        Catch ex As Exception
            GetNSSRegionNames = Nothing
        Finally
            vState = Nothing
        End Try
    End Function
    ''' <summary>
    ''' dRegions is ByRef output; it is replaced only when the state exists, otherwise the caller's
    ''' value is left as it was.
    ''' </summary>
    Public Shared Function GetNSSAreaParameters(ByVal sStateID As String, ByVal dRegionName As dCollection,
                                                ByVal pNSSProject As libStreamstatsDB.nssProject,
                                                ByRef dRegions As dCollection) As dCollection
        Try
            With pNSSProject.DB
                Dim vState As libStreamstatsDB.nssState = CType(.States.Item(Trim(sStateID)), libStreamstatsDB.nssState)
                'exract Parameters for the state

                If Not vState Is Nothing Then
                    Dim vReg As libStreamstatsDB.nssRegion
                    dRegions = New dCollection
                    For Each vReg In vState.Regions
                        ' Prefixing "" means a Nothing value counts as empty, so the region is
                        ' skipped.
                        If "" & dRegionName.GetValueString(vReg.Name, "") <> "" Then
                            dRegions.Add(vReg, vReg.ID)
                            Dim dc As New dCollection
                            Dim vP As libStreamstatsDB.nssParameter
                            For Each vP In vReg.Parameters
                                dc.Add(vP.NSSName, vP.ID)
                            Next

                            ' Returns at the first selected region, so dRegions holds just that
                            ' region; if none match, the function returns Nothing.
                            Return dc
                        End If
                    Next


                End If
            End With
        Catch ex As Exception
            Return Nothing
        End Try

    End Function



End Class
