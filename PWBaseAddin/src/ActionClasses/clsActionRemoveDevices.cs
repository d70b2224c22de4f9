/*
 * Removes a list of project nodes by id, one after another, as a single asynchronous action.
 * DoStartAction checks the list and resolves the project, then DeleteNextNode starts the removal
 * at m_CurrentDeviceIndex. Each completion in Project_RemoveProjectNode advances the index and
 * calls DeleteNextNode again, so only one removal runs at a time. The first failure stops the
 * chain, leaving later ids untouched and earlier removals in place.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PWBaseAddin.BaseClasses;
using PWID.Interfaces;
using PWID.Enumerations;
using PWID.Exceptions;

namespace PWBaseAddin.ActionClasses
{
	/// <summary>
	/// Remove given project nodes one after another
	/// </summary>
	public class clsActionRemoveDevices : clsBaseAction
	{
        #region Private Fields

        private IQuaneVelProject m_Project;
		/// <summary>
		/// Index of the id whose removal is running; DoStartAction resets it to 0.
		/// </summary>
		private int m_CurrentDeviceIndex;
        private List<string> m_DeviceList;
        #endregion

        #region Constructors

        public clsActionRemoveDevices(clsPWBaseAddin addin, params string[] projectnodeids)
            : base(addin)
		{
            // Copies the params array. Calling with no ids gives an empty list that fails at
            // start, while an explicit null array makes the List constructor throw.
            m_DeviceList = new List<string>(projectnodeids);
        }
        #endregion

        #region Public/Internal Methods

        protected override bool Dispose(bool disposing)
        {
            m_Project = null;
            m_DeviceList = null;
            return base.Dispose(disposing);
        }

        protected override void DoStartAction()
        {
            bool isOk = false;

            isOk = true;   // Test everything before AsynccallBack was called!!

            if (m_DeviceList == null || m_DeviceList.Count == 0)
            {
                SetException(new QuaneVelExceptionInternalError("No device list defined"));
                SetState(enumActionState.DONEERROR);
                isOk = false;
            }

			if (isOk == true)
			{
				if (Addin.UIKernel != null && Addin.UIKernel.QuaneVelKernel != null)
				{
					m_Project = Addin.UIKernel.QuaneVelKernel.Project;
				}
				if (m_Project == null)
				{
					SetException(new QuaneVelExceptionInternalError("QuaneVel Project collection not found"));
					SetState(enumActionState.DONEERROR);
					isOk = false;
				}
			}

			if (isOk == true)
			{
				m_CurrentDeviceIndex = 0;
				DeleteNextNode();
			}
        }

        #endregion


        #region Help Functions and Events

		private  void Project_RemoveProjectNode(IAsyncResult result)
		{
		    bool isOk = false;
			try
			{
				isOk = m_Project.EndRemoveProjectNode(result);
				if (!isOk && Exception == null)
				{
					SetException(new QuaneVelExceptionInternalError("RemoveProjectNode returned false"));
				}
			}
			catch (Exception ex)
			{
				SetException(ex);
			}
			if (isOk == true)
			{
				m_CurrentDeviceIndex++;
				DeleteNextNode();
			}
			else
			{
                // Any failure, whether a false result or an exception, stops the chain here;
                // m_Project is cleared on every final state.
                SetState(enumActionState.DONEERROR);
				m_Project = null;
			}
		}

		private void DeleteNextNode()
		{
			// With three ids the index runs 0, 1, 2. After the third success it is 3, equal to
			// Count, and the action ends in DONESUCCESS.
			if (m_CurrentDeviceIndex >= m_DeviceList.Count)
			{
                SetState(enumActionState.DONESUCCESS);
				m_Project = null;
				return;
			}
            if (m_Project.BeginRemoveProjectNode("{" + Guid.NewGuid().ToString().ToUpper() + "}", m_DeviceList[m_CurrentDeviceIndex].ToString(), Project_RemoveProjectNode, null) == null)
			{
				SetException(new QuaneVelExceptionInternalError("RemoveProjectNode start failed: Begin function returned null"));
                SetState(enumActionState.DONEERROR);
				m_Project = null;
			}
		}
    	#endregion
	}
}
