' Models one polygon patch read from a feature, together with its child patches and the connection
' points that join it to neighbours. Connection points come from features carrying IN_FID,
' NEAR_FID and NEAR_DIST values. UpdateRelatedPoint pairs each point with its mirror point,
' UpdateSubPatchRelatedPoints gives each child the points whose In_FID is that child's OID, and
' UpdateRelatedPatchIDs records neighbour ids on the children. The IsDone flags on points are
' shared state that the counting and sorting properties read. Because lPatchesSorted is cached on
' first read, UpdateRelatedPatchIDs should run before it.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ADF

''' <summary>
''' Define the class for a single patch
''' </summary>
''' <remarks>A patch holds its sub-patches and connection points</remarks>
Public Class ApFPatch
#Region "inner class"
    ''' <summary>
    ''' A connection point on a patch boundary, where In_FID is the patch it sits on and Near_FID is
    ''' the neighbouring patch it faces.
    ''' </summary>
    Public Class ApConnPoint
        Public pPoint As IPoint
        Public OID As Integer
        Public In_FID As Integer
        Public Near_FID As Integer
        Public Near_DIST As Double
        ''' <summary>
        ''' Set by UpdateRelatedPoint to the point with the same two ids swapped, or Nothing when no
        ''' such point is loaded.
        ''' </summary>
        Public RelatedPoint As ApConnPoint
        Public ValueSum As Double
        Public pPoly As IPolygon
        Public IsDone As Boolean = False

        ''' <summary>
        ''' Near_FID and Near_DIST keep their default of 0 with this constructor.
        ''' </summary>
        Public Sub New(ByVal pPointIn As IPoint, ByVal OIDIn As Integer, ByVal in_FIDIn As Integer)
            pPoint = pPointIn
            OID = OIDIn
            In_FID = in_FIDIn
            RelatedPoint = Nothing
        End Sub

        ''' <summary>
        ''' The feature's shape must be a point, and its fields must include IN_FID, NEAR_FID and
        ''' NEAR_DIST.
        ''' </summary>
        Public Sub New(ByVal pFeature As IFeature)
            pPoint = pFeature.ShapeCopy
            OID = pFeature.OID
            In_FID = CInt(pFeature.Value(pFeature.Fields.FindField("IN_FID")))
            Near_FID = CInt(pFeature.Value(pFeature.Fields.FindField("NEAR_FID")))
            Near_DIST = CDbl(pFeature.Value(pFeature.Fields.FindField("NEAR_DIST")))
        End Sub
    End Class
#End Region

    Public pPoly As IPolygon
    Public ZoneID As Integer
    Public OID As Integer
    Public ValidCount As Integer
    Public ValueSum As Double
    Public MinPatchVolume As Double
    Public IsDone As Boolean = False
    Public RemainderSaved As Boolean = False

    ''' <summary>
    ''' These two backing fields are overwritten on every read of their properties, so they only
    ''' hold the most recent result.
    ''' </summary>
    Private m_NotDoneCount As Integer
    Private m_RelatedNodeDoneCount As Integer
    Private m_RelatedPatchCount As Integer = 0
    Private m_lRelatedPatchIDs As List(Of Integer)
    Private m_lPatches As IList(Of ApFPatch)
    Private m_lConnPoints As List(Of ApConnPoint)
    Private m_lPatchesSorted As List(Of ApFPatch)

    ''' <summary>
    ''' Counts links where neither end is finished. For example, given an undone point with an
    ''' undone partner, an undone point with no partner and a done point, the result is 1.
    ''' </summary>
    ReadOnly Property RelatedNodeNotDoneCount As Integer
        Get
            m_RelatedNodeDoneCount = 0
            For Each pPoint As ApConnPoint In lConnPoints
                If pPoint.IsDone = False AndAlso Not pPoint.RelatedPoint Is Nothing Then
                    If pPoint.RelatedPoint.IsDone = False Then
                        m_RelatedNodeDoneCount += 1
                    End If
                End If
            Next
            Return m_RelatedNodeDoneCount
        End Get
    End Property

    ''' <summary>
    ''' Recurses through the child patches and only drops references, so connection point objects
    ''' shared with children are left as they are.
    ''' </summary>
    Public Sub Dispose()
        pPoly = Nothing
        If Not m_lPatches Is Nothing Then
            For Each p As ApFPatch In m_lPatches
                p.Dispose()
            Next
        End If

        m_lPatches = Nothing
        m_lConnPoints = Nothing
        m_lPatchesSorted = Nothing
        m_lRelatedPatchIDs = Nothing
    End Sub

    ReadOnly Property lPatchesSortedByNotDone As List(Of ApFPatch)
        Get
            ' Recomputed on every read and ascending, so the child with the fewest unfinished
            ' points comes first.
            Return (From l As ApFPatch In lPatches Order By l.NotDoneCount Select l).ToList
        End Get
    End Property

    ReadOnly Property lPatchesSortedByRelatedNodeNotDone As List(Of ApFPatch)
        Get
            Return (From l As ApFPatch In lPatches Order By l.RelatedNodeNotDoneCount Select l).ToList
        End Get
    End Property


    ReadOnly Property lPatchesSortedByVolumeRatio As List(Of ApFPatch)
        Get
            Return (From l As ApFPatch In lPatches Order By l.VolumeRatio Select l).ToList
        End Get
    End Property

    ''' <summary>
    ''' Computed as ValueSum / (point count × MinPatchVolume). For example, ValueSum 300 with 2
    ''' points and MinPatchVolume 50 gives 3. With no points the raw ValueSum is returned, and a
    ''' MinPatchVolume of 0 yields Infinity or NaN from Double division.
    ''' </summary>
    ReadOnly Property VolumeRatio As Double
        Get
            Dim iRatio As Double = ValueSum
            If lConnPoints.Count > 0 Then
                iRatio = ValueSum / (lConnPoints.Count * MinPatchVolume)
            End If
            Return iRatio
        End Get
    End Property

    ReadOnly Property lPatchesSorted As List(Of ApFPatch)
        Get
            ' Built once and kept, so later changes to the children's related ids are not
            ' reflected in the order.
            If m_lPatchesSorted Is Nothing Then
                m_lPatchesSorted = (From l As ApFPatch In lPatches Order By l.RelatedPatchCount Select l).ToList
            End If

            Return m_lPatchesSorted
        End Get
    End Property

    ''' <summary>
    ''' Pairs each point with its reverse link. A point with In_FID 4 and Near_FID 7 is matched to
    ''' the point with In_FID 7 and Near_FID 4. Both directions must be in this patch's list, and
    ''' the search is linear for each point.
    ''' </summary>
    Public Sub UpdateRelatedPoint()
        Dim pPoint As ApConnPoint
        Dim pPointRelated As ApConnPoint
        For Each pPointRelated In lConnPoints
            pPoint = GetPointByIN_NEAR_FID(pPointRelated.Near_FID, pPointRelated.In_FID)
            pPointRelated.RelatedPoint = pPoint
        Next
    End Sub

    Public Sub UpdateSubPatchRelatedPoints()
        For Each pSubPatch As ApFPatch In lPatches
            ' Each child receives a new list, but the elements are the parent's objects, so IsDone
            ' set through a child is also seen by the parent.
            pSubPatch.lConnPoints = (From l As ApConnPoint In lConnPoints Where l.In_FID = pSubPatch.OID Select l).ToList
        Next
    End Sub

    ''' <summary>
    ''' Returns the first point with this OID, or Nothing if none has it.
    ''' </summary>
    Public Function GetPointByOID(ByVal iOID As Integer) As ApConnPoint
        Dim pPoint As ApConnPoint
        For Each pPoint In lConnPoints
            If pPoint.OID = iOID Then
                Return pPoint
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Matches the first argument against In_FID and the second against Near_FID, and returns the
    ''' first hit or Nothing.
    ''' </summary>
    Public Function GetPointByIN_NEAR_FID(ByVal IN_FID As Integer, ByVal NEAR_FID As Integer) As ApConnPoint
        For Each pPoint As ApConnPoint In lConnPoints
            If pPoint.In_FID = IN_FID AndAlso pPoint.Near_FID = NEAR_FID Then
                Return pPoint
            End If
        Next
        Return Nothing
    End Function

    Public ReadOnly Property NotDoneCount As Integer
        Get
            m_NotDoneCount = 0
            For Each p As ApConnPoint In lConnPoints
                If p.IsDone = False Then
                    m_NotDoneCount += 1
                End If
            Next
            Return m_NotDoneCount
        End Get
    End Property

    ReadOnly Property RelatedPatchCount As Integer
        Get
            ' Duplicates are counted, since UpdateRelatedPatchIDs appends one id per connection
            ' point.
            Return lRelatedPatchIDs.Count
        End Get
    End Property

    Public Property lRelatedPatchIDs As List(Of Integer)
        Set(ByVal value As List(Of Integer))
            m_lRelatedPatchIDs = value
        End Set
        Get
            If m_lRelatedPatchIDs Is Nothing Then
                m_lRelatedPatchIDs = New List(Of Integer)
            End If
            Return m_lRelatedPatchIDs
        End Get
    End Property

    Public Property lPatches As List(Of ApFPatch)
        Set(ByVal value As List(Of ApFPatch))
            m_lPatches = value
        End Set
        Get
            If m_lPatches Is Nothing Then
                m_lPatches = New List(Of ApFPatch)
            End If
            ' The cast relies on the setter only ever storing a List, even though the field is
            ' typed as IList.
            Return CType(m_lPatches, List(Of ApFPatch))
        End Get
    End Property

    Public Property lConnPoints As List(Of ApConnPoint)
        Set(ByVal value As List(Of ApConnPoint))
            m_lConnPoints = value
        End Set
        Get
            If m_lConnPoints Is Nothing Then
                m_lConnPoints = New List(Of ApConnPoint)
            End If
            Return m_lConnPoints
        End Get
    End Property

    ''' <summary>
    ''' Prepending "" turns a null or DBNull value into text, and a failed TryParse leaves
    ''' ValidCount or ValueSum at 0.
    ''' </summary>
    Public Sub New(ByVal pFeature As IFeature, ByVal iZoneID As Integer, ByVal MinVolumeIn As Double)

        MinPatchVolume = MinVolumeIn
        pPoly = pFeature.ShapeCopy
        ZoneID = iZoneID
        OID = pFeature.OID

        Dim fID As Integer
        fID = pFeature.Fields.FindField("IsValid")
        If fID >= 0 Then
            Integer.TryParse("" & pFeature.Value(fID), ValidCount)
        End If

        fID = pFeature.Fields.FindField("ValueSum")
        If fID >= 0 Then
            Double.TryParse("" & pFeature.Value(fID), ValueSum)
        End If
    End Sub

    ''' <summary>
    ''' ZoneID falls back to the feature OID when the field is missing or unparsable, while the
    ''' patch's own OID field stays 0 with this constructor.
    ''' </summary>
    Public Sub New(ByVal pFeature As IFeature, ByVal MinVolumeIn As Double)
        pPoly = pFeature.ShapeCopy
        MinPatchVolume = MinVolumeIn
        Dim fID As Integer
        fID = pFeature.Fields.FindField("ZoneID")
        If fID >= 0 Then
            If Not Integer.TryParse("" & pFeature.Value(fID), ZoneID) Then
                ZoneID = pFeature.OID
            End If
        Else
            ZoneID = pFeature.OID

        End If

        fID = pFeature.Fields.FindField("IsValid")
        If fID >= 0 Then
            Integer.TryParse("" & pFeature.Value(fID), ValidCount)
        End If

        fID = pFeature.Fields.FindField("ValueSum")
        If fID >= 0 Then
            Double.TryParse("" & pFeature.Value(fID), ValueSum)
        End If
    End Sub

    ''' <summary>
    ''' Linear search of the children that returns the first match or Nothing.
    ''' </summary>
    Public Function GetPatchByOID(ByVal OID As Integer) As ApFPatch
        For Each pFPatch As ApFPatch In lPatches
            If pFPatch.OID = OID Then
                Return pFPatch
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Each point whose In_FID names a child adds its Near_FID to that child, and points with no
    ''' matching child are skipped. Calling this again appends the same ids a second time.
    ''' </summary>
    Public Sub UpdateRelatedPatchIDs()
        Dim pPointRelated As ApConnPoint
        Dim pPatchRelated As ApFPatch
        For Each pPointRelated In lConnPoints
            pPatchRelated = GetPatchByOID(pPointRelated.In_FID)
            If Not pPatchRelated Is Nothing Then
                pPatchRelated.lRelatedPatchIDs.Add(pPointRelated.Near_FID)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Holds two points and works out their planar distance on demand, using -1 to mean not yet
    ''' computed.
    ''' </summary>
    Public Class ApPointsPair
        Private pPointFrom As IPoint
        Private pPointTo As IPoint
        Private mDist As Double = -1

        Public Sub New()

        End Sub
        Public Property Distance() As Double
            Get
                ' Computed once both points are set. For example, (0,0) to (3,4) gives 5. A value
                ' set directly is kept until either point changes.
                If mDist < 0 AndAlso Not pPointFrom Is Nothing AndAlso Not pPointTo Is Nothing Then
                    mDist = Math.Sqrt((pPointTo.X - pPointFrom.X) * (pPointTo.X - pPointFrom.X) + (pPointTo.Y - pPointFrom.Y) * (pPointTo.Y - pPointFrom.Y))
                End If
                Return mDist
            End Get
            Set(ByVal value As Double)
                mDist = value
            End Set
        End Property

        Public Property PointFrom() As IPoint
            Get
                Return pPointFrom
            End Get
            Set(ByVal value As IPoint)
                pPointFrom = value
                ' Changing an endpoint clears the cached distance so that the next read recomputes
                ' it.
                mDist = -1
            End Set
        End Property

        Public Property PointTo() As IPoint
            Get
                Return pPointTo
            End Get
            Set(ByVal value As IPoint)
                pPointTo = value
                mDist = -1
            End Set
        End Property
    End Class
End Class
