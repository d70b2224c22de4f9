/*
 * Gives subclasses one implementation of the descriptor and information interfaces. Each explicit
 * interface member forwards to a protected virtual property, so a subclass changes a value by
 * overriding that property, and the interface and the public Id and Name both see the change.
 */
using System;
using System.Drawing;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWUtil5
{
   /// <summary>
   /// Basisklasse der QuaneVel-Objekte: IQuaneVelDescriptor und IQuaneVelInfomation, von Unterklassen
   /// über die IQuaneVelDescriptor_*/IQuaneVelInfomation_*-Eigenschaften überschreibbar.
   /// </summary>
   public abstract class clsPWBase : clsBase, IQuaneVelDescriptor, IQuaneVelInfomation
   {
      private string m_Id = "";

      /// <summary>Ohne eigene Id eine beim ersten Lesen erzeugte GUID.</summary>
      protected virtual string IQuaneVelDescriptor_id
      {
         get
         {
            // An empty m_Id means no id exists yet. The first read stores clsGuid.GetGuid() with
            // its default upper=true, an uppercase GUID in braces, and later reads return that
            // same string.
            if (m_Id == "") m_Id = clsGuid.GetGuid();
            return m_Id;
         }
      }

      /// <summary>
      /// The enum's zero value; subclasses override this to report their actual object type.
      /// </summary>
      protected virtual QuaneVelEnumObjectTyp IQuaneVelDescriptor_ObjectTyp { get { return default(QuaneVelEnumObjectTyp); } }

      /// <summary>
      /// Uses the runtime type, so an unoverridden subclass reports its own class name, not
      /// clsPWBase.
      /// </summary>
      protected virtual string IQuaneVelInfomation_Name { get { return GetType().Name; } }

      protected virtual string IQuaneVelInfomation_Description { get { return ""; } }

      protected virtual Icon IQuaneVelInfomation_Icon { get { return null; } }

      public string Id { get { return IQuaneVelDescriptor_id; } }
      public string Name { get { return IQuaneVelInfomation_Name; } }
      /// <summary>
      /// Goes through the explicit implementation, as Version has no protected virtual property to
      /// override.
      /// </summary>
      public string Version { get { return ((IQuaneVelDescriptor)this).Version; } }
      string IQuaneVelDescriptor.Id { get { return IQuaneVelDescriptor_id; } }
      QuaneVelEnumObjectTyp IQuaneVelDescriptor.ObjectTyp { get { return IQuaneVelDescriptor_ObjectTyp; } }
      /// <summary>Version der Assembly der Unterklasse.</summary>
      string IQuaneVelDescriptor.Version { get { return GetType().Assembly.GetName().Version.ToString(); } }
      string IQuaneVelInfomation.Name { get { return IQuaneVelInfomation_Name; } }
      string IQuaneVelInfomation.Description { get { return IQuaneVelInfomation_Description; } }
      Icon IQuaneVelInfomation.Icon { get { return IQuaneVelInfomation_Icon; } }
      /// <summary>
      /// Company and CompanyIcon are fixed to "" and null and have no virtual property.
      /// </summary>
      string IQuaneVelInfomation.Company { get { return ""; } }
      Icon IQuaneVelInfomation.CompanyIcon { get { return null; } }
   }
}
