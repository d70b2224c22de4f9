using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.IO;
using System.Text;

using PWID;
using PWID.Classes;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Intern.Interfaces;
using PWID.Interfaces;
using PWDO_FDT.Interfaces;
using PWUtil5;
using PWUtil5.Resources;


namespace PWDO_FDT.Classes
{

	/// <summary>
	/// implementation file for channel node
	/// </summary>
	public class clsProjectNodeChannel : clsPWBase, IQuaneVelProjectNode, IQuaneVelDescriptor, IQuaneVelNodePersistentData, IQuaneVelProjectNodeInt, IQuaneVelControlInformation, IPropertySupport
	{

	//--- definitions
		#region member variables

		/// <summary>
		/// the icon of the project node
		/// </summary>
		private static readonly Icon m_Icon;

		/// <summary>
		/// channel name member
		/// </summary>
		private string m_ChannelName = "";

		/// <summary>
		/// event handler container for the add object callback observer event
		/// </summary>
		private EventHandler<QuaneVelEventActionBaseArgs> m_AddObjectCallbackObserverEvent;

		/// <summary>
		/// event handler container for the address event
		/// </summary>
		private EventHandler<QuaneVelEventBaseArgs> m_AddressEvent;

		/// <summary>
		/// event handler container for the caption event
		/// </summary>
		private EventHandler<QuaneVelEventBaseArgs> m_CaptionEvent;

		/// <summary>
		/// event handler container for the change state event
		/// </summary>
		private EventHandler<QuaneVelEventBaseArgs> m_ChangeStateEvent;

		/// <summary>
		/// event handler container for the comment event
		/// </summary>
		private EventHandler<QuaneVelEventBaseArgs> m_CommentEvent;

		/// <summary>
		/// event handler container for the device change state event
		/// </summary>
		private EventHandler<QuaneVelEventBaseArgs> m_DeviceChangeStateEvent;

		/// <summary>
		/// event handler container for the device name event
		/// </summary>
		private EventHandler<QuaneVelEventBaseArgs> m_DeviceNameEvent;

		/// <summary>
		/// event handler container for the force load event
		/// </summary>
		private EventHandler<QuaneVelEventActionBaseArgs> m_ForceLoadEvent;

		/// <summary>
		/// event handler container for the icon event
		/// </summary>
		private EventHandler<QuaneVelEventBaseArgs> m_IconEvent;

		/// <summary>
		/// event handler container for the get object pointer event
		/// </summary>
		private EventHandler<QuaneVelEventActionObjectArgs> m_GetObjectPointerEvent;

		/// <summary>
		/// event handler container for the get persistent data event
		/// </summary>
		private EventHandler<QuaneVelEventActionPersistentDataArgs> m_GetPersistentDataEvent;

		/// <summary>
		/// event handler container for the get print stream event
		/// </summary>
		private EventHandler<QuaneVelEventActionPrintStreamArgs> m_GetPrintStreamEvent;

		/// <summary>
		/// event handler container for the loaded event
		/// </summary>
		private EventHandler<QuaneVelEventBaseArgs> m_LoadedEvent;

		/// <summary>
		/// event handler container for the menu changed event
		/// </summary>
		private EventHandler<QuaneVelEventBaseArgs> m_MenuChangedEvent;

		/// <summary>
		/// event handler container for the online state event
		/// </summary>
		private EventHandler<QuaneVelEventBaseArgs> m_OnlineStateEvent;

		/// <summary>
		/// event handler container for the project node state event
		/// </summary>
		private EventHandler<QuaneVelEventBaseArgs> m_ProjectNodeStateEvent;

		/// <summary>
		/// event handler container for the release object pointer event
		/// </summary>
		private EventHandler<QuaneVelEventActionBaseArgs> m_ReleaseObjectPointerEvent;

		/// <summary>
		/// event handler container for the remove object callback observer event
		/// </summary>
		private EventHandler<QuaneVelEventActionBaseArgs> m_RemoveObjectCallbackObserverEvent;

		/// <summary>
		/// event handler container for the set persistent data event
		/// </summary>
		private EventHandler<QuaneVelEventActionBaseArgs> m_SetPersistentDataEvent;

		/// <summary>
		/// event handler container for the set sort key event
		/// </summary>
		private EventHandler<QuaneVelEventActionBaseArgs> m_SetSortKeyEvent;

		/// <summary>
		/// event handler container for the set tagname event
		/// </summary>
		private EventHandler<QuaneVelEventActionBaseArgs> m_SetTagnameEvent;

		/// <summary>
		/// event handler container for the set visible event
		/// </summary>
		private EventHandler<QuaneVelEventActionBaseArgs> m_SetVisibleEvent;

		/// <summary>
		/// event handler container for the sort key event
		/// </summary>
		private EventHandler<QuaneVelEventBaseArgs> m_SortKeyEvent;

		/// <summary>
		/// event handler container for the tagname event
		/// </summary>
		private EventHandler<QuaneVelEventBaseArgs> m_TagnameEvent;

		/// <summary>
		/// event handler container for the visible event
		/// </summary>
		private EventHandler<QuaneVelEventBaseArgs> m_VisibleEvent;

		/// <summary>
		/// The channel address.
		/// </summary>
		private string m_Address = "";

		/// <summary>
		/// date of latest change in device
		/// </summary>
		private DateTime m_ChangeDate = DateTime.Now;

		/// <summary>
		/// catalogue-handling object
		/// </summary>
		private IQuaneVelCatalogueNode m_CatalogueNode;

		/// <summary>
		/// date of creation
		/// </summary>
		private DateTime m_CreationDate = DateTime.Now;

		/// <summary>
		/// database- and user interface-handling object
		/// </summary>
		private IQuaneVelDeviceInt m_PWDO;

		/// <summary>
		/// database- and user interface-handling object
		/// </summary>
		private clsPWDO m_PWDOInt;

		/// <summary>
		/// project node tag name
		/// </summary>
		private string m_Tagname = "";

		/// <summary>
		/// project node online state
		/// </summary>
		private PWID.Enumerations.QuaneVelEnumNodeOnlineState m_OnlineState = PWID.Enumerations.QuaneVelEnumNodeOnlineState.Offline;

		/// <summary>
		/// project node visible flag
		/// </summary>
		private bool m_Visible = true;

		/// <summary>
		/// collection for persistent data
		/// </summary>
		private Dictionary<string, string> m_PersDataCol;

		/// <summary>
		/// collection of parents (list of reference count)
		/// </summary>
		private List<IQuaneVelProjectNode> m_ParentCol;

		/// <summary>
		/// collection of children (list of reference count)
		/// </summary>
		private List<IQuaneVelProjectNode> m_ChildrenCol;

		/// <summary>
		/// node change state member
		/// </summary>
		private QuaneVelEnumNodeChangeState m_ChangeState;

		/// <summary>
		/// change flag
		/// </summary>
		private bool m_PersistentDataChanged;

		/// <summary>
		/// flag for comment changed
		/// </summary>
		private bool m_CommentChanged;

		/// <summary>
		/// comment
		/// </summary>
		private string m_Comment = "";

		/// <summary>
		/// node caption
		/// </summary>
		private string m_Caption = "";

		private QuaneVelEnumDeviceChangeState m_DeviceChangeState;

		private string m_SystemTag = "";

		private string m_SortKey = "";

		private List<QuaneVelProtocol> m_SupportedProtocollCol;

		private List<QuaneVelProtocol> m_RequiredProtocollCol;

		private QuaneVelDatasetFormat m_PersistentDatasetFormat;

		private string m_DeviceName = "";

		private bool m_SingleChannelFlag;

		private IQuaneVelPersistentDataItem m_PersistentDataItem;

		#endregion


		#region constructor/destructor

		/// <summary>
		/// static class constructor
		/// </summary>
		static clsProjectNodeChannel()
		{
			// One icon is loaded once and shared by every channel node.
			m_Icon = DtmIcons.GetIcon(enumDtmIconType.Channel);
		}


		/// <summary>
		/// class constructor
		/// </summary>
		/// <param name="parentnode">the parent node, if the new instance will be inserted</param>
		/// <param name="pwdo">the database- and user interface-handling object</param>
		/// <param name="channelname">the channel name</param>
		/// <param name="supportedprots">the supported protocols of the channel</param>
		/// <param name="singlechannelflag">notifies that the data is of a single-channel device; there is no channel</param>
		/// <param name="forcechannelvisible">forces the channel node to be visible; there is no choice for the user to hide this device</param>
		/// <param name="persistentdata">the persistent data</param>
		internal clsProjectNodeChannel(clsProjectNode parentnode, IQuaneVelDeviceInt pwdo, string channelname, ReadOnlyCollection<QuaneVelProtocol> supportedprots, bool singlechannelflag, bool forcechannelvisible, IQuaneVelPersistentDataItem persistentdata)
		{
			// first read the catalog data
			IQuaneVelCatalogueNode ParentCG = (parentnode != null) ? ((IQuaneVelProjectNode)parentnode).CatalogueObject : null;

			// initialize the SystemTag with standard generated ID (needed, if no persistent data are available)
			m_SystemTag = base.IQuaneVelDescriptor_id;

			// setup member variables
			m_ChannelName = channelname;
			m_PWDO = pwdo;
			// The device object must be a clsPWDO, or the cast throws.
			m_PWDOInt = (clsPWDO)pwdo;
			m_PersDataCol = new Dictionary<string, string>();
			m_ParentCol = new List<IQuaneVelProjectNode>();
			if (parentnode != null)
			{
				m_ParentCol.Add(parentnode);
			}
			m_ChildrenCol = new List<IQuaneVelProjectNode>();
			m_SupportedProtocollCol = new List<QuaneVelProtocol>();
			m_RequiredProtocollCol = new List<QuaneVelProtocol>();

			m_SingleChannelFlag = singlechannelflag;
			// A newly created channel is visible if the device object asks for visible channels on
			// creation or the caller forces it; either one is enough.
			m_Visible = m_PWDOInt.ChannelVisibleOnCreation | forcechannelvisible;

			// if the switch ForceChannelVisible is not set at all...
			if (forcechannelvisible == false)
			{
				// A single-channel device hidden so far can still be shown through the
				// DisplaySingleChannel setting. This only applies when visibility is not forced.
				if (m_SingleChannelFlag && (m_Visible == false))
				{
					m_Visible |= m_PWDOInt.DisplaySingleChannel;
				}

				// here, and only here (where the object is created for the first time, and if the node is not on top (=Channel)), set the channel node visibility according to the setting in the DTM
				if (parentnode != null)
				{
					// When there is a parent, its catalogue behaviour decides visibility and
					// overrides both settings above. This happens only here, at first creation;
					// persistent data restored below replace it again.
					enumYesNoDynamic DtmBehaviour = ((clsCatalogueNode)ParentCG).DtmBehavior.ChannelInitialVisible;

					// Note: setting m_Visible from dynamic solicitation is not supported; therefore only compare to enumYesNoDynamic.Yes
					m_Visible = (DtmBehaviour == enumYesNoDynamic.Yes);
				}
			}

			// Object-Setup
			if (persistentdata != null)
			{
				// restore from persistent storage
				m_PersistentDataItem = persistentdata;

				// set value from persistent data!
				m_SystemTag = m_PersistentDataItem.Name;

				// restore persistent data from memory
				MemoryStream PersDataMemory = null;
				PWDataReader PersData = null;
				PersDataMemory = new MemoryStream(Encoding.UTF8.GetBytes(m_PersistentDataItem.GetItem(enumChannelPersistentData.Data.ToString()).Value as string));
				PersData = new PWDataReader(PersDataMemory, true);
				if (PersData.IsValid())
				{
					// Missing dates fall back to the current time, so a record without them looks
					// as if it was created and changed on load.
					PersData.GetValue(enumChannelPersistentData.CreationDate.ToString(), out m_CreationDate, DateTime.Now);
					PersData.GetValue(enumChannelPersistentData.ChangeDate.ToString(), out m_ChangeDate, DateTime.Now);

					// A node restored from storage starts unchanged; only later edits mark it
					// CHANGED.
					m_ChangeState = QuaneVelEnumNodeChangeState.NOCHANGE;
					m_PersistentDataChanged = false;

					PersData.GetValue(enumChannelPersistentData.Name.ToString(), out m_ChannelName, "");

					PersData.GetValue(enumChannelPersistentData.SingleChannel.ToString(), out m_SingleChannelFlag, false);
					// restore from persistent data
					PersData.GetValue(enumChannelPersistentData.Visible.ToString(), out m_Visible, false);

					// restore from persistent data
					PersData.GetValue(enumChannelPersistentData.Comment.ToString(), out m_Comment, "");

					// Stored data items are numbered from 1 (DataId1/Data1, DataId2/Data2, …),
					// matching the k + 1 numbering in PWDB_BeforeSaveEvent. Reading stops at the
					// first empty or missing id, so a gap in the numbering drops every item after
					// it.
					int k = 1;
					string DataId = "";
					lock (m_PersDataCol)
					{
						string DataStr = "";
						// Clearing first makes the dictionary reflect only the stored record. A
						// duplicate id in the record would make Add throw.
						m_PersDataCol.Clear();
						do
						{
							PersData.GetValue(enumChannelPersistentData.DataId.ToString() + k.ToString(), out DataId, "");
							if (!string.IsNullOrEmpty(DataId))
							{
								PersData.GetValue(enumChannelPersistentData.Data.ToString() + k.ToString(), out DataStr, "");
								m_PersDataCol.Add(DataId, DataStr);
								k += 1;
							}
						} while (!string.IsNullOrEmpty(DataId));
					}
				}
				// The stream is closed here whether or not the reader found valid data.
				PersDataMemory.Close();

				// and now set up the child nodes of a device
				m_CatalogueNode = new clsCatalogueNodeChannel(pwdo, parentnode, m_ChannelName, (ParentCG != null) ? ParentCG.Vendor : "", supportedprots);
			}
			else
			{
				// set up the child nodes of a device
				m_CatalogueNode = new clsCatalogueNodeChannel(pwdo, null, m_ChannelName, (ParentCG != null) ? ParentCG.Vendor : "", supportedprots);

				// A new node has no record yet, so one is requested from the database.
				// PWDB_AddPersistentObject is passed as the completion callback and fills
				// m_PersistentDataItem.
				IAsyncResult Result = m_PWDOInt.PWBO.Database.BeginAddPersistentObject(this, parentnode, PWDB_AddPersistentObject, null);
				if (Result != null)
				{
					//--- if result is synchron, non of the async event handler is called, therefore call the end in syn event handler here
					m_PWDOInt.PWBO.Database.EndAddPersistentObject(Result);
				}
			}

			// setup events
			m_PWDOInt.PWBO.Database.BeforeSaveEvent += PWDB_BeforeSaveEvent;
			// Normally, you would connect this event to the persistence object to get notified, when the data are written to disk.
			// But, because the event is only called, if the device data are saved anyway, it is more easy to see the writable data as already saved (otherwise all the device data must be read again, before possibly modified).
			// So, ignore this event here.
			m_PWDOInt.PWBO.Database.AfterSaveEvent -= PWDB_AfterSaveEvent;


			// First init Tagname, so that it's not overwritten by Device name
			m_Caption = m_ChannelName;
			// Caption, tag name and device name all start as the channel name. Tag name is set
			// first so that the device name cannot overwrite it.
			m_Tagname = m_ChannelName;
			m_DeviceName = m_ChannelName;

		}


		/// <summary>
		/// class dispose
		/// </summary>
		/// <param name="disposing">the flag indicates that the cleanup routine is called by the destructor or the user event handler</param>
		/// <returns>returns True, if the method was successfull</returns>
		protected override bool Dispose(bool disposing)
		{
			bool retVal = false;
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- listing of executable statements

				// clean up unmanaged resources or do other require cleanup
				if (disposing)
				{
					// detach this node from parent
					if ((m_ParentCol != null) && (m_ParentCol.Count > 0))
					{
						// Only the first parent is told to drop this child, because the
						// constructor registers at most one parent.
						IQuaneVelProjectNodeInt IntParent = m_ParentCol[0] as IQuaneVelProjectNodeInt;
						if (IntParent != null)
						{
							//--- has to delete entry in children-collection of parent
							IAsyncResult Result = IntParent.BeginOnRemoveChild(this, null, null);
							// A failure while the parent removes the entry is swallowed so that
							// disposal can still unhook events and remove the database record.
							if (Result != null)
							{
								try
								{
									//--- if finished (ok): everything is done
									IntParent.EndOnRemoveChild(Result);
								}
								catch
								{
								}
							}
						}
					}

					// remove callback events
					if ((m_PWDOInt != null) && (m_PWDOInt.PWBO != null) && (m_PWDOInt.PWBO.Database != null))
					{
						IQuaneVelDatabase DataBase = m_PWDOInt.PWBO.Database;
						IAsyncResult Result = null;

						DataBase.BeforeSaveEvent -= PWDB_BeforeSaveEvent;
						DataBase.AfterSaveEvent -= PWDB_AfterSaveEvent;

						// Removing the persistent object takes the channel's record out of the
						// project database. This runs only on explicit dispose, not from a
						// finalizer.
						Result = DataBase.BeginRemovePersistentObject(this, null, null);
						if (Result != null)
						{
							//--- if result is synchron, non of the async event handler is called, therefore call the end in syn event handler here
							DataBase.EndRemovePersistentObject(Result);
						}
					}
				}

				// release member variables
				m_PersDataCol = null;
				// Collections are nulled even when not disposing. Later readers such as Children
				// and Parents therefore fall back to empty lists.
				m_ParentCol = null;
				m_ChildrenCol = null;
				m_PersistentDataItem = null;
				m_SupportedProtocollCol = null;
				m_RequiredProtocollCol = null;

				//--- references to objects that are owned sonewhere else
				m_CatalogueNode = null;
				m_PWDO = null;
				m_PWDOInt = null;

				// The method returns true only if every step above ran without throwing.
				retVal = true;

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}

			//--- return value
			return retVal;
		}

		#endregion


		#region private methods

		/// <summary>
		/// sets the parent node change state, optional issues an event, if ChangeState has changed
		/// Node: If the change state is set to CHANGED or ADDED, the change date of the node is updated automatically.
		/// </summary>
		private void SetChangeState(QuaneVelEnumNodeChangeState value)
		{
			// A pending comment or data change always wins. Any requested state becomes CHANGED
			// while either flag is set, so NOCHANGE can only take effect after both flags are
			// cleared.
			if (m_CommentChanged || m_PersistentDataChanged)
			{
				value = QuaneVelEnumNodeChangeState.CHANGED;
			}

			if (value != m_ChangeState)
			{
				m_ChangeState = value;

				// Entering CHANGED or ADDED marks the persistent data dirty and stamps the change
				// date. Re-setting the same state does neither, because of the equality check
				// above.
				if ((value == QuaneVelEnumNodeChangeState.CHANGED) || (value == QuaneVelEnumNodeChangeState.ADDED))
				{
					m_PersistentDataChanged = true;
					m_ChangeDate = DateTime.Now;
				}

				// The handler is copied to a local first, so an unsubscribe on another thread
				// between the null check and the call cannot null it out.
				EventHandler<QuaneVelEventBaseArgs> Event = m_ChangeStateEvent;
				if (Event != null)
				{
					Event(this, new QuaneVelEventBaseArgs());
				}
			}
		}


		/// <summary>
		/// delete this child node
		/// </summary>
		/// <returns>true, if successful removed - otherwise false</returns>
		internal bool PrepareDeleteNode()
		{
			bool retVal = true;

			// if the node is already deleted or going to be deleted, do not restart the deletion process
			if (this.IsDisposed == false)
			{
				// delete node only, if it is closed!
				// If a user interface is still open, this might cause ugly exceptions later.
				// if any user interface is open, try to close it
				ReadOnlyCollection<IQuaneVelWindow> WindowList = m_PWDOInt.PWPOUiKernel.WindowCollection;
				// Every window whose source is this node must unload. The first refusal stops the
				// loop and makes the whole call return false, so the node is not deleted.
				foreach (IQuaneVelWindow FormHandle in WindowList)
				{
					if (FormHandle.Source == this)
					{
						retVal = AsyncActionHelper.UnloadWindow(FormHandle);
						if (retVal == false)
						{
							break;
						}
					}
				}
			}

			return retVal;
		}


		/// <summary>
		/// internal access to the online state to send a notification
		/// </summary>
		/// <param name="onlinestate">the new online state</param>
		internal void SetOnlineState(PWID.Enumerations.QuaneVelEnumNodeOnlineState onlinestate)
		{
			// The event fires on every call, even if the state is unchanged.
			m_OnlineState = onlinestate;
			EventHandler<QuaneVelEventBaseArgs> Event = m_OnlineStateEvent;
			if (Event != null)
			{
				Event(this, new QuaneVelEventBaseArgs());
			}
		}

		#endregion



	//--- implementation part

		#region implementation IQuaneVelControlInformation

		/// <summary>
		/// starts getting the user interface informaion of the object without blocking the caller
		/// </summary>
		/// <param name="typ">type of the wanted user interface</param>
		/// <param name="typinfo">type specific information according the requested user interface</param>
		/// <param name="callback">callback to inform the caller when the method is finished</param>
		/// <param name="state">additional parameter which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization</returns>
		private void ActionGetUserInterfaceInfo(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameterResult2<QuaneVelEnumUserinterfaceType, string> ParaList = (ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>)state;
				AsyncResult<QuaneVelUserInterfaceInformation> ParaAsyncResult = (AsyncResult<QuaneVelUserInterfaceInformation>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				QuaneVelUserInterfaceInformation ParaInformation = null;

				//--- throw exception, if desired
				try
				{
					// note: get the name with typeof(yourUserInterface).FullName
					QuaneVelEnumUserinterfaceType UiType = ParaList.Result1;
					switch (UiType)
					{
						// Only the properties interface is known. Any other type completes with a
						// null information object rather than an error.
						case QuaneVelEnumUserinterfaceType.PROPERTIES:
							ParaInformation = new QuaneVelUserInterfaceInformation("PWDO_FDT.Controls.ctrlProperties");
							break;
					}
				}
				catch (Exception e)
				{
					ParaException = e;
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaInformation, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// starts getting the user interface informaion of the object without blocking the caller
		/// </summary>
		/// <param name="typ">type of the wanted user interface</param>
		/// <param name="typinfo">type specific information according the requested user interface</param>
		/// <param name="callback">callback to inform the caller when the method is finished</param>
		/// <param name="state">additional parameter which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization</returns>
		IAsyncResult IQuaneVelControlInformation.BeginGetUserInterfaceInfo(QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
			{
				return AsyncResultFactory.StartAction(new ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>(new AsyncResult<QuaneVelUserInterfaceInformation>(callback, state), "", typ, typinfo), ActionGetUserInterfaceInfo);
			}

		/// <summary>
		/// finalizes getting the user interface informaion of the object
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>returns the requested user interface information, if successfull</returns>
		QuaneVelUserInterfaceInformation IQuaneVelControlInformation.EndGetUserInterfaceInfo(IAsyncResult asyncResult)
			{
				return AsyncResultFactory.EndAction<QuaneVelUserInterfaceInformation>(asyncResult);
			}

		#endregion

		#region implementation IQuaneVelDescriptor

		/// <summary>
		/// access to a unique id string, if available, or an empty string otherwise
		/// </summary>
		/// <value>empty string</value>
		protected override string IQuaneVelDescriptor_id
		{
			get
			{
				// An empty system tag is refilled from the base id. This keeps a non-empty
				// identifier even if persistent data carried an empty name.
				if (m_SystemTag == "")
				{
					m_SystemTag = base.IQuaneVelDescriptor_id;
				}

				return m_SystemTag;
			}
		}


		/// <summary>
		/// access to the object type
		/// </summary>
		protected override QuaneVelEnumObjectTyp IQuaneVelDescriptor_ObjectTyp
			{
			get
				{
				return QuaneVelEnumObjectTyp.ProjectNode;
				}
			}

		#endregion

		#region implementation IQuaneVelProjectNode

		/// <summary>
		/// method will be called after all callbacks of the device object are initialized
		/// </summary>
		/// <param name="invokeid">the id by which the event is invoked, empty string if not invoked by MethodHandler</param>
		/// <param name="observer">the object of the observer which is calling this method, null if server</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		private void ActionAddObjectCallbackObserver(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameterResult1<object> ParaList = (ActionParameterResult1<object>)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				bool ParaSuccess = false;

				//--- throw event
				EventHandler<QuaneVelEventActionBaseArgs> Event = m_AddObjectCallbackObserverEvent;
				if (Event != null)
				{
					Event(this, new QuaneVelEventActionBaseArgs(ParaList.InvokeId, ParaSuccess, ParaException));
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaSuccess, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// method will be called after all callbacks of the device object are initialized
		/// </summary>
		/// <param name="invokeid">the id by which the event is invoked, empty string if not invoked by MethodHandler</param>
		/// <param name="observer">the object of the observer which is calling this method, null if server</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNode.BeginAddObjectCallbackObserver(string invokeid, object observer, AsyncCallback callback, object state)
			{
				return AsyncResultFactory.StartAction(new ActionParameterResult1<object>(new AsyncResult<bool>(callback, state), invokeid, observer), ActionAddObjectCallbackObserver);
			}

		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>returns True, if successfull; False, otherwise.</returns>
		bool IQuaneVelProjectNode.EndAddObjectCallbackObserver(IAsyncResult asyncResult)
			{
				return AsyncResultFactory.EndActionBool(asyncResult);
			}

		/// <summary>
		/// callback event of the asynchronous operation AddObjectCallbackObserver
		/// </summary>
		event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelProjectNode.AddObjectCallbackObserverEvent
			{
			add
				{
				lock (this)
					{
					m_AddObjectCallbackObserverEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_AddObjectCallbackObserverEvent -= value;
					}
				}
			}

		/// <summary>
		/// access to the project node address as string
		/// </summary>
		string IQuaneVelProjectNode.Address
				{
			get
				{
				return m_Address;
				}
			}

		/// <summary>
		/// callback event, called when the address of the node is changed
		/// </summary>
		event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.AddressEvent
			{
			add
				{
				lock (this)
					{
					m_AddressEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_AddressEvent -= value;
					}
				}
			}

		/// <summary>
		/// access to the project node caption as string
		/// </summary>
		string IQuaneVelProjectNode.Caption
			{
			get
				{
				return m_Caption;
				}
			}

		/// <summary>
		/// callback event, called when the caption of the node is changed
		/// </summary>
		event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.CaptionEvent
			{
			add
				{
				lock (this)
					{
					m_CaptionEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_CaptionEvent -= value;
					}
				}
			}

		/// <summary>
		/// access to the catalogue node link
		/// </summary>
		IQuaneVelCatalogueNode IQuaneVelProjectNode.CatalogueObject
			{
			get
				{
				return m_CatalogueNode;
				}
			}

		/// <summary>
		/// access to the list of children nodes, or an empty list, if none
		/// Note: Returned list is static. Changes in the node are not reflected in the returned list.
		/// </summary>
		ReadOnlyCollection<IQuaneVelProjectNode> IQuaneVelProjectNode.Children
			{
			get
				{
				List<IQuaneVelProjectNode> ChildrenList = null;

				if (m_ChildrenCol != null)
					{
					lock (m_ChildrenCol)
					{
						// A copy is taken under the lock, so callers can iterate it while children
						// are added or removed.
						ChildrenList = new List<IQuaneVelProjectNode>(m_ChildrenCol);
					}
					}
				else
					{
					ChildrenList = new List<IQuaneVelProjectNode>();
					}

				return ChildrenList.AsReadOnly();
				}
			}

		/// <summary>
		/// access to the change date of the project node
		/// </summary>
		DateTime IQuaneVelProjectNode.ChangeDate
			{
			get
				{
				return m_ChangeDate;
				}
			}

		/// <summary>
		/// access to the project node change state
		/// </summary>
		QuaneVelEnumNodeChangeState IQuaneVelProjectNode.ChangeState
			{
			get
				{
				return m_ChangeState;
				}
			}

		/// <summary>
		/// callback event, called when the change state of the node is changed
		/// </summary>
		event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.ChangeStateEvent
			{
			add
				{
				lock (this)
					{ 
					m_ChangeStateEvent += value;
					}
				}
			remove
				{
				lock (this)
					{ 
					m_ChangeStateEvent -= value;
					}
				}
			}

		/// <summary>
		/// access to the project node comment
		/// </summary>
		string IQuaneVelProjectNode.Comment
				{
			get
				{
				return m_Comment;
				}
			}

		/// <summary>
		/// callback event, called when the comment of the node is changed
		/// </summary>
		event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.CommentEvent
			{
			add
				{
				lock (this)
					{ 
					m_CommentEvent += value;
					}
				}
			remove
				{
				lock (this)
					{ 
					m_CommentEvent -= value;
					}
				}
			}

		/// <summary>
		/// access to the creation date of the project node
		/// </summary>
		DateTime IQuaneVelProjectNode.CreationDate
			{
			get
				{
				return m_CreationDate;
				}
			}

		/// <summary>
		/// access to the set of data supported by the device
		/// </summary>
		QuaneVelDatasetFormat IQuaneVelProjectNode.DataSetFormat
			{
			get
				{
				return m_PersistentDatasetFormat;
				}
			}

		/// <summary>
		/// access to the device change state
		/// </summary>
		QuaneVelEnumDeviceChangeState IQuaneVelProjectNode.DeviceChangeState
			{
			get
				{
				return m_DeviceChangeState;
				}
			}

		/// <summary>
		/// callback event, called when the device change state of the node is changed
		/// </summary>
		event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.DeviceChangeStateEvent
			{
			add
				{
				lock (this)
					{
					m_DeviceChangeStateEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_DeviceChangeStateEvent -= value;
					}
				}
			}

		/// <summary>
		/// access to the device name
		/// </summary>
		string IQuaneVelProjectNode.DeviceName
			{
			get
				{
				return m_DeviceName;
				}
			}

		/// <summary>
		/// callback event, called when the device name of the node is changed
		/// </summary>
		event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.DeviceNameEvent
			{
			add
				{
				lock (this)
					{
					m_DeviceNameEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_DeviceNameEvent -= value;
					}
				}
			}

		/// <summary>
		/// the action of the asynchronous operation ForceLoad
		/// </summary>
		/// <param name="obj">action parameter object</param>
		private void ActionForceLoad(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameter ParaList = (ActionParameter)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				bool ParaSuccess = false;

				//--- listing of executable statements

				// issues the event for loading the object, but ignores his result
				try
				{
					ParaSuccess = true;
				}
				catch (Exception e)
				{
					ParaException = e;
				}

				//--- throw event
				EventHandler<QuaneVelEventActionBaseArgs> Event = m_ForceLoadEvent;
				if (Event != null)
				{
					Event(this, new QuaneVelEventActionBaseArgs(ParaList.InvokeId, ParaSuccess, ParaException));
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaSuccess, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// begin the asynchronous operation ForceLoad
		/// </summary>
		/// <param name="invokeid">the id by which the event is invoked, empty string if not invoked by MethodHandler</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNode.BeginForceLoad(string invokeid, AsyncCallback callback, object state)
			{
				return AsyncResultFactory.StartAction(new ActionParameter(new AsyncResult<bool>(callback, state), invokeid), ActionForceLoad);
			}

		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>returns True, if successfull; False, otherwise.</returns>
		bool IQuaneVelProjectNode.EndForceLoad(IAsyncResult asyncResult)
			{
				return AsyncResultFactory.EndActionBool(asyncResult);
			}

		/// <summary>
		/// callback event of the asynchronous operation ForceLoad
		/// </summary>
		event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelProjectNode.ForceLoadEvent
			{
			add
				{
				lock (this)
					{
					m_ForceLoadEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_ForceLoadEvent -= value;
					}
				}
			}

		/// <summary>
		/// action method get the menu for this project node
		/// </summary>
		/// <param name="state">action parameter</param>
		private void ActionGetMenu(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameterResult1<QuaneVelEnumMenuTyp> ParaList = (ActionParameterResult1<QuaneVelEnumMenuTyp>)state;
				AsyncResult<ReadOnlyCollection<QuaneVelMenuItem>> ParaAsyncResult = (AsyncResult<ReadOnlyCollection<QuaneVelMenuItem>>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				List<QuaneVelMenuItem> ParaMenuList = null;


				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else if (ParaMenuList != null) 
				{
					ParaAsyncResult.SetAsCompleted(ParaMenuList.AsReadOnly(), false);
				}
                else
                {
					// Completed result parameter explizit setting to null
					ParaAsyncResult.SetAsCompleted(null, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// begin get a list of menu items which can be used by the client
		/// </summary>
		/// <param name="invokeid">the id by which the event is invoked, empty string if not invoked by MethodHandler</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNode.BeginGetMenu(QuaneVelEnumMenuTyp type, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameterResult1<QuaneVelEnumMenuTyp>(new AsyncResult<ReadOnlyCollection<QuaneVelMenuItem>>(callback, state), "", type), ActionGetMenu);
		}

		/// <summary>
		/// returns the requested informations, if finished
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>the list of menu items if successful</returns>
		ReadOnlyCollection<QuaneVelMenuItem> IQuaneVelProjectNode.EndGetMenu(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndAction<ReadOnlyCollection<QuaneVelMenuItem>>(asyncResult);
		}

		/// <summary>
		/// callback event of the asynchronous operation GetMenu
		/// </summary>
		event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.MenuChangedEvent
			{
			add
				{
				lock (this)
					{
					m_MenuChangedEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_MenuChangedEvent -= value;
					}
				}
			}

		/// <summary>
		/// action method get the object pointer for this project node
		/// </summary>
		/// <param name="state">action parameter</param>
		private void ActionGetObjectPointer(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameter ParaList = (ActionParameter)state;
				AsyncResult<object> ParaAsyncResult = (AsyncResult<object>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				object ParaPointer = null;

				//--- throw event
				EventHandler<QuaneVelEventActionObjectArgs> Event = m_GetObjectPointerEvent;
				if (Event != null)
				{
					Event(this, new QuaneVelEventActionObjectArgs(ParaList.InvokeId, (ParaPointer != null), ParaException, ParaPointer));
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else 
				{
					ParaAsyncResult.SetAsCompleted(ParaPointer, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// begin the operation GetObjectPointer
		/// </summary>
		/// <param name="invokeid">the id by which the event is invoked, empty string if not invoked by MethodHandler</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNode.BeginGetObjectPointer(string invokeid, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameter(new AsyncResult<object>(callback, state), invokeid), ActionGetObjectPointer);
		}

		/// <summary>
		/// finishes the function GetObjectPointer
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>object reference if function succeeded, or null, if function failed</returns>
		object IQuaneVelProjectNode.EndGetObjectPointer(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndAction<object>(asyncResult);
		}

		/// <summary>
		/// callback event of the asynchronous operation GetObjectPointer
		/// </summary>
		event EventHandler<QuaneVelEventActionObjectArgs> IQuaneVelProjectNode.GetObjectPointerEvent
			{
			add
				{
				lock (this)
					{
					m_GetObjectPointerEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_GetObjectPointerEvent -= value;
					}
				}
			}

		/// <summary>
		/// action method
		///
		/// Task priority for device: not needed (optional)
		/// </summary>
		/// <param name="state">action parameter</param>
		private void ActionGetPersistentData(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameterResult1<IQuaneVelDescriptor> ParaList = (ActionParameterResult1<IQuaneVelDescriptor>)state;
				AsyncResult<string> ParaAsyncResult = (AsyncResult<string>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				string ParaStr = "";

				//--- listing of executable statements
				try
				{
					// An unknown descriptor id yields an empty string, not an error. The event
					// then reports failure, because success means a non-empty value.
					if (m_PersDataCol.TryGetValue(ParaList.Result1.Id, out ParaStr) == false)
					{
						ParaStr = "";
					}
				}
				catch (Exception e)
				{
					ParaException = e;
				}

				//--- throw event
				EventHandler<QuaneVelEventActionPersistentDataArgs> Event = m_GetPersistentDataEvent;
				if (Event != null)
				{
					Event(this, new QuaneVelEventActionPersistentDataArgs(ParaList.InvokeId, (string.IsNullOrEmpty(ParaStr) == false), ParaException, ParaStr));
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaStr, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// start reading the persistent data from device
		/// </summary>
		/// <param name="invokeid">the id by which the event is invoked, empty string if not invoked by MethodHandler</param>
		/// <param name="Descriptor">indicates, wich data are to get</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		IAsyncResult IQuaneVelNodePersistentData.BeginGetPersistentData(string invokeid, IQuaneVelDescriptor Descriptor, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameterResult1<IQuaneVelDescriptor>(new AsyncResult<string>(callback, state), invokeid, Descriptor), ActionGetPersistentData);
		}

		/// <summary>
		/// returns data interpreted as a string; data given in IQuaneVelNodePersistentData.BeginGetPersistentData
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>string with information if successfull; empty string otherwise</returns>
		string IQuaneVelNodePersistentData.EndGetPersistentData(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionString(asyncResult);
		}

		/// <summary>
		/// callback event of the asynchronous operation GetPersistentData
		/// </summary>
		event EventHandler<QuaneVelEventActionPersistentDataArgs> IQuaneVelNodePersistentData.GetPersistentDataEvent
			{
			add
				{
				lock (this)
					{
					m_GetPersistentDataEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_GetPersistentDataEvent -= value;
					}
				}
			}

		/// <summary>
		/// action method
		/// </summary>
		/// <param name="state">action parameter</param>
		private void ActionGetPrintStream(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameterResult2<QuaneVelEnumUserinterfaceType, string> ParaList = (ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>)state;
				AsyncResult<string> ParaAsyncResult = (AsyncResult<string>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				string ParaStream = "";

				//--- throw event
				EventHandler<QuaneVelEventActionPrintStreamArgs> Event = m_GetPrintStreamEvent;
				if (Event != null)
				{
					Event(this, new QuaneVelEventActionPrintStreamArgs(ParaList.InvokeId, (string.IsNullOrEmpty(ParaStream) == false), ParaException, ParaStream));
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaStream, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// Gets the printstream associated with the user interface.
		/// </summary>
		/// <param name="invokeid">the id by which the event is invoked, empty string if not invoked by MethodHandler</param>
		/// <param name="uityp">type of user interface for which data are requested</param>
		/// <param name="typinfo">type specific information</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNode.BeginGetPrintStream(string invokeid, QuaneVelEnumUserinterfaceType type, string typinfo, AsyncCallback callback, object state)
		{
			return AsyncResultFactory.StartAction(new ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>(new AsyncResult<string>(callback, state), invokeid, type, typinfo), ActionGetPrintStream);
		}

		/// <summary>
		/// Gets the printstream associated with the user interface.
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>the requested printstream in a string, empty string if failed</returns>
		string IQuaneVelProjectNode.EndGetPrintStream(IAsyncResult asyncResult)
        {
			return AsyncResultFactory.EndActionString(asyncResult);
		}

		/// <summary>
		/// callback event of the asynchronous operation GetPrintStream
		/// </summary>
		event EventHandler<QuaneVelEventActionPrintStreamArgs> IQuaneVelProjectNode.GetPrintStreamEvent
			{
			add
				{
				lock (this)
					{
					m_GetPrintStreamEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_GetPrintStreamEvent -= value;
					}
				}
			}

		/// <summary>
		/// access to the icon
		/// </summary>
		Icon IQuaneVelProjectNode.Icon
			{
			get
				{
				return m_Icon;
				}
			}

		/// <summary>
		/// callback event, called when the icon of the node is changed
		/// </summary>
		event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.IconEvent
			{
			add
				{
				lock (this)
					{
					m_IconEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_IconEvent -= value;
					}
				}
			}

		/// <summary>
		/// True, if node is produced and loaded in PCT (This does not necessarily mean, that an instance is allocated.)
		/// </summary>
		bool IQuaneVelProjectNode.Loaded
			{
			get
				{
				// A channel node always reports itself as loaded.
				return true;
				}
			}

		/// <summary>
		/// callback event, called when the loaded information of the node is changed
		/// </summary>
		event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.LoadedEvent
			{
			add
				{
				lock (this)
					{
					m_LoadedEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_LoadedEvent -= value;
					}
				}
			}

		/// <summary>
		/// access to the project node type
		/// </summary>
		QuaneVelEnumProjectNodeTyp IQuaneVelProjectNode.NodeTyp
			{
			get
				{
				return QuaneVelEnumProjectNodeTyp.Channel;
				}
			}

		/// <summary>
		/// access to the project node online state
		/// </summary>
		QuaneVelEnumNodeOnlineState IQuaneVelProjectNode.OnlineState
			{
			get
				{
				return m_OnlineState;
				}
			}

		/// <summary>
		/// callback event, called when the online state of the node is changed
		/// </summary>
		event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.OnlineStateEvent
			{
			add
				{
				lock (this)
					{
					m_OnlineStateEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_OnlineStateEvent -= value;
					}
				}
			}

		/// <summary>
		/// access to the list of parent nodes, or an empty list, if none
		/// Note: Returned list is static. Changes in the node are not reflected in the returned list.
		/// </summary>
		ReadOnlyCollection<IQuaneVelProjectNode> IQuaneVelProjectNode.Parents
			{
			get
				{
				List<IQuaneVelProjectNode> ParentList = null;

				if (m_ParentCol != null)
					{
					// Parents returns a snapshot copy; later changes to the node do not show in
					// it.
					ParentList = new List<IQuaneVelProjectNode>(m_ParentCol);
					}
				else
					{
					ParentList = new List<IQuaneVelProjectNode>();
					}

				return ParentList.AsReadOnly();
				}
			}

		/// <summary>
		/// access to the project node state
		/// </summary>
		QuaneVelEnumProjectNodeState IQuaneVelProjectNode.ProjectNodeState
			{
			get
				{
					return QuaneVelEnumProjectNodeState.HasNone;
				}
			}

		/// <summary>
		/// callback event, called when the project node state of the node is changed
		/// </summary>
		event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.ProjectNodeStateEvent
			{
			add
				{
				lock (this)
					{
					m_ProjectNodeStateEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_ProjectNodeStateEvent -= value;
					}
				}
			}

		/// <summary>
		/// the action of the asynchronous operation QuaneVelProjectNode.ReleaseObjectPointer
		/// </summary>
		/// <param name="obj">action parameter object</param>
		private void ActionReleaseObjectPointer(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameter ParaList = (ActionParameter)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				bool ParaSuccess = false;

				//--- listing of executable statements
				try
				{
					ParaSuccess = true;
				}
				catch (Exception e)
				{
					ParaException = e;
				}

				//--- throw event
				EventHandler<QuaneVelEventActionBaseArgs> Event = m_ReleaseObjectPointerEvent;
				if (Event != null)
				{
					Event(this, new QuaneVelEventActionBaseArgs(ParaList.InvokeId, ParaSuccess, ParaException));
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaSuccess, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// begin the operation ReleaseObjectPointer
		/// </summary>
		/// <param name="invokeid">the id by which the event is invoked, empty string if not invoked by MethodHandler</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNode.BeginReleaseObjectPointer(string invokeid, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameter(new AsyncResult<bool>(callback, state), invokeid), ActionReleaseObjectPointer);
		}

		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>returns True, if successfull; False, otherwise.</returns>
		bool IQuaneVelProjectNode.EndReleaseObjectPointer(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionBool(asyncResult);
		}

		/// <summary>
		/// callback event of the asynchronous operation ReleaseObjectPointer
		/// </summary>
		event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelProjectNode.ReleaseObjectPointerEvent
			{
			add
				{
				lock (this)
					{
					m_ReleaseObjectPointerEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_ReleaseObjectPointerEvent -= value;
					}
				}
			}

		/// <summary>
		/// the action of the asynchronous operation RemoveObjectCallbackObserver
		/// </summary>
		/// <param name="obj">action parameter object</param>
		private void ActionRemoveObjectCallbackObserver(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameterResult1<object> ParaList = (ActionParameterResult1<object>)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				bool ParaSuccess = false;

				//--- throw event
				EventHandler<QuaneVelEventActionBaseArgs> Event = m_RemoveObjectCallbackObserverEvent;
				if (Event != null)
				{
					Event(this, new QuaneVelEventActionBaseArgs(ParaList.InvokeId, ParaSuccess, ParaException));
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaSuccess, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// the observer with his id can be removes later from the observer collection of the object
		/// </summary>
		/// <param name="invokeid">the id by which the event is invoked, empty string if not invoked by MethodHandler</param>
		/// <param name="observer">the object of the observer which is calling this method</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNode.BeginRemoveObjectCallbackObserver(string invokeid, object observer, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameterResult1<object>(new AsyncResult<bool>(callback, state), invokeid, observer), ActionRemoveObjectCallbackObserver);
		}

		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>returns True, if successfull; False, otherwise.</returns>
		bool IQuaneVelProjectNode.EndRemoveObjectCallbackObserver(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionBool(asyncResult);
		}

		/// <summary>
		/// callback event of the asynchronous operation RemoveObjectCallbackObserver
		/// </summary>
		event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelProjectNode.RemoveObjectCallbackObserverEvent
			{
			add
				{
				lock (this)
					{
					m_RemoveObjectCallbackObserverEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_RemoveObjectCallbackObserverEvent -= value;
					}
				}
			}

		/// <summary>
		/// action method set the persistent data
		/// </summary>
		/// <param name="state">action parameter</param>
		private void ActionSetPersistentData(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				bool Success = false;
				ActionParameterResult2<IQuaneVelDescriptor, string> ParaList = (ActionParameterResult2<IQuaneVelDescriptor, string>)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;

				//--- listing of executable statements
				try
				{
					lock (m_PersDataCol)
					{
						// modify value
						if (m_PersDataCol.ContainsKey(ParaList.Result1.Id))
						{
							m_PersDataCol.Remove(ParaList.Result1.Id);
						}
						m_PersDataCol.Add(ParaList.Result1.Id, ParaList.Result2);
					}

					// Inform all observers, that the project was changed
					m_PWDOInt.PWBO.Project.BeginTriggerProjectChange(clsGuid.GetGuid(false), null, null);

					// Success is reported only after the project change was triggered without
					// throwing.
					Success = true;
				}
				catch (Exception e)
				{
					ParaException = e;
				}

				//--- throw event
				EventHandler<QuaneVelEventActionBaseArgs> Event = m_SetPersistentDataEvent;
				if (Event != null)
				{
					Event(this, new QuaneVelEventActionBaseArgs(ParaList.InvokeId, Success, ParaException));
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(Success, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// starts sending persistent data to the device
		/// </summary>
		/// <param name="invokeid">the id by which the event is invoked, empty string if not invoked by MethodHandler</param>
		/// <param name="pdata">The persistent data to save in device.</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		IAsyncResult IQuaneVelNodePersistentData.BeginSetPersistentData(string invokeid, IQuaneVelDescriptor Descriptor, string data, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameterResult2<IQuaneVelDescriptor, string>(new AsyncResult<bool>(callback, state), invokeid, Descriptor, data), ActionSetPersistentData);
		}

		/// <summary>
		/// returns the result of BeginSetPersistentData
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>true if successfull; false otherwise</returns>
		bool IQuaneVelNodePersistentData.EndSetPersistentData(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionBool(asyncResult);
		}

		/// <summary>
		/// callback event of the asynchronous operation SetPersistentData
		/// </summary>
		event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelNodePersistentData.SetPersistentDataEvent
			{
			add
				{
				lock (this)
					{
					m_SetPersistentDataEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_SetPersistentDataEvent -= value;
					}
				}
			}

		/// <summary>
		/// Sets the address of a child.
		/// If the child accepts the new address, setting of the new address to the device should begin.
		/// If the PACT is again online, the description in the device might change to an automatic address.
		/// </summary>
		/// <param name="childsystemtag">the system tag of the child which address should be set</param>
		/// <param name="addressinfo">optional object with information about the address</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNode.BeginSetChildAddress(string childsystemtag, object addressinfo, AsyncCallback callback, object state)
			{
				// address change is not supported, therefore return null
				return null;
			}

		/// <summary>
		/// returns the result of BeginSetChildAddress
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>true if successfull; false otherwise</returns>
		bool IQuaneVelProjectNode.EndSetChildAddress(IAsyncResult asyncResult)
			{
				// Address changes are not supported, so this is always false.
				return false;
			}

		/// <summary>
		/// action method set the sortkey of the project node
		/// </summary>
		/// <param name="state">action parameter</param>
		private void ActionSetSortKey(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				bool Success = false;
				ActionParameterResult1<string> ParaList = (ActionParameterResult1<string>)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;

				//--- listing of executable statements
				// not supported by channel node

				//--- throw event
				EventHandler<QuaneVelEventActionBaseArgs> Event = m_SetSortKeyEvent;
				if (Event != null)
				{
					Event(this, new QuaneVelEventActionBaseArgs(ParaList.InvokeId, Success, ParaException));
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(Success, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// sets a sortkey for the project node
		/// Note: The sortkey is different for two nodes that are children of the same parent. But it can be the same if the parents are different.
		/// </summary>
		/// <param name="invokeid">the id by which the event is invoked, empty string if not invoked by MethodHandler</param>
		/// <param name="sortkey">the new sortkey of the project node</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNode.BeginSetSortKey(string invokeid, string sortkey, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameterResult1<string>(new AsyncResult<bool>(callback, state), invokeid, sortkey), ActionSetSortKey);
		}

		/// <summary>
		/// returns the result of BeginSetSortKey
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>true if successfull; false otherwise</returns>
		bool IQuaneVelProjectNode.EndSetSortKey(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionBool(asyncResult);
		}

		/// <summary>
		/// callback event of the asynchronous operation SetSortKey
		/// </summary>
		event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelProjectNode.SetSortKeyEvent
			{
			add
				{
				lock (this)
					{ 
					m_SetSortKeyEvent += value;
					}
				}
			remove
				{
				lock (this)
					{ 
					m_SetSortKeyEvent -= value;
					}
				}
			}

		/// <summary>
		/// action method set the tagname of the project node
		/// </summary>
		/// <param name="state">action parameter</param>
		private void ActionSetTagname(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				bool Success = false;
				ActionParameterResult1<string> ParaList = (ActionParameterResult1<string>)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;

				//--- listing of executable statements
				// not supported by channel node
				// The tag name set e.g. by the user in PCT stays as it was.

				//--- throw event
				EventHandler<QuaneVelEventActionBaseArgs> Event = m_SetTagnameEvent;
				if (Event != null)
				{
					Event(this, new QuaneVelEventActionBaseArgs(ParaList.InvokeId, Success, ParaException));
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(Success, false);
				}
				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// sets a normally unique tagname (541) for the project node
		/// Note: The Sub-Module calls this method automatically when a new node is about to be inserted. Therefore the plaintext for the tag must be from the dtm_ui.dll.
		/// </summary>
		/// <param name="invokeid">the id by which the event is invoked, empty string if not invoked by MethodHandler</param>
		/// <param name="tagname">the new tagname of the project node</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNode.BeginSetTagname(string invokeid, string tagname, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameterResult1<string>(new AsyncResult<bool>(callback, state), invokeid, tagname), ActionSetTagname);
		}

		/// <summary>
		/// returns the result of BeginSetTagname
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>true if successfull; false otherwise</returns>
		bool IQuaneVelProjectNode.EndSetTagname(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionBool(asyncResult);
		}

		/// <summary>
		/// callback event of the asynchronous operation SetTagname
		/// </summary>
		event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelProjectNode.SetTagnameEvent
			{
			add
				{
				lock (this)
					{ 
					m_SetTagnameEvent += value;
					}
				}
			remove
				{
				lock (this)
					{ 
					m_SetTagnameEvent -= value;
					}
				}
			}

		/// <summary>
		/// action method set the visibility of the project node
		/// </summary>
		/// <param name="state">action parameter</param>
		private void ActionSetVisible(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				bool Success = false;
				ActionParameterResult1<bool> ParaList = (ActionParameterResult1<bool>)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;

				//--- listing of executable statements
				try
				{
					// set new visible value
					if (m_Visible != ParaList.Result1)
						{
						// The visible event fires only on an actual change. Setting the current
						// value still succeeds silently.
						m_Visible = ParaList.Result1;
						EventHandler<QuaneVelEventBaseArgs> Event = m_VisibleEvent;
						if (Event != null)
							{
							Event(this, new QuaneVelEventBaseArgs());
							}
						}

					Success = true;
				}
				catch (Exception e)
				{
					ParaException = e;
				}

				//--- throw event
				EventHandler<QuaneVelEventActionBaseArgs> Event2 = m_SetVisibleEvent;
				if (Event2 != null)
				{
					Event2(this, new QuaneVelEventActionBaseArgs(ParaList.InvokeId, Success, ParaException));
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(Success, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// sets the visibility of the project node to visible or invisible
		/// </summary>
		/// <param name="invokeid">the id by which the event is invoked, empty string if not invoked by MethodHandler</param>
		/// <param name="visible">the new visibility state of the project node</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNode.BeginSetVisible(string invokeid, bool visible, AsyncCallback callback, object state)
			{
				//--- return AsyncResult object
				return AsyncResultFactory.StartAction(new ActionParameterResult1<bool>(new AsyncResult<bool>(callback, state), invokeid, visible), ActionSetVisible);
			}

		/// <summary>
		/// returns the result of BeginSetVisible
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>true if successfull; false otherwise</returns>
		bool IQuaneVelProjectNode.EndSetVisible(IAsyncResult asyncResult)
			{
				return AsyncResultFactory.EndActionBool(asyncResult);
			}

		/// <summary>
		/// callback event of the asynchronous operation SetVisible
		/// </summary>
		event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelProjectNode.SetVisibleEvent
			{
			add
				{
				lock (this)
					{ 
					m_SetVisibleEvent += value;
					}
				}
			remove
				{
				lock (this)
					{ 
					m_SetVisibleEvent -= value;
					}
				}
			}

		/// <summary>
		/// access to the sortkey of the project node
		/// </summary>
		string IQuaneVelProjectNode.SortKey
				{
			get
				{
				return m_SortKey;
				}
			}

		/// <summary>
		/// callback event, called when the sortkey of the node is changed
		/// </summary>
		event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.SortKeyEvent
			{
			add
				{
				lock (this)
					{
					m_SortKeyEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_SortKeyEvent -= value;
					}
				}
			}

		/// <summary>
		/// access to the tag name of the project node
		/// </summary>
		string IQuaneVelProjectNode.Tagname
				{
			get
				{
				return m_Tagname;
				}
			}

		/// <summary>
		/// callback event, called when the tagname of the node is changed
		/// </summary>
		event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.TagnameEvent
			{
			add
				{
				lock (this)
					{
					m_TagnameEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_TagnameEvent -= value;
					}
				}
			}

		/// <summary>
		/// access to the visibility of the project node
		/// </summary>
		bool IQuaneVelProjectNode.Visible
				{
			get
				{
				return m_Visible;
				}
			}

		/// <summary>
		/// callback event, called when the visiblity of the node is changed
		/// </summary>
		event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.VisibleEvent
			{
			add
				{
				lock (this)
					{
					m_VisibleEvent += value;
					}
				}
			remove
				{
				lock (this)
					{
					m_VisibleEvent -= value;
					}
				}
			}

		#endregion

		#region implementation IQuaneVelProjectNodeInt

		/// <summary>
		/// action method for AddChildValid
		/// </summary>
		/// <param name="state">action parameter implementing realtime out-handling</param>
		private void ActionAddChildValid(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameterResult1<IQuaneVelCatalogueNode> ParaList = (ActionParameterResult1<IQuaneVelCatalogueNode>)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				bool ParaSuccess = false;

				//--- listing of executable statements
				try
				{
					// Any child is accepted; there is no check on the catalogue node.
					ParaSuccess = true;
				}
				catch (Exception e)
				{
					ParaException = e;
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaSuccess, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <param name="node">catalogue node of the child which to add</param>
		/// <returns>if successful the IAsyncResult interface for the synchronization, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNodeInt.BeginAddChildValid(IQuaneVelCatalogueNode node, AsyncCallback callback, object state)
			{
				return AsyncResultFactory.StartAction(new ActionParameterResult1<IQuaneVelCatalogueNode>(new AsyncResult<bool>(callback, state), "", node), ActionAddChildValid);
			}

		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>returns true if successful, false otherwise</returns>
		bool IQuaneVelProjectNodeInt.EndAddChildValid(IAsyncResult asyncResult)
			{
				return AsyncResultFactory.EndActionBool(asyncResult);
			}

		/// <summary>
		/// cancels an asynchronous download operation which was not finished in time
		/// </summary>
		bool IQuaneVelProjectNodeInt.CancelDownload(IAsyncResult asyncResult)
		{
			bool retVal = false;
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}

			//--- return value
			return retVal;
		}

		/// <summary>
		/// cancels an asynchronous upload operation which was not finished in time
		/// </summary>
		bool IQuaneVelProjectNodeInt.CancelUpload(IAsyncResult asyncResult)
		{
			bool retVal = false;
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}

			//--- return value
			return retVal;
		}

		/// <summary>
		/// connects to the device
		/// </summary>
		/// <param name="verbose">allows popping up messagebox to confirm the operation</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>if successful the IAsyncResult interface for the synchronization, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNodeInt.BeginConnect(bool verbose, AsyncCallback callback, object state)
		{
			return AsyncResultFactory.StartAction(new ActionParameter(new AsyncResult<bool>(callback, state), ""), ActionConnect);
		}

		/// <summary>
		/// action method for connect
		/// </summary>
		/// <param name="state">action parameter implementing realtime out-handling</param>
		private void ActionConnect(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameter ParaList = (ActionParameter)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				bool ParaSuccess = false;

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaSuccess, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// waits for completion of the method BeginConnect
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>true, if the device is connected to the channel node</returns>
		bool IQuaneVelProjectNodeInt.EndConnect(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionBool(asyncResult);
		}

		/// <summary>
		/// access to the database- and user interface-handling object
		/// </summary>
		IQuaneVelDeviceInt IQuaneVelProjectNodeInt.DeviceObject
		{
			get
			{
				return m_PWDO;
			}
		}

		/// <summary>
		/// action method to begin disconnect the device node from the corresponding device
		/// </summary>
		/// <param name="state">action parameter implementing realtime out-handling</param>
		private void ActionDisconnect(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameterResult1<bool> ParaList = (ActionParameterResult1<bool>)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				bool ParaSuccess = false;

				//--- set result and notify caller, that the method is finished
				if ((ParaSuccess == false) && (ParaAsyncResult.IsCompleted == false))
				{
					if (ParaException != null)
					{
						ParaAsyncResult.SetAsCompleted(ParaException, false);
					}
					else
					{
						ParaAsyncResult.SetAsCompleted(ParaSuccess, false);
					}
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// disconnects the device node from the corresponding device (this overrules limitations to close the online connection to the device)
		/// </summary>
		/// <param name="force">allows popping up messagebox to confirm the operation</param>
		/// <param name="verbose">allows popping up messagebox to confirm the operation</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>returns the IAsyncResult interface for the synchronization if the request is accepted, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNodeInt.BeginDisconnect(bool force, bool verbose, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameterResult1<bool>(new AsyncResult<bool>(callback, state), "", force), ActionDisconnect);
		}

		/// <summary>
		/// waits for completion of the method BeginDisconnect
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>returns true, if the communication is stopped successfully</returns>
		bool IQuaneVelProjectNodeInt.EndDisconnect(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionBool(asyncResult);
		}

		/// <summary>
		/// action method to begin download of device data from a device
		/// </summary>
		/// <param name="state">action parameter implementing realtime out-handling</param>
		private void ActionDownload(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameter ParaList = (ActionParameter)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				bool ParaSuccess = false;

				//--- set result and notify caller, that the method is finished
				if ((ParaSuccess == false) && (ParaAsyncResult.IsCompleted == false))
				{
					if (ParaException != null)
					{
						ParaAsyncResult.SetAsCompleted(ParaException, false);
					}
					else
					{
						ParaAsyncResult.SetAsCompleted(ParaSuccess, false);
					}
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// downloads all device data from a device to the device node
		/// </summary>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>if successful the IAsyncResult interface for the synchronization, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNodeInt.BeginDownload(AsyncCallback callback, object state)
		{
			return AsyncResultFactory.StartAction(new ActionParameter(new AsyncResult<bool>(callback, state), ""), ActionDownload);
		}

		/// <summary>
		/// waits for completion of the method BeginDownload
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>returns true, if the device node data are initialized with the device data</returns>
		bool IQuaneVelProjectNodeInt.EndDownload(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionBool(asyncResult);
		}


		/// <summary>
		/// asks a device(Cluster) if a function is available
		/// </summary>
		/// <param name="typ">function type of device</param>
		/// <returns>
		/// True if function is available
		/// False if function not available
		/// </returns>
		bool IQuaneVelProjectNodeInt.FunctionAvailable(PWID.Intern.Enumerations.QuaneVelEnumNodeFunction typ)
		{
			bool retVal = false;
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- listing of executable statements
				switch (typ)
				{
				// Only the project and plug-in functions are reported as available; every other
				// function is refused.
				case PWID.Intern.Enumerations.QuaneVelEnumNodeFunction.QuaneVelProject:
				case PWID.Intern.Enumerations.QuaneVelEnumNodeFunction.QuaneVelPlugIn:
					retVal = true;
					break;

				default:
					retVal = false;
					break;
				}

				//--- Tracing
				PWDebug.TraceOut(null);

			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}

			//--- return value
			return retVal;
		}

		/// <summary>
		/// action method for GetPersistentData
		/// </summary>
		/// <param name="state">action parameter implementing realtime out-handling</param>
		private void ActionGetPersistentDataInt(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameterResult1<bool> ParaList = (ActionParameterResult1<bool>)state;
				AsyncResult<IQuaneVelPersistentDataItem> ParaAsyncResult = (AsyncResult<IQuaneVelPersistentDataItem>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				IQuaneVelPersistentDataItem ParaItem = null;

				//--- listing of executable statements
				try
				{
					// Clearing the flags here sets NOCHANGE directly, without raising the
					// change-state event. The caller is expected to store the returned data.
					if (ParaList.Result1 == true)
					{
						//get the changed and stored data from device - retrieve
						m_CommentChanged = false;
						m_PersistentDataChanged = false;
						m_ChangeState = QuaneVelEnumNodeChangeState.NOCHANGE;
					}

					// A clone is returned, so the caller's edits do not change this node's record.
					// A node whose record was never created makes Clone throw, and that exception
					// becomes the result.
					ParaItem = m_PersistentDataItem.Clone();
				}
				catch (Exception e)
				{
					ParaException = e;
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaItem, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <param name="resetchangedflag">indicates if changed flag of properties should be reset</param>
		/// <returns>returns the IAsyncResult interface for the synchronization</returns>
		IAsyncResult IQuaneVelProjectNodeInt.BeginGetPersistentData(bool resetchangedflag, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameterResult1<bool>(new AsyncResult<IQuaneVelPersistentDataItem>(callback, state), "", resetchangedflag), ActionGetPersistentDataInt);
		}

		/// <summary>
		/// returns the storable persistent data list
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>protocol dependant data</returns>
		IQuaneVelPersistentDataItem IQuaneVelProjectNodeInt.EndGetPersistentData(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndAction<IQuaneVelPersistentDataItem>(asyncResult);
		}

		/// <summary>
		/// action method for GetWindowControl
		/// </summary>
		/// <param name="state">action parameter implementing realtime out-handling</param>
		private void ActionGetWindowControl(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameterResult2<QuaneVelEnumUserinterfaceType, string> ParaList = (ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>)state;
				AsyncResult<IQuaneVelControl> ParaAsyncResult = (AsyncResult<IQuaneVelControl>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				IQuaneVelControl ParaControl = null;

				//--- listing of executable statements
				// NOTE: This client object does not provide a Windows user interface.

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaControl, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <param name="uityp">the requested user interface type</param>
		/// <param name="typinfo">the type specific information</param>
		/// <returns>returns the IAsyncResult interface for the synchronization</returns>
		IAsyncResult IQuaneVelProjectNodeInt.BeginGetWindowControl(QuaneVelEnumUserinterfaceType uityp, string typinfo, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>(new AsyncResult<IQuaneVelControl>(callback, state), "", uityp, typinfo), ActionGetWindowControl, m_PWDOInt.PWPOUiKernel.GUIThreadInvoker);
		}

		/// <summary>
		/// returns the windows control or null, if not possible
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>the requested user interface if successfull or null if failed</returns>
		IQuaneVelControl IQuaneVelProjectNodeInt.EndGetWindowControl(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndAction<IQuaneVelControl>(asyncResult);
		}

		/// <summary>
		/// action method for OnAddChild
		/// </summary>
		/// <param name="state">action parameter implementing realtime out-handling</param>
		private void ActionOnAddChild(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameterResult1<IQuaneVelProjectNode> ParaList = (ActionParameterResult1<IQuaneVelProjectNode>)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				bool ParaSuccess = false;

				//--- listing of executable statements
				try
				{
					// After disposal, children are neither added nor removed, and the result is
					// false instead of an exception.
					if (!this.IsDisposed)
					{
						lock (m_ChildrenCol)
						{
							m_ChildrenCol.Add(ParaList.Result1);
						}

						ParaSuccess = true;
					}
				}
				catch (Exception e)
				{
					ParaException = e;
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaSuccess, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <param name="node">the added project node</param>
		/// <returns>returns the IAsyncResult interface for the synchronization</returns>
		IAsyncResult IQuaneVelProjectNodeInt.BeginOnAddChild(IQuaneVelProjectNode node, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameterResult1<IQuaneVelProjectNode>(new AsyncResult<bool>(callback, state), "", node), ActionOnAddChild);
		}

		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		void IQuaneVelProjectNodeInt.EndOnAddChild(IAsyncResult asyncResult)
		{
			AsyncResultFactory.EndActionBool(asyncResult);
		}

		/// <summary>
		/// action method for ActionOnRemoveChild
		/// </summary>
		/// <param name="state">action parameter implementing realtime out-handling</param>
		private void ActionOnRemoveChild(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameterResult1<IQuaneVelProjectNode> ParaList = (ActionParameterResult1<IQuaneVelProjectNode>)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				bool ParaSuccess = false;

				//--- listing of executable statements
				try
				{
					if (!this.IsDisposed)
					{
						lock (m_ChildrenCol)
						{
							m_ChildrenCol.Remove(ParaList.Result1);
						}

						ParaSuccess = true;
					}
				}
				catch (Exception e)
				{
					ParaException = e;
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaSuccess, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <param name="node">the listed project node</param>
		/// <returns>returns the IAsyncResult interface for the synchronization</returns>
		IAsyncResult IQuaneVelProjectNodeInt.BeginOnRemoveChild(IQuaneVelProjectNode node, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameterResult1<IQuaneVelProjectNode>(new AsyncResult<bool>(callback, state), "", node), ActionOnRemoveChild);
		}

		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		void IQuaneVelProjectNodeInt.EndOnRemoveChild(IAsyncResult asyncResult)
		{
			AsyncResultFactory.EndActionBool(asyncResult);
		}

		/// <summary>
		/// action method for IACTwareProjectNodeInt.RemoveChildValid
		/// </summary>
		/// <param name="state">action parameter implementing realtime out-handling</param>
		private void ActionRemoveChildValid(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameterResult1<IQuaneVelProjectNode> ParaList = (ActionParameterResult1<IQuaneVelProjectNode>)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				bool ParaSuccess = false;

				//--- listing of executable statements
				try
				{
					ParaSuccess = true;
				}
				catch (Exception e)
				{
					ParaException = e;
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaSuccess, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <param name="node">catalogue node of the child which to remove</param>
		/// <returns>returns the IAsyncResult interface for the synchronization</returns>
		IAsyncResult IQuaneVelProjectNodeInt.BeginRemoveChildValid(IQuaneVelProjectNode node, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameterResult1<IQuaneVelProjectNode>(new AsyncResult<bool>(callback, state), "", node), ActionRemoveChildValid);
		}

		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>returns True, if successfull; False, otherwise.</returns>
		bool IQuaneVelProjectNodeInt.EndRemoveChildValid(IAsyncResult asyncResult)
			{
				return AsyncResultFactory.EndActionBool(asyncResult);
			}

		/// <summary>
		/// action method for StartApplication
		/// </summary>
		/// <param name="state">action parameter implementing realtime out-handling</param>
		private void ActionStartApplication(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameterResult2<QuaneVelEnumUserinterfaceType, string> ParaList = (ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>)state;
				AsyncResult<string> ParaAsyncResult = (AsyncResult<string>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				string ParaId = "";

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaId, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// notify the project node to start a device specific user interface for this node (or a child if it contains child nodes)
		/// </summary>
		/// <param name="typ">type of the wanted user interface</param>
		/// <param name="typinfo">type specific information according the requested user interface</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>if successful the IAsyncResult interface for the synchronization, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNodeInt.BeginStartApplication(QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>(new AsyncResult<string>(callback, state), "", typ, typinfo), ActionStartApplication);
		}

		/// <summary>
		/// waits for completion of the method BeginStartApplication
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>returns the reference id, if the user interface was started, null otherwise</returns>
		string IQuaneVelProjectNodeInt.EndStartApplication(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionString(asyncResult);
		}

		/// <summary>
		/// action method for TerminateApplication
		/// </summary>
		/// <param name="state">action parameter implementing realtime out-handling</param>
		private void ActionTerminateApplication(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameter ParaList = (ActionParameter)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				bool ParaSuccess = false;

				//--- listing of executable statements
				try
				{
					ParaSuccess = true;
				}
				catch (Exception e)
				{
					ParaException = e;
				}

				//--- set result and notify caller, that the method is finished
				if (ParaException != null)
				{
					ParaAsyncResult.SetAsCompleted(ParaException, false);
				}
				else
				{
					ParaAsyncResult.SetAsCompleted(ParaSuccess, false);
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// notify the project node to terminate device specific user interfaces corresponding to the given id (or a child if it contains child nodes); an id of "" terminates all user interfaces
		/// </summary>
		/// <param name="refid">id of the device user interface instance which should be terminated</param>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>if successful the IAsyncResult interface for the synchronization, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNodeInt.BeginTerminateApplication(string refid, AsyncCallback callback, object state)
		{
			//--- return AsyncResult object
			return AsyncResultFactory.StartAction(new ActionParameterResult1<string>(new AsyncResult<bool>(callback, state), "", refid), ActionTerminateApplication);
		}

		/// <summary>
		/// terminates the device specific user interfaces corresponding to the given id (or a child if it contains child nodes)
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>returns True, if the operation finished successfully; False, otherwise.</returns>
		bool IQuaneVelProjectNodeInt.EndTerminateApplication(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionBool(asyncResult);
		}

		/// <summary>
		/// action method to begin upload of device data to a device
		/// </summary>
		/// <param name="state">action parameter implementing realtime out-handling</param>
		private void ActionUpload(object state)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				//--- parameter
				ActionParameter ParaList = (ActionParameter)state;
				AsyncResult<bool> ParaAsyncResult = (AsyncResult<bool>)ParaList.AsyncResult;

				//--- local fields
				Exception ParaException = null;
				bool ParaSuccess = false;

				//--- set result and notify caller, that the method is finished
				if ((ParaSuccess == false) && (ParaAsyncResult.IsCompleted == false))
				{
					if (ParaException != null)
					{
						ParaAsyncResult.SetAsCompleted(ParaException, false);
					}
					else
					{
						ParaAsyncResult.SetAsCompleted(ParaSuccess, false);
					}
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		/// <summary>
		/// uploads all device data to a device from the device node
		/// </summary>
		/// <param name="callback">callback to inform the caller when the method invocation is finished</param>
		/// <param name="state">additional information which will be returned by callback</param>
		/// <returns>if successful the IAsyncResult interface for the synchronization, null otherwise</returns>
		IAsyncResult IQuaneVelProjectNodeInt.BeginUpload(AsyncCallback callback, object state)
		{
            return AsyncResultFactory.StartAction(new ActionParameter(new AsyncResult<bool>(callback, state), ""), ActionUpload);
		}

		/// <summary>
		/// waits for completion of the method BeginUpload
		/// </summary>
		/// <param name="asyncResult">the IAsyncResult interface for the synchronization</param>
		/// <returns>returns true, if the device node data are sent to the device</returns>
		bool IQuaneVelProjectNodeInt.EndUpload(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionBool(asyncResult);
		}


		#endregion

		#region implementation IPropertySupport

		/// <summary>
		/// access to the comment of the node
		/// </summary>
		string IPropertySupport.Comment
			{
			get
				{
				return m_Comment;
				}
			set
				{
				if (m_Comment != value)
					{
					m_Comment = value;
					((IPropertySupport)this).SetChangeFlag();
					}
				}
			}

		/// <summary>
		/// sets the change flag and updates the change state
		/// </summary>
		void IPropertySupport.SetChangeFlag()
			{
			bool Changed = false;

			// set change flag and notify observers
			lock (this)
				{ 
				// Only the first change after a reset triggers SetChangeState. Further edits keep
				// the flag and raise no more events until a save clears it.
				if (m_CommentChanged == false)
					{
					m_CommentChanged = true;
					Changed = true;
					}
				} 

			if (Changed == true)
				{
					// Passing the current state still moves the node to CHANGED, because
					// SetChangeState forces CHANGED whenever m_CommentChanged is set.
					SetChangeState(m_ChangeState);
				}
			}

		#endregion



	//--- event handlers

		#region PWDB_AddPersistentObject

		/// <summary>
		/// terminates the creation of a new DB object
		/// </summary>
		/// <param name="result">async result interface for synchronisation</param>
		private void PWDB_AddPersistentObject(IAsyncResult result)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				m_PersistentDataItem = m_PWDOInt.PWBO.Database.EndAddPersistentObject(result);

				// The new record is tagged "CHANNEL" and gets an empty Data entry.
				// PWDB_BeforeSaveEvent and the constructor both rely on that entry existing.
				m_PersistentDataItem.Value = "CHANNEL";
				m_PersistentDataItem.AddItem(enumChannelPersistentData.Data.ToString(), null);

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e)
			{
				PWDebug.ShowException(e);
			}
		}

		#endregion

		#region PWDB_BeforeSaveEvent

		/// <summary>
		/// event handler called before saving w-params in db
		/// </summary>
		/// <param name="sender">object which has thrown the event</param>
		/// <param name="e">additional information</param>
		private void PWDB_BeforeSaveEvent(object sender, QuaneVelEventBaseArgs e)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				// this event is called in order to make sure the persistent data are saved - and written to the database
				IQuaneVelPersistentDataItem DataItem = m_PersistentDataItem;
				if (DataItem != null)
				{
					// create a MemoryStream for writing the data
					using (MemoryStream PersDataMemory = new MemoryStream())
					{
						// save our persistent data there
						using (PWDataWriter PersData = new PWDataWriter(PersDataMemory, "CHANNEL", "50"))
						{
							// k starts at 0 but keys are written as k + 1, so the first item is
							// DataId1/Data1. For example, two items give DataId1, Data1, DataId2,
							// Data2, which is the numbering the constructor reads back.
							int k = 0;

							// add all persistent data in one string
							PersData.AddData(enumChannelPersistentData.Name.ToString(), m_ChannelName);
							PersData.AddData(enumChannelPersistentData.SingleChannel.ToString(), m_SingleChannelFlag);
							PersData.AddData(enumChannelPersistentData.Visible.ToString(), m_Visible);
							PersData.AddData(enumChannelPersistentData.ChangeDate.ToString(), m_ChangeDate);
							PersData.AddData(enumChannelPersistentData.CreationDate.ToString(), m_CreationDate);

							// store comment as persistent data
							PersData.AddData(enumChannelPersistentData.Comment.ToString(), m_Comment);

							// add all data items of the node
							lock (m_PersDataCol)
							{
								foreach (KeyValuePair<string, string> Item in m_PersDataCol)
								{
									PersData.AddData(enumChannelPersistentData.DataId.ToString() + (k + 1).ToString(), Item.Key);
									PersData.AddData(enumChannelPersistentData.Data.ToString() + (k + 1).ToString(), Item.Value);
									k += 1;
								}
							}
							// The writer is closed before the buffer is read, so everything it
							// wrote is in the stream when ToArray copies it.
							PersData.Close();

							// replace the parameters for the current data-processing item
							DataItem.GetItem(enumChannelPersistentData.Data.ToString()).Value = Encoding.UTF8.GetString(PersDataMemory.ToArray());
						}
					}
				}

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e2)
			{
				PWDebug.ShowException(e2);
			}
		}

		#endregion

		#region PWDB_AfterSaveEvent

		/// <summary>
		/// event handler called after saving w-params in db
		/// </summary>
		/// <param name="sender">object which has thrown the event</param>
		/// <param name="e">additional information</param>
		private void PWDB_AfterSaveEvent(object sender, QuaneVelEventActionProjectArgs e)
		{
			try
			{
				//--- Tracing
				PWDebug.TraceIn();

				// reflect the change state
				m_CommentChanged = false;
				m_PersistentDataChanged = false;
				SetChangeState(QuaneVelEnumNodeChangeState.NOCHANGE);

				//--- Tracing
				PWDebug.TraceOut(null);
			}
			catch (Exception e2)
			{
				PWDebug.ShowException(e2);
			}
		}

		#endregion


	} // clsProjectNodeChannel
} // PWDO_FDT
