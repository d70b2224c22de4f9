/*
 * COM interop declaration for asking a channel to scan, tagged with a BSTR invoke identifier.
 */
using System;
using System.Runtime.InteropServices;
namespace Jigfdt.Fdt100
{
    [ComImport]
    [Guid("036D1484-387B-11D4-86E1-00E0987270B9")]
    public interface IFdtChannelSubTopology
    {
        [DispId(1)]
        bool ScanRequest([In, MarshalAs(UnmanagedType.BStr)] string invokeId);
    }
}
