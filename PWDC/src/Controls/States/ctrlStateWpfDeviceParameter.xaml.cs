/*
 * Shows a device UI window, obtained for the model's selected device node, inside a WPF state view
 * and lets callers switch, close or reset it. ShowUi first closes any hosted window through
 * CloseControl and records the requested UI type and info. It treats a NotUsed request as the
 * default: it either shows lblNoDefaultUI or selects the default function. It then fetches the
 * window via clsQuaneVelHelpers.GetWindowControl and docks it. CloseControl and PWCtrl_UnloadEvent
 * both detach m_PWCtrl under m_LockObject.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using PWID.EventArgs;
using PWID.Interfaces;
using PWUtil5;
using PWID;
using PWBaseAddin.ActionClasses;
using PWDC.Classes;
using PWDC.Classes.Actions;
using PWBaseAddin.BaseClasses;
using PWDC.Classes.Data;
using System.Windows.Forms.Integration;
using System.Windows.Forms;
using PWDC.Interfaces;

namespace PWDC.Controls.States
{
  /// <summary>
  /// Interaction logic for ctrlStateWpfDeviceParameter.xaml
  /// </summary>
  public partial class ctrlStateWpfDeviceParameter : ctrlStateWpf, IDtmUI
  {
    private IQuaneVelWindow m_PWCtrl;
    private Object m_LockObject = new Object();
    /// <summary>
    /// Type and info of the UI last requested. ShowUi does nothing when a new request matches both.
    /// </summary>
    private PWID.Enumerations.QuaneVelEnumUserinterfaceType? m_CurUiType = null;
    private string m_CurUiTypeInfo;
    /// <summary>
    /// Cached once by SetDataContext. It decides whether a default request selects a function or
    /// shows the no-default label.
    /// </summary>
    private bool m_HasEditUi;


    public ctrlStateWpfDeviceParameter()
    {
      InitializeComponent();
      AddTranslateControl(lblNoDefaultUI);
      AddTranslateControl(lblUIClosed);
    }


    #region IDtmUI

    /// <summary>
    /// Returns true when nothing was hosted or the close action succeeded. On failure the window is
    /// put back into m_PWCtrl, so the caller can keep showing it.
    /// </summary>
    public bool CloseControl()
    {
      bool myResult = false;
      IQuaneVelWindow myControl = null;
      lock (m_LockObject)
      {
        myControl = m_PWCtrl;
        m_PWCtrl = null;
      }

      if (myControl != null)
      {
        List<clsBaseAction> myActionList = new List<clsBaseAction>();
        myActionList.Add(new clsActionCloseUI(StateMachine.Addin, myControl, false));
        // Removed before closing, so an UnloadEvent raised during the close no longer reaches
        // PWCtrl_UnloadEvent.
        myControl.UnloadEvent -= PWCtrl_UnloadEvent;
        myResult = Model.StartAction(Addin.GetText(enumTextItem.UnloadWindow), myActionList);
        if (myResult == false)
        {
          lock (m_LockObject)
          {
            m_PWCtrl = myControl;
          }
        }
      }
      else
      {
        myResult = true;
      }

      return myResult;

    }

    public bool ShowDefaultUi()
    {
      // The device is connected before the default UI is requested.
      StateMachine.Model.ConnectDevice();
      return ShowUi(PWID.Enumerations.QuaneVelEnumUserinterfaceType.NotUsed, "");
    }

    public bool ShowUi(PWID.Enumerations.QuaneVelEnumUserinterfaceType uitype, string uiinfo)
    {
      bool myResult = true;

      // Example: two ShowDefaultUi calls in a row both pass NotUsed and "". The second returns
      // true without closing or reloading anything.
      if ((m_CurUiType != uitype) || (m_CurUiTypeInfo != uiinfo))
      {
        StateMachine.MainUi.ControlInitializationActive = true;
        try
        {

          bool myExitFunction = false;
          lblUIClosed.Visibility = Visibility.Hidden;
          hostWindowsForms.Visibility = Visibility.Hidden;
          //schon ein Control angezeigt, dann schliessen
          if (m_PWCtrl != null)
          {
            if (CloseControl() == false)
            {
              // The old window could not be closed, so it stays visible and the request returns
              // false. The stored type and info keep their previous values.
              hostWindowsForms.Visibility = Visibility.Visible;
              myResult = false;

              myExitFunction = true;
            }
            else
            {
              this.hostWindowsForms.Child = null;
            }
          }
          if (myExitFunction == false)
          {
            m_CurUiType = uitype;
            m_CurUiTypeInfo = uiinfo;

            if (uitype == PWID.Enumerations.QuaneVelEnumUserinterfaceType.NotUsed)
            {
              //nix angefordert, wird die Default Ui zurückgesetzt
              State.SelectedFunction = null;

              //Edit UI wird nicht unterstützt, dann nachricht anzeigen
              if (m_HasEditUi == false)
              {
                lblNoDefaultUI.Visibility = Visibility.Visible;
                StateMachine.MainUi.ShowStateList();
                myExitFunction = true;
              }
              else
              {
                State.SetSelectedFunctionForDefaultFunction(Model.SelectedDeviceNode);
              }
            }
            else
            {
              lblNoDefaultUI.Visibility = Visibility.Collapsed;
            }
          }

          if (myExitFunction == false)
          {
            //Ui holen
            m_PWCtrl = clsQuaneVelHelpers.GetWindowControl(StateMachine.Addin, Model.SelectedDeviceNode, uitype, uiinfo, true);

            if (m_PWCtrl != null)
            {
              var myControl = m_PWCtrl as System.Windows.Forms.UserControl;
              myControl.Dock = DockStyle.Fill;
              this.hostWindowsForms.Child = myControl;
              m_PWCtrl.UnloadEvent += new EventHandler<QuaneVelEventActionBaseArgs>(PWCtrl_UnloadEvent);
              hostWindowsForms.Visibility = Visibility.Visible;
            }
          }
        }
        catch
        {
          // Clearing the type makes the next request differ from the stored values, so it is
          // always retried.
          m_CurUiType = null;
          myResult = false;
        }
        StateMachine.MainUi.ControlInitializationActive = false;
      }

      return myResult;
    }



    /// <summary>
    /// Only an unload the hosted window reports as successful detaches it and shows lblUIClosed. A
    /// failed unload leaves the window in place.
    /// </summary>
    private void PWCtrl_UnloadEvent(object sender, PWID.EventArgs.QuaneVelEventActionBaseArgs e)
    {
      if (e.Success == true)
      {
        IQuaneVelWindow myControl = null;
        lock (m_LockObject)
        {
          myControl = m_PWCtrl;
          m_PWCtrl = null;
        }

        if (myControl != null)
        {
          myControl.UnloadEvent -= PWCtrl_UnloadEvent;
        }

        lblUIClosed.Visibility = Visibility.Visible;
        hostWindowsForms.Visibility = Visibility.Hidden;
        StateMachine.MainUi.ShowStateList();
      }
    }
    #endregion


    #region ctrlState methods
    protected override void SetDataContext()
    {
      // Checked before ShowDefaultUi, which reads m_HasEditUi when handling the NotUsed request.
      m_HasEditUi = clsModel.HasEditUi(StateMachine.Addin, Model.SelectedDeviceNode);
      ShowDefaultUi();
    }

    public override bool Terminate()
    {
      base.Terminate();
      // The result tells the caller whether the hosted window could be closed.
      return CloseControl();
    }
    
    public override void ReactivateUI()
    {
      // Re-requests the default UI. It reloads only if a different UI type or info is currently
      // stored.
      ShowDefaultUi();
    }
    #endregion
  }
}
