using System;
using System.Reflection;
using System.Drawing;
using PWID.Interfaces;
using PWID.Enumerations;

namespace PWBaseAddin.BaseClasses {
  /// <summary>
  /// provides a baseclass with implemented IQuaneVelDescriptor and IQuaneVelInformation Interface
  /// </summary>
  public abstract class clsPWBaseClass : clsBaseClass, IQuaneVelDescriptor, IQuaneVelInfomation {

    PWID.Enumerations.QuaneVelEnumObjectTyp m_ObjectTyp;
    Icon m_CompanyIcon;
    Icon m_Icon;
    string m_Id = "";
    string m_Version = "";
    string m_Company = "";
    string m_Description = "";
    string m_Name = "";

    /// <summary>
    /// constructor
    /// </summary>
    public clsPWBaseClass() {
    }

    /// <summary>
    /// constructor
    /// </summary>
    /// <param name="id">defines a new ID for this class</param>
    public clsPWBaseClass(string id)
      : this() {
      m_Id = id;
    }

    /// <summary>
    /// gets the classID as formated string
    /// </summary>
    string IQuaneVelDescriptor.Id {
      get {
        // With no id given, a new upper-case GUID in braces is made on first read and then kept,
        // so later reads return the same id.
        if (m_Id == "") {
          m_Id = "{" + System.Guid.NewGuid().ToString().ToUpper() + "}";
        }
        return m_Id;
      }
    }

    /// <summary>
    /// object typ of this class instance
    /// </summary>
    PWID.Enumerations.QuaneVelEnumObjectTyp IQuaneVelDescriptor.ObjectTyp {
      get { return m_ObjectTyp; }
    }

    /// <summary>
    /// gets the QuaneVel version in which this class was created
    /// </summary>
    string IQuaneVelDescriptor.Version {
      get {
        if (m_Version == "") {
          // This is read once and cached, so later reads return the first value. The version comes
          // from the assembly calling this getter, which need not be the add-in's own.
          m_Version = System.Reflection.Assembly.GetCallingAssembly().GetName().Version.ToString();
        }
        return m_Version;
      }
    }

    /// <summary>
    /// gets the Compagyn of this class instance (must be implemented be subclasses)
    /// </summary>
    string IQuaneVelInfomation.Company {
      get { return m_Company; }
    }

    /// <summary>
    /// gets the CompanyIcon of this class instance (must be implemented be subclasses)
    /// </summary>
    Icon IQuaneVelInfomation.CompanyIcon {
      get { return m_CompanyIcon; }
    }

    /// <summary>
    /// gets the Description of this class instance (must be implemented be subclasses)
    /// </summary>
    string IQuaneVelInfomation.Description {
      get { return m_Description; }
    }

    /// <summary>
    /// gets the Icon of this class instance (must be implemented be subclasses)
    /// </summary>
    Icon IQuaneVelInfomation.Icon {
      get { return m_Icon; }
    }

    /// <summary>
    /// gets the calls name of this class instance (must be implemented be subclasses)
    /// </summary>
    string IQuaneVelInfomation.Name {
      get { return m_Name; }
    }

    /// <summary>
    /// set the IQuaneVelDescriptor of this class instance (must be called be subclasses)
    /// </summary>
    /// <param name="id">the ID of this instance</param>
    /// <param name="objecttyp">the object typ of this instance</param>
    /// <param name="version">the QuaneVel version in which this instance was created</param>
    protected void SetQuaneVelDescriptor(string id, PWID.Enumerations.QuaneVelEnumObjectTyp objecttyp, string version) {
      // The id is always overwritten here, even with an empty string, and an empty id is replaced
      // by a generated GUID on the next read.
      m_Id = id;
      SetQuaneVelDescriptor(objecttyp, version);
    }

    /// <summary>
    /// set the IQuaneVelDescriptor of this class instance (must be called be subclasses)
    /// </summary>
    /// <param name="objecttyp">the object typ of this instance</param>
    /// <param name="version">the QuaneVel version in which this instance was created</param>
    protected void SetQuaneVelDescriptor(PWID.Enumerations.QuaneVelEnumObjectTyp objecttyp, string version) {
      m_ObjectTyp = objecttyp;
      // An empty version here brings back the lazy lookup from the calling assembly on the next
      // read.
      m_Version = version;
    }

    /// <summary>
    /// set the IQuaneVelInformation of this class instance (must be called be subclasses)
    /// </summary>
    /// <param name="name">the name of this instance (not displayed at the GUI)</param>
    /// <param name="description">a text displayed at the GUI</param>
    /// <param name="icon">a small icon (16 x 16) displayed at the GUI</param>
    /// <param name="company">the company who creates this component</param>
    /// <param name="companyicon">a icon of the company</param>
    protected void SetQuaneVelInformation(string name, string description, Icon icon, string company, Icon companyicon) {
      m_Name = name;
      m_Description = description;
      m_Icon = icon;
      m_Company = company;
      m_CompanyIcon = companyicon;
    }

    /// <summary>
    /// Dispose of the internal components
    /// </summary>
    /// <param name="disposing">Set to True if called by within the Dispose method, False if called by the destructor.</param>
    /// <returns>True if successful, False if an error was condition occurred.</returns>
    protected override bool Dispose(bool disposing) {
      // Both branches end with bres true, so base disposal always runs and this method always
      // returns the base result.
      bool bres = false;
      bres = true;
      if (disposing) {
        try {
          bres = true;
        }
        catch (Exception) {
        }
      }
      else {
        //we are within the destructor here: so only the unmanaged resouce are available
        bres = true;
      }
      if (bres) {
        //delete all Resources here
        this.m_CompanyIcon = null;
        this.m_Icon = null;
        bres = base.Dispose(disposing);
      }
      return bres;
    }
  }
}
