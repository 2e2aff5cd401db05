/*
 * Declares .NET bindings for a COM device-detection component. DeviceDetectionClass is an imported
 * COM class that exposes DetectAsync and DetectSync through IDeviceDetection. It names
 * _IDeviceDetectionEvents as its event source, which raises error, completion and progress
 * callbacks. _IDeviceDetectionEvents_SinkHelper implements that event interface and passes each
 * callback on to a matching delegate field. When that field is null, the callback does nothing.
 */
namespace DeviceDetectionCOMLib
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    // Type DeviceDetectionCOMLib._IDeviceDetectionEvents_SinkHelper
    [TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]
    public sealed class _IDeviceDetectionEvents_SinkHelper : _IDeviceDetectionEvents
    {
        // Fields
        public _IDeviceDetectionEvents_onerrorEventHandler m_onerrorDelegate;
        public _IDeviceDetectionEvents_oncompleteEventHandler m_oncompleteDelegate;
        public _IDeviceDetectionEvents_onprogressEventHandler m_onprogressDelegate;
        /// <summary>
        /// Set to zero by the constructor; none of the callback methods read or change it.
        /// </summary>
        public int m_dwCookie;
        
        // Methods
        public void onerror(int errorCode)
        {
            // A null delegate means no handler is attached for this event, so the callback returns
            // quietly instead of throwing a NullReferenceException.
            if (m_onerrorDelegate != null)
            {
                m_onerrorDelegate(errorCode);
            }
        }

        /// <summary>
        /// The collection arrives as a plain object, marshalled from a VARIANT
        /// (UnmanagedType.Struct), and is passed on unchanged, so a handler must cast it itself.
        /// </summary>
        public void oncomplete(object collection)
        {
            if (m_oncompleteDelegate != null)
            {
                m_oncompleteDelegate(collection);
            }
        }

        /// <summary>
        /// The percent is forwarded as received; no range check is made here.
        /// </summary>
        public void onprogress(int percent)
        {
            if (m_onprogressDelegate != null)
            {
                m_onprogressDelegate(percent);
            }
        }

        /// <summary>
        /// Only code in this assembly can create a sink. All three delegates start null, so every
        /// event is ignored until a delegate is assigned.
        /// </summary>
        internal _IDeviceDetectionEvents_SinkHelper()
        {
            m_dwCookie = 0;
            m_onerrorDelegate = null;
            m_oncompleteDelegate = null;
            m_onprogressDelegate = null;
        }
    }

    // Type DeviceDetectionCOMLib.DeviceDetectionClass
    [ComImport, TypeLibType((short) 2), ClassInterface(ClassInterfaceType.None), ComSourceInterfaces("DeviceDetectionCOMLib._IDeviceDetectionEvents\0\0"), Guid("C0ABBA07-B636-47B8-B9E1-BB96D7CD4831")]
    public partial class DeviceDetectionClass : IDeviceDetection, DeviceDetection, _IDeviceDetectionEvents_Event
    {
        // Methods
        [MethodImpl(MethodImplOptions.InternalCall), DispId(9)]
        public virtual extern void DetectAsync();
        /// <summary>
        /// The result is marshalled as a COM interface pointer. DispIds 9 and 10 are the same as in
        /// IDeviceDetection, so late-bound calls reach the same members.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall), DispId(10)]
        public virtual extern DeviceCollection DetectSync();
    }

    // Type DeviceDetectionCOMLib.IDeviceDetection
    [ComImport, TypeLibType((short) 0x10c0), Guid("C8556736-0EE8-413F-AF82-85213A034969")]
    public interface IDeviceDetection
    {
        // Methods
        [MethodImpl(MethodImplOptions.InternalCall), DispId(9)]
        void DetectAsync();
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall), DispId(10)]
        DeviceCollection DetectSync();
    }

    // Type DeviceDetectionCOMLib._IDeviceDetectionEvents
    [ComImport, TypeLibType((short) 0x1000), Guid("6D35F8C2-F532-4E88-A3BA-7F9308EB2E4A"), InterfaceType((short) 2)]
    public interface _IDeviceDetectionEvents
    {
        // Methods
        [MethodImpl(MethodImplOptions.InternalCall), DispId(1)]
        void onerror(int lErrorCode);
        /// <summary>
        /// DispIds 1 to 3 identify each event on this dispatch interface, and the sink helper's
        /// methods with the same names receive them.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(2)]
        void oncomplete([MarshalAs(UnmanagedType.Struct)] object pCollection);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(3)]
        void onprogress(int lPercent);
    }

    // Type DeviceDetectionCOMLib._IDeviceDetectionEvents_oncompleteEventHandler
    [ComVisible(false)]
    public delegate void _IDeviceDetectionEvents_oncompleteEventHandler([MarshalAs(UnmanagedType.Struct)] object pCollection);

    // Type DeviceDetectionCOMLib._IDeviceDetectionEvents_onerrorEventHandler
    [ComVisible(false)]
    public delegate void _IDeviceDetectionEvents_onerrorEventHandler(int lErrorCode);

    // Type DeviceDetectionCOMLib._IDeviceDetectionEvents_onprogressEventHandler
    [ComVisible(false)]
    public delegate void _IDeviceDetectionEvents_onprogressEventHandler(int lPercent);
}
