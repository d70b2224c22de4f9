/*
 * Base for actions that run while a modal progress window is shown. StartAction asks the UI kernel
 * for the window and passes Window_WindowLoaded as the load callback. That callback stores the
 * window, hooks its unload event and calls the derived RunAction. SetProgress updates the bar, and
 * a close attempt asks StopActionRequest and cancels the close when it returns false.
 */
using PWID.EventArgs;
using PWID.Interfaces;
using PWUtil5;
using System;

namespace PWDO_FDT.Classes.Helpers
{
    /// <summary>
    /// basic action with modal dialog
    /// </summary>
    internal abstract class clsProgressAction : clsPWBase
    {
        private IQuaneVelUIKernel m_UIKernel;
        /// <summary>
        /// Set only in Window_WindowLoaded, so it is null until the window has loaded and again
        /// after Dispose.
        /// </summary>
        private IQuaneVelWindow m_PWWindow;
        private string m_Title = "";
        private string m_InvokeId="";
        protected abstract void RunAction();
        public clsProgressAction(IQuaneVelUIKernel uikernel, string title)
        {
            this.m_UIKernel = uikernel;
            this.m_Title = title;
        }
        protected override bool Dispose(bool disposing)
        {
            // The unload handler is removed before BeginUnload, so this programmatic close does
            // not go through StopActionRequest.
            if (disposing && m_PWWindow != null)
            {
                m_PWWindow.UnloadValidEvent -= new EventHandler<QuaneVelEventCancelBaseArgs>(Window_UnloadValid);
                this.m_PWWindow.BeginUnload(clsGuid.GetGuid(), null, null);
            }
            this.m_PWWindow = null;
            this.m_UIKernel = null;


            return base.Dispose(disposing);
        }
        /// <summary>
        /// start action
        /// </summary>
        /// <returns></returns>
        public bool StartAction()
        {
            bool ret = false;
            m_InvokeId = clsGuid.GetGuid();
            // True only means the kernel accepted the request by returning non-null; the action
            // itself starts later, in Window_WindowLoaded.
            ret = (m_UIKernel.BeginShowProgressWindow(m_InvokeId, this, m_Title, Window_WindowLoaded, null, null) != null);
            return ret;
        }
        /// <summary>
        /// set progress bar
        /// </summary>
        /// <param name="progress"></param>
        /// <param name="text"></param>
        /// <returns></returns>
        public bool SetProgress(float progress, string text)
        {
            bool ret = false;
            try
            {
                // Before the window has loaded, m_PWWindow is null; the resulting exception is
                // caught and false is returned.
                m_PWWindow.BeginProgress(progress, text, null, null);
                ret = true;
            }
            catch {}
            return ret;
        }
        private void Window_WindowLoaded(object sender, QuaneVelEventWindowArgs e)
        {
            m_PWWindow = e.Window;
            // Hooked before RunAction, so a close attempt made while the action runs already
            // reaches StopActionRequest.
            m_PWWindow.UnloadValidEvent += new EventHandler<QuaneVelEventCancelBaseArgs>(Window_UnloadValid);
            this.RunAction();
        }
        /// <summary>
        /// Window was closed
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Window_UnloadValid(object sender, QuaneVelEventCancelBaseArgs e)
        {
            // Cancel becomes true when StopActionRequest returns false, which keeps the window
            // open and the action running.
            e.Cancel = !this.StopActionRequest();
        }
        /// <summary>
        /// Override this methode for a action while closing.
        /// You can show a question here...
        /// </summary>
        /// <returns></returns>
        protected virtual bool StopActionRequest()
        {
            return true;
        }
    }
}
