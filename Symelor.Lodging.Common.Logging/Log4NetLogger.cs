using System;
using log4net;

namespace Symelor.Lodging.Common.Logging
{
    /// <summary>
    /// ILogger over a log4net ILog.
    /// </summary>
    internal sealed class Log4NetLogger : ILogger
    {
        private readonly ILog _log;

        internal Log4NetLogger(ILog log)
        {
            _log = log ?? throw new ArgumentNullException(nameof(log));
        }

        public bool IsDebugEnabled => _log.IsDebugEnabled;

        public void Debug(object message) => _log.Debug(message);
        public void Debug(object message, Exception exception) => _log.Debug(message, exception);
        public void DebugFormat(string format, params object[] args) => _log.DebugFormat(format, args);

        public void Info(object message) => _log.Info(message);

        public void Warn(object message) => _log.Warn(message);
        public void Warn(object message, Exception exception) => _log.Warn(message, exception);

        public void Error(object message) => _log.Error(message);
        public void Error(object message, Exception exception) => _log.Error(message, exception);

        public void Fatal(object message, Exception exception) => _log.Fatal(message, exception);
    }
}
