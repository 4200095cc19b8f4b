/*
 * Tests serial and USB links by joining a StandIn to a path in a fresh temporary folder with
 * JoinPty. A serial link takes that path as its port name. A USB link is given the folder through
 * the RMCLINK_USB_DIR environment variable, and there the joined name carries the controller type
 * and the DeviceId. WriteAndReadBack runs one full cycle of connect, write, read and disconnect.
 */
using System;
using System.IO;
using Xunit;

namespace RMCLinkNET.Tests
{
    public class SerialAndUSBLinkTests
    {
        static string NewFolder()
        {
            // The "N" format gives 32 hex digits with no hyphens, so each call makes a new empty
            // folder.
            string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        static void WriteAndReadBack(RMCLink link)
        {
            link.Connect();
            // The value 42 goes to element 3 of file 8 and must come back unchanged from the
            // controller.
            link.WriteLFile(8, 3, new[] { 42 }, 0, 1);
            int[] data = new int[1];
            link.ReadLFile(8, 3, data, 0, 1);
            Assert.Equal(42, data[0]);
            link.Disconnect();
        }

        [Fact]
        public void SerialLinkTalksOverTheNamedPort()
        {
            string port = Path.Combine(NewFolder(), "ttyRMC");
            using (StandIn controller = new StandIn("RMC70"))
            using (RMCLink link = RMCLink.CreateSerialLink(DeviceType.RMC70, port))
            {
                // The link is created before the port path exists; only Connect, inside
                // WriteAndReadBack, needs the joined path.
                controller.JoinPty(port);
                WriteAndReadBack(link);
            }
        }

        [Fact]
        public void USBLinkTalksToTheDeviceWithItsId()
        {
            string folder = NewFolder();
            // The variable is set before the USB link is created and connected.
            Environment.SetEnvironmentVariable("RMCLINK_USB_DIR", folder);
            using (StandIn controller = new StandIn("RMC150"))
            using (RMCLink link = RMCLink.CreateUSBLink(DeviceType.RMC150, "0A005"))
            {
                // The joined name carries the type RMC150 and the id 0A005, matching the arguments
                // given to CreateUSBLink.
                controller.JoinPty(Path.Combine(folder, "usb-RMC150_0A005-if00"));
                WriteAndReadBack(link);
            }
        }

        [Fact]
        public void MissingPortsAndDevicesAreNotFound()
        {
            // Both folders stay empty, so neither the serial path nor a USB device exists when
            // Connect runs.
            Environment.SetEnvironmentVariable("RMCLINK_USB_DIR", NewFolder());
            using (RMCLink serial = RMCLink.CreateSerialLink(DeviceType.RMC70, Path.Combine(NewFolder(), "ttyNone")))
            using (RMCLink usb = RMCLink.CreateUSBLink(DeviceType.RMC70, "0A005"))
            {
                Assert.StartsWith("Unable to find the requested serial port.", Assert.Throws<ConnectionNotMadeException>(() => serial.Connect()).Message);
                Assert.Equal("The controller with the specified DeviceId was not found on any USB port.", Assert.Throws<ConnectionNotMadeException>(() => usb.Connect()).Message);
            }
        }

        [Fact]
        public void DroppedLinesBreakTheConnection()
        {
            string folder = NewFolder();
            Environment.SetEnvironmentVariable("RMCLINK_USB_DIR", folder);
            using (StandIn controller = new StandIn("RMC70"))
            using (RMCLink serial = RMCLink.CreateSerialLink(DeviceType.RMC70, Path.Combine(folder, "ttyRMC")))
            using (RMCLink usb = RMCLink.CreateUSBLink(DeviceType.RMC70, "0A005"))
            {
                controller.JoinPty(Path.Combine(folder, "ttyRMC"));
                serial.Connect();
                // After DropPty, the serial link reports a broken connection and the USB link an
                // unsuccessful transfer; the same StandIn is then joined again under the USB name.
                controller.DropPty();
                Assert.StartsWith("The connection was broken", Assert.Throws<ReadWriteFailedException>(() => serial.ReadLFile(8, 8, new int[1], 0, 1)).Message);
                serial.Disconnect();

                controller.JoinPty(Path.Combine(folder, "usb-RMC70_0A005-if00"));
                usb.Connect();
                controller.DropPty();
                Assert.StartsWith("Unsuccessful transfer of data", Assert.Throws<ReadWriteFailedException>(() => usb.WriteLFile(8, 8, new int[1], 0, 1)).Message);
            }
        }

        [Fact]
        public void FactoriesCheckDeviceTypeAndName()
        {
            // Serial links refuse RMC150, and USB links refuse RMC100 and an empty DeviceId, each
            // as out of range; null names throw ArgumentNullException.
            Assert.Throws<ArgumentOutOfRangeException>(() => RMCLink.CreateSerialLink(DeviceType.RMC150, "/dev/ttyS0"));
            Assert.Throws<ArgumentOutOfRangeException>(() => RMCLink.CreateSerialLink(DeviceType.RMC100, ""));
            Assert.Throws<ArgumentNullException>(() => RMCLink.CreateSerialLink(DeviceType.RMC70, null));
            Assert.Throws<ArgumentOutOfRangeException>(() => RMCLink.CreateUSBLink(DeviceType.RMC100, "0A005"));
            Assert.Throws<ArgumentOutOfRangeException>(() => RMCLink.CreateUSBLink(DeviceType.RMC150, ""));
            Assert.Throws<ArgumentNullException>(() => RMCLink.CreateUSBLink(DeviceType.RMC70, null));
        }
    }
}
