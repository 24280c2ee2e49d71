/*
 * Lists predefined SQL queries from the rpqueries table and runs a chosen one, showing its rows
 * and offering them as CSV or HTML downloads. Every action first requires a UserName in session.
 * Index and both QueryData actions also check the app's expiry date and licence count. Both
 * QueryData actions also check the per-query permission in UsersManager. GET QueryData scans the
 * stored query text for /^...^/ markers and runs it at once only when there are none; otherwise it
 * returns the markers as a form. POST QueryData writes the submitted values into those markers and
 * runs the query, and the rendered results are kept in session under GUID names that Download
 * serves.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using EvnoTix.Data;
using EvnoTix.Models;
using EvnoTix.Models.VRPDB;

namespace EvnoTix.Controllers
{
    /// <summary>
    ///     used to run predefined queries from rpqueries[Query] field
    /// </summary>
    public class rpBinPlacementController : Controller
    {
        private readonly RENROZOLogger _logger;
        private readonly UsersManager _UsersManager;
        private readonly Apps _Apps;
        /// <summary>
        /// Parameter sets for "rpBinPlacement"/"Default", read once per controller and passed into
        /// every view model built here.
        /// </summary>
        private readonly Dictionary<string, string[]> _params;
        private readonly RENROZOData _RENROZOData;
        /// <summary>
        /// The Apps entry named "rpBinPlacement"; First throws if there is none, so the controller
        /// cannot be constructed without it.
        /// </summary>
        private readonly WebApps _App;
        public rpBinPlacementController(ILoggerProvider loggerProvider, UsersManager usersManager, Apps apps, WebAppsParams webAppParams, RENROZOData renroZoData)
        {
            // The cast requires the provider to return a RENROZOLogger; any other logger type
            // throws InvalidCastException here.
            _logger = (RENROZOLogger)loggerProvider.CreateLogger(nameof(rpBinPlacementController));
            _UsersManager = usersManager;
            _Apps = apps;
            _params = webAppParams.GetWebAppParams("rpBinPlacement", "Default");
            _RENROZOData = renroZoData;
            _App = _Apps.GetApps().First(a => a.AppName == "rpBinPlacement");
        }

        public IActionResult index()
        {
            if (HttpContext.Session.GetString("UserName") == null)
                return RedirectToAction("Login", "MainMenu");
            ViewData["UserName"] = HttpContext.Session.GetString("UserName");
            // An expired app sends the user back to the main menu before any query is listed.
            if (_App.ExpirationDateE < DateTime.Now)
                return RedirectToAction("Index", "MainMenu");
            // A lack of free licences does not block the page; it only names a modal dialog for
            // the view to show.
            if (!_UsersManager.WebAppAllowedToUse(this._App.AppName, this._App.Licenses, this.HttpContext))
                this.ViewData["ShowModalDialog"] = "_DialogMessageModalNoMoreLicenses";
            // Only queries with a nonzero WebSuite are listed, and any query with an 'execute'
            // entry in QueryScheduler is excluded.
            DataTable dt = _RENROZOData.SQLWithResults("select a.* from rpqueries a  with (nolock) where not exists(select * from QueryScheduler b  with (nolock) where a.queryid=b.queryid and destinationtype='execute') AND a.WebSuite != 0 ORDER BY a.QueryID");
            AddAllowedToRunColumn(dt);
            ViewData["dt"] = dt;
            MainMenuMessage message = new MainMenuMessage();
            return View(message);
        }

        private void AddAllowedToRunColumn(DataTable dt)
        {
            // The column is added untyped, so it holds strings; each row gets "1" when OkToRun
            // allows the current user that QueryID, else "0".
            dt.Columns.Add(new DataColumn("AllowedToRun"));
            foreach (DataRow dr in dt.Rows)
                dr["AllowedToRun"] = _UsersManager.OkToRun(HttpContext.Session.GetString("UserName"), Convert.ToInt32(dr["QueryID"])) ? "1" : "0";
        }

        public IActionResult Download(string fileName)
        {
            if (HttpContext.Session.GetString("UserName") == null)
                return RedirectToAction("Login", "MainMenu");
            // fileName is a session key written by QueryData, so only files produced earlier in
            // the same session are found; a null name or a missing key gives 404.
            var content = fileName == null ? null : HttpContext.Session.GetString(fileName);
            if (content == null)
                return NotFound();
            // Content is sent as UTF-8 bytes; a name ending in ".csv" is served as text/csv and
            // any other name as text/html.
            return File(System.Text.Encoding.UTF8.GetBytes(content), fileName.EndsWith(".csv") ? "text/csv" : "text/html", fileName);
        }


        public IActionResult QueryData(int id)
        {
            if (HttpContext.Session.GetString("UserName") == null)
                return RedirectToAction("Login", "MainMenu");
            if (_App.ExpirationDateE < DateTime.Now)
                return RedirectToAction("Index", "MainMenu");
            if (!_UsersManager.WebAppAllowedToUse(this._App.AppName, this._App.Licenses, this.HttpContext))
                this.ViewData["ShowModalDialog"] = "_DialogMessageModalNoMoreLicenses";
            // An id of 0 or a query the user may not run sends them back to the list.
            if ((id == 0 || !_UsersManager.OkToRun(HttpContext.Session.GetString("UserName"), id)))
                return RedirectToAction("Index");

            ViewData["UserName"] = HttpContext.Session.GetString("UserName");
            // Rows[0][0] below is the Query column, the SQL text to run.
            DataTable dtqry = _RENROZOData.SQLWithResults("SELECT Query, QueryName, [TempTable], [AppendToQry] FROM rpQueries  with (nolock) WHERE QueryID =" + id.ToString());

            string qry;

            // With no stored query, the view gets an empty parameter list and the error message
            // instead of results.
            if (dtqry == null || dtqry.Rows.Count == 0 || dtqry.Rows[0][0] == null)
            {
                ViewData["ErrorMessage"] = "Query " + id.ToString() + " not found";
                _logger.LogError("User: " + this.HttpContext.Session.GetString("UserName") + "QueryId =" + id.ToString(), new object());
                return View(new RpQueryViewModel(this._params, new List<RpQueryParameterView>()));
            }

            var qrypreparecode = "";
            // For a TempTable value such as "BinTmp", the prefix is "if
            // OBJECT_ID('tempdb.dbo.BinTmp','U') is not null drop table BinTmp ", so the stored
            // query can create that table again.
            if (dtqry.Rows[0]["TempTable"].ToString() != "")
                qrypreparecode += "if OBJECT_ID('tempdb.dbo." + dtqry.Rows[0]["TempTable"].ToString() + "','U') is not null drop table " + dtqry.Rows[0]["TempTable"].ToString() + " ";
            qry = qrypreparecode + dtqry.Rows[0][0].ToString();
            ViewData["QueryName"] = dtqry.Rows[0]["QueryName"].ToString();
            List<RpQueryParameter> prms = new List<RpQueryParameter>();

            // If the scan fails, prms stays empty, so the query below runs as if it had no
            // parameters.
            try
            {
                prms = GetParametersList(id, qry);
            }
            catch (Exception ex)
            {
                _logger.Log(LogLevel.Error, default(EventId), "exception in GetParametersList with query " + id.ToString(), ex, null);
                ViewData["ErrorMessage"] = "Query " + id.ToString() + " exception:" + ex.Message;

            }

            DataTable dt;

            // Only marker-free queries run on GET; a query with markers shows an empty table and a
            // form built from prms.
            if (!prms.Any())
            {
                try
                {

                    if (dtqry.Rows[0]["TempTable"].ToString() != "")
                    {
                        // With a temp table, the stored SQL is followed by a select from that
                        // table, then any text held in AppendToQry.
                        qry += $@" 
                                    select * from " + dtqry.Rows[0]["TempTable"].ToString() + " " + dtqry.Rows[0]["AppendToQry"].ToString();
                        dt = _RENROZOData.SQLWithResults(qry);
                    }
                    else
                    {
                        dt = _RENROZOData.SQLWithResults(qry);
                    }


                }
                catch (Exception ex)
                {
                    dt = new DataTable();
                    _logger.Log(LogLevel.Error, default(EventId), "exception while running query " + id.ToString(), ex, null);
                    ViewData["ErrorMessage"] = "Query " + id.ToString() + " exception:" + ex.Message;
                }
            }
            else
            {
                dt = new DataTable();
            }

            // A null result from SQLWithResults is reported as an error and replaced by an empty
            // table, so the view always gets a table.
            if (dt == null)
            {
                ViewData["ErrorMessage"] = "Query " + id.ToString() + " executed with errors, please see log for details ";
                dt = new DataTable();
            }

            DataSet ds = new DataSet();
            ds.Tables.Add(dt);
            ViewData["ds"] = ds;
            List<RpQueryParameterView> param = new List<RpQueryParameterView>();
            foreach (RpQueryParameter p in prms)
            {
                param.Add(p);
            }

            RpQueryViewModel m = new RpQueryViewModel(this._params, param);


            // Download files are made only when there is at least one row.
            if (dt != null && dt.Rows.Count > 0)
            {
                string CSVString = DrareRel.Common.DT2CSV(ref dt, true);
                string HTMLString = DrareRel.Common.GenerateHTMLTable(ref dt, true);
                // The CSV and HTML names use separate GUIDs, and each name is the session key that
                // Download reads back.
                m.CSVFileName = Guid.NewGuid() + ".csv";
                m.HTMLFileName = Guid.NewGuid() + ".html";
                HttpContext.Session.SetString(m.CSVFileName, CSVString);
                HttpContext.Session.SetString(m.HTMLFileName, HTMLString);
            }



            return View(m);
        }

        [HttpPost]
        [ValidateAntiForgeryToken]
        public IActionResult QueryData(RpQueryViewModel model)
        {
            if (HttpContext.Session.GetString("UserName") == null)
                return RedirectToAction("Login", "MainMenu");
            ViewData["UserName"] = HttpContext.Session.GetString("UserName");
            if (_App.ExpirationDateE < DateTime.Now)
                return RedirectToAction("Index", "MainMenu");
            if (!_UsersManager.WebAppAllowedToUse(this._App.AppName, this._App.Licenses, this.HttpContext))
                this.ViewData["ShowModalDialog"] = "_DialogMessageModalNoMoreLicenses";
            // The query id comes from the first submitted parameter, so a post with no parameters
            // throws here.
            var queryid = model.QueryParameters.First().QueryId;
            // Permission is checked again on post because the id comes from form data, not from
            // the URL.
            if (!_UsersManager.OkToRun(HttpContext.Session.GetString("UserName"), queryid))
                return RedirectToAction("Index");

            var dt = _RENROZOData.SQLWithResults("SELECT Query, QueryName, [TempTable], [AppendToQry] FROM rpQueries  with (nolock) WHERE QueryID =" + queryid.ToString());
            if (dt == null || dt.Rows.Count == 0 || dt.Rows[0][0] == null)
            {
                ViewData["ErrorMessage"] = "Query " + queryid.ToString() + " not found";
                _logger.LogError("User: " + HttpContext.Session.GetString("UserName") + "QueryId =" + queryid.ToString(), new object());

                return View(new RpQueryViewModel(this._params, new List<RpQueryParameterView>()));
            }

            var preparecode = "";
            if (dt.Rows[0]["TempTable"].ToString() != "")
                preparecode += "if OBJECT_ID('tempdb.dbo." + dt.Rows[0]["TempTable"].ToString() + "','U') is not null drop table " + dt.Rows[0]["TempTable"].ToString() + " ";
            string qry = preparecode + dt.Rows[0][0].ToString();
            ViewData["QueryName"] = dt.Rows[0]["QueryName"].ToString();
            List<RpQueryParameter> prms = new List<RpQueryParameter>();
            var dataTable = new DataTable();

            try
            {
                // The scan, fill, replace and rescan steps run in this order, and any marker still
                // found after replacement stops the query before it runs.
                prms = GetParametersList(queryid, qry);
                SetValuesForParams(prms, model.QueryParameters);
                qry = InsertParameterValuesIntoQuery(qry, prms);
                List<RpQueryParameter> prmsnew = GetParametersList(queryid, qry);
                if (prmsnew.Any())
                    throw new Exception("Not binded parametrs found");

                if (dt.Rows[0]["TempTable"].ToString() != "")
                {
                    // The select from the temp table and the AppendToQry text are appended exactly
                    // as in the GET action.
                    qry += $@" 
                                    
    select * from " + dt.Rows[0]["TempTable"].ToString() + " " + dt.Rows[0]["AppendToQry"].ToString();
                    // prms is also passed to SQLWithResults along with the text in which its
                    // markers were already replaced.
                    dataTable = _RENROZOData.SQLWithResults(qry, prms);
                }
                else
                {
                    dataTable = _RENROZOData.SQLWithResults(qry, prms);
                }

                // A null result is turned into an empty table before throwing, so the view below
                // still gets a table.
                if (dataTable == null)
                {
                    dataTable = new DataTable();
                    throw new Exception("No results were returned ");
                }
            }
            catch (Exception ex)
            {
                _logger.Log(LogLevel.Error, default(EventId), "", ex, null, HttpContext.Session.GetString("UserName"), qry, queryid);
                // += adds this text after any error message already in ViewData.
                ViewData["ErrorMessage"] += "Error while processing Query: " + ex.Message;

            }

            DataSet ds = new DataSet();
            ds.Tables.Add(dataTable);
            ViewData["ds"] = ds;
            List<RpQueryParameterView> param = new List<RpQueryParameterView>();
            // After SetValuesForParams, these parameters carry the submitted values, so the form
            // shows them again.
            foreach (RpQueryParameter p in prms)
            {
                param.Add(p);
            }

            var rpQueryViewModel = new RpQueryViewModel(this._params, param);

            if (dataTable != null && dataTable.Rows.Count > 0)
            {

                string CSVString = DrareRel.Common.DT2CSV(ref dataTable, true);
                string HTMLString = DrareRel.Common.GenerateHTMLTable(ref dataTable, true);
                rpQueryViewModel.CSVFileName = Guid.NewGuid() + ".csv";
                rpQueryViewModel.HTMLFileName = Guid.NewGuid() + ".html";
                HttpContext.Session.SetString(rpQueryViewModel.CSVFileName, CSVString);
                HttpContext.Session.SetString(rpQueryViewModel.HTMLFileName, HTMLString);

            }



            return View(rpQueryViewModel);

        }


        /// <summary>
        /// Each parameter's ReplaceMarkerIn gets the text returned by the previous one, in list
        /// order.
        /// </summary>
        private string InsertParameterValuesIntoQuery(string query, List<RpQueryParameter> parameters)
        {
            foreach (RpQueryParameter param in parameters)
            {
                query = param.ReplaceMarkerIn(query);
            }
            return query;
        }

        /// <summary>
        /// Counts must match exactly. Each parameter takes the value of the one submitted entry
        /// with the same Caption, and Single throws if there are none or several. Non-null values
        /// are then passed through DataHelper.ReplaceApostrophe.
        /// </summary>
        private void SetValuesForParams(List<RpQueryParameter> parameters, List<RpQueryParameterView> model)
        {
            if (parameters.Count != model.Count)
                throw new Exception("Parametrs don't match ");
            foreach (RpQueryParameter prm in parameters)
            {
                prm.Value = model.Single(mp => mp.Caption == prm.Caption).Value;
                if (prm.Value != null)
                {
                    prm.Value = DataHelper.ReplaceApostrophe(prm.Value);
                }
            }
        }
        /// <summary>
        /// The pattern takes each span from "/^" to the next "^/", non-greedily. For "d &gt;=
        /// '/^From~D^/' and bin = '/^Bin^/'" it gives two parameters: "/^From~D^/" of type
        /// DateTime, because it contains "~D^/", and "/^Bin^/" of type String. Name is the whole
        /// match with its delimiters. Id is the match's character offset, which includes any
        /// temp-table prefix. A repeated marker gives one entry per occurrence.
        /// </summary>
        private List<RpQueryParameter> GetParametersList(int queryId, string query)
        {
            const string pattern = "/\\^(.*?)\\^/";
            List<RpQueryParameter> result = new List<RpQueryParameter>();
            Regex rx = new Regex(pattern);
            foreach (Match match in rx.Matches(query))
            {
                var p = new RpQueryParameter() { QueryId = queryId, Id = match.Index, Name = match.Value, Type = match.Value.Contains("~D^/") || match.Value.Contains("~d^/") ? "DateTime" : "String" };
                result.Add(p);
            }
            return result;
        }

    }
}
