/*
 * Lists stored report queries and runs them for a logged-in user, returning each result as a table
 * plus CSV and HTML downloads. The index action reads the rpqueries table and marks each row with
 * whether the current user may run it. A GET to QueryData loads the query text by id and scans it
 * for /^...^/ markers. If it finds none, it runs the query at once; otherwise it returns only the
 * parameter form, and the POST overload fills in the values, replaces the markers and runs the
 * query. Results are stored in the session under random file names that Download later serves.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using EvnoTix.Models;
using DrareRel;
using EvnoTix.Data;
using Microsoft.Extensions.Logging;
using EvnoTix.Models.VRPDB;
using System.Text.RegularExpressions;

namespace EvnoTix.Controllers
{
  /// <summary>
  /// With no {id} segment in this template, the id arguments below are bound from the query string
  /// or the posted form.
  /// </summary>
  [Route("[controller]/[action]")]
  public class rpQueryController : Controller
  {
    private readonly RENROZOLogger _logger;
    private readonly UsersManager _UsersManager;
    private readonly Apps _Apps;
    private readonly Dictionary<string, string[]> _params;
    private readonly RENROZOData _RENROZOData;
    private readonly WebApps _App;
    public rpQueryController(ILoggerProvider loggerProvider, UsersManager usersManager, Apps apps, WebAppsParams webAppParams, RENROZOData renroZoData)
    {
      // The cast throws InvalidCastException when the controller is built if the provider returns
      // a different logger type.
      this._logger = (RENROZOLogger)loggerProvider.CreateLogger("rpQueryController");
      this._UsersManager = usersManager;
      this._Apps = apps;
      // This dictionary is handed unchanged to every RpQueryViewModel built below.
      this._params = webAppParams.GetWebAppParams("rpQuery", "Default");
      this._RENROZOData = renroZoData;
      // First throws if no app is named "rpQuery", so the controller cannot be created without
      // that entry. Its ExpirationDateE and Licenses drive the checks in each action.
      this._App = this._Apps.GetApps().First(a => a.AppName == "rpQuery");
    }
    public IActionResult index()
    {
      // Every action first needs a UserName in the session; without one the user is sent to the
      // login page.
      if (HttpContext.Session.GetString("UserName") == null) return RedirectToAction("Login", "MainMenu");
      ViewData["UserName"] = HttpContext.Session.GetString("UserName");
      // Once the app's expiration date has passed, the user is sent back to the main menu.
      if (this._App.ExpirationDateE < DateTime.Now) return RedirectToAction("Index", "MainMenu");

      //  проверяем не привышен ли лимит пользователей приложения в реальном времени
      if (!this._UsersManager.WebAppAllowedToUse(this._App.AppName, this._App.Licenses, HttpContext))
        ViewData["ShowModalDialog"] = "_DialogMessageModalNoMoreLicenses";

      // Leaves out queries that have a QueryScheduler row with destinationtype 'execute' and
      // queries whose WebSuite is 0.
      var dt = this._RENROZOData.SQLWithResults("select a.* from rpqueries a  with (nolock) where not exists(select * from QueryScheduler b  with (nolock) where a.queryid=b.queryid and destinationtype='execute') AND a.WebSuite != 0 ORDER BY a.QueryID", false);
      this.AddAllowedToRunColumn(dt);
      ViewData["dt"] = dt;
      var message = new MainMenuMessage();
      return View(message);
    }
    private void AddAllowedToRunColumn(DataTable dt)
    {
      // The column is created without a type, so it holds strings, and the view receives "1" or
      // "0".
      var col = new DataColumn("AllowedToRun");
      dt.Columns.Add(col);
      foreach (DataRow dr in dt.Rows)
      {
        // Makes one OkToRun call per listed query for the current session user.
        var allowedToRun = this._UsersManager.OkToRun(HttpContext.Session.GetString("UserName"), Convert.ToInt32(dr["QueryID"]));
        dr["AllowedToRun"] = allowedToRun ? "1" : "0";
      }
    }
    /// <summary>
    /// создать вьюшку на странице QueryData, прочитать запрос из БД в ds
    /// </summary>
    /// <param name="id">ID запроса в БД</param>
    /// <returns></returns>
    public IActionResult QueryData(int id)
    {
      if (HttpContext.Session.GetString("UserName") == null) return RedirectToAction("Login", "MainMenu");
      if (this._App.ExpirationDateE < DateTime.Now) return RedirectToAction("Index", "MainMenu");

      //  проверяем не привышен ли лимит пользователей приложения в реальном времени
      if (!this._UsersManager.WebAppAllowedToUse(this._App.AppName, this._App.Licenses, HttpContext))
        ViewData["ShowModalDialog"] = "_DialogMessageModalNoMoreLicenses";

      // A missing id binds to 0, so both a missing id and an id the user may not run lead back to
      // the list.
      if (id == 0 || !this._UsersManager.OkToRun(HttpContext.Session.GetString("UserName"), id))
        return RedirectToAction("Index");

      ViewData["UserName"] = HttpContext.Session.GetString("UserName");

      // Read query from DB
      var qry = this._RENROZOData.SQLWithResults("SELECT Query, QueryName, [TempTable], [AppendToQry] FROM rpQueries  with (nolock) WHERE QueryID =" + id.ToString(), false);
      if (qry == null || qry.Rows.Count == 0 || qry.Rows[0][0] == null)
      {
        ViewData["ErrorMessage"] = "Query " + id.ToString() + " not found";
        _logger.LogError("User: " + HttpContext.Session.GetString("UserName") + "QueryId =" + id.ToString(), new object());
        // The error view gets an empty parameter list, so no form fields are shown.
        return View(new RpQueryViewModel(this._params, new List<RpQueryParameterView>()));
      }
      var qryStart = "";
      // A NULL TempTable reads as DBNull, whose ToString() is "", so it is treated like a blank
      // name.
      if (qry.Rows[0]["TempTable"].ToString() != "")
      {
        // For a TempTable named Res this prepends "if OBJECT_ID('tempdb.dbo.Res','U') is not null
        // drop table Res ", which removes a leftover table before the stored text recreates it.
        qryStart += "if OBJECT_ID('tempdb.dbo." + qry.Rows[0]["TempTable"].ToString() + "','U') is not null drop table " + qry.Rows[0]["TempTable"].ToString() + " ";
      }
      // Markers are scanned in this combined text, so the prepended part is scanned too.
      var query = qryStart + qry.Rows[0][0].ToString();
      ViewData["QueryName"] = qry.Rows[0]["QueryName"].ToString();
      List<RpQueryParameter> parameters = new List<RpQueryParameter>();

      DataTable dt;
      try
      {
        parameters = this.GetParametersList(id, query);
      }
      catch (Exception x)
      {
        // If scanning throws, parameters stays empty and the code below still runs the query
        // without parameters.
        _logger.Log(LogLevel.Error, default(EventId), "exception in GetParametersList with query " + id.ToString(), x, null);
        ViewData["ErrorMessage"] = "Query " + id.ToString() + " exception:" + x.Message;
      }
      if (!parameters.Any())
      {
        try
        {
          if (qry.Rows[0]["TempTable"].ToString() != "")
          {
            // Adds a final select from the temp table, followed by the AppendToQry text, so the
            // batch returns the temp table's rows.
            query += @" 
                                    select * from " + qry.Rows[0]["TempTable"].ToString() + @" " + qry.Rows[0]["AppendToQry"].ToString();
            dt = this._RENROZOData.SQLWithResults(query, false);
          }
          else
          {
            dt = this._RENROZOData.SQLWithResults(query, false);
          }
        }
        catch (Exception x)
        {
          dt = new DataTable();
          _logger.Log(LogLevel.Error, default(EventId), "exception while running query " + id.ToString(), x, null);
          ViewData["ErrorMessage"] = "Query " + id.ToString() + " exception:" + x.Message;
        }
      }
      else //  если есть параметры то значит они будут во втором запросе этой страницы, первый нужен чтоб увидеть параметры
      {
        // With markers present, this GET only shows the parameter form, and the data comes from
        // the POST.
        dt = new DataTable();
      }
      // SQLWithResults can return null here; the page then shows the message with an empty table.
      if (dt == null)
      {
        ViewData["ErrorMessage"] = "Query " + id.ToString() + " executed with errors, please see log for details ";
        dt = new DataTable();
      }

      var ds = new DataSet();
      ds.Tables.Add(dt);
      ViewData["ds"] = ds;

      var parametersView = new List<RpQueryParameterView>();
      foreach (var p in parameters)
      {        
          // Each RpQueryParameter is added directly to the list of RpQueryParameterView items.
          parametersView.Add(p);        
      }
      var model = new RpQueryViewModel(this._params, parametersView);
      // Only a non-empty result produces download files.
      if (dt != null && dt.Rows.Count > 0)
      {
        string csv = DrareRel.Common.DT2CSV(ref dt, true);
        string html = DrareRel.Common.GenerateHTMLTable(ref dt, true);
        // Each format gets its own GUID name, which becomes the session key that Download looks
        // up. The full text is stored in the session, so large results make the session larger.
        model.CSVFileName = Guid.NewGuid().ToString() + ".csv";
        model.HTMLFileName = Guid.NewGuid().ToString() + ".html";
        //post res file name into session
        HttpContext.Session.SetString(model.CSVFileName, csv);
        HttpContext.Session.SetString(model.HTMLFileName, html);
      }
      return View(model);
    }
    /// <summary>
    /// выполнить запрос с подставленными параметрами полученными в виде RpQueryViewModel
    /// </summary>
    /// <param name="model"></param>
    /// <returns></returns>
    [HttpPost]
    [ValidateAntiForgeryToken]
    public IActionResult QueryData(RpQueryViewModel model)
    {
      if (HttpContext.Session.GetString("UserName") == null) return RedirectToAction("Login", "MainMenu");
      ViewData["UserName"] = HttpContext.Session.GetString("UserName");

      if (this._App.ExpirationDateE < DateTime.Now) return RedirectToAction("Index", "MainMenu");

      //  проверяем не привышен ли лимит пользователей приложения в реальном времени
      if (!this._UsersManager.WebAppAllowedToUse(this._App.AppName, this._App.Licenses, HttpContext))
        ViewData["ShowModalDialog"] = "_DialogMessageModalNoMoreLicenses";

      // The query id comes from the first posted parameter. First throws if the form posts no
      // parameters.
      int queryId = model.QueryParameters.First().QueryId;

      // Permission is checked again against the posted id, because the form value can differ from
      // the one shown in the GET.
      if (!this._UsersManager.OkToRun(HttpContext.Session.GetString("UserName"), queryId))
        return RedirectToAction("Index");

      // Loads the query and builds its text in the same way as the GET action.
      var qry = this._RENROZOData.SQLWithResults("SELECT Query, QueryName, [TempTable], [AppendToQry] FROM rpQueries  with (nolock) WHERE QueryID =" + queryId.ToString(), false);
      if (qry == null || qry.Rows.Count == 0 || qry.Rows[0][0] == null)
      {
        ViewData["ErrorMessage"] = "Query " + queryId.ToString() + " not found";
        _logger.LogError("User: " + HttpContext.Session.GetString("UserName") + "QueryId =" + queryId.ToString(), new object());
        return View(new RpQueryViewModel(this._params, new List<RpQueryParameterView>()));
      }
      var qryStart = "";
      if (qry.Rows[0]["TempTable"].ToString() != "")
      {
        qryStart += "if OBJECT_ID('tempdb.dbo." + qry.Rows[0]["TempTable"].ToString() + "','U') is not null drop table " + qry.Rows[0]["TempTable"].ToString() + " ";
      }
      var query = qryStart + qry.Rows[0][0].ToString();
      ViewData["QueryName"] = qry.Rows[0]["QueryName"].ToString();
      List<RpQueryParameter> parameters = new List<RpQueryParameter>();
      // Starts as an empty table, so an exception in the try block still leaves a table for the
      // view.
      DataTable dt = new DataTable();
      try
      {
        // The order matters: markers are found in the stored text, values are matched by caption,
        // and then each marker is replaced.
        parameters = this.GetParametersList(queryId, query);
        this.SetValuesForParams(parameters, model.QueryParameters);
        query = this.InsertParameterValuesIntoQuery(query, parameters);

        // After replacement the text is scanned again, and any marker still present stops the run
        // before SQL is executed.
        var parametersFromQry = this.GetParametersList(queryId, query);
        if (parametersFromQry.Any())
        {
          throw new Exception("Not binded parametrs found");
        }
        //https://stackoverflow.com/questions/22328/executing-multiple-sql-queries-in-a-single-trip-to-the-server
        if (qry.Rows[0]["TempTable"].ToString() != "")
        {
          query += @" 
                                    
    select * from " + qry.Rows[0]["TempTable"].ToString() + @" " + qry.Rows[0]["AppendToQry"].ToString();
          // This overload also receives the parameter list, unlike the text-only call used in the
          // GET action.
          dt = this._RENROZOData.SQLWithResults(query, parameters);
        }
        else
        {
          dt = this._RENROZOData.SQLWithResults(query, parameters);
        }

        if (dt == null)
        {
          dt = new DataTable();
          throw new Exception("No results were returned ");
        }
      }
      catch (Exception x)
      {
        // The log entry includes the user, the final query text and the query id.
        _logger.Log(LogLevel.Error, default(EventId), "", x, null, HttpContext.Session.GetString("UserName"), query, queryId);
        // The message uses +=, so the text is appended to any message set earlier in the request.
        ViewData["ErrorMessage"] += "Error while processing Query: " + x.Message;
      }

      var ds = new DataSet();
      ds.Tables.Add(dt);
      ViewData["ds"] = ds;      

      var parametersViewModel = new List<RpQueryParameterView>();
      foreach (var p in parameters)
      {        
          parametersViewModel.Add(p);        
      }
      var queryModel = new RpQueryViewModel(this._params, parametersViewModel);
      if (dt != null && dt.Rows.Count > 0)
      {
        string csv = DrareRel.Common.DT2CSV(ref dt, true);
        string html = DrareRel.Common.GenerateHTMLTable(ref dt, true);
        queryModel.CSVFileName = Guid.NewGuid().ToString() + ".csv";
        queryModel.HTMLFileName = Guid.NewGuid().ToString() + ".html";
        //post res file name into session
        HttpContext.Session.SetString(queryModel.CSVFileName, csv);
        HttpContext.Session.SetString(queryModel.HTMLFileName, html);
      }
      return View(queryModel);
    }
    /// <summary>
    /// The CSV or HTML of a result, kept in the session under its file name.
    /// </summary>
    public IActionResult Download(string fileName)
    {
      if (HttpContext.Session.GetString("UserName") == null) return RedirectToAction("Login", "MainMenu");
      // Lookups only search the current session, so a file name from another session, or a null
      // name, gives 404.
      var content = fileName == null ? null : HttpContext.Session.GetString(fileName);
      if (content == null) return NotFound();
      // The bytes are the UTF-8 encoding of the stored string. Any name that does not end in
      // ".csv" is served as text/html.
      return File(System.Text.Encoding.UTF8.GetBytes(content), fileName.EndsWith(".csv") ? "text/csv" : "text/html", fileName);
    }
    /// <summary>
    /// Each parameter in turn rewrites its own marker in the running text, and the result of one
    /// replacement feeds the next.
    /// </summary>
    private string InsertParameterValuesIntoQuery(string query, List<RpQueryParameter> parameters)
    {
      foreach (var parameter in parameters)
      {
        query = parameter.ReplaceMarkerIn(query);
      }
      return query;
    }
    /// <summary>
    /// The posted list must have as many items as markers were found. Each parameter's Caption must
    /// match exactly one posted item, or Single throws.
    /// </summary>
    private void SetValuesForParams(List<RpQueryParameter> parameters, List<RpQueryParameterView> model)
    {
      if (parameters.Count != model.Count)
      {
        throw new Exception("Parametrs don't match ");
      }
      foreach (var p in parameters)
      {
        p.Value = model.Single(mp => mp.Caption == p.Caption).Value;
        if (p.Value != null)
        {
          // Non-null values go through ReplaceApostrophe before they are put into the query text;
          // null values stay null.
          p.Value = DataHelper.ReplaceApostrophe(p.Value);
        }
      }
    }
    private List<RpQueryParameter> GetParametersList(int queryId, string query)
    {
      var parameters = new List<RpQueryParameter>();
      // The lazy pattern ends each match at the first "^/" after "/^". So "d > /^Start~D^/ and n =
      // /^Name^/" gives two matches, "/^Start~D^/" and "/^Name^/".
      Regex regex = new Regex(@"/\^(.*?)\^/");
      foreach (Match match in regex.Matches(query))
      {
        // Id is the marker's character offset in the text. A match containing "~D^/" or "~d^/" can
        // only have it at its end, since the match stops there, so that suffix marks a DateTime
        // parameter.
        var x = new RpQueryParameter()
        {
          QueryId = queryId,
          Id = match.Index,
          Name = match.Value,
          Type = match.Value.Contains("~D^/") || match.Value.Contains("~d^/") ? "DateTime" : "String"
        };
        // The same marker written twice gives two parameters, one for each place it appears.
        parameters.Add(x);
      }

      return parameters;
    }
  }

}
