' Fields the built copies of these classes use but declare in no file (their other copies declare
' some of them under the same names and values).
Partial Public Class Ap3DLineToRaster
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_parametersInit As ESRI.ArcGIS.esriSystem.IArray
End Class

Partial Public Class ApDataCart2XML
    Private m_metaDataFile As String = "ExportDataCartToXML_archydro.xml"
    Private m_helpContextID As Long = 60050008
    Private gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
End Class

Partial Public Class ApDomainCopy
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
End Class
