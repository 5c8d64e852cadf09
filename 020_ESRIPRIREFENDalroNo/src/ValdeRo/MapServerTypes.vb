' Declares XML-serializable classes for map service messages in the ValdeRo namespace. The XmlType
' attribute places each class in the ArcGIS 9.3 schema namespace, so XmlSerializer matches them by
' that namespace and type name. Fields is the only class with a member; the others are empty and
' only fix type names and the inheritance chains, such as Ring to Path to Curve to Geometry, that
' derived types follow.
Imports System.Xml.Serialization

Namespace ValdeRo

    ' The message types of the map service that the proxy and its data classes name but that the
    ' tree does not define. Each carries what this code reads of it; the others are named only, so
    ' they stand as plain types of the service's schema namespace, derived as the XmlInclude lists
    ' and Inherits clauses of the generated classes place them.

    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class Fields
        ''' <summary>
        ''' Backing store for FieldArray; it is Nothing until the serializer or a caller sets it.
        ''' </summary>
        Private fieldArrayField() As Field
        ''' <summary>
        ''' Serializes as a FieldArray wrapper element with one unqualified Field element per entry;
        ''' an empty array writes an empty wrapper, and Nothing writes no wrapper.
        ''' </summary>
        <XmlArray(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), XmlArrayItem("Field", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property FieldArray() As Field()
            Get
                Return Me.fieldArrayField
            End Get
            Set(ByVal value As Field())
                Me.fieldArrayField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' These classes have no members, so the serializer writes or reads only the element itself,
    ''' and any child content is not kept on reading.
    ''' </summary>
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class MapDescription
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class LayerDescription
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class PropertySet
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class SpatialReference
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class Color
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class Symbol
    End Class
    ''' <summary>
    ''' LineSymbol and FillSymbol both derive from Symbol, so a value typed Symbol can be either
    ''' one.
    ''' </summary>
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class LineSymbol
        Inherits Symbol
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class FillSymbol
        Inherits Symbol
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class Element
    End Class
    ''' <summary>
    ''' GraphicElement derives from Element.
    ''' </summary>
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class GraphicElement
        Inherits Element
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class ScaleBar
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class FIDSet
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class RecordSet
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class TileCacheInfo
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class SQLSyntaxInfo
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class MapServerRelationship
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class MapServerLegendInfo
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class MapServerHyperlink
    End Class
    ''' <summary>
    ''' CenterAndScale is a kind of MapArea.
    ''' </summary>
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class CenterAndScale
        Inherits MapArea
    End Class
    ''' <summary>
    ''' Both coded value domain forms derive from Domain.
    ''' </summary>
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class CodedValueDomain
        Inherits Domain
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class BitMaskCodedValueDomain
        Inherits Domain
    End Class

    ''' <summary>
    ''' PointN derives from Point, and EnvelopeN below it derives from Envelope.
    ''' </summary>
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class PointN
        Inherits Point
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class EnvelopeN
        Inherits Envelope
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class MultiPatchB
        Inherits MultiPatch
    End Class
    ''' <summary>
    ''' Multipoint sits directly under Geometry, with MultipointN and MultipointB derived from it.
    ''' </summary>
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class Multipoint
        Inherits Geometry
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class MultipointN
        Inherits Multipoint
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class MultipointB
        Inherits Multipoint
    End Class
    ''' <summary>
    ''' Curve is the base of paths, polycurves and segments.
    ''' </summary>
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class Curve
        Inherits Geometry
    End Class
    ''' <summary>
    ''' Inside this namespace the unqualified name Path refers to this class rather than to
    ''' System.IO.Path.
    ''' </summary>
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class Path
        Inherits Curve
    End Class
    ''' <summary>
    ''' Ring, TriangleStrip and TriangleFan all derive from Path, so each is also a Curve and a
    ''' Geometry.
    ''' </summary>
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class Ring
        Inherits Path
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class TriangleStrip
        Inherits Path
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class TriangleFan
        Inherits Path
    End Class
    ''' <summary>
    ''' Polyline and Polygon both derive from Polycurve, and each has N and B forms derived from it.
    ''' </summary>
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class Polycurve
        Inherits Curve
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class Polyline
        Inherits Polycurve
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class PolylineN
        Inherits Polyline
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class PolylineB
        Inherits Polyline
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class Polygon
        Inherits Polycurve
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class PolygonN
        Inherits Polygon
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class PolygonB
        Inherits Polygon
    End Class
    ''' <summary>
    ''' Line, CircularArc, EllipticArc and BezierCurve all derive from Segment, which is itself a
    ''' Curve.
    ''' </summary>
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class Segment
        Inherits Curve
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class Line
        Inherits Segment
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class CircularArc
        Inherits Segment
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class EllipticArc
        Inherits Segment
    End Class
    <XmlType([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")> Public Class BezierCurve
        Inherits Segment
    End Class

End Namespace
