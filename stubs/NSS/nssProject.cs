// Replacement for the NSS server's project class (libStreamstatsDB.nssProject), the version part 008 calls.
// It keeps the project XML and the scenarios it names; the regression equations live in the NSS database, an
// Access file, which this replacement cannot read: LoadNSSdatabase says so and loads nothing.
using System;
using System.IO;
using System.Xml;
using atcUtility;

namespace libStreamstatsDB
{
    public class nssProject
    {
        private string _xml = "";

        public nssDatabase DB { get; } = new nssDatabase();
        public bool Metric { get; set; }
        public atcCollection RuralScenarios { get; } = new atcCollection();
        public atcCollection UrbanScenarios { get; } = new atcCollection();
        public bool SuppressMessages { get; private set; }

        /// <summary>Opens the NSS database. A missing file, and any file (it is an Access database), are refused.</summary>
        public void LoadNSSdatabase(string aFileName)
        {
            DB.FileName = aFileName;
            if (string.IsNullOrEmpty(aFileName) || !File.Exists(aFileName))
                throw new FileNotFoundException("NSS database not found: " + aFileName, aFileName);
            throw new NotSupportedException("The NSS database " + aFileName +
                " is a Microsoft Access file, which cannot be opened here.");
        }

        /// <summary>"SuppressMessages" turns the server's own message boxes off; other prompts are not shown.</summary>
        public int UserMessage(string aPrompt, object aButtons = null, string aTitle = "NSS")
        {
            if (aPrompt == "SuppressMessages") SuppressMessages = true;
            return 1;
        }

        /// <summary>The project XML: NSSproject with NSSScenario children (urban="True"/"False").</summary>
        public string XML
        {
            get { return _xml; }
            set
            {
                Clear();
                var doc = new XmlDocument();
                doc.LoadXml(value);
                _xml = value;
                foreach (XmlElement e in doc.SelectNodes("NSSproject/NSSScenario"))
                {
                    var s = new nssScenario(this, e);
                    (s.Urban ? UrbanScenarios : RuralScenarios).Add(s);
                }
            }
        }

        public void Clear()
        {
            _xml = "";
            RuralScenarios.Clear();
            UrbanScenarios.Clear();
        }
    }
}
