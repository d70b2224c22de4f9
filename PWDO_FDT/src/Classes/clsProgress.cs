using System;
using Fdt.Frame.Ui;
using PWID.Interfaces;
using PWUtil5;

namespace PWDO_FDT.Classes
{
	class clsProgress : IProgressUi, IDisposable
	{
		private IQuaneVelWindow m_Wnd;
		private clsPWDO m_PWDO;
		internal clsProgress(clsPWDO pwdo, String dtmId,String caption, CancelEventHandler cancelCallback)
		{
			IQuaneVelDescriptor descriptor = null;
			
			m_PWDO = pwdo;
			// Binds the progress window to the project node for dtmId, or to pwdo itself when no
			// node is found.
			descriptor = pwdo.PWPOUiKernel.QuaneVelKernel.Project.GetProjectNode(dtmId);
			if (descriptor == null)
			{
				descriptor = pwdo;
			}
			// The end call follows at once, so the constructor waits for the window id; a null
			// result leaves m_Wnd null, making updates and Dispose do nothing.
			IAsyncResult result = pwdo.PWPOUiKernel.BeginShowNonModalProgressWindow(clsGuid.GetGuid(false), descriptor, caption, null, null);
			if (result != null)
			{
				string wndId = m_PWDO.PWPOUiKernel.EndShowNonModalProgressWindow(result);
				m_Wnd = m_PWDO.PWPOUiKernel.GetWindow(wndId);
			}
		}
		
		#region IProgressUi Members

		public void UpdateProgress(Fdt.ProgressInfo progressInfo)
		{
			// Reads m_Wnd once so the null check and the call use the same window.
			IQuaneVelWindow wnd = m_Wnd;
			if (wnd != null)
			{
				int perc = progressInfo.PercentComplete;
				// Clamps to 0..100, e.g. 130 becomes 100 and -5 becomes 0.
				if(perc < 0)
					perc = 0;
				else if(perc > 100)
					perc = 100;
				wnd.BeginProgress(perc, progressInfo.Message, null, null);
			}
		}

		#endregion

		#region IDisposable Members

		public void Dispose()
		{
			IQuaneVelWindow wnd = m_Wnd;
			if (wnd != null)
			{
				wnd.BeginUnload(PWUtil5.clsGuid.GetGuid(false), null, null);
			}
			// Clearing the fields makes a later UpdateProgress or a second Dispose do nothing.
			m_Wnd = null;
			m_PWDO = null;
		}

		#endregion
	}
}
