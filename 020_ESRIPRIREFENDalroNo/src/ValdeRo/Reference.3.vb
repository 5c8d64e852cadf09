Option Strict On
Option Explicit On


Namespace ValdeRo
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub ComputeDistanceCompletedEventHandler(ByVal sender As Object, ByVal e As ComputeDistanceCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub ComputeScaleCompletedEventHandler(ByVal sender As Object, ByVal e As ComputeScaleCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub ExportMapImageCompletedEventHandler(ByVal sender As Object, ByVal e As ExportMapImageCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub ExportScaleBarCompletedEventHandler(ByVal sender As Object, ByVal e As ExportScaleBarCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub FindCompletedEventHandler(ByVal sender As Object, ByVal e As FindCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub FromMapPointsCompletedEventHandler(ByVal sender As Object, ByVal e As FromMapPointsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetCacheControlInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetCacheControlInfoCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetCacheDescriptionInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetCacheDescriptionInfoCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetCacheNameCompletedEventHandler(ByVal sender As Object, ByVal e As GetCacheNameCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetDefaultMapNameCompletedEventHandler(ByVal sender As Object, ByVal e As GetDefaultMapNameCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetDocumentInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetDocumentInfoCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetLayerTileCompletedEventHandler(ByVal sender As Object, ByVal e As GetLayerTileCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetLegendInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetLegendInfoCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetMapCountCompletedEventHandler(ByVal sender As Object, ByVal e As GetMapCountCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetMapNameCompletedEventHandler(ByVal sender As Object, ByVal e As GetMapNameCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1098.0")>  _
    Public Delegate Sub GetMapTileCompletedEventHandler(ByVal sender As Object, ByVal e As GetMapTileCompletedEventArgs)
    
End Namespace
