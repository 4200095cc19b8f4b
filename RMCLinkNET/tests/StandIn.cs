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
        Process socat;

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
        /// Joins a pseudo-terminal, reached through the link at path, to the stand-in.
        /// </summary>
        public void JoinPty(string path)
        {
            socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + path + " tcp:127.0.0.1:" + Port)
            {
                UseShellExecute = false
            });
            for (int wait = 0; wait < 100 && !File.Exists(path); wait++)
                System.Threading.Thread.Sleep(50);
        }

        /// <summary>
        /// Ends the pseudo-terminal, as a serial line or USB device that drops.
        /// </summary>
        public void DropPty()
        {
            socat.Kill();
            socat.WaitForExit();
        }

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

        /// <summary>
        /// An Ethernet link to 127.0.0.1, connected.
        /// </summary>
        public static RMCLink Connected(DeviceType devType)
        {
            RMCLink link = RMCLink.CreateEthernetLink(devType, "127.0.0.1");
            link.Connect();
            return link;
        }

        public static void UsePort(int port)
        {
            Environment.SetEnvironmentVariable("RMCLINK_PORT", port.ToString());
        }

        public void Dispose()
        {
            if (socat != null && !socat.HasExited)
                DropPty();
            if (!process.HasExited)
                process.Kill();
            process.WaitForExit();
        }
    }
}
