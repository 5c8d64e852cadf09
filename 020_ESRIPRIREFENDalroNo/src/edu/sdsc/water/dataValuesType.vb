' Declares the completion delegates for asynchronous WaterML web-service calls and the enums that
' XmlSerializer uses for quality level, unit type, data type, general category, sample type and
' value type. Each delegate hands the outcome of its call to the handler through a dedicated
' completed-event argument type. Enum members without an XmlEnumAttribute travel as their own
' names. Members with one travel as the attribute text, which lets multi-word values map to single
' VB identifiers. Reading XML throws for any text that matches no member's text exactly, including
' case and spacing.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Xml.Serialization

Namespace edu.sdsc.water
    
    ''' <summary>
    ''' Paired operations such as GetSiteInfo and GetSiteInfoObject have separate delegates and
    ''' argument types, so each completed event needs a handler of its own type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetSiteInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetSiteInfoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetSiteInfoObjectCompletedEventHandler(ByVal sender As Object, ByVal e As GetSiteInfoObjectCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetSitesCompletedEventHandler(ByVal sender As Object, ByVal e As GetSitesCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetSitesXmlCompletedEventHandler(ByVal sender As Object, ByVal e As GetSitesXmlCompletedEventArgs)
    
    ''' <summary>
    ''' GetValues and GetValuesObject likewise complete through distinct delegates, as do the
    ''' GetSites and GetVariableInfo pairs below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetValuesCompletedEventHandler(ByVal sender As Object, ByVal e As GetValuesCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetValuesObjectCompletedEventHandler(ByVal sender As Object, ByVal e As GetValuesObjectCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetVariableInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetVariableInfoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetVariableInfoObjectCompletedEventHandler(ByVal sender As Object, ByVal e As GetVariableInfoObjectCompletedEventArgs)
    
    ''' <summary>
    ''' Rawdata is 0, so an unset field is written as the text Raw data. Unknown has no attribute
    ''' and travels as its bare name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Public Enum QualityControlLevelEnum
        
        <System.Xml.Serialization.XmlEnumAttribute("Raw data")>  _
        Rawdata
        
        <System.Xml.Serialization.XmlEnumAttribute("Quality controlled data")>  _
        Qualitycontrolleddata
        
        <System.Xml.Serialization.XmlEnumAttribute("Derived products")>  _
        Derivedproducts
        
        <System.Xml.Serialization.XmlEnumAttribute("Interpreted products")>  _
        Interpretedproducts
        
        <System.Xml.Serialization.XmlEnumAttribute("Knowledge products")>  _
        Knowledgeproducts
        
        Unknown
    End Enum
    
    ''' <summary>
    ''' Only EnergyFlux and PressureStress need attribute text. The second is written as
    ''' Pressure/Stress, which no VB identifier can hold; every other member travels as its name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Public Enum UnitsTypeEnum
        
        Angle
        
        Area
        
        Dimensionless
        
        Energy
        
        <System.Xml.Serialization.XmlEnumAttribute("Energy Flux")>  _
        EnergyFlux
        
        Flow
        
        Force
        
        Frequency
        
        Length
        
        Light
        
        Mass
        
        Permeability
        
        Power
        
        <System.Xml.Serialization.XmlEnumAttribute("Pressure/Stress")>  _
        PressureStress
        
        Resolution
        
        Scale
        
        Temperature
        
        Time
        
        Velocity
        
        Volume
    End Enum
    
    ''' <summary>
    ''' Values run from 0 to 19 in declaration order; for example, Categorical is 8 and Sporadic is
    ''' 18.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Public Enum dataTypeEnum
        
        Continuous
        
        Instantaneous
        
        Cumulative
        
        Incremental
        
        Average
        
        Maximum
        
        Minimum
        
        <System.Xml.Serialization.XmlEnumAttribute("Constant Over Interval")>  _
        ConstantOverInterval
        
        Categorical
        
        ''' <summary>
        ''' This member's text ends with a space, which is all that distinguishes it from
        ''' BestEasySystematicEstimator1 below. Because matching is exact, incoming text with or
        ''' without that space selects a different member.
        ''' </summary>
        <System.Xml.Serialization.XmlEnumAttribute("Best Easy Systematic Estimator ")>  _
        BestEasySystematicEstimator
        
        Unknown
        
        Variance
        
        Median
        
        Mode
        
        <System.Xml.Serialization.XmlEnumAttribute("Best Easy Systematic Estimator")>  _
        BestEasySystematicEstimator1
        
        <System.Xml.Serialization.XmlEnumAttribute("Standard Deviation")>  _
        StandardDeviation
        
        Skewness
        
        <System.Xml.Serialization.XmlEnumAttribute("Equivalent Mean")>  _
        EquivalentMean
        
        Sporadic
        
        <System.Xml.Serialization.XmlEnumAttribute("Unknown")>  _
        Unknown1
    End Enum
    
    ''' <summary>
    ''' WaterQuality is 0 and maps to Water Quality; the other names are single words and travel
    ''' unchanged.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Public Enum generalCategoryEnum
        
        <System.Xml.Serialization.XmlEnumAttribute("Water Quality")>  _
        WaterQuality
        
        Climate
        
        Hydrology
        
        Geology
        
        Biota
        
        Unknown
        
        Instrumentation
    End Enum
    
    ''' <summary>
    ''' The two-letter members are written exactly as named. Grab and Unknown follow them, and
    ''' NoSample is sent as No Sample.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Public Enum sampleTypeEnum
        
        FD
        
        FF
        
        FL
        
        LF
        
        GW
        
        PB
        
        PD
        
        PE
        
        PI
        
        PW
        
        RE
        
        SE
        
        SR
        
        SS
        
        SW
        
        TE
        
        TI
        
        TW
        
        VE
        
        VI
        
        VW
        
        Grab
        
        Unknown
        
        <System.Xml.Serialization.XmlEnumAttribute("No Sample")>  _
        NoSample
    End Enum
    
    ''' <summary>
    ''' FieldObservation is 0 and so the default. Three of the five members use attribute text
    ''' containing spaces; Sample and Unknown travel as their names.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Public Enum valueTypeEnum
        
        <System.Xml.Serialization.XmlEnumAttribute("Field Observation")>  _
        FieldObservation
        
        Sample
        
        <System.Xml.Serialization.XmlEnumAttribute("Model Simulation Result")>  _
        ModelSimulationResult
        
        <System.Xml.Serialization.XmlEnumAttribute("Derived Value")>  _
        DerivedValue
        
        Unknown
    End Enum
    
End Namespace
