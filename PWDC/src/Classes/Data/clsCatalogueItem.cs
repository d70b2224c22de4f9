/*
 * Pairs a catalogue node with its stored data-file entry and exposes the node's name and icon in
 * forms a WPF view can bind to.
 */
#region

using System.Windows.Media;
using PWDC.Classes.Data.DataFile;
using PWDC.Classes.Extensions;
using PWID.Classes;
using PWID.Interfaces;

#endregion

namespace PWDC.Classes.Data {
    public class clsCatalogueItem {
        #region constructor

        public clsCatalogueItem(IQuaneVelCatalogueNode catnod, clsDataFileCatalogueItem pwdcinfo) {
            CatalogueNode = catnod;
            PWDCInfo = pwdcinfo;
        }

        #endregion

        #region public fields

        public readonly IQuaneVelCatalogueNode CatalogueNode;
        public readonly clsDataFileCatalogueItem PWDCInfo;

        #endregion

        #region public Properties

        public string Caption {
            get { return CatalogueNode.Name; }
        }

        #endregion

        #region public Properties

        public ImageSource DeviceIcon {
            get {
                ImageSource imgsrc = null;

                // A node without an icon yields null rather than an empty image, so bindings must
                // tolerate null.
                if (CatalogueNode.Icon != null) {
                    imgsrc = CatalogueNode.Icon.ToImageSource();
                }
                return imgsrc;
            }
        }

        #endregion
    }
}
