/*
 * Holds the per-control layout data that ButtonBar keeps in its Hashtable: the control, a fixed
 * flag, and its original, current, minimum and maximum widths. It only stores values. ButtonBar
 * uses -1 for widths not yet known and a MaxWidth of 0 for no growth limit, and rewrites CurWidth
 * on every layout.
 */
using System.Windows.Forms;

namespace PWUtil5.ButtonLibrary
   {
   public class clsControlInfo
      {
      bool m_FixedControl;
      int m_MaxWidth;
      int m_OrgWidth;
      int m_MinWidth;
      Control m_Control;
      int m_CurWidth;

      /// <summary>
      /// CurWidth starts equal to orgwidth, so it is also -1 while the original width is a
      /// placeholder.
      /// </summary>
      public clsControlInfo (Control control, bool fixedcontrol, int orgwidth, int minwidth, int maxwidth)
         {
         m_Control = control;
         m_FixedControl = fixedcontrol;
         m_OrgWidth = orgwidth;
         m_MinWidth = minwidth;
         m_MaxWidth = maxwidth;
         m_CurWidth = orgwidth;
         }

      public Control Control
         {
         get
            {
            return m_Control;
            }
         }

      public bool FixedControl
         {
         get
            {
            return m_FixedControl;
            }

         set
            {
            m_FixedControl = value;
            }
         }

      public int OrgWidth
         {
         get
            {
            return m_OrgWidth;
            }

         set
            {
            m_OrgWidth = value;
            }
         }

      /// <summary>
      /// Written by ButtonBar.DoResize, which resets it to OrgWidth at the start of each layout and
      /// then grows or narrows it.
      /// </summary>
      public int CurWidth
         {
         get
            {
            return m_CurWidth;
            }

         set
            {
            m_CurWidth = value;
            }
         }

      public int MinWidth
         {
         get
            {
            return m_MinWidth;
            }

         set
            {
            m_MinWidth = value;
            }
         }

      public int MaxWidth
         {
         get
            {
            return m_MaxWidth;
            }

         set
            {
            m_MaxWidth = value;
            }
         }
      }
   }
