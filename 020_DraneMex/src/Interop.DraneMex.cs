/*
 * Bridges a COM connection point to a .NET event. Adding a Status handler finds the connection
 * point on the container passed to the constructor, if it is not already held. It then advises a
 * new sink helper and stores that helper's cookie and delegate in a list. Removing a handler
 * unadvises the first sink helper whose delegate is equal to it. When that was the only sink, it
 * also releases the connection point and clears the list, so the next add starts over. Add and
 * remove both run under a monitor lock on the instance.
 */
#pragma warning disable 618
#pragma warning disable 114
#pragma warning disable 108
namespace DraneMex {
    using System;
    using System.Collections;
    using System.Runtime.InteropServices;
    using System.Diagnostics;

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.InteropServices.TypeLibTypeAttribute(((short)(16)))]
    internal sealed partial class __DataExchange_EventProvider : __DataExchange_Event, IDisposable {

        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;

        private System.Collections.ArrayList m_aEventSinkHelpers;

        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;

        private void Init() {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint tempConnectionPoint = null;
            // Interface identifier of the outgoing event interface whose connection point is
            // requested from the container.
            System.Guid tmpguid = new System.Guid(new byte[] { 0x57, 0xB1, 0xBB, 0xF7, 0x79, 0x54, 0xDB, 0x43, 0x8C, 0x85, 0xFB, 0x88, 0x63, 0x6E, 0x96, 0x13 });
            m_ConnectionPointContainer.FindConnectionPoint(ref tmpguid, out tempConnectionPoint);
            m_ConnectionPoint = tempConnectionPoint;
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        }

        public event __DataExchange_StatusEventHandler Status { add { __DataExchange_StatusEventHandler handler = value;
            System.Threading.Monitor.Enter(this);
            try {
                // Init runs on the first add, and again after the last handler has been removed,
                // because that removal sets the connection point back to null.
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                __DataExchange_SinkHelper sinkhelper = new __DataExchange_SinkHelper();
                int cookie = 0;
                // Advise returns the cookie that Unadvise later needs to break this particular
                // connection.
                m_ConnectionPoint.Advise(sinkhelper, out cookie);
                sinkhelper.m_dwCookie = cookie;
                sinkhelper.m_StatusDelegate = handler;
                m_aEventSinkHelpers.Add(sinkhelper);
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }

        remove { __DataExchange_StatusEventHandler handler = value;
            System.Threading.Monitor.Enter(this);
            try {
                if ((m_aEventSinkHelpers != null)) {
                    int cnt = m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < cnt); i = (i + 1)) {
                        __DataExchange_SinkHelper sinkhelper = ((__DataExchange_SinkHelper)(m_aEventSinkHelpers[i]));
                        // Matching uses delegate equality, so a handler added twice is removed one
                        // sink at a time, earliest first.
                        if (((sinkhelper.m_StatusDelegate != null) 
                                    && sinkhelper.m_StatusDelegate.Equals(handler))) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkhelper.m_dwCookie);
                            // cnt is the count before removal: with 2 sinks, removing one leaves 1
                            // and keeps the connection point alive; only when cnt was 1 is
                            // everything released.
                            if ((cnt > 1)) {
                                break;
                            }
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                            m_ConnectionPoint = null;
                            m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        } }

        /// <summary>
        /// The container is cast here, so a non-container object throws at construction, but the
        /// connection point lookup waits until the first add.
        /// </summary>
        public __DataExchange_EventProvider(object container) {
            this.m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(container));
        }

        public void Dispose() {
            // Invokes the instance's non-public Finalize through reflection, then suppresses
            // finalization so the garbage collector does not run it again.
            this.GetType().GetMethod("Finalize", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(this, null);
            System.GC.SuppressFinalize(this);
        }
    }
}
#pragma warning restore 618
