using System.Linq;
using System.Text.RegularExpressions;

namespace EvnoTix.Models.VRPDB
{
  /// <summary>
  /// A /^Caption^/ or /^Caption~D^/ marker found in a query's text.
  /// </summary>
  public class RpQueryParameter : RpQueryParameterView
  {
    string _name;

    /// <summary>
    /// The position of the marker in the query.
    /// </summary>
    public int Id { get; set; }

    /// <summary>
    /// The matched marker; setting it sets Caption to the text between "/^" and "^/" without a
    /// "~D" suffix.
    /// </summary>
    public string Name
    {
      get
      {
        return _name;
      }
      set
      {
        _name = value;
        var caption = value.Substring(2, value.Length - 4);
        if (caption.EndsWith("~D") || caption.EndsWith("~d"))
          caption = caption.Substring(0, caption.Length - 2);
        Caption = caption;
      }
    }

    /// <summary>
    /// The text the value replaces in the query: the marker itself.
    /// </summary>
    public string Placeholder
    {
      get
      {
        return _name;
      }
    }

    /// <summary>
    /// The SQL parameter that carries Value where the marker stood.
    /// </summary>
    public string ParameterName => "@QueryParameter" + Id;

    /// <summary>
    /// Puts ParameterName where the marker stands in query; inside a quoted literal the marker
    /// becomes '+@name+', so the literal's text joins the value.
    /// </summary>
    public string ReplaceMarkerIn(string query)
    {
      return Regex.Replace(query, Regex.Escape(Placeholder), m => query.Substring(0, m.Index).Count(c => c == '\'') % 2 == 1 ? "'+" + ParameterName + "+'" : ParameterName);
    }
  }
}
