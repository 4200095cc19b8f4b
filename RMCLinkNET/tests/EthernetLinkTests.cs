/*
 * Tests an Ethernet link for connecting and disconnecting, reads and writes of L and F registers
 * through array offsets, bit reads, argument checks, failure exceptions and disposal. Most tests
 * start a StandIn of a given controller type and take a link from StandIn.Connected. Tests that
 * need no controller call StandIn.UseClosedPort, so a Connect there is refused. The ReadL helper
 * reads one L register.
 */
using System;
using Xunit;

namespace RMCLinkNET.Tests
{
    public class EthernetLinkTests
    {
        [Fact]
        public void ConnectsChecksAndDisconnects()
        {
            using (new StandIn("RMC150"))
            using (RMCLink link = StandIn.Connected(DeviceType.RMC150))
            {
                Assert.True(link.IsConnected(PingType.Ping));
                link.Disconnect();
                Assert.False(link.IsConnected(PingType.DoNotPing));
            }
        }

        [Fact]
        public void ReadsTheTravelLimitsAndAMovingPosition()
        {
            using (new StandIn("RMC150"))
            using (RMCLink link = StandIn.Connected(DeviceType.RMC150))
            {
                float[] limits = new float[3];
                // Elements 92 and 93 land in limits[1] and limits[2], and limits[0] stays 0:
                // element 92 gives 400 and element 93 gives -170.
                link.ReadFFile((int)FileNumber150.fn150ParameterAxis15, 92, limits, 1, 2);
                Assert.Equal(new float[] { 0, 400, -170 }, limits);

                float[] first = new float[1], second = new float[1];
                link.ReadFFile((int)FileNumber150.fn150StatusAxis15, 8, first, 0, 1);
                // The pause lets the axis position change between the two reads, and the second
                // value must still lie between the limits -170 and 400.
                System.Threading.Thread.Sleep(100);
                link.ReadFFile((int)FileNumber150.fn150StatusAxis15, 8, second, 0, 1);
                Assert.NotEqual(first[0], second[0]);
                Assert.InRange(second[0], -170, 400);
            }
        }

        [Fact]
        public void WritesWholeArraysAndSubRanges()
        {
            using (new StandIn("RMC70"))
            using (RMCLink link = StandIn.Connected(DeviceType.RMC70))
            {
                int file = (int)FileNumber70.fn70ParameterAxis3;
                // Elements 10 to 12 get 0xF0, 5 and -1.
                link.WriteLFile(file, 10, new[] { 0xF0, 5, -1 }, 0, 3);
                // Offset 1 and count 2 take 8 and 9 from the array, so elements 13 and 14 get 8
                // and 9, and 7 and 10 are never sent.
                link.WriteLFile(file, 13, new[] { 7, 8, 9, 10 }, 1, 2);
                // In the same way, elements 20 and 21 get 1.5 and -2.25.
                link.WriteFFile(file, 20, new[] { 9f, 1.5f, -2.25f }, 1, 2);

                int[] longs = new int[6];
                // Elements 10 to 14 go into longs[1] to longs[5], and longs[0] stays 0.
                link.ReadLFile(file, 10, longs, 1, 5);
                Assert.Equal(new[] { 0, 0xF0, 5, -1, 8, 9 }, longs);
                float[] floats = new float[2];
                link.ReadFFile(file, 20, floats, 0, 2);
                Assert.Equal(new[] { 1.5f, -2.25f }, floats);
                // Reading element 20 as an L register returns the bit pattern of the float 1.5, so
                // the L and F views share each register.
                Assert.Equal(RMCLink.FRegToLReg(1.5f), ReadL(link, file, 20));
            }
        }

        static int ReadL(RMCLink link, int file, int element)
        {
            int[] value = new int[1];
            link.ReadLFile(file, element, value, 0, 1);
            return value[0];
        }

        [Fact]
        public void ReadsBitsAndBitFields()
        {
            using (new StandIn("RMC70"))
            using (RMCLink link = StandIn.Connected(DeviceType.RMC70))
            {
                // Element 0 is 0xF0, with bits 4 to 7 set; element 1 is -8, or 0xFFFFFFF8, with
                // bits 3 to 31 set.
                link.WriteLFile(8, 0, new[] { 0xF0, -8 }, 0, 2);
                Assert.True(link.ReadBit(8, 0, 4));
                Assert.False(link.ReadBit(8, 0, 3));
                Assert.True(link.ReadBit(8, 1, 31));
                Assert.Equal(15, link.ReadBitField(8, 0, 4, 4));
                // Bits 6 to 9 of 0xF0 are 1, 1, 0, 0, which reads as 0b0011, that is 3.
                Assert.Equal(3, link.ReadBitField(8, 0, 6, 4));
                // A full 32-bit field returns the register as signed, while the 29-bit field of
                // the set bits 3 to 31 comes back positive as 0x1FFFFFFF, with no sign extension.
                Assert.Equal(-8, link.ReadBitField(8, 1, 0, 32));
                Assert.Equal(0x1FFFFFFF, link.ReadBitField(8, 1, 3, 29));
                // Start 28 with width 8 runs past bit 31 and is refused with ArgumentException;
                // bit 32 and width 0 are out of range.
                Assert.Throws<ArgumentException>(() => link.ReadBitField(8, 0, 28, 8));
                Assert.Throws<ArgumentOutOfRangeException>(() => link.ReadBit(8, 0, 32));
                Assert.Throws<ArgumentOutOfRangeException>(() => link.ReadBitField(8, 0, 0, 0));
            }
        }

        [Fact]
        public void CreateChecksDeviceTypeAndHostName()
        {
            // Device type and host name are checked when the link is created, before any
            // connection is tried.
            Assert.Throws<ArgumentOutOfRangeException>(() => RMCLink.CreateEthernetLink(DeviceType.Unknown, "127.0.0.1"));
            Assert.Throws<ArgumentOutOfRangeException>(() => RMCLink.CreateEthernetLink(DeviceType.RMC70, ""));
            Assert.Throws<ArgumentNullException>(() => RMCLink.CreateEthernetLink(DeviceType.RMC70, null));
        }

        [Fact]
        public void ConnectFailuresBecomeConnectionNotMade()
        {
            StandIn.UseClosedPort();
            using (RMCLink link = RMCLink.CreateEthernetLink(DeviceType.RMC70, "127.0.0.1"))
            {
                // A refused TCP connect leaves the link disconnected.
                var refused = Assert.Throws<ConnectionNotMadeException>(() => link.Connect());
                Assert.StartsWith("Unable to connect to the remote device over TCP/IP.", refused.Message);
                Assert.False(link.IsConnected(PingType.DoNotPing));
            }
            using (new StandIn("RMC150"))
            using (RMCLink link = RMCLink.CreateEthernetLink(DeviceType.RMC70, "127.0.0.1"))
            {
                // A StandIn of type RMC150 answers a link created for RMC70, and Connect refuses
                // the mismatch.
                var wrong = Assert.Throws<ConnectionNotMadeException>(() => link.Connect());
                Assert.Equal("Unable to connect. The remote device is not the requested controller type.", wrong.Message);
            }
        }

        [Fact]
        public void ConnectAndDisconnectTwiceAreInvalid()
        {
            using (new StandIn("RMC70"))
            using (RMCLink link = StandIn.Connected(DeviceType.RMC70))
            {
                // Connect and Disconnect each fail when the link is already in that state, yet the
                // same link can connect again after disconnecting.
                Assert.Throws<InvalidOperationException>(() => link.Connect());
                link.Disconnect();
                Assert.Throws<InvalidOperationException>(() => link.Disconnect());
                var read = Assert.Throws<InvalidOperationException>(() => link.ReadLFile(8, 0, new int[1], 0, 1));
                Assert.Contains("link is disconnected", read.Message);
                link.Connect();
                Assert.True(link.IsConnected(PingType.Ping));
            }
        }

        [Fact]
        public void ReadWriteFailuresOfTheController()
        {
            using (StandIn controller = new StandIn("RMC70"))
            using (RMCLink link = StandIn.Connected(DeviceType.RMC70))
            {
                // The RMC70 has 4 axes, so file 16 holds no axis parameters.
                var missing = Assert.Throws<ReadWriteFailedException>(() => link.ReadFFile(16, 92, new float[2], 0, 2));
                Assert.Contains("do not exist on the remote device", missing.Message);
                Assert.Throws<ReadWriteFailedException>(() => link.WriteLFile(12, 127, new int[2], 0, 2));

                // Disposing the StandIn closes its end; the next read reports the closed
                // connection and a ping finds the link down, yet Disconnect still succeeds
                // afterwards.
                controller.Dispose();
                var closed = Assert.Throws<ReadWriteFailedException>(() => link.ReadLFile(8, 8, new int[1], 0, 1));
                Assert.Contains("closed the connection", closed.Message);
                Assert.False(link.IsConnected(PingType.Ping));
                link.Disconnect();
            }
        }

        [Fact]
        public void ReadWriteArgumentsAreCheckedBeforeTheLink()
        {
            // Connect is never called, so each call fails on its arguments rather than on the
            // disconnected link, and the ParamName shows which check fired.
            StandIn.UseClosedPort();
            using (RMCLink link = RMCLink.CreateEthernetLink(DeviceType.RMC70, "127.0.0.1"))
            {
                int[] data = new int[4];
                Assert.Throws<ArgumentNullException>(() => link.ReadLFile(8, 0, null, 0, 1));
                Assert.Equal("file", Assert.Throws<ArgumentOutOfRangeException>(() => link.ReadLFile(65536, 0, data, 0, 1)).ParamName);
                Assert.Equal("element", Assert.Throws<ArgumentOutOfRangeException>(() => link.ReadLFile(8, -1, data, 0, 1)).ParamName);
                Assert.Equal("count", Assert.Throws<ArgumentOutOfRangeException>(() => link.WriteLFile(8, 0, data, 0, 0)).ParamName);
                // Offset 4 equals the array length of 4, which leaves no element to fill.
                Assert.Equal("offset", Assert.Throws<ArgumentOutOfRangeException>(() => link.ReadFFile(8, 0, new float[4], 4, 1)).ParamName);
                // Offset 1 plus count 4 needs five elements from a four-element array.
                Assert.Equal("count", Assert.Throws<ArgumentOutOfRangeException>(() => link.WriteFFile(8, 0, new float[4], 1, 4)).ParamName);
                // Offset 2 plus int.MaxValue would overflow int, and the case is still reported
                // against count.
                Assert.Equal("count", Assert.Throws<ArgumentOutOfRangeException>(() => link.ReadLFile(8, 0, data, 2, int.MaxValue)).ParamName);
                // Elements 65533 to 65536 are refused with ParamName data, while element 65533
                // alone passes the element check.
                Assert.Equal("data", Assert.Throws<ArgumentException>(() => link.ReadLFile(8, 65533, data, 0, 4)).ParamName);
                Assert.Throws<ArgumentOutOfRangeException>(() => link.IsConnected((PingType)2));
            }
        }

        [Fact]
        public void ConvertsRegistersBitForBit()
        {
            // 0x3F800000 is the IEEE 754 single-precision bit pattern of 1.0, so the conversion
            // keeps the bits rather than the numeric value.
            Assert.Equal(0x3F800000, RMCLink.FRegToLReg(1.0f));
            Assert.Equal(-2.5f, RMCLink.LRegToFReg(RMCLink.FRegToLReg(-2.5f)));
            Assert.Equal(1.0f, RMCLink.LRegToFReg(0x3F800000));
        }

        [Fact]
        public void ADisposedLinkRefusesEveryCall()
        {
            using (new StandIn("RMC70"))
            {
                RMCLink link = StandIn.Connected(DeviceType.RMC70);
                // A second Dispose is harmless, and every call after it, IsConnected included,
                // throws ObjectDisposedException.
                link.Dispose();
                link.Dispose();
                Assert.Throws<ObjectDisposedException>(() => link.Connect());
                Assert.Throws<ObjectDisposedException>(() => link.Disconnect());
                Assert.Throws<ObjectDisposedException>(() => link.IsConnected(PingType.DoNotPing));
                Assert.Throws<ObjectDisposedException>(() => link.ReadFFile(8, 8, new float[1], 0, 1));
                Assert.Throws<ObjectDisposedException>(() => link.WriteLFile(8, 0, new int[1], 0, 1));
                Assert.Throws<ObjectDisposedException>(() => link.ReadBitField(8, 0, 0, 1));
                Assert.Throws<ObjectDisposedException>(() => link.CancelRequest());
                Assert.Throws<ObjectDisposedException>(() => link.ReadImage(0));
            }
        }
    }
}
