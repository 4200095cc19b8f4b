/*
 * Declares the COM dual interface for one controller link and the enums on both sides of it. Every
 * method returns its HRESULT as an int, so failures surface only through that value, and results
 * come back in out parameters. Register reads and writes name a file, a starting element and a
 * count, and array data crosses as a VARIANT held in object.
 */
using System;
using System.Runtime.InteropServices;

namespace RMCLinkCOM
{
    [ComImport]
    [Guid("22DEF1F9-FE5D-4BFA-AB85-93B13D3AD5F3")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    internal interface IRMCLink
    {
        [PreserveSig]
        [DispId(1)]
        int Connect();

        [PreserveSig]
        [DispId(2)]
        int Disconnect();

        /// <summary>
        /// Takes the internal PingType, not RMCLinkNET.PingType; the two share the values 0 and 1,
        /// so a cast between them keeps the meaning.
        /// </summary>
        [PreserveSig]
        [DispId(3)]
        int IsConnected([In] PingType Ping, out bool isConnected);

        /// <summary>
        /// The result arrives as a VARIANT boxed in object, so the caller must cast it to the array
        /// type it expects.
        /// </summary>
        [PreserveSig]
        [DispId(4)]
        int ReadLFile([In] int File, [In] int Element, [In] int Count, [MarshalAs(UnmanagedType.Struct)] out object data);

        [PreserveSig]
        [DispId(5)]
        int ReadLFile_Script([In] int File, [In] int Element, [In] int Count, [MarshalAs(UnmanagedType.Struct)] out object data);

        [PreserveSig]
        [DispId(6)]
        int ReadFFile([In] int File, [In] int Element, [In] int Count, [MarshalAs(UnmanagedType.Struct)] out object data);

        [PreserveSig]
        [DispId(7)]
        int ReadFFile_Script([In] int File, [In] int Element, [In] int Count, [MarshalAs(UnmanagedType.Struct)] out object data);

        [PreserveSig]
        [DispId(8)]
        int ReadBit([In] int File, [In] int Element, [In] int Bit, out bool value);

        [PreserveSig]
        [DispId(9)]
        int ReadBitField([In] int File, [In] int Element, [In] int FieldStart, [In] int FieldLen, out int value);

        /// <summary>
        /// Data is marshaled in as a VARIANT, so a managed array passed here is converted to a
        /// SAFEARRAY by the interop layer.
        /// </summary>
        [PreserveSig]
        [DispId(10)]
        int WriteLFile([In] int File, [In] int Element, [In] int Count, [In] [MarshalAs(UnmanagedType.Struct)] object Data);

        [PreserveSig]
        [DispId(11)]
        int WriteFFile([In] int File, [In] int Element, [In] int Count, [In] [MarshalAs(UnmanagedType.Struct)] object Data);

        [PreserveSig]
        [DispId(12)]
        int CancelRequest();

        /// <summary>
        /// FRegToLReg and LRegToFReg convert one register value between its float and int forms
        /// through the COM object rather than in managed code.
        /// </summary>
        [PreserveSig]
        [DispId(13)]
        int FRegToLReg([In] float regValue, out int retVal);

        [PreserveSig]
        [DispId(14)]
        int LRegToFReg([In] int regValue, out float retVal);

        [PreserveSig]
        [DispId(15)]
        int ReadImage([In] int flags, [MarshalAs(UnmanagedType.Struct)] out object data);

        [PreserveSig]
        [DispId(16)]
        int ReadImageToFile([In] int Flags, [In] string FileName);

        [PreserveSig]
        [DispId(17)]
        int WriteImage([In] int Flags, [In] [MarshalAs(UnmanagedType.Struct)] object Data);

        [PreserveSig]
        [DispId(18)]
        int WriteImageFromFile([In] int Flags, [In] string FileName);
    }

    /// <summary>
    /// The explicit 0 and 1 match the implicit values of the public RMCLinkNET.PingType, which
    /// lists DoNotPing and Ping in the same order.
    /// </summary>
    internal enum PingType
    {
        dtDoNotPing = 0,
        dtPing = 1
    }

    /// <summary>
    /// Coclass interface of a link, handed out by the server's Create*Link methods.
    /// </summary>
    internal interface RMCLink : IRMCLink
    {
    }
}

namespace RMCLinkNET
{
    #region public enum definitions

    public enum PingType
    {
        DoNotPing,
        Ping
    };
    /// <summary>
    /// Values are implicit, Unknown 0 through RMC150 3, so inserting or reordering members changes
    /// the integers they carry.
    /// </summary>
    public enum DeviceType
    {
        Unknown,
        RMC100,
        RMC70,
        RMC150
    }
    #endregion public enum definitions
}
