' Lists sample media for WaterML XML. XmlSerializer writes each member by its name unless an
' XmlEnumAttribute supplies other text.
Option Strict Off
Option Explicit On

Imports System


Namespace edu.sdsc.water
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Public Enum SampleMediumEnum
        
        ''' <summary>
        ''' VB names cannot hold spaces, so the attribute maps SurfaceWater to the text Surface
        ''' Water when writing and back again when reading.
        ''' </summary>
        <System.Xml.Serialization.XmlEnumAttribute("Surface Water")>  _
        SurfaceWater
        
        <System.Xml.Serialization.XmlEnumAttribute("Ground Water")>  _
        GroundWater
        
        Sediment
        
        Soil
        
        Air
        
        Tissue
        
        Precipitation
        
        Unknown
        
        Other
        
        Snow
        
        <System.Xml.Serialization.XmlEnumAttribute("Not Relevant")>  _
        NotRelevant
    End Enum
End Namespace
