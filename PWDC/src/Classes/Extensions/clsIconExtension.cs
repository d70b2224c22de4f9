/*
 * Converts a GDI+ Icon into a WPF ImageSource by way of a GDI bitmap handle, which has to be freed
 * by hand afterwards.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Drawing;
using System.Windows;

namespace PWDC.Classes.Extensions
{
    public static class clsIconExtension
    {
        [DllImport("gdi32.dll", EntryPoint = "DeleteObject", SetLastError = true)]
        [return: MarshalAs(UnmanagedType.Bool)]
        static extern bool DeleteObject(IntPtr hObject);

        public static ImageSource ToImageSource(this Icon icon)
        {
            Bitmap bitmap = icon.ToBitmap();
            // GetHbitmap creates an unmanaged GDI object that the garbage collector does not free.
            // DeleteObject releases it after the BitmapSource has been built.
            IntPtr hBitmap = bitmap.GetHbitmap();

            ImageSource wpfBitmap = Imaging.CreateBitmapSourceFromHBitmap(
                 hBitmap, IntPtr.Zero, Int32Rect.Empty,
                 BitmapSizeOptions.FromEmptyOptions());

            // If freeing fails, a Win32Exception is thrown from the last Win32 error, which the
            // import records through SetLastError, and no image is returned.
            if (!DeleteObject(hBitmap))
            {
                throw new Win32Exception();
            }

            return wpfBitmap;
        }
    }
}
