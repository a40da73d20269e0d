// Stand-in for the Windows event log as a logging target (EventLogLoggerProvider): each entry is written at once
// (no queue, so nothing is lost when a short program ends) to the console as "<source>: <level>: <category>: <message>",
// with the exception after it; the source is EventLogSettings.SourceName.
namespace Microsoft.Extensions.Logging.EventLog
{
    public class ConsoleEventLogLoggerProvider : ILoggerProvider
    {
        private static readonly object WriteLock = new object();
        private readonly string sourceName;

        public ConsoleEventLogLoggerProvider(EventLogSettings settings)
        {
            sourceName = string.IsNullOrWhiteSpace(settings?.SourceName) ? "Application" : settings.SourceName;
        }

        public ILogger CreateLogger(string categoryName)
        {
            return new ConsoleEventLogLogger(this, categoryName);
        }

        public void Dispose()
        {
        }

        private class ConsoleEventLogLogger : ILogger
        {
            private readonly ConsoleEventLogLoggerProvider provider;
            private readonly string category;

            public ConsoleEventLogLogger(ConsoleEventLogLoggerProvider provider, string category)
            {
                this.provider = provider;
                this.category = category;
            }

            public IDisposable BeginScope<TState>(TState state) where TState : notnull => null;

            public bool IsEnabled(LogLevel logLevel) => logLevel != LogLevel.None;

            public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception exception, Func<TState, Exception, string> formatter)
            {
                if (!IsEnabled(logLevel))
                {
                    return;
                }
                var message = formatter(state, exception);
                if (exception != null)
                {
                    message += Environment.NewLine + exception;
                }
                lock (WriteLock)
                {
                    System.Console.Out.WriteLine($"{provider.sourceName}: {logLevel}: {category}: {message}");
                    System.Console.Out.Flush();
                }
            }
        }
    }
}
