// Replacement for the NSS server's database class (libStreamstatsDB.nssDatabase): its states and sources, as read
// from the NSS database; nothing is read here (see nssProject.LoadNSSdatabase), so both stay empty.
using System.Data;
using atcUtility;

namespace libStreamstatsDB
{
    public class nssDatabase
    {
        public string FileName { get; set; }
        /// <summary>The open connection to the database file; none here.</summary>
        public IDbConnection DB { get; set; }
        public atcCollection States { get; } = new atcCollection();
        public atcCollection Sources { get; } = new atcCollection();
    }
}
