/*
 * A catalogue item for a communication node that also knows whether it can be scanned and which
 * catalogue devices it can host. Scanability is decided once in the constructor; the device list
 * is built on first read from the state machine's model and then cached for the object's lifetime.
 */
#region

using System;
using System.Collections.Generic;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Actions;
using PWDC.Classes.Data.DataFile;
using PWID.Classes;
using PWID.Interfaces;
using PWUtil5;

#endregion

namespace PWDC.Classes.Data {
    public class clsCatalogueItemCommunication : clsCatalogueItem {
        #region constructor

        public clsCatalogueItemCommunication(IQuaneVelCatalogueNode catnod, clsDataFileCatalogueItem pwdcinfo,
            IQuaneVelSystemInformation pwinf, clsStateMachine statemachine)
            : base(catnod, pwdcinfo) {
            m_StateMachine = statemachine;

            // Scanable starts true from its initializer; a node with a null or empty DTM root path
            // becomes unscanable unless one of its protocols has a built-in XSL transformation
            // file of either lookup kind.
            if (string.IsNullOrEmpty(catnod.DtmRootPath)) {
                Scanable = false;

                //DTM does not have a dynamic data model. Is there a build in xsl transformation?
                foreach (QuaneVelProtocol proto in catnod.SupportedProtocols) {
                    if (!String.IsNullOrEmpty(clsActionScanBase.GetFDT121XslTransformationFile(proto.Id, pwinf)) ||
                        !String.IsNullOrEmpty(clsActionScanBase.GetFDT12XslTransformationFile(proto.Id, pwinf))) {
                        //build in xslt transformation file exist
                        Scanable = true;
                        break;
                    }
                }
            }
        }

        #endregion

        #region public fields

        public readonly bool Scanable = true;
        #endregion

        #region public Properties

        public List<clsCatalogueItem> DeviceList {
            get {
                // Filtering and sorting run only on first access; later changes to the model's
                // device list are not reflected.
                if (m_DeviceList == null) {
                    SortedList<string, clsCatalogueItem> srtlst = new SortedList<string, clsCatalogueItem>();

                    //filter
                    bool bFound;
                    foreach (clsCatalogueItem catcurr in m_StateMachine.Model.CatalogueDeviceList) {
                        bFound = false;
                        // A device qualifies when any protocol this node supports has the same Id
                        // as any protocol the device requires; the inner and outer breaks stop at
                        // the first such pair.
                        foreach (QuaneVelProtocol proto1 in CatalogueNode.SupportedProtocols) {
                            foreach (QuaneVelProtocol proto2 in catcurr.CatalogueNode.RequiredProtocols) {
                                if (proto1.Id == proto2.Id) {
                                    bFound = true;
                                    break;
                                }
                            }
                            if (bFound) {
                                break;
                            }
                        }
                        if (bFound) {
                            // The sort key joins name, vendor, version and DTM id with spaces, for
                            // example "Sensor VendorA 1.2 X7", so the list is ordered by name
                            // first; keys must be unique because SortedList.Add throws on a
                            // duplicate.
                            srtlst.Add(catcurr.CatalogueNode.Name + " " + catcurr.CatalogueNode.Vendor + " " +
                                       catcurr.CatalogueNode.Version + " " + catcurr.CatalogueNode.DTMId, catcurr);
                        }
                    }

                    m_DeviceList = new List<clsCatalogueItem>(srtlst.Values);
                }
                return m_DeviceList;
            }
        }

        #endregion

        #region private members

        private clsStateMachine m_StateMachine;
        private List<clsCatalogueItem> m_DeviceList;

        #endregion
    }
}
