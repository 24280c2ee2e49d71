namespace EvnoTix.Services
{
    /// <summary>
    /// Startup registers this class for both senders; nothing sends through it yet.
    /// </summary>
    public class AuthMessageSender : IEmailSender, ISmsSender
    {
    }
}
