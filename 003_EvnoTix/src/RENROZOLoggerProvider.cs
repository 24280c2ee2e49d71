/*
 * Hands out a new RENROZOLogger for every category name; Dispose has nothing to release.
 */
using Microsoft.Extensions.Logging;

namespace EvnoTix
{
    public class RENROZOLoggerProvider : ILoggerProvider
    {
        public ILogger CreateLogger(string categoryName)
        {
           return new RENROZOLogger();
        }

        public void Dispose()
        {
        }
    }
}
