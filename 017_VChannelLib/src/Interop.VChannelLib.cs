/*
 * Declares the COM interop surface of a virtual-channel component. It defines a dispatch event
 * interface with one data callback, a dual interface with open, write and read calls, a sink class
 * that forwards callbacks to a managed delegate, and a coclass whose extern members the runtime
 * sends to the COM object. Data goes out through WriteData and comes back either through ReadData,
 * which takes a timeout, or through the OnReceivedData event.
 */
namespace VChannelLib
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;

    /// <summary>
    /// Handler type for the received-data event, kept out of COM view by ComVisible(false); the
    /// text arrives marshaled from a BSTR.
    /// </summary>
    [ComVisible(false)]
    public delegate void __VChannelData_OnReceivedDataEventHandler([MarshalAs(UnmanagedType.BStr), In] string sDataReceived);

    /// <summary>
    /// Dispatch-only source interface: the COM object invokes OnReceivedData through IDispatch
    /// using DispId 1.
    /// </summary>
    [ComImport, Guid("11E91CA2-2700-47F5-90BA-E82A0ABA2DA1"), TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FHidden), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface __VChannelData
    {
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), PreserveSig, DispId(0x00000001)]
        void OnReceivedData([MarshalAs(UnmanagedType.BStr), In] string sDataReceived);
    }

    [ComImport, Guid("B834F732-5C5B-442C-B148-C28E207EA690"), TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FHidden)]
    public interface _VChannelData
    {
        /// <summary>
        /// These DispIds equal the ones on VChannelDataClass, so both declarations reach the same
        /// dispatch members.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030003)]
        bool OpenVChannel([MarshalAs(UnmanagedType.BStr), In] string sNameVChannel, [In] bool lWithProtocolOption, [In] bool lAutoReadData);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030004)]
        bool WriteData([MarshalAs(UnmanagedType.BStr), In] string sDataIn);
        /// <summary>
        /// ReadData takes a timeout plus a fallback string sDefault, which is "" when the caller
        /// omits it.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030005)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string ReadData([In] int nTimeOut, [MarshalAs(UnmanagedType.BStr), In] string sDefault = "");
    }

    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class __VChannelData_SinkHelper : __VChannelData
    {
        public int m_dwCookie;
        public __VChannelData_OnReceivedDataEventHandler m_OnReceivedDataDelegate;

        /// <summary>
        /// The constructor is internal, so only code in this assembly can create sinks; it starts
        /// them with a zero cookie and no delegate.
        /// </summary>
        internal __VChannelData_SinkHelper()
        {
            m_dwCookie = 0;
            m_OnReceivedDataDelegate = null;
        }

        /// <summary>
        /// Passes each callback to the stored delegate; when none is attached, the data is dropped
        /// without error.
        /// </summary>
        public void OnReceivedData(string a)
        {
            if (m_OnReceivedDataDelegate == null)
            {
                return;
            }
            else
            {
                this.m_OnReceivedDataDelegate(a);
                return;
            }
        }
    }

    /// <summary>
    /// ComSourceInterfaces takes a null-separated list of names, here the single event interface
    /// __VChannelData.
    /// </summary>
    [ComImport, ComSourceInterfaces("VChannelLib.__VChannelData\x0\x0"), TypeLibType(TypeLibTypeFlags.FCanCreate), ClassInterface(ClassInterfaceType.None), Guid("4907493C-4C13-48C9-B4BC-3A80CB71AD7B")]
    public class VChannelDataClass : _VChannelData, VChannelData, __VChannelData_Event
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030003)]
        public virtual extern bool OpenVChannel([MarshalAs(UnmanagedType.BStr), In] string sNameVChannel, [In] bool lWithProtocolOption, [In] bool lAutoReadData);
        [DispId(0x60030004), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern bool WriteData([MarshalAs(UnmanagedType.BStr), In] string sDataIn);
        [DispId(0x60030005), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ReadData([In] int nTimeOut, [MarshalAs(UnmanagedType.BStr), In] string sDefault = "");
        /// <summary>
        /// The event has no managed body; the runtime handles adding and removing its handlers.
        /// </summary>
        public virtual extern event __VChannelData_OnReceivedDataEventHandler OnReceivedData;
    }
}
