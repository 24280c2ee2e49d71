using System;

namespace EvnoTix.Models.VRPDB
{
    /// <summary>
    /// A visible WebApps row as Apps reads it, with the expiry date and licence count decoded.
    /// </summary>
    public class WebApps
    {
        public int AppID { get; set; }
        public string AppName { get; set; }
        public DateTime ExpirationDateE { get; set; }
        public int Licenses { get; set; }
    }
}
