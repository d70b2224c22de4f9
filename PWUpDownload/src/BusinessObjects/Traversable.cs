using System;
using System.Collections;
using PWUtil5;
using PWID.Interfaces;

namespace PWUpDownload.BusinessObjects
{
    /// <summary>
    /// Objects of this class are the nodes of the tree, that we use to collect 
    /// data from QuaneVel.
    /// </summary>
    public class Traversable : clsPWBase, IComparable
    {
        /// <summary>
        /// A traversable object contains childobjects.
        /// </summary>
        private ArrayList mChilds = new ArrayList();

        /// <summary>
        /// The name of this traversable object.
        /// </summary>
        public virtual string Name { get; protected set; }

        /// <summary>
        /// Collected children of this node.
        /// </summary>
        public Traversable[] Childs
        {
            // Returns a fresh array copy; changing it does not alter the node's children.
            get
            {
                return (Traversable[])this.mChilds.ToArray(typeof(Traversable));
            }
            set
            {
                // Replaces all children; a null value leaves the node with none.
                this.mChilds.Clear();
                if (value != null)
                {
                    foreach (Traversable n in value)
                    {
                        this.mChilds.Add(n);
                    }
                }
            }
        }

        /// <summary>
        /// Make us sortable.
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public int CompareTo(object obj)
        {
            Traversable t = obj as Traversable;
            if (t != null)
            {
                // Orders by Name; an object that is not a Traversable compares as equal.
                return this.Name.CompareTo(t.Name);
            }
            return 0;
        }

        /// <summary>
        /// Create a traversable object with specified childs.
        /// </summary>
        /// <param name="childs">List of childs.</param>
        public Traversable(ArrayList childs)
        {
            // Name of the synthetic root that groups the project's top-level devices.
            this.Name = "HOST PC";
            if (childs != null && childs.Count > 0)
            {
                this.mChilds.Clear();
                foreach (IQuaneVelProjectNode pn in childs)
                {
                    this.mChilds.Add(new UpDownNode(pn, this));
                }
            }
            // Children are kept sorted by Name, which sets the order of every tree walk.
            this.mChilds.Sort();
        }

        /// <summary>
        /// Create a traversable object according to the corresponding ProjectNode.
        /// The prperty childs of the projectnode is traversed.
        /// </summary>
        /// <param name="pn"></param>
        public Traversable(IQuaneVelProjectNode pn)
        {
            if (pn != null)
            {
                Name = pn.Tagname;
            }
            // Called even when pn is null, so a null project node throws in InitChilds.
            InitChilds(pn);
        }

        /// <summary>
        /// Fill the childs ArrayList with UpDownNode's.
        /// </summary>
        /// <param name="pn"></param>
        private void InitChilds(IQuaneVelProjectNode pn)
        {
            this.mChilds.Clear();
            if (pn.Children != null && pn.Children.Count > 0)
            {
                for (int iChildren = pn.Children.Count, ii = 0; ii < iChildren; ii++)
                {
                    // Each child is wrapped with this node as parent, so building one UpDownNode
                    // builds its whole subtree.
                    UpDownNode n = new UpDownNode(pn.Children[ii], this);
                    this.mChilds.Add(n);
                }
                this.mChilds.Sort();
            }
        }
    }
}
