using System;
using System.ServiceProcess;
using System.Threading;
using Symelor.Lodging.Common.Logging;

namespace Symelor.Lodging.Device.ClientService
{
    /// <summary>
    /// The encoder client service's start. Reads SignalrUrl, WebAPIUrl and the secureSettings
    /// section from the program's config (through EncoderClientService and TokenManager), creates
    /// EncoderClientService.Instance and calls RunAsync.
    ///   mono Symelor.Lodging.Device.ClientService.exe            runs in the console until Enter / Ctrl+C
    ///   mono-service Symelor.Lodging.Device.ClientService.exe    runs as a service (ServiceBase)
    /// </summary>
    public static class Program
    {
        private static readonly ILogger Logger = LogManager.GetLoggerType(typeof(Program));

        public static int Main(string[] args)
        {
            if (IsService())
            {
                ServiceBase.Run(new EncoderClientWindowsService());
                return 0;
            }

            Console.WriteLine("Symelor Lodging Encoder Client Service - starting");
            if (!Start())
            {
                return 1;
            }

            Console.WriteLine("Running. Press Enter or Ctrl+C to stop.");
            using (var stop = new ManualResetEventSlim(false))
            {
                Console.CancelKeyPress += (s, e) =>
                {
                    e.Cancel = true;
                    stop.Set();
                };

                var reader = new Thread(() =>
                {
                    try
                    {
                        // Without a console (input closed) ReadLine returns null at once: keep
                        // running until the process is stopped.
                        if (Console.ReadLine() != null)
                        {
                            stop.Set();
                        }
                    }
                    catch (Exception)
                    {
                    }
                }) { IsBackground = true };
                reader.Start();
                stop.Wait();
            }

            Console.WriteLine("Stopping.");
            return 0;
        }

        /// <summary>
        /// Creates the client service and runs it: the hub connection starts and the encoder is
        /// listened to. False when the service could not be created.
        /// </summary>
        public static bool Start()
        {
            try
            {
                EncoderClientService.Instance.RunAsync().GetAwaiter().GetResult();
                Logger.Info("Encoder client service started.");
                return true;
            }
            catch (Exception ex)
            {
                Logger.Fatal("Encoder client service could not start.", ex);
                Console.Error.WriteLine("Encoder client service could not start: " + ex.Message);
                return false;
            }
        }

        private static bool IsService()
        {
            // mono-service loads the program into its own process.
            var entry = System.Reflection.Assembly.GetEntryAssembly();
            return entry != null && entry.GetName().Name.Equals("mono-service", StringComparison.OrdinalIgnoreCase);
        }
    }

    /// <summary>
    /// The service form of the same start, for mono-service (or the Windows service manager).
    /// </summary>
    public class EncoderClientWindowsService : ServiceBase
    {
        public EncoderClientWindowsService()
        {
            ServiceName = "SymelorLodgingEncoderClientService";
            CanStop = true;
        }

        protected override void OnStart(string[] args)
        {
            // RunAsync logs its own failures; the service keeps running so that a hub that comes
            // up later is not missed by a stopped service.
            new Thread(() => Program.Start()) { IsBackground = true, Name = "Encoder client start" }.Start();
        }

        protected override void OnStop()
        {
        }
    }
}
