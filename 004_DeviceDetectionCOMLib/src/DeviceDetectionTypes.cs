// The interop types that tlbimp makes beside the ones in DeviceDetectionCOMLib.cs: the coclass interface, the
// events interface, the device collection and the events of DeviceDetectionClass.
namespace DeviceDetectionCOMLib
{
    using System.Collections;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;

    // Type DeviceDetectionCOMLib.DeviceDetection (coclass interface: `New DeviceDetection` creates DeviceDetectionClass)
    [ComImport, Guid("C8556736-0EE8-413F-AF82-85213A034969"), CoClass(typeof(DeviceDetectionClass))]
    public interface DeviceDetection : IDeviceDetection, _IDeviceDetectionEvents_Event
    {
    }

    // Type DeviceDetectionCOMLib._IDeviceDetectionEvents_Event
    [ComVisible(false), TypeLibType((short) 0x10), ComEventInterface(typeof(_IDeviceDetectionEvents), typeof(_IDeviceDetectionEvents_EventProvider))]
    public interface _IDeviceDetectionEvents_Event
    {
        event _IDeviceDetectionEvents_onerrorEventHandler onerror;
        event _IDeviceDetectionEvents_oncompleteEventHandler oncomplete;
        event _IDeviceDetectionEvents_onprogressEventHandler onprogress;
    }

    // Type DeviceDetectionCOMLib.DeviceCollection: the devices found (each late bound: ProductLineGroup, ProductNumber,
    // SerialNumber, ProductName), enumerated through _NewEnum. Its IID is not in the repository (it comes from the
    // server's type library); the one below is a placeholder.
    [ComImport, Guid("0B6E2D1F-6C3A-4E52-9F3D-2D7C8A1B5E40"), TypeLibType((short) 0x10c0), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface DeviceCollection : IEnumerable
    {
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef = typeof(EnumeratorToEnumVariantMarshaler))]
        new IEnumerator GetEnumerator();
    }

    public partial class DeviceDetectionClass
    {
        public virtual extern event _IDeviceDetectionEvents_onerrorEventHandler onerror;
        public virtual extern event _IDeviceDetectionEvents_oncompleteEventHandler oncomplete;
        public virtual extern event _IDeviceDetectionEvents_onprogressEventHandler onprogress;
    }
}
