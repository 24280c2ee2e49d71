/*
 * An empty contract like IEmailSender; AuthMessageSender implements both.
 */
namespace EvnoTix.Services
{
    public interface ISmsSender
    {
    }
}
