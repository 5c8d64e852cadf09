// Stand-in for the host's type ESRI.ArcGIS.esriSystem.XMLSerializer.
using System;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Xml;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.esriSystem
{
    /// <summary>
    /// Writes and reads geometries (points, polylines, polygons) in the host's plain XML form:
    /// PointN (X, Y, Z), PolylineN (PathArray/Path/PointArray/Point), PolygonN (RingArray/Ring/PointArray/Point).
    /// The binary flag is accepted; the stand-in always writes the plain form.
    /// </summary>
    [ProgId("esriSystem.XMLSerializer")]
    public class XMLSerializer : IXMLSerializer
    {
        internal const string EsriNS = "http://www.esri.com/schemas/ArcGIS/9.3";
        internal const string XsiNS = "http://www.w3.org/2001/XMLSchema-instance";

        /// <summary>
        /// The elementURI argument is ignored here, while the host's serializer writes the element
        /// in that namespace.
        /// </summary>
        public void WriteObject(IXMLWriter writer, IPropertySet environment, IXMLFlags flags, string elementName, string elementURI, object obj)
        {
            var w = writer as XMLWriter;
            if (w == null || w.Target == null) throw new COMException("The XML writer has no output stream.");
            w.Target.Text = SaveToString(obj, environment, flags, elementName);
        }

        public object ReadObject(IXMLReader reader, IPropertySet environment, IXMLFlags flags)
        {
            var r = reader as XMLReader;
            if (r == null || r.Current == null) throw new COMException("There is no object left to read.");
            XmlElement e = r.Current;
            r.Current = null;
            return ReadGeometry(e);
        }

        public string SaveToString(object obj, IPropertySet environment, IXMLFlags flags)
        {
            return SaveToString(obj, environment, flags, "");
        }

        private static string SaveToString(object obj, IPropertySet environment, IXMLFlags flags, string elementName)
        {
            var sw = new StringWriter(CultureInfo.InvariantCulture);
            using (var xw = XmlWriter.Create(sw, new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                WriteGeometry(xw, elementName, obj as IGeometry, true);
            }
            return sw.ToString();
        }

        public object LoadFromString(string xml, IPropertySet environment, IXMLFlags flags)
        {
            var doc = new XmlDocument { XmlResolver = null };
            doc.LoadXml(xml);
            return ReadGeometry(doc.DocumentElement);
        }

        /// <summary>The host's XML type name of a geometry (PointN, PolylineN, PolygonN).</summary>
        internal static string TypeName(IGeometry g)
        {
            if (g is IPoint) return "PointN";
            if (g is IPolygon) return "PolygonN";
            if (g is IPolyline) return "PolylineN";
            // The host's serializer handles any object that supports its XML serialization, but
            // this stub rejects everything except points, polylines and polygons, and ReadGeometry
            // likewise reads only these three.
            throw new COMException("The stand-in serializes points, polylines and polygons only.");
        }

        internal static void WriteGeometry(XmlWriter w, string elementName, IGeometry g, bool declareNamespaces)
        {
            if (g == null) throw new COMException("There is no object to serialize.");
            string type = TypeName(g);
            w.WriteStartElement(string.IsNullOrEmpty(elementName) ? type : elementName);
            if (declareNamespaces)
            {
                w.WriteAttributeString("xmlns", "xsi", null, XsiNS);
                w.WriteAttributeString("xmlns", "esri", null, EsriNS);
            }
            w.WriteAttributeString("xsi", "type", XsiNS, "esri:" + type);
            var p = g as IPoint;
            if (p != null) WriteXY(w, p);
            else
            {
                bool polygon = g is IPolygon;
                var parts = (IGeometryCollection)g;
                w.WriteStartElement(polygon ? "RingArray" : "PathArray");
                w.WriteAttributeString("xsi", "type", XsiNS, polygon ? "esri:ArrayOfRing" : "esri:ArrayOfPath");
                for (int i = 0; i < parts.GeometryCount; i++)
                {
                    var pts = (IPointCollection)parts.get_Geometry(i);
                    w.WriteStartElement(polygon ? "Ring" : "Path");
                    w.WriteAttributeString("xsi", "type", XsiNS, polygon ? "esri:Ring" : "esri:Path");
                    w.WriteStartElement("PointArray");
                    w.WriteAttributeString("xsi", "type", XsiNS, "esri:ArrayOfPoint");
                    for (int j = 0; j < pts.PointCount; j++)
                    {
                        w.WriteStartElement("Point");
                        w.WriteAttributeString("xsi", "type", XsiNS, "esri:PointN");
                        WriteXY(w, pts.get_Point(j));
                        w.WriteEndElement();
                    }
                    w.WriteEndElement();
                    w.WriteEndElement();
                }
                w.WriteEndElement();
            }
            w.WriteEndElement();
        }

        private static void WriteXY(XmlWriter w, IPoint p)
        {
            w.WriteElementString("X", p.X.ToString("R", CultureInfo.InvariantCulture));
            w.WriteElementString("Y", p.Y.ToString("R", CultureInfo.InvariantCulture));
            if (!double.IsNaN(p.Z) && p.Z != 0) w.WriteElementString("Z", p.Z.ToString("R", CultureInfo.InvariantCulture));
        }

        /// <summary>Builds the geometry an element of the plain form describes (by xsi:type, else by element name).</summary>
        internal static IGeometry ReadGeometry(XmlElement e)
        {
            string type = e.GetAttribute("type", XsiNS);
            if (type.Length == 0) type = e.LocalName;
            type = type.Substring(type.IndexOf(':') + 1);
            if (type == "PointN") return ReadPoint(e);
            bool polygon = type == "PolygonN";
            if (!polygon && type != "PolylineN") throw new COMException("Unknown geometry type " + type + ".");
            IGeometryCollection result = polygon ? (IGeometryCollection)new PolygonClass() : new PolylineClass();
            object missing = Type.Missing;
            foreach (XmlNode part in e.SelectNodes(polygon ? "*[local-name()='RingArray']/*[local-name()='Ring']" : "*[local-name()='PathArray']/*[local-name()='Path']"))
            {
                IPointCollection pts = polygon ? (IPointCollection)new RingClass() : new PathClass();
                foreach (XmlNode pn in part.SelectNodes("*[local-name()='PointArray']/*[local-name()='Point']"))
                    pts.AddPoint(ReadPoint((XmlElement)pn), ref missing, ref missing);
                result.AddGeometry((IGeometry)pts, ref missing, ref missing);
            }
            return (IGeometry)result;
        }

        private static IPoint ReadPoint(XmlElement e)
        {
            var p = new PointClass();
            p.PutCoords(Coord(e, "X"), Coord(e, "Y"));
            if (e.SelectSingleNode("*[local-name()='Z']") != null) p.Z = Coord(e, "Z");
            return p;
        }

        private static double Coord(XmlElement e, string name)
        {
            XmlNode n = e.SelectSingleNode("*[local-name()='" + name + "']");
            if (n == null) throw new COMException("The point has no " + name + ".");
            return double.Parse(n.InnerText, CultureInfo.InvariantCulture);
        }
    }
}
