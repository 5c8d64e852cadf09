Imports System
Imports System.Data
Imports System.IO
Imports System.Collections.ObjectModel
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesFile

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI

Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices

''' <summary>
''' holds configuration variables needed by AP Workshop Tools
''' </summary>
''' <remarks>
''' Enhance Sep 2013: add DissolveFeatures routine
''' Enhance Sep 2013: move other ApLayer routines down to ApLayer Class
''' Bug Sep 2013: GetStats routine did not catch case where feature selection exists
''' Enhance Oct 2013: modify FindApLayers to return Project instead of MapDoc path
''' Enhance Oct 2013: add IField2ApField routine
''' Enhance Oct 2013: add AddFieldAO routine
''' Modified: Feb 2014: Change MapDoc to Project
''' 16 May 2014: add FindApLayers routine
''' 26 May 2014: modify FindApLayers to allow pass in oApForm  
''' Jun 2014: add methods, GetStatsField(Array), GetMinVal
''' 15 Sep 2014: remove Inherited items to apConfigWork (updated Ap Framework KB)
''' 25 Sep 2014: Add IsAlphaNumeric string validation function
''' </remarks>
Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Creates a raster layer from the raster dataset and adds it to the map
    ''' </summary>
    ''' <param name="app">ArcMap application</param>
    ''' <param name="rasterDataset">Raster dataset to display</param>
    ''' <param name="name">Layer name</param>
    ''' <param name="visible">Layer visibility</param>
    ''' <param name="expand">Expand the layer legend</param>
    ''' <returns>IRasterLayer added, or Nothing if failed</returns>
    Public Shared Function AddRasterDatasetToMap(ByVal app As IApplication, _
                                                 ByVal rasterDataset As IRasterDataset, _
                                                 ByVal name As String, _
                                                 ByVal visible As Boolean, _
                                                 ByVal expand As Boolean) As IRasterLayer
        Dim pRasterLayer As IRasterLayer = Nothing
        Try
            Dim guid As New Guid("D02371C9-35F7-11D2-B1F2-00C04F8EDEFF")
            ' The layer is created late-bound from a CLSID; the CType fails if the object does
            ' not expose IRasterLayer, and that failure is caught below.
            pRasterLayer = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(guid)), IRasterLayer)
            pRasterLayer.CreateFromDataset(rasterDataset)
            pRasterLayer.Visible = visible
            pRasterLayer.Name = name
            ' ExpandLayer throws if the layer has no ILegendInfo or no legend group. The catch
            ' below then returns Nothing, and the layer is never added to the map.
            ExpandLayer(pRasterLayer, expand)
            pApUtilsGen.AddLayer(app, pRasterLayer)
        Catch ex As Exception
            pRasterLayer = Nothing
        End Try
        Return pRasterLayer
    End Function

    ''' <summary>
    ''' Expands or collapses the legend of the layer
    ''' </summary>
    ''' <param name="layer">ILayer object</param>
    ''' <param name="isExpand">True to expand</param>
    Public Shared Sub ExpandLayer(ByVal layer As ILayer, ByVal isExpand As Boolean)
        Dim pLegendGroup As ILegendGroup
        Dim pLegendInfo As ILegendInfo = CType(layer, ILegendInfo)
        ' Only the first legend group is toggled; its Visible flag controls whether the legend
        ' shows as expanded in the table of contents.
        pLegendGroup = pLegendInfo.LegendGroup(0)
        pLegendGroup.Visible = isExpand
    End Sub

    'Enhance Sep 2013: move other ApLayer routines down to ApLayer Class
    Public Shared Function DissolveFeatures(ByVal pLayer As IFeatureLayer, _
                                       ByVal pWS As IWorkspace, _
                                       ByVal dissolveField As String, _
                                       ByVal SummaryFields As String, _
                                       ByVal sOutputName As String) As IFeatureLayer
        'Adapted from: http://forums.arcgis.com/threads/41658-dissolve-with-ArcObjects
        Dim pOutFeatureClass As IFeatureClass
        Dim pOutFeatureLayer As IFeatureLayer = Nothing
        Dim pGeoProcessor As IBasicGeoprocessor
        Dim pInFeatureClass As IFeatureClass
        Dim pInTable As ITable
        Dim pInFeatureClassName As IFeatureClassName
        Dim pOutDataSetName As IDatasetName
        Dim pWorkspaceName As IWorkspaceName

        Try

            ''Define the in-memory name for the geoprocessor output, as well as its feature class name object
            pInTable = pLayer
            pInFeatureClass = pLayer.FeatureClass
            If Not pInTable Is Nothing Then
                Dim guid As New Guid("198846D0-CA42-11D1-AA7C-00C04FA33A15")
                pInFeatureClassName = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(guid)), IFeatureClassName)

                With pInFeatureClassName
                    .FeatureType = esriFeatureType.esriFTSimple
                    .ShapeFieldName = pInFeatureClass.ShapeFieldName
                    .ShapeType = pInFeatureClass.ShapeType
                End With

                '2) create workspace name object
                guid = New Guid("5A350011-E371-11D1-AA82-00C04FA33A15")
                pWorkspaceName = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(guid)), IWorkspaceName)

                ' Only local database, file system and remote database workspaces get a
                ' factory ProgID; for any other workspace type the ProgID is left unset.
                If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriLocalDatabaseWorkspace Then
                    pWorkspaceName.WorkspaceFactoryProgID = If(LCase(pWS.PathName).EndsWith(".gdb"), "esriDataSourcesGDB.FileGDBWorkspaceFactory", "esriCore.AccessWorkspaceFactory")
                End If
                If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriFileSystemWorkspace Then
                    pWorkspaceName.WorkspaceFactoryProgID = "esriCore.ShapefileWorkspaceFactory"
                End If
                If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                    pWorkspaceName.WorkspaceFactoryProgID = "esriCore.SdeWorkspaceFactory"
                End If
                pWorkspaceName.PathName = pWS.PathName

                ' pInFeatureClassName also serves as the IDatasetName of the output, so the
                ' name and workspace set here decide where Dissolve writes its result.
                pOutDataSetName = pInFeatureClassName
                pOutDataSetName.Name = sOutputName
                pOutDataSetName.WorkspaceName = pWorkspaceName

                guid = New Guid("4C1FD612-F3A3-11D3-9FDE-00C04F6BC78E")
                pGeoProcessor = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(guid)), IBasicGeoprocessor)
                pOutFeatureClass = pGeoProcessor.Dissolve(pInTable, False, dissolveField, SummaryFields, pOutDataSetName)
                ' A Nothing result is logged, and the method then returns Nothing.
                If pOutFeatureClass Is Nothing Then
                    ApConfigBasic.write2Log("DissolveFeatures IFeatureClass QI Failed,-3834 ")
                    Exit Try
                End If

                guid = New Guid("E663A651-8AAD-11D0-BEC7-00805F7C4268")
                pOutFeatureLayer = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(guid)), IFeatureLayer)
                pOutFeatureLayer.FeatureClass = pOutFeatureClass
                ' The output layer takes its name from the alias of the dissolved feature
                ' class, not directly from sOutputName.
                pOutFeatureLayer.Name = pOutFeatureClass.AliasName
            End If


        Catch ex As Exception
        End Try
        Return pOutFeatureLayer
    End Function

    ''' <summary>
    ''' AP preferred method to collect Ap Layers into a collection 
    ''' </summary>
    ''' <param name="cApLayers"></param>
    ''' <param name="ConfigNodeName"></param>
    ''' <param name="sMsg"></param>
    ''' <param name="sTitle"></param>
    ''' <param name="sHelpFileName"></param>
    ''' <param name="sHelpTopic"></param>
    ''' <param name="iVerify"></param>
    ''' <param name="iUseCustForm"></param>
    ''' <returns>Integer 0 = all OK, 1 = user cancelled, else error</returns>
    ''' <remarks></remarks>
    Public Shared Function FindApLayers(ByRef cApLayers As ApLayers, _
                                        ByVal ConfigNodeName As String, _
                                        ByRef sMsg As String, _
                                        ByVal sTitle As String, _
                                        ByVal sHelpFileName As String, _
                                        ByVal sHelpTopic As String, _
                                        Optional ByVal iVerify As Integer = 1, _
                                        Optional ByVal iUseCustForm As Integer = 0, _
                                        Optional ByVal nCols As Integer = 1, _
                                        Optional ByVal iGap As Integer = 5, _
                                        Optional ByVal iMinInputWidth As Integer = 100, _
                                        Optional ByVal iMinLabelWidth As Integer = 110, _
                                        Optional ByVal dChar2Width As Double = 0.8, _
                                        Optional ByVal iUseDescName As Integer = 1, _
                                        Optional ByVal oApForm As ApForm = Nothing, _
                                        Optional ByVal iVerifyWhenNull As Integer = 1 _
                                        ) As Integer
        Dim iFind As Integer = 0
        Dim dParams As dCollection
        Try
            dParams = New dCollection
            ' The custom form and the caller's iUseDescName are passed on only when both
            ' iUseCustForm > 0 and a form is supplied; otherwise the use-description-name flag
            ' is forced to 1.
            If iUseCustForm > 0 AndAlso oApForm IsNot Nothing Then
                dParams.Add(oApForm, K_UserForm)
                dParams.Add(iUseDescName, pApProgMgr.GetResString(ApKeyConstants.E_UseDesc))
            Else
                dParams.Add(1, pApProgMgr.GetResString(ApKeyConstants.E_UseDesc))
            End If
            ' check these values
            If nCols < 0 Or nCols > 4 Then nCols = 1
            If iGap < 0 Or iGap > 20 Then iGap = 5
            If iMinLabelWidth <= 0 Or iMinLabelWidth > 200 Then iMinLabelWidth = 110
            If iMinInputWidth <= 0 Or iMinInputWidth > 200 Then iMinInputWidth = 120
            If dChar2Width < 0.0 Or dChar2Width > 2.0 Then dChar2Width = 0.8
            If iVerify < 0 Then iVerify = 0
            sHelpTopic = ApConfigBasic.ConstructHelpTopic(sHelpTopic)
            ' format dParams

            dParams.Add(sTitle, pApProgMgr.GetResString(ApKeyConstants.E_Title))
            dParams.Add(sHelpFileName, pApProgMgr.GetResString(ApKeyConstants.E_HelpFileName))
            dParams.Add(sHelpTopic, pApProgMgr.GetResString(ApKeyConstants.E_HelpTopic))
            dParams.Add(iVerify, pApProgMgr.GetResString(ApKeyConstants.E_Verify))
            dParams.Add(pApProgMgr.pMap.Name, pApProgMgr.GetResString(ApKeyConstants.E_MapName))
            dParams.Add(ConfigNodeName, pApProgMgr.GetResString(ApKeyConstants.E_ConfigNodeName))
            dParams.Add(nCols, pApProgMgr.GetResString(ApKeyConstants.E_nCols))
            dParams.Add(iGap, pApProgMgr.GetResString(ApKeyConstants.E_Gap))
            dParams.Add(iMinLabelWidth, pApProgMgr.GetResString(ApKeyConstants.E_MinLabelWidth))
            dParams.Add(iMinInputWidth, pApProgMgr.GetResString(ApKeyConstants.E_MinInputWidth))
            dParams.Add(dChar2Width, pApProgMgr.GetResString(ApKeyConstants.E_Char2Pixel))
            dParams.Add(iVerifyWhenNull, K_VerifyWhenNull)
            iFind = ApConfig.FindApLayers(cApLayers, dParams, sMsg)
        Catch ex As Exception
            sMsg = "FindApLayers,-2898" & ex.Message
            ' Exceptions raised while building the parameters return 5, which is distinct from
            ' the 0, 1 and 2 results of the overload called above.
            iFind = 5
        End Try

        Return iFind
    End Function

    ''' <summary>
    ''' AP preferred method to collect Ap Layers into a collection 
    ''' </summary>
    ''' <param name="cApLayers">This routine populates this Layer Collection, with the layers requested, if found</param>
    ''' <param name="dParams">Contains routine processing flags</param>
    ''' <param name="sMsg">Error message returned</param>
    ''' <returns>Return integer 0 = ALL OK, 
    ''' 1 = user cancelled,
    ''' 2 = error trapped </returns>
    ''' <remarks>
    ''' Dim iFind As Integer = ApConfigWork.pApProgMgr.GetApLayersByCollection(cApLayers, dParams)
    ''' </remarks>
    Public Shared Function FindApLayers(ByRef cApLayers As ApLayers, _
                                        ByVal dParams As dCollection, _
                                        ByRef sMsg As String _
                                        ) As Integer
        Dim pApError As ApError
        Dim dRes As dCollection

        Try
            dRes = ApConfigWork.pApProgMgr.GetApLayersByCollection(cApLayers, dParams)
            ' The result collection holds the layer collection under key "0" and an ApError
            ' under key "1"; cApLayers is replaced by whatever the key "0" entry holds.
            cApLayers = dRes.GetValue(CStr(0))
            If cApLayers Is Nothing Then
                pApError = dRes.GetValue(CStr(1))
                If pApError IsNot Nothing Then
                    ' An error whose message is "20000" maps to return value 1, which the
                    ' summary lists as user cancelled; any other error is rethrown and its
                    ' message lands in sMsg.
                    If pApError.Message = "20000" Then Return 1 Else Throw pApError
                Else
                    Return 2
                End If
            End If

        Catch ex As Exception
            sMsg = ex.Message
            Return 2
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Performs GetStats and captures the exceptions
    ''' </summary>
    ''' <param name="pTable"></param>
    ''' <param name="FieldName"></param>
    ''' <param name="dMax"></param>
    ''' <param name="dMin"></param>
    ''' <param name="dMean"></param>
    ''' <param name="dSum"></param>
    ''' <returns>Long = lCount of features in statistics result. ReportFieldStatisticsValues</returns>
    ''' <remarks>
    ''' Dim lCount As Long = ApConfig.GetStats(pTable, "APPO200", dMax, dMin, dMean, dSum)
    ''' If lCount > 0 then ...
    ''' </remarks>
    Public Shared Function GetStats(ByVal pTable As ITable, _
                                    ByVal FieldName As String, _
                                    ByRef dMax As Double, _
                                    ByRef dMin As Double, _
                                    ByRef dMean As Double, _
                                    ByRef dSum As Double) As Long
        Dim lTicks As Long = DateTime.Now.Ticks
        Dim pFeatureCursor As ICursor = Nothing
        Dim pDataStats As IDataStatistics = Nothing
        Dim lCount As Long = 0
        Dim pStatisticsResults As IStatisticsResults = Nothing

        Try
            ' The statistics cover every row of pTable, because the search uses no query
            ' filter.
            pFeatureCursor = pTable.Search(Nothing, False)
            Dim guid As New Guid("BF64319C-9062-11D2-AE71-080009EC732A") ' Enhance Jun 2014
            pDataStats = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(guid)), IDataStatistics)
            pDataStats.Field = FieldName
            pDataStats.Cursor = pFeatureCursor
            pStatisticsResults = pDataStats.Statistics
            dMax = pStatisticsResults.Maximum
            dMin = pStatisticsResults.Minimum
            ' The count is the return value, and a caller should treat the out values as
            ' meaningful only when it is greater than 0; it stays 0 when an exception is
            ' caught.
            lCount = pStatisticsResults.Count
            dSum = pStatisticsResults.Sum
            dMean = pStatisticsResults.Mean
            Exit Try
        Catch ex As Exception
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then ApConfigBasic.write2Log("GetStats,-3152" & ex.ToString, False, lTicks)
        Finally
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then ApConfigBasic.write2Log("GetStats", False, lTicks)
            If Not pDataStats Is Nothing Then
                Marshal.ReleaseComObject(pDataStats)
                pDataStats = Nothing
            End If
            If Not pStatisticsResults Is Nothing Then
                Marshal.ReleaseComObject(pStatisticsResults)
                pStatisticsResults = Nothing
            End If

            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try
        Return lCount

    End Function

    Public Shared Function GetMinLengthFC(ByVal pFC As IFeatureClass) As Double
        Dim dMin As Double, dval As Double
        Dim bFound As Boolean = False
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pF As IFeature = Nothing
        Try
            pFeatureCursor = pFC.Search(Nothing, False)
            pF = pFeatureCursor.NextFeature
            Do While Not pF Is Nothing
                ' A feature whose shape cannot be read as an IPolyline is skipped, and the
                ' scan continues with the next feature.
                Try
                    Dim pPolyline As IPolyline = pF.Shape
                    dval = pPolyline.Length
                    ' bFound makes the first polyline's length the starting minimum, so no
                    ' sentinel value is needed. If there are no features, or none with a
                    ' readable polyline, the result is 0.
                    If Not bFound OrElse dval < dMin Then
                        dMin = dval
                        bFound = True
                    End If
                Catch ex As Exception
                End Try
                pF = pFeatureCursor.NextFeature
            Loop
            Exit Try
        Catch ex As Exception
            ApConfigBasic.write2Log("GetMinLengthFC,-3087 " & ex.Message, False)
        Finally
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try
        Return dMin

    End Function

    Public Shared Function GetMinValue(ByVal pTable As ITable, _
                                       ByVal FieldName As String) As Double
        Try
            Dim dMax As Double, dMin As Double, dMean As Double, dSum As Double
            Dim nCnt As Long = GetStats(pTable, FieldName, dMax, dMin, dMean, dSum)
            ' Double.MinValue is the "no value" result when no rows were counted, and also
            ' when an error is caught, so callers must test for it before using the minimum.
            If nCnt <= 0 Then dMin = System.Double.MinValue
            Return dMin
        Catch ex As Exception
            Return System.Double.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Determines "dFolderName" and returns "sDirPath\dFolderName" . if sDirPath does not exist
    ''' then it is created.  Then, dFolderName is determined by the format "sDirHeader" (i.e. sDirHeader = ApProg) 
    ''' and the value from 0 to iMaxIndex (i.e. sDirHeader00 to sDirHeader10000).  The first sDirHeader## sub dir 
    ''' that does not exist will be used.
    ''' Sep 2014: Fix breaks, upper and lower case.
    ''' </summary>
    ''' <param name="sDirPath">String, represents the parent dir to contain the new directory or use an existing directory</param>
    ''' <param name="sDirHeader">String, represents the sub dir name header which will have a numeric index suffix appended</param>
    ''' <param name="sFullPath"></param>
    ''' <param name="sDirSuffix"></param>
    ''' <param name="bCreate"></param>
    ''' <param name="iMaxIndex"></param>
    ''' <returns>
    ''' Directory name of the newly created directory without full path (i.e. "sDirHeader00") or "" if failed. 
    ''' The full path to this newly created directory (i.e. "sDirPath\sDirHeader00") or "" if failed.
    ''' </returns>
    ''' <remarks>
    ''' Change sDirPath = GetUniqueDirName("C:/temp", "ApProg", sPath, "DEVELOPMENT")
    ''' sDirPath = GetUniqueDirName(QUERY_INT_DIR, "QA" , sQA_Directory, "" )
    ''' </remarks>
    Public Shared Function GetUniqueDirName(ByVal sDirPath As String, _
                                            ByVal sDirHeader As String, _
                                            ByRef sFullPath As String, _
                                            Optional ByVal sDirSuffix As String = "", _
                                            Optional ByVal bCreate As Boolean = False, _
                                            Optional ByVal iMaxIndex As Integer = 10000 _
                                            ) As String
        Dim i As Integer = 0, sFolderName As String = ""
        '### create directory
        If iMaxIndex <= 10 Then iMaxIndex = 10000
        Dim dInfoDir As DirectoryInfo = New DirectoryInfo(sDirPath)
        Try
            ' The parent folder is created first, so the candidate paths below always sit
            ' under an existing directory.
            If Not dInfoDir.Exists Then dInfoDir.Create() 'check that root path exists
            ' A trailing backslash is added so that the folder name can be appended directly.
            sDirPath = IIf(sDirPath.EndsWith("\"), sDirPath, sDirPath & "\")
            sFolderName = sDirHeader
            If sDirSuffix <> "" Then sFolderName = sDirHeader & sDirSuffix
            dInfoDir = New DirectoryInfo(sDirPath & sFolderName)

            Do
                '### try to find a unique directory from sQA00 to sQA000001
                If (Not dInfoDir.Exists) OrElse i > iMaxIndex Then
                    sFullPath = dInfoDir.FullName
                    ' The folder is only created on disk when bCreate is True; otherwise
                    ' sFullPath is just a name that was free at the time of the check.
                    If bCreate Then dInfoDir.Create()
                    Exit Do
                End If
                i += 1

                If sDirSuffix <> "" Then
                    sFolderName = sDirHeader & i & sDirSuffix
                Else
                    sFolderName = sDirHeader & i
                End If
                dInfoDir = New DirectoryInfo(sDirPath & sFolderName)
            Loop

        Catch ex As Exception
            ' On any exception the folder name comes back as "", while sFullPath keeps
            ' whatever it held before the failure.
            sFolderName = ""
        Finally
            dInfoDir = Nothing
        End Try

        Return sFolderName
    End Function

    ''' <summary>
    ''' Returns Path to 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' File.ReadAllText(File.AppPath() & "\WatershedTools.xml")
    ''' </remarks>
    Public Shared Function AppPath() As String
        Try
            Return getExePath
        Catch ex As Exception
            ' Any exception while resolving the executable path yields "", so callers building
            ' file paths from the result must handle an empty value.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Extract a ApField object from a IField object
    ''' </summary>
    ''' <param name="pField">ESRI IField object</param>
    ''' <returns>ApField object</returns>
    ''' <remarks>
    ''' the pField type (i.e.esriFieldTypeString) depends on the source ITable
    ''' If you want a dBASE field type then add the ITable to a new Shapefile. 
    ''' This will change it to esriFieldTypeDouble, esriFieldTypeInteger, 
    ''' esriFieldTypeString, esriFieldTypeSmallInteger
    ''' </remarks>
    Public Shared Function IField2ApField(ByVal pField As IField) As ApField
        Dim oApField As New ESRI.PRIREFEN.ApFramework.ApField
        oApField.Name = pField.Name
        oApField.AliasName = pField.AliasName
        oApField.FieldType = pField.Type
        oApField.FieldWidth = pField.Length
        ' The field's Scale is carried into Decimals.
        oApField.Decimals = pField.Scale
        ' DomainName is filled only when the field has a domain, and it is left unset
        ' otherwise.
        If pField.Domain IsNot Nothing Then oApField.DomainName = pField.Domain.Name
        Return oApField
    End Function

    Public Shared Function StringReplaceLast(ByVal OrgString As String, _
                                              ByVal orgtext As String, _
                                              ByVal newtext As String, _
                                              Optional ByVal bToEnd As Boolean = True) As String
        Dim StringIndex As Integer, sOutString As String = OrgString
        Try
            StringIndex = OrgString.LastIndexOf(orgtext)
            If StringIndex >= 0 Then
                If bToEnd Then
                    ' With bToEnd True, everything from the last match onward is replaced. For
                    ' example "a.b.c" with "." and "_" gives "a.b_".
                    sOutString = OrgString.Substring(0, StringIndex) + newtext
                Else
                    Dim nzLast As Integer = OrgString.Length
                    ' With bToEnd False, only the last match is replaced and the text after it
                    ' is kept, so "a.b.c" gives "a.b_c". When orgtext does not occur,
                    ' OrgString is returned unchanged.
                    If StringIndex + orgtext.Length < nzLast Then
                        Dim sRest As String = OrgString.Substring(StringIndex + orgtext.Length)
                        sOutString = OrgString.Substring(0, StringIndex) + newtext + sRest
                    Else
                        sOutString = OrgString.Substring(0, StringIndex) + newtext
                    End If

                End If
            End If
        Catch ex As Exception
        End Try
        Return sOutString

    End Function

    ''' <summary>
    ''' Looks through all layers in map (including those nested in group layers). 
    ''' If the FeatureClass Alias Name matches, the function returns the (first) 
    ''' matching FeatureLayer.  If none match then function returns Nothing
    ''' </summary>
    ''' <param name="pMap">IMap object</param>
    ''' <param name="sFeatureClassAliasName">String, alias name of desired feature class layer</param>
    ''' <returns>IFeatureLayer, matched layer or Nothing</returns>
    Public Shared Function ReturnLayerByFeatureClassAliasName(ByVal pMap As IMap, _
                                                              ByVal sFeatureClassAliasName As String) As IFeatureLayer

        Try
            ' Each top-level group layer is searched one level deep, so a layer inside a group
            ' that is itself nested in a group is not examined.
            For lMapLayerCnt As Integer = 0 To pMap.LayerCount - 1
                Dim pCompLayer As ICompositeLayer
                If TypeOf pMap.Layer(lMapLayerCnt) Is IGroupLayer Then
                    Dim pGroupLayer As IGroupLayer
                    pGroupLayer = DirectCast(pMap.Layer(lMapLayerCnt), IGroupLayer)
                    pCompLayer = pGroupLayer
                    For lGetGroupLayerCnt As Integer = 0 To pCompLayer.Count - 1
                        Dim pFeatLayer As IFeatureLayer
                        If TypeOf pCompLayer.Layer(lGetGroupLayerCnt) Is IFeatureLayer Then
                            pFeatLayer = DirectCast(pCompLayer.Layer(lGetGroupLayerCnt), IFeatureLayer)
                            Dim pFClass As IFeatureClass
                            pFClass = pFeatLayer.FeatureClass
                            ' UCase on both sides makes the alias comparison case-insensitive,
                            ' and the first match found is returned.
                            If pFClass IsNot Nothing AndAlso UCase(pFClass.AliasName) = UCase(sFeatureClassAliasName) Then
                                Return pFeatLayer
                            End If
                        End If
                    Next
                End If

                If TypeOf pMap.Layer(lMapLayerCnt) Is IFeatureLayer Then
                    Dim pFeatLayer As IFeatureLayer
                    pFeatLayer = DirectCast(pMap.Layer(lMapLayerCnt), IFeatureLayer)
                    ' A layer without a feature class, such as one with a broken data source,
                    ' is skipped rather than dereferenced.
                    If pFeatLayer.FeatureClass Is Nothing Then GoTo tonext
                    Dim pFClass As IFeatureClass
                    pFClass = pFeatLayer.FeatureClass
                    If UCase(pFClass.AliasName) = UCase(sFeatureClassAliasName) Then
                        Return pFeatLayer
                    End If
                End If
tonext:
            Next
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Adds an ApField to the supplied ITable object pTable (if ApField does not exist currently)
    ''' If the pApField has a non-null value for DomainName, then the Domain will be fetched from
    ''' the configNodeName and placed onto the field.
    ''' </summary>
    ''' <param name="pTable">ESRI ITable object</param>
    ''' <param name="apField">Ap defined field value object</param>
    ''' <returns>Boolean True if Field added or existed, False otherwise</returns>
    ''' <remarks>
    ''' Creates a new Field from pApField and adds it to the pTable
    ''' If the pApField has a non-null value for DomainName (isvalid), then retrieves
    ''' the domain from the pApProgMgr (insures one instance of Domain object) 
    ''' </remarks>
    Public Shared Function AddFieldAO(ByRef pTable As ITable, _
                                      ByVal pApField As ApField, _
                                      ByRef pMessages As IGPMessages, _
                                      Optional ByVal sConfigNodeName As String = "") As Boolean
        Dim lTicks As Long = DateTime.Now.Ticks
        Dim pDomain As IDomain = Nothing
        Try
            'there is a difference between field name and alias name
            If pTable.Fields.FindField(pApField.Name) < 0 Then
                ' This runs only while FindField found no field of that name, so an existing
                ' field is never added twice; the method still returns True when nothing was
                ' added.
                If pTable.Fields.FindFieldByAliasName(pApField.Name) < 0 Then
                    'doesn't exist so add it
                    Try
                        If pApField.DomainName <> "" AndAlso sConfigNodeName <> "" Then
                            'define the default search config node
                            Dim pDataset As IDataset = DirectCast(pTable, IDataset)
                            Dim pWorkspace As IWorkspace = pDataset.Workspace
                            Dim pc_WorkspaceDomains As IWorkspaceDomains = DirectCast(pWorkspace, IWorkspaceDomains)
                            ' The domain is looked up first in the table's own workspace, and
                            ' only when absent there is it fetched from the schema workspace
                            ' of sConfigNodeName.
                            pDomain = pc_WorkspaceDomains.DomainByName(pApField.DomainName)
                            If pDomain Is Nothing Then
                                Dim pConfigWorkspace As IWorkspace = apProgMgr.GetSchemaWorkspace(sConfigNodeName)
                                If pConfigWorkspace IsNot Nothing Then
                                    Dim pC_ConfigWorkspaceDomains As IWorkspaceDomains = DirectCast(pConfigWorkspace, IWorkspaceDomains)
                                    pDomain = pC_ConfigWorkspaceDomains.DomainByName(pApField.DomainName)
                                    If pDomain IsNot Nothing Then
                                        Dim pGDoClone As IClone
                                        pGDoClone = DirectCast(pDomain, IClone)
                                        'type matching between the gdoCloned instance (ICloneable) 
                                        '   and geo database Domains (esriSystem.IClone) must be manual.
                                        Dim pDomainClone As IDomain = DirectCast(pGDoClone.Clone, IDomain)
                                        Dim pClWSDomain As IWorkspaceDomains = DirectCast(pWorkspace, IWorkspaceDomains)
                                        pClWSDomain.AddDomain(pDomainClone) 'this modifies the pMap LayerCol dataset
                                    End If
                                End If
                            End If 'add the domain at the workspace
                        End If 'check if valid domain name
                    Catch ex As Exception
                        ' A failure while resolving the domain is only reported, and the field
                        ' is still added below, without a domain when pDomain stayed Nothing.
                        If pMessages IsNot Nothing Then pMessages.AddMessage("AddFieldAO: -3725 " & ex.ToString)
                    End Try

                    Dim guid As New Guid("F94F7534-9FDF-11D0-BEC7-00805F7C4268")
                    Dim pFieldEdit As IFieldEdit = DirectCast(Activator.CreateInstance(Type.GetTypeFromCLSID(guid)), IFieldEdit)

                    'Note that dBASE fields in particular require specific combinations of type, length, and
                    'precision. One way to avoid batting this around is to simply export a table
                    'containing the schema you want or use an added Table from another source. Then simply copy 
                    'those fields to your table.
                    'Field length problems most frequently arise with String Fields and dBASE date Fields. An infamously
                    'restrictive member is esriFieldTypeDate, as shown below. If you attempt to 
                    'add a dBASE date Field by using the IFieldEdit interface and the esriFieldTypeDate type, 
                    'the operation will fail.
                    pFieldEdit.Type_2 = pApField.FieldType
                    pFieldEdit.Name_2 = pApField.Name
                    ' Added fields always allow nulls, so existing rows can take the new
                    ' column without a value.
                    pFieldEdit.IsNullable_2 = True
                    pFieldEdit.AliasName_2 = pApField.AliasName
                    pFieldEdit.Length_2 = pApField.FieldWidth
                    If pDomain IsNot Nothing Then pFieldEdit.Domain_2 = pDomain
                    pTable.AddField(pFieldEdit)

                End If
            End If
            Return True
        Catch ex As Exception
            If pMessages IsNot Nothing Then pMessages.AddMessage("AddFieldAO: -3745 " & ex.ToString)
            Return False
        Finally
            If Not pMessages Is Nothing Then
                If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                    ' 10000000 is the number of DateTime ticks in one second, so the elapsed
                    ' time since lTicks is reported in seconds.
                    Dim sDebug As String = "AddFieldAO: FieldName=" & pApField.Name & ". ddt = " & ApConfigBasic.GetDSMsg(lTicks, -1, 10000000, "0.00", "s")
                    pMessages.AddMessage(sDebug)
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Check string is alphanumeric (letters and digits only).
    ''' </summary>
    ''' <param name="str">String.</param>
    ''' <returns>Boolean.</returns>
    ''' <remarks></remarks>
    Public Shared Function IsAlphaNumeric(ByVal str As String) As Boolean
        Dim stringRegEx As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("^[a-zA-Z0-9]*$")
        ' The input is trimmed first, and * allows zero characters, so "", "   " and " ab1 "
        ' all pass. Only ASCII letters and digits match, and a Nothing argument throws on
        ' Trim.
        Return stringRegEx.Match(str.Trim).Success
    End Function

End Class
