using System;
using Microsoft.Extensions.Logging;

namespace EvnoTix
{
    /// <summary>
    /// Writes each entry to the console with its level, message and exception. The controllers
    /// pass a null formatter, so the state's text is the message then.
    /// </summary>
    public class RENROZOLogger : ILogger
    {
        public IDisposable BeginScope<TState>(TState state)
        {
            return null;
        }

        public bool IsEnabled(LogLevel logLevel)
        {
            return logLevel != LogLevel.None;
        }

        public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception exception, Func<TState, Exception, string> formatter)
        {
            if (!IsEnabled(logLevel))
                return;
            string message = formatter != null ? formatter(state, exception) : state?.ToString();
            Console.WriteLine($"{logLevel}: {message}" + (exception != null ? Environment.NewLine + exception : ""));
        }
    }
}
