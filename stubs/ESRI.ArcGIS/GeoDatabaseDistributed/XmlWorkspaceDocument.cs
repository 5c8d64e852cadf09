// Stand-in helper for the host's GeoDatabaseDistributed types: writes and reads the host's XML workspace document
// (esri:Workspace with WorkspaceDefinition/DatasetDefinitions/DataElement and WorkspaceData/DatasetData/Data/Records).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Xml;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.GeoDatabaseDistributed
{
    internal static class XmlWorkspaceDocument
    {
        const string EsriNS = XMLSerializer.EsriNS, XsiNS = XMLSerializer.XsiNS, XsNS = "http://www.w3.org/2001/XMLSchema";

        /// <summary>Writes the datasets the names open (tables and feature classes), with their rows when withData.</summary>
        internal static void Write(string file, IEnumerable<IName> names, bool withData)
        {
            var tables = new List<ITable>();
            foreach (IName n in names)
            {
                var t = n.Open() as ITable;
                if (t == null) throw new COMException("The name " + n.NameString + " does not open a table or feature class.");
                tables.Add(t);
            }
            using (XmlWriter w = XmlWriter.Create(file, new XmlWriterSettings { Indent = true }))
            {
                w.WriteStartElement("esri", "Workspace", EsriNS);
                w.WriteAttributeString("xmlns", "xsi", null, XsiNS);
                w.WriteAttributeString("xmlns", "xs", null, XsNS);
                w.WriteStartElement("WorkspaceDefinition");
                Type(w, "esri:WorkspaceDefinition");
                // The workspace type is always written as esriLocalDatabaseWorkspace here, whereas
                // the host writes the type of the source workspace, such as
                // esriRemoteDatabaseWorkspace for an enterprise geodatabase.
                w.WriteElementString("WorkspaceType", "esriLocalDatabaseWorkspace");
                w.WriteStartElement("DatasetDefinitions");
                Type(w, "esri:ArrayOfDataElement");
                foreach (ITable t in tables)
                {
                    var fc = t as IFeatureClass;
                    w.WriteStartElement("DataElement");
                    Type(w, fc != null ? "esri:DEFeatureClass" : "esri:DETable");
                    w.WriteElementString("Name", ((IDataset)t).Name);
                    w.WriteElementString("DatasetType", fc != null ? "esriDTFeatureClass" : "esriDTTable");
                    WriteFields(w, t.Fields);
                    // A feature class element gets only its shape type, shape field name and
                    // extent here; the host's DEFeatureClass elements also carry a spatial
                    // reference, which this stub neither writes nor reads back.
                    if (fc != null)
                    {
                        w.WriteElementString("ShapeType", fc.ShapeType.ToString());
                        w.WriteElementString("ShapeFieldName", fc.ShapeFieldName);
                        IEnvelope e = (fc as IGeoDataset)?.Extent;
                        if (e != null && !e.IsEmpty)
                        {
                            w.WriteStartElement("Extent");
                            Type(w, "esri:EnvelopeN");
                            w.WriteElementString("XMin", Num(e.XMin));
                            w.WriteElementString("YMin", Num(e.YMin));
                            w.WriteElementString("XMax", Num(e.XMax));
                            w.WriteElementString("YMax", Num(e.YMax));
                            w.WriteEndElement();
                        }
                    }
                    w.WriteEndElement();
                }
                w.WriteEndElement();
                w.WriteEndElement();
                w.WriteStartElement("WorkspaceData");
                Type(w, "esri:WorkspaceData");
                if (withData)
                {
                    foreach (ITable t in tables) WriteData(w, t);
                }
                w.WriteEndElement();
                w.WriteEndElement();
            }
        }

        static void WriteData(XmlWriter w, ITable t)
        {
            IFields fields = t.Fields;
            w.WriteStartElement("DatasetData");
            Type(w, "esri:TableData");
            w.WriteElementString("DatasetName", ((IDataset)t).Name);
            w.WriteElementString("DatasetType", t is IFeatureClass ? "esriDTFeatureClass" : "esriDTTable");
            w.WriteStartElement("Data");
            Type(w, "esri:RecordSet");
            WriteFields(w, fields);
            w.WriteStartElement("Records");
            Type(w, "esri:ArrayOfRecord");
            ICursor c = t.Search(null, false);
            for (IRow row = c.NextRow(); row != null; row = c.NextRow())
            {
                w.WriteStartElement("Record");
                Type(w, "esri:Record");
                w.WriteStartElement("Values");
                Type(w, "esri:ArrayOfValue");
                for (int i = 0; i < fields.FieldCount; i++)
                {
                    IField f = fields.get_Field(i);
                    object v = f.Type == esriFieldType.esriFieldTypeGeometry && row is IFeature ? ((IFeature)row).Shape : row[i];
                    if (v == null || v is DBNull || (v is IGeometry && ((IGeometry)v).IsEmpty))
                    {
                        w.WriteStartElement("Value");
                        w.WriteAttributeString("xsi", "nil", XsiNS, "true");
                        w.WriteEndElement();
                    }
                    else if (v is IGeometry) XMLSerializer.WriteGeometry(w, "Value", (IGeometry)v, false);
                    else
                    {
                        w.WriteStartElement("Value");
                        Type(w, XsType(f.Type));
                        w.WriteString(v is DateTime ? ((DateTime)v).ToString("s", CultureInfo.InvariantCulture) : Convert.ToString(v, CultureInfo.InvariantCulture));
                        w.WriteEndElement();
                    }
                }
                w.WriteEndElement();
                w.WriteEndElement();
            }
            w.WriteEndElement();
            w.WriteEndElement();
            w.WriteEndElement();
        }

        static void WriteFields(XmlWriter w, IFields fields)
        {
            w.WriteStartElement("Fields");
            Type(w, "esri:Fields");
            w.WriteStartElement("FieldArray");
            Type(w, "esri:ArrayOfField");
            for (int i = 0; i < fields.FieldCount; i++)
            {
                IField f = fields.get_Field(i);
                w.WriteStartElement("Field");
                Type(w, "esri:Field");
                // A field keeps only its name, type and length here; the host's Field elements
                // also hold properties such as nullability, alias name, precision and scale.
                w.WriteElementString("Name", f.Name);
                w.WriteElementString("Type", f.Type.ToString());
                w.WriteElementString("Length", f.Length.ToString(CultureInfo.InvariantCulture));
                w.WriteEndElement();
            }
            w.WriteEndElement();
            w.WriteEndElement();
        }

        static void Type(XmlWriter w, string type) { w.WriteAttributeString("xsi", "type", XsiNS, type); }
        static string Num(double d) { return d.ToString("R", CultureInfo.InvariantCulture); }
        static string XsType(esriFieldType t)
        {
            switch (t)
            {
                case esriFieldType.esriFieldTypeOID:
                case esriFieldType.esriFieldTypeInteger:
                case esriFieldType.esriFieldTypeSmallInteger: return "xs:int";
                case esriFieldType.esriFieldTypeDouble:
                case esriFieldType.esriFieldTypeSingle: return "xs:double";
                case esriFieldType.esriFieldTypeDate: return "xs:dateTime";
                default: return "xs:string";
            }
        }

        /// <summary>Names of the datasets the document defines.</summary>
        internal static List<string> DatasetNames(string file)
        {
            var names = new List<string>();
            foreach (XmlNode n in Load(file).SelectNodes("/*/WorkspaceDefinition/DatasetDefinitions/DataElement/Name")) names.Add(n.InnerText);
            return names;
        }

        static XmlDocument Load(string file)
        {
            var doc = new XmlDocument { XmlResolver = null };
            doc.Load(file);
            return doc;
        }

        /// <summary>
        /// Creates each defined dataset in the folder workspace under its target name (a feature class or a table)
        /// and, unless schemaOnly, inserts its records, telling the progress sinks as the host does: the name when a
        /// dataset is created, the name again before its rows, then one Step per row.
        /// </summary>
        internal static void Import(string file, IWorkspace target, IDictionary<string, string> targetNames, bool schemaOnly, IList<IFeatureProgress> sinks)
        {
            XmlDocument doc = Load(file);
            var fws = (IFeatureWorkspace)target;
            var created = new Dictionary<string, ITable>();
            // Only top-level DataElement entries are read, and each is created as a table or a
            // feature class; the host's documents nest a feature dataset's classes under its
            // Children element, and those nested entries are not read here.
            foreach (XmlElement de in doc.SelectNodes("/*/WorkspaceDefinition/DatasetDefinitions/DataElement"))
            {
                string name = de.SelectSingleNode("Name").InnerText;
                string targetName;
                if (targetNames == null || !targetNames.TryGetValue(name, out targetName)) targetName = name;
                XmlNode shapeType = de.SelectSingleNode("ShapeType");
                IFieldsEdit fields = new FieldsClass();
                foreach (XmlElement fe in de.SelectNodes("Fields/FieldArray/Field"))
                {
                    var type = (esriFieldType)Enum.Parse(typeof(esriFieldType), fe.SelectSingleNode("Type").InnerText);
                    if (type == esriFieldType.esriFieldTypeOID) continue;
                    IFieldEdit f = new FieldClass();
                    f.Name_2 = fe.SelectSingleNode("Name").InnerText;
                    f.Type_2 = type;
                    XmlNode len = fe.SelectSingleNode("Length");
                    if (type == esriFieldType.esriFieldTypeString && len != null) f.Length_2 = Math.Max(1, int.Parse(len.InnerText, CultureInfo.InvariantCulture));
                    if (type == esriFieldType.esriFieldTypeGeometry)
                    {
                        // The geometry definition gets only a geometry type, with no spatial
                        // reference, so imported feature classes lack the coordinate system that
                        // the host's importer restores from the document.
                        IGeometryDefEdit gd = new GeometryDefClass();
                        gd.GeometryType_2 = (esriGeometryType)Enum.Parse(typeof(esriGeometryType), shapeType.InnerText);
                        f.GeometryDef_2 = (IGeometryDef)gd;
                    }
                    fields.AddField(f);
                }
                ITable t;
                if (shapeType != null)
                {
                    XmlNode sf = de.SelectSingleNode("ShapeFieldName");
                    t = (ITable)fws.CreateFeatureClass(targetName, fields, null, null, esriFeatureType.esriFTSimple, sf == null ? "Shape" : sf.InnerText, "");
                }
                else t = fws.CreateTable(targetName, fields, null, null, "");
                created[name] = t;
                foreach (IFeatureProgress s in sinks) s.FeatureClassName = targetName;
            }
            if (schemaOnly) return;
            foreach (XmlElement dd in doc.SelectNodes("/*/WorkspaceData/DatasetData"))
            {
                ITable t;
                string name = dd.SelectSingleNode("DatasetName").InnerText;
                if (!created.TryGetValue(name, out t)) continue;
                foreach (IFeatureProgress s in sinks) { s.FeatureClassName = ((IDataset)t).Name; s.StepValue = 1; }
                var fieldNames = new List<string>();
                var fieldTypes = new List<esriFieldType>();
                foreach (XmlElement fe in dd.SelectNodes("Data/Fields/FieldArray/Field"))
                {
                    fieldNames.Add(fe.SelectSingleNode("Name").InnerText);
                    fieldTypes.Add((esriFieldType)Enum.Parse(typeof(esriFieldType), fe.SelectSingleNode("Type").InnerText));
                }
                foreach (XmlElement rec in dd.SelectNodes("Data/Records/Record"))
                {
                    IRow row = t.CreateRow();
                    int i = 0;
                    foreach (XmlElement v in rec.SelectNodes("Values/Value"))
                    {
                        int at = i < fieldNames.Count ? t.FindField(fieldNames[i]) : -1;
                        esriFieldType type = i < fieldTypes.Count ? fieldTypes[i] : esriFieldType.esriFieldTypeString;
                        i++;
                        if (at < 0 || type == esriFieldType.esriFieldTypeOID || v.GetAttribute("nil", XsiNS) == "true") continue;
                        if (type == esriFieldType.esriFieldTypeGeometry) ((IFeature)row).Shape = XMLSerializer.ReadGeometry(v);
                        else row[at] = Parse(v.InnerText, type);
                    }
                    row.Store();
                    foreach (IFeatureProgress s in sinks) s.Step();
                }
            }
        }

        static object Parse(string s, esriFieldType t)
        {
            switch (t)
            {
                case esriFieldType.esriFieldTypeInteger:
                case esriFieldType.esriFieldTypeSmallInteger: return int.Parse(s, CultureInfo.InvariantCulture);
                case esriFieldType.esriFieldTypeDouble:
                case esriFieldType.esriFieldTypeSingle: return double.Parse(s, CultureInfo.InvariantCulture);
                case esriFieldType.esriFieldTypeDate: return DateTime.Parse(s, CultureInfo.InvariantCulture);
                default: return s;
            }
        }
    }
}
