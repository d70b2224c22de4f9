/*
 * Keeps a flat, depth-ordered list of topology nodes that mirrors the project's node tree, and
 * runs a scan over part of that list one node at a time. The constructor records which gateways
 * are already connected and fills the list by recursive descent. It also subscribes to project
 * add/remove events and error-handler events, which keep the list and each node's error log up to
 * date. StartScan builds m_ScanList and calls ScanNextNode, which starts one node; that node's
 * OnScanFinished advances the index and calls ScanNextNode again, which may first disconnect the
 * previous node and resume from the disconnect action's completion handler. When no node is left,
 * the scan list is cleared, OnScanFinished fires and gateways connected during the scan are
 * disconnected one after another, while a separate single slot in StartAction holds at most one
 * user action at a time.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using PWBaseAddin.BaseClasses;
using PWID.Interfaces;
using PWID.Classes;
using PWID.Enumerations;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWID.EventArgs;
using PWBaseAddin.ActionClasses;
using PWBaseAddin.TopologyScan.Interfaces;

namespace PWBaseAddin.TopologyScan.Classes
{
  /// <summary>
  /// List order is a pre-order walk: each entry's descendants follow it directly with higher
  /// TreeLevel values, and GetChildren, AddNode, the remove handler and single-node scans all
  /// depend on that order.
  /// </summary>
  public class clsScanEngine: clsPWBaseClass
    {
      /// <summary>
      /// With a null rootnode an entry without a project node is still created at level 0, and
      /// every project node without parents is then added at level 1 with a null parent;
      /// issuehandling is only stored and exposed through IssueHandling.
      /// </summary>
      public clsScanEngine(PWBaseAddin.BaseClasses.clsPWBaseAddin addin, PWID.Interfaces.IQuaneVelProjectNode rootnode, bool issuehandling)
      {
        // When the addin does not implement IAddinTopologyExtension, auto-disconnect and safe copy
        // keep their field defaults of true.
        IAddinTopologyExtension extension = addin as IAddinTopologyExtension;

        m_Addin = addin;
        m_NodeList = new List<clsTopologyNode>();
        // Used as a set of gateway Ids, with each Id stored as both key and value.
        m_ConnectedProjectIdCol = new System.Collections.Hashtable();

        m_QuaneVel = addin.UIKernel.SystemInformation;
        m_IssueHandling = issuehandling;

        if (extension!=null)
        {
          m_AutoDisconnectAfterScan = extension.AutoDisconnectAfterScan;
          m_DoSafeCopy = extension.DoSafeCopy;
        }

        m_Project = addin.UIKernel.QuaneVelKernel.Project;

        if (m_Project != null)
        {
          m_Project.RemoveProjectNodeEvent += new EventHandler<QuaneVelEventActionProjectNodeArgs>(Project_RemoveProjectNodeEvent);
          m_Project.AddProjectNodeEvent += new EventHandler<QuaneVelEventActionProjectNodeArgs>(Project_AddProjectNodeEvent);
        }

        PWID.Interfaces.IQuaneVelProjectNode projectgateway = null;

        // The loop condition also covers a null project, in which case no gateway is recorded.
        for (int i = 0; m_Project != null && i < m_Project.Collection.Count; i++)
        {
          projectgateway = m_Project.Collection[i];

          if  (projectgateway.NodeTyp == QuaneVelEnumProjectNodeTyp.Gateway)
          {
            if (projectgateway.OnlineState == QuaneVelEnumNodeOnlineState.Connected ||  projectgateway.OnlineState == QuaneVelEnumNodeOnlineState.Online)
            {
              // Speichere die Gateways, die verbunden  waren.
              string id = projectgateway.Id;
              // Hashtable.Add throws ArgumentException if the same Id is added twice.
              m_ConnectedProjectIdCol.Add(id,id);
            }
          }
        }

        // Creates the level-0 entry; when rootnode is given, its descendants follow at level 1 and
        // below through the recursion in AddPWNode.
        AddPWNode(null, rootnode, true, 0);

        // If no root manual selected, add all other nodes with parent == -1
        if (rootnode == null)
        {
          ReadOnlyCollection<PWID.Interfaces.IQuaneVelProjectNode> col = addin.GetProjectNodeCollection();

          if (col != null)
          {
            PWID.Interfaces.IQuaneVelProjectNode prjnode = null;

            for (int i = 0; i < col.Count; i++)
            {
              prjnode = col[i];

              // Nur Knoten hinzufügen, die nicht als Unterknoten anderer Knoten zu finden sind
              if (prjnode.Parents.Count == 0)
                AddPWNode(null, prjnode, true, 1);
            }
          }
        }

        m_PWErrHdl = m_Addin.UIKernel.QuaneVelKernel.ErrorHandler;

        if (m_PWErrHdl != null)
        {
          // Subscribed only after the node list is built, so incoming errors always find a filled
          // list to match against.
          m_PWErrHdl.AddEvent += new EventHandler<QuaneVelEventActionErrorDescriptorArgs>(PWErrHdl_AddEvent);
        }
      }

      /// <summary>
      /// The event handlers added in the constructor are detached only when disposing is true, but
      /// the fields are cleared in both cases.
      /// </summary>
      protected override bool Dispose(bool disposing)
      {
        if (disposing)
        {
          if (m_NodeList != null)
          {
            foreach (clsTopologyNode node in m_NodeList)
            {
              node.Dispose();
            }
          }

          if (m_Project != null)
          {
            // Removing a freshly created delegate detaches the handler added in the constructor,
            // because delegate equality compares target and method.
            m_Project.RemoveProjectNodeEvent -= new EventHandler<QuaneVelEventActionProjectNodeArgs>(Project_RemoveProjectNodeEvent);
            m_Project.AddProjectNodeEvent -= new EventHandler<QuaneVelEventActionProjectNodeArgs>(Project_AddProjectNodeEvent);
          }

          if (m_PWErrHdl != null)
          {
            m_PWErrHdl.AddEvent -= new EventHandler<QuaneVelEventActionErrorDescriptorArgs>(PWErrHdl_AddEvent);
          }
        }

        m_Addin = null;
        m_NodeList = null;
        m_Project = null;
        m_ScanList = null;
        m_ScanListLockObject = null;
        m_ScanListCurrentNode = null;
        m_QuaneVel = null;
        m_PWErrHdl = null;
        m_DisconnectProjectNodeList = null;

        return base.Dispose(disposing);
      }
       
      public event DelegateOnActionActiveChange OnActionActiveChange;

      public event DelegateOnNodeAction OnNodeRemoved;

      public event DelegateOnNodeAction OnNodeAdded;

      public event DelegateOnDoIssue OnStartIssue;

      public event DelegateOnScanStarted OnScanStarted;

      public event DelegateOnScanFinished OnScanFinished;

      public event DelegateOnNodeAction OnScanNodeStart;

      public event DelegateOnNodeAction OnNodeStateChangedToNotScanned;

      /// <summary>
      /// While true, Project_AddProjectNodeEvent ignores new project nodes.
      /// </summary>
      internal bool BlockUpdateOnAddNode
      {
        get { return m_BlockUpdateOnAddNode; }
        set { m_BlockUpdateOnAddNode = value; }
      }

      /// <summary>
      /// Queues a node together with the ancestors it needs, and expects m_ScanList to exist
      /// already, which StartScan guarantees. Nodes that are not scanned yet and changed channels
      /// are always queued. A changed gateway is queued only when it is not the last entry and the
      /// entry after it is not its child.
      /// </summary>
      private void AddNodeToScanList(clsTopologyNode cls)
      {
        bool add = false;
        clsTopologyNode itsparent = null;
        List<clsTopologyNode> toadd = null;

        // Nicht gescannte Knoten und geänderte Kanäle (Subdevices) immer hinzufügen
        add = cls.ScanState == enumTopologyNodeScanState.NotScanned || (cls.ScanState == enumTopologyNodeScanState.Changed && cls.NodeType == enumTopologyNodeType.ProjectChannel);

        if (!add && cls.ScanState == enumTopologyNodeScanState.Changed && cls.NodeType == enumTopologyNodeType.ProjectGateway)
        {
          // Gateway add nur, wenn das nächste Element im Topology nicht ein Kind ist
          int pos = this.GetNodePosition(cls);
          clsTopologyNode next = null;

          if ((pos + 1) < this.NodeListCount)
          {
            next = this.GetNode(pos + 1);

            if (next.Parent != cls)
            {
              add = true;
            }
          }
        }


        if (add)
        {
          toadd = new List<clsTopologyNode>();

          itsparent = cls.Parent;

          // Walks upward until an ancestor was connected at start or is already queued; e.g. cls
          // under B under A, neither queued, collects [B, A] and the reversed loop adds A, B, cls
          // so that parents are scanned first.
          while (itsparent != null)
          {
            if (itsparent.InitialConnected || m_ScanList.Contains(itsparent))
              break;

            toadd.Add(itsparent);
            itsparent = itsparent.Parent;
          }

          for (int i = toadd.Count - 1; i >= 0; i--)
            m_ScanList.Add(toadd[i]);

          m_ScanList.Add(cls);
        }
      }

      public PWBaseAddin.BaseClasses.clsPWBaseAddin Addin
      {
        get { return m_Addin; }
      }

      // Fügt einen Node mit allen Unterknoten
      private clsTopologyNode AddPWNode(clsTopologyNode parent, PWID.Interfaces.IQuaneVelProjectNode prjnode, bool visible, int level)
      {
        clsTopologyNode cn = null;
        clsTopologyNode cstopo = null;


        if (visible)
        {
          cn = new clsTopologyNode(m_Addin, this, prjnode , parent, level);
          m_NodeList.Add(cn);
          cstopo = cn;
          level++;
        }
        else
          cn = parent;

        if (prjnode!=null && prjnode.Children.Count > 0)
        {
          bool visibledevice = true;
          PWID.Interfaces.IQuaneVelProjectNode subnode = null;

          // A project node whose only child is a Channel hides that channel, so the channel's
          // children attach directly to this node's entry; e.g. gateway G at level 1 with one
          // channel C puts C's children at level 2 under G, while two channels would both be
          // shown.
          if (prjnode.Children.Count == 1)
          {
            subnode = prjnode.Children[0];
            visibledevice = (subnode.NodeTyp!= QuaneVelEnumProjectNodeTyp.Channel);
          }

          for (int i = 0; i < prjnode.Children.Count; i++)
          {
            subnode = prjnode.Children[i];
            AddPWNode(cn, subnode, visibledevice, level);
          }
        }

        return cstopo;
      }

      public bool ActionActive
      {
        get { return m_ActiveAction != null; }
      }

      public clsTopologyNode GetNode(int index)
      {
        return m_NodeList[index];
      }

      /// <summary>
      /// Linear search by reference; returns the first match, or null when no entry wraps prjnod.
      /// </summary>
      public clsTopologyNode GetNode(PWID.Interfaces.IQuaneVelProjectNode prjnod)
      {
        clsTopologyNode retval = null;
        clsTopologyNode topo;

        for (int i = 0; i < m_NodeList.Count; i++)
        {
          topo = m_NodeList[i];

          if (topo.ProjectNode == prjnod)
          {
            retval = topo;
            break;
          }
        }

        return retval;
      }

      public bool IssueHandling
      {
        get { return m_IssueHandling; }
      }

      public List<clsTopologyNode> NodeList
      {
        get { return m_NodeList; }
      }

      public int NodeListCount
      {
        get { return m_NodeList.Count; }
      }

      /// <summary>
      /// True while a scan list exists. This can stay true after StopScan until ScanNextNode clears
      /// the list, unlike the m_ScanActive field.
      /// </summary>
      public bool ScanActive
      {
        get { return m_ScanList != null; }
      }

      /// <summary>
      /// Throttles project saves to at most one per minute. The first call only records the time:
      /// it finds MinValue, sets m_LastSafeCopy to now and skips saving. A call 30 s later does
      /// nothing; a call 90 s after the first saves and restarts the clock.
      /// </summary>
      public void TriggerSafeCopy()
      {
        if (m_DoSafeCopy)
        {
          bool copy = false;

          // Mindestens eine Minute seit dem letzten Speichern
          if ((DateTime.Now - m_LastSafeCopy).TotalSeconds > 60)
          {
            copy = true;

            // Beim ersten Start nicht speichern
            if (m_LastSafeCopy == DateTime.MinValue)
              copy = false;

            m_LastSafeCopy = DateTime.Now;
          }

          if (copy)
          {
            PWID.Interfaces.IQuaneVelAction act = m_Addin.UIKernel.QuaneVelKernel as PWID.Interfaces.IQuaneVelAction;

            // Saves only when the kernel also implements IQuaneVelAction; otherwise the time stamp
            // still advances without a save.
            if (act != null)
              act.BeginSaveProject(PWUtil5.clsGuid.GetGuid(false), "", true, null, null);
          }
        }
      }

      /// <summary>
      /// Logs the error on the first entry whose project node is the error source; errors from
      /// sources with no entry are dropped.
      /// </summary>
      private void AddPWError(PWID.Classes.QuaneVelErrorDescriptor err)
      {
        foreach (clsTopologyNode clsnode in m_NodeList)
          if (clsnode.ProjectNode == err.Source)
          {
          // Mit AddErrorLogEntry wird verhindert daß eine gelbe Meldung im Topology angezeigt wird und daß das
          // Auto-Disconnect verhindert wird.
            clsnode.AddErrorLogEntry(enumErrorLogClass.ErrorLog, err.Description);
            break;
          }
      }

      /// <summary>
      /// While a scan is running, takes over the message box for the node at the current scan
      /// index. A known message gets its stored answer, and a new one is recorded as an issue on
      /// that node. In both cases e.Cancel is set so no box is shown. With no scan, or the index
      /// past the end, the event is left untouched.
      /// </summary>
      public void AddMessageBox(PWID.EventArgs.QuaneVelEventShowMessageBoxValidArgs e)
      {
        clsTopologyNode cln = null;

        // Locked so the list cannot be cleared by ScanNextNode between the count check and the
        // read.
        lock (m_ScanListLockObject)
        {
          if (m_ScanList != null && m_ScanList.Count > m_ScanListCurrentIndex)
            cln = m_ScanList[m_ScanListCurrentIndex];
        }

        if (cln != null)
        {

          clsMsgBoxData data = new clsMsgBoxData(e.Message, e.MsgReturn, e.Title, e.Typ);
          clsMsgBoxData stored = cln.GetMessage(data);

          // Die Rückgabe wird immer aus den gespeicherten Daten geholt, damit das mehrmalige Erscheinen einer Meldung
          // unterdrückt wird.
          if (stored != null)
          {
            e.MsgReturn = stored.MessageReturn;
          }
          else
          {
            cln.AddIssue(new clsIssueMessageBox(cln, data));
          }

          e.Cancel = true;
        }
      }

      /// <summary>
      /// Returns false and leaves the slot unchanged when an action is already active. If the
      /// action fails to start, its handler is removed, the slot is freed and listeners get false
      /// after the earlier true. On success the slot stays taken until ActionStateChanged sees a
      /// done state.
      /// </summary>
      public bool StartAction(clsBaseAction action)
      {
        bool retval = false;

        if (m_ActiveAction == null)
        {
          m_ActiveAction = action;
          m_ActiveAction.StateChanged += new clsBaseAction.DelgateStateChangedEvent(ActionStateChanged);          
          
          if(OnActionActiveChange != null)
            OnActionActiveChange(this, true);

          retval = m_ActiveAction.StartAction();

          if (!retval)
          {
            m_ActiveAction.StateChanged -= new clsBaseAction.DelgateStateChangedEvent(ActionStateChanged);
            m_ActiveAction = null;

            if (OnActionActiveChange != null)
              OnActionActiveChange(this, false);
          }
        }

        return retval;
      }

      // Startet den Scanvorgang
      public int StartScan(clsTopologyNode startnode, bool scansinglenode)
      {
        bool hasscanlist = true;
        int retval = -1;

        // Cleared first so that a stop from an earlier run does not end this one at once.
        m_ScanStopped = false;

        lock (m_ScanListLockObject)
        {
          if (m_ScanList == null)
          {
            m_ScanList = new List<clsTopologyNode>();
            hasscanlist = false;
          }
        }

        if (!hasscanlist)
        {
          clsTopologyNode cstopo;
          bool addtoscanlist;

          cstopo = null;
          addtoscanlist = (startnode == null);
          for (int i = 0; i < m_NodeList.Count; i++)
          {
            cstopo = m_NodeList[i];

            if (!addtoscanlist)
              addtoscanlist = (cstopo == startnode);

            if (addtoscanlist)
            {
              // Im SingleNode-Modus nur Knoten, die unter 
              // dem Knoten liegen
              if (scansinglenode && cstopo != startnode && cstopo.TreeLevel <= startnode.TreeLevel)
              {
                break;
              }

              this.AddNodeToScanList(cstopo);
            }
          }

          // Wrap-around: e.g. list [A(1), B(2), C(1)] started at B queues B and C from the first
          // loop, then A from this one; in single-node mode C (level 1 <= 2) ends the first loop
          // and this one is skipped.
          if (!scansinglenode && startnode != null)
          {
            for (int i = 0; i < m_NodeList.Count; i++)
            {
              cstopo = m_NodeList[i];

              if (cstopo == startnode)
                break;

              this.AddNodeToScanList(cstopo);
            }
          }

          if (OnScanStarted != null)
            OnScanStarted(this);

          m_ScanActive = true;

          m_ScanListCurrentIndex = 0;
          // The count is taken before ScanNextNode starts the first node.
          retval = m_ScanList.Count;
          ScanNextNode(false);
        }

        return retval;
      }

      // Scanvorgang unterbrechen
      public void StopScan()
      {
        clsTopologyNode cln = null;

        lock (m_LockObject)
        {
          m_ScanActive = false;
          m_ScanStopped = true;
          cln = m_ScanListCurrentNode;
        }

        if (cln != null)
          cln.StopScan();
      }

      /// <summary>
      /// Returns the list index by reference equality, or -1 when the node is not listed.
      /// </summary>
      public int GetNodePosition(clsTopologyNode node)
      {
        int retval = -1;

        for (int i = 0; i < m_NodeList.Count; i++)
          if (m_NodeList[i] == node)
          {
            retval = i;
            break;
          }

        return retval;
      }

      /// <summary>
      /// OnNodeRemoved is raised before Dispose, so handlers can still read the node's data.
      /// </summary>
      public void RemoveNode(int index)
      {
        clsTopologyNode clstop = m_NodeList[index];
        m_NodeList.RemoveAt(index);

        if (OnNodeRemoved != null) 
          OnNodeRemoved(this, clstop);

        clstop.Dispose();
        clstop = null;
      }

      // Holt alle Unterknoten im TopologyModus
      public ReadOnlyCollection<clsTopologyNode> GetChildren(clsTopologyNode parent)
      {
        List<clsTopologyNode> col = new List<clsTopologyNode>();
        int start = 0;
        int level  = 0;

        if (parent != null)
        {
          start = GetNodePosition(parent) + 1;
          level = parent.TreeLevel + 1;
        }

        for (int i = start; i < m_NodeList.Count; i++)
        {
          if (m_NodeList[i].TreeLevel != level)
          {
            break;
          }

          col.Add(m_NodeList[i]);
        }

        return col.AsReadOnly();
      }

      /// <summary>
      /// Inserts newnode after the last descendant of parent, then creates entries for the direct
      /// children of its project node; deeper levels are not expanded here. A null parent appends
      /// at the end.
      /// </summary>
      public void AddNode(clsTopologyNode parent, clsTopologyNode newnode)
      {
        int pos = -1;

        TriggerSafeCopy();

        #region Position holen

        if (parent != null)
        {
          pos = this.GetNodePosition(parent) + 1;
          clsTopologyNode cln;

          // Finds the first later entry not deeper than parent; e.g. [G(1), D(2), H(1)] with
          // parent G gives position 2, before H. When the last entry is still deeper, pos becomes
          // -1 and the node is appended. When parent is itself the last entry the loop never runs
          // and pos equals Count, which Insert also accepts as the end.
          for (int i = pos; i < m_NodeList.Count; i++)
          {
            cln = m_NodeList[i];

            if (cln.TreeLevel <= parent.TreeLevel)
            {
              pos = i;
              break;
            }
            else if ((i + 1) == m_NodeList.Count)
            {
              pos = -1;
              break;
            }
          }
        }

        #endregion

        // Die Position hat Vorrang. 
        if (pos >= 0)
        {
          m_NodeList.Insert(pos, newnode);
        }
        else
        {
          m_NodeList.Add(newnode);
          pos = m_NodeList.Count - 1;
        }

        if (OnNodeAdded != null)
          OnNodeAdded(this, newnode);

        //Wenn  neu in dne Liste,  prüfen ob Subdevices existieren und generieren

        if (newnode.NodeType == enumTopologyNodeType.ProjectDevice ||
            newnode.NodeType == enumTopologyNodeType.ProjectGateway)
        {
          PWID.Interfaces.IQuaneVelProjectNode proj = newnode.ProjectNode;

          if (proj != null && proj.Children.Count > 0)
          {
            bool visibledevice = true;
            PWID.Interfaces.IQuaneVelProjectNode subnode = null;
            int level = newnode.TreeLevel + 1;

            clsTopologyNode cstopo = null;

            // A single Channel child gets no entry, matching AddPWNode; in that case newnode
            // itself joins a running scan if it is not yet scanned.
            if (proj.Children.Count == 1)
            {
              subnode = proj.Children[0];
              if (subnode.NodeTyp == QuaneVelEnumProjectNodeTyp.Channel)
              {
                visibledevice = false;

                // Wenn Scan zur Laufzeit, dann muss der Knoten auch in die Scanliste
                if (this.ScanActive && newnode.ScanState == enumTopologyNodeScanState.NotScanned)
                  m_ScanList.Add(newnode);
              }
            }

            if (visibledevice)
            {
              for (int i = 0; i < proj.Children.Count; i++)
              {
                cstopo = new clsTopologyNode(m_Addin, this, proj.Children[i], newnode, level);
                // Each child goes right after the previous one, so the children keep project order
                // directly below newnode.
                pos++;
                m_NodeList.Insert(pos, cstopo);

                if (OnNodeAdded != null)
                  OnNodeAdded(this, cstopo);

                // Wenn Scan zur Laufzeit, dann muss der Knoten auch in die Scanliste
                if (this.ScanActive && cstopo.ScanState == enumTopologyNodeScanState.NotScanned)
                  m_ScanList.Add(cstopo);
              }
            }
          }
        }
      }

      /// <summary>
      /// Returns true only when some listener took the issue through OnStartIssue.
      /// </summary>
      public bool StartIssue(clsIssueBase issue)
      {
        bool retval = false;

        if (OnStartIssue != null)
        {
          retval = true;
          OnStartIssue(this, issue);
        }

        return retval;
      }

      public void NodeStateChangedToNotScanned(clsTopologyNode node)
      {
        if (OnNodeStateChangedToNotScanned != null)
          OnNodeStateChangedToNotScanned(this, node);
      }

      /// <summary>
      /// On a successful removal, finds the first entry whose SystemTag equals the removed Id and
      /// removes it with its whole subtree. E.g. [A(1), B(2), C(3), D(1)] with B removed gives
      /// index 1 and indexlowest 2, since D at level 1 ends the range. C is removed, then B; going
      /// backwards keeps the lower indexes valid.
      /// </summary>
      private void Project_RemoveProjectNodeEvent(object sender, QuaneVelEventActionProjectNodeArgs e)
      {
        if (e.Success)
        {
          int index = -1;
          int itstreelevel = 0;
          int indexlowest = 0;

          // Prüfen, ob eines der Nodes gelöscht wird
          for (int i = 0; i < m_NodeList.Count; i++)
          {
            if (m_NodeList[i].SystemTag == e.ProjectNode.Id)
            {
              itstreelevel = m_NodeList[i].TreeLevel;
              index = i;
              break;
            }
          }

          if (index >= 0)
          {
            indexlowest = m_NodeList.Count-1;

            for (int i = index + 1; i < m_NodeList.Count; i++)
            {
              if(m_NodeList[i].TreeLevel <= itstreelevel)
              {
                indexlowest = i-1;
                break;
              }
            }

            for (int i = indexlowest; i >= index; i--)
            {
              RemoveNode(i);              
            }
          }
        }
      }

      /// <summary>
      /// Ignored while a scan runs, while updates are blocked, or on failure. A node that already
      /// has an entry is skipped. Otherwise it is added under the entry of its first project
      /// parent, one level deeper. A node with no parent, or whose parent has no entry, is not
      /// added.
      /// </summary>
      private void Project_AddProjectNodeEvent(object sender, QuaneVelEventActionProjectNodeArgs e)
      {
        if (!m_ScanActive && !m_BlockUpdateOnAddNode && e.Success)
        {
          PWID.Interfaces.IQuaneVelProjectNode node = e.ProjectNode;

          if (node != null)
          {
            bool add = true;
            clsTopologyNode itsparent = null;

            for (int i = 0; i < m_NodeList.Count; i++)
            {
              if (m_NodeList[i].SystemTag == node.Id)
              {
                add = false;
                break;
              }
            }

            if (add && node.Parents.Count > 0)
            {
              PWID.Interfaces.IQuaneVelProjectNode parent = node.Parents[0];

              for (int i = 0; i < m_NodeList.Count; i++)
              {
                if (m_NodeList[i].SystemTag == parent.Id)
                {
                  itsparent = m_NodeList[i];
                  break;
                }
              }
            }

            if (itsparent != null)
            {
              AddNode(itsparent, new clsTopologyNode(m_Addin, this, node, itsparent, itsparent.TreeLevel + 1));
            }
          }
        }
      }

      // Wird ausgeführt, wenn das nächste Gateway getrennt werden soll
      private void ActionNodeListDisconnect_StateChanged(object sender, enumActionState newstate)
      {
        switch (newstate)
        {
          case enumActionState.DONECANCEL:
          case enumActionState.DONEERROR:
          case enumActionState.DONESUCCESS:
            DisconnectNextProjectNode();
            break;
        }
      }

      /// <summary>
      /// Resumes the scan after the previous node was disconnected; false keeps ScanNextNode from
      /// deciding again to disconnect the same previous node.
      /// </summary>
      private void ActionDisconnect_StateChanged(object sender, enumActionState newstate)
      {
        switch (newstate)
        {
          case enumActionState.DONECANCEL:
          case enumActionState.DONEERROR:
          case enumActionState.DONESUCCESS:
            if (m_ScanList != null)
              ScanNextNode(false);
            break;
        }
      }

      /// <summary>
      /// Takes the first queued gateway and sets the list to null once it is empty, so a later call
      /// does nothing. A gateway that is still connected or online is disconnected, and that
      /// action's completion calls this method again. One that is no longer connected is skipped by
      /// direct recursion.
      /// </summary>
      private void DisconnectNextProjectNode()
      {
        if (m_DisconnectProjectNodeList != null)
        {
          PWID.Interfaces.IQuaneVelProjectNode node = m_DisconnectProjectNodeList[0];
          this.m_DisconnectProjectNodeList.Remove(node);

          if (m_DisconnectProjectNodeList.Count == 0)
            m_DisconnectProjectNodeList = null;

            if (node.OnlineState == QuaneVelEnumNodeOnlineState.Connected ||
                node.OnlineState == QuaneVelEnumNodeOnlineState.Online)
            {
              clsBaseAction action  = null;
              
              action = new clsActionDisconnectNode(m_Addin, node, false);
              action.StateChanged += new clsBaseAction.DelgateStateChangedEvent(ActionNodeListDisconnect_StateChanged);
              action.StartAction();
            }
            else
            {
              DisconnectNextProjectNode();
            }
        }
      }

      // Startet den Scan des nächsten Knotens
      // Prüft vorher, ob es sich bei dem bearbeiteten Knoten um das Ende eines
      // Scanbereiches handelt und trennt dann das vorherige Gateway.
      // Beim Trennen des vorherigen wird dann der aktuelle Knoten gescannt.
      private void ScanNextNode(bool disconnectprev)
      {
        clsTopologyNode cln = null;
        bool scan = true;
        clsTopologyNode prev = null;
        clsTopologyNode check;

        if (m_ScanListCurrentIndex > 0)
          prev = m_ScanList[m_ScanListCurrentIndex - 1];

        #region Prüfung, ob Scan gestoppt wurde über Fehler im Kommuikationspfand

        lock (m_ScanListLockObject)
        {
          // Advances past every queued node that has an ancestor in Issue state, leaving cln as
          // the next node to scan, or null once the list is used up.
          do
          {
            if (m_ScanList == null || m_ScanList.Count <= m_ScanListCurrentIndex)
              break;

            cln = m_ScanList[m_ScanListCurrentIndex];

            if (cln != null)
            {
              check = null;
              // Es wird vor dem Start des Scans nochmals geprüft, ob ein
              // übergeordneter Schritt einen Fehler hat. Das Stoppen des Teilscans
              // ist sichert den Scan und verkürzt die Scanzeit
              check = cln.Parent;

              while (check != null)
              {
                if (check.ScanState == enumTopologyNodeScanState.Issue)
                {
                  cln = null;
                  break;
                }

                check = check.Parent;
              }
            }

            if (cln != null)
              break;

            m_ScanListCurrentIndex++;

          } while (cln == null);
        }

        #endregion

        #region Generische Disconnect-Prüfung

        // In jedem Fall prüfen, ob die vorherige Computerbox disconnected werden sollte
        // wenn ja, wird nach dem Trennen weiter gescannt (leere Liste ==> nichts trennen)
        if (prev != null)
        {
          // Nur trennen, wenn sich die Knoten nicht "zu nahe" kommen und es keinen
          // ursprünglich verbundenden Knoten darstellt
          if (disconnectprev && m_AutoDisconnectAfterScan && !prev.InitialConnected)
          {
            // Disconnects unless the next node is prev's child or shares prev's non-null parent.
            // E.g. prev D1 and next D2 both under gateway G keep G connected, while a next node
            // under another gateway H causes a disconnect. No next node always causes a
            // disconnect.
            if (cln == null || (prev != cln.Parent && (prev.Parent == null || prev.Parent != cln.Parent)))
            {
              clsBaseAction action = null;
              IQuaneVelProjectNode gw = null;

              // For a channel the disconnect targets its parent's project node; for any other type
              // it targets prev's own project node.
              if (prev.NodeType == enumTopologyNodeType.ProjectChannel)
                gw = prev.Parent.ProjectNode;
              else
                gw = prev.ProjectNode;

              action = new clsActionDisconnectNode(m_Addin, gw, false);
              action.StateChanged += new clsBaseAction.DelgateStateChangedEvent(ActionDisconnect_StateChanged);
              action.StartAction();

              // Wenn dieser  Case, dann ist  das ActionDisconnect_StateChanged für NächstenNode da.
              scan = false;
            }
          }
        }

        #endregion

        if (cln != null && !m_ScanStopped)
        {
          if (scan)
          {
            if (OnScanNodeStart != null)
              OnScanNodeStart(this, cln);

            // Hooked for each node and unhooked in Node_OnScanFinished, so every node reports
            // completion to this engine exactly once per run.
            cln.OnScanFinished += new DelegateOnScanFinished(Node_OnScanFinished);
            cln.StartScan();

            lock (m_LockObject)
            {
              // Stored under m_LockObject so StopScan can reach the running node.
              m_ScanListCurrentNode = cln;
            }
          }
        }
        else
        {
          m_ScanActive = false;

          // When a final disconnect is pending, teardown waits for its completion to call
          // ScanNextNode again and reach this branch with scan true.
          if (scan)
          {
            lock (m_ScanListLockObject)
            {
              m_ScanList = null;
            }

            if (OnScanFinished != null)
              OnScanFinished(this);

            if (m_AutoDisconnectAfterScan)
            {
              m_DisconnectProjectNodeList = new List<PWID.Interfaces.IQuaneVelProjectNode>();
              PWID.Interfaces.IQuaneVelProject proj = m_Addin.UIKernel.QuaneVelKernel.Project;
              PWID.Interfaces.IQuaneVelProjectNode itsgw = null;
              string id;

              // Queues gateways that are connected or online now but were not at construction
              // time; gateways connected before the engine was built stay connected.
              for (int i = 0; i < proj.Collection.Count; i++)
              {
                itsgw = proj.Collection[i];

                if (itsgw.NodeTyp == QuaneVelEnumProjectNodeTyp.Gateway)
                {
                  if (itsgw.OnlineState == QuaneVelEnumNodeOnlineState.Connected ||
                      itsgw.OnlineState == QuaneVelEnumNodeOnlineState.Online)
                  {
                    // Previous connected setzen, wenn gateway während Scan aused verbunden
                    id = itsgw.Id;
                    if (!this.m_ConnectedProjectIdCol.ContainsKey(id))
                      this.m_DisconnectProjectNodeList.Add(itsgw);
                  }
                }
              }

              if (m_DisconnectProjectNodeList.Count > 0)
              {
                DisconnectNextProjectNode();
              }
              else
              {
                m_DisconnectProjectNodeList = null;
              }
            }
          }
        }
      }

      /// <summary>
      /// Advances past the finished node and passes true, so its gateway may be disconnected before
      /// the next node starts.
      /// </summary>
      private void Node_OnScanFinished(object source)
      {
        clsTopologyNode cln = source as clsTopologyNode;

        lock (m_LockObject)
        {
          m_ScanListCurrentNode = null;
        }

        cln.OnScanFinished -= new DelegateOnScanFinished(Node_OnScanFinished);
        m_ScanListCurrentIndex++;
        ScanNextNode(true);
      }
      
      /// <summary>
      /// Any done state frees the single action slot, disposes the action and tells listeners no
      /// action is active.
      /// </summary>
      private void ActionStateChanged(object sender, enumActionState newstate)
      {        
        switch (newstate)
        {
          case enumActionState.DONECANCEL:
          case enumActionState.DONEERROR:
          case enumActionState.DONESUCCESS:
          m_ActiveAction.StateChanged -= new clsBaseAction.DelgateStateChangedEvent(ActionStateChanged);
          m_ActiveAction.Dispose();
          m_ActiveAction = null;

          if (OnActionActiveChange != null)
            OnActionActiveChange(this, false);
          
          break;
        }
      }

      private void PWErrHdl_AddEvent(object sender, QuaneVelEventActionErrorDescriptorArgs e)
      {
        // Ignored once the base reports disposal, since Dispose clears m_NodeList, which
        // AddPWError loops over.
        if (!base.IsDisposed)
          AddPWError(e.Error);
      }

      private PWBaseAddin.BaseClasses.clsPWBaseAddin m_Addin;
      private PWBaseAddin.BaseClasses.clsBaseAction m_ActiveAction;
      private PWID.Interfaces.IQuaneVelProject m_Project;
      private PWID.Interfaces.IQuaneVelSystemInformation m_QuaneVel;
      /// <summary>
      /// Holds the pre-order node list described on the class; clsTopologyNode entries in it are
      /// disposed by this engine.
      /// </summary>
      private List<clsTopologyNode> m_NodeList;
      /// <summary>
      /// Ids of gateways that were connected or online when the engine was built; auto-disconnect
      /// never closes these.
      /// </summary>
      private System.Collections.Hashtable m_ConnectedProjectIdCol;
      /// <summary>
      /// Queue of gateways to disconnect after a scan; null when no such chain is running.
      /// </summary>
      private List<PWID.Interfaces.IQuaneVelProjectNode> m_DisconnectProjectNodeList;
      // Liste mit Nodes, die Status noch nicht erreucht haben
      // NULL, wenn kein Scan aktiv ist
      private  List<clsTopologyNode> m_ScanList = null;
      /// <summary>
      /// Guards the creation and clearing of m_ScanList and reads of the entry at the current
      /// index.
      /// </summary>
      private object m_ScanListLockObject = new object();
      // Aktueller Node in der m_ScanList
      private int m_ScanListCurrentIndex;
      /// <summary>
      /// Node whose scan is running, or null between nodes; read and written under m_LockObject.
      /// </summary>
      private clsTopologyNode m_ScanListCurrentNode;
      /// <summary>
      /// Set by StopScan, checked in ScanNextNode and reset by StartScan.
      /// </summary>
      private Boolean m_ScanStopped;
      /// <summary>
      /// True from StartScan until the run ends or StopScan; it also blocks list updates from the
      /// add-node handler.
      /// </summary>
      private Boolean m_ScanActive;
      // Wird auf true gesetzt, wenn kein Update im Topology kommen soll
      private bool m_BlockUpdateOnAddNode;
      private bool m_IssueHandling = true;
      /// <summary>
      /// MinValue means no save time has been recorded yet, which makes the first TriggerSafeCopy
      /// call skip saving.
      /// </summary>
      private DateTime m_LastSafeCopy = System.DateTime.MinValue;
      private bool m_DoSafeCopy = true;
      /// <summary>
      /// Guards m_ScanListCurrentNode and the stop flags set by StopScan.
      /// </summary>
      private object m_LockObject = new object();

      /// <summary>
      /// Default used when the addin offers no topology extension; otherwise replaced in the
      /// constructor.
      /// </summary>
      protected bool m_AutoDisconnectAfterScan = true;

      // Errorhandler des QuaneVel
      private PWID.Interfaces.IQuaneVelErrorHandler m_PWErrHdl;
    }
}
