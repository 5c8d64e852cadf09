// Stand-in for the outside SDF2XML library's clsSDF2XML: turns an SDF text file into an XML file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;

namespace SDF2XML
{
    /// <summary>
    /// Reads an SDF file ("BEGIN X:" / "END X:" sections, "KEY: value" lines, "KEY:" followed by
    /// indented rows of comma separated values, a block closed by "END:") and writes the same
    /// structure as XML: a section or block becomes an element, "KEY: value" a child element with the
    /// value as text, and each row of a row list a Row element holding its values as V elements.
    /// </summary>
    public class clsSDF2XML
    {
        private string m_sdf;
        private string m_xml;

        public string SetSDF { set { m_sdf = value; } }
        public string SetXML { set { m_xml = value; } }

        /// <summary>Converts the SDF file into the XML file; indent is the number of spaces an XML level is indented by.</summary>
        public void ConvertSDF2XML(int indent)
        {
            if (string.IsNullOrEmpty(m_sdf) || !File.Exists(m_sdf))
                throw new FileNotFoundException("SDF file not found: " + m_sdf, m_sdf);
            if (string.IsNullOrEmpty(m_xml))
                throw new ArgumentException("No XML file given.");

            var settings = new XmlWriterSettings { Indent = true, IndentChars = new string(' ', Math.Max(indent, 0)), Encoding = new UTF8Encoding(false) };
            using (var w = XmlWriter.Create(m_xml, settings))
            {
                w.WriteStartDocument();
                w.WriteStartElement("SDF");
                var open = new Stack<string>();   // open sections/blocks (kinds, for END matching)
                bool inRows = false;              // an open row-list element
                int lineNo = 0;
                foreach (string raw in File.ReadLines(m_sdf))
                {
                    lineNo++;
                    string line = raw.Trim();
                    if (line.Length == 0 || line.StartsWith("#")) continue;
                    Match m;
                    if ((m = Regex.Match(line, @"^BEGIN\s+(.+?):?$", RegexOptions.IgnoreCase)).Success)
                    {
                        if (inRows) { w.WriteEndElement(); inRows = false; }
                        w.WriteStartElement(Name(m.Groups[1].Value));
                        open.Push("S:" + Name(m.Groups[1].Value));
                    }
                    else if ((m = Regex.Match(line, @"^END\s*(.*?):?$", RegexOptions.IgnoreCase)).Success && (m.Groups[1].Value.Length == 0 || open.Contains("S:" + Name(m.Groups[1].Value))))
                    {
                        if (inRows) { w.WriteEndElement(); inRows = false; }
                        string want = m.Groups[1].Value.Length == 0 ? null : "S:" + Name(m.Groups[1].Value);
                        if (open.Count == 0) throw new FormatException("Line " + lineNo + ": END without BEGIN.");
                        // END: closes the innermost block; END X: closes up to and including section X.
                        while (open.Count > 0)
                        {
                            string top = open.Pop();
                            w.WriteEndElement();
                            if (want == null || top == want) break;
                        }
                    }
                    else if ((m = Regex.Match(line, @"^([A-Za-z][A-Za-z0-9 _\-/()]*?)\s*:\s*(.*)$")).Success && !IsRow(line))
                    {
                        if (inRows) { w.WriteEndElement(); inRows = false; }
                        string key = Name(m.Groups[1].Value), val = m.Groups[2].Value.Trim();
                        if (val.Length > 0)
                            w.WriteElementString(key, val);
                        else if (IsBlockKey(key))
                        {
                            w.WriteStartElement(key);
                            open.Push("B:" + key);
                        }
                        else
                        {
                            w.WriteStartElement(key);
                            inRows = true;
                        }
                    }
                    else
                    {
                        // a row of values (coordinates, stations...)
                        if (!inRows && open.Count == 0) throw new FormatException("Line " + lineNo + ": values outside any section.");
                        w.WriteStartElement("Row");
                        foreach (string v in line.Split(new[] { ',' }, StringSplitOptions.None))
                            w.WriteElementString("V", v.Trim());
                        w.WriteEndElement();
                    }
                }
                if (inRows) w.WriteEndElement();
                if (open.Count > 0) throw new FormatException("Unclosed section: " + open.Peek().Substring(2));
                w.WriteEndElement();
                w.WriteEndDocument();
            }
        }

        // A key with no value opens a block closed by "END:" when it names a whole item of a
        // section (a reach, a cross-section, a bank...); else its rows follow.
        private static bool IsBlockKey(string key)
        {
            switch (key)
            {
                case "REACH": case "CROSS-SECTION": case "BANK": case "LEVEE": case "INEFFECTIVE": case "BLOCKED": case "BRIDGE": case "STORAGE_AREA":
                    return true;
                default:
                    return false;
            }
        }

        private static bool IsRow(string line) { return Regex.IsMatch(line, @"^[-+0-9.,\sEe]+$"); }

        private static string Name(string s)
        {
            string n = Regex.Replace(s.Trim().ToUpperInvariant(), @"[^A-Z0-9_\-]+", "_").Trim('_');
            if (n.Length == 0 || !char.IsLetter(n[0])) n = "X_" + n;
            return n;
        }
    }
}
