/*
 * Declares no members, so implementing it needs nothing.
 */
namespace EvnoTix.Services
{
    public interface IEmailSender
    {
    }
}
