using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Xml.Linq;
using Symelor.Stubs.EncoderHub;

namespace Symelor.EncoderService.Tests
{
    /// <summary>
    /// The stand-in hub (in this process) and the encoder client service started from its own
    /// program (a copy of the service's build output with the hub's port in its config), with the stand-in
    /// encoder behind the HID replacement, steered through its control file.
    /// </summary>
    public sealed class ServiceHostFixture : IDisposable
    {
        public const string Mac = "0A1B2C3D4E5F";

        private readonly Process _host;
        private readonly string _folder;

        public ServiceHostFixture()
        {
            var port = FreePort();
            Hub = new EncoderHubServer(port, new StringWriter());
            Hub.Start();

            _folder = Path.Combine(Path.GetTempPath(), "encoder-client-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(_folder);
            foreach (var file in Directory.GetFiles(ServiceOutput()))
            {
                File.Copy(file, Path.Combine(_folder, Path.GetFileName(file)));
            }

            ControlFile = Path.Combine(_folder, "encoder.ctl");
            SetEncoder("card=present", "answer=yes", "uid=04A1B2C3", "type=1K");

            var configPath = Path.Combine(_folder, "Symelor.Lodging.Device.ClientService.exe.config");
            var config = XDocument.Load(configPath);
            var settings = config.Root.Element("appSettings");
            Set(settings, "SignalrUrl", Hub.BaseUrl);
            Set(settings, "WebAPIUrl", Hub.BaseUrl + "api/");
            Set(settings, "StandInEncoder.Serial", Mac);
            Set(settings, "StandInEncoder.ControlFile", ControlFile);
            config.Save(configPath);

            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(_folder, "Symelor.Lodging.Device.ClientService.exe") + "\"")
            {
                WorkingDirectory = _folder,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            _host = Process.Start(start);
            _host.OutputDataReceived += (s, e) => { if (e.Data != null) Output.Enqueue(e.Data); };
            _host.ErrorDataReceived += (s, e) => { if (e.Data != null) Output.Enqueue(e.Data); };
            _host.BeginOutputReadLine();
            _host.BeginErrorReadLine();

            if (!Hub.WaitForClient(TimeSpan.FromSeconds(60)) ||
                Hub.WaitForCall(c => c.Method == "RegisterMacAddress", TimeSpan.FromSeconds(30)) == null)
            {
                throw new InvalidOperationException("The encoder client service did not connect and register:\n" + string.Join("\n", Output));
            }
        }

        public EncoderHubServer Hub { get; }

        public string ControlFile { get; }

        /// <summary>What the service (and the stand-in encoder inside it) wrote.</summary>
        public ConcurrentQueue<string> Output { get; } = new ConcurrentQueue<string>();

        /// <summary>Steers the stand-in encoder (see StandInDhspEncoder.ControlFile).</summary>
        public void SetEncoder(params string[] lines)
        {
            File.WriteAllLines(ControlFile, lines);
            // The encoder reads the file again when its time stamp changes.
            File.SetLastWriteTimeUtc(ControlFile, DateTime.UtcNow.AddSeconds(System.Threading.Interlocked.Increment(ref _stamp)));
        }

        private static int _stamp;

        public void Dispose()
        {
            try
            {
                if (!_host.HasExited)
                {
                    _host.StandardInput.WriteLine();
                    if (!_host.WaitForExit(5000))
                    {
                        _host.Kill();
                    }
                }
            }
            catch (Exception)
            {
            }

            Hub.Dispose();
            try
            {
                Directory.Delete(_folder, true);
            }
            catch (Exception)
            {
            }
        }

        private static void Set(XElement settings, string key, string value)
        {
            var add = settings.Elements("add").FirstOrDefault(e => (string)e.Attribute("key") == key);
            if (add == null)
            {
                add = new XElement("add", new XAttribute("key", key));
                settings.Add(add);
            }

            add.SetAttributeValue("value", value);
        }

        /// <summary>The encoder client service's build output beside this test's (same configuration).</summary>
        private static string ServiceOutput()
        {
            var here = Path.GetDirectoryName(typeof(ServiceHostFixture).Assembly.Location);
            var configuration = new DirectoryInfo(here).Parent.Name; // bin/<configuration>/net48
            var root = here;
            while (root != null && !File.Exists(Path.Combine(root, "AccessControlSuite.sln")))
            {
                root = Path.GetDirectoryName(root);
            }

            var output = Path.Combine(root ?? ".", "Symelor.Lodging.Device.ClientService", "src", "bin", configuration, "net48");
            if (!File.Exists(Path.Combine(output, "Symelor.Lodging.Device.ClientService.exe")))
            {
                throw new FileNotFoundException("The encoder client service is not built at " + output);
            }

            return output;
        }

        private static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }
    }
}
