namespace EvnoTix.Models
{
    /// <summary>
    /// A message for the main menu pages (the login form shows it).
    /// </summary>
    public class MainMenuMessage
    {
        public string Message { get; set; }
    }
}
