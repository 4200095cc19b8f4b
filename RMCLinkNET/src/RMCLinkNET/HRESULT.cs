using System;

namespace RMCLinkNET {
	// ERRORS // ============================ //

	/// <summary>
	/// Describes the cause of a failure.
	/// </summary>
	internal struct HRESULT {
		/// <summary>
		/// something is not implemented yet
		/// </summary>
		public const uint E_NOTIMPL         = 0x80004001;
		/// <summary>
		/// Interface does not exist
		/// </summary>
		public const uint E_NOINTERFACE     = 0x80004002;

		/// <summary>
		/// one of the arguments was NULL and that is unacceptable
		/// </summary>
		public const uint E_POINTER         = 0x80004003;

		/// <summary>
		/// The operation was cancelled
		/// </summary>
		public const uint E_ABORT           = 0x80004004;
	
		/// <summary>
		/// Unexpected failure
		/// </summary>
		public const uint E_FAIL            = 0x80004005;
	
		/// <summary>
		/// One or more arguments are invalid.
		/// </summary>
		public const uint E_INVALIDARG      = 0x80070057;
 

		/// <summary>
		/// An access denied error code occurred.
		/// </summary>
		public const uint E_ACCESSDENIED	= 0x80070005;


		/// <summary>
		/// Invalid handle.
		/// </summary>
		public const uint E_HANDLE			= 0x80070006;


		/// <summary>
		/// Not enough storage is available to complete this operation.
		/// </summary>
		public const uint E_OUTOFMEMORY		= 0x8007000E;

		/// <summary>
		/// RMCLink error first.
		/// </summary>
		public const uint RMCLINK_E_FIRST			= 0x800A03E8;

		/// <summary>
		/// link was already locked
		/// </summary>
		public const uint RMCLINK_E_ALREADYLOCKED	= 0x800A03E9;

		/// <summary>
		/// link was busy disconnecting
		/// </summary>
		public const uint RMCLINK_E_DISCONNECTING	= 0x800A03EA;

		/// <summary>
		/// device returned a bad message type error
		/// </summary>
		public const uint RMCLINK_E_BADTYPE			= 0x800A03EB;

		/// <summary>
		/// device returned a bad length error
		/// </summary>
		public const uint RMCLINK_E_BADLEN			= 0x800A03EC;

		/// <summary>
		/// operation invalid because link is disconnected
		/// </summary>
		public const uint RMCLINK_E_DISCONNECTED	= 0x800A03ED;

		/// <summary>
		/// connect already called
		/// </summary>
		public const uint RMCLINK_E_ALREADY_CONN	= 0x800A03EE;

		/// <summary>
		/// link was already disconnected
		/// </summary>
		public const uint RMCLINK_E_ALREADY_DISC		= 0x800A03EF;

		/// <summary>
		/// socket internal error
		/// </summary>
		public const uint RMCLINK_E_SOCK_INTERNAL		= 0x800A03F0;

		/// <summary>
		/// socket was unable to connect
		/// </summary>
		public const uint RMCLINK_E_SOCK_CONN_FAIL		= 0x800A03F1;

		/// <summary>
		/// operation cancelled
		/// </summary>
		public const uint RMCLINK_E_CANCELLED	= 0x800A03F2;

		/// <summary>
		/// operation timed out
		/// </summary>
		public const uint RMCLINK_E_TIMEOUT		= 0x800A03F3;

		/// <summary>
		/// hostname returned was not an IP address
		/// </summary>
		public const uint RMCLINK_E_SOCK_HOSTNAME_NOTIP	= 0x800A03F4;

		/// <summary>
		/// hostname not found
		/// </summary>
		public const uint RMCLINK_E_SOCK_HOSTNAME_FAIL	= 0x800A03F5;

		/// <summary>
		/// socket closed gracefully
		/// </summary>
		public const uint RMCLINK_E_SOCK_GRACEFUL_CLOSE = 0x800A03F6;

		/// <summary>
		/// error on socket read
		/// </summary>
		public const uint RMCLINK_E_SOCK_ERROR_RD		= 0x800A03F7;

		/// <summary>
		/// error socket receive, invalid length
		/// </summary>
		public const uint RMCLINK_E_SOCK_INV_RD_LEN	= 0x800A03F8;

		/// <summary>
		/// error on socket write
		/// </summary>
		public const uint RMCLINK_E_SOCK_ERROR_WR		= 0x800A03F9;

		/// <summary>
		/// error socket write, invalid length
		/// </summary>
		public const uint RMCLINK_E_SOCK_INV_WR_LEN	= 0x800A03FA;

		/// <summary>
		/// port access denied
		/// </summary>
		public const uint RMCLINK_E_PORT_ACCESS_DENIED = 0x800A03FB;

		/// <summary>
		/// port not found
		/// </summary>
		public const uint RMCLINK_E_PORT_NOT_FOUND		= 0x800A03FC;

		/// <summary>
		/// comm error: IOE
		/// </summary>
		public const uint RMCLINK_E_CE_IOE				= 0x800A03FD;

		/// <summary>
		/// comm error: frame
		/// </summary>
		public const uint RMCLINK_E_CE_FRAME			= 0x800A03FE;

		/// <summary>
		/// comm error: break
		/// </summary>
		public const uint RMCLINK_E_CE_BREAK			= 0x800A03FF;

		/// <summary>
		/// comm error: overrun
		/// </summary>
		public const uint RMCLINK_E_CE_OVERRUN			= 0x800A0400;

		/// <summary>
		/// comm error: rx overrun
		/// </summary>
		public const uint RMCLINK_E_CE_RXOVER			= 0x800A0401;

		/// <summary>
		/// comm error: parity
		/// </summary>
		public const uint RMCLINK_E_CE_RXPARITY		= 0x800A0402;

		/// <summary>
		/// comm error: TX full
		/// </summary>
		public const uint RMCLINK_E_CE_TXFULL			= 0x800A0403;

		/// <summary>
		/// comm error: connection broken
		/// </summary>
		public const uint RMCLINK_E_CONN_BROKEN		= 0x800A0404;
		
		/// <summary>
		/// readfile or writefile did not transmit in its entirety
		/// </summary>
		public const uint RMCLINK_E_PARTIAL_WRITE		= 0x800A0405;

		/// <summary>
		/// writing to readonly area
		/// </summary>
		public const uint RMCLINK_E_READONLY		= 0x800A0406;

		/// <summary>
		/// reg not found, in private range
		/// </summary>
		public const uint RMCLINK_E_PRIVATE_RANGE	= 0x800A0407;

		/// <summary>
		/// reg not found, in invalid or non-mapped address
		/// </summary>
		public const uint RMCLINK_E_BAD_ADDRESS	= 0x800A0408;

		/// <summary>
		/// socket host name is invalid
		/// </summary>
		public const uint RMCLINK_E_SOCK_HOSTNAME_INV	= 0x800A0409;

		/// <summary>
		/// wrong controller type
		/// </summary>
		public const uint RMCLINK_E_WRONG_CONTROLLER	= 0x800A040A;

		/// <summary>
		/// unsupported feature
		/// </summary>
		public const uint RMCLINK_E_NOT_SUPPORTED		= 0x800A040B;

		/// <summary>
		/// build image timed out waiting for controller
		/// </summary>
		public const uint RMCLINK_E_BLDIMG_TIMEOUT	= 0x800A040C;

		/// <summary>
		/// generic build image error returned from controller
		/// </summary>
		public const uint RMCLINK_E_BLDIMG_ERROR		= 0x800A040D;

		/// <summary>
		/// other error for build image, check state
		/// </summary>
		public const uint RMCLINK_E_BLDIMG_STATE		= 0x800A040E;

		/// <summary>
		/// failed to upload image
		/// </summary>
		public const uint RMCLINK_E_UL_FAILED		= 0x800A040F;

		/// <summary>
		/// Failed to clear reset bit before download
		/// </summary>
		public const uint RMCLINK_E_DL_CANT_RESET		= 0x800A0410;

		/// <summary>
		/// Failed to write image
		/// </summary>
		public const uint RMCLINK_E_DL_FAILED			= 0x800A0411;

		/// <summary>
		/// Bad image file
		/// </summary>
		public const uint RMCLINK_E_BAD_IMAGE			= 0x800A0412;

		/// <summary>
		/// Download time out
		/// </summary>
		public const uint RMCLINK_E_APPLY_TIMEOUT		= 0x800A0413;

		/// <summary>
		/// Other error in apply stage, check state
		/// </summary>
		public const uint RMCLINK_E_APPLY_STATE		= 0x800A0414;

		/// <summary>
		/// Controller image while in RUN mode
		/// </summary>
		public const uint RMCLINK_E_APPLY_RSTREQ		= 0x800A0415;

		/// <summary>
		/// Writing to flash failed
		/// </summary>
		public const uint RMCLINK_E_APPLY_FLASH		= 0x800A0416;

		/// <summary>
		/// Can't directly apply image while in run mode
		/// </summary>
		public const uint RMCLINK_E_APPLY_NOTINRUN	= 0x800A0417;

		/// <summary>
		/// Hardware / software mismatch prevented apply
		/// </summary>
		public const uint RMCLINK_E_APPLY_WRONGHW		= 0x800A0418;

		/// <summary>
		/// RMC USB drivers not present
		/// </summary>
		public const uint RMCLINK_E_USB_NO_DRIVERS	= 0x800A0419;

		/// <summary>
		/// RMC with serial number not found
		/// </summary>
		public const uint RMCLINK_E_USB_DEV_NOT_FOUND	= 0x800A041A;

		/// <summary>
		/// RMC: could not set USB timeout
		/// </summary>
		public const uint RMCLINK_E_USB_SETTIMEOUT	= 0x800A041B;

		/// <summary>
		/// RMC: could not TX or RX clear
		/// </summary>
		public const uint RMCLINK_E_USB_TXRXCLEAR		= 0x800A041C;

		/// <summary>
		/// RMC: Could not abort TX or RX
		/// </summary>
		public const uint RMCLINK_E_USB_OP_ABORT		= 0x800A041D;

		/// <summary>
		/// RMC: Device disconnected
		/// </summary>
		public const uint RMCLINK_E_USB_DISCONNECT	= 0x800A041E;

		/// <summary>
		/// RMC: General failure
		/// </summary>
		public const uint RMCLINK_E_USB_UNK_FAILURE	= 0x800A041F;

		/// <summary>
		/// RMC: Device in use
		/// </summary>
		public const uint RMCLINK_E_USB_IN_USE		= 0x800A0420;

		/// <summary>
		/// RMC: setupapi.dll is not installed
		/// </summary>
		public const uint RMCLINK_E_USB_NO_SETUPAPI	= 0x800A0421;

		/// <summary>
		/// RMCLink error last.
		/// </summary>
		public const uint RMCLINK_E_LAST			= 0x800A07CF;

		/// <summary>
		/// This is the only field, so a default HRESULT holds 0, which FAILED treats as success.
		/// The conversion operators below build a local without a constructor, and that compiles
		/// only while every field is set; adding a second field would break them.
		/// </summary>
		private uint value;
		
		/// <summary>
		/// Construct from another HRESULT
		/// </summary>
		/// <param name="hr">The HRESULT value from which to take the Value of the current struct.</param>
		public HRESULT(HRESULT hr) {
			// Copies the raw 32 bits. No range or failure check is made when an HRESULT is
			// constructed.
			this.value = hr.value;
		}

		/// <summary>
		/// Construct from an unsigned integer
		/// </summary>
		/// <param name="hr">The value of this HRESULT</param>
		public HRESULT(uint hr) {
			// Any 32-bit pattern is accepted, success codes included.
			this.value = hr;
		}

		/// <summary>
		/// Convert to unsigned int.
		/// <para>Use to convert a variable of type HRESULT to type uint</para>
		/// </summary>
		/// <param name="hr">The HRESULT to convert to</param>
		public static implicit operator uint(HRESULT hr) {
			// Callers rely on this conversion to compare an HRESULT with the uint constants above,
			// to switch on it with those constants as case labels, and to mask it in FAILED and
			// SUCCEEDED.
			return hr.value;
		} // implicit conversion to uint


		/// <summary>
		/// Convert an unsigned value to HRESULT
		/// </summary>
		/// <param name="hr">The unsigned value to convert</param>
		public static implicit operator HRESULT(uint hr) {
			// The local counts as definitely assigned once its single field is set.
			HRESULT hrv;
			hrv.value = hr;
			return hrv;
		} 

		/// <summary>
		/// Convert a signed value to HRESULT
		/// </summary>
		/// <param name="hr">The signed value (negative) to convert</param>
		public static implicit operator HRESULT(int hr) {
			HRESULT hrv;
			// The cast keeps the bit pattern, so a negative int becomes its failure code:
			// -2147467259 becomes 0x80004005 (E_FAIL). This holds in the default unchecked
			// context; a checked context would throw for negative input.
			hrv.value = (uint)hr;
			return hrv;
		} 
 
		
		/// <summary>
		/// Throws the exception that Marshal.ThrowExceptionForHR maps to this HRESULT.
		/// </summary>
		public void ThrowException() { 
			// The cast back to int restores the signed form that Marshal expects.
			// ThrowExceptionForHR does nothing for success values, so callers test FAILED first.
			// Codes it does not recognise, the RMCLink ones included, arrive as COMException with
			// this value as ErrorCode.
			System.Runtime.InteropServices.Marshal.ThrowExceptionForHR((int)value);
		}

		/// <summary>
		///  ToString() override. Converts to hex string.
		/// </summary>
		/// <returns>The hex string representation of this struct.</returns>
		public override string ToString() {
			// The result always has eight hex digits after the 0x: 5 formats as "0x00000005" and
			// the timeout code as "0x800A03F3". The generic messages in the link's failure
			// handlers embed this text.
			return string.Format("0x{0:X8}", this.value);
		}
	}
}
