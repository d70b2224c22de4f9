/*
 * Acts as a progress-type GUI window toward the host. Every operation is a Begin/End pair: Begin
 * packages its arguments and an async result into a parameter object and runs a private Action
 * method through AsyncResultFactory.StartAction, and End reads the outcome back. Each Action
 * method does its work, raises the matching events, and completes the async result with either the
 * captured exception or a boolean outcome, so errors reach the End caller. Progress updates go to
 * the UI wrapper and to the state machine's current state.
 */
#region

using System;
using PWDC.Interfaces;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Interfaces;
using PWUtil5;

#endregion

namespace PWDC.Classes {
    internal class clsQuaneVelProgressWindow : clsPWBase, IQuaneVelWindow, IQuaneVelDescriptor {
        #region private members

        private IQuaneVelGUIThreadInvoker m_GuiThreadInvoker;
        private string m_InvokeId = "";
        private IQuaneVelDescriptor m_Source;
        private clsStateMachine m_StateMachine;
        private string m_Title = "";
        private IDCUiWrapper m_UIWrapper;
        private EventHandler<QuaneVelEventWindowArgs> m_WindowloadedCallback;

        #endregion

        #region constructor

        /// <summary>
        /// All dependencies are stored as given; the title serves as Caption until SetCaption
        /// replaces it, and a null loaded callback is simply skipped by Show.
        /// </summary>
        public clsQuaneVelProgressWindow(IDCUiWrapper uiwrapper, clsStateMachine statemachine,
            IQuaneVelGUIThreadInvoker guithreadinvoker, string invokeid,
            IQuaneVelDescriptor source, string title, EventHandler<QuaneVelEventWindowArgs> windowloadedcallback) {
            m_UIWrapper = uiwrapper;
            m_StateMachine = statemachine;
            m_InvokeId = invokeid;
            m_Source = source;
            m_Title = title;
            m_WindowloadedCallback = windowloadedcallback;
            m_GuiThreadInvoker = guithreadinvoker;
        }

        #endregion

        #region public Properties

        public string Caption {
            get { return m_Title; }
        }

        #endregion

        #region public events

        public event EventHandler<QuaneVelEventActionBaseArgs> SetCaptionEvent;

        /// <summary>
        /// Replaces the title, then raises SetCaptionEvent with the invoke id and outcome; an
        /// exception from either step completes the async result with that exception, a later one
        /// overwriting an earlier one.
        /// </summary>
        private void ActionSetCaption(object state) {
            try {
                PWDebug.TraceIn();

                bool bResult = false;
                var par = (ActionParameterResult1<string>) state;
                var res = (AsyncResult<bool>) par.AsyncResult;
                Exception e = null;
                try {
                    m_Title = par.Result1;
                    bResult = true;
                }
                catch (Exception er) {
                    e = er;
                }

                // Copying the handler to a local keeps an unsubscribe between the null check and
                // the call from causing a null invocation.
                var hdl = SetCaptionEvent;
                try {
                    if (hdl != null) {
                        hdl(this, new QuaneVelEventActionBaseArgs(par.InvokeId, bResult, e));
                    }
                }
                catch (Exception er) {
                    e = er;
                }
                if (e != null) {
                    res.SetAsCompleted(e, false);
                }
                else {
                    res.SetAsCompleted(bResult, false);
                }

                PWDebug.TraceOut();
            }
            catch (Exception ex) {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// The caption travels as Result1 of the parameter object, which is where ActionSetCaption
        /// reads it.
        /// </summary>
        public IAsyncResult BeginSetCaption(string invokeid, string caption, AsyncCallback callback,
            object state) {
            return AsyncResultFactory.StartAction(new ActionParameterResult1<string>(
                new AsyncResult<bool>(callback, state), invokeid, caption), ActionSetCaption);
        }

        public bool EndSetCaption(IAsyncResult asyncResult) {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        #endregion

        #region public events

        private void ActionProgress(object state) {
            try {
                PWDebug.TraceIn();

                var par = (ActionParameterResult2<float, string>) state;
                var res = (AsyncResultNoResult) par.AsyncResult;
                Exception e = null;
                try {
                    // Progress is applied only while the current state implements IDCState;
                    // otherwise the call completes without effect. The state text is set before
                    // the progress value.
                    var dcState = m_StateMachine.CurrentState as IDCState;
                    if (dcState != null) {
                        dcState.StateText = par.Result2;
                        m_UIWrapper.SetProgress(par.Result1);
                    }
                }
                catch (Exception er) {
                    e = er;
                }

                // Completes with the caught exception, null when both updates succeeded; there is
                // no boolean result, so EndProgress returns nothing.
                res.SetAsCompleted(e, false);

                PWDebug.TraceOut();
            }
            catch (Exception ex) {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// This operation takes no invoke id, so an empty one is stored; the progress value is
        /// Result1 and the text Result2.
        /// </summary>
        public IAsyncResult BeginProgress(float progress, string statetext, AsyncCallback callback, object state) {
            return
                AsyncResultFactory.StartAction(
                    new ActionParameterResult2<float, string>(new AsyncResultNoResult(callback, state), "", progress,
                        statetext), ActionProgress);
        }

        public void EndProgress(IAsyncResult asyncResult) {
            AsyncResultFactory.EndAction(asyncResult);
        }

        public event EventHandler<QuaneVelEventActionBaseArgs> ShowEvent;

        #endregion

        #region public events

        public event EventHandler<QuaneVelEventBaseArgs> LoadedEvent;

        /// <summary>
        /// Reports success by default; the loaded callback is dispatched through the GUI thread
        /// invoker with window arguments carrying this window, then ShowEvent and LoadedEvent share
        /// one argument object.
        /// </summary>
        private void ActionShow(object state) {
            try {
                PWDebug.TraceIn();

                bool bResult = false;
                var par = (ActionParameter) state;
                var res = (AsyncResult<bool>) par.AsyncResult;
                Exception e = null;
                try {
                    bResult = true;

                    if (m_WindowloadedCallback != null) {
                        m_GuiThreadInvoker.Invoke(m_WindowloadedCallback,
                            this, new QuaneVelEventWindowArgs(par.InvokeId, this));
                    }
                }
                catch (Exception er) {
                    e = er;
                }

                // These arguments are built before the events run, so they carry the callback's
                // outcome and exception, not any exception an event handler throws.
                var args = new QuaneVelEventActionBaseArgs(par.InvokeId, bResult, e);

                try {
                    var showHandler = ShowEvent;
                    if (showHandler != null) {
                        showHandler(this, args);
                    }
                    // LoadedEvent is raised only after ShowEvent handlers return; if a ShowEvent
                    // handler throws, LoadedEvent is skipped.
                    var loadedHandler = LoadedEvent;
                    if (loadedHandler != null) {
                        loadedHandler(this, args);
                    }
                }
                catch (Exception er) {
                    e = er;
                }
                if (e != null) {
                    res.SetAsCompleted(e, false);
                }
                else {
                    res.SetAsCompleted(bResult, false);
                }

                PWDebug.TraceOut();
            }
            catch (Exception ex) {
                PWDebug.ShowException(ex);
            }
        }

        public IAsyncResult BeginShow(string invokeid, AsyncCallback callback, object state) {
            return AsyncResultFactory.StartAction(
                new ActionParameter(
                    new AsyncResult<bool>(callback, state), invokeid), ActionShow);
        }

        public bool EndShow(IAsyncResult asyncResult) {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        #endregion

        #region public Properties

        public IQuaneVelDescriptor Source {
            get { return m_Source; }
        }

        #endregion

        #region public events

        public event EventHandler<QuaneVelEventCancelBaseArgs> UnloadValidEvent;

        public event EventHandler<QuaneVelEventActionBaseArgs> UnloadEvent;

        /// <summary>
        /// Lets UnloadValidEvent subscribers veto the unload through a cancel flag, then reports
        /// the decision through UnloadEvent and the async result.
        /// </summary>
        private void ActionUnload(object state) {
            try {
                PWDebug.TraceIn();

                bool bResult = false;
                var par = (ActionParameter) state;
                var res = (AsyncResult<bool>) par.AsyncResult;
                Exception e = null;
                try {
                    bResult = true;

                    var hdlvalid = UnloadValidEvent;
                    if (hdlvalid != null) {
                        var args = new QuaneVelEventCancelBaseArgs(par.InvokeId);
                        hdlvalid(this, args);
                        // All subscribers share one argument object, so the flag as the last
                        // handler left it decides; without subscribers the unload is approved.
                        bResult = !args.Cancel;
                    }
                }
                catch (Exception er) {
                    e = er;
                }

                var hdlarg = new QuaneVelEventActionBaseArgs(par.InvokeId, bResult, e);

                var hdl = UnloadEvent;
                try {
                    if (hdl != null) {
                        hdl(this, hdlarg);
                    }
                }
                catch (Exception er) {
                    e = er;
                }
                // An exception from the veto check or from UnloadEvent takes precedence, so the
                // async result is completed with it instead of the vote.
                if (e != null) {
                    res.SetAsCompleted(e, false);
                }
                else {
                    res.SetAsCompleted(bResult, false);
                }

                PWDebug.TraceOut();
            }
            catch (Exception ex) {
                PWDebug.ShowException(ex);
            }
        }

        public IAsyncResult BeginUnload(string invokeid, AsyncCallback callback, object state) {
            return AsyncResultFactory.StartAction(
                new ActionParameter(
                    new AsyncResult<bool>(callback, state), invokeid), ActionUnload);
        }

        public bool EndUnload(IAsyncResult asyncResult) {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        #endregion

        #region public Properties

        /// <summary>
        /// Window type, UI type and UI type info are fixed values identifying this as a GUI
        /// progress window.
        /// </summary>
        public QuaneVelEnumWindowTyp WindowTyp {
            get { return QuaneVelEnumWindowTyp.Progress; }
        }

        #endregion

        #region public Properties

        public QuaneVelEnumUserinterfaceType UiTyp {
            get { return QuaneVelEnumUserinterfaceType.GUI; }
        }

        public string UiTypInfo {
            get { return ""; }
        }

        #endregion
    }
}
