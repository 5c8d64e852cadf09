' Builds a StreamStats XML result one region at a time, and carries the unfinished text between
' calls in htparams under RESULTXMLSTRING. The first call finds that key empty, so it writes the
' header with ids, location, land-cover and coordinated-reach data and opens STREAMFLOWS. Every
' call then appends one STREAMFLOW block for the region layer, holding its parameter values and
' coordinated flow markup. When LASTREGION is -1, the document is closed and characters are
' rewritten. Each call also records the layer's area tag in a nested hashtable.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Analyst3D
Imports System.Xml
Imports ESRI.ArcGIS.NetworkAnalysis

Partial Public Class ArcHydroOp

#Region "Output XML Utils"
    ''' <summary>
    ''' Returns the same htparams it received, so callers may use either. The XML grows across
    ''' calls, so LASTREGION should be -1 only on the final region's call.
    ''' </summary>
    Public Shared Function BuildCoordReachResultXML(ByRef htparams As Hashtable, ByVal sParams As String, ByVal pMap As IMap, ByVal lOID As Long _
                                                        , ByVal mOID As Long, ByVal LayerName As String _
                                                        , ByRef oApRegionLayer As ApLayer) As Hashtable
        Try
            Dim xmlstring As String = ApConfigBasic.HashtableGetString(htparams, "RESULTXMLSTRING", "")
            Dim lat As String
            Dim lon As String
            Dim Drain As String
            Dim HasOut As String
            Dim CoordReachnetcode As String
            Dim XMLCoordReach As String
            Dim coordflow As String
            Dim lyrName As String
            Dim lyrDesc As String
            Dim urb As String
            Dim imp As String
            Dim typeName As String
            Dim areaTagName As String

            ' The flag is stored in htparams on every call, whether or not the header is written
            ' now; the header itself writes the literal 1.
            ApConfigBasic.HashtableAddValue(htparams, "ONCOORDINATEDREACH", 1, True) 'if it isn't already on

            lat = ApConfigBasic.HashtableGetString(htparams, "LAT", "")
            lon = ApConfigBasic.HashtableGetString(htparams, "LON", "")
            Drain = ApConfigBasic.HashtableGetString(htparams, "DRAINID", "")
            HasOut = ApConfigBasic.HashtableGetString(htparams, "HASOUTPUT", "")
            CoordReachnetcode = ApConfigBasic.HashtableGetString(htparams, "CoordReachCode", "")
            XMLCoordReach = ApConfigBasic.HashtableGetString(htparams, "CoordReachChar", "")
            urb = ApConfigBasic.HashtableGetString(htparams, "URBNLCD01", "")
            imp = ApConfigBasic.HashtableGetString(htparams, "IMPNLCD01", "")
            areaTagName = ApConfigBasic.HashtableGetString(htparams, "AREATAG", "")
            ' An empty accumulated string marks the first region, so the header and the opening
            ' STREAMFLOWS tag are written only once and later blocks land inside that element.
            If xmlstring = "" Then
                xmlstring = "<?xml version=""1.0""?>" & vbNewLine & "<Streamstats>"
                xmlstring = xmlstring & vbNewLine & "<OID>" & lOID & "</OID>"
                xmlstring = xmlstring & vbNewLine & "<MOID>" & mOID & "</MOID>"
                xmlstring = xmlstring & vbNewLine & "<DRAINID>" & Drain & "</DRAINID>"
                xmlstring = xmlstring & vbNewLine & "<HASOUTPUT>" & HasOut & "</HASOUTPUT>"
                xmlstring += vbNewLine + "<STATE></STATE>"
                xmlstring = xmlstring & vbNewLine & "<LAT>" & lat & "</LAT>"
                xmlstring = xmlstring & vbNewLine & "<LON>" & lon & "</LON>"
                ' Land-cover elements are left out entirely when their values are empty, rather
                ' than written as empty tags.
                If urb <> "" Then
                    xmlstring = xmlstring & vbNewLine & "<URBNLCD01>" & urb & "</URBNLCD01>"
                End If
                If imp <> "" Then
                    xmlstring = xmlstring & vbNewLine & "<IMPNLCD01>" & imp & "</IMPNLCD01>"
                End If
                xmlstring += vbNewLine + "<ONCOORDINATEDREACH>1</ONCOORDINATEDREACH>"
                xmlstring = xmlstring & vbNewLine & "<COORDINATEDREACH>" & CoordReachnetcode & "</COORDINATEDREACH>"
                ' XMLCoordReach is inserted as raw markup with no enclosing tag, so it must
                ' already be well-formed.
                xmlstring = xmlstring & vbNewLine & XMLCoordReach
                xmlstring = xmlstring & vbNewLine & "<STREAMFLOWS>"
            End If

            ' This trimmed, upper-cased tag is also the key used in the area-tag hashtable below.
            lyrName = Trim(UCase(oApRegionLayer.TagName))
            lyrDesc = Trim(oApRegionLayer.Desc)
            xmlstring = xmlstring & vbNewLine & "<STREAMFLOW type=""" & typeName & """ name=""" & lyrName & """ description=""" & _
                         lyrDesc & """ usecoordinatedreach=""1"" areaparam=""" & areaTagName & """>"

            xmlstring = xmlstring & vbNewLine & "<REGIONS>"
            xmlstring = xmlstring & vbNewLine & "<REGION>"

            xmlstring = xmlstring & vbNewLine & "<PARAMETERS>"
            Dim pstr() As String, n As Integer, ns As String
            Dim apputils As ApUtilsSup

            apputils = ApConfigWork.apProgMgr.pUtilsSup
            ns = apputils.StringParser(sParams, ",", pstr)
            ' ns is treated as the number of entries StringParser placed in pstr. Each entry is
            ' both the attribute name and the key whose value is read from htparams.
            For n = 0 To ns - 1
                xmlstring = xmlstring & vbNewLine & "<PARAMETER name= """ & _
                             pstr(n) & """ value=""" & ApConfigBasic.HashtableGetValue(htparams, pstr(n), Nothing, True) & """" & "/>"
            Next
            xmlstring = xmlstring & vbNewLine & "</PARAMETERS>"

            xmlstring = xmlstring & vbNewLine & "</REGION>"
            xmlstring = xmlstring & vbNewLine & "</REGIONS>"

            coordflow = ApConfigBasic.HashtableGetString(htparams, "CoordFlowXML", "")
            xmlstring = xmlstring & vbNewLine & "<FLOWS>"
            xmlstring = xmlstring & vbNewLine & "<FLOWTYPE>"
            ' The coordinated flow markup is appended raw, with no leading newline, directly after
            ' the FLOWTYPE tag.
            xmlstring = xmlstring & coordflow
            xmlstring = xmlstring & vbNewLine & "</FLOWTYPE>"
            xmlstring = xmlstring & vbNewLine & "</FLOWS>"
            xmlstring = xmlstring & vbNewLine & "</STREAMFLOW>"

            ' Only the final region closes the elements and rewrites characters, so any
            ' intermediate string held in htparams is not complete XML.
            If CInt(ApConfigBasic.HashtableGetValue(htparams, "LASTREGION", Nothing, True)) = -1 Then
                xmlstring = xmlstring & vbNewLine & "</STREAMFLOWS>"
                xmlstring = xmlstring & vbNewLine & "</Streamstats>"
                ' Replacements run in order over the whole text, values included: "50%" becomes
                ' "50_Percent", "ft/s" becomes "ft_Per_s", and ",_" then collapses to "_".
                xmlstring = ApHydroConfig.StringReplaceChars(xmlstring, "%", "_Percent")
                xmlstring = ApHydroConfig.StringReplaceChars(xmlstring, "ft/", "ft_Per_")
                xmlstring = ApHydroConfig.StringReplaceChars(xmlstring, ",_", "_")
                ' Commas are replaced only when the current culture's decimal separator is not a
                ' comma, so a value such as "12,5" written under a comma-decimal culture keeps its
                ' comma.
                If System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator <> "," Then
                    xmlstring = ApHydroConfig.StringReplaceChars(xmlstring, ",", "_")
                End If

                ' Every "&" in tags or values becomes "AND", so the finished string carries no raw
                ' ampersands.
                xmlstring = ApHydroConfig.StringReplaceChars(xmlstring, "&", "AND")
            End If
            ApConfigBasic.HashtableAddValue(htparams, "RESULTXMLSTRING", xmlstring, True)
            'save the gage nssarea tags so we don't have to add a rather 
            'intrusive db query to the layer
            Dim regionNSSTagAreaHash As Hashtable
            ' The nested table is created on first use and written back to htparams on each call,
            ' so it accumulates one entry per region tag name.
            regionNSSTagAreaHash = ApConfigBasic.HashtableGetValue(htparams, "REGIONNSSAREATAG", Nothing, True)
            If regionNSSTagAreaHash Is Nothing Then
                regionNSSTagAreaHash = New Hashtable
            End If
            ApConfigBasic.HashtableAddValue(regionNSSTagAreaHash, lyrName, areaTagName, True)
            ApConfigBasic.HashtableAddValue(htparams, "REGIONNSSAREATAG", regionNSSTagAreaHash, False)
        Catch ex As Exception

            ' Errors are logged and not rethrown, and htparams is still returned. It may then hold
            ' partial state, for example the flag set but the XML not updated.
            ApConfig.Write2Log("BuildCoordReachResultXML: " & ex.Message, False, -1, True, "", Nothing)

        End Try

        Return htparams

    End Function
#End Region
End Class
