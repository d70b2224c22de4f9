/*
 * Presents a catalogue node as a selectable match candidate, either on its own or carrying the
 * match result it came from, with a caption and icon for display.
 */
#region

using System;
using System.Windows.Media;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWDC.Classes.Extensions;
using PWID.Classes;
using PWID.Interfaces;

#endregion

namespace PWDC.Classes.Data {
    public class clsCatalogueMatchItem {
        #region constructor

        public clsCatalogueMatchItem(IQuaneVelCatalogueNode catnod) {
            CatalogueNode = catnod;
        }

        /// <summary>
        /// Chaining to the node constructor sets CatalogueNode first; this overload then records
        /// the match and copies its percentage.
        /// </summary>
        public clsCatalogueMatchItem(clsCatalogueMatch catmatch)
            : this(catmatch.CatalogueNode) {
            CatalogueMatch = catmatch;
            MatchValue = catmatch.MatchValue;
        }

        #endregion

        #region public fields

        public readonly clsCatalogueMatch CatalogueMatch;
        public readonly IQuaneVelCatalogueNode CatalogueNode;
        /// <summary>
        /// A node-only item keeps 100 here and has no CatalogueMatch.
        /// </summary>
        public readonly int MatchValue = 100;
        /// <summary>
        /// No constructor assigns SupportLevel, so it is always Specific.
        /// </summary>
        public readonly enumSupportLevel SupportLevel = enumSupportLevel.Specific;

        #endregion

        #region public Properties

        public string Caption {
            get {
                String s = CatalogueNode.Name + " (" + CatalogueNode.Vendor;
                if (CatalogueMatch != null) {
                    // The percentage appears only for items built from a match: "Valve (VendorA)"
                    // versus "Valve (VendorA/85%)".
                    s = s + "/" + MatchValue.ToString() + "%";
                }
                s = s + ")";
                return s;
            }
        }

        #endregion

        #region public Properties

        public ImageSource DeviceIcon {
            get {
                ImageSource imgsrc = null;

                if (CatalogueNode.Icon != null) {
                    imgsrc = CatalogueNode.Icon.ToImageSource();
                }
                return imgsrc;
            }
        }

        #endregion
    }
}
