' Computes geographic latitude and longitude for a watershed pour point and stores them in a
' parameter Hashtable. ComputeLatLon finds the point layer in the map, reads the feature whose
' object ID is in PNTOID, and passes a copy of its shape to ComputeLatLonFromPoint. That method
' projects the point into each datum listed in the LATLONGTYPE table and writes the results back.
' Both methods report failures through the log and, where set, RETURNCODE and RETURNMSG, and
' return the same table they were given.
Imports System.Math
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.ApHydroConfig
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Partial Public Class GDBHelper


#Region "'ComputeLatLon'"


  Public Shared Function ComputeLatLon(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByRef htparams As Hashtable) As Hashtable
    Dim pFeatLayerpoint As IFeatureLayer = Nothing
    Dim pPointFC As IFeatureClass = Nothing
    Dim pPntFeat As IFeature = Nothing
    Try
      ' PNTOID is read as a string and implicitly converted to the Integer object ID used by
      ' GetFeature below.
      Dim pntOID As Integer = ApConfigBasic.HashtableGetString(htparams, "PNTOID", "")

      'make sure ot get the pour Point for the watershed leaf layer
      Dim PNTSLayerName As String = ApConfigBasic.HashtableGetString(htparams, "GlobalWatershedPoint", "")
      If PNTSLayerName = "" Then
        PNTSLayerName = "GlobalWatershedPoint"
      End If
      With ApConfigWork.apProgMgr
        ' The search by layer name comes first; the dataset-name search is only a fallback.
        pFeatLayerpoint = .pUtils.GetpLayerByName(pMap, PNTSLayerName, False)
        If pFeatLayerpoint Is Nothing Then
          pFeatLayerpoint = .pUtils.GetpLayerByDatasetName(pMap, PNTSLayerName, "")
        End If
      End With

      Dim pntOK As Boolean = True
      If pFeatLayerpoint Is Nothing Then
        pntOK = False
      Else
        If Not pFeatLayerpoint.Valid Then
          pntOK = False
        End If
      End If
      If Not pntOK Then
        ' A missing or invalid layer is reported through RETURNCODE and RETURNMSG, and htparams is
        ' returned without LAT or LON.
        ApConfigBasic.HashtableAddValue(htparams, "RETURNCODE", EnumReturns.LayerNotFound, False)
        ApConfigBasic.HashtableAddValue(htparams, "RETURNMSG", "WatershedPoint layer not found.", False)
        Call ApConfig.Write2Log("ComputeLatLon: Watershed Point layer not found.", False, -1, True, "", Nothing)
        ' Finally still runs on this path too.
        Exit Try
      End If

      pPointFC = pFeatLayerpoint.FeatureClass
      pPntFeat = pPointFC.GetFeature(pntOID)
      ' ShapeCopy gives the projection step its own geometry, so the stored feature's shape is not
      ' changed.
      Dim pPoint As IPoint = pPntFeat.ShapeCopy

      htparams = ComputeLatLonFromPoint(pPoint, htparams)


    Catch ex As Exception
      Call ApConfig.Write2Log(ex.ToString & " in ComputeLatLon", False, -1, True, "", Nothing)

    Finally
      ' Only the feature is released as a COM object; the class and layer references are just
      ' cleared.
      If pPntFeat IsNot Nothing Then ReleaseComObject(pPntFeat) : pPntFeat = Nothing
      If pPointFC IsNot Nothing Then pPointFC = Nothing
      If pFeatLayerpoint IsNot Nothing Then pFeatLayerpoint = Nothing

    End Try
    Return htparams
  End Function
  Public Shared Function ComputeLatLonFromPoint(ByVal pPoint As Esri.ArcGIS.Geometry.IPoint, ByRef htparams As Hashtable) As Hashtable
    Try


      GeometryHelper.getDatum(pPoint.SpatialReference)


      ' GeoTransformationArea is passed through to projectPT to select the datum transformation.
      Dim s As String = ApConfigBasic.HashtableGetValue(htparams, "GeoTransformationArea", Nothing, True)
      Dim ht As Hashtable = ApConfigBasic.HashtableGetValue(htparams, "LATLONGTYPE", Nothing, True)

      Dim needinit As Boolean = True

      If ht Is Nothing Then
        ht = New Hashtable
      Else
        If ht.Count > 0 Then needinit = False
      End If
      ' A missing or empty LATLONGTYPE table defaults to the NAD27 and NAD83 outputs.
      If needinit Then
        ApConfigBasic.HashtableAddValue(ht, "NAD27", "", False)
        ApConfigBasic.HashtableAddValue(ht, "NAD83", "", False)
      End If
      ' The keys are copied into ht2 because the loop writes values into ht, and changing a
      ' Hashtable while enumerating its Keys throws.
      Dim ht2 As New Hashtable
      For Each k As String In ht.Keys
        ApConfigBasic.HashtableAddValue(ht2, k, k, False)
      Next
      For Each k As String In ht2.Keys
        ' pp refers to the same object as pPoint, not a copy.
        Dim pp As IPoint = pPoint
        Dim iserror As Boolean = False
        Dim sr As ISpatialReference2


        Select Case Trim(UCase(k))
          Case "NAD83"
            sr = New SpatialReferenceEnvironment().CreateGeographicCoordinateSystem(4269)
          Case "NAD27"
            sr = New SpatialReferenceEnvironment().CreateGeographicCoordinateSystem(4267)
          Case "OLD HAWAIIAN DATUM"
            sr = New SpatialReferenceEnvironment().CreateGeographicCoordinateSystem(4135)
          Case Else
            ' An unrecognised datum name is logged and skipped, and its entry in ht keeps its old
            ' value.
            Call ApConfig.Write2Log("ComputeLatLonFromPoint: Unknown output geographic datum spatial reference: " & k & ".", False, -1, True, "", Nothing)
            iserror = True
        End Select

        If Not iserror Then
          GeometryHelper.projectPT(pp, sr, sr, s)
          ' Each value is stored as "Y|X", so a latitude of 45.5 and a longitude of -122.6 become
          ' "45.5|-122.6".
          ApConfigBasic.HashtableAddValue(ht, k, pp.Y & "|" & pp.X, True)
        End If

        ' Only the NAD83 result is also copied to the top-level LAT and LON keys.
        If Trim(UCase(k)) = "NAD83" Then
          ApConfigBasic.HashtableAddValue(htparams, "LAT", pp.Y, True)
          ApConfigBasic.HashtableAddValue(htparams, "LON", pp.X, True)
        End If

      Next
      ApConfigBasic.HashtableAddValue(htparams, "LATLONGTYPE", ht, True)

    Catch ex As Exception
      Call ApConfig.Write2Log(ex.ToString & " in ComputeLatLonFromPoint", False, -1, True, "", Nothing)
    End Try
    Return htparams
  End Function

#End Region


End Class
