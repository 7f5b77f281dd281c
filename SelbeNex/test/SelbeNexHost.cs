using System;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace SelbeNex.Tests
{
    /// <summary>
    /// SelbeNex's Nancy host on the test settings' localport, with the interchange stand-in
    /// (stubs/interchange.py) on the port of the ixrovikrequest setting and the officer's PIN entered.
    /// </summary>
    public class SelbeNexHost : IDisposable
    {
        public static readonly string Root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."));
        private readonly Nancy.Hosting.Self.NancyHost host;
        private readonly Process interchange;

        public SelbeNexHost()
        {
            Environment.SetEnvironmentVariable("SCAPI_PIN_ENTRY", "1234");
            int port = new Uri(ConfigurationManager.AppSettings["ixrovikrequest"]).Port;
            interchange = Process.Start(new ProcessStartInfo("python3", Path.Combine(Root, "stubs", "interchange.py") + " " + port) { UseShellExecute = false });
            for (int tries = 0; ; tries++)
            {
                try { using (new TcpClient("127.0.0.1", port)) break; }
                catch (SocketException) when (tries < 100) { Thread.Sleep(100); }
            }
            // Nancy finds its modules in the loaded assemblies: SelbeNex.exe is not a *.dll that it loads itself.
            AppDomain.CurrentDomain.Load(typeof(ELDALIXLinkageInterface).Assembly.GetName());
            host = new Nancy.Hosting.Self.NancyHost(new Uri("http://127.0.0.1:" + ConfigurationManager.AppSettings["localport"]));
            host.Start();
        }

        public string Get(string pathAndQuery)
        {
            using (var client = new WebClient { Encoding = System.Text.Encoding.UTF8 })
                return client.DownloadString("http://127.0.0.1:" + ConfigurationManager.AppSettings["localport"] + pathAndQuery);
        }

        public JObject GetJson(string pathAndQuery) => JObject.Parse(Get(pathAndQuery));

        public void Dispose()
        {
            host.Stop();
            interchange.Kill();
        }
    }
}
