/*
 * Lets the user pick a communication entry from the catalogue, grouped either by vendor or by
 * protocol. The stored "CommunicationSort" setting chooses the grouping at construction. Changing
 * SortType writes the setting back and raises notifications so the bound list is read again.
 * CatalogItemList builds each grouping lazily and caches it in its own field. HandleState always
 * moves on to CommunicationParameter.
 */
using System.Collections.Generic;
using PWDC.Classes.Data;
using PWID.Classes;

namespace PWDC.Classes.States
{
		internal class clsStateSelectCommunication : clsState
		{
				#region Member

				private List<clsSortValue> m_VendorList;
				private List<clsSortValue> m_ProtocollList;
				private int m_SortType;
			    #endregion

				#region constructor

				public clsStateSelectCommunication( clsStateMachine statemachine )
						: base( enumState.SelectCommunication, statemachine )
				{
					    // Any stored value other than "Vendor", including the "Physics" written by
					    // the setter, selects protocol grouping.
					    m_SortType = Model.GetSettingElement("CommunicationSort", "Vendor") == "Vendor" ? (int)clsSortValue.enumSortType.Vendor : (int)clsSortValue.enumSortType.Protocol;
				}

				#endregion constructor

				public override void HandleState()
				{
						enumState nextState = enumState.CommunicationParameter;

						StateMachine.SetState( nextState );
				}

				#region Properties

				public int SortType
				{
						get { return m_SortType; }
						set
						{
								// Assigning the current value writes no setting and raises no
								// notifications.
								if (m_SortType != value)
								{
										m_SortType = value;
									Model.SetSettingElement("CommunicationSort", m_SortType == (int)clsSortValue.enumSortType.Vendor ?"Vendor" : "Physics");
										OnPropertyChanged("SortType");
										// The grouped list depends on SortType, so the list
										// binding is told to refresh as well.
										OnPropertyChanged("CatalogItemList");
								}
						}
				}

				public List<clsSortValue> CatalogItemList
				{
						get
						{
								List<clsSortValue> res = null;
								// Every sort type other than Vendor falls through to protocol
								// grouping.
								if (m_SortType == (int)clsSortValue.enumSortType.Vendor)
								{
										// Once built, each list is reused. Nothing in this class
										// clears either cache, so later catalogue changes are not
										// picked up here.
										if (m_VendorList == null)
										{
												// The SortedList keys groups by vendor name in
												// default string-comparer order. For example, items
												// from vendors B, A, B give group A with one item,
												// then group B with two.
												SortedList<string, clsSortValue> list = new SortedList<string, clsSortValue>();

												foreach (clsCatalogueItemCommunication catalogueItem in Model.CatalogueCommunicationList)
												{
														clsSortValue vendor = null;
														if (!list.ContainsKey(catalogueItem.CatalogueNode.Vendor))
														{
																vendor = new clsSortValue(catalogueItem.CatalogueNode.Vendor);
																list.Add(vendor.Caption, vendor);
														}
														else
														{
																vendor = list[catalogueItem.CatalogueNode.Vendor];
														}
														vendor.CatalogueList.Add(catalogueItem);
												}

												// The values are copied out in key order, so the UI
												// sees the groups sorted.
												m_VendorList = new List<clsSortValue>();
												foreach (KeyValuePair<string, clsSortValue> pair in list)
												{
														m_VendorList.Add(pair.Value);
												}
										}
										res = m_VendorList;
								}
								else
								{
										if (m_ProtocollList == null)
										{
												SortedList<string, clsSortValue> list = new SortedList<string, clsSortValue>();

												foreach (clsCatalogueItemCommunication catalogueItem in Model.CatalogueCommunicationList)
												{
													// An item joins one group for each protocol it
													// supports. An item with two protocols appears
													// twice, and one with no protocols appears in no
													// group.
													foreach (QuaneVelProtocol protocol in catalogueItem.CatalogueNode.SupportedProtocols)
													{                       
														clsSortValue protocolGroup = null;
														if (!list.ContainsKey(protocol.Name))
														{
															protocolGroup = new clsSortValue(protocol.Name);
																list.Add(protocolGroup.Caption, protocolGroup);
														}
														else
														{
															protocolGroup = list[protocol.Name];
														}
														protocolGroup.CatalogueList.Add(catalogueItem);    
													}                                                           
												}

												m_ProtocollList = new List<clsSortValue>();
												foreach (KeyValuePair<string, clsSortValue> pair in list)
												{
														m_ProtocollList.Add(pair.Value);
												}
										}
										res = m_ProtocollList;
								}
								return res;
						}
				}


				public override System.Type UIType
				{
						get
						{
								return typeof( Controls.States.ctrlStateWpfSelectCommunication );
						}
				}

				#endregion Properties
		}
}
