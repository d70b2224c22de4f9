/*
 * Holds one device's identification as an ordered list of clsSemanticId entries: eight fixed
 * entries keyed by enumSemanticId, plus named entries (SemanticId Undefined) that are keyed by
 * their semantic name. Entries are filled from a DeviceIdentInfo, a DeviceScanInfo or an XML
 * DeviceIdentification element, and GetXml writes them back out as such an element. Every fill
 * path goes through the SetData overloads, which update the matching entry or append a new one. A
 * description list, chosen once from the first protocol's Id, maps protocol-specific names to
 * semantic names and supplies implicit entries. IsEqualDevice and IsEqualList compare two lists by
 * key and value.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Xml;
using PWID.Classes;
using Fdt;
using Fdt.Dtm;
using Fdt.Dtm.Network;

namespace PWBaseAddin.TopologyScan.Classes
{
  public class clsSemanticIdList : PWBaseAddin.BaseClasses.clsPWBaseClass
  {
    /// <summary>
    /// Ordered entries. The constructor seeds the first eight, and named entries are appended after
    /// them. Dispose sets this to null, so any later call that walks it throws
    /// NullReferenceException.
    /// </summary>
    private List<clsSemanticId> m_List;
    /// <summary>
    /// Set only when a DeviceScanInfo is read. Reading from XML resets it to null but leaves
    /// m_DeviceAddressProtocolId unchanged.
    /// </summary>
    private DeviceAddress m_DeviceAddress = null;
    private Guid m_DeviceAddressProtocolId = Guid.Empty;

    /// <summary>
    /// Clone reads index 0, so it needs at least one protocol. A list built with a null protocol
    /// starts empty here.
    /// </summary>
    private List<QuaneVelProtocol> m_ProtocolList;
    /// <summary>
    /// Chosen once, in the constructor. AddProtocol does not change it.
    /// </summary>
    private clsSemanticIdDescriptionList m_SemanticIdDescList = null;

    /// <summary>
    /// Seeds the eight fixed entries with empty values. Later SetData calls only update these and
    /// never add a second entry with the same enum id.
    /// </summary>
    public clsSemanticIdList(QuaneVelProtocol protocol)
    {
      m_List = new List<clsSemanticId>();
      m_List.Add(new clsSemanticId(enumSemanticId.Protocol, "Protocol", ""));
      m_List.Add(new clsSemanticId(enumSemanticId.IdDeviceTag, "Tag", ""));
      m_List.Add(new clsSemanticId(enumSemanticId.IdSerialNumber, "Serial number", ""));
      m_List.Add(new clsSemanticId(enumSemanticId.IdAddress, "Address", ""));
      m_List.Add(new clsSemanticId(enumSemanticId.DTMName, "", ""));
      m_List.Add(new clsSemanticId(enumSemanticId.DTMVendor, "", ""));
      m_List.Add(new clsSemanticId(enumSemanticId.DTMDescription, "", ""));
      m_List.Add(new clsSemanticId(enumSemanticId.DTMVersion, "", ""));

      m_ProtocolList = new List<QuaneVelProtocol>();
      if (protocol != null)
      {
        m_ProtocolList.Add(protocol);
        // The description list is selected by the first protocol's Id. With no protocol it is
        // selected with an empty string.
        m_SemanticIdDescList = clsSemanticIdDescriptionList.GetSemanticIdDescriptionList(protocol.Id);
      }
      else
        m_SemanticIdDescList = clsSemanticIdDescriptionList.GetSemanticIdDescriptionList("");
    }

    /// <summary>
    /// Accepts either the DeviceIdentification element itself or a parent of it. For a parent, only
    /// the first direct child with that local name is read. If there is none, the list keeps just
    /// its seeded entries.
    /// </summary>
    public clsSemanticIdList(XmlElement rootelement, QuaneVelProtocol protocol)
      : this(protocol)
    {
      if (rootelement.LocalName == "DeviceIdentification")
        FillByScanIdentification(rootelement, true);
      else
      {
        XmlElement elementdeviceident = null;
        for (int i = 0; i < rootelement.ChildNodes.Count; i++)
        {
          elementdeviceident = rootelement.ChildNodes[i] as XmlElement;
          if (elementdeviceident != null && elementdeviceident.LocalName == "DeviceIdentification")
          {
            FillByScanIdentification(elementdeviceident, true);
            break;
          }
        }
      }
    }

    /// <summary>
    /// Only drops the list reference. After this, the members that walk m_List fail.
    /// </summary>
    protected override bool Dispose(bool disposing)
    {
      m_List = null;
      return base.Dispose(disposing);      
    }

    /// <summary>
    /// Turns one XML element into an entry. In IdValue mode (idvaluesflag true) the semantic name
    /// comes from the ident:name attribute; otherwise it is the element's local name. The
    /// protocol-specific name and the value come from the ident:protocolSpecificName and
    /// ident:value attributes.
    /// </summary>
    private void SetData(XmlElement element, bool idvaluesflag)
    {
      enumSemanticId semanticenum = enumSemanticId.Undefined;
      string semanticname = "";
      string name = "";
      string value = "";
      List<string> valuematch = new List<string>();
      string valuenomatch = "";
      string[] semnames = Enum.GetNames(typeof(enumSemanticId));
      bool regexprflag = false;
      bool notappliccable = false;

      if (element.HasAttribute("ident:protocolSpecificName"))
        name = element.Attributes["ident:protocolSpecificName"].Value;
      // "not applicable" is a marker, not a name. GetXml writes that marker and puts the real name
      // into ident:name, so here the name is read back from ident:name and the flag is set.
      if (name == "not applicable")
      {
        notappliccable = true;
        if (element.HasAttribute("ident:name"))
          name = element.Attributes["ident:name"].Value;
        else
          name = "";
      }
      if (!idvaluesflag)
        semanticname = element.LocalName;
      else
        if (element.HasAttribute("ident:name"))        
          semanticname = element.Attributes["ident:name"].Value;
        else
          semanticname = "";
      
      regexprflag = false;
      if ( element.HasAttribute("ident:value") )
        value = element.Attributes["ident:value"].Value;
      else
        value = "";
      
      // Only the first RegExpr child is read, because of the break. Each of its match and nomatch
      // attributes, when present, sets regexprflag. Its LocalName is "RegExpr" whether or not it
      // carries the ident prefix written by GetXml.
      foreach (XmlNode node in element.ChildNodes)
      { 
        XmlElement subelement = node as XmlElement;
        if (subelement != null && subelement.LocalName == "RegExpr")
        {
          if (subelement.HasAttribute("match"))
          {
            valuematch.Add(subelement.Attributes["match"].Value);
            regexprflag = true;
          }
          if (subelement.HasAttribute("nomatch"))
          {
            valuenomatch = subelement.Attributes["nomatch"].Value;
            regexprflag = true;
          }
          break;
        }
      }
      semanticenum = enumSemanticId.Undefined;
      // The name must equal an enum member name exactly, including case. For example, an element
      // named IdDeviceTag maps to enumSemanticId.IdDeviceTag, while IdHardwareRevision is not
      // among the seeded members and stays Undefined.
      for (int i = 0; i < semnames.Length; i++)
      {
        if (semanticname == semnames[i])
        {
          semanticenum = (enumSemanticId)Enum.Parse(typeof(enumSemanticId), semanticname);
          break;
        }
      }
      // Fixed entries take only the name and value. Regex data and the not-applicable flag read
      // above are used only for named entries.
      if (semanticenum == enumSemanticId.Undefined)
        SetData(semanticname, name, idvaluesflag, value, valuematch, valuenomatch, regexprflag, notappliccable);
      else
        SetData(semanticenum, name, value);
    }

    public ReadOnlyCollection<QuaneVelProtocol> ProtocolList
    {
      get
      {
        // A read-only wrapper over the live list, so protocols added later show through it.
        return m_ProtocolList.AsReadOnly();
      }
    }

    public DeviceAddress DeviceAddress
    {
      get { return m_DeviceAddress; }
    }
    
    public Guid DeviceAddressProtocolId
    {
      get { return m_DeviceAddressProtocolId; }
    }

    /// <summary>
    /// Returns the live list, so callers can add, remove or reorder entries directly.
    /// </summary>
    public List<clsSemanticId> List
    {
      get
      {
        return m_List;
      }
    }

    /// <summary>
    /// Rebuilds the list from the protocols and replays each entry through SetData. Fixed entries
    /// copy only their Value, so their Name and any regex data come from the new list's seeded
    /// defaults. The clone's description list is again chosen from protocol index 0.
    /// </summary>
    public clsSemanticIdList Clone()
    {
      clsSemanticIdList SemanticList = new clsSemanticIdList(m_ProtocolList[0]);
      for (int i = 1; i < m_ProtocolList.Count; i++)
        SemanticList.AddProtocol(m_ProtocolList[i]);

      foreach (clsSemanticId SemanticId in m_List)
      {
        // Named entries are appended to the clone in source order, because each SemanticName is
        // new there. Their flags, name and match data are passed across unchanged.
        if(SemanticId.SemanticId == enumSemanticId.Undefined)
          SemanticList.SetData(SemanticId.SemanticName, SemanticId.Name, SemanticId.IdValuesFlag, SemanticId.Value, SemanticId.ValueMatch, SemanticId.ValueNoMatch, SemanticId.RegExprFlag, SemanticId.NotAppliccable);
        else
          SemanticList.SetData(SemanticId.SemanticId, SemanticId.Value);          
      }
      return SemanticList;
    }

    public void AddProtocol(QuaneVelProtocol protocol)
    {
      m_ProtocolList.Add(protocol);
    }


    
    /// <summary>
    /// Only named entries, and the Protocol entry when checkprotocol is true, are compared. The
    /// fixed tag, serial number, address and DTM entries are ignored. Each compared entry needs an
    /// entry in devidlist with the same SemanticId, SemanticName and Name, and an equal Value. If
    /// no entry qualifies (checkprotocol false and no named entries), the result stays false.
    /// </summary>
    public bool IsEqualDevice(clsSemanticIdList devidlist, bool checkprotocol = true)
    {
      bool returnvalue = false;
      
      foreach (clsSemanticId src in m_List)
      {
        if ( (src.SemanticId == enumSemanticId.Undefined) || (checkprotocol && src.SemanticId == enumSemanticId.Protocol) )
        {
          returnvalue = false;
          foreach (clsSemanticId dest in devidlist.List)
          {
            if ( (src.SemanticId == dest.SemanticId) && (src.SemanticName == dest.SemanticName) && (src.Name == dest.Name) )
            {
              returnvalue = src.Value == dest.Value;
              break;
            }
          }
          // Stops at the first compared entry that is missing or has a different value. Whatever
          // was found last is the result.
          if (!returnvalue)
            break; //Property does not exist
        }
      }
      return returnvalue;
    }

    /// <summary>
    /// Every entry in this list, fixed ones included, must find a partner with an equal Value. The
    /// source key is the enum name for fixed entries and SemanticName for named ones. The
    /// destination key is Name for IdValue entries and SemanticName otherwise. For example, a
    /// source IdAddress entry matches a destination entry whose SemanticName is "IdAddress".
    /// </summary>
    public bool IsEqualList(clsSemanticIdList destlist)
    {
      bool returnvalue = false;
      string key = "";
      string destkey = "";
      foreach (clsSemanticId src in m_List)
      {
        returnvalue = false;
        key = "";
        if (src.SemanticId != enumSemanticId.Undefined)
          key = src.SemanticId.ToString();
        else
          key = src.SemanticName;
        foreach (clsSemanticId dest in destlist.List)
        {
          destkey = "";
          if (dest.IdValuesFlag)
            destkey = dest.Name;
          else
            destkey = dest.SemanticName;
          if (key == destkey)
          {
            returnvalue = src.Value == dest.Value;
            break;
          }
        }
        if (!returnvalue)
          break; //Property does not exist
      }
      return returnvalue;
    }

    /// <summary>
    /// Works in two passes. The first writes each non-IdValue entry as a direct child of
    /// DeviceIdentification. The second nests IdValue entries under a single IdValues element,
    /// which is created only when at least one such entry exists.
    /// </summary>
    public string GetXml()
    {
      XmlElement rootelement = null;
      XmlElement element = null;
      XmlElement element2 = null;
      XmlDocument MyDocument = new XmlDocument();
      XmlAttribute attribute = null;
      bool idvaluesflag = false;
      string elementname = "";
      bool valueflag = false;
      
      rootelement = MyDocument.CreateElement("DeviceIdentification");  //Root element
      MyDocument.AppendChild(rootelement);
      // The namespace declarations are added as plain attributes so the ident and fdt prefixes are
      // declared on the root in the output string.
      attribute = MyDocument.CreateAttribute("xmlns:ident");
      attribute.Value = "x-schema:DTMIdentSchema.xml";
      rootelement.Attributes.Append(attribute);
      attribute = MyDocument.CreateAttribute("xmlns:fdt");
      attribute.Value = "x-schema:FDTDataTypesSchema.xml";
      rootelement.Attributes.Append(attribute);

      foreach (clsSemanticId src in m_List)
      {
        if (!src.IdValuesFlag)
        {
          valueflag = true;
          // Fixed entries with an empty Value are left out, so a fresh list yields just the root
          // element. Named entries are always written, even when empty.
          if (src.SemanticId != enumSemanticId.Undefined)
          {
            valueflag = src.Value != "";
          }
          if (valueflag)
          {
            if (src.SemanticId != enumSemanticId.Undefined)
              elementname = src.SemanticId.ToString();
            else
              elementname = src.SemanticName;
            element = MyDocument.CreateElement(elementname);
            rootelement.AppendChild(element);
            // The ident:protocolSpecificName attribute carries Name, or the "not applicable"
            // marker. In that case the real Name goes into ident:name, which is the form
            // SetData(XmlElement) reads back.
            attribute = MyDocument.CreateAttribute("ident", "protocolSpecificName", "x-schema:DTMIdentSchema.xml");
            if (src.NotAppliccable)
              attribute.Value = "not applicable";
            else
              attribute.Value = src.Name;
            element.Attributes.Append(attribute);
            if (src.NotAppliccable)
            {
              attribute = MyDocument.CreateAttribute("ident", "name", "x-schema:DTMIdentSchema.xml");
              attribute.Value = src.Name;
              element.Attributes.Append(attribute);
            }
            // An entry written with regex data gets a RegExpr child and no ident:value attribute.
            // Only the first match pattern is written, so any further patterns are not in the
            // output.
            if (src.RegExprFlag)
            {
              element2 = MyDocument.CreateElement("ident:RegExpr");
              if ((src.ValueMatch != null) && (src.ValueMatch.Count > 0))
              {
                attribute = MyDocument.CreateAttribute("match");
                attribute.Value = src.ValueMatch[0];
                element2.Attributes.Append(attribute);
              }
              if (src.ValueNoMatch != "")
              {
                attribute = MyDocument.CreateAttribute("nomatch");
                attribute.Value = src.ValueNoMatch;
                element2.Attributes.Append(attribute);
              }
              element.AppendChild(element2);
            }
            else
            {
              attribute = MyDocument.CreateAttribute("ident", "value", "x-schema:DTMIdentSchema.xml");
              attribute.Value = src.Value;
              element.Attributes.Append(attribute);
            }
          }
        }
        else
          idvaluesflag = true;
      }

      // In IdValue elements, ident:protocolSpecificName carries SemanticName (or the marker) and
      // ident:name carries Name, which is the reverse of the first pass. SetData(XmlElement) in
      // IdValue mode reads ident:name as the semantic name.
      if (idvaluesflag)
      {
        XmlElement idvaluesroot = MyDocument.CreateElement("IdValues");
        rootelement.AppendChild(idvaluesroot);
        
        foreach (clsSemanticId src in m_List)
        {
          if (src.IdValuesFlag)
          {
            element = MyDocument.CreateElement("IdValue");
            idvaluesroot.AppendChild(element);
            
            attribute = MyDocument.CreateAttribute("ident", "protocolSpecificName", "x-schema:DTMIdentSchema.xml");
            if (src.NotAppliccable)
              attribute.Value = "not applicable";
            else
              attribute.Value = src.SemanticName;
            element.Attributes.Append(attribute);
            
            attribute = MyDocument.CreateAttribute("ident", "name", "x-schema:DTMIdentSchema.xml");
            attribute.Value = src.Name;
            element.Attributes.Append(attribute);

            if (src.RegExprFlag)
            {
              element2 = MyDocument.CreateElement("ident:RegExpr");
              if ((src.ValueMatch != null) && (src.ValueMatch.Count > 0))
              {
                attribute = MyDocument.CreateAttribute("match");
                attribute.Value = src.ValueMatch[0];
                element2.Attributes.Append(attribute);
              }
              if (src.ValueNoMatch != "")
              {
                attribute = MyDocument.CreateAttribute("nomatch");
                attribute.Value = src.ValueNoMatch;
                element2.Attributes.Append(attribute);
              }
              element.AppendChild(element2);
            }
            else
            {
              attribute = MyDocument.CreateAttribute("ident", "value", "x-schema:DTMIdentSchema.xml");
              attribute.Value = src.Value;
              element.Attributes.Append(attribute);   
            } 
          }
        }

      }

      // Returns only the element markup. No XML declaration is added to the document.
      return MyDocument.OuterXml;

    }

    // Read Ident from DTM
    public void FillByScanIdentification(DeviceIdentInfo identinfo)
    {
      
      // The four type and revision values are stored as named, non-IdValue entries under these
      // fixed semantic names. A null value is skipped by the DeviceIdentValue overload.
      SetData(identinfo.DeviceTypeId, "IdTypeID", false);  
      SetData(identinfo.HardwareRevision, "IdHardwareRevision", false);
      SetData(identinfo.SoftwareRevision, "IdSoftwareRevision", false);
      SetData(identinfo.ManufacturerId, "IdManufacturer", false);

      // Implicit entries from the description list are added, or overwritten, with their listed
      // value and no regex data.
      List<clsSemanticIdDescription> Fdt2ImplicitList = m_SemanticIdDescList.GetFDT2ImplicitSemanticIdList();
      foreach (clsSemanticIdDescription SemanticIdDescr in Fdt2ImplicitList)
        SetData(SemanticIdDescr.Fdt12SemanticId, SemanticIdDescr.Fdt12SemanticId, SemanticIdDescr.IdValuesFlag, SemanticIdDescr.Value, null, "", false, false);

      FdtList<DeviceIdentValue<string>> ProtocolProperties = null;
      // Any exception thrown while reading ProtocolSpecificProperties is swallowed and treated as
      // having no protocol properties.
      try
      {
        ProtocolProperties = identinfo.ProtocolSpecificProperties;
      }
      catch
      {
      }
      if (ProtocolProperties != null)
      {
        foreach (DeviceIdentValue<string> IdentValue in ProtocolProperties)
        {
          // Each property's semantic name is looked up by its protocol-specific name through the
          // description list, and the property is stored as an IdValue entry. An existing named
          // entry with that semantic name is overwritten, and it keeps its own IdValuesFlag.
          SetData(IdentValue, m_SemanticIdDescList.GetFDT12SemanticId(IdentValue.ProtocolSpecificName), true);
        }
      }
      if (identinfo.DeviceSpecificProperties != null)
      {
        foreach (DeviceIdentValue<string> IdentValue in identinfo.DeviceSpecificProperties)
        {         
          SetData(IdentValue, m_SemanticIdDescList.GetFDT12SemanticId(IdentValue.ProtocolSpecificName), true);
        }
      }
    }

    // Read Ident from DTM
    public void FillByScanIdentification(DeviceScanInfo scaninfo)
    {

      // Same start as the DeviceIdentInfo path. The scan values carry no regular expressions.
      SetData(scaninfo.DeviceTypeId, "IdTypeID", false);
      SetData(scaninfo.HardwareRevision, "IdHardwareRevision", false);
      SetData(scaninfo.SoftwareRevision, "IdSoftwareRevision", false);
      SetData(scaninfo.ManufacturerId, "IdManufacturer", false);
      SetData(scaninfo.ManufacturerId, "IdManufacturer", false);

      List<clsSemanticIdDescription> Fdt2ImplicitList = m_SemanticIdDescList.GetFDT2ImplicitSemanticIdList();
      foreach (clsSemanticIdDescription SemanticIdDescr in Fdt2ImplicitList)
        SetData(SemanticIdDescr.Fdt12SemanticId, SemanticIdDescr.Fdt12SemanticId, SemanticIdDescr.IdValuesFlag, SemanticIdDescr.Value, null, "", false, false);
     
      // The fixed entries are filled directly from the scan. The address and protocol id are
      // stored in the fields even when Address is null; only the entry's value needs a non-null
      // address.
      foreach (clsSemanticId SemanticId in m_List)
      {
        switch (SemanticId.SemanticId)
        {
          case enumSemanticId.IdAddress:
            if (scaninfo.Address != null)
            {
              SemanticId.SetValue(scaninfo.Address.Address);
            }
            m_DeviceAddress = scaninfo.Address;
            m_DeviceAddressProtocolId = scaninfo.ProtocolId;
            break;
          case enumSemanticId.IdDeviceTag:
            if (scaninfo.Tag != null)
              SemanticId.SetValue(scaninfo.Tag.Value);
            break;
          case enumSemanticId.IdSerialNumber:
            if (scaninfo.SerialNumber != null)
              SemanticId.SetValue(scaninfo.SerialNumber.Value);
            break;
        }
      }

      // Scan properties are mapped to semantic names the same way as ident properties, and stored
      // as IdValue entries without regex data.
      if (scaninfo.ProtocolSpecificProperties != null)
      {
        foreach (DeviceScanValue ScanValue in scaninfo.ProtocolSpecificProperties)
        {
          SetData(ScanValue, m_SemanticIdDescList.GetFDT12SemanticId(ScanValue.ProtocolSpecificName), true);
        }
      }
      if (scaninfo.DeviceSpecificProperties != null)
      {
        foreach (DeviceScanValue ScanValue in scaninfo.DeviceSpecificProperties)
        {
          SetData(ScanValue, m_SemanticIdDescList.GetFDT12SemanticId(ScanValue.ProtocolSpecificName), true);
        }
      }
    }

    // Read Ident from File
    public void FillByScanIdentification(XmlElement element, bool deviceidentflag)
    {
      // With deviceidentflag set, the FDT 1.2 implicit entries are added first, each carrying its
      // RegExpr as the only match pattern when it has one. Child elements read afterwards
      // overwrite them by semantic name.
      XmlElement subelement = null;
      if (deviceidentflag)
      {
        List<clsSemanticIdDescription> Fdt12ImplicitList = m_SemanticIdDescList.GetFDT12ImplicitSemanticIdList();
        foreach (clsSemanticIdDescription SemanticIdDescr in Fdt12ImplicitList)
        {
          List<string> ValuesMatch = null;
          if (SemanticIdDescr.RegExpr != null)
          {
            ValuesMatch = new List<string>();
            ValuesMatch.Add(SemanticIdDescr.RegExpr);
          }
          SetData(SemanticIdDescr.Fdt12SemanticId, SemanticIdDescr.Fdt12SemanticId, SemanticIdDescr.IdValuesFlag, SemanticIdDescr.Value, ValuesMatch, "", (ValuesMatch != null), false);
   
        }
      }

      // The address is known only from a scan, so reading from XML clears any earlier one.
      m_DeviceAddress = null;
      
      foreach (XmlNode node in element.ChildNodes)
      {
        subelement = node as XmlElement;
        if (subelement != null)
        {
          switch (subelement.LocalName)
          {
            case "IdValues":
              XmlElement subelement2 = null;
              foreach (XmlNode node2 in subelement.ChildNodes)
              {
                subelement2 = node2 as XmlElement;
                if (subelement2 != null && subelement2.LocalName == "IdValue")
                  SetData(subelement2, true);
              }
              break;
            default:
              // Every child other than IdValues and IdBusProtocol is read as a non-IdValue entry,
              // with its local name as the semantic name.
              if (subelement.LocalName != "IdBusProtocol")
              SetData(subelement, false);
              break;
          }
        }
      }
    }

    /// <summary>
    /// Searches fixed and named entries alike by SemanticName and returns the first match, or null.
    /// </summary>
    public clsSemanticId GetItem(string semanticname)
    {
      clsSemanticId returnvalue = null;
      foreach (clsSemanticId semantic in m_List)
      {
        if (semantic.SemanticName == semanticname)
        {
          returnvalue = semantic;
          break;
        }
      }
      return returnvalue;
    }

    /// <summary>
    /// Fixed entries match on enum id alone. Undefined entries also need an equal SemanticName,
    /// since many named entries share that id.
    /// </summary>
    public clsSemanticId GetItem(clsSemanticId src)
    {
      clsSemanticId returnvalue = null;
      foreach (clsSemanticId semantic in m_List)
      {
        if (semantic.SemanticId == src.SemanticId)
        {
          if( (src.SemanticId != enumSemanticId.Undefined) || (semantic.SemanticName == src.SemanticName) )
          {
            returnvalue = semantic;
            break;
          }
        }
      }
      return returnvalue;
    }
    
    /// <summary>
    /// Passing Undefined returns the first named entry, if there is one.
    /// </summary>
    public clsSemanticId GetItem(enumSemanticId enumid)
    {
      clsSemanticId returnvalue = null;
      foreach (clsSemanticId semantic in m_List)
      {
        if (semantic.SemanticId == enumid)
        {
          returnvalue = semantic;
          break;
        }
      }
      return returnvalue;
    }

    /// <summary>
    /// Updates only the value of a fixed entry. Undefined is ignored, because it cannot identify
    /// one entry.
    /// </summary>
    public void SetData(enumSemanticId id, string data)
    {
      if (id != enumSemanticId.Undefined)
      {
        foreach (clsSemanticId semantic in m_List)
        {
          if (semantic.SemanticId == id)
          {
            semantic.SetValue(data);
            break;
          }
        }
      }
    }

    /// <summary>
    /// For a fixed id, sets the value and overwrites the Name. For Undefined, it only updates an
    /// entry whose Name already equals name, and appends nothing when none does.
    /// </summary>
    public void SetData(enumSemanticId id, string name, string data)
    {
      foreach (clsSemanticId semantic in m_List)
      {
        if (semantic.SemanticId == id)
        {
          if( (id != enumSemanticId.Undefined) || (semantic.Name == name) )
          {
            semantic.SetValue(data);
            semantic.Name = name;
            break;
          }
        }
      }
    }

    /// <summary>
    /// Upsert keyed by SemanticName among named entries. On update, idvaluesflag is ignored, and
    /// regexprflag chooses between storing the value and storing the match data. When no entry
    /// matches, a new one is appended at the end of the list.
    /// </summary>
    public void SetData(string semanticname, string name, bool idvaluesflag, string data, List<string> match, string nomatch, bool regexprflag, bool notapplicableflag)
    {
      bool exist = false;
      foreach (clsSemanticId semantic in m_List)
      {
        if (semantic.SemanticId == enumSemanticId.Undefined && semantic.SemanticName == semanticname)
        {
          if (!regexprflag)
            semantic.SetValue(data);
          else
            semantic.SetValueRegExpr(match, nomatch);
          semantic.SetNotApplicableFlag(notapplicableflag);
          semantic.SetName(name);
          exist = true;
          break;
        }
      }
      if (!exist)
        m_List.Add(new clsSemanticId(name, semanticname, idvaluesflag, data, match, nomatch, regexprflag, notapplicableflag));
    }
    
    /// <summary>
    /// A null scan value is ignored. Otherwise the value and protocol-specific name are stored
    /// under semanticname, updating a named entry or appending one.
    /// </summary>
    public void SetData(DeviceScanValue scanvalue, string semanticname, bool idvaluesflag)
    {
      if( scanvalue != null )
      {
        bool exist = false;
        foreach (clsSemanticId semantic in m_List)
        {
          if( (semantic.SemanticId == enumSemanticId.Undefined) && (semantic.SemanticName == semanticname))
          {
            semantic.SetValue(scanvalue.Value);
            semantic.SetName(scanvalue.ProtocolSpecificName);
            exist = true;
            break;
          }
        }
        if (!exist)
          m_List.Add(new clsSemanticId(scanvalue.ProtocolSpecificName, semanticname, idvaluesflag, scanvalue.Value, null, "", false, false));
      }
    }

    /// <summary>
    /// Every regular-expression text is collected as a match pattern. On update, both the value and
    /// the match data are set, so an entry without expressions gets a null match list.
    /// </summary>
    public void SetData(DeviceIdentValue<string> identvalue, string semanticname, bool idvaluesflag)
    {
      if (identvalue != null)
      {
        bool exist = false;
        List<string> valuematch = null;
        bool regexprflag = false;
        if (identvalue.RegularExpressions != null)
        {
          if (identvalue.RegularExpressions.Count > 0)
          {
            valuematch = new List<string>();
            foreach (RegularExpression regexpr in identvalue.RegularExpressions)
            {
              valuematch.Add(regexpr.Text);
            }
            regexprflag = true;
          }
        }
        foreach (clsSemanticId semantic in m_List)
        {
          if (semantic.SemanticId == enumSemanticId.Undefined && semantic.SemanticName == semanticname)
          {
            semantic.SetValue(identvalue.Value);
            semantic.SetValueRegExpr(valuematch, "");
            semantic.SetName(identvalue.ProtocolSpecificName);
            exist = true;
            break;
          }
        }
        if (!exist)
          m_List.Add(new clsSemanticId(identvalue.ProtocolSpecificName, semanticname, idvaluesflag, identvalue.Value, valuematch, "", regexprflag, false));
      }
    }

  }
}
