/*
 * Exposes read-only locations the program works with: file-system paths for app settings,
 * templates, XML schemas and XSL templates; registry path strings for the current user and the
 * local machine; and three Microsoft.Win32 RegistryKey objects.
 */
using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Threading;
using Microsoft.Win32;
using PWID;
using PWID.Classes;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Exceptions;
using PWID.Interfaces;
using PWID.Intern.Enumerations;
using PWID.Intern.Interfaces;

namespace PWID.Interfaces
{
    public interface IQuaneVelSystemInformation
    {
        string Path { get; }
        string CommonAppSettingsPath { get; }
        string CurrentUserRegistryPath { get; }
        string LocalMachineRegistryPath { get; }
        string LocalMachineRegistryCorePath { get; }
        string TemplatePath { get; }
        string XMLSchemaPath { get; }
        string XSLTemplatePath { get; }
        /// <summary>
        /// These three return RegistryKey objects rather than path strings, so callers read values
        /// through them without opening the keys themselves.
        /// </summary>
        RegistryKey KeyMain { get; }
        RegistryKey KeySettings { get; }
        RegistryKey KeyAddins { get; }
    }
}
