/*
 * Adds ILogger overloads that take an exception, a message template and arguments. Each overload
 * forwards to the next, filling in Error level and then event id 0. The last one wraps the
 * template and arguments in FormattedLogValues and passes a formatter that renders that state as
 * text.
 */
using System;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Internal;

namespace Cytemex.Analytics.Services.Client.Extensions
{
    public static class LoggerExtensions
    {
        /// <summary>
        /// A single cached delegate is passed to every Log call, so no new delegate is created for
        /// each message.
        /// </summary>
        private static readonly Func<FormattedLogValues, Exception, string> MessageFormatterFunction = MessageFormatter;

        public static void LogError(
            this ILogger logger,
            Exception exception,
            string message,
            params object[] args)
        {
            logger.Log(LogLevel.Error, exception, message, args);
        }

        public static void Log(
            this ILogger logger,
            LogLevel logLevel,
            Exception exception,
            string message,
            params object[] args)
        {
            // The literal 0 converts to an EventId, so messages logged through the shorter
            // overloads carry event id 0.
            logger.Log(logLevel, 0, exception, message, args);
        }

        public static void Log(
            this ILogger logger,
            LogLevel logLevel,
            EventId eventId,
            Exception exception,
            string message,
            params object[] args)
        {
            if (logger == null)
            {
                throw new ArgumentNullException(nameof(logger));
            }

            // FormattedLogValues keeps the template and arguments together, and the logger calls
            // MessageFormatter to render the final text.
            logger.Log(logLevel, eventId, new FormattedLogValues(message, args), exception, LoggerExtensions.MessageFormatterFunction);
        }

        private static string MessageFormatter(FormattedLogValues state, Exception error) => state.ToString();
    }
}
