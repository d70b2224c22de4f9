/*
 * Creates and holds one Connect, Disconnect, Upload and Download node function, all built on the
 * same UI kernel and project, and hands them out through read-only properties. Dispose and
 * ResetClassVariables pass on to each of them.
 */
using PWID.Interfaces;
using PWUtil5;

namespace PWUpDownload.BusinessObjects.NodeFunctions {
    public class Functions : clsBase {
        private IQuaneVelProject mPWProject;

        private Connect mConnectNF;
        public Connect ConnectNF { get { return mConnectNF; } }
        private Disconnect mDisconnectNF;
        public Disconnect DisconnectNF { get { return mDisconnectNF; } }

        private Upload mUploadNF;
        public Upload UploadNF { get { return mUploadNF; } }
        private Download mDownloadNF;
        public Download DownloadNF { get { return mDownloadNF; } }

        public Functions(IQuaneVelUIKernel uikernel, IQuaneVelProject proj) {
            mPWProject = proj;

            mConnectNF = new Connect(uikernel, mPWProject);
            mDisconnectNF = new Disconnect(uikernel, mPWProject);
            mUploadNF = new Upload(uikernel, mPWProject);
            mDownloadNF = new Download(uikernel, mPWProject);
        }

        /// <summary>
        /// Dispose all components and unregister events.
        /// </summary>
        /// <param name="disposing"></param>
        protected override bool Dispose(bool disposing) {
            // Each node function subscribed to the kernel's message-box event in its constructor,
            // and its own Dispose removes that handler, so skipping this would leave them
            // receiving events.
            if (disposing) {
                // dispose managed resources
                if (mConnectNF != null) {
                    mConnectNF.Dispose();
                }
                if (mDisconnectNF != null) {
                    mDisconnectNF.Dispose();
                }
                if (mUploadNF != null) {
                    mUploadNF.Dispose();
                }
                if (mDownloadNF != null) {
                    mDownloadNF.Dispose();
                }
            }
            mPWProject = null;
            mConnectNF = null;
            mUploadNF = null;
            mDownloadNF = null;
            return base.Dispose(disposing);
        }

        /// <summary>
        /// Clears each function's abort flag, work list, suppressed-dialog list and closing
        /// disconnect list. Run also does this itself at its start.
        /// </summary>
        public void ResetClassVariables() {
            mConnectNF.ResetClassVariables();
            mDisconnectNF.ResetClassVariables();
            mUploadNF.ResetClassVariables();
            mDownloadNF.ResetClassVariables();
        }
    }

}
