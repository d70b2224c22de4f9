/*
 * Keeps the DTM catalogue as raw bytes in a file, and other values in a tree of persistent data
 * items addressed by '/'-separated paths. SetPersistentDataItem must supply the root before the
 * path methods are used. Find walks the path for all of them and creates missing items only for
 * SetValue.
 */
using System;
using System.IO;
using System.Linq;
using OEMFDTContainer.Runtime.Data;
using PWID.Interfaces;
using PWUtil5;

namespace PWDO_FDT.DbAdapter
{
    /// <summary>
    /// Storage of the container runtime: the DTM catalogue in its own file (PWFDTCONTAINER.CAT),
    /// the frame project in the persistent data of the device object ('/'-separated item paths).
    /// </summary>
    internal class DBAdapter2 : clsBase, IDBAdapter2
    {
        private readonly string m_CatalogueFile;
        private IQuaneVelPersistentDataItem m_Root;

        public DBAdapter2(IQuaneVelKernel pwbo, clsLanguage language, string cataloguefile)
        {
            m_CatalogueFile = cataloguefile;
        }

        internal void SetPersistentDataItem(IQuaneVelPersistentDataItem item)
        {
            m_Root = item;
        }

        private IQuaneVelPersistentDataItem Find(string path, bool create)
        {
            IQuaneVelPersistentDataItem item = m_Root;
            // Empty segments are dropped, so "/a//b/" walks the same items as "a/b", and an empty
            // path yields the root itself.
            foreach (string name in path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (item == null) return null;
                // For "a/b" with create set and "b" missing, "a" is looked up and then "b" is
                // added under it with a null value.
                item = item.GetItem(name) ?? (create ? item.AddItem(name, null) : null);
            }
            return item;
        }

        public byte[] LoadCatalogue()
        {
            // A missing file gives null instead of an exception.
            return File.Exists(m_CatalogueFile) ? File.ReadAllBytes(m_CatalogueFile) : null;
        }

        public void SaveCatalogue(byte[] data)
        {
            File.WriteAllBytes(m_CatalogueFile, data);
        }

        public object GetValue(string path)
        {
            IQuaneVelPersistentDataItem item = Find(path, false);
            return item == null ? null : item.Value;
        }

        public void SetValue(string path, object value)
        {
            Find(path, true).Value = value;
        }

        public string[] GetNames(string path)
        {
            IQuaneVelPersistentDataItem item = Find(path, false);
            return item == null ? new string[0] : item.Items.Select(i => i.Name).ToArray();
        }

        public bool Remove(string path)
        {
            int pos = path.LastIndexOf('/');
            // For "a/b/c" pos is 3, so "c" is removed from "a/b". With no slash, pos is -1 and the
            // whole path names a direct child of the root.
            IQuaneVelPersistentDataItem parent = pos < 0 ? m_Root : Find(path.Substring(0, pos), false);
            return parent != null && parent.RemoveItem(path.Substring(pos + 1));
        }
    }
}
