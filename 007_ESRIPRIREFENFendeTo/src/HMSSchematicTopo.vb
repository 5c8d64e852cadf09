' An ArcMap command that, when clicked, works out the active HMS project ID for the focused map
' from configuration, calls doSchematic and then reports success or the returned error message.
' OnCreate must run first. It stores the application hook that OnClick reads the document and
' focus map from, and it loads the configuration. FindLayers resolves the input layers and the
' per-project HMSLink and HMSNode output layers through the framework's progress manager.
' isRelPoint and isNetPoint decide whether a point is a valid network node by testing river
' endpoints inside a buffer, and IsFromHead walks upstream through FROM_NODE and TO_NODE links.
' The map and help-topic fields set in OnClick are shared state that FindLayers reads later.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices

<ComClass(HMSSchematicTopo.ClassId, HMSSchematicTopo.InterfaceId, HMSSchematicTopo.EventsId)> _
    Partial Public Class HMSSchematicTopo
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' The ComClass attribute on the class takes these three GUIDs as its COM class, interface and
    ''' events identifiers, so changing any of them changes the identity under which the command is
    ''' registered.
    ''' </summary>
    Public Const ClassId As String = "23AA006E-C5E5-4211-A258-5449D61E9745"
    Public Const InterfaceId As String = "DB8ECDD4-6FE6-4B76-A956-03D81252B0B2"
    Public Const EventsId As String = "799A13EC-B033-43F6-88DA-115448008E13"

#End Region
    ''' <summary>
    ''' Set in OnCreate from the hook and dereferenced in OnClick, so OnClick depends on OnCreate
    ''' having run.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As IMxDocument
    ''' <summary>
    ''' The focus map captured in OnClick. Its Name is the key for the ActiveProjectID lookup and is
    ''' also passed as the workspace path when FindLayers resolves layers.
    ''' </summary>
    Private m_map As IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor

    Private m_HMSFunctions As HMSFunctions

    ''' <summary>
    ''' Set in OnClick and later turned into the help anchor and tooltip entries that FindLayers
    ''' passes to the framework.
    ''' </summary>
    Private m_helpTopic As String

    ''' <summary>
    ''' Progress manager and utility helpers: FindLayers uses m_progMgr for resource strings and
    ''' layer lookup, and IsFromHead uses m_utilsGen to read attribute values.
    ''' </summary>
    Private m_progMgr As ApProgworkMgr = Nothing
    Private m_utilsGen As ApUtilsGen = Nothing

    Dim s As String

    Public Sub New()
        m_HMSFunctions = New HMSFunctions
    End Sub

    ''' <summary> 
    ''' Occurs when this command is clicked 
    ''' </summary>
    Public Overrides Sub OnClick()
        ' Looked up only while empty, so the configured tooltip, or the caption when none is
        ' configured, is fetched on the first click; the assignment below then sets the fixed
        ' topic on every click regardless.
        If m_helpTopic = "" Then
            m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "HMSSchematic", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKey_ToolTipDef), "", "")
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        End If
        m_helpTopic = "GARNEMEX HMS Basin Schematic" 'What HTML_help file to open

        m_doc = CType(m_app.Document, IMxDocument)
        m_map = m_doc.FocusMap
        m_activeview = CType(m_map, IActiveView)

        'ActiveProject
        Dim sActiveProject As String = ""
        ' Reads the project ID stored under the map's name. An empty value becomes 999, and
        ' IsNumeric guards CLng so a non-numeric setting leaves HMSConfig.ProjectID at its
        ' previous value. For example, a blank setting gives ProjectID 999 and, later in
        ' FindLayers, output layer names HMSLink999 and HMSNode999.
        sActiveProject = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "ActiveProjectID", m_map.Name, "")
        sActiveProject = IIf(sActiveProject = "", 999, sActiveProject)
        If IsNumeric(sActiveProject) Then
            HMSConfig.ProjectID = CLng(sActiveProject)
        End If
        '********************
        Dim bSchematic As Boolean
        Dim sErrMsg As String
        ' sErrMsg starts as Nothing and Trim turns Nothing into an empty string, so a failure that
        ' sets no message shows no dialog at all.
        bSchematic = doSchematic(sErrMsg)

        If bSchematic Then
            ApConfigBasic.ShowMsg("HMS Schematic is created.", MsgBoxStyle.Information, m_caption, False, -1)
        Else
            If Trim(sErrMsg) <> "" Then
                ApConfigBasic.ShowMsg("HMS Schematic: " & sErrMsg, MsgBoxStyle.Information, m_caption, False, -1)
            End If
        End If
    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
        ' Command metadata for the framework; m_caption is also reused as the tooltip and as the
        ' title of every message shown in OnClick.
        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "HMS Schematic"        'Tool Name
        m_message = "HMS Schematic"
        m_name = "HMSSchematic"                 'Name for resource dll
        m_toolTip = m_caption

        ' The configuration is loaded before helpFileName is read from it, so these two lines must
        ' keep this order.
        ApConfig.initConfig("BrinoDor.xml", False, "Ap")
        m_helpFile = ApConfig.helpFileName
    End Sub

#Region "Function"

    ''' <summary>
    ''' Decides whether a point lies on the river network as the node kind implied by intType, and
    ''' sets nodeType by reference. It buffers the point by searchTol and counts the rivers
    ''' intersecting the buffer, using that count as a quick filter before isNetPoint inspects
    ''' endpoints. intType values not listed leave nodeType unchanged and return False.
    ''' </summary>
    Private Function isRelPoint(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, _
                               ByVal intType As Integer, _
                               ByVal fcRiver As IFeatureClass, ByVal searchTol As Double, _
                               ByRef nodeType As String) As Boolean

        Dim pStopWatchTime As System.DateTime = System.DateTime.Now
        Dim nmills As Long = pStopWatchTime.Ticks
        Dim bInNet As Boolean = False
        Dim pSearchGEO As IGeometry
        Dim pSpRel As IRelationalOperator
        Dim pSPF As ISpatialFilter
        Dim pTopo As ITopologicalOperator
        Dim nCount As Integer

        ' The buffer's relational operator is passed to isNetPoint so that endpoints are tested
        ' against the same tolerance area the filter searched.
        pTopo = pPoint
        pSearchGEO = pTopo.Buffer(searchTol)
        pSpRel = pSearchGEO
        pSPF = New SpatialFilter         'SearchOrder, Set search feature as the Geometry.
        pSPF.Geometry = pSearchGEO
        pSPF.GeometryField = fcRiver.ShapeFieldName
        pSPF.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
        ' FeatureCount runs outside the Try, so a failure here propagates to the caller instead of
        ' producing False.
        nCount = fcRiver.FeatureCount(pSPF)      'total count of features, fast! (based on info from above)
        bInNet = False

        Try
            ' Types 15, 3, 2 and 4 (junctions), 5 (reservoir) and 6 (diversion) need at least two
            ' touching rivers plus the check-3 endpoint test. A sink passes with one touching
            ' river and no endpoint test, but with two or more it needs a river ending inside the
            ' buffer. A source needs a touching river that starts inside it. For example, a sink
            ' touched by 1 river returns True; a sink touched by 3 rivers returns True only if one
            ' of their to-points lies in the buffer.
            Select Case intType
                Case 15
                    nodeType = HMSConfig.C_JUNCTION
                    bInNet = (nCount >= 2)
                    If nCount >= 2 Then
                        bInNet = isNetPoint(pSpRel, pSPF, fcRiver, 3)
                    End If
                Case 0
                    nodeType = HMSConfig.C_SINK
                    bInNet = (nCount >= 1)
                    If nCount >= 2 Then
                        bInNet = isNetPoint(pSpRel, pSPF, fcRiver, 2)
                    End If
                Case 3
                    nodeType = HMSConfig.C_JUNCTION
                    bInNet = (nCount >= 2)
                    If nCount >= 2 Then
                        bInNet = isNetPoint(pSpRel, pSPF, fcRiver, 3)
                    End If
                Case 1
                    nodeType = HMSConfig.C_SOURCE
                    If nCount >= 1 Then
                        bInNet = isNetPoint(pSpRel, pSPF, fcRiver, 1)
                    End If
                Case 2
                    nodeType = HMSConfig.C_JUNCTION
                    bInNet = (nCount >= 2)
                    If nCount >= 2 Then
                        bInNet = isNetPoint(pSpRel, pSPF, fcRiver, 3)
                    End If
                Case 4
                    nodeType = HMSConfig.C_JUNCTION
                    bInNet = (nCount >= 2)
                    If nCount >= 2 Then
                        bInNet = isNetPoint(pSpRel, pSPF, fcRiver, 3)
                    End If
                Case 5
                    nodeType = HMSConfig.C_RESERVOIR
                    bInNet = (nCount >= 2)
                    If nCount >= 2 Then
                        bInNet = isNetPoint(pSpRel, pSPF, fcRiver, 3)
                    End If
                Case 6
                    nodeType = HMSConfig.C_DIVERSION
                    bInNet = (nCount >= 2)
                    If nCount >= 2 Then
                        bInNet = isNetPoint(pSpRel, pSPF, fcRiver, 3)
                    End If
            End Select
        Catch err As Exception
            bInNet = False
        End Try


        ' The tick count captured at entry is logged together with the point coordinates and the
        ' result.
        ApConfig.Write2Log("x,y=" & pPoint.X & "," & pPoint.Y & " InNet=" & bInNet, True, nmills)
        isRelPoint = bInNet
    End Function
    ''' <summary>
    ''' Re-runs the same spatial filter and reports whether any selected river has a qualifying
    ''' endpoint inside the buffer. chkType 1 tests from-points and chkType 2 tests to-points.
    ''' chkType 3 accepts a to-point, or a from-point on a river whose ISHEAD is 0. Any other
    ''' chkType returns False, and errors are logged and also return False.
    ''' </summary>
    Private Function isNetPoint(ByRef pSprel As IRelationalOperator, _
                                ByRef pSPF As ISpatialFilter, _
                                ByRef fcRiver As IFeatureClass, _
                                ByVal chkType As Integer) As Boolean

        Dim bNetPt As Boolean = True
        Dim pFtrCursor As IFeatureCursor
        Dim pFtr As IFeature
        Dim nIsHead As Integer

        Try
            pFtrCursor = fcRiver.Search(pSPF, False)
            pFtr = pFtrCursor.NextFeature
            If chkType = 3 Then
                bNetPt = False
                Do Until pFtr Is Nothing
                    ' QueryFromPoint and QueryToPoint fill points that the caller supplies, which
                    ' is why both points are created first.
                    Dim pPolyline As IPolyline = pFtr.ShapeCopy
                    Dim pFrMPT As IPoint = New Point
                    Dim pToMPT As IPoint = New Point
                    pPolyline.QueryFromPoint(pFrMPT)
                    pPolyline.QueryToPoint(pToMPT)

                    If Not (pSprel.Disjoint(pToMPT)) Then
                        bNetPt = True
                        Exit Do
                    End If
                    ' A river that starts inside the buffer counts only when its ISHEAD value is
                    ' 0, so a river flagged as a head does not by itself make the point a network
                    ' node.
                    If Not (pSprel.Disjoint(pFrMPT)) Then
                        nIsHead = ApConfigWork.pApUtilsGen.GetValue(pFtr, "ISHEAD")
                        If nIsHead = 0 Then
                            bNetPt = True
                            Exit Do
                        End If
                    End If
                    pFtr = pFtrCursor.NextFeature
                Loop
            Else
                bNetPt = False
                Do Until pFtr Is Nothing
                    Dim pPolyline As IPolyline = pFtr.ShapeCopy
                    Dim pFrMPT As IPoint = New Point
                    Dim pToMPT As IPoint = New Point
                    pPolyline.QueryFromPoint(pFrMPT)
                    pPolyline.QueryToPoint(pToMPT)
                    If chkType = 1 Then
                        If Not (pSprel.Disjoint(pFrMPT)) Then
                            bNetPt = True
                            Exit Do
                        End If
                    ElseIf chkType = 2 Then  '  D-S junction check to-node
                        If Not (pSprel.Disjoint(pToMPT)) Then
                            bNetPt = True
                            Exit Do
                        End If
                    End If

                    pFtr = pFtrCursor.NextFeature
                Loop
            End If
        Catch ex As Exception
            ApConfig.Write2Log(Me.GetType().ToString & ", " & ex.ToString, True)
            bNetPt = False
        Finally
            ' Releasing the cursor in Finally frees the COM search cursor on both the normal path
            ' and the error path.
            If Not pFtrCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFtrCursor)
            End If
            pFtrCursor = Nothing
        End Try
        isNetPoint = bNetPt
    End Function
    ''' <summary>
    ''' Joins the OIDs of the hashtable's features with commas; for example, features 4, 9 and 12
    ''' give "4,9,12", in Hashtable's enumeration order, which Hashtable does not define. An empty
    ''' table gives an empty string, and an error stops the loop and returns whatever was joined so
    ''' far.
    ''' </summary>
    Private Function GetOIDs(ByVal htFeatures As Hashtable) As String
        Dim pFeatureBasin As IFeature
        GetOIDs = ""
        Try
            For Each pFeatureBasin In htFeatures.Values
                If GetOIDs = "" Then
                    GetOIDs = pFeatureBasin.OID
                Else
                    GetOIDs = GetOIDs & "," & pFeatureBasin.OID
                End If
            Next
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Describes the layers the schematic needs and resolves them through m_progMgr, replacing
    ''' cApLayers by reference with the resolved collection. Returns 0 on success, 1 when the
    ''' framework reports error message "20000", and 2 for any other error or exception.
    ''' </summary>
    Private Function FindLayers(ByRef cApLayers As ApLayers) As Integer
        Dim nExist As Integer = 0
        Dim pApFeatureClasses As ApFeatureClasses
        Dim pApLayer As ApLayer
        Dim pApField As ApField
        Dim pApFields As ApFields
        Dim pDCProjectSetup As dCollection

        Try

            ' The first four entries name existing input layers, each listed field being either
            ' required (ApFieldExist) or optional (ApFieldDontCare).
            cApLayers = New ApLayers
            'ProjectPoint
            pApLayer = cApLayers.Create("ProjectPoint", True, _
                    ApLayer.ApLayerType.ApLayerTypeStandard, _
                    ApLayer.ApLayerCreation.ApLayerCreationExist, Nothing, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                    ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            'Centroid
            pApLayer = cApLayers.Create("Centroid", True, _
                    ApLayer.ApLayerType.ApLayerTypeStandard, _
                    ApLayer.ApLayerCreation.ApLayerCreationExist, Nothing, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                    ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.ApFieldExist, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            'River
            pApLayer = cApLayers.Create("River", True, _
                    ApLayer.ApLayerType.ApLayerTypeStandard, _
                    ApLayer.ApLayerCreation.ApLayerCreationExist, Nothing, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, _
                    ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("ISHEAD", ApField.ApFieldMustExist.ApFieldDontCare, esriFieldType.esriFieldTypeSmallInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISDONE", ApField.ApFieldMustExist.ApFieldDontCare, esriFieldType.esriFieldTypeSmallInteger)
            pApFields.Add(pApField, pApField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            'Subbasin
            pApLayer = cApLayers.Create("Subbasin", True, _
                    ApLayer.ApLayerType.ApLayerTypeStandard, _
                    ApLayer.ApLayerCreation.ApLayerCreationExist)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFieldExist, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            'HMSLink
            pApLayer = cApLayers.Create("HMSLink", False, _
                    ApLayer.ApLayerType.ApLayerTypeStandard, _
                    ApLayer.ApLayerCreation.ApLayerCreationGDB, Nothing, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, _
                    CType(0, ESRI.ArcGIS.Geodatabase.esriFeatureType), False, "HMSLink" & HMSConfig.ProjectID)
            ' HMSLink, like HMSNode below, is declared as a geodatabase layer named with the
            ' project ID as a suffix, and its fields are marked as ones that must be created
            ' rather than found.
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("LINKTYPE", ApField.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeSmallInteger)
            pApFields.Add(pApField, pApField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            'HMSNode
            pApLayer = cApLayers.Create("HMSNode", False, _
                    ApLayer.ApLayerType.ApLayerTypeStandard, _
                    ApLayer.ApLayerCreation.ApLayerCreationGDB, Nothing, _
                    ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                    CType(0, ESRI.ArcGIS.Geodatabase.esriFeatureType), False, "HMSNode" & HMSConfig.ProjectID)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("NODETYPE", ApField.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeSmallInteger)
            pApFields.Add(pApField, pApField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' Each setup value is keyed by a resource string; the map name goes in as the
            ' workspace path and the HMS config node goes in as the config section.
            pDCProjectSetup = New dCollection
            pDCProjectSetup.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ApKey_HelpFileTitle))
            ' The help topic becomes an anchor with spaces turned to underscores. For example,
            ' "GARNEMEX HMS Basin Schematic" gives "#GARNEMEX_HMS_Basin_Schematic".
            pDCProjectSetup.Add(ApConfig.AppPath & ApConfig.helpFileName _
                            & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" _
                            & Replace(Trim(m_helpTopic), " ", "_"), m_progMgr.GetResString(ApConfigWork.ApKeyConstants.ApKey_HelpFileTopic))
            pDCProjectSetup.Add(m_helpTopic, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.ApKey_ToolTipDef))
            pDCProjectSetup.Add(ApConfigBasic.ProgDebugLevel, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.ApKey_DebugFlag))
            pDCProjectSetup.Add(m_map.Name, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.ApKey_WorkspacePath))
            pDCProjectSetup.Add(HMSConfig.HMSConfigNodeName, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.ApKey_ConfigInSection))

            ' The returned dCollection holds the resolved layers at index 0 and, when those are
            ' Nothing, an ApError at index 1.
            Dim cReturn As dCollection = m_progMgr.GetApLayersByCollection(cApLayers, pDCProjectSetup)
            cApLayers = cReturn.GetValue(0)
            If cApLayers Is Nothing Then  'Create error
                Dim pApError As ApError = cReturn.GetValue(1)
                If Not pApError Is Nothing Then
                    ' Error message "20000" is reported as result 1 instead of being thrown, and
                    ' cApLayers is then Nothing.
                    If pApError.Message = "20000" Then
                        nExist = 1
                    Else
                        Throw (New ApplicationException(pApError.GetErrMsg))
                    End If
                Else
                    Throw (New ApplicationException(""))
                End If
            End If

        Catch ex As Exception
            ' Every other failure, including exceptions while building the layer descriptions,
            ' gives 2; cApLayers may then be Nothing or only partly filled.
            nExist = 2
        End Try
        Return nExist
    End Function
    ''' <summary>
    ''' Walks upstream from a river by matching its FROM_NODE to other rivers' TO_NODE. It returns
    ''' True only when every upstream river is in lOIDs and each branch reaches a river with a
    ''' nonzero ISHEAD. nLoops is shared by reference across the whole recursion, so it counts calls
    ''' rather than depth.
    ''' </summary>
    Private Function IsFromHead(ByVal pFeatureRiver As IFeature, _
                                ByVal fcRiver As IFeatureClass, _
                                ByVal lOIDs As List(Of Integer), _
                                ByRef nLoops As Integer) As Boolean

        Dim bIsFromHead As Boolean = True
        Dim pClsCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim nTONODE As Integer
        Dim nOID As Integer
        Dim pQF As IQueryFilter = New QueryFilter
        Try
            nLoops += 1
            ' Once 500 calls have been made, the walk stops and this branch returns its initial
            ' True, which bounds the recursion on very large or looping networks.
            If nLoops >= 500 Then
                Exit Try
            End If
            nTONODE = m_utilsGen.GetValue(pFeatureRiver, "FROM_NODE")
            pQF.WhereClause = "TO_NODE=" & nTONODE
            pClsCursor = fcRiver.Search(pQF, False)
            pFeature = pClsCursor.NextFeature
            ' For example, take river A with FROM_NODE 7 and upstream rivers B (ISHEAD 1) and C
            ' (ISHEAD 0). B is accepted, and C recurses. If no river has TO_NODE equal to C's
            ' FROM_NODE, C returns False here, so A is False too.
            If pFeature Is Nothing Then
                bIsFromHead = False
                Exit Try
            End If
            Do Until pFeature Is Nothing
                nOID = pFeature.OID
                ' An upstream river outside lOIDs ends the scan with False, while one inside lOIDs
                ' with a nonzero ISHEAD is accepted without recursing.
                If lOIDs.Contains(nOID) Then
                    If m_utilsGen.GetValue(pFeature, "ISHEAD") = 0 Then
                        bIsFromHead = IsFromHead(pFeature, fcRiver, lOIDs, nLoops)
                        If Not bIsFromHead Then Exit Do
                    End If
                Else
                    bIsFromHead = False
                    Exit Do
                End If
                pFeature = pClsCursor.NextFeature
            Loop
        Catch ex As Exception
            bIsFromHead = False
        Finally
            ' The IsNot Nothing check covers the early exit at the call limit, where no cursor was
            ' opened.
            If pClsCursor IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pClsCursor)
                pClsCursor = Nothing
            End If
        End Try
        IsFromHead = bIsFromHead
    End Function

#End Region

End Class
