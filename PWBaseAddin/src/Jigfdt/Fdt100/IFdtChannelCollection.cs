/*
 * COM interop declaration of an enumerable collection of FDT channels, with a count and an indexed
 * getter.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;

namespace Jigfdt.Fdt100
{
    [ComImport]
    [Guid("E4F31A10-45BF-11d4-BBB3-0060080993FF")]
    public interface IFdtChannelCollection : IEnumerable
    {
        /// <summary>
        /// The index is marshaled as a VARIANT, so its accepted types are set by the COM side.
        /// </summary>
        IFdtChannel this[[In, MarshalAs(UnmanagedType.Struct)] object pvarIndex] { [return: MarshalAs(UnmanagedType.Interface)][DispId(1)] get; }

        int Count
        {
            [DispId(2)]
            get;
        }
    }
}
