// Stand-in for the COM link server (RMCLinkServerClass and the link objects it hands out), which
// has no build for this machine. It is compiled into the RMCLinkNET assembly. A link opens a
// transport to the controller and speaks a plain line protocol of its own with the controller
// stand-in (stubs/RMCController): each request is one line ("TYPE", "PING",
// "READ file element count", "WRITE file element value...", "IMAGE flags", "LOAD flags value...")
// and each answer is one line, "OK value..." or "ERR reason". Registers travel as 32-bit integers;
// float registers carry the same bits. Every failure is returned as an RMCLINK_E_* code of
// HRESULT.cs, and members that RMCLink.cs never calls return E_NOTIMPL.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using HRESULT = RMCLinkNET.HRESULT;

namespace RMCLinkCOM
{
    internal class RMCLinkServerClass : RMCLinkServer
    {
        /// <summary>
        /// TCP port of the controller, from the setting RMCLINK_PORT (default 5050).
        /// </summary>
        internal static int Port
        {
            get
            {
                string port = Environment.GetEnvironmentVariable("RMCLINK_PORT");
                return string.IsNullOrEmpty(port) ? 5050 : int.Parse(port);
            }
        }

        public int CreateEthernetLink(DeviceType DevType, string HostName, out RMCLink rmcLink)
        {
            rmcLink = new ControllerLink(DevType, HRESULT.RMCLINK_E_SOCK_GRACEFUL_CLOSE,
                (ControllerLink link, out Stream stream) => OpenTcp(link, HostName, out stream));
            return 0;
        }

        public int CreateSerialLink(DeviceType DevType, string PortName, out RMCLink rmcLink)
        {
            rmcLink = new ControllerLink(DevType, HRESULT.RMCLINK_E_CONN_BROKEN,
                (ControllerLink link, out Stream stream) => OpenDevice(PortName,
                    HRESULT.RMCLINK_E_PORT_NOT_FOUND, HRESULT.RMCLINK_E_PORT_ACCESS_DENIED, out stream));
            return 0;
        }

        public int CreateUSBLink(DeviceType DevType, string DeviceId, out RMCLink rmcLink)
        {
            rmcLink = new ControllerLink(DevType, HRESULT.RMCLINK_E_USB_DISCONNECT,
                (ControllerLink link, out Stream stream) => OpenDevice(FindUSBDevice(DeviceId),
                    HRESULT.RMCLINK_E_USB_DEV_NOT_FOUND, HRESULT.RMCLINK_E_USB_IN_USE, out stream));
            return 0;
        }

        /// <summary>
        /// The device file whose name holds the controller's device id, in the folder named by the
        /// setting RMCLINK_USB_DIR (default /dev/serial/by-id), or null.
        /// </summary>
        private static string FindUSBDevice(string deviceId)
        {
            string folder = Environment.GetEnvironmentVariable("RMCLINK_USB_DIR");
            if (string.IsNullOrEmpty(folder))
                folder = "/dev/serial/by-id";
            if (!Directory.Exists(folder))
                return null;
            return Directory.GetFiles(folder).FirstOrDefault(path => Path.GetFileName(path).Contains(deviceId));
        }

        /// <summary>
        /// Opens a serial or USB device file.
        /// </summary>
        private static uint OpenDevice(string path, uint notFound, uint denied, out Stream stream)
        {
            stream = null;
            if (path == null || !File.Exists(path))
                return notFound;
            try
            {
                stream = new FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
            {
                return denied;
            }
            return 0;
        }

        private static uint OpenTcp(ControllerLink link, string hostName, out Stream stream)
        {
            stream = null;
            IPAddress[] addresses;
            try
            {
                addresses = Dns.GetHostAddresses(hostName);
            }
            catch (Exception)
            {
                return HRESULT.RMCLINK_E_SOCK_HOSTNAME_FAIL;
            }
            if (addresses.Length == 0)
                return HRESULT.RMCLINK_E_SOCK_HOSTNAME_FAIL;

            TcpClient tcp = new TcpClient(addresses[0].AddressFamily);
            Task connecting = tcp.ConnectAsync(addresses, Port);
            uint hr = link.Await(connecting);
            if (hr == 0 && connecting.IsFaulted)
                hr = HRESULT.RMCLINK_E_SOCK_CONN_FAIL;
            if (hr != 0)
            {
                tcp.Close();
                return hr;
            }
            stream = tcp.GetStream();
            return 0;
        }
    }

    /// <summary>
    /// Opens the link's transport, or returns the failure code.
    /// </summary>
    internal delegate uint Opener(ControllerLink link, out Stream stream);

    /// <summary>
    /// One link to a controller. The transport is only a stream; the opener makes it.
    /// </summary>
    internal class ControllerLink : RMCLink
    {
        private const int TimeoutMs = 3000;
        private readonly DeviceType devType;
        private readonly uint lostCode;
        private readonly Opener open;
        private Stream stream;
        private bool connected;
        private bool connecting;
        private TaskCompletionSource<bool> cancel = new TaskCompletionSource<bool>();

        public ControllerLink(DeviceType devType, uint lostCode, Opener open)
        {
            this.devType = devType;
            this.lostCode = lostCode;
            this.open = open;
        }

        /// <summary>
        /// Waits for a transport task: 0 once it has ended, else the timeout or cancel code.
        /// </summary>
        internal uint Await(Task task)
        {
            bool done = Task.WaitAny(new Task[] { task, cancel.Task }, TimeoutMs) >= 0;
            if (cancel.Task.IsCompleted)
                return HRESULT.RMCLINK_E_CANCELLED;
            return done ? 0 : HRESULT.RMCLINK_E_TIMEOUT;
        }

        public int Connect()
        {
            if (connected)
                return unchecked((int)HRESULT.RMCLINK_E_ALREADY_CONN);
            cancel = new TaskCompletionSource<bool>();
            connecting = true;
            uint hr = open(this, out stream);
            string[] reply = null;
            if (hr == 0)
                hr = Exchange("TYPE", out reply);
            connecting = false;
            if (hr == 0 && "dt" + reply[0] != devType.ToString())
                hr = HRESULT.RMCLINK_E_WRONG_CONTROLLER;
            if (hr != 0)
            {
                Close();
                return unchecked((int)hr);
            }
            connected = true;
            return 0;
        }

        public int Disconnect()
        {
            if (!connected)
                return unchecked((int)HRESULT.RMCLINK_E_ALREADY_DISC);
            Close();
            connected = false;
            return 0;
        }

        public int IsConnected(PingType Ping, out bool isConnected)
        {
            string[] reply;
            isConnected = connected && (Ping == PingType.dtDoNotPing || Request("PING", out reply) == 0);
            return 0;
        }

        public int ReadLFile(int File, int Element, int Count, out object data)
        {
            int[] values;
            int hr = Read(File, Element, Count, out values);
            data = values;
            return hr;
        }

        public int ReadFFile(int File, int Element, int Count, out object data)
        {
            int[] values;
            int hr = Read(File, Element, Count, out values);
            data = hr == 0 ? Array.ConvertAll(values, RMCLinkNET.RMCLink.LRegToFReg) : null;
            return hr;
        }

        public int WriteLFile(int File, int Element, int Count, object Data)
        {
            return Request(string.Format("WRITE {0} {1} {2}", File, Element, Join((int[])Data, Count)));
        }

        public int WriteFFile(int File, int Element, int Count, object Data)
        {
            int[] values = Array.ConvertAll((float[])Data, RMCLinkNET.RMCLink.FRegToLReg);
            return Request(string.Format("WRITE {0} {1} {2}", File, Element, Join(values, Count)));
        }

        /// <summary>
        /// Cancels the pending connect or request by closing the transport, which disconnects.
        /// </summary>
        public int CancelRequest()
        {
            Stream transport = stream;
            if (!connecting && transport == null)
                return unchecked((int)HRESULT.RMCLINK_E_DISCONNECTED);
            connected = false;
            cancel.TrySetResult(true);
            if (transport != null)
                transport.Close();
            return 0;
        }

        public int ReadImage(int flags, out object data)
        {
            string[] reply;
            int hr = Request("IMAGE " + flags, out reply);
            data = hr == 0 ? Array.ConvertAll(reply, int.Parse) : null;
            return hr;
        }

        public int WriteImage(int Flags, object Data)
        {
            int[] image = (int[])Data;
            return Request(string.Format("LOAD {0} {1}", Flags, Join(image, image.Length)));
        }

        public int ReadLFile_Script(int File, int Element, int Count, out object data)
        {
            data = null;
            return NotImplemented();
        }

        public int ReadFFile_Script(int File, int Element, int Count, out object data)
        {
            data = null;
            return NotImplemented();
        }

        public int ReadBit(int File, int Element, int Bit, out bool value)
        {
            value = false;
            return NotImplemented();
        }

        public int ReadBitField(int File, int Element, int FieldStart, int FieldLen, out int value)
        {
            value = 0;
            return NotImplemented();
        }

        public int FRegToLReg(float regValue, out int retVal)
        {
            retVal = 0;
            return NotImplemented();
        }

        public int LRegToFReg(int regValue, out float retVal)
        {
            retVal = 0;
            return NotImplemented();
        }

        public int ReadImageToFile(int Flags, string FileName)
        {
            return NotImplemented();
        }

        public int WriteImageFromFile(int Flags, string FileName)
        {
            return NotImplemented();
        }

        private static int NotImplemented()
        {
            return unchecked((int)HRESULT.E_NOTIMPL);
        }

        private static string Join(int[] values, int count)
        {
            return string.Join(" ", values.Take(count));
        }

        private int Read(int file, int element, int count, out int[] values)
        {
            values = null;
            string[] reply;
            int hr = Request(string.Format("READ {0} {1} {2}", file, element, count), out reply);
            if (hr != 0)
                return hr;
            values = Array.ConvertAll(reply, int.Parse);
            return values.Length == count ? 0 : unchecked((int)HRESULT.RMCLINK_E_BADLEN);
        }

        private int Request(string request)
        {
            string[] reply;
            return Request(request, out reply);
        }

        /// <summary>
        /// Sends a request on a connected link and hands back the values of an "OK" answer.
        /// </summary>
        private int Request(string request, out string[] reply)
        {
            reply = null;
            if (!connected)
                return unchecked((int)HRESULT.RMCLINK_E_DISCONNECTED);
            uint hr = Exchange(request, out reply);
            return unchecked((int)hr);
        }

        /// <summary>
        /// Sends one request line and reads one answer line. A transport that times out is
        /// dropped, since a late answer would be taken for the next one.
        /// </summary>
        private uint Exchange(string request, out string[] reply)
        {
            reply = null;
            if (stream == null)
                return lostCode;
            MemoryStream line = new MemoryStream();
            try
            {
                byte[] bytes = Encoding.ASCII.GetBytes(request + "\n");
                stream.Write(bytes, 0, bytes.Length);
                stream.Flush();
                byte[] buffer = new byte[4096];
                int end = -1;
                while (end < 0)
                {
                    Task<int> reading = stream.ReadAsync(buffer, 0, buffer.Length);
                    uint hr = Await(reading);
                    if (hr != 0)
                    {
                        Close();
                        return hr;
                    }
                    if (reading.Result == 0)
                        return lostCode;
                    end = Array.IndexOf(buffer, (byte)'\n', 0, reading.Result);
                    line.Write(buffer, 0, end < 0 ? reading.Result : end);
                }
            }
            catch (Exception)
            {
                // The transport is closed or broken.
                return lostCode;
            }
            string[] fields = Encoding.ASCII.GetString(line.ToArray()).Trim().Split(' ');
            reply = new string[fields.Length - 1];
            Array.Copy(fields, 1, reply, 0, reply.Length);
            if (fields[0] == "OK")
                return 0;
            string reason = string.Join(" ", reply);
            if (reason == "BAD_ADDRESS")
                return HRESULT.RMCLINK_E_BAD_ADDRESS;
            if (reason == "BAD_IMAGE")
                return HRESULT.RMCLINK_E_BAD_IMAGE;
            return HRESULT.RMCLINK_E_BADTYPE;
        }

        private void Close()
        {
            if (stream != null)
                stream.Close();
            stream = null;
        }
    }
}
