/*
 * Base for named data items that serialize themselves to XML. SaveData wraps whatever a subclass
 * writes in DoSaveData inside an element named after the item, while LoadData hands the element
 * straight to DoLoadData. A static factory picks a concrete subclass from a name-to-type table and
 * constructs it with the item name.
 */
#region

using System;
using System.Xml;

#endregion

namespace PWDC.Classes.Data.DataItem {
    public abstract class clsDataItemBase {
        #region protected Constructors

        protected clsDataItemBase(string name) {
            Name = name;
        }

        #endregion

        #region public members

        public readonly string Name = "";

        #endregion

        #region public Properties

        public virtual string Value {
            get { return ""; }
        }

        public bool Valid {
            get { return !string.IsNullOrEmpty(Name); }
        }

        #endregion

        #region private Methods

        /// <summary>
        /// An exact key match wins and stops the search; otherwise the type under the empty key, if
        /// present, is the fallback. For a table {"": A, "Temp": B}, "Temp" yields a B and "Flow"
        /// yields an A; a null table or no usable entry returns null.
        /// </summary>
        public static clsDataItemBase FactoryGetDataItem(
            System.Collections.Generic.Dictionary<string, Type> typelist, string name) {
            clsDataItemBase retobj = null;
            Type objtype = null;

            if (typelist != null) {
                //find type
                foreach (System.Collections.Generic.KeyValuePair<string, Type> kvtype in typelist) {
                    if (kvtype.Key == name) {
                        objtype = kvtype.Value;
                        break;
                    }
                    else if (kvtype.Key == "") {
                        objtype = kvtype.Value;
                    }
                }

                if (objtype != null) {
                    // The chosen type needs a constructor taking a single string, which receives
                    // the name.
                    retobj = (clsDataItemBase) Activator.CreateInstance(objtype, name);
                }
            }

            return retobj;
        }

        #endregion

        #region public Methods

        public virtual void InitializeData(string data) {
        }

        public void SaveData(XmlTextWriter wrt) {
            wrt.WriteStartElement(Name);
            DoSaveData(wrt);
            wrt.WriteEndElement();
        }

        public void LoadData(XmlElement element) {
            DoLoadData(element);
        }

        protected abstract void DoLoadData(XmlElement element);

        protected abstract void DoSaveData(XmlTextWriter wrt);

        #endregion
    }
}
