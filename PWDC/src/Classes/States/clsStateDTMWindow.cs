/*
 * A state that holds a device source and its control for a DTM window view, puts the source's
 * caption into the state's short info text, and removes itself from the state machine as soon as
 * it is handled. The constructor stores both objects before it calls SetLanguage, because
 * SetLanguage reads the source. Hashing mixes the base hash with the hashes of both objects.
 */
using System;
using PWBaseAddin.TopologyScan.Classes;
using PWDC.Classes.Data;
using PWDC.Classes.Extensions;
using PWDC.Classes.General;
using PWDC.Classes.ViewModel;
using PWDC.Controls.States;
using PWDC.Interfaces;
using PWID;
using PWID.Interfaces;
using PWUtil.Language.Classes;

namespace PWDC.Classes.States
{
  internal class clsStateDTMWindow : clsState
  {
    private IQuaneVelControl m_Ctrl;
    private IQuaneVelDescriptor m_Source;


    public clsStateDTMWindow(clsStateMachine statemachine, IQuaneVelDescriptor source, IQuaneVelControl ctrl)
      : base(enumState.DTMWindow, statemachine)
    {
      m_Source = source;
      m_Ctrl = ctrl;

      //Main window caption text
      SetLanguage();
    }


    public override void SetLanguage()
    {
      base.SetLanguage();

      // The source must also implement IQuaneVelProjectNode, or the cast throws
      // InvalidCastException. A null source leaves the text unfilled.
      if (m_Source != null)
      {
        ShortInfoText = Language.FillString(ShortInfoText, new String[] { ((IQuaneVelProjectNode)m_Source).Caption });
      }
    }

    public IQuaneVelControl Ctrl
    {
      get { return m_Ctrl; }
    }

    public override int GetHashCode()
    {
      int sourceHash, ctrlHash;
      sourceHash = 0;
      ctrlHash = 0;

      // A null source or control adds 0 to the hash instead of throwing.
      if (m_Source != null)
      {
        sourceHash = m_Source.GetHashCode();
      }

      if (m_Ctrl != null)
      {
        ctrlHash = m_Ctrl.GetHashCode();
      }

      return CombineHashCodes(base.GetHashCode(), sourceHash, ctrlHash);
    }


    public IQuaneVelDescriptor Source
    {
      get { return m_Source; }
    }

    public override Type UIType
    {
      get { return typeof(ctrlStateWpfDTMWindow); }
    }

    public override void HandleState()
    {
      StateMachine.RemoveState(this, false, true);
    }
  }
}
