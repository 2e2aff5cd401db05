// The half of the connection-point glue that tlbimp makes beside the add_/remove_ methods: the events of
// _IDeviceDetectionEvents_Event over them, and Finalize (called by Dispose), which unadvises every sink and releases
// the connection point.
namespace DeviceDetectionCOMLib
{
    using System;
    using System.Runtime.InteropServices;
    using System.Threading;

    internal sealed partial class _IDeviceDetectionEvents_EventProvider
    {
        event _IDeviceDetectionEvents_onerrorEventHandler _IDeviceDetectionEvents_Event.onerror
        {
            add { add_onerror(value); }
            remove { remove_onerror(value); }
        }

        event _IDeviceDetectionEvents_oncompleteEventHandler _IDeviceDetectionEvents_Event.oncomplete
        {
            add { add_oncomplete(value); }
            remove { remove_oncomplete(value); }
        }

        event _IDeviceDetectionEvents_onprogressEventHandler _IDeviceDetectionEvents_Event.onprogress
        {
            add { add_onprogress(value); }
            remove { remove_onprogress(value); }
        }

        public void Finalize()
        {
            Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint != null)
                {
                    foreach (_IDeviceDetectionEvents_SinkHelper eventSink in m_aEventSinkHelpers)
                    {
                        m_ConnectionPoint.Unadvise(eventSink.m_dwCookie);
                    }
                    Marshal.ReleaseComObject(m_ConnectionPoint);
                    m_ConnectionPoint = null;
                    m_aEventSinkHelpers = null;
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                Monitor.Exit(this);
            }
        }
    }
}
