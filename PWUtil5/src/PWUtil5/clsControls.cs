/*
 * Looks up WinForms controls by a name plus a numeric suffix, reads and writes checkboxes through
 * loosely typed values, and attaches integer data to combo box entries. frmBaseForm and
 * ctrlListView add nothing to their bases.
 */
using System;
using System.Windows.Forms;

namespace PWUtil5
{
   /// <summary>
   /// Ersatz für VB6-Steuerelementfelder: Name + Index, z.B. "chkUser2".
   /// </summary>
   public static class clsControl
   {
      public static Control GetControl(Control.ControlCollection ctrls, string name, int index)
      {
         // The search includes nested containers, and the first match wins. For example, name
         // "chkUser" with index 2 looks for "chkUser2". The result is null if nothing is found.
         Control[] found = ctrls.Find(name + index.ToString(), true);
         return found.Length > 0 ? found[0] : null;
      }

      public static Label GetLabelObj(Control.ControlCollection ctrls, string name, int index)
      {
         return GetControl(ctrls, name, index) as Label;
      }

      /// <summary>Die Ziffern am Ende des Namens.</summary>
      public static int GetControlIndex(Control ctrl)
      {
         string name = ctrl.Name;
         // Walks back over trailing digits: "chkUser12" stops at position 7 and parses "12". A
         // name without trailing digits gives -1, and a digit run too large for int makes
         // int.Parse throw OverflowException.
         int pos = name.Length;
         while (pos > 0 && char.IsDigit(name[pos - 1])) pos--;
         return pos < name.Length ? int.Parse(name.Substring(pos)) : -1;
      }
   }

   public static class clsCheckbox
   {
      public static CheckBox GetCheckboxObj(Control.ControlCollection ctrls, string name, int index)
      {
         return clsControl.GetControl(ctrls, name, index) as CheckBox;
      }

      /// <summary>truevalue wenn angehakt, sonst falsevalue.</summary>
      public static object GetCheckbox(CheckBox chk, object truevalue, object falsevalue)
      {
         return chk.Checked ? truevalue : falsevalue;
      }

      /// <summary>Jeder Wert ungleich 0 hakt an.</summary>
      public static void SetCheckbox(CheckBox chk, object value)
      {
         // Numbers, bools and numeric strings convert; true and 5 check the box, null and 0
         // uncheck it, and a non-numeric string throws FormatException.
         chk.Checked = Convert.ToDouble(value) != 0;
      }
   }

   public static class clsComboBox
   {
      private class ComboItem
      {
         public string Text;
         public int Data;
         /// <summary>
         /// The ComboBox displays an entry's ToString, so Text is what the user sees.
         /// </summary>
         public override string ToString() { return Text; }
      }

      public static int AddComboItem(ComboBox cmb, string text, int data)
      {
         // Returns the index of the new entry.
         return cmb.Items.Add(new ComboItem { Text = text, Data = data });
      }

      /// <summary>Daten des gewählten Eintrags, -1 wenn keiner gewählt ist.</summary>
      public static int GetComboItemData(ComboBox cmb)
      {
         ComboItem item = cmb.SelectedItem as ComboItem;
         return item == null ? -1 : item.Data;
      }

      /// <summary>Wählt den Eintrag mit data; fehlt er, den Index defindex (falls usedefault).</summary>
      public static bool SetComboItemData(ComboBox cmb, int data, int defindex, bool usedefault)
      {
         // When data values repeat, the first matching entry is selected; entries not added
         // through AddComboItem are skipped.
         for (int i = 0; i < cmb.Items.Count; i++)
         {
            ComboItem item = cmb.Items[i] as ComboItem;
            if (item != null && item.Data == data)
            {
               cmb.SelectedIndex = i;
               return true;
            }
         }
         // An out-of-range default leaves the selection unchanged. The method returns false
         // whenever data is missing, even when the default was selected.
         if (usedefault && defindex >= 0 && defindex < cmb.Items.Count) cmb.SelectedIndex = defindex;
         return false;
      }
   }

   /// <summary>Basisformular der Dialoge.</summary>
   public class frmBaseForm : Form
   {
   }

   /// <summary>ListView der Oberflächen.</summary>
   public class ctrlListView : ListView
   {
   }
}
