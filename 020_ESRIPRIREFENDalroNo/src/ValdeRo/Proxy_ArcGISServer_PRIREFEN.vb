' Declares the completion delegates and XML-serializable enums for asynchronous calls to an ArcGIS
' map service over SOAP through System.Web.Services. Each delegate has the usual (sender, e)
' event-handler shape and pairs one service operation with its own completed-event argument type,
' and the handler receives the outcome of that call through this type. Each enum carries option or
' style values. XmlSerializer writes every enum value as its member name under the namespace given
' in its XmlTypeAttribute, so the names, not the integers, travel in the message. Option Strict
' Off lets callers assign these values through implicit narrowing conversions.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ValdeRo

    ''' <summary>
    ''' A handler of this type runs when an asynchronous GetSQLSyntaxInfo call finishes. Its outcome
    ''' is read from e, the matching completed-event argument type, rather than returned, and each
    ''' delegate below follows the same pattern for its own operation.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetSQLSyntaxInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetSQLSyntaxInfoCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetServerInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetServerInfoCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetServiceConfigurationInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetServiceConfigurationInfoCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetSupportedImageReturnTypesCompletedEventHandler(ByVal sender As Object, ByVal e As GetSupportedImageReturnTypesCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetTileCacheInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetTileCacheInfoCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetTileImageInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetTileImageInfoCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetVirtualCacheDirectoryCompletedEventHandler(ByVal sender As Object, ByVal e As GetVirtualCacheDirectoryCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub HasLayerCacheCompletedEventHandler(ByVal sender As Object, ByVal e As HasLayerCacheCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub HasSingleFusedMapCacheCompletedEventHandler(ByVal sender As Object, ByVal e As HasSingleFusedMapCacheCompletedEventArgs)

    ''' <summary>
    ''' Identify gets its own delegate and argument type, so a handler attached to its completion
    ''' event must take IdentifyCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub IdentifyCompletedEventHandler(ByVal sender As Object, ByVal e As IdentifyCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub IsFixedScaleMapCompletedEventHandler(ByVal sender As Object, ByVal e As IsFixedScaleMapCompletedEventArgs)

    ''' <summary>
    ''' The numbered variants such as QueryFeatureCount2 are separate operations, each with a
    ''' distinct delegate and argument type from the unnumbered one, so one handler type cannot
    ''' stand in for both.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub QueryFeatureCount2CompletedEventHandler(ByVal sender As Object, ByVal e As QueryFeatureCount2CompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub QueryFeatureCountCompletedEventHandler(ByVal sender As Object, ByVal e As QueryFeatureCountCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub QueryFeatureData2CompletedEventHandler(ByVal sender As Object, ByVal e As QueryFeatureData2CompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub QueryFeatureDataCompletedEventHandler(ByVal sender As Object, ByVal e As QueryFeatureDataCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub QueryFeatureIDs2CompletedEventHandler(ByVal sender As Object, ByVal e As QueryFeatureIDs2CompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub QueryFeatureIDsCompletedEventHandler(ByVal sender As Object, ByVal e As QueryFeatureIDsCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub QueryHyperlinksCompletedEventHandler(ByVal sender As Object, ByVal e As QueryHyperlinksCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub ToMapPointsCompletedEventHandler(ByVal sender As Object, ByVal e As ToMapPointsCompletedEventArgs)

    ''' <summary>
    ''' Only two members: esriSingleFusedMapCache is 0, so a field of this type that is never set
    ''' holds it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriCachedMapServiceType
        esriSingleFusedMapCache
        esriIndividualLayerCaches
    End Enum

    ''' <summary>
    ''' Members take the values 0 through 12 in declaration order; for example,
    ''' esriFieldTypeGeometry is 6. Inserting or reordering members shifts these integers for any
    ''' code that stores or compares them as numbers, but leaves the serialized text unchanged,
    ''' because the XML carries names.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriFieldType
        esriFieldTypeInteger
        esriFieldTypeSmallInteger
        esriFieldTypeDouble
        esriFieldTypeSingle
        esriFieldTypeString
        esriFieldTypeDate
        esriFieldTypeGeometry
        esriFieldTypeOID
        esriFieldTypeBlob
        esriFieldTypeGlobalID
        esriFieldTypeRaster
        esriFieldTypeGUID
        esriFieldTypeXML
    End Enum

    ''' <summary>
    ''' esriFindVisibleLayers is 0 and therefore the default value of an unset field.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriFindOption
        esriFindVisibleLayers
        esriFindAllLayers
    End Enum

    ''' <summary>
    ''' esriGeometryNull is 5, not 0, so a zero-initialised field reads as esriGeometryPoint and not
    ''' as a null geometry.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriGeometryType
        esriGeometryPoint
        esriGeometryMultipoint
        esriGeometryPolyline
        esriGeometryPolygon
        esriGeometryMultiPatch
        esriGeometryNull
    End Enum

    ''' <summary>
    ''' Values run from 0 to 2, and esriIdentifyTopmost is 0, which makes it the default.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriIdentifyOption
        esriIdentifyTopmost
        esriIdentifyAllLayers
        esriIdentifyVisibleLayers
    End Enum

    ''' <summary>
    ''' esriImageNone takes 0 and is the default. The PNG members are not contiguous: esriImagePNG
    ''' is 5, esriImagePNG24 is 6, and esriImagePNG32 is 13 because it is declared last.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriImageFormat
        esriImageNone
        esriImageBMP
        esriImageJPG
        esriImageDIB
        esriImageTIFF
        esriImagePNG
        esriImagePNG24
        esriImageEMF
        esriImagePS
        esriImagePDF
        esriImageAI
        esriImageGIF
        esriImageSVG
        esriImagePNG32
    End Enum

    ''' <summary>
    ''' esriImageReturnURL is 0 and esriImageReturnMimeData is 1, so an unset field asks for the URL
    ''' form.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriImageReturnType
        esriImageReturnURL
        esriImageReturnMimeData
    End Enum

    ''' <summary>
    ''' esriMSNone is 0 and the default; esriMSHalo is 1.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriMaskStyle
        esriMSNone
        esriMSHalo
    End Enum

    ''' <summary>
    ''' Values 0 to 2 in declaration order; esriMPTSumValues is the default.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriMergePolicyType
        esriMPTSumValues
        esriMPTAreaWeighted
        esriMPTDefaultValue
    End Enum

    ''' <summary>
    ''' esriAlignRight is 0, so an unset alignment is right, not left.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriNumericAlignmentEnum
        esriAlignRight
        esriAlignLeft
    End Enum

    ''' <summary>
    ''' esriQueryResultRecordSetAsObject is 0 and the default; the two KML members are 1 and 2.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriQueryResultFormat
        esriQueryResultRecordSetAsObject
        esriQueryResultKMLAsMime
        esriQueryResultKMLAsURL
    End Enum

    ''' <summary>
    ''' esriRoundNumberOfDecimals is 0 and the default; esriRoundNumberOfSignificantDigits is 1.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriRoundingOptionEnum
        esriRoundNumberOfDecimals
        esriRoundNumberOfSignificantDigits
    End Enum

    ''' <summary>
    ''' Seven members with the values 0 to 6; esriScaleBarNone is the default.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriScaleBarFrequency
        esriScaleBarNone
        esriScaleBarOne
        esriScaleBarMajorDivisions
        esriScaleBarDivisions
        esriScaleBarDivisionsAndFirstMidpoint
        esriScaleBarDivisionsAndFirstSubdivisions
        esriScaleBarDivisionsAndSubdivisions
    End Enum

    ''' <summary>
    ''' Values 0 to 5 run from esriScaleBarAbove to esriScaleBarBelow in declaration order.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriScaleBarPos
        esriScaleBarAbove
        esriScaleBarBeforeLabels
        esriScaleBarAfterLabels
        esriScaleBarBeforeBar
        esriScaleBarAfterBar
        esriScaleBarBelow
    End Enum

    ''' <summary>
    ''' esriScaleBarAutoDivision (1) and esriScaleBarAutoDivisions (2) differ only by a trailing s.
    ''' Each is written by its exact name, so text matching must keep them apart.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriScaleBarResizeHint
        esriScaleBarFixed
        esriScaleBarAutoDivision
        esriScaleBarAutoDivisions
    End Enum

    ''' <summary>
    ''' esriSearchOrderSpatial is 0 and the default; esriSearchOrderAttribute is 1.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriSearchOrder
        esriSearchOrderSpatial
        esriSearchOrderAttribute
    End Enum

    ''' <summary>
    ''' esriSFSSolid is 0 and esriSFSNull is 1, so an unset fill is solid.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriSimpleFillStyle
        esriSFSSolid
        esriSFSNull
        esriSFSHorizontal
        esriSFSVertical
        esriSFSForwardDiagonal
        esriSFSBackwardDiagonal
        esriSFSCross
        esriSFSDiagonalCross
    End Enum

    ''' <summary>
    ''' esriSLSSolid is 0; esriSLSNull sits at 4, between the dash styles and esriSLSInsideFrame
    ''' (5).
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriSimpleLineStyle
        esriSLSSolid
        esriSLSDash
        esriSLSDot
        esriSLSDashDotDot
        esriSLSNull
        esriSLSInsideFrame
    End Enum

    ''' <summary>
    ''' Values 0 to 4; esriSMSCircle is the default marker.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriSimpleMarkerStyle
        esriSMSCircle
        esriSMSSquare
        esriSMSCross
        esriSMSX
        esriSMSDiamond
    End Enum

    ''' <summary>
    ''' esriSpatialRelUndefined holds 0, so an unset field reads as undefined rather than as an
    ''' intersects test. esriSpatialRelIntersects is 1 and esriSpatialRelRelation is 9.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriSpatialRelEnum
        esriSpatialRelUndefined
        esriSpatialRelIntersects
        esriSpatialRelEnvelopeIntersects
        esriSpatialRelIndexIntersects
        esriSpatialRelTouches
        esriSpatialRelOverlaps
        esriSpatialRelCrosses
        esriSpatialRelWithin
        esriSpatialRelContains
        esriSpatialRelRelation
    End Enum

    ''' <summary>
    ''' Values 0 to 2; esriSPTGeometryRatio is the default.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriSplitPolicyType
        esriSPTGeometryRatio
        esriSPTDuplicate
        esriSPTDefaultValue
    End Enum

    ''' <summary>
    ''' Values 0 to 3; esriTCNormal is the default.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriTextCase
        esriTCNormal
        esriTCLowercase
        esriTCAllCaps
        esriTCSmallCaps
    End Enum

    ''' <summary>
    ''' Values 0 to 2; esriTDHorizontal is the default.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriTextDirection
        esriTDHorizontal
        esriTDAngle
        esriTDVertical
    End Enum

    ''' <summary>
    ''' Values 0 to 3; esriTHALeft is the default.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriTextHorizontalAlignment
        esriTHALeft
        esriTHACenter
        esriTHARight
        esriTHAFull
    End Enum

    ''' <summary>
    ''' Values 0 to 2; esriTPNormal is the default.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriTextPosition
        esriTPNormal
        esriTPSuperscript
        esriTPSubscript
    End Enum

    ''' <summary>
    ''' Values 0 to 3; esriTVATop is the default.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriTextVerticalAlignment
        esriTVATop
        esriTVACenter
        esriTVABaseline
        esriTVABottom
    End Enum

    ''' <summary>
    ''' esriUnknownUnits is 0. esriMeters is 9, and esriDecimeters is 12 because it is declared
    ''' last, so the integer order does not follow unit size and cannot be used to compare lengths.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriUnits
        esriUnknownUnits
        esriInches
        esriPoints
        esriFeet
        esriYards
        esriMiles
        esriNauticalMiles
        esriMillimeters
        esriCentimeters
        esriMeters
        esriKilometers
        esriDecimalDegrees
        esriDecimeters
    End Enum

    ''' <summary>
    ''' Values 0 to 4 from esriAbove to esriBelow; esriAbove is the default.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.esri.com/schemas/ArcGIS/9.3")>  _
    Public Enum esriVertPosEnum
        esriAbove
        esriTop
        esriOn
        esriBottom
        esriBelow
    End Enum

End Namespace
