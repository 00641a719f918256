using System;

namespace Symelor.Lodging.Common.Logging
{
    /// <summary>
    /// The logger the Symelor lodging parts write through (Symelor.Lodging.Common.SignalR,
    /// Symelor.Framework.USBDevices.Lib, Symelor.Framework.DeviceMessage.Lib and
    /// Symelor.Lodging.Device.ClientService). Only the members those parts call are declared; the
    /// writing is handed on to log4net.
    /// </summary>
    public interface ILogger
    {
        bool IsDebugEnabled { get; }

        void Debug(object message);
        void Debug(object message, Exception exception);
        void DebugFormat(string format, params object[] args);

        void Info(object message);

        void Warn(object message);
        void Warn(object message, Exception exception);

        void Error(object message);
        void Error(object message, Exception exception);

        void Fatal(object message, Exception exception);
    }
}
