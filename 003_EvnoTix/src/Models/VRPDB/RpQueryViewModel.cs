/*
 * Adds the parameter list that the query form shows and posts. The empty constructor gives model
 * binding a non-null list; the other passes the app parameters to QueryViewModel.
 */
using System.Collections.Generic;

namespace EvnoTix.Models.VRPDB
{
  public class RpQueryViewModel : QueryViewModel
  {
    /// <summary>
    /// For the POST binding of the parameter form.
    /// </summary>
    public RpQueryViewModel()
    {
      QueryParameters = new List<RpQueryParameterView>();
    }
    public RpQueryViewModel(Dictionary<string, string[]> appParams, List<RpQueryParameterView> parameters) : base(appParams)
    {
      QueryParameters = parameters;
    }

    public List<RpQueryParameterView> QueryParameters { get; set; }
  }
}
