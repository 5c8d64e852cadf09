' Reads per-point watershed and region attributes and creates the delineation start point, passing
' every input and result through a shared Hashtable (htParams) that callers read back.
' GetWatershedExcludeCode finds a watershed layer, either in the map or among the TARGETLAYERS
' layers in htParams, then reads a configured field from one feature. GetRegionForPoint samples a
' region raster under a point. NHDMeasure writes the point into GlobalWatershedPoint and records
' its OID. Settings come from ApConfigWork.apProgMgr, and NHDMeasure changes the config node name
' that OpenSDE reads later.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.ApHydroFeature
Imports ESRI.PRIREFEN.ApHydro.ApHydroStreamLink
Imports ESRI.PRIREFEN.ApHydro.ArcHydroTools
Imports ESRI.PRIREFEN.ApHydro.ApHydroGeneralOp
Imports ESRI.PRIREFEN.ApHydro.ApHydroGeneralOp.ApHydroGeneral
Imports ESRI.PRIREFEN.ApHydro.ApHydroUtil
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.FileGDBAPI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Location
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Collections.Generic
Imports System.Xml
Imports ESRI.PRIREFEN.ApHydro.ArcHydroTools.aTools
Imports ESRI.PRIREFEN.ApFramework.ApDataSource
Imports ESRI.ArcGIS.Analyst3D
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports System.Math
Imports ESRI.PRIREFEN.ApFramework.ApLayer
Imports ESRI.PRIREFEN.ApFramework.ApField
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports System.Linq
Imports ESRI.PRIREFEN.ApFramework.ApHydroFunctions
Imports ESRI.PRIREFEN.ApFramework.ApTableFunctions

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Returns the same htParams it was given; failures add only RETURNCODE and RETURNMSG to it.
    ''' The exclude code goes back through the ByRef iExcludeCode, which stays 0 unless a numeric
    ''' value is read from the ExcludeCode field that the configuration maps for feature mOID.
    ''' </summary>
    Public Shared Function GetWatershedExcludeCode(ByVal pMap As IMap, mOID As Long, LayerName As String, htParams As Hashtable, ByRef iExcludeCode As Integer) As Hashtable
        Dim pFeatLayer As IFeatureLayer

        Dim blnLayerFound As Boolean
        Dim pFeatClass As IFeatureClass
        Dim pFeat As IFeature
        Dim pNodeTargetLayers As XmlNode
        Dim pApLayers As ApLayers
        Dim pParamApLayers As ApLayers
        Dim pApField As ApField
        Dim StartTicks As Long = DateTime.Now.Ticks
        Dim sExcludeCode As String
        Dim iFieldIndex As Integer
        Try
            ' Reset first so that the early return at the layer-not-found branch, and any
            ' exception, leaves the caller with 0.
            iExcludeCode = 0
            With ApConfigWork.apProgMgr
                If (Not (pMap Is Nothing)) Then
                    pFeatLayer = CType(.pUtils.GetpLayerByName(pMap, LayerName, False), ESRI.ArcGIS.Carto.IFeatureLayer)
                    If pFeatLayer Is Nothing Then pFeatLayer = CType(.pUtils.GetpLayerByDatasetName(pMap, LayerName, ""), ESRI.ArcGIS.Carto.IFeatureLayer)
                    ' A layer counts as found only when it is non-null and Valid; either lookup,
                    ' by layer name or by dataset name, may supply it.
                    blnLayerFound = True
                    If pFeatLayer Is Nothing Then blnLayerFound = False
                    If blnLayerFound Then
                        If Not pFeatLayer.Valid Then blnLayerFound = False
                    End If
                End If
                ' This branch also runs when pMap is Nothing, because blnLayerFound starts as
                ' False.
                If Not blnLayerFound Then
                    blnLayerFound = True
                    pParamApLayers = CType(ApConfigBasic.HashtableGetValue(htParams, "TARGETLAYERS", Nothing, True), ApLayers)
                    If (Not (pParamApLayers Is Nothing)) Then
                        Dim pApLayer = pParamApLayers.GetApLayerByTagName("GlobalWatershed")
                        If (Not (pApLayer Is Nothing)) Then
                            pFeatLayer = CType(pApLayer.pLayer, IFeatureLayer)
                        End If
                        If pFeatLayer Is Nothing Then
                            blnLayerFound = False
                        Else
                            If Not pFeatLayer.Valid Then blnLayerFound = False
                        End If
                    Else
                        blnLayerFound = False
                    End If
                End If
                If Not blnLayerFound Then
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", ApHydroConfig.EnumReturns.LayerNotFound, False)
                    ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "GetWatershedExcludeCode: Watershed layer not found.", False)
                    ApConfig.Write2Log("GetWatershedExcludeCode: Watershed layer not found.", False, -1L, True, "", Nothing)
                    Return htParams
                End If
                pFeatClass = pFeatLayer.FeatureClass
                ' CInt narrows the Long OID, so an OID outside the Integer range raises
                ' OverflowException; the Catch then reports it as RETURNCODE -1.
                pFeat = pFeatClass.GetFeature(CInt(mOID))
                ' The field mapping always comes from the GlobalPointDelineation TargetLayers
                ' node, whichever of the two lookups supplied the layer.
                pNodeTargetLayers = .GetFunctionParamNode(ApConfig.ConfigNodeName(""), "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='TargetLayers']", "", "")
                If (ApConfigBasic.WebDebug And 1) = 1 Then
                    ApConfig.Write2Log("pXmlNodeTarget is nothing=" & (pNodeTargetLayers Is Nothing) & "(pMap is Nothing)=" & (pMap Is Nothing), True, StartTicks, True, "", Nothing)
                End If
                If pNodeTargetLayers IsNot Nothing Then
                    pApLayers = ApConfigWork.apProgMgr.GetApLayers(pNodeTargetLayers, "TagName")
                    If (ApConfigBasic.WebDebug And 1) = 1 Then
                        ApConfig.Write2Log("(pMap is Nothing)=" & (pMap Is Nothing), True, StartTicks, True, "", Nothing)
                    End If
                Else
                    ' When the node is missing, pApLayers stays Nothing and sExcludeCode stays
                    ' empty, so iExcludeCode remains 0 and only this note is added.
                    ApConfigBasic.HashtableAddValue(htParams, "TargetLayersNotDefined", "TargetLayers XML Node is not defined", False)
                End If

                sExcludeCode = ""
                If pApLayers IsNot Nothing Then
                    pApField = pApLayers.GetApLayerByTagName("GlobalWatershed").Fields.GetApFieldByTagName("ExcludeCode")
                    If pApField IsNot Nothing Then
                        ' Tries the configured field name first, then its alias; FindField returns
                        ' -1 when neither exists.
                        iFieldIndex = pFeat.Fields.FindField(pApField.Name)
                        If iFieldIndex = -1 Then iFieldIndex = pFeat.Fields.FindField(pApField.AliasName)
                        If iFieldIndex > -1 Then sExcludeCode = "" & pFeat.Value(iFieldIndex)
                    End If
                End If
                ' Non-numeric text leaves the 0 in place. For example "A1" gives 0 and "12" gives
                ' 12; CInt rounds halves to even, so "2.5" becomes 2.
                If IsNumeric(sExcludeCode) Then iExcludeCode = CInt(sExcludeCode)

            End With
        Catch ex As Exception
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", -1, False)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "ArcHydroOp: " & ex.Message, False)
            ApConfig.Write2Log("Check GetWatershedExcludeCode: " & ex.ToString, True, -1L, True, "", Nothing)
        Finally
            ' Finally also runs on the early Return, so the feature and class are released on
            ' every path.
            If pFeat IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeat)
                pFeat = Nothing
            End If
            If (pFeatClass IsNot Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatClass)
                pFeatClass = Nothing
            End If
        End Try
        Return htParams
    End Function

    ''' <summary>
    ''' Opens the raster named oApRegionLayer.Name under the configured RASTERDATAPATH and
    ''' identifies the cell under pPoint. On success it stores that cell's MapTip text in htParams
    ''' under the layer's name, so callers look it up by region name.
    ''' </summary>
    Public Shared Function GetRegionForPoint(pMap As IMap, pPoint As IPoint, oApRegionLayer As ApLayer, htParams As Hashtable) As Hashtable
        Try
            Dim pRasterDS As IRasterDataset
            Dim pWS As IRasterWorkspace2
            Dim sRasterPath As String

            Dim pRasterLayer As IRasterLayer
            Dim pRasterArray As IArray
            Dim pIRasterIdObj As IRasterIdentifyObj

            Try
                With ApConfigWork.apProgMgr
                    sRasterPath = .GetFunctionParam(ApConfig.ConfigNodeName(""), "WshParams", "RASTERDATAPATH", "", "")
                    ' Adds a trailing backslash when it is missing, e.g. "D:\grids" becomes
                    ' "D:\grids\", so the dataset name can be appended.
                    sRasterPath = IIf(Right(sRasterPath, 1) = "\", sRasterPath, sRasterPath & "\")
                    ApConfigBasic.HashtableAddValue(htParams, "RASTERDATAPATH", sRasterPath, False)
                    pWS = CType(.pUtils.OpenRasterWorkspace(sRasterPath), ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace2)
                    pRasterDS = CType(.pUtils.OpenRasterDataset(Trim(oApRegionLayer.Name), sRasterPath, pWS), ESRI.ArcGIS.Geodatabase.IRasterDataset)
                    pRasterLayer = New ESRI.ArcGIS.Carto.RasterLayer
                    pRasterLayer.CreateFromDataset(pRasterDS)
                End With
            Catch ex As Exception
                ' Any open failure is logged with the grid name and replaced by a generic
                ' ApplicationException. The outer Catch turns that into RETURNCODE -1 with the
                ' message "Problem with Region grid.".
                ApConfig.Write2Log("Problem with Region grid " & Trim(oApRegionLayer.Name) & ".", False, -1L, True, "", Nothing)
                Throw New System.ApplicationException("Problem with Region grid.")
            End Try
            ' Only the first identify result is used.
            pRasterArray = CType(pRasterLayer, IIdentify).Identify(pPoint)
            If pRasterArray IsNot Nothing Then
                pIRasterIdObj = CType(pRasterArray.Element(0), IRasterIdentifyObj)
                ' A MapTip of "NoData" means the point falls on a cell without a value; nothing is
                ' stored and the case is only logged.
                If pIRasterIdObj.MapTip.ToString <> "NoData" Then
                    ApConfigBasic.HashtableAddValue(htParams, oApRegionLayer.Name, pIRasterIdObj.MapTip, False)
                Else
                    ApConfig.Write2Log("NoData region id found under the point for region " & oApRegionLayer.Name & ".", False, -1L, True, "", Nothing)
                End If
            Else
                ApConfig.Write2Log("No region id found under the point for region " & oApRegionLayer.Name & ".", False, -1L, True, "", Nothing)
            End If
        Catch ex As Exception
            ApConfigBasic.HashtableAddValue(htParams, "RETURNCODE", -1, False)
            ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "ArcHydroOp: " & ex.Message, False)
            ApConfig.Write2Log("Check Regions: " & ex.ToString, True, -1L, True, "", Nothing)
        End Try
        Return htParams
    End Function

    ''' <summary>
    ''' Creates a feature in GlobalWatershedPoint at pPoint inside the TargetDataPath workspace,
    ''' then records its new OID under both LOID and MOID. Errors are added to htParams under an
    ''' error key instead of being thrown.
    ''' </summary>
    Function NHDMeasure(pPoint As IPoint, htParams As Hashtable) As Hashtable
        Dim StartTicks As Long = DateTime.Now.Ticks
        Dim pXmlNode As XmlNode
        Dim pSWks As IWorkspace
        Dim pSPt As IFeature
        Dim pSFC As IFeatureClass

        Try
            ' This shared setting stays in effect after the call returns, so OpenSDE afterwards
            ' reads its TargetDataPath from StreamstatsConfig.
            ApConfigWork.pApProgMgr.ConfigNodeName = "StreamstatsConfig"
            pXmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfigWork.pApProgMgr.ConfigNodeName, "ExportToExcel", "ApLayers", "", "")
            Dim ApLayersCount As Integer = 0
            If pXmlNode IsNot Nothing Then ApLayersCount = ApConfigWork.apProgMgr.GetApLayers(pXmlNode, "TagName").Count
            s = htParams("TargetDataPath")
            ' UCase makes the suffix test case-insensitive. A path ending in .mdb is opened as a
            ' file workspace; anything else is parsed as an SDE connection string of key=value
            ' pairs separated by semicolons.
            If UCase(s).EndsWith(".MDB") Then
                pSWks = ApConfigWork.apProgMgr.pUtils.OpenVectorWorkSpace(htParams("TargetDataPath"), 0)
            Else
                pSWks = ApConfig.OpenSDEWorkspace(s, ";", "=")
            End If
            pSFC = CType(pSWks, IFeatureWorkspace).OpenFeatureClass("GlobalWatershedPoint")
            pSPt = pSFC.CreateFeature
            pSPt.Shape = pPoint
            ' Store commits the new row; its OID is read only after this point.
            pSPt.Store()
            ' Overwrite is True, so repeated calls replace the previous ids instead of keeping the
            ' first ones.
            HashtableAddValue(htParams, "LOID", pSPt.OID, True)
            HashtableAddValue(htParams, "MOID", pSPt.OID, True)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(pSPt)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pSFC)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pSWks)

            ' Clearing the variables after release stops the Finally block from releasing the same
            ' COM objects a second time; Finally still releases them when an exception skipped
            ' this step.
            pSPt = Nothing
            pSFC = Nothing
            pSWks = Nothing
        Catch ex As Exception
            ' Creates a table when none was passed so the error can still be returned.
            If htParams Is Nothing Then htParams = New Hashtable
            If htParams IsNot Nothing Then
                HashtableAddValue(htParams, "ERR: ApHydroServer.ApHydroFunctions.doDelineation", ex.ToString, False)
            End If
        Finally
            If pSPt IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSPt)
                pSPt = Nothing
            End If
            If pSFC IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSFC)
                pSFC = Nothing
            End If
            If pSWks IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSWks)
                pSWks = Nothing
            End If
            ' WebDebug is a bit mask: &H8 records elapsed time in htParams and &H1 writes a log
            ' line. 10000000 is the number of DateTime ticks in one second.
            If (ApConfigBasic.WebDebug And &H8) = &H8 Then HashtableAddValue(htParams, "ds_doDelineation", ApConfigBasic.GetDSMsg(StartTicks, -1L, 10000000L, "0.00", "s"), False)
            If (ApConfigBasic.WebDebug And &H1) = &H1 Then ApConfig.Write2Log("doDelineation: ", False, StartTicks, True, "", Nothing)
        End Try
        Return htParams
    End Function
    ''' <summary>
    ''' Adds a key, or replaces its value only when bOverwrite is True; otherwise the first value
    ''' wins. Errors, such as a Nothing table or a Nothing key, are swallowed.
    ''' </summary>
    Shared Function HashtableAddValue(htParams As Hashtable, key As Object, value As Object, Optional bOverwrite As Boolean = False) As Integer
        Try
            If htParams.ContainsKey(key) Then
                If bOverwrite Then
                    htParams.Remove(key)
                    htParams.Add(key, value)
                End If
            Else
                htParams.Add(key, value)
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Opens an SDE workspace from the SDECON connection string and stores it under SDEWORKSPACE.
    ''' Hashtable.Add throws if that key already exists, and nothing here catches it.
    ''' </summary>
    Public Shared Function Test(ByVal htParams As Hashtable) As Hashtable
        Dim pSDEWks As IWorkspace
        pSDEWks = ApConfig.OpenSDEWorkspace(htParams.Item("SDECON"), ";", "=")
        htParams.Add("SDEWORKSPACE", pSDEWks)
        Return htParams
    End Function
    ''' <summary>
    ''' Open SDE workspace using connection properties stored in the GlobalPointDelineation TargetDataPath node
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function OpenSDE() As IWorkspace
        Try
            ' The setting is split on ";" and "=", so "K1=a;K2=b" becomes two entries, and each
            ' entry becomes one property in the set. It reads from the current ConfigNodeName,
            ' which NHDMeasure may have changed.
            Dim oNodeWork As System.Collections.Hashtable = ApConfigBasic.String2Hashtable(ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.pApProgMgr.ConfigNodeName, "GlobalPointDelineation", "TargetDataPath", "", ""), ";", "=")
            Dim pESRIPropertySet As ESRI.ArcGIS.esriSystem.IPropertySet = New ESRI.ArcGIS.esriSystem.PropertySet
            For Each oDictionaryEntry As System.Collections.DictionaryEntry In oNodeWork
                pESRIPropertySet.SetProperty(oDictionaryEntry.Key, oDictionaryEntry.Value)
            Next
            'open the ArcSDE workspace from the connection property set
            Dim pSWS As IWorkspaceFactory = New SdeWorkspaceFactory
            ' Assigning to the function name sets the return value. Any failure returns Nothing
            ' instead, so callers must check for it.
            OpenSDE = pSWS.Open(pESRIPropertySet, 0)
        Catch ex As Exception
            OpenSDE = Nothing
        End Try
    End Function

End Class
