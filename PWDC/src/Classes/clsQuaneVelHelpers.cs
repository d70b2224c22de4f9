using System;
#region using...
using System.Windows.Forms;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

using PWBaseAddin.BaseClasses;
#endregion

namespace PWDC.Classes
{
    /// <summary>
    /// Static helpers for error display and window/control creation through the QuaneVel kernel.
    /// </summary>
    public class clsQuaneVelHelpers
    {
        /// <summary>
        /// Method Name: ShowErrorMessage<br></br> 
        /// -------------------------------------------------------------------------------- <br></br>
        /// Description:<br></br>
        /// creates a message window with a given text by QuaneVel core<br></br> 
        /// if it is unable to get the error handler<br></br> 
        /// it shows a normal Windows MessageBox<br></br> 
        /// -------------------------------------------------------------------------------- <br></br>
        /// </summary>
        /// <param name="addin">The addin object to fetch the error handler from</param>
        /// <param name="text">The errortext to display</param>
        /// <param name="ex">Eventually showns additional errortext from exception</param>
        public static void ShowErrorMessage(clsPWBaseAddin addin, string text, Exception ex = null)
        {
            string msg = text;
            if (ex != null)
            {
                // Example: text "Save failed" with exception message "Timeout" becomes "Save
                // failed\n\nError: Timeout".
                msg += "\n\nError: " + ex.Message;
            }
            try
            {
                IQuaneVelErrorHandler errorHandler = addin.UIKernel.QuaneVelKernel.ErrorHandler;
                // new Guid() is the all-zero Guid, so every message is added with the same id
                // string.
                Guid g = new Guid();
                errorHandler.BeginAdd(g.ToString(), addin, msg, null, null);
            }
            catch
            {
                // Any failure in reaching or using the kernel error handler, including a null
                // addin, falls back to a local message box so the text is still shown.
                MessageBox.Show(msg, "PWDC", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// Method Name: GetWindowControl<br></br> 
        /// -------------------------------------------------------------------------------- <br></br>
        /// Description:<br></br>
        /// creates a window control to show in the QuaneVel Parentform<br></br> 
        /// -------------------------------------------------------------------------------- <br></br>
        /// Return Value:<br></br>
        /// IQuaneVelWindow<br></br> 
        /// -------------------------------------------------------------------------------- <br></br>
        /// Inputs parameter:<br></br>
        /// IQuaneVelDescriptor src><br></br> 
        /// QuaneVelEnumUserinterfaceType uitype<br></br> 
        /// string uitypeinfo<br></br> 
        /// -------------------------------------------------------------------------------- <br></br>
        /// </summary>
        /// <param name="src">The uielement to create the window for</param>
        /// <param name="uitype">The uitype to use</param>
        /// <param name="uitypeinfo">Additional uitypeinfo</param>
        /// <returns>A window control</returns>
        public static IQuaneVelWindow GetWindowControl(clsPWBaseAddin addin, IQuaneVelDescriptor src, QuaneVelEnumUserinterfaceType uitype, string uitypeinfo, bool verbose = true)
        {
            IQuaneVelWindow wnd = null;
            try
            {
                System.IAsyncResult handle = addin.UIKernel
                    .BeginGetWindowControl(src, uitype, uitypeinfo, null, null);
                // A null handle leaves wnd null without an exception or a message; callers must
                // check for null.
                if (handle != null)
                {
                    wnd = addin.UIKernel.EndGetWindowControl(handle);
                    if (wnd == null)
                    {
                        // Thrown so that a failed End call goes through the same reporting path as
                        // other errors.
                        throw (new Exception("Failed to create control"));
                    }
                }
            }
            catch (Exception ex)
            {
                if (verbose)
                {
                    ShowErrorMessage(addin, "ACTION: Create control", ex);
                }
                // On any failure the result is null; the message is shown only when verbose is
                // true.
                wnd = null;
            }
            return wnd;
        }


        /// <summary>
        /// Some projectnodes control the parameter displaying (eg. Navigator2)
        /// </summary>
        /// <param name="addin">addin instance</param>
        /// <param name="src">Projectnode</param>
        /// <param name="uitype">userinterface type</param>
        /// <param name="uitypeinfo">user interface information</param>
        /// <param name="verbose">Shows errormessage</param>
        /// <returns>userinterface information object</returns>
        public static QuaneVelUserInterfaceInformation GetControlInformation(clsPWBaseAddin addin, IQuaneVelProjectNode src, QuaneVelEnumUserinterfaceType uitype, string uitypeinfo, bool verbose = false)
        {
            QuaneVelUserInterfaceInformation userinf = null;
            IQuaneVelControlInformation controlinf = src as IQuaneVelControlInformation;
            try
            {
                // Only project nodes that implement IQuaneVelControlInformation can be asked;
                // other nodes end in the catch and give null.
                if (controlinf != null)
                {
                    System.IAsyncResult handle = controlinf.BeginGetUserInterfaceInfo(uitype, uitypeinfo, null, null);
                    if (handle != null)
                    {
                        userinf = controlinf.EndGetUserInterfaceInfo(handle);
                        if (userinf == null)
                        {
                            throw new Exception("GetControlInformation failed");
                        }
                    }
                }
                else
                {
                    throw new Exception("Interface IQuaneVelControlInformation not supported");
                }
            }
            catch (Exception ex)
            {
                // verbose defaults to false here, unlike GetWindowControl, so failures are silent
                // unless the caller asks for messages.
                if (verbose)
                {
                    ShowErrorMessage(addin, "ACTION: GetControlInformation", ex);
                }
                userinf = null;
            }

            return userinf;
        }
    }
}
