using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RMCLinkNET.Tests
{
    /// <summary>
    /// Runs the controller stand-in on a free loopback port and points the link's port setting at it.
    /// </summary>
    sealed class StandIn : IDisposable
    {
        readonly Process process;

        public StandIn(string deviceType)
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RMCController.exe");
            process = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" " + deviceType + " 0")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true
            });
            string line = process.StandardOutput.ReadLine();
            Port = int.Parse(line.Substring(line.LastIndexOf(' ') + 1));
            UsePort(Port);
        }

        public int Port { get; }

        /// <summary>
        /// Points the link at a loopback port where nothing listens.
        /// </summary>
        public static void UseClosedPort()
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            UsePort(port);
        }

        static void UsePort(int port)
        {
            Environment.SetEnvironmentVariable("RMCLINK_PORT", port.ToString());
        }

        public void Dispose()
        {
            if (!process.HasExited)
                process.Kill();
            process.WaitForExit();
        }
    }
}
