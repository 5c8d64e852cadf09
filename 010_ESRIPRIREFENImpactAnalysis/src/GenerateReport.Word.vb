Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApHydro

' The piece of GenerateReport that writes the report with Word. It is called but was not in the
' tree: written from its caller CreateReport and its sibling in AHGenerateReport, whose writer it
' shares. The report (the ApReport node at sReportNodePath: its ApFields are the bookmarks, its
' Template the Word template, its ReportLocation the folder) is saved as
' <title>_<feature ID>_<date and time>.doc, in the folder "Reports" beside the map document when
' the node names none.
Partial Public Class GenerateReport

    Public Function WriteReportWithWord(ByVal pfeature As IFeature, ByVal apLayers As ApLayers, ByVal sTitle As String, ByVal sReportNodePath As String) As Integer
        Dim pNode As Xml.XmlNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(sReportNodePath & "/Template")
        Dim sTemplate As String = IIf(pNode Is Nothing, "", pNode.InnerText)
        pNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(sReportNodePath & "/ReportLocation")
        Dim sFolder As String = IIf(pNode Is Nothing, "", pNode.InnerText)
        If sFolder = "" Then sFolder = ApConfigBasic.GetPathNameWithBackSlash(ApConfigWork.apProgMgr.pUtils.GetMxdPath(m_app)) & "Reports"
        IO.Directory.CreateDirectory(sFolder)
        Dim sFileName As String = ApConfigBasic.GetPathNameWithBackSlash(sFolder) & sTitle.Replace(" ", "") & "_" & pfeature.OID & "_" & _
            ApConfigBasic.GetDateTimeAsString(Date.Now, True).Substring(0, 14) & ".doc"
        Dim sMissing As String = AHGenerateReport.WriteWordReport(pfeature, apLayers, m_paramApFields, sTitle, sTemplate, sFileName, m_doc, ccImageFormat, ccResolution)
        If sMissing <> "" Then
            ApConfigBasic.ShowMsg("The report " & sFileName & " has no value for bookmark(s) " & sMissing & ".", MsgBoxStyle.Information, sTitle)
            Return -1
        End If
        Return 0
    End Function
End Class
