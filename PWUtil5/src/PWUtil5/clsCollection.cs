using System;
using System.Collections.Generic;

namespace PWUtil5
{
   /// <summary>
   /// Geordnete Collection mit optionalem, eindeutigem Schlüssel; Indizes beginnen wie in VB bei 1.
   /// </summary>
   public class clsCollection
   {
      private readonly List<object> m_Items = new List<object>();
      private readonly List<string> m_Keys = new List<string>();

      public int Count { get { return m_Items.Count; } }

      /// <summary>
      /// Fügt item ein (vor before bzw. nach after, jeweils Index oder Schlüssel).
      /// Liefert false, wenn der Schlüssel schon vorhanden ist.
      /// </summary>
      public bool Add(object item, string key = null, object before = null, object after = null)
      {
         if (key != null && m_Keys.Contains(key)) return false;
         int pos = m_Items.Count;
         if (before != null) pos = IndexOf(before);
         else if (after != null) pos = IndexOf(after) + 1;
         if (pos < 0 || pos > m_Items.Count) pos = m_Items.Count;
         m_Items.Insert(pos, item);
         m_Keys.Insert(pos, key);
         return true;
      }

      /// <summary>Element über 1-basierten Index oder Schlüssel; defvalue wenn nicht vorhanden.</summary>
      public object Item(object index, object defvalue = null)
      {
         int pos = IndexOf(index);
         return pos < 0 ? defvalue : m_Items[pos];
      }

      public string Key(int index)
      {
         return m_Keys[index - 1];
      }

      public void Remove(object index)
      {
         int pos = IndexOf(index);
         if (pos >= 0)
         {
            m_Items.RemoveAt(pos);
            m_Keys.RemoveAt(pos);
         }
      }

      public void Clear()
      {
         m_Items.Clear();
         m_Keys.Clear();
      }

      private int IndexOf(object index)
      {
         if (index is string) return m_Keys.IndexOf((string)index);
         int pos = Convert.ToInt32(index) - 1;
         return pos >= 0 && pos < m_Items.Count ? pos : -1;
      }
   }
}
