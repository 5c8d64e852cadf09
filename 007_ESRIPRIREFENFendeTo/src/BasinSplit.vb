' Adds an ArcMap command that, when clicked, checks that the document is saved and that the
' BrinoDor.xml configuration loads, resolves a help topic once, and then calls doSplitBasin under
' a changed cursor before refreshing the view. updateWshNextDownID links a river to the watershed
' polygon that holds its midpoint. It then passes that watershed's HydroID to the upstream and,
' optionally, downstream watersheds. getHtRivers gathers river features into hashtables keyed by
' OID, optionally only those inside a polygon. FindLayers resolves the required map layers through
' the shared program manager and reads m_map and m_helpTopic, so it depends on OnClick having set
' them first.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.system

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.PRIREFEN.ApFramework

<ComClass(BasinSplit.ClassId, BasinSplit.InterfaceId, BasinSplit.EventsId)> _
Partial Public Class BasinSplit
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "6FD9F930-E50D-43D4-8666-4B7A20530DD1"
    Public Const InterfaceId As String = "6AA58CE9-2790-43E8-B4AF-403E2B135CA9"
    Public Const EventsId As String = "95131621-3C92-4F3C-A0D6-FB701760CB3C"
#End Region

#Region "class members"

    ''' <summary>
    ''' m_app is set once in OnCreate from the hook; the document, map, view and cursor fields are
    ''' re-read on every click so they follow the current focus map.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' Empty until the first click resolves it; it is then reused by later clicks and by the help
    ''' link built in FindLayers.
    ''' </summary>
    Private m_helpTopic As String
    ''' <summary>
    ''' Shared helper used for HydroID reads, field writes, colours and the debug graphics drawn on
    ''' the map.
    ''' </summary>
    Private m_utilsGen As New ApUtilsGen

#End Region

#Region "Methods"
    ''' <summary>
    ''' A COM-registered class needs a public parameterless constructor, so all setup is left to
    ''' OnCreate.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The hook is the hosting application; the command's name joins category and caption, e.g. the
    ''' tools category value followed by "_Split Basin at Confluences". The configuration load here
    ''' only supplies the help file name, and its result is not checked; OnClick loads it again and
    ''' does check it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "Split Basin at Confluences"
        m_message = "Split Basin at Confluences"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption

        Call ApConfig.initConfig("BrinoDor.xml", False)
        m_helpFile = ApConfig.helpFileName
    End Sub

    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The focus map object also implements IActiveView, so this assignment is a COM
            ' interface cast and not a separate object.
            m_activeview = m_map
            m_mousecursor = New MouseCursor

            Dim OK As Boolean
            Dim msgStr As String = ""

            ' check if data is saved and has data frames with proper recognition
            If (Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app)) Then
                msgStr = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(msgStr, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' Reloaded on every click so a configuration that fails to load stops the command
            ' before any layer is touched.
            If Not (ApConfig.initConfig("BrinoDor.xml", False)) Then
                msgStr = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(msgStr, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' Looked up only once per command instance; an empty configuration value falls back to
            ' the caption, so the topic is never left blank.
            If m_helpTopic = "" Then
                m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "BasinSplit", ApConfigWork.apProgMgr.GetResString(102))
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            End If

            m_mousecursor.SetCursor(2)

            ' The view is refreshed whatever doSplitBasin returns.
            OK = doSplitBasin()
            m_activeview.Refresh()

        Catch ex As Exception
            ' Exceptions whose message is exactly "20000" (compared as text, ignoring case) end
            ' the command silently; every other message is shown to the user.
            If (StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0) Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Finds the watershed containing the midpoint of pRiver and stores its HydroID in the river's
    ''' DRAINID. Every watershed holding the midpoint of a river whose NEXTDOWNID equals this
    ''' river's HydroID then gets this watershed's HydroID as its NEXTDOWNID. Example: river 12 lies
    ''' in watershed 40, and river 10, which has NEXTDOWNID 12, lies in watershed 38, so watershed
    ''' 38 gets NEXTDOWNID 40. Errors are swallowed, and the shown code always returns 0.
    ''' </summary>
    Private Overloads Function updateWshNextDownID(ByVal pRiver As IFeature, ByVal pFCRiver As IFeatureClass, ByVal pFCWater As IFeatureClass, _
                                       Optional ByVal hydroIDFld As String = "HYDROID", Optional ByVal nextDownIDFld As String = "NEXTDOWNID", _
                                       Optional ByVal bSetThisNextDownID As Boolean = False) As Integer
        Dim pFCursor As IFeatureCursor = Nothing
        Dim pFCursorWater As IFeatureCursor = Nothing
        Dim pFeature As IFeature
        Dim pFeatureWater As IFeature
        Dim pFeatureWater1 As IFeature

        Dim pQFilter As IQueryFilter
        Dim pLine As IPolyline
        Dim pLine1 As IPolyline
        Dim pPnt As IPoint
        Dim pPnt1 As IPoint
        Dim pSFilter As ISpatialFilter
        Dim pPoly As IPolygon
        Dim fieldIndex As Integer
        Dim riverID As Integer
        Dim waterID As Integer
        Dim riverID1 As Integer
        Dim pRGBColor As IRgbColor

        updateWshNextDownID = 0

        ' Optional defaults only apply when an argument is omitted, so an explicitly passed empty
        ' string is also mapped back to the standard field names here.
        If nextDownIDFld = "" Then nextDownIDFld = "NEXTDOWNID"
        If hydroIDFld = "" Then hydroIDFld = "HYDROID"

        Try
            ' Blue, used only for the debug markers drawn further down.
            pRGBColor = m_utilsGen.GetRGBColor(0, 0, 255)

            riverID = m_utilsGen.GetHydroID(pRiver, hydroIDFld)

            pLine = pRiver.ShapeCopy
            pPnt = New PointClass
            ' With asRatio True, 0.5 is the point halfway along the line's length. A point there
            ' stays off the endpoints that rivers share at confluences, which usually fall on
            ' watershed boundaries where a Within test would fail.
            pLine.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPnt)

            pSFilter = New SpatialFilter
            pSFilter.Geometry = pPnt
            pSFilter.GeometryField = pFCWater.ShapeFieldName
            pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
            pFCursorWater = pFCWater.Search(pSFilter, True)
            pFeatureWater = pFCursorWater.NextFeature

            ' If no watershed contains the midpoint, pFeatureWater is Nothing and this line
            ' throws, so nothing at all is updated for this river.
            pPoly = pFeatureWater.ShapeCopy
            waterID = m_utilsGen.GetHydroID(pFeatureWater, hydroIDFld)

            Call m_utilsGen.SetValue(pRiver, "DRAINID", waterID)
            pRiver.Store()

            ' The cursor is released before the next search, since each open COM cursor holds
            ' database resources.
            Marshal.ReleaseComObject(pFCursorWater)

            ' check if "NEXTDOWNID" field exists in pFeatureWater
            fieldIndex = pFeatureWater.Fields.FindField(nextDownIDFld)

            ' The NEXTDOWNID updates run only when the watershed class has that field; DRAINID on
            ' the river has already been written either way.
            If fieldIndex >= 0 Then

                pQFilter = New QueryFilter
                ' The ID is appended as a bare number, e.g. "NEXTDOWNID=12", which selects the
                ' rivers draining directly into this one.
                pQFilter.WhereClause = nextDownIDFld & "=" & riverID
                pFCursor = pFCRiver.Search(pQFilter, False)

                pFeature = pFCursor.NextFeature
                While Not (pFeature Is Nothing)

                    pLine1 = pFeature.ShapeCopy
                    pPnt1 = New PointClass
                    pLine1.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPnt1)

                    ' The same spatial filter is reused; only its geometry changes to the upstream
                    ' river's midpoint.
                    pSFilter.Geometry = pPnt1
                    pSFilter.GeometryField = pFCWater.ShapeFieldName
                    pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
                    pFCursorWater = pFCWater.Search(pSFilter, True)

                    pFeatureWater1 = pFCursorWater.NextFeature
                    While Not (pFeatureWater1 Is Nothing)
                        Call m_utilsGen.SetValue(pFeatureWater1, nextDownIDFld, waterID)
                        pFeatureWater1.Store()

                        pFeatureWater1 = pFCursorWater.NextFeature
                    End While

                    Marshal.ReleaseComObject(pFCursorWater)

                    pFeature = pFCursor.NextFeature
                End While

                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing

                ' set the "NEXTDOWNID" value of this watershed as well
                If bSetThisNextDownID = True Then

                    ' Downstream step: the river's own NEXTDOWNID names the next river, e.g. 15.
                    ' The watershed holding river 15's midpoint, say 41, then becomes this
                    ' watershed's NEXTDOWNID.
                    riverID1 = m_utilsGen.GetValue(pRiver, nextDownIDFld)
                    pQFilter.WhereClause = hydroIDFld & "=" & riverID1
                    pFCursor = pFCRiver.Search(pQFilter, False)

                    pFeature = pFCursor.NextFeature
                    If Not pFeature Is Nothing Then
                        pLine1 = pFeature.ShapeCopy
                        pPnt1 = New PointClass
                        pLine1.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPnt1)

                        ' At any non-zero debug level, the midpoint and the found watershed are
                        ' drawn on the map so the spatial match can be checked visually.
                        If ApConfigBasic.ProgDebugLevel <> 0 Then
                            Call m_utilsGen.AddGraphicPoint(pPnt1, m_map, 6, pRGBColor)
                        End If

                        pSFilter.Geometry = pPnt1
                        pSFilter.GeometryField = pFCWater.ShapeFieldName
                        pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
                        pFCursorWater = pFCWater.Search(pSFilter, False)

                        pFeatureWater1 = pFCursorWater.NextFeature
                        If Not pFeatureWater1 Is Nothing Then
                            waterID = m_utilsGen.GetHydroID(pFeatureWater1, hydroIDFld)
                            Call m_utilsGen.SetValue(pFeatureWater, nextDownIDFld, waterID)
                            pFeatureWater.Store()
                            If ApConfigBasic.ProgDebugLevel <> 0 Then
                                Call m_utilsGen.AddGraphicPolygon(pFeatureWater1.ShapeCopy, m_map, , , , , pRGBColor)
                            End If
                        End If
                    End If
                End If

            End If

        Catch ex As Exception

        Finally
            ' Runs on both success and error paths, so no cursor stays open after the function
            ' returns.
            If Not pFCursorWater Is Nothing Then Marshal.ReleaseComObject(pFCursorWater)
            If Not pFCursor Is Nothing Then Marshal.ReleaseComObject(pFCursor)
            pFCursorWater = Nothing
            pFCursor = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads every feature from pFCursor and adds it to htRivers under its OID. The same OID goes
    ''' into htOrders with the value -1. When pPoly is given, only rivers whose midpoint lies inside
    ''' it are kept. Returns the number kept, or -1 on any error. htRivers is cleared first but
    ''' htOrders is not, so an OID already in htOrders makes Add throw and the result becomes -1.
    ''' The cursor is always released here and must not be used by the caller afterwards.
    ''' </summary>
    Private Overloads Function getHtRivers(ByVal pFCursor As IFeatureCursor, ByRef htRivers As Hashtable, ByRef htOrders As Hashtable, _
                                           Optional ByVal pPoly As IPolygon = Nothing) As Integer
        Dim pFeature As IFeature
        Dim pRelOp As IRelationalOperator
        Dim bRiver As Boolean

        Try
            If Not pPoly Is Nothing Then
                ' The polygon is used through IRelationalOperator so Contains can test each
                ' river's midpoint.
                pRelOp = pPoly
            End If

            getHtRivers = 0

            htRivers.Clear()

            pFeature = pFCursor.NextFeature
            While Not pFeature Is Nothing
                bRiver = True
                If Not (pPoly Is Nothing) Then

                    ' check if river is in polygon
                    Dim pPoly1 As IPolyline
                    Dim pPnt1 As IPoint
                    pPoly1 = pFeature.ShapeCopy
                    pPnt1 = New PointClass
                    ' Same halfway-point rule as in updateWshNextDownID, so a river crossing the
                    ' polygon edge is kept only if its midpoint is inside.
                    pPoly1.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPnt1)
                    If Not pRelOp.Contains(pPnt1) Then
                        bRiver = False
                    End If

                End If

                If bRiver = True Then

                    getHtRivers = getHtRivers + 1
                    htRivers.Add(pFeature.OID, pFeature)
                    htOrders.Add(pFeature.OID, -1)

                End If

                pFeature = pFCursor.NextFeature
            End While

        Catch ex As Exception
            getHtRivers = -1


        Finally
            If Not pFCursor Is Nothing Then Marshal.ReleaseComObject(pFCursor)
            pFCursor = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 when the layers resolve and 2 on any failure. The error message thrown below is
    ''' discarded by the catch, so callers see only the code. On success, m_aplayers holds the layer
    ''' set returned by the program manager, not the one built here.
    ''' </summary>
    Private Function FindLayers(ByRef m_aplayers As Object) As Integer
        Dim ap_fields As ApFields
        Dim ap_field As ApField
        Dim pApError As ApError
        Dim pObjectList As dCollection, pApObjects As dCollection
        Dim tmpLayer As ApLayer


        ' Any non-zero program debug level is passed on as 1.
        Dim debugLevel As Integer = IIf(ApConfigBasic.ProgDebugLevel = 0, 0, 1)

        Dim nError As Integer = 0
        Try

            m_aplayers = New ApLayers

            ' The five layers must already exist in the map and are never created (the split reads StreamLink too).
            tmpLayer = m_aplayers.Create("FlowDirGrid", True, ApLayer.ApLayerType.apGridLayer, ApLayer.ApLayerCreation.apLayerNoCreate) : m_aplayers.Add(tmpLayer, tmpLayer.TagName)
            ' Each layer is created with apLayerNoCreate and added under its tag name, which is
            ' how the program manager matches it to a map layer.
            tmpLayer = m_aplayers.Create("StreamLink", True, ApLayer.ApLayerType.apGridLayer, ApLayer.ApLayerCreation.apLayerNoCreate) : m_aplayers.Add(tmpLayer, tmpLayer.TagName)
            tmpLayer = m_aplayers.Create("ProjectPoint", True, ApLayer.ApLayerType.apFeatureLayer, ApLayer.ApLayerCreation.apLayerNoCreate) : m_aplayers.Add(tmpLayer, tmpLayer.TagName)
            tmpLayer = m_aplayers.Create("River", True, ApLayer.ApLayerType.apFeatureLayer, ApLayer.ApLayerCreation.apLayerNoCreate) : m_aplayers.Add(tmpLayer, tmpLayer.TagName)
            tmpLayer = m_aplayers.Create("Subbasin", True, ApLayer.ApLayerType.apFeatureLayer, ApLayer.ApLayerCreation.apLayerNoCreate) : m_aplayers.Add(tmpLayer, tmpLayer.TagName)

            ' now build the fields
            ap_fields = New ApFields
            ' Integer field of width 8 that must be created; the string field below gets width 24
            ' and STATUS width 4.
            ap_field = ap_fields.Create("HIDORG", ApField.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeInteger, "HIDORG", "HIDORG", 8, 0, "HIDORG")
            ap_fields.Add(ap_field, ap_field.TagName)

            ap_field = ap_fields.Create("HIDNEW", ApField.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeInteger, "HIDNEW", "HIDNEW", 8, 0, "HIDNEW")
            ap_fields.Add(ap_field, ap_field.TagName)

            ap_field = ap_fields.Create("STATUS", ApField.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeInteger, "STATUS", "STATUS", 4, 0, "STATUS")
            ap_fields.Add(ap_field, ap_field.TagName)

            ap_field = ap_fields.Create("DATETIME", ApField.ApFieldMustExist.apFieldMustCreate, esriFieldType.esriFieldTypeString, "DATETIME", "DATETIME", 24, 0, "DATETIME")
            ap_fields.Add(ap_field, ap_field.TagName)

            ' now get the layers
            pObjectList = New dCollection
            ' Each entry is keyed by a resource string that the program manager reads back when it
            ' resolves the layers.
            pObjectList.Add(m_caption, ApConfigWork.apProgMgr.GetResString(101))
            ' Builds a compiled-help link whose anchor is the topic with spaces turned to
            ' underscores, e.g. "Split Basin at Confluences" becomes
            ' "#Split_Basin_at_Confluences".
            pObjectList.Add(ApConfig.AppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfigWork.apProgMgr.GetResString(135))
            pObjectList.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(102))
            pObjectList.Add(debugLevel, ApConfigWork.apProgMgr.GetResString(105))
            pObjectList.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(103))
            pObjectList.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(131))

            pApObjects = ApConfigWork.apProgMgr.GetApLayersByCollection(m_aplayers, pObjectList)
            ' A missing layer set in the result means resolution failed; the error object, when
            ' present, supplies the message.
            m_aplayers = pApObjects.GetValue(CStr(ApLayers.ApLayerNotThere.apApRGBLayersError))
            If m_aplayers Is Nothing Then
                pApError = pApObjects.GetValue(CStr(ApLayers.ApLayerNotThere.apApErrorObject))
                If Not pApError Is Nothing Then
                    Throw New ApplicationException(pApError.GetErrMsg)
                Else
                    Throw New ApplicationException("")
                End If

            End If

        Catch ex As Exception
            nError = 2
        End Try

        Return nError

    End Function


#End Region


End Class
