Imports System.Xml.Serialization

Namespace edu.sdsc.water

    ' The time-series service's message types that the data classes and completed-event arguments
    ' name but the tree does not define; nothing here reads their members.

    <XmlType([Namespace]:="http://www.cuahsi.org/waterML/1.0/")> Public Class TimeSeriesResponseType
    End Class
    <XmlType([Namespace]:="http://www.cuahsi.org/waterML/1.0/")> Public Class SiteInfoResponseType
    End Class
    <XmlType([Namespace]:="http://www.cuahsi.org/waterML/1.0/")> Public Class VariablesResponseType
    End Class
    <XmlType([Namespace]:="http://www.cuahsi.org/waterML/1.0/")> Public Class MethodType
    End Class
    <XmlType([Namespace]:="http://www.cuahsi.org/waterML/1.0/")> Public Class SourceType
    End Class
    <XmlType([Namespace]:="http://www.cuahsi.org/waterML/1.0/")> Public Class units
    End Class

End Namespace
