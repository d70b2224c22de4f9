/*
 * Lays out the bar's child controls in one row ordered by TabIndex, stretching or narrowing them
 * so the row fills the bar's width. Each child is tracked in m_ControlCol, a Hashtable keyed by
 * the control, whose clsControlInfo holds its original, current, minimum and maximum widths and a
 * fixed flag. OnControlAdded, OnControlRemoved and OnResize all call DoResize, but DoResize does
 * nothing until m_DefaultWidth is nonzero. That happens through SetDefaultWidth or the first
 * OnParentVisibleChanged, which also fills in placeholder widths and captures the left margin from
 * the first control. The per-control setters only store values, which take effect at the next
 * layout pass.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Windows.Forms;
using System.ComponentModel;

namespace PWUtil5.ButtonLibrary
   {
   public class ButtonBar : ContainerControl
      {
      private Container components = null;

      /// <summary>
      /// Gap in pixels between neighbouring controls; DoResize also reserves one gap per control in
      /// its width budget.
      /// </summary>
      int m_SepWidth = 8;
      /// <summary>
      /// Maps each child Control to its clsControlInfo. It is set to null on Dispose, so
      /// GetControlInfo checks IsDisposed before reading it.
      /// </summary>
      Hashtable m_ControlCol;
      /// <summary>
      /// Bar width taken at the first parent visibility change or from SetDefaultWidth. While it is
      /// 0, DoResize lays nothing out and newly added controls get -1 placeholder sizes.
      /// </summary>
      int m_DefaultWidth;
      /// <summary>
      /// Left of the lowest-TabIndex control, captured in OnParentVisibleChanged; it is the base
      /// left margin that DoResize widens or narrows.
      /// </summary>
      int m_DefaultOffset;
      /// <summary>
      /// When true, space left over after every growable control reaches its MaxWidth stays at the
      /// right end. When false, that space is added to the left margin, which pushes the row to the
      /// right.
      /// </summary>
      bool m_UseMaxLeftOffsetFlag;

      public ButtonBar ()
         {
         m_ControlCol = new Hashtable ();

         // This call is required by the Windows.Forms Designer.
         InitializeComponent ();
         this.SetStyle (ControlStyles.ResizeRedraw, true);
         }

      protected override void Dispose(bool disposing)
         {
         if( disposing )
            {
            if (m_ControlCol != null)
               {
               m_ControlCol.Clear ();
               }
            if (components != null)
               {
               components.Dispose();
               }
            }
         // Nulled even when disposing is false, so any later lookup must go through
         // GetControlInfo's IsDisposed check.
         m_ControlCol = null;
         base.Dispose(disposing);
         }

      #region Component Designer generated code
      /// <summary>
      /// Required method for Designer support - do not modify
      /// the contents of this method with the code editor.
      /// </summary>
      private void InitializeComponent()
         {
         this.components = new System.ComponentModel.Container ();
         }
      #endregion

      /// <summary>
      /// Works in two phases: first fit the widths, then place the controls. The budget compared
      /// against Width is m_DefaultOffset + currentWidth + one m_SepWidth per control. currentWidth
      /// starts as the sum of OrgWidth and also absorbs every pixel by which the left offset moves
      /// away from m_DefaultOffset. Widths restart from OrgWidth on every call, so earlier growing
      /// or shrinking never accumulates.
      /// </summary>
      void DoResize ()
         {
         int currentWidth;
         int offset;
         int totalSeparatorWidth;
         int totalWidthControls;
         bool flag;
         clsControlInfo control;
         Hashtable controlcol;

         if (!this.DesignMode)
            {
            if (m_DefaultWidth > 0)
               {
               offset = m_DefaultOffset;
               totalWidthControls = 0;
               totalSeparatorWidth = 0;
               foreach (clsControlInfo controlinfo in m_ControlCol.Values)
                  {
                  totalWidthControls += controlinfo.OrgWidth;
                  controlinfo.CurWidth = controlinfo.OrgWidth;
                  totalSeparatorWidth += m_SepWidth;
                  }
               currentWidth = totalWidthControls;

               // A budget strictly narrower than the bar takes the grow path. An equal or wider
               // one takes the shrink path, which at exact equality changes nothing.
               if ((currentWidth + m_DefaultOffset + totalSeparatorWidth) < this.Width)
                  {
                  // offset starts equal to m_DefaultOffset, so this loop runs at most once and
                  // moves both the margin and the budget by one pixel.
                  while ((currentWidth + m_DefaultOffset + totalSeparatorWidth) < this.Width)
                     {
                     offset++;
                     currentWidth++;
                     if (offset >= m_DefaultOffset)
                        {
                        break;
                        }
                     }
                  // Grows non-fixed controls one pixel each per pass, round robin, skipping any
                  // already at MaxWidth; a MaxWidth of 0 means no upper limit. It stops when the
                  // budget reaches Width or a whole pass grows nothing. Example: Width 200,
                  // m_DefaultOffset 10, two controls with OrgWidth 50 and MaxWidth 0, gaps 16. The
                  // budget is 126, the loop above makes it 127 with offset 11, and this loop adds
                  // 73 pixels alternately, giving widths 87 and 86 in enumeration order.
                  while((currentWidth + m_DefaultOffset + totalSeparatorWidth) < this.Width)
                     {
                     flag = false;
                     foreach (clsControlInfo controlinfo in m_ControlCol.Values)
                        {
                        if (!controlinfo.FixedControl)
                           {
                           if (controlinfo.CurWidth < controlinfo.MaxWidth || controlinfo.MaxWidth == 0)
                              {
                              currentWidth++;
                              controlinfo.CurWidth += 1;
                              flag = true;
                              if ((currentWidth + m_DefaultOffset + totalSeparatorWidth) >= this.Width)
                                 {
                                 break;
                                 }
                              }
                           }
                        }
                     if (!flag)
                        {
                        break;
                        }
                     }
                  // Any slack that the controls could not absorb goes into the left margin,
                  // pushing the whole row right.
                  if (!m_UseMaxLeftOffsetFlag)
                     {
                     while((currentWidth + m_DefaultOffset + totalSeparatorWidth) < this.Width)
                        {
                        offset++;
                        currentWidth++;
                        }
                     }
                  }
               else
                  {
                  // Shrinking first takes pixels from the left margin, at most m_DefaultOffset of
                  // them, before narrowing any control.
                  offset = m_DefaultOffset;
                  while (offset > 0)
                     {
                     if ((currentWidth + m_DefaultOffset + totalSeparatorWidth) <= this.Width)
                        {
                        break;
                        }
                     offset--;
                     currentWidth--;
                     }
                  // Then narrows controls round robin, stopping at each one's MinWidth. Unlike
                  // growing, fixed controls are narrowed here too. If every control is at
                  // MinWidth, the loop ends with the row still wider than the bar.
                  while((currentWidth + m_DefaultOffset + totalSeparatorWidth) > this.Width)
                     {
                     flag = false;
                     foreach (clsControlInfo controlinfo in m_ControlCol.Values)
                        {
                        if (controlinfo.CurWidth > controlinfo.MinWidth)
                           {
                           currentWidth--;
                           controlinfo.CurWidth -= 1;
                           flag = true;
                           if ((currentWidth + m_DefaultOffset + totalSeparatorWidth) <= this.Width)
                              {
                              break;
                              }
                           }
                        }
                     if (!flag)
                        {
                        break;
                        }
                     }
                  }

               //place the controls at the correct positions
               currentWidth = 0;
               // A shallow clone, so entries can be removed while picking controls in TabIndex
               // order without touching m_ControlCol; the clsControlInfo objects are shared. Each
               // outer pass takes the lowest remaining TabIndex, and on ties the Hashtable
               // enumeration order decides.
               controlcol = (Hashtable)m_ControlCol.Clone ();
               while (controlcol.Count > 0)
                  {
                  control = null;
                  foreach (clsControlInfo controlinfo in controlcol.Values)
                     {
                     if (control == null)
                        {
                        control = controlinfo;
                        }
                     else if (control.Control.TabIndex  > controlinfo.Control.TabIndex)
                        {
                        control = controlinfo;
                        }
                     }
                  controlcol.Remove (control.Control);
                  // The first control starts at offset; after it, offset becomes m_SepWidth, so
                  // each later control follows one gap to the right. In the example above this
                  // gives Left 11 and width 87, then Left 106 and width 86, ending at 192. That is
                  // one gap short of 200, because the budget reserved a gap for every control.
                  control.Control.Left = currentWidth + offset;
                  control.Control.Width = control.CurWidth;
                  currentWidth = currentWidth + offset + control.Control.Width;
                  offset = m_SepWidth;
                  }
               }
            }
         }

      /// <summary>
      /// Returns null for a control that is not tracked or after disposal, so the getters below
      /// fall back to false or 0 and the setters do nothing.
      /// </summary>
      clsControlInfo GetControlInfo (Control control)
         {
         clsControlInfo controlinfo;

         controlinfo = null;
         if (!this.IsDisposed)
            {
            if (m_ControlCol.Contains (control))
               {
               controlinfo = (clsControlInfo)m_ControlCol[control];
               }
            }
         return controlinfo;
         }

      /// <summary>
      /// Only stores the value. A nonzero width enables DoResize and makes OnParentVisibleChanged
      /// skip its setup, so controls added while the width was 0 keep their -1 placeholders.
      /// </summary>
      public void SetDefaultWidth (int width)
         {
         m_DefaultWidth = width;
         }

      /// <summary>
      /// DoResize reads this on its next run; changing it does not trigger a relayout.
      /// </summary>
      public bool UseMaxLeftOffset
         {
         get
            {
            return m_UseMaxLeftOffsetFlag;
            }

         set
            {
            m_UseMaxLeftOffsetFlag = value;
            }
         }

      public bool GetFixedControl (Control control)
         {
         bool fixedcontrol;
         clsControlInfo controlinfo;

         fixedcontrol = false;
         controlinfo = GetControlInfo (control);
         if (controlinfo != null)
            {
            fixedcontrol = controlinfo.FixedControl;
            }
         return fixedcontrol;
         }

      /// <summary>
      /// Fixed controls are skipped only when growing; DoResize still narrows them. As with the
      /// other setters, nothing moves until the next add, remove or resize.
      /// </summary>
      public void SetFixedControl(Control control, bool value)
         {
         clsControlInfo controlinfo;

         controlinfo = GetControlInfo(control);
         if (controlinfo != null)
            {
            controlinfo.FixedControl = value;
            }
         }

      /// <summary>
      /// The floor DoResize narrows this control to when the row is too wide.
      /// </summary>
      public void SetMinWidth(Control control, int value)
         {
         clsControlInfo controlinfo;

         controlinfo = GetControlInfo(control);
         if (controlinfo != null)
            {
            controlinfo.MinWidth = value;
            }
         }

      public int GetMinWidth(Control control)
      {
         int width;
         clsControlInfo controlinfo;

         width = 0;
         controlinfo = GetControlInfo(control);
         if (controlinfo != null)
            {
            width = controlinfo.MinWidth;
            }
         return width;
      }

      /// <summary>
      /// The ceiling for growing; 0 lets the control take any amount of spare width.
      /// </summary>
      public void SetMaxWidth(Control control, int value)
         {
         clsControlInfo controlinfo;

         controlinfo = GetControlInfo(control);
         if (controlinfo != null)
            {
            controlinfo.MaxWidth = value;
            }
         }

      public int GetMaxWidth(Control control)
      {
         int width;
         clsControlInfo controlinfo;

         width = 0;
         controlinfo = GetControlInfo(control);
         if (controlinfo != null)
            {
            width = controlinfo.MaxWidth;
            }
         return width;
      }

      /// <summary>
      /// Sets up once, while m_DefaultWidth is 0. It records the bar's Width, replaces the -1
      /// placeholders (OrgWidth, CurWidth and MaxWidth from the control's Width, MinWidth from its
      /// Height) and takes m_DefaultOffset from the lowest-TabIndex child. Since MaxWidth defaults
      /// to the starting width, a control only grows after SetMaxWidth raises it or sets it to 0.
      /// If Width is 0 here, the setup runs again on the next call.
      /// </summary>
      protected override void OnParentVisibleChanged(EventArgs e)
      {
         if (m_DefaultWidth == 0)
            {
            m_DefaultWidth = this.Width;
            Control firstControl = null;
            foreach (Control control in this.Controls)
            {
               clsControlInfo controlinfo = GetControlInfo(control);  
               if (controlinfo != null)
                  {
                  if (controlinfo.OrgWidth < 0)
                     {
                     controlinfo.OrgWidth = control.Width;
                     controlinfo.CurWidth = control.Width;
                     }
                  if (controlinfo.MinWidth < 0)
                     {
                     controlinfo.MinWidth = control.Height;
                     }
                  if (controlinfo.MaxWidth < 0)
                     {
                     controlinfo.MaxWidth = control.Width;
                     }
                  }

               
               if (firstControl == null)
                  firstControl = control;
               else if (firstControl.TabIndex > control.TabIndex)
                  firstControl = control;   
            }
            if (firstControl != null)
               m_DefaultOffset = firstControl.Left;
            DoResize();
            }
         base.OnParentVisibleChanged (e);
      }

      protected override void OnControlAdded (ControlEventArgs e)
         {
         clsControlInfo controlinfo;

         // Before a default width exists, -1 placeholders are stored and filled in later; after
         // that, the control's current size is used. Hashtable.Add throws if the control is
         // already a key.
         if (m_DefaultWidth == 0)
            {
            controlinfo = new clsControlInfo (e.Control, false, -1, -1, -1);
            }
         else
            {
            controlinfo = new clsControlInfo (e.Control, false, e.Control.Width, e.Control.Height, e.Control.Width);
            }
         m_ControlCol.Add (e.Control, controlinfo);
         DoResize ();
         base.OnControlAdded (e);
         }

      protected override void OnControlRemoved (ControlEventArgs e)
         {
         // Only a tracked control triggers a relayout when it is removed.
         if (m_ControlCol.Contains (e.Control))
            {
            m_ControlCol.Remove (e.Control);
            DoResize ();
            }
         base.OnControlRemoved (e);
         }

      protected override void OnResize (EventArgs e)
         {
         base.OnResize (e);
         DoResize ();
         }
      }
   }
