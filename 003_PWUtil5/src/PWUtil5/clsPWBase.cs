using System;
using System.Drawing;

namespace PWUtil5
{
   /// <summary>
   /// Basisklasse der QuaneVel-Objekte: Id und Informationen, von Unterklassen überschreibbar.
   /// (ObjectTyp und die PWID-Schnittstellen IQuaneVelDescriptor/IQuaneVelInfomation fehlen noch, PWID baut nicht.)
   /// </summary>
   public abstract class clsPWBase : clsBase
   {
      private string m_Id = "";

      /// <summary>Ohne eigene Id eine beim ersten Lesen erzeugte GUID.</summary>
      protected virtual string IQuaneVelDescriptor_id
      {
         get
         {
            if (m_Id == "") m_Id = clsGuid.GetGuid();
            return m_Id;
         }
      }

      protected virtual string IQuaneVelInfomation_Name { get { return GetType().Name; } }

      protected virtual string IQuaneVelInfomation_Description { get { return ""; } }

      protected virtual Icon IQuaneVelInfomation_Icon { get { return null; } }
   }
}
