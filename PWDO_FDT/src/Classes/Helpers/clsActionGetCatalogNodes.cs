/*
 * Runs a DTM catalog update behind a progress window and completes an AsyncResult with the catalog
 * nodes. The constructor subscribes to the catalog's Updated and Progress events. The base class
 * StartAction shows the window, and when the window has loaded, RunAction starts the update.
 * Progress events either forward the progress to the window or, once the token is cancelled, stop
 * the update. Updated fills and saves the catalog, and closing the window asks the user before
 * stopping. Success, cancellation and a confirmed close all end in CatalogueUpdateDone, which
 * completes the result and disposes the action.
 */
using OEMFDTContainer.Runtime;
using PWID.Interfaces;
using PWID.Enumerations;
using PWUtil5;
using System;
using System.Collections.ObjectModel;
using System.Threading;

namespace PWDO_FDT.Classes.Helpers
{
    /// <summary>
    /// Action to get catalogs entries incl. progress bar
    /// </summary>
    internal class clsActionGetCatalogNodes : clsProgressAction
    {
        /// <summary>
        /// Checked only inside the Progress handler, so a cancellation takes effect the next time
        /// the catalog reports progress.
        /// </summary>
        private CancellationToken m_CancelToken;
        /// <summary>
        /// Completed with the node list on success, or with null when the update was stopped or
        /// filling failed; Dispose(bool) clears it.
        /// </summary>
        private AsyncResult<ReadOnlyCollection<IQuaneVelCatalogueNode>> m_Result;
        private clsPWDO m_PWDO;
        public clsActionGetCatalogNodes(clsPWDO pwdo, 
            AsyncResult<ReadOnlyCollection<IQuaneVelCatalogueNode>> result,
            CancellationToken canceltoken, 
            string title)
            : base(pwdo.PWPOUiKernel, title)
        {
            m_Result = result;
            m_PWDO = pwdo;
            m_CancelToken = canceltoken;
            // event handling for catalog update finished and catalog update progress
            m_PWDO.CCDtmCatalog.Events.Updated += new DTMCatalogUpdatedEventHandler(CommonComponent_DtmCatalog_Updated);
            m_PWDO.CCDtmCatalog.Events.Progress += new ProgressEventHandler(CommonComponent_DtmCatalog_Progress);

        }

        /// <summary>
        /// cleaning
        /// </summary>
        /// <param name="disposing"></param>
        /// <returns></returns>
        protected override bool Dispose(bool disposing)
        {
            if (disposing && m_PWDO != null)
            {
                // A fresh delegate instance still removes the earlier subscription, because
                // delegates compare equal by target and method.
                m_PWDO.CCDtmCatalog.Events.Updated -= new DTMCatalogUpdatedEventHandler(CommonComponent_DtmCatalog_Updated);
                m_PWDO.CCDtmCatalog.Events.Progress -= new ProgressEventHandler(CommonComponent_DtmCatalog_Progress);
            }


            m_PWDO = null;
            m_Result = null;
            return base.Dispose(disposing);
        }

        /// <summary>
        /// Catalog update has finished - close dialog
        /// fill the catalog entries and save the catalog
        /// </summary>
        private void CatalogueUpdateDone(bool success)
        {
            // Once Dispose(bool) has cleared m_Result, a later call does nothing here, for example
            // an Updated event arriving after a stop.
            if (m_Result != null)
            {
                // Stays null unless the update succeeded and FillCatalogueEntries returned, so
                // failure and cancel complete the result with null.
                ReadOnlyCollection<IQuaneVelCatalogueNode> nodes = null;
                try
                {
                    if (success)
                    {
                        nodes = m_PWDO.FillCatalogueEntries();
                        m_PWDO.CCDtmCatalog.Save();
                    }
                }
                finally
                {
                    // Runs in finally, so the result is completed with null even when
                    // FillCatalogueEntries or Save throws; that exception then reaches the calling
                    // event handler's catch.
                    m_Result.SetAsCompleted(nodes, false);
                    Dispose();
                }
            }
        }

        #region clsProgressAction Members

        /// <summary>
        /// Called by the base once the progress window has loaded; the outcome arrives later
        /// through the Updated event, not on return.
        /// </summary>
        protected override void RunAction()
        {
            this.m_PWDO.CCDtmCatalog.Update();
        }
        protected override bool StopActionRequest()
        {
            bool ret = false;
            try
            {
                PWDebug.TraceIn();
                // The base implementation returns true, so control always reaches the user
                // question unless a derived base changes it.
                ret = base.StopActionRequest();
                if(ret)
                {
                    // Answering No keeps ret false, which makes Window_UnloadValid cancel the
                    // window unload so the update keeps running.
                    if (modMessage.ShowMessage(
                        this.m_PWDO.PWMainLanguage,
                        this.m_PWDO.PWPOUiKernel,
                        enumMessage.CancelScanDtms,
                        QuaneVelEnumMessageTypes.YesNo,
                        "") == QuaneVelEnumMessageReturn.No)
                    {
                        ret = false;
                    }
                }
                if (ret)
                {
                    // stop the catalog update
                    this.m_PWDO.CCDtmCatalog.StopUpdate();
                    // Completes the result with null nodes and disposes, which also unsubscribes
                    // from the catalog events.
                    CatalogueUpdateDone(false);
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                // The value of ret at the moment of the exception is returned, so a failure after
                // a Yes answer can still allow the close.
                PWDebug.ShowException(ex);
            }

            return ret;
        }

        private void CommonComponent_DtmCatalog_Updated(object sender, string resultMessage)
        {
            try
            {
                PWDebug.TraceIn();
                // the catalog reports that the search for DTMs is completed

                CatalogueUpdateDone(true);

                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }
        private void CommonComponent_DtmCatalog_Progress(object sender, ProgressEventArgs args)
        {
            try
            {
                PWDebug.TraceIn();
                // Cancellation from the token stops the update the same way a confirmed close
                // does, completing with null.
                if (m_CancelToken.IsCancellationRequested)
                {
                    // stop the catalog update
                    this.m_PWDO.CCDtmCatalog.StopUpdate();
                    CatalogueUpdateDone(false);
                }
                else
				{
					// show the progress reported by the catalog
					this.SetProgress(args.Progress, args.Message);
				}
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        #endregion
    }
}
