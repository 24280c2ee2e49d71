namespace EvnoTix.Models.Utils
{
    /// <summary>
    /// The e-mail of a query's results (QueryViewModel.EmailResults); nothing fills it yet.
    /// </summary>
    public class EmailMessage
    {
    }
}
