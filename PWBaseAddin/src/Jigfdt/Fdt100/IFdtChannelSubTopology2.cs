/*
 * COM interop declaration that passes a device list string to a channel and returns the COM side's
 * reply as a BSTR.
 */
using System;
using System.Runtime.InteropServices;
namespace Jigfdt.Fdt100
{
    [ComImport]
    [Guid("6359FBF1-D373-4202-90E8-E696C37739D4")]
    public interface IFdtChannelSubTopology2
    {
        [DispId(1)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string SetChildrenAdresses([In, MarshalAs(UnmanagedType.BStr)] string dtmDeviceList);
    }
}
