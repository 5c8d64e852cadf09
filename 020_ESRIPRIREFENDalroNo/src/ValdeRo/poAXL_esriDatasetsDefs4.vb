' Defines plain data classes that System.Xml.Serialization turns to and from XML under one shared
' XML namespace: a key/value pair, attribute filters, query and spatial filters, and a geometry
' hierarchy. The classes hold no logic; every property reads or writes one private field, so all
' behaviour comes from the serialization attributes. Polymorphism works through
' XmlIncludeAttribute: a member typed as a base class such as Geometry, FilterDef or Envelope is
' written with an xsi:type naming the runtime subclass, and that subclass must appear in the
' base's include list. Option Strict Off allows late-bound use of the Object-typed Value.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ValdeRo
	
	''' <summary>
	''' A single key/value entry. Because Value is typed Object, the serializer writes an xsi:type
	''' for the runtime type of the value and uses it to pick the type when reading back. A type it
	''' does not know makes serialization fail.
	''' </summary>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0")>  _
	<System.SerializableAttribute()>  _
	<System.Diagnostics.DebuggerStepThroughAttribute()>  _
	<System.ComponentModel.DesignerCategoryAttribute("code")>  _
	<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
	Public Class PropertySetProperty
		
		''' <summary>
		''' Written as an unqualified Key element. A Nothing key is left out of the output rather
		''' than written empty.
		''' </summary>
		Private keyField As String
		
		''' <summary>
		''' May hold any serializable value, including Nothing.
		''' </summary>
		Private valueField As Object
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property Key() As String
			Get
				Return Me.keyField
			End Get
			Set
				Me.keyField = value
			End Set
		End Property
		
		''' <summary>
		''' IsNullable makes a Nothing value appear as an empty element marked xsi:nil instead of
		''' being dropped. Readers therefore always find a Value element for each pair.
		''' </summary>
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
		Public Property Value() As Object
			Get
				Return Me.valueField
			End Get
			Set
				Me.valueField = value
			End Set
		End Property
	End Class
	
	''' <summary>
	''' Abstract root for attribute filters. The serializer can never create a FilterDef directly,
	''' so each element read into a FilterDef slot needs an xsi:type naming XMLFilterDef, the only
	''' subtype listed here.
	''' </summary>
	<System.Xml.Serialization.XmlIncludeAttribute(GetType(XMLFilterDef)),  _
	 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
	Public MustInherit Class FilterDef
		
	End Class
	
	''' <summary>
	''' The concrete filter definition: a field name with an expression string. The expression text
	''' is stored and sent unchanged, with no parsing or checks.
	''' </summary>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
	Public Class XMLFilterDef
		Inherits FilterDef
		
		Private fieldNameField As String
		
		''' <summary>
		''' Free text of any length; a Nothing value simply leaves out the Expression element.
		''' </summary>
		Private expressionField As String
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property FieldName() As String
			Get
				Return Me.fieldNameField
			End Get
			Set
				Me.fieldNameField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property Expression() As String
			Get
				Return Me.expressionField
			End Get
			Set
				Me.expressionField = value
			End Set
		End Property
	End Class
	
	''' <summary>
	''' Describes which rows and fields a query returns. The include of SpatialFilter lets a
	''' property declared as QueryFilter carry the spatial subclass, which the serializer marks with
	''' xsi:type.
	''' </summary>
	<System.Xml.Serialization.XmlIncludeAttribute(GetType(SpatialFilter)),  _
	 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
	Public Class QueryFilter
		
		Private subFieldsField As String
		
		Private whereClauseField As String
		
		Private spatialReferenceFieldNameField As String
		
		''' <summary>
		''' A Double value type with no matching Specified flag, so it is always written. A filter
		''' that never set it sends 0.
		''' </summary>
		Private resolutionField As Double
		
		''' <summary>
		''' Declared as the SpatialReference base type, so the actual subtype is written through
		''' xsi:type like the other polymorphic members.
		''' </summary>
		Private outputSpatialReferenceField As SpatialReference
		
		''' <summary>
		''' The field and the property share the type name FIDSet; the property is of that type.
		''' </summary>
		Private fIDSetField As FIDSet
		
		Private postfixClauseField As String
		
		''' <summary>
		''' Each element must be an XMLFilterDef at runtime, the only concrete FilterDef the
		''' serializer knows.
		''' </summary>
		Private filterDefsField() As FilterDef
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property SubFields() As String
			Get
				Return Me.subFieldsField
			End Get
			Set
				Me.subFieldsField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property WhereClause() As String
			Get
				Return Me.whereClauseField
			End Get
			Set
				Me.whereClauseField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property SpatialReferenceFieldName() As String
			Get
				Return Me.spatialReferenceFieldNameField
			End Get
			Set
				Me.spatialReferenceFieldNameField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property Resolution() As Double
			Get
				Return Me.resolutionField
			End Get
			Set
				Me.resolutionField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property OutputSpatialReference() As SpatialReference
			Get
				Return Me.outputSpatialReferenceField
			End Get
			Set
				Me.outputSpatialReferenceField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property FIDSet() As FIDSet
			Get
				Return Me.fIDSetField
			End Get
			Set
				Me.fIDSetField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property PostfixClause() As String
			Get
				Return Me.postfixClauseField
			End Get
			Set
				Me.postfixClauseField = value
			End Set
		End Property
		
		''' <summary>
		''' Items are wrapped in a FilterDefs container element, each item named FilterDef and
		''' tagged with its xsi:type. The setter keeps the caller's array reference, so later
		''' changes to that array show in the next serialization.
		''' </summary>
		<System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
		 System.Xml.Serialization.XmlArrayItemAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
		Public Property FilterDefs() As FilterDef()
			Get
				Return Me.filterDefsField
			End Get
			Set
				Me.filterDefsField = value
			End Set
		End Property
	End Class
	
	''' <summary>
	''' Adds a geometry test to the query fields it inherits. Serialized output lists the inherited
	''' QueryFilter elements first, then these.
	''' </summary>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
	Public Class SpatialFilter
		Inherits QueryFilter
		
		''' <summary>
		''' Enum members are written by name. Being value types, they are always present, and an
		''' unset one sends the enum's default member.
		''' </summary>
		Private searchOrderField As esriSearchOrder
		
		Private spatialRelField As esriSpatialRelEnum
		
		Private spatialRelDescriptionField As String
		
		''' <summary>
		''' Typed as the Geometry base, so any subtype listed on Geometry, such as PointB or a
		''' polygon type, may be assigned and is tagged with xsi:type.
		''' </summary>
		Private filterGeometryField As Geometry
		
		Private geometryFieldNameField As String
		
		''' <summary>
		''' A Boolean with no Specified flag, so it is always written, as false when never set.
		''' </summary>
		Private filterOwnsGeometryField As Boolean
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property SearchOrder() As esriSearchOrder
			Get
				Return Me.searchOrderField
			End Get
			Set
				Me.searchOrderField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property SpatialRel() As esriSpatialRelEnum
			Get
				Return Me.spatialRelField
			End Get
			Set
				Me.spatialRelField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property SpatialRelDescription() As String
			Get
				Return Me.spatialRelDescriptionField
			End Get
			Set
				Me.spatialRelDescriptionField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property FilterGeometry() As Geometry
			Get
				Return Me.filterGeometryField
			End Get
			Set
				Me.filterGeometryField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property GeometryFieldName() As String
			Get
				Return Me.geometryFieldNameField
			End Get
			Set
				Me.geometryFieldNameField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property FilterOwnsGeometry() As Boolean
			Get
				Return Me.filterOwnsGeometryField
			End Get
			Set
				Me.filterOwnsGeometryField = value
			End Set
		End Property
	End Class
	
	''' <summary>
	''' Root of the geometry hierarchy. Every subtype that may appear where a Geometry is declared
	''' must be named here, because the serializer finds derived types only through these includes.
	''' Unlike the abstract subclasses, Geometry itself is not MustInherit, so an instance with no
	''' xsi:type becomes an empty Geometry.
	''' </summary>
	<System.Xml.Serialization.XmlIncludeAttribute(GetType(TriangleStrip)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(TriangleFan)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(MultiPatch)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(MultiPatchN)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(MultiPatchB)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(Multipoint)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(MultipointN)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(MultipointB)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(Envelope)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(EnvelopeB)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(EnvelopeN)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(Point)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(PointB)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(PointN)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(Curve)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(Path)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(Ring)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(Polycurve)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(Polyline)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(PolylineB)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(PolylineN)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(Polygon)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(PolygonB)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(PolygonN)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(Segment)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(BezierCurve)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(CircularArc)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(EllipticArc)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(Line)),  _
	 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
	Public Class Geometry
		
	End Class
	
	''' <summary>
	''' Abstract point base. A Point-typed slot only accepts PointB or PointN on reading.
	''' </summary>
	<System.Xml.Serialization.XmlIncludeAttribute(GetType(PointB)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(PointN)),  _
	 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
	Public MustInherit Class Point
		Inherits Geometry
		
	End Class
	
	''' <summary>
	''' Carries a point as a raw byte block instead of separate coordinate elements.
	''' </summary>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
	Public Class PointB
		Inherits Point
		
		Private bytesField() As Byte
		
		''' <summary>
		''' The base64Binary data type writes the array as base64 text. For example, bytes 1, 2, 3
		''' become AQID, and reading reverses the conversion. The reference is stored as given, not
		''' copied.
		''' </summary>
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")>  _
		Public Property Bytes() As Byte()
			Get
				Return Me.bytesField
			End Get
			Set
				Me.bytesField = value
			End Set
		End Property
	End Class
	
	''' <summary>
	''' Abstract multipatch base. Only MultiPatchN and MultiPatchB can be created from XML in a
	''' MultiPatch slot.
	''' </summary>
	<System.Xml.Serialization.XmlIncludeAttribute(GetType(MultiPatchN)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(MultiPatchB)),  _
	 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
	Public MustInherit Class MultiPatch
		Inherits Geometry
		
	End Class
	
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
	Public Class MultiPatchN
		Inherits MultiPatch
		
		''' <summary>
		''' These three flags are stored and written as given. Nothing here checks them against the
		''' patches in SurfacePatchArray.
		''' </summary>
		Private hasIDField As Boolean
		
		Private hasZField As Boolean
		
		Private hasMField As Boolean
		
		''' <summary>
		''' Envelope is MustInherit, so the extent must be an EnvelopeB or an EnvelopeN at runtime
		''' and is written with the matching xsi:type.
		''' </summary>
		Private extentField As Envelope
		
		''' <summary>
		''' Each patch is held as a Geometry, so patches of different subtypes can share the one
		''' array.
		''' </summary>
		Private surfacePatchArrayField() As Geometry
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property HasID() As Boolean
			Get
				Return Me.hasIDField
			End Get
			Set
				Me.hasIDField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property HasZ() As Boolean
			Get
				Return Me.hasZField
			End Get
			Set
				Me.hasZField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property HasM() As Boolean
			Get
				Return Me.hasMField
			End Get
			Set
				Me.hasMField = value
			End Set
		End Property
		
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
		Public Property Extent() As Envelope
			Get
				Return Me.extentField
			End Get
			Set
				Me.extentField = value
			End Set
		End Property
		
		''' <summary>
		''' The item name overrides the default, so each patch is written as a SurfacePatch element
		''' with an xsi:type for its runtime class. All of these elements sit inside a
		''' SurfacePatchArray wrapper.
		''' </summary>
		<System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
		 System.Xml.Serialization.XmlArrayItemAttribute("SurfacePatch", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
		Public Property SurfacePatchArray() As Geometry()
			Get
				Return Me.surfacePatchArrayField
			End Get
			Set
				Me.surfacePatchArrayField = value
			End Set
		End Property
	End Class
	
	''' <summary>
	''' Abstract extent base. Its two includes limit concrete envelopes to EnvelopeB and EnvelopeN.
	''' </summary>
	<System.Xml.Serialization.XmlIncludeAttribute(GetType(EnvelopeB)),  _
	 System.Xml.Serialization.XmlIncludeAttribute(GetType(EnvelopeN)),  _
	 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
	Public MustInherit Class Envelope
		Inherits Geometry
		
	End Class
	
	''' <summary>
	''' Byte-block form of an envelope, built the same way as PointB but in its own type, so the two
	''' are not interchangeable.
	''' </summary>
	<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
	 System.SerializableAttribute(),  _
	 System.Diagnostics.DebuggerStepThroughAttribute(),  _
	 System.ComponentModel.DesignerCategoryAttribute("code"),  _
	 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
	Public Class EnvelopeB
		Inherits Envelope
		
		Private bytesField() As Byte
		
		''' <summary>
		''' The array is written as base64 text like PointB.Bytes. A Nothing array leaves out the
		''' Bytes element.
		''' </summary>
		<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")>  _
		Public Property Bytes() As Byte()
			Get
				Return Me.bytesField
			End Get
			Set
				Me.bytesField = value
			End Set
		End Property
	End Class
	
End Namespace
