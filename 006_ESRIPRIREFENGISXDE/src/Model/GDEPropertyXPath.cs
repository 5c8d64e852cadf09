using System;
using System.Text;
using ESRI.PRIREFEN.GISXDE.Config;

namespace ESRI.PRIREFEN.GISXDE.Model
{
    /// <summary>
    /// GDE Property XPath
    /// </summary>
    class GDEPropertyXPath
    {
        /// <summary>
        /// GDE Property Value
        /// </summary>
        private Object m_Value;

        /// <summary>
        /// GDE Property XPath
        /// </summary>
        string m_pXPath = "";

        /// <summary>
        /// GDE Property XPath Type
        /// </summary>
        private XPATHResultType m_pType = XPATHResultType.NodeSet;

        /// <summary>
        /// Initializes a new instance of the <see cref="GDEPropertyXPath"/> class.
        /// </summary>
        /// <param name="propertyXPath">The property X path.</param>
        internal GDEPropertyXPath(string propertyXPath)
        {
            if (propertyXPath == null)
                throw new Exception("GDEPropertyXPath::Null argument");

            // Every space is dropped so the prefix tests and the placeholder patterns in
            // SetParameterValue match regardless of spacing; a space inside a quoted literal is
            // dropped too.
            StringBuilder sB = new StringBuilder();
            foreach (char c in propertyXPath)
            {
                if (c == ' ') continue;

                sB.Append(c);
            }

            m_pXPath = sB.ToString();

            // The prefix test is case-insensitive; anything that is neither "count(" nor
            // "gdeaction" stays a NodeSet.
            if (m_pXPath.ToLower().StartsWith("count("))
            {
                m_pType = XPATHResultType.Count;
            }
            else if (m_pXPath.ToLower().StartsWith("gdeaction"))
            {
                m_pType = XPATHResultType.GDEAction;
            }
        }

        /// <summary>
        /// Gets the X path.
        /// </summary>
        /// <value>
        /// The X path.
        /// </value>
        internal string XPath
        {
            get { return m_pXPath; }
        }

        /// <summary>
        /// Gets the type.
        /// </summary>
        /// <value>
        /// The type.
        /// </value>
        internal XPATHResultType Type
        {
            get { return m_pType; }
        }

        /// <summary>
        /// Gets or sets the value.
        /// </summary>
        /// <value>
        /// The value.
        /// </value>
        internal Object Value
        {
            get { return m_Value; }
            set { m_Value = value; }
        }

        /// <summary>
        /// Sets the parameter value.
        /// </summary>
        /// <param name="parameterName">Name of the parameter.</param>
        /// <param name="value">The value.</param>
        internal void SetParameterValue(string parameterName, string value)
        {
            // A "position()" parameter is numeric and its placeholder is "position()=?"; any other
            // name is a string placeholder "name='?'". For "@id" and "5" the text "@id='?'"
            // becomes "@id='5'". Every occurrence is replaced.
            string oldValue = (parameterName == "position()") ? parameterName + "=?" : parameterName + "='?'";
            string newvalue = (parameterName == "position()") ? parameterName + "=" + value : parameterName + "='" + value + "'";
            m_pXPath = m_pXPath.Replace(oldValue, newvalue);
        }

        /// <summary>
        /// Compiles this instance.
        /// </summary>
        /// <returns></returns>
        internal bool Compile()
        {
            // Any '?' left means a parameter was not filled; a literal '?' in the expression also
            // makes this return false.
            if (m_pXPath.IndexOf('?') >= 0)
                return false;

            return true;
        }

        internal int ParameterCount()
        {
            int nBr = 0;
            foreach (char c in m_pXPath)
            {
                if (c == '?') nBr++;
            }

            return nBr;
        }

        internal string GetParameterName(int index)
        {
            bool bFound = false;
            string sXpath = m_pXPath;
            int start = 0, pos = 0;
            string n = "";
            // Walks to the index-th '?' (counting from 1); pos ends at that '?' character. With
            // index 0 nothing is found and an empty name is returned.
            for (int i = 0; i < index; i++)
            {
                int j = sXpath.IndexOf('?');
                bFound = false;
                if (j >= 0)
                {
                    bFound = true;
                    sXpath = sXpath.Substring(j + 1);
                    pos += (i == 0) ? j : j + 1;
                }
            }

            if (bFound)
            {
                sXpath = m_pXPath.Substring(0, pos);
                // Steps back over "=" for position(), or over "='" for a quoted parameter, so pos
                // lands just past the name.
                if (sXpath.EndsWith("position()="))
                {
                    pos--;
                }
                else
                    pos -= 2;

                sXpath = m_pXPath.Substring(0, pos);

                // The name is taken from after the last '[' before it; for "a[@id='?']" index 1
                // gives "@id".
                start = sXpath.LastIndexOf('[') + 1;
                n = m_pXPath.Substring(start, pos - start);
            }

            return n;
        }
    }
}
