' Lists the censor codes lt, gt, nc, nd and pnq, which XmlSerializer reads and writes by their
' exact member names.
Option Strict Off
Option Explicit On

Imports System
Imports System.Xml
Imports System.Xml.Serialization

Namespace edu.sdsc.water
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1098.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.cuahsi.org/waterML/1.0/")>  _
    Public Enum CensorCodeEnum

        lt

        gt

        nc

        nd

        pnq
    End Enum
End Namespace
