/*
 * Bridges the COM connection-point events onerror, oncomplete and onprogress to .NET delegates.
 * Each add_ method finds the connection point on the wrapped container if needed, creates a sink
 * helper, advises it with COM and keeps it in one shared list. Each remove_ method finds the first
 * sink holding an equal delegate, unadvises it by its cookie and drops it. When the last sink
 * goes, the connection point is released and the list is cleared, so the next add starts again
 * through Init. All add and remove calls are serialized by a lock on the provider instance.
 */
namespace DeviceDetectionCOMLib {
    using System;
    using System.Runtime.InteropServices;
    using System.Threading;
    using System.Collections;

    internal sealed partial class _IDeviceDetectionEvents_EventProvider : _IDeviceDetectionEvents_Event, System.IDisposable {
        /// <summary>
        /// Set once by the constructor and kept for the provider's lifetime; Init looks up the
        /// connection point through it whenever the point has been released.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Holds one entry per subscription across all three events, and each sink carries only the
        /// delegate it was created for. It is null before the first add and again after the last
        /// remove.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Null means no connection point is held, and the add methods test this to decide whether
        /// Init must run first.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        /// <summary>
        /// Runs under the caller's lock and needs m_ConnectionPointContainer set; it replaces the
        /// sink list with a new empty one.
        /// </summary>
        private void Init() {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint pCP;
            // Identifier of the event interface whose connection point is requested from the
            // container.
            System.Guid g = new System.Guid(new Byte[] {
                        194,
                        248,
                        53,
                        109,
                        50,
                        245,
                        136,
                        78,
                        163,
                        186,
                        127,
                        147,
                        8,
                        235,
                        46,
                        74});
            m_ConnectionPointContainer.FindConnectionPoint(ref g, out pCP);
            m_ConnectionPoint = pCP;
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        }
        
        /// <summary>
        /// The sink is advised with COM before the delegate is stored on it.
        /// </summary>
        public void add_onerror(DeviceDetectionCOMLib._IDeviceDetectionEvents_onerrorEventHandler value) {
            System.Threading.Monitor.Enter(this);
            try {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                // Each subscription gets its own sink and its own advise, so adding the same
                // handler twice gives two sinks and two callbacks per event.
                DeviceDetectionCOMLib._IDeviceDetectionEvents_SinkHelper eventSink = new DeviceDetectionCOMLib._IDeviceDetectionEvents_SinkHelper();
                int cookie = 0;
                // COM returns a cookie for this advise, and it is kept on the sink because
                // Unadvise needs it to detach exactly this sink.
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_onerrorDelegate = value;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        public void remove_onerror(DeviceDetectionCOMLib._IDeviceDetectionEvents_onerrorEventHandler value) {
            System.Threading.Monitor.Enter(this);
            try {
                // Null when nothing was ever added or after the last sink was removed; in that
                // case the call does nothing.
                if ((m_aEventSinkHelpers != null)) {
                    // The count is read before any removal, and the loop stops right after a
                    // removal, so the stale count is never used past that point.
                    int cnt = m_aEventSinkHelpers.Count;
                    int index = 0;
                    for (
                    ; (index < cnt); 
                    index = (index + 1)) {
                        DeviceDetectionCOMLib._IDeviceDetectionEvents_SinkHelper eventSink = ((DeviceDetectionCOMLib._IDeviceDetectionEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        // Only sinks created for onerror have this field set, so sinks of the
                        // other two events are skipped, and only the first equal match is removed.
                        if (((eventSink.m_onerrorDelegate != null) 
                                    && eventSink.m_onerrorDelegate.Equals(value))) {
                            // Breaking right after this removal keeps the loop from reading an
                            // index that has shifted.
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSink.m_dwCookie);
                            // A count of 1 means this was the only sink in the list, of any event
                            // kind. For example, with one onerror and one onprogress sink the
                            // count is 2, so removing onerror keeps the connection point for
                            // onprogress.
                            if ((cnt == 1)) {
                                // Releasing the point and nulling both fields returns the provider
                                // to its unsubscribed state, so the next add runs Init again.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Same steps as add_onerror, but the new sink carries only the oncomplete delegate.
        /// </summary>
        public void add_oncomplete(DeviceDetectionCOMLib._IDeviceDetectionEvents_oncompleteEventHandler value) {
            System.Threading.Monitor.Enter(this);
            try {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                DeviceDetectionCOMLib._IDeviceDetectionEvents_SinkHelper eventSink = new DeviceDetectionCOMLib._IDeviceDetectionEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_oncompleteDelegate = value;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Same steps as remove_onerror, matching on m_oncompleteDelegate; because the list is
        /// shared, the last-sink release happens whichever event empties it.
        /// </summary>
        public void remove_oncomplete(DeviceDetectionCOMLib._IDeviceDetectionEvents_oncompleteEventHandler value) {
            System.Threading.Monitor.Enter(this);
            try {
                if ((m_aEventSinkHelpers != null)) {
                    int cnt = m_aEventSinkHelpers.Count;
                    int index = 0;
                    for (
                    ; (index < cnt); 
                    index = (index + 1)) {
                        DeviceDetectionCOMLib._IDeviceDetectionEvents_SinkHelper eventSink = ((DeviceDetectionCOMLib._IDeviceDetectionEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        if (((eventSink.m_oncompleteDelegate != null) 
                                    && eventSink.m_oncompleteDelegate.Equals(value))) {
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSink.m_dwCookie);
                            if ((cnt == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Same steps as add_onerror, but the new sink carries only the onprogress delegate.
        /// </summary>
        public void add_onprogress(DeviceDetectionCOMLib._IDeviceDetectionEvents_onprogressEventHandler value) {
            System.Threading.Monitor.Enter(this);
            try {
                if ((m_ConnectionPoint == null)) {
                    Init();
                }
                DeviceDetectionCOMLib._IDeviceDetectionEvents_SinkHelper eventSink = new DeviceDetectionCOMLib._IDeviceDetectionEvents_SinkHelper();
                int cookie = 0;
                m_ConnectionPoint.Advise(eventSink, out cookie);
                eventSink.m_dwCookie = cookie;
                eventSink.m_onprogressDelegate = value;
                m_aEventSinkHelpers.Add(eventSink);
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Same steps as remove_onerror, matching on m_onprogressDelegate.
        /// </summary>
        public void remove_onprogress(DeviceDetectionCOMLib._IDeviceDetectionEvents_onprogressEventHandler value) {
            System.Threading.Monitor.Enter(this);
            try {
                if ((m_aEventSinkHelpers != null)) {
                    int cnt = m_aEventSinkHelpers.Count;
                    int index = 0;
                    for (
                    ; (index < cnt); 
                    index = (index + 1)) {
                        DeviceDetectionCOMLib._IDeviceDetectionEvents_SinkHelper eventSink = ((DeviceDetectionCOMLib._IDeviceDetectionEvents_SinkHelper)(m_aEventSinkHelpers[index]));
                        if (((eventSink.m_onprogressDelegate != null) 
                                    && eventSink.m_onprogressDelegate.Equals(value))) {
                            m_aEventSinkHelpers.RemoveAt(index);
                            m_ConnectionPoint.Unadvise(eventSink.m_dwCookie);
                            if ((cnt == 1)) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// The cast happens here, so an object that is not a connection point container fails at
        /// construction; no connection point is looked up until the first add.
        /// </summary>
        public _IDeviceDetectionEvents_EventProvider(object pCPC) {
            m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(pCPC));
        }
        
        /// <summary>
        /// Calls the class's Finalize and then stops the garbage collector from calling the
        /// finalizer for this object again.
        /// </summary>
        public void Dispose() {
            this.Finalize();
            System.GC.SuppressFinalize(this);
        }
    }
}
