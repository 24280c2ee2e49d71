/*
 * Loads the visible WebApps rows once, at construction. For each app it derives a licence count
 * and an expiration date by passing the stored text through Common.RENROZOEncrypt with mode 1 and
 * checking the fields that call yields. LoadApps accepts a value only when those fields match the
 * row's AppID and AppName, the StoreName INI entry and Common.StoreNo. Otherwise the licences fall
 * back to 0 and the date to one day before now.
 */
using System;
using System.Collections.Generic;
using System.Data;
using DrareRel;
using EvnoTix.Models.VRPDB;

namespace EvnoTix
{
    public class Apps
    {
        string _timeCreated = "";
        List<WebApps> _apps = new List<WebApps>();

        public Apps()
        {
            _timeCreated = DateTime.Now.ToString();
            // The list is filled only here, so the singleton registered in Startup keeps the rows
            // it read on first resolution, and later changes to WebApps are not picked up.
            LoadApps();
        }

        public List<WebApps> GetApps()
        {
            // Returns the live list rather than a copy, so every caller shares it.
            return _apps;
        }

        void LoadApps()
        {
            var dt = Common.SQLWithResults("SELECT * FROM WebApps  with (nolock) Where isVisible = 1 ORDER BY AppID;", false, 500000);

            WebApps wa;
            foreach(DataRow r in dt.Rows)
            {
                wa = new WebApps()
                {
                    AppID = Convert.ToInt32(r["AppId"]),
                    AppName = r["AppName"].ToString(),
                    ExpirationDateE = GetEncryptedDate(r["ExpirationDate"].ToString(), Convert.ToInt32(r["AppId"]), r["AppName"].ToString()),
                    Licenses = GetEncryptedLicenses(r["Licenses"].ToString(), Convert.ToInt32(r["AppId"]), r["AppName"].ToString())
                };
                _apps.Add(wa);
            }
        }

        /// <summary>
        /// The transformed text must end with the appId digits, and the part before them is parsed
        /// as the count: for appId 17, "2517" gives 25. A mismatch, a too-short string or an
        /// unparsable prefix gives 0.
        /// </summary>
        int GetEncryptedLicenses(string v, int appId)
        {
            try
            {
                int lengthAppId = appId.ToString().Length;

                var r = Common.RENROZOEncrypt(1, v).ToString();
                if (appId.ToString() != r.Substring(r.Length - lengthAppId))
                    return 0;

                return Convert.ToInt32(r.Substring(0, r.Length - lengthAppId));
            }
            catch (Exception e)
            {
                return 0;
            }
        }
        /// <summary>
        /// The transformed text is split on ';' as name;count;appId;store name;store number, so
        /// "A;5;17;S;9" yields 5 for app 17 named A in store S number 9. Fewer than five fields
        /// throw, and the catch turns that into 0.
        /// </summary>
        int GetEncryptedLicenses(string v, int appId, string appName)
        {
            try
            {
                var sa = Common.RENROZOEncrypt(1, v).ToString().Split(';');

                if (appId.ToString() != sa[2] || appName != sa[0] || Common.StoreNo != sa[4] || Common.GetFromINI("StoreName") != sa[3])
                    return 0;

                return Convert.ToInt32(sa[1]);
            }
            catch (Exception e)
            {
                return 0;
            }
        }

        DateTime GetEncryptedDate(string d, int appId, string appName)
        {
            DateTime dt;
            try
            {
                // A value that already parses as a plain date is refused and reported as one day
                // before now, so only transformed values can set an expiration.
                if (DateTime.TryParse(d, out dt))
                    return DateTime.Now.AddDays(-1);

                var sa = Common.RENROZOEncrypt(1, d).ToString().Split(';');

                // The field order differs from the licence layout: appId comes first, the name
                // second and the date third.
                if (appId.ToString() != sa[0] || appName != sa[1] || Common.StoreNo != sa[4] || Common.GetFromINI("StoreName") != sa[3])
                    return DateTime.Now.AddDays(-1);

                if (DateTime.TryParse(sa[2], out dt))
                    return dt;

                return DateTime.Now.AddDays(-1);
            }
            catch (Exception e)
            {
                return DateTime.Now.AddDays(-1);
            }
        }

        DateTime GetEncryptedDate(string d, int appId)
        {
            DateTime dt;
            try
            {
                if (DateTime.TryParse(d, out dt))
                    return DateTime.Now.AddDays(-1);

                var r = Common.RENROZOEncrypt(1, d).ToString();
                int lengthAppId = appId.ToString().Length;

                if (appId.ToString() != r.Substring(r.Length - lengthAppId))
                    return DateTime.Now.AddDays(-1);

                if (DateTime.TryParse(r.Substring(0, r.Length - lengthAppId), out dt))
                    return dt;


                return DateTime.Now.AddDays(-1);
            }
            catch (Exception e)
            {
                return DateTime.Now.AddDays(-1);
            }
        }
    }

}
