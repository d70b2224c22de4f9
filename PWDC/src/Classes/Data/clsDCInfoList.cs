/*
 * List of data files of type T read from .pwdc files, taken either from every matching file in a
 * directory or from an explicit list of paths. Each file is parsed and its description element
 * located. A new T is then created through Activator and filled from that element. Files that fail
 * to parse, lack a description or are not IsValid are skipped silently. AddUnique keeps entries
 * unique by Hashkey, compared ignoring case with the invariant culture, and lookups are linear
 * scans.
 */
using PWDC.Classes.Data.DataFile;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml;
using System.Xml.XPath;

namespace PWDC.Classes.Data
{
    public class clsDCInfoList<T> : List<clsDataFileBase> where T: clsDataFileBase
    {
        #region private constants
        /// <summary>
        /// Muster zur Ermittlung aller Scanlistendateien
        /// </summary>
        private const String CSCANLISTPATTERN = "*" + clsDataFileBase.CFILEEXTENSION;
        #endregion

        #region private variables

        private clsModel m_Model = null;

        private Object m_LockObject = new object();
        #endregion

        #region constructor&destructor

        /// <summary>
        /// Loading runs inside the constructor, so the list is complete when construction returns;
        /// the model is only stored.
        /// </summary>
        internal clsDCInfoList(String scanlistdir, clsModel model)
        {
            m_Model = model;
            LoadScanDescriptionList(scanlistdir);
        }

        /// <summary>
        /// filelist must not be null, since ToArray is called on it; paths without the .pwdc
        /// extension are ignored.
        /// </summary>
        internal clsDCInfoList(List<String> filelist, clsModel model)
        {
            m_Model = model;
            LoadScanDescriptionList(filelist.ToArray());
        }
        #endregion

        #region private methods
        /// <summary>
        /// Liest die beschreibung aller Scans ein
        /// </summary>
        protected void LoadScanDescriptionList(String[] files)
        {
            // Clear runs first, so a null array, as from a missing directory, results in an empty
            // list.
            Clear();

            if (files != null)
            {

                //alle Files in der Scanliste Durchgehen
                foreach (String filename in files)
                {
                    //Nur auf .pwdc Dateien achten
                    if (String.Compare(Path.GetExtension(filename), clsDataFileBase.CFILEEXTENSION, true) == 0)
                    {
                        XmlDocument doc = new XmlDocument();
                        doc.XmlResolver = null;
                        try
                        {

                            doc.Load(filename);
                        }
                        catch (Exception)
                        {
                            doc = null;
                        }
                        if (doc != null)
                        {
                            //wenn es um die beschreibung geht, dann wird sie ausgelesen
                            XmlElement descEl = (XmlElement)doc.DocumentElement.SelectSingleNode(clsDataFileBase.CDESCRITIONPATH);
                            if (descEl != null)
                            {
                                // T needs a public parameterless constructor, or CreateInstance
                                // throws MissingMethodException, which is not caught here.
                                clsDataFileBase file = (T)Activator.CreateInstance(typeof(T));
                                // Only the description element is passed on, so the file is not
                                // parsed a second time.
                                file.LoadData(filename, descEl);
                                if (file.IsValid)
                                {
                                    AddUnique(file);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Liest die beschreibung aller Scans aus einem Verzeichnis ein
        /// </summary>
        protected void LoadScanDescriptionList(String scanlistdir)
        {
            String[] files = null;
            // The search pattern already limits results to .pwdc; the array overload checks the
            // extension again.
            if (Directory.Exists(scanlistdir))
                files = Directory.GetFiles(scanlistdir, CSCANLISTPATTERN);

            LoadScanDescriptionList(files);
        }

        #endregion private methods

        #region public methods
        /// <summary>
        /// Returns the first entry whose Hashkey matches ignoring case, or null.
        /// </summary>
        public clsDataFileBase GetItemByHashkey(String hashkey)
        {
            clsDataFileBase retval = null;

            foreach (clsDataFileBase file in this)
            {
                if (String.Compare(file.Hashkey, hashkey, true, CultureInfo.InvariantCulture) == 0)
                {
                    retval = file;
                    break;
                }
            }

            return retval;
        }

        /// <summary>
        /// Uniqueness holds only for entries added through this method; the inherited Add and
        /// Insert do not check. Example: with the file path as Hashkey, dir\A.pwdc and dir\a.PWDC
        /// are the same key, so the second is not added.
        /// </summary>
        public void AddUnique(clsDataFileBase file)
        {
            if (!ContainsHashkey(file.Hashkey))
            {
                this.Add(file);
            }
        }

        public Boolean ContainsHashkey(String hashkey)
        {
            Boolean retval = false;

            foreach (clsDataFileBase file in this)
            {
                if (String.Compare(file.Hashkey, hashkey, true, CultureInfo.InvariantCulture) == 0)
                {
                    retval = true;
                    break;
                }
            }

            return retval;
        }
        #endregion
    }
}
