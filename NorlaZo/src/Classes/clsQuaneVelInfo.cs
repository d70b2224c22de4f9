/*
 * Detects two QuaneVel installs once, in the static constructor that runs on first use of the
 * class, by reading SETUPVERSION and SETUPPATH under their HKEY_LOCAL_MACHINE keys. A version
 * counts as installed when SETUPVERSION is non-empty. A non-empty SETUPPATH whose composed
 * executable is not on disk clears both the path and the flag. The properties return these cached
 * results, so later changes go unseen until the process restarts.
 */
using Microsoft.Win32;
using NorlaZo.Classes.General;
using System;
using System.IO;


namespace NorlaZo.Classes;

public static class clsQuaneVelInfo
{
    private const string RegPW4 = "SOFTWARE\\QUANEVEL\\QuaneVel 4.0";
    private const string RegPW5 = "SOFTWARE\\QUANEVEL\\QuaneVel 5.0";

    // PW4
    //
    private static bool m_PW4Installed = false;
    private static string m_PW4Executable = "";


    // PW5
    //
    private static bool m_PW5Installed = false;
    private static string m_PW5Executable = "";


    static clsQuaneVelInfo()
    {
        m_PW4Installed = clsRegistry.GetValue(Registry.LocalMachine, RegPW4, "", "SETUPVERSION", "") != "";
        m_PW4Executable = clsRegistry.GetValue(Registry.LocalMachine, RegPW4, "", "SETUPPATH", "");

        if (m_PW4Executable != "")
        {
            // Setup path P becomes P\APP\QuaneVel.exe, while the 5.0 branch uses
            // P\QuaneVelFrame.exe.
            m_PW4Executable = System.IO.Path.Combine(m_PW4Executable, "APP", "QuaneVel.exe");

            if (!System.IO.File.Exists(m_PW4Executable))
            {
                m_PW4Executable = "";
                m_PW4Installed = false;
            }
        }

        m_PW5Installed = clsRegistry.GetValue(Registry.LocalMachine, RegPW5, "", "SETUPVERSION", "") != "";
        m_PW5Executable = clsRegistry.GetValue(Registry.LocalMachine, RegPW5, "", "SETUPPATH", "");

        if (m_PW5Executable != "")
        {
            m_PW5Executable = System.IO.Path.Combine(m_PW5Executable, "QuaneVelFrame.exe");

            if (!System.IO.File.Exists(m_PW5Executable))
            {
                m_PW5Executable = "";
                m_PW5Installed = false;
            }
        }
    }

    public static bool PW4Installed
    { get { return m_PW4Installed; } }

    public static bool PW5Installed
    { get { return m_PW5Installed; } }

    public static string PW4Executable
    { get { return m_PW4Executable; } }

    public static string PW5Executable
    { get { return m_PW5Executable; } }
}
