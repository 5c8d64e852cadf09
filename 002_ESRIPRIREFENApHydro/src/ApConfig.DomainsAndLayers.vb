' Static helpers on the partial ApConfig class for geodatabase and map work. They build selection
' sets, turn coded-value and range domains into hashtables and translate between domain names and
' codes. They also serialize ArcObjects to and from XML, create unique-ID tables, list map layers
' recursively, find datasets by name, add raster layers and dissolve features. Most functions
' catch every exception and return a fallback: an empty or partial hashtable or list, Nothing,
' False, or the input unchanged. DeserializeObject, OpenDatasetByName and ExpandLayer let
' exceptions reach the caller. The parameter-rich FindApLayers overload packs its settings into a
' dCollection and hands them to the second overload, which turns the program manager's answer into
' a status code.
Imports System.Xml
Imports System.Math

Imports Microsoft.VisualBasic
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst

Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApFramework
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Security.Permissions
Imports ESRI.ArcGIS.DataSourcesGDB
Imports rasLib = ESRI.ArcGIS.RAS
Imports SDF2XML

Partial Public Class ApConfig
    Inherits ApConfigWork
    ''' <summary>
    ''' Creates a selection set only when none is passed in, using pQF, SelType and SelOption on the
    ''' feature class's own workspace. It then adds each object ID to that set, so a passed-in set
    ''' is extended in place. Any failure is swallowed and the set is returned as far as it was
    ''' built. It is Nothing if creation itself failed.
    ''' </summary>
    Public Shared Function UpdateSelectionSet(ByVal pFC As IFeatureClass, ByVal aOIDs() As Integer, ByVal pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet, Optional ByVal pQF As ESRI.ArcGIS.Geodatabase.IQueryFilter = Nothing, Optional ByVal SelType As esriSelectionType = esriSelectionType.esriSelectionTypeHybrid, Optional ByVal SelOption As esriSelectionOption = esriSelectionOption.esriSelectionOptionEmpty) As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Try
            Dim i As Integer
            If pSelectionSet Is Nothing Then
                Dim pDS As IDataset
                pDS = pFC
                ' The feature class is reached through IDataset only to obtain its workspace for
                ' Select.
                pSelectionSet = pFC.Select(pQF, SelType, SelOption, pDS.Workspace)
            End If
            For Each i In aOIDs
                pSelectionSet.Add(i)
            Next
        Catch ex As Exception
        End Try
        Return pSelectionSet

    End Function

    ''' <summary>
    ''' Maps each code, converted to a string, to its display name. Hashtable.Add throws on a
    ''' repeated key, for example codes 1 and "1" both becoming "1". The catch then ends the loop
    ''' and returns only the entries added so far. A Nothing domain gives an empty table.
    ''' </summary>
    Public Shared Function CodedDomain2Hashtable(ByVal pCVDomain As ICodedValueDomain) As Hashtable
        Dim iCode As Long
        Dim iName As String
        Dim cValue As String
        Dim ht As New Hashtable
        Try
            'loop through domain code record
            For iCode = 0 To pCVDomain.CodeCount - 1
                cValue = CStr(pCVDomain.Value(iCode))
                iName = pCVDomain.Name(iCode)
                ht.Add(cValue, iName)
            Next
        Catch ex As Exception
        End Try
        Return ht
    End Function

    ''' <summary>
    ''' Fills MinVal and MaxVal through ByRef and also stores them under the keys "MIN" and "MAX".
    ''' CLng rounds fractional bounds, for example 2.5 to 2 and 3.5 to 4 by banker's rounding. If
    ''' converting MaxValue fails, MinVal is already set, MaxVal keeps the caller's value, and the
    ''' returned table is empty.
    ''' </summary>
    Public Shared Function RangeDomain2Hashtable(ByVal pCVDomain As IRangeDomain, ByRef MinVal As Long, ByRef MaxVal As Long) As Hashtable
        Dim ht As New Hashtable
        Try
            MinVal = CLng(pCVDomain.MinValue)
            MaxVal = CLng(pCVDomain.MaxValue)
            ht.Add("MIN", MinVal)
            ht.Add("MAX", MaxVal)
        Catch ex As Exception
        End Try
        Return ht
    End Function

    ''' <summary>
    ''' Translates a domain name into its code. The match ignores case and surrounding spaces, so "
    ''' high " finds a name "High" and returns its code as a string. The first matching entry wins.
    ''' For a domain that is not coded-value, a name that is not found, or an error, the input
    ''' string comes back unchanged.
    ''' </summary>
    Public Shared Function GetDomainValue(ByVal pDomain As IDomain, ByVal sCodeName As String) As String
        Dim i As Integer
        Dim pCVDomain As ICodedValueDomain
        Dim cName As String
        Dim cVal As String
        Try
            cVal = sCodeName
            cName = Trim(UCase(sCodeName))
            If pDomain.Type = esriDomainType.esriDTCodedValue Then
                pCVDomain = pDomain
                'loop through domain code record to find name
                For i = 0 To pCVDomain.CodeCount - 1
                    If cName = Trim(UCase(pCVDomain.Name(i))) Then
                        cVal = CStr(pCVDomain.Value(i))
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            cVal = sCodeName
        End Try
        Return cVal
    End Function

    ''' <summary>
    ''' The reverse of GetDomainValue: turns a code into its name. The comparison is on strings, so
    ''' " 3 " matches a numeric code 3 but "03" does not, and "03" is returned as given. The name is
    ''' returned untrimmed, exactly as stored in the domain.
    ''' </summary>
    Public Shared Function GetDomainName(ByVal pDomain As IDomain, ByVal sCodeValue As String) As String
        Dim i As Integer
        Dim pCVDomain As ICodedValueDomain
        Dim cName As String
        Dim cVal As String
        Try
            cName = sCodeValue
            cVal = Trim(UCase(sCodeValue))
            If pDomain.Type = esriDomainType.esriDTCodedValue Then
                pCVDomain = pDomain
                'loop through domain code record to find name
                For i = 0 To pCVDomain.CodeCount - 1
                    If cVal = Trim(UCase(pCVDomain.Value(i))) Then
                        cName = pCVDomain.Name(i)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            cName = sCodeValue
        End Try
        Return cName
    End Function
    ''' <summary>
    ''' Builds the same code-to-name table as CodedDomain2Hashtable, but adds entries through
    ''' ApConfigBasic.HashtableAddValue. It can also fill parallel arrays in domain order. An array
    ''' is filled only when the caller passes a non-Nothing one, even an empty one. Omitting the
    ''' argument leaves it Nothing.
    ''' </summary>
    Public Shared Function CodedValueDomain2Hashtable(ByVal pCVDomain As ICodedValueDomain, Optional ByRef Names() As String = Nothing, Optional ByRef Keys() As String = Nothing) As Hashtable
        Dim i As Integer
        Dim CodeCout As Integer
        Dim sN As String
        Dim sK As String
        Dim ht As New Hashtable
        Try
            CodeCout = pCVDomain.CodeCount
            ' ReDim discards the caller's old contents. With a CodeCount of 0 it yields an empty
            ' array, because the upper bound is -1.
            If Not Names Is Nothing Then ReDim Names(CodeCout - 1)
            If Not Keys Is Nothing Then ReDim Keys(CodeCout - 1)
            'loop through domain code record
            For i = 0 To CodeCout - 1

                sK = CStr(pCVDomain.Value(i))
                sN = pCVDomain.Name(i)
                If Not Names Is Nothing Then Names(i) = sN
                If Not Keys Is Nothing Then Keys(i) = sK
                ApConfigBasic.HashtableAddValue(ht, sK, sN, False)
            Next
        Catch ex As Exception
        End Try
        Return ht
    End Function

    ''' <summary>
    ''' Serializes obj into an in-memory XML stream first and only then replaces the file. A failure
    ''' in WriteObject therefore leaves any existing file untouched and returns False. True means
    ''' the file was written.
    ''' </summary>
    Public Shared Function SerializeObject(ByVal obj As Object, ByVal file As String, Optional ByVal binGeometry As Boolean = False) As Boolean
        Dim xmlFlag As IXMLFlags = Nothing

        SerializeObject = False
        Try
            Dim xmlWriter As IXMLWriter
            Dim xmlStream As IXMLStream
            Dim xmlSerializer As IXMLSerializer

            xmlWriter = New ESRI.ArcGIS.esriSystem.XMLWriter
            xmlStream = New XMLStream
            ' The writer must be attached to the stream before WriteObject, otherwise the
            ' serialized output has nowhere to go.
            xmlWriter.WriteTo(xmlStream)

            ' When binGeometry is set, the XMLBinary flag is passed to the serializer. Otherwise
            ' the flags argument stays Nothing.
            If binGeometry = True Then
                xmlFlag = New XMLFlags
                xmlFlag.SetFlag("XMLBinary", True)
            End If

            xmlSerializer = New XMLSerializer
            xmlSerializer.WriteObject(xmlWriter, Nothing, xmlFlag, "", "", obj)

            ' The old file is removed before the stream is saved to that path.
            If IO.File.Exists(file) Then
                IO.File.Delete(file)
            End If
            xmlStream.SaveToFile(file)
            SerializeObject = True
        Catch ex As Exception
            SerializeObject = False
        End Try
    End Function

    ''' <summary>
    ''' Same serialization as the file overload, but the XML is returned as a string.
    ''' </summary>
    Public Shared Function SerializeObject(ByVal obj As Object, Optional ByVal binGeometry As Boolean = False) As String
        Dim xmlFlag As IXMLFlags = Nothing
        Try
            Dim xmlWriter As IXMLWriter
            Dim xmlStream As IXMLStream
            Dim xmlSerializer As IXMLSerializer

            xmlWriter = New ESRI.ArcGIS.esriSystem.XMLWriter
            xmlStream = New XMLStream
            xmlWriter.WriteTo(xmlStream)

            If binGeometry = True Then
                xmlFlag = New XMLFlags
                xmlFlag.SetFlag("XMLBinary", True)
            End If

            xmlSerializer = New XMLSerializer
            xmlSerializer.WriteObject(xmlWriter, Nothing, xmlFlag, "", "", obj)
            SerializeObject = xmlStream.SaveToString()
        Catch ex As Exception
            ' On failure the result is an empty string, not XML.
            SerializeObject = ""
        End Try
    End Function

    ''' <summary>
    ''' Inverse of the file-based SerializeObject. There is no error handling, so a missing file or
    ''' unreadable XML raises an exception to the caller. The stream must be loaded before the
    ''' reader is attached to it.
    ''' </summary>
    Public Shared Function DeserializeObject(ByVal file As String) As Object
        Dim xmlReader As IXMLReader
        Dim xmlStream As IXMLStream
        Dim xmlSerializer As IXMLSerializer
        xmlReader = New ESRI.ArcGIS.esriSystem.XMLReader
        xmlStream = New XMLStream
        xmlStream.LoadFromFile(file)
        xmlReader.ReadFrom(xmlStream)
        xmlSerializer = New XMLSerializer
        DeserializeObject = xmlSerializer.ReadObject(xmlReader, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Interactive form: asks the user for a workspace, then delegates to the workspace overload.
    ''' It starts browsing at the vector location configured for ConfigName and MapName. A cancelled
    ''' dialog leaves pWorkspace as Nothing and returns False. Errors are appended to sMsg on a new
    ''' line.
    ''' </summary>
    Public Shared Function CreateIDTable(ByRef sMsg As String, Optional ByVal ConfigName As String = "HydroConfig", Optional ByVal MapName As String = "") As Boolean
        Dim sName As String
        Dim pWorkspace As IWorkspace
        Dim iParentHwnd As Integer
        CreateIDTable = True
        Try
            sName = apProgMgr.GetVectorLocation(ConfigName, MapName)
            ' The resource text meaning "not defined" is cleared so the dialog opens without a
            ' bogus starting path.
            If sName = apProgMgr.GetResString(ApKeyConstants.K_VectorCatalog_NotDef) Then sName = ""
            ' Without a host application the dialog gets 0 as its parent window handle.
            If pApp Is Nothing Then
                iParentHwnd = 0
            Else
                iParentHwnd = pApp.hWnd
            End If

            pWorkspace = apProgMgr.pUtils.BrowseForWorkSpace(iParentHwnd, sName, "Browse for workspace", False, "Browse Workspace")

            If Not pWorkspace Is Nothing Then
                CreateIDTable = ApConfig.CreateIDTable(pWorkspace, sMsg)
            Else
                CreateIDTable = False
            End If

        Catch ex As Exception
            sMsg = sMsg & vbNewLine & ex.Message
            CreateIDTable = False
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Asks the program manager to create the unique-ID tables in pWorkspace using fixed table and
    ''' field names. It returns False and appends the exception message to sMsg if that call throws.
    ''' </summary>
    Public Shared Function CreateIDTable(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByRef sMsg As String) As Boolean
        Dim bB4 As Boolean = False
        CreateIDTable = True
        Try
            apProgMgr.CreateUniqueIdTables(pWorkspace, "APUIDTABLE", "LAYERKEYTABLE", "LAYERKEY", "HYDROID", "LAYERNAME", "")
            CreateIDTable = True
        Catch ex As Exception
            sMsg = sMsg & vbCrLf & ex.Message
            CreateIDTable = False
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Walks the map's top-level layers in order and skips invalid ones together with anything
    ''' inside them. With bGroupLayersOnly, only top-level group or composite layers are returned,
    ''' never nested ones. An exception stops the walk and returns the layers collected so far.
    ''' </summary>
    Public Shared Function getLayersInMap(ByVal pMap As IMap, Optional ByVal bGroupLayersOnly As Boolean = False, Optional ByVal bDatasetName As Boolean = False) As ArrayList
        Dim iLayerCount As Integer
        Dim aryList As New ArrayList
        Try
            iLayerCount = pMap.LayerCount
            If iLayerCount > 0 Then
                Dim iLayer As Integer
                Dim pLayer As ILayer
                For iLayer = 0 To iLayerCount - 1
                    pLayer = pMap.Layer(iLayer)
                    If pLayer.Valid Then
                        ' A group or composite layer is listed before its children.
                        ' bGroupLayersOnly stops the descent and leaves ordinary layers out.
                        If TypeOf pLayer Is IGroupLayer OrElse TypeOf pLayer Is ICompositeLayer Then
                            If bGroupLayersOnly Then
                                aryList.Add(pLayer)
                            Else
                                aryList.Add(pLayer)
                                ' Nested layers are added in a different way from top-level ones.
                                ' For a map with group G holding group H holding layer L, the list
                                ' is G then L, and H is left out. This happens because
                                ' getLayersInGroupLayer descends into nested group layers without
                                ' adding them.
                                getLayersInGroupLayer(CType(pLayer, ICompositeLayer), aryList)
                            End If
                        Else
                            If Not bGroupLayersOnly Then aryList.Add(pLayer)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return aryList
    End Function
    ''' <summary>
    ''' Appends the valid non-group layers under pLayerIn to arReturn, depth-first. It returns how
    ''' many it added, with the counts from recursive calls summed in. A nested composite layer that
    ''' is not an IGroupLayer is added as a single entry and not entered.
    ''' </summary>
    Public Shared Function getLayersInGroupLayer(ByVal pLayerIn As ICompositeLayer, ByVal arReturn As ArrayList) As Integer
        Dim i As Integer
        Dim cnt As Integer
        Dim N As Integer
        Try
            If CType(pLayerIn, ESRI.ArcGIS.Carto.ILayer).Valid Then
                Dim pCompositeLayer As ICompositeLayer = pLayerIn
                Dim pLayer As ILayer
                N = pCompositeLayer.Count
                For i = 0 To N - 1
                    pLayer = pCompositeLayer.Layer(i)
                    If pLayer.Valid Then
                        If TypeOf pLayer Is IGroupLayer Then
                            cnt = cnt + getLayersInGroupLayer(CType(pLayer, ICompositeLayer), arReturn)
                        Else
                            arReturn.Add(pLayer)
                            cnt = cnt + 1
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return cnt
    End Function

    ''' <summary>
    ''' Returns the named table, or Nothing when it is not found or any exception occurs, including
    ''' those raised by OpenDatasetByName.
    ''' </summary>
    Public Shared Function OpenTableByName(ByVal pWorkspace As IWorkspace, ByVal sName As String) As ITable
        Dim pDataset As IDataset
        OpenTableByName = Nothing
        Try
            pDataset = OpenDatasetByName(pWorkspace, sName, ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTTable)
            OpenTableByName = pDataset
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Finds the first dataset of DataType whose name equals sName, ignoring case and surrounding
    ''' spaces on the input. A qualified name ending in "." plus sName also matches, so "parcels"
    ''' matches "sde.owner.parcels". It returns Nothing when nothing matches. Exceptions, including
    ''' a Nothing sName or workspace, reach the caller.
    ''' </summary>
    Public Shared Function OpenDatasetByName(ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal sName As String, Optional ByVal DataType As ESRI.ArcGIS.Geodatabase.esriDatasetType = esriDatasetType.esriDTTable) As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pDataset As IDataset
        Dim pDatasetFound As IDataset
        Dim pEnumDataset As IEnumDataset
        Dim sNameFound As String
        OpenDatasetByName = Nothing
        'open dataset in order to update the field names
        sName = sName.ToLower.Trim
        pEnumDataset = pWorkspace.Datasets(DataType)

        pDataset = pEnumDataset.Next
        Do Until pDataset Is Nothing
            sNameFound = pDataset.Name
            sNameFound = sNameFound.ToLower
            If sNameFound = sName Or sNameFound.EndsWith("." & sName) Then
                pDatasetFound = pDataset
                Exit Do
            End If
            pDataset = pEnumDataset.Next
        Loop
        ' pDataset still holds the match, because Exit Do skips the Next call. When nothing
        ' matches, the loop ends with pDataset as Nothing.
        Return pDataset
    End Function
    ''' <summary>
    ''' Wraps the raster dataset in a new layer, sets its visibility, name and legend expansion,
    ''' then adds it through pApUtilsGen.AddLayer. Any exception, including one from ExpandLayer,
    ''' makes the function return Nothing.
    ''' </summary>
    Public Shared Function AddRasterDatasetToMap(ByVal app As ESRI.ArcGIS.Framework.IApplication, ByVal rasterDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset, ByVal name As String, ByVal visible As Boolean, ByVal expand As Boolean) As ESRI.ArcGIS.Carto.IRasterLayer
        Dim pRasterLayer As IRasterLayer
        Dim pLayer As ILayer
        pRasterLayer = Nothing
        Try
            ' Create Raster Layer
            pRasterLayer = New RasterLayer
            pRasterLayer.CreateFromDataset(rasterDataset)
            pRasterLayer.Visible = visible
            pRasterLayer.Name = name
            ExpandLayer(pRasterLayer, expand)
            pLayer = pRasterLayer
            ApConfigWork.pApUtilsGen.AddLayer(app, pLayer)
            pRasterLayer = CType(pLayer, IRasterLayer)
        Catch ex As Exception
            pRasterLayer = Nothing
        End Try
        Return pRasterLayer
    End Function
    ''' <summary>
    ''' Sets Visible on the layer's first legend group, which expands or collapses that layer's
    ''' legend entry. There is no error handling, so a layer without ILegendInfo or without legend
    ''' groups throws to the caller.
    ''' </summary>
    Public Shared Sub ExpandLayer(ByVal layer As ILayer, ByVal isExpand As Boolean)
        Dim lg As ILegendGroup
        Dim pLegendInfo As ILegendInfo
        pLegendInfo = layer
        lg = pLegendInfo.LegendGroup(0)
        lg.Visible = isExpand
    End Sub
    ''' <summary>
    ''' Dissolves the layer's features on dissolveField into a new simple feature class named
    ''' sOutputName in pWS, keeping the input's shape field name and shape type. The result is
    ''' wrapped in a new feature layer named after the output's alias, which is not added to any
    ''' map. Any failure returns Nothing.
    ''' </summary>
    Public Shared Function DissolveFeatures(ByVal pLayer As ESRI.ArcGIS.Carto.IFeatureLayer, ByVal pWS As IWorkspace, ByVal dissolveField As String, ByVal SummaryFields As String, ByVal sOutputName As String) As IFeatureLayer
        Dim pOutputFeatClass As IFeatureClass
        Dim pOutputTable As ITable
        Dim pGeoprocessor As ESRI.ArcGIS.Carto.IBasicGeoprocessor
        Dim pInTable As ITable
        Dim pInputFeatureClass As IFeatureClass
        Dim pOutputFeatureName As IFeatureClassName
        Dim pOutputDatasetName As IDatasetName
        Dim pOutputFeatureLayer As IFeatureLayer = Nothing
        Dim pWorkspaceName As IWorkspaceName
        Try
            pInTable = pLayer
            pInputFeatureClass = pLayer.FeatureClass

            ' pInputFeatureClass is read before this check, so a Nothing layer already throws
            ' earlier and is caught, giving Nothing as well.
            If pInTable Is Nothing Then Return Nothing
            pOutputFeatureName = New FeatureClassName
            With pOutputFeatureName
                .FeatureType = esriFeatureType.esriFTSimple
                .ShapeFieldName = pInputFeatureClass.ShapeFieldName
                .ShapeType = pInputFeatureClass.ShapeType
            End With

            pWorkspaceName = New WorkspaceName
            ' The output workspace name reuses pWS's path, with a factory picked by (.gdb path and) workspace
            ' type. For any other workspace type, no ProgID is set.
            If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriLocalDatabaseWorkspace Then pWorkspaceName.WorkspaceFactoryProgID = If(LCase(pWS.PathName).EndsWith(".gdb"), "esriDataSourcesGDB.FileGDBWorkspaceFactory", "esriCore.AccessWorkspaceFactory")
            If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriFileSystemWorkspace Then pWorkspaceName.WorkspaceFactoryProgID = "esriCore.ShapefileWorkspaceFactory"
            If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace Then pWorkspaceName.WorkspaceFactoryProgID = "esriCore.SdeWorkspaceFactory"

            pWorkspaceName.PathName = pWS.PathName
            pOutputDatasetName = pOutputFeatureName
            pOutputDatasetName.Name = sOutputName
            pOutputDatasetName.WorkspaceName = pWorkspaceName

            pGeoprocessor = New ESRI.ArcGIS.Carto.BasicGeoprocessor
            pOutputTable = pGeoprocessor.Dissolve(pInTable, False, dissolveField, SummaryFields, pOutputDatasetName)
            pOutputFeatClass = pOutputTable
            ' A dissolve result that cannot be cast to IFeatureClass is logged and gives Nothing.
            If pOutputFeatClass Is Nothing Then
                ApConfigBasic.write2Log("DissolveFeatures IFeatureClass QI Failed,-3834 ")
                Return Nothing
            End If
            pOutputFeatureLayer = New FeatureLayer
            pOutputFeatureLayer.FeatureClass = pOutputFeatClass
            pOutputFeatureLayer.Name = pOutputFeatClass.AliasName
        Catch ex As Exception
        End Try
        Return pOutputFeatureLayer
    End Function

#Region "General Framework functions"
    ''' <summary>
    ''' Checks the layout and verification settings and stores each one in a dCollection under its
    ''' resource-string key, then passes the collection to the second overload. Out-of-range values
    ''' are reset: nCols outside 0 to 4 becomes 1, and a gap outside 0 to 20 becomes 5. Widths must
    ''' be 1 to 200, dChar2Width 0 to 2.0, and a negative iVerify becomes 0. Any exception returns 5
    ''' with the message in sMsg.
    ''' </summary>
    Public Shared Function FindApLayers(ByRef cApLayers As ApLayers, ByVal ConfigNodeName As String, ByRef sMsg As String, ByVal sTitle As String, ByVal sHelpFileName As String, ByVal sHelpTopic As String, Optional ByVal iVerify As Integer = 1, Optional ByVal iUseCustForm As Integer = 0, Optional ByVal nCols As Integer = 1, Optional ByVal iGap As Integer = 5, Optional ByVal iMinInputWidth As Integer = 100, Optional ByVal iMinLabelWidth As Integer = 110, Optional ByVal dChar2Width As Double = 0.8, Optional ByVal iUseDescName As Integer = 1, Optional ByVal oApForm As ApForm = Nothing, Optional ByVal iVerifyWhenNull As Integer = 1) As Integer

        Dim dCol As dCollection
        FindApLayers = 0
        Try
            dCol = New dCollection
            ' The custom form and iUseDescName are stored only when iUseCustForm is positive and a
            ' form is given. Otherwise the generic-name setting is fixed at 1.
            If iUseCustForm > 0 AndAlso Not oApForm Is Nothing Then
                dCol.Add(oApForm, ApConfigWork.K_UserForm)
                dCol.Add(iUseDescName, ApConfigWork.pApProgMgr.GetResString(ApKeyConstants.K_GenericName))
            Else
                dCol.Add(1, ApConfigWork.pApProgMgr.GetResString(ApKeyConstants.K_GenericName))
            End If

            If nCols < 0 Or nCols > 4 Then nCols = 1
            If iGap < 0 Or iGap > 20 Then iGap = 5
            If iMinLabelWidth <= 0 Or iMinLabelWidth > 200 Then iMinLabelWidth = 110
            If iMinInputWidth <= 0 Or iMinInputWidth > 200 Then iMinInputWidth = 120
            If dChar2Width < 0.0 Or dChar2Width > 2.0 Then dChar2Width = 0.8
            If iVerify < 0 Then iVerify = 0
            sHelpTopic = ApConfigBasic.ConstructHelpTopic(sHelpTopic)
            dCol.Add(sTitle, ApConfigWork.pApProgMgr.GetResString(ApKeyConstants.K_GenericTitle))
            dCol.Add(sHelpFileName, ApConfigWork.pApProgMgr.GetResString(ApKeyConstants.K_GenericHelpFile))
            dCol.Add(sHelpTopic, ApConfigWork.pApProgMgr.GetResString(ApKeyConstants.K_GenericHelpTopic))
            dCol.Add(iVerify, ApConfigWork.pApProgMgr.GetResString(ApKeyConstants.K_GenericVerify))
            ' The current map's name is read from the program manager, so a missing map throws
            ' here and the function returns 5.
            dCol.Add(ApConfigWork.pApProgMgr.pMap.Name, ApConfigWork.pApProgMgr.GetResString(ApKeyConstants.K_GenericMapName))
            dCol.Add(ConfigNodeName, ApConfigWork.pApProgMgr.GetResString(ApKeyConstants.K_GenericConfigNodeName))
            dCol.Add(nCols, ApConfigWork.pApProgMgr.GetResString(ApKeyConstants.K_GenericNumberColumns))
            dCol.Add(iGap, ApConfigWork.pApProgMgr.GetResString(ApKeyConstants.K_GenericGapSize))
            dCol.Add(iMinLabelWidth, ApConfigWork.pApProgMgr.GetResString(ApKeyConstants.K_GenericMinLabelWidth))
            dCol.Add(iMinInputWidth, ApConfigWork.pApProgMgr.GetResString(ApKeyConstants.K_GenericMinInputWidth))
            dCol.Add(dChar2Width, ApConfigWork.pApProgMgr.GetResString(ApKeyConstants.K_GenericCharacter2Width))
            dCol.Add(iVerifyWhenNull, ApConfigWork.K_VerifyWhenNull)
            FindApLayers = FindApLayers(cApLayers, dCol, sMsg)
        Catch ex As Exception
            sMsg = "FindApLayers,-2898" & ex.Message
            FindApLayers = 5
        End Try

    End Function
    ''' <summary>
    ''' Sends dParams to the program manager and reads back a dCollection holding the layers at
    ''' index 0 and an error at index 1. cApLayers is overwritten with the result. Return codes: 0
    ''' when layers are found, 1 when the error message is "20000", 2 when neither layers nor an
    ''' error come back, and 5 for any other error, with its message in sMsg.
    ''' </summary>
    Public Shared Function FindApLayers(ByRef cApLayers As ApLayers, ByVal dParams As dCollection, ByRef sMsg As String) As Integer

        Dim errCur As ApError
        Dim col As dCollection
        Try
            col = ApConfigWork.pApProgMgr.GetApLayersByCollection(cApLayers, dParams)
            cApLayers = CType(col.GetValue(0), ApLayers)
            If Not cApLayers Is Nothing Then
                Return 0
            Else
                errCur = CType(col.GetValue(1), ApError)
                If Not errCur Is Nothing Then
                    If errCur.Message = CStr(20000) Then
                        Return 1 'no layer error
                    Else
                        ' Rethrowing sends any other error to the catch below, which puts its
                        ' message into sMsg and returns 5.
                        Throw errCur
                    End If
                Else
                    Return 2
                End If
            End If
        Catch ex As Exception
            sMsg = ex.Message
            Return 5
        End Try

    End Function

#End Region

   
End Class
