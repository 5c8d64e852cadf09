/*
 * Static helpers load XML text or files into XmlDocument objects, write XML strings back to disk
 * as indented files, and read attributes and the leading declaration from XML text. ReadXMLFile
 * reads the whole file and hands the text to ReadXMLContent, so file and string input share the
 * same parsing and error handling. Failure messages go into one static field shared by all
 * callers, which ReadXMLContent and WriteXMLFile reset to empty when they start, so LastError
 * reflects only the most recent call. Parse and write failures are thrown as an Exception built
 * from that message, while a missing input file is reported by a null return instead.
 */
using System;
using System.IO;
using System.Xml;

namespace ESRI.PRIREFEN.GISXDE.XmlUtils
{
    public static class XMLFile
    {
        /// <summary>
        /// Number of indent characters per nesting level in the indented output of WriteXMLFile.
        /// </summary>
        static readonly int INDENT = 4;
        /// <summary>
        /// Shared by every caller; read it through LastError after a null return or a caught
        /// exception.
        /// </summary>
        static string msLastError = "";

        public static string LastError
        {
            get
            {
                return msLastError;
            }
        }

        /// <summary>
		/// This method opens an XMLDocument from an xml file.
		/// </summary>
		/// <param name="xmlfilename"> A string filename representing the xml file
		/// to read from</param>
		/// <returns> XmlDocument representing the xmldocument from the file.</returns>
        public static XmlDocument ReadXMLFile(string xmlfilename)
        {
            // A missing file is the one case reported by a null return and a LastError message
            // instead of an exception.
            if (!File.Exists(xmlfilename))
            {
                msLastError = xmlfilename + " does not exist";
                return null;
            }

            StreamReader xmlSource = new StreamReader(xmlfilename);
            try
            {
                xmlSource.BaseStream.Seek(0, SeekOrigin.Begin);
                return ReadXMLContent(xmlSource.ReadToEnd());
            }
            finally
            {
                // Runs even when ReadXMLContent throws, so the file is closed on parse errors too.
                if (xmlSource != null)
                {
                    xmlSource.Close();
                    xmlSource.Dispose();
                    xmlSource = null;
                }
            }
        }


		/// <summary>
		/// This method opens an XMLDocument from a string.
		/// </summary>
		/// <param name="xmlcontent"> A string representation of an xml document.</param>
		/// <returns> XmlDocument representing the xmldocument from the string.</returns>
		public static XmlDocument ReadXMLContent(string xmlcontent)
		{
			msLastError = "";
			XmlDocument xmlContents = new XmlDocument();
			// With no resolver, LoadXml does not fetch external DTDs or entities that the text
			// refers to.
			xmlContents.XmlResolver = null;
			try
			{
				xmlContents.LoadXml(xmlcontent);
			}
			catch (XmlException e)
			{
				xmlContents = null;
				// The message gives the line and position where parsing stopped, and the
				// XmlException is kept as the inner exception.
				msLastError = "The following parse error was encountered loading the xml:\r\n" +
					String.Format("Line: {0}, Pos: {1}\r\n{2}\r\n{3}", e.LineNumber, e.LinePosition, e.Message, e.StackTrace);
                throw new Exception(msLastError, e);
            }
            catch (Exception e)
            {
                xmlContents = null;
                // Any other failure is also rethrown wrapped; this message is built from the
                // caught exception's InnerException, so it can be just the 'Exception: ' prefix.
                msLastError = "Exception: " + e.InnerException;
                throw new Exception(msLastError, e);
            }

            return xmlContents;
        }


		/// <summary>
		/// This method writes the xml string to a file
		/// </summary>
		/// <param name="xmlfilename">The filename to write the xmlcontent to.</param>
		/// <param name="xmlcontent">The string representing the xml document to write.</param>
		/// <returns>bool indicating success of writing the xml file.</returns>
        public static bool WriteXMLFile(string xmlfilename, string xmlcontent)
        {
            bool success = false;

            msLastError = "";

            string folder = Path.GetDirectoryName(xmlfilename);
            // Missing parent folders are created before anything is parsed or written.
            if (!Directory.Exists(folder))
            {
                DirectoryInfo newFolder = Directory.CreateDirectory(folder);
                if (!newFolder.Exists)
                {
                    msLastError = "The folder '" + folder + "' containing the xml file does not exist and cannot be created.";
                    throw new Exception(msLastError);
                }
            }

            XmlDocument xmlContents = new XmlDocument();
            xmlContents.XmlResolver = null;

            try
            {
                // The content is parsed before the writer is created, so text that is not
                // well-formed throws without creating or truncating the target file.
                xmlContents.LoadXml(xmlcontent);
            }
            catch (XmlException e)
            {
                xmlContents = null;
                msLastError = "The following parse error was encountered while loading the xml for write:\r\n" +
                                String.Format("Line: {0}, Pos: {1}\r\n{2}\r\n{3}", e.LineNumber, e.LinePosition, e.Message, e.StackTrace);
                throw new Exception(msLastError);
            }
            XmlTextWriter xmlWriter = null;
            try
            {
                // A null encoding makes XmlTextWriter write UTF-8; an existing file at this path
                // is overwritten.
                xmlWriter = new XmlTextWriter(xmlfilename, null);
                xmlWriter.Formatting = System.Xml.Formatting.Indented;
                xmlWriter.Indentation = INDENT;
                xmlContents.Save(xmlWriter);
                xmlWriter.Flush();
                success = true;
            }
            catch (XmlException e)
            {
                success = false;
                xmlContents = null;
                msLastError = "The following parse error was encountered while writing the xml:\r\n" +
                                String.Format("Line: {0}, Pos: {1}\r\n{2}\r\n{3}", e.LineNumber, e.LinePosition, e.Message, e.StackTrace);
                throw new Exception(msLastError);
            }
            catch (IOException ioe)
            {
                success = false;
                xmlContents = null;
                msLastError = String.Format("The following io error was encountered while writing the xml:\r\n" + ioe.InnerException);
                throw new Exception(msLastError);
            }
            catch (Exception e)
            {
                xmlContents = null;
                success = false;
                msLastError = "Exception: " + e.InnerException;
                throw new Exception(msLastError);
            }
            finally
            {
                // Closing here releases the file whether Save succeeded or threw.
                if (xmlWriter != null)
                {
                    xmlWriter.Close();
                }
                xmlWriter = null;
            }


            // Every failure path above throws, so a value that is returned is always true.
            return success;
        }

        public static string SafeGetAttribute(XmlNode node, string attribute)
        {
            // A null node, a missing attribute and an attribute with a null value all give an
            // empty string.
            if (node == null)
            {
                return "";
            }

            string attributeValue = "";
            try
            {
                XmlNode attributeNode = node.Attributes.GetNamedItem(attribute);
                if (attributeNode != null)
                {
                    attributeValue = attributeNode.Value;
                    if (attributeValue == null)
                    {
                        attributeValue = "";
                    }
                }
            }
            catch (Exception ex)
            {
                attributeValue = "";
                // Reached, for example, when node has no attribute collection, as for non-element
                // nodes whose Attributes is null; the new exception names both the attribute and
                // the node.
                throw new Exception("Exception reading xml attribute '" + attribute + "' from node '" + node.Name + "'", ex);
            }

            return attributeValue;
        }

        public static bool HasPI(string xmlString)
        {
            if ((xmlString == null) || (xmlString.Length == 0))
            {
                return false;
            }
            // Matching ignores case but needs a space after 'xml', so whitespace or any other
            // character before the declaration gives false.
            return xmlString.StartsWith("<?xml ", true, System.Globalization.CultureInfo.CurrentCulture);
        }

        public static string RemovePI(string xmlString)
        {
            if (!HasPI(xmlString))
            {
                return xmlString;
            }
            // Drops everything up to and including the first '?>'; for '<?xml
            // version="1.0"?>\n<a/>' the result is '\n<a/>', keeping whitespace that follows the
            // declaration.
            int index = xmlString.IndexOf("?>");
            index = index + 2;
            string newXMLString = xmlString.Substring(index);
            return newXMLString;
        }
    }
}
