#pragma warning disable 1591

namespace VChannelLib
{
    using System.Runtime.InteropServices;
    using System;
    
    
    /// <summary>
    ///__VChannelData_EventProvider class
    ///Returns a class that converts events raised from IConnectionPoint to .NET events
    ///</summary>
    internal sealed partial class __VChannelData_EventProvider : __VChannelData_Event, System.IDisposable
    {
        
        /// <summary>
        ///IConnectionPointContainer
        ///</summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        
        /// <summary>
        ///ArrayList
        ///This arraylist will store SinkHelpers(Sink object, token pair)
        ///</summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        /// <summary>
        ///IConnectionPoint
        ///</summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        /// <summary>
        ///이벤트 연결 지점을 초기화합니다.(내부 함수)
        ///</summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint tmpConnectionPoint = null;
            // This identifies the event interface whose connection point is looked up.
            System.Guid tmpUUID = new System.Guid(
                new byte[] { 162, 28, 233, 17, 0, 39, 245, 71, 144, 186, 232, 42, 10, 186, 45, 161 });
            m_ConnectionPointContainer.FindConnectionPoint(ref tmpUUID, out tmpConnectionPoint);
            m_ConnectionPoint = (System.Runtime.InteropServices.ComTypes.IConnectionPoint)tmpConnectionPoint;
            // The list is created together with the connection point, so it exists exactly while
            // that connection is held.
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        }
        
        /// <summary>
        ///OnReceivedData 이벤트
        ///</summary>
        public event __VChannelData_OnReceivedDataEventHandler OnReceivedData
        {
            /// <summary>
            ///OnReceivedData 이벤트를 추가합니다.(내부 함수)
            ///Called by managed client when it wants to add a new event to listen
            ///</summary>
            add
            {
                // Add and remove lock the same object, so the connection point and the sink list
                // are created, changed and cleared together.
                System.Threading.Monitor.Enter(this);
                try
                {
                    // if it is the first time a event is added.
                    if ((m_ConnectionPoint == null))
                    {
                        // call Init.
                        Init();
                    }
                    // create a new sink object for storing specified delegate
                    __VChannelData_SinkHelper tmpSinkHelper = new __VChannelData_SinkHelper();
                    int nCookie = 0;
                    // subscribe it to ConnectionPoint
                    m_ConnectionPoint.Advise(tmpSinkHelper, out nCookie);
                    // Unadvise accepts only this cookie, so each sink keeps its own.
                    tmpSinkHelper.m_dwCookie = nCookie;
                    tmpSinkHelper.m_OnReceivedDataDelegate = value;
                    // add it to ArrayList for later use- to prevent GC collects it
                    m_aEventSinkHelpers.Add(tmpSinkHelper);
                }
                finally
                {
                    System.Threading.Monitor.Exit(this);
                }
            }
            
            /// <summary>
            ///Called by managed client when it wants to remove a event that it listens
            ///</summary>
            remove
            {
                System.Threading.Monitor.Enter(this);
                try
                {
                    // This is null before any handler is added and after the last one is removed.
                    // Removing in that state does nothing.
                    if ((m_aEventSinkHelpers != null))
                    {
                        int nItemIndex = m_aEventSinkHelpers.Count;
                        for (int i = 0; (i < nItemIndex); i = (i + 1))
                        {
                            // search the arraylist for a sink object contains the specified delegate
                            __VChannelData_SinkHelper tmpSinkHelper = ((__VChannelData_SinkHelper)(m_aEventSinkHelpers[i]));
                            // A delegate that was never added matches nothing and leaves the
                            // connection unchanged.
                            if (((tmpSinkHelper.m_OnReceivedDataDelegate != null) && tmpSinkHelper.m_OnReceivedDataDelegate.Equals(value)))
                            {
                                // remove it from ArrayList
                                m_aEventSinkHelpers.RemoveAt(i);
                                // unsubscribe it from the IConnectionPoint
                                m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                                // if it is the last delegate,
                                if ((nItemIndex == 1))
                                {
                                    // nItemIndex holds the count from before RemoveAt, so 1 means
                                    // the list is now empty. Clearing both fields makes the next
                                    // add call Init again.
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                    // clean the reference up.
                                    m_ConnectionPoint = null;
                                    m_aEventSinkHelpers = null;
                                }
                                // Only the first matching sink is removed, so a handler added
                                // twice must be removed twice. The loop bound is also stale once
                                // an item is removed.
                                break;
                            }
                        }
                    }
                }
                finally
                {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        public __VChannelData_EventProvider(object objSource)
        {
            // The cast throws InvalidCastException here if the source has no connection points.
            // Nothing is attached until the first handler is added.
            m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(objSource));
        }
        /// <summary>
        ///Implement IDisposable
        ///</summary>
        public void Dispose()
        {
            this.Finalize();
            System.GC.SuppressFinalize(this);
        }
    }
}
