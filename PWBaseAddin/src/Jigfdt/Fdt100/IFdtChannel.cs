/*
 * COM interop declaration for reading a channel's path, which comes back as a BSTR and is
 * marshaled into a managed string.
 */
using System;
using System.Runtime.InteropServices;

namespace Jigfdt.Fdt100
{
    [ComImport]
    [Guid("036D1488-387B-11D4-86E1-00E0987270B9")]
    public interface IFdtChannel
    {
        [DispId(1)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetChannelPath();
    }





}
