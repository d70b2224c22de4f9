/*
 * Adds a list of scanned devices under one topology node, one after another, running one
 * clsActionAddDeviceWithParameter per entry. StateMachine takes the next entry, starts its child
 * action and returns. When that child reaches any terminal state, AddDevice_StateChanged raises
 * OnDeviceAdded with the entry, the new device and any issue. It then disposes the child and calls
 * StateMachine again. Whatever the children report, this action ends with DONESUCCESS once the
 * index passes the end of the list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PWBaseAddin.BaseClasses;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWID.Interfaces;
using PWID.Exceptions;

namespace PWBaseAddin.TopologyScan.Classes.Actions
{
    public class clsActionAddDeviceList : clsBaseAction
    {
        /// <summary>
        /// Raised once per entry after its child finishes; newnode is null when the child failed to
        /// add the device, and newissue is set only for an address that could not be written.
        /// </summary>
        public delegate void DelegateOnDeviceAdded (object source, clsDeviceAssignment devassign, IQuaneVelProjectNode newnode, clsIssueBase newissue);          
        public event DelegateOnDeviceAdded OnDeviceAdded;


        private clsTopologyNode m_Node;
        private List<clsDeviceAssignment> m_DeviceList;
        /// <summary>
        /// Index of the next entry; it starts at 0 and is advanced before the child starts, so a
        /// child finishing synchronously re-enters StateMachine with the following index.
        /// </summary>
        private int m_CurrentDeviceListIndex;

        /// <summary>
        /// Entry whose child is running, kept here because the child does not expose it but
        /// OnDeviceAdded reports it.
        /// </summary>
        private clsDeviceAssignment m_CurrentDevAssign;
        public clsActionAddDeviceList (clsPWBaseAddin addin, 
                                       clsTopologyNode node, 
                                       List<clsDeviceAssignment> devicelist) : base (addin)
        {
            m_Node = node;
            m_DeviceList = devicelist;
        }
        protected override bool Dispose(bool disposing)
        {
            m_Node = null;
            m_DeviceList = null;
            m_CurrentDevAssign = null;
            return base.Dispose(disposing);
        }
     
        protected override void DoStartAction ()
        {
            StateMachine ();
        }
        
        private void StateMachine ()
        {
            int index;

            index = m_CurrentDeviceListIndex;
            m_CurrentDeviceListIndex++;

            // An empty list ends at once with DONESUCCESS.
            if (index < m_DeviceList.Count) {
                clsActionAddDeviceWithParameter action;
                clsDeviceAssignment devassign;
                
                devassign = m_DeviceList[index];
                // hardwareident false: an address the child cannot write becomes an issue, not an
                // error.
                action = new clsActionAddDeviceWithParameter (Addin, 
                                                              m_Node, 
                                                              m_Node.ProjectNode, 
                                                              devassign.CatalogueMatch.CatalogueNode, 
                                                              devassign.ScanSemanticIdList, 
                                                              false);
                m_CurrentDevAssign = devassign;
                // Subscribed before StartAction, because the child may reach a terminal state
                // inside that call.
                action.StateChanged += AddDevice_StateChanged;
                action.StartAction ();
            } else {
                SetState (enumActionState.DONESUCCESS);       
            }
        }
      
        private void AddDevice_StateChanged (object sender, enumActionState newstate)
        {
            clsActionAddDeviceWithParameter action;

            action = sender as clsActionAddDeviceWithParameter;

            switch (newstate) {
                case enumActionState.DONESUCCESS: 
                case enumActionState.DONECANCEL:
                case enumActionState.DONEERROR:
                    // Detached before the next entry starts, so this disposed child sends no
                    // further changes here.
                    action.StateChanged -= AddDevice_StateChanged;
                    if (OnDeviceAdded != null) {
                        OnDeviceAdded (this, m_CurrentDevAssign, action.NewDevice, action.NewNodeIssue);
                    }

                    action.Dispose ();
                    // Each finished child starts the next entry, so children that finish
                    // synchronously nest one call level per entry.
                    StateMachine ();
                    break;
            }
        }
    }
}
