/*
 * COM interop declaration for asking a DTM object for its channel collection, which comes back as
 * an interface pointer.
 */
using System;
using System.Runtime.InteropServices;

namespace Jigfdt.Fdt100
{
    [ComImport]
    [Guid("036D1489-387B-11D4-86E1-00E0987270B9")]
    public interface IDtmChannel
    {
        [DispId(1)]
        [return: MarshalAs(UnmanagedType.Interface)]
        IFdtChannelCollection GetChannels();
    }


}
