/*
 * Holds one compiled XSLT stylesheet and an optional set of string parameters for applying it to
 * XML strings. A Load overload must succeed first: each one discards any earlier stylesheet and
 * parameters before compiling, and clears everything again if compiling throws. Parameters can be
 * added only while a stylesheet is loaded, and Transform passes them on every call until the next
 * Load or removeAllParameters.
 */
using System;
using System.Xml;
using System.Xml.Xsl;
using System.Xml.XPath;

namespace ESRI.PRIREFEN.GISXDE.XmlUtils
{
	public class XMLTransformer
	{
		private string msTransformPath = "";
		private XslCompiledTransform mTemplate;
		/// <summary>
		/// Null until the first AddParam; a null list means the transform runs with no parameters.
		/// </summary>
		private XsltArgumentList mArgs;

		public XMLTransformer()
		{
		}

		public string TransformPath
		{
			get
			{
				return msTransformPath;
			}
		}

		public bool TemplateIsLoaded
		{
			get
			{
				return (mTemplate != null);
			}
		}

		public bool HasParameters
		{
			get
			{
				return (mArgs != null);
			}
		}

		public void removeAllParameters()
		{
			mArgs = null;
		}

		public bool HasParameter(string paramName)
		{
			return HasParameter(paramName, "");
		}

		public bool HasParameter(string paramName, string namespaceURI)
		{
			if (!HasParameters)
			{
				return false;
			}	

			// The cast suits the string values added through AddParam; a parameter whose value is
			// empty counts as absent.
			string val = (string)mArgs.GetParam(paramName, namespaceURI);
			return (val != null && val.Length > 0);
		}

		public void AddParam(string paramName, string val)
		{
			AddParam(paramName, "", val);
		}

		public void AddParam(string paramName, string namespaceURI, string val)
		{
			// Every Load clears mArgs, so parameters have to be added after loading the stylesheet
			// they belong to.
			if (mTemplate == null)
			{
				throw new InvalidOperationException("No template has been loaded");
			}
			if (mArgs == null)
			{
				mArgs = new XsltArgumentList();
			}
			mArgs.AddParam(paramName, namespaceURI, val);
		}

		public bool Load(XmlReader transformFile)
		{
			try
			{
				mTemplate = null;
				mArgs = null;
				mTemplate = new XslCompiledTransform();
				mTemplate.Load(transformFile);
				msTransformPath = transformFile.ToString();
			}
			catch(Exception e)
			{
				mTemplate = null;
				mArgs = null;
				msTransformPath = "";
				throw e;
			}

			return (mTemplate != null);
		}		

		public bool Load(string transformFile)
		{
			try
			{
				mTemplate = null;
				mArgs = null;
				mTemplate = new XslCompiledTransform();
				mTemplate.Load(transformFile);
				msTransformPath = transformFile;
			}
			catch(Exception e)
			{
				mTemplate = null;
				mArgs = null;
				msTransformPath = "";
				throw e;
			}

			return (mTemplate != null);
		}

		public bool Load(string transformFile, XsltSettings settings)
		{
			try
			{
				mTemplate = null;
				mArgs = null;
				mTemplate = new XslCompiledTransform();
				if (settings == null)
				{
					mTemplate.Load(transformFile);
				}
				else
				{
					// Non-null settings are paired with an XmlUrlResolver so the stylesheet's
					// imports and includes can be resolved; null settings fall back to the plain
					// Load.
					mTemplate.Load(transformFile, settings, new XmlUrlResolver());
				}
				msTransformPath = transformFile;
			}
			catch(Exception e)
			{
				mTemplate = null;
				mArgs = null;
				msTransformPath = "";
				throw e;
			}

			return (mTemplate != null);
		}

		public string Transform(string xmlString)
		{
			if (mTemplate == null)
			{
				// With no stylesheet loaded, the input is ignored and an empty string is returned
				// instead of an exception.
				return "";
			}

			string result = "";
			System.Xml.XmlDocument xDoc = null;
			try
			{
				xDoc = new XmlDocument();
				// The input is loaded without a resolver, so external DTDs or entities it refers
				// to are not fetched; load failures are rethrown with the original as inner
				// exception.
				xDoc.XmlResolver = null;
				xDoc.Load(new System.IO.StringReader(xmlString));
			}
			catch(Exception e)
			{
				throw new Exception("Error loading the xml document", e);
			}

			System.IO.StringWriter sw = new System.IO.StringWriter();
			try 
			{
				mTemplate.Transform(xDoc.CreateNavigator(), mArgs, sw);
				result = sw.ToString();
			}
			catch(Exception e)
			{
				throw new Exception("Error transforming xml document", e);
			}

			return result;
		}
	}
}
