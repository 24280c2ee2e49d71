/*
 * Base model shared by the query screens, holding the command, id, result table, app parameters,
 * output file names and an email message. IsResultExists and GetTableClasses read that state to
 * drive the view.
 */
using EvnoTix.Models.Utils;
using Microsoft.AspNetCore.Http;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace EvnoTix.Models.VRPDB
{
  public class QueryViewModel
  {
    /// <summary>
    /// Leaves Params null, which GetTableClasses checks before reading it.
    /// </summary>
    public QueryViewModel()
    {
   
    }
    public QueryViewModel(Dictionary<string, string[]> appParams) : this()
    {
      Params = appParams;
    }

    public string Command { get; set; }
    public string Id { get; set; }
    public DataTable QueryResult { get; set; }
    public bool IsResultExists()
    {
      return QueryResult != null && QueryResult.Rows.Count > 0;
    }

    public Dictionary<string, string[]> Params { get; set; }
    public string HTMLFileName { get; set; }
    public string CSVFileName { get; set; }

    public string GetTableClasses()
    {
      if (Params != null && Params.ContainsKey("ShowGridLines"))
      {
        // Reads only the first value of the parameter: "vh" gives "table-notbordered
        // table-borderedv table-borderedh", and "v" gives "table-notbordered table-borderedv ".
        return "table-notbordered" + (Params["ShowGridLines"][0].Contains("v") ? " table-borderedv" : " ") + (Params["ShowGridLines"][0].Contains("h") ? " table-borderedh" : " ");
      }
      else
      {
        return "";
      }
    }

    // Email
    public EmailMessage EmailResults { get; set; }
  }
}
