' Fills the DCIA, PCTIMP, KSAT, SOILSTORAGE, SOILSUCTION and POROSITY fields of the Subwatershed
' feature class with per-subwatershed mean values from the matching configured grids. It maps each
' target field name to its grid, but only for grids that have a TargetLocation. For each pair it
' builds a zonal statistics table keyed on HydroID, joins it to a layer view, copies MEAN into the
' field, then removes the join and the table. The geoprocessor's output and field-name settings
' are changed for the run and restored in Finally.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ArcHydroOp
#Region "Green and Amp Parameters"
    ''' <summary>
    ''' Returns a success message, or the exception text on failure. exMessage is assigned only in
    ''' the Catch block.
    ''' </summary>
    Public Shared Function GreenAmptParameters(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pGP As GeoProcessor = Nothing
        Dim retQualifiedNames As String = Nothing
        Dim retAddOutputsToMap As Boolean
        Dim retOverwriteOutput As Boolean
        Try
            Dim pGPUtilities As IGPUtilities2
            pGPUtilities = New GPUtilitiesClass
            pGP = New GeoProcessorClass
            ' The current geoprocessor settings are saved so that Finally can put them back,
            ' whatever happens during the run.
            retAddOutputsToMap = pGP.AddOutputsToMap
            retOverwriteOutput = pGP.OverwriteOutput
            pGP.AddOutputsToMap = False
            pGP.OverwriteOutput = True
            retQualifiedNames = CStr(pGP.GetEnvironmentValue("qualifiedFieldNames"))
            ' Qualified names prefix joined fields with their table name. CalculateField below
            ' depends on this, since it targets "<layer>.<field>" and reads "<table>:MEAN".
            pGP.SetEnvironmentValue("qualifiedFieldNames", "True")
            Dim pParamVars As IVariantArray

            Dim pSw As ESRI.PRIREFEN.ApFramework.ApLayer
            pSw = apLayers.GetApLayerByTagName("Subwatershed")
            Dim pFeatLayer As IFeatureLayer = pSw.pLayer
            Dim pFeatCls As IFeatureClass = pFeatLayer.FeatureClass
            Dim pDSet As IDataset = pFeatCls
            ' The field index is refreshed against the live feature class before the HYDROID field
            ' is looked up.
            pSw.Fields.UpdateFieldsIndex(pFeatCls)
            Dim pHydroIDApField As ApField = pSw.Fields.GetApFieldByTagName("HYDROID")
            Dim tempWorkspace As String
            tempWorkspace = RasterHelper.GetTempRasterWorkspace("")
            pParamVars = New VarArrayClass
            pParamVars.Add(pFeatLayer)
            ' "<name>_view" is the layer every later tool call refers to, and it is deleted at the
            ' end.
            pParamVars.Add(pSw.Name & "_view")
            pParamVars.Add("")
            pGP.Execute("MakeFeatureLayer_management", pParamVars, trackcancel)
            Dim pTable As ITable

            'create a HashTable
            Dim pHash As New Hashtable

            Dim pDCIAApLayer As ApLayer
            pDCIAApLayer = apLayers.GetApLayerByTagName("DCIAGrid")
            Dim pDCIAApField As ApField
            If pDCIAApLayer.TargetLocation <> "" Then
                pDCIAApField = pSw.Fields.GetApFieldByTagName("DCIA")
                ' The same guard appears for each grid. A grid with an empty TargetLocation gets
                ' no entry, so its field is left unchanged.
                ApConfigBasic.HashtableAddValue(pHash, pDCIAApField.Name, pDCIAApLayer, False)
            End If

            Dim pPctImpApLayer As ApLayer
            pPctImpApLayer = apLayers.GetApLayerByTagName("PctImpGrid")
            Dim pPctImpApField As ApField
            If pPctImpApLayer.TargetLocation <> "" Then
                pPctImpApField = pSw.Fields.GetApFieldByTagName("PCTIMP")
                ApConfigBasic.HashtableAddValue(pHash, pPctImpApField.Name, pPctImpApLayer, False)
            End If

            Dim pKSatApLayer As ApLayer
            pKSatApLayer = apLayers.GetApLayerByTagName("KSatGrid")
            Dim pKSatApField As ApField
            If pKSatApLayer.TargetLocation <> "" Then
                pKSatApField = pSw.Fields.GetApFieldByTagName("KSAT")
                ApConfigBasic.HashtableAddValue(pHash, pKSatApField.Name, pKSatApLayer, False)
            End If

            Dim pSStApLayer As ApLayer
            pSStApLayer = apLayers.GetApLayerByTagName("SStGrid")
            Dim pSStApField As ApField
            If pSStApLayer.TargetLocation <> "" Then
                pSStApField = pSw.Fields.GetApFieldByTagName("SOILSTORAGE")
                ApConfigBasic.HashtableAddValue(pHash, pSStApField.Name, pSStApLayer, False)
            End If

            Dim pSSuApLayer As ApLayer
            pSSuApLayer = apLayers.GetApLayerByTagName("SSuGrid")
            Dim pSSuApField As ApField
            If pSSuApLayer.TargetLocation <> "" Then
                pSSuApField = pSw.Fields.GetApFieldByTagName("SOILSUCTION")
                ApConfigBasic.HashtableAddValue(pHash, pSSuApField.Name, pSSuApLayer, False)
            End If

            Dim pPorosityApLayer As ApLayer
            pPorosityApLayer = apLayers.GetApLayerByTagName("PorosityGrid")
            Dim pPorosityApField As ApField
            If pPorosityApLayer.TargetLocation <> "" Then
                pPorosityApField = pSw.Fields.GetApFieldByTagName("POROSITY")
                ApConfigBasic.HashtableAddValue(pHash, pPorosityApField.Name, pPorosityApLayer, False)
            End If

            ' Each entry is handled on its own with its own temporary table. Hashtable enumeration
            ' order is not defined, but it does not matter here.
            For Each key As Object In pHash.Keys
                Dim thisKey As String = CStr(key)
                Dim rasterName As String
                Dim pApLayer As ApLayer
                pApLayer = ApConfigBasic.HashtableGetValue(pHash, CStr(key), Nothing, True)
                ' GetTempFileName creates an empty file and returns a unique path. Only its base
                ' name is kept as the table name, for example "tmp3F2A". The file is deleted
                ' straight away.
                Dim tempFileName As String = IO.Path.GetTempFileName
                rasterName = IO.Path.GetFileNameWithoutExtension(tempFileName)
                IO.File.Delete(tempFileName)
                pParamVars = New VarArrayClass
                pParamVars.Add(pSw.Name & "_view")
                pParamVars.Add(pHydroIDApField.Name)
                pParamVars.Add(pApLayer.FullDataPathFC)
                ' The table path is formed by appending the name directly to tempWorkspace, with
                ' no separator added here.
                pParamVars.Add(tempWorkspace & rasterName)
                pParamVars.Add("DATA")
                ' DATA makes the statistics skip NoData cells. The output table holds one row per
                ' HydroID zone, including a MEAN column.
                pGP.Execute("ZonalStatisticsAsTable_sa", pParamVars, trackcancel)

                pParamVars = New VarArrayClass
                pParamVars.Add(pSw.Name & "_view")
                pParamVars.Add(pHydroIDApField.Name)
                pParamVars.Add(tempWorkspace & rasterName)
                pParamVars.Add(pHydroIDApField.Name)
                ' KEEP_COMMON leaves only subwatersheds that have a statistics row in the joined
                ' view. Zones with no row are therefore not written by CalculateField.
                pParamVars.Add("KEEP_COMMON")
                pGP.Execute("AddJoin_Management", pParamVars, trackcancel)

                pParamVars = New VarArrayClass
                pParamVars.Add(pSw.Name & "_view")
                pParamVars.Add(pSw.Name & "." & thisKey)
                ' This is a Python expression that reads the joined table's MEAN value for each
                ' row.
                pParamVars.Add("!" & rasterName & ":MEAN!")
                pParamVars.Add("PYTHON")
                pGP.Execute("CalculateField_management", pParamVars, trackcancel)

                pParamVars = New VarArrayClass
                pParamVars.Add(pSw.Name & "_view")
                pParamVars.Add(rasterName)
                ' The join is removed by table name so the next key starts from the unjoined view.
                ' The temporary table can also be deleted once it is no longer joined.
                pGP.Execute("RemoveJoin_Management", pParamVars, trackcancel)

                pParamVars = New VarArrayClass
                pParamVars.Add(tempWorkspace & rasterName)
                pGP.Execute("Delete_management", pParamVars, trackcancel)
            Next key

            pParamVars = New VarArrayClass
            pParamVars.Add(pSw.Name & "_view")
            ' The layer view is removed once every field has been written.
            pGP.Execute("Delete_management", pParamVars, trackcancel)

            Return "Compute Green and Ampt Parameters computed successfully!"
        Catch ex As Exception
            exMessage = ex.ToString
            Return ex.ToString
        Finally
            ' pGP can still be Nothing if constructing it threw, so settings are restored only
            ' when it exists.
            If Not pGP Is Nothing Then
                pGP.AddOutputsToMap = retAddOutputsToMap
                pGP.OverwriteOutput = retOverwriteOutput
                pGP.SetEnvironmentValue("qualifiedFieldNames", retQualifiedNames)
            End If

            ' Pending UI messages are processed and a collection with finalizers is forced after
            ' the geoprocessing calls.
            System.Windows.Forms.Application.DoEvents()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Function
#End Region
End Class
