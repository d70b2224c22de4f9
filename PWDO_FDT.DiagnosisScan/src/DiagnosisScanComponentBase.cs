/*
 * Runs one asynchronous diagnosis read at a time for a project node and delivers its outcome
 * through a single pending AsyncResult. StartDiagnosisUpdate claims the request slot and hands off
 * to the subclass's DoStartDiagnosisUpdate. The subclass later reports through
 * FinishDiagnosisUpdate, and either CancelDiagnosisUpdate overload may end the request first.
 * Every path takes and clears m_Result under lock(this) and completes it outside the lock, so
 * whichever path clears it first completes it and the others do nothing.
 */
using System;
using PWID.Exceptions;
using PWID.Interfaces;
using PWUtil5;
using PWID.Classes;

namespace PWDO_FDT.DiagnosisScan
{
    public abstract class DiagnosisScanComponentBase : clsPWBase
    {
        IQuaneVelProjectNode m_ProjectNode;
        bool m_Cancel;
        /// <summary>
        /// The pending request. Null means idle; a non-null value makes any further start throw.
        /// </summary>
        AsyncResult<QuaneVelDiagnosisDataItem> m_Result;

        public DiagnosisScanComponentBase(IQuaneVelProjectNode node)
        {
            m_ProjectNode = node;
        }

        /// <summary>
        /// Drops the node reference before base disposal, so a subclass that still needs
        /// ProjectNode while disposing must use it before calling this.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            this.m_ProjectNode = null;
            return base.Dispose(disposing);
        }

        /// <summary>
        /// Set true by either cancel overload and set false again only by the next start. Finishing
        /// does not reset it.
        /// </summary>
        protected bool Cancel
        {
            get
            {
                return this.m_Cancel;
            }
        }

        protected IQuaneVelProjectNode ProjectNode
        {
            get
            {
                return this.m_ProjectNode;
            }
        }

        /// <summary>
        /// A second start while a request is pending throws and leaves that request untouched. The
        /// subclass hook runs after the lock is released, so a finish or cancel arriving meanwhile
        /// is not held up by the start.
        /// </summary>
        public void StartDiagnosisUpdate(AsyncResult<QuaneVelDiagnosisDataItem> result)
        {
            bool bExecute = false;
            lock (this)
            {
                if (this.m_Result == null)
                {
                    this.m_Result = result;
                    this.m_Cancel = false;
                    bExecute = true;
                }
            };
            if( bExecute == true)
            {
                this.DoStartDiagnosisUpdate();
            }
            else
            {
                throw new QuaneVelExceptionFunctionAlreadyRunning();
            }
        }

        /// <summary>
        /// Returns false when nothing is pending. DoCancelDiagnosisUpdate runs before the result is
        /// completed with QuaneVelExceptionActionCancelled, so the subclass drops its own in-flight
        /// state first.
        /// </summary>
        public bool CancelDiagnosisUpdate()
        {
            bool bCancelled = false;
            AsyncResult<QuaneVelDiagnosisDataItem> oldResult = null;

            lock (this)
            {
                if (this.m_Result != null)
                {
                    oldResult = m_Result;
                    this.m_Result = null;
                    this.m_Cancel = true;
                    bCancelled = true;
                }
            }

            if (oldResult != null)
            {
                this.DoCancelDiagnosisUpdate();
                oldResult.SetAsCompleted(new QuaneVelExceptionActionCancelled(), false);
            }

            return bCancelled;
        }

        /// <summary>
        /// Unlike the parameterless overload, this does not call DoCancelDiagnosisUpdate. It only
        /// completes the pending result with the given exception.
        /// </summary>
        public bool CancelDiagnosisUpdate(Exception exception)
        {
            bool bCancelled = false;
            AsyncResult<QuaneVelDiagnosisDataItem> oldResult = null;

            lock (this)
            {
                if (this.m_Result != null)
                {
                    oldResult = m_Result;
                    this.m_Result = null;
                    this.m_Cancel = true;
                    bCancelled = true;
                }
            }

            if (oldResult != null)
            {
                oldResult.SetAsCompleted(exception, false);
            }

            return bCancelled;
        }

        /// <summary>
        /// A non-null ex takes precedence over item. If a cancel has already cleared the slot, the
        /// outcome is dropped.
        /// </summary>
        protected void FinishDiagnosisUpdate(QuaneVelDiagnosisDataItem item, Exception ex)
        {
            AsyncResult<QuaneVelDiagnosisDataItem> result = null;

            lock (this)
            {
                if (this.m_Result != null)
                {
                    result = m_Result;
                    this.m_Result = null;
                }
            }

            if (result != null)
            {
                if (ex != null)
                {
                    result.SetAsCompleted(ex, false);
                }
                else
                {
                    result.SetAsCompleted(item, false);
                }
            }
        }

        protected abstract void DoStartDiagnosisUpdate();
        protected abstract void DoCancelDiagnosisUpdate();

    }
}
