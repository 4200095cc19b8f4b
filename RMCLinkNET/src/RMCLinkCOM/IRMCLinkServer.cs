/*
 * Declares the COM dual interface that creates link objects: each Create method takes a DeviceType
 * and an address string (host name, port name or device id) and hands back an RMCLink through an
 * out parameter.
 */
using System;
using System.Runtime.InteropServices;

namespace RMCLinkCOM
{
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("335F4782-E4E6-4A19-93C0-3A992F9C145E")]
    internal interface IRMCLinkServer
    {
        /// <summary>
        /// PreserveSig keeps the HRESULT as the int return instead of throwing, so callers must
        /// check it before using rmcLink.
        /// </summary>
        [PreserveSig]
        [DispId(1)]
        int CreateEthernetLink([In] DeviceType DevType, [In] string HostName, [MarshalAs(UnmanagedType.Interface)] out RMCLink rmcLink);

        [PreserveSig]
        [DispId(2)]
        int CreateSerialLink([In] DeviceType DevType, [In] string PortName, [MarshalAs(UnmanagedType.Interface)] out RMCLink rmcLink);

        [PreserveSig]
        [DispId(3)]
        int CreateUSBLink([In] DeviceType DevType, [In] string DeviceId, [MarshalAs(UnmanagedType.Interface)] out RMCLink rmcLink);
    }

    /// <summary>
    /// Coclass interface of the link server; RMCLinkServerClass implements it.
    /// </summary>
    internal interface RMCLinkServer : IRMCLinkServer
    {
    }
}
