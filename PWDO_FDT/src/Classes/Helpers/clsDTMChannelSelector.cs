/*
 * Lets the user pick a target channel through a modal window. SelectChannel opens the window with
 * this object as the control information provider, a text request type and the marker
 * CSELECTCHANNEL; ActionGetUserInterfaceInfo answers that exact pair with the channel selection
 * control's class name. SetSelectedChannel stores the chosen channel ID, which SelectChannel reads
 * once the modal window has returned.
 */
using PWID.Classes;
using PWID.EventArgs;
using PWID.Exceptions;
using PWID.Interfaces;
using PWID.Enumerations;
using PWUtil5;
using System;
using System.Collections.ObjectModel;

namespace PWDO_FDT.Classes.Helpers
{
    /// <summary>
    /// this class is responsible to ask user for target channel
    /// </summary>
    internal class clsDTMChannelSelector : clsPWBase, IQuaneVelControlInformation
    {
        /// <summary>
        /// Internal code to detect match for user-request
        /// </summary>
        private const string CSELECTCHANNEL = @"##SELECTCHANNEL##";
        /// <summary>
        /// Controllname to load
        /// </summary>
        private const string CCTRL_CHANNELSELECT = "PWDO_FDT.Controls.ctrlChannelSelection";
        // Properties
        internal clsPWDO PWDO
        {
            get { return m_PWDO; }
        }


        internal ReadOnlyCollection<IQuaneVelProjectNode> ChannelCol
        {
            get { return m_ChannelCol; }
        }
        private clsPWDO m_PWDO;
        private ReadOnlyCollection<IQuaneVelProjectNode> m_ChannelCol;
        /// <summary>
        /// Starts empty, so SelectChannel returns an empty string when nothing has been set.
        /// </summary>
        private string m_SelectedChannel = "";
        
        // Konstruktion
        public clsDTMChannelSelector(clsPWDO pwdo, ReadOnlyCollection<IQuaneVelProjectNode> chcol)
        {
            this.m_PWDO = pwdo;
            this.m_ChannelCol = chcol;
        }

        /// <summary>
        /// cleaning
        /// </summary>
        /// <param name="disposing"></param>
        protected override bool Dispose(bool disposing)
        {
            // After Dispose, SelectChannel throws on the cleared m_PWDO inside its outer try; the
            // exception is logged and an empty string is returned.
            this.m_ChannelCol = null;
            this.m_PWDO= null;
            return base.Dispose(disposing);
        }

        /// <summary>
        /// Methode zur Anzeige des eigenen UserInterface
        /// modal
        /// </summary>
        public string SelectChannel()
        {
            string ret="";
            try
            {
                PWDebug.TraceIn();
                try
                {
                    // The request type and marker passed here must match the case in
                    // ActionGetUserInterfaceInfo, or no control is named for the window.
                    AsyncActionHelper.ShowModalWindow(
                        m_PWDO.PWPOUiKernel,
                        this,
                        QuaneVelEnumUserinterfaceType.UIT_GETTEXT,
                        CSELECTCHANNEL,
                        null);
                    // The value is read after the modal window returns. A cancel by the user
                    // leaves ret empty.
                    ret = m_SelectedChannel;
                }
                catch (QuaneVelExceptionUserCancel)
                {
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                // Any other failure, such as one from showing the window, is only logged, and the
                // caller still gets the empty string.
                PWDebug.ShowException(ex);
            }
            return ret;
        }
        /// <summary>
        /// Stores the ID that SelectChannel returns after the window closes; a second call
        /// overwrites the earlier value.
        /// </summary>
        internal void SetSelectedChannel(string channelid)
        {
            this.m_SelectedChannel = channelid;
        }
        
        #region IQuaneVelControlInformation Members
        //OEM interface has repport for QuaneVel, which UI is possible
        System.IAsyncResult IQuaneVelControlInformation.BeginGetUserInterfaceInfo(QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
        {
            //according UI reqeust, return DTO
            return AsyncResultFactory.StartAction(//analyse this-Object
                new ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>
                    (new AsyncResult<QuaneVelUserInterfaceInformation>(callback, state), "", typ, typinfo),
                 ActionGetUserInterfaceInfo);
        }

        QuaneVelUserInterfaceInformation IQuaneVelControlInformation.EndGetUserInterfaceInfo(System.IAsyncResult asyncResult)
        {
            // Returns the information completed by ActionGetUserInterfaceInfo, which is null for a
            // request it does not recognise.
            return AsyncResultFactory.EndAction<QuaneVelUserInterfaceInformation>(asyncResult);
        }
        //request data matching requested UI
        private void ActionGetUserInterfaceInfo(object state)
        {
            try
            {
                PWDebug.TraceIn();
                ActionParameterResult2<QuaneVelEnumUserinterfaceType, string> act =
                    state as ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>;
                AsyncResult<QuaneVelUserInterfaceInformation> asyn_result =
                    act.AsyncResult as AsyncResult<QuaneVelUserInterfaceInformation>;
                Exception ex = null;
                QuaneVelUserInterfaceInformation pinf = null;
                string addinfo = "";
                // A null type info is handled as an empty string, which matches no case below.
                if (act.Result2 != null)
                {
                    addinfo = act.Result2;
                }
                try
                {
                    // Any other request type or marker text leaves pinf null, so the result
                    // completes with null and no error.
                    switch (act.Result1)
                    {
                        case QuaneVelEnumUserinterfaceType.UIT_GETTEXT:
                            switch (addinfo)
                            {
                                case CSELECTCHANNEL:
                                    {
                                        // The control is named by its full class name string, so
                                        // renaming that class requires changing
                                        // CCTRL_CHANNELSELECT.
                                        pinf = new QuaneVelUserInterfaceInformation(CCTRL_CHANNELSELECT);
                                    }
                                    break;
                            }
                            break;
                    }
                }
                catch (Exception exc)
                { ex = exc; }
                // Errors are handed to the async result, so that EndGetUserInterfaceInfo rethrows
                // them to the caller instead of losing them.
                if (ex != null)
                { asyn_result.SetAsCompleted(ex, false); }
                else
                { asyn_result.SetAsCompleted(pinf, false); }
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
