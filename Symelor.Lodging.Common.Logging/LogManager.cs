using System;
using System.Configuration;
using log4net.Config;

namespace Symelor.Lodging.Common.Logging
{
    /// <summary>
    /// Hands out loggers named after a type. On first use the log4net repository is configured
    /// from the &lt;log4net&gt; section of the program's config file; without one, log4net stays
    /// unconfigured and writes nothing.
    /// </summary>
    public static class LogManager
    {
        private static readonly object ConfigureLock = new object();
        private static bool _configured;

        public static ILogger GetLogger<T>()
        {
            return GetLoggerType(typeof(T));
        }

        public static ILogger GetLoggerType(Type type)
        {
            if (type == null)
            {
                throw new ArgumentNullException(nameof(type));
            }

            EnsureConfigured();
            return new Log4NetLogger(log4net.LogManager.GetLogger(type));
        }

        private static void EnsureConfigured()
        {
            if (_configured)
            {
                return;
            }

            lock (ConfigureLock)
            {
                if (_configured)
                {
                    return;
                }

                _configured = true;
                try
                {
                    if (log4net.LogManager.GetRepository(typeof(LogManager).Assembly).Configured)
                    {
                        return;
                    }

                    if (ConfigurationManager.GetSection("log4net") != null)
                    {
                        XmlConfigurator.Configure(log4net.LogManager.GetRepository(typeof(LogManager).Assembly));
                    }
                }
                catch (Exception)
                {
                    // A broken logging configuration must not stop the program; log4net stays
                    // unconfigured and drops the messages.
                }
            }
        }
    }
}
