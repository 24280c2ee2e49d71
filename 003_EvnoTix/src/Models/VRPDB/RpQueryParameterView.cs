namespace EvnoTix.Models.VRPDB
{
  /// <summary>
  /// What the parameter form posts for one parameter.
  /// </summary>
  public class RpQueryParameterView
  {
    public int QueryId { get; set; }
    public string Caption { get; set; }
    /// <summary>
    /// "DateTime" or "String".
    /// </summary>
    public string Type { get; set; }
    public string Value { get; set; }
  }
}
