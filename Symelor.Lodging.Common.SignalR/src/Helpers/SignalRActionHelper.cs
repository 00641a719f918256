/*
 * Runs an async action and then an optional callback, each in its own try block, so a failure in
 * either is logged and never propagates to the caller.
 */
using Symelor.Lodging.Common.Logging;
using Symelor.Serialization.Helper;
using System;
using System.Threading.Tasks;

namespace Symelor.Lodging.Common.SignalR.Helpers
{
    public class SignalRActionHelper
    {
        private readonly ILogger _logger;
        public SignalRActionHelper(ILogger logger)
        {
            _logger = logger;
        }
        public async Task ExecuteAction(Func<Task> act, Func<Task> callback)
        {
            try
            {
                await act();
            }
            catch (Exception ex)
            {
                _logger.Error("Task Error", ex);
            }

            // The callback runs whether or not the action threw, so it cannot tell success from
            // failure; a null callback is simply skipped.
            try
            {
                if (callback != null)
                {
                    await callback();
                }
            }
            catch (Exception ex)
            {
                _logger.Error("Callback Error", ex);
            }
        }
    }
}
