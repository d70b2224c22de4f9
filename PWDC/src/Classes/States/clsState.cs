namespace PWDC.Classes.States
{
	using System;
	using System.Collections.Generic;
	using System.Collections.ObjectModel;
	using System.ComponentModel;
	using PWDC.Classes.Actions;
	using PWDC.Classes.Data;
	using PWDC.Classes.Extensions;
	using PWDC.Classes.Functions;
	using PWID.Classes;
	using PWID.Enumerations;
	using PWID.Interfaces;

	/// <summary>State representation</summary>
	public abstract class clsState : INotifyPropertyChanged
	{
		#region private fields

		/// <summary>list of state specific actions</summary>
		private List<clsAction> m_ActionList;

		/// <summary>reference to PWDC addin</summary>
		private clsPWAddin m_Addin;

		/// <summary>node function list download/upload included</summary>
		private bool m_FunctionUpdownload;

		/// <summary>indicates an intermediate state</summary>
		private bool m_IntermediateState;

		/// <summary>indicates whether an indeterminate progress bar should be shown</summary>
		private bool m_Modal;

		/// <summary>reference to current PWDC model</summary>
		private clsModel m_Model;

		/// <summary>list of functions specific to current QuaneVel project node</summary>
		private List<clsFunction> m_NodeFunctionList;

		/// <summary>indicates a persistendt change when this state is active</summary>
		private bool m_PersistantDataChange;

		/// <summary>indicates whether UI should be restarted when going back from another state / when coming back from error</summary>
		private bool m_RestartOnSelect;

		/// <summary>currently function selected by user</summary>
		private clsFunction m_SelectedFunction;

		/// <summary>reference to state machine</summary>
		private clsStateMachine m_StateMachine;

		/// <summary>propertychanged event</summary>
		private PropertyChangedEventHandler m_PropertyChangedHandler;
		#endregion

		#region protected fields

		/// <summary>description of the state</summary>
		private string m_Description = "";

		/// <summary>project node id, which will create the function list</summary>
		private string m_FunctionProjectNodeId = "";

		/// <summary>object for locking</summary>
		private object m_LockObject = new object();
		/// <summary>state description shown below default path of the UI</summary>
		private string m_LongInfoText = "";

		/// <summary>reference to current State</summary>
		private enumState m_State;

		/// <summary>information text containing the question or message for the user</summary>
		private string m_ShortInfoText = "";

		//indicated whether state should be part of state stack
		private bool m_StackState = true;
		#endregion

		#region construction and initialization
		/// <summary>Initializes a new instance of the <see cref="clsState" /> class.</summary>
		/// <param name="state">State value, which is presented by this object</param>
		/// <param name="statemachine">reference to state machine</param>
		public clsState(enumState state, clsStateMachine statemachine)
		{
			// Model and Addin are set before SetLanguage runs below, because overrides of
			// SetLanguage read them.
			this.m_State = state;
			this.m_StateMachine = statemachine;
			this.m_Model = statemachine.Model;
			this.m_Addin = statemachine.Addin;

			this.m_ActionList = new List<clsAction>();

			// SetLanguage is virtual and runs here, before any derived constructor body. Overrides
			// may only rely on the fields assigned above and on derived field initializers.
			this.SetLanguage();
		}
		#endregion
		#region properties

		/// <summary>
		/// Gets the reference to current PWDC addin
		/// </summary>
		public clsPWAddin Addin
		{
			get { return this.m_Addin; }
		}

		/// <summary>
		/// Gets or sets the short description of this state/>
		/// </summary>
		public string Description
		{
			get
			{
				return this.m_Description;
			}
			private set
			{
				if (this.m_Description != value)
				{
					this.m_Description = value;
					this.OnPropertyChanged("Description");
				}
			}
		}

		/// <summary>
		/// Gets the project node id, which will create the function list
		/// </summary>
		public string FunctionProjectNodeId
		{
			get { return this.m_FunctionProjectNodeId; }
		}


		/// <summary>
		/// Gets whether an indeterminate progress bar should be shown
		/// </summary>
		public bool Modal
		{
			get
			{
				return this.m_Modal;
			}

			protected set
			{
				if (this.m_Modal != value)
				{
					this.m_Modal = value;
					this.OnPropertyChanged("Modal");
				}
			}
		}

		/// <summary>
		/// Gets reference to current PWDC model
		/// </summary>
		public clsModel Model
		{
			get { return this.m_Model; }
		}

		/// <summary>Gets or sets the right select project node</summary>
		public clsFunction SelectedFunction
		{
			get
			{
				return this.m_SelectedFunction;
			}

			set
			{
				this.m_SelectedFunction = value;
				this.OnPropertyChanged("SelectedFunction");
			}
		}


		/// <summary>Gets the current state</summary>
		public enumState State
		{
			get { return this.m_State; }
		}

		/// <summary>
		/// Gets the state machine object
		/// </summary>
		public clsStateMachine StateMachine
		{
			get { return this.m_StateMachine; }
		}

		/// <summary>
		/// Gets or sets the short information text for the user/>
		/// </summary>
		public string ShortInfoText
		{
			get
			{
				return this.m_ShortInfoText;
			}

			protected set
			{
				this.m_ShortInfoText = value;
				this.OnPropertyChanged("ShortInfoText");
			}
		}

		/// <summary>
		/// Gets or sets the long info text for the user/>
		/// </summary>
		public string LongInfoText
		{
			get
			{
				return this.m_LongInfoText;
			}

			protected set
			{
				this.m_LongInfoText = value;
				this.OnPropertyChanged("LongInfoText");
			}
		}

		/// <summary>Gets or sets the state is a intermediate state</summary>
		public bool IntermediateState
		{
			get
			{
				return this.m_IntermediateState;
			}

			protected set
			{
				this.m_IntermediateState = value;
				this.OnPropertyChanged("IntermediateState");
			}
		}

		/// <summary>Gets or sets the state is a state that should be part of the state stack or not</summary>
		public bool StackState
		{
			get
			{
				return m_StackState;
			}

			protected set
			{
				this.m_StackState = value;
			}
		}

		/// <summary>Gets or sets the state has a persistant change when entering this state</summary>
		public bool PersistentDataChange
		{
			get
			{
				return this.m_PersistantDataChange;
			}

			protected set
			{
				this.m_PersistantDataChange = value;
			}
		}

		/// <summary>Gets the node function list (read only), additionally download / upload</summary>
		public List<clsFunction> NodeFunctionList
		{
			get
			{
				// Returns a copy taken under the lock, or null before any list was built, so
				// callers can't change the state's own list.
				List<clsFunction> returnValue = null;
				lock (this.m_LockObject)
				{
					if (this.m_NodeFunctionList != null)
					{
						returnValue = new List<clsFunction>(this.m_NodeFunctionList);
					}
				}

				return returnValue;
			}
		}

		/// <summary>
		/// A list of all state specific actions
		/// </summary>
		public List<clsAction> ActionList
		{
			get
			{
				return m_ActionList;
			}
		}
		/// <summary>Gets or sets the state restarts when selecting this state from another state or when coming back from error</summary>
		public bool RestartOnSelect
		{
			get
			{
				return this.m_RestartOnSelect;
			}

			set
			{
				this.m_RestartOnSelect = value;
			}
		}
		#endregion


		#region protected methods

		/// <summary>This overridable function is called, when the language must be set</summary>
		public virtual void SetLanguage()
		{
			// Text keys are built from the enum member name (for example
			// "State_Search_ShortInfo"), so renaming a member changes which texts are found.
			this.ShortInfoText = this.m_Addin.GetText("State_" + this.m_State.ToString() + "_ShortInfo", "");
			this.LongInfoText = this.m_Addin.GetText("State_" + this.m_State.ToString() + "_LongInfo", "");
			this.Description = this.m_Addin.GetText("State_" + this.m_State.ToString(), this.m_State.GetDescription());
		}

		/// <summary>add some state specific actions to a list</summary>
		/// <param name="action">the action</param>
		protected void AddAction(clsAction action)
		{
			m_ActionList.Add(action);
		}
		#endregion

		#region public methods

		/// <summary>This overridable function is called, then the state is replaced by new state at the top of the stack</summary>
		public virtual enumInitializeSuccess InitializeState()
		{
			return enumInitializeSuccess.Success;
		}

		/// <summary>Handles this UI state</summary>
		public virtual void HandleState()
		{
		}

		/// <summary>This overridable function is called, then the state is left by selected another state or function</summary>
		/// <returns>if true, leave state otherwise not</returns>
		public virtual bool LeaveState()
		{
			return true;
		}

		/// <summary>Sets the selected function based on an existing node</summary>
		/// <param name="node">The project node</param>
		public void SetSelectedFunctionForDefaultFunction(IQuaneVelProjectNode node)
		{
			// Only nodes implementing IQuaneVelControlInformation1 are handled. The first node
			// action with the same UiTyp and UiTypInfo wins, and if nothing matches the current
			// selection is left unchanged.
			IQuaneVelControlInformation1 ctrlNode = node as IQuaneVelControlInformation1;
			if (ctrlNode != null)
			{
				// Begin and End are called back to back with no callback, so this call waits for
				// the node's answer.
				IAsyncResult ctrlResult = ctrlNode.BeginGetEditUIInterfaceInfo(null, null);
				if (ctrlResult != null)
				{
					QuaneVelUserInterfaceInformation ctrlInfo = ctrlNode.EndGetGetEditUIInterfaceInfo(ctrlResult);
					if (ctrlInfo != null)
					{
						clsFunction selectedFunction = null;
						lock (this.m_LockObject)
						{
							if (this.m_NodeFunctionList != null)
							{
								foreach (clsFunction function in this.m_NodeFunctionList)
								{
									clsFunctionNodeAction nodeFunction = function as clsFunctionNodeAction;
									if (nodeFunction != null)
									{
										if (nodeFunction.MenuItem.UiTyp == ctrlInfo.UiTyp && nodeFunction.MenuItem.UiTypInfo == ctrlInfo.UiTypInfo)
										{
											selectedFunction = nodeFunction;
											break;
										}
									}
								}
							}
						}

						if (selectedFunction != null)
						{
							this.SelectedFunction = selectedFunction;
						}
					}
				}
			}
		}

		/// <summary>Sets the node function list (read only), additionally download / upload</summary>
		/// <param name="node">project node</param>
		public void SetProjectNodeFunctionList(IQuaneVelProjectNode node)
		{
			// Refreshes only for the node the list was last built for. It reuses the
			// download/upload flag stored at that time.
			if (node != null && node.Id == this.m_FunctionProjectNodeId)
			{
				this.SetProjectNodeFunctionList(node, this.m_FunctionUpdownload);
			}
		}

		/// <summary>Sets the node function list (read only), additionally download / upload</summary>
		/// <param name="node">project node</param>
		/// <param name="updownload">must device be downloaded /uploaded first</param>
		protected void SetProjectNodeFunctionList(IQuaneVelProjectNode node, bool updownload)
		{
			// A null node yields an empty list and leaves the stored node id and flag unchanged.
			ReadOnlyCollection<QuaneVelMenuItem> menuItemList = null;
			List<clsFunction> functionList = new List<clsFunction>();

			// get function list
			if (node != null)
			{
				this.m_FunctionProjectNodeId = node.Id;
				this.m_FunctionUpdownload = updownload;
				IAsyncResult result = node.BeginGetMenu(PWID.Enumerations.QuaneVelEnumMenuTyp.Function, null, null);
				if (result != null)
				{
					menuItemList = node.EndGetMenu(result);
				}

				if (menuItemList != null && menuItemList.Count > 0)
				{
					// Functions
					// iterate to generate a list of used objects
					foreach (QuaneVelMenuItem item in menuItemList)
					{
						// filter empty ones and sub menu entries
						if (item.Enabled && item.Caption != "-" && item.HasUi)
						{
							// Separators ("-"), disabled entries and entries without a UI are
							// skipped.
							functionList.Add(new clsFunctionNodeAction(this, this.StateMachine, item));
						}
					}

					// remove "parent" nodes in list
					for (int i = functionList.Count - 1; i >= 0; i--)
					{
						// The loop walks backwards so RemoveAt doesn't shift entries not yet
						// visited. The cast holds because upload/download are inserted only after
						// this loop.
						QuaneVelMenuItem item = ((clsFunctionNodeAction)functionList[i]).MenuItem;
						// Only top-level entries are checked. One that has children in the menu is
						// dropped, since it only groups its sub-entries.
						if (item.Parent == null)
						{
							bool hasChildren = false;
							foreach (QuaneVelMenuItem findItem in menuItemList)
							{
								if (findItem.Parent == item)
								{
									hasChildren = true;
									break;
								}
							}

							if (hasChildren)
							{
								functionList.RemoveAt(i);
							}
						}
					}
				}
				// Cleared so the function menu isn't reused when the parameter menu call returns
				// null.
				menuItemList = null;

				// Device parameters
				result = node.BeginGetMenu(PWID.Enumerations.QuaneVelEnumMenuTyp.DeviceParameter, null, null);
				if (result != null)
				{
					menuItemList = node.EndGetMenu(result);
				}

				if (menuItemList != null && menuItemList.Count > 0)
				{
					// iterate to generate a list of used objects
					foreach (QuaneVelMenuItem item in menuItemList)
					{
						// filter empty ones and sub menu entries
						if (item.Enabled && item.Caption != "-" && item.HasUi)
						{
							// Parameter entries are appended after the functions, without the
							// parent filtering.
							functionList.Add(new clsFunctionNodeAction(this, this.StateMachine, item));
						}
					}
				}

				if (updownload)
				{
					// Both inserts go to index 0, so Upload ends at 0 and Download at 1. This is
					// why a kept selection is reinserted at index 2.
					functionList.Insert(0, new clsFunctionDownload(this, this.StateMachine));
					functionList.Insert(0, new clsFunctionUpload(this, this.StateMachine));
				}
			}

			clsFunction fct = null;
			lock (this.m_LockObject)
			{
				// The previous selection is kept: a new entry of the same type replaces it, and
				// node actions must also match UiTyp and UiTypInfo. If nothing matches, the old
				// object is inserted so the selection stays in the list.
				this.m_NodeFunctionList = functionList;
				if (this.m_SelectedFunction != null && this.m_NodeFunctionList != null)
				{
					foreach (clsFunction function in this.m_NodeFunctionList)
					{
						if (m_SelectedFunction.GetType() == function.GetType())
						{
							fct = function;
							clsFunctionNodeAction fctNode = function as clsFunctionNodeAction;
							if (fctNode != null)
							{
								clsFunctionNodeAction selectedFctNode = m_SelectedFunction as clsFunctionNodeAction;
								if (selectedFctNode != null)
								{
									if (selectedFctNode.MenuItem.UiTyp != fctNode.MenuItem.UiTyp || selectedFctNode.MenuItem.UiTypInfo != fctNode.MenuItem.UiTypInfo)
									{
										fct = null;
									}
								}
								else
								{
									fct = null;
								}
							}

							if (fct != null)
							{
								break;
							}
						}
					}

					if (fct == null)
					{
						if (updownload)
						{
							m_NodeFunctionList.Insert(Math.Min(2, m_NodeFunctionList.Count), m_SelectedFunction);
						}
						else
						{
							m_NodeFunctionList.Insert(0, m_SelectedFunction);
						}

						fct = m_SelectedFunction;
					}
				}
			}

			// Raised after the lock is released, so handlers don't run while it is held.
			// SelectedFunction becomes null if nothing was selected before.
			this.OnPropertyChanged("NodeFunctionList");
			this.SelectedFunction = fct;
		}
	#endregion

		#region publicoverridden methods
		/// <summary>Indicates whether an object is equal to the current instance</summary>
		/// <param name="obj">the object to compare</param>
		/// <returns>is equal</returns>
		public override bool Equals(object obj)
		{
			bool returnValue = false;

			if (obj is clsState)
			{
				// Equality depends only on the enumState value, so two different instances for the
				// same state (for example two error states) compare equal.
				returnValue = obj.GetHashCode() == this.GetHashCode();
			}

			return returnValue;
		}

		/// <summary>The hash code</summary>
		/// <returns>the hash code</returns>
		public override int GetHashCode()
		{
			return this.m_State.GetHashCode();
		}
		#endregion

		#region event implementations

		/// <summary>This event is thrown to the GUI to indicate that a property has been changed</summary>
		/// <param name="propertyName">name of the property</param>
		protected void OnPropertyChanged(string propertyName)
		{
			if (this.m_PropertyChangedHandler != null)
			{
				this.m_PropertyChangedHandler(this, new PropertyChangedEventArgs(propertyName));
			}
		}
		#endregion

		#region Events

		/// <summary>Event to indicate that a property has been changed</summary>
		public event PropertyChangedEventHandler PropertyChanged
		{
			add
			{
				// Lock-free add: if another thread changed the handler between reading and
				// swapping, CompareExchange returns the newer value and the combine is retried.
				PropertyChangedEventHandler originalHandler = this.m_PropertyChangedHandler;
				PropertyChangedEventHandler assumedHandler;
				do
				{
					assumedHandler = originalHandler;
					PropertyChangedEventHandler combinedHandler = (PropertyChangedEventHandler)Delegate.Combine(assumedHandler, value);
					originalHandler = System.Threading.Interlocked.CompareExchange<PropertyChangedEventHandler>(ref this.m_PropertyChangedHandler, combinedHandler, assumedHandler);
				}
				while (originalHandler != assumedHandler);
			}

			remove
			{
				// Same retry loop for removal, so a concurrent add is never lost.
				PropertyChangedEventHandler originalHandler = this.m_PropertyChangedHandler;
				PropertyChangedEventHandler assumedHandler;
				do
				{
					assumedHandler = originalHandler;
					PropertyChangedEventHandler removedHandler = (PropertyChangedEventHandler)Delegate.Remove(assumedHandler, value);
					originalHandler = System.Threading.Interlocked.CompareExchange<PropertyChangedEventHandler>(ref this.m_PropertyChangedHandler, removedHandler, assumedHandler);
				}
				while (originalHandler != assumedHandler);
			}
		}
		#endregion

		#region Abstract members
		
		/// <summary>Gets the user interface of the object based on the PWDC.Controls.StateBase</summary>
		public abstract Type UIType
		{
			get;
		}
		#endregion

		/// <summary>
		/// Even-indexed codes go into hash1 and odd-indexed codes into hash2, each step being
		/// hash*33 + (hash &gt;&gt; 27), XORed with the code. Order matters: {a, b} and {b, a}
		/// differ. Overflow wraps in the default unchecked context.
		/// </summary>
		public static int CombineHashCodes(params int[] hashCodes)
		{
			int hash1 = 352654597;
			int hash2 = hash1;

			int i = 0;
			foreach (int hashCode in hashCodes)
			{
				if (i % 2 == 0)
				{
					hash1 = ((hash1 << 5) + hash1 + (hash1 >> 27)) ^ hashCode;
				}
				else
				{
					hash2 = ((hash2 << 5) + hash2 + (hash2 >> 27)) ^ hashCode;
				}

				++i;
			}

			return hash1 + (hash2 * 1566083941);
		}
	}
}
