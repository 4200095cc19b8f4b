using System;
using System.Runtime.InteropServices;
using System.IO;

namespace RMCLinkNET {
	/// <summary>
	/// Used to indicate when a link could not make a connection to its remote device.
	/// </summary>
	[Serializable()]
	public class ConnectionNotMadeException : Exception {
		/// <summary>
		/// Creates an instance of this exception type.
		/// </summary>
		public ConnectionNotMadeException() {}

		/// <summary>
		/// Creates an instance of this exception type.
		/// </summary>
		/// <param name="message">Human-readable error message providing the cause of the link connection failure.</param>
		public ConnectionNotMadeException(string message) : base(message) {}

		/// <summary>
		/// Creates an instance of this exception type.
		/// </summary>
		/// <param name="message">Human-readable error message providing the cause of the link connection failure.</param>
		/// <param name="inner">Exception which resulted in triggering the ConnectionNotMadeException. May be null.</param>
		public ConnectionNotMadeException(string message, Exception inner) : base(message, inner) {}

		/// <summary>
		/// Creates an instance of this exception type.  Used to deserialize an exception.
		/// </summary>
		/// <param name="info">Serialized representation for the exception.</param>
		/// <param name="context">Streaming context for the serialized exception.</param> 
		public ConnectionNotMadeException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) {}
	}


	/// <summary>
	/// Used to indicate when a read or write fails.
	/// </summary>
	[Serializable()]
	public class ReadWriteFailedException : Exception {
		/// <summary>
		/// Creates an instance of this exception type.
		/// </summary>
		public ReadWriteFailedException() {}

		/// <summary>
		/// Creates an instance of this exception type.
		/// </summary>
		/// <param name="message">Human-readable message describing the failed operation.</param>
		public ReadWriteFailedException(string message) : base(message) {}

		/// <summary>
		/// Creates an instance of this exception type.
		/// </summary>
		/// <param name="message">Human-readable message describing the failed operation.</param>
		/// <param name="inner">Exception which resulted in triggering the ReadWriteFailedException. May be null.</param>
		public ReadWriteFailedException(string message, Exception inner) : base(message, inner) {}

		/// <summary>
		/// Creates an instance of this exception type.  Used to deserialize an exception.
		/// </summary>
		/// <param name="info">Serialized representation for the exception.</param>
		/// <param name="context">Streaming context for the serialized exception.</param> 
		public ReadWriteFailedException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) {}
	}

	/// <summary>
	/// Indicates that the operation that failed was cancelled.
	/// </summary>
	[Serializable()]
	public class CancelledException : Exception {
		/// <summary>
		/// Creates an instance of this exception type.
		/// </summary>
		public CancelledException() {}

		/// <summary>
		/// Creates an instance of this exception type.
		/// </summary>
		/// <param name="message">Human-readable message describing the cancel that occurred.</param>
		public CancelledException(string message) : base(message) {}

		/// <summary>
		/// Creates an instance of this exception type.
		/// </summary>
		/// <param name="message">Human-readable message describing the operation that was cancelled.</param>
		/// <param name="inner">Exception which resulted in triggering the CancelledException. May be null.</param>
		public CancelledException(string message, Exception inner) : base(message, inner) {}

		/// <summary>
		/// Creates an instance of this exception type.  Used to deserialize an exception.
		/// </summary>
		/// <param name="info">Serialized representation for the exception.</param>
		/// <param name="context">Streaming context for the serialized exception.</param> 
		public CancelledException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) {}
	}

	/// <summary>
	/// Managed wrapper around a COM RMCLink object for communicating with a controller.
	/// </summary>
	public sealed class RMCLink : IDisposable {

		/// <summary>
		/// Creates RMCLink object for communication with a controller over Ethernet. Handles creation of the appropriate server
		/// from the RMCLink*Server class.
		/// </summary>
		/// <param name="devType">Controller type (RMC70, RMC100, or RMC150).</param>
		/// <param name="hostName">Host name or IP address of the target controller.</param>
		/// <returns>RMCLink object created over the Ethernet</returns>
		public static RMCLink CreateEthernetLink(DeviceType devType, string hostName) {
			// Only these three types get an Ethernet link. The enum cast at the COM call maps by
			// numeric value, so the public DeviceType members must keep the numbers of
			// RMCLinkCOM.DeviceType (RMC100 = 1, RMC70 = 2, RMC150 = 3).
			if (devType != DeviceType.RMC100 && devType != DeviceType.RMC70 && devType != DeviceType.RMC150)
				throw new ArgumentOutOfRangeException("devType", "Select DeviceType.RMC70, DeviceType.RMC100, or DeviceType.RMC150.");
			if (hostName == null)
				throw new ArgumentNullException("hostName");
			// An empty host name is rejected here, before the COM server is created.
			if (hostName.Length == 0)
				throw new ArgumentOutOfRangeException("hostName", "The host name cannot be blank.");

			// create the appropriate server based on desired device type
			RMCLinkCOM.RMCLinkServer rmcEthernetServer = new RMCLinkCOM.RMCLinkServerClass();
		
			// get an Ethernet link from the server
			RMCLinkCOM.RMCLink rmcLink;
			// The COM return value becomes an HRESULT so FAILED and ThrowException can test it.
			// rmcLink is used only when the call succeeded.
			HRESULT hr = rmcEthernetServer.CreateEthernetLink((RMCLinkCOM.DeviceType)devType, hostName, out rmcLink);

			// all done with the server, whether or not the create succeeded
			if (Marshal.IsComObject(rmcEthernetServer))
				Marshal.ReleaseComObject(rmcEthernetServer);

			if(FAILED(hr)) {
				// ThrowException always throws for a failure code, so no wrapper is built for a
				// failed create.
				hr.ThrowException();
			}

			// new EthernetLink
			RMCLink l = new RMCLink();
			// The wrapper now owns this COM reference and releases it in Dispose. The server
			// reference was already released above.
			l.rmcCOM = rmcLink;

			return l;
		}

		/// <summary>
		/// Creates an RMCLink object for commuicatino with a controller over serial port. Handles managing the RMCLink*Server object
		/// creation internally.
		/// </summary>
		/// <param name="devType">Controller device type (RMC70 or RMC100).</param>
		/// <param name="portName">Name of an available serial port (ex: COM1).</param>
		/// <returns>RMCLink object for use with the serial port specified.</returns>
		public static RMCLink CreateSerialLink(DeviceType devType, string portName) {
			// Serial links accept only RMC70 and RMC100; RMC150 is rejected here. The same numeric
			// enum mapping as the Ethernet link applies.
			if (devType != DeviceType.RMC100 && devType != DeviceType.RMC70)
				throw new ArgumentOutOfRangeException("devType", "Select either DeviceType.RMC70 or DeviceType.RMC100.");
			if (portName == null)
				throw new ArgumentNullException("portName");
			if (portName.Length == 0)
				throw new ArgumentOutOfRangeException("portName", "The serial port name cannot be blank.");

			// create the appropriate server based on desired device type
			RMCLinkCOM.RMCLinkServer rmcSerialServer = new RMCLinkCOM.RMCLinkServerClass();
		
			// get an serial link from the server
			RMCLinkCOM.RMCLink rmcLink;
			// As with the Ethernet link, rmcLink is valid only when this call succeeds.
			HRESULT hr = rmcSerialServer.CreateSerialLink((RMCLinkCOM.DeviceType)devType, portName, out rmcLink);

			// all done with the server, whether or not the create succeeded
			if (Marshal.IsComObject(rmcSerialServer))
				Marshal.ReleaseComObject(rmcSerialServer);

			if(FAILED(hr)) {
				hr.ThrowException();
			}

			// new serial link
			RMCLink l = new RMCLink();
			l.rmcCOM = rmcLink;

			return l;
		}



		/// <summary>
		/// Creates an RMCLink object for communication with a controller over USB. Handles managing the RMCLink*Server object
		/// creation internally.
		/// </summary>
		/// <param name="devType">Controller device type (RMC70 or RMC150).</param>
		/// <param name="deviceId">Serial number of the controller (ex: 0A005).</param>
		/// <returns>RMCLink object for use with the USB hardware specified, or throwing an exception if the connection could not be created.</returns>
		/// <exception cref="System.ArgumentOutOfRangeException">Thrown if <paramref name="devType"/> is not one of the available RMC devices, or
		/// if <paramref name="deviceId"/> is blank.
		/// </exception>
		/// <exception cref="System.ArgumentNullException">Thrown if <paramref name="deviceId"/> is null.</exception>
		public static RMCLink CreateUSBLink(DeviceType devType, string deviceId) {
			// USB links accept only RMC70 and RMC150; RMC100 is rejected here.
			if (devType != DeviceType.RMC70 && devType != DeviceType.RMC150)
				throw new ArgumentOutOfRangeException("devType", "Select either DeviceType.RMC70 or DeviceType.RMC150.");
			if (deviceId == null)
				throw new ArgumentNullException("deviceId");
			if (deviceId.Length == 0)
				throw new ArgumentOutOfRangeException("deviceId", "The device ID cannot be blank.");

			// create the appropriate server based on desired device type
			RMCLinkCOM.RMCLinkServer rmcUSBServer = new RMCLinkCOM.RMCLinkServerClass();

			// get a USB link from the server
			RMCLinkCOM.RMCLink rmcLink;
			HRESULT hr = rmcUSBServer.CreateUSBLink((RMCLinkCOM.DeviceType)devType, deviceId, out rmcLink);
			if (Marshal.IsComObject(rmcUSBServer))
				Marshal.ReleaseComObject(rmcUSBServer);
			if (FAILED(hr)) {
				hr.ThrowException();
			}

			// new USB Link
			RMCLink l = new RMCLink();
			l.rmcCOM = rmcLink;

			return l;
		}

		/// <summary>
		/// Connect the RMCLink to its device. This method blocks until a connection can be opened with the device or the attempt is cancelled or times out.
		/// </summary>
		/// <exception cref="CancelledException">Exception indicating that an operation was cancelled.</exception>
		/// <exception cref="ConnectionNotMadeException">Exception which indicates a link connection failure.</exception>
		public void Connect() {
			// Every public instance member checks this first. After Dispose rmcCOM is null, so a
			// call through it would otherwise raise NullReferenceException instead of
			// ObjectDisposedException.
			if (disposed)
				throw new ObjectDisposedException("RMCLink");

			HRESULT hr = rmcCOM.Connect();
			// HandleConnectFailure always throws, so a failed Connect never returns normally.
			if (FAILED(hr))
				HandleConnectFailure(hr);
		}

		/// <summary>
		/// Disconnect the RMCLink from its device. This method blocks until the RMCLink has disconnected.
		/// </summary>
		/// <exception cref="System.InvalidOperationException">Exception indicating that the RMCLink is already disconnected.</exception>
		/// <exception cref="System.Runtime.InteropServices.COMException">Thrown if the underlying method returns HRESULT as error code.</exception>
		public void Disconnect() {
			if (disposed)
				throw new ObjectDisposedException("RMCLink");

			HRESULT hr = rmcCOM.Disconnect();
			if (FAILED(hr)) {
				// Only the already-disconnected code gets its own exception. Any other failure
				// goes through Marshal, and the RMCLink codes then arrive as COMException.
				if (hr == HRESULT.RMCLINK_E_ALREADY_DISC)
					throw new InvalidOperationException("The connection was already disconnected when Disconnect() was called.");
				hr.ThrowException();
			}
		}

		/// <summary>
		/// Determine whether the RMCLink is currently connected. 
		/// </summary>
		/// <param name="ping">One of the PingType flags which indicates whether to perform a ping if existing socket check indicates link is connected.</param>
		/// <returns>True if the communication link is currently connected.</returns>
		public bool IsConnected(PingType ping) {
			if (disposed)
				throw new ObjectDisposedException("RMCLink");

			// Both members are checked here because the enum cast below passes any number through
			// unchanged.
			if (ping != PingType.Ping && ping != PingType.DoNotPing)
				throw new ArgumentOutOfRangeException("ping", "Select one of PingType.Ping and PingType.DoNotPing.");

			bool connected;
			// connected is read only after a successful call. On failure the exception is thrown
			// before it is used.
			HRESULT hr = rmcCOM.IsConnected((RMCLinkCOM.PingType)ping, out connected);
			if(FAILED(hr))
				hr.ThrowException();

			return connected;
		}
 

	
		/// <summary>
		/// Request a block of data from Logical memory.
		/// </summary>
		/// <param name="file">File 0 through 65535, relative to the address map.</param>
		/// <param name="element">Element 0 through 65535, relative to the address map.</param>
		/// <param name="data">Array where read values will be stored.</param>
		/// <param name="offset">Starting position in data array  to place read values.</param>
		/// <param name="count">Number of integers to read into the integer array.</param>
		/// <exception cref="ReadWriteFailedException">Exception thrown when a read or write fails on the target controller.</exception>
		/// <exception cref="CancelledException">Exception indicating that the read or write operation was cancelled.</exception>
		/// <exception cref="System.InvalidOperationException">Exception indicating that the requested operation cannot be performed based on the state of the underlying RMCLink.</exception>
		/// <exception cref="System.ArgumentNullException">Null passed in as the array.</exception>
		/// <exception cref="System.ArgumentException">One of the arguments was invalid. See the error description.</exception>
		/// <exception cref="System.ArgumentOutOfRangeException">An argument was out of range. Check the stated valid range and retry.</exception>
		/// <exception cref="System.Runtime.InteropServices.COMException">Thrown if the underlying method returns an HRESULT corresponding to an unknown error code.</exception>
		/// <exception cref="System.ObjectDisposedException">Exception indciating that a disposed object was accessed.</exception>
		public void ReadLFile(int file, int element, int[] data, int offset, int count) {
			if (disposed)
				throw new ObjectDisposedException("RMCLink");

			if (data == null)
				throw new ArgumentNullException("data");

			// Arguments are checked before the COM call, so bad ranges fail locally with an
			// argument exception instead of a link error.
			ValidateRWParams(file, element, data.Length, offset, count);

			object result;
			// The link is asked for exactly count values, and the copy below depends on that.
			HRESULT hr = rmcCOM.ReadLFile(file, element, count, out result);
			if (FAILED(hr))
				HandleRWFailure(hr);

			// This line runs only on success, because HandleRWFailure always throws. The cast and
			// copy assume an int[] of at least count values; anything else raises
			// InvalidCastException or ArgumentException.
			Array.Copy((int[])result, 0, data, offset, count);		// Copy the result into the caller's array
		}


		/// <summary>
		/// Request a block of data from Float memory.
		/// </summary>
		/// <param name="file">File 0 through 65535, relative to the address map.</param>
		/// <param name="element">Element 0 through 65535, relative to the address map.</param>
		/// <param name="data">Array where read values will be stored.</param>
		/// <param name="offset">Starting position in data array  to place read values.</param>
		/// <param name="count">Number of floats to read into the float array.</param>
		/// <exception cref="ReadWriteFailedException">Exception thrown when a read or write fails on the target controller.</exception>
		/// <exception cref="CancelledException">Exception indicating that the read or write operation was cancelled.</exception>
		/// <exception cref="System.InvalidOperationException">Exception indicating that the requested operation cannot be performed based on the state of the underlying RMCLink.</exception>
		/// <exception cref="System.ArgumentNullException">Null passed in as the array.</exception>
		/// <exception cref="System.ArgumentException">One of the arguments was invalid. See the error description.</exception>
		/// <exception cref="System.ArgumentOutOfRangeException">An argument was out of range. Check the stated valid range and retry.</exception>
		/// <exception cref="System.Runtime.InteropServices.COMException">Thrown if the underlying method returns an HRESULT corresponding to an unknown error code.</exception>
		/// <exception cref="System.ObjectDisposedException">Exception indciating that a disposed object was accessed.</exception>
		public void ReadFFile(int file, int element, float[] data, int offset, int count) {
			if (disposed)
				throw new ObjectDisposedException("RMCLink");

			if (data == null)
				throw new ArgumentNullException("data");

			ValidateRWParams(file, element, data.Length, offset, count);

			object result;
			HRESULT hr = rmcCOM.ReadFFile(file, element, count, out result);
			if (FAILED(hr))
				HandleRWFailure(hr);

			// This follows ReadLFile, except that the returned array must be a float[].
			Array.Copy((float[])result, 0, data, offset, count);		// Copy the result into the caller's array
		}


		/// <summary>
		/// Return the state of a bit, 0 or 1, of the Logical value.
		/// </summary>
		/// <param name="file">File 0 through 65535, relative to the address map.</param>
		/// <param name="element">Element 0 through 65535, relative to the address map.</param>
		/// <param name="bit">0 through 31, the bit of the value.</param>
		/// <returns>Logical value of selected bit</returns>
		/// <exception cref="CancelledException">Exception indicating that the operation was cancelled.</exception>
		/// <exception cref="ReadWriteFailedException">Exception indicating that the read/write operation failed.</exception>
		/// <exception cref="System.InvalidOperationException">Exception indicating that the requested operation cannot be performed based on the state of the underlying RMCLink.</exception>
		/// <exception cref="System.ArgumentException">Exception indicating that the link balked at the parameters.</exception>
		/// <exception cref="System.ArgumentOutOfRangeException">Exception indicating that an argument is out of range.</exception>
		/// <exception cref="System.Runtime.InteropServices.COMException">Thrown if the underlying method returns an HRESULT corresponding to an unknown error code.</exception>
		/// <exception cref="System.ObjectDisposedException">Exception indciating that a disposed object was accessed.</exception>
		public bool ReadBit(int file, int element, int bit) {
			if (disposed)
				throw new ObjectDisposedException("RMCLink");

			// The range is checked here because C# masks shift counts to five bits. 1 << 32 would
			// equal 1 and silently test bit 0.
			if (bit < 0 || bit > 31)
				throw new ArgumentOutOfRangeException("bit", "Specify a bit number between 0 and 31.");

			int[] data = new int[1];
			this.ReadLFile(file, element, data, 0, 1);
			// For bit 31 the mask is int.MinValue, which still works because the test is against
			// zero. Register value 5 (binary 101) gives true for bit 2 and false for bit 1.
			return (data[0] & (1 << bit)) == 0 ? false : true;
		}

		/// <summary>
		/// Returns a value from a subset of the Logical register bits.
		/// </summary>
		/// <param name="file">File 0 through 65535, relative to the address map.</param>
		/// <param name="element">Element 0 through 65535, relative to the address map.</param>
		/// <param name="fieldStart">0 through 31, the starting bit of the bit-field.</param>
		/// <param name="fieldLen">1 through 32, the size of the bit-field.</param>
		/// <returns>Value of the given bit-field.</returns>
		/// <exception cref="System.ArgumentException">Exception indicating that the bit field runs off the end of the logical file register.</exception>
		/// <exception cref="System.ArgumentOutOfRangeException">Exception thrown when an argument is out of range.</exception>
		/// <exception cref="CancelledException">Exception thrown when an operation is cancelled.</exception>
		/// <exception cref="ReadWriteFailedException">Exception thrown when a read or write operation fails on the target controller.</exception>
		/// <exception cref="System.ObjectDisposedException">Exception indciating that a disposed object was accessed.</exception>
		public int ReadBitField(int file, int element, int fieldStart, int fieldLen) {
			if (disposed)
				throw new ObjectDisposedException("RMCLink");

			if (fieldStart < 0 || fieldStart > 31)
				throw new ArgumentOutOfRangeException("fieldStart", "Specify a starting bit for the field between 0 and 31.");

			if (fieldLen < 1 || fieldLen > 32)
				throw new ArgumentOutOfRangeException("fieldLen", "Specify a bit field length between 1 and 32 bits.");

			// Start and length can each be valid alone yet overrun together. Start 28 with length
			// 8 would need bits up to 35 and is rejected.
			if (fieldStart + fieldLen > 32)
				throw new ArgumentException("The bit field length runs off the end of a 32-bit integer.", "fieldLen");

			int[] data = new int[1];
			this.ReadLFile(file, element, data, 0, 1);
			// The right shift is arithmetic and copies the sign bit, so the mask trims those
			// copies. Length 32 needs -1, because (1 << 32) - 1 would be 0. With register 0xF0,
			// start 4 and length 4, 0xF0 >> 4 = 0xF and the mask 0xF give 15. A 32-bit field can
			// only start at 0 and returns the raw register, negative values included.
			return (data[0] >> fieldStart) & (fieldLen == 32 ? -1 : (1 << fieldLen) - 1);
		}

		/// <summary>
		/// Sends a block of data to be written to the controller's Logical memory.
		/// </summary>
		/// <param name="file">File 0 through 65535, relative to the address map.</param>
		/// <param name="element">Element 0 through 65535, relative to the address map.</param>
		/// <param name="data">Array housing the values to be written.</param>
		/// <param name="offset">Index into array from which to start reading written values from.</param>
		/// <param name="count">Number of values to write.</param>
		/// <exception cref="ReadWriteFailedException">Exception indicating that a read or write failed.</exception>
		/// <exception cref="CancelledException">Exception indicating that the operation was cancelled.</exception>
		/// <exception cref="System.InvalidOperationException">Exception indicating that the requested operation cannot be performed based on the state of the underlying RMCLink.</exception>
		/// <exception cref="System.ArgumentNullException">Argument is null.</exception>
		/// <exception cref="System.ArgumentException">Argument is invalid.</exception>
		/// <exception cref="System.ArgumentOutOfRangeException">Argument is out of valid range.</exception>
		/// <exception cref="System.Runtime.InteropServices.COMException">Thrown if the underlying method returns an HRESULT corresponding to an unknown error code.</exception>
		/// <exception cref="System.ObjectDisposedException">Exception indciating that a disposed object was accessed.</exception>
		public void WriteLFile(int file, int element, int[] data, int offset, int count) {
			if (disposed)
				throw new ObjectDisposedException("RMCLink");

			if (data == null)
				throw new ArgumentNullException("data");


			ValidateRWParams(file, element, data.Length, offset, count);

			// Declare and load the marshalled data to write
			int[] marshalledData;
			// A sub-range is copied into an array of its own, because the COM call receives a
			// whole array. With data length 10, offset 2 and count 5, elements 2 to 6 are sent. A
			// range covering the whole array is passed without a copy.
			if (offset != 0 || count != data.Length) {
				marshalledData = new int[count];
				Array.Copy(data, offset, marshalledData, 0, count);		// Copy the source into the marshalled array
			} else {
				marshalledData = data;
			}

			// Here count always equals marshalledData.Length.
			HRESULT hr = rmcCOM.WriteLFile(file, element, count, marshalledData);
			if (FAILED(hr))
				HandleRWFailure(hr);
		}
 

		/// <summary>
		/// Sends a block of data to be written to the controller's Float memory.
		/// </summary>
		/// <param name="file">File 0 through 65535, relative to the address map.</param>
		/// <param name="element">Element 0 through 65535, relative to the address map.</param>
		/// <param name="data">Array housing the values to be written.</param>
		/// <param name="offset">Index into array from which to start reading written values from.</param>
		/// <param name="count">Number of values to write.</param>
		/// <exception cref="ReadWriteFailedException">Exception indicating that a read or write failed.</exception>
		/// <exception cref="CancelledException">Exception indicating that the operation was cancelled.</exception>
		/// <exception cref="System.InvalidOperationException">Exception indicating that the requested operation cannot be performed based on the state of the underlying RMCLink.</exception>
		/// <exception cref="System.ArgumentNullException">Argument is null.</exception>
		/// <exception cref="System.ArgumentException">Argument is invalid.</exception>
		/// <exception cref="System.ArgumentOutOfRangeException">Argument is out of valid range.</exception>
		/// <exception cref="System.Runtime.InteropServices.COMException">Thrown if the underlying method returns an HRESULT corresponding to an unknown error code.</exception>
		/// <exception cref="System.ObjectDisposedException">Exception indciating that a disposed object was accessed.</exception>
		public void WriteFFile(int file, int element, float[] data, int offset, int count) {
			if (disposed)
				throw new ObjectDisposedException("RMCLink");

			if (data == null)
				throw new ArgumentNullException("data");


			ValidateRWParams(file, element, data.Length, offset, count);

			// Declare and load the marshalled data to write
			float[] marshalledData;
			// This is the same sub-range copy as in WriteLFile.
			if (offset != 0 || count != data.Length) {
				marshalledData = new float[count];
				Array.Copy(data, offset, marshalledData, 0, count);		// Copy the source into the marshalled array
			} else {
				marshalledData = data;
			}

			HRESULT hr = rmcCOM.WriteFFile(file, element, count, marshalledData);
			if (FAILED(hr))
				HandleRWFailure(hr);
		}


		/// <summary>
		/// Cancel the current connect/read/write operation and its inner socket request, by asynchronously performing
		/// a disconnection.
		/// </summary>
		/// <exception cref="System.InvalidOperationException">Exception indicating that the RMCLink is disconnected.</exception>
		/// <exception cref="System.Runtime.InteropServices.COMException">Thrown if the underlying method returns an HRESULT corresponding to an unknown error code.</exception>
		/// <exception cref="System.ObjectDisposedException">Exception indciating that a disposed object was accessed.</exception>
		public void CancelRequest() {
			if (disposed)
				throw new ObjectDisposedException("RMCLink");

			// Failures are not mapped here. They go straight to Marshal, so RMCLink codes arrive
			// as COMException.
			HRESULT hr = rmcCOM.CancelRequest();
			if (FAILED(hr)) {
				hr.ThrowException();
			}
		}


		/// <summary>
		/// Convenient function to convert a float value (Float memory) to an int (Logical memory).
		/// </summary>
		/// <param name="regValue">Float value to convert.</param>
		/// <returns>Regsiter value converted to an int</returns>
		public static int FRegToLReg(float regValue) {
			// The union reinterprets the 32 bits instead of converting the number: 1.0f becomes
			// 0x3F800000 (1065353216), not 1. Both fields are written so the compiler sees the
			// struct as assigned. They overlap, so the last write wins, and f must be written
			// after i.
			ConversionUnion cu;
			cu.i = 0;
			cu.f = regValue;
			return cu.i;
		}

		/// <summary>
		/// Convenient function to convert an int (Logical memory) to a float (Float memory)
		/// </summary>
		/// <param name="regValue">Int value to convert.</param>
		/// <returns>Logical memory value converted to a float.</returns>
		public static float LRegToFReg(int regValue) {
			// This is the inverse of FRegToLReg: 0x3F800000 gives 1.0f, and a round trip keeps the
			// bits unchanged.
			ConversionUnion cu;
			cu.f = 0;
			cu.i = regValue;
			return cu.f;
		}

		/// <summary>
		/// Read a snapshot image from the controller.
		/// </summary>
		/// <param name="flags">Bitmask values that include KeepRunning, KeepPendant, and KeepBaud.</param>
		/// <returns>Integer array of the snapshot image.</returns>
		/// <exception cref="CancelledException">Exception thrown when an operation is cancelled.</exception>
		/// <exception cref="ReadWriteFailedException">Exception indicating that a read/write operation failed.</exception>
		/// <exception cref="System.InvalidOperationException">Exception indicating that the requested operation cannot be performed based on the state of the underlying RMCLink.</exception>
		/// <exception cref="System.Runtime.InteropServices.COMException">Thrown if the underlying method returns an HRESULT corresponding to an unknown error code.</exception>
		/// <exception cref="System.ObjectDisposedException">Exception indciating that a disposed object was accessed.</exception>
		public int[] ReadImage(int flags) {
			if (disposed)
				throw new ObjectDisposedException("RMCLink");

			object image;
			// flags are passed through unchecked; the link interprets them.
			HRESULT hr = rmcCOM.ReadImage(flags, out image);
			if (FAILED(hr))
				HandleRWFailure(hr);

			// This method returns the array it receives without copying it.
			return (int[])image;
		}


		/// <summary>
		/// Read a snapshot image from the controller and save to the specified PC file.
		/// </summary>
		/// <param name="flags">Bitmask values that included KeepRunning, KeepPendant, and KeepBaud.</param>
		/// <param name="fileName">File name on PC in which to save the controller's image.</param>
		/// <exception cref="CancelledException">Exception indicating that the operation was cancelled.</exception>
		/// <exception cref="ReadWriteFailedException">Exception indicating that a read or write operation failed.</exception>
		/// <exception cref="System.InvalidOperationException">Exception indicating that the requested operation cannot be performed based on the state of the underlying RMCLink.</exception>
		/// <exception cref="System.ArgumentNullException">Exception indicating that an argument is null.</exception>
		/// <exception cref="System.ArgumentOutOfRangeException">Exception indicating that an argument is out of range.</exception>
		/// <exception cref="System.Runtime.InteropServices.COMException">Thrown if the underlying method returns an HRESULT corresponding to an unknown error code.</exception>
		/// <exception cref="System.ObjectDisposedException">Exception indciating that a disposed object was accessed.</exception>
		public void ReadImageToFile(int flags, string fileName) {
			if (disposed)
				throw new ObjectDisposedException("RMCLink");

			if (fileName == null)
				throw new ArgumentNullException("fileName");

			if (fileName.Length == 0)
				throw new ArgumentOutOfRangeException("fileName", "The file name cannot be blank.");

			object image;
			HRESULT hr = rmcCOM.ReadImage(flags, out image);
			// The image is read before the file is created, so a failed read never creates or
			// truncates the target file.
			if (SUCCEEDED(hr)) {
				int[] imageData = (int[])image;
				// File.Create overwrites an existing file of the same name.
				using (FileStream fs = File.Create(fileName)) {
					using (BinaryWriter w = new BinaryWriter(fs)) {
						// BinaryWriter writes each int as four little-endian bytes with no header,
						// so the file holds exactly 4 bytes per element. WriteImageFromFile reads
						// this same layout back.
						foreach (int x in imageData)
							w.Write(x);
					}
				}
			} else {
				HandleRWFailure(hr);
			}
		}


		/// <summary>
		/// Write a snapshot image to a controller.
		/// </summary>
		/// <param name="flags">Bitmask values of FlashImage, KeepValueRegs, and RestartRun.</param>
		/// <param name="data">Array containing the image to write.</param>
		/// <exception cref="CancelledException">Exception indicating that the operation was cancelled.</exception>
		/// <exception cref="ReadWriteFailedException">Exception indicating that the read/write failed.</exception>
		/// <exception cref="System.InvalidOperationException">Exception indicating that the requested operation cannot be performed based on the state of the underlying RMCLink.</exception>
		/// <exception cref="System.ArgumentNullException">Exception indicating that an argument is null.</exception>
		/// <exception cref="System.ArgumentOutOfRangeException">Exception indicating that an argument is out of range.</exception>
		/// <exception cref="System.Runtime.InteropServices.COMException">Thrown if the underlying method returns an HRESULT corresponding to an unknown error code.</exception>
		/// <exception cref="System.ObjectDisposedException">Exception indciating that a disposed object was accessed.</exception>
		public void WriteImage(int flags, int[] data) {
			if (disposed)
				throw new ObjectDisposedException("RMCLink");

			if (data == null)
				throw new ArgumentNullException("data");

			// Only null is rejected here. Length and content are left to the link, which reports a
			// bad image through HandleRWFailure.
			HRESULT hr = rmcCOM.WriteImage(flags, data);
			if (FAILED(hr))
				HandleRWFailure(hr);
		}


		/// <summary>
		/// Write a snapshot image from a specified PC file to controller.
		/// </summary>
		/// <param name="flags">Bitmask values of FlashImage, KeepValueRegs, and RestartRun.</param>
		/// <param name="fileName">PC file to write to controller.</param>
		/// <exception cref="CancelledException">Exception indicating that the operation was cancelled.</exception>
		/// <exception cref="ReadWriteFailedException">Exception indicating that the read/write failed.</exception>
		/// <exception cref="System.InvalidOperationException">Exception indicating that the requested operation cannot be performed based on the state of the underlying RMCLink.</exception>
		/// <exception cref="System.ArgumentNullException">Exception indicating that an argument is null.</exception>
		/// <exception cref="System.ArgumentOutOfRangeException">Exception indicating that an argument is out of range.</exception>
		/// <exception cref="System.Runtime.InteropServices.COMException">Thrown if the underlying method returns an HRESULT corresponding to an unknown error code.</exception>
		/// <exception cref="System.ObjectDisposedException">Exception indciating that a disposed object was accessed.</exception>
		public void WriteImageFromFile(int flags, string fileName) {
			if (disposed)
				throw new ObjectDisposedException("RMCLink");

			if (fileName == null)
				throw new ArgumentNullException("fileName");

			if (fileName.Length == 0)
				throw new ArgumentOutOfRangeException("fileName", "The file name cannot be blank.");

			using (FileStream fs = File.OpenRead(fileName)) {
				using (BinaryReader r = new BinaryReader(fs)) {
					long fileSize = fs.Length;

					// File must be non-zero length and exactly a multiple of 4
					if (fileSize == 0L || (fileSize & 3) != 0)
						throw new InvalidOperationException("Image format is invalid.");
           
					// At this point the size is a positive multiple of 4: a 12-byte file yields 3
					// ints, while a 10-byte file was rejected above. Each ReadInt32 consumes four
					// little-endian bytes, matching what ReadImageToFile writes.
					int[] image = new int[fileSize/4];
					for (int index = 0; index != image.Length; ++index)
						image[index] = r.ReadInt32();

					// The file stays open during the COM write, because the using blocks close it
					// only after this call returns or throws.
					HRESULT hr = rmcCOM.WriteImage(flags, image);
					if (FAILED(hr))
						HandleRWFailure(hr);
				}
			}
		}

		/// <summary>
		/// Both fields start at byte 0 and share the same four bytes. FRegToLReg and LRegToFReg
		/// depend on this overlap.
		/// </summary>
		[StructLayout(LayoutKind.Explicit)]
		private struct ConversionUnion {
			[FieldOffset(0)]
			public int i;
			[FieldOffset(0)]
			public float f;
		}

		#region IDisposable Members

		/// <summary>
		/// Dispose the resources used by the RMCLink object, including the link object itself.
		/// </summary>
		public void Dispose() {
			Dispose(true);
			// After an explicit Dispose the finalizer has nothing left to do, so it is skipped.
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Finalize unmanaged resources.
		/// </summary>
		~RMCLink() {
			// This runs only for instances whose Dispose was never called.
			Dispose(false);
		}

		#endregion

		private bool disposed = false;
		/// <summary>
		/// This is set only by the Create*Link factories and set to null by Dispose.
		/// </summary>
		private RMCLinkCOM.IRMCLink rmcCOM = null;	// reused often enough, queryinterfaced once


		/// <summary>
		/// Empty for inheritance protection.
		/// </summary>
		private RMCLink() {}

		/// <summary>
		/// Handler for a failed connection attempt. Throws the appropriate exception for the failure.
		/// </summary>
		/// <param name="hr">HRESULT returned from link's connect attempt.</param>
		/// <exception cref="CancelledException">Exception thrown when an RMCLink operation is cancelled.</exception>
		/// <exception cref="ConnectionNotMadeException">Exception thrown when an attempted connection fails.</exception>
		/// <exception cref="InvalidOperationException">Exception indicating that the link was already connected.</exception>
		private void HandleConnectFailure(HRESULT hr) {
			// Codes outside the RMCLink range (low word 1000 to 1999 under 0x800A) go to Marshal,
			// which throws, for example OutOfMemoryException for E_OUTOFMEMORY. So the switch
			// below sees only RMCLink codes.
			if (hr < HRESULT.RMCLINK_E_FIRST || hr > HRESULT.RMCLINK_E_LAST)
				hr.ThrowException();

			// The switch compiles because HRESULT converts implicitly to uint and the case labels
			// are uint constants.
			switch (hr) {
				case HRESULT.RMCLINK_E_ALREADY_CONN:
					throw new InvalidOperationException("The connection was already established when Connect() was called.");

				case HRESULT.RMCLINK_E_SOCK_INTERNAL:
					throw new ConnectionNotMadeException("Unable to connect due to an internal socket error. Verify that Winsocks 2 has been installed correctly.");

				case HRESULT.RMCLINK_E_SOCK_CONN_FAIL:
					// hostname exists, IP is not routable
					throw new ConnectionNotMadeException("Unable to connect to the remote device over TCP/IP. Verify that the device is powered up, check the wiring, and verify the IP configurations of the local and remote devices.");

				// Cancellation gets its own type so callers can tell a CancelRequest apart from a
				// failed connection.
				case HRESULT.RMCLINK_E_CANCELLED:
					throw new CancelledException("The connection request was cancelled.");

				case HRESULT.RMCLINK_E_TIMEOUT:
					throw new ConnectionNotMadeException("Unable to establish connection. Communication with the device timed out. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_SOCK_HOSTNAME_NOTIP:
					throw new ConnectionNotMadeException("Unable to connect. The host name resolved to a non-IP address.");

				case HRESULT.RMCLINK_E_SOCK_HOSTNAME_FAIL:
					throw new ConnectionNotMadeException("Unable to resolve the host name. Verify the host name.");

				case HRESULT.RMCLINK_E_SOCK_GRACEFUL_CLOSE:
					throw new ConnectionNotMadeException("Unable to establish connection. The remote device has closed the connection. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_SOCK_ERROR_RD:
				case HRESULT.RMCLINK_E_SOCK_INV_RD_LEN:
					throw new ConnectionNotMadeException("Unable to establish connection. A socket read error occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_SOCK_ERROR_WR:
				case HRESULT.RMCLINK_E_SOCK_INV_WR_LEN:
					throw new ConnectionNotMadeException("Unable to establish connection. A socket write error occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_PORT_ACCESS_DENIED:
					throw new ConnectionNotMadeException("Unable to connect. Access to the serial port was denied. Verify that no other applications are using this serial port.");

				case HRESULT.RMCLINK_E_PORT_NOT_FOUND:
					throw new ConnectionNotMadeException("Unable to find the requested serial port. Verify that this port exists and is enabled.");

				case HRESULT.RMCLINK_E_CE_IOE:
					throw new ConnectionNotMadeException("Unable to establish connection. A serial IOE error occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_CE_FRAME:
					throw new ConnectionNotMadeException("Unable to establish connection. A serial framing error occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_CE_BREAK:
					throw new ConnectionNotMadeException("Unable to establish connection. A serial break error occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_CE_OVERRUN:
					throw new ConnectionNotMadeException("Unable to establish connection. A serial overflow occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_CE_RXOVER:
					throw new ConnectionNotMadeException("Unable to establish connection. A serial receiver overflow occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_CE_RXPARITY:
					throw new ConnectionNotMadeException("Unable to establish connection. A serial parity error occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_CE_TXFULL:
					throw new ConnectionNotMadeException("Unable to establish connection. A serial transmitter overflow occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_CONN_BROKEN:
					throw new ConnectionNotMadeException("Unable to establish connection. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_PARTIAL_WRITE:
					throw new ConnectionNotMadeException("Unable to establish connection. A write request could not be completed.");

				case HRESULT.RMCLINK_E_READONLY:
				case HRESULT.RMCLINK_E_PRIVATE_RANGE:
				case HRESULT.RMCLINK_E_BAD_ADDRESS:
					throw new ConnectionNotMadeException("Unable to establish connection. Invalid parameters were passed in while attempting to connect.");

				case HRESULT.RMCLINK_E_SOCK_HOSTNAME_INV:
					throw new ConnectionNotMadeException("Unable to connect. The host name was invalid.");

				case HRESULT.RMCLINK_E_WRONG_CONTROLLER:
					throw new ConnectionNotMadeException("Unable to connect. The remote device is not the requested controller type.");

				case HRESULT.RMCLINK_E_NOT_SUPPORTED:
				case HRESULT.RMCLINK_E_BLDIMG_TIMEOUT:
				case HRESULT.RMCLINK_E_BLDIMG_ERROR:
				case HRESULT.RMCLINK_E_BLDIMG_STATE:
				case HRESULT.RMCLINK_E_UL_FAILED:
				case HRESULT.RMCLINK_E_DL_CANT_RESET:
				case HRESULT.RMCLINK_E_DL_FAILED:
				case HRESULT.RMCLINK_E_BAD_IMAGE:
				case HRESULT.RMCLINK_E_APPLY_TIMEOUT:
				case HRESULT.RMCLINK_E_APPLY_STATE:
				case HRESULT.RMCLINK_E_APPLY_RSTREQ:
				case HRESULT.RMCLINK_E_APPLY_FLASH:
				case HRESULT.RMCLINK_E_APPLY_NOTINRUN:
				case HRESULT.RMCLINK_E_APPLY_WRONGHW:
					// These codes, and USB_OP_ABORT below, leave the switch and reach the generic
					// ConnectionNotMadeException at the end, which carries the hex code.
					break;	// unlikely during connect

				// USB Connection Errors
				case HRESULT.RMCLINK_E_USB_NO_DRIVERS:
					throw new ConnectionNotMadeException("Unable to access RMC USB driver. Please ensure that it has been properly installed.");

				case HRESULT.RMCLINK_E_USB_DEV_NOT_FOUND:
					throw new ConnectionNotMadeException("The controller with the specified DeviceId was not found on any USB port.");

				case HRESULT.RMCLINK_E_USB_SETTIMEOUT:
				case HRESULT.RMCLINK_E_USB_TXRXCLEAR:
					throw new ConnectionNotMadeException("Internal USB driver error.");

				case HRESULT.RMCLINK_E_USB_OP_ABORT:
					break;

				case HRESULT.RMCLINK_E_USB_DISCONNECT:
					throw new ConnectionNotMadeException("Unsuccessful transfer of data between the PC and the controller. Ensure that the physical connection between the PC and controller is still intact.");

				case HRESULT.RMCLINK_E_USB_UNK_FAILURE:
					throw new ConnectionNotMadeException("The controller appears to have been disconnected from the USB port. Ensure that the physical connection between the PC and controller is still intact.");

				case HRESULT.RMCLINK_E_USB_IN_USE:
					throw new ConnectionNotMadeException("The requested RMC is plugged into a USB port, but cannot be accessed. Ensure that no other applications are using this RMC. If the problem persists, try unplugging and re-plugging the USB cable to this controller and retry.");

				case HRESULT.RMCLINK_E_USB_NO_SETUPAPI:
					throw new ConnectionNotMadeException("Unable to access operating system functionality for connecting to USB devices.");
			}
			// RMCLINK_E_FIRST itself and any unlisted code in range also end here. This method
			// never returns normally.
			throw new ConnectionNotMadeException(string.Format("The connection request failed due to an unexpected error ({0}).", hr));
		} // end HandleConnectFailure


		/// <summary>
		/// Handler for a failed read or write operation. Should be called whenever a read or write doesn't complete as expected.
		/// Throws the appropriate exception for the failed read or write.
		/// </summary>
		/// <param name="hr">HRESULT returned from link's read or write attempt.</param>
		/// <exception cref="CancelledException">Exception thrown when an RMCLink operation is cancelled.</exception>
		/// <exception cref="ReadWriteFailedException">Exception which indicates that a read-write failed.</exception>
		/// <exception cref="InvalidOperationException">Exception indicating that the link is disconnected or the requested operation is not possible.</exception>
		/// <exception cref="ArgumentException">Exception indicating that one of the arguments passed in is invalid.</exception>
		private void HandleRWFailure(HRESULT hr) {
			// As in HandleConnectFailure, only RMCLink codes get past this test.
			if (hr < HRESULT.RMCLINK_E_FIRST || hr > HRESULT.RMCLINK_E_LAST)
				hr.ThrowException();

			switch (hr) {
				case HRESULT.RMCLINK_E_DISCONNECTED:
					// A disconnected link is reported as an invalid operation rather than a
					// transfer failure, because the caller has to call Connect first.
					throw new InvalidOperationException("The request could not be processed because the link is disconnected. Call Connect() before reading or writing.");

				case HRESULT.RMCLINK_E_ALREADYLOCKED:	// Legacy.
				case HRESULT.RMCLINK_E_DISCONNECTING:	// Disconnecting, but user didn't actually cancel?  If so, probably a bug.
				case HRESULT.RMCLINK_E_ALREADY_CONN:
				case HRESULT.RMCLINK_E_ALREADY_DISC:
					// These codes get no message of their own. Like every break in this switch,
					// they lead to the generic ReadWriteFailedException with the hex code.
					break;

				case HRESULT.RMCLINK_E_CANCELLED:
					throw new CancelledException("The read or write request was cancelled.");

				case HRESULT.RMCLINK_E_TIMEOUT:
					throw new ReadWriteFailedException("The read or write request failed because of a timeout waiting for a response. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_BADTYPE:
				case HRESULT.RMCLINK_E_BADLEN:
					break;
				
				case HRESULT.RMCLINK_E_SOCK_GRACEFUL_CLOSE:
					throw new ReadWriteFailedException("The read or write request failed because the remote device has closed the connection. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_SOCK_ERROR_RD:
				case HRESULT.RMCLINK_E_SOCK_INV_RD_LEN:
					throw new ReadWriteFailedException("The read or write request failed because a socket read error occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_SOCK_ERROR_WR:
				case HRESULT.RMCLINK_E_SOCK_INV_WR_LEN:
					throw new ReadWriteFailedException("The read or write request failed because a socket write error occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_PORT_ACCESS_DENIED:
				case HRESULT.RMCLINK_E_PORT_NOT_FOUND:
					break;

				case HRESULT.RMCLINK_E_CE_IOE:
					throw new ReadWriteFailedException("The read or write request failed because a serial IOE error occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_CE_FRAME:
					throw new ReadWriteFailedException("The read or write request failed because a serial framing error occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_CE_BREAK:
					throw new ReadWriteFailedException("The read or write request failed because a serial break error occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_CE_OVERRUN:
					throw new ReadWriteFailedException("The read or write request failed because a serial overflow occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_CE_RXOVER:
					throw new ReadWriteFailedException("The read or write request failed because a serial receiver overflow occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_CE_RXPARITY:
					throw new ReadWriteFailedException("The read or write request failed because a serial parity error occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_CE_TXFULL:
					throw new ReadWriteFailedException("The read or write request failed because a serial transmitter overflow occurred. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_CONN_BROKEN:
					throw new ReadWriteFailedException("The connection was broken during the read or write. Verify wiring and power to the remote device.");

				case HRESULT.RMCLINK_E_PARTIAL_WRITE:
					throw new ReadWriteFailedException("The read or write request failed because an attempt to send the request to the remote device could not be completed.");

				case HRESULT.RMCLINK_E_READONLY:
					throw new System.ArgumentException("One or more of the registers being written to are read only.", "element");

				case HRESULT.RMCLINK_E_PRIVATE_RANGE:
					throw new System.ArgumentOutOfRangeException("element", "The element accessed is in a private range and cannot be read from or written to.");

				case HRESULT.RMCLINK_E_BAD_ADDRESS:
					throw new ReadWriteFailedException("The read or write request failed because one or more registers in the specified address range do not exist on the remote device.");

				case HRESULT.RMCLINK_E_SOCK_HOSTNAME_INV:
				case HRESULT.RMCLINK_E_WRONG_CONTROLLER:
					break;	// unlikely during WR

				// State and hardware problems map to InvalidOperationException, while build,
				// transfer and flash failures map to ReadWriteFailedException.
				case HRESULT.RMCLINK_E_NOT_SUPPORTED:
					throw new System.InvalidOperationException("Operation not supported on this controller.");

				case HRESULT.RMCLINK_E_BLDIMG_TIMEOUT:
					throw new ReadWriteFailedException("Timeout waiting for image to be built.");

				case HRESULT.RMCLINK_E_BLDIMG_ERROR:
					throw new ReadWriteFailedException("Controller unable to build image.");

				case HRESULT.RMCLINK_E_BLDIMG_STATE:
					throw new ReadWriteFailedException("Unexpected state encountered while building image.");

				case HRESULT.RMCLINK_E_UL_FAILED:
					throw new ReadWriteFailedException("Unable to upload completed image.");

				case HRESULT.RMCLINK_E_DL_CANT_RESET:
					throw new ReadWriteFailedException("Unable to reset Image Area for download.");

				case HRESULT.RMCLINK_E_DL_FAILED:
					throw new ReadWriteFailedException("Unable to download controller image.");

				case HRESULT.RMCLINK_E_BAD_IMAGE:
					// This uses the same type and message as the local size check in
					// WriteImageFromFile, so a malformed image is reported one way whether the
					// file or the controller rejects it.
					throw new System.InvalidOperationException("Image format is invalid.");

				case HRESULT.RMCLINK_E_APPLY_TIMEOUT:
					throw new ReadWriteFailedException("Timeout applying downloaded image.");

				case HRESULT.RMCLINK_E_APPLY_STATE:
					throw new ReadWriteFailedException("Unexpected state encountered while applying image.");

				case HRESULT.RMCLINK_E_APPLY_RSTREQ:
					throw new System.InvalidOperationException("Image not applied because restart required.");

				case HRESULT.RMCLINK_E_APPLY_FLASH:
					throw new ReadWriteFailedException("Error writing to flash memory while applying image.");

				case HRESULT.RMCLINK_E_APPLY_NOTINRUN:
					throw new System.InvalidOperationException("Image cannot be applied without restart while in RUN mode.");

				case HRESULT.RMCLINK_E_APPLY_WRONGHW:
					throw new System.InvalidOperationException("Image not applied because of hardware mismatch.");

				// USB RW Errors
				case HRESULT.RMCLINK_E_USB_NO_DRIVERS:
				case HRESULT.RMCLINK_E_USB_DEV_NOT_FOUND:
				case HRESULT.RMCLINK_E_USB_SETTIMEOUT:
				case HRESULT.RMCLINK_E_USB_TXRXCLEAR:
					throw new ReadWriteFailedException("Internal USB driver error.");
				
				case HRESULT.RMCLINK_E_USB_OP_ABORT:
					break;

				case HRESULT.RMCLINK_E_USB_DISCONNECT:
					throw new ReadWriteFailedException("Unsuccessful transfer of data between the PC and the controller. Ensure that the physical connection between the PC and controller is still intact.");

				case HRESULT.RMCLINK_E_USB_UNK_FAILURE:
					throw new ReadWriteFailedException("The controller appears to have been disconnected from the USB port. Ensure that the physical connection between the PC and controller is still intact.");

				case HRESULT.RMCLINK_E_USB_IN_USE:
				case HRESULT.RMCLINK_E_USB_NO_SETUPAPI:
					break;	//unlikely during RW
			}
			// Every path throws. Callers rely on this to skip their success-only code.
			throw new ReadWriteFailedException(string.Format("The read or write request failed due to an unexpected error ({0}).", hr));
		} // end HandleRWFailure


		/// <summary>
		/// Dispose internal resources.
		/// </summary>
		/// <param name="disposing">True when called from Dispose(), false when called from the finalizer.</param>
		private void Dispose(bool disposing) {
			// A repeated call does nothing, so Dispose may run more than once.
			if (!this.disposed) {
				if (rmcCOM != null) {
					if (Marshal.IsComObject(rmcCOM))
						Marshal.ReleaseComObject(rmcCOM);
					// The field is cleared so nothing can use the released reference afterwards.
					rmcCOM = null;
				}
			}

			// This is set even when rmcCOM was never assigned, so every public member afterwards
			// throws ObjectDisposedException.
			disposed = true;
		}

		/// <summary>
		/// Returns true if hr indicates an error occurred.
		/// </summary>
		private static bool FAILED(HRESULT hr) {
			// Bit 31 is the HRESULT severity bit. 0x800A03F3 fails, while 0, 1 and any other value
			// with the bit clear count as success.
			return (hr & 0x80000000) != 0;
		}

		/// <summary>
		/// Useful for checking HRESULT values.
		/// </summary>
		private static bool SUCCEEDED(HRESULT hr) {
			// This is the exact complement of FAILED.
			return (hr & 0x80000000) == 0;
		}

		/// <summary>
		/// Utility method to check Read/Write parameters for common errors
		/// </summary>
		/// <param name="file">Controller file number relative to the address map.</param>
		/// <param name="element">Element within the controller file, relative to the address map.</param>
		/// <param name="arrayLength">Length of the array that will be used in the R/W.</param>
		/// <param name="offset">Offset from which to read/write from/to in the array.</param>
		/// <param name="count">Number of elements to read/write.</param>
		/// <exception cref="System.ArgumentOutOfRangeException">Argument is out of valid range.</exception>
		private void ValidateRWParams(int file, int element, int arrayLength, int offset, int count) {
			if (file < 0 || file > 65535)
				throw new ArgumentOutOfRangeException("file", "File numbers must be between 0 and 65,535. Refer to the address map to verify the address.");

			if (element < 0 || element > 65535)
				throw new ArgumentOutOfRangeException("element", "Element numbers must be between 0 and 65,535. Refer to the address map to verify the address.");

			// Zero-length requests are refused, so the link is never asked for an empty block.
			if (count < 1)
				throw new ArgumentOutOfRangeException("count", "The 'count' parameter must be greater than zero (0).");

			if (offset < 0)
				throw new ArgumentOutOfRangeException("offset", "The 'offset' parameter must be greater than or equal to zero (0).");

			// Because offset is at least 0 here, this also rejects an empty array.
			if (offset >= arrayLength)
				throw new ArgumentOutOfRangeException("offset", "The 'offset' parameter must reference a valid index in the 'data' parameter.");

			// The second test catches int overflow: offset 5 with count int.MaxValue wraps to a
			// negative sum that the first test would let through.
			if (count + offset > arrayLength || count + offset < offset)
				throw new ArgumentOutOfRangeException("count", "The sum of the 'count' and 'offset' parameter runs off the end of the 'data' array.");

			if (count > 65536)
				throw new ArgumentOutOfRangeException("count", "The 'count' parameter cannot exceed 65,536.");

			// The block must end at element 65535. Element 65530 with count 6 is allowed, while
			// count 7 reaches 65537 and is rejected.
			if (element + count > 65536)
				throw new ArgumentException("Data beyond element 65,535 is not allowed. Verify your 'element' and 'count' parameters.", "data");
		} // end ValidateRWParams
	} // end class RMCLink
} // end namespace RMCLinkNET
