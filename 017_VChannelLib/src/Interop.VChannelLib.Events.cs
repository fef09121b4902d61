#pragma warning disable 1591, 0465

namespace VChannelLib
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Coclass interface of VChannelDataClass: methods of _VChannelData, events of __VChannelData.
    /// </summary>
    [ComImport, Guid("B834F732-5C5B-442C-B148-C28E207EA690"), CoClass(typeof(VChannelDataClass))]
    public interface VChannelData : _VChannelData, __VChannelData_Event
    {
    }

    /// <summary>
    /// .NET event side of the __VChannelData source interface, served by __VChannelData_EventProvider.
    /// </summary>
    [ComEventInterface(typeof(__VChannelData), typeof(__VChannelData_EventProvider)), ComVisible(false), TypeLibType(TypeLibTypeFlags.FHidden)]
    public interface __VChannelData_Event
    {
        event __VChannelData_OnReceivedDataEventHandler OnReceivedData;
    }

    internal sealed partial class __VChannelData_EventProvider
    {
        /// <summary>
        /// Unadvises every sink still attached and releases the connection point (called by Dispose).
        /// </summary>
        public void Finalize()
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint != null)
                {
                    foreach (__VChannelData_SinkHelper tmpSinkHelper in m_aEventSinkHelpers)
                    {
                        m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                    }
                    m_aEventSinkHelpers.Clear();
                    Marshal.ReleaseComObject(m_ConnectionPoint);
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
    }
}
