/*
 * Exercises cancellation, timeouts and controller image files on an Ethernet link.
 * SilentController owns a loopback listener whose port it hands to StandIn.UsePort, so the link
 * from StandIn.Connected dials it. It answers the link's first line with an RMC70 reply and then
 * never answers again, which leaves later requests pending. Each test builds its controller before
 * the link, so the using blocks dispose the link first and the controller last.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Xunit;

namespace RMCLinkNET.Tests
{
    public class CancelAndImageTests
    {
        /// <summary>
        /// A controller that answers the link's type question and then stays silent.
        /// </summary>
        sealed class SilentController : IDisposable
        {
            /// <summary>
            /// Port 0 lets the operating system pick a free port, which the constructor reads back
            /// from LocalEndpoint.
            /// </summary>
            readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            readonly Task<TcpClient> answering;

            public SilentController()
            {
                listener.Start();
                StandIn.UsePort(((IPEndPoint)listener.LocalEndpoint).Port);
                // This runs on a pool thread because AcceptTcpClient blocks until the link
                // connects; it replies to one line only and returns the client so that the
                // connection stays open.
                answering = Task.Run(() =>
                {
                    TcpClient client = listener.AcceptTcpClient();
                    new StreamReader(client.GetStream()).ReadLine();
                    new StreamWriter(client.GetStream()) { AutoFlush = true }.Write("OK RMC70\n");
                    return client;
                });
            }

            public void Dispose()
            {
                // Result is read only once the task has finished, since reading it while the task
                // still waits in AcceptTcpClient would block Dispose.
                if (answering.Status == TaskStatus.RanToCompletion)
                    answering.Result.Close();
                listener.Stop();
            }
        }

        [Fact]
        public async Task CancelEndsAPendingReadFromAnotherThread()
        {
            using (new SilentController())
            using (RMCLink link = StandIn.Connected(DeviceType.RMC70))
            {
                // The read runs on another thread, and Record.Exception turns its outcome into a
                // value (null on success), so the test thread stays free to cancel it.
                Task<Exception> read = Task.Run(() => Record.Exception(() => link.ReadLFile(8, 8, new int[1], 0, 1)));
                await Task.Delay(300);
                Assert.False(read.IsCompleted);
                link.CancelRequest();
                Assert.IsType<CancelledException>(await read);
                // Cancelling also disconnects the link, and a second CancelRequest on that
                // disconnected link fails with COMException.
                Assert.False(link.IsConnected(PingType.DoNotPing));
                Assert.Throws<COMException>(() => link.CancelRequest());
            }
        }

        [Fact]
        public void AnUnansweredReadTimesOutAndTheLinkStaysConnected()
        {
            using (new SilentController())
            using (RMCLink link = StandIn.Connected(DeviceType.RMC70))
            {
                // Unlike a cancel, a timeout leaves the link connected, so it still has to be
                // disconnected.
                var unanswered = Assert.Throws<ReadWriteFailedException>(() => link.ReadFFile(8, 8, new float[1], 0, 1));
                Assert.Contains("timeout", unanswered.Message);
                Assert.True(link.IsConnected(PingType.DoNotPing));
                link.Disconnect();
            }
        }

        [Fact]
        public void ImageFilesSaveAndRestoreTheRegisters()
        {
            string file = Path.GetTempFileName();
            using (new StandIn("RMC70"))
            using (RMCLink link = StandIn.Connected(DeviceType.RMC70))
            {
                link.ReadImageToFile(0, file);
                // Each image element takes four bytes in the file, so an image of n elements saves
                // as 4n bytes.
                Assert.Equal(link.ReadImage(0).Length * 4, new FileInfo(file).Length);

                // Element 92 of file 12 held 100 when the image was saved; after 55 is written,
                // restoring the file brings 100 back.
                link.WriteFFile(12, 92, new[] { 55f }, 0, 1);
                link.WriteImageFromFile(0, file);
                float[] limit = new float[1];
                link.ReadFFile(12, 92, limit, 0, 1);
                Assert.Equal(100f, limit[0]);
            }
            File.Delete(file);
        }

        [Fact]
        public void MalformedImagesAreRefused()
        {
            string file = Path.GetTempFileName();
            using (new StandIn("RMC150"))
            using (RMCLink link = StandIn.Connected(DeviceType.RMC150))
            {
                // GetTempFileName leaves an empty file, and that is refused; a six-byte file is
                // refused as well.
                Assert.Throws<InvalidOperationException>(() => link.WriteImageFromFile(0, file));
                File.WriteAllBytes(file, new byte[6]);
                Assert.Throws<InvalidOperationException>(() => link.WriteImageFromFile(0, file));

                var wrongLength = Assert.Throws<InvalidOperationException>(() => link.WriteImage(0, new int[3]));
                Assert.Equal("Image format is invalid.", wrongLength.Message);
                Assert.Throws<ArgumentNullException>(() => link.WriteImage(0, null));
                Assert.Throws<ArgumentOutOfRangeException>(() => link.ReadImageToFile(0, ""));
            }
            File.Delete(file);
        }
    }
}
