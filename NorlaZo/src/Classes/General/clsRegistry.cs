/*
 * Wraps Microsoft.Win32 registry access in static helpers that take a root key, a main path and an
 * optional subpath. The subpath is joined with a backslash only when it is non-empty, so "A" and
 * "B" become "A\B". Most helpers swallow exceptions and report failure as null, the default value
 * or false. GetSubKeyNames and GetSubValueNames have no handler, so their exceptions reach the
 * caller.
 */
using System;

using Microsoft.Win32;

namespace NorlaZo.Classes.General;

public class clsRegistry
{
    /// <summary>
    /// Values for the action argument of WriteAllowed: only REG_WRITE_ALLOWED asks for a writable
    /// open, and any other value opens read-only.
    /// </summary>
    public const short REG_READ_ALLOWED = 0;
    public const short REG_WRITE_ALLOWED = 1;

    /// <summary>
    /// Returns the child key names, or null when the key is missing or opening throws.
    /// </summary>
    public static string[] EnumerateSections(RegistryKey hKey, string Section)
    {
        string[] values = null;

        try
        {
            RegistryKey k = hKey.OpenSubKey(Section, false);

            if (k != null)
            {
                values = k.GetSubKeyNames();
            }
        }
        catch
        {
        }

        return values;
    }

    public static object GetValue(RegistryKey hKey, string mainsection, string subsection, string Key, object defval)
    {
        bool fnd = false;

        return GetValue(hKey, mainsection, subsection, Key, defval, out fnd);
    }

    public static string GetValue(RegistryKey hKey, string mainsection, string subsection, string Key, string defval)
    {
        // The cast to object selects the object overload; without it this method would call
        // itself. A stored non-string value, such as a DWORD, comes back as null through the
        // as-cast.
        return GetValue(hKey, mainsection, subsection, Key, (object)defval) as string;
    }

    /// <summary>
    /// available is true only when the key opens and the named value exists. A missing key, a
    /// missing value or any exception returns defval. An empty Key reads the key's default value.
    /// </summary>
    public static object GetValue(RegistryKey hKey, string mainsection, string subsection, string Key, object defval, out bool available)
    {
        object value = defval;
        RegistryKey k = null;

        available = false;

        try
        {
            if (!String.IsNullOrEmpty(subsection)) mainsection += "\\" + subsection;

            k = hKey.OpenSubKey(mainsection);

            if (k != null)
            {
                value = k.GetValue(Key);
                if (value == null)
                {
                    value = defval;
                }
                else
                {
                    available = true;
                }
            }
        }
        catch
        {
        }
        return value;
    }

    public static bool SetValue(RegistryKey hKey, string mainsection, string subsection, string Key, object value)
    {
        bool success = false;
        RegistryKey k = null;

        try
        {
            if (!String.IsNullOrEmpty(subsection)) mainsection += "\\" + subsection;
            // Opens writable first and creates the key only if it is absent, so other values
            // already in the key are kept. Any exception yields false.
            k = hKey.OpenSubKey(mainsection, true);

            if (k == null)
            {
                k = hKey.CreateSubKey(mainsection);
            }

            k.SetValue(Key, value);
            success = true;
        }
        catch
        {
        }

        return success;
    }

    public static bool DeleteValue(RegistryKey hKey, string mainsection, string subsection, string Key)
    {
        bool success = false;

        try
        {
            RegistryKey k = null;

            if (!String.IsNullOrEmpty(subsection)) mainsection += "\\" + subsection;
            // A missing key gives false without throwing.
            k = hKey.OpenSubKey(mainsection, true);
            if (k != null)
            {
                k.DeleteValue(Key);
                success = true;
            }
        }
        catch (Exception e)
        {
        }
        return success;
    }

    public static bool DeleteKey(RegistryKey hKey, string mainsection, string subsection)
    {
        bool success = false;

        try
        {
            if (!String.IsNullOrEmpty(subsection)) mainsection += "\\" + subsection;
            // Removes the key together with all its children. A missing key or a refused delete
            // throws and is reported as false.
            hKey.DeleteSubKeyTree(mainsection);
            success = true;
        }
        catch (Exception e)
        {
        }
        return success;
    }

    public static string[] GetSubKeyNames(RegistryKey hKey, string key)
    {
        string[] names = null;

        RegistryKey k = hKey.OpenSubKey(key);
        if (k != null)
        {
            names = k.GetSubKeyNames();
        }

        return names;
    }

    public static string[] GetSubValueNames(RegistryKey hKey, string key)
    {
        string[] names = null;

        RegistryKey k = hKey.OpenSubKey(key);
        if (k != null)
        {
            names = k.GetValueNames();
        }

        return names;
    }





    public static bool WriteAllowed(RegistryKey hKey, string lpszSubKey, short action)
    {
        bool rBool = false;




        try
        {
            // The result tells only whether this open attempt threw. The opened key is not kept.
            hKey.OpenSubKey(lpszSubKey, (action == REG_WRITE_ALLOWED));

            rBool = true;
        }

        catch
        {
        }



        return rBool;
    }
}
